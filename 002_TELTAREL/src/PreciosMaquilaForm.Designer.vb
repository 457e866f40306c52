Partial Class PreciosMaquilaForm
    Inherits Form

End Class
