' Maintains the company's financial repositories (cash boxes and bank accounts) with an editor
' panel above and a read-only grid of the catalog below. Selecting a grid row loads its detail
' into the editor, and Guardar sends the edited fields to ClienteApi and then reloads both the
' combos and the grid. The hidden txtId holds the id being edited and drives most behaviour: empty
' means a new record, it gates the authorized-users and commissions buttons, and CargarCombos
' reads it to keep a repository out of its own "Entrega a" list. A route ends either in another
' repository ("Entrega a") or in a creditor supplier, and event handlers keep those two choices
' mutually exclusive. IdGuardado exposes the last id returned by a save to the quick-add caller.
Partial Public Class RepositoriosFinancierosForm
    Implements IFormAltaRapida

    ''' <summary>
    ''' Returns campoIdGuardado, which only Guardar assigns, from the id the API returns. Until a
    ''' save happens it holds whatever value the field already had.
    ''' </summary>
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return Me.campoIdGuardado
        End Get
    End Property

    ''' <summary>
    ''' The order matters. Construir creates and places the controls, and CargarCombos binds their
    ''' data sources. Limpiar comes next because its selections, such as cboMoneda index 0, need
    ''' bound items. Cargar fills the grid last.
    ''' </summary>
    Public Sub New()
        Me.Text = "Repositorios financieros"
        Me.Width = 900
        Me.Height = 640
        Construir()
        CargarCombos()
        Limpiar()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Adds the panel straight to the form and returns it so the caller can add children. The
    ''' docked title label takes the top 26 pixels, which is why child controls start at Top 37 or
    ''' lower.
    ''' </summary>
    Private Function CrearGrupo(titulo As String, left As Integer, top As Integer, width As Integer, height As Integer) As Panel
        Dim pnl As New Panel() With {.Left = left, .Top = top, .Width = width, .Height = height, .BorderStyle = BorderStyle.FixedSingle}
        Dim etiq As New Label() With {
            .Text = titulo,
            .Dock = DockStyle.Top,
            .Height = 26,
            .BackColor = Color.FromArgb(23, 42, 74),
            .ForeColor = Color.White,
            .Font = New Font(Me.Font.FontFamily, 10, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }
        etiq.Padding = New Padding(8, 0, 0, 0)
        pnl.Controls.Add(etiq)
        Me.Controls.Add(pnl)
        Return pnl
    End Function

    Private Sub Construir()
        ' Kept invisible but still on the form. Its text is the current record's id, and an empty
        ' value means a new repository.
        txtId.Visible = False
        Me.Controls.Add(txtId)

        Dim grp As Panel = CrearGrupo("Repositorio financiero", 20, 15, 840, 240)
        grp.Controls.Add(New Label() With {.Text = "Empresa", .Left = 15, .Top = 40, .Width = 90})
        Dim btnAltaEmpresa As Button = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar empresa nueva")
        btnAltaEmpresa.Location = New Point(314, 37)
        btnAltaEmpresa.Size = New Size(26, 24)
        grp.Controls.Add(btnAltaEmpresa)
        ' After a company is added, CargarCombos is passed as the reload callback and the lambda
        ' receives the new id to select it in selEmpresa.
        modAltaRapidaCombo.VincularAltaRapida(btnAltaEmpresa, "posEmpresas", Function() New EmpresasForm(), AddressOf CargarCombos, Sub(id) selEmpresa.Fijar(id))
        selEmpresa.ColocarEn(Me, grp, 140, 37, 170, 24, btnAltaEmpresa)
        grp.Controls.Add(New Label() With {.Text = "Sucursal", .Left = 380, .Top = 40, .Width = 80})
        cboSucursal.SetBounds(470, 37, 170, 24) : cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        grp.Controls.Add(cboSucursal)

        grp.Controls.Add(New Label() With {.Text = "Tipo", .Left = 15, .Top = 74, .Width = 90})
        cboTipo.SetBounds(140, 71, 220, 24) : cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        ' These literal texts are what gets saved as the type. AbrirComisiones compares against
        ' "BANCO", and Limpiar and Guardar fall back to "CAJA_EFECTIVO_SUCURSAL".
        cboTipo.Items.AddRange(New Object() {"CAJA_EFECTIVO_SUCURSAL", "EFECTIVO", "BANCO"})
        grp.Controls.Add(cboTipo)
        chkSoloResponsable.SetBounds(380, 71, 330, 24)
        grp.Controls.Add(chkSoloResponsable)
        btnAutorizados.SetBounds(715, 69, 115, 28)
        grp.Controls.Add(btnAutorizados)
        Dim ttRepoFin As New ToolTip()
        ttRepoFin.SetToolTip(chkSoloResponsable, "Prendido: solo el responsable y sus autorizados pueden pagar, retirar, traspasar o entregar dinero de este repositorio. Lo que entra (entregas y cortes) sigue llegando. Un banco sin autorizados lo mueve cualquiera con permiso.")
        ttRepoFin.SetToolTip(btnAutorizados, "Quiénes más, además del responsable, pueden sacar dinero de aquí")
        AddHandler btnAutorizados.Click, AddressOf ElegirAutorizados

        grp.Controls.Add(New Label() With {.Text = "Codigo", .Left = 15, .Top = 108, .Width = 90})
        txtCodigo.SetBounds(140, 105, 150, 24) : grp.Controls.Add(txtCodigo)
        grp.Controls.Add(New Label() With {.Text = "Nombre", .Left = 320, .Top = 108, .Width = 80})
        txtNombre.SetBounds(410, 105, 280, 24) : grp.Controls.Add(txtNombre)

        grp.Controls.Add(New Label() With {.Text = "Cuenta contable", .Left = 15, .Top = 142, .Width = 100})
        cboCuentaContable.SetBounds(140, 139, 320, 24) : cboCuentaContable.DropDownStyle = ComboBoxStyle.DropDownList
        grp.Controls.Add(cboCuentaContable)
        Dim btnAltaCueCont As Button = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar cuenta contable nueva")
        btnAltaCueCont.Location = New Point(cboCuentaContable.Right + 4, cboCuentaContable.Top)
        btnAltaCueCont.Size = New Size(26, cboCuentaContable.Height)
        grp.Controls.Add(btnAltaCueCont)
        ' Same quick-add wiring as for the company, but bound to the combo itself, with no
        ' selection callback.
        modAltaRapidaCombo.VincularAltaRapida(btnAltaCueCont, cboCuentaContable, "posCuentasContables", Function() New CuentasContablesForm(), AddressOf CargarCombos)

        grp.Controls.Add(New Label() With {.Text = "Moneda", .Left = 15, .Top = 176, .Width = 90})
        cboMoneda.SetBounds(140, 173, 90, 24) : cboMoneda.DropDownStyle = ComboBoxStyle.DropDownList
        grp.Controls.Add(cboMoneda)
        Dim btnAltaMoneda As Button = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar moneda nueva")
        btnAltaMoneda.Location = New Point(cboMoneda.Right + 4, cboMoneda.Top)
        btnAltaMoneda.Size = New Size(26, cboMoneda.Height)
        grp.Controls.Add(btnAltaMoneda)
        modAltaRapidaCombo.VincularAltaRapida(btnAltaMoneda, cboMoneda, "posMonedas", Function() CatalogoSimpleForm.Para("sis_monedas", False), AddressOf CargarCombos)
        grp.Controls.Add(New Label() With {.Text = "Responsable", .Left = 280, .Top = 176, .Width = 90})
        cboResponsable.SetBounds(380, 173, 220, 24) : cboResponsable.DropDownStyle = ComboBoxStyle.DropDownList
        grp.Controls.Add(cboResponsable)
        grp.Controls.Add(New Label() With {.Text = "Entrega a", .Left = 620, .Top = 176, .Width = 70})
        cboEntregaA.SetBounds(700, 173, 130, 24) : cboEntregaA.DropDownStyle = ComboBoxStyle.DropDownList
        grp.Controls.Add(cboEntregaA)

        grp.Controls.Add(New Label() With {.Text = "Saldo actual", .Left = 15, .Top = 210, .Width = 90})
        txtSaldoActual.SetBounds(140, 207, 150, 24) : grp.Controls.Add(txtSaldoActual)
        grp.Controls.Add(New Label() With {.Text = "o termina en acreedor", .Left = 320, .Top = 210, .Width = 145})
        ' The value returned by ColocarEn is used as the x where the selector ends, so the remove
        ' button sits 4 pixels to its right.
        Dim xFinSel As Integer = selAcreedor.ColocarEn(Me, grp, 470, 205, 250)
        btnQuitarAcreedor.SetBounds(xFinSel + 4, 205, 26, 26) : grp.Controls.Add(btnQuitarAcreedor)
        Dim ttAcre As New ToolTip()
        ttAcre.SetToolTip(selAcreedor.Caja, "Fin de la ruta en un PROVEEDOR al que se le debe: el corte que entra aqui y lo que se entrega desde aqui se registran como pago a el, a lo mas viejo; lo que sobre queda como saldo a favor.")
        ttAcre.SetToolTip(btnQuitarAcreedor, "Quitar el acreedor: la ruta vuelve a terminar en banco")
        AddHandler btnQuitarAcreedor.Click, Sub() selAcreedor.Fijar(0, False)
        ' Picking a creditor resets "Entrega a" to its null row. A route cannot end in both a
        ' creditor and another repository.
        AddHandler selAcreedor.Cambio, Sub()
                                           If selAcreedor.HayElegido Then cboEntregaA.SelectedValue = DBNull.Value
                                       End Sub
        ' SelectionChangeCommitted fires only on user picks, so the programmatic assignments in
        ' GridSeleccion and Limpiar do not clear the creditor. Choosing the null row has no value,
        ' so it leaves the creditor as it is.
        AddHandler cboEntregaA.SelectionChangeCommitted, Sub()
                                                             If ValorCombo(cboEntregaA).HasValue Then selAcreedor.Fijar(0, False)
                                                         End Sub

        chkActivo.SetBounds(650, 40, 100, 24)
        grp.Controls.Add(chkActivo)

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 20, .Top = 265, .Width = 110}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 140, .Top = 265, .Width = 110}
        Dim btnEliminar As New Button() With {.Text = "Eliminar", .Left = 260, .Top = 265, .Width = 110}
        Dim btnComisiones As New Button() With {.Text = "Comisiones...", .Left = 380, .Top = 265, .Width = 130}
        Me.Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnEliminar, btnComisiones})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnEliminar.Click, AddressOf Eliminar
        AddHandler btnComisiones.Click, AddressOf AbrirComisiones

        ' The grid is read-only. Its SelectionChanged event is the only path that loads an
        ' existing record into the editor.
        grid.SetBounds(20, 310, 840, 260) : grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect : grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False : grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    ''' <summary>
    ''' Rebuilds every combo from the server on each call, which replaces their data sources and
    ''' therefore their selections. Callers that need a selection set it afterwards. Null rows are
    ''' put first so each "none" option sits at index 0.
    ''' </summary>
    Private Sub CargarCombos()
        SelectorEmpresa.Refrescar()
        Dim dtSuc As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        Dim filaNula As DataRow = dtSuc.NewRow
        ' A DBNull id makes ValorCombo return Nothing, so choosing this row saves the repository
        ' without a branch.
        filaNula("id") = DBNull.Value : filaNula("nombre") = "(sin sucursal - banco corporativo)"
        dtSuc.Rows.InsertAt(filaNula, 0)
        cboSucursal.DataSource = dtSuc : cboSucursal.DisplayMember = "nombre" : cboSucursal.ValueMember = "id"

        Dim dtCue As DataTable = ClienteApi.ObtenerCatalogoGenerico("tes_cuentas_contables", True)
        ' Only accounts with acepta_movimientos true are listed, ordered by codigo. Each label
        ' joins code and name, for example codigo "1101" and nombre "Caja" give "1101 - Caja".
        Dim vistaCue As New DataView(dtCue, "acepta_movimientos=true", "codigo", DataViewRowState.CurrentRows)
        Dim combo As New DataTable()
        ' A new table is built because the label column does not exist in the catalog. The id
        ' column stays Integer but still accepts the DBNull of the null row.
        combo.Columns.Add("id", GetType(Integer)) : combo.Columns.Add("etiqueta", GetType(String))
        Dim filaNulaCue As DataRow = combo.NewRow
        filaNulaCue("id") = DBNull.Value : filaNulaCue("etiqueta") = "(sin cuenta asignada todavia)"
        combo.Rows.Add(filaNulaCue)
        For Each fila As DataRowView In vistaCue
            combo.Rows.Add(fila("id"), fila("codigo").ToString() & " - " & fila("nombre").ToString())
        Next
        cboCuentaContable.DataSource = combo : cboCuentaContable.DisplayMember = "etiqueta" : cboCuentaContable.ValueMember = "id"

        Dim dtMon As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_monedas", True)
        ' Sorting es_base DESC puts the base currency first. ToTable freezes that order, and
        ' Limpiar relies on it when it picks index 0.
        Dim vistaMon As New DataView(dtMon) With {.Sort = "es_base DESC, codigo"}
        cboMoneda.DataSource = vistaMon.ToTable() : cboMoneda.DisplayMember = "codigo" : cboMoneda.ValueMember = "id"

        Dim dtUsu As DataTable = ClienteApi.ObtenerUsuariosActivos()
        Dim filaNulaUsu As DataRow = dtUsu.NewRow
        filaNulaUsu("id") = DBNull.Value : filaNulaUsu("nombre") = "(sin responsable)"
        dtUsu.Rows.InsertAt(filaNulaUsu, 0)
        cboResponsable.DataSource = dtUsu : cboResponsable.DisplayMember = "nombre" : cboResponsable.ValueMember = "id"

        Dim dtEnt As DataTable = ClienteApi.ObtenerRepositoriosCatalogo()
        ' Zero when no record is loaded, so nothing gets removed.
        Dim idEditado As Integer = If(String.IsNullOrWhiteSpace(txtId.Text), 0, CInt(txtId.Text))
        ' The loop runs backwards so RemoveAt does not shift rows that are still unvisited. For
        ' example, when editing id 7, rows 3, 7 and 9 become 3 and 9, so a repository cannot
        ' deliver to itself.
        For q As Integer = dtEnt.Rows.Count - 1 To 0 Step -1
            If idEditado > 0 AndAlso Convert.ToInt32(dtEnt.Rows(q)("id")) = idEditado Then dtEnt.Rows.RemoveAt(q)
        Next
        Dim filaNulaEnt As DataRow = dtEnt.NewRow
        filaNulaEnt("id") = DBNull.Value : filaNulaEnt("nombre") = "(no entrega: fin de la cadena)"
        dtEnt.Rows.InsertAt(filaNulaEnt, 0)
        cboEntregaA.DataSource = dtEnt : cboEntregaA.DisplayMember = "nombre" : cboEntregaA.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Rebinds the grid to a fresh catalog on every call. Each column is labelled and sized only if
    ''' the server returned it. The two id-list columns stay loaded but hidden, and their readable
    ''' counterparts are shown instead.
    ''' </summary>
    Private Sub Cargar()
        Dim dt As DataTable = ClienteApi.ObtenerRepositoriosCatalogo()
        grid.DataSource = dt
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
        For Each col As String In {"responsable_usuario_id", "autorizados_ids"}
            If grid.Columns.Contains(col) Then grid.Columns(col).Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Missing columns are skipped silently, so a reply without one of them does not throw.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Loads the selected repository's detail by its grid id. If the detail comes back empty, the
    ''' editor keeps what it showed before.
    ''' </summary>
    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        Dim id As Integer = CInt(grid.CurrentRow.Cells("id").Value)
        Dim dt As DataTable = ClienteApi.ObtenerRepositorioDetalle(id)
        If dt.Rows.Count = 0 Then Return
        Dim fila As DataRow = dt.Rows(0)
        txtId.Text = id.ToString()
        ' The combos are rebuilt with this id so "Entrega a" lists every other repository.
        CargarCombos()
        ' Values are assigned only after CargarCombos, because rebuilding the combos would discard
        ' any selection made earlier.
        selEmpresa.Fijar(CInt(fila("empresa_id")))
        cboSucursal.SelectedValue = If(IsDBNull(fila("sucursal_id")), DBNull.Value, fila("sucursal_id"))
        cboTipo.Text = fila("tipo").ToString()
        txtCodigo.Text = fila("codigo").ToString()
        txtNombre.Text = fila("nombre").ToString()
        cboCuentaContable.SelectedValue = If(IsDBNull(fila("cuenta_contable_id")), DBNull.Value, fila("cuenta_contable_id"))
        cboMoneda.SelectedValue = fila("moneda_id")
        cboResponsable.SelectedValue = If(IsDBNull(fila("responsable_usuario_id")), DBNull.Value, fila("responsable_usuario_id"))
        ' When the detail has no such column, the combo keeps the null row that CargarCombos left
        ' selected.
        If fila.Table.Columns.Contains("entrega_a_repositorio_id") Then cboEntregaA.SelectedValue = If(IsDBNull(fila("entrega_a_repositorio_id")), DBNull.Value, fila("entrega_a_repositorio_id"))
        ' The creditor id becomes 0 when the column is absent or null, which leaves the selector
        ' empty.
        selAcreedor.Fijar(If(fila.Table.Columns.Contains("entrega_a_proveedor_id") AndAlso Not IsDBNull(fila("entrega_a_proveedor_id")), CInt(fila("entrega_a_proveedor_id")), 0), False)
        txtSaldoActual.Text = Convert.ToDecimal(fila("saldo_actual")).ToString("N2")
        chkActivo.Checked = Convert.ToBoolean(fila("activo"))
        ' Defaults to checked. It is unchecked only when the column exists and holds an explicit
        ' false.
        chkSoloResponsable.Checked = Not fila.Table.Columns.Contains("solo_responsable_saca") OrElse IsDBNull(fila("solo_responsable_saca")) OrElse Convert.ToBoolean(fila("solo_responsable_saca"))
        autorizadosIds = If(fila.Table.Columns.Contains("autorizados"), Convert.ToString(fila("autorizados")), "")
        Dim nombres As String = If(fila.Table.Columns.Contains("autorizados_nombres"), Convert.ToString(fila("autorizados_nombres")), "")
        ' The count comes from parsing the id string, but it is only shown when the names column
        ' is non-empty.
        btnAutorizados.Text = If(nombres = "", "Autorizados…", $"Autorizados ({LibroRepositorioForm.IdsDe(autorizadosIds).Count})…")
    End Sub

    ''' <summary>
    ''' Authorized users are saved on their own, right away, without waiting for Guardar. That is
    ''' why the repository must already have an id.
    ''' </summary>
    Private Sub ElegirAutorizados(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then
            MessageBox.Show("Guarda primero el repositorio.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim elegidos As List(Of Integer) = LibroRepositorioForm.ElegirAutorizados(Me, txtNombre.Text, LibroRepositorioForm.IdsDe(autorizadosIds), Nothing, Nothing)
        ' Nothing means the picker was cancelled, and the current list is left unchanged.
        If elegidos Is Nothing Then Return
        Try
            ' Only the list of authorized users is passed. The other access parameters go as
            ' Nothing.
            ClienteApi.GuardarAccesoRepositorio(CInt(txtId.Text), Nothing, Nothing, elegidos, Nothing)
            ' The local copy is updated only after a successful save, for example ids 4 and 12
            ' become "4,12". On an exception it keeps the old value.
            autorizadosIds = String.Join(",", elegidos)
            btnAutorizados.Text = If(elegidos.Count = 0, "Autorizados…", $"Autorizados ({elegidos.Count})…")
            Cargar()
        Catch ex As Exception
            MessageBox.Show("No se pudieron guardar los autorizados: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Commissions apply only to a saved repository whose type is BANCO. The dialog is modal and is
    ''' disposed when it closes.
    ''' </summary>
    Private Sub AbrirComisiones(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then
            MessageBox.Show("Elige o guarda primero la cuenta de banco cuyas comisiones quieres configurar.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If cboTipo.Text <> "BANCO" Then
            MessageBox.Show("Las comisiones son de las cuentas de BANCO: la caja de efectivo no cobra comision.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Using f As New ComisionesCuentaForm(CInt(txtId.Text), txtNombre.Text)
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Resets the editor to new-record defaults. Clearing txtId makes the next Guardar an insert,
    ''' and the responsible-only flag starts checked, as it does when a record lacks the column.
    ''' </summary>
    Private Sub Limpiar()
        txtId.Clear() : selEmpresa.Fijar(Sesion.EmpresaActivaId) : txtCodigo.Clear() : txtNombre.Clear()
        cboTipo.Text = "CAJA_EFECTIVO_SUCURSAL"
        cboSucursal.SelectedValue = DBNull.Value : cboCuentaContable.SelectedValue = DBNull.Value
        cboResponsable.SelectedValue = DBNull.Value : cboEntregaA.SelectedValue = DBNull.Value : selAcreedor.Fijar(0, False)
        ' The base currency sorts first in the combo.
        If cboMoneda.Items.Count > 0 Then cboMoneda.SelectedIndex = 0
        txtSaldoActual.Text = "0.00"
        chkActivo.Checked = True
        chkSoloResponsable.Checked = True
        autorizadosIds = ""
        btnAutorizados.Text = "Autorizados…"
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Code, name, company and currency are required. Branch, account, responsible user and
        ' route end may stay null.
        If String.IsNullOrWhiteSpace(txtCodigo.Text) OrElse String.IsNullOrWhiteSpace(txtNombre.Text) OrElse Not selEmpresa.HayEmpresa OrElse cboMoneda.SelectedValue Is Nothing Then
            MessageBox.Show("Captura codigo, nombre, empresa y moneda.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' An empty txtId means an insert, and id 0 is sent to the API.
        Dim esAlta As Boolean = String.IsNullOrWhiteSpace(txtId.Text)
        ' The creditor id is sent only when one is chosen. Otherwise Nothing goes, just as
        ' ValorCombo gives Nothing for the null rows.
        campoIdGuardado = ClienteApi.GuardarRepositorio(If(esAlta, 0, CInt(txtId.Text)), selEmpresa.EmpresaId, ValorCombo(cboSucursal),
                                                        If(String.IsNullOrWhiteSpace(cboTipo.Text), "CAJA_EFECTIVO_SUCURSAL", cboTipo.Text),
                                                        txtCodigo.Text.Trim(), txtNombre.Text.Trim(), ValorCombo(cboCuentaContable), CInt(cboMoneda.SelectedValue),
                                                        ValorCombo(cboResponsable), chkActivo.Checked, ValorCombo(cboEntregaA),
                                                        If(selAcreedor.HayElegido, CType(selAcreedor.Id, Integer?), Nothing),
                                                        chkSoloResponsable.Checked)
        ' Writing the new id back means a second click on Guardar updates this same record instead
        ' of inserting a duplicate.
        If esAlta Then txtId.Text = campoIdGuardado.ToString()
        ClienteApi.RegistrarBitacora(If(esAlta, "CREAR", "ACTUALIZAR"), "repositorios_financieros", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        ' The combos are rebuilt so a new repository appears in other records' "Entrega a" list,
        ' and the grid shows the saved values.
        CargarCombos()
        Cargar()
    End Sub

    ''' <summary>
    ''' Turns a combo selection into a nullable integer. No selection and the DBNull null rows give
    ''' Nothing, and a selected id of 5 gives 5.
    ''' </summary>
    Private Shared Function ValorCombo(combo As ComboBox) As Integer?
        Dim v As Object = combo.SelectedValue
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Return CInt(v)
    End Function

    Private Sub Eliminar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then Return
        If MessageBox.Show("¿Eliminar el repositorio seleccionado?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' Returns True when the row was deleted and False when it was only deactivated. The log
        ' action and the message below depend on that result.
        Dim eliminado As Boolean = ClienteApi.EliminarOBaja("tes_repositorios_financieros", CInt(txtId.Text), "")
        ClienteApi.RegistrarBitacora(If(eliminado, "ELIMINAR", "DESACTIVAR"), "repositorios_financieros", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        If Not eliminado Then MessageBox.Show("El repositorio tiene movimientos relacionados, se desactivo en vez de eliminarse.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' txtId is cleared before CargarCombos so the "Entrega a" list again includes every
        ' repository, and then Limpiar and Cargar reset the editor and the grid.
        txtId.Clear() : CargarCombos() : Limpiar() : Cargar()
    End Sub
End Class
