''' <summary>
''' Surtir (enviar) los renglones pendientes de una solicitud de traspaso desde el
''' almacén elegido. El almacén y la sucursal que envían los pone quien despacha.
''' </summary>
Public Class SurtirTraspasoForm
    Inherits Form

    ' Modo del traslado: true = se puede enviar a cualquier sucursal (pedido desde otra),
    ' false = envío normal de surtido a la sucursal de la solicitud.
    Private ReadOnly permitirOtraSucursal As Boolean

    Private ReadOnly cboSucursal As New ComboBox()
    Private ReadOnly cboAlmacen As New ComboBox()

    ' Folio visible del pedido vinculado y barra de resumen.
    Private ReadOnly lblSolicitud As New Label() With {
        .Text = "(ninguna)", .Font = New Font("Segoe UI", 10, FontStyle.Bold), .AutoEllipsis = True}
    Private ReadOnly lblResumen As New Label() With {.AutoSize = False, .Font = New Font("Segoe UI", 11, FontStyle.Bold),
        .TextAlign = ContentAlignment.MiddleLeft, .Padding = New Padding(10, 0, 10, 0), .Visible = False}
    Private ReadOnly txtObservaciones As New TextBox()
    Private ReadOnly grid As New DataGridView()
    Private solicitudSeleccionadaId As Long?
    Private etiquetaSolicitud As String = ""
    Private cargando As Boolean
    ' Cierra el pedido descartando lo que falta (lo ya enviado se conserva). Queda
    ' deshabilitado hasta que se carga un pedido.
    Private ReadOnly btnDescartar As New Button() With {.Text = "Descartar lo pendiente"}

    Public Sub New(permitirOtraSucursal As Boolean,
                   Optional solicitudId As Long? = Nothing,
                   Optional etiqueta As String = "")
        Me.permitirOtraSucursal = permitirOtraSucursal
        Text = If(permitirOtraSucursal, "Enviar traspaso (pedido de otra sucursal)", "Surtir traspaso")
        Dim area = Screen.PrimaryScreen.WorkingArea
        ' The window size is capped at the primary screen's working area so it fits on small touch
        ' screens.
        Width = Math.Min(1180, area.Width)
        Height = Math.Min(720, area.Height)
        MinimumSize = New Size(Math.Min(780, area.Width), Math.Min(520, area.Height))
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        cargando = True
        CargarSucursales()
        ' Default = almacén de la caja en la que está parado (si trae una sesión abierta).
        ElegirAlmacenDeLaCaja(cboSucursal, cboAlmacen)
        cargando = False
        ' Tema visual y teclado flotante para capturar la cantidad y las observaciones
        ' en pantallas táctiles.
        TemaVisual.AplicarTema(Me)
        TecladoFlotante.EnlazarCantidadTactil(grid, "Cantidad", "Descripcion")
        TecladoFlotante.Vincular(txtObservaciones, "Observaciones del envio")
        ' Abrir desde una solicitud específica: se carga al mostrarse el formulario.
        If solicitudId.HasValue Then AddHandler Shown, Sub() CargarSolicitud(solicitudId.Value, etiqueta)
    End Sub

    ''' <summary>
    ''' Deja preseleccionada la sucursal y el almacén de la caja donde está parado quien
    ''' surte/envía. Si no hay sesión de caja abierta o la caja no tiene almacén, no se
    ''' fuerza nada.
    ''' </summary>
    Friend Shared Sub ElegirAlmacenDeLaCaja(cboSuc As ComboBox, cboAlm As ComboBox)
        Try
            Dim sesionCaja = ClienteApi.ObtenerSesionAbiertaDelUsuario(Sesion.SucursalPrincipalID, Sesion.UsuarioActualID)
            If sesionCaja Is Nothing OrElse Not sesionCaja.CajaId.HasValue Then Return
            Dim caja = ClienteApi.ObtenerCajasParaPuntoVenta(sesionCaja.SucursalId, "").FirstOrDefault(
                Function(c) c.Id = sesionCaja.CajaId.Value)
            If caja Is Nothing OrElse Not caja.AlmacenId.HasValue Then Return
            ' The branch is set before the warehouse because its SelectedIndexChanged handler
            ' reloads cboAlmacen. Setting the warehouse first would pick from the old list.
            cboSuc.SelectedValue = sesionCaja.SucursalId
            cboAlm.SelectedValue = caja.AlmacenId.Value
        Catch
            ' Sin la caja preseleccionada el flujo normal sigue disponible.
        End Try
    End Sub

    Private Sub Construir()
        ' Layout uses the client size at build time. The anchors handle later resizing.
        Dim anchoUtil = ClientSize.Width - 40

        Controls.Add(New Label() With {.Text = "Sucursal", .Left = 20, .Top = 20, .Width = 70})
        cboSucursal.SetBounds(100, 17, 220, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        AddHandler cboSucursal.SelectedIndexChanged, Sub() CargarAlmacenes()
        Controls.Add(cboSucursal)

        Controls.Add(New Label() With {.Text = "Almacen que envia", .Left = 340, .Top = 20, .Width = 115})
        cboAlmacen.SetBounds(460, 17, 260, 24)
        cboAlmacen.DropDownStyle = ComboBoxStyle.DropDownList
        ' Al cambiar el almacén se recarga el pedido con las existencias de ese almacén.
        AddHandler cboAlmacen.SelectedIndexChanged,
            Sub()
                ' Changing the warehouse reloads the whole request, so every amount already typed
                ' is replaced by new starting quantities based on that warehouse's stock. The
                ' cargando flag keeps this from firing while the constructor fills and preselects
                ' the combos.
                If Not cargando AndAlso solicitudSeleccionadaId.HasValue Then CargarSolicitud(solicitudSeleccionadaId.Value, etiquetaSolicitud)
            End Sub
        Controls.Add(cboAlmacen)

        ' La solicitud se elige en el buscador de pedidos pendientes de surtido.
        Dim b As New Button() With {.Text = "Buscar pedido pendiente...", .Left = 20, .Top = 54, .Width = 220, .Height = 30}
        AddHandler b.Click, AddressOf BuscarSolicitud
        Controls.Add(b)
        Controls.Add(New Label() With {.Text = "Pedido:", .Left = 260, .Top = 60, .Width = 60})
        lblSolicitud.SetBounds(320, 58, anchoUtil - 300, 24)
        lblSolicitud.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(lblSolicitud)

        ' Resumen de cuánto alcanza (se llena cuando hay un pedido cargado).
        lblResumen.SetBounds(20, 92, anchoUtil, 40)
        lblResumen.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(lblResumen)

        ' El renglón entero pinta de rojo cuando no alcanza o cuando se envía de más.
        ' Solo la cantidad a enviar es editable.
        grid.SetBounds(20, 140, anchoUtil, ClientSize.Height - 140 - 100)
        grid.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        grid.SelectionMode = DataGridViewSelectionMode.CellSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' El estado se recalcula al terminar de editar; los errores de captura se ignoran.
        AddHandler grid.CellEndEdit, Sub(s, ev) Recalcular()
        ' An invalid value typed into a numeric cell does not raise an exception dialog.
        AddHandler grid.DataError, Sub(s, ev) ev.ThrowException = False
        Controls.Add(grid)
        InicializarGrid()

        Dim lobs As New Label() With {.Text = "Observaciones", .Left = 20, .Top = ClientSize.Height - 88, .Width = 100,
            .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom}
        Controls.Add(lobs)
        txtObservaciones.SetBounds(130, ClientSize.Height - 91, anchoUtil - 110, 24)
        txtObservaciones.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.Add(txtObservaciones)

        Dim btn As New Button() With {.Text = "Enviar", .Left = 20, .Top = ClientSize.Height - 54, .Width = 200, .Height = 40,
            .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom}
        AddHandler btn.Click, AddressOf Guardar
        Controls.Add(btn)

        ' "Descartar lo pendiente": cierra el pedido quedándose con lo hecho.
        btnDescartar.SetBounds(btn.Right + 12, btn.Top, 220, 40)
        btnDescartar.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        btnDescartar.Enabled = False
        AddHandler btnDescartar.Click, AddressOf DescartarClick
        Controls.Add(btnDescartar)
    End Sub

    Private Sub DescartarClick(sender As Object, e As EventArgs)
        ' The form is cleared only when the request was actually closed. A cancelled or failed
        ' close keeps it loaded.
        If solicitudSeleccionadaId.HasValue AndAlso DescartarPendiente(Me, solicitudSeleccionadaId.Value, lblSolicitud.Text, txtObservaciones.Text.Trim()) Then
            InicializarGrid()
            txtObservaciones.Clear()
            lblSolicitud.Text = "(ninguna)"
            solicitudSeleccionadaId = Nothing
            etiquetaSolicitud = ""
            btnDescartar.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Cierra el pedido descartando lo no surtido (queda lo hecho hasta hoy, no se
    ''' mueve inventario).
    ''' </summary>
    Friend Shared Function DescartarPendiente(owner As IWin32Window, solicitudId As Long, folio As String, nota As String) As Boolean
        ' No is the default button, so pressing Enter does not close the request.
        If MessageBox.Show(owner, "¿Descartar lo pendiente del pedido " & folio & "?" & vbCrLf & vbCrLf &
                "El pedido se cierra: lo que falta ya no se enviara y quien lo pidio lo vera cerrado." & vbCrLf &
                "No se mueve inventario; lo que ya se envio sigue su curso.",
                "Descartar lo pendiente", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return False
        Try
            ' The user's note is added to the closing reason only when it is not empty.
            ClienteApi.CerrarSolicitudTraspaso(solicitudId, Sesion.UsuarioActualID,
                "Descartado lo pendiente por " & Sesion.NombreUsuarioActual & If(nota <> "", ": " & nota, ""))
        Catch ex As Exception
            MessageBox.Show(owner, "No se descarto: " & ex.Message, "Descartar lo pendiente", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
        MessageBox.Show(owner, "Listo: el pedido " & folio & " quedo cerrado y lo pendiente descartado.",
            "Descartar lo pendiente", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return True
    End Function

    Private Sub InicializarGrid()
        Dim t As New DataTable()
        t.Columns.Add("ArticuloId", GetType(Integer))
        t.Columns.Add("Codigo", GetType(String))
        t.Columns.Add("Descripcion", GetType(String))
        t.Columns.Add("Pedido", GetType(Decimal))
        t.Columns.Add("Enviado", GetType(Decimal))
        t.Columns.Add("Pendiente", GetType(Decimal))
        t.Columns.Add("Existencia", GetType(Decimal))
        t.Columns.Add("Cantidad", GetType(Decimal))
        t.Columns.Add("Unidad", GetType(String))
        t.Columns.Add("Estado", GetType(String))
        t.Columns.Add("SinLimite", GetType(Boolean))
        t.Columns.Add("UnidadId", GetType(Integer))
        t.Columns.Add("DetalleReferenciaId", GetType(Long))
        grid.DataSource = t
        ' Columnas ocultas: solo soporte para armar el envío, no se muestran al usuario.
        For Each col As String In {"ArticuloId", "UnidadId", "DetalleReferenciaId", "SinLimite"}
            ' Helper columns hold the ids and flags needed to build each shipment line.
            If grid.Columns.Contains(col) Then grid.Columns(col).Visible = False
        Next
        ' Orden de lectura: el código, luego lo que piden, lo pedido, lo que ya se mandó,
        ' lo que falta, lo que hay y lo que vas a mandar.
        ConfigurarColumna("Codigo", "Codigo", 70, True)
        ConfigurarColumna("Descripcion", "Lo que piden", 200, True)
        ConfigurarColumna("Pedido", "Pedido", 70, True)
        ConfigurarColumna("Enviado", "Ya enviado", 75, True)
        ConfigurarColumna("Pendiente", "Pendiente", 75, True)
        ConfigurarColumna("Existencia", "Hay aqui", 75, True)
        ConfigurarColumna("Cantidad", "A enviar", 80, False)
        ConfigurarColumna("Unidad", "Unidad", 55, True)
        ConfigurarColumna("Estado", "Estado", 120, True)
        ' La columna donde se captura sobresale con fondo amarillo suave.
        If grid.Columns.Contains("Cantidad") Then
            grid.Columns("Cantidad").DefaultCellStyle.BackColor = Color.LightYellow
            grid.Columns("Cantidad").DefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        End If
        lblResumen.Visible = False
    End Sub

    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer, soloLectura As Boolean)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).FillWeight = ancho
            grid.Columns(nombre).ReadOnly = soloLectura
        End If
    End Sub

    Private Sub CargarSucursales()
        Dim dt = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
        cboSucursal.DataSource = dt
    End Sub

    Private Sub CargarAlmacenes()
        ' While a combo is being bound, SelectedValue can be the DataRowView instead of the id.
        ' CInt on it would throw, so that case is skipped.
        If cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView Then Return
        Dim dt = ClienteApi.ObtenerAlmacenesDeSucursalParaCombo(CInt(cboSucursal.SelectedValue))
        ' Se ofrecen solo los almacenes que el usuario tiene asignados.
        dt = Sesion.FiltrarAlmacenesPermitidos(dt, "id")
        cboAlmacen.DisplayMember = "etiqueta"
        cboAlmacen.ValueMember = "id"
        cboAlmacen.DataSource = dt
    End Sub

    Private Function AlmacenElegido() As Integer?
        ' Returns Nothing unless the value parses as a positive id. The pending-lines query then
        ' receives no warehouse.
        If cboAlmacen.SelectedValue Is Nothing OrElse TypeOf cboAlmacen.SelectedValue Is DataRowView Then Return Nothing
        Dim idAlmacen As Integer
        If Integer.TryParse(Convert.ToString(cboAlmacen.SelectedValue), idAlmacen) AndAlso idAlmacen > 0 Then
            Return idAlmacen
        End If
        Return Nothing
    End Function

    Private Sub BuscarSolicitud(sender As Object, e As EventArgs)
        ' Without both values, the search and the pending-lines query have no branch or warehouse
        ' to use.
        If cboSucursal.SelectedValue Is Nothing OrElse cboAlmacen.SelectedValue Is Nothing Then
            MessageBox.Show("Selecciona primero la sucursal y el almacen que va a enviar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' En modo de pedido de otra sucursal se buscan las solicitudes de TODAS; en modo
        ' normal de surtido, solo las dirigidas a la sucursal elegida.
        Dim sucDestino As Integer? = If(permitirOtraSucursal, CType(Nothing, Integer?),
            CType(CInt(cboSucursal.SelectedValue), Integer?))
        Using bus As New BuscarDocumentoCadenaForm("TRASPASO_CICLO", 1, "", Nothing, True, Not permitirOtraSucursal,
                                                  False, sucDestino)
            If bus.ShowDialog(Me) <> DialogResult.OK Then Return
            ' An empty label makes the request show as "#" followed by its id.
            CargarSolicitud(bus.SelectedDocumentoId, "")
        End Using
    End Sub

    ''' <summary>Carga los renglones pendientes de la solicitud elegida, con la existencia
    ''' del almacén que envía.</summary>
    Private Sub CargarSolicitud(solicitudId As Long, etiqueta As String)
        solicitudSeleccionadaId = solicitudId
        etiquetaSolicitud = etiqueta
        lblSolicitud.Text = If(String.IsNullOrWhiteSpace(etiqueta), "#" & solicitudId.ToString(), etiqueta)
        btnDescartar.Enabled = True
        ' The table always exists because Construir calls InicializarGrid. Rows are cleared before
        ' the read, so a failed read leaves an empty grid.
        Dim t = TryCast(grid.DataSource, DataTable)
        t.Rows.Clear()
        Dim pend As DataTable
        Try
            pend = ClienteApi.ObtenerLineasPendientesSurtido(solicitudId, AlmacenElegido())
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer los productos del pedido: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' A request with nothing pending cannot be discarded from here, so the button is turned
        ' off again.
        If pend.Rows.Count = 0 Then
            Pintar("Ese pedido ya no tiene nada pendiente de enviar.", False)
            btnDescartar.Enabled = False
            Return
        End If
        For Each r As DataRow In pend.Rows
            ' A missing unit is stored as DBNull and sent as Nothing.
            Dim unidadId As Integer? = If(r.IsNull("unidad_id"), CType(Nothing, Integer?), CType(Convert.ToInt32(r("unidad_id")), Integer?))
            Dim pendiente As Decimal = Num(r("pendiente"))
            ' La cantidad a enviar sale inicializada con lo pendiente, sin pasar de lo que
            ' hay en existencia (salvo artículos sin límite o sin existencia conocida).
            Dim sinLimite As Boolean = pend.Columns.Contains("sin_limite") AndAlso Not r.IsNull("sin_limite") AndAlso Convert.ToBoolean(r("sin_limite"))
            ' Unknown stock stays DBNull rather than 0, so Recalcular reports "Se envia" for it
            ' instead of "No hay".
            Dim existencia As Object = If(pend.Columns.Contains("existencia") AndAlso Not r.IsNull("existencia"),
                CType(Num(r("existencia")), Object), DBNull.Value)
            ' The starting amount is the pending quantity capped at stock and never below zero.
            ' With 10 pending, 4 on hand gives 4, -2 gives 0, and 15 gives 10. Rows with no limit,
            ' or with unknown stock, start at the full pending quantity.
            Dim cantidadInic As Decimal = If(sinLimite OrElse existencia Is DBNull.Value, pendiente,
                Math.Max(0D, Math.Min(pendiente, CDec(existencia))))
            ' These values must follow the column order built in InicializarGrid. Pedido falls
            ' back to the pending quantity and Enviado to 0 when the service does not return those
            ' columns.
            t.Rows.Add(Convert.ToInt32(r("articulo_id")), r("codigo_articulo").ToString(), r("descripcion_articulo").ToString(),
                Col(pend, r, "pedido", pendiente), Col(pend, r, "enviado", 0D), pendiente, existencia, cantidadInic, r("unidad_codigo").ToString(), "",
                sinLimite,
                If(unidadId.HasValue, CType(unidadId.Value, Object), DBNull.Value), Convert.ToInt64(r("id")))
        Next
        Recalcular()
    End Sub

    ''' <summary>Convierte un valor posiblemente nulo (DBNull/Nothing) en Decimal.</summary>
    Private Shared Function Num(v As Object) As Decimal
        ' A null or DBNull value counts as 0, so an emptied amount cell is treated as nothing to
        ' send.
        If v Is Nothing OrElse IsDBNull(v) Then Return 0D
        Return Convert.ToDecimal(v)
    End Function

    ''' <summary>Lee una columna numérica del detalle con valor por omisión (compatibilidad
    ''' con versiones del servicio que aún no traen la columna).</summary>
    Private Shared Function Col(t As DataTable, f As DataRow, nombre As String, porOmision As Decimal) As Decimal
        ' A missing column or a null value both yield the given default.
        If Not t.Columns.Contains(nombre) OrElse f.IsNull(nombre) Then Return porOmision
        Return Convert.ToDecimal(f(nombre))
    End Function

    ''' <summary>Recalcula el estado de cada renglón y la barra de resumen: si se tiene todo
    ''' lo pedido, cuánto falta, cuánto no hay y si se envía de más.</summary>
    Private Sub Recalcular()
        Dim t = TryCast(grid.DataSource, DataTable)
        If t Is Nothing OrElse t.Rows.Count = 0 Then Return
        Dim faltantes As Integer = 0, sinExistencia As Integer = 0, deMas As Integer = 0
        For Each r As DataRow In t.Rows
            Dim pendiente As Decimal = Num(r("Pendiente")), cantidad As Decimal = Num(r("Cantidad"))
            ' SinLimite is always filled in CargarSolicitud, so it is never DBNull here.
            Dim sinLimite As Boolean = CBool(r("SinLimite"))
            Dim existencia As Decimal? = If(IsDBNull(r("Existencia")), CType(Nothing, Decimal?), Num(r("Existencia")))
            Dim estado As String
            If sinLimite OrElse Not existencia.HasValue Then
                estado = "Se envia"
            ElseIf existencia.Value <= 0D Then
                estado = "No hay" : faltantes += 1 : sinExistencia += 1
            ElseIf existencia.Value < pendiente Then
                estado = "Solo hay " & FormatoPos.CantidadPrecisa(existencia.Value) : faltantes += 1
            Else
                estado = "Alcanza"
            End If
            ' Enviar más de lo que hay también se avisa, sin cambiar la cantidad capturada.
            If existencia.HasValue AndAlso Not sinLimite AndAlso cantidad > existencia.Value Then
                estado &= " · envias de mas" : deMas += 1
            End If
            ' Un surtido parcial válido no debe leerse como "alcanza".
            If cantidad > 0D AndAlso cantidad < pendiente AndAlso estado = "Alcanza" Then
                estado = "Envias menos"
            End If
            r("Estado") = estado
        Next
        For Each filaG As DataGridViewRow In grid.Rows
            Dim t1 As String = Convert.ToString(filaG.Cells("Estado").Value)
            ' Row colour is chosen by matching the state text, so any rewording of "No hay", "Solo
            ' hay" or "de mas" in the loop above must also change here. "Envias menos" and "Se
            ' envia" are never coloured.
            filaG.DefaultCellStyle.BackColor = If(t1.StartsWith("No hay") OrElse t1.StartsWith("Solo hay") OrElse t1.Contains("de mas"),
                TemaVisual.FondoFaltante, Color.Empty)
        Next
        Dim n As Integer = t.Rows.Count
        ' The over-sending warning takes precedence over the shortage summary when both apply.
        If faltantes = 0 AndAlso deMas = 0 Then
            Pintar("Tenemos todo lo pedido: " & n & If(n = 1, " producto.", " productos."), True)
        ElseIf deMas > 0 Then
            Pintar("Vas a enviar mas de lo que hay en " & deMas & If(deMas = 1, " producto", " productos") &
                ": revisa la cantidad (marcados en rojo).", False)
        Else
            ' "alcanza" becomes "alcanzan" when more than one row falls short. The rows with no
            ' stock are a subset of faltantes.
            Pintar("No tenemos todo: " & faltantes & " de " & n & If(n = 1, " producto", " productos") &
                " no alcanza" & If(faltantes = 1, "", "n") &
                If(sinExistencia > 0, " (" & sinExistencia & " sin existencia)", "") &
                ". Se envia lo que hay; lo que falte queda pendiente en el pedido.", False)
        End If
    End Sub

    Private Sub Pintar(texto As String, bien As Boolean)
        lblResumen.Text = texto
        lblResumen.BackColor = If(bien, Color.FromArgb(220, 252, 231), TemaVisual.FondoFaltante)
        lblResumen.ForeColor = If(bien, Color.FromArgb(22, 101, 52), TemaVisual.Peligro)
        lblResumen.Visible = True
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' This guards only against an empty selection. The values are converted with CInt when the
        ' shipment is registered.
        If cboSucursal.SelectedValue Is Nothing OrElse cboAlmacen.SelectedValue Is Nothing Then
            MessageBox.Show("Selecciona sucursal y almacen que envia.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not solicitudSeleccionadaId.HasValue Then
            MessageBox.Show("Busca y elige el pedido a enviar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' This commits a cell still being edited so the value just typed reaches the DataTable
        ' before it is read. Ending the edit also triggers Recalcular.
        grid.EndEdit()
        Dim t = TryCast(grid.DataSource, DataTable)
        If t Is Nothing OrElse t.Rows.Count = 0 Then
            MessageBox.Show("No hay renglones para enviar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim lineas As New List(Of LineaSurtidoTraspasoDTO)
        For Each r As DataRow In t.Rows
            Dim cant As Decimal = Num(r("Cantidad"))
            ' Rows at zero or below are skipped rather than rejected, which allows a partial send.
            If cant <= 0D Then Continue For
            Dim pend As Decimal = Num(r("Pendiente"))
            ' A single row above its pending quantity stops the whole save, and nothing is sent.
            ' Sending more than the stock on hand is only flagged in the state column and is not
            ' blocked here.
            If cant > pend Then
                MessageBox.Show("'" & r("Descripcion").ToString() & "': no se puede enviar mas de lo pendiente (" & FormatoPos.CantidadPrecisa(pend) & ").", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' Se manda la cantidad capturada; enviar menos de lo pendiente es un envío
            ' parcial válido.
            lineas.Add(New LineaSurtidoTraspasoDTO With {
                .ArticuloId = CInt(r("ArticuloId")), .Cantidad = cant,
                .UnidadId = If(r.IsNull("UnidadId"), CType(Nothing, Integer?), CInt(r("UnidadId"))),
                .DetalleReferenciaId = Convert.ToInt64(r("DetalleReferenciaId"))})
        Next
        ' Every row may have been skipped at zero, which would leave nothing to register.
        If lineas.Count = 0 Then
            MessageBox.Show("Captura al menos una cantidad mayor a cero para enviar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim idMov As Long
        Try
            ' The code passed to the service depends only on the mode: "MS" when sending to any
            ' branch, "EA" for normal filling.
            Dim rama As String = If(permitirOtraSucursal, "MS", "EA")
            idMov = ClienteApi.RegistrarSurtidoTraspaso(CInt(cboAlmacen.SelectedValue), CInt(cboSucursal.SelectedValue),
                Sesion.UsuarioActualID, solicitudSeleccionadaId.Value, lineas, txtObservaciones.Text.Trim(), rama)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Renglones que quedaron con menos de lo pendiente.
        Dim pendientes As Integer = t.Rows.Cast(Of DataRow)().Count(Function(r) Num(r("Cantidad")) < Num(r("Pendiente")))
        ' The shipment is already registered at this point. A non-empty ticket note is added to
        ' the message and switches its icon to a warning.
        Dim notaTkt As String = TicketPos.IntentarAccion(Sub() TicketTraspasosPos.ImprimirDocumentoTraspaso(idMov))
        MessageBox.Show("Envio registrado (documento " & idMov & ")." &
            If(pendientes > 0, vbCrLf & pendientes & If(pendientes = 1, " producto queda", " productos quedan") & " pendiente(s) en el pedido; quien lo pidio lo ve al recibir.", "") &
            notaTkt, Text, MessageBoxButtons.OK, If(notaTkt = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))

        ' Si se quedó algo sin surtir, se pregunta si se descarta y se cierra el pedido.
        If pendientes > 0 AndAlso MessageBox.Show("Quedaron " & pendientes & " producto(s) sin surtir." & vbCrLf &
                "¿Descartar lo que falta y cerrar el pedido?" & vbCrLf &
                "(No = se queda pendiente para otro envio)", Text,
                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            ' If closing fails, only a warning is shown. The shipment stays registered and the
            ' form is still reset below.
            Try
                ClienteApi.CerrarSolicitudTraspaso(solicitudSeleccionadaId.Value,
                    Sesion.UsuarioActualID, "Descartado lo no surtido al enviar (documento " & idMov & ")")
                MessageBox.Show("Pedido cerrado: lo que faltaba quedo descartado.", Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
        ' Reached after every successful registration, whether or not the request was closed.
        InicializarGrid()
        txtObservaciones.Clear()
        lblSolicitud.Text = "(ninguna)"
        solicitudSeleccionadaId = Nothing
        etiquetaSolicitud = ""
    End Sub

End Class
