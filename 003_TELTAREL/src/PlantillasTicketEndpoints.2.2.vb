' Serves the REST endpoints that list, save, reset to factory, version and restore the ticket
' print templates, and that render them against real records. Every handler first calls
' PermisosApi.Denegado with "sisPlantillasTicket" and returns any non-null result unchanged before
' doing any work. Writes go through PlantillaTicketPos and, once they succeed, are logged with
' RegistrarBitacora; exceptions become a 400 carrying the message. The simulator chains the
' private helpers: SqlDocumentosDeFormato builds the query for the format code,
' PrimerDocumentoDeFormato picks a record when none is given, and TextoDeFormato renders it, all
' inside the Using scope of PlantillaTicketPos.ProbandoPlantilla fed with the edited template.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
' *****************************************************************************************************************
' ** API REST -- PLANTILLAS DE TICKET
' ** Listar, guardar, devolver a fabrica y revisar el historial de versiones del formato del ticket y de cada
' ** impresion. Incluye la vista previa y el simulador sobre documentos reales.
' *****************************************************************************************************************
Public Module PlantillasTicketEndpoints

    ' ****************************************************************************************************************
    ' ** Registra los endpoints de las plantillas de ticket sobre la app web
    ' ****************************************************************************************************************
    Public Sub Mapear(ByVal app As WebApplication)

        ' Listing passes each template through AWeb, which adds its module name and display order
        ' for the screen.
        app.MapGet("/api/plantillas-ticket",
            Function()
                ' A non-null result means access is refused, and it is sent back as is; the same
                ' check opens every other handler.
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then
                    Return denegado
                End If
                Return Results.Ok(PlantillaTicketPos.Listar().Select(AddressOf AWeb).ToList())
            End Function)

        app.MapPost("/api/plantillas-ticket/guardar",
            Function(req As GuardarPlantillaTicketRequestDTO)
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Null text fields become empty strings before reaching Guardar, while numbers
                    ' and flags pass through unchanged. The id Guardar returns is both logged and
                    ' sent back to the client.
                    Dim id = PlantillaTicketPos.Guardar(New PlantillaTicketPos.PlantillaTicketDTO With {
                        .Id = req.Id, .Codigo = If(req.Codigo, ""), .Nombre = If(req.Nombre, ""),
                        .Descripcion = If(req.Descripcion, ""), .Ancho = req.Ancho, .Negrita = req.Negrita,
                        .EscalaLetra = req.EscalaLetra, .Cuerpo = If(req.Cuerpo, ""), .EmpresaId = req.EmpresaId,
                        .Activo = req.Activo, .Fuente = req.Fuente, .TamanoLetra = req.TamanoLetra, .Cursiva = req.Cursiva
                    })
                    ' The log line is written only after Guardar returns; if Guardar throws,
                    ' nothing is logged and the client gets a 400. A null Codigo concatenates as
                    ' an empty string with &.
                    RegistrarBitacora("FORMATO_TICKET", "sis_plantillas_ticket", id, "Se guardo el formato de ticket " & req.Codigo)
                    Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Devolver una plantilla de la estacion a la de fabrica.
        app.MapPost("/api/plantillas-ticket/{id}/fabrica",
            Function(id As Integer)
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' Borrar runs before SembrarDeFabrica, which reads the folder resolved for
                    ' "tickets", so seeding happens with this row already deleted. If Borrar
                    ' throws, seeding and logging are both skipped.
                    PlantillaTicketPos.Borrar(id)
                    PlantillaTicketPos.SembrarDeFabrica(SistemaBootstrap.ResolverCarpetaScript("tickets"))
                    RegistrarBitacora("FORMATO_TICKET", "sis_plantillas_ticket", id, "Se devolvio el formato de ticket al de fabrica")
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Historial de versiones de una plantilla -- para volver a un formato anterior.
        app.MapGet("/api/plantillas-ticket/{id}/historial",
            Function(id As Integer)
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then Return denegado
                ' This handler has no Try, so an exception from Historial is not turned into an
                ' ErrorResponseDTO the way the write handlers do it.
                Return Results.Ok(PlantillaTicketPos.Historial(id))
            End Function)

        ' Restaura una version anterior del formato: retrocede la plantilla a lo que era en ese historial_id.
        app.MapPost("/api/plantillas-ticket/{id}/restaurar",
            Function(id As Integer, req As RestaurarPlantillaTicketRequestDTO)
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' A False result is answered with a 400 and a fixed message and is not logged;
                    ' only a successful restore reaches the log.
                    If PlantillaTicketPos.Restaurar(id, req.HistorialId) = False Then
                        Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Esa version no existe en el historial de este formato."})
                    End If
                    RegistrarBitacora("FORMATO_TICKET", "sis_plantillas_ticket", id, "Se restauro una version anterior del formato de ticket (historial " & req.HistorialId & ")")
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Vista previa -- imprime el documento indicado o, si no se indica, la ultima venta.
        app.MapGet("/api/plantillas-ticket/vista-previa",
            Function(documentoId As Long?)
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' A null, zero or negative documentoId falls back to the newest sale; for
                    ' example documentoId=0 calls UltimaVenta. Because UltimaVenta returns 0 both
                    ' when there are no sales and when the query fails, either case yields the
                    ' fixed message with a 200.
                    Dim ctx = If(documentoId Is Nothing OrElse documentoId.Value <= 0, UltimaVenta(), documentoId.Value)
                    If ctx <= 0 Then
                        Return Results.Ok(New TextoTicketResponseDTO With {.Texto = "Todavia no hay ninguna venta con la cual ver el formato."})
                    End If
                    ' The preview always uses the sale layout from ConstruirTextoTicket, whatever
                    ' kind of document the id points to.
                    Return Results.Ok(New TextoTicketResponseDTO With {.Texto = TicketServerPos.ConstruirTextoTicket(ctx, Nothing, Nothing)})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Busqueda de documentos reales del formato elegido, resuelta en SQL, para elegirlos en el simulador.
        app.MapGet("/api/plantillas-ticket/documentos",
            Function(texto As String, limite As Integer?, codigo As String)
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then Return denegado
                Try
                    Dim lista As New List(Of DocumentoSimuladorDTO)
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        Using cmd As New Npgsql.NpgsqlCommand(SqlDocumentosDeFormato(codigo), cn)
                            ' The trimmed text goes in two forms: @q for exact matches on the id
                            ' or folio text, and @l wrapped in % for contains matches with ILIKE.
                            ' For example " 15 " becomes "15" and matches folio 15 or any name or
                            ' series containing "15". An empty text makes @q = '' true, which
                            ' lists everything for the format.
                            Dim q = If(texto, "").Trim()
                            cmd.Parameters.AddWithValue("@q", q)
                            cmd.Parameters.AddWithValue("@l", "%" & q & "%")
                            ' The limit defaults to 40 and is clamped to 1..200: null gives 40,
                            ' 500 gives 200, and 0 or -3 gives 1.
                            cmd.Parameters.AddWithValue("@n", Math.Max(1, Math.Min(200, If(limite, 40))))
                            Using lector = cmd.ExecuteReader()
                                While lector.Read()
                                    ' Columns are read by position, so every branch of
                                    ' SqlDocumentosDeFormato keeps the same seven-column order.
                                    ' Columns 0, 1, 2 and 5 use typed getters, while folio, date
                                    ' and amount go through Convert so that each branch can return
                                    ' its own numeric or date type.
                                    lista.Add(New DocumentoSimuladorDTO With {
                                        .Id = lector.GetInt64(0), .Tipo = lector.GetString(1),
                                        .Serie = lector.GetString(2), .Folio = Convert.ToInt64(lector.GetValue(3)),
                                        .Fecha = Convert.ToDateTime(lector.GetValue(4)),
                                        .Cliente = lector.GetString(5), .Total = Convert.ToDecimal(lector.GetValue(6))})
                                End While
                            End Using
                        End Using
                    End Using
                    Return Results.Ok(lista)
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Simulador en vivo: imprime con la plantilla tal como va editada, sobre un documento real.
        app.MapPost("/api/plantillas-ticket/simular",
            Function(req As SimularPlantillaTicketRequestDTO)
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then Return denegado
                Try
                    ' The code is upper-cased once and then drives both the record query and the
                    ' renderer. A missing Plantilla fails on this read and comes back as a 400.
                    Dim plantilla As GuardarPlantillaTicketRequestDTO = req.Plantilla
                    Dim cod = If(plantilla.Codigo, "").ToUpperInvariant()
                    ' A positive DocumentoId is used as given, without checking that it belongs to
                    ' the format; otherwise the newest record of the format is chosen.
                    Dim doc = If(req.DocumentoId > 0, req.DocumentoId, PrimerDocumentoDeFormato(cod))
                    If doc <= 0 Then
                        Return Results.Ok(New TextoTicketResponseDTO With {.Texto = "Todavia no hay ningun documento real de este formato con el cual verlo."})
                    End If
                    ' Activo is forced to True for the simulation regardless of the request. The
                    ' Return inside the Using still disposes the scope after the text has been
                    ' built.
                    Using PlantillaTicketPos.ProbandoPlantilla(New PlantillaTicketPos.PlantillaTicketDTO With {
                        .Id = plantilla.Id, .Codigo = If(plantilla.Codigo, ""), .Nombre = If(plantilla.Nombre, ""),
                        .Descripcion = If(plantilla.Descripcion, ""), .Ancho = plantilla.Ancho, .Negrita = plantilla.Negrita,
                        .EscalaLetra = plantilla.EscalaLetra, .Cuerpo = If(plantilla.Cuerpo, ""), .EmpresaId = plantilla.EmpresaId,
                        .Activo = True, .Fuente = plantilla.Fuente, .TamanoLetra = plantilla.TamanoLetra, .Cursiva = plantilla.Cursiva})
                        ' TextoDeFormato receives the upper-cased code, which matches its Case
                        ' labels.
                        Return Results.Ok(New TextoTicketResponseDTO With {.Texto = TextoDeFormato(cod, doc)})
                    End Using
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

    End Sub

    ' ****************************************************************************************************************
    ' ** Consulta SQL de los documentos reales del formato elegido (para que el simulador pinte justo el tipo de
    ' ** comprobante).
    ' ****************************************************************************************************************
    Private Function SqlDocumentosDeFormato(ByVal codigo As String) As String
        ' Builder for ven_documentos queries, given a fixed condition on the document type. The
        ' client column falls back to the supplier name when the client name is null or empty.
        ' Search matches the folio exactly, or the series, client or supplier by ILIKE. User text
        ' reaches the query only through @q, @l and @n.
        Dim enDocs = Function(ByVal filtroTipo As String) _
            "SELECT d.id, COALESCE(t.nombre,''), COALESCE(d.serie,''), d.folio, d.fecha, " &
            "COALESCE(NULLIF(cl.nombre,''), pv.nombre, ''), d.total " &
            "FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
            "LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id LEFT JOIN cat_proveedores pv ON pv.id = d.proveedor_id " &
            "WHERE " & filtroTipo & " AND (@q = '' OR d.folio::text = @q OR COALESCE(d.serie,'') ILIKE @l " &
            "OR COALESCE(cl.nombre,'') ILIKE @l OR COALESCE(pv.nombre,'') ILIKE @l) " &
            "ORDER BY d.id DESC LIMIT @n"
        ' Builder for cash-drawer movements: the movement type fills the type column, the series
        ' is empty, the id doubles as folio, the recipient is the name and importe is the amount.
        Dim enMovs = Function(ByVal filtro As String) _
            "SELECT m.id, m.tipo_movimiento, '', m.id, m.fecha, COALESCE(m.recibe_nombre,''), m.importe " &
            "FROM ven_caja_movimientos m WHERE " & filtro & " AND (@q = '' OR m.id::text = @q OR m.tipo_movimiento ILIKE @l " &
            "OR COALESCE(m.recibe_nombre,'') ILIKE @l) ORDER BY m.id DESC LIMIT @n"
        ' Builder for cash sessions, labelled 'Turno', with the drawer code as the name and an
        ' amount expression chosen by the caller. WHERE TRUE lets the extra filter be empty or
        ' begin with AND.
        Dim enSesiones = Function(ByVal extra As String, ByVal total As String) _
            "SELECT s.id, 'Turno', '', s.id, s.fecha_apertura, COALESCE(c.codigo::text,''), " & total & " " &
            "FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id WHERE TRUE " & extra &
            " AND (@q = '' OR s.id::text = @q OR COALESCE(c.codigo::text,'') ILIKE @l) " &
            "ORDER BY s.id DESC LIMIT @n"
        ' A null code becomes "" and, like any code not listed, falls to Case Else and sale
        ' documents; TextoDeFormato likewise sends unknown codes to the sale ticket.
        Select Case If(codigo, "").ToUpperInvariant()
            Case "VALE_DEVOLUCION"
                ' Returns with no supplier attached, so returns linked to a supplier are left out.
                Return enDocs("t.genero = 'DEVOLUCION' AND d.proveedor_id IS NULL")
            Case "COMPRA"
                Return enDocs("t.genero = 'COMPRA'")
            Case "ENTRADA_INVENTARIO"
                ' Inventory entries and exits differ only by naturaleza: CARGO here, ABONO in the
                ' next case.
                Return enDocs("t.genero = 'INVENTARIO' AND t.naturaleza = 'CARGO'")
            Case "SALIDA_INVENTARIO"
                Return enDocs("t.genero = 'INVENTARIO' AND t.naturaleza = 'ABONO'")
            Case "PRODUCCION"
                Return enDocs("t.genero = 'PRODUCCION'")
            Case "MAQUILA"
                Return enDocs("t.genero = 'MAQUILA'")
            Case "TRASPASO"
                Return enDocs("t.genero IN ('INVENTARIO','LOGISTICA')")
            Case "RECIBO_COBRANZA"
                Return enDocs("t.genero IN ('COBRANZA','PAGO') AND t.naturaleza = 'ABONO'")
            Case "GASTO"
                Return enDocs("t.genero = 'GASTO'")
            Case "PAGARE"
                ' Promissory notes use sales that have a client attached.
                Return enDocs("t.genero = 'VENTA' AND d.cliente_id IS NOT NULL")
            Case "ENVIO"
                ' Shipments come from the open-tickets table, using the creation time as the date
                ' and the ticket name as the client.
                Return "SELECT t.id, 'Envio', '', t.id, t.creado_en, COALESCE(t.nombre,''), t.total " &
                    "FROM ven_tickets_abiertos t " &
                    "WHERE (@q = '' OR t.id::text = @q OR COALESCE(t.nombre,'') ILIKE @l) " &
                    "ORDER BY t.id DESC LIMIT @n"
            ' Opening and closing receipts share the same session list, with diferencia (0 when
            ' null) as the amount.
            Case "APERTURA_CAJA", "CORTE_CAJA"
                Return enSesiones("", "COALESCE(s.diferencia,0)")
            Case "PAGARE_FALTANTE"
                ' A session is listed only when its audited difference, or the raw one if no
                ' audited value exists, is negative. Example: audited null and raw -50 is listed
                ' with -50; audited 0 and raw -50 is left out because the audited value wins.
                Return enSesiones("AND COALESCE(s.diferencia_auditada, s.diferencia, 0) < 0",
                    "COALESCE(s.diferencia_auditada, s.diferencia, 0)")
            Case "ARQUEO_CAJA"
                ' @l always carries the % wrappers, so it never equals ''; a non-empty search
                ' therefore matches only an exact id. The same holds for the treasury count below.
                Return "SELECT a.id, 'Arqueo de caja', '', a.id, a.fecha, '', COALESCE(a.diferencia,0) " &
                    "FROM ven_caja_arqueos a WHERE (@q = '' OR a.id::text = @q OR @l = '') ORDER BY a.id DESC LIMIT @n"
            Case "ARQUEO_TESORERIA"
                Return "SELECT a.id, 'Arqueo de tesoreria', '', a.id, a.fecha, '', COALESCE(a.diferencia,0) " &
                    "FROM tes_arqueos a WHERE (@q = '' OR a.id::text = @q OR @l = '') ORDER BY a.id DESC LIMIT @n"
            Case "MOVIMIENTO_TESORERIA"
                Return "SELECT m.id, m.tipo_movimiento, '', m.id, m.fecha, '', m.importe " &
                    "FROM tes_movimientos_tesoreria m " &
                    "WHERE (@q = '' OR m.id::text = @q OR m.tipo_movimiento ILIKE @l) " &
                    "ORDER BY m.id DESC LIMIT @n"
            Case "MOVIMIENTO_CAJA"
                ' The three movement formats split ven_caja_movimientos: no expense concept and
                ' one of the listed types, any movement with an expense concept, or any movement
                ' referenced by a loan.
                Return enMovs("m.concepto_gasto_id IS NULL AND m.tipo_movimiento IN ('RETIRO','DEPOSITO','CANCELA_RETIRO','CANCELA_DEPOSITO','PAGO_CXP')")
            Case "GASTO_CAJA"
                Return enMovs("m.concepto_gasto_id IS NOT NULL")
            Case "PAGARE_PRESTAMO"
                Return enMovs("EXISTS (SELECT 1 FROM nom_prestamos p WHERE p.caja_movimiento_id = m.id)")
            Case "VALE_PRESTAMO"
                ' Loans are listed with the employee name, and the total loaned is the amount.
                Return "SELECT p.id, 'Prestamo', '', p.id, p.fecha_prestamo, COALESCE(e.nombre,''), p.monto_total " &
                    "FROM nom_prestamos p LEFT JOIN nom_empleados e ON e.id = p.empleado_id " &
                    "WHERE (@q = '' OR p.id::text = @q OR COALESCE(e.nombre,'') ILIKE @l) ORDER BY p.id DESC LIMIT @n"
            Case Else
                Return enDocs("t.genero = 'VENTA'")
        End Select
    End Function

    ' Id del primer documento real del formato elegido. 0 si todavia no hay.
    Private Function PrimerDocumentoDeFormato(ByVal codigo As String) As Long
        ' The format query is reused with an empty search and a limit of 1. ExecuteScalar takes
        ' the first column of the first row, which is the highest id because of ORDER BY id DESC.
        ' Errors are rethrown so that the simulator answers with a 400.
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New Npgsql.NpgsqlCommand(SqlDocumentosDeFormato(codigo), cn)
                    cmd.Parameters.AddWithValue("@q", "")
                    ' With @q empty, the search clause is already true; "%%" simply fills @l.
                    cmd.Parameters.AddWithValue("@l", "%%")
                    cmd.Parameters.AddWithValue("@n", 1)
                    Dim r = cmd.ExecuteScalar()
                    If r IsNot Nothing AndAlso IsDBNull(r) = False Then Return Convert.ToInt64(r)
                End Using
            End Using
        Catch
            Throw
        End Try
        ' Reached when the query returns no row, meaning the format has no record yet.
        Return 0
    End Function

    ' Codigo -> el texto que imprime ese comprobante sobre el documento indicado.
    Private Function TextoDeFormato(ByVal codigo As String, ByVal id As Long) As String
        ' Codes must arrive upper-cased. Codes not listed here, such as COMPRA or VALE_DEVOLUCION,
        ' render with the general ticket builder. The three cash-movement formats share one
        ' builder.
        Select Case codigo
            Case "ENVIO" : Return TicketsAbiertosPos.ConstruirTextoEnvio(id)
            Case "PAGARE" : Return TicketServerPos.ConstruirTextoPagare(id)
            Case "PAGARE_FALTANTE" : Return TicketServerPos.ConstruirTextoPagareFaltante(id)
            Case "APERTURA_CAJA" : Return TicketServerPos.ConstruirTextoAperturaCaja(id)
            Case "CORTE_CAJA" : Return TicketServerPos.ConstruirTextoCorte(id)
            Case "RECIBO_COBRANZA" : Return TicketServerPos.ConstruirTextoReciboCobranza(id)
            ' CInt throws OverflowException for an id above the Int32 range, and the simulator's
            ' Catch turns that into a 400.
            Case "VALE_PRESTAMO" : Return TicketServerPos.ConstruirTextoValePrestamo(CInt(id))
            Case "MOVIMIENTO_CAJA", "GASTO_CAJA", "PAGARE_PRESTAMO" : Return TicketServerPos.ConstruirTextoMovimientoCaja(id)
            Case "ARQUEO_CAJA" : Return TicketServerPos.ConstruirTextoArqueoCaja(id)
            Case "ARQUEO_TESORERIA" : Return TicketServerPos.ConstruirTextoArqueoTesoreria(id)
            Case "MOVIMIENTO_TESORERIA" : Return TicketServerPos.ConstruirTextoMovimientoTesoreria(id)
            Case "GASTO" : Return TicketServerPos.ConstruirTextoGasto(id)
            Case "TRASPASO" : Return TicketTraspasosServerPos.ConstruirTextoDocumentoTraspaso(id, Nothing, Nothing)
            Case Else : Return TicketServerPos.ConstruirTextoTicket(id, Nothing, Nothing)
        End Select
    End Function

    ' ****************************************************************************************************************
    ' ** Convierte la plantilla al DTO web, con su modulo y orden de aparicion en la pantalla.
    ' ****************************************************************************************************************
    Private Function AWeb(ByVal p As PlantillaTicketPos.PlantillaTicketDTO) As PlantillaTicketDTOWeb
        ' ModuloDe returns a pair: Item1 is the module name and Item2 its order on screen.
        ' ModificadoLocalmente is exposed as ModificadaAqui.
        Dim m = PlantillaTicketPos.ModuloDe(p.Codigo)
        Return New PlantillaTicketDTOWeb With {
            .Modulo = m.Item1, .OrdenModulo = m.Item2,
            .Id = p.Id, .Codigo = p.Codigo, .Nombre = p.Nombre, .Descripcion = p.Descripcion, .Ancho = p.Ancho,
            .Negrita = p.Negrita, .EscalaLetra = p.EscalaLetra, .Cuerpo = p.Cuerpo, .EmpresaId = p.EmpresaId,
            .Version = p.Version, .Activo = p.Activo,
            .ModificadaAqui = p.ModificadoLocalmente, .ActualizacionDisponible = p.ActualizacionDisponible,
            .Fuente = p.Fuente, .TamanoLetra = p.TamanoLetra, .Cursiva = p.Cursiva
        }
    End Function

    ' ****************************************************************************************************************
    ' ** La ultima venta -- sirve de contexto para imprimir la vista previa. 0 si todavia no hay.
    ' ****************************************************************************************************************
    Private Function UltimaVenta() As Long
        ' Any error is swallowed and 0 is returned, which callers cannot tell apart from having no
        ' sales. A null genero is coalesced to '' so it never matches 'VENTA'.
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New Npgsql.NpgsqlCommand("SELECT d.id FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id WHERE COALESCE(t.genero,'') = 'VENTA' ORDER BY d.id DESC LIMIT 1", cn)
                    Dim r = cmd.ExecuteScalar()
                    If r IsNot Nothing AndAlso IsDBNull(r) = False Then Return Convert.ToInt64(r)
                End Using
            End Using
        Catch
        End Try
        Return 0
    End Function

End Module
End Namespace
