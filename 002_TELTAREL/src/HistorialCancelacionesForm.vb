''' <summary>
''' Kardex de documentos cancelados (quien, cuando, por que) entre dos fechas, con filtro de texto y
''' de usuario. GET /api/auditoria/cancelaciones.
''' </summary>
Public Class HistorialCancelacionesForm
    Inherits Form

    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly txtUsuario As New TextBox
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
    Private ReadOnly lblConteo As New Label With {.AutoSize = False, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}

    Public Sub New()
        Text = "Historial de cancelaciones"
        Size = New Size(1250, 740)
        StartPosition = FormStartPosition.CenterScreen
        ' The range starts 30 days back, and dtpHasta keeps its default of today.
        dtpDesde.Value = Date.Today.AddDays(-30)
        UiHelpers.AgregarCampo(Me, "Desde", 16, 16, dtpDesde, 120, 24, 55, Nothing)
        UiHelpers.AgregarCampo(Me, "Hasta", 210, 16, dtpHasta, 120, 24, 55, Nothing)
        UiHelpers.AgregarCampo(Me, "Buscar", 404, 16, txtFiltro, 200, 24, 60, Nothing)
        UiHelpers.AgregarCampo(Me, "Usuario", 680, 16, txtUsuario, 140, 24, 60, Nothing)
        Dim btnConsultar As New Button With {.Text = "Consultar", .Left = 900, .Top = 14, .Width = 120, .Height = 28}
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Left = 1028, .Top = 14, .Width = 120, .Height = 28}
        AddHandler btnConsultar.Click, Sub() Consultar()
        ' Prints the grid with the form title and uses the chosen date range as the subtitle.
        AddHandler btnImprimir.Click, Sub() modImpresionGrid.ImprimirGrid(grid, Text, dtpDesde.Value.ToShortDateString() & " - " & dtpHasta.Value.ToShortDateString(), Nothing, Nothing)
        ' Grid and count label are sized from the client area at construction, and their anchors
        ' make them follow later resizes.
        grid.SetBounds(16, 56, ClientSize.Width - 32, ClientSize.Height - 100)
        lblConteo.SetBounds(16, ClientSize.Height - 36, ClientSize.Width - 32, 24)
        Controls.AddRange({btnConsultar, btnImprimir, grid, lblConteo})
        TemaVisual.AplicarTema(Me)
        ' The first query runs at the end of construction, so the form opens already showing the
        ' last 30 days.
        Consultar()
    End Sub

    Private Sub Consultar()
        Try
            ' Only the date part is sent, as yyyy-MM-dd. The text filters are URL-escaped so an &
            ' or a space cannot split the query ("a&b" is sent as a%26b), and modulo is always
            ' sent empty.
            Dim tabla = ClienteApi.ApiTabla($"/api/auditoria/cancelaciones?desde={dtpDesde.Value.Date:yyyy-MM-dd}&hasta={dtpHasta.Value.Date:yyyy-MM-dd}" &
                                            $"&filtro={Uri.EscapeDataString(txtFiltro.Text.Trim())}&usuario={Uri.EscapeDataString(txtUsuario.Text.Trim())}&modulo=")
            ' The returned table replaces the grid's contents, with columns sized to all cells.
            ' Errors go to a message box because this form has no status line.
            grid.DataSource = tabla
            lblConteo.Text = tabla.Rows.Count & " cancelacion(es)"
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
