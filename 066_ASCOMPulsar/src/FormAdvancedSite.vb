Option Strict On
Option Explicit On

''' <summary>
''' The site fields of the advanced form: whole degrees are picked from the lists, with the
''' hemisphere shown beside them, and the parts after the point take digits only.
''' </summary>
Partial Public Class FormAdvanced

    ' The controller's signs: latitude "+" is north, longitude "+" is west.
    Private Sub cmbLat1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        lblNS.Text = If(cmbLat1.Text.StartsWith("-"), "S", "N")
    End Sub

    Private Sub cmbLong1_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        lblEastWest.Text = If(cmbLong1.Text.StartsWith("-"), "E", "W")
    End Sub

    Private Sub txtLat2_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        e.Handled = Not (Char.IsDigit(e.KeyChar) Or Char.IsControl(e.KeyChar))
    End Sub

End Class
