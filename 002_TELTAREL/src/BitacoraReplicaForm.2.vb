' Shows a read-only grid of replication log entries for an optional site, fetched through
' ClienteApi and capped at Tope. The constructor declares the columns, builds the search box and
' date filter, loads once, and binds Cargar to live changes so each change refetches. Cargar keeps
' the full list in _todos and calls Pintar. Pintar rebuilds the grid from that cached list on each
' search without calling the API again.
Partial Public Class BitacoraReplicaForm

    Public Sub New(Optional sitio As String = "")
        ' If() turns a Nothing site into an empty string before Trim, so _sitio is never Nothing;
        ' empty leaves the title without a suffix.
        _sitio = (If(sitio, "")).Trim()
        Text = "Bitacora de replica" & If(_sitio <> "", " - " & _sitio, "")
        Width = 1500 : Height = 880
        MinimumSize = New Size(1000, 560)
        StartPosition = FormStartPosition.CenterScreen

        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("sitio", "Sitio", 100),
            SelectorColumnasGrid.ColumnaVisible("operacion", "Operacion", 160),
            SelectorColumnasGrid.ColumnaVisible("estado", "Resultado", 90),
            SelectorColumnasGrid.ColumnaVisible("registros", "Registros", 80),
            SelectorColumnasGrid.ColumnaVisible("detalle", "Detalle", 760),
            SelectorColumnasGrid.ColumnaOpcional("id", "Id", 80))

        Construir()
        ' El resumen por estado (un clic) es la mirada de largo plazo.
        PanelModulo.MostrarResumen(grid, "estado", "")
        Cargar()
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        txtBuscar = PanelModulo.AgregarBusqueda(Me, 16, 16, grid, AddressOf Pintar, 320, "Buscar")

        FiltrosColumna.AgregarFechas(Me, grid, 420, 18, "fecha")

        grid.SetBounds(16, 56, 1450, 700)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Sub Cargar()
        Try
            _todos = ClienteApi.ObtenerBitacoraReplica(_sitio, Tope)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' On failure, the previous rows are dropped rather than left stale, and Pintar still
            ' runs so the grid shows empty.
            _todos = New List(Of BitacoraSyncDTO)
        End Try
        Pintar()
    End Sub

    Private Sub Pintar()
        Dim filtro = (If(txtBuscar?.Text, "")).Trim().ToLowerInvariant()

        ' Se llena el datagrid a mano para evitar la conversion JSON de
        ' DataTable en el servidor. La fecha es un DateTime real para poder
        ' ordenar y filtrar.
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Long))
        dt.Columns.Add("fecha", GetType(DateTime))
        For Each c In {"sitio", "operacion", "estado", "detalle"}
            dt.Columns.Add(c, GetType(String))
        Next
        dt.Columns.Add("registros", GetType(Integer))

        For Each r In _todos
            ' The filter is a case-insensitive substring match over site, operation, state and
            ' detail joined by spaces, so "err" matches an Estado of "ERROR".
            If filtro = "" OrElse (r.SitioCodigo & " " & r.Operacion & " " & r.Estado & " " & r.Detalle).ToLowerInvariant().Contains(filtro) Then
                ' Values are positional and follow the column order built above (id, fecha, sitio,
                ' operacion, estado, detalle, registros), so adding or reordering a column means
                ' changing this call too.
                dt.Rows.Add(r.Id, r.Fecha, r.SitioCodigo, r.Operacion, r.Estado, r.Detalle, r.Registros)
            End If
        Next
        ' A new table is bound on every call, so the formatting and red coloring below must be
        ' reapplied each time.
        grid.DataSource = dt

        ' El resultado siempre se lee a la primera. Los numeros con punto de
        ' miles y sin decimales; el id tambien, porque no es edad.
        For Each columna In {"id", "registros"}
            If grid.Columns.Contains(columna) Then grid.Columns(columna).DefaultCellStyle.Format = "N0"
        Next

        ConteoGrid.FijarSustantivo(grid, "renglones")
        ConteoGrid.FijarTope(grid, Tope)

        For Each row As DataGridViewRow In grid.Rows
            ' The comparison is exact and case-sensitive, so any state other than "OK" or "INFO",
            ' such as "WARN", turns red.
            If CStr(row.Cells("estado").Value) <> "OK" AndAlso CStr(row.Cells("estado").Value) <> "INFO" Then row.Cells("estado").Style.ForeColor = Color.Firebrick
        Next
    End Sub

End Class
