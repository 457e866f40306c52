''' <summary>
''' Pantalla de cobranza y la de pago a proveedor, que es el mismo
''' flujo del otro lado: a quien, que documentos y por cuanto, y con
''' que forma de pago entra o de que repositorio sale el dinero.
''' </summary>
Public Class CobroTerceroForm
    Inherits Form

    ''' <summary>
    ''' Chooses the direction of the whole screen: it sets the labels, which API calls run, and
    ''' whether the payment-method combo exists at all.
    ''' </summary>
    Protected ReadOnly esProveedor As Boolean
    Private ReadOnly familia As FamiliaCobranza
    Private ReadOnly selector As SelectorTercero

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblTotal As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 10.5F, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleRight}
    Private ReadOnly lblDeuda As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 10.5F, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleRight}
    Private ReadOnly txtImporte As New TextBox With {.Font = New Font("Segoe UI", 14, FontStyle.Bold), .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly cboFormaPago As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboRepositorio As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private lblRepositorio As Label
    Private btnNuevoRepositorio As Button
    Private ReadOnly txtReferencia As New TextBox
    Private ReadOnly btnTodo As New Button With {.Height = 34}
    Private ReadOnly btnRegistrar As New Button With {.Height = 56, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
    Private ReadOnly rejilla As RejillaAplicacion
    ''' <summary>
    ''' Ids of documents to pre-mark. They are filled only when the constructor gets an entity id,
    ''' used on the next document load, and then set to Nothing in CargarDocumentos so later reloads
    ''' start unmarked.
    ''' </summary>
    Private marcarAlCargar As List(Of Long)

    ''' <summary>
    ''' Order matters here. Construir creates the controls and assigns lblRepositorio and
    ''' btnNuevoRepositorio before AlternarRepositorio uses them. Payment methods load only for
    ''' customers, so for suppliers EsEfectivo is always False and the repository stays visible.
    ''' </summary>
    Public Sub New(esProveedor As Boolean, Optional entidadId As Integer = 0, Optional marcar As IEnumerable(Of Long) = Nothing)
        Me.esProveedor = esProveedor
        familia = If(esProveedor, FamiliaCobranza.Pagar, FamiliaCobranza.Cobrar)
        selector = New SelectorTercero(esProveedor)

        Text = If(esProveedor, "Pago a proveedor", "Cobranza")
        Width = 1400 : Height = 820 : MinimumSize = New Size(1080, 620)
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True
        ' The grid helper is created before Construir because Construir subscribes to its Cambio
        ' event and calls PintarBotones, which reads its totals.
        rejilla = New RejillaAplicacion(grid, txtImporte, lblTotal, If(esProveedor, "A pagar", "A cobrar"), False)

        Construir()
        If Not esProveedor Then CargarFormasPago()
        CargarRepositorios()
        AlternarRepositorio()
        TemaVisual.AplicarTema(Me)
        UiHelpers.AjustarAPantalla(Me)
        CambiosEnVivo.SoloF5(Me, AddressOf CargarDocumentos)
        ' The marks list is stored before the entity is fixed on Shown, so the document load that
        ' follows the selection can apply it once.
        If entidadId > 0 Then
            marcarAlCargar = If(marcar, Enumerable.Empty(Of Long)()).ToList()
            AddHandler Shown, Sub()
                                  selector.Fijar(entidadId, True)
                              End Sub
        Else
            ' With no preset entity, the cursor starts in the selector's box once the form is
            ' visible.
            AddHandler Shown, Sub() selector.Caja.Focus()
        End If
    End Sub

    Private ReadOnly Property Verbo As String
        Get
            Return If(esProveedor, "Pagar", "Cobrar")
        End Get
    End Property

    ''' <summary>
    ''' Positions come from ClientSize at construction time. The bottom 196 pixels are kept for the
    ''' totals row and the payment group, and the anchors keep that split when the form is resized.
    ''' </summary>
    Private Sub Construir()
        Dim pnlCliente As New GroupBox With {.Text = selector.Etiqueta}
        pnlCliente.SetBounds(16, 8, ClientSize.Width - 32, 68)
        pnlCliente.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(pnlCliente)
        ' ColocarEn returns the x where the selector ends. The debt label starts 20 px after it
        ' and leaves 220 px for the 170 px button. For example, with a 1352 px panel and fin =
        ' 440, the label spans 460 to 1152 and the button sits at 1168.
        Dim fin As Integer = selector.ColocarEn(Me, pnlCliente, 14, 26, 420)
        ' Every change of selected third party reloads its open documents.
        AddHandler selector.Cambio, Sub()
                                        CargarDocumentos()
                                    End Sub

        lblDeuda.SetBounds(fin + 20, 26, pnlCliente.Width - fin - 220, 26)
        lblDeuda.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlCliente.Controls.Add(lblDeuda)
        Dim btnEstado As New Button With {.Text = "Estado de cuenta", .Width = 170, .Height = 32}
        btnEstado.Location = New Point(pnlCliente.Width - btnEstado.Width - 14, 22)
        btnEstado.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' The button is only hidden without permission. AbrirEstadoCuenta still opens through
        ' AbrirFormularioConPermiso with the same permission key.
        btnEstado.Visible = Sesion.TienePermiso(If(esProveedor, "cxpEstadoCuenta", "cxcEstadoCuenta"))
        pnlCliente.Controls.Add(btnEstado)
        AddHandler btnEstado.Click, Sub() AbrirEstadoCuenta()

        ' The grid starts at y = 86, below the selector panel, and its height stops exactly where
        ' the 196 px bottom band begins.
        grid.SetBounds(16, 86, ClientSize.Width - 32, ClientSize.Height - 86 - 196)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)

        ' This is the top of the totals row. With a client height of 780, the band starts at 584,
        ' the buttons at 592, and the payment group at 634 (780 − 146).
        Dim y As Integer = ClientSize.Height - 196 + 8
        btnTodo.Width = 240
        btnTodo.SetBounds(ClientSize.Width - 16 - btnTodo.Width, y, btnTodo.Width, 34)
        btnTodo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnTodo.Text = Verbo & " todo"
        Controls.Add(btnTodo)
        AddHandler btnTodo.Click, Sub() rejilla.Todo()

        Dim btnLimpiar As New Button With {.Text = "Limpiar", .Width = 100, .Height = 34}
        ' Limpiar sits 8 px left of btnTodo, and the total label fills from the left margin up to
        ' 8 px before Limpiar.
        btnLimpiar.SetBounds(btnTodo.Left - 108, y, 100, 34)
        btnLimpiar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.Add(btnLimpiar)
        AddHandler btnLimpiar.Click, Sub() rejilla.Limpiar()

        lblTotal.SetBounds(16, y, btnLimpiar.Left - 24, 34)
        lblTotal.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblTotal)
        ' Any change in the grid's amounts refreshes the captions and enabled state of both action
        ' buttons.
        AddHandler rejilla.Cambio, Sub() PintarBotones()

        Dim gbPago As New GroupBox With {.Text = If(esProveedor, "Pago", "Cobro")}
        gbPago.SetBounds(16, ClientSize.Height - 146, ClientSize.Width - 32, 134)
        gbPago.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.Add(gbPago)

        ' The same throwaway label variable is reused for each field. Only the repository's label
        ' is kept in a field, so AlternarRepositorio can hide it.
        Dim lbl As Label = Nothing
        UiHelpers.AgregarCampo(gbPago, "Importe", 14, 30, txtImporte, 180, 24, 95, lbl)
        txtImporte.Height = 34

        ' Everything in the second column shares x = 330. Without a payment-method row, suppliers
        ' get the repository on the first row (28); customers get it on the second row (66).
        Dim x As Integer = 330
        If Not esProveedor Then
            lbl = Nothing
            UiHelpers.AgregarCampo(gbPago, "Forma de pago", x, 28, cboFormaPago, 220, 24, 95, lbl)
            AddHandler cboFormaPago.SelectedIndexChanged, Sub() AlternarRepositorio()
            Dim btnNuevoFormaPago = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar forma de pago nueva")
            btnNuevoFormaPago.Location = New Point(cboFormaPago.Right + 4, cboFormaPago.Top)
            btnNuevoFormaPago.Size = New Size(26, cboFormaPago.Height)
            gbPago.Controls.Add(btnNuevoFormaPago)
            modAltaRapidaCombo.VincularAltaRapida(btnNuevoFormaPago, cboFormaPago, "posFormasPago",
                Function() CatalogoSimpleForm.Para("cat_formas_pago", False), AddressOf CargarFormasPago)
        End If
        Dim yRep As Integer = If(esProveedor, 28, 66)
        UiHelpers.AgregarCampo(gbPago, If(esProveedor, "Sale de", "Entra a"), x, yRep, cboRepositorio, 240, 24, 95, lblRepositorio)
        btnNuevoRepositorio = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar repositorio financiero nuevo")
        btnNuevoRepositorio.Location = New Point(cboRepositorio.Right + 4, cboRepositorio.Top)
        btnNuevoRepositorio.Size = New Size(26, cboRepositorio.Height)
        gbPago.Controls.Add(btnNuevoRepositorio)
        modAltaRapidaCombo.VincularAltaRapida(btnNuevoRepositorio, cboRepositorio, "tesRepositorios",
            Function() New RepositoriosFinancierosForm(), AddressOf CargarRepositorios)
        lbl = Nothing
        UiHelpers.AgregarCampo(gbPago, If(esProveedor, "Concepto", "Referencia"), 14, 84, txtReferencia, 200, 24, 95, lbl)

        btnRegistrar.Text = If(esProveedor, "Registrar pago", "Registrar cobro")
        btnRegistrar.Width = 240
        btnRegistrar.Location = New Point(gbPago.Width - btnRegistrar.Width - 14, 34)
        btnRegistrar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRegistrar.BackColor = Color.FromArgb(39, 174, 96) : btnRegistrar.ForeColor = Color.White
        gbPago.Controls.Add(btnRegistrar)
        AddHandler btnRegistrar.Click, AddressOf Registrar

        ' KeyPreview lets the form see F9 first. It opens the third-party search unless a grid
        ' cell is being edited, and the key press is suppressed so it does not reach the focused
        ' control.
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.F9 AndAlso Not grid.IsCurrentCellInEditMode Then
                                    e.SuppressKeyPress = True : selector.Buscar(Me)
                                End If
                            End Sub
        ' The first paint shows zero totals and disabled buttons before any documents are loaded.
        PintarBotones()
    End Sub

    ''' <summary>
    ''' Recomputes both button captions from the grid's totals. Registrar is enabled only when the
    ''' applied amount is positive; for example, 1500 applied adds a second line showing that
    ''' amount.
    ''' </summary>
    Private Sub PintarBotones()
        btnTodo.Text = Verbo & " todo  " & FormatoPos.MonedaConSigno(rejilla.SaldoTotal)
        btnTodo.Enabled = rejilla.Documentos > 0
        Dim aplicado As Decimal = rejilla.TotalAplicado
        btnRegistrar.Text = (If(esProveedor, "Registrar pago", "Registrar cobro")) & If(aplicado > 0, Environment.NewLine & FormatoPos.MonedaConSigno(aplicado), "")
        btnRegistrar.Enabled = aplicado > 0
    End Sub

    Private Sub CargarDocumentos()
        ' Does nothing until a third party is chosen, so F5 on an empty form is harmless.
        If Not selector.HayElegido Then Return

        Dim docs As List(Of DocumentoAbiertoDTO)
        Try
            docs = If(esProveedor, ClienteApi.ObtenerDocumentosAbiertosProveedor(selector.Id), ClienteApi.ObtenerDocumentosAbiertosCliente(selector.Id))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        rejilla.Cargar(docs, marcarAlCargar)
        marcarAlCargar = Nothing
        ConteoGrid.FijarSustantivo(grid, "documentos abiertos")

        lblDeuda.Text = "Debe " & FormatoPos.MonedaConSigno(rejilla.SaldoTotal) & " en " & docs.Count & " documento(s)" &
                       If(rejilla.SaldoVencido > 0, "   ·   vencido " & FormatoPos.MonedaConSigno(rejilla.SaldoVencido), "")
        lblDeuda.ForeColor = If(rejilla.SaldoVencido > 0, Color.Firebrick, SystemColors.ControlText)
        ' With no open documents, the debt text is replaced, while the color already computed from
        ' the overdue balance stays.
        If docs.Count = 0 Then lblDeuda.Text = If(esProveedor, "No se le debe nada", "No debe nada")
        PintarBotones()
    End Sub

    Private Sub AbrirEstadoCuenta()
        If esProveedor Then
            SesionUI.AbrirFormularioConPermiso("cxpEstadoCuenta",
                New EstadoCuentaProveedorForm(If(selector.HayElegido, CType(selector.Id, Integer?), Nothing)), MdiParent)
        Else
            SesionUI.AbrirFormularioConPermiso("cxcEstadoCuenta",
                New EstadoCuentaClienteForm(If(selector.HayElegido, CType(selector.Id, Integer?), Nothing)), MdiParent)
        End If
    End Sub

    Private Sub CargarFormasPago()
        Dim tabla As DataTable = ClienteApi.ObtenerFormasPagoContadoParaCombo()
        cboFormaPago.DataSource = tabla
        cboFormaPago.DisplayMember = "nombre" : cboFormaPago.ValueMember = "id"
    End Sub

    Private Sub CargarRepositorios()
        Dim tabla As DataTable = ClienteApi.ObtenerRepositoriosParaCombo()
        cboRepositorio.DataSource = tabla
        cboRepositorio.DisplayMember = "etiqueta" : cboRepositorio.ValueMember = "id"
    End Sub

    ' Si la forma de pago es efectivo, el dinero entra a la sesion de caja.
    Private Function EsEfectivo() As Boolean
        ' Suppliers have no payment method, so they never count as cash. For customers, the
        ' selected row's codigo column is compared, and an empty selection gives False.
        If esProveedor Then Return False
        Dim fila As DataRowView = TryCast(cboFormaPago.SelectedItem, DataRowView)
        Return fila IsNot Nothing AndAlso fila("codigo").ToString() = "EFE"
    End Function

    ''' <summary>
    ''' Cash hides the repository combo, its label and its quick-add button. Any other method, and
    ''' every supplier payment, shows them.
    ''' </summary>
    Private Sub AlternarRepositorio()
        Dim visible As Boolean = Not EsEfectivo()
        cboRepositorio.Visible = visible
        If lblRepositorio IsNot Nothing Then lblRepositorio.Visible = visible
        If btnNuevoRepositorio IsNot Nothing Then btnNuevoRepositorio.Visible = visible
    End Sub

    ''' <summary>
    ''' Checks run in order: committed edit, selected party, tiny residues, applied amount,
    ''' overpayment, repository, payment method, authorization. Only then is the API called, so a
    ''' failed check returns before anything is recorded.
    ''' </summary>
    Private Sub Registrar(sender As Object, e As EventArgs)
        ' Commits a cell still in edit mode, so its typed value counts in the totals read below.
        grid.EndEdit()
        If Not selector.HayElegido Then
            MessageBox.Show("Elige " & If(esProveedor, "un proveedor", "un cliente") & " (F9).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If

        ' These are documents that would keep a balance under one peso. Yes folds them into the
        ' applications, No leaves them pending, and Cancel stops without registering.
        Dim residuos = rejilla.Residuos()
        If residuos.Count > 0 Then
            Dim detalle As String = String.Join(Environment.NewLine,
                residuos.Select(Function(x) "  " & x.Item1 & ":  " & FormatoPos.MonedaConSigno(x.Item2)))
            Dim resp As DialogResult = MessageBox.Show("Estos documentos quedarian con un saldo menor a un peso:" & Environment.NewLine &
                detalle & Environment.NewLine & Environment.NewLine & "¿Los liquido tambien?" & Environment.NewLine &
                "  Si = se incluyen en el " & If(esProveedor, "pago", "cobro") & Environment.NewLine & "  No = quedan pendientes",
                Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If resp = DialogResult.Cancel Then Return
            If resp = DialogResult.Yes Then rejilla.CompletarResiduos()
        End If

        ' Applications are read after the possible CompletarResiduos, so liquidated residues are
        ' included in both the list and the total.
        Dim aplicaciones = rejilla.Aplicaciones()
        Dim aplicado As Decimal = rejilla.TotalAplicado
        If aplicaciones.Count = 0 OrElse aplicado <= 0 Then
            MessageBox.Show("Captura el importe o lo que se aplica a cada documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' The 0.004 margin ignores sub-cent rounding: 1000.00 against 999.999 applied passes, but
        ' 1000.01 against 1000.00 is rejected.
        If rejilla.ImporteCapturado() > aplicado + 0.004D Then
            MessageBox.Show("El importe (" & FormatoPos.MonedaConSigno(rejilla.ImporteCapturado()) & ") es mayor que todo lo que se debe (" &
                FormatoPos.MonedaConSigno(aplicado) & ")." & Environment.NewLine &
                "Registra el total de la deuda; lo que sobra es un anticipo y se registra en su pantalla.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        ' A repository is required whenever the money is not cash, which for suppliers means
        ' always.
        If Not EsEfectivo() AndAlso cboRepositorio.SelectedValue Is Nothing Then
            MessageBox.Show("Elige " & If(esProveedor, "de donde sale el pago.", "a donde entra el cobro."), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        If Not esProveedor AndAlso cboFormaPago.SelectedValue Is Nothing Then
            MessageBox.Show("Elige la forma de pago.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If

        ' The document type code depends on direction and, together with a context text of name
        ' and amount, goes to the authorization engine; a refusal ends the method silently.
        Dim tipoCodigo As String = If(esProveedor, "AS0101", "DE0101")
        Dim tipo = ClienteApi.ObtenerTipoDocumento(tipoCodigo)
        Dim contexto As String = Text & ": " & selector.Nombre & Environment.NewLine & "Importe: " & FormatoPos.MonedaConSigno(aplicado)
        If Not MotorAutorizacionesPos.SolicitarAutorizacion(tipo, tipoCodigo, contexto, Nothing, Nothing, Nothing, Nothing, If(esProveedor, "PAGO_PROVEEDOR", "CXC_COBRO"), Sesion.SucursalPrincipalID).Autorizado Then Return

        Try
            Dim sucursal As Integer = Sesion.SucursalPrincipalID
            Dim idPago As Long

            ' A supplier payment leaves the chosen repository. A customer payment is sent as a
            ' single PagoDTO carrying the whole applied amount.
            If esProveedor Then
                idPago = ClienteApi.RegistrarPagoProveedor(selector.Id, sucursal, CInt(cboRepositorio.SelectedValue), Sesion.UsuarioActualID,
                                                           aplicaciones, txtReferencia.Text.Trim(), Nothing, Nothing)
            Else
                Dim pagos As New List(Of PagoDTO) From {New PagoDTO With {.FormaPagoId = CInt(cboFormaPago.SelectedValue), .Importe = aplicado, .Referencia = txtReferencia.Text.Trim()}}
                If EsEfectivo() Then
                    ' Cash is tied to the user's open till session at the branch; if there is
                    ' none, sesionCaja?.Id passes Nothing instead of failing here.
                    Dim sesionCaja As CajaSesionDTO = ClienteApi.ObtenerSesionAbiertaDelUsuario(sucursal, Sesion.UsuarioActualID)
                    idPago = ClienteApi.RegistrarCobro(selector.Id, sucursal, Sesion.UsuarioActualID, pagos, aplicaciones, sesionCaja?.Id, Nothing, Nothing)
                Else
                    idPago = ClienteApi.RegistrarCobro(selector.Id, sucursal, Sesion.UsuarioActualID, pagos, aplicaciones, Nothing, CInt(cboRepositorio.SelectedValue), Nothing)
                End If
            End If
            ' A non-empty ticket text is appended to the receipt message and turns its icon into a
            ' warning.
            Dim ticket As String = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoReciboCobranza(idPago))
            Dim extraCobro As String = ""
            If Not esProveedor AndAlso Sesion.ModuloLicenciado("FACT_ELECTRONICA") Then extraCobro = Environment.NewLine & Environment.NewLine & "Si alguna factura ya tenia CFDI, recuerda timbrar su Complemento de Pago desde Fiscal > Complementos de pago pendientes."
            AvisoDocumentoGuardado.MostrarRecibo(Me, (If(esProveedor, "Pago", "Cobro")) & " registrado por " & FormatoPos.MonedaConSigno(aplicado) & "." & extraCobro & ticket,
                Text, If(ticket = "", MessageBoxIcon.Information, MessageBoxIcon.Warning), idPago)
            ' The reference is cleared and the documents reloaded, so settled documents drop out
            ' of the grid.
            txtReferencia.Clear() : CargarDocumentos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
