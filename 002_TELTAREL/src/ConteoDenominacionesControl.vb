''' <summary>
''' Conteo del efectivo por denominacion (billetes y monedas de Mexico): una fila por valor con sus
''' piezas. Se elige la fila, se teclean las piezas en txtCantidad y se aplican (boton Aplicar, Enter
''' pasa a la siguiente, o AplicarPendiente); cada cambio avisa el total con TotalCambio.
''' </summary>
Public Class ConteoDenominacionesControl
    Inherits UserControl

    ''' <summary>Los billetes y monedas que se cuentan, del mayor al menor.</summary>
    Public Shared ReadOnly DenominacionesMexico As (Tipo As String, Valor As Decimal)() = {
        ("BILLETE", 1000D), ("BILLETE", 500D), ("BILLETE", 200D), ("BILLETE", 100D), ("BILLETE", 50D), ("BILLETE", 20D),
        ("MONEDA", 20D), ("MONEDA", 10D), ("MONEDA", 5D), ("MONEDA", 2D), ("MONEDA", 1D), ("MONEDA", 0.5D)}

    Public Event TotalCambio(total As Decimal)

    Private ReadOnly tabla As New DataTable
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .ReadOnly = True,
        .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
    Private ReadOnly txtCantidad As New TextBox With {.TextAlign = HorizontalAlignment.Right}
    Private ReadOnly btnAplicar As New Button With {.Text = "Aplicar"}

    Public Sub New()
        tabla.Columns.Add("tipo", GetType(String))
        tabla.Columns.Add("valor", GetType(Decimal))
        tabla.Columns.Add("cantidad", GetType(Integer))
        tabla.Columns.Add("importe", GetType(Decimal), "valor * cantidad")
        For Each d In DenominacionesMexico
            tabla.Rows.Add(d.Tipo, d.Valor, 0)
        Next
        Size = New Size(330, 34 + DenominacionesMexico.Length * 44 + 8)
        txtCantidad.SetBounds(0, 0, 150, 28)
        btnAplicar.SetBounds(160, 0, 100, 28)
        grid.SetBounds(0, 34, Width, Height - 34)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.RowTemplate.Height = 44
        grid.DataSource = tabla
        Controls.AddRange({txtCantidad, btnAplicar, grid})
        AddHandler btnAplicar.Click, Sub() AplicarPendiente()
        AddHandler txtCantidad.KeyDown, Sub(s, e)
                                            If e.KeyCode <> Keys.Enter Then Return
                                            e.SuppressKeyPress = True
                                            AplicarYAvanzar()
                                        End Sub
        AddHandler grid.SelectionChanged, Sub()
                                              Dim fila = FilaActual()
                                              txtCantidad.Text = If(fila Is Nothing, "", CStr(fila("cantidad")))
                                          End Sub
        AddHandler grid.DataBindingComplete, Sub()
                                                 If grid.Columns.Contains("tipo") Then grid.Columns("tipo").HeaderText = "Tipo"
                                                 If grid.Columns.Contains("valor") Then grid.Columns("valor").DefaultCellStyle.Format = "N2"
                                                 If grid.Columns.Contains("importe") Then grid.Columns("importe").DefaultCellStyle.Format = "N2"
                                             End Sub
    End Sub

    ''' <summary>Oculta el boton Aplicar (la pantalla aplica con su propio boton o con Enter).</summary>
    Public Property MostrarAplicar As Boolean
        Get
            Return btnAplicar.Visible
        End Get
        Set(value As Boolean)
            btnAplicar.Visible = value
        End Set
    End Property

    Public ReadOnly Property Total As Decimal
        Get
            Return tabla.Rows.Cast(Of DataRow)().Sum(Function(r) CDec(r("importe")))
        End Get
    End Property

    Private Function FilaActual() As DataRow
        Return TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)?.Row
    End Function

    ''' <summary>Pasa las piezas tecleadas a la fila elegida (texto vacio o invalido = 0 piezas).</summary>
    Public Sub AplicarPendiente()
        Dim fila = FilaActual()
        If fila Is Nothing Then Return
        Dim piezas As Integer
        If Not Integer.TryParse(txtCantidad.Text.Trim(), piezas) OrElse piezas < 0 Then piezas = 0
        If CInt(fila("cantidad")) = piezas Then Return
        fila("cantidad") = piezas
        RaiseEvent TotalCambio(Total)
    End Sub

    ''' <summary>Aplica las piezas tecleadas y pasa a la siguiente denominacion (un toque en Aceptar del cierre).</summary>
    Public Sub AplicarYAvanzar()
        AplicarPendiente()
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.Index >= grid.Rows.Count - 1 Then Return
        grid.CurrentCell = grid.Rows(grid.CurrentRow.Index + 1).Cells(0)
        txtCantidad.Focus()
        txtCantidad.SelectAll()
    End Sub

    ''' <summary>Las denominaciones con piezas, como las recibe el cierre de caja.</summary>
    Public Function ObtenerConteo() As List(Of DenominacionConteoDTO)
        Return tabla.Rows.Cast(Of DataRow)().Where(Function(r) CInt(r("cantidad")) > 0).
            Select(Function(r) New DenominacionConteoDTO With {.Tipo = CStr(r("tipo")), .Denominacion = CDec(r("valor")), .Cantidad = CInt(r("cantidad"))}).ToList()
    End Function

End Class
