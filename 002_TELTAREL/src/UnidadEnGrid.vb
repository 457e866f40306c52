''' <summary>
''' Helper de captura de unidades en grids: el operador toca la celda de unidad
''' para cambiar la unidad de facturacion de la fila (base o alterna). El costo
''' se convierte solo.
''' </summary>
Public Module UnidadEnGrid

    ''' <summary>
    ''' Shared by every bound grid and kept for the life of the process once loaded.
    ''' </summary>
    Private cacheUnidades As DataTable
    Private Const MarcaVinculada As String = "UnidadEnGrid"
    Private ReadOnly FlechaAbajo As String = "▾"

    ''' <summary>
    ''' Vincula una columna de captura de unidades a un DataGridView. La columna
    ''' unidad muestra el valor capturado con un selector; se vuelve solo-lectura y
    ''' el cambio de unidad se hace con el selector (tocando la celda). colBase,
    ''' colAlterna y colFactor son las columnas destino; el indicador solo aparece
    ''' en filas cuyo articulo maneja mas de una unidad. abrirSelector, si se pasa,
    ''' actua como el selector; si no, se usa el dialogo estandar. colCosto, si se
    ''' indica, es la columna de costo que se convierte solo cuando se cambia de
    ''' unidad. alCambiar se llama cada vez que el operador cambia la unidad.
    ''' </summary>
    Public Sub Vincular(grid As DataGridView,
                        Optional abrirSelector As Action(Of Integer) = Nothing,
                        Optional columna As String = "Unidad",
                        Optional colBase As String = "UnidadBaseCodigo",
                        Optional colAlterna As String = "UnidadAltCodigo",
                        Optional colFactor As String = "FactorConversion",
                        Optional colCosto As String = "",
                        Optional alCambiar As Action(Of DataRow) = Nothing)
        If grid Is Nothing OrElse Not grid.Columns.Contains(columna) Then Exit Sub
        Dim col = grid.Columns(columna)
        ' The Tag mark makes a second call on the same column a no-op, so the handlers are never
        ' attached twice.
        If Convert.ToString(col.Tag) = MarcaVinculada Then Exit Sub
        col.Tag = MarcaVinculada
        ' Read-only so the unit can change only through the selector, which also converts the
        ' cost.
        col.ReadOnly = True
        col.SortMode = DataGridViewColumnSortMode.NotSortable
        col.ToolTipText =
            "Toca la unidad (o F9) para capturar en kilo, bulto, caja o pieza. " &
            "El costo se convierte solo."

        AddHandler grid.CellFormatting,
            Sub(remitente, e)
                ' Row -1 is the header. The column is looked up again on every event instead of
                ' reusing col.
                If e.RowIndex < 0 OrElse Not grid.Columns.Contains(columna) Then Exit Sub
                If e.ColumnIndex <> grid.Columns(columna).Index Then Exit Sub
                Dim row = UnidadEnGrid.FilaDe(grid, e.RowIndex)
                ' The arrow appears only on rows with two distinct units; other rows keep the
                ' plain value.
                If row Is Nothing OrElse
                   UnidadEnGrid.UnidadesDe(row, colBase, colAlterna, colFactor).Count < 2 Then Exit Sub
                Dim actual As String = Convert.ToString(e.Value).Trim()
                ' Only the displayed text changes: "KG" shows as "KG  ▾" and a blank cell as
                ' "(elegir)  ▾".
                e.Value = (If(actual = "", "(elegir)", actual) & "  " & FlechaAbajo)
                e.CellStyle.ForeColor = TemaVisual.Secundario
                e.FormattingApplied = True
            End Sub

        AddHandler grid.CellClick,
            Sub(remitente, e)
                If e.RowIndex < 0 OrElse Not grid.Columns.Contains(columna) Then Exit Sub
                If e.ColumnIndex <> grid.Columns(columna).Index Then Exit Sub
                UnidadEnGrid.Elegir(grid, e.RowIndex, abrirSelector, columna,
                                    colBase, colAlterna, colFactor, colCosto, alCambiar)
            End Sub
    End Sub

    Private Sub Elegir(grid As DataGridView, rowIndex As Integer,
                       abrirSelector As Action(Of Integer),
                       columna As String, colBase As String, colAlterna As String,
                       colFactor As String, colCosto As String,
                       alCambiar As Action(Of DataRow))
        Dim row = FilaDe(grid, rowIndex)
        ' Same two-unit rule as the formatting, so clicking a cell without the arrow does nothing.
        If row Is Nothing OrElse UnidadesDe(row, colBase, colAlterna, colFactor).Count < 2 Then Exit Sub

        ' Si el form trae su propio selector, lo usa.
        If abrirSelector IsNot Nothing Then
            ' A custom selector receives only the row's index in the table; cost conversion and
            ' alCambiar are skipped here.
            abrirSelector.Invoke(row.Table.Rows.IndexOf(row))
            Exit Sub
        End If

        ' Sin selector del form, dialogo estandar.
        Dim baseCod As String = Texto(row, colBase)
        Dim altCod As String = Texto(row, colAlterna)
        Dim factor As Decimal = 1D
        If row.Table.Columns.Contains(colFactor) Then
            ' A failed parse leaves factor at 0, which the next line turns into 1.
            Decimal.TryParse(Convert.ToString(row(colFactor)), factor)
        End If
        If factor <= 0D Then factor = 1D
        Dim actual As String = Texto(row, columna)

        Using f As New SeleccionarUnidadForm(
            baseCod, DescripcionDe(baseCod),
            altCod, DescripcionDe(altCod), factor)

            If f.ShowDialog(grid.FindForm()) <> DialogResult.OK Then Exit Sub
            Dim nueva As String = If(f.SelectedCodigo, "").Trim()
            ' Cancel, a blank choice, or the same unit in any letter case leaves the row and the
            ' cost untouched.
            If nueva = "" OrElse String.Equals(nueva, actual, StringComparison.OrdinalIgnoreCase) Then Exit Sub

            row(columna) = nueva
            ConvertirCosto(row, actual, nueva, baseCod, altCod, factor, colCosto)
            ' Called after both the unit and the cost are written, so the callback sees the
            ' converted values.
            If alCambiar IsNot Nothing Then alCambiar.Invoke(row)
        End Using
    End Sub

    ''' <summary>Convierte el costo de la unidad anterior a la nueva, usando el
    ''' factor del articulo. Si el vendedor pasa de la unidad base a la alterna
    ''' (mas cara), cada unidad alterna equivale a factor veces la base, entonces
    ''' el costo en la alterna es factor veces mas alto: COSTO_ALT = COSTO_BASE * factor.
    ''' El regreso divide.</summary>
    Private Sub ConvertirCosto(fila As DataRow, antes As String, ahora As String,
                               baseCod As String, altCod As String,
                               factor As Decimal, colCosto As String)
        ' With factor 1 both units cost the same, so there is nothing to convert.
        If colCosto = "" OrElse Not fila.Table.Columns.Contains(colCosto) OrElse factor = 1D Then Exit Sub
        Dim costo As Decimal = 0D
        ' An unreadable cost becomes 0 and stays 0 after conversion.
        Decimal.TryParse(Convert.ToString(fila(colCosto)), costo)
        If String.Equals(antes, baseCod, StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(ahora, altCod, StringComparison.OrdinalIgnoreCase) Then
            ' Example: factor 12 turns a base cost of 5 into 60 for the alternate unit.
            fila(colCosto) = costo * factor
        ElseIf String.Equals(antes, altCod, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(ahora, baseCod, StringComparison.OrdinalIgnoreCase) Then
            ' Reverse: 60 / 12 = 5. The factor is positive here because Elegir replaces
            ' non-positive values with 1. Any other pair, such as a blank previous unit, leaves
            ' the cost as it was.
            fila(colCosto) = costo / factor
        End If
    End Sub

    ''' <summary>
    ''' Resuelve la descripcion legible de una unidad con su codigo. El catalogo
    ''' de unidades se guarda en cache la primera vez que se consulta.
    ''' </summary>
    Private Function DescripcionDe(codigo As String) As String
        Dim cod As String = If(codigo, "").Trim()
        If cod = "" Then Return ""
        Try
            If cacheUnidades Is Nothing Then
                ' If the call throws, the cache stays Nothing and the next lookup tries again.
                cacheUnidades = ClienteApi.ObtenerCatalogoGenerico("cat_unidades_medida", False)
            End If
            If cacheUnidades IsNot Nothing AndAlso cacheUnidades.Columns.Contains("codigo") Then
                For Each r As DataRow In cacheUnidades.Rows
                    If String.Equals(Convert.ToString(r("codigo")).Trim(), cod, StringComparison.OrdinalIgnoreCase) Then
                        Dim d As String = If(cacheUnidades.Columns.Contains("descripcion"),
                                             Convert.ToString(r("descripcion")).Trim(), "")
                        ' A blank description falls back to the code.
                        Return If(d = "", cod, d)
                    End If
                Next
            End If
        Catch
            ' sin red: usa el codigo crudo
        End Try
        ' An unknown code, a missing catalogue or an error all return the trimmed code.
        Return cod
    End Function

    ''' <summary>Agrega al data-bound del grid las columnas de captura multi-unidad
    ''' que falten, con el tipo correcto para que el binding se enrute y el valor
    ''' del articulo pueble la fila.</summary>
    Public Sub PrepararColumnas(dt As DataTable)
        If dt Is Nothing Then Exit Sub
        ' These names match the defaults of Vincular and the fixed names read by AsignarArticulo,
        ' UnidadDe and FactorDe.
        Dim cols() As (Nombre As String, Tipo As Type) = {
            ("Unidad", GetType(String)),
            ("UnidadBaseId", GetType(Integer)),
            ("UnidadBaseCodigo", GetType(String)),
            ("UnidadAltId", GetType(Integer)),
            ("UnidadAltCodigo", GetType(String)),
            ("FactorConversion", GetType(Decimal))
        }
        For Each c In cols
            ' Existing columns are kept as they are, even with another type, so repeated calls are
            ' harmless.
            If Not dt.Columns.Contains(c.Nombre) Then dt.Columns.Add(c.Nombre, c.Tipo)
        Next
    End Sub

    ''' <summary>Puebla las columnas multi-unidad de una fila recien prellenada al
    ''' elegir articulo, con sus unidades y el factor real. La unidad de
    ''' facturacion arranca en la base.</summary>
    Public Sub AsignarArticulo(fila As DataRow,
                               unidadBaseId As Integer, unidadBaseCodigo As String,
                               unidadAltId As Integer, unidadAltCodigo As String,
                               factor As Decimal)
        If fila Is Nothing Then Exit Sub
        Dim poner = Sub(c As String, v As Object)
                        If fila.Table.Columns.Contains(c) Then
                            ' Columns the table lacks are skipped without error.
                            fila(c) = If(v Is Nothing, DBNull.Value, v)
                        End If
                    End Sub
        poner("UnidadBaseId", unidadBaseId)
        poner("UnidadBaseCodigo", If(unidadBaseCodigo, ""))
        poner("UnidadAltId", unidadAltId)
        poner("UnidadAltCodigo", If(unidadAltCodigo, ""))
        ' A non-positive factor is stored as 1, the same fallback used on reading.
        poner("FactorConversion", If(factor <= 0D, 1D, factor))
        ' Billing starts in the base unit.
        poner("Unidad", If(unidadBaseCodigo, ""))
    End Sub

    ''' <summary>Id de la unidad que la fila marca como facturacion: la alterna si
    ''' esta seleccionada, de lo contrario la base. Devuelve Nothing si la fila no
    ''' maneja unidades.</summary>
    Public Function UnidadDe(fila As DataRow) As Integer?
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains("Unidad") Then Return Nothing
        Dim u As String = Convert.ToString(fila("Unidad")).Trim()
        If u = "" Then Return Nothing
        Dim alt As String = If(fila.Table.Columns.Contains("UnidadAltCodigo"),
                               Convert.ToString(fila("UnidadAltCodigo")).Trim(), "")
        Dim id As Integer
        ' The alternate id is returned only when Unidad matches the alternate code and the id is
        ' positive. Any other text falls through to the base id.
        If alt <> "" AndAlso String.Equals(u, alt, StringComparison.OrdinalIgnoreCase) AndAlso
           fila.Table.Columns.Contains("UnidadAltId") AndAlso
           Integer.TryParse(Convert.ToString(fila("UnidadAltId")), id) AndAlso id > 0 Then
            Return id
        End If
        If fila.Table.Columns.Contains("UnidadBaseId") AndAlso
           Integer.TryParse(Convert.ToString(fila("UnidadBaseId")), id) AndAlso id > 0 Then
            Return id
        End If
        Return Nothing
    End Function

    ''' <summary>Factor de la unidad de facturacion de la fila: el factor configurado
    ''' si esta en la alterna, sino 1. Es el que pasa la cantidad a la base al
    ''' persistir.</summary>
    Public Function FactorDe(fila As DataRow) As Decimal
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains("Unidad") Then Return 1D
        Dim u As String = Convert.ToString(fila("Unidad")).Trim()
        Dim alt As String = If(fila.Table.Columns.Contains("UnidadAltCodigo"),
                               Convert.ToString(fila("UnidadAltCodigo")).Trim(), "")
        ' Every unit other than the alternate, including the base, has factor 1.
        If u = "" OrElse alt = "" OrElse Not String.Equals(u, alt, StringComparison.OrdinalIgnoreCase) Then Return 1D
        Dim f As Decimal = 1D
        ' A failed parse gives 0, which the next line turns into 1.
        If fila.Table.Columns.Contains("FactorConversion") Then Decimal.TryParse(Convert.ToString(fila("FactorConversion")), f)
        Return If(f > 0D, f, 1D)
    End Function

    Private Function UnidadesDe(fila As DataRow, colBase As String,
                                colAlterna As String, colFactor As String) As List(Of String)
        Dim res As New List(Of String)
        Dim baseCod As String = Texto(fila, colBase)
        If baseCod <> "" Then res.Add(baseCod)
        Dim altCod As String = Texto(fila, colAlterna)
        Dim factor As Decimal = 1D
        If fila.Table.Columns.Contains(colFactor) Then Decimal.TryParse(Convert.ToString(fila(colFactor)), factor)
        ' The alternate counts only with a factor above 1 and a code that differs from the base;
        ' otherwise the row has a single unit and no selector.
        If altCod <> "" AndAlso factor > 1D AndAlso Not String.Equals(altCod, baseCod, StringComparison.OrdinalIgnoreCase) Then
            res.Add(altCod)
        End If
        Return res
    End Function

    Private Function FilaDe(grid As DataGridView, rowIndex As Integer) As DataRow
        ' The row index is resolved through the grid row's bound item, so sorting is respected. Any
        ' other DataSource returns Nothing, and the helper then does nothing.
        Dim dt = TryCast(grid.DataSource, DataTable)
        If dt Is Nothing OrElse rowIndex < 0 OrElse rowIndex >= grid.Rows.Count Then Return Nothing
        Dim drv = TryCast(grid.Rows(rowIndex).DataBoundItem, DataRowView)
        If drv Is Nothing Then Return Nothing
        Return drv.Row
    End Function

    Private Function Texto(fila As DataRow, columna As String) As String
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains(columna) Then Return ""
        Return Convert.ToString(fila(columna)).Trim()
    End Function

End Module
