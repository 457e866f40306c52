''' <summary>
''' Data carriers: three responses each wrap one string list, and two save requests pair an article
''' id with lines.
''' </summary>
Friend Class GenerosResponseDTO
    Public Property Generos As List(Of String)
End Class

Friend Class ModulosResponseDTO
    Public Property Modulos As List(Of String)
End Class

Friend Class ProcesosResponseDTO
    Public Property Procesos As List(Of String)
End Class

Friend Class GuardarLimitesInventarioRequestDTO
    Public Property ArticuloId As Integer
    ''' <summary>
    ''' No list is created here, so Lineas stays Nothing until a caller sets it.
    ''' </summary>
    Public Property Lineas As List(Of LineaLimiteInventarioInfo)
End Class

Friend Class GuardarUbicacionesRequestDTO
    Public Property ArticuloId As Integer
    Public Property Lineas As List(Of LineaUbicacionInfo)
End Class
