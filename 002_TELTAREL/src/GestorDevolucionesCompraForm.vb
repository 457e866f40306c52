' Lets a user find purchases by folio or by branch and date range, pick one, type how much of each
' line to return, and register a return to the supplier. Both searches feed
' MostrarResultadosCompras, which binds the purchase grid and calls CompraSeleccionada. That
' method loads the chosen purchase's lines with an added editable quantity column and enables the
' register button. Registrar validates those quantities, asks for confirmation and authorization,
' calls the API, tries to print a ticket and reloads the lines. CompraSeleccionada records the
' selected purchase id and its branch, which Registrar and the cancel dialog read later.
Partial Public Class GestorDevolucionesCompraForm

    ''' <summary>
    ''' Nothing when no purchase row is current; Registrar and AbrirCancelarDevolucion return early
    ''' while it has no value.
    ''' </summary>
    Private documentoSeleccionadoId As Long?
    ''' <summary>
    ''' Branch of the current purchase, set together with the id and passed to the authorization
    ''' request in Registrar.
    ''' </summary>
    Private sucursalCompraId As Integer
	''' <summary>
	''' Column appended to the lines table; CompraSeleccionada creates it and Registrar reads it, so
	''' both must use this one name.
	''' </summary>
	Private Const COL_CANTIDAD_DEVOLVER As String = "cantidad_devolver"

	Public Sub New()
		Text = "Gestor de devoluciones a proveedor"
		Width = 1080
		Height = 660
		StartPosition = FormStartPosition.CenterParent
		' Construir sets the combo to a drop-down list before CargarSucursales binds its data.
		Construir()
		CargarSucursales()
		ConteoGrid.FijarTope(gridCompras, 300)
		ConteoGrid.FijarSustantivo(gridCompras, "compras")
		TemaVisual.AplicarTema(Me)
	End Sub

	Private Sub Construir()
        Controls.Add(New Label() With {.Text = "Folio de la compra", .Left = 20, .Top = 20, .Width = 110})
        txtFolio.SetBounds(135, 17, 150, 26)
        Controls.Add(txtFolio)
		' Enter in the folio box starts the folio search; SuppressKeyPress keeps the key from
		' being passed on to the text box.
		AddHandler txtFolio.KeyDown, Sub(s, e)
										 If e.KeyCode = Keys.Enter Then
											 e.SuppressKeyPress = True
											 BuscarPorFolio()
										 End If
									 End Sub

		Dim btnFolio As New Button() With {.Text = "Buscar folio", .Left = 295, .Top = 15, .Width = 110}
        Controls.Add(btnFolio)
        AddHandler btnFolio.Click, Sub() BuscarPorFolio()

        Controls.Add(New Label() With {.Text = "Sucursal", .Left = 420, .Top = 20, .Width = 60})
        cboSucursal.SetBounds(485, 17, 150, 24)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        Controls.Add(cboSucursal)

        Controls.Add(New Label() With {.Text = "Desde", .Left = 645, .Top = 20, .Width = 45})
        dtpDesde.SetBounds(690, 17, 150, 24)
        ' The default range runs from five days back through today; BuscarPorFecha passes only the
        ' date parts.
        dtpDesde.Value = Date.Today.AddDays(-5)
        Controls.Add(dtpDesde)
        Controls.Add(New Label() With {.Text = "Hasta", .Left = 850, .Top = 20, .Width = 45})
        dtpHasta.SetBounds(895, 17, 150, 24)
        dtpHasta.Value = Date.Today
        Controls.Add(dtpHasta)

        Dim btnFecha As New Button() With {.Text = "Buscar por fecha (sin folio)", .Left = 20, .Top = 50, .Width = 220}
        Controls.Add(btnFecha)
        AddHandler btnFecha.Click, Sub() BuscarPorFecha()

        Controls.Add(New Label() With {.Text = "Compras encontradas", .Left = 20, .Top = 88, .Width = 200})
        gridCompras.SetBounds(20, 108, 1020, 140)
        gridCompras.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        gridCompras.ReadOnly = True
        gridCompras.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridCompras.MultiSelect = False
        gridCompras.AllowUserToAddRows = False
        gridCompras.RowHeadersVisible = False
        gridCompras.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(gridCompras)
        AddHandler gridCompras.SelectionChanged, AddressOf CompraSeleccionada

        lblCompra.SetBounds(20, 258, 1000, 20)
        lblCompra.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        lblCompra.Font = New Drawing.Font(lblCompra.Font, Drawing.FontStyle.Bold)
        Controls.Add(lblCompra)

        Controls.Add(New Label() With {.Text = "Renglones -- captura cuanto devolver de cada uno", .Left = 20, .Top = 282, .Width = 400})
        gridRenglones.SetBounds(20, 302, 1020, 245)
        gridRenglones.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        gridRenglones.SelectionMode = DataGridViewSelectionMode.CellSelect
        gridRenglones.AllowUserToAddRows = False
        gridRenglones.RowHeadersVisible = False
        gridRenglones.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(gridRenglones)

        Controls.Add(New Label() With {.Text = "Motivo de la devolucion (obligatorio)", .Left = 260, .Top = 558, .Width = 300, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left})
        txtMotivo.SetBounds(260, 578, 460, 26)
        txtMotivo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(txtMotivo)

        btnRegistrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(btnRegistrar)
        AddHandler btnRegistrar.Click, AddressOf Registrar

		' The permission is checked once, when the form is built, so the button stays hidden for
		' the form's lifetime if the session lacks it.
		Dim btnCancelar As New Button() With {.Text = "Cancelar una devolucion de la compra", .Left = 790, .Top = 584, .Width = 250, .Height = 36, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .Visible = Sesion.TienePermiso("cxpCancelarDevolucionCompra")}
		Controls.Add(btnCancelar)
		AddHandler btnCancelar.Click, Sub() AbrirCancelarDevolucion()
	End Sub

	Private Sub AbrirCancelarDevolucion()
		If Not documentoSeleccionadoId.HasValue Then
			MessageBox.Show("Elige primero la compra.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
			Return
		End If
		Dim compraId As Long = documentoSeleccionadoId.Value

		' The id is copied into a local before the dialog opens, and the lambdas use that copy;
		' the dialog receives one delegate that lists this purchase's returns and one that cancels
		' a return by id and reason.
		Using frm As New CancelarDevolucionForm("Devoluciones de la compra",
			Function() ClienteApi.ObtenerDevolucionesDeCompra(compraId),
			Function(devolucionId As Long, motivo As String) ClienteApi.CancelarDevolucionCompra(devolucionId, motivo))
			frm.ShowDialog(Me)
			' Reloading refreshes the "Ya devuelto" and "Disponible" figures after a cancellation.
			If frm.HuboCambios Then
				' Se recarga la compra seleccionada.
				CompraSeleccionada(gridCompras, EventArgs.Empty)
			End If
		End Using
	End Sub

	''' <summary>
	''' Builds the branch list, with 0 meaning no branch filter, followed by only the catalog
	''' branches the session may see.
	''' </summary>
	Private Sub CargarSucursales()
        Dim dtSuc As New DataTable()
        dtSuc.Columns.Add("id", GetType(Integer))
        dtSuc.Columns.Add("nombre", GetType(String))
        dtSuc.Rows.Add(0, "Todas (con acceso)")
        Dim catalogo As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
        For Each dr As DataRow In catalogo.Rows
            If Sesion.PuedeVerSucursal(dr("id")) Then
                dtSuc.Rows.Add(Convert.ToInt32(dr("id")), dr("nombre").ToString())
            End If
        Next
        cboSucursal.DataSource = dtSuc
        cboSucursal.DisplayMember = "nombre"
        cboSucursal.ValueMember = "id"
        ' When the session has a main branch, for example 3, it is preselected and a date search
        ' filters by branch 3; otherwise the "all" row stays selected.
        If Sesion.SucursalPrincipalID > 0 Then cboSucursal.SelectedValue = Sesion.SucursalPrincipalID
    End Sub

    Private Sub BuscarPorFolio()
        Dim folio As Long
        ' The text is trimmed and must parse as a whole number: " 1234 " searches folio 1234,
        ' while "A12" shows a warning and searches nothing.
        If Not Long.TryParse(txtFolio.Text.Trim(), folio) Then
            MessageBox.Show("Captura un folio valido.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        MostrarResultadosCompras(ClienteApi.BuscarComprasPorFolio(folio))
    End Sub

    Private Sub BuscarPorFecha()
        ' SelectedValue can be Nothing, or a DataRowView before ValueMember takes effect; both
        ' count as 0.
        Dim sucId As Integer = If(cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView, 0, CInt(cboSucursal.SelectedValue))
        ' A branch of 0 or less is sent as Nothing, meaning no branch filter.
        MostrarResultadosCompras(ClienteApi.BuscarComprasPorFecha(If(sucId <= 0, Nothing, CType(sucId, Integer?)), dtpDesde.Value.Date, dtpHasta.Value.Date))
    End Sub

    Private Sub MostrarResultadosCompras(ByVal dt As DataTable)
        gridCompras.DataSource = dt
        ' The id columns are hidden but stay bound, because CompraSeleccionada reads both of them
        ' from the current row.
        If gridCompras.Columns.Contains("id") Then gridCompras.Columns("id").Visible = False
        If gridCompras.Columns.Contains("sucursal_id") Then gridCompras.Columns("sucursal_id").Visible = False
        ConfigurarColumna(gridCompras, "folio", "Folio", 90)
        ConfigurarColumna(gridCompras, "fecha", "Fecha", 130)
        ConfigurarColumna(gridCompras, "sucursal", "Sucursal", 130)
        ConfigurarColumna(gridCompras, "proveedor", "Proveedor", 220)
        ConfigurarColumna(gridCompras, "total", "Total", 100)
        ConfigurarColumna(gridCompras, "estatus", "Estatus", 90)
        ConfigurarColumna(gridCompras, "saldo", "Saldo", 90)
        ' Any detail from an earlier purchase is dropped, and the lines of the row that binding
        ' made current are loaded, since clicking that row again raises no selection change.
        gridRenglones.DataSource = Nothing
        lblCompra.Text = ""
        documentoSeleccionadoId = Nothing
        btnRegistrar.Enabled = False
        CompraSeleccionada(gridCompras, EventArgs.Empty)
        ' The empty-result message comes after the reset, so the detail area is already cleared
        ' when it shows.
        If dt.Rows.Count = 0 Then
            MessageBox.Show("No se encontro ninguna compra con ese criterio.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

	''' <summary>
	''' Runs on every selection change and is also called directly to reload. The lines and the
	''' register button are cleared first, so every early return leaves nothing that can be
	''' registered.
	''' </summary>
	Private Sub CompraSeleccionada(ByVal sender As Object, ByVal e As EventArgs)
        gridRenglones.DataSource = Nothing
        btnRegistrar.Enabled = False
        If gridCompras.CurrentRow Is Nothing OrElse gridCompras.CurrentRow.IsNewRow Then
            documentoSeleccionadoId = Nothing
            lblCompra.Text = ""
            Return
        End If

        ' The result rows must carry id and sucursal_id values; those cells feed the return
        ' request and the authorization.
        documentoSeleccionadoId = Convert.ToInt64(gridCompras.CurrentRow.Cells("id").Value)
        sucursalCompraId = Convert.ToInt32(gridCompras.CurrentRow.Cells("sucursal_id").Value)
        ' A null status becomes Nothing, which does not equal "CANCELADO", so the lines still
        ' load.
        Dim estatus As String = gridCompras.CurrentRow.Cells("estatus").Value?.ToString()
        ' For example, folio 1234 with a total of 1500 shows "Folio 1234 -- <sucursal> --
        ' <proveedor> -- 1,500.00" under the current culture's number format.
        lblCompra.Text = "Folio " & gridCompras.CurrentRow.Cells("folio").Value.ToString() &
            " -- " & gridCompras.CurrentRow.Cells("sucursal").Value.ToString() &
            " -- " & gridCompras.CurrentRow.Cells("proveedor").Value.ToString() &
            " -- " & Convert.ToDecimal(gridCompras.CurrentRow.Cells("total").Value).ToString("N2") &
            If(estatus = "CANCELADO", "  *** COMPRA CANCELADA, NO SE PUEDE DEVOLVER ***", "")
        ' A cancelled purchase shows only its header and warning; no lines load and the button
        ' stays disabled.
        If estatus = "CANCELADO" Then Return

		Dim dt As DataTable = ClienteApi.ObtenerCompraParaDevolucion(documentoSeleccionadoId.Value)
		' Columna editable: cuanto devolver de cada renglon.
		dt.Columns.Add(COL_CANTIDAD_DEVOLVER, GetType(Decimal))
		' Every row starts at 0, so rows the user leaves alone parse as zero in Registrar and are
		' skipped.
		For Each r As DataRow In dt.Rows
			r(COL_CANTIDAD_DEVOLVER) = 0D
		Next
		gridRenglones.DataSource = dt
        If gridRenglones.Columns.Contains("id") Then gridRenglones.Columns("id").Visible = False
        ConfigurarColumna(gridRenglones, "codigo_articulo", "Codigo", 100)
        ConfigurarColumna(gridRenglones, "descripcion_articulo", "Descripcion", 260)
        ConfigurarColumna(gridRenglones, "cantidad", "Cant. comprada", 90)
        ConfigurarColumna(gridRenglones, "cantidad_devuelta", "Ya devuelto", 90)
        ConfigurarColumna(gridRenglones, "disponible", "Disponible", 90)
        ConfigurarColumna(gridRenglones, "precio_unitario", "Costo", 90)
        ConfigurarColumna(gridRenglones, "total_linea", "Total renglon", 100)
		ConfigurarColumna(gridRenglones, COL_CANTIDAD_DEVOLVER, "Cantidad a devolver", 130)
		' Columnas numericas de solo lectura.
		For Each col In New String() {"cantidad", "cantidad_devuelta", "disponible", "precio_unitario", "total_linea"}
			If gridRenglones.Columns.Contains(col) Then
				gridRenglones.Columns(col).ReadOnly = True
				gridRenglones.Columns(col).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
			End If
		Next
		' The yellow background marks the one column meant for typing.
		If gridRenglones.Columns.Contains(COL_CANTIDAD_DEVOLVER) Then
			gridRenglones.Columns(COL_CANTIDAD_DEVOLVER).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
			gridRenglones.Columns(COL_CANTIDAD_DEVOLVER).DefaultCellStyle.BackColor = Drawing.Color.LightYellow
		End If
		' The button is enabled only here, after lines for a purchase that is not cancelled are
		' bound.
		btnRegistrar.Enabled = True
    End Sub

    ''' <summary>
    ''' Applies header and width only when the column exists, so result sets without a column are
    ''' skipped without error.
    ''' </summary>
    Private Sub ConfigurarColumna(ByVal g As DataGridView, ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub Registrar(ByVal sender As Object, ByVal e As EventArgs)
        If Not documentoSeleccionadoId.HasValue Then Return
        ' Commits the cell still being edited, so the last typed quantity reaches the DataTable
        ' before it is read.
        gridRenglones.EndEdit()
        Dim dt As DataTable = TryCast(gridRenglones.DataSource, DataTable)
        If dt Is Nothing Then Return

        Dim lineas As New List(Of LineaDevolucionCompraDTO)()
        For Each r As DataRow In dt.Rows
            Dim cant As Decimal
            ' Values that are empty, unparsable, zero or negative are skipped; parsing uses the
            ' current culture.
            If Decimal.TryParse(r(COL_CANTIDAD_DEVOLVER).ToString(), cant) AndAlso cant > 0 Then
                Dim disponible As Decimal = Convert.ToDecimal(r("disponible"))
                ' One line over its available quantity stops the whole return and sends nothing.
                ' For example, typing 7 where 5 is available reports 7.000 against 5.000.
                If cant > disponible Then
                    MessageBox.Show("'" & r("descripcion_articulo").ToString() & "': la cantidad a devolver (" &
                        cant.ToString("N3") & ") excede lo disponible (" & disponible.ToString("N3") & ").", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                lineas.Add(New LineaDevolucionCompraDTO() With {
                    .DetalleId = Convert.ToInt64(r("id")),
                    .Cantidad = cant
                })
            End If
        Next
        If lineas.Count = 0 Then
            MessageBox.Show("Captura al menos una cantidad a devolver.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' A reason of only spaces is rejected; the reason is trimmed when sent.
        If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
            MessageBox.Show("Captura el motivo de la devolucion.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMotivo.Focus()
            Return
        End If

        If MessageBox.Show("¿Confirmas registrar la devolucion de " & lineas.Count & " renglon(es)?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> System.Windows.Forms.DialogResult.Yes Then Return
        ' If authorization is not granted, the method returns without a message and the typed
        ' quantities stay in place.
        If Not MotorAutorizacionesPos.SolicitarAutorizacion(ClienteApi.ObtenerTipoDocumento("CS0201"), "CS0201", "Devolucion del folio " & lblCompra.Text, "documentos", documentoSeleccionadoId.Value.ToString(), Nothing, Nothing, "CXP_DEVOLUCION", sucursalCompraId).Autorizado Then Return
        Dim resultado As ResultadoDevolucionCompraDTO
        Try
            resultado = ClienteApi.RegistrarDevolucionCompra(documentoSeleccionadoId.Value, lineas, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Dim devolucionId As Long = resultado.DocumentoDevolucionId
        ' A non-empty text from the print attempt is appended to the summary and turns its icon
        ' into a warning.
        Dim aviso As String = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(devolucionId, Nothing, False))
        Dim mensaje As String = "Devolucion " & resultado.FolioTexto & " registrada." & vbCrLf &
            "Total devuelto: " & resultado.TotalDevuelto.ToString("N2") & vbCrLf &
            "Aplicado a saldo con el proveedor: " & resultado.MontoAplicadoASaldo.ToString("N2")
        ' The 0.005 threshold ignores rounding remnants: 0.004 is not reported, while 0.01 adds
        ' the warning.
        If resultado.MontoSinResolver > 0.005D Then
            mensaje &= vbCrLf & vbCrLf & "ATENCION: " & resultado.MontoSinResolver.ToString("N2") &
                " no se pudo aplicar automaticamente (la compra ya estaba liquidada o el saldo pendiente es menor). Resuelvelo por separado (reembolso o nota de credito del proveedor)."
        End If
        MessageBox.Show(mensaje & aviso, Me.Text, MessageBoxButtons.OK,
            If(resultado.MontoSinResolver > 0.005D OrElse aviso <> "", MessageBoxIcon.Warning, MessageBoxIcon.Information))
		' Reloading the purchase refreshes the available quantities and resets every return
		' quantity to 0, which prevents the same return from being registered twice.
		txtMotivo.Clear()
		CompraSeleccionada(sender, e)
	End Sub

End Class
