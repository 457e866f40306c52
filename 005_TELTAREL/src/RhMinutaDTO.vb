''' <summary>
''' Holds one minute record for an employee. Tipo starts as "REUNION", and Hora and CompromisoFecha
''' are nullable so a missing time or commitment date stays empty rather than defaulting.
''' </summary>
Public Class RhMinutaDTO
    Public Property Id As Integer
    Public Property EmpleadoId As Integer
    Public Property Tipo As String = "REUNION"
    Public Property Fecha As Date
    Public Property Hora As TimeSpan?
    Public Property Lugar As String
    Public Property Asunto As String
    Public Property Asistentes As String
    Public Property Antecedentes As String
    Public Property Desarrollo As String
    Public Property Acuerdos As String
    Public Property CompromisoFecha As Date?
    Public Property Firmada As Boolean
End Class
