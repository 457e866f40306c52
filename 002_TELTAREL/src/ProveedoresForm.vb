''' <summary>Alta/edicion de proveedores (catalogo cat_proveedores).</summary>
Partial Public Class ProveedoresForm
    Implements IFormAltaRapida

    ''' <summary>
    ''' Holds the id of a record created by Guardar and is exposed through IdGuardado. It is set
    ''' only when the save was an insert, so it stays 0 if the form only edits an existing record or
    ''' closes without saving.
    ''' </summary>
    Private campoIdGuardado As Integer

    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    ''' <summary>
    ''' Limpiar reads this on every reset to pre-check the matching role box. Any other value,
    ''' including Nothing, leaves both role boxes unchecked.
    ''' </summary>
    Private ReadOnly rolInicial As String  ' "MAQUILA", "TRANSPORTE" o Nothing.

    ''' <summary>
    ''' The order matters: rolInicial is stored before Limpiar can read it. Construir creates the
    ''' controls before CargarCombos fills them. The combos are filled before CargarProveedor,
    ''' because SetCombo can only pick a value from a populated list.
    ''' </summary>
    Public Sub New(Optional proveedorId As Integer? = Nothing, Optional rolInicial As String = Nothing)
        Me.rolInicial = rolInicial
        Text = "Proveedores"
        Width = 1320 : Height = 560
        Construir()
        CargarCombos()
        If proveedorId.HasValue Then CargarProveedor(proveedorId.Value) Else Limpiar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' The hidden txtId and txtEmpresaId carry the record's identity. An empty txtId means an
        ' unsaved record, and Guardar, Eliminar, DuplicarAOtraEmpresa and the sister-company
        ' button all test that.
        txtId.Visible = False : Controls.Add(txtId)
        txtEmpresaId.Visible = False : Controls.Add(txtEmpresaId)
        lblEmpresa.SetBounds(1160, 2, 145, 18) : Controls.Add(lblEmpresa)

        ' --- Datos principales ---
        Dim principal = CrearGrupo("Datos del proveedor/acreedor", 15, 8, 1130, 100)
        UiHelpers.AgregarCampo(principal, "Codigo", 10, 20, txtCodigo, 120, 24, 55, Nothing)
        ' The search dialog is rebuilt by the factory each time the button is used, and the chosen
        ' record is loaded through CargarProveedor.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtCodigo, "Buscar proveedor por codigo, nombre o RFC (F9)",
            Function() New BuscarProveedorForm("", Sesion.EmpresaActivaId, Not chkActivo.Checked, Nothing, False, False),
            AddressOf CargarProveedor, Nothing)
        UiHelpers.AgregarCampo(principal, "Nombre", 250, 20, txtNombre, 330, 24, 65, Nothing)
        UiHelpers.AgregarCampo(principal, "RFC", 690, 20, txtRfc, 150, 24, 35, Nothing)
        ' The RFC check runs when focus leaves the field, not on save, so it only warns and never
        ' blocks Guardar.
        AddHandler txtRfc.Leave, AddressOf ValidarRfcDuplicado
        UiHelpers.AgregarCampo(principal, "Correo", 10, 57, txtEmail, 330, 24, 55, Nothing)
        chkActivo.SetBounds(440, 57, 90, 24) : principal.Controls.Add(chkActivo)
        chkEsMaquilador.SetBounds(580, 57, 130, 24)
        chkEsTransportista.SetBounds(730, 57, 210, 24)
        principal.Controls.AddRange({chkEsMaquilador, chkEsTransportista})

        ' --- Domicilio ---
        Dim domicilio = CrearGrupo("Domicilio", 15, 116, 1130, 100)
        UiHelpers.AgregarCampo(domicilio, "Direccion", 10, 20, txtDireccion, 350, 24, 65, Nothing)
        UiHelpers.AgregarCampo(domicilio, "Colonia", 470, 20, txtColonia, 280, 24, 55, Nothing)
        UiHelpers.AgregarCampo(domicilio, "CP", 850, 20, txtCp, 90, 24, 30, Nothing)
        UiHelpers.AgregarCampo(domicilio, "Poblacion", 10, 57, txtPoblacion, 220, 24, 65, Nothing)
        UiHelpers.AgregarCampo(domicilio, "Estado", 330, 57, txtEstado, 140, 24, 45, Nothing)
        UiHelpers.AgregarCampo(domicilio, "Tel. 1", 550, 57, txtTelefono, 90, 24, 35, Nothing)
        UiHelpers.AgregarCampo(domicilio, "Tel. 2", 710, 57, txtTelefono2, 90, 24, 35, Nothing)
        UiHelpers.AgregarCampo(domicilio, "Tel. 3", 870, 57, txtTelefono3, 90, 24, 35, Nothing)

        ' --- Comercial ---
        Dim comercial = CrearGrupo("Comercial", 15, 224, 1130, 100)
        UiHelpers.AgregarCampo(comercial, "Agente", 10, 20, txtAgente, 200, 24, 50, Nothing)
        UiHelpers.AgregarCampo(comercial, "Grupo", 305, 20, cboGrupo, 150, 24, 50, Nothing)
        Dim btnAltaGrupo = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar grupo de proveedores nuevo")
        btnAltaGrupo.Location = New Drawing.Point(cboGrupo.Right + 4, cboGrupo.Top)
        btnAltaGrupo.Size = New Drawing.Size(26, cboGrupo.Height)
        modAltaRapidaCombo.AgregarJuntoA(btnAltaGrupo, cboGrupo)
        ' The quick-add button opens the simple catalog editor for the group table and then reruns
        ' CargarCombos, which reloads the group, zone and currency lists.
        modAltaRapidaCombo.VincularAltaRapida(btnAltaGrupo, cboGrupo, "posGruposProveedores",
            Function() CatalogoSimpleForm.Para("cat_grupos_proveedores", False), AddressOf CargarCombos)
        UiHelpers.AgregarCampo(comercial, "Zona", 580, 20, cboZona, 150, 24, 45, Nothing)
        Dim btnAltaZona = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar zona nueva")
        btnAltaZona.Location = New Drawing.Point(cboZona.Right + 4, cboZona.Top)
        btnAltaZona.Size = New Drawing.Size(26, cboZona.Height)
        modAltaRapidaCombo.AgregarJuntoA(btnAltaZona, cboZona)
        modAltaRapidaCombo.VincularAltaRapida(btnAltaZona, cboZona, "posZonas",
            Function() CatalogoSimpleForm.Para("cat_zonas", False), AddressOf CargarCombos)
        UiHelpers.AgregarCampo(comercial, "Moneda", 850, 20, cboMoneda, 140, 24, 55, Nothing)
        Dim btnAltaMoneda = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar moneda nueva")
        btnAltaMoneda.Location = New Drawing.Point(cboMoneda.Right + 4, cboMoneda.Top)
        btnAltaMoneda.Size = New Drawing.Size(26, cboMoneda.Height)
        modAltaRapidaCombo.AgregarJuntoA(btnAltaMoneda, cboMoneda)
        modAltaRapidaCombo.VincularAltaRapida(btnAltaMoneda, cboMoneda, "posMonedas",
            Function() CatalogoSimpleForm.Para("sis_monedas", False), AddressOf CargarCombos)
        UiHelpers.AgregarCampo(comercial, "Credito", 10, 57, txtLimite, 110, 24, 55, Nothing)
        UiHelpers.AgregarCampo(comercial, "Plazo", 220, 57, txtPlazo, 80, 24, 45, Nothing)
        UiHelpers.AgregarCampo(comercial, "Descuento 1", 400, 57, txtDesc1, 70, 24, 75, Nothing)
        UiHelpers.AgregarCampo(comercial, "Descuento 2", 590, 57, txtDesc2, 70, 24, 75, Nothing)
        UiHelpers.AgregarCampo(comercial, "Descuento 3", 780, 57, txtDesc3, 70, 24, 75, Nothing)
        chkBloquear.SetBounds(950, 48, 170, 22) : comercial.Controls.Add(chkBloquear)
        chkCapturarSinImpuestos.SetBounds(950, 71, 175, 22) : comercial.Controls.Add(chkCapturarSinImpuestos)

        ' --- Datos fiscales (CFDI) ---
        Dim fiscales = CrearGrupo("Datos fiscales (CFDI)", 15, 332, 1130, 100)
        UiHelpers.AgregarCampo(fiscales, "CURP", 10, 20, txtCurp, 150, 24, 50, Nothing)
        UiHelpers.AgregarCampo(fiscales, "Nacionalidad", 255, 20, cboNacionalidad, 150, 24, 85, Nothing)
        ' This combo is filled with fixed items rather than a bound table, so its Text is the
        ' stored value itself and ConstruirDto reads it directly.
        cboNacionalidad.Items.AddRange({"NACIONAL", "EXTRANJERO"})
        AddHandler cboNacionalidad.SelectedIndexChanged, AddressOf CambioNacionalidad
        UiHelpers.AgregarCampo(fiscales, "Reg. ID tributario", 535, 20, txtNumRegIdTrib, 200, 24, 115, Nothing)
        UiHelpers.AgregarCampo(fiscales, "Razon social", 10, 57, txtRazonSocial, 350, 24, 85, Nothing)
        UiHelpers.AgregarCampo(fiscales, "CP fiscal", 490, 57, txtCpFiscal, 90, 24, 55, Nothing)

        ' DropDownList keeps users from typing values that are not in the lists, so the values
        ' sent on save always come from a loaded catalog or the fixed nationality list.
        For Each cbo In {cboGrupo, cboZona, cboMoneda, cboNacionalidad}
            cbo.DropDownStyle = ComboBoxStyle.DropDownList
        Next

        Dim btnNuevo = New Button With {.Text = "Nuevo", .Left = 1160, .Top = 22, .Width = 135}
        Dim btnGuardar = New Button With {.Text = "Guardar", .Left = 1160, .Top = 62, .Width = 135}
        Dim btnEliminar = New Button With {.Text = "Eliminar", .Left = 1160, .Top = 102, .Width = 135}
        Dim btnDuplicar = New Button With {.Text = "Duplicar a otra empresa", .Left = 1160, .Top = 142, .Width = 135, .Height = 40}
        Dim btnEmpresaHermana = New Button With {.Text = "Empresa hermana...", .Left = 1160, .Top = 190, .Width = 135, .Height = 40}
        ' The sister-company dialog needs a saved numeric id, so an unsaved record is rejected
        ' with a warning before CInt runs.
        AddHandler btnEmpresaHermana.Click, Sub()
                                                 If String.IsNullOrWhiteSpace(txtId.Text) Then
                                                     MessageBox.Show("Guarda el proveedor primero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                     Return
                                                 End If
                                                 Using dlg As New EmpresaHermanaForm("proveedores", CInt(txtId.Text), txtNombre.Text)
                                                     dlg.ShowDialog(Me)
                                                 End Using
                                             End Sub
        Controls.AddRange({btnNuevo, btnGuardar, btnEliminar, btnDuplicar, btnEmpresaHermana})
        ' A lambda is used because Limpiar takes no sender or event arguments and cannot be bound
        ' to Click directly.
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnEliminar.Click, AddressOf Eliminar
        AddHandler btnDuplicar.Click, AddressOf DuplicarAOtraEmpresa
    End Sub

    Private Function CrearGrupo(titulo As String, left As Integer, top As Integer, ancho As Integer, alto As Integer) As GroupBox
        Dim grupo As New GroupBox With {.Text = titulo, .Left = left, .Top = top, .Width = ancho, .Height = alto}
        Controls.Add(grupo)
        Return grupo
    End Function

    Private Sub CambioNacionalidad(sender As Object, e As EventArgs)
        ' The tax registration field is editable only for foreign suppliers. Clearing it when
        ' disabled makes ConstruirDto send Nothing for it, because ValorTexto maps empty text to
        ' Nothing.
        txtNumRegIdTrib.Enabled = (cboNacionalidad.Text = "EXTRANJERO")
        If Not txtNumRegIdTrib.Enabled Then txtNumRegIdTrib.Clear()
    End Sub

    Private Sub CargarCombos()
        ' DataTable.Select with an empty filter returns every row, sorted here by descripcion. The
        ' id column becomes the value and descripcion the shown text.
        UiHelpers.PoblarCombo(cboGrupo, ClienteApi.ObtenerCatalogoGenerico("cat_grupos_proveedores", True).Select("", "descripcion"), "id", Function(r) r("descripcion").ToString())
        UiHelpers.PoblarCombo(cboZona, ClienteApi.ObtenerCatalogoGenerico("cat_zonas", True).Select("", "descripcion"), "id", Function(r) r("descripcion").ToString())
        ' Currencies are sorted with es_base DESC so the base currency comes first, then by
        ' codigo. Each one is shown as "code - name".
        UiHelpers.PoblarCombo(cboMoneda, ClienteApi.ObtenerCatalogoGenerico("sis_monedas", True).Select("", "es_base DESC, codigo"), "id",
            Function(r) $"{r("codigo")} - {r("nombre")}")
    End Sub

    Private Sub CargarProveedor(proveedorId As Integer)
        ' If the id returns no rows, the method exits and the form keeps whatever it showed
        ' before. Callers such as Guardar do not detect this case.
        Dim tabla = ClienteApi.ObtenerProveedorDetalle(proveedorId)
        If tabla.Rows.Count = 0 Then Exit Sub
        Dim row = tabla.Rows(0)
        txtId.Text = row("id").ToString() : txtEmpresaId.Text = row("empresa_id").ToString()
        txtCodigo.Text = row("codigo").ToString() : txtNombre.Text = row("nombre").ToString()
        txtRfc.Text = row("rfc").ToString() : txtEmail.Text = row("email").ToString()
        txtDireccion.Text = row("direccion1").ToString() : txtColonia.Text = row("direccion2").ToString()
        txtPoblacion.Text = row("poblacion").ToString() : txtEstado.Text = row("estado").ToString()
        txtCp.Text = row("codigo_postal").ToString()
        txtTelefono.Text = row("telefono").ToString() : txtTelefono2.Text = row("telefono2").ToString()
        txtTelefono3.Text = row("telefono3").ToString() : txtAgente.Text = row("agente").ToString()
        txtLimite.Text = row("limite_credito").ToString() : txtPlazo.Text = row("plazo_credito_dias").ToString()
        txtDesc1.Text = row("descuento1").ToString() : txtDesc2.Text = row("descuento2").ToString()
        txtDesc3.Text = row("descuento3").ToString()
        ' These three flags are converted directly with Convert.ToBoolean, while activo is
        ' compared against the text "Si". Any other activo value, including an empty one, leaves
        ' the box unchecked.
        chkBloquear.Checked = Convert.ToBoolean(row("bloquear_compra"))
        chkActivo.Checked = row("activo").ToString() = "Si"
        chkEsMaquilador.Checked = Convert.ToBoolean(row("es_maquilador"))
        chkEsTransportista.Checked = Convert.ToBoolean(row("es_transportista"))
        ' capturar_sin_impuestos may be missing from the result or null. Either case leaves the
        ' box unchecked instead of attempting a conversion.
        chkCapturarSinImpuestos.Checked = tabla.Columns.Contains("capturar_sin_impuestos") AndAlso
                                          Not IsDBNull(row("capturar_sin_impuestos")) AndAlso
                                          Convert.ToBoolean(row("capturar_sin_impuestos"))
        txtCurp.Text = row("curp").ToString() : cboNacionalidad.Text = row("nacionalidad").ToString()
        txtNumRegIdTrib.Text = row("numero_registro_id_trib").ToString()
        txtRazonSocial.Text = row("razon_social").ToString() : txtCpFiscal.Text = row("cp_fiscal").ToString()
        ' A null id leaves the combo with no selection.
        SetCombo(cboGrupo, row("grupo_proveedor_id"))
        SetCombo(cboZona, row("zona_id"))
        SetCombo(cboMoneda, row("moneda_id"))
        ' This runs after txtEmpresaId is filled so the label shows the loaded record's company
        ' rather than the session's.
        ActualizarEtiquetaEmpresa()
    End Sub

    Private Sub ActualizarEtiquetaEmpresa()
        ' Uses the record's company when one is loaded, otherwise the session's active company,
        ' the same rule ConstruirDto applies.
        Dim empresaId = If(String.IsNullOrWhiteSpace(txtEmpresaId.Text), Sesion.EmpresaActivaId, CInt(txtEmpresaId.Text))
        Dim filasEmp = ClienteApi.ObtenerCatalogoGenerico("tes_empresas", False).Select($"id={empresaId}")
        ' The label shows the company's codigo when a row matches. Otherwise it shows the raw id,
        ' so an id of 3 with no catalog row shows "Empresa: 3".
        lblEmpresa.Text = "Empresa: " & If(filasEmp.Length = 0, empresaId.ToString(), filasEmp(0)("codigo").ToString())
    End Sub

    ''' <summary>
    ''' Resets the form for a new record. Clearing txtId is what makes the next Guardar an insert.
    ''' The group, zone and currency combos are not touched here, so their selections carry over.
    ''' </summary>
    Private Sub Limpiar()
        For Each t In {txtId, txtCodigo, txtNombre, txtRfc, txtEmail, txtDireccion, txtColonia, txtPoblacion,
                txtEstado, txtCp, txtTelefono, txtTelefono2, txtTelefono3, txtAgente, txtLimite, txtPlazo,
                txtDesc1, txtDesc2, txtDesc3, txtCurp, txtNumRegIdTrib, txtRazonSocial, txtCpFiscal}
            t.Clear()
        Next
        ' Numeric fields restart at "0" rather than empty, though ConstruirDto also treats blank
        ' as 0.
        txtLimite.Text = "0" : txtPlazo.Text = "0" : txtDesc1.Text = "0"
        txtDesc2.Text = "0" : txtDesc3.Text = "0"
        chkBloquear.Checked = False : chkActivo.Checked = True
        chkEsMaquilador.Checked = (rolInicial = "MAQUILA")
        chkEsTransportista.Checked = (rolInicial = "TRANSPORTE")
        CasillasIniciales.Restablecer(Me, chkCapturarSinImpuestos)
        ' The field is disabled explicitly because setting Text to the item already selected does
        ' not raise SelectedIndexChanged, so CambioNacionalidad would not run.
        cboNacionalidad.Text = "NACIONAL" : txtNumRegIdTrib.Enabled = False
        ' A new record belongs to the session's active company. The label is then refreshed and a
        ' suggested code is prefilled.
        txtEmpresaId.Text = Sesion.EmpresaActivaId.ToString()
        ActualizarEtiquetaEmpresa()
        CodigoSugerido.Prellenar(txtCodigo, "proveedores")
    End Sub

    ' Al capturar un RFC: avisa si otro PROVEEDOR de la misma empresa ya lo tiene
    ' (se recomienda un RFC por proveedor/acreedor dentro de la empresa), y si lo tiene un
    ' CLIENTE de la misma empresa, solo lo informa (son catalogos independientes).
    Private Sub ValidarRfcDuplicado(sender As Object, e As EventArgs)
        Dim rfc = txtRfc.Text.Trim()
        ' A blank RFC skips the server check entirely.
        If rfc.Length = 0 Then Return
        ' The current record's id is sent, or 0 for an unsaved one, together with the session
        ' company.
        Dim id = If(String.IsNullOrWhiteSpace(txtId.Text), 0, CInt(txtId.Text))
        Dim r = ClienteApi.ValidarRfcDuplicadoProveedor(rfc, id, Sesion.EmpresaActivaId)
        ' A duplicate supplier takes precedence: when one is found, the return skips the
        ' informational client notice.
        If Not String.IsNullOrEmpty(r.ProveedorDuplicadoCodigo) Then
            MessageBox.Show("El RFC " & rfc & " ya ha sido registrado, para el proveedor/acreedor '" &
                            r.ProveedorDuplicadoNombre & "' con la clave " & r.ProveedorDuplicadoCodigo &
                            " (misma empresa). Se recomienda solo tener un RFC por proveedor/acreedor.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not String.IsNullOrEmpty(r.ClienteMismoRfcCodigo) Then
            MessageBox.Show("Aviso: el RFC " & rfc & " tambien esta registrado como CLIENTE en esta empresa ('" &
                            r.ClienteMismoRfcNombre & "', clave " & r.ClienteMismoRfcCodigo &
                            "). Son catalogos independientes, solo es informativo.", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Creates an independent copy of the displayed supplier in another company. The copy is only
    ''' made from a saved record.
    ''' </summary>
    Private Sub DuplicarAOtraEmpresa(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then
            MessageBox.Show("Guarda o selecciona un proveedor antes de duplicarlo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Using dlg As New SeleccionarEmpresaForm("Duplicar proveedor a otra empresa", txtCodigo.Text)
            ' Cancelling the company picker leaves everything unchanged.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The copy starts from the current form values. Id 0 forces an insert, and the target
            ' company and new code come from the dialog. Credit limit resets to 0 and the copy is
            ' active. Group, zone and currency ids are carried over unchanged.
            Dim dto = ConstruirDto()
            dto.Id = 0
            dto.EmpresaId = dlg.EmpresaSeleccionadaId
            dto.Codigo = dlg.CodigoNuevo
            dto.LimiteCredito = 0
            dto.Activo = True
            Dim res = ClienteApi.GuardarProveedor(dto)
            ' When the code already exists in the target company, nothing is logged and the form
            ' keeps showing the original supplier.
            If res.Duplicado Then
                MessageBox.Show(If(res.Mensaje, "Ya existe un proveedor con el codigo '" & dlg.CodigoNuevo & "' en esa empresa. Elige otro codigo."),
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ClienteApi.RegistrarBitacora("CREAR", "proveedores", res.Id.ToString(), dlg.CodigoNuevo & " - " & txtNombre.Text & " (duplicado)")
            ' After this reload the form shows the new copy, so later saves and deletes apply to
            ' it, not to the original.
            CargarProveedor(res.Id)
        End Using
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtNombre.Text) Then
            MessageBox.Show("Captura el nombre.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim numDec As Decimal, numEnt As Integer
        ' Blank amounts pass validation and are sent as 0 by ConstruirDto. Non-blank text must
        ' parse, which keeps the Parse calls there from failing, since both use the same culture.
        For Each t In {txtLimite, txtDesc1, txtDesc2, txtDesc3}
            If Not String.IsNullOrWhiteSpace(t.Text) AndAlso Not Decimal.TryParse(t.Text, numDec) Then
                MessageBox.Show("Captura un valor numerico en credito y descuentos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        Next
        If Not String.IsNullOrWhiteSpace(txtPlazo.Text) AndAlso Not Integer.TryParse(txtPlazo.Text, numEnt) Then
            MessageBox.Show("Captura un plazo numerico.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Computed before saving because txtId is overwritten with the saved id a few lines below,
        ' and both the bitacora action and IdGuardado depend on it.
        Dim esNuevo = String.IsNullOrWhiteSpace(txtId.Text)
        Dim res = ClienteApi.GuardarProveedor(ConstruirDto())
        ' On a duplicate code the method stops before touching txtId, so the form still reflects
        ' the unsaved state.
        If res.Duplicado Then
            MessageBox.Show(If(res.Mensaje, "Ya existe un proveedor con el codigo '" & txtCodigo.Text.Trim() & "' en esta empresa. Elige otro codigo."),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If esNuevo Then campoIdGuardado = res.Id
        txtId.Text = res.Id.ToString()
        ' The typed code is kept unless the server returns one, as it may for a code left blank.
        If Not String.IsNullOrEmpty(res.Codigo) Then txtCodigo.Text = res.Codigo
        ClienteApi.RegistrarBitacora(If(esNuevo, "CREAR", "ACTUALIZAR"), "proveedores", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        ' Reloading shows the values exactly as stored and refreshes the company label.
        CargarProveedor(res.Id)
    End Sub

    Private Sub Eliminar(sender As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtId.Text) Then Return
        If MessageBox.Show("¿Eliminar el proveedor seleccionado?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' EliminarOBaja returns True when the row was deleted and False when it was only
        ' deactivated. That result chooses the bitacora action and whether the notice below is
        ' shown.
        Dim eliminado = ClienteApi.EliminarOBaja("cat_proveedores", CInt(txtId.Text), "")
        ClienteApi.RegistrarBitacora(If(eliminado, "ELIMINAR", "DESACTIVAR"), "proveedores", txtId.Text, txtCodigo.Text & " - " & txtNombre.Text)
        If Not eliminado Then
            MessageBox.Show("El proveedor tiene compras o saldos relacionados, se desactivo en vez de eliminarse.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' The form is cleared in both outcomes, so a deactivated supplier is no longer displayed.
        Limpiar()
    End Sub

    ''' <summary>
    ''' Maps the form to the save DTO. Blank text fields become Nothing, blank numeric fields become
    ''' 0, and a blank nationality becomes "NACIONAL". The DTO is shared by Guardar and
    ''' DuplicarAOtraEmpresa.
    ''' </summary>
    Private Function ConstruirDto() As ProveedorGuardarDTO
        ' EmpresaId is the value held in txtEmpresaId for the loaded record, or the session's active
        ' company when it is empty.
        Return New ProveedorGuardarDTO With {
            .Id = If(String.IsNullOrWhiteSpace(txtId.Text), 0, CInt(txtId.Text)),
            .EmpresaId = If(String.IsNullOrWhiteSpace(txtEmpresaId.Text), Sesion.EmpresaActivaId, CInt(txtEmpresaId.Text)),
            .Codigo = txtCodigo.Text.Trim(),
            .Nombre = txtNombre.Text.Trim(),
            .Rfc = ValorTexto(txtRfc.Text),
            .Email = ValorTexto(txtEmail.Text),
            .Direccion = ValorTexto(txtDireccion.Text),
            .Colonia = ValorTexto(txtColonia.Text),
            .Poblacion = ValorTexto(txtPoblacion.Text),
            .Estado = ValorTexto(txtEstado.Text),
            .CodigoPostal = ValorTexto(txtCp.Text),
            .Telefono = ValorTexto(txtTelefono.Text),
            .Telefono2 = ValorTexto(txtTelefono2.Text),
            .Telefono3 = ValorTexto(txtTelefono3.Text),
            .Agente = ValorTexto(txtAgente.Text),
            .GrupoId = ValorComboEntero(cboGrupo),
            .ZonaId = ValorComboEntero(cboZona),
            .MonedaId = ValorComboEntero(cboMoneda),
            .LimiteCredito = Decimal.Parse(If(String.IsNullOrWhiteSpace(txtLimite.Text), "0", txtLimite.Text)),
            .PlazoCreditoDias = Integer.Parse(If(String.IsNullOrWhiteSpace(txtPlazo.Text), "0", txtPlazo.Text)),
            .Descuento1 = Decimal.Parse(If(String.IsNullOrWhiteSpace(txtDesc1.Text), "0", txtDesc1.Text)),
            .Descuento2 = Decimal.Parse(If(String.IsNullOrWhiteSpace(txtDesc2.Text), "0", txtDesc2.Text)),
            .Descuento3 = Decimal.Parse(If(String.IsNullOrWhiteSpace(txtDesc3.Text), "0", txtDesc3.Text)),
            .BloquearCompra = chkBloquear.Checked,
            .Activo = chkActivo.Checked,
            .Curp = ValorTexto(txtCurp.Text),
            .Nacionalidad = If(String.IsNullOrWhiteSpace(cboNacionalidad.Text), "NACIONAL", cboNacionalidad.Text),
            .NumeroRegistroIdTrib = ValorTexto(txtNumRegIdTrib.Text),
            .RazonSocial = ValorTexto(txtRazonSocial.Text),
            .CpFiscal = ValorTexto(txtCpFiscal.Text),
            .EsMaquilador = chkEsMaquilador.Checked,
            .EsTransportista = chkEsTransportista.Checked,
            .CapturarSinImpuestos = chkCapturarSinImpuestos.Checked
        }
    End Function

    ''' <summary>
    ''' Whitespace-only input maps to Nothing, and other text is trimmed: "  " gives Nothing and "
    ''' ABC " gives "ABC".
    ''' </summary>
    Private Shared Function ValorTexto(texto As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return Nothing
        Return texto.Trim()
    End Function

    Private Shared Function ValorCombo(cbo As ComboBox) As Object
        ' A DataRowView as SelectedValue means the combo has no resolved id value, so it is
        ' treated the same as no selection.
        If cbo.SelectedValue Is Nothing OrElse TypeOf cbo.SelectedValue Is DataRowView Then Return DBNull.Value
        Return cbo.SelectedValue
    End Function

    ''' <summary>
    ''' Turns the combo's value into a nullable id. No selection gives Nothing, and a selected value
    ''' of 7 held as Int64 gives 7 through Convert.ToInt32.
    ''' </summary>
    Private Shared Function ValorComboEntero(cbo As ComboBox) As Integer?
        Dim v = ValorCombo(cbo)
        If v Is DBNull.Value Then Return Nothing
        Return Convert.ToInt32(v)
    End Function

    Private Shared Sub SetCombo(cbo As ComboBox, valor As Object)
        ' A null or DBNull value clears the current selection. A bound combo takes -1 only on the
        ' second set; the first one just moves it to the first row.
        If valor Is Nothing OrElse IsDBNull(valor) Then cbo.SelectedIndex = -1 : cbo.SelectedIndex = -1 : Return
        ' Assigning SelectedValue selects the item whose id column equals valor. A value not
        ' present in the list does not select a matching item.
        cbo.SelectedValue = valor
    End Sub

End Class
