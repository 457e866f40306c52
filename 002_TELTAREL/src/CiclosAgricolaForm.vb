' Edits agricultural cycles: a grid lists every cycle from the API, and selecting a row fetches
' that cycle and fills the fields through Mostrar. Rancho, product and sector are picked in search
' dialogs built from the catalog in cat, and each pick asks the server for a suggested code while
' the record is still new. Guardar posts the fields, shows the returned record, then reloads the
' catalog and the grid. The cargando flag is shared by Cargar, Mostrar, GridSeleccion and
' SugerirCodigo so that events raised while controls are being filled do nothing.
Option Strict On

Public Class CiclosAgricolaForm

    ''' <summary>
    ''' Ranchos, products and sectors for the search dialogs and the Elegir lookups; reloaded after
    ''' each save so the available hectares match the server.
    ''' </summary>
    Private cat As CultivoAgricolaPos.CatalogosCultivoDTO
    ''' <summary>
    ''' Record on screen; Id 0 means new, which enables code suggestion, and its Id is used to
    ''' reselect the grid row after a reload.
    ''' </summary>
    Private actual As CultivoAgricolaPos.CicloAgricolaDTO

    ''' <summary>
    ''' Chosen ids stay Nothing until picked and are sent as they are by Guardar.
    ''' </summary>
    Private ranchoId As Integer?
    Private articuloId As Integer?
    Private sectorId As Integer?
    ''' <summary>
    ''' True while Cargar or Mostrar set controls, so GridSeleccion and SugerirCodigo ignore the
    ''' events this raises.
    ''' </summary>
    Private cargando As Boolean

    Public Sub New()
        Me.Text = "Códigos de cultivo"
        Me.Width = 1300
        Me.Height = 820
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MinimumSize = New Size(900, 600)

        ' Must run before Cargar and Limpiar, which write to the grid and fields placed here; the
        ' search lambdas read cat only when clicked, so cat can still be empty at this point.
        Construir()

        cat = ClienteApi.ApiGet(Of CultivoAgricolaPos.CatalogosCultivoDTO)("/api/agricola/ciclos/catalogos")

        Cargar()
        ' Starts the form on a blank new cycle whatever row the grid selected while loading.
        Limpiar()

        ' Hides id again on every rebind, not only those done by Cargar.
        AddHandler grid.DataBindingComplete, Sub()
                                                 If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
                                             End Sub

        ' Estado y rancho como listas; totales de superficie, presupuesto y cajas.
        CatalogoPanel.Aplicar(Me, grid, "estado", "rancho") _
            .Sumar("superficie", "presupuesto", "cajas_cosechadas")

        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)

        ' Tema visual
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Builds the search dialog table with id first; conDisponible adds available hectares, so a
    ''' rancho with Disponible 12.5 becomes (id, Codigo, Nombre, 12.5).
    ''' </summary>
    Private Shared Function Tabla(l As IEnumerable(Of CultivoAgricolaPos.OpcionCultivoDTO), conDisponible As Boolean) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("Clave")
        dt.Columns.Add("Nombre")
        If conDisponible Then dt.Columns.Add("Disponible (ha)", GetType(Decimal))
        For Each o In l
            If conDisponible Then
                dt.Rows.Add(o.Id, o.Codigo, o.Nombre, o.Disponible)
            Else
                dt.Rows.Add(o.Id, o.Codigo, o.Nombre)
            End If
        Next
        Return dt
    End Function

    Private Sub Construir()
        ' Two field columns at x 25 and 470, rows 38 px apart.
        Dim x1 As Integer = 25
        Dim x2 As Integer = 470
        Dim fila As Integer = 20
        Dim paso As Integer = 38

        UiHelpers.AgregarCampo(Me, "Rancho", x1, fila, txtRancho, 260, 24, 130, Nothing)
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtRancho, "Buscar rancho (F9)",
            Function() New BuscarEnListaAgricolaForm("Rancho", Tabla(cat.Ranchos, True)),
            AddressOf ElegirRancho, Nothing)
        UiHelpers.AgregarCampo(Me, "Código", x2, fila, txtCodigo, 160, 24, 130, Nothing)
        fila += paso

        UiHelpers.AgregarCampo(Me, "Producto comercial", x1, fila, txtProducto, 260, 24, 130, Nothing)
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtProducto, "Buscar producto comercial (F9)",
            Function() New BuscarEnListaAgricolaForm("Producto comercial", Tabla(cat.Productos, False)),
            AddressOf ElegirProducto, Nothing)
        UiHelpers.AgregarCampo(Me, "Fecha pronosticada", x2, fila, dtpPronosticada, 150, 24, 130, Nothing)
        fila += paso

        UiHelpers.AgregarCampo(Me, "Sector", x1, fila, txtSector, 260, 24, 130, Nothing)
        ' Only sectors whose PadreId equals the chosen rancho are listed; with no rancho chosen
        ' the list is empty.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtSector, "Buscar sector del rancho (F9)",
            Function() New BuscarEnListaAgricolaForm("Sector",
                         Tabla(cat.Sectores.Where(Function(s) ranchoId.HasValue AndAlso
                         s.PadreId.HasValue AndAlso s.PadreId.Value = ranchoId.Value), True)),
            AddressOf ElegirSector, Nothing)
        UiHelpers.AgregarCampo(Me, "Fecha de cierre", x2, fila, dtpCierre, 150, 24, 130, Nothing)
        fila += paso

        UiHelpers.AgregarCampo(Me, "Fecha de siembra", x1, fila, dtpSiembra, 150, 24, 130, Nothing)
        UiHelpers.AgregarCampo(Me, "Presupuesto", x2, fila, numPresupuesto, 150, 24, 130, Nothing)
        fila += paso

        UiHelpers.AgregarCampo(Me, "Superficie (ha)", x1, fila, numSuperficie, 120, 24, 130, Nothing)
        chkActivo.Left = x2 + 135
        chkActivo.Top = fila + 3
        Me.Controls.Add(chkActivo)
        fila += paso

        UiHelpers.AgregarCampo(Me, "Comentarios", x1, fila, txtComentarios, 700, 56, 130, Nothing)
        fila += 70

        lblInfo.Left = x1
        lblInfo.Top = fila
        Me.Controls.Add(lblInfo)
        fila += 50

        ' The sowing date is a parameter of the suggestion, so changing it asks again.
        AddHandler dtpSiembra.ValueChanged, Sub() SugerirCodigo()

        Dim btnNuevo As New Button With {.Text = "Nuevo", .Width = 120, .Left = x1, .Top = fila}
        Dim btnGuardar As New Button With {.Text = "Guardar", .Width = 120, .Left = x1 + 130, .Top = fila}
        Me.Controls.AddRange(New Control() {btnNuevo, btnGuardar})
        AddHandler btnNuevo.Click, Sub() Limpiar()
        AddHandler btnGuardar.Click, Sub() Guardar()

        grid.SetBounds(25, fila + 50, 1230, 330)
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        Me.Controls.Add(grid)
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
    End Sub

    Private Sub Cargar()
        ' Remembers the shown cycle so it can be reselected after rebinding; 0 means nothing to
        ' restore.
        Dim idPrevio As Integer = If(actual IsNot Nothing, actual.Id, 0)
        cargando = True
        Try
            grid.DataSource = ClienteApi.ApiTabla("/api/agricola/ciclos")
            Encabezado("codigo", "Código", 110)
            Encabezado("rancho", "Rancho", 160)
            Encabezado("sector", "Sector", 90)
            Encabezado("producto", "Producto comercial", 160)
            Encabezado("fecha_siembra", "Siembra", 90)
            Encabezado("fecha_pronosticada", "Pronosticada", 95)
            Encabezado("fecha_cierre", "Cierre", 90)
            Encabezado("superficie", "Superficie (ha)", 100)
            Encabezado("presupuesto", "Presupuesto", 110)
            Encabezado("cajas_cosechadas", "Cajas cosechadas", 110)
            Encabezado("estado", "Estado", 80)
            If grid.Columns.Contains("id") Then grid.Columns("id").Visible = False
        Finally
            cargando = False
        End Try
        ' Reselection runs after cargando is cleared.
        If idPrevio > 0 Then
            For Each row As DataGridViewRow In grid.Rows
                ' Assumes every row has a non-null id.
                If CInt(row.Cells("id").Value) = idPrevio Then
                    grid.CurrentCell = row.Cells("codigo")
                    Exit For
                End If
            Next
        End If
    End Sub

    Private Sub Encabezado(nombre As String, texto As String, ancho As Integer)
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = texto
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        ' Skips events raised during rebinding and when no row is current.
        If cargando OrElse grid.CurrentRow Is Nothing Then Return
        Try
            ' Fetches the full record by id because the grid lacks fields such as comments and the
            ' rancho, product and sector ids.
            Mostrar(ClienteApi.ApiGet(Of CultivoAgricolaPos.CicloAgricolaDTO)("/api/agricola/ciclos/" & CInt(grid.CurrentRow.Cells("id").Value)))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Mostrar(c As CultivoAgricolaPos.CicloAgricolaDTO)
        cargando = True
        Try
            actual = c
            ranchoId = c.RanchoId
            txtRancho.Text = c.Rancho
            articuloId = c.ArticuloId
            txtProducto.Text = c.Producto
            sectorId = c.SectorId
            txtSector.Text = c.Sector
            ' A cycle without a sowing date shows today.
            dtpSiembra.Value = If(c.FechaSiembra, Date.Today)
            FijarFecha(dtpPronosticada, c.FechaPronosticada)
            FijarFecha(dtpCierre, c.FechaCierre)
            ' Clamps into the control's range, since NumericUpDown rejects values outside
            ' Minimum..Maximum; a negative value shows as 0.
            numSuperficie.Value = Math.Min(numSuperficie.Maximum, Math.Max(0D, c.Superficie))
            numPresupuesto.Value = Math.Min(numPresupuesto.Maximum, Math.Max(0D, c.Presupuesto))
            txtComentarios.Text = c.Comentarios
            chkActivo.Checked = c.Activo
            txtCodigo.Text = c.Codigo
            ' Existing cycle with Lotes 2 shows "2 cosecha(s), <formatted cajas> cajas" plus the
            ' warning that the code and links are locked; a new one shows the suggestion hint.
            lblInfo.Text = If(c.Id > 0,
                              c.Lotes & " cosecha(s), " & FormatoPos.Cantidad(c.CajasCosechadas) & " cajas" &
                              If(c.Lotes > 0, ". Con cosechas ya no cambia de código, rancho, sector ni producto.", ""),
                              "Código nuevo: se sugiere al elegir rancho, producto y sector.")
        Finally
            cargando = False
        End Try
    End Sub

    ''' <summary>
    ''' Unchecked marks the optional date as empty; Guardar reads Checked to send Nothing.
    ''' </summary>
    Private Shared Sub FijarFecha(d As DateTimePicker, f As Date?)
        d.Value = If(f, Date.Today)
        d.Checked = f.HasValue
    End Sub

    Private Sub Limpiar()
        ' Blank record with Id 0, so SugerirCodigo is allowed to run for it.
        Mostrar(New CultivoAgricolaPos.CicloAgricolaDTO() With {.FechaSiembra = Date.Today, .Activo = True})
    End Sub

    Private Sub ElegirRancho(id As Integer)
        Dim r = cat.Ranchos.FirstOrDefault(Function(x) x.Id = id)
        If r Is Nothing Then Return
        ' Sectors belong to a rancho, so changing rancho drops the sector; picking the same rancho
        ' again keeps it.
        If Not ranchoId.HasValue OrElse ranchoId.Value <> r.Id Then
            sectorId = Nothing
            txtSector.Text = ""
        End If
        ranchoId = r.Id
        txtRancho.Text = r.Nombre
        SugerirCodigo()
    End Sub

    Private Sub ElegirProducto(id As Integer)
        Dim p = cat.Productos.FirstOrDefault(Function(x) x.Id = id)
        If p Is Nothing Then Return
        articuloId = p.Id
        txtProducto.Text = p.Nombre
        SugerirCodigo()
    End Sub

    Private Sub ElegirSector(id As Integer)
        Dim s = cat.Sectores.FirstOrDefault(Function(x) x.Id = id)
        If s Is Nothing Then Return
        sectorId = s.Id
        txtSector.Text = s.Nombre
        ' Uses the sector's available hectares only when no surface was entered, so a typed value
        ' is kept.
        If numSuperficie.Value = 0 Then
            numSuperficie.Value = Math.Min(numSuperficie.Maximum, Math.Max(0D, s.Disponible))
        End If
        SugerirCodigo()
    End Sub

    Private Sub SugerirCodigo()
        ' Suggests only for unsaved cycles and never while controls are being filled.
        If cargando OrElse (actual IsNot Nothing AndAlso actual.Id > 0) Then Return
        If Not articuloId.HasValue OrElse Not ranchoId.HasValue Then Return
        Try
            Dim r = ClienteApi.ApiGet(Of Dictionary(Of String, String))(
                "/api/agricola/ciclos/sugerir?sectorId=" & If(sectorId, ranchoId).Value &
                "&articuloId=" & articuloId.Value &
                "&fecha=" & dtpSiembra.Value.ToString("yyyy-MM-dd"))
            ' A failed call or an answer without "codigo" leaves the current code untouched.
            If r IsNot Nothing AndAlso r.ContainsKey("codigo") Then txtCodigo.Text = r("codigo")
        Catch
        End Try
    End Sub

    Private Sub Guardar()
        Dim ciclo As New CultivoAgricolaPos.CicloAgricolaDTO() With {
            .Id = If(actual Is Nothing, 0, actual.Id),
            .Codigo = txtCodigo.Text.Trim(),
            .RanchoId = ranchoId,
            .ArticuloId = articuloId,
            .SectorId = sectorId,
            .FechaSiembra = dtpSiembra.Value.Date
        }
        ' An unchecked picker sends Nothing instead of its displayed date.
        ciclo.FechaPronosticada = If(dtpPronosticada.Checked,
            CType(dtpPronosticada.Value.Date, Date?), Nothing)
        ciclo.FechaCierre = If(dtpCierre.Checked,
            CType(dtpCierre.Value.Date, Date?), Nothing)
        ciclo.Superficie = numSuperficie.Value
        ciclo.Presupuesto = numPresupuesto.Value
        ciclo.Comentarios = txtComentarios.Text
        ciclo.Activo = chkActivo.Checked
        Try
            ' Shows the record the server returns, so actual gets its Id and code before Cargar
            ' uses actual.Id to reselect its row.
            Mostrar(ClienteApi.ApiPost(Of CultivoAgricolaPos.CicloAgricolaDTO)("/api/agricola/ciclos", ciclo))
            cat = ClienteApi.ApiGet(Of CultivoAgricolaPos.CatalogosCultivoDTO)("/api/agricola/ciclos/catalogos")
            Cargar()
        Catch ex As Exception
            ' On failure the typed values stay on screen for another attempt.
            MessageBox.Show(Me, ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
