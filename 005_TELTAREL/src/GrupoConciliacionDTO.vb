''' <summary>
''' Renglon a verificar contra el estado de cuenta bancario, sea un deposito
''' de tarjeta agrupado por dia o un movimiento individual. El importe ya
''' carga el signo de la naturaleza (positivo entra, negativo sale).</summary>
Public Class GrupoConciliacionDTO
    Public Property Tipo As String
    Public Property Fecha As Date
    ''' <summary>
    ''' Signed amount: positive is money in, negative is money out. A daily card deposit can be
    ''' negative if reversals exceed sales.
    ''' </summary>
    Public Property Importe As Decimal
    Public Property Movimientos As Integer
    Public Property Descripcion As String
    ''' <summary>
    ''' The list is initialized here, so callers can Add without a null check.
    ''' </summary>
    Public Property MovimientoIds As New List(Of Long)
End Class

''' <summary>Linea del estado de cuenta bancario a conciliar.</summary>
Public Class LineaEstadoCuentaDTO
    Public Property Fecha As Date
    Public Property Importe As Decimal
    Public Property Referencia As String
End Class

''' <summary>Una pareja emparejada (fase 1): renglon o grupo de tarjeta
''' contra la linea del banco del mismo monto.</summary>
Public Class ParejaConciliacionDTO
    Public Property Grupo As GrupoConciliacionDTO
    Public Property Linea As LineaEstadoCuentaDTO
    ''' <summary>
    ''' Bank amount minus system amount. For matched pairs this is always within plus or minus
    ''' ToleranciaImporte.
    ''' </summary>
    Public Property Diferencia As Decimal
    Public Property DiasDesfase As Integer
End Class

''' <summary>Resultado del motor de emparejado.</summary>
Public Class ResultadoEmparejadoDTO
    Public Property Emparejados As New List(Of ParejaConciliacionDTO)
    Public Property GruposSinPareja As New List(Of GrupoConciliacionDTO)
    Public Property LineasSinPareja As New List(Of LineaEstadoCuentaDTO)
    ''' <summary>
    ''' Sum of the bank line amounts of matched pairs.
    ''' </summary>
    Public Property ImporteEmparejado As Decimal
    Public Property MovimientosConciliados As Integer
End Class
