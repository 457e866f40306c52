Imports System.Globalization
Imports System.Text.Json.Nodes

''' <summary>
''' Utilidad compartida para leer valores escalares de una configuración guardada
''' como <c>JsonObject</c>. Consolida el patrón idéntico que se repetía en cada
''' panel de configuración (<c>TomarTexto</c> / <c>TomarNumero</c> / <c>TomarBool</c>).
''' </summary>
Friend NotInheritable Class JsonLeer

    ''' <summary>Devuelve la clave como texto; <paramref name="porDefecto"/> si falta o es inválida.</summary>
    Public Shared Function Texto(ByVal o As JsonObject, ByVal clave As String, Optional ByVal porDefecto As String = "") As String
        If o Is Nothing Then Return porDefecto
        Dim p = o(clave)
        If p Is Nothing Then Return porDefecto
        Try
            ' Unwrapping the JsonValue gives the plain text of a JSON string. Objects and arrays,
            ' or a value whose unwrap throws, fall through to ToString and yield their JSON text.
            If TypeOf p Is JsonValue Then Return p.GetValue(Of Object)().ToString()
        Catch
        End Try
        Return p.ToString()
    End Function

    ''' <summary>Devuelve la clave como número; <paramref name="porDefecto"/> si falta o no es parseable.</summary>
    Public Shared Function Numero(ByVal o As JsonObject, ByVal clave As String, ByVal porDefecto As Double) As Double
        If o Is Nothing Then Return porDefecto
        Dim p = o(clave)
        Dim v As Double
        ' NumberStyles.Any with the invariant culture accepts a comma as the thousands separator,
        ' so "1,234.5" reads as 1234.5. A JSON true or null gives the default.
        If p Is Nothing OrElse Not Double.TryParse(p.ToString(), NumberStyles.Any, CultureInfo.InvariantCulture, v) Then Return porDefecto
        Return v
    End Function

    ''' <summary>Devuelve la clave como booleano; <paramref name="porDefecto"/> si falta o no es parseable.</summary>
    Public Shared Function BoolDe(ByVal o As JsonObject, ByVal clave As String, ByVal porDefecto As Boolean) As Boolean
        If o Is Nothing Then Return porDefecto
        Dim p = o(clave)
        Dim v As Boolean
        ' Boolean.TryParse ignores case, so a JSON true or "False" parses, while 1, 0 or "yes"
        ' give the default.
        If p Is Nothing OrElse Not Boolean.TryParse(p.ToString(), v) Then Return porDefecto
        Return v
    End Function

End Class
