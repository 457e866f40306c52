Partial Class AboutForm
    Inherits System.Windows.Forms.Form

End Class
