''' <summary>
''' Datos en memoria de la venta en curso: nombre, total, cliente, número de renglones, momento en
''' que se guardó y una foto opcional.
''' </summary>
Public Class TicketEnMemoria
    Public Property Nombre As String = ""
    Public Property Total As Decimal
    Public Property ClienteId As Integer?
    Public Property Renglones As Integer
    ''' <summary>
    ''' Guardado defaults to the local time this object was created.
    ''' </summary>
    Public Property Guardado As DateTime = DateTime.Now

    ''' <summary>
    ''' Foto asociada a la venta en curso, si la hay.
    ''' </summary>
    Public Property Foto As Object
End Class
