Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes

''' <summary>
''' Every action reads the file afresh with Cargar and writes it back whole, so no list is kept
''' between calls and the last writer wins.
''' </summary>
Public Module ConexionesGuardadas

    ''' <summary>Ruta real del archivo de conexiones.</summary>
    Public Property RutaArchivo As String = RutaPredeterminada

    ''' <summary>La ruta "natural" del equipo: <c>conexiones.json</c> en la carpeta <c>.TeltaRel</c>.</summary>
    Public ReadOnly Property RutaPredeterminada As String
        Get
            Return CarpetaMaquina.Archivo("conexiones.json")
        End Get
    End Property

    '==============================================================================================
    '  UNA CONEXIÓN GUARDADA
    '==============================================================================================
    ''' <summary>Una ficha de conexión apuntada en el archivo.</summary>
    Public Class ConexionGuardada
        Public Property Nombre As String = ""
        Public Property Url As String = ""
        Public Property Host As String = ""
        Public Property PuertoBd As String = ""
        Public Property Usuario As String = ""
        Public Property Password As String = ""
        Public Property BaseDatos As String = ""
        Public Property Esquema As String = ""
        Public Property PuertoHttp As String = ""
        Public Property UltimoExito As String = ""

        ''' <summary>True cuando se ha probado con éxito (tiene <see cref="UltimoExito"/> fechado).</summary>
        Public ReadOnly Property Verificada As Boolean
            Get
                ' Only a non-blank value is required; its content is not checked.
                Return Not String.IsNullOrWhiteSpace(UltimoExito)
            End Get
        End Property

        ''' <summary>Texto que ve el operador en la lista de conexiones.</summary>
        Public ReadOnly Property EtiquetaServidor As String
            Get
                Dim bd As String = If(BaseDatos, "").Trim()
                If bd = "" Then bd = "(sin base)"
                ' The host is appended even when the base shows "(sin base)".
                If If(Host, "").Trim() <> "" Then bd &= " en " & Host.Trim()

                Dim nom As String = If(Nombre, "").Trim()
                If nom = "" Then nom = "(sin nombre)"

                Dim linea As String = nom & "  ·  " & bd
                If Not Verificada Then linea &= "  (sin probar)"
                Return linea
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return EtiquetaServidor
        End Function

        Public Function Clonar() As ConexionGuardada
            Return New ConexionGuardada With {
                .Nombre = Nombre,
                .Url = Url,
                .Host = Host,
                .PuertoBd = PuertoBd,
                .Usuario = Usuario,
                .Password = Password,
                .BaseDatos = BaseDatos,
                .Esquema = Esquema,
                .PuertoHttp = PuertoHttp,
                .UltimoExito = UltimoExito
            }
        End Function
    End Class

    '==============================================================================================
    '  LISTA DE CONEXIONES + ACTIVA
    '==============================================================================================
    ''' <summary>Lista de fichas + la que está activa ahora.</summary>
    Public Class ListaConexiones
        Public Property Activa As String = ""
        Public Property Conexiones As New List(Of ConexionGuardada)

        Public Function ObtenerActiva() As ConexionGuardada
            If Conexiones Is Nothing OrElse Conexiones.Count = 0 Then Return Nothing
            For Each c As ConexionGuardada In Conexiones
                If String.Equals(c.Nombre, Activa, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            ' When Activa matches no entry, the first entry is returned, so a non-empty list never
            ' yields Nothing.
            Return Conexiones(0)
        End Function

        Public Function Buscar(nombre As String) As ConexionGuardada
            If Conexiones Is Nothing Then Return Nothing
            For Each c As ConexionGuardada In Conexiones
                If String.Equals(c.Nombre, nombre, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function
    End Class

    '==============================================================================================
    '  CARGAR / GUARDAR el archivo
    '==============================================================================================
    ''' <summary>Lee el archivo de conexiones. Si no existe o está vacío, devuelve una lista vacía.</summary>
    Public Function Cargar() As ListaConexiones
        Try
            ' Any read or parse failure gives an empty list, the same result as a missing file.
            Return LeerArchivo()
        Catch
        End Try
        Return New ListaConexiones()
    End Function

    ''' <summary>Como Cargar, pero un fallo de lectura o de formato llega al llamador.</summary>
    Private Function LeerArchivo() As ListaConexiones
        If File.Exists(RutaArchivo) Then
            Dim cfg As ListaConexiones = Deserializar(File.ReadAllText(RutaArchivo))
            If cfg IsNot Nothing Then Return cfg
        End If
        Return New ListaConexiones()
    End Function

    ''' <summary>Interpreta el JSON del archivo de conexiones. Claves fijas en español.</summary>
    Public Function Deserializar(texto As String) As ListaConexiones
        If String.IsNullOrWhiteSpace(texto) Then Return Nothing

        Dim raiz As JsonObject = TryCast(JsonNode.Parse(texto), JsonObject)
        If raiz Is Nothing Then Return Nothing

        Dim cfg As New ListaConexiones()
        ' ToString on a non-string value returns its JSON text, so "puerto_bd": 5432 is read as
        ' "5432".
        If raiz("activa") IsNot Nothing Then cfg.Activa = raiz("activa").ToString().Trim()

        Dim lista As JsonArray = TryCast(raiz("conexiones"), JsonArray)
        If lista Is Nothing Then Return cfg

        For Each nodo As JsonNode In lista
            Dim o As JsonObject = TryCast(nodo, JsonObject)
            ' Array items that are not objects are skipped silently.
            If o Is Nothing Then Continue For
            Dim d As New ConexionGuardada With {
                .Nombre = LeerTexto(o, "nombre"),
                .Url = LeerTexto(o, "url"),
                .Host = LeerTexto(o, "host"),
                .PuertoBd = LeerTexto(o, "puerto_bd"),
                .Usuario = LeerTexto(o, "usuario"),
                .Password = LeerTexto(o, "password"),
                .BaseDatos = LeerTexto(o, "base_datos"),
                .Esquema = LeerTexto(o, "esquema"),
                .PuertoHttp = LeerTexto(o, "puerto_http"),
                .UltimoExito = LeerTexto(o, "ultimo_exito")
            }
            ' Unnamed entries are checked only against entries already read, in file order: two
            ' unnamed entries with base "ventas" become "ventas" and "ventas (2)".
            If d.Nombre = "" Then d.Nombre = NombreUnico(cfg, NombreSugerido(d))
            cfg.Conexiones.Add(d)
        Next
        Return cfg
    End Function

    Private Function LeerTexto(fila As JsonObject, clave As String) As String
        Dim nodo As JsonNode = fila(clave)
        Return If(nodo IsNot Nothing, nodo.ToString().Trim(), "")
    End Function

    ''' <summary>Guarda la lista en disco. Sustituye el archivo entero.</summary>
    Public Sub Guardar(cfg As ListaConexiones)
        If cfg Is Nothing Then Exit Sub

        Dim carpeta As String = Path.GetDirectoryName(RutaArchivo)
        ' A bare file name gives an empty folder, so nothing is created and the write goes to the
        ' current directory.
        If Not String.IsNullOrEmpty(carpeta) AndAlso Not Directory.Exists(carpeta) Then
            Directory.CreateDirectory(carpeta)
        End If
        ' UTF-8 is written without a byte order mark.
        File.WriteAllText(RutaArchivo, Serializar(cfg), New UTF8Encoding(False))
    End Sub

    ''' <summary>Convierte la lista a texto JSON indentado.</summary>
    Public Function Serializar(cfg As ListaConexiones) As String
        Dim lista As New JsonArray()
        If cfg.Conexiones IsNot Nothing Then
            For Each d As ConexionGuardada In cfg.Conexiones
                Dim fila As New JsonObject()
                ' Nothing is written as "", so every key is always present for Deserializar.
                fila("nombre") = If(d.Nombre, "")
                fila("url") = If(d.Url, "")
                fila("host") = If(d.Host, "")
                fila("puerto_bd") = If(d.PuertoBd, "")
                fila("usuario") = If(d.Usuario, "")
                fila("password") = If(d.Password, "")
                fila("base_datos") = If(d.BaseDatos, "")
                fila("esquema") = If(d.Esquema, "")
                fila("puerto_http") = If(d.PuertoHttp, "")
                fila("ultimo_exito") = If(d.UltimoExito, "")
                lista.Add(fila)
            Next
        End If

        Dim raiz As New JsonObject()
        raiz("activa") = If(cfg.Activa, "")
        raiz("conexiones") = lista
        Return raiz.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True})
    End Function

    '==============================================================================================
    '  ACCIONES DE ALTO NIVEL
    '==============================================================================================
    ''' <summary>
    ''' Marca como activa la conexión indicada y la guarda. Devuelve la ficha si existe; Nothing si no.<br/>
    ''' No toca la sesión ni prueba nada — eso corresponde al llamador.
    ''' </summary>
    Public Function Activar(nombre As String) As ConexionGuardada
        Dim cfg As ListaConexiones = Cargar()
        Dim d As ConexionGuardada = cfg.Buscar(nombre)
        If d Is Nothing Then Return Nothing
        cfg.Activa = d.Nombre
        Try : Guardar(cfg) : Catch : End Try
        Return d
    End Function

    ''' <summary>Inserta o actualiza una ficha y la deja como activa. Devuelve el nombre final.</summary>
    Public Function GuardarConexion(d As ConexionGuardada, Optional nombreAnterior As String = "") As String
        If d Is Nothing Then Return ""
        Dim cfg As ListaConexiones = LeerArchivo()

        ' The lookup uses the old name before d.Nombre can be replaced by a suggested one. With no
        ' nombreAnterior, saving under an existing name updates that entry instead of adding a
        ' "(2)" copy.
        Dim existente As ConexionGuardada = cfg.Buscar(If(nombreAnterior = "", d.Nombre, nombreAnterior))
        If If(d.Nombre, "").Trim() = "" Then d.Nombre = NombreSugerido(d)

        If existente Is Nothing Then
            d.Nombre = NombreUnico(cfg, d.Nombre)
            cfg.Conexiones.Add(d)
        Else
            If Not String.Equals(existente.Nombre, d.Nombre, StringComparison.OrdinalIgnoreCase) Then
                ' The entry being edited is left out of the check so it does not collide with
                ' itself. Renaming "A" to "B" while another "B" exists gives "B (2)".
                d.Nombre = NombreUnico(New ListaConexiones() With {
                    .Conexiones = cfg.Conexiones.Where(Function(f) f IsNot existente).ToList()
                }, d.Nombre)
            Else
                ' A name that differs only in case keeps the stored spelling, so saving "VENTAS"
                ' over "ventas" leaves "ventas".
                d.Nombre = existente.Nombre
            End If
            ' Fields are copied into the existing object so it keeps its place in the list; d
            ' itself is never added on this path.
            existente.Nombre = d.Nombre
            existente.Url = d.Url
            existente.Host = d.Host
            existente.PuertoBd = d.PuertoBd
            existente.Usuario = d.Usuario
            existente.Password = d.Password
            existente.BaseDatos = d.BaseDatos
            existente.Esquema = d.Esquema
            existente.PuertoHttp = d.PuertoHttp
            existente.UltimoExito = d.UltimoExito
        End If

        cfg.Activa = d.Nombre
        ' Unlike Activar and MarcarExito, a write failure here reaches the caller.
        Guardar(cfg)
        Return d.Nombre
    End Function

    ''' <summary>Borra la ficha con el nombre dado. Si era la activa, pasa a serlo la primera que quede.</summary>
    Public Sub Eliminar(nombre As String)
        Dim cfg As ListaConexiones = Cargar()
        ' All entries matching case-insensitively are removed. When none match, the file is not
        ' rewritten.
        If cfg.Conexiones.RemoveAll(Function(f) String.Equals(f.Nombre, nombre, StringComparison.OrdinalIgnoreCase)) = 0 Then Exit Sub
        If String.Equals(cfg.Activa, nombre, StringComparison.OrdinalIgnoreCase) Then
            ' The first remaining entry becomes active, or "" when the list is left empty.
            cfg.Activa = If(cfg.Conexiones.Count > 0, cfg.Conexiones(0).Nombre, "")
        End If
        Guardar(cfg)
    End Sub

    ''' <summary>Apunta la conexión como probada — se cuelga la fecha del último éxito.</summary>
    Public Sub MarcarExito(nombre As String)
        Try
            Dim cfg As ListaConexiones = Cargar()
            Dim d As ConexionGuardada = cfg.Buscar(nombre)
            If d Is Nothing Then Exit Sub
            ' Local time in a fixed sortable format, which TextoUltimoExito parses back for
            ' display.
            d.UltimoExito = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
            Guardar(cfg)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Migración transparente: si el archivo no tiene conexiones todavía, lo rellena con la
    ''' conexión indicada.<br/>
    ''' Sólo actúa si el archivo está vacío — una vez poblado, no toca nada más.
    ''' </summary>
    Public Function SembrarSiFalta(d As ConexionGuardada) As ListaConexiones
        Dim cfg As ListaConexiones
        Try
            cfg = LeerArchivo()
        Catch
            ' An unreadable file is left untouched; nothing is seeded.
            Return New ListaConexiones()
        End Try
        ' The seed is added only to a list with no entries, so a populated file is never changed
        ' here.
        If cfg.Conexiones.Count > 0 Then Return cfg
        If d Is Nothing Then Return cfg
        ' A seed needs a Url or a Host; without both, nothing is added.
        If If(d.Url, "").Trim() = "" AndAlso If(d.Host, "").Trim() = "" Then Return cfg

        ' The clone keeps the caller's object out of the list and unchanged.
        Dim nueva As ConexionGuardada = d.Clonar()
        ' The list is empty at this point, so NombreUnico is not needed.
        If If(nueva.Nombre, "").Trim() = "" Then nueva.Nombre = NombreSugerido(nueva)
        cfg.Conexiones.Add(nueva)
        cfg.Activa = nueva.Nombre
        ' A failed write is ignored; the returned list still holds the seed.
        Try : Guardar(cfg) : Catch : End Try
        Return cfg
    End Function

    '==============================================================================================
    '  UTILIDADES PÚBLICAS
    '==============================================================================================
    ''' <summary>Nombre sugerido a partir de la base, la Url o el Host (nombre automático cuando el usuario no pone uno).</summary>
    Public Function NombreSugerido(d As ConexionGuardada) As String
        If d Is Nothing Then Return "Conexion"

        Dim bd As String = If(d.BaseDatos, "").Trim()
        If bd <> "" Then Return bd

        Dim direccion As String = If(d.Url, "").Trim()
        If direccion <> "" Then
            Try
                Dim rol As New Uri(direccion)
                Return If(EsLocal(rol.Host), "Este equipo", rol.Host)
            Catch
                Return direccion
            End Try
        End If

        Dim host As String = If(d.Host, "").Trim()
        If host <> "" Then Return If(EsLocal(host), "Este equipo", host)
        Return "Conexion"
    End Function

    Private Function EsLocal(host As String) As Boolean
        Dim h As String = If(host, "").Trim().ToLowerInvariant()
        ' An empty host counts as local.
        Return h = "127.0.0.1" OrElse h = "localhost" OrElse h = "::1" OrElse h = "." OrElse h = ""
    End Function

    ''' <summary>Encuentra un nombre no usado ("(2)" si hay colisión). Case-insensitive.</summary>
    Public Function NombreUnico(cfg As ListaConexiones, propuesto As String) As String
        Dim base As String = If(propuesto, "").Trim()
        If base = "" Then base = "Conexion"
        If cfg Is Nothing OrElse cfg.Conexiones Is Nothing Then Return base

        Dim candidate As String = base
        Dim i As Integer = 2
        While cfg.Conexiones.Any(Function(c) String.Equals(c.Nombre, candidate, StringComparison.OrdinalIgnoreCase))
            ' The suffix always goes on the base, not on the last candidate: with "ventas" and
            ' "ventas (2)" taken, the result is "ventas (3)".
            candidate = String.Format("{0} ({1})", base, i)
            i += 1
        End While
        Return candidate
    End Function

    ''' <summary>Fecha legible del último éxito. Para hablar con una persona.</summary>
    Public Function TextoUltimoExito(c As ConexionGuardada) As String
        If c Is Nothing OrElse Not c.Verificada Then Return "— sin probar —"
        Dim f As DateTime
        ' Parsing uses the current culture; text that does not parse is shown unchanged.
        If DateTime.TryParse(c.UltimoExito, f) Then Return f.ToString("dd/MM/yyyy HH:mm")
        Return c.UltimoExito
    End Function

End Module
