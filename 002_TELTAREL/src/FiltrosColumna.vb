Imports System.Globalization

''' <summary>
''' Keeps per-grid filter state and builds one RowFilter on the table's DefaultView from the text
''' filters and the optional date range.
''' </summary>
Public Module FiltrosColumna

    ' Estado de cada grid: que filtros creamos, los literales de cada columna
    ' (recalculados contra las filas visibles) y los parametros del filtro de
    ' fecha.  La bandera Llenando evita recursion: Aplicar hace que el
    ' BindingSource recalcule filas y eso dispara DataBindingComplete, que vuelve
    ' a llenar los filtros; sin el candado caeria en recursion.
    Private Class Estado
        Public Filtros As New List(Of (Columna As String, Caja As TextBox, Etiqueta As String, Valores As List(Of String)))
        Public Llenando As Boolean
        Public ColumnaFecha As String
        Public Desde As DateTimePicker
        Public Hasta As DateTimePicker
        Public Ligado As Boolean
    End Class

    ''' <summary>
    ''' Keyed weakly on the grid so this table never keeps a grid alive. Agregar and AgregarFechas
    ''' share the same Estado for one grid.
    ''' </summary>
    Private ReadOnly estados As New Runtime.CompilerServices.ConditionalWeakTable(Of DataGridView, Estado)()
    Private Const Todos As String = "(todos)"

    ' Dibuja en el campo hueco de la columna de fechas un par "Desde"/"Hasta"
    ' (DateTimePicker con CheckBox).  Cada control es independiente: solo se
    ' aplica el que esta con su checkbox marcado.  Devuelve los pixeles usados.
    Public Function AgregarFechas(contenedor As Control, grid As DataGridView, x As Integer, y As Integer, columnaFecha As String) As Integer
        Dim estado = estados.GetOrCreateValue(grid)
        estado.ColumnaFecha = columnaFecha
        Dim inicio = x

        Dim crear = Function(texto As String, valor As Date) As DateTimePicker
                        Dim lbl As New Label With {.Text = texto, .AutoSize = True, .Left = x, .Top = y + 3}
                        contenedor.Controls.Add(lbl)
                        ' x is captured and advanced inside the lambda, so the "Hasta" pair is
                        ' placed to the right of the "Desde" pair.
                        x += TextRenderer.MeasureText(texto, lbl.Font).Width + 6
                        Dim dtp As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False, .Left = x, .Top = y, .Width = 130, .Value = valor}
                        AddHandler dtp.ValueChanged, Sub() Aplicar(grid)
                        contenedor.Controls.Add(dtp)
                        x += dtp.Width + 14
                        Return dtp
                    End Function
        ' Both pickers start unchecked, so no date condition applies until the user ticks one.
        estado.Desde = crear("Desde", Date.Today.AddMonths(-1))
        estado.Hasta = crear("Hasta", Date.Today)

        ' Ligado is shared by both Agregar methods, so Llenar is subscribed to DataBindingComplete
        ' only once per grid.
        If Not estado.Ligado Then
            AddHandler grid.DataBindingComplete, Sub(s, e) Llenar(grid)
            estado.Ligado = True
        End If
        Return x - inicio
    End Function

    ' Dibuja un filtro por columna en el campo hueco de arriba: un texto SOLO
    ' LECTURA que muestra "(todos)" o el literal elegido, mas un boton con la
    ' lupa que abre el buscador del catalogo para fijar el valor.  Devuelve los
    ' pixeles usados a la derecha de x.
    Public Function Agregar(contenedor As Control, grid As DataGridView, x As Integer, y As Integer, ParamArray columnas() As (Columna As String, Etiqueta As String)) As Integer
        Dim estado = estados.GetOrCreateValue(grid)
        Dim inicio = x
        For Each spec In columnas
            ' Etiqueta
            Dim lbl As New Label With {.Text = spec.Etiqueta, .AutoSize = True, .Left = x, .Top = y + 3}
            contenedor.Controls.Add(lbl)
            x += TextRenderer.MeasureText(spec.Etiqueta, lbl.Font).Width + 6
            ' Texto con el literal elegido (solo lectura)
            Dim txt As New TextBox With {.ReadOnly = True, .Left = x, .Top = y, .Width = 140, .Name = "cboFiltro_" & spec.Columna, .Text = Todos}
            contenedor.Controls.Add(txt)
            Dim etiqueta = spec.Etiqueta
            ' Llenar refills this same list with Clear and AddRange, and the search-form lambda
            ' reads it. Replacing the instance would leave the form showing stale options.
            Dim valores = New List(Of String)()
            estado.Filtros.Add((spec.Columna, txt, etiqueta, valores))
            ' Boton con la lupa al lado
            modBusquedaRapida.AgregarBotonBusquedaClave(contenedor.FindForm, txt, "Elegir " & etiqueta.ToLowerInvariant() & " (F9)",
                Function() New BuscarOpcionForm(etiqueta, valores.Select(Function(v) New ArchivoCfdiPos.OpcionDTO With {.Clave = v, .Descripcion = v}).ToList(), True, ""),
                Sub(clave, descripcion)
                    ' An empty key from the search form means "no filter".
                    txt.Text = If(String.IsNullOrEmpty(clave), Todos, clave)
                    Aplicar(grid)
                End Sub,
                Nothing)
            ' Reserves a 4 px gap, 26 px for the search button and 14 px before the next filter.
            x += txt.Width + 4 + 26 + 14
        Next

        If Not estado.Ligado Then
            AddHandler grid.DataBindingComplete, Sub(s, e) Llenar(grid)
            estado.Ligado = True
        End If
        Return x - inicio
    End Function

    ' Recalcula TODOS los filtros contra las filas visibles: asi opera en cadena y
    ' cada uno solo muestra lo que existe con los anteriores.  Si el valor que
    ' estaba puesto ya no existe, se restablece a "(todos)" y se vuelve a aplicar.
    Private Sub Llenar(grid As DataGridView)
        Dim estado As Estado = Nothing
        If Not estados.TryGetValue(grid, estado) OrElse estado.Llenando Then Return
        Dim tabla = TablaDe(grid)
        If tabla Is Nothing Then Return
        ' While this flag is set, Aplicar returns early.
        estado.Llenando = True
        Try
            For Each f In estado.Filtros
                f.Valores.Clear()
                If tabla.Columns.Contains(f.Columna) Then
                    ' Options come from the rows visible in the DefaultView. DBNull and blank values are
                    ' dropped, and the rest are trimmed, deduplicated ignoring case, and sorted.
                    f.Valores.AddRange(tabla.DefaultView.Cast(Of DataRowView)().Select(Function(r) If(IsDBNull(r(f.Columna)), "", Convert.ToString(r(f.Columna)).Trim())).Where(Function(v) v <> "").Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(v) v))
                End If
                ' Case-insensitive check, so "abc" stays selected if the options hold "ABC".
                If f.Caja.Text <> Todos AndAlso Not f.Valores.Contains(f.Caja.Text, StringComparer.OrdinalIgnoreCase) Then f.Caja.Text = Todos
            Next
        Finally
            ' Cleared in Finally so an exception does not leave the grid permanently locked out of
            ' Llenar and Aplicar.
            estado.Llenando = False
        End Try
        ' Called after the flag is released; Aplicar would return immediately otherwise.
        Aplicar(grid)
    End Sub

    ' Arma el RowFilter del DataView subyacente segun los filtros (no vacios) y los
    ' DateTimePicker con el CheckBox marcado.  Pintar el filtro solo cambia que
    ' filas se ven, no lo que se lee del catalogo, asi que no se consulta de nuevo.
    Private Sub Aplicar(grid As DataGridView)
        Dim estado As Estado = Nothing
        If Not estados.TryGetValue(grid, estado) OrElse estado.Llenando Then Return
        Dim tabla = TablaDe(grid)
        If tabla Is Nothing Then Return
        Dim partes As New List(Of String)()
        For Each f In estado.Filtros
            Dim v = If(f.Caja.Text, Todos)
            If v <> Todos AndAlso v <> "" AndAlso tabla.Columns.Contains(f.Columna) Then
                ' Quotes are doubled for the expression literal, so D'Agua becomes 'D''Agua'.
                ' CONVERT makes numeric columns compare as text.
                partes.Add(String.Format("CONVERT([{0}], 'System.String') = '{1}'", f.Columna, v.Replace("'", "''")))
            End If
        Next
        ' Filtros por fecha (Desde y/o Hasta): entran en el RowFilter solo si el
        ' DateTimePicker de esa limite esta con su checkbox marcado.
        If estado.ColumnaFecha IsNot Nothing AndAlso tabla.Columns.Contains(estado.ColumnaFecha) AndAlso tabla.Columns(estado.ColumnaFecha).DataType Is GetType(Date) Then
            Dim cult = CultureInfo.InvariantCulture
            ' DataView expression date literals use the invariant month/day/year form, whatever
            ' the UI culture.
            If estado.Desde IsNot Nothing AndAlso estado.Desde.Checked Then partes.Add(String.Format("[{0}] >= #{1}#", estado.ColumnaFecha, estado.Desde.Value.Date.ToString("MM/dd/yyyy", cult)))
            If estado.Hasta IsNot Nothing AndAlso estado.Hasta.Checked Then
                ' The upper bound is exclusive at midnight of the next day. A Hasta of day N
                ' becomes "< day N+1", so rows at any time on day N pass.
                Dim hastaFin = estado.Hasta.Value.Date.AddDays(1)
                partes.Add(String.Format("[{0}] < #{1}#", estado.ColumnaFecha, hastaFin.ToString("MM/dd/yyyy", cult)))
            End If
        End If
        ' No parts gives "", which removes any filter.
        Dim f2 = String.Join(" AND ", partes)
        ' Changing RowFilter raises DataBindingComplete again, which calls Llenar and then
        ' Aplicar. That second pass builds the same string, and this equality check is what ends
        ' the cycle.
        If tabla.DefaultView.RowFilter <> f2 Then
            Try
                tabla.DefaultView.RowFilter = f2
            Catch
                tabla.DefaultView.RowFilter = ""
            End Try
            ' Cambio el RowFilter: los chips del conteo dependen de la vista
            ' filtrada, recalcular y volver a pintar.
            ConteoGrid.Refrescar(grid)
        End If
    End Sub

    ''' <summary>
    ''' Handles a DataTable, a DataView, or a BindingSource over either. Anything else returns
    ''' Nothing, and the filters then do nothing.
    ''' </summary>
    Private Function TablaDe(grid As DataGridView) As DataTable
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt IsNot Nothing Then Return dt
        Dim dv = TryCast(grid.DataSource, DataView)
        If dv IsNot Nothing Then Return dv.Table
        Dim bs = TryCast(grid.DataSource, BindingSource)
        If bs IsNot Nothing Then Return If(TryCast(bs.DataSource, DataTable), If(TryCast(bs.DataSource, DataView)?.Table, Nothing))
        Return Nothing
    End Function

End Module
