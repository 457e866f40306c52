''' <summary>
''' Shows transfer incidents (shortages and damaged goods) in a read-only grid, filtered by reason
''' and a date range. The constructor builds the controls, runs a first query with default filters,
''' then applies the visual theme. Each query asks ClienteApi for a DataTable, binds it to the grid,
''' hides the id column and sets headers and widths for the known columns through ConfigurarColumna.
''' The print button sends the grid to modImpresionGrid.ImprimirGrid with a subtitle built from the
''' current filter values. Construir must run before any query, because Consultar reads the combo
''' and both date pickers.
''' </summary>
Public Class ReporteIncidenciasTraspasoForm
    Inherits Form

    Private ReadOnly cboMotivo As New ComboBox
    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView

    Public Sub New()
        Text = "Incidencias de traspaso (faltantes y mercancia dañada)"
        Width = 1150 : Height = 580
        ' This has to come before the first query, since the combo items, selected index and
        ' picker defaults are only set inside Construir.
        Construir()
        ' The first load uses the defaults: all reasons, from one month ago to today.
        Consultar(Nothing, EventArgs.Empty)
        ' The theme is applied last, once every control has been created and the grid has been
        ' bound.
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Motivo", .Left = 20, .Top = 20, .Width = 55})
        cboMotivo.SetBounds(80, 17, 150, 24) : cboMotivo.DropDownStyle = ComboBoxStyle.DropDownList
        cboMotivo.Items.AddRange(New Object() {"(todos)", "FALTANTE", "DANADA"}) : cboMotivo.SelectedIndex = 0
        Controls.Add(cboMotivo)
        Controls.Add(New Label() With {.Text = "Desde", .Left = 250, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(300, 17, 120, 24) : dtpDesde.Value = Date.Today.AddMonths(-1)
        Controls.Add(dtpDesde)
        Controls.Add(New Label() With {.Text = "Hasta", .Left = 430, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(480, 17, 120, 24) : dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnConsulta As New Button() With {.Text = "Consultar", .Left = 620, .Top = 16, .Width = 110}
        AddHandler btnConsulta.Click, AddressOf Consultar
        Controls.Add(btnConsulta)

        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Left = 740, .Top = 16, .Width = 110}
        AddHandler btnImprimir.Click, Sub()
                                          ' The subtitle is read from the filter controls at the
                                          ' moment of printing.
                                          modImpresionGrid.ImprimirGrid(grid, "Incidencias de traspaso",
                                                                        SubtituloActual(), Nothing, Nothing)
                                      End Sub
        Controls.Add(btnImprimir)

        grid.SetBounds(20, 56, 1090, 470)
        grid.ReadOnly = True : grid.AllowUserToAddRows = False
        ' Turning auto-size off lets the fixed widths set by ConfigurarColumna take effect instead
        ' of being recalculated.
        grid.RowHeadersVisible = False : grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Function SubtituloActual() As String
        Return "Motivo: " & cboMotivo.Text & "   Del " & dtpDesde.Value.ToString(FormatoPos.FormatoFecha) &
            " al " & dtpHasta.Value.ToString(FormatoPos.FormatoFecha)
    End Function

    Private Sub Consultar(sender As Object, e As EventArgs)
        ' Nothing means every reason. Any other text is passed as selected.
        Dim motivo As String = If(cboMotivo.Text = "(todos)", Nothing, cboMotivo.Text)
        Dim dt As DataTable = ClienteApi.ObtenerReporteIncidencias(dtpDesde.Value, dtpHasta.Value, motivo)
        ' The grid generates its columns again on each bind, so the hidden id and every header and
        ' width below must be reapplied after each query.
        grid.DataSource = dt
        ' The id column stays in the table but is not shown.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("rama", "Rama", 110)
        ConfigurarColumna("folio", "Folio", 100)
        ConfigurarColumna("fecha", "Fecha", 120)
        ConfigurarColumna("estatus", "Estatus", 90)
        ConfigurarColumna("motivo", "Motivo", 90)
        ConfigurarColumna("almacen_destino", "Almacen destino", 150)
        ConfigurarColumna("usuario", "Usuario", 120)
        ConfigurarColumna("codigo_articulo", "Codigo", 90)
        ConfigurarColumna("descripcion_articulo", "Articulo", 200)
        ConfigurarColumna("cantidad", "Cantidad", 80)
        ConfigurarColumna("unidad", "Unidad", 70)
        ConfigurarColumna("observaciones", "Observaciones", 220)
    End Sub

    ''' <summary>
    ''' Called after each bind; columns absent from the result are ignored.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado : grid.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
