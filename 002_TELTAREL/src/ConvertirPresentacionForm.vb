' Converts packaged stock (bultos) of a source article into bulk stock of a chosen consumer
' article inside one warehouse. Choosing a warehouse, or settling the consumer by Enter lookup or
' the search dialog, calls CargarFuentes, which needs both and fills the grid with the sources
' ClienteApi offers. Changing the grid row or the quantity recomputes the kilo estimate from the
' row's factor. Convertir checks every input again, asks ClienteApi to convert and write the log,
' then reloads the sources. The consumer id and the loaded source list are the state these steps
' share.
Partial Public Class ConvertirPresentacionForm

    ''' <summary>
    ''' Set only after ClienteApi returns details for the article, so a code typed into the box
    ''' counts only once it has been resolved.
    ''' </summary>
    Private consumidorArticuloId As Integer?
    Private fuentes As List(Of FuenteConversionInfo)

    Public Sub New()
        Me.Text = "Convertir presentacion (bulto a granel)"
        Me.Width = 780
        Me.Height = 560
        Construir()
        CargarAlmacenes()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Almacen", 20, 24, cboAlmacen, 300, 24, 90, Nothing)
        ' CargarFuentes takes no arguments; VB's relaxed delegate binding lets it handle this
        ' event directly. It returns early until a consumer has been chosen.
        AddHandler cboAlmacen.SelectedIndexChanged, AddressOf CargarFuentes
        UiHelpers.AgregarCampo(Me, "Consumidor", 20, 62, txtConsumidor, 380, 24, 90, Nothing)
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtConsumidor, "Buscar articulo consumidor (F9)",
            Function() New BuscarArticuloForm(txtConsumidor.Text.Trim(), Nothing, False, False, False),
            AddressOf AplicarConsumidor, Nothing)
        ' Enter resolves the typed text here; the search button above opens the same dialog
        ' through its factory.
        AddHandler txtConsumidor.KeyDown, AddressOf ConsumidorKeyDown
        lblConsumidor.SetBounds(113, 86, 600, 18)
        Me.Controls.Add(lblConsumidor)

        Me.Controls.Add(New Label() With {.Text = "Presentaciones (bultos) con existencia para surtir:", .Left = 20, .Top = 108, .Width = 420})
        grid.SetBounds(20, 130, 720, 212)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoGenerateColumns = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AgregarColumna("FuenteCodigo", "Codigo", 90)
        AgregarColumna("FuenteDescripcion", "Descripcion", 260)
        ' Formats are .NET numeric strings: N4 shows the factor with four decimals and N2 shows
        ' the stock with two, both right-aligned.
        AgregarColumna("FactorAplicable", "Factor aplicable", 110, "N4")
        AgregarColumna("ExistenciaBultos", "Existencia (bultos)", 120, "N2")
        Me.Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf ActualizarKilosEstimados

        lblAviso.SetBounds(20, 348, 700, 20)
        Me.Controls.Add(lblAviso)
        UiHelpers.AgregarCampo(Me, "Bultos a convertir", 20, 384, txtBultos, 120, 24, 130, Nothing)
        AddHandler txtBultos.TextChanged, AddressOf ActualizarKilosEstimados
        lblKilosEstimados.SetBounds(160, 416, 500, 20)
        Me.Controls.Add(lblKilosEstimados)
        btnConvertir.SetBounds(160, 448, 140, 34)
        AddHandler btnConvertir.Click, AddressOf Convertir
        Me.Controls.Add(btnConvertir)
    End Sub

    Private Sub AgregarColumna(propiedad As String, encabezado As String, ancho As Integer, Optional formato As String = Nothing)
        Dim col As New DataGridViewTextBoxColumn() With {
            .DataPropertyName = propiedad,
            .HeaderText = encabezado,
            .Width = ancho,
            .Name = propiedad
        }
        ' Columns without a format keep the default alignment; only numeric columns get a format
        ' and right alignment.
        If formato IsNot Nothing Then
            col.DefaultCellStyle.Format = formato
            col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        grid.Columns.Add(col)
    End Sub

    Private Sub CargarAlmacenes()
        Dim dt = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim almacenes As New DataTable()
        almacenes.Columns.Add("id", GetType(Integer))
        almacenes.Columns.Add("etiqueta", GetType(String))
        For Each r As DataRow In dt.Rows
            almacenes.Rows.Add(Convert.ToInt32(r("id")), r("nombre").ToString() & " (" & r("codigo").ToString() & ")")
        Next
        ' The filtered table replaces the full catalog, so only the warehouses it keeps reach the
        ' combo.
        almacenes = Sesion.FiltrarAlmacenesPermitidos(almacenes, "id")
        ' Setting DataSource before ValueMember can raise SelectedIndexChanged while SelectedValue
        ' is still a DataRowView; AlmacenSeleccionado treats that as no warehouse.
        cboAlmacen.DataSource = almacenes
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
        ' Choosing index 0 raises SelectedIndexChanged, which runs CargarFuentes. An empty list
        ' leaves no selection.
        cboAlmacen.SelectedIndex = If(almacenes.Rows.Count > 0, 0, -1)
    End Sub

    Private Sub ConsumidorKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        ' Stops the Enter keystroke from reaching the text box after it has been handled here.
        e.SuppressKeyPress = True
        Dim texto = txtConsumidor.Text.Trim()
        If texto.Length = 0 Then Return
        ' An exact match sets the consumer without a dialog. If the lookup fails or throws, the
        ' error is dropped and the search dialog opens with the same text.
        Try
            Dim exacto = ClienteApi.BuscarArticuloExacto(texto)
            If exacto.HasValue Then
                AplicarConsumidor(exacto.Value)
                Return
            End If
        Catch
        End Try
        Using dlg As New BuscarArticuloForm(texto, Nothing, False, False, False)
            If dlg.ShowDialog(Me) = DialogResult.OK Then AplicarConsumidor(dlg.SelectedArticuloId)
        End Using
    End Sub

    Private Sub AplicarConsumidor(articuloId As Integer)
        Try
            Dim dt = ClienteApi.ObtenerArticuloDetalle(articuloId)
            ' When no details are found, the previous consumer, text and label are left as they
            ' were.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
            consumidorArticuloId = articuloId
            ' Replaces whatever the user typed with the article's code.
            txtConsumidor.Text = Convert.ToString(dt.Rows(0)("codigo"))
            lblConsumidor.Text = Convert.ToString(dt.Rows(0)("codigo")) & " - " & Convert.ToString(dt.Rows(0)("descripcion"))
            CargarFuentes()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function AlmacenSeleccionado() As Integer?
        ' Returns Nothing for no selection or while the combo is still bound without ValueMember,
        ' so callers can test HasValue.
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then Return Nothing
        Return CInt(cboAlmacen.SelectedValue)
    End Function

    Private Sub CargarFuentes()
        ' Clears the old results and disables the button first, so nothing from an earlier
        ' warehouse or consumer can be converted if loading stops early or fails.
        fuentes = Nothing
        grid.DataSource = Nothing
        lblAviso.Text = ""
        lblKilosEstimados.Text = ""
        btnConvertir.Enabled = False
        Dim almacenId = AlmacenSeleccionado()
        If Not consumidorArticuloId.HasValue OrElse Not almacenId.HasValue Then Return
        Try
            fuentes = ClienteApi.ObtenerFuentesConversion(consumidorArticuloId.Value, almacenId.Value)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        If fuentes Is Nothing OrElse fuentes.Count = 0 Then
            lblAviso.Text = "No hay presentaciones con existencia para surtir."
            Return
        End If
        grid.DataSource = fuentes
        grid.ClearSelection()
        ' Selects the first source; ActualizarKilosEstimados then reads that row's factor.
        grid.Rows(0).Selected = True
        btnConvertir.Enabled = True
        ActualizarKilosEstimados()
    End Sub

    Private Function FuenteSeleccionada() As FuenteConversionInfo
        ' Reads the grid's current row, not its selection, and needs the row bound to a
        ' FuenteConversionInfo.
        If grid.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(grid.CurrentRow.DataBoundItem, FuenteConversionInfo)
    End Function

    Private Sub ActualizarKilosEstimados()
        Dim fuente = FuenteSeleccionada()
        Dim bultos As Decimal
        ' Blank text, text that does not parse, zero or a negative value all clear the estimate
        ' instead of showing an error.
        If fuente Is Nothing OrElse Not Decimal.TryParse(txtBultos.Text, bultos) OrElse bultos <= 0 Then
            lblKilosEstimados.Text = ""
            Return
        End If
        ' Example: 3 bultos with factor 25.5 give 76.5, shown as "Kilos estimados: 76.50 (factor
        ' 25.5000)".
        Dim kilos = bultos * fuente.FactorAplicable
        lblKilosEstimados.Text = "Kilos estimados: " & kilos.ToString("N2") & " (factor " & fuente.FactorAplicable.ToString("N4") & ")"
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure: warehouse, consumer, source row,
    ''' a positive quantity, then stock.
    ''' </summary>
    Private Sub Convertir(sender As Object, e As EventArgs)
        Dim almacenId = AlmacenSeleccionado()
        If Not almacenId.HasValue Then
            MessageBox.Show("Selecciona un almacen.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not consumidorArticuloId.HasValue Then
            MessageBox.Show("Selecciona el articulo consumidor.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim fuente = FuenteSeleccionada()
        If fuente Is Nothing Then
            MessageBox.Show("Selecciona la presentacion (bulto) a convertir.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim bultos As Decimal
        If Not Decimal.TryParse(txtBultos.Text, bultos) OrElse bultos <= 0 Then
            MessageBox.Show("Captura la cantidad de bultos a convertir (mayor a cero).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Compares against the stock held in the loaded list, which can be older than the server's
        ' figure.
        If bultos > fuente.ExistenciaBultos Then
            MessageBox.Show("No hay tantos bultos en existencia. Disponible: " & fuente.ExistenciaBultos.ToString("N2"), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The kilo figure shown to the user is the value returned by the server, not the local
            ' estimate.
            Dim kilos = ClienteApi.ConvertirPresentacion(fuente.FuenteArticuloId, almacenId.Value, bultos, Sesion.UsuarioActualID, "Conversion manual")
            ' Log errors are swallowed, so a conversion that succeeded is still reported and the
            ' screen still refreshes.
            Try
                ClienteApi.RegistrarBitacora("CONVERSION_MANUAL", "cat_articulos", fuente.FuenteArticuloId.ToString(), "Bultos=" & bultos.ToString() & " -> Kilos=" & kilos.ToString("N2") & " almacen=" & almacenId.Value.ToString())
            Catch
            End Try
            MessageBox.Show("Conversion realizada. Entraron " & kilos.ToString("N2") & " al inventario.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtBultos.Clear()
            ' Reloading brings in the new stock figures and clears the estimate.
            CargarFuentes()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
