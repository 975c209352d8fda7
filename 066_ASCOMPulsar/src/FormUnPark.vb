''' <summary>
''' Turns on visual styles for the application when this form loads.
''' </summary>
Public Class FormUnPark
    Private Sub FormUnPark_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Application.EnableVisualStyles()

    End Sub

End Class
