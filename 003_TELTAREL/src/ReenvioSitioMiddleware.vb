Imports Microsoft.AspNetCore.Http
Imports System.Text

Namespace TELTAREL

	''' <summary>Atiende en este sitio las peticiones de ESCRITURA de una sesion
	''' cuyo dueno es otro sitio. Si aqui chocan (segun EsChoqueConGuarda) o son
	''' rutas del aparato, se reenvian al sitio dueno y su respuesta se devuelve
	''' tal cual al cliente.</summary>
	Public Class ReenvioSitioMiddleware

		Private ReadOnly _siguiente As RequestDelegate
		'Tope del cuerpo que se reenvia; lo mayor se atiende solo aqui.
		Private Const MaxCuerpo As Integer = 8 * 1024 * 1024

		'Se quedan LOCALES: el control de acceso, la sincronizacion, el reporte de
		'fallo del navegador y las peticiones del reloj.
		Private Shared ReadOnly Excluidas As String() = {
			"/api/sesion/", "/api/sync/", "/api/sistema/error-cliente", "/iclock/"}

		'Rutas del aparato: sincronizar, buscar en la red y las operaciones sobre un
		'reloj (poner su IP, ajustar su hora). Se reenvian siempre al sitio dueno,
		'sin intentarlas aqui primero.
		Public Shared Function EsRutaDelAparato(ruta As String) As Boolean
			' Lowercased and trailing slashes trimmed, so "/API/Checadores/Sincronizar/" also
			' matches.
			Dim r = (If(ruta, "")).ToLowerInvariant().TrimEnd("/"c)
			If Not r.StartsWith("/api/checadores/") Then Return False
			Return r = "/api/checadores/sincronizar" OrElse
				   r = "/api/checadores/buscar-red" OrElse
				   (r.StartsWith("/api/checadores/relojes/") AndAlso
					(r.EndsWith("/aplicar-ip") OrElse r.EndsWith("/ajustar-hora")))
		End Function

		Public Sub New(siguiente As RequestDelegate)
			_siguiente = siguiente
		End Sub

		Public Async Function InvokeAsync(context As HttpContext) As Task
			Dim metodo = context.Request.Method
			Dim ruta = If(context.Request.Path.Value, "")

			'Solo lo que MODIFICA y con sesion iniciada. Lo excluido y lo que ya
			'viene reenviado (X-TELTAREL-Reenvio) se atiende aqui sin mas.
			If Not (HttpMethods.IsPost(metodo) OrElse HttpMethods.IsPut(metodo) OrElse
					HttpMethods.IsDelete(metodo) OrElse HttpMethods.IsPatch(metodo)) OrElse
			   Sesion.UsuarioActualID = 0 OrElse
			   Not ruta.StartsWith("/api/", StringComparison.OrdinalIgnoreCase) OrElse
			   Excluidas.Any(Function(e) ruta.StartsWith(e, StringComparison.OrdinalIgnoreCase)) OrElse
			   context.Request.Headers.ContainsKey("X-TELTAREL-Reenvio") Then
				' A request carrying X-TELTAREL-Reenvio already came from another site; handling
				' it here keeps it from being forwarded again.
				Await _siguiente(context)
				Return
			End If

			Dim dueno = ReenvioSitioPos.DuenoDeLaSesion()
			If dueno Is Nothing Then
				'Sin sitio dueno no hay a donde reenviar.
				Await _siguiente(context)
				Return
			End If

			'Capturar el cuerpo SIN consumirlo: la peticion sigue igual para el
			'resto de la tuberia.
			context.Request.EnableBuffering()
			Dim cuerpo As Byte()
			Using ms As New IO.MemoryStream()
				Await context.Request.Body.CopyToAsync(ms)
				cuerpo = ms.ToArray()
			End Using
			' Rewind so the local attempt, or the next middleware, reads the body from the start.
			context.Request.Body.Position = 0

			' Over 8 MiB (8,388,608 bytes) the body is read but never forwarded, device routes
			' included.
			If cuerpo.Length > MaxCuerpo Then
				Await _siguiente(context)
				Return
			End If

			Dim esAparato = EsRutaDelAparato(ruta)
			Dim cuerpoOriginal = context.Response.Body
			Dim reenviar = esAparato

			'Lo demas se intenta aqui primero, con la respuesta en un buffer para
			'poder examinarla antes de soltarla al cliente.
			If Not esAparato Then
				Using respuestaLocal As New IO.MemoryStream()
					' Local output goes to memory so it can be dropped if the request is
					' forwarded; Finally restores the real stream even when the handler throws.
					context.Response.Body = respuestaLocal
					Try
						Await _siguiente(context)
					Catch ex As Exception When ReenvioSitioPos.EsChoqueConGuarda(ex.ToString())
						reenviar = True
					Finally
						context.Response.Body = cuerpoOriginal
					End Try
					' Only error statuses with fewer than 200000 buffered bytes are scanned for
					' the conflict.
					If Not reenviar AndAlso context.Response.StatusCode >= 400 AndAlso respuestaLocal.Length < 200000 Then
						reenviar = ReenvioSitioPos.EsChoqueConGuarda(Encoding.UTF8.GetString(respuestaLocal.ToArray()))
					End If
					If Not reenviar Then
						respuestaLocal.Position = 0
						Await respuestaLocal.CopyToAsync(cuerpoOriginal)
						Return
					End If
				End Using
			End If

			Dim reenv As New PeticionReenviadaDTO With {
				.Metodo = metodo, .Ruta = ruta & context.Request.QueryString.Value,
				.ContentType = If(context.Request.ContentType, ""),
				.Cuerpo = Convert.ToBase64String(cuerpo), .UsuarioId = Sesion.UsuarioActualID,
				.Login = If(Sesion.Actual.LoginActual, ""),
				.Intento = context.Request.Headers("X-TELTAREL-Intento").ToString().Trim(),
				.Formulario = context.Request.Headers("X-TELTAREL-Formulario").ToString(),
				.Origen = "la matriz"}
			reenv.Fichas = ReenvioSitioPos.FichasDelCuerpo(cuerpo, Sesion.UsuarioActualID)
			' Device routes get 170 seconds, other requests 25.
			Dim resp = Await ReenvioSitioPos.ReenviarAsync(dueno, reenv, If(esAparato, TimeSpan.FromSeconds(170), TimeSpan.FromSeconds(25)))
			'Si el sitio dueno no respondio (503) las fichas no se marcan usadas;
			'solo se marcan cuando si respondio, exito o rechazo real.
			If resp.Status <> 503 Then ReenvioSitioPos.MarcarFichasUsadas(reenv.Fichas)
			' Discards the status and headers set by the local attempt.
			context.Response.Clear()
			context.Response.StatusCode = resp.Status
			If resp.ContentType <> "" Then context.Response.ContentType = resp.ContentType
			' Escaped so a site name with spaces or accents stays a valid header value.
			context.Response.Headers("X-TELTAREL-Reenviada") = Uri.EscapeDataString(dueno.Nombre)
			Dim bytes = If(String.IsNullOrEmpty(resp.Cuerpo), Array.Empty(Of Byte)(), Convert.FromBase64String(resp.Cuerpo))
			If bytes.Length > 0 Then Await context.Response.Body.WriteAsync(bytes)
		End Function

	End Class

End Namespace
