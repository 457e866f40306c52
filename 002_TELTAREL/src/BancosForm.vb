' Catalog screen for banks: a group of edit fields on top and a filterable grid below, where
' selecting a row loads it into the fields. Saving goes through ClienteApi.GuardarBanco, is logged
' in the bitácora, and reloads the grid. Through IFormAltaRapida, the form exposes the id of the
' last bank it saved, which is 0 if nothing was saved.
Partial Public Class BancosForm
    Implements IFormAltaRapida

    ''' <summary>
    ''' Stays 0 until a save succeeds, then holds the id returned by the service.
    ''' </summary>
    Private campoIdGuardado As Integer = 0
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    Public Sub New()
        Text = "Bancos" : Width = 1000 : Height = 640 : MinimumSize = New Size(880, 560) : StartPosition = FormStartPosition.CenterScreen
        ' Order matters: Cargar binds the grid that Construir creates, and the theme is applied
        ' last so it reaches every control already built.
        Construir() : Cargar() : TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        txtId.Visible = False
        Controls.Add(txtId)
        Dim grp As New GroupBox() With {.Text = "Banco", .Left = 20, .Top = 15, .Width = 940, .Height = 145, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grp)
        UiHelpers.AgregarCampo(grp, "Clave SAT", 20, 30, txtClave, 80, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        txtClave.MaxLength = 5
        UiHelpers.AgregarCampo(grp, "Nombre", 20, 68, txtNombre, 280, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(grp, "Razon social", 430, 68, txtRazonSocial, 340, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        chkActivo.SetBounds(20, 106, 100, 24) : grp.Controls.Add(chkActivo)
        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 700, .Top = 28, .Width = 110}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 820, .Top = 28, .Width = 110}
        grp.Controls.AddRange({btnNuevo, btnGuardar})
        AddHandler btnNuevo.Click, AddressOf Limpiar : AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.Add(New Label() With {.Text = "Buscar", .Left = 20, .Top = 178, .Width = 50})
        With txtFiltro : .SetBounds(75, 175, 240, 24) : Controls.Add(txtFiltro) : AddHandler .TextChanged, AddressOf AplicarFiltro : End With
        With chkVerInactivos : .SetBounds(330, 175, 210, 24) : Controls.Add(chkVerInactivos) : AddHandler .CheckedChanged, AddressOf Cargar : End With
        With grid : .SetBounds(20, 210, 940, 375) : .ReadOnly = True : .AllowUserToAddRows = False : .RowHeadersVisible = False
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect : .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom : Controls.Add(grid) : End With
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    Private Sub Cargar()
        ' The service receives the negation of "ver inactivos", and each reload binds a new
        ' DataTable.
        grid.DataSource = ClienteApi.ObtenerBancos(Not chkVerInactivos.Checked)
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ' A new table brings a DefaultView with no filter, so the current search text is applied
        ' again.
        AplicarFiltro()
    End Sub

    Private Sub AplicarFiltro()
        Dim tabla = TryCast(grid.DataSource, DataTable) : If tabla Is Nothing Then Return
        ' Single quotes are doubled so they fit inside the RowFilter string literal; O'Brien
        ' becomes O''Brien.
        ' [ % * are bracketed so LIKE takes them literally.
        Dim s As String = txtFiltro.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        ' An empty search clears the filter. Otherwise a row matches when its name or its SAT key
        ' contains the text; ISNULL makes a null key compare as empty instead of dropping the row.
        tabla.DefaultView.RowFilter = If(s = "", "", String.Format("nombre LIKE '%{0}%' OR ISNULL(clave_sat,'') LIKE '%{1}%'", s, s))
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim r = CType(grid.CurrentRow.DataBoundItem, DataRowView)
        ' The hidden txtId holds the selected bank's id; null key or razón social values become
        ' empty text.
        txtId.Text = r("id").ToString() : txtClave.Text = If(IsDBNull(r("clave_sat")), "", r("clave_sat"))
        txtNombre.Text = r("nombre") : txtRazonSocial.Text = If(IsDBNull(r("razon_social")), "", r("razon_social"))
        chkActivo.Checked = Convert.ToBoolean(r("activo"))
    End Sub

    Private Sub Limpiar()
        ' Clearing txtId makes the next save send id 0, which creates a new bank; a new bank
        ' starts as active.
        txtId.Clear() : txtClave.Clear() : txtNombre.Clear() : txtRazonSocial.Clear() : chkActivo.Checked = True : txtNombre.Focus()
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtNombre.Text) Then MessageBox.Show("Captura el nombre del banco.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : txtNombre.Focus() : Return
        Try
            ' An empty txtId is sent as 0. Whatever id the service returns becomes the form's
            ' current id.
            Dim id As Integer = ClienteApi.GuardarBanco(If(String.IsNullOrWhiteSpace(txtId.Text), 0, CInt(txtId.Text)), txtClave.Text, txtNombre.Text, txtRazonSocial.Text, chkActivo.Checked)
            ' IdGuardado is set before the bitácora call, so it keeps the new id even if logging
            ' throws.
            txtId.Text = id.ToString() : campoIdGuardado = id : ClienteApi.RegistrarBitacora("GUARDAR", "cat_bancos", id.ToString(), txtNombre.Text)
            ' These values are taken before Cargar, because the selection handler fires while the
            ' grid is rebound and overwrites the fields.
            Dim clave As String = txtClave.Text, nombre As String = txtNombre.Text, razon As String = txtRazonSocial.Text, activo As Boolean = chkActivo.Checked
            Cargar()
            ' Rebinding moves the grid selection, so the saved bank is put back in the fields.
            txtId.Text = id.ToString() : txtClave.Text = clave : txtNombre.Text = nombre : txtRazonSocial.Text = razon : chkActivo.Checked = activo
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
