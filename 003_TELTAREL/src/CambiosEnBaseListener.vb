Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports Microsoft.Extensions.Hosting
Imports Npgsql
Imports Serilog

Namespace TELTAREL
    ''' <summary>Cambios en base: el avisero de los permisos y los precios. Escucha los avisos de PostgreSQL en su propio canal y, por cada esquema avisado, vuelve a leer sus generaciones. Si la conexion se pierde, lo registra, espera unos segundos y se vuelve a conectar; mientras tanto permisos y precios se revisan contra la base.</summary>
    Public Class CambiosEnBaseListener
        Inherits BackgroundService

        Private Const Canal As String = "teltarel_cambios"

        ' el nombre del esquema se valida antes de ponerlo entre comillas en la consulta
        Private Shared ReadOnly EsquemaValido As New Regex("^[a-z_][a-z0-9_]{0,62}$")

        Private Sub CargarTodas(ByVal cn As NpgsqlConnection)
            ' global se lee siempre, mas el esquema por omision; las demas vienen de
            ' la tabla de instalacion_empresas, y si esa tabla no existe lo que haya basta
            Dim esquemas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "global", GeneracionesCambios.NormalizarEsquema("")
            }
            Using cmd As New NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL", cn)
                If Convert.ToBoolean(cmd.ExecuteScalar()) Then
                    Using cmd2 As New NpgsqlCommand("SELECT esquema FROM global.sis_instalacion_empresas WHERE activo", cn)
                        Using rd = cmd2.ExecuteReader()
                            While rd.Read()
                                If Not rd.IsDBNull(0) Then esquemas.Add(rd.GetString(0))
                            End While
                        End Using
                    End Using
                End If
            End Using

            For Each esquema In esquemas
                LeerEsquema(cn, esquema)
            Next
        End Sub

        Private Sub LeerEsquema(ByVal cn As NpgsqlConnection, ByVal esquema As String)
            Dim es = If(esquema, "").Trim().ToLowerInvariant()
            ' Names are lowercased first; anything that still fails the pattern is skipped
            ' silently rather than quoted into SQL.
            If Not EsquemaValido.IsMatch(es) Then Return
            ' un esquema que todavia no trae la tabla se deja para despues, no es un
            ' error que tumbe el aviso de los demas
            Using cmd As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", cn)
                ' The quoted name makes to_regclass look in that exact schema, and it returns
                ' NULL, not an error, when the table is missing.
                cmd.Parameters.AddWithValue("@t", """" & es & """.sis_generaciones")
                If Not Convert.ToBoolean(cmd.ExecuteScalar()) Then Return
            End Using
            Using cmd As New NpgsqlCommand("SELECT tema, gen FROM """ & es & """.sis_generaciones", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        GeneracionesCambios.Establecer(es, rd.GetString(0), rd.GetInt64(1))
                    End While
                End Using
            End Using
        End Sub

        Protected Overrides Async Function ExecuteAsync(ByVal ct As Threading.CancellationToken) As Task
            While Not ct.IsCancellationRequested
                Try
                    Await Escuchar(ct)
                Catch ex As OperationCanceledException When ct.IsCancellationRequested
                    ' el servidor se esta apagando
                    Exit While
                Catch ex As Exception
                    Log.Warning(ex, "Cambios en base: se perdio la conexion de avisos; permisos y precios se revisan contra la base hasta reconectar")
                End Try
                ' Cleared after every exit from Escuchar, so callers check the database until the
                ' next successful load.
                GeneracionesCambios.Conectado = False
                Try
                    Await Task.Delay(TimeSpan.FromSeconds(5), ct)
                Catch ex As TaskCanceledException
                    Exit While
                End Try
            End While
            GeneracionesCambios.Conectado = False
        End Function

        Private Async Function Escuchar(ByVal ct As Threading.CancellationToken) As Task
            ' la conexion que escucha no va al pool: al cerrarse, el LISTEN se va con ella
            Dim sb As New NpgsqlConnectionStringBuilder(Conexion.ObtenerCadenaConexion(True)) With {
                .Pooling = False,
                .KeepAlive = 30
            }

            ' los avisos llegan por el evento de la conexion a una cola propia, y se
            ' leen despues de cada espera
            Dim pendientes As New ConcurrentQueue(Of String)
            Using cn As New NpgsqlConnection(sb.ConnectionString)
                ' The handler is attached before opening, and a null payload becomes "", which is
                ' dropped below.
                AddHandler cn.Notification, Sub(o, e) pendientes.Enqueue(If(e.Payload, ""))
                Await cn.OpenAsync(ct)

                Using lstn As New NpgsqlCommand("LISTEN " & Canal, cn)
                    Await lstn.ExecuteNonQueryAsync(ct)
                End Using

                ' Loading runs after LISTEN, so a change made during the load still queues a
                ' notice and is read again.
                CargarTodas(cn)
                ' Set only after the full load, so callers never trust a half-filled cache.
                GeneracionesCambios.Conectado = True
                Log.Information("Cambios en base: escuchando avisos de permisos y precios")

                Dim ultimaCarga = DateTime.UtcNow

                Do While Not ct.IsCancellationRequested
                    ' se espera un aviso hasta 60 segundos; si no llega ninguno se
                    ' sigue de largo a revisar la recarga completa
                    Await cn.WaitAsync(TimeSpan.FromSeconds(60), ct)

                    ' se vacia la cola entera antes de leer: el mismo esquema puede
                    ' llegar varias veces, asi que cada uno se lee una sola vez
                    Dim temas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    Dim carga As String = Nothing
                    While pendientes.TryDequeue(carga)
                        ' Only the text before the first "|" is used as the schema, e.g.
                        ' "empresa1|precios" gives "empresa1".
                        Dim tema = carga.Split("|"c)(0).Trim()
                        If tema <> "" Then temas.Add(tema)
                    End While
                    For Each esquema In temas
                        ' An exception here ends Escuchar, and ExecuteAsync reconnects after 5
                        ' seconds.
                        LeerEsquema(cn, esquema)
                    Next

                    ' por si algun aviso no llego, se recarga todo cada 10 minutos
                    If (DateTime.UtcNow - ultimaCarga).TotalMinutes >= 10 Then
                        CargarTodas(cn)
                        ultimaCarga = DateTime.UtcNow
                    End If
                Loop
            End Using
        End Function

    End Class
End Namespace
