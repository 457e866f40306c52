''' <summary>
''' Carries the request and the result of the imported-sales cost correction, along with the data
''' for the schedule of collections and payments and its discard requests. The correction result
''' derives profit and profit percentage from its stored sale and cost totals.
''' </summary>
Public Class CorregirVentasImportadasRequestDTO
    Public Property Aplicar As Boolean
    ''' <summary>
    ''' Must reach five characters after trimming when Aplicar is set, or the correction throws.
    ''' </summary>
    Public Property Motivo As String = ""
    Public Property UsuarioId As Integer
    ''' <summary>
    ''' Not used on the path that applies without an authorization token.
    ''' </summary>
    Public Property Ficha As String
End Class

Public Class CorreccionVentasImportadasDTO
    Public Property Aplicado As Boolean
    ''' <summary>
    ''' Stays 0 when nothing was applied.
    ''' </summary>
    Public Property RecalculoId As Long
    Public Property LlaveFicha As String = ""
    Public Property Emparejados As Integer
    ''' <summary>
    ''' Counts only pairs whose cost or unit will change, whereas Emparejados counts all pairs.
    ''' </summary>
    Public Property Renglones As Integer
    Public Property UnidadCorregida As Integer
    Public Property SinEmparejar As Integer
    Public Property Articulos As Integer
    Public Property Venta As Decimal
    Public Property CostoAntes As Decimal
    Public Property CostoDespues As Decimal
    Public ReadOnly Property UtilidadAntes As Decimal
        Get
            Return Venta - CostoAntes
        End Get
    End Property
    Public ReadOnly Property UtilidadDespues As Decimal
        Get
            Return Venta - CostoDespues
        End Get
    End Property
    Public ReadOnly Property PorcentajeAntes As Decimal
        Get
            ' Zero sales return 0 instead of dividing by zero; sales of 1000 against a cost of 700
            ' give 30.00.
            If Venta = 0D Then Return 0D
            Return Math.Round(UtilidadAntes / Venta * 100D, 2)
        End Get
    End Property
    Public ReadOnly Property PorcentajeDespues As Decimal
        Get
            If Venta = 0D Then Return 0D
            Return Math.Round(UtilidadDespues / Venta * 100D, 2)
        End Get
    End Property
End Class

' Cronograma de cobros/pagos por vencer y por confirmar.
Public Class CronogramaItemDTO
    Public Property DocumentoId As Long
    Public Property Folio As String = ""
    Public Property Tipo As String = ""
    Public Property TerceroId As Integer
    Public Property Tercero As String = ""
    Public Property SucursalId As Integer
    Public Property Sucursal As String = ""
    Public Property Fecha As Date              ' fecha del documento
    Public Property Vencimiento As Date?       ' plazo o nulo si no hay
    Public Property Promesa As Date?           ' pactada por el cliente
    Public Property Efectiva As Date
    Public Property Total As Decimal
    Public Property Saldo As Decimal
    Public Property Nota As String = ""
    Public Property Descartado As Boolean      ' marcado "no cobrar"
End Class

Public Class DescartarRequestDTO
    Public Property DocumentoId As Long
    ''' <summary>
    ''' Defaults to True, so a request that omits it marks the document.
    ''' </summary>
    Public Property Descartar As Boolean = True
    Public Property Nota As String = ""
End Class

Public Class CronogramaDTO
    Public Property Modulo As String = "cxc"   ' "cxc" o "cxp"
    Public Property Desde As Date
    Public Property Hasta As Date
    ''' <summary>
    ''' Starts as an empty list rather than Nothing.
    ''' </summary>
    Public Property Items As New List(Of CronogramaItemDTO)
    Public Property Tope As Integer
End Class
