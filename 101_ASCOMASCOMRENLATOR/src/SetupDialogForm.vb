' The driver's setup dialog: the ASCOM logo and the camera's picture, the driver version (Label2, written by the
' Camera), the gain (gain) and the mirror and line-removal options (HFlip, VFlip, LineRemoval), all read by
' Camera.StartExposure at each exposure.
Public Class SetupDialogForm
    Inherits Form

    Friend Label1 As New Label With {.Text = "Gain", .Location = New Point(76, 124), .AutoSize = True}
    Friend Label2 As New Label With {.Location = New Point(76, 20), .AutoSize = True}
    Friend HFlip As New CheckBox With {.Text = "Mirror horizontally", .Location = New Point(76, 50), .AutoSize = True}
    Friend VFlip As New CheckBox With {.Text = "Mirror vertically", .Location = New Point(76, 74), .AutoSize = True}
    Friend LineRemoval As New CheckBox With {.Text = "Line removal", .Location = New Point(76, 98), .AutoSize = True}
    Friend gain As New TrackBar With {.Minimum = 0, .Maximum = 100, .Value = 50, .TickFrequency = 10, .Location = New Point(76, 144), .Width = 200}
    Friend OK_Button As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(201, 196)}

    Public Sub New()
        Text = "CMOS RENLATOR Camera Setup"
        ClientSize = New Size(290, 231)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        AcceptButton = OK_Button
        Controls.AddRange(New Control() {New PictureBox With {.Image = My.Resources.ASCOM, .Location = New Point(12, 12), .Size = New Size(48, 56)},
                                         New PictureBox With {.Image = My.Resources.norretia, .Location = New Point(12, 74), .Size = New Size(48, 56)},
                                         Label1, Label2, HFlip, VFlip, LineRemoval, gain, OK_Button})
    End Sub
End Class
