''' <summary>
''' Request bodies for the carta porte endpoints, each a plain set of auto-properties filled from
''' the posted JSON. String properties start as empty strings and the Remisiones lists are created
''' up front. A body that omits those fields therefore still yields non-Nothing values, while
''' numeric IDs are left at zero.
''' </summary>
Public Class CartaPorteEmbarqueRequestDTO
    Public Property Embarque As String = ""
End Class

Public Class CartaPorteCorreoRequestDTO
    Public Property Id As Long
    Public Property Para As String = ""
    Public Property Cc As String = ""
    Public Property Asunto As String = ""
    Public Property Mensaje As String = ""
End Class

Public Class CartaPorteDescartarRequestDTO
    Public Property Id As Long
    Public Property Motivo As String = ""
End Class

Public Class CartaPorteCancelarSatRequestDTO
    Public Property Id As Long
    Public Property Motivo As String = ""
    Public Property UuidSustitucion As String = ""
    Public Property Nota As String = ""
End Class

Public Class CartaPorteIdRequestDTO
    Public Property Id As Long
    Public Property TramoId As Integer
    Public Property EmisorId As Integer
End Class

Public Class CartaPorteDesdeRemisionesRequestDTO
    ''' <summary>
    ''' Created with As New so code reading it can iterate without a Nothing check when the body
    ''' carries no Remisiones field.
    ''' </summary>
    Public Property Remisiones As New List(Of String)
    Public Property VehiculoId As Integer
    Public Property ChoferId As Integer
End Class

Public Class CartaPorteLigarRemisionesRequestDTO
    Public Property Id As Long
    Public Property Remisiones As New List(Of String)
End Class

Public Class CartaPorteGenerarEmbarqueRequestDTO
    Public Property Id As Long
    Public Property SucursalId As Integer
End Class

Public Class CartaPorteMercanciaArticuloRequestDTO
    Public Property Articulo As String = ""
    Public Property MercanciaId As Integer
End Class

Public Class CartaPorteRutaRequestDTO
    Public Property OrigenId As Integer
    Public Property DestinoId As Integer
    ''' <summary>
    ''' Km is Decimal rather than Double, so the distance keeps its exact decimal digits.
    ''' </summary>
    Public Property Km As Decimal
End Class

Public Class CartaPorteRemolqueRequestDTO
    Public Property Id As Integer
    Public Property Placa As String = ""
    Public Property Subtipo As String = ""
End Class
