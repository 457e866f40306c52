''' <summary>
''' Plain data holders: a labeled decimal value, and a text with a level and link.
''' </summary>
Public Class PuntoSerieDTO
    Public Property Etiqueta As String = ""
    Public Property Valor As Decimal
End Class

Public Class PendienteTableroDTO
    Public Property Texto As String = ""
    Public Property Nivel As String = "warn"
    Public Property Href As String = ""
End Class
