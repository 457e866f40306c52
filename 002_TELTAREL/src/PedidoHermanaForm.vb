''' <summary>
''' Pedido a una empresa hermana: se elige la hermana y el almacen donde se recibira, se agregan
''' articulos por su codigo con cantidad, y Enviar lo manda a la hermana (POST /api/hermanas/pedido),
''' que lo surte como venta. "Mis pedidos" muestra los enviados y cuanto se ha surtido de cada uno.
''' </summary>
Public Class PedidoHermanaForm
    Inherits Form

    ''' <summary>
    ''' Nothing unless the form is given a caja session. The value is copied unchanged into every
    ''' pedido sent.
    ''' </summary>
    Private ReadOnly cajaSesionId As Long?
    Private ReadOnly cboHermana As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboAlmacen As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtCodigo As New TextBox
    Private ReadOnly txtCantidad As New TextBox With {.Text = "1", .TextAlign = HorizontalAlignment.Right}
    Private ReadOnly txtObservaciones As New TextBox
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    ''' <summary>
    ''' The pedido being built. The grid is bound to it, so rows added or removed show at once, and
    ''' Enviar reads ArticuloId and Cantidad from it.
    ''' </summary>
    Private ReadOnly tabla As New DataTable
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}

    Public Sub New(Optional cajaSesionId As Long? = Nothing)
        Me.cajaSesionId = cajaSesionId
        Text = "Pedido a empresa hermana"
        Width = 1000
        Height = 660
        StartPosition = FormStartPosition.CenterScreen
        UiHelpers.AgregarCampo(Me, "Hermana", 16, 16, cboHermana, 300, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(Me, "Recibe en", 420, 16, cboAlmacen, 240, 24, UiHelpers.AnchoLabelCompacto)
        Dim btnMisPedidos As New Button With {.Text = "Mis pedidos", .Left = 800, .Top = 14, .Width = 160, .Height = 28}
        UiHelpers.AgregarCampo(Me, "Codigo", 16, 52, txtCodigo, 200, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(Me, "Cantidad", 310, 52, txtCantidad, 80, 24, 60)
        Dim btnAgregar As New Button With {.Text = "Agregar", .Left = 470, .Top = 50, .Width = 90, .Height = 28}
        ' ArticuloId is kept for the request but hidden in the grid. Cantidad is Decimal, so the
        ' grid rejects non-numeric edits.
        tabla.Columns.Add("ArticuloId", GetType(Integer))
        tabla.Columns.Add("Codigo", GetType(String))
        tabla.Columns.Add("Descripcion", GetType(String))
        tabla.Columns.Add("Unidad", GetType(String))
        tabla.Columns.Add("Cantidad", GetType(Decimal))
        grid.DataSource = tabla
        ' The grid's size comes from ClientSize and leaves 110 px below it for the notes, buttons
        ' and status. With the anchors, that band stays at the bottom when the form is resized.
        grid.SetBounds(16, 88, ClientSize.Width - 32, ClientSize.Height - 88 - 110)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim y = ClientSize.Height - 100
        Dim lblObs As New Label With {.Text = "Notas", .Left = 16, .Top = y + 4, .AutoSize = True}
        txtObservaciones.SetBounds(86, y, 500, 24)
        Dim btnQuitar As New Button With {.Text = "Quitar renglon", .Left = 600, .Top = y - 2, .Width = 130, .Height = 30}
        Dim btnEnviar As New Button With {.Text = "Enviar pedido", .Left = ClientSize.Width - 16 - 180, .Top = y - 6, .Width = 180, .Height = 40}
        lblEstado.SetBounds(16, y + 36, ClientSize.Width - 32, 50)
        For Each c As Control In {lblObs, txtObservaciones, btnQuitar, lblEstado}
            c.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
        btnEnviar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange({btnMisPedidos, btnAgregar, grid, lblObs, txtObservaciones, btnQuitar, btnEnviar, lblEstado})
        AddHandler btnAgregar.Click, Sub() Agregar()
        AddHandler txtCodigo.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              e.SuppressKeyPress = True
                                              Agregar()
                                          End If
                                      End Sub
        AddHandler btnQuitar.Click, Sub() If grid.CurrentRow IsNot Nothing Then tabla.Rows.RemoveAt(grid.CurrentRow.Index)
        AddHandler btnEnviar.Click, AddressOf Enviar
        AddHandler btnMisPedidos.Click, Sub() MostrarMisPedidos(Me)
        ' This runs after each binding, so the hidden column and the read-only rule are applied
        ' again. Only Cantidad stays editable.
        AddHandler grid.DataBindingComplete, Sub()
                                                 grid.Columns("ArticuloId").Visible = False
                                                 For Each c As DataGridViewColumn In grid.Columns
                                                     c.ReadOnly = c.Name <> "Cantidad"
                                                 Next
                                             End Sub
        TemaVisual.AplicarTema(Me)
        Try
            ' The members are set before DataSource so binding uses them from the start. The
            ' selected Esquema is what Enviar sends as the target.
            cboHermana.DisplayMember = "Nombre"
            cboHermana.ValueMember = "Esquema"
            cboHermana.DataSource = ClienteApi.ObtenerHermanas()
            cboAlmacen.DisplayMember = "nombre"
            cboAlmacen.ValueMember = "id"
            cboAlmacen.DataSource = ClienteApi.ObtenerAlmacenesCatalogo(Sesion.SucursalPrincipalID, "")
        Catch ex As Exception
            ' If loading fails, the combos can stay empty, and Enviar then refuses for lack of a
            ' hermana.
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Agregar()
        Dim cantidad As Decimal
        If txtCodigo.Text.Trim() = "" Then Return
        ' Parsing uses InvariantCulture, so the decimal separator is a period: "2.5" is accepted.
        ' Zero, negative and unparsable amounts are rejected.
        If Not Decimal.TryParse(txtCantidad.Text.Trim(), NumberStyles.Number, CultureInfo.InvariantCulture, cantidad) OrElse cantidad <= 0 Then
            Avisar("La cantidad debe ser mayor que cero.", True)
            Return
        End If
        Try
            ' An exact lookup by code; a miss reports the code that was typed.
            Dim id = ClienteApi.BuscarArticuloExacto(txtCodigo.Text.Trim(), True)
            If Not id.HasValue Then
                Avisar("No se encontro el articulo '" & txtCodigo.Text.Trim() & "'.", True)
                Return
            End If
            Dim info = ClienteApi.ObtenerInfoParaRenglonCompra(id.Value)
            ' If info is Nothing, the row still gets the id and the quantity but empty text
            ' columns. Adding the same code twice gives two separate rows.
            tabla.Rows.Add(id.Value, info?.Codigo, info?.Descripcion, info?.UnidadBaseCodigo, cantidad)
            txtCodigo.Clear()
            txtCantidad.Text = "1"
            txtCodigo.Focus()
            ' Clears any earlier message.
            Avisar("", False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub Enviar(sender As Object, e As EventArgs)
        ' Commits a quantity still being typed in the grid, so the checks and the request see it.
        grid.EndEdit()
        If cboHermana.SelectedValue Is Nothing Then
            Avisar("Elige la empresa hermana a la que se pide.", True)
            Return
        End If
        If tabla.Rows.Count = 0 Then
            Avisar("Agrega al menos un articulo.", True)
            Return
        End If
        ' A cell the user cleared holds DBNull.
        If tabla.Rows.Cast(Of DataRow)().Any(Function(r) IsDBNull(r("Cantidad")) OrElse CDec(r("Cantidad")) <= 0) Then
            Avisar("Todas las cantidades deben ser mayores que cero.", True)
            Return
        End If
        Try
            ' Each row sends only the article id and the quantity. With no almacen selected,
            ' AlmacenId goes as Nothing.
            Dim req As New HermanasPedidosPos.CrearPedidoHermanaDTO With {
                .Esquema = CStr(cboHermana.SelectedValue), .CajaSesionId = cajaSesionId, .Observaciones = txtObservaciones.Text.Trim(),
                .AlmacenId = If(cboAlmacen.SelectedValue Is Nothing, CType(Nothing, Integer?), Convert.ToInt32(cboAlmacen.SelectedValue)),
                .Renglones = tabla.Rows.Cast(Of DataRow)().Select(Function(r) New HermanasPedidosPos.RenglonPedidoHermanaDTO With {
                    .ArticuloId = CInt(r("ArticuloId")), .Cantidad = CDec(r("Cantidad"))}).ToList()}
            Dim id = ClienteApi.CrearPedidoHermana(req)
            ' The rows and notes are cleared only after a successful send. On failure they stay so
            ' the pedido can be sent again. The hermana and almacen selections are kept.
            tabla.Rows.Clear()
            txtObservaciones.Clear()
            Avisar("Pedido enviado a " & cboHermana.Text & " (documento " & id & ").", False)
        Catch ex As Exception
            Avisar("No se pudo enviar: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>Los pedidos enviados a las hermanas, con lo surtido de cada renglon.</summary>
    Public Shared Sub MostrarMisPedidos(owner As IWin32Window)
        ' Shared, so it can open without a PedidoHermanaForm. The pedidos grid is docked on top
        ' and the renglones grid below it.
        Using f As New Form With {.Text = "Mis pedidos a hermanas", .Width = 1000, .Height = 560, .StartPosition = FormStartPosition.CenterParent}
            Dim pedidos As New DataGridView With {.Dock = DockStyle.Top, .Height = 280, .ReadOnly = True, .AllowUserToAddRows = False,
                .RowHeadersVisible = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
            Dim renglones As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}
            Try
                Dim lista = ClienteApi.ObtenerPedidosHermana()
                pedidos.DataSource = lista
                AddHandler pedidos.SelectionChanged, Sub()
                                                         If pedidos.CurrentRow Is Nothing Then Return
                                                         ' The grid is bound to lista directly, so the row
                                                         ' index is used to find the pedido whose renglones
                                                         ' are shown.
                                                         renglones.DataSource = lista(pedidos.CurrentRow.Index).Renglones
                                                     End Sub
            Catch ex As Exception
                ' A load failure is shown in the title, and the dialog still opens.
                f.Text &= ": " & ex.Message
            End Try
            ' renglones is added first, so pedidos is docked to the top before renglones fills the
            ' space that remains.
            f.Controls.AddRange({renglones, pedidos})
            TemaVisual.AplicarTema(f)
            f.ShowDialog(owner)
        End Using
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

End Class
