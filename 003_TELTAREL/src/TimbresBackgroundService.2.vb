' Waits 90 seconds after startup, then calls TimbresPos.Refrescar every 10 minutes until the host
' stops. A cancellation during either wait ends the service quietly.
Imports Microsoft.Extensions.Hosting

Namespace TELTAREL
Public Class TimbresBackgroundService
    Inherits BackgroundService

    Protected Overrides Async Function ExecuteAsync(ct As System.Threading.CancellationToken) As Task
        ' Deja abrir el servidor un momento antes del primer chequeo.
        Try
            Await Task.Delay(TimeSpan.FromSeconds(90), ct)
        Catch ex As TaskCanceledException
            Return
        End Try
        While Not ct.IsCancellationRequested
            TimbresPos.Refrescar()
            Try
                Await Task.Delay(TimeSpan.FromMinutes(10), ct)
            Catch ex As TaskCanceledException
                Exit While
            End Try
        End While
    End Function
End Class
End Namespace
