''' <summary>
''' Liquidaciones agrícolas: lo que el cliente termina reportando de la
''' remisión, producto por producto. La captura arranca con un renglón
''' por cada renglón de la remisión; hay que poner abajo lo que de verdad
''' se vendió y a qué precio (en la liquidación van los precios de venta,
''' no los de remisión). Aquí se calcula el freight, el neto y el costo
''' por caja de cada renglón.
''' </summary>
Public Class LiquidacionesAgricolaForm

    ''' <summary>
    ''' Settlement currently shown in the detail area. Recalcular, the saves and the status change
    ''' all do nothing while it is Nothing.
    ''' </summary>
    Private actual As LiquidacionesAgricolaPos.LiquidacionAgricolaDTO

    ''' <summary>
    ''' True while the form fills the list or the detail itself. Selection, cell-change and
    ''' recalculation handlers return early, so refilling does not fetch detail again or recalculate
    ''' half-filled rows.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        Text = "Liquidaciones"
        Width = 1340 : Height = 880
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(900, 600)
        Construir()
        For Each m In RemisionesAgricolaPos.Monedas
            cboFleteMoneda.Items.Add(m)
            cboAduanaMoneda.Items.Add(m)
        Next
        Cargar()
        ' La columna id sirve para recargar la misma fila tras guardar;
        ' no se muestra en pantalla en ningún momento.
        AddHandler grid.DataBindingComplete, Sub() If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        CatalogoPanel.Aplicar(Me, grid, {"estatus", "cliente", "moneda"}) _
            .Sumar({"cajas", "cajas_merma", "tarimas", "liquidado_usd", "liquidado_cad", "liquidado_mxn"})
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim c1 = 25, c2 = 360, c3 = 700, c4 = 1000

        Dim y = 20
        UiHelpers.AgregarCampo(Me, "Remisión", c1, y, txtRemision, 150, 24, 100)
        UiHelpers.AgregarCampo(Me, "Cliente", c2, y, txtCliente, 220, 24, 90)
        UiHelpers.AgregarCampo(Me, "Factura (ref.)", c3, y, txtFactura, 120, 24, 100)
        UiHelpers.AgregarCampo(Me, "Estatus", c4, y, txtEstatus, 120, 24, 80)

        ' Gastos de la remisión.
        y += 36 + 6
        Me.Controls.Add(New Label With {.Text = "1. Gastos de la remisión",
            .AutoSize = True, .Left = c1, .Top = y,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)})

        y += 24
        ' El ajuste es un cargo informativo; se muestra pero NO se
        ' descuenta de la liquidación.
        UiHelpers.AgregarCampo(Me, "Freight", c1, y, numFreight, 140, 24, 100)
        UiHelpers.AgregarCampo(Me, "Adjustment", c2, y, numAjuste, 140, 24, 90)
        y += 36
        UiHelpers.AgregarCampo(Me, "Factura flete", c1, y, txtFleteFactura, 140, 24, 100)
        UiHelpers.AgregarCampo(Me, "Monto", c2, y, numFlete, 140, 24, 90)
        UiHelpers.AgregarCampo(Me, "Moneda", c3, y, cboFleteMoneda, 80, 24, 100)
        y += 36
        UiHelpers.AgregarCampo(Me, "Factura aduanal", c1, y, txtAduanaFactura, 140, 24, 100)
        UiHelpers.AgregarCampo(Me, "Monto", c2, y, numAduana, 140, 24, 90)
        UiHelpers.AgregarCampo(Me, "Moneda", c3, y, cboAduanaMoneda, 80, 24, 100)
        y += 36
        UiHelpers.AgregarCampo(Me, "Comentarios", c1, y, txtComentarios, 560, 40, 100)
        btnGastos.Left = c3 : btnGastos.Top = y + 4
        Me.Controls.Add(btnGastos)
        y += 52
        AddHandler btnGastos.Click, Sub() GuardarGastos()

        ' El cuerpo de la liquidación: no se arrastran precios de la
        ' remisión. El cliente reporta lo que él contabilizó — cuántas
        ' cajas realmente entraron, el precio que él le dio, las tarimas
        ' del transporte. El freight por renglón se calcula solo.
        Me.Controls.Add(New Label With {.Text = "2. Liquidar: lo que reportó el cliente, por renglón",
            .AutoSize = True, .Left = c1, .Top = y,
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)})

        y += 24
        UiHelpers.AgregarCampo(Me, "Paridad (TC)", c1, y, numParidad, 110, 24, 100)
        btnPartir.Left = c2 : btnPartir.Top = y
        Me.Controls.Add(btnPartir)
        AddHandler btnPartir.Click, Sub() PartirRenglon(False)
        btnMerma.Left = c2 + 140 : btnMerma.Top = y
        Me.Controls.Add(btnMerma)
        AddHandler btnMerma.Click, Sub() PartirRenglon(True)
        y += 36

        gridRen.SetBounds(c1, y, 1270, 200)
        gridRen.AllowUserToAddRows = False
        gridRen.AllowUserToDeleteRows = True
        gridRen.RowHeadersVisible = True
        gridRen.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

        ' Las columnas "capturables" son las del cliente (lo reportado); el
        ' resto las calcula el sistema para que se vea lo que va a recibir
        ' por cada renglón.
        Dim anade = Sub(nombre As String, texto As String, ro As Boolean, fmt As String)
                        Dim col As New DataGridViewTextBoxColumn With {.Name = nombre, .HeaderText = texto, .ReadOnly = ro}
                        If fmt <> "" Then
                            col.ValueType = GetType(Decimal)
                            col.DefaultCellStyle.Format = fmt
                            col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        End If
                        gridRen.Columns.Add(col)
                    End Sub
        ' El id del renglón de la remisión no se ve; enlaza la liquidación
        ' con el renglón al guardar.
        anade("rd", "", True, "")
        gridRen.Columns("rd").Visible = False
        anade("cosecha", "Cosecha", True, "")
        anade("producto", "Producto", True, "")
        anade("presentacion", "Presentación", True, "")
        anade("remitidas", "Cajas remitidas", True, "#,##0.00")
        anade("precio_rem", "Precio remisión", True, "#,##0.0000")
        ' El cliente reporta con cuántas tarimas llegó y lo que vendió de verdad.
        anade("cajas", "Cantidad", False, "#,##0.00")
        anade("precio", "Precio de venta", False, "#,##0.0000")
        anade("tarimas", "Tarimas", False, "#,##0.00")
        ' La merma se reporta con casilla + motivo (igual que en ventas).
        ' Es por renglón: separar cajas estropeadas lleva a su propio
        ' renglón con su motivo; aquí la casilla es más rápido.
        gridRen.Columns.Add(New DataGridViewCheckBoxColumn With {.Name = "merma",
            .HeaderText = "Merma", .FillWeight = 55})
        Dim motivo As New DataGridViewComboBoxColumn With {.Name = "motivo",
            .HeaderText = "Motivo de la merma", .FlatStyle = FlatStyle.Flat, .FillWeight = 150}
        motivo.Items.Add("")
        Try
            ' The catalog is read once when the form is built. Any failure, not only a missing
            ' server, falls back to the base reasons.
            For Each v In ClienteApi.ApiGet(Of List(Of String))("/api/agricola/liquidaciones/motivos-merma")
                motivo.Items.Add(v)
            Next
        Catch
            ' Sin servidor: los motivos base para que el formulario
            ' siga trabajando.
            For Each v In LiquidacionesAgricolaPos.MotivosMermaBase
                motivo.Items.Add(v)
            Next
        End Try
        gridRen.Columns.Add(motivo)
        anade("total", "Total", True, "#,##0.00")
        anade("freight", "Freight", True, "#,##0.00")
        anade("neto", "Neto", True, "#,##0.00")
        anade("costo_caja", "Costo por caja", True, "#,##0.0000")
        ' Al salir de una celda, recalcula de inmediato (sin esperar a
        ' guardar). El DataError tragado acepta el valor tecleado en una
        ' celda numérica que quede momentáneamente inválido.
        AddHandler gridRen.CellEndEdit, Sub() Recalcular()
        ' La casilla se confirma al marcarla, sin esperar a cambiar de
        ' celda, para que la merma se refleje de inmediato.
        AddHandler gridRen.CurrentCellDirtyStateChanged,
            Sub() If gridRen.IsCurrentCellDirty AndAlso TypeOf gridRen.CurrentCell Is DataGridViewCheckBoxCell _
                  Then gridRen.CommitEdit(DataGridViewDataErrorContexts.Commit)
        AddHandler gridRen.CellValueChanged, Sub(s, e)
            If cargando OrElse e.RowIndex < 0 Then Return
            ' Only the spoilage check reacts here. Price and computed cells changing, including
            ' those written by Recalcular, are ignored.
            If gridRen.Columns(e.ColumnIndex).Name = "merma" Then
                ' La merma no lleva precio de venta; al desmarcarla se
                ' limpia el motivo.
                Dim f = gridRen.Rows(e.RowIndex)
                If EsMerma(f) Then
                    f.Cells("precio").Value = 0D
                Else
                    f.Cells("motivo").Value = ""
                End If
                Recalcular()
            End If
        End Sub
        AddHandler gridRen.RowsRemoved, Sub() Recalcular()
        AddHandler gridRen.DataError, Sub(s, e) e.ThrowException = False
        AddHandler numFreight.ValueChanged, Sub() Recalcular()
        Me.Controls.Add(gridRen)
        y += 206

        lblCalculo.Left = c1 : lblCalculo.Top = y
        Me.Controls.Add(lblCalculo)
        y += 24
        lblInfo.Left = c1 : lblInfo.Top = y
        Me.Controls.Add(lblInfo)
        y += 26
        btnGuardar.Left = c1 : btnGuardar.Top = y
        btnLiquidar.Left = c1 + 160 : btnLiquidar.Top = y
        btnReabrir.Left = c1 + 290 : btnReabrir.Top = y
        Me.Controls.AddRange({btnGuardar, btnLiquidar, btnReabrir})
        AddHandler btnGuardar.Click, Sub() GuardarCaptura()
        AddHandler btnLiquidar.Click, Sub() CambiarEstatus("LIQUIDADA", "¿Liquidar {0}? Ya no se podrá editar.")
        AddHandler btnReabrir.Click, Sub() CambiarEstatus("PENDIENTE", "¿Reabrir la liquidación de {0} para corregirla?")

        grid.SetBounds(25, y + 46, 1270, 220)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        Me.Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    Private Sub Cargar()
        ' Captured before the list is rebound, so the same settlement can be selected again
        ' afterwards.
        Dim prevId = If(actual IsNot Nothing, actual.Id, 0)
        cargando = True
        Try
            grid.DataSource = ClienteApi.ApiTabla("/api/agricola/liquidaciones")
            Encabezado("remision", "Remisión", 90)
            Encabezado("fecha", "Fecha", 90)
            Encabezado("cliente", "Cliente", 220)
            Encabezado("moneda", "Moneda", 60)
            Encabezado("factura", "Factura", 70)
            Encabezado("cajas", "Cajas", 80)
            Encabezado("tarimas", "Tarimas", 70)
            Encabezado("freight", "Freight", 90)
            Encabezado("cajas_merma", "Cajas merma", 90)
            Encabezado("pct_merma", "% merma", 70)
            Encabezado("reportado", "Venta reportada", 110)
            Encabezado("liquidado_usd", "Liquidado USD", 110)
            Encabezado("liquidado_cad", "Liquidado CAD", 110)
            Encabezado("liquidado_mxn", "Liquidado MXN", 110)
            Encabezado("estatus", "Estatus", 90)
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        Finally
            cargando = False
        End Try
        ' Runs after cargando is cleared on purpose: setting CurrentCell raises SelectionChanged,
        ' and GridSeleccion then fetches that settlement's detail again. If the id is no longer
        ' listed, the detail keeps showing the previous settlement.
        If prevId > 0 Then
            For Each fila As DataGridViewRow In grid.Rows
                If CInt(fila.Cells("id").Value) = prevId Then
                    grid.CurrentCell = fila.Cells("remision")
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub Encabezado(nombre As String, texto As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = texto
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' Guarded because rebinding the list raises SelectionChanged, and each call fetches the
        ' settlement from the server.
        If cargando OrElse grid.CurrentRow Is Nothing Then Return
        Try
            Mostrar(ClienteApi.ApiGet(Of LiquidacionesAgricolaPos.LiquidacionAgricolaDTO)(
                $"/api/agricola/liquidaciones/{CInt(grid.CurrentRow.Cells("id").Value)}"))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' NumericUpDown.Value throws outside Minimum..Maximum, so server values are clamped first. For
    ''' example, 150,000,000 becomes 100,000,000 in numFreight, and a negative rate becomes 0 in
    ''' numParidad.
    ''' </summary>
    Private Shared Function Dec(v As Decimal, max As NumericUpDown) As Decimal
        Return Math.Min(max.Maximum, Math.Max(max.Minimum, v))
    End Function

    Private Sub Mostrar(l As LiquidacionesAgricolaPos.LiquidacionAgricolaDTO)
        cargando = True
        Try
            actual = l
            txtRemision.Text = l.Folio
            txtCliente.Text = l.Cliente
            txtFactura.Text = l.Factura
            txtEstatus.Text = l.Estatus
            numFreight.Value = Dec(l.Freight, numFreight)
            numAjuste.Value = Dec(l.Ajuste, numAjuste)
            txtFleteFactura.Text = l.FleteFactura
            numFlete.Value = Dec(l.FleteMonto, numFlete)
            cboFleteMoneda.SelectedItem = l.FleteMoneda
            txtAduanaFactura.Text = l.AduanaFactura
            numAduana.Value = Dec(l.AduanaMonto, numAduana)
            cboAduanaMoneda.SelectedItem = l.AduanaMoneda
            txtComentarios.Text = l.Comentarios
            numParidad.Value = Dec(l.TipoCambio, numParidad)

            ' Clearing under cargando keeps RowsRemoved and CellValueChanged from recalculating
            ' against a partly rebuilt grid.
            gridRen.Rows.Clear()
            For Each r In l.Renglones
                Dim mot = If(r.MermaMotivo, "")
                ' El catálogo servido por el servidor y el renglón actual
                ' pueden traer motivos distintos; el actual se agrega para
                ' que el combo lo muestre aunque ya no esté en el catálogo.
                Dim combo = CType(gridRen.Columns("motivo"), DataGridViewComboBoxColumn)
                ' A combo cell whose value is not in Items raises DataError. The row's reason is
                ' added to the column before the row is added.
                If mot <> "" AndAlso Not combo.Items.Contains(mot) Then combo.Items.Add(mot)
                ' Values are positional and must follow the column order set in Construir, rd
                ' through costo_caja (15 values).
                gridRen.Rows.Add(
                    r.RemisionDetId, r.LoteFolio, r.Producto, r.Presentacion,
                    r.CajasRemitidas, r.PrecioRemision,
                    r.Cajas, r.PrecioVenta, r.Tarimas, r.Merma, mot,
                    r.Total, r.Freight, r.Neto, r.CostoCaja)
            Next
        Finally
            cargando = False
        End Try
        ' Called only after cargando is cleared, otherwise Recalcular would return without doing
        ' anything.
        Recalcular()

        Dim info As New List(Of String)
        If l.RenglonesDeRemision Then _
            info.Add("Precios de la remisión: captura lo que reportó el cliente y guarda")
        If l.Ajuste <> 0 Then info.Add($"Adjustment {FormatoPos.Moneda(l.Ajuste)} {l.Moneda} (no se resta)")
        If l.FleteMonto <> 0 Then info.Add($"Flete nacional {FormatoPos.Moneda(l.FleteMonto)} {l.FleteMoneda}")
        If l.AduanaMonto <> 0 Then info.Add($"Gasto aduanal {FormatoPos.Moneda(l.AduanaMonto)} {l.AduanaMoneda}")
        If l.Liquidada.HasValue Then _
            info.Add($"Liquidada {FormatoPos.Fecha(l.Liquidada.Value, True)}" &
                     If(l.Usuario <> "", $" por {l.Usuario}", ""))
        lblInfo.Text = String.Join("   ·   ", info)

        ' Sólo una liquidación pendiente se puede editar; una liquidada
        ' sólo se puede reabrir.
        Dim editable = (l.Estatus = "PENDIENTE")
        For Each c In New Control() {numFreight, numAjuste, txtFleteFactura, numFlete, cboFleteMoneda,
                       txtAduanaFactura, numAduana, cboAduanaMoneda, txtComentarios,
                       numParidad, btnGastos, btnPartir, btnMerma, btnGuardar}
            c.Enabled = editable
        Next
        gridRen.ReadOnly = Not editable
        gridRen.AllowUserToDeleteRows = editable
        ' The server-fed and computed columns are locked again here, so they stay read-only
        ' whatever the grid-level ReadOnly change did.
        For Each c In {"cosecha", "producto", "presentacion", "remitidas", "precio_rem",
                       "total", "freight", "neto", "costo_caja"}
            gridRen.Columns(c).ReadOnly = True
        Next
        btnLiquidar.Visible = editable
        ' A status that is neither PENDIENTE nor LIQUIDADA shows neither Liquidar nor Reabrir.
        btnReabrir.Visible = (l.Estatus = "LIQUIDADA")
    End Sub

    ''' <summary>
    ''' Empty, DBNull or unparsable cells count as 0. Parsing uses the current culture, matching
    ''' what the grid displays.
    ''' </summary>
    Private Shared Function Num(v As Object) As Decimal
        If v Is Nothing OrElse IsDBNull(v) Then Return 0D
        Dim d As Decimal
        Return If(Decimal.TryParse(v.ToString(), d), d, 0D)
    End Function

    ''' <summary>Recalcula en vivo el freight, el neto y el costo por caja de
    ''' cada renglón con la captura actual.</summary>
    Private Sub Recalcular()
        If cargando OrElse actual Is Nothing Then Return
        ' Freight comes from the control, not from the saved settlement, so an unsaved freight
        ' edit is spread over the rows at once.
        Dim tmp As New LiquidacionesAgricolaPos.LiquidacionAgricolaDTO With {.Freight = numFreight.Value}
        For Each row As DataGridViewRow In gridRen.Rows
            tmp.Renglones.Add(New LiquidacionesAgricolaPos.RenglonLiquidacionDTO With {
                .Cajas = Num(row.Cells("cajas").Value),
                .PrecioVenta = Num(row.Cells("precio").Value),
                .Tarimas = Num(row.Cells("tarimas").Value),
                .Merma = EsMerma(row)})
        Next
        ' One DTO was added per grid row in order, so tmp.Renglones(i) matches gridRen.Rows(i) in
        ' the loop below.
        LiquidacionesAgricolaPos.Calcular(tmp)

        ' Un renglón de merma no lleva precio de venta.
        For i = 0 To gridRen.Rows.Count - 1
            Dim r = tmp.Renglones(i)
            Dim row = gridRen.Rows(i)
            ' Writing cells here raises CellValueChanged, but that handler reacts only to the
            ' merma column, so this does not recurse.
            If r.Merma AndAlso Num(row.Cells("precio").Value) <> 0D Then _
                row.Cells("precio").Value = 0D
            row.Cells("total").Value = r.Total
            row.Cells("freight").Value = r.Freight
            row.Cells("neto").Value = r.Neto
            row.Cells("costo_caja").Value = r.CostoCaja
        Next
        ' Sale and settlement totals are labelled in the settlement's currency. Freight is shown
        ' without a currency.
        Dim moneda = actual.Moneda
        lblCalculo.Text =
            $"Venta: {FormatoPos.Moneda(tmp.VentaTotal)} {moneda}   −   Freight: {FormatoPos.Moneda(tmp.Freight)}   ({FormatoPos.Cantidad(tmp.TotalTarimas)} tarimas, {FormatoPos.Moneda(tmp.CostoTarima)} por tarima)   =   Liquidación: {FormatoPos.Moneda(tmp.TotalLiquidacion)} {moneda}      ·  Remitido: {FormatoPos.Cantidad(actual.CajasRemitidas)} cajas, vendido: {FormatoPos.Cantidad(tmp.CajasVendidas)}, merma: {FormatoPos.Cantidad(tmp.CajasMerma)} ({tmp.PorcentajeMerma:0.0}%)"
    End Sub

    ''' <summary>
    ''' The new row copies rd, so it saves against the same remission line. The original row's
    ''' quantity is not reduced; that is left to the user. The new row is always appended at the end
    ''' of the grid.
    ''' </summary>
    Private Sub PartirRenglon(Optional comoMerma As Boolean = False)
        ' Separa parte del renglón resaltado a su propio renglón: cajas
        ' que se vendieron a otro precio, o las que vienen estropeadas
        ' (las picadas) y se reportan como merma con motivo propio. La
        ' nueva empieza en 0 para que se capture.
        If gridRen.CurrentRow Is Nothing Then Return
        Dim orig = gridRen.CurrentRow
        ' Same positional order as in Mostrar. Quantity, price, pallets and computed values start
        ' at 0, and the reason starts empty.
        Dim i = gridRen.Rows.Add(
            orig.Cells("rd").Value, orig.Cells("cosecha").Value, orig.Cells("producto").Value,
            orig.Cells("presentacion").Value, orig.Cells("remitidas").Value, orig.Cells("precio_rem").Value,
            0D, 0D, 0D, comoMerma, "", 0D, 0D, 0D, 0D)
        gridRen.CurrentCell = gridRen.Rows(i).Cells("cajas")
        Recalcular()
    End Sub

    ''' <summary>
    ''' A missing or DBNull check value counts as not spoilage.
    ''' </summary>
    Private Shared Function EsMerma(r As DataGridViewRow) As Boolean
        Dim v = r.Cells("merma").Value
        Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso CBool(v)
    End Function

    ''' <summary>
    ''' Sends only the expenses. Mostrar then rebuilds the rows from the server response, so unsaved
    ''' row edits are discarded.
    ''' </summary>
    Private Sub GuardarGastos()
        If actual Is Nothing Then Return
        Dim req As New LiquidacionesAgricolaPos.GastosLiquidacionDTO With {
            .Freight = numFreight.Value, .Ajuste = numAjuste.Value,
            .FleteFactura = txtFleteFactura.Text, .FleteMonto = numFlete.Value,
            .FleteMoneda = Convert.ToString(cboFleteMoneda.SelectedItem),
            .AduanaFactura = txtAduanaFactura.Text, .AduanaMonto = numAduana.Value,
            .AduanaMoneda = Convert.ToString(cboAduanaMoneda.SelectedItem),
            .Comentarios = txtComentarios.Text}
        Try
            Mostrar(ClienteApi.ApiPost(Of LiquidacionesAgricolaPos.LiquidacionAgricolaDTO)(
                $"/api/agricola/liquidaciones/{actual.Id}/gastos", req))
            ' Mostrar runs first so actual holds the saved settlement. Cargar then refreshes the
            ' totals list and reselects it by id.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the exchange rate and the rows but not the expenses. Unsaved freight or other expense
    ''' edits are replaced by the server's values in Mostrar.
    ''' </summary>
    Private Sub GuardarCaptura()
        If actual Is Nothing Then Return
        ' Se cierra la edición antes de leer el grid para que el valor de
        ' la celda activa entre al guardar.
        gridRen.EndEdit()
        Dim req As New LiquidacionesAgricolaPos.CapturaLiquidacionDTO With {
            .TipoCambio = numParidad.Value}
        For Each row As DataGridViewRow In gridRen.Rows
            req.Renglones.Add(New LiquidacionesAgricolaPos.RenglonLiquidacionDTO With {
                .RemisionDetId = If(row.Cells("rd").Value IsNot Nothing AndAlso Not IsDBNull(row.Cells("rd").Value) _
                    , CType(CInt(row.Cells("rd").Value), Integer?), CType(Nothing, Integer?)),
                .Cajas = Num(row.Cells("cajas").Value),
                .PrecioVenta = Num(row.Cells("precio").Value),
                .Tarimas = Num(row.Cells("tarimas").Value),
                .Merma = EsMerma(row),
                .MermaMotivo = Convert.ToString(row.Cells("motivo").Value)})
        Next
        Try
            Mostrar(ClienteApi.ApiPost(Of LiquidacionesAgricolaPos.LiquidacionAgricolaDTO)(
                $"/api/agricola/liquidaciones/{actual.Id}", req))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CambiarEstatus(estatus As String, pregunta As String)
        If actual Is Nothing Then Return
        ' The question is formatted with the folio in {0}. No is the default button, so pressing
        ' Enter does not change the status.
        If MessageBox.Show(Me, String.Format(pregunta, actual.Folio),
                Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            Mostrar(ClienteApi.ApiPost(Of LiquidacionesAgricolaPos.LiquidacionAgricolaDTO)(
                $"/api/agricola/liquidaciones/{actual.Id}/estatus",
                New LiquidacionesAgricolaPos.EstatusLiquidacionRequest With {.Estatus = estatus}))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
