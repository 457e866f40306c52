// STAND-IN for the maker's portal that 005 calls:
//   the stamp-balance service of TimbresPos (TELTAREL_PORTAL_TIMBRES=http://127.0.0.1:<port>):
//     POST /api/timbres/autorizar {Rfc, Operacion}    may this RFC stamp now? and its balance
//     POST /api/timbres/consumo   {Rfc, Cantidad, IntentoId, ...}  spends stamps (oldest lot to expire first)
//     POST /api/timbres/estado    {Rfcs}               balance and lots per RFC
//   the tax-table package of TablasFiscalesPos (TELTAREL_PORTAL=http://127.0.0.1:<port>):
//     GET  /api/tablas-fiscales   {version, items, sha256} from tablas-fiscales.json in the folder
// Stamps are bought, so like a billing service it starts with none: every RFC is refused until a
// caller (a test) records a purchase with POST /stub/compra {Rfc, Cantidad, Vence}.
// Lots are kept in timbres.json in the folder. Start: dotnet run --project stubs/portal -- <port> <folder>
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace TELTAREL.Stubs;

public static class Portal
{
    public static void Main(string[] args) => Crear(int.Parse(args[0]), args[1]).Run();

    public static WebApplication Crear(int puerto, string carpeta)
    {
        Directory.CreateDirectory(carpeta);
        var archivo = Path.Combine(carpeta, "timbres.json");
        var candado = new object();
        JsonObject Leer() => File.Exists(archivo) ? JsonNode.Parse(File.ReadAllText(archivo)).AsObject() : new JsonObject { ["lotes"] = new JsonArray(), ["intentos"] = new JsonArray() };
        var b = WebApplication.CreateSlimBuilder();
        b.WebHost.UseUrls($"http://127.0.0.1:{puerto}");
        b.Logging.ClearProviders();
        var app = b.Build();
        static string Rfc(JsonNode j) => (j?["Rfc"]?.GetValue<string>() ?? "").Trim().ToUpperInvariant();
        static IEnumerable<JsonNode> Vigentes(JsonObject d, string rfc) => d["lotes"].AsArray()
            .Where(l => l["rfc"].GetValue<string>() == rfc && DateTime.Parse(l["fecha_vence"].GetValue<string>()) >= DateTime.Today)
            .OrderBy(l => l["fecha_vence"].GetValue<string>());
        static object Saldo(JsonObject d, string rfc)
        {
            var lotes = d["lotes"].AsArray().Where(l => l["rfc"].GetValue<string>() == rfc).ToList();
            var vig = Vigentes(d, rfc).Where(l => l["restan"].GetValue<int>() > 0).ToList();
            int disponibles = vig.Sum(l => l["restan"].GetValue<int>()), comprados = lotes.Sum(l => l["comprados"].GetValue<int>());
            int vencidos = lotes.Except(Vigentes(d, rfc)).Sum(l => l["restan"].GetValue<int>());
            return new
            {
                rfc, control_activo = true, controlActivo = true, disponibles, comprados, consumidos = comprados - disponibles - vencidos, vencidos,
                vence = vig.FirstOrDefault()?["fecha_vence"].GetValue<string>(), nivel = disponibles == 0 ? "AGOTADO" : disponibles < 10 ? "BAJO" : "OK",
                alerta = disponibles == 0 ? "Sin timbres disponibles." : "",
                vigentes = vig.Select(l => new { vence = l["fecha_vence"].GetValue<string>(), restan = l["restan"].GetValue<int>() }).ToArray()
            };
        }

        app.MapPost("/api/timbres/autorizar", async (HttpRequest r) =>
        {
            var j = await JsonNode.ParseAsync(r.Body); var rfc = Rfc(j);
            if (rfc == "" || string.IsNullOrWhiteSpace(j?["Serie"]?.GetValue<string>())) return Results.BadRequest(new { mensaje = "Falta el RFC o la serie." });
            lock (candado)
            {
                var d = Leer(); var s = Saldo(d, rfc);
                var hay = Vigentes(d, rfc).Any(l => l["restan"].GetValue<int>() > 0);
                var json = JsonSerializer.SerializeToNode(s).AsObject();
                json["permitido"] = hay;
                json["mensaje"] = hay ? "" : "Sin timbres disponibles para " + rfc + ". Registra la compra en el portal antes de timbrar.";
                return Results.Json(json);
            }
        });

        app.MapPost("/api/timbres/consumo", async (HttpRequest r) =>
        {
            var j = await JsonNode.ParseAsync(r.Body); var rfc = Rfc(j);
            var intento = j?["IntentoId"]?.GetValue<string>() ?? "";
            lock (candado)
            {
                var d = Leer();
                // A report sent twice (same IntentoId) spends once.
                if (intento == "" || !d["intentos"].AsArray().Any(x => x.GetValue<string>() == intento))
                {
                    var cantidad = j?["Cantidad"]?.GetValue<int>() ?? 0;
                    foreach (var l in Vigentes(d, rfc))
                    {
                        var usa = Math.Min(cantidad, l["restan"].GetValue<int>());
                        l["restan"] = l["restan"].GetValue<int>() - usa; cantidad -= usa;
                    }
                    if (intento != "") d["intentos"].AsArray().Add(intento);
                    File.WriteAllText(archivo, d.ToJsonString());
                }
                return Results.Json(Saldo(d, rfc));
            }
        });

        app.MapPost("/api/timbres/estado", async (HttpRequest r) =>
        {
            var j = await JsonNode.ParseAsync(r.Body);
            var rfcs = j?["Rfcs"]?.AsArray().Select(x => x.GetValue<string>().Trim().ToUpperInvariant()).ToList() ?? new List<string>();
            lock (candado)
            {
                var d = Leer();
                return Results.Json(new
                {
                    resumen = rfcs.Select(x => Saldo(d, x)).ToArray(),
                    lotes = d["lotes"].AsArray().Where(l => rfcs.Contains(l["rfc"].GetValue<string>())).Select(l => new
                    {
                        rfc = l["rfc"].GetValue<string>(), fecha_vence = l["fecha_vence"].GetValue<string>(), restan = l["restan"].GetValue<int>(),
                        estado = DateTime.Parse(l["fecha_vence"].GetValue<string>()) >= DateTime.Today ? "VIGENTE" : "VENCIDO"
                    }).ToArray()
                });
            }
        });

        app.MapPost("/stub/compra", async (HttpRequest r) =>
        {
            var j = await JsonNode.ParseAsync(r.Body);
            lock (candado)
            {
                var d = Leer(); var cantidad = j["Cantidad"].GetValue<int>();
                d["lotes"].AsArray().Add(new JsonObject { ["rfc"] = Rfc(j), ["comprados"] = cantidad, ["restan"] = cantidad,
                    ["fecha_vence"] = j["Vence"]?.GetValue<string>() ?? DateTime.Today.AddYears(1).ToString("yyyy-MM-dd") });
                File.WriteAllText(archivo, d.ToJsonString());
                return Results.Json(Saldo(d, Rfc(j)));
            }
        });

        app.MapGet("/api/tablas-fiscales", () =>
        {
            var f = Path.Combine(carpeta, "tablas-fiscales.json");
            if (!File.Exists(f)) return Results.NotFound();
            var paquete = JsonNode.Parse(File.ReadAllText(f)).AsObject();
            var items = paquete["items"].ToJsonString();
            // The fingerprint is over the items exactly as they are sent.
            return Results.Text("{\"version\":" + JsonSerializer.Serialize(paquete["version"]?.GetValue<string>() ?? "") + ",\"items\":" + items +
                ",\"sha256\":\"" + Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(items))).ToLowerInvariant() + "\"}", "application/json");
        });
        return app;
    }
}
