using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using Serilog;

namespace TELTAREL
{
    /// <summary>
    /// Certificado TLS que hace funcionar el "Modo LAN seguro".
    ///
    /// Los navegadores se niegan a guardar datos (localStorage, indexedDB) que vengan
    /// de un origen que no es "potencialmente seguro": HTTPS, o http sobre localhost.
    /// En http://192.168.x.x el storage no existe y el POS no puede persistir nada.
    /// Con esto el servidor escucha HTTPS y cada PC guarda su estado igual que en
    /// localhost.
    ///
    /// El certificado es autofirmado y se genera una vez, en la carpeta de datos. Su
    /// nombre va en lo que la red local conoce: el del equipo y todas sus direcciones
    /// IPv4, asi sirve sea cual sea la IP que tenga el servidor ese dia.
    /// </summary>
    public static class CertificadoLan
    {
        /// Puerto del HTTPS por defecto.
        public const int PuertoHttps = 5443;

        /// <summary>
        /// Puerto HTTPS efectivo de ESTE motor: el de <c>TELTAREL_PUERTO_HTTPS</c> si
        /// es un puerto valido; si no, <see cref="PuertoHttps"/>.
        /// </summary>
        public static int PuertoHttpsEfectivo()
        {
            string env = Environment.GetEnvironmentVariable("TELTAREL_PUERTO_HTTPS");
            // Only 1 to 65535 is accepted; empty, non-numeric, 0 or 70000 all fall back to 5443.
            return !string.IsNullOrWhiteSpace(env) && int.TryParse(env, out int p) && p > 0 && p < 65536
                ? p
                : PuertoHttps;
        }

        /// <summary>Entrega el certificado, emitiendo uno si no hay o si vence pronto.</summary>
        public static X509Certificate2 ObtenerOCrear(string rutaCarpeta)
        {
            string archivo = Path.Combine(rutaCarpeta, "teltarel-lan.pfx");

            if (File.Exists(archivo))
            {
                try
                {
                    var guardado = AbrirPfx(archivo, rutaCarpeta);

                    // Margen de un mes antes del vencimiento: la reemision es invisible
                    // (el usuario solo acepta de nuevo), pero mejor no llegar al corte.
                    if (guardado.NotAfter > DateTime.Now.AddDays(30))
                    {
                        // The same password is used to export in ObtenerOCrear, so files this
                        // class wrote open here.
                        return guardado;
                    }

                    Log.Information("El certificado LAN vence el {Vence}; se vuelve a emitir.", guardado.NotAfter);
                }
                catch (Exception ex)
                {
                    // Ilegible o con otra clave: se emite uno nuevo encima.
                    Log.Warning(ex, "No se pudo leer el certificado LAN guardado; se vuelve a emitir.");
                }
            }

            X509Certificate2 nuevo = Emitir();

            try
            {
                // CreateDirectory does nothing if the folder already exists.
                Directory.CreateDirectory(rutaCarpeta);
                File.WriteAllBytes(archivo, nuevo.Export(X509ContentType.Pfx, ClaveArchivo(rutaCarpeta)));
            }
            catch (Exception ex)
            {
                // Sigue funcionando con el generado en memoria: se reemite en el
                // proximo arranque.
                Log.Warning(ex, "No se pudo guardar el certificado LAN en {Ruta}", archivo);
            }

            // If saving failed, the in-memory certificate is still returned, and a new one with a
            // different key is issued on every start until a save works.
            return nuevo;
        }

        /// <summary>Clave fija con que se guardaba el .pfx antes.</summary>
        private const string _claveArchivo = "<PFX_PASSWORD>";

        /// <summary>
        /// Clave del .pfx: una al azar por instalacion, guardada junto a el
        /// (<c>teltarel-pfx.clave</c>) cifrada con la llave maestra del servidor
        /// (<see cref="SecretosServidor"/>), como la clave de la e.firma.
        /// </summary>
        private static string ClaveArchivo(string rutaCarpeta)
        {
            string ruta = Path.Combine(rutaCarpeta, "teltarel-pfx.clave");
            if (File.Exists(ruta))
            {
                return System.Text.Encoding.UTF8.GetString(SecretosServidor.Descifrar(File.ReadAllBytes(ruta), "teltarel-pfx"));
            }
            string clave = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32));
            Directory.CreateDirectory(rutaCarpeta);
            File.WriteAllBytes(ruta, SecretosServidor.Cifrar(System.Text.Encoding.UTF8.GetBytes(clave), "teltarel-pfx"));
            return clave;
        }

        /// <summary>
        /// Abre el .pfx con <see cref="ClaveArchivo"/>. Uno guardado antes con la clave fija
        /// anterior se abre con ella y se vuelve a guardar con la de la instalacion.
        /// </summary>
        private static X509Certificate2 AbrirPfx(string archivo, string rutaCarpeta)
        {
            string clave = ClaveArchivo(rutaCarpeta);
            try
            {
                return new X509Certificate2(archivo, clave, X509KeyStorageFlags.Exportable);
            }
            catch (CryptographicException)
            {
                var anterior = new X509Certificate2(archivo, _claveArchivo, X509KeyStorageFlags.Exportable);
                File.WriteAllBytes(archivo, anterior.Export(X509ContentType.Pfx, clave));
                return anterior;
            }
        }

        private static X509Certificate2 Emitir()
        {
            var nombres = new SubjectAlternativeNameBuilder();
            nombres.AddDnsName("localhost");
            nombres.AddIpAddress(IPAddress.Loopback);

            // El nombre del equipo tal como lo resuelve la red (DNS/mDNS/NetBIOS).
            string equipo = Dns.GetHostName();
            nombres.AddDnsName(equipo);

            // Addresses are read once at issue time; an IP acquired later is not in the
            // certificate until it is reissued.
            var ips = DireccionesLocales();
            foreach (var ip in ips)
            {
                nombres.AddIpAddress(ip);
            }

            Log.Information("Certificado LAN para: {Equipo}, {Ips}", equipo, string.Join(", ", ips.Select(i => i.ToString())));

            using var rsa = RSA.Create(2048);
            var peticion = new CertificateRequest("CN=TELTAREL LAN", rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);

            // Not a CA: the certificate can only identify this server, not sign others.
            peticion.CertificateExtensions.Add(new X509BasicConstraintsExtension(false, false, 0, false));
            peticion.CertificateExtensions.Add(new X509KeyUsageExtension(
                X509KeyUsageFlags.DigitalSignature | X509KeyUsageFlags.KeyEncipherment, false));
            // The EKU limits the key to TLS server authentication.
            peticion.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension(
                new OidCollection { new Oid("1.3.6.1.5.5.7.3.1") /* serverAuth */ }, false));
            peticion.CertificateExtensions.Add(nombres.Build());

            // NotBefore one day back absorbs clock differences between server and registers;
            // validity is five years.
            var emitido = peticion.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(5));

            // CreateSelfSigned deja la clave en efimero ("ephemeral key"), que no
            // siempre sobrevive al trasiego entre APIs de X509: se vuelve a abrir y
            // se marca como exportable para poder guardarlo en disco.
            return new X509Certificate2(
                emitido.Export(X509ContentType.Pfx, "tmp"),
                "tmp",
                X509KeyStorageFlags.Exportable);
        }

        /// <summary>
        /// IPv4 de los adaptadores activos y no de loopback: las que un cliente en la
        /// misma red puede usar para llegar a este equipo.
        /// </summary>
        public static List<IPAddress> DireccionesLocales()
        {
            var ips = new List<IPAddress>();
            try
            {
                foreach (NetworkInterface red in NetworkInterface.GetAllNetworkInterfaces())
                {
                    if (red.OperationalStatus != OperationalStatus.Up ||
                        red.NetworkInterfaceType == NetworkInterfaceType.Loopback)
                    {
                        continue;
                    }

                    foreach (UnicastIPAddressInformation pa in red.GetIPProperties().UnicastAddresses)
                    {
                        // APIPA (169.254.x.x): el equipo se quedo sin DHCP; no sirve
                        // de nada en el SAN y ensucia el certificado.
                        if (pa.Address.AddressFamily != System.Net.Sockets.AddressFamily.InterNetwork ||
                            pa.Address.ToString().StartsWith("169.254.") ||
                            ips.Contains(pa.Address))
                        {
                            continue;
                        }
                        ips.Add(pa.Address);
                    }
                }
            }
            catch (Exception ex)
            {
                Log.Warning(ex, "No se pudieron enumerar las direcciones locales");
            }
            return ips;
        }
    }
}
