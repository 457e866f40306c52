''' <summary>
''' Catalogo de familias de gasto (tabla familias_gasto). Una familia agrupa conceptos
''' y, desde alla, dice tres cosas: si se cuenta en la utilidad, si pide empleado, y si lo exige.
''' </summary>
Public Class FamiliasGastoForm

    ''' <summary>
    ''' Holds the id of the family being edited, where 0 means a new one. GridSeleccion sets it from
    ''' the selected row, and Guardar replaces it with the id the API returns, so saving the same
    ''' entry a second time updates it instead of creating another.
    ''' </summary>
    Private idActual As Integer = 0

    Public Sub New()
        Text = "Familias de gasto"
        Width = 900
        Height = 620
        MinimumSize = New Size(760, 480)
        StartPosition = FormStartPosition.CenterScreen

        ' Construir must run first because it creates the controls and wires the handlers. Limpiar
        ' then fills the new-entry defaults. Cargar binds the grid with the selection handler off,
        ' so those defaults are not overwritten by the first row.
        Construir()
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' --- Captura ---
        Dim g As New GroupBox() With {.Text = "Familia", .Left = 15, .Top = 10, .Width = 855, .Height = 150, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(g)

        UiHelpers.AgregarCampo(g, "Codigo", 15, 30, txtCodigo, 140, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(g, "Nombre", 15, 64, txtNombre, 340, 24, UiHelpers.AnchoLabelEstandar, Nothing)

        chkCuentaEnUtilidad.SetBounds(475, 26, 360, 24)
        chkRequiereEmpleado.SetBounds(475, 56, 360, 24)
        ' The box sits 22 px to the right of the others so it reads as a sub-option of
        ' chkRequiereEmpleado.
        chkEmpleadoObligatorio.SetBounds(497, 84, 340, 24)
        chkActivo.SetBounds(475, 114, 200, 24)
        g.Controls.AddRange(New Control() {chkCuentaEnUtilidad, chkRequiereEmpleado, chkEmpleadoObligatorio, chkActivo})

        ' "Lo exige" is only allowed together with "Pide empleado". Unchecking the parent disables
        ' the child and clears it, so that combination is never saved.
        AddHandler chkRequiereEmpleado.CheckedChanged, Sub()
                                                           chkEmpleadoObligatorio.Enabled = chkRequiereEmpleado.Checked
                                                           If Not chkRequiereEmpleado.Checked Then chkEmpleadoObligatorio.Checked = False
                                                       End Sub

        Dim btnNueva As New Button() With {.Text = "Nueva", .Width = 110, .Height = 30}
        btnNueva.SetBounds(115, 104, 110, 30)
        btnGuardar.SetBounds(235, 104, 120, 30)
        g.Controls.AddRange(New Control() {btnNueva, btnGuardar})
        AddHandler btnNueva.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        ' Pressing Enter in any capture field runs Guardar.
        AcceptButton = btnGuardar

        ' --- Clasificar (ayuda; solo visible si hay conceptos sin familia) ---
        btnClasificar.SetBounds(15, 168, 420, 30)
        ' The button stays hidden until ContarSinFamilia finds at least one concept without a
        ' family.
        btnClasificar.Visible = False
        AddHandler btnClasificar.Click, AddressOf Clasificar
        Controls.Add(btnClasificar)

        ' --- Lista ---
        grid.SetBounds(15, 205, 855, 360)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' The grid is only for picking a row. All editing goes through the capture fields above
        ' it.
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    Private Sub Cargar()
        Dim dt = ClienteApi.ObtenerFamiliasGasto(True)
        ' Binding and hiding columns move the current row; the handler stays off so the fields are kept.
        RemoveHandler grid.SelectionChanged, AddressOf GridSeleccion
        grid.DataSource = dt

        ' The Contains check lets the grid still load if the API leaves out any of these internal
        ' columns.
        For Each col In {"id", "clave_base", "usos"}
            If grid.Columns.Contains(col) Then grid.Columns(col).Visible = False
        Next

        ConfigurarColumna("codigo", "Codigo", 80)
        ConfigurarColumna("nombre", "Familia", 260)
        ConfigurarColumna("cuenta_en_utilidad", "En utilidad", 90)
        ConfigurarColumna("requiere_empleado", "Pide empleado", 100)
        ConfigurarColumna("empleado_obligatorio", "Lo exige", 80)
        ConfigurarColumna("activo", "Activa", 70)
        ConfigurarColumna("conceptos", "Conceptos activos", 120)
        ' With no row selected after binding, the fields keep what Limpiar or Guardar left in
        ' them.
        grid.ClearSelection()
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion

        ' The count runs again on every reload, so the button disappears once every concept has a
        ' family.
        ContarSinFamilia()
    End Sub

    ''' <summary>Muestra el boton «Clasificar» solo si hay conceptos sin familia.</summary>
    Private Sub ContarSinFamilia()
        Dim sinFamilia As Integer = 0
        Try
            Dim dt = ClienteApi.ObtenerConceptosGasto()
            If dt.Columns.Contains("familia") Then
                ' Only rows whose familia text is exactly "(sin familia)" are counted. For
                ' example, 3 such rows give the text "Clasificar 3 concepto(s) sin familia ...".
                ' If the load fails, the error is swallowed, the count stays 0 and the button is
                ' hidden.
                sinFamilia = dt.Rows.Cast(Of DataRow)().Count(
                    Function(r) Convert.ToString(r("familia")) = "(sin familia)")
            End If
        Catch
        End Try
        btnClasificar.Text = "Clasificar " & sinFamilia & " concepto(s) sin familia (por palabras clave)"
        btnClasificar.Visible = sinFamilia > 0
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' The id comes from the hidden id column. The detail is then fetched again from the API
        ' instead of being read from the grid cells. If that returns no rows, the fields and
        ' idActual keep their previous values.
        Dim id As Integer = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Dim dt = ClienteApi.ObtenerFamiliaGastoDetalle(id)
        If dt.Rows.Count = 0 Then Return
        Dim r = dt.Rows(0)

        idActual = id
        txtCodigo.Text = Convert.ToString(r("codigo"))
        txtNombre.Text = Convert.ToString(r("nombre"))
        chkCuentaEnUtilidad.Checked = Convert.ToBoolean(r("cuenta_en_utilidad"))
        ' This must be set before chkEmpleadoObligatorio. Unchecking it fires the handler, which
        ' clears the child box, so setting them the other way round would lose a saved "Lo exige".
        chkRequiereEmpleado.Checked = Convert.ToBoolean(r("requiere_empleado"))
        chkEmpleadoObligatorio.Checked = Convert.ToBoolean(r("empleado_obligatorio"))
        chkActivo.Checked = Convert.ToBoolean(r("activo"))
    End Sub

    Private Sub Limpiar()
        idActual = 0
        ' A new entry starts with the next code the API proposes for familias-gasto.
        txtCodigo.Text = ClienteApi.SiguienteCodigoGasto("familias-gasto")
        txtNombre.Clear()
        chkCuentaEnUtilidad.Checked = True
        chkRequiereEmpleado.Checked = False
        chkEmpleadoObligatorio.Checked = False
        chkActivo.Checked = True
        CasillasIniciales.Restablecer(Me, chkCuentaEnUtilidad, chkRequiereEmpleado, chkEmpleadoObligatorio, chkActivo)
        txtNombre.Focus()
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtNombre.Text) Then
            MessageBox.Show("Captura el nombre de la familia.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' This is captured before the call because idActual is overwritten with the returned id.
        Dim esNuevo As Boolean = (idActual = 0)
        Try
            idActual = ClienteApi.GuardarFamiliaGasto(idActual, txtCodigo.Text.Trim(),
                                                      txtNombre.Text.Trim(), chkCuentaEnUtilidad.Checked,
                                                      chkRequiereEmpleado.Checked, chkActivo.Checked,
                                                      chkEmpleadoObligatorio.Checked)
        Catch ex As Exception
            MessageBox.Show("No se guardo la familia: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        ' The log entry is written only after a successful save. It uses the id the API returned,
        ' so new records are logged under their real id.
        ClienteApi.RegistrarBitacora(If(esNuevo, "CREAR", "ACTUALIZAR"), "familias_gasto", idActual.ToString(),
                                     txtCodigo.Text & " - " & txtNombre.Text)
        ' Reloading keeps the fields and idActual as they were saved, so further edits update the
        ' same family.
        Cargar()
    End Sub

    Private Sub Clasificar(sender As Object, e As EventArgs)
        Try
            Dim msg = ClienteApi.ClasificarConceptosSinFamilia()
            MessageBox.Show(msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudieron clasificar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' The grid reloads even when classification fails, so the counts and the button match the
        ' server's current state.
        Cargar()
    End Sub

End Class
