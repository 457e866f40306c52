''' <summary>
''' Dialog that lets the user pick a CFDI use code for an invoice from the table
''' ClienteApi.ObtenerUsosCfdi returns for a client, and exposes the chosen clave and description
''' through IFormBusquedaClave. The constructor loads the table, labels rows flagged del_cliente in
''' a marca column, wraps the table in the DataView vista and builds the controls. Filtrar then
''' narrows vista by the search text and moves the selection to the initial use. Seleccionar copies
''' the current row into claveElegida and descripcionElegida and closes with DialogResult.OK, so
''' both properties stay empty unless the dialog ended that way.
''' </summary>
Public Class BuscarUsoCfdiForm
    Inherits Form
    Implements IFormBusquedaClave

    Private ReadOnly txtFiltro As New TextBox()
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Single view over the loaded table; the grid binds to it and Filtrar only changes its
    ''' RowFilter, so the data is loaded once per dialog.
    ''' </summary>
    Private ReadOnly vista As DataView

    ''' <summary>
    ''' Clave the selection returns to after every filter, taken from usoActual or, when that is
    ''' blank, from the client's own use.
    ''' </summary>
    Private ReadOnly usoInicial As String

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

    ''' <summary>
    ''' These stay empty until Seleccionar runs, so callers should read the properties only after an
    ''' OK result.
    ''' </summary>
    Dim claveElegida As String = ""
    Dim descripcionElegida As String = ""


    Public Sub New(clienteId As Integer?, Optional ByVal usoActual As String = "", Optional ByVal filtroInicial As String = "")
        Text = "Uso del CFDI de esta factura"
        Width = 720
        Height = 520
        StartPosition = FormStartPosition.CenterScreen

        ' The If guards against a Nothing argument before Trim is called.
        usoInicial = (If(usoActual, "")).Trim()

        Dim dt As DataTable = ClienteApi.ObtenerUsosCfdi(clienteId)

        ' The column is added when the API table lacks it, so the third grid column always has
        ' something to bind to.
        If Not dt.Columns.Contains("marca") Then dt.Columns.Add("marca", GetType(String))
        For Each r As DataRow In dt.Rows
            ' A row counts as the client's only when the del_cliente column exists, is not null
            ' and converts to True; otherwise its marca is blank.
            Dim esCliente As Boolean = dt.Columns.Contains("del_cliente") AndAlso Not r.IsNull("del_cliente") AndAlso Convert.ToBoolean(r("del_cliente"))
            r("marca") = If(esCliente, "El del cliente", "")
            ' Only the first client row fills an empty usoInicial, because later rows find it
            ' already set; a non-blank usoActual is never replaced.
            If usoInicial = "" AndAlso esCliente Then
                usoInicial = r("clave").ToString()
            End If
        Next

        vista = New DataView(dt)
        Construir()

        If Not String.IsNullOrWhiteSpace(filtroInicial) Then
            txtFiltro.Text = filtroInicial.Trim()
            ' The caret goes to the end of the prefilled text so further typing extends it.
            txtFiltro.SelectionStart = txtFiltro.Text.Length
        End If
        Filtrar()

        ' Filtering and selection run once more after the form is displayed.
        AddHandler Shown, Sub() Filtrar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim lblBuscar As New Label() With {.Text = "Buscar (clave o descripcion)", .Left = 20, .Top = 18, .Width = 340}
        Controls.Add(lblBuscar)

        txtFiltro.SetBounds(20, 42, 560, 26)
        txtFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(txtFiltro)
        ' Enter in the search box picks the current row; SuppressKeyPress keeps the key from being
        ' processed further.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Seleccionar(s, e)
                                          End If
                                      End Sub

        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Filtrar)

        Dim btnSeleccionar As New Button() With {.Text = "Seleccionar", .Left = 590, .Top = 40, .Width = 105}
        btnSeleccionar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 675, 375)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Columns are declared by hand, so only clave, descripcion and marca appear whatever else
        ' the table holds.
        grid.AutoGenerateColumns = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "clave", .DataPropertyName = "clave", .HeaderText = "Clave", .FillWeight = 60})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "descripcion", .DataPropertyName = "descripcion", .HeaderText = "Descripcion", .FillWeight = 380})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "marca", .DataPropertyName = "marca", .HeaderText = "", .FillWeight = 110})
        grid.DataSource = vista
        Controls.Add(grid)

        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter Then
                                         e.SuppressKeyPress = True
                                         Seleccionar(s, e)
                                     End If
                                 End Sub

        AcceptButton = btnSeleccionar
    End Sub

    Private Sub Filtrar()
        ' Example: typing 50% becomes 50[%], so the percent sign matches literally; a quote is
        ' doubled to keep the filter literal closed, and [ and * are bracketed the same way.
        Dim filtro As String = txtFiltro.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        ' A blank filter clears RowFilter and shows every row; otherwise a row stays when clave or
        ' descripcion contains the text.
        vista.RowFilter =
            If(filtro = "", "",
               "clave LIKE '%" & filtro & "%' OR descripcion LIKE '%" & filtro & "%'")

        ' The row whose clave equals usoInicial, ignoring case, becomes current; if it was
        ' filtered out the first visible row is used, and an empty result leaves no selection.
        For Each r As DataGridViewRow In grid.Rows
            If String.Equals(Convert.ToString(r.Cells("clave").Value), usoInicial, StringComparison.OrdinalIgnoreCase) Then
                grid.CurrentCell = r.Cells(0)
                r.Selected = True
                Return
            End If
        Next
        If grid.Rows.Count > 0 Then
            grid.CurrentCell = grid.Rows(0).Cells(0)
            grid.Rows(0).Selected = True
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' Nothing happens when no row is current, as when the filter left the grid empty.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        claveElegida = Convert.ToString(grid.CurrentRow.Cells("clave").Value)
        descripcionElegida = Convert.ToString(grid.CurrentRow.Cells("descripcion").Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
