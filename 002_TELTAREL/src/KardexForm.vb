''' <summary>
''' Shows the inventory movement history of one article between two dates, optionally limited to one
''' warehouse. The constructor builds the controls and loads the warehouse list. If an article was
''' passed in, it runs the query at once. Choosing an article in the search popup, by button or F9,
''' stores its id in articuloId and queries again. Consultar fetches a DataTable through ClienteApi,
''' binds it to the grid and then relabels and resizes the known columns. The print button sends
''' that grid along with a subtitle built from the current filters.
''' </summary>
Public Class KardexForm
    Inherits Form

    Private ReadOnly txtArticulo As New TextBox()
    Private ReadOnly btnBuscar As Button = modBusquedaRapida.CrearBotonBusqueda("Buscar articulo (F9)")
    ''' <summary>
    ''' Stays Nothing until the constructor or the popup sets it, and Consultar refuses to run while
    ''' it is Nothing; typing in txtArticulo by hand never changes it.
    ''' </summary>
    Private articuloId As Integer?
    Private ReadOnly cboAlmacen As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView()

    Public Sub New(Optional ByVal articuloId As Integer? = Nothing, Optional ByVal codigo As String = Nothing, Optional ByVal descripcion As String = Nothing)
        ' Kardex: muchas columnas (capturado, costos, saldos), mas ancha que las ventanas normales
        Text = "Kardex de inventario"
        Width = 1470
        Height = 600
        Construir()
        CargarAlmacenes()
        If articuloId IsNot Nothing Then
            Me.articuloId = articuloId
            ' Display only; a Nothing code or description concatenates as empty text, leaving just
            ' " - ".
            txtArticulo.Text = codigo & " - " & descripcion
            Consultar(Nothing, EventArgs.Empty)
        End If
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Articulo", .Left = 20, .Top = 20, .Width = 60})
        txtArticulo.SetBounds(90, 17, 280, 24)
        Controls.Add(txtArticulo)
        btnBuscar.SetBounds(txtArticulo.Right + 4, txtArticulo.Top, 26, txtArticulo.Height)
        AddHandler btnBuscar.Click, AddressOf AbrirBuscador
        Controls.Add(btnBuscar)
        AddHandler txtArticulo.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                            If e.KeyCode = Keys.F9 Then
                                                ' Keeps the F9 keystroke from also reaching the text
                                                ' box once the popup takes over.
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
        ' The default range covers the last month up to today.
        dtpDesde.Value = Date.Today.AddMonths(-1)
        Controls.Add(dtpDesde)
        Controls.Add(New Label() With {.Text = "Hasta", .Left = 230, .Top = 54, .Width = 50})
        dtpHasta.SetBounds(290, 51, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Left = 430, .Top = 50, .Width = 110}
        AddHandler btnConsultar.Click, AddressOf Consultar
        Controls.Add(btnConsultar)
        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Left = 550, .Top = 50, .Width = 110}
        ' The subtitle is built when the button is clicked, so it reflects the filters at print
        ' time, not at form construction.
        AddHandler btnImprimir.Click, Sub(s, ev) ImprimirGrid(grid, "Kardex de inventario", SubtituloActual(), Nothing, Nothing)
        Controls.Add(btnImprimir)

        grid.SetBounds(20, 90, 1420, 460)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Autosizing is off so the fixed widths set by ConfigurarColumna are not overridden.
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Sub CargarAlmacenes()
        Dim tabla As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim fuente As New DataTable()
        fuente.Columns.Add("id", GetType(Integer))
        fuente.Columns.Add("etiqueta", GetType(String))
        For Each fila As DataRow In tabla.Rows
            ' The label joins name and code, e.g. nombre "Centro" and codigo "C1" give "Centro
            ' (C1)".
            fuente.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString() & " (" & fila("codigo").ToString() & ")")
        Next
        fuente = Sesion.FiltrarAlmacenesPermitidos(fuente, "id")
        Dim fila0 As DataRow = fuente.NewRow()
        ' A DBNull id is what Consultar reads as "no warehouse filter".
        fila0("id") = DBNull.Value
        fila0("etiqueta") = "(todos)"
        fuente.Rows.InsertAt(fila0, 0)
        cboAlmacen.DataSource = fuente
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
    End Sub

    Private Sub AbrirBuscador(sender As Object, e As EventArgs)
        ' The current text box content is passed to the popup, so a partial code or description
        ' already typed can serve as the starting search.
        Using popup As New BuscarArticuloForm(txtArticulo.Text.Trim(), Nothing, False, False, False, False)
            If popup.ShowDialog(Me) = DialogResult.OK Then
                articuloId = popup.SelectedArticuloId
                txtArticulo.Text = popup.SelectedCodigo & " - " & popup.SelectedDescripcion
                Consultar(Nothing, EventArgs.Empty)
            End If
        End Using
    End Sub

    Private Sub Consultar(sender As Object, e As EventArgs)
        If articuloId Is Nothing Then
            MessageBox.Show("Selecciona un articulo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim almacenFiltro As Integer?
        If cboAlmacen.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboAlmacen.SelectedValue) Then
            almacenFiltro = CInt(cboAlmacen.SelectedValue)
        Else
            almacenFiltro = Nothing
        End If
        Dim datos As DataTable = ClienteApi.ObtenerKardex(articuloId.Value, almacenFiltro, dtpDesde.Value, dtpHasta.Value)
        ' Rebinding regenerates the columns, which is why headers and widths are reapplied after
        ' every query.
        grid.DataSource = datos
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
        Dim almacen As String = "(todos)"
        Dim fila As DataRowView = TryCast(cboAlmacen.SelectedItem, DataRowView)
        If fila IsNot Nothing AndAlso Not IsDBNull(fila("etiqueta")) Then
            almacen = fila("etiqueta").ToString()
        End If
        Return "Articulo: " & txtArticulo.Text & "   Almacen: " & almacen & "   Del " & dtpDesde.Value.ToString(FormatoPos.FormatoFecha) & " al " & dtpHasta.Value.ToString(FormatoPos.FormatoFecha)
    End Function

    Private Sub ConfigurarColumna(ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        ' Columns the API did not return are skipped, so a missing column does not raise an error.
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

End Class
