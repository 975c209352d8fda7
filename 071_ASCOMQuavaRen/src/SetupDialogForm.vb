' The driver's setup dialog: the settings that Focuser reads from its Profile entry (this driver's, consts.ID,
' unless another driver ID is given): the motor speed (FSpeed, sent with each move), reversed directions
' (RevDirs), the step mode (StepMode 0 halves the count sent) and the step size in microns (StepSize).
' OK stores them; Cancel leaves them as they were.
Public Class SetupDialogForm
    Inherits Form

    Private ReadOnly driverId As String
    Friend Speed As New NumericUpDown With {.Minimum = 0, .Maximum = 255, .Location = New Point(160, 12), .Width = 80}
    Friend Reverse As New CheckBox With {.Text = "Reverse directions", .Location = New Point(76, 44), .AutoSize = True}
    Friend StepMode As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(160, 72), .Width = 80}
    Friend StepSize As New NumericUpDown With {.Minimum = 0, .Maximum = 1000, .DecimalPlaces = 2, .Location = New Point(160, 104), .Width = 80}
    Friend OK_Button As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(84, 144)}
    Friend Cancel_Button As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(166, 144)}

    Public Sub New(Optional ByVal driverId As String = ID)
        Me.driverId = driverId
        Text = DESC & " Setup"
        ClientSize = New Size(256, 180)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        AcceptButton = OK_Button
        CancelButton = Cancel_Button
        StepMode.Items.AddRange(New Object() {"0", "1"})
        Controls.AddRange(New Control() {New PictureBox With {.Image = My.Resources.ASCOM, .Location = New Point(12, 12), .Size = New Size(48, 56)},
                                         New Label With {.Text = "Speed", .Location = New Point(76, 14), .AutoSize = True}, Speed, Reverse,
                                         New Label With {.Text = "Step mode", .Location = New Point(76, 75), .AutoSize = True}, StepMode,
                                         New Label With {.Text = "Step size (µm)", .Location = New Point(76, 106), .AutoSize = True}, StepSize,
                                         OK_Button, Cancel_Button})
        Dim p As New Helper.Profile With {.DeviceTypeV = "Focuser"}
        Speed.Value = CDec(Val(p.GetValue(driverId, "FSpeed")))
        Reverse.Checked = p.GetValue(driverId, "RevDirs") = "1"
        StepMode.SelectedItem = If(p.GetValue(driverId, "StepMode") = "0", "0", "1")
        StepSize.Value = CDec(Val(p.GetValue(driverId, "StepSize")))
        AddHandler OK_Button.Click, AddressOf Store
    End Sub

    Private Sub Store(ByVal sender As Object, ByVal e As EventArgs)
        Dim p As New Helper.Profile With {.DeviceTypeV = "Focuser"}
        p.WriteValue(driverId, "FSpeed", CStr(Speed.Value))
        p.WriteValue(driverId, "RevDirs", If(Reverse.Checked, "1", "0"))
        p.WriteValue(driverId, "StepMode", CStr(StepMode.SelectedItem))
        p.WriteValue(driverId, "StepSize", CStr(StepSize.Value))
    End Sub
End Class
