' Registers the HTTP endpoints for printed formats: the shared report style, the template listing
' and detail (factory plus company copy), saving or reverting the company copy, the field
' vocabulary and sample documents for each family, the preview PDF, and fetching or printing a
' document's stored PDF. Every handler checks access first and returns the denial result before
' doing any work. The format routes require "sisFormatosImpresos", the document routes accept any
' of the document consultation permissions, and reading the style only needs a logged-in user. The
' company and user come from Sesion on each request, so all listing, saving and reverting is
' scoped to the active company. Exceptions in the write, render and print handlers are turned into
' a 400 carrying the exception message.
Imports TELTAREL
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing
Imports System.Text.Json

Namespace TELTAREL
''' <summary>
''' Endpoints de los formatos de Impresion (sis_plantillas_formato): el estilo general de los
''' reportes, el listado de plantillas, el detalle fabrica+copia de la empresa, el
''' guardado de la copia de la empresa, el PDF de vista previa y el PDF guardado de un
''' documento.
''' </summary>
Public Module FormatosEndpoints

    ''' <summary>Mapea los endpoints de formatos impresos sobre el WebApplication.</summary>
    Public Sub Mapear(app As WebApplication)

        ' El estilo general de los reportes.
        app.MapGet("/api/formatos/estilo-reportes", Function() As IResult
                                                        ' A user ID of zero means there is no session, so
                                                        ' reading the style only requires being logged in,
                                                        ' not holding a specific permission.
                                                        If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                                                        Return Results.Ok(EstiloImpresionPos.Obtener())
                                                    End Function)

        ' Guarda el estilo general de los reportes.
        app.MapPost("/api/formatos/estilo-reportes", Function(req As EstiloImpresionDTO) As IResult
                                                         ' PermisosApi.Denegado returns Nothing when access
                                                         ' is granted, and otherwise a ready IResult that is
                                                         ' returned as-is; every format handler below repeats
                                                         ' this pattern.
                                                         Dim denegado = PermisosApi.Denegado({"sisFormatosImpresos"})
                                                         If denegado IsNot Nothing Then Return denegado
                                                         Try
                                                             EstiloImpresionPos.Guardar(req, Sesion.UsuarioActualID)
                                                             ' The style is read back after saving, so the
                                                             ' response shows what was actually stored rather
                                                             ' than echoing the request.
                                                             Return Results.Ok(EstiloImpresionPos.Obtener())
                                                         Catch ex As Exception
                                                             ' Any exception, including a validation error thrown
                                                             ' by Guardar, reaches the client as a 400 with its
                                                             ' message.
                                                             Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                         End Try
                                                     End Function)

        ' Listado de TODAS las plantillas de la empresa activa (las de fabrica adoptadas + las
        ' propias), con sus origenes para el panel.
        app.MapGet("/api/formatos", Function() As IResult
                                        Dim denegado = PermisosApi.Denegado({"sisFormatosImpresos"})
                                        If denegado IsNot Nothing Then Return denegado
                                        Return Results.Ok(FormatoImpresoPos.Listar(Sesion.EmpresaActivaId))
                                    End Function)

        ' Los campos disponibles para la familia indicada (el vocabulario) - cada familia puede
        ' presentar una diferente.
        app.MapGet("/api/formatos/campos", Function(ctx As HttpContext) As IResult
                                               ' ASP.NET routing prefers literal segments over
                                               ' parameters, so "campos" reaches this handler
                                               ' rather than the "{codigo}" detail route below.
                                               Dim denegado = PermisosApi.Denegado({"sisFormatosImpresos"})
                                               If denegado IsNot Nothing Then Return denegado
                                               ' Reading through the query indexer yields an empty
                                               ' string, not Nothing, when "familia" is absent, so
                                               ' the checks below always receive a string.
                                               Dim familia As String = ctx.Request.Query("familia").ToString()
                                               ' La nomina del CFDI, los recibos y los CFDI tienen
                                               ' cada uno su propio vocabulario.
                                               If String.Equals(familia, "NOMINA_CFDI",
                                                                StringComparison.OrdinalIgnoreCase) Then
                                                   ' Payroll is tested before the general receipt and
                                                   ' CFDI predicates, so it always gets its own
                                                   ' vocabulary whatever those predicates would say
                                                   ' about "NOMINA_CFDI".
                                                   Return Results.Ok(OrigenDatosCfdiPos.VocabularioNomina())
                                               End If
                                               ' The order is receipt families, then CFDI families,
                                               ' then the generic document vocabulary; the first
                                               ' match wins.
                                               If FormatoImpresoPos.EsFamiliaRecibo(familia) Then
                                                   Return Results.Ok(OrigenDatosRecibosPos.Vocabulario(familia))
                                               End If
                                               If FormatoImpresoPos.EsFamiliaCfdi(familia) Then
                                                   Return Results.Ok(OrigenDatosCfdiPos.Vocabulario())
                                               End If
                                               ' Fallback for every other family, including an
                                               ' empty one.
                                               Return Results.Ok(OrigenDatosDocumentoPos.Vocabulario())
                                           End Function)

        ' Documentos "de muestra" para la vista previa, segun la familia (hasta 60).
        app.MapGet("/api/formatos/documentos-muestra", Function(familia As String, q As String) As IResult
                                                           Dim denegado = PermisosApi.Denegado({"sisFormatosImpresos"})
                                                           If denegado IsNot Nothing Then Return denegado
                                                           ' Unlike the vocabulary route, here "NOMINA_CFDI" is
                                                           ' grouped with receipts and takes its samples from
                                                           ' MuestrasDeRecibo; the family is passed unchanged,
                                                           ' while the branches below upper-case it.
                                                           If FormatoImpresoPos.EsFamiliaRecibo(familia) OrElse
                                                              String.Equals(familia, "NOMINA_CFDI", StringComparison.OrdinalIgnoreCase) Then
                                                               Return Results.Ok(FormatoImpresoPos.MuestrasDeRecibo(familia, q, 60))
                                                           End If
                                                           If FormatoImpresoPos.EsFamiliaCfdi(familia) Then
                                                               ' The last argument caps the result at 60 samples,
                                                               ' the same limit used in all three branches.
                                                               Return Results.Ok(FormatoImpresoPos.CfdisDeMuestra(familia.ToUpperInvariant(), q, 60))
                                                           End If
                                                           ' If(familia, "") covers a missing query parameter,
                                                           ' which binds as Nothing, before ToUpperInvariant is
                                                           ' called.
                                                           Return Results.Ok(FormatoImpresoPos.DocumentosDeMuestra(If(familia, "").ToUpperInvariant(), q, 60))
                                                       End Function)

        ' El detalle de UNA plantilla para el panel: fabrica + copia de la empresa, cual se
        ' muestra, quien y cuando guardo la copia de la empresa, si hay fabrica mas nueva.
        app.MapGet("/api/formatos/{codigo}", Function(codigo As String) As IResult
                                                 Dim denegado = PermisosApi.Denegado({"sisFormatosImpresos"})
                                                 If denegado IsNot Nothing Then Return denegado
                                                 ' ObtenerEfectiva returns the template that prints
                                                 ' for this company, and its EmpresaId tells whether
                                                 ' it is the company copy or the factory one.
                                                 Dim formato = FormatoImpresoPos.ObtenerEfectiva(codigo, Sesion.EmpresaActivaId)
                                                 ' An unknown code returns 404 with a message naming
                                                 ' the code.
                                                 If formato Is Nothing Then Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = $"No existe el formato {codigo}."})
                                                 ' The listing is reused to get the metadata
                                                 ' ObtenerEfectiva lacks (factory presence, factory
                                                 ' version, who saved and when), matched
                                                 ' case-insensitively on the resolved code rather
                                                 ' than the route text.
                                                 Dim lista = FormatoImpresoPos.Listar(Sesion.EmpresaActivaId).
                                                                FirstOrDefault(Function(x) String.Equals(x.Codigo, formato.Codigo, StringComparison.OrdinalIgnoreCase))
                                                 ' With no matching listing entry, the fields fall
                                                 ' back to False, 0 and empty strings; Origen is
                                                 ' "EMPRESA" when EmpresaId has a value (for example
                                                 ' 5) and "FABRICA" when it is Nothing.
                                                 Return Results.Ok(New FormatoDetalleDTO With {
                                                    .Codigo = formato.Codigo, .Familia = formato.Familia,
                                                    .FamiliaNombre = FormatoImpresoPos.NombreFamilia(formato.Familia),
                                                    .Nombre = formato.Nombre,
                                                    .Origen = If(formato.EmpresaId.HasValue, "EMPRESA", "FABRICA"),
                                                    .Definicion = formato.Definicion,
                                                    .TieneFabrica = lista IsNot Nothing AndAlso lista.TieneFabrica,
                                                    .VersionFabrica = If(lista Is Nothing, 0, lista.VersionFabrica),
                                                    .FabricaMasNueva = lista IsNot Nothing AndAlso lista.FabricaMasNueva,
                                                    .GuardadoPor = If(lista?.GuardadoPor, ""),
                                                    .GuardadoEl = If(lista?.GuardadoEl, "")})
                                             End Function)

        ' Guarda una copia de la empresa del formato: el cuerpo es la plantilla completa
        ' (teltarel-formato). Queda como la que se imprime; la fabrica queda intacta.
        app.MapPost("/api/formatos/{codigo}", Function(codigo As String, cuerpo As JsonElement) As IResult
                                                  Dim denegado = PermisosApi.Denegado({"sisFormatosImpresos"})
                                                  If denegado IsNot Nothing Then Return denegado
                                                  Try
                                                      ' Arrays, strings or an empty body are rejected
                                                      ' before anything is saved; the thrown message
                                                      ' reaches the client through the Catch as a 400.
                                                      If cuerpo.ValueKind <> JsonValueKind.Object Then Throw New ArgumentException("El cuerpo debe ser la plantilla (un objeto JSON ""teltarel-formato"").")
                                                      ' The template is stored as the raw JSON text of the
                                                      ' body, for the active company and current user; the
                                                      ' returned ID goes both into the audit entry and
                                                      ' into the response.
                                                      Dim id = FormatoImpresoPos.GuardarCopiaEmpresa(codigo, cuerpo.GetRawText(), Sesion.EmpresaActivaId, Sesion.UsuarioActualID)
                                                      ' The audit entry is written only after a successful
                                                      ' save, because a failed save jumps straight to the
                                                      ' Catch.
                                                      Bitacora.RegistrarBitacora("FORMATO_IMPRESO", "sis_plantillas_formato", id, $"Se guardo la copia de la empresa del formato {codigo}")
                                                      Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = id})
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

        ' Vuelve una copia de la empresa a la plantilla de fabrica (borra esa copia).
        app.MapPost("/api/formatos/{codigo}/fabrica", Function(codigo As String) As IResult
                                                          Dim denegado = PermisosApi.Denegado({"sisFormatosImpresos"})
                                                          If denegado IsNot Nothing Then Return denegado
                                                          Try
                                                              ' VolverAFabrica receives the resolved "formatos"
                                                              ' script folder and returns how many rows it
                                                              ' removed.
                                                              Dim borradas = FormatoImpresoPos.VolverAFabrica(codigo, Sesion.EmpresaActivaId,
                                                                                                              SistemaBootstrap.ResolverCarpetaScript("formatos"))
                                                              ' The record ID is Nothing because the company copy
                                                              ' no longer exists; the removed-row count goes into
                                                              ' the message instead, for example "(1 fila(s)
                                                              ' quitadas)".
                                                              Bitacora.RegistrarBitacora("FORMATO_IMPRESO", "sis_plantillas_formato", Nothing, $"Se devolvio el formato {codigo} al de fabrica ({borradas} fila(s) quitadas)")
                                                              ' An anonymous object is serialized, so the client
                                                              ' receives a single Borradas count.
                                                              Return Results.Ok(New With {.Borradas = borradas})
                                                          Catch ex As Exception
                                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                          End Try
                                                      End Function)

        ' La vista previa: la plantilla a medio hacer (el cuerpo) renderizada con el documento
        ' de muestra, en PDF.
        app.MapPost("/api/formatos/vista-previa", Function(req As VistaPreviaFormatoRequestDTO) As IResult
                                                      ' The literal "vista-previa" segment takes priority
                                                      ' over the "{codigo}" POST route, so a preview is
                                                      ' never saved as a format with that code.
                                                      Dim denegado = PermisosApi.Denegado({"sisFormatosImpresos"})
                                                      If denegado IsNot Nothing Then Return denegado
                                                      Try
                                                          ' OrElse short-circuits, so a null request never
                                                          ' reaches Plantilla; a template missing from the
                                                          ' body leaves the JsonElement as Undefined, which
                                                          ' fails the Object check.
                                                          If req Is Nothing OrElse req.Plantilla.ValueKind <> JsonValueKind.Object Then Throw New ArgumentException("Falta la plantilla.")
                                                          ' The unsaved template is rendered from its raw
                                                          ' JSON; DocumentoId, Xml and Clave are passed
                                                          ' through untouched, and VistaPrevia decides which
                                                          ' sample data they select.
                                                          Dim pdf = FormatoImpresoPos.VistaPrevia(req.Plantilla.GetRawText(), req.DocumentoId, req.Xml, req.Clave)
                                                          ' The PDF bytes are sent with a fixed file name, so
                                                          ' the browser can show or download them without the
                                                          ' format being saved.
                                                          Return Results.File(pdf, "application/pdf", "vista-previa.pdf")
                                                      Catch ex As Exception
                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                      End Try
                                                  End Function)

        ' El PDF guardado del documento. La regla de permisos es la del resto de los documentos.
        app.MapGet("/api/documentos/{documentoId:long}/pdf", Function(documentoId As Long) As IResult
                                                                 ' Access is granted when the user holds any one of
                                                                 ' the document consultation permissions; the route's
                                                                 ' :long constraint means non-numeric IDs never reach
                                                                 ' this handler.
                                                                 If Not DocumentosEndpoints.PermisosConsultaDocumento.Any(Function(p) Sesion.TienePermiso(p)) Then
                                                                     ' On denial the whole permission list is passed, so
                                                                     ' the response reflects every permission that would
                                                                     ' have allowed access.
                                                                     Return PermisosApi.Denegado(DocumentosEndpoints.PermisosConsultaDocumento)
                                                                 End If
                                                                 Try
                                                                     ' Errors while building or reading the stored PDF
                                                                     ' come back as a 400 with the message.
                                                                     Return Results.File(FormatoImpresoPos.PdfDeDocumento(documentoId), "application/pdf", $"documento-{documentoId}.pdf")
                                                                 Catch ex As Exception
                                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                 End Try
                                                             End Function)

        ' Imprime el PDF guardado del documento en la impresora de hojas del servidor.
        ' probar=true solo dice cuantas paginas tiene.
        app.MapPost("/api/documentos/{documentoId:long}/imprimir-carta", Function(documentoId As Long, probar As Boolean?) As IResult
                                                                             If Not DocumentosEndpoints.PermisosConsultaDocumento.Any(Function(p) Sesion.TienePermiso(p)) Then
                                                                                 Return PermisosApi.Denegado(DocumentosEndpoints.PermisosConsultaDocumento)
                                                                             End If
                                                                             Try
                                                                                 Dim pdf = FormatoImpresoPos.PdfDeDocumento(documentoId)
                                                                                 ' A missing or empty PDF answers 404 before anything
                                                                                 ' is sent to the printer.
                                                                                 If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound()
                                                                                 ' A missing "probar" defaults to False, so the
                                                                                 ' document is actually printed; with True,
                                                                                 ' ImprimirPdf is still called in test mode to count
                                                                                 ' pages, and the job title is "Documento " plus the
                                                                                 ' ID.
                                                                                 Dim paginas = ImpresionHojasServerPos.ImprimirPdf("Documento " & documentoId, pdf, probar.GetValueOrDefault())
                                                                                 ' The message depends on the mode: with probar=true
                                                                                 ' and 3 pages it reads "El PDF del documento tiene 3
                                                                                 ' pagina(s).", otherwise it confirms the document
                                                                                 ' was sent to the printer along with the page count.
                                                                                 Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True,
                                                                                                       .Mensaje = If(probar.GetValueOrDefault(),
                                                                                                           "El PDF del documento tiene " & paginas & " pagina(s).",
                                                                                                           "Documento en carta enviado a la impresora de hojas del servidor (" & paginas & " pagina(s)).")})
                                                                             Catch ex As Exception
                                                                                 ' Printer or PDF failures become a 400 with the
                                                                                 ' exception message rather than a server error.
                                                                                 Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                             End Try
                                                                         End Function)
    End Sub

End Module
End Namespace
