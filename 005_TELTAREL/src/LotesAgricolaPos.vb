' Stores agricultural lots in PostgreSQL through Npgsql, always filtered by the active company in
' Sesion.EmpresaActivaId: it lists, reads, creates, edits and changes the status of lots of type
' COSECHA, COMPRA or CONSIGNACION. Each public method that touches the database opens its own
' connection. Each write runs in one transaction, locks either the lot row or a per-company folio
' lock, and then reloads the lot through the private Obtener overload on the same connection and
' transaction before it commits. The type, checked by NormalizarTipo, decides whether a lot points
' to a crop cycle or to a supplier, and which three-letter folio prefix it gets.
Imports Npgsql

''' <summary>
''' Lote agrícola: producto cosechado, comprado o en consignación. Un lote se forma
''' por pesadas, y cada pesada es una `agr_lote_pesadas` con su bruto, tara y neto.
''' </summary>
Public Module LotesAgricolaPos

    Public Const PermisoLotes As String = "agrLotes"

    ''' <summary>Los tres tipos de lote: Cosecha (propio), Compra (a un proveedor), Consignación (de un proveedor).</summary>
    Public ReadOnly Tipos As String() = {"COSECHA", "COMPRA", "CONSIGNACION"}

    ''' <summary>Kilos por libra.</summary>
    Public Const KgPorLibra As Decimal = 0.45359237D

    ''' <summary>Prefijo del folio: COS (cosechado), CMP (comprado), CNG (consignado).</summary>
    Public Function PrefijoFolioLote(ByVal tipo As String) As String
        ' NormalizarTipo throws on an unknown type before the Select runs, so Case Else is reached
        ' only for COSECHA. All three prefixes are three letters long, and SiguienteFolio depends
        ' on that when it reads the number from position 4.
        Select Case NormalizarTipo(tipo)
            Case "COMPRA" : Return "CMP"
            Case "CONSIGNACION" : Return "CNG"
            Case Else : Return "COS"
        End Select
    End Function

    ''' <summary>Valida y devuelve el tipo en mayúsculas.</summary>
    Public Function NormalizarTipo(ByVal tipo As String) As String
        ' A null type becomes an empty string, which then fails the membership test and throws. It
        ' does not fail on the Trim call.
        Dim n As String = (If(tipo, "")).Trim.ToUpperInvariant
        If Not Tipos.Contains(n) Then _
            Throw New ArgumentException("Tipo de lote desconocido: '" & tipo & "' (COSECHA, COMPRA o CONSIGNACION).")
        Return n
    End Function

    ''' <summary>Convierte un peso a kilos según la unidad de captura: KILOS pasan tal cual, lo demás se toma como libras y se multiplica por 0.45359237.</summary>
    Public Function Kilos(ByVal peso As Decimal, ByVal unidad As String) As Decimal
        ' Any unit other than KILOS or KG is treated as pounds, including null, empty and unknown
        ' text. Example: 100 with "libras" gives 45.359237, rounded to 45.36. 50 with " kg " stays
        ' 50.00.
        Dim u As String = (If(unidad, "")).Trim.ToUpperInvariant
        ' Math.Round on Decimal with no mode uses round-half-to-even, so 2.345 becomes 2.34.
        If u = "KILOS" OrElse u = "KG" Then Return Math.Round(peso, 2)
        Return Math.Round(peso * KgPorLibra, 2)
    End Function

    ''' <summary>
    ''' Lotes de un tipo en la empresa, con su código de cultivo y rancho del
    ''' ciclo (solo Cosecha), kilos y estatus, de lo más nuevo a lo más viejo.
    ''' </summary>
    Public Function Listar(ByVal tipo As String, _
                           Optional ByVal desde As Date? = Nothing, Optional ByVal hasta As Date? = Nothing) As DataTable
        ' Normalizing first rejects unknown types and makes the tipo parameter match the stored
        ' upper-case value.
        Dim t As String = NormalizarTipo(tipo)
        ' El productor: Cosecha trae su ciclo (código + rancho de la unidad raíz); Compra/Consignación, su proveedor.
        Dim sql As String = _
            "SELECT l.id, l.folio, l.fecha, COALESCE(a.nombre_corto, a.descripcion, '') AS producto, " & _
            If(t = "COSECHA", _
               "COALESCE(c.codigo, '') AS codigo_cultivo, COALESCE(r.nombre, u.nombre, '') AS rancho, ", _
               "COALESCE(p.nombre, p.razon_social, '') AS proveedor, ") & _
            "l.unidad, l.cajas, agr_libras(l.peso_neto, l.unidad) AS libras, agr_kilos(l.peso_neto, l.unidad) AS kilos, l.estatus, COALESCE(l.comentarios, '') AS comentarios" & vbLf & _
            "FROM agr_lotes l" & vbLf & _
            "LEFT JOIN cat_articulos a ON a.id = l.articulo_id" & vbLf & _
            "LEFT JOIN agr_ciclos_cultivo c ON c.id = l.ciclo_id" & vbLf & _
            "LEFT JOIN agr_unidades_productivas u ON u.id = l.unidad_productiva_id" & vbLf & _
            "LEFT JOIN agr_unidades_productivas r ON r.id = u.padre_id" & vbLf & _
            "LEFT JOIN cat_proveedores p ON p.id = l.proveedor_id" & vbLf & _
            "WHERE l.empresa_id = @empresa AND l.tipo = @tipo" & vbLf & _
            "  AND (@desde::date IS NULL OR l.fecha >= @desde::date) AND (@hasta::date IS NULL OR l.fecha <= @hasta::date)" & vbLf & _
            "ORDER BY l.fecha DESC NULLS LAST, l.folio DESC"
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                cmd.Parameters.AddWithValue("@tipo", t)
                ' Only the date part is sent. A missing bound goes as DBNull, and the ::date casts
                ' in the SQL give the parameter a type, so the IS NULL test turns that bound off.
                ' Example: desde only, with no hasta, returns every lot from that day onward.
                cmd.Parameters.AddWithValue("@desde", If(desde.HasValue, CObj(desde.Value.Date), DBNull.Value))
                cmd.Parameters.AddWithValue("@hasta", If(hasta.HasValue, CObj(hasta.Value.Date), DBNull.Value))
                Dim dt As New DataTable
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
                Return dt
            End Using
        End Using
    End Function

    ''' <summary>Un lote con sus pesadas (la conexión se abre aquí).</summary>
    Public Function Obtener(ByVal id As Integer) As LoteAgricolaDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return Obtener(cn, Nothing, id)
        End Using
    End Function

    ''' <summary>
    ''' Shared by the public Obtener, Guardar and CambiarEstatus. Passing the caller's transaction
    ''' lets a save read back its own uncommitted rows. The company filter makes a lot from another
    ''' company look the same as a missing one.
    ''' </summary>
    Private Function Obtener(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal id As Integer) As LoteAgricolaDTO
        Dim item As LoteAgricolaDTO = Nothing
        Dim sql As String = _
            "SELECT l.id, l.tipo, l.folio, l.articulo_id, COALESCE(a.nombre_corto, a.descripcion, ''), l.ciclo_id," & vbLf & _
            "       COALESCE(c.codigo, ''), COALESCE(r.nombre, u.nombre, ''), l.proveedor_id, COALESCE(p.nombre, p.razon_social, ''), COALESCE(l.unidad, '')," & vbLf & _
            "       l.fecha, l.cajas, l.peso_neto, l.estatus, COALESCE(l.comentarios, ''), l.registrado, COALESCE(l.usuario, '')," & vbLf & _
            "       (SELECT count(*) FROM agr_remisiones_det d WHERE d.lote_id = l.id)::int" & vbLf & _
            "FROM agr_lotes l" & vbLf & _
            "LEFT JOIN cat_articulos a ON a.id = l.articulo_id" & vbLf & _
            "LEFT JOIN agr_ciclos_cultivo c ON c.id = l.ciclo_id" & vbLf & _
            "LEFT JOIN agr_unidades_productivas u ON u.id = l.unidad_productiva_id" & vbLf & _
            "LEFT JOIN agr_unidades_productivas r ON r.id = u.padre_id" & vbLf & _
            "LEFT JOIN cat_proveedores p ON p.id = l.proveedor_id" & vbLf & _
            "WHERE l.id = @id AND l.empresa_id = @empresa"
        Using cmd As New NpgsqlCommand(sql, cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                ' A missing lot throws instead of returning Nothing, so the later pesadas query
                ' always has an item to fill.
                If Not rd.Read() Then Throw New InvalidOperationException("No existe el lote " & id & ".")
                ' Columns are read by position, so the SELECT list and these ordinals must change
                ' together. The COALESCE calls in the SQL are what make the GetString calls safe
                ' on nullable text columns.
                item = New LoteAgricolaDTO With {.Id = rd.GetInt32(0), .Tipo = rd.GetString(1), .Folio = rd.GetString(2)}
                item.ArticuloId = If(rd.IsDBNull(3), New Integer?, rd.GetInt32(3))
                item.Producto = rd.GetString(4)
                item.CicloId = If(rd.IsDBNull(5), New Integer?, rd.GetInt32(5))
                item.CodigoCultivo = rd.GetString(6)
                item.Rancho = rd.GetString(7)
                item.ProveedorId = If(rd.IsDBNull(8), New Integer?, rd.GetInt32(8))
                item.Proveedor = rd.GetString(9)
                item.Unidad = rd.GetString(10)
                ' fecha and registrado can be null, and they map to Nothing. cajas and peso_neto
                ' are read without a null check.
                item.Fecha = If(rd.IsDBNull(11), CType(Nothing, Date?), rd.GetDateTime(11))
                item.Cajas = rd.GetDecimal(12)
                item.PesoNeto = rd.GetDecimal(13)
                item.Estatus = rd.GetString(14)
                item.Comentarios = rd.GetString(15)
                item.Registrado = If(rd.IsDBNull(16), CType(Nothing, Date?), rd.GetDateTime(16))
                item.Usuario = rd.GetString(17)
                ' This counts remission detail rows, not distinct remissions. A lot that appears
                ' twice in the same remission counts 2.
                item.EnRemisiones = rd.GetInt32(18)
            End Using
        End Using
        ' A second reader runs only after the first one has been disposed, because one connection
        ' holds one open reader at a time. The weighings come back in renglon order, which Guardar
        ' numbers from 1.
        Using cmd As New NpgsqlCommand("SELECT renglon, peso_bruto, peso_tara, peso_neto, COALESCE(comentarios, '') FROM agr_lote_pesadas WHERE lote_id = @id ORDER BY renglon", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                While rd.Read()
                    ' item.Pesadas is already an empty list from the DTO's initializer, so a lot
                    ' with no weighings returns an empty list rather than Nothing.
                    item.Pesadas.Add(New PesadaAgricolaDTO With {.Renglon = rd.GetInt32(0), .PesoBruto = rd.GetDecimal(1), .PesoTara = rd.GetDecimal(2), .PesoNeto = rd.GetDecimal(3), .Comentarios = rd.GetString(4)})
                End While
            End Using
        End Using
        Return item
    End Function

    ''' <summary>Catálogos del formulario según el tipo: productos comerciales, ciclos (Cosecha) o proveedores (Compra/Consignación), unidades y el siguiente folio que saldría.</summary>
    Public Function Catalogos(ByVal tipo As String) As CatalogosLoteDTO
        ' The products and units queries have no company filter. Cycles are filtered by company
        ' and active flag. Suppliers are filtered only by the active flag.
        Dim t As String = NormalizarTipo(tipo)
        Dim cat As New CatalogosLoteDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Only articles in the line with code AGR-PROD are listed, inactive ones included.
            ' Active ones sort first, then by the name in column 3.
            Using cmd As New NpgsqlCommand("SELECT a.id, a.codigo, COALESCE(a.nombre_corto, a.descripcion) FROM cat_articulos a" & vbLf & _
                                           "JOIN cat_lineas_articulo l ON l.id = a.linea_id WHERE l.codigo = 'AGR-PROD' ORDER BY a.activo DESC, 3", cn)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        cat.Productos.Add(New OpcionLoteDTO With {.Id = rd.GetInt32(0), .Codigo = rd.GetString(1), .Nombre = rd.GetString(2)})
                    End While
                End Using
            End Using
            ' Only one of Ciclos or Proveedores is filled, depending on the type. The other stays
            ' an empty list.
            If t = "COSECHA" Then
                Using cmd As New NpgsqlCommand( _
                    "SELECT c.id, c.codigo, COALESCE(a.nombre_corto, a.descripcion, ''), c.articulo_id, COALESCE(r.nombre, u.nombre, '')" & vbLf & _
                    "FROM agr_ciclos_cultivo c LEFT JOIN cat_articulos a ON a.id = c.articulo_id" & vbLf & _
                    "LEFT JOIN agr_unidades_productivas u ON u.id = c.unidad_productiva_id LEFT JOIN agr_unidades_productivas r ON r.id = u.padre_id" & vbLf & _
                    "WHERE c.empresa_id = @empresa AND c.activo ORDER BY c.codigo", cn)
                    cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        While rd.Read()
                            ' ArticuloId and Rancho are set only for cycles. The form can use them
                            ' to match a cycle with its product, which is the same rule Guardar
                            ' enforces.
                            cat.Ciclos.Add(New OpcionLoteDTO With {.Id = rd.GetInt32(0), .Codigo = rd.GetString(1), .Nombre = rd.GetString(2), .ArticuloId = If(rd.IsDBNull(3), New Integer?, rd.GetInt32(3)), .Rancho = rd.GetString(4)})
                        End While
                    End Using
                End Using
            Else
                Using cmd As New NpgsqlCommand("SELECT id, COALESCE(codigo, ''), COALESCE(nombre, razon_social, '') FROM cat_proveedores WHERE activo ORDER BY 3", cn)
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        While rd.Read()
                            cat.Proveedores.Add(New OpcionLoteDTO With {.Id = rd.GetInt32(0), .Codigo = rd.GetString(1), .Nombre = rd.GetString(2)})
                        End While
                    End Using
                End Using
            End If
            ' Unidades usadas antes, LIBRAS primero.
            Using cmd As New NpgsqlCommand("SELECT u FROM (SELECT DISTINCT unidad AS u FROM agr_lotes WHERE unidad IS NOT NULL AND unidad <> '' UNION SELECT 'LIBRAS') x ORDER BY (u = 'LIBRAS') DESC, u", cn)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        cat.Unidades.Add(rd.GetString(0))
                    End While
                End Using
            End Using
            ' This folio is read without a transaction or the advisory lock, so it is only what
            ' would come next at this moment. Guardar computes the number again under the lock
            ' when the folio is left empty.
            cat.SiguienteFolio = SiguienteFolio(cn, Nothing, t)
        End Using
        Return cat
    End Function

    ' ---------- Alta / edición ----------

    Private Function SiguienteFolio(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal tipo As String) As String
        ' Only folios that are exactly the prefix followed by digits count. Example: with
        ' COS00041, COS00007 and COS-A existing, the max is 41 and the result is COS00042. With no
        ' matches, COALESCE gives 0 + 1 and the result is COS00001. Past 99999 the format simply
        ' writes more digits.
        Dim pre As String = PrefijoFolioLote(tipo)
        Using cmd As New NpgsqlCommand( _
            "SELECT COALESCE(max(substring(folio FROM 4)::int), 0) + 1 FROM agr_lotes" & vbLf & _
            "WHERE empresa_id = @empresa AND folio ~ ('^' || @pre || '[0-9]+$')", cn, tx)
            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
            cmd.Parameters.AddWithValue("@pre", pre)
            ' The "00000" format pads to five digits. Each prefix has its own sequence, because
            ' the regex keeps other prefixes out of the max.
            Return pre & CInt(cmd.ExecuteScalar()).ToString("00000")
        End Using
    End Function

    ''' <summary>
    ''' Crea (Id &lt;= 0) o actualiza un lote con sus pesadas y devuelve el lote ya
    ''' guardado: al crear, un folio vacío toma el siguiente libre. Las pesadas se
    ''' reemplazan enteras: el lote es dueño de las suyas y, si las tiene,
    ''' `agr_lotes.peso_neto` es su suma.
    ''' </summary>
    Public Function Guardar(ByVal l As LoteAgricolaDTO, ByVal usuario As String) As LoteAgricolaDTO
        ' Every check runs before a connection is opened, so bad input never starts a transaction.
        ' ParametrosComunes later calls .Value on ArticuloId, Fecha and CicloId or ProveedorId,
        ' and relies on these checks having passed.
        If l Is Nothing Then Throw New ArgumentException("Falta el lote.")
        Dim tipo As String = NormalizarTipo(l.Tipo)
        If l.ArticuloId Is Nothing OrElse l.ArticuloId.Value <= 0 Then Throw New ArgumentException("Elige el producto comercial.")
        If l.Fecha Is Nothing Then Throw New ArgumentException("Captura la fecha de cosecha.")
        If l.Cajas <= 0D Then Throw New ArgumentException("Captura la cantidad de cajas (mayor a cero).")
        If tipo = "COSECHA" AndAlso (l.CicloId Is Nothing OrElse l.CicloId.Value <= 0) Then _
            Throw New ArgumentException("Elige el código de cultivo.")
        If tipo <> "COSECHA" AndAlso (l.ProveedorId Is Nothing OrElse l.ProveedorId.Value <= 0) Then _
            Throw New ArgumentException("Elige el proveedor.")
        ' Las pesadas vacías (bruto y tara en cero) se descartan.
        Dim pesadas As List(Of PesadaAgricolaDTO) = If(l.Pesadas, New List(Of PesadaAgricolaDTO)).Where(Function(p) p.PesoBruto <> 0D OrElse p.PesoTara <> 0D).ToList
        For Each p As PesadaAgricolaDTO In pesadas
            If p.PesoBruto < 0D OrElse p.PesoTara < 0D Then Throw New ArgumentException("Una pesada trae peso negativo.")
            If p.PesoTara > p.PesoBruto Then Throw New ArgumentException("En una pesada la tara (" & p.PesoTara & ") es mayor que el bruto (" & p.PesoBruto & ").")
            ' Example: (120, 20), (0, 0) and (95, 15) drop the empty weighing and give nets of 100
            ' and 80. The lot's peso_neto is then 180, whatever PesoNeto was sent.
            p.PesoNeto = p.PesoBruto - p.PesoTara
        Next
        ' El neto del lote sale de las pesadas; sin pesadas, el capturado (nunca negativo).
        Dim pesoNeto As Decimal = If(pesadas.Count > 0, pesadas.Sum(Function(p) p.PesoNeto), Math.Max(0D, l.PesoNeto))
        ' A blank unit is stored as LIBRAS, which matches the DTO default and the fallback in
        ' Kilos.
        Dim unidad As String = If(String.IsNullOrWhiteSpace(l.Unidad), "LIBRAS", l.Unidad.Trim.ToUpperInvariant)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                ' COSECHA: la unidad productiva sale del código de cultivo, que debe ser del mismo producto.
                Dim unidadProductiva As Object = DBNull.Value
                If tipo = "COSECHA" Then
                    ' The cycle must belong to the active company. Its productive unit is copied
                    ' onto the lot. A cycle with a null articulo_id passes the product check with
                    ' any product.
                    Using cmd As New NpgsqlCommand("SELECT unidad_productiva_id, articulo_id, codigo FROM agr_ciclos_cultivo WHERE id = @c AND empresa_id = @empresa", cn, tx)
                        cmd.Parameters.AddWithValue("@c", l.CicloId.Value)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                            If Not rd.Read() Then Throw New ArgumentException("No existe el código de cultivo elegido.")
                            If Not rd.IsDBNull(0) Then unidadProductiva = rd.GetInt32(0)
                            If Not rd.IsDBNull(1) AndAlso rd.GetInt32(1) <> l.ArticuloId.Value Then _
                                Throw New ArgumentException("El código de cultivo " & rd.GetString(2) & " es de otro producto: elige uno del producto comercial capturado.")
                        End Using
                    End Using
                End If
                Dim id As Integer = l.Id
                ' Id 0 or below means insert. Any positive Id must name an existing lot of this
                ' company, or the update path throws.
                If id <= 0 Then
                    ' El cerrojo por empresa cierra la ventana entre el SELECT del siguiente folio y el INSERT, sin adivinar el nombre de alguna UNIQUE.
                    Using cmd As New NpgsqlCommand("SELECT pg_advisory_xact_lock(hashtext('agr_lotes_folio_' || @empresa::text))", cn, tx)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' A folio the user types is trimmed and upper-cased, and it is not checked
                    ' against the type's prefix. An empty folio takes the next free number.
                    Dim folio As String = (If(l.Folio, "")).Trim.ToUpperInvariant
                    If folio = "" Then folio = SiguienteFolio(cn, tx, tipo)
                    Using cmd As New NpgsqlCommand("SELECT count(*) FROM agr_lotes WHERE empresa_id = @empresa AND folio = @folio", cn, tx)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        cmd.Parameters.AddWithValue("@folio", folio)
                        ' The error message includes the next free folio, which is computed inside
                        ' the same locked transaction.
                        If CLng(cmd.ExecuteScalar()) > 0 Then Throw New ArgumentException("El folio " & folio & " ya existe; el siguiente libre es " & SiguienteFolio(cn, tx, tipo) & ".")
                    End Using
                    ' New lots always start as ABIERTA, with the database's now() as their
                    ' registration time and origen set to 'captura'.
                    Using cmd As New NpgsqlCommand( _
                        "INSERT INTO agr_lotes (empresa_id, folio, tipo, ciclo_id, unidad_productiva_id, proveedor_id, articulo_id, unidad," & vbLf & _
                        "  cajas, peso_neto, fecha, estatus, registrado, comentarios, usuario, origen)" & vbLf & _
                        "VALUES (@empresa, @folio, @tipo, @ciclo, @up, @prov, @art, @unidad, @cajas, @neto, @fecha, 'ABIERTA', now(), @coment, @usuario, 'captura')" & vbLf & _
                        "RETURNING id", cn, tx)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        cmd.Parameters.AddWithValue("@folio", folio)
                        cmd.Parameters.AddWithValue("@tipo", tipo)
                        ParametrosComunes(cmd, l, tipo, unidadProductiva, unidad, pesoNeto, usuario)
                        id = CInt(cmd.ExecuteScalar())
                    End Using
                Else
                    ' FOR UPDATE holds the row until commit, so a concurrent status change or save
                    ' waits. Only ABIERTA lots can be edited, and the stored type must equal the
                    ' requested one, because the UPDATE never changes tipo or folio.
                    Using cmd As New NpgsqlCommand("SELECT estatus, tipo, folio FROM agr_lotes WHERE id = @id AND empresa_id = @empresa FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                            If Not rd.Read() Then Throw New InvalidOperationException("No existe el lote " & id & ".")
                            If rd.GetString(0) <> "ABIERTA" Then Throw New InvalidOperationException("El lote " & rd.GetString(2) & " está " & rd.GetString(0) & ": solo una abierta se edita.")
                            If rd.GetString(1) <> tipo Then Throw New InvalidOperationException("El lote " & rd.GetString(2) & " es de tipo " & rd.GetString(1) & ".")
                        End Using
                    End Using
                    Using cmd As New NpgsqlCommand("UPDATE agr_lotes SET ciclo_id = @ciclo, unidad_productiva_id = @up, proveedor_id = @prov, articulo_id = @art," & vbLf & _
                                                   "  unidad = @unidad, cajas = @cajas, peso_neto = @neto, fecha = @fecha, comentarios = @coment, usuario = @usuario WHERE id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        ParametrosComunes(cmd, l, tipo, unidadProductiva, unidad, pesoNeto, usuario)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' The old weighings are deleted and the new set is inserted below. This
                    ' renumbers them from 1 and keeps the weighings matching the peso_neto just
                    ' written.
                    Using cmd As New NpgsqlCommand("DELETE FROM agr_lote_pesadas WHERE lote_id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                Dim r As Integer = 0
                ' renglon follows the order of the filtered list, so the dropped empty weighings
                ' leave no gaps in the numbering.
                For Each p As PesadaAgricolaDTO In pesadas
                    r += 1
                    Using cmd As New NpgsqlCommand("INSERT INTO agr_lote_pesadas (lote_id, renglon, peso_bruto, peso_tara, peso_neto, comentarios) VALUES (@id, @n, @b, @t, @neto, @c)", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.Parameters.AddWithValue("@n", r)
                        cmd.Parameters.AddWithValue("@b", p.PesoBruto)
                        cmd.Parameters.AddWithValue("@t", p.PesoTara)
                        cmd.Parameters.AddWithValue("@neto", p.PesoNeto)
                        cmd.Parameters.AddWithValue("@c", If(Not String.IsNullOrWhiteSpace(p.Comentarios), CObj(p.Comentarios.Trim), DBNull.Value))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                ' Reading back before Commit returns the saved lot from the same transaction. If
                ' anything throws first, the Using disposes the transaction without a commit and
                ' the whole save is rolled back.
                Dim resultado As LoteAgricolaDTO = Obtener(cn, tx, id)
                tx.Commit()
                Return resultado
            End Using
        End Using
    End Function

    Private Sub ParametrosComunes(ByVal cmd As NpgsqlCommand, ByVal l As LoteAgricolaDTO, ByVal t As String, _
                                  ByVal unidadProductiva As Object, ByVal unidad As String, ByVal pesoNeto As Decimal, ByVal usuario As String)
        cmd.Parameters.AddWithValue("@ciclo", If(t = "COSECHA", CObj(l.CicloId.Value), DBNull.Value))
        cmd.Parameters.AddWithValue("@up", unidadProductiva)
        cmd.Parameters.AddWithValue("@prov", If(t <> "COSECHA", CObj(l.ProveedorId.Value), DBNull.Value))
        cmd.Parameters.AddWithValue("@art", l.ArticuloId.Value)
        cmd.Parameters.AddWithValue("@unidad", unidad)
        cmd.Parameters.AddWithValue("@cajas", l.Cajas)
        cmd.Parameters.AddWithValue("@neto", pesoNeto)
        ' Only the date part of Fecha is stored. Blank comments are stored as NULL, and reads turn
        ' them back into "" through COALESCE.
        cmd.Parameters.AddWithValue("@fecha", l.Fecha.Value.Date)
        cmd.Parameters.AddWithValue("@coment", If(Not String.IsNullOrWhiteSpace(l.Comentarios), CObj(l.Comentarios.Trim), DBNull.Value))
        cmd.Parameters.AddWithValue("@usuario", If(usuario, ""))
    End Sub

    ''' <summary>
    ''' Cierra, cancela o reabre un lote. Cancelar o reabrir no se puede si el lote ya
    ''' va en una remisión: se saca antes desde la propia remisión. Cerrar no revisa
    ''' remisiones, pero pide que el lote tenga peso.
    ''' </summary>
    Public Function CambiarEstatus(ByVal id As Integer, ByVal estatus As String, ByVal usuario As String) As LoteAgricolaDTO
        ' The allowed transitions are ABIERTA to CERRADA (the lot needs a positive net weight),
        ' ABIERTA or CERRADA to CANCELADA, and CERRADA to ABIERTA. A cancelled lot never changes
        ' again, and asking for the current status fails.
        Dim e As String = (If(estatus, "")).Trim.ToUpperInvariant
        If e <> "CERRADA" AndAlso e <> "CANCELADA" AndAlso e <> "ABIERTA" Then _
            Throw New ArgumentException("Estatus desconocido: " & estatus)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Dim actual As String
                Dim folio As String
                Dim neto As Decimal
                ' The row lock keeps the status from changing between these checks and the UPDATE.
                Using cmd As New NpgsqlCommand("SELECT estatus, folio, peso_neto FROM agr_lotes WHERE id = @id AND empresa_id = @empresa FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        If Not rd.Read() Then Throw New InvalidOperationException("No existe el lote " & id & ".")
                        actual = rd.GetString(0)
                        folio = rd.GetString(1)
                        neto = rd.GetDecimal(2)
                    End Using
                End Using
                If actual = e Then Throw New InvalidOperationException("El lote " & folio & " ya está " & actual & ".")
                If actual = "CANCELADA" Then Throw New InvalidOperationException("El lote " & folio & " está cancelado.")
                If e = "CERRADA" AndAlso actual <> "ABIERTA" Then Throw New InvalidOperationException("Solo se cierra un lote abierto.")
                If e = "CERRADA" AndAlso neto <= 0D Then Throw New InvalidOperationException("El lote " & folio & " no tiene peso: captura sus pesadas antes de cerrarlo.")
                If e = "ABIERTA" AndAlso actual <> "CERRADA" Then Throw New InvalidOperationException("Solo se reabre un lote cerrado.")
                ' The remission check runs for cancel and reopen only. Closing never looks at
                ' remissions.
                If e <> "CERRADA" Then
                    ' Cancelar o reabrir un lote remisionado dejaría remisiones apuntando a la nada.
                    Using cmd As New NpgsqlCommand("SELECT string_agg(DISTINCT r.folio, ', ') FROM agr_remisiones_det d JOIN agr_remisiones r ON r.id = d.remision_id WHERE d.lote_id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", id)
                        ' string_agg over no rows returns NULL, which comes back as DBNull. Any
                        ' value means at least one remission, and the message lists their folios,
                        ' for example "R001, R004".
                        Dim remisiones As Object = cmd.ExecuteScalar()
                        If remisiones IsNot Nothing AndAlso Not IsDBNull(remisiones) Then _
                            Throw New InvalidOperationException("El lote " & folio & " ya va en la remisión " & remisiones.ToString() & ": quítalo de ella antes de " & _
                                                                If(e = "CANCELADA", "cancelarlo", "reabrirlo") & ".")
                    End Using
                End If
                ' The usuario column is overwritten with whoever changed the status.
                Using cmd As New NpgsqlCommand("UPDATE agr_lotes SET estatus = @e, usuario = @u WHERE id = @id", cn, tx)
                    cmd.Parameters.AddWithValue("@e", e)
                    cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                Dim resultado As LoteAgricolaDTO = Obtener(cn, tx, id)
                tx.Commit()
                Return resultado
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A lot as it is read and saved. Tipo, Unidad and Estatus default to COSECHA, LIBRAS and
    ''' ABIERTA, the same values Guardar and the INSERT apply.
    ''' </summary>
    Public Class LoteAgricolaDTO
        Public Property Id As Integer
        Public Property Tipo As String = "COSECHA"
        Public Property Folio As String = ""
        ''' <summary>
        ''' Nullable ids let the form send "not chosen". Guardar rejects a missing or non-positive
        ''' product, and a missing cycle or supplier according to the type.
        ''' </summary>
        Public Property ArticuloId As Integer?
        Public Property Producto As String = ""
        Public Property CicloId As Integer?
        Public Property CodigoCultivo As String = ""
        Public Property Rancho As String = ""
        Public Property ProveedorId As Integer?
        Public Property Proveedor As String = ""
        Public Property Unidad As String = "LIBRAS"
        Public Property Fecha As Date?
        Public Property Cajas As Decimal
        ''' <summary>
        ''' After a save with weighings, this is the sum of their nets. Without weighings, it is the
        ''' value that was entered, floored at zero.
        ''' </summary>
        Public Property PesoNeto As Decimal
        ''' <summary>Los kilos del peso neto, según la unidad de captura.</summary>
        Public ReadOnly Property PesoKilos As Decimal
            Get
                ' This is worked out on every read from PesoNeto and Unidad. A changed unit
                ' changes the kilos without touching the stored weight.
                Return Kilos(PesoNeto, Unidad)
            End Get
        End Property
        Public Property Estatus As String = "ABIERTA"
        Public Property Comentarios As String = ""
        Public Property Registrado As Date?
        Public Property Usuario As String = ""
        ''' <summary>
        ''' The number of remission detail rows that point to the lot. It is filled only by Obtener,
        ''' and a new DTO has 0.
        ''' </summary>
        Public Property EnRemisiones As Integer
        Public Property Pesadas As New List(Of PesadaAgricolaDTO)
    End Class

    ''' <summary>
    ''' A single weighing. Guardar works out PesoNeto as bruto minus tara and ignores any PesoNeto
    ''' that was sent.
    ''' </summary>
    Public Class PesadaAgricolaDTO
        ''' <summary>
        ''' Assigned by Guardar from 1 upward when saving. An incoming value is not used.
        ''' </summary>
        Public Property Renglon As Integer
        Public Property PesoBruto As Decimal
        Public Property PesoTara As Decimal
        Public Property PesoNeto As Decimal
        Public Property Comentarios As String = ""
    End Class

    ''' <summary>Opción genérica para los dropdowns del formulario de lote: productos, ciclos, proveedores.</summary>
    Public Class OpcionLoteDTO
        Public Property Id As Integer
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        ''' <summary>
        ''' Filled only for cycles. For products and suppliers, ArticuloId stays Nothing and Rancho
        ''' stays "".
        ''' </summary>
        Public Property ArticuloId As Integer?
        Public Property Rancho As String = ""
    End Class

    ''' <summary>Catálogos del formulario según el tipo de lote; el siguiente folio sale ya armado para que la pantalla solo lo muestre.</summary>
    Public Class CatalogosLoteDTO
        Public Property Productos As New List(Of OpcionLoteDTO)
        Public Property Ciclos As New List(Of OpcionLoteDTO)
        Public Property Proveedores As New List(Of OpcionLoteDTO)
        Public Property Unidades As New List(Of String)
        Public Property SiguienteFolio As String = ""
    End Class

    ''' <summary>
    ''' Carries only the requested status text. CambiarEstatus trims and upper-cases text like this
    ''' and accepts only CERRADA, CANCELADA or ABIERTA.
    ''' </summary>
    Public Class EstatusLoteRequest
        Public Property Estatus As String = ""
    End Class

End Module
