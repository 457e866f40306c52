Partial Class ReporteVentasClienteForm
    Inherits Form

    Private ReadOnly lblConteo As New Label() With {.Font = New Drawing.Font("Segoe UI", 10, FontStyle.Bold), .AutoSize = False}

End Class
