''' <summary>
''' Lets a user browse transfer requests filtered by status and date range, then act on the selected
''' request or on the documents of its chain. Buscar queries the API with the scope code (MS or EA)
''' fixed at construction and binds the upper grid. It then calls CargarCadena, which is also the
''' upper grid's SelectionChanged handler, so the lower grid always follows the current request. The
''' close and cancel actions share the reason text box, clear it on success, and refresh through
''' Buscar or CargarCadena respectively. Errors raised by the close, cancel and reprint actions are
''' caught and shown in message boxes.
''' </summary>
Public Class ConsultaTraspasosForm

    ' Consulta de traspasos. multisucursal=True para traspasos multisucursal (MS),
    ' False para traspasos entre almacenes (EA).
    '
    ' Arriba se listan las solicitudes; el grid de abajo muestra la cadena
    ' completa (surtidos / recepciones / devoluciones). Capacidades:
    '   - Cerrar la solicitud
    '   - Reimprimir el ticket de cualquier documento
    '   - Cancelar documentos de la cadena. Las solicitudes (RN0101) no se
    '     cancelan (solo cerrar).

    Private ReadOnly multisucursal As Boolean

    ''' <summary>
    ''' Order matters here: Buscar reads the status combo and date pickers, so Construir must
    ''' populate them first, and the theme is applied only after every control has been added.
    ''' </summary>
    Public Sub New(multisucursal As Boolean)
        Me.multisucursal = multisucursal
        Me.Text = If(multisucursal, "Consulta de traspasos (multisucursal)", "Consulta de traspasos (entre almacenes)")
        Me.Width = 1020
        Me.Height = 700
        ' The names and widths listed here match those Buscar later applies through
        ' ConfigurarColumna, but usuario and observaciones are configured there and not declared
        ' here.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 70),
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("almacen", "Almacen solicitante", 180),
            SelectorColumnasGrid.ColumnaVisible("estatus", "Estatus", 90),
            SelectorColumnasGrid.ColumnaVisible("pedido", "Pedido", 80),
            SelectorColumnasGrid.ColumnaVisible("surtido", "Surtido", 80))
        Construir()
        PanelModulo.MostrarResumen(grid, "estatus", "")
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Estatus", .Left = 20, .Top = 20, .Width = 55})
        cboEstatus.SetBounds(80, 17, 150, 24)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange({"(todos)", "ABIERTO", "LIQUIDADO", "CERRADO", "CANCELADO"})
        cboEstatus.SelectedIndex = 0
        Me.Controls.Add(cboEstatus)

        Me.Controls.Add(New Label With {.Text = "Desde", .Left = 250, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(300, 17, 120, 24)
        ' The default range runs from one month before today through today; Buscar sends only the
        ' date part of each picker.
        dtpDesde.Value = Date.Today.AddMonths(-1)
        Me.Controls.Add(dtpDesde)

        Me.Controls.Add(New Label With {.Text = "Hasta", .Left = 430, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(480, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Me.Controls.Add(dtpHasta)

        Dim btn As New Button With {.Text = "Buscar", .Left = 620, .Top = 17, .Width = 100}
        AddHandler btn.Click, Sub() Buscar()
        Me.Controls.Add(btn)

        ' ---------- Arriba: solicitudes ----------
        Me.Controls.Add(New Label With {.Text = "Solicitudes", .Left = 20, .Top = 52, .Font = New Font(Me.Font.FontFamily, 9, FontStyle.Bold)})
        grid.SetBounds(20, 72, 960, 190)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' SelectionChanged fires when the user moves between rows and also when Buscar rebinds the
        ' grid, and each time the chain is fetched again from the API.
        AddHandler grid.SelectionChanged, AddressOf CargarCadena
        Me.Controls.Add(grid)

        Dim btnCerrar As New Button With {.Text = "Cerrar solicitud seleccionada", .Left = 20, .Top = 268, .Width = 220}
        AddHandler btnCerrar.Click, AddressOf CerrarSolicitudClick
        Me.Controls.Add(btnCerrar)

        Dim btnReimprimirSol As New Button With {.Text = "Reimprimir ticket (Pedido)", .Left = 250, .Top = 268, .Width = 200}
        AddHandler btnReimprimirSol.Click, AddressOf ReimprimirSolicitudClick
        Me.Controls.Add(btnReimprimirSol)

        ' ---------- Abajo: cadena ----------
        Me.Controls.Add(New Label With {.Text = "Cadena completa (surtidos / recepciones / devoluciones)", .Left = 20, .Top = 302, .Width = 340, .Height = 18, .Font = New Font(Me.Font.FontFamily, 9, FontStyle.Bold)})
        gridCadena.SetBounds(20, 325, 960, 240)
        gridCadena.ReadOnly = True
        gridCadena.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridCadena.AllowUserToAddRows = False
        gridCadena.RowHeadersVisible = False
        gridCadena.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(gridCadena)

        Me.Controls.Add(New Label With {.Text = "Motivo de cancelacion", .Left = 20, .Top = 575, .Width = 140})
        txtMotivo.SetBounds(20, 597, 400, 24)
        Me.Controls.Add(txtMotivo)

        Dim btnCancelar As New Button With {.Text = "Cancelar documento seleccionado en la cadena", .Left = 440, .Top = 594, .Width = 300, .Height = 30}
        AddHandler btnCancelar.Click, AddressOf CancelarClick
        Me.Controls.Add(btnCancelar)

        Dim btnReimprimirCad As New Button With {.Text = "Reimprimir ticket seleccionado", .Left = 750, .Top = 594, .Width = 220, .Height = 30}
        AddHandler btnReimprimirCad.Click, AddressOf ReimprimirCadenaClick
        Me.Controls.Add(btnReimprimirCad)
    End Sub

    Private Sub Buscar()
        Dim estatus As String = If(cboEstatus.Text = "(todos)", Nothing, cboEstatus.Text)
        ' The scope code is "MS" when multisucursal is True and "EA" otherwise, and .Date strips
        ' the time of day from both limits.
        Dim dt = ClienteApi.ObtenerSolicitudesTraspaso(If(multisucursal, "MS", "EA"), estatus,
                                                       dtpDesde.Value.Date, dtpHasta.Value.Date)
        grid.DataSource = dt
        ' The id column is hidden but kept, because CargarCadena and the close and reprint
        ' handlers read the request id from Cells("id").
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ' ConfigurarColumna skips any column the result lacks, so a query that omits one of these
        ' fields does not throw.
        ConfigurarColumna(grid, "folio", "Folio", 70)
        ConfigurarColumna(grid, "fecha", "Fecha", 130)
        ConfigurarColumna(grid, "almacen", "Almacen solicitante", 180)
        ConfigurarColumna(grid, "estatus", "Estatus", 90)
        ConfigurarColumna(grid, "pedido", "Pedido", 80)
        ConfigurarColumna(grid, "surtido", "Surtido", 80)
        ConfigurarColumna(grid, "usuario", "Usuario", 130)
        ConfigurarColumna(grid, "observaciones", "Observaciones", 260)
        ' Clears the chain grid after every search, because the chain shown may belong to a
        ' request that is no longer in the result, then reloads it for the current request, if any.
        gridCadena.DataSource = Nothing
        CargarCadena(Nothing, EventArgs.Empty)
    End Sub

    ' Al cambiar de solicitud llenamos la cadena completa.
    Private Sub CargarCadena(sender As Object, e As EventArgs)
        ' When the search returns no rows there is no current row, so the method returns and the
        ' chain grid stays empty as Buscar left it.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' The chain is always fetched for the request in the upper grid's current row, using its
        ' hidden id.
        Dim dt = ClienteApi.ObtenerCadenaSolicitud(Convert.ToInt64(grid.CurrentRow.Cells("id").Value))
        gridCadena.DataSource = dt
        ' These columns stay in the bound table but are hidden from the user.
        For Each colInterna In {"orden_proceso", "documento_referencia_id", "sucursal_solicitud"}
            If gridCadena.Columns.Contains(colInterna) Then gridCadena.Columns(colInterna).Visible = False
        Next
        ' Hidden but still needed: the cancel and reprint handlers read the document id from this
        ' column.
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

    ' Encabezados legibles + anchos fijos.
    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        ' Columns absent from the bound table are skipped silently rather than raising an error.
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Closing requires a selected request and a non-blank reason, which is trimmed before it is
    ''' sent.
    ''' </summary>
    Private Sub CerrarSolicitudClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona una solicitud.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo en el campo de abajo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If
        Try
            Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
            ' The logged-in user's id is sent as the user performing the close.
            ClienteApi.CerrarSolicitudTraspaso(id, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            MessageBox.Show("Solicitud cerrada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtMotivo.Clear()
            ' A full Buscar reloads the request list with its new status under the current
            ' filters, and then reloads the chain.
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CancelarClick(sender As Object, e As EventArgs)
        If gridCadena.CurrentRow Is Nothing OrElse gridCadena.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento de la cadena (surtido, recepcion o devolucion).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' A null or empty type matches neither guard below, so such a row reaches the status and
        ' reason checks.
        Dim tipo = gridCadena.CurrentRow.Cells("tipo").Value?.ToString()
        ' This check runs on the client only; requests can be ended only through the close button
        ' on the upper grid.
        If tipo = "RN0101" Then
            MessageBox.Show("Una solicitud no se cancela aqui -- usa 'Cerrar solicitud seleccionada' arriba.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim estatus = gridCadena.CurrentRow.Cells("estatus").Value?.ToString()
        ' Blocks a second cancellation of a row already marked CANCELADO; the comparison is exact,
        ' so the status text must match in case.
        If estatus = "CANCELADO" Then
            MessageBox.Show("Ese documento ya esta cancelado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la cancelacion.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If

        Try
            ' The chain row's id identifies the movement to cancel, not the request it belongs to.
            Dim movId = Convert.ToInt64(gridCadena.CurrentRow.Cells("id").Value)
            ClienteApi.CancelarMovimiento(movId, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
            MessageBox.Show("Documento cancelado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtMotivo.Clear()
            ' Only the chain is reloaded after a cancellation, so the request row above keeps its
            ' displayed status until the next search.
            CargarCadena(Nothing, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ReimprimirSolicitudClick(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona una solicitud.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The request id goes to the same print routine used for chain documents, so one
            ' routine handles both kinds of id.
            TicketTraspasosPos.ImprimirDocumentoTraspaso(Convert.ToInt64(grid.CurrentRow.Cells("id").Value))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub ReimprimirCadenaClick(sender As Object, e As EventArgs)
        If gridCadena.CurrentRow Is Nothing OrElse gridCadena.CurrentRow.IsNewRow Then
            MessageBox.Show("Selecciona un documento de la cadena.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' No status check is made here, so cancelled documents in the chain can still be
            ' reprinted.
            TicketTraspasosPos.ImprimirDocumentoTraspaso(Convert.ToInt64(gridCadena.CurrentRow.Cells("id").Value))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
