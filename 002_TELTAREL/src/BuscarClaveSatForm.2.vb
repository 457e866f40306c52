' Gives one dialog for searching any catalogue table by key or description. The table name and the
' trimmed filter go to ClienteApi.BuscarSat; Buscar rebinds the grid, titles and sizes the clave
' and descripcion columns and preselects the first row. Enter in the filter searches at once, and
' a double click, Enter in the grid or the button picks the current row. Seleccionar copies clave
' and descripcion into the properties exposed through IFormBusquedaClave, sets DialogResult.OK and
' closes.
Imports System.Windows.Forms

''' <summary>
''' Ventana compartida para buscar y elegir un elemento de un catalogo SAT:
''' busqueda dinamica en el servidor por clave o descripcion. Sirve a
''' cualquier catalogo con columnas clave y descripcion.
''' </summary>
Public Class BuscarClaveSatForm
    Inherits Form
    Implements IFormBusquedaClave

    Private ReadOnly tabla As String
    Private ReadOnly columnaClave As String
    Private ReadOnly columnaDescripcion As String
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView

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

    Public Sub New(titulo As String, tabla As String, columnaClave As String, columnaDescripcion As String,
                   Optional filtroInicial As String = "")
        Me.tabla = tabla
        Me.columnaClave = columnaClave
        Me.columnaDescripcion = columnaDescripcion
        Me.Text = titulo
        Me.Width = 720
        Me.Height = 520
        Me.StartPosition = FormStartPosition.CenterParent
        Construir()
        ' A blank initial filter is ignored; otherwise it is trimmed and the caret placed at its
        ' end so typing continues after it.
        If Not String.IsNullOrWhiteSpace(filtroInicial) Then
            txtFiltro.Text = filtroInicial.Trim()
            txtFiltro.SelectionStart = txtFiltro.Text.Length
        End If
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Buscar (clave o descripcion)", .Left = 20, .Top = 18, .Width = 340})
        txtFiltro.SetBounds(20, 42, 480, 26)
        Me.Controls.Add(txtFiltro)
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Buscar()
                                          End If
                                      End Sub
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)
        ' Position and size are fixed; this form does not relayout on resize.
        Dim btnSeleccionar As New Button With {.Text = "Seleccionar", .Left = 605, .Top = 40, .Width = 90}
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
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then Seleccionar(s, e)
                                 End Sub

        Me.AcceptButton = btnSeleccionar
    End Sub

    Private Sub Buscar()
        Dim dt = ClienteApi.BuscarSat(tabla, txtFiltro.Text.Trim())
        grid.DataSource = dt
        ' Runs after every bind, because a new data source can rebuild the columns; a column
        ' missing from the result is skipped.
        ConfigurarColumna("clave", "Clave", 130)
        ConfigurarColumna("descripcion", "Descripcion", 520)
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' An empty result leaves no current row, so the dialog stays open.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedClaveValue = grid.CurrentRow.Cells("clave").Value.ToString()
        SelectedDescripcionValue = grid.CurrentRow.Cells("descripcion").Value.ToString()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
