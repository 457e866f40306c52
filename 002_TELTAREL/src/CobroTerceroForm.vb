''' <summary>
''' Captura de cobros (a un cliente) y pagos (a un proveedor): se elige a quien se le cobra o paga
''' y se marcan los documentos que abona. El mismo formulario sirve para ambos casos: esProveedor
''' lo distingue (textos, endpoints y la forma de pago, que solo se pide en cobros).
''' </summary>
Public Class CobroTerceroForm

    ''' <summary>
    ''' Fixed when the form is built. Every caption, permission key and server call branches on it,
    ''' and the payment-form combo is only built and loaded when it is False.
    ''' </summary>
    Protected ReadOnly esProveedor As Boolean
    Private ReadOnly familia As FamiliaCobranza
    ''' <summary>
    ''' Holds the chosen client or provider. Its Cambio event reloads the documents, and Registrar,
    ''' Descartar and AbrirEstadoCuenta read HayElegido, Id and Nombre from it.
    ''' </summary>
    Private ReadOnly selector As SelectorTercero
    ''' <summary>
    ''' Works over grid, txtImporte and lblTotal. It gives the totals (SaldoTotal, SaldoVencido,
    ''' TotalAplicado), the per-document applications sent to the server and the small leftover
    ''' balances, and raises Cambio whenever the marking changes.
    ''' </summary>
    Private ReadOnly rejilla As RejillaAplicacion
    ''' <summary>
    ''' Documents to pre-mark on the first load only. CargarDocumentos consumes it and then sets it
    ''' to Nothing, so a later reload (after registering, or the reload hooked below) does not mark
    ''' them again.
    ''' </summary>
    Private marcarAlCargar As List(Of Long)
    ' Convenciones del combo del repositorio: id real positivo = repositorio;
    ' IdTuCaja (0) = la caja propia, disponible solo si se paga/cobra en efectivo;
    ' IdFueraDelSistema (-1) = lo marcaron fuera del sistema (ni caja ni banco).
    Private Const IdTuCaja As Integer = 0
    ''' <summary>
    ''' EsFueraDelSistema recognises this row by parsing the selected value's text and comparing it
    ''' with this constant.
    ''' </summary>
    Private Const IdFueraDelSistema As Integer = -1
    ' Repositorios financieros activos, una vez: con ellos se rearma el combo cada vez que cambia
    ' la forma de pago (en efectivo queda la caja propia; en otro caso se listan todos).
    Private repositorios As DataTable

    ''' <param name="esProveedor">True para pago a proveedor, false para cobranza a cliente.</param>
    ''' <param name="entidadId">Id del cliente o proveedor con el que se abre (0 para empezar de cero).</param>
    Public Sub New(esProveedor As Boolean, Optional entidadId As Integer = 0,
                   Optional marcar As IEnumerable(Of Long) = Nothing)
        Me.esProveedor = esProveedor
        Me.familia = If(esProveedor, FamiliaCobranza.ProveedorPago, FamiliaCobranza.ClienteCobro)
        Me.selector = New SelectorTercero(esProveedor)
        Me.Text = If(esProveedor, "Pago a proveedor", "Cobranza")
        Me.Width = 1400
        Me.Height = 820
        Me.MinimumSize = New Size(1080, 620)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.KeyPreview = True
        ' Built before Construir because Construir hooks rejilla.Cambio and ends by calling
        ' PintarBotones, which reads rejilla's totals.
        Me.rejilla = New RejillaAplicacion(Me.grid, Me.txtImporte, Me.lblTotal, If(esProveedor, "A pagar", "A cobrar"), False)
        ' Order matters: Construir creates the combos, payment forms load before repositories so
        ' that EsEfectivo already sees a selected form, and CargarRepositorios then builds the
        ' repository list for that form.
        Construir()
        If Not esProveedor Then CargarFormasPago()
        CargarRepositorios()
        AlternarRepositorio()
        TemaVisual.AplicarTema(Me)
        UiHelpers.AjustarAPantalla(Me)
        ' Hands CargarDocumentos to CambiosEnVivo.SoloF5 as this form's reload routine.
        CambiosEnVivo.SoloF5(Me, AddressOf CargarDocumentos)
        ' Si se abre con una persona ya elegida, se entra directo al cobro/pago.
        ' Los documentos pueden venir preseleccionados.
        If entidadId > 0 Then
            ' A null list of documents to mark becomes an empty one. When no person is given,
            ' marcarAlCargar stays Nothing and rejilla.Cargar receives Nothing.
            Me.marcarAlCargar = If(marcar, Enumerable.Empty(Of Long)()).ToList()
            ' Deferred to Shown so the window is already visible when the selector fires Cambio
            ' and CargarDocumentos, which can show error boxes, runs.
            AddHandler Me.Shown, Sub() selector.Fijar(entidadId, True)
        Else
            AddHandler Me.Shown, Sub() selector.Caja.Focus()
        End If
    End Sub

    Private ReadOnly Property Verbo As String
        Get
            Return If(esProveedor, "Pagar", "Cobrar")
        End Get
    End Property

    ''' <summary>
    ''' Lays out three bands from the client size at build time: the person group at the top, the
    ''' grid in the middle, and the button row plus the payment group at the bottom. The anchors
    ''' then keep each band in place when the window is resized.
    ''' </summary>
    Private Sub Construir()
        Dim grp As New GroupBox With {.Text = selector.Etiqueta}
        grp.SetBounds(16, 8, Me.ClientSize.Width - 32, 68)
        grp.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(grp)
        ' ColocarEn returns the x where the selector ends. The debt label starts 20 px after it
        ' and leaves 220 px for the statement button; for example, fin 450 in a 1336-wide group
        ' gives a width of 666.
        Dim fin = selector.ColocarEn(Me, grp, 14, 26, 420)
        ' Any change of person reloads that person's open documents.
        AddHandler selector.Cambio, Sub() CargarDocumentos()
        lblDeuda.SetBounds(fin + 20, 26, grp.Width - fin - 220, 26)
        lblDeuda.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grp.Controls.Add(lblDeuda)
        Dim btnEstado As New Button With {.Text = "Estado de cuenta", .Width = 170, .Height = 32}
        btnEstado.Location = New Point(grp.Width - btnEstado.Width - 14, 22)
        btnEstado.Anchor = AnchorStyles.Right Or AnchorStyles.Top
        ' Each family has its own permission key for the statement button.
        btnEstado.Visible = Sesion.TienePermiso(If(esProveedor, "cxpEstadoCuenta", "cxcEstadoCuenta"))
        grp.Controls.Add(btnEstado)
        AddHandler btnEstado.Click, Sub() AbrirEstadoCuenta()

        ' The grid stops 196 px above the bottom, leaving room for the button row and the payment
        ' group, which starts 146 px above the bottom.
        grid.SetBounds(16, 86, Me.ClientSize.Width - 32, Me.ClientSize.Height - 86 - 196)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)

        ' The button row sits 188 px above the bottom. That leaves a 42 px band before the payment
        ' group for the 34 px buttons.
        Dim yBotones = Me.ClientSize.Height - 196 + 8
        btnTodo.Width = 240
        btnTodo.SetBounds(Me.ClientSize.Width - 16 - btnTodo.Width, yBotones, btnTodo.Width, 34)
        btnTodo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnTodo.Text = Verbo & " todo"
        Me.Controls.Add(btnTodo)
        ' Marking all and clearing are done by rejilla. Its Cambio event then repaints the button
        ' captions.
        AddHandler btnTodo.Click, Sub() rejilla.Todo()
        Dim btnLimpiar As New Button With {.Text = "Limpiar", .Width = 100, .Height = 34}
        btnLimpiar.SetBounds(btnTodo.Left - 108, yBotones, 100, 34)
        btnLimpiar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Me.Controls.Add(btnLimpiar)
        AddHandler btnLimpiar.Click, Sub() rejilla.Limpiar()
        lblTotal.SetBounds(16, yBotones, btnLimpiar.Left - 24, 34)
        lblTotal.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(lblTotal)
        Dim btnArriba = Navegacion.BotonDentro(Me)
        btnArriba.SetBounds(16, yBotones + 1, btnArriba.Width, btnArriba.Height)
        btnArriba.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Me.Controls.Add(btnArriba)
        ' When the navigation button appears over the total label, the label moves right of it and
        ' keeps its right edge, with a minimum width of 120. For example, Left 16 and Right 800
        ' with the button ending at 56 become Left 68 and Width 732.
        AddHandler btnArriba.VisibleChanged,
            Sub()
                If btnArriba.Visible AndAlso lblTotal.Left <= btnArriba.Left Then
                    Dim totalRight = lblTotal.Right
                    lblTotal.Left = btnArriba.Right + 12
                    lblTotal.Width = Math.Max(120, totalRight - lblTotal.Left)
                End If
            End Sub
        AddHandler rejilla.Cambio, Sub() PintarBotones()

        Dim pie As New GroupBox With {.Text = If(esProveedor, "Pago", "Cobro")}
        pie.SetBounds(16, Me.ClientSize.Height - 146, Me.ClientSize.Width - 32, 134)
        pie.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(pie)

        ' The captured amount is read by rejilla (ImporteCapturado) and checked against the
        ' applied total in Registrar.
        UiHelpers.AgregarCampo(pie, "Importe", 14, 30, txtImporte, 180, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        ' Cuadro de captura del importe alto y fuerte, para que se vea y se escriba de corrido.
        txtImporte.Height = 34
        ' x is the left edge of the second column of fields.
        Dim x = 330
        If Not esProveedor Then
            UiHelpers.AgregarCampo(pie, "Forma de pago", x, 28, cboFormaPago, 220, 24, UiHelpers.AnchoLabelEstandar, Nothing)
            ' A change of payment form rebuilds the repository list, because cash offers only the
            ' user's own box.
            AddHandler cboFormaPago.SelectedIndexChanged, Sub() AlternarRepositorio()
            Dim btnFormaNueva = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar forma de pago nueva")
            btnFormaNueva.Location = New Point(cboFormaPago.Right + 4, cboFormaPago.Top)
            btnFormaNueva.Size = New Size(26, cboFormaPago.Height)
            pie.Controls.Add(btnFormaNueva)
            ' The quick-add button opens the payment-form catalog and reloads the combo with
            ' CargarFormasPago afterwards.
            modAltaRapidaCombo.VincularAltaRapida(btnFormaNueva, cboFormaPago, "posFormasPago",
                                                  Function() CatalogoSimpleForm.Para("cat_formas_pago", False), AddressOf CargarFormasPago)
        End If
        ' Providers have no payment-form row, so the repository field moves up into the first row.
        Dim y = If(esProveedor, 28, 66)
        UiHelpers.AgregarCampo(pie, If(esProveedor, "Sale de", "Entra a"), x, y, cboRepositorio, 240, 24, UiHelpers.AnchoLabelEstandar, lblRepositorio)
        btnNuevoRepositorio = modAltaRapidaCombo.CrearBotonAltaRapida("Agregar repositorio financiero nuevo")
        btnNuevoRepositorio.Location = New Point(cboRepositorio.Right + 4, cboRepositorio.Top)
        btnNuevoRepositorio.Size = New Size(26, cboRepositorio.Height)
        pie.Controls.Add(btnNuevoRepositorio)
        ' After a quick-add, CargarRepositorios reloads the list and rebuilds the combo.
        modAltaRapidaCombo.VincularAltaRapida(btnNuevoRepositorio, cboRepositorio, "tesRepositorios",
                                              Function() New RepositoriosFinancierosForm(), AddressOf CargarRepositorios)
        ' The register caption depends on whether the outside-the-system row is selected, so it is
        ' repainted on every change.
        AddHandler cboRepositorio.SelectedIndexChanged, Sub() PintarBotones()

        UiHelpers.AgregarCampo(pie, If(esProveedor, "Concepto", "Referencia"), 14, 84, txtReferencia, 200, 24, UiHelpers.AnchoLabelEstandar, Nothing)

        btnRegistrar.Text = If(esProveedor, "Registrar pago", "Registrar cobro")
        btnRegistrar.Width = 240
        btnRegistrar.Location = New Point(pie.Width - btnRegistrar.Width - 14, 26)
        btnRegistrar.Height = 52
        btnRegistrar.Anchor = AnchorStyles.Right Or AnchorStyles.Top
        btnRegistrar.BackColor = Color.FromArgb(39, 174, 96)
        btnRegistrar.ForeColor = Color.White
        pie.Controls.Add(btnRegistrar)
        AddHandler btnRegistrar.Click, AddressOf Registrar
        btnDescartar.SetBounds(btnRegistrar.Left, btnRegistrar.Bottom + 6, btnRegistrar.Width, 34)
        btnDescartar.Font = New System.Drawing.Font("Segoe UI", 9.0!, FontStyle.Regular)
        btnDescartar.Anchor = AnchorStyles.Right Or AnchorStyles.Top
        btnDescartar.Visible = Sesion.TienePermiso(If(esProveedor, "cxpAjusteSaldo", "cxcAjusteSaldo"))
        pie.Controls.Add(btnDescartar)
        AddHandler btnDescartar.Click, AddressOf Descartar
        ' Final anchoring: the register and discard block follows the bottom-right corner of the
        ' payment group. AcomodarPie then sets its actual bounds.
        btnRegistrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnDescartar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ' Recomputed on every resize of the payment group and once now, so the first layout
        ' already follows the same rules.
        AddHandler pie.Resize, Sub() AcomodarPie(pie)
        AcomodarPie(pie)
        AddHandler Me.KeyDown, Sub(s, e)
                                   ' KeyPreview lets the form see F9 first. The search is skipped
                                   ' while a grid cell is being edited, and SuppressKeyPress keeps
                                   ' the key from reaching the focused control.
                                   If e.KeyCode = Keys.F9 AndAlso Not grid.IsCurrentCellInEditMode Then
                                       e.SuppressKeyPress = True
                                       selector.Buscar(Me)
                                   End If
                               End Sub

        ' First paint with an empty rejilla leaves registering and discarding disabled.
        PintarBotones()
    End Sub

    Private Sub AcomodarPie(grp As GroupBox)
        ' El bloque derecho de botones (registrar + descartar) se ensancha hasta 240 cuando la
        ' ventana es ancha, sin quitarle a los campos su espacio minimo. Por la misma razon cada
        ' selector se angosta hasta donde le cabe antes de los botones.
        Dim x0 = cboRepositorio.Left
        ' The button width is clamped to 150..240 after reserving the margins, 30 px for a
        ' quick-add button and 140 px for the combo. With x0 460, a 1000 px group gives 346,
        ' clamped to 240; an 800 px group gives 146, raised to 150.
        Dim wBtn = Math.Max(150, Math.Min(240, grp.Width - 14 - 10 - 30 - x0 - 140))
        btnRegistrar.SetBounds(grp.Width - wBtn - 14, 26, wBtn, 52)
        btnDescartar.SetBounds(btnRegistrar.Left, btnRegistrar.Bottom + 6, wBtn, 34)
        ' The space left for a combo before the buttons. For a 1000 px group, the button starts at
        ' 746, so the room is 746 - 40 - 460 = 246.
        Dim cupo = btnRegistrar.Left - 10 - 30 - x0
        For Each t In {Tuple.Create(cboFormaPago, 220), Tuple.Create(cboRepositorio, 240)}
            ' Each combo shrinks to fit the room but never below 90 or above its designed width.
            ' The Parent check skips the payment-form combo, which is never added for providers.
            If t.Item1.Parent Is grp Then t.Item1.Width = Math.Max(90, Math.Min(t.Item2, cupo))
        Next
        ' Quick-add buttons are found by their "+" text or their 26 px width. A button whose top
        ' is within 4 px of the payment-form combo follows that combo; any other follows the
        ' repository combo.
        For Each b In grp.Controls.OfType(Of Button)().Where(Function(x) x.Text = "+" OrElse x.Width = 26)
            Dim cb = If(Math.Abs(b.Top - cboFormaPago.Top) < 4 AndAlso cboFormaPago.Parent Is grp, cboFormaPago, cboRepositorio)
            b.Left = cb.Right + 4
        Next
    End Sub

    Private Sub PintarBotones()
        ' Shows the full open balance next to the caption. The button is disabled when no
        ' documents are loaded.
        btnTodo.Text = Verbo & " todo  " & FormatoPos.MonedaConSigno(rejilla.SaldoTotal)
        btnTodo.Enabled = rejilla.Documentos > 0
        Dim total = rejilla.TotalAplicado
        ' Si el cobro/pago se va a dejar hecho fuera del sistema, el boton lo avisa antes de registrar.
        btnRegistrar.Text = If(esProveedor, "Registrar pago", "Registrar cobro") &
            If(EsFueraDelSistema(), " hecho fuera", "") &
            If(total > 0, Environment.NewLine & FormatoPos.MonedaConSigno(total), "")
        ' Registering and discarding both require a positive applied total.
        btnRegistrar.Enabled = total > 0
        btnDescartar.Text = "Descartar sin dinero" & If(total > 0, "  " & FormatoPos.MonedaConSigno(total), "")
        btnDescartar.Enabled = total > 0
    End Sub

    ''' <summary>
    ''' Ajuste de saldo: cierra las deudas marcadas SIN mover dinero (no entra ni sale nada de
    ''' ninguna caja o banco) y deja su motivo. Se deshace desde el estado de cuenta.
    ''' </summary>
    Private Sub Descartar(sender As Object, e As EventArgs)
        ' Commits the cell being typed so that rejilla's applications and total include it.
        grid.EndEdit()
        If Not selector.HayElegido Then
            MessageBox.Show("Elige " & If(esProveedor, "un proveedor", "un cliente") & " (F9).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim aplicaciones = rejilla.Aplicaciones()
        Dim total = rejilla.TotalAplicado
        ' Nothing marked, or a non-positive total, stops here before any dialog.
        If aplicaciones.Count = 0 OrElse total <= 0 Then
            MessageBox.Show("Marca los documentos que se descartan.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim nota = txtReferencia.Text.Trim()
        ' An empty motive means the dialog was closed without choosing, so nothing is sent.
        Dim motivo = PedirMotivoDescarte(total, aplicaciones.Count, nota)
        If motivo = "" Then Return
        ' The free-text reference is appended to the chosen motive, for example "Incobrable: "
        ' followed by the note.
        Dim detalle = motivo & If(nota <> "", ": " & nota, "")
        Try
            Cursor = Cursors.WaitCursor
            ' The balances are closed on the server. The count of the returned list is reported as
            ' the number of documents.
            Dim versiones = ClienteApi.RegistrarAjusteSaldoLote(esProveedor, selector.Id,
                Sesion.SucursalPrincipalID, Sesion.UsuarioActualID, aplicaciones, detalle)
            Cursor = Cursors.Default
            MessageBox.Show("Listo: se descartaron " & FormatoPos.MonedaConSigno(total) & " en " & versiones.Count &
                            " documento(s) de " & selector.Nombre & "." & Environment.NewLine &
                            "Motivo: " & detalle & Environment.NewLine & Environment.NewLine &
                            "No entró ni salió dinero de ninguna caja o banco. Se deshace desde el estado de cuenta (desaplicar).",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtReferencia.Clear()
            ' Reloads so the closed documents leave the grid. On failure the grid is kept as it
            ' was and only the error is shown.
            CargarDocumentos()
        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Pide el motivo del descarte con dos botones (mas "Otro" si trajo texto libre).</summary>
    Private Function PedirMotivoDescarte(total As Decimal, documentos As Integer, nota As String) As String
        ' Stays empty if the dialog is closed with its close box. Only a button click sets it.
        Dim motivo As String = ""
        Using frm As New Form With {.Text = "Descartar sin dinero", .FormBorderStyle = FormBorderStyle.FixedDialog,
                                    .StartPosition = FormStartPosition.CenterParent, .MaximizeBox = False,
                                    .MinimizeBox = False, .ShowInTaskbar = False, .ClientSize = New Size(620, 250)}
            Dim lbl As New Label With {.AutoSize = False, .Location = New Point(16, 14),
                .Size = New Size(588, 120), .Font = New Font("Segoe UI", 10.5F),
                .Text = "Se van a descartar " & FormatoPos.MonedaConSigno(total) & " en " & documentos &
                        " documento(s) de " & selector.Nombre & "." & Environment.NewLine & Environment.NewLine &
                        "NO entra ni sale dinero de ninguna caja o banco: solo se baja " &
                        If(esProveedor, "lo que se le debe.", "lo que debe.") & Environment.NewLine &
                        Environment.NewLine & "¿Por qué se descarta?"}
            frm.Controls.Add(lbl)
            ' Each option pairs the button caption with the motive text that is stored.
            Dim opciones As New List(Of Tuple(Of String, String)) From {
                Tuple.Create(If(esProveedor, "Pago incobrable / no se pagará", "Cuenta incobrable"),
                             If(esProveedor, "No se pagara", "Incobrable")),
                Tuple.Create("Compensación" & Environment.NewLine & "(también es " &
                             If(esProveedor, "cliente)", "proveedor)"), "Compensacion cliente-proveedor")}
            If nota <> "" Then
                ' "Otro" appears only when a reference was typed. Its caption cuts the note at 24
                ' characters, and the stored motive is "Ajuste"; Descartar appends the full note
                ' itself.
                opciones.Add(Tuple.Create("Otro: " & If(nota.Length > 24, nota.Substring(0, 24) & "…", nota), "Ajuste"))
            End If
            ' Integer division splits 588 px among the buttons with 10 px gaps: two options give
            ' 289 each, three give 189 each.
            Dim ancho As Integer = (588 - 10 * (opciones.Count - 1)) \ opciones.Count
            For i = 0 To opciones.Count - 1
                Dim op = opciones(i)
                ' Buttons start at 16 + i*(width+10). With three options they start at 16, 215 and
                ' 414, the last ending at 603 inside the 620 px dialog.
                Dim b As New Button With {.Text = op.Item1, .Location = New Point(16 + i * (ancho + 10), 150),
                    .Size = New Size(ancho, 64), .Font = New Font("Segoe UI", 10.0!, FontStyle.Bold)}
                ' op is declared inside the loop, so each handler captures its own option.
                AddHandler b.Click, Sub()
                                        motivo = op.Item2
                                        frm.Close()
                                    End Sub
                frm.Controls.Add(b)
            Next
            TemaVisual.AplicarTema(frm)
            frm.ShowDialog(Me)
        End Using
        Return motivo
    End Function

    Private Sub CargarDocumentos()
        ' Without a chosen person the grid is left untouched.
        If Not selector.HayElegido Then Return
        Dim lista As List(Of DocumentoAbiertoDTO)
        Try
            lista = If(esProveedor, ClienteApi.ObtenerDocumentosAbiertosProveedor(selector.Id),
                                    ClienteApi.ObtenerDocumentosAbiertosCliente(selector.Id))
        Catch ex As Exception
            ' On failure the grid and the debt label are emptied, so documents of a previously
            ' chosen person cannot be applied by mistake.
            rejilla.Cargar(New List(Of DocumentoAbiertoDTO)(), Nothing)
            lblDeuda.Text = ""
            PintarBotones()
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The pre-marked ids are applied once and then dropped.
        rejilla.Cargar(lista, marcarAlCargar)
        marcarAlCargar = Nothing
        ConteoGrid.FijarSustantivo(grid, "documentos abiertos")
        lblDeuda.Text = "Debe " & FormatoPos.MonedaConSigno(rejilla.SaldoTotal) & " en " & lista.Count & " documento(s)" &
                        If(rejilla.SaldoVencido > 0, "   ·   vencido " & FormatoPos.MonedaConSigno(rejilla.SaldoVencido), "")
        ' The label turns red whenever any overdue balance exists.
        lblDeuda.ForeColor = If(rejilla.SaldoVencido > 0, Color.Firebrick, SystemColors.ControlText)
        ' An empty list overrides the debt text with a plain "owes nothing" message.
        If lista.Count = 0 Then lblDeuda.Text = If(esProveedor, "No se le debe nada", "No debe nada")
        PintarBotones()
    End Sub

    Private Sub AbrirEstadoCuenta()
        If esProveedor Then
            ' The statement opens on the chosen person if there is one, otherwise with no person.
            SesionUI.AbrirFormularioConPermiso("cxpEstadoCuenta", New EstadoCuentaProveedorForm(If(selector.HayElegido, CType(selector.Id, Integer?), Nothing)), Me.MdiParent)
        Else
            SesionUI.AbrirFormularioConPermiso("cxcEstadoCuenta", New EstadoCuentaClienteForm(If(selector.HayElegido, CType(selector.Id, Integer?), Nothing)), Me.MdiParent)
        End If
    End Sub

    Private Sub CargarFormasPago()
        ' EsEfectivo reads the "codigo" column of the selected row, besides the nombre and id
        ' shown here.
        Dim formas = ClienteApi.ObtenerFormasPagoContadoParaCombo()
        cboFormaPago.DataSource = formas
        cboFormaPago.DisplayMember = "nombre"
        cboFormaPago.ValueMember = "id"
    End Sub

    ''' <summary>
    ''' Trae los repositorios financieros activos. El combo propiamente se arma segun la forma de
    ''' pago (AlternarRepositorio).
    ''' </summary>
    Private Sub CargarRepositorios()
        ' Kept in memory so AlternarRepositorio can rebuild the combo on each payment-form change
        ' without asking the server again.
        repositorios = ClienteApi.ObtenerRepositoriosParaCombo()
        AlternarRepositorio()
    End Sub

    ''' <summary>El escape "fuera del sistema" se enciende por permiso especifico de cada familia.</summary>
    Private Function PuedeFueraDelSistema() As Boolean
        Return Sesion.TienePermiso(If(esProveedor, "cxpPagoFuera", "cxcCobroFuera"))
    End Function

    Private Function EsFueraDelSistema() As Boolean
        Dim valor As Integer
        ' A null selection counts as not outside. The value is compared as text because the id
        ' column takes the repositories' type.
        Return cboRepositorio.SelectedValue IsNot Nothing AndAlso
               Integer.TryParse(cboRepositorio.SelectedValue.ToString(), valor) AndAlso
               valor = IdFueraDelSistema
    End Function

    ''' <summary>Indica si la forma de pago elegida es efectivo (codigo EFE); nunca en pagos a proveedor.</summary>
    Private Function EsEfectivo() As Boolean
        If esProveedor Then Return False
        ' If the bound item is not a DataRowView, TryCast gives Nothing and the answer is False.
        Dim row = TryCast(cboFormaPago.SelectedItem, DataRowView)
        Return row IsNot Nothing AndAlso row("codigo").ToString() = "EFE"
    End Function

    Private Sub AlternarRepositorio()
        ' The payment-form combo can change before repositories are loaded. Until then there is
        ' nothing to build.
        If repositorios Is Nothing Then Return
        Dim paraEfectivo = EsEfectivo()
        Dim puedeFuera = PuedeFueraDelSistema()
        ' The previous selection is remembered to restore it in the rebuilt list.
        Dim actual = cboRepositorio.SelectedValue
        Dim fuente As New DataTable()
        ' The id column copies the repositories' id type, or Integer if they have none, so real
        ' rows and the two special ids fit in one column.
        fuente.Columns.Add("id", If(repositorios.Columns.Contains("id"),
                                    repositorios.Columns("id").DataType, GetType(Integer)))
        fuente.Columns.Add("etiqueta", GetType(String))
        If paraEfectivo Then
            ' In cash only the user's own box is offered; real repositories are left out.
            fuente.Rows.Add(IdTuCaja, "Tu caja")
        Else
            For Each row As DataRow In repositorios.Rows
                fuente.Rows.Add(row("id"), row("etiqueta"))
            Next
        End If
        ' The outside-the-system row is added in every mode, but only with the family's
        ' permission.
        If puedeFuera Then
            ' EsFueraDelSistema compares against this id.
            fuente.Rows.Add(IdFueraDelSistema, If(esProveedor, "Fuera del sistema (ya se pagó)", "Fuera del sistema (ya se cobró)"))
        End If
        cboRepositorio.DataSource = fuente
        cboRepositorio.DisplayMember = "etiqueta"
        cboRepositorio.ValueMember = "id"
        cboRepositorio.DropDownWidth = Math.Max(cboRepositorio.Width, 300)
        ' The old selection is restored by comparing ids as text. If it no longer exists, for
        ' example a bank after switching to cash, the combo keeps whatever selection the new
        ' binding gave it.
        If actual IsNot Nothing Then
            For i = 0 To fuente.Rows.Count - 1
                If fuente.Rows(i)("id").ToString() = actual.ToString() Then
                    cboRepositorio.SelectedIndex = i
                    Exit For
                End If
            Next
        End If
        ' En efectivo y sin permiso de fuera del sistema solo queda la caja propia: se oculta el control.
        Dim visible = (Not paraEfectivo) OrElse puedeFuera
        cboRepositorio.Visible = visible
        If lblRepositorio IsNot Nothing Then lblRepositorio.Visible = visible
        ' The new-repository button is also hidden in cash, where real repositories are not
        ' offered.
        If btnNuevoRepositorio IsNot Nothing Then btnNuevoRepositorio.Visible = visible AndAlso Not paraEfectivo
        PintarBotones()
    End Sub

    Private Sub Registrar(sender As Object, e As EventArgs)
        ' Commits the cell being edited before any check reads rejilla.
        grid.EndEdit()
        If Not selector.HayElegido Then
            MessageBox.Show("Elige " & If(esProveedor, "un proveedor", "un cliente") & " (F9).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Un documento no debe quedar con saldo menor a un peso: se ofrece liquidarlos por
        ' completo o dejarlos pendientes.
        Dim residuos = rejilla.Residuos()
        If residuos.Count > 0 Then
            Dim lista = String.Join(Environment.NewLine, residuos.Select(Function(x) "  " & x.Item1 & ":  " & FormatoPos.MonedaConSigno(x.Item2)))
            Dim resp = MessageBox.Show("Estos documentos quedarian con un saldo menor a un peso:" &
                Environment.NewLine & lista & Environment.NewLine & Environment.NewLine &
                "¿Los liquido tambien?" & Environment.NewLine &
                "  Si = se incluyen en el " & If(esProveedor, "pago", "cobro") & Environment.NewLine &
                "  No = quedan pendientes",
                Me.Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If resp = DialogResult.Cancel Then Return
            If resp = DialogResult.Yes Then rejilla.CompletarResiduos()
        End If
        Dim aplicaciones = rejilla.Aplicaciones()
        Dim total = rejilla.TotalAplicado
        If aplicaciones.Count = 0 OrElse total <= 0 Then
            MessageBox.Show("Captura el importe o lo que se aplica a cada documento.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Both sides are rounded to cents away from zero. 100.004 against 100.00 passes, while
        ' 100.01 against 100.00 is rejected and the excess is not absorbed.
        If Math.Round(rejilla.ImporteCapturado(), 2, MidpointRounding.AwayFromZero) > Math.Round(total, 2, MidpointRounding.AwayFromZero) Then
            MessageBox.Show("El importe (" & FormatoPos.MonedaConSigno(rejilla.ImporteCapturado()) & ") es mayor que todo lo que se debe (" & FormatoPos.MonedaConSigno(total) & ")." & Environment.NewLine &
                            "Registra el total de la deuda; lo que sobra es un anticipo y se registra en su pantalla.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' In cash the hidden combo still holds the own-box row, so only non-cash movements require
        ' a repository.
        If Not EsEfectivo() AndAlso cboRepositorio.SelectedValue Is Nothing Then
            MessageBox.Show("Elige " & If(esProveedor, "de donde sale el pago.", "a donde entra el cobro."), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not esProveedor AndAlso cboFormaPago.SelectedValue Is Nothing Then
            MessageBox.Show("Elige la forma de pago.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Computed once and used both for the confirmation and for choosing the server call.
        Dim fuera = EsFueraDelSistema()
        If fuera Then
            ' El cobro ya se hizo fuera del sistema: se documenta y queda aplicado, pero el
            ' movimiento no toca ninguna caja ni banco.
            If MessageBox.Show(If(esProveedor, "Pago", "Cobro") & " de " & FormatoPos.MonedaConSigno(total) & " a " & selector.Nombre & " hecho FUERA DEL SISTEMA." &
                Environment.NewLine & Environment.NewLine &
                "Se aplica a los documentos marcados y queda con su folio y su recibo, pero NO " & If(esProveedor, "sale", "entra") & " dinero de ninguna caja ni banco." &
                Environment.NewLine & Environment.NewLine &
                "¿Registrarlo así?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        End If

        Dim codigo = If(esProveedor, "AS0101", "DE0101")
        ' The document type for the family's code goes with the description to the authorization
        ' engine. Without approval nothing is saved.
        Dim tipo = ClienteApi.ObtenerTipoDocumento(codigo)
        Dim descripcion = Me.Text & ": " & selector.Nombre & Environment.NewLine & "Importe: " & FormatoPos.MonedaConSigno(total)
        Dim clavePrivilegio = If(esProveedor, "PAGO_PROVEEDOR", "CXC_COBRO")
        Dim auth = MotorAutorizacionesPos.SolicitarAutorizacion(tipo, codigo, descripcion, Nothing, Nothing, Nothing, Nothing,
                                                                 clavePrivilegio, Sesion.SucursalPrincipalID)
        If Not auth.Autorizado Then Return

        Try
            Dim versionId As Long
            ' The caja id passed to every call comes from the session's main branch id.
            Dim cajaId As Integer = Sesion.SucursalPrincipalID
            ' Provider payments outside the system send no repository and True as the last
            ' argument. Regular provider payments send the selected repository id and False.
            If esProveedor AndAlso fuera Then
                versionId = ClienteApi.RegistrarPagoProveedor(selector.Id, cajaId, Nothing,
                                                              Sesion.UsuarioActualID, aplicaciones, txtReferencia.Text.Trim(), Nothing, Nothing, True)
            ElseIf esProveedor Then
                versionId = ClienteApi.RegistrarPagoProveedor(selector.Id, cajaId, CInt(cboRepositorio.SelectedValue),
                                                              Sesion.UsuarioActualID, aplicaciones, txtReferencia.Text.Trim(), Nothing, Nothing, False)
            Else
                ' Client collections send a single payment of the whole applied total with the
                ' chosen payment form and the reference.
                Dim pagos As New List(Of PagoDTO) From {New PagoDTO With {
                    .FormaPagoId = CInt(cboFormaPago.SelectedValue),
                    .Importe = total,
                    .Referencia = txtReferencia.Text.Trim()}}
                If fuera Then
                    versionId = ClienteApi.RegistrarCobro(selector.Id, cajaId, Sesion.UsuarioActualID, pagos, aplicaciones,
                                                          Nothing, Nothing, Nothing, True)
                ElseIf EsEfectivo() Then
                    ' A cash collection is tied to the user's open cash session. When none is
                    ' found, Nothing is sent as the session id.
                    Dim sesionCaja = ClienteApi.ObtenerSesionAbiertaDelUsuario(cajaId, Sesion.UsuarioActualID)
                    versionId = ClienteApi.RegistrarCobro(selector.Id, cajaId, Sesion.UsuarioActualID, pagos, aplicaciones,
                                                          sesionCaja?.Id, Nothing, Nothing, False)
                Else
                    ' A non-cash collection sends the selected repository instead of a cash
                    ' session.
                    versionId = ClienteApi.RegistrarCobro(selector.Id, cajaId, Sesion.UsuarioActualID, pagos, aplicaciones,
                                                          Nothing, CInt(cboRepositorio.SelectedValue), Nothing, False)
                End If
            End If
            ' Se intenta imprimir el recibo; si no se pudo, el aviso lo dice.
            Dim avisoImpresion = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoReciboCobranza(versionId))
            Dim avisoComplemento As String = ""
            ' The payment-complement reminder is added only for client collections and only when
            ' the electronic invoicing module is licensed.
            If Not esProveedor AndAlso Sesion.ModuloLicenciado("FACT_ELECTRONICA") Then
                ' Los cobros de facturas con CFDI van en un Complemento de Pago: se recuerda aqui,
                ' donde se registran.
                avisoComplemento = Environment.NewLine & Environment.NewLine &
                                   "Si alguna factura ya tenia CFDI, recuerda timbrar su Complemento de Pago desde Fiscal > Complementos de pago pendientes."
            End If
            ' Si se hizo fuera del sistema, el aviso lo recuerda.
            Dim avisoFuera = If(fuera, Environment.NewLine & "Hecho fuera del sistema: no " &
                               If(esProveedor, "salió", "entró") & " dinero de ninguna caja ni banco.", "")
            ' The result message joins the amount with the outside-the-system, complement and
            ' printing notices, and switches to a warning icon when printing reported a problem.
            AvisoDocumentoGuardado.MostrarRecibo(Me, If(esProveedor, "Pago", "Cobro") & " registrado por " & FormatoPos.MonedaConSigno(total) & "." & avisoFuera & avisoComplemento & avisoImpresion, Me.Text,
                If(avisoImpresion = "", MessageBoxIcon.Information, MessageBoxIcon.Warning), versionId)
            txtReferencia.Clear()
            ' Clears the reference and reloads the documents with their new balances. On an error
            ' nothing is cleared and the message is shown.
            CargarDocumentos()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
