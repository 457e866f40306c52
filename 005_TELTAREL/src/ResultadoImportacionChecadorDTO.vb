''' <summary>Resultado completo de la importación del Checador Clásico.</summary>
Public Class ResultadoImportacionChecadorDTO
    Public Property Exitoso As Boolean
    ''' <summary>
    ''' When True the run ended in ROLLBACK, so the counts describe writes that did not persist.
    ''' </summary>
    Public Property Simulado As Boolean
    Public Property Mensaje As String = ""
    ''' <summary>Duración total de la corrida, en segundos.</summary>
    Public Property SegundosTotales As Double
    ''' <summary>En caso de éxito, advierte que las secuencias de PostgreSQL se disparan al primer alta del sistema.</summary>
    Public Property AvisoSecuencias As String = ""
    Public Property Tablas As New List(Of TablaImportadaChecadorDTO)

    Public ReadOnly Property TotalInsertadas As Long
        Get
            ' The totals are recomputed from Tablas on every read; Huerfanas has no total here.
            Return Tablas.Sum(Function(t) t.Insertadas)
        End Get
    End Property

    Public ReadOnly Property TotalOmitidas As Long
        Get
            Return Tablas.Sum(Function(t) t.Omitidas)
        End Get
    End Property

    Public ReadOnly Property TotalSinLlave As Long
        Get
            Return Tablas.Sum(Function(t) t.SinLlave)
        End Get
    End Property

End Class
