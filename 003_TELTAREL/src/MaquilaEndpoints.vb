' Registers HTTP routes under /api/maquila for managing maquiladores, recording shipments,
' receptions, returns and cancellations, keeping maquila price lists, printing reception PDFs and
' reading reports. Each handler first calls PermisosApi.Denegado, and the write routes that carry
' a UsuarioId then call PermisosApi.UsuarioNoCoincide. A non-Nothing result from either check is
' returned as the response unchanged, so MaquilaPos, MaquilaPreciosPos or FormatoImpresoPos is
' reached only after the checks pass. Handlers wrapped in Try turn any exception into a 400 whose
' ErrorResponseDTO carries the exception message. Some results pass through DataTableJson.AJson
' before Results.Ok, and the rest are serialized as returned. The module keeps no state, and each
' handler works only from its bound parameters.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
Public Module MaquilaEndpoints

    ''' <summary>
    ''' Adds every route to app when it runs, so it has to be called during startup, before the
    ''' application begins serving requests. Routes are matched by pattern and HTTP verb, so each
    ''' GET and POST below is independent of the others.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        '=====================================================================
        '  MAQUILADORES
        '=====================================================================

        app.MapGet("/api/maquila/maquiladores",
            Function(incluirInactivos As Boolean?) As IResult
                ' The permission check comes before any data access, so a denied caller never
                ' triggers the query.
                Dim denegado = PermisosApi.Denegado("maqMaquiladores")
                If denegado IsNot Nothing Then Return denegado
                ' incluirInactivos is an optional query value. When it is omitted,
                ' GetValueOrDefault yields False, and ?incluirInactivos=true yields True. The
                ' DataTable result is shaped by DataTableJson.AJson before serialization.
                Return Results.Ok(DataTableJson.AJson(MaquilaPos.ObtenerMaquiladores(incluirInactivos.GetValueOrDefault())))
            End Function)

        app.MapGet("/api/maquila/maquiladores/para-combo",
            Function() As IResult
                Dim denegado = PermisosApi.Denegado("maqMaquiladores")
                If denegado IsNot Nothing Then Return denegado
                ' There is no Try here, so an exception from ObtenerMaquiladoresParaCombo is not
                ' turned into a 400 by this handler.
                Return Results.Ok(DataTableJson.AJson(MaquilaPos.ObtenerMaquiladoresParaCombo()))
            End Function)

        ' maquiladorId comes from the route segment as Integer. A segment that does not parse
        ' fails binding before the handler runs.
        app.MapGet("/api/maquila/maquilador/{maquiladorId}",
            Function(maquiladorId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("maqMaquiladores")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The object from ObtenerMaquilador is serialized directly, not through
                    ' DataTableJson. Any exception it throws becomes a 400 carrying its message.
                    Return Results.Ok(MaquilaPos.ObtenerMaquilador(maquiladorId))
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/maquila/almacenes-maquila",
            Function() As IResult
                ' The combo of maquila almacenes uses the same maqMaquiladores key as maquilador
                ' maintenance, not a consulta key.
                Dim denegado = PermisosApi.Denegado("maqMaquiladores")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(MaquilaPos.ObtenerAlmacenesMaquilaParaCombo()))
            End Function)

        app.MapPost("/api/maquila/maquilador/guardar",
            Function(req As GuardarMaquiladorRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("maqMaquiladores")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The arguments are positional, so any change to GuardarMaquilador's parameter
                    ' list must be mirrored here in the same order. Only the returned id reaches
                    ' the client, wrapped in IdResponseDTO.
                    Dim id = MaquilaPos.GuardarMaquilador(req.Id, req.ProveedorId, req.AlmacenId, req.SucursalId,
                        req.CostoMaquilaDefault, req.UnidadCobroId, req.AplicaIva, req.ImpuestoId,
                        req.ToleranciaVariacionPct, req.Observaciones, req.Activo)
                    Return Results.Ok(New IdResponseDTO With {.Id = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '=====================================================================
        '  CONSUMO PROPUESTO (FEFO)
        '=====================================================================

        app.MapGet("/api/maquila/proponer-consumo",
            Function(articuloId As Integer, cantidadRecibida As Decimal, almacenMaquilaId As Integer) As IResult
                ' This route is gated by maqRecepcion, the same key as POST
                ' /api/maquila/recepcion.
                Dim denegado = PermisosApi.Denegado("maqRecepcion")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The proposal is only returned to the client. RegistrarRecepcion receives its
                    ' consumption from the request's Consumo field, so a proposal takes effect
                    ' only if the client sends it back in that field.
                    Dim propuesta = MaquilaPos.ProponerConsumo(articuloId, cantidadRecibida, almacenMaquilaId)
                    Return Results.Ok(propuesta)
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/maquila/proponer-consumo-envios",
            Function(maquiladorId As Integer, productoArticuloId As Integer, almacenMaquilaId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("maqRecepcion")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' This variant is keyed by maquilador and product article instead of a
                    ' received quantity. It is also gated by maqRecepcion.
                    Dim propuesta = MaquilaPos.ProponerConsumoDeEnvios(maquiladorId, productoArticuloId, almacenMaquilaId)
                    Return Results.Ok(propuesta)
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '=====================================================================
        '  ENVIOS PENDIENTES DE COMPROBAR
        '=====================================================================

        app.MapGet("/api/maquila/envios-pendientes",
            Function(maquiladorId As Integer, almacenMaquilaId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("maqRecepcion")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The list is returned as it comes from ObtenerEnviosPendientes, with no
                    ' DataTableJson conversion.
                    Dim lista = MaquilaPos.ObtenerEnviosPendientes(maquiladorId, almacenMaquilaId)
                    Return Results.Ok(lista)
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '=====================================================================
        '  EXISTENCIA EN ALMACEN DE MAQUILA
        '=====================================================================

        app.MapGet("/api/maquila/existencia-almacen/{almacenMaquilaId}",
            Function(almacenMaquilaId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("maqConsulta")
                If denegado IsNot Nothing Then Return denegado
                ' This route is read-only and gated by maqConsulta. Without a Try, errors are not
                ' mapped to a 400 here.
                Return Results.Ok(DataTableJson.AJson(MaquilaPos.ObtenerExistenciaAlmacenMaquila(almacenMaquilaId)))
            End Function)

        '=====================================================================
        '  ENVIO A MAQUILA
        '=====================================================================

        app.MapPost("/api/maquila/envio",
            Function(req As RegistrarEnvioMaquilaRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("maqEnvio")
                If denegado IsNot Nothing Then Return denegado
                ' req.UsuarioId is handed to PermisosApi.UsuarioNoCoincide, and a non-Nothing
                ' answer ends the request. The UsuarioId that reaches RegistrarEnvio is therefore
                ' one that this check accepted.
                Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If noCoincide IsNot Nothing Then Return noCoincide
                Try
                    ' Lineas, Observaciones and OrdenId are forwarded as received. The new id
                    ' comes back in IdResponseDTO.
                    Dim id = MaquilaPos.RegistrarEnvio(req.MaquiladorId, req.AlmacenOrigenId, req.Lineas, req.UsuarioId, req.Observaciones, req.OrdenId)
                    Return Results.Ok(New IdResponseDTO With {.Id = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '=====================================================================
        '  RECEPCION DE MAQUILA
        '=====================================================================

        app.MapPost("/api/maquila/recepcion",
            Function(req As RegistrarRecepcionMaquilaRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("maqRecepcion")
                If denegado IsNot Nothing Then Return denegado
                Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If noCoincide IsNot Nothing Then Return noCoincide
                Try
                    ' Declared without a value because each branch of the If below assigns it
                    ' before the Ok.
                    Dim resultado As ResultadoRecepcionMaquilaDTO
                    ' A non-empty Productos list selects the multi-product overload. For example,
                    ' two entries in Productos route here, and ArticuloId, CantidadRecibida,
                    ' CostoMaquilaUnitario, UnidadId and Presentacion are then ignored.
                    If req.Productos IsNot Nothing AndAlso req.Productos.Count > 0 Then
                        resultado = MaquilaPos.RegistrarRecepcion(req.MaquiladorId, req.AlmacenPtId, req.Productos, req.Consumo, req.UsuarioId, req.Observaciones, req.OrdenId)
                    Else
                        ' The single-product overload runs when Productos is Nothing or has zero
                        ' entries. In that case the per-article fields of the request carry the
                        ' whole reception.
                        resultado = MaquilaPos.RegistrarRecepcion(req.MaquiladorId, req.ArticuloId, req.CantidadRecibida,
                            req.AlmacenPtId, req.CostoMaquilaUnitario, req.Consumo, req.UsuarioId, req.Observaciones,
                            req.UnidadId, req.OrdenId, req.Presentacion)
                    End If
                    ' Both overloads return a ResultadoRecepcionMaquilaDTO, which is sent
                    ' unchanged.
                    Return Results.Ok(resultado)
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '=====================================================================
        '  DEVOLUCION DE SOBRANTE
        '=====================================================================

        app.MapPost("/api/maquila/devolucion",
            Function(req As RegistrarDevolucionMaquilaRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("maqDevolucion")
                If denegado IsNot Nothing Then Return denegado
                Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If noCoincide IsNot Nothing Then Return noCoincide
                Try
                    ' Same shape as the envio handler, but the goods go to AlmacenDestinoId, and
                    ' the gate is maqDevolucion.
                    Dim id = MaquilaPos.RegistrarDevolucion(req.MaquiladorId, req.AlmacenDestinoId, req.Lineas, req.UsuarioId, req.Observaciones, req.OrdenId)
                    Return Results.Ok(New IdResponseDTO With {.Id = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '=====================================================================
        '  CANCELAR RECEPCION DE MAQUILA
        '=====================================================================

        app.MapPost("/api/maquila/recepcion/cancelar",
            Function(req As CancelarRecepcionMaquilaRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("maqCancelarRecepcion")
                If denegado IsNot Nothing Then Return denegado
                Dim noCoincide = PermisosApi.UsuarioNoCoincide(req.UsuarioId)
                If noCoincide IsNot Nothing Then Return noCoincide
                Try
                    ' CancelarRecepcion returns nothing that is used, so success is an empty 200.
                    ' Failures become a 400 with the exception message.
                    MaquilaPos.CancelarRecepcion(req.RecepcionId, req.UsuarioId, req.Motivo)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '=====================================================================
        '  PRECIOS DE MAQUILA
        '=====================================================================

        app.MapGet("/api/maquila/precios",
            Function(maquiladorId As Integer, soloActivos As Boolean?) As IResult
                ' Denegado receives three keys for the price lookups, while saving and deleting
                ' prices below pass only maqPrecios.
                Dim denegado = PermisosApi.Denegado("maqConsulta", "maqRecepcion", "maqPrecios")
                If denegado IsNot Nothing Then Return denegado
                ' An omitted soloActivos becomes False through GetValueOrDefault. The list is
                ' serialized directly, without DataTableJson.
                Return Results.Ok(MaquilaPreciosPos.ListarPreciosMaquila(maquiladorId, soloActivos.GetValueOrDefault()))
            End Function)

        app.MapGet("/api/maquila/precio",
            Function(maquiladorId As Integer, articuloId As Integer, presentacion As String) As IResult
                Dim denegado = PermisosApi.Denegado("maqConsulta", "maqRecepcion", "maqPrecios")
                If denegado IsNot Nothing Then Return denegado
                ' presentacion is forwarded unchanged together with the maquilador and article.
                ' Whatever ResolverPrecioMaquila returns is sent as the body.
                Return Results.Ok(MaquilaPreciosPos.ResolverPrecioMaquila(maquiladorId, articuloId, presentacion))
            End Function)

        app.MapGet("/api/maquila/precios/presentaciones",
            Function(maquiladorId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("maqConsulta", "maqRecepcion", "maqPrecios")
                If denegado IsNot Nothing Then Return denegado
                ' This route returns the presentaciones known for one maquilador's prices,
                ' read-only under the same three keys.
                Return Results.Ok(MaquilaPreciosPos.PresentacionesMaquila(maquiladorId))
            End Function)

        app.MapPost("/api/maquila/precios/guardar",
            Function(req As GuardarPreciosMaquilaRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("maqPrecios")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The value returned by GuardarListaPreciosMaquila is placed in
                    ' IdResponseDTO.Id, so the client reads it from the Id field.
                    Dim resultado = MaquilaPreciosPos.GuardarListaPreciosMaquila(req.MaquiladorId, req.Renglones)
                    Return Results.Ok(New IdResponseDTO With {.Id = resultado})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/maquila/precios/eliminar",
            Function(req As IdResponseDTO) As IResult
                Dim denegado = PermisosApi.Denegado("maqPrecios")
                If denegado IsNot Nothing Then Return denegado
                Try
                    MaquilaPreciosPos.EliminarPrecioMaquila(req.Id)
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '=====================================================================
        '  PDF RECEPCIONES DE MAQUILA
        '=====================================================================

        app.MapGet("/api/maquila/recepcion/{recepcionId}/pdf",
            Function(recepcionId As Long) As IResult
                Dim denegado = PermisosApi.Denegado("maqConsulta")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim pdf = FormatoImpresoPos.PdfRecepcionMaquila(recepcionId)
                    ' A Nothing or zero-length byte array is treated as "not found" and answered
                    ' with 404 instead of an empty file.
                    If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "No se encontró esa recepción."})
                    ' The download name embeds the folio. For example, recepcionId 42 gives
                    ' recepcion-maquila-42.pdf.
                    Return Results.File(pdf, "application/pdf", "recepcion-maquila-" & CStr(recepcionId) & ".pdf")
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' PDF de varias recepciones juntas (ids="n" o "n,n").
        app.MapGet("/api/maquila/recepciones/pdf",
            Function(ids As String) As IResult
                Dim denegado = PermisosApi.Denegado("maqConsulta")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' A missing ids becomes an empty string. RemoveEmptyEntries drops only
                    ' zero-length pieces, so "5,,7" yields two parts, but "5, ,7" keeps a blank
                    ' piece.
                    Dim partes = (If(ids, "")).Split(","c, StringSplitOptions.RemoveEmptyEntries)
                    ' Each piece is trimmed and parsed, and duplicates are removed. For example,
                    ' "5, 7,5" becomes {5, 7}. A blank piece trims to "" and makes Long.Parse
                    ' throw FormatException.
                    Dim lista = (From p In partes Select Long.Parse(p.Trim())).Distinct().ToList()
                    ' The count is taken after Distinct, so "5,5" counts as one folio. An empty or
                    ' missing ids, or 201 distinct folios, is rejected before any PDF is built.
                    If lista.Count = 0 OrElse lista.Count > 200 Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Indica de 1 a 200 recepciones."})
                    ' The list overload builds one document for all the folios. An empty result
                    ' falls through to the 404 below.
                    Dim pdf = FormatoImpresoPos.PdfRecepcionMaquila(lista)
                    If pdf Is Nothing OrElse pdf.Length = 0 Then Return Results.NotFound(New ErrorResponseDTO With {.Mensaje = "No se encontraron esas recepciones juntas (deben ser del mismo maquilador y sucursal)."})
                    Return Results.File(pdf, "application/pdf", "recepcion-maquila.pdf")
                Catch ex As FormatException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Los folios deben ser números separados por coma."})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        '=====================================================================
        '  CONSULTAS
        '=====================================================================

        app.MapGet("/api/maquila/recepciones",
            Function(maquiladorId As Integer?, estatus As String, desde As Date, hasta As Date) As IResult
                Dim denegado = PermisosApi.Denegado("maqConsulta")
                If denegado IsNot Nothing Then Return denegado
                ' maquiladorId and estatus are forwarded as received, including Nothing. desde and
                ' hasta are non-nullable, so a request lacking either fails binding with a 400
                ' before this handler runs.
                Return Results.Ok(DataTableJson.AJson(MaquilaPos.ObtenerRecepciones(maquiladorId, estatus, desde, hasta)))
            End Function)

        app.MapGet("/api/maquila/recepcion/{recepcionId}/detalle",
            Function(recepcionId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("maqConsulta")
                If denegado IsNot Nothing Then Return denegado
                ' The detail is read by recepcionId. Errors are not caught here.
                Return Results.Ok(DataTableJson.AJson(MaquilaPos.ObtenerDetalleRecepcion(recepcionId)))
            End Function)

        '=====================================================================
        '  CONSULTAS: ENVIOS
        '=====================================================================

        app.MapGet("/api/maquila/envios",
            Function(maquiladorId As Integer?, desde As Date, hasta As Date) As IResult
                Dim denegado = PermisosApi.Denegado("maqConsulta")
                If denegado IsNot Nothing Then Return denegado
                ' Filters match the recepciones query without estatus, and desde and hasta are
                ' required for the same binding reason.
                Return Results.Ok(DataTableJson.AJson(MaquilaPos.ObtenerEnvios(maquiladorId, desde, hasta)))
            End Function)

        app.MapGet("/api/maquila/envio/{envioId}/detalle",
            Function(envioId As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("maqConsulta")
                If denegado IsNot Nothing Then Return denegado
                ' The envio detail is read by envioId and returned as DataTable JSON.
                Return Results.Ok(DataTableJson.AJson(MaquilaPos.ObtenerDetalleEnvio(envioId)))
            End Function)

        '=====================================================================
        '  REPORTES
        '=====================================================================

        app.MapGet("/api/maquila/reporte-saldos",
            Function(maquiladorId As Integer?) As IResult
                Dim denegado = PermisosApi.Denegado("maqRepSaldos")
                If denegado IsNot Nothing Then Return denegado
                ' This report has its own key, maqRepSaldos, so maqConsulta alone does not open
                ' it. An omitted maquiladorId reaches ObtenerSaldosMaquiladores as Nothing.
                Return Results.Ok(DataTableJson.AJson(MaquilaPos.ObtenerSaldosMaquiladores(maquiladorId)))
            End Function)

        app.MapGet("/api/maquila/reporte-rendimiento",
            Function(maquiladorId As Integer?, articuloId As Integer?, desde As Date, hasta As Date) As IResult
                Dim denegado = PermisosApi.Denegado("maqRepRendimiento")
                If denegado IsNot Nothing Then Return denegado
                ' Gated by maqRepRendimiento. Both optional filters pass through as Nothing when
                ' omitted, while the date range is required.
                Return Results.Ok(DataTableJson.AJson(MaquilaPos.ObtenerReporteRendimiento(maquiladorId, articuloId, desde, hasta)))
            End Function)

    End Sub

End Module
End Namespace
