' Lets the user find a purchase by folio, or by branch and date range, and then return part of its
' lines to the supplier. Each search fills gridCompras through MostrarResultadosCompras. Selecting
' a purchase row makes CompraSeleccionada load its lines with an editable return-quantity column.
' It also keeps documentoSeleccionadoId and sucursalCompraId, which Registrar and
' AbrirCancelarDevolucion read later. Registrar checks the quantities, requests authorization,
' records the return and prints a ticket, then reloads the lines so "already returned" and
' "available" show the new figures.
#Region "Imports"
Imports System.Data
Imports System.Windows.Forms

Imports TELTAREL.Core

#End Region
Partial Public Class GestorDevolucionesCompraForm
	Inherits Form

#Region "Campos"
#End Region

#Region "Constructor"
	Public Sub New()
		Me.Text = "Gestor de devoluciones a proveedor"
		Me.Width = 1080
		Me.Height = 660
		Me.StartPosition = FormStartPosition.CenterParent

		' Construir must run before CargarSucursales, because the combo it fills is set up and
		' added there; the theme call comes last, after every control has been added to the form.
		Construir()
		CargarSucursales()
		ConteoGrid.FijarTope(gridCompras, 300)    ' tope alto: folio o rango
		ConteoGrid.FijarSustantivo(gridCompras, "compras")
		TemaVisual.AplicarTema(Me)
	End Sub

	Private Sub Construir()
		' === Bloque de busqueda (top) ===
		Me.Controls.Add(New Label() With {.Text = "Folio de la compra", .Left = 20, .Top = 20, .Width = 110})
		txtFolio.SetBounds(135, 17, 150, 26)
		Me.Controls.Add(txtFolio)
		' Setting SuppressKeyPress stops the Enter key from also reaching the text box, so Enter
		' only starts the folio search.
		AddHandler txtFolio.KeyDown, Sub(s, e)
										 If e.KeyCode = Keys.Enter Then
											 e.SuppressKeyPress = True
											 BuscarPorFolio()
										 End If
									 End Sub
		Dim btnBuscarFolio As New Button() With {.Text = "Buscar folio", .Left = 295, .Top = 15, .Width = 110}
		Me.Controls.Add(btnBuscarFolio)
		AddHandler btnBuscarFolio.Click, Sub() BuscarPorFolio()

		Me.Controls.Add(New Label() With {.Text = "Sucursal", .Left = 420, .Top = 20, .Width = 60})
		cboSucursal.SetBounds(485, 17, 150, 24)
		cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
		Me.Controls.Add(cboSucursal)

		Me.Controls.Add(New Label() With {.Text = "Desde", .Left = 645, .Top = 20, .Width = 45})
		dtpDesde.SetBounds(690, 17, 150, 24)
		' The default range runs from five days ago to today, six calendar days in all; for
		' example, a Thursday as today gives the previous Saturday as the start.
		dtpDesde.Value = Date.Today.AddDays(-5)
		Me.Controls.Add(dtpDesde)

		Me.Controls.Add(New Label() With {.Text = "Hasta", .Left = 850, .Top = 20, .Width = 45})
		dtpHasta.SetBounds(895, 17, 150, 24)
		dtpHasta.Value = Date.Today
		Me.Controls.Add(dtpHasta)

		Dim btnBuscarFecha As New Button() With {.Text = "Buscar por fecha (sin folio)", .Left = 20, .Top = 50, .Width = 220}
		Me.Controls.Add(btnBuscarFecha)
		AddHandler btnBuscarFecha.Click, Sub() BuscarPorFecha()

		' === Resultados ===
		Me.Controls.Add(New Label() With {.Text = "Compras encontradas", .Left = 20, .Top = 88, .Width = 200})
		gridCompras.SetBounds(20, 108, 1020, 140)
		gridCompras.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
		gridCompras.ReadOnly = True
		gridCompras.SelectionMode = DataGridViewSelectionMode.FullRowSelect
		gridCompras.MultiSelect = False
		gridCompras.AllowUserToAddRows = False
		gridCompras.RowHeadersVisible = False
		gridCompras.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
		Me.Controls.Add(gridCompras)
		AddHandler gridCompras.SelectionChanged, AddressOf CompraSeleccionada

		lblCompra.SetBounds(20, 258, 1000, 20)
		lblCompra.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
		lblCompra.Font = New Drawing.Font(lblCompra.Font, FontStyle.Bold)
		Me.Controls.Add(lblCompra)

		Me.Controls.Add(New Label() With {.Text = "Renglones -- captura cuanto devolver de cada uno", .Left = 20, .Top = 282, .Width = 400})
		gridRenglones.SetBounds(20, 302, 1020, 245)
		gridRenglones.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
		gridRenglones.SelectionMode = DataGridViewSelectionMode.CellSelect
		gridRenglones.AllowUserToAddRows = False
		gridRenglones.RowHeadersVisible = False
		gridRenglones.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
		Me.Controls.Add(gridRenglones)

		' === Motivo y registro ===
		Me.Controls.Add(New Label() With {.Text = "Motivo de la devolucion (obligatorio)", .Left = 260, .Top = 558, .Width = 300, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left})
		txtMotivo.SetBounds(260, 578, 460, 26)
		txtMotivo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
		Me.Controls.Add(txtMotivo)
		btnRegistrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
		Me.Controls.Add(btnRegistrar)
		AddHandler btnRegistrar.Click, AddressOf Registrar

		' The permission is checked once, when the form is built, so a change in permissions
		' during the session does not show or hide this button.
		Dim btnCancelarDev As New Button() With {
			.Text = "Cancelar una devolucion de la compra",
			.Left = 790,
			.Top = 584,
			.Width = 250,
			.Height = 36,
			.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right,
			.Visible = Sesion.TienePermiso("cxpCancelarDevolucionCompra")
		}
		Me.Controls.Add(btnCancelarDev)
		AddHandler btnCancelarDev.Click, Sub() AbrirCancelarDevolucion()
	End Sub

	Private Sub AbrirCancelarDevolucion()
		If Not documentoSeleccionadoId.HasValue Then
			MessageBox.Show("Elige primero la compra.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
			Return
		End If

		' The selected id is copied to a local before the lambdas capture it, so the dialog's load
		' and cancel calls always use the purchase that was selected when it opened.
		Dim ordenId As Long = documentoSeleccionadoId.Value
		Using dlg As New CancelarDevolucionForm(
			"Devoluciones de la compra",
			Function() ClienteApi.ObtenerDevolucionesDeCompra(ordenId),
			Function(devolucionId, motivo) ClienteApi.CancelarDevolucionCompra(devolucionId, motivo))

			dlg.ShowDialog(Me)
			' Si cancelo, refrescar los renglones de la compra para reflejar el
			' nuevo 'ya devuelto' y lo 'disponible'.
			If dlg.HuboCambios Then
				' Reloading the selected purchase brings back the new "already returned" and
				' "available" values and resets every typed return quantity to zero.
				CompraSeleccionada(gridCompras, EventArgs.Empty)
			End If
		End Using
	End Sub
#End Region

#Region "Carga"
	Private Sub CargarSucursales()
		Dim dt = New DataTable()
		dt.Columns.Add("id", GetType(Integer))
		dt.Columns.Add("nombre", GetType(String))
		' Id 0 acts as the "all branches" entry; BuscarPorFecha turns 0 into Nothing rather than
		' sending it as a branch id.
		dt.Rows.Add(0, "Todas (con acceso)")
		For Each r As DataRow In ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True).Rows
			' Only branches the session may see are added, so the date search can offer nothing
			' beyond the user's access.
			If Sesion.PuedeVerSucursal(r("id")) Then
				dt.Rows.Add(Convert.ToInt32(r("id")), r("nombre").ToString())
			End If
		Next
		cboSucursal.DataSource = dt
		cboSucursal.DisplayMember = "nombre"
		cboSucursal.ValueMember = "id"
		If Sesion.SucursalPrincipalID > 0 Then cboSucursal.SelectedValue = Sesion.SucursalPrincipalID
	End Sub
#End Region

#Region "Busqueda"
	Private Sub BuscarPorFolio()
		Dim folio As Long
		' The text is trimmed before parsing; anything that is not a whole number that fits in a
		' Long, such as "12a" or an empty box, is rejected before the API is called.
		If Not Long.TryParse(txtFolio.Text.Trim(), folio) Then
			MessageBox.Show("Captura un folio valido.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
			Return
		End If
		Dim dt = ClienteApi.BuscarComprasPorFolio(folio)
		MostrarResultadosCompras(dt)
	End Sub

	Private Sub BuscarPorFecha()
		' SelectedValue can still be a DataRowView while the combo binding is being set up, and it
		' can be Nothing; both cases count as 0, meaning all branches.
		Dim sucId As Integer = If(cboSucursal.SelectedValue Is Nothing OrElse TypeOf cboSucursal.SelectedValue Is DataRowView, 0, CInt(cboSucursal.SelectedValue))
		' A branch id of 3 is sent as 3, while 0 is sent as Nothing so the search is not limited
		' to one branch.
		Dim sucursal As Integer? = If(sucId > 0, CType(sucId, Integer?), Nothing)
		Dim dt = ClienteApi.BuscarComprasPorFecha(sucursal, dtpDesde.Value.Date, dtpHasta.Value.Date)
		MostrarResultadosCompras(dt)
	End Sub

	Private Sub MostrarResultadosCompras(dt As DataTable)
		gridCompras.DataSource = dt
		' The id and sucursal_id columns are only hidden, not removed, because CompraSeleccionada
		' reads both from the current row's cells.
		If gridCompras.Columns.Contains("id") Then gridCompras.Columns("id").Visible = False
		If gridCompras.Columns.Contains("sucursal_id") Then gridCompras.Columns("sucursal_id").Visible = False
		ConfigurarColumna(gridCompras, "folio", "Folio", 90)
		ConfigurarColumna(gridCompras, "fecha", "Fecha", 130)
		ConfigurarColumna(gridCompras, "sucursal", "Sucursal", 130)
		ConfigurarColumna(gridCompras, "proveedor", "Proveedor", 220)
		ConfigurarColumna(gridCompras, "total", "Total", 100)
		ConfigurarColumna(gridCompras, "estatus", "Estatus", 90)
		ConfigurarColumna(gridCompras, "saldo", "Saldo", 90)

		' Limpiar renglones y recargar los de la fila actual, si la hay.
		gridRenglones.DataSource = Nothing
		lblCompra.Text = ""
		' The previous selection is cleared first, so an empty result leaves nothing selected and
		' registration disabled.
		documentoSeleccionadoId = Nothing
		btnRegistrar.Enabled = False
		' An explicit call loads the lines of whichever row is current after binding; with no rows
		' it just clears the label and the id.
		CompraSeleccionada(gridCompras, EventArgs.Empty)

		If dt.Rows.Count = 0 Then
			MessageBox.Show("No se encontro ninguna compra con ese criterio.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
		End If
	End Sub

	Private Sub CompraSeleccionada(sender As Object, e As EventArgs)
		gridRenglones.DataSource = Nothing
		btnRegistrar.Enabled = False
		If gridCompras.CurrentRow Is Nothing OrElse gridCompras.CurrentRow.IsNewRow Then
			documentoSeleccionadoId = Nothing
			lblCompra.Text = ""
			Return
		End If

		' The purchase's branch is stored for the authorization request in Registrar.
		documentoSeleccionadoId = Convert.ToInt64(gridCompras.CurrentRow.Cells("id").Value)
		sucursalCompraId = Convert.ToInt32(gridCompras.CurrentRow.Cells("sucursal_id").Value)
		' A null status turns into Nothing, which VB string comparison treats as an empty string,
		' so such a purchase is still loaded as returnable.
		Dim estatus As String = gridCompras.CurrentRow.Cells("estatus").Value?.ToString()
		lblCompra.Text = "Folio " & gridCompras.CurrentRow.Cells("folio").Value.ToString() _
			& " -- " & gridCompras.CurrentRow.Cells("sucursal").Value.ToString() _
			& " -- " & gridCompras.CurrentRow.Cells("proveedor").Value.ToString() _
			& " -- " & Convert.ToDecimal(gridCompras.CurrentRow.Cells("total").Value).ToString("N2") _
			& If(estatus = "CANCELADO", "  *** COMPRA CANCELADA, NO SE PUEDE DEVOLVER ***", "")

		' Cargar renglones solo si la compra no esta cancelada.
		If estatus <> "CANCELADO" Then
			' Only non-cancelled purchases reach this point, so a cancelled one shows its warning
			' label with no lines and registration stays disabled.
			Dim dt = ClienteApi.ObtenerCompraParaDevolucion(documentoSeleccionadoId.Value)
			' Agregar columna editable de cantidad a devolver.
			dt.Columns.Add(COL_CANTIDAD_DEVOLVER, GetType(Decimal))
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
			' Solo la columna de cantidad a devolver es editable.
			For Each nombre As String In {"cantidad", "cantidad_devuelta", "disponible", "precio_unitario", "total_linea"}
				If gridRenglones.Columns.Contains(nombre) Then
					gridRenglones.Columns(nombre).ReadOnly = True
					gridRenglones.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
				End If
			Next
			If gridRenglones.Columns.Contains(COL_CANTIDAD_DEVOLVER) Then
				gridRenglones.Columns(COL_CANTIDAD_DEVOLVER).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
				gridRenglones.Columns(COL_CANTIDAD_DEVOLVER).DefaultCellStyle.BackColor = System.Drawing.Color.LightYellow
			End If
			btnRegistrar.Enabled = True
		End If
	End Sub

	''' <summary>
	''' Columns that are not in the bound table are skipped, so a missing field leaves the grid as
	''' it is instead of throwing.
	''' </summary>
	Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
		If g.Columns.Contains(nombre) Then
			g.Columns(nombre).HeaderText = encabezado
			g.Columns(nombre).Width = ancho
		End If
	End Sub
#End Region

#Region "Registro"
	Private Sub Registrar(sender As Object, e As EventArgs)
		If Not documentoSeleccionadoId.HasValue Then Return
		' Ending the edit commits a value still being typed in a cell, so a quantity entered
		' without leaving the cell is not lost.
		gridRenglones.EndEdit()
		Dim dt = TryCast(gridRenglones.DataSource, DataTable)
		If dt Is Nothing Then Return

		' Leer las cantidades capturadas.
		Dim lineas As New List(Of LineaDevolucionCompraDTO)
		For Each r As DataRow In dt.Rows
			Dim cant As Decimal
			' Blank, non-numeric, zero or negative quantities are skipped rather than rejected;
			' only positive values become return lines.
			If Decimal.TryParse(r(COL_CANTIDAD_DEVOLVER).ToString(), cant) AndAlso cant > 0D Then
				Dim disponible As Decimal = Convert.ToDecimal(r("disponible"))
				' One line above its available amount stops the whole registration: with 4
				' available and 5 typed, the message appears and nothing is sent, even if other
				' lines are valid.
				If cant > disponible Then
					MessageBox.Show("'" & r("descripcion_articulo").ToString() _
						& "': la cantidad a devolver (" & cant.ToString("N3") _
						& ") excede lo disponible (" & disponible.ToString("N3") & ").",
						Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
					Return
				End If
				' The line's hidden id is sent as the detail id, together with the typed quantity.
				lineas.Add(New LineaDevolucionCompraDTO() With {.DetalleId = Convert.ToInt64(r("id")), .Cantidad = cant})
			End If
		Next
		' The checks run in a fixed order: quantities first, then the reason, then the user's
		' confirmation, and only then the authorization request and the API call.
		If lineas.Count = 0 Then
			MessageBox.Show("Captura al menos una cantidad a devolver.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
			Return
		End If
		If String.IsNullOrWhiteSpace(txtMotivo.Text) Then
			MessageBox.Show("Captura el motivo de la devolucion.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
			txtMotivo.Focus()
			Return
		End If
		If MessageBox.Show("¿Confirmas registrar la devolucion de " & lineas.Count & " renglon(es)?",
			Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

		' Autorizacion por politica (CS0201).
		Dim auth = MotorAutorizacionesPos.SolicitarAutorizacion(
			ClienteApi.ObtenerTipoDocumento("CS0201"),
			"CS0201", "Devolucion del folio " & Me.lblCompra.Text,
			"documentos", documentoSeleccionadoId.Value.ToString(), Nothing, Nothing,
			"CXP_DEVOLUCION", sucursalCompraId)
		' A refused authorization returns silently, leaving the typed quantities and reason in
		' place.
		If Not auth.Autorizado Then Return

		Dim resultado As ResultadoDevolucionCompraDTO
		Try
			' The reason is trimmed before sending; if the call throws, its message is shown and
			' the form keeps all input so the user can try again.
			resultado = ClienteApi.RegistrarDevolucionCompra(
				documentoSeleccionadoId.Value, lineas, Sesion.UsuarioActualID, txtMotivo.Text.Trim())
		Catch ex As Exception
			MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.[Error])
			Return
		End Try

		' Ticket termico de la devolucion (reusa el del sistema).
		Dim folioDev = resultado.DocumentoDevolucionId
		' IntentarImprimir returns text that is added to the final message; any non-empty text
		' switches that message's icon to a warning.
		Dim msgTicket As String = TicketPos.IntentarImprimir(Function() ClienteApi.ConstruirTextoTicket(folioDev, Nothing, False))

		Dim mensaje As String = "Devolucion " & resultado.FolioTexto & " registrada." & vbCrLf _
			& "Total devuelto: " & resultado.TotalDevuelto.ToString("N2") & vbCrLf _
			& "Aplicado a saldo con el proveedor: " & resultado.MontoAplicadoASaldo.ToString("N2")
		' The 0.005 threshold ignores rounding leftovers: an unresolved amount of 0.004 shows no
		' warning, while 0.01 adds the note about settling it separately.
		If resultado.MontoSinResolver > 0.005D Then
			mensaje &= vbCrLf & vbCrLf & "ATENCION: " & resultado.MontoSinResolver.ToString("N2") _
				& " no se pudo aplicar automaticamente (la compra ya estaba liquidada o el saldo pendiente es menor). Resuelvelo por separado (reembolso o nota de credito del proveedor)."
		End If
		MessageBox.Show(mensaje & msgTicket, Me.Text, MessageBoxButtons.OK,
			If(resultado.MontoSinResolver > 0.005D OrElse msgTicket <> "", MessageBoxIcon.Warning, MessageBoxIcon.Information))

		' Limpiar y refrescar (la compra ya refleja el saldo devuelto).
		txtMotivo.Clear()
		' Reloading the selected purchase shows the new "already returned" and "available" values
		' and resets every return quantity to zero; the sender argument is not used by that
		' method.
		CompraSeleccionada(sender, e)
	End Sub
#End Region
End Class
