''' <summary>Un envio de dinero entre repositorios: va en transito hasta que el destino lo recibe.</summary>
Public Class EnvioDineroDTO
    Public Property Id As Long
    Public Property TipoMovimiento As String = ""
    Public Property Tipo As String = ""
    Public Property DestinoId As Integer
    Public Property Destino As String = ""
    Public Property Origen As String = ""
    Public Property Responsable As String = ""
    Public Property Importe As Decimal
    Public Property Concepto As String = ""
    Public Property EnviadoPor As String = ""
    Public Property EnviadoEn As Date
    Public Property Estado As String = ""
    Public Property Contado As Decimal?
    Public Property Diferencia As Decimal?
    Public Property Motivo As String = ""
    Public Property RecibidoPor As String = ""
    Public Property RecibidoEn As Date?
    Public Property FaltanteResultado As String = ""
End Class

''' <summary>Lo que quedo al recibir un envio: lo que entro, la diferencia y a donde fue el faltante.</summary>
Public Class RecepcionDineroResultadoDTO
    Public Property EnvioId As Long
    Public Property Entro As Decimal
    Public Property Diferencia As Decimal
    Public Property Destino As String = ""
    Public Property FaltanteDestino As String = ""
    Public Property Mensaje As String = ""
End Class

Public Class RepositorioArqueableDTO
    Public Property Id As Integer
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    Public Property Tipo As String = ""
    Public Property SucursalNombre As String = ""
End Class

''' <summary>Resultado de un arqueo de caja: esperado contra contado y si excede el limite de la empresa.</summary>
Public Class ArqueoCajaResultadoDTO
    Public Property Id As Long
    Public Property EfectivoEsperado As Decimal
    Public Property EfectivoContado As Decimal
    Public Property Diferencia As Decimal
    Public Property ExcedeLimite As Boolean
    Public Property Limite As Decimal
End Class

Public Class ArqueoTesoreriaResultadoDTO
    Public Property Id As Long
    Public Property SaldoSistema As Decimal
    Public Property SaldoContado As Decimal
    Public Property Diferencia As Decimal
End Class
