''' <summary>Catalogo de repositorios financieros: cajas de efectivo por sucursal, cuentas de banco y el banco corporativo. Cada uno se liga a una cuenta contable.</summary>
Public Class RepositoriosFinancierosForm
    Inherits Form
    Implements IFormAltaRapida

    ''' <summary>
    ''' Holds the id that GuardarRepositorio returned on the last save and is exposed through
    ''' IdGuardado, so a caller that opened this form for a quick add can read the new repository's
    ''' id; it stays 0 until Guardar runs.
    ''' </summary>
    Private campoIdGuardado As Integer = 0
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtId As New TextBox()
    Private ReadOnly selEmpresa As New SelectorEmpresa(False)
    Private ReadOnly cboSucursal, cboTipo As New ComboBox()
    Private ReadOnly txtCodigo, txtNombre As New TextBox()
    Private ReadOnly cboCuentaContable, cboMoneda, cboResponsable, cboEntregaA As New ComboBox()
    Private ReadOnly selAcreedor As New SelectorTercero(True)
    Private ReadOnly btnQuitarAcreedor As New Button() With {.Text = "✕", .FlatStyle = FlatStyle.Flat}
    Private ReadOnly txtSaldoActual As New TextBox() With {.ReadOnly = True}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo"}
    Private ReadOnly chkSoloResponsable As New CheckBox() With {.Text = "Solo el responsable y sus autorizados sacan dinero", .Checked = True}
    Private ReadOnly chkRecibeValidacion As New CheckBox() With {.Text = "Recibe con validación (cuenta y acepta lo que le mandan)"}
    Private ReadOnly chkFaltanteNomina As New CheckBox() With {.Text = "Lo que falte al recibir va a la nómina de quien lo envió"}
    ' True mientras se llenan los toggles desde un repositorio: no dispara
    ' el guardado automatico por cada cambio de codigo.
    Private llenandoRecepcion As Boolean
    Private ReadOnly btnAutorizados As New Button() With {.Text = "Autorizados…"}
    ''' <summary>
    ''' Comma-separated raw user ids of the extra authorized people, read through
    ''' LibroRepositorioForm.IdsDe; Limpiar resets it to "" and ElegirAutorizados rewrites it with
    ''' String.Join only after the server accepts the new list.
    ''' </summary>
    Private autorizadosIds As String = ""

    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    ''' <summary>
    ''' The order matters: Construir creates and places the controls, and CargarCombos binds their
    ''' data sources. Limpiar can only select the placeholder rows and the first currency once the
    ''' combos are bound. Cargar fills the grid last, and the theme is applied after every control
    ''' exists.
    ''' </summary>
    Public Sub New()
        Text = "Repositorios financieros"
        Width = 900
        Height = 640

        Construir()
        CargarCombos()
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

#Region "Layout"

    ''' <summary>
    ''' Adds the panel to the form itself and docks a dark title bar at its top, so callers only add
    ''' their own children to the returned panel and start them below the 26-pixel title.
    ''' </summary>
    Private Function CrearGrupo(titulo As String, left As Integer, top As Integer, width As Integer, height As Integer) As Panel
        Dim caja As New Panel() With {.Left = left, .Top = top, .Width = width, .Height = height, .BorderStyle = BorderStyle.FixedSingle}
        Dim lblTitulo As New Label() With {
            .Text = titulo,
            .Dock = DockStyle.Top,
            .Height = 26,
            .BackColor = Color.FromArgb(23, 42, 74),
            .ForeColor = Color.White,
            .Font = New Font(Font.FontFamily, 10, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        lblTitulo.Padding = New Padding(8, 0, 0, 0)
        caja.Controls.Add(lblTitulo)
        Controls.Add(caja)
        Return caja
    End Function

    Private Sub Construir()
        ' txtId vive oculto y se conserva como persistencia de la seleccion
        ' actual (alta vs edicion), pero la captura la hace el grid.
        txtId.Visible = False
        Controls.Add(txtId)

        ' ===== Repositorio financiero =====
        Dim grupo As Panel = CrearGrupo("Repositorio financiero", 20, 15, 840, 274)
        grupo.Controls.Add(New Label() With {.Text = "Empresa", .Left = 15, .Top = 40, .Width = 90})
        Dim btnAltaEmpresa As Button = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar empresa nueva")
        btnAltaEmpresa.Location = New Point(314, 37)
        btnAltaEmpresa.Size = New Size(26, 24)
        grupo.Controls.Add(btnAltaEmpresa)
        ' After a company is added through the quick-add button, the callback reloads every combo
        ' and then selects the new company's id in the selector.
        modAltaRapidaCombo.VincularAltaRapida(btnAltaEmpresa, "posEmpresas", Function() New EmpresasForm(), AddressOf CargarCombos, Sub(idNueva) selEmpresa.Fijar(idNueva))
        selEmpresa.ColocarEn(Me, grupo, 140, 37, 170, 24, btnAltaEmpresa)
        grupo.Controls.Add(New Label() With {.Text = "Sucursal", .Left = 380, .Top = 40, .Width = 80})
        cboSucursal.SetBounds(470, 37, 170, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        grupo.Controls.Add(cboSucursal)

        grupo.Controls.Add(New Label() With {.Text = "Tipo", .Left = 15, .Top = 74, .Width = 90})
        cboTipo.SetBounds(140, 71, 220, 24)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' These strings are saved verbatim as the repository type. "BANCO" is compared literally
        ' in AbrirComisiones and GridSeleccion, so renaming an item silently changes those checks.
        cboTipo.Items.AddRange(New Object() {"CAJA_EFECTIVO_SUCURSAL", "EFECTIVO", "BANCO"})
        grupo.Controls.Add(cboTipo)
        chkSoloResponsable.SetBounds(380, 71, 330, 24)
        grupo.Controls.Add(chkSoloResponsable)
        btnAutorizados.SetBounds(715, 69, 115, 28)
        grupo.Controls.Add(btnAutorizados)
        Dim tipCaja As New ToolTip()
        tipCaja.SetToolTip(chkSoloResponsable, "Prendido: solo el responsable y sus autorizados pueden pagar, retirar, traspasar o entregar dinero de este repositorio. Lo que entra (entregas y cortes) sigue llegando. Un banco sin autorizados lo mueve cualquiera con permiso.")
        tipCaja.SetToolTip(btnAutorizados, "Quiénes más, además del responsable, pueden sacar dinero de aquí")
        AddHandler btnAutorizados.Click, AddressOf ElegirAutorizados

        grupo.Controls.Add(New Label() With {.Text = "Codigo", .Left = 15, .Top = 108, .Width = 90})
        txtCodigo.SetBounds(140, 105, 150, 24)
        grupo.Controls.Add(txtCodigo)
        grupo.Controls.Add(New Label() With {.Text = "Nombre", .Left = 320, .Top = 108, .Width = 80})
        txtNombre.SetBounds(410, 105, 280, 24)
        grupo.Controls.Add(txtNombre)

        grupo.Controls.Add(New Label() With {.Text = "Cuenta contable", .Left = 15, .Top = 142, .Width = 100})
        cboCuentaContable.SetBounds(140, 139, 320, 24)
        cboCuentaContable.DropDownStyle = ComboBoxStyle.DropDownList
        grupo.Controls.Add(cboCuentaContable)
        Dim btnAltaCuenta As Button = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar cuenta contable nueva")
        btnAltaCuenta.Location = New Point(cboCuentaContable.Right + 4, cboCuentaContable.Top)
        btnAltaCuenta.Size = New Size(26, cboCuentaContable.Height)
        grupo.Controls.Add(btnAltaCuenta)
        modAltaRapidaCombo.VincularAltaRapida(btnAltaCuenta, cboCuentaContable, "posCuentasContables", Function() New CuentasContablesForm(), AddressOf CargarCombos)

        grupo.Controls.Add(New Label() With {.Text = "Moneda", .Left = 15, .Top = 176, .Width = 90})
        cboMoneda.SetBounds(140, 173, 90, 24)
        cboMoneda.DropDownStyle = ComboBoxStyle.DropDownList
        grupo.Controls.Add(cboMoneda)
        Dim btnAltaMoneda As Button = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar moneda nueva")
        btnAltaMoneda.Location = New Point(cboMoneda.Right + 4, cboMoneda.Top)
        btnAltaMoneda.Size = New Size(26, cboMoneda.Height)
        grupo.Controls.Add(btnAltaMoneda)
        modAltaRapidaCombo.VincularAltaRapida(btnAltaMoneda, cboMoneda, "posMonedas", Function() CatalogoSimpleForm.Para("sis_monedas", False), AddressOf CargarCombos)

        grupo.Controls.Add(New Label() With {.Text = "Responsable", .Left = 280, .Top = 176, .Width = 90})
        cboResponsable.SetBounds(380, 173, 220, 24)
        cboResponsable.DropDownStyle = ComboBoxStyle.DropDownList
        grupo.Controls.Add(cboResponsable)
        grupo.Controls.Add(New Label() With {.Text = "Entrega a", .Left = 620, .Top = 176, .Width = 70})
        cboEntregaA.SetBounds(700, 173, 130, 24)
        cboEntregaA.DropDownStyle = ComboBoxStyle.DropDownList
        grupo.Controls.Add(cboEntregaA)

        grupo.Controls.Add(New Label() With {.Text = "Saldo actual", .Left = 15, .Top = 210, .Width = 90})
        txtSaldoActual.SetBounds(140, 207, 150, 24)
        grupo.Controls.Add(txtSaldoActual)

        ' ===== Destino final del saldo =====
        grupo.Controls.Add(New Label() With {.Text = "o termina en acreedor", .Left = 320, .Top = 210, .Width = 145})
        ' The value returned by ColocarEn is used as the horizontal position for the clear button,
        ' placed 4 pixels after it.
        Dim topAcreedor As Integer = selAcreedor.ColocarEn(Me, grupo, 470, 205, 250)
        btnQuitarAcreedor.SetBounds(topAcreedor + 4, 205, 26, 26)
        grupo.Controls.Add(btnQuitarAcreedor)
        Dim tipAcreedor As New ToolTip()
        tipAcreedor.SetToolTip(selAcreedor.Caja, "Fin de la ruta en un PROVEEDOR al que se le debe: el corte que entra aqui y lo que se entrega desde aqui se registran como pago a el, a lo mas viejo; lo que sobre queda como saldo a favor.")
        tipAcreedor.SetToolTip(btnQuitarAcreedor, "Quitar el acreedor: la ruta vuelve a terminar en banco")
        ' Setting the selector to id 0 leaves no creditor, so Guardar sends Nothing for the
        ' creditor and the route ends at the bank again.
        AddHandler btnQuitarAcreedor.Click, Sub() selAcreedor.Fijar(0, False)
        ' Un repositorio entrega a otro repositorio o a un acreedor, no a ambos:
        ' cada eleccion despeja a la otra.
        AddHandler selAcreedor.Cambio, Sub() If selAcreedor.HayElegido Then cboEntregaA.SelectedValue = DBNull.Value
        ' SelectionChangeCommitted fires only on a user choice, not when GridSeleccion or Limpiar
        ' assign SelectedValue in code, so loading a record does not clear its creditor. Picking
        ' the "(no entrega…)" row yields no value and leaves the creditor as it is.
        AddHandler cboEntregaA.SelectionChangeCommitted, Sub() If ValorCombo(cboEntregaA).HasValue Then selAcreedor.Fijar(0, False)

        chkActivo.SetBounds(650, 40, 100, 24)
        grupo.Controls.Add(chkActivo)

        chkRecibeValidacion.SetBounds(15, 240, 360, 24)
        chkFaltanteNomina.SetBounds(380, 240, 440, 24)
        grupo.Controls.AddRange(New Control() {chkRecibeValidacion, chkFaltanteNomina})
        Dim tipRecepcion As New ToolTip()
        tipRecepcion.SetToolTip(chkRecibeValidacion, "Prendido: los cortes, retiros, traspasos y entregas que llegan aquí no suman al saldo hasta que el responsable (o un autorizado) los cuenta y acepta en Pendientes de recibir. Apagado: entran solos, como siempre.")
        tipRecepcion.SetToolTip(chkFaltanteNomina, "Si al recibir se cuenta menos: prendido, la diferencia se carga a la nómina de quien lo envió (con la política de faltantes); apagado, queda como faltante pendiente de aclarar a su cargo.")
        ' Each reception toggle is saved to the server the moment it changes, independently of the
        ' Guardar button; GuardarRecepcion ignores changes made while llenandoRecepcion is set or
        ' while no repository id exists yet.
        AddHandler chkRecibeValidacion.CheckedChanged, Sub() GuardarRecepcion(True)
        AddHandler chkFaltanteNomina.CheckedChanged, Sub() GuardarRecepcion(False)

        Dim btnNew As New Button() With {.Text = "Nuevo", .Left = 20, .Top = 299, .Width = 110}
        Dim btnSave As New Button() With {.Text = "Guardar", .Left = 140, .Top = 299, .Width = 110}
        Dim btnDel As New Button() With {.Text = "Eliminar", .Left = 260, .Top = 299, .Width = 110}
        Dim btnCom As New Button() With {.Text = "Comisiones...", .Left = 380, .Top = 299, .Width = 130}
        Controls.AddRange(New Control() {btnNew, btnSave, btnDel, btnCom})
        AddHandler btnNew.Click, Sub() Limpiar()
        AddHandler btnSave.Click, AddressOf Guardar
        AddHandler btnDel.Click, AddressOf Eliminar
        AddHandler btnCom.Click, AddressOf AbrirComisiones

        grid.SetBounds(20, 344, 840, 226)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        ' Every change of selected row fetches that repository's detail from the server again
        ' instead of reading the grid cells.
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds every combo from the server on each call: in the constructor, after each grid
    ''' selection, after saving, and as the quick-add callback. Rebinding a DataSource resets the
    ''' current selection, so callers must assign values after calling it.
    ''' </summary>
    Private Sub CargarCombos()
        SelectorEmpresa.Refrescar()
        ' La sucursal es opcional: vacia para el banco corporativo.
        Dim sucursales As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        Dim filaSin As DataRow = sucursales.NewRow()
        filaSin("id") = DBNull.Value
        filaSin("nombre") = "(sin sucursal - banco corporativo)"
        ' The placeholder row with a DBNull id sits at index 0, so Limpiar can select it with
        ' SelectedValue = DBNull.Value and ValorCombo turns it into Nothing when saving.
        sucursales.Rows.InsertAt(filaSin, 0)
        cboSucursal.DataSource = sucursales
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
        ' Solo cuentas contables que aceptan movimientos, mas la opcion de "sin cuenta".
        Dim cuentas As DataTable = ClienteApi.ObtenerCatalogoGenerico("tes_cuentas_contables", True)
        ' Only accounts whose acepta_movimientos is true are listed, ordered by codigo. Each one
        ' is copied into a separate table whose label joins code and name, e.g. code 1101 with
        ' name Caja shows as "1101 - Caja".
        Dim vistaCuentas As New DataView(cuentas, "acepta_movimientos=true", "codigo", DataViewRowState.CurrentRows)
        Dim cuentasCombo As New DataTable()
        cuentasCombo.Columns.Add("id", GetType(Integer))
        cuentasCombo.Columns.Add("etiqueta", GetType(String))
        Dim filaSinCta As DataRow = cuentasCombo.NewRow()
        filaSinCta("id") = DBNull.Value
        filaSinCta("etiqueta") = "(sin cuenta asignada todavia)"
        cuentasCombo.Rows.Add(filaSinCta)
        For Each fila As DataRowView In vistaCuentas
            cuentasCombo.Rows.Add(fila("id"), fila("codigo").ToString() & " - " & fila("nombre").ToString())
        Next
        cboCuentaContable.DataSource = cuentasCombo
        cboCuentaContable.DisplayMember = "etiqueta"
        cboCuentaContable.ValueMember = "id"
        ' Moneda: la del sistema (es_base) va primero y es la que queda seleccionada sola.
        Dim monedas As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_monedas", True)
        ' Sorting es_base descending puts the base currency first. ToTable materializes that
        ' order, which is why Limpiar's SelectedIndex = 0 selects it. This combo has no
        ' placeholder row, so a currency is always selected when the catalog is not empty.
        Dim vistaMonedas As New DataView(monedas) With {.Sort = "es_base DESC, codigo"}
        cboMoneda.DataSource = vistaMonedas.ToTable()
        cboMoneda.DisplayMember = "codigo"
        cboMoneda.ValueMember = "id"
        ' Usuarios activos para el responsable del repositorio.
        ' Responsable opcional: un repositorio puede quedar sin asignar.
        Dim usuarios As DataTable = ClienteApi.ObtenerUsuariosActivos()
        Dim filaSinResp As DataRow = usuarios.NewRow()
        filaSinResp("id") = DBNull.Value
        filaSinResp("nombre") = "(sin responsable)"
        usuarios.Rows.InsertAt(filaSinResp, 0)
        cboResponsable.DataSource = usuarios
        cboResponsable.DisplayMember = "nombre"
        cboResponsable.ValueMember = "id"
        ' "Entrega a": el siguiente eslabon de la cadena de entrega. Lista de
        ' repositorios excluyendo el propio; puede quedarse vacia si este
        ' repositorio es el final.
        Dim destinos As DataTable = ClienteApi.ObtenerRepositoriosCatalogo()
        ' miId is 0 while creating a record, so nothing is removed and the full list shows.
        ' GridSeleccion sets txtId before calling this, so a loaded repository cannot deliver to
        ' itself.
        Dim miId As Integer = If(String.IsNullOrWhiteSpace(txtId.Text), 0, CInt(txtId.Text))
        ' The loop runs backwards so RemoveAt does not shift rows that have not been checked yet;
        ' e.g. with ids 3, 5, 7 and miId 5, index 1 is removed and indexes 0 and 2 were already
        ' safe.
        For i As Integer = destinos.Rows.Count - 1 To 0 Step -1
            If miId > 0 AndAlso Convert.ToInt32(destinos.Rows(i)("id")) = miId Then destinos.Rows.RemoveAt(i)
        Next
        Dim sinDestino As DataRow = destinos.NewRow()
        sinDestino("id") = DBNull.Value
        sinDestino("nombre") = "(no entrega: fin de la cadena)"
        destinos.Rows.InsertAt(sinDestino, 0)
        cboEntregaA.DataSource = destinos
        cboEntregaA.DisplayMember = "nombre"
        cboEntregaA.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Rebinds the grid to the full repository list on every call. ConfigurarColumna ignores
    ''' columns the response lacks, so a missing column is skipped instead of throwing.
    ''' </summary>
    Private Sub Cargar()
        Dim datos As DataTable = ClienteApi.ObtenerRepositoriosCatalogo()
        grid.DataSource = datos
        ConfigurarColumna("id", "ID", 45)
        ConfigurarColumna("empresa", "Empresa", 110)
        ConfigurarColumna("sucursal", "Sucursal", 110)
        ConfigurarColumna("tipo", "Tipo", 140)
        ConfigurarColumna("codigo", "Codigo", 80)
        ConfigurarColumna("nombre", "Nombre", 160)
        ConfigurarColumna("cuenta_contable", "Cuenta", 80)
        ConfigurarColumna("moneda", "Mon.", 50)
        ConfigurarColumna("saldo_actual", "Saldo", 100)
        ConfigurarColumna("activo", "Activo", 55)
        ConfigurarColumna("responsable", "Responsable", 140)
        ConfigurarColumna("solo_responsable", "Solo ellos sacan", 90)
        ConfigurarColumna("autorizados", "Autorizados", 160)
        ' Columnas de ids que se ocultan del grid.
        For Each nombreOculto In New String() {"responsable_usuario_id", "autorizados_ids"}
            If grid.Columns.Contains(nombreOculto) Then grid.Columns(nombreOculto).Visible = False
        Next
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' With no current row, or when the detail query returns no rows, the form keeps whatever
        ' it showed before.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim id As Integer = CInt(grid.CurrentRow.Cells("id").Value)
        Dim t As DataTable = ClienteApi.ObtenerRepositorioDetalle(id)
        If t.Rows.Count = 0 Then Return
        Dim r As DataRow = t.Rows(0)
        txtId.Text = id.ToString()
        ' This must follow setting txtId: the rebuild drops this repository from "Entrega a", and
        ' because rebinding resets the selections, every combo value below is assigned afterwards.
        CargarCombos()
        selEmpresa.Fijar(CInt(r("empresa_id")))
        ' A null sucursal maps to DBNull, which selects the "(sin sucursal - banco corporativo)"
        ' placeholder row.
        cboSucursal.SelectedValue = If(IsDBNull(r("sucursal_id")), DBNull.Value, r("sucursal_id"))
        cboTipo.Text = r("tipo").ToString()
        txtCodigo.Text = r("codigo").ToString()
        txtNombre.Text = r("nombre").ToString()
        cboCuentaContable.SelectedValue = If(IsDBNull(r("cuenta_contable_id")), DBNull.Value, r("cuenta_contable_id"))
        cboMoneda.SelectedValue = r("moneda_id")
        cboResponsable.SelectedValue = If(IsDBNull(r("responsable_usuario_id")), DBNull.Value, r("responsable_usuario_id"))
        ' Optional columns are checked with Columns.Contains. When a column is absent, the combo
        ' keeps the selection CargarCombos just left, and the flags fall back to their defaults.
        If r.Table.Columns.Contains("entrega_a_repositorio_id") Then
            cboEntregaA.SelectedValue = If(IsDBNull(r("entrega_a_repositorio_id")), DBNull.Value, r("entrega_a_repositorio_id"))
        End If
        ' La ruta de saldo: el acreedor como eleccion.
        selAcreedor.Fijar(If(r.Table.Columns.Contains("entrega_a_proveedor_id") AndAlso Not IsDBNull(r("entrega_a_proveedor_id")), CInt(r("entrega_a_proveedor_id")), 0), False)
        txtSaldoActual.Text = Convert.ToDecimal(r("saldo_actual")).ToString("N2")
        chkActivo.Checked = Convert.ToBoolean(r("activo"))
        ' A missing or null value defaults to True, the same default Limpiar uses for a new
        ' repository.
        chkSoloResponsable.Checked = If(r.Table.Columns.Contains("solo_responsable_saca") AndAlso Not IsDBNull(r("solo_responsable_saca")), Convert.ToBoolean(r("solo_responsable_saca")), True)
        ' Toggles de recepcion: se llenan sin disparar el guardado.
        llenandoRecepcion = True
        chkRecibeValidacion.Checked = r.Table.Columns.Contains("recibe_con_validacion") AndAlso Not IsDBNull(r("recibe_con_validacion")) AndAlso Convert.ToBoolean(r("recibe_con_validacion"))
        chkFaltanteNomina.Checked = r.Table.Columns.Contains("faltante_recepcion_a_nomina") AndAlso Not IsDBNull(r("faltante_recepcion_a_nomina")) AndAlso Convert.ToBoolean(r("faltante_recepcion_a_nomina"))
        ' Both reception toggles are disabled when the route ends at a creditor or when the type
        ' is BANCO. For example, a BANCO without a creditor gives noEsBanco False, so both are
        ' disabled; a cash box with a creditor is disabled through tieneAcreedor. This is only
        ' worked out on load, and Limpiar turns both back on.
        Dim tieneAcreedor As Boolean = r.Table.Columns.Contains("entrega_a_proveedor_id") AndAlso Not IsDBNull(r("entrega_a_proveedor_id"))
        Dim noEsBanco As Boolean = r("tipo").ToString() <> "BANCO"
        chkRecibeValidacion.Enabled = If(tieneAcreedor, False, noEsBanco)
        chkFaltanteNomina.Enabled = If(tieneAcreedor, False, noEsBanco)
        llenandoRecepcion = False

        ' Autorizados: ids crudos para el dialogo; el boton muestra cuantos hay.
        autorizadosIds = If(r.Table.Columns.Contains("autorizados"), Convert.ToString(r("autorizados")), "")
        Dim autoNombres As String = If(r.Table.Columns.Contains("autorizados_nombres"), Convert.ToString(r("autorizados_nombres")), "")
        btnAutorizados.Text = If(autoNombres = "", "Autorizados…", "Autorizados (" & LibroRepositorioForm.IdsDe(autorizadosIds).Count & ")…")
    End Sub

    ''' <summary>
    ''' Requires a saved repository because the list is stored against its id. A Nothing result from
    ''' the dialog means it was cancelled. Only the authorized list is sent, with Nothing for the
    ''' other access fields. Local state and the button change only after the server call succeeds,
    ''' and the grid is then reloaded to show the new names.
    ''' </summary>
    Private Sub ElegirAutorizados(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then
            MessageBox.Show("Guarda primero el repositorio.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim elegidos = LibroRepositorioForm.ElegirAutorizados(Me, txtNombre.Text, LibroRepositorioForm.IdsDe(autorizadosIds), Nothing, Nothing)
        If elegidos Is Nothing Then Return
        Try
            ClienteApi.GuardarAccesoRepositorio(CInt(txtId.Text), Nothing, Nothing, elegidos, Nothing, Nothing, Nothing)
            autorizadosIds = String.Join(",", elegidos)
            btnAutorizados.Text = If(elegidos.Count = 0, "Autorizados…", "Autorizados (" & elegidos.Count & ")…")
            Cargar()
        Catch ex As Exception
            MessageBox.Show("No se pudieron guardar los autorizados: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The type check reads the type currently on screen in cboTipo, not the saved one, so a
    ''' repository just switched to BANCO passes before it is saved.
    ''' </summary>
    Private Sub AbrirComisiones(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then
            MessageBox.Show("Elige o guarda primero la cuenta de banco cuyas comisiones quieres configurar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If cboTipo.Text <> "BANCO" Then
            MessageBox.Show("Las comisiones son de las cuentas de BANCO: la caja de efectivo no cobra comision.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using f As New ComisionesCuentaForm(CInt(txtId.Text), txtNombre.Text)
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Puts the form back into new-record state without reloading the combos. txtId is cleared
    ''' first, so the empty-id guard in GuardarRecepcion already blocks saves. A new repository
    ''' defaults to active, restricted to its responsible person, receiving with validation, and not
    ''' charging shortages to payroll.
    ''' </summary>
    Private Sub Limpiar()
        txtId.Clear()
        selEmpresa.Fijar(Sesion.EmpresaActivaId)
        txtCodigo.Clear()
        txtNombre.Clear()
        cboTipo.Text = "CAJA_EFECTIVO_SUCURSAL"
        cboSucursal.SelectedValue = DBNull.Value
        cboCuentaContable.SelectedValue = DBNull.Value
        cboResponsable.SelectedValue = DBNull.Value
        cboEntregaA.SelectedValue = DBNull.Value
        selAcreedor.Fijar(0, False)
        ' The base currency sorts first in the combo.
        If cboMoneda.Items.Count > 0 Then cboMoneda.SelectedIndex = 0
        txtSaldoActual.Text = "0.00"
        chkActivo.Checked = True
        chkSoloResponsable.Checked = True
        ' The guard keeps the resets below from calling GuardarRecepcion.
        llenandoRecepcion = True
        chkRecibeValidacion.Checked = True
        chkFaltanteNomina.Checked = False
        chkRecibeValidacion.Enabled = True
        chkFaltanteNomina.Enabled = True
        llenandoRecepcion = False
        autorizadosIds = ""
        btnAutorizados.Text = "Autorizados…"
    End Sub

    ' Guarda el toggle de recepcion recien marcado/desmarcado (rollback al error).
    Private Sub GuardarRecepcion(esValidacion As Boolean)
        If llenandoRecepcion OrElse String.IsNullOrWhiteSpace(txtId.Text) Then Return
        Try
            If esValidacion Then
                ClienteApi.GuardarAccesoRepositorio(CInt(txtId.Text), Nothing, Nothing, Nothing, Nothing, chkRecibeValidacion.Checked, Nothing)
            Else
                ClienteApi.GuardarAccesoRepositorio(CInt(txtId.Text), Nothing, Nothing, Nothing, Nothing, Nothing, chkFaltanteNomina.Checked)
            End If
        Catch ex As Exception
            MessageBox.Show("No se pudo cambiar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            llenandoRecepcion = True
            If esValidacion Then chkRecibeValidacion.Checked = Not chkRecibeValidacion.Checked Else chkFaltanteNomina.Checked = Not chkFaltanteNomina.Checked
            llenandoRecepcion = False
        End Try
    End Sub

    ''' <summary>
    ''' Code, name, company and currency are required; sucursal, account, responsible person,
    ''' destination and creditor may be empty and are sent as Nothing. An empty id means a new
    ''' record and is sent as 0. An empty type falls back to CAJA_EFECTIVO_SUCURSAL, and code and
    ''' name are trimmed.
    ''' </summary>
    Private Sub Guardar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtCodigo.Text) OrElse String.IsNullOrWhiteSpace(txtNombre.Text) OrElse Not selEmpresa.HayEmpresa OrElse cboMoneda.SelectedValue Is Nothing Then
            MessageBox.Show("Captura codigo, nombre, empresa y moneda.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim esAlta As Boolean = String.IsNullOrWhiteSpace(txtId.Text)
        campoIdGuardado = ClienteApi.GuardarRepositorio(If(esAlta, 0, CInt(txtId.Text)), selEmpresa.EmpresaId, ValorCombo(cboSucursal), If(String.IsNullOrWhiteSpace(cboTipo.Text), "CAJA_EFECTIVO_SUCURSAL", cboTipo.Text), txtCodigo.Text.Trim(), txtNombre.Text.Trim(), ValorCombo(cboCuentaContable), CInt(cboMoneda.SelectedValue), ValorCombo(cboResponsable), chkActivo.Checked, ValorCombo(cboEntregaA), If(selAcreedor.HayElegido, CType(selAcreedor.Id, Integer?), Nothing), chkSoloResponsable.Checked)
        ' The new id is written to txtId before the calls below, so the access save and the log
        ' entry use it, and the CargarCombos that follows drops this repository from its own
        ' "Entrega a" list.
        If esAlta Then txtId.Text = campoIdGuardado.ToString()
        ' While the record had no id, GuardarRecepcion skipped every toggle change. For a new
        ' record, both reception flags are therefore sent once here. Edits have already saved each
        ' toggle as it changed.
        If esAlta Then ClienteApi.GuardarAccesoRepositorio(campoIdGuardado, Nothing, Nothing, Nothing, Nothing, chkRecibeValidacion.Checked, chkFaltanteNomina.Checked)
        ClienteApi.RegistrarBitacora(If(esAlta, "CREAR", "ACTUALIZAR"), "repositorios_financieros", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        ' The combos are rebuilt so a newly created repository appears as a destination, then the
        ' grid is reloaded.
        CargarCombos()
        Cargar()
    End Sub

    ' SelectedValue de una combobox como Integer? (vacio = sin seleccion).
    Private Shared Function ValorCombo(combo As ComboBox) As Integer?
        Dim v = combo.SelectedValue
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Return CInt(v)
    End Function

    Private Sub Eliminar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then Return
        If MessageBox.Show("¿Eliminar el repositorio seleccionado?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' EliminarOBaja returns True when the row was deleted and False when it was only
        ' deactivated. That result picks both the logged action, ELIMINAR or DESACTIVAR, and
        ' whether the user is told about the deactivation.
        Dim eliminado As Boolean = ClienteApi.EliminarOBaja("tes_repositorios_financieros", CInt(txtId.Text), "")
        ClienteApi.RegistrarBitacora(If(eliminado, "ELIMINAR", "DESACTIVAR"), "repositorios_financieros", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        If Not eliminado Then MessageBox.Show("El repositorio tiene movimientos relacionados, se desactivo en vez de eliminarse.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The log entry and message above read code and name before Limpiar clears them, then the
        ' grid is reloaded to show the removal or the inactive flag.
        Limpiar()
        Cargar()
    End Sub

End Class
