using System;
using System.Collections.Generic;
using System.IO;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace TELTAREL
{
    /// <summary>
    /// La bascula es de la CAJA, no de la terminal.
    ///
    /// Su configuracion vive en el servidor, en su app.json (<see cref="Conexion.RutaConfigPropia"/>),
    /// bajo <c>"Bascula"</c>. Como todas las cajas hablan con el mismo servidor, una sola
    /// configuracion vale para todas.
    ///
    /// Si el servidor no tiene bascula todavia, se responde con la configuracion por
    /// defecto (sin puerto).
    /// </summary>
    public static class BasculaServerPos
    {
        public static string RutaConfiguracion => Conexion.RutaConfigPropia;

        public class ConfiguracionBasculaServidor
        {
            public string Puerto { get; set; }
            public int BaudRate { get; set; }
            /// Nombre del protocolo (<c>BasculaPos.ProtocoloBascula</c>); se parsea al conectar.
            public string Protocolo { get; set; }
            /// Caja a la que esta conectada FISICAMENTE la bascula. Sin esto no se entrega
            /// peso: la bascula podria contestarle a la caja equivocada.
            public int CajaId { get; set; }

            public ConfiguracionBasculaServidor()
            {
                Puerto = "";
                BaudRate = 9600;
                Protocolo = "Torrey";
                CajaId = 0;
            }
        }

        public class EstadoBasculaDTO
        {
            public bool Configurada { get; set; }
            public bool Conectada { get; set; }
            public string Puerto { get; set; }
            public int BaudRate { get; set; }
            public string Protocolo { get; set; }
            public int CajaId { get; set; }
            public List<string> PuertosDisponibles { get; set; }
            public string RutaConfiguracion { get; set; }
            public string Advertencia { get; set; }
        }

        public class PesoDTO
        {
            public decimal Peso { get; set; }
            public bool Estable { get; set; }
        }

        public static ConfiguracionBasculaServidor LeerConfiguracion()
        {
            var cfg = new ConfiguracionBasculaServidor();

            try
            {
                if (!File.Exists(RutaConfiguracion))
                {
                    return cfg;
                }

                JsonObject raiz = JsonNode.Parse(File.ReadAllText(RutaConfiguracion)) as JsonObject;
                if (raiz?["Bascula"] is not JsonObject b)
                {
                    // Sin seccion Bascula: se queda la configuracion por defecto.
                    return cfg;
                }

                // Missing keys and JSON null both read as "" after trimming, so absent and blank
                // are treated alike.
                string v(string clave) => (b[clave]?.ToString() ?? "").Trim();

                cfg.Puerto = v("Puerto");

                // A missing, non-numeric, zero or negative BaudRate keeps the default 9600.
                if (int.TryParse(v("BaudRate"), out int baud) && baud > 0)
                {
                    cfg.BaudRate = baud;
                }

                if (v("Protocolo") != "")
                {
                    // Se valida al conectar (Enum.TryParse), no aqui.
                    cfg.Protocolo = v("Protocolo");
                }

                // Negative values keep 0; 0 means no register is assigned, and LeerPeso refuses to
                // weigh with it.
                if (int.TryParse(v("CajaId"), out int caja) && caja >= 0)
                {
                    cfg.CajaId = caja;
                }
            }
            catch (Exception ex)
            {
                // Config dañada: se responde "nada configurado" en vez de tumbar todo
                // el arranque del servidor por la bascula.
                _ = ex;
            }

            return cfg;
        }

        public static void GuardarConfiguracion(ConfiguracionBasculaServidor c)
        {
            // Se lee el JSON entero y se re-escribe solo la seccion Bascula:
            // Conexion tambien vive ahi y no se puede tocar desde aqui.
            JsonObject raiz = null;

            if (File.Exists(RutaConfiguracion))
            {
                raiz = JsonNode.Parse(File.ReadAllText(RutaConfiguracion)) as JsonObject;
            }

            // A non-object file is replaced by a fresh object, which drops whatever
            // else it held; an unreadable file makes the save fail instead.
            raiz ??= new JsonObject();

            var b = new JsonObject
            {
                ["Puerto"] = (c.Puerto ?? "").Trim(),
                ["BaudRate"] = c.BaudRate.ToString(),
                ["Protocolo"] = (c.Protocolo ?? "Torrey").Trim(),
                ["CajaId"] = c.CajaId.ToString()
            };

            raiz["Bascula"] = b;

            string json = raiz.ToJsonString(new JsonSerializerOptions { WriteIndented = true });

            // Se escribe a un temporal y se reemplaza el archivo, sin respaldo.
            string temporal = RutaConfiguracion + ".nuevo";
            // Writing a sibling temp file first means a crash mid-write leaves the old app.json
            // intact; Replace or Move then swaps it in.
            File.WriteAllText(temporal, json);
            if (File.Exists(RutaConfiguracion))
            {
                // The null backup argument means the previous contents are not kept anywhere.
                File.Replace(temporal, RutaConfiguracion, null);
            }
            else
            {
                File.Move(temporal, RutaConfiguracion);
            }

            // Por si habia una conexion con la configuracion anterior: la proxima
            // lectura de peso vuelve a abrir con la nueva.
            try { BasculaPos.Desconectar(); } catch (Exception ex) { _ = ex; }
        }

        public static EstadoBasculaDTO Estado()
        {
            var cfg = LeerConfiguracion();

            var puertos = new List<string>();
            // A failure listing ports leaves the list empty, which also suppresses the
            // port-not-found warning below.
            try { puertos.AddRange(BasculaPos.ListarPuertosDisponibles()); } catch (Exception ex) { _ = ex; }

            string advertencia = "";
            if (cfg.Puerto == "")
            {
                advertencia = "Este equipo no tiene bascula configurada.";
            }
            else if (cfg.CajaId <= 0)
            {
                advertencia = "La bascula no esta asignada a ninguna caja, y sin eso no entrega peso: el peso se cobra, y una bascula que no sabe de quien es podria contestarle a la caja equivocada.";
            }
            else if (puertos.Count > 0 && !puertos.Contains(cfg.Puerto))
            {
                advertencia = $"El puerto configurado ({cfg.Puerto}) no aparece entre los que ve este equipo. Revisa que la bascula este encendida y conectada.";
            }

            return new EstadoBasculaDTO
            {
                Configurada = cfg.Puerto != "",
                Conectada = BasculaPos.Conectado,
                Puerto = cfg.Puerto,
                BaudRate = cfg.BaudRate,
                Protocolo = cfg.Protocolo,
                CajaId = cfg.CajaId,
                PuertosDisponibles = puertos,
                RutaConfiguracion = RutaConfiguracion,
                Advertencia = advertencia
            };
        }

        /// Abre la bascula con la configuracion del servidor y entrega el peso.
        /// Lo que no se pudo hacer se explica en español.
        public static PesoDTO LeerPeso(int cajaId)
        {
            var cfg = LeerConfiguracion();

            if (cfg.Puerto == "")
            {
                throw new InvalidOperationException("Este equipo no tiene bascula configurada. Se configura en Sistema > Bascula del servidor.");
            }

            // Sin caja asignada no hay pesada. El peso se le entrega a una caja, y
            // sin este control la bascula de una caja podia contestarle a otra.
            if (cfg.CajaId <= 0)
            {
                throw new InvalidOperationException("La bascula de este equipo no esta asignada a ninguna caja. Se asigna en Sistema > Bascula del servidor, y sin eso no se entrega peso a nadie.");
            }
            // Checked after the server-side assignment so a missing server setting is reported
            // before a bad request.
            if (cajaId <= 0)
            {
                throw new InvalidOperationException("No se dijo para que caja se pide el peso.");
            }
            // Only the register whose id matches the configured CajaId gets a weight; e.g. scale
            // on register 2, request from register 3 is refused.
            if (cfg.CajaId != cajaId)
            {
                throw new InvalidOperationException($"La bascula conectada a este equipo es la de la caja {cfg.CajaId}, no la de esta caja. Captura el peso a mano o usa la caja que tiene la bascula enfrente.");
            }

            // The result is ignored: an unknown protocol name leaves the enum at its default value
            // rather than failing.
            Enum.TryParse(cfg.Protocolo, out BasculaPos.ProtocoloBascula protocolo);

            if (!BasculaPos.Conectado)
            {
                try
                {
                    BasculaPos.Conectar(cfg.Puerto, cfg.BaudRate, protocolo);
                }
                catch (Exception ex)
                {
                    throw new InvalidOperationException($"No se pudo abrir el puerto {cfg.Puerto}: {ex.Message}");
                }
            }

            // Waits up to 2000 ms for a reading; null means no answer in that time.
            LecturaBascula lectura = BasculaPos.LeerPesoSincrono(2000);
            if (lectura is null)
            {
                // Una conexion que no contesta no es una conexion: la siguiente
                // lectura debe volver a abrir, por si la bascula se movio de puerto
                // o estaba apagada.
                try { BasculaPos.Desconectar(); } catch (Exception ex) { _ = ex; }
                throw new InvalidOperationException($"La bascula no contesto. Revisa que este encendida y conectada a {cfg.Puerto}.");
            }

            // The stable flag is passed through; the caller decides whether to charge an unstable
            // weight.
            return new PesoDTO { Peso = lectura.Peso, Estable = lectura.Estable };
        }
    }
}
