''' <summary>
''' Shows five physical-inventory reports, one grid per tab, driven by a shared filter box. Cargar
''' picks the loader from the selected tab index, so it runs when Actualizar is clicked, when the
''' tab changes, and once at startup after the combos are filled. Each loader asks ClienteApi for a
''' DataTable, binds it, then relabels, formats and colors columns by name. Diferencias and Avance
''' read only the inventory combo, while Exactitud, Contadores and Reincidentes read the date range
''' and warehouse, and Reincidentes also reads the minimum count. lblResumen is shared: every load
''' clears it, some loaders fill it, and Imprimir appends it to the printout subtitle of the visible
''' tab.
''' </summary>
Public Class ReportesInventarioFisicoForm
    Inherits Form

    ''' <summary>
    ''' Holds Long inventory ids. Only tabs 0 and 2 read it, through InventarioSeleccionado, which
    ''' yields 0 when nothing is bound yet.
    ''' </summary>
    Private ReadOnly cboInventario As New ComboBox()
    Private ReadOnly cboAlmacen As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    ''' <summary>
    ''' Only the Diferencias query reads this, passing it straight to the server call; it is checked
    ''' by default.
    ''' </summary>
    Private ReadOnly chkSoloDiferencias As New CheckBox() With {.Text = "Solo lo que difirio", .Checked = True, .AutoSize = True}
    ''' <summary>
    ''' Read only by the recurring-items tab and its summary. The control limits it to 1 through 20
    ''' with a default of 2, and it is converted to Int32 before being sent.
    ''' </summary>
    Private ReadOnly numMinimoVeces As New NumericUpDown() With {.Minimum = 1, .Maximum = 20, .Value = 2}
    Private ReadOnly tabs As New TabControl()

    ''' <summary>
    ''' One grid per tab. Cargar and Imprimir map tab indexes 0 to 4 to these grids in the order the
    ''' pages are added in Construir.
    ''' </summary>
    Private ReadOnly gridDif As New DataGridView()
    Private ReadOnly gridExa As New DataGridView()
    Private ReadOnly gridAva As New DataGridView()
    Private ReadOnly gridCon As New DataGridView()
    Private ReadOnly gridRei As New DataGridView()

    ''' <summary>
    ''' Cleared at the start of every Cargar, so a tab that sets no summary never shows the previous
    ''' tab's text.
    ''' </summary>
    Private ReadOnly lblResumen As New Label() With {.AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}

    Public Sub New()
        Text = "Reportes de inventario fisico"
        Width = 1500
        Height = 880
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1150, 660)

        ' Construir must run first, because CargarCombos may call Cargar, which reads
        ' tabs.SelectedIndex and fills the grids created there.
        Construir()
        CargarCombos()

        ' These settings apply to the recurring-items grid only and are set right after
        ' construction.
        ConteoGrid.FijarTope(gridRei, 300)
        ConteoGrid.FijarSustantivo(gridRei, "articulos")

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Filtros arriba.
        Dim gb = New GroupBox() With {.Text = "Filtros", .Left = 14, .Top = 10, .Width = 1460, .Height = 120,
                                      .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gb)
        UiHelpers.AgregarCampo(gb, "Inventario", 14, 30, cboInventario, 480, 24, 100, Nothing)
        cboInventario.DropDownStyle = ComboBoxStyle.DropDownList
        gb.Controls.Add(New Label() With {.Text = "(para Diferencias y Avance)", .Left = 610, .Top = 32, .AutoSize = True, .ForeColor = SystemColors.GrayText})

        UiHelpers.AgregarCampo(gb, "Almacen", 14, 70, cboAlmacen, 300, 24, 100, Nothing)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList

        UiHelpers.AgregarCampo(gb, "Del", 440, 70, dtpDesde, 120, 24, 40, Nothing)
        UiHelpers.AgregarCampo(gb, "al", 620, 70, dtpHasta, 120, 24, 30, Nothing)
        ' The default date window is the last twelve months up to today, and the loaders send only
        ' the Date part.
        dtpDesde.Value = Date.Today.AddMonths(-12)
        dtpHasta.Value = Date.Today

        chkSoloDiferencias.SetBounds(800, 72, 160, 22)
        gb.Controls.Add(chkSoloDiferencias)

        UiHelpers.AgregarCampo(gb, "Reincide desde", 980, 70, numMinimoVeces, 60, 24, 110, Nothing)
        gb.Controls.Add(New Label() With {.Text = "conteos con diferencia", .Left = 1160, .Top = 72,
                                           .AutoSize = True, .ForeColor = SystemColors.GrayText})

        Dim btnActualizar As Button = New Button() With {.Text = "Actualizar", .Left = 1320, .Top = 26, .Width = 120, .Height = 32,
                                                         .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        ' Reloads only the visible tab; the other tabs keep their last data until they are
        ' selected.
        AddHandler btnActualizar.Click, Sub() Cargar()
        gb.Controls.Add(btnActualizar)

        tabs.SetBounds(14, 140, 1460, 640)
        tabs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Changing tabs reloads the new tab with the current filters. If this fires while the
        ' first page is added, the Diferencias loader finds no bound inventory and returns before
        ' querying.
        AddHandler tabs.SelectedIndexChanged, Sub() Cargar()
        Controls.Add(tabs)

        ' Page order fixes the index used by the Select Case blocks in Cargar and Imprimir, so
        ' reordering pages here requires changing both.
        tabs.TabPages.Add(NuevaPestana("Diferencias", gridDif))
        tabs.TabPages.Add(NuevaPestana("Exactitud por conteo", gridExa))
        tabs.TabPages.Add(NuevaPestana("Avance", gridAva))
        tabs.TabPages.Add(NuevaPestana("Contadores", gridCon))
        tabs.TabPages.Add(NuevaPestana("Articulos reincidentes", gridRei))

        lblResumen.SetBounds(16, 790, 1000, 24)
        lblResumen.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(lblResumen)

        Dim btnImprimir As Button = New Button() With {.Text = "Imprimir...", .Left = 1354, .Top = 786, .Width = 120, .Height = 30,
                                                       .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        AddHandler btnImprimir.Click, AddressOf Imprimir
        Controls.Add(btnImprimir)
    End Sub

    ''' <summary>
    ''' Each grid is read-only, selects full rows and shows no new-row line. AutoSizeColumnsMode
    ''' None keeps the widths that Col sets after each bind from being overridden.
    ''' </summary>
    Private Function NuevaPestana(ByVal titulo As String, ByVal g As DataGridView) As TabPage
        Dim pg As TabPage = New TabPage(titulo)
        g.Dock = DockStyle.Fill
        g.ReadOnly = True
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AllowUserToAddRows = False
        g.RowHeadersVisible = False
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        pg.Controls.Add(g)
        Return pg
    End Function

    Private Sub CargarCombos()
        Dim almacenes As DataTable = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim ta As DataTable = New DataTable()
        ta.Columns.Add("id", GetType(Integer))
        ta.Columns.Add("etiqueta", GetType(String))
        ta.Columns.Add("sucursal_id", GetType(Integer))
        ta.Rows.Add(0, "(todos)", DBNull.Value)
        For Each r As DataRow In almacenes.Rows
            ta.Rows.Add(Convert.ToInt32(r("id")), r("nombre").ToString(),
                        If(IsDBNull(r("sucursal_id")), DBNull.Value, CObj(Convert.ToInt32(r("sucursal_id")))))
        Next
        ' DisplayMember and ValueMember are set before DataSource, so the binding uses id as the
        ' selected value from the start.
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
        cboAlmacen.DataSource = ta

        Dim inventarios As DataTable = ClienteApi.ObtenerInventariosFisicos(Nothing)
        Dim ti As DataTable = New DataTable()
        ti.Columns.Add("id", GetType(Long))
        ti.Columns.Add("etiqueta", GetType(String))
        For Each r As DataRow In inventarios.Rows
            ' As an example, an inventory with id 12 shows as "#12 · " followed by the warehouse
            ' name, the status and the start date formatted with FormatoPos.FormatoFecha,
            ' separated by middle dots.
            ti.Rows.Add(Convert.ToInt64(r("id")),
                        "#" & r("id").ToString() & " · " & r("almacen").ToString() & " · " &
                        r("estatus").ToString() & " · " &
                        Convert.ToDateTime(r("fecha_inicio")).ToString(FormatoPos.FormatoFecha))
        Next
        cboInventario.DisplayMember = "etiqueta"
        cboInventario.ValueMember = "id"
        cboInventario.DataSource = ti

        ' With no inventories the combo stays empty and no report loads at startup; the first tab
        ' needs an inventory anyway.
        If ti.Rows.Count > 0 Then Cargar()
    End Sub

    Private Function AlmacenSeleccionado() As Integer?
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then Return Nothing
        Dim v As Integer = Convert.ToInt32(cboAlmacen.SelectedValue)
        Return If(v <= 0, CType(Nothing, Integer?), v)
    End Function

    Private Function InventarioSeleccionado() As Long
        ' Zero acts as "no inventory"; CargarDiferencias and CargarAvance return on it without
        ' calling the server.
        If cboInventario.SelectedValue Is Nothing OrElse TypeOf cboInventario.SelectedValue Is DataRowView Then Return 0
        Return Convert.ToInt64(cboInventario.SelectedValue)
    End Function

    Private Sub Cargar()
        lblResumen.Text = ""
        Try
            ' This Select Case on the tab index must match the page order added in Construir.
            Select Case tabs.SelectedIndex
                Case 0 : CargarDiferencias()
                Case 1 : CargarExactitud()
                Case 2 : CargarAvance()
                Case 3 : CargarContadores()
                Case 4 : CargarReincidentes()
            End Select
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo cargar el reporte", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarDiferencias()
        Dim inventarioId As Long = InventarioSeleccionado()
        If inventarioId = 0 Then Return

        Dim dt As DataTable = ClienteApi.ObtenerDiferenciasInventarioFisico(inventarioId, chkSoloDiferencias.Checked)
        ' Binding must come before Col, Numerica and Semaforo, since they look up columns and rows
        ' in the bound grid; missing columns are skipped.
        gridDif.DataSource = dt
        Col(gridDif, "numero_marbete", "Marbete", 70)
        Col(gridDif, "codigo", "Codigo", 110)
        Col(gridDif, "descripcion", "Descripcion", 300)
        Col(gridDif, "familia", "Familia", 150)
        Col(gridDif, "unidad", "Unidad", 70)
        Col(gridDif, "ubicacion", "Ubicacion", 100)
        Col(gridDif, "existencia_teorica", "Sistema", 90)
        Col(gridDif, "contada", "Contado", 90)
        Col(gridDif, "diferencia", "Diferencia", 90)
        Col(gridDif, "costo_promedio", "Costo", 90)
        Col(gridDif, "diferencia_importe", "Importe", 110)
        Col(gridDif, "estatus", "Estatus", 110)
        Col(gridDif, "conto", "Conto", 200)
        Col(gridDif, "motivo_resolucion", "Motivo", 220)
        Numerica(gridDif, "existencia_teorica", "contada", "diferencia", "costo_promedio", "diferencia_importe")
        ' Colors are set per cell after binding, so rebinding through Cargar recolors the cells
        ' from the new data.
        Semaforo(gridDif, "diferencia", "diferencia_importe")

        ' Negative importes add to faltantes, zero and positive ones to sobrantes, and nulls count
        ' as zero. For example, -50, 20 and 0 give Faltante 50, Sobrante 20 and a signed Neto of
        ' -30.
        Dim faltantes As Decimal = 0D
        Dim sobrantes As Decimal = 0D
        For Each r As DataRow In dt.Rows
            Dim importe As Decimal = If(IsDBNull(r("diferencia_importe")), 0D, Convert.ToDecimal(r("diferencia_importe")))
            If importe < 0 Then faltantes += importe Else sobrantes += importe
        Next
        lblResumen.Text = dt.Rows.Count & " renglon(es)   |   Faltante " & FormatoPos.Moneda(Math.Abs(faltantes)) &
                          "   |   Sobrante " & FormatoPos.Moneda(sobrantes) &
                          "   |   Neto " & FormatoPos.MonedaConSigno(faltantes + sobrantes)
    End Sub

    Private Sub CargarExactitud()
        ' Uses only the dates and the warehouse; the inventory combo does not apply here, as its
        ' caption in the filter box says.
        Dim dt As DataTable = ClienteApi.ObtenerExactitudInventario(dtpDesde.Value.Date, dtpHasta.Value.Date, AlmacenSeleccionado())
        gridExa.DataSource = dt
        Col(gridExa, "id", "Folio", 70)
        Col(gridExa, "almacen", "Almacen", 180)
        Col(gridExa, "sucursal", "Sucursal", 150)
        Col(gridExa, "tipo", "Alcance", 110)
        Col(gridExa, "alcance", "Que se conto", 220)
        Col(gridExa, "fecha_inicio", "Inicio", 110)
        Col(gridExa, "fecha_cierre", "Cierre", 110)
        Col(gridExa, "estatus", "Estatus", 90)
        Col(gridExa, "renglones", "Renglones", 90)
        Col(gridExa, "sin_contar", "Sin contar", 90)
        Col(gridExa, "cuadraron", "Cuadraron", 90)
        Col(gridExa, "difirieron", "Difirieron", 90)
        Col(gridExa, "exactitud_pct", "Exactitud %", 100)
        Col(gridExa, "faltante_importe", "Faltante $", 120)
        Col(gridExa, "sobrante_importe", "Sobrante $", 120)
        Numerica(gridExa, "exactitud_pct", "faltante_importe", "sobrante_importe")
    End Sub

    Private Sub CargarAvance()
        Dim inventarioId As Long = InventarioSeleccionado()
        If inventarioId = 0 Then Return
        ' Returns one row per familia. Only avance_pct gets numeric formatting, so the count
        ' columns keep the default alignment.
        Dim dt As DataTable = ClienteApi.ObtenerAvanceInventario(inventarioId)
        gridAva.DataSource = dt
        Col(gridAva, "familia", "Familia", 260)
        Col(gridAva, "marbetes", "Marbetes", 100)
        Col(gridAva, "sin_contar", "Sin contar", 100)
        Col(gridAva, "por_recontar", "Por recontar", 110)
        Col(gridAva, "en_discrepancia", "Discrepancia", 110)
        Col(gridAva, "listos", "Listos", 90)
        Col(gridAva, "avance_pct", "Avance %", 100)
        Numerica(gridAva, "avance_pct")
    End Sub

    Private Sub CargarContadores()
        ' Uses the same filters as Exactitud: the date parts of both pickers and the optional
        ' warehouse.
        Dim dt As DataTable = ClienteApi.ObtenerDesempenoContadores(dtpDesde.Value.Date, dtpHasta.Value.Date, AlmacenSeleccionado())
        gridCon.DataSource = dt
        Col(gridCon, "codigo", "Codigo", 110)
        Col(gridCon, "contador", "Contador", 250)
        Col(gridCon, "tipo", "Tipo", 90)
        Col(gridCon, "marbetes", "Marbetes", 100)
        Col(gridCon, "capturas", "Capturas", 90)
        Col(gridCon, "inventarios", "Inventarios", 100)
        Col(gridCon, "acabaron_en_discrepancia", "En discrepancia", 130)
        Col(gridCon, "pct_discrepancia", "% discrepancia", 120)
        Col(gridCon, "primero", "Primer conteo", 150)
        Col(gridCon, "ultimo", "Ultimo conteo", 150)
        Numerica(gridCon, "pct_discrepancia")
    End Sub

    Private Sub CargarReincidentes()
        ' The minimum count is sent as Int32. A picker value of 2 is sent as 2 and echoed as "al
        ' menos 2" in the summary.
        Dim dt As DataTable = ClienteApi.ObtenerArticulosReincidentes(dtpDesde.Value.Date, dtpHasta.Value.Date,
                                                                     Convert.ToInt32(numMinimoVeces.Value), AlmacenSeleccionado())
        gridRei.DataSource = dt
        Col(gridRei, "codigo", "Codigo", 110)
        Col(gridRei, "descripcion", "Descripcion", 320)
        Col(gridRei, "familia", "Familia", 160)
        Col(gridRei, "unidad", "Unidad", 70)
        Col(gridRei, "veces_contado", "Veces contado", 110)
        Col(gridRei, "veces_con_diferencia", "Con diferencia", 120)
        Col(gridRei, "diferencia_acumulada", "Dif. acumulada", 120)
        Col(gridRei, "importe_acumulado", "Importe neto", 120)
        Col(gridRei, "importe_absoluto", "Importe absoluto", 130)
        Col(gridRei, "ultimo_conteo", "Ultimo conteo", 130)
        Numerica(gridRei, "diferencia_acumulada", "importe_acumulado", "importe_absoluto")
        ' Coloring uses the accumulated quantity and the net importe, so an article that nets to
        ' zero stays uncolored even when its absolute importe is large.
        Semaforo(gridRei, "diferencia_acumulada", "importe_acumulado")
        lblResumen.Text = dt.Rows.Count & " articulo(s) que fallaron al menos " & CInt(numMinimoVeces.Value) &
                          " vez/veces. Ordenados por importe ABSOLUTO: el que un mes sobra y al otro falta es el " &
                          "mas sospechoso, y por el neto quedaria hasta abajo."
    End Sub

    ''' <summary>
    ''' Silently ignores names the returned table lacks, so a changed server column keeps its
    ''' default header and width instead of failing.
    ''' </summary>
    Private Sub Col(ByVal g As DataGridView, ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Numerica(ByVal g As DataGridView, ByVal ParamArray columnas() As String)
        For Each c As String In columnas
            If g.Columns.Contains(c) Then
                ' The format string comes from FormatoPos.FormatoGrid on every call, and the
                ' numbers are right-aligned.
                g.Columns(c).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                g.Columns(c).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
    End Sub

    ''' <summary>
    ''' Negative values turn Firebrick and positive ones SeaGreen, while zero and null keep the
    ''' default color. A non-numeric value throws from Convert.ToDecimal, and Cargar reports it as a
    ''' warning.
    ''' </summary>
    Private Sub Semaforo(ByVal g As DataGridView, ByVal ParamArray columnas() As String)
        For Each fila As DataGridViewRow In g.Rows
            For Each c As String In columnas
                If g.Columns.Contains(c) Then
                    Dim v As Object = fila.Cells(c).Value
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                        Dim n As Decimal = Convert.ToDecimal(v)
                        If n < 0 Then
                            fila.Cells(c).Style.ForeColor = Color.Firebrick
                        ElseIf n > 0 Then
                            fila.Cells(c).Style.ForeColor = Color.SeaGreen
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    Private Sub Imprimir(ByVal sender As Object, ByVal e As EventArgs)
        Dim destino As DataGridView = Nothing
        Dim titulo As String = ""
        ' The title adds the inventory label only for tabs 0 and 2, the ones that depend on it.
        Select Case tabs.SelectedIndex
            Case 0 : destino = gridDif : titulo = "Diferencias del inventario fisico " & cboInventario.Text
            Case 1 : destino = gridExa : titulo = "Exactitud del inventario fisico"
            Case 2 : destino = gridAva : titulo = "Avance del conteo " & cboInventario.Text
            Case 3 : destino = gridCon : titulo = "Desempeño de contadores"
            Case 4 : destino = gridRei : titulo = "Articulos con diferencias recurrentes"
        End Select
        ' An empty or unmapped grid stops with a warning instead of printing a blank page.
        If destino Is Nothing OrElse destino.Rows.Count = 0 Then
            MessageBox.Show(Me, "No hay nada que imprimir en esta pestaña.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The date range is always printed, even for tabs that ignore it, and the current summary,
        ' if any, is appended after four spaces.
        Dim rango As String = "Del " & dtpDesde.Value.ToString(FormatoPos.FormatoFecha) &
                              " al " & dtpHasta.Value.ToString(FormatoPos.FormatoFecha) &
                              If(lblResumen.Text <> "", "    " & lblResumen.Text, "")
        modImpresionGrid.ImprimirGrid(destino, titulo, rango, Nothing, Nothing)
    End Sub

End Class
