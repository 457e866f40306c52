' Builds a read-only report of unit inconsistencies between articles, their presentations and base
' products, and fixes two kinds of them. ObtenerRevision glues four SQL queries with UNION ALL,
' filters each to the session's company and tags every row with a tipo; ObtenerResumen counts
' those rows per tipo. CorregirFactor rewrites one side of an article/presentation pair inside a
' locked transaction and logs it to the bitácora. CorregirUnidadDelProducto bulk-updates base
' products with the same grouping that the report uses. The four queries must return the same
' fifteen columns in the same order and types, because UNION ALL matches columns by position.
Imports Npgsql

''' <summary>
''' Revisión de unidades: el artículo y su presentación tienen que decir el mismo factor, y el producto
''' base tiene que estar en la unidad de su artículo base (cat_productos_base.unidad_peso_id).
'''
''' Cuatro tipos de problema:
''' - FACTOR_DISTINTO: el artículo y la presentación no dicen lo mismo. Corrige el usuario.
''' - UNIDAD_DEL_PRODUCTO: el producto dice otra unidad que su artículo base.
''' - UNIDADES_MEZCLADAS: los artículos base de un mismo producto están en unidades distintas:
'''   son dos productos o uno sobra (se corrige en Catálogos > Artículos).
''' - FACTOR_EN_SU_UNIDAD: el artículo ya está en su unidad real y aun así dice que pesa
'''   otra cosa. Se corrige en Catálogos > Artículos.
''' </summary>
Public Module RevisionUnidadesPos

    ''' <summary>
    ''' ReadOnly rather than Const because the join fragment from PresentacionesPos.SqlJoinsUnidades
    ''' is added at run time; the pu, pu_ub, pu_ua, pu_up and pu_hk aliases come from that fragment.
    ''' The factor is normalised so that null or 0 counts as 1, so only real presentations are
    ''' flagged. The double TRIM prints 12.500 as "12.5" and 3.000 as "3". The text ends in its
    ''' WHERE so the caller can append the company filter.
    ''' </summary>
    Private ReadOnly SqlFactorEnSuUnidad As String =
"
SELECT 'FACTOR_EN_SU_UNIDAD' tipo, 'Ya está en su unidad real y dice que pesa otra cosa' problema,
       a.producto_base_id, COALESCE(pbx.descripcion::text, '') producto,
       a.id articulo_id, a.codigo::text codigo, a.descripcion::text articulo, pu_ub.codigo::text unidad,
       pu_ua.codigo::text unidad_alterna, a.factor_conversion factor_articulo,
       NULL::int presentacion_id, a.presentacion_codigo::text codigo_presentacion, NULL::text presentacion, a.presentacion_factor factor_presentacion,
       CONCAT('Su unidad es ', pu_ub.codigo, ' pero dice que 1 ', pu_ub.codigo, ' = ',
              TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM a.presentacion_factor::text)), ' ', COALESCE(pu_hk.unidad, pu_up.codigo, 'Kg'),
              CASE WHEN pu_ua.codigo IS NOT NULL THEN CONCAT(' (su alterna ya dice 1 ', pu_ua.codigo, ' = ',
                   TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM a.factor_conversion::text)), ')') ELSE '' END,
              ': se corrige en Catálogos > Artículos') detalle
FROM cat_articulos a" & PresentacionesPos.SqlJoinsUnidades("a") &
"
LEFT JOIN cat_productos_base pbx ON pbx.id = a.producto_base_id
WHERE a.activo AND COALESCE(NULLIF(a.presentacion_factor, 0), 1) <> 1 AND pu.pf_real = 1"

    ''' <summary>
    ''' Pairs each active factor-1 article k that has a positive factor_conversion with every active
    ''' presentation b of the same base product whose base unit is k's alternate unit, and keeps
    ''' only the pairs whose factors differ. With k = 12 and two presentations at 10 and 12, only
    ''' the pair with 10 is reported. One article can give several rows, one per mismatching
    ''' presentation.
    ''' </summary>
    Private Const SqlFactorDistinto As String =
"
SELECT 'FACTOR_DISTINTO' tipo, 'El kilo y la presentación no dicen lo mismo' problema,
       pb.id producto_base_id, pb.descripcion::text producto,
       k.id articulo_id, k.codigo::text codigo, k.descripcion::text articulo, uk.codigo::text unidad,
       ua.codigo::text unidad_alterna, k.factor_conversion factor_articulo,
       b.id presentacion_id, b.codigo::text codigo_presentacion, b.descripcion::text presentacion, b.presentacion_factor factor_presentacion,
       CONCAT('El artículo dice 1 ', ua.codigo, ' = ', TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM k.factor_conversion::text)), ' ', uk.codigo,
              '; la presentación ', b.codigo, ' dice ', TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM b.presentacion_factor::text)), ' ', uk.codigo) detalle
FROM cat_articulos k
JOIN cat_productos_base pb ON pb.id = k.producto_base_id
JOIN cat_articulos b ON b.producto_base_id = k.producto_base_id AND b.activo
     AND COALESCE(NULLIF(b.presentacion_factor, 0), 1) <> 1 AND b.unidad_base_id = k.unidad_alterna_id
JOIN cat_unidades_medida uk ON uk.id = k.unidad_base_id
JOIN cat_unidades_medida ua ON ua.id = k.unidad_alterna_id
WHERE k.activo AND COALESCE(NULLIF(k.presentacion_factor, 0), 1) = 1
  AND COALESCE(k.factor_conversion, 0) > 0 AND k.factor_conversion <> b.presentacion_factor"

    ''' <summary>
    ''' f1 keeps only products whose active factor-1 articles all share one unit, so MIN just picks
    ''' that single unit. Products with mixed units go to UNIDADES_MEZCLADAS instead, so a product
    ''' never shows up here too. IS DISTINCT FROM also flags a product whose unidad_peso_id is null.
    ''' CorregirUnidadDelProducto repeats this f1, so the fix acts on exactly the rows reported
    ''' here.
    ''' </summary>
    Private Const SqlUnidadDelProducto As String =
"
WITH f1 AS (
  SELECT a.producto_base_id, MIN(a.unidad_base_id) unidad_id, COUNT(*) articulos,
         string_agg(a.codigo::text, ', ' ORDER BY a.codigo::text) codigos,
         string_agg(a.descripcion::text, ' | ' ORDER BY a.codigo::text) descripciones
  FROM cat_articulos a
  WHERE a.activo AND a.producto_base_id IS NOT NULL AND COALESCE(NULLIF(a.presentacion_factor, 0), 1) = 1 AND a.unidad_base_id IS NOT NULL
  GROUP BY a.producto_base_id HAVING COUNT(DISTINCT a.unidad_base_id) = 1)
SELECT 'UNIDAD_DEL_PRODUCTO' tipo, 'El producto dice otra unidad que su artículo base' problema,
       pb.id producto_base_id, pb.descripcion::text producto,
       NULL::int articulo_id, f1.codigos codigo, f1.descripciones articulo, u.codigo::text unidad,
       NULL::text unidad_alterna, NULL::numeric factor_articulo,
       NULL::int presentacion_id, NULL::text codigo_presentacion, NULL::text presentacion, NULL::numeric factor_presentacion,
       CONCAT('El producto dice ', COALESCE(up.codigo, '(nada)'), '; su artículo base está en ', u.codigo, ': queda en ', u.codigo) detalle
FROM cat_productos_base pb
JOIN f1 ON f1.producto_base_id = pb.id
JOIN cat_unidades_medida u ON u.id = f1.unidad_id
LEFT JOIN cat_unidades_medida up ON up.id = pb.unidad_peso_id
WHERE pb.unidad_peso_id IS DISTINCT FROM f1.unidad_id"

    ''' <summary>
    ''' The company filter goes in the {0} slot, because GROUP BY/HAVING follow the WHERE and a
    ''' fragment added at the end would land after HAVING. "WHERE true" lets the fragment start with
    ''' AND.
    ''' </summary>
    Private Const SqlUnidadesMezcladas As String =
"
SELECT 'UNIDADES_MEZCLADAS' tipo, 'Artículos base del mismo producto en unidades distintas' problema,
       pb.id producto_base_id, pb.descripcion::text producto,
       NULL::int articulo_id, string_agg(a.codigo::text, ', ' ORDER BY a.codigo::text) codigo, NULL::text articulo,
       string_agg(DISTINCT u.codigo::text, ', ') unidad,
       NULL::text unidad_alterna, NULL::numeric factor_articulo,
       NULL::int presentacion_id, NULL::text codigo_presentacion, NULL::text presentacion, NULL::numeric factor_presentacion,
       CONCAT(string_agg(CONCAT(a.codigo, ' en ', u.codigo), '; ' ORDER BY a.codigo::text),
              ': son dos productos o uno sobra (se corrige en Catálogos > Artículos)') detalle
FROM cat_productos_base pb
JOIN cat_articulos a ON a.producto_base_id = pb.id AND a.activo AND COALESCE(NULLIF(a.presentacion_factor, 0), 1) = 1
JOIN cat_unidades_medida u ON u.id = a.unidad_base_id
WHERE true{0}
GROUP BY pb.id, pb.descripcion HAVING COUNT(DISTINCT a.unidad_base_id) > 1"

    ''' <summary>
    ''' Each branch is wrapped in parentheses, so its company fragment attaches to its own WHERE.
    ''' The outer ORDER BY sorts the whole union: FACTOR_EN_SU_UNIDAD first, then FACTOR_DISTINTO,
    ''' UNIDAD_DEL_PRODUCTO and the rest, then by producto and codigo.
    ''' </summary>
    Public Function ObtenerRevision() As DataTable
        Dim dt As New DataTable
        'La revisión es de la empresa en que trabaja el usuario.
        Dim fE1 As String = Sesion.FragmentoFiltroEmpresa("k.empresa_id", False)
        Dim fE2 As String = Sesion.FragmentoFiltroEmpresa("pb.empresa_id", False)
        ' Shared by the UNIDADES_MEZCLADAS and FACTOR_EN_SU_UNIDAD branches, because both use the
        ' alias a.
        Dim fE3 As String = Sesion.FragmentoFiltroEmpresa("a.empresa_id", False)
        Dim sql As String =
            "SELECT * FROM ((" & SqlFactorDistinto & fE1 & ")" & vbLf &
            "UNION ALL (" & SqlUnidadDelProducto & fE2 & ")" & vbLf &
            "UNION ALL (" & String.Format(SqlUnidadesMezcladas, fE3) & ")" & vbLf &
            "UNION ALL (" & SqlFactorEnSuUnidad & fE3 & ")) r" & vbLf &
            "ORDER BY CASE tipo WHEN 'FACTOR_EN_SU_UNIDAD' THEN 0 WHEN 'FACTOR_DISTINTO' THEN 1 WHEN 'UNIDAD_DEL_PRODUCTO' THEN 2 ELSE 3 END, producto, codigo"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Reruns the full report and counts rows, not distinct products: a FACTOR_DISTINTO article
    ''' with two mismatching presentations adds 2.
    ''' </summary>
    Public Function ObtenerResumen() As RevisionUnidadesResumenDTO
        Dim dt = ObtenerRevision()
        Dim Cuenta = Function(tipo As String) dt.Rows.Cast(Of DataRow)().Count(Function(f) CStr(f("tipo")) = tipo)
        Return New RevisionUnidadesResumenDTO With {
            .FactorDistinto = Cuenta("FACTOR_DISTINTO"),
            .UnidadDelProducto = Cuenta("UNIDAD_DEL_PRODUCTO"),
            .UnidadesMezcladas = Cuenta("UNIDADES_MEZCLADAS"),
            .FactorEnSuUnidad = Cuenta("FACTOR_EN_SU_UNIDAD")
        }
    End Function

    ''' <summary>Deja el artículo y la presentación diciendo lo mismo.
    ''' PRESENTACION = el bulto toma el factor del artículo. ALTERNA = el artículo toma el factor del bulto.
    ''' El usuario decide cuál tiene la razón, y queda el rastro en la bitácora.</summary>
    Public Function CorregirFactor(articuloId As Integer, presentacionId As Integer, opcion As String) As String
        ' A null option becomes "" and is rejected; " alterna " is trimmed and upper-cased, so it
        ' is accepted.
        Dim op = (If(opcion, "")).Trim.ToUpperInvariant
        If op <> "PRESENTACION" AndAlso op <> "ALTERNA" Then Throw New System.InvalidOperationException("La opción tiene que ser PRESENTACION (el bulto toma el factor del artículo) o ALTERNA (el artículo toma el factor del bulto).")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                'Los dos lados, otra vez: el par sigue siendo artículo + presentación hijo en la misma empresa con unidad par.
                Dim factorArticulo As Decimal
                Dim factorPres As Decimal
                Dim codArticulo, codPres, codAlterna, codBase As String
                ' Checks the pair again against the FACTOR_DISTINTO conditions inside the
                ' transaction. FOR UPDATE OF k, b locks both rows until commit or rollback, so
                ' neither factor can change between this read and the UPDATE. The WHERE rejects
                ' null factors, so both GetDecimal calls get a value.
                Using cmd As New NpgsqlCommand(
                    "
SELECT k.factor_conversion, b.presentacion_factor, k.codigo, b.codigo, ua.codigo, uk.codigo
FROM cat_articulos k
JOIN cat_articulos b ON b.id = @b AND b.producto_base_id = k.producto_base_id AND b.unidad_base_id = k.unidad_alterna_id
JOIN cat_unidades_medida ua ON ua.id = k.unidad_alterna_id
JOIN cat_unidades_medida uk ON uk.id = k.unidad_base_id
WHERE k.id = @k AND COALESCE(NULLIF(k.presentacion_factor, 0), 1) = 1 AND COALESCE(k.factor_conversion, 0) > 0
  AND COALESCE(NULLIF(b.presentacion_factor, 0), 1) <> 1" & Sesion.FragmentoFiltroEmpresa("k.empresa_id", False) &
"
FOR UPDATE OF k, b", cn, tx)
                    cmd.Parameters.AddWithValue("@k", articuloId)
                    cmd.Parameters.AddWithValue("@b", presentacionId)
                    Using r = cmd.ExecuteReader()
                        ' No row means the pair no longer qualifies, or belongs to another
                        ' company; nothing has been written yet.
                        If Not r.Read() Then Throw New System.InvalidOperationException("Ese par ya no es un artículo con su presentación (lo cambiaron mientras tanto). Refresca la lista.")
                        factorArticulo = r.GetDecimal(0)
                        factorPres = r.GetDecimal(1)
                        codArticulo = r.GetString(2)
                        codPres = r.GetString(3)
                        codAlterna = r.GetString(4)
                        codBase = r.GetString(5)
                    End Using
                End Using
                ' Nothing to fix: rolling back releases the locks, and no bitácora entry is
                ' written.
                If factorArticulo = factorPres Then
                    tx.Rollback()
                    Return $"Ya coincidían: 1 {codAlterna} = {Num(factorArticulo)} {codBase}. No se cambió nada."
                End If
                ' PRESENTACION writes the presentation row b and marks its origin as MANUAL;
                ' ALTERNA writes the article k. The "= @viejo" guard matches only if the value
                ' read above is still there. Example: k = 12 and b = 10: PRESENTACION sets b from
                ' 10 to 12, and ALTERNA sets k from 12 to 10.
                Dim sql = If(op = "PRESENTACION",
                    "UPDATE cat_articulos SET presentacion_factor = @nuevo, presentacion_origen = 'MANUAL', updated_at = CURRENT_TIMESTAMP WHERE id = @id AND presentacion_factor = @viejo",
                    "UPDATE cat_articulos SET factor_conversion = @nuevo, updated_at = CURRENT_TIMESTAMP WHERE id = @id AND factor_conversion = @viejo")
                Using cmd As New NpgsqlCommand(sql, cn, tx)
                    cmd.Parameters.AddWithValue("@nuevo", If(op = "PRESENTACION", factorArticulo, factorPres))
                    cmd.Parameters.AddWithValue("@viejo", If(op = "PRESENTACION", factorPres, factorArticulo))
                    cmd.Parameters.AddWithValue("@id", If(op = "PRESENTACION", presentacionId, articuloId))
                    ' The exception leaves the Using blocks without Commit, so disposing the
                    ' transaction rolls it back.
                    If cmd.ExecuteNonQuery() <> 1 Then Throw New System.InvalidOperationException("No se pudo corregir: el factor cambió mientras tanto. Refresca la lista.")
                End Using
                ' The log call comes after the commit and is not given this connection or
                ' transaction, so it is outside this transaction's work.
                tx.Commit()
                Dim detalle As String =
                    If(op = "PRESENTACION",
                       $"La presentación {codPres} pasó de {Num(factorPres)} a {Num(factorArticulo)} {codBase}, como dice el artículo {codArticulo}.",
                       $"El artículo {codArticulo} pasó de 1 {codAlterna} = {Num(factorArticulo)} a {Num(factorPres)} {codBase}, como pesa la presentación {codPres}.")
                Bitacora.RegistrarBitacora("UNIDADES_CORREGIR_FACTOR", "cat_articulos", If(op = "PRESENTACION", presentacionId, articuloId), detalle)
                Return detalle & " Lo ya vendido no cambia: cada renglón guardó su factor."
            End Using
        End Using
    End Function

    ''' <summary>Deja cada producto base (cat_productos_base) en la unidad de su artículo base de factor 1,
    ''' cuando todos sus artículos base están en una sola unidad. Devuelve cuántos productos cambiaron.
    ''' </summary>
    Public Function CorregirUnidadDelProducto() As Integer
        ' Uses the same f1 as SqlUnidadDelProducto, but without the company filter inside the CTE;
        ' the filter is applied to pb in the UPDATE. n is the number of product rows actually
        ' changed.
        Dim n As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "
WITH f1 AS (
  SELECT a.producto_base_id, MIN(a.unidad_base_id) unidad_id
  FROM cat_articulos a
  WHERE a.activo AND a.producto_base_id IS NOT NULL AND COALESCE(NULLIF(a.presentacion_factor, 0), 1) = 1 AND a.unidad_base_id IS NOT NULL
  GROUP BY a.producto_base_id HAVING COUNT(DISTINCT a.unidad_base_id) = 1)
UPDATE cat_productos_base pb SET unidad_peso_id = f1.unidad_id
FROM f1 WHERE f1.producto_base_id = pb.id AND pb.unidad_peso_id IS DISTINCT FROM f1.unidad_id" & Sesion.FragmentoFiltroEmpresa("pb.empresa_id", False), cn)
                n = cmd.ExecuteNonQuery()
            End Using
        End Using
        ' One summary entry with id 0 covers the whole bulk change, and it is written only when
        ' something changed.
        If n > 0 Then Bitacora.RegistrarBitacora("UNIDADES_CORREGIR_PRODUCTO", "cat_productos_base", 0, n & " producto(s) base tomaron la unidad de su artículo de factor 1")
        Return n
    End Function

    ''' <summary>
    ''' Prints up to six decimals with a '.' separator whatever the user's culture: 12.500 gives
    ''' "12.5", 10 gives "10", and 0.1234567 rounds to "0.123457".
    ''' </summary>
    Private Function Num(v As Decimal) As String
        Return v.ToString("0.######", Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
