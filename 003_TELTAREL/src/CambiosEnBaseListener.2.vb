Imports System.Text.RegularExpressions
Imports System.Collections.Concurrent
Imports Microsoft.Extensions.Hosting
Imports Npgsql
Imports Serilog

Namespace TELTAREL
''' <summary>
''' Escucha permanente del canal LISTEN/NOTIFY 'teltarel_cambios': cuando se
''' modifican permisos o precios en la base, la base avisa y este servicio
''' registra cuál esquema cambió. Al quedar conectado se carga el estado
''' completo y luego se recupera cualquier aviso perdido cada diez minutos.
''' </summary>
Public Class CambiosEnBaseListener
    Inherits BackgroundService

    Const Canal As String = "teltarel_cambios"

    ''' <summary>
    ''' Schema names are spliced into SQL text below, since identifiers cannot be bound as
    ''' parameters. Only a lowercase letter or underscore followed by up to 62 more such characters
    ''' passes, 63 in all, which is PostgreSQL's identifier length.
    ''' </summary>
    Shared ReadOnly EsquemaValido As New Regex("^[a-z_][a-z0-9_]{0,62}$")

    Protected Overrides Async Function ExecuteAsync(ct As Threading.CancellationToken) As Task
        Do Until ct.IsCancellationRequested
            Try
                Await Escuchar(ct)
            Catch ex As OperationCanceledException When ct.IsCancellationRequested
                Exit Do
            Catch ex As Exception
                Log.Warning(ex, "Cambios en base: se perdio la conexion de avisos; permisos y precios se revisan contra la base hasta reconectar")
            End Try
            ' Cleared before waiting, so that while there is no listening connection the flag
            ' reports it.
            GeneracionesCambios.Conectado = False
            Try
                ' Five seconds between reconnect attempts. A cancel during the wait ends the
                ' service.
                Await Task.Delay(TimeSpan.FromSeconds(5), ct)
            Catch ex As TaskCanceledException
                Exit Do
            End Try
        Loop
        GeneracionesCambios.Conectado = False
    End Function

    Private Async Function Escuchar(ct As Threading.CancellationToken) As Task
        ' Pooling is off so this session, which holds the LISTEN, is really closed on exit and
        ' never handed back to a pool. The keepalive every 30 seconds helps detect a dead link
        ' while idle.
        Dim bld As New NpgsqlConnectionStringBuilder(Conexion.ObtenerCadenaConexion(True)) With {
            .Pooling = False, .KeepAlive = 30}
        Dim cola As New ConcurrentQueue(Of String)
        ' The handler only queues. Schemas are read after WaitAsync returns, when the connection
        ' is free for commands. A null payload becomes "" and is skipped below.
        Dim handler As NotificationEventHandler = Sub(o, e) cola.Enqueue(If(e.Payload, ""))

        Using cn As New NpgsqlConnection(bld.ConnectionString)
            AddHandler cn.Notification, handler
            Await cn.OpenAsync(ct)

            Using lst As New NpgsqlCommand("LISTEN " & Canal, cn)
                Await lst.ExecuteNonQueryAsync(ct)
            End Using

            ' The full load runs after LISTEN, so a change either shows in this read or arrives as
            ' a notice. The flag is set only once the load is done.
            CargarTodas(cn)
            GeneracionesCambios.Conectado = True
            Log.Information("Cambios en base: escuchando avisos de permisos y precios")
            Dim ultimaRevision = Date.UtcNow

            Do Until ct.IsCancellationRequested
                ' The 60-second timeout lets the ten-minute check run even when no notices come.
                Dim llegaron = Await cn.WaitAsync(TimeSpan.FromSeconds(60), ct)
                ' Several notices for one schema in one wait lead to a single read.
                Dim vistas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim payload As String = Nothing
                Do While cola.TryDequeue(payload)
                    ' The schema is the text before the first '|'. For example, "empresa1|precios"
                    ' gives "empresa1".
                    Dim esquema = payload.Split("|"c)(0).Trim()
                    If esquema <> "" Then vistas.Add(esquema)
                Loop
                For Each esquema In vistas
                    LeerEsquema(cn, esquema)
                Next
                ' Recuperacion periodica: si llego un aviso fuera del WaitAsync,
                ' cada diez minutos se vuelve a leer todo contra la base.
                If (Date.UtcNow - ultimaRevision).TotalMinutes >= 10 Then
                    CargarTodas(cn)
                    ultimaRevision = Date.UtcNow
                End If
            Loop
        End Using
    End Function

    ''' <summary>
    ''' Carga las generaciones de todos los esquemas conocidos: el global, el
    ''' de la empresa por defecto y cada empresa activa registrada en la
    ''' instalación. Se invoca al conectar y periódicamente, para recuperar
    ''' avisos perdidos.
    ''' </summary>
    Private Sub CargarTodas(cn As NpgsqlConnection)
        Dim esquemas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "global", GeneracionesCambios.NormalizarEsquema("")}
        ' to_regclass gives null for a missing table, so without the registry only the global and
        ' default schemas load.
        Using chk As New NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL", cn)
            If CBool(chk.ExecuteScalar()) Then
                Using cmd As New NpgsqlCommand("SELECT esquema FROM global.sis_instalacion_empresas WHERE activo", cn)
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        Do While rd.Read()
                            If Not rd.IsDBNull(0) Then esquemas.Add(rd.GetString(0))
                        Loop
                    End Using
                End Using
            End If
        End Using
        For Each esquema In esquemas
            LeerEsquema(cn, esquema)
        Next
    End Sub

    Private Sub LeerEsquema(cn As NpgsqlConnection, esquema As String)
        ' Null becomes "". Names are stored lowercased.
        Dim camino = (If(esquema, "")).Trim().ToLowerInvariant()
        ' Names failing the pattern are dropped silently.
        If Not EsquemaValido.IsMatch(camino) Then
            Return
        End If
        ' Skipping a schema without the table avoids an error here, which would drop the
        ' connection and force a reconnect.
        Using chk As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", cn)
            chk.Parameters.AddWithValue("@t", """" & camino & """.sis_generaciones")
            If Not CBool(chk.ExecuteScalar()) Then Return
        End Using
        Using cmd As New NpgsqlCommand("SELECT tema, gen FROM """ & camino & """.sis_generaciones", cn)
            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                Do While rd.Read()
                    GeneracionesCambios.Establecer(camino, rd.GetString(0), rd.GetInt64(1))
                Loop
            End Using
        End Using
    End Sub

End Class
End Namespace
