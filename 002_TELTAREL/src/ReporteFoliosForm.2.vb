' Shows a report of document series (folio sequences) from the server in a read-only grid,
' filtered by company, branch, module, document type and active status. The constructor builds the
' controls, fills the filter lists and then runs the first query, so the grid has data as soon as
' the form opens. Consultar reads the current filter selections, sends them to ClienteApi and
' relabels whichever known columns come back. Imprimir prints that same grid with a subtitle built
' from the filters that are set. ElementoCombo pairs each list entry with its numeric id for the
' branch and document-type lists.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>Reporte de folios: series de comprobante (modulo + tipo de documento)
''' de las sucursales, con su serie, punto de emision y ultimo folio asignado.
''' Se consulta al abrir y cada vez que se presiona 'Consultar'.</summary>
Public Class ReporteFoliosForm
	Inherits Form

	''' <summary>
	''' Company picker that lists only active companies; when it has no company selected, the query
	''' is sent with no company filter.
	''' </summary>
	Private ReadOnly selEmpresa As New SelectorEmpresa(soloActivas:=True)

	Public Sub New()
		Me.Text = "Reporte de folios"
		Me.Width = 1500
		Me.Height = 880
		Me.MinimumSize = New Size(1050, 600)
		Me.StartPosition = FormStartPosition.CenterScreen
		' Order matters: the combos must be filled before Consultar reads their selections, or the
		' first query would run with no items selected.
		Construir()
		CargarFiltros()
		'Reporte de consulta: carga la informacion al abrir, sin esperar a
		'presionar 'Consultar'.
		Consultar()
		TemaVisual.AplicarTema(Me)
		AddHandler Me.Shown, Sub() Me.WindowState = FormWindowState.Maximized
	End Sub

	Private Sub Construir()
		' The width is taken from the client area at construction time, and the right anchor lets
		' the group widen with the form.
		Dim grpFiltros As New GroupBox() With {.Text = "Filtros del reporte", .Left = 15, .Top = 12, .Width = Me.ClientSize.Width - 30, .Height = 132, .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right}
		Me.Controls.Add(grpFiltros)

		selEmpresa.Colocar(Me, grpFiltros, "Empresa", 18, 34, 250, 95)

		cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
		UiHelpers.AgregarCampo(grpFiltros, "Sucursal", 420, 34, cboSucursal, 280, 24, 95)
		cboModulo.DropDownStyle = ComboBoxStyle.DropDownList
		UiHelpers.AgregarCampo(grpFiltros, "Modulo", 540, 74, cboModulo, 170, 24, 70)
		cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
		UiHelpers.AgregarCampo(grpFiltros, "Documento", 18, 74, cboTipo, 400, 24, 95)

		chkSoloActivas.SetBounds(400, 106, 180, 24)
		chkSoloActivas.Checked = False
		grpFiltros.Controls.Add(chkSoloActivas)

		lblConteo.SetBounds(18, 106, 370, 20)
		grpFiltros.Controls.Add(lblConteo)

		'Botones a la derecha del grupo de filtros; el conteo de series queda
		'a la izquierda, sobre la misma linea.
		btnImprimir.Left = grpFiltros.Width - 140
		btnImprimir.Top = 98
		btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
		grpFiltros.Controls.Add(btnImprimir)
		AddHandler btnImprimir.Click, AddressOf Imprimir
		btnConsultar.Left = grpFiltros.Width - 280
		btnConsultar.Top = 98
		btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
		grpFiltros.Controls.Add(btnConsultar)
		AddHandler btnConsultar.Click, Sub() Consultar()

		' The top of 154 is the group's top (12) plus its height (132) plus a 10-pixel gap; the
		' height of ClientSize minus 169 leaves a 15-pixel bottom margin.
		grid.SetBounds(15, 154, Me.ClientSize.Width - 30, Me.ClientSize.Height - 169)
		grid.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
		grid.ReadOnly = True
		grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
		grid.MultiSelect = False
		' This also keeps the empty new-row line out of grid.Rows.Count, which is used for the
		' series count and the print check.
		grid.AllowUserToAddRows = False
		grid.RowHeadersVisible = False
		grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
		Me.Controls.Add(grid)
	End Sub

	Private Sub CargarFiltros()
		' Only branches the session is allowed to see are listed, matched on the "id" column.
		Dim sucs = Sesion.FiltrarSucursalesPermitidas(ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True), "id")
		' The placeholder is a plain String rather than an ElementoCombo, so IdDe returns Nothing
		' for it and the query is not filtered by branch.
		cboSucursal.Items.Add("(TODAS)")
		For Each r As DataRow In sucs.Rows
			cboSucursal.Items.Add(New ElementoCombo(CInt(r!id), Convert.ToString(r!nombre)))
		Next
		cboSucursal.SelectedIndex = 0

		cboModulo.Items.Add("(TODOS)")
		' Module names are added as plain strings because the query filters modules by text, not
		' by id.
		For Each m As String In ClienteApi.ObtenerModulosDistintosTiposDocumento()
			cboModulo.Items.Add(m)
		Next
		cboModulo.SelectedIndex = 0

		Dim tipos = ClienteApi.ObtenerCatalogoGenerico("ven_tipos_documento", True)
		cboTipo.Items.Add("(TODOS)")
		For Each r As DataRow In tipos.Rows
			cboTipo.Items.Add(New ElementoCombo(CInt(r!id), Convert.ToString(r!codigo) & " - " & Convert.ToString(r!nombre)))
		Next
		cboTipo.SelectedIndex = 0
	End Sub

	Private Function IdDe(ByVal cbo As ComboBox) As Integer?
		Dim e = TryCast(cbo.SelectedItem, ElementoCombo)
		If e Is Nothing Then Return Nothing
		Return e.Id
	End Function

	''' <summary>
	''' An index of 0 (the placeholder) or -1 (nothing selected) gives "". Otherwise it returns the
	''' displayed label, which for a document type is "codigo - nombre".
	''' </summary>
	Private Function TextoDe(ByVal cbo As ComboBox) As String
		If cbo.SelectedIndex <= 0 Then Return ""
		Return Convert.ToString(cbo.SelectedItem)
	End Function

	Private Sub Consultar()
		grid.DataSource = ClienteApi.ObtenerReporteFolios(If(selEmpresa.HayEmpresa, CType(selEmpresa.EmpresaId, Integer?), Nothing), IdDe(cboSucursal), TextoDe(cboModulo), IdDe(cboTipo), chkSoloActivas.Checked)
		ConfigurarColumna("empresa_codigo", "Emp.", 60)
		ConfigurarColumna("empresa", "Empresa", 200)
		ConfigurarColumna("sucursal_codigo", "Suc.", 60)
		ConfigurarColumna("sucursal", "Sucursal", 190)
		ConfigurarColumna("modulo", "Modulo", 110)
		ConfigurarColumna("tipo_codigo", "Clave", 90)
		ConfigurarColumna("tipo_documento", "Documento", 250)
		ConfigurarColumna("punto_emision", "Punto de emision", 160)
		ConfigurarColumna("serie", "Serie", 200)
		ConfigurarColumna("ultimo_folio", "Ultimo folio", 100)
		ConfigurarColumna("activa", "Activa", 60)
		' This right-aligns the folio numbers, and only when the server returns that column.
		If grid.Columns.Contains("ultimo_folio") Then grid.Columns("ultimo_folio").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
		lblConteo.Text = grid.Rows.Count & " serie(s) de folio"
	End Sub

	Private Sub ConfigurarColumna(ByVal nombre As String, ByVal encabezado As String, ByVal ancho As Integer)
		' Columns missing from the result are skipped silently, so a narrower result set does not
		' throw.
		If Not grid.Columns.Contains(nombre) Then Return
		grid.Columns(nombre).HeaderText = encabezado
		grid.Columns(nombre).Width = ancho
	End Sub

	Private Sub Imprimir(ByVal sender As Object, ByVal e As EventArgs)
		If grid.Rows.Count = 0 Then
			MessageBox.Show("No hay folios que imprimir con estos filtros.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
			Return
		End If
		'El subtitulo refleja los filtros activos; si no se eligio ninguno, indica
		'explicitamente que el reporte cubre todo.
		Dim partes As New List(Of String)
		If selEmpresa.HayEmpresa Then partes.Add("Empresa: " & selEmpresa.Caja.Text)
		If cboSucursal.SelectedIndex > 0 Then partes.Add("Sucursal: " & TextoDe(cboSucursal))
		If cboModulo.SelectedIndex > 0 Then partes.Add("Modulo: " & TextoDe(cboModulo))
		If cboTipo.SelectedIndex > 0 Then partes.Add("Documento: " & TextoDe(cboTipo))
		If chkSoloActivas.Checked Then partes.Add("Solo activas")
		' Example: with only module X and "Solo activas" chosen and 12 rows, the subtitle reads
		' "Modulo: X   |   Solo activas   |   12 serie(s)".
		If partes.Count = 0 Then partes.Add("Todas las empresas, sucursales y modulos")
		partes.Add(grid.Rows.Count & " serie(s)")
		ImprimirGrid(grid, "Reporte de folios", String.Join("   |   ", partes), Nothing, Nothing)
	End Sub

	''' <summary>
	''' A combo entry whose ToString returns the label, so the ComboBox shows the label while IdDe
	''' reads the id.
	''' </summary>
	Private NotInheritable Class ElementoCombo
		Public ReadOnly Id As Integer
		Public ReadOnly Etiqueta As String
		Public Sub New(ByVal id As Integer, ByVal etiqueta As String)
			Me.Id = id
			Me.Etiqueta = etiqueta
		End Sub
		Public Overrides Function ToString() As String
			Return Etiqueta
		End Function
	End Class

End Class
