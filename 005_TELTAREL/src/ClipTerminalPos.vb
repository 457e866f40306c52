Imports System.Text.Json

''' <summary>Terminal Punto de Venta por CLIP (Banco)</summary>
''' <remarks>Cliente de cobro a TERMINAL FISICA de Clip en /f2f/pinpad:
'''   1) POST manda el cobro a la terminal; la respuesta trae
'''      pinpad_request_id, que identifica el cobro.
'''   2) GET ?pinpad_request_id= trae el estado del cobro.
'''   3) DELETE ?pinpad_request_id=&amp;serial_number_pos= cancela el cobro.
''' El webhook_url se manda solo si viene informado.</remarks>
Public Class ClipTerminalPos
    Implements IAdquirenteTerminal

    Public Const CodigoProveedor As String = "CLIP"
    Private Const HostProduccion As String = "https://api.payclip.io"
    Private Const Ruta As String = "/f2f/pinpad/v1/payment"

    ''' <summary>
    ''' One shared client serves every call. The 30-second limit applies per request, and a timeout
    ''' surfaces as an exception from SendAsync.
    ''' </summary>
    Private Shared ReadOnly _http As New Net.Http.HttpClient With {
        .Timeout = TimeSpan.FromSeconds(30)
    }
    Private Shared ReadOnly _opciones As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

    Public ReadOnly Property Codigo() As String Implements IAdquirenteTerminal.Codigo
        Get
            Return CodigoProveedor
        End Get
    End Property

    Private Shared Function Host() As String
        ' A blank or missing variable falls back to production. A trailing slash is trimmed
        ' because Ruta starts with "/".
        Dim h As String = Environment.GetEnvironmentVariable("TELTAREL_CLIP_HOST")
        If String.IsNullOrWhiteSpace(h) Then Return HostProduccion
        Return h.TrimEnd("/"c)
    End Function

    ''' <summary>Manda el cobro a la TERMINAL FISICA y regresa el
    ''' pinpad_request_id (el numero que identifica el cobro en Clip).
    ''' serial_number_pos va dentro del cuerpo del POST, a la par de amount y
    ''' reference. Contra CLIP real es dinero de verdad.</summary>
    Public Function Cobrar(token As String, serialPos As String, importe As Decimal, propina As Decimal, referencia As String, webhookUrl As String) As String Implements IAdquirenteTerminal.Cobrar
        Dim cuerpo As New Dictionary(Of String, Object)
        ' Sent as Double, so 150.50 serializes as 150.5.
        cuerpo("amount") = CType(importe, Double)
        cuerpo("reference") = referencia
        cuerpo("serial_number_pos") = serialPos
        ' A tip of zero or below is left out of the body entirely.
        If propina > 0D Then cuerpo("tip_amount") = CType(propina, Double)
        If Not String.IsNullOrWhiteSpace(webhookUrl) Then cuerpo("webhook_url") = webhookUrl
        Dim prefs As New Dictionary(Of String, Object) From {
            {"is_auto_return_enabled", True},
            {"is_auto_print_receipt_enabled", True}
        }
        cuerpo("preferences") = prefs
        ' Llamar throws on any non-2xx status and turns an empty body into "{}".
        Dim t As String = Llamar(Net.Http.HttpMethod.Post, token, cuerpo, Nothing)
        ' Parse throws a JsonException if the body is not JSON.
        Dim raiz As JsonElement = JsonDocument.Parse(t).RootElement
        Dim pinpadId As String = LeerTexto(raiz, "pinpad_request_id")
        If pinpadId = "" Then
            Throw New InvalidOperationException("Clip acepto la llamada pero no devolvio pinpad_request_id: " & Recortar(t, 200))
        End If
        Return pinpadId
    End Function

    ''' <summary>Consulta el estado del cobro en la terminal (traducido).
    ''' pinpad_request_id va en la ruta (query).</summary>
    Public Function Consultar(token As String, serialPos As String, solicitudId As String, ByRef autorizacion As String, ByRef mensaje As String, ByRef crudo As String) As String Implements IAdquirenteTerminal.Consultar
        ' solicitudId must not be Nothing, because EscapeDataString throws on null.
        Dim consulta As String = "?pinpad_request_id=" & Uri.EscapeDataString(solicitudId)
        ' crudo keeps the raw response for callers, since Traducir maps unknown states to "".
        crudo = Llamar(Net.Http.HttpMethod.Get, token, Nothing, consulta)
        Dim raiz As JsonElement = JsonDocument.Parse(crudo).RootElement
        ' The first non-empty field wins: resource_status, then status, then payment_status.
        Dim estado As String = LeerTexto(raiz, "resource_status")
        If estado = "" Then estado = LeerTexto(raiz, "status")
        If estado = "" Then estado = LeerTexto(raiz, "payment_status")
        ' Falls back to auth_code, then authorization_code, then id.
        autorizacion = LeerTexto(raiz, "auth_code")
        If autorizacion = "" Then autorizacion = LeerTexto(raiz, "authorization_code")
        If autorizacion = "" Then autorizacion = LeerTexto(raiz, "id")
        mensaje = LeerTexto(raiz, "message")
        Return Traducir(estado)
    End Function

    ''' <summary>Cancela un cobro PENDIENTE en la terminal (no deja cobro
    ''' huerfano). pinpad_request_id y serial_number_pos van a la par en la
    ''' QUERY. El llamador cancela el REGISTRO local aparte; esto solo libera
    ''' del lado Clip.</summary>
    Public Sub Cancelar(token As String, serialPos As String, solicitudId As String) Implements IAdquirenteTerminal.Cancelar
        ' Nothing becomes an empty value here instead of throwing.
        Dim consulta As String = "?pinpad_request_id=" & Uri.EscapeDataString(If(solicitudId, "")) & "&serial_number_pos=" & Uri.EscapeDataString(If(serialPos, ""))
        ' The response body is ignored, and only a non-2xx status signals failure.
        Llamar(Net.Http.HttpMethod.Delete, token, Nothing, consulta)
    End Sub

    ''' <summary>Los estados unificados de TELTAREL a partir del estado de
    ''' la terminal, traducidos a los que entiende el resto de la app.</summary>
    Private Shared Function Traducir(estadoClip As String) As String
        ' Matching trims and ignores case, so " approved " gives COMPLETADO and Nothing gives "".
        Select Case (If(estadoClip, "")).Trim().ToUpperInvariant()
            Case "COMPLETED", "APPROVED", "PAID"
                Return "COMPLETADO"
            Case "CANCELED", "CANCELLED", "DECLINED", "REJECTED"
                Return "CANCELADO"
            Case "EXPIRED", "TIMEOUT"
                Return "EXPIRADO"
            Case "PENDING", "IN_PROGRESS", "PROCESSING", "CREATED"
                Return "PENDIENTE"
            Case "ERROR", "FAILED"
                Return "ERROR"
            Case Else
                Return ""
        End Select
    End Function

    Private Shared Function Llamar(metodo As Net.Http.HttpMethod, token As String, cuerpo As Dictionary(Of String, Object), consulta As String) As String
        Dim url As String = Host() & Ruta & consulta
        Using req As New Net.Http.HttpRequestMessage(metodo, url)
            ' token goes out as given after "Basic ", so the caller must pass the encoded
            ' credential.
            req.Headers.TryAddWithoutValidation("Authorization", "Basic " & token)
            If cuerpo IsNot Nothing Then req.Content = New Net.Http.StringContent(JsonSerializer.Serialize(cuerpo, _opciones), System.Text.Encoding.UTF8, "application/json")
            ' Blocks the calling thread until the response arrives or the timeout fires.
            Dim resp As Net.Http.HttpResponseMessage = _http.SendAsync(req).GetAwaiter().GetResult()
            ' The body is read before the status check so error text can go into the exception.
            Dim texto As String = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            If Not resp.IsSuccessStatusCode Then
                Throw New InvalidOperationException("Clip contesto " & CInt(resp.StatusCode) & ": " & Recortar(texto, 300))
            End If
            Return If(String.IsNullOrWhiteSpace(texto), "{}", texto)
        End Using
    End Function

    Private Shared Function LeerTexto(raiz As JsonElement, nombre As String) As String
        Dim valor As JsonElement = Nothing
        ' A non-object root or a missing property yields "".
        If raiz.ValueKind <> JsonValueKind.Object OrElse Not raiz.TryGetProperty(nombre, valor) Then Return ""
        Select Case valor.ValueKind
            Case JsonValueKind.String : Return valor.GetString()
            ' Numbers come back as their JSON text, e.g. 12345 gives "12345". Booleans, null and
            ' objects give "".
            Case JsonValueKind.Number : Return valor.ToString()
            Case Else : Return ""
        End Select
    End Function

    Private Shared Function Recortar(v As String, n As Integer) As String
        If String.IsNullOrEmpty(v) Then Return ""
        Return If(v.Length <= n, v, v.Substring(0, n))
    End Function

End Class
