''' <summary>
''' Spanish-language screen that lists shipments filtered by status and date range and, for the
''' selected one, shows its shipped documents, trip expenses, Carta Porte readiness and per-document
''' CFDI state in tabs. Data flows one way: Buscar fills the main grid from ClienteApi, a row
''' selection drives CargarDetalle to fill the four detail grids, and ActualizarBotones enables
''' actions from the selected row's status. Each action checks the selection, asks for confirmation
''' where charges are reversed, calls ClienteApi with the session user, then reloads through Buscar
''' or CargarDetalle so grids and buttons follow the server state. Session permissions hide buttons
''' at construction and gate the expense query.
''' </summary>
Public Class ConsultaEmbarquesForm
    Inherits Form

    Private ReadOnly cboEstatus As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' Target status for the status-change button. It has no initial selection, so its Text is
    ''' empty until the user picks one, and it offers no PENDIENTE entry.
    ''' </summary>
    Private ReadOnly cboNuevoEstatus As New ComboBox()
    ''' <summary>
    ''' Main shipment list; its hidden "id" column is the key every shipment action reads through
    ''' EmbarqueSeleccionado, and its "estatus" column drives which buttons are enabled.
    ''' </summary>
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly tabs As New TabControl()
    Private ReadOnly gridDetalle As New DataGridView()
    Private ReadOnly gridGastos As New DataGridView()
    ''' <summary>
    ''' Carta Porte readiness rows; rows whose "estado" is "FALTA" are painted and counted before
    ''' stamping, and a failed load leaves its DataSource Nothing, which TimbrarCartaPorteClick
    ''' treats as unknown.
    ''' </summary>
    Private ReadOnly gridCartaPorte As New DataGridView()
    ''' <summary>
    ''' Documents with their CFDI data; its current row, not gridDetalle's, picks the document that
    ''' stamping and PDF download act on.
    ''' </summary>
    Private ReadOnly gridDocsCfdi As New DataGridView()
    ''' <summary>
    ''' Buttons are fields so OcultarSinPermiso and ActualizarBotones can toggle them after layout.
    ''' </summary>
    Private ReadOnly btnActualizarEstatus As New Button() With {.Text = "Actualizar estatus", .Width = 170, .Height = 28}
    Private ReadOnly btnAgregarDocumento As New Button() With {.Text = "Agregar documento...", .Width = 170, .Height = 28}
    Private ReadOnly btnQuitarDocumento As New Button() With {.Text = "Quitar documento", .Width = 150, .Height = 28}
    Private ReadOnly btnAgregarGasto As New Button() With {.Text = "Agregar gasto...", .Width = 150, .Height = 28}
    Private ReadOnly btnCancelarGasto As New Button() With {.Text = "Cancelar gasto", .Width = 140, .Height = 28}
    Private ReadOnly btnCobrarFlete As New Button() With {.Text = "Cobrar el flete...", .Width = 160, .Height = 28}
    Private ReadOnly btnTimbrarCartaPorte As New Button() With {.Text = "Timbrar con Carta Porte", .Width = 190, .Height = 28}
    Private ReadOnly btnDescargarCfdi As New Button() With {.Text = "Descargar PDF", .Width = 140, .Height = 28}

    ''' <summary>
    ''' Order matters: Construir creates and wires the controls that Buscar fills, and the theme is
    ''' applied last, once every control exists.
    ''' </summary>
    Public Sub New()
        Text = "Consulta de embarques"
        Width = 1500
        Height = 880
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1180, 720)
        Construir()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' The filter group stretches horizontally with the form; everything below it is placed at
        ' fixed tops.
        Dim filtros As New GroupBox() With {.Text = "Filtros", .Left = 14, .Top = 10, .Width = 1452, .Height = 76, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(filtros)

        UiHelpers.AgregarCampo(filtros, "Estatus", 14, 30, cboEstatus, 150, 24, 60)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange({"(todos)", "PENDIENTE", "EN_RUTA", "ENTREGADO", "RETORNADO", "CANCELADO"})
        cboEstatus.SelectedIndex = 0
        UiHelpers.AgregarCampo(filtros, "Desde", 260, 30, dtpDesde, 130, 24, 55)
        ' Default range is the last month up to today, e.g. opened on 15 March it searches from 15
        ' February to 15 March.
        dtpDesde.Value = Date.Today.AddMonths(-1)
        UiHelpers.AgregarCampo(filtros, "Hasta", 470, 30, dtpHasta, 130, 24, 55)
        dtpHasta.Value = Date.Today

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 670, .Top = 28, .Width = 110, .Height = 28}
        ' Queries run only from this button or after an action; changing a filter alone does not
        ' requery.
        AddHandler btnBuscar.Click, Sub() Buscar()
        filtros.Controls.Add(btnBuscar)

        UiHelpers.AgregarCampo(filtros, "Nuevo estatus", 830, 30, cboNuevoEstatus, 150, 24, 110)
        cboNuevoEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboNuevoEstatus.Items.AddRange({"EN_RUTA", "ENTREGADO", "RETORNADO", "CANCELADO"})
        btnActualizarEstatus.Left = 1120
        btnActualizarEstatus.Top = 28
        AddHandler btnActualizarEstatus.Click, AddressOf ActualizarEstatusClick
        filtros.Controls.Add(btnActualizarEstatus)

        grid.SetBounds(14, 94, 1452, 250)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Every selection change, including those caused by rebinding in Buscar, reloads the
        ' detail tabs and the button states.
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        Controls.Add(grid)

        ' Tabs start at 354, just under the main grid's bottom (94 + 250 = 344) with a 10 pixel
        ' gap, and are the only area that also grows downward.
        tabs.SetBounds(14, 354, 1452, 424)
        tabs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(tabs)

        Dim pestanaDocs = UiHelpers.NuevaPestana(tabs, "Documentos embarcados")
        btnAgregarDocumento.Left = 12 : btnAgregarDocumento.Top = 12
        AddHandler btnAgregarDocumento.Click, AddressOf AgregarDocumentoClick
        pestanaDocs.Controls.Add(btnAgregarDocumento)
        btnQuitarDocumento.Left = 192 : btnQuitarDocumento.Top = 12
        AddHandler btnQuitarDocumento.Click, AddressOf QuitarDocumentoClick
        pestanaDocs.Controls.Add(btnQuitarDocumento)
        btnCobrarFlete.Left = 352 : btnCobrarFlete.Top = 12
        AddHandler btnCobrarFlete.Click, AddressOf CobrarFleteClick
        pestanaDocs.Controls.Add(btnCobrarFlete)
        ' A top of 48 leaves room for the button row placed at top 12 with height 28.
        ConfigurarGridDetalle(gridDetalle, pestanaDocs, 48)

        Dim pestanaGastos = UiHelpers.NuevaPestana(tabs, "Gastos del viaje")
        btnAgregarGasto.Left = 12 : btnAgregarGasto.Top = 12
        AddHandler btnAgregarGasto.Click, AddressOf AgregarGastoClick
        pestanaGastos.Controls.Add(btnAgregarGasto)
        btnCancelarGasto.Left = 172 : btnCancelarGasto.Top = 12
        AddHandler btnCancelarGasto.Click, AddressOf CancelarGastoClick
        pestanaGastos.Controls.Add(btnCancelarGasto)
        ConfigurarGridDetalle(gridGastos, pestanaGastos, 48)

        Dim pestanaCp As Control = UiHelpers.NuevaPestana(tabs, "Carta Porte")
        btnTimbrarCartaPorte.Left = 12 : btnTimbrarCartaPorte.Top = 12
        AddHandler btnTimbrarCartaPorte.Click, AddressOf TimbrarCartaPorteClick
        pestanaCp.Controls.Add(btnTimbrarCartaPorte)
        btnDescargarCfdi.Left = 212 : btnDescargarCfdi.Top = 12
        AddHandler btnDescargarCfdi.Click, AddressOf DescargarCfdiClick
        pestanaCp.Controls.Add(btnDescargarCfdi)

        ' The left half of this tab lists what the shipment still lacks; the right half, from x
        ' 724, lists its documents with their CFDI state.
        pestanaCp.Controls.Add(New Label() With {.Text = "Lo que le falta al embarque:", .Left = 12, .Top = 50, .AutoSize = True, .Font = New Font(Me.Font.FontFamily, 9, FontStyle.Bold)})
        gridCartaPorte.SetBounds(12, 72, 700, 300)
        gridCartaPorte.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom
        PrepararGrid(gridCartaPorte)
        pestanaCp.Controls.Add(gridCartaPorte)

        pestanaCp.Controls.Add(New Label() With {.Text = "Documentos del embarque y su CFDI:", .Left = 724, .Top = 50, .AutoSize = True, .Font = New Font(Me.Font.FontFamily, 9, FontStyle.Bold)})
        gridDocsCfdi.SetBounds(724, 72, 704, 300)
        gridDocsCfdi.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PrepararGrid(gridDocsCfdi)
        pestanaCp.Controls.Add(gridDocsCfdi)

        ' Permissions are applied once, here; ActualizarBotones later changes only Enabled, so a
        ' hidden button stays hidden whatever the shipment status.
        OcultarSinPermiso()
    End Sub

    ''' <summary>
    ''' Gates the expense, freight-charge and document buttons; the status, stamping and PDF buttons
    ''' are not hidden here.
    ''' </summary>
    Private Sub OcultarSinPermiso()
        btnAgregarGasto.Visible = Sesion.TienePermiso("logEmbarqueGasto")
        btnCancelarGasto.Visible = Sesion.TienePermiso("logEmbarqueGasto")
        btnCobrarFlete.Visible = Sesion.TienePermiso("logEmbarqueFacturar")
        btnAgregarDocumento.Visible = Sesion.TienePermiso("logEmbarqueAlta")
        btnQuitarDocumento.Visible = Sesion.TienePermiso("logEmbarqueAlta")
    End Sub

    ''' <summary>
    ''' Shared layout for the two full-width detail grids; the top offset is passed in so each grid
    ''' sits under its tab's button row.
    ''' </summary>
    Private Sub ConfigurarGridDetalle(g As DataGridView, pagina As TabPage, top As Integer)
        g.SetBounds(12, top, 1416, 330)
        g.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        PrepararGrid(g)
        pagina.Controls.Add(g)
    End Sub

    ''' <summary>
    ''' Fixed column sizing keeps the widths set later by ConfigurarColumna; no blank add-row is
    ''' shown.
    ''' </summary>
    Private Shared Sub PrepararGrid(g As DataGridView)
        g.ReadOnly = True
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AllowUserToAddRows = False
        g.RowHeadersVisible = False
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
    End Sub

    Private Sub Buscar()
        Dim t = ClienteApi.ObtenerEmbarques(If(cboEstatus.Text = "(todos)", Nothing, cboEstatus.Text), dtpDesde.Value.Date, dtpHasta.Value.Date)
        ' Rebinding regenerates the columns from the returned table, so headers, widths, hidden
        ' keys and money formats are reapplied after every search.
        grid.DataSource = t
        ' Keys stay in the bound table for lookups but are hidden from the user.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("documento_venta_id") Then grid.Columns("documento_venta_id").Visible = False
        ConfigurarColumna(grid, "fecha", "Fecha", 100)
        ConfigurarColumna(grid, "tipo_viaje", "Viaje", 100)
        ConfigurarColumna(grid, "transportista_tipo", "Transportista", 110)
        ConfigurarColumna(grid, "unidad", "Unidad / fletero", 230)
        ConfigurarColumna(grid, "chofer", "Chofer", 180)
        ConfigurarColumna(grid, "estatus", "Estatus", 100)
        ConfigurarColumna(grid, "documentos", "Docs.", 60)
        ConfigurarColumna(grid, "costo_flete_tercero", "Flete tercero", 110)
        ConfigurarColumna(grid, "gastos", "Gastos", 100)
        ConfigurarColumna(grid, "importe_flete", "Flete cobrado", 110)
        ConfigurarColumna(grid, "observaciones", "Observaciones", 240)
        ' Money columns share the grid format; the Contains check skips any column the API did not
        ' return.
        For Each campoMoneda In {"costo_flete_tercero", "gastos", "importe_flete"}
            If grid.Columns.Contains(campoMoneda) Then grid.Columns(campoMoneda).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        Next
        ' Tras una busqueda el detalle se limpia y se recarga con el embarque seleccionado.
        gridDetalle.DataSource = Nothing
        gridGastos.DataSource = Nothing
        gridCartaPorte.DataSource = Nothing
        gridDocsCfdi.DataSource = Nothing
        ' Called directly so detail and buttons match the current row even if rebinding raised no
        ' SelectionChanged.
        CargarDetalle(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns the hidden "id" of the current main-grid row, or 0 when there is no row; every
    ''' caller treats 0 as nothing selected.
    ''' </summary>
    Private Function EmbarqueSeleccionado() As Integer
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return 0
        Return Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
    End Function

    ''' <summary>
    ''' Rebuilds the four detail grids for the selected shipment, then refreshes the buttons;
    ''' reached from SelectionChanged, from Buscar and after actions that change only detail data.
    ''' </summary>
    Private Sub CargarDetalle(sender As Object, e As EventArgs)
        Dim id = EmbarqueSeleccionado()
        ' With no selection, such as an empty search result, every detail grid is blanked so no
        ' data from a previous shipment stays visible.
        If id = 0 Then
            gridDetalle.DataSource = Nothing
            gridGastos.DataSource = Nothing
            gridCartaPorte.DataSource = Nothing
            gridDocsCfdi.DataSource = Nothing
            ActualizarBotones()
            Return
        End If
        gridDetalle.DataSource = ClienteApi.ObtenerDocumentosEmbarque(id)
        If gridDetalle.Columns.Contains("id") Then gridDetalle.Columns("id").Visible = False
        ConfigurarColumna(gridDetalle, "folio", "Folio", 120)
        ConfigurarColumna(gridDetalle, "tipo", "Tipo", 200)
        ConfigurarColumna(gridDetalle, "cliente", "Cliente", 320)
        ConfigurarColumna(gridDetalle, "fecha", "Fecha", 140)
        ConfigurarColumna(gridDetalle, "total", "Total", 120)
        ConfigurarColumna(gridDetalle, "estatus", "Estatus doc.", 110)
        If gridDetalle.Columns.Contains("total") Then gridDetalle.Columns("total").DefaultCellStyle.Format = FormatoPos.FormatoGrid()

        ' Los gastos solo se cargan para quien tiene permiso de gasto o de consulta.
        If Sesion.TienePermiso("logEmbarqueGasto") OrElse Sesion.TienePermiso("logEmbarqueConsulta") Then
            gridGastos.DataSource = ClienteApi.ObtenerGastosEmbarque(id)
            If gridGastos.Columns.Contains("id") Then gridGastos.Columns("id").Visible = False
            ConfigurarColumna(gridGastos, "concepto", "Concepto", 260)
            ConfigurarColumna(gridGastos, "proveedor", "Proveedor", 300)
            ConfigurarColumna(gridGastos, "importe", "Importe", 120)
            ConfigurarColumna(gridGastos, "fecha", "Fecha", 140)
            ConfigurarColumna(gridGastos, "estatus", "Estatus", 110)
            ConfigurarColumna(gridGastos, "documento_cxp_id", "CxP", 90)
            ConfigurarColumna(gridGastos, "observaciones", "Observaciones", 260)
            If gridGastos.Columns.Contains("importe") Then gridGastos.Columns("importe").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        End If

        ' Any error while loading the transport-tax status is shown and leaves that grid
        ' empty. Stamping then asks before going ahead without the status.
        Try
            gridCartaPorte.DataSource = ClienteApi.ObtenerEstadoCartaPorteEmbarque(id)
            ConfigurarColumna(gridCartaPorte, "concepto", "Concepto", 200)
            ConfigurarColumna(gridCartaPorte, "estado", "Estado", 80)
            ConfigurarColumna(gridCartaPorte, "detalle", "Detalle / como se arregla", 400)
            ' Painting runs right after binding because it styles the rows just created; the next
            ' rebind replaces those rows.
            PintarFaltantes()
        Catch ex As Exception
            gridCartaPorte.DataSource = Nothing
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        gridDocsCfdi.DataSource = ClienteApi.ObtenerDocumentosCartaPorte(id)
        If gridDocsCfdi.Columns.Contains("id") Then gridDocsCfdi.Columns("id").Visible = False
        ConfigurarColumna(gridDocsCfdi, "folio", "Folio", 90)
        ConfigurarColumna(gridDocsCfdi, "tipo", "Tipo", 140)
        ConfigurarColumna(gridDocsCfdi, "cliente", "Cliente", 180)
        ConfigurarColumna(gridDocsCfdi, "cfdi_estatus", "CFDI", 100)
        ConfigurarColumna(gridDocsCfdi, "carta_porte", "Carta Porte", 90)
        ConfigurarColumna(gridDocsCfdi, "tiene_pdf", "PDF", 60)
        ConfigurarColumna(gridDocsCfdi, "cfdi_uuid", "UUID", 280)
        ' Buttons are refreshed last, once all grids are bound.
        ActualizarBotones()
    End Sub

    ' Pinta en rojo claro los conceptos del Carta Porte que todavia faltan.
    Private Sub PintarFaltantes()
        If gridCartaPorte.Columns.Contains("estado") Then
            For Each fila As DataGridViewRow In gridCartaPorte.Rows
                ' An empty cell gives Nothing, which does not equal "FALTA", so such rows stay
                ' unpainted.
                If fila.Cells("estado").Value?.ToString() = "FALTA" Then
                    fila.DefaultCellStyle.BackColor = Color.MistyRose
                    fila.DefaultCellStyle.ForeColor = Color.DarkRed
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A column the API omits is skipped instead of throwing; used on every grid after each rebind.
    ''' </summary>
    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Enable rules come from the selected row's "estatus": adding or removing documents needs
    ''' PENDIENTE; expenses, freight charge and stamping need any status except CANCELADO; status
    ''' change and PDF need just a selection. E.g. ENTREGADO enables expenses and stamping but not
    ''' document changes; with no selection everything is disabled.
    ''' </summary>
    Private Sub ActualizarBotones()
        Dim haySeleccion = EmbarqueSeleccionado() > 0
        ' The cell is read only when a row exists; otherwise "" matches neither PENDIENTE nor
        ' CANCELADO.
        Dim estatus = If(haySeleccion, grid.CurrentRow.Cells("estatus").Value?.ToString(), "")
        Dim pendiente = estatus = "PENDIENTE"
        Dim activo = haySeleccion AndAlso estatus <> "CANCELADO"
        btnActualizarEstatus.Enabled = haySeleccion
        btnAgregarDocumento.Enabled = pendiente
        btnQuitarDocumento.Enabled = pendiente
        btnAgregarGasto.Enabled = activo
        btnCancelarGasto.Enabled = activo
        btnCobrarFlete.Enabled = activo
        btnTimbrarCartaPorte.Enabled = activo
        btnDescargarCfdi.Enabled = haySeleccion
    End Sub

    Private Sub ActualizarEstatusClick(sender As Object, e As EventArgs)
        Dim id = EmbarqueSeleccionado()
        If id = 0 Then
            MessageBox.Show("Selecciona un embarque.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Catches a click made before any target status was picked, since the combo starts empty.
        If String.IsNullOrWhiteSpace(cboNuevoEstatus.Text) Then
            MessageBox.Show("Selecciona el nuevo estatus.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim observaciones = ""
        ' Cancelling needs a confirmation and a reason; other statuses are sent with an empty
        ' observaciones.
        If cboNuevoEstatus.Text = "CANCELADO" Then
            ' The "unidad" cell labels the shipment in the message; the & "" turns a Nothing into
            ' an empty string.
            Dim folio = grid.CurrentRow.Cells("unidad").Value?.ToString() & ""
            ' The default button is No (Button2), so pressing Enter backs out.
            If MessageBox.Show(Me, "Vas a CANCELAR el embarque #" & id & " (" & folio & ")." & vbCrLf & vbCrLf &
                               "Esto revierte el cargo de CxP del fletero y el de cada gasto con proveedor." & vbCrLf & vbCrLf &
                               "¿Continuar?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
            ' InputBox returns an empty string when the user cancels, so a cancel and a blank
            ' reason both stop below.
            observaciones = InputBox("Motivo de la cancelacion:", Text)
            If String.IsNullOrWhiteSpace(observaciones) Then
                MessageBox.Show("Se necesita el motivo para cancelar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        End If
        Try
            ClienteApi.ActualizarEstatusEmbarque(id, cboNuevoEstatus.Text, Sesion.UsuarioActualID, observaciones)
            ' A full Buscar reloads the list so the new status reaches the main grid and the
            ' button rules.
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AgregarDocumentoClick(sender As Object, e As EventArgs)
        Dim id = EmbarqueSeleccionado()
        If id = 0 Then Exit Sub
        Using dlg As New BuscarDocumentoEmbarqueForm()
            ' Only an OK result goes on to the API call with the chosen document.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                ClienteApi.AgregarDocumentoEmbarque(id, dlg.SelectedDocumentoId, Sesion.UsuarioActualID)
                ' Buscar rather than CargarDetalle, so the main grid's document count is reloaded
                ' as well.
                Buscar()
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub QuitarDocumentoClick(sender As Object, e As EventArgs)
        Dim id = EmbarqueSeleccionado()
        If id = 0 Then Exit Sub
        ' The document comes from the detail grid, so both the shipment and a detail row must be
        ' selected.
        If gridDetalle.CurrentRow Is Nothing OrElse gridDetalle.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento del detalle.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MessageBox.Show("¿Quitar este documento del embarque?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Try
            ' Read inside the Try so a bad id cell is reported like an API error.
            Dim documentoId = Convert.ToInt64(gridDetalle.CurrentRow.Cells("id").Value)
            ClienteApi.QuitarDocumentoEmbarque(id, documentoId, Sesion.UsuarioActualID)
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AgregarGastoClick(sender As Object, e As EventArgs)
        Dim id = EmbarqueSeleccionado()
        If id = 0 Then Exit Sub
        Using dlg As New GastoEmbarqueForm()
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                ' All expense data comes from the dialog; only the shipment id and session user
                ' are added here.
                ClienteApi.AgregarGastoEmbarque(id, dlg.Concepto, dlg.ProveedorId, dlg.Importe, dlg.Observaciones, Sesion.UsuarioActualID)
                Buscar()
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub CancelarGastoClick(sender As Object, e As EventArgs)
        ' Acts on the current expense row; the shipment is whichever one gridGastos is currently
        ' showing.
        If gridGastos.CurrentRow Is Nothing OrElse gridGastos.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona el gasto que quieres cancelar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim concepto = gridGastos.CurrentRow.Cells("concepto").Value?.ToString()
        Dim importe = gridGastos.CurrentRow.Cells("importe").Value?.ToString()
        If MessageBox.Show(Me, "Vas a cancelar el gasto '" & concepto & "' por " & importe & "." & vbCrLf & vbCrLf &
                           "Si tenia proveedor, se revierte su cargo de Cuentas por pagar." & vbCrLf & vbCrLf &
                           "¿Continuar?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        ' A blank or cancelled reason ends the action without a message, unlike the shipment
        ' cancellation.
        Dim motivo = InputBox("Motivo:", Text)
        If String.IsNullOrWhiteSpace(motivo) Then Exit Sub
        Try
            ClienteApi.CancelarGastoEmbarque(Convert.ToInt32(gridGastos.CurrentRow.Cells("id").Value), Sesion.UsuarioActualID, motivo)
            ' Only the detail grids are reloaded, so the main grid keeps its rows and selection.
            CargarDetalle(Nothing, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CobrarFleteClick(sender As Object, e As EventArgs)
        Dim id = EmbarqueSeleccionado()
        If id = 0 Then Exit Sub
        ' The charge itself is handled inside CobrarFleteForm, which receives the shipment id;
        ' this form only reloads when it closes with OK.
        Using dlg As New CobrarFleteForm(id)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Buscar()
        End Using
    End Sub

    Private Sub TimbrarCartaPorteClick(sender As Object, e As EventArgs)
        ' Stamping targets the document chosen in the right-hand list, not the shipment itself.
        If gridDocsCfdi.CurrentRow Is Nothing OrElse gridDocsCfdi.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona el documento del embarque que vas a timbrar (lista de la derecha).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Si el embarque todavia tiene datos faltantes para el Carta Porte, vale la pena avisar.
        Dim faltantes = 0
        ' An empty status grid (a failed load) cannot be checked, so the user is asked before
        ' stamping.
        If gridCartaPorte.DataSource IsNot Nothing Then
            For Each fila As DataGridViewRow In gridCartaPorte.Rows
                ' Example: status rows with two "FALTA" entries give faltantes = 2, and that count
                ' is shown in the next warning.
                If fila.Cells("estado").Value?.ToString() = "FALTA" Then faltantes += 1
            Next
        ElseIf MessageBox.Show(Me, "No se pudo verificar lo que le falta al embarque para Carta Porte." & vbCrLf & vbCrLf &
                               "¿Intentar timbrar de todos modos?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        ' When the status grid was unavailable and the user chose to go on, faltantes stays 0 and
        ' this second prompt is skipped.
        If faltantes > 0 AndAlso MessageBox.Show(Me, "El embarque todavia tiene " & faltantes & " dato(s) pendiente(s) para Carta Porte (lista de la izquierda)." & vbCrLf & vbCrLf &
                                                 "El SAT va a rechazar el timbrado. ¿Intentar de todos modos?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If
        Dim documentoId = Convert.ToInt64(gridDocsCfdi.CurrentRow.Cells("id").Value)
        Try
            ' A failed stamp comes back through resultado.MensajeError rather than an exception;
            ' only a successful one offers to e-mail the CFDI with the returned Uuid.
            Dim resultado = ClienteApi.TimbrarDocumento(documentoId, Sesion.UsuarioActualID, Nothing)
            If resultado.Exitoso Then
                EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, documentoId, resultado.Uuid, Nothing, False)
            Else
                MessageBox.Show(resultado.MensajeError, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            ' Detail is reloaded after either outcome so the CFDI, UUID and PDF columns show the
            ' result of the attempt.
            CargarDetalle(Nothing, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DescargarCfdiClick(sender As Object, e As EventArgs)
        If gridDocsCfdi.CurrentRow Is Nothing OrElse gridDocsCfdi.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona el documento del que quieres el PDF.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim documentoId = Convert.ToInt64(gridDocsCfdi.CurrentRow.Cells("id").Value)
        Try
            Dim pdf = ClienteApi.ObtenerCfdiPdf(documentoId)
            ' Nothing and a zero-length array both mean there is no PDF yet.
            If pdf Is Nothing OrElse pdf.Length = 0 Then
                MessageBox.Show("Ese documento todavia no tiene PDF: hay que timbrarlo primero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' The suggested file name uses the document id, e.g. document 1234 becomes
            ' CartaPorte-1234.pdf.
            Using dlg As New SaveFileDialog With {.Filter = "PDF|*.pdf", .FileName = "CartaPorte-" & documentoId & ".pdf"}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
                ' Write errors, such as a file in use, fall into the same Catch and are shown as a
                ' message.
                IO.File.WriteAllBytes(dlg.FileName, pdf)
                MessageBox.Show("Guardado en " & dlg.FileName, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
