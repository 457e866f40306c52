' Windows form that reports executed process runs for a date range, optionally filtered by the
' user who ran them. Changing either date reloads the user list for that period, and the reload
' ends by running the query. Picking a user or pressing Buscar runs the query directly. A shared
' cargando flag keeps the query from firing while the combo is being refilled.
Imports System.Data
Imports System.Drawing

''' <summary>
''' Reporte de procesos ejecutados. Lista cada corrida y permite filtrar por
''' periodo y por "ejecutado por".
''' </summary>
Partial Public Class ProcesosEjecutadosForm
    Inherits Form

    Public Sub New()
        Text = "Procesos ejecutados"
        Width = 1300 : Height = 640
        MinimumSize = New Size(900, 480)
        StartPosition = FormStartPosition.CenterScreen

        ' Construir must run first so the pickers hold their default range and the handlers are
        ' attached before the first load, which then fills the grid through Buscar.
        Construir()
        CargarUsuarios()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Del", .Left = 20, .Top = 20, .Width = 30})
        dtpDesde.SetBounds(55, 17, 150, 26)
        dtpDesde.Format = DateTimePickerFormat.Short
        ' The range defaults to the 1st of the current month through today.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        Controls.Add(dtpDesde)

        Controls.Add(New Label() With {.Text = "Al", .Left = 220, .Top = 20, .Width = 25})
        dtpHasta.SetBounds(250, 17, 150, 26)
        dtpHasta.Format = DateTimePickerFormat.Short
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Controls.Add(New Label() With {.Text = "Ejecutado por", .Left = 420, .Top = 20, .Width = 90})
        cboUsuario.SetBounds(515, 17, 200, 26)
        cboUsuario.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboUsuario)

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 735, .Top = 15, .Width = 100}
        Controls.Add(btnBuscar)

        AddHandler btnBuscar.Click, Sub() Buscar()
        AddHandler cboUsuario.SelectedIndexChanged, Sub() Buscar()
        ' A new period can change who appears, so a date change refreshes the user list rather
        ' than querying directly.
        AddHandler dtpDesde.ValueChanged, Sub() CargarUsuarios()
        AddHandler dtpHasta.ValueChanged, Sub() CargarUsuarios()

        lblResumen.SetBounds(20, 52, 1240, 18)
        lblResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblResumen)

        grid.SetBounds(20, 78, 1245, 500)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)
    End Sub

    ''' <summary>
    ''' Llena el combo con los que ejecutan procesos en el periodo y, una vez
    ''' cargado, dispara la consulta.
    ''' </summary>
    Private Sub CargarUsuarios()
        ' Clearing and reselecting the combo raises SelectedIndexChanged, and this flag makes
        ' those calls to Buscar return at once; Finally resets it even if loading fails.
        cargando = True
        Try
            Dim t = ClienteApi.ObtenerValoresFiltroBitacora(dtpDesde.Value.Date, dtpHasta.Value.Date)
            Dim seleccionado = TryCast(cboUsuario.SelectedItem, String)
            cboUsuario.Items.Clear()
            cboUsuario.Items.Add("(todos)")
            ' Keeps only rows whose tipo is 'usuario', sorted by valor.
            For Each row In t.Select("tipo = 'usuario'", "valor")
                cboUsuario.Items.Add(row("valor").ToString())
            Next
            cboUsuario.SelectedItem = If(seleccionado IsNot Nothing AndAlso cboUsuario.Items.Contains(seleccionado), seleccionado, "(todos)")
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudieron cargar los usuarios", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            cargando = False
        End Try
        ' Runs exactly one query after the reload, whether or not the load succeeded.
        Buscar()
    End Sub

    Private Sub Buscar()
        If cargando Then Return

        Dim usuario As String = TryCast(cboUsuario.SelectedItem, String)
        If usuario = "(todos)" Then usuario = Nothing

        Dim t As DataTable
        Try
            t = ClienteApi.ObtenerProcesosEjecutados(dtpDesde.Value.Date, dtpHasta.Value.Date, usuario)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo leer el reporte", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Returning before binding leaves the grid showing the previous results.
            Return
        End Try
        grid.DataSource = t

        Dim labels = New Dictionary(Of String, String) From {
            {"fecha", "Fecha/hora"}, {"usuario", "Ejecutado por"}, {"accion", "Accion"},
            {"proceso", "Proceso"}, {"modulo", "Modulo"}, {"entidad", "Entidad"}, {"detalle", "Que hizo"}
        }
        For Each par In labels
            If grid.Columns.Contains(par.Key) Then grid.Columns(par.Key).HeaderText = par.Value
        Next
        ' In Fill mode the weights are relative, so detalle at 200 gets about 3.3 times the width
        ' of fecha at 60.
        If grid.Columns.Contains("fecha") Then grid.Columns("fecha").FillWeight = 60
        If grid.Columns.Contains("usuario") Then grid.Columns("usuario").FillWeight = 55
        If grid.Columns.Contains("accion") Then grid.Columns("accion").FillWeight = 50
        If grid.Columns.Contains("proceso") Then grid.Columns("proceso").FillWeight = 80
        If grid.Columns.Contains("modulo") Then grid.Columns("modulo").FillWeight = 55
        If grid.Columns.Contains("entidad") Then grid.Columns("entidad").FillWeight = 60
        If grid.Columns.Contains("detalle") Then grid.Columns("detalle").FillWeight = 200

        ' Counts distinct values in the usuario column, so 5 rows run by 2 users reports "5
        ' corrida(s) ... 2 usuario(s)".
        Dim personas = (From r As DataRow In t.Rows Select nombre = r("usuario").ToString()).Distinct().Count()
        lblResumen.Text = t.Rows.Count & " corrida(s) en el periodo, ejecutadas por " & personas & " usuario(s)."
    End Sub

End Class
