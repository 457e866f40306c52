' Generic picker over a caller-supplied list of key/description options, returning the chosen pair
' as strings through IFormBusquedaClave. The constructor copies the options into a two-column
' DataTable wrapped in one DataView, and Construir binds the grid to that view once. After that,
' Filtrar only changes the view's RowFilter, with no reload. Seleccionar copies the current row's
' cells into the fields behind SelectedClave and SelectedDescripcion and closes with OK.
Imports System.Data

''' <summary>
''' Buscador generico de un campo o inciso de facturacion: recibe un titulo,
''' una lista de opciones (<see cref="ArchivoCfdiPos.OpcionDTO"/> — clave y
''' descripcion) y filtra por cualquiera de los dos. Vive en el modulo de
''' recepcion por correo (Cargar factura, F-06) para elegir la clave exacta
''' de forma_pago, uso_cfdi, unidad_inciso, clave_producto del CFDI sin
''' depender de un endpoint por cada campo.
''' </summary>
Public Class BuscarOpcionForm
    Inherits Form
    Implements IFormBusquedaClave

    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView
    ''' <summary>
    ''' Created in the constructor before Construir, which binds the grid to it. Built later, the
    ''' grid would be bound to Nothing.
    ''' </summary>
    Private ReadOnly vista As DataView
    ''' <summary>
    ''' Stays empty unless a row is picked, so a dialog closed any other way reports "" for both
    ''' properties.
    ''' </summary>
    Private claveElegida As String = ""
    Private descripcionElegida As String = ""

    Public ReadOnly Property SelectedClave As String Implements IFormBusquedaClave.SelectedClave
        Get
            Return claveElegida
        End Get
    End Property

    Public ReadOnly Property SelectedDescripcion As String Implements IFormBusquedaClave.SelectedDescripcion
        Get
            Return descripcionElegida
        End Get
    End Property

    Public Sub New(titulo As String, opciones As IEnumerable(Of ArchivoCfdiPos.OpcionDTO),
                  Optional incluirTodos As Boolean = True, Optional filtroInicial As String = "")
        Text = titulo
        Width = 620
        Height = 480
        StartPosition = FormStartPosition.CenterParent

        Dim tabla As New DataTable()
        tabla.Columns.Add("clave", GetType(String))
        tabla.Columns.Add("descripcion", GetType(String))
        If incluirTodos Then tabla.Rows.Add("", "(todos)")
        For Each opcion As ArchivoCfdiPos.OpcionDTO In If(opciones, New List(Of ArchivoCfdiPos.OpcionDTO))
            tabla.Rows.Add(opcion.Clave, opcion.Descripcion)
        Next
        vista = New DataView(tabla)

        Construir()
        If Not String.IsNullOrWhiteSpace(filtroInicial) Then
            txtFiltro.Text = filtroInicial.Trim()
            ' Trims the initial filter and puts the caret at its end so the user can keep typing.
            ' Filtrar below then applies it.
            txtFiltro.SelectionStart = txtFiltro.Text.Length
        End If
        Filtrar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label With {
            .Text = "Buscar (clave o descripcion)", .Left = 20, .Top = 18, .Width = 340
        })
        txtFiltro.SetBounds(20, 42, 460, 26)
        txtFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(txtFiltro)
        AddHandler txtFiltro.KeyDown,
            Sub(s, e)
                ' Here Enter in the filter box accepts the current grid row directly, rather than
                ' refreshing the search.
                If e.KeyCode = Keys.Enter Then
                    e.SuppressKeyPress = True
                    Seleccionar(s, e)
                End If
            End Sub
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Filtrar)

        Dim btnSeleccionar As New Button With {.Text = "Seleccionar", .Left = 490, .Top = 40, .Width = 105}
        btnSeleccionar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 575, 345)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Columns are declared by hand and mapped through DataPropertyName, so only clave and
        ' descripcion appear. The Fill weights give descripcion most of the width.
        grid.AutoGenerateColumns = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .Name = "clave", .DataPropertyName = "clave", .HeaderText = "Clave", .FillWeight = 70})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {
            .Name = "descripcion", .DataPropertyName = "descripcion", .HeaderText = "Descripcion", .FillWeight = 380})
        grid.DataSource = vista
        Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown,
            Sub(s, e)
                If e.KeyCode = Keys.Enter Then
                    e.SuppressKeyPress = True
                    Seleccionar(s, e)
                End If
            End Sub

        AcceptButton = btnSeleccionar
        ConteoGrid.NoAplica(Me)
    End Sub

    Private Sub Filtrar()
        Dim term As String = txtFiltro.Text.Trim().
            Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        ' Escapes the term as the other pickers do, with "[" before % and *. An empty term clears
        ' the filter and shows every option; "G0" keeps rows whose clave or descripcion contains
        ' "G0".
        vista.RowFilter = If(term = "", "", $"clave LIKE '%{term}%' OR descripcion LIKE '%{term}%'")
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing Then Exit Sub
        ' Convert.ToString turns a DBNull cell into an empty string.
        claveElegida = Convert.ToString(grid.CurrentRow.Cells("clave").Value)
        descripcionElegida = Convert.ToString(grid.CurrentRow.Cells("descripcion").Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
