''' <summary>
''' Componentes de un paquete (articulo tipo KIT): cada componente con su cantidad por paquete, alta o cambio
''' y baja, y la vista previa de como se reparte el precio del paquete en una lista (/api/kits).
''' </summary>
Public Class ArticuloKitForm
    Inherits Form

    ''' <summary>
    ''' Id of the package article whose components are listed; every lookup, save and preview uses
    ''' it.
    ''' </summary>
    Private ReadOnly kitArticuloId As Integer
    Private ReadOnly grid As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False}
    Private ReadOnly txtComponente As New TextBox
    Private ReadOnly txtCantidad As New TextBox With {.Text = "1"}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar componente"}
    Private ReadOnly btnQuitar As New Button With {.Text = "Quitar componente"}
    Private ReadOnly cboLista As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly btnPrevisualizar As New Button With {.Text = "Ver reparto"}
    Private ReadOnly gridReparto As New DataGridView With {.AllowUserToAddRows = False, .ReadOnly = True, .RowHeadersVisible = False}
    Private ReadOnly lblEstado As New Label With {.AutoSize = False}
    ''' <summary>
    ''' Id of the article being entered as a component. Nothing means no article is resolved yet, so
    ''' Guardar runs the code lookup first.
    ''' </summary>
    Private componenteId As Integer?

    Public Sub New(kitArticuloId As Integer, codigo As String, descripcion As String)
        Me.kitArticuloId = kitArticuloId
        Text = "Componentes del paquete " & codigo & " - " & descripcion
        Width = 860
        Height = 640
        StartPosition = FormStartPosition.CenterParent
        grid.SetBounds(16, 16, 810, 220)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grid)
        UiHelpers.AgregarCampo(Me, "Componente (codigo)", 16, 252, txtComponente, 200, anchoLabel:=140)
        UiHelpers.AgregarCampo(Me, "Cantidad por paquete", txtComponente.Right + 16, 252, txtCantidad, 80, anchoLabel:=140)
        btnGuardar.SetBounds(16, 284, 170, 32)
        btnQuitar.SetBounds(196, 284, 170, 32)
        UiHelpers.AgregarCampo(Me, "Lista de precios", 16, 336, cboLista, 240, anchoLabel:=140)
        btnPrevisualizar.SetBounds(cboLista.Right + 12, 330, 130, 32)
        gridReparto.SetBounds(16, 370, 810, 170)
        gridReparto.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        lblEstado.SetBounds(16, 548, 810, 40)
        lblEstado.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange({btnGuardar, btnQuitar, btnPrevisualizar, gridReparto, lblEstado})
        ' After each rebind the internal id columns are hidden, but they stay readable: Elegir
        ' reads componente_articulo_id and Quitar reads id from them.
        AddHandler grid.DataBindingComplete, Sub() OcultarColumnas(grid, "id", "componente_articulo_id", "unidad_id", "renglon")
        AddHandler grid.SelectionChanged, Sub() Elegir()
        ' Clicking a button moves focus off the text box and raises Leave, so a typed code is
        ' usually resolved before Guardar runs.
        AddHandler txtComponente.Leave, Sub() BuscarComponente()
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnQuitar.Click, Sub() Quitar()
        AddHandler btnPrevisualizar.Click, Sub() Previsualizar(True)
        cboLista.DisplayMember = "nombre"
        cboLista.ValueMember = "id"
        cboLista.DataSource = ClienteApi.ObtenerCatalogoGenerico("cat_listas_precios", True)
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Cargar()
        ' Reassigning the data source rebuilds the rows, and the status line counts whatever came
        ' back.
        grid.DataSource = ClienteApi.ObtenerComponentesKit(kitArticuloId)
        lblEstado.Text = grid.Rows.Count & " componente(s)."
    End Sub

    ''' <summary>El renglon elegido pasa a la captura para cambiar su cantidad.</summary>
    Private Sub Elegir()
        ' SelectionChanged can fire while the grid is still unbound or empty, so this returns
        ' unless a current row and a codigo column exist.
        If grid.CurrentRow Is Nothing OrElse Not grid.Columns.Contains("codigo") Then Return
        txtComponente.Text = Convert.ToString(grid.CurrentRow.Cells("codigo").Value)
        ' The "0.####" format drops trailing zeros, so 2.5000 shows as "2.5" and 3 shows as "3".
        txtCantidad.Text = Convert.ToDecimal(grid.CurrentRow.Cells("cantidad").Value).ToString("0.####")
        componenteId = Convert.ToInt32(grid.CurrentRow.Cells("componente_articulo_id").Value)
    End Sub

    Private Sub BuscarComponente()
        Dim codigo = txtComponente.Text.Trim()
        ' An empty code clears the id, so an earlier selection cannot be saved under a blank box.
        If codigo = "" Then componenteId = Nothing : Return
        Dim id = ClienteApi.BuscarArticuloExacto(codigo)
        ' A code with no exact match also clears the id, which makes Guardar warn instead of
        ' saving the old component.
        If id.HasValue Then AplicarComponente(id.Value) Else componenteId = Nothing
    End Sub

    ''' <summary>Fija el articulo que se captura como componente.</summary>
    Private Sub AplicarComponente(articuloId As Integer)
        componenteId = articuloId
    End Sub

    Private Sub Guardar()
        ' The lookup is tried again in case Leave never ran, for example when the code was typed
        ' and Enter was pressed.
        If Not componenteId.HasValue Then BuscarComponente()
        If Not componenteId.HasValue Then
            MessageBox.Show("No hay un articulo con ese codigo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtComponente.Focus() : Return
        End If
        Dim cantidad As Decimal
        ' The quantity is parsed with the current culture, and text, "0" and negative values are
        ' all rejected.
        If Not Decimal.TryParse(txtCantidad.Text.Trim(), cantidad) OrElse cantidad <= 0D Then
            MessageBox.Show("La cantidad por paquete debe ser mayor que cero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCantidad.Focus() : Return
        End If
        Try
            ClienteApi.GuardarComponenteKit(kitArticuloId, New ComponenteKitInfo With {.ComponenteArticuloId = componenteId.Value, .Cantidad = cantidad})
            ' After a successful save the capture is reset to a blank code with quantity 1 and the
            ' list is reloaded. A failure leaves the capture as it was so it can be corrected.
            componenteId = Nothing
            txtComponente.Clear() : txtCantidad.Text = "1"
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Quitar()
        If grid.CurrentRow Is Nothing Then
            MessageBox.Show("Elige el componente que vas a quitar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            ' The row's own "id" column, read as a 64-bit value, names the link to delete, not the
            ' component article.
            ClienteApi.EliminarComponenteKit(Convert.ToInt64(grid.CurrentRow.Cells("id").Value))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Reparte el precio de un paquete de la lista elegida entre sus componentes; avisar muestra el error en un mensaje.</summary>
    Private Sub Previsualizar(avisar As Boolean)
        ' A missing value means no price list is chosen, and nothing is requested.
        Dim listaId = modMaquilaUi.ValorCombo(cboLista)
        If Not listaId.HasValue Then
            If avisar Then MessageBox.Show("Elige la lista de precios.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The request is for cantidad=1, so totals describe a single package, priced at the
            ' session's main branch.
            Dim r = ClienteApi.ObtenerJson(Of ExplosionKitDTO)($"/api/kits/{kitArticuloId}/explotar?sucursalId={Sesion.SucursalPrincipalID}&listaPrecioId={listaId.Value}&cantidad=1")
            ' Projecting into anonymous objects limits the preview to these five columns.
            gridReparto.DataSource = r.Renglones.Select(Function(x) New With {x.Codigo, x.Descripcion, x.Cantidad, x.PrecioListaBase, x.PrecioUnitario}).ToList()
            ' Amounts use the current culture's currency format with two decimals.
            lblEstado.Text = "Precio del paquete " & r.TotalKit.ToString("C2") & "; sueltos " & r.TotalComponentesLista.ToString("C2") &
                             "; ahorro " & r.AhorroTotal.ToString("C2") & "."
        Catch ex As Exception
            ' On failure the old preview is cleared so it cannot be mistaken for the current list.
            gridReparto.DataSource = Nothing
            lblEstado.Text = "Sin reparto: " & ex.Message
            If avisar Then MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
