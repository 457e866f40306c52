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

    ''' <summary>Los turnos abiertos de todas las cajas, con su usuario, equipo y efectivo.</summary>
    Public Function ObtenerTurnosAbiertos() As List(Of TurnoAbiertoDTO)
        Return If(ObtenerJson(Of List(Of TurnoAbiertoDTO))("/api/caja/turnos-abiertos"), New List(Of TurnoAbiertoDTO))
    End Function

    ''' <summary>Deposito, retiro, gasto, prestamo o pago de nomina con efectivo del turno; devuelve el id del movimiento.</summary>
    Public Function RegistrarMovimientoManual(cajaSesionId As Long, tipo As String, naturaleza As String, importe As Decimal, concepto As String,
                                              usuarioId As Integer, conceptoGastoId As Integer?, ficha As String, empleadoId As Integer?,
                                              descuentos As Integer?, valePrestamoId As Integer?, recibeNombre As String,
                                              repositorioDestinoId As Integer?, fichaCruce As String, proyectoId As Integer?,
                                              fichaProyecto As String, ampliacion As Boolean, prenominaId As Integer?) As Long
        Return PostearJson(Of Object, DocumentoIdResponseDTO)("/api/caja/movimiento-manual", New With {
            .CajaSesionId = cajaSesionId, .TipoMovimiento = tipo, .Naturaleza = naturaleza, .Importe = importe, .Concepto = concepto,
            .UsuarioId = usuarioId, .ConceptoGastoId = conceptoGastoId, .Ficha = ficha, .EmpleadoId = empleadoId, .Descuentos = descuentos,
            .ValePrestamoId = valePrestamoId, .RecibeNombre = recibeNombre, .RepositorioDestinoId = repositorioDestinoId,
            .FichaCruce = fichaCruce, .ProyectoId = proyectoId, .FichaProyecto = fichaProyecto, .Ampliacion = ampliacion,
            .PrenominaId = prenominaId}).DocumentoId
    End Function

    ''' <summary>Los movimientos manuales del turno (para cancelar uno).</summary>
    Public Function ObtenerMovimientosManualesTurno(cajaSesionId As Long) As DataTable
        Return ApiTabla($"/api/caja/sesion/{cajaSesionId}/movimientos-manuales")
    End Function

    Public Class ResultadoCancelacion
        ''' <summary>El Id del documento que se canceló.</summary>
        Public Property DocumentoId As Long
        ''' <summary>Texto de cómo se movió el dinero.</summary>
        Public Property Dinero As String

        ''' <summary>El texto listo para mostrar: qué pasó con el dinero. Si el documento no
        ''' movió dinero, lo indica en vez de dejar el texto vacío.</summary>
        Public ReadOnly Property TextoDinero As String
            Get
                Return "A dónde quedó el dinero:" &
                       Environment.NewLine &
                       If(String.IsNullOrWhiteSpace(Dinero), "  (no movió dinero)", Dinero)
            End Get
        End Property
    End Class

    ''' <summary>Cancela un movimiento manual del turno; el servidor dice donde quedo el dinero.</summary>
    Public Function CancelarMovimientoCaja(movimientoId As Long, cajaSesionId As Long, usuarioId As Integer, motivo As String, ficha As String) As ResultadoCancelacion
        Dim r = PostearJson(Of CancelarMovimientoCajaRequestDTO, DocumentoIdResponseDTO)("/api/caja/movimiento-manual/cancelar", New CancelarMovimientoCajaRequestDTO With {
            .MovimientoId = movimientoId, .CajaSesionId = cajaSesionId, .UsuarioId = usuarioId, .Motivo = motivo, .Ficha = ficha})
        Return New ResultadoCancelacion With {.DocumentoId = r.DocumentoId, .Dinero = r.Mensaje}
    End Function

End Module
