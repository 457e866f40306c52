' Captures one shipment and registers it with a single ClienteApi.RegistrarEmbarque call from
' Guardar. The shipment holds a date, a trip type, and a carrier mode: own fleet with vehicle and
' driver, or an outside carrier with a freight cost. It also holds the documents being shipped,
' trip expenses, and origin and destination locations. Documents and expenses live only in
' DataTables bound to their grids, while locations are kept twice: as rows for display and as DTOs
' in a list that must stay index-aligned with those rows. Vehicle and driver combos are rebuilt
' from availability queries, and Guardar blocks unavailable ones. A successful save resets the
' captured data and reloads both combos.
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Linq
Imports LogisticaPos

Public Class EmbarqueForm
    Inherits Form

    Private ReadOnly cboVehiculo As New ComboBox
    Private ReadOnly cboChofer As New ComboBox
    Private ReadOnly dtpFecha As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtObservaciones As New TextBox
    Private ReadOnly grid As New DataGridView

    ' Modo de transportista.
    Private ReadOnly rbPropio As New RadioButton With {.Text = "Flotilla propia", .AutoSize = True}
    Private ReadOnly rbTercero As New RadioButton With {.Text = "Derivar a un tercero (fletero)", .AutoSize = True}
    ' Tipo de viaje.
    Private ReadOnly rbSoloIda As New RadioButton With {.Text = "Solo ida", .AutoSize = True}
    Private ReadOnly rbIdaVuelta As New RadioButton With {.Text = "Ida y vuelta", .AutoSize = True}
    Private ReadOnly txtProveedor As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtCostoFlete As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    ''' <summary>
    ''' Id of the chosen outside carrier; 0 means none chosen. Guardar rejects a third-party trip
    ''' while it is 0, and it is reset to 0 on switching back to own fleet and after each save.
    ''' </summary>
    Private proveedorId As Integer = 0

    ' Gastos del viaje (peajes, comidas, casetas, maniobras, etc.). Cada gasto
    ' con proveedor genera un cargo en Cuentas por pagar.
    Private ReadOnly gridGastos As New DataGridView

    Private ReadOnly gridUbicaciones As New DataGridView
    ''' <summary>
    ''' Parallel to the rows of gridUbicaciones' DataTable, in the same order. This list, not the
    ''' grid, is what Guardar sends, so every add or remove must touch both.
    ''' </summary>
    Private ubicaciones As New List(Of UbicacionEmbarqueDTO)

    Private grpTransportista, grpDocumentos, grpGastos, grpUbicaciones As GroupBox

    ''' <summary>
    ''' Construir creates and positions the controls the later calls bind to. TemaVisual and
    ''' CambiosEnVivo run last, so they see the finished control tree.
    ''' </summary>
    Public Sub New()
        Text = "Embarque"
        Width = 1500
        Height = 880
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1180, 720)
        Construir()
        CargarVehiculos()
        CargarChoferes()
        ' rbPropio.Checked is set before its CheckedChanged handler is attached in Construir, so
        ' no event fires for the default. This explicit call applies the own-fleet enabled states
        ' at startup.
        AplicarTipoTransportista()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    Private Sub Construir()
        Dim grpViaje As New GroupBox With {.Text = "Viaje", .Left = 14, .Top = 10, .Width = 700, .Height = 118, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Controls.Add(grpViaje)
        UiHelpers.AgregarCampo(grpViaje, "Fecha", 14, 24, dtpFecha, 130, 24, 55, Nothing)
        dtpFecha.Value = Date.Today
        Dim lblTipoViaje As New Label With {.Text = "Tipo de viaje", .Left = 240, .Top = 28, .AutoSize = True}
        grpViaje.Controls.Add(lblTipoViaje)
        rbSoloIda.SetBounds(340, 26, 100, 22)
        rbIdaVuelta.SetBounds(450, 26, 130, 22)
        rbSoloIda.Checked = True
        ' The trip-type radios sit in grpViaje and the carrier radios in grpTransportista. Because
        ' they are in different containers, WinForms treats them as two independent groups, so
        ' choosing one option in each is possible.
        grpViaje.Controls.AddRange(New Control() {rbSoloIda, rbIdaVuelta})
        UiHelpers.AgregarCampo(grpViaje, "Observaciones", 14, 62, txtObservaciones, 520, 24, 110, Nothing)
        txtObservaciones.Anchor = AnchorStyles.Top Or AnchorStyles.Left

        grpTransportista = New GroupBox With {.Text = "Transportista", .Left = 726, .Top = 10, .Width = 740, .Height = 118, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpTransportista)
        rbPropio.SetBounds(16, 24, 130, 22)
        rbTercero.SetBounds(160, 24, 220, 22)
        rbPropio.Checked = True
        grpTransportista.Controls.AddRange(New Control() {rbPropio, rbTercero})
        ' A switch fires CheckedChanged on both buttons, one unchecking and one checking, so
        ' AplicarTipoTransportista runs twice. That is harmless because it only reads
        ' rbPropio.Checked.
        AddHandler rbPropio.CheckedChanged, Sub() AplicarTipoTransportista()
        AddHandler rbTercero.CheckedChanged, Sub() AplicarTipoTransportista()
        UiHelpers.AgregarCampo(grpTransportista, "Vehiculo", 16, 54, cboVehiculo, 300, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboVehiculo.DropDownStyle = ComboBoxStyle.DropDownList
        ' Must follow AgregarCampo for the same combo, because AgregarBotonAltaRapida reads
        ' combo.Right, Top and Height to place its button. The reload callback refreshes the combo
        ' after a quick add.
        AgregarBotonAltaRapida(grpTransportista, cboVehiculo, Function() New VehiculosForm(), "Agregar vehiculo nuevo", AddressOf CargarVehiculos, "logVehiculos")
        UiHelpers.AgregarCampo(grpTransportista, "Chofer", 430, 54, cboChofer, 205, 24, 60, Nothing)
        cboChofer.DropDownStyle = ComboBoxStyle.DropDownList
        AgregarBotonAltaRapida(grpTransportista, cboChofer, Function() New ChoferesForm(), "Agregar chofer nuevo", AddressOf CargarChoferes, "logChoferes")
        UiHelpers.AgregarCampo(grpTransportista, "Fletero", 16, 88, txtProveedor, 300, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The search dialog starts from whatever text is in the carrier box. On a pick, the chosen
        ' id goes to SeleccionarProveedor, which sets both proveedorId and the displayed name.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtProveedor, "Buscar transportista / fletero (F9)",
            Function() New BuscarProveedorForm(txtProveedor.Text, 0, False, "TRANSPORTE", False, False),
            AddressOf SeleccionarProveedor, Nothing)
        UiHelpers.AgregarCampo(grpTransportista, "Costo del flete", 430, 88, txtCostoFlete, 140, 24, 100, Nothing)

        grpDocumentos = New GroupBox With {.Text = "Documentos que se embarcan", .Left = 14, .Top = 134, .Width = 900, .Height = 300, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left}
        Controls.Add(grpDocumentos)
        Dim btnAgregar As New Button With {.Text = "Agregar documento...", .Left = 14, .Top = 22, .Width = 170, .Height = 28}
        AddHandler btnAgregar.Click, AddressOf AgregarDocumento
        grpDocumentos.Controls.Add(btnAgregar)
        Dim btnQuitar As New Button With {.Text = "Quitar documento", .Left = 194, .Top = 22, .Width = 150, .Height = 28}
        AddHandler btnQuitar.Click, AddressOf QuitarDocumento
        grpDocumentos.Controls.Add(btnQuitar)
        grid.SetBounds(14, 58, 872, 228)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grpDocumentos.Controls.Add(grid)
        ' InicializarGrid binds a fresh DataTable, so it must run after the grid is configured and
        ' added. Guardar calls it again to empty the list.
        InicializarGrid()

        grpGastos = New GroupBox With {.Text = "Gastos del viaje (con proveedor generan CxP)", .Left = 926, .Top = 134, .Width = 540, .Height = 300, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right}
        Controls.Add(grpGastos)
        Dim btnAgregarGasto As New Button With {.Text = "Agregar gasto...", .Left = 14, .Top = 22, .Width = 150, .Height = 28}
        AddHandler btnAgregarGasto.Click, AddressOf AgregarGasto
        grpGastos.Controls.Add(btnAgregarGasto)
        Dim btnQuitarGasto As New Button With {.Text = "Quitar gasto", .Left = 174, .Top = 22, .Width = 130, .Height = 28}
        AddHandler btnQuitarGasto.Click, AddressOf QuitarGasto
        grpGastos.Controls.Add(btnQuitarGasto)
        gridGastos.SetBounds(14, 58, 512, 228)
        gridGastos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridGastos.ReadOnly = True
        gridGastos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridGastos.AllowUserToAddRows = False
        gridGastos.RowHeadersVisible = False
        gridGastos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grpGastos.Controls.Add(gridGastos)
        InicializarGridGastos()

        ' Anchored to the bottom rather than the top, so on resize this group slides with the
        ' lower edge. The documents and expenses groups above stretch vertically to absorb the
        ' extra height.
        grpUbicaciones = New GroupBox With {.Text = "Ubicaciones (Carta Porte 3.1)", .Left = 14, .Top = 442, .Width = 1452, .Height = 300, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpUbicaciones)
        Dim btnAgregarOrigen As New Button With {.Text = "Agregar origen...", .Left = 14, .Top = 22, .Width = 150, .Height = 28}
        ' The literal passed here is both the TipoUbicacion compared when numbering Orden and the
        ' key AgregarUbicacion maps to the "Origen"/"Destino" label.
        AddHandler btnAgregarOrigen.Click, Sub() AgregarUbicacion("ORIGEN")
        grpUbicaciones.Controls.Add(btnAgregarOrigen)
        Dim btnAgregarDestino As New Button With {.Text = "Agregar destino...", .Left = 174, .Top = 22, .Width = 150, .Height = 28}
        AddHandler btnAgregarDestino.Click, Sub() AgregarUbicacion("DESTINO")
        grpUbicaciones.Controls.Add(btnAgregarDestino)
        Dim btnQuitarUbicacion As New Button With {.Text = "Quitar ubicacion", .Left = 334, .Top = 22, .Width = 150, .Height = 28}
        AddHandler btnQuitarUbicacion.Click, AddressOf QuitarUbicacion
        grpUbicaciones.Controls.Add(btnQuitarUbicacion)
        gridUbicaciones.SetBounds(14, 58, 1424, 228)
        gridUbicaciones.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridUbicaciones.ReadOnly = True
        gridUbicaciones.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridUbicaciones.AllowUserToAddRows = False
        gridUbicaciones.RowHeadersVisible = False
        gridUbicaciones.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        grpUbicaciones.Controls.Add(gridUbicaciones)
        InicializarGridUbicaciones()

        Dim btnGuardar As New Button With {.Text = "Guardar embarque", .Left = 14, .Top = 752, .Width = 200, .Height = 36, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.Add(btnGuardar)
    End Sub

    ' El formulario se adapta al tipo de transportista: si es flotilla propia se
    ' eligen vehículo y chofer; si se deriva a un tercero se captura el fletero y
    ' el costo del flete.
    Private Sub AplicarTipoTransportista()
        Dim propio As Boolean = rbPropio.Checked
        cboVehiculo.Enabled = propio
        cboChofer.Enabled = propio
        txtProveedor.Enabled = Not propio
        txtCostoFlete.Enabled = Not propio
        If propio Then
            ' Only the own-fleet direction clears fields. Switching to a third party keeps the
            ' vehicle and driver selections, but Guardar then sends 0 for both.
            txtProveedor.Clear() : txtCostoFlete.Clear() : proveedorId = 0
        End If
    End Sub

    ' Toma de la BD el nombre del fletero elegido.
    Private Sub SeleccionarProveedor(id As Integer)
        ' The id is stored before the name lookup, so the carrier counts as chosen even when no
        ' detail row comes back. In that case the box shows a fallback such as "Proveedor 17" for
        ' id 17.
        proveedorId = id
        Dim d = ClienteApi.ObtenerProveedorDetalle(id)
        txtProveedor.Text = If(d IsNot Nothing AndAlso d.Rows.Count > 0, d.Rows(0)("nombre").ToString(), "Proveedor " & id)
    End Sub

    ' Gastos del viaje: cada uno con su proveedor opcional. Los que traen
    ' proveedor generan un cargo en Cuentas por pagar.
    Private Sub InicializarGridGastos()
        ' Binding a new DataTable discards any previous rows, which is how Guardar empties the
        ' expenses after a save. ProveedorId is hidden, and 0 there means the expense has no
        ' supplier.
        Dim dt As New DataTable()
        dt.Columns.Add("Concepto", GetType(String))
        dt.Columns.Add("ProveedorId", GetType(Integer))
        dt.Columns.Add("Proveedor", GetType(String))
        dt.Columns.Add("Importe", GetType(Decimal))
        gridGastos.DataSource = dt
        If gridGastos.Columns.Contains("ProveedorId") Then gridGastos.Columns("ProveedorId").Visible = False
        ConfigurarColumnaDe(gridGastos, "Concepto", "Concepto", 200)
        ConfigurarColumnaDe(gridGastos, "Proveedor", "Proveedor", 200)
        ConfigurarColumnaDe(gridGastos, "Importe", "Importe", 100)
        If gridGastos.Columns.Contains("Importe") Then gridGastos.Columns("Importe").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
    End Sub

    Private Sub AgregarGasto(sender As Object, e As EventArgs)
        Using f As New GastoEmbarqueForm()
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The Integer column cannot hold Nothing, so a missing supplier is stored as 0.
            ' Guardar turns 0 back into Nothing when it builds the DTOs.
            DirectCast(gridGastos.DataSource, DataTable).Rows.Add(f.Concepto, If(f.ProveedorId.HasValue, f.ProveedorId.Value, 0), f.NombreProveedor, f.Importe)
        End Using
    End Sub

    Private Sub QuitarGasto(sender As Object, e As EventArgs)
        If gridGastos.CurrentRow Is Nothing OrElse gridGastos.CurrentRow.IsNewRow Then Return
        ' Removing a row from a grid bound to a DataTable also removes the underlying DataRow.
        ' Guardar reads from that table, so the removed expense is not sent.
        gridGastos.Rows.Remove(gridGastos.CurrentRow)
    End Sub

    Private Sub InicializarGridUbicaciones()
        Dim dt As New DataTable()
        dt.Columns.Add("Tipo", GetType(String))
        dt.Columns.Add("Nombre", GetType(String))
        dt.Columns.Add("Rfc", GetType(String))
        dt.Columns.Add("Cp", GetType(String))
        ' Kept as text because AgregarUbicacion writes the distance already formatted with N2, or
        ' an empty string when none was given.
        dt.Columns.Add("Distancia", GetType(String))
        gridUbicaciones.DataSource = dt
        ConfigurarColumnaDe(gridUbicaciones, "Tipo", "Tipo", 90)
        ConfigurarColumnaDe(gridUbicaciones, "Nombre", "Nombre", 380)
        ConfigurarColumnaDe(gridUbicaciones, "Rfc", "RFC", 150)
        ConfigurarColumnaDe(gridUbicaciones, "Cp", "C.P.", 90)
        ConfigurarColumnaDe(gridUbicaciones, "Distancia", "Distancia (km)", 130)
    End Sub

    ''' <summary>
    ''' Does nothing when the DataTable has no column of that name. A renamed column therefore keeps
    ''' its default header and width without raising an error.
    ''' </summary>
    Private Shared Sub ConfigurarColumnaDe(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub AgregarUbicacion(tipo As String)
        Using f As New UbicacionEmbarqueForm(tipo)
            If f.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Orden numbers origins and destinations separately, one above the highest Orden
            ' already used within their own type. For example, a second DESTINO after one ORIGEN and one DESTINO
            ' gets 2. Removing a location does not renumber the others.
            f.Resultado.Orden = ubicaciones.Where(Function(u) u.TipoUbicacion = tipo).Select(Function(u) CInt(u.Orden)).DefaultIfEmpty(0).Max() + 1
            ubicaciones.Add(f.Resultado)
            ' Only the label, name, RFC, postal code and formatted distance are shown. The full
            ' DTO, including the Orden just assigned, lives in ubicaciones at the same index.
            DirectCast(gridUbicaciones.DataSource, DataTable).Rows.Add(
                If(tipo = "ORIGEN", "Origen", "Destino"),
                f.Resultado.Nombre, f.Resultado.Rfc, f.Resultado.CodigoPostal,
                If(f.Resultado.DistanciaRecorrida.HasValue, f.Resultado.DistanciaRecorrida.Value.ToString("N2"), ""))
        End Using
    End Sub

    Private Sub QuitarUbicacion(sender As Object, e As EventArgs)
        If gridUbicaciones.CurrentRow Is Nothing OrElse gridUbicaciones.CurrentRow.IsNewRow Then Return
        Dim dtUbicaciones = DirectCast(gridUbicaciones.DataSource, DataTable)
        ' The index is taken from the bound DataRow's position in the table, not from the grid row
        ' index. This stays correct even if the user has re-sorted the grid by clicking a header.
        Dim idx As Integer = dtUbicaciones.Rows.IndexOf(DirectCast(gridUbicaciones.CurrentRow.DataBoundItem, DataRowView).Row)
        ' Table rows and the ubicaciones list are added in the same order, so a table row index is also
        ' the list index. The bound check keeps the list untouched if the two ever differ in
        ' length.
        If idx >= 0 AndAlso idx < ubicaciones.Count Then ubicaciones.RemoveAt(idx)
        dtUbicaciones.Rows.RemoveAt(idx)
    End Sub

    ''' <summary>
    ''' Creates the small button beside a combo, sized to the combo's height, and hands the button,
    ''' combo, permission key, form factory and reload callback to
    ''' modAltaRapidaCombo.VincularAltaRapida unchanged.
    ''' </summary>
    Private Shared Sub AgregarBotonAltaRapida(contenedor As Control, combo As ComboBox, crearFormulario As Func(Of Form), textoAyuda As String, recargar As Action, permiso As String)
        Dim btn = modAltaRapidaCombo.CrearBotonAltaRapida(textoAyuda)
        btn.Location = New Point(combo.Right + 4, combo.Top)
        btn.Size = New Size(26, combo.Height)
        contenedor.Controls.Add(btn)
        modAltaRapidaCombo.VincularAltaRapida(btn, combo, permiso, crearFormulario, recargar)
    End Sub

    Private Sub InicializarGrid()
        Dim dt As New DataTable
        ' DocumentoId is hidden but is the key for the duplicate check in AgregarDocumento and the
        ' value Guardar sends. Folio, Cliente and Total are for display only.
        dt.Columns.Add("DocumentoId", GetType(Long))
        dt.Columns.Add("Folio", GetType(String))
        dt.Columns.Add("Cliente", GetType(String))
        dt.Columns.Add("Total", GetType(Decimal))
        grid.DataSource = dt
        If grid.Columns.Contains("DocumentoId") Then grid.Columns("DocumentoId").Visible = False
        ConfigurarColumnaDe(grid, "Folio", "Folio", 220)
        ConfigurarColumnaDe(grid, "Cliente", "Cliente", 420)
        ConfigurarColumnaDe(grid, "Total", "Total", 130)
        If grid.Columns.Contains("Total") Then grid.Columns("Total").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
    End Sub

    Private Sub CargarVehiculos()
        ' Flattens the availability query into id/descripcion/disponible rows. For example, a row
        ' with placa "ABC-1", a null numero_economico and the motive "En ruta" becomes "ABC-1 - "
        ' followed by "   [NO DISPONIBLE: En ruta]", with disponible set to False.
        CargarCombo(cboVehiculo, Function()
            Dim crudo = ClienteApi.ObtenerVehiculosConDisponibilidad(False, Nothing)
            Dim dt As New DataTable
            dt.Columns.Add("id", GetType(Integer)) : dt.Columns.Add("descripcion", GetType(String))
            dt.Columns.Add("disponible", GetType(Boolean))
            For Each r As DataRow In crudo.Rows
                ' A DBNull motive converts to an empty string through ToString, so a row with no
                ' motive counts as available.
                Dim motivo As String = r("motivo_no_disponible").ToString()
                Dim eco As String = If(IsDBNull(r("numero_economico")), "", r("numero_economico").ToString())
                Dim desc As String = r("placa").ToString() & " - " & eco
                If motivo <> "" Then desc &= "   [NO DISPONIBLE: " & motivo & "]"
                dt.Rows.Add(Convert.ToInt32(r("id")), desc, (motivo = ""))
            Next
            Return dt
        End Function)
    End Sub

    ''' <summary>
    ''' Scans the bound table for the selected id. It returns the whole description, including the
    ''' NO DISPONIBLE tag, when that row is unavailable, and an empty string when the row is
    ''' available, not found, or nothing is bound.
    ''' </summary>
    Private Function MotivoNoDisponible(cbo As ComboBox) As String
        Dim dt = TryCast(cbo.DataSource, DataTable)
        If dt Is Nothing OrElse cbo.SelectedValue Is Nothing Then Return ""
        For Each row As DataRow In dt.Rows
            If Convert.ToInt32(row("id")) = Convert.ToInt32(cbo.SelectedValue) Then
                Return If(Convert.ToBoolean(row("disponible")), "", row("descripcion").ToString())
            End If
        Next
        Return ""
    End Function

    Private Sub CargarChoferes()
        CargarCombo(cboChofer, Function()
            Dim crudo = ClienteApi.ObtenerChoferesConDisponibilidad(False)
            Dim dt As New DataTable
            dt.Columns.Add("id", GetType(Integer)) : dt.Columns.Add("descripcion", GetType(String))
            dt.Columns.Add("disponible", GetType(Boolean))
            For Each r As DataRow In crudo.Rows
                Dim motivo As String = r("motivo_no_disponible").ToString()
                ' Same shape as the vehicle table so that CargarCombo and MotivoNoDisponible work
                ' on either combo. The description is only the driver's name plus the optional
                ' unavailability tag.
                Dim desc As String = r("nombre").ToString()
                If motivo <> "" Then desc &= "   [NO DISPONIBLE: " & motivo & "]"
                dt.Rows.Add(Convert.ToInt32(r("id")), desc, (motivo = ""))
            Next
            Return dt
        End Function)
    End Sub

    Private Sub CargarCombo(cbo As ComboBox, obtenerTabla As Func(Of DataTable))
        ' Before ValueMember is set, SelectedValue can be a whole DataRowView rather than an id,
        ' so only a real id is remembered. After rebinding, that id is reselected, so a reload
        ' after a quick add or a save keeps the user's choice.
        Dim seleccionado = If(cbo.SelectedValue IsNot Nothing AndAlso Not TypeOf cbo.SelectedValue Is DataRowView, cbo.SelectedValue, Nothing)
        cbo.DataSource = obtenerTabla()
        cbo.DisplayMember = "descripcion"
        cbo.ValueMember = "id"
        If seleccionado IsNot Nothing Then cbo.SelectedValue = seleccionado
    End Sub

    Private Sub AgregarDocumento(sender As Object, e As EventArgs)
        Using dlg As New BuscarDocumentoEmbarqueForm()
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim dt = TryCast(grid.DataSource, DataTable)
            For Each r As DataRow In dt.Rows
                ' A document already in the list is refused by id, so selecting it again in the
                ' dialog does nothing but show the notice.
                If Convert.ToInt64(r("DocumentoId")) = dlg.SelectedDocumentoId Then
                    MessageBox.Show("Ese documento ya esta en la lista.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
            Next
            dt.Rows.Add(dlg.SelectedDocumentoId, dlg.SelectedFolio, dlg.SelectedCliente, dlg.SelectedTotal)
        End Using
    End Sub

    Private Sub QuitarDocumento(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        grid.Rows.Remove(grid.CurrentRow)
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' esTercero is True when the trip goes to an outside carrier (rbTercero). Every later
        ' If(esTercero, ...) depends on this meaning.
        Dim esTercero As Boolean = rbTercero.Checked
        If esTercero Then
            If proveedorId = 0 Then
                MessageBox.Show("Elige el fletero (proveedor) al que se le deriva el viaje.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            Dim costo As Decimal
            ' The cost must parse in the current culture and be positive. For example, "0", "-5"
            ' or "abc" are all rejected, while "1500.50" passes.
            If Not Decimal.TryParse(txtCostoFlete.Text, costo) OrElse costo <= 0 Then
                MessageBox.Show("Captura el costo del flete que se le va a pagar al fletero." & vbCrLf & vbCrLf &
                                "Ese importe se le queda a deber: genera un cargo en Cuentas por pagar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        Else
            ' A DataRowView here means the combo has no usable id, such as an empty list where
            ' ValueMember never took effect. That is treated the same as no selection.
            If cboVehiculo.SelectedValue Is Nothing OrElse TypeOf cboVehiculo.SelectedValue Is DataRowView Then
                MessageBox.Show("Selecciona el vehiculo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            If cboChofer.SelectedValue Is Nothing OrElse TypeOf cboChofer.SelectedValue Is DataRowView Then
                MessageBox.Show("Selecciona el chofer.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' Si el vehículo o el chofer elegidos no están disponibles, no se guarda.
            For Each recurso In New (ComboBox, String)() {(cboVehiculo, "El vehiculo"), (cboChofer, "El chofer")}
                ' The vehicle is checked before the driver, and only the first unavailable
                ' resource is reported. Its full description, with the tag, becomes the motive in
                ' the message.
                Dim motivo As String = MotivoNoDisponible(recurso.Item1)
                If motivo <> "" Then
                    MessageBox.Show(Me, recurso.Item2 & " que elegiste no esta disponible:" & vbCrLf & vbCrLf &
                                    motivo & vbCrLf & vbCrLf &
                                    "Elige otro, libera ese embarque, o deriva el viaje a un tercero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
            Next
        End If

        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("Agrega al menos un documento.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Ids are taken in the table's row order, which is the order the documents were added.
        Dim documentoIds As List(Of Long) = dt.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToInt64(r("DocumentoId"))).ToList()
        ' Gastos capturados en la grilla.
        Dim gastos As New List(Of GastoEmbarqueDTO)
        Dim dtGastos = TryCast(gridGastos.DataSource, DataTable)
        If dtGastos IsNot Nothing Then
            For Each r As DataRow In dtGastos.Rows
                ' Reverses the 0 placeholder written by AgregarGasto. For example, a row with
                ' ProveedorId 0 yields a DTO with ProveedorId Nothing, while a row with 12 keeps
                ' 12.
                Dim pid As Integer = Convert.ToInt32(r("ProveedorId"))
                gastos.Add(New GastoEmbarqueDTO With {.Concepto = r("Concepto").ToString(), .ProveedorId = If(pid > 0, pid, CType(Nothing, Integer?)), .Importe = Convert.ToDecimal(r("Importe"))})
            Next
        End If
        Try
            ' For a third-party trip, the vehicle and driver ids go as 0, and the carrier id and
            ' cost are filled. For own fleet, the carrier id is Nothing and the cost is 0D. The
            ' cost is parsed again from the text already validated above.
            Dim folio As Integer = ClienteApi.RegistrarEmbarque(
                Sesion.SucursalPrincipalID, If(esTercero, 0, CInt(cboVehiculo.SelectedValue)),
                If(esTercero, 0, CInt(cboChofer.SelectedValue)), dtpFecha.Value.Date, documentoIds,
                txtObservaciones.Text.Trim(), Sesion.UsuarioActualID, ubicaciones,
                If(rbIdaVuelta.Checked, "IDA_VUELTA", "SOLO_IDA"),
                If(esTercero, "TERCERO", "PROPIO"), If(esTercero, CType(proveedorId, Integer?), Nothing),
                If(esTercero, ConvertirDecimal(txtCostoFlete.Text), 0D), gastos)
            MessageBox.Show("Embarque creado (#" & folio & ").", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The grids and the ubicaciones list are cleared together so they stay aligned. The
            ' date, trip type and carrier mode are left as they were for the next shipment.
            InicializarGrid() : InicializarGridUbicaciones() : InicializarGridGastos() : ubicaciones.Clear() : txtObservaciones.Clear()
            ' With proveedorId back at 0, a following third-party save requires choosing the
            ' carrier again, even though the third-party option remains checked.
            txtCostoFlete.Clear() : txtProveedor.Clear() : proveedorId = 0
            ' Reloaded so the availability flags reflect the shipment just registered, while
            ' CargarCombo tries to keep the current selections.
            CargarVehiculos() : CargarChoferes()
        Catch ex As Exception
            ' On any exception nothing is cleared, so the user can correct the data and save
            ' again.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Decimal.TryParse leaves d at 0 when parsing fails, so unparsable or empty text yields 0
    ''' instead of an exception.
    ''' </summary>
    Private Shared Function ConvertirDecimal(valor As String) As Decimal
        Dim d As Decimal
        Decimal.TryParse(valor, d)
        Return d
    End Function
End Class
