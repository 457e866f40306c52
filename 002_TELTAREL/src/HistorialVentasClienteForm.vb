''' <summary>
''' Ventas de un cliente en un periodo: el grid de arriba lista sus
''' documentos (traidos via ClienteApi.ObtenerDocumentosDeCliente).
''' Al elegir un documento, el de abajo se llena con sus partidas (descripcion
''' del producto, cantidad y precios). Doble clic en un documento lo
''' abre completo (DocumentoVentaConsultaForm). Hay dos impresiones: la lista
''' del periodo y los productos del documento elegido.
''' </summary>
Public Class HistorialVentasClienteForm

    ''' <summary>
    ''' Zero means no client has been chosen; Consultar refuses to run while this is zero or less,
    ''' and in the code shown only FijarCliente (the search callback) sets it, so typing in
    ''' txtCliente alone does not change it.
    ''' </summary>
    Private clienteId As Integer = 0

    Public Sub New()
        Me.Text = "Historial de ventas por cliente"
        Me.Width = 1500
        Me.Height = 880
        Me.MinimumSize = New Size(1150, 640)
        Me.StartPosition = FormStartPosition.CenterScreen

        ' Construir has to run first, because the theme and the ConteoGrid calls act on the
        ' controls it creates; the row cap given here is numTope's starting value.
        Construir()
        TemaVisual.AplicarTema(Me)
        ConteoGrid.FijarTope(gridDocumentos, CInt(numTope.Value))
        ConteoGrid.FijarSustantivo(gridDocumentos, "documentos")
    End Sub

    Private Sub Construir()
        Dim filtros As New GroupBox With {.Text = "Filtros"}
        ' The layout is computed once from the current ClientSize; after that, the anchors handle
        ' any resizing.
        filtros.SetBounds(16, 12, ClientSize.Width - 32, 72)
        filtros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(filtros)

        UiHelpers.AgregarCampo(filtros, "Cliente", 16, 28, txtCliente, 330, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The factory opens the search with whatever is typed in the box, and the chosen id comes
        ' back through FijarCliente.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtCliente,
            "Buscar cliente (F9)",
            Function() New BuscarClienteForm(txtCliente.Text, 0, False), AddressOf FijarCliente, Nothing)
        UiHelpers.AgregarCampo(filtros, "Desde", 450, 28, dtpDesde, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The default period runs from six months back up to today.
        dtpDesde.Value = Date.Today.AddMonths(-6)
        UiHelpers.AgregarCampo(filtros, "Hasta", 660, 28, dtpHasta, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(filtros, "Ultimos", 870, 28, numTope, 80, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        Dim btnConsultar As New Button() With {.Text = "Consultar", .Width = 120, .Height = 28,
                                         .Location = New Point(filtros.Width - 140, 24),
                                         .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        AddHandler btnConsultar.Click, Sub() Consultar()
        filtros.Controls.Add(btnConsultar)

        ' 84 covers the filter band (top 12 plus height 72) and 56 leaves room for the footer
        ' buttons; the documents grid gets 52% of what remains.
        Dim altoTotal = ClientSize.Height - 84 - 56
        Dim altoDoc = CInt(altoTotal * 0.52)

        Dim grupoDocs As New GroupBox With {.Text = "Documentos del cliente"}
        grupoDocs.SetBounds(16, 92, ClientSize.Width - 32, altoDoc)
        ' This group is not anchored to the bottom, so when the window grows in height only the
        ' items group below it gets taller.
        grupoDocs.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grupoDocs)
        gridDocumentos.SetBounds(10, 22, grupoDocs.Width - 20, grupoDocs.Height - 32)
        gridDocumentos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or
                                AnchorStyles.Left Or AnchorStyles.Right
        PrepararGrid(gridDocumentos)
        ' Any change of the current row, including the one caused by replacing the DataSource,
        ' reloads the items below.
        AddHandler gridDocumentos.SelectionChanged, Sub() CargarPartidas()
        AddHandler gridDocumentos.CellDoubleClick, AddressOf AbrirDocumento
        grupoDocs.Controls.Add(gridDocumentos)

        Dim grupoPartidas As New GroupBox With {.Text = "Productos de la venta seleccionada"}
        ' The bottom of this group lands at 92 + altoTotal, which is ClientSize.Height - 48; for
        ' example, with a height of 840, altoDoc = 364 and this group is 326 tall, ending 4 px
        ' above the buttons at 796.
        grupoPartidas.SetBounds(16, grupoDocs.Bottom + 10, ClientSize.Width - 32,
                                altoTotal - altoDoc - 10)
        grupoPartidas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or
                               AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grupoPartidas)
        lblDetalle.SetBounds(10, 20, grupoPartidas.Width - 20, 18)
        lblDetalle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblDetalle.ForeColor = Color.DimGray
        grupoPartidas.Controls.Add(lblDetalle)
        gridPartidas.SetBounds(10, 42, grupoPartidas.Width - 20, grupoPartidas.Height - 52)
        gridPartidas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or
                              AnchorStyles.Left Or AnchorStyles.Right
        PrepararGrid(gridPartidas)
        grupoPartidas.Controls.Add(gridPartidas)

        Dim yBotones = ClientSize.Height - 44
        Controls.Add(BotonPie("Imprimir la lista", 16, yBotones, 150,
                              AddressOf ImprimirLista))
        Controls.Add(BotonPie("Imprimir este documento", 174, yBotones, 190,
                              AddressOf ImprimirDocumento))
        Dim lblAyuda As New Label() With {
            .Text = "Doble clic en un documento para abrirlo completo.",
            .ForeColor = Color.DimGray, .AutoSize = False}
        lblAyuda.SetBounds(380, yBotones + 6, 400, 20)
        lblAyuda.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(lblAyuda)
    End Sub

    Private Function BotonPie(texto As String, x As Integer, y As Integer,
                              ancho As Integer, manejador As Action) As Button
        Dim boton As New Button() With {.Text = texto, .Width = ancho,
                                        .Height = 30, .Location = New Point(x, y),
                                        .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        ' The lambda adapts the parameterless Action to the Click event's signature.
        AddHandler boton.Click, Sub() manejador()
        Return boton
    End Function

    ''' <summary>
    ''' Single full-row selection means CurrentRow always identifies one document, which
    ''' DocumentoSeleccionado and TextoDelDocumento depend on.
    ''' </summary>
    Private Sub PrepararGrid(g As DataGridView)
        g.ReadOnly = True
        g.AllowUserToAddRows = False
        g.AllowUserToDeleteRows = False
        g.MultiSelect = False
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
    End Sub

    Private Sub FijarCliente(id As Integer)
        clienteId = id
        txtCliente.Text = id.ToString()
        ' Choosing a client runs the query straight away, using the current dates and cap.
        Consultar()
    End Sub

    Private Sub Consultar()
        If clienteId <= 0 Then
            MessageBox.Show("Elige primero un cliente (F9 o la lupa).",
                            "Historial de ventas", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Cursor = Cursors.WaitCursor
            ' .Date removes the time of day from both pickers, and numTope limits how many
            ' documents come back.
            Dim tabla = ClienteApi.ObtenerDocumentosDeCliente(
                clienteId, dtpDesde.Value.Date, dtpHasta.Value.Date, CInt(numTope.Value))
            gridDocumentos.DataSource = tabla
            ' The columns are generated from the bound table, so renaming them can only happen
            ' after binding.
            AjustarColumnasDocumentos()
            ' The cap is applied again because the user may have changed numTope since the form
            ' was built.
            ConteoGrid.FijarTope(gridDocumentos, CInt(numTope.Value))
            ConteoGrid.Refrescar(gridDocumentos)
            ' This is called explicitly so the items grid matches the new data, or is cleared,
            ' even if no selection event fired during the rebind.
            CargarPartidas()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Historial de ventas",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub AjustarColumnasDocumentos()
        ' The id column is hidden but stays in the table, because DocumentoSeleccionado reads it
        ' from there.
        If gridDocumentos.Columns.Contains("documento_id") Then
            gridDocumentos.Columns("documento_id").Visible = False
        End If
        Renombrar(gridDocumentos, "folio", "Folio", 110)
        Renombrar(gridDocumentos, "fecha", "Fecha", 100)
        Renombrar(gridDocumentos, "tipo", "Documento", 220)
        Renombrar(gridDocumentos, "sucursal", "Sucursal", 150)
        Renombrar(gridDocumentos, "atendio", "Atendio", 150)
        Renombrar(gridDocumentos, "subtotal", "Subtotal", 110)
        Renombrar(gridDocumentos, "descuento_total", "Descuento", 100)
        Renombrar(gridDocumentos, "impuesto_total", "Impuestos", 100)
        Renombrar(gridDocumentos, "total", "Total", 120)
        Renombrar(gridDocumentos, "saldo", "Saldo", 110)
        Renombrar(gridDocumentos, "estatus", "Estatus", 110)
    End Sub

    Private Sub Renombrar(g As DataGridView, columna As String, encabezado As String,
                          ancho As Integer)
        ' Columns the query did not return are skipped silently instead of causing an error.
        If g.Columns.Contains(columna) Then
            g.Columns(columna).HeaderText = encabezado
            g.Columns(columna).Width = ancho
        End If
    End Sub

    ''' <summary>Id del documento en el renglon actual (0 si no hay).</summary>
    Private Function DocumentoSeleccionado() As Long
        If gridDocumentos.CurrentRow Is Nothing Then Return 0
        Dim vista = TryCast(gridDocumentos.CurrentRow.DataBoundItem, DataRowView)
        ' This returns 0 when the bound item is not a DataRowView or the table has no id column;
        ' every caller treats a value of 0 or less as "nothing selected".
        If vista Is Nothing OrElse Not vista.Row.Table.Columns.Contains("documento_id") Then
            Return 0
        End If
        Return Convert.ToInt64(vista("documento_id"))
    End Function

    ''' <summary>Llena el grid de abajo con las partidas (descripcion del
    ''' producto, cantidad y precios) del documento elegido.</summary>
    Private Sub CargarPartidas()
        Dim id = DocumentoSeleccionado()
        ' With no document selected, both the grid and the caption are cleared, so nothing from a
        ' previous document stays visible.
        If id <= 0 Then
            gridPartidas.DataSource = Nothing
            lblDetalle.Text = ""
            Return
        End If
        Try
            ' Binding a new source replaces the columns, so they are renamed again on every load.
            gridPartidas.DataSource = ClienteApi.ObtenerPartidasDeDocumento(id)
            Renombrar(gridPartidas, "renglon", "#", 45)
            Renombrar(gridPartidas, "codigo", "Codigo", 110)
            Renombrar(gridPartidas, "articulo", "Articulo", 380)
            Renombrar(gridPartidas, "cantidad", "Cantidad", 100)
            Renombrar(gridPartidas, "unidad", "Unidad", 80)
            Renombrar(gridPartidas, "precio_unitario", "Precio", 110)
            Renombrar(gridPartidas, "descuento", "Descuento", 100)
            Renombrar(gridPartidas, "impuestos", "Impuestos", 100)
            Renombrar(gridPartidas, "importe", "Importe", 120)
            ' This runs inside the Try, so an error while building the caption is also reported in
            ' the caption.
            lblDetalle.Text = TextoDelDocumento()
        Catch ex As Exception
            ' If the read fails, the grid is cleared so it shows no items from another document,
            ' while the caption reports the error.
            gridPartidas.DataSource = Nothing
            lblDetalle.Text = "No se pudieron leer las partidas: " & ex.Message
        End Try
    End Sub

    ''' <summary>Texto de la cabecera del documento seleccionado (tipo,
    ''' folio, fecha y total).</summary>
    Private Function TextoDelDocumento() As String
        ' The null-conditional operator covers the case where there is no current row, and a row
        ' not bound to a DataRowView also produces an empty string.
        Dim vista = TryCast(gridDocumentos.CurrentRow?.DataBoundItem, DataRowView)
        If vista Is Nothing Then Return ""
        Return Convert.ToString(vista("tipo")) &
               "   Folio " & Convert.ToString(vista("folio")) &
               "   del " & Convert.ToDateTime(vista("fecha")).ToString(FormatoPos.FormatoFecha) &
               "   Total " & FormatoPos.Moneda(Convert.ToDecimal(vista("total")))
    End Function

    ''' <summary>Doble clic: abre el documento completo.</summary>
    Private Sub AbrirDocumento(remitente As Object, e As DataGridViewCellEventArgs)
        ' Double-clicking the header row gives a RowIndex of -1, which is ignored here.
        If e.RowIndex < 0 Then Return
        Dim id = DocumentoSeleccionado()
        If id <= 0 Then Return
        ' The dialog is modal over this form, and Using disposes it once it is closed.
        Using form As New DocumentoVentaConsultaForm(id)
            form.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ImprimirLista()
        ' An empty grid means no query has run yet or no document matched the period.
        If gridDocumentos.Rows.Count = 0 Then
            MessageBox.Show("No hay documentos que imprimir: consulta primero.",
                            "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The subtitle reads the client text and the dates as they are now, which may differ from
        ' the values used in the last query.
        ImprimirGrid(gridDocumentos, "Historial de ventas del cliente",
                     "Cliente: " & txtCliente.Text &
                     "   Del " & dtpDesde.Value.ToString(FormatoPos.FormatoFecha) &
                     " al " & dtpHasta.Value.ToString(FormatoPos.FormatoFecha), Nothing, Nothing)
    End Sub

    Private Sub ImprimirDocumento()
        ' The items grid is empty when no document is selected, when the read failed, or when the
        ' document has no items.
        If gridPartidas.Rows.Count = 0 Then
            MessageBox.Show("Parate primero en un documento para imprimir sus productos.",
                            "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The print subtitle uses the same header text that is shown above the items grid.
        ImprimirGrid(gridPartidas, "Productos de la venta", TextoDelDocumento(), Nothing, Nothing)
    End Sub

End Class
