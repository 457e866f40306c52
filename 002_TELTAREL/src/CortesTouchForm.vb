''' <summary>
''' Lists the cash-register closings of the session's main branch between two dates and offers three
''' actions on the selected one: reprint the ticket, print a letter sheet, or read its text on
''' screen. The constructor builds the controls and applies the theme. It then makes the grid reload
''' with Cargar when the form is shown, through CambiosEnVivo.SoloF5, and whenever either date
''' picker changes. Cargar binds the table from ClienteApi, relabels and formats the known columns,
''' and hides every other column, including id. Each action starts with SesionSeleccionada, which
''' reads the hidden id of the current row and returns 0 to cancel.
''' </summary>
Public Class CortesTouchForm
    Inherits Form

    Private ReadOnly dtpDesde As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblCuenta As New Label

    Public Sub New()
        Text = "Cortes de caja"
        StartPosition = FormStartPosition.CenterParent
        Dim wa = Screen.PrimaryScreen.WorkingArea
        ' The window is clamped to the screen's working area: on 1920x1040 it gets 1180x700, and
        ' on 1024x728 it gets 1004x608. Construir reads ClientSize, so it must run after this
        ' line.
        ClientSize = New Size(Math.Min(1180, wa.Width - 20), Math.Min(700, wa.Height - 120))
        MinimumSize = New Size(Math.Min(900, wa.Width - 20), 520)
        ' With KeyPreview on, the form sees Escape even when a child control such as the grid has
        ' focus.
        KeyPreview = True
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.Escape Then Me.Close()
                            End Sub

        Construir()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, Sub() Cargar())
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub Construir()
        Dim fuente = New Font("Segoe UI", 11.0!)
        Dim y As Integer = 12

        Controls.Add(New Label With {.Text = "Del", .Left = 16, .Top = y + 8, .Width = 34, .Font = fuente})
        dtpDesde.SetBounds(52, y + 3, 150, 34)
        Controls.Add(dtpDesde)
        Controls.Add(New Label With {.Text = "al", .Left = 212, .Top = y + 8, .Width = 26, .Font = fuente})
        dtpHasta.SetBounds(240, y + 3, 150, 34)
        Controls.Add(dtpHasta)
        ' The default range is the last seven days. These values are set before the ValueChanged
        ' handlers are attached, so they do not trigger a load; the first load comes from Shown.
        dtpDesde.Value = Date.Today.AddDays(-7.0)
        dtpHasta.Value = Date.Today
        AddHandler dtpDesde.ValueChanged, Sub() Cargar()
        AddHandler dtpHasta.ValueChanged, Sub() Cargar()

        lblCuenta.SetBounds(400, y + 8, 105, 28)
        lblCuenta.Font = fuente
        Controls.Add(lblCuenta)

        ' The buttons are placed from right to left, so the first tuple ends up rightmost. With a
        ' 1180-wide client area, the buttons start at x 1014, 856 and 698, each 150 wide with 8
        ' between. The right anchor keeps them in place when the form is resized.
        Dim derecha As Integer = ClientSize.Width - 16
        For Each accion In
            {Tuple.Create("Ver el texto", Color.FromArgb(52, 73, 94), New Action(Sub() VerTexto())),
             Tuple.Create("Hoja carta", Color.FromArgb(41, 128, 185), New Action(Sub() ReimprimirCarta())),
             Tuple.Create("Reimprimir ticket", Color.FromArgb(39, 174, 96), New Action(Sub() Reimprimir()))}
            Dim b As New Button With {.Text = accion.Item1, .Size = New Size(150, 52),
                .BackColor = accion.Item2, .ForeColor = Color.White,
                .Font = New Font("Segoe UI", 12.0!, FontStyle.Bold),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
            derecha -= b.Width
            b.Location = New Point(derecha, 8)
            derecha -= 8
            ' VB gives each For Each iteration its own accion, so every button calls its own
            ' action.
            AddHandler b.Click, Sub() accion.Item3.Invoke()
            Controls.Add(b)
        Next

        ' The grid sits under the 52-high button row, which starts at 8. The 80 taken from the
        ' height leaves a 12-pixel bottom margin below the top of 68.
        grid.SetBounds(16, 68, ClientSize.Width - 32, ClientSize.Height - 80)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.RowTemplate.Height = 44
        grid.ColumnHeadersHeight = 40
        grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Controls.Add(grid)
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             ' The RowIndex check ignores double-clicks on the
                                             ' column header, which report -1.
                                             If e.RowIndex >= 0 Then VerTexto()
                                         End Sub
    End Sub

    Private Sub Cargar()
        Try
            ' Only the date part of each picker is sent, so the time of day on the pickers does
            ' not affect the query.
            Dim tabla = ClienteApi.ObtenerCortesCaja(Sesion.SucursalPrincipalID, dtpDesde.Value.Date, dtpHasta.Value.Date)
            grid.DataSource = tabla
            ' The id column is hidden but kept, because SesionSeleccionada reads it from the
            ' current row. Every column step checks Contains, so a column missing from the table
            ' is skipped.
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
            Encabezado("sucursal", "Sucursal")
            Encabezado("caja", "Caja")
            Encabezado("fecha_apertura", "Apertura")
            Encabezado("fecha_cierre", "Cierre")
            Encabezado("cajero_apertura", "Cajero apertura")
            Encabezado("cajero_cierre", "Cajero cierre")
            Encabezado("fondo_inicial", "Fondo")
            Encabezado("efectivo_esperado", "Esperado")
            Encabezado("efectivo_contado", "Contado")
            Encabezado("diferencia", "Diferencia")
            Encabezado("correcciones", "Correcciones")
            For Each col In {"fondo_inicial", "efectivo_esperado", "efectivo_contado", "diferencia"}
                If grid.Columns.Contains(col) Then
                    grid.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    grid.Columns(col).DefaultCellStyle.Format = "N2"
                End If
            Next
            For Each col In {"fecha_apertura", "fecha_cierre"}
                If grid.Columns.Contains(col) Then grid.Columns(col).DefaultCellStyle.Format = FormatoPos.FormatoFechaHora
            Next
            Dim visibles = {"sucursal", "caja", "fecha_apertura", "fecha_cierre",
                            "cajero_apertura", "cajero_cierre", "fondo_inicial",
                            "efectivo_esperado", "efectivo_contado", "diferencia", "correcciones"}
            ' Any column not in visibles is hidden, so extra columns returned by the API never
            ' show.
            For Each columna As DataGridViewColumn In grid.Columns
                If Not visibles.Contains(columna.Name) Then columna.Visible = False
            Next
            lblCuenta.Text = "Mostrando: " & tabla.Rows.Count
        Catch ex As Exception
            ' On failure the grid and the count label keep whatever the last successful load put
            ' there.
            MessageBox.Show("No se pudieron leer los cortes: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Encabezado(columna As String, texto As String)
        If grid.Columns.Contains(columna) Then grid.Columns(columna).HeaderText = texto
    End Sub

    Private Function SesionSeleccionada() As Long
        ' Before any successful load there is no id column, so this path also covers an empty
        ' form.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow OrElse Not grid.Columns.Contains("id") Then
            MessageBox.Show("Toca primero el corte.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return 0
        End If
        Dim valor As Object = grid.CurrentRow.Cells("id").Value
        ' A null id returns 0 without a message; callers treat any value of 0 or below as cancel.
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
        Return Convert.ToInt64(valor)
    End Function

    Private Sub Reimprimir()
        Dim sesionId = SesionSeleccionada()
        If sesionId <= 0 Then Return
        ' Both prints run in one action, so if the ticket print throws, the missing-cash note is
        ' not attempted. A non-empty string from IntentarAccion means failure.
        Dim error_ = TicketPos.IntentarAccion(Sub()
                                                  TicketPos.ImprimirTicketCorte(sesionId)
                                                  TicketPos.ImprimirPagareFaltanteSiHay(sesionId)
                                              End Sub)
        If error_ <> "" Then
            MessageBox.Show("No se pudo reimprimir el corte." & error_ & Environment.NewLine &
                            Environment.NewLine & "Con ""Ver el texto"" se puede leer en pantalla.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub ReimprimirCarta()
        Dim sesionId = SesionSeleccionada()
        If sesionId <= 0 Then Return
        Try
            CorteDetalleForm.ImprimirHojaCorte(sesionId, False)
        Catch ex As Exception
            MessageBox.Show("No se pudo imprimir la hoja del corte." & Environment.NewLine & ex.Message,
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub VerTexto()
        Dim sesionId = SesionSeleccionada()
        If sesionId <= 0 Then Return
        Try
            Dim texto = ClienteApi.ConstruirTextoCorte(sesionId)
            ' The viewer's callback prints only the closing ticket, not the missing-cash note.
            ' Using disposes the dialog once ShowDialog returns.
            Using visor As New VerTextoTicketForm("Corte de caja #" & sesionId, texto,
                                                  Sub() TicketPos.ImprimirTicketCorte(sesionId))
                visor.ShowDialog(Me)
            End Using
        Catch ex As Exception
            ' Errors from building the text or from the viewer are shown here, and the form stays
            ' open.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
