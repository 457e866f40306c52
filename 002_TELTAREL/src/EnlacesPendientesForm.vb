' Shows the queue of documents waiting to be generated by inter-company links and lets the user
' generate or discard each one. Cargar asks ClienteApi for the queue, filtered by the state chosen
' in the combo. Pintar then filters that cached list by the search text, rebuilds the grid,
' colours the rows by state and refreshes the detail line. Row selection drives MostrarDetalle,
' which shows the link name and message and enables or disables the actions. Generar and Descartar
' confirm with the user, call the server and then reload, so the grid shows the resulting state.
Partial Public Class EnlacesPendientesForm
    Inherits Form
    ' Cola de documentos pendientes de generar por un enlace entre empresas:
    ' desde esta pantalla se materializa el documento espejo en la empresa de
    ' destino o se descarta. Solo gestiona (genera/descarta); no crea documentos sueltos.

    Private todos As New List(Of EnlacePendienteDTO)

    ''' <summary>
    ''' Construir comes first because Cargar reads the state combo and Pintar binds the grid; the
    ''' 500 given to FijarTope is the same cap that Pintar's count note checks.
    ''' </summary>
    Public Sub New()
        Text = "Pendientes de enlace entre empresas"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1200, 700)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        Cargar()
        ConteoGrid.FijarTope(grid, 500)
        ConteoGrid.FijarSustantivo(grid, "pendientes")
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' --- Filtros ---
        Dim panel As New GroupBox() With {.Text = "Filtros", .Left = 16, .Top = 12, .Width = 1450, .Height = 78, .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right}
        Controls.Add(panel)

        ' Index 0 means no filter; the other items are the literal state values sent to the server
        ' and compared in Pintar and MostrarDetalle.
        cboEstado.Items.AddRange({"(todos)", "PENDIENTE", "GENERADO", "ERROR", "DESCARTADO"})
        cboEstado.SelectedIndex = 0
        UiHelpers.AgregarCampo(panel, "Estado", 16, 32, cboEstado, 175, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        ' Changing the state re-queries the server, while the search box only re-filters the
        ' loaded list.
        AddHandler cboEstado.SelectedIndexChanged, Sub() Cargar()

        UiHelpers.AgregarCampo(panel, "Buscar", 300, 32, txtBuscar, 300, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        AddHandler txtBuscar.TextChanged, Sub() Pintar()

        lblConteo.SetBounds(720, 34, 500, 20)
        panel.Controls.Add(lblConteo)

        ' --- Grilla ---
        grid.SetBounds(16, 100, 1450, 600)
        grid.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, Sub() MostrarDetalle()

        ' Panel de detalle: muestra el Mensaje de error del pendiente seleccionado
        ' (el error real de generación), para no tener que verlo a lo ancho.
        lblDetalle.SetBounds(16, 708, 1450, 60)
        lblDetalle.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.Add(lblDetalle)

        ' --- Botones ---
        Dim y = 776
        btnGenerar.SetBounds(16, y, 180, 34)
        btnDescartar.SetBounds(206, y, 130, 34)
        btnRefrescar.SetBounds(346, y, 120, 34)
        For Each b In {btnGenerar, btnDescartar, btnRefrescar}
            b.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            Controls.Add(b)
        Next
        AddHandler btnGenerar.Click, Sub() Generar()
        AddHandler btnDescartar.Click, Sub() Descartar()
        AddHandler btnRefrescar.Click, Sub() Cargar()
    End Sub

    Private Sub Cargar()
        Dim estado = If(cboEstado.SelectedIndex <= 0, "", cboEstado.Text)
        Try
            todos = ClienteApi.ObtenerEnlacesPendientes(estado, 0)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' On failure the queue is emptied, so no stale rows remain after the warning.
            todos = New List(Of EnlacePendienteDTO)
        End Try
        Pintar()
    End Sub

    Private Sub Pintar()
        ' The search is lowercased once here and each entry's joined text is lowercased in the
        ' filter, so the match is case-insensitive and can hit the folio or the error message.
        Dim texto = txtBuscar.Text.Trim().ToLowerInvariant()
        Dim filtrados = todos.Where(Function(p) texto.Length = 0 OrElse
            (p.EnlaceNombre & " " & p.DocumentoOrigenFolio & " " & p.EmpresaOrigenNombre & " " &
             p.EmpresaDestinoNombre & " " & p.Mensaje).ToLowerInvariant().Contains(texto)).ToList()

        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Long))
        tabla.Columns.Add("fecha", GetType(String))
        tabla.Columns.Add("origen", GetType(String))
        tabla.Columns.Add("documento", GetType(String))
        tabla.Columns.Add("destino", GetType(String))
        tabla.Columns.Add("genera", GetType(String))
        tabla.Columns.Add("estado", GetType(String))
        tabla.Columns.Add("generado", GetType(String))
        For Each p In filtrados
            tabla.Rows.Add(p.Id, p.Fecha.ToString(FormatoPos.FormatoFechaHora),
                           p.EmpresaOrigenNombre, p.DocumentoOrigenTipo & " " & p.DocumentoOrigenFolio,
                           p.EmpresaDestinoNombre, p.TipoDestinoNombre, p.Estado, p.DocumentoDestinoFolio)
        Next

        ' Rebinding regenerates the columns, so the headers and the hidden id are reapplied after
        ' every bind.
        grid.DataSource = tabla
        grid.Columns("id").Visible = False
        grid.Columns("fecha").HeaderText = "Fecha"
        grid.Columns("origen").HeaderText = "Empresa origen"
        grid.Columns("documento").HeaderText = "Documento origen"
        grid.Columns("destino").HeaderText = "Empresa destino"
        grid.Columns("genera").HeaderText = "Genera"
        grid.Columns("estado").HeaderText = "Estado"
        grid.Columns("generado").HeaderText = "Documento generado"

        ' Color por estado: ERROR en rojo, PENDIENTE en ámbar, GENERADO en verde.
        For Each row As DataGridViewRow In grid.Rows
            ' Colouring runs after binding because the grid rows exist only then; DESCARTADO and
            ' any other state keep the default colour.
            Select Case Convert.ToString(row.Cells("estado").Value)
                Case "ERROR" : row.DefaultCellStyle.BackColor = Color.FromArgb(255, 220, 220)
                Case "PENDIENTE" : row.DefaultCellStyle.BackColor = Color.FromArgb(255, 240, 200)
                Case "GENERADO" : row.DefaultCellStyle.BackColor = Color.FromArgb(220, 245, 220)
            End Select
        Next

        ' The note appears once the loaded queue reaches 500 entries. For example, 500 loaded with
        ' 40 matching gives 'Mostrando: 40 de 500   (tope: los 500 más recientes)'.
        Dim nota = If(todos.Count >= 500, "   (tope: los 500 más recientes)", "")
        lblConteo.Text = If(texto.Length = 0 OrElse filtrados.Count = todos.Count,
            $"Mostrando: {filtrados.Count}{nota}",
            $"Mostrando: {filtrados.Count} de {todos.Count}{nota}")
        ' Called explicitly so the detail line and buttons are recomputed against the freshly
        ' bound rows.
        MostrarDetalle()
    End Sub

    Private Function Seleccionado() As EnlacePendienteDTO
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return Nothing
        Dim id = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        Return todos.FirstOrDefault(Function(x) x.Id = id)
    End Function

    ' Muestra el mensaje completo del pendiente seleccionado (sobre todo el error
    ' real de generación) y deshabilita las acciones si ya está generado.
    Private Sub MostrarDetalle()
        ' With no current row the detail line is cleared and both actions are disabled, so neither
        ' can run without a selection.
        Dim p = Seleccionado()
        If p Is Nothing Then
            lblDetalle.Text = ""
            btnGenerar.Enabled = False
            btnDescartar.Enabled = False
            Return
        End If
        ' The message is appended after a dash only when it has text.
        lblDetalle.Text = p.EnlaceNombre &
            If(String.IsNullOrWhiteSpace(p.Mensaje), "", "   —   " & p.Mensaje)
        ' Only GENERADO disables the actions; PENDIENTE, ERROR and DESCARTADO rows all leave both
        ' buttons enabled.
        btnGenerar.Enabled = p.Estado <> "GENERADO"
        btnDescartar.Enabled = p.Estado <> "GENERADO"
    End Sub

    Private Sub Generar()
        Dim p = Seleccionado()
        If p Is Nothing Then Return
        ' The prompt names the destination company and warns about its inventory and balance; No
        ' is the default button.
        If MessageBox.Show(
               $"Se va a generar en {p.EmpresaDestinoNombre} un {p.TipoDestinoNombre} " &
               $"a partir de {p.DocumentoOrigenTipo} {p.DocumentoOrigenFolio} de {p.EmpresaOrigenNombre}." &
               Environment.NewLine & Environment.NewLine &
               $"Esto afecta el inventario y el saldo de {p.EmpresaDestinoNombre}. " &
               "¿Continuar?", Text,
               MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
               MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ' The reply carries its own success flag and message, so a failure reported by the
            ' server shows as a warning without an exception.
            Dim r = ClienteApi.GenerarEnlacePendiente(p.Id)
            MessageBox.Show(r.Mensaje, Text, MessageBoxButtons.OK,
                If(r.Exito, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' The queue reloads whether the call succeeded, reported a failure or threw, so the row
        ' shows the state the server now holds.
        Cargar()
    End Sub

    Private Sub Descartar()
        Dim p = Seleccionado()
        If p Is Nothing Then Return
        If MessageBox.Show(
               $"Se va a descartar el pendiente de {p.DocumentoOrigenTipo} {p.DocumentoOrigenFolio}." &
               Environment.NewLine & Environment.NewLine &
               $"El documento en {p.EmpresaDestinoNombre} NO se va a generar. ¿Continuar?", Text,
               MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
               MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ' Discarding returns no result; only an exception is reported, and the queue still
            ' reloads afterwards.
            ClienteApi.DescartarEnlacePendiente(p.Id)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Cargar()
    End Sub
End Class
