' Runs a hosted loop that waits 45 seconds after startup, then drains the Telegram message queue
' and polls bot updates for every company with Telegram enabled and a non-null, non-empty token,
' pausing 20 seconds between rounds. Draining and listening each have their own try, so a failure
' in one still lets the other run in that round. Within listening, a failure for one company is
' logged and the rest are still processed. Cancellation during either wait ends the loop.
Imports Microsoft.Extensions.Hosting
Imports Npgsql
Imports Serilog

Namespace TELTAREL
''' <summary>Un solo servicio para todo Telegram, para cada empresa: drena la cola de mensajes y mantiene
''' el bot escuchando los comandos de cada una. El token es de la empresa, así que cada una corre su
''' propia escucha.</summary>
Public Class TelegramBackgroundService
    Inherits BackgroundService

    Protected Overrides Async Function ExecuteAsync(ct As System.Threading.CancellationToken) As Task
        Try
            Await Task.Delay(TimeSpan.FromSeconds(45), ct)
        Catch ex As TaskCanceledException
            Return
        End Try
        While Not ct.IsCancellationRequested
            Try
                TelegramPos.DrenarCola(30)
            Catch ex As Exception
                Log.Warning(ex, "Telegram: fallo el drenado de la cola")
            End Try
            Try
                EscucharTodasLasEmpresas()
            Catch ex As Exception
                Log.Warning(ex, "Telegram: fallo la escucha del bot")
            End Try
            Try
                Await Task.Delay(TimeSpan.FromSeconds(20), ct)
            Catch ex As TaskCanceledException
                Exit While
            End Try
        End While
    End Function

    Private Sub EscucharTodasLasEmpresas()
        Using con = Conexion.ObtenerConexion()
            con.Open()
            ' Ids are collected into a list so the reader is closed before the same open
            ' connection is handed to ProcesarNovedades, because Npgsql allows only one open
            ' reader per connection.
            Dim empresas As New List(Of Integer)
            ' COALESCE turns a null token into an empty one, so companies with no token at all are
            ' skipped too.
            Using cmd As New NpgsqlCommand("SELECT empresa_id FROM tel_config WHERE habilitado AND COALESCE(token,'') <> ''", con)
                Using lector = cmd.ExecuteReader()
                    While lector.Read()
                        empresas.Add(lector.GetInt32(0))
                    End While
                End Using
            End Using
            For Each eid In empresas
                Try
                    TelegramPos.ProcesarNovedades(con, eid, 3)
                Catch ex As Exception
                    Log.Warning(ex, "Telegram: fallo la escucha de la empresa {Empresa}", eid)
                End Try
            Next
        End Using
    End Sub
End Class
End Namespace
