' Keeps a double-entry ledger. It writes balanced journal entries, each made of a header in
' tes_polizas and lines in tes_polizas_detalle, where every line charges or credits one account in
' tes_cuentas_contables. It also maintains the tree-shaped chart of accounts and reads all of this
' back as reports. Posting modules call GenerarPoliza inside their own open transaction, while
' CapturarPolizaManual first checks the accounts and then wraps GenerarPoliza in a transaction of
' its own. Every read opens its own connection from Conexion.ObtenerConexion, and the balance and
' ledger reports skip canceled entries and treat hasta as a whole day by comparing against the
' following midnight.
Imports Npgsql

Public Module ContabilidadPos

#Region "POLIZAS - EL MOTOR DE ASIENTOS"

    ''' <summary>
    ''' Registra una poliza y sus detalles dentro de la transaccion del modulo que origina el
    ''' movimiento. La poliza debe cuadrar: suma de cargos igual a suma de abonos.
    ''' </summary>
    Public Function GenerarPoliza(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction, tipo As String, concepto As String, origenModulo As String, origenTipo As String, origenId As Long, lineas As List(Of LineaPolizaDTO), usuarioId As Integer) As Long
        ' Missing or empty line lists are rejected before anything is written, so this method
        ' never creates a header without lines.
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New ArgumentException("Una poliza necesita al menos una linea.")
        Dim cargos = lineas.Sum(Function(l) l.Cargo)
        Dim abonos = lineas.Sum(Function(l) l.Abono)
        ' Balance is checked on the totals rounded to four decimals, so sub-cent noise from
        ' decimal arithmetic passes while any real gap throws. For example, charges of 100.00
        ' against credits of 99.99 leave a difference of 0.01, and the entry is refused before the
        ' first insert.
        If Math.Round(cargos - abonos, 4) <> 0 Then Throw New InvalidOperationException($"Poliza descuadrada: cargo {cargos:N2} distinto de abono {abonos:N2}.")
        Dim idPoliza As Long
        ' Header and lines go through the caller's connection and transaction, and nothing is
        ' committed or rolled back here. If the caller later fails, the entry is discarded
        ' together with the caller's own changes.
        Using cmd As New Npgsql.NpgsqlCommand("INSERT INTO tes_polizas (tipo, concepto, origen_modulo, origen_tipo, origen_id, usuario_id) VALUES (@tipo,@con,@omod,@otipo,@oid,@usr)", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@tipo", tipo)
            ' A blank or whitespace concept is stored as NULL instead of text, and each line's
            ' concept below follows the same rule.
            cmd.Parameters.AddWithValue("@con", If(String.IsNullOrWhiteSpace(concepto), DBNull.Value, CType(concepto, Object)))
            cmd.Parameters.AddWithValue("@omod", origenModulo)
            cmd.Parameters.AddWithValue("@otipo", origenTipo)
            cmd.Parameters.AddWithValue("@oid", origenId)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.ExecuteNonQuery()
            ' The new header id is read back from the insert command and becomes the poliza_id of
            ' every line written next.
            idPoliza = CompatibilidadPg.LastInsertedId(cmd)
        End Using
        ' Lines are inserted one at a time in list order; the readers below sort lines by detail
        ' id.
        For Each l In lineas
            Using cmd As New Npgsql.NpgsqlCommand("INSERT INTO tes_polizas_detalle (poliza_id, cuenta_contable_id, cargo, abono, concepto) VALUES (@pid,@cta,@cargo,@abono,@con)", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@pid", idPoliza)
                cmd.Parameters.AddWithValue("@cta", l.CuentaContableId)
                cmd.Parameters.AddWithValue("@cargo", l.Cargo)
                cmd.Parameters.AddWithValue("@abono", l.Abono)
                cmd.Parameters.AddWithValue("@con", If(String.IsNullOrWhiteSpace(l.Concepto), DBNull.Value, CType(l.Concepto, Object)))
                cmd.ExecuteNonQuery()
            End Using
        Next
        Return idPoliza
    End Function

    ''' <summary>
    ''' Devuelve las polizas, con su detalle, que genero un movimiento de origen, para poder
    ''' trazar el origen del asiento.
    ''' </summary>
    Public Function ObtenerPolizasPorOrigen(origenModulo As String, origenTipo As String, origenId As Long) As DataTable
        Dim t As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Returns one row per detail line, with the header fields repeated on each. Because of
            ' the inner joins, a header without lines does not appear, and neither does a line
            ' whose account row is absent. There is no estatus filter, so canceled entries are
            ' included.
            Using da As New Npgsql.NpgsqlDataAdapter("SELECT p.id, p.tipo, p.fecha, p.concepto, d.cuenta_contable_id, c.codigo cuenta_codigo, c.nombre cuenta_nombre, d.cargo, d.abono FROM tes_polizas p INNER JOIN tes_polizas_detalle d ON d.poliza_id=p.id INNER JOIN tes_cuentas_contables c ON c.id=d.cuenta_contable_id WHERE p.origen_modulo=@om AND p.origen_tipo=@ot AND p.origen_id=@oid ORDER BY p.id, d.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@om", origenModulo)
                da.SelectCommand.Parameters.AddWithValue("@ot", origenTipo)
                da.SelectCommand.Parameters.AddWithValue("@oid", origenId)
                da.Fill(t)
            End Using
        End Using
        Return t
    End Function

    ''' <summary>
    ''' Listado de polizas en un periodo, para consulta.
    ''' </summary>
    Public Function ObtenerPolizas(desde As Date, hasta As Date) As DataTable
        Dim t As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Canceled entries are listed too, with their estatus column, newest date first and
            ' then highest id first.
            Using da As New Npgsql.NpgsqlDataAdapter("SELECT id, fecha, tipo, concepto, origen_modulo, origen_tipo, estatus FROM tes_polizas WHERE fecha BETWEEN @d1 AND @d2 ORDER BY fecha DESC, id DESC", cn)
                da.SelectCommand.Parameters.AddWithValue("@d1", desde.Date)
                ' The upper bound is the last second of hasta's day, so BETWEEN covers the whole
                ' final day. For example, a hasta of 15:30 becomes 23:59:59 of that same day.
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date.AddDays(1).AddSeconds(-1))
                da.Fill(t)
            End Using
        End Using
        Return t
    End Function

    ''' <summary>
    ''' Lineas (detalle) de una poliza, con codigo y nombre de cuenta.
    ''' </summary>
    Public Function ObtenerDetallePoliza(polizaId As Long) As DataTable
        Dim t As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A NULL line concept comes back as an empty string, and lines are returned in detail
            ' id order.
            Using da As New Npgsql.NpgsqlDataAdapter("SELECT c.codigo, c.nombre, d.cargo, d.abono, COALESCE(d.concepto,'') concepto FROM tes_polizas_detalle d INNER JOIN tes_cuentas_contables c ON c.id=d.cuenta_contable_id WHERE d.poliza_id=@id ORDER BY d.id", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", polizaId)
                da.Fill(t)
            End Using
        End Using
        Return t
    End Function

#End Region

#Region "CUENTAS CONTABLES"

    ''' <summary>
    ''' Walks the account tree down from the root accounts, which have no parent. ruta_orden joins
    ''' the ancestor codes with '/' so that sorting on it places each child after its parent. The
    ''' label is indented four spaces per level below the root: root code 1 has no indent, and its
    ''' child 101 gets ruta '1/101' and four spaces. Accounts whose parent chain never reaches a
    ''' root are not returned.
    ''' </summary>
    Private Const SqlArbolCuentasPadre = "
WITH RECURSIVE arbol AS (
    SELECT id, codigo, nombre, parent_id, 1 AS nivel, codigo::text AS ruta_orden
    FROM tes_cuentas_contables
    WHERE parent_id IS NULL
    UNION ALL
    SELECT c.id, c.codigo, c.nombre, c.parent_id, a.nivel + 1, CONCAT(a.ruta_orden, '/', c.codigo)
    FROM tes_cuentas_contables c
    INNER JOIN arbol a ON a.id = c.parent_id
)
SELECT id, CONCAT(REPEAT('    ', nivel - 1), codigo, ' - ', nombre) etiqueta
FROM arbol
ORDER BY ruta_orden"

    ''' <summary>
    ''' Cuentas contables en forma de arbol con una etiqueta indentada, para llenar combos.
    ''' </summary>
    Public Function ObtenerCuentasContablesParaCombo() As DataTable
        Dim t As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The query has no activo filter, so deactivated accounts are offered as well.
            Using da As New Npgsql.NpgsqlDataAdapter(SqlArbolCuentasPadre, cn)
                da.Fill(t)
            End Using
        End Using
        Return t
    End Function

    ''' <summary>
    ''' Catalogo de cuentas en forma de arbol, con sus datos de gobierno (naturaleza, tipo,
    ''' si recibe movimientos, codigo agrupador SAT).
    ''' </summary>
    Public Function ObtenerCuentasContables() As DataTable
        Dim t As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Same tree walk as the combo query, but with the governing columns included.
            ' nombre_indentado adds a '- ' marker only below the root level, and padre is the
            ' parent's code or '' for a root. The booleans are turned into 'Si'/'No' text, while
            ' parent_id and nivel stay raw for the caller.
            Dim sql = "WITH RECURSIVE arbol AS (
    SELECT id, codigo, nombre, naturaleza, tipo_cuenta, acepta_movimientos, codigo_agrupador_sat, activo, parent_id,
           1 AS nivel, codigo::text AS ruta_orden
    FROM tes_cuentas_contables
    WHERE parent_id IS NULL
    UNION ALL
    SELECT c.id, c.codigo, c.nombre, c.naturaleza, c.tipo_cuenta, c.acepta_movimientos, c.codigo_agrupador_sat, c.activo, c.parent_id,
           a.nivel + 1, CONCAT(a.ruta_orden, '/', c.codigo)
    FROM tes_cuentas_contables c
    INNER JOIN arbol a ON a.id = c.parent_id
)
SELECT a.id, a.codigo, a.nombre,
       CONCAT(REPEAT('    ', a.nivel - 1), CASE WHEN a.nivel > 1 THEN '- ' ELSE '' END, a.nombre) nombre_indentado,
       a.naturaleza, a.tipo_cuenta, COALESCE(p.codigo,'') padre,
       CASE WHEN a.acepta_movimientos=true THEN 'Si' ELSE 'No' END acepta_movimientos,
       COALESCE(a.codigo_agrupador_sat,'') codigo_agrupador_sat,
       CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END activo, a.parent_id, a.nivel
FROM arbol a
LEFT JOIN tes_cuentas_contables p ON p.id = a.parent_id
ORDER BY a.ruta_orden"
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                da.Fill(t)
            End Using
        End Using
        Return t
    End Function

    ''' <summary>
    ''' Alta o cambio de cuenta contable.
    ''' </summary>
    Public Function GuardarCuentaContable(id As Integer, codigo As String, nombre As String, naturaleza As String, tipoCuenta As String, aceptaMovimientos As Boolean, codigoAgrupadorSat As String, parentId As Integer?, activo As Boolean) As Integer
        ' An id of 0 means a new account; any other id updates that row and is returned unchanged.
        Dim esNueva = (id = 0)
        Dim sql As String
        If esNueva Then
            sql = "INSERT INTO tes_cuentas_contables(codigo,nombre,naturaleza,tipo_cuenta,acepta_movimientos,codigo_agrupador_sat,parent_id,activo) VALUES(@codigo,@nombre,@nat,@tipo,@acepta,@sat,@parent,@activo)"
        Else
            sql = "UPDATE tes_cuentas_contables SET codigo=@codigo::citext,nombre=@nombre,naturaleza=@nat,tipo_cuenta=@tipo,acepta_movimientos=@acepta,codigo_agrupador_sat=@sat,parent_id=@parent,activo=@activo WHERE id=@id"
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                If Not esNueva Then cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@codigo", codigo.Trim())
                cmd.Parameters.AddWithValue("@nombre", nombre.Trim())
                ' Blank nature or type fall back to DEUDORA and ACTIVO, so an account saved
                ' without them becomes a debit-nature asset account.
                cmd.Parameters.AddWithValue("@nat", If(String.IsNullOrWhiteSpace(naturaleza), "DEUDORA", naturaleza))
                cmd.Parameters.AddWithValue("@tipo", If(String.IsNullOrWhiteSpace(tipoCuenta), "ACTIVO", tipoCuenta))
                cmd.Parameters.AddWithValue("@acepta", aceptaMovimientos)
                cmd.Parameters.AddWithValue("@sat", If(String.IsNullOrWhiteSpace(codigoAgrupadorSat), DBNull.Value, CType(codigoAgrupadorSat.Trim(), Object)))
                ' Without a parent the column is NULL, which makes the account a root of the tree.
                cmd.Parameters.AddWithValue("@parent", If(parentId.HasValue, CType(parentId.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@activo", activo)
                cmd.ExecuteNonQuery()
                ' A new account returns the generated id converted to Integer.
                Return If(esNueva, CInt(CompatibilidadPg.LastInsertedId(cmd)), id)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' No se borra una cuenta: se desactiva para que el historial contable no pierda referencia.
    ''' </summary>
    Public Sub EliminarCuentaContable(id As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only the activo flag changes, so detail lines keep pointing at the account. Inactive
            ' accounts drop out of the balance and statement rows and are refused by manual
            ' capture, but they still appear in both account listings.
            Using cmd As New Npgsql.NpgsqlCommand("UPDATE tes_cuentas_contables SET activo=false WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region "BALANZA DE COMPROBACION"

    ''' <summary>
    ''' Balanza de comprobacion con saldos incluyendo acumulados de cuentas hijas.
    ''' Saldo inicial = movimientos anteriores al periodo; movimientos = del periodo.
    ''' </summary>
    Public Function ObtenerBalanza(desde As Date, hasta As Date, Optional soloConMovimiento As Boolean = True) As DataTable
        Dim t As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' arbol pairs every account (raiz) with itself and each of its descendants. Joining
            ' movements on the descendant and grouping by raiz therefore rolls children into every
            ' ancestor: if 101 and 102 sit under 100 with charges of 50 and 30, row 100 shows 80
            ' while 101 and 102 keep their own totals. Only active accounts get rows, but the walk
            ' ignores activo, so an inactive child's movements still count toward its active
            ' parent.
            Dim sql = "WITH RECURSIVE arbol AS (" &
"  SELECT id AS raiz, id FROM tes_cuentas_contables" &
"  UNION ALL" &
"  SELECT a.raiz, c.id FROM arbol a JOIN tes_cuentas_contables c ON c.parent_id = a.id" &
"), mov AS (" &
"  SELECT d.cuenta_contable_id cta," &
"         SUM(CASE WHEN p.fecha <  @d1 THEN d.cargo ELSE 0 END) cargo_ini," &
"         SUM(CASE WHEN p.fecha <  @d1 THEN d.abono ELSE 0 END) abono_ini," &
"         SUM(CASE WHEN p.fecha >= @d1 THEN d.cargo ELSE 0 END) cargo_per," &
"         SUM(CASE WHEN p.fecha >= @d1 THEN d.abono ELSE 0 END) abono_per" &
"  FROM tes_polizas_detalle d JOIN tes_polizas p ON p.id = d.poliza_id" &
"  WHERE p.fecha < @d2 AND COALESCE(p.estatus,'') <> 'CANCELADA'" &
"  GROUP BY 1" &
"), tot AS (" &
"  SELECT c.id, c.codigo, c.nombre, c.naturaleza, c.tipo_cuenta, c.acepta_movimientos," &
"         COALESCE(SUM(m.cargo_ini),0) cargo_ini, COALESCE(SUM(m.abono_ini),0) abono_ini," &
"         COALESCE(SUM(m.cargo_per),0) cargos,   COALESCE(SUM(m.abono_per),0) abonos" &
"  FROM tes_cuentas_contables c" &
"  JOIN arbol a ON a.raiz = c.id" &
"  LEFT JOIN mov m ON m.cta = a.id" &
"  WHERE c.activo" &
"  GROUP BY c.id, c.codigo, c.nombre, c.naturaleza, c.tipo_cuenta, c.acepta_movimientos" &
") SELECT codigo, nombre, naturaleza, tipo_cuenta, acepta_movimientos," &
"  CASE WHEN naturaleza='DEUDORA' THEN cargo_ini-abono_ini ELSE abono_ini-cargo_ini END saldo_inicial," &
"  cargos, abonos," &
"  CASE WHEN naturaleza='DEUDORA' THEN (cargo_ini-abono_ini)+(cargos-abonos) ELSE (abono_ini-cargo_ini)+(abonos-cargos) END saldo_final" &
" FROM tot" & If(soloConMovimiento, " WHERE (cargo_ini+abono_ini+cargos+abonos) <> 0", "") & " ORDER BY codigo"
            ' Balances follow the account's nature: DEUDORA is charges minus credits, and any
            ' other nature is credits minus charges. For example, an ACREEDORA account with 500
            ' opening credits and 100 opening charges starts at 400, and after 200 credits and 50
            ' charges in the period it ends at 550. With soloConMovimiento, rows whose four totals
            ' add up to zero are dropped.
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                ' mov splits each account's uncanceled movements at @d1: entries dated before it
                ' feed the opening columns, and entries from it onward feed the period columns.
                da.SelectCommand.Parameters.AddWithValue("@d1", desde.Date)
                ' @d2 is the midnight after hasta, so the strict less-than in mov still takes in
                ' all of hasta and nothing later.
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date.AddDays(1))
                da.Fill(t)
            End Using
        End Using
        Return t
    End Function

    ''' <summary>
    ''' Cifras de cuadre del periodo: cargos contra abonos de las polizas no canceladas.
    ''' </summary>
    Public Function ObtenerCuadreBalanza(desde As Date, hasta As Date) As Dictionary(Of String, Object)
        Dim r As New Dictionary(Of String, Object)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The aggregate always yields exactly one row. COALESCE turns an empty period into
            ' zeros, and COUNT(DISTINCT p.id) counts entries rather than lines.
            Using cmd As New Npgsql.NpgsqlCommand("SELECT COALESCE(SUM(d.cargo),0), COALESCE(SUM(d.abono),0), COUNT(DISTINCT p.id) FROM tes_polizas_detalle d JOIN tes_polizas p ON p.id=d.poliza_id WHERE p.fecha >= @d1 AND p.fecha < @d2 AND COALESCE(p.estatus,'') <> 'CANCELADA'", cn)
                cmd.Parameters.AddWithValue("@d1", desde.Date)
                cmd.Parameters.AddWithValue("@d2", hasta.Date.AddDays(1))
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        Dim cargos As Decimal = dr.GetDecimal(0)
                        Dim abonos As Decimal = dr.GetDecimal(1)
                        r("cargos") = cargos
                        r("abonos") = abonos
                        ' Uses the same four-decimal rounding as GenerarPoliza, so cuadra is true
                        ' exactly when diferencia is zero.
                        r("diferencia") = Math.Round(cargos - abonos, 4)
                        r("cuadra") = (Math.Round(cargos - abonos, 4) = 0)
                        r("polizas") = dr.GetInt64(2)
                    End If
                End Using
            End Using
        End Using
        ' The requested range is echoed back to the caller alongside the totals.
        r("desde") = desde.Date
        r("hasta") = hasta.Date
        Return r
    End Function

#End Region

#Region "SALDOS Y REPORTES"

    ''' <summary>
    ''' Saldos por cuenta, acumulando los movimientos de sus cuentas hijas, solo para los
    ''' tipos de cuenta indicados. Sin fecha inicial el saldo es acumulado a la fecha de corte.
    ''' </summary>
    Private Function SaldosPorTipo(tipos As String(), desde As Date?, hasta As Date, soloConSaldo As Boolean) As DataTable
        ' The types become quoted, comma-joined literals for the IN clause; for example, ACTIVO
        ' and PASIVO turn into 'ACTIVO','PASIVO'.
        Dim t As New DataTable()
        ' Los tipos se interpolan en el IN(); son constantes definidas en el codigo,
        ' nada que venga del usuario.
        Dim titulosInt = String.Join(",", tipos.Select(Function(x) $"'{x}'"))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Uses the same roll-up tree as the trial balance, but with a single movement total.
            ' Without desde, everything before the day after hasta is summed, giving cumulative
            ' balances; with desde, only that window counts. The type filter applies to the row's
            ' own account only, so descendants of any type add into it. hijas counts direct
            ' children, active or not, and marks grouping accounts as es_rubro.
            Dim sql = "WITH RECURSIVE arbol AS (" &
"  SELECT id AS raiz, id FROM tes_cuentas_contables" &
"  UNION ALL" &
"  SELECT a.raiz, c.id FROM arbol a JOIN tes_cuentas_contables c ON c.parent_id = a.id" &
"), mov AS (" &
"  SELECT d.cuenta_contable_id cta, SUM(d.cargo) cargo, SUM(d.abono) abono" &
"  FROM tes_polizas_detalle d JOIN tes_polizas p ON p.id = d.poliza_id" &
"  WHERE p.fecha < @d2 AND COALESCE(p.estatus,'') <> 'CANCELADA'" &
              If(desde.HasValue, " AND p.fecha >= @d1", "") &
"  GROUP BY 1" &
"), tot AS (" &
"  SELECT c.id, c.codigo, c.nombre, c.naturaleza, c.tipo_cuenta," &
"         (SELECT COUNT(*) FROM tes_cuentas_contables h WHERE h.parent_id = c.id) hijas," &
"         COALESCE(SUM(m.cargo),0) cargos, COALESCE(SUM(m.abono),0) abonos" &
"  FROM tes_cuentas_contables c" &
"  JOIN arbol a ON a.raiz = c.id" &
"  LEFT JOIN mov m ON m.cta = a.id" &
"  WHERE c.activo AND c.tipo_cuenta IN (" & titulosInt & ")" &
"  GROUP BY c.id, c.codigo, c.nombre, c.naturaleza, c.tipo_cuenta" &
") SELECT codigo, nombre, tipo_cuenta, naturaleza, (hijas > 0) AS es_rubro, cargos, abonos," &
"  CASE WHEN naturaleza='DEUDORA' THEN cargos-abonos ELSE abonos-cargos END saldo" &
" FROM tot" & If(soloConSaldo, " WHERE (cargos+abonos) <> 0", "") & " ORDER BY codigo"
            ' soloConSaldo drops rows whose charges plus credits total zero. A row whose charges
            ' and credits cancel each other still appears, with saldo 0.
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                ' @d1 is bound only when the SQL above includes its condition.
                If desde.HasValue Then da.SelectCommand.Parameters.AddWithValue("@d1", desde.Value.Date)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date.AddDays(1))
                da.Fill(t)
            End Using
        End Using
        Return t
    End Function

    ''' <summary>Balance General (A=P+C). Solo tipos de estado de situacion, acumulado a la fecha.</summary>
    Public Function ObtenerBalanceGeneral(fecha As Date, Optional soloConSaldo As Boolean = True) As DataTable
        ' No start date is passed, so asset, liability and equity accounts are cumulative from the
        ' first entry up to fecha.
        Return SaldosPorTipo({"ACTIVO", "PASIVO", "CAPITAL"}, Nothing, fecha, soloConSaldo)
    End Function

    ''' <summary>Cuenta de Resultados. Solo tipos de resultados, acumulado del periodo.</summary>
    Public Function ObtenerEstadoResultados(desde As Date, hasta As Date, Optional soloConSaldo As Boolean = True) As DataTable
        ' Passing desde limits income, cost and expense accounts to movements inside the period.
        Return SaldosPorTipo({"INGRESOS", "COSTOS", "GASTOS"}, desde, hasta, soloConSaldo)
    End Function

    ''' <summary>
    ''' Cifras de cuadre del Balance General: el activo debe igualar pasivo + capital + la
    ''' utilidad del ejercicio (ingresos - costos - gastos); la diferencia debe ser cero.
    ''' Consulta por fecha de la poliza y excluye polizas canceladas, igual que la balanza de
    ''' comprobacion, para que los reportes concuerden entre si.
    ''' </summary>
    Public Function ObtenerCuadreBalance(fecha As Date) As Dictionary(Of String, Object)
        Dim r As New Dictionary(Of String, Object)
        Dim activo As Decimal = 0D, pasivo As Decimal = 0D, capital As Decimal = 0D
        Dim ingresos As Decimal = 0D, costos As Decimal = 0D, gastos As Decimal = 0D
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Unlike the tree reports, each detail line is summed once under its own account's
            ' type, with no parent roll-up, so grouping accounts cannot be counted twice. Types
            ' other than the six handled below are ignored.
            Dim sql = "SELECT c.tipo_cuenta," &
"       SUM(CASE WHEN c.naturaleza='DEUDORA' THEN d.cargo-d.abono ELSE d.abono-d.cargo END) saldo" &
" FROM tes_polizas_detalle d JOIN tes_polizas p ON p.id = d.poliza_id" &
" JOIN tes_cuentas_contables c ON c.id = d.cuenta_contable_id" &
" WHERE p.fecha < @f AND COALESCE(p.estatus,'') <> 'CANCELADA' GROUP BY 1"
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                ' The totals are cumulative to fecha with no start date, so resultado covers all
                ' income, cost and expense posted up to that day.
                cmd.Parameters.AddWithValue("@f", fecha.Date.AddDays(1))
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' A NULL sum is read as zero.
                        Dim s As Decimal = If(dr.IsDBNull(1), 0D, dr.GetDecimal(1))
                        Select Case dr.GetString(0)
                            Case "ACTIVO" : activo = s
                            Case "PASIVO" : pasivo = s
                            Case "CAPITAL" : capital = s
                            Case "INGRESOS" : ingresos = s
                            Case "COSTOS" : costos = s
                            Case "GASTOS" : gastos = s
                        End Select
                    End While
                End Using
            End Using
        End Using
        Dim resultado As Decimal = ingresos - costos - gastos
        r("activo") = Math.Round(activo, 2)
        r("pasivo") = Math.Round(pasivo, 2)
        r("capital") = Math.Round(capital, 2)
        r("ingresos") = Math.Round(ingresos, 2)
        r("costos") = Math.Round(costos, 2)
        r("gastos") = Math.Round(gastos, 2)
        r("resultado") = Math.Round(resultado, 2)
        ' Example: activo 1000, pasivo 400, capital 500, ingresos 300, costos 150 and gastos 50
        ' give a resultado of 100 and a diferencia of 1000 - (400 + 500 + 100) = 0, so cuadra is
        ' true. Rounding here is to two decimals, not the four used by the trial-balance check.
        Dim diferencia As Decimal = Math.Round(activo - (pasivo + capital + resultado), 2)
        r("diferencia") = diferencia
        r("cuadra") = (diferencia = 0)
        r("fecha") = fecha.Date
        Return r
    End Function

    ''' <summary>
    ''' Libro mayor: resumen de movimientos por cuenta y mes en el periodo. Se puede filtrar
    ''' por prefijo del codigo de cuenta.
    ''' </summary>
    Public Function ObtenerMayor(desde As Date, hasta As Date, Optional cuenta As String = "") As DataTable
        Dim t As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Groups each account's own lines by calendar month of the entry date, without parent
            ' roll-up, so a month with no movement produces no row. neto uses the same nature rule
            ' as the balances. An empty prefix matches every account, while '1' matches any code
            ' starting with 1, such as 1, 10 or 1101.
            Using da As New Npgsql.NpgsqlDataAdapter("SELECT c.codigo, c.nombre, to_char(p.fecha,'YYYY-MM') periodo," &
"       COUNT(*) movimientos, SUM(d.cargo) cargos, SUM(d.abono) abonos," &
"       SUM(CASE WHEN c.naturaleza='DEUDORA' THEN d.cargo-d.abono ELSE d.abono-d.cargo END) neto" &
" FROM tes_polizas_detalle d JOIN tes_polizas p ON p.id = d.poliza_id" &
" JOIN tes_cuentas_contables c ON c.id = d.cuenta_contable_id" &
" WHERE p.fecha >= @d1 AND p.fecha < @d2 AND COALESCE(p.estatus,'') <> 'CANCELADA'" &
"   AND (@cta = '' OR c.codigo::text LIKE @cta || '%')" &
" GROUP BY c.codigo, c.nombre, to_char(p.fecha,'YYYY-MM') ORDER BY c.codigo, periodo", cn)
                da.SelectCommand.Parameters.AddWithValue("@d1", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date.AddDays(1))
                ' A Nothing prefix becomes empty, and surrounding spaces are trimmed before
                ' matching.
                da.SelectCommand.Parameters.AddWithValue("@cta", If(cuenta, "").Trim())
                da.Fill(t)
            End Using
        End Using
        Return t
    End Function

    ''' <summary>
    ''' Libro auxiliar: cada movimiento del periodo por cuenta, en orden de fecha y poliza.
    ''' El limite (entre 1 y 20000 renglones) evita consultas enormes en cuentas grandes.
    ''' </summary>
    Public Function ObtenerAuxiliar(desde As Date, hasta As Date, cuenta As String, Optional limite As Integer = 1000) As DataTable
        Dim t As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The line's concept is shown unless it is NULL or empty, in which case the header's
            ' concept is used. Sorting by date, entry id and line id keeps the lines of one entry
            ' together and in order.
            Using da As New Npgsql.NpgsqlDataAdapter("SELECT p.fecha, p.tipo, p.id poliza, c.codigo, c.nombre," &
"       d.cargo, d.abono, COALESCE(NULLIF(d.concepto,''), p.concepto) concepto," &
"       p.origen_modulo, p.origen_tipo FROM tes_polizas_detalle d" &
" JOIN tes_polizas p ON p.id = d.poliza_id" &
" JOIN tes_cuentas_contables c ON c.id = d.cuenta_contable_id" &
" WHERE p.fecha >= @d1 AND p.fecha < @d2 AND COALESCE(p.estatus,'') <> 'CANCELADA'" &
"   AND (@cta = '' OR c.codigo::text LIKE @cta || '%')" &
" ORDER BY p.fecha, p.id, d.id LIMIT @lim", cn)
                da.SelectCommand.Parameters.AddWithValue("@d1", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@d2", hasta.Date.AddDays(1))
                da.SelectCommand.Parameters.AddWithValue("@cta", If(cuenta, "").Trim())
                ' The limit is clamped: zero or a negative value becomes 1, 50000 becomes 20000,
                ' and 1000 stays 1000.
                da.SelectCommand.Parameters.AddWithValue("@lim", Math.Max(1, Math.Min(limite, 20000)))
                da.Fill(t)
            End Using
        End Using
        Return t
    End Function

#End Region

#Region "CAPTURA MANUAL DE POLIZAS"

    ''' <summary>
    ''' Alta manual de poliza: fecha, tipo, concepto y renglones. A diferencia de
    ''' GenerarPoliza, que corre dentro de la transaccion del modulo de origen, esta
    ''' abre su propia transaccion: la poliza se registra completa o no se registra.
    ''' </summary>
    Public Function CapturarPolizaManual(fecha As Date, tipo As String, concepto As String, lineas As List(Of LineaPolizaDTO), usuarioId As Integer) As Long
        ' Manual entries need at least two lines, versus one in GenerarPoliza. The charge/credit
        ' balance itself is checked later, inside GenerarPoliza.
        If lineas Is Nothing OrElse lineas.Count < 2 Then Throw New ArgumentException("Una poliza manual necesita al menos dos renglones: de donde sale y a donde entra.")
        ' The type defaults to DIARIO when blank and is trimmed and uppercased, so ' egresos ' is
        ' accepted as EGRESOS.
        Dim tipoNorm As String = If(String.IsNullOrWhiteSpace(tipo), "DIARIO", tipo.Trim().ToUpperInvariant())
        If tipoNorm <> "INGRESOS" AndAlso tipoNorm <> "EGRESOS" AndAlso tipoNorm <> "DIARIO" Then Throw New ArgumentException($"Tipo de poliza invalido: {tipoNorm}. Son INGRESOS, EGRESOS o DIARIO.")
        If String.IsNullOrWhiteSpace(concepto) Then Throw New ArgumentException("La poliza necesita concepto: es lo unico que explica de que se trata dentro de seis meses.")

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' Cada cuenta debe existir, estar activa y aceptar movimientos.
            For Each l In lineas
                ' Each line's account is checked before any transaction is opened. The first line
                ' whose account is missing, inactive or a grouping account throws, and nothing is
                ' written.
                Using cmd As New Npgsql.NpgsqlCommand("SELECT acepta_movimientos, codigo FROM tes_cuentas_contables WHERE id=@id AND activo", cn)
                    cmd.Parameters.AddWithValue("@id", l.CuentaContableId)
                    Using dr = cmd.ExecuteReader()
                        If Not dr.Read() Then Throw New ArgumentException($"La cuenta {l.CuentaContableId} no existe o esta inactiva.")
                        If Not dr.GetBoolean(0) Then Throw New ArgumentException($"La cuenta {dr.GetString(1)} es de agrupacion y no acepta movimientos.")
                    End Using
                End Using
            Next

            Using tx = cn.BeginTransaction()
                ' The origin is recorded as MANUAL/POLIZA with id 0, so ObtenerPolizasPorOrigen
                ' called with those values returns every manual entry together.
                Dim idPoliza = GenerarPoliza(cn, tx, tipoNorm, concepto.Trim(), "MANUAL", "POLIZA", 0L, lineas, usuarioId)
                ' La poliza lleva la fecha capturada.
                Using cmd As New Npgsql.NpgsqlCommand("UPDATE tes_polizas SET fecha=@f WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@f", fecha.Date)
                    cmd.Parameters.AddWithValue("@id", idPoliza)
                    cmd.ExecuteNonQuery()
                End Using
                ' The commit runs only after the header, the lines and the date are all written.
                ' An exception before it leaves the transaction uncommitted, and disposing it
                ' rolls everything back.
                tx.Commit()
                Return idPoliza
            End Using
        End Using
    End Function

#End Region

End Module
