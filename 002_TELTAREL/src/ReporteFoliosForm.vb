''' <summary>
''' Reporte de control de foliaciones: todas las series del catalogo, con su
''' ultimo folio. Filtrable por empresa, sucursal, modulo y tipo; solo
''' consulta y permite imprimir.
''' </summary>
Public Class ReporteFoliosForm
    Inherits Form

    ''' <summary>
    ''' Company selector. Its HayEmpresa property decides whether a company id is sent to the query
    ''' and whether the printed header names the company.
    ''' </summary>
    Private ReadOnly selEmpresa As New SelectorEmpresa(True)
    ''' <summary>
    ''' In VB each name in a multi-name As New declaration gets its own ComboBox instance, so these
    ''' are three separate controls.
    ''' </summary>
    Private ReadOnly cboSucursal, cboModulo, cboTipo As New ComboBox
    Private ReadOnly chkSoloActivas As New CheckBox With {.Text = "Solo series activas"}
    Private ReadOnly grid As New DataGridView
    Private ReadOnly lblConteo As New Label With {.AutoSize = True}
    Private ReadOnly btnConsultar As New Button With {.Text = "Consultar", .Width = 130, .Height = 30}
    Private ReadOnly btnImprimir As New Button With {.Text = "Imprimir", .Width = 120, .Height = 30}

    ''' <summary>
    ''' Width and Height are set before Construir because the layout there is computed from
    ''' ClientSize. The report is loaded once here with every combo at its first entry, so no
    ''' sucursal, module or type filter is applied.
    ''' </summary>
    Public Sub New()
        Text = "Reporte de folios"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1050, 600)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarFiltros()
        Consultar()
        TemaVisual.AplicarTema(Me)
        ' The window is maximized only once it is shown, so the layout is first built against the
        ' 1500x880 design size and then stretched by the anchors.
        AddHandler Shown, Sub() WindowState = FormWindowState.Maximized
    End Sub

    Private Sub Construir()
        ' The width ClientSize.Width - 30 leaves a 15 px margin on each side, and the left/right
        ' anchor lets the panel widen when the form is maximized.
        Dim pnlFiltros As New GroupBox With {
            .Text = "Filtros del reporte", .Left = 15, .Top = 12,
            .Width = ClientSize.Width - 30, .Height = 132,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(pnlFiltros)
        selEmpresa.Colocar(Me, pnlFiltros, "Empresa", 18, 34, 250, 95)
        cboSucursal.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(pnlFiltros, "Sucursal", 420, 34, cboSucursal, 280, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboModulo.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(pnlFiltros, "Modulo", 540, 74, cboModulo, 170, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboTipo.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(pnlFiltros, "Documento", 18, 74, cboTipo, 400, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        chkSoloActivas.SetBounds(400, 106, 180, 24)
        chkSoloActivas.Checked = False
        pnlFiltros.Controls.Add(chkSoloActivas)
        lblConteo.SetBounds(18, 106, 370, 20)
        pnlFiltros.Controls.Add(lblConteo)
        ' Both buttons are positioned from the panel width at build time, with Consultar 140 px
        ' left of Imprimir. The right anchor keeps that distance from the panel edge as it grows.
        btnImprimir.Left = pnlFiltros.Width - 140
        btnImprimir.Top = 98
        btnImprimir.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlFiltros.Controls.Add(btnImprimir)
        AddHandler btnImprimir.Click, AddressOf Imprimir
        btnConsultar.Left = pnlFiltros.Width - 280
        btnConsultar.Top = 98
        btnConsultar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        pnlFiltros.Controls.Add(btnConsultar)
        AddHandler btnConsultar.Click, Sub() Consultar()

        ' The grid top of 154 is the panel top (12) plus its height (132) plus a 10 px gap. A
        ' height of ClientSize.Height - 169 leaves a 15 px bottom margin.
        grid.SetBounds(15, 154, ClientSize.Width - 30, ClientSize.Height - 169)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        ' Without the editable new-row placeholder, grid.Rows.Count is exactly the number of
        ' returned series, which the count label and Imprimir rely on.
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Sub CargarFiltros()
        ' Only the sucursales that pass the session's permission filter on the "id" column are
        ' offered.
        Dim sucursales As DataTable = Sesion.FiltrarSucursalesPermitidas(
            ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True), "id")
        ' Index 0 of every combo is a plain string rather than an ElementoCombo, so IdDe returns
        ' Nothing and TextoDe returns "" for it, meaning "no filter".
        cboSucursal.Items.Add("(TODAS)")
        For Each r As DataRow In sucursales.Rows
            cboSucursal.Items.Add(New ElementoCombo(CInt(r("id")), Convert.ToString(r("nombre"))))
        Next
        cboSucursal.SelectedIndex = 0
        cboModulo.Items.Add("(TODOS)")
        ' Modules are plain strings, so the module filter is sent as text, while sucursal and
        ' document type are sent as ids.
        For Each modulo As String In ClienteApi.ObtenerModulosDistintosTiposDocumento()
            cboModulo.Items.Add(modulo)
        Next
        cboModulo.SelectedIndex = 0
        Dim tipos As DataTable = ClienteApi.ObtenerCatalogoGenerico("ven_tipos_documento", True)
        cboTipo.Items.Add("(TODOS)")
        For Each r As DataRow In tipos.Rows
            cboTipo.Items.Add(New ElementoCombo(CInt(r("id")),
                                                Convert.ToString(r("codigo")) & " - " & Convert.ToString(r("nombre"))))
        Next
        cboTipo.SelectedIndex = 0
    End Sub

    Private Function IdDe(cbo As ComboBox) As Integer?
        Dim el As ElementoCombo = TryCast(cbo.SelectedItem, ElementoCombo)
        ' The cast makes the If expression Integer?. With a bare Nothing, VB would type it Integer
        ' and turn "no filter" into id 0.
        Return If(el Is Nothing, CType(Nothing, Integer?), el.Id)
    End Function

    Private Function TextoDe(cbo As ComboBox) As String
        Return If(cbo.SelectedIndex <= 0, "", Convert.ToString(cbo.SelectedItem))
        ' indice 0 = "(TODOS)"
    End Function

    Private Sub Consultar()
        ' The explicit Integer? in the true branch keeps Nothing as null rather than 0 when no
        ' company is chosen.
        grid.DataSource = ClienteApi.ObtenerReporteFolios(
            If(selEmpresa.HayEmpresa, New Integer?(selEmpresa.EmpresaId), Nothing),
            IdDe(cboSucursal), TextoDe(cboModulo), IdDe(cboTipo), chkSoloActivas.Checked)
        ' Headers and widths are reapplied after every bind because a new DataSource can rebuild
        ' the columns. Absent columns are skipped, so a result missing a field does not throw.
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
        If grid.Columns.Contains("ultimo_folio") Then
            grid.Columns("ultimo_folio").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        lblConteo.Text = grid.Rows.Count & " serie(s) de folio"
    End Sub

    ''' <summary>Encabezado y ancho de una columna, solo si existe en la tabla.</summary>
    Private Sub ConfigurarColumna(nombre As String, encabezado As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = encabezado
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary>
    ''' Builds the print subtitle from the filters currently chosen. For example, a selected company
    ''' with "Solo activas" checked and 12 rows gives "Empresa: …   |   Solo activas   |   12
    ''' serie(s)".
    ''' </summary>
    Private Sub Imprimir(sender As Object, e As EventArgs)
        If grid.Rows.Count = 0 Then
            MessageBox.Show("No hay folios que imprimir con estos filtros.", Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim partes As New List(Of String)
        If selEmpresa.HayEmpresa Then partes.Add("Empresa: " & selEmpresa.Caja.Text)
        ' TextoDe returns the item's ToString, which for ElementoCombo is its Etiqueta label.
        If cboSucursal.SelectedIndex > 0 Then partes.Add("Sucursal: " & TextoDe(cboSucursal))
        If cboModulo.SelectedIndex > 0 Then partes.Add("Modulo: " & TextoDe(cboModulo))
        If cboTipo.SelectedIndex > 0 Then partes.Add("Documento: " & TextoDe(cboTipo))
        If chkSoloActivas.Checked Then partes.Add("Solo activas")
        ' The fallback text is only added when no filter is active. The row count is appended in
        ' every case.
        If partes.Count = 0 Then partes.Add("Todas las empresas, sucursales y modulos")
        partes.Add(grid.Rows.Count & " serie(s)")
        modImpresionGrid.ImprimirGrid(grid, "Reporte de folios", String.Join("   |   ", partes), Nothing, Nothing)
    End Sub

    ''' <summary>Elemento de un ComboBox con su identificador.</summary>
    Private NotInheritable Class ElementoCombo
        Public ReadOnly Id As Integer
        Public ReadOnly Etiqueta As String
        Public Sub New(id As Integer, etiqueta As String)
            Me.Id = id
            Me.Etiqueta = etiqueta
        End Sub
        ''' <summary>
        ''' The ComboBox displays this label, and TextoDe reads it back.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Etiqueta
        End Function
    End Class

End Class
