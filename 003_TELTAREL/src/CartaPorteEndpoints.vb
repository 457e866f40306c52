' Registers the carta porte HTTP API on the WebApplication. The routes cover listing, detail, XML
' and PDF download, mail sending, and creation from remisiones or embarques. They also cover draft
' saving, stamping, discarding, SAT cancellation, substitution, XML import, catalogs and
' configuration. Every handler first calls PermisosApi.Denegado with a permission key and returns
' that result untouched when it is not Nothing, then delegates to CartaPortePos, CartaPorteOrigen
' or CorreoSalidaPos. Most handlers wrap the delegate call in Try and turn any exception into a
' 400 through Falla. User, company and branch ids come from Sesion, never from the request body.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

''' <summary>API de Carta Porte POS (Eje 1): listado, detalle y XML.</summary>
Public Module CartaPorteEndpoints

    ''' <summary>
    ''' Every caught exception becomes a 400 whose Mensaje is the exception's own message, so
    ''' business errors from CartaPortePos reach the client as text and never as a 500.
    ''' </summary>
    Private Function Falla(ex As Exception) As IResult
        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
    End Function

    ''' <summary>
    ''' Adds all routes in one pass; each lambda repeats the same guard, delegate, and Falla
    ''' pattern, so a new route should copy it to stay consistent.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' The Listado result is passed through DataTableJson.AJson before serialization; desde and
        ' hasta bind from the query string as DateTime values.
        app.MapGet("/api/logistica/carta-porte",
            Function(desde As DateTime, hasta As DateTime, texto As String, origen As String) As IResult
                ' Denegado returns Nothing when access is granted. The check runs outside Try, so
                ' an exception raised inside Denegado is not converted by Falla.
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    Return Results.Ok(DataTableJson.AJson(CartaPortePos.Listado(desde, hasta, texto, origen)))
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        ' The {id:long} constraint means a non-numeric id never matches this route, so routing
        ' answers it rather than this handler.
        app.MapGet("/api/logistica/carta-porte/{id:long}",
            Function(id As Long) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    Dim dto = CartaPortePos.Detalle(id)
                    ' A Nothing result from Detalle is the only not-found case; anything thrown by
                    ' Detalle still ends as a 400 through Falla.
                    If dto Is Nothing Then
                        Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "No existe la carta porte " & id & "."})
                    End If
                    Return Results.Ok(dto)
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapGet("/api/logistica/carta-porte/{id:long}/xml",
            Function(id As Long) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    Dim xml = CartaPortePos.Xml(id)
                    ' Both Nothing and an empty string count as having no XML, which the message
                    ' equates with not yet stamped.
                    If String.IsNullOrEmpty(xml) Then
                        Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "La carta porte " & id & " no tiene XML (no esta timbrada)."})
                    End If
                    ' The XML string is returned raw with an explicit UTF-8 XML content type
                    ' instead of being JSON-encoded.
                    Return Results.Text(xml, "application/xml; charset=utf-8")
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapGet("/api/logistica/carta-porte/{id:long}/pdf",
            Function(id As Long, accion As String) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    Dim pdf = CartaPortePos.Pdf(id)
                    ' A Nothing or zero-length byte array yields a 404 with the same not-stamped
                    ' message used by the XML route.
                    If pdf Is Nothing OrElse pdf.Length = 0 Then
                        Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "La carta porte " & id & " no tiene XML (no esta timbrada)."})
                    End If
                    ' The PDF is logged only after it is known to be non-empty and before it is
                    ' sent. The flag is True only when accion trimmed equals imprimir ignoring
                    ' case: " Imprimir " gives True, while Nothing becomes "" and gives False. If
                    ' RegistrarPdf throws, no file is returned and the caller gets a 400.
                    CartaPortePos.RegistrarPdf(id, String.Equals((If(accion, "")).Trim(), "imprimir", StringComparison.OrdinalIgnoreCase))
                    ' The download name embeds the id, so id 42 is served as carta-porte-42.pdf.
                    Return Results.File(pdf, "application/pdf", "carta-porte-" & id & ".pdf")
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/enviar-correo",
            Function(req As CartaPorteCorreoRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' The request fields are copied one by one into CorreoSalidaPos's own request
                    ' DTO; company and sender login come from Sesion, not from the body.
                    Dim res = CorreoSalidaPos.EnviarCartaPorte(req.Id,
                        New CorreoSalidaPos.EnviarCfdiCorreoRequestDTO With {
                            .Para = req.Para, .Cc = req.Cc, .Asunto = req.Asunto, .Mensaje = req.Mensaje},
                        Sesion.EmpresaActivaId, Sesion.LoginActual)
                    ' Mail failures are reported through res.Exito rather than an exception. False
                    ' maps to a 400 carrying res.Mensaje, and success returns the whole res
                    ' object.
                    If Not res.Exito Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = res.Mensaje})
                    Return Results.Ok(res)
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        ' Eje 2 (M2): proveedor de origen activo + remisiones disponibles + generar CP.
        app.MapGet("/api/logistica/carta-porte/origen",
            Function() As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                ' This endpoint has no Try, so an exception from Actual is not converted by Falla.
                ' externo is False for CartaPorteOrigenTeltarel and any type derived from it.
                Dim o = CartaPorteOrigen.Actual
                ' The anonymous object is serialized with the property names as written, nombre
                ' and externo.
                Return Results.Ok(New With {.nombre = o.Nombre, .externo = Not TypeOf o Is CartaPorteOrigenTeltarel})
            End Function)

        app.MapGet("/api/logistica/carta-porte/remisiones-disponibles",
            Function(filtro As String, dias As Integer?, soloPorEnviar As Boolean?) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' Defaults before delegating: a missing filtro becomes "", a missing dias
                    ' becomes 15, and a missing soloPorEnviar becomes False. For example, ?dias=30
                    ' passes 30 while no dias passes 15.
                    Return Results.Ok(DataTableJson.AJson(CartaPorteOrigen.Actual.RemisionesDisponibles(
                        If(filtro, ""), If(dias, 15), soloPorEnviar.GetValueOrDefault())))
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        ' M2b (evolución): embarques (del ERP colega) que puede usar de origen /
        ' convertir en carta porte. El modo por factura sigue por /remisiones-disponibles.
        app.MapGet("/api/logistica/carta-porte/embarques",
            Function(desde As DateTime, hasta As DateTime) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' Embarques is asked of whichever origin provider CartaPorteOrigen.Actual
                    ' returns, so the data source depends on that provider.
                    Return Results.Ok(DataTableJson.AJson(CartaPorteOrigen.Actual.Embarques(desde, hasta)))
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/desde-embarque",
            Function(req As CartaPorteEmbarqueRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' With no body, req?.Embarque passes Nothing on to DesdeEmbarque instead of
                    ' failing here.
                    Dim dto = CartaPortePos.DesdeEmbarque(req?.Embarque, Sesion.UsuarioActualID, Sesion.EmpresaActivaId)
                    Return Results.Ok(dto)
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        ' M5b+: generar carta porte a partir de un embarque de TELTAREL (Id = LogEmbarqueID).
        app.MapPost("/api/logistica/carta-porte/desde-embarque-teltarel",
            Function(req As CartaPorteIdRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' req.Id is a Long narrowed with CInt, and a missing body sends 0 for both Id
                    ' and TramoId. An Id outside the Integer range, such as 3000000000, makes CInt
                    ' throw OverflowException, which Falla returns as a 400.
                    Return Results.Ok(CartaPortePos.DesdeEmbarqueTeltarel(CInt(If(req Is Nothing, 0L, req.Id)),
                        Sesion.UsuarioActualID, Sesion.EmpresaActivaId, If(req Is Nothing, 0, req.TramoId)))
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/desde-remisiones",
            Function(req As CartaPorteDesdeRemisionesRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' The explicit check replaces a NullReferenceException with a readable message
                    ' when the body is absent.
                    If req Is Nothing Then Throw New InvalidOperationException("Faltan las remisiones.")
                    Dim dto = CartaPortePos.DesdeRemisiones(req.Remisiones, req.VehiculoId, req.ChoferId,
                                                            Sesion.UsuarioActualID, Sesion.EmpresaActivaId)
                    Return Results.Ok(dto)
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/nueva",
            Function(req As CartaPorteNuevaRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    Dim dto = CartaPortePos.NuevaEnBlanco(req, Sesion.UsuarioActualID, Sesion.EmpresaActivaId)
                    Return Results.Ok(dto)
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        ' Links remisiones to an existing carta porte identified by req.Id; only the user id comes
        ' from Sesion here, not the company.
        app.MapPost("/api/logistica/carta-porte/ligar-remisiones",
            Function(req As CartaPorteLigarRemisionesRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' Same explicit null check as desde-remisiones, so a missing body gives the
                    ' readable message.
                    If req Is Nothing Then Throw New InvalidOperationException("Faltan las remisiones.")
                    Dim dto = CartaPortePos.LigarRemisiones(req.Id, req.Remisiones, Sesion.UsuarioActualID)
                    Return Results.Ok(dto)
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/generar-embarque",
            Function(req As CartaPorteGenerarEmbarqueRequestDTO) As IResult
                ' This route is guarded by logEmbarqueAlta instead of logCartaPorte, because it
                ' creates an embarque.
                Dim f = PermisosApi.Denegado("logEmbarqueAlta")
                If f IsNot Nothing Then Return f
                Try
                    If req Is Nothing Then Throw New InvalidOperationException("Falta la carta porte.")
                    ' A SucursalId of zero or less falls back to the session's main branch: 0 uses
                    ' Sesion.SucursalPrincipalID, while 7 stays 7.
                    Dim suc = If(req.SucursalId > 0, req.SucursalId, Sesion.SucursalPrincipalID)
                    Dim embarqueId = CartaPortePos.GenerarEmbarque(req.Id, suc, Sesion.UsuarioActualID)
                    ' Only the new embarque id is returned, wrapped in IdResponseDTO.
                    Return Results.Ok(New IdResponseDTO With {.Id = embarqueId})
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/guardar",
            Function(req As CartaPorteDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' The incoming DTO is handed to GuardarBorrador whole, and the returned DTO is
                    ' sent back in its place.
                    Dim dto = CartaPortePos.GuardarBorrador(req, Sesion.UsuarioActualID)
                    Return Results.Ok(dto)
                Catch ex As Exception
                    ' This is the only handler that records a bitacora entry on failure, using
                    ' req.Id or 0 when there is no body. The entry is written before the 400 is
                    ' built, so an exception from RegistrarBitacora would escape this Catch.
                    Bitacora.RegistrarBitacora("GUARDAR_FALLO", "log_cartas_porte", If(req?.Id, 0L), ex.Message)
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/timbrar",
            Function(req As CartaPorteIdRequestDTO) As IResult
                ' Stamping, discarding, SAT cancellation, substitution and saving configuration
                ' all require logCartaPorteTimbrar, a different key from the read and draft
                ' routes.
                Dim f = PermisosApi.Denegado("logCartaPorteTimbrar")
                If f IsNot Nothing Then Return f
                Try
                    ' A missing body sends id 0 and EmisorId 0; how those zeros are handled is
                    ' left to CartaPortePos.Timbrar.
                    Dim dto = CartaPortePos.Timbrar(If(req?.Id, CLng(0)), Sesion.UsuarioActualID, Sesion.EmpresaActivaId,
                                                    If(req?.EmisorId, 0))
                    Return Results.Ok(dto)
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/descartar",
            Function(req As CartaPorteDescartarRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorteTimbrar")
                If f IsNot Nothing Then Return f
                Try
                    ' With no body, Motivo arrives as Nothing along with id 0, and Descartar
                    ' decides whether that is acceptable.
                    Dim dto = CartaPortePos.Descartar(If(req?.Id, CLng(0)), req?.Motivo, Sesion.UsuarioActualID)
                    Return Results.Ok(dto)
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        ' Cierre M3c: cancelacion ante el SAT.
        app.MapPost("/api/logistica/carta-porte/cancelar-sat",
            Function(req As CartaPorteCancelarSatRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorteTimbrar")
                If f IsNot Nothing Then Return f
                Try
                    ' Every optional field is null-propagated, so a missing body passes id 0 and
                    ' Nothing for motivo, substitution UUID and note.
                    Dim dto = CartaPortePos.CancelarSat(If(req?.Id, CLng(0)), req?.Motivo, req?.UuidSustitucion,
                                                        req?.Nota, Sesion.UsuarioActualID,
                                                        Sesion.EmpresaActivaId)
                    Return Results.Ok(dto)
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        ' M5c-2: sustituir carta porte (clona a un nuevo borrador).
        app.MapPost("/api/logistica/carta-porte/sustituir",
            Function(req As CartaPorteIdRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorteTimbrar")
                If f IsNot Nothing Then Return f
                Try
                    ' The returned DTO is whatever Sustituir produces for the substitution, passed
                    ' through unchanged.
                    Dim dto = CartaPortePos.Sustituir(If(req?.Id, CLng(0)), Sesion.UsuarioActualID)
                    Return Results.Ok(dto)
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        ' M5c-1: funciones inversas (importar XML existente).
        app.MapPost("/api/logistica/carta-porte/importar-xml",
            Function(req As List(Of ArchivoXmlDTO)) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' The list of XML files is passed as bound, possibly Nothing or empty, and
                    ' ImportarXml's result is returned unchanged.
                    Dim res = CartaPortePos.ImportarXml(req, Sesion.UsuarioActualID)
                    Return Results.Ok(res)
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        ' Eje 3: catalogos de busqueda (solo lectura) y ubicacion de catalogo
        ' (estaciones/coordenadas) para el tramo del día.
        app.MapGet("/api/logistica/carta-porte/catalogo/{nombre}",
            Function(nombre As String) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    Return Results.Ok(DataTableJson.AJson(CartaPortePos.Catalogo(nombre)))
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapGet("/api/logistica/carta-porte/ubicacion-de/{id:int}",
            Function(id As Integer, origenId As Integer?, salida As DateTime?) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' A missing origenId becomes 0 and a missing salida becomes DateTime.Now, the
                    ' server's local time at the moment of the request.
                    Return Results.Ok(CartaPortePos.UbicacionDeCatalogo(id, origenId.GetValueOrDefault(0),
                                                                        salida.GetValueOrDefault(DateTime.Now)))
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/ubicacion",
            Function(req As UbicacionCartaPorteDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' Only the id produced by GuardarUbicacion is returned, inside an anonymous
                    ' object with property Id.
                    Return Results.Ok(New With {.Id = CartaPortePos.GuardarUbicacion(req, Sesion.UsuarioActualID)})
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/mercancia",
            Function(req As MercanciaCatalogoCartaPorteDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' Same shape as the ubicacion route: the saved catalog entry's id is returned
                    ' as Id.
                    Return Results.Ok(New With {.Id = CartaPortePos.GuardarMercancia(req, Sesion.UsuarioActualID)})
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/receptor",
            Function(req As ReceptorCartaPorteDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' GuardarReceptor returns nothing used here, so success is a fixed "Guardado."
                    ' result.
                    CartaPortePos.GuardarReceptor(req, Sesion.UsuarioActualID)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/ruta",
            Function(req As CartaPorteRutaRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' req is dereferenced directly. If the body binds to Nothing, the
                    ' NullReferenceException is caught and returned as a 400 through Falla.
                    CartaPortePos.GuardarRuta(req.OrigenId, req.DestinoId, req.Km)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/remolque",
            Function(req As CartaPorteRemolqueRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' The arguments are passed in the order Placa, Subtipo, Id, which differs from
                    ' the order the request fields are usually listed in.
                    CartaPortePos.GuardarRemolque(req.Placa, req.Subtipo, req.Id)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapPost("/api/logistica/carta-porte/mercancia-articulo",
            Function(req As CartaPorteMercanciaArticuloRequestDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                Try
                    ' Links an article to a mercancia catalog entry; a body that binds to Nothing
                    ' fails here and ends as a 400.
                    CartaPortePos.AsignarMercancia(req.Articulo, req.MercanciaId, Sesion.UsuarioActualID)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

        app.MapGet("/api/logistica/carta-porte/configuracion",
            Function() As IResult
                Dim f = PermisosApi.Denegado("logCartaPorte")
                If f IsNot Nothing Then Return f
                ' This handler has no Try, so an exception from Configuracion is not converted by
                ' Falla. Reading needs only logCartaPorte, while saving needs
                ' logCartaPorteTimbrar.
                Return Results.Ok(CartaPortePos.Configuracion())
            End Function)

        app.MapPost("/api/logistica/carta-porte/configuracion",
            Function(req As ConfiguracionCartaPorteDTO) As IResult
                Dim f = PermisosApi.Denegado("logCartaPorteTimbrar")
                If f IsNot Nothing Then Return f
                Try
                    ' The whole DTO is handed to GuardarConfiguration as received, and success
                    ' returns the fixed "Guardado." result.
                    CartaPortePos.GuardarConfiguracion(req)
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Guardado."})
                Catch ex As Exception
                    Return Falla(ex)
                End Try
            End Function)

    End Sub

End Module

End Namespace
