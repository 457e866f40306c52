Imports Microsoft.Extensions.Hosting
Imports Serilog

Namespace TELTAREL
''' <summary>
''' Reconfirma la licencia con el portal de vez en cuando (LicenciaActivacionPos.Confirmar no
''' consulta si la ultima confirmacion tiene menos de 24 horas) y despues olvida el estado en
''' memoria para que la salud y el candado lo vuelvan a leer. Nunca detiene la operacion.
''' </summary>
Public Class LicenciaBackgroundService
    Inherits BackgroundService

    Private Const HorasEntreRevisiones As Integer = 1

    Protected Overrides Async Function ExecuteAsync(stoppingToken As Threading.CancellationToken) As Task
        Try
            Await Task.Delay(TimeSpan.FromSeconds(120), stoppingToken)
        Catch ex As TaskCanceledException
            Exit Function
        End Try
        Do While Not stoppingToken.IsCancellationRequested
            Try
                LicenciaActivacionPos.Confirmar()
                LicenciaEstadoPos.OlvidarEstado()
            Catch ex As Exception
                Log.Warning(ex, "No se pudo reconfirmar la licencia")
            End Try
            Try
                Await Task.Delay(TimeSpan.FromHours(HorasEntreRevisiones), stoppingToken)
            Catch ex As TaskCanceledException
            End Try
        Loop
    End Function
End Class
End Namespace
