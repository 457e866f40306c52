' Runs the WhatsApp Cloud API webhook on one route. The GET handler answers Meta's subscription
' handshake: it echoes the challenge only when the verify token matches a non-empty token stored
' in wha_config. The POST handler reads the raw body and finds the owning company by checking the
' X-Hub-Signature-256 HMAC against each enabled company's app secret. It then walks entry →
' changes → value, handling inbound messages first and delivery statuses second for each value.
' POST answers 200 both when no signature matches and when processing throws. The only shared
' state is the database reached through Conexion, and each step opens its own connection.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json.Nodes
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Npgsql
Imports TELTAREL
Imports Serilog


Namespace TELTAREL
''' <summary>
''' Webhook de WhatsApp Cloud API. Recibe los eventos que manda Meta: registra y atiende
''' los MENSAJES ENTRANTES y actualiza el estado de los mensajes enviados.
''' </summary>
Public Module WhatsAppWebhookEndpoints

    ''' <summary>
    ''' Registers both handlers on the same path. GET performs the one-off verification, and POST
    ''' receives every later event.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        ' Verificacion de la suscripcion: Meta hace un GET con el verify token.
        ' Lo validamos contra los tokens configurados (no contra uno fijo).
        app.MapGet("/api/whatsapp/webhook", Function(ctx As HttpContext) As IResult
                                                ' A missing query key yields an empty StringValues,
                                                ' which converts to an empty string rather than
                                                ' Nothing, so the checks below never see a null.
                                                Dim mode As String = ctx.Request.Query("hub.mode").ToString()
                                                Dim token As String = ctx.Request.Query("hub.verify_token").ToString()
                                                Dim challenge As String = ctx.Request.Query("hub.challenge").ToString()
                                                ' The mode comparison is exact and case-sensitive. A
                                                ' blank token is rejected here without touching the
                                                ' database.
                                                If mode <> "subscribe" OrElse String.IsNullOrWhiteSpace(token) Then
                                                    Return Results.StatusCode(403)
                                                End If
                                                ' A database failure inside the check also lands
                                                ' here as False, so the handshake gets 403 instead
                                                ' of an error page.
                                                If Not TokenDeVerificacionValido(token) Then
                                                    Log.Warning("WhatsApp: alguien intento dar de alta el webhook con un verify token que no es el nuestro")
                                                    Return Results.StatusCode(403)
                                                End If
                                                ' The challenge is returned verbatim as plain text.
                                                ' If Meta sent none, the body is empty but the
                                                ' status is still 200.
                                                Return Results.Text(challenge, "text/plain")
                                            End Function)

        ' Recepcion de eventos de mensajes.
        app.MapPost("/api/whatsapp/webhook", Async Function(ctx As HttpContext) As Task(Of IResult)
                                                 Dim cuerpo As String
                                                 ' The whole body is read as one string before
                                                 ' anything else, because the signature is computed
                                                 ' over exactly these bytes and the JSON parse later
                                                 ' reuses the same text.
                                                 Using lector As New System.IO.StreamReader(ctx.Request.Body, Encoding.UTF8)
                                                     cuerpo = Await lector.ReadToEndAsync()
                                                 End Using
                                                 ' Solo aceptamos eventos que traigan firma valida de alguna de
                                                 ' nuestras cuentas. Sin firma valida no procesamos nada.
                                                 Dim firma As String = ctx.Request.Headers("X-Hub-Signature-256").ToString()
                                                 Dim empresaId As Integer = EmpresaDeLaFirma(cuerpo, firma)
                                                 ' Zero means no enabled company's secret produced
                                                 ' this signature. Answering 200 rather than 401
                                                 ' keeps the sender from retrying a rejected event.
                                                 If empresaId = 0 Then
                                                     Log.Warning("WhatsApp: llego un evento al webhook con firma invalida o sin app secret configurado; se descarta")
                                                     Return Results.Ok()
                                                 End If
                                                 ' Processing runs inside the request. Malformed JSON
                                                 ' makes JsonNode.Parse throw, and that error, like
                                                 ' any other, is only logged here.
                                                 Try
                                                     Procesar(empresaId, cuerpo)
                                                 Catch ex As Exception
                                                     Log.Error(ex, "WhatsApp: error procesando un evento del webhook")
                                                 End Try
                                                 ' Siempre respondemos 200 para que Meta no reintente el envio.
                                                 Return Results.Ok()
                                             End Function)
    End Sub

    ''' <summary>
    ''' Accepts any wha_config row with this token, whether or not the company is enabled. The extra
    ''' non-empty condition keeps a blank stored token from ever matching.
    ''' </summary>
    Private Function TokenDeVerificacionValido(token As String) As Boolean
        Try
            Using Conn As NpgsqlConnection = Conexion.ObtenerConexion()
                Conn.Open()
                Using Cmd As New NpgsqlCommand("SELECT 1 FROM wha_config WHERE verify_token=@t AND verify_token <> ''", Conn)
                    Cmd.Parameters.AddWithValue("@t", token)
                    Return Cmd.ExecuteScalar() IsNot Nothing
                End Using
            End Using
        Catch ex As Exception
            Log.Warning(ex, "WhatsApp: no se pudo validar el verify token")
            Return False
        End Try
    End Function

    ''' <summary>Devuelve el id de la empresa cuyo App Secret firmo este evento; 0 si nadie.</summary>
    Friend Function EmpresaDeLaFirma(cuerpo As String, firma As String) As Integer
        ' The header must look like "sha256=<hex>". The prefix is 7 characters, matched in any
        ' letter case, which is why Substring(7) strips exactly it.
        If String.IsNullOrWhiteSpace(firma) OrElse
           Not firma.StartsWith("sha256=", StringComparison.OrdinalIgnoreCase) Then Return 0
        Dim firmaBytes As Byte()
        Try
            ' Convert.FromHexString throws on odd length or non-hex characters, and both cases
            ' count as no match. An empty hex part gives an empty array, which later fails the
            ' length check.
            firmaBytes = Convert.FromHexString(firma.Substring(7))
        Catch
            Return 0
        End Try
        Try
            Using Conn As NpgsqlConnection = Conexion.ObtenerConexion()
                Conn.Open()
                ' Ids are collected into a list first so the reader is closed before
                ' LeerConfigInterna runs its own commands on the same connection. Npgsql allows
                ' only one active reader per connection.
                Dim empresas As New List(Of Integer)
                Using Cmd As New NpgsqlCommand("SELECT empresa_id FROM wha_config WHERE habilitado=true", Conn)
                    Using Lec As NpgsqlDataReader = Cmd.ExecuteReader()
                        While Lec.Read()
                            empresas.Add(Lec.GetInt32(0))
                        End While
                    End Using
                End Using
                Dim cuerpoBytes As Byte() = Encoding.UTF8.GetBytes(cuerpo)
                ' Companies are tried in whatever order the query returns, and the first secret
                ' that verifies wins.
                For Each empresaId As Integer In empresas
                    Dim cfg As WhatsAppPos.ConfigInterna = WhatsAppPos.LeerConfigInterna(Conn, empresaId)
                    ' A company without an app secret can never be chosen, even if it is enabled.
                    If cfg.AppSecret = "" Then Continue For
                    Using hmac As New HMACSHA256(Encoding.UTF8.GetBytes(cfg.AppSecret))
                        Dim calculada As Byte() = hmac.ComputeHash(cuerpoBytes)
                        ' HMAC-SHA256 yields 32 bytes, so the header needs exactly 64 hex digits.
                        ' FixedTimeEquals takes the same time however many leading bytes agree.
                        If calculada.Length = firmaBytes.Length AndAlso
                           CryptographicOperations.FixedTimeEquals(calculada, firmaBytes) Then
                            Return empresaId
                        End If
                    End Using
                Next
            End Using
        Catch ex As Exception
            ' A database error is logged and falls through to 0, so the caller drops the event.
            Log.Warning(ex, "WhatsApp: no se pudo verificar la firma del webhook")
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Expects {"entry":[{"changes":[{"value":{...}}]}]}. Any level that is missing or of the wrong
    ''' JSON type is skipped silently rather than raising.
    ''' </summary>
    Friend Sub Procesar(empresaId As Integer, cuerpo As String)
        Dim doc As JsonObject = TryCast(JsonNode.Parse(cuerpo), JsonObject)
        If doc Is Nothing Then Return
        Dim entries As JsonArray = TryCast(doc("entry"), JsonArray)
        If entries Is Nothing Then Return
        For Each entrada In entries
            Dim changes As JsonArray = TryCast(TryCast(entrada, JsonObject)?("changes"), JsonArray)
            If changes Is Nothing Then Continue For
            For Each cambio In changes
                Dim valor As JsonObject = TryCast(TryCast(cambio, JsonObject)?("value"), JsonObject)
                If valor Is Nothing Then Continue For
                ' Messages and statuses are both tried on every value, because one value may carry
                ' either array or both.
                ProcesarMensajes(empresaId, valor)
                ProcesarEstados(empresaId, valor)
            Next
        Next
    End Sub

    ' ---- MENSAJES ENTRANTES -------------------------------------------------
    Private Sub ProcesarMensajes(empresaId As Integer, valor As JsonObject)
        Dim mensajes As JsonArray = TryCast(valor("messages"), JsonArray)
        If mensajes Is Nothing Then Return
        For Each nodo In mensajes
            Dim m As JsonObject = TryCast(nodo, JsonObject)
            If m Is Nothing Then Continue For
            ' The sender number is normalized with "52" as the default prefix. If nothing usable
            ' remains, the message is ignored entirely.
            Dim de As String = WhatsAppPos.NormalizarTelefono(WhatsAppPos.TextoJson(m, "from"), "52")
            If de = "" Then Continue For
            Dim tipo As String = WhatsAppPos.TextoJson(m, "type")
            Dim waMsgId As String = WhatsAppPos.TextoJson(m, "id")
            Dim texto As String = ""
            Dim botonId As String = ""
            Dim mediaId As String = ""
            Dim mime As String = ""
            ' Each message type fills texto differently. For example, a button_reply with id "A1"
            ' and title "Yes" gives botonId "A1" and texto "Yes", while an unlisted type such as
            ' "audio" becomes the texto "[audio]".
            Select Case tipo
                Case "text"
                    texto = WhatsAppPos.TextoJson(TryCast(m("text"), JsonObject), "body")
                Case "interactive"
                    Dim interactivo As JsonObject = TryCast(m("interactive"), JsonObject)
                    Dim br As JsonObject = TryCast(interactivo?("button_reply"), JsonObject)
                    Dim lr As JsonObject = TryCast(interactivo?("list_reply"), JsonObject)
                    If br IsNot Nothing Then
                        botonId = WhatsAppPos.TextoJson(br, "id")
                        texto = WhatsAppPos.TextoJson(br, "title")
                    ElseIf lr IsNot Nothing Then
                        botonId = WhatsAppPos.TextoJson(lr, "id")
                        texto = WhatsAppPos.TextoJson(lr, "title")
                    End If
                ' Template quick-reply buttons carry only their text, so botonId stays empty for
                ' this type.
                Case "button"
                    texto = WhatsAppPos.TextoJson(TryCast(m("button"), JsonObject), "text")
                ' For documents, texto holds the filename. For images it holds the caption, and
                ' mediaId and mime are set so the handler can fetch the file.
                Case "document"
                    Dim doc As JsonObject = TryCast(m("document"), JsonObject)
                    mediaId = WhatsAppPos.TextoJson(doc, "id")
                    mime = WhatsAppPos.TextoJson(doc, "mime_type")
                    texto = WhatsAppPos.TextoJson(doc, "filename")
                Case "image"
                    Dim img As JsonObject = TryCast(m("image"), JsonObject)
                    mediaId = WhatsAppPos.TextoJson(img, "id")
                    mime = WhatsAppPos.TextoJson(img, "mime_type")
                    texto = WhatsAppPos.TextoJson(img, "caption")
                Case Else
                    texto = "[" & tipo & "]"
            End Select
            Try
                ' Each message gets its own connection, which is closed before the conversation
                ' handler runs. A failure is logged per message, and the loop moves on to the next
                ' one.
                Using Conn As NpgsqlConnection = Conexion.ObtenerConexion()
                    Conn.Open()
                    ' Si el mensaje vino de un anuncio (referral) es conversacion
                    ' gratis: abrimos ventana gratuita. Si no, organica.
                    Dim esGratis As Boolean = EsEntradaGratuita(valor)
                    ' A referral opens a 72-hour window tagged CTWA; otherwise the window is 24
                    ' hours, tagged ORGANICA.
                    WhatsAppPos.AbrirVentana(Conn, empresaId, de,
                        If(esGratis, 72, 24), If(esGratis, "CTWA", "ORGANICA"), 0)
                    ' The inbound message is stored as RECIBIDO before it is handled, so it stays
                    ' recorded even if the handler below throws.
                    WhatsAppPos.RegistrarMensaje(Conn, empresaId, "ENTRADA", de,
                        waMsgId, tipo, texto, "RECIBIDO")
                End Using
                ' Atendemos el mensaje (catalogo / pedido / factura).
                WhatsAppConversacionPos.Procesar(empresaId, de, texto, botonId, mediaId, mime, waMsgId)
            Catch ex As Exception
                Log.Error(ex, "WhatsApp: error atendiendo el mensaje entrante de {Telefono}", de)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Un mensaje trae campo "referral" cuando viene de un anuncio
    ''' (Click-to-WhatsApp): la conversacion es gratuita ~72h desde Meta.
    ''' </summary>
    Private Function EsEntradaGratuita(valor As JsonObject) As Boolean
        ' Only the first message of the value is inspected. If that first message has a referral,
        ' every message in the same value opens the 72-hour CTWA window.
        Dim mensajes As JsonArray = TryCast(valor("messages"), JsonArray)
        If mensajes Is Nothing OrElse mensajes.Count = 0 Then Return False
        Dim primero As JsonObject = TryCast(mensajes(0), JsonObject)
        Return TypeOf primero?("referral") Is JsonObject
    End Function

    ' ---- ESTADOS (palomitas) -------------------------------------------------
    Private Sub ProcesarEstados(empresaId As Integer, valor As JsonObject)
        ' Unlike the message loop, this has no per-item catch. One failing status aborts the rest
        ' of the array and ends in the POST handler's log.
        Dim estados As JsonArray = TryCast(valor("statuses"), JsonArray)
        If estados Is Nothing Then Return
        Using Conn As NpgsqlConnection = Conexion.ObtenerConexion()
            Conn.Open()
            ' Tariffs are read once per value and reused for every status in it.
            Dim tarifas As Dictionary(Of String, Decimal) = WhatsAppEventosPos.LeerTarifas(Conn)
            For Each nodo In estados
                Dim st As JsonObject = TryCast(nodo, JsonObject)
                If st Is Nothing Then Continue For
                Dim waId As String = WhatsAppPos.TextoJson(st, "id")
                ' The status is upper-cased so Traducir can match "sent", "delivered" and the
                ' rest.
                Dim estadoMeta As String = WhatsAppPos.TextoJson(st, "status").ToUpperInvariant()
                If waId = "" Then Continue For
                ' Costo y categoria: el estado "delivered" trae el bloque pricing
                ' (recien ahi Meta cobra). Solo cobramos si billable.
                Dim categoria As String = ""
                ' Billing defaults to true. Only an explicit billable value equal to "false", in
                ' any letter case, turns it off.
                Dim cobrable As Boolean = True
                Dim pricing As JsonObject = TryCast(st("pricing"), JsonObject)
                If pricing IsNot Nothing Then
                    categoria = WhatsAppPos.TextoJson(pricing, "category").ToUpperInvariant()
                    Dim cob As String = WhatsAppPos.TextoJson(pricing, "billable")
                    If cob <> "" Then cobrable = Not cob.Equals("false", StringComparison.OrdinalIgnoreCase)
                End If
                Dim costo As Decimal = 0
                ' The cost is looked up by the upper-cased category. For example, MARKETING with a
                ' tariff of 0.85 gives costo 0.85, while billable false or an unknown category
                ' leaves 0.
                If cobrable AndAlso categoria <> "" Then tarifas.TryGetValue(categoria, costo)
                ' Any status Traducir does not recognise is treated as ENVIADO, the lowest rank.
                Dim estado As String = Traducir(estadoMeta)
                Dim detalle As String = ""
                ' Only a failure records detail: the first error's title and message joined by a
                ' space.
                If estado = "FALLIDO" Then
                    Dim errores As JsonArray = TryCast(st("errors"), JsonArray)
                    If errores IsNot Nothing AndAlso errores.Count > 0 Then
                        Dim e0 As JsonObject = TryCast(errores(0), JsonObject)
                        detalle = WhatsAppPos.TextoJson(e0, "title") & " " & WhatsAppPos.TextoJson(e0, "message")
                    End If
                End If
                ' Subimos el estado sin bajarlo (las palomitas solo avanzan).
                Using Cmd As New NpgsqlCommand(
                    "UPDATE wha_cola SET estado = CASE WHEN @rango > CASE estado " &
                    "  WHEN 'ENVIADO' THEN 1 WHEN 'ENTREGADO' THEN 2 WHEN 'LEIDO' THEN 3 WHEN 'FALLIDO' THEN 4 ELSE 0 END " &
                    "  THEN @es ELSE estado END, " &
                    "categoria_cobrada = CASE WHEN @cat <> '' THEN @cat ELSE categoria_cobrada END, " &
                    "costo = CASE WHEN @costo > 0 THEN @costo ELSE costo END, " &
                    "error = CASE WHEN @det <> '' THEN @det ELSE error END " &
                    "WHERE empresa_id=@e AND wa_message_id=@wa", Conn)
                    ' Ranks follow delivery order. A stored ENTREGADO (2) stays when ENVIADO (1)
                    ' arrives, but is replaced by LEIDO (3) or FALLIDO (4); a stored FALLIDO stays.
                    Cmd.Parameters.AddWithValue("@rango", Rango(estado))
                    Cmd.Parameters.AddWithValue("@es", estado)
                    ' An empty category, a zero cost or an empty detail keeps whatever the row
                    ' already has. This way a later read receipt without pricing does not erase
                    ' the cost recorded on delivery.
                    Cmd.Parameters.AddWithValue("@cat", categoria)
                    Cmd.Parameters.AddWithValue("@costo", costo)
                    Cmd.Parameters.AddWithValue("@det", detalle)
                    Cmd.Parameters.AddWithValue("@e", empresaId)
                    Cmd.Parameters.AddWithValue("@wa", waId)
                    ' If no queued row has this message id, for example an id from a message that
                    ' was never queued, the update simply affects nothing.
                    Cmd.ExecuteNonQuery()
                End Using
                ' This table gets the translated state without any rank check, so the last status
                ' to arrive is the one kept here.
                Using Cmd As New NpgsqlCommand(
                    "UPDATE wha_mensajes SET estado=@es WHERE empresa_id=@e AND wa_message_id=@wa", Conn)
                    Cmd.Parameters.AddWithValue("@es", estado)
                    Cmd.Parameters.AddWithValue("@e", empresaId)
                    Cmd.Parameters.AddWithValue("@wa", waId)
                    Cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Maps Meta's upper-case status names to the Spanish states stored in both tables.
    ''' </summary>
    Private Function Traducir(estadoMeta As String) As String
        Select Case estadoMeta
            Case "SENT" : Return "ENVIADO"
            Case "DELIVERED" : Return "ENTREGADO"
            Case "READ" : Return "LEIDO"
            Case "FAILED" : Return "FALLIDO"
            Case Else : Return "ENVIADO"
        End Select
    End Function

    Private Function Rango(estado As String) As Integer
        Select Case estado
            Case "ENVIADO" : Return 1
            Case "ENTREGADO" : Return 2
            Case "LEIDO" : Return 3
            Case "FALLIDO" : Return 4
            Case Else : Return 0
        End Select
    End Function

End Module
End Namespace
