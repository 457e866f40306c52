// STAND-IN for the SAT web services that 005 calls (host set by TELTAREL_SAT_URL):
//   POST /ConsultaCFDIService.svc             CFDI status (ConsultaCfdiSatPos)
//   POST /Autenticacion/Autenticacion.svc     bulk download: WS-Security signed timestamp -> token (DescargaSatPos)
//   POST /SolicitaDescargaService.svc         bulk download request, signed with the e.firma
//   POST /VerificaSolicitudDescargaService.svc  request status and its packages
//   POST /DescargaMasivaService.svc           a package: zip of the CFDI XMLs
//   GET /tramitesyservicios/Paginas/anexo_20.htm and .../documentos/{file}: the Annex 20 page and
//        the catalogue files in documentos/ of the folder (CatalogosSatEndpoints)
//   GET/POST /PTSC/ValidaRFC/...              the RFC validator page (ValidacionSatCaptchaPos):
//        captcha image, then RFC + name + postal code checked against padron.txt (RFC|NAME|CP lines)
// It answers from the CFDIs in the folder the run gives it (the PAC stand-in's folder: <Id>.xml
// plus <Id>.estado with active / pending / canceled), and from padron.txt and captcha.txt there
// (the code its captcha image shows; random digits without it).
// Start: dotnet run --project stubs/sat -- <port> <folder>; set TELTAREL_SAT_URL=http://127.0.0.1:<port>
using System.Globalization;
using System.IO.Compression;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Linq;

namespace TELTAREL.Stubs;

public static class Sat
{
    public static void Main(string[] args) => Crear(int.Parse(args[0]), args[1]).Run();

    const string Wsu = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd";
    const string NsDes = "http://DescargaMasivaTerceros.sat.gob.mx";

    public static WebApplication Crear(int puerto, string carpeta)
    {
        var tokens = new Dictionary<string, string>();
        var solicitudes = new Dictionary<string, List<string>>();
        var b = WebApplication.CreateSlimBuilder();
        b.WebHost.UseUrls($"http://127.0.0.1:{puerto}");
        b.Logging.ClearProviders();
        var app = b.Build();

        IEnumerable<(XElement Xml, string Estado, string Archivo)> Cfdis() => Directory.Exists(carpeta)
            ? Directory.GetFiles(carpeta, "*.xml").Select(f => (XElement.Load(f), File.Exists(Path.ChangeExtension(f, ".estado")) ? File.ReadAllLines(Path.ChangeExtension(f, ".estado"))[0] : "active", f))
            : Enumerable.Empty<(XElement, string, string)>();
        static string A(XElement e, string local, string atributo) => e.DescendantsAndSelf().FirstOrDefault(x => x.Name.LocalName == local)?.Attribute(atributo)?.Value ?? "";
        static IResult Soap(string cuerpo, string encabezado = "") => Results.Text(
            $"<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Header>{encabezado}</s:Header><s:Body>{cuerpo}</s:Body></s:Envelope>", "text/xml; charset=utf-8");
        static IResult Falla(string m) => Results.Text($"<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body><s:Fault><faultcode>s:Client</faultcode><faultstring>{System.Security.SecurityElement.Escape(m)}</faultstring></s:Fault></s:Body></s:Envelope>", "text/xml", statusCode: 500);
        static async Task<XmlDocument> Leer(HttpRequest r) { var d = new XmlDocument { PreserveWhitespace = true }; d.LoadXml(await new StreamReader(r.Body).ReadToEndAsync()); return d; }
        // The RFC of an e.firma is the subject's x500UniqueIdentifier (2.5.4.45).
        static string RfcDe(X509Certificate2 c) => Regex.Match(c.Subject, @"(?:OID\.)?2\.5\.4\.45=([A-Z&Ñ0-9]+)|x500UniqueIdentifier=([A-Z&Ñ0-9]+)") is var m && m.Success ? (m.Groups[1].Value + m.Groups[2].Value) : "";
        // Verifies the enveloped signature of the request node; gives the RFC it was signed with.
        string Firmante(XmlDocument d, string nodo, HttpRequest r)
        {
            var token = Regex.Match(r.Headers.Authorization.ToString(), "access_token=\"([^\"]+)\"").Groups[1].Value;
            string rfcToken;
            // Tokens stay valid for as long as this stub runs, while SAT's bulk-download tokens
            // expire a few minutes after authentication.
            lock (tokens) if (!tokens.TryGetValue(token, out rfcToken)) throw new InvalidOperationException("Token invalido o vencido.");
            var el = (XmlElement)d.GetElementsByTagName(nodo, NsDes)[0];
            var firma = (XmlElement)el.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0] ?? throw new InvalidOperationException("La solicitud no viene firmada.");
            var solo = new XmlDocument { PreserveWhitespace = true }; solo.LoadXml(el.OuterXml);
            var sx = new SignedXml(solo); sx.LoadXml((XmlElement)solo.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0]);
            var cert = sx.KeyInfo.OfType<KeyInfoX509Data>().SelectMany(k => k.Certificates.Cast<X509Certificate2>()).First();
            if (!sx.CheckSignature(cert, true)) throw new InvalidOperationException("El sello de la solicitud no es valido.");
            if (RfcDe(cert) != rfcToken || el.GetAttribute("RfcSolicitante") != rfcToken) throw new InvalidOperationException("El RFC solicitante no corresponde a la e.firma.");
            return rfcToken;
        }

        app.MapPost("/ConsultaCFDIService.svc", async (HttpRequest r) =>
        {
            var d = await Leer(r);
            // The expression goes as printed: ?re=..&rr=..&tt=..&id=..&fe=.. with "&amp;" inside RFCs and
            // the seal's last characters (which may hold '+' or '/') as they are.
            var q = d.GetElementsByTagName("expresionImpresa", "http://tempuri.org/")[0].InnerText.Trim().TrimStart('?').Replace("&amp;", "\u0001").Split('&')
                .Select(p => p.Split('=', 2)).Where(p => p.Length == 2).ToDictionary(p => p[0], p => p[1].Replace("\u0001", "&"));
            string V(string k) => q.TryGetValue(k, out var v) ? v : null;
            var c = Cfdis().FirstOrDefault(x => A(x.Xml, "TimbreFiscalDigital", "UUID").Equals(V("id") ?? "", StringComparison.OrdinalIgnoreCase));
            string codigo = "S - Comprobante obtenido satisfactoriamente.", estado, cancelable = "", estatusCancelacion = "";
            if (c.Xml == null || A(c.Xml, "Emisor", "Rfc") != V("re") || A(c.Xml, "Receptor", "Rfc") != V("rr")
                || !decimal.TryParse(V("tt"), NumberStyles.Float, CultureInfo.InvariantCulture, out var tt) || tt != decimal.Parse(c.Xml.Attribute("Total").Value, CultureInfo.InvariantCulture)
                || !c.Xml.Attribute("Sello").Value.EndsWith(V("fe") ?? "-"))
            { codigo = "N - 602: Comprobante no encontrado."; estado = "No Encontrado"; }
            else
            {
                estado = c.Estado == "canceled" ? "Cancelado" : "Vigente";
                estatusCancelacion = c.Estado switch { "canceled" => "Cancelado sin aceptacion", "pending" => "En proceso", _ => "" };
                // Here only the total and the generic public RFC decide whether a CFDI can be
                // cancelled without acceptance; SAT also allows that in other cases, such as
                // cancellation within a day of issuance or payroll and credit-note CFDIs.
                cancelable = c.Estado == "canceled" ? "No cancelable" : tt <= 1000m || V("rr") == "XAXX010101000" ? "Cancelable sin aceptacion" : "Cancelable con aceptacion";
            }
            return Soap($"<ConsultaResponse xmlns=\"http://tempuri.org/\"><ConsultaResult xmlns:a=\"http://schemas.datacontract.org/2004/07/Sat.Cfdi.Negocio.ConsultaCfdi.Servicio\">" +
                $"<a:CodigoEstatus>{codigo}</a:CodigoEstatus><a:EsCancelable>{cancelable}</a:EsCancelable><a:Estado>{estado}</a:Estado><a:EstatusCancelacion>{estatusCancelacion}</a:EstatusCancelacion></ConsultaResult></ConsultaResponse>");
        });

        app.MapPost("/Autenticacion/Autenticacion.svc", async (HttpRequest r) =>
        {
            var d = await Leer(r);
            var ns = new XmlNamespaceManager(d.NameTable); ns.AddNamespace("u", Wsu);
            ns.AddNamespace("o", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd");
            var cert = X509CertificateLoader.LoadCertificate(Convert.FromBase64String(d.SelectSingleNode("//o:BinarySecurityToken", ns).InnerText));
            var sx = new ConIdWsu(d); sx.LoadXml((XmlElement)d.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)[0]);
            if (!sx.CheckSignature(cert, true)) return Falla("Firma del timestamp no valida.");
            var expira = DateTime.Parse(d.SelectSingleNode("//u:Timestamp/u:Expires", ns).InnerText, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal);
            if (expira < DateTime.UtcNow) return Falla("El timestamp ya vencio.");
            // Any certificate with an RFC and a future expiry date is accepted here; SAT accepts
            // only a valid e.firma it issued itself.
            if (cert.NotAfter < DateTime.Now || RfcDe(cert) == "") return Falla("Certificado vencido o sin RFC.");
            var token = Convert.ToBase64String(Guid.NewGuid().ToByteArray());
            lock (tokens) tokens[token] = RfcDe(cert);
            return Soap($"<AutenticaResponse xmlns=\"http://DescargaMasivaTerceros.gob.mx\"><AutenticaResult>{token}</AutenticaResult></AutenticaResponse>");
        });

        app.MapPost("/SolicitaDescargaService.svc", async (HttpRequest r) =>
        {
            var d = await Leer(r);
            var metodo = d.GetElementsByTagName("Body", "http://schemas.xmlsoap.org/soap/envelope/")[0].FirstChild.LocalName;
            string rfc;
            try { rfc = Firmante(d, "solicitud", r); } catch (InvalidOperationException ex) { return Falla(ex.Message); }
            var s = (XmlElement)d.GetElementsByTagName("solicitud", NsDes)[0];
            var desde = DateTime.Parse(s.GetAttribute("FechaInicial"), CultureInfo.InvariantCulture); var hasta = DateTime.Parse(s.GetAttribute("FechaFinal"), CultureInfo.InvariantCulture);
            // The request's TipoSolicitud is ignored, so a metadata request also gets XML files,
            // unlike SAT, which sends metadata as text files.
            var emitidos = metodo.EndsWith("Emitidos"); var estado = s.GetAttribute("EstadoComprobante");
            var id = Guid.NewGuid().ToString().ToUpperInvariant();
            // The request's CFDIs are those of the folder at the time of the request.
            var archivos = Cfdis().Where(c => A(c.Xml, emitidos ? "Emisor" : "Receptor", "Rfc") == rfc
                && DateTime.Parse(c.Xml.Attribute("Fecha").Value, CultureInfo.InvariantCulture) is var f && f >= desde && f <= hasta
                && (estado == "" || (estado == "Cancelado") == (c.Estado == "canceled"))).Select(c => c.Archivo).ToList();
            lock (solicitudes) solicitudes[id] = archivos;
            return Soap($"<{metodo}Response xmlns=\"{NsDes}\"><{metodo}Result IdSolicitud=\"{id}\" RfcSolicitante=\"{rfc}\" CodEstatus=\"5000\" Mensaje=\"Solicitud Aceptada\"/></{metodo}Response>");
        });

        app.MapPost("/VerificaSolicitudDescargaService.svc", async (HttpRequest r) =>
        {
            var d = await Leer(r);
            try { Firmante(d, "solicitud", r); } catch (InvalidOperationException ex) { return Falla(ex.Message); }
            var id = ((XmlElement)d.GetElementsByTagName("solicitud", NsDes)[0]).GetAttribute("IdSolicitud");
            List<string> archivos;
            lock (solicitudes) solicitudes.TryGetValue(id, out archivos);
            // A request is already finished the first time it is checked, while SAT processes
            // requests asynchronously and often reports them as accepted or in progress before
            // they finish.
            var atributos = archivos == null ? "CodEstatus=\"5004\" EstadoSolicitud=\"5\" CodigoEstadoSolicitud=\"5004\" NumeroCFDIs=\"0\" Mensaje=\"No se encontro la solicitud\""
                : archivos.Count == 0 ? "CodEstatus=\"5000\" EstadoSolicitud=\"5\" CodigoEstadoSolicitud=\"5004\" NumeroCFDIs=\"0\" Mensaje=\"No se encontro la informacion\""
                : $"CodEstatus=\"5000\" EstadoSolicitud=\"3\" CodigoEstadoSolicitud=\"5000\" NumeroCFDIs=\"{archivos.Count}\" Mensaje=\"Solicitud Aceptada\"";
            // Every match goes into a single package, while SAT splits large results into several
            // packages.
            var paquetes = archivos?.Count > 0 ? $"<IdsPaquetes>{id}_01</IdsPaquetes>" : "";
            return Soap($"<VerificaSolicitudDescargaResponse xmlns=\"{NsDes}\"><VerificaSolicitudDescargaResult {atributos}>{paquetes}</VerificaSolicitudDescargaResult></VerificaSolicitudDescargaResponse>");
        });

        app.MapPost("/DescargaMasivaService.svc", async (HttpRequest r) =>
        {
            var d = await Leer(r);
            try { Firmante(d, "peticionDescarga", r); } catch (InvalidOperationException ex) { return Falla(ex.Message); }
            var paquete = ((XmlElement)d.GetElementsByTagName("peticionDescarga", NsDes)[0]).GetAttribute("IdPaquete");
            List<string> archivos;
            lock (solicitudes) solicitudes.TryGetValue(paquete.Split('_')[0], out archivos);
            if (archivos == null || archivos.Count == 0 || !paquete.EndsWith("_01"))
                return Soap($"<RespuestaDescargaMasivaTercerosSalida xmlns=\"{NsDes}\"/>", $"<h:respuesta xmlns:h=\"{NsDes}\" CodEstatus=\"5004\" Mensaje=\"No se encontro el paquete\"/>");
            using var ms = new MemoryStream();
            using (var zip = new ZipArchive(ms, ZipArchiveMode.Create))
                foreach (var f in archivos)
                    using (var s = zip.CreateEntry(A(XElement.Load(f), "TimbreFiscalDigital", "UUID") + ".xml").Open()) s.Write(File.ReadAllBytes(f));
            return Soap($"<RespuestaDescargaMasivaTercerosSalida xmlns=\"{NsDes}\"><Paquete>{Convert.ToBase64String(ms.ToArray())}</Paquete></RespuestaDescargaMasivaTercerosSalida>",
                $"<h:respuesta xmlns:h=\"{NsDes}\" CodEstatus=\"5000\" Mensaje=\"Solicitud Aceptada\"/>");
        });
        // Annex 20: a page that links each catalogue file the run put in documentos/, and the files.
        var documentos = Path.Combine(carpeta, "documentos");
        app.MapGet("/tramitesyservicios/Paginas/anexo_20.htm", () => Results.Content("<html><body>" + string.Concat((Directory.Exists(documentos) ? Directory.GetFiles(documentos) : [])
            .Select(f => $"<a href=\"documentos/{Path.GetFileName(f)}\">{Path.GetFileName(f)}</a>")) + "</body></html>", "text/html"));
        app.MapGet("/tramitesyservicios/Paginas/documentos/{archivo}", (string archivo) =>
            File.Exists(Path.Combine(documentos, Path.GetFileName(archivo))) ? Results.File(Path.Combine(documentos, Path.GetFileName(archivo)), "application/vnd.ms-excel") : Results.NotFound());

        // RFC validator: one session per cookie, each with its captcha code and view state.
        var sesiones = new Dictionary<string, (string Codigo, string Estado)>();
        const string Ruta = "/PTSC/ValidaRFC/";
        string Codigo() => File.Exists(Path.Combine(carpeta, "captcha.txt")) ? File.ReadAllText(Path.Combine(carpeta, "captcha.txt")).Trim() : Random.Shared.Next(10000, 99999).ToString();
        app.MapGet(Ruta + "index.jsf", (HttpContext c) =>
        {
            var id = Guid.NewGuid().ToString("N"); var estado = Guid.NewGuid().ToString("N");
            lock (sesiones) sesiones[id] = (Codigo(), estado);
            c.Response.Cookies.Append("JSESSIONID", id);
            return Results.Content($"<html><body><form id=\"formMain\" name=\"formMain\" method=\"post\" action=\"{Ruta}index.jsf\"><input id=\"formMain:captchaInput\" name=\"formMain:captchaInput\"/>" +
                $"<button id=\"formMain:j_idt14\" name=\"formMain:j_idt14\">Continuar</button><input type=\"hidden\" name=\"javax.faces.ViewState\" value=\"{estado}\"/></form></body></html>", "text/html");
        });
        app.MapPost(Ruta + "captchaReload", (HttpContext c) =>
        {
            lock (sesiones) return sesiones.TryGetValue(c.Request.Cookies["JSESSIONID"] ?? "", out var s) ? Results.Text(Convert.ToBase64String(Png(s.Codigo))) : Results.StatusCode(403);
        });
        app.MapPost(Ruta + "index.jsf", async (HttpContext c) =>
        {
            var f = await c.Request.ReadFormAsync(); var id = c.Request.Cookies["JSESSIONID"] ?? "";
            (string Codigo, string Estado) s;
            lock (sesiones) if (!sesiones.TryGetValue(id, out s) || f["javax.faces.ViewState"] != s.Estado) return Results.StatusCode(403);
            s.Estado = Guid.NewGuid().ToString("N");
            lock (sesiones) sesiones[id] = s;
            string Parcial(string html) => $"<?xml version='1.0' encoding='UTF-8'?><partial-response><changes><update id=\"formMain\"><![CDATA[{html}]]></update>" +
                $"<update id=\"j_id1:javax.faces.ViewState:0\"><![CDATA[{s.Estado}]]></update></changes></partial-response>";
            string Mensaje(string tipo, string m) => $"<span class=\"ui-messages-{tipo}-summary\">{m}</span>";
            var fuente = f["javax.faces.source"].ToString();
            if (fuente == "formMain:j_idt14")
            {
                if (f["formMain:captchaInput"] != s.Codigo) { lock (sesiones) sesiones[id] = (Codigo(), s.Estado); return Results.Text(Parcial(Mensaje("error", "Captcha incorrecto")), "text/xml"); }
                return Results.Text(Parcial("<input id=\"formMain:valRFC\"/><input id=\"formMain:j_idt20_input\" name=\"formMain:j_idt20_input\" type=\"checkbox\"/>"), "text/xml");
            }
            if (fuente == "formMain:j_idt20")
                return Results.Text(Parcial("<input id=\"formMain:valRFC1\"/><input id=\"formMain:nombreContr\"/><input id=\"formMain:codigoContri\"/><button id=\"formMain:consultamasciva\"/>"), "text/xml");
            if (fuente != "formMain:consultamasciva") return Results.StatusCode(400);
            var rfc = f["formMain:valRFC1"].ToString().ToUpperInvariant();
            var padron = File.Exists(Path.Combine(carpeta, "padron.txt")) ? File.ReadAllLines(Path.Combine(carpeta, "padron.txt")).Select(l => l.Split('|')).Where(p => p.Length == 3).ToList() : new List<string[]>();
            var p = padron.FirstOrDefault(x => x[0].Trim().ToUpperInvariant() == rfc);
            var msg = p == null ? "RFC no registrado en el padrón de contribuyentes."
                : !p[1].Trim().Equals(f["formMain:nombreContr"].ToString().Trim(), StringComparison.OrdinalIgnoreCase) || p[2].Trim() != f["formMain:codigoContri"].ToString().Trim()
                    ? "El nombre, denominación o razón social o el código postal no coinciden con el RFC."
                    : "RFC válido, y susceptible de recibir facturas";
            return Results.Text(Parcial($"<div id=\"formMain:messageConsultaRFCExito\">{Mensaje("info", msg)}</div>"), "text/xml");
        });
        return app;
    }

    // The captcha image: the code's digits, drawn with a 3x5 font scaled by 4, as a grey PNG.
    static byte[] Png(string codigo)
    {
        string[] fuente = { "111101101101111", "010110010010111", "111001111100111", "111001111001111", "101101111001001", "111100111001111", "111100111101111", "111001001001001", "111101111101111", "111101111001111" };
        int ancho = codigo.Length * 16 + 8, alto = 28;
        var crudo = new byte[alto * (ancho + 1)];
        for (int y = 0; y < alto; y++)
        {
            crudo[y * (ancho + 1)] = 0;
            for (int x = 0; x < ancho; x++)
            {
                int i = (x - 4) / 16, cx = ((x - 4) % 16) / 4, cy = (y - 4) / 4;
                bool tinta = x >= 4 && i < codigo.Length && cx < 3 && y >= 4 && cy < 5 && char.IsDigit(codigo[i]) && fuente[codigo[i] - '0'][cy * 3 + cx] == '1';
                crudo[y * (ancho + 1) + 1 + x] = tinta ? (byte)0 : (byte)255;
            }
        }
        using var ms = new MemoryStream();
        ms.Write(new byte[] { 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A });
        void Trozo(string tipo, byte[] datos)
        {
            var t = Encoding.ASCII.GetBytes(tipo);
            ms.Write(BitConverter.GetBytes(System.Buffers.Binary.BinaryPrimitives.ReverseEndianness(datos.Length)));
            ms.Write(t); ms.Write(datos);
            ms.Write(BitConverter.GetBytes(System.Buffers.Binary.BinaryPrimitives.ReverseEndianness(System.IO.Hashing.Crc32.HashToUInt32(t.Concat(datos).ToArray()))));
        }
        var ihdr = new byte[13];
        System.Buffers.Binary.BinaryPrimitives.WriteInt32BigEndian(ihdr, ancho); System.Buffers.Binary.BinaryPrimitives.WriteInt32BigEndian(ihdr.AsSpan(4), alto);
        ihdr[8] = 8; ihdr[9] = 0;
        Trozo("IHDR", ihdr);
        using (var z = new MemoryStream()) { using (var zs = new ZLibStream(z, CompressionLevel.Optimal)) zs.Write(crudo); Trozo("IDAT", z.ToArray()); }
        Trozo("IEND", Array.Empty<byte>());
        return ms.ToArray();
    }

    // The WS-Security timestamp is referenced by its wsu:Id.
    sealed class ConIdWsu(XmlDocument d) : SignedXml(d)
    {
        public override XmlElement GetIdElement(XmlDocument documento, string id) =>
            base.GetIdElement(documento, id) ?? documento.SelectNodes("//*").Cast<XmlElement>().FirstOrDefault(e => e.GetAttribute("Id", Wsu) == id);
    }
}
