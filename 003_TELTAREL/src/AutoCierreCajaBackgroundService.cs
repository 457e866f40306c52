using Microsoft.Extensions.Hosting;
using Serilog;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace TELTAREL
{
    /// <summary>
    /// El cierre diario sin conteo (<see cref="CajaPos.CerrarCajaAutomatica"/>) hay que
    /// dispararlo aunque no se haya abierto la ventana de Caja: si nadie entra al POS un
    /// dia, el corte se perderia. Cada minuto se consultan los turnos que toca cerrar
    /// y se cierran uno por uno.
    /// </summary>
    public class AutoCierreCajaBackgroundService : BackgroundService
    {
        /// <summary>
        /// Seconds between polls; the 60 here matches the one-minute period, and a pass that takes
        /// longer simply pushes the next poll back.
        /// </summary>
        private const int SegundosEntreRevisiones = 60;

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            // Un momento al prender el motor: que termine de levantar los puertos.
            try { await Task.Delay(TimeSpan.FromSeconds(45), stoppingToken); } catch (TaskCanceledException) { }

            while (!stoppingToken.IsCancellationRequested)
            {
                try
                {
                    foreach (var sesionId in CajaPos.ObtenerSesionesParaAutoCierre())
                    {
                        try
                        {
                            // Each turn gets its own try so one failure is logged and the rest of
                            // the list still closes; a failed turn is retried on the next pass if
                            // it is still returned.
                            CajaPos.CerrarCajaAutomatica(sesionId);
                            Log.Information("Cierre automatico de kiosco: turno {Sesion} cerrado sin conteo de efectivo", sesionId);
                        }
                        catch (Exception ex)
                        {
                            Log.Error(ex, "No se pudo cerrar solo el turno {Sesion}", sesionId);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // An error listing the turns skips only this pass; the loop keeps running and
                    // tries again after the delay.
                    Log.Error(ex, "Error revisando los turnos de cierre automatico");
                }

                // Cancellation during the wait is swallowed so shutdown leaves through the loop
                // condition instead of as an exception.
                try { await Task.Delay(TimeSpan.FromSeconds(SegundosEntreRevisiones), stoppingToken); } catch (TaskCanceledException) { }
            }
        }
    }
}
