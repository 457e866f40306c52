''' <summary>
''' Form for creating and editing expense families: the top group holds the editable fields, the
''' grid lists the families returned by ClienteApi, and selecting a row loads that family's detail
''' into the fields. idActual is the shared state: 0 means the next save creates a family, any other
''' value is the id that save updates, and the id returned by GuardarFamiliaGasto replaces it. The
''' constructor builds the controls before Limpiar and Cargar fill them. After a save or a
''' classification, Cargar rebinds the grid and recounts the concepts without a family, which shows
''' or hides the classify button.
''' </summary>
Public Class FamiliasGastoForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    ''' <summary>
    ''' 0 marks a new family. GridSeleccion and Guardar set it, and Limpiar resets it.
    ''' </summary>
    Private idActual As Integer = 0
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtNombre As New TextBox
    Private ReadOnly chkCuentaEnUtilidad As New CheckBox With {.Text = "Cuenta en la utilidad (es gasto de operacion)"}
    Private ReadOnly chkRequiereEmpleado As New CheckBox With {.Text = "Pide empleado (la caja ofrece a quien se le pago)"}
    Private ReadOnly chkEmpleadoObligatorio As New CheckBox With {.Text = "Exigirlo: sin empleado no se registra el gasto"}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activa"}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar"}
    ''' <summary>
    ''' Its text and visibility are set only by ContarSinFamilia, after each reload.
    ''' </summary>
    Private ReadOnly btnClasificar As New Button

    Public Sub New()
        Text = "Familias de gasto"
        Width = 900
        Height = 620
        MinimumSize = New Size(760, 480)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim grupo As New GroupBox With {.Text = "Familia", .Left = 15, .Top = 10, .Width = 855, .Height = 150, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupo)
        UiHelpers.AgregarCampo(grupo, "Codigo", 15, 30, txtCodigo, 140, 24, 95, Nothing)
        UiHelpers.AgregarCampo(grupo, "Nombre", 15, 64, txtNombre, 340, 24, 95, Nothing)
        chkCuentaEnUtilidad.SetBounds(475, 26, 360, 24)
        chkRequiereEmpleado.SetBounds(475, 56, 360, 24)
        chkEmpleadoObligatorio.SetBounds(497, 84, 340, 24)
        chkActivo.SetBounds(475, 114, 200, 24)
        grupo.Controls.AddRange(New Control() {chkCuentaEnUtilidad, chkRequiereEmpleado, chkEmpleadoObligatorio, chkActivo})
        ' Unticking "pide empleado" disables and clears the obligatory box, so a family cannot be
        ' saved as requiring an employee it never asks for.
        AddHandler chkRequiereEmpleado.CheckedChanged, Sub()
                                                            chkEmpleadoObligatorio.Enabled = chkRequiereEmpleado.Checked
                                                            If Not chkRequiereEmpleado.Checked Then chkEmpleadoObligatorio.Checked = False
                                                        End Sub
        Dim btnNueva As New Button With {.Text = "Nueva", .Width = 110, .Height = 30}
        btnNueva.SetBounds(115, 104, 110, 30)
        btnGuardar.SetBounds(235, 104, 120, 30)
        grupo.Controls.AddRange(New Control() {btnNueva, btnGuardar})
        AddHandler btnNueva.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        ' Pressing Enter anywhere on the form runs Guardar.
        AcceptButton = btnGuardar

        btnClasificar.SetBounds(15, 168, 420, 30)
        btnClasificar.Visible = False
        AddHandler btnClasificar.Click, AddressOf Clasificar
        Controls.Add(btnClasificar)

        grid.SetBounds(15, 205, 855, 360)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' The grid is only for picking a row; all edits go through the fields above it.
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
        grid.DataSource = dt
        ' Each column is checked before it is hidden or configured, so a result that lacks any of
        ' these columns is simply skipped.
        For Each columna In {"id", "clave_base", "usos"}
            If grid.Columns.Contains(columna) Then grid.Columns(columna).Visible = False
        Next
        ConfigurarColumna("codigo", "Codigo", 80)
        ConfigurarColumna("nombre", "Familia", 260)
        ConfigurarColumna("cuenta_en_utilidad", "En utilidad", 90)
        ConfigurarColumna("requiere_empleado", "Pide empleado", 100)
        ConfigurarColumna("empleado_obligatorio", "Lo exige", 80)
        ConfigurarColumna("activo", "Activa", 70)
        ConfigurarColumna("conceptos", "Conceptos activos", 120)
        ContarSinFamilia()
    End Sub

    Private Sub ContarSinFamilia()
        Dim sin As Integer = 0
        Try
            Dim conc = ClienteApi.ObtenerConceptosGasto()
            If conc.Columns.Contains("familia") Then
                ' Counts the concepts whose familia text is exactly "(sin familia)". For example,
                ' 3 such rows give "Clasificar 3 concepto(s) sin familia..." and a visible button.
                sin = conc.Rows.Cast(Of DataRow)().Count(Function(r) Convert.ToString(r("familia")) = "(sin familia)")
            End If
        Catch
        End Try
        btnClasificar.Text = "Clasificar " & sin & " concepto(s) sin familia (por palabras clave)"
        btnClasificar.Visible = sin > 0
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' Guards against having no current row, so the cell read below always has a row.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim id = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Dim detalle = ClienteApi.ObtenerFamiliaGastoDetalle(id)
        ' With no detail row, the fields and idActual keep whatever they showed before.
        If detalle.Rows.Count = 0 Then Return
        Dim row = detalle.Rows(0)
        ' idActual changes only once the detail is found, so a later save updates the family
        ' actually shown.
        idActual = id
        txtCodigo.Text = Convert.ToString(row("codigo"))
        txtNombre.Text = Convert.ToString(row("nombre"))
        chkCuentaEnUtilidad.Checked = Convert.ToBoolean(row("cuenta_en_utilidad"))
        chkRequiereEmpleado.Checked = Convert.ToBoolean(row("requiere_empleado"))
        chkEmpleadoObligatorio.Checked = Convert.ToBoolean(row("empleado_obligatorio"))
        chkActivo.Checked = Convert.ToBoolean(row("activo"))
    End Sub

    Private Sub Limpiar()
        idActual = 0
        ' A new family starts with the next code the API proposes. The user can still overwrite it
        ' before saving.
        txtCodigo.Text = ClienteApi.SiguienteCodigoGasto("familias-gasto")
        txtNombre.Clear()
        chkCuentaEnUtilidad.Checked = True
        chkRequiereEmpleado.Checked = False
        chkEmpleadoObligatorio.Checked = False
        chkActivo.Checked = True
        CasillasIniciales.Restablecer(Me, New CheckBox() {chkCuentaEnUtilidad, chkRequiereEmpleado, chkEmpleadoObligatorio, chkActivo})
        txtNombre.Focus()
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtNombre.Text) Then
            MessageBox.Show("Captura el nombre de la familia.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Captured before the call because GuardarFamiliaGasto's return value overwrites idActual,
        ' and the log entry needs to know whether this was an insert.
        Dim esAlta = (idActual = 0)
        Try
            ' Note the argument order: activo is passed before empleado_obligatorio.
            idActual = ClienteApi.GuardarFamiliaGasto(idActual, txtCodigo.Text.Trim(), txtNombre.Text.Trim(), chkCuentaEnUtilidad.Checked, chkRequiereEmpleado.Checked, chkActivo.Checked, chkEmpleadoObligatorio.Checked)
        Catch ex As Exception
            MessageBox.Show("No se guardo la familia: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' On failure nothing is logged, the grid is not reloaded, and idActual stays as it
            ' was.
            Return
        End Try
        ' The log uses the id returned by the save, so a new family is logged with its new id.
        ClienteApi.RegistrarBitacora(If(esAlta, "CREAR", "ACTUALIZAR"), "familias_gasto", idActual.ToString(), txtCodigo.Text & " - " & txtNombre.Text)
        Cargar()
    End Sub

    Private Sub Clasificar(sender As Object, e As EventArgs)
        Try
            MessageBox.Show(ClienteApi.ClasificarConceptosSinFamilia(), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudieron clasificar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' The reload runs whether or not classification succeeded, refreshing both the grid and
        ' the count of unclassified concepts.
        Cargar()
    End Sub
End Class
