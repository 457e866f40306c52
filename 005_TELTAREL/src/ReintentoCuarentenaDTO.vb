''' <summary>
''' Resultado de volver a aplicar la cuarentena. Aplicados son los que entraron, Pendientes los
''' que siguen esperando, Filas las que se revisaron.
''' </summary>
Public Class ReintentoCuarentenaDTO
    ''' <summary>
    ''' All three counts describe a single retry run and start at zero.
    ''' </summary>
    Public Property Aplicados As Integer
    Public Property Pendientes As Integer
    Public Property Filas As Integer
End Class
