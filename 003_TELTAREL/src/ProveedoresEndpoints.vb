' Exposes HTTP routes for supplier lookups and edits, and for linking suppliers or clients to a
' sister company. Each route only forwards its parameters to ProveedoresPos, EmpresasHermanasPos
' or CodigosPos and wraps the result. Read routes answer without a permission check. Write routes
' first ask PermisosApi and return its denial unchanged. Writes that throw ArgumentException
' become a 400 carrying the exception message.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

Public Module ProveedoresEndpoints
    ''' <summary>
    ''' Registers every route on the given app; no route exists until this has been called.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)
        app.MapGet("/api/proveedores/{proveedorId}/detalle",
            Function(proveedorId As Integer) Results.Ok(DataTableJson.AJson(ProveedoresPos.ObtenerProveedorDetalle(proveedorId))))

        ' Proveedores filtrados por "rol". Si el rol no esta mapeado -> 400.
        app.MapGet("/api/proveedores/por-rol/para-combo",
            Function(rol As String, empresaId As Integer?) As IResult
                ' A Nothing column means the role is not mapped; a null role is shown as "(vacio)"
                ' in the 400 message.
                If ProveedoresPos.ColumnaRolProveedor(rol) Is Nothing Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Rol de proveedor desconocido: " & If(rol, "(vacio)")})
                End If
                ' Without empresaId in the query, GetValueOrDefault passes 0.
                Return Results.Ok(DataTableJson.AJson(ProveedoresPos.ObtenerProveedoresPorRolParaCombo(rol, empresaId.GetValueOrDefault())))
            End Function)

        app.MapPost("/api/proveedores/validar-rfc-duplicado",
            Function(req As ValidarRfcProveedorRequestDTO) Results.Ok(ProveedoresPos.ValidarRfcDuplicado(req.Rfc, req.IdExcluir, req.EmpresaId)))

        app.MapGet("/api/hermanas/opciones", Function() Results.Ok(EmpresasHermanasPos.OpcionesHermanas()))
        ' The same lookup serves suppliers and clients; only the table name passed in differs.
        app.MapGet("/api/proveedores/{id}/hermana", Function(id As Integer) Results.Ok(New StringResponseDTO With {.Valor = EmpresasHermanasPos.HermanaDe("cat_proveedores", id)}))
        app.MapGet("/api/clientes/{id}/hermana", Function(id As Integer) Results.Ok(New StringResponseDTO With {.Valor = EmpresasHermanasPos.HermanaDe("cat_clientes", id)}))
        app.MapPost("/api/proveedores/{id}/hermana",
            Function(id As Integer, req As EmpresasHermanasPos.OpcionHermanaDTO) As IResult
                ' Denegado returns Nothing when access is allowed. Otherwise it returns a ready
                ' response, so the check runs before anything is written.
                Dim denegado As IResult = PermisosApi.Denegado("posProveedores", "posCatalogoProveedores")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' A missing body is sent as an empty scheme. Only ArgumentException is turned
                    ' into a 400; any other exception propagates.
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = EmpresasHermanasPos.DeclararHermana("cat_proveedores", id, If(req?.Esquema, ""))})
                Catch ex As ArgumentException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
        app.MapPost("/api/clientes/{id}/hermana",
            Function(id As Integer, req As EmpresasHermanasPos.OpcionHermanaDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posClientes", "posCatalogoClientes")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = EmpresasHermanasPos.DeclararHermana("cat_clientes", id, If(req?.Esquema, ""))})
                Catch ex As ArgumentException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
        ' Actualiza los días de crédito de un proveedor (plazo / condiciones de pago).
        app.MapPost("/api/proveedores/{id}/plazo-credito",
            Function(id As Integer, req As PlazoCreditoProveedorDTO) As IResult
                Dim denegado As IResult = PermisosApi.Denegado("posProveedores", "posCatalogoProveedores")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' A missing body is saved as 0 days.
                    ProveedoresPos.ActualizarPlazoCredito(id, If(req Is Nothing, 0, req.Dias))
                    Return Results.Ok(New ResultadoSimpleDTO With {.Exito = True, .Mensaje = "Dias de credito actualizados."})
                Catch ex As ArgumentException
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Guarda el catalogo de un proveedor en un solo paso
        ' POST /api/proveedores/guardar  Body: ProveedorGuardarDTO
        app.MapPost("/api/proveedores/guardar",
            Function(dto As ProveedorGuardarDTO) As IResult
                ' Id 0 means a new supplier and uses the turn-aware check keyed on "COMPRAS"; Id
                ' 15 uses the plain check. A null dto makes the condition Nothing, which If treats
                ' as False, so it also takes the plain check.
                Dim denegado As IResult = If(dto?.Id = 0, PermisosApi.DenegadoSalvoTurno("COMPRAS", "posProveedores", "posCatalogoProveedores"), PermisosApi.Denegado("posProveedores", "posCatalogoProveedores"))
                If denegado IsNot Nothing Then Return denegado
                ' Item1 is the id and Item2 reports a duplicate code.
                Dim res = ProveedoresPos.GuardarProveedor(dto)
                ' Mensaje is filled only for a duplicate, with text from CodigosPos for that
                ' company and code.
                Return Results.Ok(New GuardarProveedorResponseDTO With {.Id = res.Item1, .Duplicado = res.Item2, .Codigo = dto.Codigo,
                                                         .Mensaje = If(res.Item2, CodigosPos.MensajeDuplicado("proveedores", dto.EmpresaId, dto.Codigo), Nothing)})
            End Function)
    End Sub
End Module

End Namespace
