''' <summary>
''' Shows and edits the agricultural configuration kept by the API: whether AgrOnline importing
''' stops from a cut-off date, and which cost-per-box reading goes on top. On Shown, Cargar fetches
''' the DTO and Mostrar pushes it into the controls and the per-document grid. The Guardar button
''' posts both settings, while a radio change posts only the cost choice through GuardarCosto. Each
''' successful response goes back through Mostrar, so the screen shows what the server returned. The
''' fields cargado and mostrando are shared between these paths.
''' </summary>
Public Class ConfiguracionAgricolaForm
    Inherits Form

    Private ReadOnly chkCorte As New CheckBox() With {.Text = "Dejar de importar de AgrOnline desde", .AutoSize = True, .Tag = "agrCorteAgronline"}
    Private ReadOnly dtpCorte As New DateTimePicker() With {.Format = DateTimePickerFormat.[Short], .Width = 130}
    Private ReadOnly lblModo As New Label() With {.AutoSize = True, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)}
    Private ReadOnly lblInfo As New Label() With {.AutoSize = True, .ForeColor = Color.DimGray}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar", .Width = 120, .Height = 30}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly rdoRancho As New RadioButton() With {.Text = "Por rancho (solo ranchos con mano de obra y cosecha propia)", .AutoSize = True}
    Private ReadOnly rdoGlobal As New RadioButton() With {.Text = "Global (toda la mano de obra entre todas las cajas propias)", .AutoSize = True}
    ''' <summary>
    ''' Last DTO received from the server. It stays Nothing until a load or save succeeds, and
    ''' GuardarCosto refuses to post while it is Nothing.
    ''' </summary>
    Private cargado As ConfiguracionAgricolaPos.ConfiguracionAgricolaDTO
    ''' <summary>
    ''' True only while Mostrar sets the radios, so their CheckedChanged handlers do not post the
    ''' value being displayed.
    ''' </summary>
    Private mostrando As Boolean

    Public Sub New()
        Text = "Configuración agrícola"
        Width = 1100
        Height = 640
        MinimumSize = New Size(760, 460)
        StartPosition = FormStartPosition.CenterScreen

        Dim pnlCorte As New GroupBox() With {.Text = "Corte con AgrOnline", .Dock = DockStyle.Top, .Height = 150, .Padding = New Padding(12)}
        chkCorte.Location = New Point(16, 30)
        dtpCorte.Location = New Point(chkCorte.Left + 270, 27)
        btnGuardar.Location = New Point(dtpCorte.Right + 24, 25)
        lblModo.Location = New Point(16, 66)
        lblInfo.Location = New Point(16, 94)
        lblInfo.MaximumSize = New Size(1000, 0)
        lblInfo.Text = "Sin marcar, se trabaja EN PARALELO: AgrOnline se sigue importando completo y lo capturado aquí convive con lo importado." & vbCrLf & "Marcada, es el CORTE: de esa fecha en adelante ya no se importa de AgrOnline; lo anterior se sigue refrescando y lo ya importado no se borra."
        pnlCorte.Controls.AddRange(New Control() {chkCorte, dtpCorte, btnGuardar, lblModo, lblInfo})
        ' Toggling the checkbox only enables the date and repaints the label; nothing is saved
        ' until Guardar runs.
        AddHandler chkCorte.CheckedChanged, Sub()
                                                dtpCorte.Enabled = chkCorte.Checked
                                                PintarModo()
                                            End Sub
        AddHandler dtpCorte.ValueChanged, Sub() PintarModo()
        AddHandler btnGuardar.Click, Sub() Guardar()

        Dim pnlCosto As New GroupBox() With {.Text = "Estadísticas: costo por caja que va arriba (la otra lectura se ve debajo)", .Dock = DockStyle.Top, .Height = 84, .Padding = New Padding(12)}
        rdoRancho.Location = New Point(16, 26)
        rdoGlobal.Location = New Point(16, 52)
        pnlCosto.Controls.AddRange(New Control() {rdoRancho, rdoGlobal})
        ' Switching radios raises CheckedChanged on both buttons, but only the one becoming
        ' checked passes its If, so one click yields one POST.
        AddHandler rdoRancho.CheckedChanged, Sub()
                                                 If rdoRancho.Checked Then GuardarCosto("RANCHO")
                                             End Sub
        AddHandler rdoGlobal.CheckedChanged, Sub()
                                                 If rdoGlobal.Checked Then GuardarCosto("GLOBAL")
                                             End Sub

        grid.Dock = DockStyle.Fill
        grid.[ReadOnly] = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Dim pnlGrid As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 8, 12, 4)}
        pnlGrid.Controls.Add(grid)

        ' With docking, the last control added is placed first. pnlCorte therefore sits at the
        ' very top, pnlCosto goes below it, and pnlGrid fills the remaining space.
        Controls.Add(pnlGrid)
        Controls.Add(pnlCosto)
        Controls.Add(pnlCorte)

        TemaVisual.AplicarTema(Me)
        ConteoGrid.Mostrar(grid, False)
        ConteoGrid.FijarSustantivo(grid, "documentos")
        ' The load waits for Shown so the form is already on screen when the request runs or its
        ' error box appears.
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub PintarModo()
        lblModo.Text = If(chkCorte.Checked, "CORTE: desde el " & FormatoPos.Fecha(dtpCorte.Value) & " lo de AgrOnline ya no se importa.", "EN PARALELO: se importa todo de AgrOnline.")
        lblModo.ForeColor = If(chkCorte.Checked, Color.FromArgb(150, 80, 0), Color.FromArgb(47, 125, 84))
    End Sub

    ''' <summary>
    ''' On failure only the message is shown. The controls keep their defaults and cargado stays
    ''' Nothing.
    ''' </summary>
    Private Sub Cargar()
        Try
            Mostrar(ClienteApi.ApiGet(Of ConfiguracionAgricolaPos.ConfiguracionAgricolaDTO)("/api/agricola/configuracion"))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Mostrar(c As ConfiguracionAgricolaPos.ConfiguracionAgricolaDTO)
        cargado = c
        mostrando = True
        ' Any other value, including Nothing, falls through to Rancho.
        rdoGlobal.Checked = String.Equals(c.CostoArriba, "GLOBAL", StringComparison.OrdinalIgnoreCase)
        rdoRancho.Checked = Not rdoGlobal.Checked
        ' The guard is cleared before the checkbox is set, because its handler never posts.
        mostrando = False
        chkCorte.Checked = c.CorteAgronline.HasValue
        ' With no cut-off the picker shows today, but it stays disabled.
        dtpCorte.Value = If(c.CorteAgronline, Date.Today)
        dtpCorte.Enabled = chkCorte.Checked
        PintarModo()

        ' Count headers gain " desde el corte" when a cut-off exists, since the server's counts
        ' are then read from that date.
        Dim sufijo As String = If(c.CorteAgronline.HasValue, " desde el corte", "")
        Dim dt As New DataTable()
        dt.Columns.Add("Documento", GetType(String))
        dt.Columns.Add("Importados de AgrOnline" & sufijo, GetType(Integer))
        dt.Columns.Add("Capturados aquí" & sufijo, GetType(Integer))
        dt.Columns.Add("Lo más reciente de AgrOnline", GetType(String))
        For Each d In c.Documentos
            dt.Rows.Add(d.Documento, d.Importados, d.Capturados, If(d.UltimoImportado.HasValue, FormatoPos.Fecha(d.UltimoImportado.Value), "—"))
        Next
        grid.DataSource = dt
        ' Columns 1 and 2 are the two Integer count columns. They can only be styled after
        ' DataSource has generated them; N0 shows 1234 as "1,234" under an en-US culture.
        For i = 1 To 2
            grid.Columns(i).DefaultCellStyle.Format = "N0"
            grid.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next

        ' When Usuario is empty or Nothing, the " por" part is dropped, leaving only the save
        ' time.
        Text = "Configuración agrícola" & If(c.Actualizado.HasValue, "  ·  guardada " & FormatoPos.FechaHora(c.Actualizado.Value) & If(c.Usuario <> "", " por " & c.Usuario, ""), "")
        ConteoGrid.Refrescar(grid)
    End Sub

    Private Sub Guardar()
        Try
            ' An unchecked box sends no cut-off. A checked box sends the picker's date with its
            ' time part removed.
            Mostrar(ClienteApi.ApiPost(Of ConfiguracionAgricolaPos.ConfiguracionAgricolaDTO)("/api/agricola/configuracion", New ConfiguracionAgricolaPos.ConfiguracionAgricolaDTO() With {.CorteAgronline = If(chkCorte.Checked, New Date?(dtpCorte.Value.Date), Nothing), .CostoArriba = If(rdoGlobal.Checked, "GLOBAL", "RANCHO")}))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' Guarda sólo cómo ves los costos; el corte no se toca.
    Private Sub GuardarCosto(valor As String)
        If mostrando OrElse cargado Is Nothing Then Return
        Try
            ' The stored cut-off is resent instead of the checkbox state, so a cost change never
            ' saves an edited date. The Mostrar that follows resets the checkbox and date to the
            ' server's values.
            Mostrar(ClienteApi.ApiPost(Of ConfiguracionAgricolaPos.ConfiguracionAgricolaDTO)("/api/agricola/configuracion", New ConfiguracionAgricolaPos.ConfiguracionAgricolaDTO() With {.CorteAgronline = cargado.CorteAgronline, .CostoArriba = valor}))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
