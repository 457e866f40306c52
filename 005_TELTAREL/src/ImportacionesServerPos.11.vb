' Declares plain data holders inside the module, with only auto-properties and no behavior of
' their own. The Private classes can be reached only from code in this module, including its other
' partial parts. The two Public DTO classes can also be used outside it. None of these types hold
' shared state or need any order of calls.
Imports Npgsql
Imports Serilog

Partial Public Module ImportacionesServerPos

    Private Class MovimientoDinero
        Public Property Clave As String
        Public Property Fecha As Date
        Public Property Tercero As String
        ''' <summary>
        ''' Decimal keeps money amounts in exact base-10 arithmetic, so sums of importes avoid
        ''' binary floating-point rounding.
        ''' </summary>
        Public Property Importe As Decimal
        Public Property Cancelado As Boolean
    End Class

    Private Class FamiliaDinero
        Public Property Clave As String
        Public Property Nombre As String
        Public Property EsDinero As Boolean
        Public Property EsEfectivo As Boolean
        Public Property FormaPago As String
        Public Property RutaConfirmada As Boolean
    End Class

    ''' <summary>
    ''' TipoTeltarel, ACredito, Serie and EsProveedor have the same names and types as the properties
    ''' of FamiliaDoc.
    ''' </summary>
    Private Class EncabezadoKepler
        Public Property Clave As String
        Public Property TipoTeltarel As String
        ''' <summary>
        ''' Folio is a 64-bit Long, so values beyond the Integer range fit.
        ''' </summary>
        Public Property Folio As Long
        Public Property Fecha As Date
        Public Property TerceroClave As String
        Public Property Total As Decimal
        Public Property Cancelado As Boolean
        Public Property ACredito As Boolean
        Public Property Serie As String
        Public Property EsProveedor As Boolean
        ''' <summary>
        ''' Like every Boolean property here, it is False until it is set.
        ''' </summary>
        Public Property SinPartidas As Boolean
    End Class

    Private Class PartidaKepler
        Public Property Clave As String
        Public Property Articulo As String
        Public Property Cantidad As Decimal
        Public Property Precio As Decimal
        Public Property Importe As Decimal
    End Class

    Private Class FamiliaDoc
        Public Property Tipo As String
        Public Property ACredito As Boolean
        Public Property Serie As String
        Public Property EsProveedor As Boolean
        Public Property SinInventario As Boolean
    End Class


    ''' <summary>
    ''' Public, unlike the classes above, so this type can be passed outside the module.
    ''' </summary>
    Public Class AlmacenExistenteDTO
        Public Property Id As Integer
        Public Property SucursalId As Integer
        Public Property Codigo As String
        Public Property Nombre As String
    End Class


    Public Class ListaPrecioExistenteDTO
        Public Property Id As Integer
        Public Property Codigo As String
        Public Property Nombre As String
        Public Property EsOficial As Boolean
        Public Property FilasPrecios As Integer
        Public Property FilasClientes As Integer
    End Class


End Module
