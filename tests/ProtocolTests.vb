''' <summary>
''' Connection check, write, verify and erase through clsProtocol over clsComPort as frmMain joins
''' them, then the rules they rest on.
''' </summary>
Public Class ProtocolTests

    ' What clsProtocol reports: (bErr, eId, iParam, strMsg)
    Private evProtocol As New Collections.Concurrent.BlockingCollection(Of Tuple(Of Boolean, E_FLASH_PROTOCOL_MSG, Integer, String))
    ''' <summary>
    ''' This is -1 until the first PROGRESS event; a finished write leaves 100 here.
    ''' </summary>
    Private iLastProgress As Integer = -1

    ' A port of the test's own: it answers only what the test hands it with Reply.
    Private Class TestPort
        Implements IComPort
        ''' <summary>
        ''' Receive is raised only from Reply, while Talk sends nothing and handleTick keeps no
        ''' time, so no timeout can fire on this port.
        ''' </summary>
        Public Event Receive(ByVal sender As Object, ByRef aBytes() As Byte, ByVal iLen As Integer) Implements IComPort.Receive
        Public Event Notify(ByVal sender As Object, ByRef strMsg As String) Implements IComPort.Notify
        Public Event Err(ByVal sender As Object, ByRef strMsg As String) Implements IComPort.Err

        Public Sub handleTick(ByVal iTick As Integer) Implements IComPort.handleTick
        End Sub

        Public Sub Talk(ByVal type As Byte, anstype As Byte, ByRef abyMsgData() As Byte, ByVal iLenMsgData As Integer, Optional ByVal iTimeOut As Integer = 1000) Implements IComPort.Talk
        End Sub

        Public Sub Reply(ByVal ParamArray aBytes() As Byte)
            ' The tests below hand over the reply type, the status byte and then the data, with no
            ' length byte or checksum.
            RaiseEvent Receive(Me, aBytes, aBytes.Length)
        End Sub
    End Class

    Private Function NewProtocol(ByVal objPort As IComPort) As clsProtocol
        Dim prtcl As New clsProtocol(objPort)
        ' The handlers run on whatever thread clsProtocol raises on; the blocking collection hands
        ' the events to the test thread in order.
        AddHandler prtcl.Notify, Sub(s, iId, iParam, strMsg)
                                     If iId = E_FLASH_PROTOCOL_MSG.PROGRESS Then iLastProgress = iParam
                                     evProtocol.Add(Tuple.Create(False, CType(iId, E_FLASH_PROTOCOL_MSG), iParam, strMsg))
                                 End Sub
        ' Item1 tells the two kinds apart: True for Err events, False for Notify events.
        AddHandler prtcl.Err, Sub(s, iId, iParam, strMsg) evProtocol.Add(Tuple.Create(True, CType(iId, E_FLASH_PROTOCOL_MSG), iParam, strMsg))
        Return prtcl
    End Function

    ' The next event that ends a step; frame logs and progress are passed over.
    Private Function NextResult() As Tuple(Of Boolean, E_FLASH_PROTOCOL_MSG, Integer, String)
        Dim ev As Tuple(Of Boolean, E_FLASH_PROTOCOL_MSG, Integer, String) = Nothing
        Do
            ' Each wait lasts up to 5 seconds; an empty collection fails the test with "no reply".
            Assert.True(evProtocol.TryTake(ev, 5000), "no reply")
        Loop While ev.Item2 = E_FLASH_PROTOCOL_MSG.MSG_TO_TWE Or ev.Item2 = E_FLASH_PROTOCOL_MSG.MSG_FR_TWE Or ev.Item2 = E_FLASH_PROTOCOL_MSG.PROGRESS
        Return ev
    End Function

    Private Function Finished() As Tuple(Of Boolean, E_FLASH_PROTOCOL_MSG, Integer, String)
        Dim ev = NextResult()
        ' Only the flag and the kind are compared; callers read Item3 or Item4 from the returned
        ' tuple.
        Assert.Equal(Tuple.Create(False, E_FLASH_PROTOCOL_MSG.FINISHED), Tuple.Create(ev.Item1, ev.Item2))
        Return ev
    End Function

    ' The module's entry as frmMain lists it.
    Friend Shared Function ModuleEntry(ByVal serObject As clsComPort) As clsComEntry
        ' This takes the first entry with bIsFtdiCtl set; First throws if there is none.
        Return serObject.listAllComPorts().Values.Cast(Of clsComEntry)().First(Function(e) e.bIsFtdiCtl)
    End Function

    ' As a run starts: reset into program mode, then open at 38400.
    Private Function Connect() As clsComPort
        Dim serObject As New clsComPort
        Dim ent As clsComEntry = ModuleEntry(serObject)
        ' Here resetLiteR gets (True, False); TerminalTests passes (False, True) to open the FTDI
        ' terminal instead.
        Assert.True(serObject.resetLiteR(ent, True, False))
        ' The boot loader is first spoken to at 38400; the connection check raises the speed to
        ' 1000000 after changeBaud.
        ent.iBaud = 38400
        serObject.doConnect(ent)
        Assert.True(serObject.isOpened())
        Return serObject
    End Function

    ' A BLUE firmware file whose data byte at iChanged (counted after the header) is changed.
    Friend Shared Function FirmwareFile(ByVal iLen As Integer, Optional ByVal iChanged As Integer = -1) As String
        Dim strFile As String = IO.Path.GetTempFileName()
        Dim aby(iLen - 1) As Byte
        ' The four header bytes come first and are not counted by iChanged.
        aby(0) = &H4 : aby(1) = &H3 : aby(2) = &H0 : aby(3) = &H8
        For i As Integer = 4 To iLen - 1
            ' Values run i Mod 251, so byte 300 holds 49, and a block written at the wrong address
            ' would not match.
            aby(i) = CByte(i Mod 251)
        Next
        ' XOR with &H5A always changes the byte; iChanged 300 alters file byte 304.
        If iChanged >= 0 Then aby(iChanged + 4) = CByte(aby(iChanged + 4) Xor &H5A)
        IO.File.WriteAllBytes(strFile, aby)
        Return strFile
    End Function

    <Fact>
    Public Sub ConnectionCheckReadsChipSerialNumberAndFlash()
        Dim serObject As clsComPort = Connect()
        Dim prtcl As clsProtocol = NewProtocol(serObject)

        ' The speed request goes out at 38400, then this side switches to 1000000, and the chip,
        ' serial number and flash queries follow at the new rate.
        prtcl.changeBaud()
        Finished()
        serObject.doChangeBaudRate(1000000)
        prtcl.getChipID()
        ' Item3 carries the chip ID; only its low 16 bits, &H8686, are checked.
        Assert.Equal(&H8686, Finished().Item3 And &HFFFF)
        prtcl.readMac()
        Assert.Matches("^TWE#[0-9A-F]{7}$", Finished().Item4)
        prtcl.identifyFlash()
        Finished()
        prtcl.selectFlash()
        Finished()
        serObject.doDisConnect()
    End Sub

    <Fact>
    Public Sub WriteStoresTheFirmwareInBlocks()
        Dim serObject As clsComPort = Connect()
        Dim prtcl As clsProtocol = NewProtocol(serObject)
        Dim strFile As String = FirmwareFile(1000)

        ' Erasing first means the write lands on blank flash.
        prtcl.eraseFlash()
        Finished()
        prtcl.writeFlash(strFile)
        Finished()
        ' The last PROGRESS event seen reported 100.
        Assert.Equal(100, iLastProgress)
        prtcl.verifyFlash(strFile)
        Finished()
        serObject.doDisConnect()
    End Sub

    <Fact>
    Public Sub VerifyReportsTheFileOffsetOfADifference()
        Dim serObject As clsComPort = Connect()
        Dim prtcl As clsProtocol = NewProtocol(serObject)

        prtcl.eraseFlash()
        Finished()
        prtcl.writeFlash(FirmwareFile(1000))
        Finished()
        prtcl.verifyFlash(FirmwareFile(1000, 300))
        ' The difference is at data byte 300, reported as 304 because the 4 header bytes count; it
        ' arrives as a Notify (False) with ERR_OTHER, not as an Err.
        Assert.Equal(Tuple.Create(False, E_FLASH_PROTOCOL_MSG.ERR_OTHER, 304, "Flash Verify"), NextResult())
        serObject.doDisConnect()
    End Sub

    <Fact>
    Public Sub EraseBlanksTheFlash()
        Dim serObject As clsComPort = Connect()
        Dim prtcl As clsProtocol = NewProtocol(serObject)
        Dim strFile As String = FirmwareFile(1000)

        prtcl.writeFlash(strFile)
        Finished()
        prtcl.eraseFlash()
        Finished()
        prtcl.verifyFlash(strFile)
        ' After erasing, no data byte matches any more, so the very first one, at file offset 4,
        ' is reported.
        Assert.Equal(Tuple.Create(False, E_FLASH_PROTOCOL_MSG.ERR_OTHER, 4, "Flash Verify"), NextResult())
        serObject.doDisConnect()
    End Sub

    <Fact>
    Public Sub ReplyWithAnErrorStatusEndsInErr()
        Dim objPort As New TestPort
        Dim prtcl As clsProtocol = NewProtocol(objPort)

        prtcl.getChipID()
        ' The reply type &H33 is the awaited one but the status is 3, not 0; the status shows up
        ' in Item3 and in the message.
        objPort.Reply(&H33, 3, 0, 0, &H86, &H86)
        Assert.Equal(Tuple.Create(True, E_FLASH_PROTOCOL_MSG.ERR_STATE, 3, "Chip ID (3)"), NextResult())
    End Sub

    <Fact>
    Public Sub SerialNumberNeedsTheModulesPrefix()
        Dim objPort As New TestPort
        Dim prtcl As clsProtocol = NewProtocol(objPort)

        prtcl.readMac()
        ' With the fifth byte &H23 the name takes the last seven hex digits of &H23456789; with
        ' &H33 there instead, only "-" follows TWE#.
        objPort.Reply(&H20, 0, &H0, &H1B, &HC5, &H1, &H23, &H45, &H67, &H89)
        Assert.Equal("TWE#3456789", Finished().Item4)
        prtcl.readMac()
        objPort.Reply(&H20, 0, &H0, &H1B, &HC5, &H1, &H33, &H45, &H67, &H89)
        Assert.Equal("TWE#-", Finished().Item4)
    End Sub

    <Fact>
    Public Sub FirmwareShorterThanABlockIsRefused()
        Dim prtcl As clsProtocol = NewProtocol(New TestPort)

        ' The 127-byte file has 4 header bytes and 123 data bytes; it is refused as a file-open
        ' error with parameter 0.
        prtcl.writeFlash(FirmwareFile(127))
        Assert.Equal(Tuple.Create(True, E_FLASH_PROTOCOL_MSG.ERR_OTHER, 0, "Flash Write (file open)"), NextResult())
    End Sub

    <Fact>
    Public Sub PortEndsATalkInErrOnAnotherReplyOrNoReplyInTime()
        Dim serObject As clsComPort = Connect()
        Dim errs As New Collections.Concurrent.BlockingCollection(Of String)
        Dim strErr As String = Nothing
        AddHandler serObject.Err, Sub(s As Object, ByRef strMsg As String) errs.Add(strMsg)

        ' The chip ID is answered with &H33, not with the &H30 awaited here.
        serObject.Talk(&H32, &H30, Nothing, 0)
        ' The error is raised on the port's own thread, hence the wait of up to 5 seconds.
        Assert.True(errs.TryTake(strErr, 5000))
        Assert.Equal("Receive Error!", strErr)

        ' A command the module does not know gets no reply: the timeout counts the ticks, once.
        serObject.Talk(&H50, &H51, Nothing, 0, 100)
        ' Time is passed in by hand: 84 ms stays below the 100 ms timeout, and 84 + 16 reaches it.
        serObject.handleTick(84)
        Assert.Equal(0, errs.Count)
        serObject.handleTick(16)
        Assert.True(errs.TryTake(strErr))
        Assert.Equal("Protocol timeout.", strErr)
        ' Once fired, the timeout is cleared, so further ticks report nothing.
        serObject.handleTick(100)
        Assert.Equal(0, errs.Count)

        ' The chip ID's reply comes after its timeout: only the timeout is reported.
        Dim replies As New Collections.Concurrent.BlockingCollection(Of Byte)
        AddHandler serObject.Receive, Sub(s As Object, ByRef aBytes() As Byte, iLen As Integer) replies.Add(aBytes(0))
        ' The awaited type is right this time, but the manual tick ends the talk before the stub's
        ' reply, delayed 16 ms plus the line time, can arrive.
        serObject.Talk(&H32, &H33, Nothing, 0, 100)
        serObject.handleTick(100)
        Assert.True(errs.TryTake(strErr))
        Assert.Equal("Protocol timeout.", strErr)
        ' Half a second leaves the reply time to come in, so nothing reaching Receive shows it was
        ' dropped.
        Assert.False(replies.TryTake(Nothing, 500))
        Assert.Equal(0, errs.Count)
        serObject.doDisConnect()
    End Sub

End Class
