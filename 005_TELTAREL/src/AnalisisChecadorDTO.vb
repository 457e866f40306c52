''' <summary>Resultado completo del análisis de correspondencia de la base del Checador.</summary>
Public Class AnalisisChecadorDTO
    Public Property Exitoso As Boolean
    Public Property Mensaje As String = ""
    ''' <summary>Nivel de esquema de la base del checador.</summary>
    Public Property EsquemaBd As Integer
    ''' <summary>Nivel mínimo de esquema que el Producto entiende.</summary>
    Public Property EsquemaMinimo As Integer
    ''' <summary>True si el nivel de la BD ya cubre lo que el Producto entiende.</summary>
    Public ReadOnly Property AlDia As Boolean
        Get
            ' Equal levels count as up to date: database level 5 with minimum 5 passes, level 4
            ' fails.
            Return EsquemaBd >= EsquemaMinimo
        End Get
    End Property
    ''' <summary>Empresa que se analizó (BD por empresa del lado PostgreSQL).</summary>
    Public Property Empresa As String = ""
    Public Property Tablas As New List(Of TablaAnalisisChecadorDTO)

    ''' <summary>Filas totales a importar (tablas que viajan).</summary>
    Public ReadOnly Property TotalFilasOrigen As Long
        Get
            ' Only VIAJA tables add rows; SIN_MAPA, VACIA and NO_IMPORTA tables contribute
            ' nothing.
            Return Tablas.Where(Function(t) t.Estado = "VIAJA").Sum(Function(t) t.FilasOrigen)
        End Get
    End Property

    ''' <summary>True si la empresa destino ya trae datos (para advertencia).</summary>
    Public ReadOnly Property DestinoNoVacio As Boolean
        Get
            ' Shared tables are skipped, so rows in them alone never raise the warning.
            Return Tablas.Any(Function(t) Not t.Compartida AndAlso t.FilasDestino > 0)
        End Get
    End Property

    ''' <summary>True si se puede importar: análisis exitoso, esquema al día y no hay tablas sin mapa.</summary>
    Public ReadOnly Property PuedeImportar As Boolean
        Get
            ' An orphan column blocks import on any table, not only VIAJA ones; VACIA and
            ' NO_IMPORTA tables do not block by themselves.
            Return Exitoso AndAlso AlDia AndAlso Not Tablas.Any(Function(t) t.Estado = "SIN_MAPA" OrElse t.ColumnasHuerfanas.Count > 0)
        End Get
    End Property

End Class
