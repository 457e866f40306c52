''' <summary>
''' Catalogo general: los articulos con sus costos y existencias, filtrados por texto, familia, almacen, estado,
''' solo con existencia o solo de bascula (GET /api/articulos/catalogo-general). Doble clic abre el articulo.
''' </summary>
Public Class CatalogoGeneralForm
    Inherits Form

    Private ReadOnly txtBuscar As New TextBox
    Private ReadOnly cboLinea As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboAlmacen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboEstado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkExistencia As New CheckBox With {.Text = "Solo con existencia", .AutoSize = True}
    Private ReadOnly chkBascula As New CheckBox With {.Text = "Solo de bascula", .AutoSize = True}
    Private ReadOnly btnBuscar As New Button With {.Text = "Buscar"}
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    Private ReadOnly lblTotal As New Label With {.AutoSize = False}

    Public Sub New()
        Text = "Catalogo general de articulos"
        Width = 1200
        Height = 680
        StartPosition = FormStartPosition.CenterParent
        ' Fields are laid out left to right, each placed from the previous control's Right edge,
        ' so widening one shifts the rest.
        UiHelpers.AgregarCampo(Me, "Buscar", 16, 20, txtBuscar, 220)
        UiHelpers.AgregarCampo(Me, "Familia", txtBuscar.Right + 16, 20, cboLinea, 200)
        UiHelpers.AgregarCampo(Me, "Almacen", cboLinea.Right + 16, 20, cboAlmacen, 200)
        UiHelpers.AgregarCampo(Me, "Estado", 16, 56, cboEstado, 140)
        chkExistencia.Location = New Point(cboEstado.Right + 20, 54)
        chkBascula.Location = New Point(cboEstado.Right + 190, 54)
        btnBuscar.SetBounds(cboEstado.Right + 340, 50, 100, 30)
        grid.SetBounds(16, 92, 1150, 500)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        lblTotal.SetBounds(16, 600, 800, 24)
        lblTotal.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        Controls.AddRange({chkExistencia, chkBascula, btnBuscar, grid, lblTotal})
        ' The family and warehouse lists are read once, in the constructor; warehouses are reduced
        ' to those the session allows, matched on their "id" column.
        Dim lineas = ClienteApi.ObtenerCatalogoGenerico("cat_lineas_articulo", True)
        Dim almacenes = Sesion.FiltrarAlmacenesPermitidos(ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True), "id")
        Llenar(cboLinea, lineas, "descripcion", "(todas)")
        Llenar(cboAlmacen, almacenes, "nombre", "(todos)")
        cboEstado.Items.AddRange({"ACTIVOS", "INACTIVOS", "TODOS"})
        cboEstado.SelectedIndex = 0
        AddHandler btnBuscar.Click, Sub() Buscar()
        AddHandler txtBuscar.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Buscar()
        AddHandler grid.CellDoubleClick, Sub(s, e) AbrirArticulo(e.RowIndex)
        AddHandler Shown, Sub() Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Builds a fresh id/nombre table with a leading id 0 row for "all", then one row per source
    ''' row, taking the text from the given column. The source table must have an "id" column
    ''' convertible to Integer.
    ''' </summary>
    Private Shared Sub Llenar(cbo As ComboBox, tabla As DataTable, columna As String, todos As String)
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        dt.Rows.Add(0, todos)
        For Each r As DataRow In tabla.Rows
            dt.Rows.Add(Convert.ToInt32(r("id")), Convert.ToString(r(columna)))
        Next
        cbo.DisplayMember = "nombre"
        cbo.ValueMember = "id"
        cbo.DataSource = dt
    End Sub

    Private Shared Function Filtro(cbo As ComboBox) As Integer?
        Dim v = modMaquilaUi.ValorCombo(cbo)
        Return If(v.GetValueOrDefault() > 0, v, Nothing)
    End Function

    Private Sub Buscar()
        Try
            ' The two checkboxes are passed as plain flags, and the unused filters are passed as
            ' Nothing.
            Dim dt = ClienteApi.ObtenerCatalogoGeneralArticulos(txtBuscar.Text.Trim(), Filtro(cboLinea), chkBascula.Checked, Nothing, Nothing,
                                                               Filtro(cboAlmacen), Nothing, chkExistencia.Checked,
                                                               estado:=If(cboEstado.Text = "TODOS", Nothing, cboEstado.Text))
            grid.DataSource = dt
            ' The id column is hidden but kept, because AbrirArticulo reads it to open the
            ' article.
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
            lblTotal.Text = dt.Rows.Count & " articulo(s)."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AbrirArticulo(fila As Integer)
        ' A header double click gives row -1; opening also requires the "posArticulos" permission,
        ' otherwise the double click does nothing.
        If fila < 0 OrElse Not grid.Columns.Contains("id") OrElse Not Sesion.TienePermiso("posArticulos") Then Return
        Using f As New ArticulosForm(Convert.ToInt32(grid.Rows(fila).Cells("id").Value))
            f.ShowDialog(Me)
        End Using
        ' Searches again after the article dialog closes, so any changes made there appear in the
        ' list.
        Buscar()
    End Sub
End Class
