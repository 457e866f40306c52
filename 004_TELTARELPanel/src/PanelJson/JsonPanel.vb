Option Strict On
Imports System.Text.Json

Namespace PanelJson
    ''' <summary>
    ''' Lectura defensiva de las respuestas JSON del servidor para el Panel. Evita repetir en
    ''' cada comando los mismos ayudantes de texto/entero y localizacion de propiedades.
    ''' </summary>
    Public Module JsonPanel
        ''' <summary>Obtiene una propiedad del objeto (sin distinguir mayusculas); nada si no existe.</summary>
        Public Function Prop(el As JsonElement, nombre As String) As JsonElement
            ' Non-objects and missing properties give a default element whose ValueKind is
            ' Undefined. Texto maps that to "" and Entero maps it to 0, so chained lookups need no
            ' null checks.
            If el.ValueKind <> JsonValueKind.Object Then Return Nothing
            For Each p As JsonProperty In el.EnumerateObject()
                ' If names differ only by case, the first matching property wins.
                If String.Equals(p.Name, nombre, StringComparison.OrdinalIgnoreCase) Then Return p.Value
            Next
            Return Nothing
        End Function

        Public Function Texto(el As JsonElement) As String
            Select Case el.ValueKind
                Case JsonValueKind.String : Return el.GetString()
                Case JsonValueKind.Null, JsonValueKind.Undefined : Return ""
                ' Numbers, booleans and nested values come back as raw JSON text, for example 42
                ' as "42" and true as "true".
                Case Else : Return el.GetRawText()
            End Select
        End Function

        Public Function Entero(el As JsonElement) As Integer
            Dim v As Integer
            ' A failed parse leaves v at 0, so null, "abc", true or 3.5 all read as 0.
            Integer.TryParse(Texto(el), v)
            Return v
        End Function

        ''' <summary>Deja el texto en un renglon para imprimirlo sin romper la consola.</summary>
        Public Function EnUnRenglon(texto As String) As String
            Return If(texto, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        End Function

        ''' <summary>Dada una tabla serializada (columnas/filas), devuelve un mapa codigo -> id, filtrando por empresa.</summary>
        Public Function IdsPorCodigo(tabla As JsonElement, empresaId As Integer) As Dictionary(Of String, Integer)
            Dim resultado As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim columnas As List(Of JsonElement) = Prop(tabla, "columnas").EnumerateArray().ToList()
            ' Column names are matched case-insensitively. A missing column gives index -1.
            Dim idIdx As Integer = columnas.FindIndex(Function(c) Texto(Prop(c, "nombre")).ToLowerInvariant() = "id")
            Dim codIdx As Integer = columnas.FindIndex(Function(c) Texto(Prop(c, "nombre")).ToLowerInvariant() = "codigo")
            Dim empIdx As Integer = columnas.FindIndex(Function(c) Texto(Prop(c, "nombre")).ToLowerInvariant() = "empresa_id")
            If idIdx < 0 OrElse codIdx < 0 Then Return resultado
            For Each fila As JsonElement In Prop(tabla, "filas").EnumerateArray()
                Dim celdas As List(Of JsonElement) = fila.EnumerateArray().ToList()
                ' Company filtering only applies when the table has an empresa_id column.
                ' Otherwise every row is kept.
                If empIdx >= 0 AndAlso Entero(celdas(empIdx)) <> empresaId Then Continue For
                Dim codigo As String = Texto(celdas(codIdx)).Trim()
                If codigo = "" Then Continue For
                ' A later row with the same code, ignoring case, overwrites the earlier id.
                resultado(codigo) = Entero(celdas(idIdx))
            Next
            Return resultado
        End Function
    End Module
End Namespace
