' Shows how a purchase or sales document's chain evolved, after the user finds the starting
' document by folio and type or through a lookup form. Every path ends in Cargar, which fetches
' one chain object from ClienteApi and hands it to DibujarArbol for the tree, LlenarRenglones for
' the grid and the totals label. The family chosen in the constructor decides which API calls,
' type list and captions are used. The captions of quantities and totals come from the root
' document's inventory and receivable/payable flags through three small label functions.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>Seguimiento generico de la cadena de compras o de ventas: muestra la cadena (eslabones y
''' lo que aplico a cada documento) y los articulos del documento que la inicio, con lo surtido hasta
''' ahora y lo que falta. La familia se fija al construir la forma, por ahora "COMPRA" o "VENTA". Los
''' letreros de cantidades y totales se adaptan a lo que afecta el documento raiz (inventario y
''' cuentas por cobrar o por pagar).</summary>
Public Class SeguimientoCompraForm
    Inherits Form

    Private ReadOnly grpBuscar As New GroupBox
    Private ReadOnly txtFolio As New TextBox
    Private ReadOnly cboTipo As New ComboBox
    Private ReadOnly grpCadena As New GroupBox
    Private ReadOnly arbol As New TreeView
    Private ReadOnly grpRenglones As New GroupBox
    Private ReadOnly grid As New DataGridView
    ''' <summary>
    ''' Shows the root document's type, folio and party name; it gets no text until a document has
    ''' loaded.
    ''' </summary>
    Private ReadOnly lblEncabezado As New Label() With {.Font = New Font("Segoe UI", 11, FontStyle.Bold), .AutoSize = False}
    Private ReadOnly lblTotales As New Label() With {.AutoSize = False}
    ''' <summary>
    ''' Stays hidden until a loaded chain brings a non-blank notice.
    ''' </summary>
    Private ReadOnly lblAviso As New Label() With {.AutoSize = False, .ForeColor = Color.DimGray, .Visible = False}

    ''' <summary>Familia de la consulta: "COMPRA" o "VENTA" (cualquier otro valor se trata como compra).</summary>
    Private ReadOnly familia As String

    ''' <summary>
    ''' Opens an empty purchase-chain form with nothing loaded.
    ''' </summary>
    Public Sub New()
        MyClass.New(0, "COMPRA")
    End Sub

    Public Sub New(documentoId As Long)
        MyClass.New(documentoId, "COMPRA")
    End Sub

    ''' <summary>
    ''' The work order is: build the controls, fill the type combo, optionally load a document, then
    ''' apply the theme and screen fit once every control exists.
    ''' </summary>
    Public Sub New(documentoId As Long, familia As String)
        ' Any value other than "VENTA", in any letter case and including Nothing, becomes
        ' "COMPRA", so the rest of the class only compares against these two exact strings.
        Me.familia = If(String.Equals(familia, "VENTA", StringComparison.OrdinalIgnoreCase), "VENTA", "COMPRA")

        Text = If(Me.familia = "VENTA", "Seguimiento de ventas", "Seguimiento de compras")
        Width = 1560
        Height = 900
        MinimumSize = New Size(1180, 700)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        CargarTipos()
        ' An id of zero or less leaves the form empty, waiting for a search.
        If documentoId > 0 Then Cargar(documentoId)

        TemaVisual.AplicarTema(Me)
        UiHelpers.AjustarAPantalla(Me)
    End Sub

    Private ReadOnly Property EsVenta As Boolean
        Get
            ' The exact comparison works because the constructor already normalised familia.
            Return familia = "VENTA"
        End Get
    End Property

#Region "Construccion de la pantalla"

    ''' <summary>
    ''' Positions come from ClientSize at construction time, and the anchors let each section follow
    ''' later resizing.
    ''' </summary>
    Private Sub Construir()
        ' 1) Seccion de busqueda del documento por folio y tipo
        grpBuscar.Text = "Documento"
        grpBuscar.SetBounds(16, 12, ClientSize.Width - 32, 122)
        grpBuscar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpBuscar)

        ' Shared vertical position for the first row of fields in the search box.
        Dim y = 30
        UiHelpers.AgregarCampo(grpBuscar, "Folio", 16, y, txtFolio, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        AddHandler txtFolio.KeyDown, Sub(s, e)
                                         If e.KeyCode = Keys.Enter Then
                                             ' Suppressing the key press keeps Enter from reaching
                                             ' the text box, and the search runs just as with the
                                             ' button.
                                             e.SuppressKeyPress = True
                                             BuscarPorFolio()
                                         End If
                                     End Sub
        ' The factory lambda reads the folio text and chosen type only when the lookup opens, so
        ' it uses current values; the id the user picks goes straight to Cargar.
        AgregarBotonBusquedaDocumento(Me, txtFolio, If(EsVenta, "Buscar documento de venta (F9)", "Buscar documento de compra (F9)"),
                                      Function() New BuscarDocumentoForm(familia, txtFolio.Text, TipoElegido()),
                                      Sub(documentoId) Cargar(documentoId), Nothing)
        UiHelpers.AgregarCampo(grpBuscar, "Tipo", 290, y, cboTipo, 260, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList

        Dim btnBuscar = New Button() With {.Text = "Buscar", .Left = 640, .Top = y - 5, .Width = 120, .Height = 28}
        AddHandler btnBuscar.Click, Sub() BuscarPorFolio()
        grpBuscar.Controls.Add(btnBuscar)

        lblEncabezado.SetBounds(16, 66, grpBuscar.Width - 32, 24)
        lblEncabezado.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grpBuscar.Controls.Add(lblEncabezado)

        lblAviso.SetBounds(16, 92, grpBuscar.Width - 32, 24)
        lblAviso.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grpBuscar.Controls.Add(lblAviso)

        ' 2) Cadena del documento (arriba) y renglones del documento que la inicio (abajo)
        Dim alturaRegion = ClientSize.Height - 146 - 62
        ' The region between the search box (top 146) and the 62 pixels reserved for totals is
        ' split 40/60. For example, a client height of 800 gives a region of 592, a chain height
        ' of CInt(236.8) = 237 and a row section of 592 - 237 - 8 = 347.
        Dim alturaCadena = CInt(alturaRegion * 0.4)

        grpCadena.Text = "Cadena del documento (doble clic para abrirlo)"
        grpCadena.SetBounds(16, 146, ClientSize.Width - 32, alturaCadena)
        grpCadena.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpCadena)

        arbol.SetBounds(12, 22, grpCadena.Width - 24, grpCadena.Height - 34)
        ' The tree is anchored on all sides so it fills its group box with 12-pixel margins.
        arbol.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        arbol.HideSelection = False
        ' Double-clicking a node opens the document whose id is stored in its Tag.
        AddHandler arbol.NodeMouseDoubleClick, AddressOf AbrirNodo
        grpCadena.Controls.Add(arbol)

        grpRenglones.Text = "Renglones del documento que inicia la cadena"
        grpRenglones.SetBounds(16, 146 + alturaCadena + 8, ClientSize.Width - 32, alturaRegion - alturaCadena - 8)
        ' The chain box is not bottom-anchored, so it keeps its height, while this box grows and
        ' shrinks with the form.
        grpRenglones.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.Add(grpRenglones)

        grid.SetBounds(12, 22, grpRenglones.Width - 24, grpRenglones.Height - 34)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Automatic sizing is off so the fixed widths set later in ConfigurarColumna are kept.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grpRenglones.Controls.Add(grid)

        ' 3) Letreros de totales al pie de la forma
        lblTotales.SetBounds(16, ClientSize.Height - 52, ClientSize.Width - 32, 44)
        ' Bottom anchoring keeps the totals at the foot of the form when it is resized.
        lblTotales.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblTotales)
    End Sub

#End Region

    ''' <summary>
    ''' The list comes from the same family being tracked, and a placeholder row is put first so the
    ''' default choice means "no type filter".
    ''' </summary>
    Private Sub CargarTipos()
        ' Se cargan de la misma familia que se consulta: compras o ventas.
        Dim dt = If(EsVenta, ClienteApi.ObtenerTiposVentaParaCombo(), ClienteApi.ObtenerTiposCompraParaCombo())
        ' NewRow and the assignments assume the returned table has "codigo" and "nombre" columns.
        Dim fila = dt.NewRow()
        ' DBNull here is what TipoElegido turns into Nothing.
        fila("codigo") = DBNull.Value
        fila("nombre") = "(cualquier tipo)"
        dt.Rows.InsertAt(fila, 0)
        cboTipo.DisplayMember = "nombre"
        cboTipo.ValueMember = "codigo"
        cboTipo.DataSource = dt
    End Sub

    Private Function TipoElegido() As String
        ' Returns Nothing when nothing is selected or the placeholder is; otherwise it returns the
        ' type code as text.
        Return If(cboTipo.SelectedValue Is Nothing OrElse IsDBNull(cboTipo.SelectedValue), Nothing, Convert.ToString(cboTipo.SelectedValue))
    End Function

#Region "Carga del documento y la cadena"

    ''' <summary>Busca el documento por folio y el tipo elegido; si hay mas de uno
    ''' pide al usuario precisar cual, y lo carga.</summary>
    Private Sub BuscarPorFolio()
        Dim folio As Long
        ' The folio must parse as a Long after trimming; otherwise the user is warned and focus
        ' returns to the field.
        If Not Long.TryParse(txtFolio.Text.Trim(), folio) Then
            MessageBox.Show("Captura el folio del documento (un numero).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtFolio.Focus()
            Return
        End If

        Dim tipo = TipoElegido()
        Dim dt As DataTable
        ' Any API error is shown to the user and the search stops without touching the current
        ' display.
        Try
            ' Se consultan los encabezados que tengan el folio (y el tipo, si se eligio uno).
            dt = If(EsVenta,
                    ClienteApi.ObtenerVentasParaConsulta(Nothing, Nothing, Date.Today, Date.Today, folio, tipo, Nothing, Nothing, Nothing, Nothing, Nothing),
                    ClienteApi.ObtenerComprasParaConsulta(Nothing, Nothing, Date.Today, Date.Today, folio, tipo, Nothing))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' With no match, the message mentions the type only when a type filter was applied.
        If dt.Rows.Count = 0 Then
            MessageBox.Show("No hay ningun documento de " & If(EsVenta, "venta", "compra") & " con el folio " & folio & If(tipo Is Nothing, ".", " de ese tipo."), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Several documents can share a folio, so the lookup form opens pre-filtered, and a cancel
        ' or a non-positive id stops the search.
        If dt.Rows.Count > 1 Then
            Using seleccion As New BuscarDocumentoForm(familia, folio.ToString(), tipo)
                If seleccion.ShowDialog(Me) <> DialogResult.OK OrElse seleccion.SelectedDocumentoId <= 0 Then Return
                Cargar(seleccion.SelectedDocumentoId)
            End Using
        Else
            ' Exactly one match loads directly through its "id" column.
            Cargar(Convert.ToInt64(dt.Rows(0)("id")))
        End If
    End Sub

    ''' <summary>
    ''' If the fetch fails, the labels, tree and grid keep whatever they showed before, because
    ''' nothing is assigned until the data has arrived.
    ''' </summary>
    Private Sub Cargar(documentoId As Long)
        Dim datos As SeguimientoCompraDTO
        Try
            datos = ClienteApi.ObtenerSeguimientoCadenaCompra(documentoId)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The party name and its separator are added only when the name is not blank.
        lblEncabezado.Text = datos.RaizTipoNombre & " " & datos.RaizFolioTexto &
                             If(String.IsNullOrWhiteSpace(datos.ProveedorNombre), "", "   -   " & datos.ProveedorNombre)
        ' A Nothing notice becomes an empty string, and the label is shown only when there is real
        ' text.
        lblAviso.Text = If(datos.Aviso, "")
        lblAviso.Visible = Not String.IsNullOrWhiteSpace(datos.Aviso)

        DibujarArbol(datos)
        LlenarRenglones(datos)

        ' El letrero de lo pendiente cambia con lo que afecta el documento raiz: si no afecta
        ' cuentas por cobrar o por pagar, lo que queda es por surtir o por facturar.
        lblTotales.Text = EtiquetaPendienteTotal(datos) & ": $" & FormatoPos.Moneda(datos.ImportePendienteTotal) &
                          "      Pagado: $" & FormatoPos.Moneda(datos.PagadoTotal) &
                          "      Saldo abierto en la cadena: $" & FormatoPos.Moneda(datos.SaldoTotal)
    End Sub

#End Region

#Region "Arbol de la cadena del documento"

    ''' <summary>
    ''' Nodes arrive in order with a depth level, and porNivel keeps the latest node placed at each
    ''' level. A node at level n hangs under the latest level n-1 node, so levels 0,1,2,1 give a
    ''' root with two children, the first of which has one child. A node whose parent level was
    ''' never seen becomes a root.
    ''' </summary>
    Private Sub DibujarArbol(datos As SeguimientoCompraDTO)
        arbol.Nodes.Clear()
        Dim porNivel As New Dictionary(Of Integer, TreeNode)

        For Each nodo In datos.Nodos
            Dim texto = nodo.TipoNombre & "  " & nodo.FolioTexto & "   " & nodo.Fecha.ToString(FormatoPos.FormatoFecha)
            ' Payments show the amount applied as a negative; other documents show their total,
            ' plus their balance only when it is not zero.
            If nodo.EsPago Then
                texto &= "   aplicado -$" & FormatoPos.Moneda(nodo.ImporteAplicado)
            Else
                texto &= "   $" & FormatoPos.Moneda(nodo.Total)
                If nodo.Saldo <> 0 Then texto &= "   saldo $" & FormatoPos.Moneda(nodo.Saldo)
            End If
            If nodo.Estatus = "CANCELADO" Then texto &= "   [CANCELADO]"

            ' The Tag holds the document id that AbrirNodo opens.
            Dim paraMostrar As New TreeNode(texto) With {.Tag = nodo.DocumentoId}
            If nodo.Estatus = "CANCELADO" Then paraMostrar.ForeColor = Color.Firebrick
            ' This assignment comes after the cancelled colour, so a cancelled payment shows
            ' green.
            If nodo.EsPago Then paraMostrar.ForeColor = Color.SeaGreen

            If nodo.Nivel = 0 OrElse Not porNivel.ContainsKey(nodo.Nivel - 1) Then
                arbol.Nodes.Add(paraMostrar)
            Else
                porNivel(nodo.Nivel - 1).Nodes.Add(paraMostrar)
            End If
            ' Overwriting the entry makes later deeper nodes attach to this node rather than to
            ' earlier siblings.
            porNivel(nodo.Nivel) = paraMostrar
        Next

        arbol.ExpandAll()
    End Sub

#End Region

#Region "Renglones del documento raiz"

    ''' <summary>Llena la grilla de los renglones del documento que inicio la cadena. Los nombres
    ''' de las cantidades se ajustan a lo que afecta el documento raiz.</summary>
    Private Sub LlenarRenglones(datos As SeguimientoCompraDTO)
        ' The column names defined here are the keys that ConfigurarColumna, the formatting loop
        ' and the highlight loop look up.
        Dim dt As New DataTable
        dt.Columns.Add("codigo", GetType(String))
        dt.Columns.Add("descripcion", GetType(String))
        dt.Columns.Add("unidad", GetType(String))
        dt.Columns.Add("pedido", GetType(Decimal))
        dt.Columns.Add("surtido", GetType(Decimal))
        dt.Columns.Add("pendiente", GetType(Decimal))
        dt.Columns.Add("importe_pendiente", GetType(Decimal))

        For Each renglon In datos.Renglones
            dt.Rows.Add(renglon.Codigo, renglon.Descripcion, renglon.UnidadCodigo, renglon.Pedido, renglon.Surtido, renglon.Pendiente, renglon.ImportePendiente)
        Next
        ' Binding generates the grid columns from the table, so the columns can only be configured
        ' after this line.
        grid.DataSource = dt

        ConfigurarColumna("codigo", "Codigo", 110)
        ConfigurarColumna("descripcion", "Descripcion", 330)
        ConfigurarColumna("unidad", "Unidad", 70)
        ' The captions for the requested and fulfilled quantities depend on what the root document
        ' affects.
        ConfigurarColumna("pedido", EtiquetaSolicitado(datos), 95)
        ConfigurarColumna("surtido", EtiquetaAtendido(datos), 95)
        ConfigurarColumna("pendiente", "Pendiente", 90)
        ConfigurarColumna("importe_pendiente", "$ Pendiente", 110)
        ' The four numeric columns are right-aligned and use the shared grid number format.
        For Each nombre In {"pedido", "surtido", "pendiente", "importe_pendiente"}
            If grid.Columns.Contains(nombre) Then grid.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            If grid.Columns.Contains(nombre) Then grid.Columns(nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        Next

        ' Lo que todavia no se surte se resalta con fondo amarillo para verlo de un vistazo.
        For Each fila As DataGridViewRow In grid.Rows
            ' Only a positive pending quantity is highlighted; zero or negative remainders keep
            ' the default background.
            If Convert.ToDecimal(fila.Cells("pendiente").Value) > 0 Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 214)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A missing column is skipped silently, so a rename in LlenarRenglones simply leaves that
    ''' column unconfigured.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

#End Region

    ' Las cantidades del documento raiz, y los letreros de los totales, se adaptan a lo que el
    ' documento afecta: inventario y cuentas por cobrar o por pagar.
    Private Function EtiquetaSolicitado(datos As SeguimientoCompraDTO) As String
        ' With neither flag set the caption is "Pedido"; with inventory only it is "Recibido";
        ' whenever the receivable/payable flag is set it is "Comprado", whatever the inventory
        ' flag.
        Return If(Not datos.RaizAfectaInventario AndAlso Not datos.RaizAfectaCxCCxP, "Pedido",
               If(datos.RaizAfectaInventario AndAlso Not datos.RaizAfectaCxCCxP, "Recibido", "Comprado"))
    End Function

    Private Function EtiquetaAtendido(datos As SeguimientoCompraDTO) As String
        ' The same three cases as EtiquetaSolicitado apply, giving "Surtido", "Facturado" or
        ' "Aplicado".
        Return If(Not datos.RaizAfectaInventario AndAlso Not datos.RaizAfectaCxCCxP, "Surtido",
               If(datos.RaizAfectaInventario AndAlso Not datos.RaizAfectaCxCCxP, "Facturado", "Aplicado"))
    End Function

    Private Function EtiquetaPendienteTotal(datos As SeguimientoCompraDTO) As String
        ' The same case split names the grand pending total shown in the footer.
        Return If(Not datos.RaizAfectaInventario AndAlso Not datos.RaizAfectaCxCCxP, "Pendiente de surtir",
               If(datos.RaizAfectaInventario AndAlso Not datos.RaizAfectaCxCCxP, "Pendiente de facturar", "Pendiente"))
    End Function

    Private Sub AbrirNodo(sender As Object, e As TreeNodeMouseClickEventArgs)
        ' Nodes without a Tag are ignored; otherwise the Tag is read as the document id and shown
        ' in a modal form, which Using disposes when it closes.
        If e.Node Is Nothing OrElse e.Node.Tag Is Nothing Then Return
        Using f As New DocumentoVentaConsultaForm(Convert.ToInt64(e.Node.Tag))
            f.ShowDialog(Me)
        End Using
    End Sub

End Class
