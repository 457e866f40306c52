''' <summary>
''' Envio de material a un maquilador (sale de un almacen propio y queda en su almacen de maquila) o, con
''' esDevolucion, devolucion del material que el maquilador regresa a un almacen propio
''' (POST /api/maquila/envio y /api/maquila/devolucion).
''' </summary>
Public Class MovimientoMaterialMaquilaForm
    Inherits Form

    ''' <summary>
    ''' Chosen once in the constructor, this flag sets the window title, the warehouse label, the
    ''' save button text and which ClienteApi call Guardar makes.
    ''' </summary>
    Private ReadOnly esDevolucion As Boolean
    Private ReadOnly cboMaquilador As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboAlmacen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtArticulo As New TextBox
    Private ReadOnly txtCantidad As New TextBox With {.Text = "1"}
    Private ReadOnly btnAgregar As New Button With {.Text = "Agregar"}
    Private ReadOnly btnQuitar As New Button With {.Text = "Quitar renglon"}
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly txtObservaciones As New TextBox
    Private ReadOnly btnGuardar As New Button
    Private ReadOnly lblResultado As New Label With {.AutoSize = False}
    ''' <summary>
    ''' This table backs the grid and holds one row per article, because Agregar merges repeated
    ''' codes into the existing row. Its columns are declared in the constructor in the same order
    ''' that Agregar passes values to Rows.Add.
    ''' </summary>
    Private ReadOnly renglones As New DataTable()

    Public Sub New(esDevolucion As Boolean)
        Me.esDevolucion = esDevolucion
        Text = If(esDevolucion, "Devolucion de material del maquilador", "Envio de material al maquilador")
        btnGuardar.Text = If(esDevolucion, "Registrar devolucion", "Registrar envio")
        Width = 880
        Height = 600
        StartPosition = FormStartPosition.CenterParent
        renglones.Columns.Add("ArticuloId", GetType(Integer))
        renglones.Columns.Add("Codigo", GetType(String))
        renglones.Columns.Add("Descripcion", GetType(String))
        renglones.Columns.Add("Cantidad", GetType(Decimal))
        UiHelpers.AgregarCampo(Me, "Maquilador", 16, 20, cboMaquilador, 300)
        ' The warehouse field is placed from cboMaquilador.Right, so the supplier field must be
        ' laid out first. The material and quantity fields and the two buttons below are chained
        ' the same way.
        UiHelpers.AgregarCampo(Me, If(esDevolucion, "Almacen que recibe", "Almacen que envia"), cboMaquilador.Right + 16, 20, cboAlmacen, 240)
        UiHelpers.AgregarCampo(Me, "Material (codigo)", 16, 56, txtArticulo, 200)
        UiHelpers.AgregarCampo(Me, "Cantidad", txtArticulo.Right + 12, 56, txtCantidad, 80)
        btnAgregar.SetBounds(txtCantidad.Right + 10, 50, 100, 30)
        btnQuitar.SetBounds(btnAgregar.Right + 10, 50, 130, 30)
        grid.SetBounds(16, 92, 830, 340)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        ' Binding generates the grid columns from the table. The DataBindingComplete handler then
        ' hides ArticuloId, so only code, description and quantity show.
        grid.DataSource = renglones
        Controls.AddRange({btnAgregar, btnQuitar, grid})
        UiHelpers.AgregarCampo(Me, "Observaciones", 16, 450, txtObservaciones, 560)
        btnGuardar.SetBounds(16, 486, 190, 36)
        lblResultado.SetBounds(220, 486, 630, 40)
        For Each c As Control In {txtObservaciones, btnGuardar, lblResultado}
            c.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            Controls.Add(c)
        Next
        AddHandler grid.DataBindingComplete, Sub() If grid.Columns.Contains("ArticuloId") Then grid.Columns("ArticuloId").Visible = False
        AddHandler btnAgregar.Click, Sub() Agregar()
        ' Suppressing the key press keeps the Enter from reaching the text box, so Enter in the
        ' code box acts like pressing Agregar.
        AddHandler txtArticulo.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Agregar()
        AddHandler btnQuitar.Click, Sub() If grid.CurrentRow IsNot Nothing Then renglones.Rows.RemoveAt(grid.CurrentRow.Index)
        AddHandler btnGuardar.Click, Sub() Guardar()
        EnlazarCombo(cboMaquilador, ClienteApi.ObtenerMaquiladoresParaCombo())
        EnlazarCombo(cboAlmacen, TablaAlmacenesPropios())
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Agregar()
        Dim cantidad As Decimal
        ' Both a value that does not parse and a zero or negative quantity are rejected before any
        ' server lookup. The focus then returns to the quantity box.
        If Not Decimal.TryParse(txtCantidad.Text.Trim(), cantidad) OrElse cantidad <= 0D Then
            MessageBox.Show("Captura una cantidad mayor que cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCantidad.Focus() : Return
        End If
        Dim codigo = txtArticulo.Text.Trim()
        ' An empty code skips the server lookup and falls straight into the "no article" warning.
        Dim id = If(codigo = "", Nothing, ClienteApi.BuscarArticuloExacto(codigo))
        If Not id.HasValue Then
            MessageBox.Show("No hay un articulo con ese codigo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtArticulo.Focus() : Return
        End If
        Dim info = ClienteApi.ObtenerInfoParaRenglonCompra(id.Value)
        ' Repeated articles are merged. Adding the same code with 2 and then with 3 leaves a
        ' single row with quantity 5.
        Dim existente = renglones.Rows.Cast(Of DataRow)().FirstOrDefault(Function(r) CInt(r("ArticuloId")) = id.Value)
        If existente IsNot Nothing Then
            existente("Cantidad") = CDec(existente("Cantidad")) + cantidad
        Else
            ' If the row info comes back Nothing, the row still gets the typed code and an empty
            ' description.
            renglones.Rows.Add(id.Value, If(info?.Codigo, codigo), If(info?.Descripcion, ""), cantidad)
        End If
        ' The form resets for the next capture: code cleared, quantity back to 1, and focus on the
        ' code box.
        txtArticulo.Clear() : txtCantidad.Text = "1" : txtArticulo.Focus()
    End Sub

    Private Sub Guardar()
        ' EndEdit commits a quantity still being typed in a grid cell, so the read below sees it.
        grid.EndEdit()
        Dim maquiladorId = ValorCombo(cboMaquilador), almacenId = ValorCombo(cboAlmacen)
        If Not maquiladorId.HasValue Then
            MessageBox.Show("Elige el maquilador.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        If Not almacenId.HasValue Then
            MessageBox.Show("Elige el almacen.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' Quantities can be edited in the grid after they are added. Rows left empty (DBNull),
        ' zero or negative are dropped here instead of being sent.
        Dim lineas = renglones.Rows.Cast(Of DataRow)().Where(Function(r) Not IsDBNull(r("Cantidad")) AndAlso CDec(r("Cantidad")) > 0D).
            Select(Function(r) New LineaMaterialMaquilaDTO With {.ArticuloId = CInt(r("ArticuloId")), .Cantidad = CDec(r("Cantidad"))}).ToList()
        If lineas.Count = 0 Then
            MessageBox.Show("Agrega al menos un material con cantidad mayor que cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtArticulo.Focus() : Return
        End If
        Try
            ' The same supplier, warehouse, lines, user and notes go to either the return or the
            ' shipment call, depending on esDevolucion.
            Dim id = If(esDevolucion,
                ClienteApi.RegistrarDevolucionMaquila(maquiladorId.Value, almacenId.Value, lineas, Sesion.UsuarioActualID, txtObservaciones.Text.Trim()),
                ClienteApi.RegistrarEnvioMaquila(maquiladorId.Value, almacenId.Value, lineas, Sesion.UsuarioActualID, txtObservaciones.Text.Trim()))
            lblResultado.Text = If(esDevolucion, "Devolucion", "Envio") & " registrado (folio " & id & ", " & lineas.Count & " renglon(es))."
            ' After success, only the lines and notes are cleared. The supplier and warehouse stay
            ' selected for the next movement. On an exception nothing is cleared, so the capture
            ' can be retried.
            renglones.Rows.Clear()
            txtObservaciones.Clear()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
