Imports System.Collections.Concurrent
Imports Microsoft.AspNetCore.Http
Imports Serilog

Namespace TELTAREL
''' <summary>Cancela el paso al sistema cuando la licencia local ya está bloqueada. Si la licencia opera
''' deja pasar: las rutas permitidas y las de sistema siguen disponibles para resolver el bloqueo.</summary>
Public Class LicenciaMiddleware

    ''' <summary>Rutas que siempre dejan pasar: resolver el bloqueo, info del sistema que comparten login y
    ''' pantalla de licencia, y los canales máquina a máquina (sesiones, actualizaciones, ADMS, sync).</summary>
    Private Shared ReadOnly Permitidas As String() = {
        "/api/sistema/salud", "/api/sistema/about", "/api/sistema/empresas", "/api/sistema/contexto-web",
        "/api/sistema/licencia", "/api/sesion/", "/api/actualizacion/", "/api/sync/", "/api/certificado/",
        "/api/panel/", "/iclock/"}

    Private ReadOnly _siguiente As RequestDelegate

    Sub New(siguiente As RequestDelegate)
        _siguiente = siguiente
    End Sub

    ''' <summary>Última vez que se avisó por rastro cada llave (método + ruta), para no inundarlo.</summary>
    Private Shared ReadOnly Avisadas As New ConcurrentDictionary(Of String, DateTime)

    ''' <summary>En modo BLOQUEO corta el paso al sistema cuando la licencia local ya está vencida. En modo
    ''' AVISO no corta: solo deja rastro de cada petición que habría negado, para medir el impacto antes de
    ''' soltar el candado; las rutas de resolución y la pantalla de Licencia quedan fuera porque nunca se
    ''' marcan.</summary>
    Public Async Function InvokeAsync(context As HttpContext) As Task
        ' A null path becomes empty, which does not start with "/api/" and so passes through
        ' without any licence check.
        Dim ruta As String = If(context.Request.Path.Value, "")
        ' Only "/api/" routes are checked. The allowed list matches by prefix, so every path that
        ' starts with an entry passes, including all subpaths of the entries ending in "/".
        If ruta.StartsWith("/api/", StringComparison.OrdinalIgnoreCase) AndAlso Not Permitidas.Any(Function(p) ruta.StartsWith(p, StringComparison.OrdinalIgnoreCase)) Then
            Dim estadoCache = LicenciaEstadoPos.EstadoDelSistema()
            ' A licence that operates lets the request through before the lock mode is ever read.
            If estadoCache.Opera Then
                Await _siguiente(context)
                Return
            End If
            ' Any mode other than exactly "BLOQUEO" acts as warning mode, and the request
            ' continues to the final call below.
            If LicenciaEstadoPos.ModoCandado() <> "BLOQUEO" Then
                ' Modo AVISO: deja pasar y solo avisa por rastro, a lo más una vez por hora por llave.
                Dim llave As String = context.Request.Method & " " & ruta
                Dim ahora = DateTime.UtcNow
                Dim ultima As DateTime
                If Not Avisadas.TryGetValue(llave, ultima) OrElse (ahora - ultima).TotalMinutes >= 60 Then
                    Avisadas(llave) = ahora
                    Log.Warning("Licencia (modo AVISO): {Estado}, habria negado {Llave}", estadoCache.Estado, llave)
                End If
            Else
                ' 423 with a JSON body, and the next step of the pipeline is never called.
                context.Response.StatusCode = 423
                context.Response.ContentType = "application/json; charset=utf-8"
                Await context.Response.WriteAsync(System.Text.Json.JsonSerializer.Serialize(New With {.mensaje = "El sistema no tiene licencia vigente. Entre a Activar sistema para cargar o pedir su licencia.", .estadoLicencia = estadoCache.Estado, .descripcion = estadoCache.Motivo}))
                Return
            End If
        End If
        Await _siguiente(context)
    End Function
End Class
End Namespace
