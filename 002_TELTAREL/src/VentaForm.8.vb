Imports System.ComponentModel
Imports TELTAREL.Core

Partial Public Class VentaForm : Inherits Form : Implements IVentaConTickets

    ' Franja de recuperación de tickets guardados.
    Private ReadOnly franjaTickets As New FranjaTickets With {.TamanoFuente = 10, .AltoBoton = ProductosPorPagina}

    ' ¿Hay renglones vivos en el detalle de la venta?
    Public ReadOnly Property TieneVentaEnCurso As Boolean
        Get
            ' Rows removed from the DataTable stay in it marked Deleted until changes are
            ' accepted, so they are filtered out here; an empty or fully deleted detail reports no
            ' sale in progress.
            Return detalle.Rows.Cast(Of DataRow)().Any(Function(r) r.RowState <> DataRowState.Deleted)
        End Get
    End Property

    Public Sub New()
        Text = "Punto de venta"
        AvisoMercanciaHermana.Iniciar(Me)
        ' --- Ventana más grande ----------------------------------------
        Width = 1900
        ' This fixed size becomes the restore size once the window leaves the maximized state set
        ' further down.
        Height = 1435
        ' ----------------------------------------------------------------

        ' Nueva bandera usa_bascula (default Falso). Se lee una vez al abrir
        ' para no llamar al servidor en cada tecla. Cambios se aplican al reabrir.
        Dim sesionTurno = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        ' With no open session miCajaId is Nothing, so the scale and quick mode stay off while
        ' charging and credit sales stay on.
        Dim miCajaId = sesionTurno?.CajaId
        usaBasculaEstaCaja = miCajaId.HasValue AndAlso ClienteApi.ObtenerCajaUsaBascula(miCajaId.Value)
        cajaDelTurnoId = miCajaId
        modoRapidoCaja = miCajaId.HasValue AndAlso ClienteApi.ObtenerCajaModoRapido(miCajaId.Value)

        ' Modo de operación de la caja (opcional; default NORMAL). El catálogo de
        ' las cajas ya lo trae; sólo localizamos NUESTRA caja en la lista.
        Try
            ' When there is no open session or the caja is not in the list, both allowed-mode
            ' fields keep their declared defaults, "AMBOS" and "AGRUPADO".
            Dim miCaja = If(miCajaId.HasValue,
                            ClienteApi.ObtenerCajasParaPuntoVenta(Sesion.SucursalPrincipalID, "").
                                FirstOrDefault(Function(c) c.CajaId = miCajaId.Value), Nothing)
            If miCaja IsNot Nothing Then
                modoCapturaPermitido = miCaja.ModoCaptura
                modoRenglonesPermitido = miCaja.ModoRenglones
                modoDetalleCaja = miCaja.ModoDetalle
            End If
        Catch
            ' si la consulta falla, queda el NORMAL por defecto de siempre.
            modoDetalleCaja = False
        End Try
        ' These lines must run after the per-caja quick-mode flag is read, so the allowed mode
        ' wins. With "AMBOS" neither line applies and the caja's own flag stays in force.
        If modoCapturaPermitido = "RAPIDO" Then modoRapidoCaja = True
        If modoCapturaPermitido = "NORMAL" Then modoRapidoCaja = False
        ' modo de renglones permitido por la caja.
        If modoRenglonesPermitido = "DETALLE" Then modoDetalleCaja = True
        If modoRenglonesPermitido = "AGRUPADO" Then modoDetalleCaja = False

        PintarModoCaptura()
        PintarModoRenglones()

        ' ¿Esta caja cobra / vende a crédito? Leemos una vez al abrir; los cambios
        ' se aplican al reabrir.
        cobraEstaCaja = Not miCajaId.HasValue OrElse ClienteApi.ObtenerCajaCobra(miCajaId.Value)
        vendeACreditoEstaCaja = Not miCajaId.HasValue OrElse ClienteApi.ObtenerCajaVendeACredito(miCajaId.Value)

        ' ¿Aparece el botón Reorden en esta caja? (NO un permiso del usuario).
        Try
            ' Any failure hides the Reorden button instead of stopping the screen from opening.
            muestraReordenEstaCaja = miCajaId.HasValue AndAlso ClienteApi.ObtenerCajaMuestraReorden(miCajaId.Value)
        Catch
            muestraReordenEstaCaja = False
        End Try

        ' Without an open session the ticket session id stays 0.
        If sesionTurno IsNot Nothing Then cajaSesionTicketsId = sesionTurno.Id

        ' Modo de tickets de la caja (default SERVIDOR).
        Dim miCaja2 = If(miCajaId.HasValue,
                         ClienteApi.ObtenerCajasParaPuntoVenta(Sesion.SucursalPrincipalID, "").
                             FirstOrDefault(Function(c) c.CajaId = miCajaId.Value), Nothing)
        ' The "SERVIDOR" default is replaced only when this caja appears in the list. It must be
        ' settled before franjaTickets.Iniciar receives it below.
        If miCaja2 IsNot Nothing Then modoTicketsCaja = miCaja2.ModoTickets

        ' Construye controles + layout manual, carga datos iniciales y aplica
        ' el tema visual del cliente.
        Construir()
        PrepararTablaDetalle()
        CargarCliente()
        CargarAlmacenPredeterminado()
        CargarLineas()
        CargarProductos()
        CargarTiposDocumento()
        ConteoGrid.NoAplica(Me)
        ConfirmacionGuardado.NoAplica(Me)
        ' The size and color settings below run after the theme, so where both set the same
        ' property these values are the ones that remain.
        TemaVisual.AplicarTema(Me)

        ' ── Retoques de tamaño ─────────────────────
        ' Zonas que crecen: los totales, contador de partidas, el
        ' label del artículo seleccionado y el grid del detalle.
        lblTotal.Font = New Font(Font.FontFamily, 50, FontStyle.Bold)
        lblPartidas.Font = New Font(Font.FontFamily, 40, FontStyle.Bold)
        lblArticuloSeleccionado.Font = New Font("Segoe UI", 30, FontStyle.Bold)
        ' Grid del detalle grande (renglones legibles). Filas y cabecera a 44/36px.
        grid.Font = New Font("Segoe UI", 12)
        grid.RowTemplate.Height = 44
        grid.ColumnHeadersHeight = ProductosPorPagina

        ' Franja de tickets guardados.
        franjaTickets.SetBounds(1090, 2, 780, AltoTextoTile)
        franjaTickets.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        franjaTickets.TextoGuardar = "Guardar ticket (F4)"
        Controls.Add(franjaTickets)
        ' Brought to front so the strip stays above controls built earlier that overlap its
        ' bounds.
        franjaTickets.BringToFront()
        ' Called after the strip is added to Controls and after modoTicketsCaja has its final
        ' value.
        franjaTickets.Iniciar(Me, modoTicketsCaja)

        ' Aviso de trabajo sin servidor.
        franjaSinServidor = TELTAREL.Offline.AvisoSinServidor.NuevaFranja(Me, Sub(hay As Boolean)
                                                                                ' The flag has to be updated before the strip is
                                                                                ' repositioned, because ColocarFranjaSinServidor
                                                                                ' depends on it.
                                                                                hayAvisoSinServidor = hay
                                                                                ColocarFranjaSinServidor()
                                                                            End Sub)
        franjaSinServidor.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        franjaSinServidor.Size = New Size(244, 100)
        franjaSinServidor.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(franjaSinServidor)
        ' Kept above the lines panel and the other controls that share its area.
        franjaSinServidor.BringToFront()

        ' El cambio de la FlowLayoutPanel debe redimensionarse cuando cambia el tamaño de la ventana
        AddHandler panelLineas.Resize, AddressOf panelLineas_Resize

        AddHandler panelLineas.Scroll, AddressOf PanelLineas_Scroll
        ' El aviso depende del ancho y del SCROLL de las lineas -> re-ajusta al cambiar AMBAS cosas.
        ColocarFranjaSinServidor()

        ' Cuando vuelves a la ventana de Punto de venta desde otra app se vuelve a
        ' enfocar el campo de nuevo.
        AddHandler Me.Activated, AddressOf VentaForm_Activated

        ' Ese mismo evento re-pinta el panel de reorden (por si el artículo
        ' seleccionado cambió mientras estábamos en los otros formularios).
        AddHandler Me.Activated, AddressOf FormaActivada

        grid.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        ' The totals labels show the empty sale from the start, before any row is added.
        RecalcularTotales()
        ' Leyendas del bloque de totales y resumen de partidas. Se agrandan para que se
        ' lean bien.
        cboCliente.Font = New Font("Segoe UI", 12)
        txtCodigo.Font = New Font("Segoe UI", 13)
        ' Campo CANTIDAD: número grande para que se lea de un vistazo al escribir/bascular.
        txtCantidad.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        lblSubtotal.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        lblDescuento.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        lblImpuestos.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        lblExistenciaSeleccionada.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        ' Barrido: en VentaForm cualquier label de 10pt o menos se agranda a 12.
        For Each c As Control In Controls
            ' Only top-level controls are swept; labels nested in other containers keep their
            ' size. It runs after the explicit fonts above, so lblExistenciaSeleccionada (declared
            ' at 9pt, set to 11pt) is left alone, while a label still at 9pt becomes 12pt.
            If TypeOf c Is Label AndAlso c.Font.Size <= 10 Then c.Font = New Font("Segoe UI", 12)
        Next
        For Each c As Control In grpVenta.Controls
            ' Inside grpVenta every label becomes 12pt whatever its size, including labels larger
            ' than 10pt.
            If TypeOf c Is Label Then c.Font = New Font("Segoe UI", 12)
        Next
        ' Color de fondo claro de los totales.
        lblTotal.BackColor = TemaVisual.FondoClaro
        lblPartidas.BackColor = TemaVisual.FondoClaro
        lblArticuloSeleccionado.BackColor = TemaVisual.FondoClaro
        ' Color de fondo claro de la existencia del artículo seleccionado.
        lblExistenciaSeleccionada.BackColor = TemaVisual.FondoClaro

        ' Color de fondo de línea activada
        If botonLineaActivo IsNot Nothing Then
            ' The guard is needed because no line button may be active yet at this point.
            botonLineaActivo.BackColor = Color.FromArgb(210, 230, 250)
        End If
        btnCobrar.BackColor = Color.FromArgb(39, 174, 96)
        btnCobrar.ForeColor = Color.White
        ' Color del botón de Depósito (entra dinero a la caja).
        btnDepositoRetiro.BackColor = Color.FromArgb(39, 174, 96)
        btnDepositoRetiro.ForeColor = Color.White
        btnCobros.BackColor = Color.FromArgb(44, 123, 229)
        btnCobros.ForeColor = Color.White
        btnPagoProveedores.BackColor = Color.FromArgb(192, 57, 43)
        btnPagoProveedores.ForeColor = Color.White
        btnPrecioMargen.BackColor = Color.FromArgb(120, 80, 160)
        btnPrecioMargen.ForeColor = Color.White

        ' Coloca el foco en Cantidad -
        txtCantidad.Focus()


        ' ────────────────── PARA HACER QUE SE OCUPE TODA LA PANTALLA AL INICIO ──────────────────

        ' Primero ponemos un tamaño fijo que se ajusta a la pantalla.
        ' Luego lo maximizamos
        WindowState = FormWindowState.Maximized

        ' Hacemos que la ventana sea deslizable tipo una pantalla táctil
        AutoScroll = True

        ' Mostrar peso de la bascula si caja usa bascula
        lblPesoBascula.Visible = usaBasculaEstaCaja
        ' The scale is connected only for a caja that uses it; otherwise the label stays hidden.
        If usaBasculaEstaCaja Then ConectarBasculaSiConfigurada()
    End Sub

    ' Evita que el rollo mueva la vista cuando un control recibe el foco.
    Protected Overrides Function ScrollToControl(activeControl As System.Windows.Forms.Control) As System.Drawing.Point
        ' Returning the current display location keeps the scroll position unchanged. With
        ' AutoScroll on, focusing a control would otherwise jump the view to that control.
        Return Me.DisplayRectangle.Location
    End Function


    ' ──────────────────────── Bascula ────────────────────────

    ' Si la caja usa bascula y hay configuracion, abre el puerto si aun no esta.
    ' Reusa la conexion global si ya estaba abierta. Si falla, deja un aviso
    ' no fatal: vender no se traba.
    Private Sub ConectarBasculaSiConfigurada()
        Dim puerto As String = ""
        Dim baud As Integer = 9600
        Dim prot As BasculaPos.ProtocoloBascula = Nothing
        BasculaCliente.CargarConfiguracion(puerto, baud, prot)
        ' With no port configured the method returns and leaves the label text untouched.
        If String.IsNullOrWhiteSpace(puerto) Then Return

        ' An already open connection is reused and the flag is left False, so closing this screen
        ' will not disconnect a port another screen opened.
        If Not BasculaPos.Conectado Then
            Try
                BasculaPos.Conectar(puerto, baud, prot)
                ' Set only after Conectar returns without error. A failed attempt leaves the flag
                ' False, so OnFormClosed never disconnects.
                basculaConectadaPorEstaPantalla = True
            Catch ex As Exception
                lblPesoBascula.Text = "Bascula: sin conexion"
                lblPesoBascula.ForeColor = Color.Firebrick
                Return
            End Try
        End If

        lblPesoBascula.Text = "Bascula: conectada"
        lblPesoBascula.ForeColor = Color.FromArgb(23, 42, 74)
    End Sub

    ' Pinta el peso que llega de la bascula
    Private Sub ActualizarEtiquetaBascula(lectura As LecturaBascula)
        If lectura Is Nothing Then
            lblPesoBascula.Text = "BASCULA SIN RESPUESTA - verificar conexion"
            lblPesoBascula.ForeColor = Color.White
            lblPesoBascula.BackColor = Color.Firebrick
            Return
        End If
        ' The no-response branch turns the background red, so it has to be reset on every real
        ' reading.
        lblPesoBascula.BackColor = SystemColors.Control
        lblPesoBascula.Text = "Bascula: " & FormatoPos.CantidadPrecisa(lectura.Peso) & " kg" &
        If(lectura.Estable, "", " (moviendose)")
        lblPesoBascula.ForeColor = If(lectura.Estable, Color.FromArgb(23, 42, 74), Color.DarkOrange)
    End Sub

    ' Solo desconectamos si esta ventana la abrio (flag) Y no hay OTRA pantalla de punto de venta/tactil viva:
    ' asi cerrarla NO tumba otra pantalla mas abajo de la pila.
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Disconnects only when this screen opened the port and no other VentaForm or
        ' VentaTactilForm is still open.
        If basculaConectadaPorEstaPantalla AndAlso Not OtraPantallaDeVentaAbierta() Then BasculaPos.Desconectar()
        MyBase.OnFormClosed(e)
    End Sub

    Private Function OtraPantallaDeVentaAbierta() As Boolean
        For Each f As Form In Application.OpenForms
            ' The form itself is skipped explicitly, so it never counts as another open screen.
            If f IsNot Me AndAlso (TypeOf f Is VentaForm OrElse TypeOf f Is VentaTactilForm) Then Return True
        Next
        Return False
    End Function

    ' Si hay tickets en memoria sin cobrar, hay que pedir confirmación --
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only a close started by the user asks for confirmation; other close reasons and closes
        ' already cancelled skip the prompt.
        If Not e.Cancel AndAlso e.CloseReason = CloseReason.UserClosing AndAlso franjaTickets.PendientesEnMemoria > 0 Then
            If MessageBox.Show(Me, "Hay " & franjaTickets.PendientesEnMemoria & " ticket(s) guardado(s) en esta pantalla sin cobrar." & Environment.NewLine & "Si la cierras se pierden. ¿Cerrar de todos modos?",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                e.Cancel = True
            End If
        End If
        ' The base call comes after e.Cancel is set, so FormClosing handlers see the final
        ' decision.
        MyBase.OnFormClosing(e)
    End Sub

#Region "Controles"
    ' el tipo de surtido en una gasolinera
    Private ReadOnly btnClienteSel, btnSurtidorSel As New Button With {
    .TextAlign = ContentAlignment.MiddleLeft,   ' Alinea el texto a la izquierda
    .UseMnemonic = False,                      ' Evita que el '&' sea tomado como tecla de acceso rápido
    .Font = New Font("Segoe UI", 12),           ' Deja el tamaño
    .FlatStyle = FlatStyle.Flat,               ' Opcional: estilo plano
    .BackColor = Color.White                  ' Opcional: color
}    ' botones de grande
#End Region

    ' Panel de Reorden (inventarios).
    Private reordenTitulos(-1) As String
    Private reordenValores(-1) As String
    ' Codigo (existencia, precio) del articulo escaneado: se muestra HASTA abajo.

    ' Select ACTIVO de los productos mostrados (DataTable del query).

    ' Leyenda en el pnlProductos de lo Más Vendido si se tiene bajo Costo

    ' modo de captura del cliente: False = clásico renglón por renglón;
    ' True = táctil, máximo volumen (solo botones tile).
    ' ¿el detalle se muestra suelto (cada escaneo un renglón) o agrupado
    ' (repetidos suman al renglón que ya estaba)?
    ' Modo de operación permitido por la caja ("AMBOS"/"NORMAL"/"RAPIDO") y
    ' de renglones ("AMBOS"/"AGRUPADO"/"DETALLE"). Vienen de la caja.


    ' --------- Botones -------------------

    ' Botones en el area derecha bajo el teclado (paginables, los con permiso).
    ' Control para el ingreso de valor cantidad por operador
    ' Etiqueta de conexion y lectura de la bascula

    ' Botones de unidad base/alterna, importe y pesar (ocultos al inicio).
    ' Botón ACEPTAR de los datos capturados en el grid
    ' Fila y columna que ese botón va a confirmar al tocarse como salida alternativa.

    ' texto "N unidades = M" del artículo seleccionado.

    ' flag de la caja: ¿usa báscula? Se lee al abrir y NO se refresca.
    ' id de la caja del turno activo. Se captura al abrir; nunca cambia durante
    ' la sesión.
    ' ¿Esta caja cobra / vende a crédito? Se leen al abrir y NO
    ' se refrescan en cada Activated. default True para no romper el flujo
    ' si la consulta falla al abrir.
    ' Aviso de trabajo sin servidor (se crea en el constructor).

    ' ──────────────────────────── Ajuste del Punto de Venta al ancho del monitor ────────────────────────────

    ' ─── Alto uniforme (en px) de la zona de texto de todos los elementos de producto

    ' Cache de unidades por artículo.
    Private ReadOnly unidadesPorArticulo As New Dictionary(Of Integer,
        (Cantidad As Integer, Nombre As String, AlternaId As Integer?, AlternaNombre As String))


    Private pendienteAutorizacionPrecio As (Integer, String, List(Of DataRow))?
    Private listaPrecioClienteVigente As (Integer, Integer)?

End Class
