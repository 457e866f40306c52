''' <summary>
''' Nomina fiscal (CFDI de nomina), en cinco pestañas: 1. Emisor (los RFC que timbran la nomina y
''' cual usa cada sucursal), 2. Empleados (sus datos para el SAT y su salario base de cotizacion),
''' 3. Mapeo (a que percepcion, deduccion u otro pago del SAT va cada concepto), 4. Timbrar (las
''' prenominas cerradas, sus timbres y timbrar la prenomina entera) y 5. Tablas (las tablas de ISR y
''' subsidio vigentes). Todo sobre /api/nomina/fiscal/*.
''' </summary>
Public Class NominaFiscalForm
    Inherits Form

    ''' <summary>
    ''' Fill-docked tabs are added before the bottom-docked status label in the constructor. That
    ''' order lets the tabs take only the space the label leaves.
    ''' </summary>
    Private ReadOnly pestanas As New TabControl With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' This is the single status line for every tab. Avisar paints it red for errors and green for
    ''' success, so each message replaces the previous one.
    ''' </summary>
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado", .Dock = DockStyle.Bottom, .Height = 40}

    ' 1. Emisor
    Private ReadOnly gridEmisores As New DataGridView With {.Name = "gridEmisores"}
    Private ReadOnly txtRfc As New TextBox With {.Name = "txtRfc", .CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtNombreEmisor As New TextBox With {.Name = "txtNombreEmisor"}
    Private ReadOnly cboRegimenEmisor As New ComboBox With {.Name = "cboRegimenEmisor"}
    Private ReadOnly txtCpExpedicion As New TextBox With {.Name = "txtCpExpedicion"}
    Private ReadOnly txtRegistroPatronal As New TextBox With {.Name = "txtRegistroPatronal"}
    Private ReadOnly txtSerie As New TextBox With {.Name = "txtSerie"}
    Private ReadOnly txtCurpEmisor As New TextBox With {.CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtUsuarioPac As New TextBox
    Private ReadOnly txtClavePac As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly chkSandbox As New CheckBox With {.Text = "Pruebas (sandbox)", .AutoSize = True}
    Private ReadOnly chkEmisorDefault As New CheckBox With {.Text = "Emisor por omision", .AutoSize = True}
    Private ReadOnly gridSucursales As New DataGridView With {.Name = "gridSucursalesEmisor"}
    ''' <summary>
    ''' Zero means the fields describe a new emitter: the "Nuevo" button and the initial state both
    ''' set it that way. A save replaces it with the id the server returns. AsignarEmisor refuses to
    ''' assign while it is zero.
    ''' </summary>
    Private emisorId As Integer

    ' 2. Empleados
    Private ReadOnly gridFiscalEmpleados As New DataGridView With {.Name = "gridFiscalEmpleados"}
    Private ReadOnly cboRegimenReceptor As New ComboBox With {.Name = "cboRegimenReceptor"}
    Private ReadOnly cboTipoRegimen As New ComboBox With {.Name = "cboTipoRegimen"}
    Private ReadOnly cboJornada As New ComboBox
    Private ReadOnly cboRiesgo As New ComboBox
    Private ReadOnly cboEntidad As New ComboBox With {.Name = "cboEntidad"}
    Private ReadOnly txtCpEmpleado As New TextBox With {.Name = "txtCpEmpleado"}
    Private ReadOnly cboContrato As New ComboBox
    Private ReadOnly chkSindicalizado As New CheckBox With {.Text = "Sindicalizado", .AutoSize = True}
    ''' <summary>
    ''' SBC values loaded from the grid are clamped to this maximum in MostrarFiscalEmpleado so that
    ''' setting Value does not fail.
    ''' </summary>
    Private ReadOnly nudSbc As New NumericUpDown With {.Name = "nudSbc", .Maximum = 100000, .DecimalPlaces = 2}
    Private ReadOnly dtpSbc As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' This stays zero until a row of the employees grid is selected. Both save methods refuse to
    ''' run while it is zero.
    ''' </summary>
    Private fiscalEmpleadoId As Integer

    ' 3. Mapeo
    Private ReadOnly gridMapeo As New DataGridView With {.Name = "gridMapeo"}
    Private ReadOnly gridPendientes As New DataGridView With {.Name = "gridPendientes"}
    Private ReadOnly cboTratamiento As New ComboBox With {.Name = "cboTratamiento", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboCodigoSat As New ComboBox With {.Name = "cboCodigoSat"}
    Private ReadOnly lblConceptoMapeo As New Label With {.AutoSize = False}
    ''' <summary>
    ''' This stays Nothing until a row of either the mapped or the pending grid is picked.
    ''' GuardarMapeo edits this same object in place and sends it.
    ''' </summary>
    Private mapeo As MapeoConceptoFiscalDTO

    ' 4. Timbrar
    Private ReadOnly cboSucursalTimbrar As New ComboBox With {.Name = "cboSucursalTimbrar"}
    Private ReadOnly gridPrenominas As New DataGridView With {.Name = "gridPrenominasTimbrar"}
    Private ReadOnly gridTimbres As New DataGridView With {.Name = "gridTimbres"}
    ''' <summary>
    ''' The id is set whenever the prenominas grid selection changes. Timbrar stamps this id and
    ''' CargarTimbres lists its stamps.
    ''' </summary>
    Private prenominaId As Integer

    ' 5. Tablas
    Private ReadOnly gridTablas As New DataGridView With {.Name = "gridTablas"}

    ''' <summary>
    ''' All five tabs are built first, because each Construir call lays out its controls and fills
    ''' its SAT catalog combos. The grids are loaded only after that, and the theme is applied last
    ''' so it reaches every control already created.
    ''' </summary>
    Public Sub New()
        Text = "Nomina fiscal (CFDI)"
        Width = 1200
        Height = 700
        StartPosition = FormStartPosition.CenterScreen
        Controls.Add(pestanas)
        Controls.Add(lblEstado)
        ConstruirEmisor(UiHelpers.NuevaPestana(pestanas, "1. Emisor"))
        ConstruirEmpleados(UiHelpers.NuevaPestana(pestanas, "2. Empleados"))
        ConstruirMapeo(UiHelpers.NuevaPestana(pestanas, "3. Mapeo"))
        ConstruirTimbrar(UiHelpers.NuevaPestana(pestanas, "4. Timbrar"))
        ConstruirTablas(UiHelpers.NuevaPestana(pestanas, "5. Tablas"))
        ' Each load catches its own failure and reports it on lblEstado. If several fail, only the
        ' last message stays visible.
        CargarEmisores()
        CargarEmpleados()
        CargarMapeo()
        CargarPrenominas()
        CargarTablas()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    ''' <summary>
    ''' Returns the DataRow behind the current grid row. It returns Nothing when there is no current
    ''' row, when nothing is selected, or when the bound item is not a DataRowView.
    ''' </summary>
    Private Shared Function Fila(grid As DataGridView) As DataRow
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then Return Nothing
        Return TryCast(grid.CurrentRow.DataBoundItem, DataRowView)?.Row
    End Function

    ''' <summary>Llena el combo con un catalogo del SAT ("codigo - descripcion"); se lee y escribe por codigo.</summary>
    Private Sub Catalogo(cbo As ComboBox, nombre As String)
        ' The combo is emptied first, so a failed catalog call leaves it with no items instead of
        ' a stale list.
        cbo.Items.Clear()
        Try
            For Each r As DataRow In ClienteApi.NominaFiscalCatalogo(nombre).Rows
                cbo.Items.Add(Convert.ToString(r("codigo")) & " - " & Convert.ToString(r("descripcion")))
            Next
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Shared Function Codigo(cbo As ComboBox) As String
        ' This reads the code as the text before the first " - ". For "X1 - Texto" it returns
        ' "X1". Free text with no separator comes back whole, trimmed.
        Return cbo.Text.Split({" - "}, StringSplitOptions.None)(0).Trim()
    End Function

    ''' <summary>
    ''' This selects the catalog item whose text starts with the code followed by " - ". If no item
    ''' matches, the raw code is written as the combo text, so a stored value missing from the
    ''' catalog still shows. A Nothing value becomes an empty string first, so StartsWith never gets
    ''' Nothing.
    ''' </summary>
    Private Shared Sub PonerCodigo(cbo As ComboBox, valor As String)
        valor = If(valor, "")
        For Each item As String In cbo.Items
            If item.StartsWith(valor & " - ", StringComparison.Ordinal) Then
                cbo.SelectedItem = item
                Return
            End If
        Next
        cbo.Text = valor
    End Sub

    Private Shared Sub Campos(contenedor As Control, x As Integer, y As Integer, ParamArray campos As (String, Control, Integer)())
        For Each c In campos
            ' Each field is stacked 30 pixels below the previous one.
            UiHelpers.AgregarCampo(contenedor, c.Item1, x, y, c.Item2, c.Item3, 24, 130) : y += 30
        Next
    End Sub

#Region "1. Emisor"

    Private Sub ConstruirEmisor(tab As TabPage)
        modNominaUi.PrepararGrid(gridEmisores)
        gridEmisores.SetBounds(10, 10, 600, 300)
        gridEmisores.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        ' The nine emitter fields run from y = 12 down to 12 + 8 × 30 = 252. That is why the two
        ' check boxes sit at y = 285, just below.
        Campos(tab, 625, 12, ("RFC", txtRfc, 160), ("Razon social", txtNombreEmisor, 380), ("Regimen fiscal", cboRegimenEmisor, 300),
               ("CP de expedicion", txtCpExpedicion, 90), ("Registro patronal", txtRegistroPatronal, 160), ("Serie", txtSerie, 80),
               ("CURP (si es persona)", txtCurpEmisor, 220), ("Usuario del PAC", txtUsuarioPac, 200), ("Clave del PAC", txtClavePac, 200))
        chkSandbox.Location = New Point(760, 285)
        chkEmisorDefault.Location = New Point(920, 285)
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Name = "bNuevoEmisor", .Left = 625, .Top = 316, .Width = 110, .Height = 32}
        Dim btnGuardar As New Button With {.Text = "Guardar emisor", .Name = "bGuardarEmisor", .Left = 745, .Top = 316, .Width = 140, .Height = 32}
        tab.Controls.AddRange({gridEmisores, chkSandbox, chkEmisorDefault, btnNuevo, btnGuardar})
        tab.Controls.Add(New Label With {.Text = "Emisor de cada sucursal (elige la sucursal y el emisor de arriba)", .Left = 10, .Top = 320, .Width = 600})
        modNominaUi.PrepararGrid(gridSucursales)
        gridSucursales.SetBounds(10, 344, 600, 200)
        Dim btnAsignar As New Button With {.Text = "Asignar emisor", .Name = "bAsignarEmisor", .Left = 10, .Top = 550, .Width = 140, .Height = 30}
        Dim btnQuitar As New Button With {.Text = "Quitar", .Name = "bQuitarEmisor", .Left = 160, .Top = 550, .Width = 100, .Height = 30}
        tab.Controls.AddRange({gridSucursales, btnAsignar, btnQuitar})
        Catalogo(cboRegimenEmisor, "c_RegimenFiscal")
        AddHandler btnNuevo.Click, Sub() MostrarEmisor(New EmisorNominaDTO With {.Activo = True})
        AddHandler btnGuardar.Click, Sub() GuardarEmisor()
        AddHandler btnAsignar.Click, Sub() AsignarEmisor(True)
        AddHandler btnQuitar.Click, Sub() AsignarEmisor(False)
        AddHandler gridEmisores.SelectionChanged, Sub()
                                                      Dim r = Fila(gridEmisores)
                                                      If r Is Nothing Then Return
                                                      ' Boolean columns that are DBNull read as False. The
                                                      ' PAC user is not taken from the row, so its box
                                                      ' comes out empty when an emitter is chosen.
                                                      MostrarEmisor(New EmisorNominaDTO With {.Id = Convert.ToInt32(r("id")), .RfcEmisor = Convert.ToString(r("rfc_emisor")),
                                                          .NombreEmisor = Convert.ToString(r("nombre_emisor")), .RegimenFiscalEmisor = Convert.ToString(r("regimen_fiscal_emisor")),
                                                          .CodigoPostalExpedicion = Convert.ToString(r("codigo_postal_expedicion")), .RegistroPatronal = Convert.ToString(r("registro_patronal")),
                                                          .Serie = Convert.ToString(r("serie")), .CurpEmisor = Convert.ToString(r("curp_emisor")),
                                                          .FacturamaSandbox = Not IsDBNull(r("facturama_sandbox")) AndAlso Convert.ToBoolean(r("facturama_sandbox")),
                                                          .Activo = Not IsDBNull(r("activo")) AndAlso Convert.ToBoolean(r("activo")),
                                                          .EsDefault = Not IsDBNull(r("es_default")) AndAlso Convert.ToBoolean(r("es_default"))})
                                                  End Sub
        ' The tab opens in the new-emitter state, with emisorId at zero.
        MostrarEmisor(New EmisorNominaDTO With {.Activo = True})
    End Sub

    Private Sub MostrarEmisor(e As EmisorNominaDTO)
        emisorId = e.Id
        txtRfc.Text = e.RfcEmisor : txtNombreEmisor.Text = e.NombreEmisor
        PonerCodigo(cboRegimenEmisor, e.RegimenFiscalEmisor)
        txtCpExpedicion.Text = e.CodigoPostalExpedicion : txtRegistroPatronal.Text = e.RegistroPatronal
        txtSerie.Text = e.Serie : txtCurpEmisor.Text = e.CurpEmisor
        ' The PAC password box is always cleared on display, including when an existing emitter is
        ' chosen.
        txtUsuarioPac.Text = e.FacturamaUsuario : txtClavePac.Text = ""
        chkSandbox.Checked = e.FacturamaSandbox
        chkEmisorDefault.Checked = e.EsDefault
    End Sub

    Private Sub CargarEmisores()
        Try
            gridEmisores.DataSource = ClienteApi.NominaFiscalEmisores()
            SelectorColumnasGrid.NuncaOfrecer(gridEmisores, {"id", "curp_emisor"})
            gridSucursales.DataSource = ClienteApi.NominaFiscalEmisorPorSucursal()
            SelectorColumnasGrid.NuncaOfrecer(gridSucursales, {"sucursal_id", "config_id"})
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub GuardarEmisor()
        Dim rfc = txtRfc.Text.Trim()
        ' Only the RFC length is checked here, 12 or 13 characters, before the other required
        ' fields.
        If rfc.Length < 12 OrElse rfc.Length > 13 Then
            Avisar("El RFC del emisor lleva 12 (moral) o 13 (fisica) caracteres.", True)
            txtRfc.Focus()
            Return
        End If
        If txtNombreEmisor.Text.Trim() = "" OrElse Codigo(cboRegimenEmisor) = "" OrElse txtCpExpedicion.Text.Trim().Length <> 5 Then
            Avisar("El emisor necesita razon social, regimen fiscal y el codigo postal de expedicion (5 digitos).", True)
            Return
        End If
        If txtRegistroPatronal.Text.Trim() = "" Then
            Avisar("El CFDI de nomina necesita el registro patronal del emisor.", True)
            txtRegistroPatronal.Focus()
            Return
        End If
        Try
            ' The returned id is kept, so a second save in a row updates the same emitter instead
            ' of creating another.
            emisorId = ClienteApi.NominaFiscalGuardarEmisor(New EmisorNominaDTO With {.Id = emisorId, .RfcEmisor = rfc,
                .NombreEmisor = txtNombreEmisor.Text.Trim(), .RegimenFiscalEmisor = Codigo(cboRegimenEmisor),
                .CodigoPostalExpedicion = txtCpExpedicion.Text.Trim(), .RegistroPatronal = txtRegistroPatronal.Text.Trim(),
                .Serie = txtSerie.Text.Trim(), .CurpEmisor = txtCurpEmisor.Text.Trim(), .FacturamaUsuario = txtUsuarioPac.Text.Trim(),
                .FacturamaPassword = txtClavePac.Text, .FacturamaSandbox = chkSandbox.Checked, .Activo = True, .EsDefault = chkEmisorDefault.Checked})
            CargarEmisores()
            Avisar("Emisor " & rfc & " guardado.", False)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub AsignarEmisor(asignar As Boolean)
        Dim r = Fila(gridSucursales)
        If r Is Nothing Then
            Avisar("Elige la sucursal.", True)
            Return
        End If
        If asignar AndAlso emisorId = 0 Then
            Avisar("Elige arriba el emisor que usara la sucursal.", True)
            Return
        End If
        Try
            ' Assigning sends the selected emitter's id. "Quitar" sends Nothing in its place to
            ' clear the branch's emitter.
            ClienteApi.NominaFiscalAsignarEmisor(Convert.ToInt32(r("sucursal_id")), If(asignar, emisorId, CType(Nothing, Integer?)))
            CargarEmisores()
            Avisar("Emisor de " & Convert.ToString(r("sucursal")) & If(asignar, " asignado.", " quitado."), False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

#End Region

#Region "2. Empleados"

    Private Sub ConstruirEmpleados(tab As TabPage)
        modNominaUi.PrepararGrid(gridFiscalEmpleados)
        gridFiscalEmpleados.SetBounds(10, 10, 640, 580)
        ' The seven employee fields end at y = 12 + 6 × 30 = 192. The Sindicalizado check box
        ' therefore goes at y = 224.
        Campos(tab, 665, 12, ("Regimen del receptor", cboRegimenReceptor, 300), ("Tipo de regimen", cboTipoRegimen, 300),
               ("Jornada", cboJornada, 300), ("Riesgo del puesto", cboRiesgo, 300), ("Entidad federativa", cboEntidad, 300),
               ("CP fiscal", txtCpEmpleado, 90), ("Tipo de contrato", cboContrato, 300))
        chkSindicalizado.Location = New Point(800, 224)
        Dim btnGuardar As New Button With {.Text = "Guardar datos fiscales", .Name = "bGuardarFiscalEmpleado", .Left = 665, .Top = 256, .Width = 180, .Height = 32}
        Dim gbSbc As New GroupBox With {.Text = "Salario base de cotizacion", .Left = 665, .Top = 300, .Width = 470, .Height = 100}
        UiHelpers.AgregarCampo(gbSbc, "SBC diario", 12, 28, nudSbc, 110)
        UiHelpers.AgregarCampo(gbSbc, "Vigente desde", 12, 60, dtpSbc, 110)
        Dim btnSbc As New Button With {.Text = "Guardar SBC", .Name = "bGuardarSbc", .Left = 320, .Top = 40, .Width = 130, .Height = 32}
        gbSbc.Controls.Add(btnSbc)
        tab.Controls.AddRange({gridFiscalEmpleados, chkSindicalizado, btnGuardar, gbSbc})
        Catalogo(cboRegimenReceptor, "c_RegimenFiscal")
        Catalogo(cboTipoRegimen, "c_TipoRegimen")
        Catalogo(cboJornada, "c_TipoJornada")
        Catalogo(cboRiesgo, "c_RiesgoPuesto")
        Catalogo(cboEntidad, "c_Estado")
        Catalogo(cboContrato, "c_TipoContrato")
        AddHandler btnGuardar.Click, Sub() GuardarFiscalEmpleado()
        AddHandler btnSbc.Click, Sub() GuardarSbc()
        AddHandler gridFiscalEmpleados.SelectionChanged, Sub() MostrarFiscalEmpleado()
    End Sub

    Private Sub CargarEmpleados()
        Try
            gridFiscalEmpleados.DataSource = ClienteApi.NominaFiscalEmpleados()
            SelectorColumnasGrid.NuncaOfrecer(gridFiscalEmpleados, {"empleado_id"})
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub MostrarFiscalEmpleado()
        Dim r = Fila(gridFiscalEmpleados)
        If r Is Nothing Then Return
        fiscalEmpleadoId = Convert.ToInt32(r("empleado_id"))
        Try
            ' When the server has no fiscal record for the employee, a blank DTO carrying only the
            ' employee id is shown. This clears the fields left from the previously selected
            ' employee.
            Dim f = If(ClienteApi.NominaFiscalEmpleado(fiscalEmpleadoId), New FiscalEmpleadoDTO With {.EmpleadoId = fiscalEmpleadoId})
            PonerCodigo(cboRegimenReceptor, f.RegimenFiscalReceptor) : PonerCodigo(cboTipoRegimen, f.RegimeType)
            PonerCodigo(cboJornada, f.TipoJornada) : PonerCodigo(cboRiesgo, f.RiesgoPuesto)
            PonerCodigo(cboEntidad, f.EntidadFederativa) : PonerCodigo(cboContrato, f.ContratoTipoSat)
            txtCpEmpleado.Text = f.CodigoPostal
            chkSindicalizado.Checked = f.Unionizado
            ' The SBC comes from the grid row, not from the fiscal DTO. A DBNull value shows as 0,
            ' and values above nudSbc.Maximum are cut down to it.
            nudSbc.Value = If(IsDBNull(r("sbc_vigente")), 0D, Math.Min(nudSbc.Maximum, Convert.ToDecimal(r("sbc_vigente"))))
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub GuardarFiscalEmpleado()
        If fiscalEmpleadoId = 0 Then
            Avisar("Elige al empleado.", True)
            Return
        End If
        ' Only the postal code (exactly 5 characters) and the entity are required. The other
        ' catalog codes are sent as whatever Codigo reads, possibly empty.
        If txtCpEmpleado.Text.Trim().Length <> 5 OrElse Codigo(cboEntidad) = "" Then
            Avisar("El receptor necesita su codigo postal fiscal (5 digitos) y la entidad donde trabaja.", True)
            Return
        End If
        Try
            ClienteApi.NominaFiscalGuardarEmpleado(New FiscalEmpleadoDTO With {.EmpleadoId = fiscalEmpleadoId,
                .RegimenFiscalReceptor = Codigo(cboRegimenReceptor), .RegimeType = Codigo(cboTipoRegimen), .TipoJornada = Codigo(cboJornada),
                .RiesgoPuesto = Codigo(cboRiesgo), .EntidadFederativa = Codigo(cboEntidad), .CodigoPostal = txtCpEmpleado.Text.Trim(),
                .ContratoTipoSat = Codigo(cboContrato), .Unionizado = chkSindicalizado.Checked, .Activo = True})
            CargarEmpleados()
            Avisar("Datos fiscales guardados.", False)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub

    Private Sub GuardarSbc()
        If fiscalEmpleadoId = 0 OrElse nudSbc.Value <= 0 Then
            Avisar("Elige al empleado y escribe su salario base de cotizacion.", True)
            Return
        End If
        Try
            ' Only the date part of the picker is sent as the SBC start date.
            ClienteApi.NominaFiscalGuardarSbc(fiscalEmpleadoId, nudSbc.Value, dtpSbc.Value.Date)
            CargarEmpleados()
            Avisar("SBC guardado.", False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

#End Region

#Region "3. Mapeo"

    Private Sub ConstruirMapeo(tab As TabPage)
        modNominaUi.PrepararGrid(gridMapeo)
        gridMapeo.SetBounds(10, 10, 700, 330)
        tab.Controls.Add(New Label With {.Text = "Conceptos de las prenominas aun sin mapeo", .Left = 10, .Top = 348, .Width = 400})
        modNominaUi.PrepararGrid(gridPendientes)
        gridPendientes.SetBounds(10, 370, 700, 220)
        lblConceptoMapeo.SetBounds(725, 14, 430, 40)
        Campos(tab, 725, 60, ("Tratamiento", cboTratamiento, 220), ("Clave del SAT", cboCodigoSat, 280))
        Dim btnGuardar As New Button With {.Text = "Guardar mapeo", .Name = "bGuardarMapeo", .Left = 725, .Top = 126, .Width = 150, .Height = 32}
        tab.Controls.AddRange({gridMapeo, gridPendientes, lblConceptoMapeo, btnGuardar})
        ' These treatments drive CatalogoDe. The three payment kinds and AJUSTA_PERCEPCION_BASE
        ' each have a SAT catalog. NO_TIMBRAR has none, so its code combo is emptied.
        cboTratamiento.Items.AddRange({"PERCEPCION", "DEDUCCION", "OTRO_PAGO", "AJUSTA_PERCEPCION_BASE", "NO_TIMBRAR"})
        AddHandler cboTratamiento.SelectedIndexChanged, Sub()
                                                            Dim cat = CatalogoDe(cboTratamiento.Text)
                                                            If cat = "" Then cboCodigoSat.Items.Clear() : cboCodigoSat.Text = "" Else Catalogo(cboCodigoSat, cat)
                                                        End Sub
        AddHandler btnGuardar.Click, Sub() GuardarMapeo()
        AddHandler gridMapeo.SelectionChanged, Sub()
                                                   Dim r = Fila(gridMapeo)
                                                   If r Is Nothing Then Return
                                                   ' Nullable columns are kept as Nothing or as the
                                                   ' empty string from Convert.ToString instead of
                                                   ' failing on DBNull.
                                                   ElegirMapeo(New MapeoConceptoFiscalDTO With {.Id = Convert.ToInt32(r("id")),
                                                       .ConceptoId = If(IsDBNull(r("concepto_id")), CType(Nothing, Integer?), Convert.ToInt32(r("concepto_id"))),
                                                       .OrigenEspecial = Convert.ToString(r("origen_especial")), .ConceptoEspecial = Convert.ToString(r("concepto_especial")),
                                                       .NombreReferencia = Convert.ToString(r("concepto")), .Tratamiento = Convert.ToString(r("tratamiento")),
                                                       .CatalogoSat = Convert.ToString(r("catalogo_sat")), .CodigoSat = Convert.ToString(r("codigo_sat")),
                                                       .DescripcionSat = Convert.ToString(r("descripcion_sat"))})
                                               End Sub
        AddHandler gridPendientes.SelectionChanged, Sub()
                                                        Dim r = Fila(gridPendientes)
                                                        If r Is Nothing Then Return
                                                        ' A pending row with a positive concepto_id maps a
                                                        ' regular concept. Otherwise it is a special
                                                        ' concept, identified by its origen and concept
                                                        ' name, and concepto_id stays Nothing.
                                                        Dim conceptoId = If(IsDBNull(r("concepto_id")), 0, Convert.ToInt32(r("concepto_id")))
                                                        ElegirMapeo(New MapeoConceptoFiscalDTO With {
                                                            .ConceptoId = If(conceptoId > 0, conceptoId, CType(Nothing, Integer?)),
                                                            .OrigenEspecial = If(conceptoId > 0, Nothing, Convert.ToString(r("origen"))),
                                                            .ConceptoEspecial = If(conceptoId > 0, Nothing, Convert.ToString(r("concepto"))),
                                                            .NombreReferencia = Convert.ToString(r("concepto")),
                                                            .Tratamiento = If(Convert.ToString(r("tipo")).ToUpperInvariant().StartsWith("DEDUC"), "DEDUCCION", "PERCEPCION")})
                                                    End Sub
    End Sub

    ''' <summary>
    ''' Maps a treatment to the SAT catalog its code comes from. An unknown treatment or NO_TIMBRAR
    ''' returns "", meaning the mapping carries no SAT code.
    ''' </summary>
    Private Shared Function CatalogoDe(tratamiento As String) As String
        Select Case tratamiento
            Case "PERCEPCION", "AJUSTA_PERCEPCION_BASE" : Return "c_TipoPercepcion"
            Case "DEDUCCION" : Return "c_TipoDeduccion"
            Case "OTRO_PAGO" : Return "c_TipoOtroPago"
            Case Else : Return ""
        End Select
    End Function

    Private Sub ElegirMapeo(m As MapeoConceptoFiscalDTO)
        mapeo = m
        lblConceptoMapeo.Text = "Concepto: " & m.NombreReferencia
        ' Setting the treatment fires SelectedIndexChanged, which reloads the SAT catalog. That
        ' must happen before PonerCodigo below looks for the code among the items. A treatment
        ' missing from the list falls back to NO_TIMBRAR.
        cboTratamiento.SelectedItem = If(cboTratamiento.Items.Contains(m.Tratamiento), m.Tratamiento, "NO_TIMBRAR")
        PonerCodigo(cboCodigoSat, m.CodigoSat)
    End Sub

    Private Sub CargarMapeo()
        Try
            gridMapeo.DataSource = ClienteApi.NominaFiscalMapeo()
            SelectorColumnasGrid.NuncaOfrecer(gridMapeo, {"id", "concepto_id", "otorgado_forma_general"})
            gridPendientes.DataSource = ClienteApi.NominaFiscalMapeoPendientes()
            SelectorColumnasGrid.NuncaOfrecer(gridPendientes, {"concepto_id"})
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub GuardarMapeo()
        If mapeo Is Nothing Then
            Avisar("Elige un concepto mapeado o uno de los pendientes.", True)
            Return
        End If
        Dim catalogo = CatalogoDe(cboTratamiento.Text)
        ' A SAT code is demanded only when the treatment has a catalog.
        If catalogo <> "" AndAlso Codigo(cboCodigoSat) = "" Then
            Avisar("Elige la clave del SAT del concepto.", True)
            Return
        End If
        mapeo.Tratamiento = cboTratamiento.Text
        mapeo.CatalogoSat = catalogo
        mapeo.CodigoSat = If(catalogo = "", "", Codigo(cboCodigoSat))
        ' The description is the text after the first " - ", skipping its three characters. For
        ' "X1 - Sueldos" it is "Sueldos". It is empty when there is no catalog or no separator.
        mapeo.DescripcionSat = If(catalogo = "" OrElse Not cboCodigoSat.Text.Contains(" - "), "", cboCodigoSat.Text.Substring(cboCodigoSat.Text.IndexOf(" - ") + 3))
        Try
            ' The returned id is written back, so saving again updates this mapping instead of
            ' adding a new one.
            mapeo.Id = ClienteApi.NominaFiscalGuardarMapeo(mapeo)
            CargarMapeo()
            Avisar("Mapeo de " & mapeo.NombreReferencia & " guardado.", False)
        Catch ex As Exception
            Avisar("No se pudo guardar: " & ex.Message, True)
        End Try
    End Sub

#End Region

#Region "4. Timbrar"

    Private Sub ConstruirTimbrar(tab As TabPage)
        UiHelpers.AgregarCampo(tab, "Sucursal", 10, 14, cboSucursalTimbrar, 220)
        Dim btnBuscar As New Button With {.Text = "Buscar", .Name = "bBuscarPrenominas", .Left = 340, .Top = 8, .Width = 100, .Height = 30}
        Dim btnTimbrar As New Button With {.Text = "Timbrar prenomina", .Name = "bTimbrar", .Left = 450, .Top = 8, .Width = 160, .Height = 30}
        Dim btnXml As New Button With {.Text = "Ver XML", .Name = "bXml", .Left = 620, .Top = 8, .Width = 100, .Height = 30}
        modNominaUi.PrepararGrid(gridPrenominas)
        gridPrenominas.SetBounds(10, 46, 1150, 240)
        gridPrenominas.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        modNominaUi.PrepararGrid(gridTimbres)
        gridTimbres.SetBounds(10, 294, 1150, 300)
        tab.Controls.AddRange({btnBuscar, btnTimbrar, btnXml, gridPrenominas, gridTimbres})
        Try
            ' Filling and preselecting the branch combo is guarded here because the constructor
            ' runs this before CargarPrenominas reads the combo.
            modNominaUi.PoblarComboSucursales(cboSucursalTimbrar, True)
            modNominaUi.SeleccionarSucursalDeSesion(cboSucursalTimbrar)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
        AddHandler btnBuscar.Click, Sub() CargarPrenominas()
        AddHandler btnTimbrar.Click, Sub() Timbrar()
        AddHandler btnXml.Click, Sub() VerXml()
        AddHandler gridPrenominas.SelectionChanged, Sub()
                                                        Dim r = Fila(gridPrenominas)
                                                        If r Is Nothing Then Return
                                                        prenominaId = Convert.ToInt32(r("id"))
                                                        CargarTimbres()
                                                    End Sub
    End Sub

    Private Sub CargarPrenominas()
        Try
            ' The prenominas listed span from 92 days before today to 31 days after it, for the
            ' branch chosen in the combo.
            gridPrenominas.DataSource = ClienteApi.NominaPrenominas(modNominaUi.IdSeleccionado(cboSucursalTimbrar), Date.Today.AddDays(-92), Date.Today.AddDays(31))
            SelectorColumnasGrid.NuncaOfrecer(gridPrenominas, {"periodo_id", "sucursal_id"})
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub CargarTimbres()
        Try
            gridTimbres.DataSource = ClienteApi.NominaFiscalTimbres(prenominaId)
            SelectorColumnasGrid.NuncaOfrecer(gridTimbres, {"empleado_id"})
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Public Sub Timbrar()
        Dim r = Fila(gridPrenominas)
        If r Is Nothing Then
            Avisar("Elige la prenomina que vas a timbrar.", True)
            Return
        End If
        ' The estado check is case-insensitive and accepts any value starting with "CERRADA".
        If Not Convert.ToString(r("estado")).ToUpperInvariant().StartsWith("CERRADA") Then
            Avisar("Solo se timbra una prenomina cerrada.", True)
            Return
        End If
        Try
            Cursor = Cursors.WaitCursor
            ' The tax tables are checked for the prenomina's fecha_fin before stamping. If any are
            ' missing, the method returns early, and the Finally block still restores the cursor.
            Dim faltan = ClienteApi.NominaFiscalTablasFaltantes(Convert.ToDateTime(r("fecha_fin")))
            If faltan IsNot Nothing AndAlso faltan.Count > 0 Then
                Avisar("Faltan tablas fiscales vigentes para esa fecha: " & String.Join(", ", faltan) & ". Actualizalas en 5. Tablas.", True)
                Return
            End If
            ' The stamping call runs on prenominaId, the id set by the grid's selection handler.
            ' The stamps grid is reloaded right after so the new results show.
            Dim resultados = ClienteApi.NominaFiscalTimbrarPrenomina(prenominaId)
            CargarTimbres()
            Dim fallas = resultados.Where(Function(x) Not x.Exitoso).ToList()
            ' With 10 results and 2 failures, the message reads "8 recibo(s) timbrados, 2 con
            ' error: ...". At most the first three error messages are shown, and the label turns
            ' red whenever any receipt failed.
            Avisar($"{resultados.Count - fallas.Count} recibo(s) timbrados" &
                   If(fallas.Count > 0, $", {fallas.Count} con error: " & String.Join("; ", fallas.Take(3).Select(Function(x) x.MensajeError)), "."), fallas.Count > 0)
        Catch ex As Exception
            Avisar("No se pudo timbrar: " & ex.Message, True)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub VerXml()
        Dim r = Fila(gridTimbres)
        If r Is Nothing Then
            Avisar("Elige un timbre.", True)
            Return
        End If
        Try
            ' Stamp ids are read as 64-bit, unlike the other ids in this form.
            Dim xml = ClienteApi.NominaFiscalXmlTimbre(Convert.ToInt64(r("id")))
            ' The viewer form is modal and owned by this form. Using disposes it once the dialog
            ' closes.
            Using f As New Form With {.Text = "XML del timbre", .Width = 900, .Height = 600, .StartPosition = FormStartPosition.CenterParent}
                f.Controls.Add(New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = xml})
                f.ShowDialog(Me)
            End Using
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

#End Region

#Region "5. Tablas"

    Private Sub ConstruirTablas(tab As TabPage)
        Dim btnActualizar As New Button With {.Text = "Actualizar tablas", .Name = "bActualizarTablas", .Left = 10, .Top = 8, .Width = 160, .Height = 30}
        modNominaUi.PrepararGrid(gridTablas)
        gridTablas.SetBounds(10, 46, 1150, 540)
        tab.Controls.AddRange({btnActualizar, gridTablas})
        AddHandler btnActualizar.Click, Sub()
                                            Try
                                                Cursor = Cursors.WaitCursor
                                                Dim r = ClienteApi.NominaFiscalActualizarTablas()
                                                CargarTablas()
                                                ' The update message is painted as an error only
                                                ' when the returned Estado is "no_comprobado". The
                                                ' added count is appended only when it is above
                                                ' zero.
                                                Avisar(r.Mensaje & If(r.Agregadas > 0, $" ({r.Agregadas} agregadas)", ""), r.Estado = "no_comprobado")
                                            Catch ex As Exception
                                                Avisar(ex.Message, True)
                                            Finally
                                                Cursor = Cursors.Default
                                            End Try
                                        End Sub
    End Sub

    Private Sub CargarTablas()
        Try
            ' Projecting each table to an anonymous type limits the grid to three columns: Tabla,
            ' VigenteDesde and Resumen.
            gridTablas.DataSource = ClienteApi.NominaFiscalTablas().Select(Function(t) New With {t.Tabla, t.VigenteDesde, t.Resumen}).ToList()
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

#End Region
End Class
