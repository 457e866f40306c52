' Maps the user administration endpoints, each of which first checks
' Sesion.TienePermiso("frmUsuarios") and answers 403 through SinPermisoUsuarios when it fails.
' Saving adds a second gate, NivelSistemaPos.MotivoParaNoGuardarUsuario, before
' UsuariosPos.GuardarUsuario runs.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports TELTAREL

Namespace TELTAREL

''' <summary>
''' Wraps the hidden-user count so the response is a JSON object rather than a bare number.
''' </summary>
Public Class UsuariosOcultosDTO
    Public Property Total As Integer
End Class

''' <summary>
''' Endpoints de administración de usuarios: el grid de usuarios, la
''' disponibilidad de usuarios ocultos que da la licencia, los empleados
''' ligables al crear un usuario, y su acceso por sucursal y por almacén.
''' </summary>
Public Module UsuariosAdminEndpoints
    Private Function SinPermisoUsuarios() As IResult
        ' Results.Json with an explicit 403 puts the message in the body, which Results.Forbid
        ' would not do.
        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "No tienes permiso para administrar usuarios."}, statusCode:=StatusCodes.Status403Forbidden)
    End Function

    Public Sub Mapear(app As WebApplication)
        app.MapGet("/api/usuarios-admin/grid",
            Function() As IResult
                If Not Sesion.TienePermiso("frmUsuarios") Then Return SinPermisoUsuarios()
                Return Results.Ok(DataTableJson.AJson(UsuariosPos.ObtenerGrid()))
            End Function)

        app.MapGet("/api/usuarios-admin/ocultos-por-licencia",
            Function() As IResult
                If Not Sesion.TienePermiso("frmUsuarios") Then Return SinPermisoUsuarios()
                Return Results.Ok(New UsuariosOcultosDTO With {.Total = ModulosPorCategoria.ContarUsuariosOcultos()})
            End Function)

        app.MapGet("/api/usuarios-admin/empleados-ligables",
            Function() As IResult
                If Not Sesion.TienePermiso("frmUsuarios") Then Return SinPermisoUsuarios()
                Return Results.Ok(UsuariosPos.ObtenerEmpleadosParaUsuario())
            End Function)

        ' A non-numeric usuarioId matches this route but fails to bind to Integer, and minimal
        ' APIs answer that with 400.
        app.MapGet("/api/usuarios-admin/{usuarioId}/sucursales-roles",
            Function(usuarioId As Integer) As IResult
                If Not Sesion.TienePermiso("frmUsuarios") Then Return SinPermisoUsuarios()
                Return Results.Ok(UsuariosPos.ObtenerSucursalesConRol(usuarioId))
            End Function)

        app.MapGet("/api/usuarios-admin/{usuarioId}/almacenes-acceso",
            Function(usuarioId As Integer) As IResult
                If Not Sesion.TienePermiso("frmUsuarios") Then Return SinPermisoUsuarios()
                Return Results.Ok(UsuariosPos.ObtenerAlmacenesConAcceso(usuarioId))
            End Function)

        ' Guarda (alta o cambio) un usuario y sus datos asociados.
        app.MapPost("/api/usuarios-admin/guardar",
            Function(dto As UsuarioGuardarDTO) As IResult
                If Not Sesion.TienePermiso("frmUsuarios") Then Return SinPermisoUsuarios()
                ' Nothing means the save is allowed, and any other value is a reason returned as a
                ' 403 message. This call sits outside the Try, so an exception from it does not
                ' become a 400.
                Dim motivo = NivelSistemaPos.MotivoParaNoGuardarUsuario(dto.Id, dto.PerfilId)
                If motivo IsNot Nothing Then
                    Return Results.Json(New ErrorResponseDTO With {.Mensaje = motivo}, statusCode:=StatusCodes.Status403Forbidden)
                End If
                Try
                    Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = UsuariosPos.GuardarUsuario(dto)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
