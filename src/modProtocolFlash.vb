''' <summary>
''' Drives a flash-programming command sequence over a serial port. The caller calls one method on
''' clsProtocol at a time, such as changeBaud, readMac, getChipID, identifyFlash, selectFlash,
''' eraseFlash, writeFlash or verifyFlash. Each call builds a worker whose constructor sends the
''' request with objPort.Talk. clsProtocol passes every reply from the port to whichever worker it
''' created last, and re-raises that worker's Notify and Err events with itself as sender. All
''' workers share one clsProtocolFlashData owned by clsProtocol. A caller should therefore wait for
''' FINISHED or an error before starting the next command, or the pending reply reaches the new
''' worker.
''' </summary>
Public Module modProtocolFlash
    ''' <summary>
    ''' Message kinds carried in iId of the Notify and Err events; the numeric values start at 0 for
    ''' FINISHED and count up in declaration order.
    ''' </summary>
    Public Enum E_FLASH_PROTOCOL_MSG As Integer
        FINISHED = 0
        PROGRESS
        ERR_STATE
        ERR_TIMEOUT
        ERR_OTHER
        START
        KICK
        NEW_STATE
        MSG_TO_TWE
        MSG_FR_TWE
        GOTERM
    End Enum

    ''' <summary>
    ''' Results shared across workers: the flash manufacturer and type bytes and the 32-bit chip ID,
    ''' filled in by the workers' Receive methods.
    ''' </summary>
    Public Class clsProtocolFlashData
        Public iIdFlashManufacturer As Integer
        Public iIdFlashType As Integer
        Public iIdChipData As Integer
    End Class

    ''' <summary>
    ''' Common state every worker needs: the port to talk on and the shared result object, both set
    ''' in each subclass constructor before the first Talk.
    ''' </summary>
    Public Class clsProtocolWorker
        Protected eState As Integer
        Protected WithEvents objPort As modComPort.IComPort     ' ポートの参照
        Protected sFlashData As clsProtocolFlashData
    End Class

    ''' <summary>
    ''' Contract clsProtocol relies on: it hooks both events through a WithEvents field and calls
    ''' Receive with every frame the port delivers while this worker is current.
    ''' </summary>
    Public Interface IProtocolWorker
        Event Notify(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String)
        Event Err(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String)
        Sub Receive(sender As Object, ByRef aBytes() As Byte, iLen As Integer)
    End Interface

    Public Class clsPwChangeBaud
        Inherits clsProtocolWorker
        Implements IProtocolWorker
        Public Event Notify(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Notify
        Public Event Err(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Err

        Public Sub New(ByRef objP As modComPort.IComPort, ByRef objF As clsProtocolFlashData)

            objPort = objP
            sFlashData = objF

            ' ボーレートを上げる
            Dim abyData(1) As Byte
            abyData(0) = 1 ' 1: 1M/2M
            ' The second Talk argument is the reply code that Receive checks in byte 0; this
            ' request uses a 100 ms timeout, shorter than the other commands.
            objPort.Talk(&H27, &H28, abyData, 1, 100)
        End Sub

        Public Sub Receive(sender As Object, ByRef aBytes() As Byte, iLen As Integer) Implements IProtocolWorker.Receive
            ' データを格納
            sFlashData.iIdFlashManufacturer = aBytes(2)
            sFlashData.iIdFlashType = aBytes(3)

            ' エラー判定
            If aBytes(0) <> &H28 Or aBytes(1) <> 0 Then
                ' A reply fails when byte 0 is not the expected reply code or byte 1 (the status)
                ' is nonzero; the status goes out as iParam and in the message text, the pattern
                ' every worker here follows.
                RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_STATE, aBytes(1), "Change Baud (" & aBytes(1).ToString & ")")
            Else
                RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, 0, "Change Baud")
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Reads a fixed block of device memory and turns it into a "TWE#" identifier string.
    ''' </summary>
    Public Class clsPwReadMacAddr
        Inherits clsProtocolWorker
        Implements IProtocolWorker
        Public Event Notify(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Notify
        Public Event Err(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Err

        Public Sub New(ByRef objP As modComPort.IComPort, ByRef objF As clsProtocolFlashData)

            objPort = objP
            sFlashData = objF

            ' コマンド送信
            Dim abyData(6) As Byte
            Dim abyBytes() As Byte
            ' The Long constant's four low bytes go into request bytes 0–3, low byte first, then 8
            ' and 0 follow; the whole 7-byte request is sent even though only the little-endian
            ' branch fills it.
            abyBytes = BitConverter.GetBytes(&H1001570L)

            If BitConverter.IsLittleEndian = True Then
                abyData(0) = abyBytes(0)
                abyData(1) = abyBytes(1)
                abyData(2) = abyBytes(2)
                abyData(3) = abyBytes(3)
                abyData(4) = 8
                abyData(5) = 0

            Else
                RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_OTHER, 0, "Flash Write (BigEndian!)")
            End If

            objPort.Talk(&H1F, &H20, abyData, 7, 1000)

        End Sub

        ''' <summary>
        ''' Reply layout: byte 0 is the reply code, byte 1 the status, and bytes 2 to 9 the memory
        ''' read back.
        ''' </summary>
        Public Sub Receive(sender As Object, ByRef aBytes() As Byte, iLen As Integer) Implements IProtocolWorker.Receive
            ' エラー判定
            If aBytes(0) <> &H20 Or aBytes(1) <> 0 Then
                RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_STATE, aBytes(1), "Flash identify (" & aBytes(1).ToString & ")")
            Else
                Dim sMacAddr As String
                Dim bOK As Boolean
                Dim idx As Integer

                bOK = True
                ' The identifier is accepted only when bytes 2–5 are exactly 00 1B C5 01 and the
                ' high nibble of byte 6 is 2; any other pattern yields "-".
                If aBytes(2) <> 0 Then bOK = False
                If aBytes(3) <> &H1B Then bOK = False
                If aBytes(4) <> &HC5 Then bOK = False
                If aBytes(5) <> &H1 Then bOK = False
                If (aBytes(6) And &HF0) <> &H20 Then bOK = False

                If bOK = True Then

                    ' This writes the masked value back into the received array itself, so
                    ' anything else holding that buffer sees the change.
                    aBytes(6) = CByte(aBytes(6) Mod 16) ' 先頭4bitを0に設定（将来バージョンが変わったとき用のマスク）
                    ' One hex digit from byte 6, then two per byte for bytes 7–9, giving seven
                    ' digits; for bytes 6–9 = 23 45 67 89 the result is "3456789" and the message
                    ' "TWE#3456789".
                    sMacAddr = aBytes(6).ToString("X1")
                    For idx = 7 To 9
                        sMacAddr += aBytes(idx).ToString("X2")
                    Next

                Else
                    sMacAddr = "-"
                End If

                RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, 0, "TWE#" & sMacAddr)
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Asks for the flash manufacturer and type IDs; the request carries no payload.
    ''' </summary>
    Public Class clsPwIdentifyFlash
        Inherits clsProtocolWorker
        Implements IProtocolWorker
        Public Event Notify(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Notify
        Public Event Err(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Err

        Public Sub New(ByRef objP As modComPort.IComPort, ByRef objF As clsProtocolFlashData)

            objPort = objP
            sFlashData = objF

            objPort.Talk(&H25, &H26, Nothing, 0, 1000)

        End Sub

        ''' <summary>
        ''' Bytes 2 and 3 are stored before the status check, so a failed reply still overwrites the
        ''' shared values.
        ''' </summary>
        Public Sub Receive(sender As Object, ByRef aBytes() As Byte, iLen As Integer) Implements IProtocolWorker.Receive
            ' データを格納
            sFlashData.iIdFlashManufacturer = aBytes(2)
            sFlashData.iIdFlashType = aBytes(3)

            ' エラー判定
            If aBytes(0) <> &H26 Or aBytes(1) <> 0 Then
                RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_STATE, aBytes(1), "Flash identify (" & aBytes(1).ToString & ")")
            Else
                RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, 0, "Flash identified Mnfg:" & _
                                  sFlashData.iIdFlashManufacturer.ToString & "/Type:" & sFlashData.iIdFlashType.ToString)
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Asks for the chip ID and reports it both as iParam and as eight hex digits in the message.
    ''' </summary>
    Public Class clsPwReadChipID
        Inherits clsProtocolWorker
        Implements IProtocolWorker
        Public Event Notify(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Notify
        Public Event Err(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Err

        Public Sub New(ByRef objP As modComPort.IComPort, ByRef objF As clsProtocolFlashData)

            objPort = objP
            sFlashData = objF

            objPort.Talk(&H32, &H33, Nothing, 0, 1000)

        End Sub

        ''' <summary>
        ''' Bytes 2–5 are read as a big-endian 32-bit value: 10 00 80 05 gives &amp;H10008005.
        ''' </summary>
        Public Sub Receive(sender As Object, ByRef aBytes() As Byte, iLen As Integer) Implements IProtocolWorker.Receive
            ' データを格納
            sFlashData.iIdChipData = CInt(aBytes(5)) + (CInt(aBytes(4)) << 8) + (CInt(aBytes(3)) << 16) + (CInt(aBytes(2)) << 24)

            ' エラー判定
            If aBytes(0) <> &H33 Or aBytes(1) <> 0 Then
                RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_STATE, aBytes(1), "Chip ID (" & aBytes(1).ToString & ")")
            Else
                ' If byte 2 is &H80 or above the Integer is negative, so iParam is negative, while
                ' "X8" still prints all eight hex digits, e.g. "80000001".
                RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, sFlashData.iIdChipData, "Chip identified:" & sFlashData.iIdChipData.ToString("X8"))
            End If

        End Sub


    End Class

    ''' <summary>
    ''' Sends a one-byte flash selector; clsProtocol always passes &amp;H8.
    ''' </summary>
    Public Class clsPwSelectFlash
        Inherits clsProtocolWorker
        Implements IProtocolWorker
        Public Event Notify(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Notify
        Public Event Err(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Err

        Public Sub New(ByRef objP As modComPort.IComPort, ByRef objF As clsProtocolFlashData, ByVal iFlashID As Byte)

            objPort = objP
            sFlashData = objF

            ' フラッシュ選択
            Dim abyData(1) As Byte
            abyData(0) = iFlashID
            objPort.Talk(&H2C, &H2D, abyData, 1, 1000)

        End Sub

        Public Sub Receive(sender As Object, ByRef aBytes() As Byte, iLen As Integer) Implements IProtocolWorker.Receive
            ' エラー判定
            If aBytes(0) <> &H2D Or aBytes(1) <> 0 Then
                RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_STATE, aBytes(1), "Flash Select (" & aBytes(1).ToString & ")")
            Else
                RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, 0, "Flash Select")
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Issues the erase command with no payload and a 2000 ms timeout, twice the usual 1000 ms.
    ''' </summary>
    Public Class clsPwEraseFlash
        Inherits clsProtocolWorker
        Implements IProtocolWorker
        Public Event Notify(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Notify
        Public Event Err(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Err

        Public Sub New(ByRef objP As modComPort.IComPort, ByRef objF As clsProtocolFlashData)

            objPort = objP
            sFlashData = objF

            ' 消去コマンド
            objPort.Talk(&H7, &H8, Nothing, 0, 2000)

        End Sub

        Public Sub Receive(sender As Object, ByRef aBytes() As Byte, iLen As Integer) Implements IProtocolWorker.Receive
            ' エラー判定
            If aBytes(0) <> &H8 Or aBytes(1) <> 0 Then
                RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_STATE, aBytes(1), "Flash Erase (" & aBytes(1).ToString & ")")
            Else
                RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, 0, "Flash Erase")
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Writes or verifies a firmware image block by block, sending the next request from each good
    ''' reply so only one block is ever in flight.
    ''' </summary>
    Public Class clsPwWriteFlash
        Inherits clsProtocolWorker
        Implements IProtocolWorker
        Public Event Notify(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Notify
        Public Event Err(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String) Implements IProtocolWorker.Err

        Private Const BLOCK_SIZE As Integer = 128
        Private strFileName As String
        ''' <summary>
        ''' Holds the image body after its 4-byte header; VB bounds make this 1280*128+1 = 163841
        ''' bytes, and a longer body makes FileStream.Read throw, which openFile turns into failure.
        ''' </summary>
        Private abyData(1280 * BLOCK_SIZE) As Byte
        Private abyHeader(4) As Byte
        Private iDataLen As Integer
        Private iDataLenRest As Integer
        Private iDataIdx As Integer
        Private abyDataBlock(BLOCK_SIZE + 4) As Byte
        ''' <summary>
        ''' Fixed for the worker's lifetime: True selects the verify path in both the constructor
        ''' and Receive.
        ''' </summary>
        Private bVerify As Boolean = False
        Private iLastProgress As Integer
        ''' <summary>
        ''' Set once the last block is handled, so later replies are ignored and FINISHED is raised
        ''' only once.
        ''' </summary>
        Private bFinished As Boolean
        Private timStart As DateTime
        Private timEnd As DateTime

        ''' <summary>
        ''' openFile must run first because performWrite and performVerify rely on iDataLen and
        ''' iDataIdx; the timer starts just before the first block request.
        ''' </summary>
        Public Sub New(ByRef objP As modComPort.IComPort, ByRef objF As clsProtocolFlashData, ByRef strFname As String, Optional ByVal _bVerify As Boolean = False)

            objPort = objP
            sFlashData = objF
            strFileName = strFname
            bVerify = _bVerify
            bFinished = False

            If openFile() = True Then
                timStart = DateTime.Now
                If (bVerify = True) Then
                    performVerify()
                Else
                    performWrite()
                End If
            Else
                ' A failed open escapes as an exception, which writeFlash and verifyFlash catch
                ' and report as a file-open error.
                Throw New Exception
            End If

        End Sub

        ''' <summary>
        ''' Loads the whole file into memory: the first 4 bytes go to abyHeader and everything after
        ''' into abyData, then the block cursor is reset to 0; returns False on any exception,
        ''' closing the stream if it was opened.
        ''' </summary>
        Private Function openFile() As Boolean
            Dim bRet As Boolean = False
            Dim fs As IO.FileStream = Nothing
            Dim strFN As String

            strFN = strFileName

            Try
                ' ファイルを開く
                fs = New System.IO.FileStream( _
                    strFN, _
                    IO.FileMode.Open, _
                    IO.FileAccess.Read _
                    )

                Dim iLen As Integer = CInt(fs.Length)
                Dim iLenB As Integer
                Dim iLenRest As Integer = iLen
                Dim iIdx As Integer = 0
                ' Files shorter than one block are refused, which also guarantees the 4-byte
                ' header exists.
                If iLen < BLOCK_SIZE Then
                    Throw New Exception
                End If

                fs.Read(abyHeader, 0, 4)
                iLenRest -= 4

                ' ファイルデータ読み取り
                While iLenRest > 0
                    ' Reads in chunks of at most 1024 bytes, advancing by what Read actually
                    ' returned, until the whole body is in memory.
                    iLenB = fs.Read(abyData, iIdx, Math.Min(1024, iLenRest))
                    iIdx += iLenB
                    iLenRest -= iLenB
                End While

                fs.Close()

                ' Lengths exclude the header, so data index 0 is file offset 4.
                iDataLen = iLen - 4
                iDataLenRest = iLen - 4
                iDataIdx = 0
                bRet = True

            Catch ex As System.Exception
                If IsNothing(fs) = False Then
                    fs.Close()
                End If
                bRet = False
            End Try

            Return (bRet)
        End Function

        ' 書き込み用コマンドを発行
        Private Sub performWrite()
            ' Sends the next block: a 4-byte little-endian data offset followed by min(128,
            ' remaining) bytes; a 300-byte body goes out as 128, 128 and 44 bytes at offsets 0,
            ' 128 and 256.
            If (iDataIdx < iDataLen) Then
                Dim iLenB As Integer
                Dim abyBytes() As Byte

                iLenB = iDataLen - iDataIdx
                If iLenB > BLOCK_SIZE Then
                    iLenB = BLOCK_SIZE
                End If

                abyBytes = BitConverter.GetBytes(iDataIdx)
                If BitConverter.IsLittleEndian = True Then
                    abyDataBlock(0) = abyBytes(0)
                    abyDataBlock(1) = abyBytes(1)
                    abyDataBlock(2) = abyBytes(2)
                    abyDataBlock(3) = abyBytes(3)

                Else
                    RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_OTHER, 0, "Flash Write (BigEndian!)")
                End If

                Array.Copy(abyData, iDataIdx, abyDataBlock, 4, iLenB)
                ' The cursor moves past the block before the reply arrives, so after the last
                ' block it already equals iDataLen and the next good reply finishes the write.
                iDataIdx += iLenB

                objPort.Talk(&H9, &HA, abyDataBlock, iLenB + 4, 1000)
            End If
        End Sub

        ' ベリファイ用コマンドを発行
        Private Sub performVerify()
            ' Requests a block for comparison without moving the cursor; Receive advances it only
            ' after the returned bytes match.
            If (iDataIdx < iDataLen) Then
                Dim abyBytes() As Byte

                abyBytes = BitConverter.GetBytes(iDataIdx)
                If BitConverter.IsLittleEndian = True Then
                    abyDataBlock(0) = abyBytes(0)
                    abyDataBlock(1) = abyBytes(1)
                    abyDataBlock(2) = abyBytes(2)
                    abyDataBlock(3) = abyBytes(3)

                Else
                    RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_OTHER, 0, "Flash Verify (BigEndian!)")
                End If

                ' The requested length is always 128, even for a short final block; Receive
                ' compares only the bytes that remain.
                abyDataBlock(4) = BLOCK_SIZE

                objPort.Talk(&HB, &HC, abyDataBlock, 5, 1000)
            End If
        End Sub

        ''' <summary>
        ''' Each good reply either completes the job, raising FINISHED with the elapsed milliseconds
        ''' as iParam, or sends the next request and reports progress.
        ''' </summary>
        Public Sub Receive(sender As Object, ByRef aBytes() As Byte, iLen As Integer) Implements IProtocolWorker.Receive
            ' 処理中に完了通知(魔イベント)を受信した場合
            If bFinished Then
                Exit Sub
            End If

            If (bVerify = True) Then
                ' ベリファイ
                If (aBytes(0) <> &HC Or aBytes(1) <> 0) Then
                    RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_STATE, aBytes(1), "Flash Verify (" & aBytes(1).ToString & ")")
                Else
                    Dim iLenB As Integer

                    ' The compare length is recomputed the same way performVerify picked its
                    ' offset: min(128, iDataLen - iDataIdx).
                    iLenB = iDataLen - iDataIdx
                    If iLenB > BLOCK_SIZE Then
                        iLenB = BLOCK_SIZE
                    End If

                    ' データの確認
                    For i = 0 To iLenB - 1
                        Dim iIndexI As Integer

                        iIndexI = iDataIdx + i
                        ' Returned data starts at reply byte 2, after the reply code and status.
                        If abyData(iIndexI) <> aBytes(i + 2) Then
                            ' A mismatch is reported through Notify, not Err, with iParam as the
                            ' file offset (data index plus the 4 header bytes, so index 10 gives
                            ' 14); no further block is requested.
                            RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.ERR_OTHER, iIndexI + 4, "Flash Verify")
                            Exit Sub
                        End If
                    Next

                    iDataIdx += iLenB

                    If (iDataIdx >= iDataLen) Then
                        bFinished = True
                        timEnd = DateTime.Now
                        Dim spDiff As TimeSpan
                        spDiff = timEnd - timStart
                        RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, CInt(spDiff.TotalMilliseconds), "Flash Verify")
                    Else
                        performVerify()

                        Dim iC As Integer
                        ' Floating division then CInt rounding: 128 of 300 gives 42.67 and reports
                        ' 43; PROGRESS goes out only when the rounded percent changes.
                        iC = CInt(iDataIdx * 100 / iDataLen)
                        If iC <> iLastProgress Then
                            RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.PROGRESS, iC, Nothing)
                        End If
                        iLastProgress = iC
                    End If

                End If
            Else
                ' 書き込み
                If (aBytes(0) <> &HA Or aBytes(1) <> 0) Then
                    RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_STATE, aBytes(1), "Flash Write (" & aBytes(1).ToString & ")")
                Else
                    ' Equality suffices here because performWrite never moves the cursor past
                    ' iDataLen.
                    If iDataIdx = iDataLen Then
                        ' ライトの場合ここに入る
                        bFinished = True
                        timEnd = DateTime.Now
                        Dim spDiff As TimeSpan
                        spDiff = timEnd - timStart
                        RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.FINISHED, CInt(spDiff.TotalMilliseconds), "Flash Write")

                    Else
                        ' The next block is sent first, so the percent reported counts data
                        ' already sent, not only data acknowledged.
                        performWrite()

                        Dim iC As Integer
                        iC = CInt(iDataIdx * 100 / iDataLen)
                        If iC <> iLastProgress Then
                            RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.PROGRESS, iC, Nothing)
                        End If
                        iLastProgress = iC
                    End If
                End If
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Single entry point for the caller: it owns the port subscription, the shared result object
    ''' and the current worker, and maps port events onto the same Notify and Err pair that workers
    ''' raise.
    ''' </summary>
    Public Class clsProtocol
        Public Event Notify(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String)
        Public Event Err(sender As Object, iId As E_FLASH_PROTOCOL_MSG, iParam As Integer, strMsg As String)

        ' 通信系
        Private WithEvents objPort As modComPort.IComPort ' ポートの参照

        ''' <summary>
        ''' Replacing this field detaches the previous worker's events, so only the newest worker's
        ''' Notify and Err reach the caller.
        ''' </summary>
        Private WithEvents objWorker As IProtocolWorker
        Private sFlashInfo As clsProtocolFlashData

        Public Sub New(ByRef objP As modComPort.IComPort)
            objPort = objP
            sFlashInfo = New clsProtocolFlashData
        End Sub

        ''' <summary>
        ''' Any port error is reported as ERR_TIMEOUT, whatever its cause.
        ''' </summary>
        Private Sub objPort_Err(sender As Object, ByRef strMsg As String) Handles objPort.Err
            RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_TIMEOUT, 0, strMsg)
        End Sub

        Public Sub handleTick(ByVal iTick As Integer)
            objPort.handleTick(iTick)
        End Sub

        ''' <summary>
        ''' Every reply is first echoed to the caller as MSG_FR_TWE and only then handed to the
        ''' worker, so the raw frame always appears before the worker's FINISHED or error.
        ''' </summary>
        Private Sub objPort_Receive(sender As Object, ByRef aBytes() As Byte, iLen As Integer) Handles objPort.Receive
            ' 通知を送信
            Dim abyData() As Byte
            ReDim abyData(iLen)
            ' The echo is a length byte then the payload, formatted by BitConverter.ToString: two
            ' bytes 28 00 become "02-28-00". CByte throws if iLen exceeds 255.
            abyData(0) = CByte(iLen)
            Array.Copy(aBytes, 0, abyData, 1, iLen)
            RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.MSG_FR_TWE, 0, BitConverter.ToString(abyData))

            ' Workerに流す
            If IsNothing(objWorker) = False Then
                ' With no worker yet, replies are only echoed.
                objWorker.Receive(sender, aBytes, iLen)
            End If
        End Sub

        Private Sub objWorker_Err(sender As Object, iId As Integer, iParam As Integer, strMsg As String) Handles objWorker.Err
            RaiseEvent Err(Me, iId, iParam, strMsg)
        End Sub
        Private Sub objWorker_Notify(sender As Object, iId As Integer, iParam As Integer, strMsg As String) Handles objWorker.Notify
            RaiseEvent Notify(Me, iId, iParam, strMsg)
        End Sub


        ''' <summary>
        ''' Each command method builds a worker whose constructor sends the request at once; the
        ''' result arrives later through Notify or Err.
        ''' </summary>
        Public Sub changeBaud()
            objWorker = New clsPwChangeBaud(objPort, sFlashInfo)
        End Sub

        Public Sub readMac()
            objWorker = New clsPwReadMacAddr(objPort, sFlashInfo)
        End Sub

        Public Sub getChipID()
            objWorker = New clsPwReadChipID(objPort, sFlashInfo)
        End Sub

        Public Sub identifyFlash()
            objWorker = New clsPwIdentifyFlash(objPort, sFlashInfo)
        End Sub

        Public Sub selectFlash()
            objWorker = New clsPwSelectFlash(objPort, sFlashInfo, &H8)
        End Sub

        Public Sub eraseFlash()
            objWorker = New clsPwEraseFlash(objPort, sFlashInfo)
        End Sub

        Public Sub writeFlash(ByVal strFileFirm As String)
            Try
                ' If the constructor throws, the assignment never happens and the previous worker
                ' stays current.
                objWorker = New clsPwWriteFlash(objPort, sFlashInfo, strFileFirm)
            Catch ex As Exception
                RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_OTHER, 0, "Flash Write (file open)")
            End Try
        End Sub

        Public Sub verifyFlash(ByVal strFileFirm As String)
            Try
                ' The same worker class in verify mode reads the same image file and compares the
                ' device's contents against it.
                objWorker = New clsPwWriteFlash(objPort, sFlashInfo, strFileFirm, True)
            Catch ex As Exception
                RaiseEvent Err(Me, E_FLASH_PROTOCOL_MSG.ERR_OTHER, 0, "Flash Verify (file open)")
            End Try
        End Sub

        ''' <summary>
        ''' Outgoing traffic reported by the port is forwarded as MSG_TO_TWE.
        ''' </summary>
        Private Sub objPort_Notify(sender As Object, ByRef strMsg As String) Handles objPort.Notify
            RaiseEvent Notify(Me, E_FLASH_PROTOCOL_MSG.MSG_TO_TWE, 0, strMsg)
        End Sub

    End Class

End Module
