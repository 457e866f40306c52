Imports System.Drawing.Drawing2D

''' <summary>
'''   Gráfica agrícola reutilizable de barras (un SOLO OWNER-DRAW).
'''   Es UN Control que se dibuja al tamaño real de quien lo
'''   contiene (se mide con AltoNecesario según el número de filas), de
'''   modo que el panel de herramientas hace scroll y no se corta.
'''   El clic y la leyenda por color sirven para todos.
''' </summary>
Public Class GraficaAgricola
    Inherits Control


    Public Class Elemento
        Public Etiqueta As String = ""   ' a la izquierda (código/tema)
        Public Partes() As Decimal = {}  ' segmentos, uno por serie
        Public Texto As String = ""  ' a la derecha, ya formateado
        Public Tip As String = ""   ' tip al poner el ratón encima
    End Class


    Private Shared ReadOnly Serie As Color() = {
        Color.FromArgb(47, 125, 84),
        Color.FromArgb(42, 120, 214),
        Color.FromArgb(208, 115, 31)}

    Private Const AltoRenglon = 28, AltoLeyenda = 26
    Private Shared ReadOnly Tinta As Color = Color.FromArgb(11, 11, 11)
    Private Shared ReadOnly Tinta2 As Color = Color.FromArgb(82, 81, 78)
    Private Shared ReadOnly Rejilla As Color = Color.FromArgb(226, 228, 226)

    ' estado: o barras horizontales o columnas por grupos
    Private modoColumnas As Boolean
    Private elementos As New List(Of Elemento)
    Private nombresSeries() As String = {}
    Private categorias As New List(Of String)
    Private series As New List(Of (String, Decimal()))
    Private apilar As Boolean
    Private formato As Func(Of Decimal, String) = Function(v) v.ToString("N0",
        Globalization.CultureInfo.InvariantCulture)

    ' hot tracking y pista
    Private ReadOnly areas As New List(Of Rectangle)
    Private encima As Integer = -1
    Private ReadOnly globo As New ToolTip() With {.InitialDelay = 150,
        .ReshowDelay = 50}

    ''' <summary>
    '''   Clic en la barra del elemento. El formulario decide qué
    '''   abrir (el detalle: qué códigos, qué sucursales...).
    ''' </summary>
    Public Event ElementoClic(indice As Integer)

    Public Sub New()
        ' Every hover change repaints the whole control.
        DoubleBuffered = True
        ' Layout depends on Width and Height, so a resize needs a full repaint.
        ResizeRedraw = True
        BackColor = Color.White
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    '''   Barras horizontales, una por renglón (Aging, descuento,
    '''   segmentos, factor).
    ''' </summary>
    Public Sub Horizontales(lista As List(Of Elemento),
                            nombres() As String)
        modoColumnas = False
        ' The list is kept by reference. Later changes to it show on the next paint.
        elementos = lista
        nombresSeries = nombres
        ' The zones described the old data, so they and the highlight are dropped here until the
        ' next paint.
        areas.Clear()
        encima = -1
        Invalidate()
    End Sub

    ''' <summary>
    '''   Columnas por grupos (margen en el tiempo: una por mes);
    '''   apiladas o una al lado de la otra.
    ''' </summary>
    Public Sub Columnas(cats As List(Of String),
                        ss As List(Of (String, Decimal())),
                        apiladas As Boolean,
                        fmt As Func(Of Decimal, String))
        modoColumnas = True
        categorias = cats
        series = ss
        apilar = apiladas
        formato = fmt
        nombresSeries = ss.Select(Function(s) s.Item1).ToArray()
        ' The zones described the old data, so they and the highlight are dropped here until the
        ' next paint.
        areas.Clear()
        encima = -1
        Invalidate()
    End Sub

    Public ReadOnly Property Cuantos As Integer
        Get
            Return If(modoColumnas, categorias.Count, elementos.Count)
        End Get
    End Property

    ''' <summary>
    '''   El alto que pide lo pintado: el panel lo pone así y muchas
    '''   barras hacen scroll en vez de aplastar nada.
    ''' </summary>
    Public Function AltoNecesario() As Integer
        Dim leyenda = If(nombresSeries.Length > 1, AltoLeyenda, 0)
        If modoColumnas Then
            ' Fixed, whatever the number of categories.
            Return 300 + leyenda
        End If
        ' For 10 rows and 2 series: 26 + 280 + 12 = 318 px. It is never less than 80.
        Return Math.Max(80, leyenda + elementos.Count * AltoRenglon + 12)
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' Cleared before the empty check so hover zones from earlier data vanish too. Each paint
        ' then adds one zone per row or group, in order, so a zone's index is the element or
        ' category index.
        areas.Clear()

        ' Stops the Max calls below from running on an empty list, which would throw.
        If Me.Cuantos = 0 Then
            TextRenderer.DrawText(g, "Sin datos con el filtro puesto.",
                                  Font, New Point(8, 12), Tinta2)
            Exit Sub
        End If

        ' cabecera con las series (sólo si hay más de una)
        Dim y0 As Integer = 0
        If nombresSeries.Length > 1 Then
            Dim x = 8
            For i = 0 To nombresSeries.Length - 1
                ' Colours repeat after three series.
                Using pincel As New SolidBrush(Serie(i Mod Serie.Length))
                    g.FillRectangle(pincel, x, 8, 12, 12)
                End Using
                TextRenderer.DrawText(g, nombresSeries(i), Font,
                                      New Point(x + 16, 5), Tinta2)
                x += 16 + TextRenderer.MeasureText(nombresSeries(i),
                                                   Font).Width + 18
            Next
            y0 = AltoLeyenda
        End If

        If modoColumnas Then
            PintarColumnas(g, y0)
        Else
            PintarHorizontales(g, y0)
        End If
    End Sub

    Private Sub PintarHorizontales(g As Graphics, y0 As Integer)
        ' The label column is the widest label + 12, kept between 120 and 240 px.
        Dim anchoEtiqueta = Math.Min(240, Math.Max(120,
            elementos.Max(Function(x) TextRenderer.MeasureText(
            x.Etiqueta, Font).Width) + 12))
        Dim anchoTexto = Math.Min(300, elementos.Max(
            Function(x) TextRenderer.MeasureText(x.Texto,
            Font).Width) + 16)
        Dim xBarra = anchoEtiqueta
        ' The bar area keeps at least 60 px even when the control is too narrow.
        Dim aBarra = Math.Max(60, Me.Width - xBarra - anchoTexto - 8)
        ' Only positive parts give the scale. Zero or negative parts are skipped when drawing.
        Dim maximo = elementos.Max(Function(x) x.Partes.Where(
            Function(p) p > 0).Sum())
        ' Avoids dividing by zero when nothing is positive. No segments are drawn then.
        If maximo <= 0 Then maximo = 1D

        For i = 0 To elementos.Count - 1
            Dim el = elementos(i)
            Dim y = y0 + i * AltoRenglon
            Dim strip = New Rectangle(0, y, Me.Width, AltoRenglon)
            areas.Add(strip)
            If i = encima Then
                Using resalte As New SolidBrush(
                    Color.FromArgb(240, 244, 241))
                    g.FillRectangle(resalte, strip)
                End Using
            End If

            TextRenderer.DrawText(g, el.Etiqueta, Font,
                New Rectangle(4, y, anchoEtiqueta - 10, AltoRenglon),
                Tinta, TextFormatFlags.VerticalCenter Or
                TextFormatFlags.EndEllipsis)

            Dim x As Single = xBarra
            For k = 0 To el.Partes.Length - 1
                If el.Partes(k) <= 0 Then Continue For
                ' With part 50, maximum 200 and a 400 px bar area, w = 100 px.
                Dim w As Single = CSng(el.Partes(k) / maximo * aBarra)
                Using pincel As New SolidBrush(Serie(k Mod Serie.Length))
                    ' Every segment but the last is 2 px shorter, leaving a gap. x still moves by
                    ' the full w.
                    g.FillRectangle(pincel, x, y + 7,
                                    Math.Max(1, w - If(k <
                                    el.Partes.Length - 1, 2, 0)), 14)
                End Using
                ' After the loop, x marks the end of the bar, where the right-hand text starts.
                x += w
            Next

            TextRenderer.DrawText(g, el.Texto, Font,
                New Point(CInt(x) + 6, y + (AltoRenglon - Font.Height) \ 2),
                Tinta2)
        Next
    End Sub

    Private Sub PintarColumnas(g As Graphics, y0 As Integer)
        Dim n = categorias.Count
        ' el máximo de la escala (según si se apilan o al lado)
        Dim tope As Func(Of Integer, Decimal) = Function(i)
                                                    If Not apilar Then
                                                        Return series.Max(
                                                            Function(s) Math.Max(0D, s.Item2(i)))
                                                    End If
                                                    Return series.Sum(
                                                        Function(s) Math.Max(0D, s.Item2(i)))
                                                End Function
        Dim maximo = Enumerable.Range(0, n).Max(tope)
        If maximo <= 0 Then maximo = 1D

        Dim mgIzq = 86, mgArr = y0 + 10
        ' Leaves one row's height under the axis for the category labels.
        Dim mgAba = Me.Height - AltoRenglon
        Dim aPlano = mgAba - mgArr
        Dim aBarras = Me.Width - mgIzq - 8

        ' rejilla y escala del eje, en cuartos
        For i = 0 To 4
            Dim v As Decimal = maximo * i / 4D
            Dim lin As Integer = CInt(mgAba - aPlano * i / 4.0)
            Using lp As New Pen(Rejilla)
                g.DrawLine(lp, mgIzq, lin, Me.Width - 8, lin)
            End Using
            TextRenderer.DrawText(g, Corto(v), Font,
                New Rectangle(0, lin - 9, mgIzq - 6, 18),
                Tinta2, TextFormatFlags.Right Or TextFormatFlags.VerticalCenter)
        Next

        Dim anchoGrupo As Single = aBarras / CSng(n)
        ' una etiqueta cada tantas columnas para que no se monten
        Dim revisar = Math.Max(1, CInt(Math.Ceiling(46 / anchoGrupo)))

        For i = 0 To n - 1
            Dim xGrupo As Single = mgIzq + anchoGrupo * i
            Dim area As New Rectangle(CInt(xGrupo), mgArr,
                CInt(Math.Ceiling(anchoGrupo)),
                mgAba - mgArr + AltoLeyenda)
            areas.Add(area)
            If i = encima Then
                Using resalte As New SolidBrush(
                    Color.FromArgb(240, 244, 241))
                    g.FillRectangle(resalte, area)
                End Using
            End If

            Dim barras As Single =
                Math.Max(3.0F, Math.Min(46.0F, anchoGrupo * 0.7F))
            If apilar Then
                Dim yTope As Single = mgAba
                For k = 0 To series.Count - 1
                    Dim v = Math.Max(0D, series(k).Item2(i))
                    If v = 0 Then Continue For
                    Dim h As Single = CSng(v / maximo * aPlano)
                    Using pincel As New SolidBrush(Serie(k Mod Serie.Length))
                        g.FillRectangle(pincel,
                            xGrupo + (anchoGrupo - barras) / 2,
                            yTope - h + If(k > 0, 0, 0),
                            barras, Math.Max(1, h - If(k < series.Count - 1,
                            2, 0)))
                    End Using
                    yTope -= h
                Next
            Else
                ' Side by side with 2 px gaps. For example, 46 px and 3 series give (46 - 4) / 3 =
                ' 14 px per bar. Narrow groups can make this negative, so the width is floored at
                ' 1.
                Dim bn As Single = (barras - 2 * (series.Count - 1)) /
                    series.Count
                For k = 0 To series.Count - 1
                    Dim h As Single = CSng(Math.Max(0D, series(k).Item2(i)) /
                        maximo * aPlano)
                    Using pincel As New SolidBrush(Serie(k Mod Serie.Length))
                        g.FillRectangle(pincel,
                            xGrupo + (anchoGrupo - barras) / 2 + k * (bn + 2),
                            mgAba - h, Math.Max(1, bn), h)
                    End Using
                Next
            End If

            If i Mod revisar = 0 Then
                TextRenderer.DrawText(g, categorias(i), Font,
                    New Rectangle(CInt(xGrupo) - 10, mgAba + 4,
                    CInt(anchoGrupo) + 20, 20),
                    Tinta2, TextFormatFlags.HorizontalCenter)
            End If
        Next

        ' línea de la base (el eje) de abajo
        Using ln As New Pen(Color.FromArgb(190, 192, 190))
            g.DrawLine(ln, mgIzq, mgAba, Me.Width - 8, mgAba)
        End Using
    End Sub

    ' escala corta para el eje del margen: 1.4 M, 280 K...
    Private Shared Function Corto(v As Decimal) As String
        Dim ci = Globalization.CultureInfo.InvariantCulture
        If Math.Abs(v) >= 1000000D Then
            Return (v / 1000000D).ToString("N1", ci) & " M"
        ElseIf Math.Abs(v) >= 10000D Then
            Return (v / 1000D).ToString("N0", ci) & " K"
        End If
        Return v.ToString("N0", ci)
    End Function

    ''' <summary>
    ''' Only as current as the last paint. Until the control is painted once, every point returns
    ''' -1.
    ''' </summary>
    Private Function Indice(p As Point) As Integer
        For i = 0 To areas.Count - 1
            If areas(i).Contains(p) Then Return i
        Next
        Return -1
    End Function

    Private Function TextoGlobo(i As Integer) As String
        If Not modoColumnas Then
            Return elementos(i).Tip & vbCrLf & "Clic: ver el detalle →"
        End If
        Dim txt = categorias(i)
        For Each s In series
            txt &= vbCrLf & s.Item1 & ": " & formato(s.Item2(i))
        Next
        Return txt & vbCrLf & "Clic: ver el detalle →"
    End Function

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        Dim i As Integer = Indice(e.Location)
        ' Same zone: no tooltip reset or repaint on every move.
        If i = encima Then Exit Sub
        encima = i
        Cursor = If(i >= 0, Cursors.Hand, Cursors.Default)
        If i >= 0 Then
            globo.SetToolTip(Me, TextoGlobo(i))
        Else
            globo.SetToolTip(Me, Nothing)
        End If
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        encima = -1
        globo.SetToolTip(Me, Nothing)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseClick(e As MouseEventArgs)
        MyBase.OnMouseClick(e)
        ' Only the left button raises the event. The index is the row or category.
        If e.Button <> MouseButtons.Left Then Exit Sub
        Dim i = Indice(e.Location)
        If i >= 0 Then RaiseEvent ElementoClic(i)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then globo.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
