''' <summary>
''' Receta de produccion: para el producto elegido, cuanto rinde y en que unidad, y los insumos con su cantidad;
''' al guardar queda como su version vigente y el producto pasa a ser de fabricacion (/api/produccion/receta).
''' Los centros de trabajo que ya tenia la receta se conservan.
''' </summary>
Public Class RecetaForm
    Inherits Form

    Private ReadOnly txtProducto As New TextBox
    Private ReadOnly btnCargar As New Button With {.Text = "Cargar"}
    Private ReadOnly lblProducto As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly txtRendimiento As New TextBox With {.Text = "1"}
    Private ReadOnly cboUnidad As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtInsumo As New TextBox
    Private ReadOnly txtCantidad As New TextBox With {.Text = "1"}
    Private ReadOnly btnAgregar As New Button With {.Text = "Agregar insumo"}
    Private ReadOnly btnQuitar As New Button With {.Text = "Quitar insumo"}
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly txtNotas As New TextBox
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar receta"}
    Private ReadOnly btnBorrar As New Button With {.Text = "Borrar receta"}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}
    ''' <summary>
    ''' Backing table of the grid. Its columns are fixed in the constructor; rows are replaced on
    ''' each product load and changed by AgregarInsumo and the remove button.
    ''' </summary>
    Private ReadOnly insumos As New DataTable()
    ''' <summary>
    ''' The product whose recipe is being edited. Adding, saving and deleting all require it.
    ''' </summary>
    Private productoId As Integer?
    ''' <summary>
    ''' Work centers of the loaded recipe, never shown on screen. They are kept so Guardar sends
    ''' them back unchanged, and reset to empty when another product is loaded.
    ''' </summary>
    Private centros As New List(Of CentroTrabajoRecetaDTO)

    Public Sub New()
        Text = "Recetas de produccion"
        Width = 900
        Height = 640
        StartPosition = FormStartPosition.CenterParent
        ' Column order matters: CargarProducto and AgregarInsumo add rows by position in this same
        ' order.
        For Each c In {("InsumoId", GetType(Integer)), ("UnidadId", GetType(Integer)), ("Codigo", GetType(String)),
                       ("Descripcion", GetType(String)), ("Cantidad", GetType(Decimal)), ("Unidad", GetType(String))}
            insumos.Columns.Add(c.Item1, c.Item2)
        Next
        UiHelpers.AgregarCampo(Me, "Producto (codigo)", 16, 20, txtProducto, 200)
        btnCargar.SetBounds(txtProducto.Right + 10, 14, 100, 30)
        lblProducto.SetBounds(btnCargar.Right + 12, 18, 420, 24)
        UiHelpers.AgregarCampo(Me, "Rinde", 16, 56, txtRendimiento, 100)
        UiHelpers.AgregarCampo(Me, "Unidad", txtRendimiento.Right + 16, 56, cboUnidad, 200)
        UiHelpers.AgregarCampo(Me, "Insumo (codigo)", 16, 92, txtInsumo, 200)
        UiHelpers.AgregarCampo(Me, "Cantidad", txtInsumo.Right + 12, 92, txtCantidad, 90)
        btnAgregar.SetBounds(txtCantidad.Right + 10, 86, 130, 30)
        btnQuitar.SetBounds(btnAgregar.Right + 10, 86, 130, 30)
        grid.SetBounds(16, 128, 850, 330)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        ' Binding happens here, and the DataBindingComplete handler below hides the id columns
        ' each time binding finishes.
        grid.DataSource = insumos
        Controls.AddRange({btnCargar, lblProducto, btnAgregar, btnQuitar, grid})
        UiHelpers.AgregarCampo(Me, "Notas", 16, 476, txtNotas, 560)
        btnGuardar.SetBounds(16, 510, 150, 36)
        btnBorrar.SetBounds(176, 510, 150, 36)
        lblEstado.SetBounds(340, 510, 530, 40)
        For Each c As Control In {txtNotas, btnGuardar, btnBorrar, lblEstado}
            c.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            Controls.Add(c)
        Next
        ' Contains guards against the id columns not being present when the event fires.
        AddHandler grid.DataBindingComplete, Sub()
                                                 For Each n In {"InsumoId", "UnidadId"}
                                                     If grid.Columns.Contains(n) Then grid.Columns(n).Visible = False
                                                 Next
                                             End Sub
        AddHandler btnCargar.Click, Sub() CargarProducto()
        ' Enter loads the product. SuppressKeyPress keeps the keystroke from going on to the text
        ' box.
        AddHandler txtProducto.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : CargarProducto()
        AddHandler btnAgregar.Click, Sub() AgregarInsumo()
        AddHandler txtInsumo.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : AgregarInsumo()
        ' Removes the row at the grid's current index straight from the backing table; it does
        ' nothing when there is no current row.
        AddHandler btnQuitar.Click, Sub() If grid.CurrentRow IsNot Nothing Then insumos.Rows.RemoveAt(grid.CurrentRow.Index)
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnBorrar.Click, Sub() Borrar()
        ' The unit catalog is loaded once. Each entry shows code plus description and carries the
        ' unit id as its value.
        Dim unidades As New DataTable()
        unidades.Columns.Add("id", GetType(Integer))
        unidades.Columns.Add("nombre", GetType(String))
        For Each r As DataRow In ClienteApi.ObtenerCatalogoGenerico("cat_unidades_medida", True).Rows
            unidades.Rows.Add(Convert.ToInt32(r("id")), Convert.ToString(r("codigo")) & " - " & Convert.ToString(r("descripcion")))
        Next
        cboUnidad.DisplayMember = "nombre"
        cboUnidad.ValueMember = "id"
        cboUnidad.DataSource = unidades
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>Busca el producto por codigo y carga su receta vigente, si tiene.</summary>
    Private Sub CargarProducto()
        Dim codigo = txtProducto.Text.Trim()
        ' An empty code skips the lookup, and Nothing there becomes a null Integer?.
        Dim id = If(codigo = "", Nothing, ClienteApi.BuscarArticuloExacto(codigo))
        If Not id.HasValue Then
            MessageBox.Show("No hay un articulo con ese codigo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtProducto.Focus() : Return
        End If
        Try
            ' Product info supplies the label and the base unit. When info is null, the typed code
            ' stands in for the code and the description is blank.
            Dim info = ClienteApi.ObtenerInfoParaRenglonCompra(id.Value)
            ' productoId changes before the recipe is read. The grid, work centers and notes are
            ' cleared so nothing from the previous product carries over.
            productoId = id.Value
            lblProducto.Text = If(info?.Codigo, codigo) & " - " & If(info?.Descripcion, "")
            insumos.Rows.Clear()
            centros = New List(Of CentroTrabajoRecetaDTO)
            txtNotas.Clear()
            Dim receta = ClienteApi.ObtenerRecetaPorArticulo(id.Value)
            ' With no recipe, the yield defaults to 1 and the unit to the product's base unit when
            ' known, leaving an empty list to fill.
            If receta.Rows.Count = 0 Then
                txtRendimiento.Text = "1"
                If info IsNot Nothing AndAlso info.UnidadBaseId > 0 Then cboUnidad.SelectedValue = info.UnidadBaseId
                lblEstado.Text = "El producto no tiene receta: captura sus insumos."
                Return
            End If
            ' Only the first returned row is used; its version is the one reported in the status
            ' label.
            Dim r = receta.Rows(0)
            Dim recetaId = Convert.ToInt32(r("id"))
            ' The 0.#### format drops trailing zeros, so 2.5000 shows as 2.5 and 3.0000 as 3.
            txtRendimiento.Text = Convert.ToDecimal(r("cantidad_rendimiento")).ToString("0.####")
            cboUnidad.SelectedValue = Convert.ToInt32(r("unidad_id"))
            txtNotas.Text = Convert.ToString(r("notas"))
            For Each l As DataRow In ClienteApi.ObtenerLineasReceta(recetaId).Rows
                ' Rows are added by position, matching the column order set in the constructor.
                insumos.Rows.Add(l("insumo_articulo_id"), l("unidad_id"), l("codigo_insumo"), l("descripcion_insumo"), l("cantidad"), l("unidad_codigo"))
            Next
            ' Work centers are read into memory only, so they can be sent back on save.
            For Each c As DataRow In ClienteApi.ObtenerCentrosTrabajoReceta(recetaId).Rows
                centros.Add(New CentroTrabajoRecetaDTO With {.CentroTrabajoId = Convert.ToInt32(c("centro_trabajo_id")),
                    .TiempoHoras = Convert.ToDecimal(c("tiempo_horas")), .Notas = Convert.ToString(c("notas"))})
            Next
            lblEstado.Text = "Receta version " & Convert.ToString(r("version")) & " con " & insumos.Rows.Count & " insumo(s)."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AgregarInsumo()
        ' An insumo can be added only after a product is loaded, because the self-reference check
        ' below compares against productoId.
        If Not productoId.HasValue Then
            MessageBox.Show("Carga primero el producto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim cantidad As Decimal
        ' The quantity is checked before the code lookup, so a bad quantity costs no API call.
        If Not Decimal.TryParse(txtCantidad.Text.Trim(), cantidad) OrElse cantidad <= 0D Then
            MessageBox.Show("Captura una cantidad mayor que cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCantidad.Focus() : Return
        End If
        Dim codigo = txtInsumo.Text.Trim()
        Dim id = If(codigo = "", Nothing, ClienteApi.BuscarArticuloExacto(codigo))
        If Not id.HasValue Then
            MessageBox.Show("No hay un articulo con ese codigo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtInsumo.Focus() : Return
        End If
        ' A product cannot be an ingredient of its own recipe.
        If id.Value = productoId.Value Then
            MessageBox.Show("Un producto no puede ser insumo de su propia receta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim info = ClienteApi.ObtenerInfoParaRenglonCompra(id.Value)
        ' An insumo already listed is summed onto its existing row. For example, 2 listed plus 3
        ' added leaves one row of 5, with its original unit.
        Dim existente = insumos.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) CInt(r("InsumoId")) = id.Value)
        If existente IsNot Nothing Then
            existente("Cantidad") = CDec(existente("Cantidad")) + cantidad
        Else
            ' A new row takes the insumo's base unit, or 0 when no info was returned.
            insumos.Rows.Add(id.Value, If(info Is Nothing, 0, info.UnidadBaseId), If(info?.Codigo, codigo), If(info?.Descripcion, ""), cantidad,
                             If(info?.UnidadBaseCodigo, ""))
        End If
        ' Prepares the next entry: code cleared, quantity back to 1, focus on the code field.
        txtInsumo.Clear() : txtCantidad.Text = "1" : txtInsumo.Focus()
    End Sub

    Private Sub Guardar()
        ' Commits a grid edit in progress, so changed Cantidad values are read below.
        grid.EndEdit()
        If Not productoId.HasValue Then
            MessageBox.Show("Carga primero el producto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Dim rendimiento As Decimal
        ' The yield must parse and be positive; "0" or "abc" stop here.
        If Not Decimal.TryParse(txtRendimiento.Text.Trim(), rendimiento) OrElse rendimiento <= 0D Then
            MessageBox.Show("Lo que rinde la receta debe ser mayor que cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtRendimiento.Focus() : Return
        End If
        If insumos.Rows.Count = 0 Then
            MessageBox.Show("La receta no tiene insumos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtInsumo.Focus() : Return
        End If
        ' Each row becomes one line with the unit id stored in that row.
        Dim lineas = insumos.Rows.Cast(Of DataRow)().Select(Function(r) New LineaRecetaDTO With {
            .InsumoArticuloId = CInt(r("InsumoId")), .Cantidad = CDec(r("Cantidad")), .UnidadId = CInt(r("UnidadId"))}).ToList()
        Try
            ' The product is marked as manufactured before the recipe is saved, inside the same
            ' Try. If marking throws, GuardarReceta is not called.
            ClienteApi.MarcarArticuloFabricado(productoId.Value)
            ' The kept work centers go along with the lines, so they survive the save. The
            ' returned id is shown in the status label.
            Dim id = ClienteApi.GuardarReceta(productoId.Value, rendimiento, CInt(cboUnidad.SelectedValue), lineas, centros, txtNotas.Text.Trim())
            lblEstado.Text = "Receta guardada (id " & id & ", " & lineas.Count & " insumo(s))."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Borrar()
        If Not productoId.HasValue Then
            MessageBox.Show("Carga primero el producto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' The default button is No (Button2), so pressing Enter does not delete.
        If MessageBox.Show("¿Borrar la receta de " & lblProducto.Text & "?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ClienteApi.BorrarReceta(productoId.Value)
            ' Only the insumo list is cleared. productoId, yield, unit, notes and work centers
            ' stay loaded.
            insumos.Rows.Clear()
            lblEstado.Text = "La receta se borro (o se dio de baja, si ya se habia usado)."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
