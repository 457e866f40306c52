Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

' ============================================================================
' Endpoints de WhatsApp
'
'   1. Configuracion (/api/whatsapp/config, /probar, /enviar-prueba): guardan
'      y prueban la cuenta de Meta. Permiso whaConfig.
'
'   2. Eventos / modulos / plantillas (/api/whatsapp/eventos,
'      /eventos/modulo, /plantillas): que avisos se mandan y con que texto.
'      Eventos bajo permiso whaEventos; plantillas bajo whaPlantillas.
'
'   3. Bandeja de salida (/api/whatsapp/cola, /estadisticas + acciones):
'      supervision de la cola y acciones de operador (reintentar fallidos,
'      cancelar pendientes y "enviar ahora"). Permiso whaBandeja.
'
'   4. Padron de consentimiento (/api/whatsapp/consentimiento). Permiso
'      whaConsentimiento.
'
'   5. Panel de conversaciones (/api/whatsapp/conversaciones, /canales/mios,
'      /comprobantes). Permiso whaConversaciones, acotado a los canales que
'      el usuario alcanza.
'
' Las respuestas reusan los DTOs de WhatsAppPos: un solo contrato, sin
' DTOs duplicados.
' ============================================================================
Namespace TELTAREL
Public Module WhatsAppEndpoints

    ' ─────────────────────────────────────────────────────────────────────────
    '  Permisos
    ' ─────────────────────────────────────────────────────────────────────────

    Private Function SinPermiso(permiso As String) As IResult
        Return Results.Json(New ErrorResponseDTO With {
            .Mensaje = "No tienes permiso para " & permiso & "."
        }, statusCode:=403)
    End Function

    Friend Function EmpresaDeLaSesion() As Integer
        Return Math.Max(1, Sesion.EmpresaActivaId)
    End Function

    ' ─────────────────────────────────────────────────────────────────────────
    ' Alcance por canal. Un usuario alcanza el modulo (whaConversaciones)
    ' independiente del canal; la interseccion canal x usuario acota que canales
    ' ve. Quien tiene whaCanalesTodos ve todos los canales activos. Los listados
    ' se filtran; las consultas y acciones sobre una conversacion de un canal
    ' ajeno devuelven 403.
    ' ─────────────────────────────────────────────────────────────────────────

    ''' <summary>Canales de la empresa que este usuario alcanza. Con whaCanalesTodos,
    ''' todos; de lo contrario, los asignados al usuario.</summary>
    Private Function CanalesVisibles() As List(Of WhatsAppCanalesPos.CanalDTO)
        Dim empresaId As Integer = EmpresaDeLaSesion()
        Dim verTodos As Boolean = Sesion.TienePermiso("whaCanalesTodos")
        Dim idsPermitidos As List(Of Integer) = WhatsAppCanalesPos.CanalesDelUsuario(
            empresaId, Sesion.UsuarioActualID, verTodos)
        Return WhatsAppCanalesPos.Listar(empresaId).
            Where(Function(c) idsPermitidos.Contains(c.Id)).ToList()
    End Function

    ''' <summary>¿Este teléfono pertenece a un canal que el usuario NO ve? Resuelve el
    ''' canal del teléfono y lo compara con los canales visibles.</summary>
    Private Function TelefonoFueraDeAlcance(telefono As String) As Boolean
        Dim canalDelTelefono As Integer = WhatsAppPanelPos.CanalDeTelefono(EmpresaDeLaSesion(), telefono)
        Return Not CanalesVisibles().Any(Function(c) c.Id = canalDelTelefono)
    End Function

    Private Function FueraDeAlcance() As IResult
        Return Results.Json(New ErrorResponseDTO With {
            .Mensaje = "Esa conversacion es de un canal que tu usuario no atiende."
        }, statusCode:=403)
    End Function

    ''' <summary>Registra todos los endpoints de WhatsApp en el bootstrap.</summary>
    Public Sub Mapear(app As WebApplication)

        ' ── Configuracion ────────────────────────────────────────────────────

        '
        ' Ping barato para que el icono de WhatsApp del panel superior se
        ' active SÓLO si la empresa tiene el módulo licenciado, el canal
        ' configurado y el permiso para ver conversaciones.
        '
        app.MapGet("/api/whatsapp/estado", Function() As IResult
                                               If Not Sesion.ModuloLicenciado("WHATSAPP") OrElse
                                                  Not Sesion.TienePermiso("whaConversaciones") Then
                                                   Return Results.Ok(New With {.configurado = False})
                                               End If
                                               Return Results.Ok(New With {
                                               .configurado = WhatsAppPos.CanalConfigurado(EmpresaDeLaSesion())})
                                           End Function)

        ' GET: lee la configuracion efectiva de la empresa de la sesion.
        app.MapGet("/api/whatsapp/config", Function() As IResult
                                               If Not Sesion.TienePermiso("whaConfig") Then Return SinPermiso("configurar WhatsApp")
                                               Return Results.Ok(WhatsAppPos.ObtenerConfig(EmpresaDeLaSesion()))
                                           End Function)

        ' POST: guarda la configuracion y, si viene, el nuevo App Secret.
        app.MapPost("/api/whatsapp/config", Function(req As GuardarConfigWhatsAppRequestDTO) As IResult
                                                If Not Sesion.TienePermiso("whaConfig") Then Return SinPermiso("configurar WhatsApp")
                                                Try
                                                    req.Config.EmpresaId = EmpresaDeLaSesion()
                                                    WhatsAppPos.GuardarConfig(req.Config, req.NuevoAppSecret)
                                                    Return Results.Ok(WhatsAppPos.ObtenerConfig(req.Config.EmpresaId))
                                                Catch ex As Exception
                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                End Try
                                            End Function)

        ' POST /probar: prueba la conexion con Meta usando el token indicado.
        app.MapPost("/api/whatsapp/probar", Function(req As GuardarConfigWhatsAppRequestDTO) As IResult
                                                If Not Sesion.TienePermiso("whaConfig") Then Return SinPermiso("configurar WhatsApp")
                                                Dim mensaje As String = ""
                                                Dim exito = WhatsAppPos.ProbarConexion(EmpresaDeLaSesion(),
                                                    If(req?.Config?.NuevoToken, ""), mensaje)
                                                Return Results.Ok(New WhatsAppPos.WhatsAppResultadoDTO With {
                                                    .Exito = exito, .Mensaje = mensaje})
                                            End Function)

        ' POST /enviar-prueba: manda una plantilla al telefono indicado. Es la
        ' prueba real de punta a punta. Permiso: whaConfig.
        app.MapPost("/api/whatsapp/enviar-prueba",
                    Function(req As EnvioPruebaWhatsAppRequestDTO) As IResult
                        If Not Sesion.TienePermiso("whaConfig") Then Return SinPermiso("configurar WhatsApp")
                        Return Results.Ok(WhatsAppPos.EnviarPrueba(
                            EmpresaDeLaSesion(), req.Telefono, req.PlantillaId))
                    End Function)

        ' ── Eventos / modulos / plantillas ───────────────────────────────────

        ' GET: el catalogo de avisos tal como el admin los configura desde la
        ' pantalla. Permiso whaEventos.
        app.MapGet("/api/whatsapp/eventos", Function() As IResult
                                                If Not Sesion.TienePermiso("whaEventos") Then Return SinPermiso("configurar los avisos de WhatsApp")
                                                Return Results.Ok(WhatsAppEventosPos.ListarParaConfigurar(EmpresaDeLaSesion()))
                                            End Function)

        ' POST: guarda la configuracion de un evento del catalogo.
        ' Permiso whaEventos.
        app.MapPost("/api/whatsapp/eventos", Function(req As WhatsAppEventosPos.EventoDTO) As IResult
                                                 If Not Sesion.TienePermiso("whaEventos") Then Return SinPermiso("configurar los avisos de WhatsApp")
                                                 Try
                                                     WhatsAppEventosPos.GuardarConfiguracion(EmpresaDeLaSesion(), req)
                                                     Return Results.Ok()
                                                 Catch ex As Exception
                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                 End Try
                                             End Function)

        ' POST: pone un modulo de avisos encendido o apagado, todos juntos. Es
        ' el interruptor que prende o quita de golpe todos los avisos de una
        ' tanda.
        app.MapPost("/api/whatsapp/eventos/modulo",
                    Function(req As ActivarModuloWhatsAppRequestDTO) As IResult
                        If Not Sesion.TienePermiso("whaEventos") Then Return SinPermiso("configurar los avisos de WhatsApp")
                        Try
                            Dim cuantos = WhatsAppEventosPos.ActivarModulo(
                                EmpresaDeLaSesion(), req.Modulo, req.Activo)
                            Return Results.Ok(New WhatsAppPos.WhatsAppResultadoDTO With {
                                .Exito = True,
                                .Mensaje = cuantos & " aviso(s) de " & req.Modulo &
                                    " " & If(req.Activo, "encendidos", "apagados") & "."})
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        ' GET: el catalogo de plantillas para que la pantalla elija cual usar
        ' en cada aviso.
        app.MapGet("/api/whatsapp/plantillas", Function() As IResult
                                                   If Not Sesion.TienePermiso("whaPlantillas") Then Return SinPermiso("ver las plantillas de WhatsApp")
                                                   Return Results.Ok(WhatsAppPlantillasPos.Listar(EmpresaDeLaSesion()))
                                               End Function)

        ' POST: alta/edicion de una plantilla. Una plantilla sin empresa se
        ' guarda como nueva plantilla propia de la empresa de la sesion.
        ' Permiso whaPlantillas.
        app.MapPost("/api/whatsapp/plantillas", Function(req As WhatsAppPlantillasPos.PlantillaDTO) As IResult
                                                    If Not Sesion.TienePermiso("whaPlantillas") Then Return SinPermiso("editar las plantillas de WhatsApp")
                                                    Try
                                                        If Not req.EmpresaId.HasValue Then
                                                            req.EmpresaId = EmpresaDeLaSesion()
                                                            req.Id = 0
                                                        ElseIf req.EmpresaId.Value <> EmpresaDeLaSesion() Then
                                                            Return SinPermiso("editar las plantillas de otra empresa")
                                                        End If
                                                        Return Results.Ok(New WhatsAppIdResponseDTO With {
                                                            .Id = WhatsAppPlantillasPos.Guardar(req)})
                                                    Catch ex As Exception
                                                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                    End Try
                                                End Function)

        ' POST: adopta la version de FABRICA de una plantilla. Permiso
        ' whaPlantillas, igual que editar. Si no hay version de fabrica para
        ' esa plantilla, devuelve exito=false y un mensaje.
        app.MapPost("/api/whatsapp/plantillas/{id}/adoptar-fabrica",
                    Function(id As Integer) As IResult
                        If Not Sesion.TienePermiso("whaPlantillas") Then Return SinPermiso("editar las plantillas de WhatsApp")
                        Dim carpeta = SistemaBootstrap.ResolverCarpetaScript("whatsapp")
                        Dim ok = WhatsAppPlantillasPos.AdoptarVersionDeFabrica(id, carpeta)
                        Return Results.Ok(New WhatsAppPos.WhatsAppResultadoDTO With {
                            .Exito = ok, .Mensaje = If(ok,
                                "Se adopto la version de fabrica.",
                                "No se encontro una version de fabrica para esa plantilla.")})
                    End Function)

        ' ── Bandeja de salida ───────────────────────────────────────────────
        ' Bajo el permiso whaBandeja: GETs de supervisión + POSTs de operador.

        ' GET con filtros: cola por rango de fechas y estado (default: ultimos
        ' 7 dias, TODOS).
        app.MapGet("/api/whatsapp/cola",
                   Function(desde As DateTime?, hasta As DateTime?, estado As String) As IResult
                       If Not Sesion.TienePermiso("whaBandeja") Then Return SinPermiso("ver la bandeja de WhatsApp")
                       Return Results.Ok(WhatsAppPos.ListarCola(
                           EmpresaDeLaSesion(),
                           If(desde, DateTime.Today.AddDays(-7)),
                           If(hasta, DateTime.Today),
                           If(estado, "TODOS"), 500))
                   End Function)

        ' GET: estadísticas de la bandeja en el rango (default: desde el
        ' primero del mes hasta hoy).
        app.MapGet("/api/whatsapp/estadisticas",
                   Function(desde As DateTime?, hasta As DateTime?) As IResult
                       If Not Sesion.TienePermiso("whaBandeja") Then Return SinPermiso("ver la bandeja de WhatsApp")
                       Return Results.Ok(WhatsAppPos.Estadisticas(
                           EmpresaDeLaSesion(),
                           If(desde, New DateTime(DateTime.Today.Year, DateTime.Today.Month, 1)),
                           If(hasta, DateTime.Today)))
                   End Function)

        ' POST: reencola los mensajes indicados.
        app.MapPost("/api/whatsapp/cola/reintentar",
                    Function(req As IdsWhatsAppRequestDTO) As IResult
                        If Not Sesion.TienePermiso("whaBandeja") Then Return SinPermiso("operar la bandeja de WhatsApp")
                        Dim n = WhatsAppPos.Reintentar(EmpresaDeLaSesion(), req.Ids)
                        Return Results.Ok(New WhatsAppPos.WhatsAppResultadoDTO With {
                            .Exito = True,
                            .Mensaje = n & " mensaje(s) reencolados."})
                    End Function)

        ' POST: cancela los mensajes indicados.
        app.MapPost("/api/whatsapp/cola/cancelar",
                    Function(req As IdsWhatsAppRequestDTO) As IResult
                        If Not Sesion.TienePermiso("whaBandeja") Then Return SinPermiso("operar la bandeja de WhatsApp")
                        Dim n = WhatsAppPos.Cancelar(EmpresaDeLaSesion(), req.Ids)
                        Return Results.Ok(New WhatsAppPos.WhatsAppResultadoDTO With {
                            .Exito = True,
                            .Mensaje = n & " mensaje(s) cancelados."})
                    End Function)

        ' POST: "enviar ahora" — drena la cola de inmediato (hasta 200).
        app.MapPost("/api/whatsapp/cola/enviar-ahora",
                    Function() As IResult
                        If Not Sesion.TienePermiso("whaBandeja") Then Return SinPermiso("operar la bandeja de WhatsApp")
                        Dim n = WhatsAppPos.DrenarCola(200, True)
                        Return Results.Ok(New WhatsAppPos.WhatsAppResultadoDTO With {
                            .Exito = True, .Mensaje = n & " mensaje(s) enviados."})
                    End Function)

        ' ── Padrón de consentimiento ─────────────────────────────────────────

        ' GET: padrón de la empresa. Filtro por estado; default TODOS.
        app.MapGet("/api/whatsapp/consentimiento",
                   Function(estado As String) As IResult
                       If Not Sesion.TienePermiso("whaConsentimiento") Then Return SinPermiso("ver el padron de consentimiento")
                       Return Results.Ok(WhatsAppPos.ListarConsentimientos(
                           EmpresaDeLaSesion(), If(estado, "TODOS"), 1000))
                   End Function)

        ' GET: candidatos SIN registro de consentimiento. Filtro por tipo
        ' (default CLIENTE).
        app.MapGet("/api/whatsapp/consentimiento/candidatos",
                   Function(tipo As String) As IResult
                       If Not Sesion.TienePermiso("whaConsentimiento") Then Return SinPermiso("ver el padron de consentimiento")
                       Return Results.Ok(WhatsAppPos.CandidatosSinConsentimiento(
                           EmpresaDeLaSesion(), If(tipo, "CLIENTE"), 1000))
                   End Function)

        ' POST: registrar/actualizar el consentimiento de un destinatario para
        ' la empresa, con el usuario de la sesión como autor. Origen por
        ' defecto PANTALLA. Las validaciones vuelven como BadRequest.
        app.MapPost("/api/whatsapp/consentimiento",
                    Function(req As WhatsAppPos.WhatsAppConsentimientoDTO) As IResult
                        If Not Sesion.TienePermiso("whaConsentimiento") Then Return SinPermiso("editar el padron de consentimiento")
                        Try
                            WhatsAppPos.RegistrarConsentimiento(EmpresaDeLaSesion(),
                                req.DestinatarioTipo, req.DestinatarioId,
                                If(req.TelefonoCrudo, req.Telefono),
                                req.Estado,
                                If(String.IsNullOrWhiteSpace(req.Origen), "PANTALLA", req.Origen),
                                req.Texto, Sesion.UsuarioActualID)
                            Return Results.Ok()
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)


        ' ── Panel de conversaciones ─────────────────────────────────────────

        ' ─────────────────────────────────────────────────────────────────────
        ' Mis canales: los canales alcanzables por el usuario, para que el
        ' front rotule/filtre el panel por canal. Mismo permiso que el panel de
        ' conversaciones.
        ' ─────────────────────────────────────────────────────────────────────
        app.MapGet("/api/whatsapp/canales/mios",
                   Function() As IResult
                       If Not Sesion.TienePermiso("whaConversaciones") Then Return SinPermiso("ver las conversaciones de WhatsApp")
                       Return Results.Ok(CanalesVisibles())
                   End Function)

        ' ─────────────────────────────────────────────────────────────────────
        ' GET: conversaciones del panel. Opcionales: soloPendientes, dias
        ' (default 30) y canalId (0 o ausente = todos los canales). El listado
        ' se acota a los canales que el usuario alcanza.
        ' ─────────────────────────────────────────────────────────────────────
        app.MapGet("/api/whatsapp/conversaciones",
                   Function(soloPendientes As Boolean?, dias As Integer?,
                            canalId As Integer?) As IResult
                       If Not Sesion.TienePermiso("whaConversaciones") Then Return SinPermiso("ver las conversaciones de WhatsApp")
                       Dim empresaId = EmpresaDeLaSesion()
                       Dim d = If(dias.HasValue AndAlso dias.Value > 0, dias.Value, 30)
                       Return Results.Ok(WhatsAppPanelPos.Listar(
                           empresaId, soloPendientes.GetValueOrDefault(False), d, canalId.GetValueOrDefault(0),
                           CanalesVisibles().Select(Function(c) c.Id).ToList()))
                   End Function)

        ' GET: contador de conversaciones pendientes (para el badge del menú),
        ' acotado a los canales que el usuario alcanza. Sin permiso devuelve 0.
        app.MapGet("/api/whatsapp/conversaciones/pendientes",
                   Function() As IResult
                       If Not Sesion.TienePermiso("whaConversaciones") Then Return Results.Ok(0)
                       Dim empresaId = EmpresaDeLaSesion()
                       Return Results.Ok(WhatsAppPanelPos.ContarPendientes(
                           empresaId, CanalesVisibles().Select(Function(c) c.Id).ToList()))
                   End Function)

        ' GET: hilo de UNA conversación (hasta 200 mensajes).
        app.MapGet("/api/whatsapp/conversaciones/{telefono}",
                   Function(telefono As String) As IResult
                       If Not Sesion.TienePermiso("whaConversaciones") Then Return SinPermiso("ver las conversaciones de WhatsApp")
                       If TelefonoFueraDeAlcance(telefono) Then Return FueraDeAlcance()
                       Return Results.Ok(WhatsAppPanelPos.Detalle(
                           EmpresaDeLaSesion(), telefono, 200))
                   End Function)

        ' GET: imagen de un comprobante. Bytes crudos con Content-Type neutro
        ' (octet-stream). Solo se sirve si la conversación del comprobante está
        ' en un canal que el usuario alcanza.
        app.MapGet("/api/whatsapp/comprobantes/{id:long}/imagen",
                   Function(id As Long) As IResult
                       If Not Sesion.TienePermiso("whaConversaciones") Then Return SinPermiso("ver los comprobantes de WhatsApp")
                       If TelefonoFueraDeAlcance(WhatsAppPanelPos.TelefonoDeComprobante(
                                                 EmpresaDeLaSesion(), id)) Then Return FueraDeAlcance()
                       Dim imagen = WhatsAppPanelPos.Imagen(EmpresaDeLaSesion(), id)
                       If imagen Is Nothing OrElse imagen.Length = 0 Then Return Results.NotFound()
                       Return Results.Bytes(imagen, "application/octet-stream")
                   End Function)

        ' POST: responder una conversación.
        app.MapPost("/api/whatsapp/conversaciones/responder",
                    Function(req As ResponderConversacionRequestDTO) As IResult
                        If Not Sesion.TienePermiso("whaConversaciones") Then Return SinPermiso("contestar por WhatsApp")
                        If TelefonoFueraDeAlcance(req.Telefono) Then Return FueraDeAlcance()
                        Try
                            Return Results.Ok(WhatsAppPanelPos.Responder(
                                EmpresaDeLaSesion(), req.Telefono, req.Texto))
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        ' POST: marcar la conversación como atendida.
        app.MapPost("/api/whatsapp/conversaciones/atender",
                    Function(req As ResponderConversacionRequestDTO) As IResult
                        If Not Sesion.TienePermiso("whaConversaciones") Then Return SinPermiso("atender conversaciones de WhatsApp")
                        If TelefonoFueraDeAlcance(req.Telefono) Then Return FueraDeAlcance()
                        Try
                            Return Results.Ok(WhatsAppPanelPos.Atender(
                                EmpresaDeLaSesion(), req.Telefono))
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

        ' POST: asignar manualmente el cliente dueño de la conversación.
        app.MapPost("/api/whatsapp/conversaciones/asignar",
                    Function(req As AsignarClienteConversacionRequestDTO) As IResult
                        If Not Sesion.TienePermiso("whaConversaciones") Then Return SinPermiso("asignar clientes en WhatsApp")
                        If TelefonoFueraDeAlcance(req.Telefono) Then Return FueraDeAlcance()
                        Try
                            Return Results.Ok(WhatsAppPanelPos.AsignarCliente(
                                EmpresaDeLaSesion(), req.Telefono, req.ClienteId, Sesion.UsuarioActualID))
                        Catch ex As Exception
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                        End Try
                    End Function)

    End Sub

End Module
End Namespace
