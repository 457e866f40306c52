' Exposes the SAT bulk-download workflow over HTTP: it sends and checks download requests, fetches
' packages, analyses, imports and archives the CFDI they contain, and manages the company's
' registered e.firma. Every handler follows one shape. It runs the "fisDescargaSat" permission
' check first, then does its work inside a Try that turns any exception into a 400 response
' carrying the exception message. Binary content such as certificates, keys, packages and PDFs
' crosses the wire as base64 or as a file. The company always comes from the session through
' EmpresaDeSesion. The archive's request log follows a fixed sequence: solicitar records an
' accepted request, then verificar or guardar marks it finished, so huecos stops treating it as
' pending.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Serilog

Namespace TELTAREL

    ''' <summary>
    ''' Expone <see cref="DescargaSatPos"/> y el archivo de CFDI por HTTP.
    ''' No devuelve el texto crudo del web service: cada consulta pasa por un
    ''' DTO tipado.
    ''' </summary>
    Public Module DescargaSatEndpoints

        ''' <summary>
        ''' Takes the built WebApplication and only registers route handlers; the handler bodies run
        ''' later, once per matching request, and read the session at that time.
        ''' </summary>
        Public Sub Mapear(ByVal app As WebApplication)
            ' Tipo falls back to "CFDI" when the body omits it, and Emitidos picks both the SAT
            ' query direction and the "EMITIDO"/"RECIBIDO" label stored with the range. A request
            ' the SAT did not accept is still answered with 200 and the returned object, so the
            ' client reads the rejection from it.
            app.MapPost("/api/sat/descarga/solicitar",
                Function(req As SolicitarDescargaSatRequestDTO) As IResult
                    ' Denegado yields Nothing when the session may use this feature, otherwise a
                    ' ready-made result that is returned unchanged; every handler below repeats
                    ' this check before touching the SAT or the database.
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' Firma throws when neither the body nor the company supplies a
                        ' certificate, and the outer Catch turns that into a 400 before anything
                        ' reaches the SAT.
                        Dim sol = DescargaSatPos.SolicitarDescarga(Firma(req), req.Desde, req.Hasta,
                                                                   req.Emitidos, If(req.Tipo, "CFDI"),
                                                                   req.EstadoComprobante)
                        ' Anota el rango de la consulta para los huecos. Aparte
                        ' del try del SAT: un fallo de BD no hace parecer que la
                        ' solicitud no se envio.
                        If sol IsNot Nothing AndAlso sol.Aceptada Then
                            Try
                                ' The range is recorded only after the SAT has accepted it and
                                ' assigned IdSolicitud, which is the key that verificar and
                                ' guardar later use to close it.
                                ArchivoCfdiPos.RegistrarSolicitud(EmpresaDeSesion(), If(req.Emitidos, "EMITIDO", "RECIBIDO"),
                                    req.Desde, req.Hasta, sol.IdSolicitud, Sesion.UsuarioActualID)
                            Catch ex As Exception
                                Log.Warning(ex, "No se pudo anotar el rango de la solicitud {Id}", sol.IdSolicitud)
                            End Try
                        End If

                        ' Reached even when the range could not be stored, because the inner Catch
                        ' only logs.
                        Return Results.Ok(sol)
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Verifies a request by the id the SAT returned from solicitar, and uses the answer to
            ' close the matching archive record.
            app.MapPost("/api/sat/descarga/verificar",
                Function(req As VerificarDescargaSatRequestDTO) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        Dim v = DescargaSatPos.VerificarSolicitud(Firma(req), req.IdSolicitud)
                        ' Cuando el SAT responde 5004 o cierra la solicitud en
                        ' estado 4, 5 o 6, la anota como terminada para que los
                        ' huecos dejen de verla como pendiente. En su propio Try
                        ' para que un fallo de BD no oculte la verificacion.
                        Try
                            If v IsNot Nothing Then
                                ' The 5004 code is tested first, so it wins over the state checks.
                                ' Both branches close the request with 0 stored documents, but
                                ' only the state branch records a reason. For example,
                                ' EstadoSolicitud "5" with Mensaje "x" is stored as "El SAT cerro
                                ' la solicitud (estado 5): x".
                                If v.CodigoEstadoSolicitud = "5004" Then
                                    ArchivoCfdiPos.TerminarSolicitud(EmpresaDeSesion(), req.IdSolicitud, 0, Nothing)
                                ElseIf v.EstadoSolicitud = "4" _
                                        OrElse v.EstadoSolicitud = "5" _
                                        OrElse v.EstadoSolicitud = "6" Then
                                    ArchivoCfdiPos.TerminarSolicitud(EmpresaDeSesion(), req.IdSolicitud,
                                        0, "El SAT cerro la solicitud (estado " & v.EstadoSolicitud & "): " & v.Mensaje)
                                End If
                            End If
                        Catch ex As Exception
                            Log.Warning(ex, "No se pudo anotar el cierre de la solicitud {Id}", req.IdSolicitud)
                        End Try

                        ' The SAT answer is returned whether or not the closing note was saved.
                        Return Results.Ok(v)
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Downloads one package by id and repackages the SAT answer into a DTO, with the raw
            ' bytes turned into base64.
            app.MapPost("/api/sat/descarga/paquete",
                Function(req As PaqueteDescargaSatRequestDTO) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        Dim p = DescargaSatPos.DescargarPaquete(Firma(req), req.IdPaquete)
                        ' A package without content gets an empty string instead of null, so the
                        ' client always receives a string in ContenidoBase64.
                        Return Results.Ok(New PaqueteDescargaSatResponseDTO With {
                            .IdPaquete = p.IdPaquete,
                            .CodEstatus = p.CodEstatus,
                            .Mensaje = p.Mensaje,
                            .ContenidoBase64 = If(p.Contenido Is Nothing, "", Convert.ToBase64String(p.Contenido))
                        })
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Analiza los paquetes ya descargados y devuelve lo que contienen.
            ' No habla con el SAT ni necesita la e.firma.
            app.MapPost("/api/sat/descarga/analizar",
                Function(req As AnalizarCfdiSatRequestDTO) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' A missing list becomes an empty one, and order is kept. One malformed
                        ' base64 entry throws and fails the whole request with a 400 rather than
                        ' skipping that package.
                        Dim paquetes = (If(req.PaquetesBase64, New List(Of String)())).Select(Function(b) Convert.FromBase64String(b)).ToList()
                        Return Results.Ok(ImportarCfdiSatPos.AnalizarPaquetes(paquetes, req.RfcPropio, EmpresaDeSesion()))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Importa al sistema los CFDI de la peticion, en la empresa de la
            ' sesion.
            app.MapPost("/api/sat/descarga/importar",
                Function(req As ImportarCfdiSatPos.ImportarCfdiRequestDTO) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' La empresa la pone la sesion, no la peticion.
                        req.EmpresaId = EmpresaDeSesion()
                        ' Importar receives the same request object, now with the session company
                        ' overwriting whatever the client sent.
                        Return Results.Ok(ImportarCfdiSatPos.Importar(req))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Guarda en el archivo los XML de los paquetes ya descargados y, si
            ' viene la solicitud, la da por terminada con los comprobantes
            ' guardados.
            app.MapPost("/api/sat/archivo/guardar",
                Function(req As GuardarArchivoCfdiRequestDTO) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' The packages are decoded the same way as in analizar, so an invalid
                        ' entry aborts before anything is stored.
                        Dim paquetes = (If(req.PaquetesBase64, New List(Of String)())).Select(Function(b) Convert.FromBase64String(b)).ToList()
                        Dim res = ArchivoCfdiPos.GuardarPaquetes(paquetes, req.RfcPropio, EmpresaDeSesion())
                        ' The request is closed only after GuardarPaquetes succeeds, and it
                        ' records res.Comprobantes as the stored count. This call is not wrapped
                        ' in its own Try, so a failure here returns 400 even though the packages
                        ' were already saved.
                        If Not String.IsNullOrWhiteSpace(req.IdSolicitud) Then
                            ArchivoCfdiPos.TerminarSolicitud(EmpresaDeSesion(), req.IdSolicitud, res.Comprobantes, Nothing)
                        End If
                        Return Results.Ok(res)
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Query-string values bind by parameter name, and any that are absent arrive as
            ' Nothing and go to the filter unchanged. Only tope has a default, 500, so a request
            ' with no tope lists at most what Listar allows for 500.
            app.MapGet("/api/sat/archivo",
                Function(desde As Date?, hasta As Date?, tipo As String, filtro As String,
                         tope As Integer?, tipoComprobante As String, formaPago As String,
                         metodoPago As String, estatus As String, enSistema As String) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        Return Results.Ok(ArchivoCfdiPos.Listar(EmpresaDeSesion(), New ArchivoCfdiPos.FiltroArchivoDTO With {
                            .Desde = desde, .Hasta = hasta, .Tipo = tipo, .Filtro = filtro,
                            .TipoComprobante = tipoComprobante, .FormaPago = formaPago,
                            .MetodoPago = metodoPago, .Estatus = estatus, .EnSistema = enSistema,
                            .Tope = If(tope, 500)}))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Conceptos del XML guardado de un comprobante.
            app.MapGet("/api/sat/archivo/conceptos",
                Function(uuid As String) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' The UUID goes to Conceptos as received from the query string, scoped to
                        ' the session company.
                        Return Results.Ok(ArchivoCfdiPos.Conceptos(EmpresaDeSesion(), uuid))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' El XML de un comprobante del archivo (lo saca de la BD).
            app.MapGet("/api/sat/archivo/xml",
                Function(uuid As String) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        Dim xml = ArchivoCfdiPos.ObtenerXml(EmpresaDeSesion(), uuid)
                        ' In Visual Basic a Nothing string compares equal to "", so both a missing
                        ' and an empty XML produce the 404.
                        If xml = "" Then Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "No esta guardado ese UUID."})
                        Return Results.Text(xml, "application/xml")
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' La e.firma (.cer/.key) registrada por empresa.
            app.MapPost("/api/sat/efirma/leer",
                Function(req As RegistrarEfirmaRequestDTO) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' Reads only the certificate sent in this body and does not use the
                        ' session company. A missing CerBase64 is decoded from "" into an empty
                        ' array, and Leer decides what that means.
                        Return Results.Ok(EfirmaRegistradaPos.Leer(Convert.FromBase64String(If(req.CerBase64, ""))))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            app.MapPost("/api/sat/efirma/registrar",
                Function(req As RegistrarEfirmaRequestDTO) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' Stores the certificate bytes and only the path in RutaKey; no key bytes
                        ' are taken from the request here.
                        Return Results.Ok(EfirmaRegistradaPos.Registrar(EmpresaDeSesion(),
                            Convert.FromBase64String(If(req.CerBase64, "")), req.RutaKey))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            app.MapGet("/api/sat/efirma",
                Function() As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        Dim e = EfirmaRegistradaPos.Obtener(EmpresaDeSesion())
                        ' When nothing is registered the answer is 200 with a null body, not 404;
                        ' the cast gives the Ok call an Object argument.
                        If e Is Nothing Then Return Results.Ok(CType(Nothing, Object))
                        Return Results.Ok(e)
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            app.MapPost("/api/sat/efirma/olvidar",
                Function(req As OlvidarEfirmaRequestDTO) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' Wraps the count returned by Olvidar in an anonymous object so the client
                        ' gets a named Eliminadas field.
                        Return Results.Ok(New With {.Eliminadas = EfirmaRegistradaPos.Olvidar(EmpresaDeSesion())})
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Comprueba que la key y su contrasena correspondan al certificado.
            ' Si no mandan el cer, toma el ya registrado de esta empresa. Sin
            ' hablar con el SAT.
            app.MapPost("/api/sat/efirma/comprobar",
                Function(req As ComprobarEfirmaRequestDTO) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' This uses the same certificate fallback as Firma, but a missing
                        ' certificate returns a specific 400 instead of throwing.
                        Dim cer = If(String.IsNullOrEmpty(req.CerBase64),
                                     EfirmaRegistradaPos.ObtenerCer(EmpresaDeSesion()),
                                     Convert.FromBase64String(req.CerBase64))
                        If cer Is Nothing Then
                            Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "No hay e.firma registrada para esta empresa y no se mando un certificado."})
                        End If
                        Return Results.Ok(New ComprobarEfirmaRespuestaDTO With {
                            .Corresponde = EfirmaRegistradaPos.LlaveCorresponde(cer, Convert.FromBase64String(If(req.KeyBase64, "")), req.Contrasena)})
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Panorama del archivo en el rango dado; sin rango son todos.
            app.MapGet("/api/sat/archivo/panorama",
                Function(desde As Date?, hasta As Date?) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' Both dates are nullable and pass through untouched, so one bound can be
                        ' given without the other.
                        Return Results.Ok(ArchivoCfdiPos.Panorama(EmpresaDeSesion(), desde, hasta))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            app.MapGet("/api/sat/archivo/pdf",
                Function(uuid As String) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        Dim pdf = ArchivoCfdiPos.Pdf(EmpresaDeSesion(), uuid)
                        ' Both a null result and a zero-length array mean nothing is stored for
                        ' that UUID and produce a 404.
                        If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "No esta guardado ese UUID."})
                        Return Results.File(pdf, "application/pdf")
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Las opciones de los filtros del archivo.
            app.MapGet("/api/sat/archivo/opciones",
                Function() As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' Opciones takes no company, so the filter choices it returns do not
                        ' depend on the session.
                        Return Results.Ok(ArchivoCfdiPos.Opciones())
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            app.MapGet("/api/sat/archivo/rangos",
                Function(tipo As String) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' The direction filter in tipo is passed as received, and a missing value
                        ' arrives as Nothing.
                        Return Results.Ok(ArchivoCfdiPos.Rangos(EmpresaDeSesion(), tipo))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Here desde and hasta are non-nullable Date parameters, so a request missing either
            ' or sending an unparseable value fails binding in ASP.NET before this handler runs.
            app.MapGet("/api/sat/archivo/huecos",
                Function(tipo As String, desde As Date, hasta As Date) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        Return Results.Ok(ArchivoCfdiPos.Huecos(EmpresaDeSesion(), tipo, desde, hasta))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Estatus en el archivo de un lote de UUID.
            app.MapPost("/api/sat/archivo/estatus",
                Function(req As ConsultarEstatusArchivoRequestDTO) As IResult
                    Dim den = PermisosApi.Denegado("fisDescargaSat")
                    If den IsNot Nothing Then Return den
                    Try
                        ' The null-conditional handles both a null body and a null list, so
                        ' ConsultarEstatus always gets a list, possibly empty.
                        Return Results.Ok(ArchivoCfdiPos.ConsultarEstatus(EmpresaDeSesion(),
                            If(req?.Uuids, New List(Of String)())))
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)
        End Sub

        ''' <summary>
        ''' Empresa activa de la sesion; al menos 1.
        ''' </summary>
        Private Function EmpresaDeSesion() As Integer
            ' Clamps the session value to a minimum of 1. For example, 0 or -3 becomes 1, while 7
            ' stays 7, so every query below uses a positive company id.
            Return Math.Max(1, Sesion.EmpresaActivaId)
        End Function

        ''' <summary>
        ''' Builds the signing material from any request DTO that derives from FirmaSatRequestDTO.
        ''' The certificate comes from the body when present, otherwise from the company's
        ''' registered e.firma, and the method throws if neither exists. The key is always taken
        ''' from the body, with a missing value becoming an empty array, and the password is passed
        ''' through unchanged.
        ''' </summary>
        Private Function Firma(req As FirmaSatRequestDTO) As DescargaSatPos.FirmaDTO
            ' Si no mandan el cer, toma la e.firma ya guardada de esta empresa.
            Dim cer = If(String.IsNullOrEmpty(req.CerBase64),
                         EfirmaRegistradaPos.ObtenerCer(EmpresaDeSesion()),
                         Convert.FromBase64String(req.CerBase64))
            If cer Is Nothing Then Throw New InvalidOperationException("No hay e.firma registrada para esta empresa y la peticion no trajo el certificado.")
            Return New DescargaSatPos.FirmaDTO With {
                .Cer = cer,
                .Key = Convert.FromBase64String(If(req.KeyBase64, "")),
                .Contrasena = req.Contrasena}
        End Function

    End Module

End Namespace
