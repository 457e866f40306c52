' Records and reverses expenses, and maintains the catalogue of expense concepts that classifies
' them. An expense writes four things in one transaction: a TS0202 document, a PAGO_GASTO egress
' movement, a decrement of the repository balance, and, when both the concept and the repository
' carry an accounting account, a two-line journal entry. Cancellation mirrors each of those steps
' against the same repository and accounts. The public wrappers open their own connection and
' transaction and write the bitacora only after commit. The *EnTransaccion variants take the
' caller's connection and transaction, so several operations can share one commit. The remaining
' functions read or edit concepts and family accounts, or feed combos and the history grid.
Imports Npgsql

Public Module GastosPos

    Public Function RegistrarGasto(conceptoGastoId As Integer, repositorioFinancieroId As Integer, sucursalId As Integer,
                                   usuarioId As Integer, importe As Decimal,
                                   beneficiario As String, concepto As String,
                                    Optional proyectoId As Integer? = Nothing,
                                    Optional fichaProyecto As String = Nothing,
                                    Optional ampliacion As Boolean = False) As Long
        ' Opens a dedicated connection and transaction. The whole expense is written or nothing
        ' is: any throw from the transactional version rolls back and is rethrown to the caller.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    ' Filled ByRef by RegistrarGastoEnTransaccion with the text the bitacora entry
                    ' needs.
                    Dim txt As String = ""
                    Dim idMov = RegistrarGastoEnTransaccion(cn, tx, conceptoGastoId, repositorioFinancieroId, sucursalId, usuarioId, importe, beneficiario, concepto, txt, proyectoId, fichaProyecto, ampliacion)
                    tx.Commit()
                    ' Logged after Commit, so only expenses that were actually saved leave a
                    ' bitacora entry. The entry is keyed by the new document id.
                    Bitacora.RegistrarBitacora("GASTO", "documentos", idMov, txt)
                    Return idMov
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    '=============================================================
    ' REGISTRAR GASTO - VERSION TRANSACCIONAL (gasto normal o de un proyecto)
    ' Resta del saldo del banco/repositorio elegido, vincula el gasto si eligieron
    ' un proyecto y, si la familia del concepto tiene cuenta contable, genera la
    ' poliza que da de alta el gasto (DEBE Gastos / HABER Bancos). Vive aqui, no
    ' en pantalla, para que todo pase desde un solo lugar (sin candado sobre
    ' candado). omitirDuenoDelEfectivo se usa cuando el gasto en si ya lo controla
    ' otra cosa (p. ej. la comision del cheque, que la abre el gasto del cheque y
    ' la guarda la ficha del repositorio).
    '=============================================================
    Public Function RegistrarGastoEnTransaccion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                conceptoGastoId As Integer, repositorioFinancieroId As Integer, sucursalId As Integer,
                                                usuarioId As Integer, importe As Decimal,
                                                 beneficiario As String, concepto As String,
                                                 ByRef textoBitacora As String,
                                                 Optional proyectoId As Integer? = Nothing,
                                                 Optional fichaProyecto As String = Nothing,
                                                 Optional ampliacion As Boolean = False,
                                                 Optional omitirDuenoDelEfectivo As Boolean = False) As Long
        ' Zero and negative amounts are rejected before any query runs, so every saved expense has
        ' a positive total. The history query relies on that positive total to tell expenses from
        ' their counter-entries.
        If importe <= 0 Then Throw New ArgumentException("El importe debe ser mayor a cero.")

        ' A project given without a concept takes the concept configured for that project, so the
        ' concept lookup further down always has a concept id to check.
        If proyectoId.GetValueOrDefault > 0 AndAlso conceptoGastoId <= 0 Then
            conceptoGastoId = ProyectosPos.ConceptoDe(proyectoId.Value)
        End If
        ' A concept given without a project is attached to the lowest-id project using that
        ' concept, if there is one. Otherwise the expense stays unlinked. The budget check and the
        ' Marcar call below therefore also fire for expenses captured only by concept.
        If proyectoId.GetValueOrDefault <= 0 AndAlso conceptoGastoId > 0 Then
            Using cmdProy As New NpgsqlCommand("SELECT id FROM fin_proyectos WHERE concepto_gasto_id=@c ORDER BY id LIMIT 1", cn, tx)
                cmdProy.Parameters.AddWithValue("@c", conceptoGastoId)
                Dim paProy = cmdProy.ExecuteScalar()
                If paProy IsNot Nothing AndAlso paProy IsNot DBNull.Value Then proyectoId = Convert.ToInt32(paProy)
            End Using
        End If
        ' Checked after the inference above, so a budget extension is allowed when the project
        ' came from the concept rather than from the caller.
        If ampliacion AndAlso proyectoId.GetValueOrDefault <= 0 Then Throw New InvalidOperationException("Solo un gasto de un proyecto puede ampliar su presupuesto.")
        Dim presupuestoId As Integer? = Nothing

        ' Skipped only when the caller sets omitirDuenoDelEfectivo because another step already
        ' checks the cash owner.
        If Not omitirDuenoDelEfectivo Then TesoreriaPos.ExigirDuenoDelEfectivo(cn, tx, repositorioFinancieroId, usuarioId)
        ' Runs before anything is inserted. The value it returns is later passed to Marcar
        ' together with the new document.
        If proyectoId.GetValueOrDefault > 0 Then presupuestoId = ProyectosPos.ExigirPresupuesto(cn, tx, proyectoId.Value, importe, usuarioId, fichaProyecto, ampliacion)

        Dim saldoRep As Decimal, tipoRep As String, ctaRep As Integer?
        ' FOR UPDATE locks the repository row until this transaction ends. Two concurrent expenses
        ' on the same repository therefore cannot both pass the balance check below against the
        ' same balance before either decrements it.
        Using cmdR As New NpgsqlCommand("SELECT saldo_actual, tipo, cuenta_contable_id FROM tes_repositorios_financieros WHERE id=@id FOR UPDATE", cn)
            cmdR.Transaction = tx : cmdR.Parameters.AddWithValue("@id", repositorioFinancieroId)
            Using dr As NpgsqlDataReader = cmdR.ExecuteReader
                If Not dr.Read Then Throw New InvalidOperationException("Repositorio financiero no encontrado.")
                ' tipo only chooses the wording of the insufficient-balance message.
                ' cuenta_contable_id may be NULL, and then no journal entry is generated.
                saldoRep = dr.GetDecimal(0) : tipoRep = dr.GetString(1)
                If Not dr.IsDBNull(2) Then ctaRep = dr.GetInt32(2)
            End Using
        End Using
        ' A balance below the amount is accepted only if CandadosPos allows a negative balance for
        ' this repository and branch. For example, a balance of 300 against an expense of 500
        ' throws unless that is allowed.
        If saldoRep < importe AndAlso Not CandadosPos.SaldoNegativoPermitidoRepositorio(cn, tx, repositorioFinancieroId, sucursalId) Then
            ' The balance shown is clamped at zero. A repository already at -120 reports "tiene"
            ' with zero, not a negative amount.
            Throw New InvalidOperationException("Saldo insuficiente en " & If(tipoRep = "BANCO", "el banco", "el repositorio") &
                                                " seleccionado: tiene " & FormatoPos.Moneda(Math.Max(saldoRep, 0D)) &
                                                " y el gasto es de " & FormatoPos.Moneda(importe) & ".")
        End If

        Dim nombreConcepto As String, ctaConcepto As Integer?
        ' Only active concepts are accepted. The third column is true for concepts tied to a
        ' payroll concept, and those are refused here.
        Using cmdC As New NpgsqlCommand("SELECT nombre, cuenta_contable_id, nom_concepto_id IS NOT NULL FROM cat_conceptos_gasto WHERE id=@id AND activo=true", cn)
            cmdC.Transaction = tx : cmdC.Parameters.AddWithValue("@id", conceptoGastoId)
            Using dr As NpgsqlDataReader = cmdC.ExecuteReader
                If Not dr.Read Then Throw New InvalidOperationException("Concepto de gasto no encontrado o inactivo.")
                nombreConcepto = dr.GetString(0)
                If Not dr.IsDBNull(1) Then ctaConcepto = dr.GetInt32(1)
                If dr.GetBoolean(2) Then
                    Throw New InvalidOperationException("'" & nombreConcepto & "' es un prestamo a empleado: se da desde la caja (Depositos y retiros) o desde Nomina > Prestamos, donde se elige a quien.")
                End If
            End Using
        End Using

        ' The document type is looked up by the code TS0202. Folios come from one counter per
        ' branch and type, shared with the cash-desk path.
        Dim tipGasto = MotorDocumentosPos.ObtenerTipoDocumento(cn, "TS0202", tx) 'folios GLOBALES por sucursal: pasa desde tesoreria y caja al tiempo, de un mismo contador.
        ' The tuple returns the series in Item1 and the number in Item2, as the insert below uses
        ' them.
        Dim folio = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucursalId, tipGasto.Id)
        Dim monedaId = CajaPos.ObtenerMonedaPredeterminadaId(cn, tx)
        ' Builds the line used for the journal entry and the bitacora. Concept "Papeleria" with
        ' beneficiary "Taller" gives "Papeleria - Taller". A blank beneficiary gives just
        ' "Papeleria".
        Dim benGasto As String = If(String.IsNullOrWhiteSpace(beneficiario), nombreConcepto, nombreConcepto & " - " & beneficiario)
        ' The treasury movement text adds what the user typed. With concepto "hojas" the result is
        ' "Papeleria - Taller: hojas". A blank concepto leaves it as benGasto.
        Dim conGasto As String = If(String.IsNullOrWhiteSpace(concepto), benGasto, benGasto & ": " & concepto)

        '-- el documento del gasto. El concepto (observaciones) es lo que el usuario
        '   tecleo, sin repetir el destinatario: el destinatario va aparte
        '   (ven_documentos.beneficiario, que la bitacora y los reportes leen directo).
        Dim docId As Long
        ' A Nothing concepto becomes an empty string, so observaciones is never NULL for a new
        ' expense.
        Dim obsGasto As String = (If(concepto, "")).Trim()
        ' The expense is born LIQUIDADO with saldo 0 because it is paid at once from the
        ' repository. NULLIF turns a blank beneficiary into NULL, and LEFT truncates it to 150
        ' characters.
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, concepto_gasto_id, usuario_id, moneda_id, total, saldo, estatus, observaciones, beneficiario) VALUES (@tipo, @suc, @folio, @serie, @conc, @usr, @mon, @imp, 0, 'LIQUIDADO', @obs, LEFT(NULLIF(@ben,''), 150))", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@ben", If(beneficiario, "").Trim())
            cmd.Parameters.AddWithValue("@tipo", tipGasto.Id)
            cmd.Parameters.AddWithValue("@suc", sucursalId)
            cmd.Parameters.AddWithValue("@folio", folio.Item2)
            cmd.Parameters.AddWithValue("@serie", folio.Item1)
            cmd.Parameters.AddWithValue("@conc", conceptoGastoId)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.Parameters.AddWithValue("@mon", monedaId)
            cmd.Parameters.AddWithValue("@imp", importe)
            cmd.Parameters.AddWithValue("@obs", obsGasto)
            cmd.ExecuteNonQuery()
            ' The new document id links the treasury movement, the journal entry and the project
            ' mark. It is also what the function returns.
            docId = CompatibilidadPg.LastInsertedId(cmd)
        End Using

        'Movimiento de tesoreria de egreso (PAGO_GASTO) ligado al documento del gasto.
        Using cmdM As New NpgsqlCommand("INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, repositorio_id, importe, documento_id, concepto, usuario_id) VALUES ('PAGO_GASTO', 'EGRESO', @rep, @imp, @doc, @con, @usr)", cn)
            ' The movement stores the repository the money left from. Cancellation later reads
            ' that repository back from here, not from whatever the form shows at that time.
            cmdM.Transaction = tx : cmdM.Parameters.AddWithValue("@rep", repositorioFinancieroId)
            cmdM.Parameters.AddWithValue("@imp", importe) : cmdM.Parameters.AddWithValue("@doc", docId)
            cmdM.Parameters.AddWithValue("@con", conGasto) : cmdM.Parameters.AddWithValue("@usr", usuarioId)
            cmdM.ExecuteNonQuery()
        End Using

        'Descontar el saldo del repositorio financiero.
        Using cmd As New NpgsqlCommand("UPDATE tes_repositorios_financieros SET saldo_actual = saldo_actual - @imp WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@imp", importe) : cmd.Parameters.AddWithValue("@id", repositorioFinancieroId)
            cmd.ExecuteNonQuery()
        End Using

        'poliza automatica: si la familia del concepto trae cuenta contable, se
        'genera solo ese Cargo a Gastos / Abono a Bancos (custodio u operador).
        'Un proyecto lo da de alta tesoreria (como GASTO) y su tablero muestra lo gastado.
        If ctaRep IsNot Nothing AndAlso ctaConcepto IsNot Nothing Then
            ' The entry balances by construction: it debits the concept's account for the amount
            ' and credits the repository's account for the same amount. An expense of 500 gives
            ' debit 500 and credit 500.
            Dim lineas As New List(Of LineaPolizaDTO) From {
                New LineaPolizaDTO With {.CuentaContableId = ctaConcepto.Value, .Cargo = importe, .Abono = 0D, .Concepto = benGasto},
                New LineaPolizaDTO With {.CuentaContableId = ctaRep.Value, .Cargo = 0D, .Abono = importe, .Concepto = benGasto}}
            ContabilidadPos.GenerarPoliza(cn, tx, "EGRESOS", benGasto, "TESORERIA", "TS0202", docId, lineas, usuarioId)
        End If

        ' The project mark is written last, once the document id exists, using the budget id
        ' obtained before the inserts.
        If proyectoId.GetValueOrDefault > 0 Then ProyectosPos.Marcar(cn, tx, "ven_documentos", docId, proyectoId.Value, presupuestoId)

        ' N2 formats with two decimals and the current culture's group separator, for example
        ' "Papeleria - Taller importe 1,250.00".
        textoBitacora = benGasto & " importe " & importe.ToString("N2")
        Return docId
    End Function

    '=============================================================
    ' CANCELAR UN GASTO - REVIERTE TODO EL EFECTO DEL GASTO ORIGINAL
    ' contraasiento + movimiento de reversa + devolucion del saldo.
    ' No toca nada mas: deja el documento original inerte y el contraasiento reportable.
    '=============================================================
    Public Function CancelarGasto(documentoId As Long, usuarioId As Integer, motivo As String) As Long
        ' Same wrapper pattern as RegistrarGasto. The ByRef outputs receive Nothing because this
        ' caller ignores the returned repository and amount.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim idContra = CancelarGastoEnTransaccion(cn, tx, documentoId, usuarioId, motivo, Nothing, Nothing)
                    tx.Commit()
                    ' The bitacora entry is keyed by the cancelled original, not by the
                    ' counter-entry id that the function returns.
                    Bitacora.RegistrarBitacora("CANCELAR_GASTO", "documentos", documentoId, "Motivo: " & motivo)
                    Return idContra
                Catch
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    '=============================================================
    ' CANCELAR GASTO - VERSION TRANSACCIONAL (reusable: la usan esta pantalla y
    ' Proyectos al borrar un proyecto, sin un maletin con candado por dentro).
    ' Devuelve el saldo al banco/repositorio, deja un movimiento de reversa de
    ' tesoreria y el contraasiento (LIQUIDADO en negativo, reportable). El motivo
    ' va a cada renglon creado.
    ' Devuelve el repositorio y el importe devueltos para que el responsable que lo
    ' invoca pueda recontar (p. ej. el neteo de caja) y escribir su mensaje.
    '=============================================================
    Public Function CancelarGastoEnTransaccion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                               documentoId As Long, usuarioId As Integer, motivo As String,
                                               ByRef repositorioDevuelto As Integer?,
                                               ByRef importeDevuelto As Decimal?) As Long
        Dim sucursalId As Integer, tipoDocId As Integer, conceptoId As Integer
        Dim total As Decimal, estatus As String
        ' FOR UPDATE locks the original document. A second concurrent cancellation waits here, and
        ' then sees CANCELADO and stops. A NULL concept is read as 0.
        Using cmd As New NpgsqlCommand("SELECT sucursal_id, tipo_documento_id, COALESCE(concepto_gasto_id,0), total, estatus FROM ven_documentos WHERE id=@id FOR UPDATE", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader
                If Not dr.Read Then Throw New InvalidOperationException("Documento no encontrado.")
                sucursalId = dr.GetInt32(0) : tipoDocId = dr.GetInt32(1) : conceptoId = dr.GetInt32(2)
                total = dr.GetDecimal(3) : estatus = dr.GetString(4)
            End Using
        End Using
        ' This guard makes a second cancellation of the same document fail before anything is
        ' written.
        If estatus = "CANCELADO" Then Throw New InvalidOperationException("El gasto ya estaba cancelado.")

        ' Runs before any write, so a document that still has live dependents is refused without
        ' side effects.
        MotorDocumentosPos.ExigirSinDependientesVivos(cn, tx, documentoId)

        'repositorio al que devuelve lo que gasto (el del movimiento original de tesoreria)
        Dim repOriginal As Integer
        ' The money goes back to the repository of the original PAGO_GASTO movement. An expense
        ' with no such movement cannot be cancelled here.
        Using cmd As New NpgsqlCommand("SELECT repositorio_id FROM tes_movimientos_tesoreria WHERE documento_id=@doc AND tipo_movimiento='PAGO_GASTO' LIMIT 1", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@doc", documentoId)
            Dim pa = cmd.ExecuteScalar()
            If pa Is Nothing OrElse IsDBNull(pa) Then Throw New InvalidOperationException("No se encontro el movimiento de tesoreria original de este gasto.")
            repOriginal = Convert.ToInt32(pa)
        End Using

        'cuentas para el contraasiento
        Dim ctaRep As Integer?, ctaConcepto As Integer?
        ' Both accounts are read as they stand now, not as they were when the expense was saved.
        ' If an account was changed since then, the reversing entry uses the current one.
        Using cmd As New NpgsqlCommand("SELECT cuenta_contable_id FROM tes_repositorios_financieros WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", repOriginal)
            Dim pa = cmd.ExecuteScalar()
            ctaRep = If(pa IsNot Nothing AndAlso Not IsDBNull(pa), CType(Convert.ToInt32(pa), Integer?), Nothing)
        End Using
        ' When conceptId is 0 no row matches, ctaConcepto stays Nothing, and no reversing journal
        ' entry is generated.
        Using cmd As New NpgsqlCommand("SELECT cuenta_contable_id FROM cat_conceptos_gasto WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", conceptoId)
            Dim pa = cmd.ExecuteScalar()
            ctaConcepto = If(pa IsNot Nothing AndAlso Not IsDBNull(pa), CType(Convert.ToInt32(pa), Integer?), Nothing)
        End Using

        ' The counter-entry draws a new folio of the same type and branch as the original, from
        ' the same per-branch counter.
        Dim folio = DocumentosPos.ObtenerSiguienteFolioGeneral(cn, tx, sucursalId, tipoDocId) 'contraasiento: mismo tipo de su original (folios globales por sucursal)
        Dim conCancel As String = "Cancelacion de gasto. Motivo: " & motivo
        Dim idContra As Long
        ' Copies type, branch, concept and currency from the original. It points
        ' documento_referencia_id at the original and negates the total, so an expense of 500 gets
        ' a counter-entry of -500. Summed together they net to zero in reports.
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos (tipo_documento_id, sucursal_id, folio, serie, concepto_gasto_id, usuario_id, moneda_id, documento_referencia_id, total, saldo, estatus, observaciones)
SELECT tipo_documento_id, sucursal_id, @folio, @serie, concepto_gasto_id, @usr, moneda_id, id, -total, 0, 'LIQUIDADO', @obs FROM ven_documentos WHERE id=@docOriginal", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@folio", folio.Item2) : cmd.Parameters.AddWithValue("@serie", folio.Item1)
            cmd.Parameters.AddWithValue("@usr", usuarioId) : cmd.Parameters.AddWithValue("@obs", conCancel)
            cmd.Parameters.AddWithValue("@docOriginal", documentoId)
            cmd.ExecuteNonQuery()
            idContra = CompatibilidadPg.LastInsertedId(cmd)
        End Using

        'movimiento de tesoreria de reversa (CANCELACION_GASTO: aumenta el saldo
        'del repositorio, contraparte exacta del PAGO_GASTO que disminuyo), ligado al
        'contraasiento, para que tesoreria lo vea y la poliza de reversa lo cite.
        Using cmdR As New NpgsqlCommand("INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, repositorio_id, importe, documento_id, concepto, usuario_id) VALUES ('CANCELACION_GASTO', 'INGRESO', @rep, @imp, @doc, @con, @usr)", cn)
            cmdR.Transaction = tx : cmdR.Parameters.AddWithValue("@rep", repOriginal)
            ' The reversal carries the original positive total and hangs from the counter-entry,
            ' not from the original document.
            cmdR.Parameters.AddWithValue("@imp", total) : cmdR.Parameters.AddWithValue("@doc", idContra)
            cmdR.Parameters.AddWithValue("@con", conCancel) : cmdR.Parameters.AddWithValue("@usr", usuarioId)
            cmdR.ExecuteNonQuery()
        End Using

        'devolver al repositorio financiero.
        Using cmd As New NpgsqlCommand("UPDATE tes_repositorios_financieros SET saldo_actual = saldo_actual + @imp WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@imp", total) : cmd.Parameters.AddWithValue("@id", repOriginal)
            cmd.ExecuteNonQuery()
        End Using

        'contraasiento: invierte la poliza del gasto (debe bancos / haber gastos)
        If ctaRep IsNot Nothing AndAlso ctaConcepto IsNot Nothing Then
            Dim lineas As New List(Of LineaPolizaDTO) From {
                New LineaPolizaDTO With {.CuentaContableId = ctaRep.Value, .Cargo = total, .Abono = 0D, .Concepto = conCancel},
                New LineaPolizaDTO With {.CuentaContableId = ctaConcepto.Value, .Cargo = 0D, .Abono = total, .Concepto = conCancel}}
            ContabilidadPos.GenerarPoliza(cn, tx, "EGRESOS", conCancel, "TESORERIA", "TS0202", idContra, lineas, usuarioId)
        End If

        'el original queda inerte y reportable (CANCELADO, el contraasiento en negativo lo neutraliza)
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET estatus='CANCELADO' WHERE id=@id", cn)
            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@id", documentoId)
            cmd.ExecuteNonQuery()
        End Using

        ' Returned so the caller can recount the affected repository or build its own message
        ' after the reversal.
        repositorioDevuelto = repOriginal
        importeDevuelto = total
        Return idContra
    End Function

    '=============================================================
    ' CUENTAS PARA EL COMBO DE LA FICHA DEL REPOSITORIO (un banco)
    ' Cuentas contables del tipo GASTOS que aceptan movimiento.
    '=============================================================

    Public Function ObtenerCuentasGastoParaCombo() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Lists only active accounts of type GASTOS that accept movements, labelled "codigo -
            ' nombre" and sorted by code.
            Using da As New NpgsqlDataAdapter("SELECT id, CONCAT(codigo,' - ',nombre) etiqueta FROM tes_cuentas_contables WHERE activo=true AND tipo_cuenta='GASTOS' AND acepta_movimientos=true ORDER BY codigo", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    '=============================================================
    ' CONCEPTOS DE GASTO (catalogo con el que se clasifican los egresos)
    '=============================================================

    Public Function ObtenerConceptosGasto() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Lists every concept, inactive ones included, with display text instead of NULLs. The
            ' payroll modality reads Anticipo for ADELANTO and Prestamo otherwise, and is empty
            ' when the concept has no payroll concept. Concepts without a family sort first.
            Dim sql = "SELECT g.id, g.codigo, g.nombre, g.familia_id, COALESCE(f.nombre,'(sin familia)') familia, COALESCE(c.nombre,'(sin cuenta)') cuenta, " &
                      "COALESCE(nc.nombre,'') prestamo_nomina, " &
                      "CASE WHEN g.nom_concepto_id IS NULL THEN '' WHEN g.nom_modalidad='ADELANTO' THEN 'Anticipo' ELSE 'Prestamo' END modalidad_nomina, " &
                      "CASE WHEN g.requiere_autorizacion=true THEN 'Si' ELSE 'No' END requiere_autorizacion, " &
                      "g.monto_maximo_sin_autorizacion, CASE WHEN g.activo=true THEN 'Si' ELSE 'No' END activo " &
                      "FROM cat_conceptos_gasto g " &
                      "LEFT JOIN cat_familias_gasto f ON f.id = g.familia_id " &
                      "LEFT JOIN tes_cuentas_contables c ON c.id = g.cuenta_contable_id " &
                      "LEFT JOIN nom_conceptos nc ON nc.id = g.nom_concepto_id " &
                      "ORDER BY f.nombre NULLS FIRST, g.nombre"
            Using da As New NpgsqlDataAdapter(sql, cn) : da.Fill(dt) : End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns an empty table when the id does not exist. Callers must check the row count before
    ''' reading.
    ''' </summary>
    Public Function ObtenerConceptoGastoDetalle(id As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT g.codigo, g.nombre, g.cuenta_contable_id, g.activo, g.requiere_autorizacion, g.monto_maximo_sin_autorizacion, g.nom_concepto_id, g.familia_id, COALESCE(f.nombre,'') familia, g.nom_modalidad, g.sin_empleado FROM cat_conceptos_gasto g LEFT JOIN cat_familias_gasto f ON f.id = g.familia_id WHERE g.id=@id", cn))
                da.SelectCommand.Parameters.AddWithValue("@id", id) : da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>La familia es OBLIGATORIA: todo concepto de gasto pertenece a una,
    ''' activa. Los conceptos nuevos llevan codigo generado. No se puede duplicar el
    ''' nombre de un concepto activo dentro de la misma familia.</summary>
    Public Function GuardarConceptoGasto(id As Integer, codigo As String, nombre As String,
                                         cuentaContableId As Integer?, activo As Boolean,
                                         requiereAutorizacion As Boolean,
                                         montoMaximoSinAutorizacion As Decimal?,
                                         Optional nomConceptoId As Integer? = Nothing,
                                         Optional familiaId As Integer? = Nothing,
                                         Optional nomModalidad As String = Nothing,
                                         Optional sinEmpleado As Boolean? = Nothing) As Integer
        ' id 0 marks a new concept. Any other id is an update of that row.
        Dim esNuevo As Boolean = (id = 0)
        ' The modality is trimmed and upper-cased, so " adelanto " is stored as ADELANTO. Blank
        ' means no change on update and PRESTAMO on insert.
        Dim modalidad As String = If(String.IsNullOrWhiteSpace(nomModalidad), Nothing, nomModalidad.Trim().ToUpperInvariant())
        If modalidad IsNot Nothing AndAlso modalidad <> "PRESTAMO" AndAlso modalidad <> "ADELANTO" Then Throw New ArgumentException("La modalidad de descuento es PRESTAMO o ADELANTO.")
        If String.IsNullOrWhiteSpace(nombre) Then Throw New ArgumentException("El nombre del concepto es obligatorio.")
        ' A family id of zero or less is treated as no family.
        Dim fam As Integer? = If(familiaId.HasValue AndAlso familiaId.Value > 0, familiaId, Nothing)
        ' A new concept must name a family. An edit may omit it, and the UPDATE then keeps the
        ' current family through COALESCE.
        If esNuevo AndAlso fam Is Nothing Then Throw New InvalidOperationException("Elige la familia del concepto: todo concepto de gasto pertenece a una.")
        ' On update, an empty code keeps the stored one, and a supplied one is cast to citext.
        ' Missing modality and sin_empleado keep the stored values on update, and default to
        ' PRESTAMO and false on insert.
        Dim sql As String = If(esNuevo,
            "INSERT INTO cat_conceptos_gasto(empresa_id,codigo,nombre,cuenta_contable_id,activo,requiere_autorizacion,monto_maximo_sin_autorizacion,nom_concepto_id,familia_id,nom_modalidad,sin_empleado) VALUES(@emp,@codigo,@nombre,@cuenta,@activo,@raut,@monto,@nom,@fam,COALESCE(@mod,'PRESTAMO'),COALESCE(@sinemp,false)) RETURNING id",
            "UPDATE cat_conceptos_gasto SET codigo=COALESCE(NULLIF(@codigo,''), codigo::text)::citext,nombre=@nombre,cuenta_contable_id=@cuenta,activo=@activo,requiere_autorizacion=@raut,monto_maximo_sin_autorizacion=@monto,nom_concepto_id=@nom,familia_id=COALESCE(@fam, familia_id),nom_modalidad=COALESCE(@mod, nom_modalidad),sin_empleado=COALESCE(@sinemp, sin_empleado) WHERE id=@id RETURNING id")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' A chosen family must still exist and be active. This is checked inside the
                ' transaction, just before saving.
                If fam IsNot Nothing Then
                    Using cmdF As New NpgsqlCommand("SELECT activo FROM cat_familias_gasto WHERE id=@f", cn, tx)
                        cmdF.Parameters.AddWithValue("@f", fam.Value) : Dim fa = cmdF.ExecuteScalar()
                        If fa Is Nothing OrElse IsDBNull(fa) Then Throw New InvalidOperationException("La familia de gasto elegida ya no existe.")
                        If Not Convert.ToBoolean(fa) Then Throw New InvalidOperationException("La familia de gasto elegida esta inactiva.")
                    End Using
                End If
                ' Duplicates are checked only when saving an active concept, so an inactive
                ' concept may share a name. The match ignores case and surrounding spaces and
                ' excludes the row being edited.
                If activo Then
                    ' When no family is passed, the comparison uses the concept's stored family.
                    ' IS NOT DISTINCT FROM lets a missing family compare equal to another missing
                    ' family.
                    Using cmdD As New NpgsqlCommand("SELECT COALESCE(f.nombre,'(sin familia)') FROM cat_conceptos_gasto g LEFT JOIN cat_familias_gasto f ON f.id = g.familia_id WHERE LOWER(TRIM(g.nombre))=LOWER(TRIM(@n)) AND g.activo AND g.id<>@id AND g.familia_id IS NOT DISTINCT FROM COALESCE(@fam, (SELECT x.familia_id FROM cat_conceptos_gasto x WHERE x.id=@id)) LIMIT 1", cn, tx)
                        cmdD.Parameters.AddWithValue("@n", nombre) : cmdD.Parameters.AddWithValue("@id", id)
                        cmdD.Parameters.Add(New NpgsqlParameter("@fam", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(fam.HasValue, CType(fam.Value, Object), DBNull.Value)})
                        Dim pa = cmdD.ExecuteScalar()
                        If pa IsNot Nothing AndAlso Not IsDBNull(pa) Then
                            Throw New InvalidOperationException("Ya existe el concepto '" & nombre.Trim() & "' en la familia " & Convert.ToString(pa) & ": usa ese.")
                        End If
                    End Using
                End If
                Dim empId = FamiliasGastoPos.EmpresaActual(cn, tx)
                Dim codigoF = (If(codigo, "")).Trim()
                ' Only new concepts get a code from CodigosPos. Edits send the trimmed code as
                ' typed, and an empty one keeps the stored code.
                If esNuevo Then codigoF = CodigosPos.AsegurarCodigo(cn, tx, "conceptos-gasto", empId, codigoF)
                Using cmd As New NpgsqlCommand(sql, cn, tx)
                    ' @emp exists only in the INSERT and @id only in the UPDATE, so exactly one of
                    ' them is bound.
                    If esNuevo Then cmd.Parameters.AddWithValue("@emp", empId) Else cmd.Parameters.AddWithValue("@id", id)
                    cmd.Parameters.AddWithValue("@codigo", codigoF)
                    cmd.Parameters.AddWithValue("@nombre", nombre.Trim())
                    cmd.Parameters.AddWithValue("@cuenta", If(cuentaContableId.HasValue, CObj(cuentaContableId.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@activo", activo)
                    cmd.Parameters.AddWithValue("@raut", requiereAutorizacion)
                    cmd.Parameters.AddWithValue("@monto", If(montoMaximoSinAutorizacion.HasValue, CObj(montoMaximoSinAutorizacion.Value), DBNull.Value))
                    ' A payroll concept id of zero or less is stored as NULL, which unlinks the
                    ' concept from payroll.
                    cmd.Parameters.Add(New NpgsqlParameter("@nom", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(nomConceptoId.HasValue AndAlso nomConceptoId.Value > 0, CObj(nomConceptoId.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@fam", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(fam.HasValue, CType(fam.Value, Object), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@mod", NpgsqlTypes.NpgsqlDbType.Varchar) With {.Value = If(modalidad IsNot Nothing, CObj(modalidad), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@sinemp", NpgsqlTypes.NpgsqlDbType.Boolean) With {.Value = If(sinEmpleado.HasValue, CObj(sinEmpleado.Value), DBNull.Value)})
                    ' RETURNING id gives no row when the UPDATE matched nothing, which is reported
                    ' as a concept that no longer exists.
                    Dim res = cmd.ExecuteScalar()
                    If res Is Nothing OrElse IsDBNull(res) Then Throw New InvalidOperationException("El concepto de gasto ya no existe.")
                    id = Convert.ToInt32(res)
                End Using
                ' Re-reads the saved row. An edit that kept a family-less legacy row without
                ' naming a family is refused here, and the throw before Commit discards the
                ' update.
                Using cmdV As New NpgsqlCommand("SELECT familia_id IS NULL FROM cat_conceptos_gasto WHERE id=@id", cn, tx)
                    cmdV.Parameters.AddWithValue("@id", id)
                    If Convert.ToBoolean(cmdV.ExecuteScalar()) Then Throw New InvalidOperationException("Elige la familia del concepto: todo concepto de gasto pertenece a una.")
                End Using
                ' The function's result is set through its own name after the commit.
                tx.Commit() : GuardarConceptoGasto = id
            End Using
        End Using
    End Function

    ''' <summary>La cuenta contable que TODOS los conceptos activos de una familia usan,
    ''' si ya estan unanimes en una sola; Nothing si traen cuentas distintas entre si.</summary>
    Public Function CuentaDeFamilia(familiaId As Integer) As Integer?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Returns the account only when every active concept of the family has one and they
            ' all share it. Three concepts all on account 7 give 7. If one of them has no account,
            ' COUNT(*) is 3 but COUNT(cuenta) is 2, so the result is Nothing. A family with no
            ' active concepts also gives Nothing.
            Using cmd As New NpgsqlCommand("SELECT CASE WHEN COUNT(DISTINCT cuenta_contable_id) = 1 AND COUNT(*) = COUNT(cuenta_contable_id) THEN MIN(cuenta_contable_id) END FROM cat_conceptos_gasto WHERE familia_id=@f AND activo", cn)
                cmd.Parameters.AddWithValue("@f", familiaId)
                Dim pa = cmd.ExecuteScalar()
                Return If(pa IsNot Nothing AndAlso Not IsDBNull(pa), CType(Convert.ToInt32(pa), Integer?), Nothing)
            End Using
        End Using
    End Function

    ''' <summary>Pone (o quita, si pasan Nothing) la misma cuenta contable a todos los
    ''' conceptos de la familia que la traian distinta o vacia. Es la accion
    ''' del aviso "esta familia va en una sola cuenta": un clic y queda unanime.</summary>
    Public Function AplicarCuentaAFamilia(familiaId As Integer, cuentaContableId As Integer?) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Locks the family row so the family cannot change mid-update, and fails early if
                ' it is gone.
                Using cmdV As New NpgsqlCommand("SELECT 1 FROM cat_familias_gasto WHERE id=@f FOR UPDATE", cn, tx)
                    cmdV.Parameters.AddWithValue("@f", familiaId)
                    If cmdV.ExecuteScalar() Is Nothing Then Throw New InvalidOperationException("La familia de gasto ya no existe.")
                End Using
                ' A Nothing account skips this check and clears the account on the concepts.
                If cuentaContableId.HasValue Then
                    Using cmdC As New NpgsqlCommand("SELECT 1 FROM tes_cuentas_contables WHERE id=@c", cn, tx)
                        cmdC.Parameters.AddWithValue("@c", cuentaContableId.Value)
                        If cmdC.ExecuteScalar() Is Nothing Then Throw New InvalidOperationException("La cuenta contable elegida ya no existe.")
                    End Using
                End If
                Dim afectadas As Integer
                ' Touches every concept of the family, active or not, but only those whose account
                ' differs. IS DISTINCT FROM treats NULL as a value, so clearing the account skips
                ' concepts that already have none. The count returned is therefore the number of
                ' rows actually changed.
                Using cmd As New NpgsqlCommand("UPDATE cat_conceptos_gasto SET cuenta_contable_id=@c WHERE familia_id=@f AND cuenta_contable_id IS DISTINCT FROM @c", cn, tx)
                    cmd.Parameters.Add(New NpgsqlParameter("@c", NpgsqlTypes.NpgsqlDbType.Integer) With {.Value = If(cuentaContableId.HasValue, CType(cuentaContableId.Value, Object), DBNull.Value)})
                    cmd.Parameters.AddWithValue("@f", familiaId)
                    afectadas = cmd.ExecuteNonQuery()
                End Using
                tx.Commit() : Return afectadas
            End Using
        End Using
    End Function


    Public Function ObtenerHistorialGastos(conceptoId As Integer?, estatus As String, desde As Date, hasta As Date, Optional usuarioId As Integer = 0,
                                           Optional proyectoId As Integer? = Nothing, Optional cajaId As Integer? = Nothing, Optional sucursalId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            'la misma regla de todo en tesoreria: el gasto de tesoreria se jerarquiza
            'con quien lo capturo; los de caja, con la caja a la que corresponden
            'traen la sesion en el registro, dentro de la sucursal de la sesion.
            Dim alcance = TesoreriaPos.AlcanceConsulta(usuarioId, Sesion.SucursalPrincipalID)
            ' Joins two sources with the same column shape. Treasury rows are TS0202 documents
            ' with a positive total, which leaves out counter-entries. Cash rows are egress
            ' movements with a concept that were not cancelled by another movement. The upper
            ' bound adds one day, so the whole hasta day is included.
            Dim sql As String =
                "SELECT x.id, x.origen_tipo, x.origen, x.folio, x.fecha, x.concepto, x.proyecto, x.total, x.estatus, x.observaciones, x.usuario, x.caja, x.caja_sesion_id " &
                "FROM (" &
                "  SELECT d.id, 'TESORERIA'::text origen_tipo," &
                "         COALESCE((SELECT r.nombre FROM tes_movimientos_tesoreria t JOIN tes_repositorios_financieros r ON r.id = t.repositorio_id WHERE t.documento_id = d.id ORDER BY t.id LIMIT 1), 'Tesoreria') origen," &
                "         " & FolioDocumento.FragmentoSql("d") & " folio, d.fecha, COALESCE(g.nombre,'') concepto, COALESCE(p.nombre, '') proyecto, d.total, d.estatus," &
                "         COALESCE(d.observaciones,'') observaciones, COALESCE(u.nombre, u.usuario::text, '') usuario, COALESCE(cj.codigo::text,'') caja," &
                "         d.caja_sesion_id, d.usuario_id, d.concepto_gasto_id, d.proyecto_id, s.caja_id, s.usuario_apertura_id cajero_id, d.sucursal_id" &
                "  FROM ven_documentos d" &
                "  INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" &
                "  LEFT JOIN cat_conceptos_gasto g ON g.id = d.concepto_gasto_id" &
                "  LEFT JOIN fin_proyectos p ON p.id = d.proyecto_id" &
                "  LEFT JOIN sis_usuarios u ON u.id = d.usuario_id" &
                "  LEFT JOIN ven_caja_sesiones s ON s.id = d.caja_sesion_id" &
                "  LEFT JOIN cat_cajas cj ON cj.id = s.caja_id" &
                "  WHERE td.codigo = 'TS0202' AND d.total > 0 AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')" &
                "  UNION ALL" &
                "  SELECT m.id, 'CAJA'::text, 'Caja ' || COALESCE(cj.codigo::text,''), ''::text, m.fecha, COALESCE(g.nombre,''), COALESCE(p.nombre,''), m.importe," &
                "         CASE WHEN m.estatus = 'CANCELADO' THEN 'CANCELADO' ELSE 'LIQUIDADO' END, COALESCE(m.concepto,''), COALESCE(u.nombre, u.usuario::text, '')," &
                "         COALESCE(cj.codigo::text,''), m.caja_sesion_id, m.usuario_id, m.concepto_gasto_id, m.proyecto_id, s.caja_id, s.usuario_apertura_id, cj.sucursal_id" &
                "  FROM ven_caja_movimientos m" &
                "  INNER JOIN ven_caja_sesiones s ON s.id = m.caja_sesion_id" &
                "  LEFT JOIN cat_cajas cj ON cj.id = s.caja_id" &
                "  LEFT JOIN cat_conceptos_gasto g ON g.id = m.concepto_gasto_id" &
                "  LEFT JOIN fin_proyectos p ON p.id = m.proyecto_id" &
                "  LEFT JOIN sis_usuarios u ON u.id = m.usuario_id" &
                "  WHERE m.naturaleza = 'EGRESO' AND m.concepto_gasto_id IS NOT NULL AND m.movimiento_cancelado_id IS NULL" &
                "    AND m.fecha >= @desde AND m.fecha < (@hasta + INTERVAL '1 DAY')" &
                ") x WHERE 1=1"
            ' The filters below reference inner columns such as usuario_id and cajero_id. These
            ' exist only inside the subquery, which is why it exposes them beyond the selected
            ' list.
            If Not alcance.VeTodo Then
                sql &= If(alcance.TodasLasCajas,
                          " AND (x.usuario_id = @u OR x.caja_sesion_id IS NOT NULL)",
                          " AND (x.usuario_id = ANY(@ruta) OR x.cajero_id = ANY(@ruta))")
            End If
            If conceptoId.HasValue Then sql &= " AND x.concepto_gasto_id = @conc"
            If proyectoId.HasValue Then sql &= " AND x.proyecto_id = @proy"
            If cajaId.HasValue Then sql &= " AND x.caja_id = @caja"
            ' The branch filter is applied only for a positive id the session may see. Otherwise
            ' it is silently dropped rather than raising an error.
            Dim filtrarSuc = sucursalId.HasValue AndAlso sucursalId.Value > 0 AndAlso Sesion.PuedeVerSucursal(sucursalId.Value)
            If filtrarSuc Then sql &= " AND x.sucursal_id = @suc"
            ' An empty status shows every status. Otherwise the match is exact against CANCELADO
            ' or LIQUIDADO for both sources.
            If Not String.IsNullOrEmpty(estatus) Then sql &= " AND x.estatus = @est"
            sql &= " ORDER BY x.fecha DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If Not alcance.VeTodo Then
                    ' Binds exactly the parameter that the scope clause above added, @u or @ruta.
                    If alcance.TodasLasCajas Then da.SelectCommand.Parameters.AddWithValue("@u", usuarioId) Else da.SelectCommand.Parameters.AddWithValue("@ruta", alcance.Ruta)
                End If
                If conceptoId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@conc", conceptoId.Value)
                If proyectoId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@proy", proyectoId.Value)
                If cajaId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@caja", cajaId.Value)
                If filtrarSuc Then da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId.Value)
                If Not String.IsNullOrEmpty(estatus) Then da.SelectCommand.Parameters.AddWithValue("@est", estatus)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerConceptosGastoActivosParaCombo(Optional paraCaja As Boolean = False) As DataTable
        Dim dt As New DataTable
        ' Payroll-linked concepts are offered only on the cash path and only while
        ' PuenteOperativoPos.EnlaceCompleto() returns true. @p carries that decision into the
        ' query.
        Dim prestamosConPuente = paraCaja AndAlso PuenteOperativoPos.EnlaceCompleto()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' An employee is required when the family asks for one and the concept is not marked
            ' sin_empleado, or always when the concept is tied to payroll. The mandatory flag
            ' additionally needs the family's empleado_obligatorio. Concepts without a family, or
            ' with an inactive family, are left out.
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT g.id, g.nombre, COALESCE(g.nom_concepto_id,0) nom_concepto_id, g.nom_modalidad, COALESCE(g.familia_id,0) familia_id, " &
                       "       COALESCE(f.nombre,'') familia, ((COALESCE(f.requiere_empleado,false) AND NOT g.sin_empleado) OR g.nom_concepto_id IS NOT NULL) requiere_empleado, " &
                       "       ((COALESCE(f.requiere_empleado AND f.empleado_obligatorio,false) AND NOT g.sin_empleado) OR g.nom_concepto_id IS NOT NULL) empleado_obligatorio, g.sin_empleado " &
                       "FROM cat_conceptos_gasto g LEFT JOIN cat_familias_gasto f ON f.id = g.familia_id " &
                       "WHERE g.activo=true AND (g.nom_concepto_id IS NULL OR @p) " &
                       "AND f.id IS NOT NULL AND f.activo ORDER BY f.nombre NULLS LAST, g.nombre", cn))
                da.SelectCommand.Parameters.AddWithValue("@p", prestamosConPuente) : da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>TODOS los conceptos (activos e inactivos): con su familia, para los
    ''' filtros del historial, donde tiene que poder filtrarse por el de un concepto
    ''' retirado y se filtra por familia activa.</summary>
    Public Function ObtenerConceptosParaFiltro() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Unlike the combo above, this includes inactive concepts and those without a family,
            ' whose family id is reported as 0.
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT g.id, g.nombre, COALESCE(g.familia_id,0) familia_id FROM cat_conceptos_gasto g ORDER BY g.nombre", cn))
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Consulta reglas de autorizacion desde configuracion del concepto.
    ''' </summary>
    Public Function ObtenerReglasAutorizacionConcepto(conceptoId As Integer) As (requiereAutorizacion As Boolean, montoMaximoSinAutorizacion As Decimal?)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT requiere_autorizacion, monto_maximo_sin_autorizacion FROM cat_conceptos_gasto WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", conceptoId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    ' An unknown concept reads as requiring no authorization and having no limit.
                    If Not dr.Read Then Return (False, Nothing)
                    Dim req As Boolean = Convert.ToBoolean(dr.GetValue(0))
                    ' A NULL limit stays Nothing, which keeps it distinct from a limit of zero.
                    Dim monto As Decimal? = If(dr.IsDBNull(1), Nothing, CType(dr.GetDecimal(1), Decimal?))
                    Return (req, monto)
                End Using
            End Using
        End Using
    End Function

End Module
