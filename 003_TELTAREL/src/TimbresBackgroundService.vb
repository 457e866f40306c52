Imports Microsoft.Extensions.Hosting

Namespace TELTAREL
''' <summary>
''' Timbres: barrido periodico (cada 10 minutos) que refresca los timbres.
''' Distinto a TimbresPos que tiene la logica; aqui va solo la infraestructura.
''' </summary>
Public Class TimbresBackgroundService
    Inherits BackgroundService

    Protected Overrides Async Function ExecuteAsync(ByVal ct As Threading.CancellationToken) As Task
        Try
            ' The service waits 90 s before the first refresh. If cancelled during that wait, it
            ' exits without refreshing.
            Await Task.Delay(TimeSpan.FromSeconds(90), ct)
        Catch ex As TaskCanceledException
            Return
        End Try
        While Not ct.IsCancellationRequested
            TimbresPos.Refrescar()
            Try
                ' The 10 minutes count from the end of each refresh, so the period grows by the
                ' time the refresh takes.
                Await Task.Delay(TimeSpan.FromMinutes(10), ct)
            Catch ex As TaskCanceledException
                Exit While
            End Try
        End While
    End Function
End Class
End Namespace
