''' <summary>
''' El simulador del editor de tickets: dibuja el texto de un ticket sobre una tira de papel blanco
''' proporcional al ancho en caracteres, con la letra, tamano, escala, negrita y cursiva de su
''' directiva (PlantillaTicketPos.LeerDirectiva), el logo en la linea [[LOGO]] y las lineas
''' grandes [[G]], medianas [[M]] y altas [[A]] como las imprime ImpresionTicketPos.
''' </summary>
Public Class PapelTicketPanel
    Inherits Panel

    ''' <summary>El logo de la empresa que va en la linea [[LOGO]]; Nothing deja el hueco vacio.</summary>
    Public Property Logo As Image

    Private ReadOnly hoja As New HojaTicket

    Public Sub New()
        AutoScroll = True
        BackColor = Color.DimGray
        hoja.Location = New Point(10, 10)
        Controls.Add(hoja)
    End Sub

    ''' <summary>Muestra el ticket (con o sin directiva en su primer renglon).</summary>
    Public Sub Mostrar(texto As String)
        ' The editor's debounce timer can still tick once its window is closed.
        If IsDisposed Then Return
        Dim d = PlantillaTicketPos.LeerDirectiva(texto)
        Dim estilo = If(d.Negrita, FontStyle.Bold, FontStyle.Regular) Or If(d.Cursiva, FontStyle.Italic, FontStyle.Regular)
        hoja.Fuente?.Dispose()
        hoja.Fuente = New Font(ImpresionTicketPos.FamiliaDe(d.Fuente, estilo), d.TamanoLetra * d.EscalaLetra, estilo)
        hoja.Lineas = d.Cuerpo.Replace(vbCr, "").Split(CChar(vbLf))
        hoja.Logo = Logo
        Dim ancho As Integer
        Using lienzo As New Bitmap(1, 1), g = Graphics.FromImage(lienzo)
            ancho = CInt(Math.Ceiling(g.MeasureString(New String("M"c, d.Ancho), hoja.Fuente, PointF.Empty, StringFormat.GenericTypographic).Width))
        End Using
        hoja.Size = New Size(ancho + 2 * HojaTicket.Margen, hoja.AltoNecesario())
        hoja.Invalidate()
    End Sub

    Private NotInheritable Class HojaTicket
        Inherits Control

        Public Const Margen As Integer = 12
        Private Const LadoLogo As Integer = 130
        Public Fuente As Font = New Font(FontFamily.GenericMonospace, 9.0F)
        Public Lineas As String() = {}
        Public Logo As Image

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
            BackColor = Color.White
            Size = New Size(300, 100)
        End Sub

        Private Function AltoLinea() As Single
            Return Fuente.GetHeight()
        End Function

        Private Function AltoDe(linea As String) As Single
            If linea = "[[LOGO]]" Then Return If(Logo Is Nothing, AltoLinea(), LadoLogo * Math.Min(1.0F, CSng(Logo.Height / Math.Max(1, Logo.Width))) + 6)
            If linea.StartsWith("[[G]]", StringComparison.Ordinal) OrElse linea.StartsWith("[[A]]", StringComparison.Ordinal) Then Return 2 * AltoLinea()
            If linea.StartsWith("[[M]]", StringComparison.Ordinal) Then Return 1.5F * AltoLinea()
            Return AltoLinea()
        End Function

        Public Function AltoNecesario() As Integer
            Return CInt(Lineas.Sum(Function(l) AltoDe(l))) + 2 * Margen
        End Function

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim g = e.Graphics
            Dim y As Single = Margen
            For Each linea In Lineas
                If linea = "[[LOGO]]" Then
                    If Logo IsNot Nothing Then
                        Dim w = If(Logo.Width >= Logo.Height, LadoLogo, CInt(LadoLogo * Logo.Width / Logo.Height))
                        Dim h = If(Logo.Width >= Logo.Height, CInt(LadoLogo * Logo.Height / Logo.Width), LadoLogo)
                        g.DrawImage(Logo, (Width - w) \ 2, CInt(y), w, h)
                    End If
                ElseIf linea.StartsWith("[[G]]", StringComparison.Ordinal) Then
                    Using f As New Font(Fuente.FontFamily, Fuente.Size * 2, FontStyle.Bold)
                        g.DrawString(linea.Substring(5), f, Brushes.Black, Margen, y)
                    End Using
                ElseIf linea.StartsWith("[[M]]", StringComparison.Ordinal) Then
                    Using f As New Font(Fuente.FontFamily, Fuente.Size * 1.5F, Fuente.Style)
                        g.DrawString(linea.Substring(5), f, Brushes.Black, Margen, y)
                    End Using
                ElseIf linea.StartsWith("[[A]]", StringComparison.Ordinal) Then
                    Dim estado = g.Save()
                    g.TranslateTransform(Margen, y)
                    g.ScaleTransform(1.0F, 2.0F)
                    g.DrawString(linea.Substring(5), Fuente, Brushes.Black, 0, 0)
                    g.Restore(estado)
                Else
                    g.DrawString(linea, Fuente, Brushes.Black, Margen, y)
                End If
                y += AltoDe(linea)
            Next
        End Sub
    End Class
End Class
