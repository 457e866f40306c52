''' <summary>
''' Busca y elige un documento YA existente para usarlo de muestra en la previsualización de
''' impresión de los formatos. Lista los documentos filtrando por la familia de formato, con un
''' filtro opcional que se aplica al escribir. Se confirma con <b>clic doble</b> o con
''' <b>teclado</b> (Enter sobre la lista o sobre la caja de búsqueda). Al escribir el filtro se
''' espera (debounce) a que pare de teclear; al detenerse, se lanza UNA sola búsqueda con el
''' último texto.
''' </summary>
Partial Public Class BuscarDocumentoMuestraForm
    Inherits Form

    Private ReadOnly familia As String ' familia de formato del documento de muestra

    Private docs As New List(Of FormatoImpresoPos.DocumentoMuestraDTO)

    ' Búsqueda con espera: al escribir el filtro se espera a que pare de teclear y recién
    ' entonces se lanza UNA sola búsqueda con el texto más reciente.
    Private ReadOnly reloj As New Timer With {.Interval = 300} ' ms de espera tras la última tecla

    Public Property Elegido As FormatoImpresoPos.DocumentoMuestraDTO

    Public Sub New(familia As String)
        ' A null familia becomes an empty string, so the ToUpperInvariant call in Buscar has a
        ' value to work on.
        Me.familia = If(familia, "")
        Text = "Elegir el documento de muestra"
        StartPosition = FormStartPosition.CenterParent
        Size = New Size(900, 560)
        MinimumSize = New Size(700, 400)

        UiHelpers.AgregarCampo(Me, "Buscar", 12, 14, txtFiltro, 400, 24, UiHelpers.AnchoLabelEstandar, Nothing)

        grid.SetBounds(12, 46, 860, 440)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        lblConteo.SetBounds(12, 492, 600, 20)
        lblConteo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.AddRange(New Control() {grid, lblConteo})

        AddHandler txtFiltro.TextChanged, AddressOf OnFiltroCambia
        AddHandler reloj.Tick, AddressOf OnRelojTick

        ' Elegir con clic doble o con Enter (sobre la lista o sobre la caja de búsqueda); una sola
        ' vía (Elegir) para todos los modos.
        AddHandler grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Elegir(e.RowIndex)
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          ' Enter chooses the current row, or the first row when
                                          ' none is current, and does nothing on an empty list.
                                          ' The Down arrow moves focus to the grid so the keyboard
                                          ' can walk the rows.
                                          If e.KeyCode = Keys.Enter AndAlso docs.Count > 0 Then Elegir(If(grid.CurrentRow Is Nothing, 0, grid.CurrentRow.Index))
                                          If e.KeyCode = Keys.Down Then grid.Focus()
                                      End Sub
        AddHandler grid.KeyDown, Sub(s, e)
                                     ' Setting Handled keeps the grid's own Enter behavior, moving
                                     ' to the next row, from running when a row is chosen.
                                     If e.KeyCode = Keys.Enter AndAlso grid.CurrentRow IsNot Nothing Then e.Handled = True : Elegir(grid.CurrentRow.Index)
                                 End Sub

        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
        ConteoGrid.NoAplica(Me)
        ' The first load runs right away with an empty filter instead of waiting for the timer.
        Buscar()
    End Sub

    ''' <summary>
    ''' Carga los documentos del formato con el filtro actual, los pinta en el grid y muestra el
    ''' conteo en la etiqueta inferior.
    ''' </summary>
    Private Sub Buscar()
        Try
            ' Grid rows are added in docs order, and Elegir picks from docs by that row index.
            docs = ClienteApi.DocumentosMuestraFormato(familia, txtFiltro.Text.Trim())
            Dim dt As New DataTable
            ' Receipt families and NOMINA_CFDI share the "Quién" header and the empty-database
            ' message.
            Dim esRecibo = FormatoImpresoPos.EsFamiliaRecibo(familia) OrElse familia.ToUpperInvariant() = "NOMINA_CFDI"
            dt.Columns.Add("Tipo")
            dt.Columns.Add("Folio")
            dt.Columns.Add("Fecha")
            dt.Columns.Add(If(esRecibo, "Quién", "Cliente / proveedor")) ' una sola columna de
            ' contraparte, según el formato que se pide
            dt.Columns.Add("Total")
            For Each d In docs
                dt.Rows.Add(d.TipoNombre, d.Folio, d.Fecha, d.Contraparte,
                              FormatoPos.MonedaConSigno(d.Total))
            Next
            grid.DataSource = dt
            ' The empty-database text appears only for those formats, with no results and a blank
            ' filter. A count of 60 or more is labeled as the 60 most recent.
            lblConteo.Text = If(docs.Count = 0 AndAlso esRecibo AndAlso txtFiltro.Text.Trim() = "",
                "En esta base todavía no hay ningún registro de este papel con el cual verlo.",
                "Mostrando: " & docs.Count & If(docs.Count >= 60, " (los 60 más recientes)", ""))
        Catch ex As Exception
            ' If the fetch fails, docs and the grid keep their previous contents, so choosing
            ' still works on the earlier list.
            lblConteo.Text = "No se pudo buscar: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Punto único de elección (clic doble y Enter): fija Elegido con el renglón de la
    ''' posición <paramref name="i"/> y cierra el buscador con DialogResult = OK.
    ''' </summary>
    Private Sub Elegir(i As Integer)
        ' An index outside docs is ignored and the dialog stays open.
        If i < 0 OrElse i >= docs.Count Then Exit Sub
        Elegido = docs(i)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ' El TextChanged solo REINICIA el reloj de espera; cuando pasa el tiempo sin más teclas se
    ' lanza UNA búsqueda.
    Private Sub OnFiltroCambia(sender As Object, e As EventArgs)
        ' Stopping and then starting restarts the 300 ms wait on every keystroke. For example,
        ' five letters typed 100 ms apart give one search, 300 ms after the last letter.
        reloj.Stop()
        reloj.Start()
    End Sub

    ' Pasó el reloj = ya no se está escribiendo: lanza la búsqueda con el filtro final.
    Private Sub OnRelojTick(sender As Object, e As EventArgs)
        ' Stopping first makes the tick fire once per pause instead of every 300 ms while the user
        ' is idle.
        reloj.Stop()
        Buscar()
    End Sub
End Class
