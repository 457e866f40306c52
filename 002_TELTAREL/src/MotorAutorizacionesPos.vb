Imports System.Windows.Forms
''' <summary>
''' Motor unico de autorizaciones del desktop POS: envuelve el pedido de autorizacion + el registro
''' de las operaciones sensibles. Toda operacion sensible del POS pasa por SolicitarAutorizacion:
''' pide la captura en AutorizacionSupervisorForm, registra la autorizacion y retorna el resultado.
'''
''' Un usuario que opera en kiosco sale autorizado sin pedir clave (el kiosco es solo para ventas
''' normales).
''' </summary>
Public Module MotorAutorizacionesPos

    ''' <summary>Conveniencia: deriva el requisito de un TipoDocumentoInfo (o lo omite si es Nothing).</summary>
    Public Function SolicitarAutorizacion(tipoDoc As TipoDocumentoInfo, motivo As String, contexto As String,
                                          Optional entidad As String = Nothing, Optional entidadId As String = Nothing,
                                          Optional valorOriginal As String = Nothing, Optional valorNuevo As String = Nothing,
                                          Optional tipoOperacionCodigo As String = Nothing, Optional sucursalId As Integer? = Nothing) As ResultadoAutorizacion
        ' A null document type counts as needing no authorization, so the result is authorized
        ' with nothing recorded.
        Return SolicitarAutorizacion(tipoDoc IsNot Nothing AndAlso tipoDoc.RequiereAutorizacion, motivo, contexto,
                                     If(tipoDoc IsNot Nothing, tipoDoc.Id, CType(Nothing, Integer?)),
                                     tipoDoc?.Codigo, entidad, entidadId, valorOriginal, valorNuevo, tipoOperacionCodigo, sucursalId)
    End Function

    ''' <summary>
    ''' Punto unico. requiereAutorizacion = config del tipo de documento: si es False no se pide nada
    ''' (Autorizado=True). Si es True, y el usuario logueado opera en kiosco, sale autorizado sin pedir
    ''' clave; si no, abre la captura de ficha; si autoriza, registra en autorizaciones y retorna el
    ''' resultado.
    ''' </summary>
    Public Function SolicitarAutorizacion(requiereAutorizacion As Boolean, motivo As String, contexto As String,
                                          Optional tipoDocumentoId As Integer? = Nothing, Optional tipoDocumentoCodigo As String = Nothing,
                                          Optional entidad As String = Nothing, Optional entidadId As String = Nothing,
                                          Optional valorOriginal As String = Nothing, Optional valorNuevo As String = Nothing,
                                          Optional tipoOperacionCodigo As String = Nothing, Optional sucursalId As Integer? = Nothing,
                                          Optional aunEnKiosco As Boolean = False) As ResultadoAutorizacion
        ' Nothing is recorded here, and the result carries no authorizer.
        If Not requiereAutorizacion Then Return New ResultadoAutorizacion With {.Autorizado = True}
        ' El kiosco es solo para operar un carrito de ventas normales: quien opera en kiosco
        ' no autoriza; sale sin pedir clave ni registrar.
        ' aunEnKiosco = excepcion explicita (pedir desde el kiosco que otro autorice).
        If Not aunEnKiosco AndAlso ClienteApi.UsuarioOperaEnKiosco(Sesion.UsuarioActualID) Then Return New ResultadoAutorizacion With {.Autorizado = True, .UsuarioAutorizoId = Sesion.UsuarioActualID}
        Using dlg As New AutorizacionSupervisorForm(contexto, tipoOperacionCodigo, sucursalId, entidad, entidadId, valorOriginal, valorNuevo)
            ' Cancelling, or closing with OK but without a valid authorization, denies the request
            ' and records nothing.
            If dlg.ShowDialog() <> DialogResult.OK OrElse Not dlg.Autorizado Then
                Return New ResultadoAutorizacion With {.Autorizado = False}
            End If
            ' The record is written before returning. If this call throws, the caller never
            ' receives Autorizado = True. contexto is stored as the detail, and there is no
            ' document or register id.
            ClienteApi.RegistrarAutorizacion(tipoDocumentoId, tipoDocumentoCodigo, motivo, Sesion.UsuarioActualID,
                                             dlg.UsuarioAutorizoId, dlg.UsuarioAutorizoNombre,
                                             entidad, entidadId, valorOriginal, valorNuevo, contexto, Nothing, Nothing, dlg.Ficha)
            Return New ResultadoAutorizacion With {.Autorizado = True, .UsuarioAutorizoId = dlg.UsuarioAutorizoId, .UsuarioAutorizoNombre = dlg.UsuarioAutorizoNombre, .Ficha = dlg.Ficha}
        End Using
    End Function

    ''' <summary>
    ''' Registra en autorizaciones una autorizacion ya resuelta fuera del pedido modal.
    ''' </summary>
    Public Sub RegistrarAutorizacionResuelta(motivo As String, usuarioAutorizoId As Integer, usuarioAutorizoNombre As String,
                                             entidad As String, entidadId As String, valorOriginal As String, valorNuevo As String,
                                             Optional documentoId As Long? = Nothing, Optional cajaId As Integer? = Nothing,
                                             Optional tipoDocumentoId As Integer? = Nothing, Optional tipoDocumentoCodigo As String = Nothing,
                                             Optional detalle As String = Nothing)
        ' No dialog, requirement check or kiosk check happens here, and no ficha is stored. The
        ' requester recorded is always the session user.
        ClienteApi.RegistrarAutorizacion(tipoDocumentoId, tipoDocumentoCodigo, motivo, Sesion.UsuarioActualID,
                                         usuarioAutorizoId, usuarioAutorizoNombre,
                                         entidad, entidadId, valorOriginal, valorNuevo, detalle, documentoId, cajaId, Nothing)
    End Sub

End Module
