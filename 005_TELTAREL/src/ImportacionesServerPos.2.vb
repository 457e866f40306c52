' Builds the catalog of import routines that move data from the old PostgreSQL (PgAdmin) origin
' into the local database, and supports the screen that compares both sides. Each routine is
' identified by its Codigo, which is the key into the module-level lookups for dependencies,
' origin queries and destination tables. ObtenerRutinasRpPgAdmin returns the list with
' dependencies attached, and ActualizarConteosOrigenPgAdmin then fills FilasOrigen on that same
' list over one origin connection. ObtenerPreviewCompletoPgAdmin pairs an origin sample with a
' destination sample. ObtenerRutinasPgAdminAplicadas reads the system log into the set that
' ObtenerDependenciasFaltantesPgAdmin checks against.
Imports Npgsql

Partial Public Module ImportacionesServerPos

    ' Dependencias duras entre rutinas: si la dependencia no esta aplicada para la
    ' empresa, aplicar la rutina la deja con campos huerfanos (p. ej. cliente sin
    ' vendedor) o peor, fallando. Solo las que rompen el sistema, no las deseables.

    '---------------------------------------------------------------------------------------------
    ' Capa PostgreSQL -> PostgreSQL: las rutinas del origen PgAdmin
    '---------------------------------------------------------------------------------------------

    Public Function ObtenerRutinasRpPgAdmin() As List(Of RutinaImportacionDTO)
        ' Entries are returned in this order, and several descriptions depend on earlier ones:
        ' ARTICULOS_SAT validates against the SAT catalogs, SALDOS_INICIALES_APLICAR consumes the
        ' two staging routines, and HISTORIA_INVENTARIO says EXISTENCIAS must not be imported
        ' before it. New DTOs are built on every call, so setting FilasOrigen on one list does not
        ' affect another.
        Dim lista As New List(Of RutinaImportacionDTO) From {
            New RutinaImportacionDTO With {.Codigo = "LINEAS", .Nombre = "Lineas de articulo", .Descripcion = "k95.kdig -> cat_lineas_articulo"},
            New RutinaImportacionDTO With {.Codigo = "GRUPOS", .Nombre = "Grupos de articulo", .Descripcion = "k95.kdif -> cat_grupos_articulo"},
            New RutinaImportacionDTO With {.Codigo = "UNIDADES", .Nombre = "Unidades de medida", .Descripcion = "k95.kdid -> cat_unidades_medida"},
            New RutinaImportacionDTO With {.Codigo = "SUCURSALES_ALMACENES", .Nombre = "Sucursales y almacenes", .Descripcion = "k95.kdms + kdiq (maestros reales) -> sis_sucursales + cat_almacenes"},
            New RutinaImportacionDTO With {.Codigo = "ZONAS_GRUPOS_PROVEEDOR", .Nombre = "Zonas y grupos de proveedor", .Descripcion = "k95.kdxj + kdxk (maestros reales) -> cat_zonas + cat_grupos_proveedores"},
            New RutinaImportacionDTO With {.Codigo = "VENDEDORES", .Nombre = "Vendedores", .Descripcion = "k95.kduv -> cat_vendedores (incluye % de comision sobre venta y sobre cobranza)"},
            New RutinaImportacionDTO With {.Codigo = "CUENTAS_CONTABLES", .Nombre = "Cuentas contables", .Descripcion = "k95.kdc1YY (catalogo del ejercicio) -> tes_cuentas_contables, con jerarquia y agrupador SAT"},
            New RutinaImportacionDTO With {.Codigo = "POLIZAS_CONTABLES", .Nombre = "Polizas contables", .Descripcion = "k95.kdc&lt;ejercicio&gt;&lt;mes&gt; -> tes_polizas + tes_polizas_detalle, de la sucursal de la empresa"},
            New RutinaImportacionDTO With {.Codigo = "PROVEEDORES", .Nombre = "Proveedores", .Descripcion = "k95.kdxd -> cat_proveedores"},
            New RutinaImportacionDTO With {.Codigo = "PROVEEDORES_FISCAL", .Nombre = "Proveedores - datos fiscales CFDI", .Descripcion = "k95.kdfedfprov + kdfedir -> cat_proveedores (curp/razon_social/cp_fiscal)"},
            New RutinaImportacionDTO With {.Codigo = "CLIENTES", .Nombre = "Clientes", .Descripcion = "k95.kdud -> cat_clientes (incluye su vendedor, kdud.c12)"},
            New RutinaImportacionDTO With {.Codigo = "SAT_CLAVE_PROD_SERV", .Nombre = "SAT - Clave prod/serv", .Descripcion = "k95.kdfe33satprd -> cat_sat_clave_prod_serv"},
            New RutinaImportacionDTO With {.Codigo = "SAT_CLAVE_UNIDAD", .Nombre = "SAT - Clave unidad", .Descripcion = "k95.kdfe33satum -> cat_sat_clave_unidad"},
            New RutinaImportacionDTO With {.Codigo = "SAT_OBJETO_IMPUESTO", .Nombre = "SAT - Objeto de impuesto", .Descripcion = "k95.kdfe33satobjimp -> cat_sat_objeto_impuesto"},
            New RutinaImportacionDTO With {.Codigo = "SAT_REGIMEN_FISCAL", .Nombre = "SAT - Regimen fiscal", .Descripcion = "k95.kdfe33satrf -> cat_sat_regimen_fiscal"},
            New RutinaImportacionDTO With {.Codigo = "SAT_USO_CFDI", .Nombre = "SAT - Uso CFDI", .Descripcion = "k95.kdfe33satuso -> cat_sat_uso_cfdi"},
            New RutinaImportacionDTO With {.Codigo = "SAT_FORMA_PAGO", .Nombre = "SAT - Forma de pago", .Descripcion = "k95.kdfe33satfopg -> cat_sat_forma_pago"},
            New RutinaImportacionDTO With {.Codigo = "SAT_PAIS", .Nombre = "SAT - Pais", .Descripcion = "k95.kdfe33satpais -> cat_sat_pais"},
            New RutinaImportacionDTO With {.Codigo = "ARTICULOS", .Nombre = "Articulos", .Descripcion = "k95.kdii -> cat_articulos + cat_articulo_precios_rango (tramo abierto por lista, 5 niveles/IEPS)"},
            New RutinaImportacionDTO With {.Codigo = "ARTICULOS_UNIDAD_ALTERNA", .Nombre = "Articulos - unidad alterna", .Descripcion = "k95.kdii c12/c13 -> cat_articulos.unidad_alterna_id/factor_conversion"},
            New RutinaImportacionDTO With {.Codigo = "ARTICULOS_SAT", .Nombre = "Articulos - clave SAT y objeto de impuesto", .Descripcion = "k95.kdfe33relprd -> cat_articulos.clave_prod_serv_sat + objeto_impuesto (despues de los catalogos SAT: valida contra ellos)"},
            New RutinaImportacionDTO With {.Codigo = "EXISTENCIAS", .Nombre = "Existencias", .Descripcion = "k95.kdik (excl. almacen virtual 99) -> cat_existencias_articulo"},
            New RutinaImportacionDTO With {.Codigo = "LIMITES_EXISTENCIAS", .Nombre = "Limites de existencia", .Descripcion = "k95.kdsucalmreo (tipo=1) -> cat_existencias_articulo.minimo/punto_reorden/maximo"},
            New RutinaImportacionDTO With {.Codigo = "PRECIOS_RANGO", .Nombre = "Precios por rango/sucursal", .Descripcion = "k95.kdrango (c3 = lista) -> cat_articulo_precios_rango, un renglon por lista con su rango encadenado; Ruta fija; solo la sucursal de esta empresa"},
            New RutinaImportacionDTO With {.Codigo = "USUARIOS_CAJEROS", .Nombre = "Usuarios y cajeros", .Descripcion = "k95.kdusau + pos95cajero + pos95caja -> sis_usuarios"},
            New RutinaImportacionDTO With {.Codigo = "SALDOS_CXC", .Nombre = "Saldos iniciales CxC (staging)", .Descripcion = "k95.kdue (D, saldo>0) -> stg_saldos_iniciales_cxc"},
            New RutinaImportacionDTO With {.Codigo = "SALDOS_CXP", .Nombre = "Saldos iniciales CxP (staging)", .Descripcion = "k95.kdxe (A, saldo>0) -> stg_saldos_iniciales_cxp"},
            New RutinaImportacionDTO With {.Codigo = "SALDOS_INICIALES_APLICAR", .Nombre = "Aplicar saldos iniciales CxC/CxP", .Descripcion = "stg_saldos_iniciales_cxc/cxp -> cargos reales via CxCPos/CxPPos (motor de documentos)"},
            New RutinaImportacionDTO With {.Codigo = "LOGISTICA_CHOFERES", .Nombre = "Logistica - choferes", .Descripcion = "k95.operador -> log_choferes"},
            New RutinaImportacionDTO With {.Codigo = "LOGISTICA_VEHICULOS", .Nombre = "Logistica - vehiculos", .Descripcion = "k95.transporte -> log_vehiculos"},
            New RutinaImportacionDTO With {.Codigo = "LOGISTICA_EMBARQUES", .Nombre = "Logistica - embarques historicos (staging)", .Descripcion = "k95.tablalogistica + tabembdet -> stg_embarques_kepler(_detalle)"},
            New RutinaImportacionDTO With {.Codigo = "LOGISTICA_GASTOS", .Nombre = "Logistica - gastos de flotilla (staging)", .Descripcion = "k95.gastoslogistica -> stg_gastos_logistica_kepler"},
            New RutinaImportacionDTO With {.Codigo = "MAS_VENDIDOS", .Nombre = "Mas vendidos del punto de venta", .Descripcion = "k95.kdm2+kdm1 (ventas) -> ven_mas_vendidos"},
            New RutinaImportacionDTO With {.Codigo = "RECETAS", .Nombre = "Recetas de produccion (BOM)", .Descripcion = "k95.kdpu3 (recetario oficial) -> pro_recetas + pro_recetas_detalle, y marca los productos como FABRICACION. Las versiones anteriores se derivan del consumo real (k95.kdij) porque kdpu3 solo guarda la vigente"},
            New RutinaImportacionDTO With {.Codigo = "PRODUCCION_ORDENES", .Nombre = "Reconstruir corridas de planta como ordenes", .Descripcion = "k95.kdij (N/A/90 + N/D/90 del mismo folio) -> pro_ordenes_produccion + los dos ven_documentos y sus movimientos, por el motor y en orden cronologico. Acepta rango de fechas"},
            New RutinaImportacionDTO With {.Codigo = "HISTORIA_INVENTARIO", .Nombre = "Rejugar el inventario completo desde cero", .Descripcion = "k95.kdij entero, en orden cronologico y por el motor: cada movimiento convertido a unidad base, las corridas de planta como ordenes. NO importar EXISTENCIAS antes: la existencia se calcula, no se copia. Al final corrige las compras con el precio del bulto junto a la unidad base (unidad y costo, sin mover la existencia; docs/77 §14)"},
            New RutinaImportacionDTO With {.Codigo = "HISTORIA_DINERO", .Nombre = "Rejugar anticipos, cobros y pagos", .Descripcion = "k95.kduf + kdxf (las aplicaciones reales de Kepler) -> anticipos, cobros y pagos por el motor, cada uno por su cuenta de tesoreria segun la cuenta contable que uso su poliza"},
            New RutinaImportacionDTO With {.Codigo = "CUADRE_FOTO", .Nombre = "Cuadre contra la foto de Kepler", .Descripcion = "Despues de rejugar: lo que falte o sobre contra kdil / kdue / kdxe de la sucursal se asienta como el ultimo movimiento (ajuste de inventario al costo promedio, Ajuste de saldo a cliente y a proveedor). La historia no se toca. Ver docs/77 §13"}
        }
        For Each r As RutinaImportacionDTO In lista
            ' A code with no entry gets an empty array rather than Nothing, which is the same
            ' default ObtenerDependenciasFaltantesPgAdmin uses, so both treat an undeclared
            ' routine as having no dependencies.
            r.Dependencias = If(DependenciasRutinaPgAdmin.ContainsKey(r.Codigo), DependenciasRutinaPgAdmin(r.Codigo), Array.Empty(Of String)())
        Next
        Return lista
    End Function

    '-----------------------------------------------------------------------------------------
    ' Origen (Postgres de PgAdmin) -> destino local: cada consulta tiene su
    ' conexion y su DataTable propios, sin modo ni filtros.
    '-----------------------------------------------------------------------------------------

    ''' <summary>Conteo fila por fila del origen del Postgres viejo.</summary>
    Public Function ObtenerConteoOrigenPgAdmin(codigo As String, cnPg As NpgsqlConnection) As Integer?
        ' Returns Nothing for an unknown code, so callers can tell "no origin query" apart from an
        ' origin with zero rows.
        If Not ConsultaOrigenPorRutinaPgAdmin.ContainsKey(codigo) Then Return Nothing
        Try
            ' Wrapping the stored query as a subquery counts any SELECT without editing it; for a
            ' query Q the text becomes "SELECT COUNT(*) FROM (Q) t", and PostgreSQL needs the
            ' alias t on a subquery in FROM.
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM (" & ConsultaOrigenPorRutinaPgAdmin(codigo) & ") t", cnPg)
                ' COUNT(*) comes back as a 64-bit value; a count above Int32.MaxValue makes
                ' Convert.ToInt32 throw, and the Catch below turns that into Nothing as well.
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        Catch
            ' Vista/tabla que no existe en este PgAdmin no rompe el conteo.
            Return Nothing
        End Try
    End Function

    ''' <summary>Muestra del origen del Postgres viejo: la fila tal como sale, sin transformar.</summary>
    Public Function ObtenerPreviewOrigenPgAdmin(codigo As String, cnPg As NpgsqlConnection, Optional limite As Integer = 15) As DataTable
        Dim dt As New DataTable()
        ' An unknown code yields a DataTable with no columns and no rows, not an error table.
        If Not ConsultaOrigenPorRutinaPgAdmin.ContainsKey(codigo) Then Return dt
        Try
            ' The limit is appended to the end of the stored query, so with the default of 15 at
            ' most 15 rows are read.
            Using cmd As New NpgsqlCommand(ConsultaOrigenPorRutinaPgAdmin(codigo) & " LIMIT " & limite, cnPg)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                    For i As Integer = 0 To dr.FieldCount - 1
                        ' Every column is typed String, so values of any PostgreSQL type can be
                        ' shown in one grid without conversion rules.
                        dt.Columns.Add(dr.GetName(i), GetType(String))
                    Next
                    While dr.Read()
                        Dim row As DataRow = dt.NewRow()
                        For i As Integer = 0 To dr.FieldCount - 1
                            ' DBNull is shown as an empty string, so a null and an empty text
                            ' value look identical in the preview.
                            row(i) = If(dr.IsDBNull(i), "", dr.GetValue(i).ToString())
                        Next
                        dt.Rows.Add(row)
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' Preview best-effort: la columna de destino sigue mostrando lo activo.
            dt = New DataTable()
            ' On any failure the partial table is discarded and the caller still gets a DataTable:
            ' one column named "error" holding the exception message.
            dt.Columns.Add("error", GetType(String))
            dt.Rows.Add(ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>Muestra de la tabla de destino local, filtrada a la empresa de esta BD.</summary>
    Public Function ObtenerPreviewDestinoPgAdmin(codigo As String, cnMy As NpgsqlConnection, empresaId As Integer, Optional limite As Integer = 15) As DataTable
        Dim dt As New DataTable()
        ' As on the origin side, an unknown code returns an empty table with no columns.
        If Not TablaDestinoPorRutinaPgAdmin.ContainsKey(codigo) Then Return dt
        Dim tabla As String = TablaDestinoPorRutinaPgAdmin(codigo)
        Try
            Dim tieneEmpresa As Boolean = False
            ' Checks the current schema for an empresa_id column, so shared tables without that
            ' column are shown unfiltered instead of failing.
            Using c As New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.columns WHERE table_schema=current_schema() AND table_name=@t AND column_name='empresa_id'", cnMy)
                c.Parameters.AddWithValue("@t", tabla)
                tieneEmpresa = Convert.ToInt32(c.ExecuteScalar()) > 0
            End Using
            ' The table name comes from the routine lookup and is concatenated, not bound; ORDER
            ' BY id DESC shows the highest ids first, and a table without an id column fails into
            ' the error table below.
            Dim sql As String = "SELECT * FROM " & tabla &
                                If(tieneEmpresa, " WHERE empresa_id=@e", "") &
                                " ORDER BY id DESC LIMIT " & limite
            Using da As New NpgsqlDataAdapter(sql, cnMy)
                ' The @e parameter is added only when the WHERE clause that uses it was built.
                If tieneEmpresa Then da.SelectCommand.Parameters.AddWithValue("@e", empresaId)
                da.Fill(dt)
            End Using
        Catch ex As Exception
            dt = New DataTable()
            dt.Columns.Add("error", GetType(String))
            dt.Rows.Add(ex.Message)
        End Try
        Return dt
    End Function

    ''' <summary>Llena FilasOrigen para cada rutina en una sola conexion al PgAdmin.</summary>
    Public Sub ActualizarConteosOrigenPgAdmin(rutinas As List(Of RutinaImportacionDTO))
        ' Connection settings are stored under the key "RP_PGADMIN"; with no settings or a blank
        ' server the method returns and leaves every FilasOrigen untouched.
        Dim c = ObtenerConexionImportacion("RP_PGADMIN")
        If c Is Nothing OrElse String.IsNullOrWhiteSpace(c.Server) Then Return
        Try
            ' Timeout=30 is the Npgsql connection timeout in seconds, longer than the 8 used for a
            ' single preview, since this opens once for the whole list.
            Dim cs = String.Format("Host={0};Port={1};Username={2};Password={3};Database={4};Timeout=30;",
                                   c.Server, c.Puerto, c.Usuario, c.Password, c.BaseDatos)
            Using cnPg As New NpgsqlConnection(cs)
                ' If opening fails, the empty Catch swallows it and each routine keeps whatever
                ' FilasOrigen it already had.
                cnPg.Open()
                For Each r In rutinas
                    ' All counts share this one connection; a failing query only sets that
                    ' routine's count to Nothing, because ObtenerConteoOrigenPgAdmin catches its
                    ' own errors.
                    r.FilasOrigen = ObtenerConteoOrigenPgAdmin(r.Codigo, cnPg)
                Next
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Comparativo completo de una rutina: el origen tal cual (Postgres viejo) y
    ''' el destino local. Cada consulta tiene su conexion y su DataTable propios;
    ''' sin modo, sin filtros.
    ''' </summary>
    Public Function ObtenerPreviewCompletoPgAdmin(codigo As String, empresaId As Integer) As (origen As DataTable, destino As DataTable)
        Dim c = ObtenerConexionImportacion("RP_PGADMIN")
        Dim origen As New DataTable()
        Dim destino As New DataTable()
        ' Without origin settings both sides come back empty, and the destination is not read
        ' either.
        If c Is Nothing OrElse String.IsNullOrWhiteSpace(c.Server) Then Return (origen, destino)

        ' The short 8-second connection timeout makes an unreachable origin fail quickly, so the
        ' screen is not held up.
        Dim cs = String.Format("Host={0};Port={1};Username={2};Password={3};Database={4};Timeout=8;", c.Server, c.Puerto, c.Usuario, c.Password, c.BaseDatos)
        Try
            Using cnPg As New NpgsqlConnection(cs)
                cnPg.Open()
                ' Query errors are already turned into an error table inside
                ' ObtenerPreviewOrigenPgAdmin, so this Catch mainly handles a failure to build or
                ' open the connection.
                origen = ObtenerPreviewOrigenPgAdmin(codigo, cnPg)
            End Using
        Catch ex As Exception
            ' PgAdmin caido o inaccesible: el preview degrada bonito y el resto sigue sano.
            origen = New DataTable()
            origen.Columns.Add("No se pudo leer el origen", GetType(String))
            ' When Puerto has no value, the Nothing concatenates as an empty string, so the line
            ' reads "server: (base ...)" with no port.
            origen.Rows.Add("No hay conexion con " & c.Server & ":" & If(c.Puerto.HasValue, c.Puerto.Value.ToString(), Nothing) & " (base " & c.BaseDatos & ").")
            origen.Rows.Add("Revisa que el servidor este encendido, que haya ruta hasta el, y que su")
            origen.Rows.Add("pg_hba.conf autorice a ESTA maquina -- si te cambio la IP, la linea de antes ya no aplica.")
            origen.Rows.Add("Detalle: " & ex.Message)
        End Try
        ' The destination is read whatever happened on the origin side, but outside any Try, so a
        ' failure to open the local connection propagates to the caller.
        Using cnMy As NpgsqlConnection = Conexion.ObtenerConexion()
            cnMy.Open()
            destino = ObtenerPreviewDestinoPgAdmin(codigo, cnMy, empresaId)
        End Using
        Return (origen, destino)
    End Function

    ''' <summary>Rutinas PgAdmin aplicadas en esta empresa (puntos verdes).</summary>
    Public Function ObtenerRutinasPgAdminAplicadas(empresaId As Integer) As HashSet(Of String)
        Dim apl As New HashSet(Of String)()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A routine counts as applied once any log row with action IMPORTAR_RP_PGADMIN names
            ' it in entidad for this company; DISTINCT collapses repeated runs into one entry.
            Using cmd As New NpgsqlCommand("SELECT DISTINCT entidad FROM sis_bitacora_sistema WHERE accion='IMPORTAR_RP_PGADMIN' AND entidad_id=@e", cn)
                ' entidad_id is compared as text, hence the company id is converted to a string
                ' before binding.
                cmd.Parameters.AddWithValue("@e", empresaId.ToString())
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        apl.Add(dr.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return apl
    End Function

    ''' <summary>
    ''' Dependencias duras de una rutina que no estan aplicadas para la empresa.
    ''' Aplicable solo si devuelve vacio. Lista vacia = no se declara dependencia.
    ''' </summary>
    Public Function ObtenerDependenciasFaltantesPgAdmin(codigo As String, aplicadas As HashSet(Of String)) As List(Of String)
        ' Keeps declared dependencies that are missing from aplicadas, in their declared order; if
        ' a routine declared {A, B} and only A were applied, the result is [B]. An empty result
        ' means the routine can be applied.
        Return (If(DependenciasRutinaPgAdmin.ContainsKey(codigo), DependenciasRutinaPgAdmin(codigo), Array.Empty(Of String)())) _
            .Where(Function(d) Not aplicadas.Contains(d)).ToList()
    End Function

End Module
