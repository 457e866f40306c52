Imports Npgsql
Imports Serilog

Partial Public Module SincronizacionPos


    ''' <summary>Resuelve un filtro simbolico ({EMPRESA}, {SUCURSALES}, {LINEAS}, ...)
    ''' contra la tabla y el sitio que llama, dejando el SQL listo como WHERE.
    ''' Un simbolo que no se conoce se agrega tal cual como condicion.</summary>
    Private Function ResolverFiltro(cn As NpgsqlConnection, tabla As String,
                                    plantilla As String, sitio As SitioSyncDTO) As String
        Dim condiciones As New List(Of String)
        ' Without an EmpresaId, empId is 0 and every company-based symbol adds nothing.
        Dim empId As Integer = If(sitio.EmpresaId.HasValue, sitio.EmpresaId.Value, 0)
        Dim lineas = LimpiarLista(sitio.Lineas)
        Dim ambitos = LimpiarLista(sitio.Ambitos)

        ' Tokens are split on single spaces. A raw condition in the template must therefore
        ' contain no spaces, because each piece becomes its own AND term.
        For Each simbolo In If(plantilla, "").Split(" "c)
            Dim t = simbolo.Trim()
            Select Case t
                Case ""
                ' nada
                Case "{EMPRESA}"
                    ' Tables without empresa_id are not filtered by company.
                    If empId > 0 AndAlso TieneColumna(cn, tabla, "empresa_id") Then _
                        condiciones.Add("empresa_id = " & empId)
                Case "{SUCURSALES}"
                    condiciones.Add("sucursal_id IN " & SubconsultaSucursales(sitio))
                Case "{SUCURSALES_O_SIN}"
                    ' Rows with no sucursal go to every site.
                    condiciones.Add("(sucursal_id IS NULL OR sucursal_id IN " & SubconsultaSucursales(sitio) & ")")
                Case "{USUARIOS_CON_ACCESO}"
                    condiciones.Add(CondicionUsuarioBaja("", sitio))
                Case "{SUCURSALES_CAJA}"
                    condiciones.Add("caja_id IN (SELECT id FROM cat_cajas WHERE sucursal_id IN " & SubconsultaSucursales(sitio) & ")")
                Case "{SUCURSALES_ALMACEN}"
                    condiciones.Add("almacen_id IN (SELECT id FROM cat_almacenes WHERE sucursal_id IN " & SubconsultaSucursales(sitio) & ")")
                Case "{USUARIO_QUE_BAJA}"
                    condiciones.Add("usuario_id IN (SELECT u.id FROM sis_usuarios u WHERE " & CondicionUsuarioBaja("u.", sitio) & ")")
                Case "{EMPRESA_O_FABRICA}"
                    If empId > 0 AndAlso TieneColumna(cn, tabla, "empresa_id") Then _
                        condiciones.Add("(empresa_id = " & empId & " OR empresa_id IS NULL)")
                Case "{EMPRESA_PROPIA}"
                    If empId > 0 Then condiciones.Add("id = " & empId)
                Case "{LINEAS}"
                    If lineas <> "" Then condiciones.Add("linea_id IN (" & lineas & ")")
                Case "{LINEAS_ID}"
                    If lineas <> "" Then condiciones.Add("id IN (" & lineas & ")")
                Case "{AMBITOS}"
                    If ambitos <> "" Then
                        ' Overlap entre el arreglo de la fila y el del sitio: la fila
                        ' baja si comparte al menos un ambito con el sitio.
                        condiciones.Add("string_to_array(ambitos,',') && string_to_array('" & EscaparTexto(ambitos.Replace("'", "")) & "',',')")
                    End If
                Case "{PROMOCION_HIJO}"
                    Dim cf = ResolverFiltro(cn, "ven_promociones", "{EMPRESA} {SUCURSALES_O_SIN}", sitio)
                    condiciones.Add("promocion_id IN (SELECT id FROM ven_promociones" &
                                    If(cf <> "", " WHERE " & cf, "") & ")")
                Case "{MAQUILADOR_HIJO}"
                    Dim cf = ResolverFiltro(cn, "maq_maquiladores", "{SUCURSALES} {SUCURSALES_ALMACEN}", sitio)
                    condiciones.Add("maquilador_id IN (SELECT id FROM maq_maquiladores" &
                                    If(cf <> "", " WHERE " & cf, "") & ")")
                Case "{RECETA_HIJO}"
                    ' The nested filter resolves {ARTICULO_HIJO} against pro_recetas. If it yields
                    ' nothing, no receta condition is added and all recetas pass.
                    Dim cf = ResolverFiltro(cn, "pro_recetas", "{ARTICULO_HIJO}", sitio)
                    If cf <> "" Then condiciones.Add("receta_id IN (SELECT id FROM pro_recetas WHERE " & cf & ")")
                Case "{ARTICULO_HIJO}"
                    Dim cf = ResolverFiltro(cn, "cat_articulos", "{EMPRESA} {LINEAS}", sitio)
                    If cf <> "" Then
                        ' Cada columna que apunta a un articulo debe caer dentro de
                        ' los articulos que bajan al sitio.
                        Dim cfHijo = "(SELECT id FROM cat_articulos WHERE " & cf & ")"
                        Dim cols = ColumnasDeArticulo(cn, tabla)
                        If cols.Count > 0 Then
                            ' Every article column must fall inside the site's articles. Under
                            ' WHERE, a NULL in any of these columns fails its IN test, so that row
                            ' is left out.
                            Dim params = String.Join(" AND ",
                                cols.Select(Function(c) c & " IN " & cfHijo))
                            condiciones.Add("(" & params & ")")
                        End If
                    End If
                Case "{SOLO_CENTRAL}"
                    ' Solo los renglones con id por debajo del primer bloque de sitio.
                    condiciones.Add("id < " & TamanoBloque)
                Case Else
                    ' An unrecognized token is added as SQL exactly as written.
                    condiciones.Add(simbolo)
            End Select
        Next
        ' No conditions gives "", which callers treat as no WHERE at all.
        Return String.Join(" AND ", condiciones)
    End Function

    Private Function LimpiarLista(csv As String) As String
        If String.IsNullOrWhiteSpace(csv) Then Return ""
        Dim valores As New List(Of String)
        For Each tok In csv.Split(","c)
            Dim v = tok.Trim()
            If v = "" Then Continue For
            Dim n As Integer
            ' Numbers are normalized through Integer: " 07" becomes "7". Other tokens keep only
            ' letters, digits and underscore, for example " 3, x-y ,, 07" gives "3,xy,7".
            If Integer.TryParse(v, n) Then
                valores.Add(n.ToString())
            Else
                ' ambitos son texto: solo letras, digitos y guion bajo.
                valores.Add(New String(v.Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "_"c).ToArray()))
            End If
        Next
        ' Tokens that end up empty after cleaning are dropped, so there are no ",," gaps.
        Return String.Join(",", valores.Where(Function(x) x <> ""))
    End Function

    Private Function EscaparTexto(v As String) As String
        Return If(v, "").Replace("'", "''")
    End Function

    Private Function TieneColumna(cn As NpgsqlConnection, tabla As String, columna As String) As Boolean
        Using cmd As New NpgsqlCommand("SELECT 1 FROM information_schema.columns WHERE table_schema = current_schema() AND table_name=@t AND column_name=@c", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            ' ExecuteScalar returns Nothing when no row matches, which means the column does not
            ' exist.
            Return cmd.ExecuteScalar() IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' Lee una tabla en formato portable: columnas y valores como cadenas, para que
    ''' el destino arme el INSERT sin conocer el tipo de cada columna. Los bytea bajan
    ''' en hex; el destino los devuelve a bytea. Con presupuesto de caracteres, la lectura
    ''' se corta (Truncada) antes de la fila que lo rebasaria.
    ''' </summary>
    Friend Function LeerTabla(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String,
                              filtro As String, maxFilas As Integer,
                              Optional columnas As ColumnasLectura = ColumnasLectura.Todas,
                              Optional ordenarPor As String = "id",
                              Optional presupuestoCaracteres As Long = 0) As TablaSyncDTO
        Dim resultado As New TablaSyncDTO With {.Tabla = tabla}
        Dim selects As New List(Of String)
        Using cmd As New NpgsqlCommand("SELECT column_name, udt_name FROM information_schema.columns
             WHERE table_schema = current_schema() AND table_name=@t
             ORDER BY ordinal_position", cn, tx)
            cmd.Parameters.AddWithValue("@t", tabla)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim col = r.GetString(0)
                    Dim tipo = r.GetString(1)
                    If columnas = ColumnasLectura.SinBinarios AndAlso tipo = "bytea" Then Continue While
                    ' SoloBinarios still keeps id, uid and sync_version so the receiving side can
                    ' match each binary value to its row.
                    If columnas = ColumnasLectura.SoloBinarios AndAlso
                       tipo <> "bytea" AndAlso col <> "id" AndAlso col <> "uid" AndAlso col <> "sync_version" _
                       Then Continue While
                    resultado.Columnas.Add(col)
                    resultado.Tipos.Add(tipo)
                    ' Every column is read as text so GetString works for all of them. bytea
                    ' becomes hex, and every other type is cast with ::text.
                    selects.Add(If(tipo = "bytea", "encode(" & Comillas(col) & ",'hex')", Comillas(col) & "::text"))
                End While
            End Using
        End Using
        ' With no columns (table not in this schema, or all filtered out), the data query is never
        ' run.
        If resultado.Columnas.Count = 0 Then Return resultado

        Dim idxId = resultado.Columnas.IndexOf("id")
        ' Ordering is by id by default. Any other ordering adds id as a tiebreaker so the row
        ' order stays stable between reads. A table without an id column gets no ORDER BY.
        Dim order = If(ordenarPor = "id",
                       If(idxId >= 0, " ORDER BY id", ""),
                       " ORDER BY " & ordenarPor & ", id")
        Dim w = If(String.IsNullOrWhiteSpace(filtro), "", " WHERE " & filtro)
        Dim lim = If(maxFilas > 0, " LIMIT " & maxFilas, "")
        Using cmd As New NpgsqlCommand("SELECT " & String.Join(",", selects) & " FROM " & tabla & w & order & lim, cn, tx)
            cmd.CommandTimeout = 300
            Using r As NpgsqlDataReader = cmd.ExecuteReader()
                Dim acumulado As Long = 0
                While r.Read()
                    Dim fila(resultado.Columnas.Count - 1) As String
                    Dim caracteres As Long = 0
                    For i = 0 To resultado.Columnas.Count - 1
                        ' NULL stays Nothing, which is different from an empty string. Only
                        ' non-null values count toward the budget.
                        fila(i) = If(r.IsDBNull(i), Nothing, r.GetString(i))
                        If fila(i) IsNot Nothing Then caracteres += fila(i).Length
                    Next
                    ' The first row is always kept, even if it alone exceeds the budget, so a
                    ' batch never comes back empty while rows remain. Rows after the cut are not
                    ' read, and Truncada tells the caller to continue.
                    If presupuestoCaracteres > 0 AndAlso resultado.Filas.Count > 0 AndAlso acumulado + caracteres > presupuestoCaracteres Then
                        resultado.Truncada = True
                        Exit While
                    End If
                    acumulado += caracteres
                    resultado.Filas.Add(fila)
                    Dim idv As Long
                    ' UltimoId is the largest id read, not the id of the last row. Ids that are
                    ' null or not numeric are ignored.
                    If idxId >= 0 AndAlso fila(idxId) IsNot Nothing AndAlso Long.TryParse(fila(idxId), idv) Then
                        resultado.UltimoId = Math.Max(resultado.UltimoId, idv)
                    End If
                End While
            End Using
        End Using
        Return resultado
    End Function

    Private Function Comillas(identificador As String) As String
        ' Embedded double quotes are removed before wrapping the identifier in quotes.
        Return """" & identificador.Replace("""", "") & """"
    End Function

    ''' <summary>¿Esta columna queda fuera del paquete? (cada sitio guarda solo para si)</summary>
    Private Function NoViajaAlSatelite(tabla As String, columna As String) As Boolean
        Return ColumnasQueNoViajan.Contains(tabla & "." & columna)
    End Function

    ''' <summary>¿Es la columna id que se llena solo en la caja donde nacen los renglones?</summary>
    Public Function EsColumnaDelSitio(tabla As String, columna As String) As Boolean
        Return ColumnasDelSitio.Contains(tabla & "." & columna)
    End Function

    ''' <summary>Marca la transaccion como aterrizaje del sync, para que las escrituras
    ''' replicadas se distingan de los cambios propios. Solo dura la transaccion.</summary>
    Friend Sub MarcarAterrizaje(cn As NpgsqlConnection, tx As NpgsqlTransaction)
        Using cmd As New NpgsqlCommand("SET LOCAL teltarel.sync_aterrizando = 'on'", cn, tx)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Aplica el paquete que llega a la base: todas las tablas en una sola transaccion,
    ''' en orden. Publico porque lo usa el destino.
    ''' </summary>
    Public Function AplicarPaquete(paquete As PaqueteSyncDTO, modo As ModoAplicacion) As ResultadoSyncDTO
        Dim resultado As New ResultadoSyncDTO
        ' A missing package returns zero counts without opening a connection.
        If paquete Is Nothing OrElse paquete.Tablas Is Nothing Then Return resultado
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Techo por empresa: lo que llega a este sitio obedece solo a su empresa.
            Dim empresaTecho As Integer? = Nothing
            Dim sitioLocal As SitioSyncDTO = SincronizacionPos.SitioLocal(cn)
            If sitioLocal IsNot Nothing AndAlso sitioLocal.EmpresaId.HasValue AndAlso
               sitioLocal.EmpresaId.Value > 0 Then empresaTecho = sitioLocal.EmpresaId.Value
            ' La jerarquia solo se aplica al catalogo en un satelite activo con bloque asignado.
            Dim conJerarquia = modo = ModoAplicacion.Catalogo AndAlso sitioLocal IsNot Nothing AndAlso
                               Not sitioLocal.EsCentral AndAlso sitioLocal.BloqueId > 0 AndAlso sitioLocal.Activo
            Using tx = cn.BeginTransaction()
                ' Las FKs se difieren al cierre: un renglon puede llegar antes que su
                ' padre en el mismo paquete. Si el padre nunca llega, falla el commit.
                Using cmd As New NpgsqlCommand("SET CONSTRAINTS ALL DEFERRED", cn, tx)
                    cmd.ExecuteNonQuery()
                End Using
                ' Las escrituras que ocurren aqui son replicadas, no cambios propios.
                MarcarAterrizaje(cn, tx)
                ' Cache de perfiles, para traducir referencias al aplicar sis_usuarios.
                Dim cachePerfiles As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
                For Each tabla In paquete.Tablas
                    Try
                        ' Perfil por codigo al bajar el catalogo de usuarios.
                        If modo = ModoAplicacion.Catalogo AndAlso tabla.Tabla.Equals("sis_usuarios", StringComparison.OrdinalIgnoreCase) Then
                            TraducirPerfilPorCodigo(cn, tx, tabla)
                        End If
                        ' ven_documentos: los documentos aplicados se anotan en el resultado.
                        Dim marcaRespaldo = If(tabla.Tabla = "ven_documentos", resultado.DocumentosAplicados, Nothing)
                        Dim ya = AplicarTabla(cn, tx, tabla, modo, marcaRespaldo, empresaTecho, cachePerfiles, conJerarquia)
                        resultado.Aplicados += ya
                        ' Rows that AplicarTabla did not apply are counted as omitted.
                        resultado.Omitidos += tabla.Filas.Count - ya
                        ' The high-water mark is recorded only for a positive UltimoId. A repeated
                        ' table name overwrites the earlier mark.
                        If tabla.UltimoId > 0 Then resultado.Marcas(tabla.Tabla) = tabla.UltimoId
                    Catch ex As Exception
                        resultado.Errores.Add(tabla.Tabla & ": " & ex.Message)
                        ' Tabla sin aplicar: toda la transaccion se deshace, el paquete
                        ' se aplica entero o no se aplica.
                        Throw
                    End Try
                Next
                ' Las referencias opcionales colgadas se sueltan antes del commit.
                SoltarReferenciasOpcionalesColgadas(cn, tx)
                tx.Commit()
            End Using
            ' Con jerarquia, alinea las identidades locales con los usuarios que bajaron.
            If conJerarquia Then
                Try
                    IdentidadesPos.AlinearConUsuariosBajados(cn, Conexion.EsquemaEfectivo)
                Catch ex As Exception
                    resultado.Errores.Add("identidades: " & ex.Message)
                End Try
            End If
        End Using
        Return resultado
    End Function

    ''' <summary>Pone en null las referencias opcionales que apuntan a un renglon
    ''' que no existe en esta base (el padre no aterrizo en el sitio). Corre dentro
    ''' de la misma transaccion del aterrizaje.</summary>
    Private Sub SoltarReferenciasOpcionalesColgadas(cn As NpgsqlConnection, tx As NpgsqlTransaction)
        For Each ref In ReferenciasOpcionales
            ' Cada referencia va por su cuenta (SAVEPOINT): si falla una, se deshace
            ' sola y no cancela a las demas ni envenena la transaccion.
            Using cmd As New NpgsqlCommand("SAVEPOINT ref_opcional", cn, tx)
                cmd.ExecuteNonQuery()
            End Using
            Try
                Using cmd As New NpgsqlCommand(
                    "UPDATE " & ref.Tabla & " o SET " & ref.Columna & " = NULL " &
                    " WHERE o." & ref.Columna & " IS NOT NULL " &
                    "   AND NOT EXISTS (SELECT 1 FROM " & ref.TablaPadre & " d WHERE d.id = o." & ref.Columna & ")",
                    cn, tx)
                    Dim soltadas = cmd.ExecuteNonQuery()
                    If soltadas > 0 Then Log.Information(
                        "Sincronizacion: se soltaron {N} referencia(s) colgadas en {Tabla}.{Columna} " &
                        "(el renglon al que apuntaban no bajo a esta caja).",
                        soltadas, ref.Tabla, ref.Columna)
                End Using
                Using liberar As New NpgsqlCommand("RELEASE SAVEPOINT ref_opcional", cn, tx)
                    liberar.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' Red de seguridad: se regresa al savepoint y se sigue con la siguiente.
                Using regresar As New NpgsqlCommand("ROLLBACK TO SAVEPOINT ref_opcional", cn, tx)
                    ' After an error, PostgreSQL rejects further commands in the transaction until
                    ' it rolls back to the savepoint.
                    regresar.ExecuteNonQuery()
                End Using
            End Try
        Next
    End Sub

    ''' <summary>¿La tabla vive en el esquema actual de la conexion?</summary>
    Private Function EsTablaDeLaEmpresa(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String) As Boolean
        Using cmd As New NpgsqlCommand(
            "SELECT (SELECT relnamespace::regnamespace::text FROM pg_class WHERE oid = to_regclass(@t)) = current_schema()",
            cn, tx)
            cmd.Parameters.AddWithValue("@t", tabla)
            Dim v = cmd.ExecuteScalar()
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v)
        End Using
    End Function

End Module
