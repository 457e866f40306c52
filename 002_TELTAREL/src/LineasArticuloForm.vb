''' <summary>
''' Familias (lineas) de articulo: el catalogo con su IVA e IEPS (o "se decide por articulo"), los ambitos donde
''' aparece y su lugar en el punto de venta; alta, cambio y subir/bajar (/api/lineas-articulo).
''' lineaId: la familia que queda elegida al abrir (0 = ninguna).
''' </summary>
Public Class LineasArticuloForm
    Inherits Form

    ''' <summary>
    ''' The grid is read-only and allows only one whole-row selection. Elegir depends on this,
    ''' because it loads the form only when the current row is also selected.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtDescripcion As New TextBox
    Private ReadOnly cboIva As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboIeps As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkPorArticulo As New CheckBox With {.Text = "El impuesto se decide por articulo", .AutoSize = True}
    Private ReadOnly chkVenta As New CheckBox With {.Text = "Venta", .Checked = True, .AutoSize = True}
    Private ReadOnly chkTaller As New CheckBox With {.Text = "Taller", .AutoSize = True}
    Private ReadOnly chkProduccion As New CheckBox With {.Text = "Produccion", .AutoSize = True}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activa", .Checked = True, .AutoSize = True}
    Private ReadOnly btnNuevo As New Button With {.Text = "Nueva"}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar"}
    Private ReadOnly btnSubir As New Button With {.Text = "Subir"}
    Private ReadOnly btnBajar As New Button With {.Text = "Bajar"}
    ''' <summary>
    ''' Id of the family loaded in the form, where 0 means a new family. Guardar sends it as the Id
    ''' to save, and Mover refuses to run while it is 0.
    ''' </summary>
    Private idActual As Integer

    Public Sub New(lineaId As Integer)
        Text = "Familias de articulos"
        Width = 1000
        Height = 600
        StartPosition = FormStartPosition.CenterParent
        grid.SetBounds(16, 16, 560, 530)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom
        Controls.Add(grid)
        Dim x = 600
        UiHelpers.AgregarCampo(Me, "Codigo", x, 24, txtCodigo, 140)
        UiHelpers.AgregarCampo(Me, "Descripcion", x, 60, txtDescripcion, 250)
        UiHelpers.AgregarCampo(Me, "IVA", x, 96, cboIva, 220)
        UiHelpers.AgregarCampo(Me, "IEPS", x, 132, cboIeps, 220)
        chkPorArticulo.Location = New Point(x, 166)
        Controls.Add(New Label With {.Text = "Aparece en:", .Left = x, .Top = 200, .AutoSize = True})
        chkVenta.Location = New Point(x + 90, 198) : chkTaller.Location = New Point(x + 160, 198) : chkProduccion.Location = New Point(x + 230, 198)
        chkActivo.Location = New Point(x, 232)
        btnNuevo.SetBounds(x, 270, 80, 32) : btnGuardar.SetBounds(x + 90, 270, 100, 32)
        btnSubir.SetBounds(x, 320, 80, 32) : btnBajar.SetBounds(x + 90, 320, 80, 32)
        Controls.AddRange({chkPorArticulo, chkVenta, chkTaller, chkProduccion, chkActivo, btnNuevo, btnGuardar, btnSubir, btnBajar})
        ' This runs after every rebind done by Cargar and hides the key and flag columns. Elegir
        ' still reads their values from the hidden cells, so the names must match the columns the
        ' catalogue returns.
        AddHandler grid.DataBindingComplete, Sub() OcultarColumnas(grid, "id", "impuesto_id", "impuesto2_id", "impuestos_por_articulo", "empresa_id")
        AddHandler grid.SelectionChanged, Sub() Elegir()
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnSubir.Click, Sub() Mover(True)
        AddHandler btnBajar.Click, Sub() Mover(False)
        ' The tax catalogue is read once. Both combos must be filled before Cargar, because
        ' Limpiar and Elegir set their SelectedValue.
        Dim impuestos = ClienteApi.ObtenerCatalogoGenerico("cat_impuestos", True)
        LlenarImpuestos(cboIva, impuestos, "IVA")
        LlenarImpuestos(cboIeps, impuestos, "IEPS")
        Cargar(lineaId)
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Builds a table with a leading "(ninguno)" row of id 0, followed by every tax whose tipo
    ''' matches the requested type ignoring case, so "iva" also matches "IVA". DataSource is set
    ''' last, after the display and value members.
    ''' </summary>
    Private Shared Sub LlenarImpuestos(cbo As ComboBox, impuestos As DataTable, tipo As String)
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        dt.Rows.Add(0, "(ninguno)")
        For Each r As DataRow In impuestos.Rows
            If String.Equals(Convert.ToString(r("tipo")), tipo, StringComparison.OrdinalIgnoreCase) Then dt.Rows.Add(Convert.ToInt32(r("id")), Convert.ToString(r("nombre")))
        Next
        cbo.DisplayMember = "nombre"
        cbo.ValueMember = "id"
        cbo.DataSource = dt
    End Sub

    ''' <summary>Recarga el catalogo y deja elegida la familia dada (0 = ficha vacia).</summary>
    Private Sub Cargar(elegirId As Integer)
        ' The grid is rebound and the form emptied. If elegirId is 0 or matches no row, the form
        ' stays ready for a new family.
        grid.DataSource = ClienteApi.ObtenerLineasArticuloCatalogo()
        ' Binding selects the first row, which fires SelectionChanged and loads that row through
        ' Elegir. Clearing the selection and then calling Limpiar undoes this.
        grid.ClearSelection()
        Limpiar()
        For Each f As DataGridViewRow In grid.Rows
            If Convert.ToInt32(f.Cells("id").Value) = elegirId Then
                ' With whole-row selection, setting the current cell also selects its row, so the
                ' check at the start of Elegir passes. The codigo column must stay visible.
                grid.CurrentCell = f.Cells("codigo")
                Elegir()
            End If
        Next
    End Sub

    Private Sub Limpiar()
        idActual = 0
        txtCodigo.Clear() : txtDescripcion.Clear()
        ' Value 0 selects the "(ninguno)" row added by LlenarImpuestos.
        cboIva.SelectedValue = 0 : cboIeps.SelectedValue = 0
        chkPorArticulo.Checked = False : chkActivo.Checked = True
        chkVenta.Checked = True : chkTaller.Checked = False : chkProduccion.Checked = False
    End Sub

    Private Sub Elegir()
        ' After ClearSelection a current row can remain without being selected. This check keeps
        ' such a row from refilling the form.
        If grid.CurrentRow Is Nothing OrElse Not grid.CurrentRow.Selected Then Return
        Dim c = grid.CurrentRow.Cells
        idActual = Convert.ToInt32(c("id").Value)
        txtCodigo.Text = Convert.ToString(c("codigo").Value)
        txtDescripcion.Text = Convert.ToString(c("descripcion").Value)
        cboIva.SelectedValue = Convert.ToInt32(c("impuesto_id").Value)
        cboIeps.SelectedValue = Convert.ToInt32(c("impuesto2_id").Value)
        ' A null flag counts as unchecked.
        chkPorArticulo.Checked = Not IsDBNull(c("impuestos_por_articulo").Value) AndAlso Convert.ToBoolean(c("impuestos_por_articulo").Value)
        ' The grid shows activo as text, and only "Si" counts as active.
        chkActivo.Checked = Convert.ToString(c("activo").Value) = "Si"
        ' Ambitos arrive as comma-separated text. For example, "VENTA,TALLER" checks Venta and
        ' Taller and clears Produccion. Matching is exact, with no trimming and case-sensitive.
        Dim ambitos = Convert.ToString(c("ambitos").Value).Split(","c)
        chkVenta.Checked = ambitos.Contains("VENTA") : chkTaller.Checked = ambitos.Contains("TALLER") : chkProduccion.Checked = ambitos.Contains("PRODUCCION")
    End Sub

    Private Sub Guardar()
        If String.IsNullOrWhiteSpace(txtDescripcion.Text) Then
            MessageBox.Show("Escribe la descripcion de la familia.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtDescripcion.Focus() : Return
        End If
        ' The text is built in a fixed order from the checked boxes. For example, Venta plus
        ' Produccion gives "VENTA,PRODUCCION", and no boxes gives "", which is rejected below.
        Dim ambitos = String.Join(",", {(chkVenta, "VENTA"), (chkTaller, "TALLER"), (chkProduccion, "PRODUCCION")}.Where(Function(a) a.Item1.Checked).Select(Function(a) a.Item2))
        If ambitos = "" Then
            MessageBox.Show("Marca al menos donde aparece la familia.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' ValorCombo yields a nullable value. A missing value or 0 ("ninguno") is sent as Nothing.
        Dim iva = modMaquilaUi.ValorCombo(cboIva), ieps = modMaquilaUi.ValorCombo(cboIeps)
        Dim orden = 0
        ' An existing family keeps the orden of its current row, so editing it does not move it. A
        ' new family sends 0.
        If idActual > 0 AndAlso grid.CurrentRow IsNot Nothing Then orden = Convert.ToInt32(grid.CurrentRow.Cells("orden").Value)
        Try
            Dim id = ClienteApi.GuardarLineaArticulo(New GuardarLineaArticuloRequestDTO With {
                .Id = idActual, .Codigo = txtCodigo.Text.Trim(), .Descripcion = txtDescripcion.Text.Trim(), .Activo = chkActivo.Checked,
                .ImpuestoId = If(iva.GetValueOrDefault() > 0, iva, Nothing), .Impuesto2Id = If(ieps.GetValueOrDefault() > 0, ieps, Nothing),
                .ImpuestosPorArticulo = chkPorArticulo.Checked, .Ambitos = ambitos, .Orden = orden})
            ' Reloads and selects the saved family by the id the server returned, which also loads
            ' the fresh values.
            Cargar(id)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Mover(arriba As Boolean)
        If idActual = 0 Then
            MessageBox.Show("Elige la familia que vas a mover.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            ' After the move the catalogue is reloaded with the same family selected, so repeated
            ' clicks keep moving it.
            ClienteApi.MoverLineaArticulo(idActual, arriba)
            Cargar(idActual)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
