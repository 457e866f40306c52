' Runs one client's RFC, name and CP check against the SAT web validator, with a person solving
' the captcha, and then records the outcome on the client row. Iniciar reads and checks the
' client, then opens the validator page with its own cookie-keeping HttpClient. It scrapes the
' form details and returns a captcha image plus a token, and the session is kept in Sesiones under
' that token. OtroCaptcha fetches a fresh image for the same session, while Responder submits the
' code, switches on the name-and-CP option, sends the data and hands the answer to Aplicar, which
' writes it to cat_clientes. Sessions expire ten minutes after Iniciar, and their HttpClient is
' disposed whenever they are removed.
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql

Public Module ValidacionSatCaptchaPos

    ''' <summary>
    ''' The base address can be overridden by the TELTAREL_SAT_URL environment variable; Ruta and
    ''' the scraped form action are appended to it.
    ''' </summary>
    Private ReadOnly Sitio As String = If(Environment.GetEnvironmentVariable("TELTAREL_SAT_URL"), "https://agsc.siat.sat.gob.mx")
    Private Const Ruta As String = "/PTSC/ValidaRFC/"
    ''' <summary>
    ''' Counted from Creada, which only Iniciar sets, so asking for another captcha does not extend
    ''' a session.
    ''' </summary>
    Private ReadOnly Vigencia As TimeSpan = TimeSpan.FromMinutes(10)

    ''' <summary>
    ''' State for one validation in progress. The HttpClient holds the cookies that tie the captcha
    ''' to later posts, and Accion, ViewState and BotonCodigo are what the JSF form needs. The
    ''' client data is the snapshot that Aplicar later compares against the database.
    ''' </summary>
    Private Class SesionSat
        Public Http As HttpClient
        Public Accion As String
        Public ViewState As String
        Public BotonCodigo As String
        Public ClienteId As Integer
        Public Rfc As String
        Public Nombre As String
        Public Cp As String
        Public CpDelDomicilio As Boolean
        Public Creada As DateTime
    End Class

    ''' <summary>
    ''' Maps each token to its session; each entry owns its HttpClient, which Quitar disposes on
    ''' removal.
    ''' </summary>
    Private ReadOnly Sesiones As New ConcurrentDictionary(Of String, SesionSat)()

    ''' <summary>
    ''' Returns the first captcha; the caller must keep the token and pass it to OtroCaptcha or
    ''' Responder.
    ''' </summary>
    Public Function Iniciar(clienteId As Integer) As CaptchaSatDTO
        ' Expired sessions are cleaned up only here, on each new start.
        Purgar()
        Dim datos As DatosSat
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            datos = LeerDatos(cn, clienteId)
        End Using
        If datos.Extranjero Then
            Throw New InvalidOperationException("Cliente extranjero: el SAT no valida su RFC.")
        End If
        If datos.Rfc = "XAXX010101000" OrElse datos.Rfc = "XEXX010101000" Then
            Throw New InvalidOperationException("RFC generico: no se valida en el SAT.")
        End If
        ' Missing data is collected so one message lists every gap; for example, a 14-character
        ' RFC and an empty name give 'RFC, nombre o razon social'.
        Dim faltan As New List(Of String)()
        If datos.Rfc.Length < 12 OrElse datos.Rfc.Length > 13 Then
            faltan.Add("RFC")
        End If
        If datos.Nombre = "" Then
            faltan.Add("nombre o razon social")
        End If
        If datos.Cp = "" Then
            faltan.Add("CP de 5 digitos (fiscal o del domicilio)")
        End If
        If faltan.Count > 0 Then
            Throw New InvalidOperationException("Para validar en el SAT falta: " & String.Join(", ", faltan) & ". Captura y guarda el cliente.")
        End If

        ' A fresh cookie container per session keeps each validator session separate from the
        ' others.
        Dim handler As New HttpClientHandler() With {
            .CookieContainer = New CookieContainer(),
            .UseCookies = True,
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        }
        Dim clienteHttp As New HttpClient(handler) With {
            .Timeout = TimeSpan.FromSeconds(25)
        }
        clienteHttp.DefaultRequestHeaders.UserAgent.ParseAdd("Mozilla/5.0 (Windows NT 10.0; Win64; x64) TELTAREL")

        Try
            Dim consulta As New SesionSat() With {
                .Http = clienteHttp,
                .ClienteId = clienteId,
                .Rfc = datos.Rfc,
                .Nombre = datos.Nombre,
                .Cp = datos.Cp,
                .CpDelDomicilio = datos.CpDelDomicilio,
                .Creada = DateTime.UtcNow
            }
            ' The ViewState, the form action (HTML-decoded because it comes from an attribute) and
            ' the captcha button id are all required by the later partial posts. An empty match
            ' means the page no longer fits these patterns.
            Dim pagina As String = Leer(clienteHttp.GetAsync(Sitio & Ruta & "index.jsf").GetAwaiter().GetResult())
            consulta.ViewState = Buscar(pagina, "name=""javax\.faces\.ViewState""[^>]*value=""([^""]+)""")
            consulta.Accion = WebUtility.HtmlDecode(Buscar(pagina, "<form id=""formMain""[^>]*action=""([^""]+)"""))
            consulta.BotonCodigo = Buscar(pagina, "<button id=""(formMain:[^""]+)""")
            If consulta.ViewState = "" OrElse consulta.Accion = "" OrElse consulta.BotonCodigo = "" OrElse Not pagina.Contains("captchaInput") Then
                Throw New InvalidOperationException("La pagina del validador del SAT cambio: no se encontro el formulario del codigo. Usa la validacion masiva mientras se ajusta.")
            End If
            Dim imagen As String = PedirCaptcha(consulta)
            ' The session is stored only after the captcha was obtained, so a failed start never
            ' leaves an entry behind.
            Dim token As String = Guid.NewGuid().ToString("N")
            Sesiones(token) = consulta
            Return New CaptchaSatDTO() With {.Token = token, .ImagenBase64 = imagen, .Rfc = datos.Rfc, .Nombre = datos.Nombre, .Cp = datos.Cp, .CpDelDomicilio = datos.CpDelDomicilio}
        Catch ex As InvalidOperationException
            clienteHttp.Dispose()
            Throw
        Catch ex As Exception
            clienteHttp.Dispose()
            Throw New InvalidOperationException("No se pudo conectar con el validador del SAT: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The session's creation time is not touched, so the ten-minute limit still runs from Iniciar.
    ''' </summary>
    Public Function OtroCaptcha(token As String) As CaptchaSatDTO
        Dim consulta As SesionSat = Tomar(token)
        ' Locking the session serializes its use, since each post rewrites its ViewState and
        ' shares its cookies.
        SyncLock consulta
            Try
                Dim imagen As String = PedirCaptcha(consulta)
                Return New CaptchaSatDTO() With {.Token = token, .ImagenBase64 = imagen, .Rfc = consulta.Rfc, .Nombre = consulta.Nombre, .Cp = consulta.Cp, .CpDelDomicilio = consulta.CpDelDomicilio}
            Catch ex As InvalidOperationException
                Throw
            Catch ex As Exception
                Throw New InvalidOperationException("No se pudo pedir otro codigo al SAT: " & ex.Message)
            End Try
        End SyncLock
    End Function

    Public Function Responder(token As String, captcha As String) As ResultadoCaptchaSatDTO
        Dim consulta As SesionSat = Tomar(token)
        captcha = If(captcha, "").Trim()
        If captcha = "" Then
            Throw New InvalidOperationException("Escribe el codigo de la imagen.")
        End If
        ' Every outcome ends the session except a wrong captcha, which keeps it so the user can
        ' retry with the new image returned.
        Dim quitarSesion As Boolean = True
        SyncLock consulta
            Try
                ' Step one sends the captcha. The response counts as accepted only when it
                ' contains the RFC field valRFC.
                Dim t1 As String = Ajax(consulta, consulta.BotonCodigo, "@all", {KV(consulta.BotonCodigo, consulta.BotonCodigo), KV("formMain:captchaInput", captcha)})
                If Not t1.Contains("valRFC") Then
                    quitarSesion = False
                    Return New ResultadoCaptchaSatDTO() With {.CaptchaIncorrecto = True, .ImagenBase64 = PedirCaptcha(consulta), .Mensaje = MensajeSat(t1, "El codigo no es correcto.")}
                End If
                ' Step two finds the checkbox that enables name and CP checking and fires its
                ' valueChange event, so the server renders those fields.
                Dim toggle As String = Buscar(t1, "id=""(formMain:[^""]+)_input""[^>]*type=""checkbox""")
                If toggle = "" Then
                    Throw New InvalidOperationException("La pagina del SAT cambio: no aparecio la opcion de validar nombre y CP.")
                End If
                Dim t2 As String = Ajax(consulta, toggle, toggle, {KV("javax.faces.behavior.event", "valueChange"), KV("javax.faces.partial.event", "change"), KV(toggle & "_input", "on")})
                If Not t2.Contains("nombreContr") OrElse Not t2.Contains("codigoContri") OrElse Not t2.Contains("consultamasciva") Then
                    Throw New InvalidOperationException("La pagina del SAT cambio: no aparecieron los campos de nombre y CP.")
                End If
                ' Step three submits the RFC, name and CP exactly as read at Iniciar, which lets
                ' Aplicar detect edits made in the meantime.
                Dim t3 As String = Ajax(consulta, "formMain:consultamasciva", "@all", {KV("formMain:consultamasciva", "formMain:consultamasciva"), KV(toggle & "_input", "on"), KV("formMain:valRFC1", consulta.Rfc), KV("formMain:nombreContr", consulta.Nombre), KV("formMain:codigoContri", consulta.Cp)})
                Dim mensaje As String = MensajeResultado(t3)
                If mensaje = "" Then
                    Throw New InvalidOperationException("El SAT no contesto un resultado que se pueda leer. Intenta de nuevo con otro codigo.")
                End If
                Return Aplicar(consulta, mensaje)
            Catch ex As InvalidOperationException
                Throw
            Catch ex As Exception
                Throw New InvalidOperationException("No se pudo consultar al SAT: " & ex.Message)
            Finally
                If quitarSesion Then
                    Quitar(token)
                End If
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Saves the result only if the client's RFC, name and CP still equal what was sent; otherwise
    ''' it reports the answer without writing anything.
    ''' </summary>
    Private Function Aplicar(s As SesionSat, mensaje As String) As ResultadoCaptchaSatDTO
        Dim validado As Boolean = ValidacionSatMasivaPos.MensajePaso(mensaje)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim actual As DatosSat = LeerDatos(cn, s.ClienteId)
            If actual.Rfc <> s.Rfc OrElse actual.Nombre <> s.Nombre OrElse actual.Cp <> s.Cp Then
                Return New ResultadoCaptchaSatDTO() With {.Validado = False, .Mensaje = "El SAT contesto: " & mensaje & " -- pero los datos del cliente cambiaron mientras se consultaba, asi que no se guardo. Vuelve a validar."}
            End If
            ' When the CP sent came from the address, a passing result also copies it to
            ' cp_fiscal, but only if cp_fiscal is still blank. This runs before the next UPDATE so
            ' that the stored snapshot already includes that CP.
            If validado AndAlso s.CpDelDomicilio Then
                Using comandoCp As New NpgsqlCommand("UPDATE cat_clientes SET cp_fiscal=@cp WHERE id=@c AND TRIM(COALESCE(cp_fiscal,''))=''", cn)
                    comandoCp.Parameters.AddWithValue("@cp", s.Cp)
                    comandoCp.Parameters.AddWithValue("@c", s.ClienteId)
                    comandoCp.ExecuteNonQuery()
                End Using
            End If
            ' On success, sat_validado_datos stores the current RFC|name|CP|regime string, which
            ' ValidacionSatClientePos compares later; on failure it is cleared. The stored message
            ' is cut to 300 characters.
            Using comando As New NpgsqlCommand("UPDATE cat_clientes a SET sat_validado_datos = " & If(validado, ValidacionSatClientePos.ExpresionDatosFiscalesDe("a"), "NULL") & ", sat_validado_en = CURRENT_TIMESTAMP, sat_validacion_resultado = @m WHERE a.id = @c", cn)
                comando.Parameters.AddWithValue("@m", Left("SAT: " & mensaje, 300))
                comando.Parameters.AddWithValue("@c", s.ClienteId)
                comando.ExecuteNonQuery()
            End Using
        End Using
        ' Logged after the connection closes, for both passing and failing answers, but not when
        ' the client data had changed.
        Bitacora.RegistrarBitacora("VALIDACION_SAT_CLIENTE", "clientes", s.ClienteId, "Validador del SAT (" & s.Rfc & " / " & s.Cp & "): " & mensaje)
        Return New ResultadoCaptchaSatDTO() With {.Validado = validado, .Mensaje = mensaje}
    End Function

    Private Structure DatosSat
        Public Rfc As String
        Public Nombre As String
        Public Cp As String
        Public CpDelDomicilio As Boolean
        Public Extranjero As Boolean
    End Structure

    ''' <summary>
    ''' Throws when no row matches the id and the company filter, and a NULL es_extranjero counts as
    ''' false. The CP is the fiscal one if it is exactly five digits, else the address one. For
    ''' example, cp_fiscal '' and codigo_postal '06600' give Cp '06600' with CpDelDomicilio True,
    ''' and if neither matches, Cp stays empty.
    ''' </summary>
    Private Function LeerDatos(cn As NpgsqlConnection, clienteId As Integer) As DatosSat
        Using comando As New NpgsqlCommand("SELECT UPPER(TRIM(COALESCE(rfc::text,''))), COALESCE(NULLIF(TRIM(razon_social),''), nombre, ''), TRIM(COALESCE(cp_fiscal,'')), TRIM(COALESCE(codigo_postal,'')), es_extranjero FROM cat_clientes WHERE id=@c" & Sesion.FragmentoFiltroEmpresa("empresa_id", False), cn)
            comando.Parameters.AddWithValue("@c", clienteId)
            Using rd As NpgsqlDataReader = comando.ExecuteReader()
                If Not rd.Read() Then
                    Throw New InvalidOperationException("Cliente no encontrado: " & CStr(clienteId))
                End If
                Dim datos As New DatosSat()
                datos.Rfc = rd.GetString(0)
                datos.Nombre = ValidacionSatMasivaPos.NormalizarNombre(rd.GetString(1))
                datos.Extranjero = Not rd.IsDBNull(4) AndAlso rd.GetBoolean(4)
                datos.Cp = ""
                Dim cpFiscal As String = rd.GetString(2)
                Dim cpDomicilio As String = rd.GetString(3)
                If Regex.IsMatch(cpFiscal, "^[0-9]{5}$") Then
                    datos.Cp = cpFiscal
                ElseIf Regex.IsMatch(cpDomicilio, "^[0-9]{5}$") Then
                    datos.Cp = cpDomicilio
                    datos.CpDelDomicilio = True
                End If
                Return datos
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A blank, unknown or older-than-Vigencia token throws. The entry is removed first so that an
    ''' expired session's client is disposed.
    ''' </summary>
    Private Function Tomar(token As String) As SesionSat
        Dim consulta As SesionSat = Nothing
        If String.IsNullOrWhiteSpace(token) OrElse Not Sesiones.TryGetValue(token, consulta) OrElse DateTime.UtcNow - consulta.Creada > Vigencia Then
            Quitar(token)
            Throw New InvalidOperationException("La consulta al SAT ya caduco (dura 10 minutos). Pide otro codigo.")
        End If
        Return consulta
    End Function

    Private Sub Quitar(token As String)
        If String.IsNullOrWhiteSpace(token) Then
            Return
        End If
        Dim consulta As SesionSat = Nothing
        If Sesiones.TryRemove(token, consulta) Then
            consulta.Http.Dispose()
        End If
    End Sub

    Private Sub Purgar()
        ' Iterates a snapshot so entries can be removed while looping.
        For Each par In Sesiones.ToArray()
            If DateTime.UtcNow - par.Value.Creada > Vigencia Then
                Quitar(par.Key)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Posts an empty body and expects the image as base64 text, which is returned unchanged. Text
    ''' that does not decode, is under 8 bytes or has an unexpected second byte is reported as a
    ''' missing image.
    ''' </summary>
    Private Function PedirCaptcha(s As SesionSat) As String
        Dim imagen As String = Leer(s.Http.PostAsync(Sitio & Ruta & "captchaReload", New StringContent("")).GetAwaiter().GetResult()).Trim()
        Try
            Dim bytes As Byte() = Convert.FromBase64String(imagen)
            If bytes.Length < 8 OrElse bytes(1) <> &H50 Then
                Throw New FormatException()
            End If
        Catch ex As FormatException
            Throw New InvalidOperationException("El SAT no entrego la imagen del codigo.")
        End Try
        Return imagen
    End Function

    ''' <summary>
    ''' Builds a JSF partial request with the fixed fields first, the caller's extra pairs next and
    ''' the session ViewState last, and posts it to the scraped form action. The ViewState in the
    ''' reply replaces the stored one so the next post matches the server; if none is found, the old
    ''' one is kept. Callers hold the session lock because this changes the session.
    ''' </summary>
    Private Function Ajax(s As SesionSat, fuente As String, ejecutar As String, extra As IEnumerable(Of KeyValuePair(Of String, String))) As String
        Dim campos As New List(Of KeyValuePair(Of String, String)) From {
            KV("javax.faces.partial.ajax", "true"),
            KV("javax.faces.source", fuente),
            KV("javax.faces.partial.execute", ejecutar),
            KV("javax.faces.partial.render", "formMain"),
            KV("formMain", "formMain")
        }
        campos.AddRange(extra)
        campos.Add(KV("javax.faces.ViewState", s.ViewState))
        Using solicitud As New HttpRequestMessage(HttpMethod.Post, Sitio & s.Accion)
            solicitud.Content = New FormUrlEncodedContent(campos)
            solicitud.Headers.Add("Faces-Request", "partial/ajax")
            solicitud.Headers.Add("X-Requested-With", "XMLHttpRequest")
            Dim texto As String = Leer(s.Http.SendAsync(solicitud).GetAwaiter().GetResult())
            Dim nuevoState As String = Buscar(texto, "javax\.faces\.ViewState[^""]*""><!\[CDATA\[(.*?)\]\]>")
            If nuevoState <> "" Then
                s.ViewState = nuevoState
            End If
            Return texto
        End Using
    End Function

    ''' <summary>
    ''' Reads the body before checking the status. A non-success code becomes an
    ''' InvalidOperationException carrying the numeric code, which callers pass through unwrapped.
    ''' </summary>
    Private Function Leer(r As HttpResponseMessage) As String
        Dim texto As String = r.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        If Not r.IsSuccessStatusCode Then
            Throw New InvalidOperationException("El validador del SAT contesto " & CInt(r.StatusCode) & ".")
        End If
        Return texto
    End Function

    ''' <summary>
    ''' Prefers the summary in the success message block and otherwise falls back to any info,
    ''' error, warn or fatal summary. Returns an empty string when neither is found, which Responder
    ''' treats as an unreadable answer.
    ''' </summary>
    Private Function MensajeResultado(t As String) As String
        Dim m = Regex.Match(t, "messageConsultaRFCExito.*?-summary""?>([^<]+)", RegexOptions.Singleline)
        Return If(m.Success, Limpio(m.Groups(1).Value), MensajeSat(t, ""))
    End Function

    Private Function MensajeSat(t As String, porDefecto As String) As String
        Dim m = Regex.Match(t, "ui-messages-(?:info|error|warn|fatal)-summary""?>([^<]+)")
        Return If(m.Success, Limpio(m.Groups(1).Value), porDefecto)
    End Function

    ''' <summary>
    ''' Decodes entities and collapses whitespace; for example, 'Uno' + newline + '   dos ' becomes
    ''' 'Uno dos'.
    ''' </summary>
    Private Function Limpio(s As String) As String
        Return Regex.Replace(WebUtility.HtmlDecode(s), "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' Returns capture group 1, or an empty string, which callers treat as not found.
    ''' </summary>
    Private Function Buscar(t As String, patron As String) As String
        Dim m = Regex.Match(t, patron, RegexOptions.Singleline)
        Return If(m.Success, m.Groups(1).Value, "")
    End Function

    Private Function KV(k As String, v As String) As KeyValuePair(Of String, String)
        Return New KeyValuePair(Of String, String)(k, v)
    End Function

End Module
