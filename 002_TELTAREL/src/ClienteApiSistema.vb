''' <summary>Lo del sistema que pide el menu principal: acerca de, licencia, modulos, mi contrasena y el aviso del respaldo.</summary>
Partial Public Module ClienteApi

    Public Function ObtenerAboutInfo() As AboutInfoDTO
        Return ObtenerJson(Of AboutInfoDTO)("/api/sistema/about")
    End Function

    Public Function ObtenerEstadoLicencia() As LicenciaEstadoDTO
        Return ObtenerJson(Of LicenciaEstadoDTO)("/api/sistema/licencia")
    End Function

    Public Function ObtenerModulos() As List(Of ModuloEstadoDTO)
        Return If(ObtenerJson(Of List(Of ModuloEstadoDTO))("/api/sistema/modulos"), New List(Of ModuloEstadoDTO)())
    End Function

    ''' <summary>La prueba de esos modulos por los dias dados (la da el servidor, una vez por modulo).</summary>
    Public Function OtorgarDemo(modulos As IEnumerable(Of String), dias As Integer) As ResultadoSimpleDTO
        Return PostearJson(Of OtorgarDemoRequestDTO, ResultadoSimpleDTO)("/api/sistema/licencia/demo",
            New OtorgarDemoRequestDTO With {.Modulos = modulos.ToList(), .Dias = dias})
    End Function

    ''' <summary>El usuario de la sesion cambia su propia contrasena; un rechazo sale con el mensaje del servidor.</summary>
    Public Sub CambiarMiPassword(actual As String, nueva As String)
        PostearJson(Of CambiarMiPasswordDTO, ResultadoSimpleDTO)("/api/sistema/mi-password",
            New CambiarMiPasswordDTO With {.Actual = If(actual, ""), .Nueva = If(nueva, "")})
    End Sub

    Public Function ObtenerAvisoRespaldoDiario() As RespaldoNubePos.AvisoRespaldoDiarioDTO
        Return ObtenerJson(Of RespaldoNubePos.AvisoRespaldoDiarioDTO)("/api/respaldo-nube/aviso-diario")
    End Function

    Public Sub MarcarAvisoRespaldoDiarioVisto()
        PostearJson(Of Object, Object)("/api/respaldo-nube/aviso-diario/visto", Nothing)
    End Sub

    Public Function ObtenerSolicitudLicencia() As SolicitudLicenciaDTO
        Return ObtenerJson(Of SolicitudLicenciaDTO)("/api/sistema/licencia/solicitud")
    End Function

    ''' <summary>Importa el contenido de un archivo .lic; el resultado dice que se encendio.</summary>
    Public Function ImportarLicencia(contenido As String) As ImportacionLicenciaDTO
        Return PostearJson(Of ImportarLicenciaRequestDTO, ImportacionLicenciaDTO)("/api/sistema/licencia/importar",
            New ImportarLicenciaRequestDTO With {.Contenido = If(contenido, "")})
    End Function

    Public Function CambiarInterruptorPaquete(codigo As String, encendido As Boolean) As ResultadoSimpleDTO
        Return PostearJson(Of InterruptorModuloRequestDTO, ResultadoSimpleDTO)("/api/sistema/paquetes/interruptor",
            New InterruptorModuloRequestDTO With {.Codigo = codigo, .Encendido = encendido})
    End Function

    Public Function CambiarInterruptorModulo(codigo As String, encendido As Boolean) As ResultadoSimpleDTO
        Return PostearJson(Of InterruptorModuloRequestDTO, ResultadoSimpleDTO)("/api/sistema/modulos/interruptor",
            New InterruptorModuloRequestDTO With {.Codigo = codigo, .Encendido = encendido})
    End Function

    ''' <summary>Los envios de dinero que esperan a que el usuario de la sesion los reciba.</summary>
    Public Function ObtenerEnviosPorRecibir() As List(Of EnvioDineroDTO)
        Return If(ObtenerJson(Of List(Of EnvioDineroDTO))("/api/tesoreria/por-recibir"), New List(Of EnvioDineroDTO)())
    End Function

    ''' <summary>
    ''' Espera (hasta 25 s en el servidor) a que cambien las solicitudes de autorizacion despues de
    ''' la generacion dada; devuelve la generacion nueva y las pendientes que el usuario ve.
    ''' </summary>
    Public Function EsperarSolicitudesAutorizacion(generacion As Long) As EsperaSolicitudesDTO
        Return ObtenerJson(Of EsperaSolicitudesDTO)($"/api/solicitudes-autorizacion/esperar?gen={generacion}")
    End Function

    ''' <summary>Este equipo se reporta al monitor de soporte remoto con su nombre; un fallo se calla.</summary>
    Public Sub ReportarSoporteRemoto()
        Try
            PostearJson(Of ReportarSoporteEquipoDTO, Object)("/api/soporte/equipo/reportar",
                New ReportarSoporteEquipoDTO With {.Nombre = Environment.MachineName})
        Catch
        End Try
    End Sub

End Module
