''' <summary>
''' Consulta de documentos de venta de un tipo (cotizaciones VN0101, pedidos VN0102, remisiones
''' VS0103, facturas VS0104...) entre dos fechas, con filtro de texto y folio; doble clic abre el
''' documento. GET /api/ventas/consulta.
''' </summary>
Public Class ConsultaVentasForm
    Inherits Form

    ''' <summary>
    ''' Nothing means no document-type filter; the parameterless constructor uses it that way.
    ''' </summary>
    Private ReadOnly tipoCodigo As String
    ''' <summary>
    ''' Set only by the (cliente, procesoNegocio) constructor; otherwise it stays Nothing.
    ''' </summary>
    Private procesoNegocio As String
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly txtFolio As New TextBox
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells,
        .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Private ReadOnly lblConteo As New Label With {.AutoSize = False, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}

    Public Sub New(tipoCodigo As String)
        Me.tipoCodigo = tipoCodigo
        Text = "Consulta de ventas " & tipoCodigo
        Size = New Size(1250, 740)
        StartPosition = FormStartPosition.CenterScreen
        ' The default range is the last 30 days up to today.
        dtpDesde.Value = Date.Today.AddDays(-30)
        UiHelpers.AgregarCampo(Me, "Desde", 16, 16, dtpDesde, 120, 24, 55, Nothing)
        UiHelpers.AgregarCampo(Me, "Hasta", 210, 16, dtpHasta, 120, 24, 55, Nothing)
        UiHelpers.AgregarCampo(Me, "Buscar", 404, 16, txtFiltro, 220, 24, 60, Nothing)
        UiHelpers.AgregarCampo(Me, "Folio", 700, 16, txtFolio, 90, 24, 45, Nothing)
        Dim btnConsultar As New Button With {.Text = "Consultar", .Left = 850, .Top = 14, .Width = 120, .Height = 28}
        AddHandler btnConsultar.Click, Sub() Consultar()
        AddHandler txtFiltro.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then Consultar()
        AddHandler grid.CellDoubleClick, Sub(s, e) AbrirDocumento(e.RowIndex)
        ' Sized from the client area at construction; the anchors then stretch the grid and the
        ' count label with the window.
        grid.SetBounds(16, 56, ClientSize.Width - 32, ClientSize.Height - 100)
        lblConteo.SetBounds(16, ClientSize.Height - 36, ClientSize.Width - 32, 24)
        Controls.AddRange({btnConsultar, grid, lblConteo})
        TemaVisual.AplicarTema(Me)
        ' Runs the first query immediately with the default range.
        Consultar()
    End Sub

    ''' <summary>Todos los movimientos de venta, de cualquier tipo.</summary>
    Public Sub New()
        Me.New(CStr(Nothing))
        Text = "Consulta de todos los movimientos de venta"
    End Sub

    ''' <summary>Los documentos de un proceso de negocio (VENTA_MOSTRADOR: los tickets), con el texto
    ''' de busqueda (un cliente) ya puesto.</summary>
    Public Sub New(cliente As String, procesoNegocio As String)
        ' The chained constructor has already run one query without the process filter; the
        ' Consultar call below repeats it with the client text and process applied.
        Me.New(CStr(Nothing))
        Me.procesoNegocio = procesoNegocio
        txtFiltro.Text = If(cliente, "")
        Text = "Consulta de ventas " & If(procesoNegocio = "VENTA_MOSTRADOR", "de mostrador", procesoNegocio)
        Consultar()
    End Sub

    Private Sub Consultar()
        Dim folio As Long
        ' Folio text that does not parse as a whole number, including a blank box, sends no folio
        ' filter; "123" filters on folio 123.
        Dim folioFiltro As Long? = If(Long.TryParse(txtFolio.Text.Trim(), folio), folio, CType(Nothing, Long?))
        Try
            ' Dates are sent without their time part, and the unnamed Nothing arguments are
            ' filters this form does not use.
            Dim tabla = ClienteApi.ObtenerVentasParaConsulta(Nothing, Nothing, dtpDesde.Value.Date, dtpHasta.Value.Date, folioFiltro, tipoCodigo, txtFiltro.Text.Trim(), procesoNegocio, Nothing, Nothing, Nothing)
            grid.DataSource = tabla
            ' Columns are generated again on each binding, so the id column is hidden every time;
            ' it stays available for AbrirDocumento.
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
            lblConteo.Text = tabla.Rows.Count & " documento(s)"
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub AbrirDocumento(fila As Integer)
        ' A double click on the header row gives -1 and is ignored.
        If fila < 0 OrElse Not grid.Columns.Contains("id") Then Return
        ' Opens the document modally by its id and disposes the form once it is closed.
        Using f As New DocumentoVentaConsultaForm(Convert.ToInt64(grid.Rows(fila).Cells("id").Value))
            f.ShowDialog(Me)
        End Using
    End Sub

End Class
