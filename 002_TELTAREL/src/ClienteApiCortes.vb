''' <summary>Las llamadas de las pantallas de caja (precios de caja, arqueo, cobros, cajas, devoluciones).</summary>
Partial Public Module ClienteApi

    ''' <summary>Las escalas de precio de un articulo como las cobra la caja en la sucursal.</summary>
    Public Function ObtenerPreciosCaja(articuloId As Integer, sucursalId As Integer, cajaSesionId As Long?) As PreciosCajaDTO
        Dim q = If(cajaSesionId.HasValue, "&cajaSesionId=" & cajaSesionId.Value, "")
        Return ObtenerJson(Of PreciosCajaDTO)($"/api/precios/caja?articuloId={articuloId}&sucursalId={sucursalId}{q}")
    End Function

    ''' <summary>Sustituye las escalas de la sucursal del articulo; devuelve como quedaron.</summary>
    Public Function GuardarPreciosCaja(articuloId As Integer, sucursalId As Integer, cajaSesionId As Long?, lineas As List(Of LineaPrecioCajaDTO)) As PreciosCajaDTO
        Return PostearJson(Of Object, PreciosCajaDTO)("/api/precios/caja/guardar", New With {
            .ArticuloId = articuloId, .SucursalId = sucursalId, .CajaSesionId = cajaSesionId, .Lineas = lineas})
    End Function

    ''' <summary>Registra el arqueo (conteo a ciegas) de un turno abierto: el servidor calcula lo esperado y la diferencia.</summary>
    Public Function RegistrarArqueoCaja(cajaSesionId As Long, efectivoContado As Decimal, observaciones As String,
                                        denominaciones As List(Of DenominacionConteoDTO), ficha As String) As ArqueoCajaResultadoDTO
        Return PostearJson(Of Object, ArqueoCajaResultadoDTO)("/api/arqueos/caja", New With {
            .CajaSesionId = cajaSesionId, .UsuarioId = Sesion.UsuarioActualID, .EfectivoContado = efectivoContado,
            .Observaciones = observaciones, .Denominaciones = denominaciones, .Ficha = ficha})
    End Function

    ''' <summary>Los almacenes activos de la sucursal (id, nombre) para la caja.</summary>
    Public Function ObtenerAlmacenesPorSucursal(sucursalId As Integer) As DataTable
        Return ApiTabla($"/api/caja/almacenes-por-sucursal?sucursalId={sucursalId}")
    End Function

    ''' <summary>Alta (Id 0) o cambio de una caja; devuelve su id.</summary>
    Friend Function GuardarCaja(req As GuardarCajaRequestDTO) As Integer
        Return PostearJson(Of GuardarCajaRequestDTO, IdResponseDTO)("/api/caja/guardar", req).Id
    End Function

    ''' <summary>Los documentos del rango para el gestor (sucursal y tipo opcionales, filtro por folio, cliente o usuario).</summary>
    Public Function ObtenerDocumentosGestor(sucursalId As Integer?, tipoId As Integer?, desde As Date, hasta As Date, filtro As String) As DataTable
        Dim q = $"/api/documentos?desde={desde:yyyy-MM-dd}&hasta={hasta:yyyy-MM-dd}&filtro={Uri.EscapeDataString(If(filtro, ""))}"
        If sucursalId.HasValue Then q &= "&sucursalId=" & sucursalId.Value
        If tipoId.HasValue Then q &= "&tipoId=" & tipoId.Value
        Return ApiTabla(q)
    End Function

    ''' <summary>Confirma (autoriza) un documento cuyo tipo lo pide para poder referenciarlo.</summary>
    Public Sub ConfirmarDocumento(documentoId As Long)
        PostearJson(Of Object, Object)($"/api/documentos/{documentoId}/confirmar?usuarioId={Sesion.UsuarioActualID}", Nothing)
    End Sub

    ''' <summary>Las formas de pago de contado que acepta la caja (solo efectivo si la caja es de solo efectivo).</summary>
    Public Function ObtenerFormasPagoCobroCaja(cajaId As Integer?) As DataTable
        Return ApiTabla("/api/cxc/formas-pago-contado-para-combo" & If(cajaId.HasValue, "?cajaId=" & cajaId.Value, ""))
    End Function

    ''' <summary>El turno con el que el usuario devuelve en la sucursal, o Nothing.</summary>
    Public Function ObtenerSesionAbiertaParaDevolucion(sucursalId As Integer, usuarioId As Integer) As CajaSesionDTO
        Return ObtenerJson(Of CajaSesionDTO)($"/api/caja/sesion-abierta-devolucion?sucursalId={sucursalId}&usuarioId={usuarioId}")
    End Function

    ''' <summary>Las devoluciones (no canceladas y canceladas) hechas sobre un ticket.</summary>
    Public Function ObtenerDevolucionesDelTicket(documentoId As Long) As DataTable
        Return ApiTabla($"/api/devoluciones/ticket/{documentoId}/devoluciones")
    End Function

    ''' <summary>Manda a la impresora de la caja el ticket de la devolucion.</summary>
    Public Sub ImprimirTicketDevolucion(documentoId As Long, cajaSesionId As Long?)
        PostearJson(Of Object, Object)($"/api/tickets/devolucion/{documentoId}/imprimir" & If(cajaSesionId.HasValue, "?cajaSesionId=" & cajaSesionId.Value, ""), Nothing)
    End Sub

End Module
