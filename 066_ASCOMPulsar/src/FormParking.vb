''' <summary>
''' Form that sets the shared m_bAbortSlew flag on abort and enables visual styles when loaded.
''' </summary>
Public Class FormParking

    Private Sub btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The flag is only raised here; nothing in this form resets it to False.
        m_bAbortSlew = True
    End Sub

    Private Sub FormParking_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Application.EnableVisualStyles()
    End Sub

End Class
