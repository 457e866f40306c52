' Loads the ranch catalog once when the form is shown. After that, each Consultar call fetches six
' datasets from the statistics API for the chosen period and ranch and keeps them in fields.
' PintarKpis and Pintar read only those fields, so switching tabs redraws without going back to
' the server. Each tab view fills the chart, builds its grid table through Tabla and then
' PonerTabla, and sets ligaGrafica and ligaRenglon. Those two turn a bar index or a data row into
' a report code plus filter values for AbrirReporte. Filters are built with V and LigaMes, which
' drop empty values, so "all ranches" just leaves the ranch filter out. An environment-driven QA
' routine replays chart clicks through the same path and writes a text log.
Imports System.IO

''' <summary>Estadísticas del módulo agrícola: indicadores arriba y pestañas con una gráfica y
''' una tabla debajo, con el mismo filtro de periodo y rancho. El clic en una barra o en un
''' renglón abre el reporte de solo lectura ya filtrado.</summary>
Partial Public Class EstadisticasAgricolaForm
    Inherits Form

    ''' <summary>
    ''' Base route; every request in this form appends a sub-route and its query string to it.
    ''' </summary>
    Private Const Api = "/api/agricola/estadisticas"
    ''' <summary>
    ''' Invariant culture keeps API dates as yyyy-MM-dd and numbers with a dot decimal whatever the
    ''' user's locale; it is also used to parse month keys.
    ''' </summary>
    Private Shared ReadOnly Inv As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
    ''' <summary>
    ''' Each entry is key and caption. The key goes into the tab button's Tag and is compared with
    ''' pestana in PintarPestanas and Pintar; a key not matched in Pintar's Select Case falls to the
    ''' remittance view.
    ''' </summary>
    Private Shared ReadOnly Pestanas As String()() = {
        New String() {"superficie", "Cultivos en producción"},
        New String() {"rendimiento", "Rendimiento"},
        New String() {"costo", "Costo por caja"},
        New String() {"cosecha", "Cosecha por mes"},
        New String() {"remisiones", "Remitido contra liquidado"},
        New String() {"merma", "Merma"}}
    ''' <summary>
    ''' Indexed by month number minus one in MesTxt.
    ''' </summary>
    Private Shared ReadOnly Meses As String() = {"ene", "feb", "mar", "abr", "may", "jun",
                                                  "jul", "ago", "sep", "oct", "nov", "dic"}

    ''' <summary>
    ''' Stays Nothing until Arrancar loads the catalog; Consultar checks it, so no statistics are
    ''' queried if that load failed.
    ''' </summary>
    Private ranchos As List(Of EstadisticasAgricolaPos.Opcion)
    ''' <summary>
    ''' Nothing means all ranches. ranchoNombre is kept beside it because the cost rows are matched
    ''' by uppercase name, not by id.
    ''' </summary>
    Private ranchoId As Integer?
    Private ranchoNombre As String = ""
    Private pestana As String = "superficie"

    ''' <summary>
    ''' These six fields hold the results of the last successful Consultar; Pintar uses sup being
    ''' set as the sign that data has arrived.
    ''' </summary>
    Private merma As List(Of EstadisticasAgricolaPos.FilaMerma)
    Private sup As List(Of EstadisticasAgricolaPos.Barra)
    Private cods As List(Of EstadisticasAgricolaPos.FilaCodigo)
    Private remi As List(Of EstadisticasAgricolaPos.Barra)
    Private costo As EstadisticasAgricolaPos.CostoRanchos
    Private cosecha As List(Of EstadisticasAgricolaPos.Barra)

    ''' <summary>
    ''' Set by whichever view was drawn last. The chart link takes the bar index into the exact list
    ''' that view charted, so the index only maps back correctly while that ordering is kept.
    ''' </summary>
    Private ligaRenglon As Func(Of DataRow, (codigo As String, valores As Dictionary(Of String, String)))
    Private ligaGrafica As Func(Of Integer, (codigo As String, valores As Dictionary(Of String, String)))
    ''' <summary>
    ''' While True, Consultar returns without querying.
    ''' </summary>
    Private armando As Boolean
    ''' <summary>
    ''' Column name to format code, rebuilt by every Tabla call and read by PonerTabla, so a table
    ''' must go through Tabla before it is handed to PonerTabla.
    ''' </summary>
    Private ReadOnly formatos As New Dictionary(Of String, String)
    ''' <summary>
    ''' True when the grid's last row is the synthetic TOTAL row; AbrirRenglon relies on it to
    ''' ignore that row.
    ''' </summary>
    Private hayTotal As Boolean
    ''' <summary>
    ''' One tooltip shared by all KPI buttons; its entries are cleared before the buttons are
    ''' rebuilt.
    ''' </summary>
    Private ReadOnly tipKpi As New ToolTip

    Public Sub New()
        Text = "Estadísticas agrícolas"
        Width = 1500
        Height = 900
        MinimumSize = New Size(760, 560)
        StartPosition = FormStartPosition.CenterScreen
        dtpHasta.Value = Date.Today
        ' Default period runs from the first day of the same month one year back to today; if
        ' today falls in March, Desde is March 1 of the previous year.
        dtpDesde.Value = New Date(Date.Today.Year - 1, Date.Today.Month, 1)

        Dim arriba As New Panel With {.Dock = DockStyle.Top, .Height = 196,
                                      .Padding = New Padding(12, 8, 12, 0)}
        UiHelpers.AgregarCampo(arriba, "Rancho", 12, 10, txtRancho, 170, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The F9 search builds a fresh list from TablaRanchos each time it opens and passes the
        ' chosen id to ElegirRancho.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtRancho, "Buscar rancho (F9)",
            Function() New BuscarEnListaAgricolaForm("Rancho", TablaRanchos()),
            AddressOf ElegirRancho, Nothing)
        btnTodos.Location = New Point(txtRancho.Right + 34, 9)
        AddHandler btnTodos.Click, Sub() ElegirRancho(0)
        arriba.Controls.Add(btnTodos)
        UiHelpers.AgregarCampo(arriba, "Desde", btnTodos.Right + 12, 10, dtpDesde, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(arriba, "Hasta", dtpDesde.Right + 12, 10, dtpHasta, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Closing the calendar queries at once. Leaving the field queries only when the date
        ' differs from the one Consultar stored in Tag, so tabbing through an unchanged date does
        ' not refetch.
        AddHandler dtpDesde.CloseUp, Sub() Consultar()
        AddHandler dtpHasta.CloseUp, Sub() Consultar()
        AddHandler dtpDesde.Leave, Sub()
                                       If dtpDesde.Tag Is Nothing OrElse CDate(dtpDesde.Tag) <> dtpDesde.Value.Date Then Consultar()
                                   End Sub
        AddHandler dtpHasta.Leave, Sub()
                                       If dtpHasta.Tag Is Nothing OrElse CDate(dtpHasta.Tag) <> dtpHasta.Value.Date Then Consultar()
                                   End Sub

        ' The Resize handler re-spreads the KPI widths whenever the panel width changes.
        pnlKpis.SetBounds(12, 46, arriba.Width - 24, 98)
        pnlKpis.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        arriba.Controls.Add(pnlKpis)
        AddHandler pnlKpis.Resize, Sub() AjustarKpis()
        pnlTabs.SetBounds(12, 152, arriba.Width - 24, 40)
        pnlTabs.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        For Each p In Pestanas
            ' The key is copied into a loop-local variable so each button's handler keeps its own
            ' tab key.
            Dim clave = p(0)
            Dim boton As New Button With {.Text = p(1), .Tag = clave, .AutoSize = True,
                                          .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                                          .MinimumSize = New Size(0, 32), .Height = 32,
                                          .Margin = New Padding(0, 0, 6, 0)}
            AddHandler boton.Click, Sub() IrPestana(clave)
            pnlTabs.Controls.Add(boton)
        Next
        arriba.Controls.Add(pnlTabs)
        pnlTabs.WrapContents = True
        ' When the tab buttons wrap to a second row, this grows pnlTabs to the lowest button
        ' bottom plus 4 (never below 40) and then grows the top panel to end 4 px under it. Each
        ' size is assigned only when it differs.
        AddHandler pnlTabs.Layout, Sub()
                                       Dim alto = 40
                                       For Each bt As Control In pnlTabs.Controls
                                           alto = Math.Max(alto, bt.Bottom + 4)
                                       Next
                                       If pnlTabs.Height <> alto Then pnlTabs.Height = alto
                                       If arriba.Height <> pnlTabs.Bottom + 4 Then arriba.Height = pnlTabs.Bottom + 4
                                   End Sub

        Dim pnlTop As New Panel With {.Dock = DockStyle.Top, .Height = 70,
                                      .Padding = New Padding(12, 6, 12, 0)}
        lblTitulo.Location = New Point(12, 6)
        lblSub.SetBounds(12, 30, pnlTop.Width - 24, 18)
        lblSub.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblAviso.SetBounds(12, 49, pnlTop.Width - 24, 18)
        lblAviso.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlTop.Controls.AddRange({lblTitulo, lblSub, lblAviso})
        Dim tip As New ToolTip
        ' The notice label is one line of fixed height, so the tooltip lets a long notice be read
        ' whole.
        AddHandler lblAviso.TextChanged, Sub() tip.SetToolTip(lblAviso, lblAviso.Text)
        grafica.Location = New Point(12, 0)
        pnlGrafica.Controls.Add(grafica)
        ' The chart follows the panel width minus its 12 px margins on each side, but never goes
        ' below 300 px.
        AddHandler pnlGrafica.Resize, Sub() grafica.Width = Math.Max(300, pnlGrafica.ClientSize.Width - 24)
        ' When no view has set a chart link, AbrirLiga receives an empty tuple whose code is
        ' Nothing and opens nothing.
        AddHandler grafica.ElementoClic, Sub(i) AbrirLiga(If(ligaGrafica IsNot Nothing, ligaGrafica(i), Nothing))

        grid.Dock = DockStyle.Fill
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        AddHandler grid.CellDoubleClick,
            Sub(s, e)
                ' Double-clicking the column header gives RowIndex -1 and is ignored.
                If e.RowIndex >= 0 Then AbrirRenglon()
            End Sub
        AddHandler grid.KeyDown,
            Sub(s, e)
                If e.KeyCode = Keys.Enter Then
                    ' Marking the key handled stops the grid from moving to the next row, so the
                    ' row that was current is the one opened.
                    e.Handled = True
                    AbrirRenglon()
                End If
            End Sub
        Dim pnlGrid As New Panel With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 8, 12, 4)}
        pnlGrid.Controls.Add(grid)

        ' Docked controls added last are laid out first, so arriba stays at the very top, pnlTop
        ' sits under it, and the Fill grid takes whatever height the chart panel leaves.
        Controls.Add(pnlGrid)
        Controls.Add(pnlGrafica)
        Controls.Add(pnlTop)
        Controls.Add(arriba)
        TemaVisual.AplicarTema(Me)
        ConteoGrid.Mostrar(grid, False)
        ConteoGrid.FijarSustantivo(grid, "renglones")
        ' Loading waits for Shown so the window is already on screen before the network calls and
        ' any error box.
        AddHandler Shown, Sub() Arrancar()
        AddHandler Resize,
            Sub()
                ' The chart is redrawn on resize only once data exists and the window is not
                ' minimized.
                If sup IsNot Nothing AndAlso WindowState <> FormWindowState.Minimized Then grafica.Invalidate()
            End Sub
        ' Live-change notifications re-run the same query path as the date and ranch filters.
        CambiosEnVivo.Vincular(Me, AddressOf Consultar, Nothing)
    End Sub

    Private Sub Arrancar()
        ' If the catalog fails to load, the method returns with ranchos still Nothing, and every
        ' later Consultar call does nothing.
        Try
            ranchos = ClienteApi.ApiGet(Of List(Of EstadisticasAgricolaPos.Opcion))(Api & "/ranchos")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Tabs are painted before the first query so the default tab already shows as active.
        PintarPestanas()
        Consultar()
        Dim qa = Environment.GetEnvironmentVariable("TELTAREL_QA_ESTADISTICA")
        If Not String.IsNullOrEmpty(qa) Then ProbarClicYRegreso(qa)
    End Sub

    ' Prueba de QA: para cada "pestana:indice" (separados por coma) pica la gráfica, anota si se
    ' abrió un reporte, cuántos renglones trae, si tiene botón Regresar y qué filtros aplicó. Si
    ' TELTAREL_QA_ESTADISTICA_PNG trae un patrón con {n}, guarda ahí una imagen del reporte antes
    ' de regresar. Luego pulsa Regresar y anota lo que queda en Estadísticas. Todo queda en
    ' %TEMP%\teltarel_qa_estadistica.txt; una fila SIN REPORTE indica que el clic no abrió nada.
    Private Sub ProbarClicYRegreso(qa As String)
        Dim txt As New System.Text.StringBuilder
        For Each prueba In qa.Split(","c)
            ' Each entry must be "key:index"; a missing or non-numeric index throws inside the Try
            ' and is logged as an ERROR line for that entry.
            Dim p = prueba.Split(":"c)
            Try
                PicarGrafica(p(0), Integer.Parse(p(1), Inv))
                Dim rep = UltimoReporteAbierto
                If rep Is Nothing Then
                    txt.AppendLine(prueba & " | SIN REPORTE")
                    Continue For
                End If
                Application.DoEvents()
                ' Filters are read by pairing each label inside a GroupBox with the control found
                ' 8 px to its right and 4 px below its top. This works only with the viewer's
                ' label-beside-field layout.
                Dim filtros = String.Join("; ", Todos(rep).OfType(Of Label)() _
                    .Where(Function(l) l.Parent IsNot Nothing AndAlso TypeOf l.Parent Is GroupBox) _
                    .Select(Function(l) l.Text & "=" & l.Parent.GetChildAtPoint(
                        New Point(l.Right + 8, l.Top + 4))?.Text))
                Dim tab = Todos(rep).OfType(Of DataGridView)().FirstOrDefault()
                Dim reg = Todos(rep).OfType(Of Button)() _
                    .FirstOrDefault(Function(b) b.Name = "btnRegresarOrigen")
                txt.AppendLine(prueba & " | reporte: " & rep.Text & " | renglones: " &
                    If(tab Is Nothing, -1, tab.Rows.Count) & " | regresar: " &
                    If(reg Is Nothing, "NO HAY", reg.Text) & " | filtros: " & filtros)
                rep.Refresh()
                Dim patron = Environment.GetEnvironmentVariable("TELTAREL_QA_ESTADISTICA_PNG")
                If Not String.IsNullOrEmpty(patron) Then
                    ' The file name comes from the pattern with {n} replaced by the tab key, so
                    ' two checks on the same tab write the same file.
                    Using bmp As New Bitmap(rep.Width, rep.Height)
                        rep.DrawToBitmap(bmp, New Rectangle(0, 0, rep.Width, rep.Height))
                        bmp.Save(patron.Replace("{n}", p(0)), System.Drawing.Imaging.ImageFormat.Png)
                    End Using
                End If
                reg?.PerformClick()
                Application.DoEvents()
                ' When a TOTAL row was added this reads it, which shows whether the totals are
                ' still present after returning.
                Dim ult = grid.Rows(grid.Rows.Count - 1)
                txt.AppendLine("    ultimo renglon de la tabla: " & String.Join(" | ",
                    ult.Cells.Cast(Of DataGridViewCell)().Where(Function(cc) cc.Visible) _
                        .Select(Function(cc) CStr(cc.FormattedValue))))
                txt.AppendLine("    tras Regresar: reporte cerrado=" & CStr(rep.IsDisposed) &
                    " | pestana=" & pestana & " | rancho=" & txtRancho.Text & " | periodo=" & Periodo)
            Catch ex As Exception
                txt.AppendLine(prueba & " | ERROR " & ex.Message)
            End Try
        Next
        ' The log file is overwritten on each run rather than appended to.
        File.WriteAllText(Path.Combine(Path.GetTempPath(), "teltarel_qa_estadistica.txt"), txt.ToString())
    End Sub

    ' Catálogo para el buscador de ranchos; el renglón 0 es "Todos los ranchos".
    Private Function TablaRanchos() As DataTable
        Dim d As New DataTable
        d.Columns.Add("id", GetType(Integer))
        d.Columns.Add("Rancho", GetType(String))
        d.Rows.Add(0, "Todos los ranchos")
        ' Without a catalog, the table holds only the "all ranches" row.
        For Each r In If(ranchos, New List(Of EstadisticasAgricolaPos.Opcion))
            d.Rows.Add(r.Id, r.Nombre)
        Next
        Return d
    End Function

    ''' <summary>
    ''' An id that matches no ranch, 0 included, resets to all ranches. The "all" button is disabled
    ''' when no ranch is chosen, and every pick re-queries.
    ''' </summary>
    Private Sub ElegirRancho(id As Integer)
        Dim r = If(ranchos Is Nothing, Nothing, ranchos.FirstOrDefault(Function(x) x.Id = id))
        ranchoId = If(r IsNot Nothing, CType(r.Id, Integer?), Nothing)
        ranchoNombre = If(r Is Nothing, "", r.Nombre)
        txtRancho.Text = If(r Is Nothing, "Todos los ranchos", r.Nombre)
        btnTodos.Enabled = r IsNot Nothing
        Consultar()
    End Sub

    ''' <summary>
    ''' Only the date part goes to the API, in yyyy-MM-dd form.
    ''' </summary>
    Private ReadOnly Property Desde As String
        Get
            Return dtpDesde.Value.ToString("yyyy-MM-dd", Inv)
        End Get
    End Property
    Private ReadOnly Property Hasta As String
        Get
            Return dtpHasta.Value.ToString("yyyy-MM-dd", Inv)
        End Get
    End Property
    ''' <summary>
    ''' Readable period for titles and subtitles; the API uses Desde and Hasta instead.
    ''' </summary>
    Private ReadOnly Property Periodo As String
        Get
            Return FormatoPos.Fecha(dtpDesde.Value) & " al " & FormatoPos.Fecha(dtpHasta.Value)
        End Get
    End Property
    Private ReadOnly Property NombreRancho As String
        Get
            Return If(ranchoId Is Nothing, "Todos los ranchos", ranchoNombre)
        End Get
    End Property

    ' Trae de una vez lo que sostiene los KPI y todas las pestañas. El rancho elegido va a las
    ' consultas de superficie, códigos y cosecha; costo se filtra en pantalla.
    Private Sub Consultar()
        ' ranchos Nothing means the catalog never loaded. The date check below keeps an inverted
        ' range from reaching the API.
        If armando OrElse ranchos Is Nothing Then Return
        If dtpDesde.Value.Date > dtpHasta.Value.Date Then
            MessageBox.Show("La fecha Desde es posterior a Hasta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The queried dates are stored before the fetch, so the Leave handlers treat them as
        ' already queried even if the fetch then fails.
        dtpDesde.Tag = dtpDesde.Value.Date
        dtpHasta.Tag = dtpHasta.Value.Date
        ' For ranch 7 this gives "&rancho=7". Superficie sends a dummy "x=1" so the ranch part can
        ' still be appended with &, and it gets no period. Remisiones, costo and merma never get
        ' the ranch.
        Dim r = If(ranchoId Is Nothing, "", "&rancho=" & ranchoId.Value)
        Dim per = "desde=" & Desde & "&hasta=" & Hasta
        Try
            Cursor = Cursors.WaitCursor
            sup = ClienteApi.ApiGet(Of List(Of EstadisticasAgricolaPos.Barra))(Api & "/superficie?x=1" & r)
            cods = ClienteApi.ApiGet(Of List(Of EstadisticasAgricolaPos.FilaCodigo))(Api & "/codigos?" & per & r)
            remi = ClienteApi.ApiGet(Of List(Of EstadisticasAgricolaPos.Barra))(Api & "/remisiones?" & per)
            costo = ClienteApi.ApiGet(Of EstadisticasAgricolaPos.CostoRanchos)(Api & "/costo?" & per)
            cosecha = ClienteApi.ApiGet(Of List(Of EstadisticasAgricolaPos.Barra))(Api & "/cosecha?" & per & r)
            merma = ClienteApi.ApiGet(Of List(Of EstadisticasAgricolaPos.FilaMerma))(Api & "/merma?" & per)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Finally
            ' The cursor is restored in Finally, so it also comes back after an error box.
            Cursor = Cursors.Default
        End Try
        PintarKpis()
        Pintar()
    End Sub

    ' Cinco indicadores con los mismos datos de las pestañas; cada uno abre su reporte o su
    ' pestaña al picarlo. El ancho de cada botón lo reparte AjustarKpis.
    Private Sub PintarKpis()
        ' Old buttons are disposed before Clear because removing controls from a collection does
        ' not dispose them.
        tipKpi.RemoveAll()
        For Each viejo In pnlKpis.Controls.Cast(Of Control)().ToList()
            viejo.Dispose()
        Next
        pnlKpis.Controls.Clear()
        ' In sup, Valor is hectares and Valor2 is the count of active codes per crop.
        Dim ha = sup.Sum(Function(x) x.Valor)
        Dim cod = sup.Sum(Function(x) x.Valor2)
        Dim cajasPropias = cosecha.Sum(Function(x) x.Valor)
        Dim cajasCompradas = cosecha.Sum(Function(x) x.Valor2)
        ' Only codes with both boxes and hectares count toward yield, so the KPI matches the yield
        ' chart, which leaves out codes without harvest.
        Dim activos = cods.Where(Function(c) c.Cajas > 0 AndAlso c.Hectareas > 0).ToList()
        Dim haAct = activos.Sum(Function(c) c.Hectareas)
        Dim cajasAct = activos.Sum(Function(c) c.Cajas)
        ' Cost rows carry the ranch name in uppercase; a chosen ranch "El Alto" is compared as "EL
        ' ALTO", and only an exact match counts.
        Dim rN = If(ranchoId Is Nothing, Nothing, ranchoNombre.ToUpperInvariant())
        Dim activosR = costo.Ranchos.Where(Function(x) (rN Is Nothing OrElse x.Rancho = rN) AndAlso x.Cajas > 0 AndAlso x.Jornal + x.Destajo + x.Gasto > 0).ToList()
        Dim costoAct = activosR.Sum(Function(x) x.Jornal + x.Destajo + x.Gasto)
        Dim cajasCosto = activosR.Sum(Function(x) x.Cajas)
        Dim remiV = remi.Sum(Function(x) x.Valor)
        Dim remiL = remi.Sum(Function(x) x.Valor2)
        ' Empty when no ranch is chosen, so V leaves the ranch out of the report filter.
        Dim r0 = If(ranchoId Is Nothing, "", ranchoNombre)
        Kpi("Hectáreas en producción", N(ha, 2) & " ha",
            sup.Count & " cultivos · " & N(cod, 0) & " códigos activos",
            Sub() AbrirReporte("AGR_CICLOS", V("activos", "true", "rancho", r0)))
        Kpi("Cajas de cosecha propia", N(cajasPropias, 0),
            If(cajasCompradas > 0, "más " & N(cajasCompradas, 0) & " compradas a productores", "en el periodo"),
            Sub() AbrirReporte("AGR_LOTES", V("desde", Desde, "hasta", Hasta, "tipo", "COSECHA", "rancho", r0)))
        ' For example, 12,000 boxes on 40 active hectares shows "300 cajas/ha"; with no active
        ' hectares it shows a dash.
        Kpi("Rendimiento", If(haAct > 0, N(cajasAct / haAct, 0) & " cajas/ha", "—"),
            If(haAct > 0, N(cajasAct, 0) & " cajas en " & N(haAct, 2) & " ha", "sin superficie cosechada"),
            Sub() IrPestana("rendimiento"))
        Dim cu = If(cajasCosto > 0, FormatoPos.MonedaConSigno(costoAct / cajasCosto), "—")
        Dim detCosto = If(cajasCosto > 0, "por rancho (" & activosR.Count & ")",
            "por rancho: sin costo y cosecha en el mismo rancho")
        ' CostoArriba from the API picks the headline. Per ranch counts only ranches with both
        ' cost and harvest, while global counts every filtered row. Ranch A at 100,000 for 2,000
        ' boxes and ranch B at 20,000 with no boxes give 50 per box per ranch but 120,000 / 2,000
        ' = 60 globally.
        If String.Equals(costo.CostoArriba, "GLOBAL", StringComparison.OrdinalIgnoreCase) Then
            Kpi("Costo por caja", CostoGlobalTexto(), "global · " & detCosto & If(cajasCosto > 0, " " & cu, ""),
                Sub() IrPestana("costo"))
        Else
            Kpi("Costo por caja", cu, detCosto & " · global " & CostoGlobalTexto(), Sub() IrPestana("costo"))
        End If
        ' Liquidated 80,000 against remitted 100,000 shows "80.0%"; nothing remitted shows a dash
        ' instead of dividing by zero.
        Kpi("Liquidado / remitido", If(remiV <> 0, N(remiL / remiV * 100, 1) & "%", "—"),
            FormatoPos.MonedaConSigno(remiL) & " de " & FormatoPos.MonedaConSigno(remiV),
            Sub() AbrirReporte("AGR_LIQUIDACIONES", V("desde", Desde, "hasta", Hasta)))
        AjustarKpis()
    End Sub

    ' Reparte el ancho del panel entre los KPI, entre 130 y 262 px cada uno.
    Private Sub AjustarKpis()
        Dim cuantos = pnlKpis.Controls.Count
        If cuantos = 0 Then Return
        ' With a 1,200 px panel and five KPIs: (1200 - 50 - 2) \ 5 = 229 px each; at 600 px the
        ' result 109 is raised to 130.
        Dim ancho = Math.Max(130, Math.Min(262, (pnlKpis.ClientSize.Width - 10 * cuantos - 2) \ cuantos))
        For Each c As Control In pnlKpis.Controls
            If c.Width <> ancho Then
                c.Width = ancho
                c.Invalidate()
            End If
        Next
    End Sub

    ' Costo global del periodo: (jornales + destajos + gastos capturados) y cajas de cosecha
    ' propia de los ranchos del filtro.
    Private Function CostoGlobal() As (costo As Decimal, cajas As Decimal)
        ' Unlike the per-ranch KPI, this keeps rows with zero boxes or zero cost, so ranches with
        ' labor but no harvest raise the global cost per box.
        Dim r = If(ranchoId Is Nothing, Nothing, ranchoNombre.ToUpperInvariant())
        Dim fil = costo.Ranchos.Where(Function(x) r Is Nothing OrElse x.Rancho = r).ToList()
        Return (fil.Sum(Function(x) x.Jornal + x.Destajo + x.Gasto), fil.Sum(Function(x) x.Cajas))
    End Function

    Private Function CostoGlobalTexto() As String
        Dim g = CostoGlobal()
        ' With no boxes in the filter, it returns a dash instead of dividing by zero.
        Return If(g.cajas > 0, FormatoPos.MonedaConSigno(g.costo / g.cajas), "—")
    End Function

    ' Un KPI clicable en un solo botón: título, valor y detalle dibujados en Paint.
    Private Sub Kpi(titulo As String, valor As String, detalle As String, alClic As Action)
        Dim b As New Button With {.Width = 262, .Height = 90, .Margin = New Padding(0, 0, 10, 0),
                                  .TextAlign = ContentAlignment.TopLeft, .FlatStyle = FlatStyle.Flat,
                                  .BackColor = Color.White, .Cursor = Cursors.Hand, .Tag = "kpi"}
        b.FlatAppearance.BorderColor = Color.FromArgb(214, 220, 216)
        ' Text is blanked so the button draws no caption of its own; everything visible comes from
        ' the Paint handler below, and AjustarKpis later replaces the initial width.
        b.Text = ""
        ' The accessible name carries the value because the visible text is only painted.
        b.AccessibleName = titulo & ": " & valor
        AddHandler b.Paint,
            Sub(s, e)
                Dim g = e.Graphics
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
                ' Fonts are created on each paint and disposed by the Using block.
                Using fDel As New Font("Segoe UI", 9.0!), fVal As New Font("Segoe UI", 15.0!, FontStyle.Bold),
                          fDet As New Font("Segoe UI", 8.25!)
                    ' Only the title and the tooltip hint go through Idioma.Etiqueta; the value
                    ' and detail are drawn exactly as built.
                    TextRenderer.DrawText(g, Idioma.Etiqueta(titulo), fDel, New Rectangle(10, 8, b.Width - 16, 18),
                                          Color.FromArgb(82, 81, 78), TextFormatFlags.EndEllipsis)
                    TextRenderer.DrawText(g, valor, fVal, New Point(8, 28), Color.FromArgb(11, 11, 11))
                    TextRenderer.DrawText(g, detalle, fDet, New Rectangle(10, 62, b.Width - 16, 24),
                                          Color.FromArgb(82, 81, 78), TextFormatFlags.EndEllipsis)
                End Using
            End Sub
        AddHandler b.Click, Sub() alClic()
        tipKpi.SetToolTip(b, Idioma.Etiqueta(titulo) & ": " & valor & vbCrLf & detalle & vbCrLf & Idioma.Etiqueta("Clic: ver el detalle"))
        pnlKpis.Controls.Add(b)
    End Sub

    Private Sub IrPestana(clave As String)
        ' Redraws from the data already loaded; no new query is made.
        pestana = clave
        PintarPestanas()
        Pintar()
    End Sub

    Private Sub PintarPestanas()
        For Each b As Button In pnlTabs.Controls
            ' The active tab is the one whose Tag equals pestana; it turns bold green, and the
            ' others return to the system look.
            Dim activo = CStr(b.Tag) = pestana
            b.Font = New Font("Segoe UI", 9.5!, If(activo, FontStyle.Bold, FontStyle.Regular))
            b.BackColor = If(activo, Color.FromArgb(47, 125, 84), SystemColors.Control)
            b.ForeColor = If(activo, Color.White, SystemColors.ControlText)
            b.UseVisualStyleBackColor = Not activo
        Next
    End Sub

    Private Sub Pintar()
        ' Nothing is drawn until the first successful Consultar.
        If sup Is Nothing Then Return
        ' The notice is cleared first because only some views set it, and it must not carry over
        ' from the previous tab.
        lblAviso.Text = ""
        Dim h As Integer
        Select Case pestana
            Case "superficie" : VistaSuperficie()
            Case "rendimiento" : VistaRendimiento()
            Case "costo" : VistaCosto()
            Case "cosecha" : VistaCosecha()
            Case "merma" : VistaMerma()
            Case Else : VistaRemisiones()
        End Select
        h = grafica.AltoNecesario()
        ' La gráfica toma el alto que necesita; el panel lo limita a media ventana y el resto se
        ' ve con la barra de desplazamiento.
        grafica.Height = h
        ' With h = 500 and a 900 px client area, the cap is max(240, 450 - 80) = 370, so the panel
        ' is 370 px and the chart scrolls. With h = 150, the panel uses its 220 px minimum.
        pnlGrafica.Height = Math.Min(Math.Max(220, h + 4), Math.Max(240, ClientSize.Height \ 2 - 80))
        grafica.Width = Math.Max(300, pnlGrafica.ClientSize.Width - 24)
        grafica.Invalidate()
    End Sub

    ' Título y subtítulo de la pestaña; la ayuda se agrega al final del subtítulo.
    Private Sub Encabezado(titulo As String, subtitulo As String, ayuda As String)
        lblTitulo.Text = titulo
        ' An empty ayuda adds no separator.
        lblSub.Text = subtitulo & If(ayuda = "", "", "   ·   " & ayuda)
    End Sub

    ' Hectáreas por cultivo de los códigos activos; la barra y el renglón abren los mismos
    ' códigos.
    Private Sub VistaSuperficie()
        ' tot is the base for the percentages; when it is zero, bars show no percentage and rows
        ' show 0.
        Dim tot = sup.Sum(Function(x) x.Valor)
        Dim r0 = If(ranchoId Is Nothing, "", ranchoNombre)
        Encabezado("Hectáreas por cultivo", "Códigos de cultivo activos · " & NombreRancho & " · " & N(tot, 2) & " ha",
                   "Clic en una barra o doble clic en un renglón para ver sus códigos.")
        ' The chart link indexes this sorted list, so bar i always maps to the same crop it shows.
        Dim orden = sup.OrderByDescending(Function(x) x.Valor).ToList()
        grafica.Horizontales(orden.Select(Function(x) New GraficaAgricola.Elemento With {
            .Etiqueta = x.Etiqueta, .Partes = {x.Valor},
            .Texto = N(x.Valor, 2) & " ha" & If(tot > 0, "  " & N(x.Valor / tot * 100, 0) & "%", ""),
            .Tip = x.Etiqueta & vbCrLf & "Superficie: " & N(x.Valor, 2) & " ha" & vbCrLf &
                "Códigos activos: " & N(x.Valor2, 0)}).ToList(), {"Hectáreas"})
        ligaGrafica = Function(i) ("AGR_CICLOS", V("activos", "true", "producto", orden(i).Etiqueta, "rancho", r0))
        Dim t = Tabla({"Cultivo", "TEXTO"}, {"Hectáreas", "N2"}, {"Códigos activos", "N0"},
                      {"% de la superficie", "N2"})
        For Each b In orden
            ' Code counts go to an Integer column; the share is rounded to two decimals.
            t.Rows.Add(b.Etiqueta, b.Valor, CInt(b.Valor2), If(tot > 0, Math.Round(b.Valor / tot * 100, 2), CDec(0)))
        Next
        ligaRenglon = Function(r) ("AGR_CICLOS", V("activos", "true", "producto", CStr(r("Cultivo")), "rancho", r0))
        PonerTabla(t, "Cultivos en producción · " & NombreRancho)
    End Sub

    ' Cajas por hectárea por cultivo, sólo con los códigos que ya tienen cosecha; los que tienen
    ' superficie y todavía no cosechan se avisan aparte y sí van a la tabla.
    Private Sub VistaRendimiento()
        ' Yield is total boxes over total hectares per crop. Codes with 3,000 boxes on 10 ha and
        ' 1,000 on 30 ha give 4,000 / 40 = 100, not the mean of 300 and 33.3.
        Dim sinCosecha = cods.Where(Function(c) c.Hectareas > 0 AndAlso c.Cajas = 0).Count()
        ' Requiring both hectares and boxes keeps the per-hectare division and the sort away from
        ' zero hectares.
        Dim grupos = cods.Where(Function(c) c.Hectareas > 0 AndAlso c.Cajas > 0) _
            .GroupBy(Function(c) c.Producto) _
            .Select(Function(g) (producto:=g.Key, cajas:=g.Sum(Function(c) c.Cajas),
                ha:=g.Sum(Function(c) c.Hectareas), peso:=g.Sum(Function(c) c.PesoNeto), codRen:=g.Count())) _
            .OrderByDescending(Function(c) c.cajas / c.ha).ToList()
        Dim r0 = If(ranchoId Is Nothing, "", ranchoNombre)
        Encabezado("Cajas por hectárea, por cultivo", "Códigos vivos del " & Periodo & " · " & NombreRancho & " · suma de cajas / suma de hectáreas",
                   "Clic en un cultivo para ver sus códigos; doble clic en un renglón, sus cosechas.")
        If sinCosecha > 0 Then lblAviso.Text = sinCosecha & " códigos con superficie todavía sin cosecha no entran a la gráfica (sí a la tabla)."
        grafica.Horizontales(grupos.Select(Function(p) New GraficaAgricola.Elemento With {
            .Etiqueta = p.producto, .Partes = {p.cajas / p.ha},
            .Texto = N(p.cajas / p.ha, 0) & " cajas/ha  (" & N(p.cajas, 0) & " en " & N(p.ha, 2) & " ha)",
            .Tip = p.producto & vbCrLf & "Rendimiento: " & N(p.cajas / p.ha, 0) & " cajas/ha" & vbCrLf &
                "Cajas: " & N(p.cajas, 0) & vbCrLf & "Hectáreas: " & N(p.ha, 2) & vbCrLf &
                "Peso neto / ha: " & N(p.peso / p.ha, 0) & vbCrLf & "Códigos: " & p.codRen}).ToList(), {"Cajas por ha"})
        ' Unlike the hectares tab, this link does not add the "activos" filter, so the report
        ' lists the crop's codes whether active or not.
        ligaGrafica = Function(i) ("AGR_CICLOS", V("producto", grupos(i).producto, "rancho", r0))
        Dim t = Tabla({"Código de cultivo", "TEXTO"}, {"Cultivo", "TEXTO"}, {"Rancho", "TEXTO"},
                      {"Hectáreas", "N2"}, {"Cajas", "N0"}, {"Cajas por ha", "N2"}, {"Peso", "N2"},
                      {"Peso por ha", "N2"}, {"Activo", "TEXTO"})
        ' The table keeps codes with hectares but no boxes (yield 0) and inactive ones, which the
        ' chart leaves out.
        For Each c In cods.Where(Function(x) x.Hectareas > 0).OrderByDescending(Function(x) x.Cajas / x.Hectareas)
            t.Rows.Add(c.Codigo, c.Producto, c.Rancho, c.Hectareas, CInt(c.Cajas),
                Math.Round(c.Cajas / c.Hectareas, 2), c.PesoNeto, Math.Round(c.PesoNeto / c.Hectareas, 2),
                If(c.Activo, "Sí", "No"))
        Next
        ' A row opens the harvest lots searched by its code, over a fixed range from an early
        ' start date to today rather than the chosen period.
        ligaRenglon = Function(r) ("AGR_LOTES", V("desde", "2000-01-01", "hasta", Date.Today.ToString("yyyy-MM-dd", Inv),
            "tipo", "COSECHA", "buscar", CStr(r("Código de cultivo"))))
        PonerTabla(t, "Rendimiento por código de cultivo · " & NombreRancho)
    End Sub

    ' Costo por caja por rancho en tres segmentos: jornales, destajos y gastos capturados. La
    ' gráfica sólo lleva los ranchos con cosecha y costo, de mayor a menor costo por caja; la
    ' tabla lleva todos los del filtro.
    Private Sub VistaCosto()
        Dim r0 = If(ranchoId Is Nothing, Nothing, ranchoNombre.ToUpperInvariant())
        ' The same uppercase name match as in the KPIs; with no ranch chosen, every cost row is
        ' kept.
        Dim ranchosPeriodo = costo.Ranchos.Where(Function(x) r0 Is Nothing OrElse x.Rancho = r0).ToList()
        ' One total per row, reused for the bar values, the sort and the table, including as the
        ' sort key of the table loop.
        Dim total = Function(x As EstadisticasAgricolaPos.FilaCostoRancho) x.Jornal + x.Destajo + x.Gasto
        ' Only ranches with both boxes and cost are charted, so no bar divides by zero boxes.
        Dim g = ranchosPeriodo.Where(Function(x) x.Cajas > 0 AndAlso total(x) > 0) _
            .OrderByDescending(Function(x) total(x) / x.Cajas).ToList()
        Dim avisos As New List(Of String)
        If costo.GastosConImporte = 0 Then _
            avisos.Add("AgrOnline no tiene importes en los gastos por código (" & N(costo.GastosRenglones, 0) & " renglones en cero): el costo es solo mano de obra.")
        Dim ranchosSinCosecha = ranchosPeriodo.Where(Function(x) x.Cajas = 0 AndAlso total(x) > 0).ToList()
        ' Ranches with labor cost but no own harvest are named here because they show in the table
        ' but have no bar.
        If ranchosSinCosecha.Count > 0 Then avisos.Add("Con mano de obra y sin cosecha propia: " & String.Join(", ", ranchosSinCosecha.Select(Function(x) x.Rancho)) & ".")
        lblAviso.Text = String.Join("  ", avisos)
        Dim g0 = CostoGlobal()
        Encabezado("Costo por caja, por rancho", "(Jornales + destajos + gastos capturados) / cajas de cosecha propia · " & Periodo &
                   " · Global: " & FormatoPos.MonedaConSigno(g0.costo) & " / " & N(g0.cajas, 0) & " cajas = " & CostoGlobalTexto(),
                   "Clic en un rancho para ver sus jornales y destajos.")
        ' Whether the third legend entry shows depends on every ranch in the response, not only
        ' the filtered ones; each bar still has three parts.
        Dim conGasto = costo.Ranchos.Any(Function(x) x.Gasto <> 0)
        grafica.Horizontales(g.Select(Function(x) New GraficaAgricola.Elemento With {
            .Etiqueta = x.Rancho,
            .Partes = {x.Jornal / x.Cajas, x.Destajo / x.Cajas, x.Gasto / x.Cajas},
            .Texto = FormatoPos.MonedaConSigno(total(x) / x.Cajas) & " / caja",
            .Tip = x.Rancho & vbCrLf & "Costo por caja: " & FormatoPos.MonedaConSigno(total(x) / x.Cajas) & vbCrLf &
                "Jornales: " & FormatoPos.MonedaConSigno(x.Jornal) & vbCrLf & "Destajos: " & FormatoPos.MonedaConSigno(x.Destajo) & vbCrLf &
                "Gastos capturados: " & FormatoPos.MonedaConSigno(x.Gasto) & vbCrLf & "Cajas cosechadas: " & N(x.Cajas, 0)}).ToList(),
            If(conGasto, {"Jornales", "Destajos", "Gastos del código"}, {"Jornales", "Destajos"}))
        ' The ranch goes to the labor report as the uppercase name from the cost rows.
        ligaGrafica = Function(i) ("AGR_DESTAJOS", V("desde", Desde, "hasta", Hasta, "rancho", g(i).Rancho))
        Dim t = Tabla({"Rancho", "TEXTO"}, {"Jornales", "C2"}, {"Destajos", "C2"}, {"Gastos capturados", "C2"},
                      {"Costo total", "C2"}, {"Cajas cosechadas", "N0"}, {"Costo unitario por caja", "C2"})
        For Each x In ranchosPeriodo.OrderByDescending(total)
            t.Rows.Add(x.Rancho, x.Jornal, x.Destajo, x.Gasto, total(x), CInt(x.Cajas),
                If(x.Cajas > 0, CObj(Math.Round(total(x) / x.Cajas, 2)), DBNull.Value))
        Next
        ligaRenglon = Function(r) ("AGR_DESTAJOS", V("desde", Desde, "hasta", Hasta, "rancho", CStr(r("Rancho"))))
        PonerTabla(t, "Costo por caja por rancho · " & Periodo)
    End Sub

    ' Cajas que entraron por mes, apiladas: cosecha propia y, si hubo, compradas a productores.
    ' La columna oculta "mes" (AAAA-MM) sirve para abrir los lotes de ese mes.
    Private Sub VistaCosecha()
        ' In cosecha, Valor is own-harvest boxes, Valor2 is boxes bought from growers and Valor3
        ' is weight in pounds.
        Dim total = cosecha.Sum(Function(x) x.Valor)
        Dim compradas = cosecha.Sum(Function(x) x.Valor2)
        Dim r0 = If(ranchoId Is Nothing, "", ranchoNombre)
        Encabezado("Cajas que entraron por mes", Periodo & " · " & NombreRancho & " · " & N(total + compradas, 0) & " cajas: " & N(total, 0) & " de cosecha propia" & If(compradas > 0, " y " & N(compradas, 0) & " compradas a productores", ""),
                   "Clic en un mes para ver sus lotes.")
        Dim etiquetas = cosecha.Select(Function(x) x.Etiqueta).ToList()
        Dim series As New List(Of (String, Decimal()))
        series.Add(("Cosecha propia", cosecha.Select(Function(x) x.Valor).ToArray()))
        ' The bought series is added only when some boxes were bought, so the chart has one or two
        ' series.
        If compradas > 0 Then series.Add(("Comprada a productores", cosecha.Select(Function(x) x.Valor2).ToArray()))
        grafica.Columnas(etiquetas.Select(AddressOf MesTxt).ToList(), series, True,
            Function(valor) N(valor, 0) & " cajas")
        ' etiquetas keeps the raw month key for LigaMes, while the axis shows the MesTxt form.
        ligaGrafica = Function(i) ("AGR_LOTES", LigaMes(etiquetas(i), "rancho", r0))
        Dim t = Tabla({"Mes", "TEXTO"}, {"Cosecha propia", "N0"}, {"Comprada", "N0"}, {"Cajas del mes", "N0"},
                      {"Peso (lb)", "N2"}, {"Peso (kg)", "N2"}, {"mes", "TEXTO"})
        ' Rows run newest first, the reverse of the chart. Row links read the hidden "mes" column,
        ' so they do not depend on row position.
        For Each x In cosecha.AsEnumerable().Reverse()
            t.Rows.Add(MesTxt(x.Etiqueta), CInt(x.Valor), CInt(x.Valor2), CInt(x.Valor + x.Valor2),
                x.Valor3, Math.Round(x.Valor3 * LotesAgricolaPos.KgPorLibra, 2), x.Etiqueta)
        Next
        ligaRenglon = Function(r) ("AGR_LOTES", LigaMes(CStr(r("mes")), "rancho", r0))
        PonerTabla(t, "Cosecha por mes · " & NombreRancho)
    End Sub

    ''' <summary>
    ''' Remisiones chart remitted (Valor) against liquidated (Valor2) per month, with no ranch
    ''' filter. Diferencia is liquidated minus remitted, negative when less came back, and the
    ''' percentage stays empty when nothing was remitted.
    ''' </summary>
    Private Sub VistaRemisiones()
        Encabezado("Remitido contra liquidado, por mes de la remisión", "Remitido a precio de referencia contra la venta que reportó el distribuidor · " & Periodo & " · en la moneda de cada remisión",
                   "Clic en un mes para ver sus remisiones.")
        Dim etiquetas = remi.Select(Function(x) x.Etiqueta).ToList()
        grafica.Columnas(etiquetas.Select(AddressOf MesTxt).ToList(), New List(Of (String, Decimal())) From {
            ("Remitido", remi.Select(Function(x) x.Valor).ToArray()),
            ("Liquidado (venta reportada)", remi.Select(Function(x) x.Valor2).ToArray())}, False,
            Function(valor) FormatoPos.MonedaConSigno(valor))
        ligaGrafica = Function(i) ("AGR_REMISIONES", LigaMes(etiquetas(i)))
        Dim t = Tabla({"Mes", "TEXTO"}, {"Remitido", "C2"}, {"Liquidado", "C2"}, {"Diferencia", "C2"},
                      {"% liquidado", "N1"}, {"mes", "TEXTO"})
        For Each x In remi.AsEnumerable().Reverse()
            t.Rows.Add(MesTxt(x.Etiqueta), x.Valor, x.Valor2, x.Valor2 - x.Valor,
                If(x.Valor <> 0, CObj(Math.Round(x.Valor2 / x.Valor * 100, 1)), DBNull.Value), x.Etiqueta)
        Next
        ligaRenglon = Function(r) ("AGR_REMISIONES", LigaMes(CStr(r("mes"))))
        PonerTabla(t, "Remitido contra liquidado · " & Periodo)
    End Sub

    ' Porcentaje de merma reportada por el cliente, por mes de la remisión; el clic abre cada
    ' renglón de merma del mes.
    Private Sub VistaMerma()
        ' The subtitle's overall rate comes from the summed boxes; 150 wasted boxes out of 6,000
        ' show 2.5%. The monthly bars and rows use the percentage the API sends for each month.
        Dim tCaj = merma.Sum(Function(x) x.Cajas)
        Dim mCaj = merma.Sum(Function(x) x.CajasMerma)
        Encabezado("Merma reportada por el cliente, por mes de la remisión",
                   Periodo & " · liquidaciones liquidadas · " & N(mCaj, 0) & " de " & N(tCaj, 0) &
                   " cajas (" & If(tCaj > 0, N(mCaj * 100 / tCaj, 1), "0") & "%) · " &
                   N(merma.Sum(Function(x) x.KilosMerma), 0) & " kg · venta perdida aprox. " &
                   FormatoPos.MonedaConSigno(merma.Sum(Function(x) x.VentaPerdida)),
                   "Clic en un mes para ver cada renglón de merma (lote, rancho, días desde la cosecha, motivo). " &
                   "Patrones: Agrícola > Merma: patrones.")
        Dim etiquetas = merma.Select(Function(x) x.Mes).ToList()
        grafica.Columnas(etiquetas.Select(AddressOf MesTxt).ToList(),
            New List(Of (String, Decimal())) From {("% merma", merma.Select(Function(x) x.PorcentajeMerma).ToArray())}, False,
            Function(valor) N(valor, 1) & "%")
        ligaGrafica = Function(i) ("AGR_MERMA_DETALLE", LigaMes(etiquetas(i)))
        Dim t = Tabla({"Mes", "TEXTO"}, {"Remisiones", "N0"}, {"Con merma", "N0"}, {"Cajas", "N0"},
                      {"Cajas merma", "N0"}, {"% merma", "N1"}, {"Kilos merma", "N2"},
                      {"Precio promedio", "C2"}, {"Venta perdida (aprox.)", "C2"}, {"mes", "TEXTO"})
        For Each x In merma.AsEnumerable().Reverse()
            t.Rows.Add(MesTxt(x.Mes), x.Remisiones, x.RemisionesConMerma, CInt(x.Cajas), CInt(x.CajasMerma),
                x.PorcentajeMerma, x.KilosMerma, x.PrecioPromedio, x.VentaPerdida, x.Mes)
        Next
        ligaRenglon = Function(r) ("AGR_MERMA_DETALLE", LigaMes(CStr(r("mes"))))
        PonerTabla(t, "Merma por mes · " & Periodo)
    End Sub

    ' Arma la tabla de la pestaña y guarda el formato de cada columna (TEXTO, N0, N2, C2...).
    Private Function Tabla(ParamArray cols As String()()) As DataTable
        Dim t As New DataTable
        formatos.Clear()
        For Each c In cols
            ' TEXTO maps to String, N0 to Integer and any other code (N1, N2, C2) to Decimal. The
            ' column name is also the formatos key, so each name must be unique within a table.
            Dim tipo = If(c(1) = "TEXTO", GetType(String), If(c(1) = "N0", GetType(Integer), GetType(Decimal)))
            t.Columns.Add(c(0), tipo)
            formatos(c(0)) = c(1)
        Next
        Return t
    End Function

    ' Manda la tabla al grid con el formato de cada columna y, si hay más de un renglón, le suma
    ' un renglón TOTAL con las columnas que se pueden sumar (no porcentajes, por hectárea,
    ' unitarios ni promedios).
    Private Sub PonerTabla(t As DataTable, titulo As String)
        hayTotal = False
        ' A single-row table gets no total, so the grid shows just that row.
        If t.Rows.Count > 1 Then
            Dim tot = t.NewRow()
            ' The TOTAL label goes into the first text column, if the table has one.
            Dim c0 = t.Columns.Cast(Of DataColumn).FirstOrDefault(Function(c) c.DataType Is GetType(String))
            If c0 IsNot Nothing Then tot(c0) = "TOTAL"
            For Each c As DataColumn In t.Columns
                Dim fmt As String = Nothing
                If formatos.TryGetValue(c.ColumnName, fmt) AndAlso fmt <> "TEXTO" Then
                    Dim nombre = c.ColumnName.ToLowerInvariant()
                    ' Totals skip any column whose lowercased name contains "%", "por ha",
                    ' "unitario" or "promedio", because ratios do not add. A new rate column needs
                    ' one of these in its name, or it will be summed into TOTAL.
                    If nombre.Contains("%") OrElse nombre.Contains("por ha") OrElse nombre.Contains("unitario") OrElse nombre.Contains("promedio") Then Continue For
                    Dim suma As Decimal = 0
                    For Each dr As DataRow In t.Rows
                        ' DBNull cells, such as missing unit costs or percentages, are skipped
                        ' instead of being counted as zero.
                        If Not IsDBNull(dr(c)) Then suma += CDec(dr(c))
                    Next
                    ' Integer columns get the sum converted back to Integer so the cell matches
                    ' the column type.
                    tot(c) = If(c.DataType Is GetType(Integer), CObj(CInt(suma)), CObj(suma))
                End If
            Next
            t.Rows.Add(tot)
            hayTotal = True
        End If
        grid.DataSource = t
        grid.Tag = titulo
        For Each col As DataGridViewColumn In grid.Columns
            ' Sorting is turned off so TOTAL stays last, which AbrirRenglon and the QA log both
            ' assume.
            col.SortMode = DataGridViewColumnSortMode.NotSortable
            Dim fmt As String = Nothing
            If formatos.TryGetValue(col.Name, fmt) Then
                ' The "mes" column holds the yyyy-MM key for the links and is only hidden, never
                ' removed.
                If col.Name = "mes" Then
                    col.Visible = False
                ElseIf fmt <> "TEXTO" Then
                    col.DefaultCellStyle.Format = fmt
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                End If
            End If
        Next
        If hayTotal Then
            With grid.Rows(grid.Rows.Count - 1)
                .DefaultCellStyle.Font = New Font(grid.Font, FontStyle.Bold)
                .DefaultCellStyle.BackColor = Color.FromArgb(232, 240, 235)
            End With
        End If
        ' The row counter is told about the TOTAL row so it is not counted as data.
        ConteoGrid.FijarRenglonesExtra(grid, If(hayTotal, 1, 0))
        ConteoGrid.Refrescar(grid)
    End Sub

    Private Sub AbrirRenglon()
        If grid.CurrentRow Is Nothing OrElse ligaRenglon Is Nothing Then Return
        ' The TOTAL row has no link of its own and is ignored.
        If hayTotal AndAlso grid.CurrentRow.Index = grid.Rows.Count - 1 Then Return
        ' The grid row is bound to a DataRowView, and its DataRow is what the view's row link
        ' reads by column name.
        Dim dr = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If dr IsNot Nothing Then AbrirLiga(ligaRenglon(dr.Row))
    End Sub

    Private Sub AbrirLiga(liga As (codigo As String, valores As Dictionary(Of String, String)))
        ' A Nothing code means the view set no link for this element.
        If liga.codigo IsNot Nothing Then AbrirReporte(liga.codigo, liga.valores)
    End Sub

    ' Abre el reporte de solo lectura ya filtrado en una ventana del visor, con regreso a
    ' Estadísticas.
    Public Sub AbrirReporte(codigo As String, valores As Dictionary(Of String, String))
        Dim r As ReportesPos.ReporteDTO
        Try
            ' The report is looked up by code, ignoring case, among those the server lists as
            ' available; a failed lookup shows the error and opens nothing.
            r = ClienteApi.ObtenerReportesDisponibles().FirstOrDefault(Function(x) String.Equals(x.Codigo, codigo, StringComparison.OrdinalIgnoreCase))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        If r Is Nothing Then
            MessageBox.Show("El reporte " & codigo & " no está disponible para este usuario.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The viewer gets this form as its origin, under the name "Estadísticas", and joins the
        ' same MDI parent when there is one.
        Dim vis As New VisorReporteForm(r, valores, Me, "Estadísticas")
        If MdiParent IsNot Nothing Then vis.MdiParent = MdiParent
        vis.Show()
        ' Set only after the viewer is shown; a failed lookup leaves the previous value in place.
        UltimoReporteAbierto = vis
    End Sub

    Public Property UltimoReporteAbierto As Form

    ' Para QA: pinta la pestaña nombrada y pica el elemento i de su gráfica, por el mismo camino
    ' que el clic del usuario.
    Public Sub PicarGrafica(clave As String, i As Integer)
        IrPestana(clave)
        ' An index beyond the charted list throws from the list lookup; the QA routine catches it
        ' and logs an error.
        If ligaGrafica IsNot Nothing Then AbrirLiga(ligaGrafica(i))
    End Sub

    ' Liga de un mes ("2025-08") al reporte, recortada al periodo elegido.
    Private Function LigaMes(mes As String, ParamArray extra As String()) As Dictionary(Of String, String)
        ' The key is read by position, year in characters 0-3 and month in 5-6, so it must be in
        ' yyyy-MM form.
        Dim a = Integer.Parse(mes.Substring(0, 4), Inv), m = Integer.Parse(mes.Substring(5, 2), Inv)
        Dim inicio As New Date(a, m, 1)
        ' The last day of the month comes from AddMonths(1).AddDays(-1), so month 02 of a non-leap
        ' year ends on day 28. The month is then clipped to the chosen period at both ends.
        Dim fin = inicio.AddMonths(1).AddDays(-1)
        If inicio < dtpDesde.Value.Date Then inicio = dtpDesde.Value.Date
        If fin > dtpHasta.Value.Date Then fin = dtpHasta.Value.Date
        Dim valores = V("desde", inicio.ToString("yyyy-MM-dd", Inv), "hasta", fin.ToString("yyyy-MM-dd", Inv))
        ' Extra values come in key/value pairs; an unpaired trailing key is ignored, and an empty
        ' value such as an unset ranch adds nothing.
        For i = 0 To extra.Length - 2 Step 2
            If Not String.IsNullOrEmpty(extra(i + 1)) Then valores(extra(i)) = extra(i + 1)
        Next
        Return valores
    End Function

    ''' <summary>
    ''' Keys ignore case, a later duplicate key overwrites an earlier one, and pairs with an empty
    ''' or Nothing value are left out.
    ''' </summary>
    Private Shared Function V(ParamArray kv As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To kv.Length - 2 Step 2
            If Not String.IsNullOrEmpty(kv(i + 1)) Then d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    Private Shared Function MesTxt(m As String) As String
        ' Keys shorter than seven characters come back unchanged (Nothing becomes ""). A key with
        ' month 08 and year characters 25 shows as "ago 25".
        If m Is Nothing OrElse m.Length < 7 Then Return If(m, "")
        Return Meses(Integer.Parse(m.Substring(5, 2), Inv) - 1) & " " & m.Substring(2, 2)
    End Function

    Private Shared Function N(valor As Decimal, decimales As Integer) As String
        ' Invariant "N" format uses comma grouping and a dot decimal: 1234.5 with two decimals
        ' gives "1,234.50".
        Return valor.ToString("N" & decimales, Inv)
    End Function

    ' Todos los controles de un contenedor, a cualquier profundidad.
    Private Shared Iterator Function Todos(c As Control) As IEnumerable(Of Control)
        ' Depth-first: each control is yielded before its own children.
        For Each hijo As Control In c.Controls
            Yield hijo
            For Each nieto In Todos(hijo)
                Yield nieto
            Next
        Next
    End Function
End Class
