''' <summary>Lo que una caja que vende sin servidor se lleva: catalogo, precios, impuestos,
''' listas, redondeo, impresora y formato del ticket. Version es la huella del contenido.</summary>
Public Class PaqueteContingenciaDTO
    ''' <summary>
    ''' Version stays empty until the package is built, like every other string property here; the
    ''' lists, dictionaries and nested objects have no initializer and stay Nothing until filled.
    ''' </summary>
    Public Property Version As String = ""
    Public Property Generado As Date
    Public Property EmpresaId As Integer
    Public Property SucursalId As Integer
    Public Property CajaId As Integer
    Public Property AlmacenId As Integer
    Public Property OcultaSinExistencia As Boolean
    ''' <summary>
    ''' The nested settings objects are not created with the package, so a reader must allow for
    ''' them being Nothing.
    ''' </summary>
    Public Property Impresora As ImpresoraContingenciaDTO
    Public Property Familias As List(Of FamiliaContingenciaDTO)
    Public Property Listas As List(Of ListaContingenciaDTO)
    Public Property Redondeo As RedondeoTicketPos.ConfiguracionDTO
    Public Property Impuestos As List(Of ImpuestoContingenciaDTO)
    Public Property Ticket As TicketContingenciaDTO
    Public Property Articulos As List(Of ArticuloContingenciaDTO)
    ''' <summary>Pares {codigo de barras, articulo id}.</summary>
    Public Property Codigos As List(Of Object())
End Class

''' <summary>
''' Only one printer is carried, with its protocol, address and width as plain values.
''' </summary>
Public Class ImpresoraContingenciaDTO
    Public Property Protocolo As String = ""
    Public Property Direccion As String = ""
    Public Property Ancho As Integer
End Class

Public Class FamiliaContingenciaDTO
    Public Property Id As Integer
    Public Property Descripcion As String = ""
    ''' <summary>
    ''' Images are carried only by their hash, not their bytes.
    ''' </summary>
    Public Property ImagenHash As String = ""
End Class

Public Class ListaContingenciaDTO
    Public Property Id As Integer
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    Public Property EsDefault As Boolean
End Class

Public Class ImpuestoContingenciaDTO
    Public Property Id As Integer
    Public Property Tipo As String = ""
    Public Property TipoFactor As String = ""
    Public Property Valor As Decimal
End Class

Public Class TicketContingenciaDTO
    Public Property Cuerpo As String = ""
    Public Property Ancho As Integer
    Public Property Negrita As Boolean
    Public Property Escala As Decimal
    Public Property Fuente As String = ""
    Public Property Tamano As Decimal
    Public Property Cursiva As Boolean
    Public Property Decimales As Integer
    ''' <summary>
    ''' Campos holds text keyed by text; nothing in this class limits which keys it holds.
    ''' </summary>
    Public Property Campos As Dictionary(Of String, String)
    ''' <summary>Nombre de cada tipo de documento que se vende sin servidor, por su codigo ({tipo}).</summary>
    Public Property Tipos As Dictionary(Of String, String)
End Class

Public Class ArticuloContingenciaDTO
    Public Property Id As Integer
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    Public Property NombreCorto As String = ""
    Public Property CodigoBarras As String = ""
    Public Property LineaId As Integer
    Public Property ImagenHash As String = ""
    Public Property Tipo As String = ""
    Public Property UnidadBaseId As Integer
    Public Property UnidadBaseCodigo As String = ""
    Public Property UnidadAltId As Integer
    Public Property UnidadAltCodigo As String = ""
    ''' <summary>
    ''' Factor is a Decimal, so fractional ratios between the two units can be carried.
    ''' </summary>
    Public Property Factor As Decimal
    Public Property RequiereBascula As Boolean
    Public Property PermiteFraccion As Boolean
    Public Property VentaMinima As Decimal
    Public Property Existencia As Decimal
    ''' <summary>
    ''' Presentaciones is carried as a count only; the presentations themselves are not in the
    ''' package.
    ''' </summary>
    Public Property Presentaciones As Integer
    ''' <summary>
    ''' The array holds nullable ids, so any slot may be Nothing and must be checked before use.
    ''' </summary>
    Public Property ImpuestoIds As Integer?()
    ''' <summary>Por lista de precios, sus tramos de precio.</summary>
    Public Property Precios As Dictionary(Of Integer, List(Of Object()))
End Class
