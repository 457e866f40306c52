' Adds a Permitido flag to CajeroPermitidoDTO, nested in the partial CajaPos module.
Option Explicit On
Imports Npgsql

Partial Public Module CajaPos

    Partial Public Class CajeroPermitidoDTO
        Public Property Permitido As Boolean
    End Class

End Module
