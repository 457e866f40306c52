' Mover un cobro con tarjeta a otra cuenta o terminal.
Public Class ReasignarCuentaPagoForm
    Inherits Form

    ''' <summary>
    ''' Set to True only while CobroElegido is rebinding the destination list, and reset in its
    ''' Finally block so that a failed API call does not leave it set.
    ''' </summary>
    Private cargandoDestinos As Boolean = False

    Public Sub New()
        Text = "Mover un cobro de cuenta"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1150, 660)
        StartPosition = FormStartPosition.CenterScreen

        ' Construir must run before Cargar. Cargar binds the grid to the declared columns and then
        ' calls CobroElegido, which reads btnMover.Visible, so the controls must already exist.
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
        ' Cargar is handed over as the reload routine, the same one the Buscar button uses.
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
    End Sub

    Private Sub Construir()
        Dim grpFiltro As New GroupBox With {.Text = "Que cobros revisar", .Left = 20, .Top = 15, .Width = 620, .Height = 105}
        Controls.Add(grpFiltro)

        For Each dtp As DateTimePicker In {dtpDesde, dtpHasta}
            dtp.Format = DateTimePickerFormat.Custom
            dtp.CustomFormat = FormatoPos.FormatoFecha
        Next
        ' The default window runs from seven days back through today. Cargar sends only the date
        ' part of each picker.
        dtpDesde.Value = Date.Today.AddDays(-7)
        dtpHasta.Value = Date.Today

        UiHelpers.AgregarCampo(grpFiltro, "Desde", 20, 32, dtpDesde, 150, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Each field's Left is chained from the previous control's Right, so resizing one field
        ' moves the ones after it.
        UiHelpers.AgregarCampo(grpFiltro, "Hasta", dtpDesde.Right + 12, 32, dtpHasta, 150, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = dtpHasta.Right + 12, .Top = 30, .Width = 110, .Height = 28}
        grpFiltro.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub() Cargar()

        ' The search box filters the rows already in the grid and refreshes the summary. It does
        ' not call the API again.
        PanelModulo.AgregarBusqueda(grpFiltro, 20, 68, grid, Sub() PanelModulo.RefrescarResumen(grid), 400, "Buscar")

        Dim grpMover As New GroupBox With {.Text = "Mover el cobro elegido", .Left = 660, .Top = 15, .Width = 800, .Height = 105,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpMover)
        lblActual.SetBounds(20, 24, 760, 18)
        lblActual.Text = "Elige un cobro de la lista."
        grpMover.Controls.Add(lblActual)
        UiHelpers.AgregarCampo(grpMover, "A la cuenta", 20, 46, cboDestino, 320, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(grpMover, "Motivo", 20, 76, txtMotivo, 320, 24, UiHelpers.AnchoLabelCompacto, Nothing)

        btnMover = New Button With {.Text = "Mover a esta cuenta", .Left = 470, .Top = 60, .Width = 190, .Height = 34}
        grpMover.Controls.Add(btnMover)
        AddHandler btnMover.Click, AddressOf Mover

        ' One permission decides whether the move controls appear. CobroElegido checks the same
        ' btnMover.Visible flag before it fetches destinations.
        btnMover.Visible = Sesion.TienePermiso("tesReasignarCuentaPago")
        cboDestino.Visible = btnMover.Visible
        txtMotivo.Visible = btnMover.Visible

        grid.SetBounds(20, 135, 1440, 650)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Only one row can be selected, so FilaElegida's use of CurrentRow always identifies
        ' exactly one cobro to move.
        grid.MultiSelect = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grid)
        ' Every change of selection reruns CobroElegido. When moving is allowed, that means one
        ' ObtenerDestinosDePago call per row chosen.
        AddHandler grid.SelectionChanged, AddressOf CobroElegido

        ' Columns are matched by the data property names returned by ListarPagosParaReasignar. The
        ' IVA column is optional, while the rest start visible.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 90),
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 110),
            SelectorColumnasGrid.ColumnaVisible("caja", "Caja", 120),
            SelectorColumnasGrid.ColumnaVisible("cliente", "Cliente", 170),
            SelectorColumnasGrid.ColumnaVisible("forma_pago", "Forma de pago", 110),
            SelectorColumnasGrid.ColumnaVisible("banco_emisor", "Banco emisor", 110),
            SelectorColumnasGrid.ColumnaVisible("autorizacion", "Autorizacion", 130),
            SelectorColumnasGrid.ColumnaVisible("cuenta_actual", "Cae hoy en", 140),
            SelectorColumnasGrid.ColumnaVisible("afiliacion", "Afiliacion", 110),
            SelectorColumnasGrid.ColumnaVisible("bruto", "Bruto", 95),
            SelectorColumnasGrid.ColumnaVisible("comision", "Comision", 90),
            SelectorColumnasGrid.ColumnaOpcional("iva", "IVA comision", 90),
            SelectorColumnasGrid.ColumnaVisible("neto", "Neto", 95))
    End Sub

    Private Sub Cargar()
        Try
            ' If the call throws, the Catch below shows the message and the grid keeps whatever it
            ' was bound to before.
            grid.DataSource = ClienteApi.ListarPagosParaReasignar(
                dtpDesde.Value.Date, dtpHasta.Value.Date, 0, 0)
            ' The id columns stay in the data source because CobroElegido and Mover read pago_id
            ' from the bound row. They are only hidden from view.
            For Each col In {"pago_id", "documento_id", "terminal_id", "repositorio_id"}
                If grid.Columns.Contains(col) Then grid.Columns(col).Visible = False
            Next
            PanelModulo.MostrarResumen(grid, "cuenta_actual", "bruto")
            ConteoGrid.FijarSustantivo(grid, "cobros con tarjeta")
            ' The label and the destination list are refreshed for the new current row by hand.
            ' When the reload leaves no rows, this call clears them.
            CobroElegido(Nothing, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Function FilaElegida() As DataRowView
        ' CurrentRow is Nothing when the grid is empty, and callers treat a Nothing result as no
        ' cobro chosen.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return Nothing
        ' If the bound item is not a DataRowView, TryCast yields Nothing, which callers also treat
        ' as no selection.
        Return TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
    End Function

    Private Sub CobroElegido(sender As Object, e As EventArgs)
        Dim fila = FilaElegida()
        If fila Is Nothing Then
            lblActual.Text = "Elige un cobro de la lista."
            ' Clearing the list means Mover cannot send a destination left over from an earlier
            ' row.
            cboDestino.DataSource = Nothing
            Return
        End If
        ' The label repeats the row's date, folio, gross amount, current account and commission,
        ' so the user can confirm which cobro the destinations belong to.
        lblActual.Text = "Cobro del " & Convert.ToDateTime(fila("fecha")).ToString(FormatoPos.FormatoFecha) & "  ·  " _
            & CStr(fila("folio")) & "  ·  " & FormatoPos.MonedaConSigno(Convert.ToDecimal(fila("bruto"))) & "  ·  cae hoy en " _
            & CStr(fila("cuenta_actual")) & "  ·  comision " & FormatoPos.Moneda(Convert.ToDecimal(fila("comision")))

        If btnMover.Visible Then
            ' Solo se llena la lista cuando va a mover algo.
            Try
                cargandoDestinos = True
                Dim destinos = ClienteApi.ObtenerDestinosDePago(Convert.ToInt64(fila("pago_id")))
                cboDestino.DisplayMember = "Etiqueta"
                cboDestino.DataSource = destinos
                ' Abre en la primera cuenta que no es donde ya esta.
                Dim primera = destinos.FindIndex(Function(d) Not d.EsActual)
                cboDestino.SelectedIndex = Math.Max(0, primera)
            Catch ex As Exception
                ' On failure the list is left empty, not showing destinations for the previous
                ' row.
                cboDestino.DataSource = Nothing
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                cargandoDestinos = False
            End Try
        End If
    End Sub

    Private Sub Mover(sender As Object, e As EventArgs)
        Dim fila = FilaElegida()
        If fila Is Nothing Then
            MessageBox.Show("Elige primero el cobro que vas a mover.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' SelectedItem is Nothing when the list was cleared, so this check also covers a failed
        ' destination load.
        Dim destino = TryCast(cboDestino.SelectedItem, DestinoPagoDTO)
        If destino Is Nothing Then
            MessageBox.Show("Elige la cuenta o la terminal a la que debe irse este cobro.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If destino.EsActual Then
            MessageBox.Show("Ese cobro ya esta en esa cuenta: no hay nada que mover.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' A reason is required. It is sent trimmed, so a reason made only of spaces is rejected
        ' here.
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Escribe por que se mueve este cobro. Queda en la bitacora y es lo que explica el movimiento en los dos bancos.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If

        ' Button2 (No) is the default, so pressing Enter cancels instead of moving the cobro.
        Dim confirmacion = MessageBox.Show(
            "Mover el cobro de " & FormatoPos.MonedaConSigno(Convert.ToDecimal(fila("bruto"))) & " del " _
                & Convert.ToDateTime(fila("fecha")).ToString(FormatoPos.FormatoFecha) & " (" & CStr(fila("folio")) & ")" & Environment.NewLine & Environment.NewLine _
                & "    de:  " & CStr(fila("cuenta_actual")) & Environment.NewLine _
                & "    a:   " & destino.Etiqueta & Environment.NewLine & Environment.NewLine _
                & "La comision se recalcula con la tasa de la cuenta destino. La venta no se cancela ni cambia su total.",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
        If confirmacion <> DialogResult.Yes Then Return

        Try
            ' The server receives the payment id, the destination's terminal and repository ids,
            ' and the trimmed reason.
            ClienteApi.ReasignarCuentaDePago(Convert.ToInt64(fila("pago_id")),
                destino.TerminalId, destino.RepositorioId, txtMotivo.Text.Trim())
            ' Once the move succeeds, the reason is cleared and the list reloaded. The moved row
            ' then shows its new account, and CobroElegido rebuilds the destination list.
            txtMotivo.Text = ""
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
