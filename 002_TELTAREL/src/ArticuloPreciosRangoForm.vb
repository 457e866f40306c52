' Edits one article's price-list prices and their quantity ranges, either for one branch or for
' "Todas" (id 0). It also shows the article's costs and highlights any price below them. Costs are
' loaded once, and PintarBajoCosto compares each price cell against Piso while the grid paints.
' Guardar first reads and validates the cells, normalises the lines with
' PreciosPos.PrepararLineasRango and rejects lists that start at the same quantity. It then saves,
' asking for confirmation and retrying with the override flag when the server reports a price
' below cost. It writes a log entry and closes only after the save succeeds.
Imports System.Windows.Forms

Public Class ArticuloPreciosRangoForm

    Private ReadOnly articuloId As Integer
    Private ReadOnly articuloCodigo As String
    Private ReadOnly articuloDescripcion As String
    ''' <summary>
    ''' Stays Nothing when the cost lookup fails; Piso then returns 0, which turns off the
    ''' below-cost highlighting.
    ''' </summary>
    Private costos As VentaBajoCostoPos.CostosArticuloDTO
    ''' <summary>
    ''' Created lazily on the first highlighted cell and shared by every highlighted cell; it is
    ''' disposed when the form is disposed.
    ''' </summary>
    Private fuenteBajoCosto As Drawing.Font

    Public Sub New(articuloId As Integer, codigo As String, descripcion As String)
        Me.articuloId = articuloId
        articuloCodigo = codigo
        articuloDescripcion = descripcion
        Me.Text = "Precios por rango"
        Me.Width = 760
        Me.Height = 510
        Construir()
        CargarSucursales()
        ' Costs are read before the rows are loaded, so the first paint of the grid can already
        ' compare prices against them.
        CargarCostos()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Producto", .Left = 25, .Top = 25, .Width = 80})
        Me.Controls.Add(New Label With {.Text = articuloCodigo & " - " & articuloDescripcion, .Left = 115, .Top = 25, .Width = 420})

        Me.Controls.Add(New Label With {.Text = "Sucursal", .Left = 25, .Top = 58, .Width = 80})
        cboSucursal.SetBounds(115, 55, 300, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        Me.Controls.Add(cboSucursal)
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Cargar()

        Dim boton As New Button With {.Text = "Guardar", .Left = 590, .Top = 52, .Width = 110}
        Me.Controls.Add(boton)
        AddHandler boton.Click, AddressOf Guardar

        lblCostos.SetBounds(25, 92, 675, 26)
        lblCostos.Font = New Drawing.Font("Segoe UI", 10, Drawing.FontStyle.Bold)
        Me.Controls.Add(lblCostos)

        grid.SetBounds(25, 125, 675, 300)
        AddHandler grid.CellFormatting, AddressOf PintarBajoCosto
        AddHandler Me.Disposed, Sub() fuenteBajoCosto?.Dispose()
        grid.AllowUserToAddRows = True
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Me.Controls.Add(grid)
    End Sub

    Private Sub CargarSucursales()
        Dim tabla = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        ' A synthetic "Todas" row with id 0 is put at the top, so the first entry and the default
        ' selection mean all branches.
        Dim todas = tabla.NewRow()
        todas("id") = 0
        todas("nombre") = "Todas"
        tabla.Rows.InsertAt(todas, 0)
        cboSucursal.DataSource = tabla
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"

        ' Two rows or fewer means the catalog has at most one real branch. For example, a single
        ' branch plus "Todas" gives 2 rows, so the combo is locked on "Todas".
        If tabla.Rows.Count <= 2 Then
            cboSucursal.SelectedIndex = 0
            cboSucursal.Enabled = False
        End If
    End Sub

    Private Sub CargarCostos()
        Try
            ' Any failure is shown in the costs label instead of stopping the form from opening.
            costos = ClienteApi.ObtenerCostosArticulo(articuloId)
        Catch ex As Exception
            costos = Nothing
            lblCostos.Text = "No se pudieron leer los costos: " & ex.Message
            Return
        End Try
        lblCostos.Text = "Costo promedio " & FormatoPos.MonedaConSigno(costos.CostoPromedio) &
                         "     Ultimo costo " & FormatoPos.MonedaConSigno(costos.CostoUltimo) &
                         If(costos.ConImpuestoIncluido, "     (con impuesto, como se captura el precio)", "")
    End Sub

    ''' <summary>
    ''' The floor is the higher of the two costs. For example, with an average of 10.50 and a last
    ''' cost of 12.00 the floor is 12.00, so a price of 11.00 is highlighted.
    ''' </summary>
    Private Function Piso() As Decimal
        If costos Is Nothing Then Return 0
        Return Math.Max(costos.CostoPromedio, costos.CostoUltimo)
    End Function

    Private Sub PintarBajoCosto(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Only data cells of the "precio" column that hold a value are checked; header cells have
        ' RowIndex -1.
        If e.RowIndex < 0 OrElse grid.Columns(e.ColumnIndex).Name <> "precio" OrElse e.Value Is Nothing OrElse IsDBNull(e.Value) Then Return
        Dim precio As Decimal
        ' A zero price, an unparsable price or a zero floor (no costs known) is never flagged.
        If Decimal.TryParse(e.Value.ToString(), precio) AndAlso precio > 0 AndAlso Piso() > 0 AndAlso precio < Piso() Then
            e.CellStyle.BackColor = Drawing.Color.MistyRose
            e.CellStyle.ForeColor = Drawing.Color.Firebrick
            ' Reusing one bold font avoids allocating a new Font for every formatted cell.
            If fuenteBajoCosto Is Nothing Then fuenteBajoCosto = New Drawing.Font(grid.Font, Drawing.FontStyle.Bold)
            e.CellStyle.Font = fuenteBajoCosto
        End If
    End Sub

    Private Sub Cargar()
        ' The same guard as in the limits form: it skips the call while the combo still returns
        ' DataRowView during binding.
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return
        Dim sucursalId = CInt(cboSucursal.SelectedValue)
        ' sucursalId is 0 when "Todas" is selected.
        Dim tabla = ClienteApi.ObtenerPreciosRango(articuloId, sucursalId)
        grid.DataSource = tabla
        If grid.Columns.Contains("lista_precio_id") Then grid.Columns("lista_precio_id").Visible = False
        For Each col In {"precio", "limite_inferior", "limite_superior"}
            If grid.Columns.Contains(col) Then grid.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        ' Headers are renamed only for the columns the returned table actually contains.
        For Each encabezado As (String, String) In {("lista", "Lista"),
                                ("precio", "Precio"),
                                ("limite_inferior", "Desde (cantidad)"),
                                ("limite_superior", "Hasta (cantidad)")}
            If grid.Columns.Contains(encabezado.Item1) Then grid.Columns(encabezado.Item1).HeaderText = encabezado.Item2
        Next
    End Sub

    ' Lee una celda como numero. Una celda vacia vale cero; cualquier otro
    ' texto que no sea un numero se rechaza en vez de guardarse como cero.
    Private Function LeerCelda(row As DataGridViewRow, columna As String) As Decimal
        Dim texto = Convert.ToString(row.Cells(columna).Value, Globalization.CultureInfo.CurrentCulture)
        If String.IsNullOrWhiteSpace(texto) Then Return 0D
        Dim valor As Decimal
        If Decimal.TryParse(texto, Globalization.NumberStyles.Number, Globalization.CultureInfo.CurrentCulture, valor) Then Return valor
        ' The message names the column by its visible header; Guardar catches this
        ' InvalidOperationException and shows it as a warning without saving.
        Throw New InvalidOperationException("'" & texto.Trim() & "' no es un numero valido en " & grid.Columns(columna).HeaderText & ".")
    End Function

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' The branch is read once up front, so the save targets the branch that was selected when
        ' the button was pressed.
        Dim sucursalId = CInt(cboSucursal.SelectedValue)
        Dim lineas As New List(Of LineaPrecioRangoInfo)
        Try
            For Each row As DataGridViewRow In grid.Rows
                If Not row.IsNewRow Then
                    ' The grid allows adding rows, but a row typed in by the user has no
                    ' lista_precio_id, so any such row stops the whole save.
                    If row.Cells("lista_precio_id").Value Is Nothing OrElse IsDBNull(row.Cells("lista_precio_id").Value) Then Throw New InvalidOperationException("Solo se pueden guardar precios de listas existentes; quita las filas nuevas.")
                    lineas.Add(New LineaPrecioRangoInfo With {
                        .ListaPrecioId = CInt(row.Cells("lista_precio_id").Value),
                        .LimiteInferior = LeerCelda(row, "limite_inferior"),
                        .LimiteSuperior = LeerCelda(row, "limite_superior"),
                        .Precio = LeerCelda(row, "precio")
                    })
                End If
            Next
        Catch ex As InvalidOperationException
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' The duplicate check and the save both work on the list returned by PrepararLineasRango,
        ' not on the raw grid values.
        lineas = PreciosPos.PrepararLineasRango(lineas)
        ' Lines covering the whole range (start 0 and end at or above 99999) are ignored. Any
        ' other two lines with the same start are a conflict: for example 0–10 and 0–50 both group
        ' under 0. Only the first conflicting group is reported.
        Dim inferioresRepetidas = lineas.
            Where(Function(l) l.LimiteInferior > 0 OrElse l.LimiteSuperior < 99999D).
            GroupBy(Function(l) l.LimiteInferior).
            FirstOrDefault(Function(g) g.Count() > 1)
        If inferioresRepetidas IsNot Nothing Then
            ' List names are found by matching lista_precio_id back to the grid rows, because the
            ' prepared lines do not carry the list name.
            Dim empatadas = grid.Rows.Cast(Of DataGridViewRow)().
                Where(Function(r) Not r.IsNewRow AndAlso inferioresRepetidas.Any(Function(l) l.ListaPrecioId = CInt(r.Cells("lista_precio_id").Value))).
                Select(Function(r) Convert.ToString(r.Cells("lista").Value)).ToList()
            MessageBox.Show("Las listas " & String.Join(" y ", empatadas) & " empiezan en la misma cantidad (" & inferioresRepetidas.Key.ToString("N2") & ")." & Environment.NewLine &
                            "Cada lista debe empezar en una cantidad mayor que la anterior: cambia el ""Desde"" de una de ellas.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The first attempt passes False. A server rejection whose message starts with "PRECIO
            ' ABAJO DEL COSTO" leads to a confirmation that defaults to No, and then a retry that
            ' passes True.
            ClienteApi.GuardarPreciosRango(articuloId, sucursalId, lineas, False)
        Catch ex As InvalidOperationException When ex.Message.StartsWith("PRECIO ABAJO DEL COSTO")
            If MessageBox.Show(ex.Message & Environment.NewLine & Environment.NewLine &
                               "Cada venta de estas listas seria con perdida, o pediria clave de supervisor en la caja." & Environment.NewLine &
                               "¿Guardar de todos modos?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            Try
                ' A failure on the retry is handled here, because an exception raised inside a
                ' Catch block is not caught by the sibling Catch below.
                ClienteApi.GuardarPreciosRango(articuloId, sucursalId, lineas, True)
            Catch exBajoCosto As InvalidOperationException
                MessageBox.Show(exBajoCosto.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End Try
        Catch ex As InvalidOperationException
            ' Any other InvalidOperationException from the first attempt is shown as a warning and
            ' leaves the form open.
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' This is reached only after a successful save; every Return above skips both the log
        ' entry and the close.
        ClienteApi.RegistrarBitacora("GUARDAR", "articulo_precios_rango", articuloId, articuloCodigo)
        Me.Close()
    End Sub

End Class
