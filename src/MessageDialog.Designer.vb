Partial Class MessageDialog
    Inherits System.Windows.Forms.Form

End Class
