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

    Public Function ObtenerSospechosasDinero(desde As Date, hasta As Date, tabla As String) As DataTable
        Return ApiTabla($"/api/tesoreria/auditoria/sospechosas?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&tabla={Uri.EscapeDataString(tabla)}")
    End Function

    Public Function ObtenerEvidenciaAuditoria(tabla As String, registroId As String) As DataTable
        Return ApiTabla($"/api/tesoreria/auditoria/evidencia?tabla={Uri.EscapeDataString(tabla)}&registroId={Uri.EscapeDataString(registroId)}")
    End Function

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

#End Region

End Module
