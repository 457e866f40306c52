Public Class SitiosSincronizacionForm

    ''' <summary>
    ''' Last list fetched by Cargar. Pintar filters it and Seleccionado looks grid rows up in it, so
    ''' it is stale until the next Cargar.
    ''' </summary>
    Private todos As New List(Of SitioSyncDTO)

    Public Sub New()
        Text = "Sitios de sincronizacion"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1200, 720)
        StartPosition = FormStartPosition.CenterScreen

        ' Construir must run before Cargar, because Cargar writes into the controls and Pintar
        ' names the grid columns. The theme is applied last, once every control exists.
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' --- Bloque 1: esta instalacion ---
        Dim grpIdentidad As New GroupBox With {.Text = "Esta instalacion", .Left = 16, .Top = 12, .Width = 720, .Height = 150, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Controls.Add(grpIdentidad)

        lblIdentidad.SetBounds(16, 24, 680, 22)
        grpIdentidad.Controls.Add(lblIdentidad)

        UiHelpers.AgregarCampo(grpIdentidad, "Codigo", 16, 58, txtCodigo, 140, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(grpIdentidad, "Nombre", 300, 58, txtNombre, 300, 24, UiHelpers.AnchoLabelEstandar)

        cboRol.Items.AddRange(New Object() {"Central (recibe)", "Sucursal (marca al central)"})
        ' Index 0 is set before the handler below is attached, so it does not run
        ' RefrescarSegunRol here. Cargar calls that explicitly later.
        cboRol.SelectedIndex = 0
        UiHelpers.AgregarCampo(grpIdentidad, "Papel", 16, 96, cboRol, 200, 24, UiHelpers.AnchoLabelEstandar)
        AddHandler cboRol.SelectedIndexChanged, Sub() RefrescarSegunRol()

        UiHelpers.AgregarCampo(grpIdentidad, "Bloque", 336, 96, numBloque, 60, 24, UiHelpers.AnchoLabelCompacto)

        btnDeclarar.SetBounds(480, 94, 210, 28)
        grpIdentidad.Controls.Add(btnDeclarar)
        AddHandler btnDeclarar.Click, Sub() Declarar()

        ' --- Bloque 2: enlace con el central ---
        grpCentral.SetBounds(752, 12, 714, 150)
        grpCentral.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpCentral)

        UiHelpers.AgregarCampo(grpCentral, "Direccion", 16, 34, txtUrl, 480, 24, UiHelpers.AnchoLabelEstandar)
        TextoGuia.Poner(txtUrl, "https://central.miempresa.example:5001")
        UiHelpers.AgregarCampo(grpCentral, "Token", 16, 72, txtToken, 480, 24, UiHelpers.AnchoLabelEstandar)
        txtToken.UseSystemPasswordChar = True

        btnGuardarCentral.SetBounds(16, 108, 150, 28)
        btnProbar.SetBounds(176, 108, 150, 28)
        btnAdoptar.SetBounds(336, 108, 230, 28)
        grpCentral.Controls.AddRange({btnGuardarCentral, btnProbar, btnAdoptar})
        AddHandler btnGuardarCentral.Click, Sub() GuardarCentral()
        AddHandler btnProbar.Click, Sub() Probar()
        AddHandler btnAdoptar.Click, Sub() Adoptar()

        ' --- Bloque 3: parque ---
        Dim grpBuscar As New GroupBox With {.Text = "Sitios registrados", .Left = 16, .Top = 174, .Width = 1450, .Height = 70, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpBuscar)
        UiHelpers.AgregarCampo(grpBuscar, "Buscar", 16, 28, txtBuscar, 260, 24, UiHelpers.AnchoLabelEstandar)
        AddHandler txtBuscar.TextChanged, Sub() Pintar()

        grid.SetBounds(16, 254, 1450, 500)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Read-only, single full-row selection, so CurrentRow always stands for one whole site
        ' when Seleccionado reads its code.
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)

        ' The grid ends at 254 + 500 = 754, so the button row sits just below it. Bottom anchoring
        ' moves the buttons as the grid stretches.
        Dim top As Integer = 770
        btnRegistrar.SetBounds(16, top, 220, 34)
        btnEliminar.SetBounds(246, top, 150, 34)
        btnReiniciar.SetBounds(406, top, 220, 34)
        btnEstado.SetBounds(636, top, 150, 34)
        For Each b In {btnRegistrar, btnEliminar, btnReiniciar, btnEstado}
            b.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            Controls.Add(b)
        Next
        AddHandler btnRegistrar.Click, Sub() Registrar()
        AddHandler btnEliminar.Click, Sub() Eliminar()
        AddHandler btnReiniciar.Click, Sub() Reiniciar()
        AddHandler btnEstado.Click, Sub() SesionUI.AbrirFormularioConPermiso("sisEstadoSincronizacion", New EstadoSincronizacionForm(), Me)
    End Sub

    ''' <summary>Un central no elige bloque: le toca el 0 sin mas. Una sucursal si.</summary>
    Private Sub RefrescarSegunRol()
        ' Index 0 is "Central (recibe)" and index 1 the branch entry, in the order the items were
        ' added in Construir.
        Dim esCentral As Boolean = cboRol.SelectedIndex = 0
        numBloque.Enabled = Not esCentral
        ' A central is forced to block 0. A branch showing 0 is bumped to 1, and any other branch
        ' value is kept, e.g. switching to branch with 3 leaves 3.
        If esCentral Then numBloque.Value = 0 Else If numBloque.Value = 0 Then numBloque.Value = 1
        ' A central has no central to link to, so the link fields and buttons are disabled.
        grpCentral.Enabled = Not esCentral
    End Sub

    Private Sub Cargar()
        Try
            ' On failure the warning is shown and the form continues with an empty list. The
            ' identity label then reports the installation as undeclared, and the grid is empty.
            todos = ClienteApi.ObtenerSitiosSincronizacion()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            todos = New List(Of SitioSyncDTO)
        End Try

        ' The first entry flagged local is taken as this installation.
        Dim yo = todos.FirstOrDefault(Function(s) s.EsLocal)
        If yo Is Nothing Then
            lblIdentidad.Text = "Esta instalacion todavia NO esta declarada como sitio: la sincronizacion esta apagada."
            lblIdentidad.ForeColor = Color.DimGray
        Else
            lblIdentidad.Text = $"Soy {yo.Codigo} - {yo.Nombre}" & If(yo.EsCentral, "  (CENTRAL)", $"  (sucursal, bloque {yo.BloqueId})")
            lblIdentidad.ForeColor = Color.DarkGreen
            txtCodigo.Text = yo.Codigo
            txtNombre.Text = yo.Nombre
            ' Changing the index fires RefrescarSegunRol, which may adjust the block. The next
            ' line then overwrites it with the server's value.
            cboRol.SelectedIndex = If(yo.EsCentral, 0, 1)
            numBloque.Value = yo.BloqueId
        End If

        ' Si yo no soy el central pero existe el central, lo precargamos
        Dim central = todos.FirstOrDefault(Function(s) s.EsCentral AndAlso Not s.EsLocal)
        If central IsNot Nothing Then txtUrl.Text = central.UrlCentral

        ' Solo se registran sitios remotos desde un central o antes de declararse
        btnRegistrar.Visible = yo Is Nothing OrElse yo.EsCentral

        ' Re-applied after loading. If the server reports a branch with block 0, the box shows 1
        ' from here on.
        RefrescarSegunRol()
        Pintar()
    End Sub

    Private Sub Pintar()
        ' An empty term shows every site. Otherwise matching is case-insensitive over code and
        ' name joined by a space, so "SUC2" plus "Norte" matches the term "2 nor".
        Dim t = txtBuscar.Text.Trim().ToLowerInvariant()
        Dim filas = todos.
            Where(Function(s) t = "" OrElse (s.Codigo & " " & s.Nombre).ToLowerInvariant().Contains(t)).
            ToList()

        Dim dt As New DataTable()
        dt.Columns.Add("codigo", GetType(String))
        dt.Columns.Add("nombre", GetType(String))
        dt.Columns.Add("papel", GetType(String))
        dt.Columns.Add("bloque", GetType(Integer))
        dt.Columns.Add("sucursales", GetType(Integer))
        dt.Columns.Add("ultima_conexion", GetType(DateTime))
        dt.Columns.Add("estado", GetType(String))

        For Each s In filas
            ' Local is checked before central, giving four labels: own central, own branch, other
            ' central, other branch.
            Dim papel As String = If(s.EsLocal AndAlso s.EsCentral, "Yo (central)",
                                 If(s.EsLocal, "Yo (sucursal)",
                                 If(s.EsCentral, "Central", "Sucursal")))
            ' Inactive wins over an error. In VB a Nothing string equals "", so a missing error
            ' also counts as OK.
            Dim estado As String = If(Not s.Activo, "Inactivo",
                                  If(s.UltimoError <> "", "Con error", "OK"))
            dt.Rows.Add(s.Codigo, s.Nombre, papel, s.BloqueId, s.Sucursales,
                        If(s.UltimaConexion.HasValue, CObj(s.UltimaConexion.Value), DBNull.Value), estado)
        Next

        ' A fresh table is bound on every call. Its columns are regenerated, so the headers are
        ' set again each time.
        grid.DataSource = dt
        grid.Columns("codigo").HeaderText = "Codigo"
        grid.Columns("nombre").HeaderText = "Nombre"
        grid.Columns("papel").HeaderText = "Papel"
        grid.Columns("bloque").HeaderText = "Bloque de ids"
        grid.Columns("sucursales").HeaderText = "Sucursales"
        grid.Columns("ultima_conexion").HeaderText = "Ultima conexion"
        grid.Columns("estado").HeaderText = "Estado"
        ConteoGrid.FijarSustantivo(grid, "sitios")
        ConteoGrid.Mostrar(grid)
    End Sub

    Private Function Seleccionado() As SitioSyncDTO
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return Nothing
        Dim codigo As String = CStr(grid.CurrentRow.Cells("codigo").Value)
        Return todos.FirstOrDefault(Function(s) s.Codigo = codigo)
    End Function

    Private Sub Declarar()
        Dim esCentral As Boolean = cboRol.SelectedIndex = 0
        ' Only the code is required; the name may be left empty.
        If txtCodigo.Text.Trim() = "" Then
            MessageBox.Show("Ponle un codigo al sitio (MATRIZ, SUC2...).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim msg = "Esta instalacion va a quedar declarada como " & If(esCentral, "EL CENTRAL",
            "la sucursal '" & txtCodigo.Text.Trim().ToUpperInvariant() & "', bloque de ids " & CStr(CInt(numBloque.Value))) & "." & Environment.NewLine & Environment.NewLine &
            "Se van a rellenar los identificadores globales que falten" &
            If(esCentral, "", " y las secuencias van a correrse al bloque") & ". " &
            "En una base con mucho historial puede tardar varios minutos." & Environment.NewLine & Environment.NewLine &
            "¿Continuar?"
        ' Button2 (No) is the default, so pressing Enter cancels.
        If MessageBox.Show(msg, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Cursor = Cursors.WaitCursor
        Try
            ' The block is sent for both roles. For a central it is the 0 forced by
            ' RefrescarSegunRol.
            ClienteApi.ActivarSitioLocal(txtCodigo.Text, txtNombre.Text, esCentral, CInt(numBloque.Value))
            ' Reloading before "Listo." updates the identity label and grid while the wait cursor
            ' is still on.
            Cargar()
            MessageBox.Show("Listo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub GuardarCentral()
        Try
            ' The site code and name are fixed literals. Only the address and token come from the
            ' form, both trimmed.
            ClienteApi.ConfigurarCentralSincronizacion("CENTRAL", "Central", txtUrl.Text.Trim(), txtToken.Text.Trim())
            ' The token box is cleared only after a successful save. On an exception it keeps its
            ' text for a retry.
            txtToken.Text = ""
            Cargar()
            MessageBox.Show("Enlace guardado. Usa 'Probar conexion' para confirmarlo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Probar()
        Cursor = Cursors.WaitCursor
        Try
            ' Failure has two paths: a response with Ok false shows its Mensaje, and an exception
            ' shows the exception text.
            Dim resp = ClienteApi.ProbarConexionCentral()
            If resp.Ok Then
                MessageBox.Show($"Conecta bien con el central.{Environment.NewLine}" &
                                $"Sitio: {resp.SitioNombre}{Environment.NewLine}" &
                                $"Version del central: {resp.VersionCentral}{Environment.NewLine}" &
                                $"Intervalo: cada {resp.IntervaloSegundos} segundos.",
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("No conecto: " & resp.Mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Adoptar()
        Dim msg = "Esta sucursal va a TIRAR su catalogo (articulos, precios, clientes, proveedores," & Environment.NewLine &
                  "usuarios, perfiles, tipos de documento) y quedarse con el del central." & Environment.NewLine & Environment.NewLine &
                  "Es el paso de alta de una sucursal nueva y sirve para que el articulo 37 sea el 37" & Environment.NewLine &
                  "en las dos bases: sin eso, los documentos no pueden viajar." & Environment.NewLine & Environment.NewLine &
                  "NO se puede deshacer, y si esta base ya tiene documentos el central lo va a rechazar." & Environment.NewLine & Environment.NewLine &
                  "¿Continuar?"
        ' The default is No because the confirmation text describes the operation as irreversible.
        If MessageBox.Show(msg, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Cursor = Cursors.WaitCursor
        Try
            ' The server's message is shown after the reload, so the grid already reflects the
            ' result.
            Dim r = ClienteApi.AdoptarCatalogoDelCentral()
            Cargar()
            MessageBox.Show(r.Mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Registrar()
        ' Using disposes the dialog. The list is reloaded only when it closes with OK.
        Using dlg As New AltaSitioRemotoForm()
            If dlg.ShowDialog(Me) = DialogResult.OK Then Cargar()
        End Using
    End Sub

    Private Sub Eliminar()
        Dim s = Seleccionado()
        If s Is Nothing Then Return
        ' The local site is refused before any confirmation, so this screen cannot delete its own
        ' identity.
        If s.EsLocal Then
            MessageBox.Show("Ese es este sitio: es la identidad de esta instalacion y no se borra desde aqui.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim msg = $"Se va a eliminar el sitio '{s.Codigo} - {s.Nombre}'." & Environment.NewLine &
                  "Deja de poder sincronizar: su token queda invalido." & Environment.NewLine & Environment.NewLine &
                  "Los documentos que ya subio NO se borran." & Environment.NewLine & Environment.NewLine &
                  "¿Continuar?"
        If MessageBox.Show(msg, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ClienteApi.EliminarSitioSincronizacion(s.Codigo)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Reiniciar()
        ' Unlike Eliminar, the local site is not excluded here.
        Dim s = Seleccionado()
        If s Is Nothing Then Return
        Dim msg = $"Se van a poner en cero las marcas de '{s.Codigo}', o sea que se va a volver a mandar" & Environment.NewLine &
                  "TODO el historial en los siguientes ciclos." & Environment.NewLine & Environment.NewLine &
                  "No duplica nada --aplicar es idempotente-- pero puede tardar y consumir enlace." & Environment.NewLine & Environment.NewLine &
                  "¿Continuar?"
        If MessageBox.Show(msg, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ClienteApi.ReiniciarMarcasSincronizacion(s.Codigo, "")
            MessageBox.Show("Marcas reiniciadas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
