''' <summary>
''' KardexForm lets the user pick an article and show its inventory movements in a grid, filtered by
''' warehouse and date range. Construir builds the controls, and CargarAlmacenes then fills the
''' warehouse list. The article reaches articuloId either from the constructor or from the search
''' dialog, and each of these triggers Consultar. Consultar turns the current filters into a
''' ClienteApi.ObtenerKardex call, binds the result to the grid, and relabels and resizes its
''' columns. The print button builds a subtitle from the filters as they stand when it is clicked.
''' </summary>
Public Class KardexForm

    ''' <summary>
    ''' Stays Nothing until the constructor receives an article or the search dialog returns OK, and
    ''' Consultar refuses to query while it is empty.
    ''' </summary>
    Private articuloId As Integer?

    Public Sub New(Optional articuloId As Integer? = Nothing, Optional codigo As String = Nothing, Optional descripcion As String = Nothing)
        Text = "Kardex de inventario"
        Width = 1470
        Height = 600
        ' Order matters here: the controls must exist before CargarAlmacenes binds the combo, and
        ' both must run before the initial Consultar reads the combo's selected value.
        Construir()
        CargarAlmacenes()

        If articuloId.HasValue Then
            Me.articuloId = articuloId.Value
            txtArticulo.Text = $"{codigo} - {descripcion}"
            ' Passing Nothing as the sender reuses the click handler for the automatic first
            ' query.
            Consultar(Nothing, EventArgs.Empty)
        End If

        ' The theme is applied last so it reaches every control Construir added.
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Articulo", .Left = 20, .Top = 20, .Width = 60})
        txtArticulo.SetBounds(90, 17, 280, 24)
        Controls.Add(txtArticulo)
        btnBuscar.SetBounds(txtArticulo.Right + 4, txtArticulo.Top, 26, txtArticulo.Height)
        AddHandler btnBuscar.Click, AddressOf AbrirBuscador
        Controls.Add(btnBuscar)
        ' F9 in the article box opens the same search as the button, and SuppressKeyPress stops
        ' the key from reaching the text box.
        AddHandler txtArticulo.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                            If e.KeyCode = Keys.F9 Then
                                                e.SuppressKeyPress = True
                                                AbrirBuscador(sender, e)
                                            End If
                                        End Sub

        Controls.Add(New Label() With {.Text = "Almacen", .Left = 490, .Top = 20, .Width = 60})
        cboAlmacen.SetBounds(555, 17, 220, 24)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboAlmacen)

        Controls.Add(New Label() With {.Text = "Desde", .Left = 20, .Top = 54, .Width = 50})
        dtpDesde.SetBounds(90, 51, 120, 24)
        ' The default range runs from one month before today up to today.
        dtpDesde.Value = Date.Today.AddMonths(-1)
        Controls.Add(dtpDesde)

        Controls.Add(New Label() With {.Text = "Hasta", .Left = 230, .Top = 54, .Width = 50})
        dtpHasta.SetBounds(290, 51, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim botonConsultar As New Button() With {.Text = "Consultar", .Left = 430, .Top = 50, .Width = 110}
        AddHandler botonConsultar.Click, AddressOf Consultar
        Controls.Add(botonConsultar)

        Dim botonImprimir As New Button() With {.Text = "Imprimir...", .Left = 550, .Top = 50, .Width = 110}
        ' The subtitle is computed at click time, so it reflects the current filters even if they
        ' changed after the last query.
        AddHandler botonImprimir.Click, Sub() ImprimirGrid(grid, "Kardex de inventario", SubtituloActual(), Nothing, Nothing)
        Controls.Add(botonImprimir)

        grid.SetBounds(20, 90, 1420, 460)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Sub CargarAlmacenes()
        Dim catalogo = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        For Each f As DataRow In catalogo.Rows
            ' Each label joins name and code, for example nombre "Central" and codigo "A1" give
            ' "Central (A1)".
            dt.Rows.Add(Convert.ToInt32(f("id")), f("nombre").ToString() & " (" & f("codigo").ToString() & ")")
        Next
        dt = Sesion.FiltrarAlmacenesPermitidos(dt, "id")

        Dim fila = dt.NewRow()
        fila("id") = DBNull.Value
        fila("etiqueta") = "(todos)"
        ' The placeholder sits at index 0, which makes it the default selection, and its DBNull id
        ' tells Consultar not to filter by warehouse.
        dt.Rows.InsertAt(fila, 0)

        cboAlmacen.DataSource = dt
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
    End Sub

    Private Sub AbrirBuscador(sender As Object, e As EventArgs)
        ' The search is seeded with the box's current text, which after an earlier pick is the
        ' whole "code - description" string.
        Using buscador As New BuscarArticuloForm(txtArticulo.Text.Trim(), Nothing, False, False, False)
            If buscador.ShowDialog(Me) = DialogResult.OK Then
                articuloId = buscador.SelectedArticuloId
                txtArticulo.Text = $"{buscador.SelectedCodigo} - {buscador.SelectedDescripcion}"
                Consultar(Nothing, EventArgs.Empty)
            End If
        End Using
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)
        If Not articuloId.HasValue Then
            MessageBox.Show("Selecciona un articulo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim almacenId As Integer? = If(cboAlmacen.SelectedValue Is Nothing OrElse IsDBNull(cboAlmacen.SelectedValue),
            CType(Nothing, Integer?), CInt(cboAlmacen.SelectedValue))
        Dim dt = ClienteApi.ObtenerKardex(articuloId.Value, almacenId, dtpDesde.Value, dtpHasta.Value)
        grid.DataSource = dt
        ' Columns are configured after binding because they are generated from the returned table.
        ConfigurarColumna("id", "ID", 55)
        ConfigurarColumna("fecha", "Fecha", 130)
        ConfigurarColumna("tipo_movimiento", "Tipo", 150)
        ConfigurarColumna("naturaleza", "Naturaleza", 85)
        ConfigurarColumna("almacen", "Almacen", 130)
        ConfigurarColumna("almacen_contraparte", "Contraparte", 130)
        ConfigurarColumna("cantidad", "Cantidad (base)", 100)
        ConfigurarColumna("unidad_capturada", "Capturado como", 110)
        ConfigurarColumna("costo_unitario", "Costo neto", 100)
        ConfigurarColumna("existencia_anterior", "Exist. antes", 100)
        ConfigurarColumna("existencia_posterior", "Exist. actual", 100)
        ConfigurarColumna("concepto", "Concepto", 200)
        ConfigurarColumna("usuario", "Usuario", 120)
    End Sub

    Private Function SubtituloActual() As String
        Dim almacen = "(todos)"
        Dim vista = TryCast(cboAlmacen.SelectedItem, DataRowView)
        If vista IsNot Nothing AndAlso Not IsDBNull(vista("etiqueta")) Then almacen = vista("etiqueta").ToString()
        Return $"Articulo: {txtArticulo.Text}   Almacen: {almacen}   Del {dtpDesde.Value.ToString(FormatoPos.FormatoFecha)} al {dtpHasta.Value.ToString(FormatoPos.FormatoFecha)}"
    End Function

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        ' Skips any name the returned table lacks, so a missing column does not throw.
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
