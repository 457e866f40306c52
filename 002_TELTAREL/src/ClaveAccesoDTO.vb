''' <summary>
''' Clave de acceso para invocadores managed: el usuario ingresa esta clave en su aplicación
''' y NEXT la resuelve a un usuario autorizado (la clave identifica al operador).
''' </summary>
Class GenerarClaveRequestDTO
    Property UsuarioId As Integer
End Class

''' <summary>
''' Clave has no default, so it is Nothing until assigned. FechaGeneracion cannot be Nothing and
''' holds DateTime.MinValue if never set.
''' </summary>
Class ClaveVigenteDTO
    ''' <summary>Clave vigente con formato legible (mayúsculas y guiones); vacío si no hay clave vigente.</summary>
    Property Clave As String
    ''' <summary>Fecha en que se generó la clave vigente.</summary>
    Property FechaGeneracion As DateTime
End Class

''' <summary>
''' Clave has no default and is Nothing until assigned.
''' </summary>
Class ClaveGeneradaDTO
    ''' <summary>Clave vigente generada, lista para mostrarse al operador (se revela una sola vez).</summary>
    Property Clave As String
End Class
