' Connects a point-of-sale system to the WhatsApp Cloud API over the Graph API: per-company
' settings live in wha_config, with the token and app secret decrypted on read, and phones are
' normalized to country code plus digits before any check or send. Outgoing event messages are
' inserted into wha_cola as PENDIENTE or BLOQUEADO by EncolarEn. DrenarCola later sends them per
' company, within the configured hours and daily cap, through EnviarDeLaCola, EnviarMensaje and
' Postear, and retries failures with growing delays. Direct replies (text, menu, document) bypass
' the queue and are logged in wha_mensajes. Opt-in, opt-out and the 24-hour service window gate
' every send, and a single shared HttpClient carries all Graph traffic.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json.Nodes
Imports Npgsql

''' <summary>
''' Servicio de WhatsApp del POS: integracion con la WhatsApp Cloud API de Meta. Incluye la
''' configuracion, la cola de despacho, el envio de plantillas o texto libre, el buzon de
''' mensajes y el consentimiento (opt-in).
''' </summary>
Public Module WhatsAppPos

    ''' <summary>Version de la Graph API de Meta que se usa por defecto.</summary>
    Public Const VersionApiPorDefecto As String = "v21.0"

    ''' <summary>Tope de intentos por mensaje antes de marcarlo fallido.</summary>
    Private Const MaxIntentos As Integer = 5

    ''' <summary>Host de la Graph API; TELTAREL_GRAPH_URL lo apunta a otro (un stand-in en esta maquina).</summary>
    Private Function RaizGraph() As String
        Return If(Environment.GetEnvironmentVariable("TELTAREL_GRAPH_URL"), "https://graph.facebook.com") & "/"
    End Function

    ''' <summary>Cliente HTTP compartido para hablar con la Graph API.</summary>
    Private ReadOnly httpCliente As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(45)}

    ''' ---------------------------------------------------------------------------------------
    ''' Configuracion interna (incluye secretos, que el DTO de captura no expone)
    ''' ---------------------------------------------------------------------------------------

    Public Class ConfigInterna
        Public Property Habilitado As Boolean
        Public Property EmpresaId As Integer
        Public Property PhoneNumberId As String = ""
        Public Property WabaId As String = ""
        ''' <summary>
        ''' Holds the plain token after LeerConfigInterna decrypts it; it is sent as the Bearer
        ''' credential, and an empty value makes EnviarMensaje refuse to send.
        ''' </summary>
        Public Property Token As String = ""
        Public Property NumeroVisible As String = ""
        ''' <summary>
        ''' Country code passed to NormalizarTelefono; "52" switches on the Mexico-specific rules,
        ''' and any other value uses the generic length rules.
        ''' </summary>
        Public Property LadaPais As String = "52"
        Public Property VersionApi As String = VersionApiPorDefecto
        Public Property VerifyToken As String = ""
        Public Property AppSecret As String = ""
        ''' <summary>
        ''' HoraInicio and HoraFin are whole hours on the process's local clock, read by
        ''' DentroDeHorario as the half-open range [inicio, fin); equal values mean no hour
        ''' restriction.
        ''' </summary>
        Public Property HoraInicio As Integer = 9
        Public Property HoraFin As Integer = 20
        Public Property EnviarDomingos As Boolean
        ''' <summary>
        ''' Daily cap on sent messages counted by DrenarCola; 0 disables the cap rather than
        ''' blocking all sends.
        ''' </summary>
        Public Property LimiteDiario As Integer = 2000
        ''' <summary>
        ''' Within this module the relay URL and key are only loaded, exposed (the key only as a
        ''' configured flag) and saved; no send path reads them.
        ''' </summary>
        Public Property RelevoUrl As String = ""
        Public Property RelevoClave As String = ""
    End Class

    ''' <summary>Lee la configuracion interna de una empresa con toda la informacion del canal y horarios.</summary>
    Public Function LeerConfigInterna(cn As NpgsqlConnection, empresaId As Integer) As ConfigInterna
        ' The reader indexes 0-15 below depend on this exact column order. The COALESCE defaults
        ' mirror the class defaults, while hora_inicio, hora_fin, enviar_domingos and
        ' limite_diario are read without defaults, so those columns must hold values for GetInt32
        ' and Convert.ToBoolean to succeed.
        Using cmd As New NpgsqlCommand("SELECT habilitado, empresa_id, COALESCE(phone_number_id,''), COALESCE(waba_id,''), COALESCE(token,''), " &
                                       "COALESCE(numero_visible,''), COALESCE(lada_pais,'52'), COALESCE(version_api,'v21.0'), COALESCE(verify_token,''), COALESCE(app_secret,''), " &
                                       "hora_inicio, hora_fin, enviar_domingos, limite_diario, COALESCE(relevo_url,''), COALESCE(relevo_clave,'') FROM wha_config WHERE empresa_id=@e", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then
                    ' A company with no row gets a default object with Habilitado False and empty
                    ' phone id and token, so EncolarEn returns 0, DrenarCola never lists it, and
                    ' EnviarMensaje reports it as not configured.
                    Return New ConfigInterna With {.EmpresaId = empresaId}
                End If
                ' El token y el app_secret se guardan cifrados; aqui recuperamos la version legible.
                Dim tokenBD As String = dr.GetString(4), secretoBD As String = dr.GetString(9)
                Return New ConfigInterna With {
                    .Habilitado = Convert.ToBoolean(dr.GetValue(0)),
                    .EmpresaId = dr.GetInt32(1),
                    .PhoneNumberId = dr.GetString(2),
                    .WabaId = dr.GetString(3),
                    .Token = If(Cifrado.EsContenidoCifrado(tokenBD), Cifrado.Descifrar(tokenBD), tokenBD),
                    .NumeroVisible = dr.GetString(5),
                    .LadaPais = dr.GetString(6),
                    .VersionApi = dr.GetString(7),
                    .VerifyToken = dr.GetString(8),
                    .AppSecret = If(Cifrado.EsContenidoCifrado(secretoBD), Cifrado.Descifrar(secretoBD), secretoBD),
                    .HoraInicio = dr.GetInt32(10),
                    .HoraFin = dr.GetInt32(11),
                    .EnviarDomingos = Convert.ToBoolean(dr.GetValue(12)),
                    .LimiteDiario = dr.GetInt32(13),
                    .RelevoUrl = dr.GetString(14),
                    .RelevoClave = dr.GetString(15)
                }
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Indica si una empresa puede enviar por la nube de Meta: en la configuracion principal o
    ''' en alguno de sus canales.
    ''' </summary>
    Public Function CanalConfigurado(empresaId As Integer) As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' True when either the main configuration or any row in wha_canales is enabled with a
            ' non-empty phone id and token. The token is only tested for being non-empty here, not
            ' decrypted or checked against the Graph API.
            Dim sql As String = "SELECT (EXISTS (SELECT 1 FROM wha_config WHERE empresa_id=@e AND habilitado AND COALESCE(phone_number_id,'')<>'' AND COALESCE(token,'')<>'') " &
                                "OR EXISTS (SELECT 1 FROM wha_canales WHERE empresa_id=@e AND habilitado AND COALESCE(phone_number_id,'')<>'' AND COALESCE(token,'')<>''))"
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Return Convert.ToBoolean(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' Configuracion segura para la capa superior (jamas expone el token)
    ''' ---------------------------------------------------------------------------------------

    Public Class WhatsAppConfigDTO
        Public Property Habilitado As Boolean
        Public Property EmpresaId As Integer
        Public Property EmpresaNombre As String = ""
        Public Property PhoneNumberId As String = ""
        Public Property WabaId As String = ""
        ''' <summary>
        ''' TokenConfigurado and RelevoClaveConfigurada only report whether a secret exists; the
        ''' secrets themselves never reach this DTO.
        ''' </summary>
        Public Property TokenConfigurado As Boolean
        ''' <summary>
        ''' NuevoToken and NuevaRelevoClave are input only: blank keeps the stored value on save and
        ''' non-blank replaces it, while ObtenerConfig leaves them empty.
        ''' </summary>
        Public Property NuevoToken As String = ""
        Public Property NumeroVisible As String = ""
        Public Property LadaPais As String = "52"
        Public Property VersionApi As String = VersionApiPorDefecto
        ''' <summary>
        ''' A blank verify token is replaced by a freshly generated one when GuardarConfig runs.
        ''' </summary>
        Public Property VerifyToken As String = ""
        Public Property RelevoUrl As String = ""
        Public Property RelevoClaveConfigurada As Boolean
        Public Property NuevaRelevoClave As String = ""
        Public Property HoraInicio As Integer = 9
        Public Property HoraFin As Integer = 20
        Public Property EnviarDomingos As Boolean
        Public Property LimiteDiario As Integer = 2000
        ''' <summary>
        ''' EnviadosHoy, PendientesEnCola and BloqueadosEnCola are filled by ObtenerConfig for
        ''' display and are ignored by GuardarConfig.
        ''' </summary>
        Public Property EnviadosHoy As Integer
        Public Property PendientesEnCola As Integer
        Public Property BloqueadosEnCola As Integer
    End Class

    ''' <summary>Carga la configuracion segura de WhatsApp.</summary>
    Public Function ObtenerConfig(empresaId As Integer) As WhatsAppConfigDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The internal config is read first and then copied field by field, so the decrypted
            ' token and app secret stay inside this method.
            Dim cfg As ConfigInterna = LeerConfigInterna(cn, empresaId)
            Dim dto As New WhatsAppConfigDTO With {
                .Habilitado = cfg.Habilitado,
                .EmpresaId = If(cfg.EmpresaId = 0, empresaId, cfg.EmpresaId),
                .PhoneNumberId = cfg.PhoneNumberId,
                .WabaId = cfg.WabaId,
                .TokenConfigurado = (cfg.Token <> ""),
                .NumeroVisible = cfg.NumeroVisible,
                .LadaPais = cfg.LadaPais,
                .VersionApi = cfg.VersionApi,
                .VerifyToken = cfg.VerifyToken,
                .HoraInicio = cfg.HoraInicio,
                .HoraFin = cfg.HoraFin,
                .EnviarDomingos = cfg.EnviarDomingos,
                .LimiteDiario = cfg.LimiteDiario,
                .RelevoUrl = cfg.RelevoUrl,
                .RelevoClaveConfigurada = (cfg.RelevoClave <> "")
            }
            ' If the company row is missing, ExecuteScalar yields Nothing and the name becomes
            ' empty instead of failing.
            Using cmdE As New NpgsqlCommand("SELECT COALESCE(nombre,'') FROM tes_empresas WHERE id=@e", cn)
                cmdE.Parameters.AddWithValue("@e", dto.EmpresaId)
                Dim nombre As Object = cmdE.ExecuteScalar()
                dto.EmpresaNombre = If(nombre Is Nothing OrElse IsDBNull(nombre), "", nombre.ToString())
            End Using
            ' One scan of the company's queue computes three counters with FILTER. "Sent today"
            ' also counts ENTREGADO and LEIDO, because a message moves past ENVIADO once delivery
            ' is reported, and it uses the database's CURRENT_DATE; DrenarCola applies the same
            ' rule for its cap.
            Using cmd As New NpgsqlCommand("SELECT " &
                                           "COUNT(*) FILTER (WHERE estado IN ('ENVIADO','ENTREGADO','LEIDO') AND enviado_at::date=CURRENT_DATE), " &
                                           "COUNT(*) FILTER (WHERE estado='PENDIENTE'), " &
                                           "COUNT(*) FILTER (WHERE estado='BLOQUEADO') " &
                                           "FROM wha_cola WHERE empresa_id=@e", cn)
                cmd.Parameters.AddWithValue("@e", dto.EmpresaId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        dto.EnviadosHoy = Convert.ToInt32(dr.GetValue(0))
                        dto.PendientesEnCola = Convert.ToInt32(dr.GetValue(1))
                        dto.BloqueadosEnCola = Convert.ToInt32(dr.GetValue(2))
                    End If
                End Using
            End Using
            Return dto
        End Using
    End Function

    ''' <summary>Guarda la configuracion capturada. El token y el app_secret se conservan salvo que el DTO traiga uno nuevo.</summary>
    Public Sub GuardarConfig(dto As WhatsAppConfigDTO, Optional nuevoAppSecret As String = "")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Only an empty verify token is regenerated; a value the user typed is kept after
            ' trimming, so saving twice does not rotate it.
            Dim verifyToken As String = If(String.IsNullOrWhiteSpace(dto.VerifyToken), GenerarVerifyToken(), dto.VerifyToken.Trim())
            ' Upsert keyed on empresa_id. In the update branch, an empty @t, @sec or @rc keeps the
            ' stored token, app secret or relay key through the CASE, while every other column is
            ' overwritten. For example, saving with NuevoToken blank sends @t = "", and token =
            ' wha_config.token leaves the secret untouched.
            Dim sql As String = "INSERT INTO wha_config (empresa_id, habilitado, phone_number_id, waba_id, token, app_secret, numero_visible, lada_pais, " &
                                "version_api, verify_token, hora_inicio, hora_fin, enviar_domingos, limite_diario, relevo_url, relevo_clave) " &
                                "VALUES (@e,@h,@p,@w,@t,@sec,@n,@l,@v,@vt,@hi,@hf,@fs,@ld,@ru,@rc) " &
                                "ON CONFLICT (empresa_id) DO UPDATE SET " &
                                "habilitado=@h, phone_number_id=@p, waba_id=@w, token=CASE WHEN @t='' THEN wha_config.token ELSE @t END, " &
                                "app_secret=CASE WHEN @sec='' THEN wha_config.app_secret ELSE @sec END, numero_visible=@n, lada_pais=@l, " &
                                "version_api=@v, verify_token=@vt, hora_inicio=@hi, hora_fin=@hf, enviar_domingos=@fs, limite_diario=@ld, " &
                                "relevo_url=@ru, relevo_clave=CASE WHEN @rc='' THEN wha_config.relevo_clave ELSE @rc END, updated_at=CURRENT_TIMESTAMP"
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@e", dto.EmpresaId)
                cmd.Parameters.AddWithValue("@h", dto.Habilitado)
                cmd.Parameters.AddWithValue("@p", (If(dto.PhoneNumberId, "")).Trim())
                cmd.Parameters.AddWithValue("@w", (If(dto.WabaId, "")).Trim())
                ' El token se cifra antes de guardarse; si viene vacio se conserva el que ya hay.
                cmd.Parameters.AddWithValue("@t", If(String.IsNullOrWhiteSpace(dto.NuevoToken), "", Cifrado.Cifrar(dto.NuevoToken.Trim())))
                cmd.Parameters.AddWithValue("@sec", If(String.IsNullOrWhiteSpace(nuevoAppSecret), "", Cifrado.Cifrar(nuevoAppSecret.Trim())))
                cmd.Parameters.AddWithValue("@n", (If(dto.NumeroVisible, "")).Trim())
                ' Blank country code and API version fall back to "52" and VersionApiPorDefecto,
                ' matching the defaults LeerConfigInterna applies on read.
                cmd.Parameters.AddWithValue("@l", If(String.IsNullOrWhiteSpace(dto.LadaPais), "52", dto.LadaPais.Trim()))
                cmd.Parameters.AddWithValue("@v", If(String.IsNullOrWhiteSpace(dto.VersionApi), VersionApiPorDefecto, dto.VersionApi.Trim()))
                cmd.Parameters.AddWithValue("@vt", verifyToken)
                ' Hours are clamped so start is 0-23 and end is 0-24, where 24 means until
                ' midnight; e.g. HoraInicio 30 becomes 23 and HoraFin -1 becomes 0.
                cmd.Parameters.AddWithValue("@hi", Math.Max(0, Math.Min(23, dto.HoraInicio)))
                cmd.Parameters.AddWithValue("@hf", Math.Max(0, Math.Min(24, dto.HoraFin)))
                cmd.Parameters.AddWithValue("@fs", dto.EnviarDomingos)
                ' A negative limit is stored as 0, which DrenarCola treats as no daily cap.
                cmd.Parameters.AddWithValue("@ld", Math.Max(0, dto.LimiteDiario))
                cmd.Parameters.AddWithValue("@ru", (If(dto.RelevoUrl, "")).Trim())
                cmd.Parameters.AddWithValue("@rc", (If(dto.NuevaRelevoClave, "")).Trim())
                cmd.ExecuteNonQuery()
            End Using
            ' La primera configuracion da su canal a la empresa, como lo haria el arranque.
            SistemaBootstrap.CrearCanalesDeWhatsApp(cn)
        End Using
        ' The audit entry is written after the connection is disposed and records only the enabled
        ' flag and company id, no secrets.
        Bitacora.RegistrarBitacora("CONFIGURAR", "wha_config", dto.EmpresaId, "WhatsApp " & If(dto.Habilitado, "habilitado", "deshabilitado") & " para la empresa " & dto.EmpresaId)
    End Sub

    ''' <summary>Genera un verify token criptograficamente seguro.</summary>
    Private Function GenerarVerifyToken() As String
        ' 24 random bytes encode to exactly 32 Base64 characters with no padding. Removing '+' and
        ' '/' makes the token URL friendly, at the cost of being slightly shorter when those
        ' characters appear.
        Dim bytes(23) As Byte
        Using rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            rng.GetBytes(bytes)
        End Using
        Return Convert.ToBase64String(bytes).Replace("+", "").Replace("/", "").Replace("=", "")
    End Function

    ''' <summary>Consulta los datos del numero en Meta para confirmar que el id y el token son validos.</summary>
    Public Function ProbarConexion(empresaId As Integer, tokenNuevo As String, ByRef mensaje As String) As Boolean
        Try
            Dim cfg As ConfigInterna
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                cfg = LeerConfigInterna(cn, empresaId)
            End Using
            ' A token typed but not yet saved overrides the stored one in memory only, so a
            ' candidate token can be tested before GuardarConfig persists it.
            If Not String.IsNullOrWhiteSpace(tokenNuevo) Then cfg.Token = tokenNuevo.Trim()
            If cfg.PhoneNumberId = "" Then
                mensaje = "Falta el identificador del numero (Phone Number ID) que da Meta."
                Return False
            End If
            If cfg.Token = "" Then
                mensaje = "Falta el token de acceso permanente."
                Return False
            End If
            ' A read-only GET on the phone-number node. Success proves that the phone id, token
            ' and API version work together, without sending any message.
            Dim url As String = RaizGraph() & cfg.VersionApi & "/" & cfg.PhoneNumberId & "?fields=display_phone_number,verified_name,quality_rating"
            Using req As New HttpRequestMessage(HttpMethod.Get, url)
                req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", cfg.Token)
                Dim resp As HttpResponseMessage = Net48Compat.Send(httpCliente, req)
                Dim cuerpo As String = resp.Content.ReadAsStringAsync().Result
                If Not resp.IsSuccessStatusCode Then
                    mensaje = "Meta rechazo la consulta: " & DescribirError(cuerpo, resp.StatusCode)
                    Return False
                End If
                ' TextoJson tolerates a missing object or field, so an unexpected but successful
                ' body still yields a message with empty parts instead of an exception.
                Dim json As JsonObject = TryCast(JsonNode.Parse(cuerpo), JsonObject)
                Dim telefono As String = TextoJson(json, "display_phone_number")
                Dim nombre As String = TextoJson(json, "verified_name")
                Dim calidad As String = TextoJson(json, "quality_rating")
                mensaje = "Conectado como " & nombre & " (" & telefono & "). Calidad del numero: " & If(calidad = "", "sin calificar", calidad) & "."
                Return True
            End Using
        Catch ex As Exception
            mensaje = "No se pudo contactar a Meta: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Convierte un error de la API, que llega en JSON, en un mensaje legible.</summary>
    Private Function DescribirError(cuerpo As String, codigo As System.Net.HttpStatusCode) As String
        Try
            Dim json As JsonObject = TryCast(JsonNode.Parse(cuerpo), JsonObject)
            ' Prefers the user-facing error_user_msg, then message, and appends the code, e.g.
            ' {"error":{"message":"Invalid token","code":190}} becomes "Invalid token (codigo
            ' 190)"; an error object without a message falls back to the raw body.
            If json IsNot Nothing AndAlso json.ContainsKey("error") Then
                Dim err As JsonObject = TryCast(json("error"), JsonObject)
                Dim msg As String = TextoJson(err, "error_user_msg")
                If msg = "" Then msg = TextoJson(err, "message")
                Dim code As String = TextoJson(err, "code")
                Return If(msg = "", cuerpo, msg) & If(code = "", "", " (codigo " & code & ")")
            End If
        Catch
        End Try
        ' Reached when the body is not JSON or has no "error" key; the parse exception is
        ' swallowed so the caller still gets text, e.g. status 502 with an HTML body becomes "502
        ' <html...".
        Return CInt(codigo).ToString() & " " & cuerpo
    End Function

    ''' <summary>Lee una propiedad de un objeto JSON; si falta o es nula, regresa cadena vacia.</summary>
    Public Function TextoJson(o As JsonObject, clave As String) As String
        ' A key that is present with a JSON null counts as missing. Non-string values come back as
        ' their JSON text, so a numeric code such as 190 becomes "190".
        If o Is Nothing OrElse Not o.ContainsKey(clave) OrElse o(clave) Is Nothing Then Return ""
        Return o(clave).ToString()
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' Telefonos -> formato E.164 de 10 digitos para Mexico (sin el signo +)
    ''' ---------------------------------------------------------------------------------------

    ''' <summary>
    ''' Convierte un telefono capturado a la forma 52 + 10 digitos. Devuelve cadena vacia si
    ''' no es un numero valido a 10 digitos.
    ''' </summary>
    Public Function NormalizarTelefono(crudo As String, Optional ladaPais As String = "52") As String
        If String.IsNullOrWhiteSpace(crudo) Then Return ""
        ' Every non-digit is dropped first, so "+52 (55) 1234-5678" and "55.1234.5678" reach the
        ' rules below as plain digit strings.
        Dim digitos As String = New String(crudo.Where(Function(c) Char.IsDigit(c)).ToArray())
        If digitos = "" Then Return ""
        ' Quita marcaciones de salida usadas en Mexico: "01..." y el "044"/"045" de celular.
        If digitos.Length > 10 AndAlso digitos.StartsWith("01") Then digitos = digitos.Substring(2)
        If digitos.Length > 10 Then
            If digitos.StartsWith("044") OrElse digitos.StartsWith("045") Then digitos = digitos.Substring(3)
        End If
        ' Mexico examples: "5215512345678" (13 digits, old mobile 1) gives "525512345678";
        ' "525512345678" is kept; "15512345678" drops the 1; "5512345678" gets "52" prepended. Any
        ' other length returns "".
        If ladaPais = "52" Then
            If digitos.Length = 13 AndAlso digitos.StartsWith("521") Then Return "52" & digitos.Substring(3)
            If digitos.Length = 12 AndAlso digitos.StartsWith("52") Then Return digitos
            If digitos.Length = 11 AndAlso digitos.StartsWith("1") Then Return "52" & digitos.Substring(1)
            If digitos.Length = 10 Then Return "52" & digitos
        Else
            If digitos.StartsWith(ladaPais) AndAlso digitos.Length >= ladaPais.Length + 8 Then Return digitos
            If digitos.Length >= 8 AndAlso digitos.Length <= 11 Then Return ladaPais & digitos
        End If
        Return ""
    End Function

    ''' <summary>Devuelve un telefono E.164 con el formato bonito (+52 55 1234 5678).</summary>
    Public Function TelefonoLegible(e164 As String) As String
        If String.IsNullOrWhiteSpace(e164) Then Return ""
        ' Only a 12-character value starting with 52 is split as "+52 55 1234 5678". Anything
        ' else, including raw unnormalized phones stored in blocked queue rows, is shown as "+"
        ' followed by the input unchanged.
        If e164.Length = 12 AndAlso e164.StartsWith("52") Then
            Return "+52 " & e164.Substring(2, 2) & " " & e164.Substring(4, 4) & " " & e164.Substring(8)
        End If
        Return "+" & e164
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' Consentimiento (opt-in), ventana de 24 horas y regla de envio
    ''' ---------------------------------------------------------------------------------------

    ''' <summary>Indica si hay un consentimiento vigente (aceptado) para el telefono dado.</summary>
    Public Function TieneConsentimiento(cn As NpgsqlConnection, empresaId As Integer, telefono As String) As Boolean
        If String.IsNullOrWhiteSpace(telefono) Then Return False
        ' The phone must already be normalized, because GrabarConsentimiento stores the normalized
        ' form and keeps one row per (empresa_id, telefono), so the scalar is that row's single
        ' state.
        Using cmd As New NpgsqlCommand("SELECT estado FROM wha_consentimiento WHERE empresa_id=@e AND telefono=@t", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", telefono)
            Dim estado As Object = cmd.ExecuteScalar()
            If estado Is Nothing OrElse IsDBNull(estado) Then Return False
            Return String.Equals(estado.ToString(), "ACEPTADO", StringComparison.OrdinalIgnoreCase)
        End Using
    End Function

    ''' <summary>
    ''' Regla de envio: se puede escribirle si el numero no esta dado de baja y si hay ventana de
    ''' 24 horas abierta o un consentimiento (opt-in) vigente.
    ''' </summary>
    Public Function PuedeEscribirle(cn As NpgsqlConnection, empresaId As Integer, telefono As String) As Boolean
        If String.IsNullOrWhiteSpace(telefono) Then Return False
        ' The order sets precedence: an opt-out blocks even with an open window, an open window
        ' allows sending without opt-in, and only then is an ACEPTADO consent required. For
        ' example, BAJA with an open window returns False.
        If EstaDadoDeBaja(cn, empresaId, telefono) Then Return False
        If VentanaAbierta(cn, empresaId, telefono) Then Return True
        Return TieneConsentimiento(cn, empresaId, telefono)
    End Function

    ''' <summary>Indica si el numero esta dado de baja.</summary>
    Public Function EstaDadoDeBaja(cn As NpgsqlConnection, empresaId As Integer, telefono As String) As Boolean
        ' Reads the same consent row as TieneConsentimiento; no row or a NULL state means not
        ' opted out.
        Using cmd As New NpgsqlCommand("SELECT estado FROM wha_consentimiento WHERE empresa_id=@e AND telefono=@t", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", telefono)
            Dim estado As Object = cmd.ExecuteScalar()
            If estado Is Nothing OrElse IsDBNull(estado) Then Return False
            Return String.Equals(estado.ToString(), "BAJA", StringComparison.OrdinalIgnoreCase)
        End Using
    End Function

    ''' <summary>Registra un consentimiento capturando el telefono crudo tal como lo dio el cliente.</summary>
    Public Sub RegistrarConsentimiento(empresaId As Integer, tipo As String, destinatarioId As Integer,
                                       telefonoCrudo As String, estado As String, origen As String, texto As String, usuarioId As Integer)
        Dim telefono As String
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim cfg As ConfigInterna = LeerConfigInterna(cn, empresaId)
            ' Normalization uses the company's configured country code, so the same raw phone can
            ' normalize differently for companies with different codes.
            telefono = NormalizarTelefono(telefonoCrudo, cfg.LadaPais)
            If telefono = "" Then
                ' An invalid phone throws, with the raw input in the message, before anything is
                ' written or audited.
                Throw New Exception("El telefono '" & telefonoCrudo & "' no es un numero valido a 10 digitos.")
            End If
            GrabarConsentimiento(cn, empresaId, tipo, destinatarioId, telefono, telefonoCrudo, estado, origen, texto, usuarioId)
        End Using
        ' The audit entry is written after the connection is closed and shows the formatted phone
        ' plus the new state and origin.
        Bitacora.RegistrarBitacora("CONSENTIMIENTO", "wha_consentimiento", destinatarioId, tipo & " " & destinatarioId & " (" & TelefonoLegible(telefono) & ") -> " & estado & " [" & origen & "]")
    End Sub

    ''' <summary>Inserta o actualiza un consentimiento ya normalizado, sin validar formato ni bitacorar.</summary>
    Public Sub GrabarConsentimiento(cn As NpgsqlConnection, empresaId As Integer, tipo As String, destinatarioId As Integer,
                                    e164 As String, telefonoCrudo As String, estado As String, origen As String, texto As String, usuarioId As Integer)
        ' Upsert keyed by (empresa_id, telefono), so one phone has one consent row per company.
        ' Capturing the same phone for another client or provider reassigns that row, and its
        ' state, to the new recipient.
        Using cmd As New NpgsqlCommand("INSERT INTO wha_consentimiento (empresa_id, destinatario_tipo, destinatario_id, telefono, telefono_crudo, " &
                                       "estado, origen, texto, fecha, usuario_id) " &
                                       "VALUES (@e,@dt,@di,@t,@tc,@es,@o,@tx,CURRENT_TIMESTAMP,@u) " &
                                       "ON CONFLICT (empresa_id, telefono) DO UPDATE SET " &
                                       "destinatario_tipo=@dt, destinatario_id=@di, telefono_crudo=@tc, estado=@es, origen=@o, texto=@tx, " &
                                       "fecha=CURRENT_TIMESTAMP, usuario_id=@u, updated_at=CURRENT_TIMESTAMP", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@dt", If(tipo, "CLIENTE"))
            cmd.Parameters.AddWithValue("@di", destinatarioId)
            cmd.Parameters.AddWithValue("@t", e164)
            cmd.Parameters.AddWithValue("@tc", If(telefonoCrudo, ""))
            ' The state is upper-cased so values such as "aceptado" or "baja" match the
            ' case-insensitive comparisons in TieneConsentimiento and EstaDadoDeBaja; Nothing
            ' becomes PENDIENTE, which neither check treats as allowing nor blocking.
            cmd.Parameters.AddWithValue("@es", If(estado, "PENDIENTE").ToUpperInvariant())
            cmd.Parameters.AddWithValue("@o", If(origen, ""))
            cmd.Parameters.AddWithValue("@tx", If(texto, ""))
            cmd.Parameters.AddWithValue("@u", usuarioId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Indica si la ventana de servicio de 24 h con este numero sigue abierta.</summary>
    Public Function VentanaAbierta(cn As NpgsqlConnection, empresaId As Integer, telefono As String) As Boolean
        ' The expiry comparison runs in the database against its own clock; no row or a NULL
        ' expiry reads as a closed window.
        Using cmd As New NpgsqlCommand("SELECT ventana_vence_at > CURRENT_TIMESTAMP FROM wha_conversaciones WHERE empresa_id=@e AND telefono=@t", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", telefono)
            Dim resultado As Object = cmd.ExecuteScalar()
            Return resultado IsNot Nothing AndAlso Not IsDBNull(resultado) AndAlso Convert.ToBoolean(resultado)
        End Using
    End Function

    ''' <summary>Abre o renueva la ventana de servicio de 24 h cuando llega un mensaje del cliente, en su canal.</summary>
    Public Sub AbrirVentana(cn As NpgsqlConnection, empresaId As Integer, telefono As String, horas As Integer, origen As String, Optional canalId As Integer = 0)
        ' A channel id of 0 or less is replaced by WhatsAppCanalesPos.CanalPorOmision, since the
        ' conversation key includes the channel.
        If canalId <= 0 Then canalId = WhatsAppCanalesPos.CanalPorOmision(cn, empresaId)
        ' The hours are concatenated as text and cast to an interval, e.g. horas 24 gives '24
        ' hours'. On conflict, the expiry is reset to now plus that interval, not added to the
        ' previous expiry.
        Using cmd As New NpgsqlCommand("INSERT INTO wha_conversaciones (empresa_id, canal_id, telefono, ultimo_entrante_at, ventana_vence_at, origen) " &
                                       "VALUES (@e,@k,@t,CURRENT_TIMESTAMP,CURRENT_TIMESTAMP + (@h || ' hours')::interval,@o) " &
                                       "ON CONFLICT (empresa_id, canal_id, telefono) DO UPDATE SET " &
                                       "ultimo_entrante_at=CURRENT_TIMESTAMP, ventana_vence_at=CURRENT_TIMESTAMP + (@h || ' hours')::interval, origen=@o, updated_at=CURRENT_TIMESTAMP", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@k", canalId)
            cmd.Parameters.AddWithValue("@t", telefono)
            cmd.Parameters.AddWithValue("@h", horas.ToString())
            cmd.Parameters.AddWithValue("@o", If(origen, "ORGANICA"))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' Encolado de mensajes salientes
    ''' ---------------------------------------------------------------------------------------

    ''' <summary>
    ''' Encola un mensaje para el evento indicado. Resuelve la plantilla, la priorizacion y el
    ''' consentimiento. Devuelve el id de la cola o 0 si no hay nada que enviar (evento
    ''' desactivado o WhatsApp deshabilitado) o si ocurre un error.
    ''' </summary>
    Public Function Encolar(empresaId As Integer, eventoCodigo As String, destinatarioTipo As String, destinatarioId As Integer,
                            telefonoCrudo As String, parametros As Dictionary(Of String, String), Optional documentoId As Long = 0,
                            Optional adjuntoUrl As String = "", Optional adjuntoNombre As String = "") As Long
        ' Wraps EncolarEn with its own connection and turns any exception into a logged warning
        ' and 0, so a messaging failure does not abort the caller's business operation. 0
        ' therefore means disabled, inactive event or error alike.
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Return EncolarEn(cn, empresaId, eventoCodigo, destinatarioTipo, destinatarioId, telefonoCrudo, parametros, documentoId, adjuntoUrl, adjuntoNombre)
            End Using
        Catch ex As Exception
            Serilog.Log.Warning(ex, "No se pudo encolar el mensaje de WhatsApp del evento {Evento}", eventoCodigo)
            Return 0
        End Try
    End Function

    ''' <summary>Encola un mensaje reutilizando una conexion ya abierta (para llamarse dentro de otra transaccion).</summary>
    Public Function EncolarEn(cn As NpgsqlConnection, empresaId As Integer, eventoCodigo As String, destinatarioTipo As String, destinatarioId As Integer,
                              telefonoCrudo As String, parametros As Dictionary(Of String, String), documentoId As Long,
                              adjuntoUrl As String, adjuntoNombre As String) As Long
        ' Only a disabled company or a missing or inactive event skips the insert. Every other
        ' case writes a queue row, even when the message cannot be sent.
        Dim cfg As ConfigInterna = LeerConfigInterna(cn, empresaId)
        If Not cfg.Habilitado Then Return 0

        Dim evento As EventoConfiguradoDTO = WhatsAppEventosPos.ObtenerConfigurado(cn, empresaId, eventoCodigo)
        If evento Is Nothing OrElse Not evento.Activo Then Return 0

        Dim telefono As String = NormalizarTelefono(telefonoCrudo, cfg.LadaPais)
        Dim estado As String = "PENDIENTE"
        Dim detalle As String = ""
        ' An empty normalized phone or a failed permission check stores the row as BLOQUEADO with
        ' a readable reason. DrenarCola only picks PENDIENTE rows, but the row stays visible in
        ' ListarCola and can be revived with Reintentar.
        If telefono = "" Then
            estado = "BLOQUEADO"
            detalle = If(String.IsNullOrWhiteSpace(telefonoCrudo), "El destinatario no tiene telefono capturado.",
                         "El telefono '" & telefonoCrudo & "' no es un numero valido a 10 digitos.")
        ElseIf Not PuedeEscribirle(cn, empresaId, telefono) Then
            estado = "BLOQUEADO"
            detalle = "Sin consentimiento (opt-in) registrado para " & TelefonoLegible(telefono) & "."
        End If

        ' Parameters are stored as jsonb and looked up by name when the message is built, so the
        ' dictionary keys must match the template's variable names; Nothing is stored as an empty
        ' object.
        Dim parametrosJson As String = System.Text.Json.JsonSerializer.Serialize(If(parametros, New Dictionary(Of String, String)))
        Using cmd As New NpgsqlCommand("INSERT INTO wha_cola (empresa_id, evento_codigo, plantilla_id, destinatario_tipo, destinatario_id, telefono, " &
                                       "parametros, documento_id, adjunto_url, adjunto_nombre, prioridad, estado, error, proximo_intento) " &
                                       "VALUES (@e,@ev,@pl,@dt,@di,@t,@p::jsonb,@doc,@au,@an,@pr,@es,@err,CURRENT_TIMESTAMP) RETURNING id", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@ev", eventoCodigo)
            ' Plantilla id 0 is stored as NULL; EnviarDeLaCola reads it back as 0, and
            ' EnviarMensaje then fails with "no template".
            If evento.PlantillaId > 0 Then
                cmd.Parameters.AddWithValue("@pl", evento.PlantillaId)
            Else
                cmd.Parameters.AddWithValue("@pl", DBNull.Value)
            End If
            cmd.Parameters.AddWithValue("@dt", If(destinatarioTipo, ""))
            cmd.Parameters.AddWithValue("@di", destinatarioId)
            ' The normalized phone is stored when valid; otherwise the raw input is kept so the
            ' operator can see what was captured.
            cmd.Parameters.AddWithValue("@t", If(telefono <> "", telefono, If(telefonoCrudo, "")))
            cmd.Parameters.AddWithValue("@p", parametrosJson)
            cmd.Parameters.AddWithValue("@doc", documentoId)
            cmd.Parameters.AddWithValue("@au", If(adjuntoUrl, ""))
            cmd.Parameters.AddWithValue("@an", If(adjuntoNombre, ""))
            cmd.Parameters.AddWithValue("@pr", evento.Prioridad)
            cmd.Parameters.AddWithValue("@es", estado)
            cmd.Parameters.AddWithValue("@err", detalle)
            ' proximo_intento is set to now in the insert, so a PENDIENTE row is eligible on the
            ' next DrenarCola pass, and RETURNING id gives the caller the new queue id.
            Return Convert.ToInt64(cmd.ExecuteScalar())
        End Using
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' Cola de despacho por lotes
    ''' ---------------------------------------------------------------------------------------

    ''' <summary>
    ''' Envia los mensajes pendientes de la cola, por lotes, respetando el horario y el limite
    ''' diario de cada empresa. Devuelve cuantos salieron bien.
    ''' </summary>
    Public Function DrenarCola(Optional maximo As Integer = 50, Optional ignorarHorario As Boolean = False) As Integer
        Dim enviados As Integer = 0
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Empresas con WhatsApp habilitado.
            Dim empresas As New List(Of Integer)
            ' Only enabled companies are drained, in ascending id order; the list is fully read
            ' before any sending, because the connection can run one command at a time.
            Using cmd As New NpgsqlCommand("SELECT empresa_id FROM wha_config WHERE habilitado=true ORDER BY empresa_id", cn)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        empresas.Add(dr.GetInt32(0))
                    End While
                End Using
            End Using
            For Each empresaId As Integer In empresas
                Dim cfg As ConfigInterna = LeerConfigInterna(cn, empresaId)
                ' With ignorarHorario False, a company outside its hours or on a blocked Sunday is
                ' skipped for this pass and its rows stay PENDIENTE.
                If Not ignorarHorario AndAlso Not DentroDeHorario(cfg) Then Continue For
                ' Tope diario.
                Dim hoy As Integer = 0
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM wha_cola WHERE empresa_id=@e AND enviado_at::date=CURRENT_DATE AND estado IN ('ENVIADO','ENTREGADO','LEIDO')", cn)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    hoy = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
                ' The cap counts only messages sent today (ENVIADO, ENTREGADO, LEIDO by database
                ' date), so failed attempts do not consume it.
                If cfg.LimiteDiario > 0 AndAlso hoy >= cfg.LimiteDiario Then
                    Serilog.Log.Warning("WhatsApp: la empresa {Empresa} llego a su tope diario de {Tope} mensajes", empresaId, cfg.LimiteDiario)
                    Continue For
                End If
                ' The batch is the smaller of maximo and the remaining allowance; e.g. limit 2000,
                ' 1990 sent and maximo 50 give 10. With no cap, maximo is used.
                Dim hueco As Integer = If(cfg.LimiteDiario > 0, Math.Min(maximo, cfg.LimiteDiario - hoy), maximo)
                ' Toma un lote ordenado por prioridad y por orden de llegada.
                Dim ids As New List(Of Long)
                ' Higher prioridad goes first and ties go by arrival order; rows still waiting for
                ' their retry delay are excluded.
                Using cmd As New NpgsqlCommand("SELECT id FROM wha_cola WHERE empresa_id=@e AND estado='PENDIENTE' " &
                                               "AND (proximo_intento IS NULL OR proximo_intento <= CURRENT_TIMESTAMP) " &
                                               "ORDER BY prioridad DESC, id ASC LIMIT @n", cn)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    cmd.Parameters.AddWithValue("@n", hueco)
                    Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            ids.Add(dr.GetInt64(0))
                        End While
                    End Using
                End Using
                For Each idCola As Long In ids
                    ' Messages are sent one by one on the shared connection, and only successes
                    ' count toward the returned total.
                    If EnviarDeLaCola(cn, idCola, cfg) Then enviados += 1
                Next
            Next
        End Using
        Return enviados
    End Function

    ''' <summary>Indica si el momento actual cae dentro de la ventana horaria de envio.</summary>
    Private Function DentroDeHorario(cfg As ConfigInterna) As Boolean
        ' The local process clock is used here, while the daily cap uses the database date.
        Dim ahora As DateTime = Date.Now
        If Not cfg.EnviarDomingos AndAlso ahora.DayOfWeek = DayOfWeek.Sunday Then Return False
        ' With the default 9 and 20, 19:59 is inside and 20:00 is outside. A start later than the
        ' end, e.g. 22 and 6, is false at every hour, and equal values allow all day.
        If cfg.HoraInicio = cfg.HoraFin Then Return True
        Return ahora.Hour >= cfg.HoraInicio AndAlso ahora.Hour < cfg.HoraFin
    End Function

    ''' <summary>Envia un mensaje ya encolado y marca el resultado. Regresa True si salio bien.</summary>
    Private Function EnviarDeLaCola(cn As NpgsqlConnection, id As Long, cfg As ConfigInterna) As Boolean
        Dim telefono As String = "", parametrosJson As String = "{}", adjuntoUrl As String = "", adjuntoNombre As String = ""
        Dim plantillaId As Integer = 0, intentos As Integer = 0
        Using cmd As New NpgsqlCommand("SELECT COALESCE(plantilla_id,0), telefono, COALESCE(parametros::text,'{}'), COALESCE(adjunto_url,''), COALESCE(adjunto_nombre,''), intentos " &
                                       "FROM wha_cola WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                ' A queue id that no longer exists returns False without writing anything.
                If Not dr.Read() Then Return False
                plantillaId = dr.GetInt32(0)
                telefono = dr.GetString(1)
                parametrosJson = dr.GetString(2)
                adjuntoUrl = dr.GetString(3)
                adjuntoNombre = dr.GetString(4)
                intentos = dr.GetInt32(5)
            End Using
        End Using

        ' EnviarMensaje checks opt-in and opt-out again at send time, so consent withdrawn after
        ' queueing makes the attempt fail and go through the retry path below.
        Dim resultado As WhatsAppResultadoDTO = EnviarMensaje(cn, cfg, plantillaId, telefono, parametrosJson, adjuntoUrl, adjuntoNombre)
        If resultado.Exito Then
            ' On success the message id from the response is stored, so later delivery and read
            ' updates can find the row, and any earlier error text is cleared.
            Using cmd As New NpgsqlCommand("UPDATE wha_cola SET estado='ENVIADO', wa_message_id=@wa, enviado_at=CURRENT_TIMESTAMP, " &
                                           "intentos=intentos+1, error='' WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@wa", resultado.WaMessageId)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
            Return True
        End If

        ' Fallo. Reintenta con espera creciente hasta el tope; luego lo aparta.
        Dim nuevoIntento As Integer = intentos + 1
        ' The fifth consecutive failure marks the row FALLIDO; DrenarCola no longer selects it,
        ' and only Reintentar brings it back.
        Dim aparta As Boolean = (nuevoIntento >= MaxIntentos)
        Dim detalle As String = If(resultado.Mensaje, "")
        ' The error is cut to 500 characters before storage.
        If detalle.Length > 500 Then detalle = detalle.Substring(0, 500)
        Using cmd As New NpgsqlCommand("UPDATE wha_cola SET estado=@es, intentos=@i, error=@err, " &
                                       "proximo_intento=CURRENT_TIMESTAMP + (@min || ' minutes')::interval WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@es", If(aparta, "FALLIDO", "PENDIENTE"))
            cmd.Parameters.AddWithValue("@i", nuevoIntento)
            cmd.Parameters.AddWithValue("@err", detalle)
            ' The delay grows as 3 to the power of the attempt number: failures 1-4 wait 3, 9, 27
            ' and 81 minutes. The fifth failure still writes 243 minutes, but the row is FALLIDO
            ' by then and the delay is no longer used.
            cmd.Parameters.AddWithValue("@min", CInt(3 ^ nuevoIntento).ToString())
            cmd.Parameters.AddWithValue("@id", id)
            cmd.ExecuteNonQuery()
        End Using
        Return False
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' Envio a Meta: plantilla o texto libre
    ''' ---------------------------------------------------------------------------------------

    Public Class WhatsAppResultadoDTO
        Public Property Exito As Boolean
        Public Property Mensaje As String = ""
        ''' <summary>
        ''' WaMessageId stays empty on every failure result and also on a success whose response
        ''' lacks messages[0].id.
        ''' </summary>
        Public Property WaMessageId As String = ""
    End Class

    ''' <summary>
    ''' Arma y envia el mensaje. Si la ventana de 24 h con el cliente sigue abierta, se manda
    ''' como texto libre; si no, como plantilla aprobada por Meta.
    ''' </summary>
    Public Function EnviarMensaje(cn As NpgsqlConnection, cfg As ConfigInterna, plantillaId As Integer, telefono As String,
                                  parametrosJson As String, adjuntoUrl As String, adjuntoNombre As String) As WhatsAppResultadoDTO
        ' The checks run in order (credentials, permission to write, template) and each returns a
        ' failed result with its reason instead of throwing.
        If cfg.PhoneNumberId = "" OrElse cfg.Token = "" Then
            Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "WhatsApp no esta configurado (falta el numero o el token)."}
        End If
        If Not PuedeEscribirle(cn, cfg.EmpresaId, telefono) Then
            Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "Sin consentimiento (opt-in) registrado para este numero."}
        End If

        Dim plantilla As PlantillaDTO = WhatsAppPlantillasPos.Obtener(cn, plantillaId)
        If plantilla Is Nothing Then
            Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "El evento no tiene plantilla asignada."}
        End If
        Dim parametros As Dictionary(Of String, String)
        Try
            ' Unparsable JSON becomes an empty dictionary, so every template variable falls back
            ' to "-" rather than the send failing.
            parametros = System.Text.Json.JsonSerializer.Deserialize(Of Dictionary(Of String, String))(If(parametrosJson, "{}"))
        Catch
            parametros = New Dictionary(Of String, String)
        End Try

        ' Dentro de la ventana de servicio se puede mandar texto libre.
        Dim cuerpo As JsonObject
        ' With the window open, the template is rendered to plain text by
        ' WhatsAppPlantillasPos.Render and sent as free text, and the attachment is not included.
        ' With the window closed, an approved template is required and the document header can
        ' carry the attachment.
        If VentanaAbierta(cn, cfg.EmpresaId, telefono) Then
            cuerpo = ArmarTextoLibre(telefono, WhatsAppPlantillasPos.Render(plantilla, parametros))
        Else
            cuerpo = ArmarPlantilla(telefono, plantilla, parametros, adjuntoUrl, adjuntoNombre)
        End If
        Return Postear(cfg, cuerpo)
    End Function

    ''' <summary>
    ''' preview_url is false, so links in the text are not expanded into previews.
    ''' </summary>
    Private Function ArmarTextoLibre(telefono As String, texto As String) As JsonObject
        Return New JsonObject From {
            {"messaging_product", "whatsapp"},
            {"recipient_type", "individual"},
            {"to", telefono},
            {"type", "text"},
            {"text", New JsonObject From {{"preview_url", False}, {"body", texto}}}
        }
    End Function

    Private Function ArmarPlantilla(telefono As String, plantilla As PlantillaDTO, parametros As Dictionary(Of String, String),
                                    adjuntoUrl As String, adjuntoNombre As String) As JsonObject
        Dim componentes As New JsonArray()
        ' Encabezado: documento adjunto o variables de texto.
        If plantilla.EncabezadoTipo = "DOCUMENT" AndAlso Not String.IsNullOrWhiteSpace(adjuntoUrl) Then
            componentes.Add(New JsonObject From {
                {"type", "header"},
                {"parameters", New JsonArray(New JsonObject From {
                    {"type", "document"},
                    {"document", New JsonObject From {{"link", adjuntoUrl}, {"filename", If(String.IsNullOrWhiteSpace(adjuntoNombre), "documento.pdf", adjuntoNombre)}}}
                })}
            })
        ElseIf plantilla.EncabezadoTipo = "TEXT" AndAlso plantilla.VariablesEncabezado.Count > 0 Then
            Dim paramsH As New JsonArray()
            For Each nombreVar As String In plantilla.VariablesEncabezado
                paramsH.Add(New JsonObject From {{"type", "text"}, {"text", ValorDe(parametros, nombreVar)}})
            Next
            componentes.Add(New JsonObject From {{"type", "header"}, {"parameters", paramsH}})
        End If
        ' Cuerpo: las variables con nombre en orden.
        If plantilla.Variables.Count > 0 Then
            Dim paramsC As New JsonArray()
            For Each nombreVar As String In plantilla.Variables
                paramsC.Add(New JsonObject From {{"type", "text"}, {"text", ValorDe(parametros, nombreVar)}})
            Next
            componentes.Add(New JsonObject From {{"type", "body"}, {"parameters", paramsC}})
        End If

        Dim tpl As New JsonObject From {{"name", plantilla.NombreMeta}, {"language", New JsonObject From {{"code", plantilla.Idioma}}}}
        ' The components key is omitted when there are no header or body parameters, so templates
        ' without variables send only name and language.
        If componentes.Count > 0 Then tpl.Add("components", componentes)
        Return New JsonObject From {
            {"messaging_product", "whatsapp"},
            {"recipient_type", "individual"},
            {"to", telefono},
            {"type", "template"},
            {"template", tpl}
        }
    End Function

    Private Function ValorDe(parametros As Dictionary(Of String, String), clave As String) As String
        Dim v As String = Nothing
        If parametros IsNot Nothing AndAlso parametros.TryGetValue(clave, v) AndAlso Not String.IsNullOrWhiteSpace(v) Then
            ' Line breaks and tabs become spaces and the result is trimmed, e.g. "Calle 1" &
            ' vbCrLf & "Centro" becomes "Calle 1 Centro". vbCrLf is replaced before vbLf so a CRLF
            ' pair yields a single space.
            Return v.Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbTab, " ").Trim()
        End If
        ' A missing, Nothing or blank value becomes "-", so the parameter count still matches the
        ' template.
        Return "-"
    End Function

    ''' <summary>Hace el POST de un mensaje a la Graph API de Meta.</summary>
    Private Function Postear(cfg As ConfigInterna, cuerpo As JsonObject) As WhatsAppResultadoDTO
        Try
            Dim url As String = RaizGraph() & cfg.VersionApi & "/" & cfg.PhoneNumberId & "/messages"
            Using req As New HttpRequestMessage(HttpMethod.Post, url)
                req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", cfg.Token)
                req.Content = New StringContent(cuerpo.ToJsonString(), Encoding.UTF8, "application/json")
                Dim resp As HttpResponseMessage = Net48Compat.Send(httpCliente, req)
                Dim texto As String = resp.Content.ReadAsStringAsync().Result
                ' A non-success status is turned into a readable message through DescribirError.
                If Not resp.IsSuccessStatusCode Then
                    Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = DescribirError(texto, resp.StatusCode)}
                End If
                Dim json As JsonObject = TryCast(JsonNode.Parse(texto), JsonObject)
                Dim waId As String = ""
                ' A success status counts as sent even when no message id can be extracted.
                If json IsNot Nothing AndAlso json.ContainsKey("messages") Then
                    Dim mensajes As JsonArray = TryCast(json("messages"), JsonArray)
                    If mensajes IsNot Nothing AndAlso mensajes.Count > 0 Then waId = TextoJson(TryCast(mensajes(0), JsonObject), "id")
                End If
                Return New WhatsAppResultadoDTO With {.Exito = True, .WaMessageId = waId, .Mensaje = "Enviado."}
            End Using
        Catch ex As Exception
            Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = ex.Message}
        End Try
    End Function

    ''' <summary>Responde con texto libre, respetando ventana, opt-in y baja, y lo registra.</summary>
    Public Function ResponderTexto(cn As NpgsqlConnection, empresaId As Integer, telefono As String, texto As String) As WhatsAppResultadoDTO
        Dim cfg As ConfigInterna = LeerConfigInterna(cn, empresaId)
        ' ResponderTexto, ResponderMenu and ResponderDocumento all apply the same enabled and
        ' permission checks before contacting the Graph API, and log the outgoing message only
        ' after a post is attempted.
        If Not cfg.Habilitado Then Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "WhatsApp esta deshabilitado."}
        If Not PuedeEscribirle(cn, empresaId, telefono) Then
            Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "No se le puede escribir a este numero (baja o sin ventana abierta)."}
        End If
        Dim resultado As WhatsAppResultadoDTO = Postear(cfg, ArmarTextoLibre(telefono, texto))
        ' Both outcomes are logged in the inbox as SALIDA, with state ENVIADO or FALLIDO, so
        ' failed replies stay visible.
        RegistrarMensaje(cn, empresaId, "SALIDA", telefono, resultado.WaMessageId, "text", texto, If(resultado.Exito, "ENVIADO", "FALLIDO"))
        Return resultado
    End Function

    ''' <summary>Responde con un mensaje interactivo de opciones (botones o lista), dentro de la ventana.</summary>
    Public Function ResponderMenu(cn As NpgsqlConnection, empresaId As Integer, telefono As String, cuerpo As String,
                                  opciones As List(Of KeyValuePair(Of String, String)), Optional tituloLista As String = "Ver opciones") As WhatsAppResultadoDTO
        Dim cfg As ConfigInterna = LeerConfigInterna(cn, empresaId)
        If Not cfg.Habilitado Then Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "WhatsApp esta deshabilitado."}
        If Not PuedeEscribirle(cn, empresaId, telefono) Then
            Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "No se le puede escribir a este numero."}
        End If
        Dim interactivo As JsonObject
        ' Up to three options are sent as reply buttons with titles cut to 20 characters; more
        ' options become a list limited to the first 10 rows with titles cut to 24. For example,
        ' five options produce a list of five rows.
        If opciones.Count <= 3 Then
            Dim botones As New JsonArray()
            For Each op As KeyValuePair(Of String, String) In opciones
                botones.Add(New JsonObject From {{"type", "reply"}, {"reply", New JsonObject From {{"id", op.Key}, {"title", Recortar(op.Value, 20)}}}})
            Next
            interactivo = New JsonObject From {
                {"type", "button"},
                {"body", New JsonObject From {{"text", cuerpo}}},
                {"action", New JsonObject From {{"buttons", botones}}}
            }
        Else
            Dim filas As New JsonArray()
            For Each op As KeyValuePair(Of String, String) In opciones.Take(10)
                filas.Add(New JsonObject From {{"id", op.Key}, {"title", Recortar(op.Value, 24)}})
            Next
            interactivo = New JsonObject From {
                {"type", "list"},
                {"body", New JsonObject From {{"text", cuerpo}}},
                {"action", New JsonObject From {{"button", Recortar(tituloLista, 20)}, {"sections", New JsonArray(New JsonObject From {{"title", Recortar(tituloLista, 24)}, {"rows", filas}})}}}
            }
        End If
        Dim payload As New JsonObject From {
            {"messaging_product", "whatsapp"},
            {"recipient_type", "individual"},
            {"to", telefono},
            {"type", "interactive"},
            {"interactive", interactivo}
        }
        Dim res As WhatsAppResultadoDTO = Postear(cfg, payload)
        ' The menu is logged with its body text only; the option labels are not stored.
        RegistrarMensaje(cn, empresaId, "SALIDA", telefono, res.WaMessageId, "interactive", cuerpo, If(res.Exito, "ENVIADO", "FALLIDO"))
        Return res
    End Function

    ''' <summary>Responde con un documento, dentro de la ventana de 24 h.</summary>
    Public Function ResponderDocumento(cn As NpgsqlConnection, empresaId As Integer, telefono As String,
                                       contenido As Byte(), nombreArchivo As String, tipoMime As String, leyenda As String) As WhatsAppResultadoDTO
        Dim cfg As ConfigInterna = LeerConfigInterna(cn, empresaId)
        If Not cfg.Habilitado Then Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "WhatsApp esta deshabilitado."}
        If Not PuedeEscribirle(cn, empresaId, telefono) Then
            Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "No se le puede escribir a este numero."}
        End If
        ' Subida del archivo a Meta y luego envio por id.
        Dim mediaId As String = SubirMedia(cfg, contenido, nombreArchivo, tipoMime)
        If mediaId = "" Then Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "No se pudo subir el archivo a Meta."}
        Dim payload As New JsonObject From {
            {"messaging_product", "whatsapp"},
            {"recipient_type", "individual"},
            {"to", telefono},
            {"type", "document"},
            {"document", New JsonObject From {{"id", mediaId}, {"filename", nombreArchivo}, {"caption", If(leyenda, "")}}}
        }
        Dim res As WhatsAppResultadoDTO = Postear(cfg, payload)
        ' The file name is stored as the message text of the logged document.
        RegistrarMensaje(cn, empresaId, "SALIDA", telefono, res.WaMessageId, "document", nombreArchivo, If(res.Exito, "ENVIADO", "FALLIDO"))
        Return res
    End Function

    ''' <summary>Sube un archivo a la Graph API y devuelve su id para usarlo al enviar.</summary>
    Private Function SubirMedia(cfg As ConfigInterna, contenido As Byte(), nombreArchivo As String, tipoMime As String) As String
        Try
            Dim url As String = RaizGraph() & cfg.VersionApi & "/" & cfg.PhoneNumberId & "/media"
            Using multi As New MultipartFormDataContent()
                ' The multipart form carries the required messaging_product field and the file
                ' part with the caller's MIME type and file name.
                multi.Add(New StringContent("whatsapp"), "messaging_product")
                Dim cont As New ByteArrayContent(contenido)
                ' An invalid MIME string throws here; the Catch below turns that, like any upload
                ' failure, into an empty id.
                cont.Headers.ContentType = New MediaTypeHeaderValue(tipoMime)
                multi.Add(cont, "file", nombreArchivo)
                Using req As New HttpRequestMessage(HttpMethod.Post, url)
                    req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", cfg.Token)
                    req.Content = multi
                    Dim resp As HttpResponseMessage = Net48Compat.Send(httpCliente, req)
                    Dim texto As String = resp.Content.ReadAsStringAsync().Result
                    If Not resp.IsSuccessStatusCode Then
                        Serilog.Log.Warning("WhatsApp: no se pudo subir {Archivo}: {Error}", nombreArchivo, texto)
                        Return ""
                    End If
                    Dim json As JsonObject = TryCast(JsonNode.Parse(texto), JsonObject)
                    Return TextoJson(json, "id")
                End Using
            End Using
        Catch ex As Exception
            Serilog.Log.Warning(ex, "WhatsApp: fallo al subir el archivo {Archivo}", nombreArchivo)
            Return ""
        End Try
    End Function

    ''' <summary>Descarga un archivo que mando el cliente y devuelve sus bytes (Nothing si falla o es muy grande).</summary>
    Public Function DescargarMedia(empresaId As Integer, mediaId As String, ByRef tipoMime As String) As Byte()
        Try
            Dim cfg As ConfigInterna
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                cfg = LeerConfigInterna(cn, empresaId)
            End Using
            ' Only a non-empty token and media id are required; the enabled flag is not checked
            ' for downloads.
            If cfg.Token = "" OrElse String.IsNullOrWhiteSpace(mediaId) Then Return Nothing
            Dim urlDescarga As String = ""
            ' Primer paso: consultar la URL del archivo.
            Using req As New HttpRequestMessage(HttpMethod.Get, RaizGraph() & cfg.VersionApi & "/" & mediaId)
                req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", cfg.Token)
                Dim resp As HttpResponseMessage = Net48Compat.Send(httpCliente, req)
                If Not resp.IsSuccessStatusCode Then Return Nothing
                Dim json As JsonObject = TryCast(JsonNode.Parse(resp.Content.ReadAsStringAsync().Result), JsonObject)
                urlDescarga = TextoJson(json, "url")
                ' tipoMime is assigned as soon as the metadata arrives, so it can hold a value
                ' even when the method then returns Nothing.
                tipoMime = TextoJson(json, "mime_type")
                ' Tope de 8 MB por archivo.
                Dim pesoTexto As String = TextoJson(json, "file_size")
                Dim peso As Long
                ' The limit is 8 * 1024 * 1024 = 8,388,608 bytes. A missing or unparsable
                ' file_size does not block the download.
                If Long.TryParse(pesoTexto, peso) AndAlso peso > 8 * 1024 * 1024 Then
                    Serilog.Log.Warning("WhatsApp: el archivo {Media} pesa {Bytes} bytes; no se descarga", mediaId, peso)
                    Return Nothing
                End If
            End Using
            ' Segundo paso: descargar los bytes.
            If urlDescarga = "" Then Return Nothing
            Using req As New HttpRequestMessage(HttpMethod.Get, urlDescarga)
                req.Headers.Authorization = New AuthenticationHeaderValue("Bearer", cfg.Token)
                Dim resp As HttpResponseMessage = Net48Compat.Send(httpCliente, req)
                If Not resp.IsSuccessStatusCode Then Return Nothing
                Return resp.Content.ReadAsByteArrayAsync().Result
            End Using
        Catch ex As Exception
            Serilog.Log.Warning(ex, "WhatsApp: no se pudo descargar el archivo {Media}", mediaId)
            Return Nothing
        End Try
    End Function

    ''' <summary>Acota un texto al largo maximo que permite un boton o fila interactiva.</summary>
    Private Function Recortar(texto As String, largo As Integer) As String
        ' Cutting is by UTF-16 code units, e.g. a 25-character title with largo 20 keeps its first
        ' 20 characters; Nothing or empty becomes "".
        If String.IsNullOrEmpty(texto) Then Return ""
        If texto.Length <= largo Then Return texto
        Return texto.Substring(0, largo)
    End Function

    ''' <summary>Registra un mensaje en el buzon bidireccional.</summary>
    Public Sub RegistrarMensaje(cn As NpgsqlConnection, empresaId As Integer, direccion As String, telefono As String,
                                waMessageId As String, tipo As String, texto As String, estado As String)
        ' Nothing values become empty strings, except the type, which defaults to "text".
        Using cmd As New NpgsqlCommand("INSERT INTO wha_mensajes (empresa_id, direccion, telefono, wa_message_id, tipo, texto, estado) " &
                                       "VALUES (@e,@d,@t,@wa,@tp,@tx,@es)", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@d", direccion)
            cmd.Parameters.AddWithValue("@t", telefono)
            cmd.Parameters.AddWithValue("@wa", If(waMessageId, ""))
            cmd.Parameters.AddWithValue("@tp", If(tipo, "text"))
            cmd.Parameters.AddWithValue("@tx", If(texto, ""))
            cmd.Parameters.AddWithValue("@es", If(estado, ""))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Envia un mensaje de prueba para validar la configuracion guardada.</summary>
    Public Function EnviarPrueba(empresaId As Integer, telefonoCrudo As String, plantillaId As Integer) As WhatsAppResultadoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim cfg As ConfigInterna = LeerConfigInterna(cn, empresaId)
            ' The test number goes through the same normalization as queued messages, using the
            ' company's country code.
            Dim telefono As String = NormalizarTelefono(telefonoCrudo, cfg.LadaPais)
            If telefono = "" Then
                Return New WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "El telefono no es un numero valido a 10 digitos."}
            End If
            ' Empty parameters mean each template variable is sent as "-". EnviarMensaje still
            ' requires opt-in or an open window, so an arbitrary test number is rejected without
            ' consent.
            Dim resultado As WhatsAppResultadoDTO = EnviarMensaje(cn, cfg, plantillaId, telefono, "{}", "", "")
            RegistrarSalida(cn, empresaId, telefono, resultado)
            Return resultado
        End Using
    End Function

    ''' <summary>
    ''' Logs the test as a template message whose text is "Prueba de canal: " plus the result
    ''' message, even when an open window made it go out as free text.
    ''' </summary>
    Private Sub RegistrarSalida(cn As NpgsqlConnection, empresaId As Integer, telefono As String, r As WhatsAppResultadoDTO)
        Using cmd As New NpgsqlCommand("INSERT INTO wha_mensajes (empresa_id, direccion, telefono, wa_message_id, tipo, texto, estado) " &
                                       "VALUES (@e,'SALIDA',@t,@wa,'template',@tx,@es)", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", telefono)
            cmd.Parameters.AddWithValue("@wa", If(r.WaMessageId, ""))
            cmd.Parameters.AddWithValue("@tx", "Prueba de canal: " & r.Mensaje)
            cmd.Parameters.AddWithValue("@es", If(r.Exito, "ENVIADO", "FALLIDO"))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' ---------------------------------------------------------------------------------------
    ''' Bandeja informativa de la cola
    ''' ---------------------------------------------------------------------------------------

    Public Class WhatsAppMensajeDTO
        Public Property Id As Long
        Public Property Fecha As DateTime
        Public Property EventoCodigo As String = ""
        Public Property EventoNombre As String = ""
        Public Property Modulo As String = ""
        Public Property DestinatarioTipo As String = ""
        Public Property DestinatarioId As Integer
        Public Property DestinatarioNombre As String = ""
        ''' <summary>
        ''' Holds the formatted phone produced by TelefonoLegible, not the stored value.
        ''' </summary>
        Public Property Telefono As String = ""
        Public Property Plantilla As String = ""
        Public Property Categoria As String = ""
        Public Property Estado As String = ""
        Public Property Intentos As Integer
        Public Property Detalle As String = ""
        Public Property Costo As Decimal
        Public Property WaMessageId As String = ""
        Public Property DocumentoId As Long
    End Class

    ''' <summary>Lista los mensajes de la cola en el periodo y estado indicados.</summary>
    Public Function ListarCola(empresaId As Integer, desde As DateTime, hasta As DateTime, estado As String, Optional tope As Integer = 500) As List(Of WhatsAppMensajeDTO)
        Dim lista As New List(Of WhatsAppMensajeDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim filtroEstado As String = If(String.IsNullOrWhiteSpace(estado) OrElse estado = "TODOS", "", " AND c.estado=@es")
            ' The reader indexes below depend on this column order. The category prefers the
            ' billed category over the template's.
            Using cmd As New NpgsqlCommand("SELECT c.id, c.created_at, c.evento_codigo, COALESCE(e.nombre,''), COALESCE(e.modulo,''), " &
                                           "COALESCE(c.destinatario_tipo,''), c.destinatario_id, c.telefono, COALESCE(p.codigo,''), " &
                                           "COALESCE(c.categoria_cobrada, p.categoria, ''), c.estado, c.intentos, COALESCE(c.error,''), " &
                                           "COALESCE(c.costo,0), COALESCE(c.wa_message_id,''), COALESCE(c.documento_id,0) " &
                                           "FROM wha_cola c " &
                                           "LEFT JOIN wha_eventos e ON e.codigo=c.evento_codigo " &
                                           "LEFT JOIN wha_plantillas p ON p.id=c.plantilla_id " &
                                           "WHERE c.empresa_id=@e AND c.created_at >= @d AND c.created_at < @h" & filtroEstado & " " &
                                           "ORDER BY c.id DESC LIMIT @n", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                ' The range is [desde.Date, hasta.Date + 1 day), so the whole hasta day is
                ' included and equal dates cover 24 hours.
                cmd.Parameters.AddWithValue("@h", hasta.Date.AddDays(1))
                If filtroEstado <> "" Then cmd.Parameters.AddWithValue("@es", estado)
                cmd.Parameters.AddWithValue("@n", tope)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New WhatsAppMensajeDTO With {
                            .Id = dr.GetInt64(0), .Fecha = dr.GetDateTime(1), .EventoCodigo = dr.GetString(2), .EventoNombre = dr.GetString(3),
                            .Modulo = dr.GetString(4), .DestinatarioTipo = dr.GetString(5), .DestinatarioId = dr.GetInt32(6),
                            .Telefono = TelefonoLegible(dr.GetString(7)), .Plantilla = dr.GetString(8), .Categoria = dr.GetString(9),
                            .Estado = dr.GetString(10), .Intentos = dr.GetInt32(11), .Detalle = dr.GetString(12),
                            .Costo = dr.GetDecimal(13), .WaMessageId = dr.GetString(14), .DocumentoId = dr.GetInt64(15)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Vuelve a poner en cola los mensajes fallidos, bloqueados o cancelados indicados.</summary>
    Public Function Reintentar(empresaId As Integer, ids As List(Of Long)) As Integer
        If ids Is Nothing OrElse ids.Count = 0 Then Return 0
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Only FALLIDO, BLOQUEADO and CANCELADO rows are revived, with attempts reset to 0 and
            ' the error cleared. A revived blocked row is checked again at send time and goes back
            ' through retries if it still cannot be sent.
            Using cmd As New NpgsqlCommand("UPDATE wha_cola SET estado='PENDIENTE', intentos=0, error='', proximo_intento=CURRENT_TIMESTAMP " &
                                           "WHERE empresa_id=@e AND id = ANY(@ids) AND estado IN ('FALLIDO','BLOQUEADO','CANCELADO')", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@ids", ids.ToArray())
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>Cancela los mensajes pendientes, bloqueados o fallidos indicados.</summary>
    Public Function Cancelar(empresaId As Integer, ids As List(Of Long)) As Integer
        If ids Is Nothing OrElse ids.Count = 0 Then Return 0
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Rows already sent are never affected. A cancelled row can later be revived by
            ' Reintentar.
            Using cmd As New NpgsqlCommand("UPDATE wha_cola SET estado='CANCELADO' " &
                                           "WHERE empresa_id=@e AND id = ANY(@ids) AND estado IN ('PENDIENTE','BLOQUEADO','FALLIDO')", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@ids", ids.ToArray())
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' Costos y volumen, por categoria y por evento
    ''' ---------------------------------------------------------------------------------------

    Public Class ConceptoCostoDTO
        Public Property Concepto As String = ""
        Public Property Cantidad As Integer
        Public Property Costo As Decimal
    End Class

    Public Class WhatsAppEstadisticasDTO
        Public Property Desde As Date
        Public Property Hasta As Date
        ''' <summary>
        ''' Enviados counts every sent state and Entregados includes LEIDO, so the counters are
        ''' cumulative.
        ''' </summary>
        Public Property Enviados As Integer
        Public Property Entregados As Integer
        Public Property Leidos As Integer
        Public Property Fallidos As Integer
        Public Property Pendientes As Integer
        Public Property Bloqueados As Integer
        Public Property Recibidos As Integer
        Public Property CostoTotal As Decimal
        ''' <summary>
        ''' Not assigned in Estadisticas, so it keeps this default.
        ''' </summary>
        Public Property Moneda As String = "USD"
        Public Property PorCategoria As New List(Of ConceptoCostoDTO)
        Public Property PorEvento As New List(Of ConceptoCostoDTO)
    End Class

    ''' <summary>Calcula volumen y costos del periodo, desglosados por categoria y por evento.</summary>
    Public Function Estadisticas(empresaId As Integer, desde As DateTime, hasta As DateTime) As WhatsAppEstadisticasDTO
        Dim est As New WhatsAppEstadisticasDTO With {.Desde = desde.Date, .Hasta = hasta.Date}
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Volumen agregado.
            Using cmd As New NpgsqlCommand("SELECT " &
                                           "COUNT(*) FILTER (WHERE estado IN ('ENVIADO','ENTREGADO','LEIDO')), " &
                                           "COUNT(*) FILTER (WHERE estado IN ('ENTREGADO','LEIDO')), " &
                                           "COUNT(*) FILTER (WHERE estado='LEIDO'), " &
                                           "COUNT(*) FILTER (WHERE estado='FALLIDO'), " &
                                           "COUNT(*) FILTER (WHERE estado='PENDIENTE'), " &
                                           "COUNT(*) FILTER (WHERE estado='BLOQUEADO'), " &
                                           "COALESCE(SUM(costo),0) " &
                                           "FROM wha_cola WHERE empresa_id=@e AND created_at >= @d AND created_at < @h", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                cmd.Parameters.AddWithValue("@h", hasta.Date.AddDays(1))
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        est.Enviados = Convert.ToInt32(dr.GetValue(0))
                        est.Entregados = Convert.ToInt32(dr.GetValue(1))
                        est.Leidos = Convert.ToInt32(dr.GetValue(2))
                        est.Fallidos = Convert.ToInt32(dr.GetValue(3))
                        est.Pendientes = Convert.ToInt32(dr.GetValue(4))
                        est.Bloqueados = Convert.ToInt32(dr.GetValue(5))
                        est.CostoTotal = Convert.ToDecimal(dr.GetValue(6))
                    End If
                End Using
            End Using
            ' Grouping by direccion with the ENTRADA filter returns at most one row, so the loop
            ' assigns Recibidos at most once and it stays 0 when nothing arrived.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(direccion,''), COUNT(*) FROM wha_mensajes " &
                                           "WHERE empresa_id=@e AND created_at >= @d AND created_at < @h AND direccion='ENTRADA' GROUP BY 1", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                cmd.Parameters.AddWithValue("@h", hasta.Date.AddDays(1))
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        est.Recibidos = Convert.ToInt32(dr.GetValue(1))
                    End While
                End Using
            End Using
            ' Desglose por categoria y por evento.
            est.PorCategoria = Agrupar(cn, empresaId, desde, hasta,
                "COALESCE(NULLIF(c.categoria_cobrada,''), p.categoria, 'SIN CATEGORIA')",
                "LEFT JOIN wha_plantillas p ON p.id=c.plantilla_id")
            est.PorEvento = Agrupar(cn, empresaId, desde, hasta,
                "COALESCE(NULLIF(e.nombre,''), c.evento_codigo)",
                "LEFT JOIN wha_eventos e ON e.codigo=c.evento_codigo")
        End Using
        Return est
    End Function

    Private Function Agrupar(cn As NpgsqlConnection, empresaId As Integer, desde As DateTime, hasta As DateTime,
                             expresion As String, join As String) As List(Of ConceptoCostoDTO)
        Dim lista As New List(Of ConceptoCostoDTO)
        ' The grouping expression and join are concatenated into the SQL text, so callers must
        ' pass fixed fragments. Only sent, delivered and read rows are counted, ordered by cost
        ' and then count, both descending.
        Using cmd As New NpgsqlCommand("SELECT " & expresion & " AS concepto, COUNT(*), COALESCE(SUM(c.costo),0) " &
                                       "FROM wha_cola c " & join & " WHERE c.empresa_id=@e AND c.created_at >= @d AND c.created_at < @h " &
                                       "AND c.estado IN ('ENVIADO','ENTREGADO','LEIDO') GROUP BY 1 ORDER BY 3 DESC, 2 DESC", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@d", desde.Date)
            cmd.Parameters.AddWithValue("@h", hasta.Date.AddDays(1))
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    lista.Add(New ConceptoCostoDTO With {.Concepto = dr.GetValue(0).ToString(),
                                                         .Cantidad = Convert.ToInt32(dr.GetValue(1)),
                                                         .Costo = Convert.ToDecimal(dr.GetValue(2))})
                End While
            End Using
        End Using
        Return lista
    End Function

    ''' ---------------------------------------------------------------------------------------
    ''' Consentimiento: captura y candidatos
    ''' ---------------------------------------------------------------------------------------

    Public Class WhatsAppConsentimientoDTO
        Public Property Id As Integer
        Public Property EmpresaId As Integer
        Public Property DestinatarioTipo As String = "CLIENTE"
        Public Property DestinatarioId As Integer
        Public Property DestinatarioNombre As String = ""
        ''' <summary>
        ''' Telefono is the normalized form used as the consent key; in CandidatosSinConsentimiento
        ''' it is empty when the raw phone cannot be normalized.
        ''' </summary>
        Public Property Telefono As String = ""
        Public Property TelefonoLegible As String = ""
        Public Property TelefonoCrudo As String = ""
        Public Property Estado As String = "PENDIENTE"
        Public Property Origen As String = ""
        Public Property Texto As String = ""
        Public Property Fecha As DateTime?
        Public Property Usuario As String = ""
    End Class

    ''' <summary>Lista los consentimientos capturados, del mas reciente al mas viejo.</summary>
    Public Function ListarConsentimientos(empresaId As Integer, filtroEstado As String, Optional tope As Integer = 1000) As List(Of WhatsAppConsentimientoDTO)
        Dim lista As New List(Of WhatsAppConsentimientoDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim filtro As String = If(String.IsNullOrWhiteSpace(filtroEstado) OrElse filtroEstado = "TODOS", "", " AND c.estado=@es")
            ' The name comes from cat_clientes or cat_proveedores according to destinatario_tipo,
            ' falling back to empty. Rows are ordered by last update, with rows lacking updated_at
            ' last and ties newest id first.
            Using cmd As New NpgsqlCommand("SELECT c.id, c.empresa_id, c.destinatario_tipo, c.destinatario_id, c.telefono, " &
                                           "COALESCE(c.telefono_crudo,''), c.estado, COALESCE(c.origen,''), COALESCE(c.texto,''), c.fecha, " &
                                           "COALESCE(u.usuario,''), COALESCE(cl.nombre, pr.nombre, '') " &
                                           "FROM wha_consentimiento c " &
                                           "LEFT JOIN sis_usuarios u ON u.id=c.usuario_id " &
                                           "LEFT JOIN cat_clientes cl ON cl.id=c.destinatario_id AND c.destinatario_tipo='CLIENTE' " &
                                           "LEFT JOIN cat_proveedores pr ON pr.id=c.destinatario_id AND c.destinatario_tipo='PROVEEDOR' " &
                                           "WHERE c.empresa_id=@e" & filtro & " " &
                                           "ORDER BY c.updated_at DESC NULLS LAST, c.id DESC LIMIT @n", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                If filtro <> "" Then cmd.Parameters.AddWithValue("@es", filtroEstado)
                cmd.Parameters.AddWithValue("@n", tope)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New WhatsAppConsentimientoDTO With {
                            .Id = dr.GetInt32(0), .EmpresaId = dr.GetInt32(1), .DestinatarioTipo = dr.GetString(2), .DestinatarioId = dr.GetInt32(3),
                            .Telefono = dr.GetString(4), .TelefonoLegible = TelefonoLegible(dr.GetString(4)), .TelefonoCrudo = dr.GetString(5),
                            .Estado = dr.GetString(6), .Origen = dr.GetString(7), .Texto = dr.GetString(8),
                            .Fecha = If(dr.IsDBNull(9), CType(Nothing, DateTime?), dr.GetDateTime(9)),
                            .Usuario = dr.GetString(10), .DestinatarioNombre = dr.GetString(11)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Destinatarios sin ningun consentimiento capturado, para darles de alta desde la misma vista.</summary>
    Public Function CandidatosSinConsentimiento(empresaId As Integer, tipo As String, Optional tope As Integer = 1000) As List(Of WhatsAppConsentimientoDTO)
        Dim lista As New List(Of WhatsAppConsentimientoDTO)
        ' The table name is chosen from two fixed literals: PROVEEDOR in any case selects
        ' providers, and any other tipo selects clients.
        Dim tabla As String = If(String.Equals(tipo, "PROVEEDOR", StringComparison.OrdinalIgnoreCase), "cat_proveedores", "cat_clientes")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim cfg As ConfigInterna = LeerConfigInterna(cn, empresaId)
            ' telefono is used unless it is empty, then telefono2. Only active records with some
            ' phone and no consent row for this recipient are returned; the match is by recipient
            ' type and id, not by phone.
            Using cmd As New NpgsqlCommand("SELECT t.id, COALESCE(t.nombre,''), COALESCE(NULLIF(t.telefono,''), t.telefono2, '') " &
                                           "FROM " & tabla & " t WHERE t.empresa_id=@e AND t.activo=true " &
                                           "AND COALESCE(NULLIF(t.telefono,''), t.telefono2, '') <> '' " &
                                           "AND NOT EXISTS (SELECT 1 FROM wha_consentimiento c WHERE c.empresa_id=@e AND c.destinatario_tipo=@tp AND c.destinatario_id=t.id) " &
                                           "ORDER BY t.nombre LIMIT @n", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@tp", If(tabla = "cat_proveedores", "PROVEEDOR", "CLIENTE"))
                cmd.Parameters.AddWithValue("@n", tope)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        Dim crudo As String = dr.GetString(2)
                        ' Candidates are normalized with the company's country code only for
                        ' display; nothing is written, and Estado PENDIENTE is a suggested value
                        ' for the capture screen.
                        Dim normalizado As String = NormalizarTelefono(crudo, cfg.LadaPais)
                        lista.Add(New WhatsAppConsentimientoDTO With {
                            .EmpresaId = empresaId, .DestinatarioTipo = If(tabla = "cat_proveedores", "PROVEEDOR", "CLIENTE"),
                            .DestinatarioId = dr.GetInt32(0), .DestinatarioNombre = dr.GetString(1), .TelefonoCrudo = crudo,
                            .Telefono = normalizado, .TelefonoLegible = If(normalizado = "", "(no es un numero de 10 digitos)", TelefonoLegible(normalizado)),
                            .Estado = "PENDIENTE"
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

End Module
