''' <summary>
''' Four property-only classes with no logic: two request shapes carrying a Motivo text (one also a
''' counted Decimal and a denomination list), and two result shapes that pair Anterior and Nuevo
''' figures side by side.
''' </summary>
Public Class ReabrirCorteRequestDTO
Public Property Motivo As String
End Class
Public Class CerrarDeNuevoCorteRequestDTO
Public Property EfectivoContado As Decimal
Public Property Motivo As String
''' <summary>
''' Not initialized, so it stays Nothing unless the caller supplies it.
''' </summary>
Public Property Denominaciones As List(Of DenominacionConteoDTO)
End Class
Public Class CorteReabiertoDTO
Public Property CajaSesionId As Long
Public Property SucursalId As Integer
''' <summary>
''' Text properties here start as empty strings rather than Nothing.
''' </summary>
Public Property Sucursal As String = ""
Public Property Caja As String = ""
Public Property Cajero As String = ""
Public Property Cerro As String = ""
''' <summary>
''' Nullable, unlike ReabiertoEn, so a missing closing time can be represented.
''' </summary>
Public Property FechaCierre As DateTime?
Public Property ReabiertoPorId As Integer
Public Property ReabiertoPor As String = ""
Public Property ReabiertoEn As DateTime
Public Property Motivo As String = ""
Public Property EsperadoAnterior As Decimal
Public Property EsperadoNuevo As Decimal
Public Property ContadoAnterior As Decimal
Public Property DiferenciaAnterior As Decimal
Public Property MovimientosAgregados As Integer
Public Property NetoAgregado As Decimal
Public Property DocumentosAgregados As Integer
End Class
Public Class CerrarDeNuevoCorteResultadoDTO
Public Property CorreccionId As Long
Public Property EsperadoAnterior As Decimal
Public Property EsperadoNuevo As Decimal
Public Property ContadoAnterior As Decimal
Public Property ContadoNuevo As Decimal
Public Property DiferenciaAnterior As Decimal
Public Property DiferenciaNueva As Decimal
''' <summary>
''' Like the other text fields in these classes, it defaults to empty text.
''' </summary>
Public Property Faltante As String = ""
Public Property Tesoreria As String = ""
End Class
