' Registers the minimal-API routes under /api/sat for the active company's SAT CFDI download
' (request, verification, package download), the analysis, import and storage of packages in a
' per-company archive, queries over that archive, and management of the company's e.firma
' certificate and key. Every handler first asks PermisosApi.Denegado for a permission and returns
' its result unchanged when it is not Nothing, then delegates to DescargaSatPos, ArchivoCfdiPos,
' ImportarCfdiSatPos or EfirmaRegistradaPos. The company is never read from the client: each call
' derives it through EmpresaDeSesion. Signing material comes from the private Firma helper. Inside
' a handler, an exception becomes a 400 whose ErrorResponseDTO carries the exception message; the
' request-log notes after solicitar and verificar have their own Try, so a failure there is only
' logged.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' API REST que el cliente web usa para descargar del SAT los CFDI de la
''' empresa activa, guardarlos en su archivo y administrar la e.firma.
''' La firma llega en cada peticion o, si no viene, se usa la guardada de
''' la empresa.
'''
''' Tres pasos de la descarga:
'''  1) <c>/solicitar</c>: pide al SAT los CFDI de un rango de fechas.
'''  2) <c>/verificar</c>: consulta si el SAT ya preparo los paquetes.
'''  3) <c>/paquete</c>: baja un paquete y lo regresa en base64.
''' </summary>
Module DescargaSatEndpoints

    ''' <summary>Monta las rutas de la descarga SAT en /api/sat/...</summary>
    Public Sub Mapear(ByVal app As WebApplication)

        ' Cada endpoint exige su permiso (fisDescargaSat o fisEfirmaGuardar).

        app.MapPost("/api/sat/descarga/solicitar", Function(req As SolicitarDescargaSatRequestDTO)
                                                       ' Denegado returns a ready-made result when the user
                                                       ' lacks the permission and Nothing otherwise, so the
                                                       ' check must come before any SAT call or archive
                                                       ' access; the same pattern opens every handler
                                                       ' below.
                                                       Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                       Try
                                                           ' Firma(req) may throw when no certificate is
                                                           ' available; that exception lands in the outer Catch
                                                           ' and the client gets a 400 with its message. A
                                                           ' missing Tipo defaults to "CFDI".
                                                           Dim solicitud = DescargaSatPos.SolicitarDescarga(Firma(req),
                                                               req.Desde, req.Hasta, req.Emitidos,
                                                               If(req.Tipo, "CFDI"), req.EstadoComprobante)

                                                           ' Si el SAT acepto la solicitud, se anota su rango
                                                           ' de fechas en la bitacora (T{Id}.sol) para que ya
                                                           ' no se vuelva a pedir el mismo periodo y el panorama
                                                           ' sepa que esas fechas se revisaron.
                                                           If solicitud IsNot Nothing AndAlso solicitud.Aceptada Then
                                                               ' This inner Try keeps a failure while writing the
                                                               ' log from reaching the outer Catch, which would
                                                               ' otherwise replace the accepted solicitud, and with
                                                               ' it the IdSolicitud that the client needs for
                                                               ' /verificar, with a 400.
                                                               Try
                                                                   ' The Emitidos flag chooses the log category: True
                                                                   ' records the range as "EMITIDO" and False as
                                                                   ' "RECIBIDO", together with the SAT request id and
                                                                   ' the current user.
                                                                   ArchivoCfdiPos.RegistrarSolicitud(EmpresaDeSesion(), If(req.Emitidos, "EMITIDO", "RECIBIDO"),
                                                                                                     req.Desde, req.Hasta, solicitud.IdSolicitud,
                                                                                                     Sesion.UsuarioActualID)
                                                               Catch ex As Exception
                                                                   ' The failure is only logged; the response below
                                                                   ' still reports the SAT acceptance.
                                                                   Serilog.Log.Warning(ex, "No se pudo anotar el rango de la solicitud {Id}", solicitud.IdSolicitud)
                                                               End Try
                                                           End If

                                                           ' Ok is also returned when the SAT did not accept
                                                           ' the request, or when solicitud is Nothing, so the
                                                           ' client must inspect Aceptada itself.
                                                           Return Results.Ok(solicitud)
                                                       Catch ex As Exception
                                                           ' The raw exception message goes back to the client
                                                           ' as the error text; every Catch below does the
                                                           ' same.
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                       End Try
                                                   End Function)

        app.MapPost("/api/sat/descarga/verificar", Function(req As VerificarDescargaSatRequestDTO)
                                                       Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                       Try
                                                           ' The id comes straight from the client and is
                                                           ' passed as is; the status object is returned even
                                                           ' when none of the closing cases below apply.
                                                           Dim estatus = DescargaSatPos.VerificarSolicitud(Firma(req), req.IdSolicitud)

                                                           ' Si el SAT cerro la solicitud (5004 "sin informacion"
                                                           ' o estado final 4/5/6), ya no llegaran mas paquetes.
                                                           ' Se anota el cierre en la bitacora de la empresa.
                                                           Try
                                                               ' Without a status nothing is recorded, and
                                                               ' Ok(estatus) then answers with a null value.
                                                               If estatus IsNot Nothing Then
                                                                   ' The request-status code is checked before the
                                                                   ' request state, so a "5004" answer is closed with
                                                                   ' no message even if its state is also one of 4, 5
                                                                   ' or 6.
                                                                   If estatus.CodigoEstadoSolicitud = "5004" Then
                                                                       ' Closing with 0 receipts and no message marks the
                                                                       ' request as finished with nothing to download.
                                                                       ArchivoCfdiPos.TerminarSolicitud(EmpresaDeSesion(), req.IdSolicitud, 0, Nothing)
                                                                   ElseIf estatus.EstadoSolicitud = "4" OrElse estatus.EstadoSolicitud = "5" OrElse estatus.EstadoSolicitud = "6" Then
                                                                       ' Worked case: a state of "5" with Mensaje "x"
                                                                       ' stores the text "El SAT cerro la solicitud (estado
                                                                       ' 5): x". The comparison is on the string value
                                                                       ' exactly as the SAT result holds it.
                                                                       ArchivoCfdiPos.TerminarSolicitud(EmpresaDeSesion(), req.IdSolicitud, 0, "El SAT cerro la solicitud (estado " & estatus.EstadoSolicitud & "): " & estatus.Mensaje)
                                                                   End If
                                                               End If
                                                           Catch ex As Exception
                                                               ' As in /solicitar, a failure while writing the log
                                                               ' is logged and does not change the response.
                                                               Serilog.Log.Warning(ex, "No se pudo anotar el cierre de la solicitud {Id}", req.IdSolicitud)
                                                           End Try

                                                           Return Results.Ok(estatus)
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                       End Try
                                                   End Function)

        app.MapPost("/api/sat/descarga/paquete", Function(req As PaqueteDescargaSatRequestDTO)
                                                     Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                     Try
                                                         ' A Nothing package makes the property reads below
                                                         ' throw; the Catch then turns that into a 400.
                                                         Dim paquete = DescargaSatPos.DescargarPaquete(Firma(req), req.IdPaquete)
                                                         ' The package bytes travel as a base64 string; a
                                                         ' package without content is sent as an empty string
                                                         ' rather than null, so the client can always decode
                                                         ' the field.
                                                         Return Results.Ok(New PaqueteDescargaSatResponseDTO With {
                                                             .IdPaquete = paquete.IdPaquete,
                                                             .CodEstatus = paquete.CodEstatus,
                                                             .Mensaje = paquete.Mensaje,
                                                             .ContenidoBase64 = If(paquete.Contenido Is Nothing, "", Convert.ToBase64String(paquete.Contenido))})
                                                     Catch ex As Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                     End Try
                                                 End Function)

        app.MapPost("/api/sat/descarga/analizar", Function(req As AnalizarCfdiSatRequestDTO)
                                                      Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                      Try
                                                          ' A null list counts as no packages. Each entry is
                                                          ' decoded from base64 before analysis, and one
                                                          ' malformed entry throws FormatException, which
                                                          ' fails the whole call with a 400. The result is
                                                          ' computed against the session company and the RFC
                                                          ' the client sends.
                                                          Return Results.Ok(ImportarCfdiSatPos.AnalizarPaquetes(
                                                              (If(req.PaquetesBase64, New List(Of String)).Select(Function(b) Convert.FromBase64String(b)).ToList),
                                                              req.RfcPropio, EmpresaDeSesion()))
                                                      Catch ex As Exception
                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                      End Try
                                                  End Function)

        ' This handler takes ImportarCfdiSatPos's own request type, so the list of receipts to
        ' import is defined there rather than in this module.
        app.MapPost("/api/sat/descarga/importar", Function(req As ImportarCfdiSatPos.ImportarCfdiRequestDTO)
                                                      Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                      Try
                                                          ' La empresa destino siempre es la activa del
                                                          ' usuario; no se confia en lo que mande el cliente.
                                                          req.EmpresaId = EmpresaDeSesion()
                                                          ' Importar sees only the session company, whatever
                                                          ' EmpresaId the client put in the body.
                                                          Return Results.Ok(ImportarCfdiSatPos.Importar(req))
                                                      Catch ex As Exception
                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                      End Try
                                                  End Function)

        ' El archivo persistente POR EMPRESA. GUARDAR recibe paquetes en lote y,
        ' si viene el id de la solicitud que los pidio, cierra esa solicitud en
        ' la bitacora. LISTAR sirve las consultas del archivo guardado.
        app.MapPost("/api/sat/archivo/guardar", Function(req As GuardarArchivoCfdiRequestDTO)
                                                    ' Storing packages uses the same download permission
                                                    ' as the SAT calls, not the e.firma one.
                                                    Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                    Try
                                                        ' Packages are decoded as in /analizar and stored
                                                        ' under the session company; the returned summary
                                                        ' carries the receipt count that the log uses next.
                                                        Dim resumen = ArchivoCfdiPos.GuardarPaquetes(
                                                            (If(req.PaquetesBase64, New List(Of String)).Select(Function(b) Convert.FromBase64String(b)).ToList),
                                                            req.RfcPropio, EmpresaDeSesion())

                                                        ' Con el id de la solicitud, la bitacora anota el cierre.
                                                        If Not String.IsNullOrWhiteSpace(req.IdSolicitud) Then
                                                            ' The request is closed with the number of receipts
                                                            ' just saved. This call sits in the outer Try, so if
                                                            ' it throws the client gets a 400 even though
                                                            ' GuardarPaquetes has already run.
                                                            ArchivoCfdiPos.TerminarSolicitud(EmpresaDeSesion(), req.IdSolicitud, resumen.Comprobantes, Nothing)
                                                        End If

                                                        ' The summary returned is the one from
                                                        ' GuardarPaquetes; closing the request adds nothing
                                                        ' to it.
                                                        Return Results.Ok(resumen)
                                                    Catch ex As Exception
                                                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                    End Try
                                                End Function)

        ' Every parameter is bound from the query string. Dates and tope are nullable and the
        ' strings arrive as Nothing when absent, so any filter may be left out.
        app.MapGet("/api/sat/archivo",
                   Function(desde As Date?, hasta As Date?, tipo As String, filtro As String, tope As Integer?,
                            tipoComprobante As String, formaPago As String, metodoPago As String, estatus As String, enSistema As String)
                       Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                       Try
                           ' Without tope the list is capped at 500 rows; for example ?tope=50
                           ' passes 50, and no tope passes 500. Every other filter is copied as
                           ' received.
                           Return Results.Ok(ArchivoCfdiPos.Listar(EmpresaDeSesion(),
                                   New ArchivoCfdiPos.FiltroArchivoDTO With {
                                       .Desde = desde, .Hasta = hasta, .Tipo = tipo, .Filtro = filtro,
                                       .TipoComprobante = tipoComprobante, .FormaPago = formaPago,
                                       .MetodoPago = metodoPago, .Estatus = estatus, .EnSistema = enSistema,
                                       .Tope = If(tope.HasValue, tope.Value, 500)}))
                       Catch ex As Exception
                           Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        app.MapGet("/api/sat/archivo/conceptos", Function(uuid As String)
                                                     Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                     Try
                                                         ' The UUID is not checked here; what happens with an
                                                         ' empty or unknown value is decided by Conceptos.
                                                         Return Results.Ok(ArchivoCfdiPos.Conceptos(EmpresaDeSesion(), uuid))
                                                     Catch ex As Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                     End Try
                                                 End Function)

        app.MapGet("/api/sat/archivo/xml", Function(uuid As String)
                                               Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                               Try
                                                   Dim xml = ArchivoCfdiPos.ObtenerXml(EmpresaDeSesion(), uuid)
                                                   ' In Visual Basic, comparing a Nothing string with
                                                   ' "" gives True, so both a Nothing and an empty
                                                   ' result from ObtenerXml give 404 instead of an
                                                   ' empty document.
                                                   If xml = "" Then Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "No esta guardado ese UUID."})
                                                   ' The XML is sent as text with an application/xml
                                                   ' content type, not wrapped in JSON.
                                                   Return Results.Text(xml, "application/xml")
                                               Catch ex As Exception
                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                               End Try
                                           End Function)

        ' La e.firma del contribuyente.
        ' * LEER: lee el .cer (base64 desde el cliente) y devuelve sus datos
        '   sin guardar nada.
        ' * REGISTRAR: lee el .cer y lo registra para la empresa activa.
        app.MapPost("/api/sat/efirma/leer", Function(req As RegistrarEfirmaRequestDTO)
                                                Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                Try
                                                    ' A missing CerBase64 is replaced before decoding
                                                    ' because Convert.FromBase64String throws on
                                                    ' Nothing. Leer only reads the certificate; the
                                                    ' company is not involved.
                                                    Return Results.Ok(EfirmaRegistradaPos.Leer(Convert.FromBase64String(If(req.CerBase64, ""))))
                                                Catch ex As Exception
                                                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                End Try
                                            End Function)

        app.MapPost("/api/sat/efirma/registrar", Function(req As RegistrarEfirmaRequestDTO)
                                                     Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                     Try
                                                         ' The certificate arrives as bytes, but the key is
                                                         ' identified only by the RutaKey string, which is
                                                         ' passed through unchanged together with the session
                                                         ' company.
                                                         Return Results.Ok(EfirmaRegistradaPos.Registrar(EmpresaDeSesion(),
                                                             Convert.FromBase64String(If(req.CerBase64, "")), req.RutaKey))
                                                     Catch ex As Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                     End Try
                                                 End Function)

        ' Solo LEE la e.firma ya registrada para la empresa activa.
        ' GET -> seccion "e.firma actual". Si no hay, responde vacio: la
        ' seccion simplemente no se muestra.
        app.MapGet("/api/sat/efirma", Function()
                                          Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                          Try
                                              Dim actual = EfirmaRegistradaPos.Obtener(EmpresaDeSesion())
                                              ' Casting Nothing to Object fixes the type argument
                                              ' of Ok, so this return and the one below share a
                                              ' result type. The client receives a 200 rather than
                                              ' a 404 when no e.firma is registered.
                                              If actual Is Nothing Then Return Results.Ok(CType(Nothing, Object))
                                              Return Results.Ok(actual)
                                          Catch ex As Exception
                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                          End Try
                                      End Function)

        app.MapPost("/api/sat/efirma/guardar-llave", Function(req As GuardarLlaveEfirmaRequestDTO)
                                                         ' Storing the private key and password needs its own
                                                         ' permission, fisEfirmaGuardar, not the download
                                                         ' permission, and the current user id is passed
                                                         ' along with them.
                                                         Dim denegado = PermisosApi.Denegado("fisEfirmaGuardar") : If denegado IsNot Nothing Then Return denegado
                                                         Try
                                                             Return Results.Ok(EfirmaRegistradaPos.GuardarLlave(EmpresaDeSesion(),
                                                                 Convert.FromBase64String(If(req.KeyBase64, "")), req.Contrasena, Sesion.UsuarioActualID))
                                                         Catch ex As Exception
                                                             Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                         End Try
                                                     End Function)

        ' Olvida la llave guardada de la empresa.
        app.MapPost("/api/sat/efirma/olvidar-llave", Function(req As OlvidarEfirmaRequestDTO)
                                                         Dim denegado = PermisosApi.Denegado("fisEfirmaGuardar") : If denegado IsNot Nothing Then Return denegado
                                                         Try
                                                             ' Only the count of removed items is returned, in a
                                                             ' Quitadas property of an anonymous object. Removing
                                                             ' the key needs fisEfirmaGuardar, like storing it.
                                                             Return Results.Ok(New With {.Quitadas = EfirmaRegistradaPos.OlvidarLlave(EmpresaDeSesion())})
                                                         Catch ex As Exception
                                                             Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                         End Try
                                                     End Function)

        ' Olvida la e.firma registrada de la empresa.
        app.MapPost("/api/sat/efirma/olvidar", Function(req As OlvidarEfirmaRequestDTO)
                                                   Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                   Try
                                                       ' Unlike /olvidar-llave, removing the whole
                                                       ' registered e.firma needs only fisDescargaSat. The
                                                       ' response has the same Quitadas shape.
                                                       Return Results.Ok(New With {.Quitadas = EfirmaRegistradaPos.Olvidar(EmpresaDeSesion())})
                                                   Catch ex As Exception
                                                       Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                   End Try
                                               End Function)

        ' Comprueba que la .key y la contrasena correspondan al certificado,
        ' sin guardar nada. Si no se manda el .cer, usa el registrado de la
        ' empresa.
        ' POST -> "Comprobar mi e.firma" (devuelve true/false).
        app.MapPost("/api/sat/efirma/comprobar", Function(req As ComprobarEfirmaRequestDTO)
                                                     Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                     Try
                                                         ' An empty or missing CerBase64 selects the
                                                         ' certificate registered for the session company;
                                                         ' otherwise the request's certificate is decoded and
                                                         ' used.
                                                         Dim cer = If(String.IsNullOrEmpty(req.CerBase64), EfirmaRegistradaPos.ObtenerCer(EmpresaDeSesion()),
                                                                      Convert.FromBase64String(req.CerBase64))
                                                         ' A Nothing certificate means neither source gave
                                                         ' one, and the request is refused with a fixed
                                                         ' message before LlaveCorresponde is reached.
                                                         If cer Is Nothing Then
                                                             Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay e.firma registrada para esta empresa y no se mando un certificado."})
                                                         End If
                                                         ' A missing key becomes "" before decoding, as in
                                                         ' /efirma/leer. The boolean answer is wrapped in a
                                                         ' DTO under Corresponde.
                                                         Return Results.Ok(New ComprobarEfirmaRespuestaDTO With {
                                                             .Corresponde = EfirmaRegistradaPos.LlaveCorresponde(cer, Convert.FromBase64String(If(req.KeyBase64, "")), req.Contrasena)})
                                                     Catch ex As Exception
                                                         Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                     End Try
                                                 End Function)

        ' Panorama del archivo guardado por periodo.
        app.MapGet("/api/sat/archivo/panorama", Function(desde As Date?, hasta As Date?)
                                                    Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                    Try
                                                        ' Both bounds are optional and are passed as
                                                        ' received, including Nothing.
                                                        Return Results.Ok(ArchivoCfdiPos.Panorama(EmpresaDeSesion(), desde, hasta))
                                                    Catch ex As Exception
                                                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                    End Try
                                                End Function)

        app.MapGet("/api/sat/archivo/pdf", Function(uuid As String)
                                               Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                               Try
                                                   ' Pdf gets the UUID unchecked and must return the
                                                   ' document bytes.
                                                   Dim pdf = ArchivoCfdiPos.Pdf(EmpresaDeSesion(), uuid)
                                                   ' Both Nothing and a zero-length array count as not
                                                   ' stored and give 404.
                                                   If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "No esta guardado ese UUID."})
                                                   ' The bytes are sent as a file response with an
                                                   ' application/pdf content type.
                                                   Return Results.File(pdf, "application/pdf")
                                               Catch ex As Exception
                                                   Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                               End Try
                                           End Function)

        ' Opciones del archivo guardado (catalogos para filtros y graficas).
        app.MapGet("/api/sat/archivo/opciones", Function()
                                                    Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                    Try
                                                        ' Opciones takes no company argument, so these
                                                        ' catalogs are not limited to the session company in
                                                        ' this call.
                                                        Return Results.Ok(ArchivoCfdiPos.Opciones())
                                                    Catch ex As Exception
                                                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                    End Try
                                                End Function)

        ' Rangos de fechas ya pedidos al SAT, para no volver a pedir un
        ' periodo que ya se pidio.
        app.MapGet("/api/sat/archivo/rangos", Function(tipo As String)
                                                  Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                  Try
                                                      ' The tipo string is passed through unchecked;
                                                      ' Rangos decides what an absent or unknown value
                                                      ' means.
                                                      Return Results.Ok(ArchivoCfdiPos.Rangos(EmpresaDeSesion(), tipo))
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

        ' Huecos de fechas sin revisar entre desde y hasta. Los usa el panorama.
        app.MapGet("/api/sat/archivo/huecos", Function(tipo As String, desde As Date, hasta As Date)
                                                  ' Here desde and hasta are non-nullable Date
                                                  ' parameters, so ASP.NET Core rejects a request that
                                                  ' lacks one or cannot parse it before the handler
                                                  ' runs, and this permission check does not run.
                                                  Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                  Try
                                                      ' The gaps are computed for the session company and
                                                      ' the given type across the requested span.
                                                      Return Results.Ok(ArchivoCfdiPos.Huecos(EmpresaDeSesion(), tipo, desde, hasta))
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

        ' Estatus vigente en el SAT de cada UUID (refresco de la columna
        ' ESTATUS del archivo guardado). Consulta por UUID.
        app.MapPost("/api/sat/archivo/estatus", Function(req As ConsultarEstatusArchivoRequestDTO)
                                                    Dim denegado = PermisosApi.Denegado("fisDescargaSat") : If denegado IsNot Nothing Then Return denegado
                                                    Try
                                                        ' The null-conditional read covers both an absent
                                                        ' body and an absent Uuids list; either becomes an
                                                        ' empty list instead of throwing.
                                                        Return Results.Ok(ArchivoCfdiPos.ConsultarEstatus(EmpresaDeSesion(), If(req?.Uuids, New List(Of String))))
                                                    Catch ex As Exception
                                                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                    End Try
                                                End Function)

    End Sub

    ''' <summary>
    ''' Gives the company id that every endpoint uses for reading, writing and signing; no handler
    ''' accepts a company id from the client.
    ''' </summary>
    Private Function EmpresaDeSesion() As Integer
        ' Values below 1 are raised to 1: an EmpresaActivaId of 0 gives 1 and one of 3 stays 3.
        Return Math.Max(1, Sesion.EmpresaActivaId)
    End Function

    ' Firma que arma el servidor a partir de lo que mando el navegador, para
    ' firmar al SAT en esta llamada.
    Private Function Firma(req As FirmaSatRequestDTO) As DescargaSatPos.FirmaDTO
        ' Si el navegador no mando el .key ni la contraseña, usa la firma
        ' guardada de la empresa.
        If String.IsNullOrEmpty(req.KeyBase64) AndAlso String.IsNullOrEmpty(req.Contrasena) Then
            ' The saved signature is used only when the request has neither a key nor a password.
            ' If only one of them is sent, the signature is built from the request.
            Dim saved = EfirmaRegistradaPos.ObtenerFirmaGuardada(EmpresaDeSesion())
            ' When nothing is saved, the code falls through and builds the signature from the
            ' request, with an empty key and a Nothing password.
            If saved IsNot Nothing Then Return saved
        End If
        ' El .cer viene en la peticion o, si no, es el registrado de la
        ' empresa. Sin ninguno no hay manera de firmar contra el SAT.
        Dim cer = If(String.IsNullOrEmpty(req.CerBase64), EfirmaRegistradaPos.ObtenerCer(EmpresaDeSesion()),
                     Convert.FromBase64String(req.CerBase64))
        ' Neither the request nor the company has a certificate; the exception message reaches the
        ' client through each endpoint's Catch as a 400.
        If cer Is Nothing Then
            Throw New InvalidOperationException("No hay e.firma registrada para esta empresa y la peticion no trajo el certificado.")
        End If
        ' The certificate may come from the registry while the key and password come from the
        ' request. A missing key becomes "" before decoding, and the password is copied as
        ' received, Nothing included.
        Return New DescargaSatPos.FirmaDTO() With {
            .Cer = cer,
            .Key = Convert.FromBase64String(If(req.KeyBase64, "")),
            .Contrasena = req.Contrasena
        }
    End Function

End Module
End Namespace
