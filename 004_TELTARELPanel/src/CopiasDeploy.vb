Imports System.IO
Imports System.IO.Compression
Imports System.Text.Json
Imports Npgsql

''' <summary>
''' Copias del servidor para mandarlas y traerlas: el deploy que el servicio trabaja
''' (su base, completa o una empresa + <c>global</c>) se exporta con pg_dump a un .rpcopia
''' o se trae directo de otro servidor de la agenda.
''' <para>Al recibir, la maquina decide (<see cref="VerificarPuedeRecibir"/>): en DESARROLLO
''' se guarda como copia, sin claves externas; en un servidor LIMPIO (sin licencia y sin
''' movimientos) queda como su base de trabajo y se activa con la serie que traiga; con la
''' CLAVE MAESTRA sustituye la base de produccion tras un respaldo.</para>
''' <para>Esta maquina conoce sus deploys por la agenda de conexiones
''' (<see cref="ConexionesGuardadas"/>).</para>
''' </summary>
Public NotInheritable Class CopiasDeploy

    ''' <summary>
    ''' En que maquina recibe esta instalacion un deploy exportado (<see cref="CopiasDeploy.Traer"/>).
    ''' </summary>
    Public Enum Recepcion
        ''' <summary>
        ''' The machine refuses to receive unless a master key upgrades this to Produccion.
        ''' </summary>
        Ninguna = 0
        ''' <summary>maquina de DESARROLLO: se guarda la copia.</summary>
        Copia = 1
        ''' <summary>servidor limpio: se recibe como trabajo real y se activa.</summary>
        Entrega = 2
        ''' <summary>produccion + clave maestra: sustituye la base de produccion.</summary>
        Produccion = 3
    End Enum

    ''' <summary>marca del comentario COMMENT ON DATABASE que distingue una base como copia.</summary>
    Public Const Marca As String = "TELTAREL-COPIA"
    ''' <summary>marca del comentario COMMENT ON DATABASE de una ENTREGA recibida.</summary>
    Public Const MarcaEntrega As String = "TELTAREL-ENTREGA"
    Public Const Extension As String = ".rpcopia"

    ''' <summary>alcance del rpcopia: la empresa del deploy (su esquema + global).</summary>
    Public Const AlcanceEmpresa As String = "EMPRESA"
    ''' <summary>alcance del rpcopia: la base completa (todos los esquemas de empresa + global).</summary>
    Public Const AlcanceCompleta As String = "COMPLETA"

    ' la entrada de la agenda de una copia lleva el sufijo " (local)"; la base fisica lleva
    ' el prefijo teltarel_.
    Public Const SufijoAgenda As String = " (local)"
    Public Const PrefijoBase As String = "teltarel_"
    ' prefijos historicos: entradas de agenda y bases de copias anteriores.
    Private Const PrefijoAgendaViejo As String = "COPIA · "
    ''' <summary>
    ''' The old prefix is still recognized, as a copy entry by EsEntradaDeCopia, and is rejected as
    ''' a delivery name by NombreEntrega.
    ''' </summary>
    Private Const PrefijoBaseViejo As String = "copia_"

    ''' <summary>
    ''' rol de solo lectura que se crea sobre la base del servicio para consultarla sin
    ''' sesion de escritura.
    ''' </summary>
    Public Const RolLectura As String = "teltarel_copias"

    ' empaquetado: el .rpcopia es un ZIP con la etiqueta y el volcado de la base.
    Private Const EntradaEtiqueta As String = "etiqueta.json"
    Friend Const EntradaDatos As String = "datos.backup"

    ' url del portal.
    Public Const UrlPortal As String = "https://portal.example"

    Public Const TextoConClaves As String =
        "Llega CON sus claves externas (Facturama, WhatsApp, respaldo, replica...): lo que se " &
        "configuro alla trabaja aqui. Solo se quedan fuera las sesiones abiertas y la licencia " &
        "del origen; la de esta maquina la firma el portal."

    Public Const TextoSinClaves As String =
        "Llega SIN claves externas: respaldo en la nube, Facturama, terminal Clip, WhatsApp, " &
        "Telegram, correo de salida, enlace Kepler, replica de sucursales, conexiones de " &
        "importacion y sesiones abiertas."

    ''' <summary>
    ''' integraciones que se quitan de una copia: respaldo en la nube, API de facturacion,
    ''' terminal de pago, mensajeria, correo de salida, enlace al ERP, origenes de importacion,
    ''' replica de sucursales y la activacion de la licencia. Cada renglon es tabla, columna y
    ''' el valor neutral que queda (token SQL).
    ''' </summary>
    Private Shared ReadOnly ClavesExternas As (Tabla As String, LLave As String, ValorNeutral As String)() = {
        ("sis_config_respaldo", "respaldo_nube_habilitado", "false"),
        ("sis_config_respaldo", "respaldo_nube_clave", "NULL"),
        ("sis_config_respaldo", "respaldo_nube_servicio_url", "NULL"),
        ("sis_config_respaldo", "respaldo_nube_horarios", "NULL"),
        ("sis_config_respaldo", "respaldo_bases_extra", "NULL"),
        ("sis_empresa_configuracion", "facturama_api_key", "NULL"),
        ("tes_empresas", "facturama_api_key", "NULL"),
        ("nom_fiscal_config", "facturama_password", "NULL"),
        ("sis_credenciales_terminal", "token", "NULL"),
        ("sis_credenciales_terminal", "activo", "false"),
        ("wha_config", "habilitado", "false"),
        ("wha_config", "token", "NULL"),
        ("wha_config", "app_secret", "NULL"),
        ("wha_config", "verify_token", "NULL"),
        ("wha_canales", "habilitado", "false"),
        ("wha_canales", "token", "NULL"),
        ("wha_canales", "verify_token", "NULL"),
        ("wha_canales", "relevo_clave", "''"),
        ("tel_config", "habilitado", "false"),
        ("tel_config", "token", "NULL"),
        ("sis_correo_salida", "activo", "false"),
        ("sis_correo_salida", "contrasena", "NULL"),
        ("kep_configuracion", "activo", "false"),
        ("sis_conexiones_importacion", "password", "NULL"),
        ("sync_sitios", "url_central", "NULL"),
        ("sync_sitios", "token", "NULL"),
        ("sync_sitios", "token_hash", "NULL"),
        ("sync_sitios", "activo", "false"),
        ("sis_licencia_activacion", "serie", "NULL"),
        ("sis_licencia_activacion", "instalacion", "NULL")
    }

    ' las tablas de sesiones y licencias: el volcado las lleva SIN DATOS (la estructura, sin
    ' renglones del origen) y la limpieza las vacia.
    Private Shared ReadOnly TablasSinDatos As String() = {"sis_sesiones_token", "sis_licencias"}
    ''' <summary>
    ''' Property names are case-insensitive when read. Indentation applies only to etiqueta.json,
    ''' because the database comment is serialized with default options.
    ''' </summary>
    Private Shared ReadOnly _json As New JsonSerializerOptions With {
        .PropertyNameCaseInsensitive = True, .WriteIndented = True}

    ''' <summary>
    ''' Only shared members exist, so no instances are made.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' El deploy que esta corriendo como servicio en este servidor, armado de su misma
    ''' configuracion (<see cref="ServicioRp.LeerConexion"/>), para exportarlo o recibir
    ''' sobre el sin volver a capturarlo.
    ''' </summary>
    Public Shared Function ServicioComoConexion() As ConexionesGuardadas.ConexionGuardada
        ' The name is empty because the service connection is not an agenda entry.
        Dim c As ServicioRp.DatosConexion = ServicioRp.LeerConexion()
        Return New ConexionesGuardadas.ConexionGuardada With {
            .Nombre = "", .Host = c.Host, .PuertoBd = c.PuertoBd, .Usuario = c.Usuario,
            .Password = c.Password, .BaseDatos = c.BaseDatos, .Esquema = c.Esquema,
            .Url = c.UrlServidor, .PuertoHttp = ServicioRp.PuertoHttp().ToString()}
    End Function

    ''' <summary>
    ''' Nombre del deploy que ESTA instalacion representa: el cliente de su licencia o, en
    ''' desarrollo (o sin cliente), el nombre de la entrada activa de la agenda si apunta a la
    ''' base del servicio; si no, la base misma. Con el se reconoce la copia al exportar.
    ''' </summary>
    Public Shared Function NombreDeployLocal() As String
        ' A licensed production installation is always named by its client, whatever the agenda
        ' says.
        Dim id As IdentidadInstalacion.DatosIdentidad = IdentidadInstalacion.Leer()
        If Not id.EsDesarrollo AndAlso id.Cliente <> "" Then Return id.Cliente
        Dim c As ServicioRp.DatosConexion = ServicioRp.LeerConexion()
        ' la entrada activa de la agenda, si apunta a la base del servicio, da el nombre
        Try
            ' Any failure reading the agenda falls back to the service's database name.
            Dim con As ConexionesGuardadas.ConexionGuardada = ConexionesGuardadas.Cargar().ObtenerActiva()
            If con IsNot Nothing AndAlso
               String.Equals(con.BaseDatos, c.BaseDatos, StringComparison.OrdinalIgnoreCase) Then
                Return con.Nombre
            End If
        Catch
        End Try
        Return c.BaseDatos
    End Function

    ''' <summary>
    ''' True si <paramref name="c"/> es la entrada de una copia en la agenda: nombre con el
    ''' sufijo " (local)" o con el prefijo historico, o base con el prefijo historico copia_.
    ''' </summary>
    Public Shared Function EsEntradaDeCopia(c As ConexionesGuardadas.ConexionGuardada) As Boolean
        ' A Nothing name or database counts as empty, so it never matches.
        If If(c.Nombre, "").EndsWith(SufijoAgenda, StringComparison.OrdinalIgnoreCase) OrElse
           If(c.Nombre, "").StartsWith(PrefijoAgendaViejo, StringComparison.OrdinalIgnoreCase) Then Return True
        Return If(c.BaseDatos, "").StartsWith(PrefijoBaseViejo, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Nombre de la base de copia para un deploy: el deploy normalizado con prefijo teltarel_,
    ''' tope 50. Si esa base existe y no es una copia, se usa "_local" al final.
    ''' </summary>
    Public Shared Function NombreCopia(deploy As String) As String
        Dim n As String = NombreBaseDe(deploy)
        Try
            Dim st As EstadoDestino = EstadoCopia(n)
            ' If an unrelated database already holds the name, the copy goes to "<name>_local"
            ' instead. If the server cannot be reached, the plain name is returned, and the later
            ' ComprobarDestino check raises the error.
            If st.Existe AndAlso Not st.EsCopia Then Return Tope(n & "_local")
        Catch
        End Try
        Return n
    End Function

    ''' <summary>el nombre de la base para un deploy (prefijo teltarel_ incluido; tope 50).</summary>
    Private Shared Function NombreBaseDe(deploy As String) As String
        Dim n As String = Implementacion.Normalizar(deploy)
        ' A deploy that normalizes to empty still gets a usable name, "teltarel_deploy".
        If n = "" Then n = "deploy"
        ' A name that already starts with teltarel_ is not prefixed twice.
        Return Tope(If(n.StartsWith(PrefijoBase, StringComparison.OrdinalIgnoreCase), n, PrefijoBase & n))
    End Function
    Private Shared Function Tope(n As String) As String
        ' The cut result can be shorter than 50 characters because trailing underscores are
        ' trimmed. A 50-character name plus "__nueva" is 57 characters, inside PostgreSQL's
        ' 63-byte identifier limit for single-byte names.
        Return If(n.Length <= 50, n, n.Substring(0, 50).TrimEnd("_"c))
    End Function

    ''' <summary>True si la base <paramref name="nombre"/> existe y es una copia (lleva el
    ''' comentario de marca).</summary>
    Public Shared Function EsBaseDeCopia(nombre As String) As Boolean
        If String.IsNullOrWhiteSpace(nombre) Then Return False
        Try : Return EstadoCopia(nombre).EsCopia : Catch : Return False : End Try
    End Function

    ''' <summary>
    ''' Nombre del archivo con fecha y hora.
    ''' <para><c>{deploy}_{esquema o completa}_{fecha}.rpcopia</c></para>
    ''' </summary>
    Public Shared Function NombreArchivo(deploy As String, esquema As String) As String
        ' The teltarel_ prefix is taken off again for the file name. For example, a deploy that
        ' normalizes to tienda, with no schema, gives "tienda_completa_<yyyyMMdd_HHmm>.rpcopia".
        Return NombreBaseDe(deploy).Substring(PrefijoBase.Length) &
            If(String.IsNullOrWhiteSpace(esquema), "_completa", "_" & esquema) &
            "_" & DateTime.Now.ToString("yyyyMMdd_HHmm") & Extension
    End Function

    ''' <summary>True si <paramref name="base"/> es la base del servicio de esta maquina.</summary>
    Public Shared Function ServicioUsa(base As String) As Boolean
        Return String.Equals(ServicioRp.LeerConexion().BaseDatos, base, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Empresas activas inscritas en <c>global.sis_instalacion_empresas</c>, en orden. Vacio
    ''' si la tabla no existe.
    ''' </summary>
    Public Shared Function EmpresasDe(c As ConexionesGuardadas.ConexionGuardada) As List(Of Empresa)
        Dim r As New List(Of Empresa)
        Using cn = Abrir(c, c.BaseDatos)
            ' to_regclass returns NULL for a missing table instead of raising an error. Databases
            ' without the enrolment table therefore give an empty list.
            If Not CBool(Escalar(cn, "SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL")) Then Return r
            Using cmd As New NpgsqlCommand(
                "SELECT esquema, nombre FROM global.sis_instalacion_empresas WHERE activo ORDER BY orden, nombre", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read() : r.Add(New Empresa With {.Esquema = rd.GetString(0), .Nombre = rd.GetString(1)}) : End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>
    ''' True si el usuario de <paramref name="c"/> es superusuario, puede crear roles o es
    ''' dueño de la base.
    ''' </summary>
    Public Shared Function UsuarioPuedeEscribir(c As ConexionesGuardadas.ConexionGuardada) As Boolean
        Using cn = Abrir(c, c.BaseDatos)
            Return CBool(Escalar(cn,
                "SELECT r.rolsuper OR r.rolcreaterole OR d.datdba = r.oid FROM pg_roles r, pg_database d " &
                "WHERE r.rolname = current_user AND d.datname = current_database()"))
        End Using
    End Function

    ''' <summary>
    ''' estado de una base destino: si existe, si es una copia (comentario de marca) y la
    ''' descripcion de lo que tiene dentro.
    ''' </summary>
    Public Class EstadoDestino
        Public Property Existe As Boolean
        Public Property EsCopia As Boolean
        Public Property Descripcion As String = ""
    End Class

    Public Shared Function EstadoCopia(nombre As String) As EstadoDestino
        Dim st As New EstadoDestino()
        Using cn = Abrir(ServicioComoConexion(), "postgres")
            ' COALESCE turns "no comment" into '' while "no such database" still gives no row.
            ' ExecuteScalar returns Nothing only in the second case, which is how Existe is
            ' decided.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(shobj_description(oid, 'pg_database'), '') FROM pg_database WHERE datname = @n", cn)
                cmd.Parameters.AddWithValue("@n", nombre)
                Dim r As Object = cmd.ExecuteScalar()
                If r Is Nothing Then Return st
                st.Existe = True
                Dim comentario As String = CStr(r)
                ' The comment has the form "TELTAREL-COPIA {json}". A received delivery carries
                ' "TELTAREL-ENTREGA", which does not match, so ComprobarDestino treats delivery
                ' databases as non-copies and never replaces them.
                st.EsCopia = comentario.StartsWith(Marca, StringComparison.Ordinal)
                If st.EsCopia Then
                    Try
                        Dim et As Etiqueta = JsonSerializer.Deserialize(Of Etiqueta)(
                            comentario.Substring(Marca.Length).Trim(), _json)
                        st.Descripcion = "traida el " & FechaTexto(et.Fecha) & ", " &
                            If(et.Alcance = AlcanceEmpresa, "empresa " & et.Esquema, "instalacion completa")
                    Catch
                        st.Descripcion = "copia anterior"
                    End Try
                End If
            End Using
        End Using
        Return st
    End Function

    ''' <summary>
    ''' True si este es un SERVIDOR LIMPIO que puede recibir un deploy: SIN LICENCIA y con su
    ''' base sin documentos ni movimientos (o sin base todavia). El motivo explica lo encontrado.
    ''' </summary>
    Public Shared Function ServidorLimpio() As (Limpio As Boolean, Motivo As String)
        Dim id As IdentidadInstalacion.DatosIdentidad = IdentidadInstalacion.Leer()
        ' Any licence series at all makes the server not clean, whatever its database holds.
        If id.Serie <> "" Then
            Return (False, $"ya tiene licencia ({id.Cliente}, serie {id.Serie})")
        End If
        Dim c As ConexionesGuardadas.ConexionGuardada = ServicioComoConexion()
        ' A server whose service database does not exist yet counts as clean.
        If Not BaseExiste(c, c.BaseDatos) Then _
            Return (True, $"la base {c.BaseDatos} del servicio todavia no existe")
        Dim mov As Long = MovimientosEn(c, c.BaseDatos)
        If mov > 0 Then
            ' Each table is counted only up to 1000 rows, so the figure is a floor. For example,
            ' one table with 5000 rows shows "1,000 o mas".
            Return (False, $"la base {c.BaseDatos} ya tiene documentos o movimientos ({mov:N0}{If(mov >= 1000, " o mas", "")})")
        End If
        Return (True, $"sin licencia, y la base {c.BaseDatos} no tiene ningun documento ni movimiento")
    End Function

    ''' <summary>
    ''' Como recibe esta maquina y por que (mismo criterio que <see cref="VerificarPuedeRecibir"/>).
    ''' </summary>
    Public Shared Function ComoRecibe() As (Cual As Recepcion, Motivo As String)
        ' Development is checked first. A development machine therefore always receives as a copy,
        ' and a master key given there is ignored.
        If IdentidadInstalacion.Leer().EsDesarrollo Then _
            Return (Recepcion.Copia, "maquina de DESARROLLO")
        Dim lim As (Limpio As Boolean, Motivo As String) = ServidorLimpio()
        Return (If(lim.Limpio, Recepcion.Entrega, Recepcion.Ninguna), lim.Motivo)
    End Function

    ''' <summary>
    ''' La base en la que una entrega se recibe sobre este servidor LIMPIO: el nombre que trae
    ''' la etiqueta o, si no trae, es historico (copia_) o pasa de 50, el deploy con el
    ''' prefijo teltarel_, con tope 50.
    ''' </summary>
    Public Shared Function NombreEntrega(et As Etiqueta) As String
        Dim b As String = If(et.BaseDatos, "").Trim()
        ' The origin's name is kept only if it is non-empty, lacks the old copia_ prefix and fits
        ' 50 characters. For example, "copia_x" is replaced by teltarel_ plus the normalized deploy
        ' name.
        If b <> "" AndAlso Not b.StartsWith(PrefijoBaseViejo, StringComparison.OrdinalIgnoreCase) AndAlso b.Length <= 50 Then Return b
        Dim n As String = Implementacion.Normalizar(et.Deploy)
        Dim nb As String = PrefijoBase & If(n = "", "entrega", n)
        If nb.Length > 50 Then nb = nb.Substring(0, 50).TrimEnd("_"c)
        Return nb
    End Function

    Private Shared Function BaseExiste(c As ConexionesGuardadas.ConexionGuardada, base As String) As Boolean
        Using cn = Abrir(c, "postgres")
            Using cmd As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = @n", cn)
                cmd.Parameters.AddWithValue("@n", base)
                Return cmd.ExecuteScalar() IsNot Nothing
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Documentos y movimientos en la base (hasta 1000 por tabla): cero si la base esta limpia.
    ''' </summary>
    Private Shared Function MovimientosEn(c As ConexionesGuardadas.ConexionGuardada, base As String) As Long
        Dim total As Long
        Using cn = Abrir(c, base)
            Dim tablas As New List(Of String)
            Using cmd As New NpgsqlCommand(
                "SELECT quote_ident(table_schema) || '.' || quote_ident(table_name) FROM information_schema.tables " &
                "WHERE table_name = ANY(@t) AND table_type = 'BASE TABLE'", cn)
                cmd.Parameters.AddWithValue("@t", TablasDeMovimientos)
                Using rd = cmd.ExecuteReader()
                    While rd.Read() : tablas.Add(rd.GetString(0)) : End While
                End Using
            End Using
            For Each t As String In tablas
                ' LIMIT 1000 inside the subquery stops counting early on large tables. The
                ' question is only whether there are any rows.
                total += CLng(Escalar(cn, $"SELECT count(*) FROM (SELECT 1 FROM {t} LIMIT 1000) x"))
            Next
        End Using
        Return total
    End Function

    ''' <summary>descripcion legible de lo que trae una etiqueta.</summary>
    Public Shared Function Describir(et As Etiqueta) As String
        Dim alcance As String = If(et.Alcance = AlcanceEmpresa, $"la empresa {et.Esquema} (+ global)", "la instalacion completa")
        Return $"{et.Deploy}: {alcance} de la base {et.BaseDatos} en {et.Host}, del {FechaTexto(et.Fecha)}" &
            If(et.Maquina = "", "", $", exportada en {et.Maquina}" &
                If(et.IdentidadOrigen = "", "", $" ({et.IdentidadOrigen})")) & "."
    End Function

    ''' <summary>
    ''' Lee la etiqueta de un .rpcopia; falla si el archivo no es una copia exportada por el Panel.
    ''' </summary>
    Public Shared Function LeerEtiqueta(archivo As String) As Etiqueta
        If Not File.Exists(archivo) Then Throw New FileNotFoundException("No existe el archivo: " & archivo)
        ' Only a non-ZIP file (InvalidDataException), a missing entry, or bad or foreign JSON is
        ' turned into the message below. Other I/O errors pass through as they are.
        Try
            Using zip As ZipArchive = ZipFile.OpenRead(archivo)
                Dim entrada As ZipArchiveEntry = zip.GetEntry(EntradaEtiqueta)
                ' Both entries must be present. A package with a label but no dump is rejected
                ' before any restore.
                If entrada Is Nothing OrElse zip.GetEntry(EntradaDatos) Is Nothing Then Throw New InvalidDataException()
                Using rd As New StreamReader(entrada.Open())
                    Dim et As Etiqueta = JsonSerializer.Deserialize(Of Etiqueta)(rd.ReadToEnd(), _json)
                    ' Formato must equal Marca, and Deploy is required because it names the copy
                    ' on the receiving side.
                    If et Is Nothing OrElse et.Formato <> Marca OrElse String.IsNullOrWhiteSpace(et.Deploy) Then
                        Throw New InvalidDataException()
                    End If
                    Return et
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is JsonException
            Throw New InvalidOperationException("Ese archivo no es una copia exportada por el Panel de TELTAREL (le falta su etiqueta).")
        End Try
    End Function

    ''' <summary>
    ''' EXPORTA el deploy <paramref name="origen"/> a <paramref name="archivo"/> (.rpcopia):
    ''' el volcado con sus claves y la etiqueta, con la serie de licencia que se indique.
    ''' </summary>
    Public Shared Function Exportar(origen As ConexionesGuardadas.ConexionGuardada, deploy As String, esquema As String,
                                    archivo As String, avance As Action(Of String),
                                    Optional serieLicencia As String = "") As String
        If String.IsNullOrWhiteSpace(deploy) Then _
            Throw New ArgumentException("Falta el nombre del deploy: es con el que se reconoce la copia del otro lado.")
        Dim volcado As String = ArchivoTemporal()
        Try
            Dim et As Etiqueta = Volcar(origen, deploy.Trim(), esquema, volcado, avance)
            et.IdentidadOrigen = IdentidadInstalacion.Leer().Rol
            ' The series is stored trimmed and in upper case, or empty when none is given.
            et.SerieLicencia = If(serieLicencia, "").Trim().ToUpperInvariant()
            If avance IsNot Nothing Then avance.Invoke("Armando el archivo...")
            ' ZipArchiveMode.Create refuses to open an existing file, so any earlier file at that
            ' path is removed first.
            If File.Exists(archivo) Then File.Delete(archivo)
            Using zip As ZipArchive = ZipFile.Open(archivo, ZipArchiveMode.Create)
                Using w As New StreamWriter(zip.CreateEntry(EntradaEtiqueta).Open())
                    w.Write(JsonSerializer.Serialize(et, _json))
                End Using
                ' The dump is already compressed by pg_dump -Z 6, so compressing it again would
                ' only cost time.
                zip.CreateEntryFromFile(volcado, EntradaDatos, CompressionLevel.NoCompression)
            End Using
            Bitacora("EXPORTAR", Describir(et) & " -> " & archivo)
            Return $"Exportado: {Describir(et)}" & Environment.NewLine &
                $"  Archivo: {archivo} ({Tamano(New FileInfo(archivo).Length)})." & Environment.NewLine &
                "  Trae la base tal cual, CON sus claves, como un respaldo: guardalo como tal. En desarrollo las claves se quitan al importarlo." &
                Environment.NewLine &
                "  Para recibirlo: Implementacion > Copias > Importar copia desde archivo -- en desarrollo cae en su copia; en un servidor limpio queda como su base de trabajo" &
                If(et.SerieLicencia = "", ".", $" y pide la licencia de la serie {et.SerieLicencia}.")
        Finally
            ' The temporary dump is removed whether the export succeeds or fails.
            BorrarSinError(volcado)
        End Try
    End Function

    ''' <summary>
    ''' TRAE el deploy <paramref name="origen"/> de la agenda a esta maquina, segun como
    ''' recibe: copia en desarrollo, entrega en un servidor limpio o produccion con clave maestra.
    ''' </summary>
    Public Shared Function Traer(origen As ConexionesGuardadas.ConexionGuardada, esquema As String, avance As Action(Of String),
                                 Optional serie As String = "", Optional clave As String = "",
                                 Optional confirmacion As String = "") As String
        ' This is decided before the long pg_dump, so a machine that cannot receive does nothing.
        Dim cual As Recepcion = VerificarPuedeRecibir(clave)
        If cual = Recepcion.Copia Then
            Dim copia As String = NombreCopia(origen.Nombre)
            ' The target is checked early to fail before dumping. RestaurarCopia checks it again,
            ' because it may change during the dump.
            ComprobarDestino(copia)
            ' Dumping a copy from this machine into itself would drop the source while restoring
            ' it.
            If String.Equals(origen.BaseDatos, copia, StringComparison.OrdinalIgnoreCase) AndAlso EsEstaMaquina(origen.Host) Then _
                Throw New InvalidOperationException(
                    $"El deploy '{origen.Nombre}' apunta a su propia copia ({copia}): no se trae sobre si misma.")
        ElseIf String.Equals(origen.BaseDatos, ServicioRp.LeerConexion().BaseDatos, StringComparison.OrdinalIgnoreCase) AndAlso
               EsEstaMaquina(origen.Host) Then
            ' A delivery or production receive from this server's own service database would
            ' replace it with itself.
            Throw New InvalidOperationException(
                $"'{origen.Nombre}' es la base de este mismo servidor: una entrega se trae de otra maquina.")
        End If
        Dim volcado As String = ArchivoTemporal()
        Try
            ' Traer labels the dump with the agenda entry's name, so NombreCopia(et.Deploy) later
            ' resolves to the same database checked above.
            Dim et As Etiqueta = Volcar(origen, origen.Nombre, esquema, volcado, avance)
            If cual = Recepcion.Entrega Then
                et.SerieLicencia = If(serie, "").Trim().ToUpperInvariant()
                Return RestaurarEntrega(volcado, et, avance, "ENTREGA (TRAER)")
            End If
            If cual = Recepcion.Produccion Then
                Return RestaurarEnProduccion(volcado, et, confirmacion, avance, "SUBIR A PRODUCCION (TRAER)")
            End If
            Return RestaurarCopia(volcado, et, avance, "TRAER")
        Finally
            BorrarSinError(volcado)
        End Try
    End Function

    ''' <summary>
    ''' IMPORTA un .rpcopia a esta maquina, con el mismo criterio que <see cref="Traer"/>.
    ''' </summary>
    Public Shared Function ImportarArchivo(archivo As String, avance As Action(Of String),
                                           Optional serie As String = "", Optional clave As String = "",
                                           Optional confirmacion As String = "") As String
        Dim cual As Recepcion = VerificarPuedeRecibir(clave)
        Dim et As Etiqueta = LeerEtiqueta(archivo)
        If cual = Recepcion.Copia Then ComprobarDestino(NombreCopia(et.Deploy))
        ' A series given here overrides the one in the file, and an empty one keeps it. Traer, by
        ' contrast, always replaces the series, even with an empty one.
        If Not String.IsNullOrWhiteSpace(serie) Then et.SerieLicencia = serie.Trim().ToUpperInvariant()
        Dim volcado As String = ArchivoTemporal()
        Try
            If avance IsNot Nothing Then avance.Invoke("Sacando el volcado del archivo...")
            Using zip As ZipArchive = ZipFile.OpenRead(archivo)
                ' The dump is extracted over the fresh temporary path. The true flag only covers
                ' the case of that path already existing.
                zip.GetEntry(EntradaDatos).ExtractToFile(volcado, True)
            End Using
            If cual = Recepcion.Entrega Then
                Return RestaurarEntrega(volcado, et, avance, "ENTREGA (IMPORTAR) " & archivo)
            End If
            If cual = Recepcion.Produccion Then
                Return RestaurarEnProduccion(volcado, et, confirmacion, avance, "SUBIR A PRODUCCION (IMPORTAR) " & archivo)
            End If
            Return RestaurarCopia(volcado, et, avance, "IMPORTAR " & archivo)
        Finally
            BorrarSinError(volcado)
        End Try
    End Function

    ''' <summary>True si <paramref name="host"/> apunta a esta maquina.</summary>
    Friend Shared Function EsEstaMaquina(host As String) As Boolean
        Dim h As String = If(host, "").Trim()
        ' An empty host counts as this machine, along with the loopback names and addresses.
        If h = "" OrElse h = "127.0.0.1" OrElse h.Equals("localhost", StringComparison.OrdinalIgnoreCase) OrElse h = "::1" Then Return True
        If h.Equals(Environment.MachineName, StringComparison.OrdinalIgnoreCase) Then Return True
        Try
            ' If local addresses cannot be listed, the host is taken as remote.
            Return ServicioRp.DireccionesLocales().Any(Function(x) x.Ip = h)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Verifica que esta maquina puede recibir un deploy y devuelve como: en desarrollo como
    ''' copia, en un servidor LIMPIO como entrega; en produccion solo con la clave maestra.
    ''' </summary>
    Private Shared Function VerificarPuedeRecibir(Optional clave As String = "") As Recepcion
        Dim que As (Cual As Recepcion, Motivo As String) = ComoRecibe()
        ' The master key is consulted only when the machine would otherwise refuse. A wrong key
        ' throws instead of falling through to the refusal message.
        If que.Cual = Recepcion.Ninguna AndAlso Not String.IsNullOrEmpty(clave) Then
            If Not ClaveMaestra.Coincide(clave) Then _
                Throw New InvalidOperationException("Clave maestra incorrecta: no se sube nada.")
            Return Recepcion.Produccion
        End If
        If que.Cual = Recepcion.Ninguna Then
            Dim id As IdentidadInstalacion.DatosIdentidad = IdentidadInstalacion.Leer()
            Throw New InvalidOperationException(
                "Esta maquina es de PRODUCCION" &
                If(id.Cliente = "", "", " (" & id.Cliente & ")") &
                " y " & que.Motivo & ": aqui no se recibe nada. Recibe la maquina de desarrollo " &
                "(en su copia) o un servidor LIMPIO: sin licencia y sin ningun documento ni movimiento.")
        End If
        Return que.Cual
    End Function

    ''' <summary>Error si la base <paramref name="destino"/> ya existe y no es una copia.</summary>
    Private Shared Sub ComprobarDestino(destino As String)
        Dim e As EstadoDestino = EstadoCopia(destino)
        If e.Existe AndAlso Not e.EsCopia Then _
            Throw New InvalidOperationException(
                $"La base local {destino} existe y NO es una copia de un deploy: no se toca. Si de verdad sobra, renombrala o borrala a mano.")
    End Sub

    ''' <summary>
    ''' Saca el deploy <paramref name="origen"/> a disco (pg_dump, formato custom), con las
    ''' tablas de sesiones y licencias sin datos. <paramref name="deploy"/> es el nombre por
    ''' el que el otro lado reconoce la copia; <paramref name="avance"/> informa el progreso.
    ''' Devuelve la etiqueta del volcado.
    ''' </summary>
    Friend Shared Function Volcar(origen As ConexionesGuardadas.ConexionGuardada,
            deploy As String, esquema As String, destino As String,
            avance As Action(Of String)) As Etiqueta
        Dim esq As String = esquema
        Dim dump As String = HerramientaPg("pg_dump.exe")
        If dump Is Nothing _
            Then Throw New InvalidOperationException(
                "No se encontro pg_dump.exe (C:\Program Files\PostgreSQL\<version>\bin).")
        esq = If(esq, "").Trim()
        ' confirmar que la empresa esta inscrita en la base
        If avance IsNot Nothing Then avance.Invoke($"Conectando con {origen.BaseDatos} en {origen.Host}...")
        Dim empresas As List(Of Empresa) = EmpresasDe(origen)
        If esq <> "" AndAlso Not empresas.Any(Function(x) String.Equals(x.Esquema, esq, StringComparison.OrdinalIgnoreCase)) _
            Then Throw New InvalidOperationException(
                $"La empresa '{esq}' no esta inscrita en {origen.BaseDatos}.")
        ' tablas SIN DATOS: la estructura, sin las sesiones del origen
        Dim args As String = $"-h {Q(origen.Host)} -p {Puerto(origen)} -U {Q(origen.Usuario)} " &
            $"-d {Q(origen.BaseDatos)} " &
            If(esq = "", "", $"-n {Q(esq)} -n global ") &
            String.Concat(TablasSinDatos.Select(Function(t) $"--exclude-table-data={Q("*." & t)} ")) &
            $"-Fc -Z 6 --no-owner --no-acl --encoding=UTF8 -f {Q(destino)}"
        ' The arguments above use "*.table" with --exclude-table-data. That keeps the structure of
        ' the session and licence tables in every schema but none of their rows. -Fc is required
        ' for pg_restore -j, and -Z 6 already compresses, which is why the ZIP stores this file
        ' uncompressed.
        Dim pg As (Codigo As Integer, Salida As String) = Correr(
            dump, args, origen.Password, avance, $"Leyendo {origen.BaseDatos} de {origen.Host} (pg_dump)")
        If pg.Codigo <> 0 _
            Then Throw New InvalidOperationException("pg_dump no pudo leer el deploy: " & Recortar(pg.Salida))
        Dim et As New Etiqueta With {
            .Deploy = deploy, .Host = origen.Host, .BaseDatos = origen.BaseDatos,
            .Alcance = If(esq = "", AlcanceCompleta, AlcanceEmpresa), .Esquema = esq,
            .Esquemas = If(esq = "", empresas.Select(Function(x) x.Esquema).ToList(), New List(Of String) From {esq})}
        et.Fecha = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        et.Maquina = Environment.MachineName
        et.Usuario = Environment.UserDomainName & "\" & Environment.UserName
        et.VersionPanel = VersionPanel()
        Return et
    End Function

    ''' <summary>
    ''' Guarda la COPIA (solo en DESARROLLO): restaura el volcado en una base nueva, le quita
    ''' las claves externas, le pone la marca y reemplaza la copia anterior; despues la agrega
    ''' a la agenda. Si algo falla, la base a medio hacer se borra.
    ''' </summary>
    Private Shared Function RestaurarCopia(volcado As String, et As Etiqueta, avance As Action(Of String),
                                           operacion As String) As String
        ' This is checked again without a key. Only a machine still in development passes, even if
        ' the state changed since Traer or ImportarArchivo checked.
        If VerificarPuedeRecibir() <> Recepcion.Copia _
            Then Throw New InvalidOperationException(
                "Una copia solo se guarda en la maquina de desarrollo.")
        Dim local As ConexionesGuardadas.ConexionGuardada = ServicioComoConexion()
        Dim copia As String = NombreCopia(et.Deploy)
        ComprobarDestino(copia)
        ' The restore goes into a side database, so the existing copy stays usable until the new
        ' one is complete.
        Dim nueva As String = copia & "__nueva"
        Dim st As Stopwatch = Stopwatch.StartNew()
        Dim quitadas As List(Of String)
        Dim errs As Integer
        Try
            ' 1) crear la base nueva y restaurar
            errs = CrearYRestaurar(local, nueva, volcado, et, avance)
            ' 2) quitar las claves externas
            If avance IsNot Nothing Then avance.Invoke("Quitando las claves externas...")
            quitadas = QuitarClaves(local, nueva, False)
            ' 3) empresa sola: solo ella queda activa
            If et.Alcance = AlcanceEmpresa Then DejarSoloLaEmpresa(local, nueva, et.Esquema)
            ' 4) la etiqueta en el comentario de la base, y reemplazar la copia anterior
            Using cn = Abrir(local, "postgres")
                Dim comentario As String = Marca & " " & JsonSerializer.Serialize(et)
                ' Single quotes are doubled because the JSON can carry apostrophes from the deploy
                ' name or host.
                Ej(cn, $"COMMENT ON DATABASE {QI(nueva)} IS '{comentario.Replace("'", "''")}'")
                If avance IsNot Nothing Then avance.Invoke("Reemplazando la copia anterior...")
                ' This is checked again right before the drop, because a non-copy database could
                ' have taken the name during the restore.
                ComprobarDestino(copia)
                ' WITH (FORCE) ends open sessions on the old copy. DROP DATABASE cannot run in a
                ' transaction, so the drop and the rename are separate statements.
                Ej(cn, $"DROP DATABASE IF EXISTS {QI(copia)} WITH (FORCE)")
                Ej(cn, $"ALTER DATABASE {QI(nueva)} RENAME TO {QI(copia)}")
            End Using
        Catch
            ' no se deja una base a medio llenar
            Try
                ' Only the side database is dropped. The previous copy is left as it was.
                Using cn = Abrir(local, "postgres")
                    Ej(cn, $"DROP DATABASE IF EXISTS {QI(nueva)} WITH (FORCE)")
                End Using
            Catch
            End Try
            Throw
        End Try
        ' 5) la entrada de la agenda con el nombre del deploy y el sufijo " (local)"
        Dim nombre As String = et.Deploy & SufijoAgenda
        Dim pista As String =
            $"  Para trabajar en ella: en la pantalla principal del Panel elige ""{nombre}"" en la agenda y guarda y reinicia."
        Try
            ' The active entry is read before saving and activated again afterwards, so adding the
            ' copy leaves the user on the entry they had.
            Dim activa As String = ConexionesGuardadas.Cargar().Activa
            ConexionesGuardadas.GuardarConexion(New ConexionesGuardadas.ConexionGuardada With {
                .Nombre = nombre, .Host = local.Host, .PuertoBd = local.PuertoBd,
                .Usuario = local.Usuario, .Password = local.Password, .BaseDatos = copia,
                .Esquema = If(et.Esquema <> "", et.Esquema, If(et.Esquemas.Count > 0, et.Esquemas(0), "")),
                .Url = local.Url, .PuertoHttp = local.PuertoHttp}, "")
            If Not String.IsNullOrWhiteSpace(activa) Then ConexionesGuardadas.Activar(activa)
        Catch ex As Exception
            ' A failure to update the agenda does not undo the database. It only changes the hint
            ' shown to the user.
            pista = "  No se pudo agregar a la agenda (" & ex.Message & "); la base " & copia & " si quedo."
        End Try
        Bitacora(operacion, $"{Describir(et)} -> {copia}; claves quitadas: " &
            $"{If(quitadas.Count = 0, "ninguna", String.Join(", ", quitadas))}")
        Return $"Copia lista en {Implementacion.Tiempo(st.Elapsed)}: base local {copia}." & Environment.NewLine &
            $"  De: {Describir(et)}" & Environment.NewLine &
            $"  Claves externas quitadas: {If(quitadas.Count = 0, "ninguna (no traia)", String.Join(", ", quitadas))}." &
            Environment.NewLine &
            If(errs > 0, $"  pg_restore: {errs} aviso(s) de objetos que ya existian (extensiones), sin efecto." & Environment.NewLine, "") &
            pista
    End Function

    ''' <summary>
    ''' Recibe una entrega (<paramref name="volcado"/>) como TRABAJO REAL en un servidor
    ''' limpio. Llega CON sus claves externas; se quitan las sesiones y la licencia del
    ''' origen. Despues el servicio pasa a trabajar sobre ella y, si trae serie, se activa
    ''' (<see cref="ActivarServidor"/>).
    ''' </summary>
    Private Shared Function RestaurarEntrega(volcado As String, et As Etiqueta, avance As Action(Of String),
                                             operacion As String) As String
        If VerificarPuedeRecibir() <> Recepcion.Entrega _
            Then Throw New InvalidOperationException(
                "Esta maquina ya no esta limpia: no se recibe una entrega.")
        Dim local As ConexionesGuardadas.ConexionGuardada = ServicioComoConexion()
        Dim nombreBase As String = NombreEntrega(et)
        ' An existing database with this name is accepted only if it has no movements, and it is
        ' then replaced.
        If BaseExiste(local, nombreBase) AndAlso MovimientosEn(local, nombreBase) > 0 _
            Then Throw New InvalidOperationException(
                $"La base {nombreBase} ya existe en este servidor y tiene movimientos: no se toca.")
        Dim nueva As String = nombreBase & "__nueva"
        Dim st As Stopwatch = Stopwatch.StartNew()
        Dim quitadas As List(Of String)
        Dim errs As Integer
        Try
            errs = CrearYRestaurar(local, nueva, volcado, et, avance)
            ' quitar las sesiones y la licencia del origen
            If avance IsNot Nothing Then avance.Invoke("Quitando las sesiones y la licencia del origen...")
            quitadas = QuitarClaves(local, nueva, True)
            If et.Alcance = AlcanceEmpresa Then DejarSoloLaEmpresa(local, nueva, et.Esquema)
            Using cn = Abrir(local, "postgres")
                Dim comentario As String = MarcaEntrega & " " & JsonSerializer.Serialize(et)
                Ej(cn, $"COMMENT ON DATABASE {QI(nueva)} IS '{comentario.Replace("'", "''")}'")
                If avance IsNot Nothing Then avance.Invoke("Poniendola en su lugar...")
                ' se vuelve a revisar justo antes de ocupar el nombre
                If BaseExiste(local, nombreBase) AndAlso MovimientosEn(local, nombreBase) > 0 _
                    Then Throw New InvalidOperationException(
                        $"La base {nombreBase} registro movimientos mientras se recibia: no se toca.")
                ' la base que haya ocupando el lugar se suprime, la nueva toma su nombre
                Ej(cn, $"DROP DATABASE IF EXISTS {QI(nombreBase)} WITH (FORCE)")
                Ej(cn, $"ALTER DATABASE {QI(nueva)} RENAME TO {QI(nombreBase)}")
            End Using
        Catch
            ' no se deja una base a medio llenar
            Try
                Using cn = Abrir(local, "postgres")
                    Ej(cn, $"DROP DATABASE IF EXISTS {QI(nueva)} WITH (FORCE)")
                End Using
            Catch
            End Try
            Throw
        End Try
        ' la conexion del servicio pasa a la base recibida
        Dim esquema As String = If(et.Esquema <> "", et.Esquema, If(et.Esquemas.Count > 0, et.Esquemas(0), ""))
        Dim c As ServicioRp.DatosConexion = ServicioRp.LeerConexion()
        c.BaseDatos = nombreBase : c.Esquema = esquema
        ' The service connection is switched before the agenda is updated and before the service
        ' starts. If the start fails, the connection still points to the received database.
        ServicioRp.GuardarConexion(c)
        ' la agenda, con el deploy recibido como entrada activa
        Try
            ConexionesGuardadas.GuardarConexion(New ConexionesGuardadas.ConexionGuardada With {
                .Nombre = et.Deploy, .Host = local.Host, .PuertoBd = local.PuertoBd,
                .Usuario = local.Usuario, .Password = local.Password, .BaseDatos = nombreBase,
                .Esquema = esquema, .Url = local.Url, .PuertoHttp = local.PuertoHttp}, "")
            ' Agenda errors are ignored here. The service connection above is what the server
            ' uses.
            ConexionesGuardadas.Activar(et.Deploy)
        Catch
        End Try
        ' preparar la base y arrancar el servicio sobre ella
        Dim servicioOk As Boolean = False
        Dim antesDeServicio As String
        Try
            Implementacion.PrepararBase(avance)
            Implementacion.ArrancarServicio(nombreBase, avance)
            servicioOk = True
            antesDeServicio = $"  Servicio: trabajando sobre {nombreBase}" & If(esquema = "", ".", $" (empresa {esquema}).")
        Catch ex As Exception
            antesDeServicio = $"  Servicio: la conexion quedo en {nombreBase}, pero no contesto ({ex.GetBaseException().Message}). Revisalo en la pantalla principal."
        End Try
        ' activar con la serie del contrato, solo si el servicio contesta
        Dim activacion As String
        ' Activation goes through the service's HTTP API, so it is attempted only with a series
        ' and only after the service answered.
        If String.IsNullOrWhiteSpace(et.SerieLicencia) Then
            activacion = "  Activacion: no se dio la serie del contrato. Activalo en Implementacion > Activar servidor."
        ElseIf Not servicioOk Then
            activacion = "  Activacion: pendiente hasta que el servicio conteste (Implementacion > Activar servidor)."
        Else
            Try
                If avance IsNot Nothing Then avance.Invoke("Activando el servidor con la serie " & et.SerieLicencia & "...")
                ' Item2 is the display text. Its line breaks are flattened so it fits on the one
                ' "Activacion:" line.
                activacion = "  Activacion: " & ActivarServidor(et.SerieLicencia).Item2.Replace(Environment.NewLine, " ")
            Catch ex As Exception
                activacion = $"  Activacion: NO se hizo ({ex.GetBaseException().Message}). Activalo en Implementacion > Activar servidor."
            End Try
        End If
        Bitacora(operacion, $"{Describir(et)} -> {nombreBase} (ENTREGA); quitado: " &
            $"{If(quitadas.Count = 0, "nada", String.Join(", ", quitadas))}")
        Return $"Entrega lista en {Implementacion.Tiempo(st.Elapsed)}: este servidor trabaja ahora sobre {nombreBase}." &
            Environment.NewLine & $"  De: {Describir(et)}" & Environment.NewLine &
            "  Llego con sus claves externas; se quitaron las sesiones y la licencia del origen" &
            If(quitadas.Count = 0, ".", $" ({String.Join(", ", quitadas)}).") & Environment.NewLine &
            If(errs > 0, $"  pg_restore: {errs} aviso(s) de objetos que ya existian (extensiones), sin efecto." & Environment.NewLine, "") &
            antesDeServicio & Environment.NewLine & activacion
    End Function

    ''' <summary>
    ''' pg_restore de <paramref name="volcado"/> en una base NUEVA <paramref name="nueva"/>
    ''' sobre el servidor <paramref name="local"/>. Para una empresa sola crea antes las
    ''' extensiones que necesita. Devuelve los avisos de objetos que ya existian; cualquier
    ''' otro error lanza una excepcion.
    ''' </summary>
    Private Shared Function CrearYRestaurar(local As ConexionesGuardadas.ConexionGuardada,
            nueva As String, volcado As String, et As Etiqueta, avance As Action(Of String)) As Integer
        Dim rest As String = HerramientaPg("pg_restore.exe")
        If rest Is Nothing _
            Then Throw New InvalidOperationException(
                "No se encontro pg_restore.exe (C:\Program Files\PostgreSQL\<version>\bin).")
        If avance IsNot Nothing Then avance.Invoke($"Creando la base {nueva}...")
        Using cn = Abrir(local, "postgres")
            ' This drops any "__nueva" database left by an earlier run that died halfway, so that
            ' CREATE DATABASE below does not fail on the name.
            Ej(cn, $"DROP DATABASE IF EXISTS {QI(nueva)} WITH (FORCE)")
            ' TEMPLATE template0 starts the database empty, without anything added to template1.
            ' That also allows UTF8 even when template1 has another encoding.
            Ej(cn, $"CREATE DATABASE {QI(nueva)} ENCODING 'UTF8' TEMPLATE template0")
        End Using
        ' empresa: las extensiones en la base nueva
        If et.Alcance = AlcanceEmpresa Then
            Using cn = Abrir(local, nueva)
                ' For a single company these extensions exist in public before the restore. The
                ' restore's own CREATE EXTENSION lines then come back as "already exists" notices,
                ' which CrearYRestaurar counts instead of failing.
                For Each ext As String In {"citext", "unaccent", "pg_trgm", "pgcrypto"}
                    Ej(cn, $"CREATE EXTENSION IF NOT EXISTS {ext} SCHEMA public")
                Next
            End Using
        End If
        ' -j 4 restores with four parallel jobs, which pg_restore allows only for the custom
        ' format written by Volcar. --no-owner and --no-acl make every object belong to the local
        ' user instead of the origin's roles.
        Dim r As (Codigo As Integer, Salida As String) = Correr(rest,
            $"-h {Q(local.Host)} -p {Puerto(local)} -U {Q(local.Usuario)} -d {Q(nueva)} --no-owner --no-acl -j 4 {Q(volcado)}",
            local.Password, avance, $"Restaurando en {nueva} (pg_restore)")
        ' The classification depends on LC_MESSAGES=C being set in Correr, which gives English
        ' "error:" lines. Every "error:" line is either a harmless "already exists" notice or a
        ' real error. Any real error throws. A non-zero exit with only notices is accepted, and
        ' the number of notices is returned.
        Dim lineas As String() = r.Salida.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim errores As List(Of String) = lineas.Where(Function(l) l.Contains("error:") AndAlso Not EsAvisoInofensivo(l)).ToList()
        Dim avisos As Integer = lineas.Count(Function(l) l.Contains("error:") AndAlso EsAvisoInofensivo(l))
        If errores.Count > 0 _
            Then Throw New InvalidOperationException(
                $"pg_restore tuvo {errores.Count} error(es); lo recibido se descarto:" & Environment.NewLine &
                Recortar(String.Join(Environment.NewLine, errores)))
        ' Example: exit code 1 with two "already exists" lines gives no exception and a return of
        ' 2. Exit code 1 with no "error:" lines at all throws, showing the last 1500 characters of
        ' the output.
        If r.Codigo <> 0 AndAlso avisos = 0 _
            Then Throw New InvalidOperationException(
                "pg_restore termino con codigo " & CStr(r.Codigo) & ": " & Recortar(r.Salida))
        Return avisos
    End Function

    ''' <summary>
    ''' Activa este servidor con la serie dada, por la API del servicio (lo mismo que
    ''' Implementacion > Activar servidor). Devuelve si quedo al dia y un texto para mostrar.
    ''' </summary>
    Public Shared Function ActivarServidor(serie As String) As (AlDia As Boolean, Texto As String)
        Dim api As New PanelApi(ServicioRp.PuertoHttp(), "", 0)
        Dim resp As EstadoActivacionServidor = api.Postear(Of EstadoActivacionServidor)(
            "/api/sistema/licencia/activacion/activar", New Dictionary(Of String, String) From {{"Serie", If(serie, "").Trim()}})
        ' Only the state AL_DIA, in any letter case, counts as up to date.
        Dim alDia As Boolean = String.Equals(resp.Estado, "AL_DIA", StringComparison.OrdinalIgnoreCase)
        Bitacora("ACTIVAR", $"serie {If(serie, "")}: {resp.Estado} -- {resp.Accion}")
        Return (alDia, (If(resp.Accion = "", "", resp.Accion & Environment.NewLine) &
                       $"Estado: {resp.Estado}. {resp.Mensaje}"))
    End Function

    ''' <summary>
    ''' SUBIR A PRODUCCION con clave maestra: sustituye la base del servicio por la recibida.
    ''' <para>Exige escribir el nombre de la base que se reemplaza y una instalacion COMPLETA.
    ''' Primero respalda la base actual; luego restaura en una base nueva, detiene el
    ''' servicio, cambia las bases y lo vuelve a arrancar.</para>
    ''' </summary>
    Private Shared Function RestaurarEnProduccion(volcado As String, et As Etiqueta, confirmacion As String,
                                                  avance As Action(Of String), operacion As String) As String
        Dim local As ConexionesGuardadas.ConexionGuardada = ServicioComoConexion()
        Dim prod As String = local.BaseDatos
        ' la confirmacion: el nombre de la base que se reemplaza, escrito a mano
        If Not String.Equals(If(confirmacion, "").Trim(), prod, StringComparison.OrdinalIgnoreCase) _
            Then Throw New InvalidOperationException(
                $"Para subir a produccion hay que escribir el nombre de la base que se reemplaza: {prod}.")
        ' A single company is refused here before the backup is taken, so nothing runs for it.
        If et.Alcance <> AlcanceCompleta _
            Then Throw New InvalidOperationException(
                "A produccion solo sube una instalacion COMPLETA: una empresa sola dejaria sin las demas a la base que se reemplaza.")
        Dim dump As String = HerramientaPg("pg_dump.exe")
        If dump Is Nothing _
            Then Throw New InvalidOperationException(
                "No se encontro pg_dump.exe: sin respaldo no se reemplaza nada.")
        Dim st As Stopwatch = Stopwatch.StartNew()
        ' 1) respaldo de la base que se reemplaza; sin el no se toca nada
        Dim carpeta As String = CarpetaMaquina.Carpeta("respaldos")
        Directory.CreateDirectory(carpeta)
        ' The timestamp has seconds, so repeated attempts do not overwrite each other's backups.
        Dim respaldo As String = Path.Combine(carpeta,
            $"antes_de_subir_{prod}_{DateTime.Now:yyyyMMdd_HHmmss}.backup")
        Dim r As (Codigo As Integer, Salida As String) = Correr(dump,
            $"-h {Q(local.Host)} -p {Puerto(local)} -U {Q(local.Usuario)} -d {Q(prod)} " &
            $"-Fc -Z 6 --no-owner --no-acl --encoding=UTF8 -f {Q(respaldo)}",
            local.Password, avance, $"Respaldando {prod} antes de reemplazarla (pg_dump)")
        ' The file is also checked for existence, not only the exit code. Without a backup nothing
        ' below runs.
        If r.Codigo <> 0 OrElse Not File.Exists(respaldo) _
            Then Throw New InvalidOperationException(
                $"No se pudo respaldar {prod}; no se toco nada: " & Recortar(r.Salida))
        ' 2) restaurar lo recibido en una base nueva
        Dim nueva As String = prod & "__nueva"
        Dim quitadas As List(Of String)
        Dim errs As Integer
        Try
            errs = CrearYRestaurar(local, nueva, volcado, et, avance)
            If avance IsNot Nothing Then avance.Invoke("Quitando las sesiones y la licencia del origen...")
            quitadas = QuitarClaves(local, nueva, True)
            Using cn = Abrir(local, "postgres")
                Ej(cn, $"COMMENT ON DATABASE {QI(nueva)} IS '{(MarcaEntrega & " " &
                    JsonSerializer.Serialize(et)).Replace("'", "''")}'")
            End Using
        Catch
            ' no se deja una base a medio llenar ocupando un nombre
            Try
                Using cn = Abrir(local, "postgres")
                    Ej(cn, $"DROP DATABASE IF EXISTS {QI(nueva)} WITH (FORCE)")
                End Using
            Catch
            End Try
            Throw
        End Try
        ' 3) detener el servicio y cambiar las bases
        If avance IsNot Nothing Then avance.Invoke("Deteniendo el servicio para cambiar la base...")
        ' The service is stopped before its database is dropped, so it does not work on a database
        ' that disappears.
        ServicioRp.Detener(90)
        Using cn = Abrir(local, "postgres")
            ' DROP DATABASE cannot run in a transaction, so these two statements are separate. The
            ' backup from step 1 holds the data that was replaced.
            Ej(cn, $"DROP DATABASE IF EXISTS {QI(prod)} WITH (FORCE)")
            Ej(cn, $"ALTER DATABASE {QI(nueva)} RENAME TO {QI(prod)}")
        End Using
        ' 4) si el esquema del servicio no viene en lo recibido, se toma el primero
        Dim c As ServicioRp.DatosConexion = ServicioRp.LeerConexion()
        ' The service keeps its company if the received database has it. Otherwise it takes the
        ' first enrolled one, or "" when there is none.
        If Not et.Esquemas.Any(Function(x) String.Equals(x, c.Esquema, StringComparison.OrdinalIgnoreCase)) _
            Then c.Esquema = If(et.Esquemas.Count > 0, et.Esquemas(0), "")
        ServicioRp.GuardarConexion(c)
        Dim antesDeServicio As String
        Try
            Implementacion.PrepararBase(avance)
            Implementacion.ArrancarServicio(prod, avance)
            antesDeServicio = $"  Servicio: trabajando sobre {prod}" & If(c.Esquema = "", ".", $" (empresa {c.Esquema}).")
        Catch ex As Exception
            antesDeServicio = $"  Servicio: la base quedo, pero no contesto ({ex.GetBaseException().Message}). Revisalo en la pantalla principal."
        End Try
        Bitacora(operacion, $"{Describir(et)} -> {prod} (PRODUCCION, con clave maestra); " &
            $"respaldo previo {respaldo}")
        Return $"Subida a produccion en {Implementacion.Tiempo(st.Elapsed)}: {prod} quedo reemplazada." &
            Environment.NewLine & $"  De: {Describir(et)}" & Environment.NewLine &
            $"  Respaldo de la que se reemplazo: {respaldo} ({Tamano(New FileInfo(respaldo).Length)})." &
            Environment.NewLine &
            "  Llego con sus claves externas; se quitaron las sesiones y la licencia del origen" &
            If(quitadas.Count = 0, ".", $" ({String.Join(", ", quitadas)}).") & Environment.NewLine &
            If(errs > 0, $"  pg_restore: {errs} aviso(s) de objetos que ya existian (extensiones), sin efecto." & Environment.NewLine, "") &
            antesDeServicio
    End Function

    ''' <summary>
    ''' Si la base de <paramref name="c"/> se puede BORRAR: nunca postgres ni las plantillas,
    ''' solo en esta maquina y si no es la base del servicio. Devuelve (se puede, motivo si
    ''' no, tamano de la base si si).
    ''' </summary>
    Public Shared Function RevisarBorrado(c As ConexionesGuardadas.ConexionGuardada) _
        As (Se As Boolean, Motivo As String, Tamano As String)
        Dim base As String = If(c.BaseDatos, "").Trim()
        ' The maintenance database and the templates are never offered for deletion, whatever the
        ' letter case.
        If base = "" OrElse (New String() {"postgres", "template0", "template1"}).Contains(base.ToLowerInvariant()) _
            Then Return (False, "esa conexion no tiene una base que se pueda borrar", "")
        If Not EsEstaMaquina(c.Host) _
            Then Return (False, $"la base vive en otro servidor ({c.Host}): desde aqui solo se quita de la agenda", "")
        ' The service's own database is refused even if the agenda entry is not active.
        If ServicioUsa(base) _
            Then Return (False, $"el servidor de esta maquina trabaja sobre {base}; primero cambialo a otra base", "")
        Using cn = Abrir(c, "postgres")
            Using cmd As New NpgsqlCommand("SELECT pg_size_pretty(pg_database_size(datname)) FROM pg_database WHERE datname = @n", cn)
                cmd.Parameters.AddWithValue("@n", base)
                Dim t As Object = cmd.ExecuteScalar()
                ' No row means the database was dropped elsewhere after the agenda entry was made.
                If t Is Nothing _
                    Then Return (False, $"la base {base} ya no existe", "")
                Return (True, "", CStr(t))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' BORRA la base de una conexion de la agenda en ESTA maquina y quita la entrada de la
    ''' agenda. Exige la CLAVE MAESTRA, que se verifica primero.
    ''' </summary>
    Public Shared Function BorrarBaseDeConexion(c As ConexionesGuardadas.ConexionGuardada, clave As String) As String
        ' The key is checked before RevisarBorrado, so a wrong key learns nothing about the
        ' database.
        If Not ClaveMaestra.Coincide(clave) Then _
            Throw New InvalidOperationException("Clave maestra incorrecta: no se borro nada.")
        Dim r = RevisarBorrado(c)
        If Not r.Se Then Throw New InvalidOperationException("No se borra: " & r.Motivo & ".")
        Dim base As String = c.BaseDatos.Trim()
        Using cn = Abrir(c, "postgres")
            Ej(cn, $"DROP DATABASE {QI(base)} WITH (FORCE)")
            ' el rol teltarel_rep_<base> ya no tiene base
            Try : Ej(cn, "DROP ROLE IF EXISTS " & QI("teltarel_rep_" & base)) : Catch : End Try
        End Using
        ' The agenda entry is removed only after the DROP succeeded. If the DROP fails, the entry
        ' stays.
        ConexionesGuardadas.Eliminar(c.Nombre)
        Bitacora("BORRAR BASE", $"{c.Nombre}: base {base} ({r.Tamano}) en {c.Host}, y su entrada de la agenda")
        Return $"Se borro la base {base} ({r.Tamano}) y ""{c.Nombre}"" salio de la agenda."
    End Function

    Friend Shared Function EsAvisoInofensivo(linea As String) As Boolean
        ' Both the English and the Spanish forms are matched. Correr forces English for
        ' pg_restore, and the Spanish one covers servers with Spanish messages.
        Return linea.Contains("already exists") OrElse linea.Contains("ya existe")
    End Function

    ''' <summary>
    ''' Quita de la base las claves e integraciones externas: todas por omision o, con
    ''' <paramref name="soloLicencia"/>, solo la activacion de la licencia. Tablas y columnas
    ''' que el esquema no trae se omiten; las tablas de sesiones y licencias se VACIAN.
    ''' Devuelve lo tocado, con el total de renglones.
    ''' </summary>
    Friend Shared Function QuitarClaves(local As ConexionesGuardadas.ConexionGuardada, base As String, Optional soloLicencia As Boolean = False) As List(Of String)
        ' With soloLicencia only the licence activation rows are neutralized. The session and
        ' licence tables are still emptied in both modes.
        Dim claves As (Tabla As String, LLave As String, ValorNeutral As String)() =
            If(soloLicencia, ClavesExternas.Where(Function(k) k.Tabla = "sis_licencia_activacion").ToArray(), ClavesExternas)
        Dim c As New Dictionary(Of String, Long)
        Using cn = Abrir(local, base)
            Dim cols As New List(Of (Esquema As String, Tabla As String, LLave As String, Anulable As Boolean))
            ' The pattern 'pg\_%' escapes the underscore so only the pg_ system schemas are
            ' excluded, not every schema starting with "pg". Each company schema with these tables
            ' is handled separately.
            Using cmd As New NpgsqlCommand(
                "SELECT table_schema, table_name, column_name, is_nullable = 'YES' " &
                "FROM information_schema.columns WHERE table_name = ANY(@t) AND table_schema NOT LIKE 'pg\_%'", cn)
                cmd.Parameters.AddWithValue("@t", claves.Select(Function(k) k.Tabla).Concat(TablasSinDatos).Distinct().ToArray())
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        cols.Add((rd.GetString(0), rd.GetString(1), rd.GetString(2), rd.GetBoolean(3)))
                    End While
                End Using
            End Using
            For Each esq As String In cols.Select(Function(x) x.Esquema).Distinct().ToList()
                Ej(cn, $"SET search_path TO {QI(esq)}, global, public")
                For Each k In claves
                    Dim col = cols.FirstOrDefault(Function(x) x.Esquema = esq AndAlso x.Tabla = k.Tabla AndAlso x.LLave = k.LLave)
                    If col.Tabla Is Nothing Then Continue For
                    ' una columna que no admite NULL queda en ''
                    Dim val As String = If(k.ValorNeutral = "NULL" AndAlso Not col.Anulable, "''", k.ValorNeutral)
                    ' IS DISTINCT FROM skips rows already neutral and compares NULL correctly, so
                    ' n counts only changed rows. For example, three rows with one already NULL
                    ' gives 2.
                    Dim n As Integer = EjN(cn, $"UPDATE {QI(esq)}.{QI(k.Tabla)} SET {QI(k.LLave)} = {val} WHERE {QI(k.LLave)} IS DISTINCT FROM {val}")
                    If n > 0 Then Sumar(c, $"{k.Tabla}.{k.LLave}", n)
                Next
                ' las sesiones y licencias del origen se vacian
                For Each t As String In TablasSinDatos
                    If Not cols.Any(Function(x) x.Esquema = esq AndAlso x.Tabla = t) Then Continue For
                    Dim n As Integer = EjN(cn, $"DELETE FROM {QI(esq)}.{QI(t)}")
                    If n > 0 Then Sumar(c, t, n)
                Next
            Next
        End Using
        ' Each entry has the form "table.column (rows)" or "table (rows)". An empty list means
        ' nothing needed changing.
        Return c.Select(Function(kv) $"{kv.Key} ({kv.Value:N0})").ToList()
    End Function

    Private Shared Sub DejarSoloLaEmpresa(local As ConexionesGuardadas.ConexionGuardada, base As String, esquema As String)
        ' empresa sola: solo ella queda activa; las demas inscritas se desactivan, no se borran
        Using cn = Abrir(local, base)
            ' Without the enrolment table there is nothing to deactivate, and the database is left
            ' as it was.
            If Not CBool(Escalar(cn, "SELECT to_regclass('global.sis_instalacion_empresas') IS NOT NULL")) Then Return
            Ej(cn, $"SET search_path TO {QI(esquema)}, global, public")
            ' The other companies are only marked inactive, and their schemas and data stay in the
            ' database.
            Using cmd As New NpgsqlCommand("UPDATE global.sis_instalacion_empresas SET activo = false WHERE esquema <> @e AND activo", cn)
                cmd.Parameters.AddWithValue("@e", esquema)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Class Empresa
        Public Property Esquema As String = ""
        Public Property Nombre As String = ""
    End Class

    ''' <summary>
    ''' Linea de comandos: <c>--copia traer "&lt;deploy&gt;" [esquema|*] [serie]</c>,
    ''' <c>--copia importar &lt;archivo.rpcopia&gt; [serie]</c>, <c>exportar</c>, <c>estado</c>,
    ''' <c>recibe</c>, <c>activar</c> y <c>usuario-lectura</c>. El avance se escribe en la
    ''' consola una vez por fase. Devuelve 0 si todo salio bien.
    ''' </summary>
    Public Shared Function Linea(args As String()) As Integer
        Dim ultimaFase As String = ""
        Dim progreso As Action(Of String) =
            Sub(t)
                ' The phase is the text before the first ':'. For example, "Restaurando en x
                ' (pg_restore): 00:04..." and "...: 00:06..." share a phase, so the console gets
                ' one line per phase instead of one every 2 seconds.
                Dim fase As String = t.Split(":"c)(0)
                If fase <> ultimaFase Then
                    ultimaFase = fase
                    Console.WriteLine("  " & t)
                End If
            End Sub
        Try
            ' With no arguments the usage text becomes the error message, and the exit code is 1.
            If args.Length = 0 Then Throw New ArgumentException(UsoLinea)
            Dim de As ConexionesGuardadas.ConexionGuardada
            Select Case args(0).ToLowerInvariant()
                Case "traer"
                    ' traer "<deploy>" [esquema|*] [serie]
                    If args.Length < 2 Then Throw New ArgumentException(UsoLinea)
                    de = ConexionesGuardadas.Cargar().Buscar(args(1))
                    If de Is Nothing _
                        Then Throw New ArgumentException($"La agenda del Panel no tiene el deploy '{args(1)}'.")
                    ' When no schema is given, the default is the entry's own schema or the first
                    ' enrolled company. "*" means the whole database.
                    Dim esq As String = If(args.Length > 2, args(2), EsquemaPorOmision(de))
                    ' No master key is passed from the command line, so a production receive
                    ' cannot be started from here.
                    Console.WriteLine(Traer(de, If(esq = "*", "", esq), progreso,
                                            If(args.Length > 3, args(3), "")))
                Case "importar"
                    If args.Length < 2 Then Throw New ArgumentException(UsoLinea)
                    Console.WriteLine(ImportarArchivo(args(1), progreso, If(args.Length > 2, args(2), "")))
                Case "exportar"
                    If args.Length < 2 Then Throw New ArgumentException(UsoLinea)
                    de = ServicioComoConexion()
                    Dim esq As String = If(args.Length > 2, args(2), EsquemaPorOmision(de))
                    ' Without a name argument, the export is labelled with this installation's own
                    ' deploy name.
                    Console.WriteLine(Exportar(de, If(args.Length > 3, args(3), NombreDeployLocal()),
                                              If(esq = "*", "", esq), args(1), progreso,
                                              If(args.Length > 4, args(4), "")))
                Case "recibe"
                    Dim que = ComoRecibe()
                    Console.WriteLine(que.Cual.ToString().ToUpperInvariant() & ": " & que.Motivo)
                Case "activar"
                    Dim r = ActivarServidor(If(args.Length > 1, args(1), ""))
                    Console.WriteLine(r.Texto)
                    ' A series that does not leave the server up to date returns 1, even though no
                    ' exception occurred.
                    If Not r.AlDia Then Return 1
                Case "estado"
                    If args.Length < 2 Then Throw New ArgumentException(UsoLinea)
                    ' This reports on the name NombreCopia would use. When an unrelated database
                    ' holds the plain name, that is the "_local" variant.
                    Dim b As String = NombreCopia(args(1))
                    Dim e As EstadoDestino = EstadoCopia(b)
                    Console.WriteLine(b & ": " & If(Not e.Existe, "no existe",
                                                    If(e.EsCopia, "COPIA, " & e.Descripcion, "existe y NO es una copia")))
                Case "usuario-lectura"
                    Dim p = CrearUsuarioLectura()
                    Console.WriteLine(p.Texto)
                    ' The password is printed only here and is not stored, so a later call sets a
                    ' new one.
                    Console.WriteLine("  Usuario: " & RolLectura & "   Contrasena: " & p.Password)
                Case Else
                    Throw New ArgumentException(UsoLinea)
            End Select
            Return 0
        Catch ex As Exception
            Console.WriteLine("ERROR: " & ex.GetBaseException().Message)
            Return 1
        End Try
    End Function

    Private Const UsoLinea As String =
        "Uso: TELTAREL.Panel.exe --copia traer ""<deploy de la agenda>"" [esquema|*] [serie]" & vbLf &
        "                     --copia importar <archivo.rpcopia> [serie]" & vbLf &
        "                     --copia exportar <archivo.rpcopia> [esquema|*] [""nombre del deploy""] [serie]" & vbLf &
        "                     --copia estado ""<deploy>""" & vbLf &
        "                     --copia recibe" & vbLf &
        "                     --copia activar [serie]" & vbLf &
        "                     --copia usuario-lectura"

    Private Shared Function EsquemaPorOmision(c As ConexionesGuardadas.ConexionGuardada) As String
        If Not String.IsNullOrWhiteSpace(c.Esquema) Then Return c.Esquema.Trim()
        Dim empresas As List(Of Empresa) = EmpresasDe(c)
        ' A database with no enrolled companies falls back to "*", the whole database.
        Return If(empresas.Count > 0, empresas(0).Esquema, "*")
    End Function

#Region "Parte corta del servidor"

    ' tablas de documentos y movimientos: si alguna tiene renglones, la base ya se trabajo.
    Private Shared ReadOnly TablasDeMovimientos As String() =
        {"ven_documentos", "cxc_movimientos", "cxp_movimientos", "inv_movimientos_inventario"}

    ''' <summary>
    ''' Crea (o renueva) el rol de SOLO LECTURA sobre la base del servicio, con una
    ''' contraseña nueva que solo se devuelve aqui. Devuelve (contraseña, texto).
    ''' </summary>
    Public Shared Function CrearUsuarioLectura() As (Password As String, Texto As String)
        Dim c As ConexionesGuardadas.ConexionGuardada = ServicioComoConexion()
        Dim password As String = GenerarPassword(24)
        Dim esquemas As New List(Of String)
        Dim tablas As Long
        Using cn = Abrir(c, c.BaseDatos)
            ' CREATE ROLE has no IF NOT EXISTS, hence the DO block. Roles are cluster-wide, so
            ' this one role is shared by every database on the server.
            Ej(cn, "DO $$ BEGIN IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = 'teltarel_copias') " &
                   "THEN CREATE ROLE teltarel_copias LOGIN NOSUPERUSER NOCREATEDB NOCREATEROLE NOINHERIT; " &
                   "END IF; END $$;")
            ' The password is set on every call, even when the role already existed, so the
            ' previous password stops working. The attributes are restated in case the role was
            ' altered by hand.
            Ej(cn, "ALTER ROLE teltarel_copias LOGIN PASSWORD '" & password &
                   "' NOSUPERUSER NOCREATEDB NOCREATEROLE NOINHERIT")
            ' Sessions of this role start read-only. The grants below add SELECT and USAGE only.
            Ej(cn, "ALTER ROLE teltarel_copias SET default_transaction_read_only = on")
            Ej(cn, "GRANT CONNECT ON DATABASE " & QI(c.BaseDatos) & " TO teltarel_copias")
            Using cmd As New NpgsqlCommand("SELECT nspname FROM pg_namespace " &
                "WHERE nspname NOT LIKE 'pg\_%' AND nspname <> 'information_schema' ORDER BY 1", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read() : esquemas.Add(rd.GetString(0)) : End While
                End Using
            End Using
            For Each esq As String In esquemas
                Ej(cn, $"GRANT USAGE ON SCHEMA {QI(esq)} TO {RolLectura}")
                Ej(cn, $"GRANT SELECT ON ALL TABLES IN SCHEMA {QI(esq)} TO {RolLectura}")
                Ej(cn, $"GRANT SELECT ON ALL SEQUENCES IN SCHEMA {QI(esq)} TO {RolLectura}")
                ' Default privileges cover tables and sequences that the current user creates
                ' later in these schemas, so new tables become readable without running this
                ' again.
                Ej(cn, $"ALTER DEFAULT PRIVILEGES IN SCHEMA {QI(esq)} GRANT SELECT ON TABLES TO {RolLectura}")
                Ej(cn, $"ALTER DEFAULT PRIVILEGES IN SCHEMA {QI(esq)} GRANT SELECT ON SEQUENCES TO {RolLectura}")
            Next
            ' The count covers every non-system schema, the same set that received the grants.
            tablas = CLng(Escalar(cn, "SELECT count(*) FROM pg_tables " &
                "WHERE schemaname NOT LIKE 'pg\_%' AND schemaname <> 'information_schema'"))
        End Using
        Bitacora("USUARIO_LECTURA", $"{RolLectura} en {c.BaseDatos}: {tablas} tablas de {esquemas.Count} esquemas (contrasena renovada)")
        Dim txt As String = $"Listo: {RolLectura} lee {tablas:N0} tablas de {esquemas.Count} esquemas de {c.BaseDatos} y no puede escribir. " &
                            "Copia la contrasena ahora: no se vuelve a mostrar."
        Return (password, txt)
    End Function

#End Region

#Region "Tecnico"

    ''' <summary>el puerto de la base de <paramref name="c"/>, o 5432.</summary>
    Private Shared Function Puerto(c As ConexionesGuardadas.ConexionGuardada) As Integer
        Dim p As Integer
        ' Empty, non-numeric, zero or negative ports all fall back to 5432, the PostgreSQL
        ' default.
        Return If(Integer.TryParse(If(c.PuertoBd, "").Trim(), p) AndAlso p > 0, p, 5432)
    End Function

    ''' <summary>
    ''' Conexion NUEVA a cada base, sin pool: al salir se cierra de verdad y no estorba para
    ''' borrar o renombrar bases.
    ''' </summary>
    Private Shared Function Abrir(c As ConexionesGuardadas.ConexionGuardada, base As String) As NpgsqlConnection
        ' A connect timeout of 15 seconds matches PGCONNECT_TIMEOUT in Correr. The 900-second
        ' command timeout leaves 15 minutes for bulk UPDATE, DELETE or DROP statements on large
        ' databases.
        Dim cs As New NpgsqlConnectionStringBuilder With {
            .Host = c.Host, .Port = Puerto(c), .Username = c.Usuario, .Password = c.Password,
            .Database = base, .Timeout = 15, .CommandTimeout = 900, .Pooling = False}
        Dim cn As New NpgsqlConnection(cs.ConnectionString)
        cn.Open()
        Return cn
    End Function

    Private Shared Function Escalar(cn As NpgsqlConnection, sql As String) As Object
        Using cmd As New NpgsqlCommand(sql, cn) : Return cmd.ExecuteScalar() : End Using
    End Function
    Private Shared Sub Ej(cn As NpgsqlConnection, sql As String)
        EjN(cn, sql)
    End Sub
    ''' <summary>
    ''' This returns the rows affected by UPDATE or DELETE, which QuitarClaves adds up per column.
    ''' </summary>
    Private Shared Function EjN(cn As NpgsqlConnection, sql As String) As Integer
        Using cmd As New NpgsqlCommand(sql, cn) : Return cmd.ExecuteNonQuery() : End Using
    End Function

    ''' <summary>
    ''' This quotes an SQL identifier by doubling inner double quotes. For example, a"b becomes
    ''' "a""b". Database and schema names always go through it before being put into DDL.
    ''' </summary>
    Private Shared Function QI(nombre As String) As String
        Return """" & nombre.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' This quotes a command-line argument for pg_dump or pg_restore, not SQL. An inner double
    ''' quote becomes \". For example, a"b becomes "a\"b", and Nothing becomes "".
    ''' </summary>
    Private Shared Function Q(texto As String) As String
        Return """" & If(texto, "").Replace("""", "\""") & """"
    End Function

    ''' <summary>
    ''' La ultima version INSTALADA de una herramienta de PostgreSQL (pg_dump/pg_restore), o
    ''' Nothing si no hay. Se busca en C:\Program Files\PostgreSQL\&lt;version&gt;\bin.
    ''' </summary>
    Public Shared Function HerramientaPg(exe As String) As String
        Dim raiz As String = If(Net48Compat.IsWindows(), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "PostgreSQL"), "/usr/lib/postgresql")
        If Not Directory.Exists(raiz) Then Return Nothing
        ' The value -1 lets any real version, even 0, win the first comparison.
        Dim mejor As String = Nothing, mejorVersion As Double = -1
        For Each dir As String In Directory.GetDirectories(raiz)
            Dim version As Double
            ' Only folder names that parse as numbers in the invariant culture count, such as 16
            ' or 9.6. Numeric comparison puts 16 above 9.6, where a text comparison would not.
            ' Folders without the executable in bin are skipped.
            If Double.TryParse(Path.GetFileName(dir), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, version) Then
                Dim ejecutable As String = Path.Combine(dir, "bin", If(Net48Compat.IsWindows(), exe, Path.GetFileNameWithoutExtension(exe)))
                If File.Exists(ejecutable) AndAlso version > mejorVersion Then
                    mejor = ejecutable : mejorVersion = version
                End If
            End If
        Next
        Return mejor
    End Function

    ''' <summary>
    ''' Corre una herramienta de PostgreSQL y entrega (codigo, salida de error). La contraseña
    ''' va en PGPASSWORD, para que no salga en la linea de comandos. <paramref name="avance"/>
    ''' recibe el tiempo transcurrido mientras corre; a las 6 horas se detiene.
    ''' </summary>
    Friend Shared Function Correr(exe As String, args As String, password As String,
                                  avance As Action(Of String), texto As String) As (Codigo As Integer, Salida As String)
        Dim psi As New ProcessStartInfo(exe, args) With {
            .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        psi.Environment("PGPASSWORD") = If(password, "")
        ' This matches the 15-second connect timeout used by Abrir, so tools and direct
        ' connections give up on an unreachable server at the same point.
        psi.Environment("PGCONNECT_TIMEOUT") = "15"
        psi.Environment("LC_MESSAGES") = "C"  ' avisos de pg_restore siempre en ingles, para poder clasificarlos
        Dim salida As New Text.StringBuilder()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Using p As Process = Process.Start(psi)
            AddHandler p.ErrorDataReceived,
                Sub(s, e)
                    If e.Data IsNot Nothing Then
                        SyncLock salida
                            salida.AppendLine(e.Data)
                        End SyncLock
                    End If
                End Sub
            ' Standard output is read and thrown away. It still has to be drained, because a child
            ' that fills an unread pipe stops writing and never exits.
            AddHandler p.OutputDataReceived,
                Sub(s, e)
                End Sub
            p.BeginErrorReadLine() : p.BeginOutputReadLine()
            ' This polls every 2 seconds and reports "{texto}: {elapsed}..." each time. Linea
            ' prints only the first report of each phase, because it keys on the text before the
            ' first colon.
            Do While Not p.WaitForExit(2000)
                If avance IsNot Nothing Then avance.Invoke($"{texto}: {Implementacion.Tiempo(sw.Elapsed)}...")
                ' After 6 hours the whole process tree is killed and -1 is returned as the exit
                ' code. Callers treat any non-zero code as a failure.
                If sw.Elapsed.TotalHours > 6 Then
                    Try : Net48Compat.KillTree(p) : Catch : End Try
                    Return (-1, $"{Path.GetFileName(exe)} no termino en 6 horas y se detuvo.")
                End If
            Loop
            ' espera a que termine de leerse la salida
            p.WaitForExit()
            ' The parameterless WaitForExit above returns only after the redirected streams reach
            ' end of file, so every stderr line is already in the buffer. The lock is still taken
            ' because the ErrorDataReceived handler appends from another thread.
            SyncLock salida : Return (p.ExitCode, salida.ToString()) : End SyncLock
        End Using
    End Function

    Private Shared Function Recortar(texto As String) As String
        texto = If(texto, "").Trim()
        ' This keeps the tail because tools write the final, decisive error last. For example, a
        ' 2000-character output becomes "..." followed by its last 1500 characters.
        Return If(texto.Length <= 1500, texto, "..." & texto.Substring(texto.Length - 1500))
    End Function

    Private Shared Sub Sumar(d As Dictionary(Of String, Long), clave As String, n As Long)
        ' A missing key leaves v at 0, so the first call stores n and later calls accumulate.
        Dim v As Long : d.TryGetValue(clave, v) : d(clave) = v + n
    End Sub

    Private Shared Function ArchivoTemporal() As String
        ' A new GUID per call keeps concurrent exports and imports from sharing a temporary dump.
        Return Path.Combine(Path.GetTempPath(), "teltarel_copia_" & Guid.NewGuid().ToString("N") & ".backup")
    End Function

    Private Shared Sub BorrarSinError(ruta As String)
        Try
            If File.Exists(ruta) Then File.Delete(ruta)
        Catch
        End Try
    End Sub

    Private Shared Function GenerarPassword(largo As Integer) As String
        Dim abc As String = "ABCDEFGHJKLMNPQRSTUVWXYZabcdefghijkmnpqrstuvwxyz23456789"
        Dim s As New Text.StringBuilder()
        ' The 56-character alphabet leaves out I, O, l, o, 0 and 1 so the password can be read
        ' back without mix-ups. It has no quote characters, so CrearUsuarioLectura can place it
        ' inside a single-quoted literal without escaping.
        For i As Integer = 1 To largo : s.Append(abc(Net48Compat.GetInt32(abc.Length))) : Next
        Return s.ToString()
    End Function
    Private Shared Function FechaTexto(iso As String) As String
        Dim d As DateTime
        ' This expects the invariant "yyyy-MM-dd HH:mm:ss" written by Volcar. Any other text,
        ' including an empty one, is returned unchanged instead of failing.
        Return If(DateTime.TryParseExact(If(iso, ""), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture,
                                         Globalization.DateTimeStyles.None, d),
                  d.ToString("dd/MM/yyyy HH:mm"), If(iso, ""))
    End Function

    Private Shared Function Tamano(bytes As Long) As String
        ' The thresholds are 1 GiB and 1 MiB. For example, 1572864 bytes gives "1.5 MB" (with the
        ' current culture's separator), and 2048 bytes gives "2 KB".
        If bytes >= 1073741824L Then Return $"{bytes / 1073741824.0:N1} GB"
        If bytes >= 1048576L Then Return $"{bytes / 1048576.0:N1} MB"
        Return $"{bytes / 1024.0:N0} KB"
    End Function

    Private Shared Function VersionPanel() As String
        ' This is empty when the assembly version cannot be read, and the label then carries "".
        Try : Return Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() : Catch : Return "" : End Try
    End Function

    Friend Shared Sub Bitacora(operacion As String, detalle As String)
        Try
            ' Log failures are swallowed, so a log file that cannot be written never stops an
            ' operation that already succeeded.
            Dim ruta As String = CarpetaMaquina.Archivo("copias.log")
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ruta))
            IO.File.AppendAllText(ruta, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} | {Environment.UserDomainName}\{Environment.UserName} | {operacion} | {detalle}" & Environment.NewLine)
        Catch
        End Try
    End Sub

#End Region

    ''' <summary>la etiqueta de un volcado: que es, de donde viene y quien lo saco.</summary>
    Public Class Etiqueta
        ''' <summary>
        ''' LeerEtiqueta rejects any label whose Formato is not exactly this marker.
        ''' </summary>
        Public Property Formato As String = Marca
        Public Property Version As Integer = 1
        ' el nombre del deploy con el que se reconoce la copia.
        Public Property Deploy As String = ""
        Public Property Host As String = ""
        Public Property BaseDatos As String = ""
        ' empresa o completa.
        Public Property Alcance As String = AlcanceEmpresa
        ' --- empresa: el esquema de la empresa (mas global). ---
        Public Property Esquema As String = ""
        ' --- los esquemas de empresa que trae el volcado. ---
        Public Property Esquemas As New List(Of String)
        ''' <summary>
        ''' The format is invariant "yyyy-MM-dd HH:mm:ss", which FechaTexto expects.
        ''' </summary>
        Public Property Fecha As String = ""
        Public Property Maquina As String = ""
        Public Property Usuario As String = ""
        ' rol de la instalacion que exporto.
        Public Property IdentidadOrigen As String = ""
        ' version de este panel al exportar.
        Public Property VersionPanel As String = ""
        ' serie de la licencia con la que se activa el servidor que recibe la entrega.
        Public Property SerieLicencia As String = ""
    End Class

End Class
