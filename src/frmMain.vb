' Main window of a firmware writer that talks to a module over a serial port: the user picks a
' port, a firmware file is accepted only if its header matches, and a state machine then drives
' the protocol object through baud change, identification, erase, write and optional verify,
' optionally ending in a serial terminal. Notify and Err events from prtclObject are passed
' through Me.Invoke into handleDelegProtocolInfo, which forwards them to appStateMachine.
' timerState supplies NEW_STATE once after every state change and KICK on other ticks, and each
' state issues its protocol command on NEW_STATE and advances on FINISHED. iStateMachineNumber
' picks how far a run goes: 0 writes, 1 only checks the connection and 2 only erases. Any
' exception raised inside the machine ends the run, shows its message and returns to NULL with the
' controls enabled again.
Imports System.Runtime.InteropServices

Public Class frmMain

    ''' <summary>
    ''' Used only to send PBM_SETSTATE to pgrbWrite, switching the progress bar between its normal
    ''' and error drawing states.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function SendMessage(hWnd As IntPtr, _
        msg As Integer, _
        wParam As IntPtr, _
        lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Declaration order is not run order: a run goes SET_BAUD, READ_CHIPID, READ_MAC,
    ''' IDENTIFY_FLASH, SELECT_FLASH, ERASE_FLASH, FLASH_WRITE, FLASH_VERIFY (only when verify is
    ''' checked), FINISH, then FINISH_OPEN_TERM (only for the terminal option). NULL means idle, and
    ''' only NULL accepts START.
    ''' </summary>
    Private Enum E_APP_STATE
        NULL = 0
        SET_BAUD
        READ_MAC
        READ_CHIPID
        IDENTIFY_FLASH
        SELECT_FLASH
        ERASE_FLASH
        FLASH_WRITE
        FLASH_READ
        FLASH_VERIFY
        FINISH
        FINISH_OPEN_TERM
    End Enum

    Private Enum E_BACKCOLOR
        NORMAL = 0
        ERR
        SUCCESS
    End Enum

    ''' <summary>
    ''' eModelBin is taken from the firmware file header and eModelConn from the chip ID reply. A
    ''' mismatch between them triggers the confirmation prompt before a write.
    ''' </summary>
    Private Enum E_CHIPMODEL
        NULL = 0
        LITE
        LITE_RED
    End Enum

    ''' <summary>
    ''' One message for appStateMachine. It comes from a protocol event (bErr True when raised
    ''' through Err) or from appStateSendMsg, which fills in only eId.
    ''' </summary>
    Public Structure sProtocolInfo
        Public eId As modProtocolFlash.E_FLASH_PROTOCOL_MSG
        Public iParam As Integer
        Public strMsg As String
        Public bErr As Boolean
    End Structure

    Private appPath As String
    ''' <summary>
    ''' curPath is the folder the program was started from. It is kept because Load switches the
    ''' current directory to appPath, and relative firmware paths on the command line must still
    ''' resolve against the launch folder.
    ''' </summary>
    Private curPath As String

    Private WithEvents serObject As modComPort.clsComPort
    Private WithEvents prtclObject As modProtocolFlash.clsProtocol

    ''' <summary>
    ''' Keyed by port name such as "COM5", with clsComEntry values. Filled by rescanSerPorts and
    ''' read back from the text of the selected combo item.
    ''' </summary>
    Private lstComPorts As Hashtable
    ''' <summary>
    ''' Port numbers in the order they are listed in cmbComPort; each is turned back into a "COM"
    ''' &amp; n key to look up lstComPorts.
    ''' </summary>
    Private lstComPortsSortNum As List(Of Integer)

    Public Delegate Sub subDelegProtocolInfo(ByVal sDat As sProtocolInfo)
    ''' <summary>
    ''' Target of Me.Invoke in both protocol event handlers, so protocol messages are handled on the
    ''' form's thread.
    ''' </summary>
    Private delegProtocolInfo As subDelegProtocolInfo

    Private WithEvents tweTerm As ClsTWETermDblBuff = Nothing
    Private tweLog As ClsTWELogger

    ''' <summary>
    ''' Upper bound in bytes for a firmware file in checkFirmHeader; anything larger, or shorter
    ''' than the 4-byte header, is rejected.
    ''' </summary>
    Private Const MAX_FIRMWARE_SIZE As Long = 163844

    Private Const TXT_LBL_SERIAL_BASE As String = "TWELITE シリアル番号: "
    Private Const TXT_LBL_SERIAL_NA As String = "- 未検出 -"
    Private Const TXT_LBL_WRONG_FIRMWARE As String = "TWELITE 用のファームウェアちゃいます"
    Private Const vbEsc As String = ChrW(27)

    ''' <summary>
    ''' eState is the current step. bStateNew is raised by appStateNewState on a real change and
    ''' consumed by the next timerState tick, which then sends NEW_STATE. iStateMachineNumber is the
    ''' run mode: 0 full write, 1 connection check, 2 erase only.
    ''' </summary>
    Private eState As E_APP_STATE
    Private bStateNew As Boolean
    Private iStateMachineNumber As Integer
    ''' <summary>
    ''' Entry for the selected port; Nothing while the placeholder or the rescan item is selected,
    ''' in which case START throws and ends the run.
    ''' </summary>
    Private serEnt As modComPort.clsComEntry

    ''' <summary>
    ''' bFileFound is True only after a header match and decides whether the Program button and
    ''' progress bar are shown. strFirmFile holds the last path given to checkFirmHeader, matched or
    ''' not.
    ''' </summary>
    Private bFileFound As Boolean
    ''' <summary>
    ''' Controls that enableControl disables during a run or a terminal session and enables again
    ''' afterwards.
    ''' </summary>
    Private lstControls As List(Of Control)
    Private strFirmFile As String
    Private eModelBin As E_CHIPMODEL = E_CHIPMODEL.NULL
    Private eModelConn As E_CHIPMODEL = E_CHIPMODEL.NULL

    ''' <summary>
    ''' Command-line options parsed in frmMain_Load; bOpt_DblBuff is also flipped by Alt+Ctrl+D.
    ''' </summary>
    Private bOpt_NoAutoCheck As Boolean = False
    Private bOpt_NoFTDI As Boolean = False
    Private bOpt_Verify As Boolean = False
    Private bOpt_SafeBaud As Boolean = False
    Private bOpt_DblBuff As Boolean = True
    Private iOpt_Color As Integer = 0

    ''' <summary>
    ''' Progress bar message and states for SendMessage: PBM_SETSTATE is WM_USER + &amp;H10 =
    ''' &amp;H410.
    ''' </summary>
    Private Const WM_USER As UInteger = &H400
    Private Const PBM_SETSTATE As UInteger = WM_USER + &H10
    Private Const PBST_NORMAL As UInteger = 1
    Private Const PBST_ERROR As UInteger = 2
    Private Const PBST_PAUSED As UInteger = 3

    ''' <summary>
    ''' Shared by the file button and txtTemp: only file drops are accepted, shown with the copy
    ''' cursor.
    ''' </summary>
    Private Sub process_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub
    ''' <summary>
    ''' Only the first dropped path is used, and a path that is not an existing file is ignored. A
    ''' valid firmware also starts a full write at once when the machine is idle and a port is
    ''' selected.
    ''' </summary>
    Private Sub process_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim strPath() As String = DirectCast(e.Data.GetData( _
        DataFormats.FileDrop, False), String())
        If System.IO.File.Exists(strPath(0)) = True Then
            If checkFirmHeader(strPath(0)) Then
                btnFileOpen.Text = System.IO.Path.GetFileName(strPath(0))
                If eState = E_APP_STATE.NULL And (Not IsNothing(serEnt)) Then
                    iStateMachineNumber = 0
                    appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.START)
                End If
            Else
                btnFileOpen.Text = TXT_LBL_WRONG_FIRMWARE
            End If
        End If
    End Sub

    Private Sub btnFileOpen_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btnFileOpen.DragDrop
        process_DragDrop(sender, e)
    End Sub
    Private Sub btnFileOpen_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles btnFileOpen.DragEnter
        process_DragEnter(sender, e)
    End Sub

    Private Sub txtTemp_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtTemp.DragEnter
        process_DragEnter(sender, e)
    End Sub
    Private Sub txtTemp_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles txtTemp.DragDrop
        process_DragDrop(sender, e)
    End Sub


    ''' <summary>
    ''' Creates the serial and protocol objects, parses the command line, resets the state machine,
    ''' builds the terminal and fills the port list. The terminal and logger are created before
    ''' rescanSerPorts, because selecting a port there can raise SelectedIndexChanged, which writes
    ''' to tweTerm and may start a connection check.
    ''' </summary>
    Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        serObject = New modComPort.clsComPort
        prtclObject = New modProtocolFlash.clsProtocol(serObject)
        delegProtocolInfo = New subDelegProtocolInfo(AddressOf handleDelegProtocolInfo)

        Dim asm As [Reflection].AssemblyName
        asm = [Reflection].Assembly.GetExecutingAssembly.GetName
        Me.Text = Me.Text & " (" & asm.Version.ToString & ")"

        appPath = My.Application.Info.DirectoryPath
        curPath = System.Environment.CurrentDirectory
        ' From here on, relative paths resolve against the program's own folder.
        System.Environment.CurrentDirectory = appPath

        Dim CommandLine As String()
        CommandLine = System.Environment.GetCommandLineArgs
        If CommandLine.Length > 1 Then
            ' Unrecognised arguments are treated as the firmware path only when they are last.
            ' With "-g 2 fw.bin", "2" sits in the middle and is ignored, and fw.bin is checked.
            ' With just "-g 2", "2" is last and is also tried as a file, which simply fails the
            ' header check.
            For i As Integer = 1 To CommandLine.Length - 1
                If CommandLine(i) = "--noftdi" Then
                    bOpt_NoFTDI = True
                ElseIf CommandLine(i) = "-c" Or CommandLine(i) = "--noautocheck" Then
                    bOpt_NoAutoCheck = True
                ElseIf CommandLine(i) = "-v" Or CommandLine(i) = "--verify" Then
                    bOpt_Verify = True
                    cbxVerify.Checked = True
                ElseIf CommandLine(i) = "-s" Or CommandLine(i) = "--safebaud" Then
                    bOpt_SafeBaud = True
                    cbxSafeSerial.Checked = True
                ElseIf CommandLine(i) = "-g" Or CommandLine(i) = "--color" Then
                    Try
                        ' Int truncates the number and CInt converts it, so "2.7" gives 2. A
                        ' missing or non-numeric next argument throws and falls back to 0.
                        iOpt_Color = CInt(Int(CommandLine(i + 1)))
                    Catch ex As Exception
                        iOpt_Color = 0
                    End Try

                ElseIf i = CommandLine.Length - 1 Then
                    ' A relative path is taken from the launch folder.
                    If checkFirmHeader(System.IO.Path.Combine(curPath, CommandLine(CommandLine.Length - 1))) Then
                        btnFileOpen.Text = System.IO.Path.GetFileName(CommandLine(CommandLine.Length - 1))
                    End If
                End If
            Next
        End If

        ' The machine starts idle with no pending NEW_STATE and in full-write mode.
        eState = E_APP_STATE.NULL
        bStateNew = False
        iStateMachineNumber = 0

        cmbComPort.Focus()
        lblStatus.Text = ""
        lblTweSerial.Text = TXT_LBL_SERIAL_BASE & TXT_LBL_SERIAL_NA

        lstControls = New List(Of Control)
        lstControls.Add(btnProgram)
        lstControls.Add(cmbComPort)
        lstControls.Add(btnCheckTwe)
        lstControls.Add(btnFileOpen)
        lstControls.Add(cbxSafeSerial)
        lstControls.Add(btnReset)
        lstControls.Add(cbxVerify)
        lstControls.Add(chkGoTerminal)
        lstControls.Add(chkLog)

        ' Selects the first baud entry; ConnectTweTerm reads cmbBaud.Text when it opens the
        ' terminal.
        cmbBaud.SelectedIndex = 0

        InitTweTerm()

        tweLog = New ClsTWELogger()

        rescanSerPorts()
        ' rescanSerPorts may already have selected a port with bIsFtdiCtl set, which fires
        ' SelectedIndexChanged and, without -c, an automatic connection check.
        cmbComPort.Select()

    End Sub

    ''' <summary>
    ''' Item 0 is the placeholder and the last item is the rescan entry; every other item maps to a
    ''' port entry. The serial label is cleared on every change, because it describes the previous
    ''' port.
    ''' </summary>
    Private Sub cmbComPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbComPort.SelectedIndexChanged
        lblTweSerial.Text = TXT_LBL_SERIAL_BASE & TXT_LBL_SERIAL_NA

        ' Cleared first so the placeholder, the rescan item or a failed lookup leave no port
        ' selected.
        serEnt = Nothing

        If IsNothing(lstComPorts) Or cmbComPort.SelectedIndex = 0 Then
            'nop
        Else
            If cmbComPort.SelectedIndex = cmbComPort.Items.Count - 1 Then
                ' rescanSerPorts rebuilds the list and sets SelectedIndex, which runs this handler
                ' again for the new selection.
                rescanSerPorts()
            Else

                Dim fi As modComPort.clsComEntry
                Dim strSerName As String
                Dim idx As Integer

                ' Item text is "COMn" or "COMn - description"; the part before the first space is
                ' the lookup key, so "COM7 - desc" becomes "COM7".
                strSerName = cmbComPort.Items(cmbComPort.SelectedIndex)
                idx = InStr(strSerName, " ")
                If idx <> 0 Then
                    strSerName = Mid(strSerName, 1, idx - 1)
                End If
                ' Hashtable indexing returns Nothing for an unknown key, which the next check
                ' handles.
                fi = lstComPorts(strSerName)

                If Not IsNothing(fi) Then
                    serEnt = fi
                    tweTerm.TWETERM_AddString(fi.strName, True)

                    ' The reset button is shown only for ports that can drive the program and
                    ' reset lines.
                    btnReset.Visible = fi.bIsFtdiCtl

                    If Not IsNothing(fi.strFtdiSerial) Then
                        tweTerm.TWETERM_AddString("FTDI Ser#: " & fi.strFtdiSerial, True)
                        ' A port with an FTDI serial number sets the low-speed option back to the
                        ' command line's -s, so the fast baud switch is used by default.
                        cbxSafeSerial.Checked = bOpt_SafeBaud
                    End If
                    If Not IsNothing(fi.strFtdiDesc) Then
                        tweTerm.TWETERM_AddString("FTDI Desc: " & fi.strFtdiDesc, True)
                    End If
                    If fi.bIsFtdiCtl Then
                        tweTerm.TWETERM_AddString("Control PGM/RESET", True)
                    End If

                    ' Every new port selection runs a mode-1 connection check unless
                    ' -c/--noautocheck was given.
                    If Not bOpt_NoAutoCheck Then
                        checkConnection()
                    End If
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Raw traffic messages (MSG_TO_TWE, MSG_FR_TWE) are printed only while chk_prtcl is checked
    ''' and are never passed to the state machine. Every other message goes to appStateMachine.
    ''' </summary>
    Private Sub handleDelegProtocolInfo(ByVal sPrtclInfo As sProtocolInfo)
        Dim bOutput As Boolean = True

        If sPrtclInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.MSG_TO_TWE Then
            If chk_prtcl.Checked = False Then
                bOutput = False
            End If
        ElseIf sPrtclInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.MSG_FR_TWE Then
            If chk_prtcl.Checked = False Then
                bOutput = False
            End If
        ElseIf sPrtclInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.PROGRESS Then
            ' PROGRESS prints a percentage between carriage returns, e.g. iParam 42 gives
            ' "[042%]", and is not printed again by the generic line below.
            tweTerm.TWETERM_AddString(vbCr & "[" & Format(sPrtclInfo.iParam, "000") & "%]" & vbCr, False)
            bOutput = False

        End If

        If bOutput Then
            ' Generic trace line formatted as "ID/param:message", e.g. "FINISHED/0:".
            tweTerm.TWETERM_AddString(sPrtclInfo.eId.ToString + "/" + sPrtclInfo.iParam.ToString + ":" + sPrtclInfo.strMsg, True)

        End If
        If Not (sPrtclInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.MSG_FR_TWE Or sPrtclInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.MSG_TO_TWE) Then
            appStateMachine(sPrtclInfo)
        End If
    End Sub

    ''' <summary>
    ''' Starts a full write (mode 0); clicks while a run is in progress are ignored.
    ''' </summary>
    Private Sub btnProgram_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProgram.Click
        If eState = E_APP_STATE.NULL Then
            iStateMachineNumber = 0
            appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.START)
        End If
    End Sub

    ''' <summary>
    ''' Drives everything that is polled. While the terminal port is open, a tick only moves
    ''' received text to the terminal and log, and the state machine is not ticked. Otherwise the
    ''' tick advances protocol timing, sends NEW_STATE or KICK, and updates which buttons are shown.
    ''' </summary>
    Private Sub timerState_Tick(sender As System.Object, e As System.EventArgs) Handles timerState.Tick
        If serObject.TWEFT_isOpen Then
            Dim strGot As String
            strGot = serObject.TWEFT_readString()
            If strGot.Length > 0 Then
                tweTerm.TWETERM_AddString(strGot, False)
                tweLog.AddString_TxD(strGot)
            End If

            tweTerm.SetColorActive()

        Else
            tweTerm.SetColorInactive()

            If eState = E_APP_STATE.NULL Then
                ' When idle, any flash-port connection left open by a finished or failed run is
                ' closed here.
                If serObject.isOpened Then
                    Call serObject.doDisConnect()
                End If
            End If

            ' Gives the protocol object the timer interval as elapsed time, so its waits advance
            ' only while this branch runs.
            prtclObject.handleTick(timerState.Interval)

            ' NEW_STATE is sent exactly once after each state change; every other tick is a KICK.
            If bStateNew Then
                bStateNew = False
                appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE)
            Else
                appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.KICK)
            End If

            ' Programming needs both a real port and a file whose header matched.
            If cmbComPort.SelectedIndex = 0 Or bFileFound = False Then
                btnProgram.Visible = False
                pgrbWrite.Visible = False
            Else
                btnProgram.Visible = True
                pgrbWrite.Visible = True
            End If

            If cmbComPort.SelectedIndex <> 0 Then
                btnCheckTwe.Visible = True
            Else
                btnCheckTwe.Visible = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Wraps a message ID in an otherwise empty sProtocolInfo (iParam 0, strMsg Nothing, bErr
    ''' False).
    ''' </summary>
    Private Sub appStateSendMsg(ByVal msg As modProtocolFlash.E_FLASH_PROTOCOL_MSG)
        Dim sInfo As New sProtocolInfo
        sInfo.eId = msg
        appStateMachine(sInfo)
    End Sub

    ''' <summary>
    ''' bStateNew is raised only when the state actually changes, so re-entering the current state
    ''' sends no second NEW_STATE. The new state's command runs on the next timer tick, not inside
    ''' the current call.
    ''' </summary>
    Private Sub appStateNewState(ByVal stat As E_APP_STATE)
        Dim lastState As E_APP_STATE
        lastState = eState

        eState = stat
        If stat <> lastState Then
            bStateNew = True
        End If
    End Sub
    
    ''' <summary>
    ''' Exceptions end a run, and their message picks the outcome: an empty message is a
    ''' communication failure, a message starting with "!" is an error shown on a pink background,
    ''' and any other text is shown as plain status, for example the success messages. Every path
    ''' through the Catch returns to NULL and enables the controls again.
    ''' </summary>
    Private Sub appStateMachine(ByRef sInfo As sProtocolInfo)
        Try


            ' Error events are tolerated only in SET_BAUD, where a failed baud change still moves
            ' on. In every other state an error ends the run as a communication failure.
            If (sInfo.bErr) Then
                If eState <> E_APP_STATE.SET_BAUD Then
                    tweTerm.TWETERM_AddString("!!! TWE not found!", True)
                    Throw New Exception("")
                End If
            End If

            Select Case eState
                Case E_APP_STATE.NULL
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.START Then
                        ' The run begins by clearing the terminal, resetting labels and the
                        ' progress bar, and opening the port at 38400 baud.
                        setBackColor(E_BACKCOLOR.NORMAL)

                        If IsNothing(serEnt) Then
                            Throw New Exception("")
                        End If

                        tweTerm.TWETERM_ClearScreen()
                        tweTerm.TWETERM_AddString("*** Open COM port", True)

                        lblStatus.Text = "TWELITE とシリアル通信中"
                        lblTweSerial.Text = TXT_LBL_SERIAL_BASE & TXT_LBL_SERIAL_NA

                        pgrbWrite.Value = 0

                        ' Any earlier connection is closed so doConnect opens the port freshly at
                        ' the baud set just below.
                        Call serObject.doDisConnect()

                        ' Ports with bIsFtdiCtl set get resetLiteR before the port is opened.
                        If serEnt.bIsFtdiCtl Then
                            serObject.resetLiteR(serEnt, True, False)
                        End If

                        ' Connection errors are swallowed here; isOpened below decides between
                        ' SET_BAUD and an error.
                        Try
                            serEnt.iBaud = 38400
                            Call serObject.doConnect(serEnt)
                        Catch ex As Exception

                        End Try

                        If serObject.isOpened() Then
                            appStateNewState(E_APP_STATE.SET_BAUD)
                            enableControl(False)
                        Else
                            Throw New Exception("COMポートが開けません(他のアプリケーションが使用していないか確認)")
                        End If
                    End If
                Case E_APP_STATE.SET_BAUD

                    ' With the low-speed option checked, the baud change is skipped and the run
                    ' moves straight to READ_CHIPID at 38400.
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE Then
                        If cbxSafeSerial.Checked = False Then
                            prtclObject.changeBaud()
                        Else
                            appStateNewState(E_APP_STATE.READ_CHIPID)
                        End If
                    End If
                    ' After the protocol's baud change finishes, or fails, the local port is
                    ' switched to 1000000 baud and the run continues with the chip ID.
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED Or sInfo.bErr Then
                        appStateNewState(E_APP_STATE.READ_CHIPID)
                        Try
                            serObject.doChangeBaudRate(1000000)
                        Catch ex As Exception

                        End Try

                    End If
                Case E_APP_STATE.READ_CHIPID
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE Then
                        prtclObject.getChipID()
                    End If

                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED Then

                        ' Only the low 16 bits are compared: iParam &H1234B686 gives &HB686, which
                        ' means LITE_RED; &H8686 means LITE, and anything else means NULL.
                        If (sInfo.iParam And &HFFFF) = &HB686 Then
                            eModelConn = E_CHIPMODEL.LITE_RED
                        ElseIf (sInfo.iParam And &HFFFF) = &H8686 Then
                            eModelConn = E_CHIPMODEL.LITE
                        Else
                            eModelConn = E_CHIPMODEL.NULL
                        End If

                        ' Only a full write (mode 0) asks for confirmation on a model mismatch,
                        ' with No as the default button. A mode-1 connection check never prompts.
                        If iStateMachineNumber = 0 And eModelBin <> eModelConn Then
                            Dim dr As DialogResult
                            dr = MessageBox.Show("接続されたTWEモジュール用ではないファームウェアが選択されてるようです。書き込みを強行しますか？（推奨されません）", "質問", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
                            If dr = Windows.Forms.DialogResult.Yes Then
                                appStateNewState(E_APP_STATE.READ_MAC)
                            Else
                                Throw New Exception("書き込みを中断しました")
                            End If
                        Else
                            appStateNewState(E_APP_STATE.READ_MAC)
                        End If
                    End If

                Case E_APP_STATE.READ_MAC
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE Then
                        prtclObject.readMac()
                    End If
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED Then
                        ' A reply of exactly "TWE#-" is rejected as a foreign device. Otherwise
                        ' the reply must start with "TWE#", and the rest is shown as the serial,
                        ' e.g. "TWE#81000001" shows "81000001" followed by the model suffix.
                        If sInfo.strMsg = "TWE#-" Then
                            lblTweSerial.Text = "FAKE"
                            Throw New Exception("接続されているのは TWELITE ではありません")
                        Else
                            Dim strModel As String = ""

                            If eModelConn = E_CHIPMODEL.LITE Then
                                strModel = " (TWELITE BLUE)"
                            End If
                            If eModelConn = E_CHIPMODEL.LITE_RED Then
                                strModel = " (TWELITE RED)"
                            End If
                            If eModelConn = E_CHIPMODEL.NULL Then
                                strModel = " (Unknown TWE)"
                            End If

                            If Mid(sInfo.strMsg, 1, 4) = "TWE#" Then
                                lblTweSerial.Text = TXT_LBL_SERIAL_BASE & Mid(sInfo.strMsg, 5) & strModel
                                appStateNewState(E_APP_STATE.IDENTIFY_FLASH)
                            Else
                                Throw New Exception("TWEシリアル番号取得に失敗しました。再試行してください。")
                            End If

                        End If
                    End If
                Case E_APP_STATE.IDENTIFY_FLASH
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE Then
                        prtclObject.identifyFlash()
                    ElseIf sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED Then
                        appStateNewState(E_APP_STATE.SELECT_FLASH)
                    End If
                Case E_APP_STATE.SELECT_FLASH
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE Then
                        prtclObject.selectFlash()
                    ElseIf sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED Then
                        ' A mode-1 check ends here with a success message raised as an exception.
                        If iStateMachineNumber = 1 Then

                            tweTerm.TWETERM_AddString("*** TWE connected!", True)

                            Throw New Exception("TWELITE 接続OK")
                        Else
                            appStateNewState(E_APP_STATE.ERASE_FLASH)
                        End If
                    End If
                Case E_APP_STATE.ERASE_FLASH
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE Then
                        prtclObject.eraseFlash()
                    ElseIf sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED Then
                        ' Mode 2 (Alt+Ctrl+E) stops once the erase has finished, without writing.
                        If iStateMachineNumber = 2 Then
                            Throw New Exception("フラッシュ消去OK")
                        Else
                            appStateNewState(E_APP_STATE.FLASH_WRITE)
                        End If
                    End If
                Case E_APP_STATE.FLASH_WRITE
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE Then
                        ' The write uses strFirmFile, the last path passed to checkFirmHeader.
                        prtclObject.writeFlash(strFirmFile)
                        lblStatus.Text = "書き込み中..."
                        tweTerm.TWETERM_AddString("***WRITING F/W", True)
                        ' The bar is drawn in the error state while writing.
                        SendMessage(pgrbWrite.Handle, PBM_SETSTATE, New IntPtr(PBST_ERROR), IntPtr.Zero)

                    ElseIf sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.PROGRESS Then
                        ' The bar follows the protocol's PROGRESS value while writing.
                        pgrbWrite.Value = sInfo.iParam
                    ElseIf sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED Then
                        ' On completion the bar is returned to the normal state and left full.
                        SendMessage(pgrbWrite.Handle, PBM_SETSTATE, New IntPtr(PBST_NORMAL), IntPtr.Zero)

                        pgrbWrite.Value = pgrbWrite.Minimum
                        pgrbWrite.Value = pgrbWrite.Maximum
                        If cbxVerify.Checked Then
                            appStateNewState(E_APP_STATE.FLASH_VERIFY)
                        Else
                            appStateNewState(E_APP_STATE.FINISH)
                        End If
                    End If
                Case E_APP_STATE.FLASH_VERIFY
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE Then
                        prtclObject.verifyFlash(strFirmFile)
                        lblStatus.Text = "ベリファイ中..."
                        ' Verify shows progress in the normal bar state.
                        SendMessage(pgrbWrite.Handle, PBM_SETSTATE, New IntPtr(PBST_NORMAL), IntPtr.Zero)

                    ElseIf sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.PROGRESS Then
                        pgrbWrite.Value = sInfo.iParam

                    ElseIf sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.ERR_STATE Or sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.ERR_TIMEOUT Then
                        ' do nothing

                    ElseIf sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.ERR_OTHER Then
                        tweTerm.TWETERM_AddString("***VERYFY ERROR...", True)
                        ' The leading "!" turns the window pink; the address is printed as at
                        ' least four hex digits, e.g. 4660 gives "0x1234".
                        Throw New Exception("! 書き込まれたデータに相違があります: 0x" & sInfo.iParam.ToString("X4"))

                    ElseIf sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.FINISHED Then
                        pgrbWrite.Value = pgrbWrite.Minimum
                        pgrbWrite.Value = pgrbWrite.Maximum

                        appStateNewState(E_APP_STATE.FINISH)
                    End If
                ' FINISH closes the flash port. It then either moves to FINISH_OPEN_TERM (terminal
                ' option and a port with bIsFtdiCtl set) or ends the run with the success message.
                Case E_APP_STATE.FINISH
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE Then
                        serObject.doDisConnect()
                        tweTerm.TWETERM_AddString("***SUCCESS WRITE F/W AND DO RESET...", True)
                        If chkGoTerminal.Checked And serEnt.bIsFtdiCtl Then
                            appStateNewState(E_APP_STATE.FINISH_OPEN_TERM)
                        Else
                            lblStatus.Text = "書き込みが完了しました "
                            Throw New Exception("書き込みが完了しました")
                        End If
                    ElseIf sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.KICK Then
                        Throw New Exception("")
                    End If
                ' While the terminal is open, the timer no longer ticks the machine, so this state
                ' stays in place until DisconnectTweTerm sets NULL. If the terminal failed to
                ' open, the next KICK ends the run as a communication failure.
                Case E_APP_STATE.FINISH_OPEN_TERM
                    If sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.NEW_STATE Then
                        D2XX_Unit_NET.Sleep(1000)
                        ConnectTweTerm()
                    ElseIf sInfo.eId = modProtocolFlash.E_FLASH_PROTOCOL_MSG.KICK Then
                        Throw New Exception("")
                    End If
            End Select
        Catch ex As Exception

            ' The status line shows the message; only messages starting with "!" also switch to
            ' the error colours.
            If ex.Message <> "" Then
                lblStatus.Text = ex.Message
                If Mid(ex.Message, 1, 1) = "!" Then
                    setBackColor(E_BACKCOLOR.ERR)
                End If
            Else
                tweTerm.TWETERM_AddString("***SERIAL COMM ERROR...", True)
                lblStatus.Text = "通信に失敗しました(TWELITEの接続とプログラムモードを確認)"
                setBackColor(E_BACKCOLOR.ERR)
            End If

            ' Any ending returns to NULL, so the idle branch of timerState closes the flash port
            ' on its next tick.
            appStateNewState(E_APP_STATE.NULL)
            enableControl(True)
        End Try

    End Sub

    ''' <summary>
    ''' Applies one of three background colours to the status and option area.
    ''' </summary>
    Private Sub setBackColor(ByVal eCol As E_BACKCOLOR)
        Dim col As System.Drawing.Color
        Select Case eCol
            Case E_BACKCOLOR.NORMAL
                col = System.Drawing.SystemColors.Control
            Case E_BACKCOLOR.SUCCESS
                col = Color.LightGreen
            Case E_BACKCOLOR.ERR
                col = Color.LightPink
        End Select

        txtTemp.BackColor = col
        pboxLogo.BackColor = col
        cbxSafeSerial.BackColor = col
        cbxVerify.BackColor = col
        lblStatus.BackColor = col
        lblTweSerial.BackColor = col
        lblStep1.BackColor = col
        lblStep2.BackColor = col
        lblStep3.BackColor = col
        chkGoTerminal.BackColor = col
        chkLog.BackColor = col
        lblTerm.BackColor = col
        lblBps.BackColor = col

    End Sub
    ''' <summary>
    ''' Err and Notify differ only in bErr. The event's Integer ID is stored as the protocol message
    ''' enum, then handled on the form's thread through Me.Invoke.
    ''' </summary>
    Private Sub prtclObject_Err(ByVal sender As Object, ByVal iId As Integer, ByVal iParam As Integer, ByVal strMsg As String) Handles prtclObject.Err
        Dim s As New sProtocolInfo
        s.bErr = True
        s.eId = iId
        s.iParam = iParam
        s.strMsg = strMsg
        Me.Invoke(delegProtocolInfo, s)
    End Sub
    Private Sub prtclObject_Notify(ByVal sender As Object, ByVal iId As Integer, ByVal iParam As Integer, ByVal strMsg As String) Handles prtclObject.Notify
        Dim s As New sProtocolInfo
        s.bErr = False
        s.eId = iId
        s.iParam = iParam
        s.strMsg = strMsg
        Me.Invoke(delegProtocolInfo, s)
    End Sub

    ''' <summary>
    ''' FilterIndex 2 preselects "all files" (filter indexes start at 1). A file with a matching
    ''' header starts a full write right away when the machine is idle and a port is selected.
    ''' </summary>
    Private Sub btnFileOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFileOpen.Click

        Dim strFileSel As String
        Dim bFileSel As Boolean

        Dim openFileDialog1 As New OpenFileDialog()
        openFileDialog1.InitialDirectory = ""
        openFileDialog1.Filter = "バイナリファイル(*.bin)|*.bin|すべてのファイル(*.*)|*.*"
        openFileDialog1.FilterIndex = 2
        openFileDialog1.Title = "開くファイルを選択してください"
        openFileDialog1.RestoreDirectory = True

        openFileDialog1.CheckFileExists = True
        openFileDialog1.CheckPathExists = True

        ' ダイアログを表示する
        If openFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            strFileSel = openFileDialog1.FileName
            bFileSel = checkFirmHeader(strFileSel)
            openFileDialog1.FileName = strFileSel
            If bFileSel Then
                btnFileOpen.Text = System.IO.Path.GetFileName(openFileDialog1.FileName)
                If eState = E_APP_STATE.NULL And (Not IsNothing(serEnt)) Then
                    iStateMachineNumber = 0
                    appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.START)
                End If
            Else
                btnFileOpen.Text = TXT_LBL_WRONG_FIRMWARE
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates a firmware file and records side effects: bFileFound is cleared first, strFirmFile
    ''' is always set to the given path, and eModelBin is set only on a match. Files shorter than 4
    ''' bytes or longer than MAX_FIRMWARE_SIZE, and files that cannot be opened, return False.
    ''' </summary>
    Private Function checkFirmHeader(ByRef strFileName As String) As Boolean
        checkFirmHeader = False
        bFileFound = False
        strFirmFile = strFileName
        Dim abHeader(4) As Byte

        Dim strm As System.IO.FileStream = Nothing
        Try
            strm = New System.IO.FileStream(strFileName, IO.FileMode.Open, IO.FileAccess.Read)
            Dim iSize As Integer
            iSize = strm.Length
            If iSize < 4 Or iSize > MAX_FIRMWARE_SIZE Then
                Throw New Exception
            End If
            ' The first four bytes are compared against two fixed signatures; one selects LITE and
            ' the other LITE_RED.
            strm.Read(abHeader, 0, 4)

            Dim b As Boolean = False

            If abHeader(0) = &H4 And abHeader(1) = &H3 And abHeader(2) = &H0 And abHeader(3) = &H8 Then
                b = True
                eModelBin = E_CHIPMODEL.LITE
            End If
            If abHeader(0) = &HF And abHeader(1) = &H3 And abHeader(2) = &H0 And abHeader(3) = &HB Then
                b = True
                eModelBin = E_CHIPMODEL.LITE_RED
            End If

            bFileFound = b
            checkFirmHeader = bFileFound
            strm.Close()
        Catch ex As Exception
            checkFirmHeader = False
        End Try

        ' Closes the stream on every path, including after an exception.
        If IsNothing(strm) = False Then
            Try
                strm.Close()
            Catch ex As Exception

            End Try
        End If

    End Function

    ''' <summary>
    ''' Rebuilds the combo box as placeholder, ports sorted by number, and rescan entry, then
    ''' preselects the first port with bIsFtdiCtl set. Example: COM3 (plain) and COM7 (with control)
    ''' give the items [placeholder, "COM3", "COM7 - desc", rescan] and select index 2.
    ''' </summary>
    Private Sub rescanSerPorts()
        Dim lastIndex As Integer = -1

        cmbComPort.Items.Clear()
        lstComPorts = serObject.listAllComPorts(bOpt_NoFTDI)
        lstComPortsSortNum = serObject.getComNumList(lstComPorts)

        cmbComPort.Items.Add("-- COMポート --")
        Dim fi As modComPort.clsComEntry
        For Each iVal As Integer In lstComPortsSortNum
            ' Ports are looked up by the name "COM" & n; a number without a matching entry is left
            ' out of the list.
            fi = lstComPorts("COM" & iVal.ToString)
            If IsNothing(fi) = False Then
                Dim str As String
                str = fi.strName
                If fi.bIsFtdiCtl Then
                    If lastIndex = -1 Then
                        lastIndex = cmbComPort.Items.Count
                    End If
                    str = str & " - " & fi.strFtdiDesc
                End If
                cmbComPort.Items.Add(str)
            End If

        Next
        cmbComPort.Items.Add("COMポートの再スキャン")
        ' Selecting the placeholder first makes the later selection of lastIndex fire a real
        ' change, which triggers the port handler and its auto-check.
        cmbComPort.SelectedIndex = 0
        If lastIndex <> -1 Then
            cmbComPort.SelectedIndex = lastIndex
        End If

    End Sub


    ''' <summary>
    ''' Switches every control in lstControls together.
    ''' </summary>
    Private Sub enableControl(ByVal bEnabled)
        For Each ct As Control In lstControls
            ct.Enabled = bEnabled
        Next
    End Sub

    Private Sub btnCheckTwe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCheckTwe.Click
        checkConnection()
    End Sub

    ''' <summary>
    ''' Resets the module, and opens the terminal too when chkGoTerminal is checked.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        ConnectTweTerm()
    End Sub

    ''' <summary>
    ''' Background the logo had before the pointer entered, restored on MouseLeave, since
    ''' setBackColor may have changed it meanwhile.
    ''' </summary>
    Dim colLogoBack As System.Drawing.Color

    Private Sub pboxLogo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pboxLogo.Click
        ' Opens the address with the shell's default handler.
        System.Diagnostics.Process.Start("https://programmer.example/")
    End Sub

    Private Sub pboxLogo_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pboxLogo.MouseEnter
        colLogoBack = pboxLogo.BackColor
        pboxLogo.BackColor = Color.White
        pboxLogo.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    End Sub

    Private Sub pboxLogo_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pboxLogo.MouseLeave
        pboxLogo.BackColor = colLogoBack
        pboxLogo.BorderStyle = System.Windows.Forms.BorderStyle.None
    End Sub

    ''' <summary>
    ''' Mode 1 stops after SELECT_FLASH with "connection OK" and writes nothing; it starts only when
    ''' the machine is idle.
    ''' </summary>
    Private Sub checkConnection()
        iStateMachineNumber = 1

        If eState = E_APP_STATE.NULL Then
            appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.START)
        End If
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        ' Clears the terminal text and gives focus back to the terminal.
        tweTerm.TWETERM_ClearScreen()

        tweTerm.Select()

    End Sub

    ''' <summary>
    ''' Does nothing unless a port with FTDI control is selected and the flash port is closed. If
    ''' the terminal is already open, a reset request resets the module and returns without
    ''' touching baud or logging.
    ''' </summary>
    Private Sub ConnectTweTerm(Optional ByVal bReset As Boolean = True)
        Dim bOk As Boolean
        If Not IsNothing(serEnt) AndAlso serEnt.bIsFtdiCtl And serObject.isOpened() = False Then

            If serObject.TWEFT_isOpen() = False Then
                If bReset Then
                    ' resetLiteR is told whether the terminal should stay open afterwards, and
                    ' reports success in bOk.
                    bOk = serObject.resetLiteR(serEnt, False, chkGoTerminal.Checked)
                Else
                    bOk = serObject.TWEFT_Open(serEnt)
                End If
            Else
                If bReset Then
                    bOk = True
                    serObject.TWEFT_reset()
                    Exit Sub
                End If
            End If

            If bOk Then
                Dim iBaud As Integer

                ' A non-numeric baud entry falls back to 115200.
                Try
                    iBaud = CInt(cmbBaud.Text)
                Catch ex As Exception
                    iBaud = 115200
                End Try

                serObject.TWEFT_setBaud(iBaud)
                setBackColor(E_BACKCOLOR.NORMAL)
                ' In terminal mode, logging starts with the current time as its argument, the main
                ' controls are locked and the close button is enabled until DisconnectTweTerm.
                If chkGoTerminal.Checked Then
                    If chkLog.Checked Then
                        tweLog.StartLogging(DateTime.Now.ToString)
                    End If

                    If bReset Then
                        lblStatus.Text = "リセットしました (ターミナル接続中)"
                    Else
                        lblStatus.Text = " (ターミナル接続中)"
                    End If
                    btnCloseTWEFT.Enabled = True
                    enableControl(False)
                    tweTerm.Select()
                    tweTerm.TWETERM_ClearScreen()
                Else
                    If bReset Then
                        lblStatus.Text = "リセットしました"
                    Else
                        lblStatus.Text = "なにもしなかったよ・・・"
                    End If
                End If

            Else
                ' The "！" here is full-width, so this branch sets the pink colour itself instead
                ' of relying on the "!" check in appStateMachine.
                setBackColor(E_BACKCOLOR.ERR)
                lblStatus.Text = "！COMポートを開けません"
            End If

        End If
    End Sub

    ''' <summary>
    ''' Closes the terminal port and returns the machine to NULL; this is what ends
    ''' FINISH_OPEN_TERM. If logging was active, the log file is opened in Notepad before logging
    ''' stops.
    ''' </summary>
    Private Sub DisconnectTweTerm()
        If serObject.TWEFT_isOpen Then
            Call serObject.TWEFT_Close()
            appStateNewState(E_APP_STATE.NULL)
            btnCloseTWEFT.Enabled = False
            enableControl(True)
            setBackColor(E_BACKCOLOR.NORMAL)
            If chkLog.Checked And tweLog.IsOpened Then
                Process.Start("notepad.exe", tweLog.GetFileName)
            End If
            tweLog.StopLogging()
            lblStatus.Text = "ターミナルをクローズしました"

            tweTerm.SetColorInactive()
            tweTerm.TWETERM_ForceRefresh()
            tweTerm.Select()
        End If
    End Sub

    Private Sub btnCloseTWEFT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloseTWEFT.Click
        DisconnectTweTerm()
    End Sub

    ''' <summary>
    ''' The button is disabled for the roughly 600 ms that SerTypePlus3 blocks.
    ''' </summary>
    Private Sub btnPlus3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPlus3.Click
        sender.Enabled = False
        SerTypePlus3()
        sender.Enabled = True
        tweTerm.Select()
    End Sub

    ''' <summary>
    ''' Sends three '+' characters with 300 ms pauses in between, only while the terminal port is
    ''' open; the UI thread is blocked for the pauses.
    ''' </summary>
    Private Sub SerTypePlus3()
        If serObject.TWEFT_isOpen Then
            serObject.TWEFT_writeChar("+"c)
            D2XX_Unit_NET.Sleep(300)
            serObject.TWEFT_writeChar("+"c)
            D2XX_Unit_NET.Sleep(300)
            serObject.TWEFT_writeChar("+"c)

        End If
    End Sub

    ''' <summary>
    ''' Copies the selection, or the whole terminal when nothing is selected, then clears the
    ''' selection and flashes the terminal as feedback.
    ''' </summary>
    Private Sub btnCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopy.Click

        If tweTerm.SelectionLength = 0 Then
            tweTerm.SelectAll()
        End If

        tweTerm.Copy()
        tweTerm.SelectionLength = 0
        tweTerm.Select()

        tweTerm.TWETERM_Flash()
        tweTerm.Refresh()

    End Sub

    ''' <summary>
    ''' Each typed character goes to the device and the log; Handled stops the terminal control from
    ''' inserting the character itself, so only echoed text appears.
    ''' </summary>
    Private Sub tweTerm_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tweTerm.KeyPress
        serObject.TWEFT_writeChar(e.KeyChar)
        tweLog.AddChar_RxD(e.KeyChar)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Also used to rebuild the terminal when double buffering is toggled. The screen buffer with
    ''' its attribute rows, cursor and column count are carried over from the old instance. On the
    ''' first call they stay empty.
    ''' </summary>
    Private Sub InitTweTerm()
        Dim bIsFirst As Boolean
        Dim astr As Text.StringBuilder() = Nothing
        Dim astrAttr As Text.StringBuilder() = Nothing
        Dim lastCursorLine As Integer
        Dim lastCursorCol As Integer
        Dim lastEndLine As Integer
        Dim lastColTerm As Integer

        bIsFirst = (tweTerm Is Nothing)

        If bIsFirst = False Then
            With tweTerm
                astr = .astr_screen
                astrAttr = .astr_screen_attr
                lastCursorLine = .cursor_l
                lastCursorCol = .cursor_c
                lastEndLine = .end_l
                lastColTerm = .numColTermText
            End With
        End If

        ' The new terminal is built with the current double-buffer and colour options, using
        ' txtTerm as its template.
        tweTerm = New ClsTWETermDblBuff(txtTerm, bOpt_DblBuff, iOpt_Color)

        If bIsFirst = False Then
            With tweTerm
                .numColTermText = lastColTerm
                .cursor_l = lastCursorLine
                .cursor_c = lastCursorCol
                .end_l = lastEndLine
                .astr_screen = astr
                .astr_screen_attr = astrAttr
            End With
        End If

        Me.Controls.Add(tweTerm)
        tweTerm.BringToFront()

        ' The help overlays are kept above the terminal, and txtHelpC takes txtHelp's position, so
        ' the two share one spot and only one is shown at a time.
        txtHelp.BringToFront()
        txtHelpC.BringToFront()

        txtHelpC.Location = txtHelp.Location

    End Sub

    ''' <summary>
    ''' Arrow keys are sent as VT100 cursor sequences (ESC [A up, [B down, [C right, [D left) and do
    ''' nothing else. For all other keys, holding Alt (or Alt+Ctrl) shows the matching help panel,
    ''' Alt+letter runs terminal commands and Alt+Ctrl+letter runs program commands.
    ''' </summary>
    Private Sub HandleAltKeyOnPreview(ByVal sender As Object, ByRef e As System.Windows.Forms.PreviewKeyDownEventArgs)
        Dim bCanBeSent As Boolean = False

        If e.KeyData = Keys.Down Then
            serObject.TWEFT_writeString(vbEsc + "[B")
            bCanBeSent = True
        ElseIf e.KeyData = Keys.Up Then
            serObject.TWEFT_writeString(vbEsc + "[A")
            bCanBeSent = True
        ElseIf e.KeyData = Keys.Right Then
            serObject.TWEFT_writeString(vbEsc + "[C")
            bCanBeSent = True
        ElseIf e.KeyData = Keys.Left Then
            serObject.TWEFT_writeString(vbEsc + "[D")
            bCanBeSent = True
        End If

        If bCanBeSent = False Then
            ' Marks the key as input so the focused control receives it instead of it being used
            ' for dialog navigation.
            e.IsInputKey = True
            ' Keys.Menu and Keys.ControlKey are the modifier keys themselves, so help appears
            ' while only the modifiers are held. Alt alone shows txtHelp and Alt+Ctrl shows
            ' txtHelpC.
            If (e.Alt And e.KeyCode = Keys.Menu) Or (e.Alt And e.Control And e.KeyCode = Keys.ControlKey) Then
                If txtHelp.Visible = False And e.Control = False Then
                    txtHelp.Visible = True
                    txtHelpC.Visible = False
                End If
                If txtHelpC.Visible = False And e.Control = True Then
                    txtHelp.Visible = False
                    txtHelpC.Visible = True
                End If

                ' Restarting timHelp hides the help again one interval after the last modifier
                ' press.
                If timHelp.Enabled Then
                    timHelp.Stop()
                End If
                timHelp.Start()
            Else
                ' Any other key hides the help straight away.
                HelpHide()
            End If


            If e.Alt = True And e.Control = False Then

                Select Case e.KeyCode
                    Case Keys.C 'COPY
                        If tweTerm.SelectionLength = 0 Then
                            tweTerm.SelectAll()
                        End If
                        tweTerm.Copy()
                        tweTerm.SelectionLength = 0
                        tweTerm.TWETERM_Flash()
                        tweTerm.Refresh()

                    Case Keys.V 'PASTE
                        If serObject.TWEFT_isOpen Then
                            Dim strText As String
                            strText = Clipboard.GetText()
                            serObject.TWEFT_writeString(strText)
                            ' Pasted text goes to the device and to the log, but only while the
                            ' terminal port is open.
                            tweLog.AddString_RxD(strText)
                        End If

                    Case Keys.P 'PLUS3
                        SerTypePlus3()

                    Case Keys.N 'CONNECT
                        ConnectTweTerm(False)

                    Case Keys.R 'RESET
                        ConnectTweTerm(True)
                    Case Keys.I 'DISCONNECT
                        DisconnectTweTerm()

                    Case Keys.L 'CLEAR
                        tweTerm.TWETERM_ClearScreen()

                    Case Keys.G 'COLOR
                        tweTerm.ChangeColorActive()
                End Select

            End If

            If e.Alt = True And e.Control = True Then
                Select Case e.KeyCode
                    Case Keys.D
                        ' Double buffering is toggled by replacing the terminal control. Remove
                        ' only detaches the old control, and tweTerm still points at it, so
                        ' InitTweTerm can copy its screen and cursor into the new one.
                        bOpt_DblBuff = Not bOpt_DblBuff

                        If IsNothing(tweTerm) = False Then
                            Me.Controls.Remove(tweTerm)
                        End If


                        If bOpt_DblBuff Then
                            MsgBox("ターミナルのちらつきを抑制するため、ダブルバッファ表示を行います。" & vbCrLf & " - カーソルが表示されません" & vbCrLf & " - 一部表示が乱れることがあります" & vbCrLf)
                        End If

                        InitTweTerm()
                        tweTerm.Select()


                    Case Keys.E 'Erase flash
                        ' Erasing needs a usable file button and an idle machine; after
                        ' confirmation, mode 2 runs the sequence up to ERASE_FLASH.
                        If btnFileOpen.Visible = False Or btnFileOpen.Enabled = False Or eState <> E_APP_STATE.NULL Then
                            Exit Sub
                        End If
                        Dim dr As DialogResult
                        dr = MessageBox.Show("TWEモジュールのファームウェア（フラッシュメモリ）を消去します", "質問", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button2)
                        If dr = Windows.Forms.DialogResult.Yes Then
                            iStateMachineNumber = 2
                            appStateSendMsg(modProtocolFlash.E_FLASH_PROTOCOL_MSG.START)
                        End If

                    Case Keys.O 'open file and write
                        If btnFileOpen.Visible = False Or btnFileOpen.Enabled = False Then
                            Exit Sub
                        End If
                        btnFileOpen_Click(Nothing, Nothing)

                    Case Keys.V 'Toggle verify
                        If cbxVerify.Enabled = False Then
                            Exit Sub
                        End If
                        cbxVerify.Checked = Not cbxVerify.Checked

                    Case Keys.P 'protocol debug
                        If chk_prtcl.Checked Then
                            chk_prtcl.Checked = False
                            chk_prtcl.Visible = False
                        Else
                            chk_prtcl.Checked = True
                            chk_prtcl.Visible = True
                        End If

                    Case Keys.W 'Write firm
                        ' The terminal is closed first because DisconnectTweTerm re-enables
                        ' btnProgram and sets NULL, which the check below and btnProgram_Click
                        ' both need.
                        DisconnectTweTerm()
                        If btnProgram.Visible = False Or btnProgram.Enabled = False Then
                            Exit Sub
                        End If
                        btnProgram_Click(Nothing, Nothing)

                    Case Keys.X 'exit
                        Me.Close()

                    Case Else

                End Select
            End If

        End If

    End Sub

    Private Sub HelpShow(ByVal sender As Object, ByRef e As System.Windows.Forms.KeyEventArgs)
    End Sub

    ''' <summary>
    ''' Stops the timeout, hides both help panels and repaints them.
    ''' </summary>
    Private Sub HelpHide()
        timHelp.Stop()
        If txtHelp.Visible Then
            txtHelp.Visible = False
        End If
        If txtHelpC.Visible Then
            txtHelpC.Visible = False
        End If
        txtHelp.Invalidate()
        txtHelpC.Invalidate()

    End Sub

    ''' <summary>
    ''' The form, txtTemp and the terminal all route PreviewKeyDown to the same handler, so the
    ''' shortcuts work whichever of them has focus.
    ''' </summary>
    Private Sub frmMain_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
        HandleAltKeyOnPreview(sender, e)

    End Sub

    Private Sub txtTemp_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles txtTemp.PreviewKeyDown
        HandleAltKeyOnPreview(sender, e)
    End Sub

    Private Sub txtTemp_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtTemp.KeyDown
        HelpShow(sender, e)
    End Sub

    Private Sub txtTemp_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtTemp.KeyUp
        HelpHide()
    End Sub

    Private Sub tweTerm_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles tweTerm.PreviewKeyDown
        HandleAltKeyOnPreview(sender, e)

    End Sub

    Private Sub tweTerm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tweTerm.KeyDown
        HelpShow(sender, e)
    End Sub

    Private Sub txtHelp_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtHelp.KeyUp
        HelpHide()
    End Sub
    
    Private Sub txtHelpC_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtHelpC.KeyUp
        HelpHide()
    End Sub

    Private Sub txtHelpC_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles txtHelpC.MouseDown
        HelpHide()
    End Sub

    Private Sub txtHelp_MouseDown(sender As System.Object, e As System.Windows.Forms.MouseEventArgs) Handles txtHelp.MouseDown
        HelpHide()

    End Sub

    ''' <summary>
    ''' Releasing any key hides the help, so it shows only while the modifiers are held down.
    ''' </summary>
    Private Sub frmMain_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        HelpHide()
    End Sub

    Private Sub tweTerm_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles tweTerm.KeyUp
        HelpHide()
    End Sub

    Private Sub btnExit_Click(sender As System.Object, e As System.EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Timeout started by HandleAltKeyOnPreview; hides the help if no key-up arrives.
    ''' </summary>
    Private Sub timHelp_Tick(sender As System.Object, e As System.EventArgs) Handles timHelp.Tick
        HelpHide()
    End Sub


End Class
