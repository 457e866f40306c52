''' <summary>
''' Shows a modal dialog for one customer's tax data: RFC, business name, fiscal postal code,
''' regime, CURP and email. Depending on session permissions, it can also validate that data with
''' the SAT and assign a price list. The constructor lays out the controls from top to bottom and
''' sizes the window to fit whichever permission-gated sections appear. It then loads the regime
''' catalog and calls CargarCliente to fill the fields. The save button starts disabled. User edits
''' or a constancia PDF read through ConstanciaFiscalPos enable it, while the cargando flag keeps
''' programmatic loads from doing so. Saving writes the data and a log entry, then either opens SAT
''' validation or closes with OK. Price-list buttons call the API at once and set ListaCambiada.
''' </summary>
Public Class CedulaFiscalClienteForm
    Inherits Form

    Private ReadOnly clienteId As Integer
    Private ReadOnly txtRfc As New TextBox()
    Private ReadOnly txtRazon As New TextBox()
    Private ReadOnly txtCp As New TextBox()
    Private ReadOnly txtCurp As New TextBox()
    Private ReadOnly txtCorreo As New TextBox()
    Private ReadOnly cboRegimen As New ComboBox()
    Private ReadOnly btnPdf As New Button() With {.Text = "Elegir constancia (PDF)..."}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar cedula", .Enabled = False}
    Private ReadOnly btnValidar As New Button() With {.Text = "Validar en el SAT (con lo guardado)"}
    Private ReadOnly lblSat As New Label() With {.AutoSize = False}
    Private ReadOnly pnlListas As New FlowLayoutPanel() With {.WrapContents = True}
    ''' <summary>
    ''' Evaluated once when the form is built. Either permission shows the validate button and the
    ''' SAT label, and makes Guardar continue into Validar.
    ''' </summary>
    Private ReadOnly puedeValidar As Boolean = _
    Sesion.TienePermiso("posClienteValidarSat") OrElse _
        Sesion.TienePermiso("posClientes")
    Private ReadOnly puedeLista As Boolean = Sesion.TienePermiso("posClienteListaPrecio")
    ''' <summary>
    ''' True while CargarCliente writes into the fields, so the change handlers don't enable the
    ''' save button for values that came from the database.
    ''' </summary>
    Private cargando As Boolean
    ''' <summary>
    ''' Set to True only after a successful AsignarLista, and never reset by this form.
    ''' </summary>
    Public Property ListaCambiada As Boolean

    Public Sub New(clienteId As Integer, nombreCliente As String)
        Me.clienteId = clienteId
        Text = "Cliente - " & nombreCliente
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False

        UiHelpers.AgregarCampo(Me, "RFC", 15, 70, txtRfc, 180, 24, 90, Nothing)
        UiHelpers.AgregarCampo(Me, "Razon social", 15, 105, txtRazon, 360, 24, 90, Nothing)
        UiHelpers.AgregarCampo(Me, "C.P. fiscal", 15, 140, txtCp, 100, 24, 90, Nothing)
        UiHelpers.AgregarCampo(Me, "Regimen", 15, 175, cboRegimen, 360, 24, 90, Nothing)
        UiHelpers.AgregarCampo(Me, "CURP", 15, 210, txtCurp, 220, 24, 90, Nothing)
        UiHelpers.AgregarCampo(Me, "Correo", 15, 245, txtCorreo, 360, 24, 90, Nothing)

        btnPdf.SetBounds(15, 12, 490, 48)
        btnGuardar.SetBounds(15, 285, 490, 56)
        If puedeValidar Then
            btnGuardar.Text = "Guardar cedula y validar en el SAT"
        End If
        Controls.AddRange(New Control() {btnPdf, btnGuardar})

        ' Tracks the next free vertical position; each optional section advances it. With both
        ' permissions, btnGuardar ends at 341, so y is 349. The validate row ends at 389, so y is
        ' 397. The list panel runs from 419 to 519, so y is 523 and the client height is 535.
        Dim y As Integer = btnGuardar.Bottom + 8
        If puedeValidar Then
            btnValidar.SetBounds(15, y, 240, 40)
            lblSat.SetBounds(262, y, 245, 40)
            Controls.AddRange(New Control() {btnValidar, lblSat})
            AddHandler btnValidar.Click, Sub() Validar()
            y = btnValidar.Bottom + 8
        End If
        If puedeLista Then
            Controls.Add(New Label() With {
                .Text = "Lista de precios (tocar una la asigna)",
                .Left = 15, .Top = y, .Width = 490,
                .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)})
            pnlListas.SetBounds(15, y + 22, 490, 100)
            Controls.Add(pnlListas)
            y = pnlListas.Bottom + 4
        End If
        ClientSize = New Size(520, y + 12)

        ' A failed catalog load is swallowed, leaving the combo empty. No regime can then be
        ' chosen, and Guardar sends "" as the regime.
        Try
            cboRegimen.DisplayMember = "descripcion"
            cboRegimen.ValueMember = "id"
            cboRegimen.DataSource = ClienteApi.ObtenerCatalogoSatCombo("cat_sat_regimen_fiscal")
            ' Clears the item that binding selects by default. This runs before the change
            ' handlers are attached, so it doesn't enable saving.
            cboRegimen.SelectedIndex = -1
        Catch
        End Try

        AddHandler btnPdf.Click, AddressOf ElegirPdf
        AddHandler btnGuardar.Click, AddressOf Guardar
        For Each txt As TextBox In {txtRfc, txtRazon, txtCp, txtCurp, txtCorreo}
            AddHandler txt.TextChanged, Sub()
                                            If Not cargando Then btnGuardar.Enabled = True
                                        End Sub
        Next
        AddHandler cboRegimen.SelectedIndexChanged, Sub()
                                                        If Not cargando Then btnGuardar.Enabled = True
                                                    End Sub

        TemaVisual.AplicarTema(Me)
        ' Runs last, so the change handlers already exist and the cargando guard is what keeps the
        ' save button disabled after loading.
        CargarCliente()
    End Sub

    ''' <summary>
    ''' Fills the fields and the SAT label from the customer's first detail row. If there are no
    ''' rows, the fields are left as they were. Any exception, including a non-numeric
    ''' lista_precio_id, is shown in the label instead. The price lists are repainted afterwards
    ''' even when loading failed, with no current list in that case. Validar also calls this method
    ''' to refresh the form after a SAT query.
    ''' </summary>
    Private Sub CargarCliente()
        cargando = True
        Dim listaActual As Integer? = Nothing
        Try
            Dim dt = ClienteApi.ObtenerClienteDetalle(clienteId)
            If dt.Rows.Count > 0 Then
                Dim r = dt.Rows(0)
                ' Missing columns and DBNull both read as "", so the checks below only need to
                ' compare against "".
                Dim val = Function(c As String) As String
                              If dt.Columns.Contains(c) AndAlso Not IsDBNull(r(c)) Then Return r(c).ToString()
                              Return ""
                          End Function
                txtRfc.Text = val("rfc")
                txtRazon.Text = val("razon_social")
                txtCp.Text = val("cp_fiscal")
                txtCurp.Text = val("curp")
                txtCorreo.Text = val("email")
                If val("regimen_fiscal") <> "" Then cboRegimen.SelectedValue = val("regimen_fiscal")
                If val("lista_precio_id") <> "" Then listaActual = CInt(val("lista_precio_id"))
                ' A stored result that is empty or begins with "Validado" but lacks the "Si" flag
                ' is shown as "Sin validar en el SAT.". Any other stored result, such as an error
                ' text, is shown as is.
                If val("sat_validado") = "Si" Then
                    PintarSat("Validado en el SAT.", True)
                Else
                    Dim resultado = val("sat_validacion_resultado")
                    PintarSat(If(resultado = "" OrElse resultado.StartsWith("Validado"), _
                                 "Sin validar en el SAT.", resultado), False)
                End If
            End If
        Catch ex As Exception
            PintarSat("No se pudo leer el cliente: " & ex.Message, False)
        Finally
            cargando = False
        End Try
        If puedeLista Then PintarListas(listaActual)
    End Sub

    ''' <summary>
    ''' Rebuilds the price-list buttons from the catalog on every call. Each button gets its own
    ''' Font, so that font is disposed along with the old button. The loop runs backwards because
    ''' disposing a control removes it from the panel, which would shift the indexes still ahead of
    ''' a forward loop.
    ''' </summary>
    Private Sub PintarListas(actual As Integer?)
        For i As Integer = pnlListas.Controls.Count - 1 To 0 Step -1
            Dim anterior As Control = pnlListas.Controls(i)
            ' Only buttons own a font here; the error label inherits its font, and disposing that
            ' font would affect other controls.
            Dim fuente As Font = If(TypeOf anterior Is Button, anterior.Font, Nothing)
            anterior.Dispose()
            If fuente IsNot Nothing Then fuente.Dispose()
        Next
        pnlListas.Controls.Clear()
        Try
            ' An empty filter returns every row, sorted by orden and then nombre.
            For Each lista As DataRow In ClienteApi.ObtenerCatalogoGenerico("cat_listas_precios", True) _
                        .Select("", "orden, nombre")
                Dim listaId = Convert.ToInt32(lista("id"))
                Dim btn As New Button() With {
                    .Text = lista("nombre").ToString(),
                    .Tag = listaId,
                    .Size = New Size(155, 44),
                    .AutoEllipsis = True,
                    .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold),
                    .FlatStyle = FlatStyle.Flat}
                If actual.HasValue AndAlso actual.Value = listaId Then
                    btn.BackColor = Color.FromArgb(0, 120, 215)
                    btn.ForeColor = Color.White
                End If
                ' The id and name come from the clicked button's Tag and Text rather than from
                ' loop variables.
                AddHandler btn.Click, Sub(s, ev)
                                          AsignarLista(CInt(CType(s, Button).Tag), _
                                                       CType(s, Button).Text)
                                      End Sub
                pnlListas.Controls.Add(btn)
            Next
        Catch ex As Exception
            pnlListas.Controls.Add(New Label() With {
                .Text = "No se pudieron traer las listas: " & ex.Message,
                .AutoSize = True, .ForeColor = Color.DimGray})
        End Try
    End Sub

    ''' <summary>
    ''' The API call comes first. Only when it succeeds is the flag set and the panel repainted with
    ''' the new list highlighted. On failure, the old highlight stays in place.
    ''' </summary>
    Private Sub AsignarLista(listaId As Integer, nombre As String)
        Try
            ClienteApi.AsignarListaPrecioCliente(clienteId, listaId)
            ListaCambiada = True
            PintarListas(listaId)
        Catch ex As Exception
            MessageBox.Show("No se pudo asignar la lista " & nombre & ": " & ex.Message, _
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Fields are overwritten only by non-empty values read from the PDF, so anything the PDF lacks
    ''' keeps its current value. Saving is enabled even if nothing changed, and warnings are shown
    ''' after the fields are filled.
    ''' </summary>
    Private Sub ElegirPdf(sender As Object, e As EventArgs)
        Dim archivo As String
        Using dlg = New OpenFileDialog()
            dlg.Filter = "PDF (*.pdf)|*.pdf"
            dlg.Title = "Selecciona la Constancia de Situacion Fiscal (PDF)"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            archivo = dlg.FileName
        End Using

        Dim datos As ConstanciaFiscalPos.ConstanciaFiscalDTO
        Try
            datos = ConstanciaFiscalPos.LeerConstanciaSituacionFiscal(archivo)
        Catch ex As Exception
            MessageBox.Show("No fue posible leer el PDF: " & ex.Message, _
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        If datos.Rfc <> "" Then txtRfc.Text = datos.Rfc
        If datos.Curp <> "" Then txtCurp.Text = datos.Curp
        If datos.NombreCompleto <> "" Then txtRazon.Text = datos.NombreCompleto
        If datos.CodigoPostal <> "" Then txtCp.Text = datos.CodigoPostal
        If datos.Correo <> "" Then txtCorreo.Text = datos.Correo

        ' The first active regime that ResolverClaveRegimen maps to a catalog key is selected; the
        ' others are ignored.
        For Each regimen In datos.RegimenesActivos
            Dim clave = ClienteApi.ResolverClaveRegimen(regimen)
            If clave IsNot Nothing Then
                cboRegimen.SelectedValue = clave
                Exit For
            End If
        Next

        btnGuardar.Enabled = True
        If datos.Advertencias.Count > 0 Then
            MessageBox.Show("Revisa antes de guardar:" & Environment.NewLine & _
                            "- " & String.Join(Environment.NewLine & "- ", _
                                               datos.Advertencias), Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' The RFC is required, and every text field is trimmed before sending. After a successful
    ''' save, the button is disabled again. With validation permission, the dialog stays open for
    ''' Validar; otherwise it closes with OK.
    ''' </summary>
    Private Sub Guardar(sender As Object, e As EventArgs)
        If txtRfc.Text.Trim() = "" Then
            MessageBox.Show("Falta el RFC.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ClienteApi.GuardarDatosFiscalesCliente(New ClienteDatosFiscalesDTO() With {
                .ClienteId = clienteId,
                .Rfc = txtRfc.Text.Trim(),
                .RazonSocial = txtRazon.Text.Trim(),
                .CpFiscal = txtCp.Text.Trim(),
                .RegimenFiscal = If(cboRegimen.SelectedValue Is Nothing, "",
                                    cboRegimen.SelectedValue.ToString()),
                .Curp = txtCurp.Text.Trim(),
                .Email = txtCorreo.Text.Trim()})
            ClienteApi.RegistrarBitacora("EDITAR", "clientes", clienteId.ToString(), _
                                         "Cedula fiscal cargada desde caja (" & txtRfc.Text.Trim() & ")")
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar la cedula: " & ex.Message, Text, _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        btnGuardar.Enabled = False
        If puedeValidar Then
            Validar()
            Return
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Reloads only when the captcha dialog reports that a query was made. The reload repaints the
    ''' SAT label and runs under cargando, so the save button stays disabled.
    ''' </summary>
    Private Sub Validar()
        Using captcha = New ValidarSatCaptchaForm(clienteId)
            captcha.ShowDialog(Me)
            If captcha.Consultado Then CargarCliente()
        End Using
    End Sub

    ''' <summary>
    ''' Green for validated; gray for text starting with "Sin validar"; red for anything else, such
    ''' as errors or a stored failed result.
    ''' </summary>
    Private Sub PintarSat(texto As String, validado As Boolean)
        lblSat.Text = texto
        lblSat.ForeColor = If(validado, Color.FromArgb(0, 128, 64), _
                              If(texto.StartsWith("Sin validar"), Color.Gray, _
                                 Color.FromArgb(192, 57, 43)))
    End Sub

End Class
