''' <summary>
''' Carries an Indice and a Cantidad, with a Motivo that defaults to an empty string.
''' </summary>
Public Class RenglonRecibidoDTO
    Public Property Indice As Integer
    Public Property Cantidad As Decimal
    Public Property Motivo As String = ""
End Class
