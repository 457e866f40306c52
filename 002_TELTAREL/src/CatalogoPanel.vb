''' <summary>
''' Convierte un formulario de catálogo que trae su propio DataGridView en un panel
''' lista+búsqueda estilo catálogo:
''' <list type="bullet">
'''   <item>La barra (buscador + botón 🔍 junto al texto) pasa a un panel propio
'''     SIEMPRE visible y arriba — nunca se recorta al ancho de la grilla.</item>
'''   <item>Las columnas indicadas se convierten en ComboBox de búsqueda específica
'''     (criterio "Todos" / valor único, intersectado con el del buscador).</item>
'''   <item>Los demás controles del formulario pasan a un panel-ficha, desplazados
'''     debajo del botón «← Regresar» y del título.</item>
'''   <item>Botón «← Regresar» que vuelve a la lista.</item>
'''   <item>Imprimir y Excel de la grilla, con el texto del filtro aplicado.</item>
'''   <item>Si existe un botón «Nuevo» en el formulario, se conserva y se agrega su
'''     versión de botón en el área del buscador.</item>
''' </list>
''' Si el formulario tiene un «Ver también», se tilda y el filtro Activo arranca en «Activos».
''' </summary>
Public NotInheritable Class CatalogoPanel

    Private ReadOnly frm As Form
    Private ReadOnly grid As DataGridView

    Private ReadOnly pnlLista As New Panel() With {.Dock = DockStyle.Fill}
    Private ReadOnly pnlFicha As New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .Visible = False}

    Private ReadOnly txtBuscar As New TextBox() With {.Width = 280}
    Private ReadOnly cboActivo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 110}
    Private ReadOnly lblCuenta As New Label() With {.AutoSize = True, .ForeColor = Color.DimGray}
    Private ReadOnly filtros As New List(Of (Columna As String, Combo As ComboBox))
    Private ReadOnly columnasSuma As New List(Of String)
    Private ReadOnly lblSumas As New Label() With {.Dock = DockStyle.Bottom, .Height = 28,
        .Visible = False, .Padding = New Padding(12, 6, 0, 0),
        .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)}

    Private ReadOnly btnNuevoOriginal As Button
    Private ReadOnly titulo As String
    Private activoInicial As Integer = 0

    Private Sub New(f As Form, g As DataGridView, columnasFiltro As IEnumerable(Of String))
        frm = f : grid = g
        titulo = f.Text
        ' This runs before Armar moves the controls, so the whole form is searched. "&" is
        ' stripped so a mnemonic like "&Nuevo" still matches.
        btnNuevoOriginal = Buscar(Of Button)(f, Function(b)
                                                    Return b.Text.Trim().Replace("&", "").Equals("Nuevo", StringComparison.OrdinalIgnoreCase)
                                                End Function)
        Armar(If(columnasFiltro, {}))
    End Sub

    ''' <summary>Aplica el formato de catálogo a un formulario ya construido.</summary>
    Public Shared Function Aplicar(f As Form, g As DataGridView, ParamArray columnasFiltro As String()) As CatalogoPanel
        Return New CatalogoPanel(f, g, columnasFiltro)
    End Function

    ' ======================================================================================
    '  Mover los controles existentes a un panel-ficha y la grilla a la lista
    ' ======================================================================================

    Private Shared Function Buscar(Of T As Control)(raiz As Control, cond As Func(Of T, Boolean)) As T
        ' Depth-first search that returns the first match, or Nothing when no control matches.
        For Each c As Control In raiz.Controls
            Dim hallado = TryCast(c, T)
            If hallado IsNot Nothing AndAlso cond(hallado) Then Return hallado
            Dim dentro = Buscar(Of T)(c, cond)
            If dentro IsNot Nothing Then Return dentro
        Next
        Return Nothing
    End Function

    Private Sub Armar(columnasFiltro As IEnumerable(Of String))
        frm.SuspendLayout()

        ' --- drenar los controles existentes — la grilla, menús y barras de estado quedan fuera — ---
        Dim otros = frm.Controls.Cast(Of Control)().Where(
            Function(c) c IsNot grid AndAlso Not TypeOf c Is MenuStrip AndAlso Not TypeOf c Is StatusStrip).ToList()
        Dim padreOriginal As Control = grid.Parent   ' padre original de la grilla
        For Each c In otros
            Dim anclaAbajo = (c.Anchor And AnchorStyles.Bottom) = AnchorStyles.Bottom
            frm.Controls.Remove(c)
            ' The 48 px shift leaves room for the Regresar button (top 8, height 32) and the title
            ' above the moved controls.
            c.Top += 48
            ' El Dock del control se respeta (un Label con Dock=Top debe quedarse arriba
            ' de la grilla); un anclaje inferior sobrante se suelta.
            If c.Dock = DockStyle.None AndAlso anclaAbajo Then c.Anchor = c.Anchor And Not AnchorStyles.Bottom
            pnlFicha.Controls.Add(c)
        Next

        ' Si el formulario tiene un «Ver también», se tilda y el filtro Activo
        ' arranca en «Activos».
        Dim cbVeTam = Buscar(Of CheckBox)(pnlFicha, Function(c) c.Text.Trim().StartsWith("Ver tambi", StringComparison.OrdinalIgnoreCase))
        If cbVeTam IsNot Nothing Then
            cbVeTam.Checked = True
            ' This must be set before cboActivo.SelectedIndex is assigned further down in this
            ' method, where it picks "Activos".
            activoInicial = 1
        End If

        Dim btnRegresar = New Button() With {.Text = "← Regresar", .Left = 14, .Top = 8, .Width = 130, .Height = 32}
        AddHandler btnRegresar.Click, Sub() MostrarLista()
        pnlFicha.Controls.Add(btnRegresar)
        Dim lblTit = New Label() With {.Text = titulo, .Left = 156, .Top = 14, .AutoSize = True,
            .Font = New Font("Segoe UI", 11.0F, FontStyle.Bold)}
        pnlFicha.Controls.Add(lblTit)

        ' The grid is detached from its original parent, which may be one of the moved containers,
        ' before it goes into pnlLista.
        If padreOriginal IsNot Nothing Then padreOriginal.Controls.Remove(grid)

        ' ======================================================================================
        '  Barra del buscador
        ' ======================================================================================
        ' La fila del buscador va SIEMPRE arriba, en un panel propio (no se reparte sobre la
        ' grilla, así el filtro nunca queda recortado cuando la grilla es angosta).
        Dim rowBuscar As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(10, 8, 10, 2), .WrapContents = False}
        Dim rowFiltros As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink, .Padding = New Padding(10, 0, 10, 6), .WrapContents = True}

        txtBuscar.Margin = New Padding(0, 4, 0, 0)
        SetPlaceholder(txtBuscar, "Buscar en " & titulo.ToLower() & "…")
        AddHandler txtBuscar.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then e.SuppressKeyPress = True : Filtrar()
                                          If e.KeyCode = Keys.Down AndAlso grid.Rows.Count > 0 Then grid.Focus()
                                      End Sub
        ' Every keystroke refilters, so Enter and the 🔍 button only reapply the current text.
        AddHandler txtBuscar.TextChanged, Sub() Filtrar()
        rowBuscar.Controls.Add(txtBuscar)

        ' Al costado del buscador va el botón 🔍.
        Dim btnBuscar = New Button() With {.Text = "🔍", .Width = 44, .Height = 28, .Margin = New Padding(4, 2, 12, 0),
            .Font = New Font("Segoe UI Emoji", 11.0F)}
        AddHandler btnBuscar.Click, Sub() Filtrar()
        rowBuscar.Controls.Add(btnBuscar)

        ' Fila de filtros específicos (Activo + una por cada columna de filtro).
        rowFiltros.Controls.Add(New Label() With {.Text = "Activo", .AutoSize = True, .Margin = New Padding(0, 8, 4, 0)})
        cboActivo.Items.AddRange(New Object() {"Todos", "Activos", "Inactivos"})
        ' The index is set before the SelectedIndexChanged handler is attached, so no Filtrar runs
        ' while the panel is still being built.
        cboActivo.SelectedIndex = activoInicial
        cboActivo.Margin = New Padding(0, 4, 12, 0)
        AddHandler cboActivo.SelectedIndexChanged, Sub() Filtrar()
        rowFiltros.Controls.Add(cboActivo)

        For Each c In columnasFiltro
            ' Example: "tipo_cliente" is shown as "Tipo cliente".
            Dim titulo = Char.ToUpper(c(0)) & c.Substring(1).Replace("_", " ")
            rowFiltros.Controls.Add(New Label() With {.Text = titulo, .AutoSize = True, .Margin = New Padding(0, 8, 4, 0)})
            Dim cbo = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 150, .Margin = New Padding(0, 4, 12, 0)}
            cbo.Items.Add("Todos") : cbo.SelectedIndex = 0
            AddHandler cbo.SelectedIndexChanged, Sub() Filtrar()
            rowFiltros.Controls.Add(cbo)
            filtros.Add((c, cbo))
        Next

        ' Si el formulario tiene «Nuevo», se agrega un botón equivalente en el área del buscador.
        If btnNuevoOriginal IsNot Nothing Then
            Dim btnNuevo = New Button() With {.Text = "Nuevo", .Width = 100, .Height = 28, .Margin = New Padding(12, 2, 4, 0)}
            AddHandler btnNuevo.Click, Sub()
                                           MostrarFicha()
                                           btnNuevoOriginal.PerformClick()
                                       End Sub
            rowBuscar.Controls.Add(btnNuevo)
        End If

        ' Imprimir y Excel sobre la grilla.
        Dim btnPrint = New Button() With {.Text = "Imprimir", .Width = 90, .Height = 28, .Margin = New Padding(4, 2, 4, 0)}
        AddHandler btnPrint.Click, Sub()
                                       If grid.Rows.Count > 0 Then
                                           modImpresionGrid.ImprimirGrid(grid, titulo, TextoFiltro(), Nothing, Nothing)
                                       End If
                                   End Sub
        rowBuscar.Controls.Add(btnPrint)
        Dim btnXls = New Button() With {.Text = "Excel", .Width = 80, .Height = 28, .Margin = New Padding(4, 2, 12, 0)}
        AddHandler btnXls.Click, Sub()
                                     If grid.Rows.Count > 0 Then
                                         modImpresionGrid.ExportarGridExcel(grid, titulo, TextoFiltro(), Nothing)
                                     End If
                                 End Sub
        rowBuscar.Controls.Add(btnXls)

        ' Contador al final de la fila del buscador.
        lblCuenta.Margin = New Padding(0, 8, 0, 0)
        rowBuscar.Controls.Add(lblCuenta)

        ' La grilla queda abajo de la fila del buscador, ocupando el resto del panel.
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        ' Dock Fill takes precedence over the Anchor set just above.
        grid.Dock = DockStyle.Fill
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = False
        AddHandler grid.CellDoubleClick, Sub(s, e)
                                             If e.RowIndex >= 0 Then MostrarFicha()
                                         End Sub
        AddHandler grid.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.Enter AndAlso grid.CurrentRow IsNot Nothing Then
                                         e.SuppressKeyPress = True
                                         MostrarFicha()
                                     End If
                                 End Sub
        AddHandler grid.DataSourceChanged, Sub() AlCambiarDatos()

        ' WinForms docks in reverse add order. The Fill grid is added first so it takes only the
        ' space left after the bottom sums label and the two top rows.
        pnlLista.Controls.Add(grid)
        pnlLista.Controls.Add(lblSumas)            ' inferior
        pnlLista.Controls.Add(rowFiltros)          ' filtros (segunda fila, superior)
        pnlLista.Controls.Add(rowBuscar)           ' buscador (primera fila, más arriba)
        frm.Controls.Add(pnlFicha)
        frm.Controls.Add(pnlLista)
        ' pnlFicha and pnlLista both fill the form, so only the one in front is seen.
        pnlLista.BringToFront()

        ' QA: si está activo TELTAREL_QA_FICHA=1, abre la ficha del primer registro apenas
        ' se muestra el formulario (evento Shown). Sin la variable de entorno no hace nada.
        AddHandler frm.Shown, Sub()
                                  ' This covers a DataSource assigned before Aplicar, when no
                                  ' DataSourceChanged fires afterwards to fill the combos.
                                  AlCambiarDatos()
                                  txtBuscar.Focus()
                                  If Environment.GetEnvironmentVariable("TELTAREL_QA_FICHA") = "1" AndAlso grid.Rows.Count > 0 Then
                                      ' CurrentCell must be a visible cell, so the first visible
                                      ' one in the row is chosen.
                                      grid.CurrentCell = grid.Rows(0).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
                                      MostrarFicha()
                                  End If
                              End Sub
        frm.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Any exception from setting PlaceholderText is swallowed, and the box is left without a hint.
    ''' </summary>
    Private Shared Sub SetPlaceholder(t As TextBox, texto As String)
        Try
            TextoGuia.Poner(t, texto)
        Catch
        End Try
    End Sub

    ' ======================================================================================
    '  Filtros
    ' ======================================================================================

    Private Function Tabla() As DataTable
        Dim dt = TryCast(grid.DataSource, DataTable)
        ' When the grid is bound to a DataView, filtering works on its table's DefaultView. Any
        ' other DataSource yields Nothing, and filters and counts do nothing.
        If dt Is Nothing Then dt = TryCast(grid.DataSource, DataView)?.Table
        Return dt
    End Function

    ''' <summary>
    ''' Cuando el formulario asigna o cambia la grilla: ajusta los combos de columnas
    ''' específicas a los valores reales del DataTable y reaplica el filtro.
    ''' </summary>
    Private Sub AlCambiarDatos()
        Dim dt = Tabla()
        If dt Is Nothing Then Exit Sub
        cboActivo.Visible = dt.Columns.Contains("activo")
        For Each f In filtros
            Dim vigente = If(f.Combo.SelectedItem, "Todos").ToString()
            f.Combo.Items.Clear()
            f.Combo.Items.Add("Todos")
            If dt.Columns.Contains(f.Columna) Then
                ' Values are trimmed, blanks dropped, and duplicates removed before sorting.
                Dim valores = dt.AsEnumerable().Select(Function(r) r(f.Columna).ToString().Trim()).
                    Where(Function(x) x <> "").Distinct().OrderBy(Function(x) x)
                For Each v In valores
                    f.Combo.Items.Add(v)
                Next
            End If
            f.Combo.SelectedItem = If(f.Combo.Items.Contains(vigente), vigente, "Todos")
        Next
        Filtrar()
    End Sub

    ''' <summary>
    ''' Escapes text for a RowFilter LIKE pattern. Quotes are doubled, and [, * and % are wrapped in
    ''' brackets. "[" must be replaced first, or the brackets added for * and % would be escaped
    ''' again. Example: "50%" becomes "50[%]" and "O'Neil" becomes "O''Neil".
    ''' </summary>
    Private Shared Function Literal(s As String) As String
        Return s.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
    End Function

    Private Sub Filtrar()
        Dim dt = Tabla()
        If dt Is Nothing Then Exit Sub
        Dim condiciones As New List(Of String)

        Dim q = txtBuscar.Text.Trim()
        If q <> "" Then
            ' Only visible grid columns bound to an existing DataTable column are searched.
            ' Columns are ORed together, and the result is ANDed with the other filters. Example
            ' for "ab": (CONVERT([nombre], 'System.String') LIKE '%ab%' OR CONVERT([codigo],
            ' 'System.String') LIKE '%ab%').
            Dim cols = grid.Columns.Cast(Of DataGridViewColumn)().
                Where(Function(c) c.Visible AndAlso c.DataPropertyName <> "" AndAlso dt.Columns.Contains(c.DataPropertyName)).
                Select(Function(c) "CONVERT([" & c.DataPropertyName & "], 'System.String') LIKE '%" & Literal(q) & "%'")
            If cols.Any() Then condiciones.Add("(" & String.Join(" OR ", cols) & ")")
        End If

        ' Index 1 is "Activos" and 2 is "Inactivos"; 0 adds no condition.
        If cboActivo.SelectedIndex > 0 AndAlso dt.Columns.Contains("activo") Then
            Dim soloActivos = (cboActivo.SelectedIndex = 1)
            If dt.Columns("activo").DataType Is GetType(Boolean) Then
                condiciones.Add("activo = " & If(soloActivos, "true", "false"))
            Else
                ' A non-Boolean activo counts as active only when its text is one of the listed
                ' values. "Inactivos" is the negation of that test.
                condiciones.Add(If(soloActivos, "", "NOT ") & "(CONVERT(activo, 'System.String') IN ('Si','SI','S','True','true','1'))")
            End If
        End If
        For Each f In filtros
            If f.Combo.SelectedIndex > 0 AndAlso dt.Columns.Contains(f.Columna) Then
                condiciones.Add("CONVERT([" & f.Columna & "], 'System.String') = '" &
                                f.Combo.SelectedItem.ToString().Replace("'", "''") & "'")
            End If
        Next

        Try
            ' With no conditions the filter is "" and shows all rows. An expression the DataView
            ' rejects clears the filter instead of throwing.
            dt.DefaultView.RowFilter = String.Join(" AND ", condiciones)
        Catch
            dt.DefaultView.RowFilter = ""
        End Try
        ' Shows visible rows against the table total, e.g. "1,234 de 5,000" with the current
        ' culture's separators.
        lblCuenta.Text = dt.DefaultView.Count.ToString("N0") & " de " & dt.Rows.Count.ToString("N0")
        PintarSumas(dt)
    End Sub

    Private Function TextoFiltro() As String
        Dim partes As New List(Of String)
        If txtBuscar.Text.Trim() <> "" Then partes.Add("buscar """ & txtBuscar.Text.Trim() & """")
        If cboActivo.Visible AndAlso cboActivo.SelectedIndex > 0 Then partes.Add(cboActivo.SelectedItem.ToString().ToLower())
        For Each f In filtros
            If f.Combo.SelectedIndex > 0 Then partes.Add(f.Columna.Replace("_", " ") & ": " & f.Combo.SelectedItem.ToString())
        Next
        Return If(partes.Count = 0, "Todos", String.Join(", ", partes))
    End Function

    ''' <summary>Agrega subtotales al pie de la lista para las columnas indicadas (fila inferior de sumas totales).</summary>
    Public Function Sumar(ParamArray columnas As String()) As CatalogoPanel
        ' Repeated calls accumulate columns. Returning Me allows Aplicar(...).Sumar("importe").
        columnasSuma.AddRange(columnas)
        lblSumas.Visible = columnasSuma.Count > 0
        Filtrar()
        Return Me
    End Function

    ''' <summary>Pinta la fila inferior con totales de las columnas sumables, según las filas visibles.</summary>
    Private Sub PintarSumas(dt As DataTable)
        If columnasSuma.Count = 0 Then Exit Sub
        Dim partes As New List(Of String)
        For Each col In columnasSuma
            If dt.Columns.Contains(col) Then
                Dim total As Decimal = 0
                For Each dr As DataRowView In dt.DefaultView
                    Dim v As Decimal
                    ' Nulls and values that don't parse as Decimal under the current culture are
                    ' skipped.
                    If Not IsDBNull(dr(col)) AndAlso Decimal.TryParse(dr(col).ToString(), v) Then total += v
                Next
                ' Uses the grid header when a grid column has the same name; otherwise the raw
                ' column name.
                Dim titulo As String = If(grid.Columns.Contains(col), grid.Columns(col).HeaderText, col)
                partes.Add(titulo & ": " & total.ToString("N2"))
            End If
        Next
        ' Example: "Total (12)   Importe: 1,500.00".
        lblSumas.Text = "Total (" & dt.DefaultView.Count.ToString("N0") & ")   " & String.Join("     ", partes)
    End Sub

    ' ======================================================================================
    '  Conmutación principal entre "lista" y "ficha"
    ' ======================================================================================

    Public Sub MostrarFicha()
        ' BringToFront is needed because both panels dock Fill in the same form.
        pnlFicha.Visible = True : pnlFicha.BringToFront()
        pnlLista.Visible = False
    End Sub

    ''' <summary>
    ''' Se posiciona en el registro cuyo campo «id» coincide con <paramref name="id"/>
    ''' y abre su ficha. Si <c>id=0</c> entra en modo "Nuevo".
    ''' </summary>
    Public Sub AbrirEn(id As Integer)
        ' id = 0 opens a blank record through the original Nuevo button when one exists. Without
        ' it, only the ficha is shown.
        If id = 0 Then
            MostrarFicha()
            If btnNuevoOriginal IsNot Nothing Then btnNuevoOriginal.PerformClick()
            Exit Sub
        End If
        ' Garantizá que el registro sea visible en el grid (limpia el buscador y el filtro Activo).
        cboActivo.SelectedIndex = 0
        txtBuscar.Text = ""
        If grid.Columns.Contains("id") Then
            For Each fila As DataGridViewRow In grid.Rows
                ' Compared as text so the id matches whatever numeric type the column holds.
                If Convert.ToString(fila.Cells("id").Value) = id.ToString() Then
                    Dim col = grid.Columns.Cast(Of DataGridViewColumn)().FirstOrDefault(Function(c) c.Visible)
                    If col Is Nothing Then Exit Sub
                    grid.CurrentCell = fila.Cells(col.Index)
                    MostrarFicha()
                    Exit For
                End If
            Next
        End If
    End Sub

    Public Sub MostrarLista()
        pnlLista.Visible = True : pnlLista.BringToFront()
        pnlFicha.Visible = False
        ' Restores the form title, which the ficha may have changed.
        frm.Text = titulo
        txtBuscar.Focus()
    End Sub

End Class
