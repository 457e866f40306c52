''' <summary>
''' Shows a touch-oriented list of cash-register closings for the main branch of the session,
''' filtered by a date range, with actions to reprint or view the selected one. The constructor
''' sizes the window and builds the controls in Construir, then reloads through Cargar when the form
''' is shown, when either date changes, and through the callback passed to CambiosEnVivo.SoloF5.
''' Cargar binds the table returned by ClienteApi and relabels, formats and hides its columns. Each
''' action button calls SesionSeleccionada for the hidden id of the current row and stops when it
''' returns 0.
''' </summary>
Public Class CortesTouchForm
    Inherits Form

    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly dtpHasta As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblCuenta As New Label()

    Public Sub New()
        Text = "Cortes de caja"
        StartPosition = FormStartPosition.CenterScreen
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' The size is capped by the primary screen's working area: on a 1000 px wide area the
        ' width becomes Min(1180, 980) = 980.
        ClientSize = New Size(Math.Min(1180, area.Width - 20), Math.Min(700, area.Height - 120))
        MinimumSize = New Size(Math.Min(900, area.Width - 20), 520)
        ' KeyPreview lets the form see Escape even while the grid or a date picker has focus.
        KeyPreview = True
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.Escape Then Close()
                            End Sub

        ' Construir must run after ClientSize is set, because the button positions and grid bounds
        ' are computed from it.
        Construir()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, Sub() Cargar())

        ' The first load waits for Shown instead of running inside the constructor.
        AddHandler Shown, Sub() Cargar()
    End Sub

    Private Sub Construir()
        Dim fuente = New Font("Segoe UI", 11)

        Dim desdeY As Integer = 12
        Controls.Add(New Label() With {.Text = "Del", .Left = 16, .Top = desdeY + 8, .Width = 34, .Font = fuente})
        dtpDesde.SetBounds(52, desdeY + 3, 150, 34)
        Controls.Add(dtpDesde)
        Controls.Add(New Label() With {.Text = "al", .Left = 212, .Top = desdeY + 8, .Width = 26, .Font = fuente})
        dtpHasta.SetBounds(240, desdeY + 3, 150, 34)
        Controls.Add(dtpHasta)

        ' Defaults are assigned before the ValueChanged handlers are attached, so setting them
        ' does not trigger a load before the form is shown.
        dtpDesde.Value = Date.Today.AddDays(-7)
        dtpHasta.Value = Date.Today
        AddHandler dtpDesde.ValueChanged, Sub() Cargar()
        AddHandler dtpHasta.ValueChanged, Sub() Cargar()

        lblCuenta.SetBounds(400, desdeY + 8, 105, 28)
        lblCuenta.Font = fuente
        Controls.Add(lblCuenta)

        ' Buttons are placed right to left from this edge, so the first tuple ends up rightmost.
        ' With a width of 1180, x starts at 1164 and the buttons land at 1014, 856 and 698, with 8
        ' px gaps.
        Dim x As Integer = ClientSize.Width - 16

        For Each b In New Tuple(Of String, Color, Action)() {
            Tuple.Create("Ver el texto", Color.FromArgb(52, 73, 94), New Action(AddressOf VerTexto)),
            Tuple.Create("Hoja carta", Color.FromArgb(41, 128, 185), New Action(AddressOf ReimprimirCarta)),
            Tuple.Create("Reimprimir ticket", Color.FromArgb(39, 174, 96), New Action(AddressOf Reimprimir))
        }
            ' The action is copied to a local so each Click lambda captures its own action.
            Dim accion = b.Item3
            Dim boton As New Button() With {
                .Text = b.Item1,
                .Size = New Size(150, 52),
                .BackColor = b.Item2,
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI", 12, FontStyle.Bold),
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right
            }
            x -= boton.Width
            boton.Location = New Point(x, 8)
            x -= 8
            AddHandler boton.Click, Sub() accion()
            Controls.Add(boton)
        Next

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

        ' RowIndex is -1 for the header row, so double-clicking a header does not open the text.
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             If e.RowIndex >= 0 Then VerTexto()
                                         End Sub
    End Sub

    ''' <summary>
    ''' Reads the closings of the main branch between the date parts of both pickers. Any failure,
    ''' including in the column setup, is reported in a warning dialog instead of being thrown.
    ''' </summary>
    Private Sub Cargar()
        Try
            Dim dt = ClienteApi.ObtenerCortesCaja(Sesion.SucursalPrincipalID, dtpDesde.Value.Date, dtpHasta.Value.Date)
            grid.DataSource = dt
            ' The id column stays in the grid, only hidden, because SesionSeleccionada reads the
            ' record id from it.
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
            ' Headers and formats are applied after every binding. Encabezado skips columns the
            ' returned table lacks.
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

            For Each col In New String() {"fondo_inicial", "efectivo_esperado", "efectivo_contado", "diferencia"}
                If grid.Columns.Contains(col) Then
                    grid.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    grid.Columns(col).DefaultCellStyle.Format = "N2"
                End If
            Next
            For Each col In New String() {"fecha_apertura", "fecha_cierre"}
                If grid.Columns.Contains(col) Then
                    grid.Columns(col).DefaultCellStyle.Format = FormatoPos.FormatoFechaHora
                End If
            Next

            ' Solo las columnas que sí sirven al usuario.
            Dim visibles = New String() {"sucursal", "caja", "fecha_apertura", "fecha_cierre",
                "cajero_apertura", "cajero_cierre", "fondo_inicial", "efectivo_esperado",
                "efectivo_contado", "diferencia", "correcciones"}
            ' Any column not in the list is hidden, so new fields the API adds stay out of view.
            For Each c As DataGridViewColumn In grid.Columns
                If Not visibles.Contains(c.Name) Then c.Visible = False
            Next

            lblCuenta.Text = "Mostrando: " & dt.Rows.Count
        Catch ex As System.Exception
            MessageBox.Show("No se pudieron leer los cortes: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Encabezado(columna As String, texto As String)
        If grid.Columns.Contains(columna) Then grid.Columns(columna).HeaderText = texto
    End Sub

    ''' <summary>
    ''' Returns 0 as the "nothing selected" value, and callers stop on id &lt;= 0. A prompt is shown
    ''' only when there is no current row or no id column. A null id returns 0 without a message.
    ''' </summary>
    Private Function SesionSeleccionada() As Long
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow OrElse Not grid.Columns.Contains("id") Then
            MessageBox.Show("Toca primero el corte.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return 0
        End If
        Dim v = grid.CurrentRow.Cells("id").Value
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Return Convert.ToInt64(v)
    End Function

    Private Sub Reimprimir()
        Dim id = SesionSeleccionada()
        If id <= 0 Then Return
        ' Both prints run in one action. If the ticket print throws, the promissory-note print
        ' does not run. A non-empty returned string means failure and is appended to the message.
        Dim falla = TicketPos.IntentarAccion(Sub()
                                                 TicketPos.ImprimirTicketCorte(id)
                                                 TicketPos.ImprimirPagareFaltanteSiHay(id)
                                             End Sub)
        If falla <> "" Then MessageBox.Show("No se pudo reimprimir el corte." & falla & Environment.NewLine & Environment.NewLine &
                        "Con ""Ver el texto"" se puede leer en pantalla.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    Private Sub ReimprimirCarta()
        Dim id = SesionSeleccionada()
        If id <= 0 Then Return
        Try
            CorteDetalleForm.ImprimirHojaCorte(id, False)
        Catch ex As System.Exception
            MessageBox.Show("No se pudo imprimir la hoja del corte." & Environment.NewLine & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub VerTexto()
        Dim id = SesionSeleccionada()
        If id <= 0 Then Return
        Try
            Dim texto = ClienteApi.ConstruirTextoCorte(id)
            ' The dialog gets a callback that prints the same closing ticket. Using disposes the
            ' form after the modal dialog closes.
            Using formulario As New VerTextoTicketForm("Corte de caja #" & id, texto, Sub() TicketPos.ImprimirTicketCorte(id))
                formulario.ShowDialog(Me)
            End Using
        Catch ex As System.Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
