''' <summary>
''' Lists crop-cycle codes with their spending and lets the user edit one cycle's spending per
''' concept. Each edit is posted back to the server. Selecting a row in the read-only summary grid
''' calls GridSeleccion, which fetches that cycle's detail and hands it to Mostrar. Mostrar rebuilds
''' the editable concept grid from a new DataTable and calls Recalcular. The field actual holds the
''' displayed cycle: Cargar uses it to reselect after a reload, and Guardar uses it to know which
''' cycle to save. The flag cargando makes GridSeleccion ignore selection events fired while the
''' list is rebound or its current cell is moved by code, so the detail is fetched once per reload.
''' </summary>
Public Class GastosCicloAgricolaForm
    Inherits Form

    Private actual As GastosCicloAgricolaPos.GastosCicloDTO
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly gridConceptos As New DataGridView()
    Private ReadOnly lblCodigo As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
    Private ReadOnly lblTotales As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly chkActivos As New CheckBox With {.Text = "Solo códigos activos", .AutoSize = True, .Checked = True}
    Private cargando As Boolean

    Public Sub New()
        Text = "Gastos por código de cultivo"
        Width = 1300
        Height = 820
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(900, 600)

        Construir()
        Cargar()
        ' This hides the id column after every rebinding, including any not made through Cargar.
        ' The column stays in the grid because Cargar and GridSeleccion read its values.
        AddHandler grid.DataBindingComplete, Sub()
                                                 If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
                                             End Sub
        CatalogoPanel.Aplicar(Me, grid, {"rancho", "producto"}).Sumar({"gasto", "acumulado"})
        CambiosEnVivo.SoloF5(Me, Sub() Cargar())
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim m As Integer = 25, y As Integer = 20
        lblCodigo.Left = m : lblCodigo.Top = y
        Controls.Add(lblCodigo)
        y += 34

        Dim ayuda As New Label With {.Text = "Gasto = lo presupuestado del concepto; Acumulado = lo ejercido. Se escribe en la celda y se guarda.", .AutoSize = True, .Left = m, .Top = y, .ForeColor = Color.DimGray}
        Controls.Add(ayuda)
        y += 26

        ' Rows can't be added or deleted, so the list of concepts comes only from the server.
        ' Mostrar leaves only Gasto and Acumulado editable.
        gridConceptos.SetBounds(m, y, 820, 260)
        gridConceptos.AllowUserToAddRows = False
        gridConceptos.AllowUserToDeleteRows = False
        gridConceptos.RowHeadersVisible = False
        gridConceptos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(gridConceptos)
        ' Each finished cell edit refreshes the percentages and totals on screen only. Nothing is
        ' saved until Guardar is pressed.
        AddHandler gridConceptos.CellEndEdit, Sub() Recalcular()
        y += 270

        lblTotales.Left = m : lblTotales.Top = y
        Controls.Add(lblTotales)
        y += 34

        Dim bGuardar As New Button With {.Text = "Guardar", .Width = 120, .Left = m, .Top = y}
        Controls.Add(bGuardar)
        AddHandler bGuardar.Click, Sub() Guardar()

        chkActivos.Left = m
        chkActivos.Top = y + 44
        Controls.Add(chkActivos)
        ' Toggling the checkbox reloads the list with the activos query value matching its state.
        AddHandler chkActivos.CheckedChanged, Sub() Cargar()

        grid.SetBounds(25, y + 80, 1230, 300)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    Private Sub Cargar()
        ' Keeps the open cycle's id before the list is replaced; 0 means nothing was open, so no
        ' reselection is tried.
        Dim seleccion As Integer = If(actual IsNot Nothing, actual.CicloId, 0)
        cargando = True
        Try
            grid.DataSource = ClienteApi.ApiTabla("/api/agricola/gastos?activos=" & If(chkActivos.Checked, "true", "false"))
            Encabezado("codigo", "Código de cultivo", 130)
            Encabezado("rancho", "Rancho", 180)
            Encabezado("producto", "Producto", 180)
            Encabezado("superficie_ha", "Superficie (ha)", 100)
            Encabezado("gasto", "Gasto", 130)
            Encabezado("acumulado", "Gasto acumulado", 130)
            Encabezado("porcentaje", "Gasto %", 80)
            Encabezado("conceptos", "Conceptos con gasto", 120)
            Encabezado("fecha", "Registro", 100)
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        Finally
            cargando = False
        End Try
        ' The reselected row, or the first row when nothing was open, becomes current quietly;
        ' GridSeleccion is then called once to refetch the current cycle's detail.
        If seleccion > 0 Then
            ' If the remembered cycle is no longer listed, for example because the active-only
            ' filter now excludes it, the current row stays where the rebinding left it.
            For Each r As DataGridViewRow In grid.Rows
                If CInt(r.Cells("id").Value) = seleccion Then
                    cargando = True
                    grid.CurrentCell = r.Cells("codigo")
                    cargando = False
                    Exit For
                End If
            Next
        End If
        GridSeleccion(grid, EventArgs.Empty)
    End Sub

    Private Sub Encabezado(ByVal nombre As String, ByVal texto As String, ByVal ancho As Integer)
        ' Columns missing from the response are skipped, so the headers don't depend on the exact
        ' set of fields returned.
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = texto
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(ByVal sender As Object, ByVal e As EventArgs)
        ' On an empty list this returns without fetching, so the previous detail and actual stay
        ' on screen.
        If cargando OrElse grid.CurrentRow Is Nothing Then Return
        Try
            ' If the fetch fails, a warning is shown and the concept grid keeps its previous
            ' contents.
            Dim d = ClienteApi.ApiGet(Of GastosCicloAgricolaPos.GastosCicloDTO)("/api/agricola/gastos/" & CInt(grid.CurrentRow.Cells("id").Value))
            Mostrar(d)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Mostrar(ByVal r As GastosCicloAgricolaPos.GastosCicloDTO)
        actual = r
        lblCodigo.Text = r.Codigo & "  ·  " & r.Rancho & "  ·  " & r.Producto & "  ·  " & FormatoPos.Cantidad(r.SuperficieHa) & " ha"
        Dim t As New DataTable()
        t.Columns.Add("Concepto") : t.Columns.Add("Gasto", GetType(Decimal)) : t.Columns.Add("Acumulado", GetType(Decimal)) : t.Columns.Add("Gasto %", GetType(Decimal))
        For Each c In r.Conceptos
            ' A missing percentage is stored as DBNull because the Decimal column can't hold
            ' Nothing. The server's Presupuesto value fills the Gasto column.
            t.Rows.Add(c.Concepto, c.Presupuesto, c.Acumulado, If(c.Porcentaje.HasValue, CType(c.Porcentaje.Value, Object), DBNull.Value))
        Next
        gridConceptos.DataSource = t
        ' Concepto and Gasto % are read-only: concepts are fixed by the server, and Recalcular
        ' derives the percentage.
        gridConceptos.Columns("Concepto").ReadOnly = True
        gridConceptos.Columns("Gasto %").ReadOnly = True
        For Each n In {"Gasto", "Acumulado", "Gasto %"}
            gridConceptos.Columns(n).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        Recalcular()
    End Sub

    Private Sub Recalcular()
        Dim t = TryCast(gridConceptos.DataSource, DataTable)
        If t Is Nothing Then Return
        Dim totG As Decimal = 0, totA As Decimal = 0
        For Each r As DataRow In t.Rows
            Dim g As Decimal = If(IsDBNull(r("Gasto")), 0D, CDec(r("Gasto")))
            Dim a As Decimal = If(IsDBNull(r("Acumulado")), 0D, CDec(r("Acumulado")))
            ' With Gasto 2000 and Acumulado 500, this gives 500 / 2000 * 100 = 25.00. A Gasto of 0
            ' or blank gives DBNull instead of dividing by zero, and blank cells count as 0 in the
            ' totals.
            r("Gasto %") = If(g > 0D, CType(Math.Round(a / g * 100D, 2), Object), DBNull.Value)
            totG += g : totA += a
        Next
        ' The overall percentage comes from the totals, not from averaging rows. Rows (1000, 500)
        ' and (3000, 300) give 800 / 4000 = 20 %, although the row percentages are 50 and 10.
        lblTotales.Text = "Gasto " & FormatoPos.MonedaConSigno(totG) & "   ·   Acumulado " & FormatoPos.MonedaConSigno(totA) & If(totG > 0D, "   ·   " & FormatoPos.Cantidad(Math.Round(totA / totG * 100D, 2)) & " %", "")
    End Sub

    Private Sub Guardar()
        ' Nothing is sent when no cycle is loaded or its id is 0.
        If actual Is Nothing OrElse actual.CicloId = 0 Then Return
        ' This commits the cell still being edited, so its value is in the DataTable before the
        ' rows are read.
        gridConceptos.EndEdit()
        Dim t = CType(gridConceptos.DataSource, DataTable)
        ' Only the cycle id and each concept's amounts are sent; percentages aren't, and blank
        ' amounts go as 0.
        Dim d As New GastosCicloAgricolaPos.GastosCicloDTO With {.CicloId = actual.CicloId}
        For Each r As DataRow In t.Rows
            d.Conceptos.Add(New GastosCicloAgricolaPos.GastoConceptoDTO With {
                .Concepto = CStr(r("Concepto")),
                .Presupuesto = If(IsDBNull(r("Gasto")), 0D, CDec(r("Gasto"))),
                .Acumulado = If(IsDBNull(r("Acumulado")), 0D, CDec(r("Acumulado")))})
        Next
        Try
            ' The server's reply is shown first. Cargar then refreshes the summary totals,
            ' reselects this cycle and fetches its detail again.
            Mostrar(ClienteApi.ApiPost(Of GastosCicloAgricolaPos.GastosCicloDTO)("/api/agricola/gastos", d))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
