''' <summary>
''' Lo que se pide para recalcular costos: los articulos, desde que fecha, si se aplica el cambio o
''' nada mas se revisa, si se muestra el kardex y si se respetan los costos capturados a mano.
''' </summary>
Public Class RecalcularCostoRequestDTO
    ''' <summary>Los articulos por los que corre su recalculo; vacio significa la empresa completa.</summary>
    Public Property ArticuloIds As List(Of Integer) = New List(Of Integer)
    ''' <summary>Fecha desde la que se recalcula.</summary>
    Public Property Desde As Date
    ''' <summary>Si se aplica el recalculo; falso es nada mas mirar.</summary>
    Public Property Aplicar As Boolean
    ''' <summary>Si se muestra el detalle del kardex.</summary>
    Public Property ConKardex As Boolean
    ''' <summary>Si respeta los costos capturados a mano; por default los respeta.</summary>
    Public Property RespetarCostosManuales As Boolean = True
    ''' <summary>
    ''' Starts as an empty string, not Nothing. Ficha has no initializer and starts as Nothing, and
    ''' UsuarioId starts at 0.
    ''' </summary>
    Public Property Motivo As String = ""
    Public Property UsuarioId As Integer
    Public Property Ficha As String
End Class
