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

End Module
