' Lists replication log entries, optionally for a single site, fetching at most Tope rows from the
' server. Cargar keeps the fetched rows in _todos. Pintar filters them in memory by the search
' text, binds them to the grid as a new DataTable and marks problem results in red. Typing in the
' search box only repaints, while CambiosEnVivo reruns Cargar to fetch again.
Imports System.Windows.Forms

Public Class BitacoraReplicaForm
    Inherits Form

    ''' <summary>
    ''' Limit for each fetch, also passed to ConteoGrid so the count can reflect that cap.
    ''' </summary>
    Private Const Tope As Integer = 300
    Private ReadOnly _sitio As String
    ''' <summary>
    ''' Rows from the last fetch. Pintar reads only this list, so searching never calls the server.
    ''' </summary>
    Private _todos As New List(Of BitacoraSyncDTO)

    Public Sub New(Optional sitio As String = "")
        ' A null site becomes empty, and only a non-empty site is added to the window title.
        _sitio = If(sitio, "").Trim()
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
        PanelModulo.MostrarResumen(grid, "estado", "")
        Cargar()
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' The search box calls Pintar directly. Pintar treats a missing box as an empty search.
        txtBuscar = PanelModulo.AgregarBusqueda(Me, 16, 16, grid, AddressOf Pintar, 320, "Buscar")
        FiltrosColumna.AgregarFechas(Me, grid, 420, 18, "fecha")
        grid.SetBounds(16, 56, 1450, 700)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True : grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False
        grid.MultiSelect = False : grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Sub Cargar()
        Try
            _todos = ClienteApi.ObtenerBitacoraReplica(_sitio, Tope)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' After a failure an empty list is painted, so the grid is cleared rather than keeping
            ' old rows.
            _todos = New List(Of BitacoraSyncDTO)
        End Try
        Pintar()
    End Sub

    Private Sub Pintar()
        ' Matching is a case-insensitive substring test on site, operation, result and detail
        ' joined together. For example, "err" matches a result of "ERROR".
        Dim q = (If(txtBuscar?.Text, "")).Trim().ToLowerInvariant()
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Long))
        tabla.Columns.Add("fecha", GetType(Date))
        For Each c In New String() {"sitio", "operacion", "estado", "detalle"}
            tabla.Columns.Add(c, GetType(String))
        Next
        tabla.Columns.Add("registros", GetType(Integer))
        For Each b In _todos
            If q = "" OrElse (b.SitioCodigo & " " & b.Operacion & " " & b.Estado & " " & b.Detalle).ToLowerInvariant().Contains(q) Then
                tabla.Rows.Add(b.Id, b.Fecha, b.SitioCodigo, b.Operacion, b.Estado, b.Detalle, b.Registros)
            End If
        Next
        grid.DataSource = tabla
        For Each c In New String() {"id", "registros"}
            ' Clears any display format on the numeric id and count columns.
            If grid.Columns.Contains(c) Then grid.Columns(c).DefaultCellStyle.Format = ""
        Next
        ConteoGrid.FijarSustantivo(grid, "renglones")
        ConteoGrid.FijarTope(grid, Tope)
        For Each r As DataGridViewRow In grid.Rows
            Dim estado = CStr(r.Cells("estado").Value)
            ' Every result other than OK or INFO is colored after binding, such as "ERROR".
            If estado <> "OK" AndAlso estado <> "INFO" Then
                r.Cells("estado").Style.ForeColor = Color.Firebrick
            End If
        Next
    End Sub
End Class
