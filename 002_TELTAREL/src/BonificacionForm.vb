' Registers a bonificacion, a discount that lowers what a customer or supplier owes on one open
' document without any money changing hands, with the side fixed by the FamiliaCobranza passed to
' the constructor. Picking an entity loads its open documents into deuda and the grid. A document
' is then chosen by double click or F9 search and checked against deuda, which fills
' documentoElegidoId and suggests an amount. Registrar validates the input, asks for confirmation,
' calls ClienteApi.RegistrarBonificacion and tries to print the receipt. It then clears the amount
' and detail and reloads the debt, so a document must be chosen again after every reload.
Option Strict On

''' <summary>
''' Bonificacion: un descuento posterior que sin entrada de dinero baja la
''' deuda de un documento. No regresa mercancia. El documento elegido es el
''' que se esta bonificando (aplicado), no un anticipo.
''' </summary>
Public Class BonificacionForm
    Inherits Form

    ''' <summary>
    ''' Set once in the constructor and sent to RegistrarBonificacion; every
    ''' customer-versus-supplier choice in the form goes through esCliente, which is derived from
    ''' it.
    ''' </summary>
    Private ReadOnly familia As FamiliaCobranza
    ''' <summary>
    ''' Chooses the labels, the entity list, the open-document query (customer or supplier), the
    ''' search forms, the VENTAS/COMPRAS document search and the CXC/CXP concept filter.
    ''' </summary>
    Private ReadOnly esCliente As Boolean

    Private ReadOnly grpDatos As New GroupBox()
    Private ReadOnly cboEntidad As New ComboBox()
    Private ReadOnly txtFolio As New TextBox()
    Private ReadOnly txtImporte As New TextBox()
    Private ReadOnly cboConcepto As New ComboBox()
    Private ReadOnly txtConcepto As New TextBox()

    Private ReadOnly grpDeuda As New GroupBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblResumen As New Label() With {.AutoSize = False, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)}

    ''' <summary>
    ''' Open documents of the selected entity. It starts empty so that the sums and lookups work
    ''' before any entity is chosen. Each reload replaces it, and it is the only list a chosen
    ''' document is checked against.
    ''' </summary>
    Private deuda As New List(Of DocumentoAbiertoDTO)()
    ''' <summary>
    ''' Zero means no document is chosen, and Registrar refuses to continue while it is zero.
    ''' </summary>
    Private documentoElegidoId As Long = 0

    Public Sub New(familiaCobranza As FamiliaCobranza)
        familia = familiaCobranza
        esCliente = (familia = FamiliaCobranza.Cliente)
        Text = If(esCliente, "Bonificacion a cliente", "Bonificacion de proveedor")
        Width = 1500
        Height = 880
        MinimumSize = New Size(1120, 600)
        StartPosition = FormStartPosition.CenterScreen
        ' Construir runs first so the controls and the SelectedIndexChanged handler exist before
        ' CargarEntidades binds the combo; binding can select a first row and so load its debt at
        ' once.
        Construir()
        CargarEntidades()
        CargarConceptos()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    ' El combo de conceptos se llena SIEMPRE del catalogo, segun la familia.
    ' Es solo una capa: la bonificacion se registra con o sin concepto elegido.
    Private Sub CargarConceptos()
        Dim conceptos As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_conceptos_cobranza", True)
        Dim familiaStr As String = If(esCliente, "CXC", "CXP")
        ' For a customer familiaStr is "CXC", so only rows whose familia is AMBAS or CXC are kept,
        ' sorted by nombre.
        Dim filtrados() As DataRow = conceptos.Select("familia = 'AMBAS' OR familia = '" & familiaStr & "'", "nombre")
        ' Each item shows "codigo - nombre" and carries the row's id.
        PoblarCombo(cboConcepto, filtrados, "id", Function(r) r("codigo").ToString() & " - " & r("nombre").ToString())
    End Sub

    ' Combina el texto reutilizable del catalogo con el detalle libre.
    Private Function ConceptoCapturado() As String
        ' Checking SelectedIndex keeps any leftover combo text out when no catalog concept is
        ' chosen.
        Dim delCatalogo As String = If(cboConcepto.SelectedIndex >= 0, cboConcepto.Text, "")
        Dim libre As String = txtConcepto.Text.Trim()
        ' Example: catalog "C1 - Pronto pago" plus detail "factura 10" gives "C1 - Pronto pago --
        ' factura 10"; when only one is filled that one is returned alone, and when neither is
        ' filled the result is an empty string.
        If String.IsNullOrWhiteSpace(libre) Then Return delCatalogo
        If String.IsNullOrWhiteSpace(delCatalogo) Then Return libre
        Return delCatalogo & " -- " & libre
    End Function

    Private Sub Construir()
        grpDatos.Text = "Datos de la bonificacion"
        grpDatos.SetBounds(16, 12, ClientSize.Width - 32, 128)
        grpDatos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpDatos)

        Dim y As Integer = 30

        AgregarCampo(grpDatos, If(esCliente, "Cliente", "Proveedor"), 16, y, cboEntidad, 340, 24, UiHelpers.AnchoLabelEstandar)
        cboEntidad.DropDownStyle = ComboBoxStyle.DropDownList
        ' Any change of entity reloads its debt, which also clears the chosen document and the
        ' folio.
        AddHandler cboEntidad.SelectedIndexChanged, Sub() RecargarDeuda()

        Dim btnEntidad As Button = CrearBotonAltaRapida(If(esCliente, "Agregar cliente nuevo", "Agregar proveedor nuevo"))
        AgregarJuntoA(btnEntidad, cboEntidad)
        btnEntidad.Location = New Point(cboEntidad.Right + 4, cboEntidad.Top)
        btnEntidad.Size = New Size(26, cboEntidad.Height)
        If esCliente Then
            ' The quick-add button opens the entity form and refreshes the combo through
            ' CargarEntidades afterwards.
            VincularAltaRapida(btnEntidad, cboEntidad, "posClientes", Function() New ClientesForm(Nothing), AddressOf CargarEntidades)
        Else
            VincularAltaRapida(btnEntidad, cboEntidad, "posProveedores", Function() New ProveedoresForm(), AddressOf CargarEntidades)
        End If
        AgregarBotonBusqueda(Me, cboEntidad,
                             If(esCliente, "Buscar cliente (F9)", "Buscar proveedor (F9)"),
                             Function() If(esCliente,
                                         CType(New BuscarClienteForm("", Sesion.EmpresaActivaId), Form),
                                         CType(New BuscarProveedorForm("", Sesion.EmpresaActivaId), Form)),
                             AddressOf SeleccionarEntidadBuscada,
                             btnEntidad)

        AgregarCampo(grpDatos, "Documento", 525, y, txtFolio, 150, 24, UiHelpers.AnchoLabelEstandar)
        ' The search is limited to VENTAS for customers and COMPRAS for suppliers. The picked id
        ' still goes through SeleccionarDocumento, which rejects any id that is not in deuda.
        AgregarBotonBusquedaDocumento(Me, txtFolio, "Buscar documento a bonificar (F9)",
                                      Function() New BuscarDocumentoForm(If(esCliente, "VENTAS", "COMPRAS"), txtFolio.Text, Nothing),
                                      AddressOf SeleccionarDocumento, Nothing)

        AgregarCampo(grpDatos, "Importe", 815, y, txtImporte, 120, 24, UiHelpers.AnchoLabelCompacto)
        txtImporte.TextAlign = HorizontalAlignment.Right

        y += 38

        ' Concepto: del catalogo + detalle libre.
        AgregarCampo(grpDatos, "Concepto", 16, y, cboConcepto, 340, 24, UiHelpers.AnchoLabelEstandar)
        cboConcepto.DropDownStyle = ComboBoxStyle.DropDownList
        AgregarCampo(grpDatos, "Detalle", 500, y, txtConcepto, 400, 24, UiHelpers.AnchoLabelCompacto)

        Dim btnRegistrar As New Button() With {.Text = "Registrar bonificacion", .Width = 190, .Height = 32}
        btnRegistrar.Location = New Point(grpDatos.Width - 210, 30)
        btnRegistrar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRegistrar.BackColor = Color.FromArgb(39, 174, 96)
        btnRegistrar.ForeColor = Color.White
        AddHandler btnRegistrar.Click, AddressOf Registrar
        grpDatos.Controls.Add(btnRegistrar)

        grpDeuda.Text = If(esCliente, "Documentos por cobrar (doble clic para elegir)", "Documentos por pagar (doble clic para elegir)")
        ' The debt group fills the space from y=152 down to 62 px above the bottom, and that strip
        ' is left for lblResumen.
        grpDeuda.SetBounds(16, 152, ClientSize.Width - 32, ClientSize.Height - 152 - 62)
        grpDeuda.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpDeuda)

        grid.SetBounds(12, 24, grpDeuda.Width - 24, grpDeuda.Height - 36)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' A read-only grid with single, full-row selection means a double click always names
        ' exactly one document row.
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        AddHandler grid.CellDoubleClick, AddressOf ElegirDeGrid
        grpDeuda.Controls.Add(grid)

        lblResumen.SetBounds(16, ClientSize.Height - 52, ClientSize.Width - 32, 44)
        lblResumen.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.Add(lblResumen)
    End Sub

    ' F9 trajo una entidad. Si no esta en la lista (inactiva o de otra
    ' empresa), avisa.
    Private Sub SeleccionarEntidadBuscada(entidadId As Integer)
        If entidadId <= 0 Then Return
        ' If the id is not among the bound rows, the combo does not end up holding it, so the
        ' check right after the assignment detects that case.
        cboEntidad.SelectedValue = entidadId
        If cboEntidad.SelectedValue Is Nothing OrElse Convert.ToInt32(cboEntidad.SelectedValue) <> entidadId Then
            MessageBox.Show(If(esCliente, "Ese cliente", "Ese proveedor") & " no esta en la lista (puede estar inactivo o ser de otra empresa).",
                         Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub CargarEntidades()
        Dim tabla As DataTable = If(esCliente, ClienteApi.ObtenerClientesParaCombo(), ClienteApi.ObtenerProveedoresParaCombo())
        ' DisplayMember and ValueMember are set before DataSource so the first bound item already
        ' shows nombre and yields id.
        cboEntidad.DisplayMember = "nombre"
        cboEntidad.ValueMember = "id"
        cboEntidad.DataSource = tabla
    End Sub

    Private Function EntidadSeleccionada() As Integer?
        ' Both an empty selection and a DBNull value come back as Nothing, and every caller stops
        ' in that case.
        If cboEntidad.SelectedValue Is Nothing OrElse IsDBNull(cboEntidad.SelectedValue) Then Return Nothing
        Return CInt(cboEntidad.SelectedValue)
    End Function

    Private Sub RecargarDeuda()
        Dim entidadId As Integer? = EntidadSeleccionada()
        ' With no entity the previous deuda, grid and chosen document are left untouched.
        If Not entidadId.HasValue Then Return

        ' If loading fails, deuda, the grid and the chosen document are cleared.
        Try
            deuda = If(esCliente,
                       ClienteApi.ObtenerDocumentosAbiertosCliente(entidadId.Value),
                       ClienteApi.ObtenerDocumentosAbiertosProveedor(entidadId.Value))
        Catch ex As Exception
            deuda = New List(Of DocumentoAbiertoDTO)()
            grid.DataSource = Nothing
            documentoElegidoId = 0
            txtFolio.Clear()
            ActualizarResumen()
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The DTOs are copied into a table so the grid can bind to them; the hidden id column is
        ' what ElegirDeGrid reads back.
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Long))
        tabla.Columns.Add("folio", GetType(String))
        tabla.Columns.Add("fecha", GetType(DateTime))
        tabla.Columns.Add("total", GetType(Decimal))
        tabla.Columns.Add("saldo", GetType(Decimal))
        For Each d As DocumentoAbiertoDTO In deuda
            tabla.Rows.Add(d.DocumentoId, d.Folio, d.Fecha, d.Total, d.Saldo)
        Next

        grid.DataSource = tabla
        grid.Columns("id").Visible = False
        grid.Columns("folio").HeaderText = "Folio"
        grid.Columns("folio").Width = 220
        grid.Columns("fecha").HeaderText = "Fecha"
        grid.Columns("fecha").Width = 100
        grid.Columns("total").HeaderText = "Total"
        grid.Columns("total").Width = 120
        grid.Columns("saldo").HeaderText = "Saldo pendiente"
        grid.Columns("saldo").Width = 140

        For Each col As String In {"total", "saldo"}
            grid.Columns(col).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
            grid.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next

        ' The chosen document is reset after every successful load, including the reload after
        ' Registrar, so an id from another entity or an outdated saldo is never reused.
        documentoElegidoId = 0
        txtFolio.Clear()
        ActualizarResumen()
    End Sub

    Private Sub ElegirDeGrid(sender As Object, e As DataGridViewCellEventArgs)
        ' Row index -1 is the header row, and a double click there is ignored.
        If e.RowIndex < 0 Then Return
        SeleccionarDocumento(Convert.ToInt64(grid.Rows(e.RowIndex).Cells("id").Value))
    End Sub

    Private Sub SeleccionarDocumento(documentoId As Long)
        ' El documento a bonificar debe ser una deuda viva de ESTA contraparte.
        Dim documento As DocumentoAbiertoDTO = deuda.FirstOrDefault(Function(d) d.DocumentoId = documentoId)
        ' The lookup only searches deuda, so a document found by F9 that belongs to another entity
        ' or has no open saldo is rejected here.
        If documento Is Nothing Then
            MessageBox.Show("Ese documento no esta en la lista de deuda viva de " & cboEntidad.Text & ". " &
                         "Solo se puede bonificar un documento con saldo pendiente de esa contraparte.",
                         Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        documentoElegidoId = documentoId
        txtFolio.Text = documento.Folio

        ' Sugiere bonificar el saldo completo; el cajero lo puede ajustar.
        If String.IsNullOrWhiteSpace(txtImporte.Text) Then
            txtImporte.Text = documento.Saldo.ToString("0.##")
        End If

        ActualizarResumen()
    End Sub

    Private Sub ActualizarResumen()
        ' The total is zero when deuda is empty.
        Dim totalAbierto As Decimal = deuda.Sum(Function(d) d.Saldo)
        ' With documentoElegidoId at 0 no DTO matches, so the label shows the prompt to choose a
        ' document.
        Dim elegido As DocumentoAbiertoDTO = deuda.FirstOrDefault(Function(d) d.DocumentoId = documentoElegidoId)
        lblResumen.Text = "Deuda viva: $" & FormatoPos.Moneda(totalAbierto) & "   -   " &
                          If(elegido Is Nothing,
                             "Sin documento elegido: elige uno del grid o tecléalo con F9.",
                             "A bonificar: " & elegido.Folio & " (saldo $" & FormatoPos.Moneda(elegido.Saldo) & ")")
    End Sub

    Private Sub Registrar(sender As Object, e As EventArgs)
        Dim entidadId As Integer? = EntidadSeleccionada()
        If Not entidadId.HasValue Then
            MessageBox.Show("Selecciona " & If(esCliente, "un cliente", "un proveedor") & ".", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If documentoElegidoId = 0 Then
            MessageBox.Show("Elige el documento a bonificar (doble clic en el grid o F9 en el campo Documento).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim importe As Decimal
        ' TryParse uses the current culture, and the check rejects empty text, non-numeric text,
        ' zero and negative amounts.
        If Not Decimal.TryParse(txtImporte.Text, importe) OrElse importe <= 0 Then
            MessageBox.Show("Captura un importe valido mayor a cero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim elegido As DocumentoAbiertoDTO = deuda.FirstOrDefault(Function(d) d.DocumentoId = documentoElegidoId)
        ' Button2 (No) is the default button, so pressing Enter cancels rather than registers.
        If MessageBox.Show("Bonificar $" & FormatoPos.Moneda(importe) & " al documento " & If(elegido Is Nothing, documentoElegidoId.ToString(), elegido.Folio) & Environment.NewLine &
                        If(esCliente, "Cliente: ", "Proveedor: ") & cboEntidad.Text & Environment.NewLine &
                        Environment.NewLine &
                        "Baja la deuda sin que entre dinero. No regresa mercancia.",
                        Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Dim cobroId As Long
        Try
            ' The returned id is what the receipt text is built from; on an exception the message
            ' is shown and the form keeps its input for another try.
            cobroId = ClienteApi.RegistrarBonificacion(familia, entidadId.Value, Sesion.SucursalPrincipalID,
                                                       Sesion.UsuarioActualID, documentoElegidoId, importe,
                                                       ConceptoCapturado())
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' The receipt text is only built inside the lambda passed to IntentarImprimir. A non-empty
        ' return is shown as a warning after the success text, and an empty return shows nothing.
        Dim msgTicket As String = TicketPos.IntentarImprimir(
            Function() ClienteApi.ConstruirTextoReciboCobranza(cobroId))
        If msgTicket <> "" Then
            MessageBox.Show("Bonificacion registrada." & msgTicket, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        ' The amount and detail are cleared while the concept combo keeps its choice. The reload
        ' then brings back updated saldos and resets the chosen document.
        txtImporte.Clear()
        txtConcepto.Clear()
        RecargarDeuda()
    End Sub

End Class
