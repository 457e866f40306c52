''' <summary>
''' Estado de cuenta de un cliente o de un proveedor: el historial de sus documentos con lo aplicado
''' y el saldo (GET /api/cobranza/estado-cuenta) y, en otra pestana, los documentos que siguen
''' abiertos. Un renglon elegido se imprime en carta; un cobro o pago reimprime ademas su ticket.
''' EstadoCuentaClienteForm y EstadoCuentaProveedorForm solo fijan la familia.
''' </summary>
Public Class EstadoCuentaTerceroForm
    Inherits Form

    ''' <summary>
    ''' esProveedor chooses between the proveedor and cliente API calls. familia is its equivalent
    ''' value for the estado-de-cuenta call.
    ''' </summary>
    Private ReadOnly esProveedor As Boolean
    Private ReadOnly familia As FamiliaCobranza
    Private ReadOnly cboEntidad As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly chkSoloConSaldo As New CheckBox With {.Text = "Solo con saldo", .AutoSize = True}
    Private ReadOnly txtBuscar As New TextBox
    Private ReadOnly tabs As New TabControl
    Private ReadOnly gridHistorial As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly gridAbiertos As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly btnCarta As New Button With {.Text = "Imprimir carta", .Width = 150, .Height = 32, .Enabled = False}
    Private ReadOnly btnTicket As New Button With {.Text = "Reimprimir ticket", .Width = 150, .Height = 32, .Enabled = False}
    ''' <summary>
    ''' lblResumen shows either the balance summary or any error. Each outcome sets its colour
    ''' explicitly.
    ''' </summary>
    Private ReadOnly lblResumen As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 10.5!, FontStyle.Bold)}

    Public Sub New(esProveedor As Boolean, Optional entidadId As Integer? = Nothing)
        Me.esProveedor = esProveedor
        familia = If(esProveedor, FamiliaCobranza.Proveedor, FamiliaCobranza.Cliente)
        Text = If(esProveedor, "Estado de cuenta de proveedor", "Estado de cuenta de cliente")
        Width = 1200
        Height = 720
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, If(esProveedor, "Proveedor", "Cliente"), 16, 16, cboEntidad, 360, 24, 80)
        UiHelpers.AgregarCampo(Me, "Buscar", 480, 16, txtBuscar, 200, 24, 60)
        chkSoloConSaldo.Location = New Point(760, 18)
        ' The tabs leave 54 px above for the filters and 56 px below for the summary and buttons.
        ' Anchoring on all four sides keeps those margins when the form is resized.
        tabs.SetBounds(16, 54, ClientSize.Width - 32, ClientSize.Height - 54 - 56)
        tabs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim pagHistorial As New TabPage("Historial")
        Dim pagAbiertos As New TabPage("Documentos abiertos")
        gridHistorial.Dock = DockStyle.Fill
        gridAbiertos.Dock = DockStyle.Fill
        pagHistorial.Controls.Add(gridHistorial)
        pagAbiertos.Controls.Add(gridAbiertos)
        tabs.TabPages.AddRange({pagHistorial, pagAbiertos})
        ' The label width leaves 380 px on the right for the two 150 px buttons, the 8 px gap
        ' between them and the 16 px margin.
        lblResumen.SetBounds(16, ClientSize.Height - 44, ClientSize.Width - 380, 32)
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' The buttons are laid out from the right edge: the ticket button sits 16 px in, and the
        ' carta button sits 8 px to its left.
        btnTicket.Location = New Point(ClientSize.Width - 16 - btnTicket.Width, ClientSize.Height - 44)
        btnCarta.Location = New Point(btnTicket.Left - 8 - btnCarta.Width, ClientSize.Height - 44)
        btnTicket.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnCarta.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange({chkSoloConSaldo, tabs, lblResumen, btnCarta, btnTicket})

        ' The entity list is loaded before the handlers are attached, so preselecting entidadId
        ' does not start a query. The first query runs on Shown.
        CargarEntidades(entidadId)
        AddHandler cboEntidad.SelectedIndexChanged, Sub() Cargar()
        AddHandler chkSoloConSaldo.CheckedChanged, Sub() Cargar()
        AddHandler txtBuscar.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then Cargar()
        AddHandler gridHistorial.SelectionChanged, Sub() PintarBotones()
        AddHandler btnCarta.Click, AddressOf ImprimirCarta
        AddHandler btnTicket.Click, AddressOf ReimprimirTicket
        TemaVisual.AplicarTema(Me)
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub CargarEntidades(entidadId As Integer?)
        Try
            Dim tabla = If(esProveedor, ClienteApi.ObtenerProveedoresParaCombo(), ClienteApi.ObtenerClientesParaCombo())
            cboEntidad.DisplayMember = "nombre"
            cboEntidad.ValueMember = "id"
            cboEntidad.DataSource = tabla
            ' Binding a data source selects its first item. Resetting the index to -1 starts with
            ' no entity chosen unless entidadId is given.
            cboEntidad.SelectedIndex = -1
            If entidadId.HasValue Then cboEntidad.SelectedValue = entidadId.Value
        Catch ex As Exception
            ' A failure here goes to the label instead of a message box, because the form is still
            ' being built.
            lblResumen.Text = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when nothing is chosen or the value is missing. Cargar treats 0 as "nothing to
    ''' load".
    ''' </summary>
    Private ReadOnly Property EntidadElegida As Integer
        Get
            If cboEntidad.SelectedIndex < 0 OrElse cboEntidad.SelectedValue Is Nothing Then Return 0
            Return Convert.ToInt32(cboEntidad.SelectedValue)
        End Get
    End Property

    Private Sub Cargar()
        Dim id = EntidadElegida
        ' With no entity chosen, nothing is queried and the buttons keep their current state.
        If id = 0 Then Return
        Try
            Dim historial = ClienteApi.ObtenerEstadoCuentaTercero(familia, id, chkSoloConSaldo.Checked, Nothing, Nothing, txtBuscar.Text.Trim())
            gridHistorial.DataSource = historial
            ' These columns are internal fields of each row. They stay in the table for code such
            ' as the nivel colouring and DocumentoElegido, but are not displayed.
            For Each oculta In {"nodo", "padre", "nivel", "documento_id", "cargo_id", "folio_numero", "dependientes", "accion", "desaplicar"}
                If gridHistorial.Columns.Contains(oculta) Then gridHistorial.Columns(oculta).Visible = False
            Next
            For Each r As DataGridViewRow In gridHistorial.Rows
                ' Rows with nivel above 0 are drawn in grey. A DBNull nivel counts as 0, so such
                ' rows keep the normal colour.
                If Convert.ToInt32(If(IsDBNull(r.Cells("nivel").Value), 0, r.Cells("nivel").Value)) > 0 Then r.DefaultCellStyle.ForeColor = Color.DimGray
            Next
            ' Binding can leave a row selected. Clearing the selection means both buttons start
            ' disabled until the user picks a row.
            gridHistorial.ClearSelection()
            Dim abiertos = If(esProveedor, ClienteApi.ObtenerDocumentosAbiertosProveedor(id), ClienteApi.ObtenerDocumentosAbiertosCliente(id))
            gridAbiertos.DataSource = abiertos
            ' The balance comes from the open-documents list, not from the history grid. For
            ' example, open saldos of 150 and 50 give "Debe" followed by 200 formatted, then "en 2
            ' documento(s)", shown in red.
            Dim saldo = abiertos.Sum(Function(d) d.Saldo)
            lblResumen.ForeColor = If(saldo > 0, Color.Firebrick, SystemColors.ControlText)
            lblResumen.Text = If(esProveedor, "Se le debe ", "Debe ") & FormatoPos.MonedaConSigno(saldo) & " en " & abiertos.Count & " documento(s)"
        Catch ex As Exception
            lblResumen.ForeColor = Color.Firebrick
            lblResumen.Text = ex.Message
        End Try
        ' PintarBotones runs after both success and failure, so the buttons always match what the
        ' grid now holds.
        PintarBotones()
    End Sub

    Private Function RenglonElegido() As DataGridViewRow
        If gridHistorial.SelectedRows.Count = 0 Then Return Nothing
        Return gridHistorial.SelectedRows(0)
    End Function

    ' Imprimir carta se prende con un renglon; el ticket solo se ofrece para un cobro o pago.
    Private Sub PintarBotones()
        Dim r = RenglonElegido()
        btnCarta.Enabled = r IsNot Nothing
        btnTicket.Enabled = r IsNot Nothing
        ' The ticket button is hidden for rows whose papel is "DOCUMENTO". It stays visible,
        ' though disabled, when no row is chosen, so the layout does not jump.
        btnTicket.Visible = r Is Nothing OrElse Convert.ToString(r.Cells("papel").Value) <> "DOCUMENTO"
    End Sub

    Private Function DocumentoElegido() As Long
        Dim r = RenglonElegido()
        ' Returns 0 when there is no row or documento_id is DBNull. Both print actions treat 0 as
        ' nothing to do.
        If r Is Nothing OrElse IsDBNull(r.Cells("documento_id").Value) Then Return 0
        Return Convert.ToInt64(r.Cells("documento_id").Value)
    End Function

    Private Sub ImprimirCarta(sender As Object, e As EventArgs)
        Dim id = DocumentoElegido()
        If id = 0 Then Return
        Try
            ' The POST carries no body. If the response is Nothing or has no message, a fixed text
            ' is shown instead.
            Dim r = ClienteApi.PostearJson(Of Object, ResultadoSimpleDTO)($"/api/documentos/{id}/imprimir-carta", Nothing)
            lblResumen.ForeColor = SystemColors.ControlText
            lblResumen.Text = If(r?.Mensaje, "Enviado a la impresora.")
        Catch ex As Exception
            lblResumen.ForeColor = Color.Firebrick
            lblResumen.Text = ex.Message
        End Try
    End Sub

    Private Sub ReimprimirTicket(sender As Object, e As EventArgs)
        Dim id = DocumentoElegido()
        If id = 0 Then Return
        ' IntentarImprimir receives a function that fetches the ticket text. Its result is "" on
        ' success and otherwise the warning to show, as the next two lines rely on.
        Dim aviso = TicketPos.IntentarImprimir(Function() ClienteApi.ObtenerJson(Of TextoTicketResponseDTO)($"/api/tickets/recibo-cobranza/{id}").Texto)
        lblResumen.ForeColor = If(aviso = "", SystemColors.ControlText, Color.Firebrick)
        lblResumen.Text = If(aviso = "", "Ticket reimpreso.", aviso)
    End Sub

End Class
