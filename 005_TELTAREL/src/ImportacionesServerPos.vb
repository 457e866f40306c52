' Holds the lookup tables for importing data from a POS server database (schema k95) into local
' PostgreSQL tables, plus the routines that read, save and test the import connection settings
' kept in sis_conexiones_importacion. Upper-case routine keys link three dictionaries: one lists
' each routine's dependency keys, one gives its destination table and one gives its source SELECT.
' Not every key appears in all three. ObtenerConexionImportacion and GuardarConexion work through
' the application's connection from Conexion.ObtenerConexion. ProbarConexionPostgres opens a
' separate connection built only from the DTO's fields and never touches the local database.
Imports Npgsql

Partial Public Module ImportacionesServerPos

#Region "Tablas destino por rutina (pgAdmin)"

    ''' <summary>
    ''' Maps each routine key to the routine keys listed as its dependencies; an empty array means
    ''' none. Chains are transitive: CUADRE_FOTO lists HISTORIA_DINERO, which lists
    ''' HISTORIA_INVENTARIO, which lists RECETAS, which lists ARTICULOS. Several keys here
    ''' (CUENTAS_CONTABLES, POLIZAS_CONTABLES, RECETAS, PRODUCCION_ORDENES, HISTORIA_INVENTARIO,
    ''' HISTORIA_DINERO, CUADRE_FOTO) have no destination table in TablaDestinoPorRutinaPgAdmin.
    ''' Indexing that dictionary with them throws KeyNotFoundException, so use TryGetValue there.
    ''' Keys use the default case-sensitive comparer, so lookups must match the upper-case spelling.
    ''' </summary>
    Private ReadOnly DependenciasRutinaPgAdmin As New Dictionary(Of String, String()) From {
        {"LINEAS", New String() {}},
        {"GRUPOS", New String() {}},
        {"UNIDADES", New String() {}},
        {"SUCURSALES_ALMACENES", New String() {}},
        {"ZONAS_GRUPOS_PROVEEDOR", New String() {}},
        {"VENDEDORES", New String() {}},
        {"PROVEEDORES", New String() {"ZONAS_GRUPOS_PROVEEDOR"}},
        {"PROVEEDORES_FISCAL", New String() {"PROVEEDORES"}},
        {"CLIENTES", New String() {}},
        {"ARTICULOS", New String() {"LINEAS", "GRUPOS", "UNIDADES"}},
        {"ARTICULOS_UNIDAD_ALTERNA", New String() {"ARTICULOS"}},
        {"EXISTENCIAS", New String() {"ARTICULOS", "SUCURSALES_ALMACENES"}},
        {"ARTICULOS_SAT", New String() {"ARTICULOS", "SAT_CLAVE_PROD_SERV", "SAT_CLAVE_UNIDAD"}},
        {"MAS_VENDIDOS", New String() {"ARTICULOS", "SUCURSALES_ALMACENES"}},
        {"LIMITES_EXISTENCIAS", New String() {"ARTICULOS", "SUCURSALES_ALMACENES"}},
        {"PRECIOS_RANGO", New String() {"ARTICULOS"}},
        {"USUARIOS_CAJEROS", New String() {"SUCURSALES_ALMACENES"}},
        {"CUENTAS_CONTABLES", New String() {}},
        {"POLIZAS_CONTABLES", New String() {"CUENTAS_CONTABLES"}},
        {"SAT_CLAVE_PROD_SERV", New String() {}},
        {"SAT_CLAVE_UNIDAD", New String() {}},
        {"SAT_OBJETO_IMPUESTO", New String() {}},
        {"SAT_REGIMEN_FISCAL", New String() {}},
        {"SAT_USO_CFDI", New String() {}},
        {"SAT_FORMA_PAGO", New String() {}},
        {"SAT_PAIS", New String() {}},
        {"SALDOS_CXC", New String() {"CLIENTES"}},
        {"SALDOS_CXP", New String() {"PROVEEDORES"}},
        {"SALDOS_INICIALES_APLICAR", New String() {"SALDOS_CXC", "SALDOS_CXP"}},
        {"LOGISTICA_CHOFERES", New String() {}},
        {"LOGISTICA_VEHICULOS", New String() {}},
        {"LOGISTICA_EMBARQUES", New String() {"LOGISTICA_CHOFERES", "LOGISTICA_VEHICULOS"}},
        {"LOGISTICA_GASTOS", New String() {"LOGISTICA_VEHICULOS"}},
        {"RECETAS", New String() {"ARTICULOS", "UNIDADES"}},
        {"PRODUCCION_ORDENES", New String() {"RECETAS", "EXISTENCIAS", "SUCURSALES_ALMACENES"}},
        {"HISTORIA_INVENTARIO", New String() {"RECETAS", "SUCURSALES_ALMACENES", "ARTICULOS_UNIDAD_ALTERNA", "PRECIOS_RANGO"}},
        {"HISTORIA_DINERO", New String() {"HISTORIA_INVENTARIO", "CLIENTES", "PROVEEDORES"}},
        {"CUADRE_FOTO", New String() {"HISTORIA_INVENTARIO", "HISTORIA_DINERO"}}
    }

    ''' <Summary>
    ''' Diccionario de rutinas pgAdmin con su tabla destino.
    ''' </Summary>
    Public ReadOnly TablaDestinoPorRutinaPgAdmin As New Dictionary(Of String, String) From {
        {"LINEAS", "cat_lineas_articulo"},
        {"GRUPOS", "cat_grupos_articulo"},
        {"UNIDADES", "cat_unidades_medida"},
        {"SUCURSALES_ALMACENES", "sis_sucursales"},
        {"ZONAS_GRUPOS_PROVEEDOR", "cat_grupos_proveedores"},
        {"VENDEDORES", "cat_vendedores"},
        {"PROVEEDORES", "cat_proveedores"},
        {"PROVEEDORES_FISCAL", "cat_proveedores"},
        {"CLIENTES", "cat_clientes"},
        {"ARTICULOS", "cat_articulos"},
        {"ARTICULOS_UNIDAD_ALTERNA", "cat_articulos"},
        {"EXISTENCIAS", "cat_existencias_articulo"},
        {"ARTICULOS_SAT", "cat_articulos"},
        {"MAS_VENDIDOS", "ven_mas_vendidos"},
        {"LIMITES_EXISTENCIAS", "cat_existencias_articulo"},
        {"PRECIOS_RANGO", "cat_articulo_precios_rango"},
        {"USUARIOS_CAJEROS", "sis_usuarios"},
        {"SAT_CLAVE_PROD_SERV", "cat_sat_clave_prod_serv"},
        {"SAT_CLAVE_UNIDAD", "cat_sat_clave_unidad"},
        {"SAT_OBJETO_IMPUESTO", "cat_sat_objeto_impuesto"},
        {"SAT_REGIMEN_FISCAL", "cat_sat_regimen_fiscal"},
        {"SAT_USO_CFDI", "cat_sat_uso_cfdi"},
        {"SAT_FORMA_PAGO", "cat_sat_forma_pago"},
        {"SAT_PAIS", "cat_sat_pais"},
        {"SALDOS_CXC", "stg_saldos_iniciales_cxc"},
        {"SALDOS_CXP", "stg_saldos_iniciales_cxp"},
        {"SALDOS_INICIALES_APLICAR", "ven_documentos"},
        {"LOGISTICA_CHOFERES", "log_choferes"},
        {"LOGISTICA_VEHICULOS", "log_vehiculos"},
        {"LOGISTICA_EMBARQUES", "stg_embarques_kepler"},
        {"LOGISTICA_GASTOS", "stg_gastos_logistica_kepler"}
    }

    ''' <Summary>
    ''' Consultas origen servidor POS (k95) por rutina pgAdmin.
    ''' </Summary>
    Private ReadOnly ConsultaOrigenPorRutinaPgAdmin As New Dictionary(Of String, String) From {
        {"LINEAS", "SELECT c1 codigo, c2 descripcion FROM k95.kdig WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"GRUPOS", "SELECT c1 codigo, c2 descripcion FROM k95.kdif WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"UNIDADES", "SELECT c1 codigo, c2 descripcion FROM k95.kdid WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"SUCURSALES_ALMACENES", "SELECT 'sucursal' tipo, c1 codigo, c2 nombre FROM k95.kdms WHERE c1 IS NOT NULL AND trim(c1)<>'' AND trim(c1)<>'99' UNION ALL SELECT 'almacen', c1 || '-' || c2::text, c3 FROM k95.kdiq WHERE c1 IS NOT NULL AND trim(c1)<>'' AND trim(c1)<>'99' AND c2 IS NOT NULL"},
        {"ZONAS_GRUPOS_PROVEEDOR", "SELECT 'grupo' tipo, c1 codigo, c2 descripcion FROM k95.kdxj WHERE c1 IS NOT NULL AND trim(c1)<>'' UNION ALL SELECT 'zona', c1, c2 FROM k95.kdxk WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"VENDEDORES", "SELECT c2 codigo, c3 nombre, c4 pct_venta, c6 pct_cobranza FROM k95.kduv WHERE c2 IS NOT NULL AND trim(c2)<>''"},
        {"CUENTAS_CONTABLES", "SELECT c1 cuenta, c2 nombre FROM k95.kdc126 WHERE c1 IS NOT NULL AND trim(c1)<>'' ORDER BY c1"},
        {"POLIZAS_CONTABLES", "SELECT c1 poliza, c2 fecha, c3 cuenta, c4 cargo_abono, c8 tipo, c14 sucursal FROM k95.kdc22609 WHERE c3 IS NOT NULL AND trim(c3)<>'' ORDER BY c1"},
        {"PROVEEDORES", "SELECT c2 codigo, c3 nombre, c6 estado, c7 telefono, c10 rfc, c13 grupo, c14 zona FROM k95.kdxd WHERE c2 IS NOT NULL AND trim(c2)<>''"},
        {"PROVEEDORES_FISCAL", "SELECT f.c1 codigo, f.c2 curp, f.c3 nacionalidad, d.c19 razon_social, d.c13 cp FROM k95.kdfedfprov f LEFT JOIN k95.kdfedir d ON d.c1='4' AND d.c2=f.c1 WHERE f.c1 IS NOT NULL AND trim(f.c1)<>''"},
        {"CLIENTES", "SELECT c2 codigo, c3 nombre, c4 calle_numero, c5 colonia, c6 poblacion, c7 telefono, c12 vendedor FROM k95.kdud WHERE c2 IS NOT NULL AND trim(c2)<>''"},
        {"ARTICULOS", "SELECT c1 codigo, c2 descripcion, c3 linea, c5 grupo, c11 unidad, c14 precio1, c18 iva, c19 ieps FROM k95.kdii WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"ARTICULOS_UNIDAD_ALTERNA", "SELECT c1 codigo, c12 unidad_alterna, c13 factor FROM k95.kdii WHERE c12 IS NOT NULL AND trim(c12)<>''"},
        {"EXISTENCIAS", "SELECT c1 sucursal, c2 articulo, (c4+c5-c6) existencia, (c7+c8-c9) valor FROM k95.kdik WHERE c1 IS NOT NULL AND trim(c1)<>'' AND trim(c1)<>'99' AND c2 IS NOT NULL AND trim(c2)<>''"},
        {"LIMITES_EXISTENCIAS", "SELECT c1 almacen, c3 articulo, c4 minimo, c5 punto_reorden, c6 maximo FROM k95.kdsucalmreo WHERE c2=1 AND c1 IS NOT NULL AND trim(c1)<>''"},
        {"PRECIOS_RANGO", "SELECT c1 sucursal, c2 articulo, c3 rango, c4 precio, c5 limite_inf, c6 limite_sup FROM k95.kdrango WHERE c2 IS NOT NULL AND trim(c2)<>''"},
        {"USUARIOS_CAJEROS", "SELECT u.c1 usuario, cj.k_nombre nombre, cj.k_bandsupervisor supervisor, cj.c6 sucursal FROM k95.kdusau u LEFT JOIN k95.pos95cajero cj ON cj.k_cajero=u.c1 WHERE u.c1 IS NOT NULL AND trim(u.c1)<>''"},
        {"SAT_CLAVE_PROD_SERV", "SELECT c1 clave, c2 descripcion, c3 incluye_iva, c4 incluye_ieps FROM k95.kdfe33satprd WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"SAT_CLAVE_UNIDAD", "SELECT c1 clave, c2 nombre, c7 simbolo FROM k95.kdfe33satum WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"SAT_OBJETO_IMPUESTO", "SELECT c1 clave, c2 descripcion FROM k95.kdfe33satobjimp WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"SAT_REGIMEN_FISCAL", "SELECT c1 clave, c2 descripcion, c3 aplica_fisica, c4 aplica_moral FROM k95.kdfe33satrf WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"SAT_USO_CFDI", "SELECT c1 clave, c2 descripcion, c3 aplica_fisica, c4 aplica_moral FROM k95.kdfe33satuso WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"SAT_FORMA_PAGO", "SELECT c1 clave, c2 descripcion FROM k95.kdfe33satfopg WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"SAT_PAIS", "SELECT c1 clave, c2 nombre, c6 agrupacion FROM k95.kdfe33satpais WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"SALDOS_CXC", "SELECT a.c2 cliente, a.c20 saldo, a.c7::date fecha, a.c6 folio, b.c5 descripcion FROM k95.kdue a LEFT JOIN k95.kdmm b ON b.c1='U' AND b.c2=a.c3 AND b.c3=a.c4 AND b.c4=a.c5 WHERE a.c3='D' AND a.c20>0"},
        {"SALDOS_CXP", "SELECT a.c2 proveedor, a.c20 saldo, a.c7::date fecha, a.c6 folio, b.c5 descripcion FROM k95.kdxe a LEFT JOIN k95.kdmm b ON b.c1='U' AND b.c2=a.c3 AND b.c3=a.c4 AND b.c4=a.c5 WHERE a.c3='A' AND a.c20>0"},
        {"LOGISTICA_CHOFERES", "SELECT c1 codigo, c2 nombre, c3 paterno, c4 materno, c5 rfc, c6 curp, c7 licencia, c11 telefono FROM k95.operador WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"LOGISTICA_VEHICULOS", "SELECT c1 codigo, c2 descripcion, c3 placas, c5 marca, c4 kilometraje, c10 poliza, c11::date poliza_vence, c13 peso_bruto FROM k95.transporte WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"LOGISTICA_EMBARQUES", "SELECT c1 folio, c2 chofer, c3 vehiculo, c4::date fecha_carga, c11 origen, c7 destino, c8 kilos, c9 tarimas, c12 importe, c14 estatus FROM k95.tablaLogistica WHERE c1 IS NOT NULL AND trim(c1)<>''"},
        {"LOGISTICA_GASTOS", "SELECT c1 id, c2 folio_documento, c3::date fecha, c4 solicito, c5 autorizo, c8 importe, c10 vehiculo, c13 embarque FROM k95.gastoslogistica WHERE c1 IS NOT NULL"},
        {"ARTICULOS_SAT", "SELECT trim(c1) articulo, trim(COALESCE(c2,'')) clave_sat, trim(COALESCE(c6,'')) objeto_impuesto FROM k95.kdfe33relprd WHERE trim(COALESCE(c2,'')) <> '' OR trim(COALESCE(c6,'')) <> '' ORDER BY trim(c1)"},
        {"MAS_VENDIDOS", "SELECT d.c1 sucursal, trim(d.c8) articulo, COUNT(*) veces, SUM(d.c9) cantidad, MAX(h.c9)::date ultima_venta FROM k95.kdm2 d JOIN k95.kdm1 h ON h.c1=d.c1 AND h.c2=d.c2 AND h.c3=d.c3 AND h.c4=d.c4 AND h.c5=d.c5 AND h.c6=d.c6 WHERE h.c2='U' AND h.c3='D' AND d.c8 IS NOT NULL AND trim(d.c8)<>'' GROUP BY d.c1, trim(d.c8) ORDER BY COUNT(*) DESC"}
    }

#End Region

    ''' <summary>
    ''' Keys are four pipe-separated parts, e.g. "X|A|27|2". A caller must build the key with the
    ''' same separator and no padding, or the lookup misses. One Tipo can appear under several keys
    ''' that differ in Serie or ACredito, as AS0201 does five times. An empty Serie marks no series.
    ''' EsProveedor and SinInventario are False wherever the initializer omits them, so the U|D
    ''' entries are all non-supplier, inventory-affecting families.
    ''' </summary>
    Private ReadOnly FamiliasDocumento As New Dictionary(Of String, FamiliaDoc) From {
        {"U|D|45|1", New FamiliaDoc With {.Tipo = "VS0103", .ACredito = True, .Serie = ""}},
        {"U|D|10|1", New FamiliaDoc With {.Tipo = "VS0201", .ACredito = False, .Serie = ""}},
        {"U|D|10|2", New FamiliaDoc With {.Tipo = "VS0201", .ACredito = True, .Serie = "C"}},
        {"X|A|5|1", New FamiliaDoc With {.Tipo = "CE0104", .ACredito = True, .Serie = "", .EsProveedor = True}},
        {"X|A|5|2", New FamiliaDoc With {.Tipo = "CE0104", .ACredito = False, .Serie = "T", .EsProveedor = True}},
        {"X|A|40|1", New FamiliaDoc With {.Tipo = "CE0102", .ACredito = False, .Serie = "", .EsProveedor = True}},
        {"X|A|10|1", New FamiliaDoc With {.Tipo = "AS0201", .ACredito = True, .Serie = "", .EsProveedor = True, .SinInventario = True}},
        {"X|A|20|1", New FamiliaDoc With {.Tipo = "AS0201", .ACredito = True, .Serie = "OE", .EsProveedor = True, .SinInventario = True}},
        {"X|A|11|1", New FamiliaDoc With {.Tipo = "AS0201", .ACredito = True, .Serie = "PR", .EsProveedor = True, .SinInventario = True}},
        {"X|A|27|1", New FamiliaDoc With {.Tipo = "AS0201", .ACredito = True, .Serie = "AC", .EsProveedor = True, .SinInventario = True}},
        {"X|A|27|2", New FamiliaDoc With {.Tipo = "AS0201", .ACredito = True, .Serie = "FL", .EsProveedor = True, .SinInventario = True}},
        {"X|A|15|1", New FamiliaDoc With {.Tipo = "TN0201", .ACredito = False, .Serie = "", .EsProveedor = True, .SinInventario = True}}
    }

    ''' <summary>
    ''' Uses the default case-sensitive comparer, so "publico" or " PUBLICO" is not found unless the
    ''' caller upper-cases and trims first.
    ''' </summary>
    Private ReadOnly CodigosOficialesListaPrecio As New HashSet(Of String) From {"PUBLICO", "MEDIO", "MAYOREO", "ESPDIST", "RUTA"}

    ''' <summary>
    ''' Holds two-digit string codes, matching the zero-padded keys of TablaDestinoPorCodigoAccess.
    ''' </summary>
    Private ReadOnly DependenciaRutina18Access As String() = {"15", "16"}

    ''' <summary>
    ''' Keys are zero-padded strings, so "9" does not find "09". Codes "06" and "15" through "18"
    ''' have no entry, so use TryGetValue rather than the indexer for them.
    ''' </summary>
    Private ReadOnly TablaDestinoPorCodigoAccess As New Dictionary(Of String, String) From {
        {"01", "cat_unidades_medida"},
        {"02", "cat_lineas_articulo"},
        {"03", "sis_monedas"},
        {"04", "cat_listas_precios"},
        {"05", "cat_almacenes"},
        {"07", "cat_conceptos_gasto"},
        {"08", "cat_impuestos"},
        {"09", "cat_articulos"},
        {"10", "cat_articulo_precios_rango"},
        {"11", "cat_clientes"},
        {"12", "cat_proveedores"},
        {"13", "cat_existencias_articulo"},
        {"14", "sis_usuarios"}
    }

    ''' <summary>
    ''' Returns Nothing when no row matches, so callers must check before use. The ::citext cast
    ''' makes the code comparison case-insensitive. Codigo, nombre, tipo and activo are read without
    ''' a DBNull check, so a NULL in any of them throws. The nullable text columns become "" and a
    ''' NULL puerto becomes an empty Integer?.
    ''' </summary>
    Public Function ObtenerConexionImportacion(codigo As String) As ConexionImportacionDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT codigo, nombre, tipo, server, puerto, usuario, password, base_datos, ruta_archivo, activo FROM sis_conexiones_importacion WHERE codigo=@c::citext", cn)
                cmd.Parameters.AddWithValue("@c", codigo)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    If Not rd.Read() Then Return Nothing
                    Dim dto As New ConexionImportacionDTO With {.Codigo = rd.GetString(0), .Nombre = rd.GetString(1), .Tipo = rd.GetString(2)}
                    dto.Server = If(rd.IsDBNull(3), "", rd.GetString(3))
                    ' New Integer?() is needed because If with Nothing here would infer Integer
                    ' and yield 0 instead of no value.
                    dto.Puerto = If(rd.IsDBNull(4), New Integer?(), rd.GetInt32(4))
                    dto.Usuario = If(rd.IsDBNull(5), "", rd.GetString(5))
                    dto.Password = If(rd.IsDBNull(6), "", rd.GetString(6))
                    dto.BaseDatos = If(rd.IsDBNull(7), "", rd.GetString(7))
                    dto.RutaArchivo = If(rd.IsDBNull(8), "", rd.GetString(8))
                    dto.Activo = rd.GetBoolean(9)
                    Return dto
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Updates the row by code without touching tipo or activo. Blank or whitespace-only strings
    ''' and a missing port are stored as NULL, the counterpart of how ObtenerConexionImportacion
    ''' turns NULL back into "" or an empty port. A code that matches no row updates nothing and
    ''' raises no error.
    ''' </summary>
    Public Sub GuardarConexion(dto As ConexionImportacionDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE sis_conexiones_importacion SET nombre=@n, server=@s, puerto=@p, usuario=@u::citext, password=@pw, base_datos=@bd, ruta_archivo=@ra WHERE codigo=@c::citext", cn)
                cmd.Parameters.AddWithValue("@n", dto.Nombre)
                ' CObj makes both branches of If type Object, so String and DBNull.Value can share
                ' one expression.
                cmd.Parameters.AddWithValue("@s", If(String.IsNullOrWhiteSpace(dto.Server), DBNull.Value, CObj(dto.Server)))
                cmd.Parameters.AddWithValue("@p", If(dto.Puerto.HasValue, CObj(dto.Puerto.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@u", If(String.IsNullOrWhiteSpace(dto.Usuario), DBNull.Value, CObj(dto.Usuario)))
                cmd.Parameters.AddWithValue("@pw", If(String.IsNullOrWhiteSpace(dto.Password), DBNull.Value, CObj(dto.Password)))
                cmd.Parameters.AddWithValue("@bd", If(String.IsNullOrWhiteSpace(dto.BaseDatos), DBNull.Value, CObj(dto.BaseDatos)))
                cmd.Parameters.AddWithValue("@ra", If(String.IsNullOrWhiteSpace(dto.RutaArchivo), DBNull.Value, CObj(dto.RutaArchivo)))
                cmd.Parameters.AddWithValue("@c", dto.Codigo)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Runs after the update's connection is disposed and whether or not a row changed, so the
        ' log entry does not prove an update happened.
        Bitacora.RegistrarBitacora("ACTUALIZAR", "sis_conexiones_importacion", dto.Codigo, "Conexion de importacion '" & dto.Nombre & "' actualizada")
    End Sub

    ''' <summary>
    ''' Never throws: any failure, from a bad host to a refused login or a failing query, is caught
    ''' and returned with Exitoso = False and the exception text. A blank Server or Usuario from the
    ''' DTO goes straight into the builder and fails at Open, landing in that same result. When
    ''' Puerto has no value the builder keeps Npgsql's default port.
    ''' </summary>
    Public Function ProbarConexionPostgres(dto As ConexionImportacionDTO) As ResultadoConexionDTO
        Try
            Dim builder As New NpgsqlConnectionStringBuilder()
            builder.Host = dto.Server
            If dto.Puerto.HasValue Then builder.Port = dto.Puerto.Value
            builder.Username = dto.Usuario
            builder.Password = dto.Password
            builder.Database = dto.BaseDatos
            ' The connection timeout is in seconds, so an unreachable host fails within about 8
            ' seconds instead of the longer default wait.
            builder.Timeout = 8
            Dim cadena As String = builder.ConnectionString
            Using cn As New NpgsqlConnection(cadena)
                cn.Open()
                ' Counts every table the server lists in the k95 schema. A count of 0 still
                ' reports success, since only a failed connection or query sets Exitoso to False.
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema='k95'", cn)
                    Dim total As Integer = Convert.ToInt32(cmd.ExecuteScalar())
                    Return New ResultadoConexionDTO With {.Exitoso = True, .Mensaje = "Conexion exitosa. " & CStr(total) & " tablas encontradas en el esquema k95."}
                End Using
            End Using
        Catch ex As Exception
            Return New ResultadoConexionDTO With {.Exitoso = False, .Mensaje = "No se pudo conectar: " & ex.Message}
        End Try
    End Function

End Module
