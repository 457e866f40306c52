' Exposes the HTTP API for the ticket format catalog: it lists, saves, resets to factory, shows
' and restores history, previews a sale ticket, lists real documents for a format, and simulates
' an unsaved format against one of them. Every handler first asks PermisosApi.Denegado for
' "sisPlantillasTicket" and returns that result untouched when it is not Nothing. Most handlers
' turn any exception into a 400 carrying the exception message. The document list and the
' simulation share SqlDocumentosDeFormato, so the document a user picks and the default one come
' from the same query per format code. TextoDeFormato then sends each code to its ticket builder.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Npgsql

Namespace TELTAREL
''' <summary>
''' API del catalogo de Formatos de ticket: el que se edita en Configuracion
''' > Plantillas de ticket y le da al POS los textos que imprime.
''' </summary>
Public Module PlantillasTicketEndpoints

    ''' <summary>
    ''' Registers every route on the given app. Handlers only read the request and call the catalog
    ''' and ticket builders, so they keep no state between requests.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        app.MapGet("/api/plantillas-ticket",
            Function() As IResult
                ' The permission check comes before any database work. A denied caller gets the
                ' permission result as the response and nothing else runs.
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then
                    Return denegado
                End If
                ' Each stored format goes through AWeb, which adds the module name and sort order
                ' the web screen groups by.
                Dim lista = PlantillaTicketPos.Listar().
                    Select(AddressOf AWeb).
                    ToList()
                Return Results.Ok(lista)
            End Function)

        app.MapPost("/api/plantillas-ticket/guardar",
            Function(req As GuardarPlantillaTicketRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then
                    Return denegado
                End If
                Try
                    ' Null text fields become empty strings before reaching Guardar. Numeric,
                    ' boolean and id fields pass through exactly as received. Guardar returns the
                    ' id that is logged and sent back.
                    Dim id = PlantillaTicketPos.Guardar(New PlantillaTicketPos.PlantillaTicketDTO With {
                        .Id = req.Id,
                        .Codigo = If(req.Codigo, ""),
                        .Nombre = If(req.Nombre, ""),
                        .Descripcion = If(req.Descripcion, ""),
                        .Ancho = req.Ancho,
                        .Negrita = req.Negrita,
                        .EscalaLetra = req.EscalaLetra,
                        .Cuerpo = If(req.Cuerpo, ""),
                        .EmpresaId = req.EmpresaId,
                        .Activo = req.Activo,
                        .Fuente = req.Fuente,
                        .TamanoLetra = req.TamanoLetra,
                        .Cursiva = req.Cursiva
                    })
                    ' The log entry is written only after Guardar returns. If Guardar throws,
                    ' nothing is logged and the caller gets a 400 with the exception message.
                    Bitacora.RegistrarBitacora("FORMATO_TICKET", "sis_plantillas_ticket", id,
                        $"Se guardo el formato de ticket {req.Codigo}")
                    Return Results.Ok(New GuardarCatalogoSimpleResponseDTO With {.Id = id})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Devuelve el formato a lo que trae de fabrica (borra la copia modificada).
        app.MapPost("/api/plantillas-ticket/{id}/fabrica",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then
                    Return denegado
                End If
                Try
                    ' The order matters: the stored format is deleted first, then SembrarDeFabrica
                    ' loads the factory scripts from the "tickets" folder. The log entry records
                    ' the id that was deleted.
                    PlantillaTicketPos.Borrar(id)
                    PlantillaTicketPos.SembrarDeFabrica(SistemaBootstrap.ResolverCarpetaScript("tickets"))
                    Bitacora.RegistrarBitacora("FORMATO_TICKET", "sis_plantillas_ticket", id,
                        "Se devolvio el formato de ticket al de fabrica")
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Las versiones anteriores de un formato (las guarda cada vez que se cambia).
        app.MapGet("/api/plantillas-ticket/{id}/historial",
            Function(id As Integer) As IResult
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then
                    Return denegado
                End If
                ' This route has no Try, so an exception from Historial reaches the framework
                ' instead of becoming a 400 with a message.
                Return Results.Ok(PlantillaTicketPos.Historial(id))
            End Function)

        ' Regresa el formato a una version del historial.
        app.MapPost("/api/plantillas-ticket/{id}/restaurar",
            Function(id As Integer, req As RestaurarPlantillaTicketRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then
                    Return denegado
                End If
                Try
                    ' A False from Restaurar means the history id does not belong to this format.
                    ' It is reported as a 400 with a fixed message, and nothing is logged.
                    If Not PlantillaTicketPos.Restaurar(id, req.HistorialId) Then
                        Return Results.BadRequest(New ErrorResponseDTO With {
                            .Mensaje = "Esa version no existe en el historial de este formato."})
                    End If
                    Bitacora.RegistrarBitacora("FORMATO_TICKET", "sis_plantillas_ticket", id,
                        $"Se restauro una version anterior del formato de ticket (historial {req.HistorialId})")
                    Return Results.Ok()
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Ticket real de una venta (la indicada o la ultima) para ver el formato.
        app.MapGet("/api/plantillas-ticket/vista-previa",
            Function(documentoId As Long?) As IResult
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then
                    Return denegado
                End If
                Try
                    ' A positive documentoId is used as given. A missing, zero or negative one
                    ' falls back to the latest sale. For example, documentoId=0 with newest sale
                    ' 512 previews sale 512.
                    Dim id = If(documentoId.HasValue AndAlso documentoId.Value > 0,
                                documentoId.Value, UltimaVenta())
                    ' UltimaVenta returns 0 both when there are no sales and when its query fails.
                    ' Either case answers 200 with the explanatory text, not an error.
                    If id <= 0 Then
                        Return Results.Ok(New TextoTicketResponseDTO With {
                            .Texto = "Todavia no hay ninguna venta con la cual ver el formato."})
                    End If
                    Return Results.Ok(New TextoTicketResponseDTO With {
                        .Texto = TicketServerPos.ConstruirTextoTicket(id, Nothing, False)})
                Catch ctx As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ctx.Message})
                End Try
            End Function)

        ' Documentos recientes del modulo que maneja cada formato, para elegir con
        ' cual simular en el Probador.
        app.MapGet("/api/plantillas-ticket/documentos",
            Function(texto As String, limite As Integer?, codigo As String) As IResult
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then
                    Return denegado
                End If
                Try
                    Dim salida As New List(Of DocumentoSimuladorDTO)
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        Using comando As New NpgsqlCommand(SqlDocumentosDeFormato(codigo), cn)
                            ' The search text is trimmed once. @q holds it as-is for exact matches
                            ' on folio or id, and an empty @q disables the filter. @l wraps it for
                            ' ILIKE substring matches. For example, " 15 " gives @q="15" and
                            ' @l="%15%".
                            Dim filtro = If(texto, "").Trim()
                            comando.Parameters.AddWithValue("@q", filtro)
                            comando.Parameters.AddWithValue("@l", "%" & filtro & "%")
                            ' The limit defaults to 40 and is clamped to 1..200. For example,
                            ' limite=500 gives 200, limite=0 gives 1, and no value gives 40.
                            comando.Parameters.AddWithValue("@n", Math.Max(1, Math.Min(200, limite.GetValueOrDefault(40))))
                            Using reader = comando.ExecuteReader()
                                While reader.Read()
                                    ' Columns are read by position, so every query from
                                    ' SqlDocumentosDeFormato must return id, type, serie, folio,
                                    ' date, client and total in that order. Folio, date and total
                                    ' go through Convert because their source columns differ
                                    ' between queries. In movement queries, for instance, folio is
                                    ' the row id again.
                                    salida.Add(New DocumentoSimuladorDTO With {
                                        .Id = reader.GetInt64(0),
                                        .Tipo = reader.GetString(1),
                                        .Serie = reader.GetString(2),
                                        .Folio = Convert.ToInt64(reader.GetValue(3)),
                                        .Fecha = Convert.ToDateTime(reader.GetValue(4)),
                                        .Cliente = reader.GetString(5),
                                        .Total = Convert.ToDecimal(reader.GetValue(6))})
                                End While
                            End Using
                        End Using
                    End Using
                    Return Results.Ok(salida)
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        ' Vista en vivo, sin guardar: el formato que se esta editando contra un
        ' documento real del modulo que maneja. Genera el mismo ticket que sale en
        ' papel, asi lo que se ve ya coincide con lo que imprime.
        app.MapPost("/api/plantillas-ticket/simular",
            Function(req As SimularPlantillaTicketRequestDTO) As IResult
                Dim denegado = PermisosApi.Denegado("sisPlantillasTicket")
                If denegado IsNot Nothing Then
                    Return denegado
                End If
                Try
                    Dim f = req.Plantilla
                    ' The code is upper-cased here because TextoDeFormato compares it
                    ' case-sensitively. SqlDocumentosDeFormato upper-cases on its own.
                    Dim codigo = (If(f.Codigo, "")).ToUpperInvariant()
                    ' A positive DocumentoId is used as chosen in the Probador. Otherwise the
                    ' newest document matching this format's query is used.
                    Dim documento = If(req.DocumentoId > 0, req.DocumentoId, PrimerDocumentoDeFormato(codigo))
                    If documento <= 0 Then
                        Return Results.Ok(New TextoTicketResponseDTO With {
                            .Texto = "Todavia no hay ningun documento real de este formato con el cual verlo."})
                    End If
                    ' The edited values are wrapped in a DTO with Activo forced to True and handed
                    ' to ProbandoPlantilla. The Return inside Using still disposes the returned
                    ' object, but only after TextoDeFormato has built the text. Disposal also
                    ' happens if the builder throws.
                    Using PlantillaTicketPos.ProbandoPlantilla(New PlantillaTicketPos.PlantillaTicketDTO With {
                        .Id = f.Id, .Codigo = If(f.Codigo, ""), .Nombre = If(f.Nombre, ""),
                        .Descripcion = If(f.Descripcion, ""), .Ancho = f.Ancho, .Negrita = f.Negrita,
                        .EscalaLetra = f.EscalaLetra, .Cuerpo = If(f.Cuerpo, ""), .EmpresaId = f.EmpresaId,
                        .Activo = True, .Fuente = f.Fuente, .TamanoLetra = f.TamanoLetra, .Cursiva = f.Cursiva})
                        Return Results.Ok(New TextoTicketResponseDTO With {
                            .Texto = TextoDeFormato(codigo, documento)})
                    End Using
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub

    ' Los documentos del modulo que maneja cada formato. Trae id, tipo, serie,
    ' folio, fecha, cliente y total: con eso la lista se entiende aunque en la
    ' caja haya documentos de todos los tipos. Quienes llaman reemplazan @q (folio o
    ' pedazo de serie, cliente o importe exacto) y @l (pedazo de cliente o serie).
    Private Function SqlDocumentosDeFormato(codigo As String) As String

        ' porTipos queries ven_documentos by document type. The client column falls back to the
        ' supplier name, and NULLIF makes an empty client name fall through too. filtroTipo is
        ' pasted into the SQL text, so only the fixed strings in the Select below are passed. The
        ' user's code only chooses a branch and never reaches the SQL.
        Dim porTipos = Function(filtroTipo As String) _
            "SELECT d.id, COALESCE(t.nombre,''), COALESCE(d.serie,''), d.folio, d.fecha, " &
            "COALESCE(NULLIF(cl.nombre,''), pv.nombre, ''), d.total " &
            "FROM ven_documentos d " &
            "INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
            "LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id " &
            "LEFT JOIN cat_proveedores pv ON pv.id = d.proveedor_id " &
            "WHERE " & filtroTipo & " AND (@q = '' OR d.folio::text = @q OR " &
            "COALESCE(d.serie,'') ILIKE @l OR COALESCE(cl.nombre,'') ILIKE @l OR " &
            "COALESCE(pv.nombre,'') ILIKE @l) " &
            "ORDER BY d.id DESC LIMIT @n"

        ' porMovimiento lists cash-box movements. It has no serie, and the folio column repeats
        ' m.id. The search matches the id, the movement type or the recipient name.
        Dim porMovimiento = Function(filtro As String) _
            "SELECT m.id, m.tipo_movimiento, '', m.id, m.fecha, " &
            "COALESCE(m.recibe_nombre,''), m.importe " &
            "FROM ven_caja_movimientos m WHERE " & filtro & " AND (@q = '' OR " &
            "m.id::text = @q OR m.tipo_movimiento ILIKE @l OR " &
            "COALESCE(m.recibe_nombre,'') ILIKE @l) " &
            "ORDER BY m.id DESC LIMIT @n"

        ' porSesion lists cash sessions. Because the WHERE starts with TRUE, extra must be empty
        ' or begin with AND. For example, "" yields "WHERE TRUE  AND (...)". The total expression
        ' is supplied by the caller.
        Dim porSesion = Function(extra As String, total As String) _
            "SELECT s.id, 'Turno', '', s.id, s.fecha_apertura, " &
            "COALESCE(c.codigo::text,''), " & total & " " &
            "FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id " &
            "WHERE TRUE " & extra & " AND (@q = '' OR s.id::text = @q OR " &
            "COALESCE(c.codigo::text,'') ILIKE @l) " &
            "ORDER BY s.id DESC LIMIT @n"

        ' A null code becomes "" and, like any unknown code, falls to Case Else and lists sales.
        ' This matches TextoDeFormato, whose default builder is also the sale ticket.
        Select Case (If(codigo, "")).ToUpperInvariant()
            Case "VALE_DEVOLUCION"
                Return porTipos("t.genero = 'DEVOLUCION' AND d.proveedor_id IS NULL")
            Case "COMPRA"
                Return porTipos("t.genero = 'COMPRA'")
            Case "ENTRADA_INVENTARIO"
                Return porTipos("t.genero = 'INVENTARIO' AND t.naturaleza = 'CARGO'")
            Case "SALIDA_INVENTARIO"
                Return porTipos("t.genero = 'INVENTARIO' AND t.naturaleza = 'ABONO'")
            Case "PRODUCCION"
                Return porTipos("t.genero = 'PRODUCCION'")
            Case "MAQUILA"
                Return porTipos("t.genero = 'MAQUILA'")
            Case "TRASPASO"
                Return porTipos("t.genero IN ('INVENTARIO','LOGISTICA')")
            Case "RECIBO_COBRANZA"
                Return porTipos("t.genero IN ('COBRANZA','PAGO') AND t.naturaleza = 'ABONO'")
            Case "GASTO"
                Return porTipos("t.genero = 'GASTO'")
            Case "PAGARE"
                Return porTipos("t.genero = 'VENTA' AND d.cliente_id IS NOT NULL")
            Case "ENVIO"
                ' Los envios son tickets abiertos: aun no son venta.
                Return "SELECT t.id, 'Envio', '', t.id, t.creado_en, " &
                       "COALESCE(t.nombre,''), t.total FROM ven_tickets_abiertos t " &
                       "WHERE (@q = '' OR t.id::text = @q OR COALESCE(t.nombre,'') ILIKE @l) " &
                       "ORDER BY t.id DESC LIMIT @n"
            ' Opening and closing share one list of sessions, showing the recorded difference as
            ' the total.
            Case "APERTURA_CAJA", "CORTE_CAJA"
                Return porSesion("", "COALESCE(s.diferencia,0)")
            ' Only sessions short on cash are listed, using the audited difference when present.
            ' For example, diferencia_auditada NULL and diferencia -50 is listed with total -50.
            ' Audited 0 with raw -50 is left out.
            Case "PAGARE_FALTANTE"
                Return porSesion("AND COALESCE(s.diferencia_auditada, s.diferencia, 0) < 0",
                    "COALESCE(s.diferencia_auditada, s.diferencia, 0)")
            Case "ARQUEO_CAJA"
                ' Cash counts have no text to search. Both callers always send @l with at least
                ' "%%", so @l = '' is never true. With search text, only an exact id match is
                ' returned.
                Return "SELECT a.id, 'Arqueo de caja', '', a.id, a.fecha, '', " &
                       "COALESCE(a.diferencia,0) FROM ven_caja_arqueos a " &
                       "WHERE (@q = '' OR a.id::text = @q OR @l = '') " &
                       "ORDER BY a.id DESC LIMIT @n"
            Case "ARQUEO_TESORERIA"
                Return "SELECT a.id, 'Arqueo de tesoreria', '', a.id, a.fecha, '', " &
                       "COALESCE(a.diferencia,0) FROM tes_arqueos a " &
                       "WHERE (@q = '' OR a.id::text = @q OR @l = '') " &
                       "ORDER BY a.id DESC LIMIT @n"
            ' Treasury movements are searched by exact id or by a fragment of the movement type.
            ' The client column stays empty.
            Case "MOVIMIENTO_TESORERIA"
                Return "SELECT m.id, m.tipo_movimiento, '', m.id, m.fecha, '', m.importe " &
                       "FROM tes_movimientos_tesoreria m " &
                       "WHERE (@q = '' OR m.id::text = @q OR m.tipo_movimiento ILIKE @l) " &
                       "ORDER BY m.id DESC LIMIT @n"
            Case "MOVIMIENTO_CAJA"
                ' Plain cash movements are those without a spending concept and whose type is in
                ' the listed set. GASTO_CAJA below takes the ones that have a concept.
                Return porMovimiento("m.concepto_gasto_id IS NULL AND m.tipo_movimiento IN " &
                       "('RETIRO','DEPOSITO','CANCELA_RETIRO','CANCELA_DEPOSITO','PAGO_CXP')")
            Case "GASTO_CAJA"
                Return porMovimiento("m.concepto_gasto_id IS NOT NULL")
            Case "PAGARE_PRESTAMO"
                ' Only cash movements referenced by a payroll loan are listed. Their ticket is
                ' built by the same builder as the other cash movements.
                Return porMovimiento("EXISTS (SELECT 1 FROM nom_prestamos p WHERE p.caja_movimiento_id = m.id)")
            Case "VALE_PRESTAMO"
                ' Loan rows use the employee name as the client and the loan's full amount as the
                ' total.
                Return "SELECT p.id, 'Prestamo', '', p.id, p.fecha_prestamo, " &
                       "COALESCE(e.nombre,''), p.monto_total FROM nom_prestamos p " &
                       "LEFT JOIN nom_empleados e ON e.id = p.empleado_id " &
                       "WHERE (@q = '' OR p.id::text = @q OR COALESCE(e.nombre,'') ILIKE @l) " &
                       "ORDER BY p.id DESC LIMIT @n"
            Case Else
                Return porTipos("t.genero = 'VENTA'")
        End Select
    End Function

    ' El documento real mas reciente del modulo, para simular el formato sin que el
    ' usuario tenga que escoger uno: siempre hay todo lo que necesita el ticket.
    Private Function PrimerDocumentoDeFormato(codigo As String) As Long
        ' An empty result returns 0, which the caller shows as a message that there is no
        ' document; an error reaches the caller.
        Try
            ' The same query as the Probador list is reused with no filter and a limit of 1.
            ' ExecuteScalar takes the first column of the first row, which is the newest id
            ' because every branch orders by id descending.
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using comando As New NpgsqlCommand(SqlDocumentosDeFormato(codigo), cn)
                    comando.Parameters.AddWithValue("@q", "")
                    ' With @q empty the filter is already off. "%%" just gives @l a value that
                    ' matches any text.
                    comando.Parameters.AddWithValue("@l", "%%")
                    comando.Parameters.AddWithValue("@n", 1)
                    Dim valor = comando.ExecuteScalar()
                    If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then
                        Return Convert.ToInt64(valor)
                    End If
                End Using
            End Using
        Catch
            Throw
        End Try
        Return 0
    End Function

    ' El texto del formato para el documento elegido en el Probador. Los formatos
    ' hermanos (movimientos de caja, gastos de caja y pagares de prestamo) comparten
    ' el mismo constructor de ticket.
    Private Function TextoDeFormato(codigo As String, id As Long) As String
        ' The code arrives upper-cased. Codes without their own case, such as COMPRA,
        ' VALE_DEVOLUCION or the inventory ones, are built with the sale ticket builder.
        Select Case codigo
            Case "ENVIO" : Return TicketsAbiertosPos.ConstruirTextoEnvio(id)
            Case "PAGARE" : Return TicketServerPos.ConstruirTextoPagare(id)
            Case "PAGARE_FALTANTE" : Return TicketServerPos.ConstruirTextoPagareFaltante(id)
            Case "APERTURA_CAJA" : Return TicketServerPos.ConstruirTextoAperturaCaja(id)
            Case "CORTE_CAJA" : Return TicketServerPos.ConstruirTextoCorte(id)
            Case "RECIBO_COBRANZA" : Return TicketServerPos.ConstruirTextoReciboCobranza(id)
            ' CInt throws an OverflowException for ids beyond the Integer range, and the simulate
            ' handler turns that into a 400.
            Case "VALE_PRESTAMO" : Return TicketServerPos.ConstruirTextoValePrestamo(CInt(id))
            Case "MOVIMIENTO_CAJA", "GASTO_CAJA", "PAGARE_PRESTAMO" : Return TicketServerPos.ConstruirTextoMovimientoCaja(id)
            Case "ARQUEO_CAJA" : Return TicketServerPos.ConstruirTextoArqueoCaja(id)
            Case "ARQUEO_TESORERIA" : Return TicketServerPos.ConstruirTextoArqueoTesoreria(id)
            Case "MOVIMIENTO_TESORERIA" : Return TicketServerPos.ConstruirTextoMovimientoTesoreria(id)
            Case "GASTO" : Return TicketServerPos.ConstruirTextoGasto(id)
            Case "TRASPASO" : Return TicketTraspasosServerPos.ConstruirTextoDocumentoTraspaso(id)
            Case Else : Return TicketServerPos.ConstruirTextoTicket(id)
        End Select
    End Function

    ''' <summary>
    ''' AWeb copies a stored format into the web shape. It renames ModificadoLocalmente to
    ''' ModificadaAqui and adds the module name and order, which ModuloDe derives from the code as a
    ''' pair.
    ''' </summary>
    Private Function AWeb(p As PlantillaTicketPos.PlantillaTicketDTO) As PlantillaTicketDTOWeb
        Dim modulo = PlantillaTicketPos.ModuloDe(p.Codigo)
        Return New PlantillaTicketDTOWeb With {
            .Modulo = modulo.Item1,
            .OrdenModulo = modulo.Item2,
            .Id = p.Id, .Codigo = p.Codigo, .Nombre = p.Nombre,
            .Descripcion = p.Descripcion, .Ancho = p.Ancho, .Negrita = p.Negrita,
            .EscalaLetra = p.EscalaLetra, .Cuerpo = p.Cuerpo, .EmpresaId = p.EmpresaId,
            .Version = p.Version, .Activo = p.Activo, .ModificadaAqui = p.ModificadoLocalmente,
            .ActualizacionDisponible = p.ActualizacionDisponible,
            .Fuente = p.Fuente, .TamanoLetra = p.TamanoLetra, .Cursiva = p.Cursiva
        }
    End Function

    ''' <summary>
    ''' Finds the newest sale by id, among types whose genre is exactly VENTA. Types with a null
    ''' genre are excluded by the COALESCE. Any error is swallowed and yields 0, so the preview
    ''' shows the no-sales message instead of a 400.
    ''' </summary>
    Private Function UltimaVenta() As Long
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using comando As New NpgsqlCommand(
                "SELECT d.id FROM ven_documentos d " &
                "INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
                "WHERE COALESCE(t.genero,'') = 'VENTA' ORDER BY d.id DESC LIMIT 1", cn)
                    Dim valor = comando.ExecuteScalar()
                    If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then
                        Return Convert.ToInt64(valor)
                    End If
                End Using
            End Using
        Catch
        End Try
        Return 0
    End Function
End Module
End Namespace
