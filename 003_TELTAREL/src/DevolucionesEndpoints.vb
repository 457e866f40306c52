Imports System.Data
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL

    Public Module DevolucionesEndpoints

        ' Politica traspaso de turno: si la caja del cajero (config del
        ' perfil) solo devuelve lo vendido hoy, quita del resultado los
        ' tickets de otro dia. Es seguridad, no presentacion: el default
        ' de la pantalla solo es una cortesia y esto es el guardarrail.
        ' Como los documentos de venta siempre traen fecha, la encuentra
        ' por tipo o por el nombre de columna "fecha".
        Private Sub QuitarLosDeOtroDia(ByVal dt As DataTable)
            If dt Is Nothing Then Exit Sub
            Dim colFecha = dt.Columns.Cast(Of DataColumn).
                FirstOrDefault(Function(c) c.DataType Is GetType(DateTime) OrElse
                                           c.ColumnName.ToLowerInvariant() = "fecha")
            If colFecha Is Nothing Then Exit Sub
            For i = dt.Rows.Count - 1 To 0 Step -1
                Dim v = dt.Rows(i)(colFecha)
                Dim fecha As DateTime
                If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso
                   DateTime.TryParse(v.ToString(), fecha) AndAlso fecha.Date < DateTime.Today Then
                    dt.Rows.RemoveAt(i)
                End If
            Next
        End Sub

        Public Sub Mapear(ByVal app As WebApplication)

            ' Ticket original para devolver
            app.MapGet("/api/devoluciones/ticket/{documentoId}",
                Function(documentoId As Long)
                    ' Politica traspaso de turno: una caja que solo devuelve
                    ' lo vendido hoy (cfg del perfil dev-soloHoy) puede
                    ' consultar el ticket de cualquier cajero, pero no el de
                    ' otro dia. Misma validacion que el registro.
                    If PermisosApi.DevolucionSoloHoy Then
                        Dim turno = PermisosApi.TurnoDelUsuario()
                        If turno IsNot Nothing AndAlso
                           DevolucionesPos.EsDeOtroDiaSinPermisoDeCaja(documentoId, turno.Id) Then
                            Return Results.Json(New ErrorResponseDTO With {
                                .Mensaje = "Esta caja solo devuelve lo vendido hoy."}, statusCode:=403)
                        End If
                    End If
                    Return Results.Ok(DataTableJson.AJson(DevolucionesPos.ObtenerTicketParaDevolucion(documentoId)))
                End Function)

            ' Formas de pago elegibles para devolucion del ticket
            app.MapGet("/api/devoluciones/ticket/{documentoId}/formas",
                Function(documentoId As Long)
                    Return Results.Ok(DevolucionesPos.FormasParaTicket(documentoId))
                End Function)

            ' Origen default del refund en efectivo
            app.MapGet("/api/devoluciones/ticket/{documentoId}/origen-efectivo",
                Function(documentoId As Long, cajaSesionId As Long?)
                    Return Results.Ok(New TextoResponseDTO With {.Valor = DevolucionesPos.OrigenEfectivoDevolucion(documentoId, Sesion.UsuarioActualID, cajaSesionId)})
                End Function)

            ' Buscar vale de devolucion (para usarlo al vender)
            app.MapGet("/api/devoluciones/vales",
                Function(folio As String)
                    Return Results.Ok(DataTableJson.AJson(DevolucionesPos.BuscarVales(folio)))
                End Function)

            ' Politica traspaso de turno: expone al cliente si la caja del
            ' usuario solo devuelve lo vendido hoy, para que la pantalla
            ' pueda mostrar la vigencia de HOY sin reimplementar la logica
            ' de permisos.
            app.MapGet("/api/devoluciones/solo-hoy",
                Function()
                    Return Results.Ok(New BooleanResponseDTO With {.Valor = PermisosApi.DevolucionSoloHoy()})
                End Function)

            ' Registrar la devolucion. El usuario de la operacion va en el
            ' request pero se valida con el de la sesion (no se confia en el
            ' cliente). Solo se arma la respuesta; la transaccion vive en la
            ' capa Pos. Va despues del guard de sucursal/caja.
            app.MapPost("/api/devoluciones",
                Function(req As RegistrarDevolucionRequestDTO)
                    If req.UsuarioId <> Sesion.UsuarioActualID Then
                        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                    End If
                    Try
                        Dim guard = PermisosApi.DenegadoSalvoCaja(DevolucionesPos.SucursalDelTicket(req.DocumentoOriginalId), req.CajaSesionId, "DEVOLUCIONES", "posDevoluciones", "posDevoluciones")
                        If guard IsNot Nothing Then Return guard
                        ' Politica traspaso de turno: la validacion de
                        ' "lo vendido hoy" vive en la capa Pos como guardarrail
                        ' duro, aunque un cliente saltara el default.
                        If req.CajaSesionId.HasValue AndAlso
                           DevolucionesPos.EsDeOtroDiaSinPermisoDeCaja(req.DocumentoOriginalId, req.CajaSesionId.Value) Then
                            Return Results.Json(New ErrorResponseDTO With {
                                .Mensaje = "Ese ticket es de otro dia, y esta caja solo devuelve lo vendido hoy. La casilla ""Devoluciones de otro dia"" de la caja lo permite."},
                                statusCode:=403)
                        End If
                        Dim resp As ResultadoDevolucionDTO = DevolucionesPos.RegistrarDevolucion(req.DocumentoOriginalId, req.Lineas, req.UsuarioId, req.CajaSesionId, req.Motivo, req.Forma, Nothing)
                        Return Results.Ok(resp)
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Devoluciones que ya tiene un ticket (para el historial)
            app.MapGet("/api/devoluciones/ticket/{documentoId}/devoluciones",
                Function(documentoId As Long)
                    Return Results.Ok(DataTableJson.AJson(DevolucionesPos.ObtenerDevolucionesDelTicket(documentoId)))
                End Function)

            ' Cancelar una devolucion
            app.MapPost("/api/devoluciones/cancelar",
                Function(req As CancelarConMotivoRequestDTO)
                    Dim perm = PermisosApi.Denegado("posCancelarDevolucion")
                    If perm IsNot Nothing Then Return perm
                    If req.UsuarioId <> Sesion.UsuarioActualID Then
                        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                    End If
                    Try
                        Dim idCancelacion = DevolucionesPos.CancelarDevolucion(req.DocumentoId, req.UsuarioId, req.Motivo, req.CajaSesionId)
                        Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = idCancelacion})
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' ===== Devoluciones de compra =====

            ' Devoluciones que ya tiene una compra (para el historial)
            app.MapGet("/api/devoluciones-compras/compra/{documentoId}/devoluciones",
                Function(documentoId As Long)
                    Return Results.Ok(DataTableJson.AJson(DevolucionesComprasPos.ObtenerDevolucionesDeCompra(documentoId)))
                End Function)

            ' Cancelar una devolucion de compra
            app.MapPost("/api/devoluciones-compras/cancelar",
                Function(req As CancelarConMotivoRequestDTO)
                    Dim perm = PermisosApi.Denegado("cxpCancelarDevolucionCompra")
                    If perm IsNot Nothing Then Return perm
                    If req.UsuarioId <> Sesion.UsuarioActualID Then
                        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                    End If
                    Try
                        Dim idCancelacion = DevolucionesComprasPos.CancelarDevolucionCompra(req.DocumentoId, req.UsuarioId, req.Motivo)
                        Return Results.Ok(New DocumentoIdResponseDTO With {.DocumentoId = idCancelacion})
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Compra original para devolver
            app.MapGet("/api/devoluciones-compras/compra/{documentoId}",
                Function(documentoId As Long)
                    Return Results.Ok(DataTableJson.AJson(DevolucionesComprasPos.ObtenerCompraParaDevolucion(documentoId)))
                End Function)

            ' Registrar la devolucion de compra. El usuario de la operacion
            ' va en el request pero se valida con el de la sesion (no se
            ' confia en el cliente). Solo se arma la respuesta.
            app.MapPost("/api/devoluciones-compras",
                Function(req As RegistrarDevolucionCompraRequestDTO)
                    Dim perm = PermisosApi.Denegado("cxpDevoluciones")
                    If perm IsNot Nothing Then Return perm
                    If req.UsuarioId <> Sesion.UsuarioActualID Then
                        Return Results.Json(New ErrorResponseDTO With {.Mensaje = "El usuario de la operacion no coincide con el de la sesion."}, statusCode:=403)
                    End If
                    Try
                        Dim resp As ResultadoDevolucionCompraDTO = DevolucionesComprasPos.RegistrarDevolucionCompra(req.DocumentoOriginalId, req.Lineas, req.UsuarioId, req.Motivo)
                        Return Results.Ok(resp)
                    Catch ex As Exception
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                    End Try
                End Function)

            ' Buscar el ticket de venta por su folio
            app.MapGet("/api/devoluciones/ticket-por-folio/{folio}",
                Function(folio As Long)
                    ' Una caja que solo devuelve lo vendido hoy no debe poder
                    ' encontrar tickets de dias anteriores: quita los de
                    ' otro dia aunque venga por folio.
                    Dim dt = DevolucionesPos.BuscarTicketPorFolio(folio)
                    If PermisosApi.DevolucionSoloHoy() Then QuitarLosDeOtroDia(dt)
                    Return Results.Ok(DataTableJson.AJson(dt))
                End Function)

            ' Consulta por rango de fechas (Historial de devoluciones y cancelaciones)
            app.MapGet("/api/devoluciones/consulta",
                Function(desde As DateTime, hasta As DateTime, sucursalId As Integer)
                    ' Versiones de la pantalla Devoluciones/Cancelaciones;
                    ' se concede si tiene cualquiera de las dos.
                    Dim perm = PermisosApi.Denegado("posDevoluciones", "posCancelarDevolucion")
                    If perm IsNot Nothing Then Return perm
                    Return Results.Ok(DataTableJson.AJson(DevolucionesPos.ConsultarDevolucionesVenta(desde, hasta, sucursalId)))
                End Function)

            ' Tickets de venta por rango de fechas (para el buscador de la
            ' devolucion). Sin folio.
            app.MapGet("/api/devoluciones/tickets-por-fecha",
                Function(sucursalId As Integer, desde As DateTime, hasta As DateTime, caja As String)
                    ' La casilla dev-soloHoy de la caja fija el alcance en
                    ' "hoy" sin permitir historial.
                    If PermisosApi.DevolucionSoloHoy() Then
                        desde = Date.Today
                        hasta = Date.Today
                    End If
                    Return Results.Ok(DataTableJson.AJson(DevolucionesPos.BuscarTicketsPorFecha(sucursalId, desde, hasta, If(caja, ""))))
                End Function)

            ' Buscar compras por folio, la entrada de compra
            app.MapGet("/api/devoluciones-compras/compras-por-folio/{folio}",
                Function(folio As Long)
                    Return Results.Ok(DataTableJson.AJson(DevolucionesComprasPos.ObtenerComprasPorFolio(folio)))
                End Function)

            ' Consulta de compras por rango de fechas (historial de
            ' devoluciones y cancelaciones de compra)
            app.MapGet("/api/devoluciones-compras/compras-por-fecha",
                Function(sucursalId As Integer?, desde As DateTime, hasta As DateTime)
                    Return Results.Ok(DataTableJson.AJson(DevolucionesComprasPos.ObtenerComprasPorFecha(sucursalId, desde, hasta)))
                End Function)

        End Sub

    End Module

End Namespace
