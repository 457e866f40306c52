''' <summary>
''' Catalogo de cortes de caja: permite revisar turnos anteriores (solo lectura)
''' y abrir el detalle de cada uno (dialogo).
''' </summary>
Public Class CortesCajaForm
    Inherits Form

    ''' <summary>
    ''' Branch filter; it is bound to the table from CargarSucursales, and its SelectedValue is read
    ''' in Buscar as the branch id.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly gridDetalle As New DataGridView()
    Private ReadOnly lblTotales As New Label()
    Private ReadOnly lblResumenMovimientos As New Label() With {.AutoSize = False}

    ''' <summary>
    ''' The order matters: Construir creates and places every control, CargarSucursales fills the
    ''' branch list, and Buscar then loads the grids using that filter. The theme is applied last so
    ''' it reaches every control that has been added.
    ''' </summary>
    Public Sub New()
        Text = "Cortes de caja"
        Width = 1220
        Height = 720
        MinimumSize = New Size(1100, 640)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarSucursales()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Filtros
        UiHelpers.AgregarCampo(Me, "Sucursal", 20, 20, cboSucursal, 220, 24, 65, Nothing)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList

        Controls.Add(New Label() With {.Text = "Desde", .Left = 320, .Top = 20, .Width = 50})
        dtpDesde.SetBounds(370, 17, 120, 24)
        ' The default search range runs from one month ago up to today.
        dtpDesde.Value = Date.Today.AddMonths(-1)
        Controls.Add(dtpDesde)

        Controls.Add(New Label() With {.Text = "Hasta", .Left = 500, .Top = 20, .Width = 50})
        dtpHasta.SetBounds(550, 17, 120, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 690, .Top = 17, .Width = 80}
        AddHandler btnBuscar.Click, Sub() Buscar()
        Controls.Add(btnBuscar)

        Dim btnReimprimir As New Button() With {.Text = "Reimprimir corte", .Left = 780, .Top = 17, .Width = 110}
        AddHandler btnReimprimir.Click, Sub() Reimprimir()
        Controls.Add(btnReimprimir)

        Dim btnReimprimirCarta As New Button() With {.Text = "Reimprimir carta", .Left = 895, .Top = 17, .Width = 110}
        AddHandler btnReimprimirCarta.Click, Sub() ReimprimirCarta()
        Controls.Add(btnReimprimirCarta)

        Dim btnVerTexto As New Button() With {.Text = "Ver el texto", .Left = 1010, .Top = 17, .Width = 85}
        AddHandler btnVerTexto.Click, Sub() VerTexto()
        Controls.Add(btnVerTexto)

        ' The button is only shown to users with the posCorregirCorte permission. CorregirCorte
        ' itself does not check that permission again.
        Dim btnCorregir As New Button() With {.Text = "Corregir corte", .Left = 1100, .Top = 17, .Width = 95,
            .Visible = Sesion.TienePermiso("posCorregirCorte")}
        AddHandler btnCorregir.Click, Sub() CorregirCorte()
        Controls.Add(btnCorregir)

        ' Resumen de totales del periodo
        lblTotales.SetBounds(20, 52, 900, 20)
        Controls.Add(lblTotales)

        ' Grid de cortes
        Controls.Add(New Label() With {.Text = "Cortes", .Left = 20, .Top = 80, .Width = 200})
        FiltrosColumna.Agregar(Me, grid, 240, 72, ("cajero_apertura", "Cajero"))
        grid.SetBounds(20, 100, 1165, 290)
        grid.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)

        ' Every selection change reloads the movements grid and the summary label, which means two
        ' API calls per change. Rebinding the grid in Buscar can also raise this event.
        AddHandler grid.SelectionChanged, AddressOf CargarDetalle
        ' RowIndex is -1 when the column header is double-clicked, so only data rows open the
        ' detail dialog.
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             If e.RowIndex >= 0 Then AbrirDetalle()
                                         End Sub

        ' Detalle (movimientos de la sesion seleccionada)
        Controls.Add(New Label() With {.Text = "Movimientos de la sesion seleccionada", .Left = 20, .Top = 398, .Width = 300})
        gridDetalle.SetBounds(20, 420, 1165, 190)
        gridDetalle.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        gridDetalle.ReadOnly = True
        gridDetalle.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridDetalle.AllowUserToAddRows = False
        gridDetalle.RowHeadersVisible = False
        gridDetalle.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(gridDetalle)

        ' Resumen por categoria de los movimientos
        lblResumenMovimientos.SetBounds(20, 618, 1165, 45)
        lblResumenMovimientos.Anchor = CType(AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        Controls.Add(lblResumenMovimientos)
    End Sub

    Private Sub CargarSucursales()
        Dim dt = ClienteApi.ObtenerSucursalesConAcceso()
        ' DataSource is assigned before ValueMember. Until ValueMember is set, SelectedValue
        ' returns the bound DataRowView rather than the id, which is why Buscar checks for that
        ' type.
        cboSucursal.DataSource = dt
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
    End Sub

    Private Sub Buscar()
        ' If no branch is selected, or SelectedValue is still a DataRowView, the branch sent is 0.
        ' The two dates are sent with their time part dropped.
        Dim dt = ClienteApi.ObtenerCortesCaja(
            If(cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView,
                0, CInt(cboSucursal.SelectedValue)),
            dtpDesde.Value.Date, dtpHasta.Value.Date)
        grid.DataSource = dt

        ' The id column is hidden but kept in the grid, because CargarDetalle, SesionSeleccionada
        ' and CorregirCorte all read it from the current row.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna(grid, "sucursal", "Sucursal", 110)
        ConfigurarColumna(grid, "caja", "Caja", 100)
        ConfigurarColumna(grid, "fecha_apertura", "Apertura", 130)
        ConfigurarColumna(grid, "fecha_cierre", "Cierre", 130)
        ConfigurarColumna(grid, "cajero_apertura", "Cajero apertura", 120)
        ConfigurarColumna(grid, "cajero_cierre", "Cajero cierre", 120)
        ConfigurarColumna(grid, "fondo_inicial", "Fondo inicial", 95)
        ConfigurarColumna(grid, "efectivo_esperado", "Esperado", 95)
        ConfigurarColumna(grid, "efectivo_contado", "Contado", 95)
        ConfigurarColumna(grid, "diferencia", "Diferencia", 90)
        ConfigurarColumna(grid, "correcciones", "Correcciones", 90)

        For Each col In {"fondo_inicial", "efectivo_esperado", "efectivo_contado", "diferencia"}
            If grid.Columns.Contains(col) Then grid.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next

        ' Rows with a null diferencia count as 0. For example, rows with 10.50, null and -4.00
        ' give a total of 6.50, and the label shows 3 cortes.
        Dim totalDif = dt.AsEnumerable().Sum(Function(r) If(r.IsNull("diferencia"), 0D, r.Field(Of Decimal)("diferencia")))
        lblTotales.Text = dt.Rows.Count & " cortes -- Diferencia acumulada: " &
            totalDif.ToString("N2") & "  (doble clic en un corte: ver su detalle)"

        ' The movements grid is reloaded after rebinding, so it shows the corte now selected and
        ' no stale detail from the previous result set.
        CargarDetalle(grid, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Both the grid and the label are cleared first, so that with no current row they stay empty
    ''' instead of showing the previous corte.
    ''' </summary>
    Private Sub CargarDetalle(sender As Object, e As EventArgs)
        gridDetalle.DataSource = Nothing
        lblResumenMovimientos.Text = ""
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' The id comes from the hidden id column of the current row. The same id is used for both
        ' the movements query and the summary query.
        Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Dim dt = ClienteApi.ObtenerMovimientosSesionCaja(id)

        ' Resumen por categoria
        Dim partes As New List(Of String)
        ' Each category row becomes the label from TicketPos.EtiquetaMovimientoCorte, followed by
        ' its total in N2. For example, two rows with totals 1250 and 300 produce "Resumen:
        ' <label>: 1,250.00   |   <label>: 300.00" (digit grouping follows the current culture).
        ' If there are no rows, the text is just "Resumen: ".
        For Each r As DataRow In ClienteApi.ObtenerResumenMovimientosSesionCaja(id).Rows
            partes.Add(TicketPos.EtiquetaMovimientoCorte(r("categoria").ToString()) & ": " & Convert.ToDecimal(r("total")).ToString("N2"))
        Next
        lblResumenMovimientos.Text = "Resumen: " & String.Join("   |   ", partes)

        gridDetalle.DataSource = dt
        ConfigurarColumna(gridDetalle, "fecha", "Fecha", 140)
        ConfigurarColumna(gridDetalle, "tipo_movimiento", "Tipo", 150)
        ConfigurarColumna(gridDetalle, "naturaleza", "Naturaleza", 90)
        ConfigurarColumna(gridDetalle, "importe", "Importe", 100)
        ConfigurarColumna(gridDetalle, "concepto", "Concepto", 300)
        If gridDetalle.Columns.Contains("importe") Then
            gridDetalle.Columns("importe").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
    End Sub

    ''' <summary>
    ''' Opens the detail of the selected corte as a modal dialog, and the Using block disposes it
    ''' when it closes. If no valid id is selected, nothing happens.
    ''' </summary>
    Private Sub AbrirDetalle()
        Dim id = SesionSeleccionada()
        If id <= 0 Then Return
        Using dlg As New CorteDetalleForm(id)
            dlg.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no current row, no id column, or the id value is null or DBNull.
    ''' Every caller treats any value of 0 or less as "nothing selected".
    ''' </summary>
    Private Function SesionSeleccionada() As Long
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return 0
        If Not grid.Columns.Contains("id") Then Return 0
        Dim v = grid.CurrentRow.Cells("id").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Return Convert.ToInt64(v)
    End Function

    ''' <summary>
    ''' Reimprime el ticket del corte de la sesion seleccionada.
    ''' </summary>
    Private Sub Reimprimir()
        Dim id = SesionSeleccionada()
        If id <= 0 Then
            MessageBox.Show("Elige primero el corte que vas a reimprimir.", Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Both prints run inside a single IntentarAccion call. An empty returned string means
        ' success; any other text is appended directly to the warning message.
        Dim fallo = TicketPos.IntentarAccion(
            Sub()
                TicketPos.ImprimirTicketCorte(id)
                TicketPos.ImprimirPagareFaltanteSiHay(id)
            End Sub)
        If fallo <> "" Then
            ' The message points the user to "Ver el texto" so the corte can still be read on
            ' screen when printing fails.
            MessageBox.Show("No se pudo reimprimir el corte." & fallo & Environment.NewLine & Environment.NewLine &
                "Con ""Ver el texto"" se puede leer en pantalla.", Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Imprime la hoja del corte seleccionado.
    ''' </summary>
    Private Sub ReimprimirCarta()
        Dim id = SesionSeleccionada()
        If id <= 0 Then
            MessageBox.Show("Elige primero el corte que vas a reimprimir.", Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            ' Any exception from printing the sheet is caught, and its message is shown as a
            ' warning instead of being propagated.
            CorteDetalleForm.ImprimirHojaCorte(id, False)
        Catch ex As Exception
            MessageBox.Show("No se pudo imprimir la hoja del corte." & Environment.NewLine & ex.Message,
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Muestra el texto del corte seleccionado en pantalla, con la opcion de re-imprimirlo.
    ''' </summary>
    Private Sub VerTexto()
        Dim id = SesionSeleccionada()
        If id <= 0 Then
            MessageBox.Show("Elige primero el corte que quieres ver.", Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The text is built before the dialog opens, so a failure here is reported by the
            ' Catch below and no dialog is shown. The dialog receives a callback that reprints the
            ' ticket for the same id.
            Dim texto = ClienteApi.ConstruirTextoCorte(id)
            Using dlg As New VerTextoTicketForm("Corte de caja #" & id, texto, Sub() TicketPos.ImprimirTicketCorte(id))
                dlg.ShowDialog(Me)
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Corrige el corte seleccionado.
    ''' </summary>
    Private Sub CorregirCorte()
        Dim id = SesionSeleccionada()
        If id <= 0 Then
            MessageBox.Show("Elige primero el corte que vas a corregir.", Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' DataBoundItem is a DataRowView only when the grid is bound to a DataTable. Otherwise the
        ' method returns without showing a message.
        Dim fila = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If fila Is Nothing Then Return

        Using dlg As New CorregirCorteForm(fila.Row)
            ' If the dialog closes with any result other than OK, the method returns without
            ' reloading the grid.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
        End Using

        ' Recargar para ver los cambios aplicados.
        Buscar()
        ' Buscar rebinds the grid and so loses the selection; this loop selects the corrected
        ' corte again by its id. The first visible column is used because the id column is hidden
        ' and cannot become the current cell. Setting CurrentCell raises SelectionChanged, which
        ' reloads the movements grid. If the corte falls outside the date range, the selection
        ' that Buscar left stays in place.
        For Each row As DataGridViewRow In grid.Rows
            If Convert.ToInt64(row.Cells("id").Value) = id Then
                grid.CurrentCell = row.Cells(grid.Columns.GetFirstColumn(DataGridViewElementStates.Visible).Index)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Columns missing from the bound result are skipped silently, so a query that returns fewer
    ''' columns does not raise an error here.
    ''' </summary>
    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub
End Class
