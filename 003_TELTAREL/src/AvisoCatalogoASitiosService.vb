Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Extensions.Hosting
Imports Npgsql
Imports Serilog

Namespace TELTAREL
''' <summary>
''' Avisador activo del catalogo del modelo Base A Sitios. Se conecta (fuera del pool) y se
''' queda en LISTEN teltarel_sync_catalogo: cuando llega un NOTIFY de cambios de catalogo, el
''' servidor despierta a los sitios de ese esquema para que los apliquen.
''' LISTEN no sobrevive una caida del socket: cada ciclo reconecta; mientras la conexion esta
''' perdida no se avisa y los sitios bajan los cambios en su propio ciclo.
''' </summary>
Public Class AvisoCatalogoASitiosService
    Inherits BackgroundService

    ' Solo identificadores validos de Postgres en minusculas; un esquema que no lo sea se queda
    ' sin aviso, no ejecuta nada.
    Private Shared ReadOnly EsquemaValido As New Regex("^[a-z_][a-z0-9_]{0,62}$")

    Protected Overrides Async Function ExecuteAsync(ct As CancellationToken) As Task
        ' Pequena espera para no competir con el arranque del servidor.
        Try
            Await Task.Delay(TimeSpan.FromSeconds(45), ct)
        Catch ex As TaskCanceledException
            Return
        End Try

        While Not ct.IsCancellationRequested
            Try
                Await Escuchar(ct)
            Catch ex As OperationCanceledException When ct.IsCancellationRequested
                Exit While
            Catch ex As Exception
                Log.Warning(ex, "Aviso de catalogo a sitios: se perdio la conexion; los sitios bajan en su ciclo hasta reconectar")
            End Try

            Try
                Await Task.Delay(TimeSpan.FromSeconds(10), ct)
            Catch ex As TaskCanceledException
                Exit While
            End Try
        End While
    End Function

    ''' <summary>Una conexion de escucha: LISTEN, consume y, si se cae, se cae para reconectar.</summary>
    Private Async Function Escuchar(ct As CancellationToken) As Task
        Dim builder = New NpgsqlConnectionStringBuilder(Conexion.ObtenerCadenaConexion(True)) With {
            .Pooling = False,   ' una conexion viva dedicada
            .KeepAlive = 30     ' detecta una caida del link aun sin trafico
        }

        ' Los avisos se encolan desde el hilo que lee el socket; se procesan (con el contexto
        ' del esquema correcto) en este otro hilo.
        Dim cola As New ConcurrentQueue(Of String)

        Using conn As New NpgsqlConnection(builder.ConnectionString)
            ' A null payload is queued as an empty string, which the schema check then discards.
            AddHandler conn.Notification, Sub(o, e) cola.Enqueue(If(e.Payload, ""))
            Await conn.OpenAsync(ct)

            Using cmd As New NpgsqlCommand("LISTEN teltarel_sync_catalogo", conn)
                Await cmd.ExecuteNonQueryAsync(ct)
            End Using

            While Not ct.IsCancellationRequested
                ' Espera avisos hasta un minuto; el tope deja revisar la cancelacion.
                Await conn.WaitAsync(TimeSpan.FromSeconds(60), ct)

                ' A wait that ends with nothing queued just waits again.
                If cola.IsEmpty Then Continue While

                ' Rafaga: el trigger dispara un NOTIFY por cada renglon que cambia de golpe
                ' (importarexcel, aplicaciones grandes). Se espera a que la avalancha pase y se
                ' avisa UNA VEZ por esquema en vez de despertar sitios a cada NOTIFY. Nunca se
                ' pierde el aviso: si la rafaga no calma, el guardia se agota y se sale a
                ' procesar igual.
                Dim tope = DateTime.UtcNow
                ' Waits in 1.5 s windows while the queue keeps growing. If a NOTIFY arrives every
                ' second, the loop stops once 10 s have passed since the first one, about 11.5 s
                ' at most.
                Dim antes As Integer
                Do
                    antes = cola.Count
                    Await conn.WaitAsync(TimeSpan.FromMilliseconds(1500), ct)
                Loop While cola.Count <> antes AndAlso (DateTime.UtcNow - tope).TotalSeconds < 10
                ' Many NOTIFYs for the same schema collapse into one entry, so each schema wakes
                ' its sites once per burst.
                Dim esquemas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim payload As String = Nothing
                While cola.TryDequeue(payload)
                    ' El payload es el esquema, o esquema + '|' + conjunto.
                    Dim nombre = payload.Split("|"c)(0).Trim.ToLowerInvariant
                    If EsquemaValido.IsMatch(nombre) Then esquemas.Add(nombre)
                End While

                For Each esquema In esquemas
                    ' A failure in one schema is logged and does not skip the others.
                    Try
                        Sesion.EsquemaDeLaSesion = esquema
                        Dim sitios = SincronizacionPos.DespertarTodosLosSitios()
                        If sitios > 0 Then Log.Information("Aviso de catalogo: {Esquema} desperto a {N} sitio(s)", esquema, sitios)
                    Catch ex As Exception
                        Log.Warning(ex, "Aviso de catalogo: no se pudo despertar a los sitios de {Esquema}", esquema)
                    Finally
                        ' Always resets the session schema, so a failure or the next schema never
                        ' runs with the previous value.
                        Sesion.EsquemaDeLaSesion = ""
                    End Try
                Next
            End While
        End Using
    End Function

End Class
End Namespace
