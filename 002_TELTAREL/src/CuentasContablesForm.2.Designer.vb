Partial Class CuentasContablesForm
    Inherits System.Windows.Forms.Form

End Class
