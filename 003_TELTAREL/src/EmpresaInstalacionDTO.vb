' Plain data carriers for installation companies and for initialization, local identity and push
' confirmation requests; most string and collection properties start as empty values, so a freshly
' built instance holds no null there.
Namespace TELTAREL
Public Class EmpresaInstalacionDTO
    Public Property Esquema As String
    Public Property Codigo As String
    Public Property Nombre As String
End Class

Public Class AplicarInicializacionRequestDTO
    Public Property Contenido As String = ""
    Public Property Reemplazar As Boolean
End Class

Public Class IdentidadLocalRequestDTO
    Public Property EmpresaId As Integer
    Public Property Sucursales As New List(Of Integer)
End Class

Public Class ConfirmarPushRequestDTO
    Public Property Codigo As String = ""
    Public Property Token As String = ""
    Public Property Ids As New List(Of Long)
    Public Property Errores As New Dictionary(Of Long, String)
End Class
End Namespace
