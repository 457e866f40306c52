' Shows, for one article, the latest prices charged to each customer, capped at the count in
' numTope. The constructor builds the controls, applies the theme and the grid count settings, and
' queries at once when it gets a positive article id. Otherwise the search button picks an article
' and FijarArticulo queries. Consultar binds the API result to the grid, and AjustarColumnas then
' hides the document key and renames and sizes the known columns. Double-clicking a row opens the
' sale document that price came from, and Imprimir prints what the grid holds.
Partial Public Class UltimosPreciosArticuloForm

    ''' <summary>
    ''' Zero means no article is chosen yet, and Consultar will not query while this is zero or
    ''' negative.
    ''' </summary>
    Private articuloId As Integer = 0

    Public Sub New()
        ' Passing 0 opens the form empty, without running a query.
        Me.New(0)
    End Sub

    Public Sub New(articuloId As Integer)
        Me.articuloId = articuloId
        Text = "Ultimos precios por cliente"
        Width = 1400
        Height = 820
        MinimumSize = New Size(1000, 560)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        TemaVisual.AplicarTema(Me)
        ConteoGrid.FijarSustantivo(grid, "clientes")
        ' The cap is set from numTope's starting value before any data exists, so the count
        ' display has a limit from the beginning.
        ConteoGrid.FijarTope(grid, Convert.ToInt32(numTope.Value))
        If articuloId > 0 Then
            txtArticulo.Text = articuloId.ToString()
            Consultar()
        End If
    End Sub

    Private Sub Construir()
        Dim filtros As New GroupBox() With {.Text = "Filtros"}
        filtros.SetBounds(16, 12, ClientSize.Width - 32, 72)
        filtros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(filtros)

        With filtros
            Dim lblArticulo As Label = Nothing
            UiHelpers.AgregarCampo(filtros, "Articulo", 16, 28, txtArticulo, 330, 24, UiHelpers.AnchoLabelCompacto, lblArticulo)
            ' The factory opens an article search seeded with the current text. The chosen id goes
            ' to FijarArticulo, which stores it and queries right away.
            AgregarBotonBusqueda(Me, txtArticulo, "Buscar articulo (F9)", Function() New BuscarArticuloForm(txtArticulo.Text, Nothing, False, False, False, False), AddressOf FijarArticulo, Nothing)
            Dim lblTope As Label = Nothing
            UiHelpers.AgregarCampo(filtros, "Ultimos", 450, 28, numTope, 80, 24, UiHelpers.AnchoLabelCompacto, lblTope)

            Dim btnConsultar As New Button() With {.Text = "Consultar", .Width = 120, .Height = 28}
            ' The button sits 140 px in from the group's right edge and is anchored right, so it
            ' stays there when the form is resized.
            btnConsultar.Location = New Point(filtros.Width - 140, 24)
            btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            AddHandler btnConsultar.Click, Sub() Consultar()
            .Controls.Add(btnConsultar)
        End With

        ' The grid starts below the filter box, which ends at y 84. It leaves a 56 px strip at the
        ' bottom for the print button and the help label, so its height is ClientSize.Height minus
        ' 148.
        grid.SetBounds(16, 92, ClientSize.Width - 32, ClientSize.Height - 92 - 56)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.CellDoubleClick, AddressOf AbrirDocumento
        Controls.Add(grid)

        ' The bottom row sits 44 px above the client bottom, so the 30 px button fits inside the
        ' strip the grid leaves free.
        Dim thresholdY As Integer = ClientSize.Height - 44
        Dim btnImprimir As New Button() With {.Text = "Imprimir", .Width = 120, .Height = 30}
        btnImprimir.Location = New Point(16, thresholdY)
        btnImprimir.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnImprimir.Click, Sub() Imprimir()
        Controls.Add(btnImprimir)

        Dim lblAyuda As New Label() With {
            .Text = "Doble clic en un renglon para abrir el documento de donde salio ese precio.",
            .ForeColor = Color.DimGray,
            .AutoSize = False
        }
        lblAyuda.SetBounds(150, thresholdY + 6, 560, 20)
        lblAyuda.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(lblAyuda)
    End Sub

    Private Sub FijarArticulo(id As Integer)
        articuloId = id
        txtArticulo.Text = id.ToString()
        Consultar()
    End Sub

    Private Sub Consultar()
        If articuloId <= 0 Then
            MessageBox.Show("Elige primero un articulo (F9 o la lupa).", "Ultimos precios", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Try
            Cursor = Cursors.WaitCursor
            ' If this call throws, DataSource is not reassigned and the grid keeps showing the
            ' previous result.
            grid.DataSource = ClienteApi.ObtenerUltimosPreciosPorCliente(articuloId, Convert.ToInt32(numTope.Value))
            AjustarColumnas()
            ' The cap is set again here because the user may have changed numTope since the last
            ' query.
            ConteoGrid.FijarTope(grid, Convert.ToInt32(numTope.Value))
            ConteoGrid.Refrescar(grid)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Ultimos precios", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub AjustarColumnas()
        ' The document key is kept in the data for the double-click handler but hidden from view.
        If grid.Columns.Contains("documento_id") Then
            grid.Columns("documento_id").Visible = False
        End If
        Renombrar("cliente", "Cliente", 330)
        Renombrar("fecha", "Ultima venta", 110)
        Renombrar("folio", "Folio", 110)
        Renombrar("tipo", "Documento", 200)
        Renombrar("cantidad", "Cantidad", 100)
        Renombrar("unidad", "Unidad", 80)
        Renombrar("precio_unitario", "Precio cobrado", 130)
        Renombrar("precio_lista", "Precio de lista", 130)
        Renombrar("importe", "Importe", 120)
    End Sub

    ''' <summary>
    ''' A column missing from the result is skipped, so changes in the returned columns do not throw
    ''' here.
    ''' </summary>
    Private Sub Renombrar(columna As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(columna) Then
            grid.Columns(columna).HeaderText = encabezado
            grid.Columns(columna).Width = ancho
        End If
    End Sub

    Private Sub AbrirDocumento(remitente As Object, e As DataGridViewCellEventArgs)
        ' Clicks on the column header arrive with RowIndex -1 and are ignored.
        If e.RowIndex < 0 Then Return

        ' The row is read through DataRowView, so nothing opens unless the grid is bound to table
        ' data that has the document key column.
        Dim fila = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
        If fila Is Nothing OrElse Not fila.Row.Table.Columns.Contains("documento_id") Then Return

        Dim documentoId = Convert.ToInt64(fila("documento_id"))
        ' Using disposes the document window once its modal dialog closes.
        Using encabezado As New DocumentoVentaConsultaForm(documentoId)
            encabezado.ShowDialog(Me)
        End Using
    End Sub

    Private Sub Imprimir()
        If grid.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.", "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The subtitle uses the article box text as it stands when printing.
        ImprimirGrid(grid, "Ultimos precios por cliente", "Articulo: " & txtArticulo.Text, Nothing, Nothing)
    End Sub

End Class
