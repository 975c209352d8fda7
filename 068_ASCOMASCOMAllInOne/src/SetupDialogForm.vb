' The setup dialog that the module's m_frmSetup holds. No driver of this camera library is in the part, so nothing
' shows it or reads it: a plain form.
Public Class SetupDialogForm
    Inherits Form
End Class
