' Windows Forms screen for maintaining vehicles: it shows the server's vehicle list in a grid,
' loads the selected vehicle into the edit fields, and saves or deletes it through ClienteApi.
' Control flows from grid selection to GridSeleccion to the fields, and from the buttons to
' Guardar, Eliminar or Limpiar; each save or delete ends by calling Cargar to rebind the grid. The
' hidden txtId is the shared state that decides between insert and update. The constructor runs
' layout, combo loading, clearing and list loading in that order, then attaches the catalog panel
' to the already populated grid.
Imports System.Data
Imports System.Windows.Forms
Imports TELTAREL.UiHelpers
Public Class VehiculosForm
    Implements IFormAltaRapida

    ' Alta rapida: ultimo Id guardado y constructor alterno que abre el
    ' panel del catalogo en la posicion indicada.
    Private campoIdGuardado As Integer = 0

    ''' <summary>
    ''' Assigned only in the parameterless constructor, after the grid has data, so it is set before
    ''' any Shown handler can use it.
    ''' </summary>
    Private ReadOnly catPanel As CatalogoPanel

    ''' <summary>
    ''' Holds 0 until a save succeeds, then the Id returned by the server, so a caller that opened
    ''' this form for a quick add can read the new vehicle's Id.
    ''' </summary>
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    ''' <summary>
    ''' Chains to the parameterless constructor first so catPanel exists, then defers AbrirEn to the
    ''' Shown event so the panel opens only once the form is visible.
    ''' </summary>
    Public Sub New(abrirEn As Integer)
        Me.New()
        AddHandler Shown, Sub() catPanel.AbrirEn(abrirEn)
    End Sub

    Public Sub New()
        Text = "Vehiculos"
        Width = 1180
        Height = 810

        ' Order matters: combos need their DataSource before Limpiar can reset them to index -1,
        ' and Cargar binds the grid before CatalogoPanel.Aplicar receives it.
        Construir()
        CargarCombos()
        Limpiar()
        Cargar()

        ' The panel gets the grid plus three column names that Cargar also configures.
        catPanel = CatalogoPanel.Aplicar(Me, grid,
            New String() {"carta_porte", "aseguradora", "sucursal"})
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' txtId is never shown; its text is the current vehicle's Id, and it is blank while a new
        ' vehicle is being entered.
        txtId.Visible = False
        Controls.Add(txtId)

        AgregarCampo(Me, "Placa", 25, 25, txtPlaca, 110, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        AgregarCampo(Me, "No. economico", 260, 25, txtNumeroEconomico, 140, 24, 100, Nothing)
        AgregarCampo(Me, "Marca", 540, 25, txtMarca, 150, 24, 60, Nothing)
        AgregarCampo(Me, "Modelo", 25, 62, txtModelo, 150, 24, 60, Nothing)
        AgregarCampo(Me, "Anio", 280, 62, txtAnio, 70, 24, 40, Nothing)
        txtAnio.TextAlign = HorizontalAlignment.Right
        AgregarCampo(Me, "Sucursal", 440, 62, cboSucursal, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        AgregarCampo(Me, "Aseguradora", 25, 99, txtAseguradora, 280, 24, 90, Nothing)
        AgregarCampo(Me, "No. poliza", 440, 99, txtNumeroPoliza, 200, 24, 90, Nothing)
        AgregarCampo(Me, "Poliza desde", 25, 136, dtpPolizaDesde, 130, 24, 130, Nothing)
        AgregarCampo(Me, "Poliza hasta", 320, 136, dtpPolizaHasta, 130, 24, 130, Nothing)
        AgregarCampo(Me, "Verificacion hasta", 620, 136, dtpVerificacionHasta, 150, 24, 130, Nothing)
        AgregarCampo(Me, "Kilometraje", 25, 173, txtKilometraje, 120, 24, 130, Nothing)
        txtKilometraje.TextAlign = HorizontalAlignment.Right
        chkActivo.SetBounds(320, 170, 90, 24)
        Controls.Add(chkActivo)

        AgregarCampo(Me, "Config. vehicular", 25, 210, cboConfigVehicular, 160, 24, 120, Nothing)
        cboConfigVehicular.DropDownStyle = ComboBoxStyle.DropDownList
        AgregarCampo(Me, "Permiso SCT tipo", 320, 210, cboPermisoSctTipo, 220, 24, 120, Nothing)
        cboPermisoSctTipo.DropDownStyle = ComboBoxStyle.DropDownList
        AgregarCampo(Me, "Permiso SCT no.", 25, 247, txtPermisoSctNumero, 160, 24, 120, Nothing)
        AgregarCampo(Me, "Peso bruto veh. (kg)", 320, 247, txtPesoBrutoVehicular, 150, 24, 140, Nothing)
        txtPesoBrutoVehicular.TextAlign = HorizontalAlignment.Right
        chkAplicaCartaPorte.SetBounds(640, 249, 320, 22)
        Controls.Add(chkAplicaCartaPorte)

        ' The buttons are locals because only their Click handlers need them after layout.
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Left = 940, .Top = 22, .Width = 120}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = 940, .Top = 62, .Width = 120}
        Dim btnEliminar As New Button With {.Text = "Eliminar", .Left = 940, .Top = 102, .Width = 120}
        Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnEliminar})

        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnEliminar.Click, AddressOf Eliminar

        AgregarCampo(Me, "No. serie (VIN)", 25, 284, txtNumeroSerie, 160, 24, 120, Nothing)
        AgregarCampo(Me, "Uso", 320, 284, txtUso, 150, 24, 120, Nothing)
        AgregarCampo(Me, "Propietario", 640, 284, txtPropietario, 300, 24, 80, Nothing)
        chkSinPlaca.SetBounds(25, 318, 520, 22)
        Controls.Add(chkSinPlaca)

        ' The policy grid is read-only and only receives data from GridSeleccion; Limpiar unbinds
        ' it.
        gridPolizas.SetBounds(25, 650, 1130, 110)
        gridPolizas.ReadOnly = True
        gridPolizas.AllowUserToAddRows = False
        gridPolizas.RowHeadersVisible = False
        gridPolizas.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(gridPolizas)

        ' Full-row selection plus the SelectionChanged handler make clicking any cell load that
        ' row's vehicle into the fields.
        grid.SetBounds(25, 346, 1130, 298)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    ' Pobla los combos: sucursal y los catalogos del SAT (config vehicular y
    ' tipo de permiso SCT).
    Private Sub CargarCombos()
        Dim tSucursal = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        ' A placeholder row with a DBNull id sits at index 0, so choosing "(sin sucursal)" makes
        ' ValorCombo return DBNull and Guardar send no branch.
        Dim vacioS = tSucursal.NewRow()
        vacioS("id") = DBNull.Value
        vacioS("nombre") = "(sin sucursal)"
        tSucursal.Rows.InsertAt(vacioS, 0)
        cboSucursal.DataSource = tSucursal
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"

        CargarComboCatalogoSat(cboConfigVehicular, "cat_sat_config_vehicular")
        CargarComboCatalogoSat(cboPermisoSctTipo, "cat_sat_tipo_permiso")
    End Sub

    ''' <summary>
    ''' Same placeholder scheme as the branch combo, but SAT catalogs use a "descripcion" column,
    ''' and the selected id is later sent as a string key.
    ''' </summary>
    Private Sub CargarComboCatalogoSat(cbo As ComboBox, tabla As String)
        Dim t = ClienteApi.ObtenerCatalogoSatCombo(tabla)
        Dim vacio = t.NewRow()
        vacio("id") = DBNull.Value
        vacio("descripcion") = "(sin especificar)"
        t.Rows.InsertAt(vacio, 0)
        cbo.DataSource = t
        cbo.DisplayMember = "descripcion"
        cbo.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Rebinding replaces the whole table, so it runs after every save or delete; rebinding can
    ''' also change the current row and raise SelectionChanged.
    ''' </summary>
    Private Sub Cargar()
        Dim tabla = ClienteApi.ObtenerVehiculos()
        grid.DataSource = tabla

        ConfigurarColumna("id", "ID", 45)
        ConfigurarColumna("placa", "Placa", 90)
        ConfigurarColumna("numero_economico", "No. economico", 100)
        ConfigurarColumna("carta_porte", "Carta Porte", 100)
        ConfigurarColumna("marca", "Marca", 100)
        ConfigurarColumna("modelo", "Modelo", 100)
        ConfigurarColumna("anio", "Anio", 60)
        ConfigurarColumna("sucursal", "Sucursal", 120)
        ConfigurarColumna("aseguradora", "Aseguradora", 140)
        ConfigurarColumna("poliza_vigencia_hasta", "Poliza vence", 100)
        ConfigurarColumna("verificacion_vigencia_hasta", "Verificacion vence", 120)
        ConfigurarColumna("kilometraje_actual", "Kilometraje", 100)
        ConfigurarColumna("activo", "Activo", 55)
    End Sub

    ''' <summary>
    ''' Columns the server did not return are skipped instead of failing, so the list query can
    ''' change without breaking this screen.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Loads a fresh detail row from the server instead of reading the list row, because the list
    ''' lacks fields such as the permit, VIN or owner.
    ''' </summary>
    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            Return
        End If

        ' The id comes from the list grid's "id" column, so Cargar's table must keep that column.
        Dim id = CInt(grid.CurrentRow.Cells("id").Value)
        Dim tabla = ClienteApi.ObtenerVehiculoDetalle(id)
        ' If the vehicle no longer exists on the server, the fields keep their previous values.
        If tabla.Rows.Count = 0 Then
            Return
        End If

        Dim fila = tabla.Rows(0)
        txtId.Text = id.ToString()
        txtPlaca.Text = fila("placa").ToString()
        txtNumeroEconomico.Text = ValorTexto(fila("numero_economico"))
        txtMarca.Text = ValorTexto(fila("marca"))
        txtModelo.Text = ValorTexto(fila("modelo"))
        txtAnio.Text = ValorTexto(fila("anio"))
        SetCombo(cboSucursal, fila("sucursal_id"))
        txtAseguradora.Text = ValorTexto(fila("aseguradora"))
        txtNumeroPoliza.Text = ValorTexto(fila("numero_poliza"))
        ' A missing date is shown as today, so saving without touching it stores today's date
        ' rather than an empty value.
        dtpPolizaDesde.Value = If(IsDBNull(fila("poliza_vigencia_desde")), Date.Today, CDate(fila("poliza_vigencia_desde")))
        dtpPolizaHasta.Value = If(IsDBNull(fila("poliza_vigencia_hasta")), Date.Today, CDate(fila("poliza_vigencia_hasta")))
        dtpVerificacionHasta.Value = If(IsDBNull(fila("verificacion_vigencia_hasta")), Date.Today, CDate(fila("verificacion_vigencia_hasta")))
        txtKilometraje.Text = CDec(fila("kilometraje_actual")).ToString()
        chkActivo.Checked = Convert.ToBoolean(fila("activo"))
        SetCombo(cboConfigVehicular, fila("config_vehicular_clave"))
        SetCombo(cboPermisoSctTipo, fila("permiso_sct_tipo"))
        txtPermisoSctNumero.Text = ValorTexto(fila("permiso_sct_numero"))
        txtPesoBrutoVehicular.Text = CDec(fila("peso_bruto_vehicular")).ToString()
        ' A null flag is shown unchecked; DBNull is tested first because Convert.ToBoolean cannot
        ' take it.
        chkAplicaCartaPorte.Checked = Not IsDBNull(fila("aplica_carta_porte")) AndAlso Convert.ToBoolean(fila("aplica_carta_porte"))
        txtNumeroSerie.Text = ValorTexto(fila("numero_serie"))
        txtUso.Text = ValorTexto(fila("uso"))
        txtPropietario.Text = ValorTexto(fila("propietario"))
        chkSinPlaca.Checked = Not IsDBNull(fila("sin_placa")) AndAlso Convert.ToBoolean(fila("sin_placa"))
        ' The policy history is refetched for each selection, then labelled by ConfigurarPolizas.
        gridPolizas.DataSource = ClienteApi.ObtenerPolizasVehiculo(id)
        ConfigurarPolizas()
    End Sub

    ' Rotula las columnas del grid de polizas (solo informativo).
    Private Sub ConfigurarPolizas()
        Dim encabezados As New Dictionary(Of String, String) From {
            {"aseguradora", "Aseguradora"},
            {"numero_poliza", "Poliza"},
            {"vigencia_desde", "Desde"},
            {"vigencia_hasta", "Hasta"},
            {"prima", "Prima"},
            {"forma_pago", "Forma de pago"},
            {"proximo_pago", "Prox. pago"},
            {"pago_realizado", "Pago"},
            {"estatus", "Estatus"},
            {"contratante", "Contratante"},
            {"cobertura", "Cobertura"},
            {"situacion", "Situacion"}
        }
        For Each par In encabezados
            If gridPolizas.Columns.Contains(par.Key) Then
                gridPolizas.Columns(par.Key).HeaderText = par.Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets the form to new-vehicle mode: the blank txtId makes the next Guardar an insert,
    ''' kilometers and weight start at "0", and Active starts checked.
    ''' </summary>
    Private Sub Limpiar()
        txtId.Clear()
        txtPlaca.Clear()
        txtNumeroEconomico.Clear()
        txtMarca.Clear()
        txtModelo.Clear()
        txtAnio.Clear()
        ' Index -1 leaves SelectedValue as Nothing, which ValorCombo turns into DBNull just like
        ' the placeholder row.
        cboSucursal.SelectedIndex = -1
        txtAseguradora.Clear()
        txtNumeroPoliza.Clear()
        dtpPolizaDesde.Value = Date.Today
        dtpPolizaHasta.Value = Date.Today
        dtpVerificacionHasta.Value = Date.Today
        txtKilometraje.Text = "0"
        chkActivo.Checked = True
        cboConfigVehicular.SelectedIndex = -1
        cboPermisoSctTipo.SelectedIndex = -1
        txtPermisoSctNumero.Clear()
        txtPesoBrutoVehicular.Text = "0"
        chkAplicaCartaPorte.Checked = False
        txtNumeroSerie.Clear()
        txtUso.Clear()
        txtPropietario.Clear()
        chkSinPlaca.Checked = False
        gridPolizas.DataSource = Nothing
    End Sub

    ''' <summary>
    ''' Plate is the only required field; the numeric fields may be blank but must parse when
    ''' filled.
    ''' </summary>
    Private Sub Guardar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtPlaca.Text) Then
            MessageBox.Show("Captura la placa.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim anioTmp As Integer, kmTmp As Decimal, pesoTmp As Decimal
        ' A blank field passes and a filled one must parse with the current culture: year ""
        ' passes, year "20x5" shows the warning and nothing is sent.
        If (Not String.IsNullOrWhiteSpace(txtAnio.Text) AndAlso Not Integer.TryParse(txtAnio.Text, anioTmp)) OrElse
           (Not String.IsNullOrWhiteSpace(txtKilometraje.Text) AndAlso Not Decimal.TryParse(txtKilometraje.Text, kmTmp)) OrElse
           (Not String.IsNullOrWhiteSpace(txtPesoBrutoVehicular.Text) AndAlso Not Decimal.TryParse(txtPesoBrutoVehicular.Text, pesoTmp)) Then
            MessageBox.Show("Anio, kilometraje y peso bruto deben ser numericos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Insert versus update is decided only by txtId; an insert sends Id 0 so the server
        ' assigns one.
        Dim nuevo = String.IsNullOrWhiteSpace(txtId.Text)
        Dim sucursal = ValorCombo(cboSucursal)
        Dim configClave = ValorCombo(cboConfigVehicular)
        Dim permisoTipo = ValorCombo(cboPermisoSctTipo)
        ' Blank year or unselected combos become Nothing, blank kilometers or weight become 0, and
        ' plate and VIN are trimmed and upper-cased, so " abc-12 " is sent as "ABC-12".
        campoIdGuardado = ClienteApi.GuardarVehiculo(
            If(nuevo, 0, CInt(txtId.Text)),
            txtPlaca.Text.Trim().ToUpperInvariant(),
            txtNumeroEconomico.Text,
            txtMarca.Text,
            txtModelo.Text,
            If(String.IsNullOrWhiteSpace(txtAnio.Text), CType(Nothing, Integer?), Integer.Parse(txtAnio.Text)),
            If(IsDBNull(sucursal), CType(Nothing, Integer?), CInt(sucursal)),
            txtAseguradora.Text,
            txtNumeroPoliza.Text,
            dtpPolizaDesde.Value.Date,
            dtpPolizaHasta.Value.Date,
            dtpVerificacionHasta.Value.Date,
            Decimal.Parse(If(String.IsNullOrWhiteSpace(txtKilometraje.Text), "0", txtKilometraje.Text)),
            chkActivo.Checked,
            If(IsDBNull(configClave), Nothing, configClave.ToString()),
            If(IsDBNull(permisoTipo), Nothing, permisoTipo.ToString()),
            txtPermisoSctNumero.Text,
            Decimal.Parse(If(String.IsNullOrWhiteSpace(txtPesoBrutoVehicular.Text), "0", txtPesoBrutoVehicular.Text)),
            chkAplicaCartaPorte.Checked,
            txtNumeroSerie.Text.Trim().ToUpperInvariant(),
            txtUso.Text.Trim(),
            txtPropietario.Text.Trim(),
            chkSinPlaca.Checked)
        ' Storing the returned Id in txtId means a second click on Guardar updates the same
        ' vehicle instead of creating a duplicate.
        txtId.Text = campoIdGuardado.ToString()
        ' The log entry uses the Id just returned and the plate text as typed, and records CREAR
        ' or ACTUALIZAR according to the mode chosen before the save.
        ClienteApi.RegistrarBitacora(If(nuevo, "CREAR", "ACTUALIZAR"), "vehiculos", txtId.Text, txtPlaca.Text)
        Cargar()
    End Sub

    ''' <summary>
    ''' Does nothing while no vehicle is loaded, and asks for confirmation before calling the
    ''' server.
    ''' </summary>
    Private Sub Eliminar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then
            Return
        End If

        If MessageBox.Show("¿Eliminar el vehiculo seleccionado?", Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        ' The server reports true for a physical delete and false when it only deactivated the
        ' record; that result chooses the log action and whether the user is told.
        Dim eliminado = ClienteApi.EliminarOBaja("log_vehiculos", CInt(txtId.Text), "")
        ClienteApi.RegistrarBitacora(If(eliminado, "ELIMINAR", "DESACTIVAR"), "vehiculos", txtId.Text, txtPlaca.Text)
        If Not eliminado Then
            MessageBox.Show("El vehiculo tiene movimientos relacionados, se desactivo en vez de eliminarse.", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' Clears the fields before reloading so the removed vehicle's Id is not left in txtId for
        ' a later save.
        Limpiar()
        Cargar()
    End Sub

    ''' <summary>
    ''' Turns Nothing or DBNull into an empty string, so null database fields appear as blank text
    ''' boxes.
    ''' </summary>
    Private Shared Function ValorTexto(valor As Object) As String
        If valor Is Nothing OrElse IsDBNull(valor) Then
            Return ""
        End If
        Return valor.ToString()
    End Function

    ''' <summary>
    ''' Returns DBNull for both no selection and the placeholder row; a DataRowView value appears
    ''' when SelectedValue returns the bound row instead of its id, and it is also treated as no
    ''' value.
    ''' </summary>
    Private Shared Function ValorCombo(cbo As ComboBox) As Object
        If cbo.SelectedValue Is Nothing OrElse TypeOf cbo.SelectedValue Is DataRowView Then
            Return DBNull.Value
        End If
        Return cbo.SelectedValue
    End Function

    ''' <summary>
    ''' Selects by value for real keys and clears the selection for null ones, so a vehicle without
    ''' a branch shows an empty combo rather than the placeholder.
    ''' </summary>
    Private Shared Sub SetCombo(cbo As ComboBox, valor As Object)
        If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then
            cbo.SelectedValue = valor
        Else
            cbo.SelectedIndex = -1
        End If
    End Sub

End Class
