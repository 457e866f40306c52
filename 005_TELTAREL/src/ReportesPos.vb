Imports System.IO
Imports System.Text
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Serilog

Public Module ReportesPos

    ''' <summary>
    ''' Used as the server statement_timeout in milliseconds and, with 5 seconds added, as the
    ''' client CommandTimeout.
    ''' </summary>
    Public Const TimeoutConsultaSegundos As Integer = 30

    ''' <summary>Datos del entorno de ejecucion de los reportes: si corren con un rol
    ''' propio de solo lectura, el nombre de ese rol y el timeout de consulta.</summary>
    Public Function ObtenerEntorno() As ReporteEntornoDTO
        Return New ReporteEntornoDTO With {
            .RolDeSoloLectura = Conexion.ReportesConRolPropio,
            .NombreRol = Conexion.RolReportes,
            .TimeoutSegundos = TimeoutConsultaSegundos
        }
    End Function

    ''' <summary>
    ''' Orden is informational only. Guardar renumbers it from the position in the list.
    ''' </summary>
    Public Class ReporteColumnaDTO
        Public Property Orden As Integer
        Public Property Nombre As String = ""
        Public Property Etiqueta As String = ""
        Public Property Formato As String = "AUTO"
        Public Property Ancho As Integer = 0
        Public Property Alineacion As String = "AUTO"
        Public Property Visible As Boolean = True
        Public Property Totalizar As Boolean = False
    End Class

    Public Class ReporteParametroDTO
        Public Property Orden As Integer
        Public Property Nombre As String = ""
        Public Property Etiqueta As String = ""
        ''' <summary>
        ''' Accepted types are the ones TipoNpgsql maps; anything else is sent as text.
        ''' </summary>
        Public Property Tipo As String = "TEXTO"
        Public Property Obligatorio As Boolean = False
        Public Property ValorDefault As String = ""
        Public Property Opciones As String = ""
    End Class

    Public Class ReporteDTO
        Public Property Id As Integer
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Property Descripcion As String = ""
        Public Property Grupo As String = "General"
        ''' <summary>
        ''' Nothing marks a factory report, visible to every company unless it is replaced by a
        ''' company row with the same code.
        ''' </summary>
        Public Property EmpresaId As Integer?
        Public Property Sql As String = ""
        Public Property Permiso As String = ""
        ''' <summary>
        ''' 0 or less means no row limit.
        ''' </summary>
        Public Property Tope As Integer = 0
        Public Property Sustantivo As String = "registros"

        ''' <summary>Firmas del reporte, en JSON. Vacio si el reporte no tiene.</summary>
        Public Property Firmas As String = ""
        Public Property Activo As Boolean = True

        ''' <summary>Perfiles (codigos) a los que se les da permiso del reporte al crearlo o
        ''' importarlo.</summary>
        Public Property Perfiles As New List(Of String)

        ''' <summary>Version del reporte; los reportes de fabrica la suben con cada
        ''' actualizacion. HuellaFabrica guarda el hash del ultimo contenido de fabrica
        ''' aplicado. ActualizacionDisponible guarda la version de fabrica que no se pudo
        ''' sembrar porque el reporte fue editado localmente (0 si no hay).</summary>
        Public Property Version As Integer = 1
        Public Property HuellaFabrica As String = ""
        Public Property ActualizacionDisponible As Integer = 0

        ''' <summary>True si el cliente modifico el reporte respecto al ultimo contenido
        ''' de fabrica (huella local distinta a la de fabrica).</summary>
        Public ReadOnly Property ModificadoLocalmente As Boolean
            Get
                ' An empty hash means the report was never stamped as factory content, and it
                ' reads as unmodified. The hash is recomputed on every read.
                Return Me.HuellaFabrica <> "" AndAlso Me.HuellaFabrica <> CalcularHuella(Me)
            End Get
        End Property

        Public Property Parametros As New List(Of ReporteParametroDTO)
        Public Property Columnas As New List(Of ReporteColumnaDTO)
    End Class

    Public Class ReporteEntornoDTO
        Public Property RolDeSoloLectura As Boolean
        Public Property NombreRol As String = ""
        Public Property TimeoutSegundos As Integer
    End Class

    ''' <summary>
    ''' Files that are skipped or failed are not counted here.
    ''' </summary>
    Public Class ResultadoSiembraDTO
        Public Property Sembrados As Integer
        Public Property Actualizados As Integer
        Public Property RespetadosPorEdicionLocal As Integer
    End Class

#Region "Lectura"

    ''' <summary>Trae los reportes visibles para la empresa activa: los de la empresa y,
    ''' de fabrica, los que la empresa no reemplazo con una fila del mismo codigo; con sus
    ''' parametros y columnas.</summary>
    Public Function ObtenerLista(Optional incluirInactivos As Boolean = False) As List(Of ReporteDTO)
        Dim lista As New List(Of ReporteDTO)
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Dim filtroActivo As String = If(incluirInactivos, "", " AND r.activo = true")
            ' DISTINCT ON keeps the first row per codigo. "(empresa_id IS NULL)" sorts false
            ' before true, so a company row with the same code hides the factory row.
            Dim sql As String =
                "SELECT DISTINCT ON (r.codigo) " &
                "r.id, r.codigo, r.nombre, COALESCE(r.descripcion,''), r.grupo, r.empresa_id, " &
                "r.sql_consulta, r.permiso, r.tope, r.sustantivo, r.activo, r.version, COALESCE(r.perfiles,''), " &
                "COALESCE(r.huella_fabrica,''), r.actualizacion_disponible, COALESCE(r.firmas,'') " &
                "FROM rep_reportes r WHERE (r.empresa_id IS NULL OR r.empresa_id = @empresa)" & filtroActivo &
                " ORDER BY r.codigo, (r.empresa_id IS NULL)"
            Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    While dr.Read()
                        lista.Add(LeerCabecera(dr))
                    End While
                End Using
            End Using
            ' Details load only after the header reader is closed, because Npgsql allows one open
            ' reader per connection.
            For Each dto In lista
                CargarDetalle(dto, cn)
            Next
        End Using
        ' DISTINCT ON needs ORDER BY to start with codigo, so the display order by group and name
        ' is applied here in memory.
        Return lista.OrderBy(Function(r) r.Grupo).ThenBy(Function(r) r.Nombre).ToList
    End Function

    ''' <summary>Trae todos los reportes, visibles o no, con sus parametros y columnas.</summary>
    Public Function ObtenerTodas() As List(Of ReporteDTO)
        Dim lista As New List(Of ReporteDTO)
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                "SELECT r.id, r.codigo, r.nombre, COALESCE(r.descripcion,''), r.grupo, r.empresa_id, " &
                "r.sql_consulta, r.permiso, r.tope, r.sustantivo, r.activo, r.version, COALESCE(r.perfiles,''), " &
                "COALESCE(r.huella_fabrica,''), r.actualizacion_disponible, COALESCE(r.firmas,'') " &
                "FROM rep_reportes r ORDER BY r.grupo, r.nombre", cn)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    While dr.Read()
                        lista.Add(LeerCabecera(dr))
                    End While
                End Using
            End Using
            For Each dto In lista
                CargarDetalle(dto, cn)
            Next
        End Using
        Return lista
    End Function

    Public Function Obtener(id As Integer) As ReporteDTO
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Dim dto As ReporteDTO = Nothing
            Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                "SELECT r.id, r.codigo, r.nombre, COALESCE(r.descripcion,''), r.grupo, r.empresa_id, " &
                "r.sql_consulta, r.permiso, r.tope, r.sustantivo, r.activo, r.version, COALESCE(r.perfiles,''), " &
                "COALESCE(r.huella_fabrica,''), r.actualizacion_disponible, COALESCE(r.firmas,'') " &
                "FROM rep_reportes r WHERE r.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    If dr.Read() Then dto = LeerCabecera(dr)
                End Using
            End Using
            ' An unknown id raises an error instead of returning Nothing.
            If dto Is Nothing Then Throw New InvalidOperationException("El reporte " & id & " no existe.")
            CargarDetalle(dto, cn)
            Return dto
        End Using
    End Function

    Private Function LeerCabecera(dr As NpgsqlDataReader) As ReporteDTO
        ' The indexes follow the SELECT column order shared by the three queries. Firmas is column
        ' 15.
        Dim dto As New ReporteDTO With {
            .Id = dr.GetInt32(0),
            .Codigo = dr.GetString(1),
            .Nombre = dr.GetString(2),
            .Descripcion = dr.GetString(3),
            .Grupo = dr.GetString(4),
            .EmpresaId = If(dr.IsDBNull(5), CType(Nothing, Integer?), dr.GetInt32(5)),
            .Sql = dr.GetString(6),
            .Permiso = dr.GetString(7),
            .Tope = dr.GetInt32(8),
            .Sustantivo = dr.GetString(9),
            .Firmas = dr.GetString(15),
            .Activo = dr.GetBoolean(10),
            .Version = dr.GetInt32(11),
            .Perfiles = dr.GetString(12).Split(","c).Select(Function(x) x.Trim).Where(Function(x) x <> "").ToList,
            .HuellaFabrica = dr.GetString(13),
            .ActualizacionDisponible = dr.GetInt32(14)
        }
        Return dto
    End Function

    ''' <summary>
    ''' Both lists are sorted by orden and then id, so ties keep their insertion order.
    ''' </summary>
    Private Sub CargarDetalle(dto As ReporteDTO, cn As Npgsql.NpgsqlConnection)
        Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
            "SELECT orden, nombre, etiqueta, tipo, obligatorio, COALESCE(valor_default,''), COALESCE(opciones,'') " &
            "FROM rep_reportes_parametros WHERE reporte_id=@r ORDER BY orden, id", cn)
            cmd.Parameters.AddWithValue("@r", dto.Id)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                While dr.Read()
                    dto.Parametros.Add(New ReporteParametroDTO With {
                        .Orden = dr.GetInt32(0),
                        .Nombre = dr.GetString(1),
                        .Etiqueta = dr.GetString(2),
                        .Tipo = dr.GetString(3),
                        .Obligatorio = dr.GetBoolean(4),
                        .ValorDefault = dr.GetString(5),
                        .Opciones = dr.GetString(6)
                    })
                End While
            End Using
        End Using

        Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
            "SELECT orden, nombre, etiqueta, formato, ancho, alineacion, visible, totalizar " &
            "FROM rep_reportes_columnas WHERE reporte_id=@r ORDER BY orden, id", cn)
            cmd.Parameters.AddWithValue("@r", dto.Id)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                While dr.Read()
                    dto.Columnas.Add(New ReporteColumnaDTO With {
                        .Orden = dr.GetInt32(0),
                        .Nombre = dr.GetString(1),
                        .Etiqueta = dr.GetString(2),
                        .Formato = dr.GetString(3),
                        .Ancho = dr.GetInt32(4),
                        .Alineacion = dr.GetString(5),
                        .Visible = dr.GetBoolean(6),
                        .Totalizar = dr.GetBoolean(7)
                    })
                End While
            End Using
        End Using
    End Sub

#End Region

#Region "Escritura"

    ''' <summary>Guarda la cabecera, parametros y columnas del reporte y registra el
    ''' permiso en las tablas de seguridad. Devuelve el id del reporte.</summary>
    Public Function Guardar(dto As ReporteDTO) As Integer
        If String.IsNullOrWhiteSpace(dto.Codigo) Then Throw New InvalidOperationException("El reporte necesita un codigo.")
        If String.IsNullOrWhiteSpace(dto.Nombre) Then Throw New InvalidOperationException("El reporte necesita un nombre.")
        If String.IsNullOrWhiteSpace(dto.Sql) Then Throw New InvalidOperationException("El reporte necesita una consulta.")
        If String.IsNullOrWhiteSpace(dto.Permiso) Then dto.Permiso = PermisoSugerido(dto.Codigo)

        ' Si un reporte existente llega sin huella, se conserva la que tiene en la base
        ' para que la siembra de fabrica lo siga pudiendo comparar.
        If dto.Id > 0 AndAlso String.IsNullOrWhiteSpace(dto.HuellaFabrica) Then
            ' Obtener throws when the id is not found. That error is swallowed here and the report
            ' is saved with an empty huella.
            Try
                dto.HuellaFabrica = Obtener(dto.Id).HuellaFabrica
            Catch
            End Try
        End If

        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction
                If dto.Id > 0 Then
                    Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                        "UPDATE rep_reportes SET codigo=@cod, nombre=@nom, descripcion=@desc, grupo=@gru, " &
                        "empresa_id=@emp, sql_consulta=@sql, permiso=@per, tope=@top, sustantivo=@sus, firmas=@fir, activo=@act, " &
                        "version=@ver, perfiles=@perf, huella_fabrica=@hue, actualizacion_disponible=@actd, " &
                        "updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn, tx)
                        LlenarParametrosCabecera(cmd, dto)
                        cmd.Parameters.AddWithValue("@id", dto.Id)
                        cmd.ExecuteNonQuery()
                    End Using
                Else
                    Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                        "INSERT INTO rep_reportes (codigo, nombre, descripcion, grupo, empresa_id, " &
                        "sql_consulta, permiso, tope, sustantivo, firmas, activo, version, perfiles, huella_fabrica, " &
                        "actualizacion_disponible) VALUES (@cod,@nom,@desc,@gru,@emp,@sql,@per,@top,@sus,@fir,@act,@ver,@perf,@hue,@actd) " &
                        "RETURNING id", cn, tx)
                        LlenarParametrosCabecera(cmd, dto)
                        dto.Id = Convert.ToInt32(cmd.ExecuteScalar)
                    End Using
                End If

                ' Se reescriben parametros y columnas; el orden sale de la posicion en la lista.
                Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand("DELETE FROM rep_reportes_parametros WHERE reporte_id=@r", cn, tx)
                    cmd.Parameters.AddWithValue("@r", dto.Id)
                    cmd.ExecuteNonQuery()
                End Using
                Dim orden As Integer = 0
                For Each p In dto.Parametros
                    Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                        "INSERT INTO rep_reportes_parametros (reporte_id, orden, nombre, etiqueta, tipo, obligatorio, " &
                        "valor_default, opciones) VALUES (@r,@o,@n,@e,@t,@ob,@v,@op)", cn, tx)
                        cmd.Parameters.AddWithValue("@r", dto.Id)
                        cmd.Parameters.AddWithValue("@o", orden)
                        ' The stored name is the cleaned one, so it matches what AgregarParametros
                        ' looks for.
                        cmd.Parameters.AddWithValue("@n", LimpiarNombreParametro(p.Nombre))
                        ' The label falls back to the raw name, not the cleaned one.
                        cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(p.Etiqueta), p.Nombre, p.Etiqueta))
                        cmd.Parameters.AddWithValue("@t", If(String.IsNullOrWhiteSpace(p.Tipo), "TEXTO", p.Tipo))
                        cmd.Parameters.AddWithValue("@ob", p.Obligatorio)
                        cmd.Parameters.AddWithValue("@v", If(p.ValorDefault, ""))
                        cmd.Parameters.AddWithValue("@op", If(p.Opciones, ""))
                        cmd.ExecuteNonQuery()
                    End Using
                    orden += 1
                Next

                Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand("DELETE FROM rep_reportes_columnas WHERE reporte_id=@r", cn, tx)
                    cmd.Parameters.AddWithValue("@r", dto.Id)
                    cmd.ExecuteNonQuery()
                End Using
                orden = 0
                For Each c In dto.Columnas
                    Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                        "INSERT INTO rep_reportes_columnas (reporte_id, orden, nombre, etiqueta, formato, ancho, " &
                        "alineacion, visible, totalizar) VALUES (@r,@o,@n,@e,@f,@a,@al,@v,@t)", cn, tx)
                        cmd.Parameters.AddWithValue("@r", dto.Id)
                        cmd.Parameters.AddWithValue("@o", orden)
                        cmd.Parameters.AddWithValue("@n", c.Nombre)
                        cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(c.Etiqueta), c.Nombre, c.Etiqueta))
                        cmd.Parameters.AddWithValue("@f", If(String.IsNullOrWhiteSpace(c.Formato), "AUTO", c.Formato))
                        cmd.Parameters.AddWithValue("@a", c.Ancho)
                        cmd.Parameters.AddWithValue("@al", If(String.IsNullOrWhiteSpace(c.Alineacion), "AUTO", c.Alineacion))
                        cmd.Parameters.AddWithValue("@v", c.Visible)
                        cmd.Parameters.AddWithValue("@t", c.Totalizar)
                        cmd.ExecuteNonQuery()
                    End Using
                    orden += 1
                Next

                ' The permission and profile grants share the report's transaction, so a failure
                ' in either rolls back the whole save.
                SembrarPermiso(cn, tx, dto)
                RepartirEnPerfiles(cn, tx, dto)
                tx.Commit()
            End Using
        End Using
        Return dto.Id
    End Function

    Private Sub LlenarParametrosCabecera(cmd As Npgsql.NpgsqlCommand, dto As ReporteDTO)
        cmd.Parameters.AddWithValue("@cod", dto.Codigo.Trim)
        cmd.Parameters.AddWithValue("@nom", dto.Nombre.Trim)
        cmd.Parameters.AddWithValue("@desc", If(dto.Descripcion, ""))
        cmd.Parameters.AddWithValue("@gru", If(String.IsNullOrWhiteSpace(dto.Grupo), "General", dto.Grupo.Trim))
        cmd.Parameters.AddWithValue("@emp", If(dto.EmpresaId.HasValue, CType(dto.EmpresaId.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@sql", dto.Sql)
        cmd.Parameters.AddWithValue("@per", dto.Permiso.Trim)
        cmd.Parameters.AddWithValue("@top", dto.Tope)
        cmd.Parameters.AddWithValue("@sus", If(String.IsNullOrWhiteSpace(dto.Sustantivo), "registros", dto.Sustantivo.Trim))
        ' The type is declared so that a null value still has a type. Blank signatures are stored
        ' as NULL, not as "".
        cmd.Parameters.Add("@fir", NpgsqlTypes.NpgsqlDbType.Varchar).Value = If(String.IsNullOrWhiteSpace(dto.Firmas), CType(DBNull.Value, Object), dto.Firmas.Trim)
        cmd.Parameters.AddWithValue("@act", dto.Activo)
        ' The stored version is never below 1.
        cmd.Parameters.AddWithValue("@ver", Math.Max(1, dto.Version))
        ' Stored comma-joined and split back on read, so a profile code containing a comma would
        ' come back as two codes.
        cmd.Parameters.AddWithValue("@perf", String.Join(",", If(dto.Perfiles, New List(Of String))))
        cmd.Parameters.AddWithValue("@hue", If(dto.HuellaFabrica, ""))
        cmd.Parameters.AddWithValue("@actd", dto.ActualizacionDisponible)
    End Sub

    ''' <summary>Propone el permiso a partir del codigo: el codigo sin signos, con el
    ''' prefijo rep y la primera letra en mayuscula, invariante de cultura.</summary>
    Public Function PermisoSugerido(codigo As String) As String
        ' Example: "ventas-diarias" becomes "repVentasdiarias". An empty or null code becomes
        ' "repSinCodigo".
        Dim salida As String = System.Text.RegularExpressions.Regex.Replace(If(codigo, ""), "[^A-Za-z0-9]", "")
        If salida = "" Then salida = "SinCodigo"
        Return "rep" & Char.ToUpperInvariant(salida(0)) & salida.Substring(1)
    End Function

    ''' <summary>Registra el permiso del reporte como formulario de seguridad y da permiso
    ''' de abrirlo al usuario principal.</summary>
    Private Sub SembrarPermiso(cn As Npgsql.NpgsqlConnection, tx As NpgsqlTransaction, dto As ReporteDTO)
        ' The upsert rewrites the description and category on every save. The existing form row
        ' keeps its id.
        Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
            "INSERT INTO sis_formularios (nombre_formulario, descripcion, categoria) " &
            "VALUES (@n::citext, @d, @c) " &
            "ON CONFLICT (nombre_formulario) DO UPDATE SET descripcion = EXCLUDED.descripcion, categoria = EXCLUDED.categoria", cn, tx)
            cmd.Parameters.AddWithValue("@n", dto.Permiso)
            cmd.Parameters.AddWithValue("@d", "Reporte: " & dto.Nombre)
            cmd.Parameters.AddWithValue("@c", dto.Grupo)
            cmd.ExecuteNonQuery()
        End Using
        ' Permiso de abrirlo al usuario principal
        Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
            "INSERT INTO sis_permisos (usuario_id, formulario_id, puede_abrir) " &
            "SELECT 1, id, true FROM sis_formularios WHERE nombre_formulario=@n::citext " &
            "ON CONFLICT DO NOTHING", cn, tx)
            cmd.Parameters.AddWithValue("@n", dto.Permiso)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A cada codigo de perfil del reporte se le da permiso de abrir el form
    ''' del reporte.</summary>
    Private Sub RepartirEnPerfiles(cn As Npgsql.NpgsqlConnection, tx As NpgsqlTransaction, dto As ReporteDTO)
        ' Grants are only added. Removing a profile from the list does not revoke its permission.
        If dto.Perfiles Is Nothing Then Exit Sub
        For Each perf In dto.Perfiles
            If Not String.IsNullOrWhiteSpace(perf) Then
                Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                    "INSERT INTO sis_perfil_permisos (perfil_id, formulario_id, puede_abrir) " &
                    "SELECT p.id, f.id, true FROM sis_perfiles p, sis_formularios f " &
                    "WHERE p.codigo = @perfil::citext AND f.nombre_formulario = @permiso::citext " &
                    "ON CONFLICT (perfil_id, formulario_id) DO NOTHING", cn, tx)
                    cmd.Parameters.AddWithValue("@perfil", perf.Trim)
                    cmd.Parameters.AddWithValue("@permiso", dto.Permiso)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
    End Sub

#End Region

#Region "Siembra de fabrica"

    ' Los reportes de fabrica viajan como archivos *.json y se identifican en la tabla
    ' por su codigo (sin empresa). Un reporte de fabrica solo toma la nueva version si el
    ' cliente no lo edito desde la siembra; si lo edito, se respeta y la version nueva
    ' queda anotada como actualizacion disponible.

    ''' <summary>Huella del reporte calculada sobre el SQL, el tope, los parametros y las
    ''' columnas; cabecera, sustantivo y firmas no entran. ModificadoLocalmente la compara
    ''' contra la huella guardada para detectar modificaciones locales.</summary>
    Public Function CalcularHuella(dto As ReporteDTO) As String
        ' Only the SQL, the tope, each parameter's name, type, required flag and default, and each
        ' column's name, format, width, visible and total flags enter the hash. Labels, options,
        ' alignment, list order and the whole header do not, so changing them never makes a report
        ' count as locally modified. Example: SQL "SELECT * FROM v", tope 100, one required FECHA
        ' parameter "desde" with default "HOY" and one visible, totalled DECIMAL column "total" of
        ' width 80 give the text "SELECT * FROM v|100|desde:FECHA:1:HOY;|total:DECIMAL:80:1:1;",
        ' hashed to 64 uppercase hex characters.
        Dim acumulador As New StringBuilder()
        ' Carriage returns are removed and the text is trimmed, so CRLF and LF copies of the same
        ' SQL hash alike.
        acumulador.Append(If(dto.Sql, "").Replace(vbCr, "").Trim()).Append("|"c).Append(dto.Tope).Append("|"c)
        ' Parameters and columns are sorted by name, so reordering them leaves the hash unchanged.
        For Each p In dto.Parametros.OrderBy(Function(x) x.Nombre)
            acumulador.Append(p.Nombre).Append(":"c).Append(p.Tipo).Append(":"c).Append(If(p.Obligatorio, "1", "0")).Append(":"c).Append(If(p.ValorDefault, "")).Append(";"c)
        Next
        acumulador.Append("|"c)
        For Each c In dto.Columnas.OrderBy(Function(x) x.Nombre)
            acumulador.Append(c.Nombre).Append(":"c).Append(c.Formato).Append(":"c).Append(c.Ancho).Append(":"c).Append(If(c.Visible, "1", "0")).Append(":"c).Append(If(c.Totalizar, "1", "0")).Append(";"c)
        Next
        Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
            Return Net48Compat.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(acumulador.ToString)))
        End Using
    End Function

    ''' <summary>Recorre los reportes de fabrica de la carpeta y los siembra o actualiza
    ''' en la base del cliente.</summary>
    Public Function SembrarDeFabrica(carpeta As String) As ResultadoSiembraDTO
        Dim resultado As New ResultadoSiembraDTO
        ' A missing folder returns all counts at zero. Files skipped or failed are not counted.
        If Not Directory.Exists(carpeta) Then Return resultado
        For Each archivo In Directory.GetFiles(carpeta, "*.json")
            Try
                Dim contenido As String = File.ReadAllText(archivo, Encoding.UTF8)
                Dim doc As JsonObject = TryCast(JsonNode.Parse(contenido), JsonObject)
                ' JSON files without the format marker are skipped silently.
                If doc Is Nothing OrElse TextoDe(doc, "formato") <> "teltarel-reporte" Then Continue For
                Dim codigo As String = TextoDe(doc, "codigo")
                Dim version As Integer = Math.Max(1, EnteroDe(doc, "version"))
                Dim local As ReporteDTO = ObtenerDeFabrica(codigo)
                If local Is Nothing Then
                    SembrarUno(contenido, version)
                    resultado.Sembrados += 1
                    Continue For
                End If
                ' A factory row saved before hashes existed takes its current content as the
                ' baseline. It is then treated as unmodified and can take the new version.
                If local.HuellaFabrica = "" Then
                    EstamparHuella(local.Id, CalcularHuella(local))
                    local.HuellaFabrica = CalcularHuella(local)
                End If

                ' Ya esta al dia: nada que sembrar.
                If local.Version >= version Then
                    ' Equal versions are skipped even when the file content differs. A factory
                    ' change only arrives if the file raises "version".
                    Continue For
                End If
                ' ModificadoLocalmente is False while HuellaFabrica is empty, which is why the
                ' baseline is stamped first.
                If local.ModificadoLocalmente Then
                    ' El cliente lo edito: se respeta lo suyo, queda anunciada la version disponible.
                    MarcarActualizacionDisponible(local.Id, version)
                    resultado.RespetadosPorEdicionLocal += 1
                    Log.Information("Reporteador: {Codigo} tiene version de fabrica {Version} pero esta modificado en esta instalacion; NO se piso", codigo, version)
                    Continue For
                End If
                SembrarUno(contenido, version)
                resultado.Actualizados += 1
            Catch ex As Exception
                ' Each file has its own Try, so one bad file does not stop the others.
                Log.Warning(ex, "No se pudo sembrar el reporte de fabrica {Archivo}", archivo)
            End Try
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Importar with no company writes to the factory row, because its lookup treats a null
    ''' empresa_id as 0. The stamp also clears actualizacion_disponible. It runs on its own
    ''' connection after Guardar has committed.
    ''' </summary>
    Private Sub SembrarUno(contenido As String, version As Integer)
        Dim dto As ReporteDTO = Importar(contenido, Nothing)
        EstamparHuella(dto.Id, CalcularHuella(Obtener(dto.Id)))
    End Sub

    ''' <summary>Vuelve el reporte al contenido de fabrica de la carpeta y baja la marca
    ''' de actualizacion disponible. Devuelve False si no encontro el archivo.</summary>
    Public Function AdoptarVersionDeFabrica(id As Integer, carpeta As String) As Boolean
        ' Obtener throws for an unknown id before the folder is checked.
        Dim local As ReporteDTO = Obtener(id)
        If Not Directory.Exists(carpeta) Then Return False
        Dim sembrando As Boolean = False
        For Each archivo In Directory.GetFiles(carpeta, "*.json")
            Try
                Dim contenido As String = File.ReadAllText(archivo, Encoding.UTF8)
                Dim doc As JsonObject = TryCast(JsonNode.Parse(contenido), JsonObject)
                If doc Is Nothing Then Continue For
                ' The first file whose code matches, ignoring case, is used. Directory.GetFiles
                ' does not guarantee an order.
                If Not String.Equals(TextoDe(doc, "codigo"), local.Codigo, StringComparison.OrdinalIgnoreCase) Then Continue For
                sembrando = True
                SembrarUno(contenido, Math.Max(1, EnteroDe(doc, "version")))
                Return True
            Catch When Not sembrando
            End Try
        Next
        Return False
    End Function

    ''' <summary> Trae el reporte que viene de fabrica con ese codigo, o Nothing si no esta.</summary>
    Private Function ObtenerDeFabrica(codigo As String) As ReporteDTO
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Dim id As Integer = 0
            Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                "SELECT id FROM rep_reportes WHERE codigo=@c::citext AND empresa_id IS NULL", cn)
                cmd.Parameters.AddWithValue("@c", codigo)
                Dim valor As Object = cmd.ExecuteScalar
                If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing
                id = Convert.ToInt32(valor)
            End Using
            Return Obtener(id)
        End Using
    End Function

    Private Sub EstamparHuella(id As Integer, huella As String)
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                "UPDATE rep_reportes SET huella_fabrica=@h, actualizacion_disponible=0 WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@h", huella)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub MarcarActualizacionDisponible(id As Integer, version As Integer)
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                "UPDATE rep_reportes SET actualizacion_disponible=@v WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@v", version)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Eliminar(id As Integer)
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Dim permisoId As String = Nothing
            ' Se averigua el permiso del reporte para poder limpiarlo despues de eliminarlo
            Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand("SELECT permiso FROM rep_reportes WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Dim valor As Object = cmd.ExecuteScalar
                If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then permisoId = Convert.ToString(valor)
            End Using

            Using tx As NpgsqlTransaction = cn.BeginTransaction
                Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand("DELETE FROM rep_reportes WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                ' Solo se borra el formulario del permiso si ningun otro reporte lo usa
                If Not String.IsNullOrWhiteSpace(permisoId) Then
                    Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                        "DELETE FROM sis_formularios f WHERE f.nombre_formulario = @p::citext " &
                        "AND NOT EXISTS (SELECT 1 FROM rep_reportes r WHERE r.permiso = @p)", cn, tx)
                        cmd.Parameters.AddWithValue("@p", permisoId)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                tx.Commit()
            End Using
        End Using
    End Sub

#End Region

#Region "Ejecucion"

    ''' <summary>Ejecuta el reporte en la conexion de reportes (read-only y con el rol
    ''' dedicado de solo lectura) pasandole los valores de los parametros.</summary>
    Public Function Ejecutar(reporteId As Integer, valores As Dictionary(Of String, String)) As DataTable
        ' Obtener throws if the report does not exist.
        Dim dto As ReporteDTO = Obtener(reporteId)
        ' The stored declarations are passed so filters are sent with their declared types.
        Return EjecutarSql(dto.Sql, valores, dto.Tope, dto.Parametros)
    End Function

    ''' <summary>Ejecuta una consulta arbitraria en la conexion de reportes (read-only y
    ''' con el rol dedicado de solo lectura) pasandole los valores de los parametros y
    ''' aplicando el tope si se da uno.</summary>
    Public Function EjecutarSql(sql As String, valores As Dictionary(Of String, String),
                                Optional tope As Integer = 0,
                                Optional declarados As List(Of ReporteParametroDTO) = Nothing) As DataTable
        If String.IsNullOrWhiteSpace(sql) Then Throw New InvalidOperationException("La consulta esta vacia.")
        Dim sqlEjecutar As String = sql.Trim.TrimEnd(";"c)
        ' Trailing semicolons are trimmed first so the query can be wrapped. Example: "SELECT 1;"
        ' with tope 50 becomes "SELECT * FROM (SELECT 1) AS rep_tope LIMIT 50". A tope of 0 or
        ' less adds no limit.
        If tope > 0 Then sqlEjecutar = "SELECT * FROM (" & sqlEjecutar & ") AS rep_tope LIMIT " & tope

        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexionReportes
            cn.Open()
            ' SET TRANSACTION READ ONLY y SET LOCAL statement_timeout valen solo dentro de
            ' la transaccion, que se descarta con el rollback final, asi que no se filtran
            ' al pool.
            Using txSeguridad As NpgsqlTransaction = cn.BeginTransaction
                Using cmdReadOnly As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand("SET TRANSACTION READ ONLY", cn, txSeguridad)
                    cmdReadOnly.ExecuteNonQuery()
                End Using
                ' With the 30-second constant this sets 30000 ms.
                Using cmdTimeout As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand("SET LOCAL statement_timeout = " & (TimeoutConsultaSegundos * 1000), cn, txSeguridad)
                    cmdTimeout.ExecuteNonQuery()
                End Using

                Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(sqlEjecutar, cn, txSeguridad)
                    ' Algo de margen sobre el statement_timeout del servidor, para que el
                    ' cancelado por Postgres llegue por su propio camino (SQLSTATE 57014).
                    cmd.CommandTimeout = TimeoutConsultaSegundos + 5
                    AgregarParametros(cmd, sqlEjecutar, valores, declarados)
                    Dim dt As New DataTable
                    Using da As New NpgsqlDataAdapter(cmd)
                        da.Fill(dt)
                    End Using
                    ' If Fill throws, the Using disposes the transaction uncommitted, which ends
                    ' it the same way as this rollback.
                    txSeguridad.Rollback()
                    Return dt
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Agrega a la consulta los parametros que menciona por su nombre, sin
    ''' duplicados:
    ''' 1) Los de la sesion (empresa, sucursal y usuario) toman su valor actual.
    ''' 2) Los que declara la cabecera (<paramref name="declarados"/>) se envian con su
    '''    tipo declarado: con el valor que se mando, o null si se quedo en blanco. Un
    '''    valor mal escrito da un error manejable.
    ''' 3) Los no declarados se envian con el tipo que ConvertirValor deduce del texto.</summary>
    Private Sub AgregarParametros(cmd As Npgsql.NpgsqlCommand, sql As String, valores As Dictionary(Of String, String), declarados As List(Of ReporteParametroDTO))
        ' Session values win over anything in valores or the declared list with the same name,
        ' compared without case.
        Dim desdeSesion As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"empresa_id", Sesion.EmpresaActivaId},
            {"sucursal_id", Sesion.SucursalPrincipalID},
            {"usuario_id", Sesion.UsuarioActualID}
        }
        For Each kv In desdeSesion
            If MencionaParametro(sql, kv.Key) Then cmd.Parameters.AddWithValue("@" & kv.Key, kv.Value)
        Next

        ' Parametros declarados por la cabecera: se toma el valor que se mando y se lo
        ' convierte al tipo declarado. Si queda en blanco va como null.
        Dim ejecutados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If declarados IsNot Nothing Then
            For Each param In declarados
                Dim limpio As String = LimpiarNombreParametro(param.Nombre)
                ' HashSet.Add returns False for a repeated name, so only the first declaration of
                ' a name is sent. Declared names the SQL never mentions are not added.
                If limpio <> "" AndAlso Not desdeSesion.ContainsKey(limpio) AndAlso MencionaParametro(sql, limpio) AndAlso ejecutados.Add(limpio) Then
                    Dim texto As String = ""
                    ' A declared parameter with no entry in valores is sent as null; its
                    ' ValorDefault is not applied here.
                    If valores IsNot Nothing AndAlso valores.ContainsKey(limpio) Then texto = valores(limpio)
                    Dim tipo As String = If(param.Tipo, "TEXTO")
                    cmd.Parameters.Add(New NpgsqlParameter("@" & limpio, TipoNpgsql(tipo)) With {.Value = ConvertirSegunTipo(texto, tipo)})
                End If
            Next
        End If

        If valores Is Nothing Then Exit Sub
        For Each par In valores
            ' Keys are cleaned before matching, so "@Desde" and "Desde" reach the same parameter.
            ' Names already sent as declared or session values are skipped.
            Dim nombre As String = LimpiarNombreParametro(par.Key)
            If nombre = "" OrElse desdeSesion.ContainsKey(nombre) OrElse Not MencionaParametro(sql, nombre) OrElse Not ejecutados.Add(nombre) Then Continue For
            cmd.Parameters.AddWithValue("@" & nombre, ConvertirValor(par.Value))
        Next
    End Sub

    ''' <summary>Mapea el tipo declarado del parametro a su tipo de Postgres.</summary>
    Private Function TipoNpgsql(declarado As String) As NpgsqlTypes.NpgsqlDbType
        Select Case (If(declarado, "TEXTO")).ToUpperInvariant
            ' This list of entity types must match the one in ConvertirSegunTipo, or a value would
            ' be converted to one type and declared as another.
            Case "ENTERO", "SUCURSAL", "ALMACEN", "CLIENTE", "PROVEEDOR", "ARTICULO", "USUARIO", "FAMILIA_GASTO", "CONCEPTO_GASTO", "PROYECTO"
                Return NpgsqlTypes.NpgsqlDbType.Integer
            Case "DECIMAL"
                Return NpgsqlTypes.NpgsqlDbType.Numeric
            Case "FECHA"
                Return NpgsqlTypes.NpgsqlDbType.Date
            Case "BOOL"
                Return NpgsqlTypes.NpgsqlDbType.Boolean
            Case Else
                Return NpgsqlTypes.NpgsqlDbType.Text
        End Select
    End Function

    ''' <summary>Convierte el texto del editor al tipo declarado del parametro (int,
    ''' decimal, date, bool o text) para que la comparacion contra la base funcione.
    ''' Vacio manda DBNull. Un valor que no pasa la conversion tira una excepcion
    ''' manejable con el tipo y el valor que se mando.</summary>
    Private Function ConvertirSegunTipo(texto As String, declarado As String) As Object
        If String.IsNullOrWhiteSpace(texto) Then Return DBNull.Value
        Dim valor As String = texto.Trim
        Dim tipo As String = (If(declarado, "TEXTO")).ToUpperInvariant
        Try
            Select Case tipo
                Case "ENTERO", "SUCURSAL", "ALMACEN", "CLIENTE", "PROVEEDOR", "ARTICULO", "USUARIO", "FAMILIA_GASTO", "CONCEPTO_GASTO", "PROYECTO"
                    Return Integer.Parse(valor, Globalization.CultureInfo.InvariantCulture)
                Case "DECIMAL"
                    ' NumberStyles.Any with invariant culture reads a comma as a thousands
                    ' separator: "1,234.5" gives 1234.5 and "1,5" gives 15.
                    Return Decimal.Parse(valor, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                Case "FECHA"
                    Dim f As Date? = ResolverFecha(valor)
                    If f.HasValue Then Return f.Value
                    Throw New FormatException()
                Case "BOOL"
                    ' Any text other than "true" becomes False and never raises an error.
                    Return String.Equals(valor, "true", StringComparison.OrdinalIgnoreCase)
                Case Else
                    Return valor
            End Select
        Catch
            ' Parse failures, including integer overflow such as "3000000000", surface as this
            ' error with the type and the value.
            Throw New InvalidOperationException("El filtro de tipo " & tipo & " no acepta el valor """ & valor & """.")
        End Try
    End Function

    ''' <summary>Resuelve codigos de fecha a su fecha calendario: INICIO_MES, FIN_MES y
    ''' HOY. Tambien acepta fechas ISO o formateadas; cadena vacia o un texto que no es
    ''' fecha devuelven Nothing.</summary>
    Public Function ResolverFecha(valor As String) As Date?
        Dim clave As String = (If(valor, "")).Trim.ToUpperInvariant
        Select Case clave
            Case "INICIO_MES"
                ' Relative codes use the local clock of the machine running the report.
                Return New Date(Date.Today.Year, Date.Today.Month, 1)
            Case "FIN_MES"
                ' Last day of the current month, 28 to 31.
                Return New Date(Date.Today.Year, Date.Today.Month, Date.DaysInMonth(Date.Today.Year, Date.Today.Month))
            Case "HOY"
                Return Date.Today
            Case ""
                Return Nothing
            Case Else
                Dim fecha As Date
                ' ISO is tried first so "yyyy-MM-dd" never depends on the other parsers.
                If Date.TryParseExact(clave, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                    Return fecha
                End If
                If FormatoPos.LeerFecha(clave, fecha) Then Return fecha
                If Date.TryParse(clave, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                    Return fecha
                End If
                Return Nothing
        End Select
    End Function

    ''' <summary> Indica si el SQL menciona un parametro dado. </summary>
    Public Function MencionaParametro(sql As String, nombre As String) As Boolean
        ' The name is escaped, so its characters match literally. "\b" stops "@desde" from
        ' matching inside "@desde2". Callers pass non-empty names.
        Return Regex.IsMatch(If(sql, ""), "@" & Regex.Escape(nombre) & "\b", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>Normaliza el nombre de un parametro: sin la @ inicial y solo con letras,
    ''' numeros y guion bajo.</summary>
    Public Function LimpiarNombreParametro(nombre As String) As String
        ' Example: " @fecha-desde " becomes "fechadesde". Non-ASCII letters are dropped too, so
        ' "año" becomes "ao".
        Return Regex.Replace((If(nombre, "")).Trim.TrimStart("@"c), "[^A-Za-z0-9_]", "")
    End Function

    ''' <summary>Convierte el texto del editor en un valor tipado para el driver
    ''' (fecha, numero, bool o cadena).</summary>
    Private Function ConvertirValor(texto As String) As Object
        If String.IsNullOrWhiteSpace(texto) Then Return DBNull.Value
        Dim valor As String = texto.Trim

        Dim fecha As Date
        ' The order of checks decides the type: dates first, then integers before decimals, so "5"
        ' goes as Integer and "00123" as 123 with its leading zeros lost.
        If Date.TryParseExact(valor, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then Return fecha
        If Date.TryParseExact(valor, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then Return fecha

        Dim entero As Integer
        If Integer.TryParse(valor, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, entero) Then Return entero

        Dim decimalValor As Decimal
        ' NumberStyles.Any also accepts exponents: "1e3" becomes 1000.
        If Decimal.TryParse(valor, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, decimalValor) Then Return decimalValor

        If String.Equals(valor, "true", StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(valor, "false", StringComparison.OrdinalIgnoreCase) Then Return False

        ' Anything that matches no earlier check is sent as text.
        Return valor
    End Function

#End Region

#Region "Exportar / importar"

    ''' <summary>Serializa el reporte como JSON indentado, pensado para hacerlo
    ''' legible y editable a mano.</summary>
    Public Function Exportar(id As Integer) As String
        ' Id, company, active flag, hash and order are not exported; Importar takes the company
        ' from its caller and the order from the position in each list.
        Dim dto As ReporteDTO = Obtener(id)
        Dim raiz As New JsonObject()
        raiz("formato") = "teltarel-reporte"
        raiz("version") = 1
        raiz("codigo") = dto.Codigo
        raiz("nombre") = dto.Nombre
        raiz("descripcion") = dto.Descripcion
        raiz("grupo") = dto.Grupo
        raiz("permiso") = dto.Permiso
        raiz("tope") = dto.Tope
        raiz("sustantivo") = dto.Sustantivo
        raiz("firmas") = If(dto.Firmas, "")
        ' This replaces the 1 written above, so the file carries the report's own version, which
        ' factory seeding compares.
        raiz("version") = dto.Version
        raiz("perfiles") = String.Join(",", dto.Perfiles)
        raiz("sql") = dto.Sql

        Dim parametros As New JsonArray()
        For Each p In dto.Parametros
            Dim nodo As New JsonObject()
            nodo("nombre") = p.Nombre
            nodo("etiqueta") = p.Etiqueta
            nodo("tipo") = p.Tipo
            nodo("obligatorio") = p.Obligatorio
            nodo("valorDefault") = p.ValorDefault
            nodo("opciones") = p.Opciones
            parametros.Add(nodo)
        Next
        raiz("parametros") = parametros

        Dim columnas As New JsonArray()
        For Each c In dto.Columnas
            Dim nodo As New JsonObject()
            nodo("nombre") = c.Nombre
            nodo("etiqueta") = c.Etiqueta
            nodo("formato") = c.Formato
            nodo("ancho") = c.Ancho
            nodo("alineacion") = c.Alineacion
            nodo("visible") = c.Visible
            nodo("totalizar") = c.Totalizar
            columnas.Add(nodo)
        Next
        raiz("columnas") = columnas

        Return raiz.ToJsonString(New Text.Json.JsonSerializerOptions With {.WriteIndented = True})
    End Function

    ''' <summary>Importa un reporte desde JSON, lo guarda en la empresa destino
    ''' (actualizando el de mismo codigo si existe) y devuelve el DTO.</summary>
    Public Function Importar(json As String, empresaId As Integer?) As ReporteDTO
        Dim raiz As JsonObject = TryCast(JsonNode.Parse(json), JsonObject)
        If raiz Is Nothing Then Throw New InvalidOperationException("El archivo no es un reporte de TELTAREL.")
        If TextoDe(raiz, "formato") <> "teltarel-reporte" Then
            Throw New InvalidOperationException("El archivo no es un reporte de TELTAREL (falta la marca de formato).")
        End If

        Dim dto As New ReporteDTO With {
            .Codigo = TextoDe(raiz, "codigo"),
            .Nombre = TextoDe(raiz, "nombre"),
            .Descripcion = TextoDe(raiz, "descripcion"),
            .Grupo = TextoDe(raiz, "grupo"),
            .Permiso = TextoDe(raiz, "permiso"),
            .Sql = TextoDe(raiz, "sql"),
            .Sustantivo = TextoDe(raiz, "sustantivo"),
            .Firmas = TextoDe(raiz, "firmas"),
            .Tope = EnteroDe(raiz, "tope"),
            .Version = Math.Max(1, EnteroDe(raiz, "version")),
            .Perfiles = TextoDe(raiz, "perfiles").Split(","c).Select(Function(x) x.Trim).Where(Function(x) x <> "").ToList
        }
        dto.EmpresaId = empresaId
        ' Importing always reactivates the report, even if the existing row was inactive.
        dto.Activo = True
        With dto
            If String.IsNullOrWhiteSpace(.Sustantivo) Then .Sustantivo = "registros"
            If String.IsNullOrWhiteSpace(.Grupo) Then .Grupo = "General"
            If String.IsNullOrWhiteSpace(.Permiso) Then .Permiso = PermisoSugerido(.Codigo)
        End With

        ' Parameters and columns take their order from their position in the file.
        Dim parametros As JsonArray = TryCast(raiz("parametros"), JsonArray)
        If parametros IsNot Nothing Then
            For Each elem In parametros
                Dim nodo As JsonObject = TryCast(elem, JsonObject)
                If nodo Is Nothing Then Continue For
                dto.Parametros.Add(New ReporteParametroDTO With {
                    .Nombre = TextoDe(nodo, "nombre"),
                    .Etiqueta = TextoDe(nodo, "etiqueta"),
                    .Tipo = TextoDe(nodo, "tipo"),
                    .Obligatorio = BooleanoDe(nodo, "obligatorio"),
                    .ValorDefault = TextoDe(nodo, "valorDefault"),
                    .Opciones = TextoDe(nodo, "opciones")
                })
            Next
        End If

        Dim columnas As JsonArray = TryCast(raiz("columnas"), JsonArray)
        If columnas IsNot Nothing Then
            For Each elem In columnas
                Dim nodo As JsonObject = TryCast(elem, JsonObject)
                If nodo Is Nothing Then Continue For
                ' BooleanoDe returns False for a missing key, so a column without "visible" is
                ' imported hidden.
                dto.Columnas.Add(New ReporteColumnaDTO With {
                    .Nombre = TextoDe(nodo, "nombre"),
                    .Etiqueta = TextoDe(nodo, "etiqueta"),
                    .Formato = TextoDe(nodo, "formato"),
                    .Ancho = EnteroDe(nodo, "ancho"),
                    .Alineacion = TextoDe(nodo, "alineacion"),
                    .Visible = BooleanoDe(nodo, "visible"),
                    .Totalizar = BooleanoDe(nodo, "totalizar")
                })
            Next
        End If

        ' Si el codigo ya existe en la empresa destino, se actualiza en lugar de duplicarlo.
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion
            cn.Open()
            Using cmd As Npgsql.NpgsqlCommand = New Npgsql.NpgsqlCommand(
                "SELECT id FROM rep_reportes WHERE codigo=@c::citext AND COALESCE(empresa_id,0)=@e", cn)
                cmd.Parameters.AddWithValue("@c", dto.Codigo)
                cmd.Parameters.AddWithValue("@e", If(empresaId.HasValue, empresaId.Value, 0))
                Dim valor As Object = cmd.ExecuteScalar
                If valor IsNot Nothing AndAlso Not IsDBNull(valor) Then dto.Id = Convert.ToInt32(valor)
            End Using
        End Using

        ' For an existing row, Guardar keeps the stored hash because the imported DTO has none.
        ' actualizacion_disponible is written as 0.
        Guardar(dto)
        Return dto
    End Function

    Private Function TextoDe(nodo As JsonObject, clave As String) As String
        Dim valor As JsonNode = nodo(clave)
        ' For a JSON string this yields the bare text. A missing key yields "".
        Return If(valor Is Nothing, "", valor.ToString)
    End Function

    Private Function EnteroDe(nodo As JsonObject, clave As String) As Integer
        Dim v As Integer
        ' Text that is not a plain integer, such as "12.5", gives 0.
        Return If(Integer.TryParse(TextoDe(nodo, clave), v), v, 0)
    End Function

    Private Function BooleanoDe(nodo As JsonObject, clave As String) As Boolean
        Dim v As Boolean
        ' Only "true" or "false", in any case, parse. "1" and missing keys give False.
        Return If(Boolean.TryParse(TextoDe(nodo, clave), v), v, False)
    End Function

#End Region

End Module
