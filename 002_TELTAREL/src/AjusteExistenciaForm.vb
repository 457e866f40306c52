''' <summary>
''' Ajuste de existencia (levantamiento simple): se buscan los articulos de un almacen, se captura lo contado
''' y solo la diferencia contra el sistema se aplica como entrada o salida (/api/inventario/ajuste-existencia).
''' </summary>
Public Class AjusteExistenciaForm
    Inherits Form

    Private ReadOnly cboAlmacen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtBuscar As New TextBox
    Private ReadOnly btnBuscar As New Button With {.Text = "Buscar"}
    ''' <summary>
    ''' Columns are declared by hand and bound by DataPropertyName to the AjusteRenglonDTO
    ''' properties, so no extra properties show up as columns.
    ''' </summary>
    Private ReadOnly gridArticulos As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False, .AutoGenerateColumns = False}
    Private ReadOnly txtConcepto As New TextBox With {.Text = "Ajuste de existencia"}
    Private ReadOnly btnAplicar As New Button With {.Text = "Aplicar ajuste"}
    Private ReadOnly lblResultado As New Label With {.AutoSize = False}
    ''' <summary>
    ''' This is the same list the grid edits through its BindingSource. Aplicar reads the counted
    ''' quantities straight from these objects.
    ''' </summary>
    Private renglones As New List(Of AjusteRenglonDTO)

    Public Sub New()
        Text = "Ajuste de existencia"
        Width = 860
        Height = 580
        StartPosition = FormStartPosition.CenterParent
        UiHelpers.AgregarCampo(Me, "Almacen", 16, 20, cboAlmacen, 300)
        UiHelpers.AgregarCampo(Me, "Articulo", 16, 56, txtBuscar, 300)
        btnBuscar.SetBounds(txtBuscar.Right + 10, 50, 100, 30)
        Controls.Add(btnBuscar)
        gridArticulos.SetBounds(16, 92, 810, 340)
        gridArticulos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        ' Each tuple is (property name, header, width, read-only). Only "ExistenciaReal" (Contado)
        ' can be edited.
        For Each c In {("Codigo", "Codigo", 140, True), ("Descripcion", "Descripcion", 360, True),
                       ("ExistenciaSistema", "Sistema", 120, True), ("ExistenciaReal", "Contado", 120, False)}
            gridArticulos.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Item1, .DataPropertyName = c.Item1, .HeaderText = c.Item2,
                                                                          .Width = c.Item3, .ReadOnly = c.Item4})
        Next
        Controls.Add(gridArticulos)
        UiHelpers.AgregarCampo(Me, "Concepto", 16, 450, txtConcepto, 400)
        btnAplicar.SetBounds(16, 486, 160, 34)
        lblResultado.SetBounds(190, 486, 630, 40)
        For Each c As Control In {txtConcepto, btnAplicar, lblResultado}
            c.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            Controls.Add(c)
        Next
        AddHandler btnBuscar.Click, Sub() Buscar()
        ' Enter runs the search. SuppressKeyPress keeps the key from reaching the text box.
        AddHandler txtBuscar.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Buscar()
        AddHandler btnAplicar.Click, Sub() Aplicar()
        ' Only the warehouses the session allows, matched by the "id" column, are offered. This
        ' call has no Try, so a failure here propagates out of the constructor.
        Dim almacenes = Sesion.FiltrarAlmacenesPermitidos(ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True), "id")
        cboAlmacen.DisplayMember = "nombre"
        cboAlmacen.ValueMember = "id"
        cboAlmacen.DataSource = almacenes
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>Los articulos del almacen cuyo codigo o descripcion tienen el texto, con lo contado igual al sistema.</summary>
    Private Sub Buscar()
        If cboAlmacen.SelectedValue Is Nothing Then
            MessageBox.Show("Elige el almacen.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            renglones = ClienteApi.BuscarArticulosParaAjuste(CInt(cboAlmacen.SelectedValue), txtBuscar.Text.Trim())
            ' The list is wrapped in a BindingSource, so edits in the Contado column are written
            ' back into the DTOs in renglones.
            gridArticulos.DataSource = New BindingSource With {.DataSource = renglones}
            lblResultado.Text = renglones.Count & " articulo(s). Captura lo contado en la columna Contado."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Aplica solo los renglones cuyo conteo difiere del sistema.</summary>
    Private Sub Aplicar()
        ' EndEdit commits a cell that is still being edited, so its value takes part in the
        ' comparison below.
        gridArticulos.EndEdit()
        ' Only rows whose count differs from the system are sent. For example, Sistema 10 and
        ' Contado 7 is included, while 5 and 5 is left out.
        Dim cambiados = renglones.Where(Function(r) r.ExistenciaReal <> r.ExistenciaSistema).ToList()
        If cambiados.Count = 0 Then
            MessageBox.Show("Ningun articulo tiene diferencia contra el sistema: no hay nada que ajustar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The negative check looks only at the changed rows, since unchanged rows are not sent.
        If cambiados.Any(Function(r) r.ExistenciaReal < 0D) Then
            MessageBox.Show("Lo contado no puede ser negativo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            Dim res = ClienteApi.AplicarAjusteExistencia(CInt(cboAlmacen.SelectedValue), cambiados, txtConcepto.Text.Trim())
            ' The server answers with one movement per adjusted row; entries and exits are counted
            ' by their "ENTRADA" and "SALIDA" text.
            Dim entradas = res.Where(Function(x) x.Movimiento = "ENTRADA").Count(), salidas = res.Where(Function(x) x.Movimiento = "SALIDA").Count()
            ' Buscar reloads the current stock and overwrites lblResultado. The summary is
            ' therefore written after it, or it would be lost.
            Buscar()
            lblResultado.Text = "Ajuste aplicado: " & entradas & " entrada(s) y " & salidas & " salida(s)."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
