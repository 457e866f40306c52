''' <summary>
''' Data carriers for rescheduling: one history entry of a promised-date change, where either date
''' may be null, and one reschedule request with document, optional date and note.
''' </summary>
Public Class CronogramaMovimientoDTO
    Public Property Id As Long
    Public Property FechaAnterior As Date?
    Public Property FechaNueva As Date?
    Public Property Usuario As String = ""
    Public Property Nota As String = ""
    Public Property Cuando As Date
End Class

Public Class ReprogramarRequestDTO
    Public Property DocumentoId As Long
    Public Property Fecha As Date?
    Public Property Nota As String = ""
End Class
