Option Strict On

Imports System.Text.Json
Imports Npgsql

''' <summary>
''' Every method here that takes cn and tx runs on the caller's transaction and never commits or
''' rolls back; only the ConfirmarDocumento overload without a transaction opens and commits its
''' own.
''' </summary>
Public Module MotorDocumentosPos

#Region "Tipo de documento"

    ''' <summary> Lee la configuracion de un tipo de documento por su codigo.</summary>
    Public Function ObtenerTipoDocumento(codigo As String) As TipoDocumentoInfo
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Return ObtenerTipoDocumento(cn, codigo)
        End Using
    End Function

    ''' <summary> Lee la configuracion de un tipo de documento por su id.</summary>
    Public Function ObtenerTipoDocumentoPorId(id As Integer) As TipoDocumentoInfo
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Dim codigo As String
            Using cmd As New NpgsqlCommand("SELECT codigo FROM ven_tipos_documento WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                codigo = cmd.ExecuteScalar().ToString
            End Using
            ' The code is resolved on the same connection that then reads the full row.
            Return ObtenerTipoDocumento(cn, codigo)
        End Using
    End Function

    Public Function ObtenerTipoDocumento(cn As NpgsqlConnection, codigo As String, Optional tx As NpgsqlTransaction = Nothing) As TipoDocumentoInfo
        ' The citext cast makes the code lookup case-insensitive.
        Using cmd As New NpgsqlCommand("SELECT id, codigo, nombre, genero, naturaleza, afecta_inventario, afecta_caja, afecta_contabilidad, afecta_cxc_cxp, requiere_documento_referencia, requiere_autorizacion, afecta_apartados, proceso_negocio, orden_proceso, requiere_confirmacion_para_referenciar FROM ven_tipos_documento WHERE codigo=@c::citext", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@c", codigo)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then
                    Throw New InvalidOperationException("No existe el tipo de documento: " & codigo)
                End If
                ' Only proceso_negocio and orden_proceso are read as nullable; the flag columns go
                ' through Convert.ToBoolean.
                Dim t As New TipoDocumentoInfo With {
                    .Id = dr.GetInt32(0),
                    .Codigo = dr.GetString(1),
                    .Nombre = dr.GetString(2),
                    .Genero = dr.GetString(3),
                    .Naturaleza = dr.GetString(4),
                    .AfectaInventario = Convert.ToBoolean(dr.GetValue(5)),
                    .AfectaCaja = Convert.ToBoolean(dr.GetValue(6)),
                    .AfectaContabilidad = Convert.ToBoolean(dr.GetValue(7)),
                    .AfectaCxCCxP = Convert.ToBoolean(dr.GetValue(8)),
                    .RequiereDocumentoReferencia = Convert.ToBoolean(dr.GetValue(9)),
                    .RequiereAutorizacion = Convert.ToBoolean(dr.GetValue(10)),
                    .AfectaApartados = Convert.ToBoolean(dr.GetValue(11)),
                    .ProcesoNegocio = If(dr.IsDBNull(12), Nothing, dr.GetString(12)),
                    .OrdenProceso = If(dr.IsDBNull(13), CType(Nothing, Integer?), dr.GetInt32(13)),
                    .RequiereConfirmacionParaReferenciar = Convert.ToBoolean(dr.GetValue(14))
                }
                Return t
            End Using
        End Using
    End Function

#End Region

#Region "Confirmacion de documento"

    ''' <summary>
    ''' Confirma un documento dentro de una transacción (idempotente). Lanza InvalidOperationException si el tipo no
    ''' requiere confirmación o si el documento no existe.
    ''' </summary>
    Public Sub ConfirmarDocumento(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long)
        ' Order matters: a missing document throws, then a type that does not require confirmation
        ' throws even if the document is already authorized, and only then does an authorized
        ' document return without changes.
        Dim requiereConfirmacion As Boolean
        Dim yaAutorizado As Boolean
        Using cmd As New NpgsqlCommand("SELECT td.requiere_confirmacion_para_referenciar, d.autorizado FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then
                    Throw New InvalidOperationException("Documento no encontrado.")
                End If
                requiereConfirmacion = Convert.ToBoolean(dr.GetValue(0))
                yaAutorizado = Convert.ToBoolean(dr.GetValue(1))
            End Using
        End Using
        If Not requiereConfirmacion Then
            Throw New InvalidOperationException("El tipo de este documento no requiere confirmacion para ser referenciado.")
        End If
        If yaAutorizado Then Return
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET autorizado=true WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary> Sobrecarga sin conexión/transacción: abre su propia conexión y transacción.</summary>
    Public Sub ConfirmarDocumento(documentoId As Long, usuarioId As Integer)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' The inner overload runs and commits in its own transaction; any failure
                    ' rolls back and rethrows, so nothing is logged.
                    ConfirmarDocumento(cn, tx, documentoId)
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
        ' The log entry is written after the commit and outside the transaction. It is also
        ' written when the document was already authorized, and a logging failure does not undo
        ' the confirmation.
        Call Bitacora.RegistrarBitacora("CONFIRMAR_DOCUMENTO", "documentos", documentoId,
                                        "Confirmado por usuario " & usuarioId.ToString())
    End Sub

#End Region

#Region "Efectos del documento"

    ''' <summary>
    ''' Registra en ven_caja_movimientos el efecto de efectivo de un documento.
    ''' 1. Si cajaSesionId no esta informado o el importe no es mayor que 0, no hace nada.
    ''' 2. Valida tipoDoc.AfectaCaja, salvo que cobroPorDocumento sea True.
    ''' 3. Valida la naturaleza (INGRESO o EGRESO).
    ''' 4. Exige que el turno exista y que el usuario lo pueda operar; un turno cerrado ya no mueve dinero.
    ''' </summary>
    Public Sub AplicarEfectoCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction, tipoDoc As TipoDocumentoInfo,
                                 cajaSesionId As Long?, importe As Decimal, documentoId As Long,
                                 tipoMovimiento As String, naturalezaMovimiento As String,
                                 concepto As String, usuarioId As Integer,
                                 Optional cobroPorDocumento As Boolean = False,
                                 Optional fecha As Date? = Nothing)
        ' Zero, negative or no turno returns silently, before any configuration check.
        If importe <= 0D OrElse Not cajaSesionId.HasValue Then Return
        ' cobroPorDocumento lets a type with afecta_caja=false still record cash.
        If Not tipoDoc.AfectaCaja AndAlso Not cobroPorDocumento Then
            Throw New InvalidOperationException(
                "El tipo de documento '" & tipoDoc.Codigo & "' no esta configurado para afectar caja (afecta_caja=false), " &
                "pero se intento registrar un movimiento de efectivo.")
        End If
        If naturalezaMovimiento <> "INGRESO" AndAlso naturalezaMovimiento <> "EGRESO" Then
            Throw New ArgumentException("naturalezaMovimiento debe ser INGRESO o EGRESO.")
        End If
        ' Solo un turno abierto y operable por el usuario recibe el efectivo.
        Dim abierta As Boolean? = CajaPos.TurnoOperablePor(cn, tx, cajaSesionId.Value, usuarioId)
        ' Nothing means the turno does not exist; False is reported as a closed turno.
        If Not abierta.HasValue Then Throw New InvalidOperationException("No existe el turno de caja #" & cajaSesionId.Value.ToString() & ".")
        If Not abierta.Value Then Throw New InvalidOperationException("El turno de caja #" & cajaSesionId.Value.ToString() & " ya esta cerrado: un turno cerrado ya no mueve dinero. Lo que se devuelva, cancele o revierta despues sale del turno abierto de hoy.")
        Using cmd As New NpgsqlCommand("INSERT INTO ven_caja_movimientos (caja_sesion_id, documento_id, tipo_movimiento, naturaleza, importe, concepto, usuario_id, fecha) VALUES (@caja,@doc,@tipo,@nat,@imp,@con,@usr,COALESCE(@f,CURRENT_TIMESTAMP))", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@caja", cajaSesionId.Value)
            cmd.Parameters.AddWithValue("@doc", documentoId)
            cmd.Parameters.AddWithValue("@tipo", tipoMovimiento)
            cmd.Parameters.AddWithValue("@nat", naturalezaMovimiento)
            cmd.Parameters.AddWithValue("@imp", importe)
            cmd.Parameters.AddWithValue("@con", concepto)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            ' La fecha se envia SIN marca de zona (Unspecified) a la columna timestamp sin zona;
            ' sin fecha se usa CURRENT_TIMESTAMP.
            cmd.Parameters.Add(New NpgsqlParameter("@f", NpgsqlTypes.NpgsqlDbType.Timestamp) With {.Value = If(fecha.HasValue, CObj(DateTime.SpecifyKind(fecha.Value, DateTimeKind.Unspecified)), DBNull.Value)})
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Asienta el efectivo de un pago de un documento: si se informa un turno de caja, registra el
    ''' movimiento en ese turno; si no hay turno, valida que el tipo afecte caja y lo registra en
    ''' tesoreria como efectivo fuera de turno. La naturaleza es la del pago: COBRO ingresa, PAGO egresa.
    ''' </summary>
    Friend Sub AplicarEfectivoEnTurnoOCajaGerente(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                 tipoDoc As TipoDocumentoInfo, cajaSesionId As Long?, sucursalId As Integer,
                                 importe As Decimal, documentoId As Long,
                                 tipoMovimiento As String, naturaleza As String, concepto As String,
                                 usuarioId As Integer, tipoTesoreria As String,
                                 Optional repositorioFijoId As Integer = 0)
        ' With a turno, AplicarEfectoCaja repeats the amount and afecta_caja checks and adds the
        ' turno checks; without one, afecta_caja is checked here because there is no
        ' cobroPorDocumento bypass on this path.
        If importe <= 0D Then Return
        If cajaSesionId.HasValue Then
            AplicarEfectoCaja(cn, tx, tipoDoc, cajaSesionId, importe, documentoId, tipoMovimiento, naturaleza, concepto, usuarioId)
        Else
            If Not tipoDoc.AfectaCaja Then
                Throw New InvalidOperationException(
                    "El tipo de documento '" & tipoDoc.Codigo & "' no esta configurado para afectar caja (afecta_caja=false), " &
                    "pero se intento registrar un movimiento de efectivo.")
            End If
            ' Without a turno the cash goes to treasury as cash outside a shift, for the given
            ' sucursal.
            TesoreriaPos.RegistrarEfectivoFueraDeTurno(cn, tx, sucursalId, usuarioId, tipoTesoreria, naturaleza, importe, documentoId, concepto, repositorioFijoId)
        End If
    End Sub

    ''' <summary>
    ''' True si el turno de caja #cajaSesionId lo abrio o lo reabrio el usuario indicado.
    ''' </summary>
    Friend Function TurnoEsDe(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long, usuarioId As Integer) As Boolean
        ' IS NOT DISTINCT FROM makes a null reabierta_por_usuario_id compare as false instead of
        ' null.
        Using cmd As New NpgsqlCommand("SELECT usuario_apertura_id = @u OR reabierta_por_usuario_id IS NOT DISTINCT FROM @u FROM ven_caja_sesiones WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", cajaSesionId)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            Dim r As Object = cmd.ExecuteScalar()
            ' A missing turno (Nothing) and a null result (DBNull) both count as not belonging to
            ' the user.
            Return r IsNot Nothing AndAlso r IsNot DBNull.Value AndAlso CBool(r)
        End Using
    End Function

    ''' <summary> Valida que el tipo de documento este configurado para afectar inventario antes de mover existencia.</summary>
    Public Sub ValidarEfectoInventario(tipoDoc As TipoDocumentoInfo)
        If Not tipoDoc.AfectaInventario Then
            Throw New InvalidOperationException(
                "El tipo de documento '" & tipoDoc.Codigo & "' no esta configurado para afectar inventarios " &
                "(afecta_inventario=false), pero se intento mover existencia.")
        End If
    End Sub

    ''' <summary> Valida que el tipo de documento este configurado para afectar cxc/cxp antes de aplicar saldos.</summary>
    Public Sub ValidarEfectoCxCCxP(tipoDoc As TipoDocumentoInfo)
        If Not tipoDoc.AfectaCxCCxP Then
            Throw New InvalidOperationException(
                "El tipo de documento '" & tipoDoc.Codigo & "' no esta configurado para afectar cuentas por " &
                "cobrar/pagar (afecta_cxc_cxp=false), pero se intento aplicar un saldo.")
        End If
    End Sub

    ''' <summary> Valida que el tipo de documento tenga documento referencia informado cuando su configuracion lo exige.</summary>
    Public Sub ValidarDocumentoReferencia(tipoDoc As TipoDocumentoInfo, documentoReferenciaId As Long?)
        If tipoDoc.RequiereDocumentoReferencia AndAlso Not documentoReferenciaId.HasValue Then
            Throw New InvalidOperationException(
                "El tipo de documento '" & tipoDoc.Codigo & "' requiere referenciar un documento anterior " &
                "(usa 'Jalar de documento anterior...').")
        End If
    End Sub

    ''' <summary>
    ''' Valida que un documento que consume credito entre al limite de credito disponible del tercero.
    ''' Lanza InvalidOperationException si el tercero esta bloqueado o si el saldo actual mas el monto
    ''' nuevo exceden el limite.
    ''' - nombreTercero es solo para el mensaje de error.
    ''' - montoNuevo se pasa ya normalizado al signo del documento: negativo si el documento reduce el saldo
    '''   y positivo si lo incrementa.
    ''' La condicion que se valida es saldoActual + montoNuevo > limite.
    ''' </summary>
    Public Sub ValidarLimiteCredito(bloqueado As Boolean, limite As Decimal, saldoActual As Decimal, montoNuevo As Decimal, Optional nombreTercero As String = "el tercero")
        ' A blocked third party is rejected before the limit is looked at, whatever the amounts.
        If bloqueado Then
            Throw New InvalidOperationException("Se bloqueo el credito para " & nombreTercero & ".")
        End If
        ' Reaching the limit exactly passes. Example: limite 10,000, saldo 9,500, montoNuevo 600
        ' gives 10,100 and throws; 500 gives 10,000 and passes. A reducing document still throws
        ' if the balance stays above the limit.
        If saldoActual + montoNuevo > limite Then
            Throw New InvalidOperationException("El credito solicitado excede el limite disponible de " & nombreTercero & " (limite: " & limite.ToString("N2") & ", saldo actual: " & saldoActual.ToString("N2") & ").")
        End If
    End Sub

#End Region

#Region "Procesamiento de referencias"

    ''' <summary>
    ''' Procesa la referencia de un renglon del documento que se genera respecto del renglon de
    ''' origen: bloquea el renglon de origen, valida que la cantidad usada no exceda lo pendiente
    ''' por referenciar, suma la cantidad a cantidad_referenciada y, si el documento de origen
    ''' aparta mercancia, libera el apartado correspondiente (convertido a unidades base).
    ''' </summary>
    ''' <param name="cn">Objeto connection</param>
    ''' <param name="tx">Objeto transaction que se esta utilizando para la generación del documento que hace la referencia.</param>
    ''' <param name="detalleReferenciaId">Id del renglon de origen en ven_documentos_detalle.</param>
    ''' <param name="cantidadUsada">Cantidad que toma el renglon del documento que referencia.</param>
    Public Sub ProcesarReferenciaLinea(cn As NpgsqlConnection, tx As NpgsqlTransaction, detalleReferenciaId As Long, cantidadUsada As Decimal)
        Dim articuloId As Integer, almacenId As Integer, descripcion As String = ""
        Dim apartaVenta As Boolean
        Dim unidadId As Integer? = Nothing, factorConversion As Decimal? = Nothing
        ' FOR UPDATE locks the source row, so two documents referencing it at once run one after
        ' the other, and the second reads the first one's cantidad_referenciada. Example: cantidad
        ' 10, referenciada 7, pending 3; using 4 throws, using 3 passes.
        Using cmd As New NpgsqlCommand("SELECT dd.articulo_id, dd.almacen_id, dd.descripcion_articulo, dd.cantidad, dd.cantidad_referenciada, (td.afecta_apartados AND d.aparta), dd.unidad_id, dd.factor_conversion
FROM ven_documentos_detalle dd
INNER JOIN ven_documentos d ON d.id = dd.documento_id
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
WHERE dd.id=@id FOR UPDATE", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", detalleReferenciaId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("El renglon de referencia " & detalleReferenciaId & " no existe.")
                articuloId = dr.GetInt32(0)
                almacenId = dr.GetInt32(1)
                descripcion = dr.GetString(2)
                Dim cantidad = dr.GetDecimal(3)
                Dim cantidadReferenciada = dr.GetDecimal(4)
                apartaVenta = Convert.ToBoolean(dr.GetValue(5))
                unidadId = If(dr.IsDBNull(6), CType(Nothing, Integer?), CType(dr.GetInt32(6), Integer?))
                factorConversion = If(dr.IsDBNull(7), CType(Nothing, Decimal?), CType(dr.GetDecimal(7), Decimal?))
                Dim cantidadPendiente As Decimal = cantidad - cantidadReferenciada
                If cantidadUsada > cantidadPendiente Then
                    Throw New InvalidOperationException(
                        "'" & descripcion & "': se intenta referenciar " & cantidadUsada.ToString("N3") &
                        " pero solo hay " & cantidadPendiente.ToString("N3") & " disponible en el documento de origen.")
                End If
            End Using
        End Using
        ' Se actualiza la cantidad referenciada del renglon de origen.
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos_detalle SET cantidad_referenciada = cantidad_referenciada + @cant WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@cant", cantidadUsada)
            cmd.Parameters.AddWithValue("@id", detalleReferenciaId)
            cmd.ExecuteNonQuery()
        End Using
        ' Si el documento de origen aparta, se libera el apartado de la cantidad referenciada.
        If apartaVenta Then
            ' The reservation is kept in base units, so the used quantity is converted with the
            ' source row's own unidad_id and factor_conversion.
            InventarioPos.LiberarApartado(cn, tx, articuloId, almacenId, InventarioPos.ConvertirACantidadBaseHistorico(cn, tx, articuloId, cantidadUsada, unidadId, factorConversion))
        End If
    End Sub

    ''' <summary>
    ''' Reversa la referencia de un renglon cuando el documento destino se cancela: devuelve la
    ''' cantidad a cantidad_referenciada del renglon referenciado y, si el documento de origen aparta,
    ''' vuelve a apartar la mercancia.
    ''' </summary>
    Public Sub ReversarReferenciaLinea(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                       detalleReferenciaId As Long, cantidadUsada As Decimal)
        Dim articuloId As Integer, almacenId As Integer, aparta As Boolean
        Dim unidadId As Integer? = Nothing, factorConversion As Decimal? = Nothing
        ' Same row lock as ProcesarReferenciaLinea. No pending-quantity check applies when giving
        ' quantity back.
        Using cmd As New NpgsqlCommand("SELECT dd.articulo_id, dd.almacen_id, (td.afecta_apartados AND d.aparta), dd.unidad_id, dd.factor_conversion
FROM ven_documentos_detalle dd
INNER JOIN ven_documentos d ON d.id = dd.documento_id
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
WHERE dd.id=@id FOR UPDATE", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", detalleReferenciaId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("El renglon de referencia " & detalleReferenciaId & " no existe.")
                articuloId = dr.GetInt32(0)
                almacenId = dr.GetInt32(1)
                aparta = Convert.ToBoolean(dr.GetValue(2))
                unidadId = If(dr.IsDBNull(3), CType(Nothing, Integer?), CType(dr.GetInt32(3), Integer?))
                factorConversion = If(dr.IsDBNull(4), CType(Nothing, Decimal?), CType(dr.GetDecimal(4), Decimal?))
            End Using
        End Using
        ' GREATEST keeps cantidad_referenciada from going below 0. Example: referenciada 2,
        ' reversing 5 leaves 0, not -3.
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos_detalle SET cantidad_referenciada = GREATEST(0, cantidad_referenciada - @cant) WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@cant", cantidadUsada)
            cmd.Parameters.AddWithValue("@id", detalleReferenciaId)
            cmd.ExecuteNonQuery()
        End Using
        If aparta Then
            ' The reservation is restored with the same base-unit conversion used when it was
            ' released.
            InventarioPos.RegistrarApartado(cn, tx, articuloId, almacenId, InventarioPos.ConvertirACantidadBaseHistorico(cn, tx, articuloId, cantidadUsada, unidadId, factorConversion))
        End If
    End Sub

    ''' <summary>
    ''' Si con la referencia que se acaba de procesar ya no falta nada por referenciar en el documento
    ''' de origen ABIERTO, lo marca 'LIQUIDADO'. Solo aplica a tipos que no afectan inventario ni cuentas.
    ''' </summary>
    Public Sub CerrarReferenciaSiYaNoFaltaNada(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoReferenciaId As Long)
        Dim esFisico As Boolean
        Dim estatus As String = ""
        Using cmd As New NpgsqlCommand("SELECT td.afecta_inventario, td.afecta_cxc_cxp, d.estatus
FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoReferenciaId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Return
                ' Only types that affect neither inventory nor cxc/cxp are closed automatically;
                ' any other type returns unchanged.
                esFisico = Not Convert.ToBoolean(dr(0)) AndAlso Not Convert.ToBoolean(dr(1))
                estatus = dr.GetString(2)
            End Using
        End Using
        If Not esFisico OrElse estatus <> "ABIERTO" Then Return
        Dim pendientes As Integer
        ' Counts rows still below their quantity. A document with no rows counts 0 and is marked
        ' LIQUIDADO.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_documentos_detalle WHERE documento_id=@id AND cantidad > cantidad_referenciada", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoReferenciaId)
            pendientes = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        If pendientes <= 0 Then
            Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='LIQUIDADO' WHERE id=@id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@id", documentoReferenciaId)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Reversa del cierre de referencia: si el documento del renglon estaba 'LIQUIDADO' y, tras
    ''' devolverle la cantidad, vuelve a tener renglones pendientes por referenciar, lo deja otra
    ''' vez 'ABIERTO'. Solo aplica a tipos que no afectan inventario ni cuentas.
    ''' </summary>
    Public Sub ReabrirReferenciaSiVolvioAFaltar(cn As NpgsqlConnection, tx As NpgsqlTransaction, detalleReferenciaId As Long)
        Dim documentoId As Long
        Dim esFisico As Boolean
        Dim estatus As String = ""
        Using cmd As New NpgsqlCommand("SELECT d.id, td.afecta_inventario, td.afecta_cxc_cxp, d.estatus
FROM ven_documentos_detalle dd
INNER JOIN ven_documentos d ON d.id = dd.documento_id
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
WHERE dd.id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", detalleReferenciaId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Return
                documentoId = dr.GetInt64(0)
                esFisico = Not Convert.ToBoolean(dr(1)) AndAlso Not Convert.ToBoolean(dr(2))
                estatus = dr.GetString(3)
            End Using
        End Using
        ' Only a LIQUIDADO document of a type that affects neither inventory nor cxc/cxp is
        ' reopened.
        If Not esFisico OrElse estatus <> "LIQUIDADO" Then Return
        Dim pendientes As Integer
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_documentos_detalle WHERE documento_id=@id AND cantidad > cantidad_referenciada", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoId)
            pendientes = Convert.ToInt32(cmd.ExecuteScalar())
        End Using
        ' Still nothing pending after the reversal: the document stays LIQUIDADO.
        If pendientes = 0 Then Return
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='ABIERTO' WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Al cancelar un documento que aparta, libera el apartado de cada uno de sus renglones (la
    ''' cantidad que todavia no se referencio). El almacen es el del renglon o, si no tiene, el del
    ''' documento. Si el documento no aparta no hace nada.
    ''' </summary>
    Public Sub LiberarApartadosDeDocumento(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long)
        Dim apartaBase As Object
        Using cmd As New NpgsqlCommand("SELECT (td.afecta_apartados AND d.aparta) FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoId)
            apartaBase = cmd.ExecuteScalar()
        End Using
        ' Nothing means the document does not exist and DBNull means a null flag; both return
        ' without releasing anything.
        If apartaBase Is Nothing OrElse IsDBNull(apartaBase) OrElse Not Convert.ToBoolean(apartaBase) Then Return
        ' Se lee primero y se libera despues, para no cruzar dos lecturas abiertas en la misma
        ' conexion (las consultas deben quedar cerradas antes de hacer la siguiente).
        Dim renglones As New List(Of (articuloId As Integer, almacenId As Integer, porReferenciar As Decimal,
                                      unidadId As Integer?, factorConversion As Decimal?))
        ' The row's warehouse wins, otherwise the header's. Only the unreferenced remainder is
        ' released, because the referenced part was already released by ProcesarReferenciaLinea.
        Using cmd As New NpgsqlCommand("SELECT dd.articulo_id, COALESCE(dd.almacen_id, d.almacen_id), dd.cantidad - dd.cantidad_referenciada, dd.unidad_id, dd.factor_conversion
FROM ven_documentos_detalle dd
INNER JOIN ven_documentos d ON d.id = dd.documento_id
WHERE dd.documento_id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    renglones.Add((dr.GetInt32(0), If(dr.IsDBNull(1), 0, dr.GetInt32(1)), dr.GetDecimal(2),
                                   If(dr.IsDBNull(3), CType(Nothing, Integer?), CType(dr.GetInt32(3), Integer?)),
                                   If(dr.IsDBNull(4), CType(Nothing, Decimal?), CType(dr.GetDecimal(4), Decimal?))))
                End While
            End Using
        End Using
        For Each rg In renglones
            ' Fully referenced rows, and rows with no warehouse on either the row or the header
            ' (read as 0), are skipped.
            If rg.porReferenciar > 0 AndAlso rg.almacenId > 0 Then
                InventarioPos.LiberarApartado(cn, tx, rg.articuloId, rg.almacenId,
                    InventarioPos.ConvertirACantidadBaseHistorico(cn, tx, rg.articuloId, rg.porReferenciar, rg.unidadId, rg.factorConversion))
            End If
        Next
    End Sub

#End Region

#Region "Modificacion de documentos de planeacion"

    ''' <summary>
    ''' True si el tipo de documento solo planea la operacion: no mueve ni inventario ni cuentas ni caja
    ''' ni contabilidad. Un documento asi el usuario puede modificarlo sin revertir su efecto, porque no
    ''' hay efecto. Los que si mueven lo real se corrigen cancelando y capturando de nuevo.
    ''' </summary>
    Public Function EsSoloPlaneacion(tipo As TipoDocumentoInfo) As Boolean
        ' All four flags must be false; one true flag means the document is corrected by
        ' cancelling and recapturing.
        Return Not tipo.AfectaInventario AndAlso Not tipo.AfectaCxCCxP AndAlso
               Not tipo.AfectaCaja AndAlso Not tipo.AfectaContabilidad
    End Function

    Public Class DocumentoAModificar
        Public Property Folio As Long
        Public Property Serie As String
        Public Property SucursalId As Integer
        Public Property AlmacenId As Integer
        Public Property TotalAnterior As Decimal
    End Class

    ''' <summary>
    ''' Deja listo para corregir un documento de planeacion: verifica que sea del tipo indicado, que
    ''' siga abierto, que no haya llegado de otra empresa ni de otra sucursal, que no se haya mandado a
    ''' otra empresa, que no se haya surtido ni una parte y que nada vivo dependa de el; suelta sus
    ''' apartados y borra sus renglones para recapturarlos (la cabecera se conserva: mismo documento,
    ''' mismo folio). Devuelve folio, serie, sucursal, almacen y total anterior.
    ''' </summary>
    Public Function PrepararModificacion(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long, tipo As TipoDocumentoInfo) As DocumentoAModificar
        Dim d As New DocumentoAModificar
        Dim estatus As String, tipoActual As Integer
        Dim deOtraEmpresa As Boolean, deOtraSucursal As Boolean
        ' FOR UPDATE holds the header row until commit, so a concurrent modification or
        ' cancellation of the same document waits. A non-null enlace_origen_documento_id sets
        ' deOtraEmpresa and a non-null orden_remota_uid sets deOtraSucursal.
        Using cmd As New NpgsqlCommand("SELECT tipo_documento_id, estatus, folio, COALESCE(serie,''), sucursal_id, COALESCE(almacen_id,0), total,
       enlace_origen_documento_id IS NOT NULL, orden_remota_uid IS NOT NULL
  FROM ven_documentos WHERE id=@id FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("No existe el documento que se quiere modificar.")
                tipoActual = dr.GetInt32(0)
                estatus = dr.GetString(1)
                d.Folio = dr.GetInt64(2)
                d.Serie = dr.GetString(3)
                d.SucursalId = dr.GetInt32(4)
                d.AlmacenId = dr.GetInt32(5)
                d.TotalAnterior = dr.GetDecimal(6)
                deOtraEmpresa = dr.GetBoolean(7)
                deOtraSucursal = dr.GetBoolean(8)
            End Using
        End Using
        ' The label uses the expected type's name, since it is built before the type check.
        Dim etiqueta = tipo.Nombre & " " & FolioDocumento.Formatear(d.Serie, d.Folio)
        ' The checks run in this order and the first failure wins: type, planning only, ABIERTO,
        ' origin, sent to another company, partly supplied, live dependents.
        If tipoActual <> tipo.Id Then Throw New InvalidOperationException("No se puede modificar: el documento no es un(a) " & tipo.Nombre & ".")
        If Not EsSoloPlaneacion(tipo) Then Throw New InvalidOperationException("No se puede modificar " & etiqueta & ": mueve inventario, cuentas o caja. Un documento asi se cancela y se captura de nuevo.")
        If estatus <> "ABIERTO" Then Throw New InvalidOperationException("No se puede modificar " & etiqueta & ": esta " & estatus & ". Solo se modifica lo que sigue abierto.")
        If deOtraEmpresa OrElse deOtraSucursal Then Throw New InvalidOperationException("No se puede modificar " & etiqueta & ": llego de otra empresa o sucursal. Se modifica alla, donde se capturo.")
        ' Si ya se envio a otra empresa, se cancela y se captura otro.
        Using cmdEnl As New NpgsqlCommand("SELECT to_regclass('sis_enlaces_pendientes') IS NOT NULL", cn, tx)
            If Convert.ToBoolean(cmdEnl.ExecuteScalar()) Then
                Using cmdPen As New NpgsqlCommand("SELECT 1 FROM sis_enlaces_pendientes WHERE documento_origen_id=@id LIMIT 1", cn, tx)
                    cmdPen.Parameters.AddWithValue("@id", documentoId)
                    If cmdPen.ExecuteScalar() IsNot Nothing Then Throw New InvalidOperationException("No se puede modificar " & etiqueta & ": ya se envio a otra empresa. Cancelalo y captura otro.")
                End Using
            End If
        End Using
        ' Any nonzero cantidad_referenciada blocks, even on a single row.
        Using cmd As New NpgsqlCommand("SELECT 1 FROM ven_documentos_detalle WHERE documento_id=@id AND cantidad_referenciada <> 0 LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            If cmd.ExecuteScalar() IsNot Nothing Then Throw New InvalidOperationException("No se puede modificar " & etiqueta & ": ya se surtio una parte. Lo surtido no se reescribe; captura otro por lo que cambie.")
        End Using
        ' Nada vivo puede depender de el: mismas reglas que la cancelacion.
        Try
            ExigirSinDependientesVivos(cn, tx, documentoId)
        Catch ex As InvalidOperationException When ex.Message.StartsWith("No se puede cancelar")
            Throw New InvalidOperationException("No se puede modificar" & ex.Message.Substring("No se puede cancelar".Length))
        End Try
        ' Al sobrescribir los renglones sus apartados quedarian huerfanos: se liberan antes.
        LiberarApartadosDeDocumento(cn, tx, documentoId)
        ' Only the rows are deleted; the header, and with it the id, folio and serie, stays for
        ' the recapture.
        Using cmd As New NpgsqlCommand("DELETE FROM ven_documentos_detalle WHERE documento_id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@id", documentoId)
            cmd.ExecuteNonQuery()
        End Using
        Return d
    End Function

#End Region

#Region "Exigencia de cancelacion sin dependiente vivo"

    ''' <summary>
    ''' Exige que no quede nada VIVO (no cancelado) apegado al documento que se va a cancelar:
    ''' documentos que DERIVAN de el (se generaron en su base o tomaron sus renglones), pagos aplicados
    ''' a el, globales que lo incluyen, documentos generados en otra empresa a partir de el, embarques
    ''' pendientes o en ruta que lo llevan, y documentos pagados con su vale. Si hay alguno, lanza
    ''' excepcion: se cancela primero el de arriba y luego este. Todo dentro de la misma transaccion.
    ''' </summary>
    Public Sub ExigirSinDependientesVivos(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long)
        ' Seven kinds of dependents are each tagged with an orden from 1 to 7. ORDER BY orden
        ' LIMIT 1 reports only the first blocker, so one call names one dependent even when
        ' several exist. Every branch must return the same five columns with folio as bigint,
        ' which is why the shipment branch casts e.id and supplies an empty serie. Branch 1
        ' ignores cancellation-genre types, same-type documents whose total is zero or negative,
        ' and the document this one itself references, so two documents that point at each other
        ' do not block on that back-reference. Branch 5 only counts links whose destination schema
        ' is empty or the current one; other schemas are checked afterwards.
        Using cmd As New NpgsqlCommand("
WITH p AS (SELECT id, tipo_documento_id, documento_referencia_id FROM ven_documentos WHERE id=@id)
SELECT orden, tipo, serie, folio, motivo FROM (
  SELECT 1 orden, td.nombre tipo, COALESCE(h.serie,'') serie, h.folio, 'se genero a partir de este' motivo
    FROM p JOIN ven_documentos h ON h.documento_referencia_id = p.id
    JOIN ven_tipos_documento td ON td.id = h.tipo_documento_id
   WHERE h.estatus <> 'CANCELADO' AND td.genero <> 'CANCELACION'
     AND NOT (h.tipo_documento_id = p.tipo_documento_id AND h.total <= 0)
     AND h.id IS DISTINCT FROM p.documento_referencia_id
  UNION ALL
  SELECT 2, td.nombre, COALESCE(h.serie,''), h.folio, 'tomo renglones de este'
    FROM ven_documentos_detalle pd
    JOIN ven_documentos_detalle hd ON hd.detalle_referencia_id = pd.id
    JOIN ven_documentos h ON h.id = hd.documento_id
    JOIN ven_tipos_documento td ON td.id = h.tipo_documento_id
   WHERE pd.documento_id = @id AND h.id <> @id AND h.estatus <> 'CANCELADO' AND td.genero <> 'CANCELACION'
  UNION ALL
  SELECT 3, td.nombre, COALESCE(pg.serie,''), pg.folio, 'esta aplicado a este documento'
    FROM cob_documentos_aplicaciones ap
    JOIN ven_documentos pg ON pg.id = ap.documento_pago_id
    JOIN ven_tipos_documento td ON td.id = pg.tipo_documento_id
   WHERE ap.documento_cargo_id = @id AND pg.estatus <> 'CANCELADO'
  UNION ALL
  SELECT 4, td.nombre, COALESCE(gl.serie,''), gl.folio, 'lo incluye'
    FROM ven_documentos_global_detalle g
    JOIN ven_documentos gl ON gl.id = g.documento_global_id
    JOIN ven_tipos_documento td ON td.id = gl.tipo_documento_id
   WHERE g.documento_id = @id AND gl.estatus <> 'CANCELADO' AND COALESCE(gl.cfdi_estatus,'') <> 'CANCELADO'
  UNION ALL
  SELECT 5, td.nombre, COALESCE(dd.serie,''), dd.folio, 'se genero en la otra empresa a partir de este'
    FROM sis_enlaces_pendientes e
    JOIN sis_enlaces_empresa en ON en.id = e.enlace_id AND COALESCE(NULLIF(en.esquema_destino,''), current_schema()) = current_schema()
    JOIN ven_documentos dd ON dd.id = e.documento_destino_id
    JOIN ven_tipos_documento td ON td.id = dd.tipo_documento_id
   WHERE e.documento_origen_id = @id AND e.estado = 'GENERADO' AND dd.estatus <> 'CANCELADO'
  UNION ALL
  SELECT 6, 'embarque', '', e.id::bigint, 'lo lleva (' || lower(e.estatus) || ')'
    FROM log_embarques_documentos ed
    JOIN log_embarques e ON e.id = ed.embarque_id
   WHERE ed.documento_id = @id AND e.estatus IN ('PENDIENTE','EN_RUTA')
  UNION ALL
  SELECT 7, td.nombre, COALESCE(v.serie,''), v.folio, 'se pago con el vale de esta devolucion'
    FROM ven_documentos_pagos dp
    JOIN ven_documentos v ON v.id = dp.documento_id
    JOIN ven_tipos_documento td ON td.id = v.tipo_documento_id
   WHERE dp.documento_vale_id = @id AND v.estatus <> 'CANCELADO'
) x ORDER BY orden LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then
                    ' The reader must be closed before the nested call, because it runs its own
                    ' commands on the same connection and Npgsql allows only one open reader per
                    ' connection.
                    dr.Close()
                    ' Sin dependientes locales: se revisan las copias generadas en otros esquemas.
                    ExigirSinDestinoVivoEnOtroEsquema(cn, tx, documentoId)
                    Return
                End If
                Dim orden As Integer = dr.GetInt32(0)
                Dim etiqueta As String = dr.GetString(1) & " " & FolioDocumento.Formatear(dr.GetString(2), dr.GetInt64(3))
                Dim motivo As String = dr.GetString(4)
                ' Orden 6 is the shipment branch: the blocker is a shipment, not a document, so
                ' the message asks to remove it from the shipment instead of cancelling a
                ' document.
                If orden = 6 Then Throw New InvalidOperationException("No se puede cancelar: el " & etiqueta & " " & motivo & ". Sacalo primero de ese embarque o cancela el embarque.")
                Throw New InvalidOperationException("No se puede cancelar: el documento " & etiqueta & " " & motivo & ". Cancela primero ese documento.")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Antes de cancelar un documento que se genero en otra sucursal de la misma empresa: si la
    ''' copia ya fue confirmada por alla (surtieron, confirmaron la devolucion o el abono, o ya
    ''' recibieron la mercancia), la cancelacion se bloquea como lo haria una dependencia local.
    ''' Si sigue intacta (EN_SITIO) o aun esta por confirmar (POR_CONFIRMAR), se retira: para un
    ''' sitio remoto se encola un aviso para que la retire, y se marca la bandeja como cancelada
    ''' por el origen.
    ''' </summary>
    Private Sub ExigirSinDestinoVivoEnOtroEsquema(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long)
        ' Las copias viven en esquemas distintos dentro de esta misma base. Cancelar el origen
        ' exige que las copias vivas en su destino se cancelen primero.
        Dim locales As New List(Of (esquema As String, id As Long))
        ' Both tables must exist or the method returns at once, which skips the other-schema
        ' copies and the sibling bandejas alike.
        Using cmdE As New NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL AND to_regclass('sis_enlaces_empresa') IS NOT NULL", cn)
            cmdE.Transaction = tx
            If Not Convert.ToBoolean(cmdE.ExecuteScalar()) Then Return
        End Using
        ' Only GENERADO links to an active installation whose destination schema is non-empty and
        ' differs from the current one; links to the current schema were already covered by branch
        ' 5 of the dependents query.
        Using cmd As New NpgsqlCommand("
SELECT en.esquema_destino, e.documento_destino_id
  FROM sis_enlaces_pendientes e
  JOIN sis_enlaces_empresa en ON en.id = e.enlace_id
  JOIN global.sis_instalacion_empresas ie ON ie.esquema = en.esquema_destino AND ie.activo
 WHERE e.documento_origen_id = @id AND e.estado = 'GENERADO' AND e.documento_destino_id IS NOT NULL
   AND COALESCE(en.esquema_destino,'') <> '' AND en.esquema_destino <> current_schema()", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    locales.Add((dr.GetString(0), dr.GetInt64(1)))
                End While
            End Using
        End Using
        For Each loc As (esquema As String, id As Long) In locales
            ' The schema name is written into the SQL text because an identifier cannot be bound
            ' as a parameter. Names outside lowercase letters, digits and underscore, or longer
            ' than 63 characters, are skipped without any check.
            If Not System.Text.RegularExpressions.Regex.IsMatch(loc.esquema, "^[a-z_][a-z0-9_]{0,62}$") Then Continue For
            Dim q = """" & loc.esquema & """"
            Using cmd As New NpgsqlCommand("
SELECT td.nombre, COALESCE(h.serie,''), h.folio, COALESCE((SELECT nombre FROM " & q & ".tes_empresas ORDER BY id LIMIT 1), @esq)
  FROM " & q & ".ven_documentos h
  JOIN " & q & ".ven_tipos_documento td ON td.id = h.tipo_documento_id
 WHERE h.id = @d AND h.estatus <> 'CANCELADO'", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@d", loc.id)
                cmd.Parameters.AddWithValue("@esq", loc.esquema)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then Throw New InvalidOperationException("No se puede cancelar: el documento " & dr.GetString(0) & " " & FolioDocumento.Formatear(dr.GetString(1), dr.GetInt64(2)) & " se genero en " & dr.GetString(3) & " a partir de este. Cancela primero ese documento en " & dr.GetString(3) & ".")
                End Using
            End Using
        Next
        ' Copias dejadas en bandejas hermanas: las que reporta el motor de hermanas y las que
        ' registra la bandeja de enlaces.
        Dim remotos As New List(Of (sitio As String, bandejaId As Long))
        ' Copies left in sibling bandejas come from two sources. If the same bandeja appears
        ' twice, the second pass reads CANCELADO_ORIGEN and matches no branch.
        remotos.AddRange(HermanasCrucesPos.DejadosEnHermanas(cn, tx, documentoId))
        Using cmdR As New NpgsqlCommand("
SELECT en.esquema_destino, e.bandeja_destino_id
  FROM sis_enlaces_pendientes e
  JOIN sis_enlaces_empresa en ON en.id = e.enlace_id
  JOIN global.sis_instalacion_empresas ie ON ie.esquema = en.esquema_destino AND ie.activo
 WHERE e.documento_origen_id = @id AND e.estado = 'GENERADO' AND e.bandeja_destino_id IS NOT NULL
   AND COALESCE(en.esquema_destino,'') <> '' AND en.esquema_destino <> current_schema()", cn)
            cmdR.Transaction = tx
            cmdR.Parameters.AddWithValue("@id", documentoId)
            Using dr As NpgsqlDataReader = cmdR.ExecuteReader()
                While dr.Read()
                    remotos.Add((dr.GetString(0), dr.GetInt64(1)))
                End While
            End Using
        End Using
        For Each remoto In remotos
            If Not System.Text.RegularExpressions.Regex.IsMatch(remoto.sitio, "^[a-z_][a-z0-9_]{0,62}$") Then Continue For
            Dim q = """" & remoto.sitio & """"
            Dim estado As String = ""
            Dim generadoId As Long? = Nothing
            Dim clase As String = ""
            ' The bandeja row is locked until the transaction ends. If it does not exist, estado
            ' stays empty and no branch below acts on it.
            Using cmd As New NpgsqlCommand("SELECT estado, documento_generado_id, clase FROM " & q & ".sis_hermanas_bandeja WHERE id=@b FOR UPDATE", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@b", remoto.bandejaId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        estado = dr.GetString(0)
                        generadoId = If(dr.IsDBNull(1), CType(Nothing, Long?), dr.GetInt64(1))
                        clase = dr.GetString(2)
                    End If
                End Using
            End Using
            ' Ya se confirmo alla: si el documento generado sigue vivo, se bloquea aqui para
            ' cancelar primero alla.
            If estado = "CONFIRMADO" AndAlso generadoId.HasValue Then
                Using cmd As New NpgsqlCommand("
SELECT td.nombre, COALESCE(h.serie,''), h.folio, COALESCE((SELECT nombre FROM " & q & ".tes_empresas ORDER BY id LIMIT 1), @esq)
  FROM " & q & ".ven_documentos h JOIN " & q & ".ven_tipos_documento td ON td.id = h.tipo_documento_id
 WHERE h.id = @d AND h.estatus <> 'CANCELADO'", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@d", generadoId.Value)
                    cmd.Parameters.AddWithValue("@esq", remoto.sitio)
                    Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            Dim accion As String
                            ' Clase only chooses the wording of the message; the blocking rule is
                            ' the same for every clase.
                            If clase = "ORDEN_POR_SURTIR" Then
                                accion = " ya SURTIO esta orden ("
                            ElseIf clase = "DEVOLUCION_VENTA" OrElse clase = "DEVOLUCION_COMPRA" Then
                                accion = " ya CONFIRMO esta devolucion ("
                            ElseIf clase = "COBRO" OrElse clase = "PAGO" Then
                                accion = " ya CONFIRMO este abono ("
                            Else
                                accion = " ya RECIBIO esta mercancia ("
                            End If
                            Throw New InvalidOperationException("No se puede cancelar: " & dr.GetString(3) & accion & dr.GetString(0) & " " & FolioDocumento.Formatear(dr.GetString(1), dr.GetInt64(2)) & "). Cancela primero ese documento en " & dr.GetString(3) & ".")
                        End If
                    End Using
                End Using
                Continue For
            End If
            ' Aun intacta en la bandeja hermana: se retira ahi.
            If estado = "EN_SITIO" Then
                ' Si alla ya se genero un documento vivo a partir de este, se bloquea.
                Using cmdS As New NpgsqlCommand("SELECT COALESCE(h.serie,''), h.folio, td.nombre, COALESCE((SELECT nombre FROM " & q & ".tes_empresas ORDER BY id LIMIT 1), @esq)
  FROM " & q & ".ven_documentos h JOIN " & q & ".ven_tipos_documento td ON td.id = h.tipo_documento_id
 WHERE h.enlace_origen_esquema = current_schema() AND h.enlace_origen_documento_id = @d AND h.estatus <> 'CANCELADO' LIMIT 1", cn)
                    cmdS.Transaction = tx
                    cmdS.Parameters.AddWithValue("@d", documentoId)
                    cmdS.Parameters.AddWithValue("@esq", remoto.sitio)
                    Using drS As NpgsqlDataReader = cmdS.ExecuteReader()
                        If drS.Read() Then
                            Throw New InvalidOperationException("No se puede cancelar: " & drS.GetString(3) & " ya RECIBIO esta mercancia (" & drS.GetString(2) & " " & FolioDocumento.Formatear(drS.GetString(0), drS.GetInt64(1)) & "). Cancela primero ese documento en " & drS.GetString(3) & ".")
                        End If
                    End Using
                End Using
                ' Si el destino es un sitio remoto, se encola un aviso para que retire la copia alla.
                Dim sitioRemoto As Integer? = EnlacesEmpresaPos.SitioRemotoDe(cn, tx, remoto.sitio)
                Dim origenEsq As String
                Using cmd As New NpgsqlCommand("SELECT current_schema()::text", cn, tx)
                    origenEsq = CStr(cmd.ExecuteScalar())
                End Using
                If sitioRemoto.HasValue Then
                    ' The upsert relies on a unique key over (destino_sitio_id, tipo, uid_doc).
                    ' Cancelling again resets the pending notice: it becomes PENDIENTE again, due
                    ' now, with its last error and its confirmation cleared.
                    Using cmd As New NpgsqlCommand("INSERT INTO " & q & ".sync_push_pendientes (destino_sitio_id, tipo, uid_doc, payload, estado, proximo_intento)
 SELECT @s, @t, @u, @p, 'PENDIENTE', CURRENT_TIMESTAMP
 ON CONFLICT (destino_sitio_id, tipo, uid_doc) DO UPDATE SET payload=EXCLUDED.payload, estado='PENDIENTE', proximo_intento=CURRENT_TIMESTAMP, ultimo_error=NULL, confirmado_en=NULL", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@s", sitioRemoto.Value)
                        cmd.Parameters.AddWithValue("@t", "BANDEJA_HERMANA_CANCELA")
                        cmd.Parameters.AddWithValue("@u", HermanasBandejaPos.UidRemoto(origenEsq, documentoId, clase))
                        cmd.Parameters.AddWithValue("@p", JsonSerializer.Serialize(New HermanasBandejaPos.CancelaRemotaDTO With {
                            .OrigenEsquema = origenEsq, .OrigenDocumentoId = documentoId, .Clase = clase}))
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                ' The estado='EN_SITIO' guard leaves a row untouched if its state changed after it
                ' was read.
                Using cmd As New NpgsqlCommand("UPDATE " & q & ".sis_hermanas_bandeja SET estado='CANCELADO_ORIGEN', resuelto_en=CURRENT_TIMESTAMP,
   motivo='Se cancelo el documento de origen; se le mando a su servidor que lo retire.' WHERE id=@b AND estado='EN_SITIO'", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@b", remoto.bandejaId)
                    cmd.ExecuteNonQuery()
                End Using
                Continue For
            End If
            ' POR_CONFIRMAR is only marked, with no notice queued. Any other state is left as it
            ' is.
            If estado = "POR_CONFIRMAR" Then
                Using cmd As New NpgsqlCommand("UPDATE " & q & ".sis_hermanas_bandeja SET estado='CANCELADO_ORIGEN', resuelto_en=CURRENT_TIMESTAMP,
   motivo='La empresa que la envio cancelo su documento antes de que se resolviera aqui.' WHERE id=@b AND estado='POR_CONFIRMAR'", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@b", remoto.bandejaId)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Valida que el turno de caja pertenezca a una caja que tenga asignada la operacion (bandera
    ''' de cat_cajas). Si el turno no esta en ninguna caja y la sucursal si tiene cajas, lo rechaza.
    ''' </summary>
    ''' <param name="cajaSesionId">Turno de caja al que llega el efectivo (Nothing si no toca caja).</param>
    ''' <param name="columna">Bandera de la caja (acepta_cobranza_cxc, acepta_pago_proveedores, acepta_devoluciones, acepta_gastos).</param>
    ''' <param name="operacion">Texto para el mensaje de error (cobranza, pagos, devoluciones, gastos...).</param>
    Public Sub ExigirCajaAceptaOperacion(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long?, columna As String, operacion As String)
        If Not cajaSesionId.HasValue Then Return
        ' Columna is written into the SQL text, so only these four names are accepted; anything
        ' else throws before a query is built.
        Select Case columna
            Case "acepta_cobranza_cxc", "acepta_pago_proveedores", "acepta_devoluciones", "acepta_gastos"
            Case Else : Throw New ArgumentException("Columna de caja no reconocida: " & columna)
        End Select
        Dim cajaId As Integer? = Nothing, codigo As String = "", acepta As Boolean = False, sucId As Integer = 0
        ' With the LEFT JOIN, a turno without a caja still returns a row, with a null caja_id and
        ' acepta forced to false.
        Using cmd As New NpgsqlCommand("SELECT s.caja_id, COALESCE(c.codigo,''), COALESCE(c." & columna & ", false), s.sucursal_id FROM ven_caja_sesiones s LEFT JOIN cat_cajas c ON c.id = s.caja_id WHERE s.id=@s", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@s", cajaSesionId.Value)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("El turno de caja #" & cajaSesionId.Value.ToString() & " no existe.")
                cajaId = If(dr.IsDBNull(0), CType(Nothing, Integer?), dr.GetInt32(0))
                codigo = dr.GetString(1)
                acepta = dr.GetBoolean(2)
                sucId = dr.GetInt32(3)
            End Using
        End Using
        If cajaId.HasValue Then
            If Not acepta Then Throw New InvalidOperationException("La caja " & codigo & " no tiene asignada la operacion de " & operacion & " (Catalogo de cajas).")
        Else
            ' A turno with no caja passes only when its sucursal has no cajas at all.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM cat_cajas WHERE sucursal_id=@suc", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@suc", sucId)
                If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then Throw New InvalidOperationException("El turno de caja #" & cajaSesionId.Value.ToString() & " no esta en ninguna caja y la sucursal si tiene cajas: la " & operacion & " se hace desde una caja que la tenga asignada.")
            End Using
        End If
    End Sub

#End Region

#Region "Poliza contable"

    ''' <summary>
    ''' Genera la poliza contable del documento consultando la plantilla del tipo de documento en
    ''' cat_tipos_documento_polizas. Los montos vienen ya calculados por el motor del documento y se
    ''' reciben en el diccionario montos. Devuelve el id de la poliza generada, o Nothing si el
    ''' tipo de documento no afecta contabilidad, no hay plantilla o la plantilla no tiene lineas utiles.
    ''' </summary>
    ''' <param name="origenModulo">Nombre logico del modulo que dispara la poliza (VENTAS, COMPRAS, COBRANZA, PAGOS, TRASLADOS, SERVICIOS).</param>
    Public Function AplicarEfectoPoliza(cn As NpgsqlConnection, tx As NpgsqlTransaction, tipoDoc As TipoDocumentoInfo,
                                        documentoId As Long, montos As Dictionary(Of String, Decimal),
                                        origenModulo As String, usuarioId As Integer,
                                        Optional tipoPoliza As String = "DIARIO") As Long?

        If Not tipoDoc.AfectaContabilidad Then Return Nothing
        ' Without the template table the document gets no poliza and no error.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "cat_tipos_documento_polizas") Then Return Nothing

        ' Se precargan las lineas de la plantilla antes de generar la poliza, para no mantener un
        ' lector abierto sobre la misma conexion mientras se genera.
        Dim lineasPlantilla As New List(Of Tuple(Of Integer, String, String, String))
        ' ORDER BY orden keeps the poliza lines in the template's order.
        Using cmd As New NpgsqlCommand("SELECT cuenta_contable_id, naturaleza, origen_monto, concepto FROM cat_tipos_documento_polizas WHERE tipo_documento_id=@t AND activo=true ORDER BY orden", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@t", tipoDoc.Id)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    lineasPlantilla.Add(Tuple.Create(dr.GetInt32(0), dr.GetString(1), dr.GetString(2),
                                                    If(dr.IsDBNull(3), "", dr.GetString(3))))
                End While
            End Using
        End Using

        If lineasPlantilla.Count = 0 Then Return Nothing

        Dim lineas As New List(Of LineaPolizaDTO)
        For Each ln In lineasPlantilla
            Dim cuentaId = ln.Item1
            Dim naturaleza = ln.Item2
            Dim origenMonto = ln.Item3
            Dim concepto As String = If(String.IsNullOrWhiteSpace(ln.Item4), tipoDoc.Nombre, ln.Item4)
            ' A missing key throws even if the amount would have been zero; a present zero only
            ' drops that line.
            If Not montos.ContainsKey(origenMonto) Then
                Throw New InvalidOperationException(
                    "La plantilla de poliza de '" & tipoDoc.Codigo & "' pide el monto '" & origenMonto &
                    "' pero el documento no lo proporciono.")
            End If
            Dim importe As Decimal = montos(origenMonto)
            If importe = 0D Then Continue For
            lineas.Add(New LineaPolizaDTO With {
                .CuentaContableId = cuentaId,
                .Cargo = If(naturaleza = "CARGO", importe, 0D),
                .Abono = If(naturaleza = "ABONO", importe, 0D),
                .Concepto = concepto})
        Next
        ' When every amount is zero, no poliza is generated and Nothing is returned.
        If lineas.Count = 0 Then Return Nothing

        ' The poliza is tied to the document through the type code and documentoId.
        Return ContabilidadPos.GenerarPoliza(cn, tx, tipoPoliza, tipoDoc.Nombre, origenModulo, tipoDoc.Codigo, documentoId, lineas, usuarioId)

    End Function

#End Region

End Module
