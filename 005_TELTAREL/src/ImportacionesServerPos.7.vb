' Imports branches with their warehouses, and journal entries, from a source PostgreSQL schema
' read through cnPg into the system's tables written through cnMy. The branch import reads every
' source branch and its warehouses into memory first. It then takes one of two paths: bind a
' single declared source branch to the company's main branch, or upsert every source branch into
' the catalog after recycling one unused generic system branch. The journal import first builds an
' account-code lookup. It then walks each four-digit-suffixed partition table, deletes entries it
' imported earlier under the same numbers, and regroups scanned rows by entry number before
' handing each group to GrabarPolizaImportada. Both functions report counts through
' ResultadoImportacionDTO.Mensaje, and the journal import needs the account catalog loaded
' beforehand.
Imports Npgsql

Partial Public Module ImportacionesServerPos

    ''' <summary>
    ''' Sucursales y almacenes de Kepler. Maestro real = k95.kdms (sucursales) y
    ''' k95.kdiq (almacenes); se excluye la sucursal 99 (Transito).
    '''
    ''' Si la empresa no tiene sucursal de Kepler declarada en kep_equivalencias
    ''' (EMPRESA) y solo entra UNA sucursal de Kepler, se declara sola.
    ''' Con sucursal declarada, solo esa se liga a la sucursal principal de la empresa,
    ''' con su almacen principal (clave 1).
    ''' Sin declaracion, todas las sucursales van a catalogo, cada una con su almacen
    ''' principal; la primera recicla la sucursal vacia del sistema, si la hay.
    ''' </summary>
    Private Function ImportarSucursalesAlmacenes(
        cnPg As NpgsqlConnection,
        cnMy As NpgsqlConnection,
        empresaId As Integer) As ResultadoImportacionDTO

        ' 1) Maestro real desde pg: kdms (todas las sucursales, excluido 99=Transito) +
        ' kdiq (sus almacenes, y a que sucursal pertenece).
        Dim dtSuc As New List(Of (Id As String, Nombre As String, Domicilio As String,
                                  CP As String, Tel As String))
        ' Blank keys and key '99' are filtered out in SQL, so no later step sees them. ORDER BY c1
        ' makes dtSuc(0) and the first branch of the catalog path deterministic; because the order
        ' is by string, '10' sorts before '2'.
        Using cmd = New NpgsqlCommand("
            SELECT c1, c2, c4, c5, c9, c10
            FROM k95.kdms
            WHERE c1 IS NOT NULL AND trim(c1) <> '' AND trim(c1) <> '99'
            ORDER BY c1", cnPg)
            Using r = cmd.ExecuteReader
                While r.Read
                    ' c1 cannot be NULL here because of the WHERE clause, so it is read without an
                    ' IsDBNull check.
                    Dim clave As String = r.GetString(0).Trim
                    Dim nombre As String = If(r.IsDBNull(1), "", r.GetString(1).Trim)
                    Dim dom1 As String = If(r.IsDBNull(2), "", r.GetString(2).Trim)
                    Dim dom2 As String = If(r.IsDBNull(3), "", r.GetString(3).Trim)
                    Dim cp As String = If(r.IsDBNull(4), "", r.GetString(4).Trim)
                    Dim tel As String = If(r.IsDBNull(5), "", r.GetString(5).Trim)
                    ' The two address parts are joined with one space and empty parts are skipped:
                    ' ("Av 1", "") gives "Av 1", and ("", "") gives "".
                    Dim domicilio As String = String.Join(" ", {dom1, dom2}.Where(Function(t) t <> ""))
                    ' A blank name falls back to "Sucursal " plus the key, so key "3" becomes
                    ' "Sucursal 3".
                    dtSuc.Add((
                        clave,
                        If(nombre = "", "Sucursal " & clave, nombre),
                        domicilio,
                        cp,
                        tel))
                End While
            End Using
        End Using
        ' The function stops before writing anything, so a source with no branches leaves the
        ' system tables untouched.
        If dtSuc.Count = 0 Then
            Return New ResultadoImportacionDTO With {
                .Exitoso = False, .Mensaje = "No se encontraron sucursales en k95.kdms."}
        End If

        ' Almacenes de kdiq, agrupados por su sucursal de Kepler.
        Dim dtAlm As New Dictionary(Of String, List(Of (Clave As String, Nombre As String)))
        ' The same branch filter applies here (no blanks, no '99'), and rows with a NULL warehouse
        ' column are excluded before reading.
        Using cmd = New NpgsqlCommand("
            SELECT c1, c2, c3
            FROM k95.kdiq
            WHERE c1 IS NOT NULL AND trim(c1) <> '' AND trim(c1) <> '99'
              AND c2 IS NOT NULL
            ORDER BY c1, c2", cnPg)
            Using r = cmd.ExecuteReader
                While r.Read
                    Dim skep As String = r.GetString(0).Trim
                    ' Rows whose code comes back empty from TextoCodigoPg are dropped by the
                    ' Continue below.
                    Dim alm As String = TextoCodigoPg(r, 1)
                    Dim nom As String = If(r.IsDBNull(2), "", r.GetString(2).Trim)
                    If alm = "" Then Continue While
                    ' The first warehouse seen for a branch creates its list; later ones append in
                    ' c2 order.
                    If Not dtAlm.ContainsKey(skep) Then
                        dtAlm(skep) = New List(Of (Clave As String, Nombre As String))
                    End If
                    dtAlm(skep).Add((alm, nom))
                End While
            End Using
        End Using

        ' 2) Sin sucursal de Kepler declarada y con una sola sucursal entrando, se declara sola.
        If ClaveKeplerEmpresa(cnMy, empresaId) = "" AndAlso dtSuc.Count = 1 Then
            ' The NOT EXISTS guard means a repeated run never adds a second EMPRESA row for the
            ' same company.
            Using cmdD = New NpgsqlCommand(
                "INSERT INTO kep_equivalencias (entidad, empresa_id, teltarel_id, clave_kepler, descripcion) " &
                "SELECT 'EMPRESA', @e, @suc, @c, 'Unica sucursal de Kepler (sin contar la 99): se declaro sola al importar' " &
                "WHERE NOT EXISTS (SELECT 1 FROM kep_equivalencias WHERE entidad='EMPRESA' AND empresa_id=@e)", cnMy)
                cmdD.Parameters.AddWithValue("@e", empresaId)
                ' teltarel_id receives the company's main branch id, which is the row the declared
                ' path later updates.
                cmdD.Parameters.AddWithValue("@suc", SistemaBootstrap.SucursalPrincipalDe(cnMy, empresaId))
                cmdD.Parameters.AddWithValue("@c", dtSuc(0).Id)
                cmdD.ExecuteNonQuery()
            End Using
        End If
        ' The key is read again after the possible insert, so a branch declared just above goes
        ' through the declared path in this same call.
        Dim cje As String = ClaveKeplerEmpresa(cnMy, empresaId)
        If cje <> "" Then
            ' The default ValueTuple has Id = Nothing, so Nothing here means the declared key is
            ' not among the branches read, including key '99', which was filtered out.
            Dim sk = dtSuc.FirstOrDefault(Function(x) x.Id = cje)
            If sk.Id Is Nothing Then
                Return New ResultadoImportacionDTO With {
                    .Exitoso = False,
                    .Mensaje = "La sucursal de Kepler de esta empresa (" & cje & ", en kep_equivalencias) no esta en k95.kdms."}
            End If
            ' The declared path only updates the existing main branch; it never inserts rows into
            ' sis_sucursales and forces activo to true.
            Dim suc01 As Integer = SistemaBootstrap.SucursalPrincipalDe(cnMy, empresaId)
            ' La sucursal principal de la empresa toma el encabezado de la sucursal de Kepler.
            Using cmd = New NpgsqlCommand(
                "UPDATE sis_sucursales SET nombre=@n, domicilio=@d, codigo_postal=@cp, telefono=@t, activo=true " &
                "WHERE id=@id AND empresa_id=@e", cnMy)
                cmd.Parameters.AddWithValue("@n", sk.Nombre)
                ' An empty address is replaced by a placeholder text, while an empty postal code
                ' or phone is stored as NULL rather than an empty string.
                cmd.Parameters.AddWithValue("@d", If(sk.Domicilio = "", "Domicilio por definir", sk.Domicilio))
                cmd.Parameters.AddWithValue("@cp", If(sk.CP <> "", CObj(sk.CP), DBNull.Value))
                cmd.Parameters.AddWithValue("@t", If(sk.Tel <> "", CObj(sk.Tel), DBNull.Value))
                cmd.Parameters.AddWithValue("@id", suc01)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.ExecuteNonQuery()
            End Using
            ' A branch with no warehouses gets an empty list, so alm1 below is the default tuple.
            Dim almSk = If(dtAlm.ContainsKey(sk.Id), dtAlm(sk.Id), New List(Of (Clave As String, Nombre As String)))
            ' Solo el almacen principal (clave 1), con el nombre que traiga kdiq si lo trae.
            Dim alm1 = almSk.FirstOrDefault(Function(x) x.Clave = "1")
            ' alm1.Nombre is Nothing when no warehouse has key "1"; If turns it into "", and the
            ' name is then generated further down. The list holds exactly this one entry.
            Dim almacenes As New List(Of (Clave As String, Nombre As String)) From {("1", If(alm1.Nombre, ""))}
            ' cntAj feeds only the message. For source warehouses 1, 2 and 3, cntAj is 2, and
            ' those two are not created.
            Dim cntAj As Integer = almSk.Where(Function(x) x.Clave <> "1").Count()
            For Each al In almacenes
                ' The warehouse code is the branch key, a dash and the warehouse key, e.g. "05-1".
                ' The conflict target is codigo alone, so an existing row with that code is moved
                ' to this branch and reactivated.
                Using cmd = New NpgsqlCommand(
                    "INSERT INTO cat_almacenes (sucursal_id,codigo,nombre,activo) VALUES (@s, @c, @n, true) " &
                    "ON CONFLICT (codigo) DO UPDATE SET nombre=EXCLUDED.nombre, sucursal_id=EXCLUDED.sucursal_id, activo=true", cnMy)
                    cmd.Parameters.AddWithValue("@s", suc01)
                    cmd.Parameters.AddWithValue("@c", sk.Id & "-" & al.Clave)
                    cmd.Parameters.AddWithValue("@n", If(al.Nombre = "", "Almacen " & al.Clave & " " & sk.Nombre, al.Nombre))
                    cmd.ExecuteNonQuery()
                End Using
            Next
            ' Every other branch read is reported as belonging to other companies, while
            ' FilasProcesadas stays at 1.
            Dim cntOtras As Integer = dtSuc.Count - 1
            Return New ResultadoImportacionDTO With {
                .Exitoso = True, .FilasProcesadas = 1,
                .Mensaje = "Sucursal " & sk.Id & " de Kepler ligada a la sucursal principal de la empresa (id " & suc01 & "), con su almacen principal " & sk.Id & "-1." & If(cntAj > 0, " " & cntAj & " almacen(es) mas de Kepler no se crearon: la existencia de Kepler es por sucursal y entra toda al principal.", "") & If(cntOtras > 0, " " & cntOtras & " sucursal(es) de Kepler son de otras empresas y no se trajeron.", "")}
        End If

        ' 3) Sin declaracion: se traen TODAS las sucursales de Kepler (a catalogo), cada una
        ' con su almacen principal.
        Dim nSuc As Integer = 0, nAlm As Integer = 0
        ' Holds the id of the system branch chosen for recycling; it stays Nothing when none
        ' qualifies.
        Dim suc1 As Integer? = Nothing
        Dim primera As Boolean = True

        ' The recycling search runs only on the first iteration, using the first branch in key
        ' order.
        For Each sk In dtSuc
            If primera Then
                ' La sucursal del sistema a reciclar: la primera generica sin ventas.
                Using cmd = New NpgsqlCommand("
                    SELECT s.id FROM sis_sucursales s
                     WHERE s.empresa_id=@e
                       AND (s.codigo IS NULL OR s.codigo='' OR s.codigo='SUC1' OR s.codigo ~ '^S[0-9]+$')
                       AND NOT EXISTS (SELECT 1 FROM ven_documentos d WHERE d.sucursal_id = s.id)
                     ORDER BY s.id LIMIT 1", cnMy)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    Dim ob = cmd.ExecuteScalar()
                    ' ExecuteScalar returns Nothing when LIMIT 1 finds no row, and in that case
                    ' nothing is recycled.
                    If ob IsNot Nothing Then suc1 = Convert.ToInt32(ob)
                End Using
                ' Recicla la sucursal vacia del sistema con el encabezado de Kepler y
                ' rebautiza sus almacenes genericos sin movimientos.
                If suc1.HasValue Then
                    ' The recycled branch takes the source key as its codigo, so the upsert below
                    ' hits this row through its (empresa_id, codigo) conflict instead of adding a
                    ' second branch.
                    Using cm0 = New NpgsqlCommand(
                        "UPDATE sis_sucursales SET codigo=@c::citext, nombre=@n, domicilio=@d, codigo_postal=@cp, telefono=@t WHERE id=@id", cnMy)
                        cm0.Parameters.AddWithValue("@c", sk.Id)
                        cm0.Parameters.AddWithValue("@n", sk.Nombre)
                        cm0.Parameters.AddWithValue("@d", If(sk.Domicilio = "", "Domicilio por definir", sk.Domicilio))
                        cm0.Parameters.AddWithValue("@cp", If(sk.CP <> "", CObj(sk.CP), DBNull.Value))
                        cm0.Parameters.AddWithValue("@t", If(sk.Tel <> "", CObj(sk.Tel), DBNull.Value))
                        cm0.Parameters.AddWithValue("@id", suc1.Value)
                        cm0.ExecuteNonQuery()
                    End Using
                    ' Only the lowest-id generic warehouse with no inventory movements is renamed
                    ' to "<key>-1". If none qualifies, the subquery yields NULL and no row
                    ' changes. The later codigo upsert then finds this renamed row.
                    Using cm1 = New NpgsqlCommand("
                        UPDATE cat_almacenes SET codigo=@c::citext, nombre=@n
                         WHERE id = (SELECT a.id FROM cat_almacenes a
                                      WHERE a.sucursal_id=@id
                                        AND (a.codigo='ALMACEN1' OR a.codigo='' OR a.codigo ~ '^ALM[0-9]+$')
                                        AND NOT EXISTS (SELECT 1 FROM inv_movimientos_inventario m WHERE m.almacen_id = a.id)
                                      ORDER BY a.id LIMIT 1)", cnMy)
                        cm1.Parameters.AddWithValue("@c", sk.Id & "-1")
                        ' This name is provisional: the warehouse upsert further down overwrites
                        ' nombre with the source name or "Almacen 1 <branch>".
                        cm1.Parameters.AddWithValue("@n", "Almacen " & sk.Nombre)
                        cm1.Parameters.AddWithValue("@id", suc1.Value)
                        cm1.ExecuteNonQuery()
                    End Using
                End If
                ' The flag is cleared even when nothing was recycled, so the search never repeats
                ' for later branches.
                primera = False
            End If

            ' catalogo: todas las sucursales entran.
            Using cmd = New NpgsqlCommand(
                "INSERT INTO sis_sucursales (empresa_id,codigo,nombre,domicilio,codigo_postal,telefono,activo) " &
                "VALUES (@e, @c, @n, @d, @cp, @t, true) " &
                "ON CONFLICT (empresa_id,codigo) DO UPDATE SET nombre=EXCLUDED.nombre, domicilio=EXCLUDED.domicilio, " &
                "codigo_postal=EXCLUDED.codigo_postal, telefono=EXCLUDED.telefono, activo=true", cnMy)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@c", sk.Id)
                cmd.Parameters.AddWithValue("@n", sk.Nombre)
                cmd.Parameters.AddWithValue("@d", If(sk.Domicilio = "", "Domicilio por definir", sk.Domicilio))
                cmd.Parameters.AddWithValue("@cp", If(sk.CP <> "", CObj(sk.CP), DBNull.Value))
                cmd.Parameters.AddWithValue("@t", If(sk.Tel <> "", CObj(sk.Tel), DBNull.Value))
                ' Because the upsert is keyed on (empresa_id, codigo), a rerun refreshes the
                ' header and reactivates the branch instead of duplicating it.
                cmd.ExecuteNonQuery()
            End Using
            ' nSuc counts both inserted and updated branches.
            nSuc += 1

            ' Cada sucursal crea su almacen principal (clave 1) con el nombre de kdiq si lo trae.
            Dim suc01 As Integer
            ' The id is read back by code because the upsert does not return it; the citext cast
            ' makes the code comparison case-insensitive.
            Using cmd = New NpgsqlCommand("SELECT id FROM sis_sucursales WHERE codigo=@c::citext AND empresa_id=@e", cnMy)
                cmd.Parameters.AddWithValue("@c", sk.Id)
                cmd.Parameters.AddWithValue("@e", empresaId)
                suc01 = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            Dim almSk = If(dtAlm.ContainsKey(sk.Id), dtAlm(sk.Id), New List(Of (Clave As String, Nombre As String)))
            Dim alm1 = almSk.FirstOrDefault(Function(x) x.Clave = "1")
            ' Same single-warehouse rule as the declared path: only key "1" is created, whatever
            ' other keys the branch has.
            Dim almacenes As New List(Of (Clave As String, Nombre As String)) From {("1", If(alm1.Nombre, ""))}
            For Each al In almacenes
                ' For branch "02" whose key-1 warehouse has no name, this gives codigo "02-1" and
                ' name "Almacen 1 " plus the branch name.
                Dim codAlm As String = sk.Id & "-" & al.Clave
                Dim nomAlm As String = If(al.Nombre = "", "Almacen " & al.Clave & " " & sk.Nombre, al.Nombre)
                Using cmd2 = New NpgsqlCommand(
                    "INSERT INTO cat_almacenes (sucursal_id,codigo,nombre,activo) VALUES (@s, @c, @n, true) " &
                    "ON CONFLICT (codigo) DO UPDATE SET nombre=EXCLUDED.nombre, sucursal_id=EXCLUDED.sucursal_id, activo=true", cnMy)
                    cmd2.Parameters.AddWithValue("@s", suc01)
                    cmd2.Parameters.AddWithValue("@c", codAlm)
                    cmd2.Parameters.AddWithValue("@n", nomAlm)
                    cmd2.ExecuteNonQuery()
                End Using
                ' Exactly one warehouse is counted per branch, so nAlm ends equal to nSuc.
                nAlm += 1
            Next
        Next

        ' FilasProcesadas reports branches, not warehouses.
        Return New ResultadoImportacionDTO With {
            .Exitoso = True,
            .Mensaje = nSuc & " sucursal(es) y " & nAlm & " almacen(es) importados/actualizados (maestro real kdms/kdiq, excluye sucursal 99=Transito).",
            .FilasProcesadas = nSuc}
    End Function


    ''' <summary>
    ''' Polizas contables directas de origen Kepler (k95.kdc2AAAA) de la sucursal de
    ''' Kepler de la empresa. Las filas se agrupan por poliza (c1); el importe del
    ''' renglon sale de c9 y, si viene en 0, de c5. El tipo (DIARIO/INGRESOS/EGRESOS)
    ''' lo manda la letra de c8. Los renglones sin cuenta en el catalogo se omiten.
    ''' </summary>
    Private Function ImportarPolizasContables(
        cnPg As NpgsqlConnection,
        cnMy As NpgsqlConnection,
        empresaId As Integer) As ResultadoImportacionDTO

        ' An empty key means the company has no declared source branch, and nothing is imported.
        Dim skSuc As String = SucursalKeplerDeEmpresa(cnMy, empresaId)
        If skSuc = "" Then
            Return New ResultadoImportacionDTO With {.Exitoso = False,
                .Mensaje = "La empresa no tiene sucursal de Kepler en kep_equivalencias.",
                .FilasProcesadas = 0}
        End If

        ' Mapa cuenta -> id: por el codigo del catalogo y por la equivalencia de Kepler.
        Dim dicCta As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' Keys compare case-insensitively through the dictionary comparer; a repeated code keeps
        ' the last id read.
        Using cmdC = New NpgsqlCommand("SELECT codigo, id FROM tes_cuentas_contables", cnMy)
            Using r = cmdC.ExecuteReader
                While r.Read
                    dicCta(r.GetString(0)) = r.GetInt32(1)
                End While
            End Using
        End Using
        ' Each mapping adds the source account key as a second key pointing to the same id, but
        ' only when its system code already exists in the catalog.
        Using cmdE = New NpgsqlCommand("SELECT clave_kepler, teltarel_codigo FROM kep_equivalencias WHERE entidad='CUENTA'", cnMy)
            Using r = cmdE.ExecuteReader
                While r.Read
                    Dim codigo As String = r.GetString(1)
                    If dicCta.ContainsKey(codigo) Then
                        dicCta(r.GetString(0)) = dicCta(codigo)
                    End If
                End While
            End Using
        End Using
        ' Mappings can only add keys when the catalog has rows, so an empty dictionary means an
        ' empty catalog.
        If dicCta.Count = 0 Then
            Return New ResultadoImportacionDTO With {.Exitoso = False,
                .Mensaje = "Corre primero CUENTAS_CONTABLES: sin catalogo no hay donde colgar las polizas.",
                .FilasProcesadas = 0}
        End If

        ' Todas las particiones kdc2.
        Dim tablas As New List(Of String)
        ' The partition names come from information_schema and must match the four-digit pattern;
        ' they are later concatenated into the SQL text.
        Using cmdT = New NpgsqlCommand(
            "SELECT table_name FROM information_schema.tables " &
            "WHERE table_schema='k95' AND table_name ~ '^kdc2[0-9]{4}$' ORDER BY table_name", cnPg)
            Using r = cmdT.ExecuteReader
                While r.Read
                    tablas.Add(r.GetString(0))
                End While
            End Using
        End Using

        ' nGrab counts saved entries, nRen accepted lines, nSinCta lines skipped for lacking an
        ' account, and nDesc entries that GrabarPolizaImportada rejected.
        Dim nGrab As Integer = 0, nRen As Integer = 0
        Dim nSinCta As Integer = 0, nDesc As Integer = 0
        For Each tabla As String In tablas
            ' Idempotente: re-importa las polizas de Kepler sin duplicar, limpiandolas antes.
            ' Solo las de origen KEPLER; las capturadas en el sistema nuevo no se tocan. Only the
            ' entries of this table whose number this branch's rows carry are cleaned, so those
            ' another company imported from its own branch stay.
            Dim numeros As New List(Of Integer)
            ' This uses the same branch and non-blank-c3 filter as the scan below, so the numbers
            ' cleaned are exactly the numbers about to be reimported.
            Using cmdNum = New NpgsqlCommand(
                "SELECT DISTINCT c1 FROM k95." & tabla & " WHERE trim(c14)=@s AND coalesce(trim(c3),'')<>''", cnPg)
                cmdNum.Parameters.AddWithValue("@s", skSuc)
                Using r = cmdNum.ExecuteReader
                    While r.Read
                        numeros.Add(Convert.ToInt32(r.GetValue(0)))
                    End While
                End Using
            End Using
            ' Detail rows are deleted before their headers. Both are matched by origin KEPLER, the
            ' table name as origen_tipo and the entry number as origen_id. An empty array matches
            ' nothing, so a table with no rows for this branch deletes nothing.
            Using cmdLim = New NpgsqlCommand(
                "DELETE FROM tes_polizas_detalle WHERE poliza_id IN (SELECT id FROM tes_polizas WHERE origen_modulo = 'KEPLER' AND origen_tipo = @t AND origen_id = ANY(@n)); " &
                "DELETE FROM tes_polizas WHERE origen_modulo = 'KEPLER' AND origen_tipo = @t AND origen_id = ANY(@n)", cnMy)
                cmdLim.Parameters.AddWithValue("@t", tabla)
                cmdLim.Parameters.AddWithValue("@n", numeros.ToArray())
                cmdLim.ExecuteNonQuery()
            End Using
            ' polAct = -1 marks that no entry is open, so the first row never triggers a flush.
            Dim polAct As Integer = -1
            Dim renglones As New List(Of (CuentaId As Integer, Debe As Decimal, Haber As Decimal, Concepto As String))
            Dim fecha As DateTime = DateTime.Today
            Dim tipo As String = "DIARIO"
            Dim concepto As String = ""
            ' The amount is c9 unless c9 is 0 or NULL, in which case c5 is used: c9 = 0 and c5 =
            ' 150 gives 150. ORDER BY c1 keeps each entry's rows together, which the grouping
            ' relies on.
            Using cmdScan = New NpgsqlCommand(
                "SELECT c1, c2, c3, c4, COALESCE(NULLIF(c9,0), c5) imp, c6, c8 FROM k95." & tabla &
                " WHERE trim(c14)=@s AND coalesce(trim(c3),'')<>'' ORDER BY c1", cnPg)
                cmdScan.Parameters.AddWithValue("@s", skSuc)
                Using r = cmdScan.ExecuteReader
                    While r.Read
                        Dim nPol As Integer = Convert.ToInt32(r.GetValue(0))
                        ' A change of number flushes the previous entry. An entry where every line
                        ' lacked an account is dropped without counting in nGrab or nDesc.
                        If nPol <> polAct AndAlso polAct >= 0 Then
                            If renglones.Count > 0 Then
                                If GrabarPolizaImportada(cnMy, fecha, tipo, concepto, tabla, polAct, renglones) Then
                                    nGrab += 1
                                Else
                                    nDesc += 1
                                End If
                            End If
                            renglones.Clear()
                            concepto = ""
                        End If
                        polAct = nPol
                        ' Date and type are overwritten on every row, so an entry is saved with
                        ' the values from its last row.
                        fecha = Convert.ToDateTime(r.GetValue(1))
                        Dim letra As String = If(r.IsDBNull(6), "D", r.GetString(6).Trim.ToUpperInvariant)
                        tipo = If(letra = "I", "INGRESOS", If(letra = "E", "EGRESOS", "DIARIO"))
                        Dim cuenta As String = r.GetString(2).Trim
                        ' Side "C" goes to Debe and "A" to Haber. NULL is read as "C", and any
                        ' other letter yields a line with both amounts at zero.
                        Dim lado As String = If(r.IsDBNull(3), "C", r.GetString(3).Trim.ToUpperInvariant)
                        Dim importe As Decimal = ParseDecimalPg(r, 4)
                        Dim texto As String = If(r.IsDBNull(5), "", r.GetString(5).Trim)
                        ' The entry's concept is the first non-empty text among its rows,
                        ' including rows later skipped for lacking an account.
                        If concepto = "" Then concepto = texto
                        Dim ctaId As Integer = 0
                        If Not dicCta.TryGetValue(cuenta, ctaId) Then
                            nSinCta += 1
                        Else
                            renglones.Add((ctaId, If(lado = "C", importe, 0D), If(lado = "A", importe, 0D), texto))
                            nRen += 1
                        End If
                    End While
                End Using
            End Using
            ' The last entry of each table is still open when the reader ends, so it is flushed
            ' here.
            If polAct >= 0 AndAlso renglones.Count > 0 Then
                If GrabarPolizaImportada(cnMy, fecha, tipo, concepto, tabla, polAct, renglones) Then
                    nGrab += 1
                Else
                    nDesc += 1
                End If
            End If
        Next

        Dim resKep As New ResultadoImportacionDTO
        resKep.Exitoso = True
        ' Unbalanced and account-less counts are added to the message only when greater than zero.
        resKep.Mensaje = nGrab & " poliza(s) con " & nRen & " renglon(es) importadas de la sucursal " & skSuc &
            If(nDesc > 0, ". " & nDesc & " NO se importaron por quedar descuadradas", "") &
            If(nSinCta > 0, ". " & nSinCta & " renglones sin cuenta en el catalogo (cuenta no usada por esta empresa).", ".")
        ' FilasProcesadas counts saved entries, not lines.
        resKep.FilasProcesadas = nGrab
        Return resKep
    End Function

End Module
