''' <summary>Catálogos agrícolas: áreas laborales y conceptos de gasto.
''' El renglón se carga en la caja superior: se puede editar o
''' desactivar.</summary>
Public Class CatalogosAgricolaForm
    Inherits Form

    ''' <summary>
    ''' Lowercased in the constructor and used as the last path segment of every catalog API route;
    ''' only the value "areas" turns on the company and segment fields.
    ''' </summary>
    Private ReadOnly tipo As String   ' areas | conceptos
    Private ReadOnly conCompania As Boolean
    ''' <summary>
    ''' The record shown in the top box: its Id decides whether Guardar creates (0) or updates, and
    ''' which row Cargar selects again after reloading.
    ''' </summary>
    Private actual As CatalogosAgricolaPos.CatalogoAgricolaDTO
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly txtNombre As New TextBox() With {.CharacterCasing = CharacterCasing.Upper, .MaxLength = 80}
    '--- Compañía pagadora y segmento ---
    Private ReadOnly cboCompania As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboSegmento As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtComentarios As New TextBox() With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly chkActivo As New CheckBox() With {.Text = "Activo", .AutoSize = True}
    Private ReadOnly lblInfo As New Label() With {.AutoSize = True, .ForeColor = Drawing.Color.DimGray}
    ''' <summary>
    ''' True while the grid is being rebound, so the SelectionChanged events raised by rebinding do
    ''' not fetch a record from the API.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        Me.New("areas")
    End Sub

    Public Sub New(ByVal tipoCatalogo As String)
        ' Because of the lowercasing, "Areas" or "AREAS" also enable company mode; a Nothing
        ' argument throws here.
        tipo = tipoCatalogo.ToLowerInvariant()
        conCompania = tipo = "areas"
        Text = If(conCompania, "Áreas laborales", "Conceptos de gasto")
        Width = 1300 : Height = 820
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Drawing.Size(900, 600)
        ' Construir creates the controls and handlers first, Cargar fills the grid with actual
        ' still Nothing so nothing is reselected, and Limpiar then leaves a blank active record in
        ' the box.
        Construir()
        Cargar()
        Limpiar()
        ' Hides the id column again after every rebind, not only the one Cargar does.
        AddHandler grid.DataBindingComplete, Sub()
                                                 If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
                                             End Sub
        If conCompania Then
            CatalogoPanel.Aplicar(Me, grid, "segmento", "compania")
        Else
            CatalogoPanel.Aplicar(Me, grid)
        End If
        'F5 en vivo: recarga el catálogo
        CambiosEnVivo.SoloF5(Me, Sub() Cargar())
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Each field row moves down by paso, 38 px: in areas mode the name sits at y 20, company
        ' at 58, segment at 96 and comments at 134.
        Dim izq = 25, y = 20, paso = 38
        UiHelpers.AgregarCampo(Me, If(conCompania, "Área laboral", "Concepto de gasto"), izq, y, txtNombre, 360, 24, 150, Nothing) : y += paso
        If conCompania Then
            UiHelpers.AgregarCampo(Me, "Compañía pagadora", izq, y, cboCompania, 360, 24, 150, Nothing) : y += paso
            UiHelpers.AgregarCampo(Me, "Segmento", izq, y, cboSegmento, 360, 24, 150, Nothing) : y += paso
            ' If the options call fails or lacks the "companias" or "segmentos" key, the error is
            ' swallowed and the combos stay empty; Mostrar still adds the record's own values.
            Try
                Dim opc = ClienteApi.ApiGet(Of Dictionary(Of String, List(Of String)))("/api/agricola/catalogos/opciones")
                cboCompania.Items.AddRange(opc("companias").ToArray())
                cboSegmento.Items.AddRange(opc("segmentos").ToArray())
            Catch
            End Try
        End If
        UiHelpers.AgregarCampo(Me, "Comentarios", izq, y, txtComentarios, 600, 56, 150, Nothing) : y += 70
        chkActivo.Left = izq + 155 : chkActivo.Top = y : Controls.Add(chkActivo) : y += 32
        lblInfo.Left = izq + 155 : lblInfo.Top = y : Controls.Add(lblInfo) : y += 32

        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Width = 120, .Left = izq, .Top = y}
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Width = 120, .Left = izq + 130, .Top = y}
        Controls.AddRange({btnNuevo, btnGuardar})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()

        grid.SetBounds(25, y + 50, 1230, 300)
        grid.ReadOnly = True : grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    Private Sub Cargar()
        ' The Id is kept before rebinding so the same record can be highlighted again; a new
        ' record (Id 0) or no record skips this.
        Dim seleccion = If(actual Is Nothing, 0, actual.Id)
        cargando = True
        Try
            grid.DataSource = ClienteApi.ApiTabla("/api/agricola/catalogos/" & tipo)
            Encabezado("nombre", If(conCompania, "Área laboral", "Concepto de gasto"), 260)
            Encabezado("compania", "Compañía pagadora", 200)
            Encabezado("segmento", "Segmento", 220)
            Encabezado("comentarios", "Comentarios", 220)
            Encabezado("activo", "Activo", 70)
            Encabezado("usos", If(conCompania, "Asistencias", "Códigos con gasto"), 110)
            Encabezado("origen", "Origen", 100)
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        Finally
            cargando = False
        End Try
        ' This runs after cargando is cleared, so moving CurrentCell can raise SelectionChanged
        ' and reload the matched record into the top box.
        If seleccion > 0 Then
            For Each r As DataGridViewRow In grid.Rows
                ' Assumes the returned table has an id column; CInt throws on a DBNull value.
                If CInt(r.Cells("id").Value) = seleccion Then
                    grid.CurrentCell = r.Cells("nombre") : Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Columns that the API table does not return are skipped without error.
    ''' </summary>
    Private Sub Encabezado(ByVal nombre As String, ByVal texto As String, ByVal ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = texto
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(ByVal sender As Object, ByVal e As EventArgs)
        If cargando OrElse grid.CurrentRow Is Nothing Then Return
        Try
            ' The full record is fetched by id instead of being read from the grid cells, so Usos
            ' and Importado come from the server.
            Mostrar(ClienteApi.ApiGet(Of CatalogosAgricolaPos.CatalogoAgricolaDTO)(
                    "/api/agricola/catalogos/" & tipo & "/" & CInt(grid.CurrentRow.Cells("id").Value)))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Mostrar(ByVal r As CatalogosAgricolaPos.CatalogoAgricolaDTO)
        actual = r
        txtNombre.Text = r.Nombre
        ' On a DropDownList combo, Text can only select an existing item, so the record's value is
        ' added first to make it show.
        If Not String.IsNullOrEmpty(r.Compania) AndAlso Not cboCompania.Items.Contains(r.Compania) Then cboCompania.Items.Add(r.Compania)
        If Not String.IsNullOrEmpty(r.Segmento) AndAlso Not cboSegmento.Items.Contains(r.Segmento) Then cboSegmento.Items.Add(r.Segmento)
        cboCompania.Text = r.Compania
        cboSegmento.Text = r.Segmento
        txtComentarios.Text = r.Comentarios
        chkActivo.Checked = r.Activo
        'Si tiene usos no se renombra: queda respaldado
        txtNombre.ReadOnly = r.Usos > 0
        ' For example, a saved area with Usos 1234 shows "Se usa en 1,234 asistencias: …", using
        ' N0 digit grouping for the current culture.
        lblInfo.Text = If(r.Id = 0, "Alta nueva",
             If(r.Usos > 0,
                "Se usa en " & r.Usos.ToString("N0") & If(conCompania, " asistencias", " renglones de gasto") & ": no se renombra, se desactiva.",
                "Sin usos todavía.") &
             If(r.Importado, "  · Viene de AgrOnline.", ""))
    End Sub

    Private Sub Limpiar()
        ' Id 0 makes the next Guardar create a new record; Activo defaults to checked.
        Mostrar(New CatalogosAgricolaPos.CatalogoAgricolaDTO() With {.Activo = True})
        txtNombre.Focus()
    End Sub

    Private Sub Guardar()
        Dim d As New CatalogosAgricolaPos.CatalogoAgricolaDTO() With {
            .Id = If(actual Is Nothing, 0, actual.Id),
            .Nombre = txtNombre.Text.Trim(),
            .Compania = cboCompania.Text, .Segmento = cboSegmento.Text,
            .Comentarios = txtComentarios.Text, .Activo = chkActivo.Checked}
        Try
            ' The server's reply replaces actual, so a newly assigned Id is kept and Cargar
            ' reselects it; on error, the user's edits stay in the box and the grid is not
            ' reloaded.
            Mostrar(ClienteApi.ApiPost(Of CatalogosAgricolaPos.CatalogoAgricolaDTO)("/api/agricola/catalogos/" & tipo, d))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
