Partial Public Class EnlacesEmpresaForm
    Inherits Form
    ' Catálogo de enlaces: aquí se definen
    ' "cuando se SURTA/emita un documento X hacia la empresa Y, se GENERA en la
    ' empresa Z un documento T hacia la empresa U". NO se crean aquí documentos:
    ' solo se configuran enlaces.

    Private todos As New List(Of EnlaceEmpresaDTO)

    ''' <summary>
    ''' Construir must run before Cargar, because Cargar reads the active-only checkbox and Pintar
    ''' binds the grid; the theme is applied last, once every control has been added.
    ''' </summary>
    Public Sub New()
        Text = "Enlaces entre empresas"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1200, 700)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' --- Filtros ---
        Dim panel As New GroupBox() With {.Text = "Filtros", .Left = 16, .Top = 12, .Width = 1450, .Height = 78, .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right}
        Controls.Add(panel)
        UiHelpers.AgregarCampo(panel, "Buscar", 16, 32, txtBuscar, 250, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        AddHandler txtBuscar.TextChanged, Sub() Pintar()

        chkSoloActivos.SetBounds(380, 30, 130, 24)
        panel.Controls.Add(chkSoloActivos)
        ' The checkbox changes the server query, so it reloads instead of only repainting.
        AddHandler chkSoloActivos.CheckedChanged, Sub() Cargar()

        lblConteo.SetBounds(530, 32, 400, 20)
        panel.Controls.Add(lblConteo)

        ' --- Grilla ---
        grid.SetBounds(16, 100, 1450, 660)
        grid.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)
        AddHandler grid.CellDoubleClick, Sub() Editar()

        ' --- Botones ---
        Dim y = 776
        btnNuevo.SetBounds(16, y, 150, 34)
        btnEditar.SetBounds(176, y, 110, 34)
        btnEliminar.SetBounds(296, y, 180, 34)
        btnPendientes.SetBounds(486, y, 150, 34)
        For Each b In {btnNuevo, btnEditar, btnEliminar, btnPendientes}
            b.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            Controls.Add(b)
        Next
        AddHandler btnNuevo.Click, Sub() Nuevo()
        AddHandler btnEditar.Click, Sub() Editar()
        AddHandler btnEliminar.Click, Sub() Eliminar()
        AddHandler btnPendientes.Click, Sub() AbrirPendientes()

        ' La cola de pendientes se muestra solo con el permiso correspondiente.
        btnPendientes.Visible = Sesion.TienePermiso("sisEnlacesPendientes")
    End Sub

    Private Sub Cargar()
        Try
            ' On failure the list is emptied rather than kept, so after the warning the grid shows
            ' no rows instead of stale ones.
            todos = ClienteApi.ObtenerEnlacesEmpresa(chkSoloActivos.Checked)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            todos = New List(Of EnlaceEmpresaDTO)
        End Try
        Pintar()
    End Sub

    Private Sub Pintar()
        Dim texto = txtBuscar.Text.Trim()
        ' A blank search keeps every link; otherwise Coincide decides for each link.
        Dim filtrados = todos.Where(Function(e) texto.Length = 0 OrElse Coincide(e, texto)).ToList()

        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("nombre", GetType(String))
        tabla.Columns.Add("regla", GetType(String))
        tabla.Columns.Add("modo", GetType(String))
        tabla.Columns.Add("activo", GetType(String))
        For Each e In filtrados
            tabla.Rows.Add(e.Id, e.Nombre, Frase(e), e.Modo,
                If(e.Activo, "Si", "No"))
        Next

        ' A new DataTable is bound on every call, so the grid regenerates its columns and the
        ' headers, weights and hidden id must be set again afterwards.
        grid.DataSource = tabla
        ' id stays in the table only so Seleccionado can find the DTO.
        grid.Columns("id").Visible = False
        grid.Columns("nombre").HeaderText = "Nombre"
        grid.Columns("nombre").FillWeight = 20
        grid.Columns("regla").HeaderText = "Regla"
        grid.Columns("regla").FillWeight = 60
        grid.Columns("modo").HeaderText = "Modo"
        grid.Columns("modo").FillWeight = 10
        grid.Columns("activo").HeaderText = "Activo"
        grid.Columns("activo").FillWeight = 8

        ' With 12 links loaded and 3 matching the search, the label reads 'Mostrando: 3 de 12';
        ' with no search, or when all match, it reads 'Mostrando: 12'.
        lblConteo.Text = If(texto.Length = 0 OrElse filtrados.Count = todos.Count,
            $"Mostrando: {filtrados.Count}",
            $"Mostrando: {filtrados.Count} de {todos.Count}")
    End Sub

    Private Shared Function Coincide(e As EnlaceEmpresaDTO, texto As String) As Boolean
        ' The match is case-insensitive and substring-based over the name plus the rule sentence,
        ' so a company or document-type name that appears in the rule also matches.
        Dim t = texto.ToLowerInvariant()
        Return (e.Nombre & " " & Frase(e)).ToLowerInvariant().Contains(t)
    End Function

    Public Shared Function Frase(e As EnlaceEmpresaDTO) As String
        Return $"Cuando {e.EmpresaOrigenNombre} emita {e.TipoOrigenNombre} " &
               $"a {e.ContraparteOrigenNombre}  ->  genera en {e.EmpresaDestinoNombre} " &
               $"un {e.TipoDestinoNombre} a nombre de {e.ContraparteDestinoNombre}"
    End Function

    Private Function Seleccionado() As EnlaceEmpresaDTO
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return Nothing
        Dim id = CInt(grid.CurrentRow.Cells("id").Value)
        Return todos.FirstOrDefault(Function(x) x.Id = id)
    End Function

    Private Sub Nuevo()
        ' Passing Nothing opens the wizard for a new link; the list reloads only when the wizard
        ' closes with OK.
        Using f As New AsistenteEnlaceForm(Nothing)
            If f.ShowDialog(Me) = DialogResult.OK Then Cargar()
        End Using
    End Sub

    Private Sub Editar()
        Dim e = Seleccionado()
        If e Is Nothing Then Return
        Using f As New AsistenteEnlaceForm(e)
            If f.ShowDialog(Me) = DialogResult.OK Then Cargar()
        End Using
    End Sub

    Private Sub Eliminar()
        Dim e = Seleccionado()
        If e Is Nothing Then Return
        ' No is the default button, so pressing Enter does not delete.
        If MessageBox.Show(
               "Se va a eliminar (o desactivar, si ya generó documentos) este enlace:" &
               Environment.NewLine & Environment.NewLine &
               Frase(e) & Environment.NewLine & Environment.NewLine &
               "¿Continuar?", Text,
               MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
               MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ClienteApi.EliminarEnlaceEmpresa(e.Id)
            ' The list reloads only after a successful call; on an exception the grid keeps its
            ' current rows.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AbrirPendientes()
        ' The pending form is constructed, and runs its own load, before the permission helper
        ' receives it.
        SesionUI.AbrirFormularioConPermiso("sisEnlacesPendientes", New EnlacesPendientesForm(), Me)
    End Sub
End Class
