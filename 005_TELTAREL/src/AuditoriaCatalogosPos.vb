Imports System.Data
Imports Npgsql

''' <summary>
''' Acceso de SOLO LECTURA a la bitacora sis_auditoria_catalogos: consulta los cambios
''' que escriben los triggers de auditoria de catalogo (insert/update/delete a las
''' tablas de datos maestros y de politicas). La bitacora la llena SQL; AQUI NO SE ESCRIBE.
''' Todas las tablas se leen defensivo: si la bitacora aun no existe el usuario recibe
''' un resultado vacio y no una excepcion.
''' </summary>
Public Module AuditoriaCatalogosPos

    Public Const PermisoPantalla As String = "sisAuditoriaCatalogos"
    ''' <summary>
    ''' ObtenerCambios keeps only this many rows, newest by id first, so a wide range can leave out
    ''' its oldest changes.
    ''' </summary>
    Public Const LimiteRenglones As Integer = 1000

    ' Nombre legible de la tabla afectada. La bitacora guarda el nombre real de la tabla;
    ' esta expresion le quita el prefijo del modulo y cambia los guiones bajos por espacios.
    ' Se emplea en la consulta principal y en los valores de filtro.
    Private ReadOnly Property NombreTabla() As String
        Get
            ' Only one leading module prefix is removed; then underscores become spaces and each
            ' word is capitalized, so "cat_formas_pago" gives "Formas Pago". A table with none of
            ' these prefixes keeps its full name.
            Return "initcap(replace(regexp_replace(d.tabla, '^(cat|sis|ven|tes|nom|rh|chk|log|maq|pro|inv|rep|sync|cxc|cxp|fis)_', ''), '_', ' '))"
        End Get
    End Property

    ''' <summary>
    '''     Cambios capturados en el rango, con filtros opcionales. El filtro de texto busca en
    '''     referencia, valor anterior, valor nuevo e id del registro; en los tres primeros es
    '''     insensible a acentos (sin_acentos) para que "Articulo" encuentre "Artículo".
    ''' </summary>
    Public Function ObtenerCambios(desde As Date, hasta As Date, Optional tabla As String = Nothing,
                                    Optional usuario As String = Nothing, Optional campo As String = Nothing,
                                    Optional filtro As String = Nothing, Optional soloFueraDeLaApp As Boolean = False) As DataTable
        ' The range runs from desde up to, but not including, the day after hasta, so hasta counts
        ' as a whole day and desde equal to hasta returns that one full day. Each optional filter
        ' adds its condition only when it has text, and the parameter block below must add the
        ' matching parameter under the same test.
        Return Consultar("
SELECT d.fecha, " & Bitacora.ModuloDeTabla("d.tabla") & " modulo,
       " & NombreTabla & " tabla_nombre, d.tabla,
       d.registro_id, d.referencia, d.campo,
       d.valor_anterior, d.valor_nuevo, d.operacion,
       CASE WHEN d.origen = 'MANUAL' THEN 'Fuera de la aplicacion' ELSE 'Aplicacion' END via,
       COALESCE(u.usuario::text, CASE WHEN d.origen = 'MANUAL' THEN '(no identificado)' ELSE '(proceso del servidor)' END) usuario,
       u.nombre usuario_nombre, e.nombre empresa,
       COALESCE(d.db_login, d.db_usuario) db_login, d.host_cliente, d.programa, d.origen
FROM sis_auditoria_catalogos d
LEFT JOIN sis_usuarios u ON u.id = d.usuario_id
LEFT JOIN tes_empresas e ON e.id = d.empresa_id
WHERE d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')" &
            If(soloFueraDeLaApp, " AND d.origen = 'MANUAL'", "") &
            If(String.IsNullOrWhiteSpace(tabla), "", " AND d.tabla = @tabla") &
            If(String.IsNullOrWhiteSpace(usuario), "", " AND u.usuario = @usuario::citext") &
            If(String.IsNullOrWhiteSpace(campo), "", " AND d.campo = @campo") &
            If(String.IsNullOrWhiteSpace(filtro), "", " AND (sin_acentos(COALESCE(d.referencia,'')) ILIKE sin_acentos(@f)
           OR sin_acentos(COALESCE(d.valor_anterior,'')) ILIKE sin_acentos(@f)
           OR sin_acentos(COALESCE(d.valor_nuevo,'')) ILIKE sin_acentos(@f)
           OR d.registro_id ILIKE @f)") &
            "
ORDER BY d.id DESC
LIMIT " & LimiteRenglones,
            Sub(cmd)
                ' Only the date part is sent, so the range always starts at midnight whatever time
                ' the caller passed.
                cmd.Parameters.AddWithValue("@desde", desde.Date)
                cmd.Parameters.AddWithValue("@hasta", hasta.Date)
                If Not String.IsNullOrWhiteSpace(tabla) Then cmd.Parameters.AddWithValue("@tabla", tabla)
                ' The SQL casts this to citext, so the user name matches regardless of case.
                If Not String.IsNullOrWhiteSpace(usuario) Then cmd.Parameters.AddWithValue("@usuario", usuario)
                If Not String.IsNullOrWhiteSpace(campo) Then cmd.Parameters.AddWithValue("@campo", campo)
                ' The text is trimmed and wrapped in % for a contains match; a % or _ typed by the
                ' user also acts as a wildcard. registro_id is matched without sin_acentos.
                If Not String.IsNullOrWhiteSpace(filtro) Then cmd.Parameters.AddWithValue("@f", "%" & filtro.Trim() & "%")
            End Sub)
    End Function

    ''' <summary>Historial cronologico de una fila (cada cambio capturado en esa fila), mas reciente arriba.</summary>
    Public Function ObtenerHistorial(tabla As String, registroId As String) As DataTable
        ' Both keys are required; if either is missing, the result is an empty table with no
        ' columns and no query runs.
        If String.IsNullOrWhiteSpace(tabla) OrElse String.IsNullOrWhiteSpace(registroId) Then Return New DataTable()
        ' Capped at 500 rows, newest first.
        Return Consultar("
SELECT d.fecha, d.operacion, d.campo, d.valor_anterior, d.valor_nuevo,
       CASE WHEN d.origen = 'MANUAL' THEN 'Fuera de la aplicacion' ELSE 'Aplicacion' END via,
       COALESCE(u.usuario::text, CASE WHEN d.origen = 'MANUAL' THEN '(no identificado)' ELSE '(proceso del servidor)' END) usuario,
       u.nombre usuario_nombre,
       COALESCE(d.db_login, d.db_usuario) db_login, d.host_cliente, d.programa
FROM sis_auditoria_catalogos d
LEFT JOIN sis_usuarios u ON u.id = d.usuario_id
WHERE d.tabla = @tabla AND d.registro_id = @reg
ORDER BY d.id DESC
LIMIT 500",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@tabla", tabla)
                cmd.Parameters.AddWithValue("@reg", registroId)
            End Sub)
    End Function

    ''' <summary>Opciones para poblar los combos de filtro dentro del rango: tablas, usuarios y campos presentes.</summary>
    Public Function ObtenerValoresFiltro(desde As Date, hasta As Date) As DataTable
        ' Each branch is grouped so a value appears once per tipo, and ORDER BY 1, 3 sorts by tipo
        ' and then by label. The usuario branch uses an inner join, so changes with no linked
        ' application user add no option.
        Return Consultar("
SELECT 'tabla' tipo, d.tabla valor, " & NombreTabla & " etiqueta
  FROM sis_auditoria_catalogos d
 WHERE d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')
 GROUP BY d.tabla
UNION ALL
SELECT 'usuario', u.usuario::text, u.usuario::text
  FROM sis_auditoria_catalogos d JOIN sis_usuarios u ON u.id = d.usuario_id
 WHERE d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')
 GROUP BY u.usuario::text
UNION ALL
SELECT 'campo', d.campo, d.campo
  FROM sis_auditoria_catalogos d
 WHERE d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')
 GROUP BY d.campo
ORDER BY 1, 3",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@desde", desde.Date)
                cmd.Parameters.AddWithValue("@hasta", hasta.Date)
            End Sub)
    End Function

    ''' <summary>Primer cambio registrado en la bitacora (para situar el rango sugerido). Nothing si no hay.</summary>
    Public Function ObtenerInicio() As Date?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If Not ExisteTabla(cn) Then Return Nothing
            Using cmd As New NpgsqlCommand("SELECT MIN(fecha) FROM sis_auditoria_catalogos", cn)
                Dim obj As Object = cmd.ExecuteScalar()
                ' MIN over no rows yields NULL, which becomes Nothing.
                If obj Is Nothing OrElse IsDBNull(obj) Then Return Nothing
                Return Convert.ToDateTime(obj)
            End Using
        End Using
    End Function

    ''' <summary>Cuantas tablas de catalogo tienen el trigger de auditoria.</summary>
    Public Function ContarTablasVigiladas() As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Counts triggers with this name on any table in the database, not only the current
            ' schema, and runs even when the bitacora table is missing.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM pg_trigger WHERE NOT tgisinternal AND tgname = 'tr_catalogo_auditoria'", cn)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    Private Function ExisteTabla(cn As NpgsqlConnection) As Boolean
        ' Only the current schema is searched; a bitacora in another schema counts as missing.
        Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema=current_schema() AND table_name='sis_auditoria_catalogos'", cn)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    Private Function Consultar(sql As String, agregarParametros As Action(Of NpgsqlCommand)) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Callers then get a table with no columns, so code reading an empty result must not
            ' expect named columns.
            If Not ExisteTabla(cn) Then Return dt ' la bitacora aun no existe
            Using da As New NpgsqlDataAdapter(sql, cn)
                If agregarParametros IsNot Nothing Then agregarParametros(da.SelectCommand)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
