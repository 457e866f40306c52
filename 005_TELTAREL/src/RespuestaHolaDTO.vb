''' <summary>
''' Holds a success flag, a message, site, company and branch names, a central version, an
''' EmpresaId, a list of integer Sucursales, and IntervaloSegundos, which defaults to 120.
''' </summary>
Public Class RespuestaHolaDTO
    Public Property Ok As Boolean
    Public Property Mensaje As String = ""
    Public Property SitioNombre As String = ""
    Public Property IntervaloSegundos As Integer = 120
    Public Property VersionCentral As String = ""
    Public Property EmpresaId As Integer
    Public Property EmpresaNombre As String = ""
    Public Property Sucursales As New List(Of Integer)
    Public Property SucursalNombre As String = ""
End Class
