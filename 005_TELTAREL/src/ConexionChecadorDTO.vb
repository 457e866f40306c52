''' <summary>Datos de conexión a MySQL para leer la base del Checador de Huellas.</summary>
Public Class ConexionChecadorDTO
    ''' <summary>
    ''' Defaults aim at a local MySQL on its standard port 3306; callers override every field.
    ''' </summary>
    Public Property Server As String = "localhost"
    Public Property Puerto As Integer = 3306
    Public Property Usuario As String = "root"
    Public Property Password As String = ""
    Public Property BaseDatos As String = "checador"
End Class
