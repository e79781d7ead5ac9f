Partial Class FormRecovery
    Inherits System.Windows.Forms.Form

    Private lblMessage As Label
End Class
