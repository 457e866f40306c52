''' <summary>
''' Punto de venta en pantalla táctil (opción Cajero > Venta táctil).
'''
''' Pensada para que un cajero escanee, busque o vaya tocando artículos que
''' agrega a un carrito: lista de artículos con cantidad, unidad, precio y total
''' de la línea, y abajo los importes (artículos, impuestos y total). El carrito
''' se calcula con el servidor, así precio e impuesto salen igual que en sistema:
''' la vista no multiplica nada.
''' </summary>
Public Class VentaTactilForm
    Inherits Form
    Implements IVentaConTickets

    ''' <summary>
    ''' cajaSesionId and cajaId come from the user's open cash session. Without one they stay 0 and
    ''' Nothing, and every caja setting below keeps its default.
    ''' </summary>
    Private ReadOnly cajaSesionId As Long
    Private ReadOnly cajaId As Integer?
    Private muestraExistenciaCaja As Boolean = True
    Private ReadOnly cajaCodigo As String = ""
    Private modoDetalleCaja As Boolean
    Private almacenId As Integer?
    Private ReadOnly cobraEstaCaja As Boolean = True
    Private ReadOnly tipoDocumentoCodigo As String = ""
    Private ReadOnly ocultarSinExistencia As Boolean
    Private ReadOnly monedaId As Integer

    Private Class RenglonTactil
        Public ArticuloId As Integer
        Public Codigo As String = ""
        Public Descripcion As String = ""
        Public UnidadId As Integer?
        Public UnidadCodigo As String = ""
        Public Cantidad As Decimal
        Public Precio As Decimal
        Public PrecioListaBase As Decimal
        Public DescuentoImporte As Decimal
        Public ImpuestoImporte As Decimal
        Public TotalLinea As Decimal
        ' Precio con el que se guardo el ticket retomado. Nothing = no viene de
        ' un ticket guardado: ahi el precio fresco es lo correcto, no se avisa nada.
        Public PrecioGuardado As Decimal?
        ' Aviso del servidor sobre la linea al traer el ticket.
        Public AvisoTicket As String = ""
        ''' <summary>
        ''' MemberwiseClone is a shallow copy. Every field is a value type, a nullable value or an
        ''' immutable String, so the copy shares nothing mutable with the original.
        ''' </summary>
        Public Function Copia() As RenglonTactil
            Return DirectCast(MemberwiseClone(), RenglonTactil)
        End Function
    End Class

    ' Cliente del punto de venta para sacar su precio específico. Sin cliente =
    ' público en general, lista 1. Si el cliente es de una empresa hermana, el
    ' precio puede salir al costo.
    Private clienteId As Integer? = Nothing
    Private clienteNombre As String = "Publico en general"
    Private clienteAlCosto As Boolean
    Private clienteEsGrupo As Boolean
    Private formaPagoSeleccionadaEsCredito As Boolean
    ''' <summary>
    ''' UseMnemonic False shows an ampersand in a client name as literal text instead of an
    ''' access-key underline.
    ''' </summary>
    Private ReadOnly btnCliente As New Button With {.Text = "Cliente: Publico en general   (tocar: elegir)", .FlatStyle = FlatStyle.Flat, .UseMnemonic = False}
    Private ReadOnly btnQuitarCliente As New Button With {.Text = "✕", .FlatStyle = FlatStyle.Flat, .Visible = False}
    ''' <summary>
    ''' List 1 is the general public's list. FijarCliente replaces it with the client's own list, or
    ''' falls back to 1 when the client has none.
    ''' </summary>
    Private listaPrecioId As Integer = 1

    ' Letra de los tiles de articulo: que se lea a distancia.
    Private ReadOnly fuenteTileTactil As New Font("Segoe UI", 9, FontStyle.Bold)

    ''' <summary>
    ''' Row order matters. The server calculation, the below-cost evaluation and the row buttons all
    ''' match rows by their position in this list.
    ''' </summary>
    Private ReadOnly carrito As New List(Of RenglonTactil)
    Private ReadOnly franjaTickets As New FranjaTickets With {.TamanoFuente = 11.0!, .AltoBoton = 42, .Dock = DockStyle.Fill}
    Private modoTicketsCaja As String = "SERVIDOR"
    ' Ficha de autorización de bajo costo con la que se vende este carrito.
    Private fichaBajoCosto As String = Nothing
    ' True cuando la ultima llamada a FijarCantidad aplico la cantidad al renglon.
    Private cantidadAplicada As Boolean

#Region "Pantalla"

    ' Un solo grid de tiles y un solo grid de carrito. El layout calcula el
    ' tamaño de los tiles y un tile de navegación los pagina. Las familias
    ' del catálogo son un selector, no un filtro de la cuadrícula.
    Private ReadOnly lblContexto As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly panelFamilias As New FlowLayoutPanel
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly panelTiles As New FlowLayoutPanel
    Private ReadOnly lblPagina As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleCenter}
    Private ReadOnly panelCarrito As New FlowLayoutPanel
    Private ReadOnly lblPiezas As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleRight}
    Private ReadOnly lblImpuestos As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleRight}
    Private ReadOnly lblTotal As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleRight}
    ' Todas las acciones de la pantalla. Se cablean en Construir, abajo.
    Private ReadOnly btnCobrar As New Button
    Private ReadOnly btnVaciar As New Button With {.Text = "Vaciar"}
    ' Aviso arriba de los totales, con un Deshacer al lado.
    Private ReadOnly panelAviso As New Panel With {.Visible = False}
    Private ReadOnly lblAviso As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly btnDeshacer As New Button With {.Text = "Deshacer"}
    ''' <summary>
    ''' MostrarAviso replaces this 6000 ms on every notice: 8000 with Deshacer, 4000 without.
    ''' </summary>
    Private ReadOnly temporizadorAviso As New Timer With {.Interval = 6000}
    ''' <summary>
    ''' There are two kinds of undo state. ultimoQuitado and ultimoQuitadoIndice hold one removed
    ''' row, and carritoVaciado holds a whole emptied cart. Deshacer decides which one applies.
    ''' </summary>
    Private ultimoQuitado As RenglonTactil = Nothing
    Private ultimoQuitadoIndice As Integer = -1
    Private carritoVaciado As List(Of RenglonTactil) = Nothing
    Private lineaSeleccionadaId As Integer? = Nothing
    Private botonFamiliaActiva As Button = Nothing
    ''' <summary>
    ''' CargarProductos rebuilds this schema on every load. existencia_mostrar and existencia_baja
    ''' default to False when the server does not send them.
    ''' </summary>
    Private ReadOnly productosFiltrados As New DataTable
    Private paginaProductos As Integer = 0
    Private ReadOnly tipsTiles As New ToolTip
    Private ReadOnly tipsCarrito As New ToolTip
    ' Aire entre los tiles de articulo.
    Private MargenTile As Integer = 4


#End Region

    ' Modo compacto: pantalla baja (800 px o menos) o caja marcada como compacta.
    ' Barra angosta, fila de acciones en la cabecera, carrito con controles más chicos.
    Private modoCompactoCaja As Boolean = False

    ''' <summary>
    ''' This guard is set while CargarProductos falls from an empty Favoritos to another family, so
    ''' that second load cannot start the fallback again.
    ''' </summary>
    Private cayendoDeMasVendidos As Boolean = False

    ' Valor según el modo de la pantalla: normal o compacto.
    Private Function SegunModo(normal As Integer, compacto As Integer) As Integer
        Return If(modoCompactoCaja, compacto, normal)
    End Function


#Region "Teclado numérico en hoja"

    Private ReadOnly hojaNumero As New Panel With {.Visible = False}
    Private ReadOnly lblNumTitulo As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly lblNumInfo As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly txtNumValor As New TextBox With {.ReadOnly = True, .TextAlign = HorizontalAlignment.Right} ' el teclado táctil escribe a su TextoAsociado
    Private ReadOnly btnNumModoCantidad As New Button With {.Text = "Cantidad"}
    Private ReadOnly btnNumModoImporte As New Button With {.Text = "Importe $"}
    Private ReadOnly panelNumUnidades As New FlowLayoutPanel
    Private capturaPorImporte As Boolean = False
    Private numArticuloId As Integer = 0
    ''' <summary>
    ''' -1 means the keypad was opened from a product tile and will add a new row. 0 or more is the
    ''' cart row being edited.
    ''' </summary>
    Private numIndiceCarrito As Integer = -1
    Private numUnidades As New List(Of (UnidadId As Integer?, Codigo As String))

#End Region

#Region "Cobro en hoja"

    Private ReadOnly hojaCobro As New Panel With {.Visible = False}
    Private selectorCopias As SelectorCopiasTicket
    Private ReadOnly lblCbTotal As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleRight}
    Private ReadOnly panelCbFormas As New FlowLayoutPanel
    Private ReadOnly txtCbRecibido As New TextBox With {.ReadOnly = True, .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly lblCbCambio As New Label With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleRight}
    Private ReadOnly btnCbConfirmar As New Button With {.Text = "Confirmar venta"}
    Private formaPagoSeleccionadaId As Integer? = Nothing
    Private formaPagoSeleccionadaCodigo As String = ""
    Private formaPagoSeleccionadaNombre As String = ""
    Private botonFormaActiva As Button = Nothing
    Private ReadOnly panelCbPad As New TableLayoutPanel

#End Region

#Region "Ticket"

    Private ReadOnly hojaTicket As New Panel With {.Visible = False}
    Private ReadOnly txtTicket As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    ''' <summary>
    ''' This stays 0 until a sale is registered. The reprint button prints whatever id is held here.
    ''' </summary>
    Private documentoRecienEmitido As Long = 0
    Private copiasRecienPedidas As Integer = 1
    Private copiasPorDefectoCaja As Integer = 1

#End Region

    Private ReadOnly lineaAcciones As New TableLayoutPanel
    Private ReadOnly ToolTipAcciones As New ToolTip

    ''' <summary>
    ''' True si en la pantalla ya hay productos metidos en el carrito.
    ''' </summary>
    Public ReadOnly Property TieneVentaEnCurso As Boolean
        Get
            Return carrito.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Punto de venta en pantalla táctil (opción Cajero > Venta táctil).
    ''' </summary>
    Public Sub New()
        Text = "Punto de venta"
        WindowState = FormWindowState.Maximized
        AvisoMercanciaHermana.Iniciar(Me)
        StartPosition = FormStartPosition.Manual
        MinimumSize = New Size(1200, 740)
        Size = New Size(1500, 900)
        KeyPreview = True

        ' With no open session, cajaId stays Nothing, the caja block below is skipped and the
        ' screen runs without an almacén.
        Dim sesionCaja = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        If sesionCaja IsNot Nothing Then
            cajaSesionId = sesionCaja.Id
            cajaId = sesionCaja.CajaId
        End If
        ' La caja manda el almacén con el que se vende, si se muestra existencia
        ' en los tiles, si cobra, el tipo de documento, las copias del ticket y
        ' el modo de renglones del carrito.
        If cajaId.HasValue Then
            ' Only the main branch's cajas of type MOSTRADOR or TACTIL are searched. If the
            ' session's caja is not among them, every caja setting keeps its default.
            Dim caja = ClienteApi.ObtenerCajasParaPuntoVenta(Sesion.SucursalPrincipalID, "MOSTRADOR,TACTIL").FirstOrDefault(Function(c) c.Id = cajaId.Value)
            If caja IsNot Nothing Then
                cajaCodigo = caja.Codigo
                almacenId = caja.AlmacenId
                muestraExistenciaCaja = caja.MuestraExistencia
                cobraEstaCaja = caja.Cobra
                tipoDocumentoCodigo = caja.TipoDocumentoVenta
                ' A caja configured with 0 or fewer copies still prints one.
                copiasPorDefectoCaja = Math.Max(1, caja.CopiasTicket)
                modoTicketsCaja = caja.ModoTickets
                modoCompactoCaja = caja.ModoCompacto
                ' In detail mode each tap opens its own row. That applies when the caja is
                ' DETALLE, or AMBOS with its ModoDetalle flag on. Any other value sums taps into
                ' one row.
                modoDetalleCaja = caja.ModoRenglones = "DETALLE" OrElse (caja.ModoRenglones = "AMBOS" AndAlso caja.ModoDetalle)
            End If
        End If
        ' Una pantalla baja se queda en compacto.
        If Screen.FromPoint(System.Windows.Forms.Cursor.Position).Bounds.Height <= 800 Then modoCompactoCaja = True
        If modoCompactoCaja Then
            MinimumSize = New Size(1000, 640)
            WindowState = FormWindowState.Normal
            ' The form starts borderless and not maximized. At Load, PonerLineaAcciones either
            ' fits it to the MDI client or gives it back a sizable, maximized window.
            FormBorderStyle = FormBorderStyle.None
            ShowIcon = False
            MargenTile = 3
            ' Assigning a ReadOnly field is allowed here because this is the constructor.
            fuenteTileTactil = New Font("Segoe UI", 8.5!, FontStyle.Bold)
            franjaTickets.AltoBoton = 40
        End If
        ' Que los articulos agotados tampoco aparezcan en los tiles: lo pone la
        ' sucursal. Sin almacén de caja, nada se filtra.
        ocultarSinExistencia = almacenId.HasValue AndAlso ClienteApi.PosOcultaSinExistencia(Sesion.SucursalPrincipalID)
        monedaId = ClienteApi.ObtenerMonedaPredeterminadaId()

        ' Construir must run first, because CargarFamilias and RepintarCarrito fill panels that it
        ' creates.
        Construir()
        CargarFamilias()
        RepintarCarrito()

        TemaVisual.AplicarTema(Me)
        ReafirmarFuentesGrandes()

        franjaTickets.Iniciar(Me, modoTicketsCaja)
        ' Refrescar la franja al regresar a la pantalla, salvo que lleve los
        ' tickets en memoria.
        AddHandler Me.Activated,
            Sub()
                ' Tickets held in memory live only in the strip, so a refresh from the server
                ' would not bring them back.
                If franjaTickets.EnMemoria Then Return
                franjaTickets.Refrescar()
            End Sub

        ConteoGrid.NoAplica(Me)
        ConfirmacionGuardado.NoAplica(Me)
    End Sub


    ''' <summary>
    ''' Los textos grandes de la pantalla: se les fija su fuente al final,
    ''' después de aplicar el tema.
    ''' </summary>
    Private Sub ReafirmarFuentesGrandes()
        lblTotal.Font = New Font(Font.FontFamily, SegunModo(34, 26), FontStyle.Bold)
        lblPiezas.Font = New Font(Font.FontFamily, 14, FontStyle.Bold)
        lblContexto.Font = New Font(Font.FontFamily, 11, FontStyle.Bold)
        txtCodigo.Font = New Font("Segoe UI", 14)
        btnCobrar.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        txtNumValor.Font = New Font("Segoe UI", SegunModo(26, 22), FontStyle.Bold)
        lblNumTitulo.Font = New Font("Segoe UI", SegunModo(16, 14), FontStyle.Bold)
        txtCbRecibido.Font = New Font("Segoe UI", SegunModo(26, 22), FontStyle.Bold)
        lblCbTotal.Font = New Font("Segoe UI", SegunModo(26, 22), FontStyle.Bold)
        lblCbCambio.Font = New Font("Segoe UI", SegunModo(26, 22), FontStyle.Bold)
        txtTicket.Font = New Font(FontFamily.GenericMonospace, 10)
    End Sub


#Region "Construcción de la pantalla"

    ''' <summary>
    ''' Arma la pantalla: cabecera de contexto, banda de tickets y, abajo,
    ''' familias, tiles de productos y el carrito con sus totales y botones.
    ''' </summary>
    Private Sub Construir()
        ' Tres filas: contexto, banda de tickets y el cuerpo.
        Dim baseLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 3}
        baseLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(52, 44)))
        baseLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(50, 46)))
        baseLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        baseLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, SegunModo(200, 130)))
        baseLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        baseLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, SegunModo(480, 390)))

        lblContexto.Dock = DockStyle.Fill
        lblContexto.Text = ArmarContexto()
        If modoCompactoCaja Then
            ' El contexto y las acciones van en una sola cabecera de dos columnas:
            ' contexto a la izquierda y las acciones a la derecha. El ancho de las
            ' acciones se fija al cargar la forma (PonerLineaAcciones).
            lineaAcciones.Dock = DockStyle.Fill
            lineaAcciones.RowCount = 1
            lineaAcciones.ColumnCount = 1
            lineaAcciones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            lineaAcciones.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            lineaAcciones.Margin = Padding.Empty

            Dim cabJuntas As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = Padding.Empty}
            cabJuntas.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            cabJuntas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' A width of 0 hides the actions until Load, when PonerLineaAcciones sets the real
            ' width.
            cabJuntas.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 0))
            cabJuntas.Controls.Add(lblContexto, 0, 0)
            cabJuntas.Controls.Add(lineaAcciones, 1, 0)
            baseLayout.Controls.Add(cabJuntas, 0, 0)
            baseLayout.SetColumnSpan(cabJuntas, 3)
            ' This is deferred to Load, once any MDI parent has been assigned to the form.
            AddHandler Load, Sub() PonerLineaAcciones(cabJuntas)
        Else
            baseLayout.Controls.Add(lblContexto, 0, 0)
            baseLayout.SetColumnSpan(lblContexto, 3)
        End If

        ' Banda al ancho de toda la pantalla.
        baseLayout.Controls.Add(franjaTickets, 0, 1)
        baseLayout.SetColumnSpan(franjaTickets, 3)

        panelFamilias.Dock = DockStyle.Fill
        panelFamilias.FlowDirection = FlowDirection.TopDown
        panelFamilias.WrapContents = False
        panelFamilias.AutoScroll = True
        baseLayout.Controls.Add(panelFamilias, 0, 2)

        Dim colMed As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        colMed.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(50, 46)))
        colMed.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        colMed.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(50, 24)))
        txtCodigo.Dock = DockStyle.Fill
        txtCodigo.Margin = If(modoCompactoCaja, New Padding(6, 6, 6, 4), New Padding(6, 8, 6, 6))
        colMed.Controls.Add(txtCodigo, 0, 0)
        AddHandler txtCodigo.KeyDown, AddressOf CodigoKeyDown
        panelTiles.Dock = DockStyle.Fill
        panelTiles.FlowDirection = FlowDirection.LeftToRight
        panelTiles.WrapContents = True
        panelTiles.AutoScroll = False
        colMed.Controls.Add(panelTiles, 0, 1)
        lblPagina.Dock = DockStyle.Fill
        colMed.Controls.Add(lblPagina, 0, 2)
        AddHandler panelTiles.Resize, Sub() AjustarTiles()
        baseLayout.Controls.Add(colMed, 1, 2)

        Dim colDer As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4}
        colDer.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
        colDer.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        colDer.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(38, 32)))
        colDer.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(190, 162)))

        ' El cliente del punto de venta: a quien se le vende.
        Dim filaCliente As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = Padding.Empty}
        filaCliente.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        filaCliente.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 48))
        btnCliente.Dock = DockStyle.Fill
        btnCliente.TextAlign = ContentAlignment.MiddleLeft
        btnQuitarCliente.Dock = DockStyle.Fill
        filaCliente.Controls.Add(btnCliente, 0, 0)
        filaCliente.Controls.Add(btnQuitarCliente, 1, 0)
        AddHandler btnCliente.Click, Sub() ElegirCliente()
        AddHandler btnQuitarCliente.Click, Sub() FijarCliente(Nothing, "")
        Dim tipCliente As New ToolTip
        tipCliente.SetToolTip(btnCliente, "A quien se le vende. A una empresa hermana con la bandera se le cotiza al costo y se le surte a credito.")
        colDer.Controls.Add(filaCliente, 0, 0)

        panelCarrito.Dock = DockStyle.Fill
        panelCarrito.FlowDirection = FlowDirection.TopDown
        panelCarrito.WrapContents = False
        panelCarrito.AutoScroll = True
        colDer.Controls.Add(panelCarrito, 0, 1)
        AddHandler panelCarrito.Resize, Sub() AjustarAnchoRenglones()

        ' Aviso debajo del carrito. Lleva un Deshacer cuando la acción fue quitar
        ' o vaciar: recuperar el renglón debe ser inmediato.
        panelAviso.Dock = DockStyle.Fill
        panelAviso.BackColor = Color.FromArgb(232, 245, 233)
        lblAviso.Dock = DockStyle.Fill
        btnDeshacer.Dock = DockStyle.Right
        btnDeshacer.Width = SegunModo(110, 90)
        panelAviso.Controls.Add(lblAviso)
        panelAviso.Controls.Add(btnDeshacer)
        btnDeshacer.BringToFront()
        AddHandler btnDeshacer.Click, Sub() Deshacer()
        AddHandler temporizadorAviso.Tick, Sub()
                                               temporizadorAviso.Stop()
                                               OcultarAviso()
                                           End Sub
        colDer.Controls.Add(panelAviso, 0, 2)

        Dim filaInferior As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 4}
        filaInferior.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        filaInferior.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, SegunModo(200, 220)))
        filaInferior.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(26, 24)))
        filaInferior.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(26, 24)))
        filaInferior.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(62, 50)))
        filaInferior.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        filaInferior.Controls.Add(NuevaEtiqueta("Articulos"), 0, 0)
        lblPiezas.Dock = DockStyle.Fill
        filaInferior.Controls.Add(lblPiezas, 1, 0)

        filaInferior.Controls.Add(NuevaEtiqueta("Impuestos"), 0, 1)
        lblImpuestos.Dock = DockStyle.Fill
        filaInferior.Controls.Add(lblImpuestos, 1, 1)

        filaInferior.Controls.Add(NuevaEtiqueta("TOTAL"), 0, 2)
        lblTotal.Dock = DockStyle.Fill
        lblTotal.ForeColor = Color.FromArgb(20, 110, 40)
        filaInferior.Controls.Add(lblTotal, 1, 2)

        Dim botonera As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        botonera.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, SegunModo(140, 110)))
        botonera.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        btnVaciar.Dock = DockStyle.Fill
        btnCobrar.Dock = DockStyle.Fill
        btnCobrar.BackColor = Color.FromArgb(30, 130, 60)
        btnCobrar.ForeColor = Color.White
        btnCobrar.FlatStyle = FlatStyle.Flat
        btnCobrar.Text = If(cobraEstaCaja, "COBRAR", "Generar ticket")
        botonera.Controls.Add(btnVaciar, 0, 0)
        botonera.Controls.Add(btnCobrar, 1, 0)
        AddHandler btnVaciar.Click, Sub() VaciarCarrito()
        AddHandler btnCobrar.Click, Sub() AbrirCobro()
        filaInferior.Controls.Add(botonera, 0, 3)
        filaInferior.SetColumnSpan(botonera, 2)
        colDer.Controls.Add(filaInferior, 0, 3)

        baseLayout.Controls.Add(colDer, 2, 2)

        Me.Controls.Add(baseLayout)

        ' Hojas del teclado numérico, del cobro y del ticket.
        ConstruirHojaNumero()
        ConstruirHojaCobro()
        ConstruirHojaTicket()

        ' El foco cae al campo del código de barras.
        AddHandler Me.Shown, Sub() txtCodigo.Focus()
    End Sub

    ''' <summary>
    ''' Pone las acciones del shell del cajero en la cabecera compacta. Sin shell
    ''' MDI la forma se va a pantalla completa con borde. Con shell, el hijo se
    ''' lleva a los bordes del cliente MDI y los sigue cuando cambia de tamaño;
    ''' la columna de acciones de la cabecera se estira por lo que necesitan.
    ''' </summary>
    Private Sub PonerLineaAcciones(cabecera As TableLayoutPanel)
        ' When the form is not hosted in CajeroShellForm, the borderless compact form gets a
        ' sizable border back and maximizes.
        Dim shell = TryCast(MdiParent, CajeroShellForm)
        If shell Is Nothing Then
            FormBorderStyle = FormBorderStyle.Sizable
            WindowState = FormWindowState.Maximized
            Return
        End If
        shell.UsarBarraCompacta()

        Dim mdi = shell.Controls.OfType(Of MdiClient).FirstOrDefault()
        If mdi IsNot Nothing Then
            Dim llevarABordes As Action =
                Sub()
                    ' The handler is detached from the MDI client when this form closes; until
                    ' then it must not touch a disposed form.
                    If IsDisposed Then Return
                    Me.Bounds = New Rectangle(Point.Empty, mdi.ClientSize)
                End Sub
            Dim alCambiarMdi As EventHandler = Sub() llevarABordes()
            AddHandler mdi.SizeChanged, alCambiarMdi
            AddHandler FormClosed, Sub() RemoveHandler mdi.SizeChanged, alCambiarMdi
            llevarABordes()
        End If
        ' Las acciones angostas miden 64; el resto reparte lo que queda del ancho.
        Dim acciones = shell.AccionesCompactas()
        ' Worked numbers for the action widths. With 6 regular and 2 narrow actions, limite =
        ' min(6*88 + 2*64, 840) = 656, and each regular action gets 88 px. With 10 regular and 2
        ' narrow, the 840 cap applies and each regular action gets (840 - 128) / 10 = 71.2 px.
        ' With only narrow actions anchoCompacto is 0 and no division happens.
        Dim ncompacto = Aggregate acc In acciones Where Not acc.Angosto Into Count()
        Dim nangosto = acciones.Count - ncompacto
        Dim limite = Math.Min(88 * ncompacto + 64 * nangosto, 840)
        Dim anchoCompacto = If(ncompacto = 0, 0.0!, CSng((limite - 64 * nangosto) / ncompacto))

        lineaAcciones.SuspendLayout()
        lineaAcciones.ColumnStyles.Clear()
        lineaAcciones.ColumnCount = acciones.Count
        For i = 0 To acciones.Count - 1
            Dim accion = acciones(i)
            lineaAcciones.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, If(accion.Angosto, 64.0!, anchoCompacto)))

            Dim boton As New Button With {.Text = accion.Texto, .Dock = DockStyle.Fill,
                .Margin = New Padding(2, 2, 0, 2), .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(232, 240, 250), .Font = New Font("Segoe UI", 8.5!, FontStyle.Bold),
                .TabStop = False, .UseCompatibleTextRendering = False}
            boton.FlatAppearance.BorderColor = Color.FromArgb(150, 170, 200)
            ToolTipAcciones.SetToolTip(boton, accion.Ayuda)
            Dim ejecutar As Action = accion.Ejecutar
            AddHandler boton.Click, Sub() ejecutar.Invoke()
            lineaAcciones.Controls.Add(boton, i, 0)
        Next
        lineaAcciones.ResumeLayout()
        ' The header column is widened to the actions' total plus 4 px.
        cabecera.ColumnStyles(1) = New ColumnStyle(SizeType.Absolute, limite + 4)
    End Sub

    Private Function NuevaEtiqueta(texto As String) As Label
        Return New Label With {.Text = texto, .Dock = DockStyle.Fill, .AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
    End Function

    Private Function ArmarContexto() As String
        Dim partes As New List(Of String) From {Sesion.NombreUsuarioActual}
        If Not String.IsNullOrEmpty(cajaCodigo) Then partes.Add("Caja " & cajaCodigo)
        If Not cobraEstaCaja Then partes.Add("no cobra: genera ticket pendiente")
        Return String.Join("   ·   ", partes)
    End Function


#End Region

#Region "Tiles de familias"

    ''' <summary>
    ''' Carga los tiles de cada familia del catálogo más dos especiales:
    ''' Favoritos (lo que más se vende desde el punto de venta) arriba y Todos
    ''' abajo. Al tocar una familia se muestran sus productos.
    ''' </summary>
    Private Sub CargarFamilias()
        UiHelpers.VaciarControles(panelFamilias)
        panelFamilias.Controls.Add(CrearTileFamilia(-1, "Favoritos"))
        ' Families follow the same hide-out-of-stock rule as the tiles: only when the caja has an
        ' almacén and the branch hides them.
        For Each fila As DataRow In ClienteApi.ObtenerLineasParaVenta(almacenId, almacenId.HasValue AndAlso ClienteApi.PosOcultaSinExistencia(Sesion.SucursalPrincipalID)).Rows
            panelFamilias.Controls.Add(CrearTileFamilia(Convert.ToInt32(fila("id")), fila("descripcion").ToString()))
        Next
        panelFamilias.Controls.Add(CrearTileFamilia(-2, "Todos"))
        ' Arranca en el primer tile (Favoritos); CargarProductos cae sola a otra
        ' familia si no hubiera ninguno.
        Dim primero = panelFamilias.Controls.OfType(Of Button)().FirstOrDefault()
        ' This goes through FamiliaClick, so the tile is highlighted and the page reset exactly as
        ' a touch would do.
        If primero IsNot Nothing Then FamiliaClick(primero, EventArgs.Empty)
    End Sub

    Private Function CrearTileFamilia(lineaId As Integer, descripcion As String) As Button
        Dim boton As New Button With {.Width = SegunModo(182, 108), .Height = SegunModo(62, 48)}
        boton.Margin = If(modoCompactoCaja, New Padding(3, 3, 3, 1), New Padding(4, 4, 4, 2))
        boton.Text = descripcion
        boton.Tag = lineaId
        boton.FlatStyle = FlatStyle.Flat
        boton.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        boton.UseMnemonic = False
        AddHandler boton.Click, AddressOf FamiliaClick
        Return boton
    End Function

    ''' <summary>
    ''' Marca la familia tocada como la activa y carga sus productos en los tiles.
    ''' </summary>
    Private Sub FamiliaClick(sender As Object, e As EventArgs)
        ' The sender must be a Button with an Integer Tag, as made by CrearTileFamilia.
        Dim boton As Button = CType(sender, Button)
        If botonFamiliaActiva IsNot Nothing Then botonFamiliaActiva.BackColor = SystemColors.Control
        boton.BackColor = Color.FromArgb(210, 230, 250)
        botonFamiliaActiva = boton
        lineaSeleccionadaId = CInt(boton.Tag)
        paginaProductos = 0
        CargarProductos()
    End Sub


#End Region

#Region "Tiles de productos"

    ''' <summary>
    ''' Pide los productos de la familia elegida (o los más vendidos, si se
    ''' eligió Favoritos) y pinta la página actual.
    ''' </summary>
    Private Sub CargarProductos()
        ' Reset drops the columns as well as the rows, so the schema is added back on every load.
        productosFiltrados.Reset()
        productosFiltrados.Columns.Add("id", GetType(Integer))
        productosFiltrados.Columns.Add("codigo", GetType(String))
        productosFiltrados.Columns.Add("descripcion", GetType(String))
        productosFiltrados.Columns.Add("precio_venta1", GetType(Decimal))
        productosFiltrados.Columns.Add("imagen_hash", GetType(String))
        productosFiltrados.Columns.Add("nombre_corto", GetType(String))
        productosFiltrados.Columns.Add("existencia", GetType(Decimal))
        productosFiltrados.Columns.Add("existencia_mostrar", GetType(Boolean)).DefaultValue = False
        productosFiltrados.Columns.Add("existencia_baja", GetType(Boolean)).DefaultValue = False

        ' Without an almacén no tiles are shown at all, not just the stock figures.
        If Not almacenId.HasValue Then
            tipsTiles.RemoveAll()
            UiHelpers.VaciarControles(panelTiles)
            lblPagina.Text = "Esta caja no tiene almacen asignado: asignaselo en Catalogos > Cajas."
            Return
        End If

        Dim tabla As DataTable
        If lineaSeleccionadaId IsNot Nothing AndAlso lineaSeleccionadaId.Value = -1 Then
            tabla = ClienteApi.ObtenerMasVendidosParaVentaTiles(almacenId, ocultarSinExistencia)
        ElseIf lineaSeleccionadaId IsNot Nothing AndAlso lineaSeleccionadaId.Value = -2 Then
            ' Nothing as the line id asks for every product.
            tabla = ClienteApi.ObtenerProductosParaVentaTiles(Nothing, almacenId, ocultarSinExistencia, False)
        Else
            tabla = ClienteApi.ObtenerProductosParaVentaTiles(lineaSeleccionadaId, almacenId, ocultarSinExistencia, False)
        End If

        ' Si Favoritos quedó vacío, caemos solo a la siguiente familia para que
        ' el cajero no vea una pantalla muerta.
        If tabla.Rows.Count = 0 AndAlso Not cayendoDeMasVendidos AndAlso lineaSeleccionadaId IsNot Nothing AndAlso lineaSeleccionadaId.Value = -1 Then
            Dim btnOtra = panelFamilias.Controls.OfType(Of Button).FirstOrDefault(Function(b) CInt(b.Tag) <> -1)
            If btnOtra IsNot Nothing Then
                cayendoDeMasVendidos = True
                ' Finally resets the guard even if loading the other family throws.
                Try
                    FamiliaClick(btnOtra, EventArgs.Empty)
                Finally
                    cayendoDeMasVendidos = False
                End Try
                ' Returning here keeps the empty Favoritos table from repainting over the family
                ' just loaded.
                Return
            End If
        End If

        For Each fila As DataRow In tabla.Rows
            ' nombre_corto is optional in the server's table. When it is missing the short name is
            ' empty, and the tile uses the description instead.
            Dim nueva = productosFiltrados.Rows.Add(fila("id"), fila("codigo"), fila("descripcion"), fila("precio_venta1"), fila("imagen_hash"), If(tabla.Columns.Contains("nombre_corto"), fila("nombre_corto"), ""))
            For Each colInfo In New String() {"existencia", "existencia_mostrar", "existencia_baja"}
                ' Only present, non-null values are copied. Otherwise existencia stays DBNull and
                ' the two flags stay False.
                If tabla.Columns.Contains(colInfo) AndAlso Not IsDBNull(fila(colInfo)) Then nueva(colInfo) = fila(colInfo)
            Next
        Next
        MostrarPaginaProductos()
    End Sub

    Private Sub MostrarPaginaProductos()
        Dim paginas = MatrizDefinicion.Paginar(productosFiltrados.Rows.Count)
        ' This clamps the page after the list shrank or CambiarPagina went past the last page.
        ' With one page or none it lands on 0.
        paginaProductos = Math.Max(0, Math.Min(paginaProductos, paginas.Count - 1))
        Dim tam = TamanoCelda()
        panelTiles.SuspendLayout()
        tipsTiles.RemoveAll()
        UiHelpers.VaciarControles(panelTiles)
        For Each celda In paginas(paginaProductos)
            ' Cell kinds come from MatrizDefinicion.Paginar. P is a product, ATRAS and SIGUIENTE
            ' page the grid, and anything else is a blank filler that keeps the grid positions.
            Select Case celda.Tipo
                Case "P"
                    Dim fila As DataRow = productosFiltrados.Rows(celda.Indice)
                    Dim nombreCorto As String = If(IsDBNull(fila("nombre_corto")), "", fila("nombre_corto").ToString().Trim())
                    Dim descripcion = fila("descripcion").ToString()
                    Dim exist As Decimal? = Nothing
                    ' Stock is shown only when the caja allows it, the server flags the row, and
                    ' the value is not null.
                    If muestraExistenciaCaja AndAlso CBool(fila("existencia_mostrar")) AndAlso Not IsDBNull(fila("existencia")) Then exist = Convert.ToDecimal(fila("existencia"))
                    panelTiles.Controls.Add(CrearTileProducto(Convert.ToInt32(fila("id")), fila("codigo").ToString(), If(nombreCorto <> "", nombreCorto, descripcion), descripcion, Convert.ToDecimal(fila("precio_venta1")), fila("imagen_hash").ToString(), tam, exist, CBool(fila("existencia_baja"))))
                Case "ATRAS"
                    panelTiles.Controls.Add(CrearTileNavegacion("◀" & Environment.NewLine & "Anterior", -1, tam))
                Case "SIGUIENTE"
                    panelTiles.Controls.Add(CrearTileNavegacion("Siguiente" & Environment.NewLine & "▶", 1, tam))
                Case Else
                    panelTiles.Controls.Add(New Panel With {.Size = tam, .Margin = New Padding(MargenTile)})
            End Select
        Next
        panelTiles.ResumeLayout()
        lblPagina.Text = If(productosFiltrados.Rows.Count = 0, "Esta familia no tiene articulos disponibles", String.Format("{0} articulos   ·   pagina {1} de {2}", productosFiltrados.Rows.Count, paginaProductos + 1, paginas.Count))
    End Sub

    Private Function TamanoCelda() As Size
        ' The tiles form a 6 by 6 grid. Example: a 900 x 600 panel with margin 4 gives cells of
        ' 900\6 - 8 = 142 by 600\6 - 8 = 92. Cells never go below 60 x 50.
        Return New Size(Math.Max(60, panelTiles.ClientSize.Width \ 6 - 2 * MargenTile), Math.Max(50, panelTiles.ClientSize.Height \ 6 - 2 * MargenTile))
    End Function

    ''' <summary>
    ''' Al cambiar el tamaño del área de tiles, acomoda los tiles al nuevo
    ''' espacio sin re-crear nada.
    ''' </summary>
    Private Sub AjustarTiles()
        If panelTiles.Controls.Count = 0 Then Return
        Dim tam = TamanoCelda()
        panelTiles.SuspendLayout()
        For Each ctl In panelTiles.Controls
            ' Every child, including navigation tiles and blank fillers, gets the same cell size.
            DirectCast(ctl, Control).Size = tam
        Next
        panelTiles.ResumeLayout()
    End Sub

    Private Sub CambiarPagina(delta As Integer)
        ' Only the lower bound is enforced here. MostrarPaginaProductos clamps the upper one.
        paginaProductos = Math.Max(0, paginaProductos + delta)
        MostrarPaginaProductos()
    End Sub

    Private Function CrearTileNavegacion(texto As String, delta As Integer, tam As Size) As Button
        Dim boton As New Button With {.Size = tam, .Margin = New Padding(MargenTile), .Text = texto, .FlatStyle = FlatStyle.Flat, .UseVisualStyleBackColor = False, .BackColor = Color.FromArgb(210, 230, 250), .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
        AddHandler boton.Click, Sub() CambiarPagina(delta)
        Return boton
    End Function

    ''' <summary>
    ''' Crea un tile para tocar con el dedo: la foto del artículo si la tiene,
    ''' o un icono con su texto si no. Abajo van el nombre, el precio y, si se
    ''' muestra, la existencia. Con existencia baja sale marcado en rojo.
    ''' </summary>
    Private Function CrearTileProducto(articuloId As Integer, codigo As String, nombre As String, descripcion As String, precio As Decimal, imagenHash As String, tam As Size, Optional existencia As Decimal? = Nothing, Optional existenciaBaja As Boolean = False) As Button
        Dim art As Integer = articuloId
        ' El icono ocupa el alto del tile menos el espacio del texto.
        Dim iconoLado As Integer = If(modoCompactoCaja, Math.Max(24, tam.Height - 40), Math.Max(32, tam.Height - 46))
        Dim icono As Image = If(String.IsNullOrWhiteSpace(imagenHash), Nothing, CacheImagenesPos.ObtenerImagenArticuloCacheada(art, imagenHash, iconoLado))
        ' Without an image hash, or when the cache returns nothing, a generated text icon is used.
        If icono Is Nothing Then icono = IconosPos.CrearIconoTexto(nombre, iconoLado)
        Dim boton As New Button With {
            .Size = tam,
            .Margin = New Padding(MargenTile),
            .Text = nombre & Environment.NewLine & FormatoPos.Moneda(precio) & If(existencia.HasValue, "  · " & FormatoPos.CantidadPrecisa(existencia.Value), ""),
            .Tag = art,
            .FlatStyle = FlatStyle.Flat,
            .TextImageRelation = TextImageRelation.ImageAboveText,
            .ImageAlign = ContentAlignment.TopCenter,
            .TextAlign = ContentAlignment.BottomCenter,
            .Font = fuenteTileTactil,
            .Image = icono,
            .UseMnemonic = False
        }
        If existenciaBaja Then
            boton.UseVisualStyleBackColor = False
            boton.BackColor = Color.FromArgb(254, 226, 226)
            boton.FlatAppearance.BorderColor = Color.FromArgb(220, 38, 38)
            boton.FlatAppearance.BorderSize = 2
        End If
        tipsTiles.SetToolTip(boton, codigo & " - " & descripcion)
        AddHandler boton.Click, Sub() TocarArticulo(art)
        Return boton
    End Function

#End Region

#Region "Carrito"

    ''' <summary>
    ''' Toca un artículo: si tiene más de una presentación o se pesa en
    ''' báscula, se pide la cantidad en la hoja numérica; si no, entra al
    ''' carrito con una pieza en su unidad.
    ''' </summary>
    Private Sub TocarArticulo(articuloId As Integer)
        Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If info Is Nothing Then Return
        ' Kits are refused here, before any unit or quantity is asked.
        If info.EsKit Then
            MessageBox.Show("Ese articulo es un paquete. Los paquetes se venden desde el punto de venta clasico.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim presentaciones = UnidadesDe(info)
        ' An article with more than one presentation, or one sold by weight, needs an explicit
        ' quantity. Otherwise a tap adds 1 in the base unit.
        If presentaciones.Count > 1 OrElse info.RequiereBascula Then
            AbrirHojaNumero(articuloId, info, -1)
            Return
        End If

        ' Index 0 always exists, because UnidadesDe always adds the base unit first.
        AgregarAlCarrito(articuloId, info, presentaciones(0).UnidadId, presentaciones(0).Codigo, 1)
    End Sub

    ''' <summary>
    ''' Las presentaciones del artículo: la unidad base y, si hay, la alterna.
    ''' </summary>
    Private Function UnidadesDe(info As ArticuloParaVentaDTO) As List(Of (UnidadId As Integer?, Codigo As String))
        Dim presentaciones As New List(Of (UnidadId As Integer?, Codigo As String))
        presentaciones.Add((CType(info.UnidadBaseId, Integer?), info.UnidadBaseCodigo))
        ' The alternate unit is offered only when its id is positive.
        If info.UnidadAltId > 0 Then presentaciones.Add((CType(info.UnidadAltId, Integer?), info.UnidadAltCodigo))
        Return presentaciones
    End Function

    ''' <summary>
    ''' Mete `cantidad` del artículo al carrito. El servidor valida el alta y
    ''' trae la disponibilidad contando lo que la misma mercancía ya lleva en el
    ''' carrito; si falta, la cantidad se baja a lo que alcanza y se avisa. Sin
    ''' modo detalle se suma en el renglón del mismo artículo y presentación; en
    ''' modo detalle cada toque abre su propio renglón.
    ''' </summary>
    Private Sub AgregarAlCarrito(articuloId As Integer, info As ArticuloParaVentaDTO, unidadId As Integer?, unidadCodigo As String, cantidad As Decimal)
        If Not almacenId.HasValue Then
            MessageBox.Show("Esta caja no tiene almacen asignado, asi que no sabe de donde descontar lo que vende." & Environment.NewLine & Environment.NewLine & "Asignaselo en Catalogos > Cajas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Zero or negative quantities are ignored without a message.
        If cantidad <= 0 Then Return

        ' Lo que ya va en el carrito del mismo artículo: comparte inventario.
        Dim enCarrito = carrito.Where(Function(r) r.ArticuloId = articuloId).Select(Function(r) New LineaCarritoExistenteDTO With {.Cantidad = r.Cantidad, .UnidadId = r.UnidadId}).ToList()
        Dim datos = ClienteApi.ObtenerDatosParaAltaCarrito(articuloId, almacenId.Value, cantidad, unidadId, enCarrito)

        ' Alguna validación del alta impide que entre: no se agrega.
        If Not String.IsNullOrEmpty(datos.Impedimento) Then
            ' CantidadSugerida, when positive, is offered to the cashier as the quantity from
            ' which the add is possible.
            Dim sugerido = If(datos.CantidadSugerida > 0, Environment.NewLine & Environment.NewLine & "Se puede desde " & FormatoPos.CantidadPrecisa(datos.CantidadSugerida) & ".", "")
            MessageBox.Show(datos.Impedimento & sugerido, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' No se venden más piezas de las que quedan: si pide de más, se baja a lo
        ' que alcanza la existencia; si no queda nada, no entra.
        If datos.Disponible.HasValue Then
            ' Worked example: Disponible 10 with 4 base units already in the cart leaves libre =
            ' 6. Asking for 2 boxes of 12 gives CantidadBaseAAgregar = 24 and porUnidad = 24 / 2 =
            ' 12, so the quantity drops to Round(6 / 12, 3) = 0.5 box.
            Dim libre As Decimal = datos.Disponible.Value - datos.CantidadBaseYaEnCarrito
            If datos.CantidadBaseAAgregar > libre Then
                If libre <= 0 Then
                    MostrarAviso("No hay existencia disponible de " & info.Descripcion & ".", False)
                    Return
                End If
                ' cantidad is positive here because of the check above; the 1 is only a fallback.
                Dim porUnidad As Decimal = If(cantidad <> 0, datos.CantidadBaseAAgregar / cantidad, 1)
                cantidad = Math.Round(libre / porUnidad, 3)
                ' Rounding to 3 decimals can reach 0 when libre is tiny. Nothing is added then,
                ' and no message is shown.
                If cantidad <= 0 Then Return
                MostrarAviso("Solo habia " & FormatoPos.CantidadPrecisa(cantidad) & " " & unidadCodigo & " de " & info.Descripcion & ".", False)
            End If
        End If

        ' Equals is used because = on two Integer? values gives Nothing, not True, when both are
        ' Nothing. This way rows without a unit still match.
        Dim existente As RenglonTactil = If(modoDetalleCaja, Nothing, carrito.FirstOrDefault(Function(r) r.ArticuloId = articuloId AndAlso Equals(r.UnidadId, unidadId)))
        If existente IsNot Nothing Then
            ' Merging goes through FijarCantidad, so the combined quantity is checked against
            ' stock again and repriced for the new total.
            FijarCantidad(carrito.IndexOf(existente), existente.Cantidad + cantidad)
            Return
        End If

        Dim renglon As New RenglonTactil With {
            .ArticuloId = articuloId,
            .Codigo = info.Codigo,
            .Descripcion = info.Descripcion,
            .UnidadId = unidadId,
            .UnidadCodigo = unidadCodigo,
            .Cantidad = cantidad,
            .Precio = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(articuloId, Sesion.SucursalPrincipalID, listaPrecioId, cantidad, unidadId, clienteId),
            .PrecioListaBase = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(articuloId, Sesion.SucursalPrincipalID, listaPrecioId, 1, unidadId, clienteId)
        }
        carrito.Add(renglon)
        ' This runs before the server calculation, so the new row and its siblings go out with the
        ' price for their combined quantity.
        RepreciarHermanos(renglon)
        RecalcularYRepintar()
    End Sub

    ''' <summary>
    ''' En una caja que vende en detalle, todos los renglones del mismo artículo
    ''' y presentación llevan el precio que corresponde al total de piezas, no
    ''' el de un toque. Sin detalle no hace nada.
    ''' </summary>
    Private Sub RepreciarHermanos(renglon As RenglonTactil)
        If Not modoDetalleCaja OrElse renglon Is Nothing Then Return

        ' Example: two detail rows of 3 and 2 pieces both get the price the list gives for 5
        ' pieces.
        Dim hermanos = carrito.Where(Function(r) r.ArticuloId = renglon.ArticuloId AndAlso Equals(r.UnidadId, renglon.UnidadId)).ToList()
        If hermanos.Count = 0 Then Return

        Dim total As Decimal = hermanos.Sum(Function(r) r.Cantidad)
        Dim precio As Decimal = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(renglon.ArticuloId, Sesion.SucursalPrincipalID, listaPrecioId, total, renglon.UnidadId, clienteId)
        For Each hermano In hermanos
            hermano.Precio = precio
        Next
    End Sub

    ''' <summary>
    ''' Fija la nueva cantidad de un renglón del carrito; si queda en cero (o
    ''' menos) lo quita. Revisa la existencia igual que el alta y vuelve a
    ''' pedir el precio para la nueva cantidad.
    ''' </summary>
    Private Sub FijarCantidad(indice As Integer, nueva As Decimal)
        cantidadAplicada = False
        If indice < 0 OrElse indice >= carrito.Count Then Return
        With carrito(indice)
            ' Any edit drops the saved-price comparison and the server notice that came with a
            ' resumed ticket. This happens even when the new quantity is then refused for lack of
            ' stock.
            .PrecioGuardado = Nothing
            .AvisoTicket = ""
        End With
        ' A quantity of 0 or less removes the row, so tapping − on a row of 1 removes it and
        ' offers Deshacer.
        If nueva <= 0 Then
            QuitarRenglon(indice)
            Return
        End If
        Dim renglon = carrito(indice)
        If almacenId.HasValue Then
            ' The row being edited is left out by reference, so its current quantity is not
            ' counted twice against stock.
            Dim enCarrito = carrito.Where(Function(r) r IsNot renglon AndAlso r.ArticuloId = renglon.ArticuloId).Select(Function(r) New LineaCarritoExistenteDTO With {.Cantidad = r.Cantidad, .UnidadId = r.UnidadId}).ToList()
            Dim datos = ClienteApi.ObtenerDatosParaAltaCarrito(renglon.ArticuloId, almacenId.Value, nueva, renglon.UnidadId, enCarrito)
            If datos.Disponible.HasValue Then
                Dim libre As Decimal = datos.Disponible.Value - datos.CantidadBaseYaEnCarrito
                If datos.CantidadBaseAAgregar > libre Then
                    If libre <= 0 Then
                        MostrarAviso("No hay existencia disponible de " & renglon.Descripcion & ".", False)
                        ' With no stock left, the row keeps its old quantity.
                        Return
                    End If
                    Dim porUnidad As Decimal = If(nueva <> 0, datos.CantidadBaseAAgregar / nueva, 1)
                    nueva = Math.Round(libre / porUnidad, 3)
                    If nueva <= 0 Then Return
                    MostrarAviso("Solo hay " & FormatoPos.CantidadPrecisa(nueva) & " " & renglon.UnidadCodigo & " de " & renglon.Descripcion & ".", False)
                End If
            End If
        End If
        renglon.Cantidad = nueva
        ' In detail mode, RepreciarHermanos then overrides this price with the one for the
        ' combined quantity.
        renglon.Precio = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(renglon.ArticuloId, Sesion.SucursalPrincipalID, listaPrecioId, nueva, renglon.UnidadId, clienteId)
        RepreciarHermanos(renglon)
        cantidadAplicada = True
        RecalcularYRepintar()
    End Sub


    Private Sub QuitarRenglon(indice As Integer)
        If indice < 0 OrElse indice >= carrito.Count Then Return
        ' The row is kept for Deshacer together with its position. The row object itself is put
        ' back later, not a copy.
        ultimoQuitado = carrito(indice)
        ultimoQuitadoIndice = indice
        carrito.RemoveAt(indice)
        ' Los renglones que quedan del mismo artículo se reprecian con el nuevo total.
        Dim hermano = carrito.FirstOrDefault(Function(r) r.ArticuloId = ultimoQuitado.ArticuloId AndAlso Equals(r.UnidadId, ultimoQuitado.UnidadId))
        ' Only in detail mode does RepreciarHermanos change anything.
        If hermano IsNot Nothing Then RepreciarHermanos(hermano)
        RecalcularYRepintar()
        MostrarAviso("Quitado: " & ultimoQuitado.Descripcion, True)
    End Sub

    Private Sub DeshacerQuitado()
        If ultimoQuitado Is Nothing Then Return
        ' Reinserta el renglón en la posición original (o al final si el carrito
        ' quedó más corto).
        carrito.Insert(Math.Min(Math.Max(ultimoQuitadoIndice, 0), carrito.Count), ultimoQuitado)
        ultimoQuitado = Nothing
        ultimoQuitadoIndice = -1
        OcultarAviso()
        RecalcularYRepintar()
    End Sub

    Private Sub VaciarCarrito()
        If carrito.Count = 0 Then Return
        Dim n = carrito.Count
        ' This copies the list, not the rows; Deshacer puts the same row objects back.
        carritoVaciado = New List(Of RenglonTactil)(carrito)
        carrito.Clear()
        ' Once the cart is emptied, an earlier single removal can no longer be undone.
        ultimoQuitado = Nothing
        ultimoQuitadoIndice = -1
        RecalcularYRepintar()
        MostrarAviso("Ticket vaciado (" & n & If(n = 1, " renglon", " renglones") & ")", True)
    End Sub

    ''' <summary>
    ''' Despacha "Deshacer": si la última acción fue un Vaciar, restaura el ticket
    ''' completo; si fue un Quitar individual, re-inserta el renglón borrado.
    ''' </summary>
    Private Sub Deshacer()
        ' A whole-cart restore applies only while the cart is still empty. Once something new was
        ' added, Deshacer drops that snapshot and tries the single-row undo instead.
        If carritoVaciado IsNot Nothing AndAlso carrito.Count = 0 Then
            DeshacerVaciado()
            Return
        End If
        carritoVaciado = Nothing
        DeshacerQuitado()
    End Sub

    Private Sub DeshacerVaciado()
        If carritoVaciado Is Nothing Then Return
        ' This guard keeps the snapshot from being appended to rows added in the meantime.
        If carrito.Count = 0 Then carrito.AddRange(carritoVaciado)
        carritoVaciado = Nothing
        OcultarAviso()
        RecalcularYRepintar()
    End Sub

    ''' <summary>
    ''' Pide al servidor el cálculo del carrito y se lo pasa a cada renglón:
    ''' descuento, impuestos y total de la línea. Con un cliente al costo, el
    ''' renglón que el servidor preció al costo de la hermana toma ese precio.
    ''' </summary>
    Private Sub RecalcularYRepintar()
        If carrito.Count > 0 Then
            ' The loop below assumes the server returns one result per line, in the same order as
            ' the cart.
            Dim linea As Integer = carrito.Count - 1
            Dim calculo As List(Of DetalleVentaCalculado) = ClienteApi.CalcularDetalleVentaLote(
                carrito.Select(Function(r) New LineaVentaDTO With {
                    .ArticuloId = r.ArticuloId,
                    .AlmacenId = If(almacenId.HasValue, almacenId.Value, 0),
                    .UnidadId = r.UnidadId,
                    .Cantidad = r.Cantidad,
                    .PrecioUnitario = r.Precio,
                    .DescuentoPct = 0D
                }).ToList(),
                Sesion.SucursalPrincipalID,
                tipoDocumentoCodigo,
                clienteId)
            For i As Integer = 0 To linea
                ' This applies only to a client flagged at cost, and only on lines the server
                ' priced at the sister company's cost. Both prices take that value, so the
                ' registered sale carries it too.
                If clienteAlCosto AndAlso calculo(i).Linea IsNot Nothing AndAlso calculo(i).Linea.PrecioOrigen = "COSTO_HERMANA" Then
                    carrito(i).Precio = calculo(i).Linea.PrecioUnitario
                    carrito(i).PrecioListaBase = calculo(i).Linea.PrecioUnitario
                End If
                carrito(i).DescuentoImporte = calculo(i).DescuentoImporte
                ' The line shows the sum of all five tax amounts returned by the server.
                carrito(i).ImpuestoImporte = calculo(i).ImpuestoImporte + calculo(i).Impuesto2Importe + calculo(i).Impuesto3Importe + calculo(i).Impuesto4Importe + calculo(i).Impuesto5Importe
                carrito(i).TotalLinea = calculo(i).TotalLinea
            Next
        End If
        ' With an empty cart only the repaint runs, and the repaint also notifies the ticket
        ' strip.
        RepintarCarrito()
    End Sub

    Private Function TotalCarrito() As Decimal
        Return carrito.Sum(Function(r) r.TotalLinea)
    End Function

    ''' <summary>
    ''' Pinta el carrito y los totales: artículos (renglones, no suma de
    ''' cantidades), impuestos y total. Con el carrito vacío deja un texto
    ''' indicativo.
    ''' </summary>
    Private Sub RepintarCarrito()
        panelCarrito.SuspendLayout()
        tipsCarrito.RemoveAll()
        UiHelpers.VaciarControles(panelCarrito)
        If carrito.Count = 0 Then
            panelCarrito.Controls.Add(New Label With {.Text = "Escanea, busca o toca un producto para empezar.", .AutoSize = False, .Width = 440, .Height = 40, .ForeColor = Color.DimGray, .TextAlign = ContentAlignment.MiddleCenter})
        End If
        ' This is one server call on every repaint, used only to tint rows. Authorization is asked
        ' later, in ValidarVentaBajoCosto.
        Dim bajoCosto = EvaluarBajoCostoCarrito()
        For i As Integer = 0 To carrito.Count - 1
            ' The index guard covers an evaluation that returned fewer results than there are
            ' rows.
            panelCarrito.Controls.Add(CrearRenglonVisual(i, If(bajoCosto IsNot Nothing AndAlso bajoCosto.Aplica AndAlso i < bajoCosto.Renglones.Count, bajoCosto.Renglones(i), Nothing)))
        Next
        panelCarrito.ResumeLayout()
        ' El panel ya tiene su ancho real: se acomodan los renglones.
        AjustarAnchoRenglones()
        ' This is the row count, not the sum of quantities: 3 rows of 2 pieces show 3.
        lblPiezas.Text = carrito.Count.ToString()
        lblImpuestos.Text = FormatoPos.Moneda(carrito.Sum(Function(r) r.ImpuestoImporte))
        lblTotal.Text = FormatoPos.Moneda(TotalCarrito())
        btnCobrar.Enabled = carrito.Count > 0
        ' This lets the strip react when the current sale becomes empty.
        If carrito.Count = 0 Then franjaTickets.CarritoQuedoVacio()
    End Sub

#Region "Bajo costo"

    ''' <summary>
    ''' Evalúa los renglones abajo del costo del carrito, para marcarlos a la
    ''' vista antes de cobrar. Nothing si el carrito está vacío o la evaluación
    ''' falló (no tumba la pantalla).
    ''' </summary>
    Private Function EvaluarBajoCostoCarrito() As EvaluacionBajoCostoDTO
        If carrito.Count = 0 Then Return Nothing
        Try
            Return ClienteApi.EvaluarBajoCosto(Sesion.SucursalPrincipalID, carrito.Select(Function(r) New RenglonBajoCostoDTO With {.ArticuloId = r.ArticuloId, .UnidadId = r.UnidadId, .Precio = r.Precio}).ToList(), Nothing)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Compuerta de venta bajo costo: si algún renglón cobra abajo del costo,
    ''' pide la autorización y guarda la ficha que viaja al servidor. Un cliente
    ''' del grupo empresarial no la pide. True si se puede seguir al cobro.
    ''' </summary>
    Private Function ValidarVentaBajoCosto() As Boolean
        ' The ficha is cleared on every attempt, so an authorization given for an earlier cart is
        ' never sent with this one.
        fichaBajoCosto = Nothing
        ' Clients of the business group never need a below-cost authorization.
        If clienteEsGrupo Then Return True
        Dim bajo = EvaluarBajoCostoCarrito()
        If bajo Is Nothing OrElse Not bajo.Aplica Then Return True
        ' Only positions with a result are checked. Rows beyond the evaluation's list count as not
        ' below cost.
        Dim indices = Enumerable.Range(0, carrito.Count).Where(Function(i) i < bajo.Renglones.Count AndAlso bajo.Renglones(i).BajoCosto).ToList()
        If indices.Count = 0 Then Return True
        Dim contexto = AvisoBajoCosto.Contexto(indices.Select(Function(i) (carrito(i).Codigo & " " & carrito(i).Descripcion, bajo.Renglones(i))).ToList())
        Dim autorizacion = MotorAutorizacionesPos.SolicitarAutorizacion(True, "VENTA_BAJO_COSTO", contexto, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "VENTA_BAJO_COSTO", Sesion.SucursalPrincipalID, False)
        If Not autorizacion.Autorizado Then
            MessageBox.Show("No se autorizo vender abajo del costo." & Environment.NewLine & "Quita esos productos o vuelve a pedir la autorizacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        ' The ficha is sent with the sale in EmitirVenta, and LimpiarVentaSinCobrar clears it.
        fichaBajoCosto = autorizacion.Ficha
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Arma el panel visual de un renglón del carrito: botones de menos, cantidad
    ''' y más, nombre del producto, precio por unidad, total de la línea y un
    ''' botón para quitarlo. Si está abajo del costo, el renglón se tinta y
    ''' muestra los costos. La posición final la da ColocarRenglon.
    ''' </summary>
    Private Function CrearRenglonVisual(indice As Integer, Optional bajoCosto As ResultadoBajoCostoDTO = Nothing) As Panel
        ' The button handlers below capture idx. Every cart change rebuilds all rows, and the
        ' handlers check the bounds again.
        Dim idx As Integer = indice
        Dim renglon As RenglonTactil = carrito(idx)
        ' 440 is only a starting width; AjustarAnchoRenglones sets the real one after the repaint.
        Dim fila As New Panel With {.Height = 62, .Margin = New Padding(2, 2, 2, 0), .Width = 440}
        fila.BackColor = If(idx Mod 2 = 0, Color.White, Color.FromArgb(247, 247, 247))

        Dim btnMenos As New Button With {.Text = "−", .Width = 42, .Height = 42, .Left = 4, .Top = 10, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 14, FontStyle.Bold)}
        Dim btnCantidad As New Button With {.Width = 92, .Height = 42, .Left = 50, .Top = 10, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 11, FontStyle.Bold), .UseMnemonic = False}
        btnCantidad.Text = FormatoPos.CantidadPrecisa(renglon.Cantidad) & If(String.IsNullOrEmpty(renglon.UnidadCodigo), "", " " & renglon.UnidadCodigo)
        tipsCarrito.SetToolTip(btnCantidad, "Tocar para capturar la cantidad, la presentacion o el importe")

        Dim btnMas As New Button With {.Text = "+", .Width = 42, .Height = 42, .Left = 146, .Top = 10, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 14, FontStyle.Bold)}

        Dim lblNombre As New Label With {.Left = 194, .Top = 6, .Height = 34, .AutoSize = False, .UseMnemonic = False, .TextAlign = ContentAlignment.MiddleLeft, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        lblNombre.Text = renglon.Descripcion
        Dim lblPresentacion As New Label With {.Left = 194, .Top = 38, .Height = 20, .AutoSize = False, .ForeColor = Color.DimGray, .Font = New Font("Segoe UI", 8), .TextAlign = ContentAlignment.MiddleLeft, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        lblPresentacion.Text = FormatoPos.Moneda(renglon.Precio) & " / " & renglon.UnidadCodigo
        ' Cliente al costo: el renglón lo dice junto al precio.
        If clienteAlCosto Then
            lblPresentacion.ForeColor = Color.FromArgb(22, 120, 100)
            lblPresentacion.Font = New Font("Segoe UI", 8, FontStyle.Bold)
            lblPresentacion.Text &= " · AL COSTO"
        End If
        ' Si el precio con que se guardó el ticket difiere del fresco, se muestra.
        If renglon.PrecioGuardado.HasValue AndAlso Math.Abs(renglon.PrecioGuardado.Value - renglon.Precio) >= 0.005D Then
            lblPresentacion.ForeColor = Color.FromArgb(166, 77, 0)
            lblPresentacion.Text &= "   (al guardar: " & FormatoPos.Moneda(renglon.PrecioGuardado.Value) & ")"
        End If
        If Not String.IsNullOrEmpty(renglon.AvisoTicket) Then
            lblPresentacion.ForeColor = Color.FromArgb(166, 77, 0)
            lblPresentacion.Text &= "   · " & renglon.AvisoTicket
        End If
        ' Abajo del costo: el renglón se tinta y muestra los costos.
        If bajoCosto IsNot Nothing AndAlso bajoCosto.BajoCosto Then
            fila.BackColor = AvisoBajoCosto.ColorFondo
            lblPresentacion.ForeColor = AvisoBajoCosto.ColorTexto
            lblPresentacion.Font = New Font("Segoe UI", 8, FontStyle.Bold)
            lblPresentacion.Text = "ABAJO DEL COSTO · costo prom. " & FormatoPos.Moneda(bajoCosto.CostoPromedioConImpuesto) & " · ult. " & FormatoPos.Moneda(bajoCosto.CostoUltimoConImpuesto)
        End If

        Dim lblTotal As New Label With {.Width = 100, .Height = 42, .Top = 10, .AutoSize = False, .Font = New Font("Segoe UI", 12, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleRight, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        lblTotal.Text = FormatoPos.Moneda(renglon.TotalLinea)

        Dim btnBorrar As New Button With {.Text = "🗑", .Width = 42, .Height = 42, .Top = 10, .FlatStyle = FlatStyle.Flat, .ForeColor = Color.FromArgb(200, 60, 60), .Font = New Font("Segoe UI", 13), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}

        ' The handler reads the current quantity at click time, not the value when the row was
        ' drawn.
        AddHandler btnMenos.Click, Sub() FijarCantidad(idx, carrito(idx).Cantidad - 1)
        AddHandler btnMas.Click, Sub() FijarCantidad(idx, carrito(idx).Cantidad + 1)
        AddHandler btnCantidad.Click, Sub() AbrirHojaNumeroDeRenglon(idx)
        AddHandler btnBorrar.Click, Sub() QuitarRenglon(idx)

        ' En compacto el renglón va en dos filas: nombre y total arriba,
        ' controles de cantidad y presentación abajo.
        If modoCompactoCaja Then
            fila.Height = 66
            fila.Width = 350
            ' The widths set in compact mode are provisional; ColocarRenglon recomputes them from
            ' the row width.
            lblNombre.SetBounds(6, 2, lblNombre.Width, 22)
            lblTotal.SetBounds(0, 2, 100, 22)
            lblTotal.Font = New Font("Segoe UI", 11, FontStyle.Bold)
            btnMenos.SetBounds(4, 24, 40, 40)
            btnCantidad.SetBounds(46, 24, 84, 40)
            btnMas.SetBounds(132, 24, 40, 40)
            lblPresentacion.SetBounds(178, 26, lblPresentacion.Width, 36)
            btnBorrar.SetBounds(0, 24, 40, 40)
            tipsCarrito.SetToolTip(lblNombre, renglon.Descripcion)
        End If

        ' Los que se acomodan al ancho van en Tag para ColocarRenglon.
        fila.Controls.AddRange({btnMenos, btnCantidad, btnMas, lblNombre, lblPresentacion, lblTotal, btnBorrar})
        fila.Tag = New Control() {lblNombre, lblPresentacion, lblTotal, btnBorrar}
        ColocarRenglon(fila)
        Return fila
    End Function

    ''' <summary>
    ''' Ajusta el ancho de los renglones al del panel del carrito, nunca por
    ''' debajo de un mínimo.
    ''' </summary>
    Private Sub AjustarAnchoRenglones()
        ' Rows are 26 px narrower than the panel's client area, and never narrower than 300 (280
        ' in compact).
        Dim w As Integer = panelCarrito.ClientSize.Width - 26
        If w < SegunModo(300, 280) Then w = SegunModo(300, 280)
        For Each ctl As Control In panelCarrito.Controls
            If TypeOf ctl Is Panel Then
                ctl.Width = w
                ColocarRenglon(CType(ctl, Panel))
            ElseIf TypeOf ctl Is Label Then
                ' El texto del carrito vacío: que quede centrado en el nuevo ancho.
                ctl.Width = w
            End If
        Next
    End Sub

    ''' <summary>
    ''' Acomoda un renglón del carrito contra su borde derecho: el botón de
    ''' quitar va pegado a la derecha y el total junto a él; el nombre y la
    ''' presentación se estiran por lo que sobre, con un ancho mínimo.
    ''' </summary>
    Private Sub ColocarRenglon(fila As Panel)
        Dim controles = TryCast(fila.Tag, Control())
        ' Panels without this array in their Tag are left as they are.
        If controles Is Nothing Then Return
        Dim lblNombre = controles(0), lblPresentacion = controles(1), lblTotal = controles(2), btnBorrar = controles(3)
        If modoCompactoCaja Then
            ' Quitar a la derecha en la fila de abajo; el total a la derecha en la
            ' de arriba. Nombre y presentación llegan hasta ellos.
            btnBorrar.Left = fila.Width - btnBorrar.Width - 4
            lblTotal.Left = fila.Width - lblTotal.Width - 6
            lblNombre.Width = Math.Max(60, lblTotal.Left - lblNombre.Left - 4)
            lblPresentacion.Width = Math.Max(60, btnBorrar.Left - lblPresentacion.Left - 4)
            Return
        End If
        ' Worked numbers for a 440 px row: delete at 440 - 42 - 4 = 394, total at 394 - 100 - 6 =
        ' 288, and name and presentation 288 - 194 - 6 = 88 px wide. The width never goes below
        ' 60.
        btnBorrar.Left = fila.Width - btnBorrar.Width - 4
        lblTotal.Left = btnBorrar.Left - lblTotal.Width - 6
        Dim nombre As Integer = lblTotal.Left - lblNombre.Left - 6
        If nombre < 60 Then nombre = 60
        lblNombre.Width = nombre
        lblPresentacion.Width = nombre
    End Sub

    ''' <summary>
    ''' Enter en el campo de código: busca el artículo exacto y lo toca; si no
    ''' lo hay, abre el buscador con el texto.
    ''' </summary>
    Private Sub CodigoKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress keeps the Enter from also reaching the single-line text box as a
            ' keystroke.
            e.SuppressKeyPress = True
            Dim texto As String = txtCodigo.Text.Trim()
            If texto <> "" Then
                ' Only an exact match is added directly; anything else opens the search dialog
                ' with the typed text.
                Dim encontrado As Integer? = ClienteApi.BuscarArticuloExacto(texto)
                If encontrado.HasValue Then
                    txtCodigo.Clear()
                    TocarArticulo(encontrado.Value)
                    ' Focus returns to the code field, so the next scan lands there.
                    txtCodigo.Focus()
                    Return
                End If
                Using buscador As New BuscarArticuloForm(texto, almacenId, ocultarSinExistencia, False, True)
                    If buscador.ShowDialog(Me) = DialogResult.OK Then
                        txtCodigo.Clear()
                        TocarArticulo(buscador.SelectedArticuloId)
                    End If
                End Using
                txtCodigo.Focus()
            End If
        End If
    End Sub

#End Region

#Region "Teclado numérico (hoja)"

    ''' <summary>
    ''' Construye la hoja del teclado numérico táctil, oculta hasta que se
    ''' toque un artículo o la cantidad de un renglón.
    ''' </summary>
    Private Sub ConstruirHojaNumero()
        hojaNumero.Dock = DockStyle.Fill
        ' Fondo gris tras la tarjeta de la hoja.
        hojaNumero.BackColor = Color.FromArgb(245, 245, 245)
        Dim v As New TableLayoutPanel With {.ColumnCount = 1, .RowCount = 7, .Width = 460, .Height = SegunModo(620, 600), .Anchor = AnchorStyles.None, .BackColor = Color.White}
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(40, 34)))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(40, 28)))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(44, 40)))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(56, 48)))
        v.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(60, 54)))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(48, 44)))
        ' This records the card's designed size in its Tag for AcomodarTarjeta.
        FijarTarjeta(hojaNumero, v)

        lblNumTitulo.Dock = DockStyle.Fill
        v.Controls.Add(lblNumTitulo, 0, 0)
        lblNumInfo.Dock = DockStyle.Fill
        lblNumInfo.ForeColor = Color.DimGray
        v.Controls.Add(lblNumInfo, 0, 1)

        Dim fila As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1}
        fila.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        fila.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        btnNumModoCantidad.Dock = DockStyle.Fill
        btnNumModoImporte.Dock = DockStyle.Fill
        fila.Controls.Add(btnNumModoCantidad, 0, 0)
        fila.Controls.Add(btnNumModoImporte, 1, 0)
        AddHandler btnNumModoCantidad.Click, Sub() FijarModoCaptura(False)
        AddHandler btnNumModoImporte.Click, Sub() FijarModoCaptura(True)
        v.Controls.Add(fila, 0, 2)

        txtNumValor.Dock = DockStyle.Fill
        v.Controls.Add(txtNumValor, 0, 3)
        v.Controls.Add(CrearPad(txtNumValor, Nothing), 0, 4)

        panelNumUnidades.Dock = DockStyle.Fill
        panelNumUnidades.FlowDirection = FlowDirection.LeftToRight
        panelNumUnidades.WrapContents = False
        v.Controls.Add(panelNumUnidades, 0, 5)

        Dim btnCancelar As New Button With {.Text = "Cancelar", .Dock = DockStyle.Fill}
        AddHandler btnCancelar.Click, Sub() CerrarHoja(hojaNumero)
        v.Controls.Add(btnCancelar, 0, 6)

        hojaNumero.Controls.Add(v)
        Me.Controls.Add(hojaNumero)
        hojaNumero.BringToFront()
    End Sub

    ''' <summary>
    ''' Pad numérico táctil amarrado al campo donde escribe; si se indica,
    ''' avisa cada vez que se escribe.
    ''' </summary>
    Private Function CrearPad(destino As TextBox, alEscribir As Action) As TecladoTactil
        ' The pad writes straight into the target text box, which is ReadOnly so that only the pad
        ' fills it.
        Dim pad As New TecladoTactil(ModoTeclado.Numeros) With {.Dock = DockStyle.Fill, .TextoAsociado = destino}
        If alEscribir IsNot Nothing Then AddHandler pad.Escrito, Sub() alEscribir()
        Return pad
    End Function

    ''' <summary>
    ''' Cambia el modo de captura, cantidad o importe, resalta el elegido y
    ''' limpia el campo de captura.
    ''' </summary>
    Private Sub FijarModoCaptura(porImporte As Boolean)
        capturaPorImporte = porImporte
        btnNumModoCantidad.BackColor = If(porImporte, SystemColors.Control, Color.FromArgb(210, 230, 250))
        btnNumModoImporte.BackColor = If(porImporte, Color.FromArgb(215, 245, 215), SystemColors.Control)
        ' Clearing on every mode switch keeps an amount typed in pesos from being read as a
        ' quantity, and the other way round.
        txtNumValor.Clear()
    End Sub

    ''' <summary>
    ''' Abre el teclado para modificar un renglón ya en el carrito.
    ''' </summary>
    Private Sub AbrirHojaNumeroDeRenglon(indice As Integer)
        If indice < 0 OrElse indice >= carrito.Count Then Return
        Dim renglon = carrito(indice)
        Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(renglon.ArticuloId)
        If info IsNot Nothing Then AbrirHojaNumero(renglon.ArticuloId, info, indice)
    End Sub

    ''' <summary>
    ''' Abre el teclado numérico para un artículo: muestra el precio de cada
    ''' presentación y un botón por presentación que confirma la captura. Si el
    ''' renglón ya viene del carrito, arranca con su cantidad actual.
    ''' </summary>
    Private Sub AbrirHojaNumero(articuloId As Integer, info As ArticuloParaVentaDTO, indiceCarrito As Integer)
        numArticuloId = articuloId
        numIndiceCarrito = indiceCarrito
        numUnidades = UnidadesDe(info)

        lblNumTitulo.Text = info.Descripcion
        Dim precios = numUnidades.Select(Function(u) FormatoPos.Moneda(ClienteApi.ObtenerPrecioParaCantidadEnUnidad(articuloId, Sesion.SucursalPrincipalID, listaPrecioId, 1, u.UnidadId, clienteId)) & " / " & u.Codigo)
        lblNumInfo.Text = String.Join("    ·    ", precios)

        UiHelpers.VaciarControles(panelNumUnidades)
        For Each u In numUnidades
            Dim n = u
            Dim btn As New Button With {.Text = n.Codigo, .Width = 140, .Height = SegunModo(50, 40), .Margin = If(modoCompactoCaja, New Padding(4, 2, 4, 2), New Padding(4)), .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(210, 230, 250), .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
            AddHandler btn.Click, Sub() AceptarHojaNumero(n.UnidadId, n.Codigo)
            panelNumUnidades.Controls.Add(btn)
        Next

        ' La captura arranca por la cantidad; el modo de importe es opcional.
        FijarModoCaptura(False)
        ' Si es un renglón del carrito, arranca con su cantidad actual.
        If indiceCarrito >= 0 Then txtNumValor.Text = carrito(indiceCarrito).Cantidad.ToString("0.###")

        AbrirHoja(hojaNumero)
    End Sub

    ''' <summary>
    ''' Confirma la cantidad o el importe capturado en la presentación tocada.
    ''' En modo importe convierte el dinero en cantidad. Si el renglón ya estaba
    ''' en el carrito, fija su presentación y cantidad; si no, entra al carrito.
    ''' </summary>
    Private Sub AceptarHojaNumero(unidadId As Integer?, unidadCodigo As String)
        Dim valor As Decimal
        ' The text is parsed with the invariant culture, so the decimal separator is a period.
        ' Empty or unparsable text becomes 0, and the cashier is asked again.
        If Not Decimal.TryParse(If(txtNumValor.Text = "", "0", txtNumValor.Text), Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, valor) Then valor = 0
        If valor <= 0 Then
            MessageBox.Show(If(capturaPorImporte, "Captura el importe en pesos que se lleva el cliente (ej. 50).", "Captura la cantidad."), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim cantidad As Decimal = valor
        If capturaPorImporte Then
            cantidad = CantidadParaImporte(numArticuloId, unidadId, valor)
            ' CantidadParaImporte has already told the cashier why it returned 0.
            If cantidad <= 0 Then Return
        End If

        Dim indice As Integer = numIndiceCarrito
        CerrarHoja(hojaNumero)

        ' An index of -1, or one no longer in the cart, adds a new row instead.
        If indice >= 0 AndAlso indice < carrito.Count Then
            ' Edición o cambio de presentación de un renglón ya en el carrito.
            Dim editado = carrito(indice)
            Dim unidadAnterior = editado.UnidadId
            Dim codigoAnterior = editado.UnidadCodigo
            Dim listaBaseAnterior = editado.PrecioListaBase
            carrito(indice).UnidadId = unidadId
            carrito(indice).UnidadCodigo = unidadCodigo
            carrito(indice).PrecioListaBase = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(carrito(indice).ArticuloId, Sesion.SucursalPrincipalID, listaPrecioId, 1, unidadId, clienteId)
            FijarCantidad(indice, cantidad)
            If Not cantidadAplicada Then
                ' Sin existencia para la nueva cantidad: el renglon vuelve a su presentacion.
                editado.UnidadId = unidadAnterior
                editado.UnidadCodigo = codigoAnterior
                editado.PrecioListaBase = listaBaseAnterior
                RepintarCarrito()
            End If
        Else
            Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(numArticuloId)
            If info IsNot Nothing Then AgregarAlCarrito(numArticuloId, info, unidadId, unidadCodigo, cantidad)
        End If
    End Sub

    ''' <summary>
    ''' Convierte el importe en la cantidad del artículo en esa presentación (3
    ''' decimales). Como el precio puede cambiar con la cantidad, se vuelve a
    ''' pedir el precio con la cantidad nueva unas cuantas veces hasta converger.
    ''' </summary>
    Private Function CantidadParaImporte(articuloId As Integer, unidadId As Integer?, importe As Decimal) As Decimal
        ' The conversion starts from the price of one unit. Without a positive price an amount
        ' cannot be converted.
        Dim precio As Decimal = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(articuloId, Sesion.SucursalPrincipalID, listaPrecioId, 1, unidadId, clienteId)
        If precio <= 0 Then
            MessageBox.Show("Ese articulo no tiene precio de venta, asi que no se puede convertir un importe a cantidad.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return 0
        End If
        ' Example: 50 pesos at 20 per unit gives 2.5. If the list prices 2.5 units at 18, the next
        ' pass gives Round(50 / 18, 3) = 2.778. There are at most three refinements, and the loop
        ' stops early when the price moves less than 0.0001 or the lookup gives no positive price.
        Dim cantidad As Decimal = Math.Round(importe / precio, 3)
        For paso = 1 To 3
            If cantidad <= 0 Then Exit For
            Dim precioNuevo As Decimal = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(articuloId, Sesion.SucursalPrincipalID, listaPrecioId, cantidad, unidadId, clienteId)
            If precioNuevo <= 0 OrElse Math.Abs(precioNuevo - precio) < 0.0001D Then Exit For
            precio = precioNuevo
            cantidad = Math.Round(importe / precio, 3)
        Next
        If cantidad <= 0 Then
            MessageBox.Show("Ese importe no alcanza ni para la cantidad mas chica que se puede vender de este articulo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return 0
        End If
        Return cantidad
    End Function

#End Region

#Region "Cobro (hoja)"

    ''' <summary>
    ''' Arma la hoja de cobro: el total, los botones de forma de pago, el
    ''' efectivo recibido con su teclado y el cambio, las copias del ticket, el
    ''' botón de confirmación y cancelar.
    ''' </summary>
    Private Sub ConstruirHojaCobro()
        hojaCobro.Dock = DockStyle.Fill
        ' Fondo gris tras la tarjeta de la hoja.
        hojaCobro.BackColor = Color.FromArgb(245, 245, 245)
        Dim v As New TableLayoutPanel With {.ColumnCount = 1, .RowCount = 8, .Width = 460, .Height = SegunModo(700, 600), .Anchor = AnchorStyles.None, .BackColor = Color.White}
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(54, 44)))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(70, 60)))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(50, 44)))
        v.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(40, 40)))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(54, 48)))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(54, 48)))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(44, 40)))
        FijarTarjeta(hojaCobro, v)

        lblCbTotal.Dock = DockStyle.Fill
        v.Controls.Add(lblCbTotal, 0, 0)

        panelCbFormas.Dock = DockStyle.Fill
        panelCbFormas.FlowDirection = FlowDirection.LeftToRight
        panelCbFormas.WrapContents = True
        panelCbFormas.AutoScroll = True
        ' En compacto la fila de formas no lleva margen propio.
        If modoCompactoCaja Then panelCbFormas.Margin = New Padding(0)
        v.Controls.Add(panelCbFormas, 0, 1)

        txtCbRecibido.Dock = DockStyle.Fill
        v.Controls.Add(txtCbRecibido, 0, 2)

        panelCbPad.Dock = DockStyle.Fill
        ' El teclado escribe el efectivo recibido y recalcula el cambio.
        Dim padEfectivo = CrearPad(txtCbRecibido, AddressOf CalcularCambio)
        padEfectivo.Dock = DockStyle.Fill
        v.Controls.Add(padEfectivo, 0, 3)

        lblCbCambio.Dock = DockStyle.Fill
        v.Controls.Add(lblCbCambio, 0, 4)

        ' The selector starts at the caja's default copies, and MostrarTicket sets it back after
        ' each sale.
        selectorCopias = New SelectorCopiasTicket(copiasPorDefectoCaja) With {.Anchor = AnchorStyles.None}
        v.Controls.Add(selectorCopias, 0, 5)

        btnCbConfirmar.Dock = DockStyle.Fill
        btnCbConfirmar.BackColor = Color.FromArgb(30, 130, 60)
        btnCbConfirmar.ForeColor = Color.White
        btnCbConfirmar.FlatStyle = FlatStyle.Flat
        AddHandler btnCbConfirmar.Click, Sub() ConfirmarCobro()
        v.Controls.Add(btnCbConfirmar, 0, 6)

        Dim btnCancelar As New Button With {.Text = "Cancelar", .Dock = DockStyle.Fill}
        AddHandler btnCancelar.Click, Sub() CerrarHoja(hojaCobro)
        v.Controls.Add(btnCancelar, 0, 7)

        hojaCobro.Controls.Add(v)
        Me.Controls.Add(hojaCobro)
        hojaCobro.BringToFront()
    End Sub

    ''' <summary>
    ''' Abre la hoja de cobro: el total y un botón por cada forma de pago de
    ''' contado. En una caja que no cobra, genera el ticket pendiente de pago.
    ''' </summary>
    Private Sub AbrirCobro()
        If carrito.Count = 0 Then Return
        ' No abre el cobro si hay renglones abajo del costo sin autorizar.
        If Not ValidarVentaBajoCosto() Then Return
        If Not cobraEstaCaja Then
            ' A caja that does not charge registers the sale as pending payment, with no payments,
            ' after the same below-cost check.
            If MessageBox.Show("¿Generar ticket pendiente de pago por " & FormatoPos.Moneda(TotalCarrito()) & "?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then EmitirVenta(Nothing, True)
            Return
        End If
        ' Each opening starts with no payment form chosen, so Confirmar stays disabled until one
        ' is touched.
        formaPagoSeleccionadaId = Nothing
        botonFormaActiva = Nothing

        UiHelpers.VaciarControles(panelCbFormas)
        Dim formas = ClienteApi.ObtenerFormasPagoContadoParaCombo()
        ' En compacto el ancho de cada botón reparte hasta cuatro por fila.
        Dim anchoTile As Integer = If(modoCompactoCaja, Math.Max(80, 416 \ Math.Min(4, Math.Max(1, formas.Rows.Count)) - 6), 138)
        For Each fila As DataRow In formas.Rows
            Dim idForma As Integer = Convert.ToInt32(fila("id")), nombre As String = fila("nombre").ToString()
            Dim codigo As String = If(fila.Table.Columns.Contains("codigo"), fila("codigo").ToString(), "")
            Dim btn As New Button With {.Text = nombre, .Width = anchoTile, .Height = SegunModo(54, 50), .Margin = If(modoCompactoCaja, New Padding(3, 3, 3, 3), New Padding(4)), .FlatStyle = FlatStyle.Flat, .UseMnemonic = False, .Font = New Font("Segoe UI", If(modoCompactoCaja, 9.0!, 10.0!), FontStyle.Bold)}
            AddHandler btn.Click, Sub() ElegirFormaPago(btn, idForma, codigo, nombre)
            panelCbFormas.Controls.Add(btn)
        Next
        ' La forma a credito para un cliente del grupo empresarial: aparece solo
        ' con ese cliente elegido y va sin tope.
        formaPagoSeleccionadaEsCredito = False
        If clienteEsGrupo Then
            Try
                For Each filaC As DataRow In ClienteApi.ObtenerCatalogoGenerico("cat_formas_pago", True).Rows
                    ' Every catalog form marked es_credito gets its own double-width button.
                    If Convert.ToBoolean(filaC("es_credito")) Then
                        Dim idCred As Integer = Convert.ToInt32(filaC("id")), nombreCred As String = filaC("nombre").ToString() & " · surtido, sin tope"
                        Dim btnCred As New Button With {.Text = nombreCred, .Width = anchoTile * 2, .Height = SegunModo(54, 50), .Margin = If(modoCompactoCaja, New Padding(3, 3, 3, 3), New Padding(4)), .FlatStyle = FlatStyle.Flat, .UseMnemonic = False, .BackColor = Color.FromArgb(220, 240, 235), .Font = New Font("Segoe UI", If(modoCompactoCaja, 9.0!, 10.0!), FontStyle.Bold)}
                        AddHandler btnCred.Click, Sub()
                                                      ' Order matters here. ElegirFormaPago resets the
                                                      ' credit flag, so the flag is set afterwards and the
                                                      ' confirm button is recalculated with it.
                                                      ElegirFormaPago(btnCred, idCred, "CREDITO", nombreCred)
                                                      formaPagoSeleccionadaEsCredito = True
                                                      CalcularCambio()
                                                  End Sub
                        panelCbFormas.Controls.Add(btnCred)
                    End If
                Next
            Catch ex As Exception
                ' If the credit forms cannot be read, the cash forms still work and a notice says
                ' why.
                MostrarAviso("No se pudo leer la forma de pago a credito: " & ex.Message, False)
            End Try
        End If
        lblCbTotal.Text = FormatoPos.Moneda(TotalCarrito())
        ' Received starts at 0, so with cash the confirmation stays off until the amount covers
        ' the total.
        txtCbRecibido.Text = "0"
        CalcularCambio()
        AbrirHoja(hojaCobro)
    End Sub

    ''' <summary>
    ''' Marca la forma de pago tocada como la seleccionada.
    ''' </summary>
    Private Sub ElegirFormaPago(boton As Button, id As Integer, codigo As String, nombre As String)
        ' Al tocar una forma se vuelve al carril de contado; el botón a crédito
        ' lo vuelve a prender después de llamar aquí.
        formaPagoSeleccionadaEsCredito = False
        If botonFormaActiva IsNot Nothing Then botonFormaActiva.BackColor = SystemColors.Control
        boton.BackColor = Color.FromArgb(210, 230, 250)
        botonFormaActiva = boton
        formaPagoSeleccionadaId = id
        formaPagoSeleccionadaCodigo = codigo
        formaPagoSeleccionadaNombre = nombre
        CalcularCambio()
    End Sub

    ''' <summary>
    ''' Escribe el cambio y habilita la confirmación sólo si hay forma de pago
    ''' y, cuando es efectivo, el recibido alcanza al total. El campo del
    ''' recibido sólo se habilita con efectivo.
    ''' </summary>
    Private Sub CalcularCambio()
        Dim recibido As Decimal
        ' Unparsable text leaves recibido at 0.
        Decimal.TryParse(If(txtCbRecibido.Text = "", "0", txtCbRecibido.Text), Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, recibido)
        Dim cambio As Decimal = recibido - TotalCarrito()
        ' A shortfall shows as 0 change, not as a negative amount.
        lblCbCambio.Text = "Cambio: " & FormatoPos.Moneda(If(cambio > 0, cambio, 0))
        Dim esEfectivo As Boolean = EsFormaEfectivo()
        ' Cash needs the received amount to cover the total, within a 0.0001 tolerance. Non-cash
        ' forms only need a selection.
        btnCbConfirmar.Enabled = formaPagoSeleccionadaId.HasValue AndAlso (Not esEfectivo OrElse Not (cambio < -0.0001D))
        txtCbRecibido.Enabled = esEfectivo
    End Sub

    ''' <summary>
    ''' Una forma se toma como efectivo cuando no es tarjeta de crédito o
    ''' débito, ni vale, ni el pago a crédito del grupo.
    ''' </summary>
    Private Function EsFormaEfectivo() As Boolean
        ' With nothing chosen the form counts as cash, so the received field starts enabled.
        If formaPagoSeleccionadaId Is Nothing Then Return True
        If formaPagoSeleccionadaEsCredito Then Return False ' el pago a credito no captura recibido
        ' Only TDC, TDD and VAL are non-cash by code. Any other code counts as cash, including the
        ' empty code used when the catalog has no codigo column.
        Return formaPagoSeleccionadaCodigo <> "TDC" AndAlso formaPagoSeleccionadaCodigo <> "TDD" AndAlso formaPagoSeleccionadaCodigo <> "VAL"
    End Function

    ''' <summary>
    ''' Pago con vale: el cajero elige el vale; si no cubre el total, se
    ''' pregunta si el faltante se cobra en efectivo.
    ''' </summary>
    Private Function PagosConVale() As List(Of PagoDTO)
        Dim vale = modValeDevolucion.Pedir(Me, Text)
        ' Nothing means the cashier cancelled, and ConfirmarCobro then does nothing.
        If vale Is Nothing Then Return Nothing

        Dim total As Decimal = TotalCarrito()
        ' The voucher pays at most the total. Example: a total of 100 and a voucher with 60
        ' available give a voucher payment of 60 and, if the cashier agrees, 40.00 in cash.
        Dim pagoVale As New PagoDTO With {.FormaPagoId = formaPagoSeleccionadaId.Value, .DocumentoValeId = vale.Id, .Importe = Math.Min(total, vale.Disponible), .Referencia = "Vale " & vale.Folio}
        ' There is a half-cent tolerance here: 99.996 available covers 100.00.
        If vale.Disponible >= total - 0.005D Then Return New List(Of PagoDTO) From {pagoVale}

        Dim faltante As Decimal = Math.Round(total - vale.Disponible, 2)
        If Not PreguntaTouchForm.Confirmar(Me, "El vale " & vale.Folio & " cubre $" & FormatoPos.Moneda(vale.Disponible) & "." & Environment.NewLine & "¿Cobrar los $" & FormatoPos.Moneda(faltante) & " que faltan en efectivo?", Text, True) Then Return Nothing
        ' Cash is looked up by the code EFE in the payment-form catalog.
        Dim efectivo = ClienteApi.ObtenerCatalogoGenerico("cat_formas_pago", True).Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) Convert.ToString(r("codigo")) = "EFE")
        If efectivo Is Nothing Then
            MessageBox.Show("No hay forma de pago Efectivo dada de alta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return Nothing
        End If
        Return New List(Of PagoDTO) From {pagoVale, New PagoDTO With {.FormaPagoId = Convert.ToInt32(efectivo("id")), .Importe = faltante}}
    End Function

    ''' <summary>
    ''' Confirma el cobro con la forma seleccionada: a crédito del grupo va
    ''' directo; con vale arma los pagos del vale; con tarjeta pasa primero por
    ''' el cobro con tarjeta; luego emite la venta.
    ''' </summary>
    Private Sub ConfirmarCobro()
        If formaPagoSeleccionadaId Is Nothing Then Return
        ' The payment always carries the full cart total.
        Dim pago As New PagoDTO With {.FormaPagoId = formaPagoSeleccionadaId.Value, .Importe = TotalCarrito()}
        If formaPagoSeleccionadaEsCredito Then
            ' The button is disabled while the sale is registered, so a second tap cannot send it
            ' twice. Finally turns it back on even if EmitirVenta throws.
            btnCbConfirmar.Enabled = False
            Try
                EmitirVenta(New List(Of PagoDTO) From {pago}, False)
            Finally
                btnCbConfirmar.Enabled = True
            End Try
            Return
        End If
        ' The voucher is handled before the card branch, because VAL is not cash and would
        ' otherwise go to the card charge.
        If formaPagoSeleccionadaCodigo = "VAL" Then
            Dim pagos As List(Of PagoDTO) = PagosConVale()
            If pagos Is Nothing Then Return
            btnCbConfirmar.Enabled = False
            Try
                EmitirVenta(pagos, False)
            Finally
                btnCbConfirmar.Enabled = True
            End Try
            Return
        End If
        ' Reaching here with a non-cash form means TDC or TDD, since credit and voucher returned
        ' above.
        If Not EsFormaEfectivo() Then
            ' The card charge returns the payment to register, or Nothing when it was not
            ' completed. A session id of 0 or less is sent as Nothing.
            pago = modCobroTarjeta.Cobrar(Me, formaPagoSeleccionadaNombre, pago.FormaPagoId, pago.Importe, cajaId, If(cajaSesionId <= 0, CType(Nothing, Long?), cajaSesionId), "CAJA" & cajaCodigo)
            If pago Is Nothing Then Return
        End If
        btnCbConfirmar.Enabled = False
        Try
            EmitirVenta(New List(Of PagoDTO) From {pago}, False)
        Finally
            btnCbConfirmar.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Registra la venta en el servidor con el carrito, el almacén de la caja,
    ''' la sesión abierta y los pagos (o pendiente de pago). Si el servidor la
    ''' rechaza, se avisa al cajero sin tumbar la pantalla.
    ''' </summary>
    Private Sub EmitirVenta(pagos As List(Of PagoDTO), dejarPendientePago As Boolean)
        If Not almacenId.HasValue Then
            MessageBox.Show("Esta caja no tiene almacen asignado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If String.IsNullOrWhiteSpace(tipoDocumentoCodigo) Then
            MessageBox.Show("No se pudo resolver con que tipo de documento vende esta caja." & Environment.NewLine & Environment.NewLine & "Revisa los tipos de documento de venta en Catalogos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Unlike the calculation call, the sale lines also carry PrecioListaBase.
        Dim lineas As List(Of LineaVentaDTO) = carrito.Select(Function(r) New LineaVentaDTO With {
            .ArticuloId = r.ArticuloId,
            .AlmacenId = almacenId.Value,
            .UnidadId = r.UnidadId,
            .Cantidad = r.Cantidad,
            .PrecioUnitario = r.Precio,
            .PrecioListaBase = r.PrecioListaBase,
            .DescuentoPct = 0D
        }).ToList()

        Dim documentoId As Long
        Try
            ' The call also sends the below-cost authorization and the ticket strip's ticket for
            ' this charge.
            documentoId = ClienteApi.RegistrarDocumentoVenta(tipoDocumentoCodigo, Sesion.SucursalPrincipalID, almacenId.Value, clienteId, Sesion.UsuarioActualID, If(cajaSesionId <= 0, CType(Nothing, Long?), cajaSesionId), monedaId, lineas, pagos, "Punto de venta tactil · caja " & cajaCodigo, dejarPendientePago, Nothing, Nothing, False, Nothing, Nothing, 0D, Nothing, fichaBajoCosto, franjaTickets.TicketParaCobro, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
        Catch ex As Exception
            ' On a rejection the charge sheet stays open with the cart intact, so the cashier can
            ' retry or change the payment.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' This is reached only after the server accepted the sale.
        CerrarHoja(hojaCobro)
        MostrarTicket(documentoId)
    End Sub

#End Region

#Region "Ticket y cliente"

    ''' <summary>
    ''' Construye la hoja del ticket tras el cobro: el texto del ticket y
    ''' debajo los botones de imprimir otra vez y de nueva venta.
    ''' </summary>
    Private Sub ConstruirHojaTicket()
        hojaTicket.Dock = DockStyle.Fill
        ' Fondo gris tras la tarjeta de la hoja.
        hojaTicket.BackColor = Color.FromArgb(245, 245, 245)
        Dim v As New TableLayoutPanel With {.ColumnCount = 1, .RowCount = 3, .Width = 460, .Height = SegunModo(640, 600), .Anchor = AnchorStyles.None, .BackColor = Color.White}
        v.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(54, 48)))
        v.RowStyles.Add(New RowStyle(SizeType.Absolute, SegunModo(54, 48)))
        FijarTarjeta(hojaTicket, v)

        txtTicket.Dock = DockStyle.Fill
        v.Controls.Add(txtTicket, 0, 0)

        Dim btnImprimir As New Button With {.Text = "Imprimir otra vez", .Dock = DockStyle.Fill}
        AddHandler btnImprimir.Click, Sub() TicketPos.ImprimirTicketsDeVenta(documentoRecienEmitido, cajaId, copiasRecienPedidas)
        v.Controls.Add(btnImprimir, 0, 1)

        Dim btnNueva As New Button With {.Text = "Nueva venta", .Dock = DockStyle.Fill, .BackColor = Color.FromArgb(30, 130, 60), .ForeColor = Color.White, .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
        AddHandler btnNueva.Click, Sub() NuevaVenta()
        v.Controls.Add(btnNueva, 0, 2)

        hojaTicket.Controls.Add(v)
        Me.Controls.Add(hojaTicket)
        hojaTicket.BringToFront()
    End Sub

    ''' <summary>
    ''' Muestra el ticket de la venta recién emitida y lo imprime con las copias
    ''' elegidas. Si la impresión falla se avisa: el cajero puede reimprimir con
    ''' el botón de abajo.
    ''' </summary>
    Private Sub MostrarTicket(documentoId As Long)
        documentoRecienEmitido = documentoId
        ' The copies are read before the selector is reset below, so "Imprimir otra vez" repeats
        ' the number actually asked for.
        copiasRecienPedidas = If(selectorCopias IsNot Nothing, selectorCopias.Valor, 1)
        Try
            txtTicket.Text = ClienteApi.ConstruirTextoTicket(documentoId, Nothing, False).Replace(Environment.NewLine, vbCrLf)
        Catch ex As Exception
            ' The sale is already registered at this point; even when the text fails, the document
            ' id is shown.
            txtTicket.Text = "Venta registrada (documento " & documentoId & ")." & vbCrLf & "No se pudo armar el ticket: " & ex.Message
        End Try
        Dim incidencia As String = TicketPos.IntentarAccion(Sub() TicketPos.ImprimirTicketsDeVenta(documentoId, cajaId, copiasRecienPedidas))
        ' An empty result means printing went fine. Anything else is appended to the warning.
        If incidencia <> "" Then MessageBox.Show("La venta quedo registrada." & incidencia, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ' Deja las copias en el valor por defecto, para el proximo cobro.
        If selectorCopias IsNot Nothing Then selectorCopias.RegresarAlDefault()
        AbrirHoja(hojaTicket)
    End Sub

    ''' <summary>
    ''' Elige el cliente al que se le vende con el buscador de clientes.
    ''' </summary>
    Private Sub ElegirCliente()
        Using f As New BuscarClienteForm("", Sesion.EmpresaActivaId, False)
            ' A cancelled dialog or a non-positive id leaves the client as it was.
            If f.ShowDialog(Me) <> DialogResult.OK OrElse f.SelectedClienteId <= 0 Then Return
            FijarCliente(f.SelectedClienteId, f.SelectedNombre)
        End Using
    End Sub

    ''' <summary>
    ''' Fija el cliente del punto de venta y lo pinta en el botón. Un id nulo
    ''' o no positivo vuelve a "Publico en general" (lista 1). Si recotizar es
    ''' True y el cliente cambió, se re-cotiza el carrito.
    ''' </summary>
    Private Sub FijarCliente(id As Integer?, nombre As String, Optional recotizar As Boolean = True)
        ' The previous client is kept to decide below whether the cart must be repriced.
        Dim anterior As Integer? = clienteId
        If id.HasValue AndAlso id.Value > 0 Then
            Dim info As ClienteInfoDocumentoDTO = Nothing
            Try
                info = ClienteApi.ObtenerClienteInfoParaDocumento(id.Value, Sesion.SucursalPrincipalID)
            Catch ex As Exception
                MostrarAviso("No se pudo leer el cliente: " & ex.Message, False)
                ' If the client cannot be read, the previous client, list and flags stay as they
                ' were.
                Return
            End Try
            If info Is Nothing Then Return
            clienteId = id
            clienteNombre = If(String.IsNullOrWhiteSpace(nombre), "(cliente " & id.Value & ")", nombre)
            ' A client without its own list (id 0 or less) buys at list 1.
            listaPrecioId = If(info.ListaPrecioId > 0, info.ListaPrecioId, 1)
            clienteEsGrupo = info.EsEmpresaDelGrupo
            clienteAlCosto = info.VendeAlCosto
            ' A un cliente con venta bloqueada se le avisa, salvo a una empresa del grupo.
            If info.BloqueaVenta AndAlso Not clienteEsGrupo Then MostrarAviso(clienteNombre & ": venta bloqueada" & If(String.IsNullOrEmpty(info.MorosoMotivo), "", " (" & info.MorosoMotivo & ")") & ".", False)
        Else
            clienteId = Nothing
            clienteNombre = "Publico en general"
            listaPrecioId = 1
            clienteEsGrupo = False
            clienteAlCosto = False
        End If
        PintarCliente()
        ' Se re-cotiza solo cuando el cliente cambió.
        If recotizar AndAlso Not Equals(anterior, clienteId) Then RecotizarCarrito()
    End Sub

    ''' <summary>
    ''' Si el cliente se fijó sin su nombre, lo busca en el catálogo y lo pinta.
    ''' </summary>
    Private Sub ResolverNombreCliente()
        If clienteId Is Nothing Then Return
        Try
            ' This scans the whole client catalog for the id. If the id is not found, the current
            ' name stays.
            For Each fila As DataRow In ClienteApi.ObtenerClientesParaCombo().Rows
                If Convert.ToInt32(fila("id")) = clienteId.Value Then
                    clienteNombre = Convert.ToString(fila("nombre"))
                    Exit For
                End If
            Next
        Catch
            ' El nombre es accesorio: si no se puede resolver, se queda el que había.
        End Try
        PintarCliente()
    End Sub

    ''' <summary>
    ''' Pinta el botón del cliente y muestra el botón de quitar sólo con un
    ''' cliente elegido.
    ''' </summary>
    Private Sub PintarCliente()
        btnCliente.Text = "Cliente: " & clienteNombre & If(clienteAlCosto, "  ·  AL COSTO, a credito", If(clienteEsGrupo, "  ·  empresa del grupo, a credito", "")) & If(clienteId Is Nothing, "   (tocar: elegir)", "   (tocar: cambiar)")
        btnCliente.BackColor = If(clienteAlCosto, Color.FromArgb(214, 240, 233), SystemColors.Control)
        btnQuitarCliente.Visible = clienteId IsNot Nothing
    End Sub

    ''' <summary>
    ''' Re-cotiza los renglones del carrito con la lista del cliente elegido
    ''' y vuelve a pintar el total.
    ''' </summary>
    Private Sub RecotizarCarrito()
        If carrito.Count = 0 Then
            RepintarCarrito()
            Return
        End If
        Try
            For Each renglon In carrito
                ' Both prices are asked again with the new list and client: the price for the
                ' row's quantity and the one-unit price.
                renglon.Precio = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(renglon.ArticuloId, Sesion.SucursalPrincipalID, listaPrecioId, renglon.Cantidad, renglon.UnidadId, clienteId)
                renglon.PrecioListaBase = ClienteApi.ObtenerPrecioParaCantidadEnUnidad(renglon.ArticuloId, Sesion.SucursalPrincipalID, listaPrecioId, 1, renglon.UnidadId, clienteId)
            Next
        Catch ex As Exception
            MostrarAviso("No se pudo recotizar con el cliente: " & ex.Message, False)
        End Try
        RecalcularYRepintar()
    End Sub

#End Region

#Region "Carriles de prueba"

    ''' <summary>
    ''' Carril de prueba QA: fija el cliente del punto de venta igual que
    ''' ElegirCliente.
    ''' </summary>
    Friend Sub QaFijarCliente(id As Integer?, nombre As String)
        FijarCliente(id, nombre)
    End Sub

    ''' <summary>
    ''' Carril de prueba QA: las líneas del carrito (artículo, precio, total).
    ''' </summary>
    Friend Function QaCarrito() As List(Of (ArticuloId As Integer, Precio As Decimal, Total As Decimal))
        Return carrito.Select(Function(r) (ArticuloId:=r.ArticuloId, Precio:=r.Precio, Total:=r.TotalLinea)).ToList()
    End Function

    ''' <summary>
    ''' Carril de prueba QA: almacén del punto de venta cuando la caja no tiene.
    ''' </summary>
    Friend Sub QaUsarAlmacen(id As Integer)
        ' This never overrides an almacén that came from the caja.
        If almacenId Is Nothing Then almacenId = id
    End Sub

    ''' <summary>
    ''' Carril de prueba QA: agrega al carrito un articulo en la unidad base y la
    ''' cantidad, por el mismo camino que usa el cajero.
    ''' </summary>
    Friend Sub QaAgregar(articuloId As Integer, cantidad As Decimal)
        Dim a = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If a Is Nothing Then Return
        ' A base unit id of 0 or less is sent as no unit.
        AgregarAlCarrito(articuloId, a, If(a.UnidadBaseId <= 0, CType(Nothing, Integer?), a.UnidadBaseId), a.UnidadBaseCodigo, cantidad)
    End Sub

    Friend ReadOnly Property QaTextoCliente As String
        Get
            Return btnCliente.Text
        End Get
    End Property


#End Region

#Region "Ciclo de uso"

    ''' <summary>
    ''' Deja la pantalla lista para la siguiente venta: sin cliente, carrito
    ''' vacío y el foco en el código.
    ''' </summary>
    Private Sub NuevaVenta()
        ' There is no repricing here because the cart is cleared on the next line.
        If clienteId IsNot Nothing Then FijarCliente(Nothing, "", False)
        carrito.Clear()
        ultimoQuitado = Nothing
        ultimoQuitadoIndice = -1
        carritoVaciado = Nothing
        documentoRecienEmitido = 0
        OcultarAviso()
        CerrarHoja(hojaTicket)
        ' With the cart empty this repaints and notifies the ticket strip.
        RecalcularYRepintar()
        txtCodigo.Focus()
    End Sub

#End Region

#Region "Hojas y avisos"

    ''' <summary>
    ''' Muestra la hoja al frente. En compacto se acomoda su tarjeta al espacio.
    ''' </summary>
    Private Sub AbrirHoja(hoja As Panel)
        hoja.Visible = True
        hoja.BringToFront()
        If modoCompactoCaja Then AcomodarTarjeta(hoja)
    End Sub

    ''' <summary>
    ''' Guarda el tamaño natural de la tarjeta y, sólo en compacto, la reacomoda
    ''' cada vez que la hoja cambia de tamaño.
    ''' </summary>
    Private Sub FijarTarjeta(hoja As Panel, tarjeta As TableLayoutPanel)
        tarjeta.Tag = tarjeta.Size
        If modoCompactoCaja Then AddHandler hoja.Resize, Sub() AcomodarTarjeta(hoja)
    End Sub

    ''' <summary>
    ''' Ajusta la tarjeta de la hoja a su tamaño natural sin pasar del espacio
    ''' disponible y la centra.
    ''' </summary>
    Private Sub AcomodarTarjeta(hoja As Panel)
        Dim tarjeta = TryCast(If(hoja.Controls.Count > 0, hoja.Controls(0), Nothing), TableLayoutPanel)
        ' Example: a 460 x 700 card in a 1000 x 640 sheet becomes 460 x 632, placed at (270, 4).
        If tarjeta Is Nothing OrElse Not (TypeOf tarjeta.Tag Is Size) Then Return
        Dim natural = DirectCast(tarjeta.Tag, Size)
        Dim ancho As Integer = Math.Min(natural.Width, hoja.ClientSize.Width - 8)
        Dim alto As Integer = Math.Min(natural.Height, hoja.ClientSize.Height - 8)
        If ancho > 0 AndAlso alto > 0 Then
            tarjeta.SetBounds(Math.Max(0, (hoja.ClientSize.Width - ancho) \ 2), Math.Max(0, (hoja.ClientSize.Height - alto) \ 2), ancho, alto)
        End If
    End Sub

    Private Sub CerrarHoja(hoja As Panel)
        hoja.Visible = False
        txtCodigo.Focus()
    End Sub

    ''' <summary>
    ''' Muestra un aviso debajo del carrito. Si conDeshacer es True, también un
    ''' botón de Deshacer para revertir la última acción. El aviso se borra solo
    ''' a los pocos segundos (8 con botón, 4 sin).
    ''' </summary>
    Private Sub MostrarAviso(texto As String, conDeshacer As Boolean)
        lblAviso.Text = texto
        btnDeshacer.Visible = conDeshacer
        ' Verde suave con Deshacer; ámbar cuando es informativo.
        panelAviso.BackColor = If(conDeshacer, Color.FromArgb(232, 245, 233), Color.FromArgb(255, 244, 214))
        panelAviso.Visible = True
        temporizadorAviso.Stop()
        temporizadorAviso.Interval = If(conDeshacer, 8000, 4000)
        temporizadorAviso.Start()
    End Sub

    Private Sub OcultarAviso()
        panelAviso.Visible = False
        lblAviso.Text = ""
    End Sub

#End Region

#Region "Banda de tickets"

    Private ReadOnly Property CajaSesionIdTickets As Long Implements IVentaConTickets.CajaSesionIdTickets
        Get
            Return cajaSesionId
        End Get
    End Property

    Private ReadOnly Property AlmacenIdTickets As Integer Implements IVentaConTickets.AlmacenIdTickets
        Get
            ' This returns 0 when the caja has no almacén.
            Return almacenId.GetValueOrDefault()
        End Get
    End Property

    ' El ticket a guardar en el servidor con los renglones del carrito.
    Private Function TicketParaGuardar() As GuardarTicketAbiertoRequestDTO Implements IVentaConTickets.TicketParaGuardar
        ' An empty cart returns Nothing, since there is nothing to hold.
        If carrito.Count = 0 Then Return Nothing
        Dim ticket As New GuardarTicketAbiertoRequestDTO With {.ClienteId = clienteId, .Total = TotalCarrito()}
        For Each r In carrito
            ticket.Renglones.Add(New TicketRenglonDTO With {.ArticuloId = r.ArticuloId, .UnidadId = r.UnidadId, .Cantidad = r.Cantidad, .Precio = r.Precio, .Codigo = r.Codigo, .Descripcion = r.Descripcion})
        Next
        Return ticket
    End Function

    ' Una foto en memoria del carrito, con copias propias de los renglones.
    Private Function FotoLocal() As TicketEnMemoria Implements IVentaConTickets.FotoLocal
        If carrito.Count = 0 Then Return Nothing
        Dim foto As New TicketEnMemoria With {.Total = TotalCarrito(), .ClienteId = clienteId, .Renglones = carrito.Count}
        ' These are copies, so later edits to the cart do not change the held photo.
        foto.Foto = carrito.Select(Function(r) r.Copia()).ToList()
        Return foto
    End Function

    ' La pantalla queda lista para la siguiente venta: vacía y sin cliente.
    Private Sub LimpiarVentaSinCobrar() Implements IVentaConTickets.LimpiarVentaSinCobrar
        If clienteId IsNot Nothing Then FijarCliente(Nothing, "", False)
        carrito.Clear()
        ultimoQuitado = Nothing
        ultimoQuitadoIndice = -1
        carritoVaciado = Nothing
        fichaBajoCosto = Nothing
        OcultarAviso()
        RecalcularYRepintar()
        txtCodigo.Focus()
    End Sub

    ' Restaura una foto en memoria: el cliente y copias de sus renglones.
    Private Sub CargarFotoLocal(ticket As TicketEnMemoria) Implements IVentaConTickets.CargarFotoLocal
        ' The current sale is cleared first, including the client, the undo state and the
        ' below-cost authorization.
        LimpiarVentaSinCobrar()
        If ticket.ClienteId IsNot Nothing Then
            ' With recotizar False, the rows keep the prices they were held with.
            FijarCliente(ticket.ClienteId, "", False)
            ResolverNombreCliente()
        End If
        ' Foto must be the List(Of RenglonTactil) built by FotoLocal. It is copied again so the
        ' held photo stays untouched if this sale is edited.
        carrito.AddRange(DirectCast(ticket.Foto, List(Of RenglonTactil)).Select(Function(r) r.Copia()))
        RecalcularYRepintar()
    End Sub

    ' Retoma un ticket guardado en el servidor.
    Private Sub CargarDelServidor(ticket As TicketRetomadoDTO) Implements IVentaConTickets.CargarDelServidor
        LimpiarVentaSinCobrar()
        If ticket.ClienteId IsNot Nothing Then
            ' The rows keep the prices the server sent; nothing is repriced on the client.
            FijarCliente(ticket.ClienteId, "", False)
            ResolverNombreCliente()
        End If
        ' Los paquetes no se venden en esta pantalla: se omiten y se avisa.
        Dim tieneKit As Boolean = False
        For Each r In ticket.Renglones
            ' Rows tied to a kit are skipped.
            If r.KitArticuloId IsNot Nothing Then
                tieneKit = True
            Else
                ' A Nothing notice becomes an empty string, which CrearRenglonVisual treats as no
                ' notice.
                carrito.Add(New RenglonTactil With {.ArticuloId = r.ArticuloId, .Codigo = r.Codigo, .Descripcion = r.Descripcion, .UnidadId = r.UnidadId, .UnidadCodigo = r.UnidadCodigo, .Cantidad = r.Cantidad, .Precio = r.Precio, .PrecioListaBase = r.PrecioListaBase, .PrecioGuardado = r.PrecioGuardado, .AvisoTicket = If(r.Aviso, "")})
            End If
        Next
        ' The notice is added to the ticket's own list of notices, not shown here.
        If tieneKit Then ticket.Avisos.Add("Los paquetes del ticket solo se venden en el punto de venta clasico: se quitaron de esta pantalla.")
        RecalcularYRepintar()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' The question is asked only when the user closes the form, the close is not already
        ' cancelled, and tickets are held in memory. The default answer is No.
        If Not e.Cancel AndAlso e.CloseReason = CloseReason.UserClosing AndAlso franjaTickets.PendientesEnMemoria > 0 Then
            If MessageBox.Show(Me, "Hay " & franjaTickets.PendientesEnMemoria & " ticket(s) guardado(s) en esta pantalla sin cobrar." & Environment.NewLine & "Si la cierras se pierden. ¿Cerrar de todos modos?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then e.Cancel = True
        End If
        MyBase.OnFormClosing(e)
    End Sub

#End Region

End Class
