Imports Microsoft.Extensions.Hosting
Imports Serilog

Namespace TELTAREL
''' <summary>
''' Vigila los turnos de caja. Cuando el tiempo programado se agoto sin usar, cierra el
''' turno solo, sin conteo de efectivo. El juicio del tiempo y el cierre son los mismos que usa
''' el POS (CajaPos), para que nunca discrepen.
''' </summary>
Public Class AutoCierreCajaBackgroundService
    Inherits BackgroundService

    ''' <summary>
    ''' Seconds between sweeps, so an expired shift can stay open up to about a minute more before
    ''' it is closed.
    ''' </summary>
    Private Const SegundosEntreRevisiones As Integer = 60

    Protected Overrides Async Function ExecuteAsync(stoppingToken As System.Threading.CancellationToken) As Task
        ' Pequena espera para no competir con el arranque del servidor.
        Try
            Await Task.Delay(TimeSpan.FromSeconds(45), stoppingToken)
        Catch ex As TaskCanceledException
            ' Cancelled during the startup delay: the service ends without running a single sweep.
            Return
        End Try

        While Not stoppingToken.IsCancellationRequested
            Try
                ' Each shift is closed in its own Try so one failure does not skip the rest, and
                ' the outer Try keeps the loop alive.
                For Each turno In CajaPos.ObtenerSesionesParaAutoCierre()
                    Try
                        CajaPos.CerrarCajaAutomatica(turno)
                        Log.Information("Cierre automatico de kiosco: turno {Sesion} cerrado sin conteo de efectivo", turno)
                    Catch ex As Exception
                        Log.Error(ex, "No se pudo cerrar solo el turno {Sesion}", turno)
                    End Try
                Next
            Catch ex As Exception
                Log.Error(ex, "Error revisando los turnos de cierre automatico")
            End Try

            Try
                Await Task.Delay(TimeSpan.FromSeconds(SegundosEntreRevisiones), stoppingToken)
            Catch ex As TaskCanceledException
                ' La condicion del ciclo revisa la cancelacion.
            End Try
        End While
    End Function

End Class
End Namespace
