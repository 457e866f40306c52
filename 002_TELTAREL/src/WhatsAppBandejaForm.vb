' Inbox for queued WhatsApp messages. It fetches messages for a date range and state, plus
' per-event cost statistics, through ClienteApi, and fills the two grids and a totals label. Each
' grid row carries its DTO in Tag, which Seleccionados reads to collect ids for the retry and
' cancel calls. Retry, cancel and "send now" each call the API and then run Cargar again, so the
' view always shows the server's result. Cargar also runs at construction and is handed to
' CambiosEnVivo.Vincular.
Imports TELTAREL.ClienteApi
Imports TELTAREL.FormatoPos

Partial Public Class WhatsAppBandejaForm

    Public Sub New()
        Text = "TELTAREL - Bandeja de WhatsApp"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1500, 880)
        MinimumSize = New Size(1100, 620)

        Dim filtro As New GroupBox With {.Text = "Filtro", .Left = 12, .Top = 10, .Width = 1460, .Height = 74, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        ' Defaults to the last seven days, today included.
        dtpDesde.Value = Date.Today.AddDays(-7)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(filtro, "Desde", 16, 30, dtpDesde, 110, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(filtro, "Hasta", 240, 30, dtpHasta, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboEstado.Items.AddRange(New Object() {"TODOS", "PENDIENTE", "BLOQUEADO", "ENVIADO", "ENTREGADO", "LEIDO", "FALLIDO", "CANCELADO"})
        cboEstado.SelectedIndex = 0
        UiHelpers.AgregarCampo(filtro, "Estado", 430, 30, cboEstado, 130, 24, UiHelpers.AnchoLabelCompacto, Nothing)

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 660, .Top = 26, .Width = 90, .Height = 28}
        AddHandler btnBuscar.Click, Sub() Cargar()
        filtro.Controls.Add(btnBuscar)
        Dim btnReintentar As New Button With {.Text = "Reintentar", .Left = 760, .Top = 26, .Width = 100, .Height = 28}
        AddHandler btnReintentar.Click, Sub() Operar(True)
        filtro.Controls.Add(btnReintentar)
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 868, .Top = 26, .Width = 100, .Height = 28}
        AddHandler btnCancelar.Click, Sub() Operar(False)
        filtro.Controls.Add(btnCancelar)
        Dim btnEnviarAhora As New Button With {.Text = "Enviar ahora lo pendiente", .Left = 976, .Top = 26, .Width = 190, .Height = 28}
        AddHandler btnEnviarAhora.Click, AddressOf EnviarAhora
        filtro.Controls.Add(btnEnviarAhora)
        Controls.Add(filtro)

        ConstruirGrid()
        grid.SetBounds(12, 96, 1050, 656)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.Add(grid)

        Dim boxCosto As New GroupBox With {.Text = "Costo del periodo, por evento", .Left = 1074, .Top = 96, .Width = 398, .Height = 656, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right}
        gridCosto.AllowUserToAddRows = False
        gridCosto.RowHeadersVisible = False
        gridCosto.ReadOnly = True
        gridCosto.AutoGenerateColumns = False
        gridCosto.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridCosto.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Concepto", .HeaderText = "Evento", .Width = 200})
        gridCosto.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Cantidad", .HeaderText = "Mensajes", .Width = 75})
        Dim colCosto As New DataGridViewTextBoxColumn With {.Name = "Costo", .HeaderText = "USD", .Width = 90}
        colCosto.DefaultCellStyle.Format = "N4"
        colCosto.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        gridCosto.Columns.Add(colCosto)
        gridCosto.SetBounds(10, 22, 378, 624)
        gridCosto.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        boxCosto.Controls.Add(gridCosto)
        Controls.Add(boxCosto)

        lblTotales.SetBounds(12, 762, 1050, 38)
        lblTotales.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.Add(lblTotales)
        TemaVisual.AplicarTema(Me)
        ConteoGrid.FijarTope(grid, 500)
        ConteoGrid.FijarSustantivo(grid, "mensajes")
        ' Loads once before Cargar is handed to CambiosEnVivo.Vincular.
        Cargar()
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
    End Sub

    Private Sub ConstruirGrid()
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.ReadOnly = True
        grid.AutoGenerateColumns = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Multiple selection lets retry and cancel act on several messages in one API call.
        grid.MultiSelect = True
        ' Column order here must match the order of the values array built in Cargar.
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Fecha", .HeaderText = "Fecha", .Width = 120})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "EventoNombre", .HeaderText = "Aviso", .Width = 190})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "DestinatarioNombre", .HeaderText = "Para", .Width = 170})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Telefono", .HeaderText = "Telefono", .Width = 130})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Estado", .HeaderText = "Estado", .Width = 90})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Categoria", .HeaderText = "Categoria", .Width = 100})
        Dim colCosto As New DataGridViewTextBoxColumn With {.Name = "Costo", .HeaderText = "USD", .Width = 70}
        colCosto.DefaultCellStyle.Format = "N4"
        colCosto.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        grid.Columns.Add(colCosto)
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Detalle", .HeaderText = "Detalle / motivo", .Width = 300})
    End Sub

    Public Sub Cargar()
        Try
            ' Dates are passed with the time stripped. The state filter applies only to this list,
            ' not to the statistics below.
            Dim datos = ObtenerColaWhatsApp(dtpDesde.Value.Date, dtpHasta.Value.Date, cboEstado.SelectedItem.ToString())
            ' Cleared only after the fetch returns, so a failed fetch leaves the previous rows
            ' visible.
            grid.Rows.Clear()
            For Each renglon In datos
                ' In VB, comparing Nothing to "" with = is True, so a missing name also falls back
                ' to the event code or to "type id".
                Dim i = grid.Rows.Add({renglon.Fecha.ToString(FormatoFechaHora),
                    If(renglon.EventoNombre = "", renglon.EventoCodigo, renglon.EventoNombre),
                    If(renglon.DestinatarioNombre = "", renglon.DestinatarioTipo & " " & renglon.DestinatarioId, renglon.DestinatarioNombre),
                    renglon.Telefono, renglon.Estado, renglon.Categoria, renglon.Costo, renglon.Detalle})
                ' The DTO kept in Tag is what Seleccionados later reads the id from.
                grid.Rows(i).Tag = renglon
                Select Case renglon.Estado
                    Case "FALLIDO" : grid.Rows(i).DefaultCellStyle.ForeColor = Color.Firebrick
                    Case "BLOQUEADO" : grid.Rows(i).DefaultCellStyle.ForeColor = Color.DarkOrange
                    Case "LEIDO" : grid.Rows(i).DefaultCellStyle.ForeColor = Color.DarkGreen
                End Select
            Next
            ' Statistics use only the date range, so the cost panel and totals cover every state
            ' even when the list is filtered. If this call fails, the message list is already
            ' refreshed while the cost grid and totals keep their old values.
            Dim estadisticas = ObtenerEstadisticasWhatsApp(dtpDesde.Value.Date, dtpHasta.Value.Date)
            gridCosto.Rows.Clear()
            For Each concepto In estadisticas.PorEvento
                gridCosto.Rows.Add(concepto.Concepto, concepto.Cantidad, concepto.Costo)
            Next
            ' The second line, and the orange colour set below, appear only when blocked messages
            ' exist, explaining that they need data fixes, not a retry.
            lblTotales.Text = $"Enviados: {estadisticas.Enviados:N0}   ·   Entregados: {estadisticas.Entregados:N0}   ·   Leidos: {estadisticas.Leidos:N0}   ·   Fallidos: {estadisticas.Fallidos:N0}   ·   Pendientes: {estadisticas.Pendientes:N0}   ·   Bloqueados: {estadisticas.Bloqueados:N0}   ·   Recibidos: {estadisticas.Recibidos:N0}" & vbCrLf & $"Costo del periodo: {estadisticas.CostoTotal:N2} USD" & If(estadisticas.Bloqueados > 0, "      ·      Los BLOQUEADOS no fallaron: les falta telefono u opt-in. Se arreglan en el padron de consentimiento.", "")
            lblTotales.ForeColor = If(estadisticas.Bloqueados > 0, Color.DarkOrange, Color.Black)
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar la bandeja: " & ex.Message, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function Seleccionados() As List(Of Long)
        Dim ids As New List(Of Long)
        ' Rows without a DTO in Tag are skipped, so the result can be empty even with rows
        ' selected.
        For Each row As DataGridViewRow In grid.SelectedRows
            Dim renglon = TryCast(row.Tag, WhatsAppPos.WhatsAppMensajeDTO)
            If renglon IsNot Nothing Then ids.Add(renglon.Id)
        Next
        Return ids
    End Function

    Private Sub Operar(reintentar As Boolean)
        Dim ids = Seleccionados()
        ' Prevents an API call with an empty id list.
        If ids.Count = 0 Then
            MessageBox.Show("Selecciona al menos un renglon.", "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Dim resultado = If(reintentar, ClienteApi.ReintentarWhatsApp(ids), ClienteApi.CancelarWhatsApp(ids))
            ' Reloads before showing the server's message, so the grid already reflects the change
            ' behind the dialog.
            Cargar()
            MessageBox.Show(resultado.Mensaje, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo aplicar: " & ex.Message, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub EnviarAhora(sender As Object, e As EventArgs)
        Try
            Cursor = Cursors.WaitCursor
            Dim resultado = ClienteApi.EnviarAhoraWhatsApp()
            Cargar()
            MessageBox.Show(resultado.Mensaje, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo enviar: " & ex.Message, "WhatsApp", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Restores the cursor whether the call succeeded or failed.
            Cursor = Cursors.Default
        End Try
    End Sub

End Class
