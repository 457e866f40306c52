' A Windows Forms screen for agricultural shipment notes. It fetches catalogs once, builds a
' header, an editable line grid and a list grid, and talks only to the HTTP API through
' ClienteApi. Picking a row in the list fetches the full record, and Mostrar pushes it into every
' control. Guardar and CambiarEstatus do the reverse: they post the record, show what the server
' returns, and reload the list. The fields actual, clienteId and cargando are shared by all
' handlers. Construir must run before the catalogs are loaded, and the catalogs before Limpiar,
' which reads the next folio from them.
Imports System.Windows.Forms

Public Class RemisionesAgricolaForm

    ' Pantalla de Remisiones agrícolas: captura el encabezado
    ' (folio, fecha, cliente, moneda, tipo de cambio, factura, adicional,
    ' comentarios) y los renglones (cosechas). La liquidación no vive en el
    ' formulario; se consulta en el listado de abajo.

    Private cat As RemisionesAgricolaPos.CatalogosRemisionDTO
    ''' <summary>
    ''' The record now on screen; Id 0 means not yet saved. Its status drives Habilitar, and its Id
    ''' is sent when looking up available lots and when changing status.
    ''' </summary>
    Private actual As RemisionesAgricolaPos.RemisionAgricolaDTO

    ''' <summary>
    ''' The client chosen through the search button or loaded by Mostrar. Guardar sends it as is, so
    ''' it stays Nothing until a client is set.
    ''' </summary>
    Private clienteId As Integer?
    ''' <summary>
    ''' True only while Cargar rebinds the list, so the SelectionChanged events raised by rebinding
    ''' don't each trigger a fetch in GridSeleccion.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        Me.Text = "Remisiones"
        Me.Width = 1300
        Me.Height = 860
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MinimumSize = New Drawing.Size(900, 600)

        ' Must come first: the presentation combo column that the catalog loop fills is only
        ' created here.
        Construir()

        ' Catálogos para armar el formulario (clientes, monedas, presentaciones).
        cat = ClienteApi.ApiGet(Of RemisionesAgricolaPos.CatalogosRemisionDTO)("/api/agricola/remisiones/catalogos")
        For Each m In cat.Monedas
            cboMoneda.Items.Add(m)
        Next
        With CType(gridRen.Columns("presentacion"), DataGridViewComboBoxColumn)
            For Each p In cat.Presentaciones
                .Items.Add(p)
            Next
        End With

        ' The list is loaded while actual is still Nothing, so no row is reselected. Limpiar then
        ' leaves the form on a blank new record.
        Cargar()
        Limpiar()

        ' Hides the id column after every rebinding whenever the bound table carries it.
        AddHandler grid.DataBindingComplete, Sub()
                                                 If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
                                             End Sub

        CatalogoPanel.Aplicar(Me, grid, "estatus", "cliente", "liquidacion").Sumar("cajas", "tarimas", "total_usd", "total_cad", "total_mxn")

        CambiosEnVivo.SoloF5(Me, Sub() Cargar())
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Three column positions. Each single-line row moves y down by alto (38), while the
        ' 44-high multi-line boxes move it by 54 or 58.
        Dim left1 = 25, left2 = 470, left3 = 830
        Dim y = 20, alto = 38

        ' --- Encabezado ---
        UiHelpers.AgregarCampo(Me, "Folio", left1, y, txtFolio, 150, 24, 110, Nothing) : UiHelpers.AgregarCampo(Me, "Estatus", left2, y, txtEstatus, 150, 24, 110, Nothing) : UiHelpers.AgregarCampo(Me, "Fecha", left3, y, dtpFecha, 130, 24, 90, Nothing)

        y += alto
        ' The lambda defers TablaClientes until the button is used, which matters because cat is
        ' still Nothing while Construir runs.
        UiHelpers.AgregarCampo(Me, "Cliente", left1, y, txtCliente, 280, 24, 110, Nothing) : lupaCliente = modBusquedaRapida.AgregarBotonBusqueda(Me, txtCliente, "Buscar cliente (F9)", Function() New BuscarEnListaAgricolaForm("Cliente", TablaClientes()), AddressOf ElegirCliente, Nothing)
        UiHelpers.AgregarCampo(Me, "Moneda", left2, y, cboMoneda, 90, 24, 110, Nothing) : UiHelpers.AgregarCampo(Me, "Tipo de cambio", left3, y, numTipoCambio, 110, 24, 90, Nothing)

        y += alto
        UiHelpers.AgregarCampo(Me, "Factura (referencia)", left1, y, txtFactura, 150, 24, 110, Nothing)
        y += alto
        UiHelpers.AgregarCampo(Me, "Adicional", left1, y, txtAdicional, 520, 44, 110, Nothing)
        ' Sits to the right of the 520-wide box, at left1 + 640 = 665.
        Dim hint As New Label With {.Text = "(se imprime al final de la remisión)", .AutoSize = True, .ForeColor = Drawing.Color.DimGray, .Left = left1 + 640, .Top = y + 4}
        Me.Controls.Add(hint)

        y += 54
        UiHelpers.AgregarCampo(Me, "Comentarios", left1, y, txtComentarios, 520, 44, 110, Nothing)

        ' --- Renglones ---
        y += 58
        btnAgregar.Left = left1 : btnAgregar.Top = y
        Me.Controls.Add(btnAgregar)
        AddHandler btnAgregar.Click, Sub() AgregarCosecha()

        lblTotal.Left = left1 + 170 : lblTotal.Top = y + 4
        Me.Controls.Add(lblTotal)

        y += 36
        gridRen.SetBounds(left1, y, 1230, 190)
        gridRen.AllowUserToAddRows = False
        gridRen.AllowUserToDeleteRows = True
        gridRen.RowHeadersVisible = True
        gridRen.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Hidden lot id. AgregarCosecha uses it to skip lots already on the note, and Guardar
        ' sends it.
        gridRen.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "lote_id", .Visible = False})
        gridRen.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "cosecha", .HeaderText = "Cosecha", .ReadOnly = True})
        gridRen.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "codigo", .HeaderText = "Código de cultivo", .ReadOnly = True})
        gridRen.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "producto", .HeaderText = "Producto", .ReadOnly = True, .FillWeight = 140})
        gridRen.Columns.Add(New DataGridViewComboBoxColumn With {.Name = "presentacion", .HeaderText = "Presentación", .FlatStyle = FlatStyle.Flat})
        ' Decimal value types make edited cells parse as numbers. Invalid input raises DataError,
        ' which is silenced below.
        gridRen.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "cajas", .HeaderText = "Cajas", .ValueType = GetType(Decimal)})
        gridRen.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "precio", .HeaderText = "Precio", .ValueType = GetType(Decimal)})
        gridRen.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "tarimas", .HeaderText = "Tarimas", .ValueType = GetType(Decimal)})
        gridRen.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "total", .HeaderText = "Total", .ReadOnly = True, .ValueType = GetType(Decimal)})
        For Each col In New String() {"cajas", "precio", "tarimas", "total"}
            ' Precio shows four decimals and the others two, e.g. 1234.5 shows as 1,234.50.
            gridRen.Columns(col).DefaultCellStyle.Format = If(col = "precio", "#,##0.0000", "#,##0.00")
            gridRen.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        Next
        ' Totals are refreshed after each committed cell edit and after any row is deleted.
        AddHandler gridRen.CellEndEdit, Sub() Recalcular()
        AddHandler gridRen.RowsRemoved, Sub() Recalcular()
        ' Stops the grid from raising its exception for values it can't parse or show.
        AddHandler gridRen.DataError, Sub(s, e)
                                          e.ThrowException = False
                                      End Sub
        Me.Controls.Add(gridRen)

        y += 198
        lblInfo.Left = left1 : lblInfo.Top = y
        Me.Controls.Add(lblInfo)

        ' --- Acciones ---
        y += 24
        ' Local button; only its Click handler refers to it.
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Width = 120, .Left = left1, .Top = y}
        btnGuardar.Left = left1 + 130 : btnGuardar.Top = y
        btnFinalizar.Left = left1 + 260 : btnFinalizar.Top = y
        btnReactivar.Left = left1 + 390 : btnReactivar.Top = y
        btnCancelar.Left = left1 + 520 : btnCancelar.Top = y
        Me.Controls.AddRange(New Control() {btnNuevo, btnGuardar, btnFinalizar, btnReactivar, btnCancelar})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        ' Each status button passes the target status and a prompt whose {0} is replaced by the
        ' folio in CambiarEstatus.
        AddHandler btnFinalizar.Click, Sub() CambiarEstatus("FINALIZADA", "¿Finalizar la remisión {0}? Ya no se podrá editar y se abre su liquidación.")
        AddHandler btnReactivar.Click, Sub() CambiarEstatus("ACTIVA", "¿Reactivar la remisión {0} para corregirla? Se quita su liquidación pendiente.")
        AddHandler btnCancelar.Click, Sub() CambiarEstatus("CANCELADA", "¿Cancelar la remisión {0}? No se puede deshacer.")

        ' --- Listado ---
        grid.SetBounds(25, y + 50, 1230, 260)
        ' The list is read-only; choosing a row is its only use.
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        Me.Controls.Add(grid)
        ' Changing the selection loads that record into the editor.
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    ''' <summary>
    ''' Rebuilt from cat on every call, with the integer id as the first column and the key and name
    ''' after it.
    ''' </summary>
    Private Function TablaClientes() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("Clave")
        dt.Columns.Add("Nombre")
        For Each o In cat.Clientes
            dt.Rows.Add(o.Id, o.Codigo, o.Nombre)
        Next
        Return dt
    End Function

    ' --- Listado ---
    Private Sub Cargar()
        ' Remembers the shown record so its row can be selected again after rebinding.
        Dim idActual = If(actual IsNot Nothing, actual.Id, 0)
        ' The Finally resets the flag even if the API call throws, and that exception still
        ' reaches the caller.
        cargando = True
        Try
            grid.DataSource = ClienteApi.ApiTabla("/api/agricola/remisiones")
            Encabezado("folio", "Folio", 90)
            Encabezado("fecha", "Fecha", 90)
            Encabezado("cliente", "Cliente", 230)
            Encabezado("moneda", "Moneda", 60)
            Encabezado("tipo_cambio", "T. cambio", 70)
            Encabezado("factura", "Factura", 70)
            Encabezado("cajas", "Cajas", 80)
            Encabezado("tarimas", "Tarimas", 70)
            Encabezado("total_usd", "Total USD", 100)
            Encabezado("total_cad", "Total CAD", 100)
            Encabezado("total_mxn", "Total MXN", 100)
            Encabezado("estatus", "Estatus", 90)
            Encabezado("liquidacion", "Liquidación", 90)
            Encabezado("responsable", "Responsable", 180)
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        Finally
            cargando = False
        End Try
        ' Runs after cargando is cleared, so any SelectionChanged this raises reaches
        ' GridSeleccion and reloads the record.
        If idActual > 0 Then
            For Each r As DataGridViewRow In grid.Rows
                If CInt(r.Cells("id").Value) = idActual Then
                    grid.CurrentCell = r.Cells("folio")
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Columns the server didn't return are skipped silently.
    ''' </summary>
    Private Sub Encabezado(nombre As String, texto As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = texto
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' Ignores events during rebinding or when no row is current.
        If cargando OrElse grid.CurrentRow Is Nothing Then Return
        Try
            Dim id = CInt(grid.CurrentRow.Cells("id").Value)
            ' The list row holds only summary columns, so the full record with its lines is
            ' fetched by id.
            Mostrar(ClienteApi.ApiGet(Of RemisionesAgricolaPos.RemisionAgricolaDTO)("/api/agricola/remisiones/" & id))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Mostrar(r As RemisionesAgricolaPos.RemisionAgricolaDTO)
        actual = r
        txtFolio.Text = r.Folio
        ' The folio can be edited only before the first save (Id 0).
        txtFolio.ReadOnly = (r.Id > 0)
        txtEstatus.Text = r.Estatus
        clienteId = r.ClienteId
        txtCliente.Text = r.Cliente
        ' A record with no date shows today's date.
        dtpFecha.Value = If(r.Fecha, Date.Today)
        cboMoneda.SelectedItem = If(String.IsNullOrEmpty(r.Moneda), "USD", r.Moneda)
        ' Clamped into 0..Maximum because NumericUpDown.Value throws outside its range, e.g. -3
        ' becomes 0.
        numTipoCambio.Value = CDec(Math.Min(numTipoCambio.Maximum, Math.Max(0, r.TipoCambio)))
        txtFactura.Text = r.Factura
        txtAdicional.Text = r.Adicional
        txtComentarios.Text = r.Comentarios
        gridRen.Rows.Clear()
        With CType(gridRen.Columns("presentacion"), DataGridViewComboBoxColumn)
            For Each d In r.Renglones
                ' Una remisión vieja puede traer una presentación que ya no está
                ' en el catálogo; hay que agregarla o el combo no la pinta.
                If d.Presentacion <> "" AndAlso Not .Items.Contains(d.Presentacion) Then .Items.Add(d.Presentacion)
                ' Values go in column order. The server's Total is shown but replaced at once by
                ' Recalcular.
                gridRen.Rows.Add(d.LoteId, d.LoteFolio, d.CodigoCultivo, d.Producto, d.Presentacion, d.Cajas, d.Precio, d.Tarimas, d.Total)
            Next
        End With
        ' Recomputes every row total from cajas and precio and updates the summary with the
        ' currency just selected.
        Recalcular()
        Dim quien As New List(Of String)
        If r.Responsable <> "" Then quien.Add("Responsable: " & r.Responsable)
        If r.Liquidacion <> "" Then quien.Add("Liquidación: " & r.Liquidacion)
        ' Empty when both responsible and settlement are blank.
        lblInfo.Text = String.Join("   ·   ", quien)
        Habilitar()
    End Sub

    Private Sub Limpiar()
        ' A blank record: USD, rate 1, today's date, no Id set, and the next folio from the
        ' catalog, or an empty folio if no catalog is loaded.
        Mostrar(New RemisionesAgricolaPos.RemisionAgricolaDTO With {.Folio = If(cat Is Nothing, "", cat.SiguienteFolio), .Fecha = Date.Today, .Moneda = "USD", .TipoCambio = 1})
        txtFolio.ReadOnly = False
    End Sub

    ' Una remisión finalizada o cancelada ya no se edita: todo se bloquea salvo
    ' los botones que corresponden al estado.
    Private Sub Habilitar()
        ' Editing is allowed only with no record or with status ACTIVA.
        Dim activa = (actual Is Nothing OrElse actual.Estatus = "ACTIVA")
        For Each c As Control In New Control() {txtFactura, txtAdicional, txtComentarios, cboMoneda, numTipoCambio, dtpFecha, btnAgregar, btnGuardar}
            c.Enabled = activa
        Next
        If lupaCliente IsNot Nothing Then lupaCliente.Enabled = activa
        gridRen.ReadOnly = Not activa
        gridRen.AllowUserToDeleteRows = activa
        ' These columns are set read-only again after every toggle, so they stay locked whatever
        ' the grid-level flag does.
        For Each col In New String() {"cosecha", "codigo", "producto", "total"}
            gridRen.Columns(col).ReadOnly = True
        Next
        ' Nothing shows for unsaved records. Finalizar needs ACTIVA, Reactivar needs FINALIZADA,
        ' and Cancelar appears for any status but CANCELADA.
        Dim existe = (actual IsNot Nothing AndAlso actual.Id > 0)
        btnFinalizar.Visible = existe AndAlso actual.Estatus = "ACTIVA"
        btnReactivar.Visible = existe AndAlso actual.Estatus = "FINALIZADA"
        btnCancelar.Visible = existe AndAlso actual.Estatus <> "CANCELADA"
    End Sub

    ' --- Renglones ---
    Private Shared Function Num(v As Object) As Decimal
        ' Nothing, DBNull and text that doesn't parse as a decimal in the current culture all give
        ' 0, e.g. "abc" gives 0.
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Dim d As Decimal
        Return If(Decimal.TryParse(v.ToString(), d), d, 0)
    End Function

    Private Sub Recalcular()
        Dim total As Decimal = 0, cajas As Decimal = 0, tarimas As Decimal = 0
        For Each r As DataGridViewRow In gridRen.Rows
            ' Decimal Math.Round rounds halves to even, e.g. 12 × 15.3750 = 184.50, but 1 × 0.0250
            ' gives 0.02.
            Dim t = Math.Round(Num(r.Cells("cajas").Value) * Num(r.Cells("precio").Value), 2)
            r.Cells("total").Value = t
            total += t
            cajas += Num(r.Cells("cajas").Value)
            tarimas += Num(r.Cells("tarimas").Value)
        Next
        ' The currency comes from the combo at call time, and the quantities are summed over all
        ' rows.
        lblTotal.Text = "Total: " & FormatoPos.Moneda(total) & " " & Convert.ToString(cboMoneda.SelectedItem) & "   ·   " & FormatoPos.Cantidad(cajas) & " cajas, " & FormatoPos.Cantidad(tarimas) & " tarimas"
    End Sub

    Private Sub ElegirCliente(id As Integer)
        ' Ids not in the catalog are ignored.
        Dim c = cat.Clientes.FirstOrDefault(Function(x) x.Id = id)
        If c Is Nothing Then Return
        clienteId = c.Id
        txtCliente.Text = c.Nombre
    End Sub

    Private Sub AgregarCosecha()
        Dim cosechas As List(Of RemisionesAgricolaPos.LoteDisponibleDTO)
        Try
            ' Asks the server which lots this note may use, passing 0 for an unsaved note.
            cosechas = ClienteApi.ApiGet(Of List(Of RemisionesAgricolaPos.LoteDisponibleDTO))("/api/agricola/remisiones/lotes?remision=" & If(actual Is Nothing, 0, actual.Id))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Collects the lot ids already on the grid. The filter below hides them, so this button
        ' adds each lot at most once.
        Dim ya = gridRen.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CInt(Num(r.Cells("lote_id").Value))).ToHashSet()
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("Cosecha")
        dt.Columns.Add("Fecha", GetType(Date))
        dt.Columns.Add("Código de cultivo")
        dt.Columns.Add("Producto")
        dt.Columns.Add("Peso neto (lb)", GetType(Decimal))
        dt.Columns.Add("Por remitir (lb)", GetType(Decimal))
        For Each c In cosechas.Where(Function(x) Not ya.Contains(x.Id))
            ' Both branches are cast to Object so a missing date can be stored as DBNull in the
            ' Date column.
            dt.Rows.Add(c.Id, c.Folio, If(c.Fecha Is Nothing, CType(DBNull.Value, Object), CType(c.Fecha, Object)), c.CodigoCultivo, c.Producto, c.PesoNeto, c.PorRemitir)
        Next
        Using sel As New BuscarEnListaAgricolaForm("Cosecha por remitir", dt)
            If sel.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Nothing happens on cancel or if the chosen id isn't among the fetched lots.
            Dim c = cosechas.FirstOrDefault(Function(x) x.Id = sel.SelectedId)
            If c Is Nothing Then Return
            ' The default presentation is the first catalog entry, or empty if the catalog has
            ' none.
            Dim pres = If(cat.Presentaciones.Count > 0, cat.Presentaciones(0), "")
            ' The new row starts at zero, with the cursor placed on cajas for typing.
            Dim i = gridRen.Rows.Add(c.Id, c.Folio, c.CodigoCultivo, c.Producto, pres, 0D, 0D, 0D, 0D)
            gridRen.CurrentCell = gridRen.Rows(i).Cells("cajas")
            Recalcular()
        End Using
    End Sub

    ' --- Guardar ---
    Private Sub Guardar()
        ' Commits any cell still being edited so its value makes it into the record.
        gridRen.EndEdit()
        ' Id 0 is sent for an unsaved record, and USD is used when no currency is selected.
        Dim dto As New RemisionesAgricolaPos.RemisionAgricolaDTO With {
            .Id = If(actual Is Nothing, 0, actual.Id),
            .Folio = txtFolio.Text.Trim(),
            .ClienteId = clienteId,
            .Fecha = dtpFecha.Value.Date,
            .Moneda = If(cboMoneda.SelectedItem, "USD").ToString(),
            .TipoCambio = numTipoCambio.Value,
            .Factura = txtFactura.Text,
            .Adicional = txtAdicional.Text,
            .Comentarios = txtComentarios.Text
        }
        ' Only cajas, precio and tarimas are sent; row totals are not.
        For Each r As DataGridViewRow In gridRen.Rows
            dto.Renglones.Add(New RemisionesAgricolaPos.RenglonRemisionDTO With {
                .LoteId = CInt(Num(r.Cells("lote_id").Value)),
                .LoteFolio = (If(r.Cells("cosecha").Value, "")).ToString(),
                .Presentacion = (If(r.Cells("presentacion").Value, "")).ToString(),
                .Cajas = Num(r.Cells("cajas").Value),
                .Precio = Num(r.Cells("precio").Value),
                .Tarimas = Num(r.Cells("tarimas").Value)
            })
        Next
        Try
            ' The server's reply replaces the form. Reloading then reselects it through actual.Id.
            Mostrar(ClienteApi.ApiPost(Of RemisionesAgricolaPos.RemisionAgricolaDTO)("/api/agricola/remisiones", dto))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CambiarEstatus(estatus As String, pregunta As String)
        ' Only saved records can change status.
        If actual Is Nothing OrElse actual.Id <= 0 Then Return
        ' No is the default button, so pressing Enter doesn't confirm.
        If MessageBox.Show(Me, String.Format(pregunta, actual.Folio), Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ' Mostrar shows the returned record, and its Habilitar call updates the lock and the
            ' buttons for the new status.
            Mostrar(ClienteApi.ApiPost(Of RemisionesAgricolaPos.RemisionAgricolaDTO)("/api/agricola/remisiones/" & actual.Id & "/estatus", New RemisionesAgricolaPos.EstatusRemisionRequest With {.Estatus = estatus}))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
