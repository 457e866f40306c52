''' <summary>Los turnos y cajas que consultan el arranque y los escritorios (cajero, almacen, supervisor).</summary>
Partial Public Module ClienteApi

    ''' <summary>Respuesta {"valor": ...} de las banderas de caja.</summary>
    Private Class ValorRespuestaDTO(Of T)
        Public Property Valor As T
    End Class

    ''' <summary>El turno abierto del usuario en la sucursal, o Nothing.</summary>
    Public Function ObtenerSesionAbiertaDelUsuario(sucursalId As Integer, usuarioId As Integer) As CajaSesionDTO
        Return ObtenerJson(Of CajaSesionDTO)($"/api/caja/sesion-abierta-usuario?sucursalId={sucursalId}&usuarioId={usuarioId}")
    End Function

    Public Function ObtenerSesionAbiertaParaCobranza(sucursalId As Integer, usuarioId As Integer) As CajaSesionDTO
        Return ObtenerJson(Of CajaSesionDTO)($"/api/caja/sesion-abierta-cobranza?sucursalId={sucursalId}&usuarioId={usuarioId}")
    End Function

    Public Function ObtenerSesionAbiertaParaPagoProveedores(sucursalId As Integer, usuarioId As Integer) As CajaSesionDTO
        Return ObtenerJson(Of CajaSesionDTO)($"/api/caja/sesion-abierta-pago-proveedores?sucursalId={sucursalId}&usuarioId={usuarioId}")
    End Function

    Public Function ObtenerSesionesAbiertas(sucursalId As Integer) As List(Of CajaSesionDTO)
        Return If(ObtenerJson(Of List(Of CajaSesionDTO))($"/api/caja/sesiones-abiertas?sucursalId={sucursalId}"), New List(Of CajaSesionDTO))
    End Function

    Public Function ObtenerCajasSucursal(sucursalId As Integer) As List(Of CajaResumenDTO)
        Return If(ObtenerJson(Of List(Of CajaResumenDTO))($"/api/caja/cajas-sucursal?sucursalId={sucursalId}"), New List(Of CajaResumenDTO))
    End Function

    Public Function ObtenerCajaUsaBascula(cajaId As Integer) As Boolean
        Dim r = ObtenerJson(Of ValorRespuestaDTO(Of Boolean))($"/api/caja/{cajaId}/usa-bascula")
        Return r IsNot Nothing AndAlso r.Valor
    End Function

    ''' <summary>El grupo de la caja (MOSTRADOR, TACTIL...).</summary>
    Public Function ObtenerCajaGrupo(cajaId As Integer) As String
        Return If(ObtenerJson(Of ValorRespuestaDTO(Of String))($"/api/caja/{cajaId}/grupo")?.Valor, "")
    End Function

    ''' <summary>Lo que le falta a la sucursal para vender, o Nothing si esta lista.</summary>
    Public Function ValidarSucursalListaParaOperar(sucursalId As Integer) As String
        Return ObtenerJson(Of MensajeDTO)($"/api/caja/validar-sucursal-lista-para-operar?sucursalId={sucursalId}")?.Mensaje
    End Function

    ''' <summary>El perfil del usuario es de cajero (su pantalla de inicio es la caja).</summary>
    Public Function EsPerfilDeCaja(usuarioId As Integer) As Boolean
        Dim r = ObtenerJson(Of ValorRespuestaDTO(Of Boolean))($"/api/caja/es-perfil-de-caja?usuarioId={usuarioId}")
        Return r IsNot Nothing AndAlso r.Valor
    End Function

    ''' <summary>El repositorio de dinero a cargo del usuario de la sesion.</summary>
    Public Function ObtenerMiRepositorio() As RepositorioPropioDTO
        Return ObtenerJson(Of RepositorioPropioDTO)("/api/tesoreria/mi-repositorio")
    End Function

    ''' <summary>
    ''' Espera (hasta 25 segundos en el servidor) a que llegue mercancia de una empresa hermana
    ''' despues de la generacion dada; devuelve la generacion nueva y lo que esta por recibirse.
    ''' </summary>
    Public Function EsperarMercanciaHermana(generacion As Long) As HermanasBandejaPos.EsperaPorRecibirDTO
        Return ObtenerJson(Of HermanasBandejaPos.EsperaPorRecibirDTO)($"/api/hermanas/por-recibir/esperar?gen={generacion}")
    End Function

    ''' <summary>
    ''' Espera (hasta 25 s en el servidor) a que cambien los avisos de traspaso de la caja despues
    ''' de la generacion dada: pedidos por surtir y envios por recibir.
    ''' </summary>
    Public Function EsperarAvisosTraspasoCaja(generacion As Long) As EsperaTraspasosDTO
        Return ObtenerJson(Of EsperaTraspasosDTO)($"/api/traspasos/avisos-caja/esperar?gen={generacion}")
    End Function

    ''' <summary>El corte reabierto que le quedo al usuario de la sesion; Nothing si no tiene (204).</summary>
    Public Function ObtenerMiCorteReabierto() As CorteReabiertoDTO
        Return ObtenerJson(Of CorteReabiertoDTO)("/api/caja/cortes/reabierto-mio")
    End Function

    Public Function ObtenerCorteReabierto(cajaSesionId As Long) As CorteReabiertoDTO
        Return ObtenerJson(Of CorteReabiertoDTO)($"/api/caja/cortes/{cajaSesionId}/reabierto")
    End Function

End Module
