Imports System.Text.Json

Namespace TELTAREL
Friend Module CuerpoDespuesDelPermiso

    ''' <summary>
    ''' The web defaults use camelCase names and match property names without regard to case.
    ''' </summary>
    Private ReadOnly Opciones As New JsonSerializerOptions(JsonSerializerDefaults.Web)

    ''' <summary>Lee un DTO de un JsonElement sin disparar el binding del body (evita forzar 415 cuando falta el permiso).</summary>
    Public Function Leer(Of T As Class)(cuerpo As JsonElement) As T
        Try
            If cuerpo.ValueKind = JsonValueKind.Undefined OrElse cuerpo.ValueKind = JsonValueKind.Null Then Return Nothing
            Return JsonSerializer.Deserialize(Of T)(cuerpo.GetRawText(), Opciones)
        Catch ex As JsonException
            Return Nothing
        End Try
    End Function

End Module
End Namespace
