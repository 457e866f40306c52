' Records user actions as rows of sis_bitacora_sistema and reads them back for the audit screens.
' RegistrarBitacora writes one row, taking the user and form from Sesion. The three read functions
' (ObtenerBitacora, ObtenerValoresFiltroBitacora, ObtenerProcesosEjecutados) derive the module
' column from the same ModuloDeTabla CASE text, so module values and module filters always agree.
' The three read functions use the same whole-day date bounds. Each of them opens its own
' connection. The schema helpers at the end are different: they run on a connection the caller has
' already opened.
Imports Npgsql
Imports Serilog

Public Module Bitacora

    ' ============================================================================
    ' BITACORA CENTRALIZADA
    ' ----------------------------------------------------------------------------
    ' Toda la app registra aqui sus acciones de usuario (crear / editar / borrar /
    ' cancelar...) via RegistrarBitacora, junto con el usuario y la pantalla
    ' (formulario). El modulo no se guarda: se DERIVA del prefijo de la tabla
    ' (entidad) con ModuloDeTabla.
    ' ============================================================================

    ''' <summary>Registra una acción de usuario en la bitacora (sis_bitacora_sistema).
    ''' Tolerante a errores: nunca interrumpe la operación que la llama.</summary>
    Public Sub RegistrarBitacora(ByVal accion As String, ByVal entidad As String, ByVal entidadId As Object, ByVal detalle As String)
        ' Opening the connection also sits inside the Try, so a failed audit write only produces a
        ' warning and the caller's operation continues.
        Try
            ' A user id of 0 is stored as NULL rather than 0, and a blank form name also becomes
            ' NULL. DirectCast to Object gives both branches of If the same type.
            Dim uId = If(Sesion.UsuarioActualID = 0, DirectCast(DBNull.Value, Object), CObj(Sesion.UsuarioActualID))
            Dim formulario = If(String.IsNullOrWhiteSpace(Sesion.FormularioActual), DirectCast(DBNull.Value, Object), CObj(Sesion.FormularioActual))
            Using cn As NpgsqlConnection = ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("INSERT INTO sis_bitacora_sistema (usuario_id,usuario,formulario,accion,entidad,entidad_id,detalle) VALUES (@uid,@u,@form,@a,@e,@id,@d)", cn)
                    cmd.Parameters.AddWithValue("@form", formulario)
                    cmd.Parameters.AddWithValue("@uid", uId)
                    cmd.Parameters.AddWithValue("@u", Sesion.LoginActual)
                    cmd.Parameters.AddWithValue("@a", accion)
                    ' A blank or Nothing entity is stored as the literal "(sin entidad)", which
                    ' ModuloDeTabla later classifies as 'Otros'.
                    cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(entidad), "(sin entidad)", entidad))
                    cmd.Parameters.AddWithValue("@id", If(entidadId Is Nothing, DirectCast(DBNull.Value, Object), entidadId))
                    cmd.Parameters.AddWithValue("@d", If(detalle Is Nothing, DirectCast(DBNull.Value, Object), detalle))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ' The inner empty Try/Catch stops a failure in the logger itself from escaping, so
            ' this method does not throw.
            Try : Log.Warning(ex, "No se pudo escribir bitacora: {Accion} {Entidad} {EntidadId}", accion, entidad, entidadId) : Catch : End Try
        End Try
    End Sub

    ''' <summary>Expresion SQL (CASE) sobre una columna de entidad que devuelve el MODULO
    ''' derivado del prefijo de la tabla. Asi la bitacora no necesita columna
    ''' 'modulo': todo se agrupa por tablas de prefijo conocido.</summary>
    Public Function ModuloDeTabla(ByVal columnaEntidad As String) As String
        ' The given column expression is spliced into every WHEN, so callers must pass a valid SQL
        ' column reference. ESCAPE '!' makes the underscore literal: 'ven_facturas' yields
        ' 'Ventas', while 'ventas' has no underscore after the prefix and falls to 'Otros'. The
        ' first matching branch wins.
        Return "CASE
                  WHEN " & columnaEntidad & " LIKE 'cat!_%' ESCAPE '!' THEN 'Catalogos'
                  WHEN " & columnaEntidad & " LIKE 'ven!_%' ESCAPE '!' THEN 'Ventas'
                  WHEN " & columnaEntidad & " LIKE 'inv!_%' ESCAPE '!' THEN 'Inventarios'
                  WHEN " & columnaEntidad & " LIKE 'tes!_%' ESCAPE '!' THEN 'Tesoreria'
                  WHEN " & columnaEntidad & " LIKE 'cxc!_%' ESCAPE '!' THEN 'Cobranza clientes'
                  WHEN " & columnaEntidad & " LIKE 'cxp!_%' ESCAPE '!' THEN 'Cobranza proveedores'
                  WHEN " & columnaEntidad & " LIKE 'fis!_%' ESCAPE '!' THEN 'Fiscal'
                  WHEN " & columnaEntidad & " LIKE 'pro!_%' ESCAPE '!' THEN 'Produccion'
                  WHEN " & columnaEntidad & " LIKE 'log!_%' ESCAPE '!' THEN 'Logistica'
                  WHEN " & columnaEntidad & " LIKE 'sis!_%' ESCAPE '!' THEN 'Sistema'
                  WHEN " & columnaEntidad & " LIKE 'nom!_%' ESCAPE '!' THEN 'Nomina'
                  WHEN " & columnaEntidad & " LIKE 'rh!_%' ESCAPE '!' THEN 'Recursos humanos'
                  WHEN " & columnaEntidad & " LIKE 'chk!_%' ESCAPE '!' THEN 'Checadores'
                  WHEN " & columnaEntidad & " LIKE 'maq!_%' ESCAPE '!' THEN 'Maquila'
                  WHEN " & columnaEntidad & " LIKE 'rep!_%' ESCAPE '!' THEN 'Reporteador'
                  WHEN " & columnaEntidad & " LIKE 'sync!_%' ESCAPE '!' THEN 'Sucursales'
                  ELSE 'Otros' END"
    End Function

    ''' <summary>Devuelve la bitacora completa filtrable.
    ''' El modulo se deriva de la entidad para que el filtro por modulo funcione.</summary>
    Public Function ObtenerBitacora(ByVal desde As Date, ByVal hasta As Date, ByVal filtro As String,
                                    Optional ByVal usuario As String = Nothing, Optional ByVal accion As String = Nothing,
                                    Optional ByVal modulo As String = Nothing, Optional ByVal formulario As String = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn As NpgsqlConnection = ObtenerConexion()
            cn.Open()
            ' The upper bound adds one day to hasta so the whole last day is included. With desde
            ' and hasta both set to day D, rows run from midnight of D up to, but not including,
            ' midnight of D+1. The module filter repeats the CASE in WHERE because PostgreSQL does
            ' not allow the select alias modulo there. The form filter reuses the select list's
            ' COALESCE, so choosing '(sin pantalla)' matches NULL or empty forms.
            Dim sql = "SELECT fecha, usuario, COALESCE(NULLIF(formulario,''),'(sin pantalla)') formulario, accion, " & ModuloDeTabla("entidad") & " modulo, entidad, entidad_id, detalle FROM sis_bitacora_sistema
WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY')" _
                & If(Not String.IsNullOrEmpty(filtro), " AND (sin_acentos(accion::text) ILIKE sin_acentos(@f) OR sin_acentos(entidad::text) ILIKE sin_acentos(@f) OR usuario LIKE @f OR sin_acentos(detalle::text) ILIKE sin_acentos(@f))", "") _
                & If(Not String.IsNullOrEmpty(usuario), " AND usuario = @u::citext", "") _
                & If(Not String.IsNullOrEmpty(accion), " AND accion = @a", "") _
                & If(Not String.IsNullOrEmpty(modulo), " AND " & ModuloDeTabla("entidad") & " = @m", "") _
                & If(Not String.IsNullOrEmpty(formulario), " AND COALESCE(NULLIF(formulario,''),'(sin pantalla)') = @fo", "") & "
ORDER BY fecha DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' .Date drops any time part, so the range always covers whole days.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                ' Each parameter is added under the same condition that appended its clause, and
                ' the two must stay paired, since a clause whose parameter is missing makes the
                ' query fail. The filter text is wrapped as '%text%', so "caja" matches any row
                ' whose accion, entidad, usuario or detalle contains it.
                If Not String.IsNullOrEmpty(filtro) Then da.SelectCommand.Parameters.AddWithValue("@f", "%" & filtro & "%")
                If Not String.IsNullOrEmpty(usuario) Then da.SelectCommand.Parameters.AddWithValue("@u", usuario)
                If Not String.IsNullOrEmpty(accion) Then da.SelectCommand.Parameters.AddWithValue("@a", accion)
                If Not String.IsNullOrEmpty(modulo) Then da.SelectCommand.Parameters.AddWithValue("@m", modulo)
                If Not String.IsNullOrEmpty(formulario) Then da.SelectCommand.Parameters.AddWithValue("@fo", formulario)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Valores distintos (usuario/accion/modulo/formulario) para llenar los filtros en vivo.</summary>
    Public Function ObtenerValoresFiltroBitacora(ByVal desde As Date, ByVal hasta As Date) As DataTable
        Dim dt As New DataTable
        Using cn As NpgsqlConnection = ObtenerConexion()
            cn.Open()
            ' Produces one two-column table (tipo, valor) with the distinct values of each filter
            ' in the date range. Each value is derived exactly as ObtenerBitacora derives it, so
            ' any listed value, passed back as a filter, matches its rows. ORDER BY tipo, valor
            ' keeps all values of one type together.
            Using da As New NpgsqlDataAdapter("
SELECT 'usuario' tipo, usuario valor FROM sis_bitacora_sistema
 WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY') AND usuario IS NOT NULL AND usuario <> ''
 GROUP BY usuario
UNION ALL
SELECT 'accion', accion FROM sis_bitacora_sistema
 WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY') GROUP BY accion
UNION ALL
SELECT 'modulo', " & ModuloDeTabla("entidad") & " FROM sis_bitacora_sistema
 WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY') GROUP BY " & ModuloDeTabla("entidad") & "
UNION ALL
SELECT 'formulario', COALESCE(NULLIF(formulario,''),'(sin pantalla)') FROM sis_bitacora_sistema
 WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY')
 GROUP BY COALESCE(NULLIF(formulario,''),'(sin pantalla)')
ORDER BY tipo, valor", cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Procesos automaticos ejecutados por el sistema dentro de un periodo. Se
    ''' identifican porque guardan el ID del proceso (no numerico) en entidad_id. Sirve para
    ''' auditar que todo lo que debia generarse automaticamente efectivamente se genero.</summary>
    Public Function ObtenerProcesosEjecutados(ByVal desde As Date, ByVal hasta As Date, Optional ByVal usuario As String = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn As NpgsqlConnection = ObtenerConexion()
            cn.Open()
            ' Automatic-process rows are recognised only by entidad_id, which must be non-null,
            ' non-empty and not made solely of digits and commas. So '42' and '1,5,9' are
            ' excluded, while any id containing another character is kept. An empty usuario is
            ' shown as '(automatico: arranque del servidor)'.
            Dim sql = "
SELECT fecha, COALESCE(NULLIF(usuario,''), '(automatico: arranque del servidor)') usuario,
       accion, entidad_id proceso, " & ModuloDeTabla("entidad") & " modulo, entidad, detalle
FROM sis_bitacora_sistema
WHERE fecha >= @desde AND fecha < (@hasta + INTERVAL '1 DAY')
  AND entidad_id IS NOT NULL AND entidad_id <> '' AND entidad_id !~ '^[0-9,]+$'" _
                & If(Not String.IsNullOrEmpty(usuario), " AND usuario = @u::citext", "") & "
ORDER BY fecha DESC"
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If Not String.IsNullOrEmpty(usuario) Then da.SelectCommand.Parameters.AddWithValue("@u", usuario)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ExisteColumna(ByVal cn As NpgsqlConnection, ByVal esquema As String, ByVal tabla As String, ByVal columna As String) As Boolean
        ' to_regclass returns NULL for a name that does not resolve, so the count is 0 rather than
        ' an error. attnum > 0 skips system columns, and NOT attisdropped skips dropped ones.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM pg_attribute a WHERE a.attrelid = to_regclass(@t) AND a.attname = @c AND a.attnum > 0 AND NOT a.attisdropped", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Public Function ExisteTabla(ByVal cn As NpgsqlConnection, ByVal esquema As String, ByVal tabla As String) As Boolean
        ' Returns False instead of raising when the table name does not resolve through
        ' to_regclass.
        Using cmd As New NpgsqlCommand("SELECT CASE WHEN to_regclass(@t) IS NULL THEN 0 ELSE 1 END", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Public Function ReglaBorradoFK(ByVal cn As NpgsqlConnection, ByVal esquema As String, ByVal constraint As String) As String
        Using cmd As New NpgsqlCommand("SELECT delete_rule FROM information_schema.referential_constraints WHERE constraint_schema=@db AND constraint_name=@c", cn)
            cmd.Parameters.AddWithValue("@db", esquema)
            cmd.Parameters.AddWithValue("@c", constraint)
            Dim r = cmd.ExecuteScalar()
            ' Returns the delete_rule text from information_schema (for example 'CASCADE' or 'NO
            ' ACTION'), or "" when no constraint with that name exists in the schema.
            Return If(r Is Nothing OrElse IsDBNull(r), "", r.ToString())
        End Using
    End Function

    Public Function ExisteIndice(ByVal cn As NpgsqlConnection, ByVal esquema As String, ByVal tabla As String, ByVal indice As String) As Boolean
        ' Looks only in current_schema() and matches the table and index by exact name.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM pg_indexes WHERE schemaname=current_schema() AND tablename=@t AND indexname=@i", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@i", indice)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

End Module
