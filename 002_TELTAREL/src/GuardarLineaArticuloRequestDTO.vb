''' <summary>
''' Flat save payload with two nullable tax Ids, a per-article tax flag, free-text Ambitos and an
''' Integer Orden.
''' </summary>
Class GuardarLineaArticuloRequestDTO
    Property Id As Integer
    Property Codigo As String
    Property Descripcion As String
    Property Activo As Boolean
    Property ImpuestoId As Integer?
    Property Impuesto2Id As Integer?
    Property ImpuestosPorArticulo As Boolean
    Property Ambitos As String
    Property Orden As Integer
End Class
