' Lo que cliente y servidor se mandan al validar el RFC y al guardar un proveedor.
Public Class ValidarRfcProveedorRequestDTO
    Public Property Rfc As String
    ''' <summary>
    ''' Integer defaults to zero, so leaving IdExcluir unset sends zero rather than no value.
    ''' </summary>
    Public Property IdExcluir As Integer
    Public Property EmpresaId As Integer
End Class

''' <summary>Respuesta de guardar proveedor: marca duplicado y devuelve el Id del registro final.</summary>
Public Class GuardarProveedorResponseDTO
    Public Property Id As Integer
    Public Property Duplicado As Boolean
    Public Property Codigo As String
    Public Property Mensaje As String
End Class
