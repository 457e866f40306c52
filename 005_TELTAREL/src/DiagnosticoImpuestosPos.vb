Imports System.Data
Imports Npgsql

Public Module DiagnosticoImpuestosPos

    ''' <summary>
    ''' ValidarArticulo uses this as the problem label for negative rates.
    ''' </summary>
    Public Const ProblemaFueraDelSat As String = "Impuesto fuera del catalogo del SAT"

    ''' <summary>
    ''' Bloquea True means the problem keeps the article from being sold. False means it sells but
    ''' cannot be invoiced.
    ''' </summary>
    Public Class ProblemaImpuestoDTO
        Public Property Problema As String
        Public Property Detalle As String
        Public Property Bloquea As Boolean
    End Class
    ' =========================================================================
    '  Diagnostico, apagado y reactivacion de articulos con los impuestos mal
    '  configurados o sin precio de venta.
    '  Ningun articulo puede quedar con una tasa que no sea una de las del
    '  catalogo del SAT: el modelo anterior de impuesto incluido (tasas
    '  negativas) ya no aplica; esos articulos se corrigen ligando el impuesto
    '  del SAT.
    ' =========================================================================

    ''' <summary>
    ''' Indica si el tipo de producto requiere precio de venta. Sin tipo, o si
    ''' el tipo no esta en el catalogo, se considera que si lo requiere.
    ''' </summary>
    Private Function RequierePrecioDeVenta(cn As NpgsqlConnection, empresaId As Integer,
                                           tipoProducto As String) As Boolean
        ' A missing or blank type, or no catalog row, is treated as needing a price. That way an
        ' unknown type never loses the price check.
        If String.IsNullOrWhiteSpace(tipoProducto) Then Return True
        Using cmd As New NpgsqlCommand("SELECT requiere_precio_venta FROM cat_tipos_producto " &
            "WHERE codigo=@c::citext AND empresa_id=@e LIMIT 1", cn)
            ' The code is compared as citext, so case does not matter when matching the catalog.
            cmd.Parameters.AddWithValue("@c", tipoProducto)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse IsDBNull(o) Then Return True
            Return Convert.ToBoolean(o)
        End Using
    End Function

    ''' <summary>
    ''' Fragmento SQL reutilizable: "este articulo NO maneja inventario y se
    ''' paga como gasto". Se usa para no desactivarlo ni reactivarlo por no
    ''' tener precio (no se vende: no necesita precio de venta). Parametro: el
    ''' alias SQL que representa a cat_articulos (ej "a").
    ''' </summary>
    Public Function FragmentoNoRequierePrecio(aliasArticulo As String) As String
        ' True only when the type row exists and says false. With no type or no matching row,
        ' COALESCE gives true, so the article is treated as needing a price, the same default as
        ' RequierePrecioDeVenta.
        Return "COALESCE((SELECT tp.requiere_precio_venta FROM cat_tipos_producto tp" & vbCrLf &
               "                        WHERE tp.codigo = " & aliasArticulo & ".tipo_producto" & vbCrLf &
               "                          AND tp.empresa_id = " & aliasArticulo & ".empresa_id LIMIT 1), true) = false"
    End Function

    ''' <summary>
    ''' Criterio OFICIAL de "se puede comprar" para las pantallas de Compra:
    ''' activo para vender, o apagado por impuestos que aun no tiene precio
    ''' de venta (se le puede surtir; la entrada le captura el precio).
    ''' No lleva FragmentoNoRequierePrecio: un articulo apagado por precio no se
    ''' puede activar por decreto: la ENTRADA le captura el precio y lo enciende.
    ''' Parametro: el alias SQL del articulo. Mantener IDENTICO entre pantallas.
    ''' </summary>
    Public Function SqlVisibleEnCompra(aliasArticulo As String) As String
        ' An article switched off by hand never shows here. One switched off by the tax sweep
        ' shows only while it has no active company-wide tier with price > 0; once such a tier
        ' exists it must be reactivated to reappear.
        Return "(" & aliasArticulo & ".activo = true OR (" & aliasArticulo & ".desactivado_por_impuestos = true AND NOT EXISTS (" & vbCrLf &
               "         SELECT 1 FROM cat_articulo_precios_rango rsp" & vbCrLf &
               "         WHERE rsp.articulo_id = " & aliasArticulo & ".id AND rsp.activo = true AND rsp.sucursal_id IS NULL AND rsp.precio > 0)))"
    End Function

    ''' <summary>
    ''' Validacion: devuelve los problemas del conjunto impuestos+objeto
    ''' de un articulo. La usan el diagnostico y la alta rapida.
    ''' impuestoIds(0..4) = Impuesto, Impuesto2, Impuesto3, Impuesto4, Impuesto5.
    ''' Opcional (ALTA nueva): articuloId=0, tipoProducto y precioAlta capturado.
    ''' Si el tipo de producto NO maneja inventario (no requiere precio de
    ''' venta) no se valida el precio: ese articulo se paga como gasto.
    ''' </summary>
    Public Function ValidarArticulo(cn As NpgsqlConnection, empresaId As Integer,
                                    objetoImpuesto As String, impuestoIds() As Integer?,
                                    Optional articuloId As Integer = 0,
                                    Optional tipoProducto As String = Nothing,
                                    Optional precioAlta As Decimal? = Nothing) As List(Of ProblemaImpuestoDTO)
        Dim resultado As New List(Of ProblemaImpuestoDTO)
        Dim obj As String = If(objetoImpuesto, "").Trim()

        ' ALTA nueva: no se puede dar de alta un articulo SIN precio de venta,
        ' capturado en esta misma alta.
        If articuloId = 0 AndAlso precioAlta.HasValue AndAlso precioAlta.Value <= 0 AndAlso
           RequierePrecioDeVenta(cn, empresaId, tipoProducto) Then
            resultado.Add(New ProblemaImpuestoDTO With {
                .Problema = "Sin precio de venta",
                .Detalle = "Captura su precio de venta (con impuestos) en el alta. Sin precio no se puede vender y el sistema lo dejaria inactivo.",
                .Bloquea = True})
        End If

        ' ARTICULO EXISTENTE: debe TENER precio de venta grabado (un tramo
        ' activo y con precio).
        If articuloId > 0 AndAlso RequierePrecioDeVenta(cn, empresaId, tipoProducto) Then
            ' Only company-wide tiers (sucursal_id NULL) that are active with price > 0 count.
            ' This is the same test the SQL sweeps use.
            Using cmdPv As New NpgsqlCommand("SELECT COUNT(*) FROM cat_articulo_precios_rango WHERE articulo_id=@a AND activo=true AND sucursal_id IS NULL AND precio>0", cn)
                cmdPv.Parameters.AddWithValue("@a", articuloId)
                If Convert.ToInt32(cmdPv.ExecuteScalar()) = 0 Then
                    resultado.Add(New ProblemaImpuestoDTO With { _
                        .Problema = "Sin precio de venta", _
                        .Detalle = "No tiene ningun precio capturado en Precios por rango. Al intentar cobrarlo, la caja truena. Capturale su precio antes de dejarlo activo.", _
                        .Bloquea = True})
                End If
            End Using
        End If

        ' pos is the 1-based slot number. It drives the slot rules (1 must be IVA, 2 must be IEPS)
        ' and the user messages.
        Dim objetos As New List(Of (pos As Integer, impId As Integer, codigo As String, tipo As String, tasa As Decimal, activo As Boolean, emp As Integer))
        For i = 1 To impuestoIds.Length
            Dim id = impuestoIds(i - 1)
            ' Nothing and 0 both mean an empty slot. Example: {5, Nothing, 0, Nothing, Nothing}
            ' looks up only tax 5, as slot 1.
            If id.HasValue AndAlso id.Value > 0 Then
                Using cmd As New NpgsqlCommand("SELECT codigo, tipo, tasa, activo, empresa_id FROM cat_impuestos WHERE id=@i", cn)
                    cmd.Parameters.AddWithValue("@i", id.Value)
                    Using r = cmd.ExecuteReader()
                        If r.Read() Then
                            objetos.Add((i, id.Value, r.GetString(0), r.GetString(1), r.GetDecimal(2), r.GetBoolean(3), r.GetInt32(4)))
                        Else
                            ' A missing tax is reported but not added to objetos. So an 02 article
                            ' whose only ids are dangling also gets "Dice si objeto y no trae
                            ' impuesto" below.
                            resultado.Add(New ProblemaImpuestoDTO With {
                                .Problema = "Impuesto inexistente",
                                .Detalle = "La casilla " & i & " apunta al impuesto " & id.Value & ", que ya no existe en el catalogo.",
                                .Bloquea = True})
                        End If
                    End Using
                End Using
            End If
        Next

        For Each o In objetos
            If Not o.activo Then
                resultado.Add(New ProblemaImpuestoDTO With {
                    .Problema = "Impuesto desactivado",
                    .Detalle = "La casilla " & o.pos & " usa " & o.codigo & ", que esta dado de baja.",
                    .Bloquea = True})
            End If
            If o.emp <> empresaId Then
                resultado.Add(New ProblemaImpuestoDTO With {
                    .Problema = "Impuesto de otra empresa",
                    .Detalle = "La casilla " & o.pos & " usa " & o.codigo & ", que pertenece a la empresa " & o.emp & ".",
                    .Bloquea = True})
            End If
            If o.pos = 1 AndAlso Not String.Equals(o.tipo, "IVA", StringComparison.OrdinalIgnoreCase) Then
                resultado.Add(New ProblemaImpuestoDTO With {
                    .Problema = "Casilla de IVA con otro impuesto",
                    .Detalle = "La casilla 1 es la de IVA y trae " & o.codigo & " (" & o.tipo & ").",
                    .Bloquea = True})
            End If
            If o.pos = 2 AndAlso Not String.Equals(o.tipo, "IEPS", StringComparison.OrdinalIgnoreCase) Then
                resultado.Add(New ProblemaImpuestoDTO With {
                    .Problema = "Casilla de IEPS con otro impuesto",
                    .Detalle = "La casilla 2 es la de IEPS y trae " & o.codigo & " (" & o.tipo & ").",
                    .Bloquea = True})
            End If
        Next
        ' SAT: ningun articulo puede quedar cargado con una tasa fuera del
        ' catalogo del SAT (tasa negativa, del modelo anterior de impuesto
        ' incluido que fue eliminado). La manera de corregirlo es ligar el
        ' impuesto del SAT.
        For Each o In objetos.Where(Function(x) x.tasa < 0D)
            resultado.Add(New ProblemaImpuestoDTO With {
                .Problema = ProblemaFueraDelSat,
                .Detalle = "La casilla " & o.pos & " usa " & o.codigo & ", con tasa negativa (el modelo anterior de impuesto incluido). Usa el impuesto del SAT (" & o.tipo & " con tasa positiva): el precio se sigue capturando neto.",
                .Bloquea = True})
        Next

        ' obj was trimmed, so whitespace counts as empty. Codes other than 01 and 02 raise no
        ' object problem.
        If obj = "" Then
            resultado.Add(New ProblemaImpuestoDTO With {
                .Problema = "Sin objeto de impuesto",
                .Detalle = "Falta capturar el objeto de impuesto; sin el no se puede timbrar el articulo.",
                .Bloquea = True})
        ElseIf obj = "02" AndAlso objetos.Count = 0 Then
            resultado.Add(New ProblemaImpuestoDTO With {
                .Problema = "Dice si objeto y no trae impuesto",
                .Detalle = "El objeto de impuesto es 02 (si objeto) pero el articulo no tiene ningun impuesto asignado. Asignale su impuesto, o marcalo como 01 (no objeto) si de verdad no causa ninguno.",
                .Bloquea = True})
        ElseIf obj = "01" AndAlso objetos.Count > 0 Then
            resultado.Add(New ProblemaImpuestoDTO With {
                .Problema = "Dice no objeto y si trae impuesto",
                .Detalle = "El objeto de impuesto es 01 (no objeto) pero el articulo trae " & String.Join(", ", objetos.Select(Function(o) o.codigo)) & ".",
                .Bloquea = True})
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Problemas PENDIENTES de un articulo.
    ''' Revalida con las mismas reglas que ValidarArticulo (solo los que
    ''' bloquean) y le suma las faltantes de SAT (clave de producto, unidad)
    ''' y la familia de venta.
    ''' </summary>
    Public Function PendientesDeArticulo(articuloId As Integer) As List(Of ProblemaImpuestoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim empresaId As Integer
            Dim objeto As String = ""
            Dim tipoProducto As String = Nothing
            ' imp(4) holds five slots, indexes 0..4, matching impuesto_id..impuesto5_id.
            Dim imp(4) As Integer?
            Dim claveProd As String = ""
            Dim claveUnid As String = ""
            Dim conFamilia As Boolean = False
            ' ambitos is split on commas and must contain exactly 'VENTA' as one item. Without a
            ' line the LEFT JOIN gives NULL and COALESCE turns it into false.
            Using cmd As New NpgsqlCommand("SELECT a.empresa_id, COALESCE(a.objeto_impuesto,''), a.impuesto_id, a.impuesto2_id, a.impuesto3_id, a.impuesto4_id, a.impuesto5_id, a.tipo_producto," & vbCrLf &
                                           "       COALESCE(a.clave_prod_serv_sat,''), COALESCE(a.clave_unidad_sat,''), COALESCE('VENTA' = ANY(string_to_array(l.ambitos, ',')), false)" & vbCrLf &
                                           "  FROM cat_articulos a LEFT JOIN cat_lineas_articulo l ON l.id = a.linea_id WHERE a.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", articuloId)
                Using r = cmd.ExecuteReader()
                    ' An article that does not exist has nothing pending, so an empty list is
                    ' returned rather than an error.
                    If Not r.Read() Then Return New List(Of ProblemaImpuestoDTO)
                    empresaId = r.GetInt32(0)
                    objeto = r.GetString(1)
                    For k = 0 To 4
                        If Not r.IsDBNull(2 + k) Then imp(k) = r.GetInt32(2 + k)
                    Next
                    If Not r.IsDBNull(7) Then tipoProducto = r.GetValue(7).ToString()
                    claveProd = r.GetString(8)
                    claveUnid = r.GetString(9)
                    conFamilia = r.GetBoolean(10)
                End Using
            End Using
            ' No precioAlta is passed: for an existing article the stored price tiers are checked
            ' instead.
            Dim lista = ValidarArticulo(cn, empresaId, objeto, imp, articuloId, tipoProducto)
            ' Only blocking problems are kept. The missing-key items added next keep Bloquea
            ' False, because the article still sells.
            Dim pend = lista.Where(Function(p) p.Bloquea).ToList()
            If claveProd.Trim() = "" Then pend.Add(New ProblemaImpuestoDTO With {
                .Problema = "Sin clave SAT",
                .Detalle = "Falta la clave de producto del SAT: se vende, pero no se puede facturar."})
            If claveUnid.Trim() = "" Then pend.Add(New ProblemaImpuestoDTO With {
                .Problema = "Sin unidad SAT",
                .Detalle = "Falta la clave de unidad del SAT: se vende, pero no se puede facturar."})
            ' The sales-family check applies only to types that need a sale price.
            If Not conFamilia AndAlso RequierePrecioDeVenta(cn, empresaId, tipoProducto) Then pend.Add(New ProblemaImpuestoDTO With {
                .Problema = "Sin familia de venta",
                .Detalle = "No tiene familia (linea) de venta: no aparece en la matriz ni en el buscador de la caja."})
            Return pend
        End Using
    End Function

    ''' <summary>
    ''' Desactiva los articulos activos cuyos impuestos violan las reglas o que
    ''' no tienen precio de venta. Devuelve cuantos fueron.
    ''' </summary>
    ''' <param name="cnExterna">Se pasa cuando el caller ya tiene la conexion
    ''' abierta; en ese caso no se cierra aqui.</param>
    Public Function DesactivarInvalidos(Optional cnExterna As NpgsqlConnection = Nothing) As Integer
        ' A connection passed in belongs to the caller and is never opened or disposed here. Only
        ' one obtained here is opened and then disposed in Finally.
        Dim cn = If(cnExterna, Conexion.ObtenerConexion())
        Dim abierta = (cnExterna Is Nothing)
        Try
            If abierta Then cn.Open()
            Dim n As Integer
            ' No company filter: the sweep covers every company. Only rows still active are
            ' touched, so running it twice changes nothing the second time.
            Using cmd As New NpgsqlCommand("
UPDATE cat_articulos a
SET activo=false, desactivado_por_impuestos=true
FROM (SELECT a2.id aid,
             i1.id i1_id, i1.tipo i1_tipo, i1.activo i1_activo, i1.empresa_id i1_emp, i1.tasa i1_tasa,
             i2.id i2_id, i2.tipo i2_tipo, i2.activo i2_activo, i2.empresa_id i2_emp, i2.tasa i2_tasa
        FROM cat_articulos a2
        LEFT JOIN cat_impuestos i1 ON i1.id = a2.impuesto_id
        LEFT JOIN cat_impuestos i2 ON i2.id = a2.impuesto2_id) x
WHERE x.aid = a.id
  AND a.activo=true AND (
      (a.objeto_impuesto = '02' AND a.impuesto_id IS NULL AND a.impuesto2_id IS NULL
       AND a.impuesto3_id IS NULL AND a.impuesto4_id IS NULL AND a.impuesto5_id IS NULL)
   OR (a.objeto_impuesto = '01' AND (a.impuesto_id IS NOT NULL OR a.impuesto2_id IS NOT NULL
       OR a.impuesto3_id IS NOT NULL OR a.impuesto4_id IS NOT NULL OR a.impuesto5_id IS NOT NULL))
   OR a.objeto_impuesto IS NULL OR a.objeto_impuesto = ''
   OR (x.i1_id IS NOT NULL AND (x.i1_tipo <> 'IVA' OR x.i1_activo=false OR x.i1_emp <> a.empresa_id))
   OR (x.i2_id IS NOT NULL AND (x.i2_tipo <> 'IEPS' OR x.i2_activo=false OR x.i2_emp <> a.empresa_id))
   OR x.i1_tasa < 0 OR x.i2_tasa < 0
   OR (NOT (" & FragmentoNoRequierePrecio("a") & ") AND NOT EXISTS (
         SELECT 1 FROM cat_articulo_precios_rango r
         WHERE r.articulo_id = a.id AND r.activo=true AND r.sucursal_id IS NULL AND r.precio > 0)))", cn)
                n = cmd.ExecuteNonQuery()
            End Using
            ' The audit entry is written only when at least one row changed.
            If n > 0 Then Bitacora.RegistrarBitacora("DESACTIVAR", "cat_articulos", "impuestos-invalidos",
                n & " articulo(s) desactivado(s) por tener los impuestos mal configurados")
            Return n
        Finally
            If abierta Then cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reactiva los articulos APAGADOS POR IMPUESTOS cuya configuracion ya quedo
    ''' bien. Devuelve cuantos fueron.
    ''' Nunca toca los desactivados a mano.
    ''' </summary>
    Public Function ReactivarCorregidos() As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return ReactivarCorregidos(cn, Nothing, Nothing)
        End Using
    End Function

    ''' <summary>
    ''' Reactiva los apagados por impuestos que YA tienen la configuracion bien:
    ''' objeto+impuestos validos de su empresa y (si su tipo de producto lo
    ''' requiere) precio de venta.
    ''' Con articuloId queda amarrado a UN articulo (y a la transaccion tx si
    ''' se pasa); sin articuloId barre a TODOS.
    ''' </summary>
    Public Function ReactivarCorregidos(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                        articuloId As Integer?) As Integer
        ' Tasas fuera de catalogo NO reactivan: el articulo queda pendiente
        ' hasta ligarle el impuesto del SAT.
        Using cmd As New NpgsqlCommand("
UPDATE cat_articulos a
SET activo=true, desactivado_por_impuestos=false
FROM (SELECT a2.id aid,
             i1.id i1_id, i1.tipo i1_tipo, i1.activo i1_activo, i1.empresa_id i1_emp, i1.tasa i1_tasa,
             i2.id i2_id, i2.tipo i2_tipo, i2.activo i2_activo, i2.empresa_id i2_emp, i2.tasa i2_tasa
        FROM cat_articulos a2
        LEFT JOIN cat_impuestos i1 ON i1.id = a2.impuesto_id
        LEFT JOIN cat_impuestos i2 ON i2.id = a2.impuesto2_id) x
WHERE x.aid = a.id
  AND a.activo=false AND a.desactivado_por_impuestos=true
  AND a.objeto_impuesto IS NOT NULL AND a.objeto_impuesto <> ''
  AND NOT (a.objeto_impuesto = '02' AND a.impuesto_id IS NULL AND a.impuesto2_id IS NULL
           AND a.impuesto3_id IS NULL AND a.impuesto4_id IS NULL AND a.impuesto5_id IS NULL)
  AND NOT (a.objeto_impuesto = '01' AND (a.impuesto_id IS NOT NULL OR a.impuesto2_id IS NOT NULL
           OR a.impuesto3_id IS NOT NULL OR a.impuesto4_id IS NOT NULL OR a.impuesto5_id IS NOT NULL))
  AND NOT (x.i1_id IS NOT NULL AND (x.i1_tipo <> 'IVA' OR x.i1_activo=false OR x.i1_emp <> a.empresa_id))
  AND NOT (x.i2_id IS NOT NULL AND (x.i2_tipo <> 'IEPS' OR x.i2_activo=false OR x.i2_emp <> a.empresa_id))
  AND COALESCE(x.i1_tasa, 0) >= 0 AND COALESCE(x.i2_tasa, 0) >= 0
  AND NOT EXISTS (SELECT 1 FROM cat_impuestos i3 WHERE i3.id IN (a.impuesto3_id, a.impuesto4_id, a.impuesto5_id) AND i3.tasa < 0)
  AND ((" & FragmentoNoRequierePrecio("a") & ") OR EXISTS (
        SELECT 1 FROM cat_articulo_precios_rango r
        WHERE r.articulo_id = a.id AND r.activo=true AND r.sucursal_id IS NULL AND r.precio > 0))" &
            If(articuloId.HasValue, " AND a.id = @art", ""), cn, tx)
            ' The filter is appended only when an id is given. Without it the update covers every
            ' company's articles.
            If articuloId.HasValue Then cmd.Parameters.AddWithValue("@art", articuloId.Value)
            Dim n = cmd.ExecuteNonQuery()
            ' With a transaction the audit entry is not written here, so a rolled-back
            ' reactivation leaves no log line from this method.
            If n > 0 AndAlso tx Is Nothing Then _
                Bitacora.RegistrarBitacora("ACTIVAR", "cat_articulos", "impuestos-corregidos",
                    n & " articulo(s) reactivado(s) tras corregirles los impuestos")
            Return n
        End Using
    End Function

    ''' <summary>
    ''' Pasada de sincronizacion de estado: corrige el objeto incoherente,
    ''' desactiva los que siguen mal y reactiva los que ya se arreglaron.
    ''' </summary>
    Public Function SincronizarEstado() As (desactivados As Integer, reactivados As Integer)
        ' Only flips 01/02 against the filled slots. An empty or NULL object is left for
        ' DesactivarInvalidos to catch.
        CorregirObjetoIncoherente()
        Dim desactivados = DesactivarInvalidos()
        ' Order matters. Fixing the object first turns contradictory 01/02 flags into valid ones,
        ' so they are not switched off for that alone. Switching off before reactivating means a
        ' reactivation in this pass only happens for an article that passes every rule.
        Dim reactivados = ReactivarCorregidos()
        Return (desactivados, reactivados)
    End Function

    ''' <summary>el SAT dice: 02 si objeto / 01 no objeto. Si el objeto quedo
    ''' contradictorio con los impuestos, GANAN los impuestos capturados.</summary>
    Public Function CorregirObjetoIncoherente() As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim n As Integer
            ' The two updates hit disjoint rows: the first leaves only 02 rows that have taxes,
            ' and the second takes only 02 rows with none. No row is flipped twice.
            Using cmd As New NpgsqlCommand("
UPDATE cat_articulos SET objeto_impuesto='02'
WHERE objeto_impuesto='01'
  AND (impuesto_id IS NOT NULL OR impuesto2_id IS NOT NULL OR impuesto3_id IS NOT NULL
       OR impuesto4_id IS NOT NULL OR impuesto5_id IS NOT NULL)", cn)
                n = cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand("
UPDATE cat_articulos SET objeto_impuesto='01'
WHERE objeto_impuesto='02'
  AND impuesto_id IS NULL AND impuesto2_id IS NULL AND impuesto3_id IS NULL
  AND impuesto4_id IS NULL AND impuesto5_id IS NULL", cn)
                n += cmd.ExecuteNonQuery()
            End Using
            ' Both updates are counted together into one audit entry.
            If n > 0 Then Bitacora.RegistrarBitacora("CORREGIR", "cat_articulos", "objeto-impuesto",
                n & " articulo(s) con objeto de impuesto incoherente con sus impuestos; se corrigio")
            Return n
        End Using
    End Function

    ''' <summary>Cuantos articulos apagados por impuestos ya estan listos para
    ''' reactivar (config valida + precio): solo lectura, sin tocar nada.
    ''' Comparte la MISMA condicion que ReactivarCorregidos: si alguna vez
    ''' divergen, el numero de la pantalla es mentira.</summary>
    Public Function ContarReactivables() As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The WHERE must stay equal, rule for rule, to ReactivarCorregidos. The screen shows
            ' this count as what the reactivate button will do.
            Using cmd As New NpgsqlCommand("
SELECT COUNT(*) FROM cat_articulos a
LEFT JOIN cat_impuestos i1 ON i1.id = a.impuesto_id
LEFT JOIN cat_impuestos i2 ON i2.id = a.impuesto2_id
WHERE a.activo = false AND a.desactivado_por_impuestos = true
  AND a.objeto_impuesto IS NOT NULL AND a.objeto_impuesto <> ''
  AND NOT (a.objeto_impuesto = '02' AND a.impuesto_id IS NULL AND a.impuesto2_id IS NULL
           AND a.impuesto3_id IS NULL AND a.impuesto4_id IS NULL AND a.impuesto5_id IS NULL)
  -- LA MISMA CONDICION QUE ReactivarCorregidos (2026-08-24). Faltaba, y el resultado
  -- era una pantalla que decia 295 por reactivar, se apretaba el boton y reactivaba
  -- CERO, sin explicar nada. Un contador que no cuenta lo que la accion va a hacer es
  -- peor que no tener contador.
  AND NOT (a.objeto_impuesto = '01' AND (a.impuesto_id IS NOT NULL OR a.impuesto2_id IS NOT NULL
           OR a.impuesto3_id IS NOT NULL OR a.impuesto4_id IS NOT NULL OR a.impuesto5_id IS NOT NULL))
  AND NOT (i1.id IS NOT NULL AND (i1.tipo <> 'IVA' OR i1.activo = false OR i1.empresa_id <> a.empresa_id))
  AND NOT (i2.id IS NOT NULL AND (i2.tipo <> 'IEPS' OR i2.activo = false OR i2.empresa_id <> a.empresa_id))
  AND COALESCE(i1.tasa, 0) >= 0 AND COALESCE(i2.tasa, 0) >= 0
  AND NOT EXISTS (SELECT 1 FROM cat_impuestos i3 WHERE i3.id IN (a.impuesto3_id, a.impuesto4_id, a.impuesto5_id) AND i3.tasa < 0)
  AND ((" & FragmentoNoRequierePrecio("a") & ") OR EXISTS (
        SELECT 1 FROM cat_articulo_precios_rango r
        WHERE r.articulo_id = a.id AND r.activo = true AND r.sucursal_id IS NULL AND r.precio > 0))", cn)
                ' COUNT(*) comes back as a 64-bit value, hence the conversion.
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reporte de los articulos (activos o no) que violan alguna regla: una
    ''' fila por problema, indicando si bloquea o no.
    ''' </summary>
    Public Function ObtenerDiagnostico() As DataTable
        Dim dt As New DataTable
        ' f is appended to every branch so that every kind of problem is filtered by the same
        ' company.
        Dim f As String = Sesion.FragmentoFiltroEmpresa("a.empresa_id", False)
        ' An article appears once per problem it has. The branches joined with IN give one row per
        ' matching slot, so a tax repeated in two slots appears twice.
        Dim sql As String = "
SELECT * FROM (
  SELECT a.id articulo_id, a.codigo, a.descripcion, COALESCE(l.descripcion,'(sin linea)') linea,
         CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END activo, 'Dice si objeto y no trae impuesto' problema, 1 bloquea,
         'objeto_impuesto=02 pero las 5 casillas vacias' detalle
  FROM cat_articulos a LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
  WHERE a.objeto_impuesto='02'
    AND a.impuesto_id IS NULL AND a.impuesto2_id IS NULL AND a.impuesto3_id IS NULL
    AND a.impuesto4_id IS NULL AND a.impuesto5_id IS NULL" & f & "
  UNION ALL
  SELECT a.id, a.codigo, a.descripcion, COALESCE(l.descripcion,'(sin linea)'), CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END,
         'Dice no objeto y si trae impuesto', 1, CONCAT('objeto_impuesto=', a.objeto_impuesto, ' con impuestos asignados')
  FROM cat_articulos a LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
  WHERE a.objeto_impuesto='01'
    AND (a.impuesto_id IS NOT NULL OR a.impuesto2_id IS NOT NULL OR a.impuesto3_id IS NOT NULL
         OR a.impuesto4_id IS NOT NULL OR a.impuesto5_id IS NOT NULL)" & f & "
  UNION ALL
  SELECT a.id, a.codigo, a.descripcion, COALESCE(l.descripcion,'(sin linea)'), CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END,
         'Sin objeto de impuesto', 1, 'falta capturar el objeto de impuesto'
  FROM cat_articulos a LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
  WHERE (a.objeto_impuesto IS NULL OR a.objeto_impuesto='')" & f & "
  UNION ALL
  SELECT a.id, a.codigo, a.descripcion, COALESCE(l.descripcion,'(sin linea)'), CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END,
         'Casilla de IVA con otro impuesto', 1, CONCAT('la casilla 1 trae ', i.codigo, ' (', i.tipo, ')')
  FROM cat_articulos a JOIN cat_impuestos i ON i.id=a.impuesto_id
  LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
  WHERE i.tipo<>'IVA'" & f & "
  UNION ALL
  SELECT a.id, a.codigo, a.descripcion, COALESCE(l.descripcion,'(sin linea)'), CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END,
         'Casilla de IEPS con otro impuesto', 1, CONCAT('la casilla 2 trae ', i.codigo, ' (', i.tipo, ')')
  FROM cat_articulos a JOIN cat_impuestos i ON i.id=a.impuesto2_id
  LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
  WHERE i.tipo<>'IEPS'" & f & "
  UNION ALL
  SELECT a.id, a.codigo, a.descripcion, COALESCE(l.descripcion,'(sin linea)'), CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END,
         'Impuesto desactivado', 1, CONCAT(i.codigo, ' esta dado de baja')
  FROM cat_articulos a JOIN cat_impuestos i
    ON i.id IN (a.impuesto_id,a.impuesto2_id,a.impuesto3_id,a.impuesto4_id,a.impuesto5_id)
  LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
  WHERE i.activo=false" & f & "
  UNION ALL
  SELECT a.id, a.codigo, a.descripcion, COALESCE(l.descripcion,'(sin linea)'), CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END,
         'Impuesto de otra empresa', 1, CONCAT(i.codigo, ' pertenece a la empresa ', i.empresa_id)
  FROM cat_articulos a JOIN cat_impuestos i
    ON i.id IN (a.impuesto_id,a.impuesto2_id,a.impuesto3_id,a.impuesto4_id,a.impuesto5_id)
  LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
  WHERE i.empresa_id<>a.empresa_id" & f & "
  UNION ALL
  SELECT a.id, a.codigo, a.descripcion, COALESCE(l.descripcion,'(sin linea)'), CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END,
         'Impuesto fuera del catalogo del SAT', 1, CONCAT(i.codigo, ' tiene tasa negativa (modelo anterior de impuesto incluido)')
  FROM cat_articulos a JOIN cat_impuestos i
    ON i.id IN (a.impuesto_id,a.impuesto2_id,a.impuesto3_id,a.impuesto4_id,a.impuesto5_id)
  LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
  WHERE i.tasa < 0" & f & "
  UNION ALL
  SELECT a.id, a.codigo, a.descripcion, COALESCE(l.descripcion,'(sin linea)'), CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END,
         'Sin precio de venta', 1, 'no tiene tramo en Precios por rango: la caja truena al cobrarlo'
  FROM cat_articulos a LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
  WHERE NOT (" & FragmentoNoRequierePrecio("a") & ")
    AND NOT EXISTS (SELECT 1 FROM cat_articulo_precios_rango r
                    WHERE r.articulo_id=a.id AND r.activo=true AND r.sucursal_id IS NULL AND r.precio>0)" & f & "
  UNION ALL
  SELECT a.id, a.codigo, a.descripcion, COALESCE(l.descripcion,'(sin linea)'), CASE WHEN a.activo=true THEN 'Si' ELSE 'No' END,
         'Sin clave del SAT (no se puede timbrar)', 0, 'falta clave_prod_serv_sat'
  FROM cat_articulos a LEFT JOIN cat_lineas_articulo l ON l.id=a.linea_id
  WHERE (a.clave_prod_serv_sat IS NULL OR a.clave_prod_serv_sat='')" & f & "
) d ORDER BY d.bloquea DESC, d.problema, d.codigo"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

End Module
