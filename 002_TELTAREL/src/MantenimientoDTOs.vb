''' <summary>DTO para el conteo de usuarios ocultos (Administrador/Sistema).</summary>
Friend Class UsuariosOcultosDTO
    Public Property Total As Integer
End Class

''' <summary>DTO para el estado de la base de datos (esquema esperado).</summary>
Friend Class EstadoBdResponseDTO
    ''' <summary>
    ''' Reporte and HayFaltantes are separate fields; nothing here ties the flag to the report
    ''' text.
    ''' </summary>
    Public Property Reporte As String
    Public Property HayFaltantes As Boolean
End Class

''' <summary>DTO para actualizar estructura de BD.</summary>
Friend Class ActualizarEstructuraResponseDTO
    ''' <summary>
    ''' Both lists stay Nothing if the payload omits them, so check before iterating.
    ''' </summary>
    Public Property Aplicados As List(Of String)
    Public Property Omitidos As List(Of String)
End Class

''' <summary>Petición para crear una base de datos vacía.</summary>
Friend Class CrearBdRequestDTO
    Public Property NombreBD As String
End Class

''' <summary>Petición para inicialización del sistema.</summary>
Friend Class InicializarSistemaRequestDTO
    Public Property ClaveMaestra As String
End Class

''' <summary>DTO para respuesta de crear catálogo contable con posible advertencia.</summary>
Friend Class CatalogoContableResponseDTO
    Public Property Advertencia As String
End Class

''' <summary>Resultado de la restauración completa de BD (ejecutados/errores).</summary>
Friend Class RestaurarBdResponseDTO
    ''' <summary>
    ''' A nonzero Errores can come with a nonzero Ejecutados; the two counts are independent.
    ''' </summary>
    Public Property Ejecutados As Integer
    Public Property Errores As Integer
End Class

''' <summary>Petición para aplicar la migración por versión de compatibilidad.</summary>
Friend Class AplicarMigracionRequestDTO
    Public Property Version As String
End Class

''' <summary>Respuesta del estado de compatibilidad de la BD (pendientes y versión).</summary>
Friend Class CompatibilidadBdResponseDTO
    ''' <summary>
    ''' Zero when the field is absent, which looks the same as nothing pending.
    ''' </summary>
    Public Property Pendientes As Integer
    Public Property VersionBD As String
    Public Property Mensaje As String
End Class

''' <summary>Petición para limpiar residuos de inventario menores a un umbral.</summary>
Friend Class LimpiarResiduosInventarioRequestDTO
    ''' <summary>
    ''' Decimal keeps small fractional thresholds such as 0.001 exact, unlike Double.
    ''' </summary>
    Public Property Umbral As Decimal
End Class

''' <summary>Resultado de limpiar residuos (ajustados/omitidos).</summary>
Friend Class LimpiarResiduosInventarioResponseDTO
    Public Property Ajustados As Integer
    Public Property Omitidos As Integer
End Class

''' <summary>Resultado del preview completo de PgAdmin (origen vs destino).</summary>
Friend Class PreviewCompletoPgAdminResponseDTO
    Public Property Origen As DataTableJsonDTO
    Public Property Destino As DataTableJsonDTO
End Class

''' <summary>Petición para ejecutar una rutina PgAdmin.</summary>
Friend Class EjecutarRutinaPgAdminRequestDTO
    Public Property Codigo As String
    ''' <summary>
    ''' As in the other requests here, an unset EmpresaId is sent as zero.
    ''' </summary>
    Public Property EmpresaId As Integer
End Class

''' <summary>Petición para aplicar un SQL de importación de datos.</summary>
Friend Class AplicarSqlImportacionRequestDTO
    Public Property SqlTexto As String
    Public Property ProcesoLog As String
    Public Property Codigo As String
    Public Property EmpresaId As Integer
End Class

''' <summary>Petición para fusionar almacenes duplicados.</summary>
Friend Class AplicarAlmacenesMergeRequestDTO
    Public Property AlmacenExistenteId As Integer
    Public Property SucursalId As Integer
    ''' <summary>
    ''' Filas starts as Nothing and must be assigned before serializing.
    ''' </summary>
    Public Property Filas As List(Of LineaAlmacenMergeDTO)
    Public Property CodigoPrincipal As String
    Public Property EmpresaId As Integer
End Class

Friend Class LineaAlmacenMergeDTO
    Public Property Codigo As String
    Public Property Nombre As String
End Class

''' <summary>Petición para fusionar lista de precio huérfana con la oficial.</summary>
Friend Class FusionarListaPrecioRequestDTO
    Public Property IdHuerfana As Integer
    Public Property IdOficial As Integer
    Public Property EmpresaId As Integer
End Class

''' <summary>Respuesta con solo la clave de régimen.</summary>
Friend Class ClaveRegimenResponseDTO
    Public Property Clave As String
End Class
