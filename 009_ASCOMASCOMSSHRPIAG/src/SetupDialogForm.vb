' The driver's setup dialog: the ASCOM logo, the driver version (Label2, written by the Camera) and the gain
' in percent (gain, handed to the camera by Camera.SetupDialog when the dialog closes).
Public Class SetupDialogForm
    Inherits Form

    Friend Label1 As New Label With {.Text = "Gain (%)", .Location = New Point(76, 58), .AutoSize = True}
    Friend Label2 As New Label With {.Location = New Point(76, 20), .AutoSize = True}
    Friend gain As New TrackBar With {.Minimum = 0, .Maximum = 100, .Value = 50, .TickFrequency = 10, .Location = New Point(76, 78), .Width = 200}
    Friend OK_Button As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(201, 130)}

    Public Sub New()
        Text = "Orion HR PIAG Camera Setup"
        ClientSize = New Size(290, 165)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        AcceptButton = OK_Button
        Controls.AddRange(New Control() {New PictureBox With {.Image = My.Resources.ASCOM, .Location = New Point(12, 12), .Size = New Size(48, 56)},
                                         Label1, Label2, gain, OK_Button})
    End Sub
End Class
