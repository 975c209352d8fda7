Imports ASCOM.DriverAccess

Public Class Form1

    ' This is a simple test client for the Meteo Watcher 6 Safety Monitor ASCOM driver or any other Safety Monitor driver
    Private driver As ASCOM.DriverAccess.SafetyMonitor

    Private Sub buttonChoose_Click(sender As Object, e As EventArgs) Handles buttonChoose.Click
        ' The current ID is passed so the chooser starts on it; the setting is saved on exit.
        My.Settings.DriverId = SafetyMonitor.Choose(My.Settings.DriverId)
        SetUIState()
    End Sub

    Private Sub buttonConnect_Click(sender As Object, e As EventArgs) Handles buttonConnect.Click
        If IsConnected Then
            driver.Connected = False
        Else
            driver = New ASCOM.DriverAccess.SafetyMonitor(My.Settings.DriverId)
            driver.Connected = True
        End If
        SetUIState()
    End Sub

    ' Disconnects the driver when the form closes while it is still connected
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Test whether the driver is connected and, if it is, disconnect it
        If (IsConnected) Then driver.Connected = False

    End Sub

    Private Sub SetUIState()
        ' With no driver chosen (empty setting), Connect stays disabled.
        buttonConnect.Enabled = Not String.IsNullOrEmpty(My.Settings.DriverId)
        ' The chooser stays disabled while connected, so the saved driver ID cannot change
        ' under an open connection.
        buttonChoose.Enabled = Not IsConnected
        buttonConnect.Text = IIf(IsConnected, "Disconnect", "Connect")
    End Sub

    Private ReadOnly Property IsConnected As Boolean
        Get
            If driver Is Nothing Then Return False
            Return driver.Connected
        End Get
    End Property

    Private Sub Estado_Click(sender As Object, e As EventArgs) Handles Estado.Click
        'check whether the driver is connected and reports safe conditions

        bxEstado.Clear()

        ' Order matters: Nothing means no connection was ever made ("Unknown"), and IsSafe is
        ' read only once Connected is true.
        If driver Is Nothing Then
            bxEstado.Text = "Unknown"
        ElseIf Not driver.Connected Then
            bxEstado.Text = "Not Connected"
        ElseIf driver.IsSafe Then
            bxEstado.Text = "Safe"
        Else
            bxEstado.Text = "Not safe"
        End If
    End Sub

End Class
