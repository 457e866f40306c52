' Wraps the server routes for maquila, sales and purchase returns, on-site document orders,
' physical inventory with marbetes, sales presentations, pre-inventories and inventory reports as
' functions of the ClienteApi module. Read calls build a route plus a query string and pass it to
' ObtenerJson, and tabular answers go through DataTableJson.DeJson into a DataTable. Write calls
' fill a request DTO and hand it to PostearJson, then return one field of the typed reply or
' ignore it. Ids returned by start or create calls have the types that later calls take, such as
' the Long inventory id or the order uid.
Imports System.Net.Http.Json
Imports System.Net.Http.Headers
Imports System.Text.Json

Partial Public Module ClienteApi

    ''' <summary>
    ''' The ids are joined with commas into a single parameter, so ids 4, 15 and 16 give
    ''' ?ids=4,15,16. Digits, minus signs and commas need no escaping, and an empty sequence sends
    ''' ids= with no value.
    ''' </summary>
    Public Function PdfRecepcionesMaquila(ids As IEnumerable(Of Long)) As Byte()
        Return ObtenerPdf("/api/maquila/recepciones/pdf?ids=" & String.Join(",", ids), "No se pudo armar la hoja de la visita.")
    End Function

    ''' <summary>
    ''' Packs a maquila material return into one request. ordenId is optional and stays Nothing
    ''' unless given, and only the Id field of the reply reaches the caller.
    ''' </summary>
    Public Function RegistrarDevolucionMaquila(maquiladorId As Integer, almacenDestinoId As Integer,
                                               lineas As List(Of LineaMaterialMaquilaDTO), usuarioId As Integer,
                                               observaciones As String, Optional ordenId As Integer? = Nothing) As Integer
        Dim r = PostearJson(Of RegistrarDevolucionMaquilaRequestDTO, IdResponseDTO)(
            "/api/maquila/devolucion",
            New RegistrarDevolucionMaquilaRequestDTO With {
                 .MaquiladorId = maquiladorId, .AlmacenDestinoId = almacenDestinoId,
                 .Lineas = lineas, .UsuarioId = usuarioId, .Observaciones = observaciones, .OrdenId = ordenId})
        Return r.Id
    End Function

    Public Sub CancelarRecepcionMaquila(recepcionId As Integer, usuarioId As Integer, motivo As String)
        ' The reply is typed as Object and ignored, so the caller gets nothing back.
        PostearJson(Of CancelarRecepcionMaquilaRequestDTO, Object)("/api/maquila/recepcion/cancelar",
                 New CancelarRecepcionMaquilaRequestDTO With {.RecepcionId = recepcionId, .UsuarioId = usuarioId, .Motivo = motivo})
    End Sub

    '---- Consultas de reporte de maquila (tablas crudas vía DataTableJson) ----
    Public Function ObtenerRecepcionesMaquila(maquiladorId As Integer?, estatus As String,
            desde As Date, hasta As Date) As DataTable
        ' Both dates are always sent, formatted as yyyy-MM-dd under the current culture, so the
        ' query always starts with ? and every optional filter is appended with &.
        Dim url As String = $"?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        ' When maquiladorId is Nothing the parameter is left out; otherwise its Value is written,
        ' so 7 gives &maquiladorId=7.
        If maquiladorId IsNot Nothing Then url &= $"&maquiladorId={maquiladorId.Value}"
        ' A blank or whitespace-only estatus is omitted. Any other estatus is escaped with
        ' Uri.EscapeDataString, so EN PROCESO travels as EN%20PROCESO and an ampersand inside it
        ' cannot start a new parameter.
        If Not String.IsNullOrWhiteSpace(estatus) Then url &= $"&estatus={Uri.EscapeDataString(estatus)}"
        ' The route and the built query are joined only here, and DataTableJson.DeJson turns the
        ' raw DataTableJsonDTO into a DataTable.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/maquila/recepciones{url}"))
    End Function

    Public Function ObtenerDetalleRecepcionMaquila(recepcionId As Integer) As DataTable
        ' The reception id goes in the path rather than the query, the same form the envio detail
        ' read uses.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/maquila/recepcion/{recepcionId}/detalle"))
    End Function

    Public Function ObtenerEnviosMaquila(maquiladorId As Integer?, desde As Date, hasta As Date) As DataTable
        ' Same query shape as ObtenerRecepcionesMaquila, but without the estatus filter.
        Dim url As String = $"?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If maquiladorId IsNot Nothing Then url &= $"&maquiladorId={maquiladorId.Value}"
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/maquila/envios{url}"))
    End Function

    Public Function ObtenerDetalleEnvioMaquila(envioId As Integer) As DataTable
        ' The envio id is placed in the path, so no query string is built.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/maquila/envio/{envioId}/detalle"))
    End Function

    Public Function ObtenerSaldosMaquiladores(maquiladorId As Integer?) As DataTable
        ' With no maquiladorId there is no query string at all. When an id is given it is the
        ' first parameter, so it takes ? rather than &.
        Dim url As String = If(maquiladorId Is Nothing, "", $"?maquiladorId={maquiladorId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/maquila/reporte-saldos{url}"))
    End Function

    Public Function ObtenerReporteRendimientoMaquila(maquiladorId As Integer?, articuloId As Integer?,
            desde As Date, hasta As Date) As DataTable
        ' The two optional ids are checked separately and appended in a fixed order after the
        ' dates, so either, both or neither may appear.
        Dim url As String = $"?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If maquiladorId IsNot Nothing Then url &= $"&maquiladorId={maquiladorId.Value}"
        If articuloId IsNot Nothing Then url &= $"&articuloId={articuloId.Value}"
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/maquila/reporte-rendimiento{url}"))
    End Function

    '---- Historial de órdenes de documento (consulta y re-ejecución en sitio) ----
    Public Function ListarOrdenesDocumento(estado As String, desde As Date?, hasta As Date?) As List(Of OrdenDocumentoFilaDTO)
        ' These dates are formatted with the invariant culture instead of the current one, which
        ' keeps the Gregorian calendar in the text whatever the machine settings are.
        Dim ci = System.Globalization.CultureInfo.InvariantCulture
        ' estado is always sent. Nothing becomes an empty value, estado=, and any other text is
        ' escaped. Each of the two optional dates is skipped when it is Nothing.
        Dim url As String = "/api/ordenes-documento?estado=" & Uri.EscapeDataString(If(estado, ""))
        If desde IsNot Nothing Then url &= "&desde=" & desde.Value.ToString("yyyy-MM-dd", ci)
        If hasta IsNot Nothing Then url &= "&hasta=" & hasta.Value.ToString("yyyy-MM-dd", ci)
        ' The reply is deserialized straight into a list of OrdenDocumentoFilaDTO rather than
        ' through DataTableJson.
        Return ObtenerJson(Of List(Of OrdenDocumentoFilaDTO))(url)
    End Function

    '' Ordena la cancelación del documento en sitio. Regresa el uid de la orden para seguirlo en el Historial.
    Public Function OrdenarCancelarEnSitio(documentoId As Long, motivo As String) As String
        ' The user id comes from Sesion.UsuarioActualID, not from a parameter as in most writes
        ' here. Only the Uid string of the created order is read from the reply, and it has the
        ' form ReenviarOrdenDocumento takes.
        Return PostearJson(Of OrdenDocumentoRequestDTO, OrdenDocumentoCreadaDTO)(
            "/api/ordenes-documento/cancelar",
            New OrdenDocumentoRequestDTO With {.DocumentoId = documentoId, .UsuarioId = Sesion.UsuarioActualID, .Motivo = motivo}).Uid
    End Function

    Public Function OrdenarDevolverEnSitio(documentoId As Long, lineas As List(Of LineaDevolucionDTO),
                                           forma As String, motivo As String) As String
        ' Uses the same OrdenDocumentoRequestDTO as the cancel order and adds the lines and the
        ' forma. The user again comes from Sesion.UsuarioActualID, and only the Uid is returned.
        Return PostearJson(Of OrdenDocumentoRequestDTO, OrdenDocumentoCreadaDTO)(
            "/api/ordenes-documento/devolver",
            New OrdenDocumentoRequestDTO With {.DocumentoId = documentoId, .UsuarioId = Sesion.UsuarioActualID,
                                               .Motivo = motivo, .Lineas = lineas, .Forma = forma}).Uid
    End Function

    '' Reenvía una orden de documento para que se vuelva a ejecutar.
    Public Sub ReenviarOrdenDocumento(uid As String)
        ' Only the uid is sent. The reply is typed as OrdenDocumentoCreadaDTO but is not used.
        PostearJson(Of OrdenDocumentoReenviarDTO, OrdenDocumentoCreadaDTO)("/api/ordenes-documento/reenviar",
                                                                           New OrdenDocumentoReenviarDTO With {.Uid = uid})
    End Sub

    Public Function ObtenerTicketParaDevolucion(documentoId As Long) As DataTable
        ' The document id goes in the path, the same form the formas and origen-efectivo reads of
        ' a ticket use.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/devoluciones/ticket/{documentoId}"))
    End Function

    '' Busca un ticket de venta por folio (alternativa al escaneo de código de barras).
    Public Function BuscarTicketPorFolio(folio As Long) As DataTable
        ' The folio is a Long placed in the path, so it needs no escaping, unlike the text folio
        ' of BuscarValesDevolucion.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/devoluciones/ticket-por-folio/{folio}"))
    End Function

    '' Consulta de devoluciones de venta en un periodo y sucursal.
    Public Function ConsultarDevolucionesVenta(desde As Date, hasta As Date, sucursalId As Integer) As DataTable
        ' All three parameters are required, and sucursalId is written as plain digits with no
        ' Nothing case.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/devoluciones/consulta?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&sucursalId={sucursalId}"))
    End Function

    '' Tickets de venta por fecha: se usa cuando no se tiene a la mano el ticket ni el folio.
    '' Opcionalmente filtra por código de caja.
    Public Function BuscarTicketsPorFecha(sucursalId As Integer, desde As Date, hasta As Date,
                                          Optional cajaCodigo As String = "") As DataTable
        ' A blank caja code adds nothing. Otherwise the code is trimmed before escaping, so " C01
        ' " travels as &caja=C01 at the end of the query.
        Dim cajaQ As String = If(String.IsNullOrWhiteSpace(cajaCodigo), "", "&caja=" & Uri.EscapeDataString(cajaCodigo.Trim()))
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
            $"/api/devoluciones/tickets-por-fecha?sucursalId={sucursalId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}{cajaQ}"))
    End Function

    '' ======== DEVOLUCIÓN DE COMPRAS ========
    Public Function BuscarComprasPorFolio(folio As Long) As DataTable
        ' The numeric folio is placed in the path, just as in the sales ticket lookup by folio.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/devoluciones-compras/compras-por-folio/{folio}"))
    End Function

    Public Function BuscarComprasPorFecha(sucursalId As Integer?, desde As Date, hasta As Date) As DataTable
        ' sucursalId is optional here, unlike the required sucursalId of the sales ticket
        ' searches, and it is appended after the dates only when given.
        Dim url As String = $"?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If sucursalId IsNot Nothing Then url &= $"&sucursalId={sucursalId.Value}"
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/devoluciones-compras/compras-por-fecha{url}"))
    End Function

    Public Function RegistrarDevolucion(documentoOriginalId As Long,
                                        lineas As List(Of LineaDevolucionDTO),
                                        usuarioId As Integer,
                                        cajaSesionId As Long?,
                                        motivo As String,
                                        Optional forma As String = Nothing) As ResultadoDevolucionDTO
        ' Every argument is copied into the request as given, with Forma left as Nothing when it
        ' is not passed. The whole ResultadoDevolucionDTO is returned rather than a single field.
        Dim r = PostearJson(Of RegistrarDevolucionRequestDTO, ResultadoDevolucionDTO)(
            "/api/devoluciones",
            New RegistrarDevolucionRequestDTO With {
                .DocumentoOriginalId = documentoOriginalId,
                .Lineas = lineas,
                .UsuarioId = usuarioId,
                .CajaSesionId = cajaSesionId,
                .Motivo = motivo,
                .Forma = forma
            })
        Return r
    End Function

    '' Origen del efectivo de una devolución; filtrable por sesión de caja si se pasa cajaSesionId.
    Public Function OrigenEfectivoDevolucion(documentoId As Long, cajaSesionId As Long?) As String
        ' When cajaSesionId is Nothing the filter is dropped. Otherwise the Long is concatenated
        ' after ?cajaSesionId=, so 31 gives ?cajaSesionId=31.
        Dim q As String = If(cajaSesionId Is Nothing, "", "?cajaSesionId=" & cajaSesionId.Value)
        ' The null-conditional access and the If fallback turn a missing reply or a missing Valor
        ' into an empty string instead of Nothing.
        Return If(ObtenerJson(Of TextoResponseDTO)($"/api/devoluciones/ticket/{documentoId}/origen-efectivo{q}")?.Valor, "")
    End Function

    '' Catálogo de videos de ayuda.
    Public Function VideosAyuda() As List(Of VideoAyudaDTO)
        ' The reply is a typed list and skips the DataTable conversion.
        Return ObtenerJson(Of List(Of VideoAyudaDTO))("/api/ayuda/videos")
    End Function

    '' Formas de devolución que admite el ticket.
    Public Function FormasDevolucion(documentoId As Long) As FormasDevolucionDTO
        ' Returns the typed FormasDevolucionDTO as received for the ticket named in the path.
        Return ObtenerJson(Of FormasDevolucionDTO)($"/api/devoluciones/ticket/{documentoId}/formas")
    End Function

    '' Busca vales de devolución emitidos por folio.
    Public Function BuscarValesDevolucion(folio As String) As DataTable
        ' A Nothing folio is sent as an empty value. Any other folio is escaped because, unlike
        ' the numeric folios, it is free text.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/devoluciones/vales?folio=" & Uri.EscapeDataString(If(folio, ""))))
    End Function

    '' Una compra para devolver al proveedor.
    Public Function ObtenerCompraParaDevolucion(documentoId As Long) As DataTable
        ' The purchase document id goes in the path, the same form ObtenerTicketParaDevolucion
        ' uses for sales tickets.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/devoluciones-compras/compra/{documentoId}"))
    End Function

    '' Registra la devolución de mercancía comprada al proveedor.
    Public Function RegistrarDevolucionCompra(documentoOriginalId As Long,
                                              lineas As List(Of LineaDevolucionCompraDTO),
                                              usuarioId As Integer, motivo As String) As ResultadoDevolucionCompraDTO
        ' Same shape as RegistrarDevolucion but with purchase lines and no caja session or forma.
        ' The whole result DTO is returned.
        Return PostearJson(Of RegistrarDevolucionCompraRequestDTO, ResultadoDevolucionCompraDTO)(
               "/api/devoluciones-compras",
               New RegistrarDevolucionCompraRequestDTO With {
                   .DocumentoOriginalId = documentoOriginalId, .Lineas = lineas, .UsuarioId = usuarioId, .Motivo = motivo})
    End Function

    '' ======== INVENTARIO FÍSICO con marbetes ========
    '' Iniciar el inventario. Tipo: "TOTAL" o "PARCIAL" (por líneas, clasificaciones o artículos).
    '' ConteosRequeridos: número de conteos del marbete. Política por omisión: "CONTEOS_COINCIDEN".
    Public Function IniciarInventarioFisico(almacenId As Integer, sucursalId As Integer, usuarioId As Integer,
                                            observaciones As String, Optional tipo As String = "TOTAL",
                                            Optional conteosRequeridos As Integer = 2,
                                            Optional lineaIds As List(Of Integer) = Nothing,
                                            Optional clasificaciones As List(Of String) = Nothing,
                                            Optional politica As String = "CONTEOS_COINCIDEN",
                                            Optional articuloIds As List(Of Integer) = Nothing,
                                            Optional bloqueaMovimientos As Boolean = True) As Long
        ' Every optional argument is copied into the request as it is. Lists stay Nothing when not
        ' supplied, and the defaults send two required counts and BloqueaMovimientos True.
        Dim r = PostearJson(Of IniciarInventarioFisicoRequestDTO, DocumentoIdResponseDTO)(
            "/api/inventario-fisico",
            New IniciarInventarioFisicoRequestDTO With {
                .AlmacenId = almacenId, .SucursalId = sucursalId, .UsuarioId = usuarioId, .Observaciones = observaciones,
                .Tipo = tipo, .ConteosRequeridos = conteosRequeridos,
                .LineaIds = lineaIds, .Clasificaciones = clasificaciones, .Politica = politica,
                .ArticuloIds = articuloIds, .BloqueaMovimientos = bloqueaMovimientos})
        ' Returns the reply's DocumentoId as a Long, the same type the inventarioFisicoId
        ' parameters below take.
        Return r.DocumentoId
    End Function

    '' Registra un conteo del marbete y devuelve el estatus resultante que decide el servidor.
    '' `otraUbicacion` indica que el producto se contó en otro anaquel; `capturadoEnPeso` indica
    '' que el conteo se tomó por peso.
    Public Function RegistrarConteo(marbeteId As Long, cantidad As Decimal, usuarioId As Integer,
                                        Optional contadorId As Integer? = Nothing, Optional observaciones As String = "",
                                        Optional ubicacion As String = "", Optional otraUbicacion As Boolean = False,
                                        Optional capturadoEnPeso As Boolean = False) As String
        ' The optional fields default to Nothing, empty strings and False, and all of them are
        ' sent. Only Estatus is read from the reply.
        Dim r = PostearJson(Of RegistrarConteoRequestDTO, EstatusConteoResponseDTO)(
               "/api/inventario-fisico/marbete/conteo",
               New RegistrarConteoRequestDTO With {.MarbeteId = marbeteId, .Cantidad = cantidad,
                   .UsuarioId = usuarioId, .ContadorId = contadorId, .Observaciones = observaciones,
                   .Ubicacion = ubicacion, .OtraUbicacion = otraUbicacion, .CapturadoEnPeso = capturadoEnPeso})
        Return r.Estatus
    End Function

    '' Resuelve un marbete: captura la cantidad final y su motivo.
    Public Sub ResolverMarbete(marbeteId As Long, cantidadFinal As Decimal, usuarioId As Integer, motivo As String)
        ' The reply is ignored, so the caller gets no confirmation value back.
        PostearJson(Of ResolverMarbeteRequestDTO, Object)(
               "/api/inventario-fisico/marbete/resolver",
               New ResolverMarbeteRequestDTO With {.MarbeteId = marbeteId, .CantidadFinal = cantidadFinal,
                   .UsuarioId = usuarioId, .Motivo = motivo})
    End Sub

    '' Lista los conteos de un marbete.
    Public Function ObtenerConteosMarbete(marbeteId As Long) As DataTable
        ' The marbete id goes in the path, and the conteos come back as a raw table.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/inventario-fisico/marbete/{marbeteId}/conteos"))
    End Function

    Public Function ObtenerDiscrepanciasInventario(inventarioFisicoId As Long) As DataTable
        ' The inventory id is placed in the path, so the route needs no query string.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
               $"/api/inventario-fisico/{inventarioFisicoId}/discrepancias"))
    End Function

    '' Pantalla de conteo: el marbete por su número.
    Public Function ObtenerMarbeteParaConteo(inventarioFisicoId As Long, numeroMarbete As Integer) As DataTable
        ' Both the inventory id and the marbete number are placed in the path.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
               $"/api/inventario-fisico/{inventarioFisicoId}/marbete-conteo/{numeroMarbete}"))
    End Function

    '---------------------------------------------------------------------------------------------
    ' PRESENTACIONES DE VENTA
    '---------------------------------------------------------------------------------------------

    Public Function ObtenerPresentacionArticulo(articuloId As Integer) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/presentaciones/articulo/{articuloId}"))
    End Function

    ' Artículos "hermanos" de un artículo.
    Public Function ObtenerHermanosArticulo(articuloId As Integer, Optional almacenId As Integer? = Nothing) As DataTable
        ' almacenId is the only query parameter, so it starts with ? when present, and the route
        ' has no query when it is Nothing.
        Dim q As String = If(almacenId Is Nothing, "", $"?almacenId={almacenId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/presentaciones/hermanos/{articuloId}{q}"))
    End Function

    ' Presentaciones de venta de un artículo para el punto de venta.
    Public Function ObtenerOpcionesPresentacion(articuloId As Integer, Optional almacenId As Integer? = Nothing) _
            As PresentacionesPos.PresentacionesDeVentaDTO
        Dim q As String = If(almacenId Is Nothing, "", $"?almacenId={almacenId.Value}")
        ' Appends the optional query with & instead of interpolation. The URL has the same form as
        ' in ObtenerHermanosArticulo, but the reply is the typed PresentacionesPos DTO instead of
        ' a DataTable.
        Return ObtenerJson(Of PresentacionesPos.PresentacionesDeVentaDTO)($"/api/presentaciones/opciones/{articuloId}" & q)
    End Function

    ' Existencia consolidada.
    Public Function ObtenerExistenciaConsolidada(Optional almacenId As Integer? = Nothing,
            Optional filtro As String = "", Optional soloVarias As Boolean = False) As DataTable
        ' filtro and soloVarias are always present, with filtro escaped and Nothing sent as empty.
        ' soloVarias is written by Boolean formatting as True or False, and almacenId follows with
        ' & only when given.
        Dim q As String = $"?filtro={Uri.EscapeDataString(If(filtro, ""))}&soloVarias={soloVarias}" &
                          If(almacenId Is Nothing, "", $"&almacenId={almacenId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/presentaciones/consolidado{q}"))
    End Function

    Public Function ObtenerDiagnosticoPresentaciones() As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)("/api/presentaciones/diagnostico"))
    End Function

    ' Guarda la presentación de un artículo y su factor.
    Public Sub GuardarPresentacionArticulo(articuloId As Integer, presentacionCodigo As String, factor As Decimal?)
        ' factor is nullable and placed in the request as given, Nothing included, and the reply
        ' is discarded.
        PostearJson(Of GuardarPresentacionRequestDTO, Object)("/api/presentaciones/guardar",
            New GuardarPresentacionRequestDTO With {.ArticuloId = articuloId, .PresentacionCodigo = presentacionCodigo, .Factor = factor})
    End Sub

    '' ======== PREINVENTARIO ========
    Public Function IniciarPreinventario(almacenId As Integer, sucursalId As Integer, observaciones As String) As Long
        ' Returns the reply's DocumentoId as a Long, matching the preinventarioId parameters of
        ' the calls below.
        Dim r = PostearJson(Of IniciarPreinventarioRequestDTO, DocumentoIdResponseDTO)(
            "/api/preinventarios",
            New IniciarPreinventarioRequestDTO With {.AlmacenId = almacenId, .SucursalId = sucursalId, .Observaciones = observaciones})
        Return r.DocumentoId
    End Function

    Public Function ObtenerPreinventarios(Optional almacenId As Integer? = Nothing) As DataTable
        Dim url As String = If(almacenId Is Nothing, "", $"?almacenId={almacenId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/preinventarios{url}"))
    End Function

    ' Captura un renglón del preinventario. Regresa el id del renglón creado.
    Public Function CapturarRenglonPreinventario(preinventarioId As Long, codigo As String, cantidad As Decimal,
                                  ubicacion As String, Optional contadorId As Integer? = Nothing) As Integer
        ' Captures the row by its code text rather than an article id. The row id comes back in
        ' the DocumentoId field of the shared reply DTO.
        Dim r = PostearJson(Of RenglonPreinventarioRequestDTO, DocumentoIdResponseDTO)(
            "/api/preinventarios/renglon",
            New RenglonPreinventarioRequestDTO With {.PreinventarioId = preinventarioId, .Codigo = codigo,
                .Cantidad = cantidad, .Ubicacion = ubicacion, .ContadorId = contadorId})
        ' CInt narrows the reply's id to the Integer that EliminarRenglonPreinventario takes. If
        ' the value is outside the Integer range, CInt raises an OverflowException.
        Return CInt(r.DocumentoId)
    End Function

    ' Elimina un renglón capturado.
    Public Sub EliminarRenglonPreinventario(renglonId As Integer)
        ' The row id is sent wrapped in the generic IdRequestDTO, and the reply is ignored.
        PostearJson(Of IdRequestDTO, Object)("/api/preinventarios/renglon/eliminar", New IdRequestDTO With {.Id = renglonId})
    End Sub

    Public Function ObtenerRenglonesPreinventario(preinventarioId As Long) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/preinventarios/{preinventarioId}/renglones"))
    End Function

    Public Function ObtenerDiagnosticoPreinventario(preinventarioId As Long, Optional soloDiferencias As Boolean = True) As DataTable
        ' soloDiferencias is always written and is True by default, so getting the full diagnostic
        ' needs an explicit False.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/preinventarios/{preinventarioId}/diagnostico?soloDiferencias={soloDiferencias}"))
    End Function

    Public Sub CerrarPreinventario(preinventarioId As Long)
        ' Closing and cancelling both send IdRequestDTO and differ only in the route.
        PostearJson(Of IdRequestDTO, Object)("/api/preinventarios/cerrar", New IdRequestDTO With {.Id = preinventarioId})
    End Sub

    ' Cancela el preinventario.
    Public Sub CancelarPreinventario(preinventarioId As Long)
        PostearJson(Of IdRequestDTO, Object)("/api/preinventarios/cancelar", New IdRequestDTO With {.Id = preinventarioId})
    End Sub

    ' Genera un inventario físico de conteo a partir del preinventario.
    Public Function GenerarConteoDesdePreinventario(preinventarioId As Long, soloDiferencias As Boolean,
                                                    politica As String, bloqueaMovimientos As Boolean) As Long
        ' The new physical inventory id comes back as a Long, the type the inventario-fisico calls
        ' take as inventarioFisicoId.
        Dim r = PostearJson(Of GenerarConteoDesdePreinventarioRequestDTO, DocumentoIdResponseDTO)(
            "/api/preinventarios/generar-conteo",
            New GenerarConteoDesdePreinventarioRequestDTO With {.PreinventarioId = preinventarioId, .SoloDiferencias = soloDiferencias,
                                                                .Politica = politica, .BloqueaMovimientos = bloqueaMovimientos})
        Return r.DocumentoId
    End Function

    ' Marbetes de un inventario físico para sus etiquetas. Filtros opcionales: rango, solo pendientes
    ' o solo los de re-conteo.
    Public Function ObtenerMarbetesParaEtiquetas(inventarioFisicoId As Long, Optional desde As Integer = 0,
                                                 Optional hasta As Integer = 0, Optional soloPendientes As Boolean = False,
                                                 Optional soloRecuento As Boolean = False) As DataTable
        ' All four filters are always sent. That includes desde=0 and hasta=0 when left at their
        ' defaults, and both flags as True or False, since zero is written like any other number.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
               $"/api/inventario-fisico/{inventarioFisicoId}/etiquetas?desde={desde}&hasta={hasta}&soloPendientes={soloPendientes}&soloRecuento={soloRecuento}"))
    End Function

    Public Function ObtenerParaRecuento(inventarioFisicoId As Long) As DataTable
        ' The inventory id goes in the path, and the marbetes for re-count come back as a raw
        ' table.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/inventario-fisico/{inventarioFisicoId}/recuento"))
    End Function

    ' Reporte de productividad de los contadores del inventario.
    Public Function ObtenerProductividadContadores(inventarioFisicoId As Long) As DataTable
        ' The productivity table is read by inventory id placed in the path.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/inventario-fisico/{inventarioFisicoId}/productividad"))
    End Function

    ' Catálogo de contadores.
    Public Function ObtenerContadores(Optional soloActivos As Boolean = True, Optional almacenId As Integer? = Nothing) As DataTable
        ' soloActivos always leads the query and defaults to True, and almacenId is appended only
        ' when given.
        Dim url As String = $"?soloActivos={soloActivos}" & If(almacenId Is Nothing, "", $"&almacenId={almacenId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/inventario-fisico/contadores{url}"))
    End Function

    Public Function ObtenerAlmacenesContador(contadorId As Integer) As List(Of Integer)
        Dim r = ObtenerJson(Of IdsResponseDTO)($"/api/inventario-fisico/contadores/{contadorId}/almacenes")
        ' A missing reply or a missing Ids list yields an empty list, so callers can iterate
        ' without a null check. Otherwise each id is converted with CInt, which raises an
        ' OverflowException for values beyond the Integer range.
        Return If(r?.Ids Is Nothing, New List(Of Integer), r.Ids.Select(Function(i) CInt(i)).ToList())
    End Function

    ' Alta de un ayudante de conteo (con almacenes y vigencia) o su baja.
    Public Function AltaAyudanteConteo(nombre As String, usuario As String, [password] As String,
                                       vigenciaHasta As Date, almacenIds As List(Of Integer)) As Integer
        ' The name, user, password, vigencia date and almacen list all go in one request. The
        ' returned id is read from DocumentoId and narrowed with CInt.
        Dim r = PostearJson(Of AltaAyudanteConteoRequestDTO, DocumentoIdResponseDTO)("/api/inventario-fisico/ayudantes",
                  New AltaAyudanteConteoRequestDTO With {.Nombre = nombre, .Usuario = usuario, .Password = [password],
                                                         .VigenciaHasta = vigenciaHasta, .AlmacenIds = almacenIds})
        Return CInt(r.DocumentoId)
    End Function

    Public Sub BajaAyudanteConteo(contadorId As Integer)
        ' Only the contador id is sent, and the reply is ignored.
        PostearJson(Of BajaAyudanteConteoRequestDTO, Object)("/api/inventario-fisico/ayudantes/baja",
                  New BajaAyudanteConteoRequestDTO With {.ContadorId = contadorId})
    End Sub

    ' Da de alta a un usuario del sistema como contador.
    Public Function AltaContadorDesdeUsuario(usuarioId As Integer) As Integer
        ' Only the system user id is sent. The id in the reply is narrowed to Integer with CInt.
        Dim r = PostearJson(Of AltaContadorUsuarioRequestDTO, DocumentoIdResponseDTO)(
               "/api/inventario-fisico/contadores/desde-usuario",
               New AltaContadorUsuarioRequestDTO With {.UsuarioId = usuarioId})
        Return CInt(r.DocumentoId)
    End Function

    Public Function GuardarContador(id As Integer, codigo As String, nombre As String, telefono As String,
                                    identificacion As String, observaciones As String, activo As Boolean,
                                    Optional usuarioId As Integer? = Nothing,
                                    Optional esTemporal As Boolean = True,
                                    Optional vigenciaDesde As Date? = Nothing, Optional vigenciaHasta As Date? = Nothing,
                                    Optional almacenIds As List(Of Integer) = Nothing) As Integer
        ' Every field is sent as given, including the optional usuarioId, vigencia dates and
        ' almacenIds, and esTemporal defaults to True. The reply's id is narrowed to Integer with
        ' CInt.
        Dim r = PostearJson(Of ContadorRequestDTO, DocumentoIdResponseDTO)(
               "/api/inventario-fisico/contadores",
               New ContadorRequestDTO With {.Id = id, .Codigo = codigo, .Nombre = nombre, .Telefono = telefono,
                   .Identificacion = identificacion, .Observaciones = observaciones, .Activo = activo,
                   .UsuarioId = usuarioId, .EsTemporal = esTemporal, .VigenciaDesde = vigenciaDesde, .VigenciaHasta = vigenciaHasta,
                   .AlmacenIds = almacenIds})
        Return CInt(r.DocumentoId)
    End Function

    ' ======== REPORTES DE INVENTARIO FÍSICO ========
    ' Diferencias de los marbetes de un inventario.
    Public Function ObtenerDiferenciasInventarioFisico(inventarioFisicoId As Long, Optional soloDiferencias As Boolean = True) As DataTable
        ' Both parameters go in the query rather than the path, unlike the inventario-fisico
        ' reads, and soloDiferencias defaults to True.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/reportes-inventario-fisico/diferencias?inventarioFisicoId={inventarioFisicoId}&soloDiferencias={soloDiferencias}"))
    End Function
    ' Exactitud de inventarios en un periodo.
    Public Function ObtenerExactitudInventario(desde As Date, hasta As Date, Optional almacenId As Integer? = Nothing) As DataTable
        ' The required dates come first, then almacenId only when given.
        ' ObtenerDesempenoContadores builds the identical query for a different route.
        Dim url As String = $"?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" & If(almacenId Is Nothing, "", $"&almacenId={almacenId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/reportes-inventario-fisico/exactitud{url}"))
    End Function
    ' Avance de un inventario físico.
    Public Function ObtenerAvanceInventario(inventarioFisicoId As Long) As DataTable
        ' The inventory id is passed as a query parameter rather than in the path.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/reportes-inventario-fisico/avance?inventarioFisicoId={inventarioFisicoId}"))
    End Function
    ' Desempeño de contadores por periodo.
    Public Function ObtenerDesempenoContadores(desde As Date, hasta As Date, Optional almacenId As Integer? = Nothing) As DataTable
        Dim url As String = $"?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" & If(almacenId Is Nothing, "", $"&almacenId={almacenId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/reportes-inventario-fisico/contadores{url}"))
    End Function
    ' Artículos reincidentes con diferencias en el periodo.
    Public Function ObtenerArticulosReincidentes(desde As Date, hasta As Date, Optional minimoVeces As Integer = 2, Optional almacenId As Integer? = Nothing) As DataTable
        ' minimoVeces defaults to 2 and is always sent, between the dates and the optional
        ' almacenId.
        Dim url As String = $"?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&minimoVeces={minimoVeces}" & If(almacenId Is Nothing, "", $"&almacenId={almacenId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/reportes-inventario-fisico/reincidentes{url}"))
    End Function

    ' Sugerencia de artículos de alta rotación.
    Public Function SugerirAltaRotacion(almacenId As Integer, dias As Integer, minimoMovimientos As Integer) As DataTable
        ' The minimoMovimientos argument travels under the shorter name minimo in the query, and
        ' all three values are required.
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/inventario-fisico/sugerir-rotacion?almacenId={almacenId}&dias={dias}&minimo={minimoMovimientos}"))
    End Function
    ' Asigna una clasificación a varios artículos.
    Public Function ClasificarArticulos(articuloIds As List(Of Integer), clasificacion As String, usuarioId As Integer) As Integer
        ' The list and the clasificacion are sent together, and the integer read back from
        ' DocumentoId is narrowed with CInt.
        Dim r = PostearJson(Of ClasificarArticulosRequestDTO, DocumentoIdResponseDTO)(
              "/api/inventario-fisico/clasificar",
              New ClasificarArticulosRequestDTO With {.ArticuloIds = articuloIds, .Clasificacion = clasificacion, .UsuarioId = usuarioId})
        Return CInt(r.DocumentoId)
    End Function

    ' ======== CICLOS DE CONTEO PERIÓDICO ========
    ' Plan por almacén: línea o clasificación, cada cuántos meses y qué día del mes.
    Public Function ObtenerCiclosConteo(Optional almacenId As Integer? = Nothing) As DataTable
        ' With no almacenId the whole plan list is requested, with no query string.
        Dim url As String = If(almacenId Is Nothing, "", $"?almacenId={almacenId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/inventario-fisico/ciclos{url}"))
    End Function
    Public Function GuardarCicloConteo(id As Integer, almacenId As Integer, lineaId As Integer?, clasificacion As String,
                                       frecuenciaMeses As Integer, diaDelMes As Integer, activo As Boolean) As Integer
        ' lineaId is nullable and sent as given, alongside the clasificacion text and the schedule
        ' values. The saved cycle id comes back narrowed with CInt.
        Dim r = PostearJson(Of CicloConteoRequestDTO, DocumentoIdResponseDTO)(
                 "/api/inventario-fisico/ciclos",
                 New CicloConteoRequestDTO With {.Id = id, .AlmacenId = almacenId, .LineaId = lineaId, .Clasificacion = clasificacion,
                                                 .FrecuenciaMeses = frecuenciaMeses, .DiaDelMes = diaDelMes, .Activo = activo})
        Return CInt(r.DocumentoId)
    End Function
    Public Function EjecutarCicloConteo(cicloId As Integer, sucursalId As Integer, usuarioId As Integer) As Long
        ' Returns the reply's id as a Long, the same type IniciarInventarioFisico returns.
        Dim r = PostearJson(Of EjecutarCicloRequestDTO, DocumentoIdResponseDTO)(
               "/api/inventario-fisico/ciclos/ejecutar",
               New EjecutarCicloRequestDTO With {.CicloId = cicloId, .SucursalId = sucursalId, .UsuarioId = usuarioId})
        Return r.DocumentoId
    End Function

    ' Agrega un marbete manual para un artículo.
    Public Function AgregarMarbeteManual(inventarioFisicoId As Long, articuloId As Integer) As Long
        ' Returns the reply's id as a Long, the type ObtenerMarbetePorId and CapturarMarbete take
        ' for marbeteId.
        Dim r = PostearJson(Of AgregarMarbeteManualRequestDTO, DocumentoIdResponseDTO)(
               "/api/inventario-fisico/marbete/manual",
               New AgregarMarbeteManualRequestDTO With {.InventarioFisicoId = inventarioFisicoId, .ArticuloId = articuloId})
        Return r.DocumentoId
    End Function
    ' Captura la cantidad contada de un marbete.
    Public Sub CapturarMarbete(marbeteId As Long, cantidadContada As Decimal, usuarioId As Integer)
        ' Sends the counted quantity with the user, and the reply is ignored.
        PostearJson(Of CapturarMarbeteRequestDTO, Object)(
               "/api/inventario-fisico/marbete/capturar",
               New CapturarMarbeteRequestDTO With {.MarbeteId = marbeteId, .CantidadContada = cantidadContada, .UsuarioId = usuarioId})
    End Sub
    ' Marbete del inventario por su número.
    Public Function BuscarMarbetePorNumero(inventarioFisicoId As Long, numeroMarbete As Integer) As MarbeteDTO
        ' Uses ObtenerJsonOPcional rather than ObtenerJson and returns a typed MarbeteDTO instead
        ' of a DataTable.
        Return ObtenerJsonOPcional(Of MarbeteDTO)($"/api/inventario-fisico/{inventarioFisicoId}/marbete/por-numero/{numeroMarbete}")
    End Function
    Public Function ObtenerMarbetePorId(marbeteId As Long) As MarbeteDTO
        ' Same typed lookup as BuscarMarbetePorNumero, but keyed by the marbete id alone.
        Return ObtenerJsonOPcional(Of MarbeteDTO)($"/api/inventario-fisico/marbete/{marbeteId}")
    End Function

    Public Function ObtenerMarbetes(inventarioFisicoId As Long) As DataTable
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)(
               $"/api/inventario-fisico/{inventarioFisicoId}/marbetes"))
    End Function

    Public Function ObtenerInventariosFisicos(Optional almacenId As Integer? = Nothing) As DataTable
        ' almacenId is the only possible parameter, so the route has either no query or one that
        ' starts with ?.
        Dim url As String = If(almacenId Is Nothing, "", $"?almacenId={almacenId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/inventario-fisico{url}"))
    End Function

    '' Cierra el inventario físico. Regresa la lista de ids que devuelve el servidor.
    Public Function CerrarInventarioFisico(inventarioFisicoId As Long, usuarioId As Integer) As List(Of Long)
        ' The reply's Ids list is returned as received, without the empty-list fallback used by
        ' ObtenerAlmacenesContador.
        Dim r = PostearJson(Of CerrarInventarioFisicoRequestDTO, IdsResponseDTO)(
               "/api/inventario-fisico/cerrar",
               New CerrarInventarioFisicoRequestDTO With {.InventarioFisicoId = inventarioFisicoId, .UsuarioId = usuarioId})
        Return r.Ids
    End Function

    '---- Reportes de inventario (tablas crudas vía DataTableJson) ----
    Public Function ObtenerExistenciaCostoPorSucursal(Optional sucursalId As Integer? = Nothing) As DataTable
        ' sucursalId is the only parameter, so the query is either empty or starts with ?.
        Dim url As String = If(sucursalId Is Nothing, "", $"?sucursalId={sucursalId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/reportes-inventario/existencia-costo-sucursal{url}"))
    End Function

    Public Function ObtenerExistenciaCostoPorAlmacen(Optional almacenId As Integer? = Nothing) As DataTable
        ' Same single optional filter pattern as the sucursal report, keyed by almacenId.
        Dim url As String = If(almacenId Is Nothing, "", $"?almacenId={almacenId.Value}")
        Return DataTableJson.DeJson(ObtenerJson(Of DataTableJsonDTO)($"/api/reportes-inventario/existencia-costo-almacen{url}"))
    End Function

End Module
