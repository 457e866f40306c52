' Lists missing or damaged goods recorded on transfers, for a date range and an optional reason,
' in a fixed-size read-only grid. The constructor builds the controls with a default range from
' one month ago to today and runs the first query right away. Consultar serves both as the
' button's click handler and as that first call, and it relabels the returned columns. Printing
' reuses the grid, with a subtitle made from the current reason and dates.
Imports System.Windows.Forms

''' <summary>Reporte de las mercancias faltantes o danadas registradas en los
''' traspasos. Acepta un rango de fechas y un motivo (faltante o danada); se
''' consulta al abrir y cada vez que se presiona "Consultar".</summary>
Public Class ReporteIncidenciasTraspasoForm
    Inherits Form

    Public Sub New()
        Me.Text = "Incidencias de traspaso (faltantes y mercancia dañada)"
        Me.Width = 1150
        Me.Height = 580
        Construir()
        ' This passes Nothing and EventArgs.Empty so the click-handler signature can be reused for
        ' the first query.
        Consultar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim lblMotivo As New Label() With {.Text = "Motivo", .Left = 20, .Top = 20, .Width = 55}
        Me.Controls.Add(lblMotivo)
        cboMotivo.SetBounds(80, 17, 150, 24)
        cboMotivo.DropDownStyle = ComboBoxStyle.DropDownList
        cboMotivo.Items.AddRange(New Object() {"(todos)", "FALTANTE", "DANADA"})
        cboMotivo.SelectedIndex = 0
        Me.Controls.Add(cboMotivo)

        Dim lblDesde As New Label() With {.Text = "Desde", .Left = 250, .Top = 20, .Width = 50}
        Me.Controls.Add(lblDesde)
        dtpDesde.SetBounds(300, 17, 120, 24)
        ' With today as the end date, the default range covers the last calendar month, e.g. from
        ' the 15th of the previous month to the 15th of this one.
        dtpDesde.Value = Date.Today.AddMonths(-1)
        Me.Controls.Add(dtpDesde)

        Dim lblHasta As New Label() With {.Text = "Hasta", .Left = 430, .Top = 20, .Width = 50}
        Me.Controls.Add(lblHasta)
        dtpHasta.SetBounds(480, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Me.Controls.Add(dtpHasta)

        Dim btnConsultar As New Button() With {.Text = "Consultar", .Left = 620, .Top = 16, .Width = 110}
        AddHandler btnConsultar.Click, AddressOf Consultar
        Me.Controls.Add(btnConsultar)

        Dim btnImprimir As New Button() With {.Text = "Imprimir...", .Left = 740, .Top = 16, .Width = 110}
        AddHandler btnImprimir.Click, Sub(s, ev) ImprimirGrid(grid, "Incidencias de traspaso", SubtituloActual(), Nothing, Nothing)
        Me.Controls.Add(btnImprimir)

        grid.SetBounds(20, 56, 1090, 470)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)
    End Sub

    Private Function SubtituloActual() As String
        Return "Motivo: " & cboMotivo.Text & "   Del " & dtpDesde.Value.ToString(FormatoPos.FormatoFecha) & " al " & dtpHasta.Value.ToString(FormatoPos.FormatoFecha)
    End Function

    Private Sub Consultar(ByVal sender As Object, ByVal e As EventArgs)
        Dim motivo As String = If(cboMotivo.Text = "(todos)", Nothing, cboMotivo.Text)
        Dim dt As DataTable = ClienteApi.ObtenerReporteIncidencias(dtpDesde.Value, dtpHasta.Value, motivo)
        grid.DataSource = dt
        ' The id column is hidden rather than removed, so it stays in the bound DataTable.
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

    Private Sub ConfigurarColumna(ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        ' Columns the server does not return are skipped, so a missing field leaves the other
        ' columns labelled.
        If Not grid.Columns.Contains(nombre) Then Return
        grid.Columns(nombre).HeaderText = encabezado
        grid.Columns(nombre).Width = ancho
    End Sub

End Class
