''' <summary>
''' Lists chain documents from ClienteApi.BuscarDocumentoCadena for one business process and returns
''' the chosen document's id. The constructor stores every filter argument in a read-only field, and
''' each search sends all of them together with the trimmed filter text, so only the text changes
''' from one search to the next. The first search runs on construction, and later ones run on Enter
''' in the filter. The class has no search interface; callers read SelectedDocumentoId after the
''' dialog closes with OK.
''' </summary>
Public Class BuscarDocumentoCadenaForm
    Inherits Form

    Private ReadOnly procesoNegocio As String
    ''' <summary>
    ''' Sent together with ordenProcesoExacto on every search; this form does not interpret either
    ''' value itself.
    ''' </summary>
    Private ReadOnly ordenProcesoMaximo As Integer
    ''' <summary>
    ''' Nothing when the caller gives no tercero; sent as it is.
    ''' </summary>
    Private ReadOnly terceroId As Integer?
    ''' <summary>
    ''' Column name sent to the API along with terceroId.
    ''' </summary>
    Private ReadOnly columnaTercero As String
    Private ReadOnly ordenProcesoExacto As Boolean
    Private ReadOnly filtrarAlmacenPropio As Boolean
    Private ReadOnly filtrarAlmacenViaReferencia As Boolean
    ''' <summary>
    ''' Nothing when not given; sent unchanged with every search.
    ''' </summary>
    Private ReadOnly restringirSucursalId As Integer?
    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()

    ''' <summary>
    ''' Stays 0 until a row is chosen.
    ''' </summary>
    Public Property SelectedDocumentoId As Long

    Public Sub New(procesoNegocio As String,
                   ordenProcesoMaximo As Integer,
                   columnaTercero As String,
                   Optional terceroId As Integer? = Nothing,
                   Optional ordenProcesoExacto As Boolean = False,
                   Optional filtrarAlmacenPropio As Boolean = False,
                   Optional filtrarAlmacenViaReferencia As Boolean = False,
                   Optional restringirSucursalId As Integer? = Nothing)
        Me.procesoNegocio = procesoNegocio
        Me.ordenProcesoMaximo = ordenProcesoMaximo
        Me.columnaTercero = columnaTercero
        Me.terceroId = terceroId
        Me.ordenProcesoExacto = ordenProcesoExacto
        Me.filtrarAlmacenPropio = filtrarAlmacenPropio
        Me.filtrarAlmacenViaReferencia = filtrarAlmacenViaReferencia
        Me.restringirSucursalId = restringirSucursalId
        Me.Text = "Buscar documento anterior de la cadena"
        Me.Width = 820
        Me.Height = 520
        Me.StartPosition = FormStartPosition.CenterParent
        Construir()
        ' Runs with an empty filter, so the list is filled when the dialog opens.
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Buscar (folio o tercero)", .Left = 20, .Top = 18, .Width = 300})

        txtFiltro.SetBounds(20, 42, 480, 26)
        Me.Controls.Add(txtFiltro)
        ' Enter is an input key of the filter box, so the accept button does not take it first.
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        AddHandler txtFiltro.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub

        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button() With {.Text = "Seleccionar", .Left = 645, .Top = 40, .Width = 130}
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 755, 375)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                     If e.KeyCode = Keys.Enter Then
                                         Seleccionar(s, e)
                                     End If
                                 End Sub

        Me.AcceptButton = btnSeleccionar
    End Sub

    Private Sub Buscar()
        ' Nine positional arguments: their order must match BuscarDocumentoCadena, because several
        ' share the same type and a swap would still compile.
        Dim dt = ClienteApi.BuscarDocumentoCadena(procesoNegocio, ordenProcesoMaximo, columnaTercero, terceroId, ordenProcesoExacto, filtrarAlmacenPropio, filtrarAlmacenViaReferencia, restringirSucursalId, txtFiltro.Text.Trim())
        grid.DataSource = dt

        ' The id is hidden but stays bound so that Seleccionar can read it.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("tipo", "Tipo", 150)
        ConfigurarColumna("folio", "Folio", 80)
        ConfigurarColumna("fecha", "Fecha", 130)
        ConfigurarColumna("tercero", "Cliente/Proveedor", 180)
        ConfigurarColumna("total", "Total", 80)
        ConfigurarColumna("almacen", "Almacen", 130)
        ' Each column is styled only when the result contains it.
        ConfigurarColumna("disponible", "Disp. jalar", 90)

        ' Marks the first result as selected; with no rows, nothing is marked.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' Without a current row, as in an empty grid, nothing is chosen and the dialog stays open.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' Convert.ToInt64 takes any numeric cell type, so the id may arrive as Integer or Long.
        SelectedDocumentoId = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
