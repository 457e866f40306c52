' Carries one profile's code, description, start screen, administrator and active flags, together
' with its list of per-form permissions.
Imports System.Collections.Generic

Friend Class GuardarPerfilRequestDTO
    Public Property Id As Integer
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property PantallaInicio As String
    Public Property EsAdministrador As Boolean
    Public Property Activo As Boolean
    Public Property Permisos As List(Of PermisoFormularioInfo)
End Class
