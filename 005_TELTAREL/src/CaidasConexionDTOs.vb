' Lo que una terminal reporta de sus caidas de conexion y lo que el servidor devuelve de ellas.

Public Class CaidaConexionDTO
    ''' <summary>
    ''' The string fields start as "", so a new instance never begins with Nothing in them.
    ''' </summary>
    Public Property Version As String = ""
    Public Property Equipo As String = ""
    Public Property Desde As DateTime
    Public Property Segundos As Integer
End Class

Public Class CaidaConexionRenglonDTO
    Public Property Fecha As DateTime
    Public Property Equipo As String = ""
    Public Property Version As String = ""
    Public Property Desde As DateTime
    Public Property Segundos As Integer
End Class

Public Class CaidaConexionEquipoDTO
    Public Property Equipo As String = ""
    Public Property Veces As Integer
    Public Property SegundosTotal As Integer
    Public Property SegundosMayor As Integer
    Public Property Ultima As DateTime
End Class

''' <summary>
''' Both lists start empty instead of Nothing, so a response with no outages still carries empty
''' collections.
''' </summary>
Public Class CaidasConexionRespuestaDTO
    Public Property Dias As Integer
    Public Property Equipos As New List(Of CaidaConexionEquipoDTO)()
    Public Property Caidas As New List(Of CaidaConexionRenglonDTO)()
End Class
