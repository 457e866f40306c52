''' <summary>Se lanza desde la capa de datos cuando un renglon pesable
''' excede la tolerancia permitida del +/- 15% respecto al factor
''' nominal.</summary>
Public Class ToleranciaFactorExcedidaException
    Inherits Exception

    ''' <summary>Identificador del articulo cuya validacion fallo.</summary>
    Public ReadOnly Property ArticuloId As Integer

    ''' <summary>Factor nominal esperado.</summary>
    Public ReadOnly Property FactorNominal As Decimal

    ''' <summary>Factor realmente calculado a partir del peso capturado.</summary>
    Public ReadOnly Property FactorRecibido As Decimal

    ''' <summary>Bultos capturados en el renglon.</summary>
    Public ReadOnly Property Bultos As Decimal

    ''' <summary>Peso real capturado (kg).</summary>
    Public ReadOnly Property PesoReal As Decimal

    Public Sub New(articuloId As Integer,
                   factorNominal As Decimal,
                   factorRecibido As Decimal,
                   bultos As Decimal,
                   pesoReal As Decimal)
        ' Worked example: 120 kg over 10 bultos gives factor 12.0000, which against a nominal
        ' 10.0000 is a 20% deviation, beyond the 15% shown here.
        MyBase.New("El peso real (" & pesoReal.ToString("N3") &
                   " / " & bultos.ToString("N2") &
                   " bultos = factor " & factorRecibido.ToString("N4") &
                   ") se desvia mas de " & PorcentajeTolerancia.ToString("N0") &
                   "% del factor nominal (" & factorNominal.ToString("N4") &
                   "). Verifica el peso o autoriza el ajuste.")
        Me.ArticuloId = articuloId
        Me.FactorNominal = factorNominal
        Me.FactorRecibido = factorRecibido
        Me.Bultos = bultos
        Me.PesoReal = pesoReal
    End Sub

    ''' <summary>Porcentaje de tolerancia que permite este
    ''' guardado: 15.</summary>
    Public Shared ReadOnly Property PorcentajeTolerancia As Decimal
        Get
            ' This is Shared so the constructor can read it inside MyBase.New, where instance
            ' members are not yet usable. No comparison happens in this class, so it only affects
            ' the message.
            Return 15.00D
        End Get
    End Property
End Class
