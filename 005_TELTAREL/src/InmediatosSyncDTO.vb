''' <summary>Un grupo de replicación lógica visto desde la configuración por sitio.</summary>
Public Class GrupoSyncDTO
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    Public Property Descripcion As String = ""
    Public Property Tablas As List(Of String) = New List(Of String)
    Public Property InmediatoDeFabrica As Boolean   ' valor de fábrica
    ''' <summary>
    ''' This can differ from InmediatoDeFabrica when the configuration overrides the factory value;
    ''' comparing the two shows which groups were changed.
    ''' </summary>
    Public Property Inmediato As Boolean            ' valor efectivo
End Class

''' <summary>
''' Qué se sincroniza de inmediato y qué se difiere. Vista de configuración que muestra el
''' Centro de replicación.
''' </summary>
Public Class InmediatosSyncDTO
    Public Property EsCentral As Boolean
    Public Property EsSatelite As Boolean
    Public Property Editable As Boolean             ' si se puede cambiar aquí la lista
    Public Property Motivo As String = ""           ' por qué sí o por qué no
    ''' <summary>
    ''' The value is in seconds and stays at 120 unless it is assigned.
    ''' </summary>
    Public Property IntervaloSegundos As Integer = 120
    Public Property Sitios As Integer
    Public Property Grupos As List(Of GrupoSyncDTO) = New List(Of GrupoSyncDTO)
End Class
