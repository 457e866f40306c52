''' <summary>
''' A Windows Forms screen for maintaining vehicle records, with capture fields on top and a
''' read-only grid of all vehicles below, all data going through ClienteApi. The constructor builds
''' the controls, binds the combos, clears the fields and loads the grid, in that order, because
''' Limpiar resets selections on combos that must already be bound. Picking a grid row fetches that
''' vehicle's detail and fills the fields, and the hidden txtId carries the current id. Guardar
''' sends every field to the API, keeps the returned id for IFormAltaRapida callers, logs the action
''' and reloads. Eliminar deletes or deactivates the vehicle, then clears and reloads.
''' </summary>
Public Class VehiculosForm
    Inherits Form
    Implements IFormAltaRapida

    ''' <summary>
    ''' Stays 0 until a save succeeds, then holds the id that the last GuardarVehiculo call
    ''' returned.
    ''' </summary>
    Private campoIdGuardado As Integer = 0
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' txtId is never shown; an empty txtId means the fields describe a new vehicle, and both
    ''' Guardar and Eliminar test it.
    ''' </summary>
    Private ReadOnly txtId, txtPlaca, txtNumeroEconomico, txtMarca, txtModelo, txtAnio, txtAseguradora, txtNumeroPoliza As New TextBox()
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly dtpPolizaDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpPolizaHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpVerificacionHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtKilometraje As New TextBox()
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo"}
    ' Bloque fiscal SAT (complemento Carta Porte).
    Private ReadOnly cboConfigVehicular, cboPermisoSctTipo As New ComboBox()
    Private ReadOnly txtPermisoSctNumero, txtPesoBrutoVehicular As New TextBox()
    Private ReadOnly chkAplicaCartaPorte As New CheckBox() With {.Text = "Ampara sus viajes con Carta Porte", .AutoSize = True}

    Public Sub New()
        Text = "Vehiculos"
        Width = 1180 : Height = 810
        ' Cargar runs last, so binding the grid happens after the detail fields and combos exist
        ' for GridSeleccion to fill.
        Construir() : CargarCombos() : Limpiar() : Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        txtId.Visible = False : Controls.Add(txtId)
        UiHelpers.AgregarCampo(Me, "Placa", 25, 25, txtPlaca, 110, 24, 95)
        UiHelpers.AgregarCampo(Me, "No. economico", 260, 25, txtNumeroEconomico, 140, 24, 100)
        UiHelpers.AgregarCampo(Me, "Marca", 540, 25, txtMarca, 150, 24, 60)
        UiHelpers.AgregarCampo(Me, "Modelo", 25, 62, txtModelo, 150, 24, 60)
        UiHelpers.AgregarCampo(Me, "Anio", 280, 62, txtAnio, 70, 24, 40)
        txtAnio.TextAlign = HorizontalAlignment.Right
        ' DropDownList restricts the choice to bound catalog rows, so ValorCombo only ever sees
        ' catalog ids, the blank row's DBNull, or no selection.
        UiHelpers.AgregarCampo(Me, "Sucursal", 440, 62, cboSucursal, 220, 24, 70) : cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(Me, "Aseguradora", 25, 99, txtAseguradora, 280, 24, 90)
        UiHelpers.AgregarCampo(Me, "No. poliza", 440, 99, txtNumeroPoliza, 200, 24, 90)
        UiHelpers.AgregarCampo(Me, "Poliza desde", 25, 136, dtpPolizaDesde, 130, 24, 130)
        UiHelpers.AgregarCampo(Me, "Poliza hasta", 320, 136, dtpPolizaHasta, 130, 24, 130)
        UiHelpers.AgregarCampo(Me, "Verificacion hasta", 620, 136, dtpVerificacionHasta, 150, 24, 130)
        UiHelpers.AgregarCampo(Me, "Kilometraje", 25, 173, txtKilometraje, 120, 24, 130)
        txtKilometraje.TextAlign = HorizontalAlignment.Right
        chkActivo.SetBounds(320, 170, 90, 24) : Controls.Add(chkActivo)
        UiHelpers.AgregarCampo(Me, "Config. vehicular", 25, 210, cboConfigVehicular, 160, 24, 120) : cboConfigVehicular.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(Me, "Permiso SCT tipo", 320, 210, cboPermisoSctTipo, 220, 24, 120) : cboPermisoSctTipo.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(Me, "Permiso SCT no.", 25, 247, txtPermisoSctNumero, 160, 24, 120)
        UiHelpers.AgregarCampo(Me, "Peso bruto veh. (kg)", 320, 247, txtPesoBrutoVehicular, 150, 24, 140)
        txtPesoBrutoVehicular.TextAlign = HorizontalAlignment.Right
        chkAplicaCartaPorte.SetBounds(640, 249, 320, 22) : Controls.Add(chkAplicaCartaPorte)

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 940, .Top = 22, .Width = 120}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 940, .Top = 62, .Width = 120}
        Dim btnEliminar As New Button() With {.Text = "Eliminar", .Left = 940, .Top = 102, .Width = 120}
        Controls.AddRange({btnNuevo, btnGuardar, btnEliminar})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar : AddHandler btnEliminar.Click, AddressOf Eliminar

        ' Row clicks reach GridSeleccion through SelectionChanged; full-row, read-only selection
        ' keeps the grid a picker, with all editing done in the fields above.
        grid.SetBounds(25, 290, 1130, 460) : grid.ReadOnly = True : grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect : grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False : grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None : Controls.Add(grid) : AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    Private Sub CargarCombos()
        ' A blank row with a DBNull id is put at position 0, so choosing "(sin sucursal)" saves
        ' the vehicle with no branch instead of forcing one.
        Dim dtSucursales = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        Dim vacio = dtSucursales.NewRow()
        vacio("id") = DBNull.Value : vacio("nombre") = "(sin sucursal)"
        dtSucursales.Rows.InsertAt(vacio, 0)
        cboSucursal.DataSource = dtSucursales : cboSucursal.DisplayMember = "nombre" : cboSucursal.ValueMember = "id"
        ' Catálogos SAT (complemento Carta Porte).
        CargarComboCatalogoSat(cboConfigVehicular, "cat_sat_config_vehicular")
        CargarComboCatalogoSat(cboPermisoSctTipo, "cat_sat_tipo_permiso")
    End Sub

    ' Llena un combo ligado a una tabla catálogo del SAT, poniendo opción en blanco al inicio.
    Private Sub CargarComboCatalogoSat(cbo As ComboBox, tabla As String)
        ' The returned table must have "id" and "descripcion" columns, because the blank row and
        ' the display and value members use those names.
        Dim dt As DataTable = ClienteApi.ObtenerCatalogoSatCombo(tabla)
        Dim vacio = dt.NewRow()
        vacio("id") = DBNull.Value : vacio("descripcion") = "(sin especificar)"
        dt.Rows.InsertAt(vacio, 0)
        cbo.DataSource = dt
        cbo.DisplayMember = "descripcion"
        cbo.ValueMember = "id"
    End Sub

    Private Sub Cargar()
        Dim dt = ClienteApi.ObtenerVehiculos()
        ' Each reload replaces the grid's DataSource, which rebuilds the columns, so headers and
        ' widths have to be set again every time.
        grid.DataSource = dt
        ConfigurarColumna("id", "ID", 45) : ConfigurarColumna("placa", "Placa", 90) : ConfigurarColumna("numero_economico", "No. economico", 100)
        ConfigurarColumna("carta_porte", "Carta Porte", 100)
        ConfigurarColumna("marca", "Marca", 100) : ConfigurarColumna("modelo", "Modelo", 100) : ConfigurarColumna("anio", "Anio", 60)
        ConfigurarColumna("sucursal", "Sucursal", 120) : ConfigurarColumna("aseguradora", "Aseguradora", 140)
        ConfigurarColumna("poliza_vigencia_hasta", "Poliza vence", 100) : ConfigurarColumna("verificacion_vigencia_hasta", "Verificacion vence", 120)
        ConfigurarColumna("kilometraje_actual", "Kilometraje", 100) : ConfigurarColumna("activo", "Activo", 55)
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        ' Columns the API did not return are skipped instead of raising an error. Both assignments
        ' sit inside the single-line If.
        If grid.Columns.Contains(nombre) Then grid.Columns(nombre).HeaderText = encabezado : grid.Columns(nombre).Width = ancho
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' Protects against SelectionChanged firing while the grid is empty or being rebound.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' The grid supplies only the id; the full record comes from a separate detail call, and
        ' when that returns no rows the fields keep their previous contents.
        Dim id = CInt(grid.CurrentRow.Cells("id").Value)
        Dim dt = ClienteApi.ObtenerVehiculoDetalle(id)
        If dt.Rows.Count = 0 Then Return
        Dim r = dt.Rows(0)
        ' Null policy or inspection dates show as today, because a DateTimePicker cannot be empty,
        ' so saving without changes stores today's date for them.
        txtId.Text = id.ToString() : txtPlaca.Text = r("placa").ToString() : txtNumeroEconomico.Text = ValorTexto(r("numero_economico")) : txtMarca.Text = ValorTexto(r("marca")) : txtModelo.Text = ValorTexto(r("modelo")) : txtAnio.Text = ValorTexto(r("anio")) : SetCombo(cboSucursal, r("sucursal_id")) : txtAseguradora.Text = ValorTexto(r("aseguradora")) : txtNumeroPoliza.Text = ValorTexto(r("numero_poliza")) : dtpPolizaDesde.Value = If(IsDBNull(r("poliza_vigencia_desde")), DateTime.Today, CDate(r("poliza_vigencia_desde"))) : dtpPolizaHasta.Value = If(IsDBNull(r("poliza_vigencia_hasta")), DateTime.Today, CDate(r("poliza_vigencia_hasta"))) : dtpVerificacionHasta.Value = If(IsDBNull(r("verificacion_vigencia_hasta")), DateTime.Today, CDate(r("verificacion_vigencia_hasta"))) : txtKilometraje.Text = CDec(r("kilometraje_actual")).ToString() : chkActivo.Checked = Convert.ToBoolean(r("activo"))
        SetCombo(cboConfigVehicular, r("config_vehicular_clave"))
        SetCombo(cboPermisoSctTipo, r("permiso_sct_tipo"))
        txtPermisoSctNumero.Text = ValorTexto(r("permiso_sct_numero"))
        txtPesoBrutoVehicular.Text = CDec(r("peso_bruto_vehicular")).ToString()
        ' A null aplica_carta_porte is read as not applying.
        chkAplicaCartaPorte.Checked = Not IsDBNull(r("aplica_carta_porte")) AndAlso Convert.ToBoolean(r("aplica_carta_porte"))
    End Sub

    Private Sub Limpiar()
        ' Combos go to index -1 rather than to the blank row, and ValorCombo turns that into
        ' DBNull just as it does for the blank row. Kilometraje starts at "0" and the vehicle
        ' starts active.
        txtId.Clear() : txtPlaca.Clear() : txtNumeroEconomico.Clear() : txtMarca.Clear() : txtModelo.Clear() : txtAnio.Clear() : cboSucursal.SelectedIndex = -1 : txtAseguradora.Clear() : txtNumeroPoliza.Clear() : dtpPolizaDesde.Value = DateTime.Today : dtpPolizaHasta.Value = DateTime.Today : dtpVerificacionHasta.Value = DateTime.Today : txtKilometraje.Text = "0" : chkActivo.Checked = True
        cboConfigVehicular.SelectedIndex = -1 : cboPermisoSctTipo.SelectedIndex = -1 : txtPermisoSctNumero.Clear() : txtPesoBrutoVehicular.Text = "0" : chkAplicaCartaPorte.Checked = False
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtPlaca.Text) Then
            MessageBox.Show("Captura la placa.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' Decided before saving, because txtId is overwritten afterward and the log entry must
        ' still show whether this was a create or an update.
        Dim esNuevo = String.IsNullOrWhiteSpace(txtId.Text)
        ' Each value is either a catalog id or DBNull, and DBNull becomes Nothing in the call
        ' below.
        Dim sucursalId = ValorCombo(cboSucursal), configVehicular = ValorCombo(cboConfigVehicular), permisoTipo = ValorCombo(cboPermisoSctTipo)
        ' The plate is trimmed and upper-cased, so " abc123 " is sent as "ABC123". Id 0 marks a
        ' new record. A blank year becomes Nothing, and blank kilometraje or gross weight become
        ' 0.
        campoIdGuardado = ClienteApi.GuardarVehiculo(If(esNuevo, 0, CInt(txtId.Text)), txtPlaca.Text.Trim().ToUpperInvariant(), txtNumeroEconomico.Text, txtMarca.Text, txtModelo.Text, If(Not String.IsNullOrWhiteSpace(txtAnio.Text), Integer.Parse(txtAnio.Text), CType(Nothing, Integer?)), If(Not IsDBNull(sucursalId), CInt(sucursalId), CType(Nothing, Integer?)), txtAseguradora.Text, txtNumeroPoliza.Text, dtpPolizaDesde.Value.Date, dtpPolizaHasta.Value.Date, dtpVerificacionHasta.Value.Date, Decimal.Parse(If(String.IsNullOrWhiteSpace(txtKilometraje.Text), "0", txtKilometraje.Text)), chkActivo.Checked, If(IsDBNull(configVehicular), CStr(Nothing), configVehicular.ToString()), If(IsDBNull(permisoTipo), CStr(Nothing), permisoTipo.ToString()), txtPermisoSctNumero.Text, Decimal.Parse(If(String.IsNullOrWhiteSpace(txtPesoBrutoVehicular.Text), "0", txtPesoBrutoVehicular.Text)), chkAplicaCartaPorte.Checked)
        ' Writing the new id back to txtId makes the next Guardar an update of the same vehicle
        ' instead of a second insert.
        txtId.Text = campoIdGuardado.ToString() : ClienteApi.RegistrarBitacora(If(esNuevo, "CREAR", "ACTUALIZAR"), "vehiculos", txtId.Text, txtPlaca.Text)
        ' Reloads the grid so the saved values and any new row appear.
        Cargar()
    End Sub

    Private Sub Eliminar(sender As Object, e As EventArgs)
        ' Nothing is loaded in the fields, so there is nothing to delete.
        If String.IsNullOrWhiteSpace(txtId.Text) Then Return
        If MessageBox.Show("¿Eliminar el vehiculo seleccionado?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' EliminarOBaja returns True when the row was deleted and False when it was only
        ' deactivated, and the log action and the message below follow that result.
        Dim eliminado = ClienteApi.EliminarOBaja("log_vehiculos", CInt(txtId.Text), "") : ClienteApi.RegistrarBitacora(If(eliminado, "ELIMINAR", "DESACTIVAR"), "vehiculos", txtId.Text, txtPlaca.Text)
        If Not eliminado Then MessageBox.Show("El vehiculo tiene movimientos relacionados, se desactivo en vez de eliminarse.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Clears the fields so txtId no longer points at the removed or deactivated vehicle, then
        ' refreshes the list.
        Limpiar() : Cargar()
    End Sub

    Private Shared Function ValorTexto(valor As Object) As String
        ' Turns Nothing and DBNull into "", so missing optional columns show as empty text boxes.
        Return If(valor Is Nothing OrElse IsDBNull(valor), "", valor.ToString())
    End Function
    Private Shared Function ValorCombo(cbo As ComboBox) As Object
        ' A DataRowView in SelectedValue means the value member is not applied yet, so it counts
        ' as no selection, like Nothing.
        Return If(cbo.SelectedValue Is Nothing OrElse TypeOf cbo.SelectedValue Is DataRowView, CObj(DBNull.Value), cbo.SelectedValue)
    End Function
    Private Shared Sub SetCombo(cbo As ComboBox, valor As Object)
        ' A null key clears the selection instead of trying to match a value the combo does not
        ' contain.
        If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then cbo.SelectedValue = valor Else cbo.SelectedIndex = -1
    End Sub
End Class
