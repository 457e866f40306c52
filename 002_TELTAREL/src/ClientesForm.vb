''' <summary>
''' Ficha de un cliente (alta con Nothing, cambio con su id): datos generales, fiscales y de
''' credito. Lee la Constancia de Situacion Fiscal (PDF) y valida al cliente en el SAT con
''' ValidarSatCaptchaForm. GET /api/clientes/{id}/detalle, POST /api/clientes/guardar.
''' </summary>
Public Class ClientesForm
    Inherits Form
    Implements IFormModoAlta

    ''' <summary>
    ''' Nothing means the form is creating a new client. Guardar sets it to the id the server
    ''' returns, so a second save edits that record, and the choice between CREAR and EDITAR in the
    ''' log follows this value.
    ''' </summary>
    Private clienteId As Integer?
    Private ReadOnly txtCodigo As New TextBox With {.Name = "codigo", .CharacterCasing = CharacterCasing.Upper}
    Private ReadOnly txtNombre As New TextBox With {.Name = "nombre"}
    Private ReadOnly txtRfc As New TextBox With {.Name = "rfc", .CharacterCasing = CharacterCasing.Upper, .MaxLength = 13}
    Private ReadOnly txtCurp As New TextBox With {.Name = "curp", .CharacterCasing = CharacterCasing.Upper, .MaxLength = 18}
    Private ReadOnly txtEmail As New TextBox With {.Name = "email"}
    Private ReadOnly txtTelefono As New TextBox With {.Name = "telefono"}
    Private ReadOnly txtTelefono2 As New TextBox With {.Name = "telefono2"}
    Private ReadOnly txtDireccion As New TextBox With {.Name = "direccion"}
    Private ReadOnly txtColonia As New TextBox With {.Name = "colonia"}
    Private ReadOnly txtPoblacion As New TextBox With {.Name = "poblacion"}
    Private ReadOnly txtEstado As New TextBox With {.Name = "estado"}
    Private ReadOnly txtCp As New TextBox With {.Name = "cp", .MaxLength = 5}
    Private ReadOnly txtRazon As New TextBox With {.Name = "razon"}
    Private ReadOnly cboRegimen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtCpFiscal As New TextBox With {.Name = "cpfiscal", .MaxLength = 5}
    Private ReadOnly cboUsoCfdi As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboFormaPago As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboLista As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' CargarCliente clamps the loaded amount to this Maximum with Math.Min, because assigning a
    ''' NumericUpDown Value above its Maximum throws.
    ''' </summary>
    Private ReadOnly numLimite As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 100000000D, .ThousandsSeparator = True}
    Private ReadOnly numDias As New NumericUpDown With {.Maximum = 3650}
    Private ReadOnly numLimiteEfectivo As New NumericUpDown With {.DecimalPlaces = 2, .Maximum = 100000000D, .ThousandsSeparator = True}
    Private ReadOnly chkFacturarTickets As New CheckBox With {.Text = "Facturar sus tickets", .AutoSize = True}
    Private ReadOnly chkBloquear As New CheckBox With {.Text = "Bloquear la venta", .AutoSize = True}
    Private ReadOnly chkActivo As New CheckBox With {.Text = "Activo", .AutoSize = True, .Checked = True}
    Private ReadOnly lblSat As New Label With {.AutoSize = False, .ForeColor = Color.Gray, .Text = "Sin validar en el SAT"}
    Private ReadOnly btnValidar As New Button With {.Text = "Validar en el SAT...", .Width = 170, .Height = 34}
    ''' <summary>
    ''' Holds zero until a save succeeds. After that it holds the server id, which callers read
    ''' through IdGuardado.
    ''' </summary>
    Private campoIdGuardado As Integer
    ''' <summary>
    ''' Holds the last warning, error or status text. Only QaEstado reports it, so automated checks
    ''' can see what the user would have been told.
    ''' </summary>
    Private ultimoAviso As String = ""

    ''' <summary>
    ''' Returns 0 while nothing has been saved from this form.
    ''' </summary>
    Public ReadOnly Property IdGuardado As Integer Implements IFormAltaRapida.IdGuardado
        Get
            Return campoIdGuardado
        End Get
    End Property

    ''' <summary>La ficha ya abre en alta cuando no trae cliente.</summary>
    Public Sub ActivarModoAlta() Implements IFormModoAlta.ActivarModoAlta
    End Sub

    ''' <summary>
    ''' Places every field by hand in two columns. Each row moves y down 32 pixels, then the form
    ''' height is sized from the final y.
    ''' </summary>
    Public Sub New(clienteId As Integer?)
        Me.clienteId = clienteId
        Text = If(clienteId.HasValue, "Cliente", "Nuevo cliente")
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(900, 560)
        AutoScroll = True
        Const L = 120
        ' izq and der are the x positions of the left and right columns. y is the running top of
        ' the current row.
        Dim izq = 12, der = 462, y = 12
        Dim campo = Sub(texto As String, x As Integer, yy As Integer, c As Control, ancho As Integer) UiHelpers.AgregarCampo(Me, texto, x, yy, c, ancho, 24, L, Nothing)
        Controls.Add(New Label With {.Text = "Generales", .Left = izq, .Top = y, .Width = 420, .Font = New Font("Segoe UI", 10, FontStyle.Bold)})
        Controls.Add(New Label With {.Text = "Fiscales", .Left = der, .Top = y, .Width = 420, .Font = New Font("Segoe UI", 10, FontStyle.Bold)})
        ' Rows start at y = 38 after the two headings. Clave is at 38, Nombre at 70, and so on
        ' down to Telefono at 198.
        y += 26
        campo("Clave", izq, y, txtCodigo, 150) : campo("Razon social", der, y, txtRazon, 300) : y += 32
        campo("Nombre", izq, y, txtNombre, 300) : campo("Regimen", der, y, cboRegimen, 300) : y += 32
        campo("RFC", izq, y, txtRfc, 150) : campo("CP fiscal", der, y, txtCpFiscal, 80) : y += 32
        campo("CURP", izq, y, txtCurp, 200) : campo("Uso CFDI", der, y, cboUsoCfdi, 300) : y += 32
        campo("Correo", izq, y, txtEmail, 300) : campo("Forma de pago", der, y, cboFormaPago, 300) : y += 32
        campo("Telefono", izq, y, txtTelefono, 150) : y += 32
        ' Telefono 2 has no right-hand partner on its own row. At this point y is 230.
        campo("Telefono 2", izq, y, txtTelefono2, 150)
        ' The heading is placed at y - 32 = 198. That is the empty right-hand slot beside
        ' Telefono, so it sits directly above Lista de precios at 230.
        Controls.Add(New Label With {.Text = "Credito y precios", .Left = der, .Top = y - 32, .Width = 420, .Font = New Font("Segoe UI", 10, FontStyle.Bold)})
        campo("Lista de precios", der, y, cboLista, 300) : y += 32
        campo("Direccion", izq, y, txtDireccion, 300) : campo("Limite de credito", der, y, numLimite, 150) : y += 32
        campo("Colonia", izq, y, txtColonia, 300) : campo("Dias de credito", der, y, numDias, 80) : y += 32
        campo("Poblacion", izq, y, txtPoblacion, 300) : campo("Tope en efectivo", der, y, numLimiteEfectivo, 150) : y += 32
        campo("Estado", izq, y, txtEstado, 200)
        ' The three checkboxes share the right column of the Estado row (y = 358), at offsets 0,
        ' 160 and 310 from der.
        chkFacturarTickets.Location = New Point(der, y) : chkBloquear.Location = New Point(der + 160, y) : chkActivo.Location = New Point(der + 310, y)
        y += 32
        campo("Codigo postal", izq, y, txtCp, 80)
        y += 44
        ' The SAT status label spans both columns at y = 434 and is 40 pixels tall, so long
        ' results and suspension notes can wrap.
        lblSat.SetBounds(izq, y, 860, 40)
        y += 46
        Dim btnGuardar As New Button With {.Text = "Guardar", .Left = izq, .Top = y, .Width = 120, .Height = 34}
        Dim btnPdf As New Button With {.Text = "Leer constancia (PDF)...", .Left = izq + 128, .Top = y, .Width = 180, .Height = 34}
        btnValidar.Location = New Point(izq + 316, y)
        ' DialogResult Cancel together with CancelButton below lets Esc close the form without
        ' saving.
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Left = 768, .Top = y, .Width = 120, .Height = 34, .DialogResult = DialogResult.Cancel}
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnPdf.Click, AddressOf ElegirPdf
        AddHandler btnValidar.Click, Sub() Validar()
        ' Either permission is enough to show the SAT button. The permissions are fixed when the
        ' form opens.
        btnValidar.Visible = Sesion.TienePermiso("posClienteValidarSat") OrElse Sesion.TienePermiso("posClientes")
        ' Without this permission the list stays visible but disabled. Its loaded value is still
        ' sent when saving.
        cboLista.Enabled = Sesion.TienePermiso("posClienteListaPrecio")
        Controls.AddRange({chkFacturarTickets, chkBloquear, chkActivo, lblSat, btnGuardar, btnPdf, btnValidar, btnCerrar})
        CancelButton = btnCerrar
        ' With the rows above, the buttons sit at y = 480, so the client height becomes 530.
        ClientSize = New Size(900, y + 50)

        ' The combos must be filled before CargarCliente runs, because that method picks entries
        ' by SelectedValue, which can only match items that are already bound.
        LlenarCombo(cboRegimen, Function() ClienteApi.ObtenerCatalogoSatCombo("cat_sat_regimen_fiscal"), "descripcion", "id")
        LlenarCombo(cboUsoCfdi, Function() ClienteApi.ObtenerCatalogoSatCombo("cat_sat_uso_cfdi"), "descripcion", "id")
        LlenarCombo(cboFormaPago, Function() ClienteApi.ObtenerCatalogoSatCombo("cat_sat_forma_pago"), "descripcion", "id")
        LlenarCombo(cboLista, Function() ClienteApi.ObtenerListasPrecio(), "nombre", "id")
        TemaVisual.AplicarTema(Me)
        If clienteId.HasValue Then
            CargarCliente()
        Else
            ' A suggested code is filled in only for a new client. An existing client keeps the
            ' code it loads.
            CodigoSugerido.Prellenar(txtCodigo, "clientes")
        End If
    End Sub

    ''' <summary>
    ''' DisplayMember and ValueMember are set before DataSource so the binding uses the named
    ''' columns. SelectedIndex -1 undoes the automatic selection of the first row, so the combo
    ''' starts blank. If the read throws, the combo stays empty.
    ''' </summary>
    Private Sub LlenarCombo(cbo As ComboBox, leer As Func(Of DataTable), texto As String, valor As String)
        Try
            cbo.DisplayMember = texto
            cbo.ValueMember = valor
            cbo.DataSource = leer()
            cbo.SelectedIndex = -1
        Catch
            ' Sin el catalogo el combo queda vacio y la ficha abre igual.
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" both for a missing column and for DBNull, so CargarCliente works with responses
    ''' that lack some columns.
    ''' </summary>
    Private Shared Function Texto(r As DataRow, columna As String) As String
        Return If(r.Table.Columns.Contains(columna) AndAlso Not IsDBNull(r(columna)), Convert.ToString(r(columna)), "")
    End Function

    ''' <summary>
    ''' Returns 0 for a missing or null column. Convert.ToDecimal still throws if the value is text
    ''' that is not a number.
    ''' </summary>
    Private Shared Function Numero(r As DataRow, columna As String) As Decimal
        Return If(r.Table.Columns.Contains(columna) AndAlso Not IsDBNull(r(columna)), Convert.ToDecimal(r(columna)), 0D)
    End Function

    ''' <summary>
    ''' Runs when the form opens, after each successful save, and after a SAT query. Every run
    ''' overwrites all fields with the server's copy.
    ''' </summary>
    Private Sub CargarCliente()
        Dim dt = ClienteApi.ObtenerClienteDetalle(clienteId.Value)
        ' When the record no longer exists, the form keeps whatever it already shows.
        If dt.Rows.Count = 0 Then
            MessageBox.Show("El cliente ya no existe.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim r = dt.Rows(0)
        txtCodigo.Text = Texto(r, "codigo") : txtNombre.Text = Texto(r, "nombre") : txtRfc.Text = Texto(r, "rfc") : txtCurp.Text = Texto(r, "curp")
        txtEmail.Text = Texto(r, "email") : txtTelefono.Text = Texto(r, "telefono") : txtTelefono2.Text = Texto(r, "telefono2")
        txtDireccion.Text = Texto(r, "direccion") : txtColonia.Text = Texto(r, "colonia") : txtPoblacion.Text = Texto(r, "poblacion")
        txtEstado.Text = Texto(r, "estado") : txtCp.Text = Texto(r, "codigo_postal")
        txtRazon.Text = Texto(r, "razon_social") : txtCpFiscal.Text = Texto(r, "cp_fiscal")
        cboRegimen.SelectedValue = Texto(r, "regimen_fiscal") : cboUsoCfdi.SelectedValue = Texto(r, "uso_cfdi_default") : cboFormaPago.SelectedValue = Texto(r, "forma_pago_default")
        ' The column is tested as text first so that a null list clears nothing. A stored id
        ' arrives as a decimal and is converted with CInt.
        If Texto(r, "lista_precio_id") <> "" Then cboLista.SelectedValue = CInt(Numero(r, "lista_precio_id"))
        numLimite.Value = Math.Min(numLimite.Maximum, Numero(r, "limite_credito"))
        numDias.Value = Math.Min(numDias.Maximum, Numero(r, "plazo_credito_dias"))
        numLimiteEfectivo.Value = Math.Min(numLimiteEfectivo.Maximum, Numero(r, "limite_pago_efectivo"))
        ' The server sends flags as text, and only the exact value "Si" checks the box.
        chkFacturarTickets.Checked = Texto(r, "facturar_tickets") = "Si"
        chkBloquear.Checked = Texto(r, "bloquear") = "Si"
        chkActivo.Checked = Texto(r, "activo") = "Si"
        Dim validado = Texto(r, "sat_validado") = "Si"
        ' There are three states. A validated client shows "Validado en el SAT" plus the date when
        ' one is stored, in green. An unvalidated client with a stored result shows "SAT: " plus
        ' that result, in red. With neither, the label reads "Sin validar en el SAT" in gray.
        lblSat.Text = If(validado, "Validado en el SAT" & If(Texto(r, "sat_validado_en") = "", "", " el " & FormatoPos.Fecha(r("sat_validado_en"), True)),
                         If(Texto(r, "sat_validacion_resultado") = "", "Sin validar en el SAT", "SAT: " & Texto(r, "sat_validacion_resultado")))
        lblSat.ForeColor = If(validado, Color.FromArgb(0, 128, 64), If(Texto(r, "sat_validacion_resultado") = "", Color.Gray, Color.FromArgb(192, 57, 43)))
        ' The suspension reason is added to whichever SAT text was chosen above, without changing
        ' the color.
        If Texto(r, "moroso_motivo") <> "" Then lblSat.Text &= "   -   Suspendido: " & Texto(r, "moroso_motivo")
        Text = "Cliente " & txtCodigo.Text & " - " & txtNombre.Text
    End Sub

    ''' <summary>
    ''' Gives "" when nothing is selected, so optional catalog fields go to the server as empty
    ''' strings.
    ''' </summary>
    Private Function Valor(cbo As ComboBox) As String
        Return If(cbo.SelectedValue Is Nothing, "", Convert.ToString(cbo.SelectedValue))
    End Function

    ''' <summary>Valida y guarda; True si quedo guardado.</summary>
    Private Function Guardar() As Boolean
        ' The checks run in order and only the first failure is reported, with focus moved to the
        ' field at fault. For example, a missing name hides an invalid RFC until the name is
        ' typed.
        Dim aviso As String = Nothing
        ' The trimmed, upper-cased RFC is used both for the checks and for the value sent to the
        ' server.
        Dim rfc = txtRfc.Text.Trim().ToUpperInvariant()
        If txtNombre.Text.Trim() = "" Then
            aviso = "Escribe el nombre del cliente." : txtNombre.Focus()
        ElseIf rfc <> "" AndAlso (rfc.Length < 12 OrElse rfc.Length > 13) Then
            aviso = "El RFC lleva 12 o 13 caracteres." : txtRfc.Focus()
        ElseIf txtCpFiscal.Text.Trim() <> "" AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(txtCpFiscal.Text.Trim(), "^\d{5}$") Then
            aviso = "El codigo postal fiscal lleva 5 digitos." : txtCpFiscal.Focus()
        ElseIf chkFacturarTickets.Checked AndAlso rfc = "" Then
            aviso = "Para facturar sus tickets, captura el RFC." : txtRfc.Focus()
        End If
        ' A failed check never reaches the server.
        If aviso IsNot Nothing Then
            ultimoAviso = aviso
            MessageBox.Show(aviso, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Try
            ' Id 0 asks for a new record. ListaPrecioId is Nothing when no list is selected, and
            ' the country of residence is always sent as "MEX".
            Dim res = ClienteApi.GuardarCliente(New ClienteGuardarDTO With {
                .Id = If(clienteId, 0), .EmpresaId = Sesion.EmpresaActivaId, .Codigo = txtCodigo.Text.Trim(), .Nombre = txtNombre.Text.Trim(), .Rfc = rfc,
                .Curp = txtCurp.Text.Trim(), .Email = txtEmail.Text.Trim(), .Direccion = txtDireccion.Text.Trim(), .Colonia = txtColonia.Text.Trim(),
                .Poblacion = txtPoblacion.Text.Trim(), .Estado = txtEstado.Text.Trim(), .CodigoPostal = txtCp.Text.Trim(), .Telefono = txtTelefono.Text.Trim(),
                .Telefono2 = txtTelefono2.Text.Trim(), .ListaPrecioId = If(cboLista.SelectedValue Is Nothing, CType(Nothing, Integer?), CInt(cboLista.SelectedValue)),
                .LimiteCredito = numLimite.Value, .PlazoCreditoDias = CInt(numDias.Value), .LimitePagoEfectivo = numLimiteEfectivo.Value,
                .FacturarTickets = chkFacturarTickets.Checked, .BloquearVenta = chkBloquear.Checked, .Activo = chkActivo.Checked,
                .RazonSocial = txtRazon.Text.Trim(), .RegimenFiscal = Valor(cboRegimen), .CpFiscal = txtCpFiscal.Text.Trim(),
                .UsoCfdiDefault = Valor(cboUsoCfdi), .FormaPagoDefault = Valor(cboFormaPago), .PaisResidencia = "MEX"})
            ' For a duplicate code the server's message is shown when it sends one, otherwise a
            ' fixed text. clienteId is left unchanged, so the next attempt is still a create or an
            ' edit as before.
            If res.Duplicado Then
                ultimoAviso = If(res.Mensaje, "Esa clave ya existe.")
                MessageBox.Show(ultimoAviso, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                txtCodigo.Focus()
                Return False
            End If
            ' The log action is chosen before clienteId is replaced on the next line. Doing it
            ' after would record a first save as EDITAR.
            ClienteApi.RegistrarBitacora(If(clienteId.HasValue, "EDITAR", "CREAR"), "clientes", res.Id.ToString(), res.Codigo & " - " & txtNombre.Text.Trim())
            clienteId = res.Id
            campoIdGuardado = res.Id
            ' The code the server returns replaces the one typed, which matters when the server
            ' assigns or changes it.
            txtCodigo.Text = res.Codigo
            ultimoAviso = "Guardado"
            ' Reloading shows the stored values and the current SAT state in place of the captured
            ' ones.
            CargarCliente()
            Return True
        Catch ex As Exception
            ultimoAviso = ex.Message
            MessageBox.Show("No se pudo guardar el cliente: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Sub ElegirPdf(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog With {.Filter = "PDF (*.pdf)|*.pdf", .Title = "Selecciona la Constancia de Situacion Fiscal (PDF)"}
            ' Cancelling the dialog leaves the form untouched.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            LeerConstancia(dlg.FileName)
        End Using
    End Sub

    ''' <summary>Pasa a la ficha lo que trae la constancia; lo que no trae se queda como esta.</summary>
    Private Sub LeerConstancia(archivo As String)
        ' If reading the PDF fails, an error is shown and no field changes.
        Dim datos As ConstanciaFiscalPos.ConstanciaFiscalDTO
        Try
            datos = ConstanciaFiscalPos.LeerConstanciaSituacionFiscal(archivo)
        Catch ex As Exception
            ultimoAviso = ex.Message
            MessageBox.Show("No fue posible leer el PDF: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Each field is overwritten only when the constancia has a value for it. Data captured
        ' earlier survives gaps in the PDF.
        If datos.Rfc <> "" Then txtRfc.Text = datos.Rfc
        If datos.Curp <> "" Then txtCurp.Text = datos.Curp
        If datos.NombreCompleto <> "" Then
            ' The full name always goes to Razon social. Nombre receives it only when it is still
            ' blank.
            txtRazon.Text = datos.NombreCompleto
            If txtNombre.Text.Trim() = "" Then txtNombre.Text = datos.NombreCompleto
        End If
        ' In this single-line If, both statements depend on a postal code being present. The
        ' general postal code is filled only when it is still empty.
        If datos.CodigoPostal <> "" Then txtCpFiscal.Text = datos.CodigoPostal : If txtCp.Text.Trim() = "" Then txtCp.Text = datos.CodigoPostal
        If datos.Direccion <> "" Then txtDireccion.Text = datos.Direccion
        If datos.Colonia <> "" Then txtColonia.Text = datos.Colonia
        If datos.Municipio <> "" Then txtPoblacion.Text = datos.Municipio
        If datos.EntidadFederativa <> "" Then txtEstado.Text = datos.EntidadFederativa
        If datos.Correo <> "" Then txtEmail.Text = datos.Correo
        ' The active regimes are tried in the order the constancia lists them. The first one that
        ' resolves to a key is selected, and if none resolves, the combo keeps its value.
        For Each regimen In datos.RegimenesActivos
            Dim clave = ClienteApi.ResolverClaveRegimen(regimen)
            If clave IsNot Nothing Then
                cboRegimen.SelectedValue = clave
                Exit For
            End If
        Next
        ultimoAviso = "Constancia leida: " & datos.Rfc
        ' Any warnings from the reader are listed for the user to review. The form is not saved
        ' here.
        If datos.Advertencias.Count > 0 Then
            MessageBox.Show("Revisa antes de guardar:" & Environment.NewLine & "- " & String.Join(Environment.NewLine & "- ", datos.Advertencias),
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>Guarda lo capturado y consulta al SAT con los datos guardados.</summary>
    Private Sub Validar()
        ' Without an RFC the method stops before saving anything.
        If txtRfc.Text.Trim() = "" Then
            ultimoAviso = "Falta el RFC."
            MessageBox.Show("Captura el RFC antes de validar en el SAT.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Guardar returns True only after it has set clienteId, so clienteId.Value below always
        ' has a value.
        If Not Guardar() Then Return
        Using captcha As New ValidarSatCaptchaForm(clienteId.Value)
            captcha.ShowDialog(Me)
            ' The form reloads only if the dialog reports that a query took place, which picks up
            ' the new SAT state.
            If captcha.Consultado Then CargarCliente()
        End Using
    End Sub

    ''' <summary>
    ''' Blank arguments leave their fields as they are. It then follows the same Validar path as the
    ''' button, including its message boxes and the captcha dialog.
    ''' </summary>
    Public Sub QaCapturarYValidar(rfc As String, razon As String, direccion As String, colonia As String, cp As String)
        If razon <> "" Then
            txtRazon.Text = razon
            If txtNombre.Text.Trim() = "" Then txtNombre.Text = razon
        End If
        If rfc <> "" Then txtRfc.Text = rfc
        If direccion <> "" Then txtDireccion.Text = direccion
        If colonia <> "" Then txtColonia.Text = colonia
        ' In this single-line If, both postal codes are set only when cp is not empty.
        If cp <> "" Then txtCp.Text = cp : txtCpFiscal.Text = cp
        Validar()
    End Sub

    ''' <summary>
    ''' Takes the same path as the PDF button but skips the file dialog.
    ''' </summary>
    Public Sub QaLeerConstancia(pdf As String)
        LeerConstancia(pdf)
    End Sub

    Public Function QaEstado() As String
        ' Reports "nuevo" as the id until a save succeeds, along with the fields and the last
        ' message that checks inspect.
        Return $"id={If(clienteId.HasValue, clienteId.Value.ToString(), "nuevo")} rfc={txtRfc.Text} razon={txtRazon.Text} cp={txtCpFiscal.Text} regimen={Valor(cboRegimen)} sat={lblSat.Text} aviso={ultimoAviso}"
    End Function

End Class
