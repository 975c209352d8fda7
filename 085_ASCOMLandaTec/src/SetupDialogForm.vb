' The setup dialog of the earlier version of this driver (071), on this driver's Profile entry.
Friend Class SetupDialogForm
    Inherits ASCOM.QuavaRen.SetupDialogForm

    Public Sub New()
        MyBase.New("ASCOM.LandaTec.Focuser")
    End Sub
End Class
