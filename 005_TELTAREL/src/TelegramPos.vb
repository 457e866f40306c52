' Connects a company's Telegram bot to the rest of the system. The bot token is stored encrypted
' in tel_config. Alert texts are queued per recipient in tel_cola and delivered later. Recipients
' are hooked to chats through one-time codes. Alerts go from Encolar or EncolarEn, which copy one
' text to every hooked destination subscribed to the event, to DrenarCola, which sends pending
' rows through Mandar and records each attempt. Hookup goes from CrearDestino, which issues a
' code, to ProcesarNovedades, which long-polls getUpdates from the stored offset and lets
' ResponderMensaje match a /start code to its destination.
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Npgsql
Imports Serilog

''' <summary>
''' Notificaciones por Telegram: el bot y los chats donde llega el aviso.
''' El token del bot lo crea el dueno en Telegram (es 'su' bot, con su foto y
''' nombre) y lo pega en el sistema; el sistema solo lo usa para hablar.
''' La gracia es que el <b>destinatario se engancha solo</b>: el sistema genera
''' un enlace unico, se lo mandas a quien debe recibir los avisos, lo abre,
''' prende el bot y el chat queda enganchado sin que nadie escriba ni un ID.
''' </summary>
Public Module TelegramPos

    ' TELTAREL_TELEGRAM_URL points the bot at another host (a stand-in on this machine).
    Private Function RaizApi() As String
        ' Every endpoint is built as root + token + method name, for example
        ' root/bot<token>/getMe; the variable replaces only the host part, and /bot is always
        ' appended.
        Return If(Environment.GetEnvironmentVariable("TELTAREL_TELEGRAM_URL"), "https://api.telegram.org") & "/bot"
    End Function

    ''' <summary>
    ''' One client is shared by every call in the module, and each call blocks until it answers. The
    ''' 30-second timeout also caps a getUpdates long poll, so esperaSegundos passed to Novedades
    ''' must stay below it, or the poll ends in a timeout and an empty list.
    ''' </summary>
    Private ReadOnly httpCliente As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}

#Region " Configuracion "

    ''' <summary>La configuracion del bot de una empresa.</summary>
    Public Class ConfigTelegram
        ''' <summary>
        ''' Both this flag and a non-empty Token are required before EncolarEn queues anything or
        ''' ProcesarNovedades polls.
        ''' </summary>
        Public Property Habilitado As Boolean
        Public Property Token As String = ""   ' ya descifrado; "" si no lo han pegado
        Public Property BotUsuario As String = ""
    End Class

    ''' <summary>
    ''' A missing row leaves the defaults: disabled, with an empty token and bot name. A token that
    ''' fails to decrypt becomes "", which EncolarEn, ProcesarNovedades and DrenarCola all treat as
    ''' no bot configured.
    ''' </summary>
    Public Function LeerConfig(cn As NpgsqlConnection, empresaId As Integer) As ConfigTelegram
        Dim cfg As New ConfigTelegram()
        Using cmd As New NpgsqlCommand("SELECT habilitado, token, bot_usuario FROM tel_config WHERE empresa_id=@e", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If dr.Read() Then
                    ' A NULL flag counts as disabled.
                    cfg.Habilitado = (Not dr.IsDBNull(0)) AndAlso dr.GetBoolean(0)
                    Dim cif As String = If(dr.IsDBNull(1), "", dr.GetString(1))
                    If cif <> "" Then
                        Try
                            cfg.Token = Cifrado.Descifrar(cif)
                        Catch
                            cfg.Token = ""
                        End Try
                    End If
                    cfg.BotUsuario = If(dr.IsDBNull(2), "", dr.GetString(2))
                End If
            End Using
        End Using
        Return cfg
    End Function

    ''' <summary>
    ''' Guarda el bot de la empresa. El token va cifrado; si lo dejas en blanco
    ''' en el formulario conserva el que ya estaba (para poder cambiar solo el
    ''' nombre del bot sin tener que volver a pegar el token).
    ''' </summary>
    Public Sub GuardarConfig(cn As NpgsqlConnection, empresaId As Integer,
                             habilitado As Boolean, tokenNuevo As String, botUsuario As String)
        ' Blank or Nothing input becomes "", which the upsert reads as keep the stored token. A
        ' real token is trimmed before encryption so pasted spaces are not saved.
        Dim cif As String = If(String.IsNullOrWhiteSpace(tokenNuevo), "", Cifrado.Cifrar(tokenNuevo.Trim()))

        ' On conflict the token column changes only when @t is non-empty. On a first insert a
        ' blank token is stored as "", which leaves the bot unconfigured until one is pasted.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO tel_config (empresa_id, habilitado, token, bot_usuario, actualizado)
             VALUES (@e, @h, @t, @b, NOW())
             ON CONFLICT (empresa_id) DO UPDATE SET habilitado=@h, bot_usuario=@b, actualizado=NOW(),
               token = CASE WHEN @t = '' THEN tel_config.token ELSE @t END", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@h", habilitado)
            cmd.Parameters.AddWithValue("@t", cif)
            ' Nothing becomes "", so the column never receives NULL from here.
            cmd.Parameters.AddWithValue("@b", (If(botUsuario, "")).Trim())
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region " Envio directo "

    ''' <summary>Manda un mensaje. Devuelve "" si salio bien o el texto del error.</summary>
    Public Function Mandar(token As String, chatId As String, texto As String) As String
        ' The contract is that "" means delivered and anything else is text fit for ultimo_error,
        ' which is how DrenarCola uses it. Network errors and timeouts come back as the exception
        ' message instead of being thrown.
        Try
            ' Because parse_mode is HTML, dynamic text placed inside texto must go through Escapar
            ' first, or characters such as < can make Telegram reject the message.
            Dim payload As New Dictionary(Of String, Object) From {
                {"chat_id", chatId},
                {"text", texto},
                {"parse_mode", "HTML"},
                {"disable_web_page_preview", True}}
            Dim contenido As New StringContent(
                JsonSerializer.Serialize(payload), Encoding.UTF8, "application/json")
            Dim resp As HttpResponseMessage = httpCliente.PostAsync(RaizApi & token & "/sendMessage", contenido).GetAwaiter().GetResult()
            Dim cuerpo As String = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            If resp.IsSuccessStatusCode Then Return ""
            ' A rejected send returns the description Telegram put in the body, or the status code
            ' when the body has none.
            Return DescripcionDelError(cuerpo, CInt(resp.StatusCode))
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>Valida el token y trae el usuario del bot (getMe).</summary>
    Public Function QuienSoy(token As String, ByRef usuario As String) As String
        ' Cleared first so that every failure path leaves usuario empty.
        usuario = ""
        Try
            Dim resp As HttpResponseMessage = httpCliente.GetAsync(RaizApi & token & "/getMe").GetAwaiter().GetResult()
            Dim cuerpo As String = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            If Not resp.IsSuccessStatusCode Then Return DescripcionDelError(cuerpo, CInt(resp.StatusCode))
            Using doc As JsonDocument = JsonDocument.Parse(cuerpo)
                Dim resultado As JsonElement
                Dim nom As JsonElement
                ' A successful reply without result.username still returns "" with usuario empty,
                ' so a success does not guarantee a name.
                If doc.RootElement.TryGetProperty("result", resultado) Then
                    If resultado.TryGetProperty("username", nom) Then usuario = nom.GetString()
                End If
            End Using
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Pide novedades por long-polling (getUpdates). Cada actualizacion lleva
    ''' update_id y el mensaje con su chat.
    ''' </summary>
    Public Function Novedades(token As String, offset As Long, esperaSegundos As Integer) As List(Of JsonElement)
        Dim actualizaciones As New List(Of JsonElement)()
        Try
            ' offset makes the server skip updates below it, and timeout lets it hold the request
            ' up to esperaSegundos when nothing is waiting. Only message updates are requested.
            Dim url As String = RaizApi & token & "/getUpdates?offset=" & offset &
                                "&timeout=" & esperaSegundos & "&allowed_updates=[""message""]"
            Dim resp As HttpResponseMessage = httpCliente.GetAsync(url).GetAwaiter().GetResult()
            Dim cuerpo As String = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            ' HTTP errors and exceptions both yield an empty list, so callers cannot tell a
            ' failure from a quiet period; ProcesarNovedades then leaves its stored offset
            ' unchanged.
            If Not resp.IsSuccessStatusCode Then Return actualizaciones
            ' Los elementos viven dentro del JSON; hay que clonarlos antes de
            ' soltar el documento.
            Using doc As JsonDocument = JsonDocument.Parse(cuerpo)
                Dim arr As JsonElement
                If doc.RootElement.TryGetProperty("result", arr) Then
                    For Each el As JsonElement In arr.EnumerateArray()
                        actualizaciones.Add(el.Clone())
                    Next
                End If
            End Using
        Catch
            ' que no se muera por un tiron roto a medio camino
        End Try
        Return actualizaciones
    End Function

    Private Function DescripcionDelError(cuerpo As String, codigo As Integer) As String
        Try
            ' Non-JSON bodies throw inside Parse and reach the fallback; for example, code 502
            ' gives "Telegram contesto 502.".
            Using doc As JsonDocument = JsonDocument.Parse(cuerpo)
                Dim d As JsonElement
                If doc.RootElement.TryGetProperty("description", d) Then Return d.GetString()
            End Using
        Catch
        End Try
        Return "Telegram contesto " & codigo & "."
    End Function

#End Region

#Region " Cola "

    ''' <summary>
    ''' Pone un mensaje en la cola a todos los destinos de la empresa que tengan
    ''' ese evento prendido. No manda al instante: lo desencola DrenarCola.
    ''' </summary>
    Public Function Encolar(empresaId As Integer, eventoCodigo As String,
                            texto As String, Optional importe As Decimal = 0) As Integer
        ' Opens its own connection and logs and swallows every failure, so raising an alert never
        ' breaks the operation that raised it. A result of 0 then means either nothing was queued
        ' or an error occurred.
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Return EncolarEn(cn, empresaId, eventoCodigo, texto, importe)
            End Using
        Catch ex As Exception
            Log.Warning(ex, "No se pudo encolar el aviso de Telegram del evento {Evento}", eventoCodigo)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Needs a connection the caller has already opened, and database errors propagate. Returns the
    ''' number of queue rows inserted, which is one per matching destination.
    ''' </summary>
    Public Function EncolarEn(cn As NpgsqlConnection, empresaId As Integer,
                              eventoCodigo As String, texto As String,
                              importe As Decimal) As Integer
        Dim cfg As ConfigTelegram = LeerConfig(cn, empresaId)
        ' A disabled or tokenless bot queues nothing, so alerts raised meanwhile are dropped, not
        ' held.
        If Not cfg.Habilitado OrElse cfg.Token = "" Then Return 0

        Dim metidos As Integer = 0
        ' Only active destinations with a chat_id and the event switched on get a row. The
        ' threshold compares the absolute amount: with umbral 100, importe -150 queues (150 >=
        ' 100) while 50 does not. A NULL or non-positive umbral always queues.
        Using cmd As New NpgsqlCommand(
            "INSERT INTO tel_cola (empresa_id, destino_id, evento_codigo, texto, estado, intentos, creado)
             SELECT @e, d.id, @ev, @tx, 'PENDIENTE', 0, NOW()
               FROM tel_destinos d
               INNER JOIN tel_destino_eventos de ON de.destino_id = d.id
              WHERE d.empresa_id = @e AND d.activo AND d.chat_id <> ''
                AND de.evento_codigo = @ev AND de.activo
                AND (de.umbral IS NULL OR de.umbral <= 0 OR ABS(@imp) >= de.umbral)",
            cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@ev", eventoCodigo)
            cmd.Parameters.AddWithValue("@tx", If(texto, ""))
            cmd.Parameters.AddWithValue("@imp", importe)
            metidos = cmd.ExecuteNonQuery()
        End Using
        Return metidos
    End Function

    ''' <summary>
    ''' Vacia los mensajes pendientes. Devuelve cuantos se mandaron.
    ''' </summary>
    Public Function DrenarCola(Optional maximo As Integer = 30) As Integer
        ' Handles at most maximo rows per call, oldest id first. Rows that reached 5 attempts are
        ' no longer selected, though they stay PENDIENTE. On any error, the failure is logged and
        ' the count sent so far is returned.
        Dim enviados As Integer = 0
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()

                ' The reader is drained into this list first because the UPDATE statements below
                ' run on the same connection. A connection cannot run another command while a
                ' reader is still open.
                Dim pendientes As New List(Of Tuple(Of Long, Integer, String, String))()
                Using cmd As New NpgsqlCommand(
                    "SELECT c.id, c.empresa_id, d.chat_id, c.texto
                       FROM tel_cola c INNER JOIN tel_destinos d ON d.id = c.destino_id
                      WHERE c.estado = 'PENDIENTE' AND c.intentos < 5
                      ORDER BY c.id LIMIT @m", cn)
                    cmd.Parameters.AddWithValue("@m", maximo)
                    Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            ' The destination's current chat_id is read at send time, not at queue
                            ' time.
                            pendientes.Add(Tuple.Create(dr.GetInt64(0), dr.GetInt32(1), dr.GetString(2), dr.GetString(3)))
                        End While
                    End Using
                End Using
                If pendientes.Count = 0 Then Return 0

                ' Caches each company's token for this call only, so a batch spanning several
                ' companies reads each config once.
                Dim tokens As New Dictionary(Of Integer, String)()
                For Each p In pendientes
                    If Not tokens.ContainsKey(p.Item2) Then
                        tokens(p.Item2) = LeerConfig(cn, p.Item2).Token
                    End If
                    Dim token As String = tokens(p.Item2)
                    ' Without a token the row counts as a failed attempt, so it leaves the queue
                    ' after the retry limit like any other failure.
                    Dim err As String = If(token = "", "No hay token del bot configurado.", Mandar(token, p.Item3, p.Item4))

                    ' Every attempt increments intentos. Success sets ENVIADO and the send time,
                    ' while failure keeps PENDIENTE with the error text. Example: a row at
                    ' intentos 4 that fails again reaches 5 and is skipped by later drains.
                    Using cmd As New NpgsqlCommand(
                        "UPDATE tel_cola SET estado = CASE WHEN @err = '' THEN 'ENVIADO' ELSE 'PENDIENTE' END,
                               intentos = intentos + 1, ultimo_error = @err,
                               enviado = CASE WHEN @err = '' THEN NOW() ELSE NULL END
                         WHERE id = @id", cn)
                        cmd.Parameters.AddWithValue("@err", err)
                        cmd.Parameters.AddWithValue("@id", p.Item1)
                        cmd.ExecuteNonQuery()
                    End Using

                    If err = "" Then enviados += 1
                Next
            End Using
        Catch ex As Exception
            Log.Warning(ex, "Fallo el drenado de la cola de Telegram")
        End Try
        Return enviados
    End Function

#End Region

#Region " Destinos y enganche "

    ''' <summary>
    ''' Crea un destinatario sin chat y genera el codigo de enganche. Es el
    ''' enlace que el dueno manda para que la persona prenda el bot.
    ''' </summary>
    Public Function CrearDestino(cn As NpgsqlConnection, empresaId As Integer, nombre As String) As Integer
        ' The destination starts with an empty chat_id and tipo, so EncolarEn ignores it until
        ' ResponderMensaje fills them during hookup. The new id comes back through RETURNING.
        Dim codigo As String = NuevoCodigo()
        Using cmd As New NpgsqlCommand(
            "INSERT INTO tel_destinos (empresa_id, nombre, chat_id, tipo, codigo_enganche, activo, creado)
             VALUES (@e, @n, '', '', @c, TRUE, NOW()) RETURNING id", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@n", (If(nombre, "")).Trim())
            cmd.Parameters.AddWithValue("@c", codigo)
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Codigo corto y facil de teclear: sin los parecidos confusos (0/O, 1/I).</summary>
    Private Function NuevoCodigo() As String
        Dim letras As String = "ABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        Dim c As New StringBuilder()
        For i As Integer = 1 To 6
            c.Append(letras(Net48Compat.GetInt32(letras.Length)))
        Next
        Return c.ToString()
    End Function

    ''' <summary>
    ''' Procesa los mensajes nuevos que llegaron al bot. Un <c>/start &lt;codigo&gt;</c>
    ''' es el enlace de enganche: quien trae el codigo correcto queda prendido
    ''' como destinatario. Devuelve cuantos chats se engancharon.
    ''' </summary>
    Public Function ProcesarNovedades(cn As NpgsqlConnection, empresaId As Integer,
                                      esperaSegundos As Integer) As Integer
        ' A disabled or tokenless bot is not polled, so no hookup can happen until both are set.
        Dim cfg As ConfigTelegram = LeerConfig(cn, empresaId)
        If Not cfg.Habilitado OrElse cfg.Token = "" Then Return 0

        ' The stored value is the last seen update_id + 1, so only unread updates come back.
        Dim offset As Long = LeerOffset(cn, empresaId)
        Dim lote As List(Of JsonElement) = Novedades(cfg.Token, offset, esperaSegundos)
        If lote.Count = 0 Then Return 0

        Dim prendidos As Integer = 0
        ' Starts at the current offset, so a batch without update_id fields never moves the marker
        ' back. Example: offset 100 with updates 100, 101 and 102 ends at 103.
        Dim maximo As Long = offset
        For Each el As JsonElement In lote
            ' Each update has its own Try, so one malformed update is logged and skipped without
            ' losing the rest.
            Try
                Dim updateId As JsonElement
                If el.TryGetProperty("update_id", updateId) Then
                    maximo = Math.Max(maximo, updateId.GetInt64() + 1)
                End If

                Dim msg As JsonElement
                If Not el.TryGetProperty("message", msg) Then Continue For
                Dim chat As JsonElement, tipo As JsonElement, txt As JsonElement
                If Not msg.TryGetProperty("chat", chat) Then Continue For

                ' A chat without an id throws here and is caught below. The numeric id is kept as
                ' text to match tel_destinos.chat_id.
                Dim chatId As String = chat.GetProperty("id").GetInt64().ToString()
                Dim tipoChat As String = ""
                If chat.TryGetProperty("type", tipo) Then tipoChat = tipo.GetString()
                Dim texto As String = ""
                If msg.TryGetProperty("text", txt) Then texto = If(txt.GetString(), "")
                If ResponderMensaje(cn, empresaId, cfg, chatId, tipoChat, texto.Trim()) Then prendidos += 1
            Catch ex As Exception
                Log.Warning(ex, "No se pudo procesar una novedad de Telegram")
            End Try
        Next

        ' Saved even when some updates failed, so those updates are not fetched again.
        GuardarOffset(cn, empresaId, maximo)
        Return prendidos
    End Function

    ''' <summary>Atiende un mensaje. Devuelve True cuando engancha el chat.</summary>
    Private Function ResponderMensaje(cn As NpgsqlConnection, empresaId As Integer,
                                      cfg As ConfigTelegram, chatId As String,
                                      tipo As String, texto As String) As Boolean

        ' El enlace de enganche: /start <codigo>
        If texto.StartsWith("/start", StringComparison.OrdinalIgnoreCase) Then
            ' Splits on spaces only. "/start ab12cd" yields the code AB12CD after upper-casing,
            ' while "/start" alone falls through to the greeting.
            Dim partes() As String = texto.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If partes.Length >= 2 Then
                Dim codigo As String = partes(1).Trim().ToUpperInvariant()
                Dim prendido As String = ""
                Dim idDestino As Integer = 0

                ' Matching and consuming the code in one UPDATE makes it single use, because
                ' codigo_enganche is cleared in the same statement. The <> '' guard keeps an empty
                ' code from matching rows that are already hooked.
                Using cmd As New NpgsqlCommand(
                    "UPDATE tel_destinos SET chat_id=@c, tipo=@t, codigo_enganche='', enganchado=NOW()
                      WHERE empresa_id=@e AND codigo_enganche=@k AND codigo_enganche <> ''
                      RETURNING id, nombre", cn)
                    cmd.Parameters.AddWithValue("@c", chatId)
                    cmd.Parameters.AddWithValue("@t", If(tipo, ""))
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    cmd.Parameters.AddWithValue("@k", codigo)
                    Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            idDestino = dr.GetInt32(0)
                            prendido = dr.GetString(1)
                        End If
                    End Using
                End Using

                ' idDestino stays 0 when no row matched, which selects the reply saying the code
                ' is used or missing.
                If idDestino > 0 Then
                    ' The destination name goes through Escapar because the message is sent in
                    ' HTML parse mode.
                    Mandar(cfg.Token, chatId, "<b>Listo.</b> Este chat quedo enganchado como <b>" &
                           Escapar(prendido) & "</b>." & vbLf & vbLf &
                           "Aqui te van a llegar los avisos que tengas prendidos." & vbLf &
                           "Escribe /ayuda para ver que puedes preguntarme.")
                    Return True
                End If
                Mandar(cfg.Token, chatId, "Ese codigo ya se uso o no existe. Pide uno nuevo en el sistema.")
                Return False
            End If
            Mandar(cfg.Token, chatId, "Hola. Para recibir avisos necesito el enlace que genera el sistema en <b>Avisos por Telegram</b>; este chat todavia no esta enganchado a ninguna empresa.")
            Return False
        End If

        ' Any other text is answered only for chats hooked to an active destination of this
        ' company; other chats get no reply.
        Dim nombre As String = NombreDelChat(cn, empresaId, chatId)
        If nombre = "" Then Return False

        If texto.StartsWith("/ayuda", StringComparison.OrdinalIgnoreCase) OrElse
           texto.StartsWith("/help", StringComparison.OrdinalIgnoreCase) Then
            Mandar(cfg.Token, chatId, "Estas enganchado como <b>" & Escapar(nombre) & "</b>." &
                   vbLf & vbLf &
                   "<b>/estado</b> - si el sistema esta arriba y con que version" & vbLf &
                   "<b>/ayuda</b> - esto" & vbLf & vbLf &
                   "<i>Desde aqui solo se consulta. Autorizar, cancelar o mover dinero se hace en el sistema, con la clave de quien tiene el permiso.</i>")
            Return False
        End If

        If texto.StartsWith("/estado", StringComparison.OrdinalIgnoreCase) Then
            Mandar(cfg.Token, chatId, "<b>TELTAREL 3.760</b>" & vbLf &
                   "El servidor esta arriba y contestando." & vbLf &
                   DateTime.Now.ToString(FormatoPos.FormatoFechaHora))
            Return False
        End If

        ' Plain messages and unknown commands from hooked chats get no reply. Only a successful
        ' hookup returns True.
        Return False
    End Function

    ''' <summary>
    ''' An empty string means the chat is not hooked; a NULL name or no matching row gives the same
    ''' result.
    ''' </summary>
    Private Function NombreDelChat(cn As NpgsqlConnection, empresaId As Integer, chatId As String) As String
        Using cmd As New NpgsqlCommand(
            "SELECT nombre FROM tel_destinos WHERE empresa_id=@e AND chat_id=@c AND activo LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@c", chatId)
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse r Is DBNull.Value Then Return ""
            Return Convert.ToString(r)
        End Using
    End Function

    Public Function Escapar(texto As String) As String
        If texto Is Nothing Then Return ""
        ' & is replaced first so that the & added by &lt; and &gt; is not escaped twice. Example:
        ' "A<B&C" becomes "A&lt;B&amp;C".
        Return texto.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

#End Region

#Region " Marcador de lectura "

    Private Function LeerOffset(cn As NpgsqlConnection, empresaId As Integer) As Long
        ' COALESCE turns a NULL marker into 0, and a missing config row also yields 0.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(ultimo_update,0) FROM tel_config WHERE empresa_id=@e", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Dim r = cmd.ExecuteScalar()
            If r Is Nothing OrElse r Is DBNull.Value Then Return 0
            Return Convert.ToInt64(r)
        End Using
    End Function

    Private Sub GuardarOffset(cn As NpgsqlConnection, empresaId As Integer, valor As Long)
        ' Only updates an existing row. ProcesarNovedades gets here only after LeerConfig read an
        ' enabled config row with a token, so that row exists.
        Using cmd As New NpgsqlCommand("UPDATE tel_config SET ultimo_update=@u WHERE empresa_id=@e", cn)
            cmd.Parameters.AddWithValue("@u", valor)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

    ''' <summary>Destinatario tal como lo maneja el formulario de administracion.</summary>
    Public Class DestinoDTO
        Public Property Id As Integer
        Public Property Nombre As String = ""
        ''' <summary>
        ''' Empty until the recipient opens the hookup link: CrearDestino stores "" and
        ''' ResponderMensaje fills it in.
        ''' </summary>
        Public Property ChatId As String = ""
        Public Property Tipo As String = ""
        Public Property CodigoEnganche As String = ""
        Public Property Enganchado As Boolean
        Public Property Activo As Boolean
        Public Property Enlace As String = ""
        Public Property Eventos As New List(Of String)
    End Class

End Module
