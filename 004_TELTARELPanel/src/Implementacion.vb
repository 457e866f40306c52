Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql

''' <summary>
''' Implementaciones (camino archivo unico, "instalaciones" en la UI nueva).
''' Una implementacion NUEVA = PrepararBase ("--preparar-base": construye el
''' esquema global + la empresa default + el admin automatico) + Arrancar +
''' poner los datos reales (razon, RFC, regimen) con FijarIdentidad.
''' 
''' Diseno D3 = un cliente, una base: cada implementacion vive en su propia
''' base "teltarel_<cliente>". Una instalacion nueva NO se monta sobre una base
''' ya existente; una empresa adicional en el mismo negocio se crea aparte.
''' </summary>
Public Module Implementacion

    Public Const RfcGenerico As String = "XAXX010101000"
    Public Const RegimenGenerico As String = "616"

    ''' <summary>Nombres en minusculas, sin espacio ni acento: van a la BD y al esquema.</summary>
    Private ReadOnly PatronNombre As New Regex("^[a-z][a-z0-9_]{1,40}$")
    Public Function NombreValido(nombre As String) As Boolean
        Return nombre IsNot Nothing AndAlso PatronNombre.IsMatch(nombre)
    End Function

    ''' <summary>Baja un texto a nombre de BD/esquema valido: minusculas, sin acentos, espacios a guion_bajo.</summary>
    Public Function Normalizar(texto As String) As String
        ' Null or blank input yields "". "Compañía Norte" becomes "compania_norte": FormD
        ' splits ñ and í into base letter plus combining mark, and the marks are dropped. The
        ' result can still fail NombreValido, for example when it starts with a digit, is too
        ' long, or keeps a non-ASCII letter.
        Dim txt = If(texto, "").Trim().ToLowerInvariant()
        Dim sd As String = txt.Normalize(NormalizationForm.FormD)
        Dim sb As New StringBuilder()
        For Each c As Char In sd
            If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then
                sb.Append(If(Char.IsLetterOrDigit(c), c, "_"c))
            End If
        Next
        ' Each non-alphanumeric character became "_", so this collapses runs of them and
        ' strips them from both ends ("a - b" gives "a_b").
        Return Regex.Replace(sb.ToString(), "_+", "_").Trim("_"c)
    End Function

    Private Function Cadena(d As ServicioRp.DatosConexion, base As String, Optional esquema As String = "") As String
        Dim search As String = If(String.IsNullOrWhiteSpace(esquema), "",
            $"Search Path={esquema},global,public;")
        ' Pooling=false makes each Open a fresh physical connection that really closes on
        ' Dispose, so no idle session stays attached to the base.
        Return $"Host={d.Host};Port={d.PuertoBd};Username={d.Usuario};Password={d.Password};" &
               $"Database={base};Timeout=10;Pooling=false;{search}"
    End Function

    Public Function ExisteBase(d As ServicioRp.DatosConexion, base As String) As Boolean
        ' Checks against the maintenance base "postgres" because the target base may not exist
        ' yet.
        Using con As New NpgsqlConnection(Cadena(d, "postgres"))
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname=@b", con)
                cmd.Parameters.AddWithValue("@b", base)
                Return cmd.ExecuteScalar() IsNot Nothing
            End Using
        End Using
    End Function

    Public Function ExisteEsquema(d As ServicioRp.DatosConexion, base As String, esquema As String) As Boolean
        Using con As New NpgsqlConnection(Cadena(d, base))
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT 1 FROM information_schema.schemata WHERE schema_name=@e", con)
                cmd.Parameters.AddWithValue("@e", esquema)
                Return cmd.ExecuteScalar() IsNot Nothing
            End Using
        End Using
    End Function

    ''' <summary>Empresas de la base (esquema, nombre) leyendo el catalogo global. Vacio si la base esta virgen.</summary>
    Public Function EmpresasDeLaBase(d As ServicioRp.DatosConexion, base As String) As List(Of (Esquema As String, Nombre As String))
        Dim lista As New List(Of (Esquema As String, Nombre As String))
        ' Any error, including a fresh base without the global catalog or an unreachable
        ' server, yields an empty list rather than an exception.
        Try
            Using con As New NpgsqlConnection(Cadena(d, base))
                con.Open()
                Using cmd As New NpgsqlCommand("SELECT esquema, nombre FROM global.sis_instalacion_empresas WHERE activo ORDER BY orden, nombre", con)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            lista.Add((dr.GetString(0), dr.GetString(1)))
                        End While
                    End Using
                End Using
            End Using
        Catch
        End Try
        Return lista
    End Function

    ''' <summary>ID de la empresa principal de ese esquema (hay una por esquema). Lo usa FijarIdentidad para saber que fila actualizar.</summary>
    Public Function EmpresaIdDelEsquema(d As ServicioRp.DatosConexion, base As String, esquema As String) As Integer
        Using con As New NpgsqlConnection(Cadena(d, base))
            con.Open()
            ' An empty schema leaves the table unqualified, so it resolves through the
            ' connection's search path. Otherwise the name is quoted with embedded quotes
            ' doubled.
            Dim tabla = If(String.IsNullOrWhiteSpace(esquema), "tes_empresas", $"""{esquema.Replace("""", """""")}"".tes_empresas")
            Using cmd As New NpgsqlCommand($"SELECT MIN(id) FROM {tabla}", con)
                Dim r = cmd.ExecuteScalar()
                ' MIN over an empty table returns NULL, which becomes 0. FijarIdentidad's
                ' UPDATE then matches no row.
                Return If(r Is Nothing OrElse IsDBNull(r), 0, Convert.ToInt32(r))
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Espera a que el servidor termine de estar sano (responde y ve la base).
    ''' Usado tras arrancar el servicio; si no queda sano en el plazo, lanza un TimeoutException.
    ''' </summary>
    Public Function EsperarServidor(base As String, minutos As Integer, avance As Action(Of String)) As ServicioRp.EstadoSalud
        Dim t As Stopwatch = Stopwatch.StartNew()
        Dim p As Integer = ServicioRp.PuertoHttp()
        Dim ultimo As ServicioRp.EstadoSalud = Nothing
        Do
            ultimo = ServicioRp.ConsultarSalud(p)
            ' Healthy requires all three conditions. A server still answering for a previous
            ' base is not accepted, and the base names are compared case-insensitively.
            If ultimo.Respondio AndAlso ultimo.BdAlcanzable AndAlso
               String.Equals(ultimo.BaseDatos, base, StringComparison.OrdinalIgnoreCase) Then Return ultimo
            avance?.Invoke($"Esperando a que el servidor termine de arrancar ({CInt(t.Elapsed.TotalSeconds)} s)...")
            ' The loop condition is tested after the sleep, so there is always at least one
            ' probe even with minutos = 0. The deadline can be overrun by one 3 s wait plus
            ' one probe.
            Thread.Sleep(3000)
        Loop While t.Elapsed.TotalMinutes < minutos
        Throw New ServiceProcess.TimeoutException(
            $"El servidor no quedo sano sobre '{base}' en {minutos} minutos. Ultimo estado: " &
            If(ultimo Is Nothing, "sin respuesta",
                If(ultimo.Respondio, $"responde, base '{ultimo.BaseDatos}', bd alcanzable={ultimo.BdAlcanzable}", ultimo.Detalle)) &
            Environment.NewLine & "Revisa la bitacora del servidor (abajo en el Panel).")
    End Function

    ''' <summary>Deja lista la base ("--preparar-base"): esquema global + empresa default + admin.</summary>
    Friend Sub PrepararBase(avance As Action(Of String))
        Dim estado = ServicioRp.Estado()
        If estado Is Nothing Then
            Throw New InvalidOperationException("El servicio TELTAREL no esta instalado en esta maquina.")
        End If
        ' The service is stopped before "--preparar-base" runs, and stays stopped afterwards.
        ' Callers must start it again themselves.
        If estado.Value <> ServiceProcess.ServiceControllerStatus.Stopped Then
            avance?.Invoke("Deteniendo el servicio...")
            ServicioRp.Detener(90)
        End If

        Dim exe As String = ServicioRp.RutaExeServidor()
        Dim si As New ProcessStartInfo(exe, "--preparar-base") With {
            .WorkingDirectory = IO.Path.GetDirectoryName(exe),
            .UseShellExecute = False, .CreateNoWindow = True,
            .RedirectStandardOutput = True, .RedirectStandardError = True}

        ' El servidor vacia a la consola. Se va leyendo para dos cosas: mostrar el
        ' avance y conservar las ultimas lineas por si algo falla. Sin esto, una
        ' falla al construir la base no deja rastro y solo se ve "No hay un esquema".
        Dim ultimas As New Queue(Of String)()
        Dim t As Stopwatch = Stopwatch.StartNew()
        Using p As Process = Process.Start(si)
            Dim vaciar As New DataReceivedEventHandler(
                Sub(s As Object, e As DataReceivedEventArgs)
                    ' Stdout and stderr events arrive on separate threads, so the queue is
                    ' guarded by SyncLock. Only the last 15 non-blank lines are kept for the
                    ' error message.
                    If String.IsNullOrWhiteSpace(e.Data) Then Return
                    SyncLock ultimas
                        ultimas.Enqueue(e.Data)
                        If ultimas.Count > 15 Then ultimas.Dequeue()
                    End SyncLock
                End Sub)
            AddHandler p.OutputDataReceived, vaciar
            AddHandler p.ErrorDataReceived, vaciar
            p.BeginOutputReadLine()
            p.BeginErrorReadLine()
            ' Polls every 3 s to report progress. The 30-minute limit is checked only after
            ' each poll, and Kill(True) also ends child processes.
            Do While Not p.WaitForExit(3000)
                avance?.Invoke($"Construyendo la base ({CInt(t.Elapsed.TotalSeconds)} s)...")
                If t.Elapsed.TotalMinutes > 30 Then
                    Net48Compat.KillTree(p)
                    Throw New ServiceProcess.TimeoutException("La construccion de la base paso de 30 minutos y se detuvo.")
                End If
            Loop
            p.WaitForExit() ' que terminen de vaciarse las salidas asincronas
            ' Only the exit code decides failure. Output on stderr alone does not.
            If p.ExitCode <> 0 Then
                Dim cola As String
                SyncLock ultimas
                    cola = String.Join(Environment.NewLine, ultimas)
                End SyncLock
                Throw New InvalidOperationException($"La base no quedo (codigo {p.ExitCode}):{Environment.NewLine}{cola}")
            End If
        End Using
    End Sub

    Friend Sub ArrancarServicio(base As String, avance As Action(Of String))
        avance?.Invoke("Arrancando el servicio...")
        ServicioRp.Iniciar(90)
        EsperarServidor(base, 5, avance)
    End Sub

    ''' <summary>
    ''' Crea una implementacion desde cero: prepara el esquema de la empresa,
    ''' arranca y graba los datos reales. Todo por consola: no hace falta que lo
    ''' vea nadie (es mucho texto, pero el panel puede mostrarlo arriba).
    ''' </summary>
    Public Function CrearInstalacion(nombreCliente As String, base As String,
                                     empresa As DatosEmpresa, avance As Action(Of String)) As String
        Dim d As ServicioRp.DatosConexion = ServicioRp.LeerConexion()
        If Not d.Existe Then Throw New InvalidOperationException("No hay configuracion del servidor: captura primero la conexion a PostgreSQL y guardala.")
        If Not NombreValido(base) OrElse Not NombreValido(empresa.Esquema) Then
            Throw New ArgumentException("La base y la empresa se nombran en minusculas, sin espacios ni acentos (ej. teltarel_dralalio, norte).")
        End If

        avance?.Invoke("Revisando que la base no exista...")
        Dim existe As Boolean = ExisteBase(d, base)
        Dim retomar = False
        If existe Then
            ' Diseno "un cliente, una base": si la base y la empresa ya estan ahi es
            ' una instalacion interrumpida y se retoma; cualquier otro ocupado se
            ' rechaza (la casilla solo recibe vacantes, asi que no deberia pasar).
            retomar = String.Equals(d.BaseDatos, base, StringComparison.OrdinalIgnoreCase) AndAlso
                      String.Equals(d.Esquema, empresa.Esquema, StringComparison.OrdinalIgnoreCase)
            If Not retomar Then
                Throw New InvalidOperationException(
                    $"La base '{base}' ya existe en {d.Host}. Una instalacion nueva no se monta " &
                    "sobre otra: para agregarle una empresa usa 'Crear empresa'.")
            End If
        End If

        Dim t = Stopwatch.StartNew()
        ' The server reads its base and schema from the saved configuration. They must
        ' therefore be written before PrepararBase, or the build targets whatever base the
        ' machine used before.
        d.BaseDatos = base : d.Esquema = empresa.Esquema
        ServicioRp.GuardarConexion(d)

        PrepararBase(avance)

        ' Checked before starting the service, so a build that exits 0 without producing the
        ' schema fails here instead of as a health timeout.
        If Not ExisteEsquema(d, base, empresa.Esquema) Then
            Throw New InvalidOperationException($"La base se construyo pero no aparece el esquema '{empresa.Esquema}'. Revisa la bitacora.")
        End If
        ' Waits up to 5 minutes for the server to report healthy on this exact base, otherwise
        ' throws TimeoutException.
        ArrancarServicio(base, avance)

        avance?.Invoke("Poniendo los datos de la empresa...")
        ' FijarIdentidad connects directly through Npgsql, so it does not depend on the
        ' service.
        FijarIdentidad(d, base, empresa)

        Dim inst As New ConexionesGuardadas.ConexionGuardada() With {
            .Nombre = nombreCliente, .Host = d.Host, .PuertoBd = d.PuertoBd, .Usuario = d.Usuario,
            .Password = d.Password, .BaseDatos = base, .Esquema = empresa.Esquema,
            .Url = d.UrlServidor, .PuertoHttp = ServicioRp.PuertoHttp().ToString()}
        ' Errors while recording the saved connection are ignored. The base, schema and
        ' identity are already in place, so the result text is still returned.
        Try
            ConexionesGuardadas.GuardarConexion(inst, "")
            ConexionesGuardadas.Activar(nombreCliente)
            ConexionesGuardadas.MarcarExito(nombreCliente)
        Catch
        End Try

        Return $"Instalacion '{nombreCliente}' {If(retomar, "terminada (se retomo una creacion interrumpida)", "creada")} en {Tiempo(t.Elapsed)}." & Environment.NewLine &
               $"  Base: {base}   Empresa: {empresa.RazonSocial} (esquema {empresa.Esquema}, RFC {empresa.Rfc})" & Environment.NewLine &
               "  El servicio ya trabaja sobre ella. Nace con la sucursal Matriz, el Almacen general y el usuario admin." & Environment.NewLine &
               "  Siguiente paso: Importar."
    End Function

    ''' <summary>
    ''' Crea una empresa adicional dentro de la BASE QUE LA MAQUINA YA USA. El
    ''' ciclo detener, preparar-base, arrancar y fijar identidad es el mismo que
    ''' en la instalacion inicial (PrepararBase trabaja sobre la empresa activa de
    ''' la maquina, asi que un cambio de esquema lo mueve todo).
    ''' </summary>
    Public Function CrearEmpresa(empresa As DatosEmpresa, avance As Action(Of String)) As String
        Dim d As ServicioRp.DatosConexion = ServicioRp.LeerConexion()
        If Not d.Existe Then Throw New InvalidOperationException("No hay configuracion del servidor.")
        If Not NombreValido(empresa.Esquema) Then Throw New ArgumentException("La empresa se nombra en minusculas, sin espacios ni acentos (ej. norte).")
        ' Looked up in the base the machine currently uses. A name taken there is rejected
        ' before the service is touched.
        If ExisteEsquema(d, d.BaseDatos, empresa.Esquema) Then
            Throw New InvalidOperationException($"La empresa '{empresa.Esquema}' ya existe en la base {d.BaseDatos}.")
        End If

        Dim t As Stopwatch = Stopwatch.StartNew()
        avance?.Invoke("Construyendo la empresa nueva...")
        PrepararEsquema(empresa.Esquema, avance, Sub()
                                                     ' Ojo: aqui la empresa activa ya es la nueva (cambio de esquema).
                                                     avance?.Invoke("Poniendo los datos de la empresa...")
                                                     ' Runs while the configuration still points to the
                                                     ' new schema. The service is also still stopped at
                                                     ' this point, because PrepararBase left it stopped.
                                                     FijarIdentidad(d, d.BaseDatos, empresa)
                                                 End Sub)
        Return $"Empresa '{empresa.RazonSocial}' creada en {Tiempo(t.Elapsed)} " &
               $"(esquema {empresa.Esquema}, RFC {empresa.Rfc}), en la base {d.BaseDatos}." & Environment.NewLine &
               "  Ya aparece en el login para elegirla. Siguiente paso: Importar a esa empresa."
    End Function

    ''' <summary>
    ''' Toda alta de empresa (la primera o una adicional) sigue el mismo ciclo: el
    ''' servicio activa una sola empresa por maquina y "--preparar-base" construye
    ''' siempre la del servidor.env, asi que la nueva se prepara apuntando ese
    ''' archivo a su esquema, y se restituye al terminar para que la maquina siga
    ''' usando su empresa de siempre.
    ''' </summary>
    Friend Sub PrepararEsquema(esquema As String, avance As Action(Of String), Optional despues As Action = Nothing)
        Dim d As ServicioRp.DatosConexion = ServicioRp.LeerConexion()
        Dim activo As String = d.Esquema
        ' The configuration must point at the new schema before PrepararBase, because
        ' "--preparar-base" builds the schema found in the saved configuration.
        d.Esquema = esquema
        ServicioRp.GuardarConexion(d)
        Dim fallo As Boolean = True
        Try
            PrepararBase(avance)
            If Not ExisteEsquema(d, d.BaseDatos, esquema) Then
                Throw New InvalidOperationException($"La base se construyo pero no aparece el esquema '{esquema}'.")
            End If
            despues?.Invoke()
            fallo = False
        Finally
            d.Esquema = activo
            ServicioRp.GuardarConexion(d)
            Try
                ArrancarServicio(d.BaseDatos, avance)
            Catch ex As Exception When fallo
            End Try
        End Try
    End Sub

    Public Sub FijarIdentidad(d As ServicioRp.DatosConexion, base As String, e As DatosEmpresa)
        Using con As New NpgsqlConnection(Cadena(d, base, e.Esquema))
            con.Open()
            ' La clave de la empresa la pone el panel, igual que el nombre: el
            ' servidor solo aporta el ID (que en cada esquema es la 1, asi que sin
            ' el esquema en la tabla podria pisar otra empresa de la misma base).
            Dim empresaId As Integer = EmpresaIdDelEsquema(d, base, e.Esquema)
            ' The schema is quoted with embedded quotes doubled; the values go in as
            ' parameters.
            Using cmd As New NpgsqlCommand("UPDATE """ & e.Esquema.Replace("""", """""") & """.tes_empresas SET codigo=@c, nombre=@n, rfc=@r, " &
                                           "regimen_fiscal=@rf, codigo_postal=@cp, updated_at=CURRENT_TIMESTAMP WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@c", e.Codigo)
                cmd.Parameters.AddWithValue("@n", e.RazonSocial)
                cmd.Parameters.AddWithValue("@r", e.Rfc)
                cmd.Parameters.AddWithValue("@rf", e.RegimenFiscal)
                cmd.Parameters.AddWithValue("@cp", e.CodigoPostal)
                cmd.Parameters.AddWithValue("@id", empresaId)
                cmd.ExecuteNonQuery()
            End Using
            ' El catalogo global no tiene el RFC: solo se cambia el nombre que lista.
            Using cmd As New NpgsqlCommand("UPDATE global.sis_instalacion_empresas SET codigo=@c, nombre=@n " &
                                           "WHERE esquema=@e", con)
                cmd.Parameters.AddWithValue("@c", e.Codigo)
                cmd.Parameters.AddWithValue("@n", e.RazonSocial)
                cmd.Parameters.AddWithValue("@e", e.Esquema)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function LeerIdentidad(d As ServicioRp.DatosConexion, base As String, esquema As String) As DatosEmpresa
        Using con As New NpgsqlConnection(Cadena(d, base, esquema))
            con.Open()
            ' The table is unqualified and resolves through the search path set in Cadena.
            ' COALESCE keeps GetString from ever reading DBNull. Taking the lowest id matches
            ' the row chosen by EmpresaIdDelEsquema.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(codigo::text,''), COALESCE(nombre,''), COALESCE(rfc::text,''), " &
                                           "COALESCE(regimen_fiscal,''), COALESCE(codigo_postal,'') FROM tes_empresas ORDER BY id LIMIT 1", con)
                Using dr = cmd.ExecuteReader()
                    ' A schema with no company row yields Nothing.
                    If Not dr.Read() Then Return Nothing
                    Return New DatosEmpresa With {.Esquema = esquema, .Codigo = dr.GetString(0), .RazonSocial = dr.GetString(1),
                                                  .Rfc = dr.GetString(2), .RegimenFiscal = dr.GetString(3), .CodigoPostal = dr.GetString(4)}
                End Using
            End Using
        End Using
    End Function

    Public Function Tiempo(t As TimeSpan) As String
        ' 125.4 s gives "2 min 05 s", using whole minutes plus the seconds component. 42.37 s
        ' gives "42.4 s", with the decimal separator taken from the current culture.
        If t.TotalMinutes >= 1 Then Return $"{Math.Floor(t.TotalMinutes):0} min {t.Seconds:00} s"
        Return $"{t.TotalSeconds:0.0} s"
    End Function

    Public Class DatosEmpresa
        Public Property Esquema As String = ""
        Public Property Codigo As String = ""
        Public Property RazonSocial As String = ""
        Public Property Rfc As String = ""
        Public Property RegimenFiscal As String = ""
        Public Property CodigoPostal As String = ""
    End Class

End Module
