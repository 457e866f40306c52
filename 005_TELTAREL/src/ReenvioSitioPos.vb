' Makes a company schema that another server owns refuse local writes, and carries user requests
' to that owner through the sync outbox. DuenoDeLaReplica and DuenoDeLaSesion find the owning
' site, and AsegurarGuarda installs PL/pgSQL triggers whose errors carry the Marca text that
' EsChoqueConGuarda recognises. ReenviarAsync queues a serialized request in sync_push_pendientes
' under tipo PETICION, wakes the site, and polls the row until a response is written to its
' respuesta column, as GuardarRespuestas does. EjecutarPeticion receives such a payload, seeds the
' authorization tokens it carries, and replays it against the local API with the secret that
' CoincideSecreto checks.
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' La capa de producto de la replica remota: descubrir si la empresa que el
''' usuario tiene abierta la opera otro servidor, y si es asi guardar en el triggers que
''' rechacen cualquier intento de escritura local y reenviar peticiones al servidor dueño
''' autenticadas con la llave del enlace. Reusa, no reinventa: el canal saliente fiable es
''' el outbox de sync_push_pendientes existente y la recepcion es un filtro en el
''' middleware de SincronizacionPos.
''' </summary>
Public Module ReenvioSitioPos

    ''' <summary>
    ''' Value of the tipo column for forwarded requests in sync_push_pendientes; GuardarRespuestas
    ''' only updates rows of this tipo.
    ''' </summary>
    Public Const TipoPeticion As String = "PETICION"
    Public Const VersionMinimaSitio As String = "3.717"
    ''' <summary>
    ''' Text that all three trigger functions put at the start of their exception message, so
    ''' EsChoqueConGuarda can tell a guard rejection from any other database error.
    ''' </summary>
    Public Const Marca As String = "TELTAREL_REPLICA_REMOTA"

    ''' <summary>
    ''' Header carrying the base64 secret, which CoincideSecreto compares against _secreto;
    ''' EjecutarPeticion sends it together with the user id and the URI-escaped login.
    ''' </summary>
    Public Const EncabezadoReenvio As String = "X-TELTAREL-Reenvio"
    Public Const EncabezadoUsuario As String = "X-TELTAREL-Reenvio-Usuario"
    Public Const EncabezadoLogin As String = "X-TELTAREL-Reenvio-Login"
    Public Const EncabezadoReenviada As String = "X-TELTAREL-Reenviada"

    ''' <summary>
    ''' Also written literally in the CREATE TRIGGER statement in AsegurarGuarda, so both must
    ''' change together or old triggers will no longer be found and dropped.
    ''' </summary>
    Public Const TriggerGuarda As String = "tr_zz_replica_remota"
    ''' <summary>
    ''' Tables exempt from the insert guard only. The change guard still applies by prefix, so
    ''' nom_empleados accepts local inserts but its UPDATE and DELETE are checked.
    ''' </summary>
    Private ReadOnly SinGuarda() As String = {"cat_clientes", "cat_proveedores", "nom_empleados",
                                              "sis_autorizaciones", "sis_bitacora_sistema"}

    Public Class SitioDuenoEmpresa
        Public Property Id As Integer
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
    End Class

    ''' <summary>
    ''' Keyed by the effective schema; holds the owner found, or Nothing, with an expiry one minute
    ''' after the lookup.
    ''' </summary>
    Private ReadOnly _cache As New System.Collections.Concurrent.ConcurrentDictionary(Of String, (SitioDuenoEmpresa, DateTime))
    ''' <summary>
    ''' Returns a remote site only when the local site is central, at least one branch exists, every
    ''' branch is assigned to some non-local site, and exactly one distinct non-local site holds
    ''' assignments. Example: branches 1 and 2 both assigned to remote site 5 gives site 5; if
    ''' branch 2 had no assignment, or went to site 6, no row is returned.
    ''' </summary>
    Private Const SqlDueno As String =
        "
SELECT s.id, s.codigo::text, COALESCE(NULLIF(s.nombre,''), s.codigo::text)
  FROM sync_sitios s
 WHERE NOT s.es_local
   AND EXISTS (SELECT 1 FROM sync_sitios l WHERE l.es_local AND l.es_central)
   AND EXISTS (SELECT 1 FROM sis_sucursales)
   AND NOT EXISTS (SELECT 1 FROM sis_sucursales su
                    WHERE NOT EXISTS (SELECT 1 FROM sync_sitio_sucursales ss JOIN sync_sitios r ON r.id = ss.sitio_id AND NOT r.es_local
                                       WHERE ss.sucursal_id = su.id))
   AND (SELECT COUNT(DISTINCT ss.sitio_id) FROM sync_sitio_sucursales ss JOIN sync_sitios r ON r.id = ss.sitio_id AND NOT r.es_local) = 1
   AND EXISTS (SELECT 1 FROM sync_sitio_sucursales ss WHERE ss.sitio_id = s.id)
 LIMIT 1"

    Public Function DuenoDeLaReplica(cn As NpgsqlConnection) As SitioDuenoEmpresa
        ' Schemas without the sync tables have no owner, so the query is not run against tables
        ' that are not there.
        If Not ExisteTabla(cn, "sync_sitio_sucursales") OrElse Not ExisteTabla(cn, "sync_sitios") Then Return Nothing
        Using cm As New NpgsqlCommand(SqlDueno, cn)
            Using r = cm.ExecuteReader()
                If Not r.Read() Then Return Nothing
                Return New SitioDuenoEmpresa With {.Id = r.GetInt32(0), .Codigo = r.GetString(1), .Nombre = r.GetString(2)}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the owner of the current session's schema through a one-minute cache, so frequent
    ''' checks do not open a connection each time.
    ''' </summary>
    Public Function DuenoDeLaSesion() As SitioDuenoEmpresa
        Dim clave = If(Conexion.EsquemaEfectivo, "")
        Dim en As (d As SitioDuenoEmpresa, hasta As DateTime)
        en = Nothing
        ' The expiry is compared with the local clock; expired entries are simply overwritten
        ' below.
        If _cache.TryGetValue(clave, en) AndAlso en.hasta > DateTime.Now Then Return en.d
        Dim d As SitioDuenoEmpresa = Nothing
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                d = DuenoDeLaReplica(cn)
            End Using
        Catch
            d = Nothing
        End Try
        _cache(clave) = (d, DateTime.Now.AddMinutes(1))
        Return d
    End Function

    ''' <summary>
    ''' Installs or removes the guard triggers in the current schema according to DuenoDeLaReplica,
    ''' and returns the number of tables given an insert guard or the always-owner guard;
    ''' change-guard triggers are not counted.
    ''' </summary>
    Public Function AsegurarGuarda(cn As NpgsqlConnection) As Integer
        If ExisteTabla(cn, "sync_push_pendientes") Then
            ' Adds the column where ReenviarAsync and GuardarRespuestas keep the forwarded
            ' response.
            EjecutarSql(cn, "ALTER TABLE sync_push_pendientes ADD COLUMN IF NOT EXISTS respuesta text")
        End If
        Dim existentes As New List(Of (trigger As String, tabla As String))
        ' Lists the guard triggers already present in the current schema only, so tables in other
        ' schemas on the same connection are left untouched.
        Using cm As New NpgsqlCommand("SELECT t.tgname, c.relname FROM pg_trigger t JOIN pg_class c ON c.oid = t.tgrelid
              WHERE NOT t.tgisinternal AND t.tgname IN (@n, @c, @s) AND c.relnamespace = to_regnamespace(current_schema())", cn)
            cm.Parameters.AddWithValue("@n", TriggerGuarda)
            cm.Parameters.AddWithValue("@c", TriggerGuardaCambio)
            cm.Parameters.AddWithValue("@s", TriggerSiempreSitio)
            Using r = cm.ExecuteReader()
                While r.Read()
                    existentes.Add((r.GetString(0), r.GetString(1)))
                End While
            End Using
        End Using
        Dim dueno = DuenoDeLaReplica(cn)
        ' With no owner the schema is writable again: every guard trigger found is dropped and the
        ' result is 0.
        If dueno Is Nothing Then
            For Each e In existentes
                EjecutarSql(cn, "DROP TRIGGER IF EXISTS " & e.trigger & " ON " & Q(e.tabla))
            Next
            Return 0
        End If

        Dim idDuenoLocal As Long = 0
        Using cm As New NpgsqlCommand("SELECT COALESCE(bloque_id,0) FROM sync_sitios WHERE es_local LIMIT 1", cn)
            idDuenoLocal = Convert.ToInt64(cm.ExecuteScalar())
        End Using
        ' Ids in [bloque_id times TamanoBloque, the next multiple) are the ones this server
        ' generates. Example: with block size B and bloque_id 3 the range is [3B, 4B).
        Dim idDuenoMinimo As Long = TamanoBloque * idDuenoLocal
        Dim idDuenoMaximo As Long = idDuenoMinimo + TamanoBloque
        ' Insert guard: rejects a new row whose id falls inside this server's own block, meaning
        ' it was created locally; a null id, or one that cannot be read as bigint, passes.
        EjecutarSql(cn, "CREATE OR REPLACE FUNCTION teltarel_replica_remota() RETURNS trigger LANGUAGE plpgsql AS $f$
DECLARE v_id bigint;
BEGIN
  BEGIN
    v_id := NULLIF(to_jsonb(NEW)->>'id','')::bigint;
  EXCEPTION WHEN others THEN
    RETURN NEW;
  END;
  IF v_id IS NOT NULL AND v_id >= TG_ARGV[0]::bigint AND v_id < TG_ARGV[1]::bigint THEN
    RAISE EXCEPTION 'TELTAREL_REPLICA_REMOTA Esta empresa opera en el servidor %: lo que se capture aqui se ejecuta alla.', TG_ARGV[2]
      USING ERRCODE = 'P0001';
  END IF;
  RETURN NEW;
END $f$")
        ' Change guard: rows whose OLD id lies inside this server's block may still be changed or
        ' deleted, and every other row is rejected. Writes made while teltarel.sync_aterrizando is
        ' 'on' in the session always pass. The second argument of current_setting makes a missing
        ' setting read as NULL instead of raising. An UPDATE that changes nothing also passes.
        EjecutarSql(cn, "CREATE OR REPLACE FUNCTION teltarel_replica_remota_cambio() RETURNS trigger LANGUAGE plpgsql AS $f$
DECLARE v_id bigint;
BEGIN
  IF COALESCE(current_setting('teltarel.sync_aterrizando', true), '') = 'on' THEN
    IF TG_OP = 'DELETE' THEN RETURN OLD; END IF;
    RETURN NEW;
  END IF;
  IF TG_OP = 'UPDATE' AND NEW IS NOT DISTINCT FROM OLD THEN RETURN NEW; END IF;
  BEGIN
    v_id := NULLIF(to_jsonb(OLD)->>'id','')::bigint;
  EXCEPTION WHEN others THEN
    v_id := NULL;
  END;
  IF v_id IS NOT NULL AND (v_id < TG_ARGV[0]::bigint OR v_id >= TG_ARGV[1]::bigint) THEN
    RAISE EXCEPTION 'TELTAREL_REPLICA_REMOTA Esta empresa opera en el servidor %: lo que se cambie aqui se ejecuta alla.', TG_ARGV[2]
      USING ERRCODE = 'P0001';
  END IF;
  IF TG_OP = 'DELETE' THEN RETURN OLD; END IF;
  RETURN NEW;
END $f$")
        ' The three trigger arguments TG_ARGV[0..2] as SQL literals. Single quotes are removed
        ' from the site name so it cannot end the literal, e.g. Sur'Norte becomes SurNorte.
        Dim rangeDuenoLocal As String =
            "'" & idDuenoMinimo & "','" & idDuenoMaximo & "','" & dueno.Nombre.Replace("'", "") & "'"
        Dim cubiertas = 0
        For Each tabla In SincronizacionPos.TablasHechos
            ' Both guard functions read the row's id, so tables without an id column get no
            ' triggers.
            If Not TieneColumnaId(cn, tabla) Then Continue For
            If Not SinGuarda.Contains(tabla, StringComparer.OrdinalIgnoreCase) Then
                ' CREATE OR REPLACE TRIGGER refreshes the arguments on every run, so a changed
                ' block or site name takes effect without dropping first.
                EjecutarSql(cn, "CREATE OR REPLACE TRIGGER tr_zz_replica_remota BEFORE INSERT ON " & Q(tabla) &
                                " FOR EACH ROW EXECUTE FUNCTION teltarel_replica_remota(" & rangeDuenoLocal & ")")
                cubiertas += 1
            End If
            If GuardaDeCambios(tabla) Then
                EjecutarSql(cn, "CREATE OR REPLACE TRIGGER tr_zz_replica_remota_cambio BEFORE UPDATE OR DELETE ON " & Q(tabla) &
                                " FOR EACH ROW EXECUTE FUNCTION teltarel_replica_remota_cambio(" & rangeDuenoLocal & ")")
            End If
        Next
        ' Always-owner guard: with no id check, every local insert, update or delete is rejected
        ' unless the session is landing synced data.
        EjecutarSql(cn, "CREATE OR REPLACE FUNCTION teltarel_replica_siempre_sitio() RETURNS trigger LANGUAGE plpgsql AS $f$
BEGIN
  IF COALESCE(current_setting('teltarel.sync_aterrizando', true), '') = 'on' THEN
    IF TG_OP = 'DELETE' THEN RETURN OLD; END IF;
    RETURN NEW;
  END IF;
  RAISE EXCEPTION 'TELTAREL_REPLICA_REMOTA Esta empresa opera en el servidor %: lo que se capture aqui se ejecuta alla.', TG_ARGV[0]
    USING ERRCODE = 'P0001';
END $f$")
        For Each tabla In TablasSiempreSitio
            If Not ExisteTabla(cn, tabla) Then Continue For
            ' The site name is the only argument here and is read as TG_ARGV[0].
            EjecutarSql(cn, "CREATE OR REPLACE TRIGGER tr_zz_replica_siempre_sitio BEFORE INSERT OR UPDATE OR DELETE ON " & Q(tabla) &
                            " FOR EACH ROW EXECUTE FUNCTION teltarel_replica_siempre_sitio('" & dueno.Nombre.Replace("'", "") & "')")
            cubiertas += 1
        Next
        Return cubiertas
    End Function

    ''' <summary>
    ''' Tables that get the change guard, chosen by case-insensitive prefix: NOM_recibos and
    ''' rh_vacaciones match, cat_clientes does not.
    ''' </summary>
    Public Function GuardaDeCambios(tabla As String) As Boolean
        Return tabla.StartsWith("nom_", StringComparison.OrdinalIgnoreCase) _
            OrElse tabla.StartsWith("chk_", StringComparison.OrdinalIgnoreCase) _
            OrElse tabla.StartsWith("rh_", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Const TriggerGuardaCambio As String = "tr_zz_replica_remota_cambio"

    Public Const TriggerSiempreSitio As String = "tr_zz_replica_siempre_sitio"
    ''' <summary>
    ''' Tables whose every local write is rejected on a replica, not just writes inside the local id
    ''' block.
    ''' </summary>
    Public ReadOnly TablasSiempreSitio() As String = {"sis_claves_autorizacion"}

    ''' <summary>
    ''' Runs AsegurarGuarda for every active company schema and returns a readable summary. Without
    ''' the global registry table it only guards the connection's current schema.
    ''' </summary>
    Public Function AsegurarGuardasDeLaInstalacion() As String
        Dim empresas As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If Not ExisteTablaEn(cn, "global", "sis_instalacion_empresas") Then
                Return "Guarda de replica: " & AsegurarGuarda(cn) & " tablas en el esquema de la instalacion."
            End If
            Using cm As New NpgsqlCommand("SELECT esquema FROM global.sis_instalacion_empresas WHERE activo", cn)
                Using r = cm.ExecuteReader()
                    While r.Read() : empresas.Add(r.GetString(0)) : End While
                End Using
            End Using
        End Using
        Dim defendidas As New List(Of String)
        For Each esq In empresas
            ' Only simple lowercase identifiers are used; others are skipped silently and do not
            ' appear in the summary.
            If Not Regex.IsMatch(esq, "^[a-z_][a-z0-9_]*$") Then Continue For
            Try
                Using cn = Conexion.ObtenerConexion()
                    cn.Open()
                    Using tx = cn.BeginTransaction()
                        ' SET LOCAL lasts until the transaction ends, so current_schema() inside
                        ' AsegurarGuarda resolves to this company and the pooled connection does
                        ' not keep the search_path afterwards.
                        EjecutarSql(cn, "SET LOCAL search_path TO " & Q(esq) & ", global, public")
                        Dim n = AsegurarGuarda(cn)
                        tx.Commit()
                        ' Schemas where no guard was needed (n = 0) are left out of the summary.
                        If n > 0 Then defendidas.Add(esq & ": " & n & " tablas")
                    End Using
                End Using
            Catch ex As Exception
                defendidas.Add(esq & ": no se pudo (" & ex.Message & ")")
            End Try
        Next
        ' Cached owners may be stale after triggers change, so the next DuenoDeLaSesion call
        ' queries again.
        _cache.Clear()
        Return "Guarda de replica: " &
               If(defendidas.Count = 0, "ninguna empresa es replica de otro servidor.", String.Join("; ", defendidas))
    End Function

    Public Function EsChoqueConGuarda(texto As String) As Boolean
        ' True when an error text comes from one of the guard triggers, recognised by the Marca
        ' prefix in their messages.
        Return Not String.IsNullOrEmpty(texto) AndAlso texto.Contains(Marca)
    End Function

    ''' <summary>
    ''' Builds a response with the same shape as a forwarded one: a JSON body {"mensaje": texto},
    ''' UTF-8 encoded and then base64.
    ''' </summary>
    Private Function Mensaje(status As Integer, texto As String) As RespuestaReenviadaDTO
        Return New RespuestaReenviadaDTO With {
            .Status = status, .ContentType = "application/json; charset=utf-8",
            .Cuerpo = Convert.ToBase64String(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(New With {.mensaje = texto})))}
    End Function

    ''' <summary>
    ''' Stores the serialized response for each outbox id. A null response is stored as an empty
    ''' string, which ReenviarAsync reports as 502 with no answer.
    ''' </summary>
    Public Sub GuardarRespuestas(cn As NpgsqlConnection, respuestas As Dictionary(Of Long, String))
        If respuestas Is Nothing OrElse respuestas.Count = 0 Then Return
        For Each par In respuestas
            Using cm As New NpgsqlCommand("UPDATE sync_push_pendientes SET respuesta=@r WHERE id=@i AND tipo=@t", cn)
                cm.Parameters.AddWithValue("@i", par.Key)
                cm.Parameters.AddWithValue("@r", If(par.Value, ""))
                cm.Parameters.AddWithValue("@t", TipoPeticion)
                cm.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Secret for this process, sent in the EncabezadoReenvio header and required back by
    ''' CoincideSecreto.
    ''' </summary>
    Private ReadOnly _secreto() As Byte = Net48Compat.GetBytes(32)

    Public Function CoincideSecreto(presentado As String) As Boolean
        ' Blank or malformed base64 input fails instead of throwing.
        If String.IsNullOrWhiteSpace(presentado) Then Return False
        Dim bytes() As Byte
        Try
            bytes = Convert.FromBase64String(presentado.Trim())
        Catch
            Return False
        End Try
        ' Length is checked first, and the byte comparison is done with FixedTimeEquals.
        Return bytes.Length = _secreto.Length AndAlso Net48Compat.FixedTimeEquals(bytes, _secreto)
    End Function

    Public Property UrlLocal As String = "http://127.0.0.1:5080"

    ''' <summary>
    ''' One shared client; its 160-second timeout bounds each replayed request.
    ''' </summary>
    Private ReadOnly _http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(160)}

    ''' <summary>
    ''' Replays a forwarded request on this server's own API and returns the status, content type
    ''' and base64 body as JSON. Invalid JSON or base64 throws; non-2xx statuses are returned as
    ''' data.
    ''' </summary>
    Public Function EjecutarPeticion(payload As String) As String
        Dim p = JsonSerializer.Deserialize(Of PeticionReenviadaDTO)(payload)
        ' Only routes under /api/ are replayed; anything else throws before any data is written.
        If p Is Nothing OrElse String.IsNullOrWhiteSpace(p.Ruta) OrElse Not p.Ruta.StartsWith("/api/", StringComparison.OrdinalIgnoreCase) Then _
            Throw New InvalidOperationException("Peticion reenviada invalida.")

        ' Tokens are inserted before the request is sent, so the local endpoint can find and
        ' consume them.
        SembrarFichas(p)

        Using req As New HttpRequestMessage(New HttpMethod(p.Metodo), UrlLocal.TrimEnd("/"c) & p.Ruta)
            Dim cuerpo = If(String.IsNullOrEmpty(p.Cuerpo), Array.Empty(Of Byte)(), Convert.FromBase64String(p.Cuerpo))
            ' A body is attached when there is one, or for any method other than GET, even if it
            ' is empty.
            If cuerpo.Length > 0 OrElse Not String.Equals(p.Metodo, "GET", StringComparison.OrdinalIgnoreCase) Then
                req.Content = New ByteArrayContent(cuerpo)
                If Not String.IsNullOrWhiteSpace(p.ContentType) Then
                    req.Content.Headers.TryAddWithoutValidation("Content-Type", p.ContentType)
                End If
            End If
            req.Headers.TryAddWithoutValidation(EncabezadoReenvio, Convert.ToBase64String(_secreto))
            req.Headers.TryAddWithoutValidation(EncabezadoUsuario, p.UsuarioId.ToString())
            req.Headers.TryAddWithoutValidation(EncabezadoLogin, Uri.EscapeDataString(If(p.Login, "")))
            If Not String.IsNullOrWhiteSpace(p.Intento) Then req.Headers.TryAddWithoutValidation("X-TELTAREL-Intento", p.Intento)
            ' Labels the source form (60 characters at most) and origin (30 at most), with "el
            ' central" when no origin is given.
            req.Headers.TryAddWithoutValidation("X-TELTAREL-Formulario", Left(If(p.Formulario, ""), 60) & " (desde " & Left(If(p.Origen, "el central"), 30) & ")")
            Using resp = Net48Compat.Send(_http, req)
                ' The body is read as raw bytes and kept in base64, so binary responses survive
                ' the JSON round trip.
                Dim bytesResp = resp.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
                Dim salida As New RespuestaReenviadaDTO With {
                    .Status = CInt(resp.StatusCode),
                    .ContentType = If(resp.Content.Headers.ContentType?.ToString(), ""),
                    .Cuerpo = Convert.ToBase64String(bytesResp)
                }
                Return JsonSerializer.Serialize(salida)
            End Using
        End Using
    End Function

    ''' <summary>Las ficha traen los codigos pegados a la operacion hecha en el central.
    ''' El sitio no los puede saber, que es exactamente lo que protegen: los busca en el
    ''' libro de las suyas, solo las que solicito el mismo usuario y vigentes.</summary>
    Private ReadOnly PatronFicha As New Regex("\b[0-9a-fA-F]{32}\b")

    ''' <summary>
    ''' Collects the valid tokens of a user that appear in a request body, so they can travel with
    ''' the forwarded request. Returns an empty list for an empty body, user id 0, no 32-hex matches
    ''' or a missing table.
    ''' </summary>
    Public Function FichasDelCuerpo(cuerpo As Byte(), usuarioId As Integer) As List(Of FichaReenviadaDTO)
        Dim encontradas As New List(Of FichaReenviadaDTO)
        If cuerpo Is Nothing OrElse cuerpo.Length = 0 OrElse usuarioId = 0 Then Return encontradas
        ' Matches are lowercased and de-duplicated so the lower(...) = ANY comparison finds each
        ' token once.
        Dim candidatas = PatronFicha.Matches(Encoding.UTF8.GetString(cuerpo)).Cast(Of Match)().
                         Select(Function(m) m.Value.ToLowerInvariant()).Distinct().ToArray()
        If candidatas.Length = 0 Then Return encontradas
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If Not ExisteTabla(cn, "sis_fichas_autorizacion") Then Return encontradas
            Using cm As New NpgsqlCommand(
                "SELECT f.ficha::text, f.via, f.operacion, f.entidad, f.entidad_id, f.fecha_emision, COALESCE(u.usuario::text, '')
                   FROM sis_fichas_autorizacion f LEFT JOIN sis_usuarios u ON u.id = f.usuario_autorizo_id
                  WHERE lower(f.ficha::text) = ANY(@f) AND f.estado = 'VIGENTE' AND f.usuario_solicito_id = @u", cn)
                cm.Parameters.AddWithValue("@f", candidatas)
                cm.Parameters.AddWithValue("@u", usuarioId)
                Using r = cm.ExecuteReader()
                    While r.Read()
                        encontradas.Add(New FichaReenviadaDTO With {
                            .Ficha = r.GetString(0).Trim(), .Via = r.GetString(1), .Operacion = r.GetString(2),
                            .Entidad = If(r.IsDBNull(3), Nothing, r.GetString(3)), .EntidadId = If(r.IsDBNull(4), Nothing, r.GetString(4)),
                            .FechaEmision = r.GetDateTime(5), .LoginAutorizo = r.GetString(6)})
                    End While
                End Using
            End Using
        End Using
        Return encontradas
    End Function

    ''' <summary>
    ''' Marks the tokens as consumed with the current time. Only VIGENTE rows change, so calling it
    ''' again keeps the first consumption time.
    ''' </summary>
    Public Sub MarcarFichasUsadas(fichas As List(Of FichaReenviadaDTO))
        If fichas Is Nothing OrElse fichas.Count = 0 Then Return
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cm As New NpgsqlCommand("UPDATE sis_fichas_autorizacion SET estado = 'USADA', fecha_consumo = NOW() WHERE ficha::text = ANY(@f) AND estado = 'VIGENTE'", cn)
                cm.Parameters.AddWithValue("@f", fichas.Select(Function(x) x.Ficha).ToArray())
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts the tokens sent with the request into this server's own table as VIGENTE. ON
    ''' CONFLICT DO NOTHING makes a replayed request leave existing rows, including used ones, as
    ''' they are.
    ''' </summary>
    Private Sub SembrarFichas(p As PeticionReenviadaDTO)
        If p.Fichas Is Nothing OrElse p.Fichas.Count = 0 Then Return
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If Not ExisteTabla(cn, "sis_fichas_autorizacion") Then Return
            ' Users are matched by login because ids can differ between servers; the sender's id
            ' is the fallback.
            Dim idSolicitante = IdLocalDeUsuario(cn, p.Login, p.UsuarioId)
            For Each f In p.Fichas
                If String.IsNullOrWhiteSpace(f.Ficha) Then Continue For
                Using cm As New NpgsqlCommand(
                    "INSERT INTO sis_fichas_autorizacion (ficha, usuario_solicito_id, usuario_autorizo_id, via, operacion, entidad, entidad_id, fecha_emision, estado)
                     VALUES (@f, @s, @a, @v, @o, @e, @eid, @fe, 'VIGENTE') ON CONFLICT (ficha) DO NOTHING", cn)
                    cm.Parameters.AddWithValue("@f", f.Ficha.Trim())
                    cm.Parameters.AddWithValue("@s", idSolicitante)
                    ' The authorizer is also matched by login, falling back to the requester's
                    ' local id when no user matches.
                    cm.Parameters.AddWithValue("@a", IdLocalDeUsuario(cn, f.LoginAutorizo, idSolicitante))
                    cm.Parameters.AddWithValue("@v", f.Via)
                    cm.Parameters.AddWithValue("@o", f.Operacion)
                    cm.Parameters.AddWithValue("@e", If(CObj(f.Entidad), DBNull.Value))
                    cm.Parameters.AddWithValue("@eid", If(CObj(f.EntidadId), DBNull.Value))
                    cm.Parameters.AddWithValue("@fe", f.FechaEmision)
                    cm.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Finds a local user id by case-insensitive login, preferring active users and then the lowest
    ''' id; blank or unknown logins return respaldo. Example: an inactive "ana" with id 4 and an
    ''' active "ANA" with id 9 give 9.
    ''' </summary>
    Private Function IdLocalDeUsuario(cn As NpgsqlConnection, login As String, respaldo As Integer) As Integer
        If String.IsNullOrWhiteSpace(login) Then Return respaldo
        Using cm As New NpgsqlCommand("SELECT id FROM sis_usuarios WHERE lower(usuario::text) = lower(@l) ORDER BY activo DESC, id LIMIT 1", cn)
            cm.Parameters.AddWithValue("@l", login.Trim())
            Dim v = cm.ExecuteScalar()
            Return If(v Is Nothing OrElse IsDBNull(v), respaldo, Convert.ToInt32(v))
        End Using
    End Function

    ''' <summary>
    ''' Quotes an identifier for SQL by wrapping it in double quotes and doubling any inside, e.g.
    ''' ab"c becomes "ab""c".
    ''' </summary>
    Private Function Q(nombre As String) As String
        Return """" & nombre.Replace("""", """""") & """"
    End Function

    Private Sub EjecutarSql(cn As NpgsqlConnection, sql As String)
        Using cm As New NpgsqlCommand(sql, cn)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Function ExisteTabla(cn As NpgsqlConnection, tabla As String) As Boolean
        ' to_regclass yields NULL instead of raising for a missing table, and the lookup is
        ' limited to the current schema.
        Using cm As New NpgsqlCommand("SELECT to_regclass(quote_ident(current_schema()) || '.' || quote_ident(@t)) IS NOT NULL", cn)
            cm.Parameters.AddWithValue("@t", tabla)
            Return Convert.ToBoolean(cm.ExecuteScalar())
        End Using
    End Function

    Private Function ExisteTablaEn(cn As NpgsqlConnection, esquema As String, tabla As String) As Boolean
        Using cm As New NpgsqlCommand("SELECT to_regclass(quote_ident(@e) || '.' || quote_ident(@t)) IS NOT NULL", cn)
            cm.Parameters.AddWithValue("@e", esquema)
            cm.Parameters.AddWithValue("@t", tabla)
            Return Convert.ToBoolean(cm.ExecuteScalar())
        End Using
    End Function
    ''' <summary>
    ''' Checks the current schema only, matching where the triggers are created.
    ''' </summary>
    Private Function TieneColumnaId(cn As NpgsqlConnection, tabla As String) As Boolean
        Using cm As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM information_schema.columns WHERE table_schema = current_schema() AND table_name = @t AND column_name = 'id')", cn)
            cm.Parameters.AddWithValue("@t", tabla)
            Return Convert.ToBoolean(cm.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Queues a request for the owning site and waits up to espera for its answer. It returns that
    ''' answer, or a 502/503/504 message explaining whether the operation may have run.
    ''' </summary>
    Public Async Function ReenviarAsync(sitio As SitioDuenoEmpresa, peticion As PeticionReenviadaDTO, espera As TimeSpan) As Task(Of RespuestaReenviadaDTO)
        ' Idempotency key. With an intent, user 7 and intent "abc" give "u7:abc", so a repeat from
        ' the same screen reuses the row; without one a fresh GUID makes every call new.
        Dim llaveIntento = If(Not String.IsNullOrWhiteSpace(peticion.Intento),
                      "u" & peticion.UsuarioId & ":" & Left(peticion.Intento, 64),
                      "g:" & Guid.NewGuid().ToString("N"))
        Dim payload = JsonSerializer.Serialize(peticion)

        Dim idPendiente As Long
        Using cn = Conexion.ObtenerConexion()
            Await cn.OpenAsync()
            ' A conflicting row is reset only if it failed, or was confirmed without a stored
            ' response. In every other case the DO UPDATE does nothing and RETURNING yields no
            ' row.
            Using cm As New NpgsqlCommand(
                "INSERT INTO sync_push_pendientes (destino_sitio_id, tipo, uid_doc, payload, estado, proximo_intento)
                 VALUES (@d, @t, @u, @p, 'PENDIENTE', CURRENT_TIMESTAMP)
                 ON CONFLICT (destino_sitio_id, tipo, uid_doc) DO UPDATE
                   SET payload = EXCLUDED.payload, estado = 'PENDIENTE', proximo_intento = CURRENT_TIMESTAMP, intentos = 0,
                       ultimo_error = NULL, confirmado_en = NULL, respuesta = NULL
                 WHERE sync_push_pendientes.estado = 'ERROR'
                    OR (sync_push_pendientes.estado = 'CONFIRMADO' AND sync_push_pendientes.respuesta IS NULL)
                 RETURNING id", cn)
                cm.Parameters.AddWithValue("@d", sitio.Id)
                cm.Parameters.AddWithValue("@t", TipoPeticion)
                cm.Parameters.AddWithValue("@u", llaveIntento)
                cm.Parameters.AddWithValue("@p", payload)
                Dim raw = Await cm.ExecuteScalarAsync()
                ' No id came back, so the existing row is read and this call waits on the request
                ' already queued.
                If raw Is Nothing Then
                    Using cm2 As New NpgsqlCommand("SELECT id FROM sync_push_pendientes WHERE destino_sitio_id=@d AND tipo=@t AND uid_doc=@u", cn)
                        cm2.Parameters.AddWithValue("@d", sitio.Id)
                        cm2.Parameters.AddWithValue("@t", TipoPeticion)
                        cm2.Parameters.AddWithValue("@u", llaveIntento)
                        raw = Await cm2.ExecuteScalarAsync()
                    End Using
                End If
                idPendiente = Convert.ToInt64(raw)
            End Using
        End Using
        ' Nudges the site so it picks up the outbox without waiting for its usual cycle.
        SincronizacionPos.DespertarSitio(sitio.Id)

        Dim tope = DateTime.Now.Add(espera)
        Dim ultimoAviso As DateTime = DateTime.Now
        Do
            Using cn = Conexion.ObtenerConexion()
                Await cn.OpenAsync()
                Using cmE As New NpgsqlCommand("SELECT estado, respuesta, COALESCE(ultimo_error,'') FROM sync_push_pendientes WHERE id=@i", cn)
                    cmE.Parameters.AddWithValue("@i", idPendiente)
                    Using dr = Await cmE.ExecuteReaderAsync()
                        If Await dr.ReadAsync() Then
                            ' PENDIENTE, any other state, and CONFIRMADO with no response yet all
                            ' keep the loop waiting.
                            Select Case dr.GetString(0)
                                Case "CONFIRMADO"
                                    If Not dr.IsDBNull(1) Then
                                        If dr.GetString(1) = "" Then _
                                            Return Mensaje(502, "El servidor " & sitio.Nombre & " no devolvio respuesta.")
                                        Return JsonSerializer.Deserialize(Of RespuestaReenviadaDTO)(dr.GetString(1))
                                    End If
                                Case "ERROR"
                                    Return Mensaje(502, "El servidor " & sitio.Nombre & " no pudo ejecutarla: " & dr.GetString(2))
                            End Select
                        End If
                    End Using
                End Using
            End Using
            ' The deadline is checked after each read, so at least one read happens even when
            ' espera is zero.
            If DateTime.Now > tope Then Exit Do
            ' Mientras espera, le recuerda al dueño que la tome, a lo mas una vez cada 8 segundos.
            If (DateTime.Now - ultimoAviso).TotalSeconds >= 8 Then
                SincronizacionPos.DespertarSitio(sitio.Id)
                ultimoAviso = DateTime.Now
            End If
            ' Polls every 400 ms.
            Await Task.Delay(400)
        Loop

        ' The row is moved to ERROR only while still PENDIENTE, so a request already taken by the
        ' site is never marked as failed.
        Using cn = Conexion.ObtenerConexion()
            Await cn.OpenAsync()
            Using cm As New NpgsqlCommand("UPDATE sync_push_pendientes SET estado='ERROR', ultimo_error=@e WHERE id=@i AND estado='PENDIENTE'", cn)
                cm.Parameters.AddWithValue("@i", idPendiente)
                cm.Parameters.AddWithValue("@e", "El servidor no la tomo a tiempo; no se ejecuto.")
                ' Exactly one row changed means it never left PENDIENTE, so the site did not run
                ' it.
                If Await cm.ExecuteNonQueryAsync() = 1 Then
                    Return Mensaje(503, "El servidor " & sitio.Nombre & " no contesto y la operacion NO se hizo. " &
                                        "Esta empresa opera en ese servidor: revisa su conexion (VPN) o capturala alla.")
                End If
            End Using
        End Using
        ' The row had left PENDIENTE without an answer being read, so it may have run. A retry
        ' with the same intent attaches to this row instead of queuing a new one.
        Return Mensaje(504, "El servidor " & sitio.Nombre & " recibio la operacion pero aun no contesta: puede haberse aplicado. " &
                            "Revisa antes de repetirla (repetirla desde esta misma pantalla no la duplica).")
    End Function

End Module
