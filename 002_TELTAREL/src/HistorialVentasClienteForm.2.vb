''' <summary>
''' Lets the user pick a customer, a date range and a row cap, then loads that customer's sales
''' documents into an upper grid and the line items of the current document into a lower grid.
''' Picking a customer through the search button stores its id and runs the query at once, and the
''' Consultar button runs it again with the current filters. Each change of the current document row
''' reloads the lower grid and its summary label. Double-clicking a row opens the whole document in
''' a modal form. Footer buttons print either grid, and each one refuses when its grid is empty.
''' </summary>
Public Class HistorialVentasClienteForm
    Inherits Form

    Private ReadOnly txtCliente As New TextBox() With {.ReadOnly = True, .BackColor = SystemColors.Window}
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' Caps how many documents the query returns, from 10 to 5000 with a default of 200. The same
    ''' value goes to both ObtenerDocumentosDeCliente and ConteoGrid.FijarTope.
    ''' </summary>
    Private ReadOnly numTope As New NumericUpDown() With {.Minimum = 10, .Maximum = 5000, .Value = 200, .Increment = 50}

    Private ReadOnly gridDocumentos As New DataGridView()
    Private ReadOnly gridPartidas As New DataGridView()
    Private ReadOnly lblDetalle As New Label() With {.AutoSize = False, .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)}

    ''' <summary>
    ''' A value of 0 means no customer has been chosen, and Consultar refuses to run while the id is
    ''' 0 or less. Only FijarCliente sets it.
    ''' </summary>
    Private clienteId As Integer = 0

    Public Sub New()
        Text = "Historial de ventas por cliente"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1150, 640)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        TemaVisual.AplicarTema(Me)
        ' Sets the cap with the initial value of 200. Consultar sets it again on every run, in
        ' case numTope has changed since.
        ConteoGrid.FijarTope(gridDocumentos, CInt(numTope.Value))
        ConteoGrid.FijarSustantivo(gridDocumentos, "documentos")
    End Sub

    Private Sub Construir()
        Dim filtros As New GroupBox() With {.Text = "Filtros"}
        filtros.SetBounds(16, 12, ClientSize.Width - 32, 72)
        filtros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(filtros)

        UiHelpers.AgregarCampo(filtros, "Cliente", 16, 28, txtCliente, 330, 24, 70, Nothing)
        ' Each click builds a new BuscarClienteForm seeded with the current textbox text, and the
        ' id the user picks is passed to FijarCliente.
        AgregarBotonBusqueda(Me, txtCliente, "Buscar cliente (F9)",
            Function()
                Return New BuscarClienteForm(txtCliente.Text, 0, False)
            End Function, AddressOf FijarCliente, Nothing)
        UiHelpers.AgregarCampo(filtros, "Desde", 450, 28, dtpDesde, 120, 24, 70, Nothing)
        ' The range defaults to the last six months, ending today.
        dtpDesde.Value = Date.Today.AddMonths(-6)
        UiHelpers.AgregarCampo(filtros, "Hasta", 660, 28, dtpHasta, 120, 24, 70, Nothing)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(filtros, "Ultimos", 870, 28, numTope, 80, 24, 70, Nothing)
        Dim btnConsultar As New Button() With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' The position is taken from filtros.Width, so it must come after the group's SetBounds.
        ' The right anchor then keeps the button at that edge.
        btnConsultar.Location = New Point(filtros.Width - 140, 24)
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnConsultar.Click, AddressOf Consultar
        filtros.Controls.Add(btnConsultar)

        ' The height left over after the filter band (84 px from the top) and the footer strip (56
        ' px). The documents group gets 52% of it. For example, a client height of 840 gives
        ' altoDisp 700 and altoDoc 364, which leaves 700 - 364 - 10 = 326 for the detail group.
        Dim altoDisp As Integer = ClientSize.Height - 84 - 56
        Dim altoDoc As Integer = CInt(altoDisp * 0.52)

        Dim grupoDoc As New GroupBox() With {.Text = "Documentos del cliente"}
        grupoDoc.SetBounds(16, 92, ClientSize.Width - 32, altoDoc)
        grupoDoc.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grupoDoc)
        ' The grid is inset 10 px on each side and 22 px at the top to clear the group caption.
        gridDocumentos.SetBounds(10, 22, grupoDoc.Width - 20, grupoDoc.Height - 32)
        gridDocumentos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PrepararGrid(gridDocumentos)
        ' Any change of the current row reloads the line items through CargarPartidas.
        AddHandler gridDocumentos.SelectionChanged, AddressOf CargarPartidas
        AddHandler gridDocumentos.CellDoubleClick, AddressOf AbrirDocumento
        grupoDoc.Controls.Add(gridDocumentos)

        Dim grupoDet As New GroupBox() With {.Text = "Productos de la venta seleccionada"}
        grupoDet.SetBounds(16, grupoDoc.Bottom + 10, ClientSize.Width - 32, altoDisp - altoDoc - 10)
        ' Only this group is anchored to the bottom, so the documents group keeps a fixed height
        ' and extra height from resizing goes to the line-item grid.
        grupoDet.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grupoDet)
        lblDetalle.SetBounds(10, 20, grupoDet.Width - 20, 18)
        lblDetalle.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblDetalle.ForeColor = Color.DimGray
        grupoDet.Controls.Add(lblDetalle)
        gridPartidas.SetBounds(10, 42, grupoDet.Width - 20, grupoDet.Height - 52)
        gridPartidas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PrepararGrid(gridPartidas)
        grupoDet.Controls.Add(gridPartidas)

        Dim yPie As Integer = ClientSize.Height - 44
        Controls.Add(BotonPie("Imprimir la lista", 16, yPie, 150, AddressOf ImprimirLista))
        Controls.Add(BotonPie("Imprimir este documento", 174, yPie, 190, AddressOf ImprimirDocumento))
        Dim aviso As New Label() With {.Text = "Doble clic en un documento para abrirlo completo.", .ForeColor = Color.DimGray, .AutoSize = False}
        aviso.SetBounds(380, yPie + 6, 400, 20)
        aviso.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(aviso)
    End Sub

    ''' <summary>
    ''' Click supplies sender and event arguments, so the lambda adapts it to a parameterless
    ''' Action.
    ''' </summary>
    Private Function BotonPie(texto As String, x As Integer, y As Integer, ancho As Integer, manejador As Action) As Button
        Dim b As New Button() With {.Text = texto, .Width = ancho, .Height = 30, .Location = New Point(x, y), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler b.Click, Sub()
                                manejador()
                            End Sub
        Return b
    End Function

    ''' <summary>
    ''' Read-only, single full-row selection, so CurrentRow always names one document. Auto-sizing
    ''' is off so the widths set by Renombrar stay in place.
    ''' </summary>
    Private Sub PrepararGrid(g As DataGridView)
        g.ReadOnly = True
        g.AllowUserToAddRows = False
        g.AllowUserToDeleteRows = False
        g.MultiSelect = False
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
    End Sub

    ''' <summary>
    ''' The textbox shows the numeric id, not a name, and that text is reused in the printed list
    ''' header.
    ''' </summary>
    Private Sub FijarCliente(id As Integer)
        clienteId = id
        txtCliente.Text = id.ToString()
        Consultar()
    End Sub

    ''' <summary>
    ''' The dates are cut to .Date before the query. On an exception a warning is shown, and the
    ''' Finally block restores the cursor either way.
    ''' </summary>
    Private Sub Consultar()
        If clienteId <= 0 Then
            MessageBox.Show("Elige primero un cliente (F9 o la lupa).", "Historial de ventas", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Cursor = Cursors.WaitCursor
            Dim t = ClienteApi.ObtenerDocumentosDeCliente(clienteId, dtpDesde.Value.Date, dtpHasta.Value.Date, CInt(numTope.Value))
            gridDocumentos.DataSource = t
            AjustarColumnasDocumentos()
            ConteoGrid.FijarTope(gridDocumentos, CInt(numTope.Value))
            ConteoGrid.Refrescar(gridDocumentos)
            ' Called explicitly so the lower grid matches the new current row, or is cleared when
            ' the result has no rows.
            CargarPartidas()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Historial de ventas", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub AjustarColumnasDocumentos()
        ' The id column is hidden but kept in the data, because DocumentoSeleccionado reads it
        ' from the bound row.
        If gridDocumentos.Columns.Contains("documento_id") Then gridDocumentos.Columns("documento_id").Visible = False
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

    ''' <summary>
    ''' Skips columns that are not in the result, so a result set without some column does not
    ''' throw.
    ''' </summary>
    Private Sub Renombrar(g As DataGridView, columna As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(columna) Then
            g.Columns(columna).HeaderText = encabezado
            g.Columns(columna).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no current row, the row is not bound to a DataRowView, or the table
    ''' has no documento_id column. Callers treat any value of 0 or less as "nothing selected".
    ''' </summary>
    Private Function DocumentoSeleccionado() As Long
        If gridDocumentos.CurrentRow Is Nothing Then Return 0
        Dim vista As DataRowView = TryCast(gridDocumentos.CurrentRow.DataBoundItem, DataRowView)
        If vista Is Nothing OrElse Not vista.Row.Table.Columns.Contains("documento_id") Then Return 0
        Return Convert.ToInt64(vista("documento_id"))
    End Function

    Private Sub CargarPartidas()
        Dim id = DocumentoSeleccionado()
        ' With no document selected, both the grid and the summary label are cleared.
        If id <= 0 Then
            gridPartidas.DataSource = Nothing
            lblDetalle.Text = ""
            Return
        End If
        Try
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
            lblDetalle.Text = TextoDelDocumento()
        Catch ex As Exception
            ' The error is shown in the summary label rather than in a message box.
            lblDetalle.Text = "No se pudieron leer las partidas: " & ex.Message
        End Try
    End Sub

    Private Function TextoDelDocumento() As String
        ' The null-conditional operator covers the case of no current row. The tipo, folio, fecha
        ' and total fields are read directly, without a Contains check.
        Dim fila As DataRowView = TryCast(gridDocumentos.CurrentRow?.DataBoundItem, DataRowView)
        If fila Is Nothing Then Return ""
        Return Convert.ToString(fila("tipo")) & "   Folio " & Convert.ToString(fila("folio")) &
               "   del " & Convert.ToDateTime(fila("fecha")).ToString(FormatoPos.FormatoFecha) &
               "   Total " & FormatoPos.Moneda(Convert.ToDecimal(fila("total")))
    End Function

    Private Sub AbrirDocumento(remitente As Object, e As DataGridViewCellEventArgs)
        ' A negative RowIndex means the column header was double-clicked, so the click is ignored.
        If e.RowIndex < 0 Then Return
        Dim id = DocumentoSeleccionado()
        If id <= 0 Then Return
        ' The form is shown modally, owned by this form, and Using disposes it once it closes.
        Using abrir As New DocumentoVentaConsultaForm(id)
            abrir.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ImprimirLista()
        If gridDocumentos.Rows.Count = 0 Then
            MessageBox.Show("No hay documentos que imprimir: consulta primero.", "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The subtitle combines the customer id text with both picker dates, formatted with
        ' FormatoPos.FormatoFecha.
        ImprimirGrid(gridDocumentos, "Historial de ventas del cliente", "Cliente: " & txtCliente.Text & "   Del " & dtpDesde.Value.ToString(FormatoPos.FormatoFecha) & " al " & dtpHasta.Value.ToString(FormatoPos.FormatoFecha), Nothing, Nothing)
    End Sub

    Private Sub ImprimirDocumento()
        ' The line-item grid is empty both when no document is selected and when the selected
        ' document has no line items.
        If gridPartidas.Rows.Count = 0 Then
            MessageBox.Show("Parate primero en un documento para imprimir sus productos.", "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Reuses TextoDelDocumento so the printed subtitle matches the summary label above the
        ' grid.
        ImprimirGrid(gridPartidas, "Productos de la venta", TextoDelDocumento(), Nothing, Nothing)
    End Sub

End Class
