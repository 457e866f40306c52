''' <summary>Resultado del análisis de una tabla: cuántas columnas son válidas y cuántas huérfanas.</summary>
Public Class TablaAnalisisChecadorDTO
    ''' <summary>Tabla MySQL de origen (checador).</summary>
    Public Property TablaOrigen As String = ""
    ''' <summary>Tabla PostgreSQL de destino (TELTAREL).</summary>
    Public Property TablaDestino As String = ""
    ''' <summary>Filas con datos en la tabla de origen.</summary>
    Public Property FilasOrigen As Long
    ''' <summary>Filas actualmente en la tabla de destino.</summary>
    Public Property FilasDestino As Long
    ''' <summary>Columnas de origen que empatan (directa, reemplazo o rescate).</summary>
    Public Property ColumnasResueltas As Integer
    ''' <summary>Columnas de origen no mapeadas conscientemente (no juegan; el resto viaja).</summary>
    Public Property ColumnasExcluidas As Integer
    ''' <summary>Columnas de origen que sí traían datos reales (≠ NULL) pero no encontraron hogar
    ''' ni rescate; no empatan con ninguna columna destino. Cualquiera merece atención.</summary>
    Public Property ColumnasHuerfanas As New List(Of String)
    ''' <summary>True si la tabla destino es compartida; no cuenta para la advertencia de destino no vacío.</summary>
    Public Property Compartida As Boolean
    ''' <summary>Tabla de decisión: VIAJA, SIN_MAPA, VACIA o NO_IMPORTA.</summary>
    Public Property Estado As String = ""
    ''' <summary>
    ''' Free text explaining Estado; neither Listo nor the totals in the analysis read it.
    ''' </summary>
    Public Property Motivo As String = ""

    ''' <summary>La tabla viaja y no tiene columnas huérfanas.</summary>
    Public ReadOnly Property Listo As Boolean
        Get
            ' Both conditions must hold: a VIAJA table with even one orphan column is not ready,
            ' and any other state is never ready. Estado is compared case-sensitively against the
            ' exact word.
            Return Estado = "VIAJA" AndAlso ColumnasHuerfanas.Count = 0
        End Get
    End Property

End Class
