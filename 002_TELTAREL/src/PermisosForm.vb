''' <summary>
''' Permisos por usuario: se elige la cuenta y se ven las pantallas con lo que puede abrir (lo suyo
''' propio y, donde no tiene, lo de su perfil; /api/permisos/usuario/{id}). Guardar manda todas las
''' casillas a /api/permisos/usuario/guardar, que guarda solo lo que difiere del perfil.
''' </summary>
Public Class PermisosForm
    Inherits Form

    ''' <summary>
    ''' Each item's value is the user's id and its text is the computed "etiqueta" column.
    ''' </summary>
    Private ReadOnly cboUsuario As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly gridPermisos As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    ''' <summary>
    ''' This is the table bound to the grid for the chosen user. It stays Nothing until the first
    ''' successful load, which `Guardar` requires.
    ''' </summary>
    Private pantallas As DataTable

    Public Sub New()
        Text = "Permisos por usuario"
        Width = 900
        Height = 720
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Usuario", 20, 18, cboUsuario, 300)
        UiHelpers.AgregarCampo(Me, "Buscar pantalla", 440, 18, txtFiltro, 250)
        PerfilesForm.ConfigurarGridPermisos(gridPermisos)
        gridPermisos.SetBounds(20, 52, 850, 560)
        gridPermisos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 20, .Top = 624, .Width = 120, .Height = 34,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        lblEstado.SetBounds(150, 620, 720, 50)
        lblEstado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({gridPermisos, btnGuardar, lblEstado})
        AddHandler btnGuardar.Click, AddressOf Guardar
        ' The lambda reads `pantallas` each time it runs, so it filters the table of the user
        ' currently loaded.
        AddHandler txtFiltro.TextChanged, Sub() PerfilesForm.FiltrarPermisos(gridPermisos, pantallas, txtFiltro.Text)

        Try
            Dim usuarios = ClienteApi.BuscarUsuarios("")
            ' `DisplayMember` and `ValueMember` are set before `DataSource` so the binding uses
            ' them from the start.
            cboUsuario.DisplayMember = "etiqueta"
            cboUsuario.ValueMember = "id"
            ' This expression column builds "nombre (usuario)" for each row of the returned table.
            usuarios.Columns.Add("etiqueta", GetType(String), "nombre + ' (' + usuario + ')'")
            cboUsuario.DataSource = usuarios
            ' Binding selects the first user. Resetting the index to -1 makes the form open with
            ' nobody chosen.
            cboUsuario.SelectedIndex = -1
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
        ' The handler is attached after the binding and the -1 reset, so neither one loads
        ' permissions.
        AddHandler cboUsuario.SelectedIndexChanged, Sub() CargarPermisos()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Function UsuarioElegido() As Integer
        ' Returns 0 when nobody is chosen, and both callers treat 0 as "no user".
        If cboUsuario.SelectedIndex < 0 OrElse cboUsuario.SelectedValue Is Nothing Then Return 0
        Return Convert.ToInt32(cboUsuario.SelectedValue)
    End Function

    Private Sub CargarPermisos()
        Dim id = UsuarioElegido()
        ' With no user, the grid keeps whatever it showed before.
        If id = 0 Then Return
        Try
            pantallas = ClienteApi.ObtenerPermisosDeUsuario(id)
            gridPermisos.DataSource = pantallas
            ' The new table starts unfiltered, so the current search text is applied to it again.
            PerfilesForm.FiltrarPermisos(gridPermisos, pantallas, txtFiltro.Text)
            lblEstado.Text = ""
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim id = UsuarioElegido()
        If id = 0 OrElse pantallas Is Nothing Then
            Avisar("Elige el usuario cuyos permisos quieres guardar.", False)
            Return
        End If
        Try
            ' Every row is sent, including those hidden by the search, each with its checkbox as
            ' it stands.
            ClienteApi.GuardarPermisosUsuario(id, PerfilesForm.PermisosDe(gridPermisos, pantallas))
            ClienteApi.RegistrarBitacora("GUARDAR", "sis_permisos", id.ToString(), cboUsuario.Text)
            ' Reloading from the server shows the permissions as they were stored.
            CargarPermisos()
            Avisar("Permisos guardados.", True)
        Catch ex As Exception
            Avisar("No se pudieron guardar: " & ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
