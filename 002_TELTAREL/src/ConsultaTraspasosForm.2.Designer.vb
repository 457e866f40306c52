Partial Class ConsultaTraspasosForm
    Inherits Form

End Class
