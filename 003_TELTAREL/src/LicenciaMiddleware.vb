Imports Microsoft.AspNetCore.Http
Imports System.Collections.Concurrent
Imports System.Text.Json
Imports Serilog

Namespace TELTAREL

	''' <summary>Exento del bloqueo: la salud, el estado (para que Angular sepa
	''' que el sistema esta sin licencia y enseñe Activar), y el propio canal de
	''' activacion (para poder cargar o pedir la licencia). Sin esto no habria
	''' forma de desbloquear el equipo.</summary>
	Public Class LicenciaMiddleware

		Private ReadOnly _siguiente As RequestDelegate

		''' <summary>
		''' Matched as case-insensitive prefixes, so every subpath of an entry is also exempt.
		''' </summary>
		Private Shared ReadOnly Permitidas As String() = {
			"/api/sistema/salud", "/api/sistema/about", "/api/sistema/empresas",
			"/api/sistema/contexto-web", "/api/sistema/licencia",
			"/api/sesion/", "/api/actualizacion/", "/api/sync/",
			"/api/certificado/", "/api/panel/", "/iclock/"}

		'Avisos ya registrados en modo AVISO: llave -> ultima vez avisada.
		Private Shared ReadOnly Avisadas As New ConcurrentDictionary(Of String, DateTime)

		Public Sub New(siguiente As RequestDelegate)
			_siguiente = siguiente
		End Sub

		Public Async Function InvokeAsync(context As HttpContext) As Task
			Dim ruta = context.Request.Path.Value
			If ruta Is Nothing Then ruta = ""

			' Candado en DOS FASES. Solo se filtra /api/*, asi las peticiones del
			' reloj (/iclock) NUNCA se detienen: sin licencia no se le cae
			' (jamas cortar la produccion).
			If ruta.StartsWith("/api/", StringComparison.OrdinalIgnoreCase) AndAlso
				Not Permitidas.Any(Function(p) ruta.StartsWith(p, StringComparison.OrdinalIgnoreCase)) Then

				' Only guarded routes look up the licence state; exempt and non-API traffic skips
				' it.
				Dim est = LicenciaEstadoPos.EstadoDelSistema()
				If est.Opera Then
					Await _siguiente(context)
					Return
				End If
				' Any mode other than BLOQUEO, including an empty one, only warns and lets the
				' call through.
				If LicenciaEstadoPos.ModoCandado() <> "BLOQUEO" Then
					'Fase AVISO: no bloquea, solo deja constancia de lo que
					'negaria, deduplicada para que la bitacora no crezca sin tope.
					Dim llave = $"{context.Request.Method} {ruta}"
					Dim ahora = DateTime.UtcNow
					Dim ultima As DateTime
					' Each method and path is logged at most once per 60 minutes; paths that carry
					' ids count as separate keys.
					If Not Avisadas.TryGetValue(llave, ultima) OrElse (ahora - ultima).TotalMinutes >= 60 Then
						Avisadas(llave) = ahora
						Log.Warning("Licencia (modo AVISO): {Estado}, habria negado {Llave}", est.Estado, llave)
					End If
					Await _siguiente(context)
					Return
				End If

				' The pipeline is not continued; the client gets 423 with the state and reason as
				' JSON.
				context.Response.StatusCode = StatusCodes.Status423Locked
				context.Response.ContentType = "application/json; charset=utf-8"
				Await context.Response.WriteAsync(JsonSerializer.Serialize(New With {
					.mensaje = "El sistema no tiene licencia vigente. Entre a Activar sistema para cargar o pedir su licencia.",
					.licencia = est.Estado, .licenciaMotivo = est.Motivo}))
				Return
			End If

			Await _siguiente(context)
		End Function

	End Class

End Namespace
