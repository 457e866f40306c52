Imports Microsoft.Extensions.Hosting
Imports Npgsql
Imports Serilog

Namespace TELTAREL
''' <summary>
''' Telegram: drena la cola de notificaciones salientes y escucha los botones y comandos entrantes de TODAS las empresas habilitadas con su token.
''' Hay un solo proceso que atiende a todas las empresas.
''' Distinto a TelegramPos (logica de envio y plantillas), esto es infraestructura.
''' </summary>
Public Class TelegramBackgroundService
    Inherits BackgroundService

    ''' <summary>Por cada empresa habilitada con token, procesa sus novedades.</summary>
    Private Sub EscucharTodasLasEmpresas()
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' The ids are read in full before any processing. One Npgsql connection can't run
            ' other commands while a reader is still open on it.
            Dim ids As New List(Of Integer)
            Using cmd As New NpgsqlCommand("SELECT empresa_id FROM tel_config WHERE habilitado AND COALESCE(token,'') <> ''", conn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ids.Add(rd.GetInt32(0))
                    End While
                End Using
            End Using
            ' All companies share this one connection. If opening it fails, the caller logs the
            ' error and retries on the next round.
            For Each emp In ids
                ' Each company has its own Try, so one failing token doesn't stop the rest.
                Try
                    TelegramPos.ProcesarNovedades(conn, emp, 3)
                Catch ex As Exception
                    Log.Warning(ex, "Telegram: fallo la escucha de la empresa {Empresa}", emp)
                End Try
            Next
        End Using
    End Sub

    Protected Overrides Async Function ExecuteAsync(ByVal ct As Threading.CancellationToken) As Task
        ' Espera minimo al arranque para no competir con el migrador y las sincronizaciones de arranque.
        Try
            Await Task.Delay(TimeSpan.FromSeconds(45), ct)
        Catch ex As TaskCanceledException
            Return
        End Try
        While Not ct.IsCancellationRequested
            ' Cola SIEMPRE: drena lo del negocio en cada vuelta.
            Try
                ' The drain has its own Try, so it still runs when listening fails, and the other
                ' way round.
                TelegramPos.DrenarCola(30)
            Catch ex As Exception
                Log.Warning(ex, "Telegram: fallo el drenado de la cola")
            End Try
            ' Escucha: recorre las empresas habilitadas con token.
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

End Class
End Namespace
