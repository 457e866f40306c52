' ======================================================================
' ASIGNAR IVA POR LINEA DE ARTICULO (POS)
' La casilla 1 de cada articulo es la de IVA. Asigna un impuesto IVA a
' todos los articulos activos de las lineas elegidas.
' ======================================================================
Imports Npgsql

''' <summary>
''' Linea id 0 is not a real line. It stands for the "(sin linea)" row here, and AsignarIvaPorLinea
''' maps it to articles with no active line.
''' </summary>
Public Module ImpuestosPorLineaPos

    ''' <summary>
    ''' Lineas con cuantos articulos tienen y cuantos no traen IVA.
    ''' Agrega una fila "(sin linea)" para los articulos sin linea.
    ''' </summary>
    Public Function ObtenerResumenPorLinea() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The line join also requires l.activo, so an article whose line is inactive falls
            ' into the linea_id 0 "(sin linea)" group too. COUNT(DISTINCT a.impuesto_id) skips
            ' NULL, so articles without IVA do not add to tasas_distintas.
            Using da As New NpgsqlDataAdapter("
SELECT COALESCE(l.id, 0)                                  AS linea_id,
       COALESCE(l.codigo, '')                             AS codigo,
       COALESCE(l.descripcion, '(sin linea)')             AS linea,
       COUNT(a.id)                                      AS articulos,
       COUNT(a.id) FILTER (WHERE a.impuesto_id IS NULL)      AS sin_iva,
       COUNT(a.id) FILTER (WHERE a.impuesto2_id IS NOT NULL) AS con_ieps,
       COUNT(DISTINCT a.impuesto_id)                    AS tasas_distintas,
       COALESCE(string_agg(DISTINCT i.nombre::text, ', ' ORDER BY i.nombre::text), '') AS iva_actual
FROM cat_articulos a
LEFT JOIN cat_lineas_articulo l ON l.id = a.linea_id AND l.activo = true
LEFT JOIN cat_impuestos i ON i.id = a.impuesto_id
WHERE a.activo = true" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & "
GROUP BY COALESCE(l.id, 0), COALESCE(l.codigo, ''), COALESCE(l.descripcion, '(sin linea)')
ORDER BY sin_iva DESC, articulos DESC", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Tasas IVA disponibles: cat_impuestos tipo IVA activos de la empresa
    ''' con tasa no negativa. Se devuelve la etiqueta ya armada con el
    ''' nombre y el codigo.
    ''' </summary>
    Public Function ObtenerImpuestosIva() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter(
                "SELECT id, CONCAT(nombre, ' (', codigo, ')') AS etiqueta " &
                "FROM cat_impuestos WHERE activo=true AND tipo='IVA' AND tasa >= 0" &
                Sesion.FragmentoFiltroEmpresa("empresa_id", False) & " ORDER BY tasa DESC, nombre", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Asigna el impuesto IVA a todos los articulos activos de las lineas
    ''' seleccionadas. Devuelve cuantos articulos cambio.
    ''' </summary>
    ''' <param name="soloSinIva">
    ''' True: solo asigna donde el articulo aun no tiene impuesto (respeta lo
    ''' ya capturado). False: reasigna todos, incluso los que ya traen IVA.
    ''' </param>
    Public Function AsignarIvaPorLinea(ByVal lineaIds As List(Of Integer), ByVal impuestoId As Integer, ByVal soloSinIva As Boolean) As Integer
        ' An empty list would leave no conditions and produce "AND ()", which is invalid SQL.
        If lineaIds Is Nothing OrElse lineaIds.Count = 0 Then
            Throw New InvalidOperationException("No se selecciono ninguna linea.")
        End If

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' Both checks run before the UPDATE, so a rejected tax leaves every article unchanged.
            ValidarImpuestoEsIva(cn, impuestoId)

            ' se asigna un impuesto sin alterar los demas impuestos de cada
            ' articulo, asi que basta verificar que sea del catalogo SAT.
            PrecioNetoPos.ExigirImpuestosSat(cn, Nothing, New Integer?() {impuestoId}, "Un articulo")

            ' A 0 in the list selects articles with linea_id NULL or with an inactive line, the same
            ' group as the "(sin linea)" summary row. It is never sent inside the IN list.
            Dim incluyeSinLinea As Boolean = lineaIds.Contains(0)
            Dim reales As List(Of Integer) = lineaIds.Where(Function(i) i <> 0).ToList()

            Dim condiciones As New List(Of String)
            If reales.Count > 0 Then
                ' The ids are Integer values, so they are written into the SQL text directly. Only
                ' the tax id is sent as a parameter.
                condiciones.Add("linea_id IN (" & String.Join(",", reales) & ")")
            End If
            If incluyeSinLinea Then
                condiciones.Add("NOT EXISTS (SELECT 1 FROM cat_lineas_articulo l WHERE l.id = cat_articulos.linea_id AND l.activo = true)")
            End If

            ' The log keeps the ids as requested, including 0 when "(sin linea)" was chosen.
            Dim idLog As String = String.Join(",", lineaIds)
            ' The parentheses around the OR group make the activo, company and soloSinIva filters
            ' apply to both branches. Without them, "... IN (...) OR linea_id IS NULL AND ..."
            ' would also update inactive articles that have no line.
            Dim sql = "UPDATE cat_articulos SET impuesto_id=@imp " &
                      "WHERE activo=true AND (" & String.Join(" OR ", condiciones) & ")" &
                      Sesion.FragmentoFiltroEmpresa("empresa_id", False) &
                      If(soloSinIva, " AND impuesto_id IS NULL", "")

            ' The UPDATE runs inside PreciosPos.ConservandoNeto, and the count of changed rows
            ' comes back through it. With soloSinIva, articles that already have a tax are not
            ' counted.
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@imp", impuestoId)
                ' La IVA se asigna de modo que el PRECIO NETO no cambie;
                ' solo cambia el precio base / margen.
                Dim actualizados = PreciosPos.ConservandoNeto(cn, Nothing,
                    Function() cmd.ExecuteNonQuery())
                Bitacora.RegistrarBitacora("ACTUALIZAR", "cat_articulos", idLog,
                    "IVA por linea: impuesto " & impuestoId & " a " & actualizados & " articulo(s)" &
                    If(soloSinIva, " (solo los que no tenian)", " (reasignacion completa)"))
                ' This is reached only after the update and the log entry have both succeeded.
                DiagnosticoImpuestosPos.SincronizarEstado()
                Return actualizados
            End Using
        End Using
    End Function

    ' Solo se asigna IVA; el impuesto debe pertenecer a la empresa activa
    ' y ser de tipo IVA, no un IEPS ni una retencion por error.
    Private Sub ValidarImpuestoEsIva(ByVal cn As NpgsqlConnection, ByVal impuestoId As Integer)
        Using cmd As New NpgsqlCommand("SELECT tipo FROM cat_impuestos WHERE id=@i" &
                                       Sesion.FragmentoFiltroEmpresa("empresa_id", False), cn)
            cmd.Parameters.AddWithValue("@i", impuestoId)
            ' No row gives Nothing. The company filter also makes another company's tax look
            ' missing here.
            Dim tipo = TryCast(cmd.ExecuteScalar(), String)
            If tipo Is Nothing Then
                Throw New InvalidOperationException("El impuesto seleccionado no existe en esta empresa.")
            End If
            ' Case-insensitive, the same rule as FilaImpuesto.EsIva.
            If Not String.Equals(tipo, "IVA", StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("El impuesto seleccionado es de tipo " & tipo &
                    ", no IVA. La casilla 1 del articulo es la de IVA.")
            End If
        End Using
    End Sub

End Module
