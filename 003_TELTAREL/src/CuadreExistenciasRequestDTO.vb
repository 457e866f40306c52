' Request carrying existence snapshot rows with the Aplicar and CeroAusentes flags and a
' CorridaId.
Imports System.Collections.Generic

Namespace TELTAREL
    Public Class CuadreExistenciasRequestDTO
        ''' <summary>
        ''' Starts as an empty list, so it is not Nothing unless reassigned.
        ''' </summary>
        Public Property Filas As New List(Of CuadreExistenciasAbaPos.FilaFotoExistenciaDTO)
        Public Property Aplicar As Boolean
        Public Property CeroAusentes As Boolean = True
        Public Property CorridaId As String = ""
    End Class
End Namespace
