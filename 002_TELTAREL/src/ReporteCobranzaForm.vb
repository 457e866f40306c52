' Un solo formulario para los reportes de Cuentas por Cobrar y Cuentas por
' Pagar: pide filtros de fechas y de cliente o proveedor, muestra el reporte
' en un grid y deja imprimirlo. El tipo de reporte y la familia de cobranza
' entran por el constructor y el formulario se arma en codigo, sin designer.
Public Class ReporteCobranzaForm
    Inherits Form

    ''' <summary>
    ''' Report key set once here. It chooses the title and both money-column settings, Construir
    ''' checks it to enable the double-click detail, and Consultar passes it unchanged to
    ''' ClienteApi.ObtenerReporteCobranza.
    ''' </summary>
    Private ReadOnly reporte As String
    ''' <summary>
    ''' Family passed as-is to both ClienteApi report calls; this form itself only compares it
    ''' against FamiliaCobranza.Cliente.
    ''' </summary>
    Private ReadOnly familia As FamiliaCobranza
    ''' <summary>
    ''' Computed once from familia. It picks which list fills the combo and switches captions
    ''' between client and supplier wording, e.g. "cobrado" shows as "Cobrado" or "Pagado".
    ''' </summary>
    Private ReadOnly esCliente As Boolean

    Private ReadOnly grpFiltros As New GroupBox()
    ''' <summary>
    ''' Only the date part of both pickers reaches the query, because Consultar reads .Value.Date.
    ''' </summary>
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.[Short]}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.[Short]}
    ''' <summary>
    ''' Bound in CargarEntidades to a table whose first row has a DBNull id, which Consultar and
    ''' SubtituloActual read as "no entity filter".
    ''' </summary>
    Private ReadOnly cboEntidad As New ComboBox()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblResumen As New Label() With {.Font = New Font("Segoe UI", 10, FontStyle.Bold), .AutoSize = False}

    ' Columnas con cantidades de dinero y la que se suma al pie del grid.
    ' Difieren por reporte, de ahi que se llenan en el constructor.
    Private ReadOnly columnasImporte() As String
    ''' <summary>
    ''' Column whose non-null values Consultar adds up for the summary label; the label shows its
    ''' caption from Encabezar, so "efecto" appears as "Efecto en el saldo".
    ''' </summary>
    Private ReadOnly columnaTotalPie As String

    ''' <summary>
    ''' The Select must set Text and both column settings before Construir and Consultar read them;
    ''' an unknown key throws before any control is built. The first Consultar runs with the default
    ''' filters, so the form opens already showing data, and the theme goes last so it reaches every
    ''' control created above.
    ''' </summary>
    Public Sub New(ByVal tipoReporte As String, ByVal familiaCobranza As FamiliaCobranza)
        reporte = tipoReporte
        familia = familiaCobranza
        esCliente = (familia = FamiliaCobranza.Cliente)

        Select Case reporte
            Case "por-entidad"
                Text = If(esCliente, "Cobros por cliente", "Pagos por proveedor")
                columnasImporte = {"cobrado", "saldo_actual"}
                columnaTotalPie = "cobrado"
            Case "consecutivo"
                Text = If(esCliente, "Consecutivo de cobros", "Consecutivo de pagos")
                columnasImporte = {"total"}
                columnaTotalPie = "total"
            Case "movimientos"
                Text = If(esCliente, "Movimientos de cuentas por cobrar", "Movimientos de cuentas por pagar")
                columnasImporte = {"cargo", "abono", "efecto", "saldo"}
                columnaTotalPie = "efecto"
            Case "anticipos"
                Text = If(esCliente, "Aplicacion de anticipos de clientes", "Aplicacion de anticipos a proveedores")
                columnasImporte = {"recibido", "aplicado", "disponible"}
                columnaTotalPie = "disponible"
            Case Else
                Throw New ArgumentException("Reporte de cobranza no reconocido: " & reporte)
        End Select

        ' Size is set before Construir because every position there is computed from ClientSize.
        Width = 1500
        Height = 880
        MinimumSize = New Size(1280, 620)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        CargarEntidades()
        Consultar(Nothing, EventArgs.Empty)

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        grpFiltros.Text = "Filtros"
        ' Width is the client width minus a 16 px margin on each side; the left and right anchors
        ' keep it stretching when the form is resized.
        grpFiltros.SetBounds(16, 12, ClientSize.Width - 32, 88)
        grpFiltros.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpFiltros)

        Dim filtroY As Integer = 32

        UiHelpers.AgregarCampo(grpFiltros, "Desde", 16, filtroY, dtpDesde, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The default range runs from the first day of the current month to today: on the 17th,
        ' for example, it covers the 1st through the 17th.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)

        UiHelpers.AgregarCampo(grpFiltros, "Hasta", 230, filtroY, dtpHasta, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpHasta.Value = Date.Today

        UiHelpers.AgregarCampo(grpFiltros, If(esCliente, "Cliente", "Proveedor"), 444, filtroY, cboEntidad, 360, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        ' DropDownList blocks typing, so SelectedValue can only come from a bound row or be
        ' Nothing.
        cboEntidad.DropDownStyle = ComboBoxStyle.DropDownList

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Width = 120, .Height = 28}
        ' Both buttons are placed from the group's right edge. Consultar sits 265 px in and
        ' Imprimir 137 px in, so with 120 px widths there is an 8 px gap between them.
        btnConsultar.Location = New Point(grpFiltros.Width - 265, filtroY - 5)
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' Same method the constructor calls directly; it ignores sender and e.
        AddHandler btnConsultar.Click, AddressOf Consultar
        grpFiltros.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Width = 120, .Height = 28}
        btnImprimir.Location = New Point(grpFiltros.Width - 137, filtroY - 5)
        btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        ' The subtitle is built at click time, so it reads the pickers and combo as they are when
        ' printing, not as they were at the last query.
        AddHandler btnImprimir.Click, Sub() modImpresionGrid.ImprimirGrid(grid, Text, SubtituloActual(), Nothing, Nothing)
        grpFiltros.Controls.Add(btnImprimir)

        ' The grid starts at y 112, just below the group (y 12 + 88 high), and leaves 58 px at the
        ' bottom for the summary label placed at Height - 48.
        grid.SetBounds(16, 112, ClientSize.Width - 32, ClientSize.Height - 112 - 58)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Only this report gets the per-row drill-down; in the other reports a double click does
        ' nothing.
        If reporte = "anticipos" Then
            AddHandler grid.CellDoubleClick, AddressOf VerDetalleAnticipo
        End If
        Controls.Add(grid)

        lblResumen.SetBounds(16, ClientSize.Height - 48, ClientSize.Width - 32, 40)
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblResumen)
    End Sub

    Private Sub CargarEntidades()
        ' Both lists must carry "id" and "nombre" columns, because the lines below write to them
        ' and bind the combo by those names.
        Dim tabla As DataTable = If(esCliente, ClienteApi.ObtenerClientesParaCombo(), ClienteApi.ObtenerProveedoresParaCombo())
        Dim fila As DataRow = tabla.NewRow()
        fila("id") = DBNull.Value
        fila("nombre") = "(todos)"
        tabla.Rows.InsertAt(fila, 0)
        cboEntidad.DisplayMember = "nombre"
        cboEntidad.ValueMember = "id"
        ' DisplayMember and ValueMember are set before DataSource so the binding uses them from
        ' the start.
        cboEntidad.DataSource = tabla
    End Sub

    ' Subtitulo con el rango de fechas y, si se eligio, la entidad.
    Private Function SubtituloActual() As String
        ' Produces "Del <desde> al <hasta>" and appends "   -   <entity name>" only when a real
        ' entity is chosen.
        Dim subt As String = "Del " & FormatoPos.Fecha(dtpDesde.Value) & " al " & FormatoPos.Fecha(dtpHasta.Value)
        If Not cboEntidad.SelectedValue Is Nothing AndAlso Not IsDBNull(cboEntidad.SelectedValue) Then
            subt = subt & "   -   " & cboEntidad.Text
        End If
        Return subt
    End Function

    ''' <summary>
    ''' The EventHandler signature lets this serve both as the Consultar button handler and as the
    ''' constructor's initial load.
    ''' </summary>
    Private Sub Consultar(ByVal sender As Object, ByVal e As EventArgs)
        Dim idEntidad As Integer? = Nothing
        If Not cboEntidad.SelectedValue Is Nothing AndAlso Not IsDBNull(cboEntidad.SelectedValue) Then
            idEntidad = CInt(cboEntidad.SelectedValue)
        End If

        Dim datos As DataTable
        Try
            datos = ClienteApi.ObtenerReporteCobranza(reporte, familia, dtpDesde.Value.Date, dtpHasta.Value.Date, idEntidad)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' If the call fails, the grid and summary keep whatever the previous query showed.
            Return
        End Try
        ' Rebinding regenerates the columns, so the captions, widths and formats below must be
        ' reapplied after every query.
        grid.DataSource = datos

        ' The id column stays in the data but is hidden, because VerDetalleAnticipo reads it from
        ' the row.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        For Each columna As DataGridViewColumn In grid.Columns
            columna.HeaderText = Encabezar(columna.Name)
            columna.Width = AnchoDe(columna.Name)
        Next

        ' Money columns missing from this result are skipped, so the list can name columns a
        ' report does not return.
        For Each nombre As String In columnasImporte
            If grid.Columns.Contains(nombre) Then
                grid.Columns(nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                grid.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        ' Document counts are only right-aligned; they do not get the money format.
        If grid.Columns.Contains("documentos") Then
            grid.Columns("documentos").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        If grid.Columns.Contains("documentos_aplicados") Then
            grid.Columns("documentos_aplicados").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If

        Dim total As Decimal = 0D
        ' If the footer column is absent, the total stays 0 and the label still shows the row
        ' count.
        If datos.Columns.Contains(columnaTotalPie) Then
            For Each fila As DataRow In datos.Rows
                ' Nulls are skipped: rows holding 100, DBNull and 50.25 give a total of 150.25.
                If Not IsDBNull(fila(columnaTotalPie)) Then total += Convert.ToDecimal(fila(columnaTotalPie))
            Next
        End If
        lblResumen.Text = datos.Rows.Count & " renglon(es)   -   " & Encabezar(columnaTotalPie) & ": $" & FormatoPos.Moneda(total) & If(reporte = "anticipos", "   (doble clic en un renglon para ver a que documentos se aplico)", "")
    End Sub

    ' Titulo de columna legible en vez del nombre crudo del campo.
    Private Function Encabezar(ByVal columna As String) As String
        ' Any name not listed comes back unchanged as its own caption.
        Select Case columna
            Case "entidad" : Return If(esCliente, "Cliente", "Proveedor")
            Case "documentos" : Return "Docs"
            Case "cobrado" : Return If(esCliente, "Cobrado", "Pagado")
            Case "saldo_actual" : Return "Saldo actual"
            Case "folio" : Return "Folio"
            Case "fecha" : Return "Fecha"
            Case "tipo" : Return "Tipo"
            Case "naturaleza" : Return "Naturaleza"
            Case "total" : Return "Importe"
            Case "formas_pago" : Return "Forma de pago"
            Case "capturo" : Return "Capturo"
            Case "sucursal" : Return "Sucursal"
            Case "estatus" : Return "Estatus"
            Case "cargo" : Return "Cargo"
            Case "abono" : Return "Abono"
            Case "efecto" : Return "Efecto en el saldo"
            Case "saldo" : Return "Saldo"
            Case "observaciones" : Return "Observaciones"
            Case "recibido" : Return If(esCliente, "Recibido", "Entregado")
            Case "aplicado" : Return "Aplicado"
            Case "disponible" : Return "Disponible"
            Case "documentos_aplicados" : Return "Docs aplicados"
            Case Else : Return columna
        End Select
    End Function

    ' Ancho fijo por columna, holgado en las columnas largas.
    Private Function AnchoDe(ByVal columna As String) As Integer
        ' Columns not listed, including cargo, abono, saldo and total, get 115 px.
        Select Case columna
            Case "entidad" : Return 260
            Case "observaciones" : Return 300
            Case "formas_pago", "tipo" : Return 190
            Case "folio" : Return 170
            Case "capturo", "sucursal" : Return 150
            Case "efecto", "saldo_actual" : Return 130
            Case "fecha" : Return 100
            Case "documentos", "naturaleza", "estatus" : Return 90
            Case Else : Return 115
        End Select
    End Function

    Private Sub VerDetalleAnticipo(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        ' A RowIndex of -1 is a double click on the header; it is ignored, and so is a result
        ' without an id column.
        If e.RowIndex < 0 OrElse Not grid.Columns.Contains("id") Then Return
        ' The id identifies the movement for the detail query; the folio is used only in the
        ' viewer's title.
        Dim idMovimiento As Long = Convert.ToInt64(grid.Rows(e.RowIndex).Cells("id").Value)
        Dim folio As String = Convert.ToString(grid.Rows(e.RowIndex).Cells("folio").Value)

        Dim detalle As DataTable
        Try
            detalle = ClienteApi.ObtenerDetalleAplicacionAnticipo(idMovimiento, familia)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' An anticipo with no applications gets an information message instead of an empty window.
        If detalle.Rows.Count = 0 Then
            MessageBox.Show("Ese anticipo todavia no se ha aplicado a ningun documento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Using disposes the viewer and its grid once the modal dialog closes.
        Using visor As New Form()
            visor.Text = "Aplicaciones del anticipo " & folio
            visor.Width = 900
            visor.Height = 520
            visor.StartPosition = FormStartPosition.CenterParent
            ' Fill mode spreads the columns across the window, unlike the fixed widths on the main
            ' grid.
            Dim gridAplicaciones As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .RowHeadersVisible = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            }
            gridAplicaciones.DataSource = detalle
            visor.Controls.Add(gridAplicaciones)
            ' Money formatting is applied in DataBindingComplete, only to the listed detail
            ' columns that actually exist.
            AddHandler gridAplicaciones.DataBindingComplete, Sub()
                                                                 For Each nombre As String In {"importe", "total_documento", "saldo_documento"}
                                                                     If gridAplicaciones.Columns.Contains(nombre) Then
                                                                         gridAplicaciones.Columns(nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                                                                         gridAplicaciones.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                                                                     End If
                                                                 Next
                                                             End Sub
            TemaVisual.AplicarTema(visor)
            ' Modal, with this form as owner, so CenterParent centers the viewer over it.
            visor.ShowDialog(Me)
        End Using
    End Sub

End Class
