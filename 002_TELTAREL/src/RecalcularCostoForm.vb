''' <summary>
''' A form that recalculates article costs from a chosen day, and lists the history of past
''' recalculations and corrections in a searchable grid. The user picks a start date and,
''' optionally, specific articles. `_elegidos` holds those articles; `PintarElegidos` mirrors it
''' into the list box, and `Solicitud` turns it into request ids. `Revisar` first asks `ClienteApi`
''' for a preview. It then opens `RecalculoVistaPreviaForm` with a closure that applies the
''' recalculation. When that dialog returns OK, `Cargar` reloads the history and `Pintar` filters
''' and rebinds it.
''' </summary>
Public Class RecalcularCostoForm
    Inherits Form

    Private ReadOnly dtpDesde As New DateTimePicker() With {.Format = DateTimePickerFormat.Custom, .CustomFormat = FormatoPos.FormatoFecha, .Width = 120}
    Private ReadOnly txtArticulo As New TextBox()
    Private ReadOnly lstArticulos As New ListBox()
    Private ReadOnly btnQuitar As New Button() With {.Text = "Quitar"}
    Private ReadOnly lblAlcance As New Label()
    Private ReadOnly chkRespetarManuales As New CheckBox() With {.Text = "Respetar los costos que alguien fijo a mano", .AutoSize = True, .Checked = True}
    Private ReadOnly btnRevisar As New Button() With {.Text = "Revisar..."}
    Private ReadOnly grid As New DataGridView()
    Private txtBuscar As TextBox
    ''' <summary>
    ''' Kept in the same order as the `lstArticulos` items, so a list box index is also an index
    ''' into this list; `btnQuitar` relies on that. When empty, `Solicitud` sends an empty id list.
    ''' </summary>
    Private ReadOnly _elegidos As New List(Of (Id As Integer, Nombre As String))()
    ''' <summary>
    ''' Starts as an empty table so that `Pintar` can bind the grid even when `Cargar` fails.
    ''' </summary>
    Private _historial As DataTable = New DataTable()

    Sub New(Optional articuloId As Integer? = Nothing)
        Text = "Recalcular costos"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1100, 620)
        StartPosition = FormStartPosition.CenterScreen
        ' The default start is a week back; for example, a form opened on the 10th starts on the
        ' 3rd.
        dtpDesde.Value = Date.Today.AddDays(-7)
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 125),
            SelectorColumnasGrid.ColumnaVisible("origen", "Que fue", 120),
            SelectorColumnasGrid.ColumnaVisible("usuario", "Quien", 140),
            SelectorColumnasGrid.ColumnaVisible("desde", "Desde", 90),
            SelectorColumnasGrid.ColumnaVisible("articulos", "Articulos", 75),
            SelectorColumnasGrid.ColumnaVisible("movimientos", "Movimientos", 90),
            SelectorColumnasGrid.ColumnaVisible("renglones_venta", "Renglones vendidos", 100),
            SelectorColumnasGrid.ColumnaVisible("cambio_utilidad", "Cambio en utilidad", 110),
            SelectorColumnasGrid.ColumnaVisible("valor_antes", "Inventario antes", 115),
            SelectorColumnasGrid.ColumnaVisible("valor_despues", "Inventario despues", 115),
            SelectorColumnasGrid.ColumnaVisible("motivo", "Motivo", 400),
            SelectorColumnasGrid.ColumnaOpcional("id", "Registro", 70))
        ' `Construir` assigns `txtBuscar` and adds the grid, so it must run before `Cargar`, whose
        ' `Pintar` reads the search text and binds the grid.
        Construir()
        ' An article id passed by the caller is preselected as if it had been picked in the
        ' search.
        If articuloId.HasValue Then AgregarArticulo(articuloId.Value)
        PanelModulo.MostrarResumen(grid, "origen", "cambio_utilidad")
        Cargar()
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim gb = New GroupBox() With {.Text = "Que se recalcula", .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        gb.SetBounds(16, 10, 1450, 190)
        Controls.Add(gb)
        UiHelpers.AgregarCampo(gb, "Desde el dia", 16, 28, dtpDesde, 120, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(gb, "Articulo", 16, 64, txtArticulo, 220, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        ' The search dialog opens seeded with the typed text, and the id it returns goes through
        ' `AgregarArticulo`.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtArticulo, "Buscar articulo (F9)", Function() New BuscarArticuloForm(txtArticulo.Text, Nothing, True, False, False), Sub(id) AgregarArticulo(id), Nothing)
        lstArticulos.SetBounds(480, 24, 520, 150)
        gb.Controls.Add(lstArticulos)
        btnQuitar.SetBounds(1010, 24, 90, 28)
        AddHandler btnQuitar.Click, Sub()
                                        ' With no selection the index is -1, and the click does
                                        ' nothing.
                                        If lstArticulos.SelectedIndex < 0 Then Return
                                        _elegidos.RemoveAt(lstArticulos.SelectedIndex)
                                        PintarElegidos()
                                    End Sub
        gb.Controls.Add(btnQuitar)
        lblAlcance.SetBounds(16, 104, 450, 40)
        lblAlcance.ForeColor = SystemColors.GrayText
        gb.Controls.Add(lblAlcance)
        chkRespetarManuales.Location = New Point(16, 150)
        gb.Controls.Add(chkRespetarManuales)
        btnRevisar.SetBounds(1230, 130, 200, 44)
        btnRevisar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnRevisar.Font = New Font("Segoe UI", 10.5F, FontStyle.Bold)
        ' Without the `invRecalcularCosto` permission the review button is hidden, and the form
        ' only shows history.
        btnRevisar.Visible = Sesion.TienePermiso("invRecalcularCosto")
        AddHandler btnRevisar.Click, Sub() Revisar()
        gb.Controls.Add(btnRevisar)
        PintarElegidos()
        Controls.Add(New Label() With {.Text = "Recalculos y correcciones hechos", .Location = New Point(16, 214), .AutoSize = True, .Font = New Font("Segoe UI", 10, FontStyle.Bold)})
        txtBuscar = PanelModulo.AgregarBusqueda(Me, 300, 208, grid, AddressOf Pintar, 320, "Buscar")
        grid.SetBounds(16, 246, 1450, 520)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Controls.Add(grid)
    End Sub

    Private Sub AgregarArticulo(id As Integer)
        ' An id already chosen is ignored, so it is never sent twice.
        If _elegidos.Any(Function(x) x.Id = id) Then Return
        ' The display name falls back to the id as text. This happens if the lookup throws, which
        ' is swallowed, or returns `Nothing`; either way the article is still added.
        Dim nombre = id.ToString()
        Try
            Dim info = ClienteApi.ObtenerInfoParaRenglonVenta(id)
            If info IsNot Nothing Then nombre = info.Codigo & "  " & info.Descripcion
        Catch
        End Try
        _elegidos.Add((id, nombre))
        txtArticulo.Clear()
        PintarElegidos()
    End Sub

    Private Sub PintarElegidos()
        lstArticulos.Items.Clear()
        For Each elegido In _elegidos
            lstArticulos.Items.Add(elegido.Nombre)
        Next
        ' The label states the scope: either the count of chosen articles, or a warning that
        ' nothing is chosen.
        lblAlcance.Text = If(_elegidos.Count = 0,
            "Sin articulos elegidos: se revisan TODOS los que tuvieron movimientos desde ese dia.",
            _elegidos.Count & " articulo(s) elegido(s).")
    End Sub

    Private Sub Cargar()
        Try
            _historial = ClienteApi.ObtenerHistorialRecalculosCosto()
        Catch ex As Exception
            ' The error is shown and an empty table is used instead, so the grid is cleared rather
            ' than left stale.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            _historial = New DataTable()
        End Try
        Pintar()
    End Sub

    Private Sub Pintar()
        ' Single quotes are doubled so the text stays inside the RowFilter string literal, and
        ' [ % * are bracketed so LIKE takes them literally. The null check covers a call made
        ' before the search box is assigned.
        Dim texto = If(txtBuscar?.Text, "").Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        Dim vista = _historial.DefaultView
        ' Filtering applies only with non-empty text and when the table has a `motivo` column,
        ' which an empty table from a failed load lacks. For example, typing `50%` becomes
        ' `50[%]`, which matches a literal percent sign.
        vista.RowFilter = If(texto = "" OrElse Not _historial.Columns.Contains("motivo"), "", "motivo LIKE '%" & texto & "%' OR usuario LIKE '%" & texto & "%' OR origen LIKE '%" & texto & "%'")
        grid.DataSource = vista
        ' Any format string is cleared on these id and count columns so they show as plain
        ' numbers.
        For Each columna In {"id", "articulos", "movimientos", "renglones_venta"}
            If grid.Columns.Contains(columna) Then grid.Columns(columna).DefaultCellStyle.Format = ""
        Next
        ConteoGrid.Mostrar(grid, False)
        ConteoGrid.FijarSustantivo(grid, "recalculos")
        ConteoGrid.FijarTope(grid, 500)
    End Sub

    ''' <summary>
    ''' `ids` replaces the chosen articles when given; otherwise the current `_elegidos` ids are
    ''' used. Only the date part of the picker is sent, and the manual-cost checkbox is read at call
    ''' time.
    ''' </summary>
    Private Function Solicitud(Optional ids As List(Of Integer) = Nothing, Optional conKardex As Boolean = False) As RecalcularCostoRequestDTO
        Return New RecalcularCostoRequestDTO() With {
            .ArticuloIds = If(ids, _elegidos.Select(Function(x) x.Id).ToList()),
            .Desde = dtpDesde.Value.Date,
            .UsuarioId = Sesion.UsuarioActualID,
            .RespetarCostosManuales = chkRespetarManuales.Checked,
            .ConKardex = conKardex}
    End Function

    Private Sub Revisar()
        Dim resultado As RecalculoCostoResultadoDTO
        Try
            Cursor = Cursors.WaitCursor
            ' The kardex detail is requested only when exactly one article is chosen. The cursor
            ' is reset in `Finally`, even when the call throws and the method returns early.
            resultado = ClienteApi.RecalcularCostoVistaPrevia(Solicitud(, _elegidos.Count = 1))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Finally
            Cursor = Cursors.Default
        End Try
        ' If the preview found no articles, the user is told there are no movements since that
        ' day, and no dialog opens.
        If resultado.Articulos.Count = 0 Then
            MessageBox.Show(Me, "No hay movimientos de esos articulos desde el " & dtpDesde.Value.ToString(FormatoPos.FormatoFecha) & ".", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The apply request is fixed to the articles the preview returned. An empty selection is
        ' thereby sent as the explicit ids that were previewed. Date and checkbox values are also
        ' captured now, not when the user confirms.
        Dim solicitudAplicar = Solicitud(resultado.Articulos.Select(Function(x) x.ArticuloId).ToList())
        ' The dialog gets the preview and its `LlaveFicha`. It also gets an apply function, which
        ' writes the reason and ficha into the captured request and calls `RecalcularCosto`. The
        ' per-article function re-previews one id with kardex and returns its first article, or
        ' `Nothing` if none.
        Using prev As New RecalculoVistaPreviaForm(Text, resultado, resultado.LlaveFicha, "inv_recalculo_costo", "Recalcular costos desde el " & solicitudAplicar.Desde.ToString(FormatoPos.FormatoFecha) & ":", Function(motivo, ficha)
                                                                                                                                                                                                              solicitudAplicar.Motivo = motivo
                                                                                                                                                                                                              solicitudAplicar.Ficha = ficha
                                                                                                                                                                                                              Return ClienteApi.RecalcularCosto(solicitudAplicar)
                                                                                                                                                                                                          End Function, Function(id) ClienteApi.RecalcularCostoVistaPrevia(Solicitud(New List(Of Integer) From {id}, True)).Articulos.FirstOrDefault, "")
            ' The history reloads only when the dialog closes with OK.
            If prev.ShowDialog(Me) = DialogResult.OK Then Cargar()
        End Using
    End Sub

End Class
