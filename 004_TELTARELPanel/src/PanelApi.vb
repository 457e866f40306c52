Imports System.Net.Http
Imports System.Text.Json

' El Panel habla con el servidor por HTTP local (127.0.0.1:<puerto>) o, en
' administracion remota, por la URL del servidor. La empresa se indica con los
' encabezados X-TELTAREL-Esquema y X-TELTAREL-Empresa cuando se dan.
Public Class PanelApi
    ''' <summary>
    ''' One client per instance. Headers go into DefaultRequestHeaders once, in the constructor, so
    ''' every call carries the same key and company.
    ''' </summary>
    Private ReadOnly _http As HttpClient
    Private Shared ReadOnly _json As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

    Public Sub New(puerto As Integer, esquema As String, empresaId As Integer)
        ' La llave del Panel la crea el servidor al arrancar y la guarda en
        ' disco (LlavePanel); sin ella no se puede hablar con el servidor.
        Dim llave = LlavePanel.Leer()
        If String.IsNullOrWhiteSpace(llave) Then
            Throw New InvalidOperationException(
                "No se encontro la llave del Panel (" & LlavePanel.Archivo & ")." & Environment.NewLine &
                "La crea el servidor al arrancar: actualiza el servicio a esta version y arrancalo una vez.")
        End If
        ' The 30-minute timeout allows long server operations. Each call blocks its thread for up
        ' to that long.
        _http = New HttpClient With {.BaseAddress = New Uri($"http://127.0.0.1:{puerto}"), .Timeout = TimeSpan.FromMinutes(30)}
        _http.DefaultRequestHeaders.Add("X-TELTAREL-Panel", llave)
        ' An empty schema or an empresaId of 0 or less sends no company header at all.
        If Not String.IsNullOrWhiteSpace(esquema) Then _http.DefaultRequestHeaders.Add("X-TELTAREL-Esquema", esquema)
        If empresaId > 0 Then _http.DefaultRequestHeaders.Add("X-TELTAREL-Empresa", empresaId.ToString())
    End Sub

    ' Administracion REMOTA: habla con el servidor por su URL, autenticado por
    ' el token de API del servidor en vez de la llave de la maquina.
    Public Sub New(urlServidor As String, apiToken As String, esquema As String, empresaId As Integer)
        If String.IsNullOrWhiteSpace(apiToken) Then
            Throw New InvalidOperationException("Falta el token de servidor (variable TELTAREL_API_TOKEN).")
        End If
        ' urlServidor must be a non-null absolute URL, or this line throws.
        _http = New HttpClient With {.BaseAddress = New Uri(urlServidor.TrimEnd("/"c)), .Timeout = TimeSpan.FromMinutes(30)}
        ' Trimmed so stray spaces or a trailing newline in the token value are not sent.
        _http.DefaultRequestHeaders.Add("X-TELTAREL-Api-Token", apiToken.Trim())
        If Not String.IsNullOrWhiteSpace(esquema) Then _http.DefaultRequestHeaders.Add("X-TELTAREL-Esquema", esquema)
        If empresaId > 0 Then _http.DefaultRequestHeaders.Add("X-TELTAREL-Empresa", empresaId.ToString())
    End Sub

    Public Function Obtener(Of T)(ruta As String) As T
        ' Blocks on the request. Callers on the UI thread wrap it in Task.Run, as the forms do.
        Return Leer(Of T)(_http.GetAsync(ruta).GetAwaiter().GetResult())
    End Function

    ' Para los endpoints que no devuelven JSON: devuelve el cuerpo crudo.
    ' Lanza si el servidor no respondio exitoso, con un trozo del error real.
    Public Function ObtenerTexto(ruta As String) As String
        Dim r = _http.GetAsync(ruta).GetAwaiter().GetResult()
        Dim s = r.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        If Not r.IsSuccessStatusCode Then
            ' Only the first 400 characters of the body are kept, so a 5,000-character error page
            ' shows just its start.
            Throw New InvalidOperationException($"HTTP {CInt(r.StatusCode)}: {If(s.Length > 400, s.Substring(0, 400), s)}")
        End If
        Return s
    End Function

    Public Function Postear(Of T)(ruta As String, cuerpo As Object) As T
        ' A Nothing body is sent as "{}", so the server always receives a JSON object.
        Dim contenido = New StringContent(If(cuerpo Is Nothing, "{}", JsonSerializer.Serialize(cuerpo)), System.Text.Encoding.UTF8, "application/json")
        Return Leer(Of T)(_http.PostAsync(ruta, contenido).GetAwaiter().GetResult())
    End Function

    Private Shared Function Leer(Of T)(r As HttpResponseMessage) As T
        ' The body is read before the status check so the error message can quote it.
        Dim s = r.Content.ReadAsStringAsync().GetAwaiter().GetResult()
        If Not r.IsSuccessStatusCode Then
            ' 401: el servidor rechazo la llave -- lo tipico es que el servicio
            ' vaya mas atrasado que el Panel.
            If r.StatusCode = Net.HttpStatusCode.Unauthorized Then
                Throw New InvalidOperationException("El servidor no acepto la llave del Panel (HTTP 401). Actualiza el servicio a la misma version que el Panel.")
            End If
            Throw New InvalidOperationException($"HTTP {CInt(r.StatusCode)}: {If(s.Length > 400, s.Substring(0, 400), s)}")
        End If
        ' Asking for Object means the caller ignores the reply. An empty body returns Nothing too,
        ' so callers must handle Nothing.
        If GetType(T) Is GetType(Object) OrElse String.IsNullOrWhiteSpace(s) Then Return Nothing
        ' Case-insensitive, so camelCase JSON names fill the PascalCase properties.
        Return JsonSerializer.Deserialize(Of T)(s, _json)
    End Function

End Class
