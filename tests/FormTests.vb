''' <summary>
''' The window's jobs driven as a user does: a dropped firmware file, safe mode, the terminal keys
''' and the double-buffering toggle.
''' </summary>
Public Class FormTests

    ' frmMain with its own key handling reachable, as a key press raises it.
    Private Class KeyForm
        Inherits frmMain
        Public Sub Press(ByVal k As Keys)
            ' Keys combine modifiers with a key code, as in Keys.Alt Or Keys.P below, and arrive
            ' in one PreviewKeyDownEventArgs.
            OnPreviewKeyDown(New PreviewKeyDownEventArgs(k))
        End Sub
    End Class

    Private Function Checked() As KeyForm
        Dim f As New KeyForm()
        f.Show()
        ' The window starts its connection check on its own once shown; the status reaching
        ' "TWELITE 接続OK" marks the end, and PumpUntil fails the test after 10 seconds if it never
        ' does.
        StartTests.PumpUntil(Function() StartTests.Ctl(f, "lblStatus").Text = "TWELITE 接続OK")
        Return f
    End Function

    Private Function Term(ByVal f As Form) As ClsTWETermDblBuff
        ' Single throws unless exactly one terminal control sits directly on the form.
        Return f.Controls.OfType(Of ClsTWETermDblBuff)().Single()
    End Function

    Private Function Screen(ByVal f As Form) As String
        ' Rows are joined in buffer order, not display order, so this suits Contains checks but
        ' not positions; CursorRow is for positions.
        Return String.Join(vbLf, Term(f).astr_screen.Select(Function(sb) sb.ToString()))
    End Function

    Private Function CursorRow(ByVal f As Form) As String
        ' cursor_l is a display row, so TerminalTests.Row maps it onto the ring of 24 buffered
        ' rows.
        Return TerminalTests.Row(Term(f), Term(f).cursor_l)
    End Function

    ' The terminal opened by TWELITE のリセット, with the module's start-up line shown.
    Private Function Terminal() As KeyForm
        Dim f As KeyForm = Checked()
        ' The check's port is closed on the next idle tick; until then the button does nothing.
        StartTests.PumpUntil(Function()
                                 ' The click is repeated on each poll until it takes effect, shown
                                 ' by btnCloseTWEFT becoming enabled.
                                 DirectCast(StartTests.Ctl(f, "btnReset"), Button).PerformClick()
                                 Return StartTests.Ctl(f, "btnCloseTWEFT").Enabled
                             End Function)
        StartTests.PumpUntil(Function() Screen(f).Contains("!INF stand-in module"))
        Return f
    End Function

    Private Sub Drop(ByVal c As Control, ByVal strFile As String)
        ' The FileDrop payload is an array holding one path; the allowed and chosen effects are
        ' both Copy, and the key state and coordinates are zero.
        Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, {strFile}), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
        ' OnDragDrop is protected, so reflection calls it on the control itself, raising its
        ' DragDrop handling without a real drag.
        GetType(Control).GetMethod("OnDragDrop", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {e})
    End Sub

    <Fact>
    Public Sub DroppedFirmwareIsWrittenAndAnotherFileIsRefused()
        Using f As KeyForm = Checked()
            Dim btnFileOpen As Control = StartTests.Ctl(f, "btnFileOpen")
            Dim lblStatus As Control = StartTests.Ctl(f, "lblStatus")
            DirectCast(StartTests.Ctl(f, "chkGoTerminal"), CheckBox).Checked = False

            ' The file is 1000 bytes: a 4-byte header and 996 data bytes, as
            ' ProtocolTests.FirmwareFile builds it.
            Dim strFile As String = ProtocolTests.FirmwareFile(1000)
            Drop(btnFileOpen, strFile)
            ' The button shows the dropped file's name at once, before the write has finished.
            Assert.Equal(IO.Path.GetFileName(strFile), btnFileOpen.Text)
            StartTests.PumpUntil(Function() lblStatus.Text = "書き込みが完了しました")

            ' Five bytes are refused: the button text changes, but the status keeps the earlier
            ' write's message, so no new write ran.
            IO.File.WriteAllBytes(strFile, {1, 2, 3, 4, 5})
            Drop(btnFileOpen, strFile)
            Assert.Equal("TWELITE 用のファームウェアちゃいます", btnFileOpen.Text)
            Assert.Equal("書き込みが完了しました", lblStatus.Text)
            IO.File.Delete(strFile)
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub SafeModeChecksWithoutTheSpeedChange()
        Using f As KeyForm = Checked()
            ' The automatic check at start-up leaves "Change Baud" on the screen.
            Assert.Contains("Change Baud", Screen(f))

            ' Since that text was on screen before, its absence after this check also shows the
            ' screen is emptied when the new check starts.
            DirectCast(StartTests.Ctl(f, "cbxSafeSerial"), CheckBox).Checked = True
            DirectCast(StartTests.Ctl(f, "btnCheckTwe"), Button).PerformClick()
            ' The status has already changed when PerformClick returns, before any message is
            ' pumped.
            Assert.Equal("TWELITE とシリアル通信中", StartTests.Ctl(f, "lblStatus").Text)
            StartTests.PumpUntil(Function() StartTests.Ctl(f, "lblStatus").Text = "TWELITE 接続OK")
            Assert.Contains("*** TWE connected!", Screen(f))
            Assert.DoesNotContain("Change Baud", Screen(f))
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub TerminalKeysSendPlusesClearAndChangeTheColour()
        Using f As KeyForm = Terminal()
            f.Press(Keys.Alt Or Keys.P)
            StartTests.PumpUntil(Function() Screen(f).Contains("+++"))

            f.Press(Keys.Alt Or Keys.L)
            ' Alt+L empties every row without any pumping; trimming line feeds leaves only real
            ' characters to compare.
            Assert.Equal("", Screen(f).Trim(CChar(vbLf)))

            Dim col As Drawing.Color = Term(f).ForeColor
            f.Press(Keys.Alt Or Keys.G)
            ' Any colour other than the one before passes.
            StartTests.PumpUntil(Function() Term(f).ForeColor <> col)

            DirectCast(StartTests.Ctl(f, "btnCloseTWEFT"), Button).PerformClick()

            ' With no port chosen, Alt+R and the reset button open nothing.
            DirectCast(StartTests.Ctl(f, "cmbComPort"), ComboBox).SelectedIndex = 0
            f.Press(Keys.Alt Or Keys.R)
            DirectCast(StartTests.Ctl(f, "btnReset"), Button).PerformClick()
            ' btnCloseTWEFT staying disabled shows that neither key nor button opened the
            ' terminal.
            Assert.False(StartTests.Ctl(f, "btnCloseTWEFT").Enabled)
            f.Close()
        End Using
    End Sub

    <Fact>
    Public Sub DoubleBufferingToggleKeepsTheScreen()
        Using f As KeyForm = Terminal()
            f.Press(Keys.Alt Or Keys.P)
            StartTests.PumpUntil(Function() CursorRow(f) = "+++")

            ' Ctrl+Alt+D toggles double buffering; the next pluses must join the same cursor row
            ' ("+++" then "++++++") and the start-up line must still be there, so the toggle lost
            ' nothing.
            f.Press(Keys.Control Or Keys.Alt Or Keys.D)
            f.Press(Keys.Alt Or Keys.P)
            StartTests.PumpUntil(Function() CursorRow(f) = "++++++")
            Assert.Contains("!INF stand-in module", Screen(f))

            DirectCast(StartTests.Ctl(f, "btnCloseTWEFT"), Button).PerformClick()
            f.Close()
        End Using
    End Sub

End Class
