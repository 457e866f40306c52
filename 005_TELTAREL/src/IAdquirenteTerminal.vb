''' <summary>Una terminal de pago (datáfono) que el socio conecta por USB.
''' Cada banco tiene su propio box bajo este contrato: ProtocoloBox en la nube
''' (Banorte abierto; los demás pendientes de credencial). Agregar otro
''' banco = otro módulo, sin tocar lo demás.</summary>
Public Interface IAdquirenteTerminal
    ''' <summary>Clave corta: "Banorte", "BBVA", ...</summary>
    ReadOnly Property Codigo As String

    ''' <summary>Cobra contra la terminal del socio. El box responde al
    ''' toque (terminal_queued); regresa el IdSolicitudVinculacion.</summary>
    Function Cobrar(token As String, serialPos As String, importe As Decimal,
                    propina As Decimal, referencia As String,
                    webhookUrl As String) As String

    ''' <summary>Consulta el resultado del cobro. Devuelve estado
    ''' "Aplicado"/"Negada"/"Pendiente". Si se aplicó, llena autorización/
    ''' mensaje/crudoRespuesta. Así se usa aquí, fuera de los horarios de
    ''' acuse (solo consulta), para no batallar cuando el acuse no llega.</summary>
    Function Consultar(token As String, serialPos As String, solicitudId As String,
                       ByRef autorizacion As String, ByRef mensaje As String,
                       ByRef crudo As String) As String

    ''' <summary>Cancela en la terminal un cobro trabado que aún no tiene un
    ''' resultado definitivo. No cancela lo ya cobrado: para eso el refund
    ''' (en su horario). Falla ruidoso si el banco no lo admite.</summary>
    Sub Cancelar(token As String, serialPos As String, solicitudId As String)

End Interface
