Public Class VentaFormaPagoDTO

    Public Property Forma As String = ""        ' Descripción de forma de pago
    Public Property Codigo As String = ""       ' Código (si existe)
    Public Property Operaciones As Integer      ' Cantidad de operaciones
    ''' <summary>
    ''' Decimal avoids binary rounding when summing currency amounts.
    ''' </summary>
    Public Property Total As Decimal            ' Monto total de esa forma

End Class
