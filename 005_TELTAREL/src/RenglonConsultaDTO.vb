Public Class RenglonConsultaDTO
    Public Property ArticuloId As Integer
    Public Property UnidadId As Integer?
    Public Property Observaciones As String
    Public Property Codigo As String
    Public Property Descripcion As String
    Public Property Cantidad As Decimal
    Public Property UnidadCodigo As String
    Public Property PrecioUnitario As Decimal
    Public Property DescuentoPct As Decimal
    Public Property ImpuestoTotal As Decimal
    Public Property TotalLinea As Decimal

    ''' <summary>Factor de conversión de la unidad capturada a la unidad base del artículo.</summary>
    Public Property FactorConversion As Decimal?

    ''' <summary>Código de la unidad base del artículo.</summary>
    Public Property UnidadBaseCodigo As String

    ''' <summary>Importe de descuento en pesos.</summary>
    Public Property DescuentoImporte As Decimal

    ''' <summary>Código del kit padre si este renglón fue explotado en la captura. Vacío para articulos independientes.</summary>
    Public Property KitCodigo As String = ""

    ''' <summary>Nombre de la promoción forzada que afecta este renglón, si aplica.</summary>
    Public Property PromocionNombre As String = ""

    ''' <summary>Indica si este renglón llegó jalado desde un documento origen por el botón Jalar.</summary>
    Public Property Jalado As Boolean

    ''' <summary>
    ''' Texto de equivalencia en unidad base para mostrar al lado del importe.
    ''' Solo tiene valor cuando el factor es mayor a uno.
    ''' </summary>
    Public ReadOnly Property EquivalenciaBase As String
        Get
            ' A missing factor or a factor of 1 or less gives no text. Example: Cantidad 2,
            ' factor 12, base PZA gives "x 12 = 24 PZA".
            If Not FactorConversion.HasValue OrElse FactorConversion.Value <= 1D Then Return ""
            If String.IsNullOrEmpty(UnidadBaseCodigo) Then Return ""

            ' ToString uses the current culture, so the decimal separator follows it.
            Return $"x {FactorConversion.Value.ToString("0.###")} = {(Cantidad * FactorConversion.Value).ToString("0.###")} {UnidadBaseCodigo}"
        End Get
    End Property

    Public ReadOnly Property CantidadBase As Decimal
        Get
            ' A missing, zero or negative factor falls back to the captured quantity.
            If Not FactorConversion.HasValue OrElse FactorConversion.Value <= 0D Then Return Cantidad
            Return Cantidad * FactorConversion.Value
        End Get
    End Property

    Public ReadOnly Property NetoPorUnidadBase As Decimal
        Get
            Dim unidades = CantidadBase
            ' Avoids division by zero when the base quantity is zero.
            If unidades = 0D Then Return 0D
            ' Net of tax per base unit, rounded to 4 places. Example: TotalLinea 116,
            ' ImpuestoTotal 16 and CantidadBase 24 give 4.1667.
            Return Math.Round((TotalLinea - ImpuestoTotal) / unidades, 4)
        End Get
    End Property

    Public ReadOnly Property TextoUnidadBase As String
        Get
            ' Uses the captured unit code when no base unit code is known.
            Dim codigoBase = If(String.IsNullOrEmpty(UnidadBaseCodigo), UnidadCodigo, UnidadBaseCodigo)
            Return $"{FormatoPos.CantidadPrecisa(CantidadBase)} {codigoBase} · {FormatoPos.MonedaConSigno(NetoPorUnidadBase)} / {codigoBase}"
        End Get
    End Property
End Class
