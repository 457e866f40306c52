Imports System.Text.Json

''' <summary>Las llamadas de las pantallas de tesoreria (libros, movimientos, conceptos de gasto, pagos, metas,
''' conciliacion, arqueo, auditoria y terminales) que no tenia ninguna pieza de ClienteApi.</summary>
Partial Public Module ClienteApi

    ''' <summary>Los repositorios (libros) que el usuario de la sesion puede ver: id, nombre, tipo, sucursal_id, saldo_actual.</summary>
    Public Function ObtenerLibrosQueVeo() As DataTable
        Return ApiTabla("/api/tesoreria/libros-que-veo")
    End Function

    ''' <summary>El libro de un repositorio: renglon SALDO_ANTERIOR, los movimientos del periodo y el saldo corrido.</summary>
    Public Function ObtenerLibroRepositorio(repositorioId As Integer, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/tesoreria/{repositorioId}/libro?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerSaldoRepositorio(repositorioId As Integer) As Decimal
        Return If(ApiGet(Of DecimalResponseDTO)($"/api/tesoreria/{repositorioId}/saldo")?.Valor, 0D)
    End Function

    ''' <summary>Traspaso de dinero entre dos repositorios; devuelve el id del movimiento de salida.</summary>
    Public Function RegistrarTraspasoTesoreria(origenId As Integer, destinoId As Integer, importe As Decimal, concepto As String) As Long
        Return If(ApiPost(Of DocumentoIdResponseDTO)("/api/tesoreria/traspaso", New RegistrarTraspasoRequestDTO With {
            .OrigenId = origenId, .DestinoId = destinoId, .Importe = importe, .Concepto = concepto, .UsuarioId = Sesion.UsuarioActualID})?.DocumentoId, 0L)
    End Function

    ''' <summary>Deposito (entra) o retiro (sale) de un solo repositorio; tipo es DEPOSITO o RETIRO.</summary>
    Public Function RegistrarDepositoRetiro(repositorioId As Integer, tipo As String, importe As Decimal, cuentaContraparteId As Integer?, concepto As String) As Long
        Return If(ApiPost(Of DocumentoIdResponseDTO)("/api/tesoreria/deposito-retiro", New RegistrarDepositoRetiroRequestDTO With {
            .RepositorioId = repositorioId, .TipoMovimiento = tipo, .Importe = importe, .CuentaContableContraparteId = cuentaContraparteId,
            .Concepto = concepto, .UsuarioId = Sesion.UsuarioActualID})?.DocumentoId, 0L)
    End Function

    ''' <summary>Cancela un deposito, retiro o traspaso manual; devuelve el mensaje del servidor.</summary>
    Public Function CancelarMovimientoTesoreria(movimientoId As Long, motivo As String) As String
        Return ApiPost(Of DocumentoIdResponseDTO)("/api/tesoreria/movimientos/cancelar", New CancelarMovimientoTesoreriaRequestDTO With {
            .MovimientoId = movimientoId, .Motivo = motivo, .UsuarioId = Sesion.UsuarioActualID})?.Mensaje
    End Function

    Public Function ObtenerMovimientosMiRepositorio(desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/tesoreria/mi-repositorio/movimientos?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    ''' <summary>RETIRO, GASTO o DEPOSITO del repositorio a cargo del usuario; devuelve el id del documento.</summary>
    Public Function RegistrarMovimientoMiRepositorio(mov As MovimientoRepositorioPropioDTO) As Long
        mov.UsuarioId = Sesion.UsuarioActualID
        Return If(ApiPost(Of DocumentoIdResponseDTO)("/api/tesoreria/mi-repositorio/movimiento", mov)?.DocumentoId, 0L)
    End Function

#Region "Conceptos de gasto"

    Public Function ObtenerConceptoGastoDetalle(id As Integer) As DataTable
        Return ApiTabla($"/api/gastos/concepto/{id}")
    End Function

    ''' <summary>Cuentas contables de gasto que aceptan movimiento: id, etiqueta.</summary>
    Public Function ObtenerCuentasGastoParaCombo() As DataTable
        Return ApiTabla("/api/gastos/cuentas-para-combo")
    End Function

    ''' <summary>Alta (Id 0) o cambio de un concepto de gasto; devuelve su id.</summary>
    Friend Function GuardarConceptoGasto(req As GuardarConceptoGastoRequestDTO) As Integer
        Return If(ApiPost(Of IdResponseDTO)("/api/gastos/concepto/guardar", req)?.Id, 0)
    End Function

#End Region

#Region "Pagos programados, del dia y metas"

    Public Function ObtenerPagosProgramados(sucursalId As Integer) As List(Of PagoProgramadoDTO)
        Return If(ApiGet(Of List(Of PagoProgramadoDTO))($"/api/pagos-programados?sucursalId={sucursalId}"), New List(Of PagoProgramadoDTO))
    End Function

    Public Function GuardarPagoProgramado(p As PagoProgramadoDTO) As Integer
        p.UsuarioId = Sesion.UsuarioActualID
        Return If(ApiPost(Of IdResponseDTO)("/api/pagos-programados/guardar", p)?.Id, 0)
    End Function

    Public Function ObtenerPagosDelDia(fecha As Date, sucursalId As Integer) As PagosDelDiaDTO
        Return ApiGet(Of PagosDelDiaDTO)($"/api/pagos-programados/dia?fecha={fecha:yyyy-MM-dd}&sucursalId={sucursalId}")
    End Function

    ''' <summary>Confirmar, Aplicado, Reprogramar (con fecha nueva) o Quitar un programado en su fecha; devuelve el dia como queda.</summary>
    Public Function MarcarPagoDelDia(req As MarcarPagoDiaRequestDTO) As PagosDelDiaDTO
        req.UsuarioId = Sesion.UsuarioActualID
        Return ApiPost(Of PagosDelDiaDTO)("/api/pagos-programados/dia/marcar", req)
    End Function

    Public Function ObtenerMetasPago(sucursalId As Integer, incluirCumplidas As Boolean) As List(Of MetaPagoDTO)
        Return If(ApiGet(Of List(Of MetaPagoDTO))($"/api/metas-pago?sucursalId={sucursalId}&incluirCumplidas={incluirCumplidas.ToString().ToLowerInvariant()}"), New List(Of MetaPagoDTO))
    End Function

    Public Function ObtenerMetaPago(id As Integer) As MetaPagoDTO
        Return ApiGet(Of MetaPagoDTO)($"/api/metas-pago/{id}")
    End Function

    Public Function GuardarMetaPago(req As GuardarMetaPagoRequestDTO) As Integer
        req.UsuarioId = Sesion.UsuarioActualID
        Return If(ApiPost(Of IdResponseDTO)("/api/metas-pago/guardar", req)?.Id, 0)
    End Function

#End Region

#Region "Conciliacion, arqueo y auditoria"

    Public Function ObtenerGruposConciliacion(repositorioId As Integer, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/conciliacion/grupos?repositorioId={repositorioId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerHistorialConciliacion(repositorioId As Integer, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/conciliacion/historial?repositorioId={repositorioId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    ''' <summary>Empareja (conciliar False: solo propone) o empareja y concilia las lineas del estado de cuenta.</summary>
    Public Function EmparejarConciliacion(repositorioId As Integer, desde As Date, hasta As Date, lineas As List(Of LineaEstadoCuentaDTO),
                                          conciliar As Boolean) As ResultadoEmparejadoDTO
        Return ApiPost(Of ResultadoEmparejadoDTO)(If(conciliar, "/api/conciliacion/conciliar", "/api/conciliacion/emparejar"),
            New With {.RepositorioId = repositorioId, .Desde = desde.Date, .Hasta = hasta.Date, .DiasDesfase = 0,
                      .UsuarioId = Sesion.UsuarioActualID, .Lineas = lineas})
    End Function

    Public Sub DeshacerConciliacion(conciliacionId As Integer)
        ApiPost(Of BooleanResponseDTO)($"/api/conciliacion/{conciliacionId}/deshacer?usuarioId={Sesion.UsuarioActualID}", Nothing)
    End Sub

    Public Function RegistrarArqueoTesoreria(repositorioId As Integer, saldoContado As Decimal, observaciones As String) As ArqueoTesoreriaResultadoDTO
        Return ApiPost(Of ArqueoTesoreriaResultadoDTO)("/api/arqueos/tesoreria", New With {
            .RepositorioId = repositorioId, .UsuarioId = Sesion.UsuarioActualID, .SaldoContado = saldoContado, .Observaciones = observaciones})
    End Function

    Public Function ObtenerEscriturasSospechosasDinero(desde As Date, hasta As Date, tabla As String) As DataTable
        Return ApiTabla($"/api/tesoreria/auditoria/sospechosas?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&tabla={Uri.EscapeDataString(tabla)}")
    End Function

    Public Function ObtenerEvidenciaDinero(tabla As String, registroId As String) As DataTable
        Return ApiTabla($"/api/tesoreria/auditoria/evidencia?tabla={Uri.EscapeDataString(tabla)}&registroId={Uri.EscapeDataString(registroId)}")
    End Function

    Public Function ObtenerInicioAuditoriaDinero() As Date?
        Return ApiGet(Of FechaOpcionalResponseDTO)("/api/tesoreria/auditoria/inicio")?.Fecha
    End Function

    ''' <summary>Repositorios cuyo saldo no cuadra con sus movimientos o que tienen escrituras manuales.</summary>
    Public Function ObtenerDescuadresTesoreria() As DataTable
        Return ApiTabla("/api/tesoreria/auditoria/saldos")
    End Function

    Public Function IgualarSaldoTesoreria(repositorioId As Integer, req As AuditoriaDineroPos.IgualarSaldoRequestDTO) As AuditoriaDineroPos.IgualarSaldoResultadoDTO
        Return ApiPost(Of AuditoriaDineroPos.IgualarSaldoResultadoDTO)($"/api/tesoreria/auditoria/saldos/{repositorioId}/igualar", req)
    End Function

#End Region

#Region "Gastos, repositorios y ruta del dinero"

    ''' <summary>Registra un gasto que sale de un repositorio; devuelve el id del documento.</summary>
    Public Function RegistrarGasto(conceptoId As Integer, repositorioId As Integer, sucursalId As Integer, usuarioId As Integer, importe As Decimal,
                                   beneficiario As String, concepto As String, proyectoId As Integer?, fichaProyecto As String, ampliacion As Boolean) As Long
        Return If(ApiPost(Of DocumentoIdResponseDTO)("/api/gastos", New RegistrarGastoRequestDTO With {
            .ConceptoGastoId = conceptoId, .RepositorioFinancieroId = repositorioId, .SucursalId = sucursalId, .UsuarioId = usuarioId,
            .Importe = importe, .Beneficiario = beneficiario, .Concepto = concepto, .ProyectoId = proyectoId,
            .FichaProyecto = fichaProyecto, .Ampliacion = ampliacion})?.DocumentoId, 0L)
    End Function

    ''' <summary>Cancela un gasto: el dinero regresa a su repositorio; devuelve a donde quedo.</summary>
    Public Function CancelarGasto(documentoId As Long, usuarioId As Integer, motivo As String) As ResultadoCancelacion
        Dim r = ApiPost(Of DocumentoIdResponseDTO)("/api/gastos/cancelar", New CancelarGastoRequestDTO With {
            .DocumentoId = documentoId, .UsuarioId = usuarioId, .Motivo = motivo})
        Return New ResultadoCancelacion With {.DocumentoId = If(r?.DocumentoId, documentoId), .Dinero = r?.Mensaje}
    End Function

    Public Function ObtenerHistorialGastos(conceptoId As Integer?, estatus As String, desde As Date, hasta As Date, proyectoId As Integer?,
                                           cajaId As Integer?, sucursalId As Integer?) As DataTable
        Dim ruta = $"/api/gastos/historial?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}"
        If conceptoId.HasValue Then ruta &= $"&conceptoId={conceptoId.Value}"
        If Not String.IsNullOrEmpty(estatus) Then ruta &= "&estatus=" & Uri.EscapeDataString(estatus)
        If proyectoId.HasValue Then ruta &= $"&proyectoId={proyectoId.Value}"
        If cajaId.HasValue Then ruta &= $"&cajaId={cajaId.Value}"
        If sucursalId.HasValue Then ruta &= $"&sucursalId={sucursalId.Value}"
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerProyectosParaFiltro() As DataTable
        Return ApiTabla("/api/proyectos/para-filtro")
    End Function

    ''' <summary>Usuarios activos: id y nombre.</summary>
    Public Function ObtenerUsuariosActivos() As DataTable
        Return ApiTabla("/api/catalogos/usuarios-activos")
    End Function

    Public Function ObtenerRepositoriosCatalogo() As DataTable
        Return ApiTabla("/api/tesoreria/repositorios/catalogo")
    End Function

    Public Function ObtenerRepositorioDetalle(id As Integer) As DataTable
        Return ApiTabla($"/api/tesoreria/repositorios/{id}/detalle")
    End Function

    ''' <summary>Alta (id 0) o cambio de un repositorio de dinero; devuelve su id.</summary>
    Public Function GuardarRepositorio(id As Integer, empresaId As Integer, sucursalId As Integer?, tipo As String, codigo As String, nombre As String,
                                       cuentaContableId As Integer?, monedaId As Integer, responsableUsuarioId As Integer?, activo As Boolean,
                                       entregaARepositorioId As Integer?, entregaAProveedorId As Integer?, soloResponsableSaca As Boolean) As Integer
        Return If(ApiPost(Of IdResponseDTO)("/api/tesoreria/repositorios/guardar", New With {
            .Id = id, .EmpresaId = empresaId, .SucursalId = sucursalId, .Tipo = tipo, .Codigo = codigo, .Nombre = nombre,
            .CuentaContableId = cuentaContableId, .MonedaId = monedaId, .ResponsableUsuarioId = responsableUsuarioId, .Activo = activo,
            .EntregaARepositorioId = entregaARepositorioId, .EntregaAProveedorId = entregaAProveedorId, .SoloResponsableSaca = soloResponsableSaca})?.Id, 0)
    End Function

    ''' <summary>Cambia el acceso de un repositorio; lo que va en Nothing no se toca.</summary>
    Public Sub GuardarAccesoRepositorio(repositorioId As Integer, responsableUsuarioId As Integer?, soloResponsableSaca As Boolean?,
                                        autorizados As List(Of Integer), lectores As List(Of Integer), recibeConValidacion As Boolean?,
                                        faltanteRecepcionANomina As Boolean?)
        ApiPost(Of JsonElement)($"/api/tesoreria/repositorios/{repositorioId}/acceso", New With {
            .ResponsableUsuarioId = responsableUsuarioId, .SoloResponsableSaca = soloResponsableSaca, .Autorizados = autorizados,
            .Lectores = lectores, .UsuarioId = Sesion.UsuarioActualID, .RecibeConValidacion = recibeConValidacion,
            .FaltanteRecepcionANomina = faltanteRecepcionANomina})
    End Sub

    Public Function ObtenerRutaDelDinero(sucursalId As Integer?) As DataTable
        Return ApiTabla("/api/tesoreria/ruta-dinero" & If(sucursalId.HasValue, "?sucursalId=" & sucursalId.Value, ""))
    End Function

    Public Function ObtenerRutaCajas(sucursalId As Integer) As DataTable
        Return ApiTabla($"/api/tesoreria/ruta-dinero/cajas?sucursalId={sucursalId}")
    End Function

    Public Function ObtenerRutaTerminales(sucursalId As Integer) As DataTable
        Return ApiTabla($"/api/tesoreria/ruta-dinero/terminales?sucursalId={sucursalId}")
    End Function

    Public Function ObtenerRutaUsuarios(sucursalId As Integer) As DataTable
        Return ApiTabla($"/api/tesoreria/ruta-dinero/usuarios?sucursalId={sucursalId}")
    End Function

    Public Function ObtenerRutaCajaMovimientos(cajaId As Integer) As DataTable
        Return ApiTabla($"/api/tesoreria/ruta-dinero/cajas/{cajaId}/movimientos")
    End Function

    ''' <summary>Si el usuario de la sesion puede cambiar las comisiones de las terminales y cuentas.</summary>
    Public Function PuedeEditarComisionesTerminal() As Boolean
        Return If(ApiGet(Of BooleanResponseDTO)($"/api/terminales/puede-editar-comisiones?usuarioId={Sesion.UsuarioActualID}")?.Valor, False)
    End Function

    ''' <summary>La comision de la cuenta por cada forma de pago.</summary>
    Public Function ObtenerComisionesDeCuenta(repositorioId As Integer) As DataTable
        Return ApiTabla($"/api/tesoreria/repositorios/{repositorioId}/comisiones")
    End Function

    Public Sub GuardarComisionDeCuenta(repositorioId As Integer, formaPagoId As Integer, porcentaje As Decimal, fija As Decimal, ivaTasa As Decimal)
        ApiPost(Of BooleanResponseDTO)("/api/tesoreria/repositorios/comisiones", New With {.RepositorioId = repositorioId, .FormaPagoId = formaPagoId,
            .ComisionPorcentaje = porcentaje, .ComisionFija = fija, .ComisionIvaTasa = ivaTasa, .UsuarioId = Sesion.UsuarioActualID})
    End Sub

#End Region

#Region "Terminales"

    ''' <summary>Las terminales (equipos cliente) que conoce el servidor.</summary>
    Public Function ObtenerTerminalesSistema() As TerminalesPos.RespuestaDTO
        Return ApiGet(Of TerminalesPos.RespuestaDTO)("/api/sistema/terminales")
    End Function

    Public Function ObtenerCredencialesTerminal() As List(Of CredencialTerminalDTO)
        Return If(ApiGet(Of List(Of CredencialTerminalDTO))("/api/terminal/credenciales"), New List(Of CredencialTerminalDTO))
    End Function

    ''' <summary>Guarda la credencial de un adquirente; un token en blanco conserva el guardado.</summary>
    Public Sub GuardarCredencialTerminal(proveedor As String, token As String, webhookUrl As String, activo As Boolean)
        ApiPost(Of JsonElement)("/api/terminal/credenciales", New With {.Proveedor = proveedor, .Token = token, .WebhookUrl = webhookUrl, .Activo = activo})
    End Sub

    ''' <summary>Las terminales bancarias de una caja, con su comision efectiva y su cobro integrado.</summary>
    Public Function ObtenerTerminalesDeCaja(cajaId As Integer) As DataTable
        Return ApiTabla($"/api/cajas/{cajaId}/terminales")
    End Function

    ''' <summary>Los adquirentes del cobro integrado (sin MANUAL, que la pantalla ya pone primero).</summary>
    Public Function ObtenerAdquirentesTerminal() As List(Of String)
        Return If(ApiGet(Of List(Of String))("/api/terminal/adquirentes"), New List(Of String)).Where(Function(p) p <> "MANUAL").ToList()
    End Function

    ''' <summary>Alta (id 0) o cambio de una terminal de la caja; comision en Nothing = la de la cuenta. Devuelve su id.</summary>
    Public Function GuardarTerminal(id As Integer, cajaId As Integer, formaPagoId As Integer?, repositorioId As Integer, afiliacion As String,
                                    comisionPorcentaje As Decimal?, comisionFija As Decimal?, comisionIvaTasa As Decimal?, activo As Boolean, esDefault As Boolean) As Integer
        Return ApiPost(Of GuardarCatalogoSimpleResponseDTO)("/api/terminales", New GuardarTerminalRequestDTO With {
            .Id = id, .CajaId = cajaId, .FormaPagoId = formaPagoId, .RepositorioId = repositorioId, .Afiliacion = afiliacion,
            .ComisionPorcentaje = comisionPorcentaje, .ComisionFija = comisionFija, .ComisionIvaTasa = comisionIvaTasa,
            .Activo = activo, .EsDefault = esDefault, .UsuarioId = Sesion.UsuarioActualID}).Id
    End Function

    ''' <summary>Con que adquirente cobra la terminal y el numero de serie de su equipo.</summary>
    Public Sub ConfigurarTerminalCobro(terminalId As Integer, proveedor As String, serialPos As String)
        ApiPost(Of JsonElement)("/api/terminal/configurar", New With {.TerminalId = terminalId, .Proveedor = proveedor, .SerialPos = serialPos})
    End Sub

    Public Sub EliminarTerminal(id As Integer)
        ApiPost(Of BooleanResponseDTO)($"/api/terminales/{id}/eliminar", Nothing)
    End Sub

#End Region

End Module
