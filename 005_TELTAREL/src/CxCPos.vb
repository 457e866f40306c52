Imports Npgsql

Public Module CxCPos

    ' Permiso que se exige para cambiar la forma de pago de un cobro ya registrado.
    Public Const PermisoCambiarFormaPago As String = "cxcCambiarFormaPago"

    ' CUENTAS POR COBRAR de CLIENTES: documentos abiertos, saldos a favor, cargos
    ' manuales, cobros con sus aplicaciones a las ventas y sus cancelaciones.

    ''' <summary>Obtiene los documentos de cargo abiertos de un cliente o proveedor, en donde
    ''' <paramref name="columna"/> es "cliente_id" o "proveedor_id". Los tipos de
    ''' <paramref name="codigosCargo"/> se marcan como "CARGO"; los demas que afectan
    ''' inventario, como "DOCUMENTO".</summary>
    Friend Function LeerDocumentosAbiertos(columna As String, entidadId As Integer,
                                           codigosCargo As String()) As List(Of DocumentoAbiertoDTO)
        ' The column name is concatenated into the SQL text instead of being passed as a
        ' parameter, so only these two names may reach it.
        If columna <> "cliente_id" AndAlso columna <> "proveedor_id" Then Throw New ArgumentException("columna")
        Dim lista As New List(Of DocumentoAbiertoDTO)
        Using cn = ObtenerConexion()
            cn.Open()
            ' Documentos abiertos que afectan CxC/CxP con naturaleza CARGO.
            Using cmd As New NpgsqlCommand(
                "SELECT d.id, d.sucursal_id, d.folio, d.fecha, d.total, d.saldo, COALESCE(d.serie,''), d.fecha_vencimiento," & vbLf &
                "       t.nombre, COALESCE(d.observaciones,''), t.codigo, t.afecta_inventario" & vbLf &
                "  FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" & vbLf &
                " WHERE t.afecta_cxc_cxp=true AND t.naturaleza='CARGO' AND d." & columna & "=@e AND d.estatus='ABIERTO'" & vbLf &
                " ORDER BY d.fecha, d.id", cn)
                cmd.Parameters.AddWithValue("@e", entidadId)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        Dim codigoTipo = dr.GetString(10)
                        ' Codes in codigosCargo are compared case-insensitively and marked CARGO.
                        ' Any other type that affects inventory is marked DOCUMENTO, and
                        ' everything else gets an empty string. A NULL fecha_vencimiento becomes a
                        ' Nothing Vence.
                        lista.Add(New DocumentoAbiertoDTO With {.DocumentoId = dr.GetInt64(0), .Folio = FolioDocumento.Formatear(dr.GetString(6), dr.GetInt64(2)), .FolioNumero = dr.GetInt64(2), .Fecha = dr.GetDateTime(3), .Total = dr.GetDecimal(4), .Saldo = dr.GetDecimal(5), .Vence = If(dr.IsDBNull(7), CType(Nothing, Date?), dr.GetDateTime(7)), .Tipo = dr.GetString(8), .Concepto = dr.GetString(9),
                            .Cancelacion = If(codigosCargo.Contains(codigoTipo, StringComparer.OrdinalIgnoreCase), "CARGO", If(dr.GetBoolean(11), "DOCUMENTO", ""))})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Saldo a favor del cliente o proveedor: documentos abiertos que afectan CxC/CxP,
    ''' con naturaleza distinta de CARGO y saldo mayor a cero, en donde
    ''' <paramref name="columna"/> es "cliente_id" o "proveedor_id". Es la contraparte de los cargos
    ''' de <see cref="LeerDocumentosAbiertos"/>.</summary>
    Friend Function LeerSaldoAFavor(columna As String, entidadId As Integer) As List(Of DocumentoAbiertoDTO)
        If columna <> "cliente_id" AndAlso columna <> "proveedor_id" Then Throw New ArgumentException("columna")
        Dim lista As New List(Of DocumentoAbiertoDTO)
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT d.id, d.folio, d.fecha, d.total, d.saldo, COALESCE(d.serie,''), t.nombre, COALESCE(d.observaciones,'')" & vbLf &
                "  FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id" & vbLf &
                " WHERE t.afecta_cxc_cxp=true AND t.naturaleza<>'CARGO' AND d." & columna & "=@e AND d.estatus='ABIERTO' AND d.saldo>0" & vbLf &
                " ORDER BY d.fecha, d.id", cn)
                cmd.Parameters.AddWithValue("@e", entidadId)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        lista.Add(New DocumentoAbiertoDTO With {.DocumentoId = dr.GetInt64(0), .Folio = FolioDocumento.Formatear(dr.GetString(5), dr.GetInt64(1)), .FolioNumero = dr.GetInt64(1), .Fecha = dr.GetDateTime(2), .Total = dr.GetDecimal(3), .Saldo = dr.GetDecimal(4), .Tipo = dr.GetString(6), .Concepto = dr.GetString(7), .Cancelacion = ""})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    Public Function ObtenerSaldoAFavorCliente(clienteId As Integer) As List(Of DocumentoAbiertoDTO)
        Return LeerSaldoAFavor("cliente_id", clienteId)
    End Function

    Public Function ObtenerDocumentosAbiertosCliente(clienteId As Integer) As List(Of DocumentoAbiertoDTO)
        ' The same three codes are the ones the public CancelarCargoCliente accepts.
        Return LeerDocumentosAbiertos("cliente_id", clienteId, {"DE0201", "DE0401", "DE0501"})
    End Function

    ''' <summary>Registra un cargo manual a un cliente mediante un documento comercial.
    ''' <paramref name="codigoTipo"/> elige el tipo; si no se indica se usa DE0201.
    ''' <paramref name="fecha"/> es la fecha del cargo; si se omite la pone la base de datos.
    ''' <paramref name="fechaVencimiento"/> fija en que dia vence el cargo; si no se indica
    ''' queda sin vencimiento.</summary>
    Public Function RegistrarCargoCliente(clienteId As Integer, sucursalId As Integer, usuarioId As Integer,
                                          importe As Decimal, concepto As String, Optional codigoTipo As String = Nothing,
                                          Optional fecha As Date? = Nothing, Optional fechaVencimiento As Date? = Nothing) As Long
        If importe <= 0 Then Throw New ArgumentException("El importe debe ser mayor a cero.")
        Using cn = ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction
                Try
                    ' Argument order differs between the overloads: here codigoTipo comes before
                    ' fecha, while the transactional one takes fecha first. Check the order before
                    ' passing arguments by position.
                    Dim id = RegistrarCargoCliente(cn, tx, clienteId, sucursalId, usuarioId, importe, concepto, fecha, codigoTipo, fechaVencimiento)
                    tx.Commit()
                    Return id
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Versión transaccional del cargo manual; deja el impacto en CxC y en la póliza contable.</summary>
    Public Function RegistrarCargoCliente(cn As NpgsqlConnection, tx As NpgsqlTransaction, clienteId As Integer,
                                          sucursalId As Integer, usuarioId As Integer,
                                          importe As Decimal, concepto As String,
                                          Optional fecha As Date? = Nothing, Optional codigoTipo As String = Nothing,
                                          Optional fechaVencimiento As Date? = Nothing) As Long
        ' The transactional overload repeats the importe check because it can be called without
        ' the public entry.
        If importe <= 0 Then Throw New ArgumentException("El importe debe ser mayor a cero.")
        ' Tipo de documento a usar: el motor toma sus parámetros del catálogo de tipos de documento.
        Dim tipoDoc As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, If(String.IsNullOrWhiteSpace(codigoTipo), "DE0201", codigoTipo), tx)
        Dim tipo As Integer = tipoDoc.Id
        ' Un cargo manual entra a CxC: su tipo se valida ANTES de consumir su folio.
        MotorDocumentosPos.ValidarEfectoCxCCxP(tipoDoc)
        Dim folio = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucursalId, tipo)
        Dim monedaId As Integer = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
        Dim nuevoId As Long
        ' The fecha column and @fecha are added together. With no fecha, the table default
        ' supplies it.
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, cliente_id, usuario_id, moneda_id, total, saldo, estatus, observaciones, fecha_vencimiento" & If(fecha.HasValue, ", fecha", "") & ") VALUES (@tipo,@suc,@folio,@serie,@cli,@usr,@mon,@imp,@imp,'ABIERTO',@obs,@venc" & If(fecha.HasValue, ",@fecha", "") & ")", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@tipo", tipo)
            cmd.Parameters.AddWithValue("@suc", sucursalId)
            cmd.Parameters.AddWithValue("@folio", folio.folio)
            cmd.Parameters.AddWithValue("@serie", folio.serie)
            cmd.Parameters.AddWithValue("@cli", clienteId)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.Parameters.AddWithValue("@mon", monedaId)
            cmd.Parameters.AddWithValue("@imp", importe)
            ' A blank concepto is stored as NULL. The open-document listings show it as an empty
            ' string through COALESCE.
            cmd.Parameters.AddWithValue("@obs", If(String.IsNullOrWhiteSpace(concepto), CType(DBNull.Value, Object), concepto))
            If fecha.HasValue Then cmd.Parameters.AddWithValue("@fecha", fecha.Value)
            ' Sin vencimiento indicado, el cargo queda sin fecha de vencimiento.
            cmd.Parameters.Add(New NpgsqlParameter("@venc", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = If(fechaVencimiento.HasValue, CType(fechaVencimiento.Value.Date, Object), DBNull.Value)})
            cmd.ExecuteNonQuery()
            nuevoId = LastInsertedId(cmd)
        End Using
        ' The póliza receives the importe under the key TOTAL.
        MotorDocumentosPos.AplicarEfectoPoliza(cn, tx, tipoDoc, nuevoId, New Dictionary(Of String, Decimal) From {{"TOTAL", importe}}, "CXC", usuarioId, "DIARIO")
        ' Re-construye el cuaderno de cobranza del cliente con el nuevo cargo.
        LedgerCobranzaPos.Reconstruir(cn, tx, FamiliaCobranza.Cliente, clienteId)
        Bitacora.RegistrarBitacora("CARGO_CLIENTE", "documentos", nuevoId, "Cliente " & clienteId & " importe " & importe.ToString("N2"))
        Return nuevoId
    End Function

    ''' <summary>Cancela un cargo manual a cliente mediante el motor documental.</summary>
    Public Function CancelarCargoCliente(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                         documentoId As Long, usuarioId As Integer, motivo As String) As Long
        Dim clienteId As Integer, importeOriginal As Decimal, estatusActual As String
        ' FOR UPDATE locks the cargo for the rest of the transaction, so a concurrent cancellation
        ' waits and then sees CANCELADO.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(d.cliente_id,0), d.total, d.estatus FROM ven_documentos d WHERE d.id=@id FOR UPDATE", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId)
            Using dr = cmd.ExecuteReader
                If Not dr.Read Then Throw New InvalidOperationException("Cargo a cliente no encontrado.")
                clienteId = dr.GetInt32(0) : importeOriginal = dr.GetDecimal(1) : estatusActual = dr.GetString(2)
            End Using
        End Using
        If estatusActual = "CANCELADO" Then Throw New InvalidOperationException("El cargo ya estaba cancelado.")
        ' Un documento sin cliente no es un cargo a cliente.
        If clienteId = 0 Then Throw New InvalidOperationException("El documento " & documentoId & " no es un cargo a cliente.")
        ' Antes de dar de baja el cargo revisa que nada mas dependa de el.
        MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoId)
        ' Sucursal y tipo del cargo para tomar el folio de la contrapartida.
        Dim cargoSucursal As Integer, cargoTipo As Integer
        Using cmd As New NpgsqlCommand("SELECT sucursal_id, tipo_documento_id FROM ven_documentos WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId)
            Using dr = cmd.ExecuteReader
                ' The row exists and is locked by the earlier query in this transaction, so its
                ' Read result is not checked.
                dr.Read() : cargoSucursal = dr.GetInt32(0) : cargoTipo = dr.GetInt32(1)
            End Using
        End Using
        ' The contrapartida draws its folio from the same sucursal and tipo as the cargo.
        Dim fol = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, cargoSucursal, cargoTipo)
        Dim contraId As Long
        ' La contrapartida copia el cargo con el total en negativo y queda liquidada;
        ' el documento original se conserva.
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, cliente_id, usuario_id, moneda_id, documento_referencia_id, total, saldo, estatus, observaciones)" & vbLf &
            "SELECT tipo_documento_id, sucursal_id, @folio, @serie, cliente_id, @usr, moneda_id, id, -total, 0, 'LIQUIDADO', @obs FROM ven_documentos WHERE id=@docOriginal", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@folio", fol.folio)
            cmd.Parameters.AddWithValue("@serie", fol.serie)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.Parameters.AddWithValue("@obs", "Cancelacion de cargo a cliente. Motivo: " & motivo)
            cmd.Parameters.AddWithValue("@docOriginal", documentoId)
            cmd.ExecuteNonQuery()
            contraId = LastInsertedId(cmd)
        End Using
        ' El documento original se cancela; la contrapartida se queda liquidada.
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO', saldo=0 WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId) : cmd.ExecuteNonQuery()
        End Using
        ' Reconstruye el cuaderno de cobranza del cliente sin el cargo cancelado.
        LedgerCobranzaPos.Reconstruir(cn, tx, FamiliaCobranza.Cliente, clienteId)
        Bitacora.RegistrarBitacora("CANCELAR_CARGO_CLIENTE", "documentos", documentoId,
           "Cliente " & clienteId & " importe " & importeOriginal.ToString("N2") & ". Motivo: " & motivo)
        Return contraId
    End Function

    ''' <summary>Cancela un cargo manual a cliente en su propia transacción.</summary>
    Public Function CancelarCargoCliente(documentoId As Long, usuarioId As Integer, motivo As String) As Long
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Indica el motivo de la cancelacion.")
        Using cn = ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction
                Try
                    ' Que el documento SEA un cargo a cliente antes de cancelarlo,
                    ' y no otro tipo metido por id (un pago, una venta, etc.).
                    Using c As New NpgsqlCommand("SELECT t.codigo FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE d.id=@id", cn)
                        c.Transaction = tx : c.Parameters.AddWithValue("@id", documentoId)
                        ' When the id does not exist, ExecuteScalar returns Nothing and
                        ' Convert.ToString gives an empty string. That fails the list check, so a
                        ' missing id is reported as not a cargo.
                        Dim codigoTipo = Convert.ToString(c.ExecuteScalar())
                        ' Only this public overload checks the code. The transactional overload
                        ' accepts any document that has a cliente.
                        If Not {"DE0201", "DE0501", "DE0401"}.Contains(codigoTipo, StringComparer.OrdinalIgnoreCase) Then
                            Throw New InvalidOperationException("El documento " & documentoId & " (" & codigoTipo & ") no es un cargo a cliente; se cancela desde su propia pantalla.")
                        End If
                    End Using
                    Dim id = CancelarCargoCliente(cn, tx, documentoId, usuarioId, motivo)
                    tx.Commit()
                    Return id
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Fija la linea de credito del cliente: limite maximo de saldo y plazo en
    ''' dias para pagar.</summary>
    Public Sub FijarCreditoCliente(clienteId As Integer, limite As Decimal, plazoDias As Integer)
        ' Zero is allowed for both limite and plazoDias.
        If limite < 0 OrElse plazoDias < 0 Then Throw New ArgumentException("El limite y el plazo no pueden ser negativos.")
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_clientes SET limite_credito=@l, plazo_credito_dias=@p WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@l", limite)
                cmd.Parameters.AddWithValue("@p", plazoDias)
                cmd.Parameters.AddWithValue("@id", clienteId)
                ' Exactly one row must change, so an unknown clienteId throws.
                If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("Cliente " & clienteId & " no encontrado.")
            End Using
        End Using
        Bitacora.RegistrarBitacora("CREDITO_CLIENTE", "cat_clientes", clienteId, "Limite " & limite.ToString("N2") & ", plazo " & plazoDias & " dias")
    End Sub

    ''' <summary>Da su vencimiento a los documentos ABIERTOS de cargo afectos a CxC que
    ''' aun no lo tienen, fijandolo en fecha + plazo de credito del cliente. Con
    ''' <paramref name="clienteId"/> nulo corre para todos los clientes.
    ''' Devuelve cuantos documentos recibieron vencimiento.</summary>
    Public Function CompletarVencimientos(Optional clienteId As Integer? = Nothing) As Integer
        Using cn = ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("
                UPDATE ven_documentos d SET fecha_vencimiento = d.fecha::date + COALESCE(c.plazo_credito_dias, 0)
                  FROM ven_tipos_documento t, cat_clientes c
                 WHERE t.id = d.tipo_documento_id AND c.id = d.cliente_id
                   AND t.afecta_cxc_cxp = true AND t.naturaleza = 'CARGO'
                   AND d.estatus = 'ABIERTO' AND d.fecha_vencimiento IS NULL
                   AND (@c::int IS NULL OR d.cliente_id = @c::int)", cn)
                ' The parameter is typed so that a NULL is accepted in the @c::int IS NULL test.
                ' NULL means all clients.
                cmd.Parameters.Add(New NpgsqlParameter("@c", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(clienteId.HasValue, CType(clienteId.Value, Object), DBNull.Value)})
                Dim lineas = cmd.ExecuteNonQuery()
                If lineas > 0 Then
                    ' The log entry is written only when some row changed, and it uses entity id 0
                    ' because it may cover many documents.
                    Bitacora.RegistrarBitacora("VENCIMIENTOS_CXC", "ven_documentos", 0,
                        lineas & " documento(s) abiertos recibieron su vencimiento (fecha + plazo)")
                End If
                Return lineas
            End Using
        End Using
    End Function

    ''' <summary>Exige que el abono llegue al minimo de pago del cliente o, si no, que
    ''' liquide su saldo completo. Sin minimo fijado no exige nada.</summary>
    Public Sub ValidarAbonoMinimo(cn As NpgsqlConnection, tx As NpgsqlTransaction, clienteId As Integer, abono As Decimal)
        ' Minimo de pago fijado para este cliente.
        Dim minimoOperativo As Decimal = 0D, nombreCliente As String = ""
        Using cmd As New NpgsqlCommand("SELECT COALESCE(limite_pago_efectivo,0), COALESCE(nombre,'') FROM cat_clientes WHERE id=@c", cn, tx)
            cmd.Parameters.AddWithValue("@c", clienteId)
            Using dr = cmd.ExecuteReader
                ' A client that is not found leaves the minimum at 0, so no requirement is
                ' enforced.
                If dr.Read Then : minimoOperativo = dr.GetDecimal(0) : nombreCliente = dr.GetString(1) : End If
            End Using
        End Using
        ' A minimum of 0 or less disables the rule, and an abono at or above the minimum always
        ' passes.
        If minimoOperativo > 0D AndAlso abono < minimoOperativo Then
            ' Un abono por debajo del minimo solo se acepta si liquida todo el saldo.
            Dim saldoTotal As Decimal
            Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(d.saldo),0) FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id WHERE d.cliente_id=@c AND d.estatus='ABIERTO' AND t.afecta_cxc_cxp AND t.naturaleza='CARGO'", cn, tx)
                cmd.Parameters.AddWithValue("@c", clienteId)
                saldoTotal = Convert.ToDecimal(cmd.ExecuteScalar())
            End Using
            ' The half-cent tolerance allows an abono to pay off the balance despite rounding. For
            ' example, with a minimum of 500 and a saldo of 300, an abono of 299.996 passes, while
            ' an abono of 250 throws.
            If abono < saldoTotal - 0.005D Then
                Throw New InvalidOperationException("El abono minimo de " & nombreCliente & " es de $" & Moneda(minimoOperativo) & " (o liquidar su saldo completo de $" & Moneda(saldoTotal) & "). Se intento abonar $" & Moneda(abono) & ".")
            End If
        End If
    End Sub

    ''' <summary>Ninguna de las formas de pago de un cobro puede ser de credito ni un vale
    ''' (VAL): el cobro se hace con efectivo, tarjeta o transferencia.</summary>
    Private Sub ExigirFormasQuePaganUnCobro(cn As NpgsqlConnection, tx As NpgsqlTransaction, pagos As List(Of PagoDTO))
        ' Repeated forms are collapsed before the lookup.
        Dim ids As Integer() = pagos.Select(Function(p) p.FormaPagoId).Distinct().ToArray()
        ' LIMIT 1 means only the first conflicting form's name is reported.
        Using cmd As New NpgsqlCommand("SELECT nombre FROM cat_formas_pago WHERE id = ANY(@ids) AND (es_credito OR codigo = @val) LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@ids", ids)
            cmd.Parameters.AddWithValue("@val", "VAL")
            Dim conflicto = cmd.ExecuteScalar()
            If conflicto IsNot Nothing AndAlso Not IsDBNull(conflicto) Then
                Throw New InvalidOperationException(conflicto.ToString() & " no paga un cobro: cobra con efectivo, tarjeta o transferencia.")
            End If
        End Using
    End Sub

    ''' <summary>Registra un cobro a cliente. Versión de puerta pública.
    ''' La transacción y el commit viven aquí; la construcción del documento
    ''' vive en un método transaccional reutilizable desde otros flujos.
    ''' La suma de los pagos debe coincidir con lo aplicado a las ventas.</summary>
    Public Function RegistrarCobro(clienteId As Integer, sucursalId As Integer, usuarioId As Integer,
                                   pagos As List(Of PagoDTO),
                                   aplicaciones As List(Of Tuple(Of Long, Decimal)),
                                   Optional cajaSesionId As Long? = Nothing,
                                   Optional repositorioFinancieroId As Integer? = Nothing,
                                   Optional cuentaContableCxCId As Integer? = Nothing,
                                   Optional fechaOperacion As Date? = Nothing,
                                   Optional fechaContingencia As Date? = Nothing,
                                   Optional exigirAbonoMinimo As Boolean = False,
                                   Optional repositorioEfectivoId As Integer = 0,
                                   Optional fueraDelSistema As Boolean = False) As Long
        ' Both inputs are validated before any connection is opened.
        If pagos Is Nothing OrElse pagos.Count = 0 Then Throw New InvalidOperationException("El cobro no tiene forma de pago.")
        If aplicaciones Is Nothing OrElse aplicaciones.Count = 0 Then Throw New InvalidOperationException("El cobro no tiene aplicaciones a ninguna venta.")
        Dim totalPagos = pagos.Sum(Function(p) p.Importe)
        Dim totalAplicaciones = aplicaciones.Sum(Function(a) a.Item2)
        ' Math.Round uses banker's rounding, so a difference of exactly half a cent rounds to 0.00
        ' and passes. For example, pagos 100.005 against aplicaciones 100.00 is accepted, while
        ' 100.01 against 100.00 is rejected. RegistrarCobroEnTransaccion does not repeat this
        ' check, so callers that use it directly must keep the two sums equal themselves.
        If Math.Round(totalPagos - totalAplicaciones, 2) <> 0 Then
            Throw New InvalidOperationException("La suma de los pagos (" & totalPagos.ToString("N2") & ") no coincide con lo aplicado a las ventas (" & totalAplicaciones.ToString("N2") & ").")
        End If
        Using cn = ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction
                Try
                    Dim motivoMoroso As String = Nothing
                    Dim idCobro = RegistrarCobroEnTransaccion(cn, tx, clienteId, sucursalId, usuarioId, pagos, aplicaciones, cajaSesionId, repositorioFinancieroId, cuentaContableCxCId, fechaOperacion, fechaContingencia, exigirAbonoMinimo, repositorioEfectivoId, motivoMoroso, fueraDelSistema)
                    tx.Commit()
                    ' The log entries are written only after the commit, so a rolled-back cobro
                    ' leaves no log entry.
                    Bitacora.RegistrarBitacora("COBRO", "documentos", idCobro, "Cliente " & clienteId & " total " & pagos.Sum(Function(p) p.Importe).ToString("N2"))
                    ' Si el cobro dejo un motivo de morosidad, se anota en la bitacora de morosos.
                    If motivoMoroso IsNot Nothing Then MorosidadPos.BitacoraMoroso(clienteId, motivoMoroso)
                    Return idCobro
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Registra el cobro transaccional: crea el documento de cobro (DE0101),
    ''' guarda sus formas de pago y lo aplica a las ventas: cada aplicación reduce el saldo
    ''' de la venta y, en cuanto el saldo llega a cero, la liquida. El efectivo entra a la caja
    ''' del turno (o a la del gerente); el resto va al repositorio financiero elegido con su
    ''' póliza, o como efecto de banco si no se eligio repositorio. Un cobro fuera del sistema
    ''' no mueve dinero.</summary>
    Friend Function RegistrarCobroEnTransaccion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                        clienteId As Integer, sucursalId As Integer, usuarioId As Integer,
                                        pagos As List(Of PagoDTO),
                                        aplicaciones As List(Of Tuple(Of Long, Decimal)),
                                        cajaSesionId As Long?, repositorioFinancieroId As Integer?,
                                        cuentaContableCxCId As Integer?,
                                        fechaOperacion As Date?,
                                        fechaContingencia As Date?,
                                        exigirAbonoMinimo As Boolean,
                                        repositorioEfectivoId As Integer,
                                        ByRef motivoMoroso As String,
                                        Optional fueraDelSistema As Boolean = False) As Long
        ' Fecha del documento: la de la operacion o, si no, la de contingencia.
        Dim fechaVenta = If(fechaOperacion, fechaContingencia)
        Dim totalPagos = pagos.Sum(Function(p) p.Importe)
        ' Un cobro fuera del sistema no usa caja, repositorio ni cuenta contable.
        If fueraDelSistema Then
            cajaSesionId = Nothing : repositorioFinancieroId = Nothing : cuentaContableCxCId = Nothing
        End If
        ' Si el turno no es del operador, el cobro del dia queda sin sesion de caja.
        If cajaSesionId.HasValue AndAlso Not fechaOperacion.HasValue AndAlso
           Not MotorDocumentosPos.TurnoEsDe(cn, tx, cajaSesionId.Value, usuarioId) Then cajaSesionId = Nothing
        ' Validar que la caja acepte cobranza antes de insertar nada.
        If Not fechaOperacion.HasValue Then MotorDocumentosPos.ExigirCajaAceptaOperacion(cn, tx, cajaSesionId, "acepta_cobranza_cxc", "cobranza")
        ' El abono minimo solo se exige en un cobro del dia sin contingencia.
        If exigirAbonoMinimo AndAlso Not fechaOperacion.HasValue AndAlso Not fechaContingencia.HasValue Then ValidarAbonoMinimo(cn, tx, clienteId, totalPagos)
        ' Un cobro del dia no puede pagarse con credito ni vale.
        If Not fechaOperacion.HasValue Then ExigirFormasQuePaganUnCobro(cn, tx, pagos)
        ' Crea el cobro DE0101
        Dim tipoDoc As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "DE0101", tx)
        Dim tipo As Integer = tipoDoc.Id
        MotorDocumentosPos.ValidarEfectoCxCCxP(tipoDoc)
        ' The folio series depends on the session left after the checks above.
        Dim fol = DocumentosPos.ObtenerSiguienteFolioPorSesion(cn, tx, sucursalId, tipo, cajaSesionId)
        Dim folioInterno As Long = fol.folio
        Dim monedaId As Integer = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
        Dim idCobro As Long
        ' The cobro document carries no pending balance of its own: saldo 0 and LIQUIDADO, with
        ' total equal to the sum of pagos. The fecha column and @fec are added only when
        ' fechaVenta has a value; otherwise the table default applies.
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, cliente_id, usuario_id, caja_sesion_id, moneda_id, total, saldo, estatus" & If(fechaVenta.HasValue, ", fecha", "") & ") VALUES (@tipo, @suc, @folio, @serie, @cli, @usr, @caja, @mon, @tot, 0, 'LIQUIDADO'" & If(fechaVenta.HasValue, ", @fec", "") & ")", cn)
            cmd.Transaction = tx
            If fechaVenta.HasValue Then cmd.Parameters.AddWithValue("@fec", fechaVenta.Value)
            cmd.Parameters.AddWithValue("@tipo", tipo)
            cmd.Parameters.AddWithValue("@suc", sucursalId)
            cmd.Parameters.AddWithValue("@folio", folioInterno)
            cmd.Parameters.AddWithValue("@serie", fol.serie)
            cmd.Parameters.AddWithValue("@cli", clienteId)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.Parameters.AddWithValue("@caja", If(cajaSesionId.HasValue, CType(cajaSesionId.Value, Object), DBNull.Value))
            cmd.Parameters.AddWithValue("@mon", monedaId)
            cmd.Parameters.AddWithValue("@tot", totalPagos)
            cmd.ExecuteNonQuery()
            idCobro = LastInsertedId(cmd)
        End Using
        ' Un cobro fuera del sistema se marca como tal y guarda sus referencias en las observaciones.
        If fueraDelSistema Then
            ' Only non-blank references are joined with spaces. For example, references "A1", ""
            ' and "B2" give "Cobrado fuera del sistema: A1 B2". With none at all, the text is just
            ' "Cobrado fuera del sistema".
            Dim motivo = String.Join(" ", pagos.Select(Function(p) p.Referencia).Where(Function(r) Not String.IsNullOrWhiteSpace(r)))
            Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET sin_afectar_repositorios = true, observaciones = @obs WHERE id=@id", cn, tx)
                cmd.Parameters.AddWithValue("@obs", "Cobrado fuera del sistema" & If(motivo <> "", ": " & motivo, ""))
                cmd.Parameters.AddWithValue("@id", idCobro)
                cmd.ExecuteNonQuery()
            End Using
        End If
        ' Registra cómo se pagó el cobro, linea por linea. Si el pago viene de un cobro
        ' en terminal, ese cobro queda amarrado al documento.
        For Each p In pagos
            Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_pagos (documento_id, forma_pago_id, importe, referencia, banco, banco_id, terminal, terminal_id) VALUES (@doc,@fp,@imp,@ref,@banco,@bancoId,@term,@terminalId)", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@doc", idCobro)
                cmd.Parameters.AddWithValue("@fp", p.FormaPagoId)
                cmd.Parameters.AddWithValue("@imp", p.Importe)
                cmd.Parameters.AddWithValue("@ref", If(String.IsNullOrWhiteSpace(p.Referencia), CType(DBNull.Value, Object), p.Referencia))
                cmd.Parameters.AddWithValue("@banco", If(String.IsNullOrWhiteSpace(p.Banco), CType(DBNull.Value, Object), p.Banco))
                cmd.Parameters.AddWithValue("@bancoId", If(p.BancoId Is Nothing, CType(DBNull.Value, Object), p.BancoId))
                cmd.Parameters.AddWithValue("@term", If(String.IsNullOrWhiteSpace(p.Terminal), CType(DBNull.Value, Object), p.Terminal))
                cmd.Parameters.AddWithValue("@terminalId", If(p.TerminalId Is Nothing, CType(DBNull.Value, Object), p.TerminalId))
                cmd.ExecuteNonQuery()
            End Using
            ' The terminal charge is tied to the cobro inside the same transaction, so a later
            ' failure also undoes the link.
            If p.CobroTerminalId IsNot Nothing Then CobroTerminalPos.AmarrarDocumento(cn, tx, p.CobroTerminalId.Value, idCobro)
        Next
        ' Aplicaciones a las ventas abiertas del cliente.
        For Each ap In aplicaciones
            Dim idVenta = ap.Item1, efectoVenta = ap.Item2
            ' Bloquea la venta y confirma que sea del mismo cliente y siga abierta.
            Dim saldoVenta As Decimal, clienteVenta As Integer
            ' FOR UPDATE together with estatus='ABIERTO' serializes concurrent cobros on the same
            ' venta. The second cobro waits, then reads the reduced saldo, or finds the venta no
            ' longer open and throws.
            Using cmd As New NpgsqlCommand("SELECT saldo, cliente_id FROM ven_documentos WHERE id=@id AND estatus='ABIERTO' FOR UPDATE", cn)
                cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", idVenta)
                Using dr = cmd.ExecuteReader
                    If Not dr.Read Then Throw New InvalidOperationException("La venta " & idVenta & " no existe o ya no esta abierta.")
                    saldoVenta = dr.GetDecimal(0) : clienteVenta = If(dr.IsDBNull(1), 0, dr.GetInt32(1))
                End Using
            End Using
            ' A venta with no cliente reads as 0 and is rejected for any non-zero clienteId.
            If clienteVenta <> clienteId Then Throw New InvalidOperationException("La venta " & idVenta & " no pertenece a este cliente.")
            ' Una diferencia menor a medio centavo sobre el saldo se ajusta al saldo.
            If efectoVenta > saldoVenta AndAlso efectoVenta - saldoVenta < 0.005D Then efectoVenta = saldoVenta
            If efectoVenta > saldoVenta Then Throw New InvalidOperationException("El importe aplicado (" & efectoVenta.ToString("N2") & ") excede el saldo pendiente (" & saldoVenta.ToString("N2") & ") de la venta " & idVenta & ".")
            Using cmd As New NpgsqlCommand("INSERT INTO cxc_documentos_aplicaciones (documento_pago_id, documento_cargo_id, importe_aplicado, usuario_id) VALUES (@pago,@cargo,@imp,@usr)", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@pago", idCobro) : cmd.Parameters.AddWithValue("@cargo", idVenta)
                cmd.Parameters.AddWithValue("@imp", efectoVenta) : cmd.Parameters.AddWithValue("@usr", usuarioId)
                cmd.ExecuteNonQuery()
            End Using
            ' Avanza el saldo: si queda en cero (o menos), la venta se liquida.
            Dim nuevoSaldo As Decimal = saldoVenta - efectoVenta
            ' A remainder of half a cent or less counts as paid off. For example, saldo 100.00
            ' minus 99.996 leaves 0.004, and the venta becomes LIQUIDADO. Math.Max only guards the
            ' stored saldo against a negative value.
            Dim estatusNuevo As String = If(nuevoSaldo <= 0.005D, "LIQUIDADO", "ABIERTO")
            Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET saldo=@saldo, estatus=@est WHERE id=@id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@saldo", Math.Max(0D, nuevoSaldo)) : cmd.Parameters.AddWithValue("@est", estatusNuevo)
                cmd.Parameters.AddWithValue("@id", idVenta) : cmd.ExecuteNonQuery()
            End Using
        Next
        ' Efectivo del cobro: entra a la caja del turno (o a la del gerente), salvo fuera del sistema.
        Dim pagoEfectivo As Decimal = 0D
        ' The cash total is read back from the pago rows inserted above in this transaction,
        ' counting only forms coded EFE.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(dp.importe),0) FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@doc AND fp.codigo='EFE'", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@doc", idCobro)
            pagoEfectivo = Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
        If Not fueraDelSistema Then MotorDocumentosPos.AplicarEfectivoEnTurnoOCajaGerente(cn, tx, tipoDoc, cajaSesionId, sucursalId, pagoEfectivo, idCobro, "COBRO_EFECTIVO", "INGRESO", "Cobro " & FolioDocumento.Formatear(fol.serie, folioInterno), usuarioId, "COBRO_CXC", repositorioEfectivoId)
        ' El resto (tarjeta, transferencia) va al repositorio elegido o, sin repositorio,
        ' se registra como efecto de banco.
        Dim restanteCobro As Decimal = totalPagos - pagoEfectivo
        If Not fueraDelSistema Then
            If restanteCobro > 0 AndAlso repositorioFinancieroId.HasValue Then
                Using cmd As New NpgsqlCommand("INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, repositorio_id, importe, documento_id, concepto, usuario_id) VALUES ('COBRO_CXC', 'INGRESO', @rep, @imp, @doc, @con, @usr)", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@rep", repositorioFinancieroId.Value) : cmd.Parameters.AddWithValue("@imp", restanteCobro)
                    cmd.Parameters.AddWithValue("@doc", idCobro) : cmd.Parameters.AddWithValue("@con", "Cobro " & FolioDocumento.Formatear(fol.serie, folioInterno))
                    cmd.Parameters.AddWithValue("@usr", usuarioId) : cmd.ExecuteNonQuery()
                End Using
                Using cmd As New NpgsqlCommand("UPDATE tes_repositorios_financieros SET saldo_actual = saldo_actual + @imp WHERE id=@rep", cn)
                    cmd.Transaction = tx : cmd.Parameters.AddWithValue("@imp", restanteCobro)
                    cmd.Parameters.AddWithValue("@rep", repositorioFinancieroId.Value) : cmd.ExecuteNonQuery()
                End Using
                ' Without cuentaContableCxCId, or when the repository has no cuenta_contable_id,
                ' the money still moves but no póliza is generated.
                If cuentaContableCxCId.HasValue Then
                    ' La cuenta vinculada al repositorio y la de CxC completan la poliza del cobro.
                    Dim cuentaCajaCobro As Integer? = Nothing
                    Using cmd As New NpgsqlCommand("SELECT cuenta_contable_id FROM tes_repositorios_financieros WHERE id=@id", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", repositorioFinancieroId.Value)
                        Dim cuentaBanco = cmd.ExecuteScalar()
                        cuentaCajaCobro = If(cuentaBanco IsNot Nothing AndAlso Not IsDBNull(cuentaBanco), CType(Convert.ToInt32(cuentaBanco), Integer?), Nothing)
                    End Using
                    If cuentaCajaCobro.HasValue Then
                        Dim linCobro As New List(Of LineaPolizaDTO) From {
                            New LineaPolizaDTO With {.CuentaContableId = cuentaCajaCobro.Value, .Cargo = restanteCobro, .Abono = 0, .Concepto = "Cobro a cliente"},
                            New LineaPolizaDTO With {.CuentaContableId = cuentaContableCxCId.Value, .Cargo = 0, .Abono = restanteCobro, .Concepto = "Cobro a cliente"}}
                        ContabilidadPos.GenerarPoliza(cn, tx, "INGRESOS", "Cobro de cliente", "CXC", "DE0101", idCobro, linCobro, usuarioId)
                    End If
                End If
            ElseIf restanteCobro > 0 AndAlso cajaSesionId.HasValue AndAlso Not fechaOperacion.HasValue Then
                ' Sin repositorio: el efecto de banco se resuelve desde los renglones de pago.
                BancosTerminalesPos.AplicarEfectoBanco(cn, tx, idCobro, sucursalId, cajaSesionId, "Cobro " & FolioDocumento.Formatear(fol.serie, folioInterno), usuarioId, 1D, 0L, 0)
            End If
        End If
        ' Reconstruye el cuaderno de cobranza del cliente.
        LedgerCobranzaPos.Reconstruir(cn, tx, FamiliaCobranza.Cliente, clienteId)
        HermanasCrucesPos.AlAbonar(cn, tx, idCobro, aplicaciones, False)
        ' Un cobro con fecha de operacion no revisa morosidad.
        motivoMoroso = If(fechaOperacion.HasValue, Nothing, MorosidadPos.AlCobrar(cn, tx, sucursalId, clienteId, aplicaciones))
        Return idCobro
    End Function

    ''' <summary>Cancela un cobro a cliente. Deshace cada aplicación, regresando el saldo a
    ''' la venta, genera la contrapartida DS0101 y revierte el dinero cuando corresponde.
    ''' Si el cobro tiene un complemento de pago timbrado, su cancelacion ante el SAT se
    ''' debe hacer primero.</summary>
    Public Function CancelarCobro(documentoCobroId As Long, usuarioId As Integer, motivo As String) As Long
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Debes indicar el motivo para cancelar el cobro.")
        Using cn = ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction
                Try
                    ' Encabezado del cobro
                    Dim estatus As String, codDoc As String, clienteId As Integer, sucursalId As Integer, folio As Long
                    Dim serie As String, uuid As String, estCfdi As String
                    ' FOR UPDATE OF d locks only the document row, not its tipo.
                    Using cmd As New NpgsqlCommand("SELECT d.estatus, td.codigo, COALESCE(d.cliente_id,0), d.sucursal_id, d.folio, COALESCE(d.serie,''), d.cfdi_uuid, d.cfdi_estatus FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoCobroId)
                        Using dr = cmd.ExecuteReader
                            If Not dr.Read Then Throw New InvalidOperationException("Cobro no encontrado.")
                            estatus = dr.GetString(0) : codDoc = dr.GetString(1) : clienteId = dr.GetInt32(2) : sucursalId = dr.GetInt32(3)
                            folio = dr.GetInt64(4) : serie = dr.GetString(5) : uuid = If(dr.IsDBNull(6), Nothing, dr.GetString(6)) : estCfdi = If(dr.IsDBNull(7), Nothing, dr.GetString(7))
                        End Using
                    End Using
                    Dim idUI = FolioDocumento.Formatear(serie, folio)
                    If Not String.Equals(codDoc, "DE0101", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("El documento " & idUI & " no es un cobro: aqui solo se cancelan cobros a cliente.")
                    If estatus = "CANCELADO" Then Throw New InvalidOperationException("El cobro " & idUI & " ya estaba cancelado.")
                    ' CONTROL de permiso
                    If Not Sesion.UsuarioTienePermiso(cn, usuarioId, "cxcCancelarCobro") Then Throw New InvalidOperationException("No tienes permiso para cancelar cobros.")
                    ' CFDI: el complemento de pago debe cancelarse ante el SAT primero.
                    If Not String.IsNullOrWhiteSpace(uuid) AndAlso estCfdi <> "CANCELADO" Then Throw New InvalidOperationException("El cobro " & idUI & " tiene un complemento de pago timbrado (UUID " & uuid & "): cancelalo primero ante el SAT.")
                    ' Antes de tocar nada revisa que nada mas dependa del cobro.
                    MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoCobroId)
                    ' Localiza las ventas a las que se les aplico el cobro
                    Dim ventasAplicadas As New List(Of Long)
                    Using cmd As New NpgsqlCommand("SELECT DISTINCT documento_cargo_id FROM cxc_documentos_aplicaciones WHERE documento_pago_id=@id", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoCobroId)
                        Using dr = cmd.ExecuteReader
                            While dr.Read : ventasAplicadas.Add(dr.GetInt64(0)) : End While
                        End Using
                    End Using
                    ' Si el cobro tiene renglones ligados a un repositorio, el dinero se revierte
                    ' completo al final y no en cada desaplicacion.
                    Dim cobroConCuentas As Boolean = CobroConCuentasPorRenglon(cn, tx, documentoCobroId)
                    ' Un cobro que mezcla efectivo y otras formas tambien revierte su dinero completo al final.
                    Dim mixtoEfectivo As Decimal = 0D, mixtoNoEfectivo As Decimal = 0D
                    If Not cobroConCuentas AndAlso Not CobroFueraDelSistema(cn, tx, documentoCobroId) Then
                        Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(CASE WHEN fp.codigo='EFE' THEN dp.importe ELSE 0 END),0), COALESCE(SUM(CASE WHEN fp.codigo<>'EFE' THEN dp.importe ELSE 0 END),0) FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@cobro", cn, tx)
                            cmd.Parameters.AddWithValue("@cobro", documentoCobroId)
                            Using dr = cmd.ExecuteReader
                                dr.Read() : mixtoEfectivo = dr.GetDecimal(0) : mixtoNoEfectivo = dr.GetDecimal(1)
                            End Using
                        End Using
                    End If
                    Dim cobroMixto As Boolean = mixtoEfectivo > 0 AndAlso mixtoNoEfectivo > 0
                    ' Deshace cada aplicación y regresa el saldo a la venta.
                    Dim totalAplicado As Decimal = 0D
                    For Each idVenta In ventasAplicadas
                        ' Each desaplicacion also lowers the cobro's total by its importe. After
                        ' the loop, the cobro's total has dropped by totalAplicado.
                        totalAplicado += DesaplicarAplicacionEnTransaccion(cn, tx, documentoCobroId, idVenta, usuarioId, "Cancelacion del cobro " & idUI & ": " & motivo, cobroConCuentas OrElse cobroMixto)
                    Next
                    ' Contrapartida DS0101 del cobro cancelado, por el total desaplicado en negativo.
                    Dim tipoDS = MotorDocumentosPos.ObtenerTipoDocumento(cn, "DS0101", tx)
                    Dim folioNC = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucursalId, tipoDS.Id)
                    Dim nCancelacion As Long
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, cliente_id, usuario_id, moneda_id, documento_referencia_id, total, saldo, estatus, observaciones)" & vbLf &
                        "SELECT @tipo, sucursal_id, @folio, @serie, cliente_id, @usr, moneda_id, id, @tot, 0, 'LIQUIDADO', @obs FROM ven_documentos WHERE id=@cobro", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", tipoDS.Id) : cmd.Parameters.AddWithValue("@folio", folioNC.folio) : cmd.Parameters.AddWithValue("@serie", folioNC.serie)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        ' The contrapartida carries the desaplicado total in negative. For
                        ' example, two applications of 120 and 80 give -200. It is created already
                        ' LIQUIDADO with saldo 0.
                        cmd.Parameters.AddWithValue("@tot", -totalAplicado) : cmd.Parameters.AddWithValue("@obs", "Cancelacion del cobro " & idUI & ". Motivo: " & motivo) : cmd.Parameters.AddWithValue("@cobro", documentoCobroId)
                        cmd.ExecuteNonQuery()
                        nCancelacion = LastInsertedId(cmd)
                    End Using
                    If cobroConCuentas Then
                        ' Efectivo recibido en el cobro.
                        Dim pagoEfectivo As Decimal
                        ' The pago rows are not changed by the desaplicaciones, so the original
                        ' cash amount is still there to read.
                        Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(dp.importe),0) FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@doc AND fp.codigo='EFE'", cn, tx)
                            cmd.Parameters.AddWithValue("@doc", documentoCobroId)
                            pagoEfectivo = Convert.ToDecimal(cmd.ExecuteScalar())
                        End Using
                        ' El efectivo se regresa de la caja por donde entro.
                        If pagoEfectivo > 0 Then
                            RegresarEfectivoDelCobro(cn, tx, documentoCobroId, pagoEfectivo, usuarioId, "Cancelacion del cobro " & idUI)
                        End If
                        ' Los movimientos de banco de los renglones de pago se revierten contra la contrapartida.
                        BancosTerminalesPos.ReversarEfectoBanco(cn, tx, documentoCobroId, nCancelacion, "Cancelacion del cobro " & idUI, usuarioId)
                    End If
                    If cobroMixto Then
                        ' El efectivo se regresa de la caja por donde entro.
                        RegresarEfectivoDelCobro(cn, tx, documentoCobroId, mixtoEfectivo, usuarioId, "Cancelacion del cobro " & idUI)
                        ' El resto sale del repositorio donde entro el cobro: su movimiento se
                        ' graba despues del del efectivo, que sin turno tambien es COBRO_CXC.
                        Dim idRepositorio As Integer = 0
                        Using cmd As New NpgsqlCommand("SELECT repositorio_id FROM tes_movimientos_tesoreria WHERE documento_id=@cobro AND tipo_movimiento='COBRO_CXC' ORDER BY id DESC LIMIT 1", cn, tx)
                            cmd.Parameters.AddWithValue("@cobro", documentoCobroId)
                            Dim repCobro = cmd.ExecuteScalar()
                            If repCobro IsNot Nothing AndAlso Not IsDBNull(repCobro) Then idRepositorio = Convert.ToInt32(repCobro)
                        End Using
                        If idRepositorio = 0 Then Throw New InvalidOperationException("No se encontro el movimiento de tesoreria de este cobro.")
                        Using cmd As New NpgsqlCommand("UPDATE tes_repositorios_financieros SET saldo_actual = saldo_actual - @imp WHERE id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@imp", mixtoNoEfectivo) : cmd.Parameters.AddWithValue("@id", idRepositorio) : cmd.ExecuteNonQuery()
                        End Using
                        Using cmd As New NpgsqlCommand("INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, repositorio_id, importe, documento_id, concepto, usuario_id) VALUES ('REVERSO_COBRO_CXC', 'EGRESO', @rep, @imp, @doc, @con, @usr)", cn, tx)
                            cmd.Parameters.AddWithValue("@rep", idRepositorio) : cmd.Parameters.AddWithValue("@imp", mixtoNoEfectivo) : cmd.Parameters.AddWithValue("@doc", documentoCobroId) : cmd.Parameters.AddWithValue("@con", "Cancelacion del cobro " & idUI)
                            cmd.Parameters.AddWithValue("@usr", usuarioId) : cmd.ExecuteNonQuery()
                        End Using
                    End If
                    ' CANCELA
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO' WHERE id=@id AND estatus<>'CANCELADO'", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoCobroId)
                        ' The header row is locked above, so a zero row count aborts the whole
                        ' cancellation through the Catch and its Rollback.
                        If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("El cobro " & idUI & " ya lo cancelo alguien mas.")
                    End Using
                    ' Reconstruye el cuaderno de cobranza de cada venta desaplicada y el del cliente.
                    For Each idVenta In ventasAplicadas
                        ' Each venta's ledger is rebuilt first, then the client's. A clienteId of
                        ' 0 skips the client ledger.
                        LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, idVenta)
                    Next
                    If clienteId > 0 Then LedgerCobranzaPos.Reconstruir(cn, tx, FamiliaCobranza.Cliente, clienteId)
                    tx.Commit()
                    Bitacora.RegistrarBitacora("CANCELAR_COBRO", "documentos", documentoCobroId,
                        "Cobro " & idUI & " revertido " & totalAplicado.ToString("N2") & " en " & ventasAplicadas.Count & " venta(s). Motivo: " & motivo)
                    Return nCancelacion
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Deshace la aplicación de un cobro contra una venta en su propia transacción
    ''' y reconstruye el cuaderno de cobranza de la venta.</summary>
    Public Function DesaplicarAplicacion(documentoCobroId As Long, documentoVentaId As Long, usuarioId As Integer, motivo As String) As Decimal
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Debes indicar el motivo para deshacer la aplicacion del cobro.")
        Using cn = ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction
                Try
                    ' sinDinero False means the money is reversed here unless the cobro was
                    ' recorded fuera del sistema.
                    Dim importe = DesaplicarAplicacionEnTransaccion(cn, tx, documentoCobroId, documentoVentaId, usuarioId, motivo, False)
                    ' Only the venta's ledger is rebuilt here, not the client's.
                    LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, documentoVentaId)
                    tx.Commit()
                    Bitacora.RegistrarBitacora("DESAPLICAR_COBRO_CLIENTE", "documentos", documentoCobroId, "Venta " & documentoVentaId & " importe " & importe.ToString("N2") & " -- Motivo: " & motivo)
                    Return importe
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Destinos posibles para cambiar la forma de pago de un cobro, tomados de su
    ''' primer renglon de pago.</summary>
    Public Function DestinosCambioFormaPago(documentoCobroId As Long) As List(Of DestinoPagoDTO)
        Dim idPago As Long = 0
        Using cn = ObtenerConexion()
            cn.Open()
            ' Destinations are taken from the pago row with the lowest id only.
            Using cmd As New NpgsqlCommand("SELECT p.id FROM ven_documentos_pagos p WHERE p.documento_id=@d ORDER BY p.id LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@d", documentoCobroId)
                Dim valor = cmd.ExecuteScalar()
                If valor Is Nothing OrElse IsDBNull(valor) Then Throw New InvalidOperationException("El cobro no tiene renglones de pago.")
                idPago = Convert.ToInt64(valor)
            End Using
        End Using
        Return BancosTerminalesPos.ObtenerDestinosDeReasignacion(idPago)
    End Function

    ''' <summary>Cambia a tarjeta o transferencia los renglones en efectivo de un cobro a
    ''' cliente: regresa el efectivo de la caja, actualiza los renglones y aplica el efecto
    ''' de banco en la cuenta destino.</summary>
    ''' <returns>Una oracion con lo movido para la bitacora y la pantalla.</returns>
    Public Function CambiarFormaPagoCobro(documentoCobroId As Long, formaPagoNuevaId As Integer,
                                          repositorioDestinoId As Integer, terminalDestinoId As Integer?,
                                          referencia As String, motivo As String, usuarioId As Integer) As String
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Escribe por que se cambia la forma de pago. Queda en la bitacora.")
        Using cn = ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction
                Try
                    ' Encabezado del cobro.
                    Dim estatus As String, codDoc As String, clienteId As Integer, sucursalId As Integer, folio As Long
                    Dim serie As String, uuid As String, estCfdi As String, cajaSesionId As Long? = Nothing
                    Using cmd As New NpgsqlCommand("SELECT d.estatus, td.codigo, COALESCE(d.cliente_id,0), d.sucursal_id, d.folio, COALESCE(d.serie,''), d.cfdi_uuid, d.cfdi_estatus, d.caja_sesion_id FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn, tx)
                        cmd.Parameters.AddWithValue("@id", documentoCobroId)
                        Using dr = cmd.ExecuteReader
                            If Not dr.Read Then Throw New InvalidOperationException("Cobro no encontrado.")
                            estatus = dr.GetString(0) : codDoc = dr.GetString(1) : clienteId = dr.GetInt32(2) : sucursalId = dr.GetInt32(3)
                            folio = dr.GetInt64(4) : serie = dr.GetString(5) : uuid = If(dr.IsDBNull(6), Nothing, dr.GetString(6)) : estCfdi = If(dr.IsDBNull(7), Nothing, dr.GetString(7))
                            If Not dr.IsDBNull(8) Then cajaSesionId = Convert.ToInt64(dr.GetValue(8))
                        End Using
                    End Using
                    Dim idUI = FolioDocumento.Formatear(serie, folio)
                    If Not String.Equals(codDoc, "DE0101", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("El documento " & idUI & " no es un cobro a cliente.")
                    If estatus = "CANCELADO" Then Throw New InvalidOperationException("El cobro " & idUI & " esta cancelado: no hay forma de pago que cambiar.")
                    ' A cobro fuera del sistema never entered a caja or bank, so there is no money
                    ' to move.
                    If CobroFueraDelSistema(cn, tx, documentoCobroId) Then Throw New InvalidOperationException("El cobro " & idUI & " se registro como cobrado fuera del sistema: no entro a ninguna caja ni banco, asi que no hay dinero que mover. Si en realidad entro a una cuenta, cancelalo y registralo de nuevo con su cuenta.")
                    If Not Sesion.UsuarioTienePermiso(cn, usuarioId, PermisoCambiarFormaPago) Then Throw New InvalidOperationException("No tienes permiso para cambiar la forma de pago de un cobro.")
                    If Not String.IsNullOrWhiteSpace(uuid) AndAlso estCfdi <> "CANCELADO" Then Throw New InvalidOperationException("El cobro " & idUI & " tiene un complemento de pago timbrado (UUID " & uuid & "): cancelalo primero ante el SAT.")
                    ' La forma nueva no puede ser efectivo, credito ni vale.
                    Dim nombreNuevaForma As String
                    ' A single query rejects EFE, VAL and credit forms. An unknown id also returns
                    ' Nothing and gets the same message.
                    Using cmd As New NpgsqlCommand("SELECT nombre FROM cat_formas_pago WHERE id=@id AND codigo<>'EFE' AND codigo<>@val AND es_credito=false", cn, tx)
                        cmd.Parameters.AddWithValue("@id", formaPagoNuevaId)
                        cmd.Parameters.AddWithValue("@val", "VAL")
                        Dim nombre = cmd.ExecuteScalar()
                        If nombre Is Nothing OrElse IsDBNull(nombre) Then Throw New InvalidOperationException("La forma de pago nueva debe ser tarjeta o transferencia (no efectivo, credito ni vale).")
                        nombreNuevaForma = nombre.ToString()
                    End Using
                    ' Cuenta destino: la indicada o la de la terminal elegida.
                    If repositorioDestinoId <= 0 AndAlso terminalDestinoId Is Nothing Then Throw New InvalidOperationException("Elige la cuenta de banco (o la terminal) donde entro el dinero.")
                    ' A terminal overrides any repositorioDestinoId that was passed, and its own
                    ' repository is used instead.
                    If terminalDestinoId IsNot Nothing Then
                        Using cmd As New NpgsqlCommand("SELECT repositorio_id FROM cat_terminales_bancarias WHERE id=@t AND activo=true", cn, tx)
                            cmd.Parameters.AddWithValue("@t", terminalDestinoId.Value)
                            Dim rep = cmd.ExecuteScalar()
                            If rep Is Nothing OrElse IsDBNull(rep) Then Throw New InvalidOperationException("La terminal destino no existe o esta inactiva.")
                            repositorioDestinoId = Convert.ToInt32(rep)
                        End Using
                    End If
                    ' El dinero de una tarjeta o transferencia debe caer a una cuenta de BANCO activa.
                    Using cmd As New NpgsqlCommand("SELECT tipo, activo FROM tes_repositorios_financieros WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", repositorioDestinoId)
                        Using dr = cmd.ExecuteReader
                            If Not dr.Read Then Throw New InvalidOperationException("La cuenta destino no existe.")
                            ' The type must be exactly BANCO, and the repository must be active.
                            If dr.GetString(0) <> "BANCO" Then Throw New InvalidOperationException("El dinero de una transferencia o tarjeta tiene que quedar en una cuenta de BANCO.")
                            If Not dr.GetBoolean(1) Then Throw New InvalidOperationException("La cuenta destino esta inactiva.")
                        End Using
                    End Using
                    ' Renglones en efectivo del cobro que se van a cambiar.
                    Dim renglones As New List(Of (idPago As Long, importe As Decimal))
                    ' FOR UPDATE OF dp locks the cash rows about to be rewritten. Rows with
                    ' importe 0 or less are ignored.
                    Using cmd As New NpgsqlCommand("SELECT dp.id, dp.importe FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@doc AND fp.codigo='EFE' AND dp.importe>0 ORDER BY dp.id FOR UPDATE OF dp", cn, tx)
                        cmd.Parameters.AddWithValue("@doc", documentoCobroId)
                        Using dr = cmd.ExecuteReader
                            While dr.Read : renglones.Add((dr.GetInt64(0), dr.GetDecimal(1))) : End While
                        End Using
                    End Using
                    If renglones.Count = 0 Then Throw New InvalidOperationException("El cobro " & idUI & " no tiene efectivo: solo se puede cambiar un cobro pagado en efectivo.")
                    Dim importeEfectivo = renglones.Sum(Function(r) r.importe)
                    ' The cash is returned once, for the sum of all rows, before the rows change
                    ' form. If the cobro had a session, this requires an open caja.
                    RegresarEfectivoDelCobro(cn, tx, documentoCobroId, importeEfectivo, usuarioId, "Cambio de forma de pago del cobro " & idUI & " a " & nombreNuevaForma)
                    For Each r In renglones
                        ' A blank referencia keeps the old one through NULLIF/COALESCE. banco_id
                        ' is cleared, and terminal_id becomes the chosen terminal or NULL.
                        Using cmd As New NpgsqlCommand("UPDATE ven_documentos_pagos SET forma_pago_id=@fp, terminal_id=@ter, banco_id=NULL, referencia=COALESCE(NULLIF(@ref,''), referencia) WHERE id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@fp", formaPagoNuevaId)
                            cmd.Parameters.AddWithValue("@ter", If(terminalDestinoId IsNot Nothing, CType(terminalDestinoId.Value, Object), DBNull.Value))
                            cmd.Parameters.AddWithValue("@ref", If(referencia, ""))
                            cmd.Parameters.AddWithValue("@id", r.idPago)
                            cmd.ExecuteNonQuery()
                        End Using
                        ' Efecto de banco del renglon en la cuenta destino.
                        BancosTerminalesPos.AplicarEfectoBanco(cn, tx, documentoCobroId, sucursalId, cajaSesionId, "Cobro " & idUI & " (cambio de efectivo a " & nombreNuevaForma & ")", usuarioId, 1D, r.idPago, repositorioDestinoId)
                    Next
                    If clienteId > 0 Then LedgerCobranzaPos.Reconstruir(cn, tx, FamiliaCobranza.Cliente, clienteId)
                    Dim nombreRepDestino As String
                    ' The repository name is read before the commit because the resumen is built
                    ' after the connection's transaction ends.
                    Using cmd As New NpgsqlCommand("SELECT nombre FROM tes_repositorios_financieros WHERE id=@id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", repositorioDestinoId) : nombreRepDestino = Convert.ToString(cmd.ExecuteScalar())
                    End Using
                    tx.Commit()
                    Dim resumen = "Cobro " & idUI & ": " & Moneda(importeEfectivo) & " ya no es efectivo; quedo como " & nombreNuevaForma & " en " & nombreRepDestino & "."
                    Bitacora.RegistrarBitacora("CAMBIAR_FORMA_PAGO_COBRO", "documentos", documentoCobroId, resumen & " Motivo: " & motivo)
                    Return resumen
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>Indica si el cobro tiene algun renglon de pago no en efectivo ligado a un repositorio.</summary>
    Private Function CobroConCuentasPorRenglon(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoCobroId As Long) As Boolean
        Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@doc AND fp.codigo<>'EFE' AND dp.repositorio_id IS NOT NULL)", cn, tx)
            cmd.Parameters.AddWithValue("@doc", documentoCobroId)
            ' EXISTS always returns one boolean row.
            Return Convert.ToBoolean(cmd.ExecuteScalar())
        End Using
    End Function

    ' Regresa el efectivo de un cobro: por una caja abierta si el cobro tuvo sesion de caja,
    ' o por el repositorio del movimiento de tesoreria del cobro si no la tuvo.
    Private Sub RegresarEfectivoDelCobro(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                         documentoCobroId As Long, importeAplicado As Decimal,
                                         usuarioId As Integer, concepto As String)
        Dim sesionCobro As Long?, sucursalCobro As Integer
        Using cmd As New NpgsqlCommand("SELECT caja_sesion_id, sucursal_id FROM ven_documentos WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoCobroId)
            Using dr = cmd.ExecuteReader
                ' If the document is missing, the session stays Nothing and the sucursal stays 0.
                If dr.Read Then
                    sesionCobro = If(dr.IsDBNull(0), CType(Nothing, Long?), Convert.ToInt64(dr.GetValue(0)))
                    sucursalCobro = Convert.ToInt32(dr.GetValue(1))
                End If
            End Using
        End Using
        ' Un cobro con sesion de caja necesita una caja abierta para regresar el efectivo.
        Dim sesionReverso As Long? = Nothing
        If sesionCobro IsNot Nothing Then
            sesionReverso = CajaPos.SesionAbiertaParaMovimiento(cn, tx, sesionCobro, sucursalCobro, usuarioId)
            ' A cobro made in a turn can only return cash through a caja that is open now.
            If sesionReverso Is Nothing Then Throw New InvalidOperationException("El turno donde se cobro ya esta cerrado y no tienes una caja abierta: abre tu caja para regresar el efectivo. Un turno cerrado ya no mueve dinero.")
        End If
        Dim tipoDoc As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "DE0101", tx)
        ' Sin sesion de caja, el efectivo sale del repositorio donde entro el cobro.
        Dim repositorioRetiroId As Integer = 0
        If sesionCobro Is Nothing Then
            ' Only the first COBRO_CXC movement of the cobro is used.
            Using cmd As New NpgsqlCommand("SELECT repositorio_id FROM tes_movimientos_tesoreria WHERE documento_id=@cobro AND tipo_movimiento='COBRO_CXC' ORDER BY id LIMIT 1", cn)
                cmd.Transaction = tx : cmd.Parameters.AddWithValue("@cobro", documentoCobroId)
                Dim repCobro = cmd.ExecuteScalar()
                If repCobro IsNot Nothing AndAlso Not IsDBNull(repCobro) Then repositorioRetiroId = Convert.ToInt32(repCobro)
            End Using
        End If
        ' With neither a session nor a tesoreria movement, no cash movement is recorded.
        If sesionCobro IsNot Nothing OrElse repositorioRetiroId > 0 Then
            MotorDocumentosPos.AplicarEfectivoEnTurnoOCajaGerente(cn, tx, tipoDoc, sesionReverso, sucursalCobro, importeAplicado,
                documentoCobroId, "REVERSO_COBRO_CXC", "EGRESO", concepto, usuarioId, "REVERSO_COBRO_CXC", repositorioRetiroId)
        End If
    End Sub

    ''' <summary>Indica si el cobro se registro como cobrado fuera del sistema, es decir,
    ''' sin afectar cajas ni repositorios.</summary>
    Friend Function CobroFueraDelSistema(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long) As Boolean
        Using cmd As New NpgsqlCommand("SELECT COALESCE(sin_afectar_repositorios, false) FROM ven_documentos WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Dim valor = cmd.ExecuteScalar()
            Return valor IsNot Nothing AndAlso Not IsDBNull(valor) AndAlso Convert.ToBoolean(valor)
        End Using
    End Function

    ''' <summary>Elimina una aplicación dentro de una transacción: regresa el importe al
    ''' saldo de la venta, revierte el dinero (salvo con <paramref name="sinDinero"/>) y
    ''' descuenta el importe del total del cobro.</summary>
    Friend Function DesaplicarAplicacionEnTransaccion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                      documentoCobroId As Long, documentoVentaId As Long,
                                                      usuarioId As Integer, motivo As String,
                                                      Optional sinDinero As Boolean = False) As Decimal
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Debes indicar el motivo para deshacer la aplicacion del cobro.")
        ' Un anticipo (DE0102) se desaplica desde su propia pantalla.
        Dim codDoc As String = ""
        Using cmd As New NpgsqlCommand("SELECT t.codigo FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE d.id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoCobroId)
            Dim cod = cmd.ExecuteScalar()
            If cod IsNot Nothing AndAlso Not IsDBNull(cod) Then codDoc = cod.ToString()
        End Using
        ' An anticipo is refused before anything changes. A missing document leaves the code empty
        ' and fails later, at the aplicacion lookup.
        If String.Equals(codDoc, "DE0102", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Eso no es un cobro, es un anticipo. Deshacer su aplicacion se hace en Cobranza -> Clientes -> Anticipos de cliente: ahi el credito regresa al anticipo y el dinero no se mueve (nunca salio).")
        End If
        ' Importe que se aplicó del cobro contra la venta.
        Dim importeAplicado As Decimal = 0
        Using cmd As New NpgsqlCommand("SELECT importe_aplicado FROM cxc_documentos_aplicaciones WHERE documento_pago_id=@cobro AND documento_cargo_id=@venta FOR UPDATE", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@cobro", documentoCobroId) : cmd.Parameters.AddWithValue("@venta", documentoVentaId)
            Using dr = cmd.ExecuteReader
                ' Every aplicacion row for this pair is summed and locked, which matches the
                ' DELETE below that removes them all.
                While dr.Read : importeAplicado += dr.GetDecimal(0) : End While
            End Using
        End Using
        If importeAplicado <= 0 Then Throw New InvalidOperationException("No existe una aplicacion de ese cobro contra esa venta.")
        ' Saldo actual de la venta.
        Dim saldoVentaActual As Decimal
        Using cmd As New NpgsqlCommand("SELECT saldo FROM ven_documentos WHERE id=@id FOR UPDATE", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoVentaId)
            Dim saldoActualEscalar = cmd.ExecuteScalar()
            If saldoActualEscalar Is Nothing OrElse IsDBNull(saldoActualEscalar) Then Throw New InvalidOperationException("La venta no existe.")
            saldoVentaActual = Convert.ToDecimal(saldoActualEscalar)
        End Using
        ' La venta recupera el importe y vuelve a quedar abierta.
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET saldo=@saldo, estatus='ABIERTO' WHERE id=@id", cn)
            cmd.Transaction = tx
            ' The venta always reopens with its saldo raised by the desaplicado amount. For
            ' example, saldo 0 plus 150 applied gives 150.
            cmd.Parameters.AddWithValue("@saldo", saldoVentaActual + importeAplicado) : cmd.Parameters.AddWithValue("@id", documentoVentaId)
            cmd.ExecuteNonQuery()
        End Using
        ' Cuánto del cobro fue en efectivo y cuánto en otras formas.
        Dim pagoEfectivo As Decimal, pagoNoEfectivo As Decimal
        Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(CASE WHEN fp.codigo='EFE' THEN dp.importe ELSE 0 END),0), COALESCE(SUM(CASE WHEN fp.codigo<>'EFE' THEN dp.importe ELSE 0 END),0) FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@cobro", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@cobro", documentoCobroId)
            Using dr = cmd.ExecuteReader
                dr.Read() : pagoEfectivo = dr.GetDecimal(0) : pagoNoEfectivo = dr.GetDecimal(1)
            End Using
        End Using
        ' Un cobro fuera del sistema nunca movio dinero: basta el ajuste al saldo de la venta.
        If CobroFueraDelSistema(cn, tx, documentoCobroId) Then sinDinero = True
        ' The zeroing happens before the mixed-forms check, so sinDinero also skips that refusal.
        If sinDinero Then pagoEfectivo = 0D : pagoNoEfectivo = 0D
        ' Un cobro que mezcla efectivo y otras formas no se deshace por partes.
        If pagoEfectivo > 0 AndAlso pagoNoEfectivo > 0 Then
            Throw New InvalidOperationException("Este cobro mezcla efectivo y otra forma de pago: no se deshace por partes. Cancela el cobro completo desde el estado de cuenta.")
        End If
        ' Regresa el dinero segun haya sido efectivo o no efectivo.
        If pagoEfectivo > 0 Then
            ' Only the amount applied to this venta is returned, not the cobro's full cash.
            RegresarEfectivoDelCobro(cn, tx, documentoCobroId, importeAplicado, usuarioId, "Reverso de aplicacion contra venta " & documentoVentaId)
        ElseIf pagoNoEfectivo > 0 Then
            ' Repositorio donde entro el cobro, segun su movimiento de tesoreria.
            Dim idRepositorio As Integer = 0
            Using cmd As New NpgsqlCommand("SELECT repositorio_id FROM tes_movimientos_tesoreria WHERE documento_id=@cobro AND tipo_movimiento='COBRO_CXC' LIMIT 1", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@cobro", documentoCobroId)
                Dim repCobro = cmd.ExecuteScalar()
                If repCobro IsNot Nothing AndAlso Not IsDBNull(repCobro) Then idRepositorio = Convert.ToInt32(repCobro)
            End Using
            ' Sin movimiento de tesoreria, se toma el repositorio de sus renglones de pago,
            ' siempre que sea uno solo.
            If idRepositorio = 0 Then
                Dim reps As New List(Of Integer)
                Using cmd As New NpgsqlCommand("SELECT DISTINCT dp.repositorio_id FROM ven_documentos_pagos dp INNER JOIN cat_formas_pago fp ON fp.id=dp.forma_pago_id WHERE dp.documento_id=@cobro AND fp.codigo<>'EFE' AND dp.repositorio_id IS NOT NULL", cn)
                    cmd.Transaction = tx : cmd.Parameters.AddWithValue("@cobro", documentoCobroId)
                    Using dr = cmd.ExecuteReader : While dr.Read : reps.Add(dr.GetInt32(0)) : End While : End Using
                End Using
                If reps.Count = 0 Then Throw New InvalidOperationException("No se encontro el movimiento de tesoreria de este cobro.")
                If reps.Count > 1 Then Throw New InvalidOperationException("Este cobro entro a varias cuentas: no se deshace por partes. Cancela el cobro completo desde el estado de cuenta.")
                idRepositorio = reps(0)
            End If
            ' The repository balance goes down by the desaplicado amount, mirroring the increase
            ' made when the cobro was registered.
            Using cmd As New NpgsqlCommand("UPDATE tes_repositorios_financieros SET saldo_actual = saldo_actual - @imp WHERE id=@id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@imp", importeAplicado) : cmd.Parameters.AddWithValue("@id", idRepositorio) : cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand("INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, repositorio_id, importe, documento_id, concepto, usuario_id) VALUES ('REVERSO_COBRO_CXC', 'EGRESO', @rep, @imp, @doc, @con, @usr)", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@rep", idRepositorio) : cmd.Parameters.AddWithValue("@imp", importeAplicado) : cmd.Parameters.AddWithValue("@doc", documentoCobroId) : cmd.Parameters.AddWithValue("@con", "Reverso de aplicacion contra venta " & documentoVentaId)
                cmd.Parameters.AddWithValue("@usr", usuarioId) : cmd.ExecuteNonQuery()
            End Using
        End If
        ' Borra la relación de aplicación entre cobro y venta.
        Using cmd As New NpgsqlCommand("DELETE FROM cxc_documentos_aplicaciones WHERE documento_pago_id=@cobro AND documento_cargo_id=@venta", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@cobro", documentoCobroId) : cmd.Parameters.AddWithValue("@venta", documentoVentaId) : cmd.ExecuteNonQuery()
        End Using
        ' Disminuye el total del documento de cobro en lo desaplicado.
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET total = total - @imp WHERE id=@id", cn)
            ' Lowering the cobro's total keeps it equal to what is still applied. CancelarCobro
            ' relies on this when summing.
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@imp", importeAplicado) : cmd.Parameters.AddWithValue("@id", documentoCobroId) : cmd.ExecuteNonQuery()
        End Using
        Return importeAplicado
    End Function

    ''' <summary>Catálogo de Clientes activos para combos.</summary>
    Public Function ObtenerClientesParaCombo() As DataTable
        Dim dt As New DataTable()
        Using cn = ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT id, nombre FROM cat_clientes WHERE activo=true ORDER BY nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Catálogo de clientes con saldos, ultimo cobro y datos fiscales.</summary>
    ''' <param name="soloNoListosFacturar">Restringe a los que tienen un RFC de persona pero
    ''' aún les falta un dato fiscal distinto de la sola validación ante el SAT.</param>
    Public Function ObtenerCatalogoClientes(filtro As String, Optional soloNoListosFacturar As Boolean = False, Optional soloListosFacturar As Boolean = False, Optional soloPendientesValidar As Boolean = False) As DataTable
        Dim dt As New DataTable()
        ' The expression is built for alias "a" and yields NULL when nothing fiscal is missing.
        ' The filters below compare its text results.
        Dim faltaFiscal As String = ValidacionSatClientePos.ExpresionFaltaFiscalCliente("a")
        ' Pendiente de validar: solo le falta la validacion ante el SAT, o ademas el CP
        ' fiscal pero con un codigo postal de cinco digitos.
        Dim pendienteValidar As String = "(" & faltaFiscal & " = 'sin validar en el SAT' OR (" & faltaFiscal & " = 'sin CP fiscal, sin validar en el SAT' AND TRIM(COALESCE(a.codigo_postal,'')) ~ '^[0-9]{5}$'))"
        Using cn = ObtenerConexion()
            cn.Open()
            ' The optional filters combine with AND. soloNoListosFacturar also requires a trimmed
            ' RFC of 12 or 13 characters and excludes two fixed RFC values.
            Dim sql As String = "SELECT a.id, a.codigo, a.nombre, a.rfc, a.telefono, a.email," & vbLf &
"       a.poblacion, a.estado, lp.nombre lista_precio," & vbLf &
"       CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END activo," & vbLf &
"       COALESCE(sal.saldo_total, 0) saldo_total, COALESCE(sal.saldo_a_favor, 0) saldo_a_favor, cob.fecha_ultimo_cobro," & vbLf &
"       " & faltaFiscal & " falta_fiscal," & vbLf &
"       a.razon_social, a.regimen_fiscal, a.cp_fiscal, a.uso_cfdi_default uso_cfdi, a.sat_validado_en::date validado_sat," & vbLf &
"       a.calle_numero, a.colonia, a.codigo_postal, a.telefono2," & vbLf &
"       a.limite_credito, a.plazo_credito_dias," & vbLf &
"       CASE WHEN a.limite_credito > 0 THEN a.limite_credito - COALESCE(sal.saldo_total, 0) END credito_disponible," & vbLf &
"       CASE WHEN a.bloquear_venta THEN 'Si' ELSE 'No' END bloqueado, a.created_at::date fecha_alta" & vbLf &
"FROM cat_clientes a" & vbLf &
"LEFT JOIN cat_listas_precios lp ON lp.id = a.lista_precio_id" & vbLf &
"LEFT JOIN (" & vbLf &
"    SELECT d.cliente_id, SUM(d.saldo) FILTER (WHERE t.naturaleza = 'CARGO') saldo_total," & vbLf &
"           SUM(d.saldo) FILTER (WHERE t.naturaleza <> 'CARGO') saldo_a_favor" & vbLf &
"    FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id" & vbLf &
"    WHERE t.afecta_cxc_cxp = true AND d.estatus = 'ABIERTO'" & vbLf &
"    GROUP BY d.cliente_id" & vbLf &
") sal ON sal.cliente_id = a.id" & vbLf &
"LEFT JOIN (" & vbLf &
"    SELECT d.cliente_id, MAX(d.fecha) fecha_ultimo_cobro" & vbLf &
"    FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id" & vbLf &
"    WHERE t.codigo = 'DE0101'" & vbLf &
"    GROUP BY d.cliente_id" & vbLf &
") cob ON cob.cliente_id = a.id" & vbLf &
"WHERE (a.codigo LIKE @f OR sin_acentos(a.nombre::text) ILIKE sin_acentos(@f) OR a.rfc LIKE @f)" & FragmentoFiltroEmpresa("a.empresa_id", False) &
If(soloNoListosFacturar, " AND " & faltaFiscal & " IS NOT NULL AND NOT " & pendienteValidar &
" AND length(UPPER(TRIM(COALESCE(a.rfc::text,'')))) IN (12,13)" &
" AND UPPER(TRIM(a.rfc::text)) NOT IN ('XAXX010101000','XEXX010101000')", "") &
If(soloListosFacturar, " AND " & faltaFiscal & " IS NULL", "") &
If(soloPendientesValidar, " AND " & pendienteValidar, "") & vbLf &
"ORDER BY saldo_total DESC, a.nombre"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' An empty filtro becomes "%%", which matches every non-null value.
                da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Formas de pago activas que no son de credito, para cobrar de contado.</summary>
    ''' <param name="cajaId">Caja donde se cobra; si la caja es solo de efectivo, solo se
    ''' ofrece el efectivo.</param>
    Public Function ObtenerFormasPagoContadoParaCombo(Optional cajaId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable()
        Using cn = ObtenerConexion()
            cn.Open()
            Dim soloEfectivo As Boolean = False
            ' A null or non-positive cajaId offers every active non-credit form.
            If cajaId.HasValue AndAlso cajaId.Value > 0 Then
                Using cmd As New NpgsqlCommand("SELECT COALESCE(solo_efectivo,false) FROM cat_cajas WHERE id=@c", cn)
                    cmd.Parameters.AddWithValue("@c", cajaId.Value)
                    Dim o = cmd.ExecuteScalar()
                    ' A caja that is not found counts as not cash-only.
                    soloEfectivo = Not (o Is Nothing OrElse IsDBNull(o)) AndAlso Convert.ToBoolean(o)
                End Using
            End If
            Dim sql = "SELECT id, codigo, nombre FROM cat_formas_pago WHERE activo=true AND es_credito=false" &
                      If(soloEfectivo, " AND codigo='EFE'", "") &
                      FragmentoFiltroEmpresa("empresa_id", False) & " ORDER BY nombre"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Repositorios Financieros activos para capturar la recepción de tarjetas
    ''' y transferencias.</summary>
    Public Function ObtenerRepositoriosParaCombo() As DataTable
        Dim dt As New DataTable()
        Using cn = ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT id, CONCAT(nombre,' (',tipo,')') etiqueta FROM tes_repositorios_financieros WHERE activo=true ORDER BY tipo, nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Busca la venta mas reciente con ese folio que afecta CxC y tiene cliente.</summary>
    Public Function BuscarVentaPorFolio(folio As Long) As Long?
        Using cn = ObtenerConexion()
            cn.Open()
            ' Se acepta todo documento que afecta la cuenta de un cliente.
            Using cmd As New NpgsqlCommand("SELECT d.id FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE td.afecta_cxc_cxp=true AND d.cliente_id IS NOT NULL AND d.folio=@f ORDER BY d.fecha DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@f", folio)
                Dim r = cmd.ExecuteScalar()
                If r Is Nothing OrElse IsDBNull(r) Then Return Nothing
                Return Convert.ToInt64(r)
            End Using
        End Using
    End Function

    ''' <summary>Aplicaciones de cobros a una venta, con el folio del cobro, el importe
    ''' aplicado y la fecha.</summary>
    Public Function ObtenerAplicacionesDeVenta(ventaId As Long) As DataTable
        Dim dt As New DataTable()
        Using cn = ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand(
                "SELECT a.documento_pago_id, d.folio folio_cobro, a.importe_aplicado, a.fecha FROM cxc_documentos_aplicaciones a INNER JOIN ven_documentos d ON d.id = a.documento_pago_id WHERE a.documento_cargo_id=@venta ORDER BY a.fecha", cn))
                da.SelectCommand.Parameters.AddWithValue("@venta", ventaId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
