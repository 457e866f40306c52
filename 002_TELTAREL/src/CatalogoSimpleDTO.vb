''' <summary>
''' Plain property bags that name the target table by a string plus one Id or a list of Ids; Campos
''' carries field values as string pairs.
''' </summary>
Class GuardarCatalogoSimpleRequestDTO
    Property Tabla As String
    Property Id As Integer
    Property Campos As Dictionary(Of String, String)
    Property Activo As Boolean
End Class

Class GuardarCatalogoSimpleResponseDTO
    Property Id As Integer
End Class

Class EliminarOBajaRequestDTO
    Property Tabla As String
    Property Id As Integer
    Property FiltroEmpresa As String
End Class

Class DesactivarLoteRequestDTO
    Property Tabla As String
    ''' <summary>
    ''' Ids is not initialized, so it is Nothing until a caller assigns a list.
    ''' </summary>
    Property Ids As List(Of Integer)
    Property FiltroEmpresa As String
End Class
