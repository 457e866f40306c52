Imports System.Text
Imports System.Text.Json
Imports Npgsql

Partial Public Module SincronizacionPos

    ''' <summary>
    ''' Reconstruye las proyecciones de Cobranzas (y los contadores de existencias)
    ''' de las entidades afectadas por los documentos recibidos: el SALDO del
    ''' COBRAR/PAGAR se reconstruye desde el ledger, se marcan las órdenes remotas
    ''' aplicadas, se recalcula el consumo de las solicitudes de traspaso y las
    ''' existencias se recalculan del kardex. Puede llamarse tras cada paquete
    ''' recibido o tras una bajada.
    ''' Best-effort por entidad/paso: un traspié en uno no aborta el resto ni
    ''' la sincronización; los fallos quedan en la bitácora.
    ''' Devuelve la cantidad de proyecciones/movimientos reconstruidos.
    ''' </summary>
    Public Function ReconstruirProyecciones(ByVal sitioId As Integer,
                                            ByVal documentos As List(Of Long)) As Integer
        Dim registros As Integer = 0
        ' An empty or Nothing list returns 0 before any connection is opened.
        If documentos Is Nothing OrElse documentos.Count = 0 Then Return 0
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' 1) SALDO de Cobranzas: por cada cliente/proveedor que aparece en los
            ' documentos aplicados se reconstruye el saldo recorriendo el ledger.
            For Each par In New (String, FamiliaCobranza)() {
                                ("cliente_id", FamiliaCobranza.Cliente),
                                ("proveedor_id", FamiliaCobranza.Proveedor)
                            }
                Dim entidades As New List(Of Integer)
                ' The column name is concatenated into the SQL, but it only comes from the fixed
                ' pair list above.
                Using cm As New NpgsqlCommand("SELECT DISTINCT d." & par.Item1 &
                                              " FROM ven_documentos d
                     WHERE d." & par.Item1 & " IS NOT NULL AND d.id = ANY(@docs)", cn)
                    cm.Parameters.AddWithValue("@docs", documentos.ToArray())
                    Using dr As NpgsqlDataReader = cm.ExecuteReader()
                        While dr.Read()
                            ' DISTINCT in the query means each customer or supplier is rebuilt
                            ' once per family.
                            If Not dr.IsDBNull(0) Then entidades.Add(dr.GetInt32(0))
                        End While
                    End Using
                End Using
                For Each entId In entidades
                    Try
                        ' A failure for one entity is logged and the loop goes on with the next,
                        ' so one bad balance never stops the rest.
                        Call LedgerCobranzaPos.Reconstruir(par.Item2, entId)
                        registros += 1
                    Catch ex As Exception
                        Call RegistrarBitacoraSync(sitioId, "RECONSTRUIR", "ERROR", 0,
                                                   par.Item1 & " " & CStr(entId) & ": " & ex.Message)
                    End Try
                Next
            Next
            ' 1b) ÓRDENES REMOTAS: las que ya aparecen aplicadas entre los
            ' documentos se marcan como tales.
            Try
                registros += OrdenesRemotasPos.MarcarAplicadas(cn, documentos)
            Catch ex As Exception
                Call RegistrarBitacoraSync(sitioId, "RECONSTRUIR", "ERROR", 0,
                                           "Ordenes remotas: " & ex.Message)
            End Try
            ' 1c) El consumo de las SOLICITUDES DE TRASPASO absorbidas por los
            ' traspasos aplicados se recalcula.
            Try
                registros += SolicitudesTraspasoRemotasPos.RecalcularConsumo(cn, documentos)
            Catch ex As Exception
                Call RegistrarBitacoraSync(sitioId, "RECONSTRUIR", "ERROR", 0,
                                           "Consumo de solicitudes: " & ex.Message)
            End Try
            ' 2) EXISTENCIAS: son contadores derivados del kardex, así que se
            ' recalculan agregando el kardex de los artículos y almacenes movidos
            ' por los documentos recibidos.
            Using cmExist As New NpgsqlCommand("INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia)
                 SELECT m.articulo_id, m.almacen_id,
                        SUM(CASE WHEN m.naturaleza='ENTRADA' THEN m.cantidad ELSE -m.cantidad END)
                 FROM inv_movimientos_inventario m
                 WHERE (m.articulo_id, m.almacen_id) IN (
                         SELECT x.articulo_id, x.almacen_id
                         FROM inv_movimientos_inventario x
                         WHERE x.documento_id = ANY(@docs))
                 GROUP BY m.articulo_id, m.almacen_id
                 ON CONFLICT (articulo_id, almacen_id) DO UPDATE SET existencia = EXCLUDED.existencia", cn)
                cmExist.Parameters.AddWithValue("@s", sitioId)
                cmExist.Parameters.AddWithValue("@docs", documentos.ToArray())
                ' Timeout is in seconds: up to ten minutes for the aggregate.
                cmExist.CommandTimeout = 600
                Try
                    ' The count is rows inserted or updated, one per touched article and warehouse
                    ' pair.
                    registros += cmExist.ExecuteNonQuery()
                Catch ex As Exception
                    Call RegistrarBitacoraSync(sitioId, "RECONSTRUIR", "ERROR", 0,
                                               "Existencias: " & ex.Message)
                End Try
            End Using
        End Using
        Return registros
    End Function

    Public Sub RegistrarBitacoraSync(ByVal sitioId As Integer, ByVal operacion As String,
                                     ByVal estado As String, ByVal registros As Integer,
                                     ByVal detalle As String)
        ' Every error is swallowed, because this is called from catch blocks and must not throw
        ' out of them.
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("INSERT INTO sync_bitacora (sitio_id,operacion,fecha_fin,registros,estado,detalle)
                     VALUES (@s,@o,CURRENT_TIMESTAMP,@r,@e,@d)", cn)
                    ' A site id of zero or less is stored as NULL; the sweeps log that way with 0.
                    cmd.Parameters.AddWithValue("@s", If(sitioId > 0, CType(sitioId, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@o", operacion)
                    cmd.Parameters.AddWithValue("@r", registros)
                    cmd.Parameters.AddWithValue("@e", estado)
                    cmd.Parameters.AddWithValue("@d", If(detalle, ""))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Marca el estado de la sucursal tras un intento de conexión. El error se
    ''' trunca a un largo fijo para acotar el crecimiento de la columna
    ''' sync_sitios.ultimo_error.
    ''' </summary>
    Public Sub MarcarConexion(ByVal sitioId As Integer, ByVal subio As Boolean,
                              ByVal bajo As Boolean, ByVal error_ As String)
        ' The limit includes the ellipsis: 497 characters plus "..." make exactly 500.
        If error_ IsNot Nothing AndAlso error_.Length > LargoMaximoUltimoError Then
            error_ = error_.Substring(0, LargoMaximoUltimoError - 3) & "..."
        End If
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE sync_sitios SET ultima_conexion=CURRENT_TIMESTAMP,
                    ultima_subida = CASE WHEN @sub THEN CURRENT_TIMESTAMP ELSE ultima_subida END,
                    ultima_bajada = CASE WHEN @baj THEN CURRENT_TIMESTAMP ELSE ultima_bajada END,
                    ultimo_error = CASE WHEN @tocar THEN NULLIF(@err,'') ELSE ultimo_error END
                 WHERE id=@s", cn)
                cmd.Parameters.AddWithValue("@s", sitioId)
                cmd.Parameters.AddWithValue("@sub", subio)
                cmd.Parameters.AddWithValue("@baj", bajo)
                ' A Nothing error leaves ultimo_error untouched; an empty string clears it to NULL
                ' through NULLIF.
                cmd.Parameters.AddWithValue("@tocar", error_ IsNot Nothing)
                cmd.Parameters.AddWithValue("@err", If(error_, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Convierte un fallo de Postgres crudo (que habla de "violates foreign key"
    ''' y de restricciones) en una explicación en lenguaje de personas: para una
    ''' violación de llave foránea, NOMBRA la tabla y, si puede, el registro que
    ''' falta en el central para que la sucursal pueda subir. Para una violación
    ''' de índice único explica el choque; para cualquier otro fallo de Postgres
    ''' devuelve su mensaje, y para lo demás el mensaje de la excepción.
    ''' </summary>
    Public Function ExplicarFalloAlAplicar(ByVal ex As Exception,
                                           Optional ByVal paquete As PaqueteSyncDTO = Nothing) As String
        Dim pg = TryCast(ex, PostgresException)
        If pg Is Nothing Then Return ex.Message
        Select Case pg.SqlState
            ' 23503 and 23505 are the standard PostgreSQL codes for foreign key and unique
            ' violations.
            Case "23503" ' foreign_key_violation
                Dim tabla = If(String.IsNullOrEmpty(pg.TableName), "un renglon",
                               "un renglon de " & pg.TableName)
                Dim faltante As String = ""
                ' A failure while naming the missing row is swallowed, so the caller still gets
                ' the base explanation.
                Try
                    faltante = QueFalta(pg, paquete)
                Catch
                End Try
                Return "La sucursal mando " & tabla & " que apunta a algo que NO " &
                       "existe en esta central (" & If(pg.ConstraintName, "llave foranea") & ")." &
                       faltante &
                       " Hay que darlo de alta aqui --en el central, que es donde se administran--" &
                       " y la sucursal volvera a subir sola. No se perdio nada: el paquete se" &
                       " rechaza completo y se reintenta."
            Case "23505" ' unique_violation
                Return "La sucursal mando un renglon que aqui ya existe con otra identidad (" &
                       If(pg.ConstraintName, "indice unico") & "), en " &
                       If(String.IsNullOrEmpty(pg.TableName), "esa tabla", pg.TableName) & "."
            Case Else
                Return pg.MessageText
        End Select
    End Function

    ''' <summary>
    ''' En un error de llave foránea entrante, intenta NOMBRAR qué falta en el
    ''' central: identifica, a partir del nombre de la restricción, la tabla padre
    ''' y la columna referenciada; lee del paquete los valores con que apunta la
    ''' tabla hija, y los que aún no existen en la tabla padre se reportan como
    ''' faltantes (hasta cinco). Best-effort: si no puede concluir, devuelve
    ''' cadena vacía.
    ''' </summary>
    Private Function QueFalta(ByVal pg As PostgresException,
                              ByVal paquete As PaqueteSyncDTO) As String
        If paquete Is Nothing OrElse String.IsNullOrEmpty(pg.ConstraintName) Then Return ""
        ' The child table of the failing key is the one the server names in the error.
        Dim tablaSync = paquete.Tablas.FirstOrDefault(
                Function(t) String.Equals(t.Tabla, pg.TableName, StringComparison.OrdinalIgnoreCase))
        If tablaSync Is Nothing Then Return ""
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' 1) la llave foránea ya declarada en la BD nombra padre y columna
            Dim colOrigen As String = "", tablaPadre As String = "", colPadre As String = ""
            Using cm As New NpgsqlCommand(
                "SELECT a.attname, cl.relname, ad.attname " &
                " FROM pg_constraint c " &
                " JOIN pg_class cl ON cl.oid = c.confrelid " &
                " JOIN pg_attribute a ON a.attrelid = c.conrelid AND a.attnum = c.conkey[1] " &
                " JOIN pg_attribute ad ON ad.attrelid = c.confrelid AND ad.attnum = c.confkey[1] " &
                "WHERE c.conname = @n LIMIT 1", cn)
                cm.Parameters.AddWithValue("@n", pg.ConstraintName)
                Using dr = cm.ExecuteReader()
                    If Not dr.Read() Then Return ""
                    colOrigen = dr.GetString(0) : tablaPadre = dr.GetString(1) : colPadre = dr.GetString(2)
                End Using
            End Using
            ' 2) valores de la columna origen que aparecen en el paquete
            Dim idx = tablaSync.Columnas.FindIndex(Function(c) c = colOrigen)
            If idx < 0 Then Return ""
            Dim faltantes As New List(Of String)
            ' Empty cells are skipped and each distinct value is looked up once.
            For Each v In tablaSync.Filas.Select(Function(f) f(idx)).Where(Function(x) Not String.IsNullOrEmpty(x)).Distinct()
                Using cv As New NpgsqlCommand(
                    "SELECT EXISTS (SELECT 1 FROM " & tablaPadre &
                    " WHERE " & colPadre & "::text = @v)", cn)
                    cv.Parameters.AddWithValue("@v", v)
                    If Not Convert.ToBoolean(cv.ExecuteScalar()) Then faltantes.Add(v)
                End Using
                ' The search stops at five missing values, and the message then adds that there
                ' may be more.
                If faltantes.Count >= 5 Then Exit For
            Next
            If faltantes.Count = 0 Then Return ""
            Return " Falta en " & tablaPadre & " el " & colPadre & " " &
                   String.Join(", ", faltantes) & If(faltantes.Count >= 5, " (y puede haber mas)", "") & "."
        End Using
    End Function

    ''' <summary>
    ''' Mete un paquete que el central no pudo aplicar a la CUARENTENA: lo guarda
    ''' completo —el JSON tal como llegó, para poder reprocesarlo igual— junto con
    ''' la explicación de dónde se atoró. Si ya estaba, suma un intento y
    ''' actualiza el motivo. Nunca lanza: un fallo al guardar en cuarentena no
    ''' debe tumbar al motor.
    ''' </summary>
    Public Sub GuardarEnCuarentena(ByVal sitioId As Integer, ByVal operacion As String,
                                   ByVal paquete As PaqueteSyncDTO, ByVal motivo As String)
        ' A Nothing packet is ignored, since there is nothing to store or fingerprint.
        If paquete Is Nothing Then Return
        Try
            Dim json = JsonSerializer.Serialize(paquete)
            ' La huella sale del sitio y las tablas del paquete, no del JSON
            ' completo, para que el mismo contenido caiga siempre en el mismo
            ' renglón de la cuarentena.
            Dim sinCabecera = JsonSerializer.Serialize(
                New With {.SitioCodigo = paquete.SitioCodigo, .Tablas = paquete.Tablas})
            Dim huella As String
            Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
                huella = BitConverter.ToString(
                    sha.ComputeHash(Encoding.UTF8.GetBytes(sinCabecera))).Replace("-", "")
            End Using
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                ' On a repeat this adds an attempt, replaces the reason and clears resuelto_en, so
                ' a resolved packet is reopened. The stored JSON, operation and row count stay as
                ' first saved.
                Using cmd As New NpgsqlCommand("INSERT INTO sync_cuarentena (sitio_id, huella, operacion, paquete, total_filas, motivo) " &
                                               "VALUES (@s, @h, @o, @p, @t, @m) " &
                                               "ON CONFLICT (sitio_id, huella) DO UPDATE SET " &
                                               "  intentos = sync_cuarentena.intentos + 1, " &
                                               "  ultimo_intento = CURRENT_TIMESTAMP, " &
                                               "  motivo = EXCLUDED.motivo, " &
                                               "  resuelto_en = NULL", cn)
                    cmd.Parameters.AddWithValue("@s", sitioId)
                    cmd.Parameters.AddWithValue("@h", huella)
                    ' With no operation given, the row is stored as RECIBIR.
                    cmd.Parameters.AddWithValue("@o", If(operacion, "RECIBIR"))
                    cmd.Parameters.AddWithValue("@p", json)
                    cmd.Parameters.AddWithValue("@t", paquete.TotalFilas)
                    cmd.Parameters.AddWithValue("@m", If(motivo, ""))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Descarta de la cuarentena los paquetes que ya están resueltos desde hace
    ''' más de N días. No toca lo que sigue pendiente, sin importar cuántos días
    ''' lleve. Devuelve cuántos paquetes borró y deja una nota en la bitácora sólo
    ''' cuando sí barrió algo (un "descartó 0" en cada ciclo sería ruido nada más).
    ''' </summary>
    ''' <param name="dias">Vigencia a respetar. Nothing: la que administra la
    ''' empresa (sis_empresa_configuracion.sync_cuarentena_dias).</param>
    Public Function DescartarCuarentenaResuelta(
            Optional ByVal dias As Integer? = Nothing) As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Defensa: si la empresa aún no migra el esquema, no truena nadie.
            Using cmTabla As New NpgsqlCommand(
                      "SELECT to_regclass('sync_cuarentena') IS NOT NULL", cn)
                ' If the quarantine table does not exist, this returns 0 and deletes nothing.
                If Not CType(cmTabla.ExecuteScalar(), Boolean) Then Return 0
            End Using
            ' An explicit day count overrides the company setting.
            Dim diasEfectivos As Integer = If(dias, DiasCuarentenaResuelta(cn))
            Using cm As New NpgsqlCommand(
                      "DELETE FROM sync_cuarentena WHERE resuelto_en IS NOT NULL " &
                      "AND resuelto_en < CURRENT_TIMESTAMP - make_interval(days => @d)", cn)
                ' A negative count is treated as zero, which sweeps everything already resolved.
                cm.Parameters.AddWithValue("@d", Math.Max(0, diasEfectivos))
                Dim borrados = cm.ExecuteNonQuery()
                If borrados > 0 Then
                    ' Logged with site 0, which RegistrarBitacoraSync stores as a NULL site.
                    RegistrarBitacoraSync(0, "CUARENTENA", "INFO", borrados,
                        $"Se descartaron {borrados} paquete(s) ya resueltos (resueltos hace mas de {Math.Max(0, diasEfectivos)} dia(s)).")
                End If
                Return borrados
            End Using
        End Using
    End Function

    ''' <summary>
    ''' El barrido automático: descarta los paquetes ya resueltos de cuarentena en
    ''' CADA una de las empresas activas registradas en
    ''' global.sis_instalacion_empresas, leyendo los días de vigencia de la propia
    ''' empresa (7 si no los tiene). Buena fe: una empresa que falle no frena a las
    ''' demás. Si no hay empresas registradas (o el servidor aún no tiene la tabla
    ''' global), barre el esquema actual. Devuelve cuántos paquetes barrió en total.
    ''' </summary>
    Public Function DescartarCuarentenaResueltaTodasLasEmpresas() As Integer
        Dim esquemas As New List(Of String)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmExiste As New NpgsqlCommand(
                      "SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL", cn)
                If CType(cmExiste.ExecuteScalar(), Boolean) Then
                    Using cm As New NpgsqlCommand(
                              "SELECT esquema FROM global.sis_instalacion_empresas WHERE activo ORDER BY esquema", cn)
                        Using dr = cm.ExecuteReader()
                            While dr.Read()
                                esquemas.Add(dr.GetString(0))
                            End While
                        End Using
                    End Using
                End If
            End Using
        End Using
        ' With no registry table or no active rows, only the connection's default schema is swept.
        If esquemas.Count = 0 Then Return DescartarCuarentenaResuelta()
        Dim total As Integer = 0
        For Each esq In esquemas
            ' Defensa contra identificadores raros (no deberían existir):
            If Not System.Text.RegularExpressions.Regex.IsMatch(
                       esq, "^[a-z_][a-z0-9_]{0,62}$") Then Continue For
            Try
                Using cn2 As NpgsqlConnection = Conexion.ObtenerConexion()
                    cn2.Open()
                    Using cmTn As New NpgsqlCommand(
                              $"SELECT to_regclass('""{esq}"".sync_cuarentena') IS NOT NULL", cn2)
                        ' Continue For leaves the Using blocks, so the connection is still
                        ' disposed.
                        If Not CType(cmTn.ExecuteScalar(), Boolean) Then Continue For
                    End Using
                    Dim dias As Integer = 7
                    Try
                        Using cmCfg As New NpgsqlCommand(
                                  $"SELECT sync_cuarentena_dias FROM ""{esq}"".sis_empresa_configuracion ORDER BY id LIMIT 1",
                                  cn2)
                            Dim v = cmCfg.ExecuteScalar()
                            If v IsNot Nothing AndAlso Not IsDBNull(v) Then dias = Convert.ToInt32(v)
                        End Using
                    Catch
                        ' tabla o columna aún no migradas: 7 días por convención
                    End Try
                    Using cm As New NpgsqlCommand(
                              $"DELETE FROM ""{esq}"".sync_cuarentena WHERE resuelto_en IS NOT NULL AND resuelto_en < CURRENT_TIMESTAMP - make_interval(days => @d)", cn2)
                        cm.Parameters.AddWithValue("@d", Math.Max(0, dias))
                        Dim borrados = cm.ExecuteNonQuery()
                        ' The count is added before the log insert, so a failed log entry does not
                        ' undo it in the total.
                        total += borrados
                        If borrados > 0 Then
                            ' This writes to that schema's own log table, not through
                            ' RegistrarBitacoraSync, which uses the default schema.
                            Using cm2 As New NpgsqlCommand(
                                      $"INSERT INTO ""{esq}"".sync_bitacora (operacion, fecha_fin, registros, estado, detalle) VALUES ('CUARENTENA', CURRENT_TIMESTAMP, @n, 'INFO', @t)", cn2)
                                cm2.Parameters.AddWithValue("@n", borrados)
                                cm2.Parameters.AddWithValue("@t",
                                    $"Se descartaron {borrados} paquete(s) ya resueltos (resueltos hace mas de {dias} dia(s)).")
                                cm2.ExecuteNonQuery()
                            End Using
                        End If
                    End Using
                End Using
            Catch
                ' best-effort por empresa: una que falle no frena a las demás
            End Try
        Next
        Return total
    End Function

    ''' <summary>
    ''' Los días que la empresa conserva un paquete ya resuelto en cuarentena
    ''' antes de barrerlo, leídos de su configuración local. Si la columna no
    ''' tiene valor se toma 7; si la lectura falla (por ejemplo, el esquema aún no
    ''' trae la columna) también. Acepta una conexión ya abierta o abre la suya.
    ''' </summary>
    Public Function DiasCuarentenaResuelta(
            Optional ByVal cnExterna As NpgsqlConnection = Nothing) As Integer
        Dim leer = Function(cn As NpgsqlConnection) As Integer
                       Using cm As New NpgsqlCommand(
                                 "SELECT sync_cuarentena_dias FROM sis_empresa_configuracion ORDER BY id LIMIT 1", cn)
                           Dim v = cm.ExecuteScalar()   ' columna agregada por migración: puede faltar
                           Return If(v Is Nothing OrElse IsDBNull(v),
                                     7, Convert.ToInt32(v))
                       End Using
                   End Function
        Try
            If cnExterna Is Nothing Then
                Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                    cn.Open()
                    Return leer(cn)
                End Using
            Else
                ' An external connection must already be open; it is neither opened nor closed
                ' here.
                Return leer(cnExterna)
            End If
        Catch
            ' Any read failure falls back to the same 7 days as a NULL value.
            Return 7
        End Try
    End Function

    ''' <summary>
    ''' Guarda los días que la empresa conserva un paquete ya resuelto en
    ''' cuarentena antes de barrerlo, sobre su tabla local
    ''' sis_empresa_configuracion. De 0 a 365; a cero se barre en cuanto se
    ''' resuelve.
    ''' </summary>
    Public Sub GuardarDiasCuarentenaResuelta(ByVal dias As Integer)
        If dias < 0 OrElse dias > 365 Then
            Throw New ArgumentException("Los dias van de 0 a 365 (0 = se descarta en cuanto entra).")
        End If
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cm As New NpgsqlCommand(
                      "UPDATE sis_empresa_configuracion SET sync_cuarentena_dias = @d", cn)
                cm.Parameters.AddWithValue("@d", dias)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>La cuarentena ordenada: primero los paquetes que siguen
    ''' pendientes, y dentro de cada grupo el intento más reciente arriba
    ''' (hasta 200).</summary>
    Public Function ObtenerCuarentena(
            Optional ByVal incluirResueltos As Boolean = False) As List(Of CuarentenaSyncDTO)
        Dim l As New List(Of CuarentenaSyncDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cm As New NpgsqlCommand(
                "SELECT c.id, COALESCE(s.codigo,'?'), COALESCE(s.nombre,''), c.operacion, c.total_filas, " &
                "      c.motivo, c.intentos, c.primer_intento, c.ultimo_intento, c.resuelto_en, c.filas_aplicadas " &
                " FROM sync_cuarentena c " &
                "LEFT JOIN sync_sitios s ON s.id = c.sitio_id " &
                "WHERE (@todos OR c.resuelto_en IS NULL) " &
                "ORDER BY c.resuelto_en NULLS FIRST, c.ultimo_intento DESC LIMIT 200", cn)
                cm.Parameters.AddWithValue("@todos", incluirResueltos)
                Using dr As NpgsqlDataReader = cm.ExecuteReader()
                    While dr.Read()
                        l.Add(New CuarentenaSyncDTO With {
                            .Id = dr.GetInt64(0), .SitioCodigo = dr.GetString(1), .SitioNombre = dr.GetString(2),
                            .Operacion = dr.GetString(3), .TotalFilas = dr.GetInt32(4), .Motivo = dr.GetString(5),
                            .Intentos = dr.GetInt32(6), .PrimerIntento = dr.GetDateTime(7),
                            .UltimoIntento = dr.GetDateTime(8), .Resuelto = Not dr.IsDBNull(9), .FilasAplicadas = dr.GetInt32(10)})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>
    ''' Returns Nothing on unreadable JSON, so the explanation is given without naming the missing
    ''' row.
    ''' </summary>
    Private Function PaqueteDe(ByVal json As String) As PaqueteSyncDTO
        Try : Return JsonSerializer.Deserialize(Of PaqueteSyncDTO)(json)
        Catch : Return Nothing : End Try
    End Function

    ''' <summary>
    ''' Reprocesa los paquetes de la cuarentena: los aplica uno por uno con el
    ''' motor normal, guarda sus marcas y los que entran se marcan resueltos y
    ''' reconstruyen sus proyecciones. Los que siguen fallando se quedan, y su
    ''' razón se actualiza al reintento. Best-effort por paquete.
    ''' </summary>
    ''' <param name="soloId">Un paquete, o 0 para todos los atorados.</param>
    ''' <returns>Cuántos se resolvieron, cuántos siguen atorados y cuántas filas se
    ''' aplicaron en total.</returns>
    Public Function ReintentarCuarentena(
            Optional ByVal soloId As Long = 0) As (Resueltos As Integer, Pendientes As Integer, Filas As Integer)
        Dim resueltos As Integer = 0, pendientes As Integer = 0, filas As Integer = 0
        Dim lote As New List(Of (Id As Long, Sitio As Integer, Json As String))
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The whole batch is read and the connection closed before any packet is applied, so
            ' no reader stays open while the engine runs.
            Using cmd As New NpgsqlCommand(
                "SELECT id, sitio_id, paquete FROM sync_cuarentena " &
                "WHERE resuelto_en IS NULL AND (@uno = 0 OR id = @uno) ORDER BY id", cn)
                cmd.Parameters.AddWithValue("@uno", soloId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : lote.Add((dr.GetInt64(0), dr.GetInt32(1), dr.GetString(2))) : End While
                End Using
            End Using
        End Using
        For Each p In lote
            Try
                ' A packet whose JSON cannot be read fails here and is counted as pending with
                ' that reason.
                Dim r = AplicarPaquete(JsonSerializer.Deserialize(Of PaqueteSyncDTO)(p.Json), ModoAplicacion.Hechos)
                Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                    cn.Open()
                    ' Marks are saved before the packet is marked resolved.
                    For Each kv In r.Marcas : Call GuardarMarca(cn, p.Sitio, kv.Key, "SUBE", kv.Value, 0) : Next
                    Using cm As New NpgsqlCommand(
                            "UPDATE sync_cuarentena SET resuelto_en = CURRENT_TIMESTAMP, " &
                            "filas_aplicadas = @f WHERE id = @i", cn)
                        cm.Parameters.AddWithValue("@f", r.Aplicados)
                        cm.Parameters.AddWithValue("@i", p.Id)
                        cm.ExecuteNonQuery()
                    End Using
                End Using
                ' Projections are rebuilt only for the documents this packet actually applied.
                Call ReconstruirProyecciones(p.Sitio, r.DocumentosAplicados)
                Call RegistrarBitacoraSync(p.Sitio, "CUARENTENA", "OK", r.Aplicados,
                                           "Reprocesado desde cuarentena.")
                resueltos += 1 : filas += r.Aplicados
            Catch ex As Exception
                pendientes += 1
                Try
                    Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                        cn.Open()
                        ' A failed retry updates the reason and time but not the attempt count,
                        ' which only GuardarEnCuarentena increments.
                        Using cm As New NpgsqlCommand(
                                "UPDATE sync_cuarentena SET motivo = @m, ultimo_intento = CURRENT_TIMESTAMP " &
                                "WHERE id = @i", cn)
                            cm.Parameters.AddWithValue("@m", ExplicarFalloAlAplicar(ex, PaqueteDe(p.Json)))
                            cm.Parameters.AddWithValue("@i", p.Id) : cm.ExecuteNonQuery()
                        End Using
                    End Using
                Catch : End Try
            End Try
        Next
        Return (resueltos, pendientes, filas)
    End Function

End Module
