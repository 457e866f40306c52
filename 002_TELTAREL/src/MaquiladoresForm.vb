''' <summary>
''' Catalogo de Maquiladores: un maquilador es un Proveedor Comun con Servicio, atado
''' a un ALMACEN de tipo maquila. La maquila puede causar IVA (tiene impuesto_id).
''' </summary>
Public Class MaquiladoresForm
    Inherits Form

    ''' <summary>
    ''' Read-only list of every maquilador. Double-clicking a row copies it into the capture fields
    ''' above; after a successful save the list is reloaded.
    ''' </summary>
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly cboProveedor As New ComboBox()
    Private ReadOnly cboAlmacen As New ComboBox()
    Private ReadOnly txtCostoDefault As New TextBox()
    Private ReadOnly cboUnidadCobro As New ComboBox()
    Private ReadOnly chkAplicaIva As New CheckBox() With {.Text = "El servicio de maquila causa IVA"}
    Private ReadOnly cboImpuesto As New ComboBox()
    Private ReadOnly txtTolerancia As New TextBox()
    Private ReadOnly txtObservaciones As New TextBox()
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .Checked = True}
    Private ReadOnly lblSucursal As New Label() With {.ForeColor = Color.DimGray}
    Private ReadOnly lblSinMaquiladores As New Label() With {.Visible = False, .ForeColor = Color.Firebrick,
        .Text = "Ningun proveedor esta marcado como maquilador. Marca ""Es maquilador"" en Compras > Proveedores."}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Width = 150, .Height = 34}
    Private ReadOnly btnNuevo As New Button() With {.Text = "Nuevo", .Width = 110, .Height = 34}
    ''' <summary>
    ''' Id of the record being edited. 0 means a new record. GridDobleClick sets it from the row,
    ''' LimpiarCaptura resets it to 0, and GuardarClick passes it as is to GuardarMaquilador.
    ''' </summary>
    Private idActual As Integer = 0

    Public Sub New()
        Text = "Maquiladores"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1180, 700)
        StartPosition = FormStartPosition.CenterScreen
        ' Construir has to run first, so the combos, labels and grid exist before anything is
        ' bound to them. LimpiarCaptura comes after all combos are bound, so its selections apply
        ' to the loaded lists. CargarGrid is handed to CambiosEnVivo.SoloF5 so the list can be
        ' reloaded from there.
        Construir()
        CargarProveedores()
        CargarAlmacenes()
        modMaquilaUi.EnlazarCombo(cboUnidadCobro,
            modMaquilaUi.TablaCatalogo("cat_unidades_medida", "descripcion", "(sin especificar)", Nothing, Nothing))
        modMaquilaUi.EnlazarCombo(cboImpuesto,
            modMaquilaUi.TablaCatalogo("cat_impuestos", "nombre", "(el que traiga el proveedor)", Nothing, Nothing))
        CargarGrid()
        LimpiarCaptura()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, AddressOf CargarGrid)
    End Sub

    Private Sub Construir()
        Dim grupo As New GroupBox() With {.Text = "Maquilador", .Left = 16, .Top = 12, .Width = 700, .Height = 300,
                                          .Anchor = AnchorStyles.Left Or AnchorStyles.Top}
        Controls.Add(grupo)
        cboProveedor.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grupo, "Proveedor", 16, 34, cboProveedor, 380, 24, 150)
        ' The button returned here is passed to the search button below. Once a provider is
        ' created in ProveedoresForm, CargarProveedores reloads the combo.
        Dim btnNuevoProv = modMaquilaUi.AgregarBotonMas(cboProveedor, "Dar de alta un maquilador nuevo",
            Function() New ProveedoresForm(Nothing, "MAQUILA"), AddressOf CargarProveedores, "posProveedores")
        ' The search form is opened with the role "MAQUILA" and the active empresa. Its chosen id
        ' is selected in cboProveedor.
        modBusquedaRapida.AgregarBotonBusqueda(Me, cboProveedor, "Buscar maquilador (F9)",
            Function() New BuscarProveedorForm("", Sesion.EmpresaActivaId, False, "MAQUILA", False, False),
            Sub(id) modMaquilaUi.SeleccionarEnCombo(cboProveedor, id), btnNuevoProv)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grupo, "Almacen de maquila", 16, 72, cboAlmacen, 380, 24, 150)
        modMaquilaUi.AgregarBotonMas(cboAlmacen, "Dar de alta un almacen nuevo (tipo MAQUILA)",
            Function() New AlmacenesForm(), AddressOf CargarAlmacenes, "posAlmacenes")
        ' The sucursal depends on the selected almacen, so every change of almacen refreshes the
        ' sucursal label.
        AddHandler cboAlmacen.SelectedIndexChanged, Sub() MostrarSucursalDelAlmacen()
        lblSucursal.SetBounds(172, 102, 480, 20)
        grupo.Controls.Add(lblSucursal)
        txtCostoDefault.TextAlign = HorizontalAlignment.Right
        UiHelpers.AgregarCampo(grupo, "Costo de maquila", 16, 132, txtCostoDefault, 120, 24, 150)
        cboUnidadCobro.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grupo, "por unidad", 330, 132, cboUnidadCobro, 180, 24, UiHelpers.AnchoLabelCompacto)
        txtTolerancia.TextAlign = HorizontalAlignment.Right
        UiHelpers.AgregarCampo(grupo, "Tolerancia de variacion %", 16, 170, txtTolerancia, 80, 24, 150)
        chkAplicaIva.SetBounds(172, 202, 320, 22)
        grupo.Controls.Add(chkAplicaIva)
        ' The impuesto combo is usable only while IVA applies. LimpiarCaptura also sets Enabled
        ' itself, because assigning Checked = True when it is already True does not raise
        ' CheckedChanged.
        AddHandler chkAplicaIva.CheckedChanged, Sub() cboImpuesto.Enabled = chkAplicaIva.Checked
        cboImpuesto.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grupo, "Impuesto", 16, 232, cboImpuesto, 300, 24, 150)
        chkActivo.SetBounds(172, 264, 120, 22)
        grupo.Controls.Add(chkActivo)
        Dim grupoNotas As New GroupBox() With {.Text = "Notas y condiciones", .Left = 732, .Top = 12, .Height = 300,
                                               .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right}
        ' The notes group takes the width right of x=732 with a 16 px margin, but never less than
        ' 420. With a client width of 1484: 1484 - 732 - 16 = 736.
        grupoNotas.Width = Math.Max(420, Me.ClientSize.Width - 732 - 16)
        Controls.Add(grupoNotas)
        txtObservaciones.Multiline = True
        txtObservaciones.ScrollBars = ScrollBars.Vertical
        ' The text box is sized from the group width, leaving 150 px for its label and margins.
        UiHelpers.AgregarCampo(grupoNotas, "Observaciones", 16, 34, txtObservaciones, grupoNotas.Width - 150, 180, 110)
        txtObservaciones.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        grupoNotas.Controls.Add(New Label() With {
            .Text = "El IVA de la maquila entra en la CxP, NO en el costo del producto: es un impuesto por recuperar, no inventario.",
            .Left = 16,
            .Top = 232,
            .Width = grupoNotas.Width - 40,
            .Height = 40,
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        })
        ' Botones de captura debajo de los grupos. Anchor Top-Left: sobrevive al maximizar.
        btnGuardar.SetBounds(16, 322, btnGuardar.Width, btnGuardar.Height)
        btnNuevo.SetBounds(176, 322, btnNuevo.Width, btnNuevo.Height)
        btnGuardar.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        btnNuevo.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.AddRange({btnGuardar, btnNuevo})
        ' The warning sits right of the buttons at x=300. Its width is the client width minus 320,
        ' with a minimum of 400.
        lblSinMaquiladores.SetBounds(300, 328, Math.Max(400, Me.ClientSize.Width - 320), 22)
        lblSinMaquiladores.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(lblSinMaquiladores)
        AddHandler btnGuardar.Click, AddressOf GuardarClick
        AddHandler btnNuevo.Click, Sub() LimpiarCaptura()
        Controls.Add(New Label() With {.Text = "Doble clic en un renglon para editarlo", .Left = 16, .Top = 366,
                                       .Width = 300, .ForeColor = Color.DimGray, .Anchor = AnchorStyles.Left Or AnchorStyles.Top})
        ' The grid fills everything below y=390 with 16 px margins. With a 1484 x 841 client area
        ' it is 1452 wide and 841 - 390 - 16 = 435 tall.
        grid.SetBounds(16, 390, ClientSize.Width - 32, ClientSize.Height - 390 - 16)
        grid.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        modMaquilaUi.ConfigurarGridLectura(grid)
        AddHandler grid.CellDoubleClick, AddressOf GridDobleClick
        Controls.Add(grid)
    End Sub

    Private Sub CargarProveedores()
        Dim tabla = ClienteApi.ObtenerProveedoresPorRolParaCombo("MAQUILA", Sesion.EmpresaActivaId)
        modMaquilaUi.EnlazarCombo(cboProveedor, tabla)
        ' The warning shows only when the active empresa has no provider with the MAQUILA role, so
        ' the provider combo is empty.
        lblSinMaquiladores.Visible = (tabla.Rows.Count = 0)
    End Sub

    Private Sub CargarAlmacenes()
        modMaquilaUi.EnlazarCombo(cboAlmacen, ClienteApi.ObtenerAlmacenesMaquilaParaCombo())
        ' Rebinding can change or clear the selected almacen, so the sucursal label is recomputed.
        MostrarSucursalDelAlmacen()
    End Sub

    Private Sub CargarGrid()
        grid.DataSource = ClienteApi.ObtenerMaquiladores(True)
        ' The id columns are hidden, not removed. GridDobleClick still reads them from the row
        ' cells to reselect the combos.
        modMaquilaUi.OcultarColumnas(grid, {"proveedor_id", "almacen_id", "sucursal_id",
                                            "unidad_cobro_id", "impuesto_id"})
        modMaquilaUi.Encabezado(grid, "id", "Id")
        modMaquilaUi.Encabezado(grid, "codigo_proveedor", "Codigo")
        modMaquilaUi.Encabezado(grid, "proveedor", "Maquilador")
        modMaquilaUi.Encabezado(grid, "codigo_almacen", "Cod. almacen")
        modMaquilaUi.Encabezado(grid, "almacen", "Almacen de maquila")
        modMaquilaUi.Encabezado(grid, "sucursal", "Sucursal")
        modMaquilaUi.Encabezado(grid, "costo_maquila_default", "Costo maquila")
        modMaquilaUi.Encabezado(grid, "unidad_cobro", "Unidad")
        modMaquilaUi.Encabezado(grid, "aplica_iva", "IVA")
        modMaquilaUi.Encabezado(grid, "tolerancia_variacion_pct", "Tolerancia %")
        modMaquilaUi.Encabezado(grid, "observaciones", "Observaciones")
        modMaquilaUi.Encabezado(grid, "activo", "Activo")
        modMaquilaUi.FormatoNumerico(grid, "costo_maquila_default", "tolerancia_variacion_pct")
    End Sub

    Private Sub GridDobleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Header cells report RowIndex -1. They carry no record.
        If e.RowIndex < 0 Then Return
        Dim fila = grid.Rows(e.RowIndex)
        idActual = Convert.ToInt32(fila.Cells("id").Value)
        modMaquilaUi.SeleccionarEnCombo(cboProveedor, Convert.ToInt32(fila.Cells("proveedor_id").Value))
        modMaquilaUi.SeleccionarEnCombo(cboAlmacen, Convert.ToInt32(fila.Cells("almacen_id").Value))
        ' The cost is shown in currency format and the tolerance with two decimals. GuardarClick
        ' reads both back through ConvertirDecimal.
        txtCostoDefault.Text = FormatoPos.Moneda(Convert.ToDecimal(fila.Cells("costo_maquila_default").Value))
        txtTolerancia.Text = Convert.ToDecimal(fila.Cells("tolerancia_variacion_pct").Value).ToString("N2")
        ' These two columns may be missing or null, so they go through ValorEnteroCelda, which
        ' yields 0 for both cases.
        modMaquilaUi.SeleccionarEnCombo(cboUnidadCobro, ValorEnteroCelda(fila, "unidad_cobro_id"))
        modMaquilaUi.SeleccionarEnCombo(cboImpuesto, ValorEnteroCelda(fila, "impuesto_id"))
        chkAplicaIva.Checked = Convert.ToBoolean(fila.Cells("aplica_iva").Value)
        ' Activo arrives as text. Only "Si" checks the box; any other value leaves it unchecked.
        chkActivo.Checked = (fila.Cells("activo").Value.ToString() = "Si")
        txtObservaciones.Text = If(IsDBNull(fila.Cells("observaciones").Value), "", fila.Cells("observaciones").Value.ToString())
        ' The button caption signals that saving will update the loaded record instead of creating
        ' one.
        btnGuardar.Text = "Guardar cambios"
    End Sub

    ''' <summary>
    ''' Returns 0 when the grid has no such column, or when the cell holds Nothing or DBNull.
    ''' Otherwise it converts the cell: a cell holding 3 gives 3, and a DBNull cell gives 0.
    ''' </summary>
    Private Shared Function ValorEnteroCelda(fila As DataGridViewRow, columna As String) As Integer
        If Not fila.DataGridView.Columns.Contains(columna) Then Return 0
        Dim v = fila.Cells(columna).Value
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Return Convert.ToInt32(v)
    End Function

    ''' <summary>
    ''' Provider and almacen are checked before any call to the API. A missing one shows a warning
    ''' and leaves every field untouched.
    ''' </summary>
    Private Sub GuardarClick(sender As Object, e As EventArgs)
        Dim proveedor = modMaquilaUi.ValorCombo(cboProveedor)
        Dim almacen = modMaquilaUi.ValorCombo(cboAlmacen)
        If Not proveedor.HasValue Then
            MessageBox.Show("Selecciona el proveedor que hace la maquila.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not almacen.HasValue Then
            MessageBox.Show("Selecciona el almacen de maquila. Si no aparece ninguno, da de alta uno con tipo MAQUILA en Almacenes.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' No selection, or a value of 0 or less, is sent as Nothing. For example, an empty
            ' selection gives GetValueOrDefault() = 0, which becomes Nothing; a selected id of 4
            ' is sent as 4.
            Dim unidadCobro = modMaquilaUi.ValorCombo(cboUnidadCobro)
            Dim impuesto = modMaquilaUi.ValorCombo(cboImpuesto)
            ' The sucursal is not captured by the user. It is read from the selected almacen at
            ' the moment of saving.
            ClienteApi.GuardarMaquilador(idActual, proveedor.Value, almacen.Value, SucursalDelAlmacenSeleccionado(),
                modMaquilaUi.ConvertirDecimal(txtCostoDefault.Text),
                If(unidadCobro.GetValueOrDefault() > 0, unidadCobro, CType(Nothing, Integer?)),
                chkAplicaIva.Checked,
                If(impuesto.GetValueOrDefault() > 0, impuesto, CType(Nothing, Integer?)),
                modMaquilaUi.ConvertirDecimal(txtTolerancia.Text),
                txtObservaciones.Text.Trim(), chkActivo.Checked)
            ' Runs only after GuardarMaquilador succeeds. The grid is reloaded and the capture is
            ' cleared, so idActual returns to 0. If the save throws, the user's input stays in
            ' place to be corrected.
            CargarGrid()
            LimpiarCaptura()
            MessageBox.Show("Maquilador guardado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the form in new-record mode with these defaults: cost 0, tolerance 5.00, IVA on,
    ''' active, and nothing selected in provider or almacen.
    ''' </summary>
    Private Sub LimpiarCaptura()
        idActual = 0
        cboProveedor.SelectedIndex = -1
        cboAlmacen.SelectedIndex = -1
        txtCostoDefault.Text = FormatoPos.Moneda(0D)
        txtTolerancia.Text = "5.00"
        modMaquilaUi.SeleccionarEnCombo(cboUnidadCobro, 0)
        modMaquilaUi.SeleccionarEnCombo(cboImpuesto, 0)
        chkAplicaIva.Checked = True
        cboImpuesto.Enabled = True
        chkActivo.Checked = True
        txtObservaciones.Clear()
        btnGuardar.Text = "Guardar"
        ' With no almacen selected the sucursal is 0, so the label shows the prompt to choose an
        ' almacen.
        MostrarSucursalDelAlmacen()
    End Sub

    Private Sub MostrarSucursalDelAlmacen()
        Dim sucursal = SucursalDelAlmacenSeleccionado()
        ' A positive sucursal is shown by number. A sucursal of 0 means there is nothing to show.
        lblSucursal.Text = If(sucursal > 0, "La sucursal la toma del almacen (sucursal " & sucursal.ToString() & ").",
                              "Selecciona el almacen: de ahi sale la sucursal.")
    End Sub

    ' La sucursal del maquilador se deduce del maestro de almacenes: asi almacen y sucursal
    ' nunca se contradicen.
    Private Function SucursalDelAlmacenSeleccionado() As Integer
        ' The combo items are DataRowView rows. The result is 0 when nothing is selected, when the
        ' bound table has no sucursal_id column, or when the value is null.
        Dim fila = TryCast(cboAlmacen.SelectedItem, DataRowView)
        If fila Is Nothing OrElse Not fila.Row.Table.Columns.Contains("sucursal_id") Then Return 0
        If IsDBNull(fila("sucursal_id")) Then Return 0
        Return Convert.ToInt32(fila("sucursal_id"))
    End Function

End Class
