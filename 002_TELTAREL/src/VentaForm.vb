' Point-of-sale sales screen whose constructor first finds the current user's open cash-register
' session, then reads that register's settings from the server: scale use, quick capture, capture
' and row modes, whether it charges or sells on credit, reorder display and ticket mode. With
' those settings fixed, it calls the build and load routines in order. It then applies the theme,
' overrides fonts and colors, and docks the ticket strip and the no-server banner at the top. The
' scale is shared by the whole machine, so this form connects it only when the register uses one.
' On close it disconnects the scale only if this form made the connection and no other sale screen
' is open. TieneVentaEnCurso tells callers whether the detail table still holds live rows.
Partial Public Class VentaForm
    Inherits Form
    Implements IVentaConTickets

    'Distancia que el teclado virtual sube el punto de venta.
    Private dyTeclado As Integer
    ''' <summary>
    ''' Ticket strip built with font size 10 and 36-pixel buttons; the constructor places it in the
    ''' top band and starts it with modoTicketsCaja.
    ''' </summary>
    Private ReadOnly franjaTickets As New FranjaTickets() With {.TamanoFuente = 10, .AltoBoton = 36}
    Private ReadOnly btnEnviarSurtidor As New Button() With {.Text = "Enviar", .TabStop = False}
    ''' <summary>
    ''' Holds the open session's Id, not the register's CajaId, and stays 0 when the user has no
    ''' open session.
    ''' </summary>
    Private cajaSesionTicketsId As Long
    ''' <summary>
    ''' Starts as "SERVIDOR" and is replaced only when the register is found in the point-of-sale
    ''' list; it is the mode handed to franjaTickets.Iniciar.
    ''' </summary>
    Private modoTicketsCaja As String = "SERVIDOR"
    Private ReadOnly panelLineas As New FlowLayoutPanel()
    Private ReadOnly grpVenta As New GroupBox() With {.Text = "Venta"}
    Private ReadOnly grpTotales As New GroupBox() With {.Text = ""}
    Private ReadOnly cboCliente As New ComboBox()
    Private ReadOnly cboSurtidor As New ComboBox()
    Private ReadOnly lblSurtidor As New Label() With {.Text = "Surtidor", .Width = 70}
    Private ReadOnly btnClienteSel As New Button() With {.TextAlign = ContentAlignment.MiddleLeft, .UseMnemonic = False, .Font = New Font("Segoe UI", 12), .FlatStyle = FlatStyle.Flat, .BackColor = Color.White}
    Private ReadOnly btnSurtidorSel As New Button() With {.TextAlign = ContentAlignment.MiddleLeft, .UseMnemonic = False, .Font = New Font("Segoe UI", 12), .FlatStyle = FlatStyle.Flat, .BackColor = Color.White}
    Private btnBuscarSurtidor As Button
    Private btnNuevoSurtidor As Button
    Private cajaPideSurtidor As Boolean
    Private ReadOnly cboTipoDocumento As New ComboBox()
    Private ReadOnly lblCredito As New Label()
    Private ReadOnly txtCodigo As New TextBox()
    Private ReadOnly panelProductos As New FlowLayoutPanel()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblSubtotal As New Label()
    Private ReadOnly lblDescuento As New Label()
    Private ReadOnly lblImpuestos As New Label()
    Private ReadOnly lblTotal As New Label()
    Private ReadOnly lblPartidas As New Label()
    Private ReadOnly detalle As New DataTable()
    Private actualizandoGrid As Boolean = False
    Private lineaSeleccionadaId As Integer?
    Private botonLineaActivo As Button
    Private botonProductoActivo As Button
    Private ReadOnly lblArticuloSeleccionado As New Label() With {.Font = New Font("Segoe UI", 30, FontStyle.Bold), .ForeColor = Color.Blue, .TextAlign = ContentAlignment.MiddleCenter, .AutoEllipsis = True, .AutoSize = False}
    Private ReadOnly pnlListas As New Panel()
    Private listasArticulo As New List(Of ListaEscalaVentaDTO)()
    Private unidadListas As String = ""
    Private unidadBultoListas As String = ""
    Private factorBultoListas As Decimal = 0D
    Private precioAlternaCliente As Decimal?
    Private ReadOnly pnlReorden As New Panel() With {.Visible = False}
    Private reordenTitulos As String() = New String() {}
    Private reordenValores As String() = New String() {}
    Private reordenBajo As Boolean
    Private muestraReordenEstaCaja As Boolean
    Private ReadOnly lblExistenciaSeleccionada As New Label() With {.Font = New Font("Segoe UI", 9, FontStyle.Bold), .ForeColor = Color.DimGray, .TextAlign = ContentAlignment.MiddleCenter, .AutoSize = False}
    Private ReadOnly productosFiltrados As New DataTable()
    Private paginaProductos As Integer = 0
    Private ReadOnly tipsProductos As New ToolTip()
    Private ReadOnly tipsLineas As New ToolTip()
    Private ReadOnly fuenteTile As New Font("Segoe UI", 8, FontStyle.Bold)
    Private lblBajoCosto As Label
    Private fichaBajoCosto As String = Nothing
    Private cayendoDeMasVendidos As Boolean = False
    Private Const ProductosPorPagina As Integer = 36
    Private Const ColumnasPorFila As Integer = 6
    Private modoRapidoCaja As Boolean = False
    Private modoDetalleCaja As Boolean = False
    ''' <summary>
    ''' Defaults stand when no register is found; "RAPIDO"/"NORMAL" and "DETALLE"/"AGRUPADO" force
    ''' the matching flag, any other value such as "AMBOS" leaves the server flag as read.
    ''' </summary>
    Private modoCapturaPermitido As String = "AMBOS"
    Private modoRenglonesPermitido As String = "AGRUPADO"
    Private ReadOnly btnModoRenglones As New Button() With {.FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
    Private ReadOnly btnModoCaptura As New Button() With {.FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 9, FontStyle.Bold)}
    Private almacenPredeterminadoId As Integer?
    Private ReadOnly btnCobrar As New Button()
    Private ReadOnly btnPrecioMargen As New Button()
    Private ReadOnly btnPrecios As New Button()
    Private ReadOnly btnCompras As New Button()
    Private muestraExistenciaCaja As Boolean = True
    Private ReadOnly btnCobros As New Button()
    Private ReadOnly btnPagoProveedores As New Button()
    Private ReadOnly btnDevolucion As New Button()
    Private muestraDevolucion As Boolean
    Private ReadOnly btnMermas As New Button()
    Private ReadOnly btnPedidos As New Button()
    Private ReadOnly btnExistenciasGrupo As New Button()
    Private puedeExistenciasGrupo As Boolean
    Private ReadOnly btnFacturarTicket As New Button()
    Private puedeFacturarTicket As Boolean
    Private ReadOnly btnTraspasos As New Button()
    Private puedeTraspasos As Boolean
    Private ReadOnly btnEliminarRenglon As New Button()
    Private ReadOnly btnLimpiar As New Button()
    Private ReadOnly btnSiguienteBotones As New Button()
    Private ReadOnly btnAtrasBotones As New Button()
    Private ReadOnly botonesCobro As New List(Of Button)()
    Private ReadOnly botonesOperaciones As New List(Of Button)()
    Private ReadOnly puedeVerseBoton As New Dictionary(Of Button, Boolean)()
    Private ReadOnly btnDepositoRetiro As New Button()
    Private ReadOnly txtCantidad As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly tecladoCantidad As New TecladoTactil(ModoTeclado.Numeros)
    Private ReadOnly tecladoBusqueda As New TecladoTactil(ModoTeclado.Letras)
    Private ReadOnly lblPesoBascula As New Label()
    Private basculaConectadaPorEstaPantalla As Boolean = False
    Private ReadOnly btnUnidadBase As New Button() With {.Visible = False, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .BackColor = Color.FromArgb(210, 230, 250)}
    Private ReadOnly btnUnidadAlterna As New Button() With {.Visible = False, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .BackColor = Color.FromArgb(210, 230, 250)}
    Private ReadOnly btnImporte As New Button() With {.Visible = False, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .BackColor = Color.FromArgb(215, 245, 215)}
    Private capturaPorImporte As Boolean = False
    Private ReadOnly btnPesar As New Button() With {.Visible = False, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 10, FontStyle.Bold), .BackColor = Color.FromArgb(255, 236, 200)}
    Private ReadOnly btnAceptarCeldaGrid As New Button() With {.Text = "Aceptar", .Visible = False, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 14, FontStyle.Bold), .BackColor = Color.FromArgb(39, 174, 96), .ForeColor = Color.White}
    Private filaEnEdicionGrid As DataRow
    Private columnaEnEdicionGrid As String
    Private modoMargen As String = "VENTA"
    Private articuloSeleccionadoId As Integer?
    Private unidadBaseIdSeleccionada As Integer?
    Private unidadAltIdSeleccionada As Integer?
    Private factorConversionSeleccionado As Decimal = 1D
    Private requiereBasculaSeleccionado As Boolean = False
    Private ReadOnly lblFactorConversion As New Label() With {.Visible = False, .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 8)}
    Private usaBasculaEstaCaja As Boolean = False
    ''' <summary>
    ''' The constructor declares a local with this same name, so the field is only filled through
    ''' Me.cajaDelTurnoId.
    ''' </summary>
    Private cajaDelTurnoId As Integer? = Nothing
    Private cajaAceptaPrecioMargen As Boolean
    Private modoMargenElegido As Boolean
    ''' <summary>
    ''' Both stay True when there is no register, so a user without an open session can still charge
    ''' and sell on credit.
    ''' </summary>
    Private cobraEstaCaja As Boolean = True
    Private vendeACreditoEstaCaja As Boolean = True
    Private franjaSinServidor As Label
    Private hayAvisoSinServidor As Boolean
    Private anchoDeDisenoAjustado As Boolean = False
    Private Const AltoTextoTile As Integer = 46
    Private Const BotonAncho As Integer = 92
    Private Const BotonAlto As Integer = 88
    Private Const FilaBoton1 As Integer = 50
    Private Const FilaBoton2 As Integer = 145
    Private invPuedeMermar As Boolean
    Private invPuedeInversa As Boolean
    Private colorProductoActivo As Color = SystemColors.Control
    Private ReadOnly unidadesPorArticulo As New Dictionary(Of Integer, (Integer, String, Integer?, String))()
    Private nombresListaPrecio As Dictionary(Of Integer, String)
    Private tipoDocumentoActual As TipoDocumentoInfo
    Private fichaCambioPrecio As String
    Private genCarrito As Long?
    Private infoClienteActual As ClienteInfoDocumentoDTO

    Public ReadOnly Property TieneVentaEnCurso As Boolean
        Get
            ' Rows marked Deleted remain in the collection until changes are accepted, so they are
            ' filtered out here; an empty table gives False.
            Return detalle.Rows.Cast(Of DataRow)().Any(Function(r) Not (r.RowState = DataRowState.Deleted))
        End Get
    End Property

    Public Sub New()

        Me.Text = "Punto de venta"
        AvisoMercanciaHermana.Iniciar(Me)
        AvisoTraspasosCaja.Iniciar(Me)
        Me.Width = 1900
        Me.Height = 1435
        Dim cajaAbierta = TELTAREL.ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        ' The CType makes the If return Integer?; with a bare Nothing the result would be typed
        ' Integer and a missing session would become register 0 instead of no value.
        Dim cajaDelTurnoId As Integer? = If(cajaAbierta Is Nothing, CType(Nothing, Integer?), cajaAbierta.CajaId)
        ' AndAlso skips the server call when there is no register, leaving scale use False.
        usaBasculaEstaCaja = cajaDelTurnoId.HasValue AndAlso ClienteApi.ObtenerCajaUsaBascula(cajaDelTurnoId.Value)
        Me.cajaDelTurnoId = cajaDelTurnoId
        ' Server's quick-capture flag, which the fixed ModoCaptura below can still overrule.
        modoRapidoCaja = cajaDelTurnoId.HasValue AndAlso ClienteApi.ObtenerCajaModoRapido(cajaDelTurnoId.Value)
        ' Modo de captura y renglones por CAJA (ModoCaptura / ModoRenglones).
        Dim cajaPV As CajaPuntoVentaDTO = Nothing
        Try
            ' Fetches every point-of-sale register of the main branch with an empty filter and
            ' picks the one matching the turn's register; no register or no match leaves the
            ' defaults.
            cajaPV = If(cajaDelTurnoId.HasValue,
                System.Linq.Enumerable.FirstOrDefault(ClienteApi.ObtenerCajasParaPuntoVenta(Sesion.SucursalPrincipalID, ""), Function(c) c.Id = cajaDelTurnoId.Value), Nothing)
            If cajaPV IsNot Nothing Then
                modoCapturaPermitido = cajaPV.ModoCaptura
                modoRenglonesPermitido = cajaPV.ModoRenglones
                modoDetalleCaja = cajaPV.ModoDetalle
            End If
        Catch
            ' A failed fetch only clears the detail flag; the permitted capture and row modes keep
            ' their defaults and still drive the forcing below.
            modoDetalleCaja = False
        End Try
        ' En una caja con modo fijo (rapido/normal, detalle/agrupado) el boton no opera:
        ' el modo queda fijo y se respeta el permitido.
        If modoCapturaPermitido = "RAPIDO" Then modoRapidoCaja = True
        ' Example: a register with ModoCaptura "NORMAL" ends with modoRapidoCaja False even if the
        ' server flag said quick; with no register, the "AGRUPADO" default forces detail mode off.
        If modoCapturaPermitido = "NORMAL" Then modoRapidoCaja = False
        If modoRenglonesPermitido = "DETALLE" Then modoDetalleCaja = True
        If modoRenglonesPermitido = "AGRUPADO" Then modoDetalleCaja = False
        ' Painting runs only after the forced modes are settled, so the buttons show the final
        ' state.
        PintarModoCaptura()   ' refleja el modo en el boton
        PintarModoRenglones()
        ' Double negation: no register gives True, otherwise the result equals ObtenerCajaCobra;
        ' for example a register that does not charge gives Not (True AndAlso True) = False.
        cobraEstaCaja = Not (cajaDelTurnoId.HasValue AndAlso Not ClienteApi.ObtenerCajaCobra(cajaDelTurnoId.Value))
        vendeACreditoEstaCaja = Not (cajaDelTurnoId.HasValue AndAlso Not ClienteApi.ObtenerCajaVendeACredito(cajaDelTurnoId.Value))
        Try
            ' Any error from this call is swallowed and the reorder panel stays off.
            muestraReordenEstaCaja = cajaDelTurnoId.HasValue AndAlso ClienteApi.ObtenerCajaMuestraReorden(cajaDelTurnoId.Value)
        Catch
            muestraReordenEstaCaja = False 'servidor aun sin la columna / no configurado
        End Try
        If cajaAbierta IsNot Nothing Then cajaSesionTicketsId = cajaAbierta.Id
        ' El punto de venta toma el modo de tickets de su caja activa.
        If cajaDelTurnoId.HasValue Then
            ' Reads the register list a second time, independent of cajaPV, to take ModoTickets;
            ' an unmatched register keeps "SERVIDOR".
            Dim cajaPuntoVenta = System.Linq.Enumerable.FirstOrDefault(ClienteApi.ObtenerCajasParaPuntoVenta(Sesion.SucursalPrincipalID, ""), Function(c) c.Id = cajaDelTurnoId.Value)
            If cajaPuntoVenta IsNot Nothing Then modoTicketsCaja = cajaPuntoVenta.ModoTickets
        End If
        ' Building and loading run after every register flag above is set, so they see the final
        ' modes.
        Construir()
        PrepararTablaDetalle()
        CargarCliente()
        CargarAlmacenPredeterminado()
        CargarLineas()
        CargarProductos()
        CargarTiposDocumento()
        ConteoGrid.NoAplica(Me)
        ConfirmacionGuardado.NoAplica(Me)
        ' Font and color assignments below run after the theme, so they replace whatever the theme
        ' set on those same properties.
        TemaVisual.AplicarTema(Me)
        lblTotal.Font = New Font(Me.Font.FontFamily, 50, FontStyle.Bold) 'monto de total
        lblPartidas.Font = New Font(Me.Font.FontFamily, 40, FontStyle.Bold)
        lblArticuloSeleccionado.Font = New Font("Segoe UI", 30, FontStyle.Bold) 'PRODUCTO seleccionado
        grid.Font = New Font("Segoe UI", 12)
        grid.RowTemplate.Height = 44
        grid.ColumnHeadersHeight = 36
        'Franja de tickets en sustitucion del titulo y la foto del punto de venta.
        franjaTickets.SetBounds(1090, 2, 780, 46)
        franjaTickets.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        franjaTickets.TextoGuardar = "Guardar ticket (F4)"
        Controls.Add(franjaTickets)
        franjaTickets.BringToFront()
        franjaTickets.Iniciar(Me, modoTicketsCaja)
        'Aviso de servidor sin conexion, en la misma franja.
        franjaSinServidor = Offline.AvisoSinServidor.NuevaFranja(Me, Sub(hay)
                                                                         hayAvisoSinServidor = hay
                                                                         ColocarFranjaSinServidor()
                                                                     End Sub)
        franjaSinServidor.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        franjaSinServidor.Size = New Size(244, 100)
        franjaSinServidor.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(franjaSinServidor)
        franjaSinServidor.BringToFront() 'delante de los paneles maximizados (punto de venta digital)

        'Cada vez que el area del carrito cambia de tamaño (al seleccionar
        'o deseleccionar un boton grande, el area crece o se achica), se
        're-distribuye la cantidad de botones por fila para que siempre
        'llenen toda la linea.
        AddHandler panelLineas.Resize, AddressOf panelLineas_RecalcularLayout
        ' Las columnas del carrito siguen a la barra de desplazamiento vertical al aparecer.
        AddHandler panelLineas.Scroll, Sub() Me.BeginInvoke(New MethodInvoker(Sub() AntenaDatos.AjustarHuecoScrollPanel(panelLineas)))
        ' Initial placement, since the callback only fires when the warning state changes.
        ColocarFranjaSinServidor()
        ' Both handlers run on every activation, not only on first show.
        AddHandler Me.Activated, AddressOf UbicarTeclado
        AddHandler Me.Activated, AddressOf AjustarSuperficieGrid
        grid.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        ' Runs after the header style is set so the totals formatting is reapplied with the final
        ' column styles.
        RecalcularTotales() 'reaplica el formato resaltado ya con el estilo de las columnas
        cboCliente.Font = New Font("Segoe UI", 12)
        txtCodigo.Font = New Font("Segoe UI", 13)
        txtCantidad.Font = New Font("Segoe UI", 16, FontStyle.Bold) 'cantidad p/buscar articulos
        lblSubtotal.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        lblDescuento.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        lblImpuestos.Font = New Font("Segoe UI", 13, FontStyle.Bold)
        lblExistenciaSeleccionada.Font = New Font("Segoe UI", 11, FontStyle.Bold)

        'esto para todos los label que se vean ilegibles
        For Each ctrl As Control In Me.Controls
            If TypeOf ctrl Is Label AndAlso ctrl.Font.Size <= 10 Then
                ctrl.Font = New Font("Segoe UI", 12)
            End If
        Next
        ' Labels directly inside grpVenta are set to 12 whatever their current size.
        For Each ctrl As Control In grpVenta.Controls
            If TypeOf ctrl Is Label Then
                ctrl.Font = New Font("Segoe UI", 12)
            End If
        Next

        'Fondo de los labels al fondo del formulario
        lblTotal.BackColor = TemaVisual.FondoClaro
        lblPartidas.BackColor = TemaVisual.FondoClaro
        lblArticuloSeleccionado.BackColor = TemaVisual.FondoClaro
        lblExistenciaSeleccionada.BackColor = TemaVisual.FondoClaro
        ' Colors the active line button only if one is already assigned at this point; otherwise
        ' nothing is painted.
        If botonLineaActivo IsNot Nothing Then
            botonLineaActivo.BackColor = Color.FromArgb(210, 230, 250)
        End If
        btnCobrar.BackColor = Color.FromArgb(39, 174, 96) 'verde (cobro)
        btnCobrar.ForeColor = Color.White
        btnDepositoRetiro.BackColor = Color.FromArgb(39, 174, 96) 'verde como cobro
        btnDepositoRetiro.ForeColor = Color.White
        btnCobros.BackColor = Color.FromArgb(44, 123, 229) 'azul
        btnCobros.ForeColor = Color.White
        btnPagoProveedores.BackColor = Color.FromArgb(192, 57, 43) 'rojo
        btnPagoProveedores.ForeColor = Color.White
        btnPrecioMargen.BackColor = Color.FromArgb(120, 80, 160) ' morado
        btnPrecioMargen.ForeColor = Color.White

        txtCantidad.Focus()
        Me.WindowState = FormWindowState.Maximized
        ' AutoScroll is why ScrollToControl is overridden below.
        Me.AutoScroll = True

        'Indicador del peso de la bascula. Solo se muestra y conecta si la
        'caja del turno tiene activo "Usar bascula" en Configuracion.
        lblPesoBascula.Visible = usaBasculaEstaCaja
        If usaBasculaEstaCaja Then ConectarBasculaSiConfigurada()
    End Sub

    'Evita que el formulario se desplace solo al enfocar un control.
    Protected Overrides Function ScrollToControl(activeControl As Control) As Point
        ' Returning the current display origin keeps the scroll position unchanged when a control
        ' takes focus.
        Return Me.DisplayRectangle.Location
    End Function

    Private Sub ConectarBasculaSiConfigurada()
        ' puerto, baudios and protocolo start as empty, 9600 and Nothing and are read back after
        ' CargarConfiguracion; a blank port ends here with the indicator text untouched.
        Dim puerto As String = ""
        Dim baudios As Integer = 9600
        Dim protocolo As BasculaPos.ProtocoloBascula = Nothing
        BasculaCliente.CargarConfiguracion(puerto, baudios, protocolo)
        If String.IsNullOrWhiteSpace(puerto) Then Exit Sub 'no configurada
        ' If another screen already connected the scale it is reused, and the ownership flag stays
        ' False so closing this form will not disconnect it.
        If Not BasculaPos.Conectado Then
            Try
                BasculaPos.Conectar(puerto, baudios, protocolo)
                ' Set only after Conectar returns without error; a failure leaves it False, shows
                ' the red message and skips the "conectada" text.
                basculaConectadaPorEstaPantalla = True
            Catch ex As Exception
                lblPesoBascula.Text = "Bascula: sin conexion"
                lblPesoBascula.ForeColor = Color.Firebrick
                Exit Sub
            End Try
        End If
        lblPesoBascula.Text = "Bascula: conectada"
        lblPesoBascula.ForeColor = Color.FromArgb(23, 42, 74)
    End Sub

    Private Sub ActualizarEtiquetaBascula(lectura As LecturaBascula)
        ' A null reading means no recent data, shown as a white-on-red warning.
        If lectura Is Nothing Then
            'Sin lecturas recientes de la bascula -> se avisa fuerte.
            lblPesoBascula.Text = "BASCULA SIN RESPUESTA - verificar conexion"
            lblPesoBascula.ForeColor = Color.White
            lblPesoBascula.BackColor = Color.Firebrick
            Exit Sub
        End If
        ' Resets the background so a previous no-response warning does not persist once readings
        ' return.
        lblPesoBascula.BackColor = SystemColors.Control
        lblPesoBascula.Text = "Bascula: " & FormatoPos.CantidadPrecisa(lectura.Peso) & " kg" & If(lectura.Estable, "", " (moviendose)")
        ' Stable weight is dark blue, moving weight orange with "(moviendose)" appended.
        lblPesoBascula.ForeColor = If(lectura.Estable, Color.FromArgb(23, 42, 74), Color.DarkOrange)
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        'La bascula la lee el equipo entero (no es por forma): solo se libera al
        'cerrar esta pantalla si fue la que la conecto y no hay otra venta abierta.
        If basculaConectadaPorEstaPantalla AndAlso Not OtraPantallaDeVentaAbierta() Then
            BasculaPos.Desconectar()
        End If
        ' Disconnecting happens before the base call, so FormClosed subscribers run after the
        ' scale is released.
        MyBase.OnFormClosed(e)
    End Sub

    Private Function OtraPantallaDeVentaAbierta() As Boolean
        For Each f As Form In Application.OpenForms
            ' Excludes this form itself and counts both the regular and touch sale screens as
            ' users of the scale.
            If f IsNot Me AndAlso (TypeOf f Is VentaForm OrElse TypeOf f Is VentaTactilForm) Then
                Return True
            End If
        Next
        Return False
    End Function
End Class
