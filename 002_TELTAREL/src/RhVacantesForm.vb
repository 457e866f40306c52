''' <summary>Catalogo de vacantes.</summary>
Public Class RhVacantesForm

    ''' <summary>
    ''' Holds the Id of the vacancy loaded in the editor; 0 means a new record, so Guardar sends Id
    ''' 0 and AbrirEntrevistas refuses to open.
    ''' </summary>
    Private idSeleccionado As Integer = 0
    ''' <summary>
    ''' Set while Cargar rebinds the grid so the SelectionChanged events raised by rebinding do not
    ''' trigger PintarSeleccion.
    ''' </summary>
    Private cargando As Boolean = False

    Public Sub New()
        Text = "Vacantes"
        Width = 1120
        Height = 680
        MinimumSize = New Size(1000, 620)
        StartPosition = FormStartPosition.CenterScreen

        Dim grp As New GroupBox() With {.Text = "Vacante", .Left = 15, .Top = 10, .Width = 1070, .Height = 235, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grp)
        UiHelpers.AgregarCampo(grp, "Puesto", 15, 30, cboPuesto, 300, 24, 80, Nothing)
        UiHelpers.AgregarCampo(grp, "Sucursal", 430, 30, cboSucursal, 280, 24, 80, Nothing)
        UiHelpers.AgregarCampo(grp, "Plazas", 15, 62, numPlazas, 60, 24, 80, Nothing)
        UiHelpers.AgregarCampo(grp, "Abierta el", 200, 62, dtpApertura, 120, 24, 80, Nothing)
        chkCerrada.SetBounds(430, 64, 100, 22)
        dtpCierre.SetBounds(535, 62, 120, 22)
        grp.Controls.AddRange(New Control() {chkCerrada, dtpCierre})
        ' The closing date picker is editable only while the closed box is checked; Guardar also
        ' ignores its value unless the box is checked.
        AddHandler chkCerrada.CheckedChanged, Sub() dtpCierre.Enabled = chkCerrada.Checked
        UiHelpers.AgregarCampo(grp, "Motivo", 15, 96, txtMotivo, 400, 24, 80, Nothing)
        UiHelpers.AgregarCampo(grp, "Solicita", 530, 96, txtSolicita, 250, 24, 80, Nothing)
        UiHelpers.AgregarCampo(grp, "Estado", 15, 128, cboEstado, 180, 24, 80, Nothing)
        UiHelpers.AgregarCampo(grp, "Observaciones", 15, 160, txtObservaciones, 700, 24, 80, Nothing)
        cboEstado.Items.AddRange(New Object() {"ABIERTA", "EN PROCESO", "CUBIERTA", "CANCELADA"})
        cboEstado.SelectedIndex = 0

        btnNuevo.SetBounds(945, 28, 110, 28)
        btnGuardar.SetBounds(945, 62, 110, 28)
        btnEntrevistas.SetBounds(925, 128, 130, 28)
        grp.Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnEntrevistas})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnEntrevistas.Click, AddressOf AbrirEntrevistas

        chkVerCerradas.SetBounds(15, 253, 220, 22)
        Controls.Add(chkVerCerradas)
        ' Toggling the filter reloads the grid immediately.
        AddHandler chkVerCerradas.CheckedChanged, Sub() Cargar()
        lblConteo.SetBounds(250, 255, 800, 20)
        Controls.Add(lblConteo)
        grid.SetBounds(15, 281, 1070, 345)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        modNominaUi.PrepararGrid(grid)
        Controls.Add(grid)
        ' Moving through the grid copies the chosen vacancy into the edit fields.
        AddHandler grid.SelectionChanged, AddressOf PintarSeleccion

        ' Catalogs load first so the combos have data sources before any row is painted; Limpiar
        ' runs last so the form opens in new-record mode.
        CargarCatalogos()
        Cargar()
        Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarCatalogos()
        Try
            Dim puestos As DataTable = ClienteApi.NominaPuestos(False)
            cboPuesto.DisplayMember = "descripcion"
            cboPuesto.ValueMember = "id"
            cboPuesto.DataSource = puestos

            Dim sucursales As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            ' A placeholder row with a DBNull id is inserted at index 0 so a vacancy can be saved
            ' without a branch; PintarSeleccion selects it for vacancies with no branch.
            Dim vacio As DataRow = sucursales.NewRow()
            vacio("id") = DBNull.Value
            vacio("nombre") = "(sin sucursal)"
            sucursales.Rows.InsertAt(vacio, 0)
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
            cboSucursal.DataSource = sucursales
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar puestos o sucursales: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Cargar()
        Try
            cargando = True
            ' The first argument is True when the box is unchecked, which matches the "(solo
            ' abiertas)" label.
            Dim vacantes = ClienteApi.RhVacantes(Not chkVerCerradas.Checked, Nothing, Nothing)
            ' Rows are projected to an anonymous type with preformatted date strings; Cierre is an
            ' empty string when there is no closing date.
            grid.DataSource = vacantes.Select(Function(v) New With {.Id = v.Id, .Puesto = v.PuestoNombre, .Sucursal = v.SucursalNombre, .Plazas = v.Plazas, .Apertura = v.FechaApertura.ToString(FormatoPos.FormatoFecha), .Cierre = If(v.FechaCierre.HasValue, v.FechaCierre.Value.ToString(FormatoPos.FormatoFecha), ""), .Estado = v.Estado, .Entrevistas = v.Entrevistas, .Solicita = v.Solicita}).ToList()
            ' Id is hidden but stays in the bound item, because PintarSeleccion reads it by
            ' reflection.
            modNominaUi.OcultarColumnasGrid(grid, "Id")
            ' Sums places, not rows: vacancies with 2, 1 and 4 places show 3 vacante(s), 7
            ' plaza(s).
            Dim plazasTot As Integer = vacantes.Sum(Function(v) v.Plazas)
            lblConteo.Text = $"Mostrando: {vacantes.Count} vacante(s), {plazasTot} plaza(s)  " & If(chkVerCerradas.Checked, "(abiertas y cerradas)", "(solo abiertas)")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            cargando = False
        End Try
    End Sub

    Private Sub PintarSeleccion(sender As Object, e As EventArgs)
        If cargando Then Return
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim item As Object = grid.CurrentRow.DataBoundItem
        ' The bound item is an anonymous type, so Id is read through reflection.
        Dim id As Integer = CInt(item.GetType().GetProperty("Id").GetValue(item))
        ' Fetches the full list with False, including closed vacancies, so the lookup succeeds
        ' whichever filter is active; this is a server call on every selection change.
        Dim v = ClienteApi.RhVacantes(False, Nothing, Nothing).FirstOrDefault(Function(x) x.Id = id)
        ' If the vacancy no longer exists, the editor keeps its previous values.
        If v Is Nothing Then Return
        idSeleccionado = v.Id
        cboPuesto.SelectedValue = v.PuestoId
        If v.SucursalId.HasValue Then
            cboSucursal.SelectedValue = v.SucursalId.Value
        ElseIf cboSucursal.Items.Count > 0 Then
            cboSucursal.SelectedIndex = 0
        End If
        ' Clamps the stored count into 1..99, so 0 shows as 1 and 150 as 99.
        numPlazas.Value = Math.Max(1, Math.Min(99, v.Plazas))
        dtpApertura.Value = v.FechaApertura
        chkCerrada.Checked = v.FechaCierre.HasValue
        ' Without a closing date the picker keeps whatever value it already had.
        If v.FechaCierre.HasValue Then dtpCierre.Value = v.FechaCierre.Value
        txtMotivo.Text = v.Motivo
        txtSolicita.Text = v.Solicita
        cboEstado.Text = v.Estado
        txtObservaciones.Text = v.Observaciones
    End Sub

    Private Sub Limpiar()
        ' Returns to new-record mode; the puesto and sucursal combos keep their current selection.
        idSeleccionado = 0
        numPlazas.Value = 1
        dtpApertura.Value = Date.Today
        chkCerrada.Checked = False
        dtpCierre.Value = Date.Today
        txtMotivo.Clear()
        txtSolicita.Clear()
        If cboEstado.Items.Count > 0 Then cboEstado.SelectedIndex = 0
        txtObservaciones.Clear()
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If cboPuesto.SelectedValue Is Nothing Then
            MessageBox.Show("Elige el puesto de la vacante.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Dim puestoId As Integer = 0
            ' If parsing fails, puestoId stays 0.
            Integer.TryParse(cboPuesto.SelectedValue.ToString(), puestoId)
            Dim sucId As Integer = 0
            ' The placeholder's DBNull value converts to an empty string, parsing fails, sucId
            ' stays 0, and the vacancy is saved with a null branch.
            If cboSucursal.SelectedValue IsNot Nothing Then Integer.TryParse(cboSucursal.SelectedValue.ToString(), sucId)
            ' Id 0 marks a new vacancy and a nonzero Id an existing one; dates are stripped of
            ' their time part, and Activo is always sent as True.
            Dim dto As New RhVacanteDTO() With {
                .Id = idSeleccionado,
                .PuestoId = puestoId,
                .SucursalId = If(sucId <= 0, New Integer?(), New Integer?(sucId)),
                .Plazas = CInt(numPlazas.Value),
                .FechaApertura = dtpApertura.Value.Date,
                .FechaCierre = If(chkCerrada.Checked, New Date?(dtpCierre.Value.Date), New Date?()),
                .Motivo = txtMotivo.Text,
                .Solicita = txtSolicita.Text,
                .Estado = cboEstado.Text,
                .Observaciones = txtObservaciones.Text,
                .Activo = True
            }
            ' Reload and clear happen only after a successful save; on an exception the fields
            ' stay filled so the user can retry.
            ClienteApi.RhGuardarVacante(dto)
            Cargar()
            Limpiar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AbrirEntrevistas(sender As Object, e As EventArgs)
        If idSeleccionado = 0 Then
            MessageBox.Show("Elige primero una vacante.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Using disposes the modal dialog after it closes; the reload that follows refreshes the
        ' Entrevistas count column.
        Using frm As New RhEntrevistaForm(idSeleccionado)
            frm.ShowDialog(Me)
        End Using
        Cargar()
    End Sub
End Class
