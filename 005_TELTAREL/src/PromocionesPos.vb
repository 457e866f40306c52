Imports Npgsql

''' <summary>
''' Acceso a datos del motor de promociones (v10.81). La evaluacion -que
''' promociones aplican a un carrito y en que dosis- NO vive aca: la hace
''' <see cref="Evaluar"/> sobre un contexto y devuelve premios calculados;
''' el motor de ventas (deuda v10.80) los convierte en renglones y nada
''' mas. Aca solo hay lectura/escritura de las definiciones y el calculo
''' de premios, para que el modal de creacion pueda previsualizar
''' "llevas N, pagas M" sin grabar nada.
''' </summary>
Public Module PromocionesPos

    ' ============================================================
    ' Lectura y CRUD de definiciones
    ' ============================================================

    ''' <summary>Promociones de la empresa con un resumen de condiciones y
    ''' premios. Si <paramref name="soloActivas"/>, solo las que estan
    ''' activas (no implica vigentes: la vigencia del calendario le toca
    ''' al evaluador).</summary>
    Public Function ObtenerPromociones(empresaId As Integer, soloActivas As Boolean) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The filter is one of two fixed fragments; the company id goes in as a parameter.
            Dim filtro = If(soloActivas, " AND p.activo=true", "")
            ' Subtracting two dates in PostgreSQL gives whole days, so dias_sin_limite is an
            ' integer. This list is sorted by prioridad then codigo, while the evaluator
            ' orders ties by id.
            Using da As New NpgsqlDataAdapter("
SELECT p.id, p.codigo, p.nombre, p.base_condicion, p.vigente_desde, p.vigente_hasta, p.vigencia_indefinida,
       p.dias_semana, p.hora_desde, p.hora_hasta, p.sucursal_id, p.lista_precio_id, p.cliente_id,
       p.prioridad, p.acumulable, p.max_aplicaciones_ticket, p.tope_usos, p.usos, p.activo,
       CASE WHEN p.vigencia_indefinida THEN 'Sin limite'
            ELSE TO_CHAR(p.vigente_desde,'DD/MM/YY') || ' a ' || TO_CHAR(p.vigente_hasta,'DD/MM/YY') END AS vigencia,
       -- Dias que lleva corriendo una promocion sin fecha de fin. 0 en las
       -- fechadas: ahi la fecha ya contesta la pregunta.
       CASE WHEN p.vigencia_indefinida AND p.activo THEN (CURRENT_DATE - p.vigente_desde) ELSE 0 END AS dias_sin_limite,
       COALESCE(s.nombre,'Todas') AS sucursal,
       (SELECT COUNT(*) FROM ven_promociones_condicion c WHERE c.promocion_id=p.id) AS condiciones,
       (SELECT COUNT(*) FROM ven_promociones_premio r WHERE r.promocion_id=p.id) AS premios
FROM ven_promociones p
LEFT JOIN sis_sucursales s ON s.id = p.sucursal_id
WHERE p.empresa_id=@e" & filtro & "
ORDER BY p.prioridad, p.codigo", cn)
                da.SelectCommand.Parameters.AddWithValue("@e", empresaId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Promociones activas sin fecha de fin que llevan al menos
    ''' <paramref name="diasAviso"/> dias corriendo, con sus <c>usos</c> y la
    ''' suma del importe regalado: no es una opinion, es un conteo. Recordarle
    ''' al dueno que esta corriendo solita -y que tan solita- es el numero
    ''' que lo puede hacer parar o decidir que la deja.
    ''' </summary>
    Public Function ObtenerAvisosVigencia(empresaId As Integer,
                                          Optional diasAviso As Integer = 90) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' regalado adds descuento_importe from every document line tagged with the
            ' promotion, with no filter on the document. A diasAviso of 0 lists every active
            ' open-ended promotion.
            Using da As New NpgsqlDataAdapter("
SELECT p.codigo, p.nombre, p.vigente_desde, (CURRENT_DATE - p.vigente_desde) AS dias,
       p.usos,
       COALESCE((SELECT SUM(d.descuento_importe) FROM ven_documentos_detalle d WHERE d.promocion_id = p.id), 0) AS regalado
FROM ven_promociones p
WHERE p.empresa_id=@e AND p.activo=true AND p.vigencia_indefinida=true
  AND (CURRENT_DATE - p.vigente_desde) >= @dias
ORDER BY (CURRENT_DATE - p.vigente_desde) DESC", cn)
                da.SelectCommand.Parameters.AddWithValue("@e", empresaId)
                da.SelectCommand.Parameters.AddWithValue("@dias", diasAviso)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Los renglones de la condicion de una promocion, con la clave
    ''' y descripcion legible del objetivo (articulo, linea o marca).</summary>
    Public Function ObtenerCondiciones(promocionId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("
SELECT c.id, c.renglon, c.alcance, c.articulo_id, c.linea_id, c.marca_id,
       c.cantidad_minima, c.importe_minimo,
       COALESCE(a.codigo, l.codigo, m.nombre, 'TODOS') AS clave,
       COALESCE(a.descripcion, l.descripcion, m.nombre, 'Cualquier articulo') AS descripcion
FROM ven_promociones_condicion c
LEFT JOIN cat_articulos a ON a.id = c.articulo_id
LEFT JOIN cat_lineas_articulo l ON l.id = c.linea_id
LEFT JOIN cat_marcas m ON m.id = c.marca_id
WHERE c.promocion_id=@p ORDER BY c.renglon", cn)
                da.SelectCommand.Parameters.AddWithValue("@p", promocionId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Los renglones de premio de una promocion, con la clave y la
    ''' descripcion del articulo premiado (vacio si el premio es "el mismo").</summary>
    Public Function ObtenerPremios(promocionId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A reward with no article shows "(el mismo)". During evaluation that resolves to
            ' the cheapest article of the first condition.
            Using da As New NpgsqlDataAdapter("
SELECT r.id, r.renglon, r.tipo_premio, r.articulo_id, r.cantidad, r.valor, r.sale_de_lo_llevado,
       COALESCE(a.codigo,'(el mismo)') AS clave,
       COALESCE(a.descripcion,'El mismo articulo que disparo la promocion') AS descripcion
FROM ven_promociones_premio r
LEFT JOIN cat_articulos a ON a.id = r.articulo_id
WHERE r.promocion_id=@p ORDER BY r.renglon", cn)
                da.SelectCommand.Parameters.AddWithValue("@p", promocionId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Alta o edicion por codigo (el alta de una promo repetida reemplaza).
    ''' El reemplazo conserva el contador de <c>usos</c>: editar una promo
    ''' no debe perder su historia. No toca condiciones ni premios: esos son
    ''' renglones que se agregan y borran aparte. Devuelve el id.
    ''' </summary>
    Public Function GuardarPromocion(empresaId As Integer, p As PromocionInfo) As Integer
        If p Is Nothing Then Throw New ArgumentNullException(NameOf(p))
        If String.IsNullOrWhiteSpace(p.Codigo) Then
            Throw New InvalidOperationException("La promocion necesita un codigo.")
        End If
        If String.IsNullOrWhiteSpace(p.Nombre) Then
            Throw New InvalidOperationException("La promocion necesita un nombre.")
        End If
        ' A missing start date means today. The end date is checked against that value.
        Dim desde = If(p.VigenteDesde, DateTime.Today).Date
        If Not p.VigenciaIndefinida AndAlso p.VigenteHasta Is Nothing Then
            Throw New InvalidOperationException("La promocion necesita fecha de fin. Si de verdad va a correr sin limite, marca ""Sin limite"" a proposito.")
        End If
        If p.VigenteHasta IsNot Nothing AndAlso p.VigenteHasta.Value.Date < desde Then
            Throw New InvalidOperationException("La vigencia termina antes de empezar.")
        End If
        ' Indefinida sin fecha de fin: se graba sin fecha de fin.
        Dim hasta As DateTime? = If(p.VigenciaIndefinida AndAlso p.VigenteHasta Is Nothing,
                                    Nothing, p.VigenteHasta)
        ' Empty means every day. Position 1 is Monday and 7 is Sunday, matching the
        ' evaluator's weekday index.
        Dim dias = If(String.IsNullOrWhiteSpace(p.DiasSemana), "1111111", p.DiasSemana.Trim())
        If dias.Length <> 7 OrElse dias.Any(Function(c) c <> "0"c AndAlso c <> "1"c) Then
            Throw New InvalidOperationException("Los dias de la semana son 7 caracteres de 0 o 1, de lunes a domingo.")
        End If
        If Not dias.Contains("1") Then
            Throw New InvalidOperationException("La promocion no aplica ningun dia de la semana.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' ON CONFLICT needs a unique constraint on (empresa_id, codigo). usos is absent
            ' from the SET list, so an edit keeps the counter. RETURNING gives the id for both
            ' an insert and an update.
            Using cmd As New NpgsqlCommand("
INSERT INTO ven_promociones (empresa_id, codigo, nombre, base_condicion, vigente_desde, vigente_hasta, vigencia_indefinida,
                             dias_semana, hora_desde, hora_hasta, sucursal_id, lista_precio_id, cliente_id,
                             prioridad, acumulable, max_aplicaciones_ticket, tope_usos, activo)
VALUES (@e,@cod,@nom,@base,@d1,@d2,@indef,@dias,@h1,@h2,@suc,@lista,@cli,@prio,@acum,@maxtk,@tope,@act)
ON CONFLICT (empresa_id, codigo) DO UPDATE
   SET nombre=EXCLUDED.nombre, base_condicion=EXCLUDED.base_condicion,
       vigente_desde=EXCLUDED.vigente_desde, vigente_hasta=EXCLUDED.vigente_hasta,
       vigencia_indefinida=EXCLUDED.vigencia_indefinida,
       dias_semana=EXCLUDED.dias_semana, hora_desde=EXCLUDED.hora_desde, hora_hasta=EXCLUDED.hora_hasta,
       sucursal_id=EXCLUDED.sucursal_id, lista_precio_id=EXCLUDED.lista_precio_id, cliente_id=EXCLUDED.cliente_id,
       prioridad=EXCLUDED.prioridad, acumulable=EXCLUDED.acumulable,
       max_aplicaciones_ticket=EXCLUDED.max_aplicaciones_ticket, tope_usos=EXCLUDED.tope_usos,
       activo=EXCLUDED.activo, updated_at=CURRENT_TIMESTAMP
RETURNING id", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@cod", p.Codigo.Trim())
                cmd.Parameters.AddWithValue("@nom", p.Nombre.Trim())
                ' Any value other than "IMPORTE" is stored as CANTIDAD.
                cmd.Parameters.AddWithValue("@base", If(p.BaseCondicion = "IMPORTE", "IMPORTE", "CANTIDAD"))
                cmd.Parameters.AddWithValue("@d1", desde)
                cmd.Parameters.AddWithValue("@d2", If(hasta.HasValue, CObj(hasta.Value.Date), DBNull.Value))
                cmd.Parameters.AddWithValue("@indef", p.VigenciaIndefinida AndAlso Not hasta.HasValue)
                cmd.Parameters.AddWithValue("@dias", dias)
                cmd.Parameters.AddWithValue("@h1", If(p.HoraDesde.HasValue, CObj(p.HoraDesde.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@h2", If(p.HoraHasta.HasValue, CObj(p.HoraHasta.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@suc", If(p.SucursalId.HasValue, CObj(p.SucursalId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@lista", If(p.ListaPrecioId.HasValue, CObj(p.ListaPrecioId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@cli", If(p.ClienteId.HasValue, CObj(p.ClienteId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@prio", p.Prioridad)
                cmd.Parameters.AddWithValue("@acum", p.Acumulable)
                ' Negatives become zero, and zero means no limit, both here and in tope_usos.
                ' A negative input therefore ends up unlimited.
                cmd.Parameters.AddWithValue("@maxtk", Math.Max(0, p.MaxAplicacionesTicket))
                cmd.Parameters.AddWithValue("@tope", Math.Max(0, p.TopeUsos))
                cmd.Parameters.AddWithValue("@act", p.Activo)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Agrega un renglon de condicion a una promocion: siguiente renglon
    ''' libre. El articulo/linea/marca que pide el alcance debe venir puesto
    ''' y debe haber alguna cantidad o importe minimo.
    ''' </summary>
    Public Sub GuardarCondicion(promocionId As Integer, c As CondicionPromocionInfo)
        If c Is Nothing Then Throw New ArgumentNullException(NameOf(c))
        Select Case c.Alcance
            Case "ARTICULO"
                If c.ArticuloId Is Nothing Then Throw New InvalidOperationException("Elige el articulo de la condicion.")
            Case "LINEA"
                If c.LineaId Is Nothing Then Throw New InvalidOperationException("Elige la familia de la condicion.")
            Case "MARCA"
                If c.MarcaId Is Nothing Then Throw New InvalidOperationException("Elige la marca de la condicion.")
            Case "TODOS"
            Case Else
                Throw New InvalidOperationException("Alcance no valido: " & c.Alcance)
        End Select
        ' Either minimum passes this check. Evaluation only reads the one that matches the
        ' promotion's base_condicion.
        If c.CantidadMinima <= 0 AndAlso c.ImporteMinimo <= 0 Then
            Throw New InvalidOperationException("La condicion necesita una cantidad minima o un importe minimo mayor a cero.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("
INSERT INTO ven_promociones_condicion (promocion_id, renglon, alcance, articulo_id, linea_id, marca_id, cantidad_minima, importe_minimo)
VALUES (@p, COALESCE((SELECT MAX(renglon)+1 FROM ven_promociones_condicion WHERE promocion_id=@p), 1), @alc, @art, @lin, @mar, @cant, @imp)", cn)
                cmd.Parameters.AddWithValue("@p", promocionId)
                cmd.Parameters.AddWithValue("@alc", c.Alcance)
                cmd.Parameters.AddWithValue("@art", If(c.ArticuloId.HasValue, CObj(c.ArticuloId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@lin", If(c.LineaId.HasValue, CObj(c.LineaId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@mar", If(c.MarcaId.HasValue, CObj(c.MarcaId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@cant", Math.Max(0D, c.CantidadMinima))
                cmd.Parameters.AddWithValue("@imp", Math.Max(0D, c.ImporteMinimo))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Agrega un renglon de premio: siguiente renglon libre. El
    ''' articulo puede venir vacio (el mismo que disparo la promocion).</summary>
    Public Sub GuardarPremio(promocionId As Integer, r As PremioPromocionInfo)
        If r Is Nothing Then Throw New ArgumentNullException(NameOf(r))
        If r.Cantidad <= 0 Then
            Throw New InvalidOperationException("La cantidad del premio debe ser mayor a cero.")
        End If
        ' A percentage must be above 0 and at most 100. The value of a GRATIS reward is stored
        ' but the evaluation never reads it.
        If r.TipoPremio = "PORCENTAJE" AndAlso (r.Valor <= 0 OrElse r.Valor > 100) Then
            Throw New InvalidOperationException("El porcentaje de descuento debe estar entre 0 y 100.")
        End If
        If r.TipoPremio = "PRECIO_FIJO" AndAlso r.Valor < 0 Then
            Throw New InvalidOperationException("El precio fijo no puede ser negativo.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("
INSERT INTO ven_promociones_premio (promocion_id, renglon, tipo_premio, articulo_id, cantidad, valor, sale_de_lo_llevado)
VALUES (@p, COALESCE((SELECT MAX(renglon)+1 FROM ven_promociones_premio WHERE promocion_id=@p), 1), @tipo, @art, @cant, @val, @sale)", cn)
                cmd.Parameters.AddWithValue("@p", promocionId)
                cmd.Parameters.AddWithValue("@tipo", r.TipoPremio)
                cmd.Parameters.AddWithValue("@art", If(r.ArticuloId.HasValue, CObj(r.ArticuloId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@cant", r.Cantidad)
                cmd.Parameters.AddWithValue("@val", r.Valor)
                cmd.Parameters.AddWithValue("@sale", r.SaleDeLoLlevado)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' El atajo del comerciante: el caso que mas repite es "NxM" -lleva
    ''' dos, paga uno. Con un solo articulo armar eso en condiciones y
    ''' premios, a mano, es la razon n.1 para no usar promociones. Aca se
    ''' pide lo que el humano piensa y se traduce para el motor: NxM =
    ''' condicion de N unidades del articulo + premio de (N-M) unidades
    ''' gratis que salen de lo llevado. Crea la cabecera y despues los dos
    ''' renglones en una sola transaccion.
    ''' </summary>
    Public Function CrearNxM(empresaId As Integer, p As PromocionInfo,
                             articuloId As Integer, lleva As Decimal, paga As Decimal) As Integer
        If lleva <= 0 Then
            Throw New InvalidOperationException("El ""lleva"" debe ser mayor a cero.")
        End If
        If paga < 0 Then
            Throw New InvalidOperationException("El ""paga"" no puede ser negativo.")
        End If
        ' For example, 2x2 is rejected because nothing would be free. 3x2 passes and gives 1
        ' free unit.
        If paga >= lleva Then
            Throw New InvalidOperationException("En un " & lleva.ToString("0.##") & "x" & paga.ToString("0.##") &
                " no se regala nada. El ""paga"" tiene que ser menor que el ""lleva"".")
        End If
        ' Cabecera primero (su validacion -codigo, nombre, fechas- va
        ' dentro de GuardarPromocion); despues los renglones, atomicos.
        Dim promoId = GuardarPromocion(empresaId, p)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Si la promocion ya existia, se rehace: el NxM que
                ' reemplaza al anterior vuelve a tener EXACTAMENTE los dos
                ' renglones correctos -y solo esos.
                For Each sql As String In {"DELETE FROM ven_promociones_condicion WHERE promocion_id=@p",
                                 "DELETE FROM ven_promociones_premio WHERE promocion_id=@p"}
                    Using cmd As New NpgsqlCommand(sql, cn)
                        ' The deletes and the two inserts share tx, so they commit together or
                        ' not at all.
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@p", promoId)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                Using cmd As New NpgsqlCommand("
INSERT INTO ven_promociones_condicion (promocion_id, renglon, alcance, articulo_id, cantidad_minima)
VALUES (@p, 1, 'ARTICULO', @a, @n)", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@p", promoId)
                    cmd.Parameters.AddWithValue("@a", articuloId)
                    cmd.Parameters.AddWithValue("@n", lleva)
                    cmd.ExecuteNonQuery()
                End Using
                Using cmd As New NpgsqlCommand("
INSERT INTO ven_promociones_premio (promocion_id, renglon, tipo_premio, articulo_id, cantidad, sale_de_lo_llevado)
VALUES (@p, 1, 'GRATIS', NULL, @gratis, true)", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@p", promoId)
                    ' For example, a 3x2 stores 1 free unit and a 2x1 stores 1. A paga of 0
                    ' makes every unit carried free.
                    cmd.Parameters.AddWithValue("@gratis", lleva - paga)
                    cmd.ExecuteNonQuery()
                End Using
                ' Leaving the Using block without Commit rolls the transaction back.
                tx.Commit()
            End Using
        End Using
        Return promoId
    End Function

    Public Sub EliminarCondicion(id As Long)
        Ejecutar("DELETE FROM ven_promociones_condicion WHERE id=@i", id)
    End Sub
    Public Sub EliminarPremio(id As Long)
        Ejecutar("DELETE FROM ven_promociones_premio WHERE id=@i", id)
    End Sub

    Private Sub Ejecutar(sql As String, id As Long)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@i", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ============================================================
    ' Evaluacion: que premios dispara un carrito
    ' ============================================================

    ''' <summary>
    ''' Dado el contexto de la venta y las lineas del carrito, devuelve los
    ''' premios calculados -que el motor de ventas convierte en renglones-
    ''' junto con la promocion que los causo. Las promociones vigentes se
    ''' aplican en orden de prioridad. No graba nada. Devuelve una lista
    ''' vacia -no Nothing- si el contexto o las lineas son Nothing, si no
    ''' hay lineas que califiquen o si nada aplica.
    ''' </summary>
    Public Function Evaluar(empresaId As Integer, contexto As ContextoPromocionDTO,
                            lineas As List(Of LineaCarritoPromoDTO)) As List(Of PremioCalculadoDTO)
        Dim resultado As New List(Of PremioCalculadoDTO)()
        If contexto Is Nothing OrElse lineas Is Nothing Then Return resultado
        ' Lines that are promotion rewards, and lines with zero or negative quantity, are left
        ' out. Rewards from an earlier calculation therefore never qualify for a new one.
        Dim origenes = lineas.Where(Function(l) Not l.EsPromocion AndAlso l.Cantidad > 0D).ToList()
        If origenes.Count = 0 Then Return resultado
        ' Momento lets the calculation run for a moment other than now. Date, weekday and hour
        ' all come from it.
        Dim momento As DateTime = If(contexto.Momento.HasValue, contexto.Momento.Value, DateTime.Now)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim carrito = CargarArticulosCarrito(cn, origenes)
            If carrito.Count = 0 Then Return resultado
            For Each promo In CargarPromocionesVigentes(cn, empresaId, contexto, momento)
                AplicarPromocion(cn, contexto, promo, carrito, resultado)
            Next
        End Using
        Return resultado
    End Function

    ''' <summary>El carrito agrupado por articulo: cantidad disponible y en
    ''' carrito, el precio mas barato entre sus lineas, y la linea y marca
    ''' del articulo para poder calificar.</summary>
    Private Function CargarArticulosCarrito(cn As NpgsqlConnection,
                                            base As List(Of LineaCarritoPromoDTO)) As Dictionary(Of Integer, ArticuloCarrito)
        Dim arts As New Dictionary(Of Integer, ArticuloCarrito)()
        For Each l In base
            Dim a As ArticuloCarrito = Nothing
            If Not arts.TryGetValue(l.ArticuloId, a) Then
                ' The price starts at the first line's price and only goes down, so identical
                ' articles at different prices are valued at the cheapest.
                a = New ArticuloCarrito With {.ArticuloId = l.ArticuloId, .Precio = l.PrecioUnitario}
                arts(l.ArticuloId) = a
            End If
            ' Both counters start at the full quantity of the article across all its lines.
            ' Conditions spend Disponible and rewards spend EnCarrito, independently of each
            ' other.
            a.Disponible += l.Cantidad
            a.EnCarrito += l.Cantidad
            If l.PrecioUnitario < a.Precio Then a.Precio = l.PrecioUnitario
        Next
        ' Linea y marca para poder calificar las condiciones por linea/marca.
        Using cmd As New NpgsqlCommand("SELECT id, linea_id, marca_id FROM cat_articulos WHERE id = ANY(@ids)", cn)
            ' The ids go in as an integer array parameter, so one query covers the whole cart.
            cmd.Parameters.AddWithValue("@ids", arts.Keys.ToArray())
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim a = arts(rd.GetInt32(0))
                    a.LineaId = If(rd.IsDBNull(1), New Integer?(), rd.GetInt32(1))
                    a.MarcaId = If(rd.IsDBNull(2), New Integer?(), rd.GetInt32(2))
                End While
            End Using
        End Using
        Return arts
    End Function

    ''' <summary>Las promociones definidas, activas y vigentes hoy (dia de la
    ''' semana, horario, sucursal, lista, cliente y tope de usos), con sus
    ''' renglones de condicion y premio, por prioridad y codigo.</summary>
    Private Function CargarPromocionesVigentes(cn As NpgsqlConnection, empresaId As Integer,
                                               contexto As ContextoPromocionDTO,
                                               momento As DateTime) As List(Of PromoCargada)
        Dim lista As New List(Of PromoCargada)()
        ' Dia de la semana 1=lunes..7=domingo, coherente con 'dias_semana'.
        Dim diaSemana As Integer = (CInt(momento.DayOfWeek) + 6) Mod 7 + 1
        Using cmd As New NpgsqlCommand("
SELECT id, codigo, nombre, base_condicion, prioridad, acumulable, max_aplicaciones_ticket, tope_usos, usos
FROM ven_promociones
WHERE empresa_id=@e AND activo=true
  AND (vigente_desde IS NULL OR vigente_desde <= @fecha)
  AND (vigente_hasta IS NULL OR vigente_hasta >= @fecha)
  AND SUBSTRING(dias_semana FROM @dia FOR 1) = '1'
  AND (hora_desde IS NULL OR hora_desde <= @hora)
  AND (hora_hasta IS NULL OR hora_hasta >= @hora)
  AND (sucursal_id IS NULL OR sucursal_id = @suc)
  AND (lista_precio_id IS NULL OR lista_precio_id = @lista)
  AND (cliente_id IS NULL OR cliente_id = @cli)
  AND (tope_usos = 0 OR usos < tope_usos)
ORDER BY prioridad, id", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@fecha", momento.Date)
            cmd.Parameters.AddWithValue("@dia", diaSemana)
            ' Both hour bounds are inclusive. A NULL bound leaves that side open.
            cmd.Parameters.AddWithValue("@hora", momento.TimeOfDay)
            cmd.Parameters.AddWithValue("@suc", contexto.SucursalId)
            cmd.Parameters.AddWithValue("@lista", contexto.ListaPrecioId)
            ' With no client, "cliente_id = NULL" is never true in SQL. Only promotions
            ' without a client restriction pass.
            cmd.Parameters.AddWithValue("@cli", If(contexto.ClienteId.HasValue, CObj(contexto.ClienteId.Value), DBNull.Value))
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    lista.Add(New PromoCargada With {.Cabeza = New PromocionInfo With {
                        .Id = rd.GetInt32(0), .Codigo = rd.GetString(1), .Nombre = rd.GetString(2),
                        .BaseCondicion = rd.GetString(3), .Prioridad = rd.GetInt32(4),
                        .Acumulable = rd.GetBoolean(5), .MaxAplicacionesTicket = rd.GetInt32(6), .TopeUsos = rd.GetInt32(7)}})
                End While
            End Using
        End Using
        For Each p In lista
            Using cmd As New NpgsqlCommand("SELECT id, renglon, alcance, articulo_id, linea_id, marca_id, cantidad_minima, importe_minimo FROM ven_promociones_condicion WHERE promocion_id=@p ORDER BY renglon", cn)
                cmd.Parameters.AddWithValue("@p", p.Cabeza.Id)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        p.Condiciones.Add(New CondicionPromocionInfo With {
                            .Id = rd.GetInt64(0), .Renglon = rd.GetInt32(1), .Alcance = rd.GetString(2),
                            .ArticuloId = If(rd.IsDBNull(3), New Integer?(), rd.GetInt32(3)),
                            .LineaId = If(rd.IsDBNull(4), New Integer?(), rd.GetInt32(4)),
                            .MarcaId = If(rd.IsDBNull(5), New Integer?(), rd.GetInt32(5)),
                            .CantidadMinima = rd.GetDecimal(6), .ImporteMinimo = rd.GetDecimal(7)})
                    End While
                End Using
            End Using
            Using cmd As New NpgsqlCommand("SELECT id, renglon, tipo_premio, articulo_id, cantidad, valor, sale_de_lo_llevado FROM ven_promociones_premio WHERE promocion_id=@p ORDER BY renglon", cn)
                cmd.Parameters.AddWithValue("@p", p.Cabeza.Id)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        p.Premios.Add(New PremioPromocionInfo With {
                            .Id = rd.GetInt64(0), .Renglon = rd.GetInt32(1), .TipoPremio = rd.GetString(2),
                            .ArticuloId = If(rd.IsDBNull(3), New Integer?(), rd.GetInt32(3)),
                            .Cantidad = rd.GetDecimal(4), .Valor = rd.GetDecimal(5), .SaleDeLoLlevado = rd.GetBoolean(6)})
                    End While
                End Using
            End Using
        Next
        ' Promotions missing conditions or rewards are dropped. This keeps AplicarPromocion
        ' from working with an empty condition list and an empty matches(0).
        Return lista.Where(Function(p) p.Condiciones.Count > 0 AndAlso p.Premios.Count > 0).ToList()
    End Function

    ''' <summary>Una promocion con todos sus renglones ya cargados.</summary>
    Private Class PromoCargada
        Public Property Cabeza As PromocionInfo
        Public Property Condiciones As New List(Of CondicionPromocionInfo)()
        Public Property Premios As New List(Of PremioPromocionInfo)()
    End Class

    ''' <summary>El estado de un articulo en el carrito mientras se evalua:
    ''' <see cref="Disponible"/> baja a medida que las condiciones de las
    ''' promociones no acumulables lo consumen; <see cref="EnCarrito"/> baja
    ''' a medida que los premios que salen de lo llevado lo toman.</summary>
    Private Class ArticuloCarrito
        Public Property ArticuloId As Integer
        Public Property LineaId As Integer?
        Public Property MarcaId As Integer?
        Public Property Precio As Decimal
        Public Property Disponible As Decimal
        Public Property EnCarrito As Decimal
    End Class

    ''' <summary>Calcula cuantas veces califica la promocion sobre el carrito
    ''' (progresivo, con el tope por ticket), consume lo disponible si no es
    ''' acumulable y agrega a <paramref name="resultado"/> los premios
    ''' calculados.</summary>
    Private Sub AplicarPromocion(cn As NpgsqlConnection, contexto As ContextoPromocionDTO,
                                 promo As PromoCargada, carrito As Dictionary(Of Integer, ArticuloCarrito),
                                 resultado As List(Of PremioCalculadoDTO))
        ' Cuantas veces califica de tope: progresivo, el minimo de las
        ' aplicaciones posibles por cada condicion.
        Dim vueltas As Integer = Integer.MaxValue
        Dim matches As New List(Of List(Of ArticuloCarrito))()
        For Each c In promo.Condiciones
            Dim ok = carrito.Values.Where(Function(a) Califica(c, a)).ToList()
            ' One condition with no matching article in the cart cancels the whole promotion.
            ' Every condition has to be met.
            If ok.Count = 0 Then Return
            ' matches(i) lines up with promo.Condiciones(i) because both advance in the same
            ' loop and any early Return abandons the promotion. The consumption loop below
            ' relies on that index pairing.
            matches.Add(ok)
            Dim hasta As Integer
            If promo.Cabeza.BaseCondicion = "IMPORTE" Then
                If c.ImporteMinimo <= 0 Then Return
                ' Amount base: the value of what is still available, using the cheapest price
                ' seen for each article, divided by the minimum and floored. For example, 250
                ' of value against a minimum of 100 gives 2 applications.
                hasta = CInt(Math.Floor(ok.Sum(Function(a) a.Disponible * a.Precio) / c.ImporteMinimo))
            Else
                If c.CantidadMinima <= 0 Then Return
                ' Quantity base: available units divided by the minimum and floored. For
                ' example, 5 units against a minimum of 2 gives 2 applications. Only the
                ' minimum that matches base_condicion is read here; a zero in that one ends
                ' the promotion without a reward.
                hasta = CInt(Math.Floor(ok.Sum(Function(a) a.Disponible) / c.CantidadMinima))
            End If
            ' The tightest condition sets the count. With 2 for one condition and 1 for
            ' another, the promotion applies once.
            vueltas = Math.Min(vueltas, hasta)
            If vueltas <= 0 Then Return
        Next
        ' A MaxAplicacionesTicket of zero means no per-ticket limit. GuardarPromocion turns
        ' negative values into zero, so they also mean no limit.
        If promo.Cabeza.MaxAplicacionesTicket > 0 Then
            vueltas = Math.Min(vueltas, promo.Cabeza.MaxAplicacionesTicket)
        End If
        If vueltas <= 0 Then Return
        ' No acumulable: consume del carrito lo indispensable para el
        ' beneficio, asi las promociones que siguen no lo vuelven a usar.
        If Not promo.Cabeza.Acumulable Then
            For i = 0 To promo.Condiciones.Count - 1
                Dim c = promo.Condiciones(i)
                ' For a quantity condition it takes minimum times applications. For example, a
                ' minimum of 2 applied 2 times removes 4 units, taken from the matched
                ' articles in the order they appear.
                Dim esImporte As Boolean = promo.Cabeza.BaseCondicion = "IMPORTE"
                Dim aLiquidar As Decimal = If(esImporte, c.ImporteMinimo * vueltas, c.CantidadMinima * vueltas)
                For Each a In matches(i)
                    If aLiquidar <= 0D Then Exit For
                    Dim toma As Decimal
                    If esImporte Then
                        toma = If(a.Precio > 0D, Math.Min(a.Disponible, aLiquidar / a.Precio), 0D)
                    Else
                        toma = Math.Min(aLiquidar, a.Disponible)
                    End If
                    a.Disponible -= toma
                    aLiquidar -= If(esImporte, toma * a.Precio, toma)
                Next
            Next
        End If
        ' El premio cae sobre el articulo del renglon de premio o, si viene
        ' vacio, sobre el mas barato de la primera condicion, con el numero
        ' de veces calculado.
        For Each rp In promo.Premios
            Dim objetivo As ArticuloCarrito = Nothing
            Dim premioId As Integer
            If rp.ArticuloId IsNot Nothing Then
                carrito.TryGetValue(rp.ArticuloId.Value, objetivo)
            Else
                ' An empty reward article means the cheapest article matched by the first
                ' condition. matches(0) always has at least one entry, because an empty match
                ' already returned.
                objetivo = matches(0).OrderBy(Function(a) a.Precio).FirstOrDefault()
            End If
            ' A fixed reward article that is not in the cart is still given, by its id. Id 0
            ' means there is nothing to give, and that reward row is skipped.
            premioId = If(objetivo Is Nothing, rp.ArticuloId.GetValueOrDefault(), objetivo.ArticuloId)
            If premioId = 0 Then Continue For
            ' For example, a reward of 1 unit applied 2 times gives 2 units.
            Dim cantidad = rp.Cantidad * vueltas
            Dim tomadoDelCarrito As Decimal = 0D
            ' A reward taken from what the customer already carries is limited to the units
            ' still in the cart. EnCarrito goes down so a later reward cannot give away the
            ' same units again. For example, a 3x2 applied twice on 6 units gives 2 free and
            ' leaves EnCarrito at 4.
            If rp.SaleDeLoLlevado Then
                If objetivo Is Nothing Then Continue For
                cantidad = Math.Min(cantidad, objetivo.EnCarrito)
                If cantidad <= 0D Then Continue For
                tomadoDelCarrito = cantidad
            End If
            Dim dato = DatosArticuloPremio(cn, premioId)
            If dato Is Nothing Then Continue For
            Dim precio As Decimal
            Try
                ' A price lookup that throws drops only this reward row. The other rows and
                ' promotions keep being evaluated.
                precio = PreciosPos.ObtenerPrecio(premioId, contexto.SucursalId, contexto.ListaPrecioId, cantidad, cn)
            Catch
                Continue For
            End Try
            If tomadoDelCarrito > 0D Then objetivo.EnCarrito -= tomadoDelCarrito
            ' All amounts are rounded to 4 decimals. The selling engine receives the discount
            ' as an amount, not as a rate.
            Dim bruto As Decimal = Math.Round(cantidad * precio, 4)
            Dim descImporte As Decimal
            Select Case rp.TipoPremio
                ' For example, 2 units at 50 gives a gross of 100. A 15 percent reward takes
                ' 15 off.
                Case "PORCENTAJE" : descImporte = Math.Round(bruto * rp.Valor / 100D, 4)
                ' A fixed price gives a discount of gross minus units times that price. For
                ' example, 100 - 2*30 = 40. When the fixed price is above the list price, the
                ' floor at zero keeps it from becoming a surcharge.
                Case "PRECIO_FIJO" : descImporte = Math.Max(0D, Math.Round(bruto - cantidad * rp.Valor, 4))
                ' GRATIS, and any type not listed, discounts the whole gross amount.
                Case Else : descImporte = bruto
            End Select
            resultado.Add(New PremioCalculadoDTO With {
                .PromocionId = promo.Cabeza.Id, .PromocionCodigo = promo.Cabeza.Codigo,
                .PromocionNombre = promo.Cabeza.Nombre,
                .ArticuloId = premioId, .Codigo = dato.Item1, .Descripcion = dato.Item2,
                .Cantidad = cantidad, .UnidadId = Nothing, .PrecioUnitario = precio,
                .DescuentoImporte = descImporte,
                .CostoPromedio = AutorizacionCambiosPrecioPos.CostoVisible(dato.Item3),
                .TomadoDelCarrito = tomadoDelCarrito})
        Next
    End Sub

    ''' <summary>Una condicion califica un articulo del carrito si su
    ''' alcance lo cubre (todos, su linea, su marca o el articulo mismo).</summary>
    Private Function Califica(c As CondicionPromocionInfo, a As ArticuloCarrito) As Boolean
        ' An alcance not listed never qualifies an article.
        Select Case c.Alcance
            Case "ARTICULO" : Return c.ArticuloId IsNot Nothing AndAlso a.ArticuloId = c.ArticuloId.Value
            Case "LINEA" : Return c.LineaId IsNot Nothing AndAlso a.LineaId IsNot Nothing AndAlso a.LineaId.Value = c.LineaId.Value
            Case "MARCA" : Return c.MarcaId IsNot Nothing AndAlso a.MarcaId IsNot Nothing AndAlso a.MarcaId.Value = c.MarcaId.Value
            Case "TODOS" : Return True
        End Select
        Return False
    End Function

    ''' <summary>El codigo, la descripcion y el costo promedio del articulo de
    ''' un renglon de premio (Nothing si no existe o no esta activo).</summary>
    Private Function DatosArticuloPremio(cn As NpgsqlConnection, articuloId As Integer) As Tuple(Of String, String, Decimal)
        Using cmd As New NpgsqlCommand("SELECT codigo, descripcion, COALESCE(costo_promedio,0) FROM cat_articulos WHERE id=@a AND activo=true", cn)
            cmd.Parameters.AddWithValue("@a", articuloId)
            Using rd = cmd.ExecuteReader()
                ' An article that is missing or inactive returns Nothing, and AplicarPromocion
                ' then skips that reward row.
                If Not rd.Read() Then Return Nothing
                Return Tuple.Create(rd.GetString(0), rd.GetString(1), rd.GetDecimal(2))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' El contador de usos al confirmar la venta (el motor llama esto
    ''' cuando graba el documento, v10.80). El candado de fila que toma el
    ''' UPDATE serializa las transacciones que compiten por el ultimo uso
    ''' antes del tope: la segunda lee el contador ya incrementado y choca
    ''' contra la condicion; las dos no pueden pasar.
    ''' </summary>
    Public Sub RegistrarUsos(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                             promocionIds As IEnumerable(Of Integer))
        If promocionIds Is Nothing Then Return
        ' Distinct means one sale counts each promotion once, even when it produced several
        ' reward rows. Repeated ids would otherwise spend the limit faster.
        Dim ids As Integer() = promocionIds.Distinct().ToArray()
        If ids.Length = 0 Then Return
        For Each id In ids
            Using cmd As New NpgsqlCommand("UPDATE ven_promociones SET usos = usos + 1, updated_at = CURRENT_TIMESTAMP WHERE id = @id AND (tope_usos = 0 OR usos < tope_usos)", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@id", id)
                ' Zero rows means the id does not exist or its limit was already reached. The
                ' caller owns cn and tx and has to roll back when this exception arrives.
                If cmd.ExecuteNonQuery() <> 1 Then
                    Throw New InvalidOperationException("La promocion #" & id & " ya alcanzo su tope de usos: vuelve a cobrar para que el ticket se recalcule sin ella.")
                End If
            End Using
        Next
    End Sub

End Module
