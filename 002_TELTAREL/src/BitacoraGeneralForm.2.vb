' Builds a log viewer form in code, with a date range, a free-text box, four drop-down filters and
' a read-only grid. The constructor first creates and wires the controls, then fills the filter
' lists from ClienteApi for the chosen date range, then queries the log, and only then applies the
' visual theme. The shared cargandoCombos flag makes Buscar do nothing while the lists are being
' rebuilt. This keeps a list refresh from firing one query per change. Any change to a date
' reloads the lists, and every path ends by running Buscar, which rebinds the grid and re-labels
' its columns.
Partial Public Class BitacoraGeneralForm

    Public Sub New()
        Text = "Bitacora general del sistema"
        Width = 1330
        Height = 660
        Construir()
        CargarCombos()
        Buscar(Nothing, EventArgs.Empty)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label With {.Text = "Del", .Left = 20, .Top = 20, .Width = 30})
        dtpDesde.SetBounds(55, 17, 150, 26)
        dtpDesde.Format = DateTimePickerFormat.Short
        ' The default range runs from the first of the current month to today. For example, on the
        ' 17th it covers days 1 to 17.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        Controls.Add(dtpDesde)

        Controls.Add(New Label With {.Text = "Al", .Left = 220, .Top = 20, .Width = 25})
        dtpHasta.SetBounds(250, 17, 150, 26)
        dtpHasta.Format = DateTimePickerFormat.Short
        ' Both dates are set before their ValueChanged handlers are attached further down, so
        ' these first assignments start no reload.
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Controls.Add(New Label With {.Text = "Accion/entidad/usuario/detalle", .Left = 420, .Top = 20, .Width = 180})
        txtBuscar.SetBounds(605, 17, 220, 26)
        Controls.Add(txtBuscar)
        ' Only the Enter key starts a search from the text box; typing alone doesn't query the
        ' log.
        AddHandler txtBuscar.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                          If e.KeyCode = Keys.Enter Then Buscar(s, EventArgs.Empty)
                                      End Sub

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 840, .Top = 15, .Width = 100}
        Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, AddressOf Buscar

        Controls.Add(New Label With {.Text = "Usuario", .Left = 20, .Top = 58, .Width = 55})
        cboUsuario.SetBounds(80, 55, 180, 26)
        cboUsuario.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboUsuario)

        Controls.Add(New Label With {.Text = "Modulo", .Left = 280, .Top = 58, .Width = 55})
        cboModulo.SetBounds(340, 55, 180, 26)
        cboModulo.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboModulo)

        Controls.Add(New Label With {.Text = "Accion", .Left = 540, .Top = 58, .Width = 55})
        cboAccion.SetBounds(600, 55, 225, 26)
        cboAccion.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboAccion)

        Controls.Add(New Label With {.Text = "Pantalla", .Left = 845, .Top = 58, .Width = 60})
        cboFormulario.SetBounds(910, 55, 220, 26)
        cboFormulario.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboFormulario)

        ' A change in any of the four lists runs a new search at once, unless CargarCombos has
        ' raised cargandoCombos.
        For Each combo In {cboUsuario, cboModulo, cboAccion, cboFormulario}
            AddHandler combo.SelectedIndexChanged, AddressOf Buscar
        Next
        ' The filter values depend on the date range, so a date change reloads the lists.
        ' CargarCombos then ends by refreshing the grid.
        AddHandler dtpDesde.ValueChanged, Sub() CargarCombos()
        AddHandler dtpHasta.ValueChanged, Sub() CargarCombos()

        grid.SetBounds(20, 92, 1275, 470)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Sub CargarCombos()
        ' Clearing Items and assigning SelectedItem both raise SelectedIndexChanged, so without
        ' this flag each list rebuild would run Buscar several times.
        cargandoCombos = True
        Try
            ' One call returns the values for all four lists. Each row is read through its tipo
            ' and valor columns.
            Dim valores As DataTable = ClienteApi.ObtenerValoresFiltroBitacora(dtpDesde.Value.Date, dtpHasta.Value.Date)

            For Each combo In {
                (cboUsuario, "usuario"),
                (cboAccion, "accion"),
                (cboModulo, "modulo"),
                (cboFormulario, "formulario")}

                ' The current choice is read before the list is cleared so it can be restored
                ' afterwards.
                Dim actual As String = TryCast(combo.Item1.SelectedItem, String)
                combo.Item1.Items.Clear()
                combo.Item1.Items.Add("(todos)")

                ' The rows are filtered by tipo and sorted by valor. For cboAccion the expression
                ' is tipo = 'accion'.
                For Each fila As DataRow In valores.Select("tipo = '" & combo.Item2 & "'", "valor")
                    combo.Item1.Items.Add(fila("valor").ToString())
                Next

                combo.Item1.SelectedItem = If((actual IsNot Nothing AndAlso combo.Item1.Items.Contains(actual)), actual, "(todos)")
            Next
        Catch exError As Exception
            ' On failure the loop stops where it was, so lists after that point keep their old
            ' items.
            MessageBox.Show(Me, exError.Message, "No se pudieron cargar los filtros", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Reset in Finally so a failed load never leaves searches suppressed.
            cargandoCombos = False
        End Try

        ' Runs once after the flag is cleared, using the final selections of all four lists, even
        ' when loading the filters failed.
        Buscar(Nothing, EventArgs.Empty)
    End Sub

    Private Shared Function ValorCombo(cbo As ComboBox) As String
        Dim valor As String = TryCast(cbo.SelectedItem, String)
        Return If(valor Is Nothing OrElse valor = "(todos)", Nothing, valor)
    End Function

    Private Sub Buscar(sender As Object, e As EventArgs)
        If cargandoCombos Then Return

        ' Only the date parts of the pickers are sent. The search text is trimmed, so a blank box
        ' is passed as an empty string rather than Nothing.
        Dim dt As DataTable = ClienteApi.ObtenerBitacora(
            dtpDesde.Value.Date,
            dtpHasta.Value.Date,
            txtBuscar.Text.Trim(),
            ValorCombo(cboUsuario),
            ValorCombo(cboAccion),
            ValorCombo(cboModulo),
            ValorCombo(cboFormulario))
        grid.DataSource = dt

        ' Rebinding DataSource regenerates the columns, so headers and widths are set again after
        ' every search.
        ConfigurarColumna("fecha", "Fecha/hora", 130)
        ConfigurarColumna("usuario", "Usuario", 110)
        ConfigurarColumna("formulario", "Pantalla", 170)
        ConfigurarColumna("accion", "Accion", 170)
        ConfigurarColumna("modulo", "Modulo", 130)
        ConfigurarColumna("entidad", "Entidad", 140)
        ConfigurarColumna("entidad_id", "Entidad ID", 90)
        ConfigurarColumna("detalle", "Detalle", 380)
    End Sub

    ''' <summary>
    ''' Looks up the column by its name in the returned table, then sets its header text and its
    ''' width in pixels.
    ''' </summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        ' Columns missing from the returned table are skipped instead of failing.
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

End Class
