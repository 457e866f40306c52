Imports Npgsql
Imports Serilog

''' <summary>
''' Interruptores de licencia para el administrador de sistema: se prende
''' lo que el cliente contrato.
'''
''' Aqui no se renta nada: es un APAGADOR. Encender solo es posible para
''' un modulo que el techo (las licencias instaladas mas las pruebas
''' vigentes) incluye. Apagar es libre, siempre que ningun modulo
''' encendido dependa del que se apaga.
'''
''' El techo lo manda la COMBINACION DE LICENCIAS DE CLIENTE guardadas en
''' sis_licencias: cada paquete da su palabra. Cuando no hay licencia de
''' cliente, el techo cae a la logica legacy de una sola licencia.
''' </summary>
Public Module LicenciaPos

    Public Const EstadoSinLicencia As String = "SIN_LICENCIA"
    Public Const EstadoDemo As String = "DEMO"
    Public Const DiasDemoPorDefecto As Integer = 30

    ''' <summary>Gracia, en dias, que tiene una licencia vencida antes de apagarse.
    ''' Una DEMO no tiene gracia.</summary>
    Public Const DiasGraciaVencimiento As Integer = 7

    ''' <summary>Modulos que la importacion de una licencia no enciende por si
    ''' sola: se quedan como esten.</summary>
    Public ReadOnly NacenApagados As New HashSet(Of String)(
        {"PRODUCCION", "LOGISTICA"}, StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Deja al administrador probar modulos una sola vez: prende los
    ''' modulos elegidos contando DIAS, por unica ocasion cada uno. El
    ''' chequeo de unica vez es por modulo en BD (prueba_inicio) y en la
    ''' marca local del equipo.
    ''' </summary>
    Public Function OtorgarDemo(modulos As IEnumerable(Of String), Optional dias As Integer = DiasDemoPorDefecto) As ResultadoSimpleDTO
        If dias <= 0 Then dias = DiasDemoPorDefecto
        Dim lista = (If(modulos, Enumerable.Empty(Of String)())) _
            .Select(Function(m) (If(m, "")).Trim.ToUpperInvariant) _
            .Where(Function(m) m.Length > 0).Distinct.ToArray
        Dim otorgados As New List(Of String)
        Dim yaProbados As New List(Of String)
        Dim yaVienen As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim techo = ObtenerTecho(cn)
            Dim maquina = MarcaPruebas.Leer()
            Using cmLista As New NpgsqlCommand(
                "SELECT codigo, (prueba_inicio IS NOT NULL) FROM sis_modulos WHERE codigo <> 'SISTEMA'", cn)
                Using rd = cmLista.ExecuteReader()
                    While rd.Read()
                        Dim codigo = rd.GetString(0)
                        If lista.Contains(codigo.ToUpperInvariant) Then
                            If rd.GetBoolean(1) OrElse maquina.Contains(codigo) Then
                                yaProbados.Add(codigo)
                            ElseIf techo.Item1 OrElse techo.Item2.Contains(codigo) Then
                                yaVienen.Add(codigo)
                            Else
                                otorgados.Add(codigo)
                            End If
                        End If
                    End While
                End Using
            End Using
            If otorgados.Count = 0 Then
                Dim msj = "Elige al menos un modulo para la prueba."
                If yaProbados.Count > 0 Then
                    msj = "Ya se probaron antes: " & String.Join(", ", yaProbados) &
                          ". La prueba de un modulo es de una sola vez."
                End If
                If yaVienen.Count > 0 AndAlso yaProbados.Count = 0 Then
                    msj = "Ya vienen en la licencia: " & String.Join(", ", yaVienen) &
                          ". No hay nada que probar."
                End If
                Return New ResultadoSimpleDTO With {.Exito = False, .Mensaje = msj}
            End If
            ' contar en dias y encender los modulos de la prueba
            Using cm As New NpgsqlCommand(
                "UPDATE sis_modulos SET prueba_inicio=CURRENT_DATE, prueba_vence=(CURRENT_DATE + (@dias || ' days')::interval)::date, " &
                "activo=true, updated_at=CURRENT_TIMESTAMP WHERE codigo = ANY(@mods)", cn)
                cm.Parameters.AddWithValue("@dias", dias)
                cm.Parameters.AddWithValue("@mods", otorgados.ToArray)
                cm.ExecuteNonQuery()
            End Using
        End Using
        ' prende logica y UI ya, en la sesion activa
        AdminSistemaPos.AplicarModulosLicenciados()
        MarcaPruebas.Registrar(otorgados)
        Bitacora.RegistrarBitacora("DEMO_OTORGADA", "sis_modulos", 0, dias.ToString() & " dias, modulos: " & String.Join(", ", otorgados))
        Dim msjOk = "Prueba de " & dias.ToString() & " dias activada para: " & String.Join(", ", otorgados) & "."
        If yaProbados.Count > 0 Then msjOk &= " No se incluyeron (ya se probaron antes): " & String.Join(", ", yaProbados) & "."
        If yaVienen.Count > 0 Then msjOk &= " No hacian falta (ya vienen en la licencia): " & String.Join(", ", yaVienen) & "."
        Return New ResultadoSimpleDTO With {.Exito = True, .Mensaje = msjOk}
    End Function

    ''' <summary>El techo con su propia conexion. Abierto ante cualquier fallo.</summary>
    Public Function ObtenerTecho() As (Abierto As Boolean, Modulos As HashSet(Of String))
        Dim vacio As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Return ObtenerTecho(cn)
            End Using
        Catch
            Return (True, vacio)
        End Try
    End Function

    ''' <summary>Modulos encendidos que el techo permite, mas los internos y SISTEMA.</summary>
    Public Function ModulosDisponibles(cn As NpgsqlConnection) As HashSet(Of String)
        Dim r As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim techo = ObtenerTecho(cn)
        Using cm As New NpgsqlCommand(
            "SELECT codigo, COALESCE(contratacion,'') FROM sis_modulos WHERE activo = true", cn)
            Using rd = cm.ExecuteReader()
                While rd.Read()
                    Dim codigo = rd.GetString(0)
                    If String.Equals(rd.GetString(1), "INTERNO", StringComparison.OrdinalIgnoreCase) OrElse techo.Abierto OrElse techo.Modulos.Contains(codigo) Then
                        r.Add(codigo)
                    End If
                End While
            End Using
        End Using
        r.Add("SISTEMA")
        Return r
    End Function

    ''' <summary>Traduce la edicion firmada a su paquete y si el paquete es
    ''' BASE. ADICIONAL_X lo traduce a X como adicional (no base). Una
    ''' edicion desconocida hereda su nombre como paquete base.</summary>
    Public Function PaqueteDeEdicion(edicion As String) As (Paquete As String, EsBase As Boolean)
        Dim ed = (If(edicion, "")).Trim.ToUpperInvariant
        If ed.StartsWith("ADICIONAL_") Then
            Return (NormalizarPaquete(ed.Substring("ADICIONAL_".Length)), False)
        End If
        Return (NormalizarPaquete(ed), True)
    End Function

    ''' <summary>Unifica los nombres de paquete que puede traer una edicion.</summary>
    Private Function NormalizarPaquete(valor As String) As String
        Select Case valor
            Case "RP_BASICO", "RP" : Return "RP"
            Case "CONTROL_PERSONAL", "PERSONAL" : Return "PERSONAL"
            Case "PUNTO_VENTA" : Return "PUNTO_VENTA"
            Case Else : Return If(valor.Length = 0, "GENERAL", valor)
        End Select
    End Function

    ''' <summary>Gracia de una licencia vencida: la DEMO no tiene; lo demas, 7
    ''' dias contados desde su vencimiento.</summary>
    Public Function GraciaDe(estado As String) As Integer
        Return If(String.Equals(estado, EstadoDemo, StringComparison.OrdinalIgnoreCase),
                  0, DiasGraciaVencimiento)
    End Function

    ''' <summary>True si la licencia ya vencio y acabo su gracia.</summary>
    Public Function Apagada(estado As String, diasVencida As Integer?) As Boolean
        Return diasVencida.HasValue AndAlso diasVencida.Value > GraciaDe(estado)
    End Function

    ''' <summary>
    ''' Combinacion de TODAS las licencias de cliente guardadas. Null si la
    ''' base no lleva ninguna (o no esta la tabla) y hay que caer a la
    ''' logica legacy de la licencia unica.
    ''' </summary>
    Private Function TechoDesdeLicencias(cn As NpgsqlConnection) As (Abierto As Boolean, Modulos As HashSet(Of String))?
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_licencias") Then
            Return Nothing
        End If
        ' todo lo que hay, vigente o no, autentico o no
        Dim grupos As New List(Of (Paquete As String, EsBase As Boolean,
                                   Estado As String, Vencida As Boolean,
                                   ModulosCrudo As String, Vigente As Boolean))
        Using cm As New NpgsqlCommand(
            "SELECT paquete, es_base, empresa, equipo, version_sistema, edicion, estado, limite_empleados, permite_movil, serie, fecha_inicio, limite_usuarios, duracion_dias, firma, permite_fiscal, permite_rh, formato, modulos, " &
            "CASE WHEN duracion_dias > 0 AND fecha_inicio IS NOT NULL THEN CURRENT_DATE - (fecha_inicio + duracion_dias) END dias_vencida " &
            "FROM sis_licencias", cn)
            Using rd = cm.ExecuteReader()
                While rd.Read()
                    Dim fi = If(rd.IsDBNull(10), "", Convert.ToDateTime(rd(10)).ToString("yyyy-MM-dd"))
                    Dim vigente = LicenciaSeguridad.VerificarFirmaBD(
                        rd.GetString(2), rd.GetString(3), rd.GetString(4), rd.GetString(5), rd.GetString(6),
                        rd.GetInt32(7), rd.GetBoolean(8), rd.GetString(9), fi, rd.GetInt32(11),
                        rd.GetInt32(12), rd.GetString(13), rd.GetBoolean(14), rd.GetBoolean(15),
                        rd.GetInt32(16), rd.GetString(17))
                    grupos.Add((rd.GetString(0), rd.GetBoolean(1), rd.GetString(6), Apagada(rd.GetString(6), If(Not rd.IsDBNull(18), CType(rd.GetInt32(18), Integer?), Nothing)), rd.GetString(17), vigente))
                End While
            End Using
        End Using
        If grupos.Count = 0 Then
            Return Nothing
        End If
        Dim mods As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' cada PAQUETE da su palabra: cuenta si su licencia base autentica
        ' sigue sin apagarse; entonces suma los modulos de sus licencias
        ' autenticas.
        For Each g In grupos.GroupBy(Function(f) f.Paquete, StringComparer.OrdinalIgnoreCase)
            Dim licencia = g.FirstOrDefault(Function(f) f.EsBase AndAlso f.Vigente)
            If licencia.ModulosCrudo IsNot Nothing AndAlso Not licencia.Vencida Then
                For Each otro In g.Where(Function(f) f.Vigente)
                    mods.UnionWith(LicenciaSeguridad.ModulosDeTexto(otro.ModulosCrudo))
                Next
            End If
        Next
        Return (False, mods)
    End Function

    ''' <summary>
    ''' El techo completo del sistema: los modulos que el cliente contrato,
    ''' segun las licencias guardadas, mas los modulos que hoy estan EN
    ''' PRUEBA. Abierto=True con conjunto vacio ante cualquier duda: un
    ''' fallo de lectura no apaga el sistema.
    ''' </summary>
    Public Function ObtenerTecho(cn As NpgsqlConnection) As (Abierto As Boolean, Modulos As HashSet(Of String))
        Dim techo = TechoDeLicencia(cn)
        If techo.Abierto Then Return techo
        For Each p In ModulosEnPrueba(cn)
            techo.Modulos.Add(p)
        Next
        Return techo
    End Function

    Public Function ModulosEnPrueba(cn As NpgsqlConnection) As List(Of String)
        Dim r As New List(Of String)
        Try
            Using cm As New NpgsqlCommand(
                "SELECT codigo FROM sis_modulos WHERE prueba_vence IS NOT NULL AND prueba_vence >= CURRENT_DATE", cn)
                Using rd = cm.ExecuteReader()
                    While rd.Read()
                        r.Add(rd.GetString(0))
                    End While
                End Using
            End Using
        Catch
        End Try
        Return r
    End Function

    Private Function TechoDeLicencia(cn As NpgsqlConnection) As (Abierto As Boolean, Modulos As HashSet(Of String))
        Dim lic As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim combinado = TechoDesdeLicencias(cn)
            If combinado.HasValue Then Return combinado.Value
            If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "sis_empresa_configuracion", "licencia_modulos") Then
                Return (True, lic)
            End If
            Using cmLic As New NpgsqlCommand(
                "SELECT nombre, COALESCE(licencia_equipo,''), version_sistema, version_licencia, estado_licencia, limite_empleados, permite_movil, COALESCE(serie_licencia,''), fecha_inicio_licencia, limite_usuarios, COALESCE(duracion_dias_licencia,0), COALESCE(licencia_firma,''), permite_fiscal, permite_rh, licencia_formato, COALESCE(licencia_modulos,''), " &
                "GREATEST(CURRENT_DATE - fecha_vencimiento_licencia::date, " &
                "  CASE WHEN licencia_formato >= 3 AND COALESCE(duracion_dias_licencia,0) > 0 AND fecha_inicio_licencia IS NOT NULL " &
                "       THEN CURRENT_DATE - (fecha_inicio_licencia + duracion_dias_licencia) END) dias_vencida " &
                "FROM sis_empresa_configuracion WHERE id=1", cn)
                Using rdLic = cmLic.ExecuteReader()
                    If Not rdLic.Read() Then ' sin fila de configuracion
                        Return (True, lic)
                    End If
                    Dim estado = rdLic.Item(4).ToString
                    If Apagada(estado, If(IsDBNull(rdLic.Item(16)), CType(Nothing, Integer?), Convert.ToInt32(rdLic.Item(16)))) Then
                        Return (False, lic)
                    End If
                    Dim formato = Convert.ToInt32(rdLic.Item(14))
                    Dim crudo As String = rdLic.Item(15).ToString
                    Dim firma As String = rdLic.Item(11).ToString
                    If String.Equals(estado, EstadoSinLicencia, StringComparison.OrdinalIgnoreCase) Then
                        Return (False, lic)
                    End If
                    If formato < 3 Then
                        Return (firma.Length > 0, lic)
                    End If
                    Dim fechaInicio = If(IsDBNull(rdLic.Item(8)), "", Convert.ToDateTime(rdLic.Item(8)).ToString("yyyy-MM-dd"))
                    If Not LicenciaSeguridad.VerificarFirmaBD(
                        rdLic.Item(0).ToString, rdLic.Item(1).ToString,
                        rdLic.Item(2).ToString, rdLic.Item(3).ToString,
                        rdLic.Item(4).ToString, Convert.ToInt32(rdLic.Item(5)),
                        Convert.ToBoolean(rdLic.Item(6)), rdLic.Item(7).ToString,
                        fechaInicio, Convert.ToInt32(rdLic.Item(9)), Convert.ToInt32(rdLic.Item(10)),
                        firma,
                        Convert.ToBoolean(rdLic.Item(12)), Convert.ToBoolean(rdLic.Item(13)),
                        formato, crudo) Then
                        Return (False, lic)
                    End If
                    Return (False, LicenciaSeguridad.ModulosDeTexto(crudo))
                End Using
            End Using
        Catch
            Return (True, lic)
        End Try
    End Function


    ''' <summary>
    ''' Carpeta local del equipo donde se guardan copias de las licencias
    ''' aplicadas (.lic), para readoptarlas en bases nuevas o restauradas.
    ''' </summary>
    Public ReadOnly Property CarpetaLicenciasEquipo As String
        Get
            Return CarpetaMaquina.Carpeta("licencias")
        End Get
    End Property

    Private Sub GuardarCopiaEnEquipo(serie As String, contenido As String)
        Try
            If Not IO.Directory.Exists(CarpetaLicenciasEquipo) Then
                IO.Directory.CreateDirectory(CarpetaLicenciasEquipo)
            End If
            Dim nombre = If(serie, "LICENCIA")
            Dim seguro = New String(nombre.Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c).ToArray)
            If seguro = "" Then seguro = "LICENCIA"
            IO.File.WriteAllText(IO.Path.Combine(CarpetaLicenciasEquipo, seguro & ".lic"), contenido)
        Catch ex As Exception
            ' El disco local es secundario: la licencia vive en la base de datos.
        End Try
    End Sub

    ''' <summary>
    ''' Re-adopta las licencias guardadas en disco a una base que todavia
    ''' no tiene ninguna (recien creada o restaurada). Una base que ya trae
    ''' licencias propias no se toca.
    ''' </summary>
    Public Function ReadoptarLicenciasDelEquipo() As Integer
        Dim adoptadas As Integer = 0
        Try
            If Not IO.Directory.Exists(CarpetaLicenciasEquipo) Then
                Log.Information("Licencias del equipo: no existe la carpeta {Carpeta}; no hay nada que adoptar.", CarpetaLicenciasEquipo)
                Return 0
            End If
            Using cna = Conexion.ObtenerConexion()
                cna.Open()
                If Not Bitacora.ExisteTabla(cna, Conexion.BaseDatos, "sis_licencias") Then
                    Log.Warning("Licencias del equipo: la tabla sis_licencias todavia no existe en {Base}. Esta base se va a quedar SIN TECHO hasta que alguien importe una licencia.", Conexion.BaseDatos)
                    Return 0
                End If
                ' una base que ya tiene licencias propias no se toca
                Using cmConQue As New NpgsqlCommand("SELECT COUNT(*) FROM sis_licencias", cna)
                    Dim yaTraeLas = Convert.ToInt32(cmConQue.ExecuteScalar())
                    If yaTraeLas > 0 Then
                        Log.Debug("Licencias del equipo: {Base} ya tiene {N} licencia(s) propia(s); no se readopta nada.", Conexion.BaseDatos, yaTraeLas)
                        Return 0
                    End If
                End Using
            End Using
            Dim archivos = IO.Directory.GetFiles(CarpetaLicenciasEquipo, "*.lic")
            Dim descartadas As New List(Of String)
            For Each archivo In archivos
                Try
                    Dim r = ImportarLicencia(IO.File.ReadAllText(archivo), False)
                    If r.Exito Then
                        adoptadas += 1
                    Else
                        descartadas.Add(IO.Path.GetFileName(archivo) & ": " & r.Mensaje)
                    End If
                Catch ex As Exception
                    descartadas.Add(IO.Path.GetFileName(archivo) & ": " & ex.Message)
                End Try
            Next
            If adoptadas > 0 Then
                Log.Information("Licencias readoptadas del equipo: {Adoptadas} de {Total} (base nueva sin licencia propia).", adoptadas, archivos.Length)
            End If
            For Each d In descartadas
                Log.Warning("Licencia del equipo DESCARTADA -- {Detalle}", d)
            Next
            If adoptadas = 0 AndAlso archivos.Length > 0 Then
                Log.Warning("Esta base no adopto NINGUNA de las {Total} licencia(s) que hay en {Carpeta}: va a comportarse como si no tuviera licencia. Id de equipo de este servidor: {Id}",
                            archivos.Length, CarpetaLicenciasEquipo, LicenciaSeguridad.ObtenerIdEquipo())
            End If
        Catch ex As Exception
            ' El arranque no se detiene por esto: una base sin licencia
            ' sigue siendo valida.
        End Try
        Return adoptadas
    End Function

    ''' <summary>Guarda la licencia en el catalogo sis_licencias: idempotente
    ''' por serie, sin encender nada.</summary>
    Private Sub GuardarEnCatalogo(cn As NpgsqlConnection, lic As LicenciaFirmada, incluidos As HashSet(Of String))
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_licencias") Then
            Return ' bases sin el catalogo
        End If
        ' Una licencia base ocupa su LUGAR: reemplaza a las otras licencias
        ' base de su paquete con distinta serie.
        Dim pq = PaqueteDeEdicion(lic.Edicion)
        If pq.EsBase Then
            Using cmLimpia As New NpgsqlCommand(
                "DELETE FROM sis_licencias WHERE paquete=@p::citext AND es_base=true AND serie<>@s::citext", cn)
                cmLimpia.Parameters.AddWithValue("@p", pq.Paquete)
                cmLimpia.Parameters.AddWithValue("@s", lic.Serie)
                cmLimpia.ExecuteNonQuery()
            End Using
        End If
        Using cm As New NpgsqlCommand(
            "INSERT INTO sis_licencias (paquete,es_base,serie,empresa,equipo,version_sistema,edicion,estado,limite_empleados,limite_usuarios,permite_movil,permite_fiscal,permite_rh,modulos,formato,firma,fecha_inicio,duracion_dias,fecha_vencimiento) " &
            "VALUES (@p,@b,@s,@emp,@eq,@vs,@ed,@est,@le,@lu,@mo,@fi,@rh,@mod,@fo,@fir,@ini,@dias,@vence) " &
            "ON CONFLICT (serie) DO UPDATE SET paquete=@p, es_base=@b, empresa=@emp, equipo=@eq, version_sistema=@vs, edicion=@ed, estado=@est, limite_empleados=@le, limite_usuarios=@lu, " &
            "permite_movil=@mo, permite_fiscal=@fi, permite_rh=@rh, modulos=@mod, formato=@fo, firma=@fir, fecha_inicio=@ini, " &
            "duracion_dias=@dias, fecha_vencimiento=@vence, importada_at=CURRENT_TIMESTAMP", cn)
            cm.Parameters.AddWithValue("@p", pq.Paquete)
            cm.Parameters.AddWithValue("@b", pq.EsBase)
            cm.Parameters.AddWithValue("@s", lic.Serie)
            cm.Parameters.AddWithValue("@emp", lic.Empresa)
            cm.Parameters.AddWithValue("@eq", lic.Equipo)
            cm.Parameters.AddWithValue("@vs", lic.VersionSistema)
            cm.Parameters.AddWithValue("@ed", lic.Edicion)
            cm.Parameters.AddWithValue("@est", lic.Estado)
            cm.Parameters.AddWithValue("@le", lic.LimiteEmpleados)
            cm.Parameters.AddWithValue("@lu", lic.LimiteUsuarios)
            cm.Parameters.AddWithValue("@mo", lic.MovilHabilitado)
            cm.Parameters.AddWithValue("@fi", lic.FiscalHabilitado)
            cm.Parameters.AddWithValue("@rh", lic.RhHabilitado)
            cm.Parameters.AddWithValue("@mod", If(lic.ModulosCrudo, ""))
            cm.Parameters.AddWithValue("@fo", lic.FormatoLicencia)
            cm.Parameters.AddWithValue("@fir", lic.Firma)
            cm.Parameters.AddWithValue("@ini", lic.FechaInicio)
            cm.Parameters.AddWithValue("@dias", lic.DuracionDias)
            cm.Parameters.AddWithValue("@vence", If(lic.DuracionDias > 0,
                CType(lic.FechaInicio.AddDays(lic.DuracionDias), Object), DBNull.Value))
            cm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Lee y verifica una licencia firmada, la aplica a la configuracion
    ''' (si es base), la guarda en el catalogo, enciende los modulos que
    ''' incluye y deja una copia en el equipo.
    ''' </summary>
    Public Function ImportarLicencia(contenido As String, Optional asegurarBase As Boolean = True) As ImportacionLicenciaDTO
        Dim lic As LicenciaFirmada = Nothing
        Dim motivo As String = ""
        If Not LicenciaSeguridad.TryLeerContenido(If(contenido, "").Replace(vbCrLf, vbLf).Split({ChrW(10)}, StringSplitOptions.None), lic, motivo) Then
            Return New ImportacionLicenciaDTO With {.Exito = False, .Mensaje = motivo}
        End If
        Dim incluidos As HashSet(Of String) = lic.Modulos
        Dim encendidos As New List(Of String)
        Dim pq = PaqueteDeEdicion(lic.Edicion)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If asegurarBase Then SistemaBootstrap.AsegurarBase()
            ' solo una licencia base se escribe en la configuracion de la empresa
            If pq.EsBase Then
                Using cm As New NpgsqlCommand(
                    "UPDATE sis_empresa_configuracion SET " &
                    "nombre=@nombre, version_sistema=@vsis, version_licencia=@edicion, estado_licencia=@estado, " &
                    "serie_licencia=@serie, licencia_equipo=@equipo, licencia_firma=@firma, licencia_formato=@formato, " &
                    "licencia_modulos=@modulos, permite_movil=@movil, permite_fiscal=@fiscal, permite_rh=@rh, " &
                    "permite_nomina_fiscal=@nomfis, " &
                    "limite_empleados=@limemp, limite_usuarios=@limusr, fecha_inicio_licencia=@ini, " &
                    "duracion_dias_licencia=@dias, fecha_vencimiento_licencia=@vence, " &
                    "updated_at=CURRENT_TIMESTAMP WHERE id=1", cn)
                    cm.Parameters.AddWithValue("@nombre", lic.Empresa)
                    cm.Parameters.AddWithValue("@vsis", lic.VersionSistema)
                    cm.Parameters.AddWithValue("@edicion", lic.Edicion)
                    cm.Parameters.AddWithValue("@estado", lic.Estado)
                    cm.Parameters.AddWithValue("@serie", lic.Serie)
                    cm.Parameters.AddWithValue("@equipo", lic.Equipo)
                    cm.Parameters.AddWithValue("@firma", lic.Firma)
                    cm.Parameters.AddWithValue("@formato", lic.FormatoLicencia)
                    cm.Parameters.AddWithValue("@modulos", If(lic.ModulosCrudo, ""))
                    ' con techo abierto mandan las banderas de la licencia;
                    ' si no, los modulos que incluye
                    cm.Parameters.AddWithValue("@movil", If(lic.TechoAbierto, lic.MovilHabilitado, incluidos.Contains("MOVIL")))
                    cm.Parameters.AddWithValue("@fiscal", If(lic.TechoAbierto, lic.FiscalHabilitado, incluidos.Contains("FACT_ELECTRONICA")))
                    cm.Parameters.AddWithValue("@rh", If(lic.TechoAbierto, lic.RhHabilitado, incluidos.Contains("RECURSOS_HUMANOS")))
                    cm.Parameters.AddWithValue("@nomfis", incluidos.Contains("NOMINA_FISCAL"))
                    cm.Parameters.AddWithValue("@limemp", lic.LimiteEmpleados)
                    cm.Parameters.AddWithValue("@limusr", lic.LimiteUsuarios)
                    cm.Parameters.AddWithValue("@ini", lic.FechaInicio)
                    cm.Parameters.AddWithValue("@dias", lic.DuracionDias)
                    cm.Parameters.AddWithValue("@vence", If(lic.DuracionDias <= 0, CType(DBNull.Value, Object),
                        CType(lic.FechaInicio.AddDays(lic.DuracionDias), Object)))
                    cm.ExecuteNonQuery()
                End Using
            End If
            GuardarEnCatalogo(cn, lic, incluidos)
            ' Solo enciende lo que trae la licencia; los que nacen apagados
            ' se quedan como esten.
            For Each codigo In incluidos
                If NacenApagados.Contains(codigo) Then Continue For
                ' solo cuenta como "encendido por la licencia" si estaba apagado
                Using cmEnc As New NpgsqlCommand(
                    "UPDATE sis_modulos SET activo=true, updated_at=CURRENT_TIMESTAMP " &
                    "WHERE codigo=@c::citext AND activo=false", cn)
                    cmEnc.Parameters.AddWithValue("@c", codigo)
                    If cmEnc.ExecuteNonQuery() > 0 Then encendidos.Add(codigo)
                End Using
            Next
        End Using
        If encendidos.Count > 0 Then AdminSistemaPos.AplicarModulosLicenciados()
        ' copia local para readoptarla en bases nuevas o restauradas
        GuardarCopiaEnEquipo(lic.Serie, contenido)
        Return New ImportacionLicenciaDTO With {
            .Exito = True,
            .Mensaje = "Licencia de " & lic.Empresa & " aplicada.",
            .Empresa = lic.Empresa, .Edicion = lic.Edicion, .Estado = lic.Estado, .FormatoLicencia = lic.FormatoLicencia,
            .ModulosIncluidos = incluidos.OrderBy(Function(c) c).ToList,
            .ModulosEncendidos = encendidos
        }
    End Function

    ''' <summary>
    ''' Catalogo con estado para la ventana de administracion: que tan
    ''' licenciado esta el sistema (si el techo incluye o no el modulo)
    ''' y que tan encendido (el interruptor). Ambos son independientes.
    ''' </summary>
    Public Function ObtenerModulos() As List(Of ModuloEstadoDTO)
        Dim r As New List(Of ModuloEstadoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim techo = ObtenerTecho(cn)
            Dim maquina = MarcaPruebas.Leer()
            ' ordenados por paquete, luego por tipo de contratacion y codigo
            Using cmM As New NpgsqlCommand(
                "SELECT codigo, nombre, COALESCE(depende_de_codigo,''), activo, COALESCE(paquete,'RP'), COALESCE(contratacion,'ADDON'), (prueba_inicio IS NOT NULL), " &
                "CASE WHEN prueba_vence IS NULL THEN NULL ELSE (prueba_vence - CURRENT_DATE) END FROM sis_modulos " &
                "ORDER BY CASE COALESCE(paquete,'RP') WHEN 'PUNTO_VENTA' THEN 1 WHEN 'RP' THEN 2 WHEN 'PERSONAL' THEN 3 ELSE 4 END, " &
                "CASE COALESCE(contratacion,'ADDON') WHEN 'PAQUETE' THEN 1 WHEN 'ADDON' THEN 2 ELSE 3 END, codigo", cn)
                Using rdM = cmM.ExecuteReader()
                    While rdM.Read()
                        Dim codigo = rdM.GetString(0)
                        r.Add(New ModuloEstadoDTO With {.Codigo = codigo, .Nombre = rdM.GetString(1),
                            .DependeDe = rdM.GetString(2),
                            .Licenciado = techo.Abierto OrElse techo.Modulos.Contains(codigo),
                            .Encendido = Convert.ToBoolean(rdM(3)),
                            .Paquete = rdM.GetString(4), .Contratacion = rdM.GetString(5),
                            .PruebaUsada = Convert.ToBoolean(rdM(6)) OrElse maquina.Contains(codigo),
                            .DiasPrueba = If(Not rdM.IsDBNull(7), CType(Convert.ToInt32(rdM(7)), Integer?), Nothing)})
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>
    ''' Enciende o apaga TODO lo que trae un paquete a la vez. Respeta la
    ''' jerarquia: encender va de padres a hijos y solo lo licenciado;
    ''' apagar arrastra a los descendientes y va de hijos a padres. Un
    ''' modulo que aporta otro paquete encendido se queda como este.
    ''' </summary>
    Public Function CambiarInterruptorPaquete(paquete As String, encendido As Boolean) As (Ok As Boolean, Mensaje As String)
        Dim modulos As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim padres = LeerDependencias(cn)
            Dim filtro = If(encendido, "contratacion IN ('PAQUETE','INTERNO')", "1=1")
            Using cmM As New NpgsqlCommand(
                "SELECT codigo FROM sis_modulos WHERE paquete=@p::citext AND " & filtro, cn)
                cmM.Parameters.AddWithValue("@p", paquete)
                Using rdM = cmM.ExecuteReader()
                    While rdM.Read()
                        modulos.Add(rdM.GetString(0))
                    End While
                End Using
            End Using
            If modulos.Count = 0 Then
                Return (False, "El paquete " & paquete & " no tiene modulos.")
            End If
            If Not encendido Then
                For Each m In modulos.ToList()
                    For Each d In Descendientes(padres, m)
                        If Not modulos.Contains(d, StringComparer.OrdinalIgnoreCase) Then modulos.Add(d)
                    Next
                Next
                ' no se arrastran los que comparte otro paquete vivo
                Dim otros = ModulosDeOtrosPaquetesVivos(cn, paquete, padres)
                modulos = modulos.Where(Function(c) Not otros.Contains(c)).ToList()
                If modulos.Count = 0 Then
                    Return (False, "Todo lo que forma " & paquete & " lo comparte otro paquete que sigue encendido.")
                End If
            End If
            ' profundidad en la jerarquia: padres antes que hijos
            Dim profundidad = Function(c As String) As Integer
                                  Dim n = 0, p = c
                                  While n < 12 AndAlso padres.ContainsKey(p) AndAlso padres(p).Length > 0
                                      p = padres(p) : n += 1
                                  End While
                                  Return n
                              End Function
            If encendido Then
                Dim lic = ObtenerTecho(cn)
                If Not lic.Abierto Then modulos = modulos.Where(Function(c) lic.Modulos.Contains(c)).ToList()
                If modulos.Count = 0 Then
                    Return (False, "La licencia instalada no incluye ningun modulo de " & paquete & ".")
                End If
            End If
            Dim orden = If(encendido,
                modulos.OrderBy(Function(c) profundidad(c)).ToList(),
                modulos.OrderByDescending(Function(c) profundidad(c)).ToList())
            For Each m In orden
                Dim r = CambiarInterruptor(m, encendido)
                If Not r.Ok Then Return r
            Next
        End Using
        Return (True, "")
    End Function

    ''' <summary>
    ''' Los modulos encendidos de OTROS paquetes que tienen algo encendido,
    ''' con sus padres. Al apagar un paquete, estos no se arrastran.
    ''' </summary>
    Private Function ModulosDeOtrosPaquetesVivos(cn As NpgsqlConnection, paqueteQueSeApaga As String, padres As Dictionary(Of String, String)) As HashSet(Of String)
        Dim h As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim porPaquete As New Dictionary(Of String, List(Of (Codigo As String, Activo As Boolean)))(StringComparer.OrdinalIgnoreCase)
        Using cm As New NpgsqlCommand("SELECT codigo, COALESCE(paquete,'RP'), activo FROM sis_modulos", cn)
            Using rd = cm.ExecuteReader()
                While rd.Read()
                    Dim paquete = rd.GetString(1)
                    If Not porPaquete.ContainsKey(paquete) Then porPaquete(paquete) = New List(Of (Codigo As String, Activo As Boolean))
                    porPaquete(paquete).Add((rd.GetString(0), Convert.ToBoolean(rd(2))))
                End While
            End Using
        End Using
        For Each kv In porPaquete
            If String.Equals(kv.Key, paqueteQueSeApaga, StringComparison.OrdinalIgnoreCase) Then Continue For
            If Not kv.Value.Any(Function(m) m.Activo) Then Continue For ' paquete muerto
            For Each m In kv.Value.Where(Function(x) x.Activo)
                Dim codigo = m.Codigo
                h.Add(codigo)
                Dim n = 1
                While n <= 12 AndAlso padres.ContainsKey(codigo) AndAlso padres(codigo).Length > 0
                    codigo = padres(codigo)
                    If Not h.Add(codigo) Then Exit While
                    n += 1
                End While
            Next
        Next
        Return h
    End Function

    Private Function LeerDependencias(cn As NpgsqlConnection) As Dictionary(Of String, String)
        Dim depende As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using cm As New NpgsqlCommand(
            "SELECT codigo, COALESCE(depende_de_codigo,'') FROM sis_modulos", cn)
            Using rd = cm.ExecuteReader()
                While rd.Read()
                    depende(rd.GetString(0)) = rd.GetString(1)
                End While
            End Using
        End Using
        Return depende
    End Function

    Private Function Descendientes(padres As Dictionary(Of String, String), codigo As String) As List(Of String)
        Dim hijos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {codigo}
        Dim n = 1
        While n <= 12 ' hasta 12 niveles
            Dim nuevos = padres.Where(Function(p) hijos.Contains(p.Value) AndAlso Not hijos.Contains(p.Key)).Select(Function(p) p.Key).ToList()
            If nuevos.Count = 0 Then Exit While
            For Each h In nuevos
                hijos.Add(h)
            Next
            n += 1
        End While
        hijos.Remove(codigo)
        Return hijos.ToList()
    End Function

    ''' <summary>El interruptor: enciende o apaga un modulo. Encender
    ''' requiere que el techo (licencia + prueba vigente) lo incluya y que
    ''' su padre este encendido. Apagar requiere que ningun descendiente
    ''' siga encendido.</summary>
    Public Function CambiarInterruptor(codigo As String, encendido As Boolean) As (Ok As Boolean, Mensaje As String)
        Dim encendidoPorLicencia As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim depende = LeerDependencias(cn)
            If Not depende.ContainsKey(codigo) Then Return (False, "No existe el modulo " & codigo & ".")
            If encendido Then
                Dim lic = ObtenerTecho(cn)
                If Not lic.Abierto AndAlso Not lic.Modulos.Contains(codigo) Then
                    Return (False, "La licencia instalada no incluye el modulo " & codigo & ".")
                End If
                Dim padre = depende(codigo)
                If padre.Length > 0 Then
                    Dim pActivo = False
                    Using cmP As New NpgsqlCommand("SELECT activo FROM sis_modulos WHERE codigo=@c::citext", cn)
                        cmP.Parameters.AddWithValue("@c", padre)
                        Dim v = cmP.ExecuteScalar()
                        pActivo = (v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToBoolean(v))
                    End Using
                    If Not pActivo Then Return (False, codigo & " cuelga de " & padre & ", que esta apagado. Enciende " & padre & " primero.")
                End If
            End If
            If Not encendido Then
                Dim hijos = Descendientes(depende, codigo)
                If hijos.Count > 0 Then
                    Using cmH As New NpgsqlCommand(
                        "SELECT codigo FROM sis_modulos WHERE activo = true AND codigo = ANY(@c) ORDER BY codigo", cn)
                        cmH.Parameters.AddWithValue("@c", hijos.ToArray())
                        Using rdH = cmH.ExecuteReader()
                            While rdH.Read()
                                encendidoPorLicencia.Add(rdH.GetString(0))
                            End While
                        End Using
                    End Using
                End If
                If encendidoPorLicencia.Count > 0 Then
                    Return (False, codigo & " no se puede apagar: lo necesitan " & String.Join(", ", encendidoPorLicencia) & ". Apaga primero esos.")
                End If
            End If
            Using cm As New NpgsqlCommand(
                "UPDATE sis_modulos SET activo=@a, updated_at=CURRENT_TIMESTAMP WHERE codigo=@c::citext", cn)
                cm.Parameters.AddWithValue("@a", encendido)
                cm.Parameters.AddWithValue("@c", codigo)
                cm.ExecuteNonQuery()
            End Using
        End Using
        If encendido Then AdminSistemaPos.AplicarModulosLicenciados()
        Return (True, "")
    End Function

    ''' <summary>Arma la solicitud de licencia con el nombre de la empresa
    ''' configurada.</summary>
    Public Function CrearSolicitud() As String
        Dim empresa = "Mi empresa"
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cm As New NpgsqlCommand("SELECT nombre FROM sis_empresa_configuracion WHERE id=1", cn)
                    Dim n = cm.ExecuteScalar()
                    If n IsNot Nothing AndAlso Not IsDBNull(n) Then empresa = n.ToString()
                End Using
            End Using
        Catch
            ' Sin nombre: la solicitud es valida de todos modos.
        End Try
        Return LicenciaSeguridad.CrearSolicitud(empresa, "3.760")
    End Function

End Module
