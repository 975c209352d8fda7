<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFocuserHandBox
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
    Me.labCurrentPosition = New System.Windows.Forms.Label
    Me.labOutArea = New System.Windows.Forms.Label
    Me.labInArea = New System.Windows.Forms.Label
    Me.Label2 = New System.Windows.Forms.Label
    Me.Label7 = New System.Windows.Forms.Label
    Me.labTemp = New System.Windows.Forms.Label
    Me.Label5 = New System.Windows.Forms.Label
    Me.cbxTempCorr = New System.Windows.Forms.CheckBox
    Me.hsbTargetPosition = New System.Windows.Forms.HScrollBar
    Me.labTargetPosition = New System.Windows.Forms.Label
    Me.Label4 = New System.Windows.Forms.Label
    Me.labPosition = New System.Windows.Forms.Label
    Me.Label1 = New System.Windows.Forms.Label
    Me.PictureBox1 = New System.Windows.Forms.PictureBox
    Me.btnConnect = New System.Windows.Forms.Button
    Me.btnMoveTarget = New System.Windows.Forms.Button
    Me.btnZero = New System.Windows.Forms.Button
    Me.btnSetup = New System.Windows.Forms.Button
    CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'labCurrentPosition
    '
    Me.labCurrentPosition.AutoSize = True
    Me.labCurrentPosition.ForeColor = System.Drawing.Color.Black
    Me.labCurrentPosition.Location = New System.Drawing.Point(70, 80)
    Me.labCurrentPosition.Name = "labCurrentPosition"
    Me.labCurrentPosition.Size = New System.Drawing.Size(43, 13)
    Me.labCurrentPosition.TabIndex = 112
    Me.labCurrentPosition.Text = "000000"
    Me.labCurrentPosition.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'labOutArea
    '
    Me.labOutArea.BackColor = System.Drawing.Color.LightGray
    Me.labOutArea.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.labOutArea.Location = New System.Drawing.Point(132, 80)
    Me.labOutArea.Name = "labOutArea"
    Me.labOutArea.Size = New System.Drawing.Size(39, 13)
    Me.labOutArea.TabIndex = 111
    '
    'labInArea
    '
    Me.labInArea.BackColor = System.Drawing.Color.LightGray
    Me.labInArea.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.labInArea.Location = New System.Drawing.Point(15, 79)
    Me.labInArea.Name = "labInArea"
    Me.labInArea.Size = New System.Drawing.Size(39, 13)
    Me.labInArea.TabIndex = 110
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic)
    Me.Label2.ForeColor = System.Drawing.Color.Black
    Me.Label2.Location = New System.Drawing.Point(9, 356)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(66, 13)
    Me.Label2.TabIndex = 108
    Me.Label2.Text = "Version : 1.0"
    '
    'Label7
    '
    Me.Label7.AutoSize = True
    Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic)
    Me.Label7.ForeColor = System.Drawing.Color.Black
    Me.Label7.Location = New System.Drawing.Point(9, 339)
    Me.Label7.Name = "Label7"
    Me.Label7.Size = New System.Drawing.Size(162, 13)
    Me.Label7.TabIndex = 105
    Me.Label7.Text = "Copyright 2009 by Robert Renletix"
    '
    'labTemp
    '
    Me.labTemp.AutoSize = True
    Me.labTemp.ForeColor = System.Drawing.Color.Black
    Me.labTemp.Location = New System.Drawing.Point(64, 194)
    Me.labTemp.Name = "labTemp"
    Me.labTemp.Size = New System.Drawing.Size(48, 13)
    Me.labTemp.TabIndex = 104
    Me.labTemp.Text = "00.00 °C"
    '
    'Label5
    '
    Me.Label5.AutoSize = True
    Me.Label5.ForeColor = System.Drawing.Color.Black
    Me.Label5.Location = New System.Drawing.Point(15, 194)
    Me.Label5.Name = "Label5"
    Me.Label5.Size = New System.Drawing.Size(43, 13)
    Me.Label5.TabIndex = 103
    Me.Label5.Text = "Temp. :"
    '
    'cbxTempCorr
    '
    Me.cbxTempCorr.AutoSize = True
    Me.cbxTempCorr.ForeColor = System.Drawing.Color.Black
    Me.cbxTempCorr.Location = New System.Drawing.Point(15, 174)
    Me.cbxTempCorr.Name = "cbxTempCorr"
    Me.cbxTempCorr.Size = New System.Drawing.Size(121, 17)
    Me.cbxTempCorr.TabIndex = 102
    Me.cbxTempCorr.Text = "Temp. Correctur ON"
    Me.cbxTempCorr.UseVisualStyleBackColor = True
    '
    'hsbTargetPosition
    '
    Me.hsbTargetPosition.LargeChange = 1
    Me.hsbTargetPosition.Location = New System.Drawing.Point(15, 104)
    Me.hsbTargetPosition.Maximum = 999999
    Me.hsbTargetPosition.Name = "hsbTargetPosition"
    Me.hsbTargetPosition.Size = New System.Drawing.Size(156, 17)
    Me.hsbTargetPosition.TabIndex = 100
    '
    'labTargetPosition
    '
    Me.labTargetPosition.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold)
    Me.labTargetPosition.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
    Me.labTargetPosition.Location = New System.Drawing.Point(111, 44)
    Me.labTargetPosition.Name = "labTargetPosition"
    Me.labTargetPosition.Size = New System.Drawing.Size(60, 16)
    Me.labTargetPosition.TabIndex = 99
    Me.labTargetPosition.Text = "000000"
    Me.labTargetPosition.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'Label4
    '
    Me.Label4.AutoSize = True
    Me.Label4.ForeColor = System.Drawing.Color.Black
    Me.Label4.Location = New System.Drawing.Point(12, 47)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(84, 13)
    Me.Label4.TabIndex = 98
    Me.Label4.Text = "Target Position :"
    '
    'labPosition
    '
    Me.labPosition.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold)
    Me.labPosition.ForeColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
    Me.labPosition.Location = New System.Drawing.Point(108, 28)
    Me.labPosition.Name = "labPosition"
    Me.labPosition.Size = New System.Drawing.Size(63, 16)
    Me.labPosition.TabIndex = 97
    Me.labPosition.Text = "000000"
    Me.labPosition.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.ForeColor = System.Drawing.Color.Black
    Me.Label1.Location = New System.Drawing.Point(12, 28)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(87, 13)
    Me.Label1.TabIndex = 96
    Me.Label1.Text = "Current Position :"
    '
    'PictureBox1
    '
    Me.PictureBox1.Cursor = System.Windows.Forms.Cursors.Hand
    Me.PictureBox1.Image = My.Resources.Resources.ASCOM
    Me.PictureBox1.Location = New System.Drawing.Point(15, 224)
    Me.PictureBox1.Name = "PictureBox1"
    Me.PictureBox1.Size = New System.Drawing.Size(48, 56)
    Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
    Me.PictureBox1.TabIndex = 107
    Me.PictureBox1.TabStop = False
    '
    'btnConnect
    '
    Me.btnConnect.Location = New System.Drawing.Point(15, 299)
    Me.btnConnect.Name = "btnConnect"
    Me.btnConnect.Size = New System.Drawing.Size(75, 23)
    Me.btnConnect.TabIndex = 114
    Me.btnConnect.Text = "Connect"
    Me.btnConnect.UseVisualStyleBackColor = True
    '
    'btnMoveTarget
    '
    Me.btnMoveTarget.Location = New System.Drawing.Point(15, 134)
    Me.btnMoveTarget.Name = "btnMoveTarget"
    Me.btnMoveTarget.Size = New System.Drawing.Size(156, 23)
    Me.btnMoveTarget.TabIndex = 116
    Me.btnMoveTarget.Text = "Slew to Target"
    Me.btnMoveTarget.UseVisualStyleBackColor = True
    '
    'btnZero
    '
    Me.btnZero.Location = New System.Drawing.Point(96, 224)
    Me.btnZero.Name = "btnZero"
    Me.btnZero.Size = New System.Drawing.Size(75, 23)
    Me.btnZero.TabIndex = 117
    Me.btnZero.Text = "Zero"
    Me.btnZero.UseVisualStyleBackColor = True
    '
    'btnSetup
    '
    Me.btnSetup.Location = New System.Drawing.Point(96, 257)
    Me.btnSetup.Name = "btnSetup"
    Me.btnSetup.Size = New System.Drawing.Size(75, 23)
    Me.btnSetup.TabIndex = 118
    Me.btnSetup.Text = "Setup"
    Me.btnSetup.UseVisualStyleBackColor = True
    '
    'frmFocuserHandBox
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(186, 381)
    Me.ControlBox = False
    Me.Controls.Add(Me.btnSetup)
    Me.Controls.Add(Me.btnZero)
    Me.Controls.Add(Me.btnMoveTarget)
    Me.Controls.Add(Me.btnConnect)
    Me.Controls.Add(Me.labCurrentPosition)
    Me.Controls.Add(Me.labOutArea)
    Me.Controls.Add(Me.labInArea)
    Me.Controls.Add(Me.Label2)
    Me.Controls.Add(Me.PictureBox1)
    Me.Controls.Add(Me.Label7)
    Me.Controls.Add(Me.labTemp)
    Me.Controls.Add(Me.Label5)
    Me.Controls.Add(Me.cbxTempCorr)
    Me.Controls.Add(Me.hsbTargetPosition)
    Me.Controls.Add(Me.labTargetPosition)
    Me.Controls.Add(Me.Label4)
    Me.Controls.Add(Me.labPosition)
    Me.Controls.Add(Me.Label1)
    Me.Cursor = System.Windows.Forms.Cursors.Arrow
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmFocuserHandBox"
    Me.Text = "Focuser: Absolute"
    Me.TopMost = True
    CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents labCurrentPosition As System.Windows.Forms.Label
  Friend WithEvents labOutArea As System.Windows.Forms.Label
  Friend WithEvents labInArea As System.Windows.Forms.Label
  Friend WithEvents Label2 As System.Windows.Forms.Label
  Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
  Friend WithEvents Label7 As System.Windows.Forms.Label
  Friend WithEvents labTemp As System.Windows.Forms.Label
  Friend WithEvents Label5 As System.Windows.Forms.Label
  Friend WithEvents cbxTempCorr As System.Windows.Forms.CheckBox
  Friend WithEvents hsbTargetPosition As System.Windows.Forms.HScrollBar
  Friend WithEvents labTargetPosition As System.Windows.Forms.Label
  Friend WithEvents Label4 As System.Windows.Forms.Label
  Friend WithEvents labPosition As System.Windows.Forms.Label
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents btnConnect As System.Windows.Forms.Button
  Friend WithEvents btnMoveTarget As System.Windows.Forms.Button
  Friend WithEvents btnZero As System.Windows.Forms.Button
  Friend WithEvents btnSetup As System.Windows.Forms.Button
End Class
