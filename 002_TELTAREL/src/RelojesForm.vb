''' <summary>
''' Catalogo de checadores (relojes de marcaje): la lista sale de /api/checadores/relojes (con los
''' inactivos); elegir uno lo carga y Guardar lo da de alta o lo cambia. Eliminar borra un reloj sin
''' checadas o solo lo desactiva (lo decide el servidor). Leer y ajustar la hora hablan con el
''' reloj elegido por el agente del servidor.
''' </summary>
Public Class RelojesForm
    Inherits Form

    Private ReadOnly grid As New DataGridView With {.Name = "gridRelojes"}
    Private ReadOnly txtNombre As New TextBox With {.Name = "txtNombre"}
    Private ReadOnly txtIp As New TextBox With {.Name = "txtIp"}
    ''' <summary>
    ''' Both this default and the 1 to 65535 range are reused: Limpiar resets to 4370, and
    ''' MostrarSeleccionado uses 4370 when the row has no port and clamps stored ports into the
    ''' range.
    ''' </summary>
    Private ReadOnly nudPuerto As New NumericUpDown With {.Minimum = 1, .Maximum = 65535, .Value = 4370}
    Private ReadOnly txtSerial As New TextBox
    ''' <summary>
    ''' Stored machine numbers are clamped into 1 to 255 before being shown. For example, 300 shows
    ''' as 255.
    ''' </summary>
    Private ReadOnly nudMaquina As New NumericUpDown With {.Minimum = 1, .Maximum = 255, .Value = 1}
    Private ReadOnly cboSucursal As New ComboBox
    Private ReadOnly cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' When this is checked, Guardar no longer demands an IP, even for a RED checker.
    ''' </summary>
    Private ReadOnly chkAdms As New CheckBox With {.Text = "Recibe por ADMS (no se lee por red)", .AutoSize = True}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True, .AutoSize = True}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado", .AutoSize = False}

    ''' <summary>
    ''' The id of the checker being edited. 0 means a new record: Guardar sends it as Id and keeps
    ''' the id the server returns, while Eliminar and Hora refuse to run while it is 0.
    ''' </summary>
    Private relojId As Integer

    Public Sub New()
        Text = "Checadores"
        Width = 1100
        Height = 620
        StartPosition = FormStartPosition.CenterScreen

        ' The grid is prepared before it is sized and added, so the shared grid setup is in place
        ' before any data is bound.
        modNominaUi.PrepararGrid(grid)
        grid.SetBounds(12, 12, 640, 560)
        Dim datos As New GroupBox With {.Text = "Datos del checador", .Left = 665, .Top = 8, .Width = 410, .Height = 330,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        UiHelpers.AgregarCampo(datos, "Nombre", 12, 30, txtNombre, 270)
        UiHelpers.AgregarCampo(datos, "IP", 12, 64, txtIp, 150)
        UiHelpers.AgregarCampo(datos, "Puerto", 12, 98, nudPuerto, 90)
        UiHelpers.AgregarCampo(datos, "Serie", 12, 132, txtSerial, 200)
        UiHelpers.AgregarCampo(datos, "Num. maquina", 12, 166, nudMaquina, 70)
        UiHelpers.AgregarCampo(datos, "Sucursal", 12, 200, cboSucursal, 270)
        UiHelpers.AgregarCampo(datos, "Tipo", 12, 234, cboTipo, 120)
        chkAdms.Location = New Point(112, 266)
        chkActivo.Location = New Point(112, 292)
        datos.Controls.AddRange({chkAdms, chkActivo})
        ' The combo is a DropDownList, so only these two texts can be selected. Limpiar's
        ' SelectedIndex = 0 therefore means "RED", and MostrarSeleccionado falls back to "RED" for
        ' any other stored type.
        cboTipo.Items.AddRange({"RED", "ACCESS"})

        Dim btnNuevo As New Button With {.Text = "Nuevo", .Name = "bNuevo"}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Name = "bGuardar"}
        Dim btnEliminar As New Button With {.Text = "Eliminar", .Name = "bEliminar"}
        Dim btnHora As New Button With {.Text = "Leer hora", .Name = "bHora"}
        Dim btnAjustar As New Button With {.Text = "Ajustar hora", .Name = "bAjustar"}
        Dim x = 665
        For Each b In {btnNuevo, btnGuardar, btnEliminar}
            b.SetBounds(x, 348, 130, 34) : x += 140
        Next
        btnHora.SetBounds(665, 390, 130, 34)
        btnAjustar.SetBounds(805, 390, 130, 34)
        lblEstado.SetBounds(665, 434, 410, 120)
        For Each c As Control In {btnNuevo, btnGuardar, btnEliminar, btnHora, btnAjustar, lblEstado}
            c.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Next
        Controls.AddRange({grid, datos, btnNuevo, btnGuardar, btnEliminar, btnHora, btnAjustar, lblEstado})

        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnEliminar.Click, Sub() Eliminar()
        AddHandler btnHora.Click, Sub() Hora(False)
        AddHandler btnAjustar.Click, Sub() Hora(True)
        ' Cargar detaches this handler while it rebinds, so attaching it here is what makes a
        ' click on a row fill the fields.
        AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado

        ' Columns are declared by their data column names. Port and serial are only offered as
        ' optional columns.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("nombre", "Checador", 160),
            SelectorColumnasGrid.ColumnaVisible("ip", "IP", 110),
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 140),
            SelectorColumnasGrid.ColumnaVisible("tipo_checador", "Tipo", 70),
            SelectorColumnasGrid.ColumnaVisible("ultima_descarga", "Ultima descarga", 130),
            SelectorColumnasGrid.ColumnaVisible("activo", "Activo", 55),
            SelectorColumnasGrid.ColumnaOpcional("puerto", "Puerto", 60),
            SelectorColumnasGrid.ColumnaOpcional("serial", "Serie", 110))
        ' If the branch list cannot be loaded, the error is shown in red and the form still opens.
        Try
            modNominaUi.PoblarComboSucursales(cboSucursal, True)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
        ' Limpiar runs before Cargar so the form starts in new-record state. Cargar clears the
        ' grid selection, so no row overwrites these empty fields.
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        ' The same label carries both errors (red) and confirmations (green).
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    Private Sub Cargar()
        Try
            ' Rebinding the DataSource raises SelectionChanged. Without this removal, each reload,
            ' for example after Guardar, would load the first row over the fields being edited.
            ' Finally reattaches the handler even when the call fails.
            RemoveHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
            grid.DataSource = ClienteApi.ChecadoresRelojes(True)
            ' These columns are kept out of the column selector only. They stay in the bound
            ' DataRowView, and MostrarSeleccionado still reads id, sucursal_id, machine_number and
            ' usa_adms from it.
            SelectorColumnasGrid.NuncaOfrecer(grid, {"id", "sucursal_id", "machine_number", "usa_adms"})
            ' With no row selected after a reload, MostrarSeleccionado returns early and the
            ' editor keeps its current contents.
            grid.ClearSelection()
        Catch ex As Exception
            Avisar(ex.Message, True)
        Finally
            AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
        End Try
    End Sub

    Private Sub Limpiar()
        ' Resetting the id makes the next Guardar send Id 0, so it creates a checker instead of
        ' changing the last one shown.
        relojId = 0
        txtNombre.Clear() : txtIp.Clear() : txtSerial.Clear()
        nudPuerto.Value = 4370
        nudMaquina.Value = 1
        cboTipo.SelectedIndex = 0
        chkAdms.Checked = False
        chkActivo.Checked = True
        modNominaUi.SeleccionarSucursalDeSesion(cboSucursal)
        ' The status is cleared here. Callers that need a message, such as Eliminar, call Avisar
        ' after Limpiar.
        lblEstado.Text = ""
    End Sub

    Private Sub MostrarSeleccionado(sender As Object, e As EventArgs)
        ' CurrentRow can still be set while nothing is selected, for example after ClearSelection,
        ' so both conditions are checked before reading the row.
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return
        ' The rows come from a DataTable bound as DataSource, so each bound item is a DataRowView.
        Dim r = CType(grid.CurrentRow.DataBoundItem, DataRowView).Row
        relojId = Convert.ToInt32(r("id"))
        txtNombre.Text = Convert.ToString(r("nombre"))
        txtIp.Text = Convert.ToString(r("ip"))
        ' NumericUpDown rejects a Value outside Minimum and Maximum, so the port is clamped first.
        ' A null port shows 4370, 0 shows 1 and 70000 shows 65535.
        nudPuerto.Value = Math.Min(65535, Math.Max(1, If(IsDBNull(r("puerto")), 4370, Convert.ToInt32(r("puerto")))))
        txtSerial.Text = Convert.ToString(r("serial"))
        nudMaquina.Value = Math.Min(255, Math.Max(1, Convert.ToInt32(r("machine_number"))))
        ' A null branch becomes 0 before it is assigned to SelectedValue.
        cboSucursal.SelectedValue = If(IsDBNull(r("sucursal_id")), 0, Convert.ToInt32(r("sucursal_id")))
        cboTipo.SelectedItem = If(cboTipo.Items.Contains(Convert.ToString(r("tipo_checador"))), Convert.ToString(r("tipo_checador")), "RED")
        chkAdms.Checked = Convert.ToBoolean(r("usa_adms"))
        ' A null activo is shown as inactive rather than causing an error.
        chkActivo.Checked = Not IsDBNull(r("activo")) AndAlso Convert.ToBoolean(r("activo"))
        lblEstado.Text = ""
    End Sub

    Private Sub Guardar()
        If txtNombre.Text.Trim() = "" Then
            Avisar("Escribe el nombre del checador.", True)
            txtNombre.Focus()
            Return
        End If
        ' An IP is required only for a RED checker that does not receive by ADMS. ACCESS checkers,
        ' or any checker with ADMS checked, can be saved without one.
        If cboTipo.Text = "RED" AndAlso Not chkAdms.Checked AndAlso txtIp.Text.Trim() = "" Then
            Avisar("Un checador de red necesita su IP.", True)
            txtIp.Focus()
            Return
        End If
        ' A value of 0 or less from the combo is sent as Nothing, meaning no branch.
        Dim sucursal = modNominaUi.IdSeleccionado(cboSucursal)
        Try
            ' The returned id replaces relojId. Saving a new checker twice therefore updates the
            ' record created the first time instead of adding another one.
            relojId = ClienteApi.ChecadoresGuardarReloj(New RelojDTO With {
                .Id = relojId, .Nombre = txtNombre.Text.Trim(), .Ip = txtIp.Text.Trim(), .Puerto = CInt(nudPuerto.Value),
                .Serial = txtSerial.Text.Trim(), .MachineNumber = CInt(nudMaquina.Value),
                .SucursalId = If(sucursal > 0, sucursal, CType(Nothing, Integer?)), .TipoChecador = cboTipo.Text,
                .UsaAdms = chkAdms.Checked, .Activo = chkActivo.Checked})
            ' The reload clears the grid selection but leaves relojId and the fields as they were,
            ' so the user can keep editing the same checker.
            Cargar()
            Avisar("Checador guardado.", False)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub Eliminar()
        If relojId = 0 Then
            Avisar("Elige el checador que quieres eliminar.", True)
            Return
        End If
        ' Nothing is sent to the server unless the user confirms.
        If Not modNominaUi.ConfirmarAccion(Me, Text, "¿Eliminar el checador " & txtNombre.Text & "?") Then Return
        Try
            ' The server's reply text is shown as it comes back, in green.
            Dim resultado = ClienteApi.ChecadoresEliminarReloj(relojId)
            ' Limpiar must run before Avisar, because Limpiar empties lblEstado and would erase
            ' the result.
            Limpiar()
            Cargar()
            Avisar(resultado, False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' One method serves both buttons. With ajustar True it calls the adjust endpoint, otherwise it
    ''' only reads the time.
    ''' </summary>
    Private Sub Hora(ajustar As Boolean)
        If relojId = 0 Then
            Avisar("Elige un checador.", True)
            Return
        End If
        Try
            ' The wait cursor is restored in Finally, whether the call succeeds, fails or throws.
            Cursor = Cursors.WaitCursor
            Dim h = If(ajustar, ClienteApi.ChecadoresAjustarHoraReloj(relojId), ClienteApi.ChecadoresHoraReloj(relojId))
            ' A reply without HoraReloj means the clock could not be read. In that case only the
            ' server's Mensaje is shown, as an error.
            If h.HoraReloj.HasValue Then
                ' The message shows the clock's full date and time next to the server's time. It
                ' adds "Hora ajustada." only when Ajustada is set, then any server message.
                Avisar($"{h.Reloj}: el reloj marca {h.HoraReloj.Value:dd/MM/yyyy HH:mm:ss}; el servidor {h.HoraServidor:HH:mm:ss}." &
                       If(h.Ajustada, " Hora ajustada.", "") & If(String.IsNullOrEmpty(h.Mensaje), "", " " & h.Mensaje), False)
            Else
                Avisar("No se pudo leer la hora del checador. " & h.Mensaje, True)
            End If
        Catch ex As Exception
            Avisar(ex.Message, True)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
End Class
