''' <summary>
''' Lists sales documents that ClienteApi.ObtenerDocumentosDisponiblesParaEmbarque reports as
''' available for shipping, filtered by folio or client text and by a home-delivery checkbox, and
''' returns the chosen document's id, folio, client and total. A search runs on construction, on
''' Enter in the filter, on the Buscar button and on each change of the checkbox. Choosing a row
''' fills the four properties, sets DialogResult to OK and closes.
''' </summary>
Public Class BuscarDocumentoEmbarqueForm
    Inherits Form

    Private ReadOnly txtFiltro As New TextBox()
    ''' <summary>
    ''' Checked when the field is created, before any handler is attached, so the first search
    ''' already applies the home-delivery filter and no extra search starts.
    ''' </summary>
    Private ReadOnly chkSoloEnvioDomicilio As New CheckBox() With {.Text = "Solo con envio a domicilio marcado", .Checked = True}
    Private ReadOnly grid As New DataGridView()

    Public Property SelectedDocumentoId As Long
    Public Property SelectedFolio As String
    Public Property SelectedCliente As String
    Public Property SelectedTotal As Decimal

    Public Sub New()
        Me.Text = "Buscar documento de venta"
        Me.Width = 780
        Me.Height = 520
        Me.StartPosition = FormStartPosition.CenterParent
        Construir()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Buscar (folio o cliente)", .Left = 20, .Top = 18, .Width = 300})

        txtFiltro.SetBounds(20, 42, 480, 26)
        Me.Controls.Add(txtFiltro)
        ' Enter is an input key of the filter box, so the accept button does not take it first.
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        AddHandler txtFiltro.KeyDown, AddressOf TxtFiltroKeyDown

        Dim btnBuscar As New Button() With {.Text = "Buscar", .Left = 510, .Top = 40, .Width = 90}
        Me.Controls.Add(btnBuscar)
        ' Runs the search with the mouse, in addition to Enter in the filter box.
        AddHandler btnBuscar.Click, Sub() Buscar()

        Dim btnSeleccionar As New Button() With {.Text = "Seleccionar", .Left = 605, .Top = 40, .Width = 130}
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        chkSoloEnvioDomicilio.SetBounds(20, 72, 350, 24)
        Me.Controls.Add(chkSoloEnvioDomicilio)
        ' Each toggle runs the search again with the new flag.
        AddHandler chkSoloEnvioDomicilio.CheckedChanged, Sub() Buscar()

        grid.SetBounds(20, 100, 715, 355)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, AddressOf GridKeyDown

        Me.AcceptButton = btnSeleccionar
    End Sub

    Private Sub TxtFiltroKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Keeps the Enter from also reaching the box as a typed character.
            e.SuppressKeyPress = True
            Buscar()
        End If
    End Sub

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter in the grid chooses the current row, the same as a double click.
        If e.KeyCode = Keys.Enter Then Seleccionar(sender, e)
    End Sub

    Private Sub Buscar()
        Dim dt = ClienteApi.ObtenerDocumentosDisponiblesParaEmbarque(txtFiltro.Text.Trim(), chkSoloEnvioDomicilio.Checked)
        grid.DataSource = dt

        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ConfigurarColumna("folio", "Folio", 90)
        ConfigurarColumna("tipo", "Tipo", 150)
        ConfigurarColumna("cliente", "Cliente", 220)
        ConfigurarColumna("fecha", "Fecha", 130)
        ConfigurarColumna("total", "Total", 100)
        ' Right-aligns the totals; this is done after each bind because the columns are rebuilt.
        If grid.Columns.Contains("total") Then grid.Columns("total").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        ' Marks the first result as selected; an empty result marks nothing.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' Without a current row, nothing is chosen and the dialog stays open.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedDocumentoId = Convert.ToInt64(grid.CurrentRow.Cells("id").Value)
        ' The "folio", "cliente" and "total" cells must be in the result, and the total must
        ' convert to Decimal.
        SelectedFolio = grid.CurrentRow.Cells("folio").Value.ToString()
        SelectedCliente = grid.CurrentRow.Cells("cliente").Value.ToString()
        SelectedTotal = Convert.ToDecimal(grid.CurrentRow.Cells("total").Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
