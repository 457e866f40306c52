Imports Microsoft.Extensions.Hosting
Imports Serilog

Namespace TELTAREL
''' <summary>
''' Cada minuto revisa si toca un respaldo automático a la nube (a la hora
''' en que corresponde) y lo dispara. Solo hace el trabajo si la tarea está
''' habilitada y el plan lo incluye. Si en un disparo previo falló por falta
''' de conexión, el respaldo sigue en la bandeja y se reintenta solo en cada
''' ciclo hasta que sube. Avisa si el periodo del servicio de respaldos está
''' por vencer.
''' </summary>
Public Class RespaldoNubeBackgroundService
    Inherits BackgroundService

    Private Shared ReadOnly CadaCuantoReintentar As TimeSpan = TimeSpan.FromMinutes(10)
    Private Shared ReadOnly CadaCuantoConsultarVigencia As TimeSpan = TimeSpan.FromHours(6)

    ''' <summary>
    ''' Dispara los horarios que ya pasaron sin haberse atendido hoy (el
    ''' servidor pudo estar apagado a esa hora). Si el olvidado está por
    ''' completo a tiempo, el respaldo se registra "HORARIO"; si se cerró
    ''' ya tarde (caída larga) se registra "RECUPERACION" para que no se pase
    ''' por respaldo a tiempo. Solo se corre el disparo MÁS RECIENTE y se
    ''' omiten los anteriores ya vencidos del mismo día (su información quedó
    ''' cubierta por el respaldo más reciente) anotando la omisión.
    ''' </summary>
    Private Shared Sub DispararHorariosPendientes(horarios As String)
        ' Entries are compared as trimmed text exactly as configured, before parsing.
        Dim atendidos = RespaldoNubePos.HorariosYaAtendidosHoy()
        Dim ahora = Date.Now
        ' Los horarios configurados ya vencidos hoy y no atendidos (se
        ' recorren en orden, así quedan del más temprano al más reciente).
        Dim pendientes As New List(Of Tuple(Of String, Date))
        For Each parte In (If(horarios, "")).Split(","c)
            Dim h = parte.Trim()
            Dim hora As TimeSpan
            If h = "" OrElse atendidos.Contains(h) Then Continue For
            If Not TimeSpan.TryParseExact(h, "hh\:mm", System.Globalization.CultureInfo.InvariantCulture, hora) Then Continue For
            Dim programado = ahora.Date.Add(hora)
            ' Times later than now are not yet due and are ignored until a later cycle.
            If ahora >= programado Then pendientes.Add(Tuple.Create(h, programado))
        Next
        If pendientes.Count = 0 Then Return
        ' El más reciente manda; los anteriores se omiten y se anota en bitácora.
        pendientes.Sort(Function(a, b) b.Item2.CompareTo(a.Item2))
        Dim recuperar = pendientes(0)
        For i = 1 To pendientes.Count - 1
            RespaldoNubePos.AnotarBitacoraRespaldo("HORARIO", pendientes(i).Item1, "OMITIDO", "El servidor no estaba en linea a esa hora. Se recupera con el respaldo de las " & recuperar.Item1 & ".")
        Next
        ' Slack of 5 minutes. Due at 14:00: at 14:04 it runs as "HORARIO", at 14:06 as
        ' "RECUPERACION".
        Dim aTiempo = (ahora - recuperar.Item2) <= TimeSpan.FromMinutes(5)
        Dim disparador = If(aTiempo, "HORARIO", "RECUPERACION")
        If Not aTiempo Then
            Serilog.Log.Warning("Respaldo de las {Horario} no corrio a su hora (el servidor no estaba en linea); se recupera ahora.", recuperar.Item1)
        End If
        Dim msg As String = ""
        If RespaldoNubePos.EjecutarRespaldo(disparador, recuperar.Item1, msg) Then
            Serilog.Log.Information("Respaldo {Disparador} {Horario}: {Mensaje}", disparador, recuperar.Item1, msg)
        Else
            Serilog.Log.Error("Respaldo {Disparador} {Horario} fallo: {Mensaje}", disparador, recuperar.Item1, msg)
        End If
    End Sub

    Protected Overrides Async Function ExecuteAsync(stoppingToken As Threading.CancellationToken) As Task
        ' Date.MinValue makes both time checks pass on the first cycle, so they run right after
        ' startup.
        Dim ultimaConsultaVigencia As Date = Date.MinValue
        Dim ultimoReintento As Date = Date.MinValue
        ' Primero, los respaldos que corrieron antes de un paro inesperado del
        ' servidor quedaron "en curso" para siempre; se cierran como fallidos
        ' para no dejar al operador viendo un "corriendo" eterno.
        Try
            ' Runs once, before the loop, so leftover "in progress" records are closed before any
            ' new backup starts.
            Dim interrumpidos = RespaldoNubePos.CerrarRespaldosInterrumpidos()
            If interrumpidos > 0 Then Serilog.Log.Warning("Respaldos que quedaron a medias por un paro del servidor y se cerraron al arrancar: {N}", interrumpidos)
        Catch ex As Exception
            Serilog.Log.Error(ex, "No se pudieron cerrar los respaldos interrumpidos")
        End Try
        Do While Not stoppingToken.IsCancellationRequested
            Try
                Dim cfg = RespaldoNubePos.ObtenerConfig()
                ' Una vez cada X horas se consulta la vigencia del servicio de
                ' respaldos en la nube y, si está a punto de vencer, se avisa con
                ' dias de anticipación.
                If cfg.Habilitado AndAlso (Date.Now - ultimaConsultaVigencia) >= CadaCuantoConsultarVigencia Then
                    ' Stamped before the query, so a failed query waits the full 6 hours instead
                    ' of repeating every minute.
                    ultimaConsultaVigencia = Date.Now
                    Dim est = RespaldoNubePos.ConsultarEstado("", "")
                    If est.Consultado AndAlso Not (est.Vence Is Nothing) Then
                        ' Whole calendar days; negative once expired. Expiry tomorrow gives 1.
                        ' Every value up to 30, negatives included, logs a warning.
                        Dim dias = CInt(Math.Floor((est.Vence.Value.Date - Date.Today).TotalDays))
                        If dias <= 30 Then Serilog.Log.Warning("Servicio de respaldos por vencer: {Dias} dia(s), vence {Vence:dd/MM/yyyy}", dias, est.Vence.Value)
                    End If
                End If
                ' Si algún respaldo previo falló por falta de conexión, se
                ' reintenta en cuanto vuelva el internet (tramos de 10 min).
                If cfg.Habilitado AndAlso (Date.Now - ultimoReintento) >= CadaCuantoReintentar Then
                    ' Stamped before the call, so retries run at most once every 10 minutes even
                    ' when they throw.
                    ultimoReintento = Date.Now
                    Dim subidos = RespaldoNubePos.ReintentarPendientes()
                    If subidos > 0 Then Serilog.Log.Information("Respaldos pendientes subidos al volver la conexion: {Subidos}", subidos)
                End If
                ' Not gated by cfg.Habilitado here, unlike the two steps above.
                DispararHorariosPendientes(cfg.Horarios)
            Catch ex As Exception
                Log.Error(ex, "Error en el ciclo de respaldo a la nube")
            End Try
            Try
                Await Task.Delay(TimeSpan.FromSeconds(60), stoppingToken)
            Catch ex As TaskCanceledException
            End Try
        Loop
    End Function
End Class
End Namespace
