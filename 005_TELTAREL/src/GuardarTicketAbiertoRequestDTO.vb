''' <summary>
''' Holds a save request: a nullable Id, session and user ids, a name, optional client and pump ids,
''' a total, a sent flag, and a line list that starts empty rather than Nothing.
''' </summary>
Public Class GuardarTicketAbiertoRequestDTO
    Public Property Id As Long?
    Public Property CajaSesionId As Long
    Public Property UsuarioId As Integer
    Public Property Nombre As String = ""
    Public Property ClienteId As Integer?
    Public Property Total As Decimal
    Public Property SurtidorId As Integer?
    Public Property Enviado As Boolean
    Public Property Renglones As New List(Of TicketRenglonDTO)
End Class
