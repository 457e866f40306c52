Partial Public Class DocumentoVentaForm : Inherits Form

#Region "Campos"

    ' Uso CFDI de esta venta: por defecto el de la ficha del cliente; usoCfdiElegido guarda
    ' el que se elige a mano.
    ' Cobro del documento: elegible si el tipo afecta CxC sin caja.
    ' "De solo lectura": el tipo se factura sin caja ni cobro elegible -> queda fijo.
    ' Método y forma de pago SAT del documento:
    ' Modo del capturista al fijar el precio por margen; viaja entre renglones
#End Region

#Region "ElegirUnidadYPrecio"
    ' Convierte un precio capturado a otra unidad, multiplicando (sube a unidad mayor,
    ' ej. caja de botellas) o dividiendo (baja a unidad menor) por el factor de conversion.
    ' Asi el precio siempre corresponde a una unidad real y se puede cobrar multiplicando.
    Private Sub RecalcularPorCambioUnidad(rowIndex As Integer, unidadAnterior As String)
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= dt.Rows.Count Then Return
        Dim dr As DataRow = dt.Rows(rowIndex)
        Dim unidadNueva = Convert.ToString(dr("Unidad")).Trim()
        Dim base = Convert.ToString(dr("UnidadBaseCodigo"))
        Dim alt = Convert.ToString(dr("UnidadAltCodigo"))
        ' Same unit: nothing to rescale.
        If String.Equals(unidadNueva, unidadAnterior, StringComparison.OrdinalIgnoreCase) Then Return
        Dim f = ConvertirDecimal(dr("FactorConversion"))
        ' A missing, zero or negative factor becomes 1, so the division below never divides by
        ' zero and the price stays as it is.
        If f <= 0 Then f = 1D

        ' Example with factor 12: a base price of 10 becomes 120 for the alternate unit, and going
        ' back gives 120 / 12 = 10. Cost is scaled too, so F6 compares price and cost in the same
        ' unit.
        If String.Equals(unidadAnterior, base, StringComparison.OrdinalIgnoreCase) _
            AndAlso String.Equals(unidadNueva, alt, StringComparison.OrdinalIgnoreCase) Then
            ' De la unidad base a la alterna: el precio sube por el factor
            dr("Precio") = ConvertirDecimal(dr("Precio")) * f
            dr("PrecioLista") = ConvertirDecimal(dr("PrecioLista")) * f
            dr("CostoPromedio") = ConvertirDecimal(dr("CostoPromedio")) * f
        ElseIf String.Equals(unidadAnterior, alt, StringComparison.OrdinalIgnoreCase) _
            AndAlso String.Equals(unidadNueva, base, StringComparison.OrdinalIgnoreCase) Then
            ' De la unidad alterna a la base: el precio baja por el factor
            dr("Precio") = ConvertirDecimal(dr("Precio")) / f
            dr("PrecioLista") = ConvertirDecimal(dr("PrecioLista")) / f
            dr("CostoPromedio") = ConvertirDecimal(dr("CostoPromedio")) / f
        ElseIf Not String.Equals(unidadNueva, base, StringComparison.OrdinalIgnoreCase) _
            AndAlso Not String.Equals(unidadNueva, alt, StringComparison.OrdinalIgnoreCase) Then
            ' Unidad fuera del par del codigo: se regresa y se avisa
            dr("Unidad") = unidadAnterior
            Dim validas = base & If(String.IsNullOrEmpty(alt), "", " o " & alt)
            MessageBox.Show("Unidad invalida. Usa: " & validas & ".", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ' Atajos en el grid: F6 precio por utilidad, F9 unidad.
    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        ' Other keys pass through to the grid untouched.
        If e.KeyCode <> Keys.F9 AndAlso e.KeyCode <> Keys.F6 Then Return
        ' The grid row index is mapped below to the DataTable row index, so a sorted grid still
        ' reaches the row the user is on.
        Dim row As Integer = If(grid.CurrentCell IsNot Nothing, grid.CurrentCell.RowIndex,
                            (If(grid.CurrentRow IsNot Nothing, grid.CurrentRow.Index, -1)))
        ' The grid's new-row placeholder has no DataTable row behind it.
        If row < 0 OrElse grid.Rows(row).IsNewRow Then Return
        Dim drvFila = TryCast(grid.Rows(row).DataBoundItem, DataRowView)
        Dim dtFila = TryCast(grid.DataSource, DataTable)
        If drvFila IsNot Nothing AndAlso dtFila IsNot Nothing Then row = dtFila.Rows.IndexOf(drvFila.Row)
        ' Marked handled so the grid does not also act on F6 or F9.
        e.Handled = True
        If e.KeyCode = Keys.F6 Then
            AbrirPrecioPorMargen(row)
        Else
            AbrirSelectorUnidad(row)
        End If
    End Sub

    ' F6: fijar el precio por margen. Solo quien tiene el permiso de ver costo y el de
    ' precio por margen lo abre; a los demas el atajo no hace nada. Lo elegido queda como
    ' precio del renglon.
    Private Sub AbrirPrecioPorMargen(rowIndex As Integer)
        ' Both permissions are required; without either one, the key was already consumed by
        ' GridKeyDown and nothing happens.
        If Not Sesion.TienePermiso("posVerCosto") OrElse Not Sesion.TienePermiso("posPrecioMargen") Then Return
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= dt.Rows.Count Then Return
        Dim dr As DataRow = dt.Rows(rowIndex)
        ' Promotion and kit prices are spread across rows, so a margin price on one row would
        ' break that split.
        If EsFilaDePromocion(dr) OrElse EsFilaDeKit(dr) Then
            MessageBox.Show("Ese renglon lo puso una promocion o un paquete: su precio ya viene repartido y no se fija por margen." & Environment.NewLine & Environment.NewLine & "Para cambiarlo, quitalo y vuelve a agregarlo.",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim costo = ConvertirDecimal(dr("CostoPromedio"))
        ' A margin price needs a positive cost; a zero or negative cost stops here.
        If costo <= 0 Then
            MessageBox.Show("Este articulo no tiene costo promedio capturado: no se puede calcular un precio por utilidad.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Using dlg As New PrecioPorMargenForm(Convert.ToString(dr("Codigo")), Convert.ToString(dr("Descripcion")),
                                             costo, ConvertirDecimal(dr("Precio")),
                                             ConvertirDecimal(dr("PrecioLista")), modoMargen, Nothing, "", "", 0D, False)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The chosen mode stays in the form so the dialog for the next row opens with it.
            modoMargen = dlg.ModoElegido
            dr("Precio") = dlg.PrecioResultante
            ActualizarTotal()
        End Using
    End Sub

    ' F9: cambiar la unidad del renglon entre la base y la alterna; al cambiarla, el
    ' precio se ajusta al factor de conversion.
    Private Sub AbrirSelectorUnidad(rowIndex As Integer)
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= dt.Rows.Count Then Return
        Dim dr As DataRow = dt.Rows(rowIndex)
        Dim baseId = CInt(dr("UnidadBaseId"))
        Dim baseCodigo = Convert.ToString(dr("UnidadBaseCodigo"))
        Dim altId = CInt(dr("UnidadAltId"))
        Dim altCodigo = Convert.ToString(dr("UnidadAltCodigo"))
        Dim factor = ConvertirDecimal(dr("FactorConversion"))
        ' Nombre legible de cada unidad (si el catalogo no lo trae, queda el codigo)
        Dim baseNombre = baseCodigo
        Dim altNombre = altCodigo
        ' The units catalog is read on every F9 press; an id not found keeps the code as the name.
        Dim unidades = ClienteApi.ObtenerCatalogoGenerico("cat_unidades_medida", False)
        Dim mm = unidades.Select($"id={baseId}")
        If mm.Length > 0 Then baseNombre = mm(0)("descripcion").ToString()
        If altId > 0 Then
            Dim oo = unidades.Select($"id={altId}")
            If oo.Length > 0 Then altNombre = oo(0)("descripcion").ToString()
        End If

        Using dlg As New SeleccionarUnidadForm(baseCodigo, baseNombre,
                                              If(altId > 0, altCodigo, ""), altNombre, factor)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Read before the row is overwritten: RecalcularPorCambioUnidad reads the new unit
            ' from the row and needs the old one to know which way to scale.
            Dim unidadAnterior = Convert.ToString(dr("Unidad"))
            If String.Equals(unidadAnterior, dlg.SelectedCodigo, StringComparison.OrdinalIgnoreCase) Then Return
            ' Se cambia la unidad sin tocar la cantidad.
            dr("Unidad") = dlg.SelectedCodigo
            ' Y el precio se ajusta al factor de conversion de la unidad elegida.
            RecalcularPorCambioUnidad(rowIndex, unidadAnterior)
            ActualizarTotal()
        End Using
    End Sub

    ''' <summary>
    ''' CopyToDataTable throws when Select leaves no rows, so the process needs at least one type
    ''' besides VS0201.
    ''' </summary>
    Private Sub CargarTipos()
        ' Todos los tipos del proceso de ventas, menos el VS0201.
        Dim tipos = ClienteApi.ObtenerTiposPorProcesoNegocio(PROCESO_NEGOCIO).Select("codigo<>'VS0201'").CopyToDataTable()
        ' DataSource is set before ValueMember, so selection events can briefly see a DataRowView
        ' as the value; TipoCambio ignores those.
        cboTipo.DataSource = tipos
        cboTipo.DisplayMember = "etiqueta"
        cboTipo.ValueMember = "codigo"
    End Sub

    Private Sub TipoCambio(sender As Object, e As EventArgs)
        ' Skips the DataRowView value seen while the combo is binding.
        If cboTipo.SelectedValue Is Nothing OrElse TypeOf cboTipo.SelectedValue Is DataRowView Then Return
        tipoActual = ClienteApi.ObtenerTipoDocumento(cboTipo.SelectedValue.ToString())
        ' Los efectos del tipo, a la vista: inventario, saldo CxC, apartado y cobro de
        ' contado. El cobro se detalla aparte (PintarCobro).
        Dim efectos As New List(Of String)()
        If tipoActual.AfectaInventario Then efectos.Add("afecta inventario")
        If tipoActual.AfectaCxCCxP AndAlso tipoActual.AfectaCaja Then efectos.Add("abre saldo CxC")
        If tipoActual.AfectaApartados Then efectos.Add("puede apartar existencia (casilla)")
        chkApartar.Visible = tipoActual.AfectaApartados
        If tipoActual.AfectaCaja Then efectos.Add("cobra de contado")
        If efectos.Count = 0 Then efectos.Add("solo informativo, sin efectos")
        efectosBase = "Este tipo: " & String.Join(", ", efectos) & "."
        lblEfectos.Text = efectosBase
        ' Jalar un documento anterior solo aplica a los tipos que no son el primero de su
        ' proceso.
        btnJalar.Visible = (tipoActual.ProcesoNegocio IsNot Nothing AndAlso tipoActual.OrdenProceso.HasValue AndAlso tipoActual.OrdenProceso.Value > 1)
        ' Cobro: un tipo con CxC y sin caja deja elegir la forma de pago; uno que se factura
        ' sin caja y sin cobro elegible queda de solo lectura.
        Dim eligeCobro = (tipoActual.AfectaCxCCxP AndAlso Not tipoActual.AfectaCaja)
        Dim soloCobro = (TipoSeFactura() AndAlso Not tipoActual.AfectaCaja AndAlso Not eligeCobro)
        ' The payment combo is reloaded only when either flag changes, so the cashier's chosen
        ' payment survives a switch between types with the same flags.
        If eligeCobro <> cobroElegibleActual OrElse soloCobro <> cobroSoloLecturaActual Then
            cobroElegibleActual = eligeCobro
            cobroSoloLecturaActual = soloCobro
            CargarFormasPago()
        End If
        lblFormaPago.Text = If(eligeCobro OrElse soloCobro, "Cobro:", lblFormaPago.Text)

        lblFormaPago.Visible = tipoActual.AfectaCaja OrElse eligeCobro OrElse soloCobro
        cboFormaPago.Visible = lblFormaPago.Visible
        ' A read-only payment keeps its single fixed option visible but locked.
        cboFormaPago.Enabled = Not soloCobro
        chkSinAfectarRepositorios.Visible = (eligeCobro AndAlso Not tipoActual.AfectaInventario)
        ' Runs after CargarFormasPago so it reads the freshly loaded options.
        PintarCobro()
        ActualizarUsoCfdi()
        ' El resaltado del grid solo se actualiza si existe la etiqueta de bajo costo
        If lblBajoCosto IsNot Nothing Then ActualizarResaltadoGrid()
        ' El texto del boton depende de si el tipo se timbra al guardar
        If btnGuardar IsNot Nothing Then btnGuardar.Text = If(TiposDocumento.SeTimbraAlGuardar(tipoActual.Codigo), "Guardar y timbrar", "Guardar documento")
    End Sub

    ' Pinta el cobro del documento en la etiqueta de efectos: a crédito abre saldo por
    ' cobrar y se timbra PPD; de contado queda pagado y se timbra PUE.
    Private Sub PintarCobro()
        ' Primero el método y la forma SAT, aunque el cobro no se muestre.
        PintarSat()
        If cobroSoloLecturaActual Then
            ' Cobro fijo: con CxC es a crédito con forma por definir (99).
            lblEfectos.Text = efectosBase & If(tipoActual IsNot Nothing AndAlso tipoActual.AfectaCxCCxP,
                " A crédito: se timbra PPD, forma de pago 99 (Por definir); la real se registra al cobrar.",
                " Este documento no cobra.")
            Return
        End If
        ' Cash-only types and types without a payment leave only the base effects; PintarSat has
        ' already run.
        If Not cobroElegibleActual Then Return
        ' No selection, a DataRowView value during binding, or id 0 all count as credit.
        Dim esCredito = (cboFormaPago.SelectedValue Is Nothing OrElse TypeOf cboFormaPago.SelectedValue Is DataRowView OrElse CInt(cboFormaPago.SelectedValue) = 0)
        ' A crédito es el id 0 o cualquier forma marcada "es_credito" en el catálogo.
        Dim esCreditoForma As Boolean = False
        Dim rvForma As DataRowView = TryCast(cboFormaPago.SelectedItem, DataRowView)
        If rvForma IsNot Nothing AndAlso rvForma.Row.Table.Columns.Contains("es_credito") AndAlso
           Not IsDBNull(rvForma("es_credito")) Then
            esCreditoForma = Convert.ToBoolean(rvForma("es_credito"))
        End If
        If esCredito OrElse esCreditoForma Then
            lblEfectos.Text = efectosBase & " " & If(esCredito, "A crédito", cboFormaPago.Text & " es de crédito") &
                ": abre saldo por cobrar; se timbra PPD, forma 99 (Por definir)."
        Else
            lblEfectos.Text = efectosBase & " De contado (" & cboFormaPago.Text & "): queda pagada, NO abre saldo por cobrar; se timbra PUE (una sola exhibición)."
        End If
    End Sub

    ' Pinta el método SAT (PUE/PPD) y la forma SAT del documento. Solo los tipos que se
    ' facturan los muestran. El candado (pintandoSat) evita repintar en bucle.
    Private Sub PintarSat()
        ' Setting SelectedIndex below raises combo events that can call back here; the flag stops
        ' that re-entry.
        If pintandoSat Then Return
        Dim seFactura As Boolean = TipoSeFactura()
        lblMetodoSat.Visible = seFactura
        cboMetodoSat.Visible = seFactura
        lblFormaSat.Visible = seFactura
        cboFormaSat.Visible = seFactura
        ' Non-invoiced types hide the SAT controls and leave their selection as it was.
        If Not seFactura Then Return
        ' La forma de pago elegida: si es una forma real (id > 0 y no de crédito), fija el
        ' método y la forma SAT.
        Dim rvForma As DataRowView = If(cboFormaPago.Visible, TryCast(cboFormaPago.SelectedItem, DataRowView), Nothing)
        Dim esCreditoForma As Boolean = rvForma IsNot Nothing AndAlso
            rvForma.Row.Table.Columns.Contains("es_credito") AndAlso Not IsDBNull(rvForma("es_credito")) AndAlso
            Convert.ToBoolean(rvForma("es_credito"))
        Dim formaVisible As Boolean = rvForma IsNot Nothing AndAlso Not IsDBNull(rvForma("id")) AndAlso
            CInt(rvForma("id")) > 0 AndAlso Not esCreditoForma
        ' La clave SAT de la forma seleccionada, recortada.
        Dim claveForma As String = ""
        If formaVisible Then
            claveForma = If(rvForma.Row.Table.Columns.Contains("clave_sat") AndAlso Not IsDBNull(rvForma("clave_sat")), rvForma("clave_sat").ToString().Trim(), "")
            ' La "99 – Por definir" no cuenta como forma real.
            If claveForma = "99" Then claveForma = ""
        End If
        ' Catálogo de formas SAT clave -> nombre, leído hasta que la lectura sale bien.
        Dim formasLeidas As Dictionary(Of String, String) = formasSat
        Dim recargado As Boolean = False
        If formasSat Is Nothing Then
            ' If the read fails, this paint uses an empty dictionary and formasSat stays Nothing,
            ' so the next paint reads it again.
            formasLeidas = New Dictionary(Of String, String)()
            Try
                Dim dt = ClienteApi.ObtenerCatalogoGenerico("cat_sat_forma_pago", False)
                If dt IsNot Nothing Then
                    For Each r As DataRow In dt.Rows
                        formasLeidas(r("clave").ToString().Trim()) = r("descripcion").ToString().Trim()
                    Next
                End If
                formasSat = formasLeidas
                recargado = True
            Catch
            End Try
        End If

        pintandoSat = True
        Try
            ' Index 0 must be PUE and index 1 PPD; MetodoSatElegido and the code below rely on
            ' that order.
            If cboMetodoSat.Items.Count <> 2 Then
                cboMetodoSat.Items.Clear()
                cboMetodoSat.Items.AddRange({"PUE - Una exhibición", "PPD - Diferido"})
            End If
            ' El combo de la forma SAT se llena con las formas reales, sin la 99.
            If recargado Then cboFormaSat.Items.Clear()
            If cboFormaSat.Items.Count = 0 Then
                ' Index 0 is the placeholder: FormaSatElegida treats index 0 as no form and
                ' PonerFormaSat searches from index 1.
                cboFormaSat.Items.Add("(elige la forma)")
                For Each par In formasLeidas.OrderBy(Function(x) x.Key)
                    If par.Key = "99" Then Continue For
                    ' Every item must start with the key followed by a space, because
                    ' FormaSatElegida splits on the first space and PonerFormaSat matches the key
                    ' plus a space.
                    cboFormaSat.Items.Add(If(par.Value.StartsWith(par.Key), par.Value, par.Key & " - " & par.Value))
                Next
            End If
            ' Si la forma real no esta en la lista, se suma al combo.
            If claveForma <> "" AndAlso Not cboFormaSat.Items.Cast(Of Object)().Any(Function(it) it.ToString().StartsWith(claveForma & " ")) Then
                Dim nombreForma As String = Nothing
                cboFormaSat.Items.Add(claveForma & " - " & If(formasLeidas.TryGetValue(claveForma, nombreForma), nombreForma, "Forma del cobro"))
            End If
            ' Con forma real: PUE y su forma, y se olvida la elección a mano. Sin ella, PPD
            ' por defecto mientras el cajero no haya elegido a mano.
            If formaVisible Then
                ' A real payment form overrides any manual SAT choice and clears the manual flag.
                satElegidoAMano = False
                cboMetodoSat.SelectedIndex = 0
                PonerFormaSat(claveForma)
            ElseIf Not satElegidoAMano Then
                ' Without a real form, PPD is the default until the cashier picks by hand.
                cboMetodoSat.SelectedIndex = 1
            End If
            ' An index of -1 left over from the first fill falls back to PPD.
            If cboMetodoSat.SelectedIndex < 0 Then cboMetodoSat.SelectedIndex = 1
            Dim ppd As Boolean = cboMetodoSat.SelectedIndex = 1
            ' PPD no lleva forma en el combo (se timbra con 99).
            If ppd Then
                cboFormaSat.SelectedIndex = -1
                cboFormaSat.Text = ""
            End If
            ' PUE sin forma elegida: queda en el comodín.
            If Not ppd AndAlso cboFormaSat.SelectedIndex < 0 Then
                cboFormaSat.SelectedIndex = 0
            End If
            ' Con forma real el método queda fijo.
            cboMetodoSat.Enabled = Not formaVisible
            ' The SAT form is editable only under PUE, and only when no real form fixed it; a real
            ' form whose SAT key is empty or 99 leaves it editable.
            cboFormaSat.Enabled = Not ppd AndAlso (Not formaVisible OrElse claveForma = "")
        Finally
            pintandoSat = False
        End Try
    End Sub

    ' Pone el combo de la forma SAT en la opcion de la clave SAT pedida; sin clave lo
    ' deja en el comodin.
    Private Sub PonerFormaSat(clave As String)
        ' Starts at the placeholder, so an unknown key leaves no earlier form selected.
        cboFormaSat.SelectedIndex = 0
        If clave = "" Then Return
        For i As Integer = 1 To cboFormaSat.Items.Count - 1
            If cboFormaSat.Items(i).ToString().StartsWith(clave & " ") Then
                cboFormaSat.SelectedIndex = i
                Return
            End If
        Next
    End Sub
#End Region

#Region "ClienteYUbicacion"
    ' El método SAT elegido (PUE o PPD; vacío si no se muestra) y la forma SAT: PPD va a
    ' la "99 – Por definir"; PUE da la forma elegida en el combo.
    Private ReadOnly Property MetodoSatElegido As String
        Get
            If Not cboMetodoSat.Visible Then Return ""
            ' Any index other than 0, including -1, reads as PPD.
            Return If(cboMetodoSat.SelectedIndex = 0, "PUE", "PPD")
        End Get
    End Property
    Private ReadOnly Property FormaSatElegida As String
        Get
            If MetodoSatElegido = "PPD" Then Return "99"   ' el crédito, sin definir
            If cboFormaSat.SelectedIndex <= 0 Then Return ""
            ' Takes the text before the first space, the key: "K - Name" gives "K".
            Return cboFormaSat.SelectedItem.ToString().Split(" "c)(0).Trim()
        End Get
    End Property

    ' Solo los tipos de venta que se timbran: los de naturaleza CARGO o los que requieren
    ' un documento de referencia.
    Private Function TipoSeFactura() As Boolean
        If tipoActual Is Nothing Then Return False
        Return String.Equals(tipoActual.Genero, "VENTA", StringComparison.OrdinalIgnoreCase) AndAlso
            (String.Equals(tipoActual.Naturaleza, "CARGO", StringComparison.OrdinalIgnoreCase) OrElse
             tipoActual.RequiereDocumentoReferencia)
    End Function

    ' Id del cliente elegido; Nothing si no hay o es "Publico en general" (0).
    Private Function ClienteSeleccionadoId() As Integer?
        If cboCliente.SelectedValue Is Nothing OrElse TypeOf cboCliente.SelectedValue Is DataRowView Then Return Nothing
        Dim id = CInt(cboCliente.SelectedValue)
        ' Id 0 is the general-public row added by CargarClientes; it gets no CFDI use.
        Return If(id > 0, CType(id, Integer?), Nothing)
    End Function

    ' Uso CFDI visible solo en un tipo que se timbra y con un cliente real. Sin uso elegido
    ' a mano, muestra el de la ficha del cliente.
    Private Sub ActualizarUsoCfdi()
        Dim idCliente = ClienteSeleccionadoId()
        Dim mostrar As Boolean = TipoSeFactura() AndAlso idCliente.HasValue
        If lblUsoCfdi IsNot Nothing Then lblUsoCfdi.Visible = mostrar
        txtUsoCfdi.Visible = mostrar
        If btnUsoCfdi IsNot Nothing Then btnUsoCfdi.Visible = mostrar
        ' In Visual Basic, a Nothing string equals "", so an unset manual choice counts as none
        ' here; a manual choice keeps its text.
        If mostrar AndAlso usoCfdiElegido = "" Then
            txtUsoCfdi.Text = "(sin uso en la ficha del cliente)"
            Try
                For Each r As DataRow In ClienteApi.ObtenerUsosCfdi(idCliente).Rows
                    If Not r.IsNull("del_cliente") AndAlso Convert.ToBoolean(r("del_cliente")) Then
                        txtUsoCfdi.Text = r("clave").ToString() & " - " & r("descripcion").ToString() & " (el del cliente)"
                        Exit For
                    End If
                Next
            Catch ex As Exception
                ' A failed read is shown in the box instead of stopping the type or client change.
                txtUsoCfdi.Text = "(no se pudo leer: " & ex.Message & ")"
            End Try
        End If
    End Sub

    ' Elige a mano el uso CFDI del documento en la ventana de búsqueda.
    Private Sub ElegirUsoCfdi()
        Dim idCliente = ClienteSeleccionadoId()
        If Not idCliente.HasValue OrElse Not txtUsoCfdi.Visible Then Return
        Using dlg As New BuscarUsoCfdiForm(idCliente, usoCfdiElegido, "")
            ' An empty key is treated like a cancel and keeps the previous choice.
            If dlg.ShowDialog(Me) <> DialogResult.OK OrElse dlg.SelectedClave = "" Then Return
            usoCfdiElegido = dlg.SelectedClave
            txtUsoCfdi.Text = dlg.SelectedClave & " - " & dlg.SelectedDescripcion
        End Using
    End Sub

    ' Clientes: "Publico en general" primero (lista 1); los demas por nombre.
    Private Sub CargarClientes()
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        dt.Columns.Add("lista_precio_id", GetType(Integer))
        ' Row id 0 goes in before the sorted rows, so it always heads the list.
        dt.Rows.Add(0, "Publico en general", 1)
        For Each r As DataRow In ClienteApi.ObtenerCatalogoGenerico("cat_clientes", True).Select("", "nombre")
            ' DirectCast to Object gives both If branches the same type. A null list becomes 1, so
            ' ObtenerListaPrecioActual never converts DBNull.
            dt.Rows.Add(r("id"), r("nombre"), If(IsDBNull(r("lista_precio_id")), DirectCast(1, Object), r("lista_precio_id")))
        Next
        cboCliente.DataSource = dt
        cboCliente.DisplayMember = "nombre"
        cboCliente.ValueMember = "id"
    End Sub

    ' Lista de precio del cliente seleccionado (1 por default, "Publico general").
    Private Function ObtenerListaPrecioActual() As Integer
        Dim fila = TryCast(cboCliente.SelectedItem, DataRowView)
        ' With no selection, list 1 is used.
        If fila Is Nothing Then Return 1
        Return Convert.ToInt32(fila("lista_precio_id"))
    End Function
#End Region

#Region "ControlesLinea"
    Private Sub CargarAlmacenes()
        ' Almacenes por orden (si el catalogo lo trae) y nombre; solo quedan los permitidos
        ' al usuario.
        Dim tab = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        ' Sorts by orden only when the catalog has that column.
        Dim lin = tab.Select("", If(tab.Columns.Contains("orden"), "orden, nombre", "nombre"))
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Object))
        dt.Columns.Add("etiqueta", GetType(String))
        For Each r As DataRow In lin
            Dim fila = dt.NewRow()
            fila("id") = r("id")
            fila("etiqueta") = String.Format("{0} ({1})", r("nombre"), r("codigo"))
            dt.Rows.Add(fila)
        Next
        ' Filters after the labels are built; the check is on the "id" column.
        dt = Sesion.FiltrarAlmacenesPermitidos(dt, "id")
        cboAlmacen.DataSource = dt
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
    End Sub

    Private Sub CargarMonedas()
        ' The base currency comes first, so it is the initial selection.
        Dim lin = ClienteApi.ObtenerCatalogoGenerico("sis_monedas", True).Select("", "es_base DESC, codigo")
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Object))
        dt.Columns.Add("etiqueta", GetType(String))
        For Each r As DataRow In lin
            Dim fila = dt.NewRow()
            fila("id") = r("id")
            fila("etiqueta") = String.Format("{0} - {1}", r("codigo"), r("nombre"))
            dt.Rows.Add(fila)
        Next
        cboMoneda.DataSource = dt
        cboMoneda.DisplayMember = "etiqueta"
        cboMoneda.ValueMember = "id"
    End Sub

    ' Formas de pago con su etiqueta SAT ("Efectivo · PUE", "A crédito · PPD"), en el orden
    ' del catálogo. Con cobro elegible, "A crédito" (id 0) va al frente y las formas de
    ' crédito del catálogo (es_credito) se quitan. Con cobro de solo lectura queda una sola
    ' opción fija.
    Private Sub CargarFormasPago()
        Dim dt = ClienteApi.ObtenerCatalogoGenerico("cat_formas_pago", True)
        ' Rows are removed and a column is added below; the copy keeps those changes off the
        ' returned table, and a reload does not hit an etiqueta_sat column that already exists.
        If dt IsNot Nothing Then dt = dt.Copy() ' copia: el catálogo puede venir de un cache compartido

        If cobroSoloLecturaActual Then
            ' Cobro fijo: una sola opción.
            dt = New DataTable()
            dt.Columns.Add("id", GetType(Integer))
            dt.Columns.Add("nombre", GetType(String))
            dt.Rows.Add(0, If(tipoActual IsNot Nothing AndAlso tipoActual.AfectaCxCCxP,
                "A crédito · PPD", "Sin cobro en este documento"))
            cboFormaPago.DataSource = dt
            cboFormaPago.DisplayMember = "nombre"
            cboFormaPago.ValueMember = "id"
            Return
        End If

        If cobroElegibleActual AndAlso dt IsNot Nothing Then
            If dt.Columns.Contains("es_credito") Then
                ' Select returns an array, so removing rows while looping over it is allowed.
                For Each cr As DataRow In dt.Select("es_credito = true")
                    dt.Rows.Remove(cr)
                Next
            End If
            Dim drCredito = dt.NewRow()
            drCredito("id") = 0
            drCredito("nombre") = "A crédito"
            ' Id 0 at position 0 makes credit the initial selection.
            dt.Rows.InsertAt(drCredito, 0)
        End If

        If dt IsNot Nothing Then
            dt.Columns.Add("etiqueta_sat", GetType(String))
            Dim tieneCredito As Boolean = dt.Columns.Contains("es_credito")
            For Each r As DataRow In dt.Rows
                ' SAT: las de crédito (y el id 0) van a PPD; las demás a PUE.
                Dim esCredito As Boolean = (Not IsDBNull(r("id")) AndAlso Convert.ToInt32(r("id")) = 0) OrElse
                                           (tieneCredito AndAlso Not IsDBNull(r("es_credito")) AndAlso Convert.ToBoolean(r("es_credito")))
                r("etiqueta_sat") = CStr(r("nombre")) & If(esCredito, " · PPD", " · PUE")
            Next
        End If
        ' A null catalog leaves the combo with no source.
        cboFormaPago.DataSource = dt
        cboFormaPago.DisplayMember = "etiqueta_sat"
        cboFormaPago.ValueMember = "id"
    End Sub
#End Region

End Class
