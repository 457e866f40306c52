' Pairs a user id with the list of form permissions to save.
Imports System.Collections.Generic

Friend Class GuardarPermisosUsuarioRequestDTO
    Public Property UsuarioId As Integer
    Public Property Permisos As List(Of PermisoFormularioInfo)
End Class
