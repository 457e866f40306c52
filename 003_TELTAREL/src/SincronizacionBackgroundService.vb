Imports Microsoft.Extensions.Hosting
Imports Serilog

Namespace TELTAREL
''' <summary>
''' Sube la cola de sincronizacion a la central y baja lo que falta (sincronizacion entre sitios). 
''' Solo actua cuando este sistema es un sitio (sucursal) de una central, y duerme apagado fuera de eso. 
''' </summary>
Public Class SincronizacionBackgroundService
    Inherits BackgroundService

    ''' <summary>
    ''' Seconds to sleep while synchronization is off or can't be checked. It is also the starting
    ''' value before the configuration is read.
    ''' </summary>
    Private Const SegundosDormidoApagado As Integer = 300

    ''' <summary>Lee con cada ciclo: ¿toca sincronizar los sitios? (encendido y este sitio es sucursal). Si no, duerme apagado y se re-chequea solo. El intervalo del sitio local manda la cadencia.</summary>
    Private Function EstaEncendido(ByRef intervaloSegundos As Integer) As Boolean
        ' Cadencia para dormir mientras esta apagado. Cuando esta encendido la define el intervalo del sitio local.
        intervaloSegundos = SegundosDormidoApagado
        Try
            Using conn = Conexion.ObtenerConexion()
                conn.Open()
                Dim cfg As String = ""
                If Not SincronizacionPos.Activa(conn, cfg) Then Return False
                ' Local = este sitio. Solo corre si local es una sucursal y hay una central con su URL.
                Dim local = SincronizacionPos.SitioLocal(conn)
                ' A central site never runs this loop. Only a branch pushes to and pulls from its
                ' central.
                If local Is Nothing OrElse local.EsCentral Then Return False
                Dim central = SincronizacionPos.SitioCentral(conn)
                If central Is Nothing OrElse central.UrlCentral = "" Then Return False
                'La cadencia la define el intervalo configurado en el sitio local (0 cae a 120s).
                intervaloSegundos = If(local.IntervaloSegundos > 0, local.IntervaloSegundos, 120)
                Return True
            End Using
        Catch ex As Exception
            ' Any failure, such as a database that can't be reached, counts as off. The loop then
            ' sleeps 300 s and checks again.
            Return False
        End Try
    End Function

    Protected Overrides Async Function ExecuteAsync(ByVal stoppingToken As Threading.CancellationToken) As Task
        'Esperamos a que inicie de forma controlada el servidor.
        Try
            Await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken)
        Catch ex As TaskCanceledException
            Return
        End Try

        'Escuchador de cambios inmediatos que se esta ejecutando en segundo plano.
        Task.Run(Sub() SincronizacionAgente.EscucharInmediatos(stoppingToken))

        ' MinValue makes the quarantine sweep run on the very first pass.
        Dim ultimoBarridoDeCuarentena As DateTime = DateTime.MinValue
        While Not stoppingToken.IsCancellationRequested
            Dim intervaloSegundos As Integer = SegundosDormidoApagado
            ' The sweep runs at most once an hour, by the local clock. It runs even when site
            ' synchronization is off.
            If (DateTime.Now - ultimoBarridoDeCuarentena).TotalMinutes >= 60 Then
                ultimoBarridoDeCuarentena = DateTime.Now
                Try
                    Dim descartados As Integer = SincronizacionPos.DescartarCuarentenaResueltaTodasLasEmpresas()
                    If descartados > 0 Then Log.Information("Cuarentena de replica: se descartaron {N} paquete(s) ya resueltos", descartados)
                Catch ex As Exception
                    Log.Warning(ex, "No se pudo descartar lo resuelto de la cuarentena de replica")
                End Try
            End If

            Try
                Dim intervaloSitio As Integer = 0
                If EstaEncendido(intervaloSitio) Then
                    Dim r As ResultadoCicloDTO = Nothing
                    'Realiza la sincronizacion tomando las configuraciones de la pagina de sincronizacion de sitios.
                    SincronizacionAgente.Ciclo(r)
                    SesionEndpoints.OlvidarIdentidad()
                    If r IsNot Nothing AndAlso Not r.Ok AndAlso r.Mensaje <> "" Then
                        Log.Information("Sincronizacion: {Mensaje}", r.Mensaje)
                    End If
                    ' Floor of 30 s. A site interval of 10 waits 30, and 0 already became 120 in
                    ' EstaEncendido.
                    intervaloSegundos = Math.Max(30, intervaloSitio)
                End If
            Catch ex As Exception
                Log.Error(ex, "Error en el ciclo de sincronizacion de sitios")
            End Try
            Try
                ' Cancellation is swallowed here, and the While condition then ends the loop.
                Await Task.Delay(TimeSpan.FromSeconds(CDbl(intervaloSegundos)), stoppingToken)
            Catch ex As TaskCanceledException
            End Try
        End While
    End Function
End Class
End Namespace
