' Shows a modal article search whose results come from ClienteApi.BuscarArticulos and whose chosen
' row is copied into the Selected* properties. The constructor declares the grid columns, builds
' the controls, runs a first search and then grows the layout when running at the till. Buscar
' sends the trimmed filter, the warehouse, the inactive flag and the stock-only flag, binds the
' returned table, hides helper columns and preselects the first row. The checkbox and Buscar share
' ocultarSinExistencia. Seleccionar fills every Selected* value, resolves a barcode unit from the
' typed text, sets DialogResult.OK and closes; callers read the properties only after OK.
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Ventana de busqueda dinamica del catalogo de articulos, adaptada a la
''' pantalla donde se llame: en puntos de venta (caja) es ancha y con letra
''' grande; en el escritorio no crece de mas. Incluye casilla para ocultar
''' los que no tienen existencia.
''' </summary>
Public Class BuscarArticuloForm
    Inherits Form
    Implements IFormBusqueda

    Private ReadOnly almacenId As Integer?
    Private ReadOnly incluirInactivos As Boolean
    Private ocultarSinExistencia As Boolean
    Private ReadOnly chkSoloConExistencia As New CheckBox With {.Text = "Solo con existencia"}
    Private ReadOnly btnSeleccionar As New Button
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView

    Public Property SelectedArticuloId As Integer
    Public Property SelectedCodigo As String
    Public Property SelectedDescripcion As String
    Public Property SelectedUnidadTexto As String = ""
    Public Property SelectedKgPorUnidad As Decimal?
    Public Property SelectedUnidadAlternaId As Integer?
    Public Property SelectedUnidadAlternaTexto As String = ""
    Public Property SelectedFactorAlterna As Decimal?
    Public Property SelectedUnidadId As Integer?
    Public Property SelectedCantidadUnidadBase As Decimal = 1D

    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            Return SelectedArticuloId
        End Get
    End Property

    Public Sub New(Optional filtroInicial As String = "", Optional almacenId As Integer? = Nothing,
                   Optional incluirInactivos As Boolean = False, Optional ocultarSinExistencia As Boolean = False,
                   Optional enPuntoDeVenta As Boolean = False)
        Me.almacenId = almacenId
        Me.incluirInactivos = incluirInactivos
        Me.ocultarSinExistencia = ocultarSinExistencia AndAlso almacenId.HasValue
        Me.Text = "Buscar articulo"
        ' Starting width only; at the till AjustarParaCaja later raises it to at least 1100.
        Me.Width = If(enPuntoDeVenta, 960, 720)
        Me.Height = 520
        grid.Name = If(enPuntoDeVenta, "rejillaPuntoVenta", "rejilla")
        ' In point of sale the minimum, reorder and maximum columns are built with ColumnaVisible
        ' like the rest; elsewhere they go through ColumnaOpcional instead.
        Dim col = If(enPuntoDeVenta,
            New Func(Of String, String, Integer, SelectorColumnasGrid.ColumnaRejilla)(AddressOf SelectorColumnasGrid.ColumnaVisible),
            New Func(Of String, String, Integer, SelectorColumnasGrid.ColumnaRejilla)(AddressOf SelectorColumnasGrid.ColumnaOpcional))
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("codigo", "Codigo", 110),
            SelectorColumnasGrid.ColumnaVisible("descripcion", "Descripcion", 300),
            SelectorColumnasGrid.ColumnaVisible("precio_venta1", "Precio", 90),
            SelectorColumnasGrid.ColumnaVisible("unidad", "Unidad", 70),
            SelectorColumnasGrid.ColumnaVisible("existencia", "Existencia", 90),
            SelectorColumnasGrid.ColumnaVisible("equivale_kg", "Equivale kg", 100),
            col("minimo", "Minimo", 80),
            col("punto_reorden", "Reorden", 80),
            col("maximo", "Maximo", 80))
        Me.StartPosition = FormStartPosition.CenterScreen
        ' Order matters: Construir creates the controls and handlers that Buscar fills, the first
        ' search loads rows before AjustarParaCaja resizes them, and the layout is finalised last.
        Construir()
        txtFiltro.Text = filtroInicial
        Buscar()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, AddressOf Buscar)
        AjustarParaCaja()
    End Sub

    ''' <summary>
    ''' En un punto de venta abierto en caja crece y trae letra grande y
    ''' botones grandes para usarse con el dedo o tactil.
    ''' </summary>
    Private Sub AjustarParaCaja()
        ' The keyboard is bound in every mode; only the enlargement below depends on EnCaja.
        TecladoFlotante.Vincular(txtFiltro, "Buscar articulo")
        If Not TecladoFlotante.EnCaja() Then Return
        ' Math.Max only grows the window, e.g. 960 becomes 1100 and 520 becomes 760, while a
        ' larger size is kept.
        Me.Width = Math.Max(Me.Width, 1100)
        Me.Height = Math.Max(Me.Height, 760)
        Dim fuenteGrande = New Drawing.Font("Segoe UI", 12)
        txtFiltro.Font = fuenteGrande
        txtFiltro.Height = 44
        chkSoloConExistencia.Font = fuenteGrande
        chkSoloConExistencia.Height = 44
        grid.Font = fuenteGrande
        grid.RowTemplate.Height = 44
        grid.ColumnHeadersHeight = 44
        ' RowTemplate only affects rows created later, so rows already loaded by the constructor's
        ' search are resized one by one.
        For Each fila As DataGridViewRow In grid.Rows
            fila.Height = 44
        Next
        ' Only buttons placed directly on the form are enlarged, e.g. the 90-wide Seleccionar
        ' becomes 130 wide and 44 high.
        For Each ctl As Control In Me.Controls
            If TypeOf ctl Is Button Then
                ctl.Height = 44
                ctl.Width = Math.Max(ctl.Width, 130)
                ctl.Font = New Drawing.Font("Segoe UI", 12, FontStyle.Bold)
            End If
        Next
        ' Positions depend on txtFiltro.Height, which has just changed, so the layout is
        ' recomputed.
        Acomodar()
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label With {.Text = "Buscar (codigo, codigo de barras o descripcion)", .Left = 20, .Top = 18, .Width = 340})
        txtFiltro.SetBounds(20, 42, 440, 26)
        Me.Controls.Add(txtFiltro)
        chkSoloConExistencia.SetBounds(470, 44, 130, 24)
        chkSoloConExistencia.Checked = ocultarSinExistencia
        chkSoloConExistencia.Visible = almacenId.HasValue
        Me.Controls.Add(chkSoloConExistencia)
        AddHandler chkSoloConExistencia.CheckedChanged, Sub()
                                                            ocultarSinExistencia = chkSoloConExistencia.Checked
                                                            Buscar()
                                                        End Sub
        AddHandler txtFiltro.KeyDown, AddressOf TxtFiltroKeyDown
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)
        btnSeleccionar.Text = "Seleccionar"
        btnSeleccionar.Width = 90
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(grid)
        AddHandler grid.CellDoubleClick, AddressOf Seleccionar
        AddHandler grid.KeyDown, AddressOf GridKeyDown

        Me.AcceptButton = btnSeleccionar
        Me.KeyPreview = True
        AddHandler Me.KeyDown, Sub(s, e)
                                   If e.KeyCode = Keys.Escape Then
                                       e.SuppressKeyPress = True
                                       Me.DialogResult = DialogResult.Cancel
                                       Me.Close()
                                   End If
                               End Sub
        AddHandler Me.Resize, Sub() Acomodar()
        Acomodar()
    End Sub

    ''' <summary>
    ''' Lays out from the right edge. Example with client width 700 and the checkbox hidden: button
    ''' Left = 700-20-90 = 590, filter width = Max(160, Min(560, 590-20-10-0-20)) = 540, grid starts
    ''' at y = 42+26+12 = 80 and is 660 wide.
    ''' </summary>
    Private Sub Acomodar()
        Dim margen = 20
        btnSeleccionar.Top = txtFiltro.Top - 2
        btnSeleccionar.Height = Math.Max(txtFiltro.Height + 4, 28)
        btnSeleccionar.Left = Me.ClientSize.Width - margen - btnSeleccionar.Width
        chkSoloConExistencia.AutoSize = True
        ' When visible, the checkbox reserves its preferred width plus a 10-pixel gap, which is
        ' taken from the filter box.
        Dim anchoCheck = If(chkSoloConExistencia.Visible, chkSoloConExistencia.PreferredSize.Width + 10, 0)
        txtFiltro.Width = Math.Max(160, Math.Min(560, btnSeleccionar.Left - margen - 10 - anchoCheck - margen))
        chkSoloConExistencia.Left = txtFiltro.Right + 10
        ' Integer division centres the checkbox vertically against the filter box.
        chkSoloConExistencia.Top = txtFiltro.Top + (txtFiltro.Height - chkSoloConExistencia.Height) \ 2
        Dim y = txtFiltro.Bottom + 12
        ' Both sizes are clamped to at least 100 so a very small window never gives the grid zero
        ' or negative bounds.
        grid.SetBounds(margen, y, Math.Max(100, Me.ClientSize.Width - 2 * margen),
            Math.Max(100, Me.ClientSize.Height - y - margen))
    End Sub

    Private Sub TxtFiltroKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter in the filter runs the query at once instead of waiting for the dynamic search.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Buscar()
        End If
    End Sub

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter on the grid picks the current row, the same as a double click.
        If e.KeyCode = Keys.Enter Then Seleccionar(sender, e)
    End Sub

    Private Sub Buscar()
        Dim dt = ClienteApi.BuscarArticulos(txtFiltro.Text.Trim(), almacenId, incluirInactivos, ocultarSinExistencia, "")
        grid.DataSource = dt
        ' Helper columns are looked up by name after every bind, so a result without one of them
        ' is skipped instead of failing.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("nombre_corto") Then grid.Columns("nombre_corto").Visible = False
        If grid.Columns.Contains("en_cero") Then grid.Columns("en_cero").Visible = False
        If grid.Columns.Contains("presentacion_factor") Then grid.Columns("presentacion_factor").Visible = False
        ' Las unidades alternas se leen al seleccionar pero no se muestran.
        For Each nombreOculto In {"unidad_alterna_id", "unidad_alterna", "factor_alterna"}
            If grid.Columns.Contains(nombreOculto) Then grid.Columns(nombreOculto).Visible = False
        Next
        If grid.Columns.Contains("descripcion") Then
            ' The description takes whatever width remains but never drops below 200.
            grid.Columns("descripcion").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            grid.Columns("descripcion").MinimumWidth = 200
        End If
        ' Preselecting the first row lets Enter or Seleccionar pick the top match right away.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' With no current row, e.g. an empty result, nothing is set and the dialog stays open.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedArticuloId = CInt(grid.CurrentRow.Cells("id").Value)
        SelectedCodigo = grid.CurrentRow.Cells("codigo").Value.ToString()
        SelectedDescripcion = grid.CurrentRow.Cells("descripcion").Value.ToString()
        ' Values are reset before reading so a previous pick never leaks into a row whose column
        ' is missing or null.
        SelectedUnidadTexto = ""
        SelectedKgPorUnidad = Nothing
        If grid.Columns.Contains("unidad") Then SelectedUnidadTexto = Convert.ToString(grid.CurrentRow.Cells("unidad").Value)
        ' presentacion_factor se aprovecha para reportar "equivale kg" en
        ' la venta y la produccion POR articulo (nulo para los que se venden
        ' por pieza) sin cambiar el contrato de la API.
        If grid.Columns.Contains("presentacion_factor") AndAlso
           Not IsDBNull(grid.CurrentRow.Cells("presentacion_factor").Value) Then
            SelectedKgPorUnidad = Convert.ToDecimal(grid.CurrentRow.Cells("presentacion_factor").Value)
        End If
        SelectedUnidadAlternaId = Nothing
        SelectedUnidadAlternaTexto = ""
        SelectedFactorAlterna = Nothing
        ' The alternate unit's text and factor are read only when its id is not null, so the three
        ' values are set together or stay cleared together.
        If grid.Columns.Contains("unidad_alterna_id") AndAlso
           Not IsDBNull(grid.CurrentRow.Cells("unidad_alterna_id").Value) Then
            SelectedUnidadAlternaId = Convert.ToInt32(grid.CurrentRow.Cells("unidad_alterna_id").Value)
            SelectedUnidadAlternaTexto = Convert.ToString(grid.CurrentRow.Cells("unidad_alterna").Value)
            SelectedFactorAlterna = Convert.ToDecimal(grid.CurrentRow.Cells("factor_alterna").Value)
        End If
        ' Runs after the row values are set because it needs SelectedArticuloId.
        ResolverUnidadPorCodigoBarras()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ''' <summary>
    ''' Defaults to no unit and a base quantity of 1; a blank filter, e.g. "  " after Trim, returns
    ''' with these defaults without calling the API.
    ''' </summary>
    Private Sub ResolverUnidadPorCodigoBarras()
        SelectedUnidadId = Nothing
        SelectedCantidadUnidadBase = 1D
        Dim filtro = txtFiltro.Text.Trim()
        If filtro.Length = 0 Then Return
        ' The typed text is sent as is, whether it was a code, a barcode or a description, and the
        ' returned unit id and quantity replace the defaults.
        Dim info = ClienteApi.ObtenerUnidadPorCodigoBarras(SelectedArticuloId, filtro)
        SelectedUnidadId = info.UnidadId
        SelectedCantidadUnidadBase = info.CantidadUnidadBase
    End Sub

End Class
