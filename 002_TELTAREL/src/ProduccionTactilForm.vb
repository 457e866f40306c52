' Runs a production entry: the operator picks a finished product, types how many came out and
' picks a source warehouse. The bill of materials is then exploded into the grid, and the operator
' corrects what each input actually consumed before posting the whole run with one button.
' Explotar rebuilds the grid and the insumos list together, so grid row i always describes
' insumos(i); recipe inputs come first and hand-added extras are appended after them. The pintando
' flag is shared by the grid, the consumption box and their handlers, and stops programmatic edits
' from echoing back as user edits. Every state change ends in ActualizarBoton, which refreshes the
' Producir button and the kilo balance label.
Imports TELTAREL.Core

''' <summary>
''' Produccion en la forma en que lo piensa el almacenista: elige el producto
''' que acaba de salir, di cuantas piezas salieron y que almacen fue el de
''' los insumos; el sistema muestra la receta por si sola y el operador
''' corrige lo que se gasto. Un solo golpe descuenta insumos y da de alta el
''' producto en el almacen destino. Va en modo tactil (botones grandes,
''' teclado en pantalla) y tambien de escritorio, con el mismo flujo.
''' </summary>
Public Class ProduccionTactilForm
    Inherits Form

    ''' <summary>
    ''' Fixed at construction; it picks every size below and decides whether the on-screen keypad
    ''' exists at all.
    ''' </summary>
    Private ReadOnly tactil As Boolean
    Private ReadOnly flowProductos As New FlowLayoutPanel() With {.AutoScroll = True, .WrapContents = True}
    Private ReadOnly lblProducto As New Label() With {
        .Text = "Toca el producto que salio", .AutoSize = False}
    Private ReadOnly txtCantidad As New TextBox()
    Private ReadOnly cboOrigen As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboDestino As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblConsumo As New Label() With {.Text = "Se gasto"}
    Private ReadOnly txtConsumo As New TextBox()
    Private ReadOnly btnProducir As New Button() With {.Text = "Producir"}
    Private ReadOnly lblAviso As New Label() With {.AutoSize = True, .ForeColor = Color.SeaGreen}
    ''' <summary>
    ''' Stays Nothing in desktop mode, so the Enter handlers that retarget the keypad do nothing
    ''' there.
    ''' </summary>
    Private teclado As TecladoTactil

    ''' <summary>
    ''' Nothing until a product button is clicked; Producir, AgregarInsumo and the button state all
    ''' require it.
    ''' </summary>
    Private productoId As Integer?
    Private productoTexto As String = ""
    Private productoUnidad As String = ""
    ''' <summary>
    ''' Rebuilt by Explotar in grid order: recipe rows first, then each entry of extras, so an index
    ''' into the grid is also an index here.
    ''' </summary>
    Private insumos As New List(Of FaltanteDTO)()
    ' Materiales que se agregaron sobre la marcha (el operador los metio con
    ' + Insumo). No son de la receta: van al final de la lista.
    Private ReadOnly extras As New List(Of FaltanteDTO)()
    ' Consumo capturado por insumo agregado, para conservarlo al reexplotar.
    Private ReadOnly consumoExtras As New Dictionary(Of Integer, Decimal)()
    Private ReadOnly btnAgregar As New Button() With {.Text = "+ Insumo"}
    Private ReadOnly btnQuitar As New Button() With {.Text = "Quitar"}
    Private ReadOnly lblKilos As New Label() With {.AutoSize = False, .TextAlign = ContentAlignment.MiddleLeft}
    Private ReadOnly txtMerma As New TextBox()
    ' Peso por unidad del producto: les da pista a los kilos esperados.
    Private kgProducto As Decimal?
    ''' <summary>
    ''' True while code is filling the grid or the consumption box, so SelectionChanged and
    ''' TextChanged handlers ignore their own writes.
    ''' </summary>
    Private pintando As Boolean
    Private ReadOnly fuenteProducto As New Font("Segoe UI", 11, FontStyle.Bold)

    Public Sub New(Optional ByVal tactil As Boolean = False)
        Me.tactil = tactil
        Text = "Produccion"
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' Uses the larger touch size but never exceeds the screen's working area, for example 1040
        ' is clamped to 1024 on a 1024-wide screen.
        Width = Math.Min(If(tactil, 1040, 900), area.Width)
        Height = Math.Min(If(tactil, 720, 640), area.Height)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        ' Warehouses are bound before any product is loaded, because the product list is queried
        ' by the selected origin.
        CargarAlmacenes()
        ' The products depend on the current origin, so warehouses must load first. Changing the
        ' origin later reloads these buttons and re-explodes.
        CargarProductos()
        TemaVisual.AplicarTema(Me)
        If tactil Then
            AjustarEstiloTactil()
        End If
        ' Lo que sale es una cantidad a granel, no piezas de pallet.
        ConteoGrid.NoAplica(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    ''' <summary>
    ''' Lays controls out top to bottom with a running y cursor; labels sit in a column altoEtiq
    ''' wide and fields start at xCampo, which is 140 in touch mode and 130 on desktop.
    ''' </summary>
    Private Sub Construir()
        Dim alto = If(tactil, 44, 24)
        Dim altoEtiq = If(tactil, 110, 100)
        Dim xCampo = 20 + altoEtiq + 10
        Dim ancho = If(tactil, 720, ClientSize.Width - 40)
        flowProductos.SetBounds(20, 16, ancho, If(tactil, 120, 110))
        Controls.Add(flowProductos)

        Dim y = flowProductos.Bottom + 8
        lblProducto.SetBounds(20, y, ancho, 24)
        lblProducto.Font = New Font("Segoe UI", If(tactil, 12, 10), FontStyle.Bold)
        Controls.Add(lblProducto)
        y += 30

        Controls.Add(New Label() With {.Text = "Salieron", .Left = 20, .Top = y + If(tactil, 8, 3), .Width = altoEtiq})
        txtCantidad.SetBounds(xCampo, y, If(tactil, 140, 110), alto)
        ' Every keystroke in the quantity re-explodes the recipe, which also resets any
        ' consumption already typed back to the recipe amounts.
        AddHandler txtCantidad.TextChanged, Sub() Explotar()
        AddHandler txtCantidad.Enter, Sub() If teclado IsNot Nothing Then teclado.TextoAsociado = txtCantidad
        Controls.Add(txtCantidad)

        Controls.Add(New Label() With {.Text = "Insumos de", .Left = txtCantidad.Right + 16, .Top = y + If(tactil, 8, 3), .Width = 90})
        cboOrigen.SetBounds(txtCantidad.Right + 110, y, If(tactil, 220, 200), alto)
        AddHandler cboOrigen.SelectedIndexChanged, Sub() CambioOrigen()
        Controls.Add(cboOrigen)
        y += If(tactil, 52, 32)

        Controls.Add(New Label() With {.Text = "Entra a", .Left = 20, .Top = y + If(tactil, 8, 3), .Width = altoEtiq})
        cboDestino.SetBounds(xCampo, y, If(tactil, 200, 240), alto)
        Controls.Add(cboDestino)
        Controls.Add(New Label() With {.Text = "Merma kg", .Left = cboDestino.Right + 10, .Top = y + If(tactil, 8, 3), .Width = If(tactil, 84, 70)})
        txtMerma.SetBounds(cboDestino.Right + If(tactil, 98, 84), y, If(tactil, 90, 80), alto)
        ' Waste only affects the kilo balance shown beside it, so a full re-explosion is not
        ' needed here.
        AddHandler txtMerma.TextChanged, Sub() ActualizarBoton()
        AddHandler txtMerma.Enter, Sub() If teclado IsNot Nothing Then teclado.TextoAsociado = txtMerma
        Controls.Add(txtMerma)
        lblKilos.SetBounds(txtMerma.Right + 8, y, If(tactil, 740 - txtMerma.Right - 8, ancho + 20 - txtMerma.Right - 8), alto)
        lblKilos.Font = New Font("Segoe UI", 9)
        Controls.Add(lblKilos)
        y += If(tactil, 56, 36)

        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.RowTemplate.Height = If(tactil, 44, 28)
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "insumo", .HeaderText = "Insumo", .FillWeight = 44})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "pide", .HeaderText = "La receta pide", .FillWeight = 20})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "hay", .HeaderText = "Hay", .FillWeight = 16})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "consumo", .HeaderText = "Se gasto", .FillWeight = 20})
        For Each coln In {"pide", "hay", "consumo"}
            grid.Columns(coln).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        ' El grid crece hasta el pie del formulario; abajo quedan el consumo
        ' y los botones.
        grid.SetBounds(20, y, ancho, Math.Max(100, ClientSize.Height - y - If(tactil, 130, 100)))
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        AddHandler grid.SelectionChanged, AddressOf RenglonElegido
        Controls.Add(grid)

        lblConsumo.SetBounds(20, grid.Bottom + 10 + If(tactil, 8, 3), altoEtiq, 24)
        lblConsumo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(lblConsumo)
        txtConsumo.SetBounds(xCampo, grid.Bottom + 10, If(tactil, 140, 110), alto)
        txtConsumo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler txtConsumo.TextChanged, AddressOf ConsumoCambiado
        AddHandler txtConsumo.Enter, Sub() If teclado IsNot Nothing Then teclado.TextoAsociado = txtConsumo
        Controls.Add(txtConsumo)
        ' "+ Insumo" va junto al consumo del renglon que se acaba de meter;
        ' "Quitar" lo saca (los de la formula quedan ahi, en cero, para no
        ' borrarlos por error).
        btnAgregar.SetBounds(txtConsumo.Right + 12, grid.Bottom + 6, If(tactil, 120, 100), If(tactil, 64, 40))
        btnAgregar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnAgregar.Click, Sub() AgregarInsumo()
        Controls.Add(btnAgregar)
        btnQuitar.SetBounds(btnAgregar.Right + 8, grid.Bottom + 6, If(tactil, 100, 80), If(tactil, 64, 40))
        btnQuitar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnQuitar.Click, Sub() QuitarInsumo()
        Controls.Add(btnQuitar)

        btnProducir.SetBounds(btnQuitar.Right + 12, grid.Bottom + 6, If(tactil, 250, 200), If(tactil, 64, 40))
        btnProducir.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnProducir.Click, Sub() Producir()
        Controls.Add(btnProducir)
        lblAviso.Location = New Point(20, btnProducir.Bottom + 6)
        lblAviso.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(lblAviso)
        ' Pressing Enter anywhere on the form runs Producir, subject to the button being enabled.
        AcceptButton = btnProducir
        ActualizarBoton()
    End Sub

    ''' <summary>
    ''' En tactil todo campo y todo boton es un poco mas grande, y aparece
    ''' un teclado numerico en pantalla.
    ''' </summary>
    Private Sub AjustarEstiloTactil()
        Dim fuente As New Font("Segoe UI", 12)
        For Each c As Control In Controls
            ' Only direct children of the form get the larger font; the product buttons inside the
            ' flow panel get fuenteProducto when they are created.
            If TypeOf c Is TextBox OrElse TypeOf c Is ComboBox Then c.Font = fuente
            If TypeOf c Is Button Then c.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        Next
        grid.Font = fuente
        txtCantidad.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        txtConsumo.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        txtMerma.Font = New Font("Segoe UI", 16, FontStyle.Bold)
        lblAviso.Font = New Font("Segoe UI", 12, FontStyle.Bold)
        txtCantidad.Height = 44
        txtConsumo.Height = 44
        txtMerma.Height = 44

        ' The keypad starts bound to the quantity box, and each field's Enter handler rebinds it
        ' to whichever box has focus.
        teclado = New TecladoTactil(ModoTeclado.Numeros) With {.TextoAsociado = txtCantidad}
        teclado.SetBounds(ClientSize.Width - 270, 20, 250, 292)
        teclado.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(teclado)
        txtCantidad.Select()
    End Sub

    Private Sub CargarAlmacenes()
        ' Builds an id/label table in which each label is the warehouse name followed by its code
        ' in parentheses. The table is then reduced to the warehouses the session may use.
        Dim todos = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim dtOrigen As New DataTable()
        dtOrigen.Columns.Add("id", GetType(Integer))
        dtOrigen.Columns.Add("etiqueta", GetType(String))
        For Each f As DataRow In todos.Rows
            dtOrigen.Rows.Add(Convert.ToInt32(f("id")), f("nombre").ToString() & " (" & f("codigo").ToString() & ")")
        Next
        dtOrigen = Sesion.FiltrarAlmacenesPermitidos(dtOrigen, "id")
        cboOrigen.DataSource = dtOrigen
        cboOrigen.DisplayMember = "etiqueta"
        cboOrigen.ValueMember = "id"
        ' With one allowed warehouse or none, the combo is locked so the origin cannot be changed.
        cboOrigen.Enabled = dtOrigen.Rows.Count > 1

        Dim dtDestino As New DataTable()
        dtDestino.Columns.Add("id", GetType(Integer))
        dtDestino.Columns.Add("etiqueta", GetType(String))
        For Each f As DataRow In ClienteApi.ObtenerAlmacenesDestinoTraspaso().Rows
            dtDestino.Rows.Add(Convert.ToInt32(f("id")), f("nombre").ToString() & " (" & f("codigo").ToString() & ")")
        Next
        cboDestino.DataSource = dtDestino
        cboDestino.DisplayMember = "etiqueta"
        cboDestino.ValueMember = "id"
        ' Por omision el producto entra al mismo almacen de los insumos.
        If OrigenActual().HasValue Then
            cboDestino.SelectedValue = OrigenActual().Value
        End If
    End Sub

    Private Function OrigenActual() As Integer?
        ' While a DataSource is bound before ValueMember is set, WinForms reports the whole
        ' DataRowView as SelectedValue; treating that as no selection avoids an invalid cast
        ' during binding.
        If cboOrigen.SelectedValue Is Nothing OrElse TypeOf cboOrigen.SelectedValue Is DataRowView Then Return Nothing
        Return CInt(cboOrigen.SelectedValue)
    End Function

    ''' <summary>
    ''' A new origin changes both the available products with their stock and the stock used by the
    ''' explosion. The weight per unit is therefore fetched again, and the grid is rebuilt even when
    ''' no origin is selected.
    ''' </summary>
    Private Sub CambioOrigen()
        If OrigenActual().HasValue Then
            CargarProductos()
            kgProducto = Nothing
            If productoId.HasValue Then
                Try
                    ' Any lookup failure is swallowed and leaves kgProducto as Nothing, which
                    ' simply turns the kilo comparison off.
                    kgProducto = ClienteApi.ObtenerInsumoInfo(productoId.Value, OrigenActual().Value).KgPorUnidad
                Catch
                End Try
            End If
        End If
        Explotar()
    End Sub

    Private Sub CargarProductos()
        ' Disposing a child control also removes it from the panel, so the loop always takes index
        ' 0 until the panel is empty.
        Do While flowProductos.Controls.Count > 0
            flowProductos.Controls(0).Dispose()
        Loop
        Dim prods = ClienteApi.ObtenerProducibles(OrigenActual())
        ' With no producible articles the panel shows a hint instead of buttons and nothing can be
        ' selected.
        If prods.Rows.Count = 0 Then
            flowProductos.Controls.Add(New Label() With {
                .Text = "No hay articulos de FABRICACION con receta. Captura la receta en Produccion > Recetas.",
                .AutoSize = True, .ForeColor = Color.Firebrick})
            Return
        End If
        For Each f As DataRow In prods.Rows
            ' The button shows the short name when it is non-empty and falls back to the full
            ' description.
            Dim nombre = If(Convert.ToString(f("nombre_corto")) <> "", Convert.ToString(f("nombre_corto")), Convert.ToString(f("descripcion")))
            Dim articuloId = Convert.ToInt32(f("id"))
            Dim codigoTexto = Convert.ToString(f("codigo")) & " - " & Convert.ToString(f("descripcion"))
            Dim uni = Convert.ToString(f("unidad"))
            Dim btn As New Button() With {
                .Text = nombre & vbCrLf & "hay " & Fmt(Convert.ToDecimal(f("existencia")), 2) & " " & uni,
                .Width = If(tactil, 220, 180), .Height = If(tactil, 64, 48),
                .Tag = Convert.ToInt32(f("id")),
                .Margin = New Padding(4)}
            If tactil Then btn.Font = fuenteProducto
            ' The lambda captures locals declared inside the loop, so each button keeps its own
            ' article, text and unit.
            AddHandler btn.Click, Sub()
                                      productoId = articuloId
                                      productoTexto = codigoTexto
                                      productoUnidad = uni
                                      lblProducto.Text = nombre & If(uni <> "", " (" & uni & ")", "")
                                      lblAviso.Text = ""
                                      ' Picking a product discards inputs that were added by hand
                                      ' for the previous one, together with their typed
                                      ' consumption.
                                      extras.Clear()
                                      consumoExtras.Clear()
                                      kgProducto = Nothing
                                      If OrigenActual().HasValue Then
                                          Try
                                              kgProducto = ClienteApi.ObtenerInsumoInfo(articuloId, OrigenActual().Value).KgPorUnidad
                                          Catch
                                          End Try
                                      End If
                                      Explotar()
                                      txtCantidad.Select()
                                  End Sub
            flowProductos.Controls.Add(btn)
        Next
    End Sub

    ''' <summary>
    ''' Uses invariant "N" formatting with thousands separators: 1234.5 with dec 3 becomes
    ''' "1,234.500". The parsers below use NumberStyles.Number, which accepts that comma, so the
    ''' value reads back as 1234.5.
    ''' </summary>
    Private Shared Function Fmt(ByVal v As Decimal, Optional ByVal dec As Integer = 2) As String
        Return v.ToString("N" & dec, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' An empty, unparsable, zero or negative quantity all read as 0, which every caller treats as
    ''' not entered.
    ''' </summary>
    Private Function Cantidad() As Decimal
        Dim c As Decimal
        If Decimal.TryParse(txtCantidad.Text, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, c) AndAlso c > 0 Then Return c
        Return 0D
    End Function

    ''' <summary>
    ''' Pide a produccion cuanto necesita el producto, insumo por insumo, ya
    ''' multiplicado; solo eso, no resta ni da de alta nada.
    ''' </summary>
    Private Sub Explotar()
        ' Rows.Clear and Rows.Add raise SelectionChanged; the flag keeps RenglonElegido from
        ' copying half-built rows into the consumption box.
        pintando = True
        grid.Rows.Clear()
        insumos = New List(Of FaltanteDTO)()
        Dim cant = Cantidad()
        ' Without a product, a positive quantity and an origin, the grid stays empty and insumos
        ' stays empty, which keeps Producir disabled.
        If productoId.HasValue AndAlso cant > 0 AndAlso OrigenActual().HasValue Then
            Try
                insumos = ClienteApi.ExplotarMateriales(productoId.Value, cant, OrigenActual().Value)
            Catch ex As Exception
                ' When the explosion call fails, insumos remains the empty list, so only the
                ' hand-added extras end up listed.
                lblAviso.Text = ex.Message
            End Try
            For Each f As FaltanteDTO In insumos
                ' The consumption column starts at the required amount, so an untouched run posts
                ' exactly what the recipe asks for.
                Dim r = grid.Rows.Add(f.CodigoInsumo & " " & f.DescripcionInsumo,
                                      Fmt(f.CantidadRequerida, 3) & " " & f.Unidad,
                                      Fmt(f.CantidadDisponible, 3) & " " & f.Unidad,
                                      Fmt(f.CantidadRequerida, 3))
                grid.Rows(r).Tag = f.CantidadRequerida
                ' A red row means the origin warehouse lacks part of the required amount.
                If f.CantidadFaltante > 0 Then grid.Rows(r).DefaultCellStyle.ForeColor = Color.Firebrick
            Next
            For Each ex In extras
                insumos.Add(ex)
                ' Extras have no recipe amount; their consumption is restored from consumoExtras
                ' and defaults to 0.
                Dim cons = If(consumoExtras.ContainsKey(ex.InsumoArticuloId), consumoExtras(ex.InsumoArticuloId), 0D)
                Dim r = grid.Rows.Add("+ " & ex.CodigoInsumo & " " & ex.DescripcionInsumo,
                                      "agregado",
                                      Fmt(ex.CantidadDisponible, 3) & " " & ex.Unidad,
                                      Fmt(cons, 3))
                grid.Rows(r).Tag = 0D
            Next
        End If
        pintando = False
        ' Clearing the box after pintando is reset fires ConsumoCambiado, but an empty string does
        ' not parse, so no cell is changed.
        txtConsumo.Text = ""
        ActualizarBoton()
    End Sub

    Private Sub RenglonElegido(ByVal sender As Object, ByVal e As EventArgs)
        If pintando OrElse grid.CurrentRow Is Nothing Then Return
        pintando = True
        ' The box is filled under pintando so that ConsumoCambiado does not write the same value
        ' back into the cell.
        txtConsumo.Text = Convert.ToString(grid.CurrentRow.Cells("consumo").Value)
        pintando = False
    End Sub

    Private Sub ConsumoCambiado(ByVal sender As Object, ByVal e As EventArgs)
        Dim c As Decimal
        ' Only non-negative numbers are accepted; while a partial entry such as "-" or "." is
        ' being typed, the cell keeps its previous value.
        If Not pintando AndAlso grid.CurrentRow IsNot Nothing AndAlso Decimal.TryParse(txtConsumo.Text, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, c) AndAlso c >= 0 Then
            grid.CurrentRow.Cells("consumo").Value = Fmt(c, 3)
            Dim i = grid.CurrentRow.Index
            ' Values for hand-added rows are also stored by article id, because Explotar redraws
            ' extras from consumoExtras and would otherwise reset them to 0.
            If i >= 0 AndAlso i < insumos.Count AndAlso extras.Contains(insumos(i)) Then consumoExtras(insumos(i).InsumoArticuloId) = c
            ActualizarBoton()
        End If
    End Sub

    Private Function ConsumoDe(ByVal k As Integer) As Decimal
        Dim c As Decimal
        ' A cell that does not parse leaves c at 0, so it counts as nothing consumed.
        Decimal.TryParse(Convert.ToString(grid.Rows(k).Cells("consumo").Value), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, c)
        Return c
    End Function

    ''' <summary>
    ''' Agrega un insumo que en el armado se olvido de meter. Si ya esta en la
    ''' lista no lo duplica: selecciona su renglon para corregir el consumo.
    ''' </summary>
    Private Sub AgregarInsumo()
        ' Extras are only meaningful after an explosion exists, because they are appended to the
        ' exploded list and need the origin for stock.
        If Not productoId.HasValue OrElse Cantidad() <= 0 OrElse Not OrigenActual().HasValue Then
            MessageBox.Show("Toca el producto y di cuantas salieron antes de agregar insumos.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim insumoId As Integer
        Using buscador As New BuscarArticuloForm("", Nothing, False, False, False)
            If buscador.ShowDialog(Me) <> DialogResult.OK Then Return
            insumoId = buscador.SelectedArticuloId
        End Using
        ' If the chosen article is already listed, either from the recipe or as an extra, no
        ' second row is added; focus moves to its consumption cell instead.
        Dim ya = insumos.FindIndex(Function(f) f.InsumoArticuloId = insumoId)
        If ya >= 0 Then
            grid.ClearSelection()
            grid.Rows(ya).Selected = True
            grid.CurrentCell = grid.Rows(ya).Cells("consumo")
            txtConsumo.Select()
            Return
        End If
        Dim c As FaltanteDTO
        Try
            c = ClienteApi.ObtenerInsumoInfo(insumoId, OrigenActual().Value)
            extras.Add(c)
            ' A new extra starts at zero consumption until the operator types an amount.
            consumoExtras(c.InsumoArticuloId) = 0D
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Reexplota para que salgan a tiempo los totales de produccion y el
        ' stock disponible; luego pasa al campo de consumo.
        Explotar_ConservandoConsumos()
        ' Extras are always drawn after the recipe rows, so the newest one is the last grid row.
        grid.CurrentCell = grid.Rows(grid.Rows.Count - 1).Cells("consumo")
        txtConsumo.Select()
    End Sub

    ''' <summary>
    ''' Igual que Explotar, pero preserva lo que el operador ya anoto en
    ''' "Se gasto": si se teclea de mas y se agrega un olvidado, lo capturado
    ''' no regresa a su consumo teorico.
    ''' </summary>
    Private Sub Explotar_ConservandoConsumos()
        ' Captures each row's current consumption keyed by article id before Explotar resets the
        ' grid to recipe amounts.
        Dim previos As New Dictionary(Of Integer, Decimal)()
        For i As Integer = 0 To Math.Min(insumos.Count, grid.Rows.Count) - 1
            previos(insumos(i).InsumoArticuloId) = ConsumoDe(i)
        Next
        Explotar()
        pintando = True
        For i As Integer = 0 To insumos.Count - 1
            ' Only recipe rows are restored here, because Explotar already rebuilt extras from
            ' consumoExtras. Because the quantity and origin are unchanged, the same recipe rows
            ' come back.
            If previos.ContainsKey(insumos(i).InsumoArticuloId) AndAlso Not extras.Contains(insumos(i)) Then
                grid.Rows(i).Cells("consumo").Value = Fmt(previos(insumos(i).InsumoArticuloId), 3)
            End If
        Next
        pintando = False
        ActualizarBoton()
    End Sub

    ''' <summary>
    ''' Saca el renglon seleccionado si se metio con "+ Insumo". Si era de la
    ''' formula, "Quitar" lo deja en cero, pintado en gris, para no borrarlo
    ''' por error.
    ''' </summary>
    Private Sub QuitarInsumo()
        ' Ignores the call when no row is selected or when the row has no matching entry in
        ' insumos.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.Index >= insumos.Count Then Return
        Dim i = grid.CurrentRow.Index
        ' An extra is removed from both collections and the grid is rebuilt; edits on the other
        ' rows survive through Explotar_ConservandoConsumos.
        If extras.Contains(insumos(i)) Then
            consumoExtras.Remove(insumos(i).InsumoArticuloId)
            extras.Remove(insumos(i))
            Explotar_ConservandoConsumos()
            Return
        End If
        ' A recipe row stays in the list with consumption 0, so Producir still sends it with a
        ' zero quantity.
        pintando = True
        grid.Rows(i).Cells("consumo").Value = Fmt(0D, 3)
        grid.Rows(i).DefaultCellStyle.ForeColor = Color.Gray
        txtConsumo.Text = Fmt(0D, 3)
        pintando = False
        ActualizarBoton()
    End Sub

    ''' <summary>
    ''' Compara lo que sale mas la merma contra lo que entra, en kilos. Si
    ''' falta el peso de alguna unidad no compara.
    ''' </summary>
    Private Function KilosCuadran(ByRef texto As String) As Boolean
        texto = ""
        If Not kgProducto.HasValue OrElse Cantidad() <= 0 OrElse insumos.Count = 0 Then Return True
        Dim entran As Decimal = 0D
        For i As Integer = 0 To insumos.Count - 1
            Dim c = ConsumoDe(i)
            If c <= 0 Then Continue For
            ' A single consumed input without a weight per unit abandons the whole comparison,
            ' because a partial sum would be misleading.
            If Not insumos(i).KgPorUnidad.HasValue Then Return True
            entran += c * insumos(i).KgPorUnidad.Value
        Next
        Dim salen = Cantidad() * kgProducto.Value
        Dim mermaKg = Merma()
        Dim corte = If(tactil, vbLf, " - ")
        texto = "Salen " & Fmt(salen, 2) & If(mermaKg > 0, " + merma " & Fmt(mermaKg, 2), "") & " kg" & corte & "entran " & Fmt(entran, 2) & " kg"
        ' Example: 10 units at 1.2 kg gives 12 kg out; inputs at 12.5 kg with no waste typed show
        ' "(merma 0.50?)" in red. Typing 0.5 kg of waste balances within the 0.01 kg tolerance and
        ' turns the label green.
        If mermaKg = 0 AndAlso entran - salen > 0.01D Then
            texto &= " (merma " & Fmt(entran - salen, 2) & "?)"
        End If
        Return Math.Abs((salen + mermaKg) - entran) <= 0.01D
    End Function

    Private Function Merma() As Decimal
        Dim m As Decimal
        ' Blank, unparsable or non-positive waste all count as no waste.
        If Decimal.TryParse(txtMerma.Text, Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, m) AndAlso m > 0 Then Return m
        Return 0D
    End Function

    Private Sub ActualizarBoton()
        Dim c = Cantidad()
        btnProducir.Text = If(productoId.HasValue AndAlso c > 0,
                              "Producir " & Fmt(c, 2) & " " & If(productoUnidad = "", "", productoUnidad),
                              "Producir")
        ' Producir also needs at least one listed input. A kilo mismatch only colours the label
        ' red and does not block production.
        btnProducir.Enabled = productoId.HasValue AndAlso c > 0 AndAlso insumos.Count > 0
        Dim texto = ""
        Dim cuadran = KilosCuadran(texto)
        lblKilos.Text = texto
        lblKilos.ForeColor = If(cuadran, Color.SeaGreen, Color.Firebrick)
    End Sub

    Private Sub Producir()
        If Not productoId.HasValue Then
            MessageBox.Show("Toca primero el producto que salio.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        Dim cant = Cantidad()
        If cant <= 0 Then
            MessageBox.Show("Di cuantas piezas salieron.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        If Not OrigenActual().HasValue OrElse cboDestino.SelectedValue Is Nothing Then
            MessageBox.Show("Elige el almacen de los insumos y el del producto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        Dim consumos As New List(Of ConsumoProduccionDTO)()
        ' Every grid row is sent, zero rows included, and row i is paired with insumos(i) through
        ' the shared order that Explotar builds.
        For i As Integer = 0 To grid.Rows.Count - 1
            consumos.Add(New ConsumoProduccionDTO() With {.InsumoArticuloId = insumos(i).InsumoArticuloId, .Cantidad = ConsumoDe(i)})
        Next
        Dim res As ProducirResultadoDTO
        Try
            res = ClienteApi.ProducirDirecto(productoId.Value, cant, Sesion.SucursalPrincipalID,
                                             OrigenActual().Value, CInt(cboDestino.SelectedValue), consumos, "Produccion tactil", Merma())
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Si la impresora falla, ya se hizo el movimiento y vale mas
        ' confirmar en pantalla que frenar la corrida.
        Dim msgTicket = If(res.DocumentoSalidaId > 0,
                           TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(res.DocumentoSalidaId, Nothing, False)),
                           "")
        Dim aviso = "Produjo " & Fmt(cant, 2) & " " & productoUnidad & " de " & productoTexto &
                    " (orden #" & res.OrdenId.ToString() & ")"
        ' In touch mode a clean run is confirmed only in lblAviso, with no dialog to dismiss; a
        ' dialog appears only for a print message or in desktop mode.
        If msgTicket <> "" OrElse Not tactil Then
            MessageBox.Show(aviso & msgTicket, Text, MessageBoxButtons.OK,
                            If(msgTicket = "", MessageBoxIcon.Information, MessageBoxIcon.Exclamation))
        End If
        ' Clearing the quantity also fires TextChanged and Explotar. The product stays selected,
        ' so the next run of the same product only needs a new quantity.
        txtCantidad.Clear()
        txtMerma.Clear()
        grid.Rows.Clear()
        insumos = New List(Of FaltanteDTO)()
        extras.Clear()
        consumoExtras.Clear()
        lblAviso.Text = aviso
        ' Product buttons are rebuilt so their stock figures reflect the run just posted.
        CargarProductos()
        ActualizarBoton()
        txtCantidad.Select()
    End Sub

End Class
