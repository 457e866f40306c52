' Backs the POS admin screen with diagnosis of the database structure, module application,
' database creation, a master-key reset to a generic demo state, and backup and restore through
' the PostgreSQL client tools. VerificarEstadoBD only reads the catalog, while
' ActualizarEstructura and CrearBaseDatos both call SistemaBootstrap.AsegurarBase and then
' AplicarModulosLicenciados. InicializarSistema keeps a copy of the company identity, truncates
' the listed tables, collapses the remaining rows to one company, branch and warehouse, reseeds,
' and then writes the identity back. Backup and restore locate pg_dump, psql or pg_restore with
' RutaHerramientaPg and run them through CorrerHerramientaPg; a restore first creates the target
' database if needed and drops the company schemas the file will recreate. Every path reads the
' shared static settings on Conexion (BaseDatos, Server, Puerto, Usuario, Password,
' EsquemaEfectivo), so changing them redirects all later calls.
Imports TELTAREL.Modelos
Imports System.Text
Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Logica de almacenamiento para la pantalla Admin del Sistema POS:
''' - Diagnostico y actualizacion de la estructura de la BD por modulo.
''' - Creacion de bases de datos e inicializacion del sistema (clave maestra).
''' - Catalogo contable basico.
''' - Respaldo y restauracion con las herramientas cliente de PostgreSQL.
''' Las rutinas internas (CargarCatalogoContableBasico,
'''   ActualizarNombreBDEnArchivo, ...) se usan solas, dentro de las demas operaciones.
''' </summary>
Public Module AdminSistemaPos

#Region "Estado de la BD (diagnostico)"

    ' Mapeo: modulo/fase -> las tablas que crea. Sirve para que el usuario vea que le falta.
    Private ReadOnly ModulosEsperados As New List(Of (String, String())) From {
        ("Sistema (sis_*)", {"sis_empresa_configuracion", "sis_sucursales", "sis_usuarios", "sis_formularios",
                             "sis_permisos", "sis_usuario_sucursales", "sis_temas_visuales",
                             "sis_bitacora_sistema", "sis_monedas"}),
        ("Catalogos POS (cat_*)", {"cat_impuestos", "cat_unidades_medida", "cat_lineas_articulo",
                             "cat_grupos_articulo", "cat_marcas", "cat_zonas", "cat_grupos_clientes",
                             "cat_grupos_proveedores", "cat_listas_precios", "cat_clientes", "cat_proveedores",
                             "cat_articulos", "cat_articulo_codigos_barras", "cat_articulo_precios",
                             "cat_articulo_precios_rango", "cat_articulo_precios_sucursal", "cat_almacenes",
                             "cat_existencias_articulo", "cat_formas_pago"}),
        ("Ventas (ven_*)", {"ven_tipos_documento", "ven_documentos_folios", "ven_documentos",
                             "ven_documentos_detalle", "ven_documentos_pagos",
                             "ven_caja_sesiones", "ven_caja_movimientos"}),
        ("Tesoreria (tes_*)", {"tes_empresas", "tes_cuentas_contables", "tes_polizas", "tes_polizas_detalle",
                             "tes_repositorios_financieros", "tes_movimientos_tesoreria"}),
        ("Inventario (inv_*)", {"inv_movimientos_inventario", "inv_inventarios_fisicos",
                             "inv_inventarios_fisicos_marbetes"}),
        ("CxC/CxP", {"cxc_documentos_aplicaciones", "cxp_documentos_aplicaciones"})
    }

    ''' <summary>
    ''' Verifica el estado de la BD contra <see cref="ModulosEsperados"/> y devuelve
    ''' un reporte legible con que tablas estan presentes y cuales faltan, mas un
    ''' flag indicando si hay modulos por aplicar. No modifica nada.
    ''' </summary>
    Public Function VerificarEstadoBD() As (Reporte As String, HayPendientes As Boolean)
        ' Starts false and becomes true as soon as any group lacks at least one table; it never
        ' goes back to false within the loop.
        Dim pendientes As Boolean = False
        ' The connection goes to whichever database Conexion.BaseDatos names at call time, and the
        ' header line of the report shows that same name.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine("Base de datos: " & Conexion.BaseDatos)
            sb.AppendLine()
            For Each grupo In ModulosEsperados
                ' Each table of the group is checked on its own through Bitacora.ExisteTabla, so
                ' the list keeps the declared order; for example, Ventas with 7 tables and 2 of
                ' them absent yields a two-name list.
                Dim ausentes = grupo.Item2.Where(Function(t) Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, t)).ToList()
                ' With no absent tables the line reports the full count of the group, such as "19
                ' tablas presentes" for the POS catalogs.
                If ausentes.Count = 0 Then
                    sb.AppendLine("[OK] " & grupo.Item1 & " -- " & grupo.Item2.Length & " tablas presentes.")
                ElseIf ausentes.Count = grupo.Item2.Length Then
                    sb.AppendLine("[NO APLICADO] " & grupo.Item1 & " -- ninguna tabla existe todavia.")
                    pendientes = True
                Else
                    ' Only the missing names are listed, joined with commas, so a maintainer can
                    ' compare them with the module that should create them.
                    sb.AppendLine("[INCOMPLETO] " & grupo.Item1 & " -- faltan: " & String.Join(", ", ausentes))
                    pendientes = True
                End If
            Next
            ' The trailer is added after the loop because its wording depends on whether any group
            ' set pendientes.
            Dim reporte As String = sb.ToString()
            If pendientes Then
                reporte &= Environment.NewLine & "Nada de esto se modifico -- este es solo un diagnostico." & Environment.NewLine &
                            "Corre 'Actualizar estructura BD...' para aplicar lo que falta (no borra datos existentes)."
            Else
                reporte &= Environment.NewLine & "La estructura de la base de datos esta completa."
            End If
            ' The flag is returned next to the text so the caller can decide whether to offer the
            ' structure update without parsing the report.
            Return (reporte, pendientes)
        End Using
    End Function

    ''' <summary>
    ''' Accion manual del menu "Actualizar estructura BD...": corre el bootstrap
    ''' normal (idempotente, no borra datos existentes) y aplica la estructura de
    ''' los modulos. Devuelve los modulos aplicados y los que fallaron.
    ''' </summary>
    Public Function ActualizarEstructura() As (Aplicados As List(Of String), Fallidos As List(Of String))
        ' The base bootstrap runs before the module phases; its outcome is not captured in the
        ' returned lists, so an exception from it propagates straight to the caller and no module
        ' phase runs.
        SistemaBootstrap.AsegurarBase()
        Return AplicarModulosLicenciados()
    End Function

#End Region

#Region "Activacion manual de modulos licenciados"

    ''' <summary>
    ''' Lee el estado actual de los toggles de modulos (sis_modulos). Devuelve un
    ''' diccionario codigo -> activo. Si la tabla no existe (instalacion vieja) devuelve
    ''' vacio y el caller asume todo en false.
    ''' </summary>
    Public Function ObtenerModulosLicenciados() As Dictionary(Of String, Boolean)
        ' Keys compare case-insensitively, so a row coded "nomina" and a lookup for "NOMINA" hit
        ' the same entry; if two rows share a code ignoring case, the later one read wins.
        Dim dict As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        ' Every error is swallowed and the method still returns, so the caller cannot tell an
        ' unreachable server from an installation without the table: both give an empty or partly
        ' filled dictionary.
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' Checking existence first keeps an older database without sis_modulos from
                ' raising an error and returns the empty dictionary directly.
                If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_modulos") Then Return dict
                Using cmd = New NpgsqlCommand("SELECT codigo, activo FROM sis_modulos", cn)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            ' A NULL in activo makes Convert.ToBoolean throw, which the outer
                            ' Catch absorbs, leaving only the rows read before it.
                            dict(dr.GetString(0)) = Convert.ToBoolean(dr(1))
                        End While
                    End Using
                End Using
            End Using
        Catch
        End Try
        Return dict
    End Function

    ''' <summary>
    ''' Intenta crear todo lo que falta DE CADA MODULO POS (tablas/columnas/menu),
    ''' independientemente de cuales estan activos, y corre las siembras de los modulos
    ''' disponibles por licencia. Se llama explicitamente desde la opcion
    ''' "Actualizar estructura BD..." del menu Administrar. No habilita ningun modulo.
    ''' </summary>
    Public Function AplicarModulosLicenciados() As (Aplicados As List(Of String), Fallidos As List(Of String))
        ' The set of available module codes comes from LicenciaPos; it is read once here and
        ' reused by every gated step below.
        Dim activos As HashSet(Of String)
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                activos = LicenciaPos.ModulosDisponibles(cn)
            End Using
        Catch
            ' When the license lookup fails the set is empty, so all structure phases still run
            ' but every license-gated seeding below is skipped.
            activos = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        End Try
        ' The lambda closes over activos, so it sees whichever set the Try or the Catch assigned.
        Dim activo As Func(Of String, Boolean) = Function(codigo) activos.Contains(codigo)

        ' Both lists keep the order in which the phases ran, which is the order written below.
        Dim aplicados As New List(Of String)()
        Dim fallidos As New List(Of String)()
        ' Wraps each phase so one failure does not stop the following ones; the phase name goes to
        ' exactly one of the two lists.
        Dim correr As Action(Of String, Action) = Sub(nombre, accion)
            Try
                accion()
                aplicados.Add(nombre)
            Catch ex As Exception
                ' The failure text carries the exception message, for example "Ventas (fallo:
                ' ...)", so the caller can show it without another lookup.
                fallidos.Add(nombre & " (fallo: " & ex.Message & ")")
                Console.WriteLine("AplicarModulosLicenciados: fallo aplicando " & nombre & ": " & ex.Message)
                ' El fallo se registra para que la pantalla de instalacion lo muestre.
                SistemaBootstrap.RegistrarFalloDeModulo(nombre, ex)
            End Try
        End Sub

        ' --- Fase A: catalogos base -------------------------------------
        correr("Catalogos base", Sub() SistemaBootstrap.AplicarCatalogosPuntoVenta())


        ' --- Fase B: modulos transaccionales (idempotentes cada uno) -----------------
        correr("Ventas", Sub() SistemaBootstrap.AplicarVentasPos())
        ' Inventory and the following phases run without checking the license set, just like sales
        ' and the base catalogs, so their structure exists even for modules that are not enabled.
        correr("Inventarios", Sub() SistemaBootstrap.AplicarInventarioPos())
        correr("Tesoreria", Sub() SistemaBootstrap.AplicarTesoreriaPos())
        correr("CxC/CxP", Sub() SistemaBootstrap.AplicarCxCCxPPos())
        correr("Produccion", Sub() SistemaBootstrap.AplicarProduccionPos())
        correr("Maquila", Sub() SistemaBootstrap.AplicarMaquilaPos())
        correr("Logistica", Sub() SistemaBootstrap.AplicarLogisticaPos())
        correr("Control auxiliar", Sub() SistemaBootstrap.AplicarControlAuxiliarPos())
        correr("Traspasos", Sub() SistemaBootstrap.AplicarTraspasosPos())
        correr("Facturacion electronica", Sub() SistemaBootstrap.AplicarFacturacionElectronicaPos())
        correr("Importaciones", Sub() SistemaBootstrap.AplicarImportacionesPos())
        correr("Enlace Kepler", Sub() SistemaBootstrap.AplicarKeplerPos())
        ' From here on each step runs only if its code is in the license set; the two
        ' human-resources seedings are checked separately, so one can fail without hiding the
        ' other.
        If activo("RECURSOS_HUMANOS") Then correr("RH: tipos de incidencia", Sub() NominaMovimientosPos.SembrarTiposIncidenciaBase())
        If activo("RECURSOS_HUMANOS") Then correr("RH: tipos de documento", Sub() RhExpedientePos.SembrarDocumentoTiposBase())
        ' The unique employee number rule is applied only when NOMINA is available.
        If activo("NOMINA") Then correr("Nomina: numero de empleado unico", Sub() SistemaBootstrap.AsegurarNumeroEmpleadoUnico())
        ' The workshop parts seeding depends on LOGISTICA, not on a separate workshop code.
        If activo("LOGISTICA") Then correr("Taller: refacciones base", Sub() SistemaBootstrap.SembrarRefaccionesBase())

        ' A gated step that was skipped appears in neither list, so the counts can be lower than
        ' the number of calls written above.
        Return (aplicados, fallidos)
    End Function

#End Region

#Region "Bases de datos (catalogo / operaciones)"

    ''' <summary>
    ''' Crea la base de datos con el nombre indicado y su estructura (puros catalogos,
    ''' todo en cero), la deja como base activa y guarda el nombre en la configuracion
    ''' de conexion. El estado inicial se consigue aparte, con InicializarSistema.
    ''' </summary>
    Public Sub CrearBaseDatos(nombreBD As String)
        ' Null, empty and whitespace-only names are rejected before any normalising, so a blank
        ' name never reaches Conexion.
        If String.IsNullOrWhiteSpace(nombreBD) Then Throw New ArgumentException("Nombre de base de datos vacio.")
        ' Trimming happens before replacing spaces, so " Mi Tienda 2 " becomes "Mi_Tienda_2"
        ' rather than gaining leading or trailing underscores.
        nombreBD = nombreBD.Trim().Replace(" ", "_")
        ' Char.IsLetterOrDigit accepts any Unicode letter or digit, so accented letters pass,
        ' while a hyphen such as "Tienda-1" or a dot throws.
        For Each c In nombreBD
            If Not Char.IsLetterOrDigit(c) AndAlso c <> "_"c Then
                Throw New ArgumentException("El nombre solo puede contener letras, numeros y guion bajo.")
            End If
        Next

        ' La conexion se construye desde la BD que haya activa, asi que le apuntamos a la
        ' nueva ANTES de llamar al Bootstrap (que crea todo contra la activa).
        Conexion.BaseDatos = nombreBD
        ' Conexion.BaseDatos was already changed above, so if AsegurarBase throws the process
        ' stays pointed at the new name in memory while the saved configuration still names the
        ' previous database.
        SistemaBootstrap.AsegurarBase()
        ' The returned lists are ignored here; a failing module phase does not stop the creation,
        ' and its failure is only recorded inside AplicarModulosLicenciados.
        AplicarModulosLicenciados()
        ' The configuration is written last, after the structure has been created, so a failure in
        ' the earlier steps never saves the new name.
        ActualizarNombreBDEnArchivo(nombreBD)
    End Sub

    ''' <summary>
    ''' Writes the current server, port, user and password back together with the new database name,
    ''' so only the name changes in the saved connection settings.
    ''' </summary>
    Private Sub ActualizarNombreBDEnArchivo(nombre As String)
        Try
            ' A failure to save is passed on to the caller, so the creation is not reported as
            ' done while the configuration still names the previous database.
            Conexion.GuardarConexionEnConfigPropia(Conexion.Server, Conexion.Puerto, Conexion.Usuario, Conexion.Password, nombre)
        Catch
            Throw
        End Try
    End Sub

    ' Tablas operativas (documentos, movimientos, bitacoras): se vacian completas en el reset.
    Private ReadOnly TablasOperativas As String() = {
        "ven_documentos_pagos", "ven_documentos_detalle", "ven_documentos_detalle_auxiliar",
        "ven_documentos_global_detalle", "ven_documentos", "ven_documentos_folios",
        "ven_caja_sesiones_denominaciones", "ven_caja_movimientos", "ven_caja_sesiones",
        "tes_movimientos_tesoreria", "tes_polizas_detalle", "tes_polizas",
        "inv_movimientos_inventario", "inv_inventarios_fisicos_marbetes",
        "inv_inventarios_fisicos", "inv_existencia_auxiliar",
        "cxc_documentos_aplicaciones", "cxp_documentos_aplicaciones",
        "cxc_movimientos", "cxp_movimientos",
        "sis_bitacora_sistema", "sis_claves_autorizacion", "sis_autorizaciones",
        "stg_saldos_iniciales_cxc", "stg_saldos_iniciales_cxp",
        "inv_marbetes_conteos", "inv_ciclos_conteo", "inv_preinventarios_renglones",
        "ven_caja_arqueos_denominaciones", "ven_caja_arqueos",
        "ven_caja_correcciones_corte", "ven_documentos_revision",
        "tes_arqueos_denominaciones", "tes_arqueos",
        "log_embarques_gastos", "log_ordenes_taller_documentos",
        "maq_devoluciones_detalle", "maq_devoluciones",
        "maq_recepciones_productos", "maq_recepciones_detalle", "maq_recepciones", "maq_envios_detalle", "maq_envios",
        "maq_ordenes", "tes_envios_dinero"
    }

    ' Catalogos generales del negocio: cada cliente los captura con su propia estructura,
    ' asi que se vacian en el reset.
    ' Los catalogos de Taller (vehiculos, choferes, puntos de revision) y los datos
    ' con historia bajo ellos (embarques, checklists, ordenes de taller) salen
    ' completos para el reset.
    ' Produccion sale completa: catalogos y movimientos, sin distinguir.
    ' Las 4 de abajo tienen codigo vivo pegado (cuentas contables para
    ' polizas, terminales bancarias para cobros, repositorios para tesoreria).
    ' Hay que vaciarlas junto con el padre, si no Postgres rechaza aunque esten vacias.
    Private ReadOnly TablasCatalogosNegocio As String() = {
        "cat_articulo_codigos_barras", "cat_articulo_proveedores",
        "cat_articulo_precios", "cat_articulo_precios_rango", "cat_articulo_precios_sucursal",
        "cat_existencias_articulo", "cat_articulos", "cat_productos_base",
        "cat_clientes", "cat_grupos_clientes", "cat_proveedores", "cat_grupos_proveedores",
        "cat_lineas_articulo", "cat_grupos_articulo", "cat_marcas", "cat_zonas",
        "cat_vendedores", "cat_surtidores",
        "cat_listas_precios", "cat_conceptos_gasto", "cat_formas_pago",
        "log_checkins_vehiculo_detalle", "log_checkins_vehiculo",
        "log_embarques_documentos", "log_embarques_ubicaciones", "log_embarques",
        "log_ordenes_taller_detalle", "log_ordenes_taller",
        "log_puntos_revision", "log_choferes", "log_vehiculos",
        "pro_ordenes_produccion_detalle", "pro_ordenes_produccion",
        "pro_recetas_centros_trabajo", "pro_recetas_detalle", "pro_recetas",
        "pro_centros_trabajo",
        "cat_tipos_documento_polizas", "tes_cuentas_contables",
        "cat_terminales_bancarias", "tes_repositorios_financieros",
        "cat_cajas_copias_ticket", "cat_cajas", "cat_articulos_conversion",
        "maq_precios", "maq_maquiladores", "log_talleres_externos",
        "log_chofer_alternos", "log_vehiculo_alternos", "log_vehiculo_polizas", "log_vehiculo_remolques",
        "tes_repositorio_autorizados", "tes_repositorio_lectores"
    }

    ''' <summary>
    ''' Inicializa el sistema para su uso con la clave maestra: vacia las tablas
    ''' operativas y los catalogos del negocio, deja la base en estado generico
    ''' (empresa, sucursal y almacen de demostracion con los usuarios base), asegura
    ''' el catalogo contable basico, los repositorios financieros y los perfiles, y
    ''' repone la identidad fiscal de la empresa. Solo si la clave maestra coincide.
    ''' </summary>
    Public Sub InicializarSistema(clave As String)
        ' The master key is checked before anything is read or emptied; a wrong key leaves the
        ' database untouched.
        If Not ClaveMaestra.Coincide(clave) Then Throw New InvalidOperationException("Clave maestra incorrecta. Se cancelo la inicializacion del sistema.")

        ' La identidad de la empresa se conserva para reponerla al final.
        Dim empresa = LeerIdentidadEmpresa()

        ' The company identity was read on its own connection before this one opens, since
        ' ColapsarAEstadoGenerico overwrites the surviving tes_empresas row with demo values.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Solo las tablas que de verdad existan.
            ' SIN CASCADE: si una tabla fuera de la lista apunta a una que se vacia,
            ' Postgres rechaza el TRUNCATE y se avisa claro.
            Dim vaciar = TablasOperativas.Concat(TablasCatalogosNegocio).Where(Function(t) Bitacora.ExisteTabla(cn, Conexion.BaseDatos, t)).ToList()
            ' Both lists are merged and filtered to tables that exist, so a database lacking a
            ' module's tables is still reset; when none exist the TRUNCATE is skipped.
            If vaciar.Count > 0 Then
                Try
                    ' All tables go in one TRUNCATE so that foreign keys between listed tables are
                    ' allowed; RESTART IDENTITY resets the sequences owned by their columns. No
                    ' explicit transaction wraps the reset, so a later failure leaves these tables
                    ' already emptied.
                    EjNQ(cn, "TRUNCATE TABLE " & String.Join(", ", vaciar) & " RESTART IDENTITY")
                Catch ex As PostgresException When ex.SqlState = "0A000"
                    ' SQLSTATE 0A000 is what PostgreSQL raises when a truncated table is
                    ' referenced by one left out of the command; only that case is rewritten with
                    ' the offending table names, and any other error propagates unchanged.
                    Throw New InvalidOperationException(
                        "No se puede inicializar: hay tablas que apuntan a las que se vacian y no estan en la lista del reset. " &
                        "Hay que agregarlas a TablasOperativas o TablasCatalogosNegocio (AdminSistemaPos.vb). Son: " &
                        String.Join(", ", TablasQueEstorbanElReset(cn, vaciar)) & ".", ex)
                End Try
            End If

            ' Deja una empresa, sucursal y almacen genericos con los usuarios base.
            ColapsarAEstadoGenerico(cn)
            ' Al vaciar y sembrar, las secuencias se realinean con los Ids ya sembrados.
            SistemaBootstrap.SincronizarSecuencias(cn)
        End Using

        ' Se asegura el catálogo contable básico para que el repositorio se vincule
        ' sin avisos de falta de cuentas contables.
        CargarCatalogoContableBasico(False)

        ' Repositorios financieros y perfiles de fabrica, todos idempotentes.
        Using cn = Conexion.ObtenerConexion()
            ' A fresh connection is opened because the earlier one was closed before the
            ' accounting catalog seeding, which opens its own.
            cn.Open()
            ' Both calls are idempotent, so running the reset twice does not duplicate
            ' repositories or profiles.
            SistemaBootstrap.AsegurarRepositoriosFinancierosBase(cn)
            ' Factory profiles are ensured after the base users were created with profile codes; a
            ' user whose profile did not exist yet was stored with a NULL profile.
            PerfilesDeFabrica.Asegurar(cn)

        End Using

        ' Repone la identidad de la empresa leida antes del reset.
        ReponerIdentidadEmpresa(empresa)
    End Sub

    ''' <summary>
    ''' La identidad de la empresa: el nombre comercial mas los datos fiscales que
    ''' la acompanan. Se llevan juntos para que ReponerIdentidadEmpresa pueda
    ''' re-escribir el registro idéntico.
    ''' </summary>
    Private Function LeerIdentidadEmpresa() As IdentidadEmpresa
        ' Any failure, including a missing table, becomes an InvalidOperationException; because
        ' InicializarSistema calls this before truncating, a failure here aborts the reset with no
        ' data lost.
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' The casts to text let GetString read the code and RFC columns as strings; only
                ' the lowest-id company is read, which is the same row the collapse keeps.
                Using cmd = New NpgsqlCommand("SELECT codigo::text, nombre, rfc::text, regimen_fiscal, " &
                                              "codigo_postal, nombre_fiscal FROM tes_empresas " &
                                              "ORDER BY id LIMIT 1", cn)
                    Using dr = cmd.ExecuteReader()
                        If dr.Read() Then
                            ' Maps each SQL NULL to Nothing, so the later write can send NULL back
                            ' instead of an empty string.
                            Dim c = Function(i As Integer) If(dr.IsDBNull(i), Nothing, dr.GetString(i))
                            ' All six values travel together so the restored row matches the one
                            ' read, field for field.
                            Return New IdentidadEmpresa With {
                                .Codigo = c(0), .Nombre = c(1), .Rfc = c(2),
                                .Regimen = c(3), .CodigoPostal = c(4), .NombreFiscal = c(5)}
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Throw New InvalidOperationException("No se pudo leer la identidad de la empresa. Se cancelo la inicializacion del sistema.", ex)
        End Try
        ' An empty tes_empresas table reaches this line and yields Nothing, which makes
        ' ReponerIdentidadEmpresa skip the restore and keeps the demo values.
        Return Nothing
    End Function

    ''' <summary>
    ''' A missing identity or a blank name leaves the generic "Empresa Demo" in place rather than
    ''' writing an empty name.
    ''' </summary>
    Private Sub ReponerIdentidadEmpresa(e As IdentidadEmpresa)
        If e Is Nothing OrElse String.IsNullOrWhiteSpace(e.Nombre) Then Return
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The update targets MIN(id), the row ColapsarAEstadoGenerico keeps; codigo falls back
            ' to its current value when the saved code is NULL, while RFC, regime, postal code and
            ' fiscal name are overwritten even with NULL.
            Using cmd = New NpgsqlCommand("UPDATE tes_empresas SET codigo=COALESCE(@c::citext,codigo), " &
                                          "nombre=@n, rfc=@r::citext, regimen_fiscal=@rf, " &
                                          "codigo_postal=@cp, nombre_fiscal=@nf, " &
                                          "updated_at=CURRENT_TIMESTAMP WHERE id=(SELECT MIN(id) FROM tes_empresas)", cn)
                ' If(CObj(x), DBNull.Value) turns Nothing into DBNull so the parameter is sent as
                ' SQL NULL instead of failing for a missing value.
                cmd.Parameters.AddWithValue("@c", If(CObj(e.Codigo), DBNull.Value))
                cmd.Parameters.AddWithValue("@n", e.Nombre)
                cmd.Parameters.AddWithValue("@r", If(CObj(e.Rfc), DBNull.Value))
                cmd.Parameters.AddWithValue("@rf", If(CObj(e.Regimen), DBNull.Value))
                cmd.Parameters.AddWithValue("@cp", If(CObj(e.CodigoPostal), DBNull.Value))
                cmd.Parameters.AddWithValue("@nf", If(CObj(e.NombreFiscal), DBNull.Value))
                cmd.ExecuteNonQuery()
            End Using
            ' La fila de la instalacion global se alinea con la identidad de la empresa.
            Dim est = If(Sesion.Actual.EsquemaEmpresa, "")
            ' The global installation row is touched only when the session has a company schema;
            ' otherwise the step is skipped.
            If est <> "" Then
                ' Errors on the global row are swallowed, so the company row updated above stays
                ' committed even if this second update fails.
                Try
                    ' The match is by schema name; if no global row has that schema, the update
                    ' affects no rows and raises nothing.
                    Using up = New NpgsqlCommand("UPDATE global.sis_instalacion_empresas SET nombre=@n, " &
                                                 "codigo=COALESCE(@c, codigo) WHERE esquema=@e", cn)
                        up.Parameters.AddWithValue("@n", e.Nombre)
                        up.Parameters.AddWithValue("@c", If(CObj(e.Codigo), DBNull.Value))
                        up.Parameters.AddWithValue("@e", est)
                        up.ExecuteNonQuery()
                    End Using
                Catch
                End Try
            End If
        End Using
    End Sub

#End Region

#Region "Catalogo contable basico"

    ''' <summary>
    ''' Carga / asegura el catálogo contable BÁSICO de TELTAREL. La siembra es
    ''' idempotente: si el catálogo ya trae cuentas, solo agrega lo que falta.
    ''' </summary>
    Public Function CargarCatalogoContableBasico(Optional preguntarSiNoAplica As Boolean = True) As String
        ' La conexión se abre, no solo se construye (ObtenerConexion nada más arma la
        ' cadena sin conectar).
        Using cn = Conexion.ObtenerConexion()
            ' Opening and closing the connection here makes an unreachable server fail before the
            ' seeding runs, and the exception reaches the caller unchanged.
            cn.Open()
        End Using
        ' The seeding is delegated entirely to SistemaBootstrap, and this method returns Nothing
        ' whether or not it added accounts.
        SistemaBootstrap.SembrarCatalogoContableBasico()
        Return Nothing
    End Function

#End Region

#Region "Respaldo y restauracion del sistema completo"

    ''' <summary>
    ''' Busca una herramienta cliente de PostgreSQL (pg_dump, psql, pg_restore): primero
    ''' en el PATH y luego en las carpetas de instalacion, tomando la version mas alta.
    ''' </summary>
    Private Function RutaHerramientaPg(nombreExe As String) As String
        ' Outside Windows the ".exe" suffix is stripped, so a request for "pg_dump.exe" looks for
        ' "pg_dump"; on Windows the name is used as given.
        Dim archivo As String = If(Net48Compat.IsWindows(), nombreExe,
                                   If(nombreExe.EndsWith(".exe", StringComparison.OrdinalIgnoreCase), nombreExe.Substring(0, nombreExe.Length - 4), nombreExe))
        ' PATH entries are tried in order and the first match wins; empty entries are skipped, and
        ' an entry that makes Path.Combine throw is ignored instead of aborting the search.
        For Each carpeta In If(Environment.GetEnvironmentVariable("PATH"), "").Split({Path.PathSeparator}, StringSplitOptions.None)
            Try
                If carpeta.Trim() <> "" AndAlso File.Exists(Path.Combine(carpeta.Trim(), archivo)) Then
                    Return Path.Combine(carpeta.Trim(), archivo)
                End If
            Catch
            End Try
        Next
        ' Candidates are gathered only when PATH had no match, and the highest numbered version
        ' folder is chosen among them.
        Dim candidatos As New List(Of String)()
        If Not Net48Compat.IsWindows() Then
            Try
                ' Looks for the layout /usr/lib/postgresql/<major>/bin used by Debian-style
                ' packages; unreadable directories are ignored through the Catch.
                If Directory.Exists("/usr/lib/postgresql") Then
                    For Each version In Directory.GetDirectories("/usr/lib/postgresql")
                        Dim ruta = Path.Combine(version, "bin", archivo)
                        If File.Exists(ruta) Then candidatos.Add(ruta)
                    Next
                End If
            Catch
            End Try
            ' Returning Nothing lets each caller throw its own message naming the missing tool.
            If candidatos.Count = 0 Then Return Nothing
            ' The sort key is the version folder two levels above the executable: for
            ' /usr/lib/postgresql/16/bin/pg_dump it is "16", so 16 beats 14; a non-numeric folder
            ' scores 0 and loses to any number.
            Return candidatos.OrderByDescending(Function(ruta As String)
                                                    Dim q As Integer
                                                    Return If(Integer.TryParse(Path.GetFileName(Path.GetDirectoryName(Path.GetDirectoryName(ruta))), q), q, 0)
                                                End Function).First()
        Else
            ' Both Program Files folders are scanned; for a 32-bit process both can resolve to the
            ' same path, which only yields duplicate candidates.
            For Each programas In {Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)}
                Dim raiz = Path.Combine(programas, "PostgreSQL")
                If Directory.Exists(raiz) Then
                    For Each version In Directory.GetDirectories(raiz)
                        Dim ruta = Path.Combine(version, "bin", archivo)
                        If File.Exists(ruta) Then candidatos.Add(ruta)
                    Next
                End If
            Next
            If candidatos.Count = 0 Then Return Nothing
            ' Same rule as on Linux: for C:\Program Files\PostgreSQL\15\bin\pg_dump.exe the key is
            ' 15, and the highest number is returned.
            Return candidatos.OrderByDescending(Function(p As String)
                                                    Dim x As Integer
                                                    Return If(Integer.TryParse(Path.GetFileName(Path.GetDirectoryName(Path.GetDirectoryName(p))), x), x, 0)
                                                End Function).First()
        End If
    End Function

    ''' <summary>
    ''' Corre una herramienta cliente de PostgreSQL con la contraseña por variable de
    ''' entorno y devuelve el codigo de salida y el error estandar.
    ''' </summary>
    Private Function CorrerHerramientaPg(exe As String, argumentos As String, Optional minutos As Integer = 30) As (Integer, String)
        ' UseShellExecute must be False both for the stream redirection and for the
        ' EnvironmentVariables set below to take effect.
        Dim psi As New ProcessStartInfo(exe, argumentos) With {
            .UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardError = True, .RedirectStandardOutput = True,
            .StandardErrorEncoding = Encoding.UTF8, .StandardOutputEncoding = Encoding.UTF8}
        ' The password reaches the tool through PGPASSWORD instead of the argument string, and
        ' PGCLIENTENCODING asks for UTF-8 to match the encodings read from the pipes.
        psi.EnvironmentVariables("PGPASSWORD") = Conexion.Password
        psi.EnvironmentVariables("PGCLIENTENCODING") = "UTF8"
        Using proc = Process.Start(psi)
            ' Both pipes are drained asynchronously before waiting, so a tool that fills one
            ' pipe's buffer cannot stall while WaitForExit waits for it.
            Dim salida = proc.StandardOutput.ReadToEndAsync()
            Dim errores = proc.StandardError.ReadToEndAsync()
            ' The timeout is minutes × 60 × 1000 ms: the default 30 gives 1,800,000 and the 360
            ' used by backups and restores gives 21,600,000, both well inside Int32.
            If Not proc.WaitForExit(minutos * 60 * 1000) Then
                Try
                    ' Errors while killing the process tree are ignored; the caller still receives
                    ' exit code -1 and the timeout message.
                    Net48Compat.KillTree(proc)
                Catch
                End Try
                Return (-1, String.Format("La herramienta {0} no termino en {1} minutos y se cancelo.", Path.GetFileName(exe), minutos))
            End If
            ' Gives each reader up to five seconds to finish after exit; standard output is
            ' drained but discarded, and only standard error is returned.
            salida.Wait(5000)
            errores.Wait(5000)
            ' The tuple is (exit code, standard error); callers treat any nonzero code as failure
            ' and parse the error text for counts.
            Return (proc.ExitCode, errores.Result)
        End Using
    End Function

    ''' <summary>
    ''' Genera un respaldo con pg_dump en la ruta indicada y devuelve su tamaño en bytes.
    ''' Opcionalmente respalda toda la instalacion, otra base, o la auditoria de dinero
    ''' sin el ruido de la reconstruccion del ledger anterior a una fecha.
    ''' </summary>
    Public Function GenerarRespaldoArchivo(rutaDestino As String, formatoCustom As Boolean, Optional todoElSistema As Boolean = False, Optional baseDatosOtra As String = "", Optional sinRuidoLedgerHasta As Date? = Nothing) As Long
        ' Reloads the saved connection settings so the backup uses the current server and
        ' credentials rather than stale values.
        Conexion.CargarConfiguracionConexion()
        ' The clean audit data is appended as plain SQL text to the end of the file, which only
        ' fits a plain-format dump of this database; custom format and other databases are
        ' rejected before anything is run.
        If sinRuidoLedgerHasta.HasValue Then
            If formatoCustom OrElse Not String.IsNullOrWhiteSpace(baseDatosOtra) Then
                Throw New ArgumentException("El respaldo sin el ruido del ledger solo se arma en formato plano y de la base de TELTAREL.")
            End If
        End If
        ' Quotes are rejected because the path is placed inside double quotes in the argument
        ' string, where an embedded quote would split it.
        If rutaDestino IsNot Nothing AndAlso rutaDestino.Contains(""""c) Then
            Throw New ArgumentException("La ruta del respaldo no puede llevar comillas.")
        End If
        ' The executable is located before any folder is created, so a missing tool leaves no side
        ' effects.
        Dim pgDump As String = RutaHerramientaPg("pg_dump.exe")
        If pgDump Is Nothing Then
            Throw New Exception("No se encontro pg_dump.exe. El respaldo lo genera el cliente de PostgreSQL, que se instala junto con el motor: verifica que exista C:\Program Files\PostgreSQL\<version>\bin\pg_dump.exe en el SERVIDOR.")
        End If
        ' A bare file name has no folder part, so the creation is skipped and the file goes to the
        ' current directory.
        Dim carpeta As String = Path.GetDirectoryName(rutaDestino)
        If Not String.IsNullOrEmpty(carpeta) Then Directory.CreateDirectory(carpeta)
        ' -Fc -Z 6 gives a compressed custom archive for pg_restore; -Fp gives a plain SQL script
        ' for psql.
        Dim formato As String = If(formatoCustom, "-Fc -Z 6", "-Fp")
        ' The dump is limited to the effective schema unless the whole system is requested or no
        ' schema is configured; the trailing space keeps it apart from the next argument.
        Dim esquema As String = If(todoElSistema OrElse String.IsNullOrWhiteSpace(Conexion.EsquemaEfectivo), "", String.Format("-n ""{0}"" ", Conexion.EsquemaEfectivo))
        Dim baseDatos As String = Conexion.BaseDatos
        ' A different database must match an unquoted identifier of up to 63 characters, and its
        ' dump is never limited to a schema.
        If Not String.IsNullOrWhiteSpace(baseDatosOtra) Then
            If Not Regex.IsMatch(baseDatosOtra.Trim(), "^[A-Za-z_][A-Za-z0-9_]{0,62}$") Then
                Throw New Exception("Nombre de base de datos no valido para respaldar: '" & baseDatosOtra & "'.")
            End If
            baseDatos = baseDatosOtra.Trim()
            esquema = ""
        End If
        ' The audit schemas stay empty unless the clean-ledger option was chosen, so excluir stays
        ' empty and pg_dump runs unchanged.
        Dim esquemasAuditoria As New List(Of String)()
        Dim excluir As String = ""
        If sinRuidoLedgerHasta.HasValue Then
            ' With a schema-limited dump only the effective schema is searched; passing Nothing
            ' searches every schema that has the audit table.
            esquemasAuditoria = EsquemasConAuditoriaDinero(If(esquema = "", Nothing, Conexion.EsquemaEfectivo))
            ' Each schema gets an exclusion of the audit table's rows but not its structure; for
            ' schema emp1 the argument is --exclude-table-data="\"emp1\".sis_auditoria_dinero",
            ' where the escaped quotes reach pg_dump as identifier quotes.
            excluir = String.Concat(esquemasAuditoria.Select(Function(e) String.Format("--exclude-table-data=""\""{0}\"".sis_auditoria_dinero"" ", e)))
        End If
        ' --no-owner and --no-acl keep the dump restorable by another role, and
        ' --quote-all-identifiers keeps mixed-case names intact.
        Dim argumentos As String = String.Format("-h {0} -p {1} -U {2} -d {3} ", Conexion.Server, Conexion.Puerto, Conexion.Usuario, baseDatos) &
            esquema & excluir & "--no-owner --no-acl --encoding=UTF8 --quote-all-identifiers " & formato & " " & String.Format("-f ""{0}""", rutaDestino)
        ' Backups get up to 360 minutes before the process is killed.
        Dim resultado = CorrerHerramientaPg(pgDump, argumentos, 360)
        ' On a nonzero exit the partial file is deleted, ignoring errors from the delete, and
        ' pg_dump's standard error goes into the message.
        If resultado.Item1 <> 0 Then
            Try
                If File.Exists(rutaDestino) Then File.Delete(rutaDestino)
            Catch
            End Try
            Throw New Exception("pg_dump fallo (codigo " & resultado.Item1 & "): " & resultado.Item2)
        End If
        Dim info As New FileInfo(rutaDestino)
        ' A zero exit with a missing or empty file is still treated as failure.
        If Not info.Exists OrElse info.Length = 0 Then
            Throw New Exception("pg_dump termino bien pero no dejo archivo en " & rutaDestino & ".")
        End If
        If sinRuidoLedgerHasta.HasValue Then
            ' The audit rows are appended after pg_dump finishes, and Refresh makes the returned
            ' length include them.
            AgregarAuditoriaSinRuido(rutaDestino, esquemasAuditoria, sinRuidoLedgerHasta.Value)
            info.Refresh()
        End If
        Return info.Length
    End Function

    ''' <summary>
    ''' A blank or Nothing argument searches all schemas; ordinary and partitioned tables both
    ''' count, and names come sorted so the appended blocks keep a stable order.
    ''' </summary>
    Private Function EsquemasConAuditoriaDinero(soloEste As String) As List(Of String)
        Dim esquemas As New List(Of String)()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd = New NpgsqlCommand("SELECT n.nspname FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
                  WHERE c.relname = 'sis_auditoria_dinero' AND c.relkind IN ('r','p')
                    AND (@e::text IS NULL OR n.nspname = @e::text) ORDER BY 1", cn)
                ' The parameter is typed as text so that a DBNull value still has a type for the
                ' IS NULL test.
                cmd.Parameters.Add(New NpgsqlParameter("@e", NpgsqlDbType.Text) With {
                    .Value = If(Not String.IsNullOrWhiteSpace(soloEste), CObj(soloEste), DBNull.Value)})
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        esquemas.Add(dr.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return esquemas
    End Function

    ''' <summary>
    ''' Agrega al respaldo plano los datos de sis_auditoria_dinero de cada esquema, sin
    ''' los DELETE de cxc/cxp_movimientos anteriores a la fecha indicada.
    ''' </summary>
    Private Sub AgregarAuditoriaSinRuido(rutaDestino As String, esquemas As List(Of String), hasta As Date)
        ' The invariant culture keeps the date as yyyy-MM-dd whatever the UI culture, since it is
        ' both embedded in the SQL literal and shown in the header comment.
        Dim fecha As String = hasta.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        ' Opens the dump in append mode with UTF-8 and no byte order mark, so the added text
        ' continues the plain script without a marker in the middle.
        Using sw As New StreamWriter(rutaDestino, True, New UTF8Encoding(False))
            ' A line feed ends each line, matching the COPY text format that psql reads back.
            sw.NewLine = vbLf
            For Each esq In esquemas
                ' Doubling any quote inside the schema name keeps the quoted identifier valid.
                Dim tabla As String = """" & esq.Replace("""", """""") & """.sis_auditoria_dinero"
                sw.WriteLine()
                sw.WriteLine("-- sis_auditoria_dinero SIN el ruido de la reconstruccion del ledger anterior al " & fecha & " (TELTAREL: respaldo limpio armado por el servidor).")
                ' Mirrors the block shape pg_dump writes: a COPY ... FROM stdin header, the
                ' tab-separated rows, then a line holding only "\.".
                sw.WriteLine("COPY " & tabla & " FROM stdin;")
                Using cn = Conexion.ObtenerConexion()
                    cn.Open()
                    ' Only DELETE audit rows for cxc_movimientos and cxp_movimientos dated before
                    ' the cutoff are dropped; rows on or after that date and every other operation
                    ' stay, ordered by id.
                    Dim sql As String = "COPY (SELECT * FROM " & tabla & " WHERE NOT (tabla IN ('cxc_movimientos','cxp_movimientos') AND operacion = 'DELETE' AND fecha < DATE '" & fecha & "') ORDER BY id) TO STDOUT"
                    ' BeginTextExport streams the COPY TO STDOUT text rows, which is exactly what
                    ' a COPY FROM stdin block expects after its header.
                    Using lector = cn.BeginTextExport(sql)
                        ' The buffer holds 81,920 characters; rows are copied chunk by chunk, so
                        ' the table is never loaded into memory at once.
                        Dim buffer(81919) As Char
                        Dim leidos As Integer = lector.Read(buffer, 0, buffer.Length)
                        While leidos > 0
                            sw.Write(buffer, 0, leidos)
                            leidos = lector.Read(buffer, 0, buffer.Length)
                        End While
                    End Using
                End Using
                ' The terminator ends the COPY block for this schema before the next schema's
                ' header.
                sw.WriteLine("\.")
            Next
            sw.WriteLine()
            ' The closing marker is written again after the appended blocks, because pg_dump's own
            ' trailer now sits before them.
            sw.WriteLine("-- PostgreSQL database dump complete")
        End Using
    End Sub

#End Region

#Region "Restauracion desde archivo .sql (createdb/psql, la via que SI sabe hacerlo)"

    ''' <summary>
    ''' Restaura un script SQL recibido como texto en la base indicada (o la activa).
    ''' Devuelve (sentencias correctas, errores).
    ''' </summary>
    Public Function RestaurarDesdeSql(contenidoSql As String, nombreBDDestino As String) As (Integer, Integer)
        ' Reloads the saved connection settings before deciding the destination and credentials.
        Conexion.CargarConfiguracionConexion()
        ' A blank destination means the active database; a given name is trimmed first.
        Dim destino As String = If(String.IsNullOrWhiteSpace(nombreBDDestino), Conexion.BaseDatos, nombreBDDestino.Trim())
        ' The name must be an unquoted identifier of at most 63 characters, since it is placed in
        ' command arguments and inside CREATE DATABASE.
        If Not Regex.IsMatch(destino, "^[A-Za-z_][A-Za-z0-9_]{0,62}$") Then
            Throw New Exception("Nombre de base de datos no valido para restaurar: '" & destino & "'.")
        End If
        ' The tool is located before the database is created, so a missing psql leaves the server
        ' untouched.
        Dim psql As String = RutaHerramientaPg("psql.exe")
        If psql Is Nothing Then
            Throw New Exception("No se encontro psql.exe. La restauracion la hace el cliente de PostgreSQL, que se instala junto con el motor: verifica que exista C:\Program Files\PostgreSQL\<version>\bin\psql.exe en el SERVIDOR.")
        End If
        ' The destination database is created if missing before the script is written or
        ' inspected.
        AsegurarBaseDestino(destino)
        ' A GUID in "N" form (32 hex digits) keeps concurrent restores from sharing a temporary
        ' file.
        Dim temporal As String = Path.Combine(Path.GetTempPath(), "teltarel_restaura_" & Guid.NewGuid().ToString("N") & ".sql")
        Try
            ' The text is written as UTF-8 without a byte order mark, matching the
            ' PGCLIENTENCODING that psql receives.
            File.WriteAllText(temporal, contenidoSql, New UTF8Encoding(False))
            ' This may drop the company schemas the script declares in the destination before psql
            ' runs.
            PrepararRestauracion(temporal, destino)
            ' The total is the count of semicolons: "A;B;" splits into 3 pieces, giving 2;
            ' semicolons inside strings or comments are counted too.
            Return RestaurarArchivoEnBase(temporal, destino, psql, contenidoSql.Split({";"c}, StringSplitOptions.None).Length - 1)
        Finally
            Try
                If File.Exists(temporal) Then File.Delete(temporal)
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Restaura un archivo de respaldo (plano con psql o custom con pg_restore) en la
    ''' base indicada (o la activa). Devuelve (objetos/sentencias correctos, errores).
    ''' </summary>
    Public Function RestaurarDesdeArchivo(rutaArchivo As String, nombreBDDestino As String) As (Integer, Integer)
        Conexion.CargarConfiguracionConexion()
        ' Existence is checked first so a wrong path fails before any database work.
        If Not File.Exists(rutaArchivo) Then
            Throw New Exception("No existe el archivo de respaldo: " & rutaArchivo)
        End If
        ' Quotes are rejected because the path is wrapped in double quotes inside the tool
        ' arguments.
        If rutaArchivo.Contains(""""c) Then
            Throw New ArgumentException("La ruta del respaldo no puede llevar comillas.")
        End If
        ' Same rule as for text restores: blank means the active database, and the name must pass
        ' the identifier check.
        Dim destino As String = If(String.IsNullOrWhiteSpace(nombreBDDestino), Conexion.BaseDatos, nombreBDDestino.Trim())
        If Not Regex.IsMatch(destino, "^[A-Za-z_][A-Za-z0-9_]{0,62}$") Then
            Throw New Exception("Nombre de base de datos no valido para restaurar: '" & destino & "'.")
        End If
        ' The needed tool is checked before AsegurarBaseDestino and PrepararRestauracion, so a
        ' missing tool throws before any database is created or schema dropped.
        If EsFormatoCustom(rutaArchivo) Then
            If RutaHerramientaPg("pg_restore.exe") Is Nothing Then
                Throw New Exception("El respaldo esta en formato custom de pg_dump y no se encontro pg_restore.exe (viene con el cliente de PostgreSQL, junto a pg_dump.exe).")
            End If
        ElseIf RutaHerramientaPg("psql.exe") Is Nothing Then
            Throw New Exception("No se encontro psql.exe. La restauracion la hace el cliente de PostgreSQL, que se instala junto con el motor: verifica que exista C:\Program Files\PostgreSQL\<version>\bin\psql.exe en el SERVIDOR.")
        End If
        ' The database is ensured before the schemas are prepared, since PrepararEsquemaDestino
        ' connects to it directly.
        AsegurarBaseDestino(destino)
        PrepararRestauracion(rutaArchivo, destino)
        Dim psql As String
        ' The format is detected again from the file header to choose between pg_restore and psql.
        If EsFormatoCustom(rutaArchivo) Then
            Dim pgRestore As String = RutaHerramientaPg("pg_restore.exe")
            If pgRestore Is Nothing Then
                Throw New Exception("El respaldo esta en formato custom de pg_dump y no se encontro pg_restore.exe (viene con el cliente de PostgreSQL, junto a pg_dump.exe).")
            End If
            ' -j 4 runs four parallel jobs, which pg_restore supports for custom archives read
            ' from a file.
            Dim argumentos As String = String.Format("-h {0} -p {1} -U {2} -d {3} ", Conexion.Server, Conexion.Puerto, Conexion.Usuario, destino) &
                "--no-owner --no-acl -j 4 " & String.Format("""{0}""", rutaArchivo)
            Dim resultado = CorrerHerramientaPg(pgRestore, argumentos, 360)
            ' Each line of standard error starting "pg_restore: error:" counts as one error.
            Dim errores As Integer = Regex.Matches(If(resultado.Item2, ""), "^pg_restore: error:", RegexOptions.Multiline).Count
            ' A nonzero exit with no matching lines still counts as a single error, so a failure
            ' is never reported as zero errors.
            If errores = 0 AndAlso resultado.Item1 <> 0 Then errores = 1
            ' Successes are the archive's objects minus errors, floored at zero: 200 objects and 3
            ' errors give (197, 3).
            Return (Math.Max(0, ContarObjetosDelDump(rutaArchivo) - errores), errores)
        Else
            psql = RutaHerramientaPg("psql.exe")
            If psql Is Nothing Then
                Throw New Exception("No se encontro psql.exe. La restauracion la hace el cliente de PostgreSQL, que se instala junto con el motor: verifica que exista C:\Program Files\PostgreSQL\<version>\bin\psql.exe en el SERVIDOR.")
            End If
            ' Plain files go through psql, with the semicolon count of the file as the total.
            Return RestaurarArchivoEnBase(rutaArchivo, destino, psql, ContarSentenciasDelSql(rutaArchivo))
        End If
    End Function

    ''' <summary>
    ''' A custom archive begins with the ASCII bytes "PGDMP"; a file shorter than five bytes or one
    ''' that cannot be opened is treated as plain.
    ''' </summary>
    Private Function EsFormatoCustom(ruta As String) As Boolean
        Try
            Using fs = File.OpenRead(ruta)
                Dim cabecera(4) As Byte
                If fs.Read(cabecera, 0, 5) < 5 Then Return False
                Return Encoding.ASCII.GetString(cabecera) = "PGDMP"
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Counts every semicolon in the file, including those inside comments, strings and COPY data,
    ''' reading 65,536 characters at a time; a read error yields 0.
    ''' </summary>
    Private Function ContarSentenciasDelSql(ruta As String) As Integer
        Try
            Dim total As Integer = 0
            Using sr As New StreamReader(ruta)
                Dim buffer(65535) As Char
                Dim leidos As Integer = sr.Read(buffer, 0, buffer.Length)
                While leidos > 0
                    For i As Integer = 0 To leidos - 1
                        If buffer(i) = ";"c Then total += 1
                    Next
                    leidos = sr.Read(buffer, 0, buffer.Length)
                End While
            End Using
            Return total
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Runs pg_restore -l and counts nonempty lines that do not begin with ";", which are the
    ''' archive's table-of-contents entries; a missing tool or any error gives 0.
    ''' </summary>
    Private Function ContarObjetosDelDump(ruta As String) As Integer
        Try
            Dim pgRestore As String = RutaHerramientaPg("pg_restore.exe")
            If pgRestore Is Nothing Then Return 0
            Dim salida As String = ""
            Dim psi As New ProcessStartInfo(pgRestore, String.Format("-l ""{0}""", ruta))
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            Using proc = Process.Start(psi)
                salida = proc.StandardOutput.ReadToEnd()
                ' Output is read to the end before waiting, and the wait is capped at 60 seconds.
                proc.WaitForExit(60000)
            End Using
            Return salida.Split({vbLf(0)}, StringSplitOptions.None).Count(Function(l) l.Length > 0 AndAlso Not l.StartsWith(";"))
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Si el respaldo trae esquemas de empresa, verifica que incluya el de esta
    ''' instalacion y borra en la base destino los esquemas que se van a restaurar.
    ''' </summary>
    Private Sub PrepararRestauracion(ruta As String, destino As String)
        ' A dump without company schemas is restored as is, with nothing checked or dropped.
        Dim esquemas As List(Of String) = EsquemasDelDump(ruta)
        If esquemas.Count = 0 Then Return
        ' The wording depends on the count: one schema reads as a single company, several as the
        ' complete system.
        Dim descripcion As String = If(esquemas.Count = 1, "de la empresa '" & esquemas(0) & "'", "del sistema completo (" & String.Join(", ", esquemas) & ")")
        ' An installation that does not work by schemas refuses a schema-based dump before
        ' anything is dropped.
        If String.IsNullOrWhiteSpace(Conexion.EsquemaEfectivo) Then
            Throw New Exception("Este respaldo es " & descripcion & ", y esta instalacion no trabaja por esquemas. Restaurarlo aqui dejaria los datos en esquemas que el servidor no lee.")
        End If
        ' The current schema must appear in the dump, compared ignoring case; otherwise the
        ' restore stops before any schema is dropped.
        If Not esquemas.Any(Function(x) String.Equals(x, Conexion.EsquemaEfectivo, StringComparison.OrdinalIgnoreCase)) Then
            Throw New Exception("Este respaldo es " & descripcion & " y esta instalacion esta configurada en '" & Conexion.EsquemaEmpresa & "', que no aparece en el respaldo. Restaurarlo asi NO sobreescribiria la empresa actual, dejaria las dos en la misma base.")
        End If
        ' Every company schema found in the dump is dropped in the destination, including other
        ' companies' schemas in a whole-system dump.
        For Each esq In esquemas
            PrepararEsquemaDestino(destino, esq)
        Next
    End Sub

    ''' <summary>
    ''' public and global are never treated as company schemas, so they are never validated against
    ''' the installation or dropped.
    ''' </summary>
    Private Function EsEsquemaDeSistema(nombre As String) As Boolean
        Return String.Equals(nombre, "public", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(nombre, "global", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Plain files are scanned only in their first 400 lines; a CREATE SCHEMA written further down
    ''' is not detected.
    ''' </summary>
    Private Function EsquemasDelDump(ruta As String) As List(Of String)
        Try
            If Not EsFormatoCustom(ruta) Then
                Dim lista As New List(Of String)()
                Using sr As New StreamReader(ruta)
                    For i As Integer = 1 To 400
                        Dim linea As String = sr.ReadLine()
                        If linea Is Nothing Then Exit For
                        ' Accepts an optional IF NOT EXISTS and optional quotes, so both CREATE
                        ' SCHEMA emp1; and CREATE SCHEMA "emp1"; yield emp1.
                        Dim m As Match = Regex.Match(linea, "^CREATE SCHEMA (?:IF NOT EXISTS )?""?([A-Za-z_][A-Za-z0-9_]*)""?\s*;")
                        If m.Success AndAlso Not EsEsquemaDeSistema(m.Groups(1).Value) AndAlso Not lista.Contains(m.Groups(1).Value) Then
                            lista.Add(m.Groups(1).Value)
                        End If
                    Next
                End Using
                Return lista
            End If
            ' For custom archives the schemas come from pg_restore -l; a missing tool returns an
            ' empty list, which skips both the checks and the drops.
            Dim pgRestore As String = RutaHerramientaPg("pg_restore.exe")
            If pgRestore Is Nothing Then Return New List(Of String)()
            Dim salida As String = ""
            Dim psi As New ProcessStartInfo(pgRestore, String.Format("-l ""{0}""", ruta))
            psi.UseShellExecute = False
            psi.CreateNoWindow = True
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            psi.StandardOutputEncoding = Encoding.UTF8
            Using proc = Process.Start(psi)
                salida = proc.StandardOutput.ReadToEnd()
                proc.WaitForExit(60000)
            End Using
            ' Matches table-of-contents lines whose entry type is SCHEMA and takes the name after
            ' the dash, dropping system schemas and duplicates.
            Return Regex.Matches(salida, "^\d+;\s+\d+\s+\d+\s+SCHEMA\s+-\s+(\S+)\s", RegexOptions.Multiline).Cast(Of Match)() _
                .Select(Function(x) x.Groups(1).Value) _
                .Where(Function(x) Not EsEsquemaDeSistema(x)) _
                .Distinct().ToList()
        Catch
            Return New List(Of String)()
        End Try
    End Function

    ''' <summary>
    ''' Connects straight to the destination with pooling off and a 300-second command timeout,
    ''' since the active database may not be the target.
    ''' </summary>
    Private Sub PrepararEsquemaDestino(destino As String, esquema As String)
        Dim cadena As String = String.Format("Host={0};Port={1};Database={2};Username={3};Password={4};SSL Mode=Disable;Pooling=false;Command Timeout=300;", Conexion.Server, Conexion.Puerto, destino, Conexion.Usuario, Conexion.Password)
        Using cn As New NpgsqlConnection(cadena)
            cn.Open()
            ' The extensions are created in public before the drop, so the restored schema's
            ' objects that use citext, unaccent or pg_trgm can find them there.
            EjNQ(cn, "CREATE EXTENSION IF NOT EXISTS citext SCHEMA public")
            EjNQ(cn, "CREATE EXTENSION IF NOT EXISTS unaccent SCHEMA public")
            EjNQ(cn, "CREATE EXTENSION IF NOT EXISTS pg_trgm SCHEMA public")
            ' Quotes are stripped from the name before it is quoted, and CASCADE removes every
            ' object in the schema along with it.
            EjNQ(cn, "DROP SCHEMA IF EXISTS """ & esquema.Replace("""", "") & """ CASCADE")
        End Using
    End Sub

    ''' <summary>
    ''' Connects to the postgres database because CREATE DATABASE cannot target the database it is
    ''' about to create.
    ''' </summary>
    Private Sub AsegurarBaseDestino(destino As String)
        Dim cadena As String = String.Format("Host={0};Port={1};Database=postgres;Username={2};Password={3};SSL Mode=Disable;Pooling=false;Command Timeout=60;", Conexion.Server, Conexion.Puerto, Conexion.Usuario, Conexion.Password)
        Using cn As New NpgsqlConnection(cadena)
            cn.Open()
            Dim existe As Boolean
            Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM pg_database WHERE datname=@d)", cn)
                cmd.Parameters.AddWithValue("@d", destino)
                ' The name is passed as a parameter for the lookup; it reaches the CREATE
                ' statement only after the callers' identifier check.
                existe = CBool(cmd.ExecuteScalar())
            End Using
            If Not existe Then
                ' template0 is used because creating a database with an encoding that differs from
                ' template1's requires it.
                EjNQ(cn, "CREATE DATABASE """ & destino & """ ENCODING 'UTF8' TEMPLATE template0")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' ON_ERROR_STOP=0 keeps psql going after a failed statement, and --echo-errors puts each
    ''' failure in standard error for counting.
    ''' </summary>
    Private Function RestaurarArchivoEnBase(ruta As String, destino As String, psql As String, totalSentencias As Integer) As (Integer, Integer)
        Dim argumentos As String = String.Format("-h {0} -p {1} -U {2} -d {3} ", Conexion.Server, Conexion.Puerto, Conexion.Usuario, destino) &
            "-v ON_ERROR_STOP=0 --echo-errors -q " & String.Format("-f ""{0}""", ruta)
        Dim resultado = CorrerHerramientaPg(psql, argumentos, 360)
        Dim errores As Integer = Regex.Matches(If(resultado.Item2, ""), "^psql:[^:]*:\d+: ERROR:", RegexOptions.Multiline).Count
        ' A nonzero exit without matched lines counts as one error.
        If errores = 0 AndAlso resultado.Item1 <> 0 Then errores = 1
        ' Successes are the estimated statement total minus errors, floored at zero: 50 semicolons
        ' and 2 errors give (48, 2).
        Return (Math.Max(0, totalSentencias - errores), errores)
    End Function

#End Region

#Region "Privados - helpers varios"

    ''' <summary>
    ''' Each field holds Nothing for a SQL NULL, so the write-back can distinguish an absent value
    ''' from an empty string.
    ''' </summary>
    Private Class IdentidadEmpresa
        Public Codigo As String
        Public Nombre As String
        Public Rfc As String
        Public Regimen As String
        Public CodigoPostal As String
        Public NombreFiscal As String
    End Class

    ''' <summary>
    ''' Every statement gets a 120-second timeout, independent of the connection's default.
    ''' </summary>
    Private Sub EjNQ(cn As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, cn)
            cmd.CommandTimeout = 120
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Cuando una tabla que no esta en la lista del reset apunta a una que se vacia,
    ''' Postgres rechaza el TRUNCATE en vez de borrarla en cascada. Esto devuelve
    ''' quienes son, para el mensaje mientras se corrige la lista.
    ''' </summary>
    Private Function TablasQueEstorbanElReset(cn As Npgsql.NpgsqlConnection, aVaciar As List(Of String)) As List(Of String)
        ' Finds foreign keys in the current schema whose referenced table is being emptied while
        ' the referencing table is not; those are the tables that make TRUNCATE fail.
        Dim estorban As New List(Of String)
        Try
            Using cmd = New NpgsqlCommand("SELECT DISTINCT src.relname
                 FROM pg_constraint c
                   JOIN pg_class src ON src.oid = c.conrelid
                   JOIN pg_class dst ON dst.oid = c.confrelid
                   JOIN pg_namespace n ON n.oid = src.relnamespace
                 WHERE c.contype='f' AND n.nspname = current_schema()
                   AND dst.relname = ANY(@t) AND src.relname <> ALL(@t)
                 ORDER BY 1", cn)
                ' The list is sent as a text array so ANY and ALL test membership against it.
                cmd.Parameters.AddWithValue("@t", aVaciar.ToArray())
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        estorban.Add(dr.GetString(0))
                    End While
                End Using
            End Using
        Catch ex As Exception
            ' A failed lookup becomes a line of text so the reset error message is still produced.
            estorban.Add("(no se pudo averiguar: " & ex.Message & ")")
        End Try
        ' An empty result is replaced with a note, since the failure may have another cause.
        If estorban.Count = 0 Then estorban.Add("(ninguna; puede ser otra causa)")
        Return estorban
    End Function

    ' --- helpers de la limpieza maestra: base en estado generico ---

    ''' <summary>
    ''' Deja la base en estado generico: una empresa, sucursal y almacen de demostracion
    ''' (re-apuntando antes las filas hijas al sobreviviente), el administrador (id 1)
    ''' con todos los permisos, los usuarios base por perfil, dos cajas y el
    ''' repositorio de efectivo de la sucursal.
    ''' </summary>
    Private Sub ColapsarAEstadoGenerico(cn As NpgsqlConnection)
        ' The survivor is the lowest id, or a demo row is inserted when the table is empty; the
        ' branch is searched under the surviving company and the warehouse under the surviving
        ' branch.
        Dim idEmpresa As Integer = ObtenerOCrearId(cn, "SELECT MIN(id) FROM tes_empresas", "INSERT INTO tes_empresas (codigo, nombre) VALUES ('EMP1','Empresa Demo')")
        Dim idSucursal As Integer = ObtenerOCrearId(cn, "SELECT MIN(id) FROM sis_sucursales WHERE empresa_id=" & idEmpresa, "INSERT INTO sis_sucursales (empresa_id, nombre, codigo) VALUES (" & idEmpresa & ",'SUC1','SUC1')")
        Dim idAlmacen As Integer = ObtenerOCrearId(cn, "SELECT MIN(id) FROM cat_almacenes WHERE sucursal_id=" & idSucursal, "INSERT INTO cat_almacenes (sucursal_id, codigo, nombre, tipo) VALUES (" & idSucursal & ",'ALMACEN1','ALMACEN1','GENERAL')")
        ' Warehouses, then branches, then companies: each level's child rows are re-pointed to the
        ' survivor before the others are deleted, so the deletes do not hit foreign keys.
        ReapuntarAlSobreviviente(cn, "cat_almacenes", idAlmacen)
        EjNQ(cn, "DELETE FROM cat_almacenes WHERE id<>" & idAlmacen)
        ReapuntarAlSobreviviente(cn, "sis_sucursales", idSucursal)
        EjNQ(cn, "DELETE FROM sis_sucursales WHERE id<>" & idSucursal)
        ReapuntarAlSobreviviente(cn, "tes_empresas", idEmpresa)
        EjNQ(cn, "DELETE FROM tes_empresas WHERE id<>" & idEmpresa)
        ' The surviving company is overwritten with demo values; the real identity is written back
        ' later from the copy read before the reset.
        Using cmd As New NpgsqlCommand("UPDATE tes_empresas SET codigo='EMP1', nombre='Empresa Demo', rfc=NULL, regimen_fiscal=NULL, direccion=NULL, ciudad=NULL, codigo_postal=NULL, estado=NULL, telefono=NULL, telefono2=NULL, celular=NULL, pagina_web=NULL, correo=NULL, representante_legal=NULL, logo=NULL, permite_vender_sin_existencia=false, activo=true WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", idEmpresa)
            cmd.ExecuteNonQuery()
        End Using
        EjNQ(cn, "UPDATE sis_sucursales SET empresa_id=" & idEmpresa & ", nombre='SUC1', codigo='SUC1', activo=true WHERE id=" & idSucursal)
        EjNQ(cn, "UPDATE cat_almacenes SET sucursal_id=" & idSucursal & ", codigo='ALMACEN1', nombre='ALMACEN1', tipo='GENERAL', activo=true WHERE id=" & idAlmacen)
        ' Permissions and user links are emptied before the users they point to are deleted.
        EjNQ(cn, "TRUNCATE TABLE sis_permisos")
        EjNQ(cn, "TRUNCATE TABLE sis_usuario_sucursales")
        EjNQ(cn, "TRUNCATE TABLE sis_usuario_almacenes")
        ' Only the user with id 1 is kept; it gets the surviving branch and access to every
        ' branch.
        EjNQ(cn, "DELETE FROM sis_usuarios WHERE id<>1")
        EjNQ(cn, "UPDATE sis_usuarios SET sucursal_id=" & idSucursal & ", acceso_todas_sucursales=true WHERE id=1")
        ' The administrator gets every form registered in sis_formularios, so the form catalog
        ' must already be in place.
        Using cmd As New NpgsqlCommand("INSERT INTO sis_permisos (usuario_id, formulario_id, puede_abrir) SELECT 1, id, true FROM sis_formularios", cn)
            cmd.ExecuteNonQuery()
        End Using
        ' The base catalogs are seeded after the collapse, using the surviving company id where
        ' needed.
        SistemaBootstrap.SembrarFormasDePagoBase(cn)
        SistemaBootstrap.SembrarListasPrecioEmpresa(cn, idEmpresa)
        SistemaBootstrap.AsegurarProveedorSistema(cn)
        SistemaBootstrap.SembrarFamiliasSistema(cn, idEmpresa)
        SistemaBootstrap.AsegurarArticulosSistemaFiscales(cn)

        ' Each base user is created with a profile code, and the returned id is used for its
        ' branch, warehouse and permission rows.
        Dim idCajero As Integer = InsertarUsuarioYObtenerId(cn, "Cajero", "caja", "caja", idSucursal, "CAJERO")
        EjNQ(cn, "INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_cajero, es_supervisor_caja) VALUES (" & idCajero & "," & idSucursal & ",true,false)")
        Dim idSupervisor As Integer = InsertarUsuarioYObtenerId(cn, "Supervisor de caja", "supervisor", "supervisor", idSucursal, "SUPERVISOR_CAJA")
        EjNQ(cn, "INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_cajero, es_supervisor_caja) VALUES (" & idSupervisor & "," & idSucursal & ",false,true)")
        ' Permissions are granted by form name through OtorgarPermiso; a name missing from
        ' sis_formularios grants nothing and raises no error.
        OtorgarPermiso(cn, idSupervisor, "autorizaSupervisor")
        Dim idGerente As Integer = InsertarUsuarioYObtenerId(cn, "Gerente", "gerente", "gerente", idSucursal, "GERENTE")
        EjNQ(cn, "INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_gerente) VALUES (" & idGerente & "," & idSucursal & ",true)")
        OtorgarPermiso(cn, idGerente, "autorizaSupervisor")
        SistemaBootstrap.AsegurarGerenteGeneral(cn)
        Dim idCxc As Integer = InsertarUsuarioYObtenerId(cn, "Encargado CxC", "cxc", "cxc", idSucursal, "CXC")
        OtorgarPermiso(cn, idCxc, "autorizaSupervisor")
        OtorgarPermiso(cn, idCxc, "autorizaCXC")
        Dim idCxp As Integer = InsertarUsuarioYObtenerId(cn, "Encargado CxP", "cxp", "cxp", idSucursal, "CXP")
        OtorgarPermiso(cn, idCxp, "autorizaSupervisor")
        OtorgarPermiso(cn, idCxp, "autorizaCXP")
        Dim idAlmacenista As Integer = InsertarUsuarioYObtenerId(cn, "Almacenista", "almacen", "almacen", idSucursal, "ALMACEN")
        ' ON CONFLICT DO NOTHING lets a repeated link be ignored instead of failing the reset.
        EjNQ(cn, "INSERT INTO sis_usuario_almacenes (usuario_id, almacen_id) VALUES (" & idAlmacenista & "," & idAlmacen & ") ON CONFLICT DO NOTHING")
        Dim idInventarios As Integer = InsertarUsuarioYObtenerId(cn, "Encargado de inventarios", "inventarios", "inventarios", idSucursal, "INVENTARIOS")
        EjNQ(cn, "INSERT INTO sis_usuario_almacenes (usuario_id, almacen_id) VALUES (" & idInventarios & "," & idAlmacen & ") ON CONFLICT DO NOTHING")
        EjNQ(cn, "INSERT INTO sis_usuario_almacenes (usuario_id, almacen_id) VALUES (" & idCajero & "," & idAlmacen & ") ON CONFLICT DO NOTHING")
        EjNQ(cn, "INSERT INTO sis_usuario_almacenes (usuario_id, almacen_id) VALUES (" & idSupervisor & "," & idAlmacen & ") ON CONFLICT DO NOTHING")
        EjNQ(cn, "INSERT INTO sis_usuario_almacenes (usuario_id, almacen_id) VALUES (" & idGerente & "," & idAlmacen & ") ON CONFLICT DO NOTHING")
        ' The human-resources user gets no branch, warehouse or extra permission rows, so its
        ' return value is not kept.
        InsertarUsuarioYObtenerId(cn, "Recursos humanos", "rh", "rh", idSucursal, "RECURSOS_HUMANOS")

        ' The main register allows collections, returns, supplier payments and expenses, with
        ' currency id 1 and a withdrawal reminder at 10,000.00.
        EjNQ(cn, "INSERT INTO cat_cajas (sucursal_id, almacen_id, codigo, descripcion, moneda_id, efectivo_permitido, efectivo_minimo, activo, acepta_cobranza_cxc, acepta_devoluciones, acepta_pago_proveedores, acepta_gastos, usa_bascula, cobra, vende_a_credito, exige_autorizacion_cambio_precio, modo_rapido, recordatorio_retiro_activo, recordatorio_retiro_monto, recordatorio_retiro_restrictivo) VALUES (" & idSucursal & "," & idAlmacen & ",'CAJA1','Caja principal',1,5000.00,0.00,true,true,true,true,true,true,true,true,false,true,true,10000.00,false)")
        ' The remission register is grouped as REMISIONES and does not accept collections or
        ' returns.
        EjNQ(cn, "INSERT INTO cat_cajas (sucursal_id, almacen_id, codigo, descripcion, moneda_id, efectivo_permitido, efectivo_minimo, activo, acepta_cobranza_cxc, acepta_devoluciones, acepta_remisiones, usa_bascula, cobra, vende_a_credito, exige_autorizacion_cambio_precio, grupo) VALUES (" & idSucursal & "," & idAlmacen & ",'CAJAREM','Caja de remisiones (surtimiento mayoreo)',1,20000.00,0.00,true,false,false,true,false,true,true,false,'REMISIONES')")
        ' The branch cash repository is created only if none exists for it, with the lowest
        ' currency id; for branch 3 the code is "CEF-3".
        EjNQ(cn, "INSERT INTO tes_repositorios_financieros (empresa_id, sucursal_id, tipo, codigo, nombre, moneda_id, saldo_actual, activo) SELECT " & idEmpresa & "," & idSucursal & ",'CAJA_EFECTIVO_SUCURSAL', CONCAT('CEF-', " & idSucursal & "), CONCAT('Caja Efectivo ', s.nombre), (SELECT MIN(id) FROM sis_monedas), 0, true FROM sis_sucursales s WHERE s.id=" & idSucursal & " AND NOT EXISTS (SELECT 1 FROM tes_repositorios_financieros r WHERE r.sucursal_id=" & idSucursal & " AND r.tipo='CAJA_EFECTIVO_SUCURSAL')")
        ' The branch is linked to its lowest-id cash repository, whether just created or already
        ' present.
        EjNQ(cn, "UPDATE sis_sucursales s SET repositorio_caja_id = (SELECT r.id FROM tes_repositorios_financieros r WHERE r.sucursal_id = s.id AND r.tipo='CAJA_EFECTIVO_SUCURSAL' ORDER BY r.id LIMIT 1) WHERE s.id=" & idSucursal)

        ' The remission user is a cashier profile with remission and sale permissions added.
        Dim idRemisiones As Integer = InsertarUsuarioYObtenerId(cn, "Remisiones (surtimiento)", "remisiones", "remisiones", idSucursal, "CAJERO")
        EjNQ(cn, "INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_cajero, es_supervisor_caja) VALUES (" & idRemisiones & "," & idSucursal & ",true,false)")
        OtorgarPermiso(cn, idRemisiones, "posDocRemision")
        OtorgarPermiso(cn, idRemisiones, "posVentaContado")
        OtorgarPermiso(cn, idRemisiones, "posVentaCredito")
        OtorgarPermiso(cn, idRemisiones, "posConsultaRemisiones")
        ' The tablet cashier gets only cash and credit sale permissions beyond its profile.
        Dim idCajaTableta As Integer = InsertarUsuarioYObtenerId(cn, "Cajero de tableta", "cajatab", "cajatab", idSucursal, "CAJERO")
        EjNQ(cn, "INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_cajero, es_supervisor_caja) VALUES (" & idCajaTableta & "," & idSucursal & ",true,false)")
        OtorgarPermiso(cn, idCajaTableta, "posVentaContado")
        OtorgarPermiso(cn, idCajaTableta, "posVentaCredito")
    End Sub

    ''' <summary>
    ''' MIN over an empty table returns NULL, which arrives as DBNull and triggers the insert;
    ''' RETURNING id gives the new row's id.
    ''' </summary>
    Private Function ObtenerOCrearId(cn As NpgsqlConnection, sqlSelect As String, sqlInsertSiNoExiste As String) As Integer
        Dim valor As Object
        Using cmd As New NpgsqlCommand(sqlSelect, cn)
            valor = cmd.ExecuteScalar()
        End Using
        If valor Is Nothing OrElse IsDBNull(valor) Then
            Using cmd As New NpgsqlCommand(sqlInsertSiNoExiste & " RETURNING id", cn)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End If
        Return Convert.ToInt32(valor)
    End Function

    ''' <summary>
    ''' INSERT ... SELECT inserts one row per matching form and none when the name is unknown; the
    ''' comparison ignores case through citext.
    ''' </summary>
    Private Sub OtorgarPermiso(cn As NpgsqlConnection, usuarioId As Integer, codigoFormulario As String)
        Using cmd As New NpgsqlCommand("INSERT INTO sis_permisos (usuario_id, formulario_id, puede_abrir) SELECT @u, id, true FROM sis_formularios WHERE nombre_formulario=@f::citext", cn)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            cmd.Parameters.AddWithValue("@f", codigoFormulario)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The password is hashed with PasswordPos.Hashear before storage; an unknown profile code
    ''' leaves perfil_id NULL because the subquery finds no row.
    ''' </summary>
    Private Function InsertarUsuarioYObtenerId(cn As NpgsqlConnection, nombre As String, usuario As String, password As String, sucursalId As Integer, Optional codigoPerfil As String = "CAJERO") As Integer
        Using cmd As New NpgsqlCommand("INSERT INTO sis_usuarios (nombre, usuario, password_hash, activo, sucursal_id, perfil_id, acceso_todas_sucursales) VALUES (@n,@u,@p,true,@s,(SELECT id FROM sis_perfiles WHERE codigo=@perfil::citext LIMIT 1),true) RETURNING id", cn)
            cmd.Parameters.AddWithValue("@n", nombre)
            cmd.Parameters.AddWithValue("@u", usuario)
            cmd.Parameters.AddWithValue("@p", PasswordPos.Hashear(password))
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@perfil", codigoPerfil)
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Re-apunta al sobreviviente toda fila de una tabla hija cuya FK de una sola
    ''' columna apunte a la tabla que se va a depurar, para que el DELETE posterior
    ''' de los demas registros no choque con ella.
    ''' </summary>
    Private Sub ReapuntarAlSobreviviente(cn As Npgsql.NpgsqlConnection, tablaDestino As String, idSobreviviente As Integer)
        ' Only single-column foreign keys whose delete action is no action or restrict are
        ' collected; cascade or set-null keys are left to the DELETE, and self-references are
        ' excluded.
        Dim hijos As New List(Of (tabla As String, columna As String))
        Using cmd = New NpgsqlCommand("SELECT src.relname,
                    (SELECT a.attname FROM pg_attribute a
                      WHERE a.attrelid = c.conrelid AND a.attnum = c.conkey[1])
             FROM pg_constraint c
               JOIN pg_class src ON src.oid = c.conrelid
               JOIN pg_class dst ON dst.oid = c.confrelid
               JOIN pg_namespace n ON n.oid = src.relnamespace
             WHERE c.contype='f' AND n.nspname = current_schema()
               AND dst.relname = @d
               AND src.relname <> @d
               AND array_length(c.conkey,1) = 1
               AND c.confdeltype IN ('a','r')", cn)
            ' The table name is matched within the current schema only.
            cmd.Parameters.AddWithValue("@d", tablaDestino)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' A column name that cannot be resolved is skipped.
                    If Not dr.IsDBNull(1) Then hijos.Add((dr.GetString(0), dr.GetString(1)))
                End While
            End Using
        End Using
        ' Each child table is updated on its own, so one that fails to move does not block the
        ' rest.
        For Each h In hijos
            Try
                ' Moves every non-null reference that is not the survivor: with branches 2 and 5
                ' and survivor 2, rows pointing to 5 are set to 2.
                EjNQ(cn, "UPDATE " & h.tabla & " SET " & h.columna & "=" & idSobreviviente &
                    " WHERE " & h.columna & " IS NOT NULL AND " & h.columna & "<>" & idSobreviviente)
            Catch ex As Exception
                ' no se pudo re-apuntar (p. ej. chocaria con una llave unica); se sigue con las demas
            End Try
        Next
    End Sub


#End Region

End Module
