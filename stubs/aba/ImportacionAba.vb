' STAND-IN for the ABA importer (ImportacionAba): the reader of another program's Access (.mdb)
' database, whose tables this repository does not describe, so it is not rebuilt here. It holds
' the members that the server (ImportacionAbaEndpoints) and the panel (ImportarAccessForm,
' --importar-aba modes) call: the helpers that need no ABA file work; every step that would read
' the ABA file stops with a NotSupportedException that the callers report as a failed run.
Imports System.IO

Namespace TELTAREL

Public Class AlmacenExistente
    Public Property Id As Integer
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
End Class

Public Class ListaPrecioExistente
    Public Property Id As Integer
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    Public Property FilasPrecios As Integer
    Public Property FilasClientes As Integer
End Class

Public Class ImportacionAba

    Public Class FilaAlmacen
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Property Existencias As Decimal
    End Class

    Public Class Analisis
        Public Property FilasAlmacen As New List(Of FilaAlmacen)
        Public Property AlmacenExistente As AlmacenExistente
        Public Property PideAlmacen As Boolean
        Public Property PideFusion As Boolean
        Public Property ListasHuerfanas As New List(Of ListaPrecioExistente)
        Public Property ListasVacias As New List(Of ListaPrecioExistente)
        Public Property CarpetaSql As String = ""
    End Class

    Public Class Decisiones
        Public Property AlmacenPrincipal As String
        Public Property Fusiones As New List(Of (Integer, Integer))
    End Class

    Private Const SinLector As String = "Este equipo no lee bases de ABA (Access): el importador de ABA no esta en esta instalacion."

    Public Property AlEscribir As Action(Of String)
    Public Property AlEstado As Action(Of String)
    Public ReadOnly Property CarpetaFotos As String
    Public ReadOnly Property DiferenciasUltimoCuadre As Integer
    Public ReadOnly Property DiferenciasUltimaCartera As Integer

    Public Sub New(panel As PanelApi, empresaId As Integer, archivo As String, nombre As String, carpetaFotos As String,
                   valorMinimo As Decimal, meses As Integer, unirEtiquetas As Boolean)
        Me.CarpetaFotos = If(carpetaFotos, "")
    End Sub

    Public Function Analizar() As Analisis
        Throw New NotSupportedException(SinLector)
    End Function

    Public Function Aplicar(analisis As Analisis, decisiones As Decisiones) As List(Of String)
        Throw New NotSupportedException(SinLector)
    End Function

    Public Function GuardarEjecucion(analisis As Analisis, errores As List(Of String)) As String
        Throw New NotSupportedException(SinLector)
    End Function

    Public Function CuadrarExistencias(aplicar As Boolean, ceroAusentes As Boolean, ejecucion As String) As String
        Throw New NotSupportedException(SinLector)
    End Function

    Public Function CuadrarSaldos(aplicar As Boolean, ejecucion As String) As String
        Throw New NotSupportedException(SinLector)
    End Function

    Public Function CargarSoloFotos() As String
        Throw New NotSupportedException(SinLector)
    End Function

    ''' <summary>Modos de linea de comandos del panel: avisan y terminan con codigo 2.</summary>
    Public Shared Function Linea(args As String()) As Integer
        Console.Error.WriteLine(SinLector)
        Return 2
    End Function

    Public Shared Function LineaExistencias(args As String()) As Integer
        Return Linea(args)
    End Function

    ''' <summary>Ej.: 0:00:12.3 -> "12.3 s", 0:03:05 -> "3 min 05 s", 1:02:00 -> "1 h 02 min".</summary>
    Public Shared Function Tiempo(t As TimeSpan) As String
        If t.TotalHours >= 1 Then Return $"{CInt(Math.Floor(t.TotalHours))} h {t.Minutes:00} min"
        If t.TotalMinutes >= 1 Then Return $"{CInt(Math.Floor(t.TotalMinutes))} min {t.Seconds:00} s"
        Return t.TotalSeconds.ToString("0.0", Globalization.CultureInfo.InvariantCulture) & " s"
    End Function

    ''' <summary>La carpeta dada si existe; si no, una carpeta Fotos junto al archivo; si no, "".</summary>
    Public Shared Function ResolverCarpetaFotos(archivo As String, carpeta As String) As String
        If Not String.IsNullOrWhiteSpace(carpeta) AndAlso Directory.Exists(carpeta) Then Return carpeta
        Dim dir = If(String.IsNullOrWhiteSpace(archivo), "", Path.GetDirectoryName(archivo))
        If String.IsNullOrEmpty(dir) OrElse Not Directory.Exists(dir) Then Return ""
        Dim fotos = Directory.GetDirectories(dir).FirstOrDefault(Function(d) String.Equals(Path.GetFileName(d), "Fotos", StringComparison.OrdinalIgnoreCase))
        Return If(fotos, "")
    End Function

    ''' <summary>Sin lector de ABA no hay lista vacia que sugerir.</summary>
    Public Shared Function SlotSugerido(codigo As String) As String
        Return Nothing
    End Function

    Public Shared Function TextoAdvertencias(analisis As Analisis) As String
        Return ""
    End Function

    ''' <summary>El almacen de ABA con mas existencias sustituye al de la base; ninguna fusion.</summary>
    Public Shared Function DecisionesSugeridas(analisis As Analisis) As Decisiones
        Dim principal = analisis?.FilasAlmacen?.OrderByDescending(Function(f) f.Existencias).FirstOrDefault()
        Return New Decisiones With {.AlmacenPrincipal = principal?.Codigo}
    End Function

End Class
End Namespace
