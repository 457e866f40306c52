' Shows a report of executed processes within a date range, optionally filtered by the user who
' ran them. Changing either date reloads the user list from the API for that range, which then
' reruns the search. Choosing a user or pressing the button runs the search directly. Results fill
' a read-only grid whose headers and widths are set after each bind, and a label summarizes the
' row and distinct-user counts.
Imports System

Public Class ProcesosEjecutadosForm

    ''' <summary>
    ''' True while the user combo is being refilled, so the SelectedIndexChanged handler's call to
    ''' Buscar returns early instead of querying on each change.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        Text = "Procesos ejecutados"
        Width = 1300
        Height = 640
        MinimumSize = New Size(900, 480)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        CargarUsuarios()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Del", .Left = 20, .Top = 20, .Width = 30})
        dtpDesde.SetBounds(55, 17, 150, 26)
        dtpDesde.Format = DateTimePickerFormat.Short
        ' The default range runs from the first day of the current month to today.
        dtpDesde.Value = New DateTime(Date.Today.Year, Date.Today.Month, 1)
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

    Private Sub CargarUsuarios()
        cargando = True
        Try
            Dim valores = ClienteApi.ObtenerValoresFiltroBitacora(dtpDesde.Value.Date, dtpHasta.Value.Date)
            Dim seleccionado As String = TryCast(cboUsuario.SelectedItem, String)
            cboUsuario.Items.Clear()
            cboUsuario.Items.Add("(todos)")
            For Each fila As DataRow In valores.Select("tipo = 'usuario'", "valor")
                cboUsuario.Items.Add(fila("valor").ToString())
            Next
            cboUsuario.SelectedItem = If(seleccionado IsNot Nothing AndAlso cboUsuario.Items.Contains(seleccionado), CObj(seleccionado), CObj("(todos)"))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudieron cargar los usuarios", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            cargando = False
        End Try
        ' Runs once after the refill, outside the guard, so the grid reflects the final selection.
        ' It also runs when the load failed, using whatever the combo then holds.
        Buscar()
    End Sub

    Private Sub Buscar()
        If cargando Then Return

        Dim usuario As String = TryCast(cboUsuario.SelectedItem, String)
        If usuario = "(todos)" Then usuario = Nothing

        Dim datos As DataTable
        Try
            datos = ClienteApi.ObtenerProcesosEjecutados(dtpDesde.Value.Date, dtpHasta.Value.Date, usuario)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo leer el reporte", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        grid.DataSource = datos

        Dim titulos As New Dictionary(Of String, String) From {
            {"fecha", "Fecha/hora"},
            {"usuario", "Ejecutado por"},
            {"accion", "Accion"},
            {"proceso", "Proceso"},
            {"modulo", "Modulo"},
            {"entidad", "Entidad"},
            {"detalle", "Que hizo"}
        }

        ' Headers and weights are reapplied after every bind because setting DataSource
        ' regenerates the columns. The Contains checks avoid errors when the returned table lacks
        ' a column.
        For Each par In titulos
            If grid.Columns.Contains(par.Key) Then
                grid.Columns(par.Key).HeaderText = par.Value
            End If
        Next
        ' Fill weights are relative in Fill mode, so detalle at 200 gets four times the width of
        ' accion at 50.
        If grid.Columns.Contains("fecha") Then grid.Columns("fecha").FillWeight = 60
        If grid.Columns.Contains("usuario") Then grid.Columns("usuario").FillWeight = 55
        If grid.Columns.Contains("accion") Then grid.Columns("accion").FillWeight = 50
        If grid.Columns.Contains("proceso") Then grid.Columns("proceso").FillWeight = 80
        If grid.Columns.Contains("modulo") Then grid.Columns("modulo").FillWeight = 55
        If grid.Columns.Contains("entidad") Then grid.Columns("entidad").FillWeight = 60
        If grid.Columns.Contains("detalle") Then grid.Columns("detalle").FillWeight = 200

        ' Counts distinct usuario values across the returned rows, so rows run by A, B and A yield
        ' 2.
        Dim usuariosDistintos As Integer = Enumerable.Cast(Of DataRow)(datos.Rows).Select(Function(r) r("usuario").ToString()).Distinct().Count()
        lblResumen.Text = datos.Rows.Count.ToString() & " corrida(s) en el periodo, ejecutadas por " & usuariosDistintos.ToString() & " usuario(s)."
    End Sub

End Class
