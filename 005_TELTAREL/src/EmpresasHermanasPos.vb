' Keeps the sister companies of one installation, each in its own PostgreSQL schema,
' cross-registered: each appears as a mirror row in the other's client and supplier catalogs, and
' factory link rules are seeded between each pair. EmpresasDeLaInstalacion reads the registry and
' picks one company per active schema. Asegurar, run from the current schema, first writes mirror
' rows in both directions for every other sister and only then seeds the rules, because rule
' seeding looks up those mirror rows and writes nothing when they are missing. Each seeding step
' runs in its own transaction with SET LOCAL search_path, so unqualified table names resolve to
' the schema being written. The screen-facing functions open their own connection, list the other
' sisters, read or change which catalog row represents a sister, and log the change through
' Bitacora.
Imports Npgsql
Imports System.Text.RegularExpressions

Public Module EmpresasHermanasPos
    '---- Empresas hermanas
    '
    'Empresas del mismo grupo, cada una en su propio esquema dentro de la misma
    'base. Cada una aparece en el directorio (clientes y proveedores) de la otra
    'con una fila espejo de codigo HERM-<esquema>, y entre ellas se siembran
    'reglas de enlace de fabrica: sin almacen y con destino por confirmar.
    Public Const PrefijoCodigo As String = "HERM-"

    ''' <summary>
    ''' Accepts 1 to 63 characters: a lowercase letter or underscore, then lowercase letters, digits
    ''' or underscores, so "Ventas" or "a-b" are rejected. Schema names pass through this check
    ''' before they are spliced inside double quotes into SQL text.
    ''' </summary>
    Private Function EsIdentificador(ByVal e As String) As Boolean
        Return Not String.IsNullOrEmpty(e) AndAlso Regex.IsMatch(e, "^[a-z_][a-z0-9_]{0,62}$")
    End Function

    '---- Quienes son las hermanas de ESTA instalacion ----
    '
    'Las empresas de la instalacion se registran en global.sis_instalacion_empresas;
    'de cada esquema activo se toma la primera empresa de su tes_empresas.
    Public Class Hermana
        ''' <summary>
        ''' Filled only from registry names that passed EsIdentificador.
        ''' </summary>
        Public Property Esquema As String = ""
        ''' <summary>
        ''' Lowest id in that schema's tes_empresas.
        ''' </summary>
        Public Property EmpresaId As Integer
        ''' <summary>
        ''' Nombre and Rfc come COALESCEd to "" by the query, so they are never Nothing when built
        ''' here.
        ''' </summary>
        Public Property Nombre As String = ""
        Public Property Rfc As String = ""
    End Class
    ''' <summary>
    ''' Returns an empty list when the registry table does not exist; otherwise the list follows
    ''' orden, then esquema, and silently skips schemas that fail the identifier check, lack
    ''' tes_empresas, or have no rows in it.
    ''' </summary>
    Public Function EmpresasDeLaInstalacion(ByVal cn As NpgsqlConnection) As List(Of Hermana)
        Dim res As New List(Of Hermana)
        ' to_regclass yields NULL instead of raising an error for a missing table, so the check is
        ' a plain false.
        Using chk = New NpgsqlCommand("SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL", cn)
            If Not Convert.ToBoolean(chk.ExecuteScalar()) Then Return res
        End Using
        ' Names are read in full first because Npgsql allows only one open reader per connection,
        ' and the loop below runs further commands.
        Dim lista As New List(Of String)
        Using cmd As New NpgsqlCommand("SELECT esquema FROM global.sis_instalacion_empresas WHERE activo ORDER BY orden, esquema", cn)
            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                While rd.Read() : lista.Add(rd.GetString(0)) : End While
            End Using
        End Using
        ' Filtering here keeps unchecked names out of the quoted schema text below.
        For Each es As String In lista.Where(AddressOf EsIdentificador)
            ' The CASE returns SQL NULL for a missing table, which ExecuteScalar reports as
            ' DBNull, so the schema is skipped.
            Using chk = New NpgsqlCommand("SELECT CASE WHEN to_regclass('""" & es & """.tes_empresas') IS NULL THEN NULL ELSE 1 END", cn)
                If chk.ExecuteScalar() Is DBNull.Value Then Continue For
            End Using
            ' rfc is cast to text so it reads as a string whatever its column type.
            Using cmd As New NpgsqlCommand("SELECT id, COALESCE(nombre,''), COALESCE(rfc::text,'') FROM """ & es & """.tes_empresas ORDER BY id LIMIT 1", cn)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    If rd.Read() Then res.Add(New Hermana() With {.Esquema = es, .EmpresaId = rd.GetInt32(0), .Nombre = rd.GetString(1), .Rfc = rd.GetString(2)})
                End Using
            End Using
        Next
        Return res
    End Function

    '---- Sembrar directorio espejo ----
    '
    'Cada hermana entra al catalogo (clientes y proveedores) de la otra, dentro
    'del esquema de la otra. Si ya existe la fila con su codigo HERM- solo se
    'refresca; si ya hay otra fila que la representa, no se vuelve a meter.
    'Despues se siembran las reglas de fabrica entre cada par de hermanas.
    '
    'Si ESTA no es de la instalacion, regresa 0. Devuelve la suma de lo sembrado.
    Public Function Asegurar(ByVal cn As NpgsqlConnection) As Integer
        ' With fewer than two sisters there is no pair to link.
        Dim herms = EmpresasDeLaInstalacion(cn)
        If herms.Count < 2 Then Return 0
        Dim donde As String
        ' current_schema() is the first existing schema in the search_path; it decides which
        ' sister is "this" one.
        Using cmd As New NpgsqlCommand("SELECT current_schema()", cn)
            donde = Convert.ToString(cmd.ExecuteScalar())
        End Using
        Dim miHerm = herms.FirstOrDefault(Function(h) h.Esquema = donde)
        ' If the current schema is not registered, nothing is written.
        If miHerm Is Nothing Then Return 0
        Dim acum As Integer = 0
        ' Mirrors go both ways for each pair that includes this sister. Example: with sisters a, b
        ' and c, and a current, the calls are (a,b), (b,a), (a,c), (c,a); the pair b–c is not
        ' touched.
        For Each otra In herms.Where(Function(h) h.Esquema <> donde)
            acum += AsegurarEn(cn, donde, miHerm.EmpresaId, otra)
            acum += AsegurarEn(cn, otra.Esquema, otra.EmpresaId, miHerm)
        Next
        ' Runs after every mirror exists, because the rule methods look those rows up. Four calls
        ' per other sister: the sales rule and the order rule, each in both directions.
        For Each otra In herms.Where(Function(h) h.Esquema <> donde)
            acum += AsegurarReglas(cn, miHerm, otra)
            acum += AsegurarReglas(cn, otra, miHerm)
            acum += AsegurarReglaOrden(cn, miHerm, otra)
            acum += AsegurarReglaOrden(cn, otra, miHerm)
        Next
        ' The sum counts inserted rows only; refreshes done by AsegurarEn's UPDATE do not add to
        ' it.
        Return acum
    End Function

    'Siembra en el esquema "donde" la fila espejo de "quien" en clientes y en
    'proveedores. Las tablas que aun no tienen la columna empresa_hermana_esquema
    'se saltan.
    Private Function AsegurarEn(ByVal cn As NpgsqlConnection, ByVal donde As String,
            ByVal empresaId As Integer, ByVal quien As Hermana) As Integer
        ' donde is spliced into search_path, so it must pass the identifier check.
        If Not EsIdentificador(donde) Then Return 0
        Dim hecho As Integer = 0
        ' SET LOCAL lasts only until this transaction ends, so the connection's search_path
        ' returns to what it was after commit or rollback.
        Using tx = cn.BeginTransaction()
            Using cmd As New NpgsqlCommand("SET LOCAL search_path TO """ & donde & """, global, public", cn, tx)
                cmd.ExecuteNonQuery()
            End Using
            For Each tabla In {"cat_clientes", "cat_proveedores"}
                Dim codigo As String
                ' A catalog without the column in this schema is skipped, so an unmigrated schema
                ' gets no mirror rows.
                Using chk As New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t AND column_name='empresa_hermana_esquema'", cn, tx)
                    chk.Parameters.AddWithValue("@t", tabla)
                    If Convert.ToInt32(chk.ExecuteScalar()) = 0 Then Continue For
                End Using
                codigo = PrefijoCodigo & quien.Esquema.ToUpperInvariant()
                ' Refreshes the row with the HERM- code only when its mark or name differs, and
                ' only if no other row with a different code already carries the mark for this
                ' sister, so the sister never ends up represented twice.
                Using cmd As New NpgsqlCommand("UPDATE " & tabla & " SET empresa_hermana_esquema=@e, nombre=@n
 WHERE empresa_id=@emp AND codigo=@c::citext AND (empresa_hermana_esquema IS DISTINCT FROM @e OR nombre IS DISTINCT FROM @n)
   AND NOT EXISTS (SELECT 1 FROM " & tabla & " x WHERE x.empresa_id=@emp AND x.empresa_hermana_esquema=@e AND x.codigo <> @c::citext)", cn, tx)
                    cmd.Parameters.AddWithValue("@e", quien.Esquema)
                    ' An empty name falls back to the schema name, here and in the INSERT.
                    cmd.Parameters.AddWithValue("@n", If(quien.Nombre = "", quien.Esquema, quien.Nombre))
                    cmd.Parameters.AddWithValue("@emp", empresaId)
                    cmd.Parameters.AddWithValue("@c", codigo)
                    cmd.ExecuteNonQuery()
                End Using
                ' Inserts only when this company has no row with the mark and none with the code;
                ' citext makes the code match case-insensitive.
                Using cmd As New NpgsqlCommand("INSERT INTO " & tabla & " (empresa_id, codigo, nombre, rfc, activo, empresa_hermana_esquema)
 SELECT @emp, @c, @n, NULLIF(@r,''), TRUE, @e
  WHERE NOT EXISTS (SELECT 1 FROM " & tabla & " WHERE empresa_id=@emp AND (empresa_hermana_esquema=@e OR codigo=@c::citext))", cn, tx)
                    cmd.Parameters.AddWithValue("@emp", empresaId)
                    cmd.Parameters.AddWithValue("@c", codigo)
                    cmd.Parameters.AddWithValue("@n", If(quien.Nombre = "", quien.Esquema, quien.Nombre))
                    ' An empty or missing RFC is stored as NULL through NULLIF.
                    cmd.Parameters.AddWithValue("@r", If(quien.Rfc, ""))
                    cmd.Parameters.AddWithValue("@e", quien.Esquema)
                    ' Each table adds 0 or 1, so a call returns at most 2.
                    hecho += cmd.ExecuteNonQuery()
                End Using
            Next
            tx.Commit()
        End Using
        Return hecho
    End Function

    'Regla FABRICA de la vendedora a su hermana: sus ventas (VS0201 caja y
    'VS0103 remision) al cliente que representa a la hermana generan alla un
    'documento CE0104 al proveedor que representa a la vendedora. La regla nace
    'sin almacen, en modo APLICADO y con destino por confirmar. Si falta alguno
    'de los registros espejo o el tipo de documento, no siembra nada.
    Private Function AsegurarReglas(ByVal cn As NpgsqlConnection,
            ByVal vendedor As Hermana, ByVal comprador As Hermana) As Integer
        If Not EsIdentificador(vendedor.Esquema) OrElse Not EsIdentificador(comprador.Esquema) Then Return 0
        ' The buyer's schema, quoted for the qualified lookups below.
        Dim esquemaComprador = """" & comprador.Esquema & """"
        Dim hecho As Integer = 0
        Using tx = cn.BeginTransaction()
            ' Unqualified names (sis_enlaces_empresa, ven_tipos_documento, cat_clientes) now
            ' resolve to the seller's schema.
            Using cmd As New NpgsqlCommand("SET LOCAL search_path TO """ & vendedor.Esquema & """, global, public", cn, tx)
                cmd.ExecuteNonQuery()
            End Using
            ' Requires the links table and its destino_por_confirmar column in the seller's
            ' schema; without them the transaction is rolled back and 0 returned.
            Using cmdHayEnlaces As New NpgsqlCommand("SELECT to_regclass('sis_enlaces_empresa') IS NOT NULL AND EXISTS (SELECT 1 FROM information_schema.columns WHERE table_schema=current_schema() AND table_name='sis_enlaces_empresa' AND column_name='destino_por_confirmar')", cn, tx)
                If Not Convert.ToBoolean(cmdHayEnlaces.ExecuteScalar()) Then
                    tx.Rollback()
                    Return 0
                End If
            End Using
            ' Client row in the seller's catalog that carries the buyer's mark.
            Dim clienteEnC = IdQueLaRepresenta(cn, tx, "cat_clientes", comprador.Esquema)
            Dim proveedorEnV As Integer? = Nothing, ptVenta As Integer? = Nothing
            ' One row with two scalar subqueries in the buyer's schema: the active supplier row
            ' marked with the seller's schema, and the CE0104 type id; each is NULL when not
            ' found.
            Using cmd As New NpgsqlCommand("SELECT (SELECT id FROM " & esquemaComprador & ".cat_proveedores WHERE empresa_hermana_esquema=@v AND activo ORDER BY id LIMIT 1),
       (SELECT id FROM " & esquemaComprador & ".ven_tipos_documento WHERE codigo='CE0104' LIMIT 1)", cn, tx)
                cmd.Parameters.AddWithValue("@v", vendedor.Esquema)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    If rd.Read() Then
                        If Not rd.IsDBNull(0) Then proveedorEnV = rd.GetInt32(0)
                        If Not rd.IsDBNull(1) Then ptVenta = rd.GetInt32(1)
                    End If
                End Using
            End Using
            ' All three ids are needed; a missing one means the mirrors or the document type are
            ' not in place yet.
            If Not clienteEnC.HasValue OrElse Not proveedorEnV.HasValue OrElse Not ptVenta.HasValue Then
                tx.Rollback()
                Return 0
            End If
            ' One rule per origin type: VS0201 and VS0103.
            For Each origen In {"VS0201", "VS0103"}
                ' The origin type id comes from the seller's ven_tipos_documento; if the code is
                ' missing the SELECT yields no row and nothing is inserted. NOT EXISTS keys on
                ' origin company, origin type and counterpart, so an existing rule is neither
                ' duplicated nor changed.
                Using cmd As New NpgsqlCommand("INSERT INTO sis_enlaces_empresa (nombre, empresa_origen_id, tipo_documento_origen_id, contraparte_origen_id,
    empresa_destino_id, tipo_documento_destino_id, contraparte_destino_id, modo, almacen_destino_id, observaciones, activo, esquema_destino, destino_por_confirmar)
 SELECT @nom, @eo, td.id, @co, @ed, @tid, @cd, 'APLICADO', NULL, 'Regla de fabrica entre empresas hermanas', TRUE, @esq, TRUE
   FROM ven_tipos_documento td
  WHERE td.codigo = @orig
    AND NOT EXISTS (SELECT 1 FROM sis_enlaces_empresa x WHERE x.empresa_origen_id=@eo AND x.tipo_documento_origen_id=td.id AND x.contraparte_origen_id=@co)", cn, tx)
                    ' Example: a buyer named "Planta Sur" with VS0201 gives "Surtido a Planta Sur
                    ' (caja)"; Nombre is used as is, even when empty.
                    cmd.Parameters.AddWithValue("@nom", "Surtido a " & comprador.Nombre & If(origen = "VS0201", " (caja)", " (remision)"))
                    cmd.Parameters.AddWithValue("@eo", vendedor.EmpresaId)
                    cmd.Parameters.AddWithValue("@co", clienteEnC.Value)
                    cmd.Parameters.AddWithValue("@ed", comprador.EmpresaId)
                    cmd.Parameters.AddWithValue("@tid", ptVenta.Value)
                    ' The supplier row id read from the buyer's schema becomes the destination
                    ' counterpart.
                    cmd.Parameters.AddWithValue("@cd", proveedorEnV.Value)
                    cmd.Parameters.AddWithValue("@esq", comprador.Esquema)
                    cmd.Parameters.AddWithValue("@orig", origen)
                    ' 0 or 1 per origin type, so at most 2 per call.
                    hecho += cmd.ExecuteNonQuery()
                End Using
            Next
            tx.Commit()
        End Using
        Return hecho
    End Function

    'Regla FABRICA en el sentido inverso al de AsegurarReglas: el documento
    'CN0101 de la compradora al proveedor que representa a su hermana genera en
    'la hermana un documento VN0102 al cliente que representa a la compradora.
    'Tambien nace sin almacen y con destino por confirmar; si falta alguno de los
    'registros espejo o el tipo de documento, no siembra nada.
    Private Function AsegurarReglaOrden(ByVal cn As NpgsqlConnection,
            ByVal comprador As Hermana, ByVal vendedor As Hermana) As Integer
        If Not EsIdentificador(comprador.Esquema) OrElse Not EsIdentificador(vendedor.Esquema) Then Return 0
        ' The seller's schema, quoted for the qualified lookups below.
        Dim mp = """" & vendedor.Esquema & """"
        Using tx = cn.BeginTransaction()
            ' Here the unqualified names resolve to the buyer's schema, which is where the origin
            ' document lives.
            Using cmd As New NpgsqlCommand("SET LOCAL search_path TO """ & comprador.Esquema & """, global, public", cn, tx)
                cmd.ExecuteNonQuery()
            End Using
            ' Same requirement as in AsegurarReglas, checked this time in the buyer's schema.
            Using cmdHayEnlaces As New NpgsqlCommand("SELECT to_regclass('sis_enlaces_empresa') IS NOT NULL AND EXISTS (SELECT 1 FROM information_schema.columns WHERE table_schema=current_schema() AND table_name='sis_enlaces_empresa' AND column_name='destino_por_confirmar')", cn, tx)
                If Not Convert.ToBoolean(cmdHayEnlaces.ExecuteScalar()) Then
                    tx.Rollback()
                    Return 0
                End If
            End Using
            ' Supplier row in the buyer's catalog that carries the seller's mark.
            Dim proveedorEnC = IdQueLaRepresenta(cn, tx, "cat_proveedores", vendedor.Esquema)
            Dim clienteEnV As Integer? = Nothing, orCom As Integer? = Nothing
            ' From the seller's schema: the active client row marked with the buyer's schema, and
            ' the VN0102 type id.
            Using cmd As New NpgsqlCommand("SELECT (SELECT id FROM " & mp & ".cat_clientes WHERE empresa_hermana_esquema=@c AND activo ORDER BY id LIMIT 1),
       (SELECT id FROM " & mp & ".ven_tipos_documento WHERE codigo='VN0102' LIMIT 1)", cn, tx)
                cmd.Parameters.AddWithValue("@c", comprador.Esquema)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    If rd.Read() Then
                        If Not rd.IsDBNull(0) Then clienteEnV = rd.GetInt32(0)
                        If Not rd.IsDBNull(1) Then orCom = rd.GetInt32(1)
                    End If
                End Using
            End Using
            If Not proveedorEnC.HasValue OrElse Not clienteEnV.HasValue OrElse Not orCom.HasValue Then
                tx.Rollback()
                Return 0
            End If
            Dim insertadas As Integer
            ' CN0101 is looked up in the buyer's types; a missing code or an existing rule with
            ' the same origin company, type and counterpart inserts nothing.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_enlaces_empresa (nombre, empresa_origen_id, tipo_documento_origen_id, contraparte_origen_id,
    empresa_destino_id, tipo_documento_destino_id, contraparte_destino_id, modo, almacen_destino_id, observaciones, activo, esquema_destino, destino_por_confirmar)
 SELECT @nom, @eo, td.id, @co, @ed, @tid, @cd, 'APLICADO', NULL, 'Regla de fabrica entre empresas hermanas', TRUE, @esq, TRUE
   FROM ven_tipos_documento td
  WHERE td.codigo = 'CN0101'
    AND NOT EXISTS (SELECT 1 FROM sis_enlaces_empresa x WHERE x.empresa_origen_id=@eo AND x.tipo_documento_origen_id=td.id AND x.contraparte_origen_id=@co)", cn, tx)
                cmd.Parameters.AddWithValue("@nom", "Orden a " & vendedor.Nombre)
                cmd.Parameters.AddWithValue("@eo", comprador.EmpresaId)
                cmd.Parameters.AddWithValue("@co", proveedorEnC.Value)
                cmd.Parameters.AddWithValue("@ed", vendedor.EmpresaId)
                cmd.Parameters.AddWithValue("@tid", orCom.Value)
                cmd.Parameters.AddWithValue("@cd", clienteEnV.Value)
                cmd.Parameters.AddWithValue("@esq", vendedor.Esquema)
                ' 0 or 1.
                insertadas = cmd.ExecuteNonQuery()
            End Using
            tx.Commit()
            Return insertadas
        End Using
    End Function

    'Id del registro activo (cliente o proveedor) que representa a la empresa
    'hermana del esquema dado, o Nothing si no lo hay.
    Public Function IdQueLaRepresenta(ByVal cn As NpgsqlConnection,
            ByVal tx As NpgsqlTransaction,
            ByVal tabla As String, ByVal esquemaHermana As String) As Integer?
        ' Only these two names are accepted, because the table name is spliced into the SQL.
        If tabla <> "cat_clientes" AndAlso tabla <> "cat_proveedores" Then Throw New ArgumentException(tabla)
        ' The table is unqualified, so it resolves through the search_path set on the caller's
        ' transaction; the lowest active id wins.
        Using cmd As New NpgsqlCommand("SELECT id FROM " & tabla & " WHERE empresa_hermana_esquema=@e AND activo ORDER BY id LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@e", esquemaHermana)
            Dim o = cmd.ExecuteScalar()
            ' No row gives Nothing and a NULL id gives DBNull; both come back as Nothing.
            Return If(o IsNot Nothing AndAlso Not IsDBNull(o), Convert.ToInt32(o), CType(Nothing, Integer?))
        End Using
    End Function

    ''' <summary>
    ''' Uses its own connection and the default search_path. Returns the schema mark, or "" for an
    ''' unmarked row; a missing id also gives "", since Convert.ToString turns Nothing into an empty
    ''' string.
    ''' </summary>
    Public Function HermanaDe(ByVal tabla As String, ByVal id As Integer) As String
        If tabla <> "cat_clientes" AndAlso tabla <> "cat_proveedores" Then Throw New ArgumentException(tabla)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COALESCE(empresa_hermana_esquema,'') FROM " & tabla & " WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Return Convert.ToString(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    '---- Opciones para la pantalla: las otras empresas de la instalacion
    Public Class OpcionHermanaDTO
        Public Property Esquema As String = ""
        Public Property Nombre As String = ""
    End Class
    ''' <summary>
    ''' Lists every registered sister except the current schema, with the name falling back to the
    ''' schema; the list is empty when the registry table is absent.
    ''' </summary>
    Public Function OpcionesHermanas() As List(Of OpcionHermanaDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            Dim yo As String
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT current_schema()", cn)
                yo = Convert.ToString(cmd.ExecuteScalar())
            End Using
            Return EmpresasDeLaInstalacion(cn).
                Where(Function(h) h.Esquema <> yo).
                Select(Function(h) New OpcionHermanaDTO() With {.Esquema = h.Esquema, .Nombre = If(h.Nombre = "", h.Esquema, h.Nombre)}).ToList()
        End Using
    End Function

    'Marca (o desmarca, con esquema vacio) un cliente o proveedor como el que
    'representa a una empresa hermana. Los demas registros que la representaban
    'pierden la marca; los que no tienen documentos quedan retirados.
    Public Function DeclararHermana(ByVal tabla As String, ByVal id As Integer,
            ByVal esquema As String) As String
        If tabla <> "cat_clientes" AndAlso tabla <> "cat_proveedores" Then Throw New ArgumentException(tabla)
        ' Nothing becomes ""; an empty value means removing the mark.
        esquema = (If(esquema, "")).Trim()
        Dim avisos As New List(Of String)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Only other sisters of this installation are accepted, so the current schema itself
            ' is rejected.
            If esquema <> "" AndAlso Not OpcionesHermanas().Any(Function(o) o.Esquema = esquema) Then
                Throw New ArgumentException("Esa empresa no es de esta instalacion. Las empresas hermanas se declaran en el servidor que tiene a las dos (la matriz).")
            End If
            Using tx = cn.BeginTransaction()
                ' FOR UPDATE locks the row until commit. A missing row throws, and disposing the
                ' transaction rolls it back.
                Using cmd As New NpgsqlCommand("SELECT empresa_id FROM " & tabla & " WHERE id=@id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    If cmd.ExecuteScalar() Is Nothing Then Throw New ArgumentException("El registro no existe.")
                End Using
                ' NULLIF turns "" into NULL, which removes the mark.
                Using cmd As New NpgsqlCommand("UPDATE " & tabla & " SET empresa_hermana_esquema=NULLIF(@e,''), updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@e", esquema)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                If esquema <> "" Then
                    ' Column of ven_documentos that points at this catalog.
                    Dim colEnDocs = If(tabla = "cat_clientes", "cliente_id", "proveedor_id")
                    Dim otros As New List(Of (Id As Integer, Codigo As String, Docs As Long))
                    ' Other rows that carry the same mark or the system code HERM-<SCHEMA>, each
                    ' with its document count.
                    Using cmd As New NpgsqlCommand("SELECT x.id, x.codigo::text, (SELECT COUNT(*) FROM ven_documentos d WHERE d." & colEnDocs & "=x.id)
                                                      FROM " & tabla & " x WHERE x.id<>@id AND (x.empresa_hermana_esquema=@e OR x.codigo=@c::citext)", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.Parameters.AddWithValue("@e", esquema)
                        cmd.Parameters.AddWithValue("@c", PrefijoCodigo & esquema.ToUpperInvariant())
                        Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                            ' All rows are read before updating, since the open reader blocks
                            ' other commands on the connection.
                            While rd.Read() : otros.Add((rd.GetInt32(0), rd.GetString(1), rd.GetInt64(2))) : End While
                        End Using
                    End Using
                    For Each o In otros
                        Dim limpio = (o.Docs = 0)
                        ' Rows without documents are also deactivated, and their code is renamed
                        ' to free the HERM- code, e.g. "HERM-PLANTA_NORTE" with id 17 becomes
                        ' "HERM-PLANTA_NORTE-RETIRADO-17". Rows with documents keep their code and
                        ' stay active; they only lose the mark.
                        Using cmd As New NpgsqlCommand("UPDATE " & tabla & " SET empresa_hermana_esquema=NULL" & If(limpio, ", activo=false, codigo=(@c || '-RETIRADO-' || id)::citext", "") & ", updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn, tx)
                            cmd.Parameters.AddWithValue("@c", o.Codigo)
                            cmd.Parameters.AddWithValue("@id", o.Id)
                            cmd.ExecuteNonQuery()
                        End Using
                        avisos.Add(If(limpio, o.Codigo & " (el que creo el sistema, sin movimientos) quedo retirado.", o.Codigo & " tiene " & CStr(o.Docs) & " documento(s): ya no es la hermana, pero se queda con su historia."))
                    Next
                End If
                tx.Commit()
            End Using
        End Using
        ' Reached only after a successful commit, so a failed change is never logged.
        Bitacora.RegistrarBitacora("DECLARAR_EMPRESA_HERMANA", tabla, id, If(esquema = "", "Se quito la marca de empresa hermana.", "Es la empresa hermana " & esquema & ". " & String.Join(" ", avisos)))
        ' Trim drops the trailing space when there are no warnings.
        Return (If(esquema = "", "Ya no es empresa hermana.", "Listo: este registro representa a la empresa hermana. " & String.Join(" ", avisos))).Trim()
    End Function

End Module
