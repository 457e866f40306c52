' Arqueos y diferencias (solo lectura): arqueos de caja y de cuentas/tesoreria con sus
' billetes/monedas, y el resumen por cajero.
Public Class ArqueosConsultaForm

    ''' <summary>
    ''' Holds the account catalog in the same order as the entries of cboRepositorio after its
    ''' leading "(todas)" item. BuscarTesoreria relies on that order: combo index k maps to
    ''' repositorios(k - 1). The field stays Nothing until CargarCombos runs, and becomes an empty
    ''' list if the catalog cannot be read.
    ''' </summary>
    Private repositorios As List(Of RepositorioArqueableDTO)

    Public Sub New()
        Text = "Arqueos y diferencias"
        Width = 1500 : Height = 880 : MinimumSize = New Size(1150, 640)
        StartPosition = FormStartPosition.CenterScreen
        ' The controls must exist before CargarCombos fills them, and the combos must hold a
        ' selection before BuscarCaja reads them. With no selection, ValorCombo falls back to 0,
        ' which means no filter.
        Construir()
        CargarCombos()
        ' Al abrir solo la pestana de arqueos de caja, con el rango por defecto.
        BuscarCaja()
        ' Runs last, after every tab, grid and label has been added to the form.
        TemaVisual.AplicarTema(Me)
    End Sub

    ' --------------------------------------------------------------------------------
    ' CONSTRUCCION DE LA INTERFAZ
    ' --------------------------------------------------------------------------------

    Private Sub Construir()
        ' Anchored on all four sides so the tab control grows and shrinks with the form.
        tabs.SetBounds(12, 12, 1460, 810) : tabs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(tabs)

        ' Tab order is fixed: caja arqueos first, then account arqueos, then the per-cashier
        ' summary.
        ConstruirPestanaCajas(UiHelpers.NuevaPestana(tabs, "Arqueos de caja"))
        ConstruirPestanaCuentas(UiHelpers.NuevaPestana(tabs, "Arqueos de cuentas"))
        ConstruirPestanaCajeros(UiHelpers.NuevaPestana(tabs, "Expediente por cajero"))
    End Sub

    Private Sub ConstruirPestanaCajas(pagina As TabPage)
        Dim gbFiltro As New GroupBox With {.Text = "Filtro", .Left = 12, .Top = 10, .Width = 1420, .Height = 80, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        pagina.Controls.Add(gbFiltro)
        UiHelpers.AgregarCampo(gbFiltro, "Sucursal", 15, 30, cboSucursalCaja, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' DropDownList stops free text, so SelectedItem is always one of the ElementoCombo entries
        ' added in code, or Nothing.
        cboSucursalCaja.DropDownStyle = ComboBoxStyle.DropDownList
        ' The handler is wired before CargarCombos runs, so setting SelectedIndex there also
        ' reloads the caja and cajero lists. A later change of branch rebuilds both lists and
        ' resets them to their placeholder.
        AddHandler cboSucursalCaja.SelectedIndexChanged, Sub() CargarCajasYCajeros()
        UiHelpers.AgregarCampo(gbFiltro, "Caja", 330, 30, cboCaja, 200, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboCaja.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(gbFiltro, "Cajero", 620, 30, cboCajero, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboCajero.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(gbFiltro, "Desde", 930, 30, dtpDesdeCaja, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' The default caja range covers the last 30 days up to today. The other two tabs default
        ' to 90 days.
        dtpDesdeCaja.Value = Date.Today.AddDays(-30)
        UiHelpers.AgregarCampo(gbFiltro, "Hasta", 1130, 30, dtpHastaCaja, 100, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpHastaCaja.Value = Date.Today

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 1310, .Top = 27, .Width = 95, .Height = 28, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        gbFiltro.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub() BuscarCaja()

        lblMostrandoCaja.SetBounds(12, 96, 1000, 20) : pagina.Controls.Add(lblMostrandoCaja)
        PrepararGrid(gridCaja)
        ' The master grid is anchored top and bottom, so it absorbs any change in height. The
        ' denomination grid below it stays pinned to the bottom edge.
        gridCaja.SetBounds(12, 120, 1420, 440) : gridCaja.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(gridCaja)
        ' Each new selection in the master grid reloads the breakdown for that arqueo. "CAJA"
        ' tells the API which kind of arqueo the id belongs to.
        AddHandler gridCaja.SelectionChanged, Sub() CargarDenominaciones("CAJA", gridCaja, gridCajaDenom)

        Dim lblDenCaja As New Label With {.Text = "Desglose de billetes y monedas del arqueo seleccionado", .Left = 12, .Top = 570, .Width = 500, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        pagina.Controls.Add(lblDenCaja)
        PrepararGrid(gridCajaDenom)
        gridCajaDenom.SetBounds(12, 592, 1420, 165) : gridCajaDenom.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(gridCajaDenom)
    End Sub

    Private Sub BuscarCaja()
        Try
            ' A placeholder selection yields 0 for sucursal, caja or cajero, and that 0 is passed
            ' straight through. Only the date part of each picker is sent, so any time portion is
            ' dropped.
            Dim dt = ClienteApi.ObtenerArqueosCaja(ValorCombo(cboSucursalCaja), ValorCombo(cboCaja), ValorCombo(cboCajero),
                dtpDesdeCaja.Value.Date, dtpHastaCaja.Value.Date)
            gridCaja.DataSource = dt
            FormatearGridArqueosCaja()
            ' Example: 3 rows give "Mostrando: 3 arqueo(s) — del ... al ...", followed by the
            ' faltantes and sobrantes totals from ResumenDiferencias. That suffix is empty when
            ' there are no rows.
            lblMostrandoCaja.Text = $"Mostrando: {dt.Rows.Count} arqueo(s) — del {FormatoPos.Fecha(dtpDesdeCaja.Value)} al {FormatoPos.Fecha(dtpHastaCaja.Value)}" & ResumenDiferencias(dt, "diferencia")
            ' The detail grid is emptied after a new search, so it no longer shows the breakdown
            ' of an arqueo from the previous results.
            gridCajaDenom.DataSource = Nothing
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer los arqueos: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub FormatearGridArqueosCaja()
        ' A table with no columns is left unformatted. Each helper below also skips any column the
        ' returned table lacks, so a missing field never throws.
        If gridCaja.Columns.Count = 0 Then Exit Sub
        ' Hidden columns stay in the Columns collection, so CargarDenominaciones can still read
        ' "id" from the selected row.
        OcultarColumna(gridCaja, "id") : OcultarColumna(gridCaja, "caja_sesion_id")
        Encabezado(gridCaja, "sucursal", "Sucursal", 140) : Encabezado(gridCaja, "caja", "Caja", 130)
        Encabezado(gridCaja, "fecha", "Fecha", 130) : Encabezado(gridCaja, "conto", "Conto", 150)
        Encabezado(gridCaja, "atestiguo", "Atestiguo", 150) : Encabezado(gridCaja, "efectivo_esperado", "Esperado", 110)
        Encabezado(gridCaja, "efectivo_contado", "Contado", 110) : Encabezado(gridCaja, "diferencia", "Diferencia", 110)
        Encabezado(gridCaja, "observaciones", "Observaciones", 250) : Encabezado(gridCaja, "maquina", "Maquina", 120)
        Encabezado(gridCaja, "ip_local", "IP", 110)
        FormatoFecha(gridCaja, "fecha")
        For Each campo In {"efectivo_esperado", "efectivo_contado", "diferencia"}
            FormatoImporte(gridCaja, campo)
        Next
    End Sub

    Private Sub ConstruirPestanaCuentas(pagina As TabPage)
        Dim gbFiltro As New GroupBox With {.Text = "Filtro", .Left = 12, .Top = 10, .Width = 1420, .Height = 80, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        pagina.Controls.Add(gbFiltro)
        UiHelpers.AgregarCampo(gbFiltro, "Cuenta", 15, 30, cboRepositorio, 380, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboRepositorio.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(gbFiltro, "Desde", 500, 30, dtpDesdeTes, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpDesdeTes.Value = Date.Today.AddDays(-90)
        UiHelpers.AgregarCampo(gbFiltro, "Hasta", 700, 30, dtpHastaTes, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpHastaTes.Value = Date.Today

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 1310, .Top = 27, .Width = 95, .Height = 28, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        gbFiltro.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub() BuscarTesoreria()

        lblMostrandoTes.SetBounds(12, 96, 1000, 20) : pagina.Controls.Add(lblMostrandoTes)
        PrepararGrid(gridTes)
        gridTes.SetBounds(12, 120, 1420, 440) : gridTes.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(gridTes)
        ' Same master/detail wiring as the caja tab, but the API is told these ids are "TESORERIA"
        ' arqueos.
        AddHandler gridTes.SelectionChanged, Sub() CargarDenominaciones("TESORERIA", gridTes, gridTesDenom)

        Dim lblDenTes As New Label With {.Text = "Desglose de billetes y monedas del arqueo seleccionado", .Left = 12, .Top = 570, .Width = 500, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        pagina.Controls.Add(lblDenTes)
        PrepararGrid(gridTesDenom)
        gridTesDenom.SetBounds(12, 592, 1420, 165) : gridTesDenom.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(gridTesDenom)
    End Sub

    Private Sub BuscarTesoreria()
        Try
            Dim repId As Integer = 0
            ' Index 0 is "(todas)" and keeps repId at 0. Any other index is shifted by one to skip
            ' that entry. Example: SelectedIndex 2 picks repositorios(1). The Nothing check covers
            ' a search run before the catalog was loaded.
            If repositorios IsNot Nothing AndAlso cboRepositorio.SelectedIndex > 0 Then
                repId = repositorios(cboRepositorio.SelectedIndex - 1).Id
            End If
            ' Only the date part of each picker is sent, as on the caja tab.
            Dim dt = ClienteApi.ObtenerArqueosTesoreria(repId, dtpDesdeTes.Value.Date, dtpHastaTes.Value.Date)
            gridTes.DataSource = dt
            FormatearGridArqueosTesoreria()
            lblMostrandoTes.Text = $"Mostrando: {dt.Rows.Count} arqueo(s) — del {FormatoPos.Fecha(dtpDesdeTes.Value)} al {FormatoPos.Fecha(dtpHastaTes.Value)}" & ResumenDiferencias(dt, "diferencia")
            gridTesDenom.DataSource = Nothing
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer los arqueos: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub FormatearGridArqueosTesoreria()
        If gridTes.Columns.Count = 0 Then Exit Sub
        ' This table exposes only "id" as a hidden key. The caja grid also hides caja_sesion_id.
        OcultarColumna(gridTes, "id")
        Encabezado(gridTes, "codigo", "Codigo", 90) : Encabezado(gridTes, "repositorio", "Cuenta", 200)
        Encabezado(gridTes, "tipo", "Tipo", 160) : Encabezado(gridTes, "sucursal", "Sucursal", 130)
        Encabezado(gridTes, "fecha", "Fecha", 130) : Encabezado(gridTes, "conto", "Conto", 140)
        Encabezado(gridTes, "atestiguo", "Atestiguo", 140) : Encabezado(gridTes, "saldo_sistema", "Sistema", 110)
        Encabezado(gridTes, "saldo_contado", "Contado", 110) : Encabezado(gridTes, "diferencia", "Diferencia", 110)
        Encabezado(gridTes, "ajuste", "Ajuste", 90) : Encabezado(gridTes, "ajusto", "Ajusto", 140)
        Encabezado(gridTes, "fecha_ajuste", "Fecha ajuste", 130) : Encabezado(gridTes, "observaciones", "Observaciones", 240)
        Encabezado(gridTes, "maquina", "Maquina", 120) : Encabezado(gridTes, "ip_local", "IP", 110)
        ' Two date columns here: the arqueo date and the date of its adjustment.
        FormatoFecha(gridTes, "fecha") : FormatoFecha(gridTes, "fecha_ajuste")
        For Each campo In {"saldo_sistema", "saldo_contado", "diferencia"}
            FormatoImporte(gridTes, campo)
        Next
    End Sub

    Private Sub ConstruirPestanaCajeros(pagina As TabPage)
        Dim gbFiltro As New GroupBox With {.Text = "Filtro", .Left = 12, .Top = 10, .Width = 1420, .Height = 80, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        pagina.Controls.Add(gbFiltro)
        UiHelpers.AgregarCampo(gbFiltro, "Sucursal", 15, 30, cboSucursalCajero, 220, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboSucursalCajero.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(gbFiltro, "Desde", 330, 30, dtpDesdeCajero, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpDesdeCajero.Value = Date.Today.AddDays(-90)
        UiHelpers.AgregarCampo(gbFiltro, "Hasta", 530, 30, dtpHastaCajero, 110, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        dtpHastaCajero.Value = Date.Today

        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 1310, .Top = 27, .Width = 95, .Height = 28, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        gbFiltro.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub() BuscarCajeros()

        lblMostrandoCajeros.SetBounds(12, 96, 1200, 20) : pagina.Controls.Add(lblMostrandoCajeros)
        PrepararGrid(gridCajeros)
        gridCajeros.SetBounds(12, 120, 1420, 637) : gridCajeros.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(gridCajeros)
    End Sub

    Private Sub BuscarCajeros()
        Try
            ' The cashier summary filters only by branch and dates. There is no caja or cajero
            ' filter on this tab.
            Dim dt = ClienteApi.ObtenerResumenArqueosPorCajero(ValorCombo(cboSucursalCajero), dtpDesdeCajero.Value.Date, dtpHastaCajero.Value.Date)
            gridCajeros.DataSource = dt
            ' Headers and formats are applied only once the bound table has produced columns.
            If gridCajeros.Columns.Count > 0 Then
                Encabezado(gridCajeros, "cajero", "Cajero", 220) : Encabezado(gridCajeros, "cortes", "Cortes", 90)
                Encabezado(gridCajeros, "arqueos", "Arqueos", 90) : Encabezado(gridCajeros, "faltantes", "Faltantes", 130)
                Encabezado(gridCajeros, "sobrantes", "Sobrantes", 130) : Encabezado(gridCajeros, "neto", "Neto", 130)
                Encabezado(gridCajeros, "peor_arqueo", "Peor arqueo", 130) : Encabezado(gridCajeros, "ultimo_arqueo", "Ultimo arqueo", 140)
                For Each campo In {"faltantes", "sobrantes", "neto", "peor_arqueo"}
                    FormatoImporte(gridCajeros, campo)
                Next
                FormatoFecha(gridCajeros, "ultimo_arqueo")
            End If
            ' The ordering mentioned in the label is whatever row order the API returns. This form
            ' never sorts the table.
            lblMostrandoCajeros.Text = $"Mostrando: {dt.Rows.Count} cajero(s) con movimiento — del {FormatoPos.Fecha(dtpDesdeCajero.Value)} al {FormatoPos.Fecha(dtpHastaCajero.Value)}. " & "Ordenado por faltante acumulado."
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el resumen: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' --------------------------------------------------------------------------------
    ' CATALOGOS (sucursales / cajas / cajeros / cuentas)
    ' --------------------------------------------------------------------------------

    Private Sub CargarCombos()
        ' Sucursales (con acceso) para las pestanas de caja y de cajeros.
        Dim sucursales As DataTable = ClienteApi.ObtenerSucursalesConAcceso()
        ' Both branch combos get the same list, headed by an "(todas)" entry with Id 0. The branch
        ' query above sits outside any Try, so a failure there propagates out of the constructor.
        For Each cbo In {cboSucursalCaja, cboSucursalCajero}
            cbo.Items.Clear()
            cbo.Items.Add(New ElementoCombo(0, "(todas)"))
            For Each fila As DataRow In sucursales.Rows
                ' Each row is read by its "id" and "nombre" columns. The id is converted to
                ' Integer so ValorCombo can return it unchanged.
                cbo.Items.Add(New ElementoCombo(Convert.ToInt32(fila("id")), fila("nombre").ToString()))
            Next
            ' On cboSucursalCaja this raises SelectedIndexChanged, which runs CargarCajasYCajeros
            ' through the handler wired in ConstruirPestanaCajas.
            cbo.SelectedIndex = 0
        Next

        ' Cuentas/repositorios arqueables con su sucursal.
        Try
            repositorios = ClienteApi.ObtenerRepositoriosArqueables()
        Catch ex As Exception
            ' On failure the list becomes empty rather than Nothing. The combo then holds only
            ' "(todas)" and the index mapping in BuscarTesoreria still holds.
            repositorios = New List(Of RepositorioArqueableDTO)()
            MessageBox.Show("No se pudo leer el catalogo de cuentas: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        cboRepositorio.Items.Clear() : cboRepositorio.Items.Add("(todas)")
        For Each r In repositorios
            ' Entries are plain strings, not ElementoCombo, so the selected account is later found
            ' by position. Example: Codigo "A1", Nombre "Caja fuerte" and SucursalNombre "Norte"
            ' give "A1 - Caja fuerte (Norte)". A blank branch name drops the suffix.
            Dim sufijoSucursal = If(String.IsNullOrWhiteSpace(r.SucursalNombre), "", " (" & r.SucursalNombre & ")")
            cboRepositorio.Items.Add(r.Codigo & " - " & r.Nombre & sufijoSucursal)
        Next
        cboRepositorio.SelectedIndex = 0

        ' Fills the caja and cajero lists for whatever branch cboSucursalCaja now shows.
        CargarCajasYCajeros()
    End Sub

    ' Recarga los combos de caja y de cajero segun la sucursal elegida (tambien al cambiar la sucursal).
    Private Sub CargarCajasYCajeros()
        ' Both lists are rebuilt from scratch, each with its Id 0 placeholder first.
        cboCaja.Items.Clear() : cboCajero.Items.Clear()
        cboCaja.Items.Add(New ElementoCombo(0, "(todas)")) : cboCajero.Items.Add(New ElementoCombo(0, "(todos)"))
        Dim sucId = ValorCombo(cboSucursalCaja)
        ' With "(todas)" selected, sucId is 0 and no cajas or cajeros are loaded, so only the
        ' placeholders remain.
        If sucId > 0 Then
            Try
                ' If the cajero query fails after the cajas were added, the caja entries stay. The
                ' warning is shown and both lists are still reset below.
                For Each caja In ClienteApi.ObtenerCajasSucursal(sucId)
                    cboCaja.Items.Add(New ElementoCombo(caja.Id, caja.Codigo & " - " & caja.Descripcion))
                Next
                For Each cajero In ClienteApi.ObtenerCajerosSucursal(sucId)
                    cboCajero.Items.Add(New ElementoCombo(cajero.Id, cajero.Nombre))
                Next
            Catch ex As Exception
                MessageBox.Show("No se pudo leer el catalogo de cajas/cajeros: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
        ' Both combos go back to their placeholder, so a caja or cajero from the previous branch
        ' can never stay selected.
        cboCaja.SelectedIndex = 0 : cboCajero.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Returns the Id of the selected ElementoCombo. It returns 0 when nothing is selected or the
    ''' item is of another type, as with cboRepositorio's string entries.
    ''' </summary>
    Private Function ValorCombo(combo As ComboBox) As Integer
        Dim item = TryCast(combo.SelectedItem, ElementoCombo)
        Return If(item IsNot Nothing, item.Id, 0)
    End Function

    ' --------------------------------------------------------------------------------
    ' DESGLOSE DE DENOMINACIONES (al seleccionar un arqueo del maestro)
    ' --------------------------------------------------------------------------------

    ' tipo: "CAJA" o "TESORERIA". El id del arqueo llega de la fila seleccionada.
    Private Sub CargarDenominaciones(tipo As String, maestro As DataGridView, detalle As DataGridView)
        ' The detail is cleared first, so any early exit or failed lookup leaves it empty rather
        ' than showing a previous arqueo.
        detalle.DataSource = Nothing
        ' CurrentRow is Nothing when the master grid is empty or has just been unbound.
        If maestro.CurrentRow Is Nothing OrElse maestro.CurrentRow.IsNewRow Then Exit Sub
        ' If the returned table has no "id" column, there is no key to look up the breakdown by.
        If Not maestro.Columns.Contains("id") Then Exit Sub
        Dim valor = maestro.CurrentRow.Cells("id").Value
        If valor Is Nothing OrElse IsDBNull(valor) Then Exit Sub
        Try
            ' The id is converted to Int64 whatever numeric type the cell holds. tipo tells the
            ' API whether it is a caja or a tesoreria arqueo.
            Dim dt = ClienteApi.ObtenerDenominacionesArqueo(tipo, Convert.ToInt64(valor))
            detalle.DataSource = dt
            ' A result without columns is left as bound, with no headers or formats applied.
            If detalle.Columns.Count = 0 Then Exit Sub
            Encabezado(detalle, "tipo", "Tipo", 120) : Encabezado(detalle, "denominacion", "Denominacion", 140)
            Encabezado(detalle, "cantidad", "Cantidad", 110) : Encabezado(detalle, "subtotal", "Subtotal", 140)
            ' The denomination value is formatted as a money amount, like the subtotal.
            FormatoImporte(detalle, "denominacion") : FormatoImporte(detalle, "subtotal")
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el desglose: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Suma, para la tabla cargada, los faltantes (diferencias negativas) y los
    ''' sobrantes (diferencias positivas).</summary>
    Private Function ResumenDiferencias(dt As DataTable, columna As String) As String
        ' Returns "" for a missing table, no rows or a missing column, so the caller's label
        ' simply ends after the date range.
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Not dt.Columns.Contains(columna) Then Return ""
        Dim faltantes As Decimal = 0D, sobrantes As Decimal = 0D
        For Each fila As DataRow In dt.Rows
            ' Null differences are skipped and count toward neither total.
            If Not IsDBNull(fila(columna)) Then
                Dim dif As Decimal = Convert.ToDecimal(fila(columna))
                ' Faltantes are accumulated as a positive amount. Example: differences -50, 20, 0
                ' and -10 give faltantes 60 and sobrantes 20. A zero falls into the sobrantes
                ' branch but adds nothing.
                If dif < 0 Then faltantes += -dif Else sobrantes += dif
            End If
        Next
        ' The leading ".   " closes the caller's "del ... al ..." sentence before the totals.
        Return $".   Faltantes: {FormatoPos.Moneda(faltantes)}    Sobrantes: {FormatoPos.Moneda(sobrantes)}"
    End Function

    ' --------------------------------------------------------------------------------
    ' GRILLAS
    ' --------------------------------------------------------------------------------

    Private Sub PrepararGrid(g As DataGridView)
        ' No new-row placeholder and no editing, since the grids only show results.
        g.ReadOnly = True : g.AllowUserToAddRows = False : g.RowHeadersVisible = False
        ' Full-row, single selection means CurrentRow always identifies exactly one arqueo for the
        ' breakdown.
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect : g.MultiSelect = False
        ' Auto-sizing is off so the widths set by Encabezado are kept.
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
    End Sub

    Private Sub Encabezado(g As DataGridView, columna As String, titulo As String, ancho As Integer)
        ' In a single-line If, both colon-separated statements depend on the condition, so an
        ' absent column is skipped entirely.
        If g.Columns.Contains(columna) Then g.Columns(columna).HeaderText = titulo : g.Columns(columna).Width = ancho
    End Sub

    Private Sub OcultarColumna(g As DataGridView, columna As String)
        If g.Columns.Contains(columna) Then g.Columns(columna).Visible = False
    End Sub

    ''' <summary>
    ''' Amounts take their format string from FormatoPos.FormatoGrid and are right-aligned so
    ''' figures line up.
    ''' </summary>
    Private Sub FormatoImporte(g As DataGridView, columna As String)
        If g.Columns.Contains(columna) Then
            g.Columns(columna).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
            g.Columns(columna).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
    End Sub

    Private Sub FormatoFecha(g As DataGridView, columna As String)
        ' Date columns use FormatoPos.FormatoFechaHora. As with the other helpers, an absent
        ' column is ignored.
        If g.Columns.Contains(columna) Then g.Columns(columna).DefaultCellStyle.Format = FormatoPos.FormatoFechaHora
    End Sub

    ' --------------------------------------------------------------------------------
    ' AUXILIARES
    ' --------------------------------------------------------------------------------

    Private Class ElementoCombo
        Public ReadOnly Id As Integer
        Private ReadOnly texto As String
        Public Sub New(valorId As Integer, texto As String)
            Me.Id = valorId : Me.texto = texto
        End Sub
        ''' <summary>
        ''' The ComboBox shows ToString for each item, so the visible text is the texto given to the
        ''' constructor.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return texto
        End Function
    End Class

End Class
