Partial Class ConsultaComprasForm
    Inherits System.Windows.Forms.Form

End Class
