' A hosted background service keeps a dedicated PostgreSQL connection listening on the
' teltarel_sync_catalogo channel, and wakes the sync sites of each schema named in the
' notifications it receives. ExecuteAsync waits 45 seconds after startup, then runs Escuchar
' repeatedly until cancellation, pausing 10 seconds after each dropped connection or failure.
' Escuchar gathers bursts of notifications before it acts, and it sets the shared
' Sesion.EsquemaDeLaSesion for one schema at a time.
Imports System.Text.RegularExpressions
Imports Microsoft.Extensions.Hosting
Imports Serilog

Namespace TELTAREL
Public Class AvisoCatalogoASitiosService
    Inherits BackgroundService

    ''' <summary>
    ''' Accepts a lowercase identifier of 1 to 63 characters that starts with a letter or
    ''' underscore; payloads that fail it are dropped.
    ''' </summary>
    Private Shared ReadOnly EsquemaValido As New Regex("^[a-z_][a-z0-9_]{0,62}$")

    Protected Overrides Async Function ExecuteAsync(ct As Threading.CancellationToken) As Task
        Try
            Await Task.Delay(TimeSpan.FromSeconds(45), ct)
        Catch ex As TaskCanceledException
            Return
        End Try
        Do While Not ct.IsCancellationRequested
            Try
                Await Me.Escuchar(ct)
            Catch ex As OperationCanceledException When ct.IsCancellationRequested
                Exit Do
            Catch ex As Exception
                Log.Warning(ex, "Aviso de catalogo a sitios: se perdio la conexion; los sitios bajan en su ciclo hasta reconectar")
            End Try
            Try
                Await Task.Delay(TimeSpan.FromSeconds(10), ct)
            Catch ex As TaskCanceledException
                Exit Do
            End Try
        Loop
    End Function

    Private Async Function Escuchar(ct As Threading.CancellationToken) As Task
        Dim csbuilder As New Npgsql.NpgsqlConnectionStringBuilder(Conexion.ObtenerCadenaConexion(True))
        ' Pooling is off so this LISTEN connection stays private, and the 30-second keepalive
        ' helps reveal a dead link.
        csbuilder.Pooling = False
        csbuilder.KeepAlive = 30
        Dim avisos As New Collections.Concurrent.ConcurrentQueue(Of String)()
        Using conn As New Npgsql.NpgsqlConnection(csbuilder.ConnectionString)
            ' The handler fires inside WaitAsync; a null payload becomes "", which never matches
            ' the regex.
            AddHandler conn.Notification, Sub(o, e) avisos.Enqueue(If(e.Payload, ""))
            Await conn.OpenAsync(ct)
            Using cmd As New Npgsql.NpgsqlCommand("LISTEN teltarel_sync_catalogo", conn)
                Await cmd.ExecuteNonQueryAsync(ct)
            End Using
            Do While Not ct.IsCancellationRequested
                ' Returns on a notification or after 60 seconds, so the loop rechecks cancellation
                ' at least once a minute.
                Await conn.WaitAsync(TimeSpan.FromSeconds(60), ct)
                If Not avisos.IsEmpty Then
                    Dim marca As DateTime = Date.UtcNow
                    Dim previo As Integer
                    ' Debounce: waits another 1.5 seconds while the queue keeps growing, stopping
                    ' once it is stable or 10 seconds have passed.
                    Do
                        previo = avisos.Count
                        Await conn.WaitAsync(TimeSpan.FromMilliseconds(1500), ct)
                    Loop Until avisos.Count = previo OrElse (Date.UtcNow - marca).TotalSeconds >= 10
                    Dim esquemas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    Dim linea As String = Nothing
                    Do While avisos.TryDequeue(linea)
                        ' The schema is the text before the first '|', so "Tienda_A|x" gives
                        ' "tienda_a"; the HashSet keeps each schema once.
                        Dim esquema As String = linea.Split("|"c)(0).Trim().ToLowerInvariant()
                        If EsquemaValido.IsMatch(esquema) Then esquemas.Add(esquema)
                    Loop
                    For Each esquema In esquemas
                        Try
                            Sesion.EsquemaDeLaSesion = esquema
                            Dim disparados As Integer = SincronizacionPos.DespertarTodosLosSitios()
                            If disparados > 0 Then Log.Information("Aviso de catalogo: {Esquema} desperto a {N} sitio(s)", esquema, disparados)
                        Catch ex As Exception
                            Log.Warning(ex, "Aviso de catalogo: no se pudo despertar a los sitios de {Esquema}", esquema)
                        Finally
                            ' Cleared in Finally, so a failed wake never leaves the schema set.
                            Sesion.EsquemaDeLaSesion = ""
                        End Try
                    Next
                End If
            Loop
        End Using
    End Function

End Class
End Namespace
