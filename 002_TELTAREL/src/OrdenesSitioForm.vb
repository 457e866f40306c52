''' <summary>
''' Modulo central "Ordenes al sitio": ordenes de cancelar o devolver un
''' documento dentro del sitio. Crea la orden y lista el historial del sitio con su
''' estado y el detalle del error para poder reenviar la que fallo.
''' </summary>
Partial Public Class OrdenesSitioForm

    ''' <summary>
    ''' Holds the list returned by the last successful Cargar call. Actual reads it by table-row
    ''' position, so it must always be replaced together with grid.DataSource.
    ''' </summary>
    Private filas As New List(Of OrdenDocumentoFilaDTO)()

    Public Sub New()
        Me.Text = "Ordenes al sitio: cancelar y devolver tickets"
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' The window is capped to the screen's working area. For example, a 1366x728 area gives a
        ' 1346x668 client size instead of 1400x760; the minimum size is capped the same way.
        Me.ClientSize = New Size(Math.Min(1400, area.Width - 20), Math.Min(760, area.Height - 60))
        Me.MinimumSize = New Size(Math.Min(900, area.Width - 20), Math.Min(520, area.Height - 60))
        Me.StartPosition = FormStartPosition.CenterParent

        ' El ticket arriba, con botones grandes; debajo, el filtro del estado.
        Dim panelNueva As New GroupBox() With {
            .Text = "Nueva orden sobre un ticket del sitio",
            .Bounds = New Rectangle(12, 8, Me.ClientSize.Width - 24, 76),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Me.Controls.Add(panelNueva)
        txtDoc.Width = 110
        UiHelpers.AgregarCampo(panelNueva, "Id del ticket", 14, 30, txtDoc, 110, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        btnCancelar.SetBounds(260, 28, 220, 36)
        btnDevolver.SetBounds(490, 28, 220, 36)
        panelNueva.Controls.AddRange(New Control() {btnCancelar, btnDevolver})

        cboEstado.Items.AddRange(New Object() {"Todas", "Enviada", "Aplicada", "Error"})
        cboEstado.SelectedIndex = 0
        UiHelpers.AgregarCampo(Me, "Estado", 12, 100, cboEstado, 140, 24, UiHelpers.AnchoLabelEstandar, Nothing)

        ' The X position of 232 is the button's 220 px width plus a 12 px right margin. The right
        ' anchor keeps the button at that margin when the form is resized.
        btnReenviar.SetBounds(Me.ClientSize.Width - 232, 98, 220, 32)
        btnReenviar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.Controls.Add(btnReenviar)

        ' The grid starts at 140, below the state filter row. A height of ClientSize.Height - 150
        ' leaves a 10 px bottom margin, and the four-way anchor lets the grid grow with the form.
        grid.SetBounds(12, 140, Me.ClientSize.Width - 24, Me.ClientSize.Height - 150)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        Me.Controls.Add(grid)

        AddHandler cboEstado.SelectedIndexChanged, Sub() Cargar()
        AddHandler grid.SelectionChanged, Sub()
                                              ' Resending is only offered for orders whose state
                                              ' is exactly "ERROR", in upper case. This is the
                                              ' same form Cargar sends as the filter.
                                              btnReenviar.Enabled = (Actual() IsNot Nothing AndAlso Actual().Estado = "ERROR")
                                          End Sub
        AddHandler btnCancelar.Click, Sub() Ordenar(False)
        AddHandler btnDevolver.Click, Sub() Ordenar(True)
        AddHandler btnReenviar.Click, Sub() Reenviar()

        TemaVisual.AplicarTema(Me)
        TemaVisual.EstilarGrid(grid)
        ' The first load waits for Shown. After that, F5 and any change in the state filter reload
        ' the list from the API.
        CambiosEnVivo.SoloF5(Me, Sub() Cargar())
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Function Actual() As OrdenDocumentoFilaDTO
        ' Table rows map to filas by position, since they are added in list order; the bound
        ' table row is used so a sorted grid still maps correctly. Any index outside filas
        ' returns Nothing.
        If grid.CurrentRow Is Nothing Then Return Nothing
        Dim vista = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If vista Is Nothing Then Return Nothing
        Dim i = vista.Row.Table.Rows.IndexOf(vista.Row)
        If i < 0 OrElse i >= filas.Count Then Return Nothing
        Return filas(i)
    End Function

    Private Sub Cargar()
        Try
            ' Index 0 ("Todas") or no selection sends an empty filter. The other options are sent
            ' upper-cased, so "Aplicada" becomes "APLICADA".
            Dim estado = If(cboEstado.SelectedIndex <= 0, "", cboEstado.Text.ToUpperInvariant())
            filas = ClienteApi.ListarOrdenesDocumento(estado, Nothing, Nothing)
            Dim tabla As New DataTable()
            ' The order of these headers must match the order of the values passed to Rows.Add
            ' below.
            For Each t In {"Creada", "Sitio", "Ticket", "Orden", "Resumen", "Estado", "Motivo", "Detalle / a donde quedo el dinero", "Pidio"}
                tabla.Columns.Add(t)
            Next
            For Each fila In filas
                ' Any type other than CANCELAR_DOCUMENTO is shown as "Devolver". The detail column
                ' shows the error detail for ERROR rows and the money message for all others.
                tabla.Rows.Add(FormatoPos.FechaHora(fila.CreadoEn), fila.Sitio, fila.Folio,
                               If(fila.Tipo = "CANCELAR_DOCUMENTO", "Cancelar", "Devolver"),
                               fila.Resumen, fila.Estado, fila.Motivo,
                               If(fila.Estado = "ERROR", fila.Detalle, fila.MensajeDinero),
                               fila.CreadoPor)
            Next
            grid.DataSource = tabla
        Catch ex As Exception
            ' If the listing call throws, both filas and the grid keep their previous contents, so
            ' the two stay in step.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Ordenar(devolver As Boolean)
        Dim doc As Long
        ' Only a positive whole number is accepted as the ticket id; "abc", "0" and "-5" all show
        ' the prompt.
        If Not Long.TryParse(txtDoc.Text.Trim(), doc) OrElse doc <= 0 Then
            MessageBox.Show("Escribe el id del ticket.", Me.Text)
            Return
        End If
        ' InputBox returns an empty string when cancelled, so cancelling and a blank reason both
        ' stop here.
        Dim motivo = InputBox("Motivo (obligatorio, queda en la bitacora del sitio):", If(devolver, "Devolver en el sitio", "Cancelar en el sitio"), "")
        If String.IsNullOrWhiteSpace(motivo) Then Return

        Try
            If devolver Then
                ' Devolver todo lo devolvible del ticket.
                Dim lineas As New List(Of LineaDevolucionDTO)()
                ' Every line with a positive "disponible" is returned in full. A line with
                ' disponible 2.5 becomes Cantidad 2.5, and lines at 0 or below are skipped.
                For Each fila As DataRow In ClienteApi.ObtenerTicketParaDevolucion(doc).Rows
                    Dim disponible = Convert.ToDecimal(fila("disponible"))
                    If disponible > 0 Then lineas.Add(New LineaDevolucionDTO() With {.DetalleId = Convert.ToInt64(fila("id")), .Cantidad = disponible})
                Next
                If lineas.Count = 0 Then
                    MessageBox.Show("Ese ticket no tiene nada por devolver.", Me.Text)
                    Return
                End If
                ClienteApi.OrdenarDevolverEnSitio(doc, lineas, Nothing, motivo.Trim())
            Else
                ' The default button is No, so pressing Enter does not send the cancellation. Only
                ' the cancel path asks for this second confirmation.
                If MessageBox.Show($"¿Mandar al sitio la orden de CANCELAR el ticket {doc}?",
                                   Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
                ClienteApi.OrdenarCancelarEnSitio(doc, motivo.Trim())
            End If
            ' Reloading makes the new order appear with its state.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Reenviar()
        ' Without a selected row, or with a row that does not map into filas, nothing is resent.
        Dim fila = Actual()
        If fila Is Nothing Then Return
        Try
            ClienteApi.ReenviarOrdenDocumento(fila.Uid)
            ' Reloading shows the resent order's new state.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
