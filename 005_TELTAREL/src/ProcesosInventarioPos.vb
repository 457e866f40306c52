Imports Npgsql

Public Module ProcesosInventarioPos

    ''' <summary>Resumen de cuanto esta el kardex distinto de la existencia (lo que la importacion dejo como diferencia de saldo inicial).</summary>
    Public Class SaldoInicialResumenDTO
        Public Property Renglones As Integer
        Public Property Articulos As Integer
        Public Property CantidadTotal As Decimal
        Public Property ValorTotal As Decimal
    End Class

    ''' <summary>
    ''' Kardex balance per article and warehouse is entries minus everything else, since any
    ''' naturaleza other than ENTRADA subtracts. A stock row with no movements counts its whole
    ''' existencia as difference. Only rows in cat_existencias_articulo are compared, and zero
    ''' differences are dropped. Cost falls back from costo_promedio (when null or zero) to
    ''' costo_ultimo, then 0.
    ''' </summary>
    Private ReadOnly SqlDiferencias As String = "
WITH k AS (
    SELECT articulo_id, almacen_id,
           SUM(CASE WHEN naturaleza='ENTRADA' THEN cantidad ELSE -cantidad END) AS saldo
    FROM inv_movimientos_inventario GROUP BY articulo_id, almacen_id
), d AS (
    SELECT e.articulo_id, e.almacen_id,
           e.existencia - COALESCE(k.saldo,0) AS diferencia,
           e.existencia AS existencia,
           COALESCE(NULLIF(a.costo_promedio,0), a.costo_ultimo, 0) AS costo
    FROM cat_existencias_articulo e
    JOIN cat_articulos a ON a.id = e.articulo_id
    LEFT JOIN k ON k.articulo_id = e.articulo_id AND k.almacen_id = e.almacen_id
    WHERE e.existencia - COALESCE(k.saldo,0) <> 0
)"

    ''' <summary>
    ''' La vista previa por familia (la tabla cat_lineas_articulo), por si el encargado quiere ver
    ''' que vas a reclasificar: cuantos articulos tiene, cuantos no tienen IVA y cuantos cambiarian
    ''' de IVA o de IEPS al asignarles el de su familia.
    ''' </summary>
    Public Function ObtenerVistaPreviaImpuestosPorFamilia() As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' LEFT JOIN keeps families with no articles, showing 0. These counts skip the FISCAL
            ' and negative-rate exclusions and soloSinImpuesto used by
            ' ActualizarImpuestosSegunFamilia, and only active families are listed here.
            Using da As New NpgsqlDataAdapter("
SELECT l.id                                        AS linea_id,
       l.codigo                                    AS codigo,
       l.descripcion                               AS familia,
       COALESCE(i1.nombre, '(sin configurar)')       AS iva_familia,
       COALESCE(i2.nombre, '-')                      AS ieps_familia,
       COUNT(a.id)                                 AS articulos,
       COUNT(a.id) FILTER (WHERE a.impuesto_id IS NULL)  AS sin_iva,
       COUNT(a.id) FILTER (WHERE l.impuesto_id IS NOT NULL AND a.impuesto_id IS DISTINCT FROM l.impuesto_id)   AS cambiarian_iva,
       COUNT(a.id) FILTER (WHERE l.impuesto2_id IS NOT NULL AND a.impuesto2_id IS DISTINCT FROM l.impuesto2_id) AS cambiarian_ieps
FROM cat_lineas_articulo l
LEFT JOIN cat_articulos a ON a.linea_id = l.id
LEFT JOIN cat_impuestos i1 ON i1.id = l.impuesto_id
LEFT JOIN cat_impuestos i2 ON i2.id = l.impuesto2_id
WHERE l.activo = true" & Sesion.FragmentoFiltroEmpresa("l.empresa_id", False) & "
GROUP BY l.id, l.codigo, l.descripcion, i1.nombre, i2.nombre
ORDER BY cambiarian_iva DESC, articulos DESC", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' "Deja mi neto y actualiza mis impuestos por familia": le asigna a los articulos el IVA y el
    ''' IEPS de su familia (la tabla cat_lineas_articulo) conservando el precio neto. Con
    ''' soloSinImpuesto solo rellena, no pisa un impuesto que el articulo ya tenga.
    ''' </summary>
    ''' <returns>Los articulos que cambiaron, y el estado del diagnostico de impuestos.</returns>
    Public Function ActualizarImpuestosSegunFamilia(soloSinImpuesto As Boolean, Optional todasLasEmpresas As Boolean = False) As (Iva As Integer, Ieps As Integer, Aplazados As Integer, Conflicto As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim fa = If(todasLasEmpresas, "", Sesion.FragmentoFiltroEmpresa("a.empresa_id", False))
            ' Primero las familias a columnas SAT, para no cambiar ningun precio al mover el
            ' impuesto (un articulo de "libredeimpuesto" a "exento" no debe quedarse sin precio).
            PrecioNetoPos.PasarFamiliasASat(cn,
                If(todasLasEmpresas, "", Sesion.FragmentoFiltroEmpresa("l.empresa_id", False)))

            Dim nIva As Integer
            ' IS DISTINCT FROM treats a NULL article tax as different, so empty articles are
            ' filled too. Families coded FISCAL and taxes with negative rate are never assigned.
            Using cmdIva As New NpgsqlCommand("
UPDATE cat_articulos a
SET impuesto_id = l.impuesto_id
FROM cat_lineas_articulo l
WHERE l.id = a.linea_id
  AND l.impuesto_id IS NOT NULL
  AND a.impuesto_id IS DISTINCT FROM l.impuesto_id
  AND COALESCE(l.codigo,'') <> 'FISCAL'
  AND NOT EXISTS (SELECT 1 FROM cat_impuestos fi WHERE fi.id = l.impuesto_id AND fi.tasa < 0)" & fa &
                    If(soloSinImpuesto, " AND a.impuesto_id IS NULL", ""), cn)
                ' nIva is whatever ConservandoNeto returns for this update.
                nIva = PreciosPos.ConservandoNeto(cn, Nothing, Function() cmdIva.ExecuteNonQuery())
            End Using
            Dim nIeps As Integer
            Using cmdIeps As New NpgsqlCommand("
UPDATE cat_articulos a
SET impuesto2_id = l.impuesto2_id
FROM cat_lineas_articulo l
WHERE l.id = a.linea_id
  AND l.impuesto2_id IS NOT NULL
  AND a.impuesto2_id IS DISTINCT FROM l.impuesto2_id
  AND COALESCE(l.codigo,'') <> 'FISCAL'
  AND NOT EXISTS (SELECT 1 FROM cat_impuestos fi WHERE fi.id = l.impuesto2_id AND fi.tasa < 0)" & fa &
                    If(soloSinImpuesto, " AND a.impuesto2_id IS NULL", ""), cn)
                nIeps = PreciosPos.ConservandoNeto(cn, Nothing, Function() cmdIeps.ExecuteNonQuery())
            End Using
            ' Objeto de impuesto: solo los que no tienen uno. No se reasigna a toda la familia.
            Dim nOb As Integer
            ' Runs after the IVA and IEPS updates so newly assigned taxes yield '02'. Any of the
            ' five tax slots set gives '02', none gives '01'.
            Using cmdObjeto As New NpgsqlCommand("
UPDATE cat_articulos a
SET objeto_impuesto = CASE
        WHEN a.impuesto_id IS NOT NULL OR a.impuesto2_id IS NOT NULL OR a.impuesto3_id IS NOT NULL
          OR a.impuesto4_id IS NOT NULL OR a.impuesto5_id IS NOT NULL THEN '02'
        ELSE '01'
    END
WHERE COALESCE(a.objeto_impuesto, '') = ''" & fa, cn)
                nOb = cmdObjeto.ExecuteNonQuery()
            End Using

            ' The log is written only when something changed. nOb is logged but not returned.
            If nIva > 0 OrElse nIeps > 0 OrElse nOb > 0 Then
                Bitacora.RegistrarBitacora("ACTUALIZAR", "cat_articulos", "impuestos-por-familia",
                    "Impuestos segun familia: " & nIva & " IVA, " & nIeps & " IEPS, " & nOb &
                    " objeto de impuesto" & If(soloSinImpuesto, " (solo los que no tenian)", " (reasignacion completa)"))
            End If

            ' Estado del diagnostico de impuestos tras la reclasificacion.
            Dim estado = DiagnosticoImpuestosPos.SincronizarEstado()
            ' Aplazados and Conflicto come from the diagnostic state, not from this update.
            Return (nIva, nIeps, estado.Item1, estado.Item2)
        End Using
    End Function

    Public Function ObtenerVistaPreviaSaldoInicial() As SaldoInicialResumenDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A plain aggregate returns one row even with no differences, and COALESCE turns the
            ' empty sums into 0.
            Using cmd As New NpgsqlCommand(SqlDiferencias & "
SELECT COUNT(*), COUNT(DISTINCT articulo_id), COALESCE(SUM(ABS(diferencia)),0),
       COALESCE(SUM(ABS(diferencia) * costo),0)
FROM d", cn)
                Using dr = cmd.ExecuteReader
                    If Not dr.Read Then Return New SaldoInicialResumenDTO
                    Return New SaldoInicialResumenDTO With {
                        .Renglones = dr.GetInt32(0),
                        .Articulos = dr.GetInt32(1),
                        .CantidadTotal = dr.GetDecimal(2),
                        .ValorTotal = dr.GetDecimal(3)}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' "Deja mi Kardex como mi existencia": genera, por cada articulo/almacen donde el kardex
    ''' no suma lo que la existencia, UN movimiento de saldo inicial que lo ajusta (una entrada si
    ''' a la existencia le sobra mercancia, una salida si le falta), todo en una transaccion.
    ''' </summary>
    Public Function SembrarSaldoInicial(usuarioId As Integer) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' If anything throws before Commit, disposing the transaction rolls it back and no
            ' movement is posted.
            Using tx = cn.BeginTransaction
                Dim n As Integer
                Using cmd As New NpgsqlCommand(SqlDiferencias & "
INSERT INTO inv_movimientos_inventario
    (tipo_movimiento, naturaleza, articulo_id, almacen_id, cantidad, costo_unitario,
     existencia_posterior, concepto, usuario_id, fecha)
SELECT 'ENTRADA_SALDO_INICIAL',
       CASE WHEN d.diferencia > 0 THEN 'ENTRADA' ELSE 'SALIDA' END,
       d.articulo_id, d.almacen_id, ABS(d.diferencia), d.costo,
       d.existencia,
       'Saldo inicial de la importacion (kardex reconstruido)',
       @usr, CURRENT_TIMESTAMP
FROM d", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@usr", usuarioId)
                    n = cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
                Return n
            End Using
        End Using
    End Function

End Module
