' Exposes HTTP endpoints for designing and using printed formats: the shared print style for grid
' reports, per-company copies of each format template, the field vocabulary and sample documents
' for the designer, PDF previews, document PDFs, and printing on the server's sheet printer. Every
' route is registered in one call to Mapear and reads the current user and active company from the
' shared Sesion state rather than from the request. Most handlers check a permission first, then
' delegate to FormatoImpresoPos and related helpers, turning any thrown exception into a 400
' response that carries the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
''' <summary>
''' Each handler follows the same order: permission check, then work inside Try, so a denial returns
''' before any data is touched and failures never escape as unhandled errors.
''' </summary>
Public Module FormatosEndpoints

    ''' <summary>Monta las rutas del diseñador de formatos impresos (estilo de reportes + la fábrica).</summary>
    Public Sub Mapear(app As WebApplication)

        '  Estilo de los reportes de rejilla.
        app.MapGet("/api/formatos/estilo-reportes", Function()
                                                        ' Reading the style only requires a logged-in user
                                                        ' (a non-zero session user id); it does not check
                                                        ' the sisFormatosImpresos permission that the write
                                                        ' route does.
                                                        If Sesion.UsuarioActualID = 0 Then Return Results.Unauthorized()
                                                        Return Results.Ok(EstiloImpresionPos.Obtener())
                                                    End Function)

        app.MapPost("/api/formatos/estilo-reportes", Function(req As EstiloImpresionDTO)
                                                         Dim denegado = PermisosApi.Denegado("sisFormatosImpresos")
                                                         If denegado IsNot Nothing Then Return denegado
                                                         Try
                                                             ' The current user id is passed along with the
                                                             ' style; the response then re-reads it with Obtener,
                                                             ' so the client gets the stored state rather than an
                                                             ' echo of its own request.
                                                             EstiloImpresionPos.Guardar(req, Sesion.UsuarioActualID)
                                                             Return Results.Ok(EstiloImpresionPos.Obtener())
                                                         Catch ex As Exception
                                                             Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                         End Try
                                                     End Function)

        '  La fábrica de cada formato: el listado y el detalle de "definición".
        app.MapGet("/api/formatos", Function()
                                        Dim denegado = PermisosApi.Denegado("sisFormatosImpresos")
                                        If denegado IsNot Nothing Then Return denegado
                                        ' The list is scoped to the active company, so two
                                        ' companies can see different saved copies of the same
                                        ' format.
                                        Return Results.Ok(FormatoImpresoPos.Listar(Sesion.EmpresaActivaId))
                                    End Function)

        '  El vocabulario "Origen de datos". Para la nómina y los recibos es su propio vocabulario;
        '  para los CFDI, el del CFDI; para lo demás, el del documento.
        app.MapGet("/api/formatos/campos", Function(ctx As HttpContext)
                                               Dim denegado = PermisosApi.Denegado("sisFormatosImpresos")
                                               If denegado IsNot Nothing Then Return denegado
                                               ' A missing familia parameter still yields a string
                                               ' that goes through the checks below and, unless one
                                               ' of them accepts it, ends in the document
                                               ' vocabulary.
                                               Dim familia = ctx.Request.Query("familia").ToString()
                                               ' NOMINA_CFDI is tested before the general CFDI
                                               ' check, so payroll always gets its own vocabulary
                                               ' whatever EsFamiliaCfdi would say about it.
                                               If String.Equals(familia, "NOMINA_CFDI", StringComparison.OrdinalIgnoreCase) Then Return Results.Ok(OrigenDatosCfdiPos.VocabularioNomina())
                                               If FormatoImpresoPos.EsFamiliaRecibo(familia) Then Return Results.Ok(OrigenDatosRecibosPos.Vocabulario(familia))
                                               If FormatoImpresoPos.EsFamiliaCfdi(familia) Then Return Results.Ok(OrigenDatosCfdiPos.Vocabulario())
                                               Return Results.Ok(OrigenDatosDocumentoPos.Vocabulario())
                                           End Function)

        '  Documentos con los que probar el formato (el selector de "documento de muestra"): por familia, con q
        '  para buscar. Sin paginación: a lo más 60.
        app.MapGet("/api/formatos/documentos-muestra", Function(familia As String, q As String)
                                                           Dim denegado = PermisosApi.Denegado("sisFormatosImpresos")
                                                           If denegado IsNot Nothing Then Return denegado
                                                           ' Los recibos y la nómina se buscan apartados.
                                                           If FormatoImpresoPos.EsFamiliaRecibo(familia) OrElse
                                                              String.Equals(familia, "NOMINA_CFDI", StringComparison.OrdinalIgnoreCase) Then
                                                               ' Receipts and payroll share one search helper and
                                                               ' receive the family as given, not upper-cased,
                                                               ' unlike the two branches below; each branch caps
                                                               ' results at 60.
                                                               Return Results.Ok(FormatoImpresoPos.MuestrasDeRecibo(familia, q, 60))
                                                           End If
                                                           ' Los CFDI se buscan por su familia.
                                                           If FormatoImpresoPos.EsFamiliaCfdi(familia) Then
                                                               Return Results.Ok(FormatoImpresoPos.CfdisDeMuestra(familia.ToUpperInvariant(), q, 60))
                                                           End If
                                                           ' The If(familia, "") guard keeps a null family from
                                                           ' throwing on ToUpperInvariant; the CFDI branch
                                                           ' above gets no such guard because it is only
                                                           ' reached after EsFamiliaCfdi accepted the value.
                                                           Return Results.Ok(FormatoImpresoPos.DocumentosDeMuestra((If(familia, "")).ToUpperInvariant(), q, 60))
                                                       End Function)

        ' Literal routes such as /api/formatos/campos and /api/formatos/documentos-muestra take
        ' precedence over this {codigo} parameter in ASP.NET Core routing, so those words never
        ' reach this handler as codes.
        app.MapGet("/api/formatos/{codigo}", Function(codigo As String)
                                                 Dim denegado = PermisosApi.Denegado("sisFormatosImpresos")
                                                 If denegado IsNot Nothing Then Return denegado
                                                 ' ObtenerEfectiva returns the template in force for
                                                 ' the active company (its own copy or the factory
                                                 ' one); Nothing means the code is unknown and yields
                                                 ' 404.
                                                 Dim plantilla = FormatoImpresoPos.ObtenerEfectiva(codigo, Sesion.EmpresaActivaId)
                                                 If plantilla Is Nothing Then Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "No existe el formato " & codigo & "."})
                                                 ' The list entry is matched on the resolved
                                                 ' template's code, case-insensitively; if none
                                                 ' matches, the factory fields below fall back to
                                                 ' false, 0 and empty strings instead of failing.
                                                 Dim info = FormatoImpresoPos.Listar(Sesion.EmpresaActivaId).FirstOrDefault(Function(x) String.Equals(x.Codigo, plantilla.Codigo, StringComparison.OrdinalIgnoreCase))
                                                 Return Results.Ok(New FormatoDetalleDTO With {
                                                     .Codigo = plantilla.Codigo,
                                                     .Familia = plantilla.Familia,
                                                     .FamiliaNombre = FormatoImpresoPos.NombreFamilia(plantilla.Familia),
                                                     .Nombre = plantilla.Nombre,
                                                     .Origen = If(plantilla.EmpresaId.HasValue, "EMPRESA", "FABRICA"),
                                                     .Definicion = plantilla.Definicion,
                                                     .TieneFabrica = info IsNot Nothing AndAlso info.TieneFabrica,
                                                     .VersionFabrica = If(info Is Nothing, 0, info.VersionFabrica),
                                                     .FabricaMasNueva = info IsNot Nothing AndAlso info.FabricaMasNueva,
                                                     .GuardadoPor = If(info?.GuardadoPor, ""),
                                                     .GuardadoEl = If(info?.GuardadoEl, "")
                                                 })
                                             End Function)

        app.MapPost("/api/formatos/{codigo}", Function(codigo As String, cuerpo As Text.Json.JsonElement)
                                                  Dim denegado = PermisosApi.Denegado("sisFormatosImpresos")
                                                  If denegado IsNot Nothing Then Return denegado
                                                  Try
                                                      ' Anything other than a JSON object (array, string,
                                                      ' null) is rejected here; the ArgumentException is
                                                      ' caught below and returned as a 400 with this
                                                      ' message.
                                                      If cuerpo.ValueKind <> Text.Json.JsonValueKind.Object Then Throw New ArgumentException("El cuerpo debe ser la plantilla (un objeto JSON ""teltarel-formato"").")
                                                      ' The body is stored as its raw JSON text; the
                                                      ' returned id links the audit entry and the response
                                                      ' to the saved row.
                                                      Dim sisPlantillaId = FormatoImpresoPos.GuardarCopiaEmpresa(codigo, cuerpo.GetRawText(), Sesion.EmpresaActivaId, Sesion.UsuarioActualID)
                                                      Bitacora.RegistrarBitacora("FORMATO_IMPRESO", "sis_plantillas_formato", sisPlantillaId, "Se guardo la copia de la empresa del formato " & codigo)
                                                      Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = sisPlantillaId})
                                                  Catch ex As Exception
                                                      Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                  End Try
                                              End Function)

        app.MapPost("/api/formatos/{codigo}/fabrica", Function(codigo As String)
                                                          Dim denegado = PermisosApi.Denegado("sisFormatosImpresos")
                                                          If denegado IsNot Nothing Then Return denegado
                                                          Try
                                                              ' VolverAFabrica gets the folder resolved for
                                                              ' "formatos" and returns how many rows it removed
                                                              ' for this company; that count goes into the audit
                                                              ' text, e.g. 2 gives "(2 fila(s) quitadas)".
                                                              Dim quitadas = FormatoImpresoPos.VolverAFabrica(codigo, Sesion.EmpresaActivaId, SistemaBootstrap.ResolverCarpetaScript("formatos"))
                                                              ' No single row id exists after removing possibly
                                                              ' several rows, so the audit entry is written with
                                                              ' Nothing as its id.
                                                              Bitacora.RegistrarBitacora("FORMATO_IMPRESO", "sis_plantillas_formato", Nothing, "Se devolvio el formato " & codigo & " al de fabrica (" & quitadas & " fila(s) quitadas)")
                                                              Return Results.Ok(New With {.Quitadas = quitadas})
                                                          Catch ex As Exception
                                                              Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                          End Try
                                                      End Function)

        ' Vista previa: pinta la plantilla (sin guardar) como PDF y lo devuelve.
        app.MapPost("/api/formatos/vista-previa", Function(req As VistaPreviaFormatoRequestDTO)
                                                      Dim denegado = PermisosApi.Denegado("sisFormatosImpresos")
                                                      If denegado IsNot Nothing Then Return denegado
                                                      Try
                                                          ' OrElse short-circuits, so req.Plantilla is only
                                                          ' read once req is known not to be Nothing.
                                                          If req Is Nothing OrElse req.Plantilla.ValueKind <> Text.Json.JsonValueKind.Object Then
                                                              Throw New ArgumentException("Falta la plantilla.")
                                                          End If

                                                          ' The template is rendered from its raw JSON
                                                          ' together with the optional document id, XML and
                                                          ' key from the request, and nothing is saved; the
                                                          ' PDF is always named vista-previa.pdf.
                                                          Return Results.File(FormatoImpresoPos.VistaPrevia(req.Plantilla.GetRawText(), req.DocumentoId, req.Xml, req.Clave), "application/pdf", "vista-previa.pdf")
                                                      Catch ex As Exception
                                                          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                      End Try
                                                  End Function)

        ' El PDF del documento. Para "Ver PDF".
        app.MapGet("/api/documentos/{documentoId:long}/pdf", Function(documentoId As Long)
                                                                 ' Access is granted if the user holds any one of the
                                                                 ' document-query permissions; on denial the whole
                                                                 ' list is passed to Denegado.
                                                                 If Not DocumentosEndpoints.PermisosConsultaDocumento.Any(Function(p) Sesion.TienePermiso(p)) Then Return PermisosApi.Denegado(DocumentosEndpoints.PermisosConsultaDocumento)
                                                                 Try
                                                                     ' The file name includes the id, e.g. document 42
                                                                     ' downloads as documento-42.pdf.
                                                                     Return Results.File(FormatoImpresoPos.PdfDeDocumento(documentoId), "application/pdf", "documento-" & documentoId & ".pdf")
                                                                 Catch ex As Exception
                                                                     Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                 End Try
                                                             End Function)

        ' Imprime en la impresora de hojas (carta) del servidor el PDF del documento.
        ' Si `probar=true` no lo manda a la impresora: solo devuelve las págs. que tiene (para diagnosticar).
        app.MapPost("/api/documentos/{documentoId:long}/imprimir-carta", Function(documentoId As Long, probar As Boolean?)
                                                                              If Not DocumentosEndpoints.PermisosConsultaDocumento.Any(Function(p) Sesion.TienePermiso(p)) Then Return PermisosApi.Denegado(DocumentosEndpoints.PermisosConsultaDocumento)
                                                                              Try
                                                                                  Dim pdf = FormatoImpresoPos.PdfDeDocumento(documentoId)
                                                                                  ' A missing or zero-length PDF returns 404 before
                                                                                  ' anything reaches the printer.
                                                                                  If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound()
                                                                                  ' A request without probar counts as false and
                                                                                  ' really prints; ImprimirPdf returns the page count
                                                                                  ' in both modes.
                                                                                  Dim paginas = ImpresionHojasServerPos.ImprimirPdf("Documento " & documentoId, pdf, probar.GetValueOrDefault())
                                                                                  ' With probar=true and a 3-page PDF the message is
                                                                                  ' "El PDF del documento tiene 3 pagina(s)."; without
                                                                                  ' it the message reports the pages sent to the
                                                                                  ' printer.
                                                                                  Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = If(probar.GetValueOrDefault(), "El PDF del documento tiene " & paginas & " pagina(s).", "Documento en carta enviado a la impresora de hojas del servidor (" & paginas & " pagina(s)).")})
                                                                              Catch ex As Exception
                                                                                  Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                                                                              End Try
                                                                          End Function)

    End Sub

End Module
End Namespace
