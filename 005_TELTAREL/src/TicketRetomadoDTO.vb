''' <summary>
''' Holds a resumed ticket: id, name, optional client id, and client name, credit limit and
''' sale-block flag. It also has a ListaPrecioId that defaults to 1, TicketRenglonVigenteDTO lines,
''' a PreciosCambiados count and Avisos strings. Both lists start empty rather than Nothing.
''' </summary>
Public Class TicketRetomadoDTO
    Public Property Id As Long
    Public Property Nombre As String = ""
    Public Property ClienteId As Integer?
    Public Property ClienteNombre As String = ""
    Public Property ClienteLimiteCredito As Decimal
    Public Property ClienteBloquearVenta As Boolean
    Public Property ListaPrecioId As Integer = 1
    Public Property Renglones As New List(Of TicketRenglonVigenteDTO)
    Public Property PreciosCambiados As Integer
    Public Property Avisos As New List(Of String)
End Class
