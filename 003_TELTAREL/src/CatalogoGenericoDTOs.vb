Namespace TELTAREL
''' <summary>Solicitud de guardado generico de cualquier catalogo simple.</summary>
Public Class GuardarCatalogoSimpleRequestDTO
    ''' <summary>
    ''' Must be one of the generic simple tables that has a write permission, otherwise the save is
    ''' refused.
    ''' </summary>
    Public Property Tabla As String
    Public Property Id As Integer                                ' 0 = alta
    Public Property Campos As Dictionary(Of String, String)      ' columnas extra, si las hay
    Public Property Activo As Boolean
End Class

''' <summary>Respuesta del guardado generico (devuelve el Id).</summary>
Public Class GuardarCatalogoSimpleResponseDTO
    Public Property Id As Integer
End Class

End Namespace
