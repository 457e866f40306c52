''' <summary>
''' Lists, in two read-only grids, the vehicle and driver tables that ClienteApi returns for a
''' threshold of days typed by the user. The constructor builds the controls, runs a first search
''' with the default of 30, and then applies the theme. The Buscar button repeats the search with
''' the current threshold. Each search rebinds both grids, hides any id column, and relabels and
''' sizes the known columns through ConfigurarColumna. ResaltarVencidos then tints every row whose
''' day-count column holds a negative number.
''' </summary>
Public Class VencimientosLogisticaForm
    Inherits Form

    Private ReadOnly txtDiasUmbral As New TextBox()
    Private ReadOnly gridVehiculos As New DataGridView()
    Private ReadOnly gridChoferes As New DataGridView()

    Public Sub New()
        Text = "Vencimientos (seguros, verificacion, licencias)"
        Width = 1000
        Height = 620
        Construir()
        ' Filling the grids here means the form opens with results already shown, using the
        ' default threshold set in Construir.
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Dias umbral", 20, 20, txtDiasUmbral, 80, 24, 130, Nothing)
        txtDiasUmbral.Text = "30"
        txtDiasUmbral.TextAlign = HorizontalAlignment.Right
        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 250, .Top = 17, .Width = 100, .Height = 26}
        AddHandler btnBuscar.Click, AddressOf Buscar
        Controls.Add(btnBuscar)

        Controls.Add(New Label() With {.Text = "Vehiculos (poliza / verificacion)", .Left = 20, .Top = 58, .Width = 400, .Font = New Font(Font.FontFamily, 9, FontStyle.Bold)})
        gridVehiculos.SetBounds(20, 83, 940, 220)
        gridVehiculos.ReadOnly = True
        gridVehiculos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridVehiculos.AllowUserToAddRows = False
        gridVehiculos.RowHeadersVisible = False
        ' Autosizing is off, so the fixed widths that ConfigurarColumna sets after each binding
        ' stay as set.
        gridVehiculos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(gridVehiculos)

        Controls.Add(New Label() With {.Text = "Choferes (licencia)", .Left = 20, .Top = 318, .Width = 300, .Font = New Font(Font.FontFamily, 9, FontStyle.Bold)})
        gridChoferes.SetBounds(20, 343, 940, 180)
        gridChoferes.ReadOnly = True
        gridChoferes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridChoferes.AllowUserToAddRows = False
        gridChoferes.RowHeadersVisible = False
        gridChoferes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(gridChoferes)
    End Sub

    Private Sub Buscar()
        Dim dias As Integer
        ' Text that does not parse as an integer, such as "abc", falls back to 30, while a parsed
        ' negative value is passed through unchanged.
        If Not Integer.TryParse(txtDiasUmbral.Text, dias) Then
            dias = 30
        End If

        Dim vehiculos As DataTable = ClienteApi.ObtenerVehiculosConVencimientosProximos(dias)
        gridVehiculos.DataSource = vehiculos
        ' Columns come from the returned table, so each one is touched only if present; a missing
        ' column is skipped here and in ConfigurarColumna without error.
        If gridVehiculos.Columns.Contains("id") Then gridVehiculos.Columns("id").Visible = False
        ConfigurarColumna(gridVehiculos, "placa", "Placa", 90)
        ConfigurarColumna(gridVehiculos, "aseguradora", "Aseguradora", 160)
        ConfigurarColumna(gridVehiculos, "numero_poliza", "No. poliza", 120)
        ConfigurarColumna(gridVehiculos, "poliza_vigencia_hasta", "Poliza vence", 100)
        ConfigurarColumna(gridVehiculos, "dias_poliza", "Dias (poliza)", 100)
        ConfigurarColumna(gridVehiculos, "verificacion_vigencia_hasta", "Verificacion vence", 130)
        ConfigurarColumna(gridVehiculos, "dias_verificacion", "Dias (verif.)", 100)
        ResaltarVencidos(gridVehiculos, {"dias_poliza", "dias_verificacion"})

        Dim choferes As DataTable = ClienteApi.ObtenerChoferesConLicenciaProxima(dias)
        gridChoferes.DataSource = choferes
        If gridChoferes.Columns.Contains("id") Then gridChoferes.Columns("id").Visible = False
        ConfigurarColumna(gridChoferes, "codigo", "Codigo", 90)
        ConfigurarColumna(gridChoferes, "nombre", "Nombre", 220)
        ConfigurarColumna(gridChoferes, "licencia_numero", "No. licencia", 140)
        ConfigurarColumna(gridChoferes, "licencia_vigencia_hasta", "Licencia vence", 120)
        ConfigurarColumna(gridChoferes, "dias_licencia", "Dias", 90)
        ResaltarVencidos(gridChoferes, {"dias_licencia"})
    End Sub

    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Colours a whole row light red when any listed day column is below zero. For example,
    ''' dias_poliza = -3 tints the row, while 0 or 12 leave it unchanged. Columns absent from the
    ''' grid are skipped, and so are Nothing or DBNull cells.
    ''' </summary>
    Private Sub ResaltarVencidos(g As DataGridView, columnasDias As String())
        For Each fila As DataGridViewRow In g.Rows
            For Each nombre As String In columnasDias
                If Not g.Columns.Contains(nombre) Then Continue For
                Dim v As Object = fila.Cells(nombre).Value
                If v Is Nothing OrElse IsDBNull(v) Then Continue For
                If Convert.ToInt32(v) < 0 Then
                    fila.DefaultCellStyle.BackColor = Color.FromArgb(254, 226, 226)
                    ' One negative column is enough, so the remaining columns of this row are not
                    ' checked.
                    Exit For
                End If
            Next
        Next
    End Sub

End Class
