<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.cmbComPort = New System.Windows.Forms.ComboBox()
        Me.txtTerm = New System.Windows.Forms.TextBox()
        Me.btnProgram = New System.Windows.Forms.Button()
        Me.timerState = New System.Windows.Forms.Timer(Me.components)
        Me.btnFileOpen = New System.Windows.Forms.Button()
        Me.pgrbWrite = New System.Windows.Forms.ProgressBar()
        Me.cbxSafeSerial = New System.Windows.Forms.CheckBox()
        Me.txtTemp = New System.Windows.Forms.TextBox()
        Me.btnCheckTwe = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblTweSerial = New System.Windows.Forms.Label()
        Me.btnReset = New System.Windows.Forms.Button()
        Me.cbxVerify = New System.Windows.Forms.CheckBox()
        Me.chk_prtcl = New System.Windows.Forms.CheckBox()
        Me.btnClear = New System.Windows.Forms.Button()
        Me.btnCloseTWEFT = New System.Windows.Forms.Button()
        Me.pboxLogo = New System.Windows.Forms.PictureBox()
        Me.chkGoTerminal = New System.Windows.Forms.CheckBox()
        Me.lblStep1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblStep2 = New System.Windows.Forms.Label()
        Me.lblStep3 = New System.Windows.Forms.Label()
        Me.chkLog = New System.Windows.Forms.CheckBox()
        Me.btnPlus3 = New System.Windows.Forms.Button()
        Me.btnCopy = New System.Windows.Forms.Button()
        Me.txtHelp = New System.Windows.Forms.TextBox()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.txtHelpC = New System.Windows.Forms.TextBox()
        Me.lblTerm = New System.Windows.Forms.Label()
        Me.cmbBaud = New System.Windows.Forms.ComboBox()
        Me.lblBps = New System.Windows.Forms.Label()
        Me.timHelp = New System.Windows.Forms.Timer(Me.components)
        CType(Me.pboxLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmbComPort
        '
        Me.cmbComPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbComPort.FormattingEnabled = True
        Me.cmbComPort.Location = New System.Drawing.Point(21, 23)
        Me.cmbComPort.Name = "cmbComPort"
        Me.cmbComPort.Size = New System.Drawing.Size(213, 20)
        Me.cmbComPort.TabIndex = 1
        '
        'txtTerm
        '
        Me.txtTerm.BackColor = System.Drawing.SystemColors.Window
        Me.txtTerm.Font = New System.Drawing.Font("Courier New", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTerm.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtTerm.Location = New System.Drawing.Point(12, 196)
        Me.txtTerm.Multiline = True
        Me.txtTerm.Name = "txtTerm"
        Me.txtTerm.ReadOnly = True
        Me.txtTerm.Size = New System.Drawing.Size(652, 375)
        Me.txtTerm.TabIndex = 1
        '
        'btnProgram
        '
        Me.btnProgram.Location = New System.Drawing.Point(572, 82)
        Me.btnProgram.Name = "btnProgram"
        Me.btnProgram.Size = New System.Drawing.Size(94, 36)
        Me.btnProgram.TabIndex = 4
        Me.btnProgram.Text = "(再)書き込み"
        Me.btnProgram.UseVisualStyleBackColor = True
        '
        'timerState
        '
        Me.timerState.Enabled = True
        Me.timerState.Interval = 16
        '
        'btnFileOpen
        '
        Me.btnFileOpen.AllowDrop = True
        Me.btnFileOpen.Location = New System.Drawing.Point(21, 82)
        Me.btnFileOpen.Name = "btnFileOpen"
        Me.btnFileOpen.Size = New System.Drawing.Size(351, 36)
        Me.btnFileOpen.TabIndex = 5
        Me.btnFileOpen.Text = "ファームウェアを選択して書き込む(ファイルドロップ可能)"
        Me.btnFileOpen.UseVisualStyleBackColor = True
        '
        'pgrbWrite
        '
        Me.pgrbWrite.Location = New System.Drawing.Point(240, 67)
        Me.pgrbWrite.Name = "pgrbWrite"
        Me.pgrbWrite.Size = New System.Drawing.Size(424, 11)
        Me.pgrbWrite.TabIndex = 6
        '
        'cbxSafeSerial
        '
        Me.cbxSafeSerial.AutoSize = True
        Me.cbxSafeSerial.Location = New System.Drawing.Point(343, 120)
        Me.cbxSafeSerial.Name = "cbxSafeSerial"
        Me.cbxSafeSerial.Size = New System.Drawing.Size(140, 16)
        Me.cbxSafeSerial.TabIndex = 7
        Me.cbxSafeSerial.Text = "低速書込（セーフモード）"
        Me.cbxSafeSerial.UseVisualStyleBackColor = True
        '
        'txtTemp
        '
        Me.txtTemp.AllowDrop = True
        Me.txtTemp.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtTemp.Location = New System.Drawing.Point(-17, 0)
        Me.txtTemp.Multiline = True
        Me.txtTemp.Name = "txtTemp"
        Me.txtTemp.ReadOnly = True
        Me.txtTemp.ShortcutsEnabled = False
        Me.txtTemp.Size = New System.Drawing.Size(633, 635)
        Me.txtTemp.TabIndex = 10
        Me.txtTemp.TabStop = False
        '
        'btnCheckTwe
        '
        Me.btnCheckTwe.Location = New System.Drawing.Point(241, 23)
        Me.btnCheckTwe.Name = "btnCheckTwe"
        Me.btnCheckTwe.Size = New System.Drawing.Size(131, 20)
        Me.btnCheckTwe.TabIndex = 13
        Me.btnCheckTwe.Text = "接続再チェック"
        Me.btnCheckTwe.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblStatus.ForeColor = System.Drawing.SystemColors.Highlight
        Me.lblStatus.Location = New System.Drawing.Point(6, 608)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(542, 18)
        Me.lblStatus.TabIndex = 14
        Me.lblStatus.Text = "status"
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTweSerial
        '
        Me.lblTweSerial.AutoSize = True
        Me.lblTweSerial.Location = New System.Drawing.Point(20, 46)
        Me.lblTweSerial.Name = "lblTweSerial"
        Me.lblTweSerial.Size = New System.Drawing.Size(185, 12)
        Me.lblTweSerial.TabIndex = 15
        Me.lblTweSerial.Text = "TWELITE シリアル番号：--- NA --- "
        '
        'btnReset
        '
        Me.btnReset.Location = New System.Drawing.Point(22, 144)
        Me.btnReset.Name = "btnReset"
        Me.btnReset.Size = New System.Drawing.Size(116, 21)
        Me.btnReset.TabIndex = 16
        Me.btnReset.Text = "TWELITE のリセット"
        Me.btnReset.UseVisualStyleBackColor = True
        Me.btnReset.Visible = False
        '
        'cbxVerify
        '
        Me.cbxVerify.AutoSize = True
        Me.cbxVerify.Location = New System.Drawing.Point(580, 120)
        Me.cbxVerify.Name = "cbxVerify"
        Me.cbxVerify.Size = New System.Drawing.Size(84, 16)
        Me.cbxVerify.TabIndex = 18
        Me.cbxVerify.Text = "ベリファイする"
        Me.cbxVerify.UseVisualStyleBackColor = True
        '
        'chk_prtcl
        '
        Me.chk_prtcl.AutoSize = True
        Me.chk_prtcl.Location = New System.Drawing.Point(255, 120)
        Me.chk_prtcl.Margin = New System.Windows.Forms.Padding(2)
        Me.chk_prtcl.Name = "chk_prtcl"
        Me.chk_prtcl.Size = New System.Drawing.Size(66, 16)
        Me.chk_prtcl.TabIndex = 19
        Me.chk_prtcl.Text = "Protocol"
        Me.chk_prtcl.UseVisualStyleBackColor = True
        Me.chk_prtcl.Visible = False
        '
        'btnClear
        '
        Me.btnClear.Location = New System.Drawing.Point(505, 575)
        Me.btnClear.Margin = New System.Windows.Forms.Padding(2)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(64, 22)
        Me.btnClear.TabIndex = 20
        Me.btnClear.Text = "clear"
        Me.btnClear.UseVisualStyleBackColor = True
        '
        'btnCloseTWEFT
        '
        Me.btnCloseTWEFT.Enabled = False
        Me.btnCloseTWEFT.Location = New System.Drawing.Point(568, 174)
        Me.btnCloseTWEFT.Name = "btnCloseTWEFT"
        Me.btnCloseTWEFT.Size = New System.Drawing.Size(98, 22)
        Me.btnCloseTWEFT.TabIndex = 21
        Me.btnCloseTWEFT.Text = "ターミナルを切断"
        Me.btnCloseTWEFT.UseVisualStyleBackColor = True
        '
        'pboxLogo
        '
        Me.pboxLogo.BackColor = System.Drawing.Color.Transparent
        Me.pboxLogo.BackgroundImage = CType(resources.GetObject("pboxLogo.BackgroundImage"), System.Drawing.Image)
        Me.pboxLogo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pboxLogo.Location = New System.Drawing.Point(530, 6)
        Me.pboxLogo.Name = "pboxLogo"
        Me.pboxLogo.Size = New System.Drawing.Size(134, 45)
        Me.pboxLogo.TabIndex = 17
        Me.pboxLogo.TabStop = False
        '
        'chkGoTerminal
        '
        Me.chkGoTerminal.AutoSize = True
        Me.chkGoTerminal.Checked = True
        Me.chkGoTerminal.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkGoTerminal.Location = New System.Drawing.Point(145, 147)
        Me.chkGoTerminal.Name = "chkGoTerminal"
        Me.chkGoTerminal.Size = New System.Drawing.Size(112, 16)
        Me.chkGoTerminal.TabIndex = 22
        Me.chkGoTerminal.Text = "ターミナル接続する"
        Me.chkGoTerminal.UseVisualStyleBackColor = True
        '
        'lblStep1
        '
        Me.lblStep1.AutoSize = True
        Me.lblStep1.BackColor = System.Drawing.SystemColors.Control
        Me.lblStep1.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblStep1.Location = New System.Drawing.Point(7, 6)
        Me.lblStep1.Name = "lblStep1"
        Me.lblStep1.Size = New System.Drawing.Size(163, 12)
        Me.lblStep1.TabIndex = 23
        Me.lblStep1.Text = "はじめにCOMポートを選択する"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(2, 155)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(0, 12)
        Me.Label2.TabIndex = 25
        '
        'lblStep2
        '
        Me.lblStep2.AutoSize = True
        Me.lblStep2.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblStep2.Location = New System.Drawing.Point(8, 66)
        Me.lblStep2.Name = "lblStep2"
        Me.lblStep2.Size = New System.Drawing.Size(219, 12)
        Me.lblStep2.TabIndex = 24
        Me.lblStep2.Text = "次に、ファームウェアを書き込んで起動する"
        '
        'lblStep3
        '
        Me.lblStep3.AutoSize = True
        Me.lblStep3.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblStep3.Location = New System.Drawing.Point(10, 129)
        Me.lblStep3.Name = "lblStep3"
        Me.lblStep3.Size = New System.Drawing.Size(135, 12)
        Me.lblStep3.TabIndex = 26
        Me.lblStep3.Text = "または、リセット・起動する"
        '
        'chkLog
        '
        Me.chkLog.AutoSize = True
        Me.chkLog.Location = New System.Drawing.Point(187, 177)
        Me.chkLog.Name = "chkLog"
        Me.chkLog.Size = New System.Drawing.Size(139, 16)
        Me.chkLog.TabIndex = 27
        Me.chkLog.Text = "ターミナルログを保存する"
        Me.chkLog.UseVisualStyleBackColor = True
        '
        'btnPlus3
        '
        Me.btnPlus3.Location = New System.Drawing.Point(12, 575)
        Me.btnPlus3.Name = "btnPlus3"
        Me.btnPlus3.Size = New System.Drawing.Size(48, 22)
        Me.btnPlus3.TabIndex = 28
        Me.btnPlus3.Text = "+ + +"
        Me.btnPlus3.UseVisualStyleBackColor = True
        '
        'btnCopy
        '
        Me.btnCopy.Location = New System.Drawing.Point(437, 575)
        Me.btnCopy.Margin = New System.Windows.Forms.Padding(2)
        Me.btnCopy.Name = "btnCopy"
        Me.btnCopy.Size = New System.Drawing.Size(64, 22)
        Me.btnCopy.TabIndex = 29
        Me.btnCopy.Text = "copy"
        Me.btnCopy.UseVisualStyleBackColor = True
        '
        'txtHelp
        '
        Me.txtHelp.BackColor = System.Drawing.SystemColors.Info
        Me.txtHelp.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtHelp.ForeColor = System.Drawing.SystemColors.MenuText
        Me.txtHelp.Location = New System.Drawing.Point(438, 210)
        Me.txtHelp.Multiline = True
        Me.txtHelp.Name = "txtHelp"
        Me.txtHelp.ReadOnly = True
        Me.txtHelp.Size = New System.Drawing.Size(131, 135)
        Me.txtHelp.TabIndex = 30
        Me.txtHelp.TabStop = False
        Me.txtHelp.Text = "--- ALT ---" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " P : + + + 入力" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " L : 画面のクリア" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " C : コピー" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " V " & _
    ": ペースト" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " N : 接続" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " R : リセット＆接" & _
    "続" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " I : 切断" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " G : 文字色変更"
        Me.txtHelp.Visible = False
        '
        'btnExit
        '
        Me.btnExit.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.btnExit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnExit.Location = New System.Drawing.Point(613, 587)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(51, 29)
        Me.btnExit.TabIndex = 31
        Me.btnExit.Text = "終了"
        Me.btnExit.UseVisualStyleBackColor = False
        '
        'txtHelpC
        '
        Me.txtHelpC.BackColor = System.Drawing.SystemColors.Info
        Me.txtHelpC.Font = New System.Drawing.Font("Consolas", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtHelpC.ForeColor = System.Drawing.SystemColors.MenuText
        Me.txtHelpC.Location = New System.Drawing.Point(385, 279)
        Me.txtHelpC.Multiline = True
        Me.txtHelpC.Name = "txtHelpC"
        Me.txtHelpC.ReadOnly = True
        Me.txtHelpC.Size = New System.Drawing.Size(131, 97)
        Me.txtHelpC.TabIndex = 32
        Me.txtHelpC.TabStop = False
        Me.txtHelpC.Text = "--- CTRL+ALT ---" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " O : ファーム選択" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " W : ファーム書込" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " E : ファーム消去" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & " X " & _
    ": 終了"
        Me.txtHelpC.Visible = False
        '
        'lblTerm
        '
        Me.lblTerm.AutoSize = True
        Me.lblTerm.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblTerm.Location = New System.Drawing.Point(9, 181)
        Me.lblTerm.Name = "lblTerm"
        Me.lblTerm.Size = New System.Drawing.Size(55, 12)
        Me.lblTerm.TabIndex = 33
        Me.lblTerm.Text = "ターミナル"
        Me.lblTerm.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmbBaud
        '
        Me.cmbBaud.BackColor = System.Drawing.SystemColors.Menu
        Me.cmbBaud.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmbBaud.Items.AddRange(New Object() {"115200", "57600", "38400", "19200", "9600"})
        Me.cmbBaud.Location = New System.Drawing.Point(66, 176)
        Me.cmbBaud.Name = "cmbBaud"
        Me.cmbBaud.Size = New System.Drawing.Size(80, 20)
        Me.cmbBaud.TabIndex = 34
        Me.cmbBaud.TabStop = False
        '
        'lblBps
        '
        Me.lblBps.AutoSize = True
        Me.lblBps.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.lblBps.Location = New System.Drawing.Point(148, 182)
        Me.lblBps.Name = "lblBps"
        Me.lblBps.Size = New System.Drawing.Size(23, 12)
        Me.lblBps.TabIndex = 35
        Me.lblBps.Text = "bps"
        Me.lblBps.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'timHelp
        '
        Me.timHelp.Interval = 1000
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.Disable
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(672, 628)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblBps)
        Me.Controls.Add(Me.cmbBaud)
        Me.Controls.Add(Me.lblTerm)
        Me.Controls.Add(Me.txtHelpC)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.txtHelp)
        Me.Controls.Add(Me.btnCopy)
        Me.Controls.Add(Me.btnPlus3)
        Me.Controls.Add(Me.chkLog)
        Me.Controls.Add(Me.lblStep3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblStep2)
        Me.Controls.Add(Me.lblStep1)
        Me.Controls.Add(Me.chkGoTerminal)
        Me.Controls.Add(Me.btnProgram)
        Me.Controls.Add(Me.btnCloseTWEFT)
        Me.Controls.Add(Me.btnClear)
        Me.Controls.Add(Me.chk_prtcl)
        Me.Controls.Add(Me.cbxVerify)
        Me.Controls.Add(Me.pboxLogo)
        Me.Controls.Add(Me.btnReset)
        Me.Controls.Add(Me.lblTweSerial)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnCheckTwe)
        Me.Controls.Add(Me.pgrbWrite)
        Me.Controls.Add(Me.cbxSafeSerial)
        Me.Controls.Add(Me.btnFileOpen)
        Me.Controls.Add(Me.txtTerm)
        Me.Controls.Add(Me.cmbComPort)
        Me.Controls.Add(Me.txtTemp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Name = "frmMain"
        Me.Text = "TWELITE プログラマ"
        CType(Me.pboxLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbComPort As System.Windows.Forms.ComboBox
    Friend WithEvents txtTerm As System.Windows.Forms.TextBox
    Friend WithEvents btnProgram As System.Windows.Forms.Button
    Friend WithEvents timerState As System.Windows.Forms.Timer
    Friend WithEvents btnFileOpen As System.Windows.Forms.Button
    Friend WithEvents pgrbWrite As System.Windows.Forms.ProgressBar
    Friend WithEvents cbxSafeSerial As System.Windows.Forms.CheckBox
    Friend WithEvents txtTemp As System.Windows.Forms.TextBox
    Friend WithEvents btnCheckTwe As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblTweSerial As System.Windows.Forms.Label
    Friend WithEvents btnReset As System.Windows.Forms.Button
    Friend WithEvents cbxVerify As System.Windows.Forms.CheckBox
    Friend WithEvents chk_prtcl As System.Windows.Forms.CheckBox
    Friend WithEvents btnClear As System.Windows.Forms.Button
    Friend WithEvents btnCloseTWEFT As System.Windows.Forms.Button
    Friend WithEvents pboxLogo As System.Windows.Forms.PictureBox
    Friend WithEvents chkGoTerminal As System.Windows.Forms.CheckBox
    Friend WithEvents lblStep1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblStep2 As System.Windows.Forms.Label
    Friend WithEvents lblStep3 As System.Windows.Forms.Label
    Friend WithEvents chkLog As System.Windows.Forms.CheckBox
    Friend WithEvents btnPlus3 As System.Windows.Forms.Button
    Friend WithEvents btnCopy As System.Windows.Forms.Button
    Friend WithEvents txtHelp As System.Windows.Forms.TextBox
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents txtHelpC As System.Windows.Forms.TextBox
    Friend WithEvents lblTerm As System.Windows.Forms.Label
    Friend WithEvents cmbBaud As System.Windows.Forms.ComboBox
    Friend WithEvents lblBps As System.Windows.Forms.Label
    Friend WithEvents timHelp As System.Windows.Forms.Timer

End Class
