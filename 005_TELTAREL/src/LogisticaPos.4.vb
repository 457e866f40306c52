' Logistics data access against PostgreSQL through Npgsql. It checks that a vehicle and a driver
' are free inside a caller's transaction, saves drivers, and runs read queries that return
' shipments, documents, vehicles, drivers, SAT catalog rows and policies as DataTables. Every
' public function opens its own connection from Conexion.ObtenerConexion, fills a DataTable and
' disposes both. The busy rules appear in ValidarVehiculoYChoferDisponibles and again in the two
' ...ConDisponibilidad listings: an open shipment is one that is PENDIENTE, EN_RUTA, or ENTREGADO
' with tipo_viaje IDA_VUELTA. If those copies are not changed together, the check and the lists
' stop agreeing.
Imports Npgsql
Imports System.Data

Partial Public Module LogisticaPos

    ''' <summary>
    ''' Throws InvalidOperationException with the first reason that matches, and returns normally
    ''' when both reasons are empty. It uses the caller's connection and transaction and does not
    ''' open or close them. The vehicle is checked before the driver, so a busy vehicle hides any
    ''' problem with the driver.
    ''' </summary>
    Private Sub ValidarVehiculoYChoferDisponibles(cn As NpgsqlConnection, tx As NpgsqlTransaction, vehiculoId As Integer, choferId As Integer)
        ' The CASE reports only the first matching branch, in order. For example, an inactive
        ' vehicle that also has an expired policy gets 'esta dado de baja'. Expiry uses a strict <
        ' CURRENT_DATE, so a policy or verification ending today still passes. Missing SAT data
        ' does not block a vehicle here, although ObtenerVehiculosConDisponibilidad marks it
        ' unavailable.
        Using cmd As New NpgsqlCommand("
SELECT v.placa,
  CASE
    WHEN v.activo = false THEN 'esta dado de baja'
    WHEN EXISTS (SELECT 1 FROM log_embarques e WHERE e.vehiculo_id=v.id AND (e.estatus IN ('PENDIENTE','EN_RUTA') OR (e.estatus='ENTREGADO' AND e.tipo_viaje='IDA_VUELTA')))
         THEN 'ya va en otro embarque abierto'
    WHEN EXISTS (SELECT 1 FROM log_checkins_vehiculo ci WHERE ci.vehiculo_id=v.id AND ci.fecha_cierre IS NULL AND ci.estatus<>'CANCELADO')
         THEN 'esta en revision/taller'
    WHEN EXISTS (SELECT 1 FROM log_ordenes_taller ot WHERE ot.vehiculo_id=v.id AND ot.estatus IN (SELECT codigo FROM log_estatus_orden_taller WHERE activo=true AND es_final=false))
         THEN 'tiene una orden de taller abierta'
    WHEN v.poliza_vigencia_hasta IS NOT NULL AND v.poliza_vigencia_hasta < CURRENT_DATE
         THEN CONCAT('tiene la poliza vencida desde ', DATE(v.poliza_vigencia_hasta))
    WHEN v.verificacion_vigencia_hasta IS NOT NULL AND v.verificacion_vigencia_hasta < CURRENT_DATE
         THEN CONCAT('tiene la verificacion vencida desde ', DATE(v.verificacion_vigencia_hasta))
    ELSE ''
  END motivo
FROM log_vehiculos v WHERE v.id=@id", cn)
            ' Runs the read inside the caller's transaction, so it sees shipments or check-ins
            ' that the same transaction has already written but not committed.
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", vehiculoId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("Vehiculo no encontrado.")
                ' CONCAT skips NULLs and the ELSE returns '', so motivo is never NULL and
                ' GetString does not fail. An empty string means the vehicle is available.
                Dim motivo = dr.GetString(1)
                If motivo <> "" Then Throw New InvalidOperationException("El vehiculo " & dr.GetString(0) & " no esta disponible: " & motivo & ".")
            End Using
        End Using
        ' Applies the same pattern to the driver, with fewer rules: inactive, on an open shipment,
        ' or with an expired license. There are no check-in or workshop checks.
        Using cmd As New NpgsqlCommand("
SELECT c.nombre,
  CASE
    WHEN c.activo = false THEN 'esta dado de baja'
    WHEN EXISTS (SELECT 1 FROM log_embarques e WHERE e.chofer_id=c.id AND (e.estatus IN ('PENDIENTE','EN_RUTA') OR (e.estatus='ENTREGADO' AND e.tipo_viaje='IDA_VUELTA')))
         THEN 'ya va en otro embarque abierto'
    WHEN c.licencia_vigencia_hasta IS NOT NULL AND c.licencia_vigencia_hasta < CURRENT_DATE
         THEN CONCAT('tiene la licencia vencida desde ', DATE(c.licencia_vigencia_hasta))
    ELSE ''
  END motivo
FROM log_choferes c WHERE c.id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", choferId)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Throw New InvalidOperationException("Chofer no encontrado.")
                Dim motivo = dr.GetString(1)
                If motivo <> "" Then Throw New InvalidOperationException("El chofer " & dr.GetString(0) & " no esta disponible: " & motivo & ".")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lists shipments in a date range, optionally for one status, newest first. unidad shows the
    ''' plate, or 'Tercero: ' plus the provider name ('?' if none) when there is no vehicle. gastos
    ''' adds up only APLICADO expenses. documento_venta_id is 0 when NULL.
    ''' </summary>
    Public Function ObtenerEmbarques(estatus As String, desde As Date, hasta As Date) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The upper bound is exclusive at midnight after hasta, so the whole last day is
            ' included. With hasta on day D, rows up to D 23:59:59 match and rows from D+1 00:00
            ' do not.
            Dim sql = "SELECT e.id, e.fecha, e.tipo_viaje, e.transportista_tipo,
COALESCE(v.placa, CONCAT('Tercero: ', COALESCE(p.nombre,'?'))) unidad,
COALESCE(ch.nombre,'') chofer, e.estatus,
(SELECT COUNT(*) FROM log_embarques_documentos ed WHERE ed.embarque_id=e.id) documentos,
e.costo_flete_tercero,
(SELECT COALESCE(SUM(g.importe),0) FROM log_embarques_gastos g WHERE g.embarque_id=e.id AND g.estatus='APLICADO') gastos,
e.importe_flete, COALESCE(e.documento_venta_id,0) documento_venta_id, COALESCE(e.observaciones,'') observaciones
FROM log_embarques e
LEFT JOIN log_vehiculos v ON v.id=e.vehiculo_id
LEFT JOIN log_choferes ch ON ch.id=e.chofer_id
LEFT JOIN cat_proveedores p ON p.id=e.proveedor_id
WHERE e.fecha >= @desde AND e.fecha < (@hasta + INTERVAL '1 DAY')"
            ' A blank or Nothing estatus means all statuses. The @est parameter on the matching
            ' line below is added under the same condition, so the SQL and its parameters stay in
            ' step.
            If Not String.IsNullOrWhiteSpace(estatus) Then sql &= " AND e.estatus=@est"
            sql &= " ORDER BY e.fecha DESC, e.id DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' .Date drops any time part, so desde starts at midnight and hasta's day is
                ' widened to its end by the INTERVAL in the SQL.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If Not String.IsNullOrWhiteSpace(estatus) Then da.SelectCommand.Parameters.AddWithValue("@est", estatus)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerDocumentosEmbarque(embarqueId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The INNER JOINs drop any link whose sales document or document type row is missing.
            ' Customer is a LEFT JOIN and shows '' when there is none. Rows come out oldest first.
            Using da As New NpgsqlDataAdapter("SELECT d.id, d.folio, td.nombre tipo, COALESCE(c.nombre,'') cliente, d.fecha, d.total, d.estatus
FROM log_embarques_documentos ed
INNER JOIN ven_documentos d ON d.id=ed.documento_id
INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id
LEFT JOIN cat_clientes c ON c.id=d.cliente_id
WHERE ed.embarque_id=@id ORDER BY d.fecha", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", embarqueId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Documentos no cancelados que aun no van en un viaje; opcionalmente solo los marcados con 'envia_domicilio'.</summary>
    Public Function ObtenerDocumentosDisponiblesParaEmbarque(filtro As String, Optional soloEnvioDomicilio As Boolean = True) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A document is excluded only when it is linked to a shipment that is not CANCELADO,
            ' so documents from cancelled shipments become available again. The folio is matched
            ' accent-insensitively through sin_acentos, while the customer name is matched only
            ' case-insensitively. Only the 200 newest matches come back.
            Dim sql = "SELECT d.id, d.folio, td.nombre tipo, COALESCE(c.nombre,'') cliente, d.fecha, d.total
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id
LEFT JOIN cat_clientes c ON c.id=d.cliente_id
WHERE d.estatus<>'CANCELADO'
  AND NOT EXISTS (SELECT 1 FROM log_embarques_documentos ed INNER JOIN log_embarques e ON e.id=ed.embarque_id WHERE ed.documento_id=d.id AND e.estatus<>'CANCELADO')
  AND (sin_acentos(d.folio::text) ILIKE sin_acentos(@f) OR COALESCE(c.nombre,'') ILIKE @f)" & If(soloEnvioDomicilio, " AND d.envia_domicilio=true", "") & "
ORDER BY d.fecha DESC
LIMIT 200"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' The filter is wrapped in % on both sides, so an empty filter becomes '%%' and
                ' matches everything. A Nothing filtro throws NullReferenceException at Trim.
                da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro.Trim() & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function
    ''' <summary>Vehículos con vencimiento de poliza o verificación en menos de N dias (o ya vencidos).</summary>
    Public Function ObtenerVehiculosConVencimientosProximos(diasUmbral As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Subtracting two dates in PostgreSQL gives an integer number of days, negative once a
            ' date has passed. With @umbral 30, a policy due in 10 days (10) and one that expired
            ' 5 days ago (-5) are both included. Vehicles with both dates NULL never appear. In
            ' the ORDER BY, 999999 replaces a NULL difference so the other date decides, and the
            ' soonest or most overdue comes first.
            Dim sql = "SELECT id, placa, COALESCE(aseguradora,'') aseguradora, COALESCE(numero_poliza,'') numero_poliza, poliza_vigencia_hasta, ((poliza_vigencia_hasta)::date - (CURRENT_DATE)::date) dias_poliza, verificacion_vigencia_hasta, ((verificacion_vigencia_hasta)::date - (CURRENT_DATE)::date) dias_verificacion
FROM log_vehiculos
WHERE activo=true
  AND ((poliza_vigencia_hasta IS NOT NULL AND ((poliza_vigencia_hasta)::date - (CURRENT_DATE)::date) <= @umbral)
    OR (verificacion_vigencia_hasta IS NOT NULL AND ((verificacion_vigencia_hasta)::date - (CURRENT_DATE)::date) <= @umbral))
ORDER BY LEAST(COALESCE(((poliza_vigencia_hasta)::date - (CURRENT_DATE)::date),999999), COALESCE(((verificacion_vigencia_hasta)::date - (CURRENT_DATE)::date),999999))"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@umbral", diasUmbral)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Choferes con licencia próxima a vencer o ya vencida.</summary>
    Public Function ObtenerChoferesConLicenciaProxima(diasUmbral As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Drivers with no license expiry date are left out. Sorting by dias_licencia ascending
            ' puts the most overdue licenses first. Only active drivers are listed.
            Dim sql = "SELECT id, codigo, nombre, COALESCE(licencia_numero,'') licencia_numero, licencia_vigencia_hasta, ((licencia_vigencia_hasta)::date - (CURRENT_DATE)::date) dias_licencia
FROM log_choferes
WHERE activo=true AND licencia_vigencia_hasta IS NOT NULL AND ((licencia_vigencia_hasta)::date - (CURRENT_DATE)::date) <= @umbral
ORDER BY dias_licencia"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@umbral", diasUmbral)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerChoferes() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' carta_porte is 'INCOMPLETO' when the RFC is blank or its trimmed length is not 12 or
            ' 13, or when the license number or tipo_figura_clave is blank. Only length is checked
            ' here, not the characters. The list includes inactive drivers, with activo shown as
            ' 'Si' or 'No'.
            Using da As New NpgsqlDataAdapter("SELECT c.id, c.codigo, c.nombre, COALESCE(c.telefono,'') telefono, COALESCE(c.rfc,'') rfc, COALESCE(c.licencia_numero,'') licencia_numero, c.licencia_vigencia_hasta, CASE WHEN (COALESCE(c.rfc,'')='' OR CHAR_LENGTH(TRIM(c.rfc)) NOT IN (12,13) OR COALESCE(c.licencia_numero,'')='' OR COALESCE(c.tipo_figura_clave,'')='') THEN 'INCOMPLETO' ELSE 'Listo' END carta_porte, CASE WHEN c.activo=true THEN 'Si' ELSE 'No' END activo FROM log_choferes c ORDER BY c.nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Catalogo SAT de Figura de Transporte para los combos de chofer.</summary>
    Public Function ObtenerTiposFiguraTransporte() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' clave is returned under the alias id so combo boxes can bind it as the value, with
            ' 'clave - descripcion' as the text. Only active catalog rows are included.
            Using da As New NpgsqlDataAdapter("SELECT clave id, CONCAT(clave,' - ',descripcion) descripcion FROM cat_sat_figura_transporte WHERE activo=true ORDER BY clave", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerChoferDetalle(id As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Returns raw columns with NULLs kept, unlike ObtenerChoferes, so callers must handle
            ' DBNull. An unknown id gives an empty table.
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT codigo, nombre, telefono, licencia_numero, licencia_vigencia_hasta, activo, rfc, tipo_figura_clave FROM log_choferes WHERE id=@id", cn))
                da.SelectCommand.Parameters.AddWithValue("@id", id)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Da de alta / actualiza un chofer, con su RFC y tipo de figura, para que pueda usarse directo en la Carta Porte.</summary>
    Public Function GuardarChofer(id As Integer, codigo As String, nombre As String, telefono As String, licenciaNumero As String, licenciaVigencia As Date, activo As Boolean, rfc As String, tipoFiguraClave As String) As Integer
        ' The RFC is validated only when it is not blank. A blank RFC is accepted and saved as
        ' NULL, which leaves the driver 'INCOMPLETO' for Carta Porte in the listings.
        If Not String.IsNullOrWhiteSpace(rfc) AndAlso Not RfcConFormaValida(rfc) Then
            Throw New InvalidOperationException("El RFC '" & rfc.Trim() & "' no tiene forma de RFC (12 o 13 caracteres alfanumericos). Corrigelo o dejalo vacio -- pero sin RFC este chofer no va a poder amparar un viaje con Carta Porte.")
        End If
        Dim nuevoId As Integer
        ' An id of 0 means insert. Any other id updates that row and is returned unchanged.
        Dim esNuevo = (id = 0)
        ' Both statements use the same parameter names, so one set of AddWithValue calls serves
        ' either. Only the UPDATE adds @id and casts codigo and rfc to citext.
        Dim sql = If(esNuevo,
            "INSERT INTO log_choferes(codigo,nombre,telefono,licencia_numero,licencia_vigencia_hasta,activo,rfc,tipo_figura_clave) VALUES(@codigo,@nombre,@tel,@licNum,@licVig,@activo,@rfc,@tipoFigura)",
            "UPDATE log_choferes SET codigo=@codigo::citext,nombre=@nombre,telefono=@tel,licencia_numero=@licNum,licencia_vigencia_hasta=@licVig,activo=@activo,rfc=@rfc::citext,tipo_figura_clave=@tipoFigura WHERE id=@id")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                If Not esNuevo Then cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@codigo", codigo.Trim())
                cmd.Parameters.AddWithValue("@nombre", nombre.Trim())
                ' Blank optional text is stored as NULL. CType to Object gives both branches of If
                ' a common type so DBNull.Value and the string can share one expression.
                cmd.Parameters.AddWithValue("@tel", If(String.IsNullOrWhiteSpace(telefono), DBNull.Value, CType(telefono.Trim(), Object)))
                cmd.Parameters.AddWithValue("@licNum", If(String.IsNullOrWhiteSpace(licenciaNumero), DBNull.Value, CType(licenciaNumero.Trim(), Object)))
                cmd.Parameters.AddWithValue("@licVig", licenciaVigencia.Date)
                cmd.Parameters.AddWithValue("@activo", activo)
                cmd.Parameters.AddWithValue("@rfc", If(String.IsNullOrWhiteSpace(rfc), DBNull.Value, CType(rfc.Trim(), Object)))
                ' A blank tipoFiguraClave falls back to the clave '01'. A non-blank value is
                ' stored as given, without Trim.
                cmd.Parameters.AddWithValue("@tipoFigura", If(String.IsNullOrWhiteSpace(tipoFiguraClave), "01", tipoFiguraClave))
                cmd.ExecuteNonQuery()
                ' For an insert, the new id comes from CompatibilidadPg.LastInsertedId on the same
                ' command, right after it runs.
                nuevoId = If(esNuevo, CInt(CompatibilidadPg.LastInsertedId(cmd)), id)
            End Using
        End Using
        Return nuevoId
    End Function

    ''' <summary>Catálogo completo de vehículos con su "disponibilidad actual" (por qué no está libre, si aplica) y si tiene completos los datos del SAT para Carta Porte (config vehicular, permiso SCT, seguro, año y peso bruto).</summary>
    Public Function ObtenerVehiculosConDisponibilidad(Optional soloDisponibles As Boolean = False, Optional sucursalId? As Integer = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The inner query works out carta_porte and motivo_no_disponible, and the outer query
            ' filters on the computed motive. The motive order is: inactive, open shipment, open
            ' check-in, non-final workshop order, expired policy, expired verification, and Carta
            ' Porte data missing. The LEFT JOINs run before GROUP BY, which includes e.id, ci.id
            ' and ot.id. So a vehicle matching several open shipments, check-ins or orders comes
            ' back once for each combination.
            Dim sql = "SELECT * FROM (
SELECT v.id, v.placa, COALESCE(v.numero_economico,'') numero_economico,
       CONCAT(COALESCE(v.marca,''),' ',COALESCE(v.modelo,'')) vehiculo,
       COALESCE(s.nombre,'') sucursal, v.kilometraje_actual,
       CASE WHEN v.aplica_carta_porte = false THEN 'No aplica'
            WHEN (COALESCE(v.config_vehicular_clave,'')='' OR COALESCE(v.permiso_sct_tipo,'')='' OR COALESCE(v.permiso_sct_numero,'')=''  OR COALESCE(v.aseguradora,'')='' OR COALESCE(v.numero_poliza,'')='' OR COALESCE(v.anio,0)<=0 OR COALESCE(v.peso_bruto_vehicular,0)<=0) THEN 'INCOMPLETO'
            ELSE 'Listo' END AS carta_porte,
       CASE
         WHEN v.activo = false THEN 'Dado de baja'
         WHEN e.id IS NOT NULL THEN CONCAT('Ocupado: embarque ', e.id, ' (', e.estatus, ')')
         WHEN ci.id IS NOT NULL THEN CONCAT('En revision/taller desde ', DATE(ci.fecha_inicio))
         WHEN ot.id IS NOT NULL THEN CONCAT('En taller: orden ', ot.id, ' (', REPLACE(ot.estatus,'_',' '), ')')
         WHEN v.poliza_vigencia_hasta IS NOT NULL AND v.poliza_vigencia_hasta < CURRENT_DATE
              THEN CONCAT('Poliza vencida el ', DATE(v.poliza_vigencia_hasta))
         WHEN v.verificacion_vigencia_hasta IS NOT NULL AND v.verificacion_vigencia_hasta < CURRENT_DATE
              THEN CONCAT('Verificacion vencida el ', DATE(v.verificacion_vigencia_hasta))
         WHEN v.aplica_carta_porte = true AND (COALESCE(v.config_vehicular_clave,'')='' OR COALESCE(v.permiso_sct_tipo,'')='' OR COALESCE(v.permiso_sct_numero,'')=''  OR COALESCE(v.aseguradora,'')='' OR COALESCE(v.numero_poliza,'')='' OR COALESCE(v.anio,0)<=0 OR COALESCE(v.peso_bruto_vehicular,0)<=0)
              THEN 'Marcada para Carta Porte pero le faltan datos del SAT'
         ELSE ''
       END AS motivo_no_disponible
FROM log_vehiculos v
LEFT JOIN sis_sucursales s ON s.id = v.sucursal_id
LEFT JOIN log_embarques e ON e.vehiculo_id = v.id AND (e.estatus IN ('PENDIENTE','EN_RUTA') OR (e.estatus='ENTREGADO' AND e.tipo_viaje='IDA_VUELTA'))
LEFT JOIN log_checkins_vehiculo ci ON ci.vehiculo_id = v.id AND ci.fecha_cierre IS NULL AND ci.estatus <> 'CANCELADO'
LEFT JOIN log_ordenes_taller ot ON ot.vehiculo_id = v.id AND ot.estatus IN (SELECT codigo FROM log_estatus_orden_taller WHERE activo=true AND es_final=false)
WHERE 1=1" & If(sucursalId.HasValue, " AND v.sucursal_id = @suc", "") & "
GROUP BY v.id, v.placa, v.numero_economico, v.marca, v.modelo, s.nombre, v.kilometraje_actual,
         v.activo, e.id, e.estatus, ci.id, ci.fecha_inicio, v.poliza_vigencia_hasta, v.verificacion_vigencia_hasta,
         v.aplica_carta_porte, v.config_vehicular_clave, v.permiso_sct_tipo, v.permiso_sct_numero,
         v.aseguradora, v.numero_poliza, v.anio, v.peso_bruto_vehicular, ot.id, ot.estatus
) q
WHERE 1=1" & If(soloDisponibles, " AND q.motivo_no_disponible = ''", "") & "
ORDER BY (q.motivo_no_disponible <> ''), q.placa"
            ' ORDER BY on the boolean puts available rows first, since false sorts before true,
            ' then orders by plate. @suc is added only when sucursalId has a value, matching the
            ' SQL fragment.
            Using da As New NpgsqlDataAdapter(sql, cn)
                If sucursalId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerChoferesConDisponibilidad(Optional soloDisponibles As Boolean = False) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Works like the vehicle list, but the only blocking rules are inactive, on an open
            ' shipment, or an expired license. carta_porte is reported but does not affect
            ' motivo_no_disponible, so a driver with no RFC can still be listed as available.
            Dim sql = "SELECT * FROM (
SELECT c.id, c.codigo, c.nombre, COALESCE(c.rfc,'') rfc, COALESCE(c.licencia_numero,'') licencia, c.licencia_vigencia_hasta,
       CASE WHEN (COALESCE(c.rfc,'')='' OR CHAR_LENGTH(TRIM(c.rfc)) NOT IN (12,13) OR COALESCE(c.licencia_numero,'')='' OR COALESCE(c.tipo_figura_clave,'')='') THEN 'INCOMPLETO' ELSE 'Listo' END AS carta_porte,
       CASE
         WHEN c.activo = false THEN 'Dado de baja'
         WHEN e.id IS NOT NULL THEN CONCAT('Ocupado: embarque ', e.id, ' (', e.estatus, ')')
         WHEN c.licencia_vigencia_hasta IS NOT NULL AND c.licencia_vigencia_hasta < CURRENT_DATE
              THEN CONCAT('Licencia vencida el ', DATE(c.licencia_vigencia_hasta))
         ELSE ''
       END AS motivo_no_disponible
FROM log_choferes c
LEFT JOIN log_embarques e ON e.chofer_id = c.id AND (e.estatus IN ('PENDIENTE','EN_RUTA') OR (e.estatus='ENTREGADO' AND e.tipo_viaje='IDA_VUELTA'))
GROUP BY c.id, c.codigo, c.nombre, c.rfc, c.licencia_numero, c.licencia_vigencia_hasta, c.tipo_figura_clave, c.activo, e.id, e.estatus
) q
WHERE 1=1" & If(soloDisponibles, " AND q.motivo_no_disponible = ''", "") & "
ORDER BY (q.motivo_no_disponible <> ''), q.nombre"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerVehiculos() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Full vehicle catalog, including inactive ones, ordered by plate. carta_porte uses
            ' the same completeness test as the availability list: configuration, SCT permit type
            ' and number, insurer, policy number, and a positive year and gross weight. Vehicles
            ' with aplica_carta_porte false show 'No aplica'.
            Using da As New NpgsqlDataAdapter("SELECT v.id, v.placa, COALESCE(v.numero_economico,'') numero_economico, COALESCE(v.marca,'') marca, COALESCE(v.modelo,'') modelo, COALESCE(v.anio,0) anio, COALESCE(s.nombre,'') sucursal, COALESCE(v.aseguradora,'') aseguradora, v.poliza_vigencia_hasta, v.verificacion_vigencia_hasta, v.kilometraje_actual, COALESCE(v.numero_serie,'') numero_serie, COALESCE(v.uso,'') uso, v.sin_placa, CASE WHEN v.aplica_carta_porte=false THEN 'No aplica' WHEN (COALESCE(v.config_vehicular_clave,'')='' OR COALESCE(v.permiso_sct_tipo,'')='' OR COALESCE(v.permiso_sct_numero,'')=''  OR COALESCE(v.aseguradora,'')='' OR COALESCE(v.numero_poliza,'')='' OR COALESCE(v.anio,0)<=0 OR COALESCE(v.peso_bruto_vehicular,0)<=0) THEN 'INCOMPLETO' ELSE 'Listo' END carta_porte, CASE WHEN v.activo=true THEN 'Si' ELSE 'No' END activo FROM log_vehiculos v LEFT JOIN sis_sucursales s ON s.id=v.sucursal_id ORDER BY v.placa", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function
    Public Function ObtenerVehiculoDetalle(id As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Returns raw columns with NULLs kept, for the edit form. An unknown id gives an empty
            ' table.
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT placa, numero_economico, marca, modelo, anio, sucursal_id, aseguradora, numero_poliza, poliza_vigencia_desde, poliza_vigencia_hasta, verificacion_vigencia_hasta, kilometraje_actual, activo, config_vehicular_clave, permiso_sct_tipo, permiso_sct_numero, peso_bruto_vehicular, aplica_carta_porte, numero_serie, uso, propietario, sin_placa, descripcion FROM log_vehiculos WHERE id=@id", cn))
                da.SelectCommand.Parameters.AddWithValue("@id", id)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function


    Public Function ObtenerPolizasVehiculo(vehiculoId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Policy history for one vehicle, ordered by latest expiry first. Policies with no
            ' vigencia_hasta sort last, and ties are broken by newest id. situacion is 'Vigente'
            ' when vigencia_hasta is today or later. A NULL vigencia_hasta fails the comparison
            ' and shows 'Vencida'.
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT aseguradora, numero_poliza, vigencia_desde, vigencia_hasta, prima, forma_pago, proximo_pago, pago_realizado, estatus, contratante, cobertura, CASE WHEN vigencia_hasta >= CURRENT_DATE THEN 'Vigente' ELSE 'Vencida' END situacion FROM log_vehiculo_polizas WHERE vehiculo_id=@id ORDER BY vigencia_hasta DESC NULLS LAST, id DESC", cn))
                da.SelectCommand.Parameters.AddWithValue("@id", vehiculoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
