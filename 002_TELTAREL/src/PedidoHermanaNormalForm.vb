''' <summary>
''' Pedido a una empresa hermana. Se construye un carrito (articulo + cantidad + unidad),
''' se ven antes las existencias que tiene la hermana, y al enviar se crea UNA
''' orden por surtir en su sistema. Lo que surtan llega como compra por recibir.
''' </summary>
Public Class PedidoHermanaNormalForm

    ''' <summary>
    ''' Sister companies loaded by CargarHermanas and bound to cboHermana; only entries with
    ''' ProveedorId &gt; 0 get here, and a failed read leaves an empty list rather than Nothing.
    ''' </summary>
    Private hermanas As New List(Of HermanasAlCostoPos.HermanaCatalogoDTO)
    ''' <summary>
    ''' Zero means no article is chosen: Agregar, PintarBotones and PintarExistencias all require a
    ''' value above zero, and Agregar resets it to zero after each addition.
    ''' </summary>
    Private articuloId As Integer ' articulo elegido (base) en el catalogo de mi caja
    ''' <summary>
    ''' The cart itself and the only source of truth; tabla is rebuilt from it, and a line is
    ''' identified by article id plus unit id.
    ''' </summary>
    Private ReadOnly renglones As New List(Of Renglon)

    ''' <summary>
    ''' Display copy of renglones for the grid; the hidden unidad and articulo_id columns are what
    ''' Quitar reads back to find the line to remove.
    ''' </summary>
    Private ReadOnly tabla As New DataTable()

    Public Sub New()
        Text = "Pedido a empresa hermana"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1000, 520)
        StartPosition = FormStartPosition.CenterScreen
        KeyPreview = True
        Construir()
        TemaVisual.AplicarTema(Me)
        UiHelpers.AjustarAPantalla(Me)
        ConteoGrid.FijarSustantivo(grid, "renglones")
        CambiosEnVivo.NoAplica(Me)

        ' The sister list is requested only after the form is first displayed, so any warning from
        ' the load appears over the visible form.
        AddHandler Shown, Sub() CargarHermanas()
        AddHandler KeyDown, Sub(s, e)
                                ' With KeyPreview on, this form handler sees keys first; the empty
                                ' F9 branch leaves F9 to txtCodigo's own handler, and Delete
                                ' removes a cart line only while the grid has focus, so Delete
                                ' keeps its usual meaning in text fields.
                                If e.KeyCode = Keys.F9 AndAlso txtCodigo.Focused Then
                                    ' El F9 en el codigo lo atiende el propio campo.
                                ElseIf e.KeyCode = Keys.Delete AndAlso grid.Focused Then
                                    Quitar()
                                End If
                            End Sub
    End Sub

    Private Sub Construir()
        Dim pnlCuerpo As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(16, 4, 16, 12)}
        Dim pnlArmo As New Panel() With {.Dock = DockStyle.Top, .Height = 212, .Padding = New Padding(16, 4, 16, 4)}
        Dim pnlCab As New Panel() With {.Dock = DockStyle.Top, .Height = 72, .Padding = New Padding(16, 10, 16, 0)}
        ' WinForms docks the last-added control first, so pnlCab ends up topmost, pnlArmo below
        ' it, and pnlCuerpo fills what remains.
        Controls.Add(pnlCuerpo)
        Controls.Add(pnlArmo)
        Controls.Add(pnlCab)

        ' Hermana a la que se le pide (arriba, mas prominente).
        Dim gboxH As New GroupBox() With {.Text = "A que empresa hermana se le pide", .Dock = DockStyle.Fill}
        pnlCab.Controls.Add(gboxH)
        UiHelpers.AgregarCampo(gboxH, "Hermana", 16, 26, cboHermana, 360, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Switching sisters refilters the stock grid by the new company's name and rewrites the
        ' send button, whose text includes that name.
        AddHandler cboHermana.SelectedIndexChanged, Sub()
                                                        PintarExistencias()
                                                        PintarBotones()
                                                    End Sub
        btnMisPedidos.SetBounds(560, 22, 160, 30)
        AddHandler btnMisPedidos.Click, Sub() PedidoHermanaForm.MostrarMisPedidos(Me)
        gboxH.Controls.Add(btnMisPedidos)

        ' Armar el articulo: el codigo en tu catalogo, cantidad y unidad.
        Dim gboxA As New GroupBox() With {.Text = "Articulo", .Dock = DockStyle.Fill}
        pnlArmo.Controls.Add(gboxA)
        UiHelpers.AgregarCampo(gboxA, "Codigo", 16, 28, txtCodigo, 150, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        Dim btnBuscarA = modBusquedaRapida.CrearBotonBusqueda("Buscar articulo (F9)")
        btnBuscarA.SetBounds(txtCodigo.Right + 4, txtCodigo.Top, 26, txtCodigo.Height)
        gboxA.Controls.Add(btnBuscarA)
        AddHandler btnBuscarA.Click, Sub() BuscarArticulo()
        AddHandler txtCodigo.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.F9 Then
                                              e.SuppressKeyPress = True
                                              BuscarArticulo()
                                          End If
                                      End Sub
        lblArticulo.SetBounds(300, 28, 400, 24)
        gboxA.Controls.Add(lblArticulo)
        ' Keeps the description label stretched to the group box's right edge minus 16 pixels,
        ' never narrower than 100.
        AddHandler gboxA.Resize, Sub()
                                     lblArticulo.Width = Math.Max(100, gboxA.ClientSize.Width - lblArticulo.Left - 16)
                                 End Sub
        UiHelpers.AgregarCampo(gboxA, "Cantidad", 16, 64, txtCantidad, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(gboxA, "Unidad", 270, 64, cboUnidad, 270, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        btnAgregar.SetBounds(660, 60, 260, 32)
        AddHandler btnAgregar.Click, Sub() Agregar()
        gboxA.Controls.Add(btnAgregar)
        AddHandler txtCantidad.KeyDown, Sub(s, e)
                                            If e.KeyCode = Keys.Enter Then
                                                e.SuppressKeyPress = True
                                                Agregar()
                                            End If
                                        End Sub
        ' The Add button's enabled state and caption are recomputed on every edit of quantity or
        ' unit.
        AddHandler txtCantidad.TextChanged, Sub() PintarBotones()
        AddHandler cboUnidad.SelectedIndexChanged, Sub() PintarBotones()

        ' Existencias que aun tiene la hermana (en vivo al elegir el articulo).
        Dim pnlExist As New Panel() With {.Dock = DockStyle.Bottom, .Height = 104, .Padding = New Padding(12, 0, 12, 6)}
        gridExistencias.Dock = DockStyle.Fill
        pnlExist.Controls.Add(gridExistencias)
        pnlExist.Controls.Add(New Label() With {.Text = "Existencias en la hermana (en vivo)", .Dock = DockStyle.Top, .Height = 20})
        gboxA.Controls.Add(pnlExist)

        ' El pedido en armado, y el boton de enviar.
        Dim gboxP As New GroupBox() With {.Text = "El pedido", .Dock = DockStyle.Fill}
        pnlCuerpo.Controls.Add(gboxP)
        Dim pnlGrid As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 6, 6, 8)}
        Dim pnlBtn As New Panel() With {.Dock = DockStyle.Right, .Width = 236, .Padding = New Padding(6, 6, 12, 8)}
        gboxP.Controls.Add(pnlGrid)
        gboxP.Controls.Add(pnlBtn)
        ' The cantidad column holds formatted text that already includes the unit, so the grid
        ' never does arithmetic on it.
        For Each c In New String() {"codigo", "articulo", "cantidad", "unidad"}
            tabla.Columns.Add(c, GetType(String))
        Next
        tabla.Columns.Add("articulo_id", GetType(Integer))
        grid.DataSource = tabla
        grid.Dock = DockStyle.Fill
        ConfigurarColumnasPedido()
        ' Hiding and captions are reapplied after each binding pass, which can regenerate columns
        ' from the DataTable.
        AddHandler grid.DataBindingComplete, Sub() ConfigurarColumnasPedido()
        pnlGrid.Controls.Add(grid)
        btnQuitar.Dock = DockStyle.Top
        btnQuitar.Height = 40
        AddHandler btnQuitar.Click, Sub() Quitar()
        btnEnviar.Dock = DockStyle.Bottom
        btnEnviar.Height = 64
        btnEnviar.Font = New Font("Segoe UI", 11, FontStyle.Bold)
        AddHandler btnEnviar.Click, Sub() Enviar()
        pnlBtn.Controls.Add(btnEnviar)
        pnlBtn.Controls.Add(btnQuitar)

        ' At this point no sister, article or line exists, so Add, Send and Remove all start
        ' disabled.
        PintarBotones()
    End Sub

#Region "Hermanas y existencias"

    Private Sub CargarHermanas()
        Try
            ' Sisters without a supplier id are dropped here, which is why the message below
            ' speaks of sisters "con proveedor".
            hermanas = ClienteApi.ObtenerHermanas().Where(Function(x) x.ProveedorId > 0).ToList()
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer las empresas hermanas: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            hermanas = New List(Of HermanasAlCostoPos.HermanaCatalogoDTO)()
        End Try
        ' Clearing DataSource before setting DisplayMember and the new list forces a full rebind;
        ' the resulting selection change runs PintarExistencias and PintarBotones.
        cboHermana.DataSource = Nothing
        cboHermana.DisplayMember = "Nombre"
        cboHermana.DataSource = hermanas
        If hermanas.Count = 0 Then
            MessageBox.Show("Esta instalacion no tiene empresas hermanas con proveedor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        PintarBotones()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the combo is empty or has no selection, and every caller checks for
    ''' that.
    ''' </summary>
    Private Function Hermana() As HermanasAlCostoPos.HermanaCatalogoDTO
        Return TryCast(cboHermana.SelectedItem, HermanasAlCostoPos.HermanaCatalogoDTO)
    End Function

    ' Buscar el articulo en tu catalogo. Si lo eligen, ya se ve si la hermana lo
    ' tiene y cuanto, y se llena la unidad base como opcion por omision.
    Private Sub BuscarArticulo()
        ' The typed code is passed as the starting search text for the dialog.
        Using buscador As New BuscarArticuloForm(txtCodigo.Text, Nothing, False, False, False)
            ' A cancelled dialog or a non-positive id leaves the current article, unit and
            ' quantity untouched.
            If buscador.ShowDialog(Me) <> DialogResult.OK OrElse buscador.SelectedArticuloId <= 0 Then Return
            ElegirArticulo(buscador.SelectedArticuloId, buscador.SelectedCodigo, buscador.SelectedDescripcion)
        End Using
    End Sub

    Private Sub ElegirArticulo(id As Integer, codigo As String, descripcion As String)
        articuloId = id
        txtCodigo.Text = codigo
        lblArticulo.Text = descripcion

        ' If the unit read fails, unidades stays Nothing, the unit combo stays empty and Agregar
        ' cannot proceed.
        Dim unidades As UnidadesArticuloInfo = Nothing
        Try
            unidades = ClienteApi.ObtenerUnidadesDeArticulo(id)
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer las unidades del articulo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        cboUnidad.Items.Clear()
        If unidades IsNot Nothing Then
            cboUnidad.Items.Add(New OpcionUnidad() With {.Id = unidades.UnidadBaseId, .Codigo = unidades.UnidadBaseCodigo, .Texto = unidades.UnidadBaseCodigo})
            ' The alternate unit is offered only when it exists and its factor differs from 1;
            ' with a factor of 12 and base PZA, the entry reads like "CAJA (1 = 12 PZA)".
            If unidades.UnidadAlternaId.HasValue AndAlso unidades.FactorConversion <> 1D Then
                cboUnidad.Items.Add(New OpcionUnidad() With {.Id = unidades.UnidadAlternaId.Value, .Codigo = unidades.UnidadAlternaCodigo, .Texto = unidades.UnidadAlternaCodigo & " (1 = " & FormatoPos.CantidadPrecisa(unidades.FactorConversion) & " " & unidades.UnidadBaseCodigo & ")"})
            End If
            ' Index 0 is always the base unit, so it is the default choice.
            cboUnidad.SelectedIndex = 0
        End If

        PintarExistencias()
        txtCantidad.Text = ""
        txtCantidad.Focus()
        PintarBotones()
    End Sub

    ' Pinta las existencias que tiene la hermana (en vivo, al consultar al grupo).
    Private Sub PintarExistencias()
        ' The grid is cleared first, so an earlier article's stock never lingers when no article
        ' is chosen or the query fails.
        gridExistencias.DataSource = Nothing
        If articuloId <= 0 Then Return
        Dim h As HermanasAlCostoPos.HermanaCatalogoDTO = Hermana()
        Try
            ' Stock comes back for the whole group and is filtered here by company name, ignoring
            ' case; with no sister selected, every company's rows are shown.
            Dim dtGrupo As DataTable = ClienteApi.ObtenerExistenciasGrupo(articuloId)
            Dim tablaExist As New DataTable()
            For Each c In {"empresa", "sucursal", "almacen", "disponible", "unidad", "nota"}
                tablaExist.Columns.Add(c, GetType(String))
            Next
            For Each row As DataRow In dtGrupo.Rows
                Dim empresa = Convert.ToString(row("empresa"))
                ' Mostrar solo la empresa hermana elegida.
                If h IsNot Nothing AndAlso Not String.Equals(empresa, h.Nombre, StringComparison.OrdinalIgnoreCase) Then Continue For
                ' A null disponible becomes empty text instead of failing in Convert.ToDecimal.
                tablaExist.Rows.Add(empresa, Convert.ToString(row("sucursal")), Convert.ToString(row("almacen")),
                                    If(IsDBNull(row("disponible")), "", FormatoPos.CantidadPrecisa(Convert.ToDecimal(row("disponible")))),
                                    Convert.ToString(row("unidad")), Convert.ToString(row("nota")))
            Next
            ' A single placeholder row tells the user the sister has nothing recorded, rather than
            ' showing an empty grid.
            If tablaExist.Rows.Count = 0 Then
                tablaExist.Rows.Add(If(h Is Nothing, "", h.Nombre), "", "", "", "", "Sin existencias registradas o sin ese codigo alla.")
            End If
            gridExistencias.DataSource = tablaExist
        Catch ex As Exception
            ' On error the grid gets a one-column table holding just the message.
            Dim tabla2 As New DataTable()
            tabla2.Columns.Add("nota", GetType(String))
            tabla2.Rows.Add("No se pudieron leer las existencias del grupo: " & ex.Message)
            gridExistencias.DataSource = tabla2
        End Try
    End Sub

#End Region

#Region "Carrito"

    ''' <summary>
    ''' Text that does not parse yields 0, which every caller treats as "no quantity"; parsing
    ''' follows the current culture.
    ''' </summary>
    Private Function CantidadCapturada() As Decimal
        Dim c As Decimal = 0
        Decimal.TryParse(txtCantidad.Text, c)
        Return c
    End Function

    Private Function UnidadElegida() As OpcionUnidad
        Return TryCast(cboUnidad.SelectedItem, OpcionUnidad)
    End Function

    ' Suma el articulo con su unidad al carrito.
    Private Sub Agregar()
        Dim unidad = UnidadElegida()
        ' Returns silently when the same conditions that disable btnAgregar fail, since Enter in
        ' txtCantidad reaches here without the button.
        If articuloId <= 0 OrElse unidad Is Nothing OrElse CantidadCapturada() <= 0 Then Return
        ' Lines merge only when both article and unit id match: adding 2 PZA and then 3 PZA gives
        ' one line of 5 PZA, while 1 CAJA of the same article becomes a separate line.
        Dim r As Renglon = renglones.FirstOrDefault(Function(x) x.ArticuloId = articuloId AndAlso Nullable.Equals(x.UnidadId, New Integer?(unidad.Id)))
        If r Is Nothing Then
            r = New Renglon() With {.ArticuloId = articuloId, .Codigo = txtCodigo.Text, .Articulo = lblArticulo.Text, .UnidadId = unidad.Id, .Unidad = unidad.Codigo}
            renglones.Add(r)
        End If
        r.Cantidad += CantidadCapturada()
        PintarCarrito()
        ' Listo el articulo: se limpia para el siguiente.
        articuloId = 0
        txtCodigo.Text = ""
        lblArticulo.Text = ""
        txtCantidad.Text = ""
        cboUnidad.Items.Clear()
        gridExistencias.DataSource = Nothing
        PintarBotones()
        txtCodigo.Focus()
    End Sub

    Private Sub Quitar()
        If grid.CurrentRow Is Nothing Then Return
        ' Removal matches article id and unit code, not unit id, and removes every matching line.
        Dim id = Convert.ToInt32(grid.CurrentRow.Cells("articulo_id").Value)
        Dim unidad = Convert.ToString(grid.CurrentRow.Cells("unidad").Value)
        renglones.RemoveAll(Function(x) x.ArticuloId = id AndAlso x.Unidad = unidad)
        PintarCarrito()
    End Sub

    Private Sub PintarCarrito()
        ' The table is rebuilt from renglones each time; a line with Cantidad 5 and Unidad "PZA"
        ' shows as "5 PZA".
        tabla.Rows.Clear()
        For Each r In renglones
            tabla.Rows.Add(r.Codigo, r.Articulo, FormatoPos.CantidadPrecisa(r.Cantidad) & " " & r.Unidad, r.Unidad, r.ArticuloId)
        Next
        ConfigurarColumnasPedido()
        PintarBotones()
    End Sub

    Private Sub ConfigurarColumnasPedido()
        For Each c In New String() {"articulo_id", "unidad"}
            If grid.Columns.Contains(c) Then grid.Columns(c).Visible = False
        Next
        If grid.Columns.Contains("codigo") Then grid.Columns("codigo").HeaderText = "Codigo"
        If grid.Columns.Contains("articulo") Then grid.Columns("articulo").HeaderText = "Articulo"
        If grid.Columns.Contains("cantidad") Then grid.Columns("cantidad").HeaderText = "Cantidad"
    End Sub

    Private Sub PintarBotones()
        Dim unidad = UnidadElegida()
        ' The same three conditions gate Agregar, so the button and the Enter shortcut agree.
        Dim puedeAgregar As Boolean = (articuloId > 0 AndAlso unidad IsNot Nothing AndAlso CantidadCapturada() > 0)
        btnAgregar.Enabled = puedeAgregar
        ' unidad.Codigo is read only when puedeAgregar is true, which guarantees unidad is not
        ' Nothing.
        btnAgregar.Text = If(puedeAgregar, "Agregar " & FormatoPos.CantidadPrecisa(CantidadCapturada()) & " " & unidad.Codigo & " al pedido", "Agregar al pedido")

        Dim h = Hermana()
        btnEnviar.Enabled = (h IsNot Nothing AndAlso renglones.Count > 0)
        ' The plural is built by hand: 1 gives "renglon", 2 gives "renglones".
        btnEnviar.Text = If(h Is Nothing, "Elige la hermana",
                            "Enviar pedido a " & h.Nombre & Environment.NewLine & renglones.Count & " renglon" & If(renglones.Count = 1, "", "es"))
        btnQuitar.Enabled = renglones.Count > 0
    End Sub

#End Region

    ' Crea la orden por surtir en el sistema de la hermana; lo que surtan llega
    ' como compra por recibir.
    Private Sub Enviar()
        Dim h = Hermana()
        If h Is Nothing OrElse renglones.Count = 0 Then Return
        ' The sister's Esquema identifies where the order goes, and all cart lines travel in this
        ' single DTO, so one call creates one order.
        Dim dto As New HermanasPedidosPos.CrearPedidoHermanaDTO() With {.Esquema = h.Esquema}
        For Each r In renglones
            dto.Renglones.Add(New HermanasPedidosPos.RenglonPedidoHermanaDTO() With {.ArticuloId = r.ArticuloId, .Cantidad = r.Cantidad, .UnidadId = r.UnidadId})
        Next
        ' Disabled for the duration of the call; on success the emptied cart keeps it disabled
        ' through PintarCarrito, and on failure PintarBotones re-enables it with the cart intact.
        btnEnviar.Enabled = False
        Try
            Dim doc As Long = ClienteApi.CrearPedidoHermana(dto)
            MessageBox.Show("Pedido enviado a " & h.Nombre & " (documento " & doc & "). Les llega a su caja como orden por surtir; lo que surtan te llega como compra por recibir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            renglones.Clear()
            PintarCarrito()
        Catch ex As Exception
            MessageBox.Show("No se pudo enviar el pedido: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            PintarBotones()
        End Try
    End Sub

    ''' <summary>
    ''' One cart line; UnidadId is nullable, although Agregar always fills it from the chosen unit.
    ''' </summary>
    Private Class Renglon
        Public ArticuloId As Integer
        Public Codigo As String = ""
        Public Articulo As String = ""
        Public Cantidad As Decimal
        Public UnidadId As Integer?
        Public Unidad As String = ""
    End Class

    ''' <summary>
    ''' Unit choice for cboUnidad; ToString returns Texto so the combo shows the descriptive label,
    ''' while Codigo is what goes into the cart.
    ''' </summary>
    Private Class OpcionUnidad
        Public Id As Integer
        Public Codigo As String = ""
        Public Texto As String = ""
        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class
End Class
