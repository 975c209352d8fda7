' The driver's setup dialog: the trace flag (Telescope.traceState, stored by Telescope.WriteProfile on OK) and the
' guiding settings that PulseGuide reads from the Profile on each pulse: reversed RA and DEC (RARev, DECRev, 1 or
' 0) and the RA and DEC aggressiveness, a factor on the pulse time stored in tenths (RAAgg, DECAgg; "10" is 1.0).
' OK stores them; Cancel leaves them as they were.
Public Class SetupDialogForm
    Inherits Form

    Friend Trace As New CheckBox With {.Text = "Trace on", .Location = New Point(12, 12), .AutoSize = True}
    Friend RARev As New CheckBox With {.Text = "Reverse RA", .Location = New Point(12, 40), .AutoSize = True}
    Friend DECRev As New CheckBox With {.Text = "Reverse DEC", .Location = New Point(130, 40), .AutoSize = True}
    Friend RAAgg As New NumericUpDown With {.Minimum = 0, .Maximum = 5, .DecimalPlaces = 1, .Increment = 0.1D, .Location = New Point(130, 70), .Width = 60}
    Friend DECAgg As New NumericUpDown With {.Minimum = 0, .Maximum = 5, .DecimalPlaces = 1, .Increment = 0.1D, .Location = New Point(130, 100), .Width = 60}
    Friend OK_Button As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(40, 140)}
    Friend Cancel_Button As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(122, 140)}

    Public Sub New()
        Text = "USBGuider Setup"
        ClientSize = New Size(240, 176)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        AcceptButton = OK_Button
        CancelButton = Cancel_Button
        Controls.AddRange(New Control() {Trace, RARev, DECRev,
                                         New Label With {.Text = "RA aggressiveness", .Location = New Point(12, 72), .AutoSize = True}, RAAgg,
                                         New Label With {.Text = "DEC aggressiveness", .Location = New Point(12, 102), .AutoSize = True}, DECAgg,
                                         OK_Button, Cancel_Button})
        Trace.Checked = Telescope.traceState
        Using p As New ASCOM.Utilities.Profile With {.DeviceType = "Telescope"}
            RARev.Checked = p.GetValue(Telescope.driverID, "RARev") = "1"
            DECRev.Checked = p.GetValue(Telescope.driverID, "DECRev") = "1"
            RAAgg.Value = CDec(Val(p.GetValue(Telescope.driverID, "RAAgg")) / 10)
            DECAgg.Value = CDec(Val(p.GetValue(Telescope.driverID, "DECAgg")) / 10)
        End Using
        AddHandler OK_Button.Click, AddressOf Store
    End Sub

    Private Sub Store(ByVal sender As Object, ByVal e As EventArgs)
        Telescope.traceState = Trace.Checked
        Using p As New ASCOM.Utilities.Profile With {.DeviceType = "Telescope"}
            p.WriteValue(Telescope.driverID, "RARev", If(RARev.Checked, "1", "0"))
            p.WriteValue(Telescope.driverID, "DECRev", If(DECRev.Checked, "1", "0"))
            p.WriteValue(Telescope.driverID, "RAAgg", CStr(CInt(RAAgg.Value * 10)))
            p.WriteValue(Telescope.driverID, "DECAgg", CStr(CInt(DECAgg.Value * 10)))
        End Using
    End Sub
End Class
