Imports Microsoft.AspNetCore.Builder

Namespace TELTAREL
''' <summary>
''' These routes give the browser its session context and the dashboard data. Every route requires a
''' logged-in user, and the inventory and overdue-balance routes also require a permission.
''' </summary>
Public Module TableroEndpoints

    ' El tablero del resumen (cifras globales, detalle del día y el reporte a
    ' detalle, con la utilidad al lado). Son datos DEL punto de venta, así que
    ' viven en el servidor, igual que las ventas. También aquí va el contexto de
    ' la página web —quién la abre, qué empresa es, con qué formatos—, porque el
    ' navegador necesita casi lo mismo.
    Public Sub Mapear(ByVal app As Microsoft.AspNetCore.Builder.WebApplication)

        ' Quién está abierta la página: el usuario, su pantalla de inicio, si es
        ' administrador y si puede vender; la empresa y la sucursal (el nombre,
        ' para el encabezado, y el ID, para pedir sus catálogos); el formato de
        ' números y fechas, y — mínimo — el estado vigente de la licencia. Eso se
        ' decide al inicio en la computadora, jamás en el navegador. El estado de
        ' la licencia permite a la página bloquear la venta de entrada (mostrando
        ' días restantes o el motivo) sin esperar al error de la red. El
        ' diagnóstico del equipo queda fuera (pesa); se pide a petición.
        app.MapGet("/api/sistema/contexto-web", Function() As Microsoft.AspNetCore.Http.IResult
                                                    ' An ID of 0 means nobody is logged in, so the
                                                    ' request gets 401 before any session data is read.
                                                    ' Every route in this module starts with the same
                                                    ' check.
                                                    If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                                                    Dim ctx As New ContextoWebDTO With {
                                                        .Usuario = Sesion.Actual.NombreUsuarioActual,
                                                        .Version = "3.760",
                                                        .EsAdministrador = Sesion.EsAdministradorPerfil,
                                                .PantallaInicio = If(String.IsNullOrWhiteSpace(Sesion.PantallaInicio), "PRINCIPAL", Sesion.PantallaInicio.ToUpperInvariant()),
                                                .PuedeVender = Sesion.TienePermiso("posVenta"),
                                                        .SucursalId = Sesion.SucursalPrincipalID}
                                                    ' Identidad: la empresa y la sucursal, para el encabezado y para qué
                                                    ' catálogos pedir y dónde guardar.
                                                    ' Si la base de datos no está disponible (el servidor hermano caído,
                                                    ' por ejemplo), se marca como no alcanzable para que la página lo
                                                    ' avise con claridad y no tenga que adivinarlo por una pantalla en
                                                    ' blanco o un error pelón.
                                                    Try
                                                        Dim id = SincronizacionPos.IdentidadDeLaInstalacion()
                                                        ctx.Empresa = id.Empresa
                                                        ctx.Sucursal = id.Sucursal
                                                    Catch
                                                        ' Any exception while reading the identity is taken
                                                        ' to mean the database can't be reached. Only this
                                                        ' step sets BdAlcanzable, and Empresa and Sucursal
                                                        ' stay unset.
                                                        ctx.BdAlcanzable = False
                                                    End Try
                                                    ' El formato de números y fechas que decide TELTAREL (lo que configuró el
                                                    ' punto de venta en la computadora): el servidor lo lee y lo entrega, y
                                                    ' el navegador lo aplica al mostrar.
                                                    Try
                                                        ' This block and the ones after it swallow their
                                                        ' exceptions. Each part sits in its own Try, so a
                                                        ' failure in formats, license, categories, notices
                                                        ' or checkboxes leaves only that field at its
                                                        ' default and doesn't cancel the rest.
                                                        ctx.Decimales = FormatoPos.DecimalesGeneral
                                                        ctx.FormatoFecha = FormatoPos.FormatoFecha
                                                    Catch
                                                    End Try
                                                    ' El estado de la licencia: si el sitio está vencido o bloqueado, la
                                                    ' página bloquea la venta DE ENTRADA (fail fast) y muestra los días
                                                    ' restantes o el motivo.
                                                    Try
                                                        Dim lic = LicenciaEstadoPos.EstadoDelSistema()
                                                        ctx.Licencia = lic.Estado
                                                        ctx.LicenciaMotivo = lic.Motivo
                                                        ctx.LicenciaDias = lic.Dias
                                                        ctx.LicenciaCandado = LicenciaEstadoPos.ModoCandado()
                                                    Catch
                                                    End Try
                                                    ' Categorías disponibles de permisos (VENTAS, CLIENTES ...).
                                                    Try : ctx.Categorias = ModulosPorCategoria.CategoriasDisponibles() : Catch : End Try
                                                    ' Si hay un aviso vigente que mostrar al abrir el sistema.
                                                    Try : ctx.Avisos = AvisosSistemaPos.Obtener() : Catch : End Try
                                                    ' Cuáles casillas iniciales son decisión explícita (y su valor decidido).
                                                    Try : ctx.Casillas = CasillasInicialesPos.ValoresDecididos() : Catch : End Try
                                                    ' A logged-in user always gets 200 here, even if
                                                    ' every optional section failed. The page has to
                                                    ' tolerate missing fields instead of expecting an
                                                    ' error.
                                                    Return Microsoft.AspNetCore.Http.Results.Ok(ctx)
                                                End Function)

        ' El tablero de los últimos días (7 si no se pide otro número).
        app.MapGet("/api/tablero", Function(dias As Integer?) As Microsoft.AspNetCore.Http.IResult
                                       If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                                       Try
                                           ' A missing dias becomes 7. Zero or negative values are
                                           ' not checked here and go through as they are.
                                           Return Microsoft.AspNetCore.Http.Results.Ok(TableroPos.Obtener(If(dias IsNot Nothing, dias.Value, 7)))
                                       Catch ex As Exception
                                           ' Any exception, whatever its cause, goes back as 400
                                           ' with its message as the body. The other data routes
                                           ' follow the same pattern.
                                           Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                                       End Try
                                   End Function)

        ' El reporte a detalle de un día (hoy si no se pide otro): los
        ' movimientos del día.
        app.MapGet("/api/tablero/dia",
                   Function(ByVal fecha As DateTime?, ByVal origen As String) As Microsoft.AspNetCore.Http.IResult
                       If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                       Try
                           Return Microsoft.AspNetCore.Http.Results.Ok(
                               TableroPos.DetalleDia(If(fecha IsNot Nothing, fecha.Value, DateTime.Today), origen))
                       Catch ex As Exception
                           Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        ' Los tickets de venta con la utilidad, filtrados por fecha exacta si se
        ' pide.
        app.MapGet("/api/tablero/tickets",
                   Function(ByVal dias As Integer?, ByVal forma As String, ByVal fecha As DateTime?) As Microsoft.AspNetCore.Http.IResult
                       If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                       Try
                           Return Microsoft.AspNetCore.Http.Results.Ok(
                               TableroPos.TicketsUtilidad(If(dias IsNot Nothing, dias.Value, 7), forma, fecha))
                       Catch ex As Exception
                           Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        ' El detalle de un ticket con su utilidad. Si no existe o no es una
        ' venta de esta empresa, 404.
        app.MapGet("/api/tablero/ticket/{documentoId:long}",
                   Function(ByVal documentoId As Long) As Microsoft.AspNetCore.Http.IResult
                       If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                       Try
                           ' The route only matches a numeric long, so a non-numeric ID never
                           ' reaches this point. Nothing from TicketUtilidad covers both a missing
                           ' ticket and one that isn't a sale of this company. Both get the same
                           ' 404.
                           Dim t = TableroPos.TicketUtilidad(documentoId)
                           If t Is Nothing Then
                               Return Microsoft.AspNetCore.Http.Results.NotFound(New ErrorResponseDTO() With {.Mensaje = "Ese ticket no existe o no es una venta de esta empresa."})
                           End If
                           Return Microsoft.AspNetCore.Http.Results.Ok(t)
                       Catch ex As Exception
                           Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        ' Los artículos ya en o bajo su mínimo. Mirar el nivel del inventario
        ' exige el permiso de artículos.
        app.MapGet("/api/tablero/bajo-minimo",
                   Function() As Microsoft.AspNetCore.Http.IResult
                       If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                       ' The permission is checked after login and before any query. Denegado
                       ' returns the result to send back when access is denied, and Nothing when
                       ' it is allowed.
                       Dim denegado = PermisosApi.Denegado({"posArticulos"})
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           Return Microsoft.AspNetCore.Http.Results.Ok(TableroPos.BajoMinimo())
                       Catch ex As Exception
                           Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        ' La lista resumen del "¿quién me debe / a quién debo?" del módulo
        ' indicado: vencidos y por vencer. Exige el permiso del módulo.
        app.MapGet("/api/tablero/vencidos/{modulo}",
                   Function(ByVal modulo As String) As Microsoft.AspNetCore.Http.IResult
                       If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                       ' The permission depends on the requested module, so each module of overdue
                       ' balances is gated by its own permission.
                       Dim denegado = PermisosApi.Denegado({TableroPos.PermisoDeVencidos(modulo)})
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           Return Microsoft.AspNetCore.Http.Results.Ok(TableroPos.ListaVencidos(modulo))
                       Catch ex As Exception
                           Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)

        ' Los documentos y el saldo de un cliente o proveedor del mismo módulo.
        app.MapGet("/api/tablero/vencidos/{modulo}/{terceroId}",
                   Function(ByVal modulo As String, ByVal terceroId As Integer) As Microsoft.AspNetCore.Http.IResult
                       If Sesion.UsuarioActualID = 0 Then Return Microsoft.AspNetCore.Http.Results.Unauthorized()
                       ' The detail route repeats the same module permission. Without it, someone
                       ' lacking access to the list could still read one customer's or supplier's
                       ' documents by ID.
                       Dim denegado = PermisosApi.Denegado({TableroPos.PermisoDeVencidos(modulo)})
                       If denegado IsNot Nothing Then Return denegado
                       Try
                           Return Microsoft.AspNetCore.Http.Results.Ok(TableroPos.VencidosDe(modulo, terceroId))
                       Catch ex As Exception
                           Return Microsoft.AspNetCore.Http.Results.BadRequest(New ErrorResponseDTO() With {.Mensaje = ex.Message})
                       End Try
                   End Function)

    End Sub

End Module
End Namespace
