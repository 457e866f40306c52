Option Strict On
Option Explicit On

Imports Npgsql

Partial Public Module ImportacionesServerPos

    ''' <summary>Carga y regenera las ventas para el punto de reorden con lo que se
    ''' <b>vendio</b> en Kepler: lee el kardex (<c>k95.kdij</c>, tipo U / de D) de
    ''' la sucursal que esta empresa maneja y siembra, por almacen y producto, las
    ''' unidades vendidas que el motor de reorden confronta contra el stock. La venta
    ''' en Kepler se aplica en la unidad en que se registro; aqui todo se lleva a la
    ''' unidad base. Es el jalon renovable: cada corrida calcula y regenera la carga
    ''' sembrada desde Kepler. El periodo puede ir vacio: entonces simplemente no hay
    ''' ventas sembradas.</summary>
    Private Function SembrarVentaParaReorden(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As String
        Try
            ' An error reading the equivalence propagates and is reported by the catch below;
            ' only a missing row is reported here as not declared.
            Dim sucKepler As String = ClaveKeplerEmpresa(cnMy, empresaId)
            If sucKepler = "" Then Return " Venta para el punto de reorden: la empresa no declara su sucursal de Kepler; no se sembro."
            Dim diasHistoria As Integer = PuntoReordenPos.ObtenerConfiguracion(cnMy).DiasHistoria
            ' Ultima fecha con venta en Kepler (c4='U', c5='D'). La ventana es la
            ' misma para todas las empresas (la historia configurada); la fecha final
            ' es la ultima venta real, no "hoy".
            Dim ultima As Date? = Nothing
            Using cmd = New NpgsqlCommand("SELECT MAX(c10) FROM k95.kdij WHERE c1=@suc AND c4='U' AND c5='D'", cnPg)
                cmd.Parameters.AddWithValue("@suc", sucKepler)
                cmd.CommandTimeout = 300
                Dim v = cmd.ExecuteScalar()
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then ultima = Convert.ToDateTime(v).Date
            End Using
            If Not ultima.HasValue Then Return " Venta para el punto de reorden: el kardex de Kepler no tiene ventas de la sucursal " & sucKepler & "."
            Dim hasta As Date = ultima.Value
            ' The end is the last real sale, not today, so a branch that stopped selling still
            ' gets a full window.
            Dim desde As Date = hasta.AddDays(-diasHistoria)
            ' Lo vendido, por producto y almacen de Kepler, en unidad base: la cantidad
            ' puede venir en la unidad base (sin unidad o la misma) o en otra, y se
            ' lleva a base con el factor del articulo (c13).
            Dim ventas As New List(Of (Code As String, Kep As String, Cant As Decimal))
            ' Each row is converted to the base unit before summing. If the sale unit is blank or
            ' equals the article's unit, the quantity is kept. A null or zero factor also keeps
            ' it. A base unit of KG, PZA or PZ multiplies by the factor; any other base unit
            ' divides by it. For example, 4 sold with factor 0.5 on a KG article gives 2; 24 sold
            ' with factor 12 on another base gives 2. abs makes the sum non-negative whatever sign
            ' the kardex uses.
            Using cmd As New NpgsqlCommand("
                SELECT trim(j.c3), j.c2,
                       SUM(abs(CASE WHEN trim(COALESCE(j.c12, '')) IN ('', trim(i.c11)) THEN j.c11
                                    WHEN i.c13 IS NULL OR i.c13 = 0 THEN j.c11
                                    WHEN upper(trim(i.c11)) IN ('KG', 'PZA', 'PZ') THEN j.c11 * abs(i.c13)
                                    ELSE j.c11 / abs(i.c13) END))
                  FROM k95.kdij j JOIN k95.kdii i ON i.c1 = j.c3
                 WHERE j.c1 = @suc AND j.c4 = 'U' AND j.c5 = 'D' AND j.c10 > @desde AND j.c10 < @hasta AND j.c11 <> 0
                 GROUP BY trim(j.c3), j.c2", cnPg)
                cmd.Parameters.AddWithValue("@suc", sucKepler)
                cmd.Parameters.AddWithValue("@desde", desde)
                ' The window is c10 > desde and c10 < hasta + 1, so it spans exactly diasHistoria
                ' calendar days ending on the last sale day. That day is included even when c10
                ' carries a time. With 30 days it runs from hasta - 29 through hasta, which is
                ' what the message prints.
                cmd.Parameters.AddWithValue("@hasta", hasta.AddDays(1))
                cmd.CommandTimeout = 300
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' The warehouse column is formatted without decimals, so the same number
                        ' always gives the same cache key and the same composed code.
                        ventas.Add((r.GetString(0).Trim(),
                                    Convert.ToDecimal(r.GetValue(1)).ToString("0"),
                                    If(r.IsDBNull(2), 0D, Convert.ToDecimal(r.GetValue(2)))))
                    End While
                End Using
            End Using
            Dim articulos = CatalogoArticulos(cnMy, empresaId)
            Dim almacenPorKepl As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim sinArticulo As Integer
            Dim carga As New Dictionary(Of (A As Integer, Art As Integer), Decimal)
            For Each v In ventas
                If Not articulos.ContainsKey(v.Code) Then
                    sinArticulo += 1
                    Continue For
                End If
                ' Each Kepler warehouse is resolved once and cached, including a 0 result, so
                ' unresolved ones are not looked up again.
                If Not almacenPorKepl.ContainsKey(v.Kep) Then
                    Dim aId As Integer = 0, sin As Integer = 0
                    ResolverAlmacen(cnMy, sucKepler & "-" & v.Kep, aId, sin)
                    almacenPorKepl(v.Kep) = aId
                End If
                Dim alm As Integer = almacenPorKepl(v.Kep)
                ' Unresolved warehouses are skipped. A quantity of zero after conversion is also
                ' skipped.
                If alm = 0 OrElse v.Cant <= 0 Then Continue For
                Dim key = (A:=alm, Art:=articulos(v.Code))
                ' Several Kepler rows can land on the same warehouse and article, for example two
                ' Kepler warehouses resolving to one, so quantities are summed.
                carga(key) = If(carga.ContainsKey(key), carga(key), 0D) + v.Cant
            Next
            ' Only resolved warehouses are cleared. A resolved warehouse whose rows were all
            ' skipped is emptied, while warehouses absent from this run keep their earlier rows.
            Dim almacenes = almacenPorKepl.Values.Where(Function(x) x > 0).Distinct().ToList()
            ' Delete and insert share one transaction. If anything throws, the transaction is
            ' disposed without commit and the previous load remains; the catch below turns the
            ' error into a message.
            Using tx = cnMy.BeginTransaction()
                ' Solo se regeneran los almacenes que traemos de Kepler: se borran sus
                ' ventas sembradas y se vuelven a insertar.
                For Each almId In almacenes
                    Using cmd As New NpgsqlCommand("DELETE FROM inv_venta_importada WHERE almacen_id=@a", cnMy, tx)
                        cmd.Parameters.AddWithValue("@a", almId)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                For Each kv In carga
                    Using cmd As New NpgsqlCommand("INSERT INTO inv_venta_importada (almacen_id, articulo_id, cantidad, dias, origen, calculado_en) VALUES (@a, @art, @c, @d, 'KEPLER', CURRENT_TIMESTAMP)", cnMy, tx)
                        cmd.Parameters.AddWithValue("@a", kv.Key.A)
                        cmd.Parameters.AddWithValue("@art", kv.Key.Art)
                        ' Quantities are stored rounded to 6 decimals.
                        cmd.Parameters.AddWithValue("@c", Math.Round(kv.Value, 6))
                        cmd.Parameters.AddWithValue("@d", diasHistoria)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                tx.Commit()
            End Using
            Return String.Format(" Venta para el punto de reorden: {0} articulo(s) en {1} almacen(es), ", carga.Count, almacenes.Count) &
                   String.Format("del {0} al {1} ({2} dias, en unidad base).", FormatoPos.Fecha(desde.AddDays(1)), FormatoPos.Fecha(ultima.Value), diasHistoria) &
                   If(sinArticulo > 0, String.Format(" {0} codigo(s) vendidos no existen en el catalogo.", sinArticulo), "")
        Catch ex As Exception
            Return " Venta para el punto de reorden: no se pudo sembrar (" & ex.Message & ")."
        End Try
    End Function

    ''' <summary>
    ''' Sucursal de Kepler que declara la empresa en su fila de equivalencia EMPRESA;
    ''' vacio si no la hay.
    ''' </summary>
    Private Function ClaveKeplerEmpresa(cnMy As NpgsqlConnection, empresaId As Integer) As String
        Try
            ' If several active rows exist, LIMIT 1 returns any one of them.
            Using cmd As New NpgsqlCommand("SELECT clave_kepler FROM kep_equivalencias WHERE entidad='EMPRESA' AND empresa_id=@e AND activo LIMIT 1", cnMy)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Dim obj = cmd.ExecuteScalar()
                If obj Is Nothing OrElse TypeOf obj Is DBNull Then Return ""
                Return Convert.ToString(obj).Trim()
            End Using
        Catch
            Throw
        End Try
    End Function

    ''' <summary>La sucursal de TELTAREL para una sucursal de Kepler. La sucursal que la
    ''' empresa declara como la suya es la principal del catalogo; las demas se
    ''' reconocen por su codigo.</summary>
    Private Function SucursalDeKepler(cnMy As NpgsqlConnection, empresaId As Integer, codigoKepler As String) As Integer?
        Dim cod = If(codigoKepler, "").Trim()
        If cod = "" Then Return Nothing
        Dim declarada = ClaveKeplerEmpresa(cnMy, empresaId)
        ' The comparison ignores case, matching the citext lookup below.
        If declarada <> "" AndAlso String.Equals(cod, declarada, StringComparison.OrdinalIgnoreCase) Then
            Return SistemaBootstrap.SucursalPrincipalDe(cnMy, empresaId)
        End If
        Using cmd As New NpgsqlCommand("SELECT id FROM sis_sucursales WHERE codigo=@c::citext AND empresa_id=@e LIMIT 1", cnMy)
            cmd.Parameters.AddWithValue("@c", cod)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Dim obj = cmd.ExecuteScalar()
            If obj Is Nothing OrElse IsDBNull(obj) Then Return Nothing
            Return Convert.ToInt32(obj)
        End Using
    End Function

    ''' <summary>Codigo del grupo bajo el que cuelgan los articulos que traen linea en
    ''' Kepler pero no se reconoce en TELTAREL; lo crea si no existe.</summary>
    Private Function AsegurarLineaSinClasificar(cnMy As NpgsqlConnection, empresaId As Integer) As String
        Const CODIGO = "SIN-LINEA"
        ' ON CONFLICT leaves an existing SIN-LINEA row as it is. The literal in the SQL must stay
        ' equal to CODIGO.
        Using cmd As New NpgsqlCommand("
            INSERT INTO cat_lineas_articulo (empresa_id, codigo, descripcion, activo, orden, ambitos, impuestos_por_articulo)
            VALUES (@e, 'SIN-LINEA', 'Sin linea en Kepler (revisar)', true, 999, 'VENTA', false)
            ON CONFLICT (empresa_id, codigo) DO NOTHING", cnMy)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.ExecuteNonQuery()
        End Using
        Return CODIGO
    End Function

    ''' <summary>Jalon renovable de recetas desde <c>k95.kdpu3</c> para los productos
    ''' que la sucursal de la empresa fabrica. Kepler solo deja la receta vigente en
    ''' <c>kdpu3</c>; la version anterior se deriva del consumo real
    ''' (<c>k95.kdij</c>, transaccion 90) y queda cerrada en la fecha en que la
    ''' proporcion de algun insumo cambio de veras. Si el producto no existe en el
    ''' catalogo de TELTAREL se omite y se reporta; si ya tiene ordenes de produccion no
    ''' se toca.</summary>
    Private Function ImportarRecetas(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        Dim sucKepler As String = ClaveKeplerEmpresa(cnMy, empresaId)
        If sucKepler = "" Then
            Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "La empresa no tiene sucursal de Kepler declarada en kep_equivalencias (entidad='EMPRESA')."}
        End If
        ' El recetario a jalar son los productos que la sucursal produce (tienen
        ' entradas de produccion, transaccion 90, en su kardex).
        Dim fabrica As New Dictionary(Of String, List(Of RenglonRecetaKepler))(StringComparer.OrdinalIgnoreCase)
        ' Ordering by c9 within each product fixes the order in which lines become numbered rows.
        Using cmd As New NpgsqlCommand("
            SELECT r.c1, r.c10, r.c16
            FROM k95.kdpu3 r
            WHERE r.c16 > 0
              AND r.c1 IN (SELECT DISTINCT c3 FROM k95.kdij WHERE c1=@suc AND c4='N' AND c5='A' AND c6='90')
            ORDER BY r.c1, r.c9", cnPg)
            cmd.Parameters.AddWithValue("@suc", sucKepler)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim g = r.GetString(0).Trim()
                    If Not fabrica.ContainsKey(g) Then fabrica(g) = New List(Of RenglonRecetaKepler)
                    ' c16 is read as a double and converted to Decimal.
                    fabrica(g).Add(New RenglonRecetaKepler With {.Insumo = r.GetString(1).Trim(), .Proporcion = Convert.ToDecimal(r.GetDouble(2))})
                End While
            End Using
        End Using
        ' A branch that makes nothing is a success with zero rows.
        If fabrica.Count = 0 Then
            Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = "La sucursal " & sucKepler & " no fabrica ningun articulo con receta en k95.kdpu3. Nada que importar.", .FilasProcesadas = 0}
        End If
        ' CONSUMO REAL: de las salidas de produccion (transaccion 90) con un solo
        ' producto por folio se toma, por insumo y fecha, la proporcion consumida a la
        ' producida; se parte la historia en niveles de proporcion estable y el corte
        ' es la primera fecha en que un insumo cambia mas de 5%. Lo anterior al corte
        ' es la version previa, cerrada en el corte; la primera fecha de consumo de
        ' cada producto es su vigente desde.
        Dim DERIVAR As String = "
            WITH uno AS (
                SELECT c8 folio, c3 producto, c11 producido, c10 fecha
                FROM k95.kdij
                WHERE c1=@suc AND c4='N' AND c5='A' AND c6='90'
                  AND c8 IN (SELECT c8 FROM k95.kdij WHERE c1=@suc AND c4='N' AND c5='A' AND c6='90' GROUP BY 1 HAVING count(*)=1)),
            ins AS (
                SELECT c8 folio, c3 insumo, c11 consumido
                FROM k95.kdij WHERE c1=@suc AND c4='N' AND c5='D' AND c6='90'),
            r AS (
                SELECT u.producto, i.insumo, u.fecha, round((i.consumido/nullif(u.producido,0))::numeric,4) prop
                FROM uno u JOIN ins i ON i.folio=u.folio WHERE u.producido > 0),
            niv AS (
                SELECT producto, insumo, prop, min(fecha)::date desde, max(fecha)::date hasta
                FROM r GROUP BY 1,2,3 HAVING count(*) >= 2),
            cambio AS (
                SELECT a.producto, b.desde primero_nuevo
                FROM niv a JOIN niv b ON b.producto=a.producto AND b.insumo=a.insumo AND b.desde > a.hasta
                WHERE abs(b.prop-a.prop)/nullif(a.prop,0) > 0.05),
            cortes AS (SELECT producto, min(primero_nuevo) corte FROM cambio GROUP BY 1)
            SELECT r.producto, r.insumo, c.corte, min(r.fecha)::date primera, avg(r.prop) prop
            FROM r LEFT JOIN cortes c ON c.producto = r.producto
            WHERE c.corte IS NULL OR r.fecha < c.corte
            GROUP BY 1,2,3"
        Dim derivado As New Dictionary(Of String, List(Of RenglonRecetaKepler))(StringComparer.OrdinalIgnoreCase)
        Dim cierre As New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)
        Dim desdeMinimo As New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New NpgsqlCommand(DERIVAR, cnPg)
            cmd.Parameters.AddWithValue("@suc", sucKepler)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim prod = rd.GetString(0).Trim()
                    Dim inso = rd.GetString(1).Trim()
                    ' vigente is True only when the row has a cut. All rows of a product share the
                    ' same corte, so cierre is overwritten with the same date.
                    Dim vigente = Not rd.IsDBNull(2)
                    Dim primera = rd.GetDateTime(3)
                    ' The earliest consumption date is taken from every row, cut or not, and
                    ' becomes the start of the first version.
                    If Not desdeMinimo.ContainsKey(prod) OrElse primera < desdeMinimo(prod) Then desdeMinimo(prod) = primera
                    If vigente Then
                        cierre(prod) = rd.GetDateTime(2)
                        If Not derivado.ContainsKey(prod) Then derivado(prod) = New List(Of RenglonRecetaKepler)
                        derivado(prod).Add(New RenglonRecetaKepler With {.Insumo = inso, .Proporcion = rd.GetDecimal(4)})
                    End If
                End While
            End Using
        End Using
        ' Codigo de articulo -> (articulo_id, unidad_base_id)
        Dim articulo As New Dictionary(Of String, Tuple(Of Integer, Integer))(StringComparer.OrdinalIgnoreCase)
        ' Articles without a base unit are left out, so as products or insumos they count as
        ' missing.
        Using cmd As New NpgsqlCommand("SELECT codigo, id, unidad_base_id FROM cat_articulos WHERE empresa_id=@e AND unidad_base_id IS NOT NULL", cnMy)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    ' If two codes trim to the same value, the last one read wins.
                    articulo(r.GetString(0).Trim()) = Tuple.Create(r.GetInt32(1), r.GetInt32(2))
                End While
            End Using
        End Using
        Dim importados As Integer = 0
        Dim versiones As Integer = 0
        Dim renglonesTotales As Integer = 0
        Dim sinArticulo As New List(Of String)
        Dim yaFabricados As Integer = 0
        Dim renglonPerdidos As Integer = 0
        For Each grupo In fabrica
            Dim kcod = grupo.Key
            If Not articulo.ContainsKey(kcod) Then
                sinArticulo.Add(kcod)
                Continue For
            End If
            Dim artId = articulo(kcod).Item1
            Dim unidadId = articulo(kcod).Item2
            ' Un producto que ya tiene ordenes de produccion en TELTAREL no se toca.
            Using cmd As New NpgsqlCommand("SELECT count(*) FROM pro_ordenes_produccion o INNER JOIN pro_recetas r ON r.id=o.receta_id WHERE r.articulo_id=@a", cnMy)
                cmd.Parameters.AddWithValue("@a", artId)
                If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                    yaFabricados += 1
                    Continue For
                End If
            End Using
            ' Each product commits on its own. A failure rolls back only that product and rethrows
            ' out of ImportarRecetas, while earlier products stay committed.
            Using tx = cnMy.BeginTransaction()
                Try
                    ' El recetario del producto se reemplaza completo: todas sus
                    ' versiones y sus renglones.
                    Using cmd As New NpgsqlCommand("DELETE FROM pro_recetas_detalle WHERE receta_id IN (SELECT id FROM pro_recetas WHERE articulo_id=@a)", cnMy)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@a", artId)
                        cmd.ExecuteNonQuery()
                    End Using
                    Using cmd As New NpgsqlCommand("DELETE FROM pro_recetas WHERE articulo_id=@a", cnMy)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@a", artId)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' Cada version cubre un periodo: nace en vigente_desde y, al relevarla
                    ' una posterior, queda cerrada en vigente_hasta.
                    Dim desdeActual As Date = If(desdeMinimo.ContainsKey(kcod), desdeMinimo(kcod), Date.Today)
                    Dim seq As Integer = 0
                    ' Version anterior derivada del consumo real de Kepler, cerrada en el
                    ' corte en que cambio la proporcion.
                    If cierre.ContainsKey(kcod) AndAlso derivado.ContainsKey(kcod) AndAlso derivado(kcod).Count > 0 Then
                        seq += 1
                        Dim rid = InsertarRecetaImportada(cnMy, tx, artId, seq, unidadId, "DERIVADA del consumo real de Kepler (kdpu3 solo guarda la vigente). Vigente hasta " & cierre(kcod).ToString("yyyy-MM-dd") & ".", False, desdeActual, cierre(kcod))
                        renglonesTotales += InsertarRenglonesReceta(cnMy, tx, rid, derivado(kcod), articulo, renglonPerdidos)
                        versiones += 1
                        desdeActual = cierre(kcod)
                    End If
                    ' Version vigente, la de Kepler; no se redondea la cantidad.
                    seq += 1
                    ' Only this version is active; it stays open with a null vigente_hasta.
                    Dim recetaId = InsertarRecetaImportada(cnMy, tx, artId, seq, unidadId, "Importada de k95.kdpu3 (recetario oficial de Kepler).", True, desdeActual, Nothing)
                    renglonesTotales += InsertarRenglonesReceta(cnMy, tx, recetaId, grupo.Value, articulo, renglonPerdidos)
                    versiones += 1
                    ' Es fabricado: cualquier receta que traiga le marca tipo FABRICACION.
                    Using cmd As New NpgsqlCommand("UPDATE cat_articulos SET tipo_producto='FABRICACION' WHERE id=@a", cnMy)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@a", artId)
                        cmd.ExecuteNonQuery()
                    End Using
                    tx.Commit()
                    importados += 1
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        Next
        ' Each imported product has exactly one Kepler version, so versions minus imported is the
        ' number of derived versions.
        Dim msg As String = importados & " receta(s) importadas de kdpu3 en " & versiones & " version(es), " & renglonesTotales & " renglon(es) de insumo; " & (versiones - importados) & " version(es) anterior(es) derivadas del consumo real."
        If sinArticulo.Count > 0 Then
            ' Only the first eight missing codes are listed; the count covers all.
            msg &= " " & sinArticulo.Count & " producto(s) sin articulo en TELTAREL: " & String.Join(", ", sinArticulo.Take(8)) & "."
        End If
        If yaFabricados > 0 Then msg &= " " & yaFabricados & " no se tocaron porque ya tienen ordenes de produccion."
        If renglonPerdidos > 0 Then msg &= " " & renglonPerdidos & " renglon(es) omitidos por insumo inexistente en el catalogo."
        Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = msg, .FilasProcesadas = renglonesTotales}
    End Function

    ''' <summary>Inserta una version de receta importada de Kepler. <paramref name="activo"/>
    ''' es True solo para la vigente; las versiones derivadas quedan inactivas.</summary>
    Private Function InsertarRecetaImportada(cnMy As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer, version As Integer, unidadId As Integer, notas As String, activo As Boolean, desde As Date, hasta As Date?) As Integer
        ' Yield is fixed at 1, so each row's quantity is per one unit produced, as the derived
        ' consumed/produced ratio is.
        Using cmd As New NpgsqlCommand("INSERT INTO pro_recetas (articulo_id, version, cantidad_rendimiento, unidad_id, notas, activo, vigente_desde, vigente_hasta) VALUES (@a,@v,1,@u,@n,@ac,@d,@h) RETURNING id", cnMy)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            cmd.Parameters.AddWithValue("@v", version)
            cmd.Parameters.AddWithValue("@u", unidadId)
            cmd.Parameters.AddWithValue("@n", notas)
            cmd.Parameters.AddWithValue("@ac", activo)
            cmd.Parameters.AddWithValue("@d", desde)
            ' A null hasta is written as SQL NULL, which marks an open version.
            cmd.Parameters.AddWithValue("@h", If(hasta.HasValue, CType(hasta.Value, Object), DBNull.Value))
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Inserta los renglones de insumo de una receta desde las lineas de Kepler.
    ''' Un insumo que no exista en el catalogo se omite y se cuenta. Devuelve los
    ''' renglones agregados.</summary>
    Private Function InsertarRenglonesReceta(cnMy As NpgsqlConnection, tx As NpgsqlTransaction, recetaId As Integer, lineas As List(Of RenglonRecetaKepler), articulo As Dictionary(Of String, Tuple(Of Integer, Integer)), ByRef perdidos As Integer) As Integer
        Dim agregados As Integer = 0
        ' ren counts only inserted rows, so renglon numbers stay consecutive when an insumo is
        ' skipped. perdidos accumulates across calls.
        Dim ren As Integer = 0
        For Each ln In lineas
            If Not articulo.ContainsKey(ln.Insumo) Then
                perdidos += 1
                Continue For
            End If
            ren += 1
            Using cmd As New NpgsqlCommand("INSERT INTO pro_recetas_detalle (receta_id, renglon, insumo_articulo_id, cantidad, unidad_id) VALUES (@r,@ren,@i,@c,@u)", cnMy)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@r", recetaId)
                cmd.Parameters.AddWithValue("@ren", ren)
                cmd.Parameters.AddWithValue("@i", articulo(ln.Insumo).Item1)
                cmd.Parameters.AddWithValue("@c", ln.Proporcion)
                cmd.Parameters.AddWithValue("@u", articulo(ln.Insumo).Item2)
                cmd.ExecuteNonQuery()
            End Using
            agregados += 1
        Next
        Return agregados
    End Function

End Module
