Partial Class ConsultaGastosForm
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtMotivo As New System.Windows.Forms.TextBox()
End Class
