' Declares request and response classes that hold only auto-properties and no behaviour, shaped to
' be bound from or serialized to JSON.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL

    Public Class NombreCortoRequestDTO
        Public Property NombreCorto As String
    End Class

    Public Class UnidadCodigoBarrasResponseDTO
        ''' <summary>
        ''' Nullable so a response can carry no unit id, while CantidadUnidadBase is still sent, as
        ''' 0 if never set.
        ''' </summary>
        Public Property UnidadId As Integer?
        Public Property CantidadUnidadBase As Decimal
    End Class

    Public Class AsignarIvaPorLineaRequestDTO
        ''' <summary>
        ''' A list left Nothing when the JSON omits it, so code reading it must handle a missing
        ''' value as well as an empty list.
        ''' </summary>
        Public Property LineaIds As List(Of Integer)
        Public Property ImpuestoId As Integer
        Public Property SoloSinIva As Boolean
    End Class

    Public Class FilasAfectadasResponseDTO
        Public Property Filas As Integer
    End Class

    Public Class AplicarImpuestosFamiliaRequestDTO
        Public Property SoloSinImpuesto As Boolean
    End Class

    Public Class GenerarNombresCortosRequestDTO
        Public Property SoloVacios As Boolean
    End Class

    Public Class NombresCortosResponseDTO
        ''' <summary>
        ''' Three separate counters, each an Integer that stays 0 when not assigned.
        ''' </summary>
        Public Property Escritos As Integer
        Public Property SinCambio As Integer
        Public Property Duplicados As Integer
    End Class

    Public Class ImpuestosFamiliaResponseDTO
        Public Property Iva As Integer
        Public Property Ieps As Integer
        Public Property Desactivados As Integer
        Public Property Reactivados As Integer
    End Class

    Public Class MotivoNoFacturableRequestDTO
        Public Property ArticuloIds As List(Of Integer)
        ''' <summary>
        ''' Nullable, so a request can leave either id unset and have that told apart from 0.
        ''' </summary>
        Public Property ClienteId As Integer?
        Public Property SucursalId As Integer?
    End Class

End Namespace
