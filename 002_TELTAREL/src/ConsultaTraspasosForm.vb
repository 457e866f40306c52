' A form that lists transfer requests filtered by status and date range, and shows the document
' chain of whichever request is selected in a second grid. The constructor builds the controls and
' then runs Buscar. Buscar binds the request grid and reloads the chain through CargarCadena,
' which also runs on every selection change. Closing, cancelling and reprinting act on the current
' row of one grid or the other. Closing and cancelling share the txtMotivo box for the reason and
' clear it after success. The multisucursal flag is fixed at construction and picks the caption
' and the scope code sent to the API.
Partial Public Class ConsultaTraspasosForm
    Inherits Form

    ''' <summary>
    ''' Set once in the constructor; Buscar sends "MS" to the API when it is True and "EA" when it
    ''' is False.
    ''' </summary>
    Private ReadOnly multisucursal As Boolean

    Public Sub New(multisucursal As Boolean)
        Me.multisucursal = multisucursal
        Text = If(multisucursal, "Consulta de traspasos (multisucursal)", "Consulta de traspasos (entre almacenes)")
        Width = 1020
        Height = 700

        ' Selector de visibilidad de columnas en el grid principal
        SelectorColumnasGrid.Declarar(grid, {
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 70),
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("almacen", "Almacen solicitante", 180),
            SelectorColumnasGrid.ColumnaVisible("estatus", "Estatus", 90),
            SelectorColumnasGrid.ColumnaVisible("pedido", "Pedido", 80),
            SelectorColumnasGrid.ColumnaVisible("surtido", "Surtido", 80)})

        ' Construir must run before Buscar, because Buscar reads the status combo and both date
        ' pickers, which only get their items and default values there. TemaVisual is applied
        ' last, once every control has been added.
        Construir()
        PanelModulo.MostrarResumen(grid, "estatus", "")
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' --- Barra de filtros ---
        Controls.Add(New Label() With {.Text = "Estatus", .Left = 20, .Top = 20, .Width = 55})
        cboEstatus.SetBounds(80, 17, 150, 24)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange({"(todos)", "ABIERTO", "LIQUIDADO", "CERRADO", "CANCELADO"})
        ' This is set before the SelectedIndexChanged handler is attached further down, so the
        ' initial selection does not fire an extra search ahead of the one in the constructor.
        cboEstatus.SelectedIndex = 0
        Controls.Add(cboEstatus)

        Controls.Add(New Label() With {.Text = "Desde", .Left = 250, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(300, 17, 120, 24)
        ' The default range runs from one month back to today. AddMonths clamps to the shorter
        ' month, so on 31 March the start date becomes the last day of February.
        dtpDesde.Value = Date.Today.AddMonths(-1)
        Controls.Add(dtpDesde)
        Controls.Add(New Label() With {.Text = "Hasta", .Left = 430, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(480, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 620, .Top = 17, .Width = 100}
        ' A search reruns from the button, from any status change, and when either date picker's
        ' calendar closes. A date edited by typing, without opening the calendar, waits for the
        ' button.
        AddHandler btnBuscar.Click, Sub() Buscar()
        AddHandler cboEstatus.SelectedIndexChanged, Sub() Buscar()
        AddHandler dtpDesde.CloseUp, Sub() Buscar()
        AddHandler dtpHasta.CloseUp, Sub() Buscar()
        Controls.Add(btnBuscar)

        ' --- Grid de solicitudes ---
        Controls.Add(New Label() With {.Text = "Solicitudes", .Left = 20, .Top = 52, .Font = New Font(Font.FontFamily, 9, FontStyle.Bold)})
        grid.SetBounds(20, 72, 960, 190)
        grid.ReadOnly = True : grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' CargarCadena matches the EventHandler signature, so it serves directly as the selection
        ' handler. It is also called by hand with Nothing as sender.
        AddHandler grid.SelectionChanged, AddressOf CargarCadena
        Controls.Add(grid)

        ' --- Acciones de la solicitud ---
        Dim btnCerrarSol As New Button() With {.Text = "Cerrar solicitud seleccionada", .Left = 20, .Top = 268, .Width = 220}
        AddHandler btnCerrarSol.Click, AddressOf CerrarSolicitudClick
        Controls.Add(btnCerrarSol)
        Dim btnReimprSol As New Button() With {.Text = "Reimprimir ticket (Pedido)", .Left = 250, .Top = 268, .Width = 200}
        AddHandler btnReimprSol.Click, AddressOf ReimprimirSolicitudClick
        Controls.Add(btnReimprSol)

        ' --- Grid de la cadena ---
        Controls.Add(New Label() With {.Text = "Cadena completa (surtidos / recepciones / devoluciones)", .Left = 20, .Top = 302, .Width = 340, .Height = 18, .Font = New Font(Font.FontFamily, 9, FontStyle.Bold)})
        gridCadena.SetBounds(20, 325, 960, 240)
        gridCadena.ReadOnly = True : gridCadena.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridCadena.AllowUserToAddRows = False : gridCadena.RowHeadersVisible = False
        gridCadena.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(gridCadena)

        ' --- Cancelación de un documento de la cadena ---
        Controls.Add(New Label() With {.Text = "Motivo de cancelacion", .Left = 20, .Top = 575, .Width = 140})
        txtMotivo.SetBounds(20, 597, 400, 24)
        Controls.Add(txtMotivo)
        Dim btnCancelar As New Button() With {.Text = "Cancelar documento seleccionado en la cadena", .Left = 440, .Top = 594, .Width = 300, .Height = 30}
        AddHandler btnCancelar.Click, AddressOf CancelarClick
        Controls.Add(btnCancelar)
        Dim btnReimprCad As New Button() With {.Text = "Reimprimir ticket seleccionado", .Left = 750, .Top = 594, .Width = 220, .Height = 30}
        AddHandler btnReimprCad.Click, AddressOf ReimprimirCadenaClick
        Controls.Add(btnReimprCad)
    End Sub

    Private Sub Buscar()
        Dim estatus As String = If(cboEstatus.Text = "(todos)", Nothing, cboEstatus.Text)
        Dim tabla As DataTable = ClienteApi.ObtenerSolicitudesTraspaso(If(multisucursal, "MS", "EA"),
            estatus, dtpDesde.Value.Date, dtpHasta.Value.Date)
        ' Rebinding regenerates the columns, so headers and widths are reapplied after every
        ' search. The id column is hidden but kept, because CargarCadena and the action handlers
        ' read Cells("id") from the current row.
        grid.DataSource = tabla
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna(grid, "folio", "Folio", 70)
        ConfigurarColumna(grid, "fecha", "Fecha", 130)
        ConfigurarColumna(grid, "almacen", "Almacen solicitante", 180)
        ConfigurarColumna(grid, "estatus", "Estatus", 90)
        ConfigurarColumna(grid, "pedido", "Pedido", 80)
        ConfigurarColumna(grid, "surtido", "Surtido", 80)
        ConfigurarColumna(grid, "usuario", "Usuario", 130)
        ConfigurarColumna(grid, "observaciones", "Observaciones", 260)
        ' After every search the chain grid is cleared and then reloaded for the current row, if
        ' any.
        gridCadena.DataSource = Nothing
        CargarCadena(Nothing, EventArgs.Empty)
    End Sub

    Private Sub CargarCadena(sender As Object, e As EventArgs)
        ' No current row happens when the request grid is empty. In that case the chain grid keeps
        ' whatever it holds, which after Buscar is nothing.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Exit Sub
        Dim tabla As DataTable = ClienteApi.ObtenerCadenaSolicitud(
            Convert.ToInt64(grid.CurrentRow.Cells("id").Value))
        gridCadena.DataSource = tabla
        ' These columns are hidden only when the returned table contains them; a table without
        ' them is left as is.
        For Each col In {"orden_proceso", "documento_referencia_id", "sucursal_solicitud"}
            If gridCadena.Columns.Contains(col) Then gridCadena.Columns(col).Visible = False
        Next
        If gridCadena.Columns.Contains("id") Then gridCadena.Columns("id").Visible = False
        ConfigurarColumna(gridCadena, "tipo", "Tipo", 130)
        ConfigurarColumna(gridCadena, "folio", "Folio", 70)
        ConfigurarColumna(gridCadena, "fecha", "Fecha", 130)
        ConfigurarColumna(gridCadena, "estatus", "Estatus", 90)
        ConfigurarColumna(gridCadena, "almacen", "Almacen", 160)
        ConfigurarColumna(gridCadena, "sucursal_almacen", "Sucursal", 120)
        ConfigurarColumna(gridCadena, "alcance", "Alcance", 110)
        ConfigurarColumna(gridCadena, "motivo_incidencia", "Incidencia", 100)
        ConfigurarColumna(gridCadena, "usuario", "Usuario", 130)
        ConfigurarColumna(gridCadena, "observaciones", "Observaciones", 220)
    End Sub

    ''' <summary>
    ''' Does nothing for a column the bound table lacks, so tables returned with fewer columns still
    ''' bind without error.
    ''' </summary>
    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' The checks run in this order: a selected request first, then a non-blank reason. The reason
    ''' is trimmed before it is sent with the current user's id.
    ''' </summary>
    Private Sub CerrarSolicitudClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona una solicitud.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo en el campo de abajo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus() : Exit Sub
        End If
        Try
            ClienteApi.CerrarSolicitudTraspaso(Convert.ToInt64(grid.CurrentRow.Cells("id").Value),
                                               Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            MessageBox.Show("Solicitud cerrada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtMotivo.Clear()
            ' Refreshing the list shows the new status of the request and reloads the chain grid.
            Buscar()
        Catch ex As Exception
            ' Any exception from the API call is shown as a message and the form stays as it was,
            ' including the typed reason.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Guards run in order: a selected chain row, a type other than the request itself, a status
    ''' not already CANCELADO, and a non-blank reason. The first guard that fails shows its message
    ''' and stops.
    ''' </summary>
    Private Sub CancelarClick(sender As Object, e As EventArgs)
        If gridCadena.CurrentRow Is Nothing OrElse gridCadena.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento de la cadena (surtido, recepcion o devolucion).", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim tipo As String = gridCadena.CurrentRow.Cells("tipo").Value?.ToString()
        ' Per the message, RN0101 rows are the request itself. Those are closed with the upper
        ' button, not cancelled here.
        If tipo = "RN0101" Then
            MessageBox.Show("Una solicitud no se cancela aqui -- usa 'Cerrar solicitud seleccionada' arriba.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The ?. operator turns an empty cell into Nothing, which fails the comparison, so such a
        ' row proceeds to the reason check.
        If gridCadena.CurrentRow.Cells("estatus").Value?.ToString() = "CANCELADO" Then
            MessageBox.Show("Ese documento ya esta cancelado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus() : Exit Sub
        End If
        Try
            Dim id As Long = Convert.ToInt64(gridCadena.CurrentRow.Cells("id").Value)
            ' RS0102 rows go to CancelarEnvioTraspaso; every other chain type goes to
            ' CancelarMovimiento.
            If tipo = "RS0102" Then
                ClienteApi.CancelarEnvioTraspaso(id, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            Else
                ClienteApi.CancelarMovimiento(id, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            End If
            MessageBox.Show("Documento cancelado.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtMotivo.Clear()
            ' Only the chain is reloaded, for the same request row. The request grid keeps its
            ' earlier status values until the next search.
            CargarCadena(Nothing, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ReimprimirSolicitudClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona una solicitud.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            ' The request's own id goes to the same printing routine that ReimprimirCadenaClick
            ' uses for chain documents.
            TicketTraspasosPos.ImprimirDocumentoTraspaso(Convert.ToInt64(grid.CurrentRow.Cells("id").Value))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ReimprimirCadenaClick(sender As Object, e As EventArgs)
        If gridCadena.CurrentRow Is Nothing OrElse gridCadena.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento de la cadena.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Try
            ' The selected chain row's id is printed, whatever its tipo, including the request row
            ' itself.
            TicketTraspasosPos.ImprimirDocumentoTraspaso(Convert.ToInt64(gridCadena.CurrentRow.Cells("id").Value))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
