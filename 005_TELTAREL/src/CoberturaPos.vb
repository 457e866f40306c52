' Reads and writes the per-form coverage board kept in sis_formularios and sis_videos through
' Npgsql. Obtener lists active forms with their API/GUI/Web flags, three resolution states with
' dates and versions, and a summary of their help videos. SembrarResoluciones and SembrarVideos
' load resoluciones.json and videos.json from a folder into those tables. VideosParaSesion returns
' the videos the current session may watch, and Marcar records progress made from the app. Each
' method opens and closes its own connection, and none runs in a transaction, so a failure partway
' through keeps the rows already written.
Imports Npgsql
Imports System.Text.Json

''' <summary>
''' Cobertura POS (permiso sisModulos) — el "tablero" de qué está hecho por formulario:
''' Api/Gui, resoluciones 3 estados, y el video de ayuda generado (sis_videos + JSON).
''' Lee lo que la cobertura/sembrar dejaron en sis_formularios / sis_videos.
''' </summary>
Public Class CoberturaPos

    Public Const Permiso As String = "sisModulos"

    ''' <summary>Catálogo de formularios (sis_formularios) con su cobertura.</summary>
    Public Shared Function Obtener() As List(Of CoberturaFormularioDTO)
        Dim lista As New List(Of CoberturaFormularioDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The correlated subqueries summarise sis_videos per form: process names are joined
            ' with " | " in orden order, and the latest recording date and the largest version
            ' string are taken. COALESCE(activo, TRUE) treats a null flag as active. Forms with no
            ' category sort under 'zzz', which places them after most category names.
            Using command As New NpgsqlCommand("SELECT nombre_formulario, COALESCE(descripcion,''), COALESCE(categoria,'(sin categoria)'),
                        tiene_api, tiene_gui, tiene_web, opt_1024x768, opt_1366x768, opt_1920x1080,
                        opt_1024x768_en, opt_1366x768_en, opt_1920x1080_en,
                        COALESCE(opt_1024x768_version,''), COALESCE(opt_1366x768_version,''), COALESCE(opt_1920x1080_version,''),
                        COALESCE(opt_pantalla,''), opt_por_revisar,
                        COALESCE((SELECT string_agg(v.proceso, ' | ' ORDER BY v.orden) FROM sis_videos v WHERE v.permiso = nombre_formulario),''),
                        (SELECT MAX(v.grabado) FROM sis_videos v WHERE v.permiso = nombre_formulario),
                        COALESCE((SELECT MAX(v.version) FROM sis_videos v WHERE v.permiso = nombre_formulario),'')
                 FROM sis_formularios
                 WHERE COALESCE(activo, TRUE)
                 ORDER BY COALESCE(categoria,'zzz'), descripcion, nombre_formulario", cn)
                ' The text columns are wrapped in COALESCE in the query, so GetString never meets
                ' a null there; only the date columns (9, 10, 11, 18) need IsDBNull checks.
                Using rd As NpgsqlDataReader = command.ExecuteReader()
                    While rd.Read()
                        lista.Add(New CoberturaFormularioDTO With {
                            .NombreFormulario = rd.GetString(0),
                            .Descripcion = rd.GetString(1),
                            .Categoria = rd.GetString(2),
                            .TieneApi = rd.GetBoolean(3),
                            .TieneGui = rd.GetBoolean(4),
                            .TieneWeb = rd.GetBoolean(5),
                            .Opt1024x768 = rd.GetBoolean(6),
                            .Opt1366x768 = rd.GetBoolean(7),
                            .Opt1920x1080 = rd.GetBoolean(8),
                            .Opt1024x768En = If(rd.IsDBNull(9), CType(Nothing, Date?), rd.GetDateTime(9)),
                            .Opt1366x768En = If(rd.IsDBNull(10), CType(Nothing, Date?), rd.GetDateTime(10)),
                            .Opt1920x1080En = If(rd.IsDBNull(11), CType(Nothing, Date?), rd.GetDateTime(11)),
                            .Opt1024x768Version = rd.GetString(12),
                            .Opt1366x768Version = rd.GetString(13),
                            .Opt1920x1080Version = rd.GetString(14),
                            .OptPantalla = rd.GetString(15),
                            .OptPorRevisar = rd.GetBoolean(16),
                            .OptVideo = rd.GetString(17),
                            .OptVideoEn = If(rd.IsDBNull(18), CType(Nothing, Date?), rd.GetDateTime(18)),
                            .OptVideoVersion = rd.GetString(19)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Siembra las resoluciones (resoluciones.json) en la cobertura. Por cada formulario el
    ''' JSON trae 3 estados [1024,1366,1920] (r), y opcionalmente su fecha (en) y su version.
    ''' Las marca como hechas, guarda la fecha y la version; "pantalla" fija la pantalla óptima y
    ''' "revisar" el por revisar (solo si traen valor).</summary>
    Public Shared Function SembrarResoluciones(carpeta As String) As Integer
        ' The file sits at a fixed name inside the given folder; if it is absent the method
        ' returns 0 and the database is not touched.
        Dim ruta As String = IO.Path.Combine(carpeta, "resoluciones.json")
        If Not IO.File.Exists(ruta) Then Return 0
        Dim doc As JsonDocument = JsonDocument.Parse(IO.File.ReadAllText(ruta, Text.Encoding.UTF8))
        Dim n As Integer = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Each top-level property name is a form name matched against nombre_formulario, and
            ' its value is either the old or the new format described below.
            For Each prop In doc.RootElement.EnumerateObject()
                Dim e() As Boolean = Nothing
                ' Each array has three slots, 0 to 2, for the 1024, 1366 and 1920 resolutions in
                ' that order. All slots start as DBNull, so a resolution without a date or version
                ' sends NULL and keeps what is stored.
                Dim fechas(2) As Object, versiones(2) As Object
                Dim pantallaTxt As Object = DBNull.Value, revisar As Object = DBNull.Value
                For i As Integer = 0 To 2
                    fechas(i) = DBNull.Value
                    versiones(i) = DBNull.Value
                Next
                ' Formato nuevo con estados por resolucion: { "r": [bool,bool,bool], "en": [fecha|null,...], "version": [str|null,...], "pantalla": "...", "revisar": bool }
                ' Formato viejo: "formulario": [estado1024, estado1366, estado1920]
                If prop.Value.ValueKind = JsonValueKind.Array AndAlso prop.Value.GetArrayLength() = 3 Then
                    ' GetBoolean throws on any non-boolean element, which aborts the whole run.
                    ' The jump skips the optional fields, so old-format entries only OR in the
                    ' three flags and leave dates, versions, pantalla and revisar as they are.
                    e = prop.Value.EnumerateArray().Select(Function(x) x.GetBoolean()).ToArray() : GoTo Guardar
                End If
                If prop.Value.ValueKind <> JsonValueKind.Object Then Continue For
                Dim r As JsonElement
                ' An object without an "r" array of exactly three items is skipped entirely, even
                ' if it carries dates or versions.
                If Not prop.Value.TryGetProperty("r", r) OrElse r.ValueKind <> JsonValueKind.Array OrElse r.GetArrayLength() <> 3 Then Continue For
                e = r.EnumerateArray().Select(Function(x) x.GetBoolean()).ToArray()
                If prop.Value.TryGetProperty("en", r) AndAlso r.ValueKind = JsonValueKind.Array Then
                    Dim i As Integer = 0
                    For Each x In r.EnumerateArray()
                        Dim f As DateTime
                        ' Only the first three elements are used. A non-string or unparsable date
                        ' leaves that slot NULL, and the invariant culture makes parsing
                        ' independent of the machine's locale.
                        If i < 3 AndAlso x.ValueKind = JsonValueKind.String AndAlso DateTime.TryParse(x.GetString(), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, f) Then fechas(i) = f
                        i += 1
                    Next
                End If
                If prop.Value.TryGetProperty("version", r) AndAlso r.ValueKind = JsonValueKind.Array Then
                    Dim i As Integer = 0
                    For Each x In r.EnumerateArray()
                        ' Versions are positional like the dates. A version with no matching date
                        ' is never applied, because the UPDATE only writes a version when its date
                        ' is set.
                        If i < 3 AndAlso x.ValueKind = JsonValueKind.String Then versiones(i) = x.GetString()
                        i += 1
                    Next
                End If
                If prop.Value.TryGetProperty("pantalla", r) AndAlso r.ValueKind = JsonValueKind.String Then pantallaTxt = r.GetString()
                ' "revisar" is taken only when it is a JSON boolean; anything else leaves the
                ' stored flag alone through the COALESCE in the UPDATE.
                If prop.Value.TryGetProperty("revisar", r) AndAlso (r.ValueKind = JsonValueKind.True OrElse r.ValueKind = JsonValueKind.False) Then revisar = r.GetBoolean()
Guardar:
                ' Flags are OR-ed, so a stored True is never cleared by a False in the file.
                ' Version and date move together, and only forward. With stored date D1 and file
                ' date D2 later than D1, the version becomes the file's and GREATEST yields D2. If
                ' D2 is earlier, both stay. A NULL file date keeps both, because GREATEST ignores
                ' NULLs. Every CASE reads the row's values from before the update, so the order of
                ' the SET clauses does not matter.
                Using command As New NpgsqlCommand("UPDATE sis_formularios SET opt_1024x768 = opt_1024x768 OR @a, opt_1366x768 = opt_1366x768 OR @b,
                            opt_1920x1080 = opt_1920x1080 OR @c,
                            opt_1024x768_version = CASE WHEN @e1 IS NOT NULL AND (opt_1024x768_en IS NULL OR @e1 > opt_1024x768_en) THEN @v1 ELSE opt_1024x768_version END,
                            opt_1366x768_version = CASE WHEN @e2 IS NOT NULL AND (opt_1366x768_en IS NULL OR @e2 > opt_1366x768_en) THEN @v2 ELSE opt_1366x768_version END,
                            opt_1920x1080_version = CASE WHEN @e3 IS NOT NULL AND (opt_1920x1080_en IS NULL OR @e3 > opt_1920x1080_en) THEN @v3 ELSE opt_1920x1080_version END,
                            opt_1024x768_en = GREATEST(opt_1024x768_en, @e1), opt_1366x768_en = GREATEST(opt_1366x768_en, @e2),
                            opt_1920x1080_en = GREATEST(opt_1920x1080_en, @e3),
                            opt_pantalla = COALESCE(@p, opt_pantalla), opt_por_revisar = COALESCE(@rv, opt_por_revisar)
                     WHERE nombre_formulario=@n", cn)
                    command.Parameters.AddWithValue("@a", e(0))
                    command.Parameters.AddWithValue("@b", e(1))
                    command.Parameters.AddWithValue("@c", e(2))
                    For i As Integer = 0 To 2
                        ' The declared types let PostgreSQL type these parameters even when they
                        ' carry DBNull, which the IS NOT NULL tests and GREATEST rely on.
                        command.Parameters.Add("@e" & (i + 1), NpgsqlTypes.NpgsqlDbType.Timestamp).Value = fechas(i)
                        command.Parameters.Add("@v" & (i + 1), NpgsqlTypes.NpgsqlDbType.Varchar).Value = versiones(i)
                    Next
                    command.Parameters.Add("@p", NpgsqlTypes.NpgsqlDbType.Varchar).Value = pantallaTxt
                    command.Parameters.Add("@rv", NpgsqlTypes.NpgsqlDbType.Boolean).Value = revisar
                    command.Parameters.AddWithValue("@n", prop.Name)
                    ' The count is of matched rows, so forms named in the JSON but missing from
                    ' sis_formularios add 0.
                    n += command.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return n
    End Function

    ''' <summary>Siembra los videos (videos.json, del exportar) en sis_videos, clave = nombre.</summary>
    Public Shared Function SembrarVideos(carpeta As String) As Integer
        Dim ruta As String = IO.Path.Combine(carpeta, "videos.json")
        ' If the file is missing, it returns 0 before the delete below, so a missing file leaves
        ' sis_videos untouched.
        If Not IO.File.Exists(ruta) Then Return 0
        Dim doc As JsonDocument = JsonDocument.Parse(IO.File.ReadAllText(ruta, Text.Encoding.UTF8))
        Dim n As Integer = 0
        ' Collects every key that reaches the upsert. Keys absent from this list are deleted at
        ' the end.
        Dim clavesJson As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            For Each prop In doc.RootElement.EnumerateObject()
                Dim v As JsonElement = prop.Value
                If v.ValueKind <> JsonValueKind.Object Then Continue For
                ' Helper that returns the named property's string value, or DBNull when it is
                ' missing or not a string. Its result can go straight into a parameter.
                Dim dato = Function(nombre As String) As Object
                               Dim e As JsonElement
                               If v.TryGetProperty(nombre, e) AndAlso e.ValueKind = JsonValueKind.String Then Return e.GetString()
                               Return DBNull.Value
                           End Function
                Dim perm = dato("permiso")
                Dim video = dato("video")
                Dim proceso = dato("proceso")
                ' Entries lacking permiso, video or proceso as strings are skipped and not added
                ' to clavesJson, so an existing row with that key is deleted below.
                If IsDBNull(perm) OrElse IsDBNull(video) OrElse IsDBNull(proceso) Then Continue For
                ' fecha: "en" si trae, si no NULL
                Dim grabado As Object = DBNull.Value
                Dim fecha As DateTime
                ' A missing or unparsable "en" leaves grabado NULL. Under the upsert's WHERE, a
                ' NULL date always overwrites the existing row.
                If Not IsDBNull(dato("en")) AndAlso DateTime.TryParse(CStr(dato("en")), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                    grabado = fecha
                End If
                Dim tambien As Object = DBNull.Value
                Dim te As JsonElement
                If v.TryGetProperty("tambien", te) AndAlso te.ValueKind = JsonValueKind.Array Then
                    ' Only string items are kept, joined with commas; VideosParaSesion later
                    ' splits this list on commas and trims each name. An empty array stores no
                    ' names.
                    tambien = String.Join(",", te.EnumerateArray().Where(Function(x) x.ValueKind = JsonValueKind.String).Select(Function(x) x.GetString()))
                End If
                ' orden: el "orden" del JSON; si no, 0
                Dim orden As Integer = 0, oe As JsonElement
                If v.TryGetProperty("orden", oe) AndAlso oe.ValueKind = JsonValueKind.Number Then orden = oe.GetInt32()
                ' The key is recorded before the upsert, so a row whose update is refused by the
                ' date check is still kept by the delete.
                clavesJson.Add(prop.Name)
                ' On a key conflict the row is replaced only if neither date is NULL-blocked and
                ' the incoming date is not older. If the stored date is D1 and the file brings an
                ' earlier D0, the row is left as it was. That skip affects 0 rows and adds nothing
                ' to n.
                Using command As New NpgsqlCommand("INSERT INTO sis_videos (clave, permiso, proceso, url_pc, url_celular, tambien, grabado, version, orden, modulo)
                     VALUES (@c, @p, @pro, @v, @cel, @t, @e, @ver, @o, @mod)
                     ON CONFLICT (clave) DO UPDATE SET permiso=EXCLUDED.permiso, proceso=EXCLUDED.proceso, url_pc=EXCLUDED.url_pc, modulo=EXCLUDED.modulo,
                        url_celular=EXCLUDED.url_celular, tambien=EXCLUDED.tambien, grabado=EXCLUDED.grabado, version=EXCLUDED.version, orden=EXCLUDED.orden
                     WHERE sis_videos.grabado IS NULL OR EXCLUDED.grabado IS NULL OR EXCLUDED.grabado >= sis_videos.grabado", cn)
                    command.Parameters.AddWithValue("@c", prop.Name)
                    command.Parameters.AddWithValue("@p", perm)
                    command.Parameters.AddWithValue("@pro", proceso)
                    command.Parameters.AddWithValue("@v", video)
                    command.Parameters.Add("@cel", NpgsqlTypes.NpgsqlDbType.Varchar).Value = dato("celular")
                    command.Parameters.Add("@t", NpgsqlTypes.NpgsqlDbType.Varchar).Value = tambien
                    command.Parameters.Add("@e", NpgsqlTypes.NpgsqlDbType.Timestamp).Value = grabado
                    command.Parameters.Add("@ver", NpgsqlTypes.NpgsqlDbType.Varchar).Value = dato("version")
                    command.Parameters.AddWithValue("@o", orden)
                    command.Parameters.Add("@mod", NpgsqlTypes.NpgsqlDbType.Varchar).Value = dato("modulo")
                    n += command.ExecuteNonQuery()
                End Using
            Next
            ' El JSON es la fuente de verdad: lo que no viene, se borra de la cobertura.
            Using command As New NpgsqlCommand("DELETE FROM sis_videos WHERE NOT (clave = ANY(@cs))", cn)
                ' With an empty list, ANY is false for every row, so a file with no valid entries
                ' empties sis_videos.
                command.Parameters.AddWithValue("@cs", clavesJson.ToArray())
                command.ExecuteNonQuery()
            End Using
        End Using
        ' Returns the number of rows inserted or updated, not counting the deletions.
        Return n
    End Function

    ''' <summary>Videos para la sesión: solo de los formularios a los que el usuario tiene permiso
    ''' (el permiso del video o alguno de los de "tambien").
    ''' Ordenados Módulo → orden → proceso. El "Proceso" es el del video; si viene vacío, la
    ''' funcionalidad (desc.).</summary>
    Public Shared Function VideosParaSesion() As List(Of VideoAyudaDTO)
        Dim lista As New List(Of VideoAyudaDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The LEFT JOIN keeps videos whose permiso matches no form. For those, the module
            ' falls back to '(sin categoria)' and the description to empty. The module is the
            ' video's own modulo when set, otherwise the form's category.
            Using command As New NpgsqlCommand("SELECT v.permiso, COALESCE(v.modulo, f.categoria, '(sin categoria)'), COALESCE(f.descripcion,''), v.proceso, v.url_pc,
                        COALESCE(v.url_celular,''), v.grabado, COALESCE(v.version,''), COALESCE(v.tambien,'')
                   FROM sis_videos v LEFT JOIN sis_formularios f ON f.nombre_formulario = v.permiso
                  ORDER BY COALESCE(v.modulo, f.categoria, 'zzz'), v.orden, v.proceso", cn)
                Using rd As NpgsqlDataReader = command.ExecuteReader()
                    While rd.Read()
                        Dim perm As String = rd.GetString(0)
                        ' Filtro de permiso: el formulario debe ser suyo (o uno de los compartidos)
                        Dim tambien As IEnumerable(Of String) = rd.GetString(8).Split(","c).Select(Function(x) x.Trim()).Where(Function(x) x <> "")
                        ' Filtering happens in memory after all rows are read. A video is kept if
                        ' the session has its own permiso or any one of the comma-separated names
                        ' in tambien.
                        If Not Sesion.TienePermiso(perm) AndAlso Not tambien.Any(Function(x) Sesion.TienePermiso(x)) Then Continue While
                        Dim proceso As String = rd.GetString(3), funcionalidad As String = rd.GetString(2)
                        lista.Add(New VideoAyudaDTO With {
                            .Permiso = perm,
                            .Modulo = rd.GetString(1),
                            .Funcionalidad = funcionalidad,
                            .Proceso = If(proceso <> "", proceso, funcionalidad),
                            .UrlPc = rd.GetString(4),
                            .UrlCelular = If(rd.GetString(5) <> "", rd.GetString(5), rd.GetString(4)),
                            .Fecha = If(rd.IsDBNull(6), CType(Nothing, Date?), rd.GetDateTime(6)),
                            .Version = rd.GetString(7)
                        })
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Marca lo hecho desde la app: Api/Gui/Web y las resoluciones (3 estados). Opt=Nothing no
    ''' cambia; al pasar una a True se estampa version y fecha.</summary>
    Public Shared Sub Marcar(nombreFormulario As String, api As Boolean, gui As Boolean, web As Boolean,
                             Optional opt1024 As Boolean? = Nothing, Optional opt1366 As Boolean? = Nothing, Optional opt1920 As Boolean? = Nothing)
        ' Rejects a missing name before opening a connection.
        If String.IsNullOrWhiteSpace(nombreFormulario) Then Throw New ArgumentException("Falta el formulario.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The API/GUI/Web flags are always overwritten. Each resolution uses COALESCE, so
            ' Nothing keeps its flag. In the CASE tests, both NULL and False fall through to ELSE:
            ' False clears the flag but keeps its date and version, while True stamps
            ' LOCALTIMESTAMP and @ver. por_revisar is cleared as soon as any resolution is passed
            ' as True.
            Using command As New NpgsqlCommand("UPDATE sis_formularios SET tiene_api=@a, tiene_gui=@g, tiene_web=@w,
                        opt_1024x768 = COALESCE(@o1, opt_1024x768),
                        opt_1366x768 = COALESCE(@o2, opt_1366x768),
                        opt_1920x1080 = COALESCE(@o3, opt_1920x1080),
                        opt_1024x768_en = CASE WHEN @o1 THEN LOCALTIMESTAMP ELSE opt_1024x768_en END,
                        opt_1366x768_en = CASE WHEN @o2 THEN LOCALTIMESTAMP ELSE opt_1366x768_en END,
                        opt_1920x1080_en = CASE WHEN @o3 THEN LOCALTIMESTAMP ELSE opt_1920x1080_en END,
                        opt_1024x768_version = CASE WHEN @o1 THEN @ver ELSE opt_1024x768_version END,
                        opt_1366x768_version = CASE WHEN @o2 THEN @ver ELSE opt_1366x768_version END,
                        opt_1920x1080_version = CASE WHEN @o3 THEN @ver ELSE opt_1920x1080_version END,
                        opt_por_revisar = CASE WHEN COALESCE(@o1, FALSE) OR COALESCE(@o2, FALSE) OR COALESCE(@o3, FALSE) THEN FALSE ELSE opt_por_revisar END
                 WHERE nombre_formulario=@n", cn)
                ' This fixed version string is what gets stamped on every resolution set to True
                ' by this call.
                command.Parameters.AddWithValue("@ver", "3.760")
                ' A nullable Boolean becomes DBNull when it has no value, and the explicit type
                ' keeps the NULL typed as boolean for COALESCE and the CASE tests.
                command.Parameters.Add("@o1", NpgsqlTypes.NpgsqlDbType.Boolean).Value = If(opt1024.HasValue, CType(opt1024.Value, Object), DBNull.Value)
                command.Parameters.Add("@o2", NpgsqlTypes.NpgsqlDbType.Boolean).Value = If(opt1366.HasValue, CType(opt1366.Value, Object), DBNull.Value)
                command.Parameters.Add("@o3", NpgsqlTypes.NpgsqlDbType.Boolean).Value = If(opt1920.HasValue, CType(opt1920.Value, Object), DBNull.Value)
                command.Parameters.AddWithValue("@a", api)
                command.Parameters.AddWithValue("@g", gui)
                command.Parameters.AddWithValue("@w", web)
                command.Parameters.AddWithValue("@n", nombreFormulario)
                ' Zero affected rows means no form has that name, reported as an exception rather
                ' than silently ignored.
                If command.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("No existe el formulario '" & nombreFormulario & "'.")
            End Using
        End Using
    End Sub

End Class
