''' <summary>
''' Lists vehicles whose insurance policy or inspection, and drivers whose licence, fall within a
''' threshold of days, as returned by `ClienteApi`. The constructor builds both grids, runs one
''' search straight away and then applies the theme. Each search reads the threshold and binds both
''' grids. After binding, it relabels and sizes the known columns and hides `id`. It then tints
''' every row whose day count is negative. The columns are set up again after each binding because
''' they come from whatever data was just bound.
''' </summary>
Public Class VencimientosLogisticaForm

    Public Sub New()
        Me.Text = "Vencimientos (seguros, verificacion, licencias)"
        Me.Width = 1000
        Me.Height = 620
        ' `Construir` must run before `Buscar`, because `Buscar` reads the threshold text that
        ' `Construir` sets to "30".
        Construir()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        UiHelpers.AgregarCampo(Me, "Dias umbral", 20, 20, txtDiasUmbral, 80, 24, 130, Nothing)
        ' This starting value is the same as the fallback in `Buscar`, so the first search uses 30
        ' days either way.
        txtDiasUmbral.Text = "30"
        txtDiasUmbral.TextAlign = HorizontalAlignment.Right

        Dim btn As New Button With {.Text = "Buscar", .Left = 250, .Top = 17, .Width = 100, .Height = 26}
        ' The lambda drops the sender and event arguments, which VB allows through relaxed
        ' delegate conversion.
        AddHandler btn.Click, Sub() Buscar()
        Me.Controls.Add(btn)

        Me.Controls.Add(New Label With {
            .Text = "Vehiculos (poliza / verificacion)",
            .Left = 20, .Top = 58, .Width = 400,
            .Font = New Font(Me.Font.FontFamily, 9.0!, FontStyle.Bold)
        })
        gridVehiculos.SetBounds(20, 83, 940, 220)
        gridVehiculos.ReadOnly = True
        gridVehiculos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridVehiculos.AllowUserToAddRows = False
        gridVehiculos.RowHeadersVisible = False
        ' Autosizing stays off so the fixed widths that `ConfigurarColumna` sets after each
        ' binding are kept.
        gridVehiculos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(gridVehiculos)

        Me.Controls.Add(New Label With {
            .Text = "Choferes (licencia)",
            .Left = 20, .Top = 318, .Width = 300,
            .Font = New Font(Me.Font.FontFamily, 9.0!, FontStyle.Bold)
        })
        gridChoferes.SetBounds(20, 343, 940, 180)
        gridChoferes.ReadOnly = True
        gridChoferes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridChoferes.AllowUserToAddRows = False
        gridChoferes.RowHeadersVisible = False
        gridChoferes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(gridChoferes)
    End Sub

    Private Sub Buscar()
        Dim dias As Integer
        ' Text that does not parse, such as "" or "abc", falls back to 30. A negative number such
        ' as "-5" parses and is passed on unchanged.
        If Not Integer.TryParse(txtDiasUmbral.Text, dias) Then dias = 30
        Dim veh = ClienteApi.ObtenerVehiculosConVencimientosProximos(dias)
        gridVehiculos.DataSource = veh
        If gridVehiculos.Columns.Contains("id") Then gridVehiculos.Columns("id").Visible = False
        ' Columns missing from the result are skipped by `ConfigurarColumna`, so a smaller result
        ' set does not throw.
        ConfigurarColumna(gridVehiculos, "placa", "Placa", 90)
        ConfigurarColumna(gridVehiculos, "aseguradora", "Aseguradora", 160)
        ConfigurarColumna(gridVehiculos, "numero_poliza", "No. poliza", 120)
        ConfigurarColumna(gridVehiculos, "poliza_vigencia_hasta", "Poliza vence", 100)
        ConfigurarColumna(gridVehiculos, "dias_poliza", "Dias (poliza)", 100)
        ConfigurarColumna(gridVehiculos, "verificacion_vigencia_hasta", "Verificacion vence", 130)
        ConfigurarColumna(gridVehiculos, "dias_verificacion", "Dias (verif.)", 100)
        ' Highlighting runs last, once the rows for the new data source exist.
        ResaltarVencidos(gridVehiculos, New String() {"dias_poliza", "dias_verificacion"})

        ' Drivers use the same threshold that the vehicle query just used.
        Dim cho = ClienteApi.ObtenerChoferesConLicenciaProxima(dias)
        gridChoferes.DataSource = cho
        If gridChoferes.Columns.Contains("id") Then gridChoferes.Columns("id").Visible = False
        ConfigurarColumna(gridChoferes, "codigo", "Codigo", 90)
        ConfigurarColumna(gridChoferes, "nombre", "Nombre", 220)
        ConfigurarColumna(gridChoferes, "licencia_numero", "No. licencia", 140)
        ConfigurarColumna(gridChoferes, "licencia_vigencia_hasta", "Licencia vence", 120)
        ConfigurarColumna(gridChoferes, "dias_licencia", "Dias", 90)
        ResaltarVencidos(gridChoferes, New String() {"dias_licencia"})
    End Sub

    Private Sub ConfigurarColumna(ByVal g As DataGridView, ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' A row is tinted when any listed column holds a negative number. For example, `dias_poliza` =
    ''' 12 and `dias_verificacion` = -3 tints the row, and `Exit For` skips the remaining checks.
    ''' Null and DBNull cells never tint a row.
    ''' </summary>
    Private Sub ResaltarVencidos(ByVal g As DataGridView, ByVal columnasDias As String())
        For Each fila As DataGridViewRow In g.Rows
            For Each col In columnasDias
                If g.Columns.Contains(col) Then
                    Dim valor = fila.Cells(col).Value
                    If valor IsNot Nothing AndAlso Not IsDBNull(valor) AndAlso Convert.ToInt32(valor) < 0 Then
                        ' `DefaultCellStyle` colours the whole row, not only the cell that
                        ' matched.
                        fila.DefaultCellStyle.BackColor = Color.FromArgb(254, 226, 226)
                        Exit For
                    End If
                End If
            Next
        Next
    End Sub
End Class
