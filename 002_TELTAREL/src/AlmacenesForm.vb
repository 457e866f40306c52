''' <summary>
''' Catalogo de almacenes: cada uno es de una sucursal, con su codigo, nombre y tipo. La lista sale
''' de /api/almacenes/catalogo; elegir un renglon trae su detalle y Guardar da de alta (sin id) o
''' cambia el almacen en /api/almacenes/guardar. El responsable y el orden que ya tenga se conservan.
''' </summary>
Public Class AlmacenesForm
    Inherits Form

    ''' <summary>
    ''' This read-only grid with single selection drives the detail panel: each selection change
    ''' loads that warehouse.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly txtBuscar As New TextBox
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtNombre As New TextBox
    ''' <summary>
    ''' DropDown style allows typing a new type. The list also grows with every type found in the
    ''' loaded catalog.
    ''' </summary>
    Private ReadOnly cboTipo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .Checked = True}
    Private ReadOnly lblEstado As New Label

    ' 0 = almacen nuevo. El responsable viaja tal cual lo trae el detalle, porque guardar lo sobrescribe.
    Private almacenId As Integer
    ''' <summary>
    ''' The value is Nothing for a new warehouse and when the detail holds a database null. It is
    ''' sent unchanged on save.
    ''' </summary>
    Private responsableId As Integer?

    Public Sub New()
        Text = "Almacenes"
        Width = 1000
        Height = 640
        StartPosition = FormStartPosition.CenterScreen

        ' Every change to the search text reloads the list through TextChanged.
        UiHelpers.AgregarCampo(Me, "Buscar", 20, 16, txtBuscar, 260, 24, UiHelpers.AnchoLabelCompacto)
        grid.SetBounds(20, 50, 560, 530)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        Dim datos As New GroupBox With {.Text = "Datos del almacen", .Left = 600, .Top = 44, .Width = 370, .Height = 220}
        UiHelpers.AgregarCampo(datos, "Sucursal", 15, 30, cboSucursal, 240, 24, 90)
        UiHelpers.AgregarCampo(datos, "Codigo", 15, 64, txtCodigo, 120, 24, 90)
        UiHelpers.AgregarCampo(datos, "Nombre", 15, 98, txtNombre, 240, 24, 90)
        UiHelpers.AgregarCampo(datos, "Tipo", 15, 132, cboTipo, 240, 24, 90)
        chkActivo.SetBounds(110, 168, 100, 24)
        datos.Controls.Add(chkActivo)
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 600, .Top = 276, .Width = 120, .Height = 34}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 730, .Top = 276, .Width = 120, .Height = 34}
        lblEstado.SetBounds(600, 320, 370, 60)
        Controls.AddRange({grid, datos, btnNuevo, btnGuardar, lblEstado})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler txtBuscar.TextChanged, Sub() Cargar()
        AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado

        ' Branches are loaded first so Limpiar can select the first one. The list is loaded after
        ' the blank form is set up.
        CargarSucursales()
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub CargarSucursales()
        cboSucursal.Items.Clear()
        Try
            ' Each branch becomes an ElementoCombo: the combo shows its name, and Guardar reads
            ' its Id.
            For Each r As DataRow In ClienteApi.ObtenerSucursalesCatalogo().Rows
                cboSucursal.Items.Add(New ElementoCombo(CInt(r("id")), Convert.ToString(r("nombre"))))
            Next
        Catch ex As Exception
            lblEstado.Text = ex.Message
        End Try
    End Sub

    Private Sub Cargar()
        Try
            Dim tabla = ClienteApi.ObtenerAlmacenesCatalogo(0, txtBuscar.Text.Trim())
            ' The handler is detached while the data is rebound and the selection cleared.
            ' Otherwise those changes could load a detail over the fields being edited. It is
            ' attached again afterwards.
            RemoveHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
            grid.DataSource = tabla
            grid.ClearSelection()
            AddHandler grid.SelectionChanged, AddressOf MostrarSeleccionado
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
            ' Any non-empty type not yet in the combo is added, so existing types can be picked
            ' again.
            For Each r As DataRow In tabla.Rows
                Dim tipo = Convert.ToString(r("tipo"))
                If tipo <> "" AndAlso Not cboTipo.Items.Contains(tipo) Then cboTipo.Items.Add(tipo)
            Next
        Catch ex As Exception
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = ex.Message
        End Try
    End Sub

    Private Sub Limpiar()
        ' An id of 0 makes the next Guardar create a new warehouse. PRODUCTO_TERMINADO is added
        ' when missing and becomes the default type.
        almacenId = 0
        responsableId = Nothing
        txtCodigo.Clear() : txtNombre.Clear()
        If Not cboTipo.Items.Contains("PRODUCTO_TERMINADO") Then cboTipo.Items.Add("PRODUCTO_TERMINADO")
        cboTipo.Text = "PRODUCTO_TERMINADO"
        chkActivo.Checked = True
        ' The first branch is preselected, or none when the list is empty.
        cboSucursal.SelectedIndex = If(cboSucursal.Items.Count > 0, 0, -1)
        lblEstado.Text = ""
        txtCodigo.Focus()
    End Sub

    Private Sub MostrarSeleccionado(sender As Object, e As EventArgs)
        ' Both a current row and a selected row are required. After ClearSelection there is no
        ' selected row, so nothing loads.
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return
        Dim id = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        Try
            Dim d = ClienteApi.ObtenerAlmacenDetalle(id)
            ' A missing or empty detail leaves the form as it is.
            If d Is Nothing OrElse d.Rows.Count = 0 Then Return
            Dim r = d.Rows(0)
            almacenId = id
            responsableId = If(IsDBNull(r("responsable_usuario_id")), CType(Nothing, Integer?), Convert.ToInt32(r("responsable_usuario_id")))
            txtCodigo.Text = Convert.ToString(r("codigo"))
            txtNombre.Text = Convert.ToString(r("nombre"))
            cboTipo.Text = Convert.ToString(r("tipo"))
            ' A null activo leaves the box unchecked.
            chkActivo.Checked = Not IsDBNull(r("activo")) AndAlso Convert.ToBoolean(r("activo"))
            ' The branch is matched by id. If no item matches, the index stays at -1 and Guardar
            ' refuses to save.
            cboSucursal.SelectedIndex = -1
            If Not IsDBNull(r("sucursal_id")) Then
                For i = 0 To cboSucursal.Items.Count - 1
                    If CType(cboSucursal.Items(i), ElementoCombo).Id = Convert.ToInt32(r("sucursal_id")) Then cboSucursal.SelectedIndex = i
                Next
            End If
            lblEstado.Text = ""
        Catch ex As Exception
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = ex.Message
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Dim sucursal = TryCast(cboSucursal.SelectedItem, ElementoCombo)
        ' Branch, code and name are all required, with code and name checked after trimming.
        If sucursal Is Nothing OrElse txtCodigo.Text.Trim() = "" OrElse txtNombre.Text.Trim() = "" Then
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "El almacen necesita sucursal, codigo y nombre."
            Return
        End If
        Try
            ' The id returned by the server replaces almacenId. After the first save of a new
            ' warehouse, saving again sends that id.
            almacenId = ClienteApi.GuardarAlmacen(New GuardarAlmacenRequestDTO With {
                .Id = almacenId, .SucursalId = sucursal.Id, .Codigo = txtCodigo.Text.Trim(), .Nombre = txtNombre.Text.Trim(),
                .Tipo = cboTipo.Text.Trim(), .ResponsableUsuarioId = responsableId, .Activo = chkActivo.Checked})
            ' The log entry records the saved id and the trimmed name.
            ClienteApi.RegistrarBitacora("GUARDAR", "cat_almacenes", almacenId.ToString(), txtNombre.Text.Trim())
            lblEstado.ForeColor = Color.SeaGreen
            lblEstado.Text = "Almacen guardado."
            ' The list reloads and its selection is cleared without loading a detail, so the
            ' fields just saved stay on screen.
            Cargar()
        Catch ex As Exception
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "No se pudo guardar: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' ToString returns Etiqueta, which the ComboBox displays, while Id carries the branch key.
    ''' </summary>
    Private NotInheritable Class ElementoCombo
        Public ReadOnly Id As Integer
        Public ReadOnly Etiqueta As String
        Public Sub New(id As Integer, etiqueta As String)
            Me.Id = id
            Me.Etiqueta = etiqueta
        End Sub
        Public Overrides Function ToString() As String
            Return Etiqueta
        End Function
    End Class
End Class
