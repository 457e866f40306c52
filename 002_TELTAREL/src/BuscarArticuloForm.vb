''' <summary>
''' Busqueda de articulos por codigo, codigo de barras o descripcion.
''' </summary>
Public Class BuscarArticuloForm
    Inherits Form
    Implements IFormBusqueda
    ' Busca articulos y devuelve los datos del renglon elegido.
    ' Si recibe almacenId, puede mostrar y filtrar segun la existencia en ese almacen.

    Private ReadOnly almacenId As Integer?
    Private ReadOnly incluirInactivos As Boolean
    Private ReadOnly paraCompra As Boolean
    ''' <summary>
    ''' Mutable because the checkbox handler rewrites it and Buscar sends it on each query; the
    ''' constructor forces it to False when there is no almacenId.
    ''' </summary>
    Private ocultarSinExistencia As Boolean
    ''' <summary>
    ''' Set once in Construir and read by Acomodar to decide whether the filter box must also leave
    ''' room for the transfer button.
    ''' </summary>
    Private mostrarTraspaso As Boolean
    Private ReadOnly chkSoloConExistencia As New CheckBox() With {.Text = "Solo con existencia"}
    Private ReadOnly btnSeleccionar As New Button
    Private ReadOnly btnPedirTraspaso As New Button With {.Text = "Pedir traspaso", .Width = 120, .Visible = False}
    Private ReadOnly txtFiltro As New TextBox
    Private ReadOnly grid As New DataGridView

    Public Property SelectedArticuloId As Integer
    Public Property SelectedCodigo As String
    Public Property SelectedDescripcion As String

    Public Property SelectedUnidadTexto As String = ""
    ''' <summary>
    ''' Filled from the hidden presentacion_factor column and left Nothing when that cell is DBNull
    ''' or the column is absent.
    ''' </summary>
    Public Property SelectedKgPorUnidad As Decimal?
    Public Property SelectedUnidadAlternaId As Integer?
    Public Property SelectedUnidadAlternaTexto As String = ""
    Public Property SelectedFactorAlterna As Decimal?
    ''' <summary>
    ''' This and SelectedCantidadUnidadBase are set only by ResolverUnidadPorCodigoBarras; without a
    ''' filter text they stay Nothing and 1.
    ''' </summary>
    Public Property SelectedUnidadId As Integer?
    Public Property SelectedCantidadUnidadBase As Decimal = 1D

    Public ReadOnly Property SelectedId As Integer Implements IFormBusqueda.SelectedId
        Get
            ' Lets generic callers of IFormBusqueda read the chosen article id without knowing
            ' this form.
            Return SelectedArticuloId
        End Get
    End Property

    ' almacenId activa el ocultado por existencia.
    Public Sub New(
        Optional ByVal filtroInicial As String = "",
        Optional ByVal almacenId As Integer? = Nothing,
        Optional ByVal incluirInactivos As Boolean = False,
        Optional ByVal ocultarSinExistencia As Boolean = False,
        Optional ByVal enPuntoDeVenta As Boolean = False,
        Optional ByVal paraCompra As Boolean = False
    )
        ' paraCompra pide tambien la unidad alterna del renglon.

        Me.almacenId = almacenId
        Me.paraCompra = paraCompra
        Me.incluirInactivos = incluirInactivos
        ' Example: ocultarSinExistencia True with almacenId Nothing gives False, so the checkbox
        ' starts unchecked and, per Construir, hidden.
        Me.ocultarSinExistencia = ocultarSinExistencia AndAlso almacenId.HasValue

        Me.Text = "Buscar articulo"
        Me.Width = If(enPuntoDeVenta, 960, 720)
        Me.Height = 520
        ' The grid name is reused by Construir as the point-of-sale test that can enable the
        ' transfer button.
        grid.Name = If(enPuntoDeVenta, "rejillaPuntoVenta", "rejilla")
        ' En la caja todas las columnas salen visibles; en escritorio minimo, reorden y maximo son opcionales.
        Dim opcional As Func(Of String, String, Integer, SelectorColumnasGrid.ColumnaRejilla) =
            If(enPuntoDeVenta, New Func(Of String, String, Integer, SelectorColumnasGrid.ColumnaRejilla)(AddressOf SelectorColumnasGrid.ColumnaVisible), AddressOf SelectorColumnasGrid.ColumnaOpcional)
        ' Columns are declared before Construir and the first Buscar so the layout and first load
        ' find them.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("codigo", "Codigo", 110),
            SelectorColumnasGrid.ColumnaVisible("descripcion", "Descripcion", 300),
            SelectorColumnasGrid.ColumnaVisible("precio_venta1", "Precio", 90),
            SelectorColumnasGrid.ColumnaVisible("unidad", "Unidad", 70),
            SelectorColumnasGrid.ColumnaVisible("existencia", "Existencia", 90),
            SelectorColumnasGrid.ColumnaVisible("equivale_kg", "Equivale kg", 100),
            opcional("minimo", "Minimo", 80),
            opcional("punto_reorden", "Reorden", 80),
            opcional("maximo", "Maximo", 80))
        Me.StartPosition = FormStartPosition.CenterScreen

        Construir()
        ' The initial filter is set before the first Buscar so the opening result list already
        ' uses it.
        txtFiltro.Text = filtroInicial
        Buscar()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, AddressOf Buscar)
        ' Runs last so it can resize rows already loaded by the first Buscar and redo the layout
        ' with larger controls.
        AjustarParaCaja()
    End Sub

    ' En la caja tactil los controles se agrandan para tocarlos con el dedo.
    Private Sub AjustarParaCaja()
        ' El vinculo se hace antes de salir: el teclado flotante tambien vive en escritorio.
        TecladoFlotante.Vincular(txtFiltro, "Buscar articulo")
        If Not TecladoFlotante.EnCaja() Then Return
        ' Math.Max only grows the form: 720 becomes 1100, and a width already above 1100 is kept.
        Me.Width = Math.Max(Me.Width, 1100)
        Me.Height = Math.Max(Me.Height, 760)
        Dim fuente = New Font("Segoe UI", 12)
        txtFiltro.Font = fuente : txtFiltro.Height = 44
        chkSoloConExistencia.Font = fuente : chkSoloConExistencia.Height = 44
        grid.Font = fuente
        grid.RowTemplate.Height = 44
        grid.ColumnHeadersHeight = 44
        ' Rows loaded before this point keep their old height, so each one is set by hand besides
        ' the template.
        For Each fila As DataGridViewRow In grid.Rows
            fila.Height = 44
        Next
        ' Only direct children of the form are visited; both buttons are added directly to
        ' Me.Controls.
        For Each ctl As Control In Me.Controls
            If TypeOf ctl Is Button Then
                ctl.Height = 44
                ctl.Width = Math.Max(ctl.Width, 130)
                ctl.Font = New Font("Segoe UI", 12, FontStyle.Bold)
            End If
        Next
        ' Recomputes positions because the filter and button heights changed.
        Acomodar()
    End Sub

    Private Sub Construir()
        Me.Controls.Add(New Label() With {.Text = "Buscar (codigo, codigo de barras o descripcion)", .Left = 20, .Top = 18, .Width = 340})
        txtFiltro.SetBounds(20, 42, 440, 26)
        Me.Controls.Add(txtFiltro)

        chkSoloConExistencia.SetBounds(470, 44, 130, 24)
        chkSoloConExistencia.Checked = ocultarSinExistencia
        chkSoloConExistencia.Visible = almacenId.HasValue
        Me.Controls.Add(chkSoloConExistencia)
        ' Toggling the checkbox stores the new flag and reruns the search so the server applies or
        ' drops the stock filter.
        AddHandler chkSoloConExistencia.CheckedChanged, Sub(s, e)
                                                            ocultarSinExistencia = chkSoloConExistencia.Checked
                                                            Buscar()
                                                        End Sub

        AddHandler txtFiltro.KeyDown, AddressOf TxtFiltroKeyDown
        modBusquedaDinamica.Vincular(txtFiltro, grid, AddressOf Buscar)

        btnSeleccionar.Text = "Seleccionar"
        btnSeleccionar.Width = 90
        Me.Controls.Add(btnSeleccionar)
        AddHandler btnSeleccionar.Click, AddressOf Seleccionar

        ' All three must hold: point-of-sale grid name, TraspasosCajaForm.CajaConcede, and at
        ' least one of the two permissions.
        mostrarTraspaso = grid.Name = "rejillaPuntoVenta" AndAlso
            TraspasosCajaForm.CajaConcede() AndAlso
            (Sesion.TienePermiso("traMsSolicitud") OrElse Sesion.TienePermiso("posVenta"))
        btnPedirTraspaso.Visible = mostrarTraspaso
        Me.Controls.Add(btnPedirTraspaso)
        AddHandler btnPedirTraspaso.Click, AddressOf PedirTraspaso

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
                                   ' Escape closes with Cancel, so the caller gets no Selected
                                   ' values.
                                   If e.KeyCode = Keys.Escape Then e.SuppressKeyPress = True : Me.DialogResult = DialogResult.Cancel : Me.Close()
                               End Sub
        AddHandler Me.Resize, Sub(s, e) Acomodar()

        Acomodar()
    End Sub

    ''' <summary>
    ''' Buttons are anchored right, the filter box takes the space left, the checkbox follows it and
    ''' the grid fills below.
    ''' </summary>
    Private Sub Acomodar()
        Dim margen = 20
        btnSeleccionar.Top = txtFiltro.Top - 2
        ' At least 28 pixels, or the filter height plus 4, e.g. 44 + 4 = 48 in the touch layout.
        btnSeleccionar.Height = Math.Max(txtFiltro.Height + 4, 28)
        btnSeleccionar.Left = Me.ClientSize.Width - margen - btnSeleccionar.Width
        btnPedirTraspaso.Top = btnSeleccionar.Top
        btnPedirTraspaso.Height = btnSeleccionar.Height
        btnPedirTraspaso.Left = btnSeleccionar.Left - 10 - btnPedirTraspaso.Width
        Dim limite = If(mostrarTraspaso, btnPedirTraspaso.Left, btnSeleccionar.Left)
        chkSoloConExistencia.AutoSize = True
        Dim chkAncho = If(almacenId.HasValue, chkSoloConExistencia.PreferredSize.Width + 10, 0)
        ' Example: client width 700 gives btnSeleccionar.Left = 700 - 20 - 90 = 590; with no
        ' transfer button and a 120-pixel checkbox (130 with gap), width = Max(160, Min(560, 590 -
        ' 20 - 10 - 130 - 20)) = 410.
        txtFiltro.Width = Math.Max(160, Math.Min(560, limite - margen - 10 - chkAncho - margen))
        chkSoloConExistencia.Left = txtFiltro.Right + 10
        ' Centers the checkbox vertically on the filter box using integer division.
        chkSoloConExistencia.Top = txtFiltro.Top + (txtFiltro.Height - chkSoloConExistencia.Height) \ 2
        Dim arriba = txtFiltro.Bottom + 12
        ' The grid fills the rest of the client area but never shrinks below 100 by 100.
        grid.SetBounds(margen, arriba, Math.Max(100, Me.ClientSize.Width - 2 * margen), Math.Max(100, Me.ClientSize.Height - arriba - margen))
    End Sub

    Private Sub TxtFiltroKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Buscar()
        End If
    End Sub

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then Seleccionar(sender, e)
    End Sub

    Private Sub Buscar()
        ' The trimmed filter, store, inactive flag, stock flag and purchase flag all go to the
        ' server on every search.
        Dim dt = ClienteApi.BuscarArticulos(txtFiltro.Text.Trim(), almacenId, incluirInactivos, ocultarSinExistencia, "", paraCompra)
        grid.DataSource = dt
        ' Helper columns such as id and presentacion_factor are hidden, not removed, because
        ' Seleccionar still reads them from the current row.
        If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        If grid.Columns.Contains("nombre_corto") Then grid.Columns("nombre_corto").Visible = False
        If grid.Columns.Contains("en_cero") Then grid.Columns("en_cero").Visible = False
        If grid.Columns.Contains("presentacion_factor") Then grid.Columns("presentacion_factor").Visible = False
        ' Las columnas de unidad alterna viajan ocultas.
        For Each col In {"unidad_alterna_id", "unidad_alterna", "factor_alterna"}
            If grid.Columns.Contains(col) Then grid.Columns(col).Visible = False
        Next
        ' Description absorbs the extra width but keeps at least 200 pixels.
        If grid.Columns.Contains("descripcion") Then grid.Columns("descripcion").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill : grid.Columns("descripcion").MinimumWidth = 200
        ' The first row is highlighted after each load so the user sees the top match.
        If grid.Rows.Count > 0 Then grid.Rows(0).Selected = True
    End Sub

    Private Sub PedirTraspaso(sender As Object, e As EventArgs)
        ' Without a current row only a message is shown and nothing is requested.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            MessageBox.Show("Marca el articulo que quieres pedir.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The id cell is cast directly, so it relies on the hidden id column the search returns.
        Dim articuloId As Integer = CType(grid.CurrentRow.Cells("id").Value, Integer)
        Dim codigo = Convert.ToString(grid.CurrentRow.Cells("codigo").Value)
        Dim descripcion = Convert.ToString(grid.CurrentRow.Cells("descripcion").Value)
        ' The request form is modal and disposed on return; this search form stays open
        ' afterwards.
        Using frm As New SolicitudTraspasoForm(True, articuloId, codigo, descripcion)
            frm.ShowDialog(Me)
        End Using
    End Sub

    ' Llena los SelectedXxx y cierra con DialogResult OK.
    Private Sub Seleccionar(sender As Object, e As EventArgs)
        ' With no current row the click or Enter does nothing and the dialog stays open.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        SelectedArticuloId = CType(grid.CurrentRow.Cells("id").Value, Integer)
        SelectedCodigo = grid.CurrentRow.Cells("codigo").Value.ToString()
        SelectedDescripcion = grid.CurrentRow.Cells("descripcion").Value.ToString()
        ' Unit values are reset first so a result without these columns leaves empty values, not
        ' earlier ones.
        SelectedUnidadTexto = ""
        SelectedKgPorUnidad = Nothing
        If grid.Columns.Contains("unidad") Then
            SelectedUnidadTexto = Convert.ToString(grid.CurrentRow.Cells("unidad").Value)
        End If
        ' DBNull leaves SelectedKgPorUnidad as Nothing instead of failing the conversion.
        If grid.Columns.Contains("presentacion_factor") AndAlso Not IsDBNull(grid.CurrentRow.Cells("presentacion_factor").Value) Then
            SelectedKgPorUnidad = Convert.ToDecimal(grid.CurrentRow.Cells("presentacion_factor").Value)
        End If
        ' La unidad alterna solo se llena si la fila la trae; si no, queda vacia.
        SelectedUnidadAlternaId = Nothing
        SelectedUnidadAlternaTexto = ""
        SelectedFactorAlterna = Nothing
        ' Only the alternate unit id is tested for DBNull; when it has a value, its text and
        ' factor are read from the same row.
        If grid.Columns.Contains("unidad_alterna_id") AndAlso Not IsDBNull(grid.CurrentRow.Cells("unidad_alterna_id").Value) Then
            SelectedUnidadAlternaId = Convert.ToInt32(grid.CurrentRow.Cells("unidad_alterna_id").Value)
            SelectedUnidadAlternaTexto = Convert.ToString(grid.CurrentRow.Cells("unidad_alterna").Value)
            SelectedFactorAlterna = Convert.ToDecimal(grid.CurrentRow.Cells("factor_alterna").Value)
        End If

        ' Si el filtro es un codigo de barras con unidad propia, esa manda sobre la que trajo la fila.
        ResolverUnidadPorCodigoBarras()

        ' Callers read the Selected properties only after seeing DialogResult.OK.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    ' El codigo de barras confirma la unidad con que se escaneo: empaque, caja o pieza.
    Private Sub ResolverUnidadPorCodigoBarras()
        ' Defaults mean no specific unit and one base unit per scan.
        SelectedUnidadId = Nothing
        SelectedCantidadUnidadBase = 1D
        Dim filtro = txtFiltro.Text.Trim()
        ' An empty filter skips the server call, so the defaults of Nothing and 1 remain.
        If filtro.Length = 0 Then Return
        ' The filter text is sent as typed; the server answer replaces both defaults, whatever the
        ' match on the code.
        Dim info = ClienteApi.ObtenerUnidadPorCodigoBarras(SelectedArticuloId, filtro)
        SelectedUnidadId = info.UnidadId
        SelectedCantidadUnidadBase = info.CantidadUnidadBase
    End Sub

End Class
