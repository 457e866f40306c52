' Shows the spare parts of a chosen parts warehouse with a suggested reorder quantity, lets the
' user edit quantities or costs, add or remove rows and pick a supplier, then sends the rows with
' a positive quantity as a purchase order. The constructor builds the controls before
' CargarAlmacenes fills the warehouse combo and the first suggestion list, because both need the
' grid and combo to exist. CargarSugerencias rebuilds a local DataTable bound to the grid, and
' AgregarRenglon and Guardar both read that same bound table. The supplier id lives only in
' proveedorId, set by SeleccionarProveedor and checked by Guardar.
Option Strict On
Option Explicit On

Imports System.Data
Imports System.Windows.Forms

''' <summary>
''' Pantalla donde el encargado del taller mira que refacciones les van a la baja en
''' existencia y manda a PEDIR a proveedor.
''' <para>
''' Genera una orden de COMPRA pendiente de recibir. El almacenista la atiende despues con
''' una Orden de entrada y una Aplicacion como cualquier otra compra.
''' </para>
''' </summary>
Public Class PedidoRefaccionesForm
    Inherits Form

    Private ReadOnly cboAlmacen As New ComboBox()
    ''' <summary>
    ''' Read-only so the supplier can only be set through the search dialog, which also receives
    ''' this text as its starting filter.
    ''' </summary>
    Private ReadOnly txtProveedor As New TextBox() With {.ReadOnly = True}
    Private ReadOnly txtObservaciones As New TextBox()
    Private ReadOnly chkSoloBajoMinimo As New CheckBox() With {.Text = "Solo lo que esta bajo minimo/reorden", .Checked = True, .AutoSize = True}
    Private ReadOnly grid As New DataGridView()

    ''' <summary>
    ''' Zero means no supplier chosen and makes Guardar refuse. It is not reset after a successful
    ''' order, so the next order reuses the same supplier.
    ''' </summary>
    Private proveedorId As Integer = 0

    Public Sub New()
        Text = "Pedido de refacciones al proveedor"
        Width = 1500
        Height = 820
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1120, 640)

        Construir()
        CargarAlmacenes()
        TemaVisual.AplicarTema(Me)
        ' Passes CargarSugerencias as the reload routine. Any reload it triggers rebuilds the grid
        ' and discards unsaved quantity edits and manually added rows.
        CambiosEnVivo.SoloF5(Me, AddressOf CargarSugerencias)
    End Sub

    Private Sub Construir()
        Dim gbPedido As New GroupBox() With {.Text = "Pedido", .Left = 14, .Top = 10, .Width = 1452, .Height = 120, .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)}
        Controls.Add(gbPedido)

        UiHelpers.AgregarCampo(gbPedido, "Almacen de refacciones", 14, 28, cboAlmacen, 320, 24, 160, Nothing)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        ' Changing warehouse replaces the whole grid table, so edits made for the previous
        ' warehouse are lost.
        AddHandler cboAlmacen.SelectedIndexChanged, Sub(s, e) CargarSugerencias()

        UiHelpers.AgregarCampo(gbPedido, "Proveedor", 540, 28, txtProveedor, 340, 24, 90, Nothing)
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtProveedor, "Buscar proveedor (F9)",
                Function() New BuscarProveedorForm(txtProveedor.Text, 0, False, Nothing, False, False),
                AddressOf SeleccionarProveedor, Nothing)

        chkSoloBajoMinimo.SetBounds(14, 66, 320, 22)
        ' Toggling the filter also reloads from the server and drops manual rows.
        AddHandler chkSoloBajoMinimo.CheckedChanged, Sub(s, e) CargarSugerencias()
        gbPedido.Controls.Add(chkSoloBajoMinimo)

        UiHelpers.AgregarCampo(gbPedido, "Observaciones", 540, 64, txtObservaciones, 700, 24, 90, Nothing)

        Dim gbRef As New GroupBox() With {.Text = "Refacciones a pedir (captura la cantidad; 0 = no se pide)", .Left = 14, .Top = 138, .Width = 1452, .Height = 560, .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)}
        Controls.Add(gbRef)

        Dim btnAgregar As New Button() With {.Text = "Agregar refaccion... (F9)", .Left = 14, .Top = 22, .Width = 190, .Height = 28}
        AddHandler btnAgregar.Click, AddressOf AgregarRenglon
        gbRef.Controls.Add(btnAgregar)
        Dim btnQuitar As New Button() With {.Text = "Quitar renglon", .Left = 214, .Top = 22, .Width = 140, .Height = 28}
        AddHandler btnQuitar.Click, Sub()
                                        ' Removing the row from the bound grid also takes it out
                                        ' of the DataTable, so Guardar no longer sends it.
                                        If grid.CurrentRow IsNot Nothing AndAlso Not grid.CurrentRow.IsNewRow Then grid.Rows.Remove(grid.CurrentRow)
                                    End Sub
        gbRef.Controls.Add(btnQuitar)

        grid.SetBounds(14, 58, 1424, 488)
        grid.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' With no blank new row, rows come only from the server list or from AgregarRenglon.
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gbRef.Controls.Add(grid)

        Dim btnGuardar As New Button() With {.Text = "Lanzar pedido a proveedor", .Left = 14, .Top = 708, .Width = 240, .Height = 36, .Anchor = CType(AnchorStyles.Bottom Or AnchorStyles.Left, AnchorStyles)}
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.Add(btnGuardar)

        KeyPreview = True
        AddHandler KeyDown, Sub(s, e)
                                ' F9 anywhere opens the part search, except in the supplier box,
                                ' where F9 is left to that box's supplier search button.
                                If e.KeyCode = Keys.F9 AndAlso Not txtProveedor.Focused Then
                                    e.SuppressKeyPress = True
                                    AgregarRenglon(Nothing, EventArgs.Empty)
                                End If
                            End Sub
    End Sub

    Private Sub CargarAlmacenes()
        Dim almacenes = ClienteApi.ObtenerAlmacenesRefacciones(Sesion.SucursalPrincipalID)
        cboAlmacen.DataSource = almacenes
        cboAlmacen.DisplayMember = "descripcion"
        cboAlmacen.ValueMember = "id"

        ' With no parts warehouse, the combo stays without a usable value, so later loads,
        ' additions and saving are all refused by their SelectedValue checks.
        If almacenes Is Nothing OrElse almacenes.Rows.Count = 0 Then
            MessageBox.Show(Me, "No hay ningun almacen marcado como REFACCIONES en esta sucursal." & vbCrLf & vbCrLf &
                            "Ve a Catalogos > Almacenes y marca el tipo 'REFACCIONES' en el almacen del taller.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim porDefecto = ClienteApi.ObtenerAlmacenRefaccionesPorDefecto(Sesion.SucursalPrincipalID)
        If porDefecto > 0 Then
            ' Any exception from selecting the default id is ignored, and the combo keeps its
            ' current selection.
            Try
                cboAlmacen.SelectedValue = porDefecto
            Catch
            End Try
        End If
        ' Called explicitly because, if the default was already the selected item,
        ' SelectedIndexChanged would not fire and the grid would stay empty.
        CargarSugerencias()
    End Sub

    ''' <summary>
    ''' Lista lo que le va a la baja en el almacen elegido, con la cantidad sugerida
    ''' ya precargada en la cantidad a pedir (el encargado la ajusta).
    ''' </summary>
    Private Sub CargarSugerencias()
        ' While the DataSource is being bound, before ValueMember is set, SelectedValue can be the
        ' whole DataRowView instead of an id. Those calls are skipped.
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then Return

        ' The server's suggested amount goes straight into Cantidad. For example, a row with
        ' sugerido 5 and costo_ultimo 120 is saved as 5 units at 120 unless the user changes it.
        Dim tabla = ClienteApi.ObtenerRefaccionesParaPedido(CInt(cboAlmacen.SelectedValue), chkSoloBajoMinimo.Checked)

        ' A fresh typed table on every load, so edited cells are stored as decimals and nothing
        ' from the previous warehouse survives.
        Dim dt As New DataTable()
        dt.Columns.Add("ArticuloId", GetType(Integer))
        dt.Columns.Add("Codigo", GetType(String))
        dt.Columns.Add("Descripcion", GetType(String))
        dt.Columns.Add("Existencia", GetType(Decimal))
        dt.Columns.Add("Minimo", GetType(Decimal))
        dt.Columns.Add("Reorden", GetType(Decimal))
        dt.Columns.Add("Maximo", GetType(Decimal))
        dt.Columns.Add("Cantidad", GetType(Decimal))
        dt.Columns.Add("Costo", GetType(Decimal))

        For Each r As DataRow In tabla.Rows
            dt.Rows.Add(Convert.ToInt32(r("id")), r("codigo").ToString(), r("descripcion").ToString(),
                        Convert.ToDecimal(r("existencia")), Convert.ToDecimal(r("minimo")),
                        Convert.ToDecimal(r("punto_reorden")), Convert.ToDecimal(r("maximo")),
                        Convert.ToDecimal(r("sugerido")), Convert.ToDecimal(r("costo_ultimo")))
        Next

        ' Column headers, widths and formats are reapplied after each rebind.
        grid.DataSource = dt
        If grid.Columns.Contains("ArticuloId") Then grid.Columns("ArticuloId").Visible = False
        Configurar("Codigo", "Codigo", 140, True)
        Configurar("Descripcion", "Descripcion", 420, True)
        Configurar("Existencia", "Existencia", 100, True)
        Configurar("Minimo", "Minimo", 90, True)
        Configurar("Reorden", "Reorden", 90, True)
        Configurar("Maximo", "Maximo", 90, True)
        ' Only Cantidad and Costo are editable. The stock figures stay read-only.
        Configurar("Cantidad", "Cantidad a pedir", 130, False)
        Configurar("Costo", "Costo unitario", 120, False)
        For Each col In {"Existencia", "Minimo", "Reorden", "Maximo", "Cantidad", "Costo"}
            If grid.Columns.Contains(col) Then grid.Columns(col).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        Next
    End Sub

    ''' <summary>
    ''' Quietly does nothing when the column is absent.
    ''' </summary>
    Private Sub Configurar(nombre As String, encabezado As String, ancho As Integer, soloLectura As Boolean)
        If Not grid.Columns.Contains(nombre) Then Return
        grid.Columns(nombre).HeaderText = encabezado
        grid.Columns(nombre).Width = ancho
        grid.Columns(nombre).ReadOnly = soloLectura
    End Sub

    ''' <summary>
    ''' Si la refaccion pedida no salio en la sugerencia, el encargado la busca y la
    ''' agrega a mano con F9.
    ''' </summary>
    Private Sub AgregarRenglon(sender As Object, e As EventArgs)
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona primero el almacen de refacciones.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The search is limited to the selected warehouse and starts with an empty filter.
        Using buscador As New BuscarRefaccionForm(CInt(cboAlmacen.SelectedValue), "")
            If buscador.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim dt = TryCast(grid.DataSource, DataTable)
            ' No bound table means suggestions were never loaded, so there is nowhere to add the
            ' row.
            If dt Is Nothing Then Return

            ' Compares by article id, so a manual add cannot list an article twice.
            For Each r As DataRow In dt.Rows
                If Convert.ToInt32(r("ArticuloId")) = buscador.SelectedArticuloId Then
                    MessageBox.Show("Esa refaccion ya esta en la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
            Next

            ' Manual rows have zero stock, minimum, reorder and maximum values, a quantity of 1
            ' and the cost returned by the search.
            dt.Rows.Add(buscador.SelectedArticuloId, buscador.SelectedCodigo, buscador.SelectedDescripcion,
                        0D, 0D, 0D, 0D, 1D, buscador.SelectedCosto)
        End Using
    End Sub

    Private Sub SeleccionarProveedor(id As Integer)
        proveedorId = id
        Dim dt = ClienteApi.ObtenerProveedorDetalle(id)
        ' If the detail lookup returns no rows, the box shows "Proveedor" plus the id, so a
        ' selection is still visible.
        txtProveedor.Text = If(dt IsNot Nothing AndAlso dt.Rows.Count > 0, dt.Rows(0)("nombre").ToString(), "Proveedor " & CStr(id))
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona el almacen de refacciones.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Checked after the warehouse, so the user fixes the warehouse first.
        If proveedorId = 0 Then
            MessageBox.Show("Elige el proveedor al que se le va a pedir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim dt = TryCast(grid.DataSource, DataTable)
        Dim partidas As New List(Of LineaCompraDTO)
        If dt IsNot Nothing Then
            For Each r As DataRow In dt.Rows
                ' Rows with a zero, negative, blank or unreadable quantity are skipped. For
                ' example, quantities 3, 0 and -2 produce a single line of 3.
                Dim cantidad = ConvertirDecimal(r("Cantidad"))
                If cantidad <= 0D Then Continue For
                partidas.Add(New LineaCompraDTO() With {
                    .ArticuloId = Convert.ToInt32(r("ArticuloId")),
                    .Cantidad = cantidad,
                    .CostoUnitario = ConvertirDecimal(r("Costo")),
                    .DescuentoPct = 0D})
            Next
        End If

        If partidas.Count = 0 Then
            MessageBox.Show("Captura la cantidad de al menos una refaccion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Try
            ' The returned id is shown to the user as the order number.
            Dim ordenId = ClienteApi.GenerarPedidoRefacciones(Sesion.SucursalPrincipalID, CInt(cboAlmacen.SelectedValue),
                                                              proveedorId, partidas, txtObservaciones.Text.Trim(), Sesion.UsuarioActualID, Nothing)
            MessageBox.Show("Pedido a proveedor generado (#" & CStr(ordenId) & ") con " & CStr(partidas.Count) & " renglon(es)." & vbCrLf & vbCrLf &
                            "Sigue el ciclo normal de compras: Orden de entrada y despues Aplicacion.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' After success, the observations are cleared and the list is reloaded, so edits and
            ' manual rows are dropped while the supplier and warehouse stay selected.
            txtObservaciones.Clear()
            CargarSugerencias()
        Catch ex As Exception
            ' On any failure, only the message is shown and the grid is left as it was, so the
            ' user can retry without losing their entries.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Shared Function ConvertirDecimal(valor As Object) As Decimal
        ' Nothing and DBNull count as zero.
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0D
        Dim resultado As Decimal
        ' Parses the text form with the current culture. A failed parse leaves the result at 0, so
        ' text like "abc" becomes 0 and Guardar skips the row.
        Decimal.TryParse(valor.ToString(), resultado)
        Return resultado
    End Function
End Class
