''' <summary>
''' Los documentos con saldo de una rejilla de caja (CobrosForm, PagoProveedorCajaForm) y cuales estan
''' elegidos. SaldoPendiente es lo que suman los elegidos; un importe va a los elegidos o, si no hay, a todos.
''' </summary>
Friend Class RenglonesConSaldo
    Inherits List(Of RenglonesConSaldo.Renglon)

    ''' <summary>Un documento con saldo y si esta elegido.</summary>
    Friend Class Renglon
        Public Documento As DocumentoAbiertoDTO
        Public Selec As Boolean
    End Class

    Public ReadOnly Property SaldoPendiente As Decimal
        Get
            Return Where(Function(r) r.Selec).Sum(Function(r) r.Documento.Saldo)
        End Get
    End Property

    ''' <summary>Los elegidos o, si no hay, todos, en el orden de la rejilla (del mas viejo al mas nuevo).</summary>
    Public Function Destino() As List(Of Renglon)
        Return If(Any(Function(r) r.Selec), Where(Function(r) r.Selec), Me).ToList()
    End Function

    ''' <summary>Reparte el importe entre los documentos del destino, cada uno hasta su saldo.</summary>
    Public Shared Function Repartir(destino As List(Of Renglon), importe As Decimal) As List(Of AplicacionDTO)
        Dim aplicaciones As New List(Of AplicacionDTO)
        Dim resta = importe
        For Each r In destino
            If resta <= 0D Then Exit For
            Dim parte = Math.Min(resta, r.Documento.Saldo)
            aplicaciones.Add(New AplicacionDTO With {.DocumentoId = r.Documento.DocumentoId, .Importe = parte})
            resta -= parte
        Next
        Return aplicaciones
    End Function
End Class
