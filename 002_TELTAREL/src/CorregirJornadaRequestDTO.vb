''' <summary>
''' Entrada and Salida are nullable, so either can stay Nothing; Estado and Motivo are free text.
''' </summary>
Class CorregirJornadaRequestDTO
    Public Property Entrada As Date?
    Public Property Salida As Date?
    Public Property Estado As String
    Public Property Motivo As String

End Class
