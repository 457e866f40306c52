Friend Class GenerosResponseDTO
    Public Property Generos As List(Of String)
End Class

Friend Class ModulosResponseDTO
    Public Property Modulos As List(Of String)
End Class

Friend Class ProcesosResponseDTO
    Public Property Procesos As List(Of String)
End Class

Friend Class ValidarRfcProveedorRequestDTO
    Public Property Rfc As String
    ''' <summary>
    ''' Integer defaults to zero, so leaving IdExcluir unset sends zero rather than no value.
    ''' </summary>
    Public Property IdExcluir As Integer
    Public Property EmpresaId As Integer
End Class

''' <summary>Respuesta de guardar proveedor: marca duplicado y devuelve el Id del registro final.</summary>
Friend Class GuardarProveedorResponseDTO
    Public Property Id As Integer
    Public Property Duplicado As Boolean
    Public Property Codigo As String
    Public Property Mensaje As String
End Class

Friend Class GuardarLimitesInventarioRequestDTO
    Public Property ArticuloId As Integer
    ''' <summary>
    ''' Lineas is not initialized; it stays Nothing until a list is assigned, even an empty one.
    ''' </summary>
    Public Property Lineas As List(Of LineaLimiteInventarioInfo)
End Class

Friend Class GuardarUbicacionesRequestDTO
    Public Property ArticuloId As Integer
    Public Property Lineas As List(Of LineaUbicacionInfo)
End Class
