''' <summary>
''' Data carriers for a physical stock count: each row holds system stock in base units and the
''' counted quantity in its capture unit, the request groups rows for one warehouse, and each result
''' reports one row's base-unit difference and movement.
''' </summary>
Public Class AjusteRenglonDTO
    Public Property ArticuloId As Integer
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    ''' <summary>Unidad de captura: base o alterna, con su equivalencia a base.</summary>
    Public Property UnidadId As Integer?
    Public Property Unidad As String = ""
    Public Property Equivalencia As Decimal = 1D
    Public Property ExistenciaSistema As Decimal
    Public Property ExistenciaReal As Decimal
End Class

Public Class AplicarAjusteRequestDTO
    Public Property AlmacenId As Integer
    Public Property Concepto As String = ""
    Public Property Renglones As New List(Of AjusteRenglonDTO)
End Class

Public Class AjusteResultadoDTO
    Public Property Codigo As String = ""
    Public Property Diferencia As Decimal
    ''' <summary>
    ''' Remains SIN_CAMBIO with DocumentoId 0 when the base difference is zero; Aplicar sets ENTRADA
    ''' or SALIDA otherwise.
    ''' </summary>
    Public Property Movimiento As String = "SIN_CAMBIO"
    Public Property DocumentoId As Long
End Class
