Imports System.Data.OleDb
Imports Microsoft.Data.Sqlite
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text.Json


Partial Public Class DocumentoVentaForm
    Inherits Form

#Region "Campos"

    ' Modo de margen para pintar el grid. Se lee al cargar, solo si el cajero
    ' puede ver el costo.
    ' Folio de la ficha de autorizacion si se autorizo vender abajo del costo.
#End Region


#Region "Grid"

    Private Sub InicializarGrid()
        Dim dt As New DataTable

        dt.Columns.Add("ArticuloId", GetType(Integer))
        dt.Columns.Add("Codigo", GetType(String))
        dt.Columns.Add("Descripcion", GetType(String))
        dt.Columns.Add("Cantidad", GetType(Decimal))
        dt.Columns.Add("Precio", GetType(Decimal))
        dt.Columns.Add("Unidad", GetType(String))
        dt.Columns.Add("UnidadBaseId", GetType(Integer))
        dt.Columns.Add("UnidadBaseCodigo", GetType(String))
        dt.Columns.Add("UnidadAltId", GetType(Integer))
        dt.Columns.Add("UnidadAltCodigo", GetType(String))
        dt.Columns.Add("FactorConversion", GetType(Decimal))
        dt.Columns.Add("DescuentoPct", GetType(Decimal))
        dt.Columns.Add("Impuesto", GetType(Decimal))
        dt.Columns.Add("Impuesto2", GetType(Decimal))
        dt.Columns.Add("Importe", GetType(Decimal))
        dt.Columns.Add("DetalleReferenciaId", GetType(Long))
        dt.Columns.Add("Desglose", GetType(Object))
        dt.Columns.Add("PrecioLista", GetType(Decimal))
        dt.Columns.Add("CostoPromedio", GetType(Decimal))
        dt.Columns.Add("Impuesto3", GetType(Decimal))
        dt.Columns.Add("Impuesto4", GetType(Decimal))
        dt.Columns.Add("Impuesto5", GetType(Decimal))
        dt.Columns.Add("KitArticuloId", GetType(Integer))
        dt.Columns.Add("KitGrupo", GetType(Integer))
        dt.Columns.Add("KitDescuento", GetType(Decimal))
        dt.Columns.Add("PromocionId", GetType(Integer))
        dt.Columns.Add("PromocionTomado", GetType(Decimal))
        dt.Columns.Add("PromocionDescuento", GetType(Decimal))
        dt.Columns.Add("Margen", GetType(Decimal))
        dt.Columns.Add("Observaciones", GetType(String))

        ' Grid columns are generated from the DataTable only once it is bound, so hiding and
        ' configuring them has to come after this line.
        grid.DataSource = dt

        ' Estos IDs no se muestran pero necesitamos conservarlos. KitGrupo y las tres
        ' columnas de promocion tambien son internas.
        For Each col In {"ArticuloId", "UnidadBaseId", "UnidadBaseCodigo", "UnidadAltId", "UnidadAltCodigo", "FactorConversion", "DetalleReferenciaId", "Desglose", "PrecioLista", "KitArticuloId", "KitGrupo", "KitDescuento", "PromocionId", "PromocionTomado", "PromocionDescuento"}
            If grid.Columns.Contains(col) Then grid.Columns(col).Visible = False
        Next

        ' Configurar anchos y headers
        ConfigurarColumna("Codigo", "Codigo", 90, True)
        ConfigurarColumna("Descripcion", "Descripcion", 220, True)
        ConfigurarColumna("Cantidad", "Cantidad", 75, False)
        ConfigurarColumna("Precio", "Precio", 85, False)
        ConfigurarColumna("Unidad", "Unidad", 65, True)

        ' Unidad editable en el grid: cambia entre la unidad base y la alterna
        ' del articulo.
        UnidadEnGrid.Vincular(grid, AddressOf AbrirSelectorUnidad, "Unidad", "UnidadBaseCodigo", "UnidadAltCodigo", "FactorConversion", "", Nothing)
        ConfigurarColumna("DescuentoPct", "Desc. %", 65, True)
        ConfigurarColumna("Impuesto", "IVA", 75, True)
        ConfigurarColumna("Impuesto2", "IEPS", 75, True)
        ConfigurarColumna("Impuesto3", "Imp.3", 75, True)
        ConfigurarColumna("Impuesto4", "Imp.4", 75, True)
        ConfigurarColumna("Impuesto5", "Imp.5", 75, True)
        ConfigurarColumna("Importe", "Importe", 95, True)
        ConfigurarColumna("CostoPromedio", "Costo", 85, True)
        ConfigurarColumna("Margen", "Margen %", 80, True)
        ConfigurarColumna("Observaciones", "Observaciones", 180, True)

        ' Costo y Margen alineados a la derecha y con el formato numerico del grid.
        For Each colNum In {"CostoPromedio", "Margen"}
            grid.Columns(colNum).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            grid.Columns(colNum).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
        Next
        AplicarVisibilidadCosto()
        ' This runs after ConfigurarColumna because that method sets headers but never Visible, so
        ' the company configuration has the last word on both.
        AplicarConfiguracionImpuestosEmpresa()
    End Sub

    ' La visibilidad de las columnas de impuestos se decide desde la
    ' configuracion de impuestos de la empresa (nombre + activo por slot 1..5).
    ' Si el slot trae nombre, la columna se renombra; se muestra solo si el
    ' slot esta activo.
    Private Sub AplicarConfiguracionImpuestosEmpresa()
        Dim columnasGrid = {"Impuesto", "Impuesto2", "Impuesto3", "Impuesto4", "Impuesto5"}
        Dim tabla = ClienteApi.ObtenerConfiguracionImpuestosEmpresaArticulos(Sesion.EmpresaActivaId)

        For Each fila As DataRow In tabla.Rows
            Dim slot = Convert.ToInt32(fila("slot"))
            ' Slots outside 1..5 are skipped. Slot 3, for example, maps to columnasGrid(2), which
            ' is "Impuesto3".
            If slot < 1 OrElse slot > 5 Then Continue For
            Dim nombre = fila("nombre").ToString()
            Dim activo = Convert.ToBoolean(fila("activo"))
            Dim columnaId = columnasGrid(slot - 1)

            If Not grid.Columns.Contains(columnaId) Then Continue For

            ' A blank name keeps the header set earlier ("IVA", "IEPS", "Imp.3"...).
            If Not String.IsNullOrWhiteSpace(nombre) Then
                grid.Columns(columnaId).HeaderText = nombre
            End If
            ' A tax column whose slot is missing from the table keeps its default visibility,
            ' because only rows that are present change it.
            grid.Columns(columnaId).Visible = activo
        Next
    End Sub

    ' Costo y Margen solo se ven si el cajero tiene el permiso "posVerCosto".
    ' Con el permiso se lee tambien el modo de margen.
    Private Sub AplicarVisibilidadCosto()
        Dim puede = Sesion.TienePermiso("posVerCosto")
        grid.Columns("CostoPromedio").Visible = puede
        grid.Columns("Margen").Visible = puede
        ' Without the permission, modoMargen is not read and keeps whatever value it had.
        If puede Then modoMargen = ClienteApi.ObtenerModoMargen()
    End Sub
#End Region


#Region "Observaciones de partida"

    ' Espejo del campo Observaciones que ya tiene el grid. Una vez que el cajero
    ' escoge una fila, el box se llena con lo que tenga escrito esa partida y al
    ' tipear se reescribe la fila.
    Private Sub PintarObsPartida()
        Dim drv = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
        ' The flag makes ObsPartidaCambio ignore the Text change made below, so painting never
        ' writes back into the row. Finally clears it even if painting throws.
        pintandoObsPartida = True
        Try
            ' A row without ArticuloId, such as an empty row, has no line to attach a note to, so
            ' the box is disabled.
            If drv Is Nothing OrElse IsDBNull(drv.Row("ArticuloId")) Then
                txtObsPartida.Text = ""
                txtObsPartida.Enabled = False
                lblObsPartida.Text = "Observaciones de la partida (selecciona un renglón)"
            Else
                txtObsPartida.Enabled = True
                txtObsPartida.Text = If(IsDBNull(drv.Row("Observaciones")), "", CStr(drv.Row("Observaciones")))
                lblObsPartida.Text = "Observaciones de la partida " & (grid.CurrentRow.Index + 1) & ": " & CStr(drv.Row("Codigo"))
            End If
        Finally
            pintandoObsPartida = False
        End Try
    End Sub

    Private Sub ObsPartidaCambio(sender As Object, e As EventArgs)
        If pintandoObsPartida OrElse grid.CurrentRow Is Nothing Then Return
        Dim drv = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If drv Is Nothing Then Return
        ' Whitespace-only text is stored as DBNull. Any other text is stored untrimmed.
        drv.Row("Observaciones") = If(txtObsPartida.Text.Trim() <> "", CObj(txtObsPartida.Text), DBNull.Value)
    End Sub
#End Region


    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer, soloLectura As Boolean)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
            grid.Columns(nombre).ReadOnly = soloLectura
        End If
    End Sub

#Region "Edicion en el grid"

    ' Los renglones de un paquete no se editan: su precio ya trae repartido
    ' el descuento del paquete.
    Private Sub GridCellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs)
        ' RowIndex -1 is the header row.
        If e.RowIndex < 0 Then Return
        Dim drv = TryCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If drv IsNot Nothing AndAlso EsFilaDeKit(drv.Row) Then
            e.Cancel = True
            MessageBox.Show("Este renglon viene de un paquete y su precio ya trae repartido el descuento del paquete." & Environment.NewLine & Environment.NewLine &
                            "Para cambiarlo, quita el paquete y vuelve a agregarlo con la cantidad que necesites.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub GridCellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        ' Only a quantity edit reprices the line. The total is refreshed after any edit.
        If e.RowIndex >= 0 AndAlso grid.Columns(e.ColumnIndex).Name = "Cantidad" Then
            Dim dt = TryCast(grid.DataSource, DataTable)
            ' The new-row placeholder has no DataRow behind it, so it is skipped.
            Dim drvEditada = TryCast(grid.Rows(e.RowIndex).DataBoundItem, DataRowView)
            If dt IsNot Nothing AndAlso drvEditada IsNot Nothing AndAlso Not grid.Rows(e.RowIndex).IsNewRow Then
                RecalcularPrecioPorCantidad(drvEditada.Row)
            End If
        End If
        ActualizarTotal()
    End Sub

    ' Al cambiar la cantidad se vuelve a pedir el precio de venta por la
    ' cantidad en unidad base; si la partida va en la unidad alterna, el
    ' precio se convierte con el factor.
    Private Sub RecalcularPrecioPorCantidad(fila As DataRow)
        ' A pulled row keeps the price of its source document.
        If fila.IsNull("ArticuloId") OrElse EsFilaJalada(fila) Then Return
        Dim articuloId = CInt(fila("ArticuloId"))
        Dim cantidad = ConvertirDecimal(fila("Cantidad"))
        ' A zero or negative quantity leaves the current price untouched.
        If cantidad <= 0 Then Return

        Dim factor = ConvertirDecimal(fila("FactorConversion"))
        ' A missing or non-positive factor is treated as 1, which prices the line as if it were in
        ' the base unit.
        If factor <= 0 Then factor = 1
        ' Convert.ToString turns DBNull into "", so a row whose Unidad and UnidadAltCodigo are
        ' both empty also counts as alternate here.
        Dim esAlterna = String.Equals(Convert.ToString(fila("Unidad")), Convert.ToString(fila("UnidadAltCodigo")), StringComparison.OrdinalIgnoreCase)
        Dim cantidadBase = If(esAlterna, cantidad * factor, cantidad)
        Dim precioBase = ClienteApi.ObtenerPrecioVenta(articuloId, Sesion.SucursalPrincipalID, ObtenerListaPrecioActual(), cantidadBase)
        ' Example: factor 12, quantity 2 in the alternate unit. The price is asked for 24 base
        ' units; a base price of 10.5 becomes 126.0000, rounded to 4 decimals.
        Dim precio = If(esAlterna, Math.Round(precioBase * factor, 4), precioBase)
        fila("Precio") = precio
        ' PrecioLista is overwritten too, so after a quantity change the list price equals the
        ' recalculated price and any manual price on the line is replaced.
        fila("PrecioLista") = precio
    End Sub

    Private Sub GridEditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        Dim txt = TryCast(e.Control, TextBox)
        If txt Is Nothing Then Return
        ' The editing TextBox is reused across cells, so the handler is removed first. Without
        ' this it would pile up and stay attached when editing non-numeric columns.
        RemoveHandler txt.KeyPress, AddressOf GridEditingKeyPressNumerico
        Dim columna = grid.CurrentCell?.OwningColumn?.Name
        If columna = "Cantidad" OrElse columna = "Precio" Then
            AddHandler txt.KeyPress, AddressOf GridEditingKeyPressNumerico
        End If
    End Sub

    ' Solo digitos y un punto decimal.
    Private Sub GridEditingKeyPressNumerico(sender As Object, e As KeyPressEventArgs)
        ' Control keys such as backspace pass. Letters, the minus sign and any second "." are
        ' rejected.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then
            Dim txt = DirectCast(sender, TextBox)
            If e.KeyChar <> "."c OrElse txt.Text.Contains(".") Then
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub GridDataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Invalid values are dropped without an exception dialog, and the cell keeps its previous
        ' value.
        e.ThrowException = False
        e.Cancel = True
    End Sub
#End Region

#Region "Aviso de precio abajo del costo"

    ' Recolecta las filas del grid, calcula por renglon si el precio que llevan
    ' quedo abajo de lo que cuesta la mercancia y lo pinta; el aviso suma la
    ' linea de cada renglon. Nunca se le impide al cajero cobrar.
    Private Sub ActualizarResaltadoGrid()
        Dim drs As New List(Of DataGridViewRow)
        For Each r As DataGridViewRow In grid.Rows
            If Not r.IsNewRow AndAlso TypeOf r.DataBoundItem Is DataRowView Then drs.Add(r)
        Next

        ' drs and filas share the same index i. The candado and bajoCosto results are also read by
        ' position, so all of them must stay in this order.
        Dim filas = drs.Select(Function(r) DirectCast(r.DataBoundItem, DataRowView).Row).ToList()
        ' Candado: pinta de ambar el renglon cuyo articulo entro sin traer el
        ' precio de la lista del cliente, para que el cajero lo vea y lo ajuste
        ' antes de cobrar. No bloquea: el calculo vive en el servidor.
        Dim candado = EvaluarCandadoPrecio(filas)
        Dim bajoCosto = EvaluarBajoCosto(filas)
        ' Faltantes que bloquean el timbrado. Los del cliente no caben en el grid:
        ' se listan arriba y los del articulo se pintan renglon por renglon.
        Dim faltantes = EvaluarFaltantesFiscales(filas)
        ' Renglones cuyo articulo cambio de precio de lista desde que se emitio el
        ' documento: se marcan azules y se explica en el tooltip.
        Dim detallesBajoCosto As New List(Of String)
        For i = 0 To drs.Count - 1
            ' Paint order matters because each later rule overwrites color and tooltip: amber for
            ' the price lock, then blue for a changed price, then the fiscal-missing color, and
            ' below-cost last.
            drs(i).DefaultCellStyle.BackColor = If(candado(i), Color.FromArgb(255, 235, 160), grid.DefaultCellStyle.BackColor)
            drs(i).DefaultCellStyle.ForeColor = grid.DefaultCellStyle.ForeColor
            ' Tooltips are cleared on every pass so a warning does not survive after its cause is
            ' gone.
            For Each celda As DataGridViewCell In drs(i).Cells
                celda.ToolTipText = ""
            Next

            Dim cambio = PartidaCambiadaDeFila(filas(i))
            If cambio IsNot Nothing Then
                drs(i).DefaultCellStyle.BackColor = Color.FromArgb(205, 228, 255)
                Dim aviso = "El precio de lista cambio desde que se emitio el documento." & Environment.NewLine &
                            "En el documento: " & FormatoPos.Moneda(cambio.PrecioDocumento) & Environment.NewLine &
                            If(cambio.SinPrecioHoy, "Hoy: sin precio en la lista del cliente", "Hoy: " & FormatoPos.Moneda(cambio.PrecioHoy))
                For Each celda As DataGridViewCell In drs(i).Cells
                    celda.ToolTipText = aviso
                Next
            End If

            Dim faltaArticulo As String = Nothing
            If faltantes IsNot Nothing AndAlso Not IsDBNull(filas(i)("ArticuloId")) AndAlso faltantes.Articulos.TryGetValue(CInt(filas(i)("ArticuloId")), faltaArticulo) Then
                drs(i).DefaultCellStyle.BackColor = AvisoBajoCosto.ColorFondo
                drs(i).DefaultCellStyle.ForeColor = AvisoBajoCosto.ColorTexto
                For Each celda As DataGridViewCell In drs(i).Cells
                    celda.ToolTipText = "Sin " & faltaArticulo & ": no se puede timbrar. Completalo en Articulos."
                Next
            End If

            ' The index is bounds-checked against Renglones because the server result may be
            ' shorter. Promotion rows are never flagged as below cost.
            If bajoCosto IsNot Nothing AndAlso bajoCosto.Aplica AndAlso Not EsFilaDePromocion(filas(i)) AndAlso i < bajoCosto.Renglones.Count AndAlso bajoCosto.Renglones(i).BajoCosto Then
                Dim linea = AvisoBajoCosto.Linea(filas(i)("Descripcion").ToString(), bajoCosto.Renglones(i))
                AvisoBajoCosto.PintarFila(drs(i), linea)
                detallesBajoCosto.Add(linea)
            End If
        Next
        AvisoBajoCosto.Mostrar(lblBajoCosto, detallesBajoCosto)
        PintarFaltaFiscal(faltantes)
    End Sub

    ' Calcula los faltantes fiscales del documento. Solo aplica a los tipos que
    ' se facturan; en los demas no hay nada que timbrar.
    Private Function EvaluarFaltantesFiscales(filas As List(Of DataRow)) As FacturacionElectronicaPos.FaltantesFiscalesDTO
        If Not TipoSeFactura() Then Return Nothing

        ' With no client, the id is 0 and only articles are checked.
        Dim clienteId = ClienteSeleccionadoId().GetValueOrDefault()
        Dim articulosIds = filas.Where(Function(f) Not IsDBNull(f("ArticuloId"))).Select(Function(f) CInt(f("ArticuloId"))).ToList()
        ' Todavia sin cliente ni articulos no hay nada que evaluar.
        If clienteId <= 0 AndAlso articulosIds.Count = 0 Then Return Nothing

        Try
            Return ClienteApi.ObtenerFaltantesFiscales(clienteId, articulosIds)
        Catch
            ' Any failure returns Nothing, which hides the fiscal label and paints no row as
            ' missing data.
            Return Nothing
        End Try
    End Function

    ' Arriba del grid avisa los faltantes del cliente (no pertenecen a un renglon)
    ' y cuantos articulos no tienen clave SAT; esos ya van pintados en el grid.
    Private Sub PintarFaltaFiscal(f As FacturacionElectronicaPos.FaltantesFiscalesDTO)
        Dim faltan As New List(Of String)
        If f IsNot Nothing AndAlso f.Cliente.Count > 0 Then faltan.Add("al cliente: " & String.Join(", ", f.Cliente))
        If f IsNot Nothing AndAlso f.Articulos.Count > 0 Then faltan.Add(f.Articulos.Count & " articulo(s) sin clave SAT (en rojo)")

        lblFaltaFiscal.Text = If(faltan.Count = 0, "", "  Para timbrar falta " & String.Join("; ", faltan))
        lblFaltaFiscal.Visible = faltan.Count > 0
    End Sub

    ' Pasa las partidas al motor del Core, que decide que renglon vende abajo
    ' del costo. Se evalua contra la sucursal principal y, si hay uno, con el
    ' cliente seleccionado.
    Private Function EvaluarBajoCosto(filas As List(Of DataRow)) As EvaluacionBajoCostoDTO
        If filas.Count = 0 Then Return Nothing

        Try
            Dim sucursalRef = Sesion.SucursalPrincipalID
            Dim renglones = filas.Select(Function(f) New RenglonBajoCostoDTO With {
                        .ArticuloId = If(IsDBNull(f("ArticuloId")), 0, CInt(f("ArticuloId"))),
                        .UnidadId = UnidadIdDeFila(f),
                        .Precio = PrecioEfectivo(f)}).ToList()
            ' During binding SelectedValue can be a DataRowView rather than an id. That case and
            ' an id of 0 are both sent as no client.
            Dim clienteIdActual As Integer? = If(cboCliente.SelectedValue IsNot Nothing AndAlso
                                      Not TypeOf cboCliente.SelectedValue Is DataRowView AndAlso
                                      CInt(cboCliente.SelectedValue) <> 0, CType(CInt(cboCliente.SelectedValue), Integer?), Nothing)
            Return ClienteApi.EvaluarBajoCosto(sucursalRef, renglones, clienteIdActual)
        Catch
            ' On failure this returns Nothing. The grid then paints nothing as below cost, and
            ' ValidarVentaBajoCosto lets the save continue.
            Return Nothing
        End Try
    End Function

    ' Al guardar, revisa si algun renglon va a vender abajo de lo que cuesta la
    ' mercancia. Solo aplica a tipos que afectan inventario. Los renglones de
    ' promocion quedan excluidos. Si hay renglones abajo del costo se pide una
    ' autorizacion en lugar de bloquear duro.
    Private Function ValidarVentaBajoCosto(dt As DataTable) As Boolean
        ' Cleared on every validation so a previous authorization folio is not carried into a new
        ' save.
        fichaBajoCosto = Nothing
        If tipoActual Is Nothing OrElse Not tipoActual.AfectaInventario Then Return True

        ' Promotion rows are removed first, so every index from here on is a position in filas,
        ' not in dt.Rows.
        Dim filas = dt.Rows.Cast(Of DataRow)().
            Where(Function(f) Not EsFilaDePromocion(f)).ToList()
        Dim eval = EvaluarBajoCosto(filas)
        If eval Is Nothing OrElse Not eval.Aplica Then Return True

        Dim idxBajoCosto = Enumerable.Range(0, filas.Count).
            Where(Function(i) i < eval.Renglones.Count AndAlso eval.Renglones(i).BajoCosto).ToList()
        If idxBajoCosto.Count = 0 Then Return True

        Dim contexto = AvisoBajoCosto.Contexto(idxBajoCosto.
            Select(Function(i) (filas(i)("Descripcion").ToString(), eval.Renglones(i))).ToList())
        ' A refused authorization cancels the save. A granted one keeps the folio in
        ' fichaBajoCosto.
        Dim res = MotorAutorizacionesPos.SolicitarAutorizacion(True, "VENTA_BAJO_COSTO", contexto,
                    tipoActual.Id, tipoActual.Codigo, Nothing, Nothing, Nothing, Nothing, "VENTA_BAJO_COSTO", Sesion.SucursalPrincipalID, False)
        If Not res.Autorizado Then
            MessageBox.Show("No se autorizo vender abajo del costo." & Environment.NewLine &
                            "Quita esos renglones, cambia su precio o vuelve a pedir la autorizacion.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        fichaBajoCosto = res.Ficha
        Return True
    End Function
#End Region

#Region "Candado a precios abiertos"

    ' Si el articulo entro sin traer el precio de la lista del cliente, el
    ' renglon queda resaltado como aviso, sin bloquear, para que lo ajuste
    ' antes de cobrar. El calculo vive en el servidor.
    Private Function EvaluarCandadoPrecio(filas As List(Of DataRow)) As List(Of Boolean)
        ' With no rows, this returns an empty list without calling the server.
        If filas.Count = 0 Then Return New List(Of Boolean)
        Return ClienteApi.EvaluarCambiosPrecio(filas.Select(Function(f)
            Dim esKit = EsFilaDeKit(f)
            Dim esJalada = EsFilaJalada(f)
            Return New RenglonPrecioDTO With {
                .ArticuloId = If(IsDBNull(f("ArticuloId")), 0, CInt(f("ArticuloId"))),
                .UnidadId = UnidadIdDeFila(f),
                .PrecioLista = If(esKit OrElse esJalada, PrecioEfectivo(f), ConvertirDecimal(f("PrecioLista"))),
                .PrecioVenta = If(esKit OrElse esJalada, PrecioEfectivo(f), ConvertirDecimal(f("Precio")))}
        End Function).ToList())
    End Function

#End Region

    ''' <summary>
    ''' Returns the alternate unit id only when the row's unit matches UnidadAltCodigo and that id
    ''' is positive. Otherwise it returns the base unit id, or Nothing when the base id is DBNull.
    ''' </summary>
    Private Shared Function UnidadIdDeFila(fila As DataRow) As Integer?
        ' La alterna cuando la unidad del renglon coincide con UnidadAltCodigo;
        ' si no, la base.
        If String.Equals(Convert.ToString(fila("Unidad")), Convert.ToString(fila("UnidadAltCodigo")), StringComparison.OrdinalIgnoreCase) Then
            Dim altId = If(IsDBNull(fila("UnidadAltId")), 0, CInt(fila("UnidadAltId")))
            If altId > 0 Then Return altId
        End If
        Return If(IsDBNull(fila("UnidadBaseId")), CType(Nothing, Integer?), CInt(fila("UnidadBaseId")))
    End Function

End Class
