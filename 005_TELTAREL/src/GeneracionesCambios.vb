Imports Npgsql

''' <summary>Caché ligera y lock-free de las generaciones de <c>sis_generaciones</c>, en
''' memoria del proceso. Arranca vacía (generación 0 en todos los temas) y el
''' <see cref="VerificadorGeneraciones"/> la rellena leyendo la BD de verdad: así que "vacía"
''' siempre significa "aún no sé nada" o "no estoy conectado" — nunca una lectura obsoleta.</summary>
Public Module GeneracionesCambios

    Public Const TemaPermisos As String = "permisos"
    Public Const TemaPrecios As String = "precios"

    ''' <summary>
    ''' Kept as 0/1 so reads and writes go through Volatile without a lock.
    ''' </summary>
    Private _conectado As Integer

    ''' <summary>Indica que la caché se refresca desde el servidor y que sus lecturas rápidas
    ''' son de fiar. Por defecto, apagado.</summary>
    Public Property Conectado As Boolean
        Get
            Return Threading.Volatile.Read(_conectado) = 1
        End Get
        Set(value As Boolean)
            Threading.Volatile.Write(_conectado, If(value, 1, 0))
        End Set
    End Property

    Private ReadOnly _gens As New Concurrent.ConcurrentDictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Esquema efectivo vacío → <see cref="Conexion.EsquemaEmpresa"/> → <c>public</c>.</summary>
    Public Function NormalizarEsquema(ByVal esquema As String) As String
        Dim e As String = (If(esquema, "")).Trim()
        If e = "" Then e = (If(Conexion.EsquemaEmpresa, "")).Trim()
        If e = "" Then e = "public"
        Return e.ToLowerInvariant()
    End Function

    ''' <summary>Guarda en memoria la generación de (esquema, tema).</summary>
    Public Sub Establecer(ByVal esquema As String, ByVal tema As String, ByVal gen As Long)
        ' The key is "schema|topic" with the schema already normalized, so " Ventas " and "ventas"
        ' share an entry.
        _gens(NormalizarEsquema(esquema) & "|" & tema) = gen
    End Sub

    ''' <summary>Generación en memoria de (esquema, tema); 0 si aún no se ha leído ese esquema.</summary>
    Public Function Obtener(ByVal esquema As String, ByVal tema As String) As Long
        Dim g As Long = 0
        _gens.TryGetValue(NormalizarEsquema(esquema) & "|" & tema, g)
        Return g
    End Function

    ''' <summary>Contador efectivo de permisos del esquema: local + global. Se puede sumar porque
    ''' ambos contadores solo crecen — si cualquiera cambia, la suma cambia (aunque sea por casualidad,
    ''' lo que solo provoca recargos extra, nunca ceguera).</summary>
    Public Function Permisos(ByVal esquema As String) As Long
        ' Example: local 3 + global 5 → 8. If either later grows, the sum grows too.
        Return Obtener(esquema, TemaPermisos) + Obtener("global", TemaPermisos)
    End Function

    Public Function Precios(ByVal esquema As String) As Long
        Return Obtener(esquema, TemaPrecios)
    End Function

    ''' <summary>Contador de precios al momento. Si está <see cref="Conectado"/> usa la caché en
    ''' memoria; si no, lo lee de la BD y, si la lectura falla, vuelve a la caché.</summary>
    Public Function PreciosAlMomento() As Long
        If Conectado Then Return Precios(Conexion.EsquemaEfectivo)
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Return LeerDeBase(cn, Nothing, TemaPrecios)
            End Using
        Catch
            Return Precios(Conexion.EsquemaEfectivo)
        End Try
    End Function

    ''' <summary>Lee de la BD las generaciones efectivas en una conexión abierta: local (o el de un
    ''' esquema que no es global) + global solo para <see cref="TemaPermisos"/>. <paramref name="tx"/>
    ''' es opcional, para quien calcula ya dentro de una transacción.
    '''
    ''' Resuelve primero si hay tabla local y si hay tabla global, y a partir de ahí arma un
    ''' SELECT con solo las partes que existen, para no referirse a tablas inexistentes.</summary>
    Public Function LeerDeBase(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal tema As String) As Long
        Dim schemaActual As String = Nothing
        Dim hasLocal As Boolean, hasGlobal As Boolean
        ' to_regclass yields NULL instead of raising for a missing table. This lets the probe run
        ' even when neither sis_generaciones exists.
        Using cmd As New NpgsqlCommand("SELECT current_schema(), to_regclass(format('%I.sis_generaciones', current_schema())) IS NOT NULL, to_regclass('global.sis_generaciones') IS NOT NULL", cn)
            If tx IsNot Nothing Then cmd.Transaction = tx
            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                ' With no row, both flags stay False and the function returns 0, the same as
                ' "knows nothing".
                If rd.Read() Then
                    schemaActual = If(rd.IsDBNull(0), Nothing, rd.GetString(0))
                    hasLocal = rd.GetBoolean(1)
                    hasGlobal = rd.GetBoolean(2)
                End If
            End Using
        End Using

        Dim partes As New List(Of String)
        ' The schema name is spliced in as a quoted identifier, with embedded double quotes
        ' doubled so that it cannot close the identifier early. The topic still travels only as
        ' the @t parameter.
        If hasLocal AndAlso schemaActual IsNot Nothing Then partes.Add("COALESCE((SELECT gen FROM """ & schemaActual.Replace("""", """""") & """.sis_generaciones WHERE tema=@t), 0)")
        If tema = TemaPermisos Then
            ' Global is added only for permisos. When the current schema is global itself, it is
            ' skipped so the same table is not counted twice.
            If hasGlobal AndAlso Not String.Equals(schemaActual, "global", StringComparison.OrdinalIgnoreCase) Then partes.Add("COALESCE((SELECT gen FROM global.sis_generaciones WHERE tema=@t), 0)")
        End If
        ' Neither table exists → 0, matching the empty cache.
        If partes.Count = 0 Then Return 0
        Dim sql As String = "SELECT " & String.Join(" + ", partes)
        Using cmd As New NpgsqlCommand(sql, cn)
            If tx IsNot Nothing Then cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@t", tema)
            Dim o = cmd.ExecuteScalar()
            Return If(o Is Nothing OrElse IsDBNull(o), 0L, Convert.ToInt64(o))
        End Using
    End Function
End Module
