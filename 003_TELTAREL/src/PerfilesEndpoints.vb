' Registers the minimal-API routes for maintaining profiles and for per-user permission overrides.
' Each handler first checks a session permission: "sisPerfiles" for profiles and "permisos" for
' user permissions. If the check fails, the handler returns a fixed 403 JSON message. The two save
' routes then ask NivelSistemaPos for a refusal reason before calling PerfilesPos, and a failed
' save becomes a 400 carrying the exception message. The read routes turn the DataTable from
' PerfilesPos into JSON through DataTableJson.AJson.
Option Strict On
Option Explicit On

Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

Public Module PerfilesEndpoints

  ' Razones fijas para el rechazo por permiso insuficiente
  Private Function SinPermisoPerfiles() As IResult
    ' All three profile routes share this 403 body, so the rejection message stays the same
    ' everywhere.
    Return Results.Json(New ErrorResponseDTO With {.Mensaje = "No tienes permiso para administrar perfiles."}, statusCode:=403)
  End Function

  Private Function SinPermisoPermisos() As IResult
    Return Results.Json(New ErrorResponseDTO With {.Mensaje = "No tienes permiso para administrar permisos de usuario."}, statusCode:=403)
  End Function

  Public Sub Mapear(app As WebApplication)

    ' --- PERFILES (mantenimiento, permiso sistema "sisPerfiles") ---

    ' 1. GET /api/perfiles — catálogo maestro de perfiles    ====
    app.MapGet("/api/perfiles",
      Function() As IResult
        ' The permission check runs before any data access, so an unauthorised caller never
        ' reaches PerfilesPos.
        If Not Sesion.TienePermiso("sisPerfiles") Then Return SinPermisoPerfiles()
        ' There is no Try here, so an exception from the query is not turned into a 400 like the
        ' save routes do.
        Return Results.Ok(DataTableJson.AJson(PerfilesPos.ObtenerPerfiles()))
      End Function)


    ' 2. GET /api/perfiles/{perfilId}/formularios — formularios que contiene un perfil con sus permisos    ====
    app.MapGet("/api/perfiles/{perfilId}/formularios",
      Function(perfilId As Integer) As IResult
        If Not Sesion.TienePermiso("sisPerfiles") Then Return SinPermisoPerfiles()
        Return Results.Ok(DataTableJson.AJson(PerfilesPos.ObtenerFormulariosDePerfil(perfilId)))
      End Function)


    ' 3. POST /api/perfiles/guardar — crear o actualizar un perfil    ====
    app.MapPost("/api/perfiles/guardar",
      Function(req As GuardarPerfilRequestDTO) As IResult
        If Not Sesion.TienePermiso("sisPerfiles") Then Return SinPermisoPerfiles()
        ' A Nothing result means the save may go ahead; any other string is sent back word for
        ' word as the 403 message.
        Dim motivo As String = NivelSistemaPos.MotivoParaNoGuardarPerfil(req.Id, req.EsAdministrador, req.Permisos)
        If motivo IsNot Nothing Then Return Results.Json(New ErrorResponseDTO With {.Mensaje = motivo}, statusCode:=403)
        ' The level check sits outside the Try, so a refusal stays a 403 and only failures of the
        ' save itself become 400.
        Try
          Dim resultado = PerfilesPos.GuardarPerfil(req.Id, req.Codigo, req.Descripcion, req.PantallaInicio, req.EsAdministrador, req.Activo, req.Permisos)
          ' GuardarPerfil returns a pair: Item1 is the profile Id and Item2 the duplicate flag. A
          ' duplicate still comes back as 200, and the client must read Duplicado to see it.
          Return Results.Ok(New GuardarPerfilResponseDTO With {.Id = resultado.Item1, .Duplicado = resultado.Item2})
        Catch ex As Exception
          ' Any exception's message goes to the client as the 400 body.
          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
        End Try
      End Function)


    ' --- PERMISOS DE USUARIO (asignación por cuenta, permiso sistema "permisos") ---

    ' 4. GET /api/permisos/usuario/{usuarioId} — permisos efectivos vigentes de una cuenta
    app.MapGet("/api/permisos/usuario/{usuarioId}",
      Function(usuarioId As Integer) As IResult
        If Not Sesion.TienePermiso("permisos") Then Return SinPermisoPermisos()
        Return Results.Ok(DataTableJson.AJson(PerfilesPos.ObtenerPermisosDeUsuario(usuarioId)))
      End Function)


    ' 5. POST /api/permisos/usuario/guardar — guardar overrides por usuario
    app.MapPost("/api/permisos/usuario/guardar",
      Function(req As GuardarPermisosUsuarioRequestDTO) As IResult
        If Not Sesion.TienePermiso("permisos") Then Return SinPermisoPermisos()
        ' This is the same guard as the profile save, but here it checks the target account's Id
        ' against the requested overrides.
        Dim motivo As String = NivelSistemaPos.MotivoParaNoGuardarPermisosUsuario(req.UsuarioId, req.Permisos)
        If motivo IsNot Nothing Then Return Results.Json(New ErrorResponseDTO With {.Mensaje = motivo}, statusCode:=403)
        Try
          PerfilesPos.GuardarPermisosUsuario(req.UsuarioId, req.Permisos)
          ' On success the route returns a 200 with an empty body, since there is nothing to
          ' report.
          Return Results.Ok()
        Catch ex As Exception
          Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
        End Try
      End Function)

  End Sub

End Module

' --- DTOs de perfiles y permisos de usuario ---

Public Class GuardarPerfilRequestDTO
  Public Property Id As Integer
  Public Property Codigo As String
  Public Property Descripcion As String
  Public Property PantallaInicio As String
  Public Property EsAdministrador As Boolean
  Public Property Activo As Boolean
  ''' <summary>
  ''' The same list is passed unchanged to both the level check and GuardarPerfil.
  ''' </summary>
  Public Property Permisos As List(Of PermisoFormularioInfo)
End Class

Public Class GuardarPerfilResponseDTO
  Public Property Id As Integer
  Public Property Duplicado As Boolean
End Class

Public Class GuardarPermisosUsuarioRequestDTO
  Public Property UsuarioId As Integer
  ''' <summary>
  ''' The overrides are passed as given to both NivelSistemaPos and PerfilesPos.
  ''' </summary>
  Public Property Permisos As List(Of PermisoFormularioInfo)
End Class

End Namespace
