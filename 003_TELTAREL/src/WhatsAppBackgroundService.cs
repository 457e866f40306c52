using System;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Hosting;
using Serilog;

namespace TELTAREL
{
    /// <summary>
    /// Corre en segundo plano: cada 60 segundos drena la cola de WhatsApp y manda los
    /// mensajes pendientes; una vez en cada hora nueva corre el barrido programado.
    /// </summary>
    public class WhatsAppBackgroundService : BackgroundService
    {
        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            // 45 segundos de gracia para terminar de arrancar.
            try
            {
                await Task.Delay(TimeSpan.FromSeconds(45), stoppingToken);
            }
            catch (TaskCanceledException)
            {
                return;
            }
            // Starting at -1 makes the first pass run the sweep, whatever the hour is. Because
            // this value lives only in memory, a restart runs the sweep again within the same
            // hour.
            int horaUltimoBarrido = -1;
            while (!stoppingToken.IsCancellationRequested)
            {
                try
                {
                    // Each pass sends queued messages before the hourly sweep. A failure here does
                    // not stop the sweep.
                    int enviados = WhatsAppPos.DrenarCola(50, false);
                    if (enviados > 0)
                    {
                        Log.Information("WhatsApp: {Enviados} mensaje(s) enviados", enviados);
                    }
                }
                catch (Exception ex)
                {
                    Log.Warning(ex, "WhatsApp: fallo el ciclo de envio");
                }

                // Barrido programado (pagos por vencer / vencidos / cumpleanos):
                // corre una vez en cada hora nueva.
                try
                {
                    // Only the hour number is compared, so the sweep runs on the first pass after
                    // the hour changes. If a long outage happens to end in the same hour as the
                    // last sweep, no sweep runs.
                    int hoyHora = DateTime.Now.Hour;
                    if (hoyHora != horaUltimoBarrido)
                    {
                        // The hour is recorded before the sweep runs, so a sweep that throws is
                        // not retried until the next hour. If CorrerBarrido throws, expiring
                        // conversations is also skipped for that hour.
                        horaUltimoBarrido = hoyHora;
                        WhatsAppProgramadosPos.ResultadoProgramacionDTO resultado = WhatsAppProgramadosPos.CorrerBarrido();
                        if (resultado.PorVencer > 0 || resultado.Vencidos > 0 || resultado.Cumpleanos > 0)
                        {
                            Log.Information("WhatsApp: barrido programado -- {PorVencer} por vencer, {Vencidos} vencidos, {Cumple} cumpleanos", resultado.PorVencer, resultado.Vencidos, resultado.Cumpleanos);
                        }
                        // Tambien en la hora nueva: cerrar las conversaciones
                        // a medias por inactividad.
                        int caducadas = WhatsAppConversacionPos.CaducarConversaciones();
                        if (caducadas > 0)
                        {
                            Log.Information("WhatsApp: {Caducadas} conversacion(es) a medias se cerraron por inactividad", caducadas);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Log.Warning(ex, "WhatsApp: fallo el barrido programado");
                }

                try
                {
                    // On cancellation the exception is swallowed and the while condition ends the
                    // loop.
                    await Task.Delay(TimeSpan.FromSeconds(60), stoppingToken);
                }
                catch (TaskCanceledException)
                {
                    // El host se esta cerrando: salimos del ciclo.
                }
            }
        }
    }
}
