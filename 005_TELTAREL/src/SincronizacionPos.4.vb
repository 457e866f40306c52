Imports System.Text
Imports System.Globalization
Imports Npgsql

Partial Public Module SincronizacionPos


#Region "Marcas y paquete catalogo"

    ''' <summary>Guarda a fecha la marca del catalogo (sin FK con la tabla, que no la conoce).</summary>
    Public Sub GuardarFechaCatalogo(cn As NpgsqlConnection, sitioId As Integer, fecha As DateTime)
        ' ultimo_id and total are set to 0 only when the row is first inserted. On conflict only
        ' the date and actualizado_en change.
        Using cmd As New NpgsqlCommand("INSERT INTO sync_marcas (sitio_id,tabla,direccion,ultimo_id,ultima_fecha,total,actualizado_en)
             VALUES (@s,@t,'BAJA',0,@f,0,CURRENT_TIMESTAMP)
             ON CONFLICT (sitio_id,tabla,direccion) DO UPDATE
               SET ultima_fecha = EXCLUDED.ultima_fecha, actualizado_en = CURRENT_TIMESTAMP", cn)
            cmd.Parameters.AddWithValue("@s", sitioId)
            cmd.Parameters.AddWithValue("@t", MarcaCatalogo)
            cmd.Parameters.AddWithValue("@f", fecha)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Olvida las marcas de un sitio. Cuando el aterrizaje falla no las
    ''' acomoda y estas quedaron corridas sin reflejar lo guardado: proximo ENVIO o
    ''' ALTA que las intente desde cero para tomar todo de nuevo.</summary>
    Public Sub ReiniciarMarcas(sitioId As Integer, direccion As String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE sync_marcas SET ultimo_id=0, ultima_fecha=NULL, actualizado_en=CURRENT_TIMESTAMP
                 WHERE sitio_id=@s AND (@d='' OR direccion=@d)", cn)
                cmd.Parameters.AddWithValue("@s", sitioId)
                cmd.Parameters.AddWithValue("@d", If(direccion, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Arma el paquete de un ALTA: los hechos (documentos del bloque + todo lo
    ''' versionado nuevo) seguidos del catalogo que ellos referencian, y guarda la
    ''' marca de cada tabla. El catalogo abre la ventana en 1 para tomar tambien lo
    ''' nuevo del sistema, y es el ultimo de cada tabla porque el aterrizaje lo acota
    ''' con la version de la bajada.
    ''' </summary>
    Public Function ArmarPaqueteHechos(sitioLocalDto As SitioSyncDTO, sitioDestinoId As Integer, maxFilasPorTabla As Integer) As PaqueteSyncDTO

        Dim paquete As New PaqueteSyncDTO With {.SitioCodigo = sitioLocalDto.Codigo}
        ' A site without a block gets an empty package, and the database is never opened.
        If sitioLocalDto.BloqueId <= 0 Then Return paquete

        ' For example, BloqueId 3 covers ids 300000000 through 399999999.
        Dim desde As Long = TamanoBloque * sitioLocalDto.BloqueId   ' primer identificador del bloque del sitio
        Dim hasta As Long = desde + TamanoBloque                    ' primer identificador del bloque siguiente

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' RepeatableRead keeps every read below on one snapshot, so the xmin recorded next
            ' matches exactly the rows this package contains.
            Using tx = cn.BeginTransaction(System.Data.IsolationLevel.RepeatableRead)
                ' Foto de conexiones antes de leer nada: todo lo confirmado a esta
                ' altura es visible ya y lo de hoy en adelante no. Asi ni las filas de
                ' verdad nacidas ayer ni las aun no confirmadas se pasan por alto.
                Using cmdFoto As New NpgsqlCommand("SELECT pg_snapshot_xmin(pg_current_snapshot())::text::bigint", cn, tx)
                    paquete.SnapshotXmin = Convert.ToInt64(cmdFoto.ExecuteScalar())
                End Using
                ' Desde la primera subida no hay foto anterior y se cae en la red del
                ' ID; el XID arma su red estable para las siguientes.
                Dim marcaXminSube As Long = ObtenerMarca(cn, sitioDestinoId, MarcaXmin, "SUBE")
                ' With no stored xmin marker (0) the condition stays empty and each table takes
                ' the id-window path below.
                Dim tardias As String = If(marcaXminSube > 0, XminIgualOMasNuevo(marcaXminSube), "")
                Dim marca As Long

                ' Primero los documentos del bloque de origen con todas sus filas:
                ' la ventana del documento mutable llega con lo que cambio despues.
                For Each tabla In TablasHechos
                    marca = ObtenerMarca(cn, sitioDestinoId, tabla, "SUBE")
                    If tardias <> "" Then
                        ' Lo nuevo y lo tocado desde la foto anterior
                        ArmarTablaExacta(cn, tx, paquete, tabla, marca, desde, hasta, maxFilasPorTabla, sitioDestinoId, tardias)
                        Continue For
                    End If
                    ' Primera subida: el registro primero, con una ventana de reenvio
                    ' sobre la marca, y las correcciones por encima.
                    Dim ventanaId As Long = Math.Max(desde - 1, marca - VentanaReenvio)

                    ' 1) registro nuevo del bloque
                    Dim paqueteNuevo As TablaSyncDTO = LeerTabla(cn, tx, tabla, $"id > {ventanaId} AND id >= {desde} AND id < {hasta}", maxFilasPorTabla, ColumnasLectura.SinBinarios, "id", 0L)
                    ' Reaching exactly the limit counts as truncated, because there is no way to
                    ' know whether more rows remained.
                    paqueteNuevo.Truncada = (maxFilasPorTabla > 0 AndAlso paqueteNuevo.Filas.Count >= maxFilasPorTabla)

                    ' 2) correcciones por sync_version
                    Dim idxVersion As Integer = paqueteNuevo.Columnas.IndexOf("sync_version")
                    If idxVersion >= 0 Then
                        Dim marcaVersion As Long = ObtenerMarca(cn, sitioDestinoId, tabla & MarcaVersion, "SUBE")
                        ' For example, marcaVersion 12000 rereads every version above 7000. The
                        ' value never goes below 0.
                        Dim ventanaVer As Long = Math.Max(0, marcaVersion - VentanaReenvioVersion)
                        ' This range stops at ventanaId while the previous read starts above it,
                        ' so the two sets never overlap and AddRange cannot duplicate a row.
                        Dim paqueteCorrigio As TablaSyncDTO = LeerTabla(cn, tx, tabla, $"id >= {desde} AND id <= {ventanaId} AND sync_version > {ventanaVer}", maxFilasPorTabla, ColumnasLectura.SinBinarios, "sync_version", 0L)
                        Dim truncCorrigio As Boolean = (maxFilasPorTabla > 0 AndAlso paqueteCorrigio.Filas.Count >= maxFilasPorTabla)
                        Dim maxVersionNuevo As Long = MayorLargo(paqueteNuevo, idxVersion)
                        Dim maxVersionCorrigio As Long = MayorLargo(paqueteCorrigio, idxVersion)
                        paqueteNuevo.Filas.AddRange(paqueteCorrigio.Filas)
                        If paqueteCorrigio.UltimoId > paqueteNuevo.UltimoId Then paqueteNuevo.UltimoId = paqueteCorrigio.UltimoId
                        ' When the corrections were cut short, only the highest version actually
                        ' read is kept, so the rows above it are read next time. Otherwise the
                        ' result never drops below the stored marker.
                        paqueteNuevo.UltimaVersion = If(truncCorrigio, maxVersionCorrigio, Math.Max(marcaVersion, Math.Max(maxVersionNuevo, maxVersionCorrigio)))
                        paqueteNuevo.Truncada = paqueteNuevo.Truncada OrElse truncCorrigio
                    End If

                    ' Tables with no rows are left out of the package.
                    If paqueteNuevo.Filas.Count > 0 Then
                        paquete.Tablas.Add(paqueteNuevo)
                        paquete.TotalFilas += paqueteNuevo.Filas.Count
                    End If
                Next

                ' Despues el catalogo referenciado por los hechos: al aterrizar hay padre.
                ArrastrarLoNacidoAqui(cn, tx, paquete, desde, hasta)

                tx.Commit()
            End Using
        End Using

        Return paquete
    End Function

    ''' <summary>Garantiza en el sitio el soporte del catalogo: la funcion que al tocar lo
    ''' cambiado respeta la marca de aterrizaje y no toca updated_at en un UPDATE que no
    ''' cambia nada, la columna y el trigger que la pone en cada escritura normal. Sin esto
    ''' un cambio de una fila de catalogo queda invisible para la proxima bajada.
    ''' Idempotente y sin datos.</summary>
    Public Sub AsegurarFechasCatalogo(cn As NpgsqlConnection)
        ' Landing sets teltarel.sync_aterrizando to 'on' to keep the incoming updated_at.
        ' current_setting with missing_ok returns NULL when the setting was never set, hence the
        ' COALESCE. An UPDATE that changes no column keeps its old timestamp.
        Using cmd As New NpgsqlCommand("CREATE OR REPLACE FUNCTION teltarel_tocar_updated_at() RETURNS trigger LANGUAGE plpgsql AS $f$
             BEGIN
               IF COALESCE(current_setting('teltarel.sync_aterrizando', true), '') = 'on' THEN RETURN NEW; END IF;
               IF TG_OP = 'UPDATE' AND NEW IS NOT DISTINCT FROM OLD THEN RETURN NEW; END IF;
               NEW.updated_at := CURRENT_TIMESTAMP;
               RETURN NEW;
             END $f$;", cn)
            cmd.ExecuteNonQuery()
        End Using
        For Each tabla In TablasCatalogoSinFecha
            ' Only ordinary tables in the current schema are handled. A table that is missing is
            ' skipped.
            Using cmdChk As New NpgsqlCommand("SELECT c.oid FROM pg_class c JOIN pg_namespace n ON n.oid=c.relnamespace WHERE n.nspname=current_schema() AND c.relname=@t AND c.relkind='r'", cn)
                cmdChk.Parameters.AddWithValue("@t", tabla)
                If cmdChk.ExecuteScalar() Is Nothing Then Continue For
            End Using
            ' Existing rows get the timestamp of the moment the column is added, so the next
            ' incremental export after this sends them all.
            Using cmdCol As New NpgsqlCommand("ALTER TABLE """ & tabla & """ ADD COLUMN IF NOT EXISTS updated_at timestamp DEFAULT CURRENT_TIMESTAMP", cn)
                cmdCol.ExecuteNonQuery()
            End Using
            ' CREATE TRIGGER fails if the name already exists, so the trigger is looked up first
            ' to keep repeated calls harmless.
            Using cmdChk As New NpgsqlCommand("SELECT 1 FROM pg_trigger g JOIN pg_class c ON c.oid=g.tgrelid JOIN pg_namespace n ON n.oid=c.relnamespace
                 WHERE n.nspname=current_schema() AND c.relname=@t AND g.tgname='tr_teltarel_updated_at'", cn)
                cmdChk.Parameters.AddWithValue("@t", tabla)
                If cmdChk.ExecuteScalar() IsNot Nothing Then Continue For
            End Using
            Using cmdTr As New NpgsqlCommand("CREATE TRIGGER tr_teltarel_updated_at BEFORE INSERT OR UPDATE ON """ & tabla & """ FOR EACH ROW EXECUTE FUNCTION teltarel_tocar_updated_at()", cn)
                cmdTr.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Condicion SQL de las filas escritas por una transaccion igual o mas nueva que
    ''' la del XID dado. El contador de xmin es de 32 bits y da la vuelta: por eso se
    ''' compara con aritmetica modular sobre 2^32 y no por el numero directo. Una
    ''' diferencia menor que la mitad de 2^32 es igual o mas nuevo.
    ''' </summary>
    Friend Function XminIgualOMasNuevo(xid8 As Long) As String
        ' The XID can exceed 32 bits while xmin is 32 bits, so only the low 32 bits are compared.
        ' For example, 4294967300 becomes 4. Then xmin 10 gives (10-4+2^32) % 2^32 = 6, which is
        ' below 2^31 and so counts as newer. xmin 3 gives 4294967295, which is at least 2^31 and
        ' so counts as older.
        Dim x As Long = xid8 Mod 4294967296   ' la pista llega en XID de 64 bits
        Return "(" & "((" &
                "xmin::text::bigint - " & x & " + 4294967296" &
                ") % 4294967296) < 2147483648" &
            ")"
    End Function

    ''' <summary>Arma una tabla del bloque con la foto de XID: lo nuevo desde la marca y,
    ''' por debajo de ella, lo que cambio de version o escribio una transaccion igual o
    ''' mas nueva que la foto anterior.</summary>
    Private Sub ArmarTablaExacta(cn As NpgsqlConnection, tx As NpgsqlTransaction, paquete As PaqueteSyncDTO, tabla As String, marca As Long, desde As Long, hasta As Long, maxFilasPorTabla As Integer, sitioDestinoId As Integer, tardias As String)
        ' Unlike the first upload there is no resend window here. Rows below the marker are caught
        ' by version or by the xmin condition instead.
        Dim ventanaId As Long = Math.Max(desde - 1, marca)
        Dim t As TablaSyncDTO = LeerTabla(cn, tx, tabla, $"id > {ventanaId} AND id >= {desde} AND id < {hasta}", maxFilasPorTabla, ColumnasLectura.SinBinarios, "id", 0L)
        t.Truncada = (maxFilasPorTabla > 0 AndAlso t.Filas.Count >= maxFilasPorTabla)
        ' The column check comes from the schema, while idxVers comes from the columns actually
        ' read, so both must agree before a version is set.
        Dim tieneVersion As Boolean = TieneColumna(cn, tabla, "sync_version")
        ' 0 si la tabla no tiene control de versiones.
        Dim marcaVer As Long = If(tieneVersion, ObtenerMarca(cn, sitioDestinoId, tabla & MarcaVersion, "SUBE"), 0)

        Dim cuerpoTardias As String = If(tieneVersion, $"(sync_version > {marcaVer} OR {tardias})", tardias)
        ' Ordering by sync_version means a truncated read keeps the lowest versions, which matches
        ' the version chosen as UltimaVersion.
        Dim paqueteTardias As TablaSyncDTO = LeerTabla(cn, tx, tabla, $"id >= {desde} AND id <= {ventanaId} AND {cuerpoTardias}", maxFilasPorTabla, ColumnasLectura.SinBinarios, If(tieneVersion, "sync_version", "id"), 0L)
        Dim truncTardias As Boolean = (maxFilasPorTabla > 0 AndAlso paqueteTardias.Filas.Count >= maxFilasPorTabla)
        Dim idxVers As Integer = t.Columnas.IndexOf("sync_version")
        If tieneVersion AndAlso idxVers >= 0 Then
            Dim maxVersNuevo As Long = MayorLargo(t, idxVers)
            Dim maxVersTardias As Long = MayorLargo(paqueteTardias, idxVers)
            t.UltimaVersion = If(truncTardias, maxVersTardias, Math.Max(marcaVer, Math.Max(maxVersNuevo, maxVersTardias)))
        End If
        t.Filas.AddRange(paqueteTardias.Filas)
        If paqueteTardias.UltimoId > t.UltimoId Then t.UltimoId = paqueteTardias.UltimoId
        t.Truncada = t.Truncada OrElse truncTardias
        If t.Filas.Count > 0 Then
            paquete.Tablas.Add(t)
            paquete.TotalFilas += t.Filas.Count
        End If
    End Sub

    ''' <summary>El mayor numero de una columna entre las filas de una tabla leida.</summary>
    Friend Function MayorLargo(t As TablaSyncDTO, indice As Integer) As Long
        ' Returns 0 for an empty table, for nulls, for non-numeric values and for negative values.
        Dim maximo As Long = 0
        For Each fila In t.Filas
            Dim v As Long
            If indice < fila.Length AndAlso fila(indice) IsNot Nothing AndAlso Long.TryParse(fila(indice), v) AndAlso v > maximo Then maximo = v
        Next
        Return maximo
    End Function

    ''' <summary>
    ''' Suma al paquete del ALTA las filas de catalogo nacidas en el bloque de este sitio
    ''' que los hechos referencian por sus llaves foraneas. Una segunda pasada alcanza
    ''' las referencias de lo incorporado en la primera.
    ''' </summary>
    Private Sub ArrastrarLoNacidoAqui(cn As NpgsqlConnection, tx As NpgsqlTransaction, paquete As PaqueteSyncDTO, desde As Long, hasta As Long)
        ' Only two passes are made, so a reference three levels away from a fact table is not
        ' followed.
        For pasada As Integer = 1 To 2
            Dim incorporadas As New List(Of TablaSyncDTO)
            For Each t In paquete.Tablas.ToList()
                For Each fk In LlavesForaneasDe(cn, tx, t.Tabla)
                    ' A table already in the package or already added in this pass is not read
                    ' again.
                    If paquete.Tablas.Any(Function(x) x.Tabla.Equals(fk.TablaDestino, StringComparison.OrdinalIgnoreCase)) Then Continue For
                    If incorporadas.Any(Function(x) x.Tabla.Equals(fk.TablaDestino, StringComparison.OrdinalIgnoreCase)) Then Continue For
                    ' Fact tables are never pulled in as catalogue, even when a foreign key points
                    ' at them.
                    If SincronizacionPos.TablasHechos.Contains(fk.TablaDestino, StringComparer.OrdinalIgnoreCase) Then Continue For
                    Dim idxFk As Integer = t.Columnas.FindIndex(Function(c) c.Equals(fk.ColumnaOrigen, StringComparison.OrdinalIgnoreCase))
                    If idxFk < 0 Then Continue For
                    Dim origen As List(Of String) = t.Filas _
                        .Select(Function(f) f(idxFk)) _
                        .Where(Function(v) Not String.IsNullOrEmpty(v)) _
                        .Distinct() _
                        .Where(Function(v) EsIdDelBloque(v, desde, hasta)) _
                        .ToList()
                    If origen.Count = 0 Then Continue For
                    ' Every value has passed Long.TryParse in EsIdDelBloque, so only integers
                    ' reach this IN list.
                    Dim lista As String = String.Join(",", origen)
                    ' The row limit equals the number of distinct ids, which is enough for a
                    ' unique target column.
                    Dim nuevo As TablaSyncDTO = LeerTabla(cn, tx, fk.TablaDestino,
                        $"{fk.ColumnaDestino} IN ({lista})", origen.Count, ColumnasLectura.Todas, "id", 0L)
                    If nuevo.Filas.Count > 0 Then
                        incorporadas.Add(nuevo)
                    End If
                Next
            Next
            If incorporadas.Count = 0 Then Exit For
            ' Inserting at index 0 puts referenced parents ahead of the tables that point to them,
            ' so they land first. The second pass goes ahead of the first.
            paquete.Tablas.InsertRange(0, incorporadas)
            paquete.TotalFilas += incorporadas.Sum(Function(x) x.Filas.Count)
        Next
    End Sub

    Private Function LlavesForaneasDe(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String) As List(Of FkSalida)
        Dim resultado As New List(Of FkSalida)
        ' Solo FK de una columna: con compuestas la correspondencia se pierde.
        Using cmd As New NpgsqlCommand("SELECT a.attname, cl.relname, ad.attname " &
             " FROM pg_constraint c " &
             " JOIN pg_class cl ON cl.oid = c.confrelid " &
             " JOIN pg_attribute a ON a.attrelid = c.conrelid AND a.attnum = c.conkey[1] " &
             " JOIN pg_attribute ad ON ad.attrelid = c.confrelid AND ad.attnum = c.confkey[1]" &
             " WHERE c.contype = 'f' AND c.conrelid = to_regclass(@t) " &
             "  AND array_length(c.conkey, 1) = 1", cn, tx)
            cmd.Parameters.AddWithValue("@t", tabla)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    resultado.Add(New FkSalida With {
                        .ColumnaOrigen = rd.GetString(0), .TablaDestino = rd.GetString(1), .ColumnaDestino = rd.GetString(2)})
                End While
            End Using
        End Using
        Return resultado
    End Function

    Private Function EsIdDelBloque(valor As String, desde As Long, hasta As Long) As Boolean
        Dim n As Long
        If Not Long.TryParse(valor, n) Then Return False
        Return n >= desde AndAlso n < hasta
    End Function

    ''' <summary>
    ''' Arma el paquete del catalogo para un sitio: cada tabla de catalogo que no es
    ''' semilla del sistema, con el filtro del sitio y, si hay fecha, solo lo cambiado
    ''' desde entonces. A los usuarios les agrega el codigo de su perfil.
    ''' </summary>
    Public Function ArmarPaqueteCatalogo(sitio As SitioSyncDTO, maxFilasPorTabla As Integer, Optional desde As DateTime? = Nothing) As PaqueteSyncDTO
        Dim paquete As New PaqueteSyncDTO With {.SitioCodigo = sitio.Codigo}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction(System.Data.IsolationLevel.RepeatableRead)
                ' The time comes from the server inside the same transaction, not from the local
                ' clock.
                Using cmdHora As New NpgsqlCommand("SELECT CURRENT_TIMESTAMP", cn, tx)
                    paquete.Generado = Convert.ToDateTime(cmdHora.ExecuteScalar())
                End Using
                For Each entrada In TablasCatalogo
                    ' Seed tables of the system are never exported.
                    If TablasSemillaSistema.Contains(entrada.Item1) Then Continue For
                    Dim filtro As String = ResolverFiltro(cn, entrada.Item1, entrada.Item2, sitio)
                    ' Nothing skips the table entirely. An empty string means it is read without a
                    ' site filter.
                    If filtro Is Nothing Then Continue For
                    Dim incremental As String = FiltroIncremental(cn, entrada.Item1, desde)
                    If incremental <> "" Then
                        filtro = If(filtro = "", incremental, filtro & " AND " & incremental)
                    End If
                    Dim t As TablaSyncDTO = LeerTabla(cn, tx, entrada.Item1, filtro, maxFilasPorTabla, ColumnasLectura.Todas, "id", 0L)
                    ' Only sis_usuarios carries the profile code.
                    If t.Tabla.Equals("sis_usuarios", StringComparison.OrdinalIgnoreCase) Then
                        AgregarCodigoDePerfil(cn, tx, t)
                    End If
                    If t.Filas.Count > 0 Then
                        paquete.Tablas.Add(t)
                        paquete.TotalFilas += t.Filas.Count
                    End If
                Next
                tx.Commit()
            End Using
        End Using
        Return paquete
    End Function

    ''' <summary>Condicion de lo cambiado desde una fecha, con dos minutos de margen,
    ''' segun las columnas de fecha que tenga la tabla. Vacia si no hay fecha o columnas.</summary>
    Private Function FiltroIncremental(cn As NpgsqlConnection, tabla As String, desde As DateTime?) As String
        If Not desde.HasValue Then Return ""
        Dim tieneUpdated As Boolean = TieneColumna(cn, tabla, "updated_at")
        Dim tieneCreated As Boolean = TieneColumna(cn, tabla, "created_at")
        If Not tieneUpdated AndAlso Not tieneCreated Then Return ""
        Dim fecha As DateTime = desde.Value
        ' For example, desde 10:00:00 filters on > 09:58:00, so rows changed in those two minutes
        ' are sent again.
        fecha = fecha.AddMinutes(-2)
        ' The invariant culture keeps the literal in a format PostgreSQL parses whatever the
        ' machine's locale is.
        Dim texto As String = fecha.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        ' When both columns exist updated_at wins, and created_at is used only where updated_at is
        ' NULL.
        Return If(tieneUpdated AndAlso tieneCreated, "COALESCE(updated_at, created_at)", If(tieneUpdated, "updated_at", "created_at")) & " > TIMESTAMP '" & texto & "'"
    End Function

    ''' <summary>Columnas para armar una clave minima de codigos de articulo.</summary>
    Private Function ColumnasDeArticulo(cn As NpgsqlConnection, tabla As String) As List(Of String)
        Dim columnas As New List(Of String)
        Try
            ' las FK reales de la tabla que apuntan a catalogo de articulos
            Using cmd As New NpgsqlCommand("SELECT c.column_name
                   FROM pg_constraint k
                   JOIN pg_class src ON src.oid = k.conrelid
                   JOIN pg_class dst ON dst.oid = k.confrelid
                   JOIN unnest(k.conkey) WITH ORDINALITY AS u(attnum, ord) ON TRUE
                   JOIN information_schema.columns c
                     ON c.table_name = src.relname
                    AND c.ordinal_position = u.attnum
                  WHERE k.contype = 'f' AND src.relname = @t AND dst.relname = 'cat_articulos'
                  ORDER BY c.column_name", cn)
                cmd.Parameters.AddWithValue("@t", tabla)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        columnas.Add(rd.GetString(0))
                    End While
                End Using
            End Using
        Catch
        End Try
        ' An empty list, including one left empty by an error in the lookup, falls back to
        ' articulo_id when that column exists.
        If columnas.Count = 0 AndAlso TieneColumna(cn, tabla, "articulo_id") Then
            columnas.Add("articulo_id")
        End If
        Return columnas
    End Function

    ''' <summary>Le agrega a un paquete de usuarios el codigo del perfil de cada fila. El
    ''' numero de perfil cambia entre sitios, asi que en el disco del origen no sirve: el
    ''' destino lo traduce por el codigo al aterrizar. La fila lleva perfil_id + codigo y
    ''' el codigo viaja TODAS las veces, no solo al crearla, para que traiga sola el
    ''' recupero de un usuario borrado logicamente.</summary>
    Private Sub AgregarCodigoDePerfil(cn As NpgsqlConnection, tx As NpgsqlTransaction, t As TablaSyncDTO)
        Dim idxPerfil As Integer = t.Columnas.IndexOf("perfil_id")
        ' A table that already carries the code column is left alone so the column is never added
        ' twice.
        If idxPerfil < 0 OrElse t.Columnas.Contains(SincronizacionPos.ColumnaCodigoPerfil) Then Return
        Dim codigoPorId As New Dictionary(Of String, String)
        Using cmd As New NpgsqlCommand("SELECT id::text, codigo FROM sis_perfiles", cn, tx)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    ' Profiles with a null code are left out, so their users travel without a
                    ' code.
                    If Not rd.IsDBNull(1) Then codigoPorId(rd.GetString(0)) = rd.GetString(1)
                End While
            End Using
        End Using
        t.Columnas.Add(SincronizacionPos.ColumnaCodigoPerfil)
        t.Tipos.Add("varchar")
        For f As Integer = 0 To t.Filas.Count - 1
            Dim filaVieja As String() = t.Filas(f)
            ' In Visual Basic the bound is the upper index, so this array is one slot longer than
            ' the old row, leaving room for the code.
            Dim filaNueva As String() = New String(filaVieja.Length) {}
            Array.Copy(filaVieja, filaNueva, filaVieja.Length)
            Dim codigo As String = Nothing
            ' A null perfil_id or an unknown id leaves the code as Nothing.
            If filaVieja(idxPerfil) IsNot Nothing Then codigoPorId.TryGetValue(filaVieja(idxPerfil), codigo)
            filaNueva(filaVieja.Length) = codigo
            t.Filas(f) = filaNueva
        Next
    End Sub

    ''' <summary>Toma de una tabla ya traducida por el ID el perfil_id que le toca con
    ''' el codigo que trae. Una traduccion sin resultado deja el perfil en blanco: el
    ''' perfil que avisa es el del catalogo entrante, no el que el destino tenia a mano.</summary>
    Private Sub TraducirPerfilPorCodigo(cn As NpgsqlConnection, tx As NpgsqlTransaction, t As TablaSyncDTO)
        Dim idxPerfil As Integer = t.Columnas.IndexOf("perfil_id")
        Dim idxCodigo As Integer = t.Columnas.IndexOf(SincronizacionPos.ColumnaCodigoPerfil)
        If idxPerfil < 0 OrElse idxCodigo < 0 Then Return
        ' Codes match ignoring case. If two profiles share a code, the last one read wins.
        Dim idPorCodigo As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New NpgsqlCommand("SELECT codigo, id::text FROM sis_perfiles WHERE codigo IS NOT NULL", cn, tx)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    idPorCodigo(rd.GetString(0)) = rd.GetString(1)
                End While
            End Using
        End Using
        For Each fila In t.Filas
            Dim codigo As String = fila(idxCodigo)
            ' Rows without a code keep the perfil_id they arrived with.
            If String.IsNullOrEmpty(codigo) Then Continue For
            Dim destino As String = Nothing
            ' A code unknown at the destination blanks the perfil_id instead of keeping the
            ' incoming number.
            fila(idxPerfil) = If(idPorCodigo.TryGetValue(codigo, destino), destino, Nothing)
        Next
    End Sub

    ''' <summary>La baja del catalogo deja pasar todo el listado de no borrados en el sitio
    ''' local. Una sucursal lo compone todo de lo que se le subio, asi que ese listado se
    ''' confunde con el catalogo entero que la fundo y el destino lo borra de viejo las
    ''' altas en su propia fuente: las sucursales hermanas sacando lo que no es suyo y el
    ''' administrador a la misma medida que su catalogo. La convivencia se busca en las
    ''' sucursales que maneja el sitio que recibe y no en la empresa entera, porque asi
    ''' conviven en la misma maquina quienes se bajaron por empresa y quienes se bajaron
    ''' sucursal por sucursal, siendo las mismas. No sacar nunca las propias deja
    ''' auto-inhibirse al administrador y caerse el bloqueo de no desactivarse a si mismo.</summary>
    Private Function CondicionUsuarioBaja(prefijo As String, sitio As SitioSyncDTO) As String
        Dim sucursales As String = SubconsultaSucursales(sitio)
        ' A user passes if any of these holds: no branch, an own branch in the set, access to all
        ' branches, or an assignment to a branch in the set.
        Return "(" & prefijo & "sucursal_id IS NULL OR " & prefijo & "sucursal_id IN " & sucursales & " OR " & prefijo & "acceso_todas_sucursales OR " & prefijo & "id IN (SELECT a.usuario_id FROM sis_usuario_sucursales a WHERE a.sucursal_id IN " & sucursales & "))"
    End Function

    Private Function SubconsultaSucursales(sitio As SitioSyncDTO) As String
        ' Company-wide scope needs both the flag and an EmpresaId. Otherwise the site's own branch
        ' list is used.
        If sitio.TodasLasSucursalesDeLaEmpresa AndAlso sitio.EmpresaId.HasValue Then
            Return "(SELECT id FROM sis_sucursales WHERE empresa_id = " & sitio.EmpresaId.Value & ")"
        End If
        Return "(SELECT sucursal_id FROM sync_sitio_sucursales WHERE sitio_id = " & sitio.Id & ")"
    End Function

    ''' <summary>Un sitio recien promovido a maestro trae la tabla de sitios que le
    ''' hereda el origen con su propio alcance. El nuevo no ambiciona las mismas: toma
    ''' el catalogo entero, que la fundacion siembra de TODAS las sucursales de la
    ''' empresa, y las recorta recien cuando se enumere a si mismo como CENTRAL.</summary>
    Public Function SitioParaFundar(cn As Npgsql.NpgsqlConnection, local As SitioSyncDTO) As SitioSyncDTO
        Dim empresaId As Integer = 0
        ' The company with the lowest id is taken.
        Using cmd As New Npgsql.NpgsqlCommand("SELECT id FROM tes_empresas ORDER BY id LIMIT 1", cn)
            Dim v As Object = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso Not Convert.IsDBNull(v) Then empresaId = Convert.ToInt32(v)
        End Using
        If empresaId <= 0 Then
            Throw New InvalidOperationException("Esta base no tiene ninguna empresa registrada: no hay catalogo que fundar.")
        End If
        ' Every field is copied from the local site except the scope, which is forced to the whole
        ' company.
        Return New SitioSyncDTO With {
            .Id = local.Id,
            .Codigo = local.Codigo,
            .Nombre = local.Nombre,
            .EsCentral = local.EsCentral,
            .EsLocal = local.EsLocal,
            .BloqueId = local.BloqueId,
            .UrlCentral = local.UrlCentral,
            .EmpresaId = empresaId,
            .TodasLasSucursalesDeLaEmpresa = True
        }
    End Function

#End Region

End Module
