Imports System.Text.Json
Imports Npgsql
''' <summary>
''' Inicializacion de una caja (POS) por archivo. Complemento de la
''' inicializacion remota del CENTRAL (archivo 038) para cuando no hay
''' red: una SD, un correo, lo que sea.
'''
''' Es el mismo catalogo y el mismo destino que el pull por HTTP: la
''' diferencia es el medio. Por eso reusa el MISMO aplicador (
''' SincronizacionPos.AplicarPaquete) — no hay una segunda logica de
''' catalogo que mantener sincronizada, y un cambio en el aplicador llega
''' solo tambien aqui.
'''
''' En comun con el 038: el aplicador (y con el la salvaguarda del 043
''' contra borrar codigos referenciados), la declaracion de identidad
''' (tabla OBLIGATORIA de los eventos POS), y el token del sitio.
''' La diferencia: el archivo NACE del catalogo completo desde el central
''' al exportar, y al importar no habia que guardar el token a mano — el
''' archivo trae todo. Eso es para lo que sirve el medio fisico: llevar
''' secretos sin pasar por la red abierta.
'''
''' El central no se "inicializa", se abre y se le da de alta en Sistema
''' > Instalacion — esta es la llanta de refaccion, no el carro.
''' </summary>
Public Module InicializacionSitioPos
    ''' <summary>
    ''' Las tablas que solo se traen al nacer y NUNCA en los pulls. La razon
    ''' es la misma que para la empresa (043): pisarlas por goteo es como
    ''' perder la rueda de refaccion con la que ya habias arrancado. sis_modulos
    ''' — la lista de lo que el sitio tiene activo — NO cambia sola: si el
    ''' central activa un modulo manana, esta caja recibe la sucursal y la
    ''' actualizacion, y se queda sorda a los eventos del modulo nuevo. Para
    ''' encenderlo otra vez hay que generar un archivo nuevo desde el central
    ''' y reinicializar. Que es exactamente lo correcto: activar un modulo es
    ''' una decision de instalacion, no de tiempo.
    ''' </summary>
    Public ReadOnly TablasSoloAlNacer As String() = {"sis_modulos"}

    ''' <summary>
    ''' Arma el archivo de inicializacion de UNA sucursal concreta.
    ''' </summary>
    Public Function Exportar(codigoSitio As String, usuario As String,
                             Optional urlCentral As String = "") As InicializacionSitioDTO
        ' Checked before any connection is opened. The lookup uses the trimmed code, so spaces
        ' around the input don't matter.
        If String.IsNullOrWhiteSpace(codigoSitio) _
            Then Throw New ArgumentException("Falta el codigo del sitio.")

        Dim s As SitioSyncDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            s = SincronizacionPos.SitioPorCodigo(cn, codigoSitio.Trim())
        End Using
        ' A missing site, or the central itself, stops here before anything is registered remotely
        ' or any catalogue is read.
        If s Is Nothing Then _
            Throw New InvalidOperationException("No existe el sitio '" & codigoSitio & "' en este central. Primero se da de alta en Sincronizacion, con su empresa y sus sucursales.")
        If s.EsCentral Then _
            Throw New InvalidOperationException("El central no se inicializa desde un archivo: el archivo lo GENERA el.")

        ' --- Cuales sucursales le tocan a esta sucursal: las SUYAS -------
        ' Un archivo de sucursal NO se inicializa entero: se inicializa
        ' recortado a las sucursales que ESTA CAJA opera. Para eso las
        ' declara. El pull ya filtra y explota por sitio (038 y 040); el
        ' archivo es la misma idea pero se liquida una sola vez.
        Dim sucs As New List(Of Integer)
        ' Ordered by id, so the same declaration always yields the same Sucursales list in the
        ' file.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cm As New NpgsqlCommand(
                "SELECT sucursal_id FROM sync_sitio_sucursales WHERE sitio_id=@s ORDER BY sucursal_id", cn)
                cm.Parameters.AddWithValue("@s", s.Id)
                Using rd = cm.ExecuteReader()
                    Do While rd.Read() : sucs.Add(rd.GetInt32(0)) : Loop
                End Using
            End Using
        End Using
        ' Rejected before RegistrarSitioRemoto runs, so this path never registers a site with no
        ' branches or issues it a token.
        If sucs.Count = 0 Then _
            Throw New InvalidOperationException("El sitio '" & s.Codigo & "' no tiene sucursales declaradas. Una caja que no sabe que sucursal es no puede nacer: se declara antes de generar el archivo.")

        ' Either the argument or the URL stored on the site is enough. When both exist, the
        ' argument wins.
        If String.IsNullOrWhiteSpace(urlCentral) AndAlso String.IsNullOrWhiteSpace(s.UrlCentral) _
            Then Throw New InvalidOperationException("Falta decir a que direccion va a reportar esta caja (por ejemplo http://192.168.1.10:5080). Sin eso nace sin saber a quien hablarle, y eso no se descubre hasta que alguien espera sus ventas.")

        ' --- Registrar el sitio alla y tomar su token -------------------
        ' Es un alta real en el central (como crear el sitio en
        ' Sincronizacion), idempotente: si ya estaba, devuelve el MISMO
        ' token. Ese token viaja dentro del archivo.
        Dim token = SincronizacionPos.RegistrarSitioRemoto(s, sucs, Nothing)

        ' --- El catalogo completo de esas sucursales --------------------
        ' Desde(0) salvo para las tablas append-only, igual que al nacer un
        ' sitio (ver ArmarPaqueteCatalogo). MAS las tablas de nacimiento:
        ' sis_modulos.
        Dim paquete = SincronizacionPos.ArmarPaqueteCatalogo(s, 0, Nothing)
        ' Birth tables go in after the regular catalogue. Per TablasSoloAlNacer, this file is the
        ' route by which they reach a till.
        AgregarTablasDeNacimiento(paquete)

        Dim empNombre = ""
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cm As New NpgsqlCommand("SELECT nombre FROM tes_empresas WHERE id=@e", cn)
                ' A site with no company sends 0 here, and EmpresaId 0 goes in the file. If no row
                ' comes back, the name stays empty.
                cm.Parameters.AddWithValue("@e", s.EmpresaId.GetValueOrDefault())
                Dim v = cm.ExecuteScalar()
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then empNombre = v.ToString()
            End Using
        End Using

        Return New InicializacionSitioDTO With {
            .Generado = Date.Now,
            .GeneradoPor = If(usuario, ""),
            .UrlCentral = If(Not String.IsNullOrWhiteSpace(urlCentral), urlCentral.Trim(), If(s.UrlCentral, "")),
            .SitioCodigo = s.Codigo,
            .SitioNombre = s.Nombre,
            .BloqueId = s.BloqueId,
            .Token = token,
            .EmpresaId = s.EmpresaId.GetValueOrDefault(),
            .EmpresaNombre = empNombre,
            .Sucursales = sucs,
            .IntervaloSegundos = s.IntervaloSegundos,
            .Paquete = paquete
        }
    End Function

    ''' <summary>Lee desde el central las tablas de nacimiento completas.</summary>
    Private Sub AgregarTablasDeNacimiento(paquete As PaqueteSyncDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Names reach this SQL text only from TablasSoloAlNacer. Adding a table there is all
            ' it takes to ship it whole at birth.
            For Each tbl In TablasSoloAlNacer
                Dim dto As New TablaSyncDTO With {.Tabla = tbl}
                Using cm As New NpgsqlCommand("SELECT * FROM " & tbl, cn)
                    Using rd = cm.ExecuteReader()
                        For i = 0 To rd.FieldCount - 1
                            dto.Columnas.Add(rd.GetName(i))
                        Next
                        Do While rd.Read()
                            Dim fila(rd.FieldCount - 1) As String
                            For i = 0 To rd.FieldCount - 1
                                ' NULL stays Nothing so it isn't confused with an empty string.
                                ' Values become invariant-culture text, so a decimal 1234.5 is
                                ' written "1234.5" whatever the central's locale.
                                fila(i) = If(rd.IsDBNull(i), Nothing,
                                    Convert.ToString(rd.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                            Next
                            dto.Filas.Add(fila)
                        Loop
                    End Using
                End Using
                ' A birth table with no rows is left out of the package and adds nothing to
                ' TotalFilas.
                If dto.Filas.Count > 0 Then
                    paquete.Tablas.Add(dto)
                    paquete.TotalFilas += dto.Filas.Count
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Aterriza un archivo de inicializacion en esta base: se registra como
    ''' sitio local (dejandolo identificado sin conexion), se deja el token,
    ''' se aplica el catalogo y se declara su identidad.
    ''' </summary>
    Public Function Importar(dto As InicializacionSitioDTO,
                             Optional reemplazar As Boolean = False) As ResultadoSyncDTO
        If dto Is Nothing Then Throw New ArgumentException("El archivo de inicializacion viene vacio.")
        ' Anything above format 1 is refused before a single write, so this till never applies a
        ' layout it doesn't know.
        If dto.Formato > 1 _
            Then Throw New InvalidOperationException("Este archivo lo genero una version mas nueva (formato " & dto.Formato & "). Actualiza esta caja antes de inicializarla.")
        If String.IsNullOrWhiteSpace(dto.SitioCodigo) _
            Then Throw New ArgumentException("El archivo no dice de que sitio es.")
        ' Checked up front so a file without a catalogue never registers the site and leaves it
        ' half born.
        If dto.Paquete Is Nothing OrElse dto.Paquete.Tablas.Count = 0 _
            Then Throw New ArgumentException("El archivo no trae catalogo. Se genera de nuevo desde el central.")

        ' 1) Registrar la caja como SITIO LOCAL y dejarla identificada antes
        ' de aplicar nada (si el catalogo falla, al menos ya nace con su nombre).
        SincronizacionPos.ActivarSitioLocal(dto.SitioCodigo, dto.SitioNombre, False,
                                            dto.BloqueId, dto.UrlCentral, dto.EmpresaId, dto.Sucursales, reemplazar)

        ' 2) El token, si el archivo lo trae.
        GuardarToken(dto.SitioCodigo, dto.Token)

        ' 3) El catalogo. Mismo modo que el pull.
        Dim res = SincronizacionPos.AplicarPaquete(dto.Paquete, SincronizacionPos.ModoAplicacion.Catalogo)

        ' 4) La identidad y el intervalo — la MISMA causa de todo: sin
        ' identidad no se genera un evento, y el pull no jala.
        Try
            SincronizacionPos.DeclararIdentidadLocal(dto.EmpresaId, dto.Sucursales)
        Catch
            ' Ya la habia (re-inicializar en la misma base): conserva lo actual.
        End Try
        ' An interval of 0 or less keeps whatever the till already had. A failure setting it
        ' doesn't stop the import.
        If dto.IntervaloSegundos > 0 Then
            Try
                SincronizacionPos.FijarIntervaloLocal(dto.IntervaloSegundos)
            Catch
            End Try
        End If

        ' Only reached when AplicarPaquete returns. If it throws, the site is already registered
        ' and identified but nothing is logged.
        SincronizacionPos.RegistrarBitacoraSync(0, "INICIALIZAR_ARCHIVO", "OK", res.Aplicados,
            "Archivo generado el " & dto.Generado.ToString(FormatoPos.FormatoFechaHora) & " para " & dto.SitioCodigo)
        Return res
    End Function

    Private Sub GuardarToken(codigo As String, token As String)
        ' A file without a token leaves the stored token untouched instead of blanking it.
        If String.IsNullOrWhiteSpace(token) Then Return
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only the es_local row with this code is updated (citext, so case-insensitive), which
            ' is why ActivarSitioLocal must run first. With no such row, nothing changes and no
            ' error is raised.
            Using cm As New NpgsqlCommand("UPDATE sync_sitios SET token=@t WHERE codigo=@c::citext AND es_local", cn)
                cm.Parameters.AddWithValue("@t", token)
                cm.Parameters.AddWithValue("@c", codigo)
                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Serializa el archivo para escribirlo a disco. Sin indentado: trae TODO
    ''' el catalogo.</summary>
    Public Function ATexto(dto As InicializacionSitioDTO) As String
        Return JsonSerializer.Serialize(dto, New JsonSerializerOptions With {
            .WriteIndented = False
        })
    End Function

    ''' <summary>Lee el archivo desde disco.</summary>
    Public Function DeTexto(texto As String) As InicializacionSitioDTO
        If String.IsNullOrWhiteSpace(texto) Then Throw New ArgumentException("El archivo esta vacio.")
        Try
            ' The JSON literal null deserializes to Nothing without error. Importar then rejects
            ' it as an empty file.
            Return JsonSerializer.Deserialize(Of InicializacionSitioDTO)(texto)
        Catch ex As Exception
            Throw New InvalidOperationException("Ese archivo no es una inicializacion de TELTAREL: " & ex.Message)
        End Try
    End Function

End Module
