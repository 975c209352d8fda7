' The driver's setup dialog: the ASCOM logo, the driver version (Label2, written by the Camera), 12-bit mode
' (CheckBox1), the 640 x 480 binned mode (CheckBox2) and the gain (gain). Camera.InitRegFromSystem loads them from
' the Profile; OK writes them back there, where the Camera reads them on connecting and at each setup.
Public Class SetupDialogForm
    Inherits Form

    Friend Label1 As New Label With {.Text = "Gain", .Location = New Point(76, 104), .AutoSize = True}
    Friend Label2 As New Label With {.Location = New Point(76, 20), .AutoSize = True}
    Friend CheckBox1 As New CheckBox With {.Text = "12-bit mode", .Location = New Point(76, 50), .AutoSize = True}
    Friend CheckBox2 As New CheckBox With {.Text = "640 x 480 (2x2 binned)", .Location = New Point(76, 74), .AutoSize = True}
    Friend gain As New TrackBar With {.Minimum = 0, .Maximum = 100, .Value = 12, .TickFrequency = 10, .Location = New Point(76, 124), .Width = 200}
    Friend WithEvents OK_Button As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(201, 176)}

    Public Sub New()
        Text = "CMOS RALBEBEX Camera Setup"
        ClientSize = New Size(290, 211)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        AcceptButton = OK_Button
        BackgroundImage = My.Resources.background
        Controls.AddRange(New Control() {New PictureBox With {.Image = My.Resources.ASCOM, .Location = New Point(12, 12), .Size = New Size(48, 56)},
                                         Label1, Label2, CheckBox1, CheckBox2, gain, OK_Button})
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Dim P As New ASCOM.Helper.Profile With {.DeviceTypeV = "Camera"}
        P.WriteValue("ASCOM.ASCOM_RALBEBEX.Camera", "12BitMode", CheckBox1.Checked.ToString().ToLower(), "")
        P.WriteValue("ASCOM.ASCOM_RALBEBEX.Camera", "Bin2x2", CheckBox2.Checked.ToString().ToLower(), "")
        P.WriteValue("ASCOM.ASCOM_RALBEBEX.Camera", "Gain", gain.Value.ToString(), "")
    End Sub
End Class
