' Runs the customer, surtidor, product search and capture-mode parts of a sale screen. Choosing a
' customer in cboCliente fires ClienteCambio, which fetches the customer's document info once,
' caches it in infoClienteActual and listaPrecioClienteVigente, reprices existing lines and then
' writes the price list and credit into lblCredito. ObtenerListaPrecioActual prefers that cached
' list only while it still belongs to the selected customer. Enter in txtCodigo routes a typed
' code to ticket liquidation, to a direct add by exact code, or to MostrarResultadosBusqueda,
' which fills productosFiltrados and repaints the product page. The on-screen search keyboard
' shares txtCodigo with that search and filters while typing. Sending to a surtidor requires
' server-stored tickets, then a surtidor, then a real customer, in that order.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization
Partial Public Class VentaForm
    Inherits Form
    Implements IVentaConTickets

#Region "Carrito"

    ' Caja del turno que esta cobrando, no necesariamente la del usuario entrante.
    Private listaPrecioClienteVigente As (ClienteId As Integer, ListaPrecioId As Integer)?
    ' Viaje unico al servidor con todo lo que el documento consulta del cliente; lo comparten el credito, el precio y el bloqueo.
    Private Sub BuscarClienteTactil()
        ' Lets the user pick a customer from a search dialog and warns when that customer cannot
        ' be selected for this sale.
        Using busqueda As New BusquedaClienteForm(False)
            If busqueda.ShowDialog(Me) <> DialogResult.OK Then Return
            cboCliente.SelectedValue = busqueda.SelectedClienteId
            ' If the combo does not end up on the chosen id, the customer is treated as
            ' unavailable. GetValueOrDefault turns "no selection" into 0, which differs from any
            ' nonzero chosen id.
            If ObtenerClienteSeleccionado().GetValueOrDefault() <> busqueda.SelectedClienteId Then
                Dim motivo As String = ""
                Try
                    ' This second query only supplies the reason text for the warning, so any
                    ' failure just falls back to the generic wording.
                    Dim info = ClienteApi.ObtenerClienteInfoParaDocumento(busqueda.SelectedClienteId, Sesion.SucursalPrincipalID)
                    If info IsNot Nothing Then motivo = If(info.MorosoMotivo, "")
                Catch
                    ' El motivo es informativo; el mensaje se arma sin el.
                End Try
                ' With a reason, the message shows it plus the reactivation hint. Without one, it
                ' ends with the generic "(inactivo o bloqueado)" and gives no hint.
                MessageBox.Show(
                    "El cliente " & busqueda.SelectedNombre &
                    " no esta disponible para venta" &
                    If(motivo <> "", ": " & motivo, " (inactivo o bloqueado).") &
                    If(motivo <> "", vbCrLf & vbCrLf & "Se reactiva desde Ventas > Clientes, con autorizacion de supervisor.", ""),
                    Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The warehouse set here is what ObtenerAlmacenSeleccionado returns, so it decides which stock
    ''' the product search checks.
    ''' </summary>
    Private Sub CargarAlmacenPredeterminado()
        ' Almacen de la caja abierta del usuario; si no tiene, el predeterminado de la sucursal.
        Dim sesionCaja = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
        ' The register lookup needs both an open session and its CajaId. A Nothing at either step,
        ' or a register with no warehouse, drops to the branch default.
        If sesionCaja IsNot Nothing AndAlso sesionCaja.CajaId IsNot Nothing Then
            Dim delCliente = ClienteApi.ObtenerAlmacenDeCaja(sesionCaja.CajaId.Value)
            If delCliente IsNot Nothing Then
                almacenPredeterminadoId = delCliente
                Return
            End If
        End If
        almacenPredeterminadoId = ClienteApi.ObtenerAlmacenPredeterminadoDeSucursal(Sesion.SucursalPrincipalID)
    End Sub

    ''' <summary>
    ''' Order matters here: clear the cached customer data, fetch it again, reprice the lines, and
    ''' only then paint the label. The label reads the price list that the first steps just decided.
    ''' </summary>
    Private Sub ClienteCambio(sender As Object, e As EventArgs)
        Dim row As DataRowView = TryCast(cboCliente.SelectedItem, DataRowView)

        ' La lista vigente depende de un cliente traido por el servidor; se descarta con cada cambio y se confirma abajo.
        infoClienteActual = Nothing
        ' Both caches are cleared before fetching. If the fetch fails, ObtenerListaPrecioActual
        ' falls back to the combo's lista_precio_id column instead of reusing the previous
        ' customer's list.
        listaPrecioClienteVigente = Nothing
        ' An id of 0 is the walk-in customer, which has no server record, so nothing is fetched.
        If row IsNot Nothing AndAlso Convert.ToInt32(row("id")) <> 0 Then
            Try
                infoClienteActual = ClienteApi.ObtenerClienteInfoParaDocumento(Convert.ToInt32(row("id")),
                                                                                Sesion.SucursalPrincipalID)
                If infoClienteActual IsNot Nothing Then
                    ' The list is stored together with the customer id. ObtenerListaPrecioActual
                    ' uses it only while the combo still shows that same id.
                    listaPrecioClienteVigente = (Convert.ToInt32(row("id")), infoClienteActual.ListaPrecioId)
                End If
            Catch
                ' Sin red se queda el precio del combo.
            End Try
        End If

        ' Si ya habia renglones el precio cambia sin tocar nada.
        If detalle.Rows.Count > 0 Then RecotizarConListaDelCliente()

        ' El credito se pinta aparte, sobre los precios.
        If row Is Nothing Then
            lblCredito.Text = ""
            Return
        End If
        Dim clienteId As Integer = Convert.ToInt32(row("id"))
        If clienteId = 0 Then   ' Consumidor final: no hay expediente.
            lblCredito.Text = ""
            Return
        End If

        ' This runs after the cache is set, so the label names the server's list when the fetch
        ' succeeded and the combo's list otherwise.
        Dim textoPrecio As String = "Precio: " & NombreListaPrecio(ObtenerListaPrecioActual())

        Dim info As ClienteInfoDocumentoDTO
        Try
            ' Se reutiliza la consulta de arriba si ya se hizo.
            info = If(infoClienteActual, ClienteApi.ObtenerClienteInfoParaDocumento(clienteId, Sesion.SucursalPrincipalID))
        Catch ex As Exception
            ' Sin red el credito no se pinta.
            lblCredito.Text = textoPrecio & "   No se pudo consultar el credito: " & ex.Message
            Return
        End Try
        ' With no info at all, only the price list is shown.
        If info Is Nothing Then
            lblCredito.Text = textoPrecio
            Return
        End If
        ' Group companies show their credit mode even if this register has no credit sales or the
        ' limit is zero; only a sales block skips this branch.
        If info.EsEmpresaDelGrupo AndAlso Not info.BloqueaVenta Then
            lblCredito.Text = textoPrecio &
                If(info.SoloCredito, "   Empresa del grupo: TODO a credito", "   Empresa del grupo: surtido a credito")
            Return
        End If
        ' Si la caja no vende a credito el credito desaparece, sin importar el limite del cliente.
        If Not vendeACreditoEstaCaja OrElse info.BloqueaVenta OrElse info.LimiteCredito <= 0 Then
            ' A blocked customer shows "(venta bloqueada)" and adds the reason when one exists.
            ' Otherwise only the price text is shown.
            lblCredito.Text = textoPrecio &
                If(info.BloqueaVenta, "   (venta bloqueada" &
                    If(String.IsNullOrEmpty(info.MorosoMotivo), "", ": " & info.MorosoMotivo) & ")", "")
            Return
        End If
        ' Available credit is the limit minus the balance. For example, a limit of 5000 and a
        ' balance of 1200 shows 3800. Nothing clamps the result, so a balance above the limit
        ' gives a negative figure.
        lblCredito.Text = textoPrecio & "   Disponible: " &
            FormatoPos.Moneda(info.LimiteCredito - info.Saldo)
    End Sub

    ''' <summary>
    ''' Unlike ObtenerClienteSeleccionado, this also treats DBNull and negative ids as "no
    ''' customer".
    ''' </summary>
    Private Function ClienteActualId() As Integer?
        Dim row As DataRowView = TryCast(cboCliente.SelectedItem, DataRowView)
        If row Is Nothing OrElse IsDBNull(row("id")) OrElse Convert.ToInt32(row("id")) <= 0 Then Return Nothing
        Return Convert.ToInt32(row("id"))
    End Function

    ''' <summary>
    ''' With no selected row the result is list 1. For example, with a cache of (42, 3) and customer
    ''' 42 selected, it returns 3; with customer 17 selected, it returns that row's lista_precio_id.
    ''' </summary>
    Private Function ObtenerListaPrecioActual() As Integer
        Dim row As DataRowView = TryCast(cboCliente.SelectedItem, DataRowView)
        If row Is Nothing Then Return 1
        If listaPrecioClienteVigente IsNot Nothing AndAlso listaPrecioClienteVigente.Value.ClienteId = Convert.ToInt32(row("id")) Then
            Return listaPrecioClienteVigente.Value.ListaPrecioId
        End If
        Return Convert.ToInt32(row("lista_precio_id"))
    End Function

    ''' <summary>Carga el combo de surtidores con sus nombres; la opcion 0 deja la venta sin surtidor.</summary>
    Private Sub CargarSurtidores()
        ' The current choice is read before DataSource is replaced so it can be restored after the
        ' reload. It is Nothing when the register does not ask for a surtidor, so nothing is
        ' restored in that case.
        Dim seleccionado = ObtenerSurtidorSeleccionado()
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("nombre", GetType(String))
        ' Row 0 always comes first, and ObtenerSurtidorSeleccionado maps it to Nothing.
        tabla.Rows.Add(0, "(ninguno)")
        Try
            For Each s In ClienteApi.ObtenerSurtidores(Sesion.SucursalPrincipalID)
                tabla.Rows.Add(s.Id, s.Nombre)
            Next
        Catch
            ' Sin surtidores se queda solo la opcion vacia.
        End Try
        cboSurtidor.DisplayMember = "nombre"
        cboSurtidor.ValueMember = "id"
        cboSurtidor.DataSource = tabla
        If seleccionado IsNot Nothing Then
            Try
                cboSurtidor.SelectedValue = seleccionado.Value
            Catch
                ' El surtidor guardado ya no existe; queda la opcion vacia.
            End Try
        End If
    End Sub

    ''' <summary>Surtidor elegido; Nothing si la caja no lo pide o no hay uno.</summary>
    Private Function ObtenerSurtidorSeleccionado() As Integer?
        ' cajaPideSurtidor is set by AplicarVisibilidadSurtidor. While it is False, any combo
        ' selection is ignored.
        If Not cajaPideSurtidor Then Return Nothing
        Dim row As DataRowView = TryCast(cboSurtidor.SelectedItem, DataRowView)
        If row Is Nothing Then Return Nothing
        Dim id As Integer = Convert.ToInt32(row("id"))
        If id = 0 Then Return Nothing
        Return id
    End Function

    ''' <summary>
    ''' Returns "" when nothing is selected or the bound table has no nombre column. Because it is
    ''' Shared, it works with any combo bound to a DataTable.
    ''' </summary>
    Private Shared Function NombreElegido(combo As ComboBox) As String
        Dim row As DataRowView = TryCast(combo.SelectedItem, DataRowView)
        If row Is Nothing OrElse Not row.Row.Table.Columns.Contains("nombre") Then Return ""
        Return Convert.ToString(row("nombre"))
    End Function

    ''' <summary>
    ''' Tries to select the dialog's surtidor directly. If that fails, it reloads the combo and
    ''' tries once more.
    ''' </summary>
    Private Sub BuscarSurtidorTactil()
        Using busqueda As New BusquedaSurtidorForm(Sesion.SucursalPrincipalID, "")
            If busqueda.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                cboSurtidor.SelectedValue = busqueda.SelectedSurtidorId
                ' The Throw jumps into the reload path whenever the combo did not take the id.
                ' This also happens when cajaPideSurtidor is False, because the selection then
                ' reads as Nothing, which becomes 0.
                If ObtenerSurtidorSeleccionado().GetValueOrDefault() <> busqueda.SelectedSurtidorId Then Throw New InvalidOperationException()
            Catch
                ' Surtidor creado sobre la marcha; el combo se recarga y se elige.
                CargarSurtidores()
                Try
                    cboSurtidor.SelectedValue = busqueda.SelectedSurtidorId
                Catch
                    ' No se pudo elegir; la venta sale sin surtidor.
                End Try
            End Try
        End Using
    End Sub

    ''' <summary>Muestra el surtidor solo en cajas que lo piden.</summary>
    Private Sub AplicarVisibilidadSurtidor(pide As Boolean)
        ' The flag is set first because CargarSurtidores, called below, reads the selection
        ' through ObtenerSurtidorSeleccionado, which checks this flag.
        cajaPideSurtidor = pide
        lblSurtidor.Visible = pide
        btnSurtidorSel.Visible = pide
        If btnBuscarSurtidor IsNot Nothing Then btnBuscarSurtidor.Visible = pide
        btnEnviarSurtidor.Visible = pide
        ' The button to create a surtidor needs either the posSurtidores or the posVenta
        ' permission.
        If btnNuevoSurtidor IsNot Nothing Then btnNuevoSurtidor.Visible = pide AndAlso (Sesion.TienePermiso("posSurtidores") OrElse Sesion.TienePermiso("posVenta"))
        ' The list is loaded only the first time the surtidor controls are shown; later calls keep
        ' the existing DataSource.
        If pide AndAlso cboSurtidor.DataSource Is Nothing Then CargarSurtidores()
    End Sub

    ''' <summary>
    ''' Only 0 (the walk-in customer) maps to Nothing here. Negative ids pass through, unlike in
    ''' ClienteActualId.
    ''' </summary>
    Private Function ObtenerClienteSeleccionado() As Integer?
        Dim row As DataRowView = TryCast(cboCliente.SelectedItem, DataRowView)
        If row Is Nothing Then Return Nothing
        Dim id As Integer = Convert.ToInt32(row("id"))
        If id = 0 Then Return Nothing
        Return id
    End Function

    Private Sub TxtCodigoKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' SuppressKeyPress keeps the Enter key from reaching the text box after it has been
            ' handled here.
            e.SuppressKeyPress = True
            Dim filtro As String = txtCodigo.Text.Trim()
            If filtro.Length = 0 Then Exit Sub

            ' Codigo de ticket: abre su liquidacion.
            If cobraEstaCaja AndAlso filtro.StartsWith("TKT", StringComparison.OrdinalIgnoreCase) Then
                AbrirLiquidacionTicket(filtro)
                Return
            End If

            ' Codigo exacto: agrega el articulo y limpia el campo.
            Dim articuloId As Integer? = BuscarArticuloExacto(filtro)
            If articuloId.HasValue Then
                AgregarArticulo(articuloId.Value)
                txtCodigo.Clear()
                Exit Sub
            End If

            ' Cualquier otra cosa abre el buscador con el texto como filtro.
            AbrirBuscador(filtro)
        End If
    End Sub

    Private Function BuscarArticuloExacto(texto As String) As Integer?
        Return ClienteApi.BuscarArticuloExacto(texto, False)
    End Function

    Private Sub AbrirLiquidacionTicket(codigo As String)
        Dim ticketId As Long
        ' The first three characters are dropped. For example, "TKT1024" gives ticket 1024, while
        ' "TKT" alone or "TKTabc" fails to parse and shows the warning.
        If Not Long.TryParse(codigo.Substring(3), ticketId) Then
            MessageBox.Show("Codigo de ticket invalido: " & codigo, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCodigo.Clear()
            Exit Sub
        End If
        ' The dialog is modal. The field is cleared and focused afterwards whatever the dialog
        ' returned.
        Using f As New LiquidarTicketForm(ticketId)
            f.ShowDialog(Me)
        End Using
        txtCodigo.Clear()
        txtCodigo.Focus()
    End Sub

    Private Sub AbrirBuscador(Optional filtroInicial As String = "")
        ' This path always passes True, so an empty or all-zero-stock result gets a message.
        MostrarResultadosBusqueda((If(filtroInicial, "")).Trim(), True)
    End Sub

    Private Sub MostrarResultadosBusqueda(filtroInicial As String, avisarSiVacio As Boolean)
        Dim texto As String = (If(filtroInicial, "")).Trim()
        ' Empty text restores the full catalog through CargarProductos instead of searching.
        If texto = "" Then
            CargarProductos()
            txtCodigo.Focus()
            Exit Sub
        End If
        ' The zero-stock notice needs both a warehouse and the branch's posOcultaSinExistencia
        ' setting.
        Dim almacenId? As Integer = ObtenerAlmacenSeleccionado()
        ' Con posOcultaSinExistencia la matriz omite los articulos sin existencia; en la busqueda se ven marcados EN 0.
        Dim ocultaSinExistencia As Boolean = almacenId.HasValue AndAlso _
                ClienteApi.PosOcultaSinExistencia(Sesion.SucursalPrincipalID)
        Dim encontrados As DataTable
        Try
            ' If the search throws, the current product list is left unchanged.
            encontrados = ClienteApi.BuscarArticulos(texto, almacenId, False, False, "VENTA", False)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try
        Dim enCero As Func(Of DataRow, Boolean) = Function(r) Not CBoolTabla(r, "tiene_existencia")
        ' Aviso propio si la busqueda encontro articulos sin existencia (para distinguir "no lo hay" de "no hay en EXISTENCIA").
        Dim hayEnCero As Boolean = ocultaSinExistencia AndAlso encontrados.Rows.Count > 0 AndAlso _
                encontrados.Rows.Cast(Of DataRow)().All(enCero)

        ' The result list replaces what was on screen, so the highlighted botonLineaActivo goes
        ' back to the default color and is cleared.
        If botonLineaActivo IsNot Nothing Then
            botonLineaActivo.BackColor = SystemColors.Control
            botonLineaActivo = Nothing
        End If

        productosFiltrados.Rows.Clear()
        For Each fila As DataRow In encontrados.Rows
            ' Rows.Add fills columns by position, so these values must follow productosFiltrados'
            ' column order. imagen_hash becomes "" when the search result lacks that column.
            productosFiltrados.Rows.Add(fila("id"), fila("codigo"), fila("descripcion"), fila("precio_venta1"),
                                        If(encontrados.Columns.Contains("imagen_hash"), fila("imagen_hash"), ""),
                                        enCero(fila))
        Next
        ' New results always start on the first page.
        paginaProductos = 0
        MostrarPaginaProductos()
        ' Messages appear only when avisarSiVacio is True; the live filter in
        ' FiltrarMientrasEscribe passes False so typing is never interrupted.
        If avisarSiVacio Then
            If encontrados.Rows.Count = 0 Then
                MessageBox.Show(Me, "Nada coincide con """ & texto & """.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf hayEnCero Then
                MessageBox.Show(Me, MensajeArticulosEnCero(texto, encontrados), Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If

        ' After an explicit search, the whole text is selected so the next entry replaces it.
        ' During live filtering, the caret goes to the end so typing continues. Both statements
        ' after Else belong to that branch.
        If avisarSiVacio Then txtCodigo.SelectAll() Else txtCodigo.SelectionStart = txtCodigo.TextLength : txtCodigo.SelectionLength = 0
        txtCodigo.Focus()
    End Sub

    ''' <summary>
    ''' With one match, the header names the article through NombreParaMostrar. With several, it
    ''' quotes the search text and gives the count, for example "4 articulos".
    ''' </summary>
    Private Function MensajeArticulosEnCero(texto As String, encontrados As DataTable) As String
        Dim quote As String = ChrW(34)
        ' El mensaje distingue entre uno solo y varios para no hablar en plural con un articulo.
        Dim encabezado As String
        If encontrados.Rows.Count = 1 Then
            encabezado = quote & NombreParaMostrar(encontrados.Rows(0)) & quote & " si esta en el catalogo, pero el sistema lo tiene en 0 en este almacen."
        Else
            encabezado = "Nada CON EXISTENCIA coincide con " & quote & texto & quote & ", pero " & _
                    encontrados.Rows.Count.ToString() & " articulos si estan en el catalogo con 0 en este almacen."
        End If
        Return encabezado & Environment.NewLine & Environment.NewLine & _
            If(encontrados.Rows.Count = 1, _
               "Si fisicamente lo tienes, ", "Si fisicamente los tienes, ") & _
            "hace falta una entrada de inventario." & Environment.NewLine & Environment.NewLine & _
            "Mientras tanto se muestra en la matriz, marcado EN 0."
    End Function

    ''' <summary>
    ''' Tries bold sizes from 30 down to 14 points with word wrap and keeps the first that fits. If
    ''' none fits, 14 points is used even if the text overflows. Blank text only clears the label
    ''' and keeps its font.
    ''' </summary>
    Private Sub PintarNombreArticulo(texto As String)
        lblArticuloSeleccionado.Text = texto
        If String.IsNullOrWhiteSpace(texto) Then Exit Sub
        ' Leaves a margin of 6 pixels in width and 4 in height inside the label.
        Dim disponible As New Size(lblArticuloSeleccionado.Width - 6, lblArticuloSeleccionado.Height - 4)
        For puntos As Integer = 30 To 14 Step -1
            Using fuente As New Font("Segoe UI", puntos, FontStyle.Bold)
                Dim medido = TextRenderer.MeasureText(texto, fuente, disponible, TextFormatFlags.WordBreak)
                If medido.Height <= disponible.Height AndAlso medido.Width <= disponible.Width Then
                    ' A new Font is built because the measuring font is disposed when the Using
                    ' block ends.
                    AsignarFuenteArticulo(New Font(fuente, FontStyle.Bold))
                    Exit Sub
                End If
            End Using
        Next
        AsignarFuenteArticulo(New Font("Segoe UI", 14, FontStyle.Bold))
    End Sub

    Private Sub AsignarFuenteArticulo(nueva As Font)
        Dim anterior As Font = lblArticuloSeleccionado.Font
        lblArticuloSeleccionado.Font = nueva
        ' The old font is disposed only when it belongs to the label alone: not the new font, not
        ' Control.DefaultFont, and not the parent's font, which the label may share.
        If anterior IsNot Nothing AndAlso anterior IsNot nueva AndAlso anterior IsNot Control.DefaultFont AndAlso
            anterior IsNot lblArticuloSeleccionado.Parent?.Font Then anterior.Dispose()
    End Sub

    ''' <summary>
    ''' The keyboard is placed only when it is opening. Existing text in the field is searched right
    ''' away, with messages on.
    ''' </summary>
    Private Sub AbrirBusquedaTactil()
        If Not tecladoBusqueda.Visible Then
            ColocarTecladoBajoElCampo()
            tecladoBusqueda.Visible = True
            tecladoBusqueda.BringToFront()
        End If
        txtCodigo.Focus()
        Dim filtro As String = txtCodigo.Text.Trim()
        If filtro <> "" Then MostrarResultadosBusqueda(filtro, True)
    End Sub
    Private Sub AlternarTecladoBusqueda()
        If tecladoBusqueda.Visible Then
            CerrarTecladoBusqueda()
            Return
        End If
        AbrirBusquedaTactil()
    End Sub

    Private Sub ColocarTecladoBajoElCampo()
        ' Abre arriba si el campo esta cerca del fondo.
        Dim coords As Point = txtCodigo.Parent.PointToScreen(New Point(txtCodigo.Left, txtCodigo.Bottom))
        Dim cliente As Point = PointToClient(coords)
        Dim x As Integer = cliente.X
        Dim y As Integer = cliente.Y + 6
        ' Clamps the keyboard against the right edge. For example, with a client width of 1000, a
        ' keyboard 400 wide and x = 700, x becomes 600.
        If x + tecladoBusqueda.Width > ClientSize.Width Then x = Math.Max(0, ClientSize.Width - tecladoBusqueda.Width)
        ' Example: client height 700, field bottom 500, keyboard height 300. Since 506 + 300 >
        ' 700, the keyboard goes above the field; with the field top at 470, y = 470 - 6 - 300 =
        ' 164.
        If y + tecladoBusqueda.Height > ClientSize.Height Then
            Dim cimaCampo As Point = PointToClient(txtCodigo.Parent.PointToScreen(New Point(txtCodigo.Left, txtCodigo.Top)))
            y = Math.Max(0, cimaCampo.Y - 6 - tecladoBusqueda.Height)
        End If
        tecladoBusqueda.Location = New Point(x, y)
    End Sub

    Private Sub EnviarConSurtidor(sender As Object, e As EventArgs)
        ' Con tickets en memoria un envio se perderia al cerrar la caja.
        If franjaTickets.EnMemoria Then
            MessageBox.Show(Me, "Esta caja guarda sus tickets en memoria, asi que un envio se perderia al cerrarla." & Environment.NewLine &
                "Cambia la caja a tickets en el servidor (Catalogos > Cajas) para poder enviar.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' El surtidor es obligatorio para enviar.
        Dim surtidor? As Integer = ObtenerSurtidorSeleccionado()
        If Not surtidor.HasValue OrElse surtidor.Value <= 0 Then
            MessageBox.Show(Me, "Elige el surtidor que se lleva la mercancia antes de enviar.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The missing surtidor or customer only opens its picker and stops, so the user has to
            ' press send again after choosing.
            BuscarSurtidorTactil()
            Exit Sub
        End If
        ' El cliente es a quien se le va a liquidar; no se envia a consumidor final.
        Dim cliente? As Integer = ObtenerClienteSeleccionado()
        If Not cliente.HasValue OrElse cliente.Value <= 0 Then
            MessageBox.Show(Me, "Elige el cliente antes de enviar: es a quien se le va a liquidar.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            BuscarClienteTactil()
            Exit Sub
        End If
        ' A ticket id above zero means the send produced a ticket. Only then is a send slip
        ' printed.
        Dim ticketId As Long = franjaTickets.Enviar(surtidor.Value)
        ' Se imprime el ticket del envio; si falla, se avisa.
        If ticketId > 0 Then
            ' The lambda leaves building the slip to IntentarImprimir. An empty string back means
            ' there is nothing to warn about.
            Dim aviso As String = TicketPos.IntentarImprimir(Function() ArmarTicketEnvio(ticketId))
            If aviso <> "" Then
                MessageBox.Show(Me, aviso.Trim(), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub

    Private Sub CerrarTecladoBusqueda()
        tecladoBusqueda.Visible = False
        txtCodigo.Focus()
    End Sub

    ''' <summary>
    ''' Pushes the product matrix's content below the visible keyboard by setting the top padding.
    ''' For example, a keyboard bottom at screen y 520 and a matrix top at 400 give padding 126. A
    ''' hidden keyboard gives 0.
    ''' </summary>
    Private Sub DespejarMatrizBajoTeclado()
        Dim inicioY As Integer = 0
        If tecladoBusqueda.Visible Then
            Dim bottom As Integer = PointToScreen(New Point(0, tecladoBusqueda.Bottom)).Y
            Dim topMatriz As Integer = panelProductos.PointToScreen(Point.Empty).Y
            inicioY = Math.Max(0, bottom - topMatriz + 6)
        End If
        ' Padding is assigned only when it changes, which avoids a layout pass each time.
        If panelProductos.Padding.Top <> inicioY Then
            panelProductos.Padding = New Padding(panelProductos.Padding.Left, inicioY, panelProductos.Padding.Right, panelProductos.Padding.Bottom)
        End If
    End Sub

    ''' <summary>
    ''' Works only while the search keyboard is open. Two or more characters start a silent search,
    ''' one character does nothing, and an empty field restores the full catalog.
    ''' </summary>
    Private Sub FiltrarMientrasEscribe()
        If Not tecladoBusqueda.Visible Then Exit Sub
        Dim filtro As String = txtCodigo.Text.Trim()
        If filtro.Length < 2 Then
            If filtro.Length = 0 Then CargarProductos()
            Exit Sub
        End If
        MostrarResultadosBusqueda(filtro, False)
    End Sub

    Private Sub PintarModoCaptura()
        ' The button caption and its green tint both follow modoRapidoCaja.
        ConfigurarBotonCuadrado(btnModoCaptura, If(modoRapidoCaja, "Modo Rapido", "Modo Normal"), ColumnaBoton(4), FilaBoton1)
        btnModoCaptura.BackColor = If(modoRapidoCaja, Color.FromArgb(215, 245, 215), SystemColors.Control)
    End Sub

    Private Sub PintarModoRenglones()
        ConfigurarBotonCuadrado(btnModoRenglones, If(modoDetalleCaja, "Detalle", "Agrupado"), ColumnaBoton(2), FilaBoton2)
        btnModoRenglones.BackColor = If(modoDetalleCaja, Color.FromArgb(255, 240, 200), SystemColors.Control)
    End Sub

    Private Sub AlternarModoRenglones(sender As Object, e As EventArgs)
        ' The mode can be switched only when the register allows "AMBOS". The change takes effect
        ' locally first and is then saved on cajaDelTurnoId. Without a register id it stays for
        ' this session only, with no message. A failed save keeps the local change and shows a
        ' warning.
        If modoRenglonesPermitido <> "AMBOS" Then Exit Sub
        modoDetalleCaja = Not modoDetalleCaja
        PintarModoRenglones()
        Try
            If cajaDelTurnoId.HasValue Then ClienteApi.GuardarCajaModoDetalle(cajaDelTurnoId.Value, modoDetalleCaja)
        Catch ex As Exception
            MessageBox.Show(Me, "El modo cambio para esta sesion, pero no se pudo guardar en la caja: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        txtCantidad.Focus()
    End Sub

    Private Sub AlternarModoCaptura(sender As Object, e As EventArgs)
        ' Same rules as AlternarModoRenglones: only under "AMBOS", local first, then saved on the
        ' register when there is one.
        If modoCapturaPermitido <> "AMBOS" Then Exit Sub
        modoRapidoCaja = Not modoRapidoCaja
        PintarModoCaptura()
        Try
            If cajaDelTurnoId.HasValue Then ClienteApi.GuardarCajaModoRapido(cajaDelTurnoId.Value, modoRapidoCaja)
        Catch ex As Exception
            MessageBox.Show(Me, "El modo cambio para esta sesion, pero no se pudo guardar en la caja: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        txtCantidad.Focus()
    End Sub

    Private Function ObtenerAlmacenSeleccionado() As Integer?
        ' No user choice is involved; this is the value set by CargarAlmacenPredeterminado and may
        ' be Nothing.
        Return almacenPredeterminadoId
    End Function

    ''' <summary>
    ''' Collects the cart lines in detalle with the same article and warehouse, keeping quantity and
    ''' unit. A DBNull unit becomes Nothing, and no match gives an empty list.
    ''' </summary>
    Private Function ObtenerLineasCarritoExistentes(articuloId As Integer, almacenId As Integer) As List(Of LineaCarritoExistenteDTO)
        Dim lineas As New List(Of LineaCarritoExistenteDTO)
        For Each fila As DataRow In detalle.Rows
            If Convert.ToInt32(fila("articulo_id")) = articuloId AndAlso Convert.ToInt32(fila("almacen_id")) = almacenId Then
                lineas.Add(New LineaCarritoExistenteDTO() With {
                    .Cantidad = Convert.ToDecimal(fila("cantidad")),
                    .UnidadId = If(IsDBNull(fila("unidad_id")), CType(Nothing, Integer?), Convert.ToInt32(fila("unidad_id")))
                })
            End If
        Next
        Return lineas
    End Function

#End Region

End Class
