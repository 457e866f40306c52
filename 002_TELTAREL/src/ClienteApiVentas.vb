''' <summary>Las llamadas de las pantallas de punto de venta, cajas y ventas que no tenia ninguna pieza de ClienteApi.</summary>
Partial Public Module ClienteApi

    ''' <summary>Respuesta {"id": n} de los guardados.</summary>
    Private Class IdGuardadoDTO
        Public Property Id As Integer
    End Class

#Region "Surtidores"

    Public Function ObtenerCatalogoSurtidores() As List(Of SurtidorDTO)
        Return If(ObtenerJson(Of List(Of SurtidorDTO))("/api/surtidores/catalogo"), New List(Of SurtidorDTO))
    End Function

    ''' <summary>Guarda el surtidor y devuelve su id; cajaSesionId deja al cajero dar de alta uno desde la caja.</summary>
    Public Function GuardarSurtidor(surtidor As SurtidorDTO, cajaSesionId As Long?) As Integer
        Dim req As New GuardarSurtidorRequestDTO With {
            .Id = surtidor.Id, .Codigo = surtidor.Codigo, .Nombre = surtidor.Nombre, .SucursalId = surtidor.SucursalId,
            .AccesoTodasSucursales = surtidor.AccesoTodasSucursales, .Activo = surtidor.Activo, .CajaSesionId = cajaSesionId}
        Return If(PostearJson(Of GuardarSurtidorRequestDTO, IdGuardadoDTO)("/api/surtidores/guardar", req)?.Id, 0)
    End Function

    Public Sub CambiarActivoSurtidor(id As Integer, activo As Boolean)
        PostearJson(Of CambiarActivoSurtidorRequestDTO, Object)("/api/surtidores/activo", New CambiarActivoSurtidorRequestDTO With {.Id = id, .Activo = activo})
    End Sub

#End Region

#Region "Caja general, arqueos y cajeros"

    Public Function ObtenerCajaGeneral(sucursalId As Integer) As CajaGeneralDTO
        Return ObtenerJson(Of CajaGeneralDTO)($"/api/tesoreria/caja-general/{sucursalId}")
    End Function

    Public Function ObtenerEstadoCuenta(repositorioId As Integer, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/tesoreria/{repositorioId}/estado-cuenta?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerSucursalesConAcceso() As DataTable
        Return ApiTabla("/api/catalogos/sucursales-con-acceso")
    End Function

    Public Function ObtenerCajerosSucursal(sucursalId As Integer) As List(Of CajeroResumenDTO)
        Return If(ObtenerJson(Of List(Of CajeroResumenDTO))($"/api/caja/cajeros-sucursal?sucursalId={sucursalId}"), New List(Of CajeroResumenDTO))
    End Function

    Public Function ObtenerArqueosCaja(sucursalId As Integer, cajaId As Integer, usuarioId As Integer, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/arqueos/caja?sucursalId={sucursalId}&cajaId={cajaId}&usuarioId={usuarioId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerArqueosTesoreria(repositorioId As Integer, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/arqueos/tesoreria?repositorioId={repositorioId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerResumenArqueosPorCajero(sucursalId As Integer, desde As Date, hasta As Date) As DataTable
        Return ApiTabla($"/api/arqueos/resumen-cajeros?sucursalId={sucursalId}&desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}")
    End Function

    Public Function ObtenerRepositoriosArqueables() As List(Of RepositorioArqueableDTO)
        Return If(ObtenerJson(Of List(Of RepositorioArqueableDTO))("/api/arqueos/repositorios-arqueables"), New List(Of RepositorioArqueableDTO))
    End Function

    ''' <summary>Las denominaciones contadas en un arqueo; tipo es CAJA o TESORERIA.</summary>
    Public Function ObtenerDenominacionesArqueo(tipo As String, arqueoId As Long) As DataTable
        Return ApiTabla($"/api/arqueos/{Uri.EscapeDataString(tipo)}/{arqueoId}/denominaciones")
    End Function

#End Region

#Region "Reportes de ventas y clientes"

    Public Function ObtenerClientesParaCombo() As DataTable
        Return ApiTabla("/api/cxc/clientes-para-combo")
    End Function

    ''' <summary>Antiguedad de saldos al corte; sin cliente, de todos.</summary>
    Public Function ObtenerReporteAntiguedadSaldosCliente(corte As Date, clienteId As Integer?) As DataTable
        Dim ruta = $"/api/ventas/reportes/antiguedad-saldos?corte={corte:yyyy-MM-dd}"
        If clienteId.HasValue Then ruta &= $"&clienteId={clienteId.Value}"
        Return ApiTabla(ruta)
    End Function

    Public Function ObtenerReporteVentasPorArticulo(desde As Date, hasta As Date, filtro As String) As DataTable
        Return ApiTabla($"/api/ventas/reportes/por-articulo?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&filtro={Uri.EscapeDataString(If(filtro, ""))}")
    End Function

#End Region

#Region "Validacion del cliente en el SAT"

    Public Function IniciarCaptchaSat(clienteId As Integer) As CaptchaSatDTO
        Return PostearJson(Of ValidarSatClienteRequestDTO, CaptchaSatDTO)("/api/clientes/validacion-sat/captcha", New ValidarSatClienteRequestDTO With {.ClienteId = clienteId})
    End Function

    Public Function OtroCaptchaSat(token As String) As CaptchaSatDTO
        Return PostearJson(Of CaptchaSatRequestDTO, CaptchaSatDTO)("/api/clientes/validacion-sat/captcha/otro", New CaptchaSatRequestDTO With {.Token = token})
    End Function

    Public Function ResponderCaptchaSat(token As String, captcha As String) As ResultadoCaptchaSatDTO
        Return PostearJson(Of CaptchaSatRequestDTO, ResultadoCaptchaSatDTO)("/api/clientes/validacion-sat/captcha/responder", New CaptchaSatRequestDTO With {.Token = token, .Captcha = captcha})
    End Function

#End Region

#Region "Ventas en contingencia"

    Public Function ObtenerRevisionesContingencia(soloPendientes As Boolean) As List(Of RevisionVentaDTO)
        Return If(ObtenerJson(Of List(Of RevisionVentaDTO))($"/api/pos/contingencia/revisiones?soloPendientes={soloPendientes.ToString().ToLowerInvariant()}"), New List(Of RevisionVentaDTO))
    End Function

    Public Function ObtenerConciliacionContingencia() As List(Of ConciliacionTerminalDTO)
        Return If(ObtenerJson(Of List(Of ConciliacionTerminalDTO))("/api/pos/contingencia/conciliacion"), New List(Of ConciliacionTerminalDTO))
    End Function

    ''' <summary>Da por atendidos los folios que faltan de una serie, con la nota obligatoria.</summary>
    Public Sub AtenderFaltantesContingencia(serie As String, folios As List(Of Long), nota As String)
        PostearJson(Of AtenderFaltantesRequestDTO, Object)("/api/pos/contingencia/faltantes/atender", New AtenderFaltantesRequestDTO With {.Serie = serie, .Folios = folios, .Nota = nota})
    End Sub

    Public Sub MarcarRevisionContingencia(id As Long)
        PostearJson(Of Object, Object)($"/api/pos/contingencia/revisiones/{id}/revisada", Nothing)
    End Sub

#End Region

End Module
