''' <summary>
''' Holds one dated entry with reason, replacement UUID, status and user text, each text defaulting
''' to an empty string rather than Nothing.
''' </summary>
Public Class MovimientoCancelacionDTO
    Public Property Fecha As DateTime
    Public Property Motivo As String = ""
    Public Property UuidSustitucion As String = ""
    Public Property Estatus As String = ""
    Public Property Usuario As String = ""
End Class

''' <summary>
''' Carries three text fields that also start as empty strings, not Nothing.
''' </summary>
Public Class LigadoCancelacionDTO
    Public Property Que As String = ""
    Public Property Folio As String = ""
    Public Property Efecto As String = ""
End Class
