''' <summary>
''' La vista previa de un ajuste de costo: antes de guardar nada le enseña al
''' usuario todo lo que la correccion va a mover. Es el patron de las protecciones
''' que viene usando el POS (Proteger / vista previa / no se puede y se dice por
''' que): solo hay un boton que guarda y hace siempre lo mismo -corregir-; si lo
''' que ve le parece, lo activa aqui luego de razonarlo; si no, lo cancela sin
''' costo.
''' </summary>
Public Class RecalculoVistaPreviaForm
    Inherits Form

    Private ReadOnly _resultado As RecalculoCostoResultadoDTO
    ''' <summary>
    ''' Key passed to the authorization request, paired with _entidad, so the request is tied to the
    ''' record being corrected.
    ''' </summary>
    Private ReadOnly _llave As String
    Private ReadOnly _entidad As String
    ''' <summary>
    ''' Heading of the authorization stamp; AplicarCorreccion appends the preview totals and the
    ''' reason beneath it.
    ''' </summary>
    Private ReadOnly _contexto As String
    ''' <summary>
    ''' Performs the correction with (reason, authorization ficha) and returns the final result
    ''' shown in the confirmation; ficha is an empty string when the user has the "invCostoSinClave"
    ''' permission.
    ''' </summary>
    Private ReadOnly _aplicar As Func(Of String, String, RecalculoCostoResultadoDTO)
    ''' <summary>
    ''' Optional per-article Kardex loader; when Nothing, the "Ver su kardex" button is hidden and
    ''' PedirKardex returns without doing anything.
    ''' </summary>
    Private ReadOnly _kardexDe As Func(Of Integer, RecalculoArticuloDTO)

    Private ReadOnly lblResumen As New Label()
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly gridKardex As New DataGridView()
    Private ReadOnly lblKardex As New Label()
    Private ReadOnly btnVerKardex As New Button() With {.Text = "Ver su kardex"}
    Private ReadOnly txtMotivo As New TextBox()
    Private ReadOnly btnAplicar As New Button() With {.Text = "Aplicar la correccion"}

    Public Sub New(titulo As String, resultado As RecalculoCostoResultadoDTO,
                   llaveFicha As String, entidadFicha As String, contexto As String,
                   aplicar As Func(Of String, String, RecalculoCostoResultadoDTO),
                   Optional kardexDe As Func(Of Integer, RecalculoArticuloDTO) = Nothing,
                   Optional motivoSugerido As String = "")
        _resultado = resultado
        _llave = llaveFicha
        _entidad = entidadFicha
        _contexto = contexto
        _aplicar = aplicar
        _kardexDe = kardexDe

        Text = titulo & " - vista previa"
        Width = 1500
        Height = 900
        MinimumSize = New Size(1100, 640)
        StartPosition = FormStartPosition.CenterParent

        lblResumen.SetBounds(16, 12, 1450, 52)
        lblResumen.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        lblResumen.Font = New Font("Segoe UI", 10.5F, FontStyle.Bold)
        Controls.Add(lblResumen)

        ' Column keys match the DataTable column names that Pintar builds, so renaming one side
        ' without the other leaves a column empty or unlabelled; articulo_id is declared optional
        ' but must stay in the table because ArticuloElegido reads it.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 90),
            SelectorColumnasGrid.ColumnaVisible("codigo", "Codigo", 80),
            SelectorColumnasGrid.ColumnaVisible("articulo", "Articulo", 250),
            SelectorColumnasGrid.ColumnaVisible("costo_antes", "Costo antes", 95),
            SelectorColumnasGrid.ColumnaVisible("costo_despues", "Costo despues", 95),
            SelectorColumnasGrid.ColumnaVisible("existencia_antes", "Existencia antes", 100),
            SelectorColumnasGrid.ColumnaVisible("existencia_despues", "Existencia despues", 105),
            SelectorColumnasGrid.ColumnaVisible("movimientos", "Movimientos que cambian", 110),
            SelectorColumnasGrid.ColumnaVisible("ventas", "Renglones vendidos", 90),
            SelectorColumnasGrid.ColumnaVisible("utilidad", "Cambio en utilidad", 105),
            SelectorColumnasGrid.ColumnaVisible("valor_antes", "Inventario antes", 110),
            SelectorColumnasGrid.ColumnaVisible("valor_despues", "Inventario despues", 110),
            SelectorColumnasGrid.ColumnaVisible("avisos", "Avisos / por que no", 520),
            SelectorColumnasGrid.ColumnaOpcional("articulo_id", "Id", 60))
        grid.SetBounds(16, 70, 1450, 420)
        grid.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or
                      AnchorStyles.Right Or AnchorStyles.Bottom
        ConfigurarRejilla(grid)
        Controls.Add(grid)
        PanelModulo.MostrarResumen(grid, "estado", "utilidad")

        lblKardex.SetBounds(16, 500, 900, 22)
        lblKardex.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        Controls.Add(lblKardex)
        btnVerKardex.SetBounds(930, 496, 160, 28)
        btnVerKardex.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        btnVerKardex.Visible = _kardexDe IsNot Nothing
        AddHandler btnVerKardex.Click, AddressOf PedirKardex
        Controls.Add(btnVerKardex)

        ' Keys mirror the columns PintarKardex adds; the movement id is optional for display only.
        SelectorColumnasGrid.Declarar(gridKardex,
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 125),
            SelectorColumnasGrid.ColumnaVisible("tipo", "Movimiento", 190),
            SelectorColumnasGrid.ColumnaVisible("cantidad_antes", "Cantidad antes", 95),
            SelectorColumnasGrid.ColumnaVisible("cantidad_despues", "Cantidad despues", 100),
            SelectorColumnasGrid.ColumnaVisible("costo_antes", "Costo antes", 90),
            SelectorColumnasGrid.ColumnaVisible("costo_despues", "Costo despues", 95),
            SelectorColumnasGrid.ColumnaVisible("promedio_antes", "Promedio antes", 95),
            SelectorColumnasGrid.ColumnaVisible("promedio_despues", "Promedio despues", 100),
            SelectorColumnasGrid.ColumnaVisible("existencia_antes", "Existencia antes", 100),
            SelectorColumnasGrid.ColumnaVisible("existencia_despues", "Existencia despues", 105),
            SelectorColumnasGrid.ColumnaOpcional("id", "Movimiento", 80))
        gridKardex.SetBounds(16, 528, 1450, 220)
        gridKardex.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        ConfigurarRejilla(gridKardex)
        Controls.Add(gridKardex)
        ConteoGrid.Mostrar(gridKardex, False)

        ' Docked to the bottom so the reason field and the apply button stay visible when the form
        ' is resized, while the grids above stretch through their anchors.
        Dim panelAbajo As New Panel() With {.Height = 70, .Dock = DockStyle.Bottom}
        Controls.Add(panelAbajo)
        UiHelpers.AgregarCampo(panelAbajo, "Motivo", 16, 20, txtMotivo, 820, 24, UiHelpers.AnchoLabelEstandar)
        ' The suggested reason is only a starting text; AplicarCorreccion still requires at least
        ' 5 characters after trimming.
        txtMotivo.Text = motivoSugerido
        btnAplicar.SetBounds(1216, 14, 250, 42)
        btnAplicar.Anchor = AnchorStyles.Right Or AnchorStyles.Top
        btnAplicar.BackColor = Color.FromArgb(46, 125, 50)
        btnAplicar.ForeColor = Color.White
        btnAplicar.Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)
        AddHandler btnAplicar.Click, AddressOf AplicarCorreccion
        panelAbajo.Controls.Add(btnAplicar)

        ' Subscribed before Pintar runs, so binding the article grid in Pintar can already repaint
        ' the Kardex; each later row change shows that article's movements.
        AddHandler grid.SelectionChanged, Sub() PintarKardex()

        ' Painted once from the preview result; nothing here recomputes it, so the form always
        ' shows what the caller calculated before opening it.
        Pintar()

        CambiosEnVivo.NoAplica(Me)
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Read-only, single full-row selection, so CurrentRow always identifies exactly one article
    ''' for ArticuloElegido.
    ''' </summary>
    Private Shared Sub ConfigurarRejilla(g As DataGridView)
        g.ReadOnly = True
        g.AllowUserToAddRows = False
        g.RowHeadersVisible = False
        g.MultiSelect = False
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
    End Sub

    ''' <summary>
    ''' Builds the two- or three-line summary from the result totals, then the article table, then
    ''' decides whether applying is possible. Clauses with zero counts are dropped: with 0 excluded
    ''' the "no se pueden" part is omitted. When RenglonesUnidadCorregida is 0 or less, the per-bulk
    ''' note is also omitted.
    ''' </summary>
    Private Sub Pintar()
        With _resultado
            lblResumen.Text = .ArticulosRecalculados.ToString("#,##0") &
                " articulo(s) se recalculan" &
                (If(.ArticulosExcluidos > 0,
                    " y " & CStr(.ArticulosExcluidos) & " no se pueden (dice por que)", "")) &
                "   ·   " & .MovimientosCambiados.ToString("#,##0") & " movimientos y " &
                .RenglonesVentaCambiados.ToString("#,##0") & " renglones vendidos cambian de costo" &
                (If(.RenglonesUnidadCorregida <= 0, "",
                    " (" & .RenglonesUnidadCorregida.ToString("#,##0") & " por bulto con el costo por kilo)")) &
                vbCrLf & "Utilidad de lo vendido: " & FormatoPos.MonedaConSigno(.CambioUtilidad) &
                "   ·   Inventario: " & FormatoPos.Moneda(.ValorAntes) & " -> " & FormatoPos.Moneda(.ValorDespues) &
                "   ·   No cambia: precios, totales, cobranza, pagos, facturas ni cortes." &
                (If(.DocumentosSoloEtiqueta > 0,
                    vbCrLf & .DocumentosSoloEtiqueta & " renglon(es) de compra solo cambian en el documento: no hay kardex ni ventas que recalcular.", ""))
        End With

        ' Built fresh on every call; articulo_id is an Integer so ArticuloElegido can convert it
        ' back and match ArticuloId.
        Dim tabla As New DataTable()
        tabla.Columns.Add("articulo_id", GetType(Integer))
        For Each campo As String In {"estado", "codigo", "articulo", "avisos"}
            tabla.Columns.Add(campo, GetType(String))
        Next
        For Each campo As String In {"costo_antes", "costo_despues", "existencia_antes",
                                     "existencia_despues", "utilidad", "valor_antes",
                                     "valor_despues"}
            tabla.Columns.Add(campo, GetType(Decimal))
        Next
        tabla.Columns.Add("movimientos", GetType(String))
        tabla.Columns.Add("ventas", GetType(Integer))
        ' primero los que se recalculan, y entre ellos los que mas mueven la
        ' utilidad de lo vendido
        For Each a As RecalculoArticuloDTO In _resultado.Articulos.
            OrderBy(Function(x) x.Excluido).ThenByDescending(Function(x) Math.Abs(x.CambioUtilidad))
            ' Values must follow the column order added above: id, estado, codigo, articulo,
            ' avisos, the seven Decimals, movimientos, ventas. The loop sorts Excluido False
            ' before True, then by the largest absolute profit change. An excluded article shows
            ' its Motivo in place of the warnings. One with 0 changed movements and 0 changed sale
            ' lines is "SIN CAMBIO". Movements read like "3 de 40".
            tabla.Rows.Add(a.ArticuloId,
                If(a.Excluido, "NO SE RECALCULA",
                   If(a.MovimientosCambiados = 0 AndAlso a.RenglonesVentaCambiados = 0,
                       "SIN CAMBIO", "CAMBIA")),
                a.Codigo, a.Descripcion,
                If(a.Excluido, a.Motivo, String.Join("  |  ", a.Avisos)),
                a.CostoAntes, a.CostoDespues,
                a.ExistenciaAntes, a.ExistenciaDespues,
                a.CambioUtilidad, a.ValorAntes, a.ValorDespues,
                a.MovimientosCambiados.ToString("#,##0") & " de " & a.Movimientos.ToString("#,##0"),
                a.RenglonesVentaCambiados)
        Next
        ' Replacing the source rebinds all rows and can raise SelectionChanged, which repaints the
        ' Kardex for the new current row.
        grid.DataSource = tabla
        ' Clears any format on the id column so it shows as a plain integer.
        If grid.Columns.Contains("articulo_id") Then grid.Columns("articulo_id").DefaultCellStyle.Format = ""
        ConteoGrid.FijarSustantivo(grid, "articulos")
        ' Colours rows by matching the exact state text assigned above, so that text and this
        ' comparison must change together.
        For Each r As DataGridViewRow In grid.Rows
            If CStr(r.Cells("estado").Value) = "NO SE RECALCULA" Then
                r.DefaultCellStyle.ForeColor = Color.Firebrick
            End If
        Next

        ' Applying is allowed only if something would change. A preview where every article is SIN
        ' CAMBIO or excluded, and there are no document-only purchase lines, leaves the button
        ' disabled: totals 0, 0 and 0 give False.
        btnAplicar.Enabled = _resultado.MovimientosCambiados > 0 OrElse
                             _resultado.RenglonesVentaCambiados > 0 OrElse _resultado.DocumentosSoloEtiqueta > 0
        ' Ensures the Kardex panel matches the current row even if binding raised no selection
        ' event.
        PintarKardex()
    End Sub

    ''' <summary>
    ''' El articulo de la fila elegida, o Nothing si no hay fila elegida.
    ''' </summary>
    Private Function ArticuloElegido() As RecalculoArticuloDTO
        ' No current row when the grid is empty, e.g. a result with no articles.
        If grid.CurrentRow Is Nothing Then Return Nothing
        Dim id As Integer = Convert.ToInt32(grid.CurrentRow.Cells("articulo_id").Value)
        ' Returns the same object held in _resultado, so PedirKardex's assignment to Kardex
        ' persists for later selections; Nothing if the id is not found.
        Return _resultado.Articulos.FirstOrDefault(Function(x) x.ArticuloId = id)
    End Function

    ''' <summary>
    ''' PedirKardex passes the article explicitly; otherwise the current row is used. The table is
    ''' always rebuilt, so the previous article's movements disappear even when there is nothing to
    ''' show.
    ''' </summary>
    Private Sub PintarKardex(Optional a As RecalculoArticuloDTO = Nothing)
        If a Is Nothing Then a = ArticuloElegido()
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Long))
        tabla.Columns.Add("fecha", GetType(DateTime))
        tabla.Columns.Add("tipo", GetType(String))
        For Each campo As String In {"cantidad_antes", "cantidad_despues", "costo_antes",
                                     "costo_despues", "promedio_antes", "promedio_despues",
                                     "existencia_antes", "existencia_despues"}
            tabla.Columns.Add(campo, GetType(Decimal))
        Next
        ' Kardex Nothing means not requested yet; an empty list means it was requested and came
        ' back with nothing.
        If a IsNot Nothing AndAlso a.Kardex IsNot Nothing Then
            For Each m As MovimientoRecalculadoDTO In a.Kardex
                tabla.Rows.Add(m.Id, m.Fecha, m.Tipo, m.CantidadAntes, m.CantidadDespues,
                    m.CostoAntes, m.CostoDespues, m.PromedioAntes, m.PromedioDespues,
                    m.ExistenciaAntes, m.ExistenciaDespues)
            Next
        End If
        gridKardex.DataSource = tabla
        If gridKardex.Columns.Contains("id") Then gridKardex.Columns("id").DefaultCellStyle.Format = ""
        ConteoGrid.FijarSustantivo(gridKardex, "movimientos")
        For Each r As DataGridViewRow In gridKardex.Rows
            ' Bold marks only rows whose cost or quantity differs; a row whose average or stock
            ' changes alone stays normal. Example: cost 10.00 -> 12.50 is bold; 10.00 -> 10.00
            ' with the same quantity is not.
            If CDec(r.Cells("costo_antes").Value) <> CDec(r.Cells("costo_despues").Value) OrElse
               CDec(r.Cells("cantidad_antes").Value) <> CDec(r.Cells("cantidad_despues").Value) Then
                r.DefaultCellStyle.Font = New Font(gridKardex.Font, FontStyle.Bold)
            End If
        Next
        ' Three messages: no selection, selected but not loaded, and loaded.
        lblKardex.Text = If(a Is Nothing, "Elige un articulo para ver su kardex antes y despues.",
            If(a.Kardex Is Nothing, "Kardex de " & a.Codigo & " " & a.Descripcion &
               ": pidelo con el boton.",
               "Kardex de " & a.Codigo & " " & a.Descripcion & " (en negritas lo que cambia)"))
        ' Enabled only for a selected, non-excluded article whose Kardex has not been loaded. Once
        ' an empty list is stored, the button stays disabled and that article is not requested
        ' again.
        btnVerKardex.Enabled = a IsNot Nothing AndAlso a.Kardex Is Nothing AndAlso Not a.Excluido
    End Sub

    Private Sub PedirKardex()
        Dim a = ArticuloElegido()
        If a Is Nothing OrElse _kardexDe Is Nothing Then Return
        Try
            Cursor = Cursors.WaitCursor
            ' A loader result of Nothing is stored as an empty list, marking the article as
            ' loaded. On an exception Kardex stays Nothing, so the button remains enabled for a
            ' retry.
            Dim detalle = _kardexDe(a.ArticuloId)
            a.Kardex = If(detalle?.Kardex, New List(Of MovimientoRecalculadoDTO)())
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
        ' Runs after Finally on both success and failure, refreshing the label and button state
        ' for that article.
        PintarKardex(a)
    End Sub

    Private Sub AplicarCorreccion()
        ' Trimmed before checking: "  ok  " becomes "ok", length 2, and is rejected.
        Dim motivo As String = txtMotivo.Text.Trim()
        If motivo.Length < 5 Then
            MessageBox.Show(Me, "Escribe el motivo: que se capturo mal y desde cuando.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtMotivo.Focus() : Return
        End If
        ' el sello con el que se pide la autorizacion resume lo que se vio en esta lista
        Dim sello As String = _contexto & vbCrLf &
            "  " & _resultado.ArticulosRecalculados & " articulo(s), " &
            _resultado.MovimientosCambiados.ToString("#,##0") & " movimientos, " &
            _resultado.RenglonesVentaCambiados.ToString("#,##0") & " renglones vendidos" & vbCrLf &
            "  " & "utilidad " & FormatoPos.MonedaConSigno(_resultado.CambioUtilidad) &
            ", inventario " & FormatoPos.Moneda(_resultado.ValorAntes) & " -> " &
            FormatoPos.Moneda(_resultado.ValorDespues) & vbCrLf &
            "  " & "motivo: " & motivo
        ' Stays empty when the user holds "invCostoSinClave", in which case no authorization is
        ' requested at all.
        Dim ficha As String = ""
        If Not Sesion.TienePermiso("invCostoSinClave") Then
            Dim auth = MotorAutorizacionesPos.SolicitarAutorizacion(
                True, "AJUSTE_COSTO", sello, Nothing, Nothing,
                _entidad, _llave, Nothing, Nothing,
                "AJUSTE_COSTO", Sesion.SucursalPrincipalID, False)
            ' A denied or cancelled authorization returns silently; nothing is applied and the
            ' form stays open.
            If Not auth.Autorizado Then Return
            ficha = auth.Ficha
        End If
        Dim res As RecalculoCostoResultadoDTO
        Try
            Cursor = Cursors.WaitCursor
            ' Disabled during the call so a second click cannot apply twice; it is re-enabled only
            ' when the call fails, since success closes the form.
            btnAplicar.Enabled = False
            res = _aplicar(motivo, ficha)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo aplicar",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            btnAplicar.Enabled = True
            Return
        Finally
            Cursor = Cursors.Default
        End Try
        ' Reports the values returned by _aplicar, including the saved record id, not the preview
        ' totals painted earlier.
        MessageBox.Show(Me, "Listo (registro " & CStr(res.RecalculoId) & "): " &
            res.ArticulosRecalculados & " articulo(s), " &
            res.MovimientosCambiados.ToString("#,##0") & " movimientos y " &
            res.RenglonesVentaCambiados.ToString("#,##0") & " renglones vendidos con " &
            "su costo corregido." & vbCrLf &
            "Utilidad de lo vendido: " & FormatoPos.MonedaConSigno(res.CambioUtilidad) &
            ".  Inventario: " & FormatoPos.Moneda(res.ValorAntes) & " -> " &
            FormatoPos.Moneda(res.ValorDespues) & ".",
            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' OK is set only after a successful apply; closing any other way never reaches this line,
        ' so the caller can tell whether the correction was saved.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
