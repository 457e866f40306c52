''' <summary>
''' Read by Guardar, where an empty Alcance leaves the saved scope unchanged.
''' </summary>
Public Class GuardarExistenciasGrupoConfigDTO
    Public Property Alcance As String
    Public Property Lugares As New List(Of LugarExistenciasDTO)()
End Class
