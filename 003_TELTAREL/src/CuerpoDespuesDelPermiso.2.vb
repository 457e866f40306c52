Imports System.Text.Json

Namespace TELTAREL
''' <summary>
''' Lee el cuerpo JSON de una petición una vez validado el permiso.
''' </summary>
Friend Module CuerpoDespuesDelPermiso
    ''' <summary>Opciones web: camelCase.</summary>
    Private ReadOnly Opciones As New JsonSerializerOptions(JsonSerializerDefaults.Web)

    ''' <summary>
    ''' Deserializa el JsonElement crudo del cuerpo. Tolera cuerpo vacío y
    ''' JSON que no se puede parsear: en ambos casos devuelve Nothing.
    ''' </summary>
    Public Function Leer(Of T As Class)(cuerpo As JsonElement) As T
        Try
            ' Undefined means no body was sent; Null is a literal null. Both give Nothing.
            If cuerpo.ValueKind = JsonValueKind.Undefined OrElse cuerpo.ValueKind = JsonValueKind.Null Then Return Nothing
            Return JsonSerializer.Deserialize(Of T)(cuerpo.GetRawText(), Opciones)
        Catch ex As JsonException
            Return Nothing
        End Try
    End Function
End Module
End Namespace
