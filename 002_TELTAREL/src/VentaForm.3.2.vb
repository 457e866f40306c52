' Handles the customer, dispatcher ("surtidor") and article-search side of the sale form, and the
' two register mode toggles. The selected DataRowView of cboCliente is the source for the customer
' id, the price list and the credit label. ClienteCambio clears infoClienteActual and
' listaPrecioClienteVigente before reloading them, so nothing carries over from the previous
' customer. cajaPideSurtidor, set by AplicarVisibilidadSurtidor, decides whether any dispatcher
' counts as chosen. Searches read almacenPredeterminadoId, so CargarAlmacenPredeterminado must run
' before the first search. Search results are copied into productosFiltrados and shown from page
' 0.
Partial Public Class VentaForm
    Inherits Form
    Implements IVentaConTickets

    ' Filas de la matriz de botones de la barra de accion (palanca
    ' superior del fondo ambar). Con 50 px de alto un boton super alto
    ' chocaba con el de "Cliente nuevo" y se comia la grilla de datos: asi
    ' las dos filas quedan separadas + margen de 3 del renglon.

    Private Sub BuscarClienteTactil()
        Using busq As New BusquedaClienteForm(False)
            If busq.ShowDialog(Me) <> DialogResult.OK Then Return
            cboCliente.SelectedValue = busq.SelectedClienteId
            ' The combo keeps SelectedValue only when the id is among its rows, so a selected id
            ' that differs from the chosen one means the list leaves that customer out;
            ' Nullable.Equals compares Nothing and a value without throwing.
            If Not Nullable.Equals(ObtenerClienteSeleccionado(), CType(busq.SelectedClienteId, Integer?)) Then
                Dim motivo = ""
                ' A failed lookup is swallowed so the warning still appears, just with the generic
                ' text.
                Try
                    Dim info = ClienteApi.ObtenerClienteInfoParaDocumento(busq.SelectedClienteId, Sesion.SucursalPrincipalID)
                    If info IsNot Nothing Then
                        motivo = If(info.MorosoMotivo, "")
                    End If
                Catch
                End Try
                ' With a reason, the message ends with ": reason" plus the reactivation hint;
                ' without one, it ends with "(inactivo o bloqueado)." and gives no hint.
                MessageBox.Show("El cliente " & busq.SelectedNombre & " no esta disponible para venta" &
                                If(motivo <> "", ": " & motivo, " (inactivo o bloqueado).") &
                                If(motivo <> "", vbCrLf & vbCrLf & "Se reactiva desde Ventas > Clientes, con autorizacion de supervisor.", ""),
                                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Using
    End Sub

    Private Sub CargarAlmacenPredeterminado()
        ' The warehouse of the register in the user's open cash session wins; the branch default
        ' is used when there is no open session, the session has no register, or the register has
        ' no warehouse.
        Dim sesionCaja = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        If sesionCaja IsNot Nothing AndAlso sesionCaja.CajaId.HasValue Then
            Dim almacenCaja = ClienteApi.ObtenerAlmacenDeCaja(sesionCaja.CajaId.Value)
            If almacenCaja.HasValue Then
                almacenPredeterminadoId = almacenCaja
                Return
            End If
        End If
        almacenPredeterminadoId = ClienteApi.ObtenerAlmacenPredeterminadoDeSucursal(Sesion.SucursalPrincipalID)
    End Sub

    Private Sub ClienteCambio(sender As Object, e As EventArgs)
        Dim rowView = TryCast(cboCliente.SelectedItem, DataRowView)
        infoClienteActual = Nothing   'ahora hay que convalidar el credito del cliente nuevo
        listaPrecioClienteVigente = Nothing  'la lista vigente es del cliente nuevo, no la arrastra del anterior
        ' Id 0 skips the lookup, so both cleared fields stay Nothing.
        If rowView IsNot Nothing AndAlso Convert.ToInt32(rowView("id")) <> 0 Then
            ' On a failed lookup both fields stay Nothing, and ObtenerListaPrecioActual falls back
            ' to the row's lista_precio_id column.
            Try
                infoClienteActual = ClienteApi.ObtenerClienteInfoParaDocumento(Convert.ToInt32(rowView("id")), Sesion.SucursalPrincipalID)
                If infoClienteActual IsNot Nothing Then
                    ' The tuple is keyed by customer id, so ObtenerListaPrecioActual uses it only
                    ' while that same customer stays selected.
                    listaPrecioClienteVigente = (Convert.ToInt32(rowView("id")), infoClienteActual.ListaPrecioId)
                End If
            Catch
            End Try
        End If
        ' Re-quoting runs only when there are detail lines, and it runs before the label is built,
        ' even when the customer was cleared.
        If detalle.Rows.Count > 0 Then
            RecotizarConListaDelCliente()
        End If

        If rowView Is Nothing Then
            lblCredito.Text = ""
            Return
        End If
        Dim clienteId = Convert.ToInt32(rowView("id"))
        If clienteId = 0 Then
            lblCredito.Text = ""
            Return
        End If

        ' ObtenerListaPrecioActual reads the tuple just set above, so the label names the price
        ' list that re-quoting used.
        Dim lineaPrecio = "Precio: " & NombreListaPrecio(ObtenerListaPrecioActual())
        Dim info As ClienteInfoDocumentoDTO
        Try
            ' The cached info is reused; a second query happens only when the first one failed or
            ' returned Nothing.
            info = If(infoClienteActual, ClienteApi.ObtenerClienteInfoParaDocumento(clienteId, Sesion.SucursalPrincipalID))
        Catch ex As Exception
            lblCredito.Text = lineaPrecio & "   No se pudo consultar el credito: " & ex.Message
            Return
        End Try
        If info Is Nothing Then
            lblCredito.Text = lineaPrecio
            Return
        End If
        'empresa del grupo: su credito real lo lleva el documento de alla. Igual de libre que el
        'de contado, siempre que NO este moroso.
        If info.EsEmpresaDelGrupo AndAlso Not info.BloqueaVenta Then
            lblCredito.Text = lineaPrecio & "   Empresa del grupo: surtido a credito"
            Return
        End If
        ' No available amount is shown when this register does not sell on credit, the customer is
        ' blocked, or the limit is zero or less; only the blocked case adds text, with the reason
        ' when there is one.
        If Not vendeACreditoEstaCaja OrElse info.BloqueaVenta OrElse info.LimiteCredito <= 0D Then
            lblCredito.Text = lineaPrecio & If(info.BloqueaVenta, "   (venta bloqueada" & If(String.IsNullOrEmpty(info.MorosoMotivo), "", ": " & info.MorosoMotivo) & ")", "")
            Return
        End If
        ' Example: limit 5000 and balance 1200 show 3800 formatted by FormatoPos.Moneda; a balance
        ' above the limit gives a negative figure.
        Dim disponible = info.LimiteCredito - info.Saldo
        lblCredito.Text = lineaPrecio & "   Disponible: " & FormatoPos.Moneda(disponible)
    End Sub

    ''' <summary>
    ''' Stricter than ObtenerClienteSeleccionado: it also returns Nothing for a DBNull id and for
    ''' negative ids.
    ''' </summary>
    Private Function ClienteActualId() As Integer?
        Dim rowView = TryCast(cboCliente.SelectedItem, DataRowView)
        If rowView Is Nothing OrElse IsDBNull(rowView("id")) OrElse Convert.ToInt32(rowView("id")) <= 0 Then
            Return Nothing
        End If
        Return Convert.ToInt32(rowView("id"))
    End Function

    ''' <summary>
    ''' Returns list 1 when no customer row is selected. Example: customer 7 selected with tuple (7,
    ''' 3) gives 3; with tuple (5, 3) it gives the row's own lista_precio_id.
    ''' </summary>
    Private Function ObtenerListaPrecioActual() As Integer
        Dim rowView = TryCast(cboCliente.SelectedItem, DataRowView)
        If rowView Is Nothing Then Return 1
        If listaPrecioClienteVigente.HasValue AndAlso listaPrecioClienteVigente.Value.clienteId = Convert.ToInt32(rowView("id")) Then
            Return listaPrecioClienteVigente.Value.listaPrecioId
        End If
        Return Convert.ToInt32(rowView("lista_precio_id"))
    End Function
    ''' <summary>
    ''' The previous choice is read first so it can be restored after the rebind. It is Nothing when
    ''' the register does not ask for a dispatcher or "(ninguno)" was selected.
    ''' </summary>
    Private Sub CargarSurtidores()
        Dim anterior = ObtenerSurtidorSeleccionado()
        Dim dt As New DataTable
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        ' Row 0 "(ninguno)" always leads the list, and ObtenerSurtidorSeleccionado maps it to
        ' Nothing.
        dt.Rows.Add(0, "(ninguno)")
        Try
            For Each s In ClienteApi.ObtenerSurtidores(Sesion.SucursalPrincipalID)
                dt.Rows.Add(s.Id, s.Nombre)
            Next
        Catch
            'servidor caido: queda solo "(ninguno)"
        End Try
        ' DisplayMember and ValueMember are set before DataSource so the binding uses these
        ' columns from the start.
        cboSurtidor.DisplayMember = "nombre"
        cboSurtidor.ValueMember = "id"
        cboSurtidor.DataSource = dt
        If anterior.HasValue Then
            ' Restoring an id that is no longer in the list is attempted inside Try, so a failure
            ' leaves the combo on its default row.
            Try
                cboSurtidor.SelectedValue = anterior.Value
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the register does not ask for a dispatcher, when nothing is selected,
    ''' or when "(ninguno)" is selected.
    ''' </summary>
    Private Function ObtenerSurtidorSeleccionado() As Integer?
        If Not cajaPideSurtidor Then Return Nothing
        Dim rowView = TryCast(cboSurtidor.SelectedItem, DataRowView)
        If rowView Is Nothing Then Return Nothing
        Dim id = Convert.ToInt32(rowView("id"))
        If id = 0 Then Return Nothing
        Return id
    End Function


    Private Shared Function NombreElegido(combo As ComboBox) As String
        Dim rowView = TryCast(combo.SelectedItem, DataRowView)
        ' Gives an empty string when nothing is selected or the bound table has no "nombre"
        ' column.
        If rowView Is Nothing OrElse Not rowView.Row.Table.Columns.Contains("nombre") Then Return ""
        Return Convert.ToString(rowView("nombre"))
    End Function

    Private Sub BuscarSurtidorTactil()
        Using busq As New BusquedaSurtidorForm(Sesion.SucursalPrincipalID, "")
            If busq.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                cboSurtidor.SelectedValue = busq.SelectedSurtidorId
                ' GetValueOrDefault turns Nothing into 0. Any mismatch, including an id the combo
                ' does not contain yet, throws on purpose to reach the reload path. When
                ' cajaPideSurtidor is False the getter returns Nothing, so that path is always
                ' taken.
                If ObtenerSurtidorSeleccionado().GetValueOrDefault() <> busq.SelectedSurtidorId Then Throw New InvalidOperationException()
            Catch
                CargarSurtidores()   'recien creado, fuera del combo: lo recarga
                Try
                    cboSurtidor.SelectedValue = busq.SelectedSurtidorId
                Catch
                End Try
            End Try
        End Using
    End Sub
    Private Sub AplicarVisibilidadSurtidor(pide As Boolean)
        cajaPideSurtidor = pide
        lblSurtidor.Visible = pide
        btnSurtidorSel.Visible = pide
        ' The search and new buttons are null-checked; the label, selector and send buttons are
        ' not.
        If btnBuscarSurtidor IsNot Nothing Then btnBuscarSurtidor.Visible = pide
        btnEnviarSurtidor.Visible = pide
        If btnNuevoSurtidor IsNot Nothing Then
            btnNuevoSurtidor.Visible = pide AndAlso (Sesion.TienePermiso("posSurtidores") OrElse Sesion.TienePermiso("posVenta"))
        End If
        ' The list is loaded lazily, only the first time the dispatcher controls are shown.
        If pide AndAlso cboSurtidor.DataSource Is Nothing Then
            CargarSurtidores()
        End If
    End Sub
    Private Function ObtenerClienteSeleccionado() As Integer?
        Dim rowView = TryCast(cboCliente.SelectedItem, DataRowView)
        If rowView Is Nothing Then Return Nothing
        ' Unlike ClienteActualId, this does not check for DBNull before converting.
        Dim id = Convert.ToInt32(rowView("id"))
        If id = 0 Then Return Nothing
        Return id
    End Function
    Private Sub TxtCodigoKeyDown(sender As Object, e As KeyEventArgs)
        'Enter en el campo: si es un ticket (TKT) lo carga para liquidarlo; si el texto es
        'un codigo exacto del catalogo lo agrega de golpe; y si no, abre el buscador ya
        'filtrado.
        If e.KeyCode <> Keys.Enter Then Return
        ' SuppressKeyPress keeps the Enter from reaching the textbox itself.
        e.SuppressKeyPress = True
        Dim texto = txtCodigo.Text.Trim()
        If texto.Length = 0 Then Return
        'la liquidacion exige caja de cobro
        If cobraEstaCaja AndAlso texto.StartsWith("TKT", StringComparison.OrdinalIgnoreCase) Then
            ' The TKT prefix is recognised only on registers that collect payment; elsewhere such
            ' text goes to the exact lookup and then the search.
            AbrirLiquidacionTicket(texto)
            Return
        End If
        Dim articuloId = BuscarArticuloExacto(texto)
        If articuloId.HasValue Then
            AgregarArticulo(articuloId.Value)
            ' The field is cleared only after a direct add; the search path keeps the text as its
            ' filter.
            txtCodigo.Clear()
        Else
            AbrirBuscador(texto)
        End If
    End Sub

    ' Id del articulo que coincide exactamente con el texto, o Nothing.
    Private Function BuscarArticuloExacto(texto As String) As Integer?
        Return ClienteApi.BuscarArticuloExacto(texto)
    End Function

    ' Liquidacion de un ticket desde el campo de codigo.
    Private Sub AbrirLiquidacionTicket(codigo As String)
        Dim folio As Long
        ' Drops the first three characters: "TKT1234" gives folio 1234, while "TKT" alone leaves
        ' an empty string, fails to parse and shows the warning.
        If Not Long.TryParse(codigo.Substring(3), folio) Then
            MessageBox.Show("Codigo de ticket invalido: " & codigo, Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCodigo.Clear()
            Return
        End If
        ' The field is cleared and refocused after the dialog closes, whatever its result.
        Using liq As New LiquidarTicketForm(folio)
            liq.ShowDialog(Me)
        End Using
        txtCodigo.Clear()
        txtCodigo.Focus()
    End Sub

    Private Sub AbrirBuscador(Optional filtroInicial As String = "")
        ' The explicit search always passes True, so empty or all-zero results produce a message
        ' box.
        MostrarResultadosBusqueda(If(filtroInicial, "").Trim(), True)
    End Sub

    Private Sub MostrarResultadosBusqueda(filtroInicial As String, avisarSiVacio As Boolean)
        Dim texto = If(filtroInicial, "").Trim()
        ' Blank text restores the full catalog instead of searching.
        If texto = "" Then
            CargarProductos()
            txtCodigo.Focus()
            Return
        End If
        Dim almacen = ObtenerAlmacenSeleccionado()
        ' Zero-stock results are treated specially only when a warehouse is known and the branch
        ' hides items without stock.
        Dim omitirOtrasSinStock = almacen.HasValue AndAlso ClienteApi.PosOcultaSinExistencia(Sesion.SucursalPrincipalID)
        Dim encontrados As DataTable
        Try
            encontrados = ClienteApi.BuscarArticulos(texto, almacen, False, False, "VENTA")
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        ' Column 5, read by position, marks an article with zero stock when it holds a non-empty
        ' string; this depends on the column order BuscarArticulos returns.
        Dim enCero = Function(r As DataRow) r(5) IsNot Nothing AndAlso CStr(r(5)) <> ""
        ' True only when every result is at zero and hiding is active; a single article in stock
        ' suppresses the zero-stock notice.
        Dim sinExistencia = omitirOtrasSinStock AndAlso encontrados.Rows.Count > 0 AndAlso
            encontrados.Rows.Cast(Of DataRow)().All(enCero)

        ' Any highlighted line button returns to the default color and is forgotten, since the
        ' grid now shows search results.
        If botonLineaActivo IsNot Nothing Then
            botonLineaActivo.BackColor = SystemColors.Control
            botonLineaActivo = Nothing
        End If

        productosFiltrados.Rows.Clear()
        For Each row As DataRow In encontrados.Rows
            ' The image hash column is optional in the result; the sixth value stored is the
            ' zero-stock flag.
            productosFiltrados.Rows.Add(row("id"), row("codigo"), row("descripcion"), row("precio_venta1"),
                                        If(encontrados.Columns.Contains("imagen_hash"), row("imagen_hash"), ""), enCero(row))
        Next

        ' Paging restarts at the first page because the row set has changed.
        paginaProductos = 0
        MostrarPaginaProductos()

        ' Typing-time filtering passes False, so it never opens message boxes.
        If avisarSiVacio Then
            If encontrados.Rows.Count = 0 Then
                MessageBox.Show(Me, "Nada coincide con """ & texto & """.", Me.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf sinExistencia Then
                MessageBox.Show(Me, MensajeArticulosEnCero(texto, encontrados), Me.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
        'busqueda con aviso: selecciona el texto (basta teclear sobre el); si no, el cursor va al final
        If avisarSiVacio Then
            txtCodigo.SelectAll()
        Else
            txtCodigo.SelectionStart = txtCodigo.TextLength
            txtCodigo.SelectionLength = 0
        End If
        txtCodigo.Focus()
    End Sub

    Private Function MensajeArticulosEnCero(texto As String, encontrados As DataTable) As String
        'la matriz si los muestra (marcados en 0): el aviso lo dice, y deja claro que si
        'los tienes fisicamente, hay que darlos de alta con una entrada de inventario
        Dim q = """"c
        Dim encabezado As String
        If encontrados.Rows.Count = 1 Then
            ' Singular wording quotes the article's display name; the plural form gives a count
            ' instead, e.g. 3 rows produce "pero 3 articulos si estan...".
            encabezado = q & NombreParaMostrar(encontrados.Rows(0)) & q & " si esta en el catalogo, pero el sistema lo tiene en 0 en este almacen."
        Else
            encabezado = "Nada CON EXISTENCIA coincide con " & q & texto & q & ", pero " & encontrados.Rows.Count.ToString() & " articulos si estan en el catalogo con 0 en este almacen."
        End If
        Return encabezado & Environment.NewLine & Environment.NewLine &
               If(encontrados.Rows.Count = 1, "Si fisicamente lo tienes, ", "Si fisicamente los tienes, ") &
               "hace falta una entrada de inventario." & Environment.NewLine & Environment.NewLine &
               "Mientras tanto se muestra en la matriz, marcado EN 0."
    End Function

    Private Sub PintarNombreArticulo(texto As String)
        lblArticuloSeleccionado.Text = texto
        If String.IsNullOrWhiteSpace(texto) Then Exit Sub
        'el texto se ajusta solo al cuadro del fondo ambar, y salta de renglon: no deja de
        'mostrar el nombre del articulo aunque sea largo. Empieza grande y baja la letra
        'hasta que quepa entero a lo alto y ancho del cuadro.
        Dim hueco = New Size(lblArticuloSeleccionado.Width - 6, lblArticuloSeleccionado.Height - 4)
        ' Sizes are tried from 30 down to 14 points, and the first size whose word-wrapped
        ' measurement fits both width and height is kept.
        For emSize = 30 To 14 Step -1
            Using fuente As New Font("Segoe UI", emSize, FontStyle.Bold)
                Dim medida = TextRenderer.MeasureText(texto, fuente, hueco, TextFormatFlags.WordBreak)
                If medida.Height <= hueco.Height AndAlso medida.Width <= hueco.Width Then
                    ' The trial font is disposed by Using, so a new copy is handed to the label.
                    AsignarFuenteArticulo(New Font(fuente, FontStyle.Bold))
                    Exit Sub
                End If
            End Using
        Next
        ' If even 14 points does not fit, 14 is kept anyway and the text may overflow.
        AsignarFuenteArticulo(New Font("Segoe UI", 14, FontStyle.Bold))
    End Sub

    Private Sub AsignarFuenteArticulo(nueva As Font)
        Dim anterior As Font = lblArticuloSeleccionado.Font
        lblArticuloSeleccionado.Font = nueva
        ' The old font is disposed only when it is not the new one, the default font or the
        ' parent's font, because those may be shared with other controls.
        If anterior IsNot Nothing AndAlso anterior IsNot nueva AndAlso anterior IsNot Control.DefaultFont AndAlso
            anterior IsNot lblArticuloSeleccionado.Parent?.Font Then anterior.Dispose()
    End Sub

    Private Sub AbrirBusquedaTactil()
        ' The keyboard is positioned only when it is opening; it is brought to front so it draws
        ' over its siblings.
        If Not tecladoBusqueda.Visible Then
            ColocarTecladoBajoElCampo()
            tecladoBusqueda.Visible = True
            tecladoBusqueda.BringToFront()
        End If
        txtCodigo.Focus()
        Dim texto = txtCodigo.Text.Trim()
        ' Reopening with text already typed runs the search with warnings right away.
        If texto <> "" Then MostrarResultadosBusqueda(texto, True)
    End Sub

    Private Sub AlternarTecladoBusqueda()
        If tecladoBusqueda.Visible Then
            CerrarTecladoBusqueda()
            Return
        End If
        AbrirBusquedaTactil()
    End Sub

    Private Sub ColocarTecladoBajoElCampo()
        ' The field's bottom-left corner is converted from its parent's coordinates to the form's
        ' through screen coordinates, then offset by a 6 px gap.
        Dim debajo = txtCodigo.Parent.PointToScreen(New Point(txtCodigo.Left, txtCodigo.Bottom))
        Dim posicion = Me.PointToClient(debajo)
        Dim x = posicion.X
        Dim y = posicion.Y + 6
        ' Right overflow shifts the keyboard left, clamped at 0: client width 1000, keyboard width
        ' 400 and x 700 give x 600.
        If x + tecladoBusqueda.Width > Me.ClientSize.Width Then
            x = Math.Max(0, Me.ClientSize.Width - tecladoBusqueda.Width)
        End If
        ' Bottom overflow moves the keyboard above the field with the same 6 px gap, clamped at 0.
        If y + tecladoBusqueda.Height > Me.ClientSize.Height Then
            Dim arriba = Me.PointToClient(txtCodigo.Parent.PointToScreen(New Point(txtCodigo.Left, txtCodigo.Top)))
            y = Math.Max(0, arriba.Y - 6 - tecladoBusqueda.Height)
        End If
        tecladoBusqueda.Location = New Point(x, y)
    End Sub
    Private Sub EnviarConSurtidor(sender As Object, e As EventArgs)
        ' Checks run in order: in-memory tickets, then dispatcher, then customer. Each failure
        ' opens the matching picker or returns, so the user has to press send again.
        If franjaTickets.EnMemoria Then
            MessageBox.Show(Me, "Esta caja guarda sus tickets en memoria, asi que un envio se perderia al cerrarla." & Environment.NewLine &
                "Cambia la caja a tickets en el servidor (Catalogos > Cajas) para poder enviar.", Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim surtidorId = ObtenerSurtidorSeleccionado()
        If Not surtidorId.HasValue OrElse surtidorId.Value <= 0 Then
            MessageBox.Show(Me, "Elige el surtidor que se lleva la mercancia antes de enviar.", Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            BuscarSurtidorTactil()
            Return
        End If
        Dim clienteId = ObtenerClienteSeleccionado()
        If Not clienteId.HasValue OrElse clienteId.Value <= 0 Then
            MessageBox.Show(Me, "Elige el cliente antes de enviar: es a quien se le va a liquidar.", Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            BuscarClienteTactil()
            Return
        End If

        ' Only a positive folio prints. The text is passed as a lambda, so it is built inside the
        ' print attempt, and any error text returned is shown trimmed.
        Dim folio = franjaTickets.Enviar(surtidorId.Value)

        If folio > 0 Then
            Dim errorImpresion = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoEnvio(folio))
            If errorImpresion <> "" Then
                MessageBox.Show(Me, errorImpresion.Trim(), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If

    End Sub
    Private Sub CerrarTecladoBusqueda()
        tecladoBusqueda.Visible = False
        txtCodigo.Focus()
    End Sub

    Private Sub DespejarMatrizBajoTeclado()
        'el panel de matriz es un hermano del teclado dentro de pnlCuerpo y siempre se dibuja
        'encima: Visible=False/BringToBack no alcanzan. Cuando el teclado esta abierto se le
        'mete un padding superior al contenido para que los botones queden debajo del
        'teclado; con el teclado cerrado se suelta.
        Dim inset As Integer = 0
        If tecladoBusqueda.Visible Then
            ' Both edges are compared in screen coordinates; the inset is the keyboard bottom
            ' minus the grid top plus 6, never negative. Example: keyboard bottom at screen y 500
            ' and grid top at 420 give 86.
            Dim finTeclado = Me.PointToScreen(New Point(0, tecladoBusqueda.Bottom)).Y
            Dim superiorMatriz = panelProductos.PointToScreen(Point.Empty).Y
            inset = Math.Max(0, finTeclado - superiorMatriz + 6)
        End If
        ' Padding is assigned only when it changes, which avoids a relayout on every call.
        If panelProductos.Padding.Top <> inset Then
            panelProductos.Padding = New Padding(panelProductos.Padding.Left, inset,
                                                 panelProductos.Padding.Right, panelProductos.Padding.Bottom)
        End If
    End Sub

    Private Sub FiltrarMientrasEscribe()
        ' Filtering applies only while the on-screen keyboard is open.
        If Not tecladoBusqueda.Visible Then Return
        'filtra la matriz mientras se escribe, a partir de dos letras
        Dim texto = txtCodigo.Text.Trim()
        If texto.Length < 2 Then
            ' One character does nothing; clearing the field restores the full catalog.
            If texto.Length = 0 Then CargarProductos()
            Return
        End If
        ' False means no message boxes and the cursor stays at the end, so typing continues
        ' uninterrupted.
        MostrarResultadosBusqueda(texto, False)
    End Sub


    Private Sub PintarModoCaptura()
        ConfigurarBotonCuadrado(btnModoCaptura, If(modoRapidoCaja, "Modo Rapido", "Modo Normal"), ColumnaBoton(4), FilaBoton1)
        ' Fast mode is tinted green; normal mode uses the default control color.
        btnModoCaptura.BackColor = If(modoRapidoCaja, Color.FromArgb(215, 245, 215), SystemColors.Control)
    End Sub

    Private Sub PintarModoRenglones()
        ConfigurarBotonCuadrado(btnModoRenglones, If(modoDetalleCaja, "Detalle", "Agrupado"), ColumnaBoton(2), FilaBoton2)
        ' Detail mode is tinted amber; grouped mode uses the default control color.
        btnModoRenglones.BackColor = If(modoDetalleCaja, Color.FromArgb(255, 240, 200), SystemColors.Control)
    End Sub

    Private Sub AlternarModoRenglones(sender As Object, e As EventArgs)
        ' Only "AMBOS" allows switching; any other value keeps the mode fixed.
        If modoRenglonesPermitido <> "AMBOS" Then Return
        ' The mode flips locally first and is saved only when the shift has a register; if saving
        ' fails, the change still holds for this session and a warning is shown.
        modoDetalleCaja = Not modoDetalleCaja
        PintarModoRenglones()
        Try
            If cajaDelTurnoId.HasValue Then ClienteApi.GuardarCajaModoDetalle(cajaDelTurnoId.Value, modoDetalleCaja)
        Catch ex As Exception
            MessageBox.Show(Me, "El modo cambio para esta sesion, pero no se pudo guardar en la caja: " & ex.Message,
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        txtCantidad.Focus()
    End Sub

    Private Sub AlternarModoCaptura(sender As Object, e As EventArgs)
        ' Same rule as the line mode: switching is allowed only with "AMBOS", and a save failure
        ' keeps the session change.
        If modoCapturaPermitido <> "AMBOS" Then Return
        modoRapidoCaja = Not modoRapidoCaja
        PintarModoCaptura()
        Try
            If cajaDelTurnoId.HasValue Then ClienteApi.GuardarCajaModoRapido(cajaDelTurnoId.Value, modoRapidoCaja)
        Catch ex As Exception
            MessageBox.Show(Me, "El modo cambio para esta sesion, pero no se pudo guardar en la caja: " & ex.Message,
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        txtCantidad.Focus()
    End Sub

    Private Function ObtenerAlmacenSeleccionado() As Integer?
        ' There is no per-sale warehouse choice; this is the default loaded by
        ' CargarAlmacenPredeterminado and may be Nothing.
        Return almacenPredeterminadoId
    End Function

    ''' <summary>
    ''' Collects quantity and unit from the detail lines that have the same article and warehouse; a
    ''' DBNull unit becomes Nothing, and no match gives an empty list.
    ''' </summary>
    Private Function ObtenerLineasCarritoExistentes(articuloId As Integer, almacenId As Integer) As List(Of LineaCarritoExistenteDTO)
        Dim lineas As New List(Of LineaCarritoExistenteDTO)()

        For Each row As DataRow In detalle.Rows
            If Convert.ToInt32(row("articulo_id")) = articuloId AndAlso
               Convert.ToInt32(row("almacen_id")) = almacenId Then
                Dim unidadId = If(Not IsDBNull(row("unidad_id")), CType(Convert.ToInt32(row("unidad_id")), Integer?), Nothing)
                lineas.Add(New LineaCarritoExistenteDTO() With {
                    .Cantidad = Convert.ToDecimal(row("cantidad")),
                    .UnidadId = unidadId
                })
            End If
        Next

        Return lineas
    End Function

End Class
