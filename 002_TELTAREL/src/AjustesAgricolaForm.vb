''' <summary>Captura de ajustes de inventario contra un lote de cosecha.</summary>
Public Class AjustesAgricolaForm
    Inherits Form

    Private actual As AjustesAgricolaPos.AjusteAgricolaDTO
    Private lotes As List(Of AjustesAgricolaPos.LoteAjusteDTO)
    Private loteId As Integer?
    Private saldoLote As Decimal

    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtCosecha As New TextBox With {.ReadOnly = True}
    Private ReadOnly txtProducto As New TextBox With {.ReadOnly = True, .TabStop = False}
    Private ReadOnly cboConcepto As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly numCantidad As New NumericUpDown With {.Maximum = 10000000, .DecimalPlaces = 2, .ThousandsSeparator = True}
    Private ReadOnly txtComentarios As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly lblSaldo As New Label With {.AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)}
    Private ReadOnly lblInfo As New Label With {.AutoSize = True, .ForeColor = Color.DimGray}
    Private ReadOnly btnNuevo As New Button With {.Text = "Nuevo", .Width = 110}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar", .Width = 120}
    Private ReadOnly btnEliminar As New Button With {.Text = "Eliminar", .Width = 120}
    Private cargando As Boolean

    Public Sub New()
        Text = "Ajustes de inventario"
        ' The second column is placed at left 520, so the window needs this width to show the
        ' fields beside the grid.
        Width = 1340 : Height = 880 : StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(900, 600)

        ' Construir runs first because the combo box items, the data load and the handlers below
        ' all need the controls to exist.
        Construir()

        cboConcepto.Items.AddRange(AjustesAgricolaPos.Conceptos)
        ' Selecting index 0 raises SelectedIndexChanged, which calls Resumir; with no lot chosen
        ' yet, it only shows the prompt to choose a harvest.
        cboConcepto.SelectedIndex = 0
        Cargar()

        ' Each rebinding recreates the columns, so "id" is hidden again every time; Cargar and
        ' AlCambiarSeleccion still read it from the cells.
        AddHandler grid.DataBindingComplete, Sub()
                                                 If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
                                             End Sub

        CatalogoPanel.Aplicar(Me, grid, "concepto", "origen").Sumar("cantidad")
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Const margen As Integer = 25
        ' y is the left edge of the second column of fields, and x is the running top edge that
        ' grows after each row of fields.
        Dim y As Integer = 520
        Dim x As Integer = 20
        Const paso As Integer = 38

        UiHelpers.AgregarCampo(Me, "Cosecha", margen, x, txtCosecha, 200, 24, 110, Nothing)
        ' The lambda calls TablaLotes each time the search opens, so the lots are fetched again
        ' and lotes holds the same list that ElegirLote searches by id.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtCosecha, "Buscar cosecha (F9)", Function() New BuscarEnListaAgricolaForm("Cosecha", TablaLotes()), AddressOf ElegirLote, Nothing)
        UiHelpers.AgregarCampo(Me, "Producto", y, x, txtProducto, 330, 24, 90, Nothing)
        x += paso
        UiHelpers.AgregarCampo(Me, "Concepto", margen, x, cboConcepto, 240, 24, 110, Nothing)
        UiHelpers.AgregarCampo(Me, "Cantidad (lb)", y, x, numCantidad, 140, 24, 90, Nothing)
        x += paso
        UiHelpers.AgregarCampo(Me, "Comentarios", margen, x, txtComentarios, 735, 48, 110, Nothing)
        x += 60

        lblSaldo.Left = margen : lblSaldo.Top = x : Controls.Add(lblSaldo)
        x += 26
        lblInfo.Left = margen : lblInfo.Top = x : Controls.Add(lblInfo)
        x += 30

        ' Both the concept and the quantity change the signed delta, so any change to either
        ' refreshes the balance label.
        AddHandler cboConcepto.SelectedIndexChanged, Sub() Resumir()
        AddHandler numCantidad.ValueChanged, Sub() Resumir()

        btnGuardar.Left = margen : btnGuardar.Top = x
        btnEliminar.Left = margen + 135 : btnEliminar.Top = x
        btnNuevo.Left = margen + 270 : btnNuevo.Top = x
        Controls.AddRange({btnGuardar, btnEliminar, btnNuevo})
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnEliminar.Click, Sub() Eliminar()
        AddHandler btnNuevo.Click, Sub() Nuevo()

        grid.SetBounds(25, x + 46, 1270, 400)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        Controls.Add(grid)
        ' Each change of the selected row fetches the full adjustment from the server, unless
        ' cargando is set.
        AddHandler grid.SelectionChanged, Sub() AlCambiarSeleccion()
    End Sub


    Private Sub Cargar()
        ' Remember the shown adjustment so it can be reselected after rebinding; 0 means nothing
        ' to reselect, for example after Nuevo.
        Dim seleccionado = If(actual Is Nothing, 0, actual.Id)
        ' Rebinding fires SelectionChanged; with cargando set, AlCambiarSeleccion skips its server
        ' fetch for those events.
        cargando = True
        Try
            grid.DataSource = ClienteApi.ApiTabla("/api/agricola/ajustes")
            Encabezado("fecha", "Registrado", 130)
            Encabezado("concepto", "Concepto", 190)
            Encabezado("cosecha", "Cosecha", 100)
            Encabezado("inventario", "Inventario", 100)
            Encabezado("codigo_cultivo", "Código cultivo", 110)
            Encabezado("producto", "Producto", 220)
            Encabezado("cantidad", "Ajuste (lb)", 110)
            Encabezado("usuario", "Usuario", 200)
            Encabezado("origen", "Origen", 90)
        Finally
            cargando = False
        End Try
        ' Reselect the previous row without reloading it; if the id is gone, for example after a
        ' delete, no row is selected.
        If seleccionado > 0 Then
            For Each row As DataGridViewRow In grid.Rows
                If CInt(row.Cells("id").Value) = seleccionado Then
                    cargando = True
                    grid.CurrentCell = row.Cells("concepto")
                    cargando = False
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub Encabezado(nombre As String, texto As String, ancho As Integer)
        ' In a single-line If, both statements after Then are conditional, so a missing column is
        ' skipped entirely.
        If grid.Columns.Contains(nombre) Then grid.Columns(nombre).HeaderText = texto : grid.Columns(nombre).Width = ancho
    End Sub

    ' ── Busqueda por cosecha ──────────────────────────────────────────────────

    Private Function TablaLotes() As DataTable
        Try
            ' lotes is kept in the field because ElegirLote later looks up the chosen id in it.
            lotes = ClienteApi.ApiGet(Of List(Of AjustesAgricolaPos.LoteAjusteDTO))("/api/agricola/ajustes/lotes")
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' On failure the warning is shown and an empty list is used, so the search still
            ' opens, with no rows.
            lotes = New List(Of AjustesAgricolaPos.LoteAjusteDTO)
        End Try
        Dim t As New DataTable()
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("Cosecha")
        t.Columns.Add("Fecha", GetType(Date))
        t.Columns.Add("Código de cultivo")
        t.Columns.Add("Producto")
        t.Columns.Add("Peso neto (lb)", GetType(Decimal))
        t.Columns.Add("Remitido (lb)", GetType(Decimal))
        t.Columns.Add("Ajustes (lb)", GetType(Decimal))
        t.Columns.Add("Saldo (lb)", GetType(Decimal))
        For Each l In lotes
            ' A typed Date column cannot hold Nothing, so a missing date is stored as DBNull.
            t.Rows.Add(l.Id, l.Folio, If(l.Fecha.HasValue, CType(l.Fecha.Value, Object), DBNull.Value), l.CodigoCultivo, l.Producto, l.PesoNeto, l.Remitido, l.Ajustes, l.Saldo)
        Next
        Return t
    End Function


    Private Sub ElegirLote(id As Integer)
        ' The null-conditional covers the case where lotes was never loaded; an unknown id leaves
        ' the form unchanged.
        Dim l = lotes?.FirstOrDefault(Function(x) x.Id = id)
        If l Is Nothing Then Return
        loteId = l.Id
        txtCosecha.Text = l.Folio
        txtProducto.Text = l.Producto & If(l.CodigoCultivo <> "", " · " & l.CodigoCultivo, "")
        ' Al editar, el saldo antes del propio ajuste vuelve a estar disponible.
        saldoLote = l.Saldo - If(actual?.LoteId = l.Id, actual.CantidadConSigno, 0)
        ' For example, if the lot's Saldo is 480 and the adjustment being edited is a merma of 20
        ' (signed −20) on the same lot, saldoLote becomes 500, so the edited quantity is not
        ' counted twice.
        Resumir()
        numCantidad.Focus()
        ' Selecting the whole text lets typing replace the current quantity.
        numCantidad.Select(0, numCantidad.Text.Length)
    End Sub

    ' ── Saldo en vivo ─────────────────────────────────────────────────────────

    Private Sub Resumir()
        ' Skipped while fields are being filled in code, so a half-filled form is never
        ' summarised.
        If cargando Then Return
        If loteId Is Nothing Then lblSaldo.Text = "Elige la cosecha (F9)." : Return
        Dim concepto As String = Convert.ToString(cboConcepto.SelectedItem)
        Dim signo = AjustesAgricolaPos.Signo(concepto)
        ' The quantity is always entered as a positive number; the concept supplies the sign. For
        ' example, saldoLote 500, a subtracting concept and 20 lb give delta −20 and a new balance
        ' of 480.
        Dim delta As Decimal = signo * numCantidad.Value
        Dim nuevo As Decimal = saldoLote + delta
        lblSaldo.Text = "Saldo de " & txtCosecha.Text & ": " & FormatoPos.Cantidad(saldoLote) & " lb   " &
            If(delta < 0, "−", "+") & "   " & concepto & " " & FormatoPos.Cantidad(Math.Abs(delta)) & " lb   =   " &
            FormatoPos.Cantidad(nuevo) & " lb"
    End Sub

    ' ── Formulario ────────────────────────────────────────────────────────────

    Private Sub Nuevo()
        ' cargando stops each reset below from calling Resumir; the single call at the end then
        ' shows the prompt, because loteId is Nothing.
        cargando = True
        actual = Nothing
        loteId = Nothing
        saldoLote = 0
        txtCosecha.Text = "" : txtProducto.Text = ""
        cboConcepto.SelectedIndex = 0
        numCantidad.Value = 0
        txtComentarios.Text = ""
        lblInfo.Text = "Saldo = peso neto − remitido + ajustes (la merma resta; devolución y retrabajo suman)."
        cargando = False
        Editable(True)
        ' A new, unsaved adjustment has nothing to delete.
        btnEliminar.Visible = False
        Resumir()
    End Sub

    Private Sub Editable(si As Boolean)
        For Each c As Control In {cboConcepto, numCantidad, txtComentarios, btnGuardar}
            c.Enabled = si
        Next
        txtCosecha.Enabled = si
    End Sub

    Private Sub Mostrar(a As AjustesAgricolaPos.AjusteAgricolaDTO)
        cargando = True
        Try
            actual = a
            loteId = a.LoteId
            ' The server's balance before this adjustment is used, so the label rebuilds the same
            ' before, delta and after figures.
            saldoLote = a.SaldoAntes
            txtCosecha.Text = a.LoteFolio
            txtProducto.Text = a.Producto & If(a.CodigoCultivo <> "", " · " & a.CodigoCultivo, "")
            ' A concept that is not in Conceptos gives Nothing, which clears the selection.
            cboConcepto.SelectedItem = AjustesAgricolaPos.Conceptos.FirstOrDefault(Function(k) k = a.Concepto)
            ' NumericUpDown throws when Value exceeds Maximum, so larger server quantities are
            ' capped.
            numCantidad.Value = Math.Min(numCantidad.Maximum, a.Cantidad)
            txtComentarios.Text = a.Comentarios
        Finally
            cargando = False
        End Try
        ' Called after cargando is cleared; inside the Try, Resumir would have returned
        ' immediately.
        Resumir()
        Dim datos As New List(Of String)
        If a.Fecha.HasValue Then
            datos.Add("Registrado " & FormatoPos.Fecha(CObj(a.Fecha.Value), True) & If(a.Usuario <> "", " por " & a.Usuario, ""))
        End If
        If a.InventarioFolio <> "" Then datos.Add("Inventario " & a.InventarioFolio)
        If Not a.Capturado Then datos.Add("Viene de AgrOnline: se ve y no se edita aquí")
        If a.LoteId Is Nothing Then datos.Add("Sin cosecha ligada")
        lblInfo.Text = String.Join("   ·   ", datos)
        ' Records where Capturado is false are view-only: their fields are disabled and their
        ' delete button is hidden.
        Editable(a.Capturado)
        btnEliminar.Visible = a.Capturado
    End Sub

    Private Sub Guardar()
        ' Without a lot, the adjustment cannot be saved.
        If loteId Is Nothing Then MessageBox.Show(Me, "Elige la cosecha (F9).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        ' Id 0 marks a new record, otherwise the loaded one is updated; the sign is not sent, only
        ' the concept and the positive quantity.
        Dim a As New AjustesAgricolaPos.AjusteAgricolaDTO With {
            .Id = If(actual Is Nothing, 0, actual.Id), .LoteId = loteId,
            .Concepto = Convert.ToString(cboConcepto.SelectedItem),
            .Cantidad = numCantidad.Value, .Comentarios = txtComentarios.Text}
        Try
            ' The saved record from the server is shown, which sets actual with its Id, so Cargar
            ' then reselects that same row in the refreshed grid.
            Mostrar(ClienteApi.ApiPost(Of AjustesAgricolaPos.AjusteAgricolaDTO)("/api/agricola/ajustes", a))
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Eliminar()
        ' Only adjustments captured in this form can be deleted; AgrOnline records and unsaved
        ' forms are ignored.
        If actual Is Nothing OrElse Not actual.Capturado Then Return
        ' The default button is No, so pressing Enter does not delete.
        If MessageBox.Show(Me, "¿Eliminar el ajuste " & actual.Concepto & " de " & FormatoPos.Cantidad(actual.Cantidad) & " lb de " & actual.LoteFolio & "?",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ClienteApi.ApiPost(Of Object)("/api/agricola/ajustes/" & actual.Id & "/eliminar", New Object)
            ' Nuevo clears actual before Cargar, so the deleted row is not looked for when the
            ' grid is reloaded.
            Nuevo()
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AlCambiarSeleccion()
        ' CurrentRow is Nothing when the grid is empty or no row is selected.
        If cargando OrElse grid.CurrentRow Is Nothing Then Return
        Try
            Mostrar(ClienteApi.ApiGet(Of AjustesAgricolaPos.AjusteAgricolaDTO)("/api/agricola/ajustes/" & CInt(grid.CurrentRow.Cells("id").Value)))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
