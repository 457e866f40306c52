using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Hosting;
using Serilog;

namespace TELTAREL
{
    //'---------------------------------------------------
    //' RespaldoNubeBackgroundService (TELTAREL)
    //'
    //' Corre los respaldos de la base de datos a la nube en los horarios configurados.
    //' Al arrancar cierra los respaldos que quedaron a medias.
    //'
    //' El ciclo ademas:
    //'   - A mas tardar cada 6 horas consulta la vigencia del servicio de respaldos en la
    //'     nube. Avisa por log cuando faltan 30 dias o menos para vencer.
    //'   - Cada 10 minutos revisa si quedaron pendientes en cola (respaldos que fallaron
    //'     por falta de internet) y los sube en cuanto regresa la conexion.
    //'   - Los horarios que pasaron sin respaldo se anotan como omitidos y se recuperan
    //'     con el respaldo del ultimo horario pasado.
    //'---------------------------------------------------
    public class RespaldoNubeBackgroundService : BackgroundService
    {

        private static readonly TimeSpan CadaCuantoReintentar = TimeSpan.FromMinutes(10);
        private static readonly TimeSpan CadaCuantoConsultarVigencia = TimeSpan.FromHours(6);
        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            try
            {
                // Cleanup runs once, before the loop. If it fails, the error is only logged and
                // the scheduling loop still starts.
                int cerrados = RespaldoNubePos.CerrarRespaldosInterrumpidos();
                if (cerrados > 0)
                {
                    Serilog.Log.Warning("Respaldos que quedaron a medias por un paro del servidor y se cerraron al arrancar: {N}", cerrados);
                }
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "No se pudieron cerrar los respaldos interrumpidos");
            }
            // MinValue makes the first pass run both the expiry check and the retry right away,
            // instead of waiting 6 hours or 10 minutes.
            DateTime ultimoReintento = DateTime.MinValue; 
            DateTime ultimaVigencia = DateTime.MinValue; 
            while (!stoppingToken.IsCancellationRequested) 
            { 
                try 
                { 
                    RespaldoNubePos.RespaldoNubeConfigDTO cfg = RespaldoNubePos.ObtenerConfig(); 
                    // Vigencia del servicio de respaldos (cada 6 horas como mucho): consulta el estado. 
                    if (cfg.Habilitado && DateTime.Now - ultimaVigencia >= CadaCuantoConsultarVigencia) 
                    { 
                        // The timestamp is set before the query, so a query that throws or comes
                        // back unanswered waits the full 6 hours instead of repeating on every
                        // 60-second pass.
                        ultimaVigencia = DateTime.Now; 
                        RespaldoNubePos.RespaldoNubeEstadoDTO estado = RespaldoNubePos.ConsultarEstado("", ""); 
                        if (estado.Consultado) 
                        { 
                            if (estado.Vence.HasValue) 
                            { 
                                // This counts whole calendar days, ignoring the time of day. If
                                // the service expires 30 days from today, the result is 30 and a
                                // warning is logged. An expiry already past gives a negative
                                // number, which also triggers the warning.
                                double diasRestantes = Math.Floor((estado.Vence.Value.Date - DateTime.Today).TotalDays); 
                                if (diasRestantes <= 30) 
                                { 
                                    Serilog.Log.Warning("Servicio de respaldos por vencer: {Dias} dia(s), vence {Vence:dd/MM/yyyy}", (int)diasRestantes, estado.Vence.Value); 
                                } 
                            } 
                        } 
                    } 
                    // Reintento de pendientes (cada 10 minutos como mucho). 
                    if (cfg.Habilitado && DateTime.Now - ultimoReintento >= CadaCuantoReintentar) 
                    { 
                        // This is also stamped before the call, so a retry that throws is not
                        // repeated until 10 minutes have passed.
                        ultimoReintento = DateTime.Now; 
                        int subidos = RespaldoNubePos.ReintentarPendientes(); 
                        if (subidos > 0) 
                        { 
                            Serilog.Log.Information("Respaldos pendientes subidos al volver la conexion: {Subidos}", subidos); 
                        } 
                    } 
                    DispararHorariosPendientes(cfg.Horarios); 
                } 
                catch (Exception ex) 
                { 
                    Serilog.Log.Error(ex, "Error en el ciclo de respaldo a la nube"); 
                } 
                // Duerme de a poco para revisar los horarios (y la cancelacion) en cada vuelta. 
                try 
                { 
                    // The pass repeats every 60 seconds. On cancellation the exception is
                    // swallowed, and the while condition then ends the loop.
                    await Task.Delay(TimeSpan.FromSeconds(60), stoppingToken); 
                } 
                catch (TaskCanceledException) 
                { 
                } 
            } 
        }

        /// <summary>
        /// Only today's slots that have already passed and are not yet in HorariosYaAtendidosHoy
        /// count. The newest of them gets one real backup, and each older one is only logged as
        /// OMITIDO. Slots later today are left for a later pass.
        /// </summary>
        private static void DispararHorariosPendientes(string horarios)
        {
            HashSet<string> atendidosHoy = RespaldoNubePos.HorariosYaAtendidosHoy();
            DateTime ahora = DateTime.Now;
            List<Tuple<string, DateTime>> pasados = new List<Tuple<string, DateTime>>();
            foreach (string h in (horarios ?? "").Split(','))
            {
                string hora = h.Trim();
                TimeSpan ts;
                // The slot must be exactly two-digit hh:mm, so "9:00" is silently ignored.
                // Attended slots are matched against the trimmed text as written.
                if (hora == "" || atendidosHoy.Contains(hora) || !TimeSpan.TryParseExact(hora, @"hh\:mm", System.Globalization.CultureInfo.InvariantCulture, out ts))
                {
                    continue;
                }
                DateTime momento = ahora.Date.Add(ts);
                if (ahora >= momento)
                {
                    pasados.Add(Tuple.Create(hora, momento));
                }
            }
            if (pasados.Count == 0)
            {
                return;
            }
            // The sort is newest first, so index 0 is the slot closest to now.
            pasados.Sort((a, b) => b.Item2.CompareTo(a.Item2));
            Tuple<string, DateTime> ultimoPasado = pasados[0];
            for (int i = 1; i <= pasados.Count - 1; i++)
            {
                RespaldoNubePos.AnotarBitacoraRespaldo("HORARIO", pasados[i].Item1, "OMITIDO", "El servidor no estaba en linea a esa hora. Se recupera con el respaldo de las " + ultimoPasado.Item1 + ".");
            }
            // Being up to 5 minutes late still counts as on time. For a 08:00 slot, running at
            // 08:04 is HORARIO, while running at 08:06 is RECUPERACION.
            bool aLaHora = ahora - ultimoPasado.Item2 <= TimeSpan.FromMinutes(5);
            string discu = aLaHora ? "HORARIO" : "RECUPERACION";
            if (!aLaHora)
            {
                Serilog.Log.Warning("Respaldo de las {Horario} no corrio a su hora (el servidor no estaba en linea); se recupera ahora.", ultimoPasado.Item1);
            }
            string mensaje = "";
            // At most one backup runs per pass, however many slots were missed.
            if (RespaldoNubePos.EjecutarRespaldo(discu, ultimoPasado.Item1, ref mensaje))
            {
                Serilog.Log.Information("Respaldo {Disparador} {Horario}: {Mensaje}", discu, ultimoPasado.Item1, mensaje);
            }
            else
            {
                Serilog.Log.Error("Respaldo {Disparador} {Horario} fallo: {Mensaje}", discu, ultimoPasado.Item1, mensaje);
            }
        }
    }
}
