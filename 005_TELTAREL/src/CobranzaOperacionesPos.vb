Public Module CobranzaOperacionesPos

    ' Helpers de naming por familia (el patron del motor).
    Private Function ColumnaEntidad(familia As FamiliaCobranza) As String
        ' Any family other than Proveedor takes the client column. The result is concatenated into
        ' SQL, so it must stay one of these fixed column names.
        Return If(familia = FamiliaCobranza.Proveedor, "proveedor_id", "cliente_id")
    End Function

    Private Function CodigoAnticipo(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor, "AS0102", "DE0102")
    End Function

    ' Filtro de catalogo del anticipo. En cliente solo el codigo exacto; en
    ' proveedor tambien cualquier documento de CxP que NO sea un cargo.
    Private Function FiltroCredito(familia As FamiliaCobranza) As String
        ' Only Cliente gets the exact-code filter; any other family falls to the wider supplier
        ' filter. The fragment expects the catalog joined as alias t and a bound @codigo
        ' parameter.
        If familia = FamiliaCobranza.Cliente Then
            Return "t.codigo=@codigo::citext"
        End If
        ' On the supplier side, any CxP document whose nature is not CARGO counts as credit.
        ' Listing, applying and reversing all accept those documents as well as the advance code.
        Return "(t.codigo=@codigo::citext OR (t.afecta_cxc_cxp=true AND t.naturaleza<>'CARGO'))"
    End Function

    Private Function CodigoBonificacion(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor, "AE0202", "DS0202")
    End Function

    Private Function CodigoChequeDevuelto(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor, "AE0301", "DS0301")
    End Function

    Private Function CodigoDocumentoDeDinero(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor, "AS0101", "DE0101")
    End Function

    ' El dinero del anticipo de proveedor SALE de caja/banco y el de cliente ENTRA.
    Private Function NaturalezaCajaAnticipo(familia As FamiliaCobranza) As String
        ' This value drives both the cash effect and the treasury sign in MoverTesoreria, where
        ' only INGRESO adds.
        Return If(familia = FamiliaCobranza.Proveedor, "EGRESO", "INGRESO")
    End Function

    Private Function TipoTesoreriaAnticipo(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor, "ANTICIPO_CXP", "ANTICIPO_CXC")
    End Function

    ' Tabla de aplicaciones de la familia.
    Friend Function TablaAplicaciones(familia As FamiliaCobranza) As String
        ' This name is concatenated into INSERT, SELECT and DELETE statements. Both tables are
        ' used with the same columns: documento_pago_id, documento_cargo_id, importe_aplicado and
        ' usuario_id.
        Return If(familia = FamiliaCobranza.Proveedor, "cxp_documentos_aplicaciones", "cxc_documentos_aplicaciones")
    End Function

    Private Function NombreEntidad(familia As FamiliaCobranza) As String
        Return If(familia = FamiliaCobranza.Proveedor, "proveedor", "cliente")
    End Function

    ''' <summary>
    ''' Registra el anticipo — el importe que llega antes de que haya ninguna
    ''' factura — y lo deja disponible para aplicarse despues.
    '''
    ''' El dinero del anticipo sale o entra de UN solo canal, o la caja del dia
    ''' o una cuenta de tesoreria (cheques de terceros, SPEI), y eso lo eliges al
    ''' capturar -- no es una regla fija de TELTAREL. Si llega por caja, suma al
    ''' arqueo del dia como cualquier otro cobro o pago; si llega por tesoreria,
    ''' mueve la cuenta y no suma al arqueo.
    ''' </summary>
    Public Function RegistrarAnticipo(familia As FamiliaCobranza, _
            entidadId As Integer, sucursalId As Integer, usuarioId As Integer, _
            importe As Decimal, concepto As String, _
            Optional formaPagoId As Integer? = Nothing, _
            Optional cajaSesionId As Long? = Nothing, _
            Optional repositorioFinancieroId As Integer? = Nothing, _
            Optional fechaOperacion As Date? = Nothing) As Long

        ' These checks are repeated in RegistrarAnticipoEnTransaccion; here they fail before a
        ' connection is opened.
        If importe <= 0 Then Throw New ArgumentException("El importe del anticipo debe ser mayor a cero.")
        If cajaSesionId.HasValue AndAlso repositorioFinancieroId.HasValue Then
            Throw New InvalidOperationException("El anticipo entra por caja o por una cuenta de tesoreria, no por las dos.")
        End If
        If Not cajaSesionId.HasValue AndAlso Not repositorioFinancieroId.HasValue Then
            Throw New InvalidOperationException("Indica de donde sale o entra el dinero del anticipo: una caja abierta o una cuenta de tesoreria.")
        End If
        Dim codigo = CodigoAnticipo(familia)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim anticipoId = RegistrarAnticipoEnTransaccion(cn, tx, familia, entidadId, sucursalId, usuarioId, importe, concepto, _
                                                                   formaPagoId, cajaSesionId, repositorioFinancieroId, fechaOperacion, False)
                    tx.Commit()
                    ' The audit entry is written only after the commit, so an advance that rolls
                    ' back leaves no log entry.
                    Bitacora.RegistrarBitacora("ANTICIPO_" & If(familia = FamiliaCobranza.Cliente, "CLIENTE", "PROVEEDOR"),
                                               "documentos", anticipoId, NombreEntidad(familia) & " " & entidadId & " importe " & importe.ToString("N2"))
                    Return anticipoId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' Variante transaccional: registra el anticipo dentro de una transaccion
    ' abierta por quien llama.
    Friend Function RegistrarAnticipoEnTransaccion(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction, _
            familia As FamiliaCobranza, entidadId As Integer, sucursalId As Integer, usuarioId As Integer, _
            importe As Decimal, concepto As String, _
            Optional formaPagoId As Integer? = Nothing, _
            Optional cajaSesionId As Long? = Nothing, _
            Optional repositorioFinancieroId As Integer? = Nothing, _
            Optional fechaOperacion As Date? = Nothing, _
            Optional desdeRuta As Boolean = False) As Long

        ' Callers that share a transaction skip the public wrapper, so the same rules are enforced
        ' again here. Commit and rollback belong to the caller.
        If importe <= 0 Then Throw New ArgumentException("El importe del anticipo debe ser mayor a cero.")
        If cajaSesionId.HasValue AndAlso repositorioFinancieroId.HasValue Then
            Throw New InvalidOperationException("El anticipo entra por caja o por una cuenta de tesoreria, no por las dos.")
        End If
        ' El candado del dueno del efectivo aplica al anticipo de proveedor pagado
        ' desde tesoreria; se omite cuando viene de ruta o lleva fecha de operacion.
        If familia = FamiliaCobranza.Proveedor AndAlso repositorioFinancieroId.HasValue AndAlso Not desdeRuta AndAlso Not fechaOperacion.HasValue Then
            TesoreriaPos.ExigirDuenoDelEfectivo(cn, tx, repositorioFinancieroId.Value, usuarioId)
        End If
        If Not cajaSesionId.HasValue AndAlso Not repositorioFinancieroId.HasValue Then
            Throw New InvalidOperationException("Indica de donde sale o entra el dinero del anticipo: una caja abierta o una cuenta de tesoreria.")
        End If
        Dim codigo = CodigoAnticipo(familia)

        Dim tipo = MotorDocumentosPos.ObtenerTipoDocumento(cn, codigo, tx)
        MotorDocumentosPos.ValidarEfectoCxCCxP(tipo)
        ' On the treasury path cajaSesionId is Nothing and is passed as such.
        Dim folio = DocumentosPos.ObtenerSiguienteFolioPorSesion(cn, tx, sucursalId, tipo.Id, cajaSesionId)

        Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
        Dim docId As Long
        Dim obs As String
        ' El anticipo nace con su saldo completo, disponible para aplicarse a
        ' cualquier cargo despues.
        Using iDoc As New Npgsql.NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, " & _
             ColumnaEntidad(familia) & ", usuario_id, caja_sesion_id, moneda_id, total, saldo, estatus, observaciones" & _
             If(fechaOperacion.HasValue, ", fecha", "") & _
             ") VALUES (@tipo,@suc,@folio,@serie,@ent,@usr,@caja,@mon,@imp,@imp,'ABIERTO',@obs" & _
             If(fechaOperacion.HasValue, ", @fec", "") & ")", cn)
            iDoc.Transaction = tx
            ' The fecha column and its @fec value are appended under the same condition in both
            ' lists. They must stay paired or the column and value counts diverge.
            If fechaOperacion.HasValue Then iDoc.Parameters.AddWithValue("@fec", fechaOperacion.Value)
            iDoc.Parameters.AddWithValue("@tipo", tipo.Id)
            iDoc.Parameters.AddWithValue("@suc", sucursalId)
            iDoc.Parameters.AddWithValue("@folio", folio.Item2)
            iDoc.Parameters.AddWithValue("@serie", folio.Item1)
            iDoc.Parameters.AddWithValue("@ent", entidadId)
            iDoc.Parameters.AddWithValue("@usr", usuarioId)
            iDoc.Parameters.AddWithValue("@caja", If(cajaSesionId.HasValue, CType(cajaSesionId.Value, Object), DBNull.Value))
            iDoc.Parameters.AddWithValue("@mon", monedaId)
            ' @imp fills both total and saldo, so the advance starts fully available, e.g. total
            ' 500.00 and saldo 500.00.
            iDoc.Parameters.AddWithValue("@imp", importe)
            ' A blank or whitespace concept is stored as NULL.
            iDoc.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(concepto), DirectCast(DBNull.Value, Object), DirectCast(concepto, Object)))
            iDoc.ExecuteNonQuery()
            docId = CompatibilidadPg.LastInsertedId(iDoc)
        End Using

        ' The payment-method line is written only when a method is given, and its amount is always
        ' the whole advance.
        If formaPagoId.HasValue Then
            Using iPago As New Npgsql.NpgsqlCommand("INSERT INTO ven_documentos_pagos (documento_id, forma_pago_id, importe) VALUES (@doc,@fp,@imp)", cn)
                iPago.Transaction = tx
                iPago.Parameters.AddWithValue("@doc", docId)
                iPago.Parameters.AddWithValue("@fp", formaPagoId.Value)
                iPago.Parameters.AddWithValue("@imp", importe)
                iPago.ExecuteNonQuery()
            End Using
        End If

        obs = "Anticipo " & FolioDocumento.Formatear(folio.Item1, folio.Item2)
        ' Exactly one branch runs, as guaranteed by the checks above. Cash goes through the
        ' session effect and counts in that day's cash count; treasury moves the account balance
        ' instead.
        If cajaSesionId.HasValue Then
            MotorDocumentosPos.AplicarEfectoCaja(cn, tx, tipo, cajaSesionId, importe, docId, _
                "ANTICIPO", NaturalezaCajaAnticipo(familia), obs, usuarioId, False)
        Else
            MoverTesoreria(cn, tx, repositorioFinancieroId.Value, TipoTesoreriaAnticipo(familia), _
                NaturalezaCajaAnticipo(familia), importe, docId, obs, usuarioId)
        End If

        ' El estado de cuenta se reconstruye contra la familia.
        LedgerCobranzaPos.Reconstruir(cn, tx, familia, entidadId)
        Return docId
    End Function

    ''' <summary>
    ''' Lista los anticipos que aun tienen credito disponible para esa entidad.
    ''' Se alimenta del saldo, asi que aparecen y desaparecen solos conforme se
    ''' van aplicando.
    ''' </summary>
    Public Function ObtenerAnticiposDisponibles(familia As FamiliaCobranza, entidadId As Integer) As List(Of DocumentoAbiertoDTO)
        Dim lista As New List(Of DocumentoAbiertoDTO)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand( _
                "SELECT d.id, d.sucursal_id, d.folio, d.fecha, d.total, d.saldo, COALESCE(d.serie,''), t.nombre" & vbCrLf & _
                "FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" & vbCrLf & _
                "WHERE " & FiltroCredito(familia) & " AND d." & ColumnaEntidad(familia) & "=@ent AND d.estatus='ABIERTO' AND d.saldo > 0" & vbCrLf & _
                "ORDER BY d.fecha", cn)
                ' @codigo is bound for both families. On the supplier side it matches the advance
                ' code alongside any non-CARGO CxP document.
                cmd.Parameters.AddWithValue("@codigo", CodigoAnticipo(familia))
                cmd.Parameters.AddWithValue("@ent", entidadId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ' Only ABIERTO documents with a positive saldo are read. A fully applied
                        ' advance drops out and comes back if an application is reversed. The
                        ' serie is coalesced so GetString never sees NULL.
                        lista.Add(New DocumentoAbiertoDTO With {
                            .DocumentoId = rd.GetInt64(0),
                            .Folio = FolioDocumento.Formatear(rd.GetString(6), rd.GetInt64(2)),
                            .Fecha = rd.GetDateTime(3),
                            .Total = rd.GetDecimal(4),
                            .Saldo = rd.GetDecimal(5),
                            .Tipo = rd.GetString(7)
                        })
                    End While
                End Using
            End Using
        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Aplica un anticipo contra uno o varios cargos de la misma entidad. NO toma
    ''' dinero nuevo: reparte el credito que ya entro. El anticipo baja, el cargo
    ''' baja y queda la aplicacion como rastro. Es generico: la usa cobranza de
    ''' cliente (DE0102 contra documentos de CxC) y pago a proveedor (AS0102 contra
    ''' CxP). Lanza excepcion si cualquier cosa es inconsistente.
    ''' </summary>
    Public Function AplicarAnticipo(familia As FamiliaCobranza, anticipoId As Long, usuarioId As Integer, _
            aplicaciones As List(Of Tuple(Of Long, Decimal))) As Decimal

        If aplicaciones Is Nothing OrElse aplicaciones.Count = 0 Then
            Throw New InvalidOperationException("No indicaste a que documentos aplicar el anticipo.")
        End If

        ' The sum is checked before the per-line sign check in the loop. A list mixing positive
        ' and negative amounts passes here and only fails inside the transaction, which then rolls
        ' back.
        Dim totalAplicadoGlobal = aplicaciones.Sum(Function(a) a.Item2)
        If totalAplicadoGlobal <= 0 Then Throw New InvalidOperationException("El importe a aplicar debe ser mayor a cero.")

        Dim colEnt = ColumnaEntidad(familia)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' 1) El anticipo, bloqueado.
                    Dim saldoAnticipo As Decimal
                    Dim entidadAnticipo As Integer
                    ' FOR UPDATE holds the advance row until commit. A concurrent application of
                    ' the same advance waits and then reads the reduced saldo.
                    Using c1 As New Npgsql.NpgsqlCommand( _
                        "SELECT d.saldo, d." & colEnt & " FROM ven_documentos d" & vbCrLf & _
                        "INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" & vbCrLf & _
                        "WHERE d.id=@id AND " & FiltroCredito(familia) & " AND d.estatus='ABIERTO' FOR UPDATE", cn)
                        c1.Transaction = tx
                        c1.Parameters.AddWithValue("@id", anticipoId)
                        c1.Parameters.AddWithValue("@codigo", CodigoAnticipo(familia))
                        Using r = c1.ExecuteReader()
                            If Not r.Read() Then Throw New InvalidOperationException("El anticipo no existe o ya no tiene credito disponible.")
                            saldoAnticipo = r.GetDecimal(0)
                            ' A NULL entity reads as 0, and each charge goes through the same
                            ' mapping before the comparison.
                            entidadAnticipo = If(r.IsDBNull(1), 0, r.GetInt32(1))
                        End Using
                    End Using

                    ' This is checked against the whole list before any charge is touched, so a
                    ' failure here leaves nothing written.
                    If totalAplicadoGlobal > saldoAnticipo Then
                        Throw New InvalidOperationException("Estas aplicando " & totalAplicadoGlobal.ToString("N2") & " pero el anticipo solo tiene " & saldoAnticipo.ToString("N2") & " disponible.")
                    End If

                    ' 2) Cada cargo, validado y bloqueado.
                    For Each a In aplicaciones
                        Dim cargoId = a.Item1
                        Dim importe = a.Item2
                        If importe <= 0 Then Throw New InvalidOperationException("Hay un importe aplicado en cero o negativo.")

                        Dim saldoCargo As Decimal
                        Dim entidadCargo As Integer
                        ' Reads inside the same transaction see the updates from earlier
                        ' iterations. A charge listed twice is therefore checked against its
                        ' already reduced saldo, and fails if the first line settled it.
                        Using c2 As New Npgsql.NpgsqlCommand( _
                            "SELECT d.saldo, d." & colEnt & " FROM ven_documentos d" & vbCrLf & _
                            "INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" & vbCrLf & _
                            "WHERE d.id=@id AND t.afecta_cxc_cxp=true AND t.naturaleza='CARGO' AND d.estatus='ABIERTO' FOR UPDATE", cn)
                            c2.Transaction = tx
                            c2.Parameters.AddWithValue("@id", cargoId)
                            Using r = c2.ExecuteReader()
                                If Not r.Read() Then
                                    Throw New InvalidOperationException("El documento " & cargoId & " no existe, no es una deuda o ya esta liquidado.")
                                End If
                                saldoCargo = r.GetDecimal(0)
                                entidadCargo = If(r.IsDBNull(1), 0, r.GetInt32(1))
                            End Using
                        End Using

                        If entidadCargo <> entidadAnticipo Then
                            Throw New InvalidOperationException("El documento " & cargoId & " no es del mismo " & NombreEntidad(familia) & " que el anticipo.")
                        End If
                        If importe > saldoCargo Then
                            Throw New InvalidOperationException("El importe aplicado (" & importe.ToString("N2") & ") excede el saldo pendiente (" & saldoCargo.ToString("N2") & ") del documento " & cargoId & ".")
                        End If

                        Using iApp As New Npgsql.NpgsqlCommand( _
                            "INSERT INTO " & TablaAplicaciones(familia) & " (documento_pago_id, documento_cargo_id, importe_aplicado, usuario_id) VALUES (@pago,@cargo,@imp,@usr)", cn)
                            iApp.Transaction = tx
                            iApp.Parameters.AddWithValue("@pago", anticipoId)
                            iApp.Parameters.AddWithValue("@cargo", cargoId)
                            iApp.Parameters.AddWithValue("@imp", importe)
                            iApp.Parameters.AddWithValue("@usr", usuarioId)
                            iApp.ExecuteNonQuery()
                        End Using

                        ActualizarSaldo(cn, tx, cargoId, saldoCargo - importe)
                    Next

                    ' 3) El saldo del anticipo baja por TODO el importe aplicado.
                    ActualizarSaldo(cn, tx, anticipoId, saldoAnticipo - totalAplicadoGlobal)

                    ' El estado de cuenta se reconstruye desde estas aplicaciones.
                    LedgerCobranzaPos.Reconstruir(cn, tx, familia, entidadAnticipo)

                    tx.Commit()

                    Bitacora.RegistrarBitacora("APLICAR_ANTICIPO", "documentos", anticipoId,
                                               CStr(aplicaciones.Count) & " documento(s) por " & totalAplicadoGlobal.ToString("N2"))
                    ' The result is the remainder computed in memory, not read back from the row.
                    ' For example, 1000.00 minus 650.00 applied returns 350.00.
                    Return saldoAnticipo - totalAplicadoGlobal
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Lista las aplicaciones de un anticipo: a que cargo se aplico cada
    ''' importe. La alimenta la tabla de aplicaciones de cada familia.
    ''' </summary>
    Public Function ObtenerAplicacionesDeAnticipo(familia As FamiliaCobranza, anticipoId As Long) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only lines still present are listed. Reversing an application deletes its lines, so
            ' a reversed application disappears here. The LEFT JOIN keeps lines whose user row is
            ' missing, with an empty aplico.
            Using da As New Npgsql.NpgsqlDataAdapter( _
                "SELECT ap.documento_cargo_id, td.nombre tipo," & vbCrLf & _
                "       " & FolioDocumento.FragmentoSql("d") & " folio," & vbCrLf & _
                "       ap.fecha, ap.importe_aplicado, d.total total_documento, d.saldo saldo_documento, d.estatus," & vbCrLf & _
                "       COALESCE(u.nombre,'') aplico" & vbCrLf & _
                "FROM " & TablaAplicaciones(familia) & " ap" & vbCrLf & _
                "INNER JOIN ven_documentos d ON d.id = ap.documento_cargo_id" & vbCrLf & _
                "INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & vbCrLf & _
                "LEFT JOIN sis_usuarios u ON u.id = ap.usuario_id" & vbCrLf & _
                "WHERE ap.documento_pago_id = @id" & vbCrLf & _
                "ORDER BY ap.fecha", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", anticipoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Revierte una aplicacion de anticipo a cargo. El importe vuelve al saldo del
    ''' anticipo y al del cargo, se borra la linea de aplicacion y queda la bitacora
    ''' con el motivo. Devuelve el nuevo saldo del anticipo.
    ''' </summary>
    Public Function DesaplicarAnticipo(familia As FamiliaCobranza, anticipoId As Long, _
            documentoId As Long, usuarioId As Integer, motivo As String) As Decimal

        If String.IsNullOrWhiteSpace(motivo) Then
            Throw New InvalidOperationException("Debes indicar el motivo para deshacer la aplicacion del anticipo.")
        End If
        Dim colEnt = ColumnaEntidad(familia)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' 1) El anticipo, bloqueado.
                    Dim saldoAnticipo, totalAnticipo As Decimal
                    Dim entidadAnticipo As Integer
                    ' Unlike AplicarAnticipo, this lookup does not require the advance to be
                    ' ABIERTO. A fully applied advance is LIQUIDADO and must still be reversible;
                    ' only CANCELADO is refused.
                    Using c1 As New Npgsql.NpgsqlCommand( _
                        "SELECT d.saldo, d.total, d." & colEnt & ", d.estatus FROM ven_documentos d" & vbCrLf & _
                        "INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" & vbCrLf & _
                        "WHERE d.id=@id AND " & FiltroCredito(familia) & " FOR UPDATE", cn)
                        c1.Transaction = tx
                        c1.Parameters.AddWithValue("@id", anticipoId)
                        c1.Parameters.AddWithValue("@codigo", CodigoAnticipo(familia))
                        Using r = c1.ExecuteReader()
                            If Not r.Read() Then
                                Throw New InvalidOperationException("Ese documento no es un anticipo de " & NombreEntidad(familia) & ".")
                            End If
                            saldoAnticipo = r.GetDecimal(0)
                            totalAnticipo = r.GetDecimal(1)
                            entidadAnticipo = If(r.IsDBNull(2), 0, r.GetInt32(2))
                            If r.GetString(3) = "CANCELADO" Then Throw New InvalidOperationException("Ese anticipo esta cancelado.")
                        End Using
                    End Using

                    ' 2) Lo aplicado: todas las lineas de esta pareja.
                    Dim totalAplicado As Decimal = 0D
                    ' Several lines can exist for the same advance and charge, one per application
                    ' call. All of them are summed here and all are deleted together below.
                    Using c2 As New Npgsql.NpgsqlCommand( _
                        "SELECT importe_aplicado FROM " & TablaAplicaciones(familia) & _
                        " WHERE documento_pago_id=@anticipo AND documento_cargo_id=@doc FOR UPDATE", cn)
                        c2.Transaction = tx
                        c2.Parameters.AddWithValue("@anticipo", anticipoId)
                        c2.Parameters.AddWithValue("@doc", documentoId)
                        Using r = c2.ExecuteReader()
                            While r.Read()
                                totalAplicado += r.GetDecimal(0)
                            End While
                        End Using
                    End Using

                    ' This is reached when there are no lines for the pair, including a second
                    ' reversal after the lines were already deleted.
                    If totalAplicado <= 0 Then
                        Throw New InvalidOperationException("Ese anticipo no esta aplicado a ese documento -- revisa si ya se deshizo antes.")
                    End If

                    ' 2bis) Si la factura ya tiene un CFDI de egreso vigente por
                    ' anticipo aplicado (VN0402), el SAT ya cuenta la aplicacion:
                    ' primero hay que cancelarlo. Solo la familia cliente genera
                    ' esos CFDI.
                    If familia = FamiliaCobranza.Cliente Then
                        ' Any non-cancelled VN0402 that references the charge blocks the reversal,
                        ' whether or not it is stamped.
                        Using cQ As New Npgsql.NpgsqlCommand( _
                            "SELECT " & FolioDocumento.FragmentoSql("e") & ", COALESCE(e.cfdi_uuid,'') FROM ven_documentos e" & vbCrLf & _
                            "INNER JOIN ven_tipos_documento t ON t.id=e.tipo_documento_id" & vbCrLf & _
                            "WHERE e.documento_referencia_id=@doc AND t.codigo=@tipo::citext AND e.estatus <> 'CANCELADO' LIMIT 1", cn)
                            cQ.Transaction = tx
                            cQ.Parameters.AddWithValue("@doc", documentoId)
                            cQ.Parameters.AddWithValue("@tipo", "VN0402") ' Nota de credito por anticipo
                            Using r = cQ.ExecuteReader()
                                If r.Read() Then
                                    Dim folioEgreso = r.GetString(0)
                                    Dim uuidEgreso = r.GetString(1)
                                    Throw New InvalidOperationException( _
                                        "Esa factura ya tiene su CFDI de egreso por anticipo aplicado (" & folioEgreso & _
                                        If(String.IsNullOrWhiteSpace(uuidEgreso), ", sin timbrar todavia", ", UUID " & uuidEgreso) & _
                                        "). Cancelalo primero: si no, el SAT sigue diciendo que ese anticipo se aplico a esta factura.")
                                End If
                            End Using
                        End Using
                    End If

                    ' 3) Regresar el importe a ese cargo.
                    Dim saldoCargo As Decimal
                    Dim estatusCargo As String
                    ' The charge is read with no type or status filter, so a LIQUIDADO charge is
                    ' accepted. It reopens through ActualizarSaldo once its saldo goes above
                    ' 0.005.
                    Using c3 As New Npgsql.NpgsqlCommand("SELECT saldo, estatus FROM ven_documentos WHERE id=@id FOR UPDATE", cn)
                        c3.Transaction = tx
                        c3.Parameters.AddWithValue("@id", documentoId)
                        Using r = c3.ExecuteReader()
                            If Not r.Read() Then Throw New InvalidOperationException("El documento " & documentoId & " no existe.")
                            saldoCargo = r.GetDecimal(0)
                            estatusCargo = r.GetString(1)
                            If estatusCargo = "CANCELADO" Then
                                Throw New InvalidOperationException("Ese documento esta cancelado: revivirle el saldo dejaria una deuda que ya no existe.")
                            End If
                        End Using
                    End Using
                    ' For example, saldo 0.00 plus 400.00 reversed gives 400.00 and status
                    ' ABIERTO.
                    ActualizarSaldo(cn, tx, documentoId, saldoCargo + totalAplicado)

                    ' 4) Regresar el credito al anticipo, sin pasar de su total.
                    Dim nuevoSaldoAnticipo = Math.Min(totalAnticipo, saldoAnticipo + totalAplicado)
                    ActualizarSaldo(cn, tx, anticipoId, nuevoSaldoAnticipo)

                    ' 5) Borrar las lineas de aplicacion de esta pareja.
                    Using c5 As New Npgsql.NpgsqlCommand( _
                        "DELETE FROM " & TablaAplicaciones(familia) & _
                        " WHERE documento_pago_id=@anticipo AND documento_cargo_id=@doc", cn)
                        c5.Transaction = tx
                        c5.Parameters.AddWithValue("@anticipo", anticipoId)
                        c5.Parameters.AddWithValue("@doc", documentoId)
                        c5.ExecuteNonQuery()
                    End Using

                    ' El estado de cuenta de esta entidad deja de incluir la aplicacion
                    ' deshecha.
                    LedgerCobranzaPos.Reconstruir(cn, tx, familia, entidadAnticipo)

                    tx.Commit()

                    Bitacora.RegistrarBitacora("DESAPLICAR_ANTICIPO_" & If(familia = FamiliaCobranza.Cliente, "CLIENTE", "PROVEEDOR"),
                                               "documentos", anticipoId, _
                                               "Documento " & documentoId & " importe " & totalAplicado.ToString("N2") & " -- Motivo: " & motivo)
                    ' The returned value is the capped saldo written above.
                    Return nuevoSaldoAnticipo
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Bonifica un saldo vencido: genera el documento de bonificacion DS0202
    ''' (cliente) o AE0202 (proveedor) con importe positivo, que se APLICA sobre el
    ''' documento original reduciendo su saldo. Queda ligado por
    ''' documento_referencia_id para la trazabilidad.
    ''' </summary>
    Public Function RegistrarBonificacion(familia As FamiliaCobranza, entidadId As Integer, sucursalId As Integer, usuarioId As Integer, _
                                       documentoReferenciaId As Long, importe As Decimal, concepto As String, _
                                       Optional fechaOperacion As Date? = Nothing, _
                                       Optional codigoTipo As String = Nothing) As Long
        If importe <= 0 Then Throw New ArgumentException("El importe de la bonificacion debe ser mayor a cero.")

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' BonificarEnTransaccion does not rebuild the account statement, so each
                    ' caller rebuilds it once the document exists.
                    Dim nuevoId As Long = BonificarEnTransaccion(cn, tx, familia, entidadId, sucursalId, _
                                              usuarioId, documentoReferenciaId, importe, concepto, _
                                              fechaOperacion, codigoTipo)

                    ' El estado de cuenta se reconstruye con la bonificacion.
                    LedgerCobranzaPos.Reconstruir(cn, tx, familia, entidadId)
                    tx.Commit()
                    Bitacora.RegistrarBitacora("BONIFICACION_" & If(familia = FamiliaCobranza.Cliente, "CLIENTE", "PROVEEDOR"),
                        "documentos", nuevoId, "Documento " & documentoReferenciaId & " importe " & importe.ToString("N2"))
                    Return nuevoId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Variante transaccional de la bonificacion: genera el documento DS0202
    ''' (cliente) o AE0202 (proveedor), lo aplica sobre el documento original y
    ''' reconstruye el estado de cuenta dentro de la transaccion de quien llama.
    ''' </summary>
    Friend Function RegistrarBonificacionEnTransaccion(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction, familia As FamiliaCobranza, entidadId As Integer, _
                                       sucursalId As Integer, usuarioId As Integer, documentoReferenciaId As Long, _
                                       importe As Decimal, concepto As String, _
                                       Optional fechaOperacion As Date? = Nothing, _
                                       Optional codigoTipo As String = Nothing) As Long
        Dim nuevoId = BonificarEnTransaccion(cn, tx, familia, entidadId, sucursalId, usuarioId,
                                             documentoReferenciaId, importe, concepto, fechaOperacion, codigoTipo)
        LedgerCobranzaPos.Reconstruir(cn, tx, familia, entidadId)
        Return nuevoId
    End Function

    Private Function BonificarEnTransaccion(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction, familia As FamiliaCobranza, entidadId As Integer, _
                                       sucursalId As Integer, usuarioId As Integer, documentoReferenciaId As Long, _
                                       importe As Decimal, concepto As String, _
                                       fechaOperacion As Date?, codigoTipo As String) As Long
        If importe <= 0 Then Throw New ArgumentException("El importe debe ser mayor a cero.")
        Dim colEnt = ColumnaEntidad(familia)

        ' 1) Validar la referencia con bloqueo: existe, es un cargo, es de la
        '    misma entidad, esta abierto y la bonificacion no lo excede.
        Dim saldoRef As Decimal
        Dim entidadRef As Integer
        ' The charge stays locked until the caller commits; in a batch, each document is locked as
        ' its turn comes.
        Using c1 As New Npgsql.NpgsqlCommand( _
            "SELECT d.saldo, d." & colEnt & " FROM ven_documentos d" & vbCrLf & _
            "INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" & vbCrLf & _
            "WHERE d.id=@id AND t.afecta_cxc_cxp=true AND t.naturaleza='CARGO' AND d.estatus='ABIERTO' FOR UPDATE", cn)
            c1.Transaction = tx
            c1.Parameters.AddWithValue("@id", documentoReferenciaId)
            Using r = c1.ExecuteReader()
                If Not r.Read() Then
                    Throw New InvalidOperationException("El documento a bonificar no existe, no es una deuda o ya esta liquidado.")
                End If
                saldoRef = r.GetDecimal(0)
                entidadRef = If(r.IsDBNull(1), 0, r.GetInt32(1))
            End Using
        End Using

        ' A NULL entity on the charge reads as 0 before this comparison.
        If entidadRef <> entidadId Then
            Throw New InvalidOperationException("El documento a bonificar no es de ese " & NombreEntidad(familia) & ".")
        End If
        ' The full saldo may be taken. For example, a saldo of 250.00 accepts up to 250.00, which
        ' leaves 0 and LIQUIDADO.
        If importe > saldoRef Then
            Throw New InvalidOperationException("La bonificacion (" & importe.ToString("N2") & ") excede el saldo pendiente (" & saldoRef.ToString("N2") & ") del documento.")
        End If

        ' 2) El tipo del documento: el indicado por quien llama (por ejemplo el
        '    ajuste de saldo DS0501/AE0501) o la bonificacion de la familia.
        Dim codigoDoc = If(String.IsNullOrWhiteSpace(codigoTipo), CodigoBonificacion(familia), codigoTipo)
        Dim tipo = MotorDocumentosPos.ObtenerTipoDocumento(cn, codigoDoc, tx)
        MotorDocumentosPos.ValidarEfectoCxCCxP(tipo)
        ' Se numera por sucursal y tipo: no exige caja abierta.
        Dim folio = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucursalId, tipo.Id)
        Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
        Dim nuevoId As Long
        ' La bonificacion nace LIQUIDADA con saldo 0 y total igual al importe; el
        ' vinculo queda en documento_referencia_id para la trazabilidad.
        Using c2 As New Npgsql.NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, " & _
             colEnt & ", usuario_id, moneda_id, total, saldo, estatus, observaciones, documento_referencia_id" & _
             If(fechaOperacion.HasValue, ", fecha", "") & _
             ") VALUES (@tipo,@suc,@folio,@serie,@ent,@usr,@mon,@imp,0,'LIQUIDADO',@obs,@ref" & _
             If(fechaOperacion.HasValue, ", @fec", "") & ")", cn)
            ' The document is born LIQUIDADO with saldo 0, so it never appears among available
            ' credits, which require ABIERTO and a positive saldo.
            c2.Transaction = tx
            If fechaOperacion.HasValue Then c2.Parameters.AddWithValue("@fec", fechaOperacion.Value)
            c2.Parameters.AddWithValue("@tipo", tipo.Id)
            c2.Parameters.AddWithValue("@suc", sucursalId)
            c2.Parameters.AddWithValue("@folio", folio.Item2)
            c2.Parameters.AddWithValue("@serie", folio.Item1)
            c2.Parameters.AddWithValue("@ent", entidadId)
            c2.Parameters.AddWithValue("@usr", usuarioId)
            c2.Parameters.AddWithValue("@mon", monedaId)
            c2.Parameters.AddWithValue("@imp", importe)
            c2.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(concepto), DirectCast(DBNull.Value, Object), DirectCast(concepto, Object)))
            c2.Parameters.AddWithValue("@ref", documentoReferenciaId)
            c2.ExecuteNonQuery()
            nuevoId = CompatibilidadPg.LastInsertedId(c2)
        End Using

        ' 3) La aplicacion en la tabla propia de la familia: el cargo y la
        '    bonificacion quedan conectados y el estado de cuenta los ve.
        Using c3 As New Npgsql.NpgsqlCommand("INSERT INTO " & TablaAplicaciones(familia) & _
            " (documento_pago_id, documento_cargo_id, importe_aplicado, usuario_id) VALUES (@pago,@cargo,@imp,@usr)", cn)
            c3.Transaction = tx
            ' The new document is the paying side of the line, so it shows among the charge's
            ' applications like any payment.
            c3.Parameters.AddWithValue("@pago", nuevoId)
            c3.Parameters.AddWithValue("@cargo", documentoReferenciaId)
            c3.Parameters.AddWithValue("@imp", importe)
            c3.Parameters.AddWithValue("@usr", usuarioId)
            c3.ExecuteNonQuery()
        End Using

        ' 4) El saldo del documento original baja por el importe.
        ActualizarSaldo(cn, tx, documentoReferenciaId, saldoRef - importe)
        Return nuevoId
    End Function

    ''' <summary>
    ''' Ajuste de saldo: descarta un saldo vencido que solo queda como registro
    ''' (descuentos de cheques, redondeo). Genera un documento de ajuste ligado al
    ''' documento ajustado, que reduce su saldo.
    ''' </summary>
    Public Function RegistrarAjusteSaldo(familia As FamiliaCobranza, entidadId As Integer, sucursalId As Integer, _
            usuarioId As Integer, documentoReferenciaId As Long, importe As Decimal, _
            concepto As String) As Long
        ' The amount is validated in RegistrarBonificacion; only the reason is checked here.
        If String.IsNullOrWhiteSpace(concepto) Then
            Throw New InvalidOperationException("Indica el motivo del ajuste de saldo.")
        End If
        ' Se genera con el codigo de AJUSTE DE SALDO propio de cada familia: NO es
        ' bonificacion comercial.
        Dim codigoAjuste = If(familia = FamiliaCobranza.Proveedor, "AE0501", "DS0501")
        ' No operation date is passed, so the insert never writes the fecha column.
        Return RegistrarBonificacion(familia, entidadId, sucursalId, usuarioId, _
            documentoReferenciaId, importe, concepto, Nothing, codigoAjuste)
    End Function

    ''' <summary>
    ''' Lote de ajustes de saldo: se marcan uno o varios documentos vencidos y al
    ''' guardar se genera un ajuste por cada uno, todos con el mismo motivo. Todo
    ''' en una sola transaccion (un error cancela el lote completo).
    ''' </summary>
    Public Function RegistrarAjusteSaldoLote(familia As FamiliaCobranza, entidadId As Integer, _
            sucursalId As Integer, usuarioId As Integer, _
            aplicaciones As List(Of Tuple(Of Long, Decimal)), _
            concepto As String) As List(Of Long)
        If String.IsNullOrWhiteSpace(concepto) Then
            Throw New InvalidOperationException("Indica el motivo del descarte.")
        End If
        If aplicaciones Is Nothing OrElse aplicaciones.Count = 0 Then
            Throw New InvalidOperationException("Marca los documentos que se descartan.")
        End If
        ' All inputs are validated before a connection is opened, so a bad row fails without
        ' touching the database.
        If aplicaciones.Any(Function(a) a.Item2 <= 0) Then
            Throw New ArgumentException("Cada importe a descartar debe ser mayor a cero.")
        End If
        ' Each document may appear only once in the batch.
        If aplicaciones.Select(Function(a) a.Item1).Distinct().Count() <> aplicaciones.Count Then
            Throw New ArgumentException("Un documento viene repetido.")
        End If

        Dim codigoAjuste = If(familia = FamiliaCobranza.Proveedor, "AE0501", "DS0501")
        Dim nuevosIds As New List(Of Long)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    For Each a In aplicaciones
                        ' El importe es el que manda el grid. Si difiere del saldo
                        ' actual solo por centavos, se toma el saldo actual: un
                        ' ajuste es exacto.
                        Dim importe = a.Item2
                        ' This read takes no lock. BonificarEnTransaccion locks the row and checks
                        ' the amount again.
                        Using cSaldo As New Npgsql.NpgsqlCommand("SELECT saldo FROM ven_documentos WHERE id=@id", cn, tx)
                            cSaldo.Parameters.AddWithValue("@id", a.Item1)
                            Dim saldoActual = cSaldo.ExecuteScalar()
                            ' For a missing document the scalar is Nothing and the grid amount is
                            ' kept; the locked lookup then throws.
                            If saldoActual IsNot Nothing AndAlso Not IsDBNull(saldoActual) Then
                                Dim saldoReal = CDec(saldoActual)
                                ' Snapping to the current saldo makes the document land exactly on
                                ' 0. For example, a grid amount of 100.00 against a saldo of
                                ' 100.004 uses 100.004. A difference of 0.005 or more keeps the
                                ' grid amount, and an amount above the saldo then fails the whole
                                ' batch.
                                If Math.Abs(saldoReal - importe) < 0.005D Then importe = saldoReal
                            End If
                        End Using
                        nuevosIds.Add(BonificarEnTransaccion(cn, tx, familia, entidadId, sucursalId, usuarioId, _
                            a.Item1, importe, concepto.Trim(), Nothing, codigoAjuste))
                    Next

                    ' The statement is rebuilt once for the whole batch, after every adjustment
                    ' exists.
                    LedgerCobranzaPos.Reconstruir(cn, tx, familia, entidadId)
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using

        ' This is only reached after the commit. nuevosIds(0) exists because an empty list was
        ' rejected and any failure rethrew. The logged sum uses the grid amounts, not the snapped
        ' ones.
        Bitacora.RegistrarBitacora("AJUSTE_SALDO_LOTE_" & If(familia = FamiliaCobranza.Proveedor, "PROVEEDOR", "CLIENTE"),
            "documentos", nuevosIds(0),
            CStr(nuevosIds.Count) & " documento(s), " & _
            aplicaciones.Sum(Function(a) a.Item2).ToString("N2") & ": " & concepto.Trim())
        Return nuevosIds
    End Function

    ' ──────────────────────────────────────────────────────────────
    ' Cheque devuelto
    ' ──────────────────────────────────────────────────────────────

    ''' <summary>
    ''' Cheque devuelto: el banco regreso el cheque, asi que se reversan las
    ''' aplicaciones del cobro o pago, se cancela el documento de dinero y se
    ''' registra un documento de cheque devuelto con el motivo.
    ''' La comision del banco, si la hay, queda como saldo de ese documento y,
    ''' si se indica la cuenta, sale de tesoreria como movimiento aparte.
    ''' </summary>
    Public Function RegistrarChequeDevuelto(familia As FamiliaCobranza, documentoDineroId As Long, _
            usuarioId As Integer, motivo As String, _
            Optional comision As Decimal = 0D, _
            Optional cajaSesionId As Long? = Nothing, _
            Optional repositorioComisionId As Integer? = Nothing) As Long

        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Indica el motivo de la devolucion del cheque.")
        If comision < 0 Then Throw New ArgumentException("La comision no puede ser negativa.")
        Dim colEnt = ColumnaEntidad(familia)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' 1) El documento de dinero, bloqueado.
                    Dim entidadId, sucursalId As Integer
                    Dim cfdiUuid As String = Nothing
                    ' Any status except CANCELADO is accepted, but the document must carry the
                    ' family's own money-document code.
                    Using c1 As New Npgsql.NpgsqlCommand( _
                        "SELECT d." & colEnt & ", d.sucursal_id, d.cfdi_uuid, d.estatus FROM ven_documentos d" & vbCrLf & _
                        "INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" & vbCrLf & _
                        "WHERE d.id=@id AND t.codigo=@codigo::citext FOR UPDATE", cn)
                        c1.Transaction = tx
                        c1.Parameters.AddWithValue("@id", documentoDineroId)
                        c1.Parameters.AddWithValue("@codigo", CodigoDocumentoDeDinero(familia))
                        Using r = c1.ExecuteReader()
                            If Not r.Read() Then
                                Throw New InvalidOperationException("No se encontro el documento de dinero a reversar (debe ser un " & CodigoDocumentoDeDinero(familia) & ").")
                            End If
                            entidadId = If(r.IsDBNull(0), 0, r.GetInt32(0))
                            sucursalId = r.GetInt32(1)
                            cfdiUuid = If(r.IsDBNull(2), Nothing, r.GetString(2))
                            If r.GetString(3) = "CANCELADO" Then Throw New InvalidOperationException("Ese documento ya esta cancelado.")
                        End Using
                    End Using

                    ' This is checked before any reversal, so a stamped payment complement leaves
                    ' everything untouched.
                    If Not String.IsNullOrWhiteSpace(cfdiUuid) Then
                        Throw New InvalidOperationException("Este cobro ya tiene un Complemento de Pago timbrado (UUID " & cfdiUuid & "). Cancelalo ante el SAT antes de registrar el cheque devuelto, o los libros y el SAT van a decir cosas distintas.")
                    End If

                    ' 2) Las aplicaciones que tiene debajo: los cargos que cubre.
                    Dim cargos As New List(Of Long)
                    ' The list holds one id per application line, so a charge with several lines
                    ' appears more than once.
                    Using c2 As New Npgsql.NpgsqlCommand( _
                        "SELECT documento_cargo_id FROM " & TablaAplicaciones(familia) & _
                        " WHERE documento_pago_id=@pago", cn)
                        c2.Transaction = tx
                        c2.Parameters.AddWithValue("@pago", documentoDineroId)
                        Using r = c2.ExecuteReader()
                            While r.Read() : cargos.Add(r.GetInt64(0)) : End While
                        End Using
                    End Using
                    ' With no lines there is nothing to reverse, and the money document is left as
                    ' it is.
                    If cargos.Count = 0 Then
                        Throw New InvalidOperationException("Ese documento no tiene aplicaciones que reversar -- revisa si ya se deshizo antes.")
                    End If

                    ' 3) Reversar cada aplicacion: los saldos se restauran.
                    Dim importeReversado As Decimal = 0D
                    ' The reversed amount is whatever the family helper returns. It only feeds the
                    ' observations and the log, never the new document's total.
                    For Each cargoId In cargos
                        If familia = FamiliaCobranza.Cliente Then
                            importeReversado += CxCPos.DesaplicarAplicacionEnTransaccion(cn, tx, documentoDineroId, _
                                cargoId, usuarioId, "Cheque devuelto: " & motivo, False)
                        Else
                            importeReversado += CxPPos.DesaplicarAplicacionEnTransaccion(cn, tx, documentoDineroId, _
                                cargoId, usuarioId, "Cheque devuelto: " & motivo)
                        End If
                    Next

                    ' 4) El documento de dinero se cancela con el motivo en sus
                    '    observaciones.
                    Using c4 As New Npgsql.NpgsqlCommand( _
                        "UPDATE ven_documentos SET estatus='CANCELADO', observaciones=CONCAT(COALESCE(observaciones,''),' | Cheque devuelto: ',@mot) WHERE id=@id", cn)
                        ' CONCAT with COALESCE appends the reason to the existing observations and
                        ' still works when they are NULL.
                        c4.Transaction = tx
                        c4.Parameters.AddWithValue("@mot", motivo)
                        c4.Parameters.AddWithValue("@id", documentoDineroId)
                        c4.ExecuteNonQuery()
                    End Using

                    ' 5) Documento de cheque devuelto (DS0301/AE0301) con referencia
                    '    al cobro original. Si trajo comision, nace abierto con el
                    '    saldo de la comision; si no, nace liquidado.
                    Dim codigo = CodigoChequeDevuelto(familia)
                    Dim tipo = MotorDocumentosPos.ObtenerTipoDocumento(cn, codigo, tx)
                    MotorDocumentosPos.ValidarEfectoCxCCxP(tipo)
                    ' Numbering is per cash session, as for the advance; cajaSesionId may be
                    ' Nothing.
                    Dim folio = DocumentosPos.ObtenerSiguienteFolioPorSesion(cn, tx, sucursalId, tipo.Id, cajaSesionId)
                    Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
                    Dim nuevoId As Long
                    Using c5 As New Npgsql.NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, " & _
                         colEnt & ", usuario_id, caja_sesion_id, moneda_id, total, saldo, estatus, observaciones, documento_referencia_id" & _
                         ") VALUES (@tipo,@suc,@folio,@serie,@ent,@usr,@caja,@mon,@imp,@saldo,@est,@obs,@ref)", cn)
                        c5.Transaction = tx
                        c5.Parameters.AddWithValue("@tipo", tipo.Id)
                        c5.Parameters.AddWithValue("@suc", sucursalId)
                        c5.Parameters.AddWithValue("@folio", folio.Item2)
                        c5.Parameters.AddWithValue("@serie", folio.Item1)
                        ' The new document belongs to the entity of the money document, and that
                        ' is also the entity whose statement is rebuilt.
                        c5.Parameters.AddWithValue("@ent", entidadId)
                        c5.Parameters.AddWithValue("@usr", usuarioId)
                        c5.Parameters.AddWithValue("@caja", If(cajaSesionId.HasValue, CType(cajaSesionId.Value, Object), DBNull.Value))
                        c5.Parameters.AddWithValue("@mon", monedaId)
                        ' Total and saldo are both the fee. With no fee the document totals 0 and
                        ' only records the event; a fee of 150.00 leaves it ABIERTO owing 150.00.
                        c5.Parameters.AddWithValue("@imp", comision)
                        c5.Parameters.AddWithValue("@saldo", comision)
                        c5.Parameters.AddWithValue("@est", If(comision > 0D, "ABIERTO", "LIQUIDADO"))
                        c5.Parameters.AddWithValue("@obs", "Cheque devuelto de " & importeReversado.ToString("N2") & " -- " & motivo)
                        c5.Parameters.AddWithValue("@ref", documentoDineroId)
                        c5.ExecuteNonQuery()
                        nuevoId = CompatibilidadPg.LastInsertedId(c5)
                    End Using

                    ' 6) La comision, en un movimiento de tesoreria aparte ligado al
                    '    documento de cheque devuelto.
                    If comision > 0D AndAlso repositorioComisionId.HasValue Then
                        ' The treasury outflow needs both a positive fee and an account. A fee
                        ' without an account stays only as the document's saldo.
                        MoverTesoreria(cn, tx, repositorioComisionId.Value, "AJUSTE", "EGRESO", comision, nuevoId, _
                            "Comision por cheque devuelto " & FolioDocumento.Formatear(folio.Item1, folio.Item2), usuarioId)
                    End If

                    ' El estado de cuenta recupera las lineas revividas y el documento
                    ' de cheque devuelto.
                    LedgerCobranzaPos.Reconstruir(cn, tx, familia, entidadId)

                    tx.Commit()
                    Bitacora.RegistrarBitacora("CHEQUE_DEVUELTO_" & If(familia = FamiliaCobranza.Cliente, "CLIENTE", "PROVEEDOR"), _
                        "documentos", nuevoId, "Documento " & documentoDineroId & " reversado " & importeReversado.ToString("N2") & _
                        " comision " & comision.ToString("N2") & " -- Motivo: " & motivo)
                    Return nuevoId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' Fija el saldo del documento (nunca negativo) y su estatus.
    Private Sub ActualizarSaldo(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction, documentoId As Long, nuevoSaldo As Decimal)
        ' This writes saldo and status together, so every balance change also reopens or settles
        ' the document.
        Using cmd As New Npgsql.NpgsqlCommand("UPDATE ven_documentos SET saldo=@saldo, estatus=@est WHERE id=@id", cn)
            cmd.Transaction = tx
            ' The stored saldo is floored at 0, but the status is decided on the unclamped value.
            ' Anything at or below 0.005 counts as settled. For example, 0.004 is stored as 0.004
            ' with LIQUIDADO, and -2.00 is stored as 0 with LIQUIDADO.
            cmd.Parameters.AddWithValue("@saldo", Math.Max(0D, nuevoSaldo))
            cmd.Parameters.AddWithValue("@est", If(nuevoSaldo <= 0.005D, "LIQUIDADO", "ABIERTO"))
            cmd.Parameters.AddWithValue("@id", documentoId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Registra el movimiento de tesoreria y actualiza saldo_actual del repositorio.
    Private Sub MoverTesoreria(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction, repositorioId As Integer, tipoMovimiento As String, naturaleza As String, importe As Decimal, documentoId As Long, concepto As String, usuarioId As Integer)
        ' Only the exact text INGRESO adds to the balance; every other nature, EGRESO included,
        ' subtracts. The movement row keeps the positive amount and the nature carries the
        ' direction. For example, EGRESO 200.00 stores 200.00 and lowers saldo_actual by 200.00.
        Dim signo = If(naturaleza = "INGRESO", 1, -1)

        Using cm As New Npgsql.NpgsqlCommand("INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, repositorio_id, importe, documento_id, concepto, usuario_id) VALUES (@tipo, @nat, @rep, @imp, @doc, @con, @usr)", cn)
            cm.Transaction = tx
            cm.Parameters.AddWithValue("@tipo", tipoMovimiento)
            cm.Parameters.AddWithValue("@nat", naturaleza)
            cm.Parameters.AddWithValue("@rep", repositorioId)
            cm.Parameters.AddWithValue("@imp", importe)
            cm.Parameters.AddWithValue("@doc", documentoId)
            cm.Parameters.AddWithValue("@con", concepto)
            cm.Parameters.AddWithValue("@usr", usuarioId)
            cm.ExecuteNonQuery()
        End Using

        Using ct As New Npgsql.NpgsqlCommand("UPDATE tes_repositorios_financieros SET saldo_actual = saldo_actual + @imp WHERE id=@rep", cn)
            ct.Transaction = tx
            ct.Parameters.AddWithValue("@imp", importe * signo)
            ct.Parameters.AddWithValue("@rep", repositorioId)
            ct.ExecuteNonQuery()
        End Using
    End Sub

End Module
