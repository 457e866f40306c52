Imports Npgsql

Partial Public Module ImportacionesServerPos

#Region "GENERACION DE POLIZAS (comprobantes de cargas variables)"
    ' Intercambio de polizas con Kepler: el catalogo de cuentas viene de kdc1YY y las polizas de kdc2YY.
    ' Cada poliza se graba con su cabecera (tes_polizas) y sus lineas de cargo/abono (tes_polizas_detalle).

    ''' Crea la poliza y su detalle. Revisa que la poliza salga cuadrada (los cargos deben ser iguales a
    ''' los abonos). Regresa True si la poliza se creo, False si no trae lineas o no cuadro (no se crea nada).
    Private Function GrabarPolizaImportada(cnMy As NpgsqlConnection, fecha As Date, tipo As String, concepto As String, periodo As String, numero As Integer, lineas As List(Of (CuentaId As Integer, Cargo As Decimal, Abono As Decimal, Concepto As String))) As Boolean
        ' With no lines nothing is written. The balance check below also returns False before any
        ' row is created.
        If lineas.Count = 0 Then Return False
        ' Revisar que la poliza salga cuadrada (cargos = abonos) antes de crear la cabecera y sus renglones.
        If Math.Round(lineas.Sum(Function(l) l.Cargo) - lineas.Sum(Function(l) l.Abono), 2) <> 0D Then Return False
        Dim polizaId As Long = 0
        ' Header and detail lines share one transaction. If any insert throws, the Using disposes
        ' the transaction without Commit and it rolls back, so a poliza is never left with only
        ' some of its lines.
        Using tx = cnMy.BeginTransaction()
            ' usuario_id: el usuario en sesion.
            Using cmd As New NpgsqlCommand("INSERT INTO tes_polizas (tipo, fecha, concepto, origen_modulo, origen_tipo, origen_id, estatus, usuario_id) VALUES (@t, @f, @c, 'KEPLER', @per, @num, 'CONTABILIZADA', @usr) RETURNING id", cnMy, tx)
                cmd.Parameters.AddWithValue("@usr", Sesion.UsuarioActualID)
                cmd.Parameters.AddWithValue("@t", tipo)
                cmd.Parameters.AddWithValue("@f", fecha)
                ' A missing concept (Nothing also equals "" in VB) becomes "Poliza
                ' <periodo>-<numero>". For example, periodo "07" and numero 15 give "Poliza
                ' 07-15".
                cmd.Parameters.AddWithValue("@c", If(concepto = "", "Poliza " & periodo & "-" & numero, concepto))
                cmd.Parameters.AddWithValue("@per", periodo)
                ' origen_id takes the number as a Long.
                cmd.Parameters.AddWithValue("@num", CLng(numero))
                ' RETURNING id supplies the header id that every detail row references as
                ' poliza_id.
                polizaId = Convert.ToInt64(cmd.ExecuteScalar())
            End Using
            For Each l In lineas
                Using cmd As New NpgsqlCommand("INSERT INTO tes_polizas_detalle (poliza_id, cuenta_contable_id, cargo, abono, concepto) VALUES (@p,@c,@ca,@ab,@co)", cnMy, tx)
                    cmd.Parameters.AddWithValue("@p", polizaId)
                    cmd.Parameters.AddWithValue("@c", l.CuentaId)
                    cmd.Parameters.AddWithValue("@ca", l.Cargo)
                    cmd.Parameters.AddWithValue("@ab", l.Abono)
                    cmd.Parameters.AddWithValue("@co", l.Concepto)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            tx.Commit()
        End Using
        ' True is reached only after Commit.
        Return True
    End Function

    ' Llave de la sucursal de Kepler (kdc60) ligada a la empresa TELTAREL vía la equivalencia EMPRESA.
    Private Function SucursalKeplerDeEmpresa(cnMy As NpgsqlConnection, empresaId As Integer) As String
        ' Any failure, including a missing table, is swallowed and ends in "". Callers cannot tell
        ' it apart from an empresa with no link.
        Try
            Using cmd As New NpgsqlCommand("SELECT clave_kepler FROM kep_equivalencias WHERE entidad='EMPRESA' AND empresa_id=@e AND activo LIMIT 1", cnMy)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Dim o = cmd.ExecuteScalar()
                ' A NULL clave_kepler also falls through to "".
                If o IsNot Nothing AndAlso Not TypeOf o Is DBNull Then Return Convert.ToString(o).Trim()
            End Using
        Catch
        End Try
        Return ""
    End Function

#End Region

#Region "PASO PREVIO DE IMPORTACION: CUENTAS CONTABLES DE KEPLER (KDC1xx) -> cat.tes_cuentas_contables"
    ' Mantiene actualizado el catalogo de cuentas contables a partir del catalogo de Kepler (k95.kdc1xx),
    ' recreando el arbol padre-hijo segun la estructura del codigo (111-01 cuelga de 111).
    ' Solo entran las cuentas con movimiento en la sucursal de Kepler ligada a la empresa (y sus ancestros).
    ' Las cuentas de cliente que en Kepler cuelgan de 115 Inventario (115-XX no numericas) se llevan a 105 Clientes
    ' y quedan registradas en kep_equivalencias.

    Private Function ImportarCuentasContables(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        ' If no kdc1NN table has rows, nothing is written and the import reports failure.
        Dim tabla = TablaCatalogoContableKepler(cnPg)
        If tabla = "" Then Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "No se encontro catalogo de cuentas en Kepler (kdc1YY sin filas).", .FilasProcesadas = 0}
        Dim cuentas As New List(Of (Codigo As String, Descripcion As String))
        ' The table name comes from TablaCatalogoContableKepler, so it always matches kdc1
        ' followed by two digits.
        Using cmd As New NpgsqlCommand("SELECT c1, c2 FROM k95." & tabla & " WHERE c1 IS NOT NULL AND trim(c1) <> '' ORDER BY length(trim(c1)), c1", cnPg)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim codigo = rd.GetString(0).Trim()
                    Dim desc = If(rd.IsDBNull(1), "", rd.GetString(1)).Trim()
                    ' A blank description falls back to the account code.
                    If desc = "" Then desc = codigo
                    cuentas.Add((codigo, desc))
                End While
            End Using
        End Using
        ' No recrear cuentas huerfanas: solo las que tienen movimiento (o son ancestro de una con movimiento).
        Dim conMovimiento = CuentasConMovimiento(cnPg, cnMy, empresaId)
        Dim omitidasSinMov As Integer = 0
        ' Nothing means the accounts with movement could not be determined. In that case the whole
        ' catalog is kept.
        If conMovimiento IsNot Nothing Then
            Dim filtrado As New List(Of (Codigo As String, Descripcion As String))
            For Each c In cuentas
                If conMovimiento.Contains(c.Codigo) Then
                    filtrado.Add(c)
                Else
                    omitidasSinMov += 1
                End If
            Next
            cuentas = filtrado
        End If
        ' Reclasificar la cartera de clientes: las subcuentas no numericas de 115 pasan a 105 CLIENTES.
        Dim reclasificadas As New List(Of (Origen As String, Destino As String))
        For i = 0 To cuentas.Count - 1
            Dim cta = cuentas(i).Codigo
            ' Length > 4 guarantees a segment after "115-". Substring keeps deeper segments, so
            ' "115-ABC-01" becomes "105-ABC-01" and still hangs under "105-ABC".
            If cta.Length > 4 AndAlso cta.StartsWith("115-", StringComparison.OrdinalIgnoreCase) Then
                Dim hijo = cta.Substring(4)
                ' Only subaccounts whose first character is not a digit move. "115-ABC" goes to
                ' "105-ABC", while "115-01" stays under 115.
                If hijo.Length > 0 AndAlso Not Char.IsDigit(hijo(0)) Then
                    Dim destino = "105-" & hijo
                    reclasificadas.Add((cta, destino))
                    cuentas(i) = (destino, cuentas(i).Descripcion)
                End If
            End If
        Next
        ' Garantiza que la raiz de clientes (105 Clientes), padre de las cuentas reclasificadas, exista.
        If reclasificadas.Count > 0 AndAlso Not cuentas.Any(Function(x) x.Codigo = "105") Then cuentas.Insert(0, ("105", "Clientes"))
        ' Primero por longitud (menos largo primero) y luego por codigo: cada padre queda sembrado antes que sus hijos.
        cuentas = cuentas.OrderBy(Function(x) x.Codigo.Length).ThenBy(Function(x) x.Codigo).ToList()
        ' Codigos que son padre de otra cuenta (prefijo hasta el ultimo guion): son de agrupacion; los demas aceptan movimientos.
        Dim codigosConHijos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Each code marks its immediate prefix as a grouping account. For example, "111-01" marks
        ' "111". A code without '-' marks nothing.
        For Each c In cuentas
            Dim pos = c.Codigo.LastIndexOf("-"c)
            If pos > 0 Then codigosConHijos.Add(c.Codigo.Substring(0, pos))
        Next
        ' Si el padre natural del codigo no existe (p.ej. 390-00-01 con padre 390-00 inexistente), se sube al
        ' ancestro existente inmediato, no solo un nivel, para no dejarlo como raiz.
        Dim codigosExistentes As New HashSet(Of String)(cuentas.Select(Function(x) x.Codigo), StringComparer.OrdinalIgnoreCase)
        codigosConHijos.IntersectWith(codigosExistentes)
        Dim colgadasDeFaltante As Integer = 0
        Dim n As Integer = 0
        ' This loop depends on the length-then-code sort. The parent_id subselect only finds a
        ' parent that was already inserted, so a child seeded first would get a NULL parent.
        For Each c In cuentas
            ' The first segment drives the account type and codigo_agrupador_sat. For example,
            ' "390-00-01" gives "390".
            Dim raiz = c.Codigo.Split("-"c)(0)
            Dim padre As String = Nothing
            Dim pos = c.Codigo.LastIndexOf("-"c)
            If pos > 0 Then
                padre = c.Codigo.Substring(0, pos)
                If Not codigosExistentes.Contains(padre) Then
                    Dim ancestro = padre
                    ' The climb goes up one '-' segment at a time until it finds a code in the
                    ' list. If none is found it ends empty, and the account is not hung under any
                    ' imported code.
                    While ancestro <> "" AndAlso Not codigosExistentes.Contains(ancestro)
                        Dim p2 = ancestro.LastIndexOf("-"c)
                        ancestro = If(p2 > 0, ancestro.Substring(0, p2), "")
                    End While
                    ' This also counts accounts for which no ancestor was found at all.
                    If ancestro <> padre Then colgadasDeFaltante += 1
                    padre = ancestro
                End If
            End If
            Dim tipoCuenta = TipoCuentaPorRaiz(raiz)
            ' PASIVO, CAPITAL and INGRESOS are ACREEDORA. Everything else, including COSTOS,
            ' GASTOS and ORDEN, is DEUDORA.
            Dim naturaleza = If(tipoCuenta = "PASIVO" OrElse tipoCuenta = "CAPITAL" OrElse tipoCuenta = "INGRESOS", "ACREEDORA", "DEUDORA")
            ' This is an upsert on codigo, and it reactivates the row. COALESCE keeps the existing
            ' parent when the lookup finds none. The ::citext cast makes the parent match
            ' case-insensitively, like the HashSets above. There is no transaction, so if a row
            ' throws, the earlier rows stay written.
            Using cmd As New NpgsqlCommand("INSERT INTO tes_cuentas_contables (codigo,nombre,naturaleza,tipo_cuenta,acepta_movimientos,codigo_agrupador_sat,parent_id,activo) VALUES (@c,@n,@nat,@tipo,@acepta,@sat,(SELECT id FROM tes_cuentas_contables WHERE codigo=@padre::citext LIMIT 1),true) ON CONFLICT (codigo) DO UPDATE SET nombre=EXCLUDED.nombre, naturaleza=EXCLUDED.naturaleza, tipo_cuenta=EXCLUDED.tipo_cuenta, acepta_movimientos=EXCLUDED.acepta_movimientos, codigo_agrupador_sat=EXCLUDED.codigo_agrupador_sat, parent_id=COALESCE(EXCLUDED.parent_id, tes_cuentas_contables.parent_id), activo=true", cnMy)
                cmd.Parameters.AddWithValue("@c", c.Codigo)
                cmd.Parameters.AddWithValue("@n", c.Descripcion)
                cmd.Parameters.AddWithValue("@nat", naturaleza)
                cmd.Parameters.AddWithValue("@tipo", tipoCuenta)
                ' Grouping accounts (those that are a prefix of another code) do not accept
                ' movements.
                cmd.Parameters.AddWithValue("@acepta", Not codigosConHijos.Contains(c.Codigo))
                cmd.Parameters.AddWithValue("@sat", raiz)
                ' Root codes have no '-' and leave padre as Nothing, which is sent as "".
                cmd.Parameters.AddWithValue("@padre", If(padre, ""))
                cmd.ExecuteNonQuery()
            End Using
            n += 1
        Next
        ' Bitacora de equivalencias: las cuentas de cliente reclasificadas de 115 a 105 dejan su origen Kepler->destino TELTAREL.
        For Each r In reclasificadas
            ' ON CONFLICT DO NOTHING skips rows that hit a unique constraint, so a re-run does not
            ' fail on them. clave_kepler holds the original 115 code and teltarel_codigo holds the
            ' 105 code.
            Using cmd As New NpgsqlCommand("INSERT INTO kep_equivalencias (entidad, empresa_id, teltarel_codigo, clave_kepler, descripcion) VALUES ('CUENTA', @e, @dest, @orig, 'Reclasificada: en Kepler la cartera cuelga de 115 Inventario') ON CONFLICT DO NOTHING", cnMy)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@dest", r.Destino)
                cmd.Parameters.AddWithValue("@orig", r.Origen)
                cmd.ExecuteNonQuery()
            End Using
        Next
        Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = $"{n} cuenta(s) contables importadas desde k95.{tabla} ({codigosConHijos.Count} de agrupacion, {n - codigosConHijos.Count} de movimiento){If(omitidasSinMov > 0, $". {omitidasSinMov} descartadas por no tener movimiento en esta empresa", "")}{If(colgadasDeFaltante > 0, $". {colgadasDeFaltante} colgadas de un ancestro mas alto porque su padre no existe en el catalogo de Kepler", "")}{If(reclasificadas.Count > 0, $". {reclasificadas.Count} cuentas de cliente RECLASIFICADAS de 115 Inventario a 105 Clientes", "")}.", .FilasProcesadas = n}
    End Function

    ' Conjunto de codigos de cuenta con movimiento en las polizas de Kepler (todas las tablas kdc2YYYY) de la
    ' sucursal ligada a la empresa, mas los codigos de agrupacion que son prefijo de ellos.
    ' Regresa Nothing si no se puede determinar; en ese caso se importa todo el catalogo.
    Private Function CuentasConMovimiento(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As HashSet(Of String)
        Dim sucKep = SucursalKeplerDeEmpresa(cnMy, empresaId)
        ' Without a linked Kepler branch the caller imports the whole catalog.
        If sucKep = "" Then Return Nothing
        Dim tablas As New List(Of String)
        ' Only tables named kdc2 followed by four digits are read.
        Using cmd As New NpgsqlCommand("SELECT table_name FROM information_schema.tables WHERE table_schema='k95' AND table_name ~ '^kdc2[0-9]{4}$' ORDER BY table_name", cnPg)
            Using rd = cmd.ExecuteReader()
                While rd.Read() : tablas.Add(rd.GetString(0)) : End While
            End Using
        End Using
        If tablas.Count = 0 Then Return Nothing
        Dim conMov As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' c14 is matched against the branch and c3 is the account code. All branches share the
        ' single @s parameter, and UNION removes duplicates across tables.
        Dim unidas = tablas.Select(Function(t) "SELECT DISTINCT trim(c3) cta FROM k95." & t & " WHERE trim(c14)=@s AND coalesce(trim(c3),'')<>''")
        Dim sqlCta = String.Join(" UNION ", unidas)
        Using cmd As New NpgsqlCommand(sqlCta, cnPg)
            cmd.Parameters.AddWithValue("@s", sucKep)
            Using rd = cmd.ExecuteReader()
                While rd.Read() : conMov.Add(rd.GetString(0)) : End While
            End Using
        End Using
        ' No movement found is treated like "cannot determine", so the whole catalog is kept
        ' rather than an empty one.
        If conMov.Count = 0 Then Return Nothing
        Dim aceptados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each c In conMov
            aceptados.Add(c)
            Dim pos = c.LastIndexOf("-"c)
            Dim pad = c
            ' Every prefix is accepted, so "111-01-03" also adds "111-01" and "111". Ancestors of
            ' used accounts therefore survive the filter.
            While pos > 0
                pad = pad.Substring(0, pos) : aceptados.Add(pad) : pos = pad.LastIndexOf("-"c)
            End While
        Next
        Return aceptados
    End Function

    Private Function TablaCatalogoContableKepler(cnPg As NpgsqlConnection) As String
        ' DESC order means the highest-numbered kdc1NN table that has rows wins.
        Using cmd As New NpgsqlCommand("SELECT t.table_name FROM information_schema.tables t WHERE t.table_schema='k95' AND t.table_name ~ '^kdc1[0-9][0-9]$' ORDER BY t.table_name DESC", cnPg)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim t = rd.GetString(0)
                    ' The count runs on a cloned connection because the outer reader still holds
                    ' cnPg open. Npgsql does not run a second command on a connection while a
                    ' reader is active.
                    Using cn2 = cnPg.CloneWith(cnPg.ConnectionString)
                    Using c2 As New NpgsqlCommand("SELECT COUNT(*) FROM k95." & t, cn2)
                        c2.Connection.Open()
                        Dim n = Convert.ToInt32(c2.ExecuteScalar()) : c2.Connection.Close()
                        If n > 0 Then Return t
                    End Using
                    End Using
                End While
            End Using
        End Using
        ' Returns "" when no catalog table exists or all of them are empty.
        Return ""
    End Function

    ' Tipo de cuenta segun la raiz del codigo (primer segmento).
    Private Function TipoCuentaPorRaiz(raiz As String) As String
        Dim n As Integer = 0
        ' A non-numeric root is typed as ACTIVO.
        If Not Integer.TryParse(raiz, n) Then Return "ACTIVO"
        ' The ranges work by hundreds. Anything below 200 (negatives included) is ACTIVO, 390 is
        ' CAPITAL, 600–799 is GASTOS, and 800 or more is ORDEN.
        If n < 200 Then Return "ACTIVO"
        If n < 300 Then Return "PASIVO"
        If n < 400 Then Return "CAPITAL"
        If n < 500 Then Return "INGRESOS"
        If n < 600 Then Return "COSTOS"
        If n < 700 Then Return "GASTOS"
        If n < 800 Then Return "GASTOS"
        Return "ORDEN"
    End Function
#End Region

#Region "CATALOGOS OPERATIVOS DE KEPLER: vendedores, zonas y grupos de proveedor"
    Private Function ImportarVendedores(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        Dim n As Integer = 0
        Using cmd As New NpgsqlCommand("
            SELECT c2, c3, c4, c6
            FROM k95.kduv
            WHERE c2 IS NOT NULL AND trim(c2) <> ''", cnPg)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    Dim clave = rd.GetString(0).Trim()
                    Dim nombre = If(rd.IsDBNull(1), "", rd.GetString(1).Trim())
                    ' A blank name becomes "Vendedor " plus the code.
                    If nombre = "" Then nombre = "Vendedor " & clave
                    Dim pVenta = ParseDecimalPg(rd, 2)
                    Dim pCobranza = ParseDecimalPg(rd, 3)
                    ' This is an upsert per (empresa_id, codigo). Existing sellers are reactivated
                    ' and their name and commissions are overwritten.
                    Using w As New NpgsqlCommand("INSERT INTO cat_vendedores (empresa_id,codigo,nombre,activo,comision_porcentaje_venta,comision_porcentaje_cobranza) VALUES (@e, @c, @n, true, @pv, @pc) ON CONFLICT (empresa_id,codigo) DO UPDATE SET nombre=EXCLUDED.nombre, activo=true, comision_porcentaje_venta=EXCLUDED.comision_porcentaje_venta, comision_porcentaje_cobranza=EXCLUDED.comision_porcentaje_cobranza", cnMy)
                        w.Parameters.AddWithValue("@e", empresaId)
                        w.Parameters.AddWithValue("@c", clave)
                        w.Parameters.AddWithValue("@n", nombre)
                        w.Parameters.AddWithValue("@pv", pVenta)
                        w.Parameters.AddWithValue("@pc", pCobranza)
                        w.ExecuteNonQuery()
                    End Using
                    ' Updated rows are counted the same as new ones.
                    n += 1
                End While
            End Using
        End Using
        Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = $"{n} vendedor(es) importados/actualizados.", .FilasProcesadas = n}
    End Function

    ' Catalogos simples codigo+descripcion que en Kepler son globales (no cuelgan de una sucursal): grupos de
    ' proveedor (kdxj) y zonas (kdxk).
    Private Function ImportarZonasGruposProveedor(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        Dim grupos = ImportarTablaCodigoDescripcionGlobal(cnPg, cnMy, "kdxj", "cat_grupos_proveedores")
        Dim zonas = ImportarTablaCodigoDescripcionGlobal(cnPg, cnMy, "kdxk", "cat_zonas")
        ' FilasProcesadas is the sum of both catalogs.
        Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = $"{grupos} grupo(s) de proveedor y {zonas} zona(s) importados/actualizados.", .FilasProcesadas = grupos + zonas}
    End Function

#End Region

End Module
