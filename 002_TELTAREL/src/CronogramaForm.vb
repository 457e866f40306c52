''' <summary>
''' Lists the open documents that are expected to be paid ("cxp") or collected within a date range.
''' A user holding the reprogram permission can move the expected date of the selected row, or send
''' it back to its official due date. Cargar fetches the schedule through ClienteApi, rebuilds the
''' DataTable with a computed status, and then calls Filtrar. Filtrar applies the search text to the
''' BindingSource, and AlElegir then refreshes the detail label and the buttons through
''' PintarBotones. Every move or revert calls the API and then reloads through Cargar, which
''' reselects the previous row by document id.
''' </summary>
Public Class CronogramaForm
    Inherits Form

    ''' <summary>
    ''' Normalized in the constructor. Only "cxp" gives payment wording and the supplier column
    ''' title; any other value gets collection wording.
    ''' </summary>
    Private ReadOnly modulo As String
    Private ReadOnly grid As New DataGridView() With {.AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True, .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly vista As New BindingSource()
    Private ReadOnly tabla As New DataTable()
    'Rango de la pantalla: la fecha de aqui es la que se espera AHORA.
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly chkAtrasados As New CheckBox() With {.Text = "Incluir atrasados", .Checked = True, .AutoSize = True}
    'Zona de mover: el renglon elegido y la fecha a la que se pasa.
    Private ReadOnly btnMover As New Button() With {.Width = 190, .Height = 34}
    Private ReadOnly btnOriginal As New Button() With {.Width = 190, .Height = 34}
    Private ReadOnly btnHistorial As New Button() With {.Text = "Historial de fechas", .Width = 150, .Height = 34}
    Private ReadOnly lblDetalle As New Label() With {.AutoSize = False}
    Private txtBuscar As TextBox
    ''' <summary>
    ''' Last schedule returned by the API; replaced on every successful Cargar.
    ''' </summary>
    Private cargado As CronogramaDTO
    ''' <summary>
    ''' Read once at construction, so a permission change only takes effect when the form is opened
    ''' again.
    ''' </summary>
    Private ReadOnly puedeMover As Boolean

    Public Sub New(modulo As String)
        Me.modulo = CronogramaPos.Normalizar(modulo)
        Dim esCxp = Me.modulo = "cxp"
        Text = If(esCxp, "Cronograma de pagos", "Cronograma de cobros")
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1500, 880)
        MinimumSize = New Size(1100, 640)
        'Mover la fecha es trabajo de quien programa pagos o cobros, no de quien solo
        'consulta. Sin el permiso, esta pantalla queda solo para mirar.
        puedeMover = Sesion.TienePermiso(CronogramaPos.PermisoReprogramar(Me.modulo))

        Dim gbFiltros As New GroupBox() With {.Text = "Buscar", .Left = 12, .Top = 8, .Width = 700, .Height = 100, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gbFiltros)
        ' The defaults run from today to 30 days ahead. They are set before the ValueChanged
        ' handlers are attached, so they do not trigger extra loads during setup.
        dtpDesde.Value = Date.Today
        dtpHasta.Value = Date.Today.AddDays(30)
        UiHelpers.AgregarCampo(gbFiltros, "Desde", 12, 26, dtpDesde, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gbFiltros, "Hasta", 220, 26, dtpHasta, 120, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        chkAtrasados.Location = New Point(440, 28)
        gbFiltros.Controls.Add(chkAtrasados)
        ' A change to any filter queries the server again; only the search box filters locally.
        AddHandler dtpDesde.ValueChanged, Sub() Cargar()
        AddHandler dtpHasta.ValueChanged, Sub() Cargar()
        AddHandler chkAtrasados.CheckedChanged, Sub() Cargar()
        txtBuscar = PanelModulo.AgregarBusqueda(gbFiltros, 12, 62, grid, AddressOf Filtrar, 520, "Buscar")

        Dim gbMover As New GroupBox() With {.Text = "La fecha del renglon elegido", .Left = 724, .Top = 8, .Width = 750, .Height = 100, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        dtpNueva.SetBounds(14, 30, 120, 28)
        btnMover.Location = New Point(146, 27)
        btnOriginal.Location = New Point(346, 27)
        btnHistorial.Location = New Point(546, 27)
        gbMover.Controls.AddRange({dtpNueva, btnMover, btnOriginal, btnHistorial})
        gbMover.Controls.Add(New Label() With {.Text = "El documento no se toca: solo cambia cuando lo esperas.",
            .Left = 14, .Top = 70, .AutoSize = True})
        Controls.Add(gbMover)
        ' Dates cannot be moved into the past. AlElegir clamps overdue rows to today, so its
        ' assignment never falls below this minimum.
        dtpNueva.MinDate = Date.Today
        AddHandler dtpNueva.ValueChanged, Sub() PintarBotones()
        AddHandler btnMover.Click, AddressOf Mover
        AddHandler btnOriginal.Click, AddressOf VolverAlOriginal
        AddHandler btnHistorial.Click, AddressOf VerHistorial

        grid.SetBounds(12, 150, 1462, 600)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grid)
        lblDetalle.SetBounds(12, 780, 1462, 44)
        lblDetalle.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblDetalle)

        ' Column order matters: Cargar adds rows by position as six strings, three dates, saldo,
        ' then id.
        For Each c In {"folio", "tipo", "tercero", "sucursal", "estado", "nota"}
            tabla.Columns.Add(c, GetType(String))
        Next
        For Each c In {"efectiva", "vencimiento", "promesa"}
            tabla.Columns.Add(c, GetType(Date))
        Next
        tabla.Columns.Add("saldo", GetType(Decimal))
        tabla.Columns.Add("id", GetType(Long))
        vista.DataSource = tabla
        grid.DataSource = vista
        SelectorColumnasGrid.Declarar(grid, New SelectorColumnasGrid.ColumnaRejilla() {
            SelectorColumnasGrid.ColumnaVisible("efectiva", "Se espera", 100),
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 90),
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 110),
            SelectorColumnasGrid.ColumnaVisible("tipo", "Tipo", 130),
            SelectorColumnasGrid.ColumnaVisible("tercero", If(esCxp, "Proveedor", "Cliente"), 260),
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 150),
            SelectorColumnasGrid.ColumnaVisible("vencimiento", "Vence (oficial)", 110),
            SelectorColumnasGrid.ColumnaVisible("saldo", "Saldo", 120),
            SelectorColumnasGrid.ColumnaVisible("nota", "Nota", 200),
            New SelectorColumnasGrid.ColumnaRejilla("promesa", "Fecha prometida", 110, True),
            New SelectorColumnasGrid.ColumnaRejilla("id", "Documento", 80, True)})
        PanelModulo.MostrarResumen(grid, "estado", "saldo")
        ConteoGrid.FijarSustantivo(grid, "documentos abiertos")
        ConteoGrid.FijarTope(grid, 2000)
        ConteoGrid.Mostrar(grid, False)
        AddHandler grid.SelectionChanged, Sub() AlElegir()
        AddHandler grid.CellDoubleClick, AddressOf AbrirDocumento
        TemaVisual.AplicarTema(Me)
        ' Cargar is handed over as the reload callback, so outside changes refresh the grid the
        ' same way a filter change does.
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        Cargar()
    End Sub

    Private Sub Cargar()
        Try
            'Se guarda el renglon elegido para volver a el despues de recargar.
            Dim idPrevio = IdElegido()
            ' If the range is inverted, hasta is snapped to desde and the load stops here. Setting
            ' the value fires ValueChanged, which calls Cargar again with a valid range. For
            ' example, desde 10 and hasta 5 becomes 10 to 10, and the query runs once.
            If dtpHasta.Value.Date < dtpDesde.Value.Date Then dtpHasta.Value = dtpDesde.Value.Date : Return
            cargado = ClienteApi.ObtenerCronograma(modulo, dtpDesde.Value.Date, dtpHasta.Value.Date, chkAtrasados.Checked)
            tabla.Rows.Clear()
            For Each item In cargado.Items
                Dim estado As String
                ' Overdue wins over moved. A row whose effective date is yesterday shows
                ' "Atrasado" even if it has a promised date.
                If item.Efectiva.Date < Date.Today Then
                    estado = "Atrasado"
                ElseIf item.Promesa.HasValue Then
                    estado = "Movida"
                Else
                    estado = "En fecha"
                End If
                ' Missing dates become DBNull. The cast to Object gives both branches of If a
                ' common type, so the DataTable gets either a Date or DBNull.
                tabla.Rows.Add(item.Folio, item.Tipo, item.Tercero, item.Sucursal, estado, item.Nota,
                    item.Efectiva, If(item.Vencimiento.HasValue, CType(item.Vencimiento.Value, Object), DBNull.Value),
                    If(item.Promesa.HasValue, CType(item.Promesa.Value, Object), DBNull.Value), item.Saldo, item.DocumentoId)
            Next
            ' Filtering runs before the reselect, so a row hidden by the search cannot be chosen
            ' again. If the previous id is filtered out, the grid keeps its own current row.
            Filtrar()
            'Regreso al mismo renglon despues de un movimiento o de una recarga automatica.
            If idPrevio > 0 Then
                For Each fila As DataGridViewRow In grid.Rows
                    If Convert.ToInt64(CType(fila.DataBoundItem, DataRowView)("id")) = idPrevio Then
                        grid.CurrentCell = fila.Cells(0)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo consultar el cronograma: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Filtrar()
        ' Escapes the text for a RowFilter expression. Quotes are doubled, and brackets and
        ' wildcards are wrapped so they match literally; for example, O'Brien becomes O''Brien.
        ' The ?. covers calls made before txtBuscar is assigned.
        Dim texto = (If(txtBuscar?.Text, "")).Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        ' An empty string clears the filter and shows every loaded row.
        vista.Filter = If(texto = "", "", $"(tercero LIKE '%{texto}%' OR folio LIKE '%{texto}%' OR sucursal LIKE '%{texto}%')")
        PanelModulo.RefrescarResumen(grid)
        ' Filtering can change or remove the current row, so the detail and buttons are refreshed.
        AlElegir()
    End Sub

    Private Function Elegido() As DataRowView
        Return If(grid.CurrentRow Is Nothing, Nothing, TryCast(grid.CurrentRow.DataBoundItem, DataRowView))
    End Function

    Private Function IdElegido() As Long
        Dim fila = Elegido()
        ' Zero means nothing is selected. Mover and VolverAlOriginal act only when the id is above
        ' zero, and AbrirDocumento only when it is positive.
        Return If(fila Is Nothing, 0, Convert.ToInt64(fila("id")))
    End Function

    Private Sub AlElegir()
        Dim fila = Elegido()
        If fila IsNot Nothing Then
            'Pone en el campo la fecha actual del renglon: asi "mover" solo hace falta si quiero otra.
            Dim efectiva = Convert.ToDateTime(fila("efectiva")).Date
            ' An overdue effective date would sit below the picker's MinDate, so today is shown
            ' instead.
            dtpNueva.Value = If(efectiva < Date.Today, Date.Today, efectiva)
            lblDetalle.Text = fila("tipo").ToString() & " " & fila("folio").ToString() & " de " & fila("tercero").ToString() &
                ": saldo " & FormatoPos.MonedaConSigno(CType(fila("saldo"), Decimal)) & ". Vence " & FechaTexto(fila("vencimiento")) & " (oficial)" &
                If(IsDBNull(fila("promesa")), ".", "; lo esperas el " & FechaTexto(fila("promesa")) & ".")
        Else
            lblDetalle.Text = ""
        End If
        PintarBotones()
    End Sub

    Private Shared Function FechaTexto(v As Object) As String
        Return If(IsDBNull(v), "sin fecha", Convert.ToDateTime(v).ToString(FormatoPos.FormatoFecha))
    End Function

    ''' <summary>
    ''' Also runs on every picker change, so the Mover caption and enabled state follow the chosen
    ''' date.
    ''' </summary>
    Private Sub PintarBotones()
        Dim fila = Elegido()
        Dim hay = fila IsNot Nothing
        ' A row counts as moved exactly when it carries a promised date.
        Dim movido = hay AndAlso Not IsDBNull(fila("promesa"))
        'Sin el derecho de reprogramar no hay botones de mover en ninguna parte.
        dtpNueva.Visible = puedeMover
        btnMover.Visible = puedeMover
        btnOriginal.Visible = puedeMover AndAlso movido
        btnHistorial.Enabled = hay
        dtpNueva.Enabled = hay
        ' Mover is enabled only when the picked date differs from both the current effective date
        ' and any existing promise. For example, effective 12 with the picker on 12 disables it.
        btnMover.Enabled = hay AndAlso (Not movido OrElse Convert.ToDateTime(fila("promesa")).Date <> dtpNueva.Value.Date) AndAlso Convert.ToDateTime(fila("efectiva")).Date <> dtpNueva.Value.Date
        btnMover.Text = "Mover al " & dtpNueva.Value.ToString(FormatoPos.FormatoFecha)
        ' The official due date is shown as the revert target; a row without one reads "sin
        ' fecha".
        If movido Then btnOriginal.Text = "Volver al " & FechaTexto(fila("vencimiento"))
    End Sub

    Private Sub Mover(sender As Object, e As EventArgs)
        Dim id = IdElegido()
        If id > 0 Then
            Try
                ' The selected date becomes the new promised date, sent with an empty note.
                ClienteApi.ReprogramarCobroPago(modulo, id, dtpNueva.Value.Date, "")
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            ' Reloads even after a failure, so the grid reflects whatever the server actually
            ' holds.
            Cargar()
        End If
    End Sub

    Private Sub VolverAlOriginal(sender As Object, e As EventArgs)
        Dim id = IdElegido()
        If id > 0 Then
            Try
                ' Nothing as the new date drops the promise, so the row falls back to its official
                ' due date.
                ClienteApi.ReprogramarCobroPago(modulo, id, Nothing, "")
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
            Cargar()
        End If
    End Sub

    Private Sub VerHistorial(sender As Object, e As EventArgs)
        Dim fila = Elegido()
        If fila Is Nothing Then Return
        Try
            ' The history is fetched by the id of the row selected at click time.
            Dim historial = ClienteApi.ObtenerHistorialCronograma(modulo, Convert.ToInt64(fila("id")))
            Dim s As New System.Text.StringBuilder()
            ' An empty history means the date was never reprogrammed.
            If historial.Count = 0 Then
                s.Append("Esta fecha nunca se ha movido.")
            Else
                For Each mov In historial
                    ' Each line shows when, who, and old -> new. A missing date on either side
                    ' stands for the original due date, matching what VolverAlOriginal sends.
                    s.AppendLine(mov.Cuando.ToString(FormatoPos.FormatoFechaHora) & "  " & mov.Usuario & ":  " &
                        If(mov.FechaAnterior.HasValue, mov.FechaAnterior.Value.ToString(FormatoPos.FormatoFecha), "vencimiento original") &
                        "  ->  " & If(mov.FechaNueva.HasValue, mov.FechaNueva.Value.ToString(FormatoPos.FormatoFecha), "vencimiento original"))
                Next
            End If
            MessageBox.Show(Me, s.ToString(), "Fechas de " & fila("folio").ToString(), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo leer el historial: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AbrirDocumento(sender As Object, e As DataGridViewCellEventArgs)
        ' Double-clicks on the header row come with a negative index and are ignored.
        If e.RowIndex < 0 Then Return
        ' The document is taken from the current selection, not from e.RowIndex.
        Dim id = IdElegido()
        If id <= 0 Then Return
        ' Using disposes the modal form once it closes.
        Using doc = New DocumentoVentaConsultaForm(id)
            doc.ShowDialog(Me)
        End Using
    End Sub
End Class
