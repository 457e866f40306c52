// STAND-IN for the PAC (CFDI stamping provider) REST API that 005 calls through
// FacturacionElectronicaPos.ObtenerBaseUrl (invoices, global invoices, payment complements,
// carta porte, advances, credit notes), NominaFiscalPos (payroll) and CancelacionFiscalPos:
//   POST /api-lite/csds                     load an issuer's CSD (.cer + encrypted .key + password)
//   POST /api-lite/3/cfdis                  validate, seal with the issuer's CSD and stamp
//   GET  /api/Cfdi/xml/issuedLite/{id}      the stamped XML (Base64 in Content)
//   GET  /api-lite/cfdis/{id}               status (active / pending / canceled)
//   DELETE /api-lite/cfdis/{id}?motive=&uuidReplacement=   cancel
// Refusals answer 400 with {"Message": ...}, which the code shows as it comes.
// It keeps what it stamps in a folder (<Id>.xml and <Id>.estado) that the SAT stand-in reads.
// Start: dotnet run --project stubs/pac -- <port> [folder]; set TELTAREL_PAC_URL=http://127.0.0.1:<port>
using System.Globalization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace TELTAREL.Stubs;

public static class Pac
{
    public static void Main(string[] args) =>
        Crear(args.Length > 0 ? int.Parse(args[0]) : 5091, args.Length > 1 ? args[1] : Path.Combine(Path.GetTempPath(), "teltarel-pac")).Run();

    const string RfcPac = "SPR190613I52";
    static readonly XNamespace Cfdi = "http://www.sat.gob.mx/cfd/4", Tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";
    static readonly Regex RfcValido = new(@"^[A-Z&Ñ]{3,4}\d{6}[A-Z0-9]{3}$");

    public static WebApplication Crear(int puerto, string carpeta)
    {
        Directory.CreateDirectory(carpeta);
        var csds = new Dictionary<string, (X509Certificate2 Cer, RSA Llave)>();
        // The PAC's own certificate: its number goes in NoCertificadoSAT, its key makes SelloSAT.
        var llavePac = RSA.Create(2048);
        var solicitud = new CertificateRequest("CN=" + RfcPac, llavePac, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
        var propio = solicitud.Create(solicitud.SubjectName, X509SignatureGenerator.CreateForRSA(llavePac, RSASignaturePadding.Pkcs1),
            DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(4), Encoding.ASCII.GetBytes("3000100000" + RandomNumberGenerator.GetInt32(100000000, 999999999) + "0"));
        var noCertificadoPac = NumeroCertificado(propio);

        var b = WebApplication.CreateSlimBuilder();
        b.WebHost.UseUrls($"http://127.0.0.1:{puerto}");
        b.Logging.ClearProviders();
        b.Services.ConfigureHttpJsonOptions(o => o.SerializerOptions.PropertyNamingPolicy = null);
        var app = b.Build();
        IResult Rechazo(string m) => Results.Json(new { Message = m }, statusCode: 400);
        // Any Basic credentials whose decoded text holds a colon are accepted. User and password
        // are never checked, unlike a real PAC account.
        bool Autorizado(HttpRequest r) => r.Headers.Authorization.ToString().StartsWith("Basic ")
            && Encoding.UTF8.GetString(Convert.FromBase64String(r.Headers.Authorization.ToString()[6..])).Contains(':');
        string Archivo(string id, string ext) => Path.Combine(carpeta, Path.GetFileName(id) + ext);

        app.MapPost("/api-lite/csds", async (HttpRequest r) =>
        {
            if (!Autorizado(r)) return Results.Unauthorized();
            var j = (await JsonDocument.ParseAsync(r.Body)).RootElement;
            var rfc = Txt(j, "Rfc").ToUpperInvariant();
            X509Certificate2 cer;
            try { cer = X509CertificateLoader.LoadCertificate(Convert.FromBase64String(Txt(j, "Certificate"))); }
            catch (Exception) { return Rechazo("El certificado (.cer) no es valido."); }
            var llave = RSA.Create();
            try { llave.ImportEncryptedPkcs8PrivateKey(Txt(j, "PrivateKeyPassword"), Convert.FromBase64String(Txt(j, "PrivateKey")), out _); }
            catch (Exception) { return Rechazo("La contrasena de la llave privada es incorrecta o la llave (.key) no es valida."); }
            if (!cer.GetRSAPublicKey().ExportSubjectPublicKeyInfo().SequenceEqual(llave.ExportSubjectPublicKeyInfo()))
                return Rechazo("La llave privada no corresponde al certificado.");
            // The certificate is taken if its subject holds the RFC and it has not expired.
            // Nothing checks that SAT issued it, or that it is a CSD rather than another kind of
            // SAT certificate.
            if (!cer.Subject.ToUpperInvariant().Contains(rfc)) return Rechazo($"El certificado no pertenece al RFC {rfc}.");
            if (cer.NotAfter < DateTime.Now) return Rechazo("El certificado esta vencido.");
            lock (csds) csds[rfc] = (cer, llave);
            return Results.Ok(new { Rfc = rfc });
        });

        app.MapPost("/api-lite/3/cfdis", async (HttpRequest r) =>
        {
            if (!Autorizado(r)) return Results.Unauthorized();
            var j = (await JsonDocument.ParseAsync(r.Body)).RootElement;
            var tipo = Txt(j, "CfdiType");
            var emisor = j.GetProperty("Issuer"); var receptor = j.GetProperty("Receiver");
            var rfcE = Txt(emisor, "Rfc");
            (X509Certificate2 Cer, RSA Llave) csd;
            lock (csds) if (!csds.TryGetValue(rfcE, out csd)) return Rechazo($"No hay CSD cargado para el RFC {rfcE}.");
            var faltan = new List<string>();
            if (!"IEPNT".Contains(tipo) || tipo.Length != 1) faltan.Add("CfdiType");
            if (!Regex.IsMatch(Txt(j, "ExpeditionPlace"), @"^\d{5}$")) faltan.Add("ExpeditionPlace");
            // The receiver RFC is checked only for its shape. CFDI 4.0 validation also requires
            // the receiver's RFC, name, regime and postal code to match SAT's taxpayer records,
            // and this stub never refuses on that.
            if (!RfcValido.IsMatch(Txt(receptor, "Rfc"))) faltan.Add("Receiver.Rfc");
            foreach (var c in new[] { "Name", "FiscalRegime", "CfdiUse", "TaxZipCode" }) if (Txt(receptor, c) == "") faltan.Add("Receiver." + c);
            if (Txt(emisor, "FiscalRegime") == "") faltan.Add("Issuer.FiscalRegime");
            var items = j.TryGetProperty("Items", out var its) ? its.EnumerateArray().ToList() : new List<JsonElement>();
            if (tipo is "I" or "E" && items.Count == 0) faltan.Add("Items");
            if (faltan.Count > 0) return Rechazo("La solicitud no es valida: " + string.Join(", ", faltan));

            var fecha = DateTime.Now.AddMinutes(-1).ToString("yyyy-MM-ddTHH:mm:ss");
            var comp = new XElement(Cfdi + "Comprobante", new XAttribute(XNamespace.Xmlns + "cfdi", Cfdi), new XAttribute("Version", "4.0"));
            var folio = Txt(j, "Folio");
            if (folio != "") comp.Add(new XAttribute("Folio", folio));
            comp.Add(new XAttribute("Fecha", fecha), new XAttribute("NoCertificado", NumeroCertificado(csd.Cer)),
                new XAttribute("Certificado", Convert.ToBase64String(csd.Cer.RawData)));
            decimal subtotal = 0, descuento = 0, total = 0;
            var traslados = new Dictionary<(string, string, decimal), (decimal Base, decimal Importe)>();
            var retenciones = new Dictionary<string, decimal>();
            var conceptos = new XElement(Cfdi + "Conceptos");
            foreach (var it in items)
            {
                decimal st = Dec(it, "Subtotal"), desc = Dec(it, "Discount"), imp = 0;
                var con = new XElement(Cfdi + "Concepto", new XAttribute("ClaveProdServ", Txt(it, "ProductCode")), new XAttribute("Cantidad", Dec(it, "Quantity")),
                    new XAttribute("ClaveUnidad", Txt(it, "UnitCode")), new XAttribute("Descripcion", Txt(it, "Description")),
                    new XAttribute("ValorUnitario", Dec(it, "UnitPrice")), new XAttribute("Importe", N(st)), new XAttribute("ObjetoImp", Txt(it, "TaxObject")));
                if (desc != 0) con.Add(new XAttribute("Descuento", N(desc)));
                if (Txt(it, "ProductCode") == "" || Txt(it, "UnitCode") == "") return Rechazo("Concepto sin ClaveProdServ o ClaveUnidad: " + Txt(it, "Description"));
                if (it.TryGetProperty("Taxes", out var taxes))
                {
                    var tr = new XElement(Cfdi + "Traslados"); var re = new XElement(Cfdi + "Retenciones");
                    foreach (var t in taxes.EnumerateArray())
                    {
                        var nombre = Txt(t, "Name"); var exento = nombre == "IVA Exento";
                        var clave = ClaveImpuesto(exento ? "IVA" : nombre);
                        if (clave == null) return Rechazo("Impuesto desconocido: " + nombre);
                        var factor = exento ? "Exento" : t.TryGetProperty("IsQuota", out var q) && q.GetBoolean() ? "Cuota" : "Tasa";
                        decimal bas = Dec(t, "Base"), tasa = Dec(t, "Rate"), importe = Dec(t, "Total");
                        if (!exento && factor == "Tasa" && Math.Abs(Math.Round(bas * tasa, 2) - importe) > 0.01m)
                            return Rechazo($"El importe del impuesto {nombre} ({importe}) no corresponde a la base {bas} por la tasa {tasa}.");
                        if (t.TryGetProperty("IsRetention", out var ir) && ir.GetBoolean())
                        {
                            re.Add(new XElement(Cfdi + "Retencion", new XAttribute("Base", N(bas)), new XAttribute("Impuesto", clave), new XAttribute("TipoFactor", factor), new XAttribute("TasaOCuota", tasa.ToString("0.000000", CultureInfo.InvariantCulture)), new XAttribute("Importe", N(importe))));
                            retenciones[clave] = retenciones.GetValueOrDefault(clave) + importe; imp -= importe;
                        }
                        else
                        {
                            var x = new XElement(Cfdi + "Traslado", new XAttribute("Base", N(bas)), new XAttribute("Impuesto", clave), new XAttribute("TipoFactor", factor));
                            if (!exento) x.Add(new XAttribute("TasaOCuota", tasa.ToString("0.000000", CultureInfo.InvariantCulture)), new XAttribute("Importe", N(importe)));
                            tr.Add(x); var k = (clave, factor, tasa); var a = traslados.GetValueOrDefault(k);
                            traslados[k] = (a.Base + bas, a.Importe + importe); imp += importe;
                        }
                    }
                    con.Add(new XElement(Cfdi + "Impuestos", tr.HasElements ? tr : null, re.HasElements ? re : null));
                }
                if (Math.Abs(st - desc + imp - Dec(it, "Total")) > 0.01m)
                    return Rechazo($"El total del concepto '{Txt(it, "Description")}' ({Dec(it, "Total")}) no es importe - descuento + impuestos ({st - desc + imp}).");
                subtotal += st; descuento += desc; total += st - desc + imp; conceptos.Add(con);
            }
            if (tipo == "P" || tipo == "N" && items.Count == 0)
                conceptos.Add(new XElement(Cfdi + "Concepto", new XAttribute("ClaveProdServ", "84111505"), new XAttribute("Cantidad", "1"), new XAttribute("ClaveUnidad", "ACT"),
                    new XAttribute("Descripcion", tipo == "P" ? "Pago" : "Pago de nomina"), new XAttribute("ValorUnitario", "0"), new XAttribute("Importe", "0"), new XAttribute("ObjetoImp", "01")));
            comp.Add(new XAttribute("SubTotal", N(subtotal)));
            if (descuento != 0) comp.Add(new XAttribute("Descuento", N(descuento)));
            comp.Add(new XAttribute("Moneda", tipo == "P" ? "XXX" : Txt(j, "Currency") is var m && m != "" ? m : "MXN"), new XAttribute("Total", N(total)),
                new XAttribute("TipoDeComprobante", tipo), new XAttribute("Exportacion", Txt(j, "Exportation") is var e && e != "" ? e : "01"), new XAttribute("LugarExpedicion", Txt(j, "ExpeditionPlace")));
            if (Txt(j, "PaymentMethod") != "") comp.Add(new XAttribute("MetodoPago", Txt(j, "PaymentMethod")));
            if (Txt(j, "PaymentForm") != "") comp.Add(new XAttribute("FormaPago", Txt(j, "PaymentForm")));
            if (j.TryGetProperty("GlobalInformation", out var gi))
                comp.Add(new XElement(Cfdi + "InformacionGlobal", new XAttribute("Periodicidad", Txt(gi, "Periodicity")), new XAttribute("Meses", Txt(gi, "Months")), new XAttribute("Año", Txt(gi, "Year"))));
            var relacionados = new List<string>();
            if (j.TryGetProperty("Relations", out var rel))
            {
                var cr = new XElement(Cfdi + "CfdiRelacionados", new XAttribute("TipoRelacion", Txt(rel, "Type")));
                foreach (var u in rel.GetProperty("Cfdis").EnumerateArray()) { relacionados.Add(Txt(u, "Uuid")); cr.Add(new XElement(Cfdi + "CfdiRelacionado", new XAttribute("UUID", Txt(u, "Uuid")))); }
                comp.Add(cr);
            }
            comp.Add(new XElement(Cfdi + "Emisor", new XAttribute("Rfc", rfcE), new XAttribute("Nombre", Txt(emisor, "Name")), new XAttribute("RegimenFiscal", Txt(emisor, "FiscalRegime"))),
                new XElement(Cfdi + "Receptor", new XAttribute("Rfc", Txt(receptor, "Rfc")), new XAttribute("Nombre", Txt(receptor, "Name")), new XAttribute("DomicilioFiscalReceptor", Txt(receptor, "TaxZipCode")),
                    new XAttribute("RegimenFiscalReceptor", Txt(receptor, "FiscalRegime")), new XAttribute("UsoCFDI", Txt(receptor, "CfdiUse"))),
                conceptos);
            if (traslados.Count > 0 || retenciones.Count > 0)
            {
                var imp = new XElement(Cfdi + "Impuestos");
                if (retenciones.Count > 0) imp.Add(new XAttribute("TotalImpuestosRetenidos", N(retenciones.Values.Sum())),
                    new XElement(Cfdi + "Retenciones", retenciones.Select(x => new XElement(Cfdi + "Retencion", new XAttribute("Impuesto", x.Key), new XAttribute("Importe", N(x.Value))))));
                var conImporte = traslados.Where(x => x.Key.Item2 != "Exento").ToList();
                if (conImporte.Count > 0) imp.Add(new XAttribute("TotalImpuestosTrasladados", N(conImporte.Sum(x => x.Value.Importe))));
                if (traslados.Count > 0) imp.Add(new XElement(Cfdi + "Traslados", traslados.Select(x => new XElement(Cfdi + "Traslado", new XAttribute("Base", N(x.Value.Base)),
                    new XAttribute("Impuesto", x.Key.Item1), new XAttribute("TipoFactor", x.Key.Item2),
                    x.Key.Item2 == "Exento" ? null : new XAttribute("TasaOCuota", x.Key.Item3.ToString("0.000000", CultureInfo.InvariantCulture)),
                    x.Key.Item2 == "Exento" ? null : new XAttribute("Importe", N(x.Value.Importe))))));
                comp.Add(imp);
            }
            var complemento = new XElement(Cfdi + "Complemento");
            // The complements the code sends (payments, payroll, carta porte) go into the XML as they come.
            var comps = j.TryGetProperty("Complemento", out var cj) ? cj : default;
            if (Nodo(comps, "Payments") is JsonElement pagos)
            {
                complemento.Add(AXml("Pagos", "http://www.sat.gob.mx/Pagos20", pagos));
                relacionados.AddRange(pagos.EnumerateArray().SelectMany(x => x.GetProperty("RelatedDocuments").EnumerateArray()).Select(d => Txt(d, "Uuid")));
            }
            if (Nodo(comps, "Payroll") is JsonElement nomina)
            {
                // Payroll: the voucher's amounts are the perceptions and other payments less the deductions.
                decimal Suma(string grupo, params string[] campos) => Nodo(nomina, grupo) is JsonElement g && Nodo(g, "Details") is JsonElement d
                    ? d.EnumerateArray().Sum(x => campos.Sum(c => Dec(x, c))) : Nodo(nomina, grupo) is JsonElement a && a.ValueKind == JsonValueKind.Array ? a.EnumerateArray().Sum(x => Dec(x, campos[0])) : 0m;
                subtotal = Suma("Perceptions", "TaxedAmount", "ExemptAmount") + Suma("OtherPayments", "Amount");
                descuento = Suma("Deductions", "Amount"); total = subtotal - descuento;
                var c = conceptos.Elements().First();
                c.SetAttributeValue("ValorUnitario", N(subtotal)); c.SetAttributeValue("Importe", N(subtotal)); if (descuento != 0) c.SetAttributeValue("Descuento", N(descuento));
                comp.SetAttributeValue("SubTotal", N(subtotal)); comp.SetAttributeValue("Total", N(total));
                if (descuento != 0) comp.SetAttributeValue("Descuento", N(descuento));
                complemento.Add(AXml("Nomina", "http://www.sat.gob.mx/nomina12", nomina));
            }
            if (Nodo(j, "CartaPorte31") is JsonElement cp) complemento.Add(AXml("CartaPorte", "http://www.sat.gob.mx/CartaPorte31", cp));
            if (tipo == "N" && !complemento.HasElements) return Rechazo("Un CFDI de nomina necesita el complemento Payroll.");
            if (tipo == "P" && !complemento.HasElements) return Rechazo("Un CFDI de pago necesita el complemento de pagos.");
            // Seal: the issuer's key signs the chain of the voucher's values.
            var sello = Convert.ToBase64String(csd.Llave.SignData(Encoding.UTF8.GetBytes(Cadena(comp)), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1));
            comp.SetAttributeValue("Sello", sello);
            var uuid = Guid.NewGuid().ToString().ToUpperInvariant();
            var timbrado = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");
            var cadenaTfd = $"||1.1|{uuid}|{timbrado}|{RfcPac}|{sello}|{noCertificadoPac}||";
            var selloSat = Convert.ToBase64String(llavePac.SignData(Encoding.UTF8.GetBytes(cadenaTfd), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1));
            complemento.Add(new XElement(Tfd + "TimbreFiscalDigital", new XAttribute(XNamespace.Xmlns + "tfd", Tfd), new XAttribute("Version", "1.1"), new XAttribute("UUID", uuid),
                new XAttribute("FechaTimbrado", timbrado), new XAttribute("RfcProvCertif", RfcPac), new XAttribute("SelloCFD", sello),
                new XAttribute("NoCertificadoSAT", noCertificadoPac), new XAttribute("SelloSAT", selloSat)));
            comp.Add(complemento);
            var id = Convert.ToBase64String(RandomNumberGenerator.GetBytes(15)).Replace('+', '-').Replace('/', '_');
            File.WriteAllText(Archivo(id, ".xml"), new XDocument(new XDeclaration("1.0", "utf-8", null), comp).Declaration + comp.ToString(SaveOptions.DisableFormatting), new UTF8Encoding(false));
            File.WriteAllText(Archivo(id, ".estado"), "active\n" + string.Join(",", relacionados.Where(x => x != "")));
            return Results.Json(new { Id = id, CfdiType = tipo, Folio = folio, Date = fecha, Total = total, Complement = new { TaxStamp = new { Uuid = uuid, Date = timbrado, CfdiSign = sello, SatCertNumber = noCertificadoPac, SatSign = selloSat, RfcProvCertif = RfcPac } } });
        });

        app.MapGet("/api/Cfdi/{formato}/issuedLite/{id}", (string formato, string id, HttpRequest r) =>
        {
            if (!Autorizado(r)) return Results.Unauthorized();
            if (!File.Exists(Archivo(id, ".xml"))) return Results.NotFound(new { Message = "No existe el CFDI " + id });
            if (!formato.Equals("xml", StringComparison.OrdinalIgnoreCase)) return Rechazo("Formato no disponible: " + formato);
            return Results.Json(new { ContentEncoding = "base64", ContentType = "xml", Content = Convert.ToBase64String(File.ReadAllBytes(Archivo(id, ".xml"))) });
        });

        app.MapGet("/api-lite/cfdis/{id}", (string id, HttpRequest r) =>
        {
            if (!Autorizado(r)) return Results.Unauthorized();
            if (!File.Exists(Archivo(id, ".estado"))) return Results.NotFound(new { Message = "No existe el CFDI " + id });
            return Results.Json(new { Id = id, Status = File.ReadAllLines(Archivo(id, ".estado"))[0] });
        });

        app.MapDelete("/api-lite/cfdis/{id}", (string id, string motive, string uuidReplacement, HttpRequest r) =>
        {
            if (!Autorizado(r)) return Results.Unauthorized();
            if (!File.Exists(Archivo(id, ".xml"))) return Results.NotFound(new { Message = "No existe el CFDI " + id });
            if (motive is not ("01" or "02" or "03" or "04")) return Rechazo("Motivo de cancelacion invalido: " + motive);
            if (motive == "01" && string.IsNullOrWhiteSpace(uuidReplacement)) return Rechazo("El motivo 01 requiere el UUID que lo sustituye.");
            var xml = XDocument.Load(Archivo(id, ".xml")).Root;
            var uuid = xml.Descendants(Tfd + "TimbreFiscalDigital").First().Attribute("UUID").Value;
            var estado = File.ReadAllLines(Archivo(id, ".estado"))[0];
            if (estado == "canceled") return Results.Json(new { Id = id, Status = estado });
            // A voucher that another live one relates to stays active; small ones, or those to the
            // general public, cancel at once; the rest wait for the receiver.
            var usado = Directory.GetFiles(carpeta, "*.estado").Any(f => File.ReadAllLines(f) is var l && l[0] != "canceled" && l.Length > 1 && l[1].Contains(uuid) && Path.GetFileNameWithoutExtension(f) != id);
            var rfcR = xml.Element(Cfdi + "Receptor").Attribute("Rfc").Value;
            // Here, cancellation without the receiver's acceptance is granted only for totals up
            // to 1000, the general public RFC, and types N and P. SAT's rules also let egreso and
            // traslado vouchers cancel at once.
            var nuevo = usado ? "active" : decimal.Parse(xml.Attribute("Total").Value, CultureInfo.InvariantCulture) <= 1000m || rfcR == "XAXX010101000" || xml.Attribute("TipoDeComprobante").Value is "N" or "P" ? "canceled" : "pending";
            File.WriteAllLines(Archivo(id, ".estado"), File.ReadAllLines(Archivo(id, ".estado")).Skip(1).Prepend(nuevo));
            return Results.Json(new { Id = id, Status = nuevo, Uuid = uuid });
        });
        return app;
    }

    static JsonElement? Nodo(JsonElement e, string p) => e.ValueKind == JsonValueKind.Object && e.TryGetProperty(p, out var v) && v.ValueKind != JsonValueKind.Null ? v : null;
    static string Txt(JsonElement e, string p) => e.ValueKind == JsonValueKind.Object && e.TryGetProperty(p, out var v) && v.ValueKind != JsonValueKind.Null
        ? (v.ValueKind == JsonValueKind.String ? v.GetString() : v.GetRawText()) : "";
    static decimal Dec(JsonElement e, string p) => decimal.TryParse(Txt(e, p), NumberStyles.Float, CultureInfo.InvariantCulture, out var d) ? d : 0m;
    static string N(decimal d) => d.ToString("0.00", CultureInfo.InvariantCulture);
    static string ClaveImpuesto(string n) => n.ToUpperInvariant() switch { "ISR" => "001", "IVA" => "002", "IEPS" => "003", _ => null };
    // SAT certificate numbers are the serial number's bytes read as ASCII digits; others keep the hex.
    static string NumeroCertificado(X509Certificate2 c) => Regex.IsMatch(c.SerialNumber, "^(3[0-9])+$")
        ? Encoding.ASCII.GetString(Convert.FromHexString(c.SerialNumber)) : c.SerialNumber;
    // Original chain: every attribute value of the voucher in document order, between pipes.
    static string Cadena(XElement comp) => "||" + string.Join("|", comp.DescendantsAndSelf().Where(x => x.Name.LocalName != "Complemento" && x.Ancestors().All(a => a.Name.LocalName != "Complemento"))
        .SelectMany(x => x.Attributes().Where(a => !a.IsNamespaceDeclaration && a.Name.LocalName is not ("Sello" or "Certificado")).Select(a => a.Value.Trim()))) + "||";
    /// <summary>
    /// Element and attribute names are copied from the JSON as they come, and an array's items are
    /// named after its key with trailing s removed. The complement thus follows the request's field
    /// names rather than the SAT complement schemas.
    /// </summary>
    static XElement AXml(string nombre, XNamespace ns, JsonElement e)
    {
        var x = new XElement(ns + nombre);
        if (e.ValueKind == JsonValueKind.Array) { foreach (var i in e.EnumerateArray()) x.Add(AXml(nombre.TrimEnd('s'), ns, i)); return x; }
        foreach (var p in e.EnumerateObject())
            if (p.Value.ValueKind is JsonValueKind.Object or JsonValueKind.Array) x.Add(AXml(p.Name, ns, p.Value));
            else if (p.Value.ValueKind != JsonValueKind.Null) x.SetAttributeValue(p.Name, Txt(e, p.Name));
        return x;
    }
}
