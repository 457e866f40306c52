''' <summary>
''' Genera, para todo el catalogo, la etiqueta escrita ya lista para usar: es la
''' misma logica que ya corre sola al terminar una importacion
''' (<c>ClienteApi.GenerarNombresCortos</c>), pero esta pantalla deja verla antes
''' y decidir si se llenan solo las que faltan o se rehace toda la columna.
''' </summary>
Public Class GenerarNombresCortosForm
    Inherits Form

    ''' <summary>
    ''' Read-only grid bound to `binding`; its columns come from whatever table
    ''' `ObtenerVistaPreviaNombresCortos` returns, and `Pintar` then renames and sizes them.
    ''' </summary>
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Sits between `datos` and the grid so that `Filtrar` can hide rows through `Filter` without
    ''' asking the API again.
    ''' </summary>
    Private ReadOnly binding As New BindingSource()
    ''' <summary>
    ''' The option texts must equal the values of the "estado" column exactly, because `Filtrar`
    ''' builds its filter from the selected text, and `Resumir` and `Pintar` compare the same
    ''' strings.
    ''' </summary>
    Private ReadOnly cboEstado As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly lblResumen As New Label() With {.AutoSize = False, .AutoEllipsis = True}
    Private ReadOnly lblAviso As New Label() With {.AutoSize = False, .ForeColor = Color.SaddleBrown}
    Private ReadOnly btnFaltantes As New Button() With {.Text = "Llenar solo los que faltan", .Width = 230, .Height = 34}
    Private ReadOnly btnRehacer As New Button() With {.Text = "Rehacer toda la columna", .Width = 210, .Height = 34}
    Private ReadOnly btnRefrescar As New Button() With {.Text = "Refrescar", .Width = 110, .Height = 34}

    ''' <summary>
    ''' Stays Nothing until the first successful `Cargar`, and `Filtrar`, `Resumir` and `Generar`
    ''' return early while it is. Each reload replaces it with a new table.
    ''' </summary>
    Private datos As DataTable

    Public Sub New()
        Me.Text = "Generar nombres cortos"
        Me.Width = 1500
        Me.Height = 880
        Me.MinimumSize = New Size(1100, 640)
        Me.StartPosition = FormStartPosition.CenterScreen

        ' `Construir` must run first: `Cargar` assigns `binding`, which is already attached to the
        ' grid, and `Filtrar` reads the combo's selected item, which `Construir` sets to
        ' "(todas)".
        Construir()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        Dim gb As New GroupBox() With {.Text = "Que dice hoy la etiqueta y que diria", .Left = 15, .Top = 15, .Width = 1450, .Height = 640}
        gb.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lblResumen.SetBounds(12, 22, 1040, 18)
        lblResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        gb.Controls.Add(lblResumen)
        Dim lblFiltro As Label = Nothing
        ' `lblFiltro` starts as Nothing and is anchored on the next lines, so this call is relied
        ' on to fill it in.
        UiHelpers.AgregarCampo(gb, "Mostrar", 1085, 20, cboEstado, 230, 24, UiHelpers.AnchoLabelCompacto, lblFiltro)
        cboEstado.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        lblFiltro.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        cboEstado.Items.AddRange(New Object() {"(todas)", "Cambia", "Sin capturar", "Ya coincide", "No entra en un renglon", "Duplicado en el catalogo"})
        ' Set before the handler below is attached, so choosing the default does not run
        ' `Filtrar`.
        cboEstado.SelectedIndex = 0
        AddHandler cboEstado.SelectedIndexChanged, Sub() Filtrar()

        grid.SetBounds(12, 52, 1420, 570)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.DataSource = binding
        ' Fires after every rebind and every filter change, so headers and row colours are applied
        ' again to the rows currently shown.
        AddHandler grid.DataBindingComplete, Sub() Pintar()
        gb.Controls.Add(grid)
        Me.Controls.Add(gb)

        Dim gbAcc As New GroupBox() With {.Text = "Escribir", .Left = 15, .Top = 668, .Width = 1450, .Height = 138}
        gbAcc.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        btnFaltantes.SetBounds(18, 34, btnFaltantes.Width, btnFaltantes.Height)
        ' True leaves hand-written labels alone; the "Rehacer" button passes False and may
        ' overwrite them.
        AddHandler btnFaltantes.Click, Sub() Generar(True)
        gbAcc.Controls.Add(btnFaltantes)

        btnRehacer.SetBounds(262, 34, btnRehacer.Width, btnRehacer.Height)
        AddHandler btnRehacer.Click, Sub() Generar(False)
        gbAcc.Controls.Add(btnRehacer)

        btnRefrescar.SetBounds(486, 34, btnRefrescar.Width, btnRefrescar.Height)
        AddHandler btnRefrescar.Click, Sub() Cargar()
        gbAcc.Controls.Add(btnRefrescar)

        lblAviso.SetBounds(18, 78, 1410, 46)
        lblAviso.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' The "yellow" rows mentioned here are the ones `Pintar` colours (255, 248, 225), the "No
        ' entra en un renglon" state.
        lblAviso.Text = "«Llenar solo los que faltan» respeta las etiquetas escritas a mano y solo pone las que estan vacias — es lo que corre al terminar una importacion." & vbCrLf &
                        "«Rehacer toda la columna» las recalcula todas, incluidas las que alguien haya escrito." & vbCrLf &
                        "Se apunta a " & 16 & " caracteres: hasta ahi la etiqueta entra en UN renglon del tile mas angosto. Las amarillas se pasan y caen a dos."
        gbAcc.Controls.Add(lblAviso)
        Me.Controls.Add(gbAcc)
    End Sub

    Private Sub Cargar()
        Try
            datos = ClienteApi.ObtenerVistaPreviaNombresCortos()
            binding.DataSource = datos
            ' Applies the current combo choice to the new table and refreshes the summary line.
            Filtrar()
        Catch ex As Exception
            ' On failure `datos` keeps the previous table, or stays Nothing on the first load.
            MessageBox.Show(Me, ex.Message, "No se pudo cargar la vista previa", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub Filtrar()
        If datos Is Nothing Then Return
        Dim estado = Convert.ToString(cboEstado.SelectedItem)
        ' Picking "Cambia" yields `estado = 'Cambia'`. Single quotes are doubled so a quote in the
        ' text cannot end the literal. "(todas)" or an empty selection clears the filter.
        binding.Filter = If(estado = "(todas)" OrElse String.IsNullOrEmpty(estado), "", "estado = '" & estado.Replace("'", "''") & "'")
        Resumir()
    End Sub

    Private Sub Resumir()
        If datos Is Nothing Then Return
        ' Counts come from every row of `datos`, not from the filtered view, so the summary does
        ' not change when the filter does.
        Dim todas = datos.Rows.Cast(Of DataRow)()
        ' Each call walks all rows again, which means five passes per summary.
        Dim cantidad As Func(Of String, Integer) = Function(estado) todas.Count(Function(r) Convert.ToString(r("estado")) = estado)
        Dim repetidos = cantidad("Duplicado en el catalogo")
        ' With 3 duplicates, for example, ",  3 con etiqueta repetida" is added before the period.
        ' "N0" adds group separators for the current culture.
        lblResumen.Text = datos.Rows.Count.ToString("N0") & " articulo(s):  " &
                          cantidad("Cambia").ToString("N0") & " cambian,  " &
                          cantidad("Sin capturar").ToString("N0") & " sin etiqueta,  " &
                          cantidad("Ya coincide").ToString("N0") & " ya coinciden,  " &
                          cantidad("No entra en un renglon").ToString("N0") & " no entran en un renglon" &
                          If(repetidos > 0, ",  " & repetidos.ToString("N0") & " con etiqueta repetida", "") & "."
        If repetidos > 0 Then lblResumen.Text &= "  Los repetidos tienen la MISMA descripcion con dos claves: hay que fusionarlos."
    End Sub

    Private Sub Pintar()
        ' Before any table is bound there are no columns to rename or rows to colour.
        If grid.Columns.Count = 0 Then Return
        Encabezado("codigo", "Codigo", 110)
        Encabezado("descripcion", "Descripcion", 340)
        Encabezado("nombre_corto_actual", "Nombre corto actual", 220)
        Encabezado("propuesto", "Propuesto", 220)
        Encabezado("largo", "Largo", 60)
        Encabezado("estado", "Estado", 190)

        ' Only three states get a colour; "Sin capturar" and "Ya coincide" keep the default
        ' background.
        For Each fila As DataGridViewRow In grid.Rows
            Dim estado = Convert.ToString(fila.Cells("estado").Value)
            If estado = "Duplicado en el catalogo" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 235, 235)
            ElseIf estado = "No entra en un renglon" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 248, 225)
            ElseIf estado = "Cambia" Then
                fila.DefaultCellStyle.BackColor = Color.FromArgb(232, 245, 233)
            End If
        Next
    End Sub

    Private Sub Encabezado(nombre As String, texto As String, ancho As Integer)
        ' A column missing from the returned table is skipped instead of raising an error.
        If grid.Columns.Contains(nombre) Then
            grid.Columns(nombre).HeaderText = texto
            grid.Columns(nombre).Width = ancho
        End If
    End Sub

    ''' <summary><paramref name="soloVacios"/>: True llena las que faltan respetando las
    ''' escritas a mano (es lo mismo que corre al importar); False las recalcula a todas.</summary>
    Private Sub Generar(soloVacios As Boolean)
        If datos Is Nothing Then Return

        If Not soloVacios Then
            ' The warning counts rows whose current label is not blank and whose state is
            ' "Cambia", which are the labels a rebuild would replace. `Convert.ToString` turns
            ' DBNull into an empty string, so an unset label counts as blank.
            Dim porTirar = datos.Rows.Cast(Of DataRow)().
                               Count(Function(r) Convert.ToString(r("nombre_corto_actual")).Trim().Length > 0 AndAlso Convert.ToString(r("estado")) = "Cambia")
            ' With nothing to lose, the rebuild goes ahead without a prompt.
            If porTirar > 0 Then
                ' No is the default button, and any answer other than Yes cancels.
                If MessageBox.Show(Me, "Se van a recalcular las etiquetas de TODO el catalogo." & vbCrLf & vbCrLf &
                                       porTirar.ToString("N0") & " articulo(s) tienen hoy una etiqueta distinta de la que se va a generar, y esa se pierde." & vbCrLf & vbCrLf &
                                       "Si lo que quieres es solo llenar las que faltan, usa el otro boton. Continuar?",
                                   "Rehacer toda la columna", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
            End If
        End If

        Try
            Cursor = Cursors.WaitCursor
            ' The tuple holds labels written (`Item1`), labels unchanged (`Item2`), and articles
            ' still sharing a label (`Item3`).
            Dim r = ClienteApi.GenerarNombresCortos(soloVacios)
            ' The cursor is restored before the message box; the `Catch` block restores it too,
            ' because an exception skips this line.
            Cursor = Cursors.Default
            MessageBox.Show(Me, r.Item1.ToString("N0") & " etiqueta(s) escritas, " & r.Item2.ToString("N0") & " sin cambio." &
                                If(r.Item3 > 0, vbCrLf & vbCrLf & "Quedan " & r.Item3.ToString("N0") & " articulo(s) con la etiqueta repetida porque tienen la MISMA descripcion con dos claves distintas. Eso no lo arregla una etiqueta: hay que fusionarlos en el catalogo.", ""),
                            "Nombres cortos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Reloads so the grid and summary show the labels just written.
            Cargar()
        Catch ex As Exception
            ' Covers a failure in the API call, before the normal reset above could run.
            Cursor = Cursors.Default
            MessageBox.Show(Me, ex.Message, "No se pudo generar", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
