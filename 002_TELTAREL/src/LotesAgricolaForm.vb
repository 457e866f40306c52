' A window for one type of agricultural lot: it lists the lots from the API, shows the chosen lot
' with its weighings, and saves the lot or changes its status. The constructor builds the
' controls, loads the catalogs and the list, then shows a blank new lot. Picking a row in the list
' fetches the full lot, and Mostrar copies it into the fields, the weighings grid and the button
' states. Guardar builds a DTO from the fields and posts it, then reloads. The methods share
' actual (the lot on screen), the three picked ids, the catalogs in cat, and the cargando flag.
Imports TELTAREL.LotesAgricolaPos

''' <summary>
''' Lotes de campo: <see cref="tipo"/> puede ser <c>COSECHA</c>, <c>COMPRA</c> o
''' <c>CONSIGNACION</c>. Es la materia prima de las remisiones.
''' </summary>
Public Class LotesAgricolaForm
    Inherits Form

    ''' <summary>
    ''' Set once from the normalized constructor argument. It picks the title, the right-hand fields
    ''' (code and ranch for COSECHA, supplier otherwise), the API query and the grid's filter
    ''' columns.
    ''' </summary>
    Private ReadOnly tipo As String
    ''' <summary>
    ''' The lookup lambdas read this when they are clicked, not when they are built, so they see the
    ''' catalogs reloaded after each save.
    ''' </summary>
    Private cat As CatalogosLoteDTO
    ''' <summary>
    ''' Lot shown in the fields. It is still Nothing during the first Cargar, which is why every
    ''' reader checks for Nothing.
    ''' </summary>
    Private actual As LoteAgricolaDTO
    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtFolio As New TextBox
    Private ReadOnly txtProducto As New TextBox With {.ReadOnly = True, .TabStop = True}
    Private ReadOnly txtCodigo As New TextBox With {.ReadOnly = True, .TabStop = True}
    Private ReadOnly txtRancho As New TextBox With {.ReadOnly = True, .TabStop = False}
    Private ReadOnly txtProveedor As New TextBox With {.ReadOnly = True, .TabStop = True}
    Private ReadOnly cboUnidad As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly dtpFecha As New DateTimePicker With {.Format = DateTimePickerFormat.Short}
    Private ReadOnly numCajas As New NumericUpDown With {.Maximum = 1000000, .DecimalPlaces = 0, .ThousandsSeparator = True}
    Private ReadOnly txtEstatus As New TextBox With {.ReadOnly = True, .TabStop = False}
    Private ReadOnly txtComentarios As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly gridPesadas As New DataGridView
    Private ReadOnly lblNeto As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly lblInfo As New Label With {.AutoSize = True, .ForeColor = Color.DimGray}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar", .Width = 120}
    Private ReadOnly btnCerrar As New Button With {.Text = "Cerrar lote", .Width = 120}
    Private ReadOnly btnCancelar As New Button With {.Text = "Cancelar lote", .Width = 120}
    Private ReadOnly btnReabrir As New Button With {.Text = "Reabrir", .Width = 120}
    ''' <summary>
    ''' The product, code and supplier boxes are read-only, so Guardar sends these ids rather than
    ''' the box text. A value is Nothing until something is picked or loaded.
    ''' </summary>
    Private articuloId, cicloId, proveedorId As Integer?
    ''' <summary>
    ''' True while the list is rebound, so that GridSeleccion does not fetch a lot for each
    ''' transient row change.
    ''' </summary>
    Private cargando As Boolean
    ''' <summary>
    ''' Holds the lookup buttons so that Habilitar can enable or disable them together with the
    ''' lot's status.
    ''' </summary>
    Private ReadOnly lupas As New List(Of Button)

    Public Sub New(tipoLote As String)
        tipo = LotesAgricolaPos.NormalizarTipo(tipoLote)
        Text = If(tipo = "COSECHA", "Cosechas",
            If(tipo = "COMPRA", "Compras a productores", "Consignaciones"))
        Width = 1300
        Height = 820
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(900, 600)
        ' The order matters. Construir creates cboUnidad before CargarCatalogos fills it, and
        ' Limpiar runs after the catalogs load so that it can read cat.SiguienteFolio.
        Construir()
        CargarCatalogos()
        Cargar()
        Limpiar()
        ' Runs after every binding of the list, not only in Cargar, so the id column stays hidden
        ' whenever the data is rebound.
        AddHandler grid.DataBindingComplete, Sub() If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        ' COSECHA lots are grouped by status and ranch, other types by status and supplier. The
        ' box, pound and kilo columns are summed.
        CatalogoPanel.Aplicar(Me, grid, If(tipo = "COSECHA",
            {"estatus", "rancho"}, {"estatus", "proveedor"})).Sumar("cajas", "libras", "kilos")
        ' Refresca a mano con F5.
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Fields go in two columns, at x1 and x2, moving down sep pixels per row. Both branches add
    ''' exactly one sep, so Unidad and everything below it line up for every type. For COSECHA,
    ''' Rancho sits beside Unidad.
    ''' </summary>
    Private Sub Construir()
        Dim x1 As Integer = 25
        Dim x2 As Integer = 470
        Dim y As Integer = 20
        Dim sep As Integer = 38

        UiHelpers.AgregarCampo(Me, "Folio", x1, y, txtFolio, 150, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(Me, "Estatus", x2, y, txtEstatus, 150, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        y += sep
        UiHelpers.AgregarCampo(Me, "Producto comercial", x1, y, txtProducto, 260, 24, 130, Nothing)
        ' La lupa también abre con F9 desde el campo de nombre.
        lupas.Add(modBusquedaRapida.AgregarBotonBusqueda(Me, txtProducto, "Buscar producto comercial (F9)",
            Function() New BuscarEnListaAgricolaForm("Producto comercial", TablaDe(cat.Productos, False)),
            AddressOf ElegirProducto, Nothing))
        If tipo = "COSECHA" Then
            UiHelpers.AgregarCampo(Me, "Código de cultivo", x2, y, txtCodigo, 170, 24, 120, Nothing)
            ' Lists only the cycles of the chosen product, or every cycle when no product is
            ' chosen. Once a product is set, cycles with no product are left out. Passing True
            ' adds the Rancho column to the table.
            lupas.Add(modBusquedaRapida.AgregarBotonBusqueda(Me, txtCodigo, "Buscar código de cultivo del producto (F9)",
                Function() New BuscarEnListaAgricolaForm("Código de cultivo", TablaDe(cat.Ciclos.Where(Function(c) Not articuloId.HasValue OrElse (c.ArticuloId.HasValue AndAlso c.ArticuloId.Value = articuloId.Value)).ToList, True)),
                AddressOf ElegirCodigo, Nothing))
            y += sep
            UiHelpers.AgregarCampo(Me, "Rancho", x2, y, txtRancho, 200, 24, 120, Nothing)
        Else
            UiHelpers.AgregarCampo(Me, "Proveedor", x2, y, txtProveedor, 260, 24, 120, Nothing)
            lupas.Add(modBusquedaRapida.AgregarBotonBusqueda(Me, txtProveedor, "Buscar proveedor (F9)",
                Function() New BuscarEnListaAgricolaForm("Proveedor", TablaDe(cat.Proveedores, False)),
                AddressOf ElegirProveedor, Nothing))
            y += sep
        End If
        UiHelpers.AgregarCampo(Me, "Unidad de medida", x1, y, cboUnidad, 150, 24, 130, Nothing)
        y += sep
        UiHelpers.AgregarCampo(Me, If(tipo = "COSECHA", "Fecha de cosecha", "Fecha"), x1, y, dtpFecha, 150, 24, 130, Nothing)
        UiHelpers.AgregarCampo(Me, "Cantidad de cajas", x2, y, numCajas, 120, 24, 120, Nothing)
        y += sep
        UiHelpers.AgregarCampo(Me, "Comentarios", x1, y, txtComentarios, 700, 56, 130, Nothing)

        y += 70
        ' Pesadas del lote: bruto y tara por renglón. El neto del lote es la suma.
        Dim tituloPesadas As New Label With {.Text = "Pesadas (peso bruto y tara; el neto se calcula)", .AutoSize = True,
            .Left = x1, .Top = y, .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)}
        Controls.Add(tituloPesadas)
        y += 24
        gridPesadas.SetBounds(x1, y, 700, 200)
        gridPesadas.AllowUserToAddRows = True
        gridPesadas.RowHeadersVisible = False
        gridPesadas.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridPesadas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "bruto", .HeaderText = "Peso bruto", .ValueType = GetType(Decimal)})
        gridPesadas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "tara", .HeaderText = "Peso tara", .ValueType = GetType(Decimal)})
        gridPesadas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "neto", .HeaderText = "Peso neto", .ReadOnly = True, .ValueType = GetType(Decimal)})
        gridPesadas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "comentarios", .HeaderText = "Comentarios", .FillWeight = 160})
        For Each c As DataGridViewColumn In gridPesadas.Columns
            If c.ValueType Is GetType(Decimal) Then
                c.DefaultCellStyle.Format = "#,##0.00"
                c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        ' Passes the stored net of the lot as the fallback. If the user deletes every weighing of
        ' an imported lot, its saved net weight is shown again instead of 0.
        AddHandler gridPesadas.CellEndEdit, Sub() RecalcularNeto(If(actual Is Nothing, 0D, actual.PesoNeto))
        AddHandler gridPesadas.RowsRemoved, Sub() RecalcularNeto(If(actual Is Nothing, 0D, actual.PesoNeto))
        ' Bad values typed into the Decimal columns do not raise exceptions. Whatever is left in
        ' such a cell, Num later reads as 0.
        AddHandler gridPesadas.DataError, Sub(s, e) e.ThrowException = False
        Controls.Add(gridPesadas)
        lblNeto.Left = x1 + 710 : lblNeto.Top = y
        Controls.Add(lblNeto)
        lblInfo.Left = x1 + 710 : lblInfo.Top = y + 28
        Controls.Add(lblInfo)

        y += 212
        Dim btnNuevo As New Button With {.Text = "Nuevo", .Width = 120, .Left = x1, .Top = y}
        btnGuardar.Left = x1 + 130 : btnGuardar.Top = y
        btnCerrar.Left = x1 + 260 : btnCerrar.Top = y
        btnCancelar.Left = x1 + 390 : btnCancelar.Top = y
        btnReabrir.Left = x1 + 520 : btnReabrir.Top = y
        Controls.AddRange({btnNuevo, btnGuardar, btnCerrar, btnCancelar, btnReabrir})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()
        ' Each prompt puts the lot's folio in place of {0}. CambiarEstatus asks for confirmation
        ' before posting.
        AddHandler btnCerrar.Click, Sub() CambiarEstatus("CERRADA", "¿Cerrar el lote {0}? Ya no se podrá editar.")
        AddHandler btnCancelar.Click, Sub() CambiarEstatus("CANCELADA", "¿Cancelar el lote {0}? No se puede deshacer.")
        AddHandler btnReabrir.Click, Sub() CambiarEstatus("ABIERTA", "¿Reabrir el lote {0} para corregirlo?")

        ' The list sits 50 pixels below the button row, across the whole width of the form.
        grid.SetBounds(25, y + 50, 1230, 300)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    ''' <summary>
    ''' Builds the table for the lookup window, with the id first. Plain lists add Clave and Nombre.
    ''' For cultivation codes, the headers become Código and Producto and a Rancho column is added.
    ''' </summary>
    Private Shared Function TablaDe(l As List(Of OpcionLoteDTO), esCodigo As Boolean) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer)) : dt.Columns.Add(If(esCodigo, "Código", "Clave"), GetType(String))
        dt.Columns.Add(If(esCodigo, "Producto", "Nombre"), GetType(String))
        If esCodigo Then dt.Columns.Add("Rancho", GetType(String))
        For Each o In l
            If esCodigo Then dt.Rows.Add(o.Id, o.Codigo, o.Nombre, o.Rancho) Else dt.Rows.Add(o.Id, o.Codigo, o.Nombre)
        Next
        Return dt
    End Function

    Private Sub CargarCatalogos()
        ' The catalogs are filtered by lot type. They are reloaded after each save so that
        ' SiguienteFolio moves on.
        cat = ClienteApi.ApiGet(Of CatalogosLoteDTO)("/api/agricola/lotes/catalogos?tipo=" & tipo)
        ' Cleared before refilling so that repeated loads do not duplicate the units.
        cboUnidad.Items.Clear()
        For Each u In cat.Unidades : cboUnidad.Items.Add(u) : Next
    End Sub

    Private Sub Cargar()
        ' The shown lot's id, kept so that its row can be selected again after the rebind. A value
        ' of 0 (new or no lot) means there is nothing to restore.
        Dim idSel = If(actual Is Nothing, 0, actual.Id)
        cargando = True
        Try
            ' Each Encabezado call below renames and sizes a column only when the server returned
            ' it. Missing columns are skipped.
            grid.DataSource = ClienteApi.ApiTabla("/api/agricola/lotes?tipo=" & tipo)
            Encabezado("id", "ID", 50)
            Encabezado("folio", "Folio", 90)
            Encabezado("fecha", If(tipo = "COSECHA", "Fecha cosecha", "Fecha"), 95)
            Encabezado("producto", "Producto comercial", 170)
            Encabezado("codigo_cultivo", "Código cultivo", 110)
            Encabezado("rancho", "Rancho", 140)
            Encabezado("proveedor", "Proveedor", 200)
            Encabezado("unidad", "Unidad", 80)
            Encabezado("cajas", "Cajas", 80)
            Encabezado("libras", "Peso neto (lb)", 100)
            Encabezado("kilos", "Peso neto (kg)", 100)
            Encabezado("estatus", "Estatus", 85)
            Encabezado("comentarios", "Comentarios", 260)
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        Finally
            cargando = False
        End Try
        ' Done after cargando is cleared, so that moving to the restored row is handled like a
        ' user selection. It relies on the id and folio columns being present.
        If idSel > 0 Then
            For Each r As DataGridViewRow In grid.Rows
                If CInt(r.Cells("id").Value) = idSel Then grid.CurrentCell = r.Cells("folio") : Exit For
            Next
        End If
    End Sub

    Private Sub Encabezado(nombre As String, texto As String, ancho As Integer)
        ' On a single-line If, both statements after the colon run only when the column exists.
        If grid.Columns.Contains(nombre) Then grid.Columns(nombre).HeaderText = texto : grid.Columns(nombre).Width = ancho
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' Ignored while the list is rebound or when no row is current.
        If cargando OrElse grid.CurrentRow Is Nothing Then Return
        Try
            Mostrar(ClienteApi.ApiGet(Of LoteAgricolaDTO)("/api/agricola/lotes/" & CInt(grid.CurrentRow.Cells("id").Value)))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Mostrar(l As LoteAgricolaDTO)
        actual = l
        txtFolio.Text = l.Folio
        ' The folio can be typed only for a lot that has not been saved (Id 0). After that it is
        ' locked.
        txtFolio.ReadOnly = l.Id > 0
        articuloId = l.ArticuloId : txtProducto.Text = l.Producto
        cicloId = l.CicloId : txtCodigo.Text = l.CodigoCultivo
        txtRancho.Text = l.Rancho
        proveedorId = l.ProveedorId : txtProveedor.Text = l.Proveedor
        ' A lot with no unit is shown in LIBRAS, which is also the unit of a new lot.
        cboUnidad.Text = If(String.IsNullOrEmpty(l.Unidad), "LIBRAS", l.Unidad)
        dtpFecha.Value = If(l.Fecha, Date.Today)
        ' The value is clamped into 0 to 1,000,000, because NumericUpDown throws on an
        ' out-of-range value. For example, -3 boxes shows as 0.
        numCajas.Value = Math.Min(numCajas.Maximum, Math.Max(0, l.Cajas))
        txtEstatus.Text = l.Estatus
        txtComentarios.Text = l.Comentarios
        ' The net values from the server are loaded here, but RecalcularNeto overwrites them with
        ' gross minus tare.
        gridPesadas.Rows.Clear()
        For Each p In l.Pesadas
            gridPesadas.Rows.Add(p.PesoBruto, p.PesoTara, p.PesoNeto, p.Comentarios)
        Next
        RecalcularNeto(l.PesoNeto)
        Dim info As New List(Of String)
        If l.Registrado.HasValue Then _
            info.Add("Registrado " & FormatoPos.Fecha(l.Registrado.Value, True) & If(l.Usuario <> "", " por " & l.Usuario, ""))
        If l.EnRemisiones > 0 Then info.Add("Va en " & l.EnRemisiones & " renglón(es) de remisión")
        ' A lot with a net weight but no weighing rows is marked as imported. RecalcularNeto keeps
        ' its stored net for the same reason.
        If l.Pesadas.Count = 0 AndAlso l.PesoNeto > 0 Then _
            info.Add("Importado de AgrOnline sin el detalle de pesadas")
        lblInfo.Text = String.Join(Environment.NewLine, info)
        Habilitar()
    End Sub

    Private Sub Limpiar()
        Mostrar(New LoteAgricolaDTO With {
            .Tipo = tipo, .Folio = If(cat Is Nothing, "", cat.SiguienteFolio),
            .Fecha = Date.Today, .Unidad = "LIBRAS", .Estatus = "ABIERTA"})
        txtFolio.ReadOnly = False
    End Sub

    Private Sub Habilitar()
        ' A missing lot counts as open.
        Dim abierto = (actual Is Nothing OrElse actual.Estatus = "ABIERTA")
        For Each c As Control In New Control() {txtComentarios, cboUnidad, dtpFecha, numCajas}
            c.Enabled = abierto
        Next
        gridPesadas.ReadOnly = Not abierto
        gridPesadas.AllowUserToAddRows = abierto
        ' Keeps the computed net column uneditable whatever read-only state the grid was just
        ' given.
        gridPesadas.Columns("neto").ReadOnly = True
        For Each b In lupas : b.Enabled = abierto : Next
        btnGuardar.Enabled = abierto
        Dim guardado = (actual IsNot Nothing AndAlso actual.Id > 0)
        ' Close shows only for saved open lots. Cancel shows for any saved lot not already
        ' cancelled, closed lots included. Reopen shows only for closed lots.
        btnCerrar.Visible = guardado AndAlso actual.Estatus = "ABIERTA"
        btnCancelar.Visible = guardado AndAlso actual.Estatus <> "CANCELADA"
        btnReabrir.Visible = guardado AndAlso actual.Estatus = "CERRADA"
    End Sub

    ''' <summary>
    ''' Writes gross minus tare into each real row and sums it. For example, rows 1,200−200 and
    ''' 800−50 give 1,000 and 750, a total of 1,750, and "(2 pesadas)". The total is converted with
    ''' the unit text, and the kg part is left off when the unit is KILOS.
    ''' </summary>
    Private Sub RecalcularNeto(Optional netoSinPesadas As Decimal = 0D)
        Dim suma As Decimal = 0
        Dim n As Integer = 0
        For Each r As DataGridViewRow In gridPesadas.Rows
            ' Skips the blank row the grid keeps for adding new ones.
            If r.IsNewRow Then Continue For
            Dim bruto = Num(r.Cells("bruto").Value), tara = Num(r.Cells("tara").Value)
            r.Cells("neto").Value = bruto - tara
            suma += bruto - tara
            n += 1
        Next
        ' Si el lote no tiene pesadas (un lote importado) conserva su peso neto guardado.
        If n = 0 Then suma = netoSinPesadas
        Dim kilos = LotesAgricolaPos.Kilos(suma, cboUnidad.Text)
        lblNeto.Text = "Peso neto: " & FormatoPos.Cantidad(suma) & " " & cboUnidad.Text &
            If(cboUnidad.Text.Trim.ToUpperInvariant = "KILOS", "", "  =  " & FormatoPos.Cantidad(kilos) & " kg") &
            If(n > 0, "  (" & n & " pesada" & If(n = 1, "", "s") & ")", "")
    End Sub

    ''' <summary>
    ''' Returns 0 for Nothing, DBNull or text that does not parse. TryParse uses the current
    ''' culture, so the number format follows the machine settings.
    ''' </summary>
    Private Shared Function Num(v As Object) As Decimal
        If v Is Nothing OrElse IsDBNull(v) Then Return 0D
        Dim d As Decimal
        Return If(Decimal.TryParse(v.ToString, d), d, 0D)
    End Function

    Private Sub ElegirProducto(id As Integer)
        ' An id not in the catalog leaves the selection unchanged.
        Dim o = cat.Productos.FirstOrDefault(Function(p) p.Id = id) : If o Is Nothing Then Return
        articuloId = o.Id : txtProducto.Text = o.Nombre
        ' Clears the code and ranch only when the current cycle is tied to a different product.
        ' Cycles with no product are kept.
        If cicloId.HasValue AndAlso cat.Ciclos.Any(
            Function(c) c.Id = cicloId.Value AndAlso c.ArticuloId.HasValue AndAlso c.ArticuloId.Value <> o.Id) Then
            cicloId = Nothing : txtCodigo.Text = "" : txtRancho.Text = ""
        End If
    End Sub

    Private Sub ElegirCodigo(id As Integer)
        Dim o = cat.Ciclos.FirstOrDefault(Function(c) c.Id = id) : If o Is Nothing Then Return
        cicloId = o.Id : txtCodigo.Text = o.Codigo : txtRancho.Text = o.Rancho
        ' Fills in the product from the cycle only when no product is chosen yet. That call keeps
        ' the cycle, because the cycle belongs to that product.
        If Not articuloId.HasValue AndAlso o.ArticuloId.HasValue Then ElegirProducto(o.ArticuloId.Value)
    End Sub

    Private Sub ElegirProveedor(id As Integer)
        Dim o = cat.Proveedores.FirstOrDefault(Function(p) p.Id = id) : If o Is Nothing Then Return
        proveedorId = o.Id : txtProveedor.Text = o.Nombre
    End Sub

    Private Sub Guardar()
        ' Commits a cell still being edited, so that the last typed value is included.
        gridPesadas.EndEdit()
        ' PesoNeto carries the stored net of the shown lot (0 for a new one) next to the weighing
        ' rows.
        Dim l As New LoteAgricolaDTO With {
            .Id = If(actual Is Nothing, 0, actual.Id), .Tipo = tipo, .Folio = txtFolio.Text.Trim,
            .ArticuloId = articuloId, .CicloId = cicloId, .ProveedorId = proveedorId, .Unidad = cboUnidad.Text,
            .Fecha = dtpFecha.Value.Date, .Cajas = numCajas.Value,
            .Comentarios = txtComentarios.Text,
            .PesoNeto = If(actual Is Nothing, 0D, actual.PesoNeto)}
        For Each r As DataGridViewRow In gridPesadas.Rows
            If r.IsNewRow Then Continue For
            ' Only gross, tare and comments are sent. The net column is not read, and empty cells
            ' go as 0.
            l.Pesadas.Add(New PesadaAgricolaDTO With {
                .PesoBruto = Num(r.Cells("bruto").Value), .PesoTara = Num(r.Cells("tara").Value),
                .Comentarios = If(r.Cells("comentarios").Value, "").ToString})
        Next
        Try
            Dim r = ClienteApi.ApiPost(Of LoteAgricolaDTO)("/api/agricola/lotes", l)
            ' The returned lot is shown first, with its Id, so the folio locks and Cargar can
            ' select it. The catalogs reload for the next folio before the list reloads.
            Mostrar(r) : CargarCatalogos() : Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CambiarEstatus(estatus As String, pregunta As String)
        ' Only saved lots can change status.
        If actual Is Nothing OrElse actual.Id <= 0 Then Return
        ' The default button is No, so pressing Enter does not change the status.
        If MessageBox.Show(Me, String.Format(pregunta, actual.Folio), Text,
            MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            Mostrar(ClienteApi.ApiPost(Of LoteAgricolaDTO)("/api/agricola/lotes/" & actual.Id & "/estatus",
                New EstatusLoteRequest With {.Estatus = estatus}))
            ' Reloads after Mostrar, so the row is selected again using the updated lot.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
