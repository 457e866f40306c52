''' <summary>
''' El catalogo de lo que le compramos al proveedor: lista los articulos
''' con su situacion, existencia, venta diaria, costo, limites capturados y
''' sugeridos, y si otro proveedor lo da mas barato; se pueden marcar cuales
''' meter al pedido y, con permiso, ponerles los limites sugeridos.
''' </summary>
Partial Public Class CatalogoProveedorPedidoForm
    Inherits Form

    ''' <summary>
    ''' Identifies the supplier whose catalogue is analysed. It is passed unchanged to the analysis
    ''' call in Cargar.
    ''' </summary>
    Private ReadOnly proveedorId As Integer
    ''' <summary>
    ''' Warehouse the analysis and limits refer to. When it is 0 or less, the limits button stays
    ''' hidden, so LimitesClick never writes limits for it.
    ''' </summary>
    Private ReadOnly almacenId As Integer
    ''' <summary>
    ''' Article ids already in the order being built. They are only forwarded to the analysis call;
    ''' the form itself never reads them.
    ''' </summary>
    Private ReadOnly yaEnPedido As List(Of Integer)

    ''' <summary>
    ''' Analysis lines keyed by ArticuloId. The grid stores only the id, and AgregarClick and
    ''' LimitesClick map each row back to its full line through this dictionary. If an id is
    ''' repeated, the last line received wins.
    ''' </summary>
    Private ReadOnly lineas As New Dictionary(Of Integer, LineaAnalisisPedidoDTO)
    ''' <summary>
    ''' Replaced by a new table on every Cargar. Any marks or quantities the user typed are lost
    ''' when the data reloads.
    ''' </summary>
    Private dt As New DataTable()

    ''' <summary>Al confirmar (DialogResult OK): lo marcado, con su cantidad.</summary>
    Public ReadOnly Property Elegidas As New List(Of (Linea As LineaAnalisisPedidoDTO, Cantidad As Decimal))

    Public Sub New(proveedorId As Integer, proveedorNombre As String, almacenId As Integer, yaEnPedido As List(Of Integer))
        Me.proveedorId = proveedorId
        Me.almacenId = almacenId
        Me.yaEnPedido = yaEnPedido
        Text = "TELTAREL — Catalogo de " & proveedorNombre
        StartPosition = FormStartPosition.CenterScreen
        Dim areaTrabajo = Screen.PrimaryScreen.WorkingArea
        ' Caps the size at 1500x820 but never larger than the work area. For example, a 1366x768
        ' work area gives a 1366x768 window.
        Size = New Size(Math.Min(1500, areaTrabajo.Width), Math.Min(820, areaTrabajo.Height))
        MinimumSize = New Size(Math.Min(780, areaTrabajo.Width), Math.Min(520, areaTrabajo.Height))

        Dim panelFiltros As New FlowLayoutPanel() With {
            .Dock = DockStyle.Top, .Height = 38, .Padding = New Padding(8, 8, 8, 0), .WrapContents = False}
        panelFiltros.Controls.AddRange(New Control() {chkSoloFaltantes, lblResumen})
        lblResumen.Margin = New Padding(24, 3, 0, 0)

        Dim panelAcciones As New FlowLayoutPanel() With {
            .Dock = DockStyle.Bottom, .Height = 48, .Padding = New Padding(8), .FlowDirection = FlowDirection.RightToLeft}
        panelAcciones.Controls.AddRange(New Control() {btnAgregar, btnLimites})
        btnAgregar.AutoSize = True
        btnLimites.AutoSize = True

        grid.Dock = DockStyle.Fill
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
        Controls.Add(panelAcciones)
        Controls.Add(panelFiltros)

        AddHandler chkSoloFaltantes.CheckedChanged, Sub() Pintar()
        AddHandler btnAgregar.Click, AddressOf AgregarClick
        AddHandler btnLimites.Click, AddressOf LimitesClick
        ' A checkbox cell edit normally stays pending until the cell loses focus. Committing on
        ' click stores the Pedir value in the table right away.
        AddHandler grid.CellContentClick,
            Sub(s, e)
                If e.RowIndex >= 0 AndAlso grid.Columns(e.ColumnIndex).Name = "Pedir" Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End Sub
        AddHandler grid.CellFormatting, AddressOf Colorear

        ' The button needs the "posArticulos" permission and a real warehouse id.
        btnLimites.Visible = Sesion.TienePermiso("posArticulos") AndAlso almacenId > 0
        Cargar()
        ' Si no falta nada, mostrar todo para que haya que ver.
        If Not lineas.Values.Any(Function(l) l.Faltante > 0) Then chkSoloFaltantes.Checked = False
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Fetches the analysis, indexes it into lineas, rebuilds the table, binds and sizes the
    ''' columns, and finally applies the filter and summary through Pintar.
    ''' </summary>
    Private Sub Cargar()
        lineas.Clear()
        For Each l In ClienteApi.AnalisisPedidoProveedor(proveedorId, almacenId, yaEnPedido)
            lineas(l.ArticuloId) = l
        Next

        dt = New DataTable()
        dt.Columns.Add("Pedir", GetType(Boolean))
        dt.Columns.Add("ArticuloId", GetType(Integer))
        dt.Columns.Add("Codigo", GetType(String))
        dt.Columns.Add("Descripcion", GetType(String))
        dt.Columns.Add("Motivo", GetType(String))
        dt.Columns.Add("Existencia", GetType(Decimal))
        dt.Columns.Add("VentaDiaria", GetType(Decimal))
        dt.Columns.Add("DiasAlcanza", GetType(Decimal))
        dt.Columns.Add("Cantidad", GetType(Decimal))
        dt.Columns.Add("Unidad", GetType(String))
        dt.Columns.Add("Costo", GetType(Decimal))
        dt.Columns.Add("MinCap", GetType(Decimal))
        dt.Columns.Add("ReoCap", GetType(Decimal))
        dt.Columns.Add("MaxCap", GetType(Decimal))
        dt.Columns.Add("ReoSug", GetType(Decimal))
        dt.Columns.Add("MaxSug", GetType(Decimal))
        dt.Columns.Add("OtroProveedor", GetType(String))
        dt.Columns.Add("OtroCosto", GetType(Decimal))
        dt.Columns.Add("Ahorro", GetType(Decimal))

        For Each l In lineas.Values
            Dim r = dt.NewRow()
            ' Pre-marks only articles that are short and whose status is not "OK". For example,
            ' Faltante 5 with "BAJO_LIMITE" starts checked, while Faltante 5 with "OK" does not.
            r("Pedir") = (l.Faltante > 0 AndAlso l.Motivo <> "OK")
            r("ArticuloId") = l.ArticuloId
            r("Codigo") = l.Codigo
            r("Descripcion") = l.Descripcion
            r("Motivo") = TextoMotivo(l)
            r("Existencia") = l.Existencia
            r("VentaDiaria") = Math.Round(l.VentaDiaria, 2)
            ' A line with no days-of-cover value stores DBNull, because the decimal column cannot
            ' hold Nothing.
            r("DiasAlcanza") = If(l.DiasQueAlcanza.HasValue, l.DiasQueAlcanza.Value, DirectCast(DBNull.Value, Object))
            r("Cantidad") = l.Faltante
            r("Unidad") = l.UnidadBaseCodigo
            r("Costo") = l.Costo
            r("MinCap") = l.Minimo
            r("ReoCap") = l.PuntoReorden
            r("MaxCap") = l.Maximo
            r("ReoSug") = l.ReordenSugerido
            r("MaxSug") = l.MaximoSugerido
            ' The three cheaper-supplier columns are filled only when there is a better supplier.
            ' Otherwise they stay DBNull, which Colorear checks through Ahorro.
            If l.MejorProveedorId.HasValue Then
                r("OtroProveedor") = l.MejorProveedorNombre & " (" & l.MejorCostoOrigen & ")"
                r("OtroCosto") = l.MejorCosto
                r("Ahorro") = l.AhorroPct
            End If
            dt.Rows.Add(r)
        Next

        grid.DataSource = dt
        ' Each tuple holds the column name, header, width and read-only flag. Only Pedir and
        ' Cantidad are editable. ArticuloId is left out of the list and is hidden below instead.
        For Each ch In New (String, String, Integer, Boolean)() {
            ("Pedir", "Pedir", 50, False),
            ("Codigo", "Codigo", 90, True),
            ("Descripcion", "Descripcion", 280, True),
            ("Motivo", "Situacion", 150, True),
            ("Existencia", "Existencia", 85, True),
            ("VentaDiaria", "Venta/dia", 75, True),
            ("DiasAlcanza", "Dias alcanza", 80, True),
            ("Cantidad", "Cantidad", 85, False),
            ("Unidad", "Unidad", 55, True),
            ("Costo", "Costo neto", 90, True),
            ("MinCap", "Min", 60, True),
            ("ReoCap", "Reorden", 65, True),
            ("MaxCap", "Max", 60, True),
            ("ReoSug", "Reorden sug.", 85, True),
            ("MaxSug", "Max sug.", 75, True),
            ("OtroProveedor", "Otro proveedor mas barato", 230, True),
            ("OtroCosto", "Su costo neto", 90, True),
            ("Ahorro", "Ahorro %", 70, True)}
            With grid.Columns(ch.Item1)
                .HeaderText = ch.Item2
                .Width = ch.Item3
                .ReadOnly = ch.Item4
            End With
        Next
        grid.Columns("ArticuloId").Visible = False
        Pintar()
    End Sub

    ''' <summary>Texto legible de la situacion del articulo.</summary>
    Private Shared Function TextoMotivo(l As LineaAnalisisPedidoDTO) As String
        ' The Case strings must match the status codes sent in the analysis line. Any unknown
        ' code, including "OK", shows as sufficient.
        Select Case l.Motivo
            Case "SIN_EXISTENCIA"
                Return "SIN EXISTENCIA" & If(l.DiasSinExistencia.HasValue, " hace " & l.DiasSinExistencia.Value & " d", "")
            Case "SIN_EXISTENCIA_SIN_VENTA"
                Return "Faltan datos (sin existencia ni venta)"
            Case "BAJO_LIMITE"
                Return "Bajo su limite"
            Case "BAJO_SUGERIDO"
                Return "Bajo lo sugerido"
            Case "SIN_VENTA"
                Return "Sin venta"
            Case Else
                Return "Suficiente"
        End Select
    End Function

    ''' <summary>Filtro "solo lo que falta" sobre la vista ya cargada.</summary>
    Private Sub Pintar()
        ' Builds a new view over the current table on each call. The filter reads the editable
        ' Cantidad column, so a quantity the user sets to 0 drops out of the "solo faltantes"
        ' view.
        Dim vista As New DataView(dt)
        If chkSoloFaltantes.Checked Then vista.RowFilter = "Cantidad > 0"
        grid.DataSource = vista

        ' These counts come from lineas, not from the grid. They ignore the filter and the user's
        ' edits, so the summary can differ from the rows shown.
        Dim pedir = lineas.Values.Where(Function(x) x.Faltante > 0).Count()
        Dim masBaratos = lineas.Values.Where(Function(x) x.MejorProveedorId.HasValue).Count()
        Dim sinLimites = lineas.Values.Where(Function(x) x.SinLimitesCapturados AndAlso x.VentaDiaria > 0).Count()
        lblResumen.Text = $"{lineas.Count} articulos · {pedir} por pedir · {sinLimites} con venta y sin limites · {masBaratos} mas baratos con otro proveedor"
    End Sub

    ''' <summary>Sin existencia va en rojo; las columnas del otro proveedor, en verde si hay ahorro.</summary>
    Private Sub Colorear(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        ' The grid is bound to a DataView, so each row's bound item is a DataRowView.
        Dim fila = TryCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If fila Is Nothing Then Exit Sub
        ' Tests the displayed text from TextoMotivo, not the raw code. Only "SIN_EXISTENCIA" rows
        ' produce text starting this way, so the whole row turns red, and the green rule below is
        ' skipped for them.
        If Convert.ToString(fila("Motivo")).StartsWith("SIN EXISTENCIA") Then
            e.CellStyle.ForeColor = Color.Firebrick
            Exit Sub
        End If
        ' Only columns whose names start with "Otro" turn green, which covers OtroProveedor and
        ' OtroCosto but not Ahorro itself.
        If Not IsDBNull(fila("Ahorro")) AndAlso grid.Columns(e.ColumnIndex).Name.StartsWith("Otro") Then
            e.CellStyle.ForeColor = Color.DarkGreen
        End If
    End Sub

    Private Sub AgregarClick(sender As Object, e As EventArgs)
        ' Commits any quantity still being edited, so its value is in the table before it is read.
        grid.EndEdit()
        Elegidas.Clear()
        ' Walks the table rather than the view, so marked rows hidden by the filter are also
        ' added.
        For Each r As DataRow In dt.Rows
            If CBool(r("Pedir")) Then
                ' A cleared Cantidad cell becomes 0, and a marked row with 0 or a negative
                ' quantity is skipped.
                Dim c = If(IsDBNull(r("Cantidad")), 0D, Convert.ToDecimal(r("Cantidad")))
                If c > 0 Then Elegidas.Add((lineas(CInt(r("ArticuloId"))), c))
            End If
        Next
        If Elegidas.Count = 0 Then
            MessageBox.Show("Marca al menos un articulo con cantidad.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Setting DialogResult closes a modal form. The caller reads Elegidas only when the result
        ' is OK.
        DialogResult = DialogResult.OK
    End Sub

    ''' <summary>Pone como limites del almacen los sugeridos a los marcados que tienen venta.</summary>
    Private Sub LimitesClick(sender As Object, e As EventArgs)
        grid.EndEdit()
        ' Keeps only marked articles with daily sales above 0. Marked articles without sales are
        ' dropped silently.
        Dim marcados = dt.Rows.Cast(Of DataRow)().
            Where(Function(f) CBool(f("Pedir"))).
            Select(Function(f) lineas(CInt(f("ArticuloId")))).
            Where(Function(l) l.VentaDiaria > 0).
            ToList()
        If marcados.Count = 0 Then
            MessageBox.Show("Marca los articulos con venta a los que quieras poner limites.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If MessageBox.Show($"Se pondran como limites del almacen (reorden = venta x dias de cobertura, maximo = el doble) a {marcados.Count} articulo(s), " &
                           "reemplazando los que tengan capturados. ¿Continuar?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            Try
                For Each l In marcados
                    ' Sends one limit line per article, for this warehouse only. It keeps the
                    ' captured minimum and replaces reorder and maximum with the suggested values.
                    ClienteApi.GuardarLimitesInventario(l.ArticuloId, New List(Of LineaLimiteInventarioInfo) From {
                        New LineaLimiteInventarioInfo With {.AlmacenId = almacenId, .Minimo = l.Minimo, .PuntoReorden = l.ReordenSugerido, .Maximo = l.MaximoSugerido}})
                Next
                MessageBox.Show($"Limites puestos en {marcados.Count} articulo(s).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Reloading shows the new limits but rebuilds the table, so marks and quantities
                ' return to their computed defaults.
                Cargar()
            Catch ex As Exception
                ' The articles were saved one call at a time. If a call fails partway, the
                ' articles already saved keep their new limits, and the grid is not reloaded.
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub
End Class
