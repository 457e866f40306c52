Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms

Public Class BuscarOpcionForm
    Inherits Form
    Implements IFormBusquedaClave

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Created once in the constructor over a local table; the grid stays bound to it while Filtrar
    ''' changes its RowFilter.
    ''' </summary>
    Private ReadOnly vista As DataView
    ''' <summary>
    ''' When False, the key column is hidden and dropped from the filter, so only descriptions are
    ''' searched.
    ''' </summary>
    Private ReadOnly mostrarClave As Boolean = True
    Private claveElegida As String = ""
    Private descripcionElegida As String = ""
    ''' <summary>
    ''' Noun used in the "new" button caption; an empty value disables the new-value path entirely.
    ''' </summary>
    Private ReadOnly nuevo As String = ""
    Private ReadOnly btnNuevo As New Button With {.Visible = False}
    ''' <summary>
    ''' Set only by UsarNuevo, to the uppercased filter text; otherwise it stays empty.
    ''' </summary>
    Public ReadOnly Property TextoNuevo As String = ""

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
                   Optional incluirTodos As Boolean = True,
                   Optional filtroInicial As String = "",
                   Optional mostrarClave As Boolean = True,
                   Optional nuevo As String = "")
        Me.mostrarClave = mostrarClave
        Me.nuevo = If(nuevo, "").Trim()
        Me.Text = titulo
        Me.Width = 620
        Me.Height = 480
        Me.StartPosition = FormStartPosition.CenterParent

        Dim dt As New DataTable()
        dt.Columns.Add("clave", GetType(String))
        dt.Columns.Add("descripcion", GetType(String))
        If incluirTodos Then dt.Rows.Add("", "(todos)")
        For Each o In If(opciones, New List(Of ArchivoCfdiPos.OpcionDTO))
            dt.Rows.Add(o.Clave, o.Descripcion)
        Next
        vista = New DataView(dt)

        Construir()

        If Not String.IsNullOrWhiteSpace(filtroInicial) Then
            txtFiltro.Text = filtroInicial.Trim()
            ' Puts the caret after the prefilled text so typing continues it.
            txtFiltro.SelectionStart = txtFiltro.Text.Length
        End If
        ' Runs even with no initial text, so the "new" button state is set before the form shows.
        Filtrar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Buscar (clave o descripcion)", .Left = 20, .Top = 18, .Width = 340})
        txtFiltro.SetBounds(20, 42, 460, 26)
        txtFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me.Controls.Add(txtFiltro)
        ' Here Enter in the filter box accepts directly rather than searching, since filtering
        ' follows the text through Filtrar.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Seleccionar(s, e)
                                          End If
                                      End Sub
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Filtrar)

        Dim btnSeleccionar As New Button With {.Text = "Seleccionar", .Left = 490, .Top = 40, .Width = 105}
        btnSeleccionar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 575, 345)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Without auto-generation only the two defined columns appear. Fill weights 70:380 give
        ' the key about 16% of the width, and the description takes it all when the key is hidden.
        grid.AutoGenerateColumns = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "clave", .DataPropertyName = "clave", .HeaderText = "Clave", .FillWeight = 70, .Visible = mostrarClave})
        grid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "descripcion", .DataPropertyName = "descripcion", .HeaderText = "Descripcion", .FillWeight = 380})
        grid.DataSource = vista
        Me.Controls.Add(grid)
        ' The grid loses 42 px to make room for the button: 80 + 345 − 42 puts its bottom at 383,
        ' and the 32 px button sits 8 px below it, at 391.
        If nuevo <> "" Then
            With grid
                .Height -= 42
            End With
            btnNuevo.SetBounds(20, grid.Bottom + 8, 575, 32)
            btnNuevo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
            btnNuevo.TextAlign = ContentAlignment.MiddleLeft
            AddHandler btnNuevo.Click, Sub() UsarNuevo()
            Me.Controls.Add(btnNuevo)
        End If
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then
                                         e.SuppressKeyPress = True
                                         Seleccionar(s, e)
                                     End If
                                 End Sub

        Me.AcceptButton = btnSeleccionar
        ConteoGrid.NoAplica(Me)
    End Sub

    Private Sub Filtrar()
        Dim filtro = txtFiltro.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        vista.RowFilter = If(filtro = "", "",
                             If(mostrarClave, "clave LIKE '%" & filtro & "%' OR ", "") & "descripcion LIKE '%" & filtro & "%'")
        If nuevo = "" Then Return
        Dim texto = txtFiltro.Text.Trim()
        ' Uses the unescaped text and compares it case-insensitively with the part of each visible
        ' description before " · ". For example, typing "acme" matches "ACME · Norte", so the
        ' button stays hidden.
        Dim existe = vista.Cast(Of DataRowView)().Any(Function(r)
                                                          Dim partes = Convert.ToString(r("descripcion")).Split(New String() {" · "}, StringSplitOptions.None)
                                                          Return String.Equals(partes(0).Trim(), texto, StringComparison.OrdinalIgnoreCase)
                                                      End Function)
        btnNuevo.Visible = texto <> "" AndAlso Not existe
        ' The "(Enter)" hint appears only when no row is left, the case in which Enter reaches
        ' UsarNuevo through Seleccionar.
        btnNuevo.Text = "+ Usar «" & texto.ToUpperInvariant() & "» como " & nuevo & " nuevo" &
                        If(vista.Count = 0, "   (Enter)", "")
    End Sub

    Private Sub UsarNuevo()
        Dim t = txtFiltro.Text.Trim()
        If t = "" Then Return
        ' Writes the read-only property's backing field. The empty key plus this description is
        ' what the caller receives for a new value.
        _TextoNuevo = t.ToUpperInvariant()
        claveElegida = ""
        descripcionElegida = _TextoNuevo
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' An empty result leaves no current row. If the button is showing, Enter or the
        ' Seleccionar button then takes the new-value path.
        If grid.CurrentRow Is Nothing AndAlso btnNuevo.Visible Then
            UsarNuevo()
            Return
        End If
        If grid.CurrentRow Is Nothing Then Return
        ' Convert.ToString turns a DBNull cell into an empty string, so the selected key is never
        ' Nothing.
        claveElegida = Convert.ToString(grid.CurrentRow.Cells("clave").Value)
        descripcionElegida = Convert.ToString(grid.CurrentRow.Cells("descripcion").Value)
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
