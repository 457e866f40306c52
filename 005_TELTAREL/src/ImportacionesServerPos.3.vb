' Runs one named import routine that copies data from a PostgreSQL source server into the local
' database, and seeds a best-sellers ranking from the source's sales history. EjecutarRutina
' checks that prerequisite routines have run, opens both connections and dispatches by code to an
' importer. It then logs the outcome and returns a ResultadoImportacionDTO rather than throwing.
' ImportarMasVendidos reads the company's tope and day window and matches each source branch to
' local warehouses by name or code. For each matched branch it fetches an aggregated sales ranking
' and replaces that warehouse's ven_mas_vendidos rows with it.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Npgsql

Imports System.Text.Json.Nodes


Partial Public Module ImportacionesServerPos

    ''' <summary>
    ''' Single entry point for every routine. Only the production and two history routines receive
    ''' desde and hasta, and the others ignore them. Failures come back as a DTO with Exitoso =
    ''' False, never as an exception.
    ''' </summary>
    Public Function EjecutarRutina(codigo As String, empresaId As Integer, Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing) As ResultadoImportacionDTO
        ' dependencias: bloquear si falta correr primero una rutina de la que depende ésta
        Dim faltantes = ObtenerDependenciasFaltantesPgAdmin(codigo, ObtenerRutinasPgAdminAplicadas(empresaId))
        If faltantes.Count > 0 Then
            ' For example, if two prerequisites are missing, the message names both codes
            ' separated by a comma and nothing else runs.
            Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "Bloqueado: falta correr primero " & String.Join(", ", faltantes) & "."}
        End If

        ' corre normal: cada fila pasa por los recalculos/afectaciones como siempre
        LedgerCobranzaPos.ModoReconstruccionMasiva = False

        ' The start line is written outside the Try, so it is logged even when the connection
        ' settings below cannot be loaded.
        SistemaBootstrap.EscribirLogImportacion("RP_PGADMIN " & codigo & " - INICIO (empresa " & empresaId & ")")
        Try
            ' Settings come from the "RP_PGADMIN" import entry; any error reading them is caught
            ' by the handler at the end.
            Dim conf = ObtenerConexionImportacion("RP_PGADMIN")
            ' Timeout=60 en la cadena: con el servidor muy cargado la primera conexion
            ' podia exceder el default de Npgsql (15s) y abortaba la corrida.
            Dim cadena = $"Host={conf.Server};Port={conf.Puerto};Username={conf.Usuario};Password={conf.Password};Database={conf.BaseDatos};Timeout=60;"
            ' cnPg is the source server and cnMy the local database; despite its name, cnMy is
            ' also an NpgsqlConnection. Both are opened before dispatch, including for
            ' SALDOS_INICIALES_APLICAR, which receives neither.
            Using cnPg As New NpgsqlConnection(cadena)
                cnPg.Open()
                Using cnMy As NpgsqlConnection = Conexion.ObtenerConexion()
                    cnMy.Open()
                    Dim res As ResultadoImportacionDTO
                    ' Codes are compared as exact strings. The SAT, balance and logistics routines
                    ' are called without empresaId.
                    Select Case codigo
                        Case "LINEAS"
                            res = ImportarTablaCodigoDescripcion(cnPg, cnMy, "kdig", "cat_lineas_articulo", empresaId)
                        Case "GRUPOS"
                            res = ImportarTablaCodigoDescripcion(cnPg, cnMy, "kdif", "cat_grupos_articulo", empresaId)
                        Case "UNIDADES"
                            res = ImportarUnidadesMedida(cnPg, cnMy, empresaId)
                        Case "SUCURSALES_ALMACENES"
                            res = ImportarSucursalesAlmacenes(cnPg, cnMy, empresaId)
                        Case "ZONAS_GRUPOS_PROVEEDOR"
                            res = ImportarZonasGruposProveedor(cnPg, cnMy, empresaId)
                        Case "VENDEDORES"
                            res = ImportarVendedores(cnPg, cnMy, empresaId)
                        Case "CUENTAS_CONTABLES"
                            res = ImportarCuentasContables(cnPg, cnMy, empresaId)
                        Case "POLIZAS_CONTABLES"
                            res = ImportarPolizasContables(cnPg, cnMy, empresaId)
                        Case "PROVEEDORES"
                            res = ImportarProveedores(cnPg, cnMy, empresaId)
                        Case "PROVEEDORES_FISCAL"
                            res = ImportarProveedoresFiscal(cnPg, cnMy, empresaId)
                        Case "CLIENTES"
                            res = ImportarClientes(cnPg, cnMy, empresaId)
                        Case "ARTICULOS"
                            res = ImportarArticulos(cnPg, cnMy, empresaId)
                        Case "ARTICULOS_UNIDAD_ALTERNA"
                            res = ImportarArticulosUnidadAlterna(cnPg, cnMy, empresaId)
                        Case "EXISTENCIAS"
                            res = ImportarExistencias(cnPg, cnMy, empresaId)
                        Case "LIMITES_EXISTENCIAS"
                            res = ImportarLimitesExistencias(cnPg, cnMy, empresaId)
                        Case "PRECIOS_RANGO"
                            res = ImportarPreciosRango(cnPg, cnMy, empresaId)
                        Case "USUARIOS_CAJEROS"
                            res = ImportarUsuariosCajeros(cnPg, cnMy, empresaId)
                        Case "SAT_CLAVE_PROD_SERV"
                            res = ImportarSatClaveProdServ(cnPg, cnMy)
                        Case "SAT_CLAVE_UNIDAD"
                            res = ImportarSatClaveUnidad(cnPg, cnMy)
                        Case "SAT_OBJETO_IMPUESTO"
                            res = ImportarSatObjetoImpuesto(cnPg, cnMy)
                        Case "SAT_REGIMEN_FISCAL"
                            res = ImportarSatRegimenFiscal(cnPg, cnMy)
                        Case "SAT_USO_CFDI"
                            res = ImportarSatUsoCfdi(cnPg, cnMy)
                        Case "SAT_FORMA_PAGO"
                            res = ImportarSatFormaPago(cnPg, cnMy)
                        Case "SAT_PAIS"
                            res = ImportarSatPais(cnPg, cnMy)
                        Case "SALDOS_CXC"
                            res = ImportarSaldosCxc(cnPg, cnMy)
                        Case "SALDOS_CXP"
                            res = ImportarSaldosCxp(cnPg, cnMy)
                        Case "SALDOS_INICIALES_APLICAR"
                            res = AplicarSaldosIniciales(empresaId)
                        Case "LOGISTICA_CHOFERES"
                            res = ImportarLogisticaChoferes(cnPg, cnMy)
                        Case "LOGISTICA_VEHICULOS"
                            res = ImportarLogisticaVehiculos(cnPg, cnMy)
                        Case "LOGISTICA_EMBARQUES"
                            res = ImportarLogisticaEmbarques(cnPg, cnMy)
                        Case "LOGISTICA_GASTOS"
                            res = ImportarLogisticaGastos(cnPg, cnMy)
                        Case "ARTICULOS_SAT"
                            res = ImportarArticulosSat(cnPg, cnMy, empresaId)
                        Case "MAS_VENDIDOS"
                            res = ImportarMasVendidos(cnPg, cnMy, empresaId)
                        Case "RECETAS"
                            res = ImportarRecetas(cnPg, cnMy, empresaId)
                        Case "PRODUCCION_ORDENES"
                            res = ImportarOrdenesProduccion(cnPg, cnMy, empresaId, desde, hasta)
                        Case "HISTORIA_INVENTARIO"
                            res = ImportarHistoriaInventario(cnPg, cnMy, empresaId, desde, hasta)
                        Case "HISTORIA_DINERO"
                            res = ImportarHistoriaDinero(cnPg, cnMy, empresaId, desde, hasta)
                        Case "CUADRE_FOTO"
                            res = CuadrarContraFotoKepler(cnPg, cnMy, empresaId)
                        Case Else
                            ' An unknown code is reported as a failed result, so it reaches the
                            ' FIN log line but is never written to the Bitacora.
                            res = New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "Rutina desconocida: " & codigo}
                    End Select
                    ' Only successful runs go to the Bitacora; every run that gets this far is
                    ' logged with its message, successful or not.
                    If res.Exitoso Then Bitacora.RegistrarBitacora("IMPORTAR_RP_PGADMIN", codigo, empresaId, res.Mensaje)
                    SistemaBootstrap.EscribirLogImportacion("RP_PGADMIN " & codigo & " - FIN: " & res.Mensaje)
                    Return res
                End Using
            End Using
        Catch ex As Exception
            ' Any exception from the dispatched routine ends up here after both Using blocks have
            ' closed their connections. No transaction is opened in this method, so rows a routine
            ' wrote before the exception remain.
            SistemaBootstrap.EscribirLogImportacion("RP_PGADMIN " & codigo & " - ERROR: " & ex.Message)
            Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "Error: " & ex.Message}
        End Try
    End Function

    '══════════ mas vendidos: dato REAL de Kepler ══════════
    ' La tabla de ventas de Kepler (k95.kdm2/kdm1) es ENORME: no se cruza completa, se pide por sucursal
    ' solo la ventana de dias configurada, ya agrupada por articulo en el servidor y ordenada por veces vendida.
    ' TELTAREL guarda eso como PUNTO DE PARTIDA en ven_mas_vendidos (origen='IMPORTADO'); la logica nueva
    ' lo va ajustando despues.
    Private Function ImportarMasVendidos(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        ' primero se siembra la venta para reorden; su mensaje se agrega al resultado
        Dim msgSiembra = SembrarVentaParaReorden(cnPg, cnMy, empresaId)
        ' el tope y la ventana en dias salen de la configuracion de empresa
        Dim tope = 36
        ' These defaults apply when no configuration row with id=1 exists; COALESCE covers the
        ' case where the row exists but a column is null. The row is read by id=1, not by
        ' empresaId.
        Dim diasVentana = 90
        Using cmd = New NpgsqlCommand("SELECT COALESCE(mas_vendidos_tope,36), COALESCE(mas_vendidos_dias,90) FROM sis_empresa_configuracion WHERE id=1", cnMy)
            Using dr = cmd.ExecuteReader()
                If dr.Read() Then
                    tope = dr.GetInt32(0)
                    diasVentana = dr.GetInt32(1)
                End If
            End Using
        End Using

        ' A tope of zero or less skips the ranking but still reports success, because
        ' SembrarVentaParaReorden has already run and its message is appended. Otherwise tope only
        ' appears in the final message; it does not limit how many rows are inserted.
        If tope <= 0 Then
            Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = "La familia ""Mas vendidos"" esta apagada (tope 0): no se sembro el ranking." & msgSiembra, .FilasProcesadas = 0}
        End If

        ' 1) catalogo de sucursales de Kepler (k95.kdms) -> nombre y codigo
        Dim kepSuc As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Keys are the trimmed branch codes and values the trimmed names, with empty string for a
        ' null name. The dictionary ignores case, so codes differing only in case collapse and the
        ' last one read wins.
        Using cmd = New NpgsqlCommand("SELECT trim(c1), trim(COALESCE(c2,'')) FROM k95.kdms WHERE c1 IS NOT NULL AND trim(c1) <> ''", cnPg)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    kepSuc(dr.GetString(0)) = dr.GetString(1)
                End While
            End Using
        End Using

        ' 2) sucursales y almacenes en TELTAREL: por nombre y tambien por codigo
        Dim almPorNombre As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
        ' A name or code maps to a list because one local branch can own several active
        ' warehouses, and several branches may share a name.
        Dim almPorCodigo As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
        Dim todosAlms As New List(Of Integer)
        Using cmd = New NpgsqlCommand("SELECT COALESCE(s.codigo,''), s.nombre, a.id FROM cat_almacenes a JOIN sis_sucursales s ON s.id = a.sucursal_id
             WHERE a.activo" & Sesion.FragmentoFiltroEmpresa("s.empresa_id", False), cnMy)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim cod = dr.GetString(0).Trim()
                    Dim nom = dr.GetString(1).Trim()
                    Dim almId = dr.GetInt32(2)
                    ' Blank names and codes are not indexed, so an empty source name or code can
                    ' never match them.
                    If nom <> "" Then
                        If Not almPorNombre.ContainsKey(nom) Then almPorNombre(nom) = New List(Of Integer)
                        almPorNombre.Item(nom).Add(almId)
                    End If
                    If cod <> "" Then
                        If Not almPorCodigo.ContainsKey(cod) Then almPorCodigo(cod) = New List(Of Integer)
                        almPorCodigo.Item(cod).Add(almId)
                    End If
                    todosAlms.Add(almId)
                End While
            End Using
        End Using

        ' 3) emparejar cada sucursal de Kepler con sus almacenes TELTAREL
        ' (primero por nombre, luego por codigo; si solo hay una sucursal de cada lado, se emparejan entre si)
        ' (si el codigo es el mismo, sigue siendo la misma sucursal aunque se haya renombrado)
        Dim kepId As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
        ' Matching is by name first, then by code, then by a one-to-one fallback. The fallback
        ' needs one distinct TELTAREL name, which can still cover several almacenes. If two Kepler
        ' branches resolve to the same list, the later branch's DELETE replaces the earlier
        ' ranking.
        For Each par In kepSuc
            Dim lista As List(Of Integer) = Nothing
            ' Example: a source branch "01" named "Centro" takes the warehouses of a local branch
            ' named "centro" (case-insensitive). If no name matches, it takes those under local
            ' code "01"; failing both, it goes to the one-to-one fallback below.
            If par.Value <> "" AndAlso almPorNombre.ContainsKey(par.Value) Then
                lista = almPorNombre(par.Value)
            ElseIf almPorCodigo.ContainsKey(par.Key) Then
                lista = almPorCodigo(par.Key)
            ElseIf kepSuc.Count = 1 AndAlso almPorNombre.Count = 1 Then
                lista = almPorNombre.Values.First()
            End If
            If lista IsNot Nothing Then kepId(par.Key) = lista
        Next
        ' Returning here discards the seeding message, though the seeding itself has already been
        ' written.
        If kepId.Count = 0 Then
            Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "No se pudo emparejar ninguna sucursal de Kepler con las de TELTAREL (ni por nombre ni por codigo). Corre antes 'Sucursales y almacenes'."}
        End If

        ' 4) articulos de TELTAREL: codigo -> id
        Dim artId As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' Codes are trimmed to match the trimmed codes from the source query. Inactive articles
        ' are left out, so their codes are counted as skipped below.
        Using cmd = New NpgsqlCommand("SELECT codigo, id FROM cat_articulos WHERE activo" & Sesion.FragmentoFiltroEmpresa("empresa_id", False), cnMy)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    artId(dr.GetString(0).Trim()) = dr.GetInt32(1)
                End While
            End Using
        End Using

        '══════════ 5) por cada sucursal emparejada se pide a Kepler el ranking ya filtrado en el servidor:
        '            los ultimos diasVentana dias, agrupado por articulo y ordenado por veces vendida.
        Dim cantArts = 0
        ' cantSinArt is counted per branch, so a code missing from the catalogue that sold in two
        ' branches adds 2.
        Dim cantSinArt = 0
        Dim cantSucSinVentas = 0
        For Each kv In kepId
            Dim kepSucursal = kv.Key
            Dim destinos = kv.Value

            ' ranking por (sucursal de Kepler + articulo del catalogo) en la ventana de diasVentana dias;
            ' tope de 100000 filas solo como reventon.
            Dim top As New List(Of (Articulo As Integer, Veces As Integer, Cantidad As Decimal, Ultima As DateTime?))
            ' The detail rows are joined to their header on six key columns and restricted to the
            ' header types shown and to header dates within the last @d days. Rows are grouped by
            ' trimmed article code. veces counts detail lines, not distinct documents; articles
            ' with equal counts come back in no fixed order.
            Using cmd = New NpgsqlCommand("SELECT trim(d.c8) AS articulo, COUNT(*)::int AS veces, SUM(d.c9) AS cantidad, MAX(h.c9) AS ultima
                 FROM k95.kdm2 d
                   JOIN k95.kdm1 h ON h.c1=d.c1 AND h.c2=d.c2 AND h.c3=d.c3 AND h.c4=d.c4 AND h.c5=d.c5 AND h.c6=d.c6
                 WHERE h.c2='U' AND h.c3='D'
                   AND trim(h.c1) = @suc
                   AND h.c9 >= CURRENT_DATE - make_interval(days => @d)
                   AND d.c8 IS NOT NULL AND trim(d.c8) <> ''
                 GROUP BY trim(d.c8)
                 ORDER BY COUNT(*) DESC
                 LIMIT @t", cnPg)
                cmd.Parameters.AddWithValue("@suc", kepSucursal)
                cmd.Parameters.AddWithValue("@d", diasVentana)
                cmd.Parameters.AddWithValue("@t", 100000)
                ' The aggregation runs over a large table on the source, so the five-minute
                ' timeout replaces the default command timeout.
                cmd.CommandTimeout = 300
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' The code arrives already trimmed by the query, so it can be looked up
                        ' directly in artId.
                        Dim codigoKep = dr.GetString(0)
                        If Not artId.ContainsKey(codigoKep) Then
                            cantSinArt += 1
                            Continue While
                        End If
                        ' A null quantity sum becomes 0 and a null latest date stays Nothing, to
                        ' be written as NULL later.
                        top.Add((artId(codigoKep),
                                 dr.GetInt32(1),
                                 If(dr.IsDBNull(2), 0D, Convert.ToDecimal(dr.GetValue(2))),
                                 If(dr.IsDBNull(3), CType(Nothing, Date?), Convert.ToDateTime(dr.GetValue(3)))))
                    End While
                End Using
            End Using
            ' A branch whose rows were all skipped counts as having no sales. Its warehouses keep
            ' their previous ranking because the DELETE below is not reached.
            If top.Count = 0 Then
                cantSucSinVentas += 1
                Continue For
            End If

            ' reemplazo total (no a la suma) en cada almacen destino: el ranking se recalcula completo cada vez
            For Each almId In destinos
                ' The whole ranking is replaced per warehouse rather than merged. Deletes and
                ' inserts are separate commands with no transaction, so an error partway leaves
                ' that warehouse partly filled.
                Using cmd = New NpgsqlCommand("DELETE FROM ven_mas_vendidos WHERE almacen_id=@a", cnMy)
                    cmd.Parameters.AddWithValue("@a", almId)
                    cmd.ExecuteNonQuery()
                End Using
                ' Positions restart at 1 for each destination warehouse, with 1 being the most
                ' frequently sold article. Three ranked articles get positions 1, 2 and 3 in every
                ' destination.
                Dim posicion = 0
                For Each f In top
                    posicion += 1
                    ' The conflict branch fires when two source codes map to the same local id.
                    ' This happens with "abc" and "ABC": the query groups them separately, but the
                    ' dictionary lookup ignores case. The later, lower-ranked row then overwrites
                    ' the earlier one and its position.
                    Using cmd = New NpgsqlCommand("INSERT INTO ven_mas_vendidos (almacen_id, articulo_id, veces, cantidad, ultima_venta, posicion, calculado_en, origen)
                         VALUES (@a,@art,@v,@c,@u,@p,CURRENT_TIMESTAMP,'IMPORTADO')
                         ON CONFLICT (almacen_id, articulo_id) DO UPDATE
                           SET veces=EXCLUDED.veces, cantidad=EXCLUDED.cantidad,
                               ultima_venta=EXCLUDED.ultima_venta, posicion=EXCLUDED.posicion,
                               calculado_en=CURRENT_TIMESTAMP, origen='IMPORTADO'", cnMy)
                        cmd.Parameters.AddWithValue("@a", almId)
                        cmd.Parameters.AddWithValue("@art", f.Articulo)
                        cmd.Parameters.AddWithValue("@v", f.Veces)
                        cmd.Parameters.AddWithValue("@c", f.Cantidad)
                        ' The Object cast lets the nullable date and DBNull share one If
                        ' expression.
                        cmd.Parameters.AddWithValue("@u", If(f.Ultima.HasValue, CType(f.Ultima.Value, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@p", posicion)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' This counts rows written, not distinct articles: one article in a branch
                    ' with three warehouses adds 3.
                    cantArts += 1
                Next
            Next
        Next

        Dim nota = ""
        ' Each note starts with a space so it reads as a separate sentence after the main message.
        If cantSinArt > 0 Then nota &= " " & cantSinArt & " codigo(s) de Kepler no existen en el catalogo y se saltaron."
        If cantSucSinVentas > 0 Then nota &= " " & cantSucSinVentas & " sucursal(es) sin ventas en la ventana de " & diasVentana & " dias."
        ' Example: 120 rows, 90 days and tope 36 report 120 seeded articles, say Favoritos shows
        ' the first 36, then append any notes and the seeding message.
        Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = cantArts & " articulo(s) con ventas sembrados del historico de Kepler (ultimos " & diasVentana & " dias). Favoritos muestra los " & tope & " primeros; el resto ordena la matriz de mas vendido a menos vendido." & nota & msgSiembra, .FilasProcesadas = cantArts}
    End Function

End Module
