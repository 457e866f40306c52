''' <summary>
''' Usuarios del sistema: la lista sale de /api/usuarios-admin/grid; elegir uno trae sus sucursales
''' con el rol en cada una (cajero, supervisor de caja, gerente) y los almacenes a los que entra.
''' Guardar da de alta (sin id) o cambia el usuario en /api/usuarios-admin/guardar, con su perfil, el
''' empleado ligado y la contrasena (obligatoria al dar de alta; en blanco conserva la que tiene).
''' </summary>
Public Class UsuariosForm
    Inherits Form

    ''' <summary>
    ''' Read-only, single-row selection, so CurrentRow is always the one user whose data fills the
    ''' right-hand panel.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly txtNombre As New TextBox
    Private ReadOnly txtUsuario As New TextBox
    ''' <summary>
    ''' Guardar compares this box with txtConfirmar exactly as typed, with no trimming, so a
    ''' trailing space counts as a mismatch.
    ''' </summary>
    Private ReadOnly txtPassword As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly txtConfirmar As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly cboPerfil As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboEmpleado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True}
    Private ReadOnly chkTodas As New CheckBox With {.Text = "Ve todas las sucursales", .AutoSize = True}
    ''' <summary>
    ''' Guardar copies the check boxes back into sucursales by position: row i of this grid must
    ''' still match sucursales(i) as CargarAccesos added it.
    ''' </summary>
    Private ReadOnly gridSucursales As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly gridAlmacenes As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' Zero marks a user that is not saved yet, so Guardar sends an insert. MostrarSeleccionado
    ''' sets it from the chosen row, and a successful save replaces it with the id the API returns.
    ''' </summary>
    Private usuarioId As Integer
    ''' <summary>
    ''' Holds the branch and warehouse objects loaded for the current usuarioId; Guardar overwrites
    ''' their flags from the grids and sends these same lists back in the save request.
    ''' </summary>
    Private sucursales As New List(Of SucursalRolDTO)
    Private almacenes As New List(Of AlmacenAccesoDTO)

    Public Sub New()
        Text = "Usuarios"
        Width = 1280
        Height = 760
        StartPosition = FormStartPosition.CenterScreen

        grid.SetBounds(20, 20, 520, 680)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Dim datos As New GroupBox With {.Text = "Datos del usuario", .Left = 560, .Top = 14, .Width = 690, .Height = 250}
        UiHelpers.AgregarCampo(datos, "Nombre", 12, 30, txtNombre, 220)
        UiHelpers.AgregarCampo(datos, "Usuario", 12, 64, txtUsuario, 220)
        UiHelpers.AgregarCampo(datos, "Contrasena", 12, 98, txtPassword, 220)
        UiHelpers.AgregarCampo(datos, "Confirmar", 12, 132, txtConfirmar, 220)
        UiHelpers.AgregarCampo(datos, "Perfil", 350, 30, cboPerfil, 220)
        UiHelpers.AgregarCampo(datos, "Empleado", 350, 64, cboEmpleado, 220)
        UiHelpers.AgregarCampo(datos, "Sucursal", 350, 98, cboSucursal, 220)
        chkActivo.SetBounds(112, 170, 100, 24)
        chkTodas.SetBounds(450, 134, 220, 24)
        datos.Controls.AddRange({chkActivo, chkTodas})
        Dim lblSuc As New Label With {.Text = "Sucursales y rol en cada una", .Left = 560, .Top = 272, .Width = 340}
        gridSucursales.SetBounds(560, 294, 400, 320)
        gridSucursales.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Asignada", .HeaderText = "Asignada", .Width = 70})
        gridSucursales.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Nombre", .HeaderText = "Sucursal", .Width = 130, .ReadOnly = True})
        gridSucursales.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Cajero", .HeaderText = "Cajero", .Width = 60})
        gridSucursales.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Supervisor", .HeaderText = "Sup. caja", .Width = 70})
        gridSucursales.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Gerente", .HeaderText = "Gerente", .Width = 60})
        Dim lblAlm As New Label With {.Text = "Almacenes a los que entra", .Left = 970, .Top = 272, .Width = 280}
        gridAlmacenes.SetBounds(970, 294, 280, 320)
        gridAlmacenes.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "Asignada", .HeaderText = "Entra", .Width = 50})
        gridAlmacenes.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Sucursal", .HeaderText = "Sucursal", .Width = 100, .ReadOnly = True})
        gridAlmacenes.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Nombre", .HeaderText = "Almacen", .Width = 120, .ReadOnly = True})
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 560, .Top = 626, .Width = 120, .Height = 34}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 690, .Top = 626, .Width = 120, .Height = 34}
        lblEstado.SetBounds(820, 626, 430, 70)
        Controls.AddRange({grid, datos, lblSuc, gridSucursales, lblAlm, gridAlmacenes, btnNuevo, btnGuardar, lblEstado})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        ' Runs after every rebinding so the id columns stay hidden each time Cargar replaces the
        ' DataSource.
        AddHandler grid.DataBindingComplete, Sub() modNominaUi.OcultarColumnasGrid(grid, {"id", "sucursal_id", "perfil_id", "empleado_id"})
        AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado

        ' CargarCombos must run before Limpiar, which sets cboPerfil.SelectedIndex = 0 and needs
        ' the "(sin perfil)" item to exist. Cargar fills the list with nothing selected, and
        ' Limpiar then leaves the form ready for a new user.
        CargarCombos()
        Cargar()
        Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarCombos()
        cboPerfil.Items.Clear()
        ' Id 0 is the "no profile" choice: Elegir falls back to it, and Guardar sends Nothing as
        ' PerfilId when it is selected.
        cboPerfil.Items.Add(New Opcion(0, "(sin perfil)"))
        Try
            For Each r As DataRow In ClienteApi.ObtenerPerfiles().Rows
                cboPerfil.Items.Add(New Opcion(CInt(r("id")), Convert.ToString(r("codigo")) & " - " & Convert.ToString(r("descripcion"))))
            Next
        Catch ex As Exception
            Avisar("No se pudieron leer los perfiles: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Cargar()
        Try
            ' The handler is detached while rebinding so the new DataSource and ClearSelection do
            ' not fire MostrarSeleccionado and overwrite the panel; the panel changes only when
            ' the user picks a row.
            RemoveHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
            grid.DataSource = ClienteApi.ObtenerUsuariosGrid()
            grid.ClearSelection()
            AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    ''' <summary>Los empleados que se pueden ligar, mas el que ya tiene el usuario.</summary>
    Private Sub CargarEmpleados(empleadoId As Integer, empleado As String)
        ' The user's current employee goes right after "(ninguno)" so it can be chosen even if the
        ' ligable list lacks it; the loop below skips that id so it is not listed twice.
        cboEmpleado.Items.Clear()
        cboEmpleado.Items.Add(New Opcion(0, "(ninguno)"))
        If empleadoId > 0 Then cboEmpleado.Items.Add(New Opcion(empleadoId, empleado))
        Try
            For Each e In ClienteApi.ObtenerEmpleadosLigables()
                If e.Id <> empleadoId Then cboEmpleado.Items.Add(New Opcion(e.Id, e.Descripcion))
            Next
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
        ' Runs even when the API call failed, so the combo still shows the current employee, or
        ' "(ninguno)" for 0.
        Elegir(cboEmpleado, empleadoId)
    End Sub

    Private Sub CargarAccesos(sucursalId As Integer)
        ' Reads the field usuarioId, so callers must set it first; Limpiar sets it to 0 and
        ' MostrarSeleccionado sets it to the chosen user's id before calling.
        sucursales = ClienteApi.ObtenerSucursalesRolesUsuario(usuarioId)
        almacenes = ClienteApi.ObtenerAlmacenesAccesoUsuario(usuarioId)
        gridSucursales.Rows.Clear()
        cboSucursal.Items.Clear()
        ' The "(ninguna)" entry has Id 0, which Guardar sends as a Nothing SucursalId.
        cboSucursal.Items.Add(New Opcion(0, "(ninguna)"))
        For Each s In sucursales
            gridSucursales.Rows.Add(s.Asignada, s.Nombre, s.EsCajero, s.EsSupervisorCaja, s.EsGerente)
            cboSucursal.Items.Add(New Opcion(s.SucursalId, s.Nombre))
        Next
        gridAlmacenes.Rows.Clear()
        For Each a In almacenes
            gridAlmacenes.Rows.Add(a.Asignada, a.Sucursal, a.Nombre)
        Next
        ' Selects the user's main branch, or "(ninguna)" when the id is 0 or is not among the
        ' loaded branches.
        Elegir(cboSucursal, sucursalId)
    End Sub

    Private Sub Limpiar()
        usuarioId = 0
        ' Resetting usuarioId here is what makes the next Guardar create a new user instead of
        ' updating the last one shown.
        txtNombre.Clear() : txtUsuario.Clear() : txtPassword.Clear() : txtConfirmar.Clear()
        chkActivo.Checked = True
        chkTodas.Checked = False
        cboPerfil.SelectedIndex = 0
        Try
            CargarEmpleados(0, "")
            ' If loading fails, Return skips clearing lblEstado so the error from Avisar stays
            ' visible.
            CargarAccesos(0)
        Catch ex As Exception
            Avisar(ex.Message, False)
            Return
        End Try
        lblEstado.Text = ""
        txtNombre.Focus()
    End Sub

    Private Sub MostrarSeleccionado(sender As Object, e As EventArgs)
        ' SelectionChanged also fires when the selection is cleared; with no selected row there is
        ' nothing to show.
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return
        ' The cast works because Cargar binds a DataTable, whose rows reach the grid as
        ' DataRowView.
        Dim r = CType(grid.CurrentRow.DataBoundItem, DataRowView).Row
        ' Must be set before CargarAccesos below, which loads the access lists for this id.
        usuarioId = CInt(r("id"))
        txtNombre.Text = Convert.ToString(r("nombre"))
        txtUsuario.Text = Convert.ToString(r("usuario"))
        txtPassword.Clear() : txtConfirmar.Clear()
        ' The grid sends these flags as text. Only the exact value "Si" checks the box; anything
        ' else, including a null that converts to "", leaves it unchecked.
        chkActivo.Checked = Convert.ToString(r("activo")) = "Si"
        chkTodas.Checked = Convert.ToString(r("todas")) = "Si"
        Elegir(cboPerfil, CInt(r("perfil_id")))
        Try
            CargarEmpleados(CInt(r("empleado_id")), Convert.ToString(r("empleado")))
            ' A null main branch becomes 0, so Elegir selects "(ninguna)".
            CargarAccesos(If(IsDBNull(r("sucursal_id")), 0, CInt(r("sucursal_id"))))
            lblEstado.Text = ""
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Commits any check box still being edited; without this, the last click might not yet be
        ' in Cell.Value when the loops below read it.
        gridSucursales.EndEdit() : gridAlmacenes.EndEdit()
        If txtNombre.Text.Trim() = "" OrElse txtUsuario.Text.Trim() = "" Then
            Avisar("El usuario necesita nombre y nombre de usuario.", False)
            Return
        End If
        ' Only a new user (usuarioId 0) needs a password here. For an existing user both boxes may
        ' stay blank, and the check below still passes.
        If usuarioId = 0 AndAlso txtPassword.Text = "" Then
            Avisar("Captura la contrasena del usuario nuevo.", False)
            Return
        End If
        If txtPassword.Text <> txtConfirmar.Text Then
            Avisar("La contrasena y su confirmacion no coinciden.", False)
            Return
        End If
        ' Walks sucursales by index and reads the grid row at the same position, relying on the
        ' one-row-per-item order built in CargarAccesos.
        For i = 0 To sucursales.Count - 1
            Dim f = gridSucursales.Rows(i)
            sucursales(i).Asignada = CBool(f.Cells("Asignada").Value)
            sucursales(i).EsCajero = CBool(f.Cells("Cajero").Value)
            sucursales(i).EsSupervisorCaja = CBool(f.Cells("Supervisor").Value)
            sucursales(i).EsGerente = CBool(f.Cells("Gerente").Value)
        Next
        For i = 0 To almacenes.Count - 1
            almacenes(i).Asignada = CBool(gridAlmacenes.Rows(i).Cells("Asignada").Value)
        Next
        ' None of the three combos can be left without a selection, because Elegir or Limpiar
        ' always set at least index 0. An Id of 0 becomes Nothing in the DTO below.
        Dim perfil = CType(cboPerfil.SelectedItem, Opcion).Id
        Dim empleado = CType(cboEmpleado.SelectedItem, Opcion).Id
        Dim sucursal = CType(cboSucursal.SelectedItem, Opcion).Id
        Try
            ' The returned id replaces usuarioId, so saving a new user twice updates the same
            ' record instead of inserting another.
            usuarioId = ClienteApi.GuardarUsuario(New UsuarioGuardarDTO With {
                .Id = usuarioId, .Nombre = txtNombre.Text.Trim(), .Usuario = txtUsuario.Text.Trim(), .Password = txtPassword.Text,
                .Activo = chkActivo.Checked, .AccesoTodasSucursales = chkTodas.Checked,
                .PerfilId = If(perfil = 0, CType(Nothing, Integer?), perfil), .EmpleadoId = If(empleado = 0, CType(Nothing, Integer?), empleado),
                .SucursalId = If(sucursal = 0, CType(Nothing, Integer?), sucursal), .Sucursales = sucursales, .Almacenes = almacenes})
            ' The audit entry is written only after GuardarUsuario returns, keyed by the id it
            ' returned and the trimmed login.
            ClienteApi.RegistrarBitacora("GUARDAR", "sis_usuarios", usuarioId.ToString(), txtUsuario.Text.Trim())
            txtPassword.Clear() : txtConfirmar.Clear()
            ' Cargar rebinds with the selection handler detached, so the panel keeps the data just
            ' saved and usuarioId keeps the saved id.
            Cargar()
            Avisar("Usuario guardado.", True)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Shared Sub Elegir(cbo As ComboBox, id As Integer)
        ' Starting at 0 leaves the placeholder item selected when no item has the id. If several
        ' items share the id, the last one wins.
        cbo.SelectedIndex = 0
        For i = 0 To cbo.Items.Count - 1
            If CType(cbo.Items(i), Opcion).Id = id Then cbo.SelectedIndex = i
        Next
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' Combo item that pairs an id with its label; ComboBox shows ToString, so only the label is
    ''' visible while Guardar reads Id.
    ''' </summary>
    Private NotInheritable Class Opcion
        Public ReadOnly Id As Integer
        Private ReadOnly etiqueta As String
        Public Sub New(id As Integer, etiqueta As String)
            Me.Id = id
            Me.etiqueta = etiqueta
        End Sub
        Public Overrides Function ToString() As String
            Return etiqueta
        End Function
    End Class
End Class
