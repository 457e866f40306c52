''' <summary>
''' Flat save payload; nullable SucursalId and ResponsableUsuarioId may be Nothing, meaning unset.
''' </summary>
Class GuardarAlmacenRequestDTO
    Property Id As Integer
    Property SucursalId As Integer?
    Property Codigo As String
    Property Nombre As String
    Property Tipo As String
    Property ResponsableUsuarioId As Integer?
    Property Activo As Boolean
End Class
