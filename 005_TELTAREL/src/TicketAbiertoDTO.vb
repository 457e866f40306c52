''' <summary>
''' Summarizes an open ticket: id, name, optional client, total, Estado and Guardado text, session
''' id and code, and user name. Renglones is a line count here, not a list of lines. Disponible is a
''' flag.
''' </summary>
Public Class TicketAbiertoDTO
    Public Property Id As Long
    Public Property Nombre As String = ""
    Public Property ClienteId As Integer?
    Public Property Total As Decimal
    Public Property Estado As String = ""
    Public Property CajaSesionId As Long
    Public Property CajaCodigo As String = ""
    Public Property UsuarioNombre As String = ""
    Public Property Renglones As Integer
    Public Property Guardado As String = ""
    Public Property Disponible As Boolean
End Class
