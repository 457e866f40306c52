''' <summary>Las llamadas de las pantallas de facturacion, compras y CxC/CxP que no tenia ninguna pieza de ClienteApi.</summary>
Partial Public Module ClienteApi

#Region "Timbres y cancelaciones"

    Public Function ObtenerTimbresResumen() As DataTable
        Return ApiTabla("/api/timbres/resumen")
    End Function

    Public Function ObtenerTimbresLotes() As DataTable
        Return ApiTabla("/api/timbres/lotes")
    End Function

    ''' <summary>Consumo de timbres del periodo; empresaId 0 y los textos vacios no filtran.</summary>
    Public Function ObtenerTimbresConsumo(desde As Date, hasta As Date, empresaId As Integer, operacion As String, resultado As String) As DataTable
        Dim ruta = $"/api/timbres/consumo?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If empresaId > 0 Then ruta &= $"&empresaId={empresaId}"
        If Not String.IsNullOrEmpty(operacion) Then ruta &= "&operacion=" & Uri.EscapeDataString(operacion)
        If Not String.IsNullOrEmpty(resultado) Then ruta &= "&resultado=" & Uri.EscapeDataString(resultado)
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerCancelacionesCfdi(desde As Date, hasta As Date, filtro As String, sucursalId As Integer?) As DataTable
        Dim ruta = $"/api/auditoria/cancelaciones-cfdi?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&filtro={Uri.EscapeDataString(If(filtro, ""))}"
        If sucursalId.HasValue Then ruta &= $"&sucursalId={sucursalId.Value}"
        Return ApiTabla(ruta)
    End Function

#End Region

#Region "Reglas de retencion"

    Public Function ObtenerReglasRetencion() As DataTable
        Return ApiTabla("/api/fiscal/retenciones")
    End Function

    ''' <summary>Guarda la regla y devuelve su id.</summary>
    Public Function GuardarReglaRetencion(regla As RetencionesPos.ReglaRetencionDTO) As Integer
        Return If(PostearJson(Of RetencionesPos.ReglaRetencionDTO, IdResponseDTO)("/api/fiscal/retenciones/guardar", regla)?.Id, 0)
    End Function

    Public Function EvaluarRetencion(consulta As RetencionesPos.ConsultaRetencionDTO) As RetencionesPos.ResultadoRetencionDTO
        Return PostearJson(Of RetencionesPos.ConsultaRetencionDTO, RetencionesPos.ResultadoRetencionDTO)("/api/fiscal/retenciones/evaluar", consulta)
    End Function

#End Region

#Region "Reportes de compras y cobranza"

    Public Function ObtenerProveedoresParaCombo() As DataTable
        Return ApiTabla("/api/cxp/proveedores-para-combo")
    End Function

    ''' <summary>Antiguedad de saldos a proveedor al corte; sin proveedor, de todos.</summary>
    Public Function ObtenerReporteAntiguedadSaldosProveedor(corte As Date, proveedorId As Integer?) As DataTable
        Dim ruta = $"/api/compras/reportes/antiguedad-saldos?corte={corte:yyyy-MM-dd}"
        If proveedorId.HasValue Then ruta &= $"&proveedorId={proveedorId.Value}"
        Return ApiTabla(ruta)
    End Function

    ''' <summary>reporte es por-entidad, consecutivo, movimientos o anticipos, como las rutas del servidor.</summary>
    Public Function ObtenerReporteCobranza(reporte As String, familia As FamiliaCobranza, desde As Date, hasta As Date, entidadId As Integer?) As DataTable
        Dim ruta = $"/api/cobranza/reporte/{reporte}?familia={NombreFamilia(familia)}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If entidadId.HasValue Then ruta &= $"&entidadId={entidadId.Value}"
        Return ApiTabla(ruta)
    End Function

    ''' <summary>A que documentos se aplico el anticipo.</summary>
    Public Function ObtenerDetalleAplicacionAnticipo(anticipoId As Long, familia As FamiliaCobranza) As DataTable
        Return ApiTabla($"/api/cobranza/anticipo/{anticipoId}/aplicaciones?familia={NombreFamilia(familia)}")
    End Function

    Private Function NombreFamilia(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor, "PROVEEDOR", "CLIENTE")
    End Function

#End Region

#Region "Casillas iniciales"

    ''' <summary>Lo decidido para cada casilla ("Formulario.campo" a marcada o no).</summary>
    Public Function ObtenerValoresCasillasIniciales() As Dictionary(Of String, Boolean)
        Return ObtenerJson(Of Dictionary(Of String, Boolean))("/api/sistema/casillas-iniciales/valores")
    End Function

    Public Function ObtenerCasillasIniciales() As List(Of CasillaInicialDTO)
        Return If(ObtenerJson(Of List(Of CasillaInicialDTO))("/api/sistema/casillas-iniciales"), New List(Of CasillaInicialDTO))
    End Function

    Public Sub GuardarCasillaInicial(clave As String, valor As Boolean?)
        PostearJson(Of GuardarCasillaInicialDTO, Object)("/api/sistema/casillas-iniciales", New GuardarCasillaInicialDTO With {.Clave = clave, .Valor = valor})
    End Sub

#End Region

#Region "Proveedores"

    Public Function ObtenerProveedorDetalle(proveedorId As Integer) As DataTable
        Return ApiTabla($"/api/proveedores/{proveedorId}/detalle")
    End Function

    ''' <summary>Otro proveedor de la empresa o un cliente con el mismo RFC.</summary>
    Public Function ValidarRfcDuplicadoProveedor(rfc As String, idExcluir As Integer, empresaId As Integer) As ProveedorRfcDuplicadoDTO
        Return PostearJson(Of ValidarRfcProveedorRequestDTO, ProveedorRfcDuplicadoDTO)("/api/proveedores/validar-rfc-duplicado",
            New ValidarRfcProveedorRequestDTO With {.Rfc = rfc, .IdExcluir = idExcluir, .EmpresaId = empresaId})
    End Function

    Public Function GuardarProveedor(dto As ProveedorGuardarDTO) As GuardarProveedorResponseDTO
        Return PostearJson(Of ProveedorGuardarDTO, GuardarProveedorResponseDTO)("/api/proveedores/guardar", dto)
    End Function

    Private Class CodigoSugeridoDTO
        Public Property Codigo As String
    End Class

    ''' <summary>El siguiente codigo libre del catalogo (clientes, proveedores, articulos...) en la empresa de la sesion.</summary>
    Public Function ObtenerCodigoSugerido(catalogo As String) As String
        Return ObtenerJson(Of CodigoSugeridoDTO)("/api/codigos/siguiente?catalogo=" & Uri.EscapeDataString(catalogo))?.Codigo
    End Function

#End Region

#Region "CFDI: correo e impresion"

    Public Function ObtenerDatosCorreoCfdi(documentoId As Long) As CorreoSalidaPos.DatosCorreoCfdiDTO
        Return ObtenerJson(Of CorreoSalidaPos.DatosCorreoCfdiDTO)($"/api/facturacion/{documentoId}/correo")
    End Function

    Public Function EnviarCfdiPorCorreo(documentoId As Long, req As CorreoSalidaPos.EnviarCfdiCorreoRequestDTO) As CorreoSalidaPos.ResultadoCorreoDTO
        Return PostearJson(Of CorreoSalidaPos.EnviarCfdiCorreoRequestDTO, CorreoSalidaPos.ResultadoCorreoDTO)($"/api/facturacion/{documentoId}/enviar-correo", req)
    End Function

    Public Function ObtenerCfdiPdf(documentoId As Long) As Byte()
        Return ObtenerPdf($"/api/facturacion/{documentoId}/cfdi-pdf", "Este CFDI no tiene PDF.")
    End Function

    Public Function ObtenerFormatoImpresionCfdi(documentoId As Long, cajaId As Integer?) As FormatoImpresionDTO
        Return ObtenerJson(Of FormatoImpresionDTO)($"/api/facturacion/{documentoId}/formato-impresion" & If(cajaId.HasValue, $"?cajaId={cajaId.Value}", ""))
    End Function

    ''' <summary>Manda la factura en carta a la impresora de hojas del servidor; devuelve su aviso.</summary>
    Public Function ImprimirFacturaCartaEnServidor(documentoId As Long) As String
        Return PostearJson(Of Object, ResultadoSimpleDTO)($"/api/facturacion/{documentoId}/imprimir-carta", Nothing)?.Mensaje
    End Function

    Public Function ObtenerTicketCfdi(documentoId As Long) As TicketCfdiDTO
        Return ObtenerJson(Of TicketCfdiDTO)($"/api/facturacion/{documentoId}/cfdi-ticket")
    End Function

    ''' <summary>Anota que esta terminal imprimio la factura en el formato dado.</summary>
    Public Sub RegistrarImpresionCfdi(documentoId As Long, formato As String)
        PostearJson(Of ImpresionesCfdiPos.RegistrarImpresionRequestDTO, Object)($"/api/facturacion/{documentoId}/impreso",
            New ImpresionesCfdiPos.RegistrarImpresionRequestDTO With {.Formato = formato, .Equipo = Environment.MachineName})
    End Sub

#End Region

#Region "Fotos de la camara del ticket"

    Public Function ObtenerFotosDocumento(documentoId As Long) As List(Of VideoPos.FotoDocumentoDTO)
        Return If(ObtenerJson(Of List(Of VideoPos.FotoDocumentoDTO))($"/api/video/documentos/{documentoId}/fotos"), New List(Of VideoPos.FotoDocumentoDTO))
    End Function

    Public Function JpgFotoDocumento(fotoId As Long) As Byte()
        Return ObtenerPdf($"/api/video/fotos/{fotoId}", "No se pudo traer la foto.")
    End Function

    Public Function ObtenerConfigVideo() As VideoPos.ConfigVideoDTO
        Return ObtenerJson(Of VideoPos.ConfigVideoDTO)("/api/video/config")
    End Function

    ''' <summary>El clip del grabador alrededor de la foto (MP4).</summary>
    Public Function VideoDeFotoTicket(fotoId As Long) As Byte()
        Return ObtenerPdf($"/api/video/fotos/{fotoId}/video", "No se pudo traer el video.")
    End Function

#End Region

#Region "Reportes de compras"

    Public Function ObtenerReporteComprasPorProveedor(desde As Date, hasta As Date, proveedorId As Integer?) As DataTable
        Dim ruta = $"/api/compras/reportes/por-proveedor?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If proveedorId.HasValue Then ruta &= $"&proveedorId={proveedorId.Value}"
        Return ApiTabla(ruta)
    End Function

    ''' <summary>filtro busca en el codigo o la descripcion del articulo; vacio, todos.</summary>
    Public Function ObtenerReporteComprasPorArticulo(desde As Date, hasta As Date, filtro As String) As DataTable
        Return ApiTabla($"/api/compras/reportes/por-articulo?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&filtro={Uri.EscapeDataString(If(filtro, ""))}")
    End Function

    ''' <summary>modo es SURTIR o FACTURAR.</summary>
    Public Function ObtenerReportePendientesCompra(modo As String, proveedorId As Integer?) As DataTable
        Dim ruta = "/api/compras/reportes/pendientes?modo=" & Uri.EscapeDataString(modo)
        If proveedorId.HasValue Then ruta &= $"&proveedorId={proveedorId.Value}"
        Return ApiTabla(ruta)
    End Function

#End Region

#Region "Complementos de pago y cancelacion fiscal"

    Public Function ObtenerCobrosPorComplementarPago(sucursalId As Integer?, desde As Date, hasta As Date) As DataTable
        Dim ruta = $"/api/facturacion/cobros-por-complementar-pago?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If sucursalId.HasValue Then ruta &= $"&sucursalId={sucursalId.Value}"
        Return ApiTabla(ruta)
    End Function

    Public Function TimbrarComplementoPago(documentoCobroId As Long, usuarioId As Integer) As FacturacionElectronicaPos.ResultadoTimbradoDTO
        Return PostearJson(Of TimbrarComplementoPagoRequestDTO, FacturacionElectronicaPos.ResultadoTimbradoDTO)("/api/facturacion/timbrar-complemento-pago",
            New TimbrarComplementoPagoRequestDTO With {.DocumentoCobroId = documentoCobroId, .UsuarioId = usuarioId})
    End Function

    ''' <summary>tipo es VENTA, CARTA_PORTE o NOMINA; id el del documento, la carta porte o el recibo.</summary>
    Public Function CancelacionFiscalFicha(tipo As String, id As Long) As FichaCancelacionDTO
        Return ObtenerJson(Of FichaCancelacionDTO)($"/api/fiscal/cancelacion/ficha?tipo={Uri.EscapeDataString(tipo)}&id={id}")
    End Function

    Public Function CancelacionFiscalSustitutos(tipo As String, id As Long) As List(Of CandidatoSustitutoDTO)
        Return If(ObtenerJson(Of List(Of CandidatoSustitutoDTO))($"/api/fiscal/cancelacion/sustitutos?tipo={Uri.EscapeDataString(tipo)}&id={id}"), New List(Of CandidatoSustitutoDTO))
    End Function

    Public Function CancelacionFiscalVerificarSustituto(tipo As String, id As Long, uuid As String) As SustitutoCancelacionDTO
        Return PostearJson(Of VerificarSustitutoRequestDTO, SustitutoCancelacionDTO)("/api/fiscal/cancelacion/verificar-sustituto",
            New VerificarSustitutoRequestDTO With {.Tipo = tipo, .Id = id, .Uuid = uuid})
    End Function

    ''' <summary>ficha: la autorizacion del supervisor que pide cancelar una venta (Nothing en los demas).</summary>
    Public Function CancelacionFiscalCancelar(tipo As String, id As Long, motivo As String, uuidSustitucion As String, ficha As String) As ResultadoCancelacionFiscalDTO
        Return PostearJson(Of CancelarFiscalRequestDTO, ResultadoCancelacionFiscalDTO)("/api/fiscal/cancelacion/cancelar",
            New CancelarFiscalRequestDTO With {.Tipo = tipo, .Id = id, .Motivo = motivo, .UuidSustitucion = uuidSustitucion,
                                               .UsuarioId = Sesion.UsuarioActualID, .Ficha = ficha})
    End Function

#End Region

#Region "Cronograma de cobros y pagos"

    ''' <summary>modulo es cxc (cobros) o cxp (pagos).</summary>
    Public Function ObtenerCronograma(modulo As String, desde As Date, hasta As Date, incluirAtrasados As Boolean) As CronogramaDTO
        Return ObtenerJson(Of CronogramaDTO)($"/api/cronograma/{Uri.EscapeDataString(modulo)}?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&atrasados={incluirAtrasados.ToString().ToLowerInvariant()}")
    End Function

    ''' <summary>Mueve la fecha prometida del documento; fecha Nothing la regresa a su vencimiento.</summary>
    Public Function ReprogramarCobroPago(modulo As String, documentoId As Long, fecha As Date?, nota As String) As CronogramaItemDTO
        Return PostearJson(Of ReprogramarRequestDTO, CronogramaItemDTO)($"/api/cronograma/{Uri.EscapeDataString(modulo)}/reprogramar",
            New ReprogramarRequestDTO With {.DocumentoId = documentoId, .Fecha = fecha, .Nota = If(nota, "")})
    End Function

    Public Function ObtenerHistorialCronograma(modulo As String, documentoId As Long) As List(Of CronogramaMovimientoDTO)
        Return If(ObtenerJson(Of List(Of CronogramaMovimientoDTO))($"/api/cronograma/{Uri.EscapeDataString(modulo)}/{documentoId}/historial"), New List(Of CronogramaMovimientoDTO))
    End Function

#End Region

#Region "Devoluciones a proveedor"

    Public Function ObtenerDevolucionesDeCompra(compraId As Long) As DataTable
        Return ApiTabla($"/api/devoluciones-compras/compra/{compraId}/devoluciones")
    End Function

    ''' <summary>Cancela una devolucion a proveedor; devuelve el id de la cancelacion.</summary>
    Public Function CancelarDevolucionCompra(devolucionId As Long, motivo As String) As Long
        Return If(PostearJson(Of CancelarConMotivoRequestDTO, DocumentoIdResponseDTO)("/api/devoluciones-compras/cancelar", New CancelarConMotivoRequestDTO With {
            .DocumentoId = devolucionId, .UsuarioId = Sesion.UsuarioActualID, .Motivo = motivo})?.DocumentoId, 0L)
    End Function

    ''' <summary>El tipo de documento por su codigo (CS0201, VS0101...).</summary>
    Public Function ObtenerTipoDocumento(codigo As String) As TipoDocumentoInfo
        Return ObtenerJson(Of TipoDocumentoInfo)("/api/documentos/tipo-documento/" & Uri.EscapeDataString(codigo))
    End Function

#End Region

#Region "Resumen antes de timbrar y catalogos del SAT"

    ''' <summary>Las filas (clave, descripcion) de un catalogo del SAT (cat_sat_forma_pago, cat_sat_regimen_fiscal...).</summary>
    Public Function ObtenerCatalogoSatCombo(tabla As String) As DataTable
        Return ApiTabla("/api/catalogos/sat-combo/" & Uri.EscapeDataString(tabla))
    End Function

    Public Function ObtenerResumenTimbrado(documentoId As Long) As FacturacionElectronicaPos.ResumenTimbradoDTO
        Return ObtenerJson(Of FacturacionElectronicaPos.ResumenTimbradoDTO)($"/api/facturacion/{documentoId}/resumen-timbrado")
    End Function

    ''' <summary>Las ultimas compras de un articulo, hasta tope renglones.</summary>
    Public Function ObtenerUltimasComprasArticulo(articuloId As Integer, tope As Integer) As DataTable
        Return ApiTabla($"/api/compras/articulo/{articuloId}/ultimas?tope={tope}")
    End Function

#End Region

#Region "Cobranza y pagos a proveedor"

    Public Function ObtenerDocumentosAbiertosCliente(clienteId As Integer) As List(Of DocumentoAbiertoDTO)
        Return ObtenerJson(Of List(Of DocumentoAbiertoDTO))($"/api/cxc/documentos-abiertos/{clienteId}")
    End Function

    Public Function ObtenerDocumentosAbiertosProveedor(proveedorId As Integer) As List(Of DocumentoAbiertoDTO)
        Return ObtenerJson(Of List(Of DocumentoAbiertoDTO))($"/api/cxp/documentos-abiertos/{proveedorId}")
    End Function

    Public Function ObtenerFormasPagoContadoParaCombo() As DataTable
        Return ApiTabla("/api/cxc/formas-pago-contado-para-combo")
    End Function

    Public Function ObtenerRepositoriosParaCombo() As DataTable
        Return ApiTabla("/api/cxc/repositorios-para-combo")
    End Function

    ''' <summary>Registra el cobro y devuelve el id del documento (recibo).</summary>
    Friend Function RegistrarCobro(clienteId As Integer, sucursalId As Integer, usuarioId As Integer, pagos As List(Of PagoDTO),
                                   aplicaciones As List(Of AplicacionDTO), cajaSesionId As Long?, repositorioId As Integer?,
                                   cuentaContableId As Integer?, fueraDelSistema As Boolean) As Long
        Return ApiPost(Of DocumentoIdResponseDTO)("/api/cxc/cobro", New With {
            .ClienteId = clienteId, .SucursalId = sucursalId, .UsuarioId = usuarioId, .Pagos = pagos, .Aplicaciones = aplicaciones,
            .CajaSesionId = cajaSesionId, .RepositorioFinancieroId = repositorioId, .CuentaContableCxCId = cuentaContableId,
            .FueraDelSistema = fueraDelSistema}).DocumentoId
    End Function

    ''' <summary>Registra el pago al proveedor y devuelve el id del documento.</summary>
    Friend Function RegistrarPagoProveedor(proveedorId As Integer, sucursalId As Integer, repositorioId As Integer?, usuarioId As Integer,
                                           aplicaciones As List(Of AplicacionDTO), concepto As String, cuentaContableId As Integer?,
                                           cajaSesionId As Long?, fueraDelSistema As Boolean) As Long
        Return ApiPost(Of DocumentoIdResponseDTO)("/api/cxp/pago", New With {
            .ProveedorId = proveedorId, .SucursalId = sucursalId, .RepositorioFinancieroId = repositorioId, .UsuarioId = usuarioId,
            .Aplicaciones = aplicaciones, .Concepto = concepto, .CuentaContableCxPId = cuentaContableId, .CajaSesionId = cajaSesionId,
            .FueraDelSistema = fueraDelSistema}).DocumentoId
    End Function

    ''' <summary>Cierra sin dinero lo aplicado a cada documento; devuelve los documentos de ajuste.</summary>
    Friend Function RegistrarAjusteSaldoLote(esProveedor As Boolean, entidadId As Integer, sucursalId As Integer, usuarioId As Integer,
                                             aplicaciones As List(Of AplicacionDTO), concepto As String) As List(Of Long)
        Dim r = ApiPost(Of System.Text.Json.JsonElement)("/api/cobranza/ajuste-saldo/lote", New With {
            .Familia = If(esProveedor, "PROVEEDOR", "CLIENTE"), .EntidadId = entidadId, .SucursalId = sucursalId,
            .UsuarioId = usuarioId, .Aplicaciones = aplicaciones, .Concepto = concepto})
        Return r.GetProperty("documentoIds").EnumerateArray().Select(Function(x) x.GetInt64()).ToList()
    End Function

    ''' <summary>Cargo manual a un cliente o a un proveedor; devuelve el id del documento.</summary>
    Public Function RegistrarCargo(familia As FamiliaCobranza, entidadId As Integer, sucursalId As Integer, usuarioId As Integer,
                                   importe As Decimal, concepto As String, fecha As Date?, vence As Date?) As Long
        Return ApiPost(Of DocumentoIdResponseDTO)(If(familia = FamiliaCobranza.Proveedor, "/api/cxp/cargo", "/api/cxc/cargo"),
            New RegistrarCargoRequestDTO With {.EntidadId = entidadId, .SucursalId = sucursalId, .UsuarioId = usuarioId,
                .Importe = importe, .Concepto = concepto, .Fecha = fecha, .FechaVencimiento = vence}).DocumentoId
    End Function

    ''' <summary>El estado de cuenta en arbol (una fila por documento y sus movimientos).</summary>
    Public Function ObtenerEstadoCuentaTercero(familia As FamiliaCobranza, entidadId As Integer, soloConSaldo As Boolean,
                                               desde As Date?, hasta As Date?, texto As String) As DataTable
        Dim ruta = $"/api/cobranza/estado-cuenta?familia={NombreFamilia(familia)}&entidadId={entidadId}&soloConSaldo={soloConSaldo.ToString().ToLowerInvariant()}"
        If desde.HasValue Then ruta &= $"&desde={desde.Value:yyyy-MM-dd}"
        If hasta.HasValue Then ruta &= $"&hasta={hasta.Value:yyyy-MM-dd}"
        If Not String.IsNullOrEmpty(texto) Then ruta &= "&texto=" & Uri.EscapeDataString(texto)
        Return ApiTabla(ruta)
    End Function

    ''' <summary>Devuelve un cheque de un cobro o pago: cancela su aplicacion y carga la comision.</summary>
    Public Function RegistrarChequeDevuelto(familia As FamiliaCobranza, documentoDineroId As Long, usuarioId As Integer, motivo As String,
                                            comision As Decimal, cajaSesionId As Long?, repositorioComisionId As Integer?) As Long
        Return ApiPost(Of DocumentoIdResponseDTO)("/api/cobranza/cheque-devuelto", New With {
            .Familia = NombreFamilia(familia), .DocumentoDineroId = documentoDineroId, .UsuarioId = usuarioId, .Motivo = motivo,
            .Comision = comision, .CajaSesionId = cajaSesionId, .RepositorioComisionId = repositorioComisionId}).DocumentoId
    End Function

    ''' <summary>Los abonos (cobros o pagos) de la familia, para elegir el del cheque devuelto.</summary>
    Public Function ObtenerAbonos(familia As FamiliaCobranza, entidadId As Integer?, desde As Date, hasta As Date) As DataTable
        Dim ruta = $"/api/cobranza/abonos?familia={NombreFamilia(familia)}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If entidadId.HasValue Then ruta &= $"&entidadId={entidadId.Value}"
        Return ApiTabla(ruta)
    End Function

#End Region

#Region "Captura de compras"

    ''' <summary>Registra (o, con ModificarDocumentoId, cambia) un documento de compra; devuelve su id.</summary>
    Public Function RegistrarCompra(req As RegistrarCompraRequestDTO) As Long
        Return ApiPost(Of DocumentoIdResponseDTO)("/api/documentos/compra", req).DocumentoId
    End Function

    ''' <summary>Los renglones de un documento que aun no se jalan a otro (pedido, orden de entrada).</summary>
    Public Function ObtenerLineasDisponiblesParaJalar(documentoId As Long) As List(Of LineaDocumentoDisponibleDTO)
        Return ObtenerJson(Of List(Of LineaDocumentoDisponibleDTO))($"/api/compras/lineas-disponibles/{documentoId}")
    End Function

#End Region

#Region "Descarga masiva del SAT"

    ''' <summary>La e.firma registrada de la empresa (Nothing si no hay).</summary>
    Public Function ObtenerEfirmaRegistrada() As EfirmaRegistradaPos.EfirmaDTO
        Return ObtenerJson(Of EfirmaRegistradaPos.EfirmaDTO)("/api/sat/efirma")
    End Function

    Public Function SolicitarDescargaSat(req As SolicitarDescargaSatRequestDTO) As DescargaSatPos.SolicitudDTO
        Return PostearJson(Of SolicitarDescargaSatRequestDTO, DescargaSatPos.SolicitudDTO)("/api/sat/descarga/solicitar", req)
    End Function

    Public Function VerificarDescargaSat(req As VerificarDescargaSatRequestDTO) As DescargaSatPos.VerificacionDTO
        Return PostearJson(Of VerificarDescargaSatRequestDTO, DescargaSatPos.VerificacionDTO)("/api/sat/descarga/verificar", req)
    End Function

    Public Function DescargarPaqueteSat(req As PaqueteDescargaSatRequestDTO) As PaqueteDescargaSatResponseDTO
        Return PostearJson(Of PaqueteDescargaSatRequestDTO, PaqueteDescargaSatResponseDTO)("/api/sat/descarga/paquete", req)
    End Function

    ''' <summary>Guarda los paquetes en el archivo de CFDI de la empresa y cierra la solicitud que los pidio.</summary>
    Public Function GuardarPaquetesSat(idSolicitud As String, paquetesBase64 As List(Of String), rfcPropio As String) As ArchivoCfdiPos.ResumenGuardadoDTO
        Return ApiPost(Of ArchivoCfdiPos.ResumenGuardadoDTO)("/api/sat/archivo/guardar", New With {
            .IdSolicitud = idSolicitud, .PaquetesBase64 = paquetesBase64, .RfcPropio = rfcPropio})
    End Function

    ''' <summary>Los CFDI guardados del periodo; tipo EMITIDO, RECIBIDO o vacio para ambos.</summary>
    Public Function ListarArchivoCfdi(desde As Date, hasta As Date, tipo As String) As List(Of ArchivoCfdiPos.CfdiGuardadoDTO)
        Return ObtenerJson(Of List(Of ArchivoCfdiPos.CfdiGuardadoDTO))(
            $"/api/sat/archivo?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&tipo={Uri.EscapeDataString(If(tipo, ""))}")
    End Function

#End Region

#Region "Variaciones de costo"

    ''' <summary>Los renglones cuyo costo se aleja del de la ultima compra (vacio si ninguno).</summary>
    Public Function EvaluarVariacionCosto(tipoCodigo As String, sucursalId As Integer, cajaSesionId As Long?, lineas As List(Of LineaCompraDTO)) As List(Of VariacionCostoDTO)
        Return If(ApiPost(Of List(Of VariacionCostoDTO))("/api/compras/variacion-costo", New With {
            .TipoDocumentoCodigo = tipoCodigo, .SucursalId = sucursalId, .CajaSesionId = cajaSesionId, .Lineas = lineas}), New List(Of VariacionCostoDTO)())
    End Function

#End Region

#Region "Pedidos por bajo stock"

    ''' <summary>Recalcula los puntos de reorden de todos los articulos antes de listar.</summary>
    Public Sub ActualizarCalculosBajoStock()
        PostearJson(Of Object, ReordenResultadoDTO)("/api/compras/bajo-stock/actualizar", Nothing)
    End Sub

    ''' <summary>Los articulos bajo su minimo, por proveedor; almacen y proveedor 0 no filtran.</summary>
    Public Function ObtenerPedidosBajoStock(almacenId As Integer, proveedorId As Integer, soloSinExistencia As Boolean, diasCritico As Integer) As PedidosBajoStockDTO
        Return ObtenerJson(Of PedidosBajoStockDTO)($"/api/compras/bajo-stock?almacenId={almacenId}&proveedorId={proveedorId}" &
                                                   $"&soloSinExistencia={soloSinExistencia.ToString().ToLowerInvariant()}&diasCritico={diasCritico}")
    End Function

    ''' <summary>Un pedido a proveedor por cada proveedor de la seleccion.</summary>
    Public Function GenerarPedidosBajoStock(sucursalId As Integer, almacenId As Integer, seleccion As List(Of SeleccionBajoStockDTO)) As ResumenPedidosBajoStockDTO
        Return PostearJson(Of GenerarPedidosBajoStockRequestDTO, ResumenPedidosBajoStockDTO)("/api/compras/bajo-stock/generar",
            New GenerarPedidosBajoStockRequestDTO With {.SucursalId = sucursalId, .AlmacenId = almacenId, .UsuarioId = Sesion.UsuarioActualID, .Seleccion = seleccion})
    End Function

#End Region

#Region "Facturar documentos capturados"

    ''' <summary>Los documentos del periodo que aun no tienen CFDI; sucursal Nothing = todas.</summary>
    Public Function ObtenerDocumentosPorFacturar(sucursalId As Integer?, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/facturacion/documentos-por-facturar?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" &
                        If(sucursalId.HasValue, $"&sucursalId={sucursalId.Value}", ""))
    End Function

    ''' <summary>El tope de pago en efectivo por factura (0 = sin tope).</summary>
    Public Function LimiteEfectivoFactura() As Decimal
        Return ObtenerJson(Of LimiteEfectivoFacturaDTO)("/api/facturacion/limite-efectivo").Limite
    End Function

    ''' <summary>Pone al documento el cliente a quien se factura; devuelve su nombre.</summary>
    Public Function CambiarClienteDocumento(documentoId As Long, clienteId As Integer, usuarioId As Integer) As String
        Return PostearJson(Of CambiarClienteDocumentoRequestDTO, CambiarClienteDocumentoResponseDTO)($"/api/facturacion/{documentoId}/cliente",
            New CambiarClienteDocumentoRequestDTO With {.ClienteId = clienteId, .UsuarioId = usuarioId})?.Cliente
    End Function

    ''' <summary>Cambia el uso del CFDI del documento; devuelve el que quedo.</summary>
    Public Function CambiarUsoCfdi(documentoId As Long, usoCfdi As String, usuarioId As Integer) As String
        Return PostearJson(Of CambiarUsoCfdiRequestDTO, CambiarUsoCfdiResponseDTO)($"/api/facturacion/{documentoId}/uso-cfdi",
            New CambiarUsoCfdiRequestDTO With {.UsoCfdi = usoCfdi, .UsuarioId = usuarioId})?.UsoCfdi
    End Function

    Public Function ProponerPartesTicket(ticketId As Long) As FacturacionElectronicaPos.PropuestaPartesTicketDTO
        Return ObtenerJson(Of FacturacionElectronicaPos.PropuestaPartesTicketDTO)($"/api/facturacion/ticket/{ticketId}/proponer-partes")
    End Function

    ''' <summary>Factura el ticket en las partes que propone el tope de efectivo, timbrando cada una.</summary>
    Public Function FacturarTicketEnPartes(ticketId As Long, usuarioId As Integer) As FacturacionElectronicaPos.ResultadoFacturaEnPartesDTO
        Return ApiPost(Of FacturacionElectronicaPos.ResultadoFacturaEnPartesDTO)($"/api/facturacion/ticket/{ticketId}/facturar-en-partes",
            New With {.TicketIds = New List(Of Long) From {ticketId}, .UsuarioId = usuarioId})
    End Function

    ''' <summary>Arma la factura global de los tickets dados; devuelve el documento sin timbrar.</summary>
    Public Function GenerarFacturaGlobal(ticketIds As List(Of Long), usuarioId As Integer) As Long
        Return PostearJson(Of GenerarFacturaGlobalRequestDTO, DocumentoIdResponseDTO)("/api/facturacion/factura-global",
            New GenerarFacturaGlobalRequestDTO With {.TicketIds = ticketIds, .UsuarioId = usuarioId}).DocumentoId
    End Function

#End Region

#Region "Consulta de compras"

    ''' <summary>Cancela la compra (revierte su existencia y su saldo); devuelve el documento de cancelacion.</summary>
    Public Function CancelarCompra(documentoId As Long, usuarioId As Integer, motivo As String) As Long
        Return ApiPost(Of DocumentoIdResponseDTO)("/api/documentos/compra/cancelar", New With {
            .DocumentoId = documentoId, .UsuarioId = usuarioId, .Motivo = motivo}).DocumentoId
    End Function

    ''' <summary>Da por surtidos los pedidos a proveedor aunque les falte mercancia.</summary>
    Public Function SaldarPedidos(documentoIds As List(Of Long), usuarioId As Integer, motivo As String) As SaldarPedidosResultadoDTO
        Return ApiPost(Of SaldarPedidosResultadoDTO)("/api/compras/pedidos/saldar", New With {
            .DocumentoIds = documentoIds, .UsuarioId = usuarioId, .Motivo = motivo})
    End Function

#End Region

#Region "Bonificaciones"

    ''' <summary>Baja la deuda de un documento sin que entre dinero; devuelve el documento de la bonificacion.</summary>
    Public Function RegistrarBonificacion(familia As FamiliaCobranza, entidadId As Integer, sucursalId As Integer, usuarioId As Integer,
                                          documentoId As Long, importe As Decimal, concepto As String) As Long
        Return PostearJson(Of RegistrarBonificacionRequestDTO, DocumentoIdResponseDTO)("/api/cobranza/bonificacion", New RegistrarBonificacionRequestDTO With {
            .Familia = NombreFamilia(familia), .EntidadId = entidadId, .SucursalId = sucursalId, .UsuarioId = usuarioId,
            .DocumentoReferenciaId = documentoId, .Importe = importe, .Concepto = concepto}).DocumentoId
    End Function

#End Region

#Region "Anticipos"

    ''' <summary>Los anticipos (y pagos con saldo a favor) de la entidad que aun tienen disponible.</summary>
    Public Function ObtenerAnticiposDisponibles(familia As FamiliaCobranza, entidadId As Integer) As List(Of DocumentoAbiertoDTO)
        Return ObtenerJson(Of List(Of DocumentoAbiertoDTO))($"/api/cobranza/anticipos-disponibles?familia={NombreFamilia(familia)}&entidadId={entidadId}")
    End Function

    Public Function ObtenerAplicacionesDeAnticipo(familia As FamiliaCobranza, anticipoId As Long) As DataTable
        Return ApiTabla($"/api/cobranza/anticipo/{anticipoId}/aplicaciones?familia={NombreFamilia(familia)}")
    End Function

    ''' <summary>Registra el anticipo y devuelve su documento.</summary>
    Public Function RegistrarAnticipo(familia As FamiliaCobranza, entidadId As Integer, sucursalId As Integer, usuarioId As Integer, importe As Decimal,
                                      concepto As String, formaPagoId As Integer?, cajaSesionId As Long?, repositorioId As Integer?) As Long
        Return ApiPost(Of DocumentoIdResponseDTO)("/api/cobranza/anticipo", New With {
            .Familia = NombreFamilia(familia), .EntidadId = entidadId, .SucursalId = sucursalId, .UsuarioId = usuarioId, .Importe = importe,
            .Concepto = concepto, .FormaPagoId = formaPagoId, .CajaSesionId = cajaSesionId, .RepositorioFinancieroId = repositorioId}).DocumentoId
    End Function

    ''' <summary>Aplica el anticipo a los documentos (id, importe); devuelve lo que respondio el servidor.</summary>
    Public Function AplicarAnticipo(familia As FamiliaCobranza, anticipoId As Long, usuarioId As Integer, aplicaciones As List(Of Tuple(Of Long, Decimal))) As Decimal
        Return ApiPost(Of DecimalResponseDTO)("/api/cobranza/anticipo/aplicar", New With {
            .Familia = NombreFamilia(familia), .AnticipoId = anticipoId, .UsuarioId = usuarioId,
            .Aplicaciones = aplicaciones.Select(Function(a) New With {.DocumentoId = a.Item1, .Importe = a.Item2}).ToList()}).Valor
    End Function

    ''' <summary>Deshace la aplicacion del anticipo a un documento; devuelve lo que vuelve a quedar disponible.</summary>
    Public Function DesaplicarAnticipo(familia As FamiliaCobranza, anticipoId As Long, documentoId As Long, usuarioId As Integer, motivo As String) As Decimal
        Return ApiPost(Of DecimalResponseDTO)("/api/cobranza/anticipo/desaplicar", New With {
            .Familia = NombreFamilia(familia), .AnticipoId = anticipoId, .DocumentoId = documentoId, .UsuarioId = usuarioId, .Motivo = motivo}).Valor
    End Function

#End Region

#Region "Unidades de un articulo"

    ''' <summary>La unidad base y la alterna (con su factor) de un articulo, de su informacion para compra.</summary>
    Public Function ObtenerUnidadesDeArticulo(articuloId As Integer) As UnidadesArticuloInfo
        Dim a = ObtenerInfoParaRenglonCompra(articuloId)
        If a Is Nothing Then Return Nothing
        Return New UnidadesArticuloInfo With {.UnidadBaseId = a.UnidadBaseId, .UnidadBaseCodigo = a.UnidadBaseCodigo,
            .UnidadAlternaId = If(a.UnidadAltId > 0, CType(a.UnidadAltId, Integer?), Nothing), .UnidadAlternaCodigo = a.UnidadAltCodigo,
            .FactorConversion = If(a.FactorConversion > 0, a.FactorConversion, 1D)}
    End Function

#End Region

#Region "Catalogo de proveedores"

    ''' <summary>Los proveedores cuyo codigo, nombre o RFC contienen el filtro (vacio: todos).</summary>
    Public Function ObtenerCatalogoProveedores(filtro As String) As DataTable
        Return ApiTabla("/api/cxp/catalogo-proveedores?filtro=" & Uri.EscapeDataString(If(filtro, "")))
    End Function

#End Region

#Region "Facturar tickets"

    ''' <summary>Los tickets de la sucursal y el periodo para facturar (folio 0, caja vacia, cliente 0 y monto 0 no filtran).</summary>
    Public Function BuscarTicketsParaFacturar(sucursalId As Integer, desde As Date, hasta As Date, folio As Long, facturadas As Boolean,
                                              caja As String, clienteId As Integer, monto As Decimal, pendientesCliente As Boolean) As DataTable
        Return ApiTabla($"/api/facturacion/tickets?sucursalId={sucursalId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}" &
                        $"&folio={folio}&facturadas={facturadas.ToString().ToLowerInvariant()}&caja={Uri.EscapeDataString(If(caja, ""))}" &
                        $"&clienteId={clienteId}&monto={monto.ToString(CultureInfo.InvariantCulture)}&pendientes={pendientesCliente.ToString().ToLowerInvariant()}")
    End Function

    ''' <summary>Como se reparten los tickets en facturas (el efectivo en partes bajo el tope; lo demas, una por forma de pago).</summary>
    Public Function PlanearTicketsJuntos(ticketIds As List(Of Long)) As List(Of FacturacionElectronicaPos.LoteFacturaTicketsDTO)
        Return ApiPost(Of List(Of FacturacionElectronicaPos.LoteFacturaTicketsDTO))("/api/facturacion/plan-tickets-juntos",
            New With {.TicketIds = ticketIds, .UsuarioId = Sesion.UsuarioActualID})
    End Function

    ''' <summary>Una factura de varios tickets, timbrada.</summary>
    Public Function FacturarTicketsJuntos(ticketIds As List(Of Long), usuarioId As Integer) As FacturacionElectronicaPos.ResultadoTimbradoDTO
        Return ApiPost(Of FacturacionElectronicaPos.ResultadoTimbradoDTO)("/api/facturacion/factura-tickets",
            New With {.TicketIds = ticketIds, .UsuarioId = usuarioId})
    End Function

#End Region

#Region "Consulta de CFDI"

    ''' <summary>Las facturas (o los cobros) del periodo con su estado fiscal; sucursal y caja Nothing no filtran.</summary>
    Public Function ObtenerPanelFacturas(sucursalId As Integer?, estado As String, desde As Date, hasta As Date,
                                         ticketsSinPedir As Boolean, cajaId As Integer?, cobros As Boolean) As DataTable
        Return ApiTabla($"/api/facturacion/panel?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&estado={Uri.EscapeDataString(If(estado, ""))}" &
                        $"&ticketsSinPedir={ticketsSinPedir.ToString().ToLowerInvariant()}&cobros={cobros.ToString().ToLowerInvariant()}" &
                        If(sucursalId.HasValue, $"&sucursalId={sucursalId.Value}", "") & If(cajaId.HasValue, $"&cajaId={cajaId.Value}", ""))
    End Function

    ''' <summary>Como quedaria el CFDI del documento (o su sustituto), con las observaciones y la correccion dadas.</summary>
    Public Function PreviaCfdi(documentoId As Long, sustituir As Boolean,
                               Optional observaciones As List(Of FacturacionElectronicaPos.ObservacionPartidaDTO) = Nothing,
                               Optional correccion As FacturacionElectronicaPos.CorreccionCfdiDTO = Nothing) As FacturacionElectronicaPos.PreviaCfdiDTO
        Return ApiPost(Of FacturacionElectronicaPos.PreviaCfdiDTO)($"/api/facturacion/{documentoId}/previa-cfdi", New With {
            .Sustituir = sustituir, .ObservacionesPartidas = observaciones, .Correccion = correccion})
    End Function

    Public Function VerificarEstatusCancelacion(documentoId As Long) As FacturacionElectronicaPos.ResultadoTimbradoDTO
        Return ObtenerJson(Of FacturacionElectronicaPos.ResultadoTimbradoDTO)($"/api/facturacion/{documentoId}/estatus-cancelacion")
    End Function

    ''' <summary>Lo que se hizo con el CFDI: sus impresiones y sus envios por correo.</summary>
    Public Function ObtenerRastroCfdi(documentoId As Long) As ImpresionesCfdiPos.RastroCfdiDTO
        Return ObtenerJson(Of ImpresionesCfdiPos.RastroCfdiDTO)($"/api/facturacion/{documentoId}/rastro")
    End Function

    Public Function ObtenerCfdiXml(documentoId As Long) As Byte()
        Return ObtenerPdf($"/api/facturacion/{documentoId}/cfdi-xml", "Este CFDI no tiene XML.")
    End Function

    ''' <summary>El archivo (ZIP) que se envio al cliente por correo.</summary>
    Public Function ObtenerArchivoEnvioCorreo(envioId As Long) As Byte()
        Return ObtenerPdf($"/api/facturacion/envio-correo/{envioId}/archivo", "No se guardo el archivo de ese envio.")
    End Function

#End Region

End Module
