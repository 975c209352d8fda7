<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.tmrMain = New System.Windows.Forms.Timer(Me.components)
        Me.tmrSerial = New System.Windows.Forms.Timer(Me.components)
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.tmrProcessSerial = New System.Windows.Forms.Timer(Me.components)
        Me.lbPosition = New System.Windows.Forms.Label()
        Me.lbConnect = New System.Windows.Forms.Label()
        Me.lbTemp = New System.Windows.Forms.Label()
        Me.btnHome = New System.Windows.Forms.Button()
        Me.lbcmd = New System.Windows.Forms.Label()
        Me.btnAbort = New System.Windows.Forms.Button()
        Me.lbHum = New System.Windows.Forms.Label()
        Me.lbMoving = New System.Windows.Forms.Label()
        Me.lbNC = New System.Windows.Forms.Label()
        Me.ckSleep = New System.Windows.Forms.CheckBox()
        Me.btnF_Plus = New System.Windows.Forms.Button()
        Me.btnFNeg = New System.Windows.Forms.Button()
        Me.tbMoveToPos = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnSetPos = New System.Windows.Forms.Button()
        Me.tbSetPos = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tbJog = New System.Windows.Forms.TextBox()
        Me.btnMove = New System.Windows.Forms.Button()
        Me.btnJogP = New System.Windows.Forms.Button()
        Me.btnJogN = New System.Windows.Forms.Button()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.btnLimitP = New System.Windows.Forms.Button()
        Me.btnLimitN = New System.Windows.Forms.Button()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.btnLimitResetP = New System.Windows.Forms.Button()
        Me.btnLimitResetN = New System.Windows.Forms.Button()
        Me.lbLimitP = New System.Windows.Forms.Label()
        Me.lbLimitN = New System.Windows.Forms.Label()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnShowUserDefPos = New System.Windows.Forms.Button()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SerialPort1
        '
        Me.SerialPort1.BaudRate = 2000000
        '
        'tmrMain
        '
        Me.tmrMain.Enabled = True
        Me.tmrMain.Interval = 30
        '
        'tmrSerial
        '
        Me.tmrSerial.Enabled = True
        Me.tmrSerial.Interval = 10
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(532, 34)
        Me.TextBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(213, 382)
        Me.TextBox1.TabIndex = 3
        '
        'tmrProcessSerial
        '
        Me.tmrProcessSerial.Enabled = True
        Me.tmrProcessSerial.Interval = 5
        '
        'lbPosition
        '
        Me.lbPosition.AutoSize = True
        Me.lbPosition.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbPosition.ForeColor = System.Drawing.Color.FromArgb(CType(CType(150, Byte), Integer), CType(CType(200, Byte), Integer), CType(CType(200, Byte), Integer))
        Me.lbPosition.Location = New System.Drawing.Point(82, 31)
        Me.lbPosition.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbPosition.Name = "lbPosition"
        Me.lbPosition.Size = New System.Drawing.Size(90, 19)
        Me.lbPosition.TabIndex = 0
        Me.lbPosition.Text = "pos 10000"
        '
        'lbConnect
        '
        Me.lbConnect.AutoSize = True
        Me.lbConnect.ForeColor = System.Drawing.SystemColors.Control
        Me.lbConnect.Location = New System.Drawing.Point(209, 17)
        Me.lbConnect.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbConnect.Name = "lbConnect"
        Me.lbConnect.Size = New System.Drawing.Size(47, 13)
        Me.lbConnect.TabIndex = 1
        Me.lbConnect.Text = "Connect"
        Me.lbConnect.Visible = False
        '
        'lbTemp
        '
        Me.lbTemp.AutoSize = True
        Me.lbTemp.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbTemp.ForeColor = System.Drawing.Color.FromArgb(CType(CType(150, Byte), Integer), CType(CType(200, Byte), Integer), CType(CType(200, Byte), Integer))
        Me.lbTemp.Location = New System.Drawing.Point(82, 61)
        Me.lbTemp.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbTemp.Name = "lbTemp"
        Me.lbTemp.Size = New System.Drawing.Size(45, 19)
        Me.lbTemp.TabIndex = 2
        Me.lbTemp.Text = "temp"
        '
        'btnHome
        '
        Me.btnHome.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnHome.BackColor = System.Drawing.Color.FromArgb(CType(CType(80, Byte), Integer), CType(CType(132, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.btnHome.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnHome.Location = New System.Drawing.Point(22, 213)
        Me.btnHome.Margin = New System.Windows.Forms.Padding(2)
        Me.btnHome.Name = "btnHome"
        Me.btnHome.Size = New System.Drawing.Size(72, 50)
        Me.btnHome.TabIndex = 4
        Me.btnHome.Text = "Find Home"
        Me.btnHome.UseVisualStyleBackColor = False
        '
        'lbcmd
        '
        Me.lbcmd.AutoSize = True
        Me.lbcmd.ForeColor = System.Drawing.SystemColors.Control
        Me.lbcmd.Location = New System.Drawing.Point(11, 4)
        Me.lbcmd.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbcmd.Name = "lbcmd"
        Me.lbcmd.Size = New System.Drawing.Size(27, 13)
        Me.lbcmd.TabIndex = 5
        Me.lbcmd.Text = "cmd"
        Me.lbcmd.Visible = False
        '
        'btnAbort
        '
        Me.btnAbort.BackColor = System.Drawing.Color.FromArgb(CType(CType(132, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.btnAbort.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnAbort.Location = New System.Drawing.Point(99, 213)
        Me.btnAbort.Margin = New System.Windows.Forms.Padding(2)
        Me.btnAbort.Name = "btnAbort"
        Me.btnAbort.Size = New System.Drawing.Size(56, 50)
        Me.btnAbort.TabIndex = 6
        Me.btnAbort.Text = "Abort"
        Me.btnAbort.UseVisualStyleBackColor = False
        '
        'lbHum
        '
        Me.lbHum.AutoSize = True
        Me.lbHum.Font = New System.Drawing.Font("Consolas", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbHum.ForeColor = System.Drawing.Color.FromArgb(CType(CType(150, Byte), Integer), CType(CType(200, Byte), Integer), CType(CType(200, Byte), Integer))
        Me.lbHum.Location = New System.Drawing.Point(82, 90)
        Me.lbHum.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbHum.Name = "lbHum"
        Me.lbHum.Size = New System.Drawing.Size(36, 19)
        Me.lbHum.TabIndex = 7
        Me.lbHum.Text = "hum"
        '
        'lbMoving
        '
        Me.lbMoving.AutoSize = True
        Me.lbMoving.Font = New System.Drawing.Font("Lucida Console", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbMoving.ForeColor = System.Drawing.Color.DarkCyan
        Me.lbMoving.Location = New System.Drawing.Point(208, 0)
        Me.lbMoving.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbMoving.Name = "lbMoving"
        Me.lbMoving.Size = New System.Drawing.Size(68, 16)
        Me.lbMoving.TabIndex = 8
        Me.lbMoving.Text = "Moving"
        Me.lbMoving.Visible = False
        '
        'lbNC
        '
        Me.lbNC.AutoSize = True
        Me.lbNC.Font = New System.Drawing.Font("Franklin Gothic Medium", 16.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbNC.ForeColor = System.Drawing.SystemColors.ButtonShadow
        Me.lbNC.Location = New System.Drawing.Point(29, 129)
        Me.lbNC.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbNC.Name = "lbNC"
        Me.lbNC.Size = New System.Drawing.Size(181, 28)
        Me.lbNC.TabIndex = 9
        Me.lbNC.Text = "Sytedor Focuser Drive"
        '
        'ckSleep
        '
        Me.ckSleep.AutoSize = True
        Me.ckSleep.Font = New System.Drawing.Font("Candara", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ckSleep.ForeColor = System.Drawing.SystemColors.ButtonShadow
        Me.ckSleep.Location = New System.Drawing.Point(100, 330)
        Me.ckSleep.Margin = New System.Windows.Forms.Padding(2)
        Me.ckSleep.Name = "ckSleep"
        Me.ckSleep.Size = New System.Drawing.Size(57, 18)
        Me.ckSleep.TabIndex = 12
        Me.ckSleep.Text = "SLEEP"
        Me.ckSleep.UseVisualStyleBackColor = True
        Me.ckSleep.Visible = False
        '
        'btnF_Plus
        '
        Me.btnF_Plus.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnF_Plus.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(150, Byte), Integer), CType(CType(150, Byte), Integer))
        Me.btnF_Plus.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnF_Plus.Location = New System.Drawing.Point(99, 159)
        Me.btnF_Plus.Margin = New System.Windows.Forms.Padding(2)
        Me.btnF_Plus.Name = "btnF_Plus"
        Me.btnF_Plus.Size = New System.Drawing.Size(56, 50)
        Me.btnF_Plus.TabIndex = 13
        Me.btnF_Plus.Text = "Focus+"
        Me.btnF_Plus.UseVisualStyleBackColor = False
        '
        'btnFNeg
        '
        Me.btnFNeg.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnFNeg.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(150, Byte), Integer), CType(CType(150, Byte), Integer))
        Me.btnFNeg.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnFNeg.Location = New System.Drawing.Point(99, 267)
        Me.btnFNeg.Margin = New System.Windows.Forms.Padding(2)
        Me.btnFNeg.Name = "btnFNeg"
        Me.btnFNeg.Size = New System.Drawing.Size(56, 50)
        Me.btnFNeg.TabIndex = 14
        Me.btnFNeg.Text = "Focus-"
        Me.btnFNeg.UseVisualStyleBackColor = False
        '
        'tbMoveToPos
        '
        Me.tbMoveToPos.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(207, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.tbMoveToPos.Font = New System.Drawing.Font("Franklin Gothic Medium", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbMoveToPos.Location = New System.Drawing.Point(24, 364)
        Me.tbMoveToPos.Name = "tbMoveToPos"
        Me.tbMoveToPos.Size = New System.Drawing.Size(87, 26)
        Me.tbMoveToPos.TabIndex = 16
        Me.tbMoveToPos.Text = "0"
        Me.tbMoveToPos.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.FromArgb(CType(CType(54, Byte), Integer), CType(CType(54, Byte), Integer), CType(CType(54, Byte), Integer))
        Me.Label1.Font = New System.Drawing.Font("Franklin Gothic Medium", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ButtonShadow
        Me.Label1.Location = New System.Drawing.Point(36, 330)
        Me.Label1.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(60, 26)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "Move"
        '
        'btnSetPos
        '
        Me.btnSetPos.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnSetPos.BackColor = System.Drawing.Color.FromArgb(CType(CType(132, Byte), Integer), CType(CType(132, Byte), Integer), CType(CType(132, Byte), Integer))
        Me.btnSetPos.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnSetPos.Location = New System.Drawing.Point(162, 213)
        Me.btnSetPos.Margin = New System.Windows.Forms.Padding(2)
        Me.btnSetPos.Name = "btnSetPos"
        Me.btnSetPos.Size = New System.Drawing.Size(72, 50)
        Me.btnSetPos.TabIndex = 18
        Me.btnSetPos.Text = "Set Position"
        Me.btnSetPos.UseVisualStyleBackColor = False
        '
        'tbSetPos
        '
        Me.tbSetPos.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(207, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.tbSetPos.Font = New System.Drawing.Font("Franklin Gothic Medium", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbSetPos.Location = New System.Drawing.Point(162, 272)
        Me.tbSetPos.Name = "tbSetPos"
        Me.tbSetPos.Size = New System.Drawing.Size(72, 22)
        Me.tbSetPos.TabIndex = 19
        Me.tbSetPos.Text = "0"
        Me.tbSetPos.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(54, Byte), Integer), CType(CType(54, Byte), Integer), CType(CType(54, Byte), Integer))
        Me.Label2.Font = New System.Drawing.Font("Franklin Gothic Medium", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ButtonShadow
        Me.Label2.Location = New System.Drawing.Point(173, 330)
        Me.Label2.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(42, 26)
        Me.Label2.TabIndex = 20
        Me.Label2.Text = "Jog"
        '
        'tbJog
        '
        Me.tbJog.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(207, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.tbJog.Font = New System.Drawing.Font("Franklin Gothic Medium", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbJog.Location = New System.Drawing.Point(157, 364)
        Me.tbJog.Name = "tbJog"
        Me.tbJog.Size = New System.Drawing.Size(77, 26)
        Me.tbJog.TabIndex = 21
        Me.tbJog.Text = "100"
        Me.tbJog.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnMove
        '
        Me.btnMove.BackColor = System.Drawing.Color.FromArgb(CType(CType(132, Byte), Integer), CType(CType(132, Byte), Integer), CType(CType(132, Byte), Integer))
        Me.btnMove.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnMove.Location = New System.Drawing.Point(91, 400)
        Me.btnMove.Margin = New System.Windows.Forms.Padding(2)
        Me.btnMove.Name = "btnMove"
        Me.btnMove.Size = New System.Drawing.Size(36, 28)
        Me.btnMove.TabIndex = 22
        Me.btnMove.Text = ">>"
        Me.btnMove.UseVisualStyleBackColor = False
        '
        'btnJogP
        '
        Me.btnJogP.BackColor = System.Drawing.Color.FromArgb(CType(CType(132, Byte), Integer), CType(CType(132, Byte), Integer), CType(CType(132, Byte), Integer))
        Me.btnJogP.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnJogP.Location = New System.Drawing.Point(200, 400)
        Me.btnJogP.Margin = New System.Windows.Forms.Padding(2)
        Me.btnJogP.Name = "btnJogP"
        Me.btnJogP.Size = New System.Drawing.Size(36, 28)
        Me.btnJogP.TabIndex = 23
        Me.btnJogP.Text = "+"
        Me.btnJogP.UseVisualStyleBackColor = False
        '
        'btnJogN
        '
        Me.btnJogN.BackColor = System.Drawing.Color.FromArgb(CType(CType(132, Byte), Integer), CType(CType(132, Byte), Integer), CType(CType(132, Byte), Integer))
        Me.btnJogN.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnJogN.Location = New System.Drawing.Point(156, 400)
        Me.btnJogN.Margin = New System.Windows.Forms.Padding(2)
        Me.btnJogN.Name = "btnJogN"
        Me.btnJogN.Size = New System.Drawing.Size(36, 28)
        Me.btnJogN.TabIndex = 24
        Me.btnJogN.Text = "-"
        Me.btnJogN.UseVisualStyleBackColor = False
        '
        'PictureBox3
        '
        Me.PictureBox3.Image = My.Resources.Resources.WO_icon_65_35
        Me.PictureBox3.Location = New System.Drawing.Point(12, 51)
        Me.PictureBox3.Margin = New System.Windows.Forms.Padding(2)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(65, 38)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox3.TabIndex = 15
        Me.PictureBox3.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.ASCOM
        Me.PictureBox1.Location = New System.Drawing.Point(198, 39)
        Me.PictureBox1.Margin = New System.Windows.Forms.Padding(2)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(48, 56)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 10
        Me.PictureBox1.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.BackColor = System.Drawing.Color.FromArgb(CType(CType(54, Byte), Integer), CType(CType(54, Byte), Integer), CType(CType(54, Byte), Integer))
        Me.PictureBox2.Location = New System.Drawing.Point(12, 129)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(234, 312)
        Me.PictureBox2.TabIndex = 25
        Me.PictureBox2.TabStop = False
        '
        'btnLimitP
        '
        Me.btnLimitP.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnLimitP.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.btnLimitP.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnLimitP.Location = New System.Drawing.Point(271, 135)
        Me.btnLimitP.Margin = New System.Windows.Forms.Padding(2)
        Me.btnLimitP.Name = "btnLimitP"
        Me.btnLimitP.Size = New System.Drawing.Size(56, 50)
        Me.btnLimitP.TabIndex = 27
        Me.btnLimitP.Text = "Set Limit+"
        Me.btnLimitP.UseVisualStyleBackColor = False
        '
        'btnLimitN
        '
        Me.btnLimitN.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnLimitN.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(220, Byte), Integer))
        Me.btnLimitN.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnLimitN.Location = New System.Drawing.Point(271, 272)
        Me.btnLimitN.Margin = New System.Windows.Forms.Padding(2)
        Me.btnLimitN.Name = "btnLimitN"
        Me.btnLimitN.Size = New System.Drawing.Size(56, 50)
        Me.btnLimitN.TabIndex = 28
        Me.btnLimitN.Text = "Set Limit-"
        Me.btnLimitN.UseVisualStyleBackColor = False
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(54, Byte), Integer), CType(CType(54, Byte), Integer), CType(CType(54, Byte), Integer))
        Me.CheckBox1.Font = New System.Drawing.Font("Franklin Gothic Medium", 9.0!)
        Me.CheckBox1.ForeColor = System.Drawing.SystemColors.ButtonShadow
        Me.CheckBox1.Location = New System.Drawing.Point(158, 306)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(86, 20)
        Me.CheckBox1.TabIndex = 29
        Me.CheckBox1.Text = "Advance >>"
        Me.CheckBox1.UseVisualStyleBackColor = False
        '
        'btnLimitResetP
        '
        Me.btnLimitResetP.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnLimitResetP.BackColor = System.Drawing.Color.FromArgb(CType(CType(132, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.btnLimitResetP.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnLimitResetP.Location = New System.Drawing.Point(271, 190)
        Me.btnLimitResetP.Margin = New System.Windows.Forms.Padding(2)
        Me.btnLimitResetP.Name = "btnLimitResetP"
        Me.btnLimitResetP.Size = New System.Drawing.Size(56, 50)
        Me.btnLimitResetP.TabIndex = 30
        Me.btnLimitResetP.TabStop = False
        Me.btnLimitResetP.Text = "Clear Limit+"
        Me.btnLimitResetP.UseVisualStyleBackColor = False
        '
        'btnLimitResetN
        '
        Me.btnLimitResetN.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnLimitResetN.BackColor = System.Drawing.Color.FromArgb(CType(CType(132, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(80, Byte), Integer))
        Me.btnLimitResetN.Font = New System.Drawing.Font("Candara", 10.0!)
        Me.btnLimitResetN.Location = New System.Drawing.Point(271, 326)
        Me.btnLimitResetN.Margin = New System.Windows.Forms.Padding(2)
        Me.btnLimitResetN.Name = "btnLimitResetN"
        Me.btnLimitResetN.Size = New System.Drawing.Size(56, 50)
        Me.btnLimitResetN.TabIndex = 31
        Me.btnLimitResetN.TabStop = False
        Me.btnLimitResetN.Text = "Clear Limit-"
        Me.btnLimitResetN.UseVisualStyleBackColor = False
        '
        'lbLimitP
        '
        Me.lbLimitP.AutoSize = True
        Me.lbLimitP.Font = New System.Drawing.Font("Franklin Gothic Medium", 9.0!)
        Me.lbLimitP.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer))
        Me.lbLimitP.Location = New System.Drawing.Point(269, 111)
        Me.lbLimitP.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbLimitP.Name = "lbLimitP"
        Me.lbLimitP.Size = New System.Drawing.Size(40, 16)
        Me.lbLimitP.TabIndex = 32
        Me.lbLimitP.Text = "Limit+"
        '
        'lbLimitN
        '
        Me.lbLimitN.AutoSize = True
        Me.lbLimitN.Font = New System.Drawing.Font("Franklin Gothic Medium", 9.0!)
        Me.lbLimitN.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer))
        Me.lbLimitN.Location = New System.Drawing.Point(269, 247)
        Me.lbLimitN.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbLimitN.Name = "lbLimitN"
        Me.lbLimitN.Size = New System.Drawing.Size(36, 16)
        Me.lbLimitN.TabIndex = 33
        Me.lbLimitN.Text = "Limit-"
        '
        'TextBox2
        '
        Me.TextBox2.BackColor = System.Drawing.Color.FromArgb(CType(CType(207, Byte), Integer), CType(CType(207, Byte), Integer), CType(CType(207, Byte), Integer))
        Me.TextBox2.Font = New System.Drawing.Font("Franklin Gothic Medium", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox2.Location = New System.Drawing.Point(272, 410)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(55, 26)
        Me.TextBox2.TabIndex = 34
        Me.TextBox2.Text = "100"
        Me.TextBox2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.TextBox2.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Franklin Gothic Medium", 9.0!)
        Me.Label3.ForeColor = System.Drawing.Color.FromArgb(CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer), CType(CType(180, Byte), Integer))
        Me.Label3.Location = New System.Drawing.Point(268, 387)
        Me.Label3.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(53, 16)
        Me.Label3.TabIndex = 35
        Me.Label3.Text = "Backlash"
        Me.Label3.Visible = False
        '
        'btnShowUserDefPos
        '
        Me.btnShowUserDefPos.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.btnShowUserDefPos.BackColor = System.Drawing.Color.FromArgb(CType(CType(132, Byte), Integer), CType(CType(80, Byte), Integer), CType(CType(132, Byte), Integer))
        Me.btnShowUserDefPos.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "UserDefPos", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.btnShowUserDefPos.Font = New System.Drawing.Font("Franklin Gothic Medium", 10.0!)
        Me.btnShowUserDefPos.Location = New System.Drawing.Point(15, 400)
        Me.btnShowUserDefPos.Margin = New System.Windows.Forms.Padding(2)
        Me.btnShowUserDefPos.Name = "btnShowUserDefPos"
        Me.btnShowUserDefPos.Size = New System.Drawing.Size(77, 28)
        Me.btnShowUserDefPos.TabIndex = 26
        Me.btnShowUserDefPos.Text = My.MySettings.Default.UserDefPos
        Me.btnShowUserDefPos.UseVisualStyleBackColor = False
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(34, Byte), Integer), CType(CType(34, Byte), Integer), CType(CType(34, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(726, 451)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.lbLimitN)
        Me.Controls.Add(Me.lbLimitP)
        Me.Controls.Add(Me.btnLimitResetN)
        Me.Controls.Add(Me.btnLimitResetP)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.btnLimitN)
        Me.Controls.Add(Me.btnLimitP)
        Me.Controls.Add(Me.btnShowUserDefPos)
        Me.Controls.Add(Me.btnJogN)
        Me.Controls.Add(Me.btnJogP)
        Me.Controls.Add(Me.btnMove)
        Me.Controls.Add(Me.tbJog)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.tbSetPos)
        Me.Controls.Add(Me.btnSetPos)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.tbMoveToPos)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.btnFNeg)
        Me.Controls.Add(Me.btnF_Plus)
        Me.Controls.Add(Me.ckSleep)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lbMoving)
        Me.Controls.Add(Me.lbHum)
        Me.Controls.Add(Me.btnAbort)
        Me.Controls.Add(Me.lbcmd)
        Me.Controls.Add(Me.btnHome)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.lbTemp)
        Me.Controls.Add(Me.lbConnect)
        Me.Controls.Add(Me.lbPosition)
        Me.Controls.Add(Me.lbNC)
        Me.Controls.Add(Me.PictureBox2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormMain"
        Me.Text = "Sytedor Focuser Drive v1.0.2(ASCOM)"
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents tmrMain As System.Windows.Forms.Timer
    Friend WithEvents tmrSerial As System.Windows.Forms.Timer
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents tmrProcessSerial As System.Windows.Forms.Timer
    Friend WithEvents lbPosition As System.Windows.Forms.Label
    Friend WithEvents lbConnect As System.Windows.Forms.Label
    Friend WithEvents lbTemp As System.Windows.Forms.Label
    Friend WithEvents btnHome As System.Windows.Forms.Button
    Friend WithEvents lbcmd As System.Windows.Forms.Label
    Friend WithEvents btnAbort As System.Windows.Forms.Button
    Friend WithEvents lbHum As System.Windows.Forms.Label
    Friend WithEvents lbMoving As System.Windows.Forms.Label
    Friend WithEvents lbNC As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents ckSleep As System.Windows.Forms.CheckBox
    Friend WithEvents btnF_Plus As System.Windows.Forms.Button
    Friend WithEvents btnFNeg As System.Windows.Forms.Button
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents tbMoveToPos As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnSetPos As System.Windows.Forms.Button
    Friend WithEvents tbSetPos As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbJog As System.Windows.Forms.TextBox
    Friend WithEvents btnMove As System.Windows.Forms.Button
    Friend WithEvents btnJogP As System.Windows.Forms.Button
    Friend WithEvents btnJogN As System.Windows.Forms.Button
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents btnShowUserDefPos As System.Windows.Forms.Button
    Friend WithEvents btnLimitP As System.Windows.Forms.Button
    Friend WithEvents btnLimitN As System.Windows.Forms.Button
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents btnLimitResetP As System.Windows.Forms.Button
    Friend WithEvents btnLimitResetN As System.Windows.Forms.Button
    Friend WithEvents lbLimitP As System.Windows.Forms.Label
    Friend WithEvents lbLimitN As System.Windows.Forms.Label
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label

End Class
