' Declares data-only classes nested in the ClienteApi module: a ticket version record, a read-only
' document row for the cancellation simulator, and small holders for a count or a number of days.
' None of them carry logic, so callers fill and read each property directly.
Imports TELTAREL.Core.Modelos

Partial Public Module ClienteApi

    Partial Public Class VersionTicketCliente
        Public Property TamanoLetra As Decimal
        Public Property Cursiva As Boolean
        Public Property Motivo As String
        Public Property Usuario As String
        Public Property Fecha As DateTime
    End Class

    ''' <summary>
    ''' Documentos disponibles para simular cancelacion.
    ''' </summary>
    ''' <remarks>
    ''' Es un DTO de lectura para el modulo de simulacion de cancelaciones.
    ''' </remarks>
    Public Class DocumentoSimuladorCliente
        Public Property Id As Long
        Public Property Tipo As String
        Public Property Serie As String
        Public Property Folio As Long
        Public Property Fecha As DateTime
        Public Property Cliente As String
        Public Property Total As Decimal
    End Class

    ''' <summary>
    ''' Being Private, this count-plus-summary pair can only be used by code inside the ClienteApi
    ''' module, unlike its Public neighbours.
    ''' </summary>
    Private Class ResumenClasificacionGastoDTO
        Public Property Clasificados As Integer
        Public Property Resumen As String
    End Class

    Public Class DescarteCuarentenaDTO
        Public Property Descartados As Integer
    End Class

    ''' <summary>
    ''' Only a day count is carried, so no unit other than whole days can be expressed.
    ''' </summary>
    Public Class DiasCuarentenaDTO
        Public Property Dias As Integer
    End Class

End Module
