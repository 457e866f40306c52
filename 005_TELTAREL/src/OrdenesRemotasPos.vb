''' <summary>Una linea de la orden de inventario remota (viaja codigo + cantidad + costo base).</summary>
Public Class LineaOrdenRemotaDTO
    Public Property ArticuloId As Integer
    ''' <summary>
    ''' The code travels with the id, so the site can match the article by code.
    ''' </summary>
    Public Property Codigo As String = ""
    Public Property Cantidad As Decimal
    Public Property CostoUnitario As Decimal

    ' Cuando la orden surte una solicitud, la linea dice a que renglon de
    ' la solicitud referencia y cuanto. Cero = orden libre.
    Public Property SolicitudDetalleId As Long
    ''' <summary>
    ''' Together with SolicitudDetalleId, this is zero on a free order.
    ''' </summary>
    Public Property SolicitudReferenciada As Decimal
End Class

''' <summary>Orden que la central envia al sitio remoto.</summary>
Public Class OrdenInventarioRemotaDTO
    Public Property Uid As String = ""
    Public Property Tipo As String = ""
    Public Property TipoDocumentoCodigo As String = ""
    Public Property AlmacenId As Integer
    ''' <summary>
    ''' Starts as an empty list, not Nothing.
    ''' </summary>
    Public Property Lineas As New List(Of LineaOrdenRemotaDTO)
    Public Property Observaciones As String = ""
    Public Property Capturo As String = ""
End Class

''' <summary>
''' Foto de existencias para la captura remota. Por codigo porque los ids
''' de articulo no necesariamente son los mismos entre sitios.
''' </summary>
Public Class ExistenciaCapturaDTO
    Public Property Remota As Boolean
    Public Property Caja As String = ""
    Public Property AlCorte As Date?
    ''' <summary>
    ''' Keyed by article code, not id.
    ''' </summary>
    Public Property Existencias As New Dictionary(Of String, Decimal)
End Class

Public Class OrdenRemotaDTO
    Public Property Uid As String = ""
    Public Property Sitio As String = ""
    Public Property Tipo As String = ""
    Public Property Almacen As String = ""
    Public Property Resumen As String = ""
    Public Property Estado As String = ""
    ''' <summary>
    ''' Bracketed because Error is a Visual Basic keyword.
    ''' </summary>
    Public Property [Error] As String = ""
    Public Property CreadoEn As Date
    Public Property AplicadoEn As Date?

    ' Quien capturo del lado central, y el documento que el sitio creo
    ' para la orden, si ya lo creo.
    Public Property Capturo As String = ""
    ''' <summary>
    ''' Nothing until the site has created the document.
    ''' </summary>
    Public Property DocumentoRemotoId As Long?
End Class
