''' <summary>Resultado de una prueba de conexión a la base de datos del Checador.</summary>
Public Class ResultadoConexionChecadorDTO
    Public Property Exitoso As Boolean
    ''' <summary>
    ''' Holds the outcome text on both success and failure.
    ''' </summary>
    Public Property Mensaje As String = ""
End Class
