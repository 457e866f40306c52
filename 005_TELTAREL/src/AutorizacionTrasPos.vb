' Declares plain data carriers for a forwarded request, the fichas attached to it, and the
' response sent back. The classes hold values only, with no logic of their own.
Imports Npgsql
Imports NpgsqlTypes

Public Class PeticionReenviadaDTO
    ''' <summary>
    ''' Defaults to POST when no method is set.
    ''' </summary>
    Public Property Metodo As String = "POST"
    Public Property Ruta As String = ""
    Public Property ContentType As String = ""
    Public Property Cuerpo As String = ""
    Public Property UsuarioId As Integer
    Public Property Login As String = ""
    Public Property Intento As String = ""
    Public Property Formulario As String = ""
    Public Property Origen As String = ""
    ''' <summary>
    ''' Starts as an empty list, so entries can be added without a null check.
    ''' </summary>
    Public Property Fichas As New List(Of FichaReenviadaDTO)
End Class

Public Class FichaReenviadaDTO
    Public Property Ficha As String = ""
    Public Property Via As String = ""
    Public Property Operacion As String = ""
    ''' <summary>
    ''' Unlike the other strings here, Entidad and EntidadId have no default and stay Nothing until
    ''' assigned.
    ''' </summary>
    Public Property Entidad As String
    Public Property EntidadId As String
    Public Property FechaEmision As Date
    Public Property LoginAutorizo As String = ""
End Class

Public Class RespuestaReenviadaDTO
    Public Property Status As Integer
    Public Property ContentType As String = ""
    Public Property Cuerpo As String = ""
End Class
