''' <summary>
''' Homologar empleados: cada numero dado de alta en un checador se liga con su empleado de nomina,
''' para que sus checadas cuenten. Arriba el padron de los relojes (/api/checadores/empleados-reloj),
''' abajo las sugerencias del servidor (mismo numero o mismo nombre); se homologa a mano, se
''' deshace, o se deja al servidor ligar todo lo que pueda (/api/checadores/homologar-automatico).
''' </summary>
Public Class HomologarEmpleadosForm
    Inherits Form

    Private ReadOnly cboReloj As New ComboBox With {.Name = "cboReloj"}
    Private ReadOnly chkSoloSin As New CheckBox With {.Text = "Solo sin homologar", .Checked = True, .AutoSize = True}
    Private ReadOnly gridPadron As New DataGridView With {.Name = "gridPadron"}
    Private ReadOnly gridSugeridas As New DataGridView With {.Name = "gridSugeridas"}
    Private ReadOnly cboEmpleado As New ComboBox With {.Name = "cboEmpleado"}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado"}
    ''' <summary>
    ''' Set to True while the constructor fills the combos, so filling cboReloj does not trigger a
    ''' load of the register. The single load runs after the flag is cleared.
    ''' </summary>
    Private cargando As Boolean = True

    Public Sub New()
        Text = "Homologar empleados de los checadores"
        Width = 1100
        Height = 680
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Checador", 12, 16, cboReloj, 240)
        chkSoloSin.Location = New Point(370, 16)
        Dim btnAuto As New Button With {.Text = "Homologar automatico", .Name = "bAutomatico", .Left = 560, .Top = 10, .Width = 180, .Height = 32}
        modNominaUi.PrepararGrid(gridPadron)
        gridPadron.SetBounds(12, 50, 1060, 270)
        gridPadron.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        UiHelpers.AgregarCampo(Me, "Empleado", 12, 336, cboEmpleado, 300)
        Dim btnHomologar As New Button With {.Text = "Homologar", .Name = "bHomologar", .Left = 420, .Top = 328, .Width = 120, .Height = 32}
        Dim btnDeshacer As New Button With {.Text = "Deshomologar", .Name = "bDeshomologar", .Left = 550, .Top = 328, .Width = 120, .Height = 32}
        Dim btnSugerida As New Button With {.Text = "Aplicar sugerencia", .Name = "bSugerencia", .Left = 680, .Top = 328, .Width = 150, .Height = 32}
        lblEstado.SetBounds(12, 366, 1060, 36)
        modNominaUi.PrepararGrid(gridSugeridas)
        gridSugeridas.SetBounds(12, 405, 1060, 225)
        Controls.AddRange({chkSoloSin, btnAuto, gridPadron, btnHomologar, btnDeshacer, btnSugerida, lblEstado, gridSugeridas})
        ' Changing the checker reloads only once construction is done. The checkbox is not changed
        ' during construction, so it needs no guard.
        AddHandler cboReloj.SelectedIndexChanged, Sub() If Not cargando Then CargarPadron()
        AddHandler chkSoloSin.CheckedChanged, Sub() CargarPadron()
        AddHandler btnHomologar.Click, Sub() Homologar()
        AddHandler btnDeshacer.Click, Sub() Deshomologar()
        AddHandler btnSugerida.Click, Sub() AplicarSugerencia()
        AddHandler btnAuto.Click, Sub() Automatico()

        Try
            modNominaUi.PoblarComboDe(cboReloj, ClienteApi.ChecadoresRelojes(True), "id", "nombre", "(Todos)")
            modNominaUi.PoblarComboDe(cboEmpleado, ClienteApi.NominaEmpleados(0), "id", "empleado")
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
        cargando = False
        CargarPadron()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Here the second argument means error: True paints red and False paints green.
    ''' </summary>
    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    Private Sub CargarPadron()
        Try
            ' Reloads both grids together, so every link or unlink also refreshes the suggestions.
            ' The columns listed are the ids the handlers below read from the rows.
            gridPadron.DataSource = ClienteApi.ChecadoresEmpleadosReloj(modNominaUi.IdSeleccionado(cboReloj), chkSoloSin.Checked)
            SelectorColumnasGrid.NuncaOfrecer(gridPadron, {"id", "reloj_origen_id", "empleado_id"})
            gridSugeridas.DataSource = ClienteApi.ChecadoresHomologacionesSugeridas()
            SelectorColumnasGrid.NuncaOfrecer(gridSugeridas, {"empleado_reloj_id", "empleado_id"})
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the bound DataRow of the current row only when a row is selected. The cast requires
    ''' the grids to be bound to DataTable rows, which the handlers read by column name.
    ''' </summary>
    Private Function FilaElegida(grid As DataGridView) As DataRow
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return Nothing
        Return CType(grid.CurrentRow.DataBoundItem, DataRowView).Row
    End Function

    Private Sub Homologar()
        Dim r = FilaElegida(gridPadron)
        If r Is Nothing Then
            Avisar("Elige el numero del checador que vas a homologar.", True)
            Return
        End If
        ' A value of 0 or less means no payroll employee is chosen.
        Dim empleadoId = modNominaUi.IdSeleccionado(cboEmpleado)
        If empleadoId <= 0 Then
            Avisar("Elige el empleado de nomina.", True)
            Return
        End If
        Ligar(Convert.ToInt32(r("id")), empleadoId, Convert.ToString(r("nombre_en_reloj")) & " -> " & cboEmpleado.Text)
    End Sub

    Private Sub AplicarSugerencia()
        Dim r = FilaElegida(gridSugeridas)
        If r Is Nothing Then
            Avisar("Elige una sugerencia.", True)
            Return
        End If
        ' A suggestion already carries both ids, so no employee has to be picked from the combo.
        Ligar(Convert.ToInt32(r("empleado_reloj_id")), Convert.ToInt32(r("empleado_id")),
              Convert.ToString(r("nombre_en_reloj")) & " -> " & Convert.ToString(r("empleado")))
    End Sub

    ''' <summary>
    ''' Shared by manual and suggested linking. The server returns how many punches moved to the
    ''' employee, and both grids are reloaded before the result is reported.
    ''' </summary>
    Private Sub Ligar(empleadoRelojId As Integer, empleadoId As Integer, descripcion As String)
        Try
            Dim checadas = ClienteApi.ChecadoresHomologar(empleadoRelojId, empleadoId)
            CargarPadron()
            Avisar($"Homologado {descripcion}: {checadas} checada(s) pasaron al empleado.", False)
        Catch ex As Exception
            Avisar("No se pudo homologar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub Deshomologar()
        Dim r = FilaElegida(gridPadron)
        ' A DBNull empleado_id marks a number that is not linked, so there is nothing to undo.
        If r Is Nothing OrElse IsDBNull(r("empleado_id")) Then
            Avisar("Elige un numero ya homologado (quita 'Solo sin homologar' para verlos).", True)
            Return
        End If
        Try
            ClienteApi.ChecadoresDeshomologar(Convert.ToInt32(r("id")))
            CargarPadron()
            Avisar("Homologacion deshecha.", False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Automatico()
        Try
            Cursor = Cursors.WaitCursor
            ' Runs the server-side auto-link for the chosen checker, then reloads both grids so
            ' they reflect the new links.
            Dim r = ClienteApi.ChecadoresHomologarAutomatico(modNominaUi.IdSeleccionado(cboReloj))
            CargarPadron()
            Dim texto = $"Analizados {r.Analizados}: {r.Vinculados} ligados, {r.Creados} empleados creados, {r.Devueltas} checadas devueltas."
            ' Only the first five unresolved entries are listed; with 8 left, the text shows a
            ' count of 8 and five entries. The message turns red when any remain.
            If r.Resueltos.Count > 0 Then
                texto &= $" Sin resolver {r.Resueltos.Count}: " & String.Join("; ", r.Resueltos.Take(5).Select(Function(s) $"{s.Numero} {s.Nombre} ({s.Motivo})"))
            End If
            Avisar(texto, r.Resueltos.Count > 0)
        Catch ex As Exception
            Avisar(ex.Message, True)
        Finally
            ' Finally restores the cursor whether the call succeeds or throws.
            Cursor = Cursors.Default
        End Try
    End Sub
End Class
