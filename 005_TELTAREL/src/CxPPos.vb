Imports Npgsql

''' <summary>
''' Concentradora de las cuentas por pagar a proveedor.
''' </summary>
Public Module CxPPos

    ''' <summary>
    ''' Permission name required by CancelarPagoProveedor.
    ''' </summary>
    Public Const PermisoCancelarPago As String = "cxpCancelarPago"

    Public Function ObtenerDocumentosAbiertosProveedor(proveedorId As Integer) As List(Of DocumentoAbiertoDTO)
        ' Only open documents whose code is in CodigosCargoProveedorCancelable.
        Return CxCPos.LeerDocumentosAbiertos("proveedor_id", proveedorId, CodigosCargoProveedorCancelable)
    End Function

    Public Function ObtenerSaldoAFavorProveedor(proveedorId As Integer) As List(Of DocumentoAbiertoDTO)
        Return CxCPos.LeerSaldoAFavor("proveedor_id", proveedorId)
    End Function

    ' --- Cancelación manual de un cargo a proveedor (nota de cargo, etc.) ---

    ' Códigos de los cargos a proveedor que se cancelan a mano desde aquí.
    Public ReadOnly CodigosCargoProveedorCancelable As String() = {"AS0201", "AS0401", "AS0501"}

    ''' <summary>
    ''' Requires a motivo and only accepts the codes in CodigosCargoProveedorCancelable. The rest of
    ''' the cancellation is delegated to the transactional variant.
    ''' </summary>
    Public Function CancelarCargoProveedorManual(documentoId As Long, usuarioId As Integer, motivo As String) As Long
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Indica el motivo de la cancelacion.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Validación de carril PRIMERO: un cargo ajeno a proveedor
                    ' se rechaza antes de gastar un folio.
                    Using vcmd As New NpgsqlCommand("SELECT t.codigo FROM ven_documentos d JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE d.id=@id", cn)
                        vcmd.Transaction = tx
                        vcmd.Parameters.AddWithValue("@id", documentoId)
                        ' A document that doesn't exist gives an empty code and falls into the
                        ' same rejection.
                        Dim codigoDoc As String = Convert.ToString(vcmd.ExecuteScalar())
                        If Not CodigosCargoProveedorCancelable.Contains(codigoDoc, StringComparer.OrdinalIgnoreCase) Then
                            Throw New InvalidOperationException($"El documento {documentoId} ({codigoDoc}) no es un cargo a proveedor; se cancela desde su propia pantalla.")
                        End If
                    End Using
                    ' The transactional variant locks the charge again and checks that it wasn't
                    ' already cancelled.
                    Dim nuevoId As Long = CancelarCargoProveedor(cn, tx, documentoId, usuarioId, motivo)
                    tx.Commit()
                    Return nuevoId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Registra un cargo de cuentas por pagar a proveedor (factura de servicio,
    ''' gasto, comisión, etc.). El código identifica la especie exacta del
    ''' documento. Sin código asume la factura general AS0201.
    ''' </summary>
    Public Function RegistrarCargoProveedor(proveedorId As Integer, sucursalId As Integer, usuarioId As Integer,
                                            importe As Decimal, concepto As String,
                                            Optional codigoTipo As String = Nothing,
                                            Optional fecha As Date? = Nothing,
                                            Optional fechaVencimiento As Date? = Nothing) As Long
        ' Same check as the transactional variant; it rejects before opening a connection.
        If importe <= 0 Then Throw New ArgumentException("El importe debe ser mayor a cero.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim nuevoId As Long = RegistrarCargoProveedor(cn, tx, proveedorId, sucursalId, usuarioId, importe, concepto, fecha, codigoTipo, fechaVencimiento)
                    tx.Commit()
                    Return nuevoId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Variante reutilizable dentro de una transacción existente (la compra
    ''' genera su cargo a proveedor automáticamente en la misma operación).
    ''' Crea el documento (CxP) y su póliza. Por defecto la factura general
    ''' AS0201; el codigoTipo permite la especie exacta.
    ''' </summary>
    Public Function RegistrarCargoProveedor(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                            proveedorId As Integer, sucursalId As Integer, usuarioId As Integer,
                                            importe As Decimal, concepto As String,
                                            Optional fecha As Date? = Nothing,
                                            Optional codigoTipo As String = Nothing,
                                            Optional fechaVencimiento As Date? = Nothing) As Long
        ' Repeated here for callers that bring their own transaction.
        If importe <= 0 Then Throw New ArgumentException("El importe debe ser mayor a cero.")
        ' DE10: el cargo que abre CxP no sale sin gobierno.
        Dim tipo As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, If(String.IsNullOrWhiteSpace(codigoTipo), "AS0201", codigoTipo), tx)
        Dim tipoId As Integer = tipo.Id
        ' Validation runs before requesting the folio, matching the cancellation order: a type
        ' without a CxP effect does not reach numbering.
        MotorDocumentosPos.ValidarEfectoCxCCxP(tipo)
        Dim foto = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucursalId, tipoId)
        Dim mon As Integer = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)

        Dim nuevoId As Long
        ' ", fecha" is appended to both the column list and the values with the same condition,
        ' and @fecha is added only then. All three must change together.
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, proveedor_id, usuario_id, moneda_id, total, saldo, estatus, observaciones, fecha_vencimiento" &
            If(fecha.HasValue, ", fecha", "") & ") VALUES (@tipo,@suc,@folio,@serie,@prov,@usr,@mon,@imp,@imp,'ABIERTO',@obs,COALESCE(@venc, COALESCE(@fecha_base, now())::date + COALESCE((SELECT plazo_credito_dias FROM cat_proveedores WHERE id=@prov), 0))" &
            If(fecha.HasValue, ",@fecha", "") & ")", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@tipo", tipoId)
            cmd.Parameters.AddWithValue("@suc", sucursalId)
            cmd.Parameters.AddWithValue("@folio", foto.Item2)
            cmd.Parameters.AddWithValue("@serie", foto.Item1)
            cmd.Parameters.AddWithValue("@prov", proveedorId)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.Parameters.AddWithValue("@mon", mon)
            cmd.Parameters.AddWithValue("@imp", importe)
            cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(concepto), CType(concepto, Object), DBNull.Value))
            If fecha.HasValue Then cmd.Parameters.AddWithValue("@fecha", fecha.Value)
            ' Vencimiento: explícito si se capturó; si no manda el plazo de
            ' crédito del proveedor desde su fecha de factura.
            cmd.Parameters.Add(New NpgsqlParameter("@venc", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = If(fechaVencimiento.HasValue, CObj(fechaVencimiento.Value.Date), DBNull.Value)})
            ' The parameters carry an explicit type so that a DBNull still has a known type inside
            ' COALESCE and the date addition.
            cmd.Parameters.Add(New NpgsqlParameter("@fecha_base", NpgsqlTypes.NpgsqlDbType.Timestamp) With {.Value = If(fecha.HasValue, CObj(fecha.Value), DBNull.Value)})
            cmd.ExecuteNonQuery()
            nuevoId = CompatibilidadPg.LastInsertedId(cmd)
        End Using

        ' DE10: el carril contable manda (IVA desglosado, 1105, duales).
        MotorDocumentosPos.AplicarEfectoPoliza(cn, tx, tipo, nuevoId, New Dictionary(Of String, Decimal) From {{"TOTAL", importe}}, "CXP", usuarioId, "DIARIO")

        ' The rebuild goes after the insert and the póliza so the supplier's ledger already sees
        ' the new charge.
        LedgerCobranzaPos.Reconstruir(cn, tx, FamiliaCobranza.Proveedor, proveedorId)
        Bitacora.RegistrarBitacora("CARGO_PROVEEDOR", "documentos", nuevoId,
            $"Proveedor {proveedorId} importe {importe.ToString("N2")}")
        Return nuevoId
    End Function

    ''' <summary>
    ''' Cancela un cargo a proveedor: deja un documento espejo con el importe
    ''' en negativo, marca el cargo como cancelado y reconstruye el libro del
    ''' proveedor. No mueve efectivo. Retorna el id del espejo. Hace Commit y
    ''' bitácora completos.
    ''' </summary>
    Public Function CancelarCargoProveedor(documentoId As Long, usuarioId As Integer,
                                           motivo As String) As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim nuevoId As Long = CancelarCargoProveedor(cn, tx, documentoId, usuarioId, motivo)
                    tx.Commit()
                    Return nuevoId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Variante de la cancelación del cargo dentro de una transacción
    ''' existente: reutilizable cuando la cancelación viene desde la compra
    ''' que generó el cargo en automático. El espejo toma el folio de la serie
    ''' del propio cargo y su total en negativo. No mueve efectivo.
    ''' </summary>
    Public Function CancelarCargoProveedor(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                           documentoId As Long, usuarioId As Integer,
                                           motivo As String) As Long
        ' Se valida ANTES de pedir folio: un reintento fallido no debe gastar
        ' correlativos de un documento que ya estaba cancelado.
        Dim sucursalId As Integer, tipoId As Integer, proveedorId As Integer, totalActual As Decimal, estatus As String
        ' The lock makes a concurrent cancellation wait and then see CANCELADO. A null supplier
        ' becomes 0 and is rejected below.
        Using cmd As New NpgsqlCommand("SELECT d.sucursal_id, d.tipo_documento_id, COALESCE(d.proveedor_id,0), d.total, d.estatus FROM ven_documentos d WHERE d.id=@id FOR UPDATE", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read Then Throw New InvalidOperationException("Cargo a proveedor no encontrado.")
                sucursalId = dr.GetInt32(0) : tipoId = dr.GetInt32(1) : proveedorId = dr.GetInt32(2) : totalActual = dr.GetDecimal(3) : estatus = dr.GetString(4)
            End Using
        End Using
        If estatus = "CANCELADO" Then Throw New InvalidOperationException("El cargo ya estaba cancelado.")
        If proveedorId = 0 Then Throw New InvalidOperationException("El documento " & documentoId.ToString() & " no es un cargo a proveedor.")
        ' Sin dependientes vivos (pago o anticipo aplicado aun vigente): no
        ' se desliga un cargo de su pago en silencio; se desaplica primero.
        MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoId)

        ' Folio de la serie del propio cargo.
        Dim foto = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucursalId, tipoId)

        ' El espejo hereda el tipo del cargo con el total en negativo y nace
        ' liquidado para que no abra saldo.
        Dim nuevoId As Long
        ' The mirror copies supplier, branch and currency from the original and points back to it
        ' with documento_referencia_id. It negates the total, not the saldo. Example: a 1,500.00
        ' charge produces a -1,500.00 mirror.
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, proveedor_id, usuario_id, moneda_id, documento_referencia_id, total, saldo, estatus, observaciones)
SELECT tipo_documento_id, sucursal_id, @folio, @serie, proveedor_id, @usr, moneda_id, id, -total, 0, 'LIQUIDADO', @obs FROM ven_documentos WHERE id=@docOriginal", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@folio", foto.Item2)
            cmd.Parameters.AddWithValue("@serie", foto.Item1)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.Parameters.AddWithValue("@obs", "Cancelacion de cargo a proveedor. Motivo: " & motivo)
            cmd.Parameters.AddWithValue("@docOriginal", documentoId)
            cmd.ExecuteNonQuery()
            nuevoId = CompatibilidadPg.LastInsertedId(cmd)
        End Using

        ' El cargo queda cancelado y sin saldo.
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO', saldo=0 WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId) : cmd.ExecuteNonQuery()
        End Using
        LedgerCobranzaPos.Reconstruir(cn, tx, FamiliaCobranza.Proveedor, proveedorId)

        Bitacora.RegistrarBitacora("CANCELAR_CARGO_PROVEEDOR", "documentos", documentoId, $"Proveedor {proveedorId} importe {totalActual.ToString("N2")}. Motivo: {motivo}")
        Return nuevoId
    End Function

    ''' <summary>
    ''' Registra un pago a proveedor aplicado a uno o más cargos/notas de
    ''' cargo, respetando el saldo de cada cargo.
    ''' </summary>
    Public Function RegistrarPagoProveedor(proveedorId As Integer, sucursalId As Integer, repositorioFinancieroId As Integer?,
                                           usuarioId As Integer, aplicaciones As List(Of Tuple(Of Long, Decimal)), concepto As String,
                                           Optional cuentaContableCxPId As Integer? = Nothing, Optional cajaSesionId As Long? = Nothing,
                                           Optional fechaOperacion As Date? = Nothing, Optional permitirSaldoNegativo As Boolean = False,
                                           Optional fechaContingencia As Date? = Nothing,
                                           Optional fueraDelSistema As Boolean = False) As Long
        Dim pagoFecha As Date? = If(fechaOperacion.HasValue, fechaOperacion, fechaContingencia)
        ' The total is the sum of the second elements. An empty list or a non-positive sum is
        ' rejected before opening a connection.
        If aplicaciones Is Nothing OrElse aplicaciones.Count = 0 Then Throw New InvalidOperationException("El pago no tiene aplicaciones a ningun cargo.")
        Dim total As Decimal = aplicaciones.Sum(Function(a) a.Item2)
        If total <= 0 Then Throw New ArgumentException("El importe total debe ser mayor a cero.")
        ' Todo el pago entra en una sola transacción.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim nuevoId As Long = RegistrarPagoProveedorEnTransaccion(cn, tx, proveedorId, sucursalId, repositorioFinancieroId, usuarioId, aplicaciones, concepto, cuentaContableCxPId, cajaSesionId, fechaOperacion, permitirSaldoNegativo, fechaContingencia, False, fueraDelSistema)
                    tx.Commit()
                    ' The log is written only after the commit.
                    Bitacora.RegistrarBitacora("PAGO_PROVEEDOR", "documentos", nuevoId, $"Proveedor {proveedorId} total {total.ToString("N2")}")
                    Return nuevoId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Cuerpo transaccional del pago a proveedor, reutilizable por otros
    ''' procesos (integración de entrada de mercancía) que ya tienen una
    ''' transacción abierta y necesitan sembrar el pago dentro de ella.
    ''' </summary>
    Friend Function RegistrarPagoProveedorEnTransaccion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                      proveedorId As Integer, sucursalId As Integer, repositorioFinancieroId As Integer?,
                                                      usuarioId As Integer, aplicaciones As List(Of Tuple(Of Long, Decimal)), concepto As String,
                                                      Optional cuentaContableCxPId As Integer? = Nothing, Optional cajaSesionId As Long? = Nothing,
                                                      Optional fechaOperacion As Date? = Nothing, Optional permitirSaldoNegativo As Boolean = False,
                                                      Optional fechaContingencia As Date? = Nothing,
                                                      Optional turnoYaValidado As Boolean = False,
                                                      Optional fueraDelSistema As Boolean = False) As Long
        ' Fecha retroactiva (contingencia): va al campo fecha del pago.
        Dim pagoFecha As Date? = If(fechaOperacion.HasValue, fechaOperacion, fechaContingencia)
        ' Repeated because other processes enter here directly with their own transaction.
        If aplicaciones Is Nothing OrElse aplicaciones.Count = 0 Then Throw New InvalidOperationException("El pago no tiene aplicaciones a ningun cargo.")
        Dim total As Decimal = aplicaciones.Sum(Function(a) a.Item2)
        If total <= 0 Then Throw New ArgumentException("El importe total debe ser mayor a cero.")

        ' Un turno que no es del usuario no mueve su dinero: se desancla el
        ' pago de esa sesión.
        If cajaSesionId IsNot Nothing AndAlso Not turnoYaValidado AndAlso fechaOperacion Is Nothing _
           AndAlso Not MotorDocumentosPos.TurnoEsDe(cn, tx, cajaSesionId.Value, usuarioId) Then cajaSesionId = Nothing

        ' 1) Resuelve el origen del pago: CAJA (efectivo de un usuario, vía su
        '    sesión abierta) o REPOSITORIO (banco, o efectivo de la sucursal).
        '    Si el usuario eligió un efectivo que no es suyo ni lo tiene a su
        '    cargo, se redirige a su propio repositorio.
        Dim repSaldo As Decimal = 0, repCuentaId As Integer? = Nothing
        ' Clearing the CxP account as well means the payment generates no póliza. With no
        ' repository, the saldo check and the treasury egress are also skipped.
        If fueraDelSistema Then
            ' Cinturón de seguridad del modo "fuera del sistema": el pago no
            ' toca ningún repositorio. Si por alguna vía llegara un id ligado a
            ' un banco, lo descartamos — el dinero físico salió antes.
            cajaSesionId = Nothing
            repositorioFinancieroId = Nothing
            cuentaContableCxPId = Nothing
        ElseIf repositorioFinancieroId Is Nothing AndAlso cajaSesionId Is Nothing Then
            ' Sin origen indicado: el repositorio que corresponde a quien
            ' captura sin turno.
            repositorioFinancieroId = TesoreriaPos.RepositorioSinTurno(cn, tx, sucursalId, usuarioId)
        ElseIf repositorioFinancieroId IsNot Nothing AndAlso cajaSesionId Is Nothing AndAlso Not turnoYaValidado AndAlso fechaOperacion Is Nothing Then
            ' Eligió efectivo manualmente: si no es suyo ni es su responsable,
            ' toca SU repositorio.
            Dim suyoId As Integer = TesoreriaPos.RepositorioACargoDe(cn, tx, sucursalId, usuarioId)
            Dim leResponde As Boolean
            Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM tes_repositorios_financieros WHERE id=@r AND responsable_usuario_id=@u)", cn, tx)
                cmd.Parameters.AddWithValue("@r", repositorioFinancieroId.Value) : cmd.Parameters.AddWithValue("@u", usuarioId)
                leResponde = Convert.ToBoolean(cmd.ExecuteScalar())
            End Using
            ' Redirection requires all four conditions. If the user has no repository of their own
            ' (0), the chosen one is always kept.
            If suyoId > 0 AndAlso suyoId <> repositorioFinancieroId.Value AndAlso Not leResponde AndAlso
               TesoreriaPos.EsEfectivo(cn, tx, repositorioFinancieroId.Value) Then
                repositorioFinancieroId = suyoId
            End If
        End If
        ' Candado de dueño: un repositorio explícito sin caja solo lo mueve
        ' quien puede disponer de ese efectivo.
        If repositorioFinancieroId IsNot Nothing AndAlso cajaSesionId Is Nothing AndAlso Not turnoYaValidado AndAlso fechaOperacion Is Nothing Then
            TesoreriaPos.ExigirDuenoDelEfectivo(cn, tx, repositorioFinancieroId.Value, usuarioId)
        End If
        ' Skipped with an operation date or an already validated shift. Otherwise the session,
        ' even when Nothing, is checked for accepting supplier payments.
        If fechaOperacion Is Nothing AndAlso Not turnoYaValidado Then _
            MotorDocumentosPos.ExigirCajaAceptaOperacion(cn, tx, cajaSesionId, "acepta_pago_proveedores", "pago a proveedores")
        Dim repTipoReal As String = Nothing
        If repositorioFinancieroId IsNot Nothing Then
            ' The row lock covers the saldo read here, the check below and the debit further down.
            ' Two payments against the same repository are serialized and cannot both pass on the
            ' same saldo.
            Using cmd As New NpgsqlCommand("SELECT saldo_actual, tipo, cuenta_contable_id FROM tes_repositorios_financieros WHERE id=@id FOR UPDATE", cn)
                cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", repositorioFinancieroId.Value)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read Then Throw New InvalidOperationException("Repositorio financiero no encontrado.")
                    repSaldo = dr.GetDecimal(0) : repTipoReal = dr.GetString(1) : repCuentaId = If(dr.IsDBNull(2), CType(Nothing, Integer?), dr.GetInt32(2))
                End Using
            End Using
            ' The whole payment total is compared against the saldo. It is bypassed with
            ' permitirSaldoNegativo or with the per-repository/branch permission. The message
            ' shows a negative saldo as 0.
            If Not permitirSaldoNegativo AndAlso repSaldo < total AndAlso Not CandadosPos.SaldoNegativoPermitidoRepositorio(cn, tx, repositorioFinancieroId.Value, sucursalId) Then
                Throw New InvalidOperationException("Saldo insuficiente en " & If(repTipoReal = "BANCO", "el banco", "el repositorio") & " seleccionado: tiene " & FormatoPos.Moneda(Math.Max(repSaldo, 0D)) & " y el pago es de " & FormatoPos.Moneda(total) & ".")
            End If
        End If

        ' 2) Crea el documento de pago de salida (folio de la serie AS0101).
        Dim tipoPagoInfo As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "AS0101", tx)
        Dim tipoPagoId As Integer = tipoPagoInfo.Id
        MotorDocumentosPos.ValidarEfectoCxCCxP(tipoPagoInfo)
        Dim foto = DocumentosPos.ObtenerSiguienteFolioPorSesion(cn, tx, sucursalId, tipoPagoId, cajaSesionId)
        ' El pago del proveedor lleva la moneda predeterminada del sistema
        Dim monId As Integer = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
        Dim pagoId As Long
        ' The payment is created LIQUIDADO with saldo 0, so it never shows as an open document.
        ' Its total is the sum of the applications.
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, proveedor_id, usuario_id, caja_sesion_id, moneda_id, total, saldo, estatus, observaciones" &
            If(pagoFecha.HasValue, ", fecha", "") & ") VALUES (@tipo, @suc, @folio, @serie, @prov, @usr, @caja, @mon, @tot, 0, 'LIQUIDADO', @obs" &
            If(pagoFecha.HasValue, ", @fec", "") & ")", cn)
            cmd.Transaction = tx
            If pagoFecha.HasValue Then cmd.Parameters.AddWithValue("@fec", pagoFecha.Value)
            cmd.Parameters.AddWithValue("@tipo", tipoPagoId)
            cmd.Parameters.AddWithValue("@suc", sucursalId)
            cmd.Parameters.AddWithValue("@folio", foto.Item2)
            cmd.Parameters.AddWithValue("@serie", foto.Item1)
            cmd.Parameters.AddWithValue("@prov", proveedorId)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.Parameters.AddWithValue("@caja", If(cajaSesionId IsNot Nothing, CType(cajaSesionId.Value, Object), DBNull.Value))
            cmd.Parameters.AddWithValue("@mon", monId)
            cmd.Parameters.AddWithValue("@tot", total)
            cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(concepto), CType(concepto, Object), DBNull.Value))
            cmd.ExecuteNonQuery()
            pagoId = CompatibilidadPg.LastInsertedId(cmd)
        End Using

        ' 3) Por cada cargo: valida saldo en BD, crea el detalle de aplicación y
        '    actualiza el saldo pendiente del cargo, todo dentro de la misma
        '    transacción para que los totales queden siempre consistentes.
        For Each aplic In aplicaciones
            Dim cargoId As Long = aplic.Item1
            Dim importeAplic As Decimal = aplic.Item2
            Dim saldoCargo As Decimal, provCargoId As Integer
            ' Locking each charge and requiring ABIERTO means a repeated charge in the list reads
            ' the saldo left by the previous iteration. If that one already settled it, the repeat
            ' fails as "ya no esta abierto".
            Using cmd As New NpgsqlCommand("SELECT saldo, proveedor_id FROM ven_documentos WHERE id=@id AND estatus='ABIERTO' FOR UPDATE", cn)
                cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", cargoId)
                Using dr = cmd.ExecuteReader()
                    If Not dr.Read Then Throw New InvalidOperationException("El cargo " & cargoId.ToString() & " no existe o ya no esta abierto.")
                    saldoCargo = dr.GetDecimal(0) : provCargoId = If(dr.IsDBNull(1), 0, dr.GetInt32(1))
                End Using
            End Using
            ' A charge with no supplier reads as 0 and never matches the supplier of the payment.
            If provCargoId <> proveedorId Then Throw New InvalidOperationException("El cargo " & cargoId.ToString() & " no pertenece a este proveedor.")
            ' Tolerancia de redondeo (igual que en cobranza).
            If importeAplic > saldoCargo AndAlso importeAplic - saldoCargo < 0.005D Then importeAplic = saldoCargo
            If importeAplic > saldoCargo Then Throw New InvalidOperationException("El importe aplicado (" & importeAplic.ToString("N2") & ") excede el saldo pendiente (" & saldoCargo.ToString("N2") & ") del cargo " & cargoId.ToString() & ".")
            Using cmd As New NpgsqlCommand("INSERT INTO cxp_documentos_aplicaciones (documento_pago_id, documento_cargo_id, importe_aplicado, usuario_id) VALUES (@pago,@cargo,@imp,@usr)", cn)
                cmd.Transaction = tx : cmd.Parameters.AddWithValue("@pago", pagoId) : cmd.Parameters.AddWithValue("@cargo", cargoId) : cmd.Parameters.AddWithValue("@imp", importeAplic) : cmd.Parameters.AddWithValue("@usr", usuarioId) : cmd.ExecuteNonQuery()
            End Using
            Dim nuevoSaldoCargo As Decimal = saldoCargo - importeAplic
            ' At or below 0.005 the charge becomes LIQUIDADO. Only negatives are floored at 0, so
            ' a residue such as 0.004 remains in saldo.
            Dim nuevoEstCargo As String = If(nuevoSaldoCargo <= 0.005D, "LIQUIDADO", "ABIERTO")
            Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET saldo=@saldo, estatus=@est WHERE id=@id", cn)
                cmd.Transaction = tx : cmd.Parameters.AddWithValue("@saldo", Math.Max(0D, nuevoSaldoCargo)) : cmd.Parameters.AddWithValue("@est", nuevoEstCargo) : cmd.Parameters.AddWithValue("@id", cargoId) : cmd.ExecuteNonQuery()
            End Using
        Next

        ' 3.5) Efectos financieros del pago. "Fuera del sistema" = el dinero
        '      salió antes (transferencia, banca en línea…): no se toca banco ni
        '      caja aquí; solo se marca el documento.
        If fueraDelSistema Then
            Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET sin_afectar_repositorios = true, observaciones = @obs WHERE id=@id", cn, tx)
                cmd.Parameters.AddWithValue("@obs", "Pagado fuera del sistema" & If(String.IsNullOrWhiteSpace(concepto), "", ": " & concepto.Trim()))
                cmd.Parameters.AddWithValue("@id", pagoId)
                cmd.ExecuteNonQuery()
            End Using
        ElseIf repositorioFinancieroId IsNot Nothing Then
            ' Egreso del efectivo/banco: registra el movimiento de tesorería y
            ' baja el saldo del repositorio.
            Using cmd As New NpgsqlCommand("INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, repositorio_id, importe, documento_id, concepto, usuario_id) VALUES ('PAGO_CXP', 'EGRESO', @rep, @imp, @doc, @con, @usr)", cn)
                cmd.Transaction = tx : cmd.Parameters.AddWithValue("@rep", repositorioFinancieroId.Value) : cmd.Parameters.AddWithValue("@imp", total) : cmd.Parameters.AddWithValue("@doc", pagoId) : cmd.Parameters.AddWithValue("@con", If(String.IsNullOrWhiteSpace(concepto), "Pago a proveedor", concepto)) : cmd.Parameters.AddWithValue("@usr", usuarioId) : cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand("UPDATE tes_repositorios_financieros SET saldo_actual = saldo_actual - @imp WHERE id=@id", cn)
                cmd.Transaction = tx : cmd.Parameters.AddWithValue("@imp", total) : cmd.Parameters.AddWithValue("@id", repositorioFinancieroId.Value) : cmd.ExecuteNonQuery()
            End Using

            ' Póliza: cargo a la CxP (pasivo) y abono al repositorio.
            If repCuentaId.HasValue AndAlso cuentaContableCxPId IsNot Nothing Then
                Dim lineasPago As New List(Of LineaPolizaDTO) From {
                    New LineaPolizaDTO With {.CuentaContableId = cuentaContableCxPId.Value, .Cargo = total, .Abono = 0, .Concepto = "Pago a proveedor"},
                    New LineaPolizaDTO With {.CuentaContableId = repCuentaId.Value, .Cargo = 0, .Abono = total, .Concepto = "Pago a proveedor"}}
                ContabilidadPos.GenerarPoliza(cn, tx, "EGRESOS", "Pago a proveedor", "CXP", "AS0101", pagoId, lineasPago, usuarioId)
            End If
        Else
            ' Salida del efectivo de la caja del turno: el motor registra el
            ' movimiento de caja y su efecto.
            MotorDocumentosPos.AplicarEfectoCaja(cn, tx, tipoPagoInfo, cajaSesionId, total, pagoId, "PAGO_CXP", "EGRESO", If(String.IsNullOrWhiteSpace(concepto), "Pago a proveedor", concepto), usuarioId, False, Nothing)
        End If
        ' The ledger is rebuilt after all saldos have changed, then the crosses are notified with
        ' the same applications.
        LedgerCobranzaPos.Reconstruir(cn, tx, FamiliaCobranza.Proveedor, proveedorId)
        HermanasCrucesPos.AlAbonar(cn, tx, pagoId, aplicaciones, True)
        Return pagoId
    End Function

    ''' <summary>
    ''' Cancela COMPLETO un pago a proveedor: desaplica cada cargo al que
    ''' abonó (regresándole su saldo y revirtiendo el efectivo a su origen),
    ''' crea un ajuste de reverso AE0101 por el importe negativo y marca el
    ''' pago como cancelado.
    ''' </summary>
    ''' <returns>Id del ajuste de reverso creado.</returns>
    Public Function CancelarPagoProveedor(documentoPagoId As Long, usuarioId As Integer, motivo As String) As Long
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Debes indicar el motivo para cancelar el pago.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Estatus, tipo, proveedor, sucursal y folio del pago, con
                    ' el documento bloqueado.
                    Dim estatus As String, codigoTipoPago As String, proveedorPago As Integer, sucPago As Integer, folioPago As Long, seriePago As String
                    ' FOR UPDATE OF d locks only the document row, not its type. A null serie
                    ' becomes empty so the folio can be formatted.
                    Using cmd As New NpgsqlCommand("SELECT d.estatus, td.codigo, COALESCE(d.proveedor_id,0), d.sucursal_id, d.folio, COALESCE(d.serie,'') FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE d.id=@id FOR UPDATE OF d", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoPagoId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read Then Throw New InvalidOperationException("Pago no encontrado.")
                            estatus = dr.GetString(0) : codigoTipoPago = dr.GetString(1) : proveedorPago = dr.GetInt32(2) : sucPago = dr.GetInt32(3) : folioPago = dr.GetInt64(4) : seriePago = dr.GetString(5)
                        End Using
                    End Using
                    Dim folioTexto As String = FolioDocumento.Formatear(seriePago, folioPago)
                    ' Only AS0101 is accepted; any other payment type is cancelled elsewhere.
                    If Not String.Equals(codigoTipoPago, "AS0101", StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("El documento " & folioTexto & " no es un pago a proveedor: aqui solo se cancelan pagos.")
                    If estatus = "CANCELADO" Then Throw New InvalidOperationException("El pago " & folioTexto & " ya estaba cancelado.")
                    ' DE18: cancelar un pago a proveedor exige su propio permiso.
                    If Not Sesion.UsuarioTienePermiso(cn, usuarioId, PermisoCancelarPago) Then Throw New InvalidOperationException("No tienes permiso para cancelar pagos a proveedor.")
                    MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoPagoId)

                    ' Recoge todos los cargos a los que este pago abonó para
                    ' desaplicar cada uno: el saldo vuelve al cargo.
                    Dim cargoIds As New List(Of Long)
                    ' DISTINCT is required because one payment-charge pair can have several
                    ' application rows. DesaplicarAplicacionEnTransaccion sums and deletes all of
                    ' them for the pair, so each charge must be passed only once.
                    Using cmd As New NpgsqlCommand("SELECT DISTINCT documento_cargo_id FROM cxp_documentos_aplicaciones WHERE documento_pago_id=@id", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoPagoId)
                        Using dr = cmd.ExecuteReader()
                            While dr.Read : cargoIds.Add(dr.GetInt64(0)) : End While
                        End Using
                    End Using
                    ' Example: a 1,000.00 payment applied as 400.00 + 200.00 to charge A and
                    ' 400.00 to charge B gives two calls returning 600.00 and 400.00. The total
                    ' reversed is 1,000.00 and the adjustment is -1,000.00. With no applications
                    ' it stays 0 and the adjustment carries a zero total.
                    Dim totalReversado As Decimal = 0D
                    For Each cargoId In cargoIds
                        ' The "Cancelacion del pago" prefix is load-bearing:
                        ' DesaplicarAplicacionEnTransaccion tests for it (ordinal, case-sensitive)
                        ' and then uses the motivo verbatim as the reverse-movement concept
                        ' instead of wrapping it in "Reverso de aplicacion contra cargo".
                        totalReversado += DesaplicarAplicacionEnTransaccion(cn, tx, documentoPagoId, cargoId, usuarioId, "Cancelacion del pago " & folioTexto & ": " & motivo)
                    Next

                    ' Empareja el reverso de salida de este pago con su
                    ' movimiento de origen.
                    Using cmd As New NpgsqlCommand("UPDATE tes_movimientos_tesoreria r SET reversa_de_uid=o.uid FROM tes_movimientos_tesoreria o WHERE o.documento_id=@pago AND o.tipo_movimiento='PAGO_CXP' AND r.id=(SELECT MIN(x.id) FROM tes_movimientos_tesoreria x WHERE x.documento_id=@pago AND x.tipo_movimiento='REVERSO_PAGO_CXP' AND x.reversa_de_uid IS NULL) AND NOT EXISTS (SELECT 1 FROM tes_movimientos_tesoreria y WHERE y.reversa_de_uid=o.uid)", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@pago", documentoPagoId) : cmd.ExecuteNonQuery()
                    End Using

                    ' Ajuste de reverso AE0101 con el monto revertido en negativo.
                    Dim tipoAjuste As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "AE0101", tx)
                    ' The adjustment's folio uses the payment's branch, not the user's.
                    Dim foto = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucPago, tipoAjuste.Id)
                    Dim reversoId As Long
                    ' RETURNING id lets ExecuteScalar return the new id directly.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, proveedor_id, usuario_id, moneda_id, documento_referencia_id, total, saldo, estatus, observaciones)
SELECT @tipo, sucursal_id, @folio, @serie, proveedor_id, @usr, moneda_id, id, @tot, 0, 'LIQUIDADO', @obs FROM ven_documentos WHERE id=@pago RETURNING id", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@tipo", tipoAjuste.Id) : cmd.Parameters.AddWithValue("@folio", foto.Item2) : cmd.Parameters.AddWithValue("@serie", foto.Item1) : cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@tot", -totalReversado) : cmd.Parameters.AddWithValue("@obs", "Cancelacion del pago " & folioTexto & ". Motivo: " & motivo) : cmd.Parameters.AddWithValue("@pago", documentoPagoId)
                        reversoId = Convert.ToInt64(cmd.ExecuteScalar())
                    End Using

                    ' El pago queda cancelado; si alguien más lo canceló en
                    ' paralelo, se aborta.
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO' WHERE id=@id AND estatus<>'CANCELADO'", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoPagoId)
                        If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("El pago " & folioTexto & " ya lo cancelo alguien mas.")
                    End Using

                    ' Cada cargo afectado regenera su historial, y luego el
                    ' libro del proveedor del pago.
                    For Each cargoId In cargoIds
                        LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, cargoId)
                    Next
                    If proveedorPago > 0 Then LedgerCobranzaPos.Reconstruir(cn, tx, FamiliaCobranza.Proveedor, proveedorPago)

                    tx.Commit()
                    ' The log entry is written only once the commit succeeded.
                    Bitacora.RegistrarBitacora("CANCELAR_PAGO_PROVEEDOR", "documentos", documentoPagoId, $"Pago {folioTexto} revertido {totalReversado.ToString("N2")} en {cargoIds.Count} cargo(s). Motivo: {motivo}")
                    Return reversoId
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Deshace la aplicación de un pago contra un cargo: devuelve el saldo
    ''' del cargo, reversa el dinero del pago a su origen financiero, borra la
    ''' aplicación y reconstruye el historial del cargo. Hace Commit y
    ''' bitácora completos. Devuelve el importe desaplicado. Ver
    ''' DesaplicarAplicacionEnTransaccion para el detalle.
    ''' </summary>
    Public Function DesaplicarAplicacion(documentoPagoId As Long, documentoCargoId As Long,
                                         usuarioId As Integer, motivo As String) As Decimal
        ' El motivo no es opcional: la desaplicación siempre deja rastro.
        If String.IsNullOrWhiteSpace(motivo) Then
            Throw New InvalidOperationException("Debes indicar el motivo para deshacer la aplicacion del pago.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim desaplicado As Decimal = DesaplicarAplicacionEnTransaccion(cn, tx, documentoPagoId, documentoCargoId, usuarioId, motivo)
                    ' Al quitarse este abono el historial del cargo se regenera entero.
                    LedgerCobranzaPos.ReconstruirPorDocumento(cn, tx, documentoCargoId)
                    tx.Commit()
                    Bitacora.RegistrarBitacora("DESAPLICAR_PAGO_PROVEEDOR", "documentos", documentoPagoId, $"Cargo {documentoCargoId} importe {desaplicado.ToString("N2")} -- Motivo: {motivo}")
                    Return desaplicado
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Cuerpo transaccional de la desaplicación, reutilizable por otros
    ''' procesos que ya tienen una transacción abierta. El reverso financiero
    ''' lo decide el ORIGEN del pago:
    '''  - si salió de un repositorio (banco/efectivo de sucursal), el importe
    '''    regresa a ese repositorio;
    '''  - si salió de una caja, regresa a la sesión abierta que corresponda;
    '''  - si se pagó fuera del sistema, no se mueve efectivo.
    ''' El cargo siempre regresa su saldo y el pago baja su total.
    ''' </summary>
    Friend Function DesaplicarAplicacionEnTransaccion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                     documentoPagoId As Long, documentoCargoId As Long,
                                                     usuarioId As Integer, motivo As String) As Decimal
        ' This does not rebuild the charge's ledger. Every caller must call
        ' LedgerCobranzaPos.ReconstruirPorDocumento itself after the transactional body, as
        ' DesaplicarAplicacion and CancelarPagoProveedor do.
        If String.IsNullOrWhiteSpace(motivo) Then
            Throw New InvalidOperationException("Debes indicar el motivo para deshacer la aplicacion del pago.")
        End If

        ' El ANTICIPO no se desaplica aquí: su crédito regresa desde la lista
        ' de anticipos.
        Dim codigoTipoPago As String = ""
        ' If the payment doesn't exist, the code stays empty, so this passes the anticipo check
        ' and then fails at the application sum.
        Using cmd As New NpgsqlCommand("SELECT t.codigo FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id WHERE d.id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoPagoId)
            Dim cod = cmd.ExecuteScalar()
            If cod IsNot Nothing AndAlso Not IsDBNull(cod) Then codigoTipoPago = cod.ToString()
        End Using
        ' AS0102 is rejected before touching any saldo or money.
        If String.Equals(codigoTipoPago, "AS0102", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Eso no es un pago, es un anticipo. Deshacer su aplicacion se hace en Cobranza -> Proveedores -> Anticipos a proveedor: " &
                "ahi el credito regresa al anticipo y el dinero no se mueve (nunca regreso).")
        End If

        ' Total aplicado en este par pago→cargo (puede ser varias partidas).
        Dim desaplicado As Decimal = 0D
        ' All rows of the pair are locked and added up. Example: rows of 400.00 and 200.00 give
        ' 600.00. The same rows are deleted further down, so the sum read here is exactly what
        ' gets removed.
        Using cmd As New NpgsqlCommand("SELECT importe_aplicado FROM cxp_documentos_aplicaciones WHERE documento_pago_id=@pago AND documento_cargo_id=@cargo FOR UPDATE", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@pago", documentoPagoId) : cmd.Parameters.AddWithValue("@cargo", documentoCargoId)
            Using dr = cmd.ExecuteReader()
                While dr.Read : desaplicado += dr.GetDecimal(0) : End While
            End Using
        End Using
        ' No rows, or a non-positive sum, is rejected, so undoing a pair that was already undone
        ' fails instead of adding saldo twice.
        If desaplicado <= 0 Then Throw New InvalidOperationException("No existe una aplicacion de ese pago contra ese cargo.")

        ' Regresa el saldo al cargo (vuelve a ABIERTO).
        Dim saldoActual As Decimal
        Using cmd As New NpgsqlCommand("SELECT saldo FROM ven_documentos WHERE id=@id FOR UPDATE", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoCargoId)
            Dim s = cmd.ExecuteScalar()
            If s Is Nothing OrElse IsDBNull(s) Then Throw New InvalidOperationException("El cargo no existe.")
            saldoActual = Convert.ToDecimal(s)
        End Using
        ' The charge is forced to ABIERTO and its saldo grows by the amount undone. Example: saldo
        ' 0.00 + 600.00 = 600.00.
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET saldo=@saldo, estatus='ABIERTO' WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@saldo", saldoActual + desaplicado) : cmd.Parameters.AddWithValue("@id", documentoCargoId) : cmd.ExecuteNonQuery()
        End Using

        ' Repositorio del que salió el pago; si no hay, la caja.
        Dim cargoRep As Integer?, sucursalPago As Integer
        ' The origin is taken from the single PAGO_CXP egress written when the payment was
        ' created. If there is no row, the money is treated as having come from a cash register
        ' session.
        Using cmd As New NpgsqlCommand("SELECT repositorio_id FROM tes_movimientos_tesoreria WHERE documento_id=@pago AND tipo_movimiento='PAGO_CXP' LIMIT 1", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@pago", documentoPagoId)
            Dim r = cmd.ExecuteScalar() : If r IsNot Nothing AndAlso Not IsDBNull(r) Then cargoRep = Convert.ToInt32(r)
        End Using
        ' Si el pago salió FUERA DEL SISTEMA, el reverso tampoco mueve efectivo.
        If Not CxCPos.CobroFueraDelSistema(cn, tx, documentoPagoId) Then
            If cargoRep IsNot Nothing Then
                Using cmd As New NpgsqlCommand("UPDATE tes_repositorios_financieros SET saldo_actual = saldo_actual + @imp WHERE id=@id", cn)
                    cmd.Transaction = tx : cmd.Parameters.AddWithValue("@imp", desaplicado) : cmd.Parameters.AddWithValue("@id", cargoRep.Value) : cmd.ExecuteNonQuery()
                End Using
                ' The movement keeps the payment id as documento_id and the REVERSO_PAGO_CXP type,
                ' which is what the pairing update in CancelarPagoProveedor searches for.
                Using cmd As New NpgsqlCommand("INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, repositorio_id, importe, documento_id, concepto, usuario_id) VALUES ('REVERSO_PAGO_CXP', 'INGRESO', @rep, @imp, @doc, @con, @usr)", cn)
                    cmd.Transaction = tx : cmd.Parameters.AddWithValue("@rep", cargoRep.Value) : cmd.Parameters.AddWithValue("@imp", desaplicado) : cmd.Parameters.AddWithValue("@doc", documentoPagoId) : cmd.Parameters.AddWithValue("@con", If(motivo.StartsWith("Cancelacion del pago", StringComparison.Ordinal), motivo, "Reverso de aplicacion contra cargo " & documentoCargoId.ToString() & ": " & motivo)) : cmd.Parameters.AddWithValue("@usr", usuarioId) : cmd.ExecuteNonQuery()
                End Using
            Else
                Dim cajaPagoId As Long? : sucursalPago = 0
                Using cmd As New NpgsqlCommand("SELECT caja_sesion_id, sucursal_id FROM ven_documentos WHERE id=@pago", cn)
                    cmd.Transaction = tx : cmd.Parameters.AddWithValue("@pago", documentoPagoId)
                    Using dr = cmd.ExecuteReader()
                        If dr.Read Then
                            If Not dr.IsDBNull(0) Then cajaPagoId = Convert.ToInt64(dr.GetValue(0))
                            sucursalPago = Convert.ToInt32(dr.GetValue(1))
                        End If
                    End Using
                End Using
                ' Without a repository and without a session in the payment, there is no
                ' destination for the money and everything is aborted.
                If cajaPagoId Is Nothing Then Throw New InvalidOperationException("No se encontro de donde salio este pago (ni repositorio financiero ni caja).")
                ' El reverso del efectivo entra a una sesión abierta: si no la
                ' hay, la caja no recibe el dinero.
                Dim sesionVigente As Long? = CajaPos.SesionAbiertaParaMovimiento(cn, tx, cajaPagoId, sucursalPago, usuarioId)
                If sesionVigente Is Nothing Then Throw New InvalidOperationException("El turno donde se pago ya esta cerrado y no tienes una caja abierta: abre tu caja para recibir el efectivo de regreso. Un turno cerrado ya no mueve dinero.")
                ' The cash reverse uses the AS0101 type information, the same as the original
                ' payment.
                Dim tipoReverso As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, "AS0101", tx)
                MotorDocumentosPos.AplicarEfectoCaja(cn, tx, tipoReverso, sesionVigente, desaplicado, documentoPagoId, "REVERSO_PAGO_CXP", "INGRESO", "Reverso de aplicacion contra cargo " & documentoCargoId.ToString(), usuarioId, False, Nothing)
            End If
        End If

        ' Limpia la aplicación.
        Using cmd As New NpgsqlCommand("DELETE FROM cxp_documentos_aplicaciones WHERE documento_pago_id=@pago AND documento_cargo_id=@cargo", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@pago", documentoPagoId) : cmd.Parameters.AddWithValue("@cargo", documentoCargoId) : cmd.ExecuteNonQuery()
        End Using
        ' El pago baja de monto en lo desaplicado.
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET total = total - @imp WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@imp", desaplicado) : cmd.Parameters.AddWithValue("@id", documentoPagoId) : cmd.ExecuteNonQuery()
        End Using
        Return desaplicado
    End Function

    ''' <summary>
    ''' Catálogo de proveedores para combos (solo activos).
    ''' </summary>
    Public Function ObtenerProveedoresParaCombo() As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only active suppliers, by name.
            Using da As New NpgsqlDataAdapter("SELECT id, nombre FROM cat_proveedores WHERE activo=true ORDER BY nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerCatalogoProveedores(filtro As String) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Saldo del proveedor (documentos abiertos que afectan CxP) y
            ' fecha de su último pago (AS0101).
            Dim sql As String = "SELECT a.id, a.codigo, a.nombre, a.rfc, a.agente, a.telefono, a.email," & vbCrLf &
                "       a.poblacion, a.estado," & vbCrLf &
                "       CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END activo," & vbCrLf &
                "       COALESCE(sal.saldo_total, 0) saldo_total, COALESCE(sal.saldo_a_favor, 0) saldo_a_favor, pag.fecha_ultimo_pago," & vbCrLf &
                "       a.razon_social, a.cp_fiscal, a.direccion1 direccion, a.codigo_postal, a.telefono2," & vbCrLf &
                "       a.limite_credito, a.plazo_credito_dias," & vbCrLf &
                "       CASE WHEN a.limite_credito > 0 THEN a.limite_credito - COALESCE(sal.saldo_total, 0) END credito_disponible," & vbCrLf &
                "       CASE WHEN a.bloquear_compra THEN 'Si' ELSE 'No' END bloqueado," & vbCrLf &
                "       CASE WHEN a.es_maquilador THEN 'Si' ELSE 'No' END maquilador," & vbCrLf &
                "       CASE WHEN a.es_transportista THEN 'Si' ELSE 'No' END transportista," & vbCrLf &
                "       a.nacionalidad, a.created_at::date fecha_alta" & vbCrLf &
                "FROM cat_proveedores a" & vbCrLf &
                "LEFT JOIN (" & vbCrLf &
                "    SELECT d.proveedor_id, SUM(d.saldo) FILTER (WHERE t.naturaleza = 'CARGO') saldo_total," & vbCrLf &
                "           SUM(d.saldo) FILTER (WHERE t.naturaleza <> 'CARGO') saldo_a_favor" & vbCrLf &
                "    FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id" & vbCrLf &
                "    WHERE t.afecta_cxc_cxp = true AND d.estatus = 'ABIERTO'" & vbCrLf &
                "    GROUP BY d.proveedor_id" & vbCrLf &
                ") sal ON sal.proveedor_id = a.id" & vbCrLf &
                "LEFT JOIN (" & vbCrLf &
                "    SELECT d.proveedor_id, MAX(d.fecha) fecha_ultimo_pago" & vbCrLf &
                "    FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id" & vbCrLf &
                "    WHERE t.codigo = 'AS0101'" & vbCrLf &
                "    GROUP BY d.proveedor_id" & vbCrLf &
                ") pag ON pag.proveedor_id = a.id" & vbCrLf &
                "WHERE (a.codigo LIKE @f OR sin_acentos(a.nombre::text) ILIKE sin_acentos(@f) OR a.rfc LIKE @f)" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & vbCrLf &
                "ORDER BY saldo_total DESC, a.nombre"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' A Nothing or empty filter becomes "%%". Code and RFC compare case-sensitively
                ' with LIKE; the name ignores case and accents.
                da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Busca un cargo a proveedor (CE0104) por su folio. Usado para abonar un
    ''' pago a proveedor directo a ese cargo.
    ''' </summary>
    Public Function BuscarCargoPorFolio(folio As Long) As Long?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only CE0104. If the folio repeats across series or branches, the most recent by date
            ' wins. Returns Nothing when none exists.
            Using cmd As New NpgsqlCommand("SELECT d.id FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id WHERE td.codigo='CE0104' AND d.folio=@f ORDER BY d.fecha DESC LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@f", folio)
                Dim res = cmd.ExecuteScalar()
                If res Is Nothing OrElse IsDBNull(res) Then Return Nothing
                Return Convert.ToInt64(res)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Devuelve las aplicaciones (pagos que abonaron) de un cargo dado, con el
    ''' folio de cada pago.
    ''' </summary>
    Public Function ObtenerAplicacionesDeCargo(cargoId As Long) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Rows come ordered by application date.
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand(
                    "SELECT a.documento_pago_id, d.folio folio_pago, a.importe_aplicado, a.fecha " &
                    "FROM cxp_documentos_aplicaciones a INNER JOIN ven_documentos d ON d.id = a.documento_pago_id " &
                    "WHERE a.documento_cargo_id=@cargo ORDER BY a.fecha", cn))
                da.SelectCommand.Parameters.AddWithValue("@cargo", cargoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
