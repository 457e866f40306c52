''' <summary>
''' Perfiles de acceso: cada uno con su codigo, descripcion, pantalla de inicio, si es administrador y
''' las pantallas que puede abrir. La lista sale de /api/perfiles y las pantallas de
''' /api/perfiles/{id}/formularios; Guardar da de alta (sin id) o cambia el perfil con sus permisos en
''' /api/perfiles/guardar. Un codigo repetido lo avisa el servidor y no se guarda.
''' </summary>
Public Class PerfilesForm
    Inherits Form

    ''' <summary>
    ''' The profile list is read-only, with one row selectable at a time, so `MostrarSeleccionado`
    ''' always fills the editor from exactly one profile row.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtDescripcion As New TextBox
    Private ReadOnly cboInicio As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkAdministrador As New CheckBox With {.Text = "Administrador", .AutoSize = True}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True, .AutoSize = True}
    Private ReadOnly txtFiltro As New TextBox
    ''' <summary>
    ''' The grid stays editable so the "permiso" checkbox can be ticked. `ConfigurarGridPermisos`
    ''' marks the other columns read-only.
    ''' </summary>
    Private ReadOnly gridPermisos As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' A value of 0 means a new profile: `Limpiar` resets it to 0 and `Guardar` sends it as `Id`.
    ''' After a successful save it holds the server's id, so a second Guardar changes that profile
    ''' instead of adding another.
    ''' </summary>
    Private perfilId As Integer
    ''' <summary>
    ''' This is the screen table currently bound to `gridPermisos`. It stays Nothing if loading
    ''' fails, and `Guardar` then does nothing.
    ''' </summary>
    Private pantallas As DataTable

    Public Sub New()
        Text = "Perfiles"
        Width = 1200
        Height = 740
        StartPosition = FormStartPosition.CenterScreen

        grid.SetBounds(20, 20, 420, 660)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Dim datos As New GroupBox With {.Text = "Datos del perfil", .Left = 460, .Top = 14, .Width = 710, .Height = 130}
        UiHelpers.AgregarCampo(datos, "Codigo", 12, 30, txtCodigo, 180)
        UiHelpers.AgregarCampo(datos, "Descripcion", 12, 64, txtDescripcion, 250)
        UiHelpers.AgregarCampo(datos, "Pantalla de inicio", 12, 98, cboInicio, 250)
        chkAdministrador.SetBounds(420, 28, 150, 24)
        chkActivo.SetBounds(420, 62, 100, 24)
        datos.Controls.AddRange({chkAdministrador, chkActivo})
        UiHelpers.AgregarCampo(Me, "Buscar pantalla", 460, 158, txtFiltro, 250)
        ConfigurarGridPermisos(gridPermisos)
        gridPermisos.SetBounds(460, 188, 710, 430)
        gridPermisos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 460, .Top = 630, .Width = 120, .Height = 34}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 590, .Top = 630, .Width = 120, .Height = 34}
        lblEstado.SetBounds(720, 626, 450, 60)
        For Each b In {btnNuevo, btnGuardar}
            b.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
        Controls.AddRange({grid, datos, gridPermisos, btnNuevo, btnGuardar, lblEstado})
        ' These items must exist before `Limpiar` sets `SelectedIndex = 0`, which selects the
        ' leading empty entry.
        cboInicio.Items.AddRange({"", "PUNTO_VENTA", "SUPERVISOR_TOUCH", "ALMACEN"})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        ' The id column stays in the data for `MostrarSeleccionado` but is hidden again each time
        ' a binding completes.
        AddHandler grid.DataBindingComplete, Sub() modNominaUi.OcultarColumnasGrid(grid, {"id"})
        AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
        ' The lambda reads the `pantallas` field when the text changes, so it filters whichever
        ' table is loaded at that moment.
        AddHandler txtFiltro.TextChanged, Sub() FiltrarPermisos(gridPermisos, pantallas, txtFiltro.Text)

        ' `Cargar` runs before `Limpiar`, so the form opens with the list loaded, no row selected
        ' and the editor set for a new profile.
        Cargar()
        Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>Las columnas de un grid de pantallas con su casilla de permiso (lo usan perfiles y permisos).</summary>
    Friend Shared Sub ConfigurarGridPermisos(g As DataGridView)
        g.AutoGenerateColumns = False
        g.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "permiso", .DataPropertyName = "permiso", .HeaderText = "Puede abrir", .Width = 80})
        g.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "modulo", .DataPropertyName = "modulo", .HeaderText = "Modulo", .Width = 130, .ReadOnly = True})
        g.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "formulario", .DataPropertyName = "formulario", .HeaderText = "Pantalla", .Width = 200, .ReadOnly = True})
        g.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "descripcion", .DataPropertyName = "descripcion", .HeaderText = "Descripcion", .Width = 280, .ReadOnly = True})
    End Sub

    ''' <summary>Muestra solo las pantallas cuyo modulo, nombre o descripcion llevan el texto.</summary>
    Friend Shared Sub FiltrarPermisos(g As DataGridView, tabla As DataTable, texto As String)
        If tabla Is Nothing Then Return
        ' Values go into a `DataView` `RowFilter` `LIKE`. Quotes are doubled, and `[`, `%` and `*`
        ' are wrapped in brackets so they match literally. For example, "50%" becomes `LIKE
        ' '%50[%]%'`.
        Dim t = texto.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        ' An empty or blank text clears the filter and shows every screen again.
        tabla.DefaultView.RowFilter = If(t = "", "", $"modulo LIKE '%{t}%' OR formulario LIKE '%{t}%' OR descripcion LIKE '%{t}%'")
    End Sub

    ''' <summary>Cada pantalla con la casilla como quedo (las filtradas tambien).</summary>
    Friend Shared Function PermisosDe(g As DataGridView, tabla As DataTable) As List(Of PermisoFormularioInfo)
        ' `EndEdit` commits a checkbox still being edited, so its last click reaches the `DataRow`
        ' before it is read.
        g.EndEdit()
        ' This iterates the table's rows, not its filtered `DefaultView`, so hidden screens keep
        ' and send their checkbox value. A `DBNull` permiso counts as False.
        Return tabla.Rows.Cast(Of DataRow)().Select(Function(r) New PermisoFormularioInfo With {
            .FormularioId = Convert.ToInt32(r("formulario_id")), .Permiso = Not IsDBNull(r("permiso")) AndAlso Convert.ToBoolean(r("permiso"))}).ToList()
    End Function

    Private Sub Cargar()
        Try
            ' The handler is detached while the data source is replaced and the selection cleared.
            ' Otherwise rebinding could select the first row and overwrite what is in the editor.
            RemoveHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
            grid.DataSource = ClienteApi.ObtenerPerfiles()
            grid.ClearSelection()
            AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub CargarPantallas()
        ' The screen list comes from the current `perfilId`; `Limpiar` calls this with 0.
        pantallas = ClienteApi.ObtenerFormulariosDePerfil(perfilId)
        gridPermisos.DataSource = pantallas
        ' The current search text is reapplied, because the new table starts with no `RowFilter`.
        FiltrarPermisos(gridPermisos, pantallas, txtFiltro.Text)
    End Sub

    Private Sub Limpiar()
        perfilId = 0
        txtCodigo.Clear() : txtDescripcion.Clear()
        cboInicio.SelectedIndex = 0
        chkAdministrador.Checked = False
        chkActivo.Checked = True
        Try
            CargarPantallas()
            lblEstado.Text = ""
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
        txtCodigo.Focus()
    End Sub

    Private Sub MostrarSeleccionado(sender As Object, e As EventArgs)
        ' After `ClearSelection`, `CurrentRow` can still be set while no row is selected. Both
        ' checks are needed to ignore that state.
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return
        Dim r = CType(grid.CurrentRow.DataBoundItem, DataRowView).Row
        perfilId = CInt(r("id"))
        txtCodigo.Text = Convert.ToString(r("codigo"))
        txtDescripcion.Text = Convert.ToString(r("descripcion"))
        Dim inicio = Convert.ToString(r("pantalla_inicio"))
        ' A start screen outside the fixed list is added so the DropDownList can select it. Added
        ' items stay in the combo afterwards.
        If Not cboInicio.Items.Contains(inicio) Then cboInicio.Items.Add(inicio)
        cboInicio.SelectedItem = inicio
        ' The flags arrive as text, and only "Si" ticks the checkbox.
        chkAdministrador.Checked = Convert.ToString(r("es_administrador")) = "Si"
        chkActivo.Checked = Convert.ToString(r("activo")) = "Si"
        Try
            CargarPantallas()
            lblEstado.Text = ""
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If txtCodigo.Text.Trim() = "" OrElse txtDescripcion.Text.Trim() = "" Then
            Avisar("El perfil necesita codigo y descripcion.", False)
            Return
        End If
        ' This is Nothing only when loading the screens failed; Guardar then returns without a
        ' message.
        If pantallas Is Nothing Then Return
        Try
            Dim r = ClienteApi.GuardarPerfil(New GuardarPerfilRequestDTO With {
                .Id = perfilId, .Codigo = txtCodigo.Text.Trim(), .Descripcion = txtDescripcion.Text.Trim(), .PantallaInicio = cboInicio.Text.Trim(),
                .EsAdministrador = chkAdministrador.Checked, .Activo = chkActivo.Checked, .Permisos = PermisosDe(gridPermisos, pantallas)})
            ' A Nothing reply is reported the same way as a duplicate code, and nothing else
            ' changes.
            If r Is Nothing OrElse r.Duplicado Then
                Avisar($"Ya hay un perfil con el codigo {txtCodigo.Text.Trim()}.", False)
                Return
            End If
            perfilId = r.Id
            ClienteApi.RegistrarBitacora("GUARDAR", "sis_perfiles", perfilId.ToString(), txtCodigo.Text.Trim())
            ' The list is reloaded so it shows the saved profile, while the editor keeps the saved
            ' values.
            Cargar()
            Avisar("Perfil guardado.", True)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
