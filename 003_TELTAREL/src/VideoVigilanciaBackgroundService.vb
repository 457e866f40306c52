Imports Microsoft.Extensions.Hosting
Imports Serilog

Namespace TELTAREL
''' <summary>
''' Video vigilancia: revisa periodicamente la integridad de las grabaciones y registra en el log los problemas nuevos.
''' Distinto a VideoPos que tiene la logica, esto es solo la infraestructura, que vigila con la frecuencia configurada.
''' </summary>
Public Class VideoVigilanciaBackgroundService
    Inherits BackgroundService

    Protected Overrides Async Function ExecuteAsync(ByVal stoppingToken As Threading.CancellationToken) As Task
        'Esperamos a que inicie de forma controlada el servidor.
        Try
            Await Task.Delay(TimeSpan.FromSeconds(120), stoppingToken)
        Catch ex As TaskCanceledException
            Return
        End Try
        'Solo se avisa por lo nuevo que aparece: un problema ya anunciado y aun vigente no se repite
        Dim yaAvisados As New HashSet(Of String)
        While Not stoppingToken.IsCancellationRequested
            ' The 10-minute default is kept when reading the config throws.
            Dim cadenciaMin As Integer = 10
            Try
                ' The alert threshold also sets the cadence, with a floor of 1. Zero or a negative
                ' value checks every minute.
                cadenciaMin = Math.Max(1, VideoPos.LeerConfigVideo().AvisarSinGrabarMinutos)
                Dim problemas As List(Of String) = VideoPos.VigilarGrabadores()
                ' Problems are compared by their whole text, so any change in wording counts as
                ' new.
                For Each p In problemas.Where(Function(x) Not yaAvisados.Contains(x))
                    Log.Warning("Video: {Problema}", p)
                Next
                ' The set is replaced by the current list, so a problem that clears and later
                ' returns is logged again. After an exception the previous set is kept.
                yaAvisados = New HashSet(Of String)(problemas)
            Catch ex As Exception
                Log.Error(ex, "Error revisando los grabadores de video")
            End Try
            Try
                Await Task.Delay(TimeSpan.FromMinutes(cadenciaMin), stoppingToken)
            Catch ex As TaskCanceledException
            End Try
        End While
    End Function
End Class
End Namespace
