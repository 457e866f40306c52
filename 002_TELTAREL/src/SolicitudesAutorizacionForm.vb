''' <summary>
''' Lo que las cajas le piden al supervisor (cancelar, descuento, devolucion...): cada solicitud
''' pendiente con quien la pidio, la sucursal, la operacion y su motivo, refrescada cada pocos
''' segundos (/api/solicitudes-autorizacion/pendientes). Aprobar da la clave con que la caja sigue;
''' Rechazar pide el motivo, que la cajera ve.
''' </summary>
Public Class SolicitudesAutorizacionForm
    Inherits Form

    ''' <summary>
    ''' Columns are defined by hand and filled row by row, so a row's index matches its position in
    ''' solicitudes.
    ''' </summary>
    Private ReadOnly grid As New DataGridView With {.ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .AutoGenerateColumns = False}
    Private ReadOnly txtMotivo As New TextBox
    Private ReadOnly lblEstado As New Label With {.AutoSize = False, .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)}
    ''' <summary>
    ''' Polls the pending list through Cargar every 5 seconds.
    ''' </summary>
    Private ReadOnly reloj As New Timer With {.Interval = 5000}

    ''' <summary>
    ''' Replaced on each load. Elegida maps the selected grid row to it by index.
    ''' </summary>
    Private solicitudes As New List(Of SolicitudPendienteDTO)

    Public Sub New()
        Text = "Autorizaciones pendientes"
        Width = 1100
        Height = 640
        StartPosition = FormStartPosition.CenterParent

        ' Each tuple holds a column name, its header text and its width.
        For Each c In {("Fecha", "Hora", 110), ("Solicito", "Quien pide", 180), ("Sucursal", "Sucursal", 150), ("Operacion", "Operacion", 240), ("Motivo", "Motivo", 370)}
            grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = c.Item1, .HeaderText = c.Item2, .Width = c.Item3})
        Next
        grid.RowTemplate.Height = 36
        grid.SetBounds(20, 20, 1050, 400)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        UiHelpers.AgregarCampo(Me, "Motivo del rechazo", 20, 440, txtMotivo, 500, 28)
        Dim btnAprobar As New Button With {.Text = "Aprobar", .Left = 20, .Top = 480, .Width = 180, .Height = 56, .BackColor = Color.SeaGreen, .ForeColor = Color.White}
        Dim btnRechazar As New Button With {.Text = "Rechazar", .Left = 210, .Top = 480, .Width = 180, .Height = 56, .BackColor = Color.Firebrick, .ForeColor = Color.White}
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Left = 890, .Top = 480, .Width = 180, .Height = 56, .DialogResult = DialogResult.Cancel}
        lblEstado.SetBounds(400, 480, 480, 100)
        For Each c As Control In {txtMotivo, btnAprobar, btnRechazar, btnCerrar, lblEstado}
            c.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
        Controls.AddRange({grid, btnAprobar, btnRechazar, btnCerrar, lblEstado})
        CancelButton = btnCerrar
        AddHandler btnAprobar.Click, AddressOf Aprobar
        AddHandler btnRechazar.Click, AddressOf Rechazar
        AddHandler reloj.Tick, Sub() Cargar()
        ' Disposes the timer when the window closes, so it stops firing Cargar.
        AddHandler FormClosed, Sub() reloj.Dispose()

        Cargar()
        TemaVisual.AplicarTema(Me)
        ' The timer starts after the first load, so the first tick comes 5 seconds after the list
        ' is already shown.
        reloj.Start()
    End Sub

    Private Sub Cargar()
        Try
            ' Remembers the selected request's Id, so the same request is selected again after the
            ' rows are rebuilt, even if its position changed.
            Dim idElegido = Elegida()?.Id
            solicitudes = ClienteApi.ObtenerSolicitudesPendientes()
            grid.Rows.Clear()
            For Each s In solicitudes
                Dim n = grid.Rows.Add(s.FechaSolicitud.ToString("HH:mm:ss"), s.UsuarioSolicitoNombre, s.SucursalNombre,
                                      If(String.IsNullOrEmpty(s.TipoOperacionDescripcion), s.TipoOperacionCodigo, s.TipoOperacionDescripcion), s.Motivo)
                If idElegido.HasValue AndAlso s.Id = idElegido.Value Then grid.Rows(n).Selected = True
            Next
            ' Shows "none pending" only when the label is not already green. A success message,
            ' such as the approval key, is therefore not replaced by a later tick.
            If solicitudes.Count = 0 AndAlso lblEstado.ForeColor <> Color.SeaGreen Then Avisar("No hay solicitudes pendientes.", True)
        Catch ex As Exception
            ' On a load error, polling stops and the message stays on the label instead of being
            ' retried every 5 seconds.
            reloj.Stop()
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Function Elegida() As SolicitudPendienteDTO
        ' Returns Nothing when no row is selected or when the selected row has no matching entry
        ' in the list.
        If grid.SelectedRows.Count = 0 OrElse grid.SelectedRows(0).Index >= solicitudes.Count Then Return Nothing
        Return solicitudes(grid.SelectedRows(0).Index)
    End Function

    Private Sub Aprobar(sender As Object, e As EventArgs)
        Dim s = Elegida()
        If s Is Nothing Then
            Avisar("Elige la solicitud que vas a aprobar.", False)
            Return
        End If
        Try
            ' The server returns the key the cashier continues with. The list is reloaded first
            ' and the message set after, so Cargar's own message cannot overwrite it.
            Dim clave = ClienteApi.AprobarSolicitud(s.Id)
            Cargar()
            Avisar($"Aprobada. La caja de {s.UsuarioSolicitoNombre} sigue sola; clave: {clave}", True)
        Catch ex As Exception
            ' Reloads even after a failure, so the grid reflects the server's current list.
            Cargar()
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Rechazar(sender As Object, e As EventArgs)
        Dim s = Elegida()
        If s Is Nothing Then
            Avisar("Elige la solicitud que vas a rechazar.", False)
            Return
        End If
        ' A rejection needs a reason because the cashier sees it. Blank or spaces-only text stops
        ' here.
        If txtMotivo.Text.Trim() = "" Then
            Avisar("Escribe el motivo del rechazo: la cajera lo vera.", False)
            txtMotivo.Focus()
            Return
        End If
        Try
            ClienteApi.RechazarSolicitud(s.Id, txtMotivo.Text.Trim())
            ' The reason is cleared only after a successful rejection, so a failed attempt keeps
            ' the typed text.
            txtMotivo.Clear()
            Cargar()
            Avisar("Rechazada.", True)
        Catch ex As Exception
            Cargar()
            Avisar(ex.Message, False)
        End Try
    End Sub

    Private Sub Avisar(texto As String, bien As Boolean)
        lblEstado.ForeColor = If(bien, Color.SeaGreen, Color.Firebrick)
        lblEstado.Text = texto
    End Sub
End Class
