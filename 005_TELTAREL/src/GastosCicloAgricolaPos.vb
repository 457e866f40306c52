Imports Npgsql
'=========================================================================================
'   MODULO POS PARA GASTOS POR CICLO AGRICOLA
'   Gastos y su acumulado por concepto. Es una vista plana: un renglon por concepto de gasto
'   (presupuesto, acumulado y porcentaje), con lo presupuestado y lo acumulado abajo.
'=========================================================================================

Public Module GastosCicloAgricolaPos

    Public Const PermisoGastos As String = "agrGastos"

    ''' <summary>
    ''' Name of the parent unit when the cycle's unit has one, otherwise the unit's own name,
    ''' otherwise empty. It needs the aliases s and r from SqlJoins.
    ''' </summary>
    Private Const SqlRancho As String = "COALESCE(r.nombre, s.nombre, '')"

    ''' <summary>
    ''' All joins are LEFT JOINs, so a cycle with no unit or article still shows. Every query using
    ''' these expects agr_ciclos_cultivo aliased as c.
    ''' </summary>
    Private Const SqlJoins As String = "LEFT JOIN agr_unidades_productivas s ON s.id = c.unidad_productiva_id" & vbLf &
        "LEFT JOIN agr_unidades_productivas r ON r.id = s.padre_id" & vbLf &
        "LEFT JOIN cat_articulos a ON a.id = c.articulo_id"

    ''' <summary>Cultivos de la empresa con lo presupuestado y acumulado en gastos.</summary>
    Public Function Listar(Optional soloActivos As Boolean = True) As DataTable
        Using con As NpgsqlConnection = Conexion.ObtenerConexion
            con.Open()
            ' Percentage is NULL when the budget is zero or the cycle has no expense rows.
            ' conceptos counts only rows with some amount, so three rows with one at 0 and 0 give
            ' 2. Passing soloActivos False lists inactive cycles too.
            Using da As New NpgsqlDataAdapter(
                "SELECT c.id, c.codigo, " & SqlRancho & " AS rancho, COALESCE(a.nombre_corto, a.descripcion, '') AS producto, c.superficie_ha," & vbLf &
                "       COALESCE(g.presupuesto, 0) AS gasto, COALESCE(g.acumulado, 0) AS acumulado," & vbLf &
                "       CASE WHEN COALESCE(g.presupuesto, 0) > 0 THEN round(g.acumulado / g.presupuesto * 100, 2) END AS porcentaje," & vbLf &
                "       COALESCE(g.conceptos, 0)::int AS conceptos, g.fecha" & vbLf &
                "FROM agr_ciclos_cultivo c " & SqlJoins & vbLf &
                "LEFT JOIN (SELECT ciclo_id, sum(presupuesto) AS presupuesto, sum(acumulado) AS acumulado, count(*) FILTER (WHERE presupuesto <> 0 OR acumulado <> 0) AS conceptos," & vbLf &
                "                  max(fecha) AS fecha FROM agr_gastos_ciclo GROUP BY ciclo_id) g ON g.ciclo_id = c.id" & vbLf &
                "WHERE c.empresa_id = @e AND (NOT @solo OR c.activo)" & vbLf &
                "ORDER BY c.fecha_siembra DESC NULLS LAST, c.id DESC", con)
                ' Every query here filters by the active company, so a cycle of another company is
                ' treated as nonexistent.
                da.SelectCommand.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                da.SelectCommand.Parameters.AddWithValue("@solo", soloActivos)
                Dim dt As New DataTable()
                da.Fill(dt)
                Return dt
            End Using
        End Using
    End Function

    ''' <summary>Encabezado del cultivo y sus gastos por concepto, con los totales de presupuesto y acumulado.</summary>
    Public Function Obtener(cicloId As Integer) As GastosCicloDTO
        Using con As NpgsqlConnection = Conexion.ObtenerConexion
            con.Open()
            Dim res As New GastosCicloDTO With {.CicloId = cicloId}
            Using cmdCab As New NpgsqlCommand("SELECT c.codigo, " & SqlRancho & ", COALESCE(a.nombre_corto, a.descripcion, ''), COALESCE(c.superficie_ha, 0)" & vbLf &
                    "FROM agr_ciclos_cultivo c " & SqlJoins & " WHERE c.empresa_id = @e AND c.id = @id", con)
                cmdCab.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                cmdCab.Parameters.AddWithValue("@id", cicloId)
                Using r = cmdCab.ExecuteReader()
                    If Not r.Read Then Throw New InvalidOperationException("No existe ese código de cultivo.")
                    res.Codigo = r.GetString(0)
                    res.Rancho = r.GetString(1)
                    res.Producto = r.GetString(2)
                    res.SuperficieHa = r.GetDecimal(3)
                End Using
            End Using

            ' Active catalog concepts come first, in id order. Then come concepts recorded for
            ' this cycle that match no active catalog name (ignoring case), given order 100000 so
            ' they follow. The lateral sums every row of a concept, so duplicate historic rows
            ' show as one total. A catalog concept with no rows shows 0, 0 and no date.
            Using cmdG As New NpgsqlCommand(
                "SELECT k.nombre, COALESCE(g.presupuesto, 0), COALESCE(g.acumulado, 0), g.fecha" & vbLf &
                "FROM (SELECT nombre, id AS orden FROM agr_conceptos_gasto WHERE empresa_id = @e AND activo" & vbLf &
                "      UNION SELECT DISTINCT upper(g2.concepto), 100000 FROM agr_gastos_ciclo g2 WHERE g2.ciclo_id = @id" & vbLf &
                "        AND NOT EXISTS (SELECT 1 FROM agr_conceptos_gasto k2 WHERE k2.empresa_id = @e AND k2.activo AND upper(k2.nombre) = upper(g2.concepto))) k" & vbLf &
                "LEFT JOIN LATERAL (SELECT sum(presupuesto) AS presupuesto, sum(acumulado) AS acumulado, max(fecha) AS fecha FROM agr_gastos_ciclo g" & vbLf &
                "                   WHERE g.ciclo_id = @id AND upper(g.concepto) = upper(k.nombre)) g ON TRUE" & vbLf &
                "ORDER BY k.orden, k.nombre", con)
                cmdG.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                cmdG.Parameters.AddWithValue("@id", cicloId)
                Using r = cmdG.ExecuteReader()
                    While r.Read
                        Dim c As New GastoConceptoDTO With {.Concepto = r.GetString(0), .Presupuesto = r.GetDecimal(1), .Acumulado = r.GetDecimal(2)}
                        c.Fecha = If(r.IsDBNull(3), CType(Nothing, Date?), r.GetDateTime(3).Date)
                        ' Left as Nothing when the budget is 0, matching Listar. For example, 1500
                        ' spent of 2000 gives 75.00.
                        If c.Presupuesto > 0 Then c.Porcentaje = Math.Round(c.Acumulado / c.Presupuesto * 100D, 2)
                        res.Conceptos.Add(c)
                    End While
                End Using
            End Using
            ' Totals include off-catalog concepts, since they come from the rows just read.
            res.Presupuesto = res.Conceptos.Sum(Function(x) x.Presupuesto)
            res.Acumulado = res.Conceptos.Sum(Function(x) x.Acumulado)
            Return res
        End Using
    End Function

    ''' <summary>Guarda los renglones capturados. Si ya hay renglones para ese ciclo y concepto, se
    ''' actualiza el primero y los duplicados quedan en cero (el historico trae un renglon por cada aplicacion);
    ''' si no hay renglon y el concepto trae importes, se crea. La fecha pasa al dia de hoy cuando cambia
    ''' el presupuesto o el acumulado; si no cambian, se conserva.</summary>
    Public Function Guardar(req As GastosCicloDTO, usuario As String) As GastosCicloDTO
        ' All rows are checked before the connection opens, so one bad row rejects the whole batch
        ' with nothing written.
        If req Is Nothing OrElse req.CicloId <= 0 Then Throw New InvalidOperationException("Falta el código de cultivo.")
        If req.Conceptos Is Nothing OrElse req.Conceptos.Count = 0 Then Throw New InvalidOperationException("No hay conceptos que guardar.")
        For Each c As GastoConceptoDTO In req.Conceptos
            If String.IsNullOrWhiteSpace(c.Concepto) Then Throw New InvalidOperationException("Hay un renglón sin concepto.")
            If c.Presupuesto < 0 OrElse c.Acumulado < 0 Then Throw New InvalidOperationException("El gasto y el acumulado de " & c.Concepto & " no pueden ser negativos.")
        Next

        Using con As NpgsqlConnection = Conexion.ObtenerConexion
            con.Open()
            Using tx = con.BeginTransaction()
                Dim rancho As String
                ' FOR UPDATE OF c locks the cycle row until commit, so two saves of the same cycle
                ' run one after the other. No row means the cycle is missing or belongs to another
                ' company.
                Using cmd1 As New NpgsqlCommand("SELECT " & SqlRancho & " FROM agr_ciclos_cultivo c " & SqlJoins & " WHERE c.empresa_id = @e AND c.id = @id FOR UPDATE OF c", con, tx)
                    cmd1.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                    cmd1.Parameters.AddWithValue("@id", req.CicloId)
                    Dim o = cmd1.ExecuteScalar()
                    If o Is Nothing Then Throw New InvalidOperationException("No existe ese código de cultivo.")
                    rancho = CStr(o)
                End Using

                For Each c As GastoConceptoDTO In req.Conceptos
                    ' Trimmed and upper-cased to match upper(concepto), and stored that way on
                    ' insert.
                    Dim kConcepto As String = c.Concepto.Trim().ToUpperInvariant
                    Dim afectados As Integer
                    ' The lowest id keeps the amounts and the rest go to 0, so the concept total
                    ' equals what was captured. Rows 10, 14 and 22 at 500, 300 and 200, saved as
                    ' 1200, end as 1200, 0 and 0. k.sp and k.sa are the old concept totals, so
                    ' the date moves only on a real change. usuario is written on
                    ' every matched row.
                    Using cmdU As New NpgsqlCommand(
                        "WITH k AS (SELECT id, row_number() OVER (ORDER BY id) AS n, sum(presupuesto) OVER () AS sp, sum(acumulado) OVER () AS sa FROM agr_gastos_ciclo" & vbLf &
                        "                                                     WHERE empresa_id = @e AND ciclo_id = @c AND upper(concepto) = @k)" & vbLf &
                        "UPDATE agr_gastos_ciclo g SET presupuesto = CASE WHEN k.n = 1 THEN @p ELSE 0 END, acumulado = CASE WHEN k.n = 1 THEN @a ELSE 0 END," & vbLf &
                        "       fecha = CASE WHEN k.n = 1 AND (k.sp <> @p OR k.sa <> @a) THEN current_date ELSE g.fecha END, usuario = @u" & vbLf &
                        "FROM k WHERE g.id = k.id", con, tx)
                        cmdU.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                        cmdU.Parameters.AddWithValue("@c", req.CicloId)
                        cmdU.Parameters.AddWithValue("@k", kConcepto)
                        cmdU.Parameters.AddWithValue("@p", c.Presupuesto)
                        cmdU.Parameters.AddWithValue("@a", c.Acumulado)
                        cmdU.Parameters.AddWithValue("@u", If(usuario, ""))
                        afectados = cmdU.ExecuteNonQuery()
                    End Using
                    ' No row updated means the concept has none for this cycle. Blank concepts (0
                    ' and 0) create nothing. A concept sent twice is inserted once and then
                    ' updated, so the last amounts win.
                    If afectados = 0 AndAlso (c.Presupuesto <> 0 OrElse c.Acumulado <> 0) Then
                        Using cmdI As New NpgsqlCommand(
                            "INSERT INTO agr_gastos_ciclo (empresa_id, ciclo_id, concepto, unidad_productiva, presupuesto, acumulado, fecha, origen, usuario)" & vbLf &
                            "VALUES (@e, @c, @k, @r, @p, @a, current_date, 'captura:' || @c || '|' || left(@k, 20), @u)", con, tx)
                            cmdI.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
                            cmdI.Parameters.AddWithValue("@c", req.CicloId)
                            cmdI.Parameters.AddWithValue("@k", kConcepto)
                            cmdI.Parameters.AddWithValue("@r", rancho)
                            cmdI.Parameters.AddWithValue("@p", c.Presupuesto)
                            cmdI.Parameters.AddWithValue("@a", c.Acumulado)
                            cmdI.Parameters.AddWithValue("@u", If(usuario, ""))
                            cmdI.ExecuteNonQuery()
                        End Using
                    End If
                Next
                ' Any exception before here disposes the transaction uncommitted and rolls back
                ' every concept.
                tx.Commit()
            End Using
        End Using
        ' Read again after commit, so the caller gets the stored totals, percentages and dates.
        Return Obtener(req.CicloId)
    End Function

    Public Class GastosCicloDTO
        Public Property CicloId As Integer ': Id del ciclo de cultivo
        Public Property Codigo As String = ""
        Public Property Rancho As String = "" ': Nombre de la unidad productiva
        Public Property Producto As String = "" ': Nombre corto o descripcion del producto
        Public Property SuperficieHa As Decimal
        Public Property Conceptos As New List(Of GastoConceptoDTO) ': Renglones por concepto
        Public Property Presupuesto As Decimal ': Suma del presupuesto de los conceptos
        Public Property Acumulado As Decimal ': Suma de los acumulados de los conceptos
    End Class

    ''' <summary>Renglon de gasto por concepto de la tabla agr_gastos_ciclo.</summary>
    Public Class GastoConceptoDTO
        Public Property Concepto As String = "" ' Nombre del concepto
        Public Property Presupuesto As Decimal
        Public Property Acumulado As Decimal
        Public Property Porcentaje As Decimal? ': Acumulado / Presupuesto * 100, round 2
        Public Property Fecha As Date? ': Fecha del ultimo gasto del concepto en el ciclo
    End Class

End Module
