' Produces the fiscal documents tied to customer advances: an invoice-type document for an advance
' that was received, and a credit-note-type document with negated amounts for advances applied
' through receivables to an already-stamped invoice. Both public generators open their own
' connection and transaction and lock the source row with FOR UPDATE. They reject a duplicate by
' looking for a non-cancelled document of the target type linked through documento_referencia_id,
' then insert a header, one detail line for the ANTICIPO system article and at most one payment
' row, and commit only if every step succeeds. The private and Friend helpers take the caller's
' connection and transaction, so their reads and writes share the same transaction and locks.
' ObtenerAnticiposSinCfdi and ObtenerUuidsAnticiposAplicados are read-only queries that follow the
' same documento_referencia_id link the generators write.
Imports Npgsql
Imports System.Data.Common

Public Module AnticipoFiscalPos

    ' Un anticipo de cliente en POS es un DE0102 (documento de cobranza del modulo de
    ' cuentas por cobrar). Se registra desde CXC y de ahi se aplica a otras ventas
    ' (cxc_documentos_aplicaciones).
    '
    ' Este modulo agrega el bloque FISCAL:
    '   1. El CFDI del anticipo cobrado (tipo VN0401) por el monto recibido, con un
    '      renglon del articulo de sistema ANTICIPO y la forma de pago del anticipo.
    '   2. Los UUID de los CFDI de los anticipos aplicados a un documento, para la
    '      relacion CFDI tipo 07 (utilizacion de anticipos).
    '   3. El CFDI de EGRESO (tipo VN0402) por el anticipo aplicado a una factura ya
    '      timbrada: importes negativos y referencia a la factura.
    '
    ' Sin tablas nuevas: el CFDI de anticipo se liga al anticipo con
    ' documento_referencia_id.
    '
    ' Articulo de sistema ANTICIPO (clave SAT 84111506, unidad ACT), sembrado por la
    ' migracion.

    Public Const CodigoArticuloAnticipo As String = "ANTICIPO"
    Public Const CodigoTipoCfdiAnticipo As String = "VN0401"     ' tipo Factura para el CFDI de anticipo
    Public Const CodigoTipoEgresoAnticipo As String = "VN0402"   ' tipo Nota de Crédito para el egreso
    Public Const TipoRelacionAplicacionAnticipo As String = "07" ' CFDI relacionado: utilizacion de anticipos

    ''' <summary>
    ''' Holds one cat_articulos row for a system article; Impuesto1 to Impuesto5 map in order to
    ''' impuesto_id through impuesto5_id and stay Nothing when a slot is empty, so they can be
    ''' passed as a five-slot array to the tax calculation.
    ''' </summary>
    Private Class ArticuloSistemaDTO
        Public Property Id As Integer
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property UnidadId As Integer
        Public Property Impuesto1 As Integer?
        Public Property Impuesto2 As Integer?
        Public Property Impuesto3 As Integer?
        Public Property Impuesto4 As Integer?
        Public Property Impuesto5 As Integer?
    End Class

    ' Emite el CFDI de un anticipo cobrado (tipo VN0401) por el monto recibido. Todo en
    ' una transaccion: el CFDI de anticipo queda ligado al anticipo por
    ' ven_documentos.documento_referencia_id. El timbrado del CFDI va aparte.
    Public Function GenerarCfdiDeAnticipo(anticipoCobranzaId As Long, usuarioId As Integer) As Long

        ' Every command below is enlisted in tx, so any exception thrown during validation or
        ' insertion undoes the whole emission in the Catch.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim clienteId As Integer
                    Dim sucursalId As Integer
                    Dim monedaId As Integer
                    Dim total As Decimal
                    Dim observaciones As String = Nothing
                    Dim folio As String = Nothing

                    ' FOR UPDATE locks the advance row until commit or rollback, so two concurrent
                    ' calls for the same advance run one after the other and the second one sees
                    ' the link written by the first in the duplicate check below; the DE0102
                    ' filter makes any other document id fail as not found.
                    Using cmd As New NpgsqlCommand(
                        "SELECT d.cliente_id, d.sucursal_id, d.moneda_id, d.total, d.observaciones, d.estatus," & vbCrLf &
                        "       " & FolioDocumento.FragmentoSql("d") & vbCrLf &
                        "FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id" & vbCrLf &
                        "WHERE d.id=@id AND t.codigo='DE0102' FOR UPDATE", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", anticipoCobranzaId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then
                                Throw New InvalidOperationException("No se encontro el anticipo de cobranza (debe ser un CXC_ANTICIPO).")
                            End If
                            ' Column 0 is cliente_id; a null customer is rejected before the Int32
                            ' reads because the fiscal document needs a receiver.
                            If dr.IsDBNull(0) Then
                                Throw New InvalidOperationException("Ese anticipo no tiene cliente -- no se puede facturar un anticipo sin receptor.")
                            End If
                            clienteId = dr.GetInt32(0)
                            sucursalId = dr.GetInt32(1)
                            monedaId = dr.GetInt32(2)
                            total = dr.GetDecimal(3)
                            observaciones = If(dr.IsDBNull(4), Nothing, dr.GetString(4))
                            ' Cancellation is checked after the other columns are read, while the
                            ' reader is still open; the exception leaves through the Using blocks
                            ' and the Catch rolls back.
                            If dr.GetString(5) = "CANCELADO" Then
                                Throw New InvalidOperationException("Ese anticipo esta cancelado.")
                            End If
                            ' Column 6 is the folio text built by FolioDocumento.FragmentoSql; it
                            ' is used only in the observations of the new document.
                            folio = dr.GetString(6)
                        End Using
                    End Using

                    ' Zero and negative totals are both rejected, so no document is issued for an
                    ' advance without an amount.
                    If total <= 0 Then
                        Throw New InvalidOperationException("El anticipo no tiene importe.")
                    End If

                    ' Un anticipo -> un CFDI de anticipo.
                    Using cmd As New NpgsqlCommand(
                        "SELECT cfdi.id, COALESCE(cfdi.cfdi_uuid,'') FROM ven_documentos anticipo" & vbCrLf &
                        "INNER JOIN ven_documentos cfdi ON cfdi.id = anticipo.documento_referencia_id" & vbCrLf &
                        "INNER JOIN ven_tipos_documento t ON t.id = cfdi.tipo_documento_id" & vbCrLf &
                        "WHERE anticipo.id=@id AND t.codigo=@tipo::citext AND cfdi.estatus <> 'CANCELADO' LIMIT 1", cn)
                        ' Only a non-cancelled VN0401 linked from this advance blocks emission; if
                        ' the earlier one was cancelled, a new one is created and the UPDATE
                        ' further down overwrites the link. COALESCE turns a missing UUID into an
                        ' empty string so the message can tell an unstamped document from a
                        ' stamped one.
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", anticipoCobranzaId)
                        cmd.Parameters.AddWithValue("@tipo", CodigoTipoCfdiAnticipo)
                        Using dr = cmd.ExecuteReader()
                            If dr.Read() Then
                                Dim cfdiId As Long = dr.GetInt64(0)
                                Dim uuid As String = dr.GetString(1)
                                Throw New InvalidOperationException("Este anticipo ya tiene su CFDI de anticipo (documento " & cfdiId &
                                    If(String.IsNullOrWhiteSpace(uuid), ", sin timbrar todavia", ", UUID " & uuid) & ").")
                            End If
                        End Using
                    End Using

                    ' Both lookups run inside tx; ObtenerArticuloSistema throws when the ANTICIPO
                    ' article is missing, which aborts before anything is inserted.
                    Dim tipoDoc As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, CodigoTipoCfdiAnticipo, tx)
                    Dim articulo As ArticuloSistemaDTO = ObtenerArticuloSistema(cn, tx, CodigoArticuloAnticipo)

                    ' Casillas de impuesto del renglon; el motor ajusta el importe neto.
                    Dim subtotal As Decimal = total
                    ' The article's five tax slot ids go in positional order, and the returned
                    ' array is later indexed 0 to 4 by InsertarRenglonSistema, so it must keep one
                    ' entry per slot; total and subtotal both start at the amount received.
                    Dim casillas = ImpuestosPos.CalcularImpuestosLinea(cn, tx,
                        New Integer?() {articulo.Impuesto1, articulo.Impuesto2, articulo.Impuesto3,
                                        articulo.Impuesto4, articulo.Impuesto5}, total, subtotal, False, 1D)
                    ' The header tax is the sum of every slot amount, empty slots included.
                    Dim impuestoTotal As Decimal = casillas.Sum(Function(c) c.Importe)

                    ' Series and folio are requested for the advance's branch and the VN0401 type,
                    ' inside the same transaction.
                    Dim ser As (Serie As String, Folio As Long) = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucursalId, tipoDoc.Id)
                    Dim nuevoId As Long
                    ' The header carries the advance's customer, branch and currency and is
                    ' created with saldo 0 and status LIQUIDADO; the observations join the advance
                    ' folio with its own notes, or a default text when they are blank.
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, cliente_id, usuario_id, moneda_id, subtotal, descuento_total, impuesto_total, total, saldo, estatus, observaciones)" &
                        " VALUES (@tipo,@suc,@folio,@serie,@cli,@usr,@mon,@sub,0,@imp,@tot,0,'LIQUIDADO',@obs)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", tipoDoc.Id)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@folio", ser.Folio)
                        cmd.Parameters.AddWithValue("@serie", ser.Serie)
                        cmd.Parameters.AddWithValue("@cli", clienteId)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        cmd.Parameters.AddWithValue("@sub", subtotal)
                        cmd.Parameters.AddWithValue("@imp", impuestoTotal)
                        cmd.Parameters.AddWithValue("@tot", total)
                        cmd.Parameters.AddWithValue("@obs", "CFDI del anticipo " & folio & " -- " & If(String.IsNullOrWhiteSpace(observaciones), "anticipo recibido", observaciones))
                        cmd.ExecuteNonQuery()
                        ' This id keys the detail line, the payment row, the link UPDATE and the
                        ' log entry that follow.
                        nuevoId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' Un renglon con el articulo ANTICIPO.
                    InsertarRenglonSistema(cn, tx, nuevoId, articulo, total, subtotal, casillas, "Anticipo del bien o servicio")

                    ' Forma de pago: la del anticipo (ver CopiarFormaDePago).
                    CopiarFormaDePago(cn, tx, anticipoCobranzaId, nuevoId, total)

                    ' Liga el anticipo con su CFDI fiscal (ademas deja fuera el anticipo de
                    ' la lista de anticipos sin CFDI).
                    Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET documento_referencia_id=@cfdi WHERE id=@anticipo", cn)
                        ' This link is also what ObtenerUuidsAnticiposAplicados follows, from an
                        ' applied advance to this document's UUID.
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@cfdi", nuevoId)
                        cmd.Parameters.AddWithValue("@anticipo", anticipoCobranzaId)
                        cmd.ExecuteNonQuery()
                    End Using

                    ' The log entry is written only after the commit, so an emission that was
                    ' rolled back leaves no log record.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("CFDI_ANTICIPO", "documentos", nuevoId,
                        "Anticipo de cobranza " & anticipoCobranzaId & " importe " & total.ToString("N2"))
                    Return nuevoId
                Catch
                    ' The original exception, including the validation messages above, is rethrown
                    ' unchanged after the rollback.
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' Emite el CFDI de EGRESO (tipo VN0402) por el anticipo aplicado sobre una factura.
    ' Lleva importes negativos y documento_referencia_id apuntando a la factura.
    ' Condiciones de emision:
    '   * la factura no esta cancelada y ya esta timbrada (el egreso relaciona su UUID),
    '   * tiene anticipos aplicados en cuentas por cobrar,
    '   * no tiene todavia un egreso por anticipo aplicado.
    Public Function GenerarEgresoDeAnticipoAplicado(facturaId As Long, usuarioId As Integer) As Long

        ' Same pattern as GenerarCfdiDeAnticipo: its own connection, one transaction, and the
        ' source row locked until the end.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim clienteId As Integer
                    Dim sucursalId As Integer
                    Dim monedaId As Integer
                    Dim uuidFactura As String = Nothing

                    ' The invoice is read by id alone, with no document-type filter; the row lock
                    ' makes concurrent calls for the same invoice wait, so only one of them can
                    ' pass the duplicate check below.
                    Using cmd As New NpgsqlCommand(
                        "SELECT d.cliente_id, d.sucursal_id, d.moneda_id, d.cfdi_uuid, d.estatus" &
                        " FROM ven_documentos d WHERE d.id=@id FOR UPDATE", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", facturaId)
                        Using dr = cmd.ExecuteReader()
                            If Not dr.Read() Then
                                Throw New InvalidOperationException("No se encontro la factura.")
                            End If
                            If dr.IsDBNull(0) Then
                                Throw New InvalidOperationException("Esa factura no tiene cliente.")
                            End If
                            clienteId = dr.GetInt32(0)
                            sucursalId = dr.GetInt32(1)
                            monedaId = dr.GetInt32(2)
                            ' A null cfdi_uuid becomes Nothing here and is rejected further down
                            ' together with blank values.
                            uuidFactura = If(dr.IsDBNull(3), Nothing, dr.GetString(3))
                            If dr.GetString(4) = "CANCELADO" Then
                                Throw New InvalidOperationException("Esa factura esta cancelada.")
                            End If
                        End Using
                    End Using

                    ' El egreso cita el UUID de la factura.
                    If String.IsNullOrWhiteSpace(uuidFactura) Then
                        Throw New InvalidOperationException("La factura todavia no esta timbrada -- timbrala primero: el egreso por el anticipo aplicado tiene que relacionar su UUID.")
                    End If
                    ' Total de anticipos aplicados a la factura.
                    Dim total As Decimal = ObtenerAnticipoAplicadoAFactura(cn, tx, facturaId)
                    ' ObtenerAnticipoAplicadoAFactura returns 0 when nothing is applied, so this
                    ' single check covers both no applications and a zero sum.
                    If total <= 0 Then
                        Throw New InvalidOperationException("A esa factura no se le aplico ningun anticipo -- no hay egreso que emitir.")
                    End If

                    ' Un egreso por factura.
                    Using cmd As New NpgsqlCommand(
                        "SELECT d.id FROM ven_documentos d" & vbCrLf &
                        "INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id" & vbCrLf &
                        "WHERE d.documento_referencia_id=@id AND t.codigo=@tipo::citext AND d.estatus <> 'CANCELADO' LIMIT 1", cn)
                        ' A duplicate is a non-cancelled VN0402 whose own documento_referencia_id
                        ' points at this invoice; an earlier egreso that was cancelled does not
                        ' block a new one.
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@id", facturaId)
                        cmd.Parameters.AddWithValue("@tipo", CodigoTipoEgresoAnticipo)
                        ' ExecuteScalar returns Nothing when no row matches, which is the normal
                        ' path.
                        Dim existente = cmd.ExecuteScalar()
                        If existente IsNot Nothing AndAlso Not IsDBNull(existente) Then
                            Throw New InvalidOperationException("Esa factura ya tiene su CFDI de egreso por anticipo aplicado (documento " & existente.ToString() & ").")
                        End If
                    End Using

                    ' The egreso uses the same ANTICIPO article and tax slots as the advance
                    ' document, looked up the same way.
                    Dim tipoDoc As TipoDocumentoInfo = MotorDocumentosPos.ObtenerTipoDocumento(cn, CodigoTipoEgresoAnticipo, tx)
                    Dim articulo As ArticuloSistemaDTO = ObtenerArticuloSistema(cn, tx, CodigoArticuloAnticipo)

                    Dim subtotal As Decimal = total
                    ' Taxes are computed on the positive applied total and negated only when
                    ' written, so each slot amount has the same magnitude as a positive document
                    ' for that amount would carry.
                    Dim casillas = ImpuestosPos.CalcularImpuestosLinea(cn, tx,
                        New Integer?() {articulo.Impuesto1, articulo.Impuesto2, articulo.Impuesto3,
                                        articulo.Impuesto4, articulo.Impuesto5}, total, subtotal, False, 1D)
                    Dim impuestoTotal As Decimal = casillas.Sum(Function(c) c.Importe)

                    ' Importes NEGATIVOS: resta el anticipo aplicado sobre la venta; el
                    ' egreso queda referenciado a la factura.
                    Dim ser As (Serie As String, Folio As Long) = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucursalId, tipoDoc.Id)
                    Dim nuevoId As Long
                    ' Unlike the advance document, documento_referencia_id is set on the new row
                    ' itself and points at the invoice; the duplicate check above queries that
                    ' column.
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, cliente_id, usuario_id, moneda_id, documento_referencia_id, subtotal, descuento_total, impuesto_total, total, saldo, estatus, observaciones)" &
                        " VALUES (@tipo,@suc,@folio,@serie,@cli,@usr,@mon,@ref,@sub,0,@imp,@tot,0,'LIQUIDADO',@obs)", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@tipo", tipoDoc.Id)
                        cmd.Parameters.AddWithValue("@suc", sucursalId)
                        cmd.Parameters.AddWithValue("@folio", ser.Folio)
                        cmd.Parameters.AddWithValue("@serie", ser.Serie)
                        cmd.Parameters.AddWithValue("@cli", clienteId)
                        cmd.Parameters.AddWithValue("@usr", usuarioId)
                        cmd.Parameters.AddWithValue("@mon", monedaId)
                        cmd.Parameters.AddWithValue("@ref", facturaId)
                        ' Example: with 1,000.00 applied and 137.93 in slot taxes, the header gets
                        ' -862.07 subtotal, -137.93 tax and -1,000.00 total.
                        cmd.Parameters.AddWithValue("@sub", -subtotal)
                        cmd.Parameters.AddWithValue("@imp", -impuestoTotal)
                        cmd.Parameters.AddWithValue("@tot", -total)
                        ' The invoice UUID is written into the observations text; the check above
                        ' has already ensured it is not blank.
                        cmd.Parameters.AddWithValue("@obs", "Aplicacion de anticipo sobre la factura con UUID " & uuidFactura)
                        cmd.ExecuteNonQuery()
                        nuevoId = CompatibilidadPg.LastInsertedId(cmd)
                    End Using

                    ' Un renglon negativo del articulo ANTICIPO.
                    InsertarRenglonSistema(cn, tx, nuevoId, articulo, total, subtotal, casillas, "Aplicacion de anticipo", -1)

                    ' Forma de pago del anticipo aplicado mas reciente.
                    Dim anticipoOrigen As Long? = ObtenerAnticipoAplicadoOrigen(cn, tx, facturaId)
                    ' The origin lookup uses the same joins and filters as the applied total, so a
                    ' positive total guarantees that an advance is found here.
                    If anticipoOrigen.HasValue Then
                        ' The payment row gets the positive total even though the header amounts
                        ' are negative.
                        CopiarFormaDePago(cn, tx, anticipoOrigen.Value, nuevoId, total)
                    End If

                    ' As in the advance flow, the log entry is written only after the commit
                    ' succeeds.
                    tx.Commit()
                    Bitacora.RegistrarBitacora("CFDI_ANTICIPO_EGRESO", "documentos", nuevoId,
                        "Factura " & facturaId & " anticipo aplicado " & total.ToString("N2"))
                    Return nuevoId
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
    End Function

    ' Suma de los anticipos (DE0102 no cancelados) aplicados a la factura en cuentas
    ' por cobrar.
    Friend Function ObtenerAnticipoAplicadoAFactura(cn As NpgsqlConnection, tx As NpgsqlTransaction, facturaId As Long) As Decimal
        ' Sums importe_aplicado over every receivables application whose charged document is the
        ' invoice and whose paying document is a non-cancelled DE0102; COALESCE makes an empty set
        ' return 0 instead of NULL. Example: advances applied for 600.00 and 400.00 give 1,000.00.
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(SUM(ap.importe_aplicado),0)" & vbCrLf &
            "FROM cxc_documentos_aplicaciones ap" & vbCrLf &
            "INNER JOIN ven_documentos anticipo ON anticipo.id = ap.documento_pago_id" & vbCrLf &
            "INNER JOIN ven_tipos_documento t ON t.id = anticipo.tipo_documento_id" & vbCrLf &
            "WHERE ap.documento_cargo_id=@f AND t.codigo='DE0102' AND anticipo.estatus <> 'CANCELADO'", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@f", facturaId)
            ' Thanks to COALESCE the scalar is never NULL, so the conversion always has a number
            ' to work with.
            Return Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
    End Function

    ' UUIDs de los CFDI fiscales de los ANTICIPOS aplicados al documento -- son las
    ' relaciones CFDI tipo 07 con las que el documento referencia esos anticipos.
    Friend Function ObtenerUuidsAnticiposAplicados(cn As NpgsqlConnection, tx As NpgsqlTransaction, documentoId As Long) As List(Of String)
        Dim lista As New List(Of String)()
        ' Follows each application to its advance (DE0102) and then to the document that advance
        ' links to, keeping only VN0401 documents that are stamped and not cancelled; DISTINCT
        ' collapses repeats when one advance was applied more than once to the same document.
        ' Advances without a stamped document add nothing, so the list can be empty.
        Using cmd As New NpgsqlCommand(
            "SELECT DISTINCT cfdi.cfdi_uuid" & vbCrLf &
            "FROM cxc_documentos_aplicaciones ap" & vbCrLf &
            "INNER JOIN ven_documentos anticipo ON anticipo.id = ap.documento_pago_id" & vbCrLf &
            "INNER JOIN ven_tipos_documento t ON t.id = anticipo.tipo_documento_id" & vbCrLf &
            "INNER JOIN ven_documentos cfdi ON cfdi.id = anticipo.documento_referencia_id" & vbCrLf &
            "INNER JOIN ven_tipos_documento tc ON tc.id = cfdi.tipo_documento_id" & vbCrLf &
            "WHERE ap.documento_cargo_id=@d AND t.codigo='DE0102' AND tc.codigo=@tipoCfdi::citext" & vbCrLf &
            "  AND cfdi.cfdi_uuid IS NOT NULL AND cfdi.cfdi_uuid <> '' AND cfdi.estatus <> 'CANCELADO'", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@d", documentoId)
            cmd.Parameters.AddWithValue("@tipoCfdi", CodigoTipoCfdiAnticipo)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    If Not dr.IsDBNull(0) Then lista.Add(dr.GetString(0))
                End While
            End Using
        End Using
        ' When no UUID qualifies, the caller gets an empty list, not Nothing.
        Return lista
    End Function


    ' Anticipos listos para emitir su CFDI: anticipos no cancelados, con cliente, sin
    ' CFDI de anticipo todavia, en el rango de fechas dado.
    Public Function ObtenerAnticiposSinCfdi(desde As Date, hasta As Date) As DataTable
        ' Opens its own connection and uses no transaction; the query only reads.
        Dim tabla As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' cliente_id IS NOT NULL excludes advances without a customer, as
            ' GenerarCfdiDeAnticipo does, so the COALESCE on the name only covers a customer id
            ' with no catalog row. The upper bound adds one day to hasta and uses <, so the whole
            ' last day is included whatever time d.fecha carries. NOT EXISTS mirrors the
            ' generator's duplicate check, so an advance whose linked document was cancelled shows
            ' up again.
            Dim sql As String =
                "SELECT d.id, " & FolioDocumento.FragmentoSql("d") & " folio," & vbCrLf &
                "       d.fecha, COALESCE(c.nombre,'(sin cliente)') cliente, d.total recibido, d.saldo disponible," & vbCrLf &
                "       COALESCE(d.observaciones,'') observaciones, s.nombre sucursal" & vbCrLf &
                "FROM ven_documentos d" & vbCrLf &
                "INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id" & vbCrLf &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & vbCrLf &
                "LEFT JOIN cat_clientes c ON c.id = d.cliente_id" & vbCrLf &
                "WHERE t.codigo='DE0102' AND d.estatus <> 'CANCELADO' AND d.cliente_id IS NOT NULL" & vbCrLf &
                "  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')" & vbCrLf &
                "  AND NOT EXISTS (SELECT 1 FROM ven_documentos cfdi" & vbCrLf &
                "                    INNER JOIN ven_tipos_documento tc ON tc.id = cfdi.tipo_documento_id" & vbCrLf &
                "                   WHERE cfdi.id = d.documento_referencia_id AND tc.codigo = @tipoCfdi::citext AND cfdi.estatus <> 'CANCELADO')"
            ' The company filter fragment goes right after the last WHERE condition and before
            ' ORDER BY.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False) & " ORDER BY d.fecha, d.folio"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' .Date drops the time part, so the range works on whole days.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                da.SelectCommand.Parameters.AddWithValue("@tipoCfdi", CodigoTipoCfdiAnticipo)
                da.Fill(tabla)
            End Using
        End Using
        Return tabla
    End Function

    ' ---- Internos ----

    ' Copia la forma de pago del documento origen hacia el destino por el importe dado.
    ' Si el origen no tiene pagos, usa EFE si se cobro en caja, o TRA si no.
    Private Sub CopiarFormaDePago(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                  documentoOrigenId As Long, documentoDestinoId As Long, importe As Decimal)
        ' Resolution order: the origin's first payment row by id; if there is none, a fallback
        ' code chosen by cash session; if that code is missing from cat_formas_pago, no payment
        ' row is written at all.
        Dim formaPagoId As Integer? = Nothing
        ' Forma de pago real del documento origen.
        Using cmd As New NpgsqlCommand("SELECT forma_pago_id FROM ven_documentos_pagos WHERE documento_id=@id ORDER BY id LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", documentoOrigenId)
            Dim obj = cmd.ExecuteScalar()
            If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then formaPagoId = Convert.ToInt32(obj)
        End Using
        If formaPagoId Is Nothing Then
            ' Documento origen sin pagos: efectivo si tiene sesion de caja, si no
            ' transferencia.
            Dim conCaja As Boolean
            ' If the origin row does not exist, ExecuteScalar returns Nothing, which
            ' Convert.ToBoolean turns into False, so the TRA code is used.
            Using cmd As New NpgsqlCommand("SELECT caja_sesion_id IS NOT NULL FROM ven_documentos WHERE id=@id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@id", documentoOrigenId)
                conCaja = Convert.ToBoolean(cmd.ExecuteScalar())
            End Using
            Dim codigoFp As String = If(conCaja, "EFE", "TRA")
            ' citext makes the code compare without regard to case; if the code repeats, the
            ' lowest id wins.
            Using cmd As New NpgsqlCommand("SELECT id FROM cat_formas_pago WHERE codigo=@c::citext ORDER BY id LIMIT 1", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@c", codigoFp)
                Dim obj = cmd.ExecuteScalar()
                If obj IsNot Nothing AndAlso Not IsDBNull(obj) Then formaPagoId = Convert.ToInt32(obj)
            End Using
        End If
        If formaPagoId IsNot Nothing Then
            ' The full importe goes into one row with a single form of payment; when the origin
            ' was paid with several forms, only its first one is carried over.
            Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_pagos (documento_id, forma_pago_id, importe) VALUES (@doc,@fp,@imp)", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@doc", documentoDestinoId)
                cmd.Parameters.AddWithValue("@fp", formaPagoId.Value)
                cmd.Parameters.AddWithValue("@imp", importe)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ' Anticipo aplicado mas reciente (por aplicacion) a la factura, o Nothing.
    Private Function ObtenerAnticipoAplicadoOrigen(cn As NpgsqlConnection, tx As NpgsqlTransaction, facturaId As Long) As Long?
        ' Most recent means the highest application id, not a date; the filters match
        ' ObtenerAnticipoAplicadoAFactura.
        Using cmd As New NpgsqlCommand(
            "SELECT ap.documento_pago_id" & vbCrLf &
            "FROM cxc_documentos_aplicaciones ap" & vbCrLf &
            "INNER JOIN ven_documentos anticipo ON anticipo.id = ap.documento_pago_id" & vbCrLf &
            "INNER JOIN ven_tipos_documento t ON t.id = anticipo.tipo_documento_id" & vbCrLf &
            "WHERE ap.documento_cargo_id=@f AND t.codigo='DE0102' AND anticipo.estatus <> 'CANCELADO'" & vbCrLf &
            "ORDER BY ap.id DESC LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@f", facturaId)
            Dim obj = cmd.ExecuteScalar()
            ' Returning Nothing yields a Long? without a value, which the caller tests with
            ' HasValue.
            If obj Is Nothing OrElse IsDBNull(obj) Then Return Nothing
            Return Convert.ToInt64(obj)
        End Using
    End Function

    ''' <summary>
    ''' Loads a system article by code, ignoring case and taking the lowest id if the code repeats;
    ''' when the row is absent it throws with a setup hint, and inside the callers' Try that rolls
    ''' the transaction back.
    ''' </summary>
    Private Function ObtenerArticuloSistema(cn As NpgsqlConnection, tx As NpgsqlTransaction, codigo As String) As ArticuloSistemaDTO
        Using cmd As New NpgsqlCommand(
            "SELECT id, codigo, descripcion, unidad_base_id, impuesto_id, impuesto2_id, impuesto3_id, impuesto4_id, impuesto5_id" & vbCrLf &
            "FROM cat_articulos WHERE codigo=@cod::citext ORDER BY id LIMIT 1", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@cod", codigo)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then
                    Throw New InvalidOperationException("Falta el articulo de sistema '" & codigo &
                        "' (clave SAT 84111506, unidad ACT). Corre Actualizar estructura BD o reinicia el servidor: se siembra solo.")
                End If
                ' Each null tax column becomes Nothing rather than 0, so an empty slot stays
                ' distinct from a real tax id.
                Return New ArticuloSistemaDTO With {
                    .Id = dr.GetInt32(0),
                    .Codigo = dr.GetString(1),
                    .Descripcion = dr.GetString(2),
                    .UnidadId = dr.GetInt32(3),
                    .Impuesto1 = If(dr.IsDBNull(4), CType(Nothing, Integer?), dr.GetInt32(4)),
                    .Impuesto2 = If(dr.IsDBNull(5), CType(Nothing, Integer?), dr.GetInt32(5)),
                    .Impuesto3 = If(dr.IsDBNull(6), CType(Nothing, Integer?), dr.GetInt32(6)),
                    .Impuesto4 = If(dr.IsDBNull(7), CType(Nothing, Integer?), dr.GetInt32(7)),
                    .Impuesto5 = If(dr.IsDBNull(8), CType(Nothing, Integer?), dr.GetInt32(8))
                }
            End Using
        End Using
    End Function

    ' Renglon unico del articulo de sistema, con las 5 casillas de impuestos; el signo
    ' se aplica a los importes (-1 para el egreso).
    Private Sub InsertarRenglonSistema(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                       documentoId As Long, articulo As ArticuloSistemaDTO,
                                       importeBruto As Decimal, importeNeto As Decimal,
                                       casillas As ImpuestosPos.ImpuestoCasillaDTO(), descripcion As String,
                                       Optional signo As Decimal = 1)
        Using cmd As New NpgsqlCommand(
            "INSERT INTO ven_documentos_detalle (documento_id, renglon, articulo_id, codigo_articulo, descripcion_articulo, unidad_id, factor_conversion, cantidad, precio_unitario, descuento_pct, descuento_importe, impuesto_id, impuesto_importe, impuesto_tasa, impuesto2_id, impuesto2_importe, impuesto2_tasa, impuesto3_id, impuesto3_importe, impuesto3_tasa, impuesto4_id, impuesto4_importe, impuesto4_tasa, impuesto5_id, impuesto5_importe, impuesto5_tasa, importe_neto, total_linea, costo_unitario)" &
            " VALUES (@doc,1,@art,@cod,@desc,@uni,1,1,@precio,0,0,@i1,@i1imp,@i1tasa,@i2,@i2imp,@i2tasa,@i3,@i3imp,@i3tasa,@i4,@i4imp,@i4tasa,@i5,@i5imp,@i5tasa,@neto,@total,0)", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@doc", documentoId)
            cmd.Parameters.AddWithValue("@art", articulo.Id)
            cmd.Parameters.AddWithValue("@cod", articulo.Codigo)
            cmd.Parameters.AddWithValue("@desc", descripcion)
            cmd.Parameters.AddWithValue("@uni", articulo.UnidadId)
            cmd.Parameters.AddWithValue("@precio", importeBruto)
            ' casillas must hold at least five entries; slot i fills the parameters @i1 to @i5,
            ' which line up with impuesto_id through impuesto5_id.
            For i = 0 To 4
                Dim n As String = If(i = 0, "1", (i + 1).ToString())
                ' An empty slot writes a database null for its id and rate, but its amount is
                ' still multiplied and written.
                cmd.Parameters.AddWithValue("@i" & n, If(casillas(i).ImpuestoId.HasValue, CType(casillas(i).ImpuestoId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@i" & n & "imp", casillas(i).Importe * signo)
                cmd.Parameters.AddWithValue("@i" & n & "tasa", If(casillas(i).Tasa.HasValue, CType(casillas(i).Tasa.Value, Object), DBNull.Value))
            Next
            ' With the default signo of 1, net and line total are stored exactly as the caller
            ' passed them.
            cmd.Parameters.AddWithValue("@neto", importeNeto * signo)
            cmd.Parameters.AddWithValue("@total", importeBruto * signo)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
