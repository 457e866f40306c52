' Keeps the sync machinery of a PostgreSQL schema in step with its role: version and delete
' triggers per fact table on a satellite site, a statement-level catalog notifier on an active
' principal, and the per-group "notify at once" switches stored in sync_inmediatos. Asegurar reads
' what pg_trigger already holds and only rebuilds triggers whose arguments differ, with the
' arguments derived from the site's id block and from LeerInmediatos through TablasQueAvisan.
' Binary columns travel apart from normal rows. ArmarPaqueteBinarios builds a bounded packet plus
' the marks it would reach, AplicarBinarios writes it by uid, and AnotarBinariosEnviados records
' the rows applied in sync_binarios and stores the marks. Deletions follow the same three-step
' pattern through ArmarPaqueteBorrados, AplicarBorrados and AnotarBorradosEnviados. The Grupos
' array is the shared catalog of group codes and tables for all of them.
Imports Npgsql

''' <summary>
''' Identificacion de versiones y sincronizacion inmediata por grupos.
'''
''' Cada base de datos lleva los renglones transaccionales con una version asignada
''' al escribir (trigger <c>tr_zz_sync_version</c>). Los <see cref="Grupos"/> nombran
''' las tablas reales de las que se compone cada grupo de sincronizacion.
''' </summary>
Public Module SincronizacionVersiones

    ''' <summary>
    ''' Asegurar compares installed triggers by these names but writes its DROP and CREATE
    ''' statements with the same names as literals, so a rename has to change both places or the
    ''' argument comparison stops finding the installed triggers.
    ''' </summary>
    Public Const TriggerVersion As String = "tr_zz_sync_version"
    Public Const TriggerBorrado As String = "tr_zz_sync_borrado"
    Public Const CanalInmediato As String = "teltarel_sync_inmediato"

    ''' <summary>Marca propia de las columnas binarias de una tabla, para no mover las filas completas.</summary>
    Public Const MarcaBinario As String = "#bin"
    ''' <summary>
    ''' Appended to a table name to form a second upload mark that holds the highest sync_version
    ''' whose binaries were handled, while MarcaBinario holds the highest id reached.
    ''' </summary>
    Public Const MarcaBinarioVersion As String = "#binver"
    ''' <summary>
    ''' Used both as the real table name of the tombstone log and as the key of its upload mark.
    ''' </summary>
    Public Const TablaBorrados As String = "sync_borrados"

    ''' <summary>Tope de caracteres por lote de binarios.</summary>
    Public Const PresupuestoBinarios As Long = 8000000

    ''' <summary>Tope de una fila: arriba de esto se salta y se avisa.</summary>
    Public Const MaxCaracteresFilaBinaria As Long = 24000000

    ''' <summary>
    ''' TablasQueAvisan gives the value True only to tables that no other enabled group lists.
    ''' ven_documentos is also in VENTAS, so it notifies with the TRASPASOS-only flag only while
    ''' VENTAS is off.
    ''' </summary>
    Public Const GrupoTraspasos As String = "TRASPASOS"
    ''' <summary>
    ''' Like the other trigger names, this one is repeated as a literal in the DROP and CREATE
    ''' statements of AsegurarAvisoCatalogo.
    ''' </summary>
    Public Const TriggerAvisoCatalogo As String = "tr_zz_sync_aviso_cat"
    Public Const CanalCatalogo As String = "teltarel_sync_catalogo"

    ''' <summary>Tablas del listado de tablas de siempre que NO lleva el avisador de catalogo.</summary>
    Private ReadOnly SinAvisoCatalogo() As String = {"ven_documentos_folios", "inv_contadores"}

    ''' <summary>
    ''' Grupos con sus tablas reales y si avisan al momento de fabrica.
    ''' </summary>
    Public ReadOnly Grupos As GrupoSyncDTO() = {
        NuevoGrupo(GrupoTraspasos, "Traspasos entre sucursales",
                   "Solicitud, surtido y recepcion de traspasos.", True,
                   "ven_documentos"),
        NuevoGrupo("VENTAS", "Ventas, compras y devoluciones",
                   "Documentos, sus renglones y sus pagos.", False,
                   "ven_documentos", "ven_documentos_detalle",
                   "ven_documentos_detalle_auxiliar", "ven_documentos_pagos",
                   "ven_documentos_global_detalle"),
        NuevoGrupo("CFDI", "Facturas electronicas (CFDI)",
                   "Timbrado y cancelacion de CFDI.", True,
                   "fis_movimientos_cfdi"),
        NuevoGrupo("CAJA", "Caja: turnos, movimientos y cortes",
                   "Aperturas, retiros, arqueos, cortes y cobros con terminal.", False,
                   "ven_caja_sesiones", "ven_caja_sesiones_denominaciones",
                   "ven_caja_movimientos", "ven_caja_arqueos",
                   "ven_caja_arqueos_denominaciones", "ven_caja_correcciones_corte",
                   "ven_documentos_revision", "ven_cobros_terminal"),
        NuevoGrupo("COBRANZA", "Cobros y pagos aplicados",
                   "Aplicacion de cobros a clientes y de pagos a proveedores.", True,
                   "cxc_documentos_aplicaciones", "cxp_documentos_aplicaciones"),
        NuevoGrupo("INVENTARIO", "Movimientos de inventario",
                   "Kardex y existencia por lote o serie.", False,
                   "inv_movimientos_inventario", "inv_existencia_auxiliar"),
        NuevoGrupo("INVENTARIO_FISICO", "Inventario fisico",
                   "Conteos, marbetes y preinventarios.", True,
                   "inv_inventarios_fisicos", "inv_inventarios_fisicos_marbetes",
                   "inv_marbetes_conteos", "inv_preinventarios",
                   "inv_preinventarios_renglones"),
        NuevoGrupo("TESORERIA", "Tesoreria",
                   "Movimientos, arqueos, conciliaciones y polizas.", True,
                   "tes_movimientos_tesoreria", "tes_arqueos",
                   "tes_arqueos_denominaciones", "tes_conciliaciones",
                   "tes_polizas", "tes_polizas_detalle"),
        NuevoGrupo("PRODUCCION", "Produccion",
                   "Ordenes de produccion y sus insumos.", False,
                   "pro_ordenes_produccion", "pro_ordenes_produccion_detalle"),
        NuevoGrupo("MAQUILA", "Maquila",
                   "Ordenes, envios, recepciones y devoluciones de maquila.", True,
                   "maq_ordenes", "maq_envios", "maq_envios_detalle",
                   "maq_recepciones", "maq_recepciones_detalle",
                   "maq_recepciones_productos", "maq_devoluciones",
                   "maq_devoluciones_detalle"),
        NuevoGrupo("LOGISTICA", "Logistica",
                   "Embarques, ordenes de taller y revisiones de vehiculo.", True,
                   "log_embarques", "log_embarques_documentos",
                   "log_embarques_gastos", "log_embarques_ubicaciones",
                   "log_ordenes_taller", "log_ordenes_taller_detalle",
                   "log_ordenes_taller_documentos", "log_checkins_vehiculo",
                   "log_checkins_vehiculo_detalle"),
        NuevoGrupo("CHECADAS", "Checadas (reloj y celular)",
                   "Checadas, fotos, prealtas, biometria y aperturas.", False,
                   "chk_empleados_reloj", "chk_empleado_reloj_vinculo",
                   "chk_checadas", "chk_checadas_adms",
                   "chk_checadas_celular_crudo", "chk_prealtas_moviles",
                   "chk_prealtas_moviles_fotos", "chk_checadas_moviles",
                   "chk_aperturas_diarias", "chk_descargas_bitacora",
                   "chk_biometria", "chk_biometria_muestras"),
        NuevoGrupo("NOMINA", "Nomina",
                   "Prenominas, prestamos, adelantos, vacaciones, permisos y timbres.", True,
                   "nom_empleado_conceptos", "nom_prenominas",
                   "nom_prenomina_detalle", "nom_prenomina_detalle_conceptos",
                   "nom_prenomina_capturas", "nom_prenomina_justificaciones",
                   "nom_prenomina_prestamos_diferidos", "nom_prestamos",
                   "nom_prestamos_movimientos", "nom_adelantos",
                   "nom_adelantos_movimientos", "nom_vacaciones",
                   "nom_permisos_empleados", "nom_fiscal_empleados",
                   "nom_fiscal_sbc_historico", "nom_fiscal_timbres",
                   "nom_fiscal_exencion_consumo"),
        NuevoGrupo("RH", "Recursos humanos",
                   "Salarios, adscripciones, turnos, expediente, creditos, IMSS y vacaciones.", True,
                   "rh_salarios", "rh_adscripciones", "rh_empleado_turnos",
                   "rh_empleado_prestaciones", "rh_empleado_documentos",
                   "rh_autorizaciones", "rh_vacacion_periodos",
                   "rh_vacacion_movimientos", "rh_imss_movimientos",
                   "rh_creditos", "rh_credito_movimientos", "rh_entrevistas",
                   "rh_minutas"),
        NuevoGrupo("ALTAS", "Clientes, proveedores y empleados",
                   "Los que se dan de alta en este sitio.", True,
                   "cat_clientes", "cat_proveedores", "nom_empleados"),
        NuevoGrupo("BITACORA", "Autorizaciones y bitacora",
                   "Quien autorizo que, y la bitacora del sistema.", False,
                   "sis_autorizaciones", "sis_bitacora_sistema")
    }

    ''' <summary>
    ''' Seeds both InmediatoDeFabrica and Inmediato with the factory value, so a group read straight
    ''' from Grupos shows the default and not what is stored in sync_inmediatos; ObtenerInmediatos
    ''' builds copies carrying the stored value.
    ''' </summary>
    Private Function NuevoGrupo(codigo As String, nombre As String, descripcion As String,
                                deFabrica As Boolean, ParamArray tablas() As String) As GrupoSyncDTO
        Return New GrupoSyncDTO With {
            .Codigo = codigo, .Nombre = nombre, .Descripcion = descripcion,
            .InmediatoDeFabrica = deFabrica, .Inmediato = deFabrica,
            .Tablas = tablas.ToList()}
    End Function

    ''' <summary>
    ''' Instala (y corrige) los triggers de version y de borrado en las tablas que
    ''' los necesitan. La construccion es idempotente: rehace lo que ya no coincide
    ''' y agrega lo nuevo; una tabla se incorpora sola el dia en que se le pone la
    ''' columna <c>sync_version</c>, segun el modo en que su grupo avisa.
    ''' </summary>
    Public Sub Asegurar(cn As NpgsqlConnection)
        ' SitioLocal may return Nothing, and every test below checks for that before reading its
        ' fields.
        Dim local = SincronizacionPos.SitioLocal(cn)
        ' All four conditions are required. ObtenerInmediatos and GuardarInmediatos leave out
        ' Activo, so an inactive site with a block is a satellite there, while here it takes the
        ' principal branch and loses its version and delete triggers.
        Dim esSatelite = local IsNot Nothing AndAlso Not local.EsCentral AndAlso local.BloqueId > 0 AndAlso local.Activo
        ' Case-insensitive so table names compare the same way as the group lists and
        ' TablasHechos.
        Dim existentes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ' Estado actual, para deshacer solo lo que este de mas sin rehacer cada vez.
        ' La llave es "tabla|trigger" y el valor son los argumentos originales.
        Using cmd As New NpgsqlCommand(
            "SELECT c.relname || '|' || t.tgname, encode(t.tgargs, 'escape')
               FROM pg_trigger t JOIN pg_class c ON c.oid = t.tgrelid
              WHERE NOT t.tgisinternal AND t.tgname IN (@v, @b)
                AND c.relnamespace = to_regnamespace(current_schema())", cn)
            ' encode(tgargs, 'escape') renders each NUL that ends a trigger argument as the four
            ' characters \000, which is the form IgualArgs rebuilds for comparison.
            cmd.Parameters.AddWithValue("@v", TriggerVersion)
            cmd.Parameters.AddWithValue("@b", TriggerBorrado)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    ' A trigger without arguments gives NULL here and is stored as an empty
                    ' string, which never equals an expected argument list.
                    existentes(r.GetString(0)) = If(r.IsDBNull(1), "", r.GetString(1))
                End While
            End Using
        End Using

        ' The principal, an undeclared install and an inactive site all end here without version
        ' or delete triggers.
        If Not esSatelite Then
            ' Principal (o aun sin declararse): solo se quitan los triggers sobrantes
            ' de cuando este servidor fue un sitio.
            For Each kv In existentes
                Dim p = kv.Key.Split("|"c)
                ' Every version and delete trigger found in the current schema is dropped,
                ' whatever table it sits on.
                Ejecutar(cn, "DROP TRIGGER IF EXISTS " & p(1) & " ON " & Q(p(0)))
            Next
            ' El avisador de catalogo lo tiene solo el principal y solo mientras lo
            ' sea: apagarse implica retirar los triggers para no generar trafico inutil.
            AsegurarAvisoCatalogo(cn, local IsNot Nothing AndAlso local.EsCentral AndAlso local.Activo)
            Exit Sub
        End If

        ' Es sitio: se retira cualquier avisador de catalogo sobrante (por si este
        ' servidor fue principal antes y aqui heredo triggers), se rellenan los
        ' identificadores universales y se reconstruye el juego de triggers por
        ' tabla segun el grupo al que pertenece cada una.
        AsegurarAvisoCatalogo(cn, False)
        SincronizacionPos.RellenarUids(cn)

        ' quote_ident makes the schema part of the sequence name valid SQL even for mixed case;
        ' since this name is the first trigger argument, a schema change alters the arguments and
        ' forces a rebuild.
        Dim esquema As String
        Using cmd As New NpgsqlCommand("SELECT quote_ident(current_schema())", cn)
            esquema = CStr(cmd.ExecuteScalar())
        End Using
        Dim secuencia As String = esquema & ".sync_version_seq"
        Dim bloqueId = local.BloqueId
        ' Desde aqui empieza el bloque de ids del sitio; el siguiente bloque es del siguiente sitio.
        Dim paraEsteSitio As Long = TamanoBloque * bloqueId
        Dim paraCentralNuevo As Long = paraEsteSitio + TamanoBloque

        ' Tablas que avisan al momento segun los grupos encendidos.
        Dim avisa = TablasQueAvisan(cn)

        ' A fact table lacking sync_version, id or uid is skipped silently, so it gains its
        ' triggers on the first call after those columns exist. Each check is its own query, so
        ' there are three per table.
        For Each t In SincronizacionPos.TablasHechos
            If Not TieneColumna(cn, t, "sync_version") OrElse Not TieneColumna(cn, t, "id") _
                    OrElse Not TieneColumna(cn, t, "uid") Then Continue For
            ' Example for ven_documentos: with only TRASPASOS enabled it gets {seq, "1", "T"};
            ' with VENTAS also enabled {seq, "1", ""}; with neither {seq, "0", ""}.
            Dim versionArgs = New String() {secuencia, If(avisa.ContainsKey(t), "1", "0"),
                                            If(avisa.ContainsKey(t) AndAlso avisa(t), "T", "")}
            ' The delete trigger receives the site's block bounds and the same notify flag as
            ' text, quoted later by Lits.
            Dim borradoArgs = New String() {paraEsteSitio.ToString(), paraCentralNuevo.ToString(),
                                            If(avisa.ContainsKey(t), "1", "0")}
            ' Solo se toca la tabla si lo instalado ya no coincide (identidad y
            ' criterio juntos, para que un cambio de grupo repare por si solo).
            If Not IgualArgs(existentes, t, TriggerVersion, versionArgs) Then
                Ejecutar(cn, "DROP TRIGGER IF EXISTS tr_zz_sync_version ON " & Q(t))
                Ejecutar(cn, "CREATE TRIGGER tr_zz_sync_version BEFORE INSERT OR UPDATE ON " & Q(t) &
                        " FOR EACH ROW EXECUTE FUNCTION teltarel_sync_version(" & Lits(versionArgs) & ")")
            End If
            If Not IgualArgs(existentes, t, TriggerBorrado, borradoArgs) Then
                Ejecutar(cn, "DROP TRIGGER IF EXISTS tr_zz_sync_borrado ON " & Q(t))
                Ejecutar(cn, "CREATE TRIGGER tr_zz_sync_borrado AFTER DELETE ON " & Q(t) &
                        " FOR EACH ROW EXECUTE FUNCTION teltarel_sync_borrado(" & Lits(borradoArgs) & ")")
            End If
            ' PostgreSQL cuts identifiers at 63 bytes, so the name is cut the same way to keep the
            ' IF NOT EXISTS check matching the stored index name.
            Dim idx As String = "ix_" & t & "_syncver"
            If idx.Length > 63 Then idx = idx.Substring(0, 63)
            ' A partial index on the non-null versions; once it exists the statement leaves it as
            ' it is, so this runs on every call without rebuilding.
            Ejecutar(cn, "CREATE INDEX IF NOT EXISTS " & idx & " ON " & Q(t) &
                    " (sync_version) WHERE sync_version IS NOT NULL")
        Next

    End Sub

    ''' <summary>Avisador de catalogo: solo como principal activo, y solo si ya hay sitios.</summary>
    Private Sub AsegurarAvisoCatalogo(cn As NpgsqlConnection, esCentral As Boolean)
        ' When the notifier function does not exist, conSitios stays False and every installed
        ' catalog trigger is dropped instead of being created.
        Dim existe As Boolean
        Using cmd As New NpgsqlCommand("SELECT to_regprocedure('teltarel_aviso_catalogo()') IS NOT NULL", cn)
            existe = Convert.ToBoolean(cmd.ExecuteScalar())
        End Using
        ' Creation needs both an active principal and at least one remote site in sync_sitios;
        ' with no remote sites there is nobody to notify.
        Dim conSitios As Boolean = False
        If esCentral AndAlso existe Then
            Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM sync_sitios WHERE NOT es_local)", cn)
                conSitios = Convert.ToBoolean(cmd.ExecuteScalar())
            End Using
        End If

        ' Estado real: lo instalado a mano o por una version vieja tambien cuenta.
        Dim instalados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Read from pg_trigger rather than trusting the catalog list, so triggers on tables
        ' outside TablasDeCatalogo are also dropped when conSitios is False.
        Using cmd As New NpgsqlCommand("SELECT c.relname FROM pg_trigger t JOIN pg_class c ON c.oid = t.tgrelid
              WHERE NOT t.tgisinternal AND t.tgname = @n AND c.relnamespace = to_regnamespace(current_schema())", cn)
            cmd.Parameters.AddWithValue("@n", TriggerAvisoCatalogo)
            Using r = cmd.ExecuteReader()
                While r.Read() : instalados.Add(r.GetString(0)) : End While
            End Using
        End Using

        If Not conSitios Then
            For Each t In instalados
                Ejecutar(cn, "DROP TRIGGER IF EXISTS tr_zz_sync_aviso_cat ON " & Q(t))
            Next
        Else
            ' Only adds what is missing. Tables in SinAvisoCatalogo and tables already carrying
            ' the trigger are skipped, and a trigger that is already installed is left untouched,
            ' even on an excluded table.
            For Each t In SincronizacionPos.TablasDeCatalogo()
                If SinAvisoCatalogo.Contains(t, StringComparer.OrdinalIgnoreCase) OrElse instalados.Contains(t) Then Continue For
                ' to_regclass returns NULL for a table that does not exist, so missing catalog
                ' tables are skipped instead of failing the CREATE. The name is passed quoted so
                ' it resolves with its exact case.
                Using cmd As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL AND NOT EXISTS
                   (SELECT 1 FROM pg_trigger WHERE tgrelid = to_regclass(@t) AND tgname = @n AND NOT tgisinternal)", cn)
                    cmd.Parameters.AddWithValue("@t", Q(t))
                    cmd.Parameters.AddWithValue("@n", TriggerAvisoCatalogo)
                    If Not Convert.ToBoolean(cmd.ExecuteScalar()) Then Continue For
                End Using
                ' FOR EACH STATEMENT fires once per INSERT, UPDATE or DELETE statement, however
                ' many rows it touches.
                Ejecutar(cn, "CREATE TRIGGER tr_zz_sync_aviso_cat AFTER INSERT OR UPDATE OR DELETE ON " & Q(t) &
                        " FOR EACH STATEMENT EXECUTE FUNCTION teltarel_aviso_catalogo()")
            Next
        End If
    End Sub

    ''' <summary>True si el trigger ya esta instalado en la tabla con esos argumentos.</summary>
    Private Function IgualArgs(instalados As Dictionary(Of String, String), tabla As String,
                               [trigger] As String, args() As String) As Boolean
        ' A table/trigger pair that is not installed counts as different, so it gets created.
        Dim previo As String = Nothing
        If Not instalados.TryGetValue(tabla & "|" & [trigger], previo) Then Return False
        ' Example: {"s.sync_version_seq", "1", "T"} becomes s.sync_version_seq\0001\000T\000, with
        ' \000 as four literal characters, the same text the escape encoding of tgargs yields.
        Dim esperado As String = String.Join("", args.Select(Function(a) a & "\000"))
        Return String.Equals(previo, esperado, StringComparison.Ordinal)
    End Function

    ''' <summary>Tablas que avisan al momento; en True las que solo pide el grupo TRASPASOS.</summary>
    Private Function TablasQueAvisan(cn As NpgsqlConnection) As Dictionary(Of String, Boolean)
        ' Tables of disabled groups are absent, and Asegurar reads absence as "does not notify"
        ' (flag "0").
        Dim resultado As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Dim inmediatos = LeerInmediatos(cn)
        For Each g In Grupos
            ' Indexing cannot fail, because LeerInmediatos seeds every code of Grupos before
            ' reading the table.
            If Not inmediatos(g.Codigo) Then Continue For
            For Each t In g.Tablas
                ' A TRASPASOS table only becomes True if no enabled group has already put it in
                ' the map, and a later enabled group overwrites it with False. Either way the
                ' result does not depend on the order of Grupos.
                If g.Codigo = GrupoTraspasos Then
                    If Not resultado.ContainsKey(t) Then resultado(t) = True
                Else
                    resultado(t) = False
                End If
            Next
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Each value goes inside single quotes with inner quotes doubled, for example O'Neil becomes
    ''' 'O''Neil', joined with ", " to form a trigger argument list.
    ''' </summary>
    Private Function Lits(args() As String) As String
        Return String.Join(", ", args.Select(Function(a) "'" & a.Replace("'", "''") & "'"))
    End Function

    ''' <summary>
    ''' Removes any double quote inside the name and wraps it in double quotes, so the name keeps
    ''' its exact case and must match the stored table name exactly.
    ''' </summary>
    Private Function Q(identificador As String) As String
        Return """" & identificador.Replace(ChrW(34), "") & """"
    End Function

    Private Sub Ejecutar(cn As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, cn)
            ' Ten minutes, because a CREATE INDEX on a large table can run well beyond the default
            ' command timeout.
            cmd.CommandTimeout = 600
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function TieneColumna(cn As NpgsqlConnection, tabla As String, columna As String) As Boolean
        Using cmd As New NpgsqlCommand("SELECT 1 FROM information_schema.columns WHERE table_schema = current_schema() AND table_name=@t AND column_name=@c", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            ' ExecuteScalar returns Nothing when the query yields no row, which means the column
            ' is absent.
            Return cmd.ExecuteScalar() IsNot Nothing
        End Using
    End Function

    ''' <summary>Cuantos triggers de version hay instalados ahora (para el diagnostico).</summary>
    Public Function TriggersInstalados(cn As NpgsqlConnection) As Integer
        ' Counts only version triggers in the current schema; delete and catalog triggers are not
        ' included.
        Using cmd As New NpgsqlCommand("SELECT count(*) FROM pg_trigger t JOIN pg_class c ON c.oid = t.tgrelid
              WHERE NOT t.tgisinternal AND t.tgname = @v AND c.relnamespace = to_regnamespace(current_schema())", cn)
            cmd.Parameters.AddWithValue("@v", TriggerVersion)
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Indica de cada grupo si en este sitio avisa solo. Lo que no se ha respondido
    ''' se queda en su valor de fabrica, y traer la configuracion nunca debe tumbar
    ''' al programa: ante la duda, el valor de fabrica.
    ''' </summary>
    Public Function LeerInmediatos(cn As NpgsqlConnection) As Dictionary(Of String, Boolean)
        ' Factory values come first, so any group missing from sync_inmediatos, or every group if
        ' the read fails, keeps its default.
        Dim resultado As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        For Each g In Grupos
            resultado(g.Codigo) = g.InmediatoDeFabrica
        Next
        ' Any error, such as a missing table, is swallowed. Values already read before the error
        ' stay, and the rest keep their defaults.
        Try
            Using cmd As New NpgsqlCommand("SELECT grupo, inmediato FROM sync_inmediatos", cn)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' Rows whose group code is not in Grupos are ignored; codes match
                        ' case-insensitively.
                        If resultado.ContainsKey(r.GetString(0)) Then resultado(r.GetString(0)) = r.GetBoolean(1)
                    End While
                End Using
            End Using
        Catch
        End Try
        Return resultado
    End Function

    ''' <summary>Lo que se muestra en la ventana de administracion, con lo efectivo.</summary>
    Public Function ObtenerInmediatos() As InmediatosSyncDTO
        Dim respuesta As New InmediatosSyncDTO()

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim local = SincronizacionPos.SitioLocal(cn)
            respuesta.EsCentral = (local IsNot Nothing AndAlso local.EsCentral)
            ' This test omits Activo, unlike Asegurar, so an inactive site with a block is still
            ' shown as a satellite and not editable.
            respuesta.EsSatelite = (local IsNot Nothing AndAlso Not local.EsCentral AndAlso local.BloqueId > 0)
            ' El sitio editable es el principal; en un satelite los renglones
            ' llegan bloqueados y dicen por que.
            respuesta.Editable = Not respuesta.EsSatelite
            If respuesta.EsSatelite Then
                respuesta.Motivo = "Este servidor es un sitio: lo que sube al momento y el intervalo los define el principal y bajan solos."
                ' A non-positive interval on the local site is shown as 120 seconds.
                respuesta.IntervaloSegundos = If(local.IntervaloSegundos > 0, local.IntervaloSegundos, 120)
            Else
                ' MODE picks the most frequent interval among remote sites, for example 60, 60 and
                ' 300 give 60. With no remote sites, COUNT is 0 and COALESCE supplies 120.
                Using cmd As New NpgsqlCommand("SELECT COUNT(*), COALESCE(MODE() WITHIN GROUP (ORDER BY intervalo_segundos), 120)
                       FROM sync_sitios WHERE NOT es_local", cn)
                    Using r = cmd.ExecuteReader()
                        If r.Read() Then
                            ' COUNT returns bigint in PostgreSQL, so it is read as Int64 and
                            ' narrowed.
                            respuesta.Sitios = CInt(r.GetInt64(0))
                            respuesta.IntervaloSegundos = Convert.ToInt32(r.GetValue(1))
                        End If
                    End Using
                End Using
                If Not respuesta.EsCentral Then respuesta.Motivo = "Esta instalacion todavia no esta declarada como principal: lo que se guarde aqui rige cuando lo sea."
            End If

            ' Effective values come from LeerInmediatos, so the window shows what the triggers are
            ' built from, next to the factory default of each group.
            Dim efectivos = LeerInmediatos(cn)
            For Each g In Grupos
                ' New DTOs and a copied table list keep the shared Grupos array unchanged if the
                ' caller edits the response.
                respuesta.Grupos.Add(New GrupoSyncDTO With {
                    .Codigo = g.Codigo, .Nombre = g.Nombre, .Descripcion = g.Descripcion,
                    .Tablas = g.Tablas.ToList(), .InmediatoDeFabrica = g.InmediatoDeFabrica,
                    .Inmediato = efectivos(g.Codigo)})
            Next
        End Using

        Return respuesta
    End Function

    ''' <summary>Guarda los grupos marcados y el intervalo; regresa el mensaje de lo que quedo.</summary>
    Public Function GuardarInmediatos(req As GuardarInmediatosRequestDTO, ByRef mensaje As String) As Boolean
        If req Is Nothing Then mensaje = "Falta lo que se va a guardar." : Return False
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim local = SincronizacionPos.SitioLocal(cn)
            ' Same satellite test as ObtenerInmediatos, without Activo.
            If local IsNot Nothing AndAlso Not local.EsCentral AndAlso local.BloqueId > 0 Then
                mensaje = "Este servidor es un sitio: se configura en el principal y baja solo."
                Return False
            End If
            Using tr = cn.BeginTransaction()
                If req.Grupos IsNot Nothing Then
                    For Each kv In req.Grupos
                        ' An unknown code returns before Commit, so the upserts already run in
                        ' this transaction are discarded when the transaction is disposed, and
                        ' nothing of the request is saved.
                        If Not Grupos.Any(Function(g) g.Codigo.Equals(kv.Key, StringComparison.OrdinalIgnoreCase)) Then
                            mensaje = "No existe el grupo " & kv.Key & "." : Return False
                        End If
                        Using cmd As New NpgsqlCommand("INSERT INTO sync_inmediatos (grupo, inmediato, updated_at) VALUES (@g, @i, CURRENT_TIMESTAMP)
                             ON CONFLICT (grupo) DO UPDATE SET inmediato = EXCLUDED.inmediato, updated_at = CURRENT_TIMESTAMP", cn, tr)
                            ' Stored in upper case to match the codes of Grupos; LeerInmediatos
                            ' compares case-insensitively in any case.
                            cmd.Parameters.AddWithValue("@g", kv.Key.ToUpperInvariant())
                            cmd.Parameters.AddWithValue("@i", kv.Value)
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                End If
                ' A missing, zero or negative interval leaves the sites as they are. Any other
                ' value is clamped: 10 becomes 30 and 100000 becomes 86400.
                If req.IntervaloSegundos.HasValue AndAlso req.IntervaloSegundos.Value > 0 Then
                    Dim seg As Integer = Math.Max(30, Math.Min(86400, req.IntervaloSegundos.Value))
                    ' One interval is written to every remote site at once; there is no per-site
                    ' value here.
                    Using cmd As New NpgsqlCommand("UPDATE sync_sitios SET intervalo_segundos = @s WHERE NOT es_local", cn, tr)
                        cmd.Parameters.AddWithValue("@s", seg)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                tr.Commit()
            End Using
        End Using
        mensaje = "Guardado. Los sitios lo reciben en su siguiente ciclo."
        Return True
    End Function

    ' ========================= Binarios por lote y borrados ==============

    Private Function ColumnasBinarias(cn As NpgsqlConnection, tabla As String) As List(Of String)
        ' Lists the bytea columns of the table in the current schema, in column order; that order
        ' decides how @b0, @b1 and so on line up in AplicarBinarios.
        Dim lista As New List(Of String)
        Using cmd As New NpgsqlCommand("SELECT column_name FROM information_schema.columns
              WHERE table_schema = current_schema() AND table_name = @t AND udt_name = 'bytea' ORDER BY ordinal_position", cn)
            cmd.Parameters.AddWithValue("@t", tabla)
            Using r = cmd.ExecuteReader()
                While r.Read() : lista.Add(r.GetString(0)) : End While
            End Using
        End Using
        Return lista
    End Function

    Public Function ArmarPaqueteBinarios(local As SitioSyncDTO, centralId As Integer,
                                         ByRef marcas As Dictionary(Of String, Long),
                                         ByRef demasiadoGrandes As List(Of String)) As PaqueteSyncDTO
        ' Callers get an empty packet with empty marks when the site has no block, and the marks
        ' dictionary then records no progress.
        Dim paquete As New PaqueteSyncDTO With {.SitioCodigo = local.Codigo}
        marcas = New Dictionary(Of String, Long)
        demasiadoGrandes = New List(Of String)
        If local.BloqueId <= 0 Then Return paquete

        ' Only ids inside the site's own block, from BloqueId * TamanoBloque up to the next block
        ' minus one, are ever read here.
        Dim inicio As Long = TamanoBloque * local.BloqueId
        Dim fin As Long = inicio + TamanoBloque
        Dim presupuesto As Long = PresupuestoBinarios

        ' Una sola toma cubre todas las tablas: todas se leen en el mismo instante.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' RepeatableRead gives every table the same snapshot, so rows and versions read for
            ' one table stay consistent with the others within one packet.
            Using tr = cn.BeginTransaction(Data.IsolationLevel.RepeatableRead)
                For Each t In SincronizacionPos.TablasHechos
                    ' When the budget runs out, later tables are left out and get no new marks in
                    ' this round.
                    If presupuesto <= 0 Then Exit For
                    Dim cols = ColumnasBinarias(cn, t)
                    If cols.Count = 0 OrElse Not TieneColumna(cn, t, "sync_version") Then Continue For

                    ' Binaries are only sent for ids up to the normal upload mark of the table, so
                    ' a binary never travels before the row it belongs to.
                    Dim marcaId As Long = SincronizacionPos.ObtenerMarca(cn, centralId, t, "SUBE")
                    ' Sin marca de subida dentro del bloque del sitio todavia no hay
                    ' binarios que entregar.
                    If marcaId < inicio Then Continue For
                    Dim marcaBinId As Long = SincronizacionPos.ObtenerMarca(cn, centralId, t & MarcaBinario, "SUBE")
                    Dim marcaBinVer As Long = SincronizacionPos.ObtenerMarca(cn, centralId, t & MarcaBinarioVersion, "SUBE")

                    ' Margen de 500 ids hacia atras sobre la marca de binarios.
                    Dim baseFalsa As Long = Math.Max(inicio - 1, marcaBinId - SincronizacionPos.VentanaReenvio)
                    Dim tablaQ As String = "'" & t & "'"
                    ' For columns foto and firma this gives ("foto" IS NOT NULL OR "firma" IS NOT
                    ' NULL); rows with all binaries empty are not new work.
                    Dim condicionHay As String = "(" & String.Join(" OR ", cols.Select(Function(c) Q(c) & " IS NOT NULL")) & ")"
                    ' Ya se entrego tal cual: binario y version.
                    Dim yaEntregada As String = "NOT EXISTS (SELECT 1 FROM sync_binarios b WHERE b.tabla = " & tablaQ &
                                                " AND b.fila_id = " & Q(t) & ".id AND b.sync_version IS NOT DISTINCT FROM " & Q(t) & ".sync_version)"
                    ' Ya se entrego alguna vez (por si ahora quedo vacio).
                    Dim tieneGemelo As String = "EXISTS (SELECT 1 FROM sync_binarios b WHERE b.tabla = " & tablaQ &
                                                " AND b.fila_id = " & Q(t) & ".id)"

                    ' Lo nuevo desde la marca, y despues lo anterior que cambio de version.
                    Dim crudas = SincronizacionPos.LeerTabla(cn, tr, t,
                        "id > " & baseFalsa & " AND id <= " & Math.Min(marcaId, fin - 1) & " AND " & condicionHay &
                        " AND " & yaEntregada,
                        200, SincronizacionPos.ColumnasLectura.SoloBinarios, "id", presupuesto)
                    ' Budget is taken off by the characters actually read, so a few large photos
                    ' can use up most of the 8,000,000.
                    presupuesto -= Largo(crudas)

                    Dim cambiadas As TablaSyncDTO = Nothing
                    ' Rows at or below the base are only looked at for version changes, above the
                    ' version mark minus its own rewind window, and ordered by sync_version so a
                    ' cut-off leaves a clean version boundary.
                    If presupuesto > 0 Then
                        Dim binVerBase As Long = Math.Max(0, marcaBinVer - SincronizacionPos.VentanaReenvioVersion)
                        cambiadas = SincronizacionPos.LeerTabla(cn, tr, t,
                            "id >= " & inicio & " AND id <= " & baseFalsa &
                            " AND sync_version > " & binVerBase & " AND (" & condicionHay & " OR " & tieneGemelo & ")" &
                            " AND " & yaEntregada,
                            200, SincronizacionPos.ColumnasLectura.SoloBinarios, "sync_version", presupuesto)
                        presupuesto -= Largo(cambiadas)
                    End If

                    ' Rows of both reads are packed under crudas' column list, so this one index
                    ' is used for both.
                    Dim idxVer As Integer = crudas.Columnas.IndexOf("sync_version")
                    ' Truncadas: la marca se queda en la ultima fila leida. En limpio:
                    ' hasta el tope del bloque o el avance maximo, para que la proxima
                    ' arranque en su punto exacto.
                    Dim binTrunc As Boolean = crudas.Truncada OrElse crudas.Filas.Count >= 200
                    ' When the second read did not run because the budget was spent, verTrunc is
                    ' True but the version mark is not written, so it stays where it was.
                    Dim verTrunc As Boolean = cambiadas Is Nothing OrElse cambiadas.Truncada OrElse cambiadas.Filas.Count >= 200
                    marcas(t & MarcaBinario) = If(binTrunc, crudas.UltimoId, Math.Min(marcaId, fin - 1))
                    Dim maxVerCrudas As Long = SincronizacionPos.MayorLargo(crudas, idxVer)
                    Dim maxVerCambiadas As Long = If(cambiadas Is Nothing, 0, SincronizacionPos.MayorLargo(cambiadas, idxVer))
                    If cambiadas IsNot Nothing Then
                        ' A truncated read stops at the highest version seen in it; a complete one
                        ' takes the highest of the old mark and both reads.
                        marcas(t & MarcaBinarioVersion) = If(verTrunc, maxVerCambiadas,
                            Math.Max(marcaBinVer, Math.Max(maxVerCrudas, maxVerCambiadas)))
                    End If

                    Dim lote As New TablaSyncDTO With {.Tabla = t, .Columnas = crudas.Columnas, .Tipos = crudas.Tipos}
                    ' Marks were computed before this filter, so a row skipped here as too large
                    ' is still passed over by the marks and is only reported.
                    For Each fila In crudas.Filas.Concat(If(cambiadas Is Nothing, New List(Of String()), cambiadas.Filas))
                        Dim pesoFila = fila.Sum(Function(x) If(x Is Nothing, CLng(0), x.Length))
                        If pesoFila > MaxCaracteresFilaBinaria Then
                            ' Size in MB assumes hex text, two characters per byte: 30,000,000
                            ' characters become 15,000,000 bytes, and integer division by
                            ' 1,048,576 reports 14 MB.
                            demasiadoGrandes.Add(t & " id " & fila(crudas.Columnas.IndexOf("id")) & " (" & (pesoFila \ 2 \ 1048576) & " MB)")
                            Continue For
                        End If
                        lote.Filas.Add(fila)
                    Next
                    ' Tables that end with no usable rows add nothing to the packet.
                    If lote.Filas.Count > 0 Then
                        paquete.Tablas.Add(lote)
                        paquete.TotalFilas += lote.Filas.Count
                    End If
                Next
                ' Nothing is written in this transaction; the commit only ends the snapshot.
                tr.Commit()
            End Using
        End Using
        Return paquete
    End Function

    ''' <summary>
    ''' Sums the string lengths of every value and skips nulls; it is the same measure the budget
    ''' uses.
    ''' </summary>
    Private Function Largo(t As TablaSyncDTO) As Long
        Dim total As Long = 0
        For Each fila In t.Filas
            For Each v In fila
                If v IsNot Nothing Then total += v.Length
            Next
        Next
        Return total
    End Function

    Public Function AplicarBinarios(paquete As PaqueteSyncDTO) As ResultadoSyncDTO
        Dim resultado As New ResultadoSyncDTO()
        If paquete Is Nothing OrElse paquete.Tablas Is Nothing Then Return resultado
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tr = cn.BeginTransaction()
                SincronizacionPos.MarcarAterrizaje(cn, tr)
                For Each t In paquete.Tablas
                    ' Tables outside TablasHechos and empty lots are skipped without counting as
                    ' applied or omitted.
                    If Not SincronizacionPos.TablasHechos.Contains(t.Tabla, StringComparer.OrdinalIgnoreCase) OrElse t.Filas.Count = 0 Then Continue For
                    ' The receiver's own bytea columns decide what is written, so a column the
                    ' sender has and the receiver lacks is ignored.
                    Dim colsBin = ColumnasBinarias(cn, t.Tabla)
                    Dim idxUid As Integer = t.Columnas.IndexOf("uid")
                    Dim idxVer As Integer = t.Columnas.IndexOf("sync_version")
                    Dim idxId As Integer = t.Columnas.IndexOf("id")
                    ' Without a uid column the rows cannot be matched, so the whole lot is
                    ' ignored.
                    If idxUid < 0 Then Continue For
                    ' Solo las columnas binarias que trae el lote, con su posicion.
                    Dim binariosCola = t.Columnas.Select(Function(c, i) (c, i)).
                                           Where(Function(x) colsBin.Contains(x.Item1, StringComparer.OrdinalIgnoreCase)).ToList()
                    If binariosCola.Count = 0 Then Continue For

                    ' Each column becomes, for example, "foto" = decode(@b0, 'hex'); a NULL
                    ' parameter decodes to NULL and clears the column.
                    Dim sets = String.Join(",", binariosCola.Select(Function(x, k) Q(x.Item1) & " = decode(@b" & k & ", 'hex')"))
                    ' Por uid, sin pisar una version local mas nueva.
                    Dim sql As String = "UPDATE " & Q(t.Tabla) & " SET " & sets &
                                        " WHERE uid = @u::uuid AND COALESCE(sync_version, -1) <= COALESCE(@v::bigint, -1)"
                    ' Ids de las filas que si se actualizaron.
                    Dim aplicadas As New List(Of Long)
                    Using cmd As New NpgsqlCommand(sql, cn, tr)
                        For i = 0 To binariosCola.Count - 1
                            ' Parameters are declared once as text and only their values change
                            ' per row; the SQL casts @u to uuid and @v to bigint.
                            cmd.Parameters.Add("@b" & i, NpgsqlTypes.NpgsqlDbType.Text)
                        Next
                        cmd.Parameters.Add("@u", NpgsqlTypes.NpgsqlDbType.Text)
                        cmd.Parameters.Add("@v", NpgsqlTypes.NpgsqlDbType.Text)
                        cmd.CommandTimeout = 300
                        For Each f In t.Filas
                            For i = 0 To binariosCola.Count - 1
                                Dim bin As String = f(binariosCola(i).Item2)
                                cmd.Parameters("@b" & i).Value = If(bin Is Nothing, DBNull.Value, CObj(bin))
                            Next
                            cmd.Parameters("@u").Value = If(f(idxUid) Is Nothing, DBNull.Value, CObj(f(idxUid)))
                            cmd.Parameters("@v").Value = If(idxVer >= 0 AndAlso f(idxVer) IsNot Nothing, CObj(f(idxVer)), DBNull.Value)
                            ' Zero affected rows, whether from a newer local version or a uid not
                            ' present here, counts as omitted.
                            If cmd.ExecuteNonQuery() > 0 Then
                                resultado.Aplicados += 1
                                Dim idPadre As Long
                                ' The id recorded is the sender's id taken from the row, which is
                                ' what AnotarBinariosEnviados matches against the packet.
                                If idxId >= 0 AndAlso Long.TryParse(f(idxId), idPadre) Then aplicadas.Add(idPadre)
                            Else
                                resultado.Omitidos += 1
                            End If
                        Next
                    End Using
                    ' Stored even when empty, so every table in the packet gets an entry for
                    ' AnotarBinariosEnviados.
                    resultado.FilasAplicadas(t.Tabla) = aplicadas
                Next
                ' All tables share one transaction, so an error in any row leaves nothing of the
                ' packet applied.
                tr.Commit()
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' El central anota por fila los binarios que ya quedaron aplicados, con su
    ''' version, y asienta las marcas calculadas.
    ''' </summary>
    Public Sub AnotarBinariosEnviados(centralId As Integer, paquete As PaqueteSyncDTO, res As ResultadoSyncDTO,
                                      marcas As Dictionary(Of String, Long), demasiadoGrandes As List(Of String))
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            For Each t In paquete.Tablas
                Dim idsAplicados As List(Of Long) = Nothing
                ' With no result, or no entry for a table, nothing is recorded for it, but the
                ' marks further down are still stored.
                If res IsNot Nothing AndAlso res.FilasAplicadas.TryGetValue(t.Tabla, idsAplicados) Then
                    Dim idxId As Integer = t.Columnas.IndexOf("id")
                    Dim idxVer As Integer = t.Columnas.IndexOf("sync_version")
                    Dim hechos As New HashSet(Of Long)(idsAplicados)
                    For Each f In t.Filas
                        Dim idPadre As Long
                        ' Only rows whose id AplicarBinarios reported as updated are recorded, so
                        ' omitted rows stay eligible for the next packet.
                        If Long.TryParse(f(idxId), idPadre) AndAlso hechos.Contains(idPadre) Then
                            ' Con la version del momento: si despues la foto
                            ' cambia, este mismo registro queda anticuado y se
                            ' vuelve a enviar.
                            Using cmd As New NpgsqlCommand("INSERT INTO sync_binarios (tabla, fila_id, sync_version, enviado_en) VALUES (@t, @i, @v::bigint, CURRENT_TIMESTAMP)
                         ON CONFLICT (tabla, fila_id) DO UPDATE SET sync_version = EXCLUDED.sync_version, enviado_en = CURRENT_TIMESTAMP", cn)
                                cmd.Parameters.AddWithValue("@t", t.Tabla)
                                cmd.Parameters.AddWithValue("@i", idPadre)
                                ' A missing or NULL version is stored as NULL, which still counts
                                ' as equal to a NULL row version in ArmarPaqueteBinarios.
                                cmd.Parameters.AddWithValue("@v", If(idxVer >= 0 AndAlso f(idxVer) IsNot Nothing, CObj(f(idxVer)), DBNull.Value))
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    Next
                End If
            Next
            ' El tope calculado se asienta tal cual, incluso si todo quedo fuera
            ' por viejo o por gigante.
            For Each kv In marcas
                ' Marks go in as returned by ArmarPaqueteBinarios, one per table and suffix, all
                ' in the SUBE direction.
                SincronizacionPos.GuardarMarca(cn, centralId, kv.Key, "SUBE", kv.Value, 0)
            Next
        End Using
    End Sub

    Public Function ArmarPaqueteBorrados(local As SitioSyncDTO, centralId As Integer, maxFilas As Integer) As PaqueteSyncDTO
        Dim paquete As New PaqueteSyncDTO With {.SitioCodigo = local.Codigo}
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The mark is the highest tombstone id confirmed as delivered.
            Dim marcaId As Long = SincronizacionPos.ObtenerMarca(cn, centralId, TablaBorrados, "SUBE")
            ' Margen de 500 ids hacia atras sobre la marca.
            Dim baseFalsa As Long = Math.Max(0, marcaId - SincronizacionPos.VentanaReenvio)
            ' Only ids above the mark decide whether there is work, so the rewound window alone
            ' never produces a packet.
            Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM sync_borrados WHERE id > @m)", cn)
                cmd.Parameters.AddWithValue("@m", marcaId)
                If Not CBool(cmd.ExecuteScalar()) Then Return paquete
            End Using
            ' Reads from the rewound base, so up to the window size of already-sent tombstones go
            ' again; this relies on deleting by uid having no effect a second time.
            Dim t = SincronizacionPos.LeerTabla(cn, Nothing, TablaBorrados,
                "id > " & baseFalsa, maxFilas, SincronizacionPos.ColumnasLectura.Todas, "id", 0)
            If t.Filas.Count > 0 Then
                ' A read that fills maxFilas is flagged as truncated; with maxFilas 0 it is never
                ' flagged.
                t.Truncada = (maxFilas > 0 AndAlso t.Filas.Count >= maxFilas)
                paquete.Tablas.Add(t)
                paquete.TotalFilas = t.Filas.Count
            End If
        End Using
        Return paquete
    End Function

    ''' <summary>
    ''' Aplica los borrados en el orden inverso de las tablas y nunca deja que una
    ''' referencia ajena tumbe el lote completo: cada uno va dentro de su savepoint y,
    ''' si algo lo impide, queda anotado para avisarle al usuario. Regresa tambien los
    ''' documentos a los que pertenecian los renglones borrados.
    ''' </summary>
    Public Function AplicarBorrados(sitioId As Integer, paquete As PaqueteSyncDTO) As ResultadoSyncDTO
        Dim resultado As New ResultadoSyncDTO()
        If paquete Is Nothing OrElse paquete.Tablas Is Nothing Then Return resultado

        ' Only the tombstone table of the packet is used; any other table in it is ignored.
        Dim t As TablaSyncDTO = paquete.Tablas.FirstOrDefault(Function(x) x.Tabla = TablaBorrados)
        If t Is Nothing OrElse t.Filas.Count = 0 Then Return resultado
        Dim idxTabla As Integer = t.Columnas.IndexOf("tabla")
        Dim idxUid As Integer = t.Columnas.IndexOf("uid")
        Dim idxId As Integer = t.Columnas.IndexOf("id")
        If idxTabla < 0 OrElse idxUid < 0 Then Return resultado
        ' Orden inverso al de las tablas de hechos.
        Dim orden As List(Of String) = SincronizacionPos.TablasHechos.ToList()
        ' Tombstones for tables outside TablasHechos are dropped. The rest are sorted by
        ' descending position in that list, so tables listed later are deleted before tables
        ' listed earlier, and ties keep their packet order.
        Dim dominios = t.Filas.Where(Function(f) orden.Contains(f(idxTabla), StringComparer.OrdinalIgnoreCase)).
                               OrderByDescending(Function(f) orden.FindIndex(Function(x) x.Equals(f(idxTabla), StringComparison.OrdinalIgnoreCase))).ToList()
        Dim documentos As New List(Of Long)
        Dim fallos As New List(Of String)

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tr = cn.BeginTransaction()
                SincronizacionPos.MarcarAterrizaje(cn, tr)
                ' Las llaves foraneas se revisan en cada borrado, para que el
                ' savepoint atrape el fallo.
                Using cmd As New NpgsqlCommand("SET CONSTRAINTS ALL IMMEDIATE", cn, tr)
                    cmd.ExecuteNonQuery()
                End Using
                For Each f In dominios
                    ' One savepoint name is reused; each round either releases it or rolls back to
                    ' it before the next one starts.
                    Using cmd As New NpgsqlCommand("SAVEPOINT lapida", cn, tr)
                        cmd.ExecuteNonQuery()
                    End Using
                    Try
                        ' RETURNING the deleted row as JSON lets the same code read the parent
                        ' document columns of any table. A uid that is not present deletes nothing
                        ' and counts as neither applied nor omitted.
                        Using cmd As New NpgsqlCommand("DELETE FROM " & Q(f(idxTabla)) & " WHERE uid = @u::uuid RETURNING to_jsonb(" & Q(f(idxTabla)) & ")::text", cn, tr)
                            cmd.Parameters.AddWithValue("@u", f(idxUid))
                            Using r = cmd.ExecuteReader()
                                While r.Read()
                                    resultado.Aplicados += 1
                                    Dim doc = Text.Json.JsonDocument.Parse(r.GetString(0))
                                    ' Only these three keys are looked at, and only numeric values
                                    ' count; a JSON null or a missing key is skipped.
                                    For Each toque In {"documento_id", "documento_cargo_id", "documento_pago_id"}
                                        Dim v As Text.Json.JsonElement
                                        If doc.RootElement.TryGetProperty(toque, v) AndAlso v.ValueKind = Text.Json.JsonValueKind.Number Then
                                            documentos.Add(v.GetInt64())
                                        End If
                                    Next
                                End While
                            End Using
                        End Using
                        Using cmd As New NpgsqlCommand("RELEASE SAVEPOINT lapida", cn, tr)
                            cmd.ExecuteNonQuery()
                        End Using
                    Catch ex As PostgresException
                        ' PostgreSQL refuses further statements in a transaction after an error
                        ' until it is rolled back to the savepoint, so this keeps the remaining
                        ' deletes possible.
                        Using cmd As New NpgsqlCommand("ROLLBACK TO SAVEPOINT lapida", cn, tr)
                            cmd.ExecuteNonQuery()
                        End Using
                        resultado.Omitidos += 1
                        fallos.Add(f(idxTabla) & " " & f(idxUid) & ": " & ex.MessageText)
                    End Try
                Next
                tr.Commit()
            End Using
        End Using
        ' The mark is the last id of the packet, whether or not some tombstones failed, so failed
        ' ones are only reported and are not retried.
        If t.UltimoId > 0 Then resultado.Marcas(TablaBorrados) = t.UltimoId

        ' Several deleted rows of one document give a single entry.
        resultado.DocumentosAplicados = documentos.Distinct().ToList()
        If fallos.Count > 0 Then
            ' Counts every failure but lists only the first five, to keep the message short.
            resultado.Mensaje = fallos.Count & " borrado(s) del sitio no se pudieron aplicar aqui porque algo del principal los referencia: " &
                                String.Join("; ", fallos.Take(5))
            ' A failure to write the log is swallowed, so the result still reaches the caller.
            Try
                SincronizacionPos.RegistrarBitacoraSync(sitioId, "RECIBIR_BORRADOS", "AVISO", resultado.Omitidos, resultado.Mensaje)
            Catch
            End Try
        End If
        Return resultado
    End Function

    Public Sub AnotarBorradosEnviados(centralId As Integer, marca As Long)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Stores the delivered mark first, so the purge below uses the same value.
            SincronizacionPos.GuardarMarca(cn, centralId, TablaBorrados, "SUBE", marca, 0)
            ' La bitacora de lapidas es transitoria: ya entregada al principal, lo
            ' que queda debajo del margen y tiene mas de 7 dias se descarta en el sitio.
            Using cmd As New NpgsqlCommand("DELETE FROM sync_borrados WHERE id < @m AND borrado_en < CURRENT_TIMESTAMP - INTERVAL '7 days'", cn)
                cmd.Parameters.AddWithValue("@m", marca - SincronizacionPos.VentanaReenvio)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
