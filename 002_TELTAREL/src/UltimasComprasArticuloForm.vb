''' <summary>
''' Shows the recent purchases of one article in a read-only grid, with a bold totals line and a way
''' to open each purchase document. The article id comes from the constructor or from the F9 search
''' button through FijarArticulo. Consultar then fetches up to numTope rows from ClienteApi and
''' hands the same DataTable to the grid, to AjustarColumnas and to PintarTotales. articuloId is the
''' shared state, and 0 means nothing is chosen yet. A double-click or Enter on a row reads its
''' hidden documento_id to open the document modally.
''' </summary>
Public Class UltimasComprasArticuloForm
    Inherits Form

    Private ReadOnly txtArticulo As New TextBox() With {.ReadOnly = True, .BackColor = SystemColors.Window}
    ''' <summary>
    ''' Range 10 to 5000 and default 200. Consultar reads this value on each call as the row cap for
    ''' the query and for ConteoGrid.
    ''' </summary>
    Private ReadOnly numTope As New NumericUpDown() With {.Minimum = 10, .Maximum = 5000, .Value = 200, .Increment = 50}
    Private ReadOnly grid As New DataGridView() With {.Name = "gridUltimasCompras"}
    Private ReadOnly lblTotales As New Label() With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
    ''' <summary>
    ''' A value of 0 or less means no article is chosen, and Consultar refuses to query until it is
    ''' set.
    ''' </summary>
    Private articuloId As Integer = 0

    Public Sub New()
        ' Passes id 0, so the form opens empty and runs no query until an article is picked.
        Me.New(0, "")
    End Sub

    Public Sub New(articuloId As Integer, Optional descripcion As String = "")
        Me.articuloId = articuloId
        Text = "Ultimas compras del articulo"
        Width = 1500
        Height = 820
        MinimumSize = New Size(760, 460)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        TemaVisual.AplicarTema(Me)
        ConteoGrid.FijarSustantivo(grid, "compras")
        ' This cap is the initial 200. Consultar sets it again after each query, so a changed
        ' numTope value takes effect.
        ConteoGrid.FijarTope(grid, CInt(numTope.Value))
        CambiosEnVivo.SoloF5(Me, AddressOf Consultar)
        If articuloId > 0 Then
            ' With a blank descripcion the box shows the bare id, such as "42". Consultar then
            ' sees text equal to the id and replaces it with code and description.
            txtArticulo.Text = If(String.IsNullOrWhiteSpace(descripcion), articuloId.ToString(), descripcion)
            Consultar()
        End If
    End Sub

    Private Sub Construir()
        Dim filtros As New GroupBox() With {.Text = "Filtros"}
        filtros.SetBounds(16, 12, ClientSize.Width - 32, 72)
        filtros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(filtros)
        UiHelpers.AgregarCampo(filtros, "Articulo", 16, 28, txtArticulo, 300, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' A fresh search form is built each time. The chosen id arrives in FijarArticulo, which
        ' queries at once.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtArticulo, "Buscar articulo (F9)",
            Function() New BuscarArticuloForm("", Nothing, False, False, False, False), AddressOf FijarArticulo, Nothing)
        UiHelpers.AgregarCampo(filtros, "Ultimas", 440, 28, numTope, 80, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        Dim btnConsultar As New Button() With {.Text = "Consultar", .Width = 110, .Height = 28}
        ' Positioned from numTope.Right, so AgregarCampo must have placed numTope before this line
        ' runs.
        btnConsultar.Location = New Point(numTope.Right + 16, 24)
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnConsultar.Click, Sub() Consultar()
        filtros.Controls.Add(btnConsultar)

        ' The grid ends 64 px above the bottom, leaving room for the totals label at Height-52 and
        ' the hint at Height-28. The anchors handle later resizes.
        grid.SetBounds(16, 92, ClientSize.Width - 32, ClientSize.Height - 92 - 64)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             ' Row index -1 is the header, so double-clicks there
                                             ' do nothing.
                                             If e.RowIndex >= 0 Then AbrirDocumento()
                                         End Sub
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then
                                         ' Marks the key as handled so the grid does not move down
                                         ' a row, and the document opened is the one that was
                                         ' selected.
                                         e.SuppressKeyPress = True
                                         AbrirDocumento()
                                     End If
                                 End Sub
        Controls.Add(grid)

        ' Renglon de totales del articulo comprado, en cada unidad.
        lblTotales.SetBounds(16, ClientSize.Height - 52, ClientSize.Width - 32, 20)
        lblTotales.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblTotales.Font = New Font(TemaVisual.FuenteBase, FontStyle.Bold)
        Controls.Add(lblTotales)

        Dim hint As New Label() With {
            .Text = "Doble clic (o Enter) en un renglon para abrir el documento de compra.",
            .ForeColor = Color.DimGray, .AutoSize = False}
        hint.SetBounds(16, ClientSize.Height - 28, 600, 20)
        hint.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(hint)
    End Sub

    Private Sub FijarArticulo(id As Integer)
        ' txtArticulo is not changed here, and Consultar rewrites it only when it is blank or
        ' holds the bare id.
        articuloId = id
        Consultar()
    End Sub

    Private Sub Consultar()
        If articuloId <= 0 Then
            MessageBox.Show("Elige primero un articulo (F9 o la lupa).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Cursor = Cursors.WaitCursor
            ' Si recien se eligio el articulo, mostrarlo en el control.
            If txtArticulo.Text = articuloId.ToString() OrElse String.IsNullOrWhiteSpace(txtArticulo.Text) Then
                Dim det = ClienteApi.ObtenerArticuloDetalle(articuloId)
                If det.Rows.Count > 0 Then
                    txtArticulo.Text = $"{det.Rows(0)("codigo")} - {det.Rows(0)("descripcion")}"
                End If
            End If
            Dim dt = ClienteApi.ObtenerUltimasComprasArticulo(articuloId, CInt(numTope.Value))
            ' Assigning DataSource makes the grid generate its columns, which AjustarColumnas then
            ' renames and hides. If the fetch throws, the old data stays in the grid.
            grid.DataSource = dt
            AjustarColumnas(dt)
            PintarTotales(dt)
            ConteoGrid.FijarTope(grid, CInt(numTope.Value))
            ConteoGrid.Refrescar(grid)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub AjustarColumnas(dt As DataTable)
        If grid.Columns.Contains("documento_id") Then
            ' Hidden but kept in the table, because AbrirDocumento reads it from the bound row.
            grid.Columns("documento_id").Visible = False
        End If
        Renombrar("fecha", "Fecha", 100)
        Renombrar("proveedor", "Proveedor", 300)
        Renombrar("folio", "Folio", 110)
        Renombrar("tipo", "Documento", 170)
        Renombrar("sucursal", "Sucursal", 150)
        Renombrar("cantidad", "Cantidad", 100)
        Renombrar("unidad", "Unidad", 70)
        Renombrar("precio_neto", "Precio neto", 110)
        Renombrar("importe_neto", "Importe neto", 120)
        Renombrar("cantidad_base", "Cant. base", 110)
        Renombrar("unidad_base", "Un. base", 70)
        Renombrar("precio_neto_unidad_base", "Precio neto / un. base", 140)
        Renombrar("cantidad_secundaria", "Cant. secundaria", 120)
        Renombrar("unidad_secundaria", "Un. sec.", 70)
        ' La cantidad secundaria (bultos/cajas) solo se muestra si el
        ' articulo la usa.
        Dim usaSecundaria = dt.Columns.Contains("unidad_secundaria") AndAlso
            dt.AsEnumerable().Any(Function(r) Not String.IsNullOrEmpty(If(TryCast(r("unidad_secundaria"), String), "")))
        ' usaSecundaria is true only if some row has non-empty unit text. A DBNull unit fails
        ' TryCast and counts as empty.
        For Each n In {"cantidad_secundaria", "unidad_secundaria"}
            If grid.Columns.Contains(n) Then grid.Columns(n).Visible = usaSecundaria
        Next
        For Each n In {"cantidad", "cantidad_base", "cantidad_secundaria"}
            ' Shows thousands separators and up to four decimals, so 1234.5 displays as "1,234.5".
            If grid.Columns.Contains(n) Then grid.Columns(n).DefaultCellStyle.Format = "#,##0.####"
        Next
    End Sub

    Private Sub Renombrar(columna As String, encabezado As String, ancho As Integer)
        ' A column the result lacks is skipped, so the query may omit any of them.
        If grid.Columns.Contains(columna) Then
            grid.Columns(columna).HeaderText = encabezado
            grid.Columns(columna).Width = ancho
        End If
    End Sub

    ' Totales del articulo comprado (agrupando por unidad base, p. ej. 1,200 Kg),
    ' mas las cantidades secundarias si las hubo (p. ej. 5 cajas).
    Private Sub PintarTotales(dt As DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            lblTotales.Text = "Sin compras registradas de este articulo."
            Return
        End If
        Dim partes As New List(Of String)
        ' Rows with a DBNull base unit group under "". For example, Kg rows of 700 and 500 with
        ' amounts 14000 and 11000 give 1,200 Kg, 1.2 t and an average of 25000/1200 per Kg.
        For Each g In dt.AsEnumerable().GroupBy(Function(r) If(TryCast(r("unidad_base"), String), ""))
            Dim totalBase = g.Sum(Function(r) If(IsDBNull(r("cantidad_base")), 0D, Convert.ToDecimal(r("cantidad_base"))))
            Dim importe = g.Sum(Function(r) If(IsDBNull(r("importe_neto")), 0D, Convert.ToDecimal(r("importe_neto"))))
            ' Trim drops the trailing space when the unit key is empty.
            Dim txt = $"{FormatoPos.CantidadPrecisa(totalBase)} {g.Key}".Trim()
            If g.Key.Equals("Kg", StringComparison.OrdinalIgnoreCase) Then txt &= $" ({FormatoPos.CantidadPrecisa(Math.Round(totalBase / 1000D, 3))} t)"
            ' The average is skipped when the total is zero, which avoids dividing by zero.
            If totalBase <> 0 Then txt &= $" · promedio {FormatoPos.Moneda(importe / totalBase)} / {g.Key}"
            partes.Add(txt)
        Next
        ' Cantidades secundarias (p. ej. cajas), si las hubo.
        For Each g In dt.AsEnumerable().Where(Function(r) Not String.IsNullOrEmpty(If(TryCast(r("unidad_secundaria"), String), ""))).
                GroupBy(Function(r) CStr(r("unidad_secundaria")))
            ' Only rows with non-empty secondary unit text are grouped. A DBNull quantity adds 0.
            Dim totalSec = g.Sum(Function(r) If(IsDBNull(r("cantidad_secundaria")), 0D, Convert.ToDecimal(r("cantidad_secundaria"))))
            partes.Add($"{FormatoPos.CantidadPrecisa(totalSec)} {g.Key}")
        Next
        lblTotales.Text = "Total comprado: " & String.Join("   |   ", partes)
    End Sub

    Private Sub AbrirDocumento()
        ' With an empty grid CurrentRow is Nothing, so the conditional access and TryCast both
        ' give Nothing and the method returns.
        Dim rowView = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
        If rowView Is Nothing OrElse Not rowView.Row.Table.Columns.Contains("documento_id") Then Return
        ' The document form is shown modally and disposed by Using once it closes.
        Using frm As New DocumentoVentaConsultaForm(Convert.ToInt64(rowView("documento_id")))
            frm.ShowDialog(Me)
        End Using
    End Sub

End Class
