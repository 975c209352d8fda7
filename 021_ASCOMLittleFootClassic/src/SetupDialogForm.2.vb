Partial Public Class SetupDialogForm
    Inherits System.Windows.Forms.Form

End Class
