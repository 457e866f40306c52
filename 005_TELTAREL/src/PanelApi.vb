Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization

    ''' <summary>
    ''' Cliente para que el Panel use el servidor para lo pesado (traer datos, importar archivos):
    ''' el trabajo se ejecuta en el servidor y viaja solo lo necesario.
    '''
    ''' Dos modos de conexion (segun la seleccion del Panel):
    '''  * Local: loopback al 127.0.0.1:puerto, usando la llave compartida del Panel
    '''    (LlavePanel), sin salir a la red ni token.
    '''  * Remoto: el Panel va a un servidor pesado remoto, con su URL (http/https) y un
    '''    token de servidor (el secreto que el servidor presenta; le da permisos de
    '''    Servidor). El cliente NUNCA conecta a un servidor pesado sin token.
    '''
    ''' Las respuestas se leen con propiedades camelCase (la serializacion del servidor),
    ''' por eso el deserializador no distingue mayusculas.
    ''' </summary>
    Public Class PanelApi
        ''' <summary>
        ''' One client per instance, so the auth, schema and company headers set in the constructor
        ''' go on every request.
        ''' </summary>
        Private ReadOnly _http As HttpClient

        ''' <summary>
        ''' Case-insensitive so the server's camelCase fields bind to these PascalCase properties.
        ''' </summary>
        Private Shared ReadOnly _json As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

        ''' <summary>Modo local: empresa con el puerto del servidor y su esquema.</summary>
        Public Sub New(puerto As Integer, esquema As String, empresaId As Integer)
            Dim llave As String = LlavePanel.Leer()
            ' Local mode refuses to build without the shared key, so no request leaves without the
            ' X-TELTAREL-Panel header.
            If String.IsNullOrWhiteSpace(llave) Then
                Throw New InvalidOperationException("No se encontro la llave del Panel (" & LlavePanel.Archivo & ")." & Environment.NewLine &
                    "La crea el servidor al arrancar: actualiza el servicio a esta version y arrancalo una vez.")
            End If
            ' The 30-minute timeout leaves room for long imports. Exceeding it throws from the
            ' blocking call.
            _http = New HttpClient With {
                .BaseAddress = New Uri($"http://127.0.0.1:{puerto}"),
                .Timeout = TimeSpan.FromMinutes(30)
            }
            _http.DefaultRequestHeaders.Add("X-TELTAREL-Panel", llave)
            If Not String.IsNullOrWhiteSpace(esquema) Then _http.DefaultRequestHeaders.Add("X-TELTAREL-Esquema", esquema)
            ' The schema and company headers are sent only for a non-blank schema and an id above
            ' zero. Otherwise they are omitted.
            If empresaId > 0 Then _http.DefaultRequestHeaders.Add("X-TELTAREL-Empresa", empresaId.ToString())
        End Sub

        ''' <summary>Modo remoto: al servidor pesado remoto con su token de servidor (obligatorio).</summary>
        Public Sub New(urlServidor As String, apiToken As String, esquema As String, empresaId As Integer)
            ' Remote mode never builds a client without a token.
            If String.IsNullOrWhiteSpace(apiToken) Then
                Throw New InvalidOperationException("Falta el token de servidor (variable TELTAREL_API_TOKEN).")
            End If
            ' A null URL throws here. A non-absolute URL makes the Uri constructor throw.
            _http = New HttpClient With {
                .BaseAddress = New Uri(urlServidor.TrimEnd("/"c)),
                .Timeout = TimeSpan.FromMinutes(30)
            }
            ' Trimmed so stray whitespace around the token is not sent in the header.
            _http.DefaultRequestHeaders.Add("X-TELTAREL-Api-Token", apiToken.Trim())
            If Not String.IsNullOrWhiteSpace(esquema) Then _http.DefaultRequestHeaders.Add("X-TELTAREL-Esquema", esquema)
            If empresaId > 0 Then _http.DefaultRequestHeaders.Add("X-TELTAREL-Empresa", empresaId.ToString())
        End Sub

        ''' <summary>GET y devuelve el cuerpo JSON deserializado a T.</summary>
        Public Function Obtener(Of T)(ruta As String) As T
            ' Blocks the calling thread until the response arrives. Leer throws on any non-success
            ' status.
            Return Leer(Of T)(_http.GetAsync(ruta).GetAwaiter().GetResult())
        End Function

        ''' <summary>GET y devuelve el cuerpo crudo (texto). Para respuestas no JSON.</summary>
        Public Function ObtenerTexto(ruta As String) As String
            Dim r As HttpResponseMessage = _http.GetAsync(ruta).GetAwaiter().GetResult()
            Dim cuerpo As String = r.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            ' The error body is cut to 400 characters to keep the message short.
            If Not r.IsSuccessStatusCode Then _
                Throw New InvalidOperationException($"HTTP {CInt(r.StatusCode)}: {(If(cuerpo.Length > 400, cuerpo.Substring(0, 400), cuerpo))}")
            Return cuerpo
        End Function

        ''' <summary>POST con cuerpo JSON y devuelve el cuerpo deserializado a T (puede ser Object).</summary>
        Public Function Postear(Of T)(ruta As String, cuerpo As Object) As T
            ' A null body is sent as "{}", so the server always receives a JSON object.
            Dim contenido As New StringContent(If(cuerpo Is Nothing, "{}", JsonSerializer.Serialize(cuerpo)), Encoding.UTF8, "application/json")
            Return Leer(Of T)(_http.PostAsync(ruta, contenido).GetAwaiter().GetResult())
        End Function

        Private Shared Function Leer(Of T)(r As HttpResponseMessage) As T
            Dim contenido As String = r.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            If Not r.IsSuccessStatusCode Then
                ' A 401 gets its own message. Other failures carry the status code and the first
                ' 400 characters of the body.
                If r.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New InvalidOperationException("El servidor no acepto la llave del Panel (HTTP 401). Actualiza el servicio a la misma version que el Panel.")
                End If
                Throw New InvalidOperationException($"HTTP {CInt(r.StatusCode)}: {(If(contenido.Length > 400, contenido.Substring(0, 400), contenido))}")
            End If
            ' With T as Object the body is never parsed. An empty body also returns Nothing, which
            ' is 0 or False for value types.
            If GetType(T) Is GetType(Object) OrElse String.IsNullOrWhiteSpace(contenido) Then Return Nothing
            ' Malformed JSON throws JsonException here.
            Return JsonSerializer.Deserialize(Of T)(contenido, _json)
        End Function
    End Class

    ''' <summary>Resultado de importar una tabla (CSV/XLS) en el servidor.</summary>
    Public Class ResultadoImportacion
        Public Property Exitoso As Boolean
        Public Property Mensaje As String
        Public Property FilasProcesadas As Integer
    End Class

    ''' <summary>Estado de una actualizacion (manifiesto del servidor frente a la version instalada).</summary>
    Public Class ActualizacionServidor
        Public Property Producto As String
        Public Property VersionInstalada As String
        Public Property VersionPublicada As String
        Public Property Titulo As String
        Public Property Notas As String
        Public Property Tamano As String
        Public Property PublicadaEn As String
        Public Property Hay As Boolean
        Public Property Mensaje As String
    End Class

    ''' <summary>Estado de activacion del servidor (la activacion en si siempre viene del TeltaRel.Activador).</summary>
    Public Class EstadoActivacionServidor
        ''' <summary>
        ''' Defaults to "" when the field is absent from the response.
        ''' </summary>
        Public Property Estado As String = ""
        Public Property Mensaje As String = ""
        Public Property Serie As String = ""
        Public Property Instalacion As String = ""
        Public Property Accion As String = ""
        ''' <summary>
        ''' Nothing when the response carries no confirmation.
        ''' </summary>
        Public Property UltimaConfirmacion As DateTime?
        Public Property DiasDeGraciaRestantes As Integer
    End Class

    ''' <summary>Resultado de aplicar una actualizacion (la inicia el Panel; el servidor hace todo lo demas).</summary>
    Public Class ResultadoActualizacion
        Public Property Exito As Boolean
        Public Property Mensaje As String
    End Class

    ''' <summary>Resultado de probar una conexion a una base Kepler (IC) desde el Explorador.</summary>
    Public Class ResultadoConexion
        Public Property Exitoso As Boolean
        Public Property Mensaje As String
    End Class

    ''' <summary>Una rutina Kepler (de la tabla kepler_rutinas) para la importacion desde Pronosticos.</summary>
    Public Class RutinaKepler
        Public Property Codigo As String
        Public Property Nombre As String
        Public Property Descripcion As String
        Public Property Dependencias As String()
        Public Property Estado As String
        Public Property Seleccionado As Boolean
        ''' <summary>
        ''' Nullable so an unknown row count stays distinct from zero.
        ''' </summary>
        Public Property FilasOrigen As Integer?
    End Class
