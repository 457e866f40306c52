''' <summary>Resumen de artículos sin venta (para el banner y accesos relacionados).</summary>
Public Class SinVentaResumenDTO
    ''' <summary>
    ''' Window length in days, read from the reorder point configuration; it is the same value used
    ''' as the query's history window.
    ''' </summary>
    Public Property DiasHistoria As Integer
    Public Property Total As Integer
    ''' <summary>Sin venta y sin existencia (candidatos a dar de baja).</summary>
    Public Property SinExistencia As Integer
    ''' <summary>Sin venta pero con existencia remanente (no se desactivan).</summary>
    Public Property ConRemanente As Integer
    ''' <summary>
    ''' Sum of the rounded stock times average cost of the items that still hold stock.
    ''' </summary>
    Public Property ValorRemanente As Decimal
End Class

''' <summary>Solicitud para dar de baja artículos sin venta y sin existencia.</summary>
Public Class DesactivarSinVentaRequestDTO
    ''' <summary>
    ''' Duplicates and ineligible ids are accepted here; the server filters them out.
    ''' </summary>
    Public Property Ids As List(Of Integer)
End Class
