' Plain data carriers for capture and import operations, made only of auto-implemented properties
' with no behaviour, so any checks happen where they are consumed. Every request class here
' carries an EmpresaId, and the preview response pairs an Origen and a Destino table of the same
' type.
Namespace TELTAREL

    Public Class PreviewCompletoPgAdminResponseDTO
        Public Property Origen As DataTableJsonDTO
        Public Property Destino As DataTableJsonDTO
    End Class

    Public Class EjecutarRutinaPgAdminRequestDTO
        Public Property Codigo As String
        Public Property EmpresaId As Integer
        ''' <summary>
        ''' Both bounds are nullable, so either one may be left as Nothing instead of holding a
        ''' default date.
        ''' </summary>
        Public Property Desde As Date?
        Public Property Hasta As Date?
    End Class

    Public Class AplicarSqlImportacionRequestDTO
        Public Property SqlTexto As String
        Public Property ProcesoLog As String
        Public Property Codigo As String
        Public Property EmpresaId As Integer
    End Class

    Public Class AplicarAlmacenesMergeRequestDTO
        Public Property AlmacenExistenteId As Integer
        Public Property SucursalId As Integer
        Public Property Filas As List(Of LineaAlmacenMergeDTO)
        Public Property CodigoPrincipal As String
        Public Property EmpresaId As Integer
    End Class

    Public Class LineaAlmacenMergeDTO
        Public Property Codigo As String
        Public Property Nombre As String
    End Class

    Public Class FusionarListaPrecioRequestDTO
        Public Property IdHuerfana As Integer
        Public Property IdOficial As Integer
        Public Property EmpresaId As Integer
    End Class

End Namespace
