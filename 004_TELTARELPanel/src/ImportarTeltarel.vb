Imports System.Text.Json
Imports System.Text.Json.Nodes

''' <summary>
''' Trae a este servidor, por el boton "Importar > Otro TELTAREL", una empresa de otro deploy.
''' Se traen su esquema, leido primero en una base de paso, y en el destino solo su puente de
''' identidad.
'''
''' La traduccion casa por nombre o codigo, jamas por id. Un perfil que se llama igual al del
''' destino se queda con la definicion de aqui. Uno que no existe aqui se trae con sus permisos
''' y sus usuarios. Los permisos de una pantalla que esta instalacion no tiene se descartan.
''' Todo eso pasa en la base de paso, con los ids del origen, antes de tocar la base real.
'''
''' El volcado trae el password_hash de cada usuario de la empresa. Un usuario que ya existe
''' aqui con otra hash se queda con la de aqui, y se avisa. Los nuevos se crean con su hash de
''' alla.
''' </summary>
Public NotInheritable Class ImportarTeltarel
    ''' <summary>Marca que acompaña a un esquema al llegar a esta instalacion.</summary>
    Public Const MarcaImportada = "TELTAREL-IMPORTADA"

    Private Const BasePaso = "teltarel_importando"
    Private Const SufijoTemporal = "__importando"
    ''' <summary>
    ''' Offset that separates origin ids from local ids during translation. Local ids must stay
    ''' below it, or the deletes after translation would remove them. Origin ids must stay below
    ''' 1,147,483,647, so that id plus this offset still fits in an int.
    ''' </summary>
    Private Const Apartado = 1000000000
    Private Shared ReadOnly _json As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}

    ''' <summary>De donde se trae una empresa: una conexion guardada (viene por red) o un archivo ya sacado.</summary>
    Public Class Origen
        Public Property Conexion As ConexionesGuardadas.ConexionGuardada
        Public Property Archivo As String = ""
        Public Property Etiqueta As CopiasDeploy.Etiqueta
        Public ReadOnly Property Deploy As String
            Get
                ' A saved connection names the deploy. Otherwise the file's label does, or an
                ' empty string.
                Return If(Conexion Is Nothing, If(Etiqueta?.Deploy, ""), Conexion.Nombre)
            End Get
        End Property
        Public ReadOnly Property BaseDatos As String
            Get
                Return If(Conexion Is Nothing, If(Etiqueta?.BaseDatos, ""), Conexion.BaseDatos)
            End Get
        End Property
    End Class

    Public Class EstadoEmpresa
        Public Property Existe As Boolean
        Public Property Reemplazable As Boolean
        Public Property Descripcion As String = ""
    End Class

    ''' <summary>Una base de un servidor y sus empresas: facil encontrarla cuando el que la
    ''' maneja no sabe su nombre de memoria. El ToString lleva base y esas empresas, para mostrarlo
    ''' tal cual en una lista.</summary>
    Public Class BaseRemota
        Public Const Separador = "  ·  "
        Public Property [Base] As String = ""
        Public Property Empresas As String = ""

        Public Overrides Function ToString() As String
            ' Without companies, only the database name is shown.
            Return If(Empresas <> "", [Base] & Separador & Empresas, [Base])
        End Function
    End Class

    ''' <summary>Lo que encontro la traduccion: el resumen lo repite.</summary>
    Private Class Traduccion
        Public Property Nombre As String = ""
        ''' <summary>Cuantos perfiles del origen ya existian aqui y se dejaron con la definicion de aqui.</summary>
        Public Property PerfilesIguales As Integer
        ''' <summary>Cuales de ellos traian permisos distintos alla.</summary>
        Public Property PerfilesDistintos As New List(Of String)
        ''' <summary>Perfiles que el origen tenia y esta instalacion no: trajeron sus permisos y sus usuarios.</summary>
        Public Property PerfilesNuevos As New List(Of PerfilNuevo)
        ''' <summary>Pantallas del origen que esta instalacion no tiene: sus permisos quedaron afuera.</summary>
        Public Property FormulariosSinEquivalente As New List(Of String)
        Public Property PermisosDescartados As Long
        ''' <summary>Los usuarios de la empresa como vienen del origen: login, hash y nombre.</summary>
        Public Property Identidades As New List(Of (Usuario As String, Hash As String, Nombre As String))
        ''' <summary>Cuantos de esos creo el puente de identidad aqui por primera vez.</summary>
        Public Property IdentidadesNuevas As Integer
    End Class

    ''' <summary>Un perfil que el origen tenia y esta instalacion no: se trae con sus permisos y
    ''' con quienes lo usaban.</summary>
    Private Class PerfilNuevo
        Public Property Codigo As String = ""
        Public Property Fila As String = ""
        Public Property Permisos As New List(Of (Nombre As String, Puede As Boolean))
        ''' <summary>
        ''' Origin ids of the users on this profile, valid in the company schema.
        ''' </summary>
        Public Property Usuarios As New List(Of Integer)
    End Class

    ''' <summary>Si la empresa ya esta en esta instalacion y si se puede reemplazar: solo si se
    ''' importo antes del mismo deploy.</summary>
    Public Shared Function EstadoEmpresaLocal(esquema As String, deploy As String) As EstadoEmpresa
        Dim r As New EstadoEmpresa
        Dim c = CopiasDeploy.ServicioComoConexion()
        Using cn = Abrir(c, c.BaseDatos)
            Using cm As New Npgsql.NpgsqlCommand(
                "SELECT COALESCE(obj_description(oid, 'pg_namespace'), '') FROM pg_namespace WHERE nspname = @e", cn)
                cm.Parameters.AddWithValue("@e", esquema)
                Dim comentario = cm.ExecuteScalar()
                ' With no matching schema there is no row, and ExecuteScalar gives Nothing. An
                ' existing schema without a comment gives an empty string.
                If comentario Is Nothing Then
                    r.Descripcion = $"La empresa {esquema} no existe en {c.BaseDatos}: entra como empresa nueva."
                    Return r
                End If
                r.Existe = True
                Dim et = LeerMarca(CStr(comentario))
                ' No mark means the company belongs to this installation, and it is never
                ' replaced.
                If et Is Nothing Then
                    r.Descripcion = $"La empresa {esquema} ya existe en {c.BaseDatos} y es de esta instalacion: no se toca."
                ElseIf Not String.Equals(et.Deploy, deploy, StringComparison.OrdinalIgnoreCase) Then
                    r.Descripcion = $"La empresa {esquema} ya existe en {c.BaseDatos}, importada de otro deploy ({et.Deploy}): no se toca."
                Else
                    ' Only a company imported earlier from the same deploy, compared without case,
                    ' may be replaced.
                    r.Reemplazable = True
                    r.Descripcion = $"La empresa {esquema} ya se importo de {deploy} el {FechaTexto(et.Fecha)}: se REEMPLAZA con lo de hoy."
                End If
            End Using
        End Using
        Return r
    End Function

    ''' <summary>La instalacion de ese deploy que ya hay en este servidor: su copia, o una base
    ''' local del mismo nombre. Vacio si no hay ninguna.</summary>
    Public Shared Function InstalacionLocal(o As Origen) As String
        ' una copia de ese deploy ya traida aqui
        Dim nombre = CopiasDeploy.NombreCopia(o.Deploy)
        With CopiasDeploy.EstadoCopia(nombre)
            If .Existe AndAlso .EsCopia Then Return nombre
        End With
        ' o la base local del mismo nombre
        If o.BaseDatos <> "" AndAlso BaseLocalExiste(o.BaseDatos) Then Return o.BaseDatos
        Return ""
    End Function

    ''' <summary>Las bases de un servidor con sus empresas, para elegir de cual se trae.</summary>
    Public Shared Function BasesDelServidor(c As ConexionesGuardadas.ConexionGuardada) As List(Of BaseRemota)
        Dim nombres As New List(Of String)
        Dim cn As Npgsql.NpgsqlConnection = Nothing
        Dim ultimo As Exception = Nothing
        ' The first of these databases that opens is used to list the rest. If none opens, the
        ' last error is reported.
        For Each b In {"postgres", "template1", c.BaseDatos}
            If String.IsNullOrWhiteSpace(b) Then Continue For
            Try
                cn = Abrir(c, b)
            Catch ex As Exception
                ultimo = ex
                Continue For
            End Try
            Exit For
        Next
        If cn Is Nothing Then
            Throw New InvalidOperationException("No se pudo entrar al servidor: " &
                If(ultimo IsNot Nothing, ultimo.GetBaseException().Message, Nothing))
        End If
        Using cn
            Using cm As New Npgsql.NpgsqlCommand(
                "SELECT datname FROM pg_database WHERE datallowconn AND NOT datistemplate AND datname <> 'postgres' ORDER BY datname", cn)
                Using rd = cm.ExecuteReader()
                    While rd.Read() : nombres.Add(rd.GetString(0)) : End While
                End Using
            End Using
        End Using

        Dim lista As New List(Of BaseRemota)
        For Each b In nombres
            ' The staging database and names ending in "__nueva" are never offered.
            If b <> BasePaso AndAlso Not b.EndsWith("__nueva", StringComparison.OrdinalIgnoreCase) Then
                Try
                    Using t = Abrir(c, b)
                        Dim empresas As String = Nothing
                        ' A database is listed only when it has one of the company tables, the
                        ' global one being preferred. An error on one database is swallowed, so it
                        ' does not hide the others.
                        If CBool(Escalar(t, "SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL")) Then
                            empresas = LeerEmpresas(t, "SELECT string_agg(nombre, ', ' ORDER BY orden, nombre) FROM global.sis_instalacion_empresas WHERE activo")
                        ElseIf CBool(Escalar(t, "SELECT to_regclass('public.tes_empresas') IS NOT NULL")) Then
                            empresas = LeerEmpresas(t, "SELECT string_agg(nombre, ', ' ORDER BY id) FROM public.tes_empresas")
                        End If
                        If empresas IsNot Nothing Then
                            lista.Add(New BaseRemota With {.[Base] = b, .Empresas = empresas})
                        End If
                    End Using
                Catch
                End Try
            End If
        Next
        Return lista
    End Function

    Private Shared Function LeerEmpresas(cn As Npgsql.NpgsqlConnection, sql As String) As String
        Try
            Return CStr(If(Escalar(cn, sql), ""))
        Catch
            ' A database whose companies cannot be read still appears, with this text in place of
            ' the names.
            Return "(sin permiso para leer sus empresas)"
        End Try
    End Function

    ''' <summary>Las empresas que hay en el origen, se traiga por red o llegue ya sacada.
    ''' Para sacarlas de un archivo solo hay que leer su etiqueta.</summary>
    Public Shared Function EmpresasDelOrigen(o As Origen) As List(Of CopiasDeploy.Empresa)
        If o.Conexion IsNot Nothing Then
            Return CopiasDeploy.EmpresasDe(o.Conexion)
        End If
        Return o.Etiqueta.Esquemas _
            .Select(Function(e) New CopiasDeploy.Empresa With {.Esquema = e, .Nombre = e}).ToList()
    End Function

    ''' <summary>¿La fuente es esta misma instalacion?</summary>
    Public Shared Function EsEstaInstalacion(o As Origen) As Boolean
        ' A file origin is never this installation.
        If o.Conexion Is Nothing Then Return False
        Dim c = CopiasDeploy.ServicioComoConexion()
        If Not String.Equals(o.Conexion.BaseDatos, c.BaseDatos, StringComparison.OrdinalIgnoreCase) Then Return False
        Dim host As String = If(o.Conexion.Host, "").Trim()
        ' The host counts as local when empty, loopback, this machine's name, the service's host
        ' or one of the local addresses.
        Return host = "" OrElse
               host = "127.0.0.1" OrElse
               host = "::1" OrElse
               host.Equals("localhost", StringComparison.OrdinalIgnoreCase) OrElse
               host.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(host, c.Host, StringComparison.OrdinalIgnoreCase) OrElse
               ServicioRp.DireccionesLocales().Any(Function(x) x.Ip = host)
    End Function

    ''' <summary>Trae a este servidor la instalacion ajena completa, tal cual.</summary>
    Public Shared Function ImportarInstalacion(o As Origen, avance As Action(Of String)) As String
        If o.Conexion IsNot Nothing Then
            Return CopiasDeploy.Traer(o.Conexion, "", avance, "", "", "")
        End If
        Return CopiasDeploy.ImportarArchivo(o.Archivo, avance, "", "", "")
    End Function

    ''' <summary>Trae a este servidor una sola empresa del deploy ajeno: su esquema, traduciendo
    ''' los perfiles, permisos y usuarios al modelo propio.</summary>
    Public Shared Function ImportarEmpresa(o As Origen, esquema As String,
        avance As Action(Of String)) As String

        Dim rec = CopiasDeploy.ComoRecibe()
        ' A single company is added only on a machine that receives as a copy.
        If rec.Item1 <> CopiasDeploy.Recepcion.Copia Then
            Throw New InvalidOperationException(
                "Una empresa de otro TELTAREL se agrega a la instalacion solo en la maquina de DESARROLLO (esta: " &
                rec.Item2 & "). Un servidor limpio recibe la instalacion completa " &
                "(Importar > Otro TELTAREL > Traer la instalacion completa).")
        End If

        ' Appending "" turns Nothing into an empty string before Trim.
        esquema = (esquema & "").Trim()
        If Not Implementacion.NombreValido(esquema) Then
            Throw New ArgumentException(
                $"'{esquema}' no es una empresa por esquema: una instalacion sin esquemas solo se trae completa.")
        End If

        Dim c = CopiasDeploy.ServicioComoConexion()
        If String.IsNullOrWhiteSpace(c.Esquema) Then
            Throw New InvalidOperationException(
                $"La instalacion de este servidor ({c.BaseDatos}) no trabaja por esquemas: no puede recibir otra empresa.")
        End If
        If EsEstaInstalacion(o) Then
            Throw New InvalidOperationException(
                $"'{o.Deploy}' es la misma base que usa este servidor: la empresa ya esta aqui.")
        End If

        Dim previa = EstadoEmpresaLocal(esquema, o.Deploy)
        ' Rejected before any work, for a local company or one imported from another deploy.
        If previa.Existe AndAlso Not previa.Reemplazable Then Throw New InvalidOperationException(previa.Descripcion)

        Dim sw = Stopwatch.StartNew()
        Dim volcado = ArchivoTemporal()
        Dim paso = ArchivoTemporal()
        ' Shadow name used for the translated schema while it moves between databases.
        Dim sombra = esquema & SufijoTemporal

        ' de donde sale: la etiqueta y el volcado, por red o del archivo que la trajo
        Dim et As CopiasDeploy.Etiqueta
        Dim tr As Traduccion
        Dim quitadas As List(Of String)
        Dim conflictos As List(Of String)
        Try
            If o.Conexion IsNot Nothing Then
                et = CopiasDeploy.Volcar(o.Conexion, o.Conexion.Nombre, esquema, volcado, avance)
            Else
                et = o.Etiqueta
                ' A file is accepted only if its label lists the schema, compared without case.
                If Not et.Esquemas.Any(Function(e) String.Equals(e, esquema, StringComparison.OrdinalIgnoreCase)) Then
                    Throw New InvalidOperationException(
                        $"El archivo no trae la empresa '{esquema}' (trae: {String.Join(", ", et.Esquemas)}).")
                End If
                If avance IsNot Nothing Then avance("Sacando el volcado del archivo...")
                Using z = IO.Compression.ZipFile.OpenRead(o.Archivo)
                    IO.Compression.ZipFileExtensions.ExtractToFile(z.GetEntry(CopiasDeploy.EntradaDatos), volcado, True)
                End Using
            End If

            ' la base de paso no la toca nadie mas que el panel
            CrearBasePaso(c, esquema, avance)
            ' Restores only the company schema and global into the staging database, with four
            ' parallel jobs.
            PgRestore(c, BasePaso, $"-n {Q(esquema)} -n global -j 4", volcado, avance, "Leyendo la empresa en la base de paso")

            If avance IsNot Nothing Then avance("Traduciendo perfiles, permisos y usuarios a los de esta instalacion...")
            tr = Traducir(c, esquema)

            If avance IsNot Nothing Then avance("Quitando las claves externas...")
            ' Keys are dropped only after translation, so the id changes above ran with the
            ' foreign keys still in place.
            quitadas = CopiasDeploy.QuitarClaves(c, BasePaso, False)

            ' la empresa sale con el nombre de una sombra, que no choca con nada de la base real
            Using cn = Abrir(c, BasePaso)
                ' The renamed schema restores into the real database under a name that cannot
                ' clash with a live company. pg_dump below takes only this schema, so the staging
                ' copy of global never reaches the real database.
                Ej(cn, $"ALTER SCHEMA {QI(esquema)} RENAME TO {QI(sombra)}")
            End Using
            Dim pdump = CopiasDeploy.HerramientaPg("pg_dump.exe")
            If pdump Is Nothing Then
                Throw New InvalidOperationException("No se encontro pg_dump.exe (C:\Program Files\PostgreSQL\<version>\bin).")
            End If
            Dim vuelco = CopiasDeploy.Correr(pdump,
                $"-h {Q(c.Host)} -p {Puerto(c)} -U {Q(c.Usuario)} -d {Q(BasePaso)} -n {Q(sombra)} " &
                $"-Fc -Z 1 --no-owner --no-acl --encoding=UTF8 -f {Q(paso)}",
                c.Password, avance, "Preparando la empresa traducida")
            If vuelco.Item1 <> 0 Then
                Throw New InvalidOperationException("pg_dump no pudo leer la base de paso: " & Recortar(vuelco.Item2))
            End If

            ' un solo golpe en la real: si algo falla, la transaccion no deja huella
            Using cn = Abrir(c, c.BaseDatos)
                ' A shadow left by an earlier run would make the single-transaction restore fail
                ' on an existing schema.
                Ej(cn, $"DROP SCHEMA IF EXISTS {QI(sombra)} CASCADE")
            End Using
            ' With --single-transaction, a failed restore leaves nothing in the real database.
            PgRestore(c, c.BaseDatos, "--single-transaction", paso, avance, $"Metiendola a {c.BaseDatos}")

        Catch
            ' se quita la sombra que haya quedado a medias
            Try
                Using cn = Abrir(c, c.BaseDatos)
                    Ej(cn, $"DROP SCHEMA IF EXISTS {QI(sombra)} CASCADE")
                End Using
            Catch
            End Try
            Throw
        Finally
            ' la base de paso y los archivos temporales siempre se van, pase lo que pase
            BorrarBasePaso(c)
            BorrarSinError(volcado)
            BorrarSinError(paso)
        End Try

        ' el servicio se detiene antes de ponerla en su lugar
        Dim servicioCorrio = ServicioRp.Estado() = ServiceProcess.ServiceControllerStatus.Running
        If servicioCorrio Then
            If avance IsNot Nothing Then avance("Deteniendo el servicio...")
            ServicioRp.Detener(90)
        End If
        If avance IsNot Nothing Then avance("Poniendola en su lugar...")
        Try
            conflictos = PonerEnSuLugar(c, esquema, sombra, o.Deploy, et, tr)
        Catch When servicioCorrio
            ' si no quedo en su lugar, el servicio vuelve a arrancar como estaba
            Try
                Implementacion.ArrancarServicio(c.BaseDatos, avance)
            Catch
            End Try
            Throw
        End Try

        Implementacion.PrepararEsquema(esquema, avance, Nothing)

        CopiasDeploy.Bitacora("IMPORTAR EMPRESA",
            $"{esquema} de {CopiasDeploy.Describir(et)} -> {c.BaseDatos}" &
            If(previa.Reemplazable, " (reemplazo)", "") &
            $"; quitado: {If(quitadas.Count = 0, "nada", String.Join(", ", quitadas))}")

        Return Resumen(tr, esquema, o.Deploy, c.BaseDatos, previa.Reemplazable, quitadas, conflictos, sw.Elapsed)
    End Function

    ''' <summary>La traduccion del modelo propio de TELTAREL, la que casa por nombre o codigo:
    ''' los ids viajan siempre de la base real hacia la de paso, jamas al reves.</summary>
    Private Shared Function Traducir(local As ConexionesGuardadas.ConexionGuardada, esquema As String) As Traduccion
        Dim r As New Traduccion
        Dim aqui As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim perfilesAqui As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim permisosPerfil As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        ' lo de aqui se lee primero, en la base real
        Using cn = Abrir(local, local.BaseDatos)
            ' Local names and ids are read first. The ids flow from the real database into the
            ' staging one, never the other way.
            LeerPares(cn, "SELECT nombre_formulario::text, id FROM global.sis_formularios", aqui)
            LeerPares(cn, "SELECT codigo::text, id FROM global.sis_perfiles", perfilesAqui)
            LeerPermisosPorPerfil(cn, permisosPerfil)
        End Using

        Using cn = Abrir(local, BasePaso)
            ' la ruta de la empresa, para leer sus tablas sin nombrar el esquema
            Ej(cn, $"SET search_path TO {QI(esquema)}, global, public")
            ' The name of the first company by id, or the schema name when that is null.
            r.Nombre = If(CStr(Escalar(cn, "SELECT nombre FROM tes_empresas ORDER BY id LIMIT 1")), esquema)

            ' las pantallas del origen que esta instalacion no conoce
            Dim delOrigen As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            LeerPares(cn, "SELECT nombre_formulario::text, id FROM global.sis_formularios", delOrigen)
            r.FormulariosSinEquivalente = delOrigen.Keys _
                .Where(Function(k) Not aqui.ContainsKey(k)).OrderBy(Function(k) k).ToList()
            If r.FormulariosSinEquivalente.Count > 0 Then
                Using cm As New Npgsql.NpgsqlCommand(
                    "SELECT count(*) FROM sis_permisos p " &
                    "JOIN global.sis_formularios f ON f.id = p.formulario_id " &
                    "WHERE f.nombre_formulario::text = ANY(@n)", cn)
                    cm.Parameters.AddWithValue("@n", r.FormulariosSinEquivalente.ToArray())
                    ' Counts user permissions in the company schema that point at the missing
                    ' screens. Those permissions are lost once the screens are deleted.
                    r.PermisosDescartados = Convert.ToInt64(cm.ExecuteScalar())
                End Using
            End If

            Dim permisosOrigen As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
            LeerPermisosPorPerfil(cn, permisosOrigen)

            ' cada perfil del origen: el que ya existe aqui se queda con la definicion de aqui;
            ' el que no, se trae con sus permisos y sus usuarios
            Dim delOrigenPerfiles As New List(Of (Id As Integer, Codigo As String, Fila As String))
            Using cm As New Npgsql.NpgsqlCommand(
                "SELECT id, codigo::text, (to_jsonb(p) - 'id' - 'created_at' - 'updated_at')::text " &
                "FROM global.sis_perfiles p ORDER BY id", cn)
                Using rd = cm.ExecuteReader()
                    While rd.Read()
                        delOrigenPerfiles.Add((rd.GetInt32(0), rd.GetString(1), rd.GetString(2)))
                    End While
                End Using
            End Using

            For Each pf In delOrigenPerfiles
                Dim perm = If(permisosOrigen.ContainsKey(pf.Codigo), permisosOrigen(pf.Codigo), New HashSet(Of String))
                If perfilesAqui.ContainsKey(pf.Codigo) Then
                    r.PerfilesIguales += 1
                    ' solo cuentan los permisos de pantallas que existen aqui
                    Dim aquiPerm = If(permisosPerfil.ContainsKey(pf.Codigo), permisosPerfil(pf.Codigo), New HashSet(Of String))
                    ' Only permissions on screens known here are compared. Entries are "screen|1"
                    ' or "screen|0". For example, origin {"Ventas|1", "Viejo|1"} against local
                    ' {"Ventas|1"} counts as equal when "Viejo" does not exist here.
                    If Not aquiPerm.SetEquals(perm.Where(Function(x) aqui.ContainsKey(x.Split("|"c)(0)))) Then
                        r.PerfilesDistintos.Add(pf.Codigo)
                    End If
                    Continue For
                End If

                ' perfiles nuevos
                Dim nuevo As New PerfilNuevo With {.Codigo = pf.Codigo, .Fila = pf.Fila}
                For Each p In perm
                    Dim partes = p.Split("|"c)
                    If aqui.ContainsKey(partes(0)) Then
                        nuevo.Permisos.Add((partes(0), partes(1) = "1"))
                    End If
                Next
                ' Origin user ids of those on a new profile. Later they are repointed to the
                ' profile's local id.
                Using cm As New Npgsql.NpgsqlCommand("SELECT id FROM sis_usuarios WHERE perfil_id = @p", cn)
                    cm.Parameters.AddWithValue("@p", pf.Id)
                    Using rd = cm.ExecuteReader()
                        While rd.Read() : nuevo.Usuarios.Add(rd.GetInt32(0)) : End While
                    End Using
                End Using
                r.PerfilesNuevos.Add(nuevo)
            Next

            ' los usuarios de la empresa con su identidad: login, hash y nombre
            If CBool(Escalar(cn, "SELECT to_regclass('global.sis_identidad_empresas') IS NOT NULL")) Then
                Using cm As New Npgsql.NpgsqlCommand(
                    "SELECT i.usuario::text, COALESCE(i.password_hash, ''), COALESCE(i.nombre, '') " &
                    "FROM global.sis_identidades i " &
                    "JOIN global.sis_identidad_empresas ie ON ie.identidad_id = i.id AND ie.activo " &
                    "WHERE ie.esquema = @e AND i.activo", cn)
                    cm.Parameters.AddWithValue("@e", esquema)
                    Using rd = cm.ExecuteReader()
                        While rd.Read()
                            r.Identidades.Add((rd.GetString(0), rd.GetString(1), rd.GetString(2)))
                        End While
                    End Using
                End Using
            End If

            ' This transaction runs in the staging database only. The real database has not been
            ' touched yet.
            Using tx = cn.BeginTransaction()
                ' las tablas de la empresa que apuntan a global: sus triggers se apagan mientras
                ' cambian los ids
                Dim empresa = TablasQueApuntanAGlobal(cn, esquema)
                ' DISABLE TRIGGER USER stops only the tables' own triggers. Constraint triggers
                ' stay on while the global ids change under them.
                For Each t In empresa : Ej(cn, $"ALTER TABLE {t} DISABLE TRIGGER USER") : Next
                ' los ids del origen se apartan y toman los de aqui por nombre o codigo;
                ' lo que quedo apartado no existe aqui y se borra
                Ej(cn, $"UPDATE global.sis_formularios SET id = id + {Apartado}")
                Ej(cn, $"UPDATE global.sis_perfiles SET id = id + {Apartado}")
                Traslado(cn, "global.sis_formularios", "nombre_formulario", aqui)
                Traslado(cn, "global.sis_perfiles", "codigo", perfilesAqui)
                ' Rows still at or above Apartado found no name or code here, so they do not exist
                ' in this installation and are removed from the staging database.
                Ej(cn, $"DELETE FROM global.sis_formularios WHERE id >= {Apartado}")
                Ej(cn, $"DELETE FROM global.sis_perfiles WHERE id >= {Apartado}")
                For Each t In empresa : Ej(cn, $"ALTER TABLE {t} ENABLE TRIGGER USER") : Next
                tx.Commit()
            End Using
        End Using

        Return r
    End Function

    ''' <summary>Pone la sombra en lugar de la empresa, con su marca, sus perfiles nuevos y sus
    ''' usuarios, en una sola transaccion. Devuelve los usuarios que ya existian aqui con otra
    ''' contrasena.</summary>
    Private Shared Function PonerEnSuLugar(local As ConexionesGuardadas.ConexionGuardada,
        esquema As String, temporal As String, deploy As String,
        et As CopiasDeploy.Etiqueta, tr As Traduccion) As List(Of String)

        Dim iguales As New List(Of String)
        Using cn = Abrir(local, local.BaseDatos)
            Using tx = cn.BeginTransaction()
                ' Checked again just before the drop, because the company's state may have changed
                ' since the first check in ImportarEmpresa.
                Dim previa = EstadoEmpresaLocal(esquema, deploy)
                If previa.Existe AndAlso Not previa.Reemplazable Then Throw New InvalidOperationException(previa.Descripcion)
                ' la que ya estaba se borra y la sombra toma su nombre
                If previa.Existe Then Ej(cn, $"DROP SCHEMA {QI(esquema)} CASCADE")
                Ej(cn, $"ALTER SCHEMA {QI(temporal)} RENAME TO {QI(esquema)}")

                Dim marca = New CopiasDeploy.Etiqueta With {
                    .Deploy = deploy, .Host = et.Host, .BaseDatos = et.BaseDatos,
                    .Alcance = CopiasDeploy.AlcanceEmpresa, .Esquema = esquema}
                marca.Esquemas = New List(Of String) From {esquema}
                marca.Maquina = Environment.MachineName
                marca.Usuario = Environment.UserDomainName & "\" & Environment.UserName
                marca.VersionPanel = et.VersionPanel
                marca.Fecha = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                Dim falta = MarcaImportada & " " & JsonSerializer.Serialize(marca)
                ' EstadoEmpresaLocal reads this comment back through LeerMarca. Its deploy decides
                ' whether a later import may replace the company. Single quotes are doubled
                ' because the text goes inline into the SQL literal.
                Ej(cn, $"COMMENT ON SCHEMA {QI(esquema)} IS '{falta.Replace("'", "''")}'")
                ' la ruta de la empresa para los inserts que siguen
                Ej(cn, $"SET LOCAL search_path TO {QI(esquema)}, global, public")

                ' los perfiles nuevos entran con sus permisos y sus usuarios
                Dim columnas = ColumnasInsertables(cn)
                For Each p In tr.PerfilesNuevos
                    Dim id As Integer
                    ' A fresh copy per profile, because FilaConColumnas trims the list to the
                    ' columns that profile's row brings.
                    Dim cols = New List(Of String)(columnas)
                    Dim fila = FilaConColumnas(p.Fila, cols)
                    Using cm As New Npgsql.NpgsqlCommand(
                        "INSERT INTO global.sis_perfiles (" & String.Join(", ", cols.Select(AddressOf QI)) & ") " &
                        "SELECT " & String.Join(", ", cols.Select(Function(c) "r." & QI(c))) & " " &
                        "FROM jsonb_populate_record(NULL::global.sis_perfiles, @f::jsonb) r " &
                        "ON CONFLICT (codigo) DO NOTHING RETURNING id", cn)
                        cm.Parameters.AddWithValue("@f", fila)
                        Dim nuevoId = cm.ExecuteScalar()
                        id = If(nuevoId Is Nothing,
                                CInt(EscalarP(cn, "SELECT id FROM global.sis_perfiles WHERE codigo = @c", "@c", p.Codigo)),
                                CInt(nuevoId))
                    End Using
                    If p.Permisos.Count > 0 Then
                        Using cm As New Npgsql.NpgsqlCommand(
                            "INSERT INTO global.sis_perfil_permisos (perfil_id, formulario_id, puede_abrir) " &
                            "SELECT @p, f.id, t.puede FROM unnest(@n::text[], @b::boolean[]) AS t(nombre, puede) " &
                            "JOIN global.sis_formularios f ON f.nombre_formulario::text = t.nombre " &
                            "ON CONFLICT (perfil_id, formulario_id) DO NOTHING", cn)
                            cm.Parameters.AddWithValue("@p", id)
                            cm.Parameters.AddWithValue("@n", p.Permisos.Select(Function(x) x.Nombre).ToArray())
                            cm.Parameters.AddWithValue("@b", p.Permisos.Select(Function(x) x.Puede).ToArray())
                            cm.ExecuteNonQuery()
                        End Using
                    End If
                    If p.Usuarios.Count > 0 Then
                        Using cm As New Npgsql.NpgsqlCommand(
                            $"UPDATE {QI(esquema)}.sis_usuarios SET perfil_id = @p WHERE id = ANY(@u)", cn)
                            cm.Parameters.AddWithValue("@p", id)
                            cm.Parameters.AddWithValue("@u", p.Usuarios.ToArray())
                            cm.ExecuteNonQuery()
                        End Using
                    End If
                Next

                ' Identities are linked only when this installation has the bridge table.
                ' Otherwise they are skipped silently.
                If CBool(Escalar(cn, "SELECT to_regclass('global.sis_identidad_empresas') IS NOT NULL")) Then
                    For Each ident In tr.Identidades
                        Dim idIdentidad As Integer = 0, hashAqui As String = Nothing
                        Using cm As New Npgsql.NpgsqlCommand(
                            "SELECT id, COALESCE(password_hash, '') FROM global.sis_identidades WHERE usuario = @u::citext", cn)
                            cm.Parameters.AddWithValue("@u", ident.Usuario)
                            Using rd = cm.ExecuteReader()
                                If rd.Read() Then idIdentidad = rd.GetInt32(0) : hashAqui = rd.GetString(1)
                            End Using
                        End Using
                        ' A new identity is created with the origin's hash. An existing one always
                        ' keeps its local hash and is never overwritten.
                        If idIdentidad = 0 Then
                            Using cm As New Npgsql.NpgsqlCommand(
                                "INSERT INTO global.sis_identidades (usuario, password_hash, nombre) " &
                                "VALUES (@u, @h, @n) RETURNING id", cn)
                                cm.Parameters.AddWithValue("@u", ident.Usuario)
                                cm.Parameters.AddWithValue("@h", ident.Hash)
                                cm.Parameters.AddWithValue("@n", ident.Nombre)
                                idIdentidad = Convert.ToInt32(cm.ExecuteScalar())
                            End Using
                            tr.IdentidadesNuevas += 1
                        ElseIf ident.Hash <> "" AndAlso hashAqui <> "" AndAlso hashAqui <> ident.Hash Then
                            iguales.Add(ident.Usuario)
                        End If
                        Using cm As New Npgsql.NpgsqlCommand(
                            "INSERT INTO global.sis_identidad_empresas (identidad_id, esquema) VALUES (@i, @e) " &
                            "ON CONFLICT (identidad_id, esquema) DO UPDATE SET activo = TRUE", cn)
                            cm.Parameters.AddWithValue("@i", idIdentidad)
                            cm.Parameters.AddWithValue("@e", esquema)
                            cm.ExecuteNonQuery()
                        End Using
                    Next
                End If

                tx.Commit()
            End Using
        End Using
        Return iguales
    End Function

    Private Shared Function Resumen(tr As Traduccion, esquema As String, deploy As String,
        base As String, reemplazo As Boolean, quitadas As List(Of String),
        conflictos As List(Of String), t As TimeSpan) As String

        Dim s As New Text.StringBuilder
        s.AppendLine($"Empresa {tr.Nombre} (esquema {esquema}) {If(reemplazo, "reemplazada", "agregada")} en {base}, desde {deploy}, en {Implementacion.Tiempo(t)}.")
        s.AppendLine("  Llego sin claves externas" &
                 If(quitadas.Count = 0, ".", $" (se quitaron: {String.Join(", ", quitadas)})."))
        s.Append($"  Perfiles: {tr.PerfilesIguales} ya existian aqui y se quedan con la definicion de esta instalacion" &
                 If(tr.PerfilesDistintos.Count = 0, ".", $"; {tr.PerfilesDistintos.Count} tenian permisos distintos alla ({String.Join(", ", tr.PerfilesDistintos)})."))
        s.AppendLine()
        If tr.PerfilesNuevos.Count > 0 Then
            s.AppendLine($"  Perfiles que aqui no existian, creados con sus permisos: {String.Join(", ", tr.PerfilesNuevos.Select(Function(p) p.Codigo))}. Sus usuarios los conservan.")
        End If
        If tr.FormulariosSinEquivalente.Count > 0 Then
            s.AppendLine($"  {tr.FormulariosSinEquivalente.Count} pantalla(s) del origen no existen en esta version ({String.Join(", ", tr.FormulariosSinEquivalente.Take(8))}" &
                     If(tr.FormulariosSinEquivalente.Count > 8, "...", "") &
                     $"): se descartaron {tr.PermisosDescartados:N0} permiso(s) de usuario sobre ellas.")
        End If
        s.AppendLine($"  Usuarios: {tr.Identidades.Count} con acceso a la empresa; {tr.IdentidadesNuevas} nuevos aqui, con su contrasena de alla" &
                 If(conflictos.Count = 0, ".", $"; {conflictos.Count} ya existian aqui con OTRA contrasena y se quedan con la de aqui: {String.Join(", ", conflictos)}."))
        s.Append("  Ya aparece en el login para elegirla; el servidor sigue en la empresa en la que estaba.")
        Return s.ToString()
    End Function

    ' =====================================================================================
    ' La base de paso y el restore.
    ' =====================================================================================

    Private Shared Sub CrearBasePaso(local As ConexionesGuardadas.ConexionGuardada,
        esquema As String, avance As Action(Of String))
        If avance IsNot Nothing Then avance("Creando la base de paso...")
        Using cm = Abrir(local, "postgres")
            ' WITH (FORCE) closes other sessions on the staging database so the drop cannot block.
            Ej(cm, $"DROP DATABASE IF EXISTS {QI(BasePaso)} WITH (FORCE)")
            ' template0 gives an empty database whose encoding is set explicitly rather than
            ' inherited.
            Ej(cm, $"CREATE DATABASE {QI(BasePaso)} ENCODING 'UTF8' TEMPLATE template0")
        End Using
        Using cn = Abrir(local, BasePaso)
            ' las extensiones que usa el volcado
            For Each ext In {"citext", "unaccent", "pg_trgm", "pgcrypto"}
                Ej(cn, $"CREATE EXTENSION IF NOT EXISTS {ext} SCHEMA public")
            Next
            Ej(cn, $"CREATE SCHEMA IF NOT EXISTS {QI(esquema)}")
            ' el esquema de la empresa y global, listos para recibir el volcado
            Ej(cn, "CREATE SCHEMA IF NOT EXISTS global")
        End Using
    End Sub

    Private Shared Sub BorrarBasePaso(local As ConexionesGuardadas.ConexionGuardada)
        Try
            Using cm = Abrir(local, "postgres")
                Ej(cm, $"DROP DATABASE IF EXISTS {QI(BasePaso)} WITH (FORCE)")
            End Using
        Catch
            ' que no se eche a perder por una limpieza que fallo
        End Try
    End Sub

    Private Shared Sub PgRestore(local As ConexionesGuardadas.ConexionGuardada, base As String,
        opciones As String, volcado As String, avance As Action(Of String), texto As String)

        Dim restore = CopiasDeploy.HerramientaPg("pg_restore.exe")
        If restore Is Nothing Then
            Throw New InvalidOperationException("No se encontro pg_restore.exe (C:\Program Files\PostgreSQL\<version>\bin).")
        End If
        Dim r = CopiasDeploy.Correr(restore,
            $"-h {Q(local.Host)} -p {Puerto(local)} -U {Q(local.Usuario)} -d {Q(base)} --no-owner --no-acl {opciones} {Q(volcado)}",
            local.Password, avance, texto)
        Dim lineas = r.Item2.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Any line with "error:" fails the restore unless CopiasDeploy treats it as harmless.
        Dim errores = lineas.Where(Function(l) l.Contains("error:") AndAlso Not CopiasDeploy.EsAvisoInofensivo(l)).ToList()
        If errores.Count > 0 Then
            Throw New InvalidOperationException($"pg_restore tuvo {errores.Count} error(es); no se importo nada. Los primeros:" & Environment.NewLine & String.Join(Environment.NewLine, errores.Take(6)))
        End If
        ' A non-zero exit is accepted only when at least one harmless warning line explains it.
        If r.Item1 <> 0 AndAlso Not lineas.Any(Function(l) CopiasDeploy.EsAvisoInofensivo(l)) Then
            Throw New InvalidOperationException("pg_restore termino con codigo " & r.Item1 & ": " & Recortar(r.Item2))
        End If
    End Sub

    ' =====================================================================================
    ' Donde una empresa apunta a global por una clave.
    ' =====================================================================================

    ''' <summary>Las tablas de la empresa que apuntan a global por una clave foranea: sus
    ''' triggers se apagan mientras global cambia de ids.</summary>
    Private Shared Function TablasQueApuntanAGlobal(cn As Npgsql.NpgsqlConnection, esquema As String) As List(Of String)
        Dim lista As New List(Of String)
        Using cm As New Npgsql.NpgsqlCommand(
            "SELECT DISTINCT conrelid::regclass::text FROM pg_constraint " &
            "WHERE contype = 'f' AND connamespace = @e::regnamespace " &
            "AND (SELECT relnamespace FROM pg_class WHERE oid = confrelid) = 'global'::regnamespace", cn)
            cm.Parameters.AddWithValue("@e", esquema)
            Using rd = cm.ExecuteReader()
                While rd.Read() : lista.Add(rd.GetString(0)) : End While
            End Using
        End Using
        Return lista
    End Function

    ' =====================================================================================
    ' Los datos.
    ' =====================================================================================

    Private Shared Sub Traslado(cn As Npgsql.NpgsqlConnection, tabla As String, llave As String, aqui As Dictionary(Of String, Integer))
        Using cm As New Npgsql.NpgsqlCommand(
            $"UPDATE {tabla} t SET id = m.id FROM unnest(@n::text[], @i::int[]) AS m(nombre, id) " &
            $"WHERE lower(t.{llave}::text) = lower(m.nombre)", cn)
            ' Keys and Values of an unchanged Dictionary enumerate in the same order, so the two
            ' arrays pair up by position.
            cm.Parameters.AddWithValue("@n", aqui.Keys.ToArray())
            cm.Parameters.AddWithValue("@i", aqui.Values.ToArray())
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub LeerPares(cn As Npgsql.NpgsqlConnection, sql As String, destino As Dictionary(Of String, Integer))
        Using cm As New Npgsql.NpgsqlCommand(sql, cn)
            Using rd = cm.ExecuteReader()
                ' A name repeated without case overwrites the earlier id.
                While rd.Read() : destino(rd.GetString(0)) = rd.GetInt32(1) : End While
            End Using
        End Using
    End Sub

    Private Shared Sub LeerPermisosPorPerfil(cn As Npgsql.NpgsqlConnection,
        destino As Dictionary(Of String, HashSet(Of String)))
        Using cm As New Npgsql.NpgsqlCommand(
            "SELECT p.codigo::text, f.nombre_formulario::text, pp.puede_abrir " &
            "FROM global.sis_perfil_permisos pp " &
            "JOIN global.sis_perfiles p ON p.id = pp.perfil_id " &
            "JOIN global.sis_formularios f ON f.id = pp.formulario_id", cn)
            Using rd = cm.ExecuteReader()
                While rd.Read()
                    Dim codigo = rd.GetString(0)
                    If Not destino.ContainsKey(codigo) Then destino(codigo) = New HashSet(Of String)
                    ' Each permission is stored as "screen|1" or "screen|0", so sets can be
                    ' compared whole.
                    destino(codigo).Add(rd.GetString(1) & "|" & If(rd.GetBoolean(2), "1", "0"))
                End While
            End Using
        End Using
    End Sub

    ''' <summary>Las columnas de sis_perfiles que se insertan: todas menos la identidad y las
    ''' fechas automaticas.</summary>
    Private Shared Function ColumnasInsertables(cn As Npgsql.NpgsqlConnection) As List(Of String)
        Dim lista As New List(Of String)
        Using cm As New Npgsql.NpgsqlCommand(
            "SELECT column_name FROM information_schema.columns " &
            "WHERE table_schema = 'global' AND table_name = 'sis_perfiles' " &
            "AND column_name NOT IN ('id', 'created_at', 'updated_at') ORDER BY ordinal_position", cn)
            Using rd = cm.ExecuteReader()
                While rd.Read() : lista.Add(rd.GetString(0)) : End While
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>La fila del origen sin las columnas que esta instalacion no tiene; la lista de
    ''' columnas queda solo con las que trae la fila.</summary>
    Private Shared Function FilaConColumnas(fila As String, columnas As List(Of String)) As String
        Dim json = JsonNode.Parse(fila).AsObject()
        ' Keys are copied into a list first, because the object cannot be changed while it is
        ' being enumerated.
        For Each llave In json.Select(Function(p) p.Key).ToList()
            If Not columnas.Contains(llave) Then json.Remove(llave)
        Next
        ' Columns this installation has but the row lacks are also dropped, so the INSERT names
        ' only columns present on both sides.
        columnas.RemoveAll(Function(c) Not json.ContainsKey(c))
        Return json.ToJsonString()
    End Function

    ' =====================================================================================
    ' Comodidades de base y rutas.
    ' =====================================================================================

    ''' <summary>La etiqueta de una empresa importada, leida de su comentario; Nothing si no la tiene.</summary>
    Private Shared Function LeerMarca(comentario As String) As CopiasDeploy.Etiqueta
        ' A comment that starts with the mark but holds unreadable JSON returns an empty label,
        ' not Nothing, so it counts as imported rather than local.
        If Not (comentario & "").StartsWith(MarcaImportada, StringComparison.Ordinal) Then Return Nothing
        Try
            Return JsonSerializer.Deserialize(Of CopiasDeploy.Etiqueta)(comentario.Substring(MarcaImportada.Length).Trim(), _json)
        Catch
            Return New CopiasDeploy.Etiqueta()
        End Try
    End Function

    Private Shared Function BaseLocalExiste(base As String) As Boolean
        Using cm = Abrir(CopiasDeploy.ServicioComoConexion(), "postgres")
            Return CBool(EscalarP(cm, "SELECT EXISTS (SELECT 1 FROM pg_database WHERE datname = @n)", "@n", base))
        End Using
    End Function

    Private Shared Function FechaTexto(iso As String) As String
        Dim f As Date
        If Date.TryParseExact(If(iso, ""), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture,
            Globalization.DateTimeStyles.None, f) Then Return f.ToString("dd/MM/yyyy HH:mm")
        Return If(iso, "")
    End Function

    Private Shared Function Puerto(c As ConexionesGuardadas.ConexionGuardada) As Integer
        Dim n As Integer
        ' Missing, unreadable, zero or negative ports fall back to 5432.
        If Not Integer.TryParse((c.PuertoBd & "").Trim(), n) OrElse n <= 0 Then Return 5432
        Return n
    End Function

    Private Shared Function Abrir(c As ConexionesGuardadas.ConexionGuardada, base As String) As Npgsql.NpgsqlConnection
        Dim b As New Npgsql.NpgsqlConnectionStringBuilder With {
            .Host = c.Host, .Port = Puerto(c), .Username = c.Usuario,
            .Password = c.Password, .Database = base, .Timeout = 15, .CommandTimeout = 900,
            .Pooling = False
        }
        Dim cn As New Npgsql.NpgsqlConnection(b.ConnectionString)
        cn.Open()
        Return cn
    End Function

    Private Shared Function Escalar(cn As Npgsql.NpgsqlConnection, sql As String) As Object
        Using cm As New Npgsql.NpgsqlCommand(sql, cn)
            Dim v = cm.ExecuteScalar()
            Return If(IsDBNull(v), Nothing, v)
        End Using
    End Function

    Private Shared Function EscalarP(cn As Npgsql.NpgsqlConnection, sql As String, nombre As String, valor As Object) As Object
        Using cm As New Npgsql.NpgsqlCommand(sql, cn)
            cm.Parameters.AddWithValue(nombre, valor)
            Return cm.ExecuteScalar()
        End Using
    End Function

    Private Shared Sub Ej(cn As Npgsql.NpgsqlConnection, sql As String)
        Using cm As New Npgsql.NpgsqlCommand(sql, cn)
            cm.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function QI(nombre As String) As String
        ' Quotes a SQL identifier, doubling any double quote inside it.
        Return """" & nombre.Replace("""", """""") & """"
    End Function

    Private Shared Function Q(texto As String) As String
        ' Quotes a command-line argument, escaping a double quote with a backslash.
        Return """" & (texto & "").Replace("""", "\""") & """"
    End Function

    Private Shared Function ArchivoTemporal() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "teltarel_importar_" & Guid.NewGuid().ToString("N") & ".backup")
    End Function

    Private Shared Sub BorrarSinError(ruta As String)
        Try
            If IO.File.Exists(ruta) Then IO.File.Delete(ruta)
        Catch
        End Try
    End Sub

    Private Shared Function Recortar(texto As String) As String
        texto = (texto & "").Trim()
        ' Keeps the tail of the text, where tool errors usually end. For example, 2000 characters
        ' become "..." plus the last 1500.
        Return If(texto.Length <= 1500, texto, "..." & texto.Substring(texto.Length - 1500))
    End Function

    ''' <summary>Corre la importacion desde la linea de comandos.</summary>
    ''' <returns>0 si salio bien; 1 si no.</returns>
    Public Shared Function CorrerLinea(args As String()) As Integer
        Dim av As Action(Of String) = Sub(t) Console.WriteLine("  " & t)
        Try
            Const uso = "Uso: --importar-teltarel empresa ""<deploy>"" <esquema> | " &
                        "empresa-archivo <archivo> <esquema> | estado ""<deploy>"" <esquema> | bases ""<deploy>"""

            ' para facilitar: las bases y empresas de un servidor
            If args.Length = 2 AndAlso args(0).Equals("bases", StringComparison.OrdinalIgnoreCase) Then
                Dim c = ConexionesGuardadas.Cargar().Buscar(args(1))
                If c Is Nothing Then _
                    Throw New ArgumentException($"La agenda del Panel no tiene el deploy '{args(1)}'.")
                For Each b In BasesDelServidor(c)
                    Console.WriteLine("base: " & b.ToString())
                Next
                Return 0
            End If

            If args.Length < 3 Then Throw New ArgumentException(uso)
            Dim o As New Origen
            Select Case args(0).ToLowerInvariant()
                Case "empresa", "estado"
                    o.Conexion = ConexionesGuardadas.Cargar().Buscar(args(1))
                    If o.Conexion Is Nothing Then _
                        Throw New ArgumentException($"La agenda del Panel no tiene el deploy '{args(1)}'.")
                Case "empresa-archivo"
                    o.Archivo = args(1)
                    o.Etiqueta = CopiasDeploy.LeerEtiqueta(args(1))
                Case Else
                    Throw New ArgumentException("Accion desconocida: " & args(0))
            End Select
            If args(0).Equals("estado", StringComparison.OrdinalIgnoreCase) Then
                Dim local = ImportarTeltarel.InstalacionLocal(o)
                Console.WriteLine("instalacion-local: " & If(local = "", "(no esta)", local))
                Console.WriteLine("empresa: " & EstadoEmpresaLocal(args(2), o.Deploy).Descripcion)
                Console.WriteLine("recibe: " & CopiasDeploy.ComoRecibe().Item1.ToString())
            Else
                Console.WriteLine(ImportarEmpresa(o, args(2), av))
            End If
            Return 0
        Catch ex As Exception
            Console.WriteLine("ERROR: " & ex.GetBaseException().Message)
            Return 1
        End Try
    End Function

End Class
