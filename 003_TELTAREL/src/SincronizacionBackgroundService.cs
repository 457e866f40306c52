/*
 * Runs as a hosted loop that waits 30 seconds after startup and then, on each pass, asks
 * EstaEncendido whether syncing applies before running one SincronizacionAgente.Ciclo.
 * EstaEncendido opens its own connection and turns any failure into "off", so a database outage
 * only puts the loop on the 300-second sleep instead of stopping it. Errors thrown by the cycle
 * are logged and the loop goes on until the host cancels.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Hosting;
using Npgsql;
using Serilog;

namespace TELTAREL
{
    /// <summary>
    /// Sincroniza esta PC con el servidor central. Solo corre cuando el sitio esta
    /// configurado como sucursal; en el central no hace nada. Hace una jala y un push
    /// por ciclo.
    /// </summary>
    public class SincronizacionBackgroundService : BackgroundService
    {
        private const int SegundosDormidoApagado = 300;

        protected override async Task ExecuteAsync(CancellationToken stoppingToken)
        {
            try
            {
                await Task.Delay(TimeSpan.FromSeconds(30), stoppingToken);
            }
            catch (TaskCanceledException)
            {
                return;
            }
            while (!stoppingToken.IsCancellationRequested)
            {
                // Starts at the 300-second sleep, which stays in force when the site is off or the
                // cycle throws.
                int intervalo = SegundosDormidoApagado;
                try
                {
                    int intervaloSitio = 0;
                    if (EstaEncendido(ref intervaloSitio))
                    {
                        ResultadoCicloDTO jalaPush = null;
                        SincronizacionAgente.Ciclo(ref jalaPush);
                        // Only failed cycles that carry a message are logged; successful cycles
                        // log nothing.
                        if (jalaPush != null && !jalaPush.Ok && !string.IsNullOrEmpty(jalaPush.Mensaje))
                        {
                            Log.Information("Sincronizacion: {Mensaje}", jalaPush.Mensaje);
                        }
                        // A 30-second floor applies: a site interval of 10 gives 30, while 120
                        // stays 120.
                        intervalo = Math.Max(30, intervaloSitio);
                    }
                }
                catch (Exception ex)
                {
                    Log.Error(ex, "Error en el ciclo de sincronizacion de sitios");
                }
                try
                {
                    await Task.Delay(TimeSpan.FromSeconds(intervalo), stoppingToken);
                }
                catch (TaskCanceledException)
                {
                    // El host se esta cerrando: salimos.
                }
            }
        }

        private bool EstaEncendido(ref int intervaloSegundos)
        {
            // Set before any check, so every path that returns false leaves it at 300.
            intervaloSegundos = SegundosDormidoApagado;
            try
            {
                using (NpgsqlConnection conn = Conexion.ObtenerConexion())
                {
                    conn.Open();
                    string motivo = "";
                    if (!SincronizacionPos.Activa(conn, ref motivo))
                    {
                        return false;
                    }
                    SitioSyncDTO sitio = SincronizacionPos.SitioLocal(conn);
                    if (sitio == null || sitio.EsCentral)
                    {
                        return false;
                    }
                    SitioSyncDTO central = SincronizacionPos.SitioCentral(conn);
                    if (central == null || string.IsNullOrEmpty(central.UrlCentral))
                    {
                        return false;
                    }
                    // A configured interval of zero or less falls back to 120 seconds.
                    intervaloSegundos = sitio.IntervaloSegundos > 0 ? sitio.IntervaloSegundos : 120;
                    return true;
                }
            }
            catch (Exception)
            {
                // A failure to connect or query counts as sync being off for this pass.
                return false;
            }
        }
    }
}
