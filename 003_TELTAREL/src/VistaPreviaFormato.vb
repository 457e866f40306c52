Namespace TELTAREL

''' <summary>Request de vista previa del formato de impresion de un
''' documento. Se usa tanto para renderizar el documento ya guardado
''' como para la vista previa en vivo del editor de formatos (donde el
''' cliente manda la definicion del formato que esta editando).</summary>
Public Class VistaPreviaFormatoRequestDTO
  ''' Documento existente (RemisionHistorial o PedidoEncabezados) que se
  ''' va a renderizar. 0 -> se maqueta con datos de ejemplo
  ''' (vista previa en vivo desde el editor). Para RemisionHistorial
  ''' requerimos tambien el Clave (el clave de remision ya no es unico).
  Public Property DocumentoId As Long
  Public Property Xml As String
  ''' Clave de la venta (remision o pedido). Requerido cuando
  ''' DocumentoId identifica a una remision; lo usamos para ubicar el
  ''' documento con precision (Id + Clave).
  Public Property Clave As String
  ''' Definicion del formato (JSON del ClienteFormatoImpresion).
  Public Property Plantilla As System.Text.Json.JsonElement
End Class

''' Definicion completa de un formato de impresion, para que el editor la
''' cargue. Incluye la fabrica (version por defecto del servidor) y la
''' personalizacion del cliente (si existe).
Public Class FormatoDetalleDTO
  ''' <summary>
  ''' Text properties start as empty strings, so a detail that is never filled in serializes ""
  ''' instead of null.
  ''' </summary>
  Public Property Codigo As String = ""
  Public Property Familia As String = ""
  Public Property FamiliaNombre As String = ""
  Public Property Nombre As String = ""
  Public Property Origen As String = ""        ' "sistema" | "personalizado" | ""
  Public Property TieneFabrica As Boolean
  Public Property VersionFabrica As Integer
  Public Property FabricaMasNueva As Boolean   ' version de fabrica > version del cliente
  Public Property GuardadoPor As String = ""
  ''' <summary>
  ''' The save moment is carried as text, not as a Date, so its format is whatever the server writes
  ''' into it.
  ''' </summary>
  Public Property GuardadoEl As String = ""
  ''' Definicion JSON activa (la del cliente si existe; si no, la de fabrica).
  Public Property Definicion As String = ""
End Class

End Namespace
