// STAND-IN for Meta's WhatsApp Cloud (Graph) API and the Telegram Bot API, the calls that
// 005's WhatsAppPos and TelegramPos make, and for an SMTP server (Smtp.cs):
//   GET  /{version}/{phoneNumberId}?fields=...   the number (ProbarConexion)
//   POST /{version}/{phoneNumberId}/messages      text, template, interactive, document -> messages[0].id
//   POST /{version}/{phoneNumberId}/media         multipart upload -> id
//   GET  /{version}/{mediaId}                     url, mime_type, file_size; GET /media/{id} the bytes
//   POST /bot{token}/sendMessage, GET /bot{token}/getMe, GET /bot{token}/getUpdates?offset=
// Every call needs a token; errors answer in the shape the code reads ({"error":{...}} for Meta,
// {"ok":false,"description"} for Telegram). What it is sent is kept in memory and listed at
//   GET /stub/whatsapp/enviados, GET /stub/telegram/enviados
// and what comes in is made up on request:
//   POST /stub/whatsapp/webhook {"url","secreto","de","texto"}  posts Meta's webhook event for a
//        text message from "de", signed with the App Secret (X-Hub-Signature-256), to the server's url
//   POST /stub/telegram/update {"chat_id","texto","tipo"}        queues an update for getUpdates
// Start: dotnet run --project stubs/mensajeria -- <http port> [smtp port] [smtp user] [smtp password] [mail folder]
// then set TELTAREL_GRAPH_URL and TELTAREL_TELEGRAM_URL to http://127.0.0.1:<http port>.
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;

namespace TELTAREL.Stubs;

public static class Mensajeria
{
    public static readonly ConcurrentQueue<JsonObject> WhatsAppEnviados = new(), TelegramEnviados = new();
    static readonly ConcurrentDictionary<string, (byte[] Bytes, string Tipo)> medios = new();
    static readonly ConcurrentQueue<JsonObject> novedades = new();
    static long siguiente = 1;

    public static async Task Main(string[] args)
    {
        if (args.Length > 1)
            await Smtp.Iniciar(int.Parse(args[1]), args.Length > 2 ? args[2] : "teltarel", args.Length > 3 ? args[3] : "secreto",
                args.Length > 4 ? args[4] : Path.Combine(Path.GetTempPath(), "teltarel-correo"));
        await Crear(args.Length > 0 ? int.Parse(args[0]) : 5093).RunAsync();
    }

    static IResult ErrorMeta(int status, string mensaje, int codigo) =>
        Results.Json(new JsonObject { ["error"] = new JsonObject { ["message"] = mensaje, ["type"] = "OAuthException", ["code"] = codigo } }, statusCode: status);

    /// <summary>
    /// Any non-empty bearer token passes here. The Graph API also checks that the token is valid
    /// and allowed for the number or media it asks for.
    /// </summary>
    static bool ConToken(HttpRequest r) => r.Headers.Authorization.ToString() is var a && a.StartsWith("Bearer ") && a.Length > 7;

    public static WebApplication Crear(int puerto)
    {
        // Development: hosted inside the tests it must not take the server's appsettings.Production.json.
        var b = WebApplication.CreateSlimBuilder(new WebApplicationOptions { EnvironmentName = "Development" });
        b.WebHost.UseUrls("http://127.0.0.1:" + puerto);
        var app = b.Build();

        // ---- WhatsApp Cloud API ----
        app.MapGet("/{version}/{id}", (HttpRequest r, string id) =>
        {
            if (!ConToken(r)) return ErrorMeta(401, "Invalid OAuth access token.", 190);
            if (medios.TryGetValue(id, out var m))
                return Results.Json(new JsonObject { ["id"] = id, ["url"] = $"{r.Scheme}://{r.Host}/media/{id}", ["mime_type"] = m.Tipo, ["file_size"] = m.Bytes.Length });
            // Any id that is not an uploaded media id gets these fixed values, and the fields
            // query is ignored. The Graph API instead answers with the requested fields of that
            // object, or with an error for an id it does not know.
            return Results.Json(new JsonObject { ["id"] = id, ["display_phone_number"] = "+52 55 0000 0000", ["verified_name"] = "Stand-in", ["quality_rating"] = "GREEN" });
        });
        app.MapGet("/media/{id}", (HttpRequest r, string id) =>
            !ConToken(r) ? Results.StatusCode(401) : medios.TryGetValue(id, out var m) ? Results.Bytes(m.Bytes, m.Tipo) : Results.NotFound());
        app.MapPost("/{version}/{phoneId}/messages", async (HttpRequest r, string phoneId) =>
        {
            if (!ConToken(r)) return ErrorMeta(401, "Invalid OAuth access token.", 190);
            var cuerpo = (await JsonNode.ParseAsync(r.Body)) as JsonObject;
            var tipo = cuerpo?["type"]?.ToString();
            if (cuerpo?["messaging_product"]?.ToString() != "whatsapp" || string.IsNullOrEmpty(cuerpo["to"]?.ToString()) || tipo == null || cuerpo[tipo] == null)
                return ErrorMeta(400, "(#100) Invalid parameter", 100);
            // Any non-empty template name is accepted, and its language and parameters are not
            // checked. The Cloud API rejects templates that are not approved for the account.
            if (tipo == "template" && string.IsNullOrEmpty(cuerpo["template"]?["name"]?.ToString()))
                return ErrorMeta(400, "(#132001) Template name does not exist in the translation", 132001);
            var id = "wamid.stub" + Interlocked.Increment(ref siguiente);
            cuerpo["phone_number_id"] = phoneId;
            cuerpo["id"] = id;
            WhatsAppEnviados.Enqueue(cuerpo);
            var to = cuerpo["to"].ToString();
            return Results.Json(new JsonObject
            {
                ["messaging_product"] = "whatsapp",
                ["contacts"] = new JsonArray(new JsonObject { ["input"] = to, ["wa_id"] = to }),
                ["messages"] = new JsonArray(new JsonObject { ["id"] = id })
            });
        });
        app.MapPost("/{version}/{phoneId}/media", async (HttpRequest r) =>
        {
            if (!ConToken(r)) return ErrorMeta(401, "Invalid OAuth access token.", 190);
            var form = await r.ReadFormAsync();
            var archivo = form.Files["file"];
            if (form["messaging_product"] != "whatsapp" || archivo == null) return ErrorMeta(400, "(#100) Invalid parameter", 100);
            using var ms = new MemoryStream();
            await archivo.CopyToAsync(ms);
            var id = "media" + Interlocked.Increment(ref siguiente);
            medios[id] = (ms.ToArray(), archivo.ContentType);
            return Results.Json(new JsonObject { ["id"] = id });
        });
        app.MapGet("/stub/whatsapp/enviados", () => Results.Json(new JsonArray(WhatsAppEnviados.Select(m => m.DeepClone()).ToArray())));
        app.MapPost("/stub/whatsapp/webhook", async (HttpRequest r) =>
        {
            var p = (await JsonNode.ParseAsync(r.Body)).AsObject();
            var evento = new JsonObject
            {
                ["object"] = "whatsapp_business_account",
                ["entry"] = new JsonArray(new JsonObject
                {
                    ["id"] = "waba",
                    ["changes"] = new JsonArray(new JsonObject
                    {
                        ["field"] = "messages",
                        ["value"] = new JsonObject
                        {
                            ["messaging_product"] = "whatsapp",
                            ["contacts"] = new JsonArray(new JsonObject { ["wa_id"] = p["de"]?.ToString() }),
                            ["messages"] = new JsonArray(new JsonObject
                            {
                                ["from"] = p["de"]?.ToString(), ["id"] = "wamid.in" + Interlocked.Increment(ref siguiente),
                                ["timestamp"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds().ToString(), ["type"] = "text",
                                ["text"] = new JsonObject { ["body"] = p["texto"]?.ToString() }
                            })
                        }
                    })
                })
            }.ToJsonString();
            var firma = Convert.ToHexStringLower(HMACSHA256.HashData(Encoding.UTF8.GetBytes(p["secreto"]?.ToString() ?? ""), Encoding.UTF8.GetBytes(evento)));
            using var http = new HttpClient();
            using var req = new HttpRequestMessage(HttpMethod.Post, p["url"].ToString()) { Content = new StringContent(evento, Encoding.UTF8, "application/json") };
            req.Headers.Add("X-Hub-Signature-256", "sha256=" + firma);
            var resp = await http.SendAsync(req);
            return Results.StatusCode((int)resp.StatusCode);
        });

        // ---- Telegram Bot API ----
        IResult ErrorTelegram(int codigo, string descripcion) =>
            Results.Json(new JsonObject { ["ok"] = false, ["error_code"] = codigo, ["description"] = descripcion }, statusCode: codigo);
        // Any token containing a colon is taken as valid, unlike Telegram, which answers 401 for a
        // token it did not issue.
        bool TokenValido(string t) => t.Contains(':');
        app.MapGet("/bot{token}/getMe", (string token) => !TokenValido(token) ? ErrorTelegram(401, "Unauthorized")
            : Results.Json(new JsonObject { ["ok"] = true, ["result"] = new JsonObject { ["id"] = long.Parse(token.Split(':')[0]), ["is_bot"] = true, ["username"] = "bot" + token.Split(':')[0] } }));
        app.MapPost("/bot{token}/sendMessage", async (HttpRequest r, string token) =>
        {
            if (!TokenValido(token)) return ErrorTelegram(401, "Unauthorized");
            var m = (await JsonNode.ParseAsync(r.Body)) as JsonObject;
            if (string.IsNullOrEmpty(m?["chat_id"]?.ToString())) return ErrorTelegram(400, "Bad Request: chat_id is empty");
            // Nothing checks that the chat exists or that the bot may write to it, so Telegram's
            // error for an unknown chat never comes back here.
            if (string.IsNullOrEmpty(m["text"]?.ToString())) return ErrorTelegram(400, "Bad Request: message text is empty");
            m["message_id"] = Interlocked.Increment(ref siguiente);
            TelegramEnviados.Enqueue(m);
            return Results.Json(new JsonObject { ["ok"] = true, ["result"] = new JsonObject { ["message_id"] = m["message_id"].GetValue<long>(), ["chat"] = new JsonObject { ["id"] = m["chat_id"].ToString() }, ["text"] = m["text"].ToString() } });
        });
        // Only offset is read, and limit and timeout are ignored. There is no long polling, and
        // every queued update comes back at once.
        app.MapGet("/bot{token}/getUpdates", (string token, long? offset) =>
        {
            if (!TokenValido(token)) return ErrorTelegram(401, "Unauthorized");
            // An offset confirms (drops) every update below it, as Telegram does.
            while (novedades.TryPeek(out var u) && u["update_id"].GetValue<long>() < (offset ?? 0)) novedades.TryDequeue(out _);
            return Results.Json(new JsonObject { ["ok"] = true, ["result"] = new JsonArray(novedades.Select(u => u.DeepClone()).ToArray()) });
        });
        app.MapGet("/stub/telegram/enviados", () => Results.Json(new JsonArray(TelegramEnviados.Select(m => m.DeepClone()).ToArray())));
        app.MapPost("/stub/telegram/update", async (HttpRequest r) =>
        {
            var p = (await JsonNode.ParseAsync(r.Body)).AsObject();
            var id = Interlocked.Increment(ref siguiente);
            novedades.Enqueue(new JsonObject
            {
                ["update_id"] = id,
                ["message"] = new JsonObject
                {
                    ["message_id"] = id, ["date"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds(), ["text"] = p["texto"]?.ToString(),
                    ["chat"] = new JsonObject { ["id"] = long.Parse(p["chat_id"].ToString()), ["type"] = p["tipo"]?.ToString() ?? "private" }
                }
            });
            return Results.Json(new JsonObject { ["update_id"] = id });
        });
        return app;
    }
}
