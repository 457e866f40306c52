''' <summary>
''' Pedidos por surtir desde el almacen de la caja (GET /api/pos/pedidos-por-surtir): los
''' pedidos de mostrador y las ordenes de la empresa hermana, con sus renglones y lo que falta de
''' existencia. El elegido se carga en el punto de venta.
''' </summary>
Public Class PedidosPorSurtirForm
    Inherits Form

    Private ReadOnly gridPedidos As New DataGridView()
    Private ReadOnly gridRenglones As New DataGridView()
    ''' <summary>
    ''' Kept in the same order as the rows of gridPedidos. PedidoSeleccionado maps a grid row index
    ''' to a pedido through this order.
    ''' </summary>
    Private pedidos As List(Of PedidoCajaDTO)

    ''' <summary>
    ''' Set only when Cargar accepts a pedido. The caller reads it after the dialog returns OK.
    ''' </summary>
    Public ReadOnly Property Elegido As PedidoCajaDTO

    Public Sub New(almacenId As Integer)
        Text = "Pedidos por surtir"
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        ClientSize = New Size(900, 600)
        For Each g In {gridPedidos, gridRenglones}
            g.ReadOnly = True
            g.AllowUserToAddRows = False
            g.RowHeadersVisible = False
            g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            g.MultiSelect = False
            g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        Next
        gridPedidos.SetBounds(12, 12, 876, 250)
        gridPedidos.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gridRenglones.SetBounds(12, 272, 876, 270)
        gridRenglones.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Dim btnCargar As New Button With {.Text = "Cargar pedido", .Left = 648, .Top = 552, .Width = 120, .Height = 38, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom}
        ' With DialogResult and CancelButton set, this button or Esc closes the dialog with Cancel
        ' and leaves Elegido as Nothing.
        Dim btnCancelar As New Button With {.Text = "Cancelar", .Left = 776, .Top = 552, .Width = 112, .Height = 38, .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom, .DialogResult = DialogResult.Cancel}
        AddHandler btnCargar.Click, Sub() Cargar()
        AddHandler gridPedidos.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Cargar()
        AddHandler gridPedidos.SelectionChanged, Sub() PintarRenglones()
        Controls.AddRange({gridPedidos, gridRenglones, btnCargar, btnCancelar})
        CancelButton = btnCancelar
        TemaVisual.AplicarTema(Me)

        Try
            ' If loading fails, the list becomes empty and a warning is shown, and the form still
            ' opens.
            pedidos = ClienteApi.ObtenerPedidosPorSurtir(almacenId)
        Catch ex As Exception
            pedidos = New List(Of PedidoCajaDTO)()
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        Dim tabla As New DataTable()
        tabla.Columns.Add("Folio") : tabla.Columns.Add("Tipo") : tabla.Columns.Add("Cliente")
        ' Typed columns let the grid format Fecha and Total and treat them as numbers and dates
        ' instead of text.
        tabla.Columns.Add("Fecha", GetType(Date)) : tabla.Columns.Add("Total", GetType(Decimal)) : tabla.Columns.Add("Renglones que faltan", GetType(Integer))
        For Each p In pedidos
            tabla.Rows.Add(p.Folio, p.Tipo, p.Cliente, p.Fecha, p.Total, p.RenglonesConFaltante)
        Next
        gridPedidos.DataSource = tabla
        gridPedidos.Columns("Total").DefaultCellStyle.Format = FormatoPos.FormatoGrid()
    End Sub

    Private Function PedidoSeleccionado() As PedidoCajaDTO
        ' Returns Nothing when there is no current row or its index is beyond the list.
        If gridPedidos.CurrentRow Is Nothing OrElse gridPedidos.CurrentRow.Index >= pedidos.Count Then Return Nothing
        Return pedidos(gridPedidos.CurrentRow.Index)
    End Function

    Private Sub PintarRenglones()
        Dim p = PedidoSeleccionado()
        ' A new table is built on each selection change. With no pedido selected, only empty
        ' columns are shown.
        Dim tabla As New DataTable()
        tabla.Columns.Add("Codigo") : tabla.Columns.Add("Articulo") : tabla.Columns.Add("Cantidad", GetType(Decimal)) : tabla.Columns.Add("Unidad")
        tabla.Columns.Add("Disponible", GetType(Decimal)) : tabla.Columns.Add("Falta", GetType(Boolean))
        If p IsNot Nothing Then
            For Each r In p.Renglones
                tabla.Rows.Add(r.Codigo, r.Articulo, r.Cantidad, r.Unidad, r.Disponible, r.Falta)
            Next
        End If
        gridRenglones.DataSource = tabla
    End Sub

    Private Sub Cargar()
        Dim p = PedidoSeleccionado()
        If p Is Nothing Then
            MessageBox.Show("Elige un pedido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Confirmation is asked only when some renglon lacks stock. Any answer other than Yes
        ' keeps the dialog open.
        If p.RenglonesConFaltante > 0 AndAlso MessageBox.Show("Al pedido le falta existencia en " & p.RenglonesConFaltante & " renglon(es). ¿Cargarlo de todos modos?",
                                                              Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' Elegido is a read-only auto property, so it is set through its backing field.
        _Elegido = p
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
