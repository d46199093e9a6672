<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The start, the automatic connection check and the terminal log.
''' </summary>
Public Class StartTests

    ' Runs the window's message loop until the condition holds, for 10 seconds at the most.
    Friend Shared Sub PumpUntil(ByVal cond As Func(Of Boolean))
        ' The loop polls every 5 ms while pumping messages, so timer and control events of the
        ' window run on this thread; the final Assert fails if the condition never held.
        Dim tEnd As DateTime = DateTime.Now.AddSeconds(10)
        While Not cond() And DateTime.Now < tEnd
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Assert.True(cond())
    End Sub

    Friend Shared Function Ctl(ByVal f As Form, ByVal strName As String) As Control
        ' Only the form's direct children are searched, and First throws for a missing name.
        Return f.Controls.Cast(Of Control)().First(Function(c) c.Name = strName)
    End Function

    <Fact>
    Public Sub StartSelectsTheModulesPortAndChecksTheConnection()
        Using f As New frmMain()
            f.Show()
            ' The title must end with a four-part version in brackets.
            Assert.Matches("\(\d+\.\d+\.\d+\.\d+\)$", f.Text)
            Assert.Matches("^COM\d+ - TWE-Lite-R$", Ctl(f, "cmbComPort").Text)

            PumpUntil(Function() Ctl(f, "lblStatus").Text = "TWELITE 接続OK")
            Assert.Matches("^TWELITE シリアル番号: [0-9A-F]{7} \(TWELITE BLUE\)$", Ctl(f, "lblTweSerial").Text)
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub TerminalLogHoldsWhatIsAddedWhileLogging()
        Dim tweLog As New ClsTWELogger()
        tweLog.AddString_TxD("before")
        tweLog.StartLogging("2026/12/15 10:20:30")
        Assert.True(tweLog.IsOpened)
        Dim strFile As String = tweLog.GetFileName
        Assert.Equal(IO.Directory.GetCurrentDirectory(), IO.Path.GetDirectoryName(strFile))
        ' The check stops before the first ':', which is not an invalid file-name character on
        ' every platform.
        Assert.StartsWith("2026_12_15 10", IO.Path.GetFileName(strFile))

        tweLog.AddString_TxD("!INF ready" & vbCrLf)
        tweLog.AddChar_RxD("x"c)
        tweLog.AddString_RxD("pasted")
        tweLog.StopLogging()
        tweLog.AddString_TxD("after")

        Assert.False(tweLog.IsOpened)
        ' Neither "before" nor "after" reaches the file, and TxD and RxD text share one stream in
        ' the order of the calls.
        Assert.Equal("!INF ready" & vbCrLf & "xpasted", IO.File.ReadAllText(strFile))
        IO.File.Delete(strFile)
    End Sub

End Class
