' Waits two minutes after startup, then repeatedly asks VideoPos to check the recorders and logs a
' warning only for problems that were absent from the previous pass. The wait between passes comes
' from the video config. A problem that clears and later comes back is logged again.
Imports Microsoft.Extensions.Hosting
Imports Serilog

Namespace TELTAREL
''' <summary>Vigila que los grabadores (DVR/NVR) sigan respondiendo. Solo avisa cuando aparece un problema
''' nuevo, no en cada pasada, para no inundar el rastro.</summary>
Public Class VideoVigilanciaBackgroundService
    Inherits BackgroundService

    Protected Overrides Async Function ExecuteAsync(stoppingToken As System.Threading.CancellationToken) As Task
        Try
            Await Task.Delay(TimeSpan.FromSeconds(120), stoppingToken)
        Catch ex As TaskCanceledException
            Return
        End Try

        Dim problemasAnteriores As New HashSet(Of String)
        While Not stoppingToken.IsCancellationRequested
            ' Stays at 10 if reading the config throws, so the loop still waits before retrying.
            Dim minutos As Integer = 10
            Try
                ' A configured value of 0 or less becomes 1, so passes never run back to back.
                minutos = Math.Max(1, VideoPos.LeerConfigVideo().AvisarSinGrabarMinutos)
                Dim problemas = VideoPos.VigilarGrabadores()
                For Each nuevo In problemas.Where(Function(x) Not problemasAnteriores.Contains(x))
                    Log.Warning("Video: {Problema}", nuevo)
                Next
                ' Replaced only after a successful pass, so if a pass throws the last known set is
                ' kept.
                problemasAnteriores = New HashSet(Of String)(problemas)
            Catch ex As Exception
                Log.Error(ex, "Error revisando los grabadores de video")
            End Try
            Try
                Await Task.Delay(TimeSpan.FromMinutes(minutos), stoppingToken)
            Catch ex As TaskCanceledException
                Exit While
            End Try
        End While
    End Function
End Class
End Namespace
