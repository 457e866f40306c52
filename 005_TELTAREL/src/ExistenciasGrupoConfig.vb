Public Class LugarExistenciasDTO
    Public Property Empresa As String = ""
    Public Property Sucursal As String = ""
    Public Property Tipo As String = ""
    Public Property Visible As Boolean = True
    ''' <summary>Lugar que la pantalla no muestra. Al guardar sin cambios se leera declarado y se
    ''' conservara; solo el interruptor "mostrar estos" lo quitara para reconsiderarlo.</summary>
    Public Property Declarado As Boolean = False
End Class

Public Class ExistenciasGrupoConfigDTO
    ''' <summary>
    ''' Lugares starts as an empty list, never Nothing, and Aviso starts as an empty string.
    ''' </summary>
    Public Property Alcance As String = "AMBOS"
    Public Property Lugares As New List(Of LugarExistenciasDTO)
    Public Property Aviso As String = ""
End Class
