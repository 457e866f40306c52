''' <summary>
''' Movimiento de inventario: entradas y salidas de un almacen por tipo de documento (POST /api/inventario/movimiento).
''' esMerma: solo salida por merma; inversa (aunque venga con esMerma): solo entrada por movimiento inverso de merma (sobrantes);
''' desdeCaja: abierta desde la caja, con letra grande para la pantalla tactil.
''' </summary>
Public Class MovimientoInventarioForm
    Inherits Form

    Private ReadOnly cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboAlmacen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtArticulo As New TextBox
    Private ReadOnly txtCantidadCaptura As New TextBox With {.Text = "1"}
    Private ReadOnly btnAgregar As New Button With {.Text = "Agregar"}
    Private ReadOnly gridRenglones As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    Private ReadOnly txtObservaciones As New TextBox
    Private ReadOnly btnQuitar As New Button With {.Text = "Quitar renglon"}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar"}
    Private ReadOnly lblResultado As New Label With {.AutoSize = False}
    ''' <summary>
    ''' Capture lines, bound to gridRenglones. Quantities are summed per article, and cost is the
    ''' last cost at the time the article was first added.
    ''' </summary>
    Private ReadOnly renglones As New DataTable()
    ''' <summary>
    ''' Copy of the permitted warehouses, kept so Guardar can look up each one's branch.
    ''' </summary>
    Private ReadOnly almacenes As New DataTable()

    ''' <summary>Los tipos de documento de inventario que se capturan aqui (codigo, nombre).</summary>
    Private Shared ReadOnly TiposGenerales As (String, String)() = {
        ("IE0201", "Entrada por ajuste"), ("IS0201", "Salida por ajuste"), ("IE0701", "Otras entradas de almacen"),
        ("IS0901", "Salida por merma"), ("IE0902", "Entrada inversa de merma (sobrantes)"), ("IS1101", "Salida por robo"),
        ("IS1201", "Salida por muestra"), ("IS1301", "Salida por destruccion")}

    Public Sub New(esMerma As Boolean, desdeCaja As Boolean, inversa As Boolean)
        Text = If(inversa, "Ajuste sobrantes (merma inversa)", If(esMerma, "Merma", "Movimiento de inventario"))
        Width = 820
        Height = 560
        StartPosition = FormStartPosition.CenterParent
        ' Larger font when opened from the till's touch screen.
        If desdeCaja Then Font = New Font("Segoe UI", 12)
        ' La caja abre la inversa con las dos banderas: la inversa manda.
        Dim tipos = TiposGenerales.Where(Function(t) If(inversa, t.Item1 = "IE0902", Not esMerma OrElse t.Item1 = "IS0901")).ToList()
        ' Filter example: with inversa, only IE0902 remains; with only esMerma, only IS0901; with
        ' neither, all eight types.
        Dim dtTipos As New DataTable()
        dtTipos.Columns.Add("codigo", GetType(String))
        dtTipos.Columns.Add("nombre", GetType(String))
        For Each t In tipos
            dtTipos.Rows.Add(t.Item1, t.Item2)
        Next
        cboTipo.DisplayMember = "nombre"
        cboTipo.ValueMember = "codigo"
        cboTipo.DataSource = dtTipos
        ' With a single type (merma or inversa), the type cannot be changed.
        cboTipo.Enabled = tipos.Count > 1
        renglones.Columns.Add("articulo_id", GetType(Integer))
        renglones.Columns.Add("codigo", GetType(String))
        renglones.Columns.Add("descripcion", GetType(String))
        renglones.Columns.Add("cantidad", GetType(Decimal))
        renglones.Columns.Add("costo", GetType(Decimal))
        ' Construir needs the line columns already defined, because it binds the table to the
        ' grid.
        Construir()
        CargarAlmacenes()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Tipo", 16, 20, cboTipo, 320)
        UiHelpers.AgregarCampo(Me, "Almacen", 16, 56, cboAlmacen, 320)
        UiHelpers.AgregarCampo(Me, "Articulo (codigo)", 16, 92, txtArticulo, 220)
        UiHelpers.AgregarCampo(Me, "Cantidad", txtArticulo.Right + 12, 92, txtCantidadCaptura, 80)
        btnAgregar.SetBounds(txtCantidadCaptura.Right + 10, 86, 100, 30)
        Controls.Add(btnAgregar)
        gridRenglones.SetBounds(16, 128, 770, 270)
        gridRenglones.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        gridRenglones.DataSource = renglones
        Controls.Add(gridRenglones)
        ' The hidden article id is set after each binding, because binding can rebuild the
        ' columns.
        AddHandler gridRenglones.DataBindingComplete, Sub() If gridRenglones.Columns.Contains("articulo_id") Then gridRenglones.Columns("articulo_id").Visible = False
        UiHelpers.AgregarCampo(Me, "Observaciones", 16, 414, txtObservaciones, 500)
        txtObservaciones.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        btnQuitar.SetBounds(16, 450, 140, 34)
        btnGuardar.SetBounds(170, 450, 140, 34)
        lblResultado.SetBounds(330, 450, 460, 40)
        For Each c As Control In {btnQuitar, btnGuardar, lblResultado}
            c.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            Controls.Add(c)
        Next
        AddHandler btnAgregar.Click, Sub() AgregarPorTexto()
        ' Enter in the code box adds the line; the key press is suppressed so the box does not
        ' handle Enter itself.
        AddHandler txtArticulo.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : AgregarPorTexto()
        AddHandler btnQuitar.Click, Sub() If gridRenglones.CurrentRow IsNot Nothing Then renglones.Rows.RemoveAt(gridRenglones.CurrentRow.Index)
        AddHandler btnGuardar.Click, Sub() Guardar()
    End Sub

    Private Sub CargarAlmacenes()
        ' Only warehouses the session may use are listed, keyed on the "id" column.
        Dim tabla = Sesion.FiltrarAlmacenesPermitidos(ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True), "id")
        almacenes.Merge(tabla)
        cboAlmacen.DisplayMember = "nombre"
        cboAlmacen.ValueMember = "id"
        cboAlmacen.DataSource = tabla
    End Sub

    ''' <summary>Agrega el articulo cuyo codigo esta en txtArticulo con la cantidad capturada.</summary>
    Private Sub AgregarPorTexto()
        Dim cantidad As Decimal
        ' Quantity is checked first, so an invalid amount never triggers an article lookup.
        If Not Decimal.TryParse(txtCantidadCaptura.Text.Trim(), cantidad) OrElse cantidad <= 0D Then
            MessageBox.Show("Captura una cantidad mayor que cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCantidadCaptura.Focus() : Return
        End If
        Dim codigo = txtArticulo.Text.Trim()
        ' An empty code skips the lookup and counts as not found.
        Dim id = If(codigo = "", Nothing, ClienteApi.BuscarArticuloExacto(codigo))
        If Not id.HasValue Then
            MessageBox.Show("No hay un articulo con ese codigo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtArticulo.Focus() : Return
        End If
        Dim info = ClienteApi.ObtenerInfoParaRenglonCompra(id.Value)
        Dim existente = renglones.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) CInt(r("articulo_id")) = id.Value)
        ' The same article added again sums into its row. Example: 2 then 3 gives one row of 5,
        ' keeping the first description and cost.
        If existente IsNot Nothing Then
            existente("cantidad") = CDec(existente("cantidad")) + cantidad
        Else
            ' Without article info, the typed code, an empty description and cost 0 are used.
            renglones.Rows.Add(id.Value, If(info?.Codigo, codigo), If(info?.Descripcion, ""), cantidad, If(info Is Nothing, 0D, info.CostoUltimo))
        End If
        ' Ready for the next scan: quantity back to 1 and focus on the code.
        txtArticulo.Clear() : txtCantidadCaptura.Text = "1" : txtArticulo.Focus()
    End Sub

    ''' <summary>Registra el movimiento con los renglones capturados.</summary>
    Private Sub Guardar()
        If cboAlmacen.SelectedValue Is Nothing Then
            MessageBox.Show("Elige el almacen.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        If renglones.Rows.Count = 0 Then
            MessageBox.Show("Agrega al menos un articulo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtArticulo.Focus() : Return
        End If
        Dim almacenId = CInt(cboAlmacen.SelectedValue)
        ' The branch is taken from the chosen warehouse. If the row is missing or its sucursal_id
        ' is null, 0 is sent.
        Dim fila = almacenes.Select("id=" & almacenId).FirstOrDefault()
        Dim sucursalId = If(fila Is Nothing OrElse IsDBNull(fila("sucursal_id")), 0, CInt(fila("sucursal_id")))
        Dim lineas = renglones.Rows.Cast(Of DataRow)().Select(Function(r) New LineaMovimientoInventarioDTO With {
            .ArticuloId = CInt(r("articulo_id")), .Cantidad = CDec(r("cantidad")), .CostoUnitario = CDec(r("costo"))}).ToList()
        Try
            ' The type goes as its code (the ValueMember) together with the lines and the trimmed
            ' observations.
            Dim id = ClienteApi.RegistrarMovimientoInventario(CStr(cboTipo.SelectedValue), sucursalId, almacenId, lineas, txtObservaciones.Text.Trim())
            lblResultado.Text = cboTipo.Text & " registrada, documento " & id & " (" & lineas.Count & " renglon(es))."
            ' Only the lines and observations are cleared; type and warehouse stay for the next
            ' movement.
            renglones.Rows.Clear()
            txtObservaciones.Clear()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
