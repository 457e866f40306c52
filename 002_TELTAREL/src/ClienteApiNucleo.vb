Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json
Imports TELTAREL.Offline

''' <summary>
''' El nucleo de ClienteApi: el servidor al que habla esta terminal, los dos HttpClient, el
''' login y las llamadas GET/POST con las cabeceras que lee el SesionMiddleware del servidor
''' (Authorization: Bearer, X-TELTAREL-Formulario, -Terminal, -Equipo, -Version, -Intento).
''' Sin servidor, las respuestas las da la contingencia (ClienteApiContingencia.vb).
''' </summary>
Partial Public Module ClienteApi

    ''' <summary>Clave de cliente.json con la direccion del servidor de esta terminal.</summary>
    Private Const ClaveUrlServidor As String = "UrlServidor"

    Private ReadOnly _http As HttpClient
    Private ReadOnly _jsonOpciones As JsonSerializerOptions
    ''' <summary>
    ''' This field is filled by CargarUrlServidor. It must be loaded before building absolute URLs
    ''' for the raw HttpClient calls in the backup and restore methods.
    ''' </summary>
    Private _urlServidor As String
    ''' <summary>
    ''' Every method here returns its result directly rather than a Task, so callers wait for
    ''' the reply. This separate client is used only by ActualizarCatalogoSatProdServ; every
    ''' other call passes no client of its own to PostearJson or ObtenerJson.
    ''' </summary>
    Private ReadOnly _httpImportacionLarga As Net.Http.HttpClient
    Private _token As String = ""
    Private _urlCargada As Boolean = False
    ''' <summary>Las credenciales del ultimo login que paso, para OffRelogin.</summary>
    Private _ultimoLogin As (Usuario As String, Clave As String, Esquema As String)

    Sub New()
        _jsonOpciones = New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        _http = New HttpClient With {.Timeout = TimeSpan.FromSeconds(100)}
        _httpImportacionLarga = New HttpClient With {.Timeout = TimeSpan.FromMinutes(30)}
    End Sub

    ''' <summary>La pantalla que hace las llamadas; viaja en X-TELTAREL-Formulario.</summary>
    Public Property FormularioActual As String = ""

#Region "Servidor"

    ''' <summary>
    ''' Lee una vez la direccion guardada en cliente.json. La variable de entorno
    ''' TELTAREL_SERVIDOR, si esta, manda sobre el archivo.
    ''' </summary>
    Private Sub CargarUrlServidor()
        If _urlCargada Then Return
        Dim url As String = If(Environment.GetEnvironmentVariable("TELTAREL_SERVIDOR"), "").Trim()
        If url = "" Then
            Try
                url = ConfigCliente.Leer(ClaveUrlServidor)
            Catch
                url = ""
            End Try
        End If
        _urlServidor = url.TrimEnd("/"c)
        _urlCargada = True
    End Sub

    ''' <summary>Direccion del servidor en uso; "" si esta terminal aun no tiene uno.</summary>
    Public ReadOnly Property UrlBase As String
        Get
            CargarUrlServidor()
            Return _urlServidor
        End Get
    End Property

    ''' <summary>Cambia el servidor en uso sin guardarlo; la sesion anterior ya no vale.</summary>
    Public Sub AplicarUrlServidor(url As String)
        _urlServidor = If(url, "").Trim().TrimEnd("/"c)
        _urlCargada = True
        _token = ""
    End Sub

    ''' <summary>Guarda la direccion en el cliente.json de esta terminal.</summary>
    Public Sub GuardarUrlDeTerminal(url As String)
        ConfigCliente.Guardar(ClaveUrlServidor, If(url, "").Trim().TrimEnd("/"c))
    End Sub

    ''' <summary>
    ''' Pregunta por la salud a una direccion cualquiera, sin sesion y sin tocar la que esta en
    ''' uso.
    ''' </summary>
    Public Function ProbarServidor(url As String) As (ok As Boolean, mensaje As String, version As String, bdOk As Boolean, empresa As String)
        url = If(url, "").Trim().TrimEnd("/"c)
        If Not url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
           Not url.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            Return (False, "La direccion debe empezar con http:// o https://", "", False, "")
        End If
        Try
            Using cliente As New HttpClient With {.Timeout = TimeSpan.FromSeconds(8)}
                Using resp = cliente.GetAsync(url & "/api/sistema/salud").GetAwaiter().GetResult()
                    If Not resp.IsSuccessStatusCode Then
                        Return (False, $"Contesto {CInt(resp.StatusCode)} ({resp.ReasonPhrase}); no parece un servidor TELTAREL.", "", False, "")
                    End If
                    Dim s = JsonSerializer.Deserialize(Of SaludRespuestaDTO)(
                        resp.Content.ReadAsStringAsync().GetAwaiter().GetResult(), _jsonOpciones)
                    If s Is Nothing Then Return (False, "La respuesta no es la de un servidor TELTAREL.", "", False, "")
                    Return (True, "", If(s.Version, ""), s.BdAlcanzable, If(String.IsNullOrWhiteSpace(s.Empresa), If(s.BaseDatos, ""), s.Empresa))
                End Using
            End Using
        Catch ex As Exception
            Return (False, ex.GetBaseException().Message, "", False, "")
        End Try
    End Function

    ''' <summary>Las empresas (esquemas) activas de la instalacion; vacia si no contesta.</summary>
    Public Function ObtenerEmpresasInstalacion() As List(Of EmpresaInstalacionDTO)
        Return If(ObtenerJson(Of List(Of EmpresaInstalacionDTO))("/api/sistema/empresas"), New List(Of EmpresaInstalacionDTO))
    End Function

#End Region

#Region "Sesion"

    ''' <summary>
    ''' Entra al servidor. Devuelve el contexto de la sesion, o Nothing si el usuario o la
    ''' contrasena no pasan (401). Otro rechazo (empresa inexistente, sin acceso) sale como
    ''' excepcion con el mensaje del servidor; sin servidor, ServidorNoDisponibleException.
    ''' </summary>
    Public Function Login(usuario As String, clave As String, esquema As String) As ContextoSesion
        CargarUrlServidor()
        If _urlServidor = "" Then Throw New ServidorNoDisponibleException("Esta terminal aun no tiene servidor configurado.")
        Dim cuerpo = JsonSerializer.Serialize(New With {.Usuario = If(usuario, "").Trim(), .Password = If(clave, ""), .Empresa = If(esquema, "").Trim()})
        Using pet As New HttpRequestMessage(HttpMethod.Post, _urlServidor & "/api/sesion/login")
            pet.Content = New StringContent(cuerpo, Encoding.UTF8, "application/json")
            PonerCabeceras(pet, Nothing, False)
            Dim resp As HttpResponseMessage
            Try
                resp = _http.SendAsync(pet).GetAwaiter().GetResult()
            Catch ex As Exception When ServidorNoDisponibleException.Es(ex)
                Throw New ServidorNoDisponibleException(MensajeSinServidor())
            End Try
            Using resp
                If resp.StatusCode = HttpStatusCode.Unauthorized Then Return Nothing
                If CInt(resp.StatusCode) = 429 Then Throw New InvalidOperationException("Demasiados intentos seguidos. Espera un minuto y vuelve a intentar.")
                If Not resp.IsSuccessStatusCode Then Throw New InvalidOperationException(MensajeDeError(resp, "/api/sesion/login"))
                Dim r = JsonSerializer.Deserialize(Of LoginResponseDTO)(resp.Content.ReadAsStringAsync().GetAwaiter().GetResult(), _jsonOpciones)
                If r Is Nothing OrElse r.Contexto Is Nothing Then Return Nothing
                _token = If(r.Token, "")
                ' The first commit's pieces also call _http.GetAsync/PostAsync directly: the token goes on them too.
                _http.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Bearer", _token)
                _ultimoLogin = (usuario, clave, esquema)
                Return r.Contexto
            End Using
        End Using
    End Function

    ''' <summary>Hay sesion abierta con el servidor.</summary>
    Public ReadOnly Property ConSesion As Boolean
        Get
            Return _token <> ""
        End Get
    End Property

    ''' <summary>Olvida la sesion de esta terminal (cerrar sesion).</summary>
    Public Sub OlvidarSesion()
        _token = ""
        _http.DefaultRequestHeaders.Authorization = Nothing
        _ultimoLogin = Nothing
    End Sub

#End Region

#Region "Llamadas"

    Private Sub PonerCabeceras(pet As HttpRequestMessage, intento As String, conToken As Boolean)
        If conToken AndAlso _token <> "" Then pet.Headers.Authorization = New AuthenticationHeaderValue("Bearer", _token)
        pet.Headers.TryAddWithoutValidation("X-TELTAREL-Formulario", Uri.EscapeDataString(If(FormularioActual, "")))
        pet.Headers.TryAddWithoutValidation("X-TELTAREL-Terminal", ConfigCliente.TerminalId())
        pet.Headers.TryAddWithoutValidation("X-TELTAREL-Equipo", Environment.MachineName)
        pet.Headers.TryAddWithoutValidation("X-TELTAREL-Version", VersionPos.VersionApp)
        If Not String.IsNullOrEmpty(intento) Then pet.Headers.TryAddWithoutValidation("X-TELTAREL-Intento", intento)
    End Sub

    Private Function Absoluta(ruta As String) As String
        CargarUrlServidor()
        If ruta.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse ruta.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Return ruta
        If _urlServidor = "" Then Throw New ServidorNoDisponibleException("Esta terminal aun no tiene servidor configurado.")
        Return _urlServidor & ruta
    End Function

    ''' <summary>
    ''' GET con memoria: lo que el servidor contesta se espeja para la contingencia, y sin
    ''' servidor (o con el modo contingencia prendido) contesta la copia local. Si nada local
    ''' contesta, ServidorNoDisponibleException.
    ''' </summary>
    Private Function GetConMemoria(ruta As String, Optional cliente As HttpClient = Nothing) As HttpResponseMessage
        Dim local As HttpResponseMessage = Nothing
        Contingencia("GET", ruta, Nothing, Nothing, False, local)
        If local IsNot Nothing Then Return local
        Dim pet As New HttpRequestMessage(HttpMethod.Get, Absoluta(ruta))
        PonerCabeceras(pet, Nothing, True)
        Try
            Return If(cliente, _http).SendAsync(pet).GetAwaiter().GetResult()
        Catch ex As Exception When ServidorNoDisponibleException.Es(ex)
            Contingencia("GET", ruta, Nothing, Nothing, True, local)
            If local IsNot Nothing Then Return local
            Throw New ServidorNoDisponibleException(MensajeSinServidor())
        End Try
    End Function

    Private Function PostConMemoria(ruta As String, json As String, cliente As HttpClient) As HttpResponseMessage
        Dim url = Absoluta(ruta)
        Dim intento = Guid.NewGuid().ToString()
        Dim local As HttpResponseMessage = Nothing
        Contingencia("POST", url, json, intento, False, local)
        If local IsNot Nothing Then Return local
        Dim pet As New HttpRequestMessage(HttpMethod.Post, url) With {.Content = New StringContent(json, Encoding.UTF8, "application/json")}
        PonerCabeceras(pet, intento, True)
        Try
            Return If(cliente, _http).SendAsync(pet).GetAwaiter().GetResult()
        Catch ex As Exception When ServidorNoDisponibleException.Es(ex)
            Contingencia("POST", url, json, intento, True, local)
            If local IsNot Nothing Then Return local
            Throw New ServidorNoDisponibleException(MensajeSinServidor())
        End Try
    End Function

    ''' <summary>
    ''' La contingencia de esta terminal (ClienteApiContingencia.vb): con el modo sin servidor
    ''' prendido, o cuando la llamada no llego (fallo), deja en respuesta lo que contesta lo local.
    ''' </summary>
    Partial Private Sub Contingencia(metodo As String, rutaOUrl As String, json As String, intento As String, fallo As Boolean, ByRef respuesta As HttpResponseMessage)
    End Sub

    ''' <summary>Lo que contesto el servidor se guarda para la contingencia.</summary>
    Partial Private Sub Espejar(ruta As String, json As String)
    End Sub

    ''' <summary>El aviso de que la operacion necesita el servidor.</summary>
    Partial Private Sub MensajeSinServidorLocal(ByRef mensaje As String)
    End Sub

    Private Function MensajeSinServidor() As String
        Dim mensaje = "No hay conexion con el servidor. Espera un momento y vuelve a intentarlo."
        MensajeSinServidorLocal(mensaje)
        Return mensaje
    End Function

    ''' <summary>El Mensaje del ErrorResponseDTO del servidor, o un texto con el codigo y la ruta.</summary>
    Private Function MensajeDeError(resp As HttpResponseMessage, ruta As String) As String
        Dim cuerpo As String = ""
        Try
            cuerpo = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            If Not String.IsNullOrWhiteSpace(cuerpo) AndAlso cuerpo.TrimStart().StartsWith("{") Then
                Dim msg = JsonSerializer.Deserialize(Of ErrorResponseDTO)(cuerpo, _jsonOpciones)?.Mensaje
                If Not String.IsNullOrWhiteSpace(msg) Then Return msg
            End If
        Catch
        End Try
        If Not String.IsNullOrWhiteSpace(cuerpo) AndAlso cuerpo.Length <= 300 AndAlso Not cuerpo.TrimStart().StartsWith("{") Then
            Return $"El servidor rechazo la solicitud ({CInt(resp.StatusCode)}) en {ruta}: {cuerpo.Trim()}"
        End If
        Return $"El servidor rechazo la solicitud ({CInt(resp.StatusCode)}) en {ruta}."
    End Function

    ''' <summary>
    ''' 401 con sesion abierta es sesion vencida (SesionExpiradaException); cualquier otro codigo
    ''' fuera de 2xx sale como InvalidOperationException con el mensaje del servidor.
    ''' </summary>
    Private Sub AsegurarExito(resp As HttpResponseMessage)
        If resp.IsSuccessStatusCode Then Return
        Dim ruta = If(resp.RequestMessage?.RequestUri?.PathAndQuery, "")
        If resp.StatusCode = HttpStatusCode.Unauthorized AndAlso _token <> "" Then Throw New SesionExpiradaException()
        Throw New InvalidOperationException(MensajeDeError(resp, ruta))
    End Sub

    ''' <summary>GET que devuelve el cuerpo como T (Nothing si viene vacio).</summary>
    Public Function ObtenerJson(Of T)(ruta As String, Optional cliente As HttpClient = Nothing) As T
        Using resp = GetConMemoria(ruta, cliente)
            AsegurarExito(resp)
            Dim json = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Espejar(ruta, json)
            If String.IsNullOrWhiteSpace(json) Then Return Nothing
            Return JsonSerializer.Deserialize(Of T)(json, _jsonOpciones)
        End Using
    End Function

    ''' <summary>POST de un cuerpo TReq (Nothing va sin cuerpo) que devuelve TResp.</summary>
    Public Function PostearJson(Of TReq, TResp)(ruta As String, cuerpo As TReq, Optional cliente As HttpClient = Nothing) As TResp
        Dim json As String = If(cuerpo Is Nothing, "{}", JsonSerializer.Serialize(cuerpo, _jsonOpciones))
        Using resp = PostConMemoria(ruta, json, cliente)
            AsegurarExito(resp)
            ' Lo guardado se confirma con el aviso flotante al terminar el gesto.
            ConfirmacionGuardado.Anotar(ruta)
            Dim texto = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            If String.IsNullOrWhiteSpace(texto) Then Return Nothing
            Return JsonSerializer.Deserialize(Of TResp)(texto, _jsonOpciones)
        End Using
    End Function

    ''' <summary>
    ''' GET de un archivo (PDF, imagen): sus bytes. Un rechazo sale con el mensaje del servidor o,
    ''' si no trae uno, con el que se da.
    ''' </summary>
    Private Function ObtenerPdf(ruta As String, mensajeSiFalla As String) As Byte()
        Using resp = GetConMemoria(ruta)
            Return BytesDe(resp, mensajeSiFalla)
        End Using
    End Function

    ''' <summary>
    ''' POST de un cuerpo JSON que contesta un archivo (Excel, PDF): sus bytes. No es un guardado,
    ''' asi que no se anota en ConfirmacionGuardado.
    ''' </summary>
    Public Function PostearArchivo(ruta As String, cuerpo As Object, mensajeSiFalla As String) As Byte()
        Dim json As String = If(cuerpo Is Nothing, "{}", JsonSerializer.Serialize(cuerpo, cuerpo.GetType(), _jsonOpciones))
        Using resp = PostConMemoria(ruta, json, Nothing)
            Return BytesDe(resp, mensajeSiFalla)
        End Using
    End Function

    ''' <summary>
    ''' Los bytes de una respuesta de archivo. Un rechazo sale con el mensaje del servidor o, si no
    ''' trae uno, con el que se da; un 401 con sesion es SesionExpiradaException.
    ''' </summary>
    Private Function BytesDe(resp As HttpResponseMessage, mensajeSiFalla As String) As Byte()
        If resp.StatusCode = HttpStatusCode.Unauthorized AndAlso _token <> "" Then Throw New SesionExpiradaException()
        If Not resp.IsSuccessStatusCode Then
            Dim cuerpo = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            Dim msg As String = Nothing
            Try
                If cuerpo.TrimStart().StartsWith("{") Then msg = JsonSerializer.Deserialize(Of ErrorResponseDTO)(cuerpo, _jsonOpciones)?.Mensaje
            Catch
            End Try
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(msg), mensajeSiFalla, msg))
        End If
        Return resp.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
    End Function

    Public Function ApiGet(Of T)(ruta As String) As T
        Return ObtenerJson(Of T)(ruta)
    End Function

    Public Function ApiPost(Of T)(ruta As String, cuerpo As Object) As T
        Return PostearJson(Of Object, T)(ruta, cuerpo)
    End Function

    Public Function ApiTabla(ruta As String) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(ruta))
    End Function

#End Region

#Region "Avisos al servidor"

    ''' <summary>Manda el error al servidor (bitacora); si no se puede, se calla.</summary>
    Public Sub ReportarErrorCliente(pantalla As String, detalle As String)
        Try
            PostearJson(Of ErrorClienteDTO, Object)("/api/sistema/error-cliente", New ErrorClienteDTO With {
                .Version = VersionPos.VersionApp, .Equipo = Environment.MachineName,
                .Pantalla = If(pantalla, ""), .Detalle = If(detalle, "")})
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Anota en la bitacora del servidor una accion hecha desde el cliente (alta, cambio, baja...).
    ''' Se llama despues de guardar: si la anotacion falla, lo guardado ya quedo y no se molesta al usuario.
    ''' </summary>
    Public Sub RegistrarBitacora(accion As String, entidad As String, entidadId As String, detalle As String)
        Try
            PostearJson(Of RegistrarBitacoraRequestDTO, Object)("/api/bitacora/registrar", New RegistrarBitacoraRequestDTO With {
                .Accion = accion, .Entidad = If(entidad, ""), .EntidadId = If(entidadId, ""), .Detalle = If(detalle, "")})
        Catch ex As SesionExpiradaException
            Throw
        Catch
        End Try
    End Sub

    ''' <summary>Registra en el servidor una caida de conexion de esta terminal.</summary>
    Public Sub ReportarCaidaConexion(desde As Date, segundos As Integer)
        Try
            PostearJson(Of CaidaConexionDTO, Object)("/api/sistema/caida-cliente", New CaidaConexionDTO With {
                .Version = VersionPos.VersionApp, .Equipo = Environment.MachineName, .Desde = desde, .Segundos = segundos})
        Catch
        End Try
    End Sub

#End Region

#Region "Contingencia: llamadas crudas, sin memoria"

    ''' <summary>La sonda del latido: el servidor contesta su salud en pocos segundos.</summary>
    Public Function OffSonda() As Boolean
        CargarUrlServidor()
        If _urlServidor = "" Then Return False
        Try
            Using cliente As New HttpClient With {.Timeout = TimeSpan.FromSeconds(4)}
                Using resp = cliente.GetAsync(_urlServidor & "/api/sistema/salud").GetAwaiter().GetResult()
                    Return resp.IsSuccessStatusCode
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>GET directo al servidor: (codigo, cuerpo); codigo 0 si no hubo red.</summary>
    Public Function OffCrudoGet(ruta As String) As (Integer, String)
        Try
            Using pet As New HttpRequestMessage(HttpMethod.Get, Absoluta(ruta))
                PonerCabeceras(pet, Nothing, True)
                Using resp = _http.SendAsync(pet).GetAwaiter().GetResult()
                    Return (CInt(resp.StatusCode), resp.Content.ReadAsStringAsync().GetAwaiter().GetResult())
                End Using
            End Using
        Catch ex As Exception When ServidorNoDisponibleException.Es(ex)
            Return (0, "")
        End Try
    End Function

    ''' <summary>POST directo al servidor con su id de intento: (codigo, cuerpo); 0 sin red.</summary>
    Public Function OffCrudoPost(ruta As String, cuerpo As String, intento As String) As (Integer, String)
        Try
            Using pet As New HttpRequestMessage(HttpMethod.Post, Absoluta(ruta)) With {.Content = New StringContent(If(cuerpo, "{}"), Encoding.UTF8, "application/json")}
                PonerCabeceras(pet, intento, True)
                Using resp = _http.SendAsync(pet).GetAwaiter().GetResult()
                    Return (CInt(resp.StatusCode), resp.Content.ReadAsStringAsync().GetAwaiter().GetResult())
                End Using
            End Using
        Catch ex As Exception When ServidorNoDisponibleException.Es(ex)
            Return (0, "")
        End Try
    End Function

    ''' <summary>Vuelve a entrar con las credenciales del ultimo login (token vencido).</summary>
    Public Function OffRelogin() As Boolean
        If String.IsNullOrEmpty(_ultimoLogin.Usuario) Then Return False
        Try
            Return Login(_ultimoLogin.Usuario, _ultimoLogin.Clave, _ultimoLogin.Esquema) IsNot Nothing
        Catch
            Return False
        End Try
    End Function

#End Region

End Module
