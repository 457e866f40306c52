''' <summary>
''' La asistencia de un empleado en un rango: sus dias tal como los da
''' /api/nomina/reportes/asistencia-empleado (Dia, Entrada, Checo, Retardo, Salida, Salio,
''' Observacion) y las cuentas que los reportes imprimen, sacadas de la Observacion de cada dia.
''' </summary>
Public Class AsistenciaDeEmpleado
    Public Property Numero As String = ""
    Public Property Nombre As String = ""
    Public Property Dias As DataTable

    Public ReadOnly Property Puntuales As Integer
        Get
            Return Contar("Puntual")
        End Get
    End Property

    Public ReadOnly Property Retardos As Integer
        Get
            Return Contar("Retardo")
        End Get
    End Property

    Public ReadOnly Property Faltas As Integer
        Get
            Return Contar("Falta")
        End Get
    End Property

    Private Function Contar(observacion As String) As Integer
        If Dias Is Nothing OrElse Not Dias.Columns.Contains("Observacion") Then Return 0
        Return Dias.AsEnumerable().Count(Function(r) String.Equals(Convert.ToString(r("Observacion")).Trim(), observacion, StringComparison.OrdinalIgnoreCase))
    End Function
End Class
