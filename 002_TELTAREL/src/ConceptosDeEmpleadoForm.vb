''' <summary>
''' Manages the fixed payroll concepts assigned to one employee, whose id is given to the
''' constructor. The form builds its controls, fills the concept combo from the catalog and then
''' loads the employee's assignments into the grid. Selecting a grid row copies that row's values
''' into the editing controls. Assign sends the editor's values to the API, Remove deletes the
''' selected assignment after confirmation, and both reload the grid when they succeed. Errors from
''' loading, assigning or removing are shown as warning messages.
''' </summary>
Public Class ConceptosDeEmpleadoForm
    Inherits Form

    ''' <summary>
    ''' Fixed for the form's lifetime; every load, assign and remove call is scoped to this
    ''' employee.
    ''' </summary>
    Private ReadOnly empleadoId As Integer
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly cboConcepto As New ComboBox()
    Private ReadOnly txtValor As New TextBox() With {.TextAlign = HorizontalAlignment.Right}
    ''' <summary>
    ''' ShowCheckBox lets the user leave the date unset; an unchecked picker is sent as no date at
    ''' all.
    ''' </summary>
    Private ReadOnly dtpInicio As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True}
    Private ReadOnly dtpFin As New DateTimePicker() With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True}

    Public Sub New(empleadoId As Integer, nombreEmpleado As String)
        Me.empleadoId = empleadoId
        Text = "Conceptos fijos - " & nombreEmpleado
        Width = 1000 : Height = 560 : MinimumSize = New Size(880, 480) : StartPosition = FormStartPosition.CenterParent
        Construir()
        CargarCatalogos()
        ' The catalog is filled before the grid, so the combo already holds the concepts when a
        ' row selection is mirrored into it.
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim gb As New GroupBox() With {.Text = "Asignar concepto", .Left = 15, .Top = 10, .Width = 950, .Height = 110, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gb)
        UiHelpers.AgregarCampo(gb, "Concepto", 15, 30, cboConcepto, 300, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(gb, "Valor propio", 440, 30, txtValor, 110, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(gb, "Desde", 15, 70, dtpInicio, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gb, "Hasta", 230, 70, dtpFin, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        chkActivo.SetBounds(440, 70, 90, 24) : gb.Controls.Add(chkActivo)

        Dim btnAsignar As New Button() With {.Text = "Asignar", .Left = 700, .Top = 28, .Width = 110}
        Dim btnQuitar As New Button() With {.Text = "Quitar", .Left = 820, .Top = 28, .Width = 110}
        gb.Controls.AddRange({btnAsignar, btnQuitar})
        AddHandler btnAsignar.Click, AddressOf Asignar : AddHandler btnQuitar.Click, AddressOf Quitar

        grid.SetBounds(15, 130, 950, 375)
        modNominaUi.PrepararGrid(grid) : Controls.Add(grid)
        ' Copying the current row into the editors lets the user change an existing assignment and
        ' submit it again with Asignar.
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    Private Sub CargarCatalogos()
        modNominaUi.PoblarComboDe(cboConcepto, ClienteApi.NominaConceptos(False), "id", "nombre", Nothing)
    End Sub

    Private Sub Cargar()
        Try
            grid.DataSource = ClienteApi.NominaConceptosDeEmpleado(empleadoId)
            ' The id columns are only hidden: they stay in the bound rows, where GridSeleccion
            ' reads concept_id and Quitar reads id.
            modNominaUi.OcultarColumnasGrid(grid, "id", "concepto_id")
            modNominaUi.FormatearColumnasMoneda(grid, "valor_catalogo", "valor_override")
            modNominaUi.TitularColumnas(grid,
                New Dictionary(Of String, String) From {
                    {"concepto", "Concepto"}, {"tipo", "Tipo"}, {"valor_catalogo", "Valor del catalogo"},
                    {"valor_override", "Valor propio"}, {"fecha_inicio", "Desde"}, {"fecha_fin", "Hasta"}, {"activo", "Activo"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim r = DirectCast(grid.CurrentRow.DataBoundItem, DataRowView)
        modNominaUi.SeleccionarId(cboConcepto, Convert.ToInt32(r("concepto_id")))
        ' A row with no own value clears the box, so Asignar sends no value; 1250.5 is shown as
        ' "1250.50".
        txtValor.Text = If(IsDBNull(r("valor_override")), "", Convert.ToDecimal(r("valor_override")).ToString("0.00"))
        dtpInicio.Checked = Not IsDBNull(r("fecha_inicio"))
        ' When the date is null the picker is only unchecked and keeps its previous value, which
        ' Asignar ignores while unchecked.
        If dtpInicio.Checked Then dtpInicio.Value = Convert.ToDateTime(r("fecha_inicio"))
        dtpFin.Checked = Not IsDBNull(r("fecha_fin"))
        If dtpFin.Checked Then dtpFin.Value = Convert.ToDateTime(r("fecha_fin"))
        chkActivo.Checked = Convert.ToBoolean(r("activo"))
    End Sub

    Private Sub Asignar(sender As Object, e As EventArgs)
        Dim conceptoId = modNominaUi.IdSeleccionado(cboConcepto)
        ' An id of zero or less is treated as no concept chosen, and nothing is sent.
        If conceptoId <= 0 Then MessageBox.Show("Elige el concepto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        Dim valor As Decimal?
        Try
            ' Text that does not parse under the current culture, including an empty box, leaves
            ' valor as Nothing; "abc" sends no value instead of raising an error.
            Dim v As Decimal : If Decimal.TryParse(txtValor.Text, v) Then valor = v
            ' Only the date part of each checked picker is sent, and the current chkActivo state
            ' goes with it.
            ClienteApi.NominaAsignarConcepto(empleadoId, conceptoId, valor,
                If(dtpInicio.Checked, CType(dtpInicio.Value.Date, Date?), Nothing),
                If(dtpFin.Checked, CType(dtpFin.Value.Date, Date?), Nothing), chkActivo.Checked)
            Cargar()
        Catch x As Exception
            MessageBox.Show(x.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Quitar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim r = DirectCast(grid.CurrentRow.DataBoundItem, DataRowView)
        ' Declining the confirmation returns before any API call, so the grid and the data stay
        ' unchanged.
        If Not modNominaUi.ConfirmarAccion(Me, Text,
            "Vas a quitarle el concepto """ & r("concepto").ToString() & """ a este empleado." & Environment.NewLine &
            "Deja de aplicarse en las prenominas que se calculen desde ahora. Continuar?") Then Return
        Try
            ' Removal uses the assignment row's id, not concept_id, so only this single assignment
            ' is deleted.
            ClienteApi.NominaQuitarConceptoDeEmpleado(Convert.ToInt32(r("id")))
            Cargar()
        Catch x As Exception
            MessageBox.Show(x.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
