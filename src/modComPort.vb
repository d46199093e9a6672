' Wraps a serial port and an FTDI device handle so a program can exchange checksummed frames with
' an attached device and reset it. listAllComPorts builds a table of usable COM ports,
' checkFtdiPorts adds FTDI details to those entries, and doConnect opens the chosen entry. Talk
' builds a request frame, starts a reply timeout and sets the receive parser to wait.
' serPort_DataReceived then rebuilds the reply byte by byte on the port's worker thread and raises
' Receive or Err. handleTick must be called by an outside timer for timeouts to fire, and the
' TWEFT_ methods work on the FTDI handle directly, so TWEFT_Open or resetLiteR with bKeepOpen must
' run first.
Imports System.IO.Ports

Public Module modComPort

    ' RS-232C通信処理

    Const TIMEOUT = 1000    ' タイムアウト時間[ms]

    ' シリアルポートオブジェクトが持つ機能を定義するインターフェース
    Public Interface IComPort

        ''' <summary>
        ''' The byte array is the reply buffer and iLen its filled length; in clsComPort this is the
        ''' shared response array, which the next reply overwrites.
        ''' </summary>
        Event Receive(ByVal sender As Object, ByRef aBytes() As Byte, ByVal iLen As Integer)
        Event Notify(ByVal sender As Object, ByRef strMsg As String)
        Event Err(ByVal sender As Object, ByRef strMsg As String)

        Sub handleTick(ByVal iTick As Integer)

        Sub Talk(ByVal type As Byte, anstype As Byte, ByRef abyMsgData() As Byte, ByVal iLenMsgData As Integer, _
                                          Optional ByVal iTimeOut As Integer = TIMEOUT)
    End Interface

    ''' <summary>
    ''' TWE-Liteを接続するCOMポートの設定情報がまとめられたクラス
    ''' </summary>
    Public Class clsComEntry
        ''' <summary>
        ''' Key of the table built by listAllComPorts; getComNumList reads the number after its
        ''' first three characters.
        ''' </summary>
        Public strName As String                                                                ' COM1 など
        Public iBaud As Integer                                                                 ' ボーレート
        Public strFtdiSerial As String                                                          ' FTDIデバイスのシリアルID(VID=0403 PID=6001 の場合)
        Public strFtdiDesc As String                                                            ' FTDIデバイスの説明。（FT_GetDeviceString で得られる）
        ''' <summary>
        ''' Set only by checkFtdiPorts and passed to FT_OpenByIndex by TWEFT_Open and resetLiteR.
        ''' </summary>
        Public iFtdiIdx As Integer                                                              ' FTDIデバイスドライバに列挙されているインデックス
        ''' <summary>
        ''' True only when the FTDI description exactly matches one of three fixed strings; both
        ''' FTDI open paths do nothing for an entry where it is False.
        ''' </summary>
        Public bIsFtdiCtl As Boolean                                                            ' 制御可能な場合 TRUE
    End Class


    ''' <summary>
    ''' セッション上での利用されるクラス
    ''' </summary>
    ''' <remarks></remarks>
    Public Class clsProtocolAns

        ''' <summary>
        ''' Index 0 holds the reply ID and index iLen-1 the checksum; the length byte itself is not
        ''' stored. A one-byte length can never fill all 1025 elements.
        ''' </summary>
        Public abyResp(1024) As Byte                                                            ' 通信応答
        Public iLen As Integer                                                                  ' 応答のバイト長
        Public iIdx As Integer                                                                  ' 応答のバイト位置
        ''' <summary>
        ''' Set by Talk and compared with abyResp(0) once a whole reply has arrived.
        ''' </summary>
        Public byRespId As Byte                                                                 ' 応答として期待している伝文の Id

    End Class

    ''' <summary>
    ''' シリアルポートの実装クラス
    ''' </summary>
    ''' <remarks></remarks>
    Public Class clsComPort
        Implements IComPort

        ' このクラス内で出してるイベント
        Public Event Receive(ByVal sender As Object, ByRef aBytes() As Byte, ByVal iLen As Integer) Implements IComPort.Receive   ' 伝文受信した場合（FTDI パススルー時も）
        Public Event Notify(ByVal sender As Object, ByRef strMsg As String) Implements IComPort.Notify                                    ' 伝文送信時（FTDI パススルー時は無い）
        Public Event Err(ByVal sender As Object, ByRef strMsg As String) Implements IComPort.Err                                           ' エラーが発生すると呼ばれる

        Private WithEvents serPort As SerialPort = Nothing                                                                                  ' シリアルポートオブジェクト
        Private bTimerEnabled As Boolean                                                                                                    ' TRUEならシリアルポートの応答待ちタイムアウトをチェックする
        Private iTimOut_ms As Integer                                                                                                       '   応答タイムアウトｍｓ数
        Private iTimPass_ms As Integer                                                                                                      '   経過無応答タイムｍｓ数

        ''' <summary>
        ''' 0 means incoming bytes are ignored, 1 means the next byte is a length, 2 means reply
        ''' bytes are being collected; only Talk sets it to 1.
        ''' </summary>
        Private eState As Integer                                                                                                           ' 応答受信時のシーケンス位置
        ''' <summary>
        ''' Also serves as the lock object in clearTimeout, so it must never be replaced.
        ''' </summary>
        Private objResp As clsProtocolAns = New clsProtocolAns                                                                              ' 応答受信時に使われるオブジェクト

        ''' <summary>
        ''' Set by TWEFT_Open or by resetLiteR with bKeepOpen; TWEFT_readString, TWEFT_writeChar,
        ''' TWEFT_writeString and TWEFT_reset do nothing while it is False.
        ''' </summary>
        Private bOpenAsFTDI As Boolean = False                                                                                              ' FTDIそのものOPENされたか？

        ' FTDIでのオープン
        Public Function TWEFT_Open(ByRef ent As clsComEntry) As Boolean
            ' When the handle is already open the function returns True without reopening; an
            ' entry that is not controllable returns False.
            If Not bOpenAsFTDI Then
                If ent.bIsFtdiCtl Then
                    FT_Status = FT_OpenByIndex(ent.iFtdiIdx, FT_Handle)                                                                     ' FTDI ドライバについて開く
                    ' Leaving here returns the function's default value, False, and keeps
                    ' bOpenAsFTDI False.
                    If FT_Status <> FT_OK Then Exit Function
                    bOpenAsFTDI = True
                    ' The rate is fixed here whatever ent.iBaud holds; TWEFT_setBaud changes it
                    ' later. This call's status is not kept.
                    FT_SetBaudRate(FT_Handle, 115200)
                    FT_Status = FT_SetDataCharacteristics(FT_Handle, FT_BITS_8, FT_STOP_BITS_1, FT_PARITY_NONE)             ' ビット長他
                End If
            End If

            Return (bOpenAsFTDI)

        End Function

        ' リセット
        '   ※FTDIのMODE1に設定し、RESET ピンを操作する。
        '     必要な場合書き込みモードにした後にリセットする
        Public Function resetLiteR(ByRef ent As clsComEntry, Optional ByVal bPgm As Boolean = False, Optional ByVal bKeepOpen As Boolean = False) As Boolean

            ' Stays True when the entry is not FTDI-controllable, and nothing is done then; False
            ' comes only from a failed open.
            resetLiteR = True

            If ent.bIsFtdiCtl Then
                ' Opens by index on every call whatever bOpenAsFTDI says, and overwrites
                ' FT_Handle.
                FT_Status = FT_OpenByIndex(ent.iFtdiIdx, FT_Handle)                                                                     ' FTDI ドライバについて開く
                If FT_Status <> FT_OK Then
                    resetLiteR = False
                    Exit Function
                End If

                ' Each bit-mode step is followed by a 100 ms pause so the pin levels hold long
                ' enough: about 300 ms on this path and 100 ms on the plain reset path.
                If bPgm Then                                                                                                            ' 書き込みモード開始
                    FT_SetBitMode(FT_Handle, &HF3, &H20)
                    Sleep(100)
                    FT_SetBitMode(FT_Handle, &HF7, &H20)                                                                                ' MODE1のモードに向す

                    Sleep(100)
                    FT_SetBitMode(FT_Handle, &HFF, &H20)
                    Sleep(100)

                Else
                    FT_SetBitMode(FT_Handle, &HFB, &H20)                                                                                ' MODE1のモードに向す

                    ' 通常リセット
                    Sleep(100)
                    FT_SetBitMode(FT_Handle, &HFF, &H20)                                                                                ' RESET を UP に
                End If

                ' With bKeepOpen the handle stays open for the TWEFT_ methods until TWEFT_Close;
                ' otherwise it is closed at once and bOpenAsFTDI is left as it was.
                If bKeepOpen Then
                    bOpenAsFTDI = True
                Else
                    FT_Close(FT_Handle)
                End If

            End If

        End Function

        ' FTDIで転送するbaudを設定する
        Public Sub TWEFT_setBaud(ByVal iBaud As Integer)
            ' No open check here: it acts on whatever FT_Handle holds, then sets 8 data bits, one
            ' stop bit and no parity again.
            FT_SetBaudRate(FT_Handle, iBaud)
            FT_Status = FT_SetDataCharacteristics(FT_Handle, FT_BITS_8, FT_STOP_BITS_1, FT_PARITY_NONE)
        End Sub

        ' TWE-Lite にひとつ RESET 
        Public Sub TWEFT_reset()
            ' Does nothing unless the FTDI handle is open; the first level is held for 100 ms
            ' before the second call.
            If bOpenAsFTDI Then
                FT_SetBitMode(FT_Handle, &HFB, &H20)
                Sleep(100)
                FT_SetBitMode(FT_Handle, &HFF, &H20)
            End If
        End Sub

        ' FTDIバッファからデータの読み込み
        Public Function TWEFT_readString() As String
            If Not bOpenAsFTDI Then
                TWEFT_readString = ""
                Exit Function
            End If

            Dim iMaxLen As Integer = 1024
            ' 10 ms read and write timeouts keep the call short, so it returns only the bytes
            ' already buffered, possibly none.
            FT_SetTimeouts(FT_Handle, 10, 10)

            TWEFT_readString = ""
            ' The buffer has one spare character beyond iMaxLen; the result is cut to iRead
            ' characters, so 5 bytes read give the first 5 characters without the trailing spaces.
            Dim strRead As String = Space(iMaxLen + 1)
            Dim iRead As Integer
            FT_Status = FT_Read_String(FT_Handle, strRead, iMaxLen, iRead)
            If iRead > 0 Then
                TWEFT_readString = Left(strRead, iRead)
            End If

        End Function

        'FTDIライタへに一つ文字を送る
        Public Sub TWEFT_writeChar(ByVal c As Char)
            If Not bOpenAsFTDI Then Exit Sub
            ' Only ab(0) is filled and sent; the other four bytes are unused.
            Dim ab(4) As Byte
            Dim iWrote As Integer
            ' Asc gives the code in the system code page, and that value must fit in a Byte for
            ' this assignment to succeed.
            ab(0) = Asc(c)
            FT_Status = FT_Write_Bytes(FT_Handle, ab(0), 1, iWrote)
        End Sub


        ' FTDIライタへに文字列を送る
        Sub TWEFT_writeString(ByVal s As String)
            If Not bOpenAsFTDI Then Exit Sub
            Try
                ' UTF-8 turns each non-ASCII character into several bytes. An empty string makes
                ' ab(0) throw, and the Catch below drops it so nothing is sent; any other failure
                ' is also silent.
                Dim ab() As Byte = System.Text.Encoding.UTF8.GetBytes(s)
                Dim iWrote As Integer
                FT_Status = FT_Write_Bytes(FT_Handle, ab(0), ab.Length, iWrote)
            Catch ex As Exception
            End Try

        End Sub

        ' FTDI終了
        Sub TWEFT_Close()
            ' The flag is cleared before closing, and FT_Close is called even when nothing was
            ' open.
            bOpenAsFTDI = False
            FT_Close(FT_Handle)
        End Sub

        ' FTDI モードでオープンしているか？
        Public Function TWEFT_isOpen() As Boolean
            TWEFT_isOpen = bOpenAsFTDI
        End Function

        ' 制御可能なFTDIコントロールを調べる
        Private Sub checkFtdiPorts(ByRef lstComPorts As Hashtable)

            Dim maxNumDevice As Integer
            Dim numDevice As Integer

            Dim strTmp As String
            ' On failure the table is left without FTDI details.
            FT_Status = FT_GetNumberOfDevices(maxNumDevice, vbNullChar, &H80000000)
            If FT_Status <> FT_OK Then Exit Sub


            For numDevice = 0 To maxNumDevice - 1
                ' The 16- and 64-character buffers receive null-terminated text, which Left cuts
                ' at the first null; the results go into FT_Serial_Number and FT_Description.
                strTmp = Space(16)
                ' シリアル取得
                FT_Status = FT_GetDeviceString(numDevice, strTmp, &H40000001)
                If FT_Status = FT_OK Then
                    FT_Serial_Number = Left(strTmp, InStr(1, strTmp, vbNullChar) - 1)
                    ' 説明取得
                    strTmp = Space(64)
                    FT_Status = FT_GetDeviceString(numDevice, strTmp, &H40000002)
                    If FT_Status = FT_OK Then
                        FT_Description = Left(strTmp, InStr(1, strTmp, vbNullChar) - 1)
                        ' COMポート番号の取得にオープンする必要がある
                        FT_Status = FT_OpenByIndex(numDevice, FT_Handle)
                        If FT_Status = FT_OK Then

                            Dim lPort As Integer
                            FT_GetComPortNumber(FT_Handle, lPort)
                            FT_Close(FT_Handle)
                            ' 0 means the device has no COM number, and it is skipped. For lPort 7
                            ' the key is "COM7"; a device whose port is not in the table, because
                            ' it could not be opened earlier, gets no details.
                            If lPort <> 0 Then
                                Dim ent As clsComEntry = Nothing

                                ent = lstComPorts("COM" & lPort.ToString)
                                If Not IsNothing(ent) Then
                                    ent.iFtdiIdx = numDevice
                                    ent.strFtdiDesc = FT_Description
                                    ent.strFtdiSerial = FT_Serial_Number
                                    If ent.strFtdiDesc = "TWE-Lite-R" Then ent.bIsFtdiCtl = True
                                    If ent.strFtdiDesc = "TWE-Lite-USB" Then ent.bIsFtdiCtl = True
                                    If ent.strFtdiDesc = "MONOSTICK" Then ent.bIsFtdiCtl = True

                                End If
                            End If
                        End If
                    End If
                End If
            Next

        End Sub

        ' 利用可能なCOMポートの一覧を返す
        Public Function listAllComPorts(Optional ByVal bNoFTDI As Boolean = False) As Hashtable

            Dim i As Integer
            Dim lstComPorts As Hashtable = New Hashtable
            Dim ports() As String

            ports = SerialPort.GetPortNames()

            ' 物理的な Com ポートの列挙
            For i = 0 To ports.Length - 1

                ' iBaud stays 0 here, so callers must set it before doConnect. A zero rate makes
                ' the SerialPort reject the assignment, and Err is raised.
                Dim ent As clsComEntry = New clsComEntry
                ent.strName = ports(i)

                ' とりあえず開いて使えるか調べる
                Dim s As SerialPort = New SerialPort
                s.PortName = ent.strName
                Dim bCanUse As Boolean = False
                Try
                    s.Open()
                    If s.IsOpen Then
                        s.Close()
                        bCanUse = True
                    End If

                Catch ex As Exception
                    bCanUse = False
                End Try

                If bCanUse Then
                    lstComPorts.Add(ent.strName, ent)
                End If

            Next

            ' With bNoFTDI the FTDI fields keep their defaults, so bIsFtdiCtl stays False for
            ' every entry.
            If Not bNoFTDI Then checkFtdiPorts(lstComPorts)

            listAllComPorts = lstComPorts

        End Function

        ' COMポートの番号リストを返す
        Function getComNumList(ByRef lstComs As Hashtable) As List(Of Integer)
            getComNumList = New List(Of Integer)

            Dim sKey As String
            Dim ent As clsComEntry

            For Each sKey In lstComs.Keys
                ent = lstComs(sKey)
                If Not IsNothing(ent) Then
                    Dim iNum As Integer

                    Try
                        ' Drops the first three characters, so "COM12" gives 12; shorter or
                        ' non-numeric names throw and are skipped, so the list can be shorter than
                        ' the table.
                        iNum = CInt(ent.strName.Remove(0, 3))
                    Catch ex As Exception
                        Continue For
                    End Try

                    getComNumList.Add(iNum)
                End If
            Next
            ' Sorted ascending, because Hashtable key order is not defined.
            getComNumList.Sort()

        End Function


        ' リスンパスに入る
        Sub doConnect(ByRef portObj As clsComEntry)

            If IsNothing(portObj) Then
                RaiseEvent Err(Me, "portObj is nothing(internal)")
                Exit Sub
            End If

            Try
                ' A new object on each call; WithEvents moves the DataReceived handler to it.
                ' serPort keeps this object even when Open fails, so isOpened then returns False.
                serPort = New SerialPort()

                serPort.PortName = portObj.strName          ' ポート名
                serPort.BaudRate = portObj.iBaud            ' ボーレート
                If serPort.IsOpen = True Then               ' The port is being used when it was opened already.
                    Throw New Exception("The Port " & serPort.PortName & " has already been in use.")
                End If
                serPort.Open()                              ' Open

            Catch ex As Exception
                ' Failures are reported only through Err; callers find out whether the port opened
                ' by calling isOpened.
                RaiseEvent Err(Me, "Cannot open the port: (" & ex.Message & ")")
            End Try

        End Sub

        ' 切断
        Sub doDisConnect()

            Try
                ' Any exception is ignored, including the one thrown when no port was ever
                ' connected.
                serPort.Dispose()
                serPort.Close()
                serPort = Nothing
            Catch ex As Exception

            End Try

        End Sub

        ' 既に open されているか
        Public Function isOpened() As Boolean
            If IsNothing(serPort) Then Return False
            Return serPort.IsOpen
        End Function

        ' ボーレートの変更
        Sub doChangeBaudRate(ByVal iBaud As Integer)

            Try
                ' If serPort is Nothing or the port rejects the rate, Err is raised with this
                ' fixed text and the exception's message is dropped.
                serPort.BaudRate = iBaud        ' Baudrate has been the same if the value passed is same as the current one.
            Catch ex As Exception
                RaiseEvent Err(Me, "Baud changing...")
            End Try

        End Sub


        ' データを送出する
        Public Sub sendBytes(ByRef abySend() As Byte, ByVal iLength As Integer)

            ' Writes the first iLength bytes. When the port is closed, onError also cancels the
            ' wait and the parser state, so a timeout Talk has just started is dropped.
            If Not IsNothing(serPort) AndAlso serPort.IsOpen = True Then
                serPort.Write(abySend, 0, iLength)
            Else
                Call onError("Port is not opened")
            End If

        End Sub

        ' タイマー合せて処理を実行する
        Public Sub handleTick(ByVal iTick As Integer) Implements IComPort.handleTick

            ' 応答を待っている時にはタイムアウト値を満たしていないか確認する
            If (bTimerEnabled = True) Then
                ' The elapsed times add up: Talk with 1000 and ticks of 100 ms fire on the tenth
                ' tick.
                iTimPass_ms += iTick
                ' iTick must be the milliseconds elapsed since the previous call. clearTimeout
                ' claims the wait, so the timeout is reported once per Talk and never beside a
                ' reply that completes on the serial thread.
                If (iTimPass_ms >= iTimOut_ms) AndAlso clearTimeout() Then
                    Call onError("Protocol timeout.")
                End If
            End If

        End Sub

        ' エラーを通知する
        ' The parser is disarmed too, so a reply that comes after the error is not delivered.
        Private Sub onError(ByRef msg As String)
            ' This can run on the caller's thread, the timer's thread or the serial thread, so Err
            ' handlers must cope with any of them.
            clearTimeout()
            eState = 0
            RaiseEvent Err(Me, msg)
        End Sub

#Region "TIMER"

        ' タイムアウトかかるようにセットする
        Private Sub setTimeout(ByVal iTimOut As Integer)

            ' Not locked; Talk calls it before sending, so a fast reply cannot find the wait not
            ' yet started.
            iTimOut_ms = iTimOut
            iTimPass_ms = 0
            bTimerEnabled = True

        End Sub

        ' タイムアウトを無効にする
        ' Returns True only to the one caller that ends a wait still armed; the lock keeps the
        ' timer and the serial thread from both ending it.
        Private Function clearTimeout() As Boolean
            SyncLock objResp
                clearTimeout = bTimerEnabled
                bTimerEnabled = False
                iTimPass_ms = 0
                ' 30000 is only a resting value until the next setTimeout.
                iTimOut_ms = 30000
            End SyncLock
        End Function
#End Region

        ' 伝文を発信する
        Public Sub Talk(ByVal type As Byte, anstype As Byte, ByRef abyMsgData() As Byte, ByVal iLenMsgData As Integer, _
                                          Optional ByVal iTimeOut As Integer = TIMEOUT) Implements IComPort.Talk
            Dim i As Integer = 0
            Dim byBuff(1024) As Byte                                                                                                ' 送信データ全体
            Dim p As Byte = 1                                                                                                       ' 処理中のバイト位置

            ' 伝文作成
            p = 1                                                                                                                   ' p=0: len, p=1: type, p=2: msg[], p=last: chksum
            ' Type goes at index 1 and the message bytes follow it, so with n data bytes p ends at
            ' 2+n.
            byBuff(p) = type
            p += 1
            For i = 0 To iLenMsgData - 1
                byBuff(p) = abyMsgData(i)
                p += 1
            Next
            ' The length byte counts the bytes that follow it: type, data and checksum. With type
            ' &H10 and data 01 02, p is 4, so byBuff(0) is 4.
            byBuff(0) = p                                                                                                           ' バッファのバイト数をセット

            ' チェックサム計算(len, type, all msg data の xor を取る）
            Dim xs As Byte = 0
            ' XOR over the length, type and data bytes. For 04 10 01 02 this gives 04 xor 10 = 14,
            ' xor 01 = 15, xor 02 = 17.
            For i = 0 To p - 1
                xs = xs Xor byBuff(i)
            Next
            byBuff(p) = xs                                                                                                          ' チェックサムは末尾に格納
            ' p is a Byte and the frame is 3+n bytes long, so n must stay at 252 or less or this
            ' step overflows.
            p += 1

            ' The wait and parser are set up before sending so a reply that arrives quickly on the
            ' serial thread finds eState 1; a failed send undoes this through onError.
            setTimeout(iTimeOut)
            objResp.byRespId = anstype
            eState = 1                                                                                                              ' wait for starting

            sendBytes(byBuff, p)
            ' A frame that could not be sent is not logged as sent.
            If Not isOpened() Then Exit Sub

            ' 送信ログ出力
            Dim abySnd() As Byte = New Byte(p - 1) {}
            Array.Copy(byBuff, 0, abySnd, 0, p)
            ' Logged as hyphen-separated hex, for example "04-10-01-02-17".
            RaiseEvent Notify(Me, BitConverter.ToString(abySnd))

        End Sub

        ' 受信に使う
        Private Sub serPort_DataReceived(ByVal sender As Object, _
        ByVal e As SerialDataReceivedEventArgs) _
        Handles serPort.DataReceived
            ' 送信データには応答として期待している伝文ID 以外は受か入れない

            If Not IsNothing(serPort) Then
                Try
                    ' Runs on the SerialPort's worker thread, not the caller's, and reads one byte
                    ' at a time until the port buffer is empty.
                    While serPort.BytesToRead > 0                                                                           ' 送られてきている内容をすべて読む。128バイト を超える場合を考慮
                        Try
                            Dim byRead As Byte = serPort.ReadByte

                            Select Case eState
                                Case 1                                                                                      ' LEN
                                    ' This value counts the bytes after the length byte: ID, data
                                    ' and checksum.
                                    objResp.iLen = byRead                                                                   '   総バイト数
                                    objResp.iIdx = 0                                                                        '   位置リセット
                                    eState += 1
                                Case 2                                                                                      ' DATA (final byte will be check sum byte)
                                    objResp.abyResp(objResp.iIdx) = byRead
                                    objResp.iIdx += 1
                                    ' For the reply 04 11 AA BB 04, iLen is 4 and the frame ends
                                    ' when the fourth byte after the length is stored.
                                    If objResp.iIdx = objResp.iLen Then                                                     ' 最後に到達した
                                        '   正常性チェック
                                        Dim blnOk As Boolean = True
                                        ' The parser goes idle before the checks, so later bytes
                                        ' are ignored until the next Talk.
                                        eState = 0
                                        ' A reply whose wait already ended in a timeout is dropped.
                                        If Not clearTimeout() Then Continue While
                                        If objResp.abyResp(0) <> objResp.byRespId Then blnOk = False                        '   レスポンスIDが期待と異なればエラー

                                        ' The XOR starts from the length and covers all stored
                                        ' bytes but the last, as in Talk: 04 xor 11 xor AA xor BB
                                        ' = 04, which must equal abyResp(3).
                                        Dim xs As Byte = objResp.iLen
                                        For i As Integer = 0 To objResp.iLen - 2
                                            xs = xs Xor objResp.abyResp(i)
                                        Next
                                        If xs <> objResp.abyResp(objResp.iLen - 1) Then blnOk = False                       '   チェックサムエラー

                                        If blnOk = True Then
                                            ' 受信処理
                                            RaiseEvent Receive(Me, objResp.abyResp, objResp.iLen)
                                        Else
                                            Call onError("Receive Error!")
                                        End If
                                    End If

                                ' Bytes that arrive when no Talk is waiting are read and dropped.
                                Case 0      ' wait for starting

                            End Select

                        Catch objEx As Exception
                            ' A failed read or an exception from a handler ends this pass; unread
                            ' bytes stay in the port until the next DataReceived, and with eState
                            ' 0 they are dropped.
                            eState = 0

                            Exit Sub
                        End Try

                    End While

                Catch objEx As Exception
                    eState = 0

                End Try
            End If
        End Sub

    End Class


End Module
