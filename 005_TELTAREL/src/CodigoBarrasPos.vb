Imports System.Drawing

''' <summary>
''' Dibuja un codigo de barras Code 128 (el que leen los lectores de la caja) en el area indicada,
''' con las barras que arma ZXing.Net.
''' </summary>
Public Module CodigoBarrasPos

    Public Sub Dibujar(g As Graphics, texto As String, area As Rectangle)
        If String.IsNullOrEmpty(texto) OrElse area.Width <= 0 OrElse area.Height <= 0 Then Return
        Dim barras = New ZXing.OneD.Code128Writer().encode(texto)
        ' Modulos enteros para que las barras salgan nitidas; si no caben, cada modulo mide 1 punto.
        Dim modulo = Math.Max(1, area.Width \ barras.Length)
        Dim x0 = area.Left + Math.Max(0, (area.Width - barras.Length * modulo) \ 2)
        For i = 0 To barras.Length - 1
            If barras(i) Then g.FillRectangle(Brushes.Black, x0 + i * modulo, area.Top, modulo, area.Height)
        Next
    End Sub

End Module
