' Removes, saves and lists catalog rows in a PostgreSQL point-of-sale database: branches,
' warehouses, bank assignments, SAT combo lists and article lines (families) with their POS
' display order. Removal first asks whether the row is a system catalog or is really used, and
' then either deactivates it or tries a physical DELETE. Usage comes from foreign keys read from
' information_schema plus a fixed map of text references, minus the catalog's own auxiliary
' tables. Helpers that take a connection run on the caller's connection, while public loaders and
' savers open their own through Conexion and scope rows to the active company with
' Sesion.FragmentoFiltroEmpresa. Branch saves and line reordering run inside one transaction per
' call, so each row and its derived values are written together.
Imports Npgsql
Public Module CatalogosPos

    ' Tablas PROPIAS del menu Catalogos que se ignoran al detectar usos (si no, ningun
    ' articulo podria eliminarse nunca porque caja/entradas lo referencian; el uso
    ' relevante es el documental)
    Private ReadOnly TablasPropiasIgnorar As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "cat_articulo_precios", "cat_articulo_precios_rango", "cat_articulo_precios_sucursal",
        "cat_articulo_codigos_barras", "cat_existencias_articulo", "inv_existencia_auxiliar",
        "pro_recetas", "sis_claves_autorizacion", "sis_permisos", "sis_usuario_almacenes",
        "sis_usuario_sucursales", "tes_empresas_impuestos", "cat_tipos_documento_polizas",
        "ven_documentos_folios"
    }

    ' Columnas de uso RELEVANTE que NO son foreign key (texto/codigo) y por tanto no estan
    ' en information_schema: (tabla, columna) => que tablas/columnas las usan realmente
    Private ReadOnly ColumnasSinFkConocidas As New Dictionary(Of String, (String, String)())(StringComparer.OrdinalIgnoreCase) From {
        {"cat_proveedores", {("ven_documentos", "proveedor_id")}},
        {"cat_conceptos_gasto", {("ven_documentos", "concepto_gasto_id"),
             ("ven_caja_movimientos", "concepto_gasto_id")}}
    }

    ' Catalogos protegidos/de sistema: NUNCA se eliminan; se dan de baja
    Private ReadOnly TablasSistemaExcluidas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "sis_modulos", "tes_empresas", "ven_tipos_documento", "tes_cuentas_contables"
    }

    ' Unica lista para los combos SAT (los catalogos SAT se siembran silenciosamente).
    Public ReadOnly TablasSatComboPermitidas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "cat_sat_config_vehicular", "cat_sat_tipo_permiso", "cat_sat_regimen_fiscal",
        "cat_sat_uso_cfdi", "cat_sat_forma_pago", "cat_sat_objeto_impuesto",
        "cat_sat_subtipo_remolque"
    }

    ''' <summary>Intenta DELETE fisico; si hay referencias (FK restrict), da de baja automatica (activo=false), decision A.</summary>
    Public Function EliminarOBaja(cn As NpgsqlConnection, tabla As String, id As Integer, Optional filtroEmpresa As String = "") As Boolean
        ' True = eliminado fisicamente ; False = dado de baja (activo = false)
        If TablasSistemaExcluidas.Contains(tabla) OrElse TieneUsoReal(cn, tabla, id) Then
            ' System catalogs and rows referenced by documents are never deleted physically; they
            ' are only deactivated, and the caller gets False to tell it so.
            DarDeBaja(cn, tabla, id, filtroEmpresa)
            Return False
        End If
        ' The DELETE is still guarded. A foreign key skipped by TieneUsoReal, such as one from an
        ' ignored own table, can block it with SQLSTATE 23503 (foreign_key_violation), and the row
        ' is then deactivated instead.
        Try
            ' filtroEmpresa is appended as is after the id condition, so it has to start with its
            ' own " AND ..." clause; with the empty default only the id selects the row.
            Using c As New NpgsqlCommand("DELETE FROM " & tabla & " WHERE id=@id" & filtroEmpresa, cn)
                c.Parameters.AddWithValue("@id", id)
                c.ExecuteNonQuery()
            End Using
            ' True means the row no longer exists in the table.
            Return True
        Catch ex As PostgresException When ex.SqlState = "23503"
            DarDeBaja(cn, tabla, id, filtroEmpresa)   ' decision A: baja automatica
            Return False
        End Try
    End Function

    ''' <summary>Baja automatica masiva (activo = false). No elimina nada, conserva la integridad.</summary>
    Public Sub DesactivarLote(cn As NpgsqlConnection, tabla As String, ids As List(Of Integer), Optional filtroEmpresa As String = "")
        ' Each id is deactivated one by one with the same company filter and with no usage check,
        ' because setting activo=false leaves every reference in place. An empty list does
        ' nothing.
        For Each id In ids
            DarDeBaja(cn, tabla, id, filtroEmpresa)
        Next
    End Sub

    ''' <summary>Hay roots de uso real: FK a la tabla (del metadato) o referencias conocidas por texto?</summary>
    Private Function TieneUsoReal(cn As NpgsqlConnection, tabla As String, id As Integer) As Boolean
        ' Each root is a (table, column) pair that may hold this table's id. The query below finds
        ' every foreign key in the current schema that points to the id column of the given table,
        ' pairing multi-column keys position by position, and DISTINCT merges a column that
        ' appears in more than one constraint.
        Dim roots As New List(Of (String, String))
        ' Roots por FK del metadato de PostgreSQL
        Using c As New NpgsqlCommand("
            SELECT DISTINCT kcu.table_name, kcu.column_name
            FROM information_schema.referential_constraints rc
            JOIN information_schema.key_column_usage kcu
              ON kcu.constraint_name = rc.constraint_name
             AND kcu.constraint_schema = rc.constraint_schema
            JOIN information_schema.key_column_usage destino
              ON destino.constraint_name = rc.unique_constraint_name
             AND destino.constraint_schema = rc.unique_constraint_schema
             AND destino.ordinal_position = kcu.position_in_unique_constraint
            WHERE rc.constraint_schema = current_schema()
              AND destino.table_name = @t
              AND destino.column_name = 'id'", cn)
            ' The table name is compared exactly as stored in information_schema.
            c.Parameters.AddWithValue("@t", tabla)
            Using r = c.ExecuteReader()
                While r.Read()
                    roots.Add((r.GetString(0), r.GetString(1)))
                End While
            End Using
        End Using
        ' Roots por referencia en texto (no son FK)
        If ColumnasSinFkConocidas.ContainsKey(tabla) Then
            ' Text references are added after the FK roots. For cat_conceptos_gasto this adds two
            ' roots, ven_documentos.concepto_gasto_id and ven_caja_movimientos.concepto_gasto_id.
            roots.AddRange(ColumnasSinFkConocidas(tabla))
        End If
        For Each root In roots
            ' References from the catalog's own tables (prices, barcodes, stock, permissions,
            ' folios...) do not count as usage. An article that only has price or barcode rows can
            ' therefore go on to the DELETE, which then decides what happens to them.
            If TablasPropiasIgnorar.Contains(root.Item1) Then Continue For
            ' Stops at the first root that holds the id, so no probe runs after a hit.
            If ExisteReferencia(cn, root.Item1, root.Item2, id) Then Return True
        Next
        ' No roots, or only ignored ones, means the caller may try a physical delete.
        Return False
    End Function

    Private Function ExisteReferencia(cn As NpgsqlConnection, tabla As String, columna As String, id As Integer) As Boolean
        ' Table and column names come from the information_schema rows or from the fixed map;
        ' LIMIT 1 turns the query into an existence probe.
        Using c As New NpgsqlCommand("SELECT 1 FROM " & tabla & " WHERE " & columna & "=@id LIMIT 1", cn)
            c.Parameters.AddWithValue("@id", id)
            ' ExecuteScalar returns Nothing when no row matches, so any returned value (the
            ' constant 1) means the id is referenced.
            Return c.ExecuteScalar() IsNot Nothing
        End Using
    End Function

    Private Sub DarDeBaja(cn As NpgsqlConnection, tabla As String, id As Integer, filtroEmpresa As String)
        ' The table needs an activo column. If no row matches the id and filter, nothing changes
        ' and no error is raised.
        Using c As New NpgsqlCommand("UPDATE " & tabla & " SET activo=false WHERE id=@id" & filtroEmpresa, cn)
            c.Parameters.AddWithValue("@id", id)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ' Guardado simple factorizado para nivel1 (tablas puras + sat_*).
    ' campos: columna destino -> valor de texto del textbox; se tipan leyendo el information_schema.
    ''' <summary>Convierte el texto capturado al tipo real de la columna (elimina Convert.To* repetido).</summary>
    Private Function ValorTipado(texto As String, tipoSql As String) As Object
        ' Blank or whitespace text becomes SQL NULL for every type, so clearing a textbox clears
        ' the column.
        If String.IsNullOrWhiteSpace(texto) Then Return DBNull.Value
        Dim v = texto.Trim()
        ' tipoSql is the data_type text from information_schema, such as "integer" or "character
        ' varying"; any type not listed falls to Case Else.
        Select Case tipoSql.ToLowerInvariant()
            Case "integer", "smallint", "bigint"
                Dim entero As Long
                ' Text that is not a whole number, such as "12.5", is passed on as the original
                ' trimmed string.
                Return If(Long.TryParse(v, entero), CType(entero, Object), v)
            Case "numeric", "decimal", "real", "double precision"
                Dim numero As Decimal
                ' Invariant culture is tried first, so "1234.56" parses with a dot whatever the
                ' machine culture is. If that fails the current culture is tried, and only then is
                ' the raw string returned.
                Return If(Decimal.TryParse(v, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, numero), CType(numero, Object),
                       If(Decimal.TryParse(v, numero), CType(numero, Object), v))
            Case "boolean"
                ' Textbox libre -> bool de verdad (antes se mandaba el string y POSTGRESQL lo rechazaba)
                Select Case v.ToLowerInvariant()
                    ' Spanish and English spellings are accepted in any case, with or without the
                    ' accent on "sí".
                    Case "true", "t", "1", "si", "sí", "yes", "y" : Return True
                    Case "false", "f", "0", "no", "n" : Return False
                    Case Else : Return v    ' si no se reconoce, PG lo rechaza con mensaje entendible
                End Select
            Case "date"
                Dim fecha As Date
                ' Text that does not parse as a date is sent as the raw string, so PostgreSQL rejects it.
                Return If(Date.TryParse(v, fecha), CType(fecha.Date, Object), v)
            ' Covers text, varchar and every other unlisted type, such as timestamps.
            Case Else : Return v            ' text/varchar el mismo string; PG lo parsea
        End Select
    End Function

    ''' <summary>
    ''' Inserts a row when id is 0, or updates it otherwise, in a simple catalog table from textbox
    ''' text. Each value is typed by its column's information_schema type, and the row id is
    ''' returned.
    ''' </summary>
    Public Function GuardarCatalogoSimple(cn As NpgsqlConnection, tabla As String, id As Integer, campos As Dictionary(Of String, String), activo As Boolean) As Integer
        Dim permitidas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim tipos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Columns and types are read from the current schema. If the table is not found,
        ' permitidas stays empty and every field then fails the check below.
        Using c As New NpgsqlCommand("SELECT column_name, data_type FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t", cn)
            c.Parameters.AddWithValue("@t", tabla)
            Using r = c.ExecuteReader()
                While r.Read()
                    permitidas.Add(r.GetString(0))
                    tipos(r.GetString(0)) = r.GetString(1)
                End While
            End Using
        End Using
        ' Whitelist: cualquier columna no permitida es error de programador (no se siguen construyendo filtros)
        For Each colCap In campos.Keys
            ' Field names become SQL identifiers and parameter names, so each one has to be a real
            ' column of the table; the match ignores case.
            If Not permitidas.Contains(colCap) Then Throw New ArgumentException("Columna no valida para " & tabla & ": " & colCap)
        Next
        ' When the table has empresa_id, inserts stamp the active company and updates are limited
        ' to it.
        Dim tieneEmpresa = permitidas.Contains("empresa_id")
        Dim esNuevo = (id = 0)
        ' activo is always written, from the argument, after the captured fields.
        Dim colsUpd = campos.Keys.Concat({"activo"}).ToList()
        Dim sql As String
        If esNuevo Then
            ' Example: campos {codigo, nombre} on a table with empresa_id gives INSERT INTO
            ' t(empresa_id,codigo,nombre,activo) VALUES(@empresa_id,@codigo,@nombre,@activo).
            Dim colsIns = If(tieneEmpresa, (New String() {"empresa_id"}).Concat(colsUpd).ToList(), colsUpd)
            sql = "INSERT INTO " & tabla & "(" & String.Join(",", colsIns) & ") VALUES(" & String.Join(",", colsIns.Select(Function(n) "@" & n)) & ")"
        Else
            ' With the same example an update becomes UPDATE t SET
            ' codigo=@codigo,nombre=@nombre,activo=@activo WHERE id=@id, followed by the company
            ' filter.
            sql = "UPDATE " & tabla & " SET " & String.Join(",", colsUpd.Select(Function(n) n & "=@" & n)) & " WHERE id=@id"
            If tieneEmpresa Then sql &= Sesion.FragmentoFiltroEmpresa("empresa_id", False)
        End If
        Using c As New NpgsqlCommand(sql, cn)
            ' @id is added for inserts as well, where the SQL does not use it.
            c.Parameters.AddWithValue("@id", id)
            If esNuevo AndAlso tieneEmpresa Then c.Parameters.AddWithValue("@empresa_id", Sesion.EmpresaActivaId)
            For Each par In campos
                ' Every key passed the check above and so has an entry in tipos, which means the
                ' "text" fallback is not reached for those keys.
                c.Parameters.AddWithValue("@" & par.Key, ValorTipado(par.Value, If(tipos.ContainsKey(par.Key), tipos(par.Key), "text")))
            Next
            c.Parameters.AddWithValue("@activo", activo)
            c.ExecuteNonQuery()
            ' Inserts return the new id read by CompatibilidadPg from the executed command.
            ' Updates return the given id even when no row matched.
            Return If(esNuevo, CInt(CompatibilidadPg.LastInsertedId(c)), id)
        End Using
    End Function

    ' ===== COMBOS SAT (catalogos dinamicos cargados por seeders, sin filtro de empresa) =====
    Public Function ObtenerCatalogoSatCombo(tabla As String) As DataTable
        ' The table name is concatenated into the SQL, so only names in TablasSatComboPermitidas
        ' are accepted; any other name throws before a connection opens.
        If Not TablasSatComboPermitidas.Contains(tabla) Then Throw New ArgumentException("Tabla no permitida: " & tabla)
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' clave is aliased as id and joined into "clave - descripcion", so combos bind to the
            ' SAT key rather than a numeric id. Only active rows are returned, ordered by key,
            ' with no company filter.
            Using da As New NpgsqlDataAdapter("SELECT clave id, CONCAT(clave,' - ',descripcion) descripcion FROM " & tabla & " WHERE activo=true ORDER BY clave", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' ===== SUCURSALES =====
    ''' <summary>Sucursales con acceso del usuario, para el filtro de almacenes (id 0 = todas).</summary>
    Public Function ObtenerSucursalesConAcceso() As DataTable
        Dim dt As New DataTable()
        ' The columns are declared first so that the synthetic row 0, "Todas (con acceso)", sits
        ' above the sorted real branches.
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("nombre", GetType(String))
        dt.Rows.Add(0, "Todas (con acceso)")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql = "SELECT id, nombre FROM sis_sucursales WHERE activo=true"
            ' Users without access to all branches see only their permitted ids. An empty
            ' permission list adds " AND 1=0", which leaves only the row 0 in the result.
            If Not Sesion.AccesoTodasSucursales Then
                sql &= If(Sesion.SucursalesPermitidas.Count > 0,
                    " AND id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")", " AND 1=0")
            End If
            ' The company filter is applied on top of the branch restriction.
            sql &= Sesion.FragmentoFiltroEmpresa("empresa_id", False)
            sql &= " ORDER BY nombre"
            Using da As New NpgsqlDataAdapter(sql, cn)
                Dim tmp As New DataTable()
                da.Fill(tmp)
                ' Rows are copied after row 0 so that it stays first while the rest keep the name
                ' order.
                For Each r As DataRow In tmp.Rows
                    dt.Rows.Add(r("id"), r("nombre"))
                Next
            End Using
        End Using
        Return dt
    End Function

    ' ===== ALMACENES =====
    ''' <summary>Catalogo de almacenes (cat_almacenes) con sucursal, responsable y orden.</summary>
    Public Function ObtenerAlmacenesCatalogo(filtroSucursalId As Integer, filtroNombre As String) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' LEFT JOINs keep warehouses that have no branch or no responsible user, and their
            ' names come back as empty strings. activo is shown as "Si" or "No".
            Dim sql = "SELECT a.id, COALESCE(s.nombre,'') sucursal, a.codigo, a.nombre, a.tipo, " &
                "COALESCE(u.nombre,'') responsable, CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END activo, a.orden " &
                "FROM cat_almacenes a LEFT JOIN sis_sucursales s ON s.id=a.sucursal_id " &
                "LEFT JOIN sis_usuarios u ON u.id=a.responsable_usuario_id WHERE 1=1"
            ' A branch id of 0 or less means no branch filter.
            If filtroSucursalId > 0 Then sql &= " AND a.sucursal_id=@suc"
            ' The search ignores accents on both sides through sin_acentos and ignores case
            ' through ILIKE; the term is wrapped in % so it matches anywhere in the name.
            If Not String.IsNullOrWhiteSpace(filtroNombre) Then sql &= " AND sin_acentos(a.nombre::text) ILIKE sin_acentos(@nom)"
            ' The company filter is applied to the joined branch (s.empresa_id) with True as its
            ' second argument, while every other call in this module passes False.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", True) & " ORDER BY a.orden, a.nombre"
            Using da As New NpgsqlDataAdapter(sql, cn)
                ' Parameters are added only under the same conditions that put them into the SQL.
                If filtroSucursalId > 0 Then da.SelectCommand.Parameters.AddWithValue("@suc", filtroSucursalId)
                If Not String.IsNullOrWhiteSpace(filtroNombre) Then da.SelectCommand.Parameters.AddWithValue("@nom", "%" & filtroNombre.Trim() & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerAlmacenDetalle(id As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Returns the editable fields of one warehouse, or zero rows if the id does not exist;
            ' no company filter applies.
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand("SELECT sucursal_id, codigo, nombre, tipo, responsable_usuario_id, " &
                    "activo, orden FROM cat_almacenes WHERE id=@id", cn))
                da.SelectCommand.Parameters.AddWithValue("@id", id)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function GuardarAlmacen(id As Integer, sucursalId As Integer?, codigo As String, nombre As String, tipo As String,
                                   responsableUsuarioId As Integer?, activo As Boolean, Optional orden As Integer? = Nothing) As Integer
        Dim esNuevo = (id = 0)
        ' On insert a missing order becomes 0. On update COALESCE(@orden,orden) keeps the stored
        ' order when orden is Nothing.
        Dim sql = If(esNuevo,
            "INSERT INTO cat_almacenes(sucursal_id,codigo,nombre,tipo,responsable_usuario_id,activo,orden) " &
            "VALUES(@suc,@codigo,@nombre,@tipo,@resp,@activo,COALESCE(@orden,0))",
            "UPDATE cat_almacenes SET sucursal_id=@suc,codigo=@codigo::citext,nombre=@nombre,tipo=@tipo," &
            "responsable_usuario_id=@resp,activo=@activo,orden=COALESCE(@orden,orden) WHERE id=@id")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using c As New NpgsqlCommand(sql, cn)
                If Not esNuevo Then c.Parameters.AddWithValue("@id", id)
                ' A branch or responsible user given as Nothing is stored as SQL NULL.
                c.Parameters.AddWithValue("@suc", If(sucursalId.HasValue, CType(sucursalId.Value, Object), DBNull.Value))
                ' codigo and nombre must not be Nothing, because Trim is called on them.
                c.Parameters.AddWithValue("@codigo", codigo.Trim())
                c.Parameters.AddWithValue("@nombre", nombre.Trim())
                ' A blank type falls back to PRODUCTO_TERMINADO.
                c.Parameters.AddWithValue("@tipo", If(String.IsNullOrWhiteSpace(tipo), "PRODUCTO_TERMINADO", tipo))
                c.Parameters.AddWithValue("@resp", If(responsableUsuarioId.HasValue, CType(responsableUsuarioId.Value, Object), DBNull.Value))
                c.Parameters.AddWithValue("@activo", activo)
                ' @orden is declared as Integer so that a DBNull value still carries an integer
                ' type into COALESCE.
                c.Parameters.Add("@orden", NpgsqlTypes.NpgsqlDbType.Integer).Value = If(orden.HasValue, CType(orden.Value, Object), DBNull.Value)
                c.ExecuteNonQuery()
                ' Inserts return the new id; updates return the id they were given.
                Return If(esNuevo, CInt(CompatibilidadPg.LastInsertedId(c)), id)
            End Using
        End Using
    End Function

    ' ===== SUCURSALES (sis_sucursales) =====
    Public Function ObtenerSucursalesCatalogo() As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' COALESCE supplies display values for unset settings: bank repository 0, rounding
            ' step 1, allowed shortage 50 and active, below-cost block true, rounding off, and
            ' voucher days 0.
            Using da As New NpgsqlDataAdapter("SELECT id,nombre,domicilio,telefono,CASE WHEN activo=true THEN 'Si' ELSE 'No' END activo," &
                    "COALESCE(codigo_postal,'') codigo_postal,COALESCE(repositorio_banco_id,0) repositorio_banco_id," &
                    "pos_ocultar_sin_existencia,COALESCE(bloquear_venta_bajo_costo,true) bloquear_venta_bajo_costo," &
                    "COALESCE(redondear_total,false) redondear_total,COALESCE(redondeo_paso,1) redondeo_paso," &
                    "COALESCE(faltante_permitido_activo,true) faltante_permitido_activo," &
                    "COALESCE(faltante_permitido,50) faltante_permitido," &
                    "COALESCE(vale_devolucion_dias,0) vale_devolucion_dias " &
                    "FROM sis_sucursales WHERE 1=1" & Sesion.FragmentoFiltroEmpresa("empresa_id", False) & " ORDER BY nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Codigo corto (prefijo alfanumerico de hasta 3 caracteres) autogenerado y unico por empresa.</summary>
    Private Function CodigoCortoDisponible(cn As NpgsqlConnection, empresaId As Integer, nombre As String, sucursalId As Integer) As String
        ' 1) Deriva un prefijo de 3 caracteres del nombre (hasta donde alcance)
        Dim limpio = New String(If(nombre, "").Where(Function(c) Char.IsLetterOrDigit(c)).ToArray()).ToUpperInvariant()
        Dim prefijo = If(limpio.Length >= 3, limpio.Substring(0, 3), limpio)
        ' A name with no letters or digits falls back to "S" plus the branch id, for example "S7".
        If prefijo = "" Then Return "S" & CStr(sucursalId)
        ' 2) Verifica unicidad por empresa; agrega un numero al prefijo si choca con otro registro
        For intento = 1 To 20
            Dim candidato = If(intento = 1, prefijo, prefijo & CStr(intento))
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM sis_sucursales WHERE empresa_id=@e AND codigo=@c::citext AND id<>@id", cn)
                c.Parameters.AddWithValue("@e", empresaId)
                c.Parameters.AddWithValue("@c", candidato)
                c.Parameters.AddWithValue("@id", sucursalId)
                If Convert.ToInt32(c.ExecuteScalar()) = 0 Then Return candidato
            End Using
        Next
        ' After 20 clashes the "S" + id code is returned without a uniqueness check.
        Return "S" & CStr(sucursalId)
    End Function

    Public Function GuardarSucursal(id As Integer, nombre As String, domicilio As String, telefono As String,
                                    activo As Boolean, codigoPostal As String,
                                    Optional posOcultarSinExistencia As Boolean? = Nothing,
                                    Optional bloquearVentaBajoCosto As Boolean? = Nothing,
                                    Optional redondearTotal As Boolean? = Nothing,
                                    Optional redondeoPaso As Decimal? = Nothing,
                                    Optional faltantePermitido As Decimal? = Nothing,
                                    Optional faltantePermitidoActivo As Boolean? = Nothing,
                                    Optional valeDevolucionDias As Integer? = Nothing) As Integer
        Dim esNuevo = (id = 0)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Every statement below shares tx, so the row, its voucher days and its short code are
            ' committed together or not at all.
            Using tx = cn.BeginTransaction()
                ' On INSERT, null POS flags get their defaults through COALESCE; on UPDATE they
                ' keep the stored values. pos_ocultar_sin_existencia is written as given, so
                ' Nothing stores NULL in both cases.
                Dim sql = If(esNuevo,
                    "INSERT INTO sis_sucursales(empresa_id,nombre,domicilio,telefono,activo,codigo_postal,pos_ocultar_sin_existencia,bloquear_venta_bajo_costo,redondear_total,redondeo_paso,faltante_permitido,faltante_permitido_activo) VALUES(@empresa_id,@n,@d,@t,@a,@cp,@pose,COALESCE(@bbc,FALSE),COALESCE(@rt,FALSE),COALESCE(@rp,1),COALESCE(@fp,50),COALESCE(@fpa,TRUE))",
                    "UPDATE sis_sucursales SET nombre=@n,domicilio=@d,telefono=@t,activo=@a,codigo_postal=@cp,pos_ocultar_sin_existencia=@pose,bloquear_venta_bajo_costo=COALESCE(@bbc,bloquear_venta_bajo_costo),redondear_total=COALESCE(@rt,redondear_total),redondeo_paso=COALESCE(@rp,redondeo_paso),faltante_permitido=COALESCE(@fp,faltante_permitido),faltante_permitido_activo=COALESCE(@fpa,faltante_permitido_activo) WHERE id=@id" &
                    Sesion.FragmentoFiltroEmpresa("empresa_id", False))
                Dim idFinal As Integer
                Using c As New NpgsqlCommand(sql, cn, tx)
                    ' @id is added for both statements even though the INSERT does not use it.
                    c.Parameters.AddWithValue("@id", id)
                    If esNuevo Then c.Parameters.AddWithValue("@empresa_id", Sesion.EmpresaActivaId)
                    ' Nothing strings are stored as empty text, while a blank postal code is
                    ' stored as NULL.
                    c.Parameters.AddWithValue("@n", If(nombre, "").Trim())
                    c.Parameters.AddWithValue("@d", If(domicilio, "").Trim())
                    c.Parameters.AddWithValue("@t", If(telefono, "").Trim())
                    c.Parameters.AddWithValue("@a", activo)
                    c.Parameters.AddWithValue("@cp", If(Not String.IsNullOrWhiteSpace(codigoPostal), CType(codigoPostal.Trim(), Object), DBNull.Value))
                    c.Parameters.AddWithValue("@pose", If(posOcultarSinExistencia.HasValue, CType(posOcultarSinExistencia.Value, Object), DBNull.Value))
                    ' Flags POS: en UPDATE null => conserva el valor de la base (COALESCE); en INSERT => defaults
                    c.Parameters.Add(New NpgsqlParameter("@bbc", NpgsqlTypes.NpgsqlDbType.Boolean) With {.Value = If(bloquearVentaBajoCosto.HasValue, CType(bloquearVentaBajoCosto.Value, Object), DBNull.Value)})
                    c.Parameters.Add(New NpgsqlParameter("@rt", NpgsqlTypes.NpgsqlDbType.Boolean) With {.Value = If(redondearTotal.HasValue, CType(redondearTotal.Value, Object), DBNull.Value)})
                    ' A rounding step of 0 or less, or a negative allowed shortage, counts as not
                    ' given. For example redondeoPaso 0 keeps the stored step on update and stores
                    ' 1 on insert.
                    c.Parameters.Add(New NpgsqlParameter("@rp", NpgsqlTypes.NpgsqlDbType.Numeric) With {.Value = If(redondeoPaso.HasValue AndAlso redondeoPaso.Value > 0, CType(redondeoPaso.Value, Object), DBNull.Value)})
                    c.Parameters.Add(New NpgsqlParameter("@fp", NpgsqlTypes.NpgsqlDbType.Numeric) With {.Value = If(faltantePermitido.HasValue AndAlso faltantePermitido.Value >= 0, CType(faltantePermitido.Value, Object), DBNull.Value)})
                    c.Parameters.Add(New NpgsqlParameter("@fpa", NpgsqlTypes.NpgsqlDbType.Boolean) With {.Value = If(faltantePermitidoActivo.HasValue, CType(faltantePermitidoActivo.Value, Object), DBNull.Value)})
                    c.ExecuteNonQuery()
                    ' idFinal is the new id for inserts and the given id for updates; the steps
                    ' below use it.
                    idFinal = If(esNuevo, CInt(CompatibilidadPg.LastInsertedId(c)), id)
                End Using
                ' Voucher days are written in a separate statement and only when given; negative
                ' values are clamped, so -5 stores 0.
                If valeDevolucionDias.HasValue Then
                    Using vd As New NpgsqlCommand("UPDATE sis_sucursales SET vale_devolucion_dias=@v WHERE id=@id", cn, tx)
                        vd.Parameters.AddWithValue("@v", Math.Max(0, valeDevolucionDias.Value))
                        vd.Parameters.AddWithValue("@id", idFinal)
                        vd.ExecuteNonQuery()
                    End Using
                End If
                ' Codigo corto: obligatorio y unico por empresa -- se autogenera si la sucursal no lo tiene
                Dim cod As String = ""
                ' The code is read back from the row, so an existing code survives an update and
                ' only a missing or blank one is generated.
                Using cc As New NpgsqlCommand("SELECT COALESCE(codigo::text,'') FROM sis_sucursales WHERE id=@id", cn, tx)
                    cc.Parameters.AddWithValue("@id", idFinal)
                    cod = Convert.ToString(cc.ExecuteScalar())
                End Using
                If String.IsNullOrWhiteSpace(cod) Then
                    Dim empId As Integer
                    ' A NULL company falls back to 1 as the scope for the uniqueness check.
                    Using ce As New NpgsqlCommand("SELECT COALESCE(empresa_id,1) FROM sis_sucursales WHERE id=@id", cn, tx)
                        ce.Parameters.AddWithValue("@id", idFinal)
                        empId = Convert.ToInt32(ce.ExecuteScalar())
                    End Using
                    Using ca As New NpgsqlCommand("UPDATE sis_sucursales SET codigo=@c::citext WHERE id=@id", cn, tx)
                        ' The code is built from the name as passed in; spaces and symbols are
                        ' dropped by CodigoCortoDisponible.
                        ca.Parameters.AddWithValue("@c", CodigoCortoDisponible(cn, empId, nombre, idFinal))
                        ca.Parameters.AddWithValue("@id", idFinal)
                        ca.ExecuteNonQuery()
                    End Using
                End If
                ' Sucursal NUEVA -> folios iniciales ligados a ella (POR_SUCURSAL) para todo tipo documental activo
                If esNuevo AndAlso Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos_folios") Then
                    Dim tiposDoc As New List(Of Integer)
                    ' Active document types are read completely before the loop, so the reader is
                    ' closed by the time AsegurarFolioGeneral uses the same connection.
                    Using ct As New NpgsqlCommand("SELECT id FROM ven_tipos_documento WHERE activo=true", cn, tx)
                        Using rt = ct.ExecuteReader()
                            While rt.Read() : tiposDoc.Add(rt.GetInt32(0)) : End While
                        End Using
                    End Using
                    For Each tipoDocId In tiposDoc
                        DocumentosPos.AsegurarFolioGeneral(cn, idFinal, tipoDocId)
                    Next
                End If
                ' Sucursal NUEVA -> asegura los repositorios financieros base
                If esNuevo AndAlso Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "tes_repositorios_financieros") Then
                    ' Runs once for each new branch, after the folios, on the same connection.
                    SistemaBootstrap.AsegurarRepositoriosFinancierosBase(cn)
                End If
                ' Commit happens only after every step. An exception before this point disposes tx
                ' without committing, which rolls back the branch changes.
                tx.Commit()
                Return idFinal
            End Using
        End Using
    End Function

    ''' <summary>Bancos disponibles para la sucursal: repositorios tipo BANCO activos de la empresa
    ''' (boveda/caja de sucursal se quedan en Multicuentas; se asignan alla, no aqui).</summary>
    Public Function ObtenerBancosParaSucursal() As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Each label joins the repository name, its bank name and its branch name in
            ' parentheses. Only active BANCO repositories of the active company are listed, sorted
            ' by repository name.
            Using da As New NpgsqlDataAdapter("SELECT r.id, CONCAT(r.nombre, COALESCE(CONCAT(' - ', b.nombre),''), COALESCE(CONCAT(' (', s.nombre, ')'),'')) nombre
FROM tes_repositorios_financieros r
LEFT JOIN cat_bancos b ON b.id = r.banco_id
LEFT JOIN sis_sucursales s ON s.id = r.sucursal_id
WHERE r.tipo='BANCO' AND r.activo=true" & Sesion.FragmentoFiltroEmpresa("r.empresa_id", False) & " ORDER BY r.nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Asigna (o quita, si repositorioBancoId es Nothing) el banco por default de la sucursal.
    ''' El repositorio APUNTADO tiene que seguir siendo una cuenta de BANCO activa.</summary>
    Public Sub AsignarBancoDeSucursal(sucursalId As Integer, repositorioBancoId As Integer?)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Passing Nothing clears the assignment and skips the check.
            If repositorioBancoId.HasValue Then
                Using c As New NpgsqlCommand("SELECT tipo FROM tes_repositorios_financieros WHERE id=@id AND activo=true", cn)
                    c.Parameters.AddWithValue("@id", repositorioBancoId.Value)
                    Dim tipo = c.ExecuteScalar()
                    ' Rejects an id that is missing, inactive or not of type BANCO by throwing, so
                    ' the UPDATE below never runs for it.
                    If tipo Is Nothing OrElse IsDBNull(tipo) OrElse tipo.ToString() <> "BANCO" Then
                        Throw New InvalidOperationException("El banco por default de la sucursal tiene que ser una cuenta de BANCO activa.")
                    End If
                End Using
            End If
            ' An unknown sucursalId updates no row and raises no error.
            Using c As New NpgsqlCommand("UPDATE sis_sucursales SET repositorio_banco_id=@rep WHERE id=@id", cn)
                c.Parameters.AddWithValue("@rep", If(repositorioBancoId.HasValue, CType(repositorioBancoId.Value, Object), DBNull.Value))
                c.Parameters.AddWithValue("@id", sucursalId)
                c.ExecuteNonQuery()
            End Using
        End Using
        ' The log entry is written after the connection closes, whether or not a row was updated.
        Bitacora.RegistrarBitacora("ASIGNAR_BANCO_SUCURSAL", "sis_sucursales", sucursalId, "Repositorio " & If(repositorioBancoId.HasValue, repositorioBancoId.Value.ToString(), "ninguno"))
    End Sub

    ' ===== LINEAS DE ARTICULO (catalogo "Familias" en el menu) =====

    Public Function HayOrdenPersonalizadoDeLineas() As Boolean
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Runs outside any transaction, passing Nothing as tx.
            Return HayOrdenPersonalizado(cn, Nothing)
        End Using
    End Function

    Private Function HayOrdenPersonalizado(cn As NpgsqlConnection, tx As NpgsqlTransaction) As Boolean
        ' True when at least one line of the active company has an order above 0; a NULL order
        ' counts as 0.
        Using c As New NpgsqlCommand("SELECT EXISTS(SELECT 1 FROM cat_lineas_articulo l WHERE COALESCE(l.orden,0) > 0" & Sesion.FragmentoFiltroEmpresa("l.empresa_id", False) & ")", cn)
            ' Assigning tx, which may be Nothing, lets the same query run inside a caller's
            ' transaction.
            c.Transaction = tx
            Return Convert.ToBoolean(c.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Ids de todas las familias en el orden POS: las ordenadas (orden>0) primero y las demas alfabeticas al final.</summary>
    Private Function IdsDeLineasEnOrden(cn As NpgsqlConnection, tx As NpgsqlTransaction) As List(Of Integer)
        Dim lista As New List(Of Integer)
        ' Lines with an order come first by that order, and the rest follow by description.
        ' Example: C(1), B(2), A(0), D(NULL) come out as C, B, A, D.
        Using c As New NpgsqlCommand("SELECT l.id FROM cat_lineas_articulo l WHERE 1=1" & Sesion.FragmentoFiltroEmpresa("l.empresa_id", False) & " ORDER BY CASE WHEN COALESCE(l.orden,0) > 0 THEN 0 ELSE 1 END, COALESCE(l.orden,0), l.descripcion", cn)
            c.Transaction = tx
            Using r = c.ExecuteReader()
                While r.Read() : lista.Add(r.GetInt32(0)) : End While
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Ids de las familias "visibles" en el POS (activas, con ambito Venta y con articulos activos); unico criterio que el POS replica al pintarlas.</summary>
    Private Function IdsDeLineasVisiblesEnPos(cn As NpgsqlConnection, tx As NpgsqlTransaction) As HashSet(Of Integer)
        Dim ids As New HashSet(Of Integer)
        ' ambitos is a comma-separated list, and "VENTA" must be one exact element, so "A, VENTA"
        ' (with a space) does not match. A line also needs at least one active article to count as
        ' visible.
        Using c As New NpgsqlCommand("SELECT l.id FROM cat_lineas_articulo l WHERE l.activo=true AND 'VENTA' = ANY(string_to_array(l.ambitos, ',')) AND EXISTS (SELECT 1 FROM cat_articulos a WHERE a.linea_id = l.id AND a.activo = true)" & Sesion.FragmentoFiltroEmpresa("l.empresa_id", False), cn)
            c.Transaction = tx
            Using r = c.ExecuteReader()
                While r.Read() : ids.Add(r.GetInt32(0)) : End While
            End Using
        End Using
        Return ids
    End Function

    Private Sub RenumerarLineas(cn As NpgsqlConnection, tx As NpgsqlTransaction, ids As List(Of Integer))
        For i = 0 To ids.Count - 1
            Using c As New NpgsqlCommand("UPDATE cat_lineas_articulo SET orden=@o, updated_at=CURRENT_TIMESTAMP WHERE id=@id AND COALESCE(orden,0) <> @o", cn)
                c.Transaction = tx
                c.Parameters.AddWithValue("@o", i + 1)
                c.Parameters.AddWithValue("@id", ids(i))
                c.ExecuteNonQuery()
            End Using
        Next
    End Sub

    Private Sub ColocarLineaEnOrden(cn As NpgsqlConnection, tx As NpgsqlTransaction, id As Integer, posicion As Integer)
        ' posicion is 1-based and clamped to the list. With 4 other lines, posicion 10 puts the
        ' line last (index 4), and 0 or less puts it first.
        Dim ordenActual = IdsDeLineasEnOrden(cn, tx)
        ordenActual.Remove(id)
        Dim p = Math.Max(0, Math.Min(ordenActual.Count, posicion - 1))
        ordenActual.Insert(p, id)
        ' Every line is renumbered, so lines that had order 0 also get explicit numbers once any
        ' line is placed.
        RenumerarLineas(cn, tx, ordenActual)
    End Sub

    Public Sub MoverLineaArticuloEnOrden(id As Integer, haciaArriba As Boolean, Optional soloDelPuntoDeVenta As Boolean = False)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim lista = IdsDeLineasEnOrden(cn, tx)
                Dim i = lista.IndexOf(id)
                ' The id has to be a line of the active company, as listed by IdsDeLineasEnOrden.
                If i < 0 Then Throw New InvalidOperationException("No existe la familia " & id & ".")
                Dim dir = If(haciaArriba, -1, 1)
                Dim j = i + dir
                ' In POS-only mode the move skips lines hidden from the POS, so the line swaps
                ' with the next visible neighbour. Example: A, B(hidden), C with A moved down
                ' gives C, B, A.
                If soloDelPuntoDeVenta Then
                    Dim visibles = IdsDeLineasVisiblesEnPos(cn, tx)
                    While j >= 0 AndAlso j < lista.Count AndAlso Not visibles.Contains(lista(j))
                        j += dir
                    End While
                End If
                ' When the line is already at the edge, or has no visible neighbour, this commits
                ' without changes and returns before the log entry is written.
                If j < 0 OrElse j >= lista.Count Then tx.Commit() : Return
                Dim aux = lista(j) : lista(j) = lista(i) : lista(i) = aux
                ' Renumbering after the swap gives every line a position, which turns the
                ' alphabetical tail into an explicit order.
                RenumerarLineas(cn, tx, lista)
                tx.Commit()
            End Using
        End Using
        Bitacora.RegistrarBitacora("MOVER_FAMILIA_POS", "cat_lineas_articulo", id, If(haciaArriba, "Subir", "Bajar"))
    End Sub

    Public Function ObtenerLineasArticuloCatalogo() As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' iva shows "(por articulo)" when taxes are decided per article and "(FALTA DECIDIR)"
            ' when no IVA is set. Tax ids and order default to 0 and ambitos to "VENTA", and rows
            ' follow the same order as IdsDeLineasEnOrden.
            Using da As New NpgsqlDataAdapter("
SELECT l.id, l.codigo, l.descripcion,
       CASE WHEN l.impuestos_por_articulo=true THEN '(por articulo)' ELSE COALESCE(i1.nombre,'(FALTA DECIDIR)') END iva,
       COALESCE(i2.nombre,'') ieps,
       CASE WHEN l.imagen_hash IS NULL THEN 'No' ELSE 'Si' END tiene_imagen, CASE WHEN l.activo=true THEN 'Si' ELSE 'No' END activo,
       COALESCE(l.impuesto_id,0) impuesto_id, COALESCE(l.impuesto2_id,0) impuesto2_id,
       l.impuestos_por_articulo,
       COALESCE(l.orden,0) orden, COALESCE(l.ambitos,'VENTA') ambitos, l.empresa_id
FROM cat_lineas_articulo l
LEFT JOIN cat_impuestos i1 ON i1.id=l.impuesto_id
LEFT JOIN cat_impuestos i2 ON i2.id=l.impuesto2_id
WHERE 1=1" & Sesion.FragmentoFiltroEmpresa("l.empresa_id", False) & " ORDER BY CASE WHEN COALESCE(l.orden,0) > 0 THEN 0 ELSE 1 END, COALESCE(l.orden,0), l.descripcion", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function ObtenerImagenLineaArticulo(id As Integer) As Byte()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using c As New NpgsqlCommand("SELECT imagen_contenido FROM cat_lineas_articulo WHERE id=@id", cn)
                c.Parameters.AddWithValue("@id", id)
                Dim res = c.ExecuteScalar()
                ' Nothing means there is no such row or no stored image.
                If res Is Nothing OrElse IsDBNull(res) Then Return Nothing
                Return CType(res, Byte())
            End Using
        End Using
    End Function

    Public Function GuardarLineaArticulo(id As Integer, codigo As String, descripcion As String, activo As Boolean,
                                         Optional impuestoId As Integer? = Nothing, Optional impuesto2Id As Integer? = Nothing,
                                         Optional impuestosPorArticulo As Boolean = False,
                                         Optional ambitos As String = "VENTA", Optional orden As Integer = 0) As Integer
        ' Regla de negocio: una familia lleva el impuesto CLARO. La excepcion es que decida por articulo.
        ' Una familia mixta (ej. ABARROTES: comida + papel + bolsas) SIEMPRE pasa por ahi -- que no se
        ' trague un foco ni una fotografia como si fuera coca-cola es justo de lo que avisa esa opcion.
        ' (Cerrado tras varias trampas reales: familias activas en 0% => articulos vendidos sin impuestos.)
        If activo AndAlso Not impuestosPorArticulo AndAlso
           (Not impuestoId.HasValue OrElse impuestoId.Value <= 0) Then
            Throw New InvalidOperationException(
                "Falta decidir el impuesto de esta familia." & vbCrLf & vbCrLf &
                "Asignale su IVA (y su IEPS si lo causa), o marca ""El impuesto se decide por articulo"" si de verdad es una familia mixta -- como ABARROTES, que junta comida con papel y bolsas." & vbCrLf & vbCrLf &
                "Lo que no se puede es dejarla en blanco: de ahi salieron los articulos que se vendian sin impuesto.")
        End If
        ' The check above applies only to active lines, so an inactive line can be saved without a
        ' tax.
        Dim esNuevo = (id = 0)
        Dim sql = If(esNuevo,
            "INSERT INTO cat_lineas_articulo(empresa_id,codigo,descripcion,activo,impuesto_id,impuesto2_id,impuestos_por_articulo,ambitos,orden) VALUES(@empresa_id,@codigo,@descripcion,@activo,@imp,@imp2,@porArt,@ambitos,@orden)",
            "UPDATE cat_lineas_articulo SET codigo=@codigo::citext,descripcion=@descripcion,activo=@activo,impuesto_id=@imp,impuesto2_id=@imp2,impuestos_por_articulo=@porArt,ambitos=@ambitos,orden=@orden WHERE id=@id" & Sesion.FragmentoFiltroEmpresa("empresa_id", False))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Called with both tax ids before the transaction begins; if it throws, nothing has
            ' been written.
            PrecioNetoPos.ExigirImpuestosSat(cn, Nothing, New Integer?() {impuestoId, impuesto2Id}, "La familia")
            Using tx = cn.BeginTransaction()
                Dim idFinal As Integer
                Using c As New NpgsqlCommand(sql, cn)
                    c.Transaction = tx
                    c.Parameters.AddWithValue("@codigo", codigo.Trim())
                    c.Parameters.AddWithValue("@descripcion", descripcion.Trim())
                    c.Parameters.AddWithValue("@activo", activo)
                    ' Tax ids of 0 or less are stored as NULL, the same way the rule above treats
                    ' them as missing.
                    c.Parameters.AddWithValue("@imp", If(impuestoId.HasValue AndAlso impuestoId.Value > 0, CType(impuestoId.Value, Object), DBNull.Value))
                    c.Parameters.AddWithValue("@imp2", If(impuesto2Id.HasValue AndAlso impuesto2Id.Value > 0, CType(impuesto2Id.Value, Object), DBNull.Value))
                    c.Parameters.AddWithValue("@porArt", impuestosPorArticulo)
                    ' Blank ambitos fall back to "VENTA", and a negative order is stored as 0.
                    c.Parameters.AddWithValue("@ambitos", If(String.IsNullOrWhiteSpace(ambitos), "VENTA", ambitos))
                    c.Parameters.AddWithValue("@orden", Math.Max(0, orden))
                    If esNuevo Then c.Parameters.AddWithValue("@empresa_id", Sesion.EmpresaActivaId)
                    If Not esNuevo Then c.Parameters.AddWithValue("@id", id)
                    c.ExecuteNonQuery()
                    ' The new id is needed below to place the line in order within the same
                    ' transaction.
                    idFinal = If(esNuevo, CInt(CompatibilidadPg.LastInsertedId(c)), id)
                End Using
                ' A positive order is then taken as a position and all lines are renumbered. For
                ' example orden 3 puts this line third and moves the lines after it down by one.
                If Math.Max(0, orden) > 0 Then ColocarLineaEnOrden(cn, tx, idFinal, orden)
                tx.Commit()
                Return idFinal
            End Using
        End Using
    End Function

End Module
