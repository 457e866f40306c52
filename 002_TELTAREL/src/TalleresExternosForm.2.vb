' Maintains external repair workshops: the top-left group edits one workshop, the top-right group
' holds where it is and whether it serves on the road, and the bottom grid lists workshops from
' ClienteApi, narrowed by the filter text and the roadside-only box. Selecting a row copies its
' cells into the fields through GridSeleccion and Valor, Nuevo empties them, and Guardar sends
' them to ClienteApi.GuardarTallerExterno before reloading the list. Two pieces of state tie these
' steps together: an empty txtId means the next save creates a record with id 0, and a proveedorId
' of 0 means no supplier is linked.
Partial Public Class TalleresExternosForm

    ''' <summary>
    ''' Construir must run before Cargar, because Cargar reads txtFiltro and chkSoloCarretera and
    ''' formats the grid that Construir sets up; the theme is applied last, once those controls
    ''' exist.
    ''' </summary>
    Public Sub New()
        Text = "Talleres externos"
        Width = 1500
        Height = 860
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1150, 700)
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim vida As New GroupBox() With {.Text = "Taller", .Left = 14, .Top = 10, .Width = 900, .Height = 300, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Controls.Add(vida)
        UiHelpers.AgregarCampo(vida, "Codigo", 14, 28, txtCodigo, 160, 24, 80, Nothing)
        UiHelpers.AgregarCampo(vida, "Nombre", 280, 28, txtNombre, 340, 24, 70, Nothing)
        UiHelpers.AgregarCampo(vida, "Proveedor (CxP)", 14, 66, txtProveedor, 380, 24, 120, Nothing)
        ' The search button opens BuscarProveedorForm seeded with whatever is typed in the
        ' supplier box, and the chosen supplier id is passed to SeleccionarProveedor.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtProveedor, "Buscar proveedor (F9)",
            Function() New BuscarProveedorForm(txtProveedor.Text, 0, False, Nothing, False, False),
            AddressOf SeleccionarProveedor, Nothing)
        Dim quitarProveedor As New Button() With {.Text = "Sin proveedor", .Left = 560, .Top = 65, .Width = 130, .Height = 26}
        ' Unlinks the supplier: with proveedorId back at 0, Guardar sends Nothing as the supplier.
        AddHandler quitarProveedor.Click, Sub()
                                              proveedorId = 0
                                              txtProveedor.Clear()
                                          End Sub
        vida.Controls.Add(quitarProveedor)
        UiHelpers.AgregarCampo(vida, "Telefono", 14, 104, txtTelefono, 180, 24, 80, Nothing)
        UiHelpers.AgregarCampo(vida, "Contacto", 300, 104, txtContacto, 260, 24, 80, Nothing)
        UiHelpers.AgregarCampo(vida, "Especialidad", 14, 142, txtEspecialidad, 275, 24, 100, Nothing)
        UiHelpers.AgregarCampo(vida, "Horario", 400, 142, txtHorario, 220, 24, 70, Nothing)
        UiHelpers.AgregarCampo(vida, "Observaciones", 14, 180, txtObservaciones, 570, 24, 100, Nothing)
        chkActivo.SetBounds(700, 184, 100, 22)
        vida.Controls.Add(chkActivo)
        Dim nuevoBtn As New Button() With {.Text = "Nuevo", .Left = 700, .Top = 24, .Width = 130, .Height = 30}
        AddHandler nuevoBtn.Click, Sub() Limpiar()
        vida.Controls.Add(nuevoBtn)
        Dim guardarBtn As New Button() With {.Text = "Guardar", .Left = 700, .Top = 218, .Width = 130, .Height = 32}
        AddHandler guardarBtn.Click, AddressOf Guardar
        vida.Controls.Add(guardarBtn)

        Dim donde As New GroupBox() With {.Text = "Donde esta (para la averia a medio viaje)", .Left = 926, .Top = 10, .Width = 548, .Height = 300, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Controls.Add(donde)
        UiHelpers.AgregarCampo(donde, "Ciudad", 14, 28, txtCiudad, 250, 24, 80, Nothing)
        UiHelpers.AgregarCampo(donde, "Estado", 14, 66, txtEstado, 250, 24, 80, Nothing)
        UiHelpers.AgregarCampo(donde, "Carretera / km", 14, 104, txtCarreteraKm, 250, 24, 110, Nothing)
        UiHelpers.AgregarCampo(donde, "Direccion", 14, 142, txtDireccion, 400, 24, 80, Nothing)
        chkCarretera.SetBounds(18, 184, 300, 22)
        donde.Controls.Add(chkCarretera)
        donde.Controls.Add(New Label() With {.Text = "Marca 'atiende en carretera' a los que salen al camion." & vbCrLf & "Son los que se buscan cuando la unidad no puede llegar al taller.", .Left = 18, .Top = 212, .Width = 500, .Height = 40, .ForeColor = SystemColors.GrayText})

        Dim host As New GroupBox() With {.Text = "Talleres", .Left = 14, .Top = 318, .Width = 1460, .Height = 460, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(host)
        host.Controls.Add(New Label() With {.Text = "Buscar (nombre, ciudad, estado, carretera o especialidad)", .Left = 14, .Top = 26, .AutoSize = True})
        txtFiltro.SetBounds(14, 48, 420, 26)
        host.Controls.Add(txtFiltro)
        ' Enter reloads the list; SuppressKeyPress keeps the key from also reaching the text box
        ' as a keystroke.
        AddHandler txtFiltro.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Cargar()
                                          End If
                                      End Sub
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Cargar)
        chkSoloCarretera.SetBounds(450, 52, 280, 22)
        ' Toggling the roadside-only box reloads the list at once instead of waiting for Enter.
        AddHandler chkSoloCarretera.CheckedChanged, Sub() Cargar()
        host.Controls.Add(chkSoloCarretera)
        grid.SetBounds(14, 82, 1432, 360)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Every selection change copies the current row into the edit fields.
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
        host.Controls.Add(grid)
    End Sub

    ''' <summary>
    ''' Stores the id first, then shows the supplier's name; when the lookup returns no rows, a
    ''' placeholder is shown instead, so id 7 appears as "Proveedor 7".
    ''' </summary>
    Private Sub SeleccionarProveedor(id As Integer)
        proveedorId = id
        Dim dt = ClienteApi.ObtenerProveedorDetalle(id)
        txtProveedor.Text = If(dt IsNot Nothing AndAlso dt.Rows.Count > 0, dt.Rows(0)("nombre").ToString(), "Proveedor " & id)
    End Sub

    ''' <summary>
    ''' Each call rebinds the grid, so the headers and widths are reapplied after every bind; id and
    ''' proveedor_id stay in the data but are hidden, because GridSeleccion reads them from the
    ''' current row.
    ''' </summary>
    Private Sub Cargar()
        grid.DataSource = ClienteApi.ObtenerTalleresExternos(txtFiltro.Text, False, chkSoloCarretera.Checked)
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("proveedor_id") Then grid.Columns("proveedor_id").Visible = False
        Configurar("codigo", "Codigo", 100)
        Configurar("nombre", "Nombre", 260)
        Configurar("ciudad", "Ciudad", 150)
        Configurar("estado", "Estado", 130)
        Configurar("carretera_km", "Carretera / km", 160)
        Configurar("atiende_en_carretera", "En carretera", 100)
        Configurar("especialidad", "Especialidad", 180)
        Configurar("telefono", "Telefono", 120)
        Configurar("contacto", "Contacto", 150)
        Configurar("horario", "Horario", 120)
        Configurar("proveedor", "Proveedor (CxP)", 240)
        Configurar("direccion", "Direccion", 260)
        Configurar("observaciones", "Observaciones", 240)
        Configurar("activo", "Activo", 70)
    End Sub

    ''' <summary>
    ''' Columns missing from the result are skipped, so a result without one of these names loads
    ''' without error.
    ''' </summary>
    Private Sub Configurar(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Returns early when there is no current row, so clearing or rebinding the grid leaves the
    ''' edit fields untouched.
    ''' </summary>
    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        txtId.Text = grid.CurrentRow.Cells("id").Value.ToString()
        txtCodigo.Text = Valor("codigo")
        txtNombre.Text = Valor("nombre")
        txtTelefono.Text = Valor("telefono")
        txtContacto.Text = Valor("contacto")
        txtDireccion.Text = Valor("direccion")
        txtCiudad.Text = Valor("ciudad")
        txtEstado.Text = Valor("estado")
        txtCarreteraKm.Text = Valor("carretera_km")
        txtEspecialidad.Text = Valor("especialidad")
        txtHorario.Text = Valor("horario")
        txtObservaciones.Text = Valor("observaciones")
        ' The flags hold text, and only an exact "Si" checks the box; any other value, including
        ' an empty one, leaves it unchecked.
        chkCarretera.Checked = (Valor("atiende_en_carretera") = "Si")
        chkActivo.Checked = (Valor("activo") = "Si")
        ' Reset before parsing, so a row with no proveedor_id column or an unparsable value ends
        ' up with no supplier rather than keeping the one from the previously selected row.
        proveedorId = 0
        If grid.Columns.Contains("proveedor_id") Then Integer.TryParse(Valor("proveedor_id"), proveedorId)
        ' The supplier name is shown only when a positive supplier id was read.
        txtProveedor.Text = If(proveedorId > 0, Valor("proveedor"), "")
    End Sub

    ''' <summary>
    ''' Returns an empty string when the column is absent, when there is no current row, or when the
    ''' cell holds Nothing or DBNull, so callers can compare and assign the result without null
    ''' checks.
    ''' </summary>
    Private Function Valor(columna As String) As String
        If Not grid.Columns.Contains(columna) OrElse grid.CurrentRow Is Nothing Then Return ""
        Dim v = grid.CurrentRow.Cells(columna).Value
        Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString())
    End Function

    ''' <summary>
    ''' Emptying txtId is what makes the next Guardar create a new record; Activo starts checked for
    ''' a new workshop.
    ''' </summary>
    Private Sub Limpiar()
        txtId.Clear()
        For Each c In New TextBox() {txtCodigo, txtNombre, txtProveedor, txtTelefono, txtContacto, txtDireccion, txtCiudad, txtEstado, txtCarreteraKm, txtEspecialidad, txtHorario, txtObservaciones}
            c.Clear()
        Next
        chkCarretera.Checked = False
        chkActivo.Checked = True
        proveedorId = 0
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Try
            ' A blank id means a new record and is sent as 0; otherwise the hidden id text from
            ' the selected row is converted, so "15" updates record 15.
            Dim idActual As Integer = If(String.IsNullOrWhiteSpace(txtId.Text), 0, CInt(txtId.Text))
            ' A supplier id of 0 is sent as Nothing rather than 0.
            Dim provId As Integer? = If(proveedorId > 0, CType(proveedorId, Integer?), Nothing)
            ClienteApi.GuardarTallerExterno(idActual, txtCodigo.Text, txtNombre.Text, provId, txtTelefono.Text, txtContacto.Text, txtDireccion.Text, txtCiudad.Text, txtEstado.Text, txtCarreteraKm.Text, txtEspecialidad.Text, chkCarretera.Checked, txtHorario.Text, txtObservaciones.Text, chkActivo.Checked)
            ' The save still goes through without a supplier; the message only explains that no
            ' payable can be generated for this workshop until one is linked.
            If proveedorId = 0 Then
                MessageBox.Show(Me, "Guardado. Ojo: este taller no tiene proveedor ligado, asi que no se le puede generar cuenta por pagar." & vbCrLf & vbCrLf & "Sirve para tenerlo ubicado, pero para cobrarte el servicio hay que ligarlo a un proveedor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se puede guardar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
