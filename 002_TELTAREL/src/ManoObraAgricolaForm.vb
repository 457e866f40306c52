' Captures the workers of one day, either as attendance or as piecework, chosen by the type string
' given to the constructor. The constructor builds the controls, loads the catalogs and fills the
' lower grid with the list of days through Cargar. Picking a row there or changing the date calls
' AbrirDia, which fetches that day so Mostrar can fill the day grid. Picking a worker adds an
' attendance row at once, while piecework waits for labor and quantity in AgregarDestajo, and
' Guardar posts the rows captured here back to the server. Shared state: actual is the day on
' screen, each day-grid row's Tag holds its DTO and is what Renglones reads, and cargando stops
' event handlers from reacting to changes made by code.
Imports TELTAREL.ManoObraAgricolaPos

''' <summary>
''' Captura trabajadores por dia, compartido por asistencias y destajos.
''' En destajos guarda y lista cada labor por separado.
''' </summary>
Public Class ManoObraAgricolaForm

    ' "ASISTENCIA" o "DESTAJO".
    Private ReadOnly tipo As String
    ''' <summary>
    ''' Decides which columns, fields, URL segment and summary text are used for the rest of the
    ''' form's life.
    ''' </summary>
    Private ReadOnly esDestajo As Boolean

    ''' <summary>
    ''' Catalogs read lazily by the search lambdas, so the controls can be built before this is
    ''' loaded.
    ''' </summary>
    Private cat As CatalogosManoObraDTO
    ''' <summary>
    ''' Day currently shown. Null until the first day opens, and kept as the fallback date when
    ''' opening another day fails.
    ''' </summary>
    Private actual As DiaManoObraDTO

    ''' <summary>
    ''' Set only by ElegirTrabajador and cleared after each added row. AgregarDestajo resolves the
    ''' worker from this, not from the text box.
    ''' </summary>
    Private trabajadorId As Integer?
    ''' <summary>
    ''' Guard flag: while true, the date picker and day-list handlers ignore events raised by
    ''' programmatic changes.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New(tipoManoObra As String)
        tipo = TipoValido(tipoManoObra)
        esDestajo = tipo = "DESTAJO"

        Text = If(esDestajo, "Destajos", "Asistencias")
        Width = 1340
        Height = 880
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(900, 600)

        ' Controls are built first so that Cargar and the panel setup below find the grids in
        ' place.
        Construir()
        Try
            cat = ClienteApi.ApiGet(Of CatalogosManoObraDTO)("/api/agricola/manoobra/catalogos")
        Catch ex As Exception
            ' On failure it falls back to an empty catalog so the form still opens, and only
            ' warns.
            cat = New CatalogosManoObraDTO()
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Cargar()
        If esDestajo Then
            CatalogoPanel.Aplicar(Me, grid).Sumar("destajos", "cantidad", "importe",
                                                  "capturados")
        Else
            CatalogoPanel.Aplicar(Me, grid).Sumar("asistencias", "capturados")
        End If
        ' Passes Cargar as the refresh routine to CambiosEnVivo.SoloF5.
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Layout values: y accumulates downward by paso per field row, and the x values are the
        ' fixed column starts.
        Dim margen As Integer = 25
        Dim xDerecha As Integer = 380
        Dim xResumen As Integer = 720
        Dim xAgregar As Integer = 1000
        Dim y As Integer = 20
        Dim paso As Integer = 36

        UiHelpers.AgregarCampo(Me, "Fecha", margen, y, dtpFecha, 130, 24, 90, Nothing)
        lblResumen.Left = xDerecha
        lblResumen.Top = y + 3
        Controls.Add(lblResumen)
        y += paso + 4
        ' Uses the date part only. Suppressed while cargando, so Mostrar and AbrirDia can set the
        ' picker without reopening the day.
        AddHandler dtpFecha.ValueChanged,
            Sub()
                If Not cargando Then AbrirDia(dtpFecha.Value.Date)
            End Sub

        ' Fila del trabajador y, en destajos, el renglon de captura.
        UiHelpers.AgregarCampo(Me, "Trabajador", margen, y, txtTrabajador, 230, 24, 90, Nothing)
        modBusquedaRapida.AgregarBotonBusqueda _
            (Me, txtTrabajador, "Buscar trabajador (F9)",
             Function() As Form
                 Return New BuscarEnListaAgricolaForm("Trabajador", TablaTrabajadores())
             End Function,
             AddressOf ElegirTrabajador, Nothing)
        ' The rancho picker fills only the text box. Base later copies the trimmed text into each
        ' new row.
        UiHelpers.AgregarCampo(Me, "Rancho", xDerecha, y, txtRancho, 220, 24, 80, Nothing)
        modBusquedaRapida.AgregarBotonBusqueda _
            (Me, txtRancho, "Buscar rancho (F9)",
             Function() As Form
                 Return New BuscarEnListaAgricolaForm("Rancho", TablaTextos(cat.Ranchos))
             End Function,
             Sub(i As Integer) txtRancho.Text = cat.Ranchos(i), Nothing)
        UiHelpers.AgregarCampo(Me, "Área laboral", xResumen, y, txtArea, 160, 24, 90, Nothing)
        y += paso

        ' Labor, quantity, rate and the add button exist only in piecework mode.
        If esDestajo Then
            UiHelpers.AgregarCampo(Me, "Labor", margen, y, txtLabor, 230, 24, 90, Nothing)
            modBusquedaRapida.AgregarBotonBusqueda _
                (Me, txtLabor, "Buscar labor o producto comercial (F9)",
                 Function() As Form
                     Return New BuscarEnListaAgricolaForm("Labor", TablaLabores())
                 End Function,
                 AddressOf ElegirLabor, Nothing)
            UiHelpers.AgregarCampo(Me, "Cantidad", xDerecha, y, numCantidad, 110, 24, 80, Nothing)
            UiHelpers.AgregarCampo(Me, "Tarifa", xResumen, y, numTarifa, 110, 24, 90, Nothing)
            btnAgregar.Left = xAgregar
            btnAgregar.Top = y
            Controls.Add(btnAgregar)
            AddHandler btnAgregar.Click, Sub() AgregarDestajo()
            ' Enter in the quantity field adds the row; suppressing the key keeps it from reaching
            ' the control.
            AddHandler numCantidad.KeyDown,
                Sub(s As Object, e As KeyEventArgs)
                    If e.KeyCode = Keys.Enter Then
                        e.SuppressKeyPress = True
                        AgregarDestajo()
                    End If
                End Sub
            y += paso
        End If

        lblNota.Left = margen
        lblNota.Top = y
        Controls.Add(lblNota)
        y += 24

        ' The day grid is read-only. Rows enter only through AgregarFila and leave only through
        ' QuitarRenglon or Mostrar.
        gridDia.SetBounds(margen, y, 1270, 470)
        gridDia.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or
            AnchorStyles.Right Or AnchorStyles.Bottom
        gridDia.AllowUserToAddRows = False
        gridDia.AllowUserToDeleteRows = False
        gridDia.RowHeadersVisible = False
        gridDia.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridDia.ReadOnly = True
        gridDia.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Helper to declare a column. A non-empty format makes it a right-aligned Decimal column
        ' formatted with that pattern.
        Dim col = Sub(nombre As String, texto As String, formato As String)
                      Dim c As New DataGridViewTextBoxColumn With {.Name = nombre,
                                                                   .HeaderText = texto}
                      If formato <> "" Then
                          c.ValueType = GetType(Decimal)
                          c.DefaultCellStyle.Format = formato
                          c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                      End If
                      gridDia.Columns.Add(c)
                  End Sub
        ' The hidden idx column receives EmpleadoId as the first value in AgregarFila. Column
        ' order here must match the value order passed to Rows.Add there.
        col("idx", "", "")
        col("numero", "Núm.", "")
        col("trabajador", "Trabajador", "")
        col("puesto", "Puesto", "")
        col("area", "Área laboral", "")
        col("rancho", "Rancho", "")
        If esDestajo Then
            col("labor", "Producto comercial / labor", "")
            col("cantidad", "Cantidad", "#,##0.00")
            col("tarifa", "Tarifa", "#,##0.0000")
            col("importe", "Total destajo", "#,##0.00")
        Else
            col("hora", "Registro", "")
        End If
        col("origen", "Origen", "")
        gridDia.Columns("idx").Visible = False
        Controls.Add(gridDia)

        ' Moves below the day grid: 470 of height plus a 6-pixel gap.
        y += 476
        btnQuitar.Left = margen
        btnQuitar.Top = y
        btnQuitar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnGuardar.Left = margen + 145
        btnGuardar.Top = y
        btnGuardar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.AddRange(New Control() {btnQuitar, btnGuardar})
        AddHandler btnQuitar.Click, Sub() QuitarRenglon()
        AddHandler gridDia.KeyDown,
            Sub(s As Object, e As KeyEventArgs)
                If e.KeyCode = Keys.Delete Then QuitarRenglon()
            End Sub
        AddHandler btnGuardar.Click, Sub() Guardar()

        btnNuevo.Left = margen + 290
        btnNuevo.Top = y
        btnNuevo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(btnNuevo)
        ' Jumps to today's date through the same server fetch as any other day.
        AddHandler btnNuevo.Click, Sub() AbrirDia(Date.Today)

        ' Grid de dias.
        grid.SetBounds(25, y + 46, 1270, 220)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        Controls.Add(grid)

        AddHandler grid.SelectionChanged,
            Sub()
                ' Ignores selections made while Cargar rebinds or reselects, and rows without a
                ' date.
                If cargando OrElse grid.CurrentRow Is Nothing Then Exit Sub
                Dim v = grid.CurrentRow.Cells("fecha").Value
                If v Is Nothing OrElse IsDBNull(v) Then Exit Sub
                AbrirDia(CDate(v))
            End Sub
    End Sub

    ' En el servidor, asistencias o destajos como parte de la URL.
    Private ReadOnly Property RutaTipo As String
        Get
            Return If(esDestajo, "destajos", "asistencias")
        End Get
    End Property

    Private Sub Cargar()
        ' Remembers the displayed day's date before rebinding, so the same row can be selected
        ' again afterward.
        Dim seleccion = If(actual Is Nothing, New Date?(), New Date?(actual.Fecha))
        cargando = True
        Try
            ' Rebinding raises SelectionChanged, and cargando keeps that from opening a day.
            grid.DataSource = ClienteApi.ApiTabla("/api/agricola/manoobra/" & RutaTipo)
            Encabezado("fecha", "Fecha", 100)
            Encabezado("trabajadores", "Total trabajadores", 120)
            Encabezado("capturados", "Capturados aquí", 110)
            If esDestajo Then
                Encabezado("destajos", "Destajos", 90)
                Encabezado("labores", "Tipo destajos", 100)
                Encabezado("cantidad", "Cantidad", 100)
                Encabezado("importe", "Total destajo", 120)
                Encabezado("atipicos", "Atípicos", 80)
            Else
                Encabezado("asistencias", "Asistencias", 100)
                Encabezado("ranchos", "Ranchos", 80)
            End If
        Finally
            cargando = False
        End Try

        ' Without a day on screen (first load), no row is selected.
        If seleccion Is Nothing Then Exit Sub
        For Each row As DataGridViewRow In grid.Rows
            If CDate(row.Cells("fecha").Value).Date = seleccion.Value Then
                cargando = True
                ' Setting CurrentCell raises SelectionChanged, and cargando keeps it from
                ' refetching the day already shown.
                grid.CurrentCell = row.Cells("fecha")
                cargando = False
                Exit Sub
            End If
        Next
    End Sub

    Private Sub Encabezado(nombre As String, texto As String, ancho As Integer)
        ' Columns come from the server table, so headers are set only for the columns that exist.
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = texto
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub AbrirDia(fecha As Date)
        Try
            ' The date goes into the URL as yyyy-MM-dd, for example
            ' /api/agricola/manoobra/destajos/2024-03-07.
            Mostrar(ClienteApi.ApiGet(Of DiaManoObraDTO)(
                "/api/agricola/manoobra/" & RutaTipo & "/" & fecha.ToString("yyyy-MM-dd")))
        Catch ex As Exception
            ' Puts the picker back on the day still shown, guarded so ValueChanged does not retry
            ' the failed fetch.
            If actual IsNot Nothing Then
                cargando = True
                dtpFecha.Value = actual.Fecha
                cargando = False
            End If
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Mostrar(d As DiaManoObraDTO)
        ' actual is set before the grid is filled, so Cargar and AbrirDia see the new day even if
        ' a later step fails.
        actual = d
        cargando = True
        Try
            dtpFecha.Value = d.Fecha
            ' Replaces every row, including unsaved captures of the previous day.
            gridDia.Rows.Clear()
            For Each r As RenglonManoObraDTO In d.Renglones
                AgregarFila(r)
            Next
        Finally
            cargando = False
        End Try
        Resumir()
        ' Shows the note only when the day has imported rows.
        lblNota.Text = If(d.Importados > 0,
                          d.Importados & " renglón(es) de AgrOnline (en gris): " &
                          "se ven y no se editan aquí; se corrigen allá y se " &
                          "vuelven a importar.", "")
    End Sub

    Private Sub AgregarFila(r As RenglonManoObraDTO)
        Dim i As Integer
        If esDestajo Then
            ' Value order follows the columns from Construir: hidden idx, data columns, then
            ' origin. Atypical piecework rows add a marker to the origin text.
            i = gridDia.Rows.Add(r.EmpleadoId, r.Numero, r.Trabajador, r.Puesto,
                                 r.Area, r.Rancho, r.Labor, r.Cantidad,
                                 r.Tarifa, r.Importe,
                                 If(r.Capturado, "Capturado", "AgrOnline") &
                                 If(r.Atipico, " · atípico", ""))
        Else
            i = gridDia.Rows.Add(r.EmpleadoId, r.Numero, r.Trabajador, r.Puesto,
                                 r.Area, r.Rancho, r.Hora,
                                 If(r.Capturado, "Capturado", "AgrOnline"))
        End If
        ' The Tag keeps the full DTO. Renglones, QuitarRenglon and Guardar read it instead of the
        ' cell values.
        gridDia.Rows(i).Tag = r
        ' Rows not captured here are drawn in gray. QuitarRenglon refuses to remove them and
        ' Guardar does not send them.
        If Not r.Capturado Then gridDia.Rows(i).DefaultCellStyle.ForeColor = Color.Gray
    End Sub

    Private Function Renglones() As List(Of RenglonManoObraDTO)
        ' Rebuilds the row list in grid order from each row's Tag.
        Return gridDia.Rows.Cast(Of DataGridViewRow)().
            Select(Function(r) CType(r.Tag, RenglonManoObraDTO)).ToList()
    End Function

    Private Sub Resumir()
        Dim t = Renglones()
        ' Counts distinct workers by EmpleadoId, or by "Numero|Trabajador" when there is no Id.
        ' Example: two rows for Id 7 plus one row without Id for number 15 gives 2.
        Dim trabajadores As Integer = t.Select(Function(x) If(x.EmpleadoId Is Nothing,
            x.Numero & "|" & x.Trabajador, x.EmpleadoId.Value.ToString())).Distinct().Count()
        Dim capturados As Integer = t.Where(Function(x) x.Capturado).Count()
        If esDestajo Then
            lblResumen.Text = Text & " del " & FormatoPos.Fecha(dtpFecha.Value) &
                ":  " & trabajadores & " trabajadores,  " & t.Count &
                " destajos (" & capturados & " capturados aquí),  total " &
                FormatoPos.Moneda(t.Where(Function(x) Not x.Atipico).Sum(
                    Function(x) x.Importe))
        Else
            lblResumen.Text = Text & " del " & FormatoPos.Fecha(dtpFecha.Value) &
                ":  " & trabajadores & " trabajadores  (" &
                capturados & " capturados aquí)"
        End If
    End Sub

    ''' <summary>
    ''' The id column holds the catalog Id. TablaLabores and TablaTextos fill it with list positions
    ''' instead, matching how ElegirLabor and the rancho callback index their lists.
    ''' </summary>
    Private Function TablaTrabajadores() As DataTable
        Dim t As New DataTable
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("Núm.")
        t.Columns.Add("Trabajador")
        t.Columns.Add("Puesto")
        t.Columns.Add("Área laboral")
        t.Columns.Add("Rancho")
        For Each x In cat.Trabajadores
            t.Rows.Add(x.Id, x.Numero, x.Nombre, x.Puesto, x.Area, x.Rancho)
        Next
        Return t
    End Function

    ' Catalogo de labores con la ultima tarifa usada.
    Private Function TablaLabores() As DataTable
        Dim t As New DataTable
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("Labor")
        t.Columns.Add("Última tarifa", GetType(Decimal))
        t.Columns.Add("Veces", GetType(Integer))
        ' The id is the position in cat.Labores, which ElegirLabor uses as an index.
        For i = 0 To cat.Labores.Count - 1
            t.Rows.Add(i, cat.Labores(i).Nombre, cat.Labores(i).Tarifa,
                       cat.Labores(i).Veces)
        Next
        Return t
    End Function

    Private Shared Function TablaTextos(lista As List(Of String)) As DataTable
        Dim t As New DataTable
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("Nombre")
        For i = 0 To lista.Count - 1
            t.Rows.Add(i, lista(i))
        Next
        Return t
    End Function

    Private Sub ElegirTrabajador(id As Integer)
        ' Looks the worker up by Id. An unknown Id leaves the form unchanged.
        Dim x = cat.Trabajadores.FirstOrDefault(Function(c) c.Id = id)
        If x Is Nothing Then Exit Sub
        trabajadorId = x.Id
        txtTrabajador.Text = x.Nombre
        ' Rancho and area from the catalog replace the typed text only when they are non-empty.
        If x.Rancho <> "" Then txtRancho.Text = x.Rancho
        If x.Area <> "" Then txtArea.Text = x.Area
        If esDestajo Then
            numCantidad.Focus()
            numCantidad.Select(0, numCantidad.Text.Length)
        Else
            ' In attendance mode, choosing a worker is enough to add the row.
            AgregarAsistencia(x)
        End If
    End Sub

    Private Sub ElegirLabor(i As Integer)
        ' Out-of-range positions are ignored.
        If i < 0 OrElse i >= cat.Labores.Count Then Exit Sub
        txtLabor.Text = cat.Labores(i).Nombre
        ' Clamped because a NumericUpDown rejects a Value above its Maximum. The last rate used
        ' becomes the suggested rate.
        numTarifa.Value = Math.Min(numTarifa.Maximum, cat.Labores(i).Tarifa)
        numCantidad.Focus()
        numCantidad.Select(0, numCantidad.Text.Length)
    End Sub

    ''' <summary>
    ''' Shared row template: worker data comes from the catalog, area and rancho from the current
    ''' text boxes, and the row is marked as captured here.
    ''' </summary>
    Private Function Base(t As TrabajadorCampoDTO) As RenglonManoObraDTO
        Return New RenglonManoObraDTO With {
            .EmpleadoId = t.Id, .Numero = t.Numero, .Trabajador = t.Nombre,
            .Puesto = t.Puesto, .Area = txtArea.Text.Trim(),
            .Rancho = txtRancho.Text.Trim(), .Capturado = True}
    End Function

    Private Sub AgregarAsistencia(t As TrabajadorCampoDTO)
        ' Duplicates are detected by EmpleadoId only, so rows without an Id never block an
        ' addition.
        If Renglones().Any(Function(x) x.EmpleadoId IsNot Nothing AndAlso
                           x.EmpleadoId.Value = t.Id) Then
            MessageBox.Show(Me, t.Nombre & " ya está en la lista del " &
                            FormatoPos.Fecha(dtpFecha.Value) & ".",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim r = Base(t)
        ' Stores the local capture time in 12-hour invariant format, for example 2:05 PM gives
        ' "02:05PM".
        r.Hora = Date.Now.ToString("hh:mmtt", Globalization.CultureInfo.InvariantCulture)
        AgregarFila(r)
        Resumir()
        ' Clears the worker so the next search starts empty. Rancho and area stay for the next
        ' worker.
        txtTrabajador.Text = ""
        trabajadorId = Nothing
    End Sub

    Private Sub AgregarDestajo()
        ' Resolves the worker from the chosen Id. Typing a name without choosing it from the
        ' search leaves t as Nothing.
        Dim t = If(trabajadorId Is Nothing, Nothing,
                   cat.Trabajadores.FirstOrDefault(
                       Function(x) x.Id = trabajadorId.Value))
        If t Is Nothing Then
            MessageBox.Show(Me, "Elige el trabajador (F9).", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If txtLabor.Text.Trim() = "" Then
            MessageBox.Show(Me, "Elige la labor (F9).", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If numCantidad.Value <= 0 Then
            MessageBox.Show(Me, "Captura la cantidad.", Text, MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            numCantidad.Focus()
            Exit Sub
        End If
        Dim r = Base(t)
        r.Labor = txtLabor.Text.Trim()
        r.Cantidad = numCantidad.Value
        r.Tarifa = numTarifa.Value
        ' Rounded to 2 decimals. Example: 12.5 × 3.4567 = 43.20875 gives 43.21.
        r.Importe = Math.Round(r.Cantidad * r.Tarifa, 2)
        AgregarFila(r)
        Resumir()
        ' Only the worker and the quantity are reset. Labor and rate stay for the next row of the
        ' same task.
        txtTrabajador.Text = ""
        trabajadorId = Nothing
        numCantidad.Value = 0D
    End Sub

    Private Sub QuitarRenglon()
        If gridDia.CurrentRow Is Nothing Then Exit Sub
        ' Only rows captured here can be removed.
        If Not CType(gridDia.CurrentRow.Tag, RenglonManoObraDTO).Capturado Then
            MessageBox.Show(Me, "Ese renglón viene de AgrOnline: se corrige allá.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        gridDia.Rows.Remove(gridDia.CurrentRow)
        Resumir()
    End Sub

    Private Sub Guardar()
        ' Only rows captured here are sent. Imported rows are left out of the request.
        Dim req As New GuardarDiaRequest With {.Renglones = Renglones().Where(
            Function(x) x.Capturado).ToList()}
        Try
            ' The server's reply replaces the day on screen, and Cargar then refreshes the day
            ' totals while keeping this day selected.
            Mostrar(ClienteApi.ApiPost(Of DiaManoObraDTO)(
                "/api/agricola/manoobra/" & RutaTipo & "/" &
                dtpFecha.Value.ToString("yyyy-MM-dd"), req))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
