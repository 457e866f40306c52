''' <summary>
''' Lets the user pick a key and its description from a catalogue table that ClienteApi.BuscarSat
''' searches, and returns the pick through SelectedClave and SelectedDescripcion. The constructor
''' builds the controls, optionally seeds the filter, then runs a first search so the grid is
''' already filled when the dialog opens. Each search replaces the grid's data source and restyles
''' the columns by name. A row is chosen with the button, a double click or Enter in the grid;
''' choosing stores both values, sets DialogResult to OK and closes, so a caller should read the
''' properties only after an OK result.
''' </summary>
Public Class BuscarClaveSatForm
    Inherits Form
    Implements IFormBusquedaClave

    ''' <summary>
    ''' Catalogue table name, sent unchanged with every BuscarSat call.
    ''' </summary>
    Private ReadOnly tabla As String
    Private ReadOnly columnaClave As String
    Private ReadOnly columnaDescripcion As String
    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()

    ''' <summary>
    ''' Stays Nothing until a row is chosen; the interface properties below just return these
    ''' backing values.
    ''' </summary>
    Public Property SelectedClaveValue As String
    Public Property SelectedDescripcionValue As String

    Public ReadOnly Property SelectedClave As String Implements IFormBusquedaClave.SelectedClave
        Get
            Return SelectedClaveValue
        End Get
    End Property

    Public ReadOnly Property SelectedDescripcion As String Implements IFormBusquedaClave.SelectedDescripcion
        Get
            Return SelectedDescripcionValue
        End Get
    End Property

    Public Sub New(titulo As String,
                   tabla As String,
                   columnaClave As String,
                   columnaDescripcion As String,
                   Optional filtroInicial As String = "")
        Me.tabla = tabla
        Me.columnaClave = columnaClave
        Me.columnaDescripcion = columnaDescripcion
        Me.Text = titulo
        Me.Width = 720
        Me.Height = 520
        Me.StartPosition = FormStartPosition.CenterParent
        ' The controls must exist before the filter text is set and before Buscar reads it and
        ' binds the grid.
        Construir()

        ' A blank or whitespace-only initial filter is ignored, so the first search runs with an
        ' empty term.
        If Not String.IsNullOrWhiteSpace(filtroInicial) Then
            txtFiltro.Text = filtroInicial.Trim()
            ' Puts the caret after the seeded text so that typing continues from the end.
            txtFiltro.SelectionStart = txtFiltro.Text.Length
        End If

        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Buscar (clave o descripcion)", .Left = 20, .Top = 18, .Width = 340})
        txtFiltro.SetBounds(20, 42, 480, 26)
        Me.Controls.Add(txtFiltro)
        AddHandler txtFiltro.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                          If e.KeyCode = Keys.Enter Then
                                              ' Suppressing the key press keeps the Enter
                                              ' character out of the box once the search has run.
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub
        ' Enter is an input key of the filter box, so the accept button does not take it first.
        AddHandler txtFiltro.PreviewKeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then e.IsInputKey = True
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        Dim btnSeleccionar As New Button() With {.Text = "Seleccionar", .Left = 605, .Top = 40, .Width = 90}
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 675, 375)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s As Object, e As KeyEventArgs)
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub
        ' Enter pressed outside the filter box reaches Seleccionar through this button.
        Me.AcceptButton = btnSeleccionar
    End Sub

    Private Sub Buscar()
        Dim dt = ClienteApi.BuscarSat(tabla, txtFiltro.Text.Trim())
        grid.DataSource = dt
        ' Headers and widths are set again after each bind because a new data source rebuilds the
        ' columns.
        ConfigurarColumna("clave", "Clave", 130)
        ConfigurarColumna("descripcion", "Descripcion", 520)
        ' Marks the first result as selected; when there are no rows, nothing is marked.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' With an empty grid there is no current row, so the dialog stays open.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' Reads the "clave" and "descripcion" cells by name, so the search result must carry both
        ' columns.
        SelectedClaveValue = grid.CurrentRow.Cells("clave").Value.ToString()
        SelectedDescripcionValue = grid.CurrentRow.Cells("descripcion").Value.ToString()
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
