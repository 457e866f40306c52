' Lists CFDI cancellations in a date range, optionally filtered by text, in a read-only grid.
' Construir lays out the range pickers, search box and grid. Buscar then fetches a DataTable from
' ClienteApi and binds it, and the constructor runs it once so the current month shows on opening.
' After each bind, columns are renamed, sized, hidden or formatted only when present in the
' returned table.
Option Strict On

Public Class CancelacionesCfdiForm
    Inherits Form

    Private ReadOnly grid As New DataGridView
    Private ReadOnly dtpDesde As New DateTimePicker
    Private ReadOnly dtpHasta As New DateTimePicker
    Private ReadOnly txtBuscar As New TextBox

    Public Sub New()
        Text = "Cancelaciones de CFDI"
        Width = 1400
        Height = 700
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        TemaVisual.AplicarTema(Me)
        ' Runs after the theme is applied so the first results appear with the form, using the
        ' default range.
        Buscar(Nothing, EventArgs.Empty)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label With {.Text = "Del", .Left = 20, .Top = 20, .Width = 30})
        dtpDesde.SetBounds(55, 17, 150, 26)
        dtpDesde.Format = DateTimePickerFormat.Short
        ' The default range runs from the first day of the current month to today.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        Controls.Add(dtpDesde)
        Controls.Add(New Label With {.Text = "Al", .Left = 220, .Top = 20, .Width = 25})
        dtpHasta.SetBounds(250, 17, 150, 26)
        dtpHasta.Format = DateTimePickerFormat.Short
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)
        Controls.Add(New Label With {.Text = "UUID/folio/cliente/usuario", .Left = 420, .Top = 20, .Width = 170})
        txtBuscar.SetBounds(595, 17, 260, 26)
        Controls.Add(txtBuscar)
        ' Enter in the search box runs the same search as the button.
        AddHandler txtBuscar.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                          If e.KeyCode = Keys.Enter Then Buscar(s, EventArgs.Empty)
                                      End Sub

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 870, .Top = 15, .Width = 100}
        Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, AddressOf Buscar

        grid.SetBounds(20, 55, 1340, 590)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Sub Buscar(sender As Object, e As EventArgs)
        Dim tabla As DataTable
        Try
            ' Only the date parts of the pickers are sent, the text is trimmed, and the last
            ' argument is passed as Nothing.
            tabla = ClienteApi.ObtenerCancelacionesCfdi(dtpDesde.Value.Date, dtpHasta.Value.Date, txtBuscar.Text.Trim(), Nothing)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo consultar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' On failure the grid keeps whatever it showed before.
            Return
        End Try
        ' Binding regenerates the grid columns from the table's column names, so headers and
        ' widths must be set again after every search.
        grid.DataSource = tabla
        ConfigurarColumna("fecha", "Cancelado", 140)
        ConfigurarColumna("folio", "Folio", 170)
        ConfigurarColumna("documento", "Documento", 150)
        ConfigurarColumna("tipo_cfdi", "Tipo CFDI", 80)
        ConfigurarColumna("sucursal", "Sucursal", 130)
        ConfigurarColumna("cliente", "Cliente", 180)
        ConfigurarColumna("uuid", "UUID cancelado", 270)
        ConfigurarColumna("total", "Total", 100)
        ConfigurarColumna("motivo_texto", "Motivo SAT", 170)
        ConfigurarColumna("uuid_sustitucion", "UUID sustituto", 270)
        ConfigurarColumna("estado_actual", "Estado actual", 100)
        ConfigurarColumna("usuario", "Cancelo", 140)
        ConfigurarColumna("fecha_timbrado", "Timbrado", 140)
        ' Internal id and code columns stay in the data but are hidden from view.
        For Each oculta In {"documento_id", "motivo", "uuid_vigente"}
            If grid.Columns.Contains(oculta) Then grid.Columns(oculta).Visible = False
        Next
        If grid.Columns.Contains("total") Then
            grid.Columns("total").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            ' The total uses the shared grid number format, right-aligned so amounts line up.
            grid.Columns("total").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        End If
    End Sub

    ''' <summary>
    ''' Silently skips names the table does not contain, so a result missing a column does not
    ''' throw.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
