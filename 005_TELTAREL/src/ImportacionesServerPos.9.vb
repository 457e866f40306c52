' Brings a company's inventory and its customer and supplier balances into line with a snapshot
' read from a second PostgreSQL connection, and holds helpers shared by the import routines.
' CuadrarContraFotoKepler first resolves the company's snapshot branch key, an active user and the
' main warehouse. It then posts stock differences as entry and exit adjustments, and finally
' corrects customer and supplier balances in one transaction per account. Snapshot data is read
' through cnPg and local data through cnMy. One StringBuilder gathers the summary across all
' steps, so a failure in a later step still reports the steps already posted.
Imports System.Text
Imports System.Text.Json
Imports Npgsql

Partial Public Module ImportacionesServerPos

    ' =================================================================================
    '  CUADRE: REEMPLAZO COMPLETO CONTRA LA FOTO DE KEPLER
    ' =================================================================================

    Private Function CuadrarContraFotoKepler(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        ' The key is the company's branch code in the snapshot. An empty result stops the
        ' reconciliation before anything is read or written.
        Dim clave = ClaveKeplerEmpresa(cnMy, empresaId)
        If clave = "" Then Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "La empresa no tiene sucursal de Kepler declarada en kep_equivalencias (entidad='EMPRESA')."}

        ' Every adjustment document is attributed to this user, so zero (no active user) aborts
        ' before any posting.
        Dim userId = PrimerUsuarioActivo(cnMy)
        If userId = 0 Then Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "No hay usuarios activos: el cuadre necesita a quien atribuir los ajustes."}

        Dim sucursalPrincipal = SistemaBootstrap.SucursalPrincipalDe(cnMy, empresaId)
        ' obs is the note placed on every inventory line and every balance correction of this run.
        ' The timestamp tells repeated runs apart.
        Dim obs = "Cuadre contra la foto de Kepler, sucursal " & clave & " (" & System.DateTime.Now.ToString(FormatoPos.FormatoFechaHora) & ")"
        Dim sb As New System.Text.StringBuilder
        ' total counts the adjusted articles plus the adjusted customer and supplier balances, and
        ' is returned as FilasProcesadas.
        Dim total = 0

        ' ---- Inventario: ajuste a la foto, con costo promedio vigente ------
        Dim almacenPrincipalId = 0
        ' The main warehouse is found by the convention branch key plus "-1": key 7 looks up code
        ' 7-1. The citext cast makes the match case-insensitive.
        Using cmd As New NpgsqlCommand("SELECT id FROM cat_almacenes WHERE codigo=@c::citext LIMIT 1", cnMy)
            cmd.Parameters.AddWithValue("@c", clave & "-1")
            Dim v = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then almacenPrincipalId = Convert.ToInt32(v)
        End Using
        If almacenPrincipalId = 0 Then
            Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "No existe el almacen principal " & clave & "-1 de la sucursal de Kepler."}
        End If

        ' foto: codigo -> existencia en Kepler (se SUMAN los renglones por codigo)
        Dim fotoExistencia As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        ' Rows are grouped on the trimmed article code, and each row contributes c8 minus c9. Rows
        ' with a null or blank code are skipped, and a null sum reads as 0 through ParseDecimalPg.
        Using cmd As New NpgsqlCommand("SELECT trim(c3), SUM(c8 - c9) FROM k95.kdil WHERE trim(c1)=@s AND c3 IS NOT NULL AND trim(c3)<>'' GROUP BY trim(c3)", cnPg)
            cmd.Parameters.AddWithValue("@s", clave)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    fotoExistencia(dr.GetString(0)) = ParseDecimalPg(dr, 1)
                End While
            End Using
        End Using

        Dim entradasAjuste As New List(Of LineaMovimientoInventarioDTO)
        Dim salidasAjuste As New List(Of LineaMovimientoInventarioDTO)
        ' Before/after pairs are kept only to quote the largest changes in the message.
        Dim ajustados As New List(Of (codigo As String, antes As Decimal, foto As Decimal))
        ' Every local article code is collected so that snapshot codes without a local article can
        ' be counted afterwards.
        Dim codigosEnTELTAREL As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' The left join returns every article of the company, at 0 stock when it has no row in the
        ' main warehouse, so such articles can still be raised to the snapshot.
        Using cmd As New NpgsqlCommand("
            SELECT a.id, a.codigo::text, COALESCE(e.existencia, 0), COALESCE(a.costo_promedio, 0)
              FROM cat_articulos a
              LEFT JOIN cat_existencias_articulo e ON e.articulo_id = a.id AND e.almacen_id = @alm
             WHERE a.empresa_id = @e", cnMy)
            cmd.Parameters.AddWithValue("@alm", almacenPrincipalId)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim codigo = dr.GetString(1).Trim()
                    codigosEnTELTAREL.Add(codigo)

                    Dim actual = dr.GetDecimal(2)
                    Dim foto As Decimal = 0D
                    ' A code missing from the snapshot counts as 0, so the article is taken down
                    ' to zero stock. A negative snapshot total is also treated as 0. Example:
                    ' TELTAREL shows 10 and the snapshot has nothing, so an exit of 10 is posted.
                    If fotoExistencia.ContainsKey(codigo) Then foto = Math.Max(0D, Math.Round(fotoExistencia(codigo), 6))
                    ' Rounded to six decimals, and differences under 0.0005 are skipped. Example:
                    ' local 4.2 and snapshot 5 give 0.8, posted as an entry of 0.8. Local 4.2 and
                    ' snapshot 3 give -1.2, posted as an exit of 1.2.
                    Dim diferencia = Math.Round(foto - actual, 6)
                    If Math.Abs(diferencia) >= 0.0005D Then
                        Dim linea As New LineaMovimientoInventarioDTO With {
                            .ArticuloId = dr.GetInt32(0),
                            .Cantidad = Math.Abs(diferencia),
                            .CostoUnitario = Math.Max(0D, dr.GetDecimal(3)),
                            .Descripcion = obs
                        }
                        ' The threshold already excludes zero, so a negative difference is the
                        ' only way to reach the exit list.
                        If diferencia > 0 Then entradasAjuste.Add(linea) Else salidasAjuste.Add(linea)
                        ajustados.Add((codigo, actual, foto))
                    End If
                End While
            End Using
        End Using
        ' Snapshot codes with no TELTAREL article are only counted for the message. No article is
        ' created for them.
        Dim enFotoSinTELTAREL = fotoExistencia.Where(Function(kv) Not codigosEnTELTAREL.Contains(kv.Key)).Count()

        ' Entries are posted before exits, each as one movement carrying all its lines. If either
        ' call throws, the method returns failure before any CxC or CxP balance is examined.
        Try
            If entradasAjuste.Count > 0 Then InventarioPos.RegistrarMovimiento("IE0201", sucursalPrincipal, almacenPrincipalId, userId, entradasAjuste, obs, True, Nothing, Nothing)
            If salidasAjuste.Count > 0 Then InventarioPos.RegistrarMovimiento("IS0201", sucursalPrincipal, almacenPrincipalId, userId, salidasAjuste, obs, True, Nothing, Nothing)
        Catch ex As System.Exception
            Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "El ajuste de inventario no se pudo asentar: " & ex.Message}
        End Try
        total += entradasAjuste.Count + salidasAjuste.Count
        sb.Append("Inventario: " & (entradasAjuste.Count + salidasAjuste.Count).ToString() & " articulo(s) llevados a la foto (" &
                  entradasAjuste.Count.ToString() & " entrada(s) por ajuste, " &
                  salidasAjuste.Count.ToString() & " salida(s) por ajuste, al costo promedio vigente).")
        If ajustados.Count > 0 Then
            ' Only the eight largest absolute changes are quoted, so the message stays bounded
            ' however many articles moved.
            sb.Append(" " & String.Join("; ", ajustados.OrderByDescending(Function(x) Math.Abs(x.foto - x.antes)).Take(8).Select(Function(x) x.codigo & " " & x.antes.ToString("N3") & " -> " & x.foto.ToString("N3"))) & ".")
        End If
        If enFotoSinTELTAREL > 0 Then
            sb.Append(" " & enFotoSinTELTAREL.ToString() & " articulo(s) de la foto con existencia no estan en TELTAREL: no se ajustan.")
        End If

        ' ---- CxC / CxP: nivelar el saldo de cada documento con la foto -------
        For Each r In {
            (Cuenta:="CxC", tabla:="kdue", cargo:="D", abono:="A", maestra:="cat_clientes", idCol:="cliente_id",
             cargoDoc:="DE0501", abonoDoc:="DS0501", esCliente:=True),
            (Cuenta:="CxP", tabla:="kdxe", cargo:="A", abono:="D", maestra:="cat_proveedores", idCol:="proveedor_id",
             cargoDoc:="AS0501", abonoDoc:="AE0501", esCliente:=False)}
            ' The loop runs once for CxC and once for CxP. Each tuple gives the snapshot table,
            ' the movement letter that counts as a charge, the local master table and id column,
            ' and the document codes for upward and downward corrections. The charge and credit
            ' letters are swapped between the two accounts.
            Dim foto As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
            ' Snapshot balance per entity code: rows whose c3 equals the charge letter add c11,
            ' and all others subtract it. The result is rounded to cents.
            Using cmd As New NpgsqlCommand("SELECT trim(c2), SUM(CASE WHEN c3=@cargo THEN c11 ELSE -c11 END) FROM k95." & r.tabla & " WHERE trim(c1)=@s AND c2 IS NOT NULL AND trim(c2)<>'' GROUP BY trim(c2)", cnPg)
                cmd.Parameters.AddWithValue("@cargo", r.cargo)
                cmd.Parameters.AddWithValue("@s", clave)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        foto(dr.GetString(0)) = Math.Round(ParseDecimalPg(dr, 1), 2)
                    End While
                End Using
            End Using

            ' pagos de CxC que aun no se asentaron en TELTAREL (se aplican a la
            ' inversa para que el saldo de la foto sea comparable)
            Dim pagosCxC As New Dictionary(Of Integer, Decimal)
            ' Customers only: totals of VS0201 documents with no series are summed per customer.
            ' They are later subtracted from that customer's snapshot balance.
            If r.esCliente Then
                Using cmd As New NpgsqlCommand("
                    SELECT d.cliente_id, COALESCE(SUM(d.total), 0)
                      FROM ven_documentos d JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
                     WHERE t.codigo = 'VS0201' AND COALESCE(d.serie, '') = '' AND d.cliente_id IS NOT NULL
                     GROUP BY d.cliente_id", cnMy)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read() : pagosCxC(dr.GetInt32(0)) = Math.Round(dr.GetDecimal(1), 2) : End While
                    End Using
                End Using
            End If

            Dim teltarel As New List(Of (id As Integer, codigo As String, saldo As Decimal))
            ' The TELTAREL balance counts only open documents of types that affect CxC/CxP: CARGO
            ' adds and ABONO subtracts. The left joins keep entities with no documents, at 0, so
            ' every entity of the company is compared.
            Using cmd As New NpgsqlCommand("
                SELECT x.id, x.codigo::text,
                       COALESCE(SUM(CASE WHEN t.naturaleza = 'CARGO' THEN d.saldo WHEN t.naturaleza = 'ABONO' THEN -d.saldo ELSE 0 END), 0)
                  FROM " & r.maestra & " x
                  LEFT JOIN ven_documentos d ON d." & r.idCol & " = x.id AND d.estatus = 'ABIERTO'
                  LEFT JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id AND t.afecta_cxc_cxp = true
                 WHERE x.empresa_id = @e
                 GROUP BY x.id, x.codigo", cnMy)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        teltarel.Add((dr.GetInt32(0), dr.GetString(1).Trim(), Math.Round(dr.GetDecimal(2), 2)))
                    End While
                End Using
            End Using

            ' nd holds the local codes and is used after the corrections to find snapshot balances
            ' with no local entity.
            Dim nd = New HashSet(Of String)(teltarel.Select(Function(a) a.codigo), StringComparer.OrdinalIgnoreCase)
            Dim dirCargo = 0, dirAbono = 0
            Dim impCargo = 0D, impAbono = 0D
            Dim deImporte As New List(Of String)
            ' All corrections of one account share a single transaction, so a failure rolls back
            ' that whole account. Inventory adjustments, and the CxC corrections when CxP fails,
            ' stay committed.
            Using tx = cnMy.BeginTransaction()
                Try
                    For Each ent In teltarel
                        ' An entity missing from the snapshot counts as 0, so its open balance is
                        ' corrected down to 0 (less any pending payments for a customer).
                        Dim fot = If(foto.ContainsKey(ent.codigo), foto(ent.codigo), 0D)
                        If pagosCxC.ContainsKey(ent.id) Then fot = Math.Round(fot - pagosCxC(ent.id), 2)
                        ' Example: snapshot 1,000.00 with pending payments of 300.00 gives fot
                        ' 700.00. A local balance of 650.00 gives dif 50.00, posted as a charge. A
                        ' local balance of 750.00 gives -50.00, posted as a credit of 50.00.
                        Dim dif = Math.Round(fot - ent.saldo, 2)
                        ' Differences below half a cent are ignored.
                        If Math.Abs(dif) >= 0.005D Then
                            ' The sign only picks the document code, and the amount is always
                            ' passed as a positive value. Customers and suppliers go through their
                            ' own registration method, but both use the same transaction.
                            Dim docCodigo = If(dif > 0, r.cargoDoc, r.abonoDoc)
                            If r.esCliente Then
                                CxCPos.RegistrarCargoCliente(cnMy, tx, ent.id, sucursalPrincipal, userId, Math.Abs(dif), obs, Nothing, docCodigo, Nothing)
                            Else
                                CxPPos.RegistrarCargoProveedor(cnMy, tx, ent.id, sucursalPrincipal, userId, Math.Abs(dif), obs, Nothing, docCodigo, Nothing)
                            End If
                            If dif > 0 Then
                                dirCargo += 1 : impCargo += dif
                            Else
                                dirAbono += 1 : impAbono += -dif
                            End If
                            ' Only the first six corrected entities are quoted, in the order the
                            ' local query returned them.
                            If deImporte.Count < 6 Then deImporte.Add(ent.codigo & " " & ent.saldo.ToString("N2") & " -> " & fot.ToString("N2"))
                        End If
                    Next
                    tx.Commit()
                Catch ex As System.Exception
                    tx.Rollback()
                    ' The message includes what was already done, so the caller can see which
                    ' steps took effect before the failure.
                    Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = sb.ToString() & " El ajuste de " & r.Cuenta & " no se pudo asentar: " & ex.Message}
                End Try
            End Using
            total += dirCargo + dirAbono
            ' Snapshot codes with no local entity are reported with their summed balance but never
            ' adjusted.
            Dim enFotoSinRP = foto.Where(Function(kv) Not nd.Contains(kv.Key)).ToList()
            sb.Append(" " & r.Cuenta & ": " & (dirCargo + dirAbono).ToString() & " saldo(s) llevados a la foto (" &
                      dirCargo.ToString() & " ajuste(s) de cargo por " & impCargo.ToString("N2") & ", " &
                      dirAbono.ToString() & " de abono por " & impAbono.ToString("N2") & ")" &
                      If(deImporte.Count > 0, ": " & String.Join("; ", deImporte), "") & ".")
            If enFotoSinRP.Count > 0 Then
                ' This sum covers the snapshot balances that are left unadjusted because no TELTAREL
                ' entity has that code.
                sb.Append(" " & enFotoSinRP.Count.ToString() & " con saldo en Kepler no estan en TELTAREL (" & enFotoSinRP.Sum(Function(kv) kv.Value).ToString("N2") & "): no se ajustan.")
            End If
        Next

        ' This is reached only after both accounts were processed.
        Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = sb.ToString(), .FilasProcesadas = total}
    End Function

    ' =================================================================================
    '  BLOQUE A - SALDOS INICIALES (CxC/CxP)
    ' =================================================================================

    Private Function AplicarSaldosIniciales(empresaId As Integer) As ResultadoImportacionDTO
        ' ProcesarSaldosInicialesAba does the work, and this method only turns its counts into a
        ' message. Cancellations of earlier initial loads are mentioned only when there were any.
        Dim r = SistemaBootstrap.ProcesarSaldosInicialesAba(empresaId)
        Dim sb As New System.Text.StringBuilder
        If r.CanceladosCxC + r.CanceladosCxP > 0 Then
            sb.Append("Reemplazo: " & r.CanceladosCxC.ToString() & " carga(s) inicial(es) de CxC y " & r.CanceladosCxP.ToString() & " de CxP anteriores canceladas. ")
        End If
        sb.Append(r.ProcesadosCxC.ToString() & " cargo(s) de CxC aplicados")
        ' Records without a matching customer or supplier are reported by count only.
        If r.SinClienteCxC.Count > 0 Then sb.Append(" (" & r.SinClienteCxC.Count.ToString() & " sin cliente coincidente)")
        sb.Append(". " & r.ProcesadosCxP.ToString() & " cargo(s) de CxP aplicados")
        If r.SinProveedorCxP.Count > 0 Then sb.Append(" (" & r.SinProveedorCxP.Count.ToString() & " sin proveedor coincidente)")
        sb.Append(".")
        ' Canceled earlier loads are not counted in FilasProcesadas, only the applied charges.
        Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = sb.ToString(), .FilasProcesadas = r.ProcesadosCxC + r.ProcesadosCxP}
    End Function

    ' =================================================================================
    '  HELPERS
    ' =================================================================================

#Region "Helpers"

    Private Function ResolverImpuestoSatImportacion(cnMy As NpgsqlConnection, empresaId As Integer, tipo As String, tasa As Decimal,
                                                    articulo As String, origen As String,
                                                    cache As Dictionary(Of String, Integer)) As Integer
        ' The cache key joins the type and the rate, written in invariant culture: type T at rate
        ' 0.16 gives "T|0.16". This means one query per distinct type and rate across an import.
        Dim k = tipo & "|" & tasa.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim idC As Integer
        If cache.TryGetValue(k, idC) Then Return idC
        ' The preferred code is the type followed by the percentage with the decimal point
        ' removed. Rate 0.16 gives 16, and rate 0.265 gives 26.5, which becomes 265.
        Dim codigoSat = tipo & (tasa * 100D).ToString("0.###", Globalization.CultureInfo.InvariantCulture).Replace(".", "")
        Dim impuestoId As Integer
        ' Matches are filtered by company, type, factor Tasa (a null factor counts as Tasa) and
        ' the exact rate. Codes ending in INC are excluded, in any letter case. The built code is
        ' preferred, then active rows, then the lowest id.
        Using cmd As New NpgsqlCommand("
            SELECT id FROM cat_impuestos
            WHERE empresa_id=@e AND tipo=@t AND COALESCE(tipo_factor,'Tasa')='Tasa' AND tasa=@tasa
              AND codigo NOT ILIKE '%INC'
            ORDER BY (codigo=@cod::citext) DESC, activo DESC, id
            LIMIT 1", cnMy)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@t", tipo)
            cmd.Parameters.AddWithValue("@tasa", tasa)
            cmd.Parameters.AddWithValue("@cod", codigoSat)
            Dim v = cmd.ExecuteScalar()
            ' No match throws instead of falling back to another tax, so the caller's import fails
            ' visibly.
            If v Is Nothing OrElse IsDBNull(v) Then
                Throw New InvalidOperationException("El articulo " & articulo & " trae una tasa de " & tipo & " de " &
                    (tasa * 100D).ToString("0.####", Globalization.CultureInfo.InvariantCulture) & "% en " & origen &
                    ", y el catalogo de impuestos de la empresa " & empresaId.ToString() &
                    " no la tiene (del SAT, tipo factor Tasa). Corre /api/admin/actualizar-estructura (siembra las tasas del SAT) antes de importar: sin ella el articulo entraria con un impuesto que no es el suyo y la importacion diria que todo salio bien.")
            End If
            impuestoId = Convert.ToInt32(v)
        End Using
        ' Only found ids are cached, so a failed lookup is retried on the next call.
        cache(k) = impuestoId
        Return impuestoId
    End Function

    ' Lee un valor numerico del reader de PostgreSQL. La columna puede ser numeric
    ' (llega como decimal) o text (llega como texto con el valor oficial de Kepler,
    ' que a veces trae blancos o basura); el texto se convierte con tolerancia y un
    ' valor no numerico se toma como 0.
    Private Function ParseDecimalPg(dr As NpgsqlDataReader, indice As Integer) As Decimal
        If dr.IsDBNull(indice) Then Return 0D
        Dim v = dr.GetValue(indice)
        If TypeOf v Is String Then
            Dim s = CType(v, String).Trim()
            Dim n As Decimal
            ' Invariant culture with NumberStyles.Any accepts signs, thousands separators,
            ' decimals and exponents. For example, " 1,234.50 " gives 1234.50, while "abc" or
            ' blanks give 0.
            If s = "" OrElse Not Decimal.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, n) Then Return 0D
            Return n
        End If
        Return Convert.ToDecimal(v)
    End Function

    Private Function ParseIntPg(dr As NpgsqlDataReader, indice As Integer) As Integer
        ' Convert.ToInt32 rounds half to even, so 2.5 gives 2 and 3.5 gives 4. Null or unparseable
        ' text gives 0.
        Return Convert.ToInt32(ParseDecimalPg(dr, indice))
    End Function

    ' Lee un codigo de Kepler (sucursal, cliente, producto) tal cual se va a usar
    ' como texto, sin reinterpretarlo por tipo: el numeric 1 y el text '1' deben
    ' quedar ambos como "1", no como enteros distintos que pasan por ParseDecimalPg.
    Private Function TextoCodigoPg(dr As NpgsqlDataReader, indice As Integer) As String
        If dr.IsDBNull(indice) Then Return ""
        Dim v = dr.GetValue(indice)
        If TypeOf v Is String Then Return CType(v, String).Trim()
        ' Numeric values are written with at most four decimals and no trailing zeros: 1 and 1.0
        ' give "1", and 12.50 gives "12.5".
        Return Convert.ToDecimal(v).ToString("0.####", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Importacion generica de tablas sencillas (codigo + descripcion, una sola
    ' columna c1 y c2) que no dependen de la sucursal del shop.
    Private Function ImportarTablaCodigoDescripcionGlobal(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection,
                                                          tablaOrigen As String, tablaDestino As String) As Integer
        ' The count is the number of source rows sent to the upsert, whether each one inserted or
        ' updated.
        Dim n = 0
        Using cmd As New NpgsqlCommand("SELECT c1, c2 FROM k95." & tablaOrigen & " WHERE c1 IS NOT NULL AND trim(c1) <> ''", cnPg)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim codigo = dr.GetString(0).Trim()
                    ' A null description is stored as an empty string.
                    Dim desc = (If(dr.IsDBNull(1), "", dr.GetString(1))).Trim()
                    Using cmdIns As New NpgsqlCommand(
                        "INSERT INTO " & tablaDestino & " (codigo,descripcion,activo) VALUES (@c,@d,true) ON CONFLICT (empresa_id,codigo) DO UPDATE SET descripcion=EXCLUDED.descripcion, activo=true", cnMy)
                        cmdIns.Parameters.AddWithValue("@c", codigo)
                        cmdIns.Parameters.AddWithValue("@d", desc)
                        cmdIns.ExecuteNonQuery()
                    End Using
                    n += 1
                End While
            End Using
        End Using
        Return n
    End Function

    ' ========== CONSULTAS EXPUESTAS A LA UI ==========

    ' Lista plana de los almacenes de una empresa (todos los de sus sucursales),
    ' para que la UI pueda ofrecer un selector global (sin amarrarse a una
    ' sucursal) al importar inventario como Admin.
    Public Function ObtenerAlmacenesEmpresa(empresaId As Integer) As List(Of AlmacenExistenteDTO)
        Dim lista As New List(Of AlmacenExistenteDTO)
        ' This method opens and disposes its own connection, while the import helpers above work
        ' on connections passed in by the caller.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only active warehouses are listed, and the join to branches limits them to the
            ' company. With no ORDER BY, the order is whatever the database returns.
            Using cmd As New NpgsqlCommand("SELECT a.id, a.sucursal_id, a.codigo, a.nombre FROM cat_almacenes a INNER JOIN sis_sucursales s ON s.id = a.sucursal_id WHERE s.empresa_id=@e AND a.activo=true", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New AlmacenExistenteDTO With {.Id = dr.GetInt32(0), .SucursalId = dr.GetInt32(1), .Codigo = dr.GetString(2), .Nombre = dr.GetString(3)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

#End Region

End Module
