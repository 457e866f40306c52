''' <summary>
''' Buscador visual del uso del CFDI para la factura del cliente. Si el cliente
''' ya tiene uno configurado aparece marcado como el del cliente.
''' </summary>
Public Class BuscarUsoCfdiForm
    Inherits Form
    Implements IFormBusquedaClave

    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView
    ''' <summary>
    ''' Binds the grid to the table loaded in the constructor, so Filtrar only changes its RowFilter
    ''' and rows are hidden without reloading anything.
    ''' </summary>
    Private ReadOnly vista As DataView
    ''' <summary>
    ''' The clave that Filtrar tries to make current. It is the trimmed usoActual, or, when that is
    ''' empty, the clave of the customer's flagged row.
    ''' </summary>
    Private ReadOnly usoInicial As String
    ''' <summary>
    ''' Both chosen values stay empty until Seleccionar runs, so a caller reading them after a
    ''' cancelled dialog gets empty strings.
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

    Public Sub New(clienteId As Integer?, Optional usoActual As String = "", Optional filtroInicial As String = "")
        Me.Text = "Uso del CFDI de esta factura"
        Me.Width = 720
        Me.Height = 520
        Me.StartPosition = FormStartPosition.CenterScreen
        ' If(usoActual, "") turns Nothing into an empty string before Trim, so a null argument
        ' does not throw.
        usoInicial = If(usoActual, "").Trim

        Dim usos = ClienteApi.ObtenerUsosCfdi(clienteId)
        ' The grid's third column binds to "marca", so the column is added when the returned table
        ' does not already have it.
        If Not usos.Columns.Contains("marca") Then usos.Columns.Add("marca", GetType(String))
        For Each r As DataRow In usos.Rows
            ' esCliente is False when the table has no del_cliente column or the cell is DBNull,
            ' so Convert.ToBoolean only sees stored values.
            Dim esCliente = usos.Columns.Contains("del_cliente") AndAlso Not r.IsNull("del_cliente") AndAlso Convert.ToBoolean(r("del_cliente"))
            r("marca") = If(esCliente, "El del cliente", "")

            ' si no viene indicado el uso final entonces usaremos el del cliente
            If usoInicial = "" Then
                ' Only the first flagged row fills usoInicial, because later rows find it already
                ' non-empty.
                If esCliente Then usoInicial = r("clave").ToString
            End If
        Next
        ' Must be created before Construir, which sets it as the grid's DataSource.
        vista = New DataView(usos)
        Construir()
        If Not String.IsNullOrWhiteSpace(filtroInicial) Then
            txtFiltro.Text = filtroInicial.Trim
            ' Puts the caret after the prefilled text so typing continues at the end.
            txtFiltro.SelectionStart = txtFiltro.Text.Length
        End If
        Filtrar()
        ' Filtrar runs again once the form is shown so the current row is set on the displayed
        ' grid, not only during construction.
        AddHandler Me.Shown, Sub()
                                 Filtrar()
                             End Sub

        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Buscar (clave o descripcion)", .Left = 20, .Top = 18, .Width = 340})
        txtFiltro.SetBounds(20, 42, 560, 26)
        txtFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(txtFiltro)
        ' Enter in the filter box picks the current row. SuppressKeyPress stops the key from also
        ' reaching the text box.
        AddHandler txtFiltro.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Seleccionar(s, e)
                                          End If
                                      End Sub
        TELTAREL.modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Filtrar)

        Dim btn As New Button() With {.Text = "Seleccionar", .Left = 590, .Top = 40, .Width = 105}
        btn.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(btn)
        AddHandler btn.Click, AddressOf Seleccionar

        grid.SetBounds(20, 80, 675, 375)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        ' Only the three declared columns appear, and each is mapped to the table by
        ' DataPropertyName.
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
        Me.AcceptButton = btn
    End Sub

    Private Sub Filtrar()
        ' Escapes the text for a DataView LIKE expression: quotes are doubled, and "[", "%" and
        ' "*" are wrapped in brackets so they match literally. "[" is replaced before "%" so the
        ' brackets added for "%" are not escaped again. For example, 5% becomes 5[%].
        Dim t = txtFiltro.Text.Trim.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        ' Empty text clears RowFilter and shows every row. Otherwise a row is kept when clave or
        ' descripcion contains the text.
        vista.RowFilter = If(t = "", "", "clave LIKE '%" & t & "%' OR descripcion LIKE '%" & t & "%'")

        ' de inicio nos ponemos sobre el uso del cliente (si tiene)
        For Each r As DataGridViewRow In grid.Rows
            ' The comparison ignores case and only checks rows the filter left visible. The first
            ' match becomes current and the method stops there.
            If String.Equals(Convert.ToString(r.Cells("clave").Value), usoInicial, StringComparison.OrdinalIgnoreCase) Then
                grid.CurrentCell = r.Cells(0)
                r.Selected = True
                Return
            End If
        Next
        ' If usoInicial is not visible, the first row is chosen instead. When the filter matches
        ' nothing, no row is selected.
        If grid.Rows.Count > 0 Then
            grid.CurrentCell = grid.Rows(0).Cells(0)
            grid.Rows(0).Selected = True
        End If
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' No row is current when the filter leaves the grid empty, so selecting does nothing and
        ' the dialog stays open.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        claveElegida = Convert.ToString(grid.CurrentRow.Cells("clave").Value)
        descripcionElegida = Convert.ToString(grid.CurrentRow.Cells("descripcion").Value)
        ' The caller reads SelectedClave and SelectedDescripcion after getting OK.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
