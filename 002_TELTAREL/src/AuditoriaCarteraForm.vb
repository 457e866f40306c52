''' <summary>
''' Auditoria de cartera: las escrituras en los movimientos de cuentas por cobrar y por pagar hechas fuera
''' de la aplicacion o que tocaron el historial (GET /api/tesoreria/auditoria/sospechosas con la tabla de
''' la cartera), y la evidencia de cada registro (GET /api/tesoreria/auditoria/evidencia).
''' </summary>
Public Class AuditoriaCarteraForm
    Inherits Form

    ''' <summary>
    ''' The order matches the combo's items: index 0 is receivables and index 1 is payables.
    ''' </summary>
    Private Shared ReadOnly Tablas As String() = {"cxc_movimientos", "cxp_movimientos"}

    Private ReadOnly cboCartera As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly gridSospechosas As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly gridEvidencia As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}
    Private ReadOnly lblEstado As New Label

    Public Sub New()
        Text = "Auditoria de cartera"
        Width = 1150
        Height = 680
        StartPosition = FormStartPosition.CenterScreen

        UiHelpers.AgregarCampo(Me, "Cartera", 20, 14, cboCartera, 200, 24, 60)
        ' The range starts 30 days back, while the end picker keeps its default of today.
        dtpDesde.Value = Date.Today.AddDays(-30)
        UiHelpers.AgregarCampo(Me, "Del", 300, 14, dtpDesde, 110, 24, 35)
        UiHelpers.AgregarCampo(Me, "al", 455, 14, dtpHasta, 110, 24, 25)
        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 600, .Top = 12, .Width = 90, .Height = 28}
        lblEstado.SetBounds(710, 16, 420, 24)
        gridSospechosas.SetBounds(20, 50, 1100, 330)
        gridSospechosas.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Dim lblEvidencia As New Label With {.Text = "Evidencia del registro elegido", .Left = 20, .Top = 388, .Width = 400}
        gridEvidencia.SetBounds(20, 410, 1100, 220)
        gridEvidencia.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange({btnBuscar, lblEstado, gridSospechosas, lblEvidencia, gridEvidencia})
        cboCartera.Items.AddRange({"Cuentas por cobrar", "Cuentas por pagar"})
        cboCartera.SelectedIndex = 0
        AddHandler btnBuscar.Click, Sub() Buscar()
        AddHandler gridSospechosas.SelectionChanged, AddressOf MostrarEvidencia
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' The first search runs once the form loads rather than in the constructor.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        Buscar()
    End Sub

    Private Sub Buscar()
        ' A start date after the end date stops the search with a red message.
        If dtpDesde.Value.Date > dtpHasta.Value.Date Then Avisar("La fecha inicial es posterior a la final.", False) : Return
        Try
            Dim dt = ClienteApi.ObtenerEscriturasSospechosasDinero(dtpDesde.Value.Date, dtpHasta.Value.Date, Tablas(cboCartera.SelectedIndex))
            ' The handler is unhooked while the grid rebinds, so filling it does not fetch
            ' evidence for a row nobody picked.
            RemoveHandler gridSospechosas.SelectionChanged, AddressOf MostrarEvidencia
            gridSospechosas.DataSource = dt
            ' Clearing the selection leaves no row chosen, and evidence is fetched only after the
            ' user clicks one.
            gridSospechosas.ClearSelection()
            AddHandler gridSospechosas.SelectionChanged, AddressOf MostrarEvidencia
            gridEvidencia.DataSource = Nothing
            ' The message is green only when there are no suspicious writes; any rows found show
            ' it in red.
            Avisar(If(dt.Rows.Count = 0, "Sin escrituras sospechosas en el periodo.", dt.Rows.Count & " escrituras sospechosas."), dt.Rows.Count = 0)
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub MostrarEvidencia(sender As Object, e As EventArgs)
        ' After ClearSelection the grid can still have a CurrentRow, so a real selection is also
        ' required.
        If gridSospechosas.CurrentRow Is Nothing OrElse gridSospechosas.SelectedRows.Count = 0 Then Return
        Try
            ' The table and record id come from the suspicious row itself, so the same call serves
            ' both receivables and payables.
            gridEvidencia.DataSource = ClienteApi.ObtenerEvidenciaDinero(Convert.ToString(gridSospechosas.CurrentRow.Cells("tabla").Value),
                                                                            Convert.ToString(gridSospechosas.CurrentRow.Cells("registro_id").Value))
        Catch ex As Exception
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        ' Green means good news and red means a warning or an error.
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
