' Keeps the article–supplier link table in step with the principal and secondary supplier columns
' of cat_articulos, and lets callers list or fully replace the links of one article.
' AsegurarEstructura must run before the rest: it adds the capture columns and installs two
' triggers that copy changes in each direction. Listar and Guardar each open their own connection
' and check the article through ExigirArticuloVisible under the session's company filter. Costs
' pass through the article's tax factor, shown as net unit values on the way out and turned back
' into unit base on the way in. SqlEsDelProveedor returns predicate text for callers that build
' supply queries over cat_articulos.
Imports Npgsql

''' <summary>
''' One link row. Guardar reads only ProveedorId, EsPrincipal, ClaveProveedor, CostoPactado, Notas
''' and Activo; the code, name, origin and purchase fields are filled only by Listar.
''' </summary>
Public Class ArticuloProveedorDTO
    Public Property Id As Long
    Public Property ArticuloId As Integer
    Public Property ProveedorId As Integer
    Public Property ProveedorCodigo As String = ""
    Public Property ProveedorNombre As String = ""
    Public Property EsPrincipal As Boolean
    Public Property ClaveProveedor As String
    ''' <summary>
    ''' Listar fills this as a net unit value via NetoUnitario, and Guardar expects the same form,
    ''' converting it back with BaseUnitaria before storing.
    ''' </summary>
    Public Property CostoPactado As Decimal?
    Public Property Notas As String
    Public Property Activo As Boolean = True
    Public Property Origen As String = "manual"
    Public Property Compras As Integer
    Public Property PrimeraCompra As Date?
    Public Property UltimaCompra As Date?
    Public Property UltimoCosto As Decimal?
End Class

Public Class ArticuloProveedoresGuardarDTO
    Public Property Proveedores As New List(Of ArticuloProveedorDTO)
End Class

Public Class ParProveedorCompraDTO
    Public Property ArticuloId As Integer
    Public Property ArticuloCodigo As String = ""
    Public Property Articulo As String = ""
    Public Property ProveedorId As Integer
    Public Property ProveedorCodigo As String = ""
    Public Property Proveedor As String = ""
    Public Property Compras As Integer
    Public Property PrimeraCompra As Date?
    Public Property UltimaCompra As Date?
    Public Property UltimoCosto As Decimal?
    Public Property Nuevo As Boolean
End Class

''' <summary>Relacion proveedor-articulo (cat_articulo_proveedores): estructura, sincronizacion con los
'''campos principal/secundario de cat_articulos y abasto del punto de venta.</summary>
Public Module ProveedoresDeArticuloPos

    ''' <summary>Estructura: columnas de captura por carga y los triggers que mantienen la tabla y
    ''' el principal + secundario de cat_articulos sincronizados en ambos sentidos.</summary>
    Public Sub AsegurarEstructura(cn As NpgsqlConnection)
        ' Statements run in array order: each function must exist before its trigger is created,
        ' and the triggers exist before the backfill inserts run. IF NOT EXISTS, CREATE OR
        ' REPLACE, DROP IF EXISTS and ON CONFLICT DO NOTHING let the whole list be run again. In
        ' the SQL functions, the pg_trigger_depth() > 1 check stops each trigger from reacting to
        ' the writes the other trigger makes. The reverse trigger takes the active principal row,
        ' and as secondary the active non-principal row with the lowest id. It updates
        ' cat_articulos only when either value differs.
        Dim sql As String() = {
            "ALTER TABLE cat_articulo_proveedores ADD COLUMN IF NOT EXISTS origen varchar(30) NOT NULL DEFAULT 'manual'",
            "ALTER TABLE cat_articulo_proveedores ADD COLUMN IF NOT EXISTS asignado_en timestamp DEFAULT NULL",
            "ALTER TABLE cat_articulo_proveedores ADD COLUMN IF NOT EXISTS documento_id bigint DEFAULT NULL",
            "ALTER TABLE cat_articulo_proveedores ADD COLUMN IF NOT EXISTS compras int NOT NULL DEFAULT 0",
            "ALTER TABLE cat_articulo_proveedores ADD COLUMN IF NOT EXISTS primera_compra date DEFAULT NULL",
            "ALTER TABLE cat_articulo_proveedores ADD COLUMN IF NOT EXISTS ultima_compra date DEFAULT NULL",
            "ALTER TABLE cat_articulo_proveedores ADD COLUMN IF NOT EXISTS ultimo_costo numeric(18,6) DEFAULT NULL",
            "CREATE OR REPLACE FUNCTION articulo_proveedores_desde_articulo() RETURNS trigger AS $f$
BEGIN
    IF pg_trigger_depth() > 1 THEN RETURN NEW; END IF;
    IF NEW.proveedor_principal_id IS NULL THEN
        UPDATE cat_articulo_proveedores SET es_principal = FALSE WHERE articulo_id = NEW.id AND es_principal;
    ELSE
        UPDATE cat_articulo_proveedores SET es_principal = FALSE
         WHERE articulo_id = NEW.id AND es_principal AND proveedor_id <> NEW.proveedor_principal_id;
        INSERT INTO cat_articulo_proveedores (articulo_id, proveedor_id, es_principal)
        VALUES (NEW.id, NEW.proveedor_principal_id, TRUE)
        ON CONFLICT (articulo_id, proveedor_id) DO UPDATE SET es_principal = TRUE, activo = TRUE
        WHERE NOT cat_articulo_proveedores.es_principal OR NOT cat_articulo_proveedores.activo;
    END IF;
    IF NEW.proveedor_secundario_id IS NOT NULL THEN
        INSERT INTO cat_articulo_proveedores (articulo_id, proveedor_id, es_principal)
        VALUES (NEW.id, NEW.proveedor_secundario_id, FALSE)
        ON CONFLICT (articulo_id, proveedor_id) DO NOTHING;
    END IF;
    RETURN NEW;
END;
$f$ LANGUAGE plpgsql",
            "DROP TRIGGER IF EXISTS tr_articulo_proveedores_desde_articulo ON cat_articulos",
            "CREATE TRIGGER tr_articulo_proveedores_desde_articulo AFTER INSERT OR UPDATE OF proveedor_principal_id, proveedor_secundario_id
 ON cat_articulos FOR EACH ROW EXECUTE FUNCTION articulo_proveedores_desde_articulo()",
            "CREATE OR REPLACE FUNCTION articulo_proveedores_hacia_articulo() RETURNS trigger AS $f$
DECLARE
    v_art int;
    v_princ int;
    v_sec int;
BEGIN
    IF pg_trigger_depth() > 1 THEN RETURN NULL; END IF;
    v_art := CASE WHEN TG_OP = 'DELETE' THEN OLD.articulo_id ELSE NEW.articulo_id END;
    SELECT proveedor_id INTO v_princ FROM cat_articulo_proveedores WHERE articulo_id = v_art AND es_principal AND activo;
    SELECT proveedor_id INTO v_sec FROM cat_articulo_proveedores
     WHERE articulo_id = v_art AND NOT es_principal AND activo ORDER BY id LIMIT 1;
    UPDATE cat_articulos SET proveedor_principal_id = v_princ, proveedor_secundario_id = v_sec
     WHERE id = v_art
       AND (proveedor_principal_id IS DISTINCT FROM v_princ OR proveedor_secundario_id IS DISTINCT FROM v_sec);
    RETURN NULL;
END;
$f$ LANGUAGE plpgsql",
            "DROP TRIGGER IF EXISTS tr_articulo_proveedores_hacia_articulo ON cat_articulo_proveedores",
            "CREATE TRIGGER tr_articulo_proveedores_hacia_articulo AFTER INSERT OR UPDATE OR DELETE
 ON cat_articulo_proveedores FOR EACH ROW EXECUTE FUNCTION articulo_proveedores_hacia_articulo()",
            "INSERT INTO cat_articulo_proveedores (articulo_id, proveedor_id, es_principal)
 SELECT a.id, a.proveedor_principal_id, TRUE FROM cat_articulos a
  WHERE a.proveedor_principal_id IS NOT NULL
    AND NOT EXISTS (SELECT 1 FROM cat_articulo_proveedores x WHERE x.articulo_id = a.id)
 ON CONFLICT (articulo_id, proveedor_id) DO NOTHING",
            "INSERT INTO cat_articulo_proveedores (articulo_id, proveedor_id, es_principal)
 SELECT a.id, a.proveedor_secundario_id, FALSE FROM cat_articulos a
  WHERE a.proveedor_secundario_id IS NOT NULL
 ON CONFLICT (articulo_id, proveedor_id) DO NOTHING"
        }
        ' No transaction is passed to these commands, so if one statement fails, the statements
        ' already run stay applied.
        For Each s In sql
            Using cmd As New NpgsqlCommand(s, cn)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>Proveedores relacionados a un articulo, principal primero.</summary>
    Public Function Listar(articuloId As Integer) As List(Of ArticuloProveedorDTO)
        Dim lista As New List(Of ArticuloProveedorDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Throws InvalidOperationException when the article is not found under the company
            ' filter. Reading takes no row lock.
            ExigirArticuloVisible(cn, Nothing, articuloId, False)
            ' Stored costs are unit base; NetoUnitario with this article's factor turns them into
            ' what the client sees.
            Dim imp = ImpuestosPos.FactorArticulo(cn, Nothing, articuloId)
            ' The principal row comes first, then rows in id order, the same order the reverse
            ' trigger uses to pick the secondary. The inner join leaves out links whose supplier
            ' row does not exist.
            Using cmd As New NpgsqlCommand("SELECT ap.id, ap.proveedor_id, COALESCE(p.codigo::text,'') codigo, COALESCE(p.nombre,'') nombre, ap.es_principal, ap.clave_proveedor, ap.costo_pactado, ap.notas, ap.activo, ap.origen, ap.compras, ap.primera_compra, ap.ultima_compra, ap.ultimo_costo FROM cat_articulo_proveedores ap INNER JOIN cat_proveedores p ON p.id=ap.proveedor_id WHERE ap.articulo_id=@a ORDER BY ap.es_principal DESC, ap.id", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' origen and compras are read without null checks, relying on the NOT NULL
                        ' defaults added in AsegurarEstructura.
                        lista.Add(New ArticuloProveedorDTO With {
                            .Id = r.GetInt64(0), .ArticuloId = articuloId,
                            .ProveedorId = r.GetInt32(1), .ProveedorCodigo = r.GetString(2),
                            .ProveedorNombre = r.GetString(3), .EsPrincipal = r.GetBoolean(4),
                            .ClaveProveedor = If(r.IsDBNull(5), Nothing, r.GetString(5)),
                            .CostoPactado = If(r.IsDBNull(6), CType(Nothing, Decimal?), imp.NetoUnitario(r.GetDecimal(6))),
                            .Notas = If(r.IsDBNull(7), Nothing, r.GetString(7)),
                            .Activo = r.GetBoolean(8), .Origen = r.GetString(9),
                            .Compras = r.GetInt32(10),
                            .PrimeraCompra = If(r.IsDBNull(11), CType(Nothing, Date?), r.GetDateTime(11)),
                            .UltimaCompra = If(r.IsDBNull(12), CType(Nothing, Date?), r.GetDateTime(12)),
                            .UltimoCosto = If(r.IsDBNull(13), CType(Nothing, Decimal?), imp.NetoUnitario(r.GetDecimal(13)))})
                    End While
                End Using
            End Using
        End Using
        ' An article with no links gives an empty list, not an error.
        Return lista
    End Function

    ''' <summary>Reemplaza la relacion de proveedores del articulo. Lanza InvalidOperationException
    ''' por reglas de negocio (duplicados, multiples principales) o por un proveedor inexistente.
    ''' El cliente manda la lista COMPLETA; lo que ya no viene se borra.
    ''' Los costos capturados se llevan a base unitaria.</summary>
    Public Sub Guardar(articuloId As Integer, proveedores As IEnumerable(Of ArticuloProveedorDTO))
        ' A null list is treated as empty, which ends with every link of the article deleted.
        Dim lista = If(proveedores Is Nothing, New List(Of ArticuloProveedorDTO), proveedores.ToList())
        ' Both rule checks run before any connection is opened, so a rejected list touches
        ' nothing.
        If lista.GroupBy(Function(x) x.ProveedorId).Any(Function(g) g.Count > 1) Then
            Throw New InvalidOperationException("Un proveedor no puede repetirse en el mismo articulo.")
        End If
        If lista.Where(Function(x) x.EsPrincipal).Count > 1 Then
            Throw New InvalidOperationException("Solo un proveedor puede ser el principal del articulo.")
        End If
        ' With no row marked, the first one in client order becomes principal; for [A, B] both
        ' unmarked, A is saved as principal. ToList copies references, so the caller's A object is
        ' changed too.
        If lista.Count > 0 AndAlso Not lista.Any(Function(x) x.EsPrincipal) Then lista(0).EsPrincipal = True
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Everything from the existence checks to the upserts commits together or not at all.
            Using tx = cn.BeginTransaction()
                ' bloquear=True adds FOR UPDATE, so concurrent saves of the same article wait for
                ' this transaction to end.
                ExigirArticuloVisible(cn, tx, articuloId, True)
                Dim imp = ImpuestosPos.FactorArticulo(cn, tx, articuloId)
                For Each p In lista
                    ' Every supplier is checked before anything is deleted, so an unknown id
                    ' leaves the existing links untouched.
                    Using cmd As New NpgsqlCommand("SELECT 1 FROM cat_proveedores WHERE id=@p", cn, tx)
                        cmd.Parameters.AddWithValue("@p", p.ProveedorId)
                        If cmd.ExecuteScalar() Is Nothing Then Throw New InvalidOperationException("El proveedor " & p.ProveedorId & " no existe.")
                    End Using
                Next
                Dim ids = lista.Select(Function(x) x.ProveedorId).ToArray()
                ' With an empty ids array, ANY is false for every row, so all links of the article
                ' are removed.
                Using cmd As New NpgsqlCommand("DELETE FROM cat_articulo_proveedores WHERE articulo_id=@a AND NOT (proveedor_id = ANY(@ids))", cn, tx)
                    cmd.Parameters.AddWithValue("@a", articuloId)
                    cmd.Parameters.AddWithValue("@ids", ids)
                    cmd.ExecuteNonQuery()
                End Using
                ' The principal flag is cleared first so the upserts never leave two principal
                ' rows at once; each write fires the reverse trigger, and its single-row principal
                ' lookup sees at most one.
                Using cmd As New NpgsqlCommand("UPDATE cat_articulo_proveedores SET es_principal=FALSE WHERE articulo_id=@a AND es_principal", cn, tx)
                    cmd.Parameters.AddWithValue("@a", articuloId)
                    cmd.ExecuteNonQuery()
                End Using
                ' OrderBy is stable and puts the principal last. Non-principals keep client order,
                ' so new ones get ids in that order, and the last write's trigger run sees the
                ' final principal. Example: new [B principal, C, D] are written C, D, B; C gets
                ' the lowest new id and becomes the secondary.
                For Each p In lista.OrderBy(Function(y) If(y.EsPrincipal, 1, 0))
                    ' On conflict only the listed columns change, so an existing row keeps its id,
                    ' origen, compras and purchase dates.
                    Using cmd As New NpgsqlCommand("INSERT INTO cat_articulo_proveedores (articulo_id, proveedor_id, es_principal, clave_proveedor, costo_pactado, notas, activo) VALUES (@a,@p,@pr,@cl,@co,@no,@ac) ON CONFLICT (articulo_id, proveedor_id) DO UPDATE SET es_principal=EXCLUDED.es_principal, clave_proveedor=EXCLUDED.clave_proveedor, costo_pactado=EXCLUDED.costo_pactado, notas=EXCLUDED.notas, activo=EXCLUDED.activo", cn, tx)
                        cmd.Parameters.AddWithValue("@a", articuloId)
                        cmd.Parameters.AddWithValue("@p", p.ProveedorId)
                        cmd.Parameters.AddWithValue("@pr", p.EsPrincipal)
                        ' Blank or whitespace-only text is stored as NULL; other text is trimmed.
                        cmd.Parameters.AddWithValue("@cl", If(String.IsNullOrWhiteSpace(p.ClaveProveedor), CObj(DBNull.Value), p.ClaveProveedor.Trim()))
                        cmd.Parameters.AddWithValue("@co", If(p.CostoPactado.HasValue, CObj(imp.BaseUnitaria(p.CostoPactado.Value)), DBNull.Value))
                        cmd.Parameters.AddWithValue("@no", If(String.IsNullOrWhiteSpace(p.Notas), CObj(DBNull.Value), p.Notas.Trim()))
                        cmd.Parameters.AddWithValue("@ac", p.Activo)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                tx.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' tx may be Nothing, as in Listar. The company filter fragment from Sesion is appended to the
    ''' WHERE clause, and with bloquear the matched row stays locked until the transaction ends.
    ''' </summary>
    Private Sub ExigirArticuloVisible(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer,
                                      bloquear As Boolean)
        Using cmd As New NpgsqlCommand("SELECT 1 FROM cat_articulos WHERE id=@a" &
                                       Sesion.FragmentoFiltroEmpresa("empresa_id", False) & If(bloquear, " FOR UPDATE", ""), cn, tx)
            cmd.Parameters.AddWithValue("@a", articuloId)
            If cmd.ExecuteScalar() Is Nothing Then Throw New InvalidOperationException("El articulo no existe.")
        End Using
    End Sub

    ''' <summary>Predicado SQL para abasto: el articulo es de primera opcion (principal, secundario o
    ''' cualquier otro proveedor ya relacionado). El llamador filtra cat_articulos, no esta tabla.</summary>
    Public Function SqlEsDelProveedor(aliasArt As String, parametro As String) As String
        ' aliasArt and parametro are pasted into the SQL as given, so callers pass an alias and a
        ' parameter name, not values. Any active link counts, principal or not; inactive links
        ' never match.
        Return "EXISTS (SELECT 1 FROM cat_articulo_proveedores xap WHERE xap.articulo_id=" & aliasArt &
               ".id AND xap.proveedor_id=" & parametro & " AND xap.activo)"
    End Function

End Module
