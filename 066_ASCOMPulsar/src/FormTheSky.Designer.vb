<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormTheSky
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
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.chkParkRequest = New System.Windows.Forms.CheckBox()
        Me.chkUnParkRequest = New System.Windows.Forms.CheckBox()
        Me.chkTracking = New System.Windows.Forms.CheckBox()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblParkRequest = New System.Windows.Forms.Label()
        Me.lblTrackingStatus = New System.Windows.Forms.Label()
        Me.lblSlewingStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 2000
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(13, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(302, 32)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "This facility will look for information stored in the Windows Registry and act on " & _
            "it accordingly"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(13, 54)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(52, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Look for :"
        '
        'chkParkRequest
        '
        Me.chkParkRequest.AutoSize = True
        Me.chkParkRequest.Checked = True
        Me.chkParkRequest.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkParkRequest.ForeColor = System.Drawing.Color.White
        Me.chkParkRequest.Location = New System.Drawing.Point(15, 77)
        Me.chkParkRequest.Name = "chkParkRequest"
        Me.chkParkRequest.Size = New System.Drawing.Size(105, 17)
        Me.chkParkRequest.TabIndex = 2
        Me.chkParkRequest.Text = "Parking Request"
        Me.chkParkRequest.UseVisualStyleBackColor = True
        '
        'chkUnParkRequest
        '
        Me.chkUnParkRequest.AutoSize = True
        Me.chkUnParkRequest.Checked = True
        Me.chkUnParkRequest.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkUnParkRequest.ForeColor = System.Drawing.Color.White
        Me.chkUnParkRequest.Location = New System.Drawing.Point(15, 100)
        Me.chkUnParkRequest.Name = "chkUnParkRequest"
        Me.chkUnParkRequest.Size = New System.Drawing.Size(105, 17)
        Me.chkUnParkRequest.TabIndex = 3
        Me.chkUnParkRequest.Text = "UnPark Request"
        Me.chkUnParkRequest.UseVisualStyleBackColor = True
        '
        'chkTracking
        '
        Me.chkTracking.AutoSize = True
        Me.chkTracking.Checked = True
        Me.chkTracking.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTracking.ForeColor = System.Drawing.Color.White
        Me.chkTracking.Location = New System.Drawing.Point(15, 123)
        Me.chkTracking.Name = "chkTracking"
        Me.chkTracking.Size = New System.Drawing.Size(68, 17)
        Me.chkTracking.TabIndex = 4
        Me.chkTracking.Text = "Tracking"
        Me.chkTracking.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.ForeColor = System.Drawing.Color.White
        Me.lblStatus.Location = New System.Drawing.Point(13, 191)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(179, 13)
        Me.lblStatus.TabIndex = 5
        Me.lblStatus.Text = "Status : Reader awaiting instructions"
        '
        'lblParkRequest
        '
        Me.lblParkRequest.AutoSize = True
        Me.lblParkRequest.ForeColor = System.Drawing.Color.White
        Me.lblParkRequest.Location = New System.Drawing.Point(138, 77)
        Me.lblParkRequest.Name = "lblParkRequest"
        Me.lblParkRequest.Size = New System.Drawing.Size(149, 13)
        Me.lblParkRequest.TabIndex = 6
        Me.lblParkRequest.Text = "Status : No Park Requested .."
        '
        'lblTrackingStatus
        '
        Me.lblTrackingStatus.AutoSize = True
        Me.lblTrackingStatus.ForeColor = System.Drawing.Color.White
        Me.lblTrackingStatus.Location = New System.Drawing.Point(138, 123)
        Me.lblTrackingStatus.Name = "lblTrackingStatus"
        Me.lblTrackingStatus.Size = New System.Drawing.Size(43, 13)
        Me.lblTrackingStatus.TabIndex = 7
        Me.lblTrackingStatus.Text = "Status :"
        '
        'lblSlewingStatus
        '
        Me.lblSlewingStatus.AutoSize = True
        Me.lblSlewingStatus.ForeColor = System.Drawing.Color.White
        Me.lblSlewingStatus.Location = New System.Drawing.Point(13, 154)
        Me.lblSlewingStatus.Name = "lblSlewingStatus"
        Me.lblSlewingStatus.Size = New System.Drawing.Size(83, 13)
        Me.lblSlewingStatus.TabIndex = 8
        Me.lblSlewingStatus.Text = "Slewing Status :"
        '
        'FormTheSky
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(396, 222)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblSlewingStatus)
        Me.Controls.Add(Me.lblTrackingStatus)
        Me.Controls.Add(Me.lblParkRequest)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.chkTracking)
        Me.Controls.Add(Me.chkUnParkRequest)
        Me.Controls.Add(Me.chkParkRequest)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormTheSky"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TheSky Manager"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkParkRequest As System.Windows.Forms.CheckBox
    Friend WithEvents chkUnParkRequest As System.Windows.Forms.CheckBox
    Friend WithEvents chkTracking As System.Windows.Forms.CheckBox
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblParkRequest As System.Windows.Forms.Label
    Friend WithEvents lblTrackingStatus As System.Windows.Forms.Label
    Friend WithEvents lblSlewingStatus As System.Windows.Forms.Label

End Class
