' Maintains a catalog of external repair workshops. The upper panels edit one workshop and record
' where it is, and the grid lists workshops returned by ClienteApi, filtered by free text and by a
' roadside-only checkbox. Selecting a grid row copies its cells into the edit fields through
' Valor. Guardar sends every field back through ClienteApi.GuardarTallerExterno and then reloads
' the grid. The linked supplier lives only in proveedorId, while txtProveedor just displays its
' name; txtId, empty for a new workshop, decides whether the save uses id 0 or an existing id.
Option Strict On
Option Explicit On

Public Class TalleresExternosForm

    ''' <summary>
    ''' Supplier link for the workshop being edited; 0 means none. The supplier search, a grid
    ''' selection, "Sin proveedor" and Limpiar all set it, and Guardar sends Nothing for any value
    ''' of 0 or below.
    ''' </summary>
    Private proveedorId As Integer = 0

    Public Sub New()
        Me.Text = "Talleres externos"
        Me.Width = 1500 : Me.Height = 860 : Me.StartPosition = FormStartPosition.CenterScreen : Me.MinimumSize = New Size(1150, 700)
        ' Construir must create and place the controls before Cargar fills the grid; the catalog
        ' panel and theme are applied afterwards to the finished form.
        Construir() : Cargar() : CatalogoPanel.Aplicar(Me, grid, New String() {}) : TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim gb As New GroupBox() With {.Text = "Taller", .Left = 14, .Top = 10, .Width = 900, .Height = 300, .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Left, AnchorStyles)}
        Controls.Add(gb)

        UiHelpers.AgregarCampo(gb, "Codigo", 14, 28, txtCodigo, 160, 24, 80)
        UiHelpers.AgregarCampo(gb, "Nombre", 280, 28, txtNombre, 340, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(gb, "Proveedor (CxP)", 14, 66, txtProveedor, 380, 24, 120)
        ' The factory builds a new search form each time, seeded with the text currently typed,
        ' and the chosen id is handed to SeleccionarProveedor.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtProveedor, "Buscar proveedor (F9)", Function() New BuscarProveedorForm(txtProveedor.Text, 0, False, Nothing, False, False), AddressOf SeleccionarProveedor, Nothing)
        Dim btnSinProveedor As New Button() With {.Text = "Sin proveedor", .Left = 560, .Top = 65, .Width = 130, .Height = 26}
        ' Drops the supplier link by resetting the id, not just the displayed name, so the next
        ' save sends no supplier.
        AddHandler btnSinProveedor.Click, Sub()
                                              proveedorId = 0
                                              txtProveedor.Clear()
                                          End Sub
        gb.Controls.Add(btnSinProveedor)
        UiHelpers.AgregarCampo(gb, "Telefono", 14, 104, txtTelefono, 180, 24, 80)
        UiHelpers.AgregarCampo(gb, "Contacto", 300, 104, txtContacto, 260, 24, 80)
        UiHelpers.AgregarCampo(gb, "Especialidad", 14, 142, txtEspecialidad, 275, 24, 100)
        UiHelpers.AgregarCampo(gb, "Horario", 400, 142, txtHorario, 220, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(gb, "Observaciones", 14, 180, txtObservaciones, 570, 24, 100)

        chkActivo.SetBounds(700, 184, 100, 22) : gb.Controls.Add(chkActivo)

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 700, .Top = 24, .Width = 130, .Height = 30}
        AddHandler btnNuevo.Click, Sub() Limpiar()
        gb.Controls.Add(btnNuevo)
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 700, .Top = 218, .Width = 130, .Height = 32}
        AddHandler btnGuardar.Click, AddressOf Guardar
        gb.Controls.Add(btnGuardar)

        Dim gbDonde As New GroupBox() With {.Text = "Donde esta (para la averia a medio viaje)", .Left = 926, .Top = 10, .Width = 548, .Height = 300, .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles)}
        Controls.Add(gbDonde)
        UiHelpers.AgregarCampo(gbDonde, "Ciudad", 14, 28, txtCiudad, 250, 24, 80)
        UiHelpers.AgregarCampo(gbDonde, "Estado", 14, 66, txtEstado, 250, 24, 80)
        UiHelpers.AgregarCampo(gbDonde, "Carretera / km", 14, 104, txtCarreteraKm, 250, 24, 110)
        UiHelpers.AgregarCampo(gbDonde, "Direccion", 14, 142, txtDireccion, 400, 24, 80)
        chkCarretera.SetBounds(18, 184, 300, 22) : gbDonde.Controls.Add(chkCarretera)
        gbDonde.Controls.Add(New Label() With {.Text = "Marca 'atiende en carretera' a los que salen al camion." & vbCrLf & "Son los que se buscan cuando la unidad no puede llegar al taller.", .Left = 18, .Top = 212, .Width = 500, .Height = 40, .ForeColor = SystemColors.GrayText})

        Dim gbRes As New GroupBox() With {.Text = "Talleres", .Left = 14, .Top = 318, .Width = 1460, .Height = 460, .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)}
        Controls.Add(gbRes)
        gbRes.Controls.Add(New Label() With {.Text = "Buscar (nombre, ciudad, estado, carretera o especialidad)", .Left = 14, .Top = 26, .AutoSize = True})
        txtFiltro.SetBounds(14, 48, 420, 26) : gbRes.Controls.Add(txtFiltro)
        ' In a single-line If, both statements after Then are conditional: Enter suppresses the
        ' keystroke and reloads, and other keys do neither.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Cargar()
                                      End Sub
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Cargar)
        chkSoloCarretera.SetBounds(450, 52, 280, 22)
        ' Toggling the roadside filter reloads the grid straight away with the current filter
        ' text.
        AddHandler chkSoloCarretera.CheckedChanged, Sub() Cargar()
        gbRes.Controls.Add(chkSoloCarretera)
        grid.SetBounds(14, 82, 1432, 360) : grid.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        grid.ReadOnly = True : grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect : grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False : grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
        gbRes.Controls.Add(grid)
    End Sub

    ''' <summary>
    ''' Shows the first row's "nombre" from the supplier detail lookup; if the lookup returns
    ''' nothing or no rows, id 42 is shown as "Proveedor 42".
    ''' </summary>
    Private Sub SeleccionarProveedor(id As Integer)
        proveedorId = id
        Dim t = ClienteApi.ObtenerProveedorDetalle(id)
        txtProveedor.Text = If(t IsNot Nothing AndAlso t.Rows.Count > 0, t.Rows(0)("nombre").ToString(), "Proveedor " & id)
    End Sub

    ''' <summary>
    ''' Each reload replaces the DataSource, so headers and widths are reapplied every time. The id
    ''' columns stay in the data because GridSeleccion reads them, but they are hidden from view.
    ''' </summary>
    Private Sub Cargar()
        grid.DataSource = ClienteApi.ObtenerTalleresExternos(txtFiltro.Text, False, chkSoloCarretera.Checked)
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("proveedor_id") Then grid.Columns("proveedor_id").Visible = False
        Configurar("codigo", "Codigo", 100) : Configurar("nombre", "Nombre", 260) : Configurar("ciudad", "Ciudad", 150)
        Configurar("estado", "Estado", 130) : Configurar("carretera_km", "Carretera / km", 160) : Configurar("atiende_en_carretera", "En carretera", 100)
        Configurar("especialidad", "Especialidad", 180) : Configurar("telefono", "Telefono", 120) : Configurar("contacto", "Contacto", 150)
        Configurar("horario", "Horario", 120) : Configurar("proveedor", "Proveedor (CxP)", 240) : Configurar("direccion", "Direccion", 260)
        Configurar("observaciones", "Observaciones", 240) : Configurar("activo", "Activo", 70)
    End Sub

    ''' <summary>
    ''' Columns the result set does not return are skipped, so the server can omit any of these
    ''' without error.
    ''' </summary>
    Private Sub Configurar(nombre As String, encabezado As String, ancho As Integer)
        ' Both the header and the width assignment fall under the If, because it is a single-line
        ' If.
        If grid.Columns.Contains(nombre) Then grid.Columns(nombre).HeaderText = encabezado : grid.Columns(nombre).Width = ancho
    End Sub

    ''' <summary>
    ''' Copies the current row into the editor. proveedorId is reset first, so a missing or
    ''' unparsable proveedor_id leaves the workshop with no supplier rather than the previous row's
    ''' supplier.
    ''' </summary>
    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        txtId.Text = grid.CurrentRow.Cells("id").Value.ToString() : txtCodigo.Text = Valor("codigo") : txtNombre.Text = Valor("nombre")
        txtTelefono.Text = Valor("telefono") : txtContacto.Text = Valor("contacto") : txtDireccion.Text = Valor("direccion")
        txtCiudad.Text = Valor("ciudad") : txtEstado.Text = Valor("estado")
        txtCarreteraKm.Text = Valor("carretera_km") : txtEspecialidad.Text = Valor("especialidad")
        txtHorario.Text = Valor("horario") : txtObservaciones.Text = Valor("observaciones")
        ' The flags arrive as text, and only the exact value "Si" checks a box; an empty or any
        ' other value unchecks it.
        chkCarretera.Checked = (Valor("atiende_en_carretera") = "Si") : chkActivo.Checked = (Valor("activo") = "Si")
        proveedorId = 0
        If grid.Columns.Contains("proveedor_id") Then Integer.TryParse(Valor("proveedor_id"), proveedorId)
        ' The supplier name is shown only when a positive id was parsed, keeping the display
        ' consistent with proveedorId.
        txtProveedor.Text = If(proveedorId > 0, Valor("proveedor"), "")
    End Sub

    ''' <summary>
    ''' Returns "" when the column is absent, when there is no current row, or when the cell is
    ''' Nothing or DBNull, so callers never receive Nothing.
    ''' </summary>
    Private Function Valor(columna As String) As String
        If Not grid.Columns.Contains(columna) OrElse grid.CurrentRow Is Nothing Then Return ""
        Dim value = grid.CurrentRow.Cells(columna).Value : Return If(value Is Nothing OrElse IsDBNull(value), "", value.ToString())
    End Function

    ''' <summary>
    ''' Prepares a new record. The empty id makes Guardar send 0, and new workshops default to
    ''' active and not roadside.
    ''' </summary>
    Private Sub Limpiar()
        txtId.Clear()
        For Each t In {txtCodigo, txtNombre, txtProveedor, txtTelefono, txtContacto, txtDireccion, txtCiudad, txtEstado, txtCarreteraKm, txtEspecialidad, txtHorario, txtObservaciones} : t.Clear() : Next
        chkCarretera.Checked = False : chkActivo.Checked = True : proveedorId = 0
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Try
            ' A blank id becomes 0, which marks the save as new; a non-numeric id makes CInt
            ' throw, and the Catch shows that error.
            Dim idTaller = If(String.IsNullOrWhiteSpace(txtId.Text), 0, CInt(txtId.Text))
            ClienteApi.GuardarTallerExterno(idTaller, txtCodigo.Text, txtNombre.Text, If(proveedorId <= 0, CType(Nothing, Integer?), proveedorId), txtTelefono.Text, txtContacto.Text, txtDireccion.Text, txtCiudad.Text, txtEstado.Text, txtCarreteraKm.Text, txtEspecialidad.Text, chkCarretera.Checked, txtHorario.Text, txtObservaciones.Text, chkActivo.Checked)
            ' Reached only after the API call returns without throwing. It warns that a workshop
            ' with no supplier cannot get an account payable, but the save itself has already gone
            ' through.
            If proveedorId = 0 Then MessageBox.Show(Me, "Guardado. Ojo: este taller no tiene proveedor ligado, asi que no se le puede generar cuenta por pagar." & vbCrLf & vbCrLf & "Sirve para tenerlo ubicado, pero para cobrarte el servicio hay que ligarlo a un proveedor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Cargar()
        Catch ex As Exception
            ' Any failure, from the id conversion or from ClienteApi, is shown as a warning, and
            ' the grid is not reloaded.
            MessageBox.Show(Me, ex.Message, "No se puede guardar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
