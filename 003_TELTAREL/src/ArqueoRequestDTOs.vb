Namespace TELTAREL

    ' ============================================================================
    ' DTOs REQUEST: Operaciones de Arqueo y Ajuste de Caja/Tesoreria
    ' ============================================================================

    ' --- ArqueoCaja: efectivo contado en la caja ---

    Public Class ArqueoCajaRequestDTO
        Public Property CajaSesionId As Long
        Public Property UsuarioId As Integer
        Public Property EfectivoContado As Decimal  ' Efectivo contado
        Public Property Observaciones As String
        ''' <summary>
        ''' This is a per-denomination breakdown of the physical count, and nothing here requires it
        ''' to be present.
        ''' </summary>
        Public Property Denominaciones As List(Of DenominacionConteoDTO)  ' Cuenta fisica por valor
        Public Property Ficha As String
    End Class

    ' --- ArqueoTesoreria: Saldo del repositorio ---

    Public Class ArqueoTesoreriaRequestDTO
        Public Property RepositorioId As Integer
        Public Property UsuarioId As Integer
        Public Property SaldoContado As Decimal
        Public Property Observaciones As String
        ''' <summary>
        ''' The same breakdown applies to the repository count and is likewise optional.
        ''' </summary>
        Public Property Denominaciones As List(Of DenominacionConteoDTO)  ' Cuenta fisica por valor
        Public Property Ficha As String
    End Class

    ' --- Ajuste de un arqueo ---

    Public Class AjusteArqueoRequestDTO
        Public Property ArqueoId As Long
        Public Property UsuarioId As Integer
        ''' <summary>
        ''' The type is nullable, so a request may omit the counterpart ledger account.
        ''' </summary>
        Public Property CuentaContableContraparteId As Integer?
        Public Property Ficha As String
    End Class

End Namespace
