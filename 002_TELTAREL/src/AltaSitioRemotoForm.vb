''' <summary>
''' Alta de un sitio remoto en el central: codigo, nombre, bloque de folios (1 a 20), de que empresa
''' es (o de todas, a proposito), cada cuantos segundos se sincroniza, las sucursales libres que se
''' lleva y la sucursal de la que copian sus precios. Registra en /api/sync/sitios/registrar, que
''' devuelve el token del sitio una sola vez; se muestra aqui salvo que quien llama lo muestre
''' (MostrarTokenAlTerminar = False) leyendo TokenEmitido.
''' </summary>
Public Class AltaSitioRemotoForm
    Inherits Form

    ''' <summary>Con True (por omision) el token queda a la vista en esta ventana al registrar.</summary>
    Public Property MostrarTokenAlTerminar As Boolean = True
    ''' <summary>El codigo con que quedo registrado el sitio; "" si no se registro.</summary>
    Public ReadOnly Property CodigoRegistrado As String = ""
    ''' <summary>El token en claro que el sitio usara para conectarse (solo se conoce aqui).</summary>
    Public ReadOnly Property TokenEmitido As String = ""

    Private ReadOnly txtCodigo As New TextBox With {.CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtNombre As New TextBox
    ''' <summary>
    ''' Folio block limited to 1-20; the constructor also clamps the suggested value into this
    ''' range.
    ''' </summary>
    Private ReadOnly numBloque As New NumericUpDown With {.Minimum = 1, .Maximum = 20}
    Private ReadOnly cboEmpresa As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkTodas As New CheckBox With {.Text = "Recibe el catalogo de TODAS las empresas", .AutoSize = True}
    ''' <summary>
    ''' Sync interval in seconds, from 10 up to 86400 (one day), defaulting to 120.
    ''' </summary>
    Private ReadOnly numIntervalo As New NumericUpDown With {.Minimum = 10, .Maximum = 86400, .Value = 120}
    Private ReadOnly lstSucursales As New CheckedListBox With {.CheckOnClick = True}
    ''' <summary>
    ''' The first item, id 0, means "do not copy prices". Every other item is a branch id.
    ''' </summary>
    Private ReadOnly cboFuente As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Hidden until a registration succeeds with MostrarTokenAlTerminar True.
    ''' </summary>
    Private ReadOnly txtToken As New TextBox With {.ReadOnly = True, .Visible = False}
    Private ReadOnly btnRegistrar As New Button With {.Text = "Registrar"}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    Public Sub New()
        ' Parameterless form suggests block 1.
        Me.New(1)
    End Sub

    Public Sub New(bloqueSugerido As Integer)
        Text = "Alta de un sitio remoto"
        Width = 640
        Height = 640
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False

        UiHelpers.AgregarCampo(Me, "Codigo", 20, 20, txtCodigo, 160)
        UiHelpers.AgregarCampo(Me, "Nombre", 20, 54, txtNombre, 380)
        UiHelpers.AgregarCampo(Me, "Bloque de folios", 20, 88, numBloque, 70)
        UiHelpers.AgregarCampo(Me, "Empresa", 20, 122, cboEmpresa, 380)
        chkTodas.SetBounds(130, 152, 400, 24)
        UiHelpers.AgregarCampo(Me, "Cada (segundos)", 20, 188, numIntervalo, 90)
        Dim lblSuc As New Label With {.Text = "Sucursales que se lleva (libres):", .Left = 20, .Top = 222, .Width = 400}
        lstSucursales.SetBounds(20, 244, 580, 170)
        UiHelpers.AgregarCampo(Me, "Copiar precios de", 20, 430, cboFuente, 380)
        txtToken.SetBounds(20, 466, 580, 24)
        btnRegistrar.SetBounds(20, 500, 140, 34)
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 460, .Top = 500, .Width = 140, .Height = 34, .DialogResult = DialogResult.Cancel}
        lblEstado.SetBounds(170, 496, 280, 90)
        Controls.AddRange({chkTodas, lblSuc, lstSucursales, txtToken, btnRegistrar, btnCancelar, lblEstado})
        CancelButton = btnCancelar
        ' Example: a suggestion of 25 becomes 20 and 0 becomes 1, so Value never falls outside the
        ' control's Minimum/Maximum.
        numBloque.Value = Math.Max(1, Math.Min(20, bloqueSugerido))
        AddHandler btnRegistrar.Click, AddressOf Registrar
        ' Changing the company reloads the free branches, so any branch checks from the previous
        ' company are lost.
        AddHandler cboEmpresa.SelectedIndexChanged, Sub() CargarSucursales()
        ' Ticking "all companies" only disables the company combo. Registrar is what ignores its
        ' selection and sends a null EmpresaId.
        AddHandler chkTodas.CheckedChanged, Sub() cboEmpresa.Enabled = Not chkTodas.Checked

        ' Fills the combos after the handlers are attached, so selecting the first company here
        ' triggers the first branch load.
        CargarEmpresas()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarEmpresas()
        Try
            cboEmpresa.Items.Clear()
            For Each r As DataRow In ClienteApi.ObtenerEmpresasParaGrid().Rows
                ' Only companies whose activo column reads "Si" are offered.
                If Convert.ToString(r("activo")) = "Si" Then cboEmpresa.Items.Add(New Opcion(CInt(r("id")), Convert.ToString(r("nombre"))))
            Next
            cboFuente.Items.Clear()
            cboFuente.Items.Add(New Opcion(0, "(no copiar precios)"))
            For Each r As DataRow In ClienteApi.ObtenerSucursalesCatalogo().Rows
                cboFuente.Items.Add(New Opcion(CInt(r("id")), Convert.ToString(r("nombre"))))
            Next
            cboFuente.SelectedIndex = 0
            ' With no active company nothing is selected, the branch list stays empty, and
            ' registering sends a null EmpresaId.
            If cboEmpresa.Items.Count > 0 Then cboEmpresa.SelectedIndex = 0
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub CargarSucursales()
        ' Cleared before the null check, so with no company selected the list is shown empty.
        lstSucursales.Items.Clear()
        Dim empresa = TryCast(cboEmpresa.SelectedItem, Opcion)
        If empresa Is Nothing Then Return
        Try
            For Each s In ClienteApi.ObtenerSucursalesLibresSync(empresa.Id)
                lstSucursales.Items.Add(New Opcion(s.Id, s.Nombre))
            Next
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Registrar(sender As Object, e As EventArgs)
        ' A second press after a shown-token registration, when the button reads "Listo", just
        ' closes with OK instead of registering again.
        If _CodigoRegistrado <> "" Then
            DialogResult = DialogResult.OK
            Return
        End If
        Dim codigo = txtCodigo.Text.Trim()
        If codigo = "" OrElse txtNombre.Text.Trim() = "" Then
            Avisar("El sitio necesita codigo y nombre.", False)
            Return
        End If
        ' Example: "SUC-01" and "SUC_01" pass, but "SUC 01" is refused because of the space.
        ' Char.IsLetterOrDigit also accepts accented letters.
        If codigo.Any(Function(c) Not Char.IsLetterOrDigit(c) AndAlso c <> "_"c AndAlso c <> "-"c) Then
            Avisar("El codigo lleva solo letras, numeros, guion y guion bajo.", False)
            Return
        End If
        Dim empresa = TryCast(cboEmpresa.SelectedItem, Opcion)
        ' Only the checked branches are sent, by id.
        Dim sucursales = lstSucursales.CheckedItems.Cast(Of Opcion)().Select(Function(o) o.Id).ToList()
        Try
            Dim token = ClienteApi.RegistrarSitioRemoto(New SitioSyncDTO With {
                .Codigo = codigo, .Nombre = txtNombre.Text.Trim(), .BloqueId = CInt(numBloque.Value),
                .EmpresaId = If(chkTodas.Checked OrElse empresa Is Nothing, CType(Nothing, Integer?), empresa.Id),
                .TodasLasEmpresas = chkTodas.Checked, .IntervaloSegundos = CInt(numIntervalo.Value), .Activo = True},
                sucursales, CType(cboFuente.SelectedItem, Opcion).Id)
            ' The auto-property backing fields are written directly because CodigoRegistrado and
            ' TokenEmitido are read-only from outside.
            _CodigoRegistrado = codigo
            _TokenEmitido = token
            ClienteApi.RegistrarBitacora("REGISTRAR_SITIO", "sync_sitios", codigo, txtNombre.Text.Trim())
        Catch ex As Exception
            Avisar("No se pudo registrar: " & ex.Message, False)
            Return
        End Try
        ' When the caller will show the token itself, the form closes at once and the caller reads
        ' TokenEmitido.
        If Not MostrarTokenAlTerminar Then
            DialogResult = DialogResult.OK
            Return
        End If
        txtToken.Text = _TokenEmitido
        txtToken.Visible = True
        btnRegistrar.Text = "Listo"
        Avisar("Sitio registrado. Copia el token: es la unica vez que se ve.", True)
    End Sub

    ''' <summary>
    ''' Green for success, red for errors; one label serves every message.
    ''' </summary>
    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' Combo and checklist item: holds the id for the API and shows the label through ToString.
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
