''' <summary>
''' Shows the sync status that ClienteApi reports for this installation and lets the user start a
''' sync cycle. Cargar reads one EstadoSyncDTO and fills the summary labels and a per-table grid
''' from it. Cargar runs when the form is built, on every 30-second timer tick, on the Actualizar
''' button, and again after a manual sync. SincronizarAhora disables its own button during the call
''' and lets the following Cargar decide whether the button ends up enabled. The timer is stopped
''' when the form closes.
''' </summary>
Public Class EstadoSincronizacionForm
    Inherits Form

    ''' <summary>
    ''' Threshold for the connection label: a last connection 8.0 or more hours ago turns it red,
    ''' while 7.9 hours stays green.
    ''' </summary>
    Private Const HorasParaAlarma As Integer = 8

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblSitio As New Label() With {.AutoSize = False, .Font = New Font("Segoe UI", 11, FontStyle.Bold)}
    Private ReadOnly lblConexion As New Label() With {.AutoSize = False}
    Private ReadOnly lblPendientes As New Label() With {.AutoSize = False}
    Private ReadOnly lblError As New Label() With {.AutoSize = False, .ForeColor = Color.Firebrick}
    Private ReadOnly btnRefrescar As New Button() With {.Text = "Actualizar"}
    Private ReadOnly btnAhora As New Button() With {.Text = "Sincronizar ahora"}
    ''' <summary>
    ''' 30000 ms means Cargar re-reads the status every 30 seconds while the form is open.
    ''' </summary>
    Private ReadOnly temporizador As New Timer() With {.Interval = 30000}

    Public Sub New()
        Text = "Estado de la sincronizacion"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1100, 640)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        ' The first read happens in the constructor, so the form opens already filled; a failed
        ' read shows its message in the labels instead of throwing.
        Cargar()

        AddHandler temporizador.Tick, Sub() Cargar()
        temporizador.Start()
        ' Stopping on close keeps further ticks from calling Cargar after the form is gone.
        AddHandler FormClosed, Sub() temporizador.Stop()

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim grupo As New GroupBox() With {.Text = "Resumen", .Left = 16, .Top = 12, .Width = 1450, .Height = 150,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupo)

        lblSitio.SetBounds(16, 28, 1400, 26)
        lblConexion.SetBounds(16, 60, 1400, 22)
        lblPendientes.SetBounds(16, 86, 1400, 22)
        lblError.SetBounds(16, 112, 1400, 30)
        For Each etiqueta As Label In {lblSitio, lblConexion, lblPendientes, lblError}
            etiqueta.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            grupo.Controls.Add(etiqueta)
        Next

        ' The grid starts at 174, just below the group box (12 + 150 = 162), and ends at 754, just
        ' above the buttons at 770.
        grid.SetBounds(16, 174, 1450, 580)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)

        btnRefrescar.SetBounds(16, 770, 140, 34)
        btnAhora.SetBounds(166, 770, 180, 34)
        For Each boton In {btnRefrescar, btnAhora}
            boton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
            Controls.Add(boton)
        Next
        AddHandler btnRefrescar.Click, Sub() Cargar()
        AddHandler btnAhora.Click, Sub() SincronizarAhora()
    End Sub

    Private Sub Cargar()
        Dim estado As EstadoSyncDTO
        Try
            estado = ClienteApi.ObtenerEstadoSincronizacion()
        Catch ex As Exception
            lblSitio.Text = "No se pudo leer el estado."
            lblConexion.Text = ex.Message
            Return
        End Try

        ' When sync is off, the form clears the pending and error text, unbinds the grid and
        ' disables the manual sync button, then stops.
        If Not estado.Activa Then
            lblSitio.Text = "La sincronizacion esta APAGADA en esta instalacion."
            lblSitio.ForeColor = Color.DimGray
            lblConexion.Text = estado.Motivo
            lblPendientes.Text = ""
            lblError.Text = ""
            btnAhora.Enabled = False
            grid.DataSource = Nothing
            Return
        End If

        lblSitio.Text = "Sitio " & estado.SitioCodigo & " - " & estado.SitioNombre &
            If(estado.EsCentral, "   (CENTRAL: recibe, no marca)", "   ->   " & estado.UrlCentral)
        lblSitio.ForeColor = Color.DarkSlateGray
        ' A central site only receives, so manual sync is offered only on non-central sites.
        btnAhora.Enabled = Not estado.EsCentral

        If estado.UltimaConexion.HasValue Then
            ' Example: a last connection at 06:00 read at 15:30 gives 9.5 hours, which is at least
            ' 8, so the line turns Firebrick.
            Dim horas = (DateTime.Now - estado.UltimaConexion.Value).TotalHours
            lblConexion.Text = "Ultima conexion: " & estado.UltimaConexion.Value.ToString("dd/MM/yyyy HH:mm") &
                "   (hace " & Descripcion(DateTime.Now - estado.UltimaConexion.Value) & ")" &
                If(estado.UltimaSubida Is Nothing, "", "   |   Ultima subida: " & estado.UltimaSubida.Value.ToString("dd/MM/yyyy HH:mm")) &
                If(estado.UltimaBajada Is Nothing, "", "   |   Ultima bajada: " & estado.UltimaBajada.Value.ToString("dd/MM/yyyy HH:mm"))
            lblConexion.ForeColor = If(horas >= HorasParaAlarma, Color.Firebrick, Color.DarkGreen)
        Else
            lblConexion.Text = "Todavia no ha conectado nunca con el central."
            lblConexion.ForeColor = Color.Firebrick
        End If

        ' The table count is Detalle.Count, so it includes every entry in Detalle, including any
        ' with zero pending.
        lblPendientes.Text = If(estado.EsCentral, "",
            If(estado.PendientesDeSubir = 0, "No hay nada pendiente de subir.",
                "Pendientes de subir: " & estado.PendientesDeSubir & " registros en " & estado.Detalle.Count & " tablas."))
        ' In VB, comparing Nothing to "" is True, so a missing error also leaves the label blank.
        lblError.Text = If(estado.UltimoError = "", "", "Ultimo error: " & estado.UltimoError)

        ' A fresh table is bound on each load, which regenerates the columns, so the header texts
        ' below must be set again every time.
        Dim detalle As New DataTable()
        detalle.Columns.Add("tabla", GetType(String))
        detalle.Columns.Add("pendientes", GetType(Integer))
        detalle.Columns.Add("enviado", GetType(Long))
        detalle.Columns.Add("local", GetType(Long))
        For Each item In estado.Detalle
            detalle.Rows.Add(item.Tabla, item.Pendientes, item.UltimoIdEnviado, item.UltimoIdLocal)
        Next
        grid.DataSource = detalle
        grid.Columns("tabla").HeaderText = "Tabla"
        grid.Columns("pendientes").HeaderText = "Registros por subir"
        grid.Columns("enviado").HeaderText = "Ultimo confirmado por el central"
        grid.Columns("local").HeaderText = "Ultimo que hay aqui"
        For Each columna In {"pendientes", "enviado", "local"}
            ' An empty format shows counts and ids as plain numbers.
            grid.Columns(columna).DefaultCellStyle.Format = ""
        Next

        ConteoGrid.FijarSustantivo(grid, "tablas con pendientes")
        ConteoGrid.Mostrar(grid)
    End Sub

    ''' <summary>
    ''' Example: 2 h 35 min 40 s gives "2 h 35 min", and 3.7 days gives "3 dias". A negative span,
    ''' such as one caused by clock skew, falls into "menos de un minuto".
    ''' </summary>
    Private Shared Function Descripcion(t As TimeSpan) As String
        If t.TotalMinutes < 1 Then Return "menos de un minuto"
        If t.TotalHours < 1 Then Return CInt(Math.Floor(t.TotalMinutes)) & " min"
        If t.TotalDays < 1 Then Return CInt(Math.Floor(t.TotalHours)) & " h " & t.Minutes & " min"
        Return CInt(Math.Floor(t.TotalDays)) & " dias"
    End Function

    Private Sub SincronizarAhora()
        Cursor = Cursors.WaitCursor
        btnAhora.Enabled = False
        Try
            Dim resultado = ClienteApi.SincronizarAhora()
            ' Re-enabled before the refresh so Cargar decides the final state of the button.
            btnAhora.Enabled = True
            Cargar()
            MessageBox.Show(If(resultado.Ok, "Ciclo terminado. ", "No se pudo: ") & resultado.Mensaje, Text,
                MessageBoxButtons.OK, If(resultado.Ok, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            ' Cargar is not called here, so the labels keep the values from before the failed
            ' attempt.
            btnAhora.Enabled = True
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs on both success and failure, so the wait cursor never stays on.
            Cursor = Cursors.Default
        End Try
    End Sub
End Class
