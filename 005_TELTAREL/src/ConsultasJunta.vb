''' <summary>
''' Defines a query filter and the row shapes that results are returned in: suppliers, branches,
''' documents, line items, payment-to-document applications and sales aggregates. FiltroJunta holds
''' multi-select key lists, an optional date range and free text. Clonar gives a copy whose lists
''' are independent of the original. AnoAnterior builds on Clonar to yield the same filter moved one
''' year back, leaving the source filter untouched. The DTO classes carry no logic; string
''' properties start as empty strings rather than Nothing.
''' </summary>
Public Class FiltroJunta
    ''' <summary>
    ''' Every list starts empty instead of Nothing, so callers can Add to it or iterate it without a
    ''' null check.
    ''' </summary>
    Public Property Proveedores As List(Of String) = New List(Of String)()
    Public Property Clientes As List(Of String) = New List(Of String)()
    Public Property Articulos As List(Of String) = New List(Of String)()
    Public Property Sucursales As List(Of String) = New List(Of String)()
    Public Property Desde As Date?
    Public Property Hasta As Date?
    Public Property Texto As String = ""

    ''' <summary>
    ''' ToList builds a new list per property, so adding to or removing from the clone's lists never
    ''' alters this filter; the strings inside are shared, which is harmless since String is
    ''' immutable.
    ''' </summary>
    Public Function Clonar() As FiltroJunta
        Return New FiltroJunta With {
            .Proveedores = Proveedores.ToList(),
            .Clientes = Clientes.ToList(),
            .Articulos = Articulos.ToList(),
            .Sucursales = Sucursales.ToList(),
            .Desde = Desde,
            .Hasta = Hasta,
            .Texto = Texto
        }
    End Function

    ''' <summary>
    ''' Each bound that has a value moves back one year; a missing bound stays missing, so an
    ''' open-ended range stays open-ended.
    ''' </summary>
    Public Function AnoAnterior() As FiltroJunta
        ' Working on a clone keeps this instance unchanged when the prior-year filter is built.
        Dim copia = Clonar()
        ' AddYears clamps leap days, e.g. 2024-02-29 becomes 2023-02-28, while 2024-03-01 to
        ' 2024-03-31 simply becomes 2023-03-01 to 2023-03-31.
        If copia.Desde.HasValue Then copia.Desde = copia.Desde.Value.AddYears(-1)
        If copia.Hasta.HasValue Then copia.Hasta = copia.Hasta.Value.AddYears(-1)
        Return copia
    End Function
End Class

Public Class ProveedorJuntaDTO
    Public Property Clave As String = ""
    Public Property Nombre As String = ""
    Public Property Rfc As String = ""
    Public Property Comprado As Decimal
    Public Property Documentos As Integer
    Public Property UltimaCompra As Date?
    Public Property ArticulosEnFicha As Integer
End Class

Public Class SucursalJuntaDTO
    Public Property Clave As String = ""
    Public Property Nombre As String = ""
End Class

Public Class DocumentoJuntaDTO
    Public Property Llave As String = ""
    Public Property Fecha As Date
    Public Property Familia As String = ""
    Public Property Documento As String = ""
    Public Property Folio As String = ""
    Public Property Sucursal As String = ""
    Public Property SucursalClave As String = ""
    Public Property Nombre As String = ""
    Public Property Importe As Decimal
    Public Property Saldo As Decimal
    Public Property Estatus As String = ""
    Public Property Concepto As String = ""
End Class

Public Class PartidaJuntaDTO
    Public Property Llave As String = ""
    Public Property Fecha As Date
    Public Property Familia As String = ""
    Public Property Documento As String = ""
    Public Property Folio As String = ""
    Public Property Sucursal As String = ""
    Public Property Nombre As String = ""
    Public Property Articulo As String = ""
    Public Property Descripcion As String = ""
    Public Property Unidad As String = ""
    Public Property Cantidad As Decimal
    Public Property Precio As Decimal
    Public Property Importe As Decimal
    ''' <summary>
    ''' Kg and Bultos are nullable here, unlike the non-nullable Decimals on VentaJuntaDTO, so a
    ''' line can carry no weight or package count at all.
    ''' </summary>
    Public Property Kg As Decimal?
    Public Property Bultos As Decimal?
End Class

Public Class AplicacionJuntaDTO
    Public Property PagoLlave As String = ""
    Public Property PagoFecha As Date
    Public Property PagoDocumento As String = ""
    Public Property PagoFolio As String = ""
    Public Property PagoImporte As Decimal
    Public Property Sucursal As String = ""
    Public Property DestinoLlave As String = ""
    ''' <summary>
    ''' DestinoFecha and Dias are nullable, so an application row can have no destination date and
    ''' no day count.
    ''' </summary>
    Public Property DestinoFecha As Date?
    Public Property DestinoFamilia As String = ""
    Public Property DestinoDocumento As String = ""
    Public Property DestinoFolio As String = ""
    Public Property DestinoImporte As Decimal
    Public Property Aplicado As Decimal
    Public Property Dias As Integer?
End Class

Public Class VentaJuntaDTO
    Public Property Periodo As String = ""
    Public Property Canal As String = ""
    Public Property Presentacion As String = ""
    Public Property Sucursal As String = ""
    Public Property Articulo As String = ""
    Public Property Descripcion As String = ""
    Public Property Cliente As String = ""
    Public Property ClienteNombre As String = ""
    Public Property Renglones As Integer
    Public Property Cantidad As Decimal
    Public Property Kg As Decimal
    Public Property Bultos As Decimal
    Public Property Importe As Decimal
    Public Property Costo As Decimal
End Class
