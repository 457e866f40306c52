' Registers the folio-series HTTP routes on a minimal-API WebApplication and declares DTOs for
' format preview and format detail. Most handlers first call PermisosApi.Denegado and return its
' result at once when it is not Nothing; otherwise they delegate to FoliosPos. Grid and report
' results go through DataTableJson.AJson before being sent as 200 OK.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports TELTAREL

Namespace TELTAREL
Public Module FoliosEndpoints
    ''' <summary>
    ''' Only registers routes, so it must run on the app before it starts serving requests.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        app.MapGet("/api/folios/grid",
            Function(filtroTexto As String) As IResult
                Dim denegado = PermisosApi.Denegado("posFolios")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(DataTableJson.AJson(FoliosPos.ObtenerGrid(filtroTexto)))
            End Function)

        app.MapGet("/api/folios/reporte",
            Function(empresaId As Integer?, sucursalId As Integer?, moduloCodigo As String,
                     tipoDocumentoId As Integer?, soloActivas As Boolean?) As IResult
                Dim denegado = PermisosApi.Denegado("posReporteFolios", "posFolios")
                If denegado IsNot Nothing Then Return denegado
                ' A request without soloActivas binds Nothing, which GetValueOrDefault turns into
                ' False before it reaches ObtenerReporte.
                Return Results.Ok(DataTableJson.AJson(FoliosPos.ObtenerReporte(empresaId, sucursalId, moduloCodigo, tipoDocumentoId, soloActivas.GetValueOrDefault())))
            End Function)

        app.MapGet("/api/folios/serie-existente",
            Function(sucursalId As Integer, tipoDocumentoId As Integer, serie As String) As IResult
                Return Results.Ok(FoliosPos.BuscarSerieExistente(sucursalId, tipoDocumentoId, serie))
            End Function)

        app.MapPost("/api/folios/guardar",
            Function(dto As SerieFolioGuardarDTO) As IResult
                Dim denegado = PermisosApi.Denegado("posFolios")
                If denegado IsNot Nothing Then Return denegado
                Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = FoliosPos.GuardarSerieFolio(dto)})
            End Function)

        app.MapPost("/api/folios/{id}/marcar-activa",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("posFolios")
                If denegado IsNot Nothing Then Return denegado
                Try
                    FoliosPos.MarcarSerieActiva(id)
                    ' CObj gives the bare Nothing a type, so the call binds to the value-taking Ok
                    ' overload.
                    Return Results.Ok(CObj(Nothing))
                Catch ex As Exception
                    ' Any exception from MarcarSerieActiva becomes a 400 that carries only its
                    ' message.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module

Public Class VistaPreviaFormatoRequestDTO
    Public Property DocumentoId As Long
    Public Property Xml As String
    Public Property Clave As String
    ''' <summary>
    ''' A JsonElement keeps the template as raw JSON instead of a typed object.
    ''' </summary>
    Public Property Plantilla As System.Text.Json.JsonElement
End Class

Public Class FormatoDetalleDTO
    ''' <summary>
    ''' The "" defaults mean that string fields left unset serialize as empty strings rather than
    ''' null.
    ''' </summary>
    Public Property Codigo As String = ""
    Public Property Familia As String = ""
    Public Property FamiliaNombre As String = ""
    Public Property Nombre As String = ""
    Public Property Origen As String = ""
    Public Property TieneFabrica As Boolean
    Public Property VersionFabrica As Integer
    Public Property FabricaMasNueva As Boolean
    Public Property GuardadoPor As String = ""
    Public Property GuardadoEl As String = ""
    Public Property Definicion As String = ""
End Class
End Namespace
