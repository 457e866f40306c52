''' <summary>Pantalla de avisos: articulos que tienen los impuestos mal configurados.
''' Aqui no se corrigen: se muestran, y se pueden desactivar los invalidos que siguen
''' activos o reactivar los que ya quedaron corregidos.</summary>
Public Class DiagnosticoImpuestosForm

    ''' <summary>
    ''' Holds the last diagnostic table that loaded successfully. It is Nothing until the first load
    ''' works, which is why Filtrar and DesactivarInvalidos return early. A failed reload leaves the
    ''' previous table in place.
    ''' </summary>
    Private datos As DataTable

    Public Sub New()
        Text = "Articulos con impuestos mal configurados"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1100, 650)
        StartPosition = FormStartPosition.CenterScreen
        ' Construir must run before Cargar, because Cargar fills the combo and grid that Construir
        ' places. The theme is applied last so it reaches every control already added.
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim panel As New GroupBox With {.Text = "Que ver", .Left = 15, .Top = 15, .Width = 1450, .Height = 130}
        panel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        UiHelpers.AgregarCampo(panel, "Problema", 15, 32, cboProblema, 380, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        cboProblema.DropDownStyle = ComboBoxStyle.DropDownList
        AddHandler cboProblema.SelectedIndexChanged, AddressOf Filtrar
        UiHelpers.AgregarCampo(panel, "Buscar", 520, 32, txtFiltro, 260, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        AddHandler txtFiltro.TextChanged, AddressOf Filtrar
        chkSoloBloqueantes.SetBounds(880, 34, 250, 20)
        AddHandler chkSoloBloqueantes.CheckedChanged, AddressOf Filtrar
        panel.Controls.Add(chkSoloBloqueantes)

        ' Botones de accion: desactivar los invalidos que siguen activos y
        ' reactivar los que esta pantalla apago y ya quedaron corregidos.
        btnDesactivar.SetBounds(1150, 28, btnDesactivar.Width, btnDesactivar.Height)
        AddHandler btnDesactivar.Click, AddressOf DesactivarInvalidos
        panel.Controls.Add(btnDesactivar)
        btnReactivar.SetBounds(1150, 62, btnReactivar.Width, btnReactivar.Height)
        AddHandler btnReactivar.Click, AddressOf ReactivarCorregidos
        panel.Controls.Add(btnReactivar)
        btnRefrescar.SetBounds(1340, 28, btnRefrescar.Width, btnRefrescar.Height)
        AddHandler btnRefrescar.Click, AddressOf Cargar
        ' The grid is recoloured whenever it rebinds, in addition to the direct call at the end of
        ' Filtrar.
        AddHandler grid.DataBindingComplete, AddressOf ColorearFilas
        panel.Controls.Add(btnRefrescar)
        lblResumen.SetBounds(15, 62, 1120, 18)
        lblResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        panel.Controls.Add(lblResumen)
        Controls.Add(panel)

        Dim gridContenedor As New GroupBox With {.Text = "Hallazgos", .Left = 15, .Top = 155, .Width = 1450, .Height = 660}
        gridContenedor.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.SetBounds(12, 22, 1425, 625)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gridContenedor.Controls.Add(grid)
        Controls.Add(gridContenedor)
    End Sub

    Private Sub Cargar()
        Try
            datos = ClienteApi.ObtenerDiagnosticoImpuestos()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo leer el diagnostico", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Dim anterior = TryCast(cboProblema.SelectedItem, String)
        cboProblema.Items.Clear()
        cboProblema.Items.Add("(todos)")
        For Each nombre In datos.Rows.Cast(Of DataRow)().Select(Function(r) r("problema").ToString()).Distinct().OrderBy(Function(s) s)
            cboProblema.Items.Add(nombre)
        Next
        cboProblema.SelectedItem = If(anterior IsNot Nothing AndAlso cboProblema.Items.Contains(anterior), anterior, "(todos)")
        Filtrar()
    End Sub

    Private Sub Filtrar()
        If datos Is Nothing Then Return
        Dim condiciones As New List(Of String)
        Dim filtroProblema = TryCast(cboProblema.SelectedItem, String)
        If filtroProblema IsNot Nothing AndAlso filtroProblema <> "(todos)" Then
            ' The filter is an exact match on problema, with single quotes doubled so the
            ' RowFilter string literal stays well formed.
            condiciones.Add("problema = '" & filtroProblema.Replace("'", "''") & "'")
        End If
        If chkSoloBloqueantes.Checked Then
            condiciones.Add("bloquea >= 1")
        End If
        ' LIKE wildcards in the search text are bracketed so they match literally. For example,
        ' typing 50% becomes 50[%], which finds "50%" and not everything that starts with 50.
        Dim texto = txtFiltro.Text.Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If texto.Length > 0 Then
            condiciones.Add("(codigo LIKE '%" + texto + "%' OR descripcion LIKE '%" + texto + "%' OR linea LIKE '%" + texto + "%')")
        End If
        ' The conditions are joined with AND, and an empty list gives an empty filter that shows
        ' every row. The view filters the loaded table without changing datos.
        grid.DataSource = New DataView(datos) With {.RowFilter = String.Join(" AND ", condiciones)}
        ' articulo_id and bloquea are only hidden, not removed, so ColorearFilas can still read
        ' the bloquea cell of each row.
        If grid.Columns.Contains("articulo_id") Then grid.Columns("articulo_id").Visible = False
        If grid.Columns.Contains("bloquea") Then grid.Columns("bloquea").Visible = False
        Dim titulos = New Dictionary(Of String, String) From {
            {"codigo", "Codigo"}, {"descripcion", "Descripcion"}, {"linea", "Linea"},
            {"activo", "Activo"}, {"problema", "Problema"}, {"detalle", "Detalle"}}
        For Each par In titulos
            If grid.Columns.Contains(par.Key) Then grid.Columns(par.Key).HeaderText = par.Value
        Next
        ' In Fill mode these weights are relative. Detalle at 160 gets roughly five times the
        ' width of activo at 30.
        If grid.Columns.Contains("activo") Then grid.Columns("activo").FillWeight = 30
        If grid.Columns.Contains("codigo") Then grid.Columns("codigo").FillWeight = 45
        If grid.Columns.Contains("descripcion") Then grid.Columns("descripcion").FillWeight = 150
        If grid.Columns.Contains("linea") Then grid.Columns("linea").FillWeight = 70
        If grid.Columns.Contains("problema") Then grid.Columns("problema").FillWeight = 110
        If grid.Columns.Contains("detalle") Then grid.Columns("detalle").FillWeight = 160

        ColorearFilas()

        ' The summary counts come from the whole table, not the filtered view; only "Mostrando"
        ' uses the visible grid rows. For example, one article with two blocking rows adds 2 to
        ' hallazgos and 1 to articulos.
        Dim hallazgos = datos.Rows.Cast(Of DataRow)().Count(Function(r) Convert.ToInt32(r("bloquea")) >= 1)
        Dim articulos = datos.Rows.Cast(Of DataRow)().Where(Function(r) Convert.ToInt32(r("bloquea")) >= 1) _
            .Select(Function(r) Convert.ToInt32(r("articulo_id"))).Distinct().Count()
        ' De esos ya invalidos, cuantos ESTAN ACTIVOS y se pueden vender mal
        ' ahorita. Son los que urgen apagar.
        Dim invalidosActivos = datos.Rows.Cast(Of DataRow)().Where(Function(r) Convert.ToInt32(r("bloquea")) = 1 AndAlso r("activo").ToString() = "Si") _
            .Select(Function(r) Convert.ToInt32(r("articulo_id"))).Distinct().Count()
        ' Deactivation is offered only when at least one blocking article (bloquea exactly 1) is
        ' still marked "Si".
        btnDesactivar.Enabled = invalidosActivos > 0
        ' The colour goes red when active invalid articles exist, brown when there are only
        ' findings, and green when there are no blocking rows at all.
        lblResumen.ForeColor = If(invalidosActivos > 0, Color.Firebrick, If(hallazgos > 0, Color.SaddleBrown, Color.DarkGreen))
        ' Avisos are the rows that do not block (bloquea below 1), computed as the total rows
        ' minus hallazgos.
        lblResumen.Text = If(datos.Rows.Count = 0,
            "Ningun articulo tiene los impuestos mal configurados.",
            articulos.ToString("N0") & " articulo(s) con impuestos invalidos (" & hallazgos.ToString("N0") & " hallazgo(s)), de los cuales " & invalidosActivos.ToString("N0") & " siguen ACTIVOS y se pueden vender mal. " & (datos.Rows.Count - hallazgos).ToString("N0") & " aviso(s). Mostrando " & grid.Rows.Count.ToString("N0") & ".")
    End Sub

    Private Sub ColorearFilas()
        ' Los que impiden guardar se marcan en rojo; los que solo avisan en tierra.
        For Each fila As DataGridViewRow In grid.Rows
            ' Rows with bloquea of at least 1 are painted Firebrick, and every other row is
            ' painted SaddleBrown.
            Dim bloquea = Convert.ToInt32(fila.Cells("bloquea").Value) >= 1
            fila.DefaultCellStyle.ForeColor = If(bloquea, Color.Firebrick, Color.SaddleBrown)
        Next
    End Sub

    ''' <summary>Vuelve a activar SOLO lo que esta pantalla desactivo y ya
    ''' quedo corregido.</summary>
    Private Sub ReactivarCorregidos(sender As Object, e As EventArgs)
        ' The server is asked how many articles qualify before anything is shown, so the prompt
        ' never offers to reactivate zero articles.
        Dim n As Integer
        Try
            n = ClienteApi.ContarArticulosReactivables()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo contar", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' With nothing to reactivate, the user gets an explanation and the method stops without
        ' asking for confirmation.
        If n = 0 Then
            MessageBox.Show(Me, "No hay articulos por reactivar." & vbCrLf & vbCrLf &
                "Solo se reactivan los que ESTA pantalla apago por impuestos y que ya quedaron corregidos. Los que estaban inactivos por otra razon --descontinuados, dados de baja a mano, o que el sistema anterior ya traia apagados-- no se tocan nunca desde aqui.",
                "Reactivar", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim msg = "Se van a REACTIVAR " & n.ToString("N0") & " articulo(s) que esta pantalla habia apagado por tener los impuestos mal y que ya quedaron corregidos." & vbCrLf & vbCrLf &
            "Vuelven a poder venderse, facturarse y mover inventario." & vbCrLf & vbCrLf & "Continuar?"
        ' The default button is No, so pressing Enter cancels instead of reactivating.
        If MessageBox.Show(Me, msg, "Confirmar reactivacion", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ' The server performs the reactivation and reports how many articles changed. That
            ' figure can differ from n if the data changed after the count was taken. Reloading
            ' then refreshes the grid, the combo and the summary.
            Dim realizados = ClienteApi.ReactivarArticulosImpuestosCorregidos()
            MessageBox.Show(Me, realizados.ToString("N0") & " articulo(s) reactivado(s).", "Impuestos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Cargar()
        Catch ex As Exception
            ' On failure nothing is reloaded, so the grid keeps showing the data it had before the
            ' attempt.
            MessageBox.Show(Me, ex.Message, "No se pudo reactivar", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DesactivarInvalidos(sender As Object, e As EventArgs)
        If datos Is Nothing Then Return
        ' This uses the same criterion as invalidosActivos in Filtrar, so the prompt's number
        ' matches the summary label. The count comes from the local copy, while the server call
        ' decides which articles actually change.
        Dim articulos = datos.Rows.Cast(Of DataRow)().Where(Function(r) Convert.ToInt32(r("bloquea")) = 1 AndAlso r("activo").ToString() = "Si") _
            .Select(Function(r) Convert.ToInt32(r("articulo_id"))).Distinct().Count()
        Dim msg = "Se van a DESACTIVAR " & articulos.ToString("N0") & " articulo(s) que tienen los impuestos mal configurados." & vbCrLf & vbCrLf &
            "Desactivados no se pueden facturar, no mueven inventario y no aparecen en el punto de venta. Es a proposito: cobrarlos con el impuesto equivocado es peor que no venderlos, porque el error sale en un CFDI." & vbCrLf & vbCrLf &
            "Se vuelven a activar solos? No. Hay que corregirles el impuesto y activarlos a mano." & vbCrLf & vbCrLf & "Continuar?"
        ' As with reactivation, No is the default button, so an accidental Enter does not
        ' deactivate anything.
        If MessageBox.Show(Me, msg, "Confirmar desactivacion", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ' The server returns its own count of deactivated articles, which is what the user
            ' sees. The reload that follows recomputes the summary and re-enables or disables the
            ' buttons.
            Dim realizados = ClienteApi.DesactivarArticulosConImpuestosInvalidos()
            MessageBox.Show(Me, realizados.ToString("N0") & " articulo(s) desactivado(s).", "Impuestos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo desactivar", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
