Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' Cancelacion de CFDI ante el SAT por el motivo que uno escoja (01, 02, 03 o
''' 04), para los tres tipos de documento fiscal: venta, carta porte y recibo
''' de nomina. El motivo 01 (sustitucion) trae integrada la sustitucion: se
''' pide el UUID del CFDI que lo reemplaza, se verifica que de veras lo
''' relacione (tipo de relacion 04) y que sea un timbre vigente, y ese UUID
''' viaja a Facturama/SAT en la misma peticion.
''' 
''' Cada base timbra por su camino y cancela por el suyo: el timbre vive en
''' distintas tablas y cada modulo ya tiene su propia cancelacion (que ademas
''' libera lo ligado al documento: el snapshot de tickets de la global, el
''' motivo de la carta porte en su error, las sugerencias de la bandeja). Este
''' servicio orquesta esas rutinas en vez de duplicarlas: todas usan la misma
''' API de Facturama, y el resultado de cancelacion y de relacion va a la
''' bitacora fiscal y a fis_cancelaciones, que sirve para ver el historial y
''' para auditar el SAT. Cuando el SAT deja la cancelacion PENDIENTE (72 horas
''' de espera por la aceptacion del receptor) se conserva en la venta entre
''' pantallas; en carta porte y nomina el "pendiente" ya es un estado:
''' CANCELACION_PENDIENTE, faltando solo el refresco.
''' </summary>
Public Module CancelacionFiscalPos

    ''' <summary>
    ''' Cancelar lo que toma lo "libera" (la cadena va en sentido unico: el
    ''' ligado toma al documento y el documento se queda sin el suyo), y la
    ''' liberacion automatica reconoce por un prefijo en el folio al motivo que
    ''' la cancela manualmente fuera de aqui: que ese prefijo no lo use ningun
    ''' otro folio, o se cancela un documento de mas.
    ''' </summary>
    Public Const TipoVenta As String = "VENTA"

    ''' <summary>
    ''' These strings are what fis_cancelaciones.tipo stores, and the backfill, candidates and
    ''' Historial SQL repeat them as literals.
    ''' </summary>
    Public Const TipoCartaPorte As String = "CARTA_PORTE"

    Public Const TipoNomina As String = "NOMINA"

    ''' <summary>Motivo, nombre oficial (catalogo de cancelacion del SAT), y que significa en la practica.</summary>
    Public ReadOnly MotivosSat As String()() = {
        New String() {"01", "Comprobante emitido con errores CON relación", "Ya se timbró otro CFDI que lo sustituye (relación 04). Se pide y se verifica el nuevo."},
        New String() {"02", "Comprobante emitido con errores SIN relación", "Tiene errores y no hay otro que lo sustituya."},
        New String() {"03", "No se llevó a cabo la operación", "La operación no ocurrió."},
        New String() {"04", "Operación nominativa relacionada en una factura global", "La venta ya va en una factura global nominativa."}}

    ''' <summary>
    ''' Esquema ya asegurado (por su current_schema). Las bases del cliente viven
    ''' en schemas y cada una necesita armar su tabla fis_cancelaciones la primera
    ''' vez; despues de eso la verificacion sale de la memoria.
    ''' </summary>
    Private ReadOnly esquemasAsegurados As New ConcurrentDictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Valida y normaliza el tipo de documento fiscal.</summary>
    Private Function Normalizar(tipo As String) As String
        ' Null becomes "" and then fails the check below with ArgumentException.
        Dim t As String = (If(tipo, "")).Trim().ToUpperInvariant()
        If t = TipoVenta OrElse t = TipoCartaPorte OrElse t = TipoNomina Then Return t
        Throw New ArgumentException("Tipo de documento fiscal invalido: " & tipo & " (VENTA, CARTA_PORTE o NOMINA).")
    End Function

    ''' <summary>Garantiza la tabla fis_cancelaciones en el esquema de la conexion.</summary>
    Private Sub AsegurarEnEsquema(cn As NpgsqlConnection)
        Dim esquema As String
        Using comando As New NpgsqlCommand("SELECT current_schema()", cn)
            ' Reading the schema costs one round trip per call. It is what tells apart bases that
            ' share the process.
            esquema = Convert.ToString(comando.ExecuteScalar())
        End Using
        ' The cache is keyed by current_schema, so client bases sharing this process each get
        ' their own setup. The flag is set only after AsegurarEstructura returns, so a failed
        ' setup is retried on the next call.
        If esquemasAsegurados.ContainsKey(esquema) Then Return
        AsegurarEstructura(cn)
        esquemasAsegurados(esquema) = True
    End Sub

    ''' <summary>
    ''' La estructura se aplica a cada schema en la primera cancelacion, y el
    ''' historial se inicializa con lo que su rastro documental ya guarda. La
    ''' llamada puede omitirse: Cancelar lo asegura.
    ''' </summary>
    Public Sub AsegurarEstructura(cn As NpgsqlConnection)
        Using comando As New NpgsqlCommand("
CREATE TABLE IF NOT EXISTS fis_cancelaciones (
  id bigint GENERATED BY DEFAULT AS IDENTITY NOT NULL,
  tipo varchar(20) NOT NULL,
  referencia_id bigint NOT NULL,
  clase varchar(60) NOT NULL DEFAULT '',
  folio varchar(60) NOT NULL DEFAULT '',
  receptor varchar(300) NOT NULL DEFAULT '',
  receptor_rfc varchar(20) NOT NULL DEFAULT '',
  total numeric(18,4) NOT NULL DEFAULT 0,
  uuid varchar(60) NOT NULL DEFAULT '',
  motivo varchar(2) NOT NULL DEFAULT '',
  uuid_sustitucion varchar(60) DEFAULT NULL,
  estatus varchar(30) NOT NULL DEFAULT '',
  documento_cancelado boolean NOT NULL DEFAULT FALSE,
  liberado text NOT NULL DEFAULT '',
  usuario_id int DEFAULT NULL,
  fecha timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (id)
);
CREATE INDEX IF NOT EXISTS ix_fis_cancelaciones_ref ON fis_cancelaciones (tipo, referencia_id);
CREATE INDEX IF NOT EXISTS ix_fis_cancelaciones_fecha ON fis_cancelaciones (fecha DESC);", cn)
            comando.ExecuteNonQuery()
        End Using
        ' Historial ya existente: las canceladas de Ventas con su UUID, leidas de
        ' su rastro documental, y las cartas porte canceladas o pendientes.
        Using comando As New NpgsqlCommand("
INSERT INTO fis_cancelaciones (tipo, referencia_id, clase, folio, receptor, receptor_rfc, total, uuid, motivo, uuid_sustitucion, estatus, documento_cancelado, usuario_id, fecha)
SELECT 'VENTA', d.id, td.nombre, " & FolioDocumento.FragmentoSql("d") & ", COALESCE(c.nombre,'Publico en general'), COALESCE(c.rfc::text,''), COALESCE(d.total,0),
       COALESCE(m.cfdi_uuid,''), LEFT(COALESCE(m.motivo,''),2), m.uuid_sustitucion, COALESCE(m.estatus_resultante,''), d.estatus='CANCELADO', m.usuario_id, m.fecha
  FROM fis_movimientos_cfdi m
  JOIN ven_documentos d ON d.id = m.documento_id
  JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
  LEFT JOIN cat_clientes c ON c.id = d.cliente_id
 WHERE m.evento = 'CANCELADO' AND m.motivo ~ '^0[1-4]'
   AND NOT EXISTS (SELECT 1 FROM fis_cancelaciones x WHERE x.tipo='VENTA' AND x.referencia_id=d.id AND x.uuid=COALESCE(m.cfdi_uuid,''))", cn)
            ' NOT EXISTS on (tipo, referencia_id, uuid) makes the backfill repeatable: it runs
            ' again on each process's first use of the schema without duplicating rows.
            ' LEFT(motivo,2) keeps only the code from motives stored with trailing text.
            comando.ExecuteNonQuery()
        End Using
        ' This backfill keys only on tipo and referencia_id, so once any row exists for a carta
        ' porte, it is never backfilled again. Motive and replacement UUID are pulled from the
        ' error text with the same patterns FichaCartaPorte uses.
        Using comando As New NpgsqlCommand("
INSERT INTO fis_cancelaciones (tipo, referencia_id, clase, folio, receptor, receptor_rfc, total, uuid, motivo, uuid_sustitucion, estatus, usuario_id, fecha)
SELECT 'CARTA_PORTE', cp.id, 'Carta porte', COALESCE(cp.serie,'') || COALESCE(cp.folio,''), COALESCE(cp.receptor_nombre,''), COALESCE(cp.receptor_rfc::text,''),
       COALESCE(cp.total,0), COALESCE(cp.uuid::text,''), substring(cp.error from 'motivo (0[1-4])'), substring(cp.error from 'la sustituye ([0-9A-Fa-f-]{32,36})'),
       CASE WHEN cp.estatus='CANCELADA' THEN 'CANCELADO' ELSE cp.estatus END, cp.usuario_id, COALESCE(cp.updated_at, cp.created_at)
  FROM log_cartas_porte cp
 WHERE cp.estatus IN ('CANCELADA','CANCELACION_PENDIENTE') AND COALESCE(cp.facturama_id,'') <> '' AND cp.error ~ 'Cancelada ante el SAT, motivo 0[1-4]'
   AND NOT EXISTS (SELECT 1 FROM fis_cancelaciones x WHERE x.tipo='CARTA_PORTE' AND x.referencia_id=cp.id)", cn)
            Try
                ' 42703 is also swallowed, so a log_cartas_porte without one of these columns
                ' skips the backfill instead of failing the first cancellation.
                comando.ExecuteNonQuery()
            Catch exError As PostgresException When exError.SqlState = "42P01" OrElse exError.SqlState = "42703"
                ' log_cartas_porte no todas las bases lo traen: sin la inicializacion no pasa nada.
            End Try
        End Using
    End Sub

    ''' <summary>Ficha del documento a cancelar y el historial de cancelaciones previas de este CFDI (si las hubo).</summary>
    Public Function Ficha(tipo As String, id As Long) As FichaCancelacionDTO
        Dim t As String = Normalizar(tipo)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEnEsquema(cn)
            ' Normalizar has already rejected anything else, so whatever is not VENTA or
            ' CARTA_PORTE is payroll.
            Dim datos As FichaCancelacionDTO = If(t = TipoVenta, FichaVenta(cn, id),
                If(t = TipoCartaPorte, FichaCartaPorte(cn, id), FichaNomina(cn, id)))
            datos.Tipo = t
            ' Tipo and Id are set after the per-type read, so the DTO always carries the
            ' normalized type.
            datos.Id = id
            datos.Historial = LeerHistorial(cn, t, id)
            Return datos
        End Using
    End Function

    Private Function FichaVenta(cn As NpgsqlConnection, id As Long) As FichaCancelacionDTO
        Dim datos As New FichaCancelacionDTO()
        Dim tipoFactura As String = ""
        Dim estatusDoc As String = ""
        Dim facturamaId As String = ""
        Dim genero As String = ""
        Using comando As New NpgsqlCommand("SELECT td.nombre, " & FolioDocumento.FragmentoSql("d") & ", COALESCE(c.nombre,'Publico en general'), COALESCE(c.rfc::text,''), COALESCE(d.total,0), COALESCE(d.cfdi_uuid,''), d.cfdi_fecha_timbrado, COALESCE(d.cfdi_estatus,''), td.genero, td.codigo, d.estatus, COALESCE(d.cfdi_facturama_id,'') FROM ven_documentos d JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id LEFT JOIN cat_clientes c ON c.id=d.cliente_id WHERE d.id=@id", cn)
            comando.Parameters.AddWithValue("@id", id)
            Using lector = comando.ExecuteReader()
                If Not lector.Read() Then Throw New InvalidOperationException("No existe el documento " & id & ".")
                datos.Clase = lector.GetString(0)
                datos.Folio = Convert.ToString(lector.GetValue(1))
                datos.Receptor = lector.GetString(2)
                datos.ReceptorRfc = lector.GetString(3)
                datos.Total = lector.GetDecimal(4)
                datos.Uuid = lector.GetString(5)
                datos.FechaTimbrado = If(lector.IsDBNull(6), DirectCast(Nothing, Date?), lector.GetDateTime(6))
                datos.Estatus = lector.GetString(7)
                genero = lector.GetString(8)
                tipoFactura = lector.GetString(9)
                estatusDoc = lector.GetString(10)
                facturamaId = lector.GetString(11)
            End Using
        End Using
        ' A document type coded DE0101 gets the payments label here, and below it gets the
        ' complement-only message instead of the generic one.
        If String.Equals(tipoFactura, "DE0101", StringComparison.OrdinalIgnoreCase) Then
            datos.Clase = "Recepción de pagos (" & datos.Clase & ")"
        End If

        ' Que liga cada motivo: el documento se queda libre para facturar otra vez, las tickets se liberan, o solo se cancela el CFDI.
        Dim refactura As New List(Of String)()
        ' Detail rows that point at another document's detail rows mark the origin documents.
        ' DISTINCT gives one row per origin, and od.id<>@id drops references to the document's own
        ' lines.
        Using cmd As New NpgsqlCommand("SELECT DISTINCT od.id, tdo.nombre, " & FolioDocumento.FragmentoSql("od") & " FROM ven_documentos_detalle h JOIN ven_documentos_detalle o ON o.id=h.detalle_referencia_id JOIN ven_documentos od ON od.id=o.documento_id JOIN ven_tipos_documento tdo ON tdo.id=od.tipo_documento_id WHERE h.documento_id=@id AND od.id<>@id ORDER BY od.id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            Using lector = cmd.ExecuteReader()
                While lector.Read()
                    refactura.Add(lector.GetString(2))
                    datos.Ligados.Add(New LigadoCancelacionDTO() With {.Que = lector.GetString(1), .Folio = Convert.ToString(lector.GetValue(2)), .Efecto = "se libera para volver a facturar"})
                End While
            End Using
        End Using
        ' The count is 0 when the base has no global detail table.
        Dim ticketsGlobal As Integer = Convert.ToInt32(Escalar(cn, "SELECT COUNT(*) FROM ven_documentos_global_detalle WHERE documento_global_id=@id", id))
        If ticketsGlobal > 0 Then
            datos.Ligados.Add(New LigadoCancelacionDTO() With {.Que = "Tickets de la global", .Folio = ticketsGlobal & " ticket(s)", .Efecto = "se liberan para otra global o factura"})
        End If
        Using cmd As New NpgsqlCommand("SELECT " & FolioDocumento.FragmentoSql("fac") & ", tdf.nombre FROM cxc_documentos_aplicaciones a JOIN ven_documentos fac ON fac.id=a.documento_cargo_id JOIN ven_tipos_documento tdf ON tdf.id=fac.tipo_documento_id WHERE a.documento_pago_id=@id ORDER BY fac.id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            Try
                Using lector = cmd.ExecuteReader()
                    While lector.Read()
                        datos.Ligados.Add(New LigadoCancelacionDTO() With {.Que = "Pago aplicado a " & lector.GetString(1), .Folio = Convert.ToString(lector.GetValue(0)), .Efecto = "el cobro se queda; solo se cancela su complemento"})
                    End While
                End Using
            Catch SqlEx As PostgresException When SqlEx.SqlState = "42P01"
                ' Una base sin modulo de cobranza no tiene aplicaciones que listar.
            End Try
        End Using

        ' La venta se queda cancelada SOLO cuando el SAT lo pide (motivo 02, 03 o 04);
        ' con el 01 el documento se queda activo y se le puede pegar el UUID nuevo.
        datos.CancelaDocumento = refactura.Count > 0 AndAlso Not String.Equals(estatusDoc, "CANCELADO", StringComparison.OrdinalIgnoreCase)
        ' The branches are a priority order. A sale with both origin documents and global tickets
        ' shows only the first message, although both are listed in Ligados.
        If datos.CancelaDocumento Then
            datos.AlCancelar = "Al quedar cancelada (motivo 02, 03 o 04) se cancela también el documento " & datos.Folio &
                " y " & String.Join(", ", refactura) & (If(refactura.Count = 1, " queda libre", " quedan libres")) & " para volver a facturar."
        ElseIf ticketsGlobal > 0 Then
            datos.AlCancelar = "Al quedar cancelada, sus tickets se liberan."
        ElseIf String.Equals(tipoFactura, "DE0101", StringComparison.OrdinalIgnoreCase) Then
            datos.AlCancelar = "Solo se cancela el complemento: el cobro y su aplicación se quedan (se cancelan aparte, en Cobranza)."
        ElseIf String.Equals(estatusDoc, "CANCELADO", StringComparison.OrdinalIgnoreCase) Then
            datos.AlCancelar = "El documento ya está cancelado; solo falta el CFDI."
        Else
            datos.AlCancelar = "Solo se cancela el CFDI: la venta " & datos.Folio & " se queda y se puede volver a facturar. " &
                "Si la operación no ocurrió, cancélala después en Ventas."
        End If
        Calcular(datos, facturamaId, "Este CFDI no tiene el identificador interno de Facturama (se timbró con una versión anterior): no se puede cancelar desde aquí.")
        If datos.Pendiente Then
            ' For a sale, the pending motive comes from the latest CANCELADO event in
            ' fis_movimientos_cfdi. LeerPendiente keeps only its first two characters.
            LeerPendiente(cn, datos, "SELECT motivo, COALESCE(uuid_sustitucion,'') FROM fis_movimientos_cfdi WHERE documento_id=@id AND evento='CANCELADO' ORDER BY id DESC LIMIT 1", id)
        End If
        Return datos
    End Function

    Private Function FichaCartaPorte(cn As NpgsqlConnection, id As Long) As FichaCancelacionDTO
        Dim datos As New FichaCancelacionDTO() With {.Clase = "Carta porte"}
        Dim facturamaId As String = ""
        Dim origen As String = ""
        Dim estatusInterno As String = ""
        Dim mensajeError As String = ""
        Dim embarqueId As Integer? = Nothing
        Using comando As New NpgsqlCommand("SELECT COALESCE(serie,'')||COALESCE(folio,''), COALESCE(receptor_nombre,''), COALESCE(receptor_rfc::text,''), COALESCE(total,0), COALESCE(uuid::text,''), fecha, estatus, COALESCE(facturama_id,''), origen_dato, COALESCE(error,''), embarque_id, COALESCE(clase,'') FROM log_cartas_porte WHERE id=@id", cn)
            comando.Parameters.AddWithValue("@id", id)
            Using lector = comando.ExecuteReader()
                If Not lector.Read() Then Throw New InvalidOperationException("No existe la carta porte " & id & ".")
                datos.Folio = lector.GetString(0)
                datos.Receptor = lector.GetString(1)
                datos.ReceptorRfc = lector.GetString(2)
                datos.Total = lector.GetDecimal(3)
                datos.Uuid = lector.GetString(4)
                datos.FechaTimbrado = If(lector.IsDBNull(5), DirectCast(Nothing, Date?), lector.GetDateTime(5))
                estatusInterno = lector.GetString(6)
                facturamaId = lector.GetString(7)
                origen = lector.GetString(8)
                mensajeError = lector.GetString(9)
                embarqueId = If(lector.IsDBNull(10), DirectCast(Nothing, Integer?), lector.GetInt32(10))
                If lector.GetString(11) <> "" Then datos.Clase = "Carta porte (" & lector.GetString(11).ToLowerInvariant() & ")"
            End Using
        End Using
        ' Al timbrar, el log queda en TIMBRADA; al cancelar pasa a CANCELADA.
        datos.Estatus = If(estatusInterno = "TIMBRADA", "TIMBRADO",
            If(estatusInterno = "CANCELADA", If(datos.Uuid = "", "", "CANCELADO"),
            If(estatusInterno = "BORRADOR", "", estatusInterno)))
        If embarqueId.HasValue Then
            datos.Ligados.Add(New LigadoCancelacionDTO() With {.Que = "Embarque", .Folio = "#" & embarqueId.Value, .Efecto = "se queda y puede llevar otra carta porte"})
        End If
        datos.AlCancelar = "Queda cancelada; el embarque no se toca y se le puede timbrar otra carta porte."
        If estatusInterno = "BORRADOR" Then
            datos.NoCancelable = "No está timbrada: un borrador se descarta, no se cancela ante el SAT."
        ElseIf origen <> "TELTAREL" AndAlso facturamaId = "" Then
            datos.NoCancelable = "Se timbró fuera de TELTAREL (" & origen & "): se cancela donde se timbró y se vuelve a importar su XML."
        End If
        Calcular(datos, facturamaId, "Esta carta porte no tiene el identificador interno de Facturama: no se puede cancelar desde aquí.")
        If datos.Pendiente Then
            ' La pendiente ES el estado interno CANCELACION_PENDIENTE; el motivo y
            ' el UUID que la sustituye quedaron en el error.
            Dim pend As Match = Regex.Match(mensajeError, "motivo (0[1-4])(?: \(la sustituye ([0-9A-Fa-f-]{32,36})\))?")
            If pend.Success Then
                datos.MotivoPendiente = pend.Groups(1).Value
                datos.UuidSustitucionPendiente = pend.Groups(2).Value
            End If
        End If
        Return datos
    End Function

    Private Function FichaNomina(cn As NpgsqlConnection, id As Long) As FichaCancelacionDTO
        Dim datos As New FichaCancelacionDTO() With {.Clase = "Recibo de nómina"}
        Dim facturamaId As String = ""
        Dim estado As String = ""
        Dim xml As String = ""
        ' The receipt total is net pay. For example, 10,000.00 in perceptions minus 1,500.00 in
        ' deductions gives 8,500.00.
        Using comando As New NpgsqlCommand("SELECT COALESCE(t.serie,'')||COALESCE(t.folio,''), TRIM(COALESCE(e.nombre,'')||' '||COALESCE(e.apellido,'')), COALESCE(t.total_percepciones,0)-COALESCE(t.total_deducciones,0), COALESCE(t.uuid,''), t.fecha_timbrado, t.estado, COALESCE(t.facturama_id,''), COALESCE(t.xml,''), t.prenomina_id FROM nom_fiscal_timbres t LEFT JOIN nom_empleados e ON e.id=t.empleado_id WHERE t.id=@id", cn)
            comando.Parameters.AddWithValue("@id", id)
            Using lector = comando.ExecuteReader()
                If Not lector.Read() Then Throw New InvalidOperationException("No existe el recibo de nomina " & id & ".")
                datos.Folio = lector.GetString(0)
                datos.Receptor = lector.GetString(1)
                datos.Total = lector.GetDecimal(2)
                datos.Uuid = lector.GetString(3)
                datos.FechaTimbrado = If(lector.IsDBNull(4), DirectCast(Nothing, Date?), lector.GetDateTime(4))
                estado = lector.GetString(5)
                facturamaId = lector.GetString(6)
                xml = lector.GetString(7)
                datos.Ligados.Add(New LigadoCancelacionDTO() With {.Que = "Prenómina", .Folio = "#" & lector.GetInt32(8), .Efecto = "se queda; el recibo se puede volver a timbrar"})
            End Using
        End Using
        ' The RFC comes from the stamped XML. With no XML it is "", and VerificarSustituto then
        ' skips the receiver check.
        datos.ReceptorRfc = AtributoXml(xml, "Receptor", "Rfc")
        ' Al timbrar, el recibo nace en TIMBRADO; al cancelar queda CANCELADO (o
        ' CANCELACION_PENDIENTE si el receptor aun no lo acepta).
        datos.Estatus = If(estado = "TIMBRADO" OrElse estado = "CANCELADO" OrElse estado = "CANCELACION_PENDIENTE", estado, "")
        If datos.Estatus = "" Then datos.NoCancelable = "Este recibo no está timbrado (" & estado & "): no hay CFDI que cancelar."
        datos.AlCancelar = "El recibo queda cancelado y el empleado se puede volver a timbrar en esa prenómina."
        Calcular(datos, facturamaId, "Este recibo no tiene el identificador interno de Facturama: no se puede cancelar desde aquí.")
        If datos.Pendiente Then
            ' For payroll, the pending motive is read from this module's own history, taking the
            ' latest row by id.
            LeerPendiente(cn, datos, "SELECT motivo, COALESCE(uuid_sustitucion,'') FROM fis_cancelaciones WHERE tipo='NOMINA' AND referencia_id=@id ORDER BY id DESC LIMIT 1", id)
        End If
        Return datos
    End Function

    ''' <summary>Pendiente y cancelable, que comparten los tres caminos.</summary>
    Private Sub Calcular(f As FichaCancelacionDTO, facturamaId As String, sinFacturama As String)
        ' Pendiente is set regardless of NoCancelable. Cancelable is assigned only when no earlier
        ' step already set NoCancelable, and otherwise keeps its prior value.
        f.Pendiente = f.Estatus = "CANCELACION_PENDIENTE"
        If f.NoCancelable = "" Then
            ' A pending CFDI passes these checks, so it is cancelable as long as it has a
            ' Facturama id.
            If f.Uuid = "" OrElse f.Estatus = "" Then
                f.NoCancelable = "No está timbrado: no hay CFDI que cancelar."
            ElseIf f.Estatus = "CANCELADO" Then
                f.NoCancelable = "Este CFDI ya está cancelado ante el SAT."
            ElseIf String.IsNullOrWhiteSpace(facturamaId) Then
                f.NoCancelable = sinFacturama
            End If
            f.Cancelable = (f.NoCancelable = "")
        End If
    End Sub

    ''' <summary>Motivo y UUID sustituto de la cancelacion que sigue pendiente (se lee de su rastro).</summary>
    Private Sub LeerPendiente(cn As NpgsqlConnection, f As FichaCancelacionDTO, sql As String, id As Long)
        Using comando As New NpgsqlCommand(sql, cn)
            comando.Parameters.AddWithValue("@id", id)
            Using lector = comando.ExecuteReader()
                If lector.Read() Then
                    f.MotivoPendiente = Left(Convert.ToString(lector.GetValue(0)), 2)
                    f.UuidSustitucionPendiente = Convert.ToString(lector.GetValue(1))
                End If
            End Using
        End Using
    End Sub

    Private Function LeerHistorial(cn As NpgsqlConnection, tipo As String, id As Long) As List(Of MovimientoCancelacionDTO)
        Dim movimientos As New List(Of MovimientoCancelacionDTO)()
        Using comando As New NpgsqlCommand("SELECT x.fecha, x.motivo, COALESCE(x.uuid_sustitucion,''), x.estatus, COALESCE(u.usuario::text,'') FROM fis_cancelaciones x LEFT JOIN sis_usuarios u ON u.id=x.usuario_id WHERE x.tipo=@t AND x.referencia_id=@id ORDER BY x.fecha DESC, x.id DESC", cn)
            comando.Parameters.AddWithValue("@t", tipo)
            comando.Parameters.AddWithValue("@id", id)
            Using lector = comando.ExecuteReader()
                While lector.Read()
                    movimientos.Add(New MovimientoCancelacionDTO() With {.Fecha = lector.GetDateTime(0), .Motivo = lector.GetString(1),
                        .UuidSustitucion = lector.GetString(2), .Estatus = lector.GetString(3), .Usuario = lector.GetString(4)})
                End While
            End Using
        End Using
        Return movimientos
    End Function

    ''' <summary>
    ''' Revisa un UUID candidato a sustituir al que se va a cancelar con el
    ''' motivo 01 del SAT: que sea de veras un CFDI de los que se han timbrado
    ''' en TELTAREL (venta, carta porte o recibo de nomina), vigente, que SU XML
    ''' lo relacione (tipo de relacion 04), y dando cuenta de que cambio (total,
    ''' receptor). Lo que impide la sustitucion va en Problemas, lo que se
    ''' comprobo en Bien y los cambios detectados en Avisos.
    ''' </summary>
    Public Function VerificarSustituto(tipo As String, id As Long, uuidNuevo As String) As SustitutoCancelacionDTO
        Dim t As String = Normalizar(tipo)
        Dim sust As New SustitutoCancelacionDTO()
        Dim uuid As String = (If(uuidNuevo, "")).Trim()
        ' Hyphens are optional, but exactly 32 hex digits are required. Both the 36-character
        ' hyphenated form and the bare 32-character form pass.
        If Not Regex.IsMatch(uuid, "^[0-9A-Fa-f]{8}-?[0-9A-Fa-f]{4}-?[0-9A-Fa-f]{4}-?[0-9A-Fa-f]{4}-?[0-9A-Fa-f]{12}$") Then
            sust.Problemas.Add("Eso no es un UUID (son 32 caracteres hexadecimales, como 28FDED85-854B-47AF-B709-2A17805F9649).")
            Return sust
        End If
        ' Ficha opens its own connection and throws when the document does not exist, before any
        ' search is run.
        Dim original As FichaCancelacionDTO = Ficha(t, id)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEnEsquema(cn)
            ' Los tres timbres viven en tablas distintas: se busca en cada una y se
            ' trae lo comparable de cada uno (clase, folio, receptor, total, cuando
            ' se timbro, su estatus, y su XML para ver con que lo relaciona).
            Dim xml As String = ""
            ' The three tables are searched in order (sales, carta porte, payroll), and the first
            ' match wins. The comparison ignores case but not hyphens.
            Using comando As New NpgsqlCommand("SELECT td.nombre, " & FolioDocumento.FragmentoSql("d") & ", COALESCE(c.nombre,'Publico en general'), COALESCE(d.total,0), d.cfdi_fecha_timbrado, COALESCE(d.cfdi_estatus,''), COALESCE(d.cfdi_xml,'') FROM ven_documentos d JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id LEFT JOIN cat_clientes c ON c.id=d.cliente_id WHERE upper(d.cfdi_uuid)=upper(@u) LIMIT 1", cn)
                comando.Parameters.AddWithValue("@u", uuid)
                Using lector = comando.ExecuteReader()
                    If lector.Read() Then
                        sust.Encontrado = True : sust.Clase = lector.GetString(0) : sust.Folio = Convert.ToString(lector.GetValue(1))
                        sust.Receptor = lector.GetString(2) : sust.Total = lector.GetDecimal(3)
                        sust.Fecha = If(lector.IsDBNull(4), DirectCast(Nothing, Date?), lector.GetDateTime(4))
                        sust.Estatus = lector.GetString(5) : xml = lector.GetString(6)
                    End If
                End Using
            End Using
            If Not sust.Encontrado Then
                Using comando As New NpgsqlCommand("SELECT COALESCE(serie,'')||COALESCE(folio,''), COALESCE(receptor_nombre,''), COALESCE(total,0), fecha, estatus, COALESCE(xml,'') FROM log_cartas_porte WHERE upper(uuid::text)=upper(@u) LIMIT 1", cn)
                    comando.Parameters.AddWithValue("@u", uuid)
                    Try
                        Using lector = comando.ExecuteReader()
                            If lector.Read() Then
                                sust.Encontrado = True : sust.Clase = "Carta porte" : sust.Folio = lector.GetString(0)
                                sust.Receptor = lector.GetString(1) : sust.Total = lector.GetDecimal(2)
                                sust.Fecha = If(lector.IsDBNull(3), DirectCast(Nothing, Date?), lector.GetDateTime(3))
                                sust.Estatus = If(lector.GetString(4) = "TIMBRADA", "TIMBRADO", If(lector.GetString(4) = "CANCELADA", "CANCELADO", lector.GetString(4)))
                                xml = lector.GetString(5)
                            End If
                        End Using
                    Catch exError As PostgresException When exError.SqlState = "42P01"
                        ' Base sin modulo de carta porte.
                    End Try
                End Using
            End If
            If Not sust.Encontrado Then
                Using comando As New NpgsqlCommand("SELECT COALESCE(t.serie,'')||COALESCE(t.folio,''), TRIM(COALESCE(e.nombre,'')||' '||COALESCE(e.apellido,'')), COALESCE(t.total_percepciones,0)-COALESCE(t.total_deducciones,0), t.fecha_timbrado, t.estado, COALESCE(t.xml,'') FROM nom_fiscal_timbres t LEFT JOIN nom_empleados e ON e.id=t.empleado_id WHERE upper(t.uuid)=upper(@u) LIMIT 1", cn)
                    comando.Parameters.AddWithValue("@u", uuid)
                    Try
                        Using lector = comando.ExecuteReader()
                            If lector.Read() Then
                                sust.Encontrado = True : sust.Clase = "Recibo de nómina" : sust.Folio = lector.GetString(0)
                                sust.Receptor = lector.GetString(1) : sust.Total = lector.GetDecimal(2)
                                sust.Fecha = If(lector.IsDBNull(3), DirectCast(Nothing, Date?), lector.GetDateTime(3))
                                sust.Estatus = lector.GetString(4) : xml = lector.GetString(5)
                            End If
                        End Using
                    Catch exError As PostgresException When exError.SqlState = "42P01"
                        ' Base sin modulo de prenomina.
                    End Try
                End Using
            End If
            sust.Uuid = uuid.ToUpperInvariant()
            If Not sust.Encontrado Then
                sust.Problemas.Add("No está en TELTAREL ningún CFDI con ese UUID. Timbra primero el que lo sustituye (con relación 04 a este) y vuelve a buscarlo.")
                Return sust
            End If
            sust.ReceptorRfc = AtributoXml(xml, "Receptor", "Rfc")
            ' Hyphens and case are ignored, so the same UUID written in a different form is still
            ' detected.
            Dim mismoUuid As Boolean = String.Equals(Regex.Replace(sust.Uuid, "-", ""), Regex.Replace(original.Uuid.ToUpperInvariant(), "-", ""), StringComparison.OrdinalIgnoreCase)
            If mismoUuid Then sust.Problemas.Add("Es el mismo CFDI que se va a cancelar: el sustituto tiene que ser otro.")
            If sust.Estatus <> "TIMBRADO" Then
                sust.Problemas.Add("El sustituto no está vigente (" & If(sust.Estatus = "", "sin timbrar", sust.Estatus) & ").")
            Else
                sust.Bien.Add("Está timbrado y vigente.")
            End If
            ' When either RFC is unknown, nothing is added to Bien or Problemas, so a missing RFC
            ' neither blocks nor confirms.
            If original.ReceptorRfc <> "" AndAlso sust.ReceptorRfc <> "" Then
                If String.Equals(original.ReceptorRfc.Trim(), sust.ReceptorRfc.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    sust.Bien.Add("Es del mismo receptor (" & sust.ReceptorRfc & ").")
                Else
                    sust.Problemas.Add("Es de otro receptor: " & sust.ReceptorRfc & " (el que se cancela es de " & original.ReceptorRfc & ").")
                End If
            End If
            ' A missing XML is a Problema, because without it relation 04 cannot be confirmed.
            If xml = "" Then
                sust.Problemas.Add("No se tiene el XML del sustituto: no se puede comprobar que esté relacionado con este.")
            ElseIf RelacionaA(xml, original.Uuid) Then
                sust.Bien.Add("Su XML lo relaciona a este con tipo de relación 04 (sustitución), como lo pide el SAT.")
            Else
                sust.Problemas.Add("Su XML no lo relaciona a este con tipo de relación 04: el SAT rechazaría la cancelación con motivo 01. Timbra el sustituto con la relación, o cancela con 02.")
            End If
            ' This is only a warning, skipped for the same UUID. A difference under one cent, such
            ' as 100.00 against 100.004, raises nothing.
            If Not mismoUuid AndAlso Math.Abs(sust.Total - original.Total) >= 0.01D Then
                sust.Avisos.Add("El total cambió: " & original.Total.ToString("N2") & " → " & sust.Total.ToString("N2") & ".")
            End If
            If sust.Receptor <> "" AndAlso Not String.Equals(sust.Receptor.Trim(), original.Receptor.Trim(), StringComparison.OrdinalIgnoreCase) Then
                sust.Avisos.Add("El nombre del receptor cambió: " & original.Receptor & " → " & sust.Receptor & ".")
            End If
        End Using
        Return sust
    End Function

    ''' <summary>
    ''' Candidatos a sustituir al CFDI: timbres vigentes del mismo receptor o
    ''' cuyo XML lo menciona. Cada candidato se marca como "relacionado" justo
    ''' cuando su XML confirma que de veras lo sustituye (relacion 04).
    ''' </summary>
    Public Function Candidatos(tipo As String, id As Long) As List(Of CandidatoSustitutoDTO)
        Dim t As String = Normalizar(tipo)
        Dim original As FichaCancelacionDTO = Ficha(t, id)
        Dim lista As New List(Of CandidatoSustitutoDTO)()
        If original.Uuid = "" Then Return lista
        Dim uuidCancelado As String = original.Uuid.Trim()
        Dim buscado As String
        ' The SQL only narrows the candidates: same RFC (same employee for payroll) or a
        ' plain-text mention of the UUID, capped at 40 rows. Relacionado is the strict relation-04
        ' check. With an empty RFC, the RFC branch matches every row whose RFC is also empty.
        If t = TipoCartaPorte Then
            buscado = "SELECT COALESCE(cp.uuid::text,''), 'Carta porte', COALESCE(cp.serie,'')||COALESCE(cp.folio,''), COALESCE(cp.receptor_nombre,''), COALESCE(cp.total,0), cp.fecha, COALESCE(cp.xml,'') FROM log_cartas_porte cp WHERE cp.estatus='TIMBRADA' AND cp.id<>@id AND COALESCE(cp.uuid::text,'')<>'' AND upper(cp.uuid::text)<>upper(@u) AND (upper(COALESCE(cp.receptor_rfc::text,''))=upper(@rfc) OR COALESCE(cp.xml,'') ILIKE '%'||@u||'%') ORDER BY cp.fecha DESC NULLS LAST, cp.id DESC LIMIT 40"
        ElseIf t = TipoNomina Then
            buscado = "SELECT COALESCE(t.uuid,''), 'Recibo de nómina', COALESCE(t.serie,'')||COALESCE(t.folio,''), TRIM(COALESCE(e.nombre,'')||' '||COALESCE(e.apellido,'')), COALESCE(t.total_percepciones,0)-COALESCE(t.total_deducciones,0), t.fecha_timbrado, COALESCE(t.xml,'') FROM nom_fiscal_timbres t LEFT JOIN nom_empleados e ON e.id=t.empleado_id WHERE t.estado='TIMBRADO' AND t.id<>@id AND COALESCE(t.uuid,'')<>'' AND upper(t.uuid)<>upper(@u) AND (t.empleado_id=(SELECT v.empleado_id FROM nom_fiscal_timbres v WHERE v.id=@id) OR COALESCE(t.xml,'') ILIKE '%'||@u||'%') ORDER BY t.fecha_timbrado DESC NULLS LAST, t.id DESC LIMIT 40"
        Else
            buscado = "SELECT COALESCE(d.cfdi_uuid,''), td.nombre, " & FolioDocumento.FragmentoSql("d") & ", COALESCE(c.nombre,'Publico en general'), COALESCE(d.total,0), d.cfdi_fecha_timbrado, COALESCE(d.cfdi_xml,'') FROM ven_documentos d JOIN ven_tipos_documento td ON td.id=d.tipo_documento_id LEFT JOIN cat_clientes c ON c.id=d.cliente_id WHERE d.cfdi_estatus='TIMBRADO' AND d.id<>@id AND COALESCE(d.cfdi_uuid,'')<>'' AND upper(d.cfdi_uuid)<>upper(@u) AND (upper(COALESCE(c.rfc::text,''))=upper(@rfc) OR COALESCE(d.cfdi_xml,'') ILIKE '%'||@u||'%') ORDER BY d.cfdi_fecha_timbrado DESC NULLS LAST, d.id DESC LIMIT 40"
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEnEsquema(cn)
            Using comando As New NpgsqlCommand(buscado, cn)
                comando.Parameters.AddWithValue("@id", id)
                comando.Parameters.AddWithValue("@u", uuidCancelado)
                comando.Parameters.AddWithValue("@rfc", (If(original.ReceptorRfc, "")).Trim())
                Try
                    Using lector = comando.ExecuteReader()
                        While lector.Read()
                            lista.Add(New CandidatoSustitutoDTO() With {.Uuid = lector.GetString(0).ToUpperInvariant(), .Clase = lector.GetString(1),
                                .Folio = Convert.ToString(lector.GetValue(2)), .Receptor = lector.GetString(3), .Total = lector.GetDecimal(4),
                                .Fecha = If(lector.IsDBNull(5), DirectCast(Nothing, Date?), lector.GetDateTime(5)),
                                .Relacionado = RelacionaA(lector.GetString(6), uuidCancelado)})
                        End While
                    End Using
                Catch exError As PostgresException When exError.SqlState = "42P01"
                    ' El modulo de ese tipo de timbre no existe en esta base.
                End Try
            End Using
        End Using
        ' Confirmed substitutes come first, then newest first. A missing date counts as
        ' Date.MinValue and sorts last.
        Return lista.OrderByDescending(Function(c) c.Relacionado).ThenByDescending(Function(c) c.Fecha.GetValueOrDefault()).ToList()
    End Function

    ''' <summary>
    ''' El XML del CFDI sustituto trae los CFDI que reemplaza en cada nodo
    ''' CfdiRelacionados (TipoRelacion 04 = sustitucion). Se busca el NODO de
    ''' relacion por su tipo y alli el UUID del CFDI cancelado (puede haber
    ''' varios, uno por CFDI que sustituye).
    ''' </summary>
    Friend Function RelacionaA(xml As String, uuid As String) As Boolean
        If String.IsNullOrEmpty(xml) OrElse String.IsNullOrEmpty(uuid) Then Return False
        Dim uuidSinGuiones As String = Regex.Replace(uuid, "-", "")
        ' The namespace prefix is optional and the body is matched lazily across lines, so each
        ' CfdiRelacionados node is checked on its own.
        For Each nodo As Match In Regex.Matches(xml, "<(?:\w+:)?CfdiRelacionados\b([^>]*)>(.*?)</(?:\w+:)?CfdiRelacionados>", RegexOptions.Singleline)
            Dim tipo As Match = Regex.Match(nodo.Groups(1).Value, "TipoRelacion\s*=\s*""([^""]*)""")
            ' Only TipoRelacion exactly "04" counts. Relations of any other type that list the
            ' same UUID are ignored.
            If tipo.Success AndAlso tipo.Groups(1).Value = "04" Then
                For Each relacion As Match In Regex.Matches(nodo.Groups(2).Value, "UUID\s*=\s*""([^""]*)""")
                    ' UUIDs are compared without hyphens and ignoring case. Only double-quoted
                    ' attributes are recognized.
                    If String.Equals(Regex.Replace(relacion.Groups(1).Value, "-", ""), uuidSinGuiones, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            End If
        Next
        Return False
    End Function

    Friend Function AtributoXml(xml As String, nodo As String, atributo As String) As String
        If String.IsNullOrEmpty(xml) Then Return ""
        ' The node and attribute names are inserted into the pattern as given, so callers pass
        ' plain names. The first node found wins, and "" is returned when it is absent.
        Dim coincidencia As Match = Regex.Match(xml, "<(?:\w+:)?" & nodo & "\b[^>]*\b" & atributo & "\s*=\s*""([^""]*)""")
        Return If(coincidencia.Success, coincidencia.Groups(1).Value, "")
    End Function

    ''' <summary>
    ''' Cancela ante el SAT con el motivo (y sustituto en 01) que se pasa.
    ''' Cancela por el camino de cada tipo de documento via su servicio y
    ''' guarda el resultado en el historial.
    ''' </summary>
    Public Function Cancelar(tipo As String, id As Long, motivo As String, uuidSustitucion As String, usuarioId As Integer, empresaId As Integer) As ResultadoCancelacionFiscalDTO
        Dim t As String = Normalizar(tipo)
        Dim resultado As New ResultadoCancelacionFiscalDTO()

        motivo = (If(motivo, "")).Trim()
        uuidSustitucion = (If(uuidSustitucion, "")).Trim().ToUpperInvariant()
        ' The motive must be exactly one of the four codes after trimming, so "1" or "1 " is
        ' rejected.
        If Not MotivosSat.Any(Function(m) m(0) = motivo) Then
            Throw New InvalidOperationException("Motivo de cancelacion invalido (01, 02, 03 o 04).")
        End If

        Dim original As FichaCancelacionDTO = Ficha(t, id)
        ' A pending cancellation passes even when Cancelable is false, for example when the
        ' Facturama id is missing. The pending refresh does not need that id on the sale path.
        If Not original.Cancelable AndAlso Not original.Pendiente Then
            Throw New InvalidOperationException(original.NoCancelable)
        End If
        ' Si el SAT dejo la cancelacion pendiente, su respuesta manda: el motivo y
        ' el sustituto quedaron amarrados en el evento original y no hay otro
        ' sustituto que verificar.
        If original.Pendiente AndAlso original.MotivoPendiente <> "" Then
            motivo = original.MotivoPendiente
            uuidSustitucion = original.UuidSustitucionPendiente.ToUpperInvariant()
        End If

        Dim sust As SustitutoCancelacionDTO
        ' With a pending cancellation, the substitute checked on the first request is reused and
        ' not verified again.
        If motivo = "01" Then
            If uuidSustitucion = "" Then Throw New InvalidOperationException("El motivo 01 exige el UUID del CFDI que sustituye a este.")
            ' Con pendiente el sustituto ya se verifico en la primera pasada: no
            ' hay uno nuevo que revisar.
            If Not original.Pendiente Then
                sust = VerificarSustituto(t, id, uuidSustitucion)
                If Not sust.Valido Then Throw New InvalidOperationException("El sustituto no pasa la revision: " & String.Join(" ", sust.Problemas))
            End If
        Else
            ' For motives other than 01 the replacement is cleared, so it is neither sent nor
            ' recorded.
            uuidSustitucion = ""
        End If

        ' Cada base timbra por su camino y cancela por el suyo; si ya quedo
        ' pendiente, solo verifica con el SAT, sin cancelar de nuevo.
        If t = TipoVenta Then
            If original.Pendiente Then
                Dim verifica As FacturacionElectronicaPos.ResultadoTimbradoDTO = FacturacionElectronicaPos.VerificarEstatusCancelacion(id)
                If Not verifica.Exitoso Then
                    Throw New InvalidOperationException(If(verifica.MensajeError, "No se pudo consultar al SAT."))
                End If
                ' For the sale path the SAT status comes back in MensajeError. "active" means the
                ' receiver rejected it, "canceled" means it is final, and anything else stays
                ' pending.
                If verifica.MensajeError = "active" Then
                    ' El receptor la rechazo: el SAT volvio a dar por vigente el
                    ' CFDI. La venta sigue timbrada; se registra el rechazo en el
                    ' historial -- si se vuelve a pedir, va a una nueva fila.
                    resultado.Exitoso = True
                    resultado.Estatus = "TIMBRADO"
                    resultado.Mensaje = "El receptor RECHAZÓ la cancelación: el CFDI sigue vigente. Si de todos modos hay que cancelarlo, habla con el cliente y vuelve a pedirla."
                    ' The rejection is written as its own RECHAZADA row and the method returns
                    ' before any liberation. A later request adds a new row rather than updating
                    ' this one.
                    Registrar(t, id, original, motivo, uuidSustitucion, "RECHAZADA", False, "", usuarioId)
                    Return resultado
                End If
                resultado.Estatus = If(verifica.MensajeError = "canceled", "CANCELADO", "CANCELACION_PENDIENTE")
            Else
                ' Nothing is passed when there is no replacement. A successful call reports
                ' "pending" in MensajeError; anything else successful counts as final.
                Dim venta As FacturacionElectronicaPos.ResultadoTimbradoDTO = FacturacionElectronicaPos.CancelarCfdi(id, motivo, usuarioId, If(uuidSustitucion = "", Nothing, uuidSustitucion))
                If Not venta.Exitoso Then Throw New InvalidOperationException(If(venta.MensajeError, "Facturama no cancelo."))
                resultado.Estatus = If(venta.MensajeError = "pending", "CANCELACION_PENDIENTE", "CANCELADO")
            End If
        ElseIf t = TipoCartaPorte Then
            ' CancelarSat cancela por el camino de la carta porte (respeta la
            ' sustitucion y lo pendiente).
            Dim carta As CartaPorteDTO = CartaPortePos.CancelarSat(id, motivo, uuidSustitucion, "", usuarioId, empresaId)
            ' Only CANCELADA is mapped; any other carta porte status passes through unchanged.
            ' Anything other than CANCELADO skips liberation and gets the pending message below.
            resultado.Estatus = If(carta.Estatus = "CANCELADA", "CANCELADO", carta.Estatus)
        Else
            resultado.Estatus = CancelarTimbreNomina(id, motivo, uuidSustitucion, usuarioId)
        End If

        ' Every failure above throws, so reaching this line means the PAC accepted the request.
        resultado.Exitoso = True
        ' Que cancelar libero (e informar de inmediato, no solo por bitacora), y
        ' la cancelacion automatica de lo que iba colgado del documento.
        Dim liberados As String = ""
        ' Liberation runs only on a final CANCELADO. A pending cancellation frees nothing until a
        ' later refresh returns "canceled".
        If resultado.Estatus = "CANCELADO" Then
            Dim libero As SolturaDTO = AlQuedarCancelado(t, id, motivo, usuarioId)
            resultado.DocumentoCancelado = libero.DocumentoCancelado
            resultado.Liberados = libero.Liberados
            liberados = String.Join(", ", libero.Liberados)
            If libero.Mensaje <> "" Then resultado.Mensaje = libero.Mensaje
        End If
        ' Libero.Mensaje, set when the document could not be cancelled, replaces the generic
        ' success text.
        If resultado.Mensaje = "" Then
            resultado.Mensaje = If(resultado.Estatus = "CANCELADO",
                original.Clase & " " & original.Folio & " cancelada ante el SAT (motivo " & motivo & ")." & If(resultado.Liberados.Count > 0, " Quedó libre: " & liberados & ".", ""),
                "El SAT dejó la cancelación PENDIENTE: el receptor tiene 72 horas para aceptarla. Se vuelve a revisar desde la misma ventana; lo ligado se libera cuando quede cancelada.")
        End If
        ' Registrar swallows its own failures, so a history error never undoes or hides a
        ' completed SAT cancellation.
        Registrar(t, id, original, motivo, uuidSustitucion, resultado.Estatus, resultado.DocumentoCancelado, liberados, usuarioId)
        Return resultado
    End Function

    ''' <summary>
    ''' Resultado del "Al quedar cancelado": lo que libero -el documento quedo
    ''' cancelado y lo tomado quedo suelto- y, si no se pudo hacer, el mensaje que
    ''' acompania al exito de la cancelacion (el CFDI SI se cancelo ante el SAT).
    ''' </summary>
    Public Class SolturaDTO
        Public Property DocumentoCancelado As Boolean
        Public Property Liberados As New List(Of String)()
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>
    ''' Cuando el SAT deja firme la cancelacion de una venta (motivo distinto de
    ''' 01), se cancela tambien el documento para que lo que tomo quede libre.
    ''' </summary>
    Public Function AlQuedarCancelado(tipo As String, id As Long, motivo As String, usuarioId As Integer) As SolturaDTO
        Dim resultado As New SolturaDTO()
        ' This is a no-op for carta porte, payroll and motive 01, which returns with
        ' DocumentoCancelado False.
        If Normalizar(tipo) <> TipoVenta OrElse motivo = "01" Then Return resultado
        Dim original As FichaCancelacionDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEnEsquema(cn)
            ' The ficha is re-read after the SAT cancellation, so a sale already CANCELADO has
            ' CancelaDocumento False and nothing is touched twice.
            original = FichaVenta(cn, id)
        End Using
        If Not original.CancelaDocumento Then Return resultado
        Try
            DocumentosPos.CancelarVenta(id, usuarioId, "Su CFDI se cancelo ante el SAT (motivo " & motivo & "): se cancela para liberar lo que tomo", Nothing, Nothing, False, True)
            resultado.DocumentoCancelado = True
            ' The filter relies on the wording of each Efecto set in FichaVenta: "se libera" also
            ' matches the tickets' "se liberan", so both origin documents and global tickets are
            ' reported. Changing those texts changes what is listed as freed.
            resultado.Liberados = original.Ligados.Where(Function(l) l.Efecto.StartsWith("se libera")).Select(Function(l) l.Que & " " & l.Folio).ToList()
            Bitacora.RegistrarBitacora("CANCELAR_CFDI_LIBERA", "ven_documentos", id, "Documento " & original.Folio & " cancelado con su CFDI; libres: " & String.Join(", ", resultado.Liberados))
        Catch exError As Exception
            resultado.Mensaje = original.Clase & " " & original.Folio & ": el CFDI SÍ quedó cancelado ante el SAT, pero el documento no se pudo cancelar (" & exError.Message & "). Lo ligado sigue tomado: cancela el documento en Ventas para liberarlo."
            Bitacora.RegistrarBitacora("CANCELAR_CFDI_LIBERA_FALLO", "ven_documentos", id, exError.Message)
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Registro del intento: cada cancelacion es un rastro aparte (una
    ''' rechazada y la que se vuelve a pedir no pisan al rastro anterior).
    ''' Si falla el registro, solo va a la bitacora: la cancelacion ante el SAT
    ''' ya esta hecha.
    ''' </summary>
    Private Sub Registrar(tipo As String, id As Long, f As FichaCancelacionDTO, motivo As String, uuidSust As String, estatus As String, docCancelado As Boolean, liberado As String, usuarioId As Integer)
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                AsegurarEnEsquema(cn)
                Using comando As New NpgsqlCommand("INSERT INTO fis_cancelaciones (tipo, referencia_id, clase, folio, receptor, receptor_rfc, total, uuid, motivo, uuid_sustitucion, estatus, documento_cancelado, liberado, usuario_id) VALUES (@t,@id,@c,@f,@r,@rfc,@tot,@u,@m,@s,@e,@dc,@l,@usr)", cn)
                    comando.Parameters.AddWithValue("@t", tipo)
                    comando.Parameters.AddWithValue("@id", id)
                    ' Clase, folio, receptor and RFC are cut to their varchar widths (60, 60, 300,
                    ' 20) so a long value does not abort the insert.
                    comando.Parameters.AddWithValue("@c", Left(f.Clase, 60))
                    comando.Parameters.AddWithValue("@f", Left(f.Folio, 60))
                    comando.Parameters.AddWithValue("@r", Left(f.Receptor, 300))
                    comando.Parameters.AddWithValue("@rfc", Left(f.ReceptorRfc, 20))
                    comando.Parameters.AddWithValue("@tot", f.Total)
                    comando.Parameters.AddWithValue("@u", f.Uuid)
                    comando.Parameters.AddWithValue("@m", motivo)
                    ' An empty replacement is stored as NULL, and the queries read it back through
                    ' COALESCE as "".
                    comando.Parameters.AddWithValue("@s", If(uuidSust <> "", CObj(uuidSust), DBNull.Value))
                    comando.Parameters.AddWithValue("@e", estatus)
                    comando.Parameters.AddWithValue("@dc", docCancelado)
                    comando.Parameters.AddWithValue("@l", liberado)
                    ' User ids of zero or less are stored as NULL, and the history then shows an
                    ' empty user.
                    comando.Parameters.AddWithValue("@usr", If(usuarioId > 0, CObj(usuarioId), DBNull.Value))
                    comando.ExecuteNonQuery()
                End Using
            End Using
        Catch exError As Exception
            Bitacora.RegistrarBitacora("CANCELAR_CFDI_HISTORIAL_FALLO", tipo, id, exError.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Cancela el recibo de nomina directamente con Facturama y deja el estado
    ''' resultante (CANCELADO o CANCELACION_PENDIENTE) en
    ''' nom_fiscal_timbres.estado. Regresa el estado resultante.
    ''' </summary>
    Private Function CancelarTimbreNomina(timbreId As Long, motivo As String, uuidSustitucion As String, usuarioId As Integer) As String
        Dim facturamaId As String = ""
        Dim uuidTimbre As String = ""
        Dim usuario As String = ""
        Dim contrasena As String = ""
        Dim sandbox As Boolean = True
        Dim estadoInterno As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEnEsquema(cn)
            Dim transaccion As NpgsqlTransaction = cn.BeginTransaction()
            ' With no nom_fiscal_config row, the LEFT JOIN yields empty credentials and sandbox
            ' TRUE, which sends this to the fallback below.
            Using comando As New NpgsqlCommand("SELECT COALESCE(t.facturama_id,''), COALESCE(t.uuid,''), COALESCE(c.facturama_usuario,''), COALESCE(c.facturama_password,''), COALESCE(c.facturama_sandbox,TRUE), COALESCE(t.estado,'') FROM nom_fiscal_timbres t LEFT JOIN nom_fiscal_config c ON c.id=t.config_id WHERE t.id=@id FOR UPDATE OF t", cn)
                comando.Parameters.AddWithValue("@id", timbreId)
                Using lector = comando.ExecuteReader()
                    If Not lector.Read() Then Throw New InvalidOperationException("No existe el recibo de nomina " & timbreId & ".")
                    facturamaId = lector.GetString(0)
                    uuidTimbre = lector.GetString(1)
                    usuario = lector.GetString(2)
                    contrasena = lector.GetString(3)
                    sandbox = lector.GetBoolean(4)
                    If lector.GetString(5) = "CANCELADO" Then Throw New InvalidOperationException("Este recibo ya esta cancelado ante el SAT.")
                End Using
            End Using
            ' The fallback replaces both user and password, even when only one was missing. The
            ' company's api_key is sent as the password, and any mode other than PRODUCCION means
            ' sandbox.
            If usuario = "" OrElse contrasena = "" Then
                ' Sin credenciales propias del emisor de nomina se usan las de
                ' Sistema > Configuracion de empresa.
                Using comando As New NpgsqlCommand("SELECT COALESCE(facturama_usuario,''), COALESCE(facturama_api_key,''), COALESCE(facturama_modo,'SANDBOX') FROM sis_empresa_configuracion WHERE id=1", cn)
                    Using lector = comando.ExecuteReader()
                        If lector.Read() Then
                            usuario = lector.GetString(0) : contrasena = lector.GetString(1) : sandbox = Not lector.GetString(2).Equals("PRODUCCION", StringComparison.OrdinalIgnoreCase)
                        End If
                    End Using
                End Using
            End If
            If facturamaId = "" Then Throw New InvalidOperationException("Este recibo no tiene el identificador interno de Facturama: no se puede cancelar desde aqui.")
            If usuario = "" OrElse contrasena = "" Then Throw New InvalidOperationException("No hay credenciales del PAC (Sistema > Configuracion de empresa > Facturacion electronica, o el emisor de nomina).")

            Dim estatusFacturama As String
            Using cliente As New HttpClient()
                cliente.BaseAddress = New Uri(FacturacionElectronicaPos.ObtenerBaseUrl(If(sandbox, "SANDBOX", "PRODUCCION")))
                cliente.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(usuario & ":" & contrasena)))
                ' The Facturama id is escaped, while the motive is one of the four validated codes.
                ' uuidReplacement is added only for motive 01.
                Dim pedido As String = "/api-lite/cfdis/" & Uri.EscapeDataString(facturamaId) & "?motive=" & motivo
                If uuidSustitucion <> "" Then pedido &= "&uuidReplacement=" & Uri.EscapeDataString(uuidSustitucion)
                Dim msg = New HttpRequestMessage(HttpMethod.Delete, pedido)
                Dim respuesta As HttpResponseMessage = cliente.SendAsync(msg).GetAwaiter().GetResult()
                Dim contenido As String = respuesta.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                ' On a non-success status, the response body goes to the bitacora and the method
                ' throws before the database is updated. The receipt keeps its previous estado.
                If Not respuesta.IsSuccessStatusCode Then
                    Bitacora.RegistrarBitacora("CANCELAR_CFDI_FALLO", "nom_fiscal_timbres", timbreId, "UUID " & uuidTimbre & " motivo " & motivo & ": " & contenido)
                    Throw New InvalidOperationException("Facturama rechazo la cancelacion (" & CInt(respuesta.StatusCode) & "): " & contenido)
                End If
                ' JsonDocument.Parse throws on a success body that is not JSON. In that case Facturama
                ' may have cancelled, but nom_fiscal_timbres is left unchanged.
                Using respuestaJson As JsonDocument = JsonDocument.Parse(contenido)
                    Dim st As JsonElement
                    ' When the response has no Status, the value is "" and the receipt is stored as
                    ' CANCELADO. Only "active" (exact case) aborts, and only "pending" (any case)
                    ' leaves it pending.
                    estatusFacturama = If(respuestaJson.RootElement.TryGetProperty("Status", st), st.GetString(), "")
                End Using
            End Using
            If estatusFacturama = "active" Then Throw New InvalidOperationException("Facturama no pudo cancelar el CFDI (sigue vigente).")
            estadoInterno = If(String.Equals(estatusFacturama, "pending", StringComparison.OrdinalIgnoreCase), "CANCELACION_PENDIENTE", "CANCELADO")
            ' error_detalle keeps the motive and replacement as text, alongside the
            ' fis_cancelaciones row.
            Using comando As New NpgsqlCommand("UPDATE nom_fiscal_timbres SET estado=@e, error_detalle=@m, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                comando.Parameters.AddWithValue("@e", estadoInterno)
                comando.Parameters.AddWithValue("@m", "Cancelado ante el SAT, motivo " & motivo & If(uuidSustitucion <> "", " (lo sustituye " & uuidSustitucion & ")", "") &
                    If(estadoInterno = "CANCELACION_PENDIENTE", " -- pendiente de que el receptor la acepte", ""))
                comando.Parameters.AddWithValue("@id", timbreId)
                comando.ExecuteNonQuery()
            End Using
            transaccion.Commit()
        End Using
        Bitacora.RegistrarBitacora("CANCELAR_CFDI", "nom_fiscal_timbres", timbreId, "Recibo UUID " & uuidTimbre & " motivo " & motivo & " -> " & estadoInterno & " (usuario " & usuarioId & ")")
        Return estadoInterno
    End Function

    ''' <summary>Historial de cancelaciones ante el SAT (son varias por CFDI: la que se rechaza y la que la acepta el receptor).</summary>
    Public Function Historial(desde As Date, hasta As Date, tipo As String, texto As String) As DataTable
        Dim sql As String = "SELECT x.id, x.fecha, CASE x.tipo WHEN 'VENTA' THEN 'Venta' WHEN 'CARTA_PORTE' THEN 'Carta porte' ELSE 'Nomina' END AS tipo, x.clase, x.folio, x.receptor, x.receptor_rfc, x.total, x.uuid, " &
            "x.motivo || ' ' || CASE x.motivo WHEN '01' THEN 'Con relacion (sustituido)' WHEN '02' THEN 'Errores sin relacion' WHEN '03' THEN 'No se llevo a cabo' WHEN '04' THEN 'Nominativa en global' ELSE '' END AS motivo, " &
            "COALESCE(x.uuid_sustitucion,'') AS sustituido_por, x.estatus, CASE WHEN x.documento_cancelado THEN 'Si' ELSE '' END AS documento_cancelado, x.liberado, COALESCE(u.usuario::text,'') AS usuario, x.tipo AS tipo_codigo, x.referencia_id " &
            "FROM fis_cancelaciones x LEFT JOIN sis_usuarios u ON u.id=x.usuario_id " &
            "WHERE x.fecha >= @d AND x.fecha < (@h + INTERVAL '1 day')"
        Dim codigoTipo As String = (If(tipo, "")).Trim().ToUpperInvariant()
        ' The type filter is trimmed and uppercased, and an empty value returns all three types.
        If codigoTipo <> "" Then sql &= " AND x.tipo=@t"
        If Not String.IsNullOrWhiteSpace(texto) Then sql &= " AND (x.folio ILIKE @q OR x.receptor ILIKE @q OR x.receptor_rfc ILIKE @q OR x.uuid ILIKE @q OR COALESCE(x.uuid_sustitucion,'') ILIKE @q)"
        sql &= " ORDER BY x.fecha DESC, x.id DESC"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEnEsquema(cn)
            Using comando As New NpgsqlCommand(sql, cn)
                comando.Parameters.AddWithValue("@d", desde.Date)
                comando.Parameters.AddWithValue("@h", hasta.Date)
                If codigoTipo <> "" Then comando.Parameters.AddWithValue("@t", codigoTipo)
                ' The text is wrapped in % for ILIKE, so a % or _ typed by the user also acts as a
                ' wildcard.
                If Not String.IsNullOrWhiteSpace(texto) Then comando.Parameters.AddWithValue("@q", "%" & texto.Trim() & "%")
                Dim tabla As New DataTable()
                Using adaptador As New NpgsqlDataAdapter(comando)
                    adaptador.Fill(tabla)
                End Using
                Return tabla
            End Using
        End Using
    End Function

    Private Function Escalar(cn As NpgsqlConnection, sql As String, id As Long) As Object
        Using comando As New NpgsqlCommand(sql, cn)
            comando.Parameters.AddWithValue("@id", id)
            Try
                Dim valor = comando.ExecuteScalar()
                ' NULL and a missing table both come back as 0, so counts over absent modules read
                ' as nothing linked.
                Return If(valor Is Nothing OrElse IsDBNull(valor), CObj(0), valor)
            Catch exError As PostgresException When exError.SqlState = "42P01"
                Return 0
            End Try
        End Using
    End Function

End Module
