''' <summary>
''' ターミナルの内容をログファイルに保存する
''' </summary>
Public Class ClsTWELogger

    Private swLog As IO.StreamWriter = Nothing
    Private strFileName As String = ""

    ' ログ開始（名前からファイル名に使えない文字を置き換え、カレントフォルダに作る）
    Public Sub StartLogging(ByVal strName As String)
        ' Each character the platform forbids in file names becomes '_'; for example, "2026/12/15"
        ' gives "2026_12_15".
        For Each c As Char In IO.Path.GetInvalidFileNameChars()
            strName = strName.Replace(c, "_"c)
        Next
        strFileName = IO.Path.GetFullPath(strName & ".log")
        ' True appends, so a name used before adds to the old log instead of overwriting it.
        swLog = New IO.StreamWriter(strFileName, True)
        ' AutoFlush pushes each write to the file at once, so the file holds everything logged so
        ' far while logging is still running.
        swLog.AutoFlush = True
    End Sub

    ' TWELITE から受け取った文字列
    Public Sub AddString_TxD(ByVal str As String)
        If IsOpened() Then swLog.Write(str)
    End Sub

    ' 入力した文字
    Public Sub AddChar_RxD(ByVal c As Char)
        If IsOpened() Then swLog.Write(c)
    End Sub

    ' 入力（ペースト）した文字列
    Public Sub AddString_RxD(ByVal str As String)
        If IsOpened() Then swLog.Write(str)
    End Sub

    Public Function IsOpened() As Boolean
        Return Not IsNothing(swLog)
    End Function

    Public Function GetFileName() As String
        Return strFileName
    End Function

    ' ログ終了
    Public Sub StopLogging()
        If IsOpened() Then swLog.Close()
        swLog = Nothing
    End Sub

End Class
