''' <summary>
''' Builds a five-tab window of time-clock reports, each tab a toolbar over a grid; the constructor
''' creates the tabs in a fixed order and applies the theme last. The three date-ranged tabs share
''' Filtro, which builds the Del/Al pickers and the Consultar/Imprimir buttons and wires them to
''' that tab's load routine and to Imprimir. Each Cargar routine takes rows from ClienteApi into its
''' grid's DataSource, hides id columns, retitles headers, and turns any exception into a warning
''' box. The constructor calls no load routine, so every grid is empty until its tab is queried. The
''' ADMS tab also links the selected device to a checker picked in a combo and integrates device
''' punches for a date range, reloading its list after each change.
''' </summary>
Public Class ReportesChecadoresForm

    Public Sub New()
        Me.Text = "Reportes de checadores"
        Me.Width = 1400
        Me.Height = 820
        Me.MinimumSize = New Size(1160, 680)
        Me.StartPosition = FormStartPosition.CenterScreen

        pestanas.Dock = DockStyle.Fill
        Me.Controls.Add(pestanas)

        ConstruirPorReloj(UiHelpers.NuevaPestana(pestanas, "Por checador"))
        ConstruirOtraSucursal(UiHelpers.NuevaPestana(pestanas, "Checaron en otra sucursal"))
        ConstruirHomologacion(UiHelpers.NuevaPestana(pestanas, "Falta por homologar"))
        ConstruirDescargas(UiHelpers.NuevaPestana(pestanas, "Bitacora de descargas"))
        ConstruirAdms(UiHelpers.NuevaPestana(pestanas, "Dispositivos ADMS"))

        ' Runs after every tab is built, so all the controls already exist when the theme is
        ' applied.
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub ConstruirPorReloj(tab As TabPage)
        ' The print action is a lambda so the grid and title are fixed here, while Filtro stays
        ' the same for every tab.
        Filtro(tab, dtpRelDesde, dtpRelHasta, AddressOf CargarPorReloj,
               Sub() Imprimir(gridPorReloj, "Checadas por checador"))
        ' Only the start is moved back; the end picker keeps its initial value. With today on the
        ' 15th the range starts as the 8th to the 15th.
        dtpRelDesde.Value = Date.Today.AddDays(-7)
        gridPorReloj.SetBounds(15, 90, 1345, 645)
        PrepararGrid(gridPorReloj)
        tab.Controls.Add(gridPorReloj)
    End Sub

    Private Sub CargarPorReloj()
        Try
            ' .Date drops the time of day, so the API always gets whole-day bounds whatever time
            ' the pickers hold.
            gridPorReloj.DataSource = ClienteApi.ChecadoresReportePorReloj(dtpRelDesde.Value.Date, dtpRelHasta.Value.Date)
            OcultarColumnasGrid(gridPorReloj, New String() {"id"})
            TitularColumnas(gridPorReloj, New Dictionary(Of String, String) From {
                {"reloj", "Checador"}, {"sucursal", "Sucursal"}, {"ip", "IP"}, {"activo", "Activo"},
                {"checadas", "Checadas"}, {"empleados", "Empleados distintos"},
                {"sin_resolver", "Sin empleado"}, {"primera", "Primera"}, {"ultima", "Ultima"},
                {"ultima_descarga", "Ultima descarga"}})
            ' Un reloj activo que nunca ha checado esta enmudecido y nadie se entera solo.
            For Each fila As DataGridViewRow In gridPorReloj.Rows
                ' The If() turns a Nothing cell into False or 0, so such a row is treated as not
                ' worth flagging.
                Dim activo As Boolean = Convert.ToBoolean(If(fila.Cells("activo").Value, False))
                Dim checadas As Long = Convert.ToInt64(If(fila.Cells("checadas").Value, 0))
                ' Example: activo True with 0 checadas turns red; activo False with 0 checadas
                ' keeps the default color, as a disabled clock is expected to be silent.
                If activo AndAlso checadas = 0 Then
                    ' The color is set per row after binding; assigning a new DataSource rebuilds
                    ' the rows, so this loop must run again on every load.
                    fila.DefaultCellStyle.ForeColor = Color.Firebrick
                End If
            Next
        Catch ex As Exception
            ' If the API call throws, the assignment above never happens and the grid keeps the
            ' previous results.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ConstruirOtraSucursal(tab As TabPage)
        Filtro(tab, dtpOtraDesde, dtpOtraHasta, AddressOf CargarOtraSucursal,
               Sub() Imprimir(gridOtraSucursal, "Checadas en otra sucursal"))
        ' This report defaults to a 30-day window rather than the seven days of the first tab.
        dtpOtraDesde.Value = Date.Today.AddDays(-30)
        gridOtraSucursal.SetBounds(15, 90, 1345, 645)
        PrepararGrid(gridOtraSucursal)
        tab.Controls.Add(gridOtraSucursal)
    End Sub

    Private Sub CargarOtraSucursal()
        Try
            ' No column is hidden here, so every column the API returns is shown.
            gridOtraSucursal.DataSource = ClienteApi.ChecadoresReporteOtraSucursal(dtpOtraDesde.Value.Date, dtpOtraHasta.Value.Date)
            TitularColumnas(gridOtraSucursal, New Dictionary(Of String, String) From {
                {"fecha_hora", "Fecha y hora"}, {"empleado", "Empleado"}, {"numero", "Numero"},
                {"sucursal_empleado", "Su sucursal"}, {"sucursal_checada", "Donde checo"},
                {"reloj", "Checador"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ConstruirHomologacion(tab As TabPage)
        ' This tab has no date filter: its own bar only offers querying and printing, and the
        ' query takes no range.
        Dim barra As New GroupBox With {.Text = "Enrolamientos sin empleado asignado", .Left = 15, .Top = 10, .Width = 1345, .Height = 70, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(barra)
        Dim consultar As New Button With {.Text = "Consultar", .Left = 15, .Top = 26, .Width = 120}
        Dim btnImprimir As New Button With {.Text = "Imprimir", .Left = 145, .Top = 26, .Width = 120}
        barra.Controls.AddRange(New Control() {consultar, btnImprimir})
        AddHandler consultar.Click, Sub() CargarHomologacion()
        AddHandler btnImprimir.Click, Sub() Imprimir(gridHomologacion, "Pendientes de homologar")
        gridHomologacion.SetBounds(15, 90, 1345, 645)
        PrepararGrid(gridHomologacion)
        tab.Controls.Add(gridHomologacion)
    End Sub

    Private Sub CargarHomologacion()
        Try
            gridHomologacion.DataSource = ClienteApi.ChecadoresReporteHomologacion()
            OcultarColumnasGrid(gridHomologacion, New String() {"id"})
            TitularColumnas(gridHomologacion, New Dictionary(Of String, String) From {
                {"numero_checada", "Enrolamiento"}, {"nombre_en_reloj", "Nombre en el reloj"},
                {"reloj", "Checador"}, {"sucursal", "Sucursal"},
                {"existe_en_varios_checadores", "En varios checadores"},
                {"checadas_huerfanas", "Checadas sin dueno"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ConstruirDescargas(tab As TabPage)
        Filtro(tab, dtpDescDesde, dtpDescHasta, AddressOf CargarDescargas,
               Sub() Imprimir(gridDescargas, "Bitacora de descargas"))
        dtpDescDesde.Value = Date.Today.AddDays(-30)
        gridDescargas.SetBounds(15, 90, 1345, 645)
        PrepararGrid(gridDescargas)
        tab.Controls.Add(gridDescargas)
    End Sub

    Private Sub CargarDescargas()
        Try
            gridDescargas.DataSource = ClienteApi.ChecadoresBitacoraDescargas(dtpDescDesde.Value.Date, dtpDescHasta.Value.Date)
            OcultarColumnasGrid(gridDescargas, New String() {"id"})
            TitularColumnas(gridDescargas, New Dictionary(Of String, String) From {
                {"reloj", "Checador"}, {"fecha_inicio", "Desde"}, {"fecha_fin", "Hasta"},
                {"registros_leidos", "Leidos"}, {"registros_nuevos", "Nuevos"},
                {"resultado", "Resultado"}, {"mensaje", "Detalle"}})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ConstruirAdms(tab As TabPage)
        Dim barra As New GroupBox With {.Text = "Dispositivos que empujan solos", .Left = 15, .Top = 10, .Width = 1345, .Height = 105, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(barra)

        ' The combo is filled only by CargarAdms, so it is empty until the tab has been refreshed
        ' once.
        UiHelpers.AgregarCampo(barra, "Vincular a", 15, 30, cboRelojAdms, 240, 24, 80)
        Dim btnVincular As New Button With {.Text = "Vincular el seleccionado", .Left = 360, .Top = 28, .Width = 200}
        barra.Controls.Add(btnVincular)
        AddHandler btnVincular.Click, AddressOf Vincular

        UiHelpers.AgregarCampo(barra, "Integrar del", 15, 68, dtpAdmsDesde, 115, 24, 80)
        UiHelpers.AgregarCampo(barra, "al", 230, 68, dtpAdmsHasta, 115, 24, 25)
        ' Integration defaults to the last seven days.
        dtpAdmsDesde.Value = Date.Today.AddDays(-7)
        Dim btnIntegrar As New Button With {.Text = "Integrar a checadas", .Left = 400, .Top = 66, .Width = 180}
        Dim btnRefrescar As New Button With {.Text = "Refrescar", .Left = 590, .Top = 66, .Width = 120}
        barra.Controls.AddRange(New Control() {btnIntegrar, btnRefrescar})
        AddHandler btnIntegrar.Click, AddressOf Integrar
        AddHandler btnRefrescar.Click, Sub() CargarAdms()

        ' The grid starts at 125 because this bar is 105 tall: 10 + 105 = 115 leaves the same
        ' 10-pixel gap as the other tabs, where 10 + 70 = 80 puts the grid at 90.
        gridAdms.SetBounds(15, 125, 1345, 610)
        PrepararGrid(gridAdms)
        tab.Controls.Add(gridAdms)
    End Sub

    Private Sub CargarAdms()
        Try
            gridAdms.DataSource = ClienteApi.ChecadoresDispositivosAdms()
            ' reloj_id is hidden as well; the readable checker name appears in the reloj column
            ' instead.
            OcultarColumnasGrid(gridAdms, New String() {"id", "reloj_id"})
            TitularColumnas(gridAdms, New Dictionary(Of String, String) From {
                {"sn", "Numero de serie"}, {"reloj", "Checador"}, {"ip_origen", "IP"},
                {"ultima_conexion", "Ultima conexion"}, {"ultima_checada", "Ultima checada"},
                {"ultimo_heartbeat", "Ultimo latido"}, {"total_registros", "Registros"}})
            ' The combo is rebuilt on every load, so a link made afterwards picks from the current
            ' list of checkers.
            PoblarComboDe(cboRelojAdms, ClienteApi.ChecadoresRelojes(True), "id", "nombre", "(ninguno)")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Vincular(sender As Object, e As EventArgs)
        ' Does nothing when no row is current or the row is unbound, for example before the first
        ' refresh.
        If gridAdms.CurrentRow Is Nothing OrElse gridAdms.CurrentRow.DataBoundItem Is Nothing Then Return
        ' The cast relies on the grid being bound to a DataTable or DataView, whose rows come
        ' through as DataRowView.
        Dim dispositivo As DataRowView = CType(gridAdms.CurrentRow.DataBoundItem, DataRowView)
        Try
            ClienteApi.ChecadoresVincularAdms(
                Convert.ToInt32(dispositivo("id")), New Integer?(IdSeleccionado(cboRelojAdms)))
            ' Reloading makes the Checador column show the new link.
            CargarAdms()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Integrar(sender As Object, e As EventArgs)
        Try
            ' Set inside the Try so the Finally below puts it back even when the API call throws.
            Me.Cursor = Cursors.WaitCursor
            Dim resultado As Integer = ClienteApi.ChecadoresIntegrarAdms(dtpAdmsDesde.Value.Date, dtpAdmsHasta.Value.Date)
            MessageBox.Show("Se integraron " & CStr(resultado) & " checadas de dispositivos ADMS." &
                            Environment.NewLine & "Las de dispositivos sin vincular se quedan en crudo hasta que se les diga a que checador pertenecen.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Reloading refreshes the counts and last-punch times the integration may have
            ' changed.
            CargarAdms()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Function Filtro(tab As TabPage, desde As DateTimePicker, hasta As DateTimePicker,
                            consultar As Action, imprimir As Action) As GroupBox
        ' Anchored left and right so the bar stretches with the form's width.
        Dim barra As New GroupBox With {.Text = "Filtro", .Left = 15, .Top = 10, .Width = 1345, .Height = 70, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tab.Controls.Add(barra)
        UiHelpers.AgregarCampo(barra, "Del", 15, 28, desde, 115, 24, 35)
        UiHelpers.AgregarCampo(barra, "Al", 185, 28, hasta, 115, 24, 30)
        Dim buscar As New Button With {.Text = "Consultar", .Left = 350, .Top = 26, .Width = 120}
        Dim salir As New Button With {.Text = "Imprimir", .Left = 480, .Top = 26, .Width = 120}
        barra.Controls.AddRange(New Control() {buscar, salir})
        ' The handlers only invoke the delegates passed in, which is what lets one builder serve
        ' three tabs.
        AddHandler buscar.Click, Sub() consultar()
        AddHandler salir.Click, Sub() imprimir()
        Return barra
    End Function

    Private Sub Imprimir(grid As DataGridView, titulo As String)
        ' A grid that has never been queried has no rows, so the user is told to query first
        ' instead of printing an empty page.
        If grid.Rows.Count = 0 Then
            MessageBox.Show("No hay nada que imprimir: consulta primero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ImprimirGrid(grid, titulo, "", Nothing, Nothing)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
