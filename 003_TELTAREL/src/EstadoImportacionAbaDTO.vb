' Reports the state of an ABA import: step, schema, company, file, start and end times, errors and
' report lines.
Imports System.Collections.Generic

Namespace TELTAREL
    Public Class EstadoImportacionAbaDTO
        Public Property Id As String = ""
        ''' <summary>
        ''' Starts as SIN_EJECUCIONES.
        ''' </summary>
        Public Property Estado As String = "SIN_EJECUCIONES"
        Public Property Paso As String = ""
        Public Property Esquema As String = ""
        Public Property EmpresaId As Integer
        Public Property Archivo As String = ""
        Public Property SoloAnalizar As Boolean
        ''' <summary>
        ''' Nullable, so a missing time is Nothing rather than a default date.
        ''' </summary>
        Public Property Inicio As DateTime?
        Public Property Fin As DateTime?
        ''' <summary>
        ''' Errores and Reporte both start as empty lists.
        ''' </summary>
        Public Property Errores As New List(Of String)
        Public Property Reporte As New List(Of String)
        Public Property ArchivoReporte As String = ""
    End Class
End Namespace
