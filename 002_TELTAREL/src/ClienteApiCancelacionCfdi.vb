''' <summary>
''' Cancelar y sustituir una factura ante el SAT (POST /api/facturacion/cancelar, /cancelar-ticket-y-factura,
''' /sustituir), con la ficha de autorizacion del supervisor que pide el servidor.
''' </summary>
Partial Public Module ClienteApi

    Public Function CancelarCfdi(documentoId As Long, motivo As String, usuarioId As Integer, uuidSustitucion As String, ficha As String) As FacturacionElectronicaPos.ResultadoTimbradoDTO
        Return PostearJson(Of Object, FacturacionElectronicaPos.ResultadoTimbradoDTO)("/api/facturacion/cancelar",
            New With {.DocumentoId = documentoId, .Motivo = motivo, .UsuarioId = usuarioId, .UuidSustitucion = uuidSustitucion, .Ficha = ficha})
    End Function

    ''' <summary>La factura y su ticket: el ticket se cancela (mercancia y cobro) cuando el SAT cancela la factura.</summary>
    Public Function CancelarTicketYFactura(documentoId As Long, motivo As String, uuidSustitucion As String, ficha As String) As FacturacionElectronicaPos.CancelarTicketYFacturaResultadoDTO
        Return PostearJson(Of Object, FacturacionElectronicaPos.CancelarTicketYFacturaResultadoDTO)("/api/facturacion/cancelar-ticket-y-factura",
            New With {.DocumentoId = documentoId, .Motivo = motivo, .UsuarioId = Sesion.UsuarioActualID, .UuidSustitucion = uuidSustitucion, .Ficha = ficha})
    End Function

    ''' <summary>Sin uuid, timbra la factura corregida que sustituye a la anterior; con uuid, cancela la anterior por esa.</summary>
    Public Function SustituirCfdi(documentoId As Long, ficha As String, uuidSustitucion As String,
                                  observaciones As List(Of FacturacionElectronicaPos.ObservacionPartidaDTO),
                                  correccion As FacturacionElectronicaPos.CorreccionCfdiDTO) As FacturacionElectronicaPos.SustitucionCfdiResultadoDTO
        Return PostearJson(Of Object, FacturacionElectronicaPos.SustitucionCfdiResultadoDTO)("/api/facturacion/sustituir",
            New With {.DocumentoId = documentoId, .UsuarioId = Sesion.UsuarioActualID, .UuidSustitucion = uuidSustitucion, .Ficha = ficha,
                      .ObservacionesPartidas = observaciones, .Correccion = correccion})
    End Function

End Module
