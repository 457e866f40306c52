' La llamada de CedulaFiscalClienteForm (la cedula fiscal del cliente que se carga desde la caja).
Partial Public Module ClienteApi

    ''' <summary>Guarda RFC, razon social, CP y regimen fiscal, CURP y correo del cliente: POST /api/clientes/datos-fiscales.</summary>
    Public Sub GuardarDatosFiscalesCliente(datos As ClienteDatosFiscalesDTO)
        PostearJson(Of ClienteDatosFiscalesDTO, ResultadoSimpleDTO)("/api/clientes/datos-fiscales", datos)
    End Sub

End Module
