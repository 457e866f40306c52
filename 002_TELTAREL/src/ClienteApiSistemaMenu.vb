Imports System.Text.Json.Nodes

''' <summary>
''' Las llamadas de las pantallas de Sistema que abre el menu principal: el panel del dia, las llaves
''' de la API, los datos de la empresa, el correo de salida y los errores que reportan las cajas.
''' </summary>
Partial Public Module ClienteApi

    ''' <summary>El panel del dia (ventas, cobranza, inventario, cortes, pendientes...) tal como lo arma el servidor.</summary>
    Public Function ObtenerTablero(dias As Integer) As JsonNode
        Return ObtenerJson(Of JsonNode)("/api/tablero?dias=" & dias)
    End Function

    Public Function ObtenerTokensApi() As List(Of ApiTokenVistaDTO)
        Return If(ObtenerJson(Of List(Of ApiTokenVistaDTO))("/api/sistema/api-tokens"), New List(Of ApiTokenVistaDTO))
    End Function

    Public Function GenerarTokenApi(etiqueta As String) As ApiTokenGeneradoDTO
        Return PostearJson(Of GenerarApiTokenRequestDTO, ApiTokenGeneradoDTO)("/api/sistema/api-tokens/generar", New GenerarApiTokenRequestDTO With {.Etiqueta = etiqueta})
    End Function

    Public Sub RevocarTokenApi(id As String)
        PostearJson(Of RevocarApiTokenRequestDTO, Object)("/api/sistema/api-tokens/revocar", New RevocarApiTokenRequestDTO With {.Id = id})
    End Sub

    Public Function ObtenerConfiguracionEmpresa() As EmpresaConfiguracionDTO
        Return ObtenerJson(Of EmpresaConfiguracionDTO)("/api/sistema/empresa-configuracion")
    End Function

    Public Sub GuardarConfiguracionEmpresa(cfg As EmpresaConfiguracionDTO)
        PostearJson(Of EmpresaConfiguracionDTO, Object)("/api/sistema/empresa-configuracion/guardar", cfg)
    End Sub

    Public Function ObtenerCorreoSalida() As CorreoSalidaPos.CorreoSalidaConfigDTO
        Return ObtenerJson(Of CorreoSalidaPos.CorreoSalidaConfigDTO)("/api/correo-salida")
    End Function

    Public Function GuardarCorreoSalida(cfg As CorreoSalidaPos.CorreoSalidaConfigDTO) As CorreoSalidaPos.CorreoSalidaConfigDTO
        Return PostearJson(Of CorreoSalidaPos.CorreoSalidaConfigDTO, CorreoSalidaPos.CorreoSalidaConfigDTO)("/api/correo-salida", cfg)
    End Function

    Public Function ProbarCorreoSalida(para As String) As CorreoSalidaPos.ResultadoCorreoDTO
        Return PostearJson(Of CorreoSalidaPos.ProbarCorreoRequestDTO, CorreoSalidaPos.ResultadoCorreoDTO)("/api/correo-salida/probar", New CorreoSalidaPos.ProbarCorreoRequestDTO With {.Para = para})
    End Function

    Public Function ObtenerErroresCajas(dias As Integer) As ErroresClientePos.ErroresClienteRespuestaDTO
        Return ObtenerJson(Of ErroresClientePos.ErroresClienteRespuestaDTO)("/api/sistema/errores-cliente?dias=" & dias)
    End Function

    Public Function AtenderErroresCajas() As ResultadoSimpleDTO
        Return PostearJson(Of Object, ResultadoSimpleDTO)("/api/sistema/errores-cliente/atender", New Object())
    End Function

End Module
