using System;
using System.Data;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json.Nodes;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Builder;
using Npgsql;
using Serilog;

namespace TELTAREL
{
    // Webhook de WhatsApp Cloud API. META lo llama para DAR DE ALTA el webhook:
    // un GET con el token de verificacion que nosotros pusimos en la pantalla de
    // configuracion y que tiene que ser igual. Despues META nos manda, por este
    // mismo endpoint, cada mensaje que llegue a la linea y cada cambio de estado
    // (enviado, entregado, leido, fallido).
    //
    // El evento no dice a cual empresa de TELTAREL pertenece, asi que leemos la
    // firma X-Hub-Signature-256 de la cabecera, que se hace con la App Secret, y
    // probamos contra las empresas que tienen WhatsApp habilitado; la que
    // coincida es la dueña. Si ninguna coincide el evento se tira. Siempre se
    // devuelve 200 para que Meta no reintente el evento.
    public static class WhatsAppWebhookEndpoints
    {
        public static void Mapear(WebApplication app)
        {
            app.MapGet("/api/whatsapp/webhook", (HttpContext ctx) =>
            {
                string modo = ctx.Request.Query["hub.mode"].ToString();
                string token = ctx.Request.Query["hub.verify_token"].ToString();
                string challenge = ctx.Request.Query["hub.challenge"].ToString();

                // Only a subscribe request with a non-blank token goes to the database; anything
                // else gets 403 with no query.
                if (modo != "subscribe" || string.IsNullOrWhiteSpace(token)) return Results.StatusCode(403);

                // Lo contestamos solo si el token de quien nos llama es uno de los
                // que tenemos guardados.
                if (!TokenDeVerificacionValido(token))
                {
                    Serilog.Log.Warning("WhatsApp: alguien intento dar de alta el webhook con un verify token que no es el nuestro");
                    return Results.StatusCode(403);
                }

                // The challenge is echoed back as plain text unchanged; that echo is what
                // completes the subscription.
                return Results.Text(challenge, "text/plain");
            });

            app.MapPost("/api/whatsapp/webhook", async (HttpContext ctx) =>
            {
                string cuerpo;
                using (var reader = new StreamReader(ctx.Request.Body, Encoding.UTF8))
                {
                    cuerpo = await reader.ReadToEndAsync();
                }

                string firma = ctx.Request.Headers["X-Hub-Signature-256"].ToString();
                // A return of 0 means no owner: missing or malformed header, no matching secret,
                // or a database error while checking.
                int empresaId = EmpresaDeLaFirma(cuerpo, firma);
                // Still answers 200 so the sender does not keep retrying an event no company can
                // claim.
                if (empresaId == 0)
                {
                    // Sin dueño no hay con que validar el evento: se descarta.
                    Serilog.Log.Warning("WhatsApp: llego un evento al webhook con firma invalida o sin app secret configurado; se descarta");
                    return Results.Ok();
                }

                try
                {
                    Procesar(empresaId, cuerpo);
                }
                catch (Exception ex)
                {
                    // Se traga el error y devolvemos 200: si no, Meta reintenta el
                    // mismo evento hasta que entre bien.
                    Serilog.Log.Error(ex, "WhatsApp: error procesando un evento del webhook");
                }
                return Results.Ok();
            });
        }

        private static bool TokenDeVerificacionValido(string token)
        {
            try
            {
                using (var conn = Conexion.ObtenerConexion())
                {
                    conn.Open();
                    // The verify_token <> '' condition keeps a stored empty token from matching.
                    using (var cmd = new NpgsqlCommand("SELECT 1 FROM wha_config WHERE verify_token=@t AND verify_token <> ''", conn))
                    {
                        cmd.Parameters.AddWithValue("@t", token);
                        return cmd.ExecuteScalar() != null;
                    }
                }
            }
            catch (Exception ex)
            {
                Serilog.Log.Warning(ex, "WhatsApp: no se pudo validar el verify token");
                // A database failure rejects the subscription rather than letting it through.
                return false;
            }
        }

        // La empresa dueña se encuentra probando la firma del evento contra la
        // App Secret de cada empresa que tenga el módulo habilitado. Si ninguna
        // coincide el evento se descarta. Meta firma siempre con la App Secret,
        // así que una coincidencia basta para identificar a la dueña.
        private static int EmpresaDeLaFirma(string cuerpo, string firma)
        {
            if (string.IsNullOrWhiteSpace(firma) || !firma.StartsWith("sha256=", StringComparison.OrdinalIgnoreCase)) return 0;

            byte[] recibida;
            // Strips the 7-character "sha256=" prefix. FromHexString throws on odd length or
            // non-hex characters, which is treated as no owner.
            try { recibida = Convert.FromHexString(firma.Substring(7)); }
            catch (Exception) { return 0; }

            try
            {
                using (var conn = Conexion.ObtenerConexion())
                {
                    conn.Open();
                    var ids = new System.Collections.Generic.List<int>();
                    // Only companies with the module enabled are tried; a disabled company's
                    // events are dropped even with a valid signature.
                    using (var cmd = new NpgsqlCommand("SELECT empresa_id FROM wha_config WHERE habilitado=true", conn))
                    using (var dr = cmd.ExecuteReader())
                    {
                        // Las empresas con WhatsApp habilitado. Se leen todas y se cierra
                        // el lector antes de pedir la config de cada una: la conexion
                        // solo admite un lector abierto a la vez.
                        while (dr.Read()) ids.Add(dr.GetInt32(0));
                    }

                    // The HMAC is computed over the raw body exactly as read, re-encoded as UTF-8;
                    // parsing and re-serializing the JSON first would change the bytes and no
                    // signature would match.
                    byte[] datos = Encoding.UTF8.GetBytes(cuerpo);
                    foreach (int id in ids)
                    {
                        WhatsAppPos.ConfigInterna cfg = WhatsAppPos.LeerConfigInterna(conn, id);
                        // A company with no App Secret configured can never own an event; skipping
                        // it avoids hashing with an empty key.
                        if (cfg.AppSecret == "") continue;
                        using (var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(cfg.AppSecret)))
                        {
                            byte[] calculada = hmac.ComputeHash(datos);
                            // The length check runs first because FixedTimeEquals returns false
                            // for spans of different length; a header with a short or long hex
                            // value simply matches no company. The first company whose secret
                            // reproduces the signature is returned, so if two companies share an
                            // App Secret the one read first wins.
                            if (calculada.Length == recibida.Length && CryptographicOperations.FixedTimeEquals(calculada, recibida)) return id;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Serilog.Log.Warning(ex, "WhatsApp: no se pudo verificar la firma del webhook");
            }
            return 0;
        }

        private static void Procesar(int empresaId, string cuerpo)
        {
            // Invalid JSON throws here and is caught by the POST handler, which still answers 200.
            var raiz = JsonNode.Parse(cuerpo) as JsonObject;
            if (raiz == null) return;
            var entries = raiz["entry"] as JsonArray;
            if (entries == null) return;
            foreach (var entryNodo in entries)
            {
                var entry = entryNodo as JsonObject;
                var changes = entry?["changes"] as JsonArray;
                if (changes == null) continue;
                foreach (var changeNodo in changes)
                {
                    var value = (changeNodo as JsonObject)?["value"] as JsonObject;
                    if (value == null) continue;
                    // Messages and statuses are both checked on every value; each handler returns
                    // early when its array is missing.
                    ProcesarMensajes(empresaId, value);
                    ProcesarEstados(empresaId, value);
                }
            }
        }

        private static void ProcesarMensajes(int empresaId, JsonObject valor)
        {
            var mensajes = valor["messages"] as JsonArray;
            if (mensajes == null) return;

            foreach (var nodo in mensajes)
            {
                var msg = nodo as JsonObject;
                if (msg == null) continue;
                // The sender is normalized with "52" as default country code; a number that
                // normalizes to empty is skipped entirely, with nothing logged or stored.
                string de = WhatsAppPos.NormalizarTelefono(WhatsAppPos.TextoJson(msg, "from"), "52");
                if (de == "") continue;

                string tipo = WhatsAppPos.TextoJson(msg, "type");
                string waId = WhatsAppPos.TextoJson(msg, "id");
                string texto = "";
                string replyId = "";
                string mediaId = "";
                switch (tipo)
                {
                    // Lo que el cliente escribe a mano.
                    case "text":
                        texto = WhatsAppPos.TextoJson(msg["text"] as JsonObject, "body");
                        break;
                    // Responder un boton o una lista: el texto es la etiqueta que vio
                    // el cliente, el id es lo que programamos al armar el menu.
                    case "interactive":
                        var iact = msg["interactive"] as JsonObject;
                        var br = iact?["button_reply"] as JsonObject;
                        var lr = iact?["list_reply"] as JsonObject;
                        // When both reply kinds are present the button reply wins; replyId is the
                        // id set when the menu was built, while texto is the label shown.
                        if (br != null) { replyId = WhatsAppPos.TextoJson(br, "id"); texto = WhatsAppPos.TextoJson(br, "title"); }
                        else if (lr != null) { replyId = WhatsAppPos.TextoJson(lr, "id"); texto = WhatsAppPos.TextoJson(lr, "title"); }
                        break;
                    // Boton de una plantilla.
                    case "button":
                        texto = WhatsAppPos.TextoJson(msg["button"] as JsonObject, "text");
                        break;
                    case "document":
                        var doc = msg["document"] as JsonObject;
                        mediaId = WhatsAppPos.TextoJson(doc, "id");
                        texto = WhatsAppPos.TextoJson(doc, "filename");
                        break;
                    case "image":
                        texto = "[imagen]";
                        break;
                    default:
                        // Unhandled types are stored as "[type]" so the log still shows something
                        // was received; with no type field the text becomes "[]".
                        texto = "[" + tipo + "]";
                        break;
                }

                try
                {
                    using (var conn = Conexion.ObtenerConexion())
                    {
                        conn.Open();
                        // Un mensaje que venga de un anuncio abre la ventana de
                        // respuestas de 72 horas; el resto, la de 24.
                        int horas = EsEntradaGratuita(valor) ? 72 : 24;
                        // The window is opened and the message stored before the conversation is
                        // handled, so the reply logic sees the window already open. A failure here
                        // or in the conversation only skips this message; the loop goes on with
                        // the rest.
                        WhatsAppPos.AbrirVentana(conn, empresaId, de, horas, horas == 72 ? "CTWA" : "ORGANICA");
                        WhatsAppPos.RegistrarMensaje(conn, empresaId, "ENTRADA", de, waId, tipo, texto, "RECIBIDO");
                    }
                    // Despues de dejar el mensaje registrado, se atiende la conversacion.
                    WhatsAppConversacionPos.Procesar(empresaId, de, texto, replyId, mediaId);
                }
                catch (Exception ex)
                {
                    Serilog.Log.Error(ex, "WhatsApp: error atendiendo el mensaje entrante de {Telefono}", de);
                }
            }
        }

        private static bool EsEntradaGratuita(JsonObject valor)
        {
            var messages = valor["messages"] as JsonArray;
            if (messages == null || messages.Count == 0) return false;
            var m = messages[0] as JsonObject;
            return m?["referral"] is JsonObject;
        }

        private static void ProcesarEstados(int empresaId, JsonObject valor)
        {
            var statuses = valor["statuses"] as JsonArray;
            if (statuses == null) return;

            using (var conn = Conexion.ObtenerConexion())
            {
                conn.Open();
                // Rates are read once per request and shared by every status in it.
                System.Collections.Generic.Dictionary<string, decimal> tarifas = WhatsAppEventosPos.LeerTarifas(conn);
                foreach (var nodo in statuses)
                {
                    var st = nodo as JsonObject;
                    if (st == null) continue;
                    string waId = WhatsAppPos.TextoJson(st, "id");
                    // Uppercased so Traducir matches regardless of case; an unknown or missing
                    // status falls to ENVIADO, rank 1.
                    string estadoMeta = WhatsAppPos.TextoJson(st, "status").ToUpperInvariant();
                    // The id is required to find the queued row; statuses without one are skipped.
                    if (waId == "") continue;

                    // La cobranza del mensaje viaja dentro del cambio de estado:
                    // de ahi sale la categoria y el costo de cada mensaje.
                    string categoria = "";
                    bool facturable = true;
                    var pricing = st["pricing"] as JsonObject;
                    if (pricing != null)
                    {
                        categoria = WhatsAppPos.TextoJson(pricing, "category").ToUpperInvariant();
                        string fact = WhatsAppPos.TextoJson(pricing, "billable");
                        // Any billable value other than "false" (any case) counts as billable; a
                        // missing pricing object or field also leaves it billable.
                        if (fact != "") facturable = !fact.Equals("false", StringComparison.OrdinalIgnoreCase);
                    }
                    decimal costo = 0;
                    // Cost stays 0 when the event says billable=false, has no category, or the
                    // category is not in the rate table; with 0 the UPDATE keeps the stored cost.
                    if (facturable && categoria != "") tarifas.TryGetValue(categoria, out costo);

                    string estado = Traducir(estadoMeta);
                    string detalle = "";
                    // Only the first error of the list is used for the detail; on other states the
                    // detail stays empty and the stored error is kept.
                    if (estado == "FALLIDO")
                    {
                        // En un fallo Meta manda la lista de errores; de ahi sale el detalle.
                        var errores = st["errors"] as JsonArray;
                        if (errores != null && errores.Count > 0)
                        {
                            var e = errores[0] as JsonObject;
                            detalle = WhatsAppPos.TextoJson(e, "title") + " " + WhatsAppPos.TextoJson(e, "message");
                        }
                    }

                    // Forward-only state update: the CASE maps the stored state to 1..4 (anything
                    // else to 0) and writes @es only when its rank is higher.
                    // A late "delivered" (2) after "read" (3) is ignored; FALLIDO (4) beats every
                    // success state, and once stored as FALLIDO no later status outranks it.
                    // Category, cost and error only overwrite when the event brings a
                    // non-empty or positive value, so a status without pricing keeps what an
                    // earlier one stored.
                    using (var cmdC = new NpgsqlCommand(
                        "UPDATE wha_cola SET estado = CASE WHEN @rango > CASE estado " +
                        "  WHEN 'ENVIADO' THEN 1 WHEN 'ENTREGADO' THEN 2 WHEN 'LEIDO' THEN 3 WHEN 'FALLIDO' THEN 4 ELSE 0 END" +
                        "  THEN @es ELSE estado END, " +
                        "categoria_cobrada = CASE WHEN @cat <> '' THEN @cat ELSE categoria_cobrada END, " +
                        "costo = CASE WHEN @costo > 0 THEN @costo ELSE costo END, " +
                        "error = CASE WHEN @det <> '' THEN @det ELSE error END " +
                        "WHERE empresa_id=@e AND wa_message_id=@wa", conn))
                    {
                        cmdC.Parameters.AddWithValue("@rango", Rango(estado));
                        cmdC.Parameters.AddWithValue("@es", estado);
                        cmdC.Parameters.AddWithValue("@cat", categoria);
                        cmdC.Parameters.AddWithValue("@costo", costo);
                        cmdC.Parameters.AddWithValue("@det", detalle);
                        cmdC.Parameters.AddWithValue("@e", empresaId);
                        cmdC.Parameters.AddWithValue("@wa", waId);
                        cmdC.ExecuteNonQuery();
                    }
                    // The message log row takes the translated state unconditionally, without the
                    // rank check applied to wha_cola, so here the last event to arrive wins.
                    using (var cmdM = new NpgsqlCommand(
                        "UPDATE wha_mensajes SET estado=@es WHERE empresa_id=@e AND wa_message_id=@wa", conn))
                    {
                        cmdM.Parameters.AddWithValue("@es", estado);
                        cmdM.Parameters.AddWithValue("@e", empresaId);
                        cmdM.Parameters.AddWithValue("@wa", waId);
                        cmdM.ExecuteNonQuery();
                    }
                }
            }
        }

        // Meta manda sent, delivered, read y failed; nosotros usamos los mismos
        // nombres de la cola. Un valor que no conocemos se deja como "enviado".
        private static string Traducir(string estadoMeta)
        {
            switch (estadoMeta)
            {
                case "SENT": return "ENVIADO";
                case "DELIVERED": return "ENTREGADO";
                case "READ": return "LEIDO";
                case "FAILED": return "FALLIDO";
                default: return "ENVIADO";
            }
        }

        // Rango de cada estado para que un evento que llega tarde no lo pise.
        private static int Rango(string estado)
        {
            switch (estado)
            {
                case "ENVIADO": return 1;
                case "ENTREGADO": return 2;
                case "LEIDO": return 3;
                case "FALLIDO": return 4;
                default: return 0;
            }
        }
    }
}
