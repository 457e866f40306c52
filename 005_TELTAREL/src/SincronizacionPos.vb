' Holds the shared contract of the multi-site sync and reads or writes this installation's site
' identity. The constants and read-only arrays name permissions, the version header, the id block
' size, the resend windows, the fact tables, the catalog tables in send order with their scope
' tokens, and column sets that get special handling. SitioLocal, SitioCentral and SitioPorCodigo
' all go through LeerSitio, each with its own WHERE fragment. IdentidadDeLaInstalacion and
' IdentidadDeSitioRemoto build an IdentidadSitioDTO from tes_empresas, sis_sucursales, sync_sitios
' and sync_sitio_sucursales. DeclararIdentidadLocal needs an existing local site and rewrites its
' company and branch assignment inside one transaction. Overloads without a connection open their
' own through Conexion.ObtenerConexion and hand it to the overload that takes one.
Imports System.Net.Http
Imports Npgsql

Partial Public Module SincronizacionPos

    ' ============================================================
    '  CONSTANTES DE CONTRATO
    ' ============================================================

    ''' Permiso que da acceso a los sitios de sincronizacion.
    Public Const PermisoSitios As String = "sisSitiosSincronizacion"

    ''' Version del modelo de precios compartido entre sitios. Una base
    ''' anterior a 3.475 guarda los precios sin impuestos.
    Public Const VersionModeloPrecios As String = "3.475"

    ''' <summary>
    ''' True si una base declarando <paramref name="versionOtra"/> puede
    ''' intercambiar los catalogos de precios con ESTA. Una version vacia
    ''' es incompatible.
    ''' </summary>
    Public Function ModeloPreciosCompatible(versionOtra As String) As Boolean
        ' A null, empty or whitespace-only version is rejected here, so the comparison below never
        ' receives a blank value and an unknown peer is always treated as incompatible.
        If String.IsNullOrWhiteSpace(versionOtra) Then Return False
        ' The result is the negation of EsMasNueva(VersionModeloPrecios, versionOtra), with the
        ' contract version first and the peer's second. Swapping the arguments would test the
        ' opposite direction and change which peers are refused.
        Return Not ActualizacionPos.EsMasNueva(VersionModeloPrecios, versionOtra)
    End Function

    ''' <summary>
    ''' Motivo legible para el log y el diagnostico cuando la otra base
    ''' trae un modelo de precios anterior.
    ''' <paramref name="quien"/> es quien lo dice ("esta maquina" en la
    ''' pantalla del cajero, "contra la central" en el log del punto fijo);
    ''' asi el mismo mensaje sirve en los dos lados.
    ''' </summary>
    Public Function MotivoModeloPrecios(quien As String, versionOtra As String) As String
        ' The text quotes the literal 3.475, the same value as VersionModeloPrecios, so both must
        ' change together. A blank version is shown as "(desconocida)". For example, quien "esta
        ' maquina" with versionOtra "3.4" gives "esta maquina trae la version 3.4, anterior a
        ' 3.475 (precios guardados sin impuestos). No se replica nada ..." followed by the rest of
        ' the fixed sentences.
        Return quien & " trae la version " &
               If(String.IsNullOrWhiteSpace(versionOtra), "(desconocida)", versionOtra) &
               ", anterior a 3.475 (precios guardados sin impuestos). No se replica nada hasta actualizarla: " &
               "con versiones cruzadas la caja cobraria precios equivocados. Lo capturado se queda en su cola."
    End Function

    ''' Encabezado con el que un sitio manda su version.
    Public Const EncabezadoVersionSitio As String = "X-TELTAREL-Version-Sitio"

    ''' Permiso que presenta el estado de la sincronizacion.
    Public Const PermisoEstado As String = "sisEstadoSincronizacion"

    ''' Modulo de la sincronizacion multisitio.
    Public Const ModuloMultisitio As String = "MULTISITIO"

    ''' <summary>
    ''' Ids de cada sitio: el de bloque_id N usa los ids de N*TamanoBloque a (N+1)*TamanoBloque.
    ''' </summary>
    Public Const TamanoBloque As Long = 100000000

    ''' <summary>
    ''' Ventana viva de reenvio.
    ''' </summary>
    Public Const VentanaReenvio As Long = 500

    ''' <summary>
    ''' Ventana de reenvio de los documentos de versiones.
    ''' </summary>
    Public Const VentanaReenvioVersion As Long = 5000

    ''' Marca de las tablas que viajan como catalogo (sin sitio).
    Public Const MarcaCatalogo As String = "__catalogo__"

    ''' Marca para distinguir una version apilada del original en su
    ''' identificador: "codigo#ver3".
    Public Const MarcaVersion As String = "#ver"

    Public Const MarcaXmin As String = "__xmin__"

    ''' Tolerancia en minutos del reloj para el catalogo.
    Private Const MinutosMargenCatalogo As Integer = 2

    Public Const ColumnaCodigoPerfil As String = "perfil_codigo"

    Private Const LargoMaximoUltimoError As Integer = 500

    ''' Tablas HECHO: cada fila es un movimiento/captura del sitio
    ''' que lo registro.
    Public ReadOnly TablasHechos As String() = {
        "cat_clientes",
        "cat_proveedores",
        "nom_empleados",
        "ven_documentos",
        "ven_documentos_detalle",
        "ven_documentos_detalle_auxiliar",
        "ven_documentos_pagos",
        "ven_documentos_global_detalle",
        "fis_movimientos_cfdi",
        "inv_movimientos_inventario",
        "inv_existencia_auxiliar",
        "ven_caja_sesiones",
        "ven_caja_sesiones_denominaciones",
        "ven_caja_movimientos",
        "ven_caja_arqueos",
        "ven_caja_arqueos_denominaciones",
        "ven_caja_correcciones_corte",
        "ven_documentos_revision",
        "ven_cobros_terminal",
        "tes_movimientos_tesoreria",
        "tes_arqueos",
        "tes_arqueos_denominaciones",
        "tes_conciliaciones",
        "tes_polizas",
        "tes_polizas_detalle",
        "cxc_documentos_aplicaciones",
        "cxp_documentos_aplicaciones",
        "pro_ordenes_produccion",
        "pro_ordenes_produccion_detalle",
        "maq_ordenes",
        "maq_envios",
        "maq_envios_detalle",
        "maq_recepciones",
        "maq_recepciones_detalle",
        "maq_recepciones_productos",
        "maq_devoluciones",
        "maq_devoluciones_detalle",
        "log_embarques",
        "log_embarques_documentos",
        "log_embarques_gastos",
        "log_embarques_ubicaciones",
        "log_ordenes_taller",
        "log_ordenes_taller_detalle",
        "log_ordenes_taller_documentos",
        "log_checkins_vehiculo",
        "log_checkins_vehiculo_detalle",
        "inv_inventarios_fisicos",
        "inv_inventarios_fisicos_marbetes",
        "inv_marbetes_conteos",
        "inv_preinventarios",
        "inv_preinventarios_renglones",
        "nom_empleado_conceptos",
        "nom_prenominas",
        "nom_prenomina_detalle",
        "nom_prenomina_detalle_conceptos",
        "nom_prenomina_capturas",
        "nom_prenomina_justificaciones",
        "nom_prenomina_prestamos_diferidos",
        "nom_prenomina_pagos",
        "nom_prestamos",
        "nom_prestamos_movimientos",
        "nom_adelantos",
        "nom_adelantos_movimientos",
        "nom_vacaciones",
        "nom_permisos_empleados",
        "nom_fiscal_empleados",
        "nom_fiscal_sbc_historico",
        "nom_fiscal_timbres",
        "nom_fiscal_exencion_consumo",
        "rh_salarios",
        "rh_adscripciones",
        "rh_empleado_turnos",
        "rh_empleado_prestaciones",
        "rh_empleado_documentos",
        "rh_autorizaciones",
        "rh_vacacion_periodos",
        "rh_vacacion_movimientos",
        "rh_imss_movimientos",
        "rh_creditos",
        "rh_credito_movimientos",
        "rh_entrevistas",
        "rh_minutas",
        "chk_empleados_reloj",
        "chk_empleado_reloj_vinculo",
        "chk_checadas",
        "chk_checadas_adms",
        "chk_checadas_celular_crudo",
        "chk_prealtas_moviles",
        "chk_prealtas_moviles_fotos",
        "chk_checadas_moviles",
        "chk_aperturas_diarias",
        "chk_descargas_bitacora",
        "chk_biometria",
        "chk_biometria_muestras",
        "sis_autorizaciones",
        "sis_bitacora_sistema"
    }

    ''' Orden de envio de las tablas de catalogo, con el alcance con el
    ''' que viaja cada una.
    Public ReadOnly TablasCatalogo As (table As String, topo As String)() = {
        ("tes_empresas", "{EMPRESA_PROPIA}"),
        ("sis_empresa_configuracion", ""),
        ("sis_sucursales", "{EMPRESA_O_FABRICA}"),
        ("cat_almacenes", "{SUCURSALES}"),
        ("cat_cajas", "{SUCURSALES}"),
        ("sis_monedas", "{EMPRESA}"),
        ("cat_bancos", ""),
        ("cat_formas_pago", "{EMPRESA}"),
        ("cat_impuestos", "{EMPRESA}"),
        ("cat_unidades_medida", "{EMPRESA}"),
        ("cat_tipos_producto", "{EMPRESA}"),
        ("cat_lineas_articulo", "{EMPRESA} {LINEAS_ID} {AMBITOS}"),
        ("cat_grupos_articulo", "{EMPRESA}"),
        ("cat_marcas", "{EMPRESA}"),
        ("cat_zonas", "{EMPRESA}"),
        ("cat_productos_base", "{EMPRESA}"),
        ("cat_listas_precios", "{EMPRESA}"),
        ("cat_articulos", "{EMPRESA} {LINEAS}"),
        ("cat_articulo_codigos_barras", "{ARTICULO_HIJO}"),
        ("cat_articulo_proveedores", "{ARTICULO_HIJO}"),
        ("cat_articulo_precios", "{ARTICULO_HIJO}"),
        ("cat_articulo_precios_rango", "{ARTICULO_HIJO}"),
        ("cat_articulo_precios_sucursal", "{ARTICULO_HIJO} {SUCURSALES}"),
        ("cat_articulos_conversion", "{ARTICULO_HIJO}"),
        ("cat_articulo_kit_detalle", "{ARTICULO_HIJO}"),
        ("pro_recetas", "{ARTICULO_HIJO}"),
        ("pro_recetas_detalle", "{RECETA_HIJO}"),
        ("ven_promociones", "{EMPRESA} {SUCURSALES_O_SIN}"),
        ("ven_promociones_condicion", "{PROMOCION_HIJO}"),
        ("ven_promociones_premio", "{PROMOCION_HIJO}"),
        ("cat_grupos_clientes", "{EMPRESA}"),
        ("cat_grupos_proveedores", "{EMPRESA}"),
        ("cat_vendedores", "{EMPRESA}"),
        ("cat_surtidores", "{EMPRESA}"),
        ("cat_clientes", "{EMPRESA} {SOLO_CENTRAL}"),
        ("cat_proveedores", "{EMPRESA} {SOLO_CENTRAL}"),
        ("maq_maquiladores", "{SUCURSALES} {SUCURSALES_ALMACEN} {SOLO_CENTRAL}"),
        ("maq_precios", "{MAQUILADOR_HIJO} {ARTICULO_HIJO} {SOLO_CENTRAL}"),
        ("log_vehiculos", "{SUCURSALES_O_SIN} {SOLO_CENTRAL}"),
        ("log_choferes", "{SOLO_CENTRAL}"),
        ("log_talleres_externos", "{EMPRESA} {SOLO_CENTRAL}"),
        ("log_puntos_revision", ""),
        ("log_estatus_orden_taller", ""),
        ("inv_contadores", "{EMPRESA} {SOLO_CENTRAL}"),
        ("nom_periodos", ""),
        ("nom_puestos", ""),
        ("chk_tipos_empleado", ""),
        ("nom_reglas", ""),
        ("nom_reglas_condiciones", ""),
        ("nom_reglas_acciones", ""),
        ("nom_sucursal_config", "{SUCURSALES}"),
        ("nom_conceptos", ""),
        ("nom_empleados", "{SUCURSALES_O_SIN} {SOLO_CENTRAL}"),
        ("chk_relojes", "{SUCURSALES_O_SIN} {SOLO_CENTRAL}"),
        ("sync_inmediatos", ""),
        ("cat_conceptos_cobranza", ""),
        ("cat_familias_gasto", ""),
        ("cat_conceptos_gasto", ""),
        ("cat_terminales_bancarias", "{SUCURSALES_CAJA}"),
        ("tes_cuentas_contables", ""),
        ("tes_repositorios_financieros", "{EMPRESA}"),
        ("tes_empresas_impuestos", "{EMPRESA}"),
        ("cat_tipos_documento_polizas", ""),
        ("cat_cajas_copias_ticket", "{SUCURSALES_CAJA}"),
        ("ven_tipos_documento", ""),
        ("ven_documentos_folios", "{SUCURSALES_CAJA}"),
        ("sis_permisos", ""),
        ("sis_formularios", ""),
        ("sis_plantillas_ticket", "{EMPRESA_O_FABRICA}"),
        ("sis_plantillas_formato", "{EMPRESA_O_FABRICA}"),
        ("rep_reportes", "{EMPRESA_O_FABRICA}"),
        ("rep_reportes_parametros", ""),
        ("rep_reportes_columnas", ""),
        ("wha_eventos", ""),
        ("wha_plantillas", "{EMPRESA_O_FABRICA}"),
        ("wha_eventos_config", "{EMPRESA}"),
        ("sis_perfiles", ""),
        ("sis_perfil_permisos", ""),
        ("sis_usuarios", "{USUARIOS_CON_ACCESO}"),
        ("sis_usuario_sucursales", "{SUCURSALES} {USUARIO_QUE_BAJA}"),
        ("sis_usuario_almacenes", "{SUCURSALES_ALMACEN} {USUARIO_QUE_BAJA}")
    }

    ''' Tablas de FUNDACION del maestro: la empresa propia y sus
    ''' sucursales, almacenes, los catalogos matriz de articulos,
    ''' clientes y proveedores, y los vendedores.
    Public ReadOnly TablasFundacion As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "tes_empresas",
        "sis_sucursales", "sis_monedas", "cat_almacenes", "cat_formas_pago",
        "cat_impuestos", "cat_unidades_medida", "cat_tipos_producto",
        "cat_lineas_articulo", "cat_grupos_articulo", "cat_marcas",
        "cat_zonas", "cat_productos_base", "cat_listas_precios", "cat_articulos",
        "cat_articulo_codigos_barras", "cat_articulo_proveedores",
        "cat_articulo_precios", "cat_articulo_precios_rango",
        "cat_articulo_precios_sucursal", "cat_articulos_conversion",
        "cat_articulo_kit_detalle",
        "cat_grupos_clientes", "cat_grupos_proveedores", "cat_vendedores",
        "cat_surtidores", "cat_clientes", "cat_proveedores",
        "tes_empresas_impuestos"}

    ''' Tablas de SEMILLA del sistema: formularios, permisos y perfiles.
    Public ReadOnly TablasSemillaSistema As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "sis_formularios",
        "sis_permisos",
        "sis_perfiles",
        "sis_perfil_permisos"}

    ''' Cliente HTTP corto para despertar sitios.
    Private ReadOnly _httpDespertar As New HttpClient With {
        .Timeout = TimeSpan.FromSeconds(4)}

    ''' Tablas del sync sin sello de modificacion.
    Public ReadOnly TablasCatalogoSinFecha As String() = {
        "chk_relojes",
        "chk_tipos_empleado",
        "nom_conceptos",
        "nom_reglas",
        "nom_reglas_condiciones",
        "nom_reglas_acciones",
        "nom_sucursal_config",
        "rep_reportes_columnas",
        "rep_reportes_parametros",
        "sis_sucursales",
        "sis_usuario_almacenes",
        "sis_usuario_sucursales",
        "tes_empresas_impuestos"
    }

    ' ============================================================
    '  DICCIONARIOS COMPARTIDOS
    ' ============================================================

    ''' <summary>
    ''' COLUMNAS QUE NO VIAJAN de ninguna forma, como "tabla.columna".
    ''' </summary>
    Private ReadOnly ColumnasQueNoViajan As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "tes_repositorios_financieros.responsable_usuario_id" ' presencia del instante
    }

    ''' <summary>
    ''' COLUMNAS QUE SOLO AVANZAN, como "tabla.columna".
    ''' </summary>
    Private ReadOnly ColumnasQueSoloAvanzan As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "ven_documentos_folios.ultimo_folio" ' folio por caja
    }

    ''' <summary>
    ''' Columnas que recalcula o mide cada sitio, como "tabla.columna".
    ''' </summary>
    Private ReadOnly ColumnasDelSitio As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "cat_articulos.costo_ultimo", "cat_articulos.costo_promedio", "tes_repositorios_financieros.saldo_actual",
        "chk_relojes.ultima_descarga", "chk_relojes.ultima_sync",
        "sis_empresa_configuracion.facturama_usuario", "sis_empresa_configuracion.facturama_api_key",
        "sis_empresa_configuracion.facturama_modo"}

    ''' <summary>
    ''' Referencias opcionales de una tabla HACIA una tabla identidad:
    ''' triadas (tabla con la referencia, columna de id, tabla identidad).
    ''' </summary>
    Private ReadOnly ReferenciasOpcionales As (tabla As String, columna As String, TablaPadre As String)() = {
        ("tes_repositorios_financieros", "entrega_a_repositorio_id", "tes_repositorios_financieros"),
        ("cat_cajas", "entrega_a_repositorio_id", "tes_repositorios_financieros"),
        ("nom_empleados", "periodo_id", "nom_periodos"),
        ("nom_empleados", "puesto_id", "nom_puestos"),
        ("nom_empleados", "tipo_empleado_checada_id", "chk_tipos_empleado"),
        ("nom_conceptos", "periodo_id", "nom_periodos"),
        ("nom_conceptos", "regla_id", "nom_reglas"),
        ("log_estatus_orden_taller", "estatus_precedente_id", "log_estatus_orden_taller")}

    ''' <summary>
    ''' Both tables listed here also appear in TablasCatalogo with the {ARTICULO_HIJO} scope;
    ''' cat_articulo_precios_sucursal is also scoped by {SUCURSALES}.
    ''' </summary>
    Private ReadOnly TablasPrecioPorLlave As String() = {
        "cat_articulo_precios",
        "cat_articulo_precios_sucursal"
    }

    ''' Nombres de las tablas de catalogo, en orden de envio.
    Public Function TablasDeCatalogo() As List(Of String)
        ' Keeps only the table name from each tuple and preserves the order of TablasCatalogo. A
        ' new list is built on each call, so a caller can reorder or trim it without touching the
        ' shared array.
        Return TablasCatalogo.Select(Function(t) t.table).ToList()
    End Function

    ''' <summary>
    ''' Opens a private connection and returns from inside the Using, so the connection is disposed
    ''' after the overload has finished reading.
    ''' </summary>
    Public Function SitioLocal() As SitioSyncDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Any exception from opening or reading reaches the caller, unlike
            ' IdentidadDeLaInstalacion, which swallows errors.
            Return SitioLocal(cn)
        End Using
    End Function

    Public Function SitioLocal(cn As NpgsqlConnection) As SitioSyncDTO
        ' The filter has no placeholders, so no parameter callback is passed.
        Return LeerSitio(cn, "es_local = TRUE", Nothing)
    End Function

    Public Function SitioCentral(cn As NpgsqlConnection) As SitioSyncDTO
        ' Same lookup as SitioLocal but filtered on the es_central flag.
        Return LeerSitio(cn, "es_central = TRUE", Nothing)
    End Function

    Public Function SitioPorCodigo(cn As NpgsqlConnection, codigo As String) As SitioSyncDTO
        ' The code goes in as parameter @c and is cast to citext, so PostgreSQL matches it without
        ' regard to letter case and the value is never concatenated into the SQL text.
        Return LeerSitio(cn, "codigo = @c::citext", Sub(cmd) cmd.Parameters.AddWithValue("@c", codigo))
    End Function

    ''' Identidad de esta instalacion; vacia si no se puede leer la base.
    Public Function IdentidadDeLaInstalacion() As IdentidadSitioDTO
        ' Any failure, including an unreachable database, is caught and yields a blank
        ' IdentidadSitioDTO, so callers get an empty identity instead of an exception.
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Return IdentidadDeLaInstalacion(cn)
            End Using
        Catch ex As Exception
            Return New IdentidadSitioDTO()
        End Try
    End Function

    ''' <summary>
    ''' Builds the identity in stages on one open connection. Each query has its own Try, so a
    ''' failing table leaves only its part empty and the later stages still run.
    ''' </summary>
    Public Function IdentidadDeLaInstalacion(cn As NpgsqlConnection) As IdentidadSitioDTO
        Dim identidad As New IdentidadSitioDTO()
        Dim sitio As SitioSyncDTO

        Try
            ' Lists companies whose activo is true or null, ordered by id. A null nombre becomes
            ' an empty string and names are trimmed. Inactive companies are left out, so later
            ' name lookups cannot find them.
            Using cmd As New NpgsqlCommand("SELECT id, COALESCE(nombre,'') FROM tes_empresas WHERE COALESCE(activo,TRUE) ORDER BY id", cn)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        identidad.Empresas.Add(New OpcionIdentidadDTO With {.Id = rd.GetInt32(0), .Nombre = rd.GetString(1).Trim()})
                    End While
                End Using
            End Using
        Catch ex As Exception
        End Try

        Try
            ' Branches are read the same way. A null empresa_id becomes 0, which later steps treat
            ' as a branch without a company.
            Using cmd As New NpgsqlCommand("SELECT id, COALESCE(nombre,''), COALESCE(empresa_id,0) FROM sis_sucursales WHERE COALESCE(activo,TRUE) ORDER BY id", cn)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        identidad.Sucursales.Add(New OpcionIdentidadDTO With {.Id = rd.GetInt32(0), .Nombre = rd.GetString(1).Trim(), .EmpresaId = rd.GetInt32(2)})
                    End While
                End Using
            End Using
        Catch ex As Exception
        End Try

        ' Reset explicitly, so a failing SitioLocal leaves Nothing and the identity stays
        ' undeclared.
        sitio = Nothing
        Try
            sitio = SitioLocal(cn)
        Catch ex As Exception
        End Try

        ' Only a local site row marks the identity as declared. A null site company becomes 0,
        ' which the steps below treat as "not yet known".
        If sitio IsNot Nothing Then
            identidad.Declarada = True
            identidad.SitioCodigo = sitio.Codigo
            identidad.SitioNombre = sitio.Nombre
            identidad.EsCentral = sitio.EsCentral
            identidad.EmpresaId = If(sitio.EmpresaId.HasValue, sitio.EmpresaId.Value, 0)
            Try
                ' Only the branch ids assigned to the local site are read here; their names come
                ' from the active-branch list loaded earlier.
                Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM sync_sitio_sucursales WHERE sitio_id=@s ORDER BY sucursal_id", cn)
                    cmd.Parameters.AddWithValue("@s", sitio.Id)
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        While rd.Read()
                            identidad.SucursalIds.Add(rd.GetInt32(0))
                        End While
                    End Using
                End Using
            Catch ex As Exception
            End Try
        End If

        ' With exactly one branch, its name comes from the active list and is empty if that branch
        ' is inactive. When the site has no company, the branch's company fills the gap. For
        ' example, a site with empresa_id null and the single branch 7 of company 2 ends with
        ' EmpresaId 2.
        If identidad.SucursalIds.Count = 1 Then
            Dim sucursal As OpcionIdentidadDTO = identidad.Sucursales.FirstOrDefault(Function(s) s.Id = identidad.SucursalIds(0))
            identidad.Sucursal = If(sucursal IsNot Nothing, sucursal.Nombre, "")
            If identidad.EmpresaId = 0 AndAlso sucursal IsNot Nothing Then
                identidad.EmpresaId = sucursal.EmpresaId
            End If
        ElseIf identidad.SucursalIds.Count > 1 Then
            ' Several branches are summarized as a count, e.g. three ids give "3 sucursales".
            identidad.Sucursal = identidad.SucursalIds.Count & " sucursales"
        End If

        ' A known company id resolves its name, which is empty if that company is inactive.
        ' Otherwise a lone active company is adopted with its id. With several, the first two
        ' names are joined and the rest counted, e.g. A, B, C, D give "A + B +2 mas", and
        ' EmpresaId stays 0.
        If identidad.EmpresaId > 0 Then
            Dim empresa As OpcionIdentidadDTO = identidad.Empresas.FirstOrDefault(Function(e) e.Id = identidad.EmpresaId)
            identidad.Empresa = If(empresa IsNot Nothing, empresa.Nombre, "")
        ElseIf identidad.Empresas.Count = 1 Then
            identidad.EmpresaId = identidad.Empresas(0).Id
            identidad.Empresa = identidad.Empresas(0).Nombre
        ElseIf identidad.Empresas.Count > 1 Then
            identidad.Empresa = String.Join(" + ", identidad.Empresas.Take(2).Select(Function(o) o.Nombre)) &
                If(identidad.Empresas.Count > 2, String.Format(" +{0} mas", identidad.Empresas.Count - 2), "")
        End If

        ' Ambiguous when no branch is assigned while more than one active branch exists, or no
        ' company was resolved while more than one active company exists. With a single company
        ' the fallback above has already set EmpresaId, so only the branch half can make it
        ' ambiguous.
        identidad.Ambigua = (identidad.SucursalIds.Count = 0 AndAlso identidad.Sucursales.Count > 1) OrElse
                            (identidad.EmpresaId = 0 AndAlso identidad.Empresas.Count > 1)
        Return identidad
    End Function

    ''' <summary>
    ''' Describes another site by its sync_sitios id. Names come through LEFT JOINs without the
    ''' activo filter, so inactive companies and branches still show their names.
    ''' </summary>
    Public Function IdentidadDeSitioRemoto(sitioId As Integer) As IdentidadSitioDTO
        Dim identidad As New IdentidadSitioDTO()
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                ' At most one row is read. If the id does not exist, EmpresaId stays 0 and Empresa
                ' stays at the DTO's initial value.
                Using cmd As New NpgsqlCommand("SELECT COALESCE(s.empresa_id,0), COALESCE(e.nombre,'') FROM sync_sitios s LEFT JOIN tes_empresas e ON e.id = s.empresa_id WHERE s.id=@s", cn)
                    cmd.Parameters.AddWithValue("@s", sitioId)
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        If rd.Read() Then
                            identidad.EmpresaId = rd.GetInt32(0)
                            identidad.Empresa = rd.GetString(1).Trim()
                        End If
                    End Using
                End Using
                ' Sucursal keeps the first non-empty branch name in id order. A branch with a null
                ' or missing name is skipped for naming, but its id is still added.
                Using cmd As New NpgsqlCommand("SELECT ss.sucursal_id, COALESCE(u.nombre,'') FROM sync_sitio_sucursales ss LEFT JOIN sis_sucursales u ON u.id = ss.sucursal_id WHERE ss.sitio_id=@s ORDER BY ss.sucursal_id", cn)
                    cmd.Parameters.AddWithValue("@s", sitioId)
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        While rd.Read()
                            identidad.SucursalIds.Add(rd.GetInt32(0))
                            If identidad.Sucursal = "" Then
                                identidad.Sucursal = rd.GetString(1).Trim()
                            End If
                        End While
                    End Using
                End Using
            End Using
            ' Declared when either a company or at least one branch is assigned. An exception
            ' skips this line, so Declarada keeps its initial value even if some fields were
            ' already filled before the failure.
            identidad.Declarada = identidad.EmpresaId > 0 OrElse identidad.SucursalIds.Count > 0
        Catch ex As Exception
        End Try
        Return identidad
    End Function

    Public Sub FijarIntervaloLocal(segundos As Integer)
        ' Clamps the interval to 30..86400 seconds, e.g. 10 becomes 30 and 100000 becomes 86400.
        Dim intervalo As Integer = Math.Max(30, Math.Min(86400, segundos))
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' IS DISTINCT FROM skips the write, and the updated_at bump, when the stored value
            ' already equals the new one. It also treats a stored null as different, so null gets
            ' overwritten.
            Using cmd As New NpgsqlCommand("UPDATE sync_sitios SET intervalo_segundos=@i, updated_at=CURRENT_TIMESTAMP
                 WHERE es_local=true AND intervalo_segundos IS DISTINCT FROM @i", cn)
                cmd.Parameters.AddWithValue("@i", intervalo)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Raises InvalidOperationException if no local site exists and ArgumentException if the chosen
    ''' branches span companies. It then settles the company id and replaces the site's branch list
    ''' atomically.
    ''' </summary>
    Public Sub DeclararIdentidadLocal(empresaId As Integer, sucursales As List(Of Integer))
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sitio As SitioSyncDTO = SitioLocal(cn)
            If sitio Is Nothing Then
                Throw New InvalidOperationException("Esta base todavia no esta declarada como sitio: primero hay que decir si es el central o un satelite.")
            End If

            If sucursales IsNot Nothing AndAlso sucursales.Count > 0 Then
                Dim empresas As New List(Of Integer)()
                ' A null empresa_id counts as 0, so mixing company-less branches with branches of
                ' one company yields two distinct values and is rejected. Ids that do not exist
                ' return no rows and pass this check.
                Using cmd As New NpgsqlCommand("SELECT DISTINCT COALESCE(empresa_id,0) FROM sis_sucursales WHERE id = ANY(@s)", cn)
                    cmd.Parameters.AddWithValue("@s", sucursales.ToArray())
                    Using rd As NpgsqlDataReader = cmd.ExecuteReader()
                        While rd.Read()
                            empresas.Add(rd.GetInt32(0))
                        End While
                    End Using
                End Using
                If empresas.Count > 1 Then
                    Throw New ArgumentException("Las sucursales elegidas son de empresas distintas. Una caja no puede pertenecer a dos.")
                End If
            End If

            If empresaId > 0 Then
                ' Called on the same connection before the id is resolved and outside the
                ' transaction opened below, so it is not part of that commit.
                AlinearEmpresaConElCentral(cn, empresaId)
            End If

            If empresaId > 0 Then
                ' Keeps the requested id if it exists. If not and exactly one company exists, that
                ' company's id replaces it. Otherwise the requested id stays. For example, a
                ' request for 5 with only company 1 present gives 1.
                Using cmd As New NpgsqlCommand("SELECT CASE WHEN EXISTS (SELECT 1 FROM tes_empresas WHERE id = @e) THEN @e
                                 WHEN (SELECT COUNT(*) FROM tes_empresas) = 1 THEN (SELECT id FROM tes_empresas)
                                 ELSE @e END", cn)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    empresaId = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End If

            ' The company update, the delete and the reinserts commit together. If any of them
            ' throws before Commit, disposing the uncommitted transaction rolls all of them back.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                ' NULLIF stores null when empresaId is 0 or was never positive, clearing the
                ' site's company.
                Using cmd As New NpgsqlCommand("UPDATE sync_sitios SET empresa_id = NULLIF(@e,0), updated_at = CURRENT_TIMESTAMP WHERE id=@s", cn, tx)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    cmd.Parameters.AddWithValue("@s", sitio.Id)
                    cmd.ExecuteNonQuery()
                End Using
                ' Existing assignments are removed first, so the given list replaces the old one
                ' instead of merging with it.
                Using cmd As New NpgsqlCommand("DELETE FROM sync_sitio_sucursales WHERE sitio_id=@s", cn, tx)
                    cmd.Parameters.AddWithValue("@s", sitio.Id)
                    cmd.ExecuteNonQuery()
                End Using
                ' A Nothing list is treated as empty, leaving the site with no branches.
                For Each sucursalId As Integer In If(sucursales, New List(Of Integer)())
                    ' The conflict target is sucursal_id, so a branch already held by another site
                    ' is moved to this one. Each branch therefore belongs to at most one site.
                    Using cmd As New NpgsqlCommand("INSERT INTO sync_sitio_sucursales (sitio_id,sucursal_id) VALUES (@s,@u)
                         ON CONFLICT (sucursal_id) DO UPDATE SET sitio_id=EXCLUDED.sitio_id", cn, tx)
                        cmd.Parameters.AddWithValue("@s", sitio.Id)
                        cmd.Parameters.AddWithValue("@u", sucursalId)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                tx.Commit()
            End Using
        End Using
    End Sub

End Module
