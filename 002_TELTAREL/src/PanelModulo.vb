''' <summary>
''' Lo comun de las pantallas de consulta de un modulo: la caja de busqueda sobre la rejilla y el
''' resumen al pie (cuantos renglones hay por estado y la suma del importe de los que se ven).
''' </summary>
Public Module PanelModulo

    Private Class Resumen
        Public Etiqueta As Label
        Public ColumnaEstado As String
        Public ColumnaImporte As String
    End Class

    Private ReadOnly _resumenes As New Runtime.CompilerServices.ConditionalWeakTable(Of DataGridView, Resumen)

    ''' <summary>
    ''' La caja "Buscar": lo que se teclea filtra los renglones de la rejilla (cualquier columna de
    ''' texto que lo contenga, cuando la rejilla muestra una tabla directa) y luego avisa al que la
    ''' pidio, que puede filtrar por su cuenta con el texto de la caja.
    ''' </summary>
    Public Function AgregarBusqueda(contenedor As Control, left As Integer, top As Integer, grid As DataGridView,
                                    alCambiar As Action, ancho As Integer, etiqueta As String) As TextBox
        Dim caja As New TextBox()
        UiHelpers.AgregarCampo(contenedor, etiqueta, left, top, caja, ancho, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        ' Se espera a que se deje de teclear para no filtrar con cada letra.
        Dim espera As New System.Windows.Forms.Timer() With {.Interval = 250}
        AddHandler espera.Tick, Sub()
                                    espera.Stop()
                                    FiltrarTexto(grid, caja.Text)
                                    If alCambiar IsNot Nothing Then alCambiar()
                                End Sub
        AddHandler caja.TextChanged, Sub()
                                         espera.Stop()
                                         espera.Start()
                                     End Sub
        AddHandler caja.Disposed, Sub() espera.Dispose()
        Return caja
    End Function

    Private Sub FiltrarTexto(grid As DataGridView, texto As String)
        Dim vista As DataView = Nothing
        If TypeOf grid.DataSource Is DataTable Then vista = DirectCast(grid.DataSource, DataTable).DefaultView
        If TypeOf grid.DataSource Is DataView Then vista = DirectCast(grid.DataSource, DataView)
        If vista Is Nothing Then Return
        Dim t = If(texto, "").Trim().Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If t = "" Then
            vista.RowFilter = ""
            Return
        End If
        Dim condiciones = vista.Table.Columns.Cast(Of DataColumn)().
            Where(Function(c) c.DataType Is GetType(String)).
            Select(Function(c) $"[{c.ColumnName.Replace("]", "\]")}] LIKE '%{t}%'").ToList()
        vista.RowFilter = If(condiciones.Count = 0, "", String.Join(" OR ", condiciones))
    End Sub

    ''' <summary>
    ''' El resumen al pie de la rejilla: renglones por cada valor de la columna de estado y, si se
    ''' da, la suma de la columna de importe. Se recalcula al llenarse la rejilla.
    ''' </summary>
    Public Sub MostrarResumen(grid As DataGridView, columnaEstado As String, columnaImporte As String)
        Dim r As Resumen = Nothing
        If Not _resumenes.TryGetValue(grid, r) Then
            r = New Resumen With {.Etiqueta = New Label() With {.AutoEllipsis = True, .TextAlign = ContentAlignment.MiddleRight, .ForeColor = TemaVisual.TextoSuave}}
            _resumenes.Add(grid, r)
            Const Alto As Integer = 20
            If grid.Dock = DockStyle.None AndAlso grid.Parent IsNot Nothing Then
                grid.Height -= Alto + 2
                r.Etiqueta.SetBounds(grid.Left, grid.Bottom + 2, grid.Width, Alto)
                r.Etiqueta.Anchor = (grid.Anchor And (AnchorStyles.Left Or AnchorStyles.Right)) Or
                                    If((grid.Anchor And AnchorStyles.Bottom) <> 0, AnchorStyles.Bottom, AnchorStyles.Top)
                grid.Parent.Controls.Add(r.Etiqueta)
            Else
                r.Etiqueta.Dock = DockStyle.Bottom
                r.Etiqueta.Height = Alto
                AddHandler grid.ParentChanged, Sub() If grid.Parent IsNot Nothing AndAlso r.Etiqueta.Parent Is Nothing Then grid.Parent.Controls.Add(r.Etiqueta)
                If grid.Parent IsNot Nothing Then grid.Parent.Controls.Add(r.Etiqueta)
            End If
            AddHandler grid.DataBindingComplete, Sub() RefrescarResumen(grid)
        End If
        r.ColumnaEstado = columnaEstado
        r.ColumnaImporte = columnaImporte
        RefrescarResumen(grid)
    End Sub

    ''' <summary>Recalcula el resumen con los renglones que se ven.</summary>
    Public Sub RefrescarResumen(grid As DataGridView)
        Dim r As Resumen = Nothing
        If grid Is Nothing OrElse Not _resumenes.TryGetValue(grid, r) Then Return
        Dim renglones = grid.Rows.Cast(Of DataGridViewRow)().Where(Function(f) Not f.IsNewRow AndAlso f.Visible).ToList()
        Dim partes As New List(Of String)
        If Not String.IsNullOrEmpty(r.ColumnaEstado) AndAlso grid.Columns.Contains(r.ColumnaEstado) Then
            For Each g In renglones.GroupBy(Function(f) Convert.ToString(f.Cells(r.ColumnaEstado).Value)).OrderBy(Function(x) x.Key)
                partes.Add($"{If(g.Key = "", "(sin dato)", g.Key)}: {g.Count()}")
            Next
        End If
        If Not String.IsNullOrEmpty(r.ColumnaImporte) AndAlso grid.Columns.Contains(r.ColumnaImporte) Then
            Dim suma As Decimal = 0
            For Each f In renglones
                Dim v = f.Cells(r.ColumnaImporte).Value
                If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso IsNumeric(v) Then suma += Convert.ToDecimal(v)
            Next
            partes.Add("Suma: " & suma.ToString("N2"))
        End If
        r.Etiqueta.Text = If(partes.Count = 0, "", String.Join("   ·   ", partes))
    End Sub

End Module
