' Manages farm ranchos, their sectors and crop cycles in PostgreSQL through Npgsql, always scoped
' to Sesion.EmpresaActivaId. A rancho is an agr_unidades_productivas row with no padre_id, and its
' sectors are rows pointing to it. Reads either open their own connection or use private overloads
' that take a connection and optional transaction. This lets GuardarRancho and GuardarCiclo reread
' their own uncommitted writes before committing. Saving a rancho validates it, resolves its code,
' writes the row, reshapes sectors with AjustarSectores, then recomputes and stores the available
' area. Available area is surface minus the hectares of active, unclosed cycles, and cycle codes
' are built by SugerirCodigoCiclo.
Imports Npgsql

''' <summary>Campo agrícola (cosechas): ranchos → sectores y códigos de cultivo.
''' Los sectores se generan solos al guardar el rancho; el código se sugiere con iniciales y se
''' puede sobrescribir (formato AgrOnline: 2 letras de rancho + 2 de producto + año + nº sector
''' + nº cultivo, p. ej. PAAL050101).</summary>
Public Module CultivoAgricolaPos

    Public Const PermisoCultivo As String = "agrCultivo"

    ''' <summary>Sembrado de la unidad productiva (ciclos activos sin cerrar); {0} es la columna
    ''' con el id de la unidad.</summary>
    Private Const SqlSembradoSector As String =
        "COALESCE((SELECT sum(c.superficie_ha) FROM agr_ciclos_cultivo c " &
        "WHERE c.unidad_productiva_id = {0} AND c.activo AND c.fecha_cierre IS NULL), 0)"

    Private Function Tabla(sql As String, ParamArray p() As (nombre As String, valor As Object)) As DataTable
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                For Each x In p
                    cmd.Parameters.AddWithValue(x.nombre, If(x.valor, DBNull.Value))
                Next
                Dim dt As New DataTable()
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
                Return dt
            End Using
        End Using
    End Function

    Public Function ListarRanchos() As DataTable
        ' Lists only top-level units of the active company. sectores counts child rows. disponible
        ' subtracts active, unclosed cycles sitting both on the sectors and on the rancho itself,
        ' the same rule ObtenerRancho applies. Example: a 10 ha rancho with 3 ha sown in one
        ' sector and 1 ha sown directly on it shows 6. SugerirCodigoRancho reads the codigo column
        ' of this result to know which codes are taken.
        Return Tabla("SELECT r.id, r.codigo, r.nombre, r.superficie_ha AS superficie," & vbCrLf &
            "  (SELECT count(*) FROM agr_unidades_productivas s WHERE s.padre_id = r.id)::int AS sectores," & vbCrLf &
            "  r.superficie_ha - COALESCE((SELECT sum(c.superficie_ha) FROM agr_ciclos_cultivo c JOIN agr_unidades_productivas s ON s.id = c.unidad_productiva_id" & vbCrLf &
            "                              WHERE (s.padre_id = r.id OR s.id = r.id) AND c.activo AND c.fecha_cierre IS NULL), 0) AS disponible," & vbCrLf &
            "  COALESCE(r.encargado, '') AS encargado, CASE WHEN r.activo THEN 'Activo' ELSE 'Inactivo' END AS activo" & vbCrLf &
            "FROM agr_unidades_productivas r WHERE r.empresa_id = @empresa AND r.padre_id IS NULL ORDER BY r.nombre")
    End Function

    ''' <summary>
    ''' Numero comes from the digits in Nombre, and Disponible is Superficie minus the active,
    ''' unclosed sown area. Vueltas counts every cycle ever attached to the sector, whether closed,
    ''' inactive or active.
    ''' </summary>
    Public Class SectorAgricolaDTO
        Public Property Id As Integer
        Public Property Numero As Integer
        Public Property Nombre As String = ""
        Public Property Codigo As String = ""
        Public Property Superficie As Decimal
        Public Property Disponible As Decimal
        Public Property Vueltas As Integer
    End Class

    ''' <summary>
    ''' Serves as input to GuardarRancho, where Sectores is the requested count, and as output of
    ''' ObtenerRancho, where Sectores is overwritten with ListaSectores.Count and Disponible is
    ''' computed.
    ''' </summary>
    Public Class RanchoAgricolaDTO
        Public Property Id As Integer
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Property Superficie As Decimal
        ''' <summary>Cantidad de sectores del rancho (acepta 0). Los sectores se crean solos al guardar.</summary>
        Public Property Sectores As Integer
        Public Property Encargado As String = ""
        Public Property Comentarios As String = ""
        Public Property Activo As Boolean = True
        Public Property Disponible As Decimal
        Public Property ListaSectores As New List(Of SectorAgricolaDTO)
    End Class

    Public Function ObtenerRancho(id As Integer) As RanchoAgricolaDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Runs with no transaction, so it sees only committed data.
            Return ObtenerRancho(cn, Nothing, id)
        End Using
    End Function

    ''' <summary>
    ''' Throws InvalidOperationException when the id is not a top-level unit of the active company.
    ''' Afterwards the result is filled in three more queries: comments, sectors with their
    ''' availability, and cycles attached directly to the rancho.
    ''' </summary>
    Private Function ObtenerRancho(cn As NpgsqlConnection, tx As NpgsqlTransaction, id As Integer) As RanchoAgricolaDTO
        Dim r As RanchoAgricolaDTO = Nothing
        Using cmd As New NpgsqlCommand("SELECT id, codigo, nombre, superficie_ha, COALESCE(encargado, ''), activo, COALESCE(origen, '') FROM agr_unidades_productivas" & vbCrLf &
            "WHERE id = @id AND empresa_id = @empresa AND padre_id IS NULL", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Throw New InvalidOperationException("No existe el rancho " & id & ".")
                r = New RanchoAgricolaDTO() With {
                    .Id = rd.GetInt32(0), .Codigo = rd.GetString(1), .Nombre = rd.GetString(2),
                    .Superficie = rd.GetDecimal(3), .Encargado = rd.GetString(4), .Activo = rd.GetBoolean(5)}
            End Using
        End Using
        ' comentarios: fuera del SELECT principal para no desordenar el mapeo de columnas.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(comentarios, '') FROM agr_unidades_productivas WHERE id = @id", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            r.Comentarios = Convert.ToString(cmd.ExecuteScalar())
        End Using
        ' disponible del rancho = su superficie - lo sembrado en sus sectores y en el propio rancho.
        Using cmd As New NpgsqlCommand("SELECT s.id, s.nombre, s.codigo, s.superficie_ha, s.superficie_ha - " & String.Format(SqlSembradoSector, "s.id") & "," & vbCrLf &
            "  (SELECT count(*) FROM agr_ciclos_cultivo c WHERE c.unidad_productiva_id = s.id)::int" & vbCrLf &
            "FROM agr_unidades_productivas s WHERE s.padre_id = @id ORDER BY NULLIF(regexp_replace(s.nombre, '\D', '', 'g'), '')::int NULLS LAST, s.nombre", cn, tx)
            ' Sectors are ordered by the digits of their name read as an integer, with digitless
            ' names last and then by name. This puts "Sector 10" after "Sector 9" rather than
            ' after "Sector 1".
            cmd.Parameters.AddWithValue("@id", id)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    ' Numero is re-derived from the name, so a sector renamed without digits
                    ' reports 0.
                    r.ListaSectores.Add(New SectorAgricolaDTO() With {.Id = rd.GetInt32(0), .Nombre = rd.GetString(1),
                        .Codigo = rd.GetString(2), .Superficie = rd.GetDecimal(3), .Disponible = rd.GetDecimal(4), .Vueltas = rd.GetInt32(5),
                        .Numero = NumeroSector(rd.GetString(1))})
                End While
            End Using
        End Using
        ' The count reflects the rows that actually exist, not any value the caller requested.
        r.Sectores = r.ListaSectores.Count
        Dim sembradoPropio As Decimal
        ' The fragment is formatted with "@id", so it sums only cycles whose unit is the rancho
        ' row itself. COALESCE guarantees a number, so CDec never receives DBNull.
        Using cmd As New NpgsqlCommand("SELECT " & String.Format(SqlSembradoSector, "@id"), cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            sembradoPropio = CDec(cmd.ExecuteScalar())
        End Using
        ' This subtracts what is planted in sectors: the sum of each sector's Superficie
        ' minus its Disponible. Example: a 10 ha rancho has two 5 ha sectors, and 2 ha is planted
        ' in one of them, so 8 is available. Cycles attached to the rancho itself are also
        ' subtracted here, as ListarRanchos does.
        r.Disponible = r.Superficie - r.ListaSectores.Sum(Function(s) s.Superficie - s.Disponible) - sembradoPropio
        Return r
    End Function

    ''' <summary>
    ''' Joins every digit found anywhere in the name and parses the result. "Sector 3" gives 3,
    ''' "S1-B2" gives 12, and Nothing or a digitless name gives an empty string that fails TryParse
    ''' and returns 0. Too many digits to fit an Integer also fail TryParse and give 0.
    ''' </summary>
    Private Function NumeroSector(nombre As String) As Integer
        Dim n As Integer
        If Not Integer.TryParse(New String((nombre & "").Where(AddressOf Char.IsDigit).ToArray()), n) Then Return 0
        Return n
    End Function

    ''' <summary>Sugiere un código de 2 letras para el rancho: iniciales de las dos primeras palabras,
    ''' primeras dos letras, inicial + cada otra letra; si todos existen, el primer par libre de A a Z.</summary>
    Public Function SugerirCodigoRancho(nombre As String) As String
        ' Upper-cases the name and splits it on spaces, underscores and hyphens. Each word keeps
        ' only its letters (accented letters count), and words left empty are dropped.
        Dim letras = (nombre & "").ToUpperInvariant().Split(New Char() {" "c, "_"c, "-"c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(w) New String(w.Where(AddressOf Char.IsLetter).ToArray())).Where(Function(w) w <> "").ToList()
        ' Taken codes are the current ranchos' codes, upper-cased so the comparison ignores case.
        Dim existentes As New HashSet(Of String)(ListarRanchos().Rows.Cast(Of DataRow)().
            Select(Function(f) f("codigo").ToString().ToUpperInvariant()))
        Dim candidatos As New List(Of String)
        ' Candidates are tried in order: initials of the first two words, the first two letters of
        ' the first word, then the first letter paired with each later letter. Example: "LAS
        ' PALMAS" tries LP, LA, LA, LS, LP, LA and so on. Repeats are harmless because the first
        ' free one wins.
        If letras.Count >= 2 Then candidatos.Add(letras(0)(0) & letras(1)(0))      ' iniciales de cada palabra
        If letras.Count >= 1 AndAlso letras(0).Length >= 2 Then candidatos.Add(letras(0).Substring(0, 2))
        Dim una = String.Concat(letras)
        ' When the joined letters are empty the range 1 To -1 runs no iterations, leaving only the
        ' fallback scan.
        For k = 1 To una.Length - 1                                                ' inicial + cada otra letra
            If una.Length > 0 Then candidatos.Add(una(0) & una(k))
        Next
        For Each c In candidatos
            If Not existentes.Contains(c) Then Return c
        Next
        ' Falls back to scanning AA, AB, … ZZ, which is 676 pairs, and returns the first one not
        ' taken.
        For pos1 = Asc("A"c) To Asc("Z"c)                                          ' todas las dos-letras
            For pos2 = Asc("A"c) To Asc("Z"c)
                Dim c = ChrW(pos1) & ChrW(pos2)
                If Not existentes.Contains(c) Then Return c
            Next
        Next
        ' An empty string comes back only when every two-letter pair is in use.
        Return ""
    End Function

    ''' <summary>Alta/edición de rancho en una transacción; ajusta los sectores a la cantidad pedida
    ''' (sólo se borra un sector si no tiene códigos de cultivo). El sembrado (cultivos en sus sectores)
    ''' se calcula, no es columna.</summary>
    Public Function GuardarRancho(r As RanchoAgricolaDTO) As RanchoAgricolaDTO
        If r Is Nothing Then Throw New ArgumentException("Falta el rancho.")
        Dim nombre = (r.Nombre & "").Trim()
        If nombre = "" Then Throw New ArgumentException("Captura el nombre del rancho.")
        If r.Superficie < 0 Then Throw New ArgumentException("La superficie no puede ser negativa.")
        If r.Sectores < 0 OrElse r.Sectores > 200 Then Throw New ArgumentException("Captura la cantidad de sectores (0 a 200).")
        ' A blank code is replaced by a suggestion. Any code, typed or suggested, is trimmed and
        ' upper-cased before the length and uniqueness checks.
        Dim codigo = (r.Codigo & "").Trim().ToUpperInvariant()
        If codigo = "" Then codigo = SugerirCodigoRancho(nombre)
        If codigo.Length > 10 Then Throw New ArgumentException("El código del rancho es de hasta 10 letras (AgrOnline usa 2).")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Uniqueness is checked against every unit of the company, sectors included,
                ' except this row. A new rancho has Id 0 or negative, so @id excludes nothing
                ' real. The error message carries a fresh suggestion.
                Using chk As New NpgsqlCommand("SELECT count(*) FROM agr_unidades_productivas WHERE empresa_id = @empresa AND codigo = @c AND id <> @id", cn, tx)
                    chk.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                    chk.Parameters.AddWithValue("@c", codigo)
                    chk.Parameters.AddWithValue("@id", r.Id)
                    If CLng(chk.ExecuteScalar()) > 0 Then _
                        Throw New ArgumentException("El código " & codigo & " ya es de otro rancho; sugerido: " & SugerirCodigoRancho(nombre) & ".")
                End Using
                Dim ranchoId = r.Id
                ' -1 cannot be a real surface because negatives are rejected above. For a new
                ' rancho this keeps AjustarSectores from taking its "nothing changed" shortcut.
                Dim superficieAnterior As Decimal = -1D
                If ranchoId <= 0 Then
                    ' superficie_disponible_ha starts equal to the surface and is overwritten
                    ' further down with the computed value.
                    Using cmd As New NpgsqlCommand("INSERT INTO agr_unidades_productivas (empresa_id, codigo, nombre, tipo, superficie_ha, superficie_disponible_ha, encargado, activo, comentarios, origen)" & vbCrLf &
                        "VALUES (@empresa, @c, @n, 'RANCHO', @sup, @sup, @enc, @act, @com, 'captura') RETURNING id", cn, tx)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        ParametrosRancho(cmd, codigo, nombre, r)
                        ranchoId = CInt(cmd.ExecuteScalar())
                    End Using
                Else
                    ' FOR UPDATE locks the rancho row until commit, so concurrent saves of the
                    ' same rancho wait on each other. ExecuteScalar returns Nothing when the id is
                    ' missing, belongs to another company, or is a sector.
                    Using q As New NpgsqlCommand("SELECT superficie_ha FROM agr_unidades_productivas WHERE id = @id AND empresa_id = @empresa AND padre_id IS NULL FOR UPDATE", cn, tx)
                        q.Parameters.AddWithValue("@id", ranchoId)
                        q.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        Dim otro = q.ExecuteScalar()
                        If otro Is Nothing Then Throw New InvalidOperationException("No existe el rancho " & ranchoId & ".")
                        superficieAnterior = CDec(otro)
                    End Using
                    ' Filters by id only; ownership and rancho type were already confirmed by the
                    ' locked SELECT above.
                    Using cmd As New NpgsqlCommand("UPDATE agr_unidades_productivas SET codigo = @c, nombre = @n, superficie_ha = @sup, encargado = @enc, activo = @act, comentarios = @com WHERE id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", ranchoId)
                        ParametrosRancho(cmd, codigo, nombre, r)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                ' Must run after the rancho row exists and carries the new surface, because
                ' sectors are inserted under ranchoId and sized from r.Superficie.
                AjustarSectores(cn, tx, ranchoId, codigo, r.Sectores, r.Superficie, superficieAnterior)
                ' Reread inside the same transaction so the sector inserts and deletes just made
                ' are visible when Disponible is computed.
                Dim actualizado = ObtenerRancho(cn, tx, ranchoId)
                ' se guarda el disponible calculado a partir de lo sembrado en los sectores y en el propio rancho.
                Using cmd As New NpgsqlCommand("UPDATE agr_unidades_productivas SET superficie_disponible_ha = @d WHERE id = @id", cn, tx)
                    cmd.Parameters.AddWithValue("@d", actualizado.Disponible)
                    cmd.Parameters.AddWithValue("@id", ranchoId)
                    cmd.ExecuteNonQuery()
                End Using
                ' Any exception before this line leaves the transaction uncommitted, and disposing
                ' it rolls back the rancho and sector changes together.
                tx.Commit()
                Return actualizado
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Shared by INSERT and UPDATE so both use the same parameter names. Blank encargado or
    ''' comentarios are stored as NULL, and non-blank ones are trimmed.
    ''' </summary>
    Private Sub ParametrosRancho(cmd As NpgsqlCommand, codigo As String, nombre As String, r As RanchoAgricolaDTO)
        cmd.Parameters.AddWithValue("@c", codigo)
        cmd.Parameters.AddWithValue("@n", nombre)
        cmd.Parameters.AddWithValue("@sup", r.Superficie)
        cmd.Parameters.AddWithValue("@enc", If(String.IsNullOrWhiteSpace(r.Encargado), CObj(DBNull.Value), r.Encargado.Trim()))
        cmd.Parameters.AddWithValue("@act", r.Activo)
        cmd.Parameters.AddWithValue("@com", If(String.IsNullOrWhiteSpace(r.Comentarios), CObj(DBNull.Value), r.Comentarios.Trim()))
    End Sub

    ''' <summary>Iguala la cantidad de sectores del rancho a n y reparte la superficie en partes iguales.
    ''' Si baja la cuenta, se borran los sectores vacíos de número más alto; si no alcanzan, avisa.
    ''' Los sectores nuevos se numeran después del más alto (Sector N).</summary>
    Private Sub AjustarSectores(cn As NpgsqlConnection, tx As NpgsqlTransaction, ranchoId As Integer,
                                codigoRancho As String, n As Integer, superficie As Decimal, superficieAnterior As Decimal)
        ' The SELECT locks the rancho's sector rows. Cultivos counts every cycle on a sector,
        ' closed or inactive included, so any sector that ever had a cycle counts as not empty.
        Dim sectores As New List(Of (Id As Integer, Numero As Integer, Cultivos As Integer, Nombre As String))
        Using cmd As New NpgsqlCommand("SELECT s.id, s.nombre, (SELECT count(*) FROM agr_ciclos_cultivo c WHERE c.unidad_productiva_id = s.id)::int " &
            "FROM agr_unidades_productivas s WHERE s.padre_id = @r FOR UPDATE", cn, tx)
            cmd.Parameters.AddWithValue("@r", ranchoId)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    sectores.Add((rd.GetInt32(0), NumeroSector(rd.GetString(1)), rd.GetInt32(2), rd.GetString(1)))
                End While
            End Using
        End Using
        ' Returns early only when both the count and the surface are unchanged. A surface change
        ' alone still rewrites every sector's area.
        If sectores.Count = n AndAlso superficie = superficieAnterior Then Return
        Dim actuales = sectores.OrderBy(Function(s) s.Numero).ToList()
        If n < actuales.Count Then                           ' bajó la cantidad: se quitan los más altos
            Dim quitar = actuales.Count - n
            ' Removes the highest-numbered empty sectors, not simply the highest ones. Example:
            ' sectors 1 to 4 where 4 has cycles and n is 2, so sectors 3 and 2 are deleted,
            ' leaving 1 and 4.
            Dim vacios = actuales.Where(Function(s) s.Cultivos = 0).OrderByDescending(Function(s) s.Numero).Take(quitar).ToList()
            If vacios.Count < quitar Then                    ' no se borran sectores con cultivos: mejor avisa
                ' The message reports how many sectors have cycles, which is the lowest count that
                ' can be requested.
                Dim conCultivo = actuales.Where(Function(s) s.Cultivos > 0).Count()
                Throw New InvalidOperationException("No se pueden quitar " & quitar & " sector(es): solo " & vacios.Count &
                    " no tienen códigos de cultivo. Deja al menos " & conCultivo & " sectores.")
            End If
            For Each v In vacios
                Using cmd As New NpgsqlCommand("DELETE FROM agr_unidades_productivas WHERE id = @id", cn, tx)
                    cmd.Parameters.AddWithValue("@id", v.Id)
                    cmd.ExecuteNonQuery()
                End Using
                ' Removing the survivor list entry keeps the area split and the numbering below
                ' working only on sectors that still exist. Remove matches tuples by value.
                actuales.Remove(v)
            Next
        End If
        ' cada sector queda con la superficie del rancho repartida en partes iguales.
        Dim supParte As Decimal = If(n > 0, Math.Round(superficie / n, 2), 0D)
        For Each s In actuales
            Using cmd As New NpgsqlCommand("UPDATE agr_unidades_productivas SET superficie_ha = @s WHERE id = @id", cn, tx)
                cmd.Parameters.AddWithValue("@s", supParte)
                cmd.Parameters.AddWithValue("@id", s.Id)
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' New sectors continue after the highest surviving number. Example: survivors 1 and 4 with
        ' n = 4 add "Sector 5" and "Sector 6". Their codes are the rancho code plus "-S" and the
        ' number, such as PA-S5, while existing sectors keep their codes.
        Dim nuevo = If(actuales.Count > 0, actuales.Max(Function(s) s.Numero), 0)
        ' When n is not above the surviving count this loop runs zero times.
        For i = actuales.Count + 1 To n
            nuevo += 1
            Using cmd As New NpgsqlCommand("INSERT INTO agr_unidades_productivas (empresa_id, padre_id, codigo, nombre, tipo, superficie_ha, superficie_disponible_ha, activo, origen)" & vbCrLf &
                "VALUES (@empresa, @r, @c, @n, 'SECTOR', @s, @s, true, 'captura')", cn, tx)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                cmd.Parameters.AddWithValue("@r", ranchoId)
                cmd.Parameters.AddWithValue("@c", codigoRancho & "-S" & nuevo)
                cmd.Parameters.AddWithValue("@n", "Sector " & nuevo)
                cmd.Parameters.AddWithValue("@s", supParte)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' A cycle on a sector shows the parent's name as rancho and its own unit name as sector. A
    ''' cycle attached directly to a rancho has no parent row, so rancho falls back to the unit's
    ''' name and sector is ''. cajas_cosechadas ignores cancelled lots. estado checks inactive
    ''' before closed.
    ''' </summary>
    Public Function ListarCiclos() As DataTable
        Return Tabla("SELECT c.id, c.codigo, COALESCE(r.nombre, u.nombre, '') AS rancho, COALESCE(CASE WHEN u.padre_id IS NOT NULL THEN u.nombre END, '') AS sector," & vbCrLf &
            "  COALESCE(a.nombre_corto, a.descripcion, '') AS producto, c.fecha_siembra, c.fecha_pronosticada, c.fecha_cierre, c.superficie_ha AS superficie, c.presupuesto," & vbCrLf &
            "  COALESCE((SELECT sum(l.cajas) FROM agr_lotes l WHERE l.ciclo_id = c.id AND l.estatus <> 'CANCELADA'), 0) AS cajas_cosechadas," & vbCrLf &
            "  CASE WHEN NOT c.activo THEN 'Inactivo' WHEN c.fecha_cierre IS NOT NULL THEN 'Cerrado' ELSE 'Activo' END AS estado" & vbCrLf &
            "FROM agr_ciclos_cultivo c" & vbCrLf &
            "LEFT JOIN agr_unidades_productivas u ON u.id = c.unidad_productiva_id" & vbCrLf &
            "LEFT JOIN agr_unidades_productivas r ON r.id = u.padre_id" & vbCrLf &
            "LEFT JOIN cat_articulos a ON a.id = c.articulo_id" & vbCrLf &
            "WHERE c.empresa_id = @empresa ORDER BY c.fecha_siembra DESC NULLS LAST, c.codigo DESC")
    End Function

    ''' <summary>
    ''' RanchoId always names the top-level unit, and SectorId is Nothing when the cycle hangs
    ''' directly on the rancho. Lotes counts every lot, cancelled ones too, while CajasCosechadas
    ''' excludes cancelled lots.
    ''' </summary>
    Public Class CicloAgricolaDTO
        Public Property Id As Integer
        Public Property Codigo As String = ""
        Public Property RanchoId As Integer?
        Public Property Rancho As String = ""
        Public Property ArticuloId As Integer?
        Public Property Producto As String = ""
        Public Property SectorId As Integer?
        Public Property Sector As String = ""
        Public Property FechaSiembra As Date?
        Public Property FechaPronosticada As Date?
        Public Property FechaCierre As Date?
        Public Property Superficie As Decimal
        Public Property Presupuesto As Decimal
        Public Property Comentarios As String = ""
        Public Property Activo As Boolean = True
        Public Property Lotes As Integer
        Public Property CajasCosechadas As Decimal
    End Class

    ''' <summary>
    ''' One shape serves ranchos, sectors and products. PadreId is Nothing for ranchos, and
    ''' Disponible is left at 0 for products.
    ''' </summary>
    Public Class OpcionCultivoDTO
        Public Property Id As Integer
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Property PadreId As Integer?
        Public Property Disponible As Decimal
    End Class

    Public Class CatalogosCultivoDTO
        Public Property Ranchos As New List(Of OpcionCultivoDTO)
        Public Property Sectores As New List(Of OpcionCultivoDTO)
        Public Property Productos As New List(Of OpcionCultivoDTO)
    End Class

    ''' <summary>
    ''' Inactive ranchos are excluded, but sectors are listed whatever their parent's active flag.
    ''' Products include inactive articles, sorted after active ones.
    ''' </summary>
    Public Function CatalogosCultivo() As CatalogosCultivoDTO
        Dim r As New CatalogosCultivoDTO()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT u.id, u.codigo, u.nombre, u.padre_id, u.superficie_ha - " & String.Format(SqlSembradoSector, "u.id") & vbCrLf &
                "FROM agr_unidades_productivas u WHERE u.empresa_id = @empresa AND (u.padre_id IS NULL AND u.activo OR u.padre_id IS NOT NULL)" & vbCrLf &
                "ORDER BY u.padre_id NULLS FIRST, u.nombre", cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim u As New OpcionCultivoDTO() With {.Id = rd.GetInt32(0), .Codigo = rd.GetString(1),
                            .Nombre = rd.GetString(2), .PadreId = If(rd.IsDBNull(3), New Integer?, rd.GetInt32(3)),
                            .Disponible = rd.GetDecimal(4)}
                        ' The null parent decides the list: a row without padre_id is a rancho,
                        ' anything else is a sector.
                        If u.PadreId IsNot Nothing Then r.Sectores.Add(u) Else r.Ranchos.Add(u)
                    End While
                End Using
                ' Re-sorts sectors by parent id and then by the numeric sector number, replacing
                ' the SQL name order. OrderBy is stable, so rows with equal numbers keep their
                ' name order.
                r.Sectores = r.Sectores.OrderBy(Function(s) s.PadreId).ThenBy(Function(s) NumeroSector(s.Nombre)).ToList()
            End Using
            ' Products are the articles whose line has code AGR-PROD, with active ones first and
            ' then by the display name in column 3.
            Using cmd As New NpgsqlCommand("SELECT a.id, a.codigo, COALESCE(a.nombre_corto, a.descripcion) FROM cat_articulos a" & vbCrLf &
                "JOIN cat_lineas_articulo l ON l.id = a.linea_id WHERE l.codigo = 'AGR-PROD' ORDER BY a.activo DESC, 3", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        r.Productos.Add(New OpcionCultivoDTO() With {.Id = rd.GetInt32(0), .Codigo = rd.GetString(1), .Nombre = rd.GetString(2)})
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Letras del rancho (RR) + del producto comercial (PR, sin el prefijo PC-) + año de
    ''' siembra (YY) + nº del sector (NN) + consecutivo por rancho+sector (CC).</summary>
    Public Function SugerirCodigoCiclo(sectorId As Integer, articuloId As Integer, fechaSiembra As Date) As String
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return SugerirCodigoCiclo(cn, Nothing, sectorId, articuloId, fechaSiembra)
        End Using
    End Function

    ''' <summary>
    ''' sectorId may also be a rancho id. In that case COALESCE takes the rancho's own code, the
    ''' name column is '', and the sector number becomes 0, giving "00".
    ''' </summary>
    Private Function SugerirCodigoCiclo(cn As NpgsqlConnection, tx As NpgsqlTransaction, sectorId As Integer, articuloId As Integer, fechaSiembra As Date) As String
        Dim rancho As String = "", numeroDeSector As Integer = 0, prod As String = ""
        Using cmd As New NpgsqlCommand("SELECT COALESCE(r.codigo, s.codigo), CASE WHEN s.padre_id IS NULL THEN '' ELSE s.nombre END FROM agr_unidades_productivas s LEFT JOIN agr_unidades_productivas r ON r.id = s.padre_id WHERE s.id = @s", cn, tx)
            cmd.Parameters.AddWithValue("@s", sectorId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Throw New ArgumentException("No existe el sector elegido.")
                rancho = rd.GetString(0)
                numeroDeSector = NumeroSector(rd.GetString(1))
            End Using
        End Using
        Using cmd As New NpgsqlCommand("SELECT codigo FROM cat_articulos WHERE id = @a", cn, tx)
            cmd.Parameters.AddWithValue("@a", articuloId)
            ' A missing article makes ExecuteScalar return Nothing, and Convert.ToString turns
            ' that into "", so the product letters become "XX".
            prod = Convert.ToString(cmd.ExecuteScalar())
        End Using
        If prod.StartsWith("PC-", StringComparison.OrdinalIgnoreCase) Then prod = prod.Substring(3)
        ' Padding with "XX" guarantees two characters: a code "P" gives "PX" and "PAL" gives "PA".
        Dim letrasR = (rancho.ToUpperInvariant() & "XX").Substring(0, 2)
        Dim letrasP = (prod.ToUpperInvariant() & "XX").Substring(0, 2)
        ' Only the last two digits of the sector number are kept, so sector 105 gives "05".
        Dim digitosSector = (numeroDeSector Mod 100).ToString("00")
        ' consecutivo por rancho y sector, sin importar producto ni año; los códigos capturados
        ' a mano que no siguen el formato no cuentan.
        Dim consecutivo As Integer = 1
        ' Looks at the company's 10-character codes that start with the rancho letters and have
        ' this sector's digits at positions 7–8, whatever the product or year. It takes the
        ' highest digits at positions 9–10 and adds 1. Example: for rancho PA and sector 03,
        ' existing PAAL050301 and PATO060302 make the next consecutive 3.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(max(substring(codigo FROM 9 FOR 2)::int), 0) + 1 FROM agr_ciclos_cultivo" & vbCrLf &
            "WHERE empresa_id = @empresa AND substring(codigo FROM 1 FOR 2) = @r AND codigo ~ ('^..[^ ]{2}[0-9]{2}' || @s || '[0-9]{2}$')", cn, tx)
            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
            cmd.Parameters.AddWithValue("@r", letrasR)
            cmd.Parameters.AddWithValue("@s", digitosSector)
            consecutivo = CInt(cmd.ExecuteScalar())
        End Using
        ' Example: rancho PA, product AL, a sowing year ending in 05 and sector 03 give the root
        ' "PAAL0503".
        Dim raiz = letrasR & letrasP & (fechaSiembra.Year Mod 100).ToString("00") & digitosSector
        Dim codigo As String = ""
        Dim cc = consecutivo
        ' Tries successive numbers until an exact code is free. The consecutive wraps through Mod
        ' 100, so 100 tries "00" again. After 199 the last code tried is returned whether or not
        ' it is taken.
        Do
            codigo = raiz & (cc Mod 100).ToString("00")
            Using cmd As New NpgsqlCommand("SELECT count(*) FROM agr_ciclos_cultivo WHERE empresa_id = @empresa AND codigo = @c", cn, tx)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                cmd.Parameters.AddWithValue("@c", codigo)
                If CLng(cmd.ExecuteScalar()) = 0 Then Return codigo
            End Using
            cc += 1
        Loop While cc <= 199
        Return codigo
    End Function

    Public Function GuardarCiclo(c As CicloAgricolaDTO) As CicloAgricolaDTO
        If c Is Nothing Then Throw New ArgumentException("Falta el código de cultivo.")
        ' Checks happen in this order: rancho, product, sowing date, surface, then that the close
        ' date is not before sowing. Only the date parts are compared.
        If c.RanchoId Is Nothing OrElse c.RanchoId <= 0 Then Throw New ArgumentException("Elige el rancho.")
        If c.ArticuloId Is Nothing OrElse c.ArticuloId <= 0 Then Throw New ArgumentException("Elige el producto comercial.")
        If c.FechaSiembra Is Nothing Then Throw New ArgumentException("Captura la fecha de siembra.")
        If c.Superficie < 0 Then Throw New ArgumentException("La superficie no puede ser negativa.")
        If c.FechaCierre IsNot Nothing AndAlso c.FechaCierre.Value.Date < c.FechaSiembra.Value.Date _
            Then Throw New ArgumentException("La fecha de cierre es anterior a la siembra.")
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' The cycle is attached to the rancho unless a sector is chosen below, in which
                ' case the sector's id replaces it.
                Dim unidad = c.RanchoId.Value
                Using cmd As New NpgsqlCommand("SELECT count(*) FROM agr_unidades_productivas WHERE id = @r AND empresa_id = @empresa AND padre_id IS NULL", cn, tx)
                    cmd.Parameters.AddWithValue("@r", unidad)
                    cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                    If CLng(cmd.ExecuteScalar()) = 0 Then Throw New ArgumentException("No existe el rancho elegido.")
                End Using
                If c.SectorId IsNot Nothing AndAlso c.SectorId > 0 Then
                    Using cmd As New NpgsqlCommand("SELECT padre_id FROM agr_unidades_productivas WHERE id = @s", cn, tx)
                        cmd.Parameters.AddWithValue("@s", c.SectorId.Value)
                        Dim p = cmd.ExecuteScalar()
                        ' p is Nothing when the sector does not exist and DBNull when the chosen
                        ' id is itself a top-level unit. Either way, or when the parent differs,
                        ' the save is refused.
                        If p Is Nothing OrElse IsDBNull(p) OrElse CInt(p) <> c.RanchoId.Value Then _
                            Throw New ArgumentException("El sector elegido no es de ese rancho.")
                    End Using
                    unidad = c.SectorId.Value
                End If
                Dim codigo = (c.Codigo & "").Trim().ToUpperInvariant()
                ' The suggestion is computed inside the transaction, using the final unit, which
                ' is the sector if one was chosen and the rancho otherwise.
                If codigo = "" Then codigo = SugerirCodigoCiclo(cn, tx, unidad, c.ArticuloId.Value, c.FechaSiembra.Value)
                ' Codes are unique per company. The current cycle is excluded so it can keep its
                ' own code, and the error offers the next free code for the same unit, product and
                ' year.
                Using chk As New NpgsqlCommand("SELECT count(*) FROM agr_ciclos_cultivo WHERE empresa_id = @empresa AND codigo = @c AND id <> @id", cn, tx)
                    chk.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                    chk.Parameters.AddWithValue("@c", codigo)
                    chk.Parameters.AddWithValue("@id", c.Id)
                    If CLng(chk.ExecuteScalar()) > 0 Then _
                        Throw New ArgumentException("El código " & codigo & " ya existe; el siguiente libre es " & SugerirCodigoCiclo(cn, tx, unidad, c.ArticuloId.Value, c.FechaSiembra.Value) & ".")
                End Using
                Dim cicloId = c.Id
                If cicloId <= 0 Then
                    Using cmd As New NpgsqlCommand("INSERT INTO agr_ciclos_cultivo (empresa_id, codigo, unidad_productiva_id, articulo_id, superficie_ha, fecha_siembra, fecha_pronosticada," & vbCrLf &
                        "  fecha_cierre, presupuesto, comentarios, activo, origen) VALUES (@empresa, @c, @u, @a, @sup, @fs, @fp, @fc, @pre, @com, @act, 'captura') RETURNING id", cn, tx)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        ParametrosCiclo(cmd, codigo, unidad, c)
                        cicloId = CInt(cmd.ExecuteScalar())
                    End Using
                Else
                    ' el código queda atado a su rancho/sector/producto: no se reasigna si ya tiene
                    ' cosechas; para cambiar la asignación lo correcto es cerrar este código y abrir otro.
                    Using cmd As New NpgsqlCommand("SELECT unidad_productiva_id, articulo_id, (SELECT count(*) FROM agr_lotes l WHERE l.ciclo_id = c.id)::int, codigo" & vbCrLf &
                        "FROM agr_ciclos_cultivo c WHERE id = @id AND empresa_id = @empresa FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@id", cicloId)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        Using rd = cmd.ExecuteReader()
                            If Not rd.Read() Then Throw New InvalidOperationException("No existe el código de cultivo " & cicloId & ".")
                            ' The assignment counts as changed when the unit, the article or the
                            ' code differs. A NULL unit or article in the row also counts as a
                            ' change.
                            Dim cambiaAsignacion = rd.IsDBNull(0) OrElse rd.GetInt32(0) <> unidad _
                                OrElse rd.IsDBNull(1) OrElse rd.GetInt32(1) <> c.ArticuloId.Value _
                                OrElse rd.GetString(3) <> codigo
                            ' Blocks the change only when the cycle has lots, cancelled ones
                            ' included, since that count has no status filter. Dates, surface,
                            ' budget, comments and the active flag may change regardless.
                            If rd.GetInt32(2) > 0 AndAlso cambiaAsignacion Then
                                Throw New InvalidOperationException("El código " & rd.GetString(3) & " ya tiene " & rd.GetInt32(2) & " cosecha(s): no cambia de código, rancho, sector ni producto.")
                            End If
                        End Using
                    End Using
                    Using cmd As New NpgsqlCommand("UPDATE agr_ciclos_cultivo SET codigo = @c, unidad_productiva_id = @u, articulo_id = @a, superficie_ha = @sup, fecha_siembra = @fs," & vbCrLf &
                        "  fecha_pronosticada = @fp, fecha_cierre = @fc, presupuesto = @pre, comentarios = @com, activo = @act WHERE id = @id", cn, tx)
                        cmd.Parameters.AddWithValue("@id", cicloId)
                        ParametrosCiclo(cmd, codigo, unidad, c)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                ' Reread before commit, inside the transaction, so the returned object carries
                ' stored values and joined names exactly as saved.
                Dim resultado = ObtenerCiclo(cn, tx, cicloId)
                tx.Commit()
                Return resultado
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Dereferences ArticuloId and FechaSiembra with .Value, so callers must validate both first.
    ''' Dates are stored without time, and blank comments become NULL.
    ''' </summary>
    Private Sub ParametrosCiclo(cmd As NpgsqlCommand, codigo As String, unidad As Integer, c As CicloAgricolaDTO)
        cmd.Parameters.AddWithValue("@c", codigo)
        cmd.Parameters.AddWithValue("@u", unidad)
        cmd.Parameters.AddWithValue("@a", c.ArticuloId.Value)
        cmd.Parameters.AddWithValue("@sup", c.Superficie)
        cmd.Parameters.AddWithValue("@fs", c.FechaSiembra.Value.Date)
        cmd.Parameters.AddWithValue("@fp", If(c.FechaPronosticada Is Nothing, CObj(DBNull.Value), c.FechaPronosticada.Value.Date))
        cmd.Parameters.AddWithValue("@fc", If(c.FechaCierre Is Nothing, CObj(DBNull.Value), c.FechaCierre.Value.Date))
        cmd.Parameters.AddWithValue("@pre", c.Presupuesto)
        cmd.Parameters.AddWithValue("@com", If(String.IsNullOrWhiteSpace(c.Comentarios), CObj(DBNull.Value), c.Comentarios.Trim()))
        cmd.Parameters.AddWithValue("@act", c.Activo)
    End Sub

    Public Function ObtenerCiclo(id As Integer) As CicloAgricolaDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return ObtenerCiclo(cn, Nothing, id)
        End Using
    End Function

    ''' <summary>
    ''' COALESCE(u.padre_id, u.id) yields the rancho id both for cycles on a sector and for cycles
    ''' on the rancho itself. The sector columns come back NULL or '' in the second case. Throws
    ''' when the id is missing or belongs to another company.
    ''' </summary>
    Private Function ObtenerCiclo(cn As NpgsqlConnection, tx As NpgsqlTransaction, id As Integer) As CicloAgricolaDTO
        Using cmd As New NpgsqlCommand("SELECT c.id, c.codigo, COALESCE(u.padre_id, u.id), COALESCE(r.nombre, u.nombre, ''), c.articulo_id, COALESCE(a.nombre_corto, a.descripcion, '')," & vbCrLf &
            "  CASE WHEN u.padre_id IS NOT NULL THEN u.id END, CASE WHEN u.padre_id IS NOT NULL THEN u.nombre ELSE '' END," & vbCrLf &
            "  c.fecha_siembra, c.fecha_pronosticada, c.fecha_cierre, c.superficie_ha, c.presupuesto, COALESCE(c.comentarios, ''), c.activo," & vbCrLf &
            "  (SELECT count(*) FROM agr_lotes l WHERE l.ciclo_id = c.id)::int, COALESCE((SELECT sum(l.cajas) FROM agr_lotes l WHERE l.ciclo_id = c.id AND l.estatus <> 'CANCELADA'), 0)" & vbCrLf &
            "FROM agr_ciclos_cultivo c" & vbCrLf &
            "LEFT JOIN agr_unidades_productivas u ON u.id = c.unidad_productiva_id" & vbCrLf &
            "LEFT JOIN agr_unidades_productivas r ON r.id = u.padre_id" & vbCrLf &
            "LEFT JOIN cat_articulos a ON a.id = c.articulo_id" & vbCrLf &
            "WHERE c.id = @id AND c.empresa_id = @empresa", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Throw New InvalidOperationException("No existe el código de cultivo " & id & ".")
                Return New CicloAgricolaDTO() With {.Id = rd.GetInt32(0), .Codigo = rd.GetString(1),
                    .RanchoId = If(rd.IsDBNull(2), New Integer?, rd.GetInt32(2)), .Rancho = rd.GetString(3),
                    .ArticuloId = If(rd.IsDBNull(4), New Integer?, rd.GetInt32(4)), .Producto = rd.GetString(5),
                    .SectorId = If(rd.IsDBNull(6), New Integer?, rd.GetInt32(6)), .Sector = rd.GetString(7),
                    .FechaSiembra = If(rd.IsDBNull(8), New Date?, rd.GetDateTime(8)),
                    .FechaPronosticada = If(rd.IsDBNull(9), New Date?, rd.GetDateTime(9)),
                    .FechaCierre = If(rd.IsDBNull(10), New Date?, rd.GetDateTime(10)),
                    .Superficie = rd.GetDecimal(11), .Presupuesto = rd.GetDecimal(12), .Comentarios = rd.GetString(13),
                    .Activo = rd.GetBoolean(14), .Lotes = rd.GetInt32(15), .CajasCosechadas = rd.GetDecimal(16)}
            End Using
        End Using
    End Function

End Module
