''' <summary>
''' Vacaciones y permisos de los empleados, una pestaña cada uno. Se registra el periodo del
''' empleado (dias gozadas, pagadas o prima; el tipo de permiso con o sin goce) y la lista de la
''' sucursal permite cancelar con motivo y, en vacaciones, marcarlas tomadas o pagadas
''' (/api/nomina/vacaciones y /api/nomina/permisos).
''' </summary>
Public Class VacacionesPermisosForm
    Inherits Form

    Private ReadOnly pestanas As New TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado", .Dock = DockStyle.Bottom, .Height = 34}
    ''' <summary>
    ''' Unlike cboEstado, this combo is not a drop-down list, so its style is left to the module
    ''' helpers that fill it.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox With {.Name = "cboSucursal"}
    Private ReadOnly cboEstado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' One Captura per tab. Registrar and Cancelar tell the tabs apart by reference (c Is vac), and
    ''' the name suffix is what Construir uses for button names.
    ''' </summary>
    Private ReadOnly vac As New Captura("Vacacion")
    Private ReadOnly per As New Captura("Permiso")
    ''' <summary>
    ''' Sits only in the Vacaciones tab and is sent as Monto with every vacation, whatever its Tipo.
    ''' </summary>
    Private ReadOnly nudMonto As New NumericUpDown With {.Name = "nudMonto", .Maximum = 1000000, .DecimalPlaces = 2}
    ''' <summary>
    ''' Items in per.Tipo are added in this list's order, so per.Tipo.SelectedIndex indexes straight
    ''' into it in Registrar.
    ''' </summary>
    Private tiposPermiso As List(Of TipoPermisoDTO)
    ''' <summary>
    ''' True while the constructor fills the combos, so their change events do not start loads
    ''' halfway; it is cleared just before the first explicit load.
    ''' </summary>
    Private cargando As Boolean = True

    ''' <summary>Los controles de una pestaña: las dos tienen la misma captura y lista.</summary>
    Private NotInheritable Class Captura
        Public ReadOnly Empleado As New ComboBox
        Public ReadOnly Tipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        Public ReadOnly Desde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
        Public ReadOnly Hasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
        Public ReadOnly Observaciones As New TextBox
        Public ReadOnly Grid As New DataGridView
        Public Sub New(nombre As String)
            ' Construir strips the first four characters of Grid.Name ("grid") to name its
            ' buttons, e.g. "gridVacacion" gives "bGuardarVacacion".
            Empleado.Name = "cboEmpleado" & nombre
            Tipo.Name = "cboTipo" & nombre
            Desde.Name = "dtpDesde" & nombre
            Hasta.Name = "dtpHasta" & nombre
            Observaciones.Name = "txtObservaciones" & nombre
            Grid.Name = "grid" & nombre
        End Sub
    End Class

    Public Sub New()
        Text = "Vacaciones y permisos"
        Width = 1150
        Height = 680
        StartPosition = FormStartPosition.CenterScreen

        Dim arriba As New Panel With {.Dock = DockStyle.Top, .Height = 44}
        UiHelpers.AgregarCampo(arriba, "Sucursal", 12, 12, cboSucursal, 240)
        UiHelpers.AgregarCampo(arriba, "Estado", 380, 12, cboEstado, 130)
        cboEstado.Items.AddRange({"ACTIVO", "CANCELADO", "TODOS"})
        cboEstado.SelectedIndex = 0
        Controls.Add(pestanas)
        Controls.Add(arriba)
        Controls.Add(lblEstado)

        Dim tabVac = UiHelpers.NuevaPestana(pestanas, "Vacaciones")
        Construir(tabVac, vac)
        UiHelpers.AgregarCampo(tabVac, "Monto", 12, 148, nudMonto, 120, 24, 100)
        vac.Tipo.Items.AddRange({"GOZADAS", "PAGADAS", "PRIMA"})
        vac.Tipo.SelectedIndex = 0
        Dim btnTomada As New Button With {.Text = "Marcar tomada", .Name = "bTomada", .Left = 560, .Top = 180, .Width = 140, .Height = 32}
        Dim btnPagada As New Button With {.Text = "Marcar pagada", .Name = "bPagada", .Left = 708, .Top = 180, .Width = 140, .Height = 32}
        tabVac.Controls.AddRange({btnTomada, btnPagada})
        ' True marks the vacation as taken and False as paid; both act on the row chosen in the
        ' vacation grid.
        AddHandler btnTomada.Click, Sub() Marcar(True)
        AddHandler btnPagada.Click, Sub() Marcar(False)

        Construir(UiHelpers.NuevaPestana(pestanas, "Permisos"), per)

        ' In a single-line If, both statements after Then depend on the condition: a branch change
        ' reloads the employees and then the lists, and neither runs while cargando is True.
        AddHandler cboSucursal.SelectedIndexChanged, Sub() If Not cargando Then CargarEmpleados() : Cargar()
        AddHandler cboEstado.SelectedIndexChanged, Sub() If Not cargando Then Cargar()
        Try
            modNominaUi.PoblarComboSucursales(cboSucursal, True)
            ' Choosing the session branch would fire SelectedIndexChanged, but cargando is still
            ' True, so the load waits for the calls below.
            modNominaUi.SeleccionarSucursalDeSesion(cboSucursal)
            tiposPermiso = ClienteApi.NominaTiposPermiso()
            For Each t In tiposPermiso
                ' The text shows whether the type is with or without pay; Registrar sends the
                ' Codigo and ConGoce from tiposPermiso, not this text.
                per.Tipo.Items.Add(t.Descripcion & If(t.ConGoce, " (con goce)", " (sin goce)"))
            Next
            If per.Tipo.Items.Count > 0 Then per.Tipo.SelectedIndex = 0
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
        cargando = False
        CargarEmpleados()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir(tab As TabPage, c As Captura)
        UiHelpers.AgregarCampo(tab, "Empleado", 12, 12, c.Empleado, 300, 24, 100)
        UiHelpers.AgregarCampo(tab, "Tipo", 12, 46, c.Tipo, 220, 24, 100)
        UiHelpers.AgregarCampo(tab, "Desde", 12, 80, c.Desde, 120, 24, 100)
        UiHelpers.AgregarCampo(tab, "Hasta", 260, 80, c.Hasta, 120, 24, 60)
        UiHelpers.AgregarCampo(tab, "Observaciones", 12, 114, c.Observaciones, 500, 24, 100)
        Dim btnGuardar As New Button With {.Text = "Registrar", .Name = "bGuardar" & c.Grid.Name.Substring(4), .Left = 12, .Top = 180, .Width = 130, .Height = 32}
        Dim btnCancelar As New Button With {.Text = "Cancelar elegido", .Name = "bCancelar" & c.Grid.Name.Substring(4), .Left = 400, .Top = 180, .Width = 150, .Height = 32}
        modNominaUi.PrepararGrid(c.Grid)
        c.Grid.SetBounds(12, 220, 1100, 320)
        tab.Controls.AddRange({btnGuardar, btnCancelar, c.Grid})
        AddHandler btnGuardar.Click, Sub() Registrar(c)
        AddHandler btnCancelar.Click, Sub() Cancelar(c)
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    Private Sub CargarEmpleados()
        Try
            ' Both tabs share one employee list for the selected branch, so changing the branch
            ' refreshes both combos together.
            Dim empleados = ClienteApi.NominaEmpleados(modNominaUi.IdSeleccionado(cboSucursal))
            modNominaUi.PoblarComboDe(vac.Empleado, empleados, "id", "empleado", "(Elige)")
            modNominaUi.PoblarComboDe(per.Empleado, empleados, "id", "empleado", "(Elige)")
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Cargar()
        Try
            Dim sucursal = modNominaUi.IdSeleccionado(cboSucursal)
            vac.Grid.DataSource = ClienteApi.NominaVacaciones(0, sucursal, cboEstado.Text)
            per.Grid.DataSource = ClienteApi.NominaPermisos(0, sucursal, cboEstado.Text)
            For Each g In {vac.Grid, per.Grid}
                ' Runs after each rebinding so the id and flag columns are kept out of the column
                ' chooser for both grids.
                SelectorColumnasGrid.NuncaOfrecer(g, {"id", "empleado_id", "sucursal_id", "tipo", "tomada", "pagada", "usuario_id", "con_goce_sueldo"})
            Next
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Registrar(c As Captura)
        Dim empleadoId = modNominaUi.IdSeleccionado(c.Empleado)
        If empleadoId <= 0 Then
            Avisar("Elige al empleado.", True)
            Return
        End If
        ' Only the dates are compared, so a one-day period (Desde equal to Hasta) is accepted.
        If c.Hasta.Value.Date < c.Desde.Value.Date Then
            Avisar("La fecha final no puede ser anterior a la inicial.", True)
            Return
        End If
        ' Only permisos need this check; the vacation Tipo combo gets index 0 in the constructor.
        If c Is per AndAlso per.Tipo.SelectedIndex < 0 Then
            Avisar("Elige el tipo de permiso.", True)
            Return
        End If
        Dim sucursal = modNominaUi.IdSeleccionado(cboSucursal)
        Try
            Dim em = ClienteApi.NominaEmpleado(empleadoId)
            ' The employee's own branch wins over the filter combo; the combo's branch is used
            ' only when the employee record has none.
            If em IsNot Nothing AndAlso em.SucursalId.HasValue Then sucursal = em.SucursalId.Value
            ' The count includes both ends: from the 3rd to the 5th, the difference is 2 days,
            ' plus 1 gives 3.
            Dim dias = CInt((c.Hasta.Value.Date - c.Desde.Value.Date).TotalDays) + 1
            If c Is vac Then
                ClienteApi.NominaCrearVacacion(New VacacionEmpleadoDTO With {.EmpleadoId = empleadoId, .SucursalId = sucursal,
                    .FechaInicio = c.Desde.Value.Date, .FechaFin = c.Hasta.Value.Date, .Dias = dias, .Tipo = vac.Tipo.Text,
                    .Monto = nudMonto.Value, .Observaciones = c.Observaciones.Text.Trim()})
            Else
                Dim tipo = tiposPermiso(per.Tipo.SelectedIndex)
                ClienteApi.NominaCrearPermiso(New PermisoEmpleadoDTO With {.EmpleadoId = empleadoId, .SucursalId = sucursal,
                    .Tipo = tipo.Codigo, .ConGoceSueldo = tipo.ConGoce, .FechaInicio = c.Desde.Value.Date, .FechaFin = c.Hasta.Value.Date,
                    .Dias = dias, .Observaciones = c.Observaciones.Text.Trim()})
            End If
            c.Observaciones.Clear()
            Cargar()
            ' The message takes the employee's name from the combo text and the inclusive day
            ' count computed above.
            Avisar(If(c Is vac, "Vacaciones", "Permiso") & $" de {c.Empleado.Text} registrado: {dias} dia(s).", False)
        Catch ex As Exception
            Avisar("No se pudo registrar: " & ex.Message, True)
        End Try
    End Sub

    Private Shared Function IdElegido(g As DataGridView) As Integer
        ' Returns 0 when no row is selected; Cancelar and Marcar both treat 0 as "nothing chosen".
        If g.CurrentRow Is Nothing OrElse g.SelectedRows.Count = 0 Then Return 0
        ' Reads the "id" cell, which stays in the grid even though Cargar hides it from the column
        ' chooser.
        Return Convert.ToInt32(g.CurrentRow.Cells("id").Value)
    End Function

    Private Sub Cancelar(c As Captura)
        Dim id = IdElegido(c.Grid)
        If id = 0 Then
            Avisar("Elige el renglon que vas a cancelar.", True)
            Return
        End If
        ' An empty answer stops the cancellation below, so every cancellation sent to the API
        ' carries a reason.
        Dim motivo = modNominaUi.PedirTexto(Me, Text, "Motivo de la cancelacion")
        If motivo = "" Then
            Avisar("La cancelacion necesita su motivo.", True)
            Return
        End If
        Try
            ' Single-line If…Else: the vacation endpoint for the Vacaciones tab, the permit
            ' endpoint otherwise.
            If c Is vac Then ClienteApi.NominaCancelarVacacion(id, motivo) Else ClienteApi.NominaCancelarPermiso(id, motivo)
            Cargar()
            Avisar("Cancelado.", False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Marcar(comoTomada As Boolean)
        ' Always reads the vacation grid, because only the Vacaciones tab has these buttons.
        Dim id = IdElegido(vac.Grid)
        If id = 0 Then
            Avisar("Elige las vacaciones.", True)
            Return
        End If
        Try
            ClienteApi.NominaMarcarVacacion(id, comoTomada)
            Cargar()
            Avisar(If(comoTomada, "Marcadas como tomadas.", "Marcadas como pagadas."), False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub
End Class
