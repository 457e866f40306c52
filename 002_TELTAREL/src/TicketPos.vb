''' <summary>
''' Fetches ticket texts from ClienteApi by id and prints them through ImprimirTicket, which tries
''' the printer saved on this machine first and otherwise asks the server to print. The shared
''' SinImprimir flag turns that final step into a no-op. IntentarImprimir and IntentarAccion wrap a
''' print job and turn any exception that reaches them into a message suffix instead of letting it
''' propagate.
''' </summary>
Public Module TicketPos

    ''' <summary>
    ''' Only ImprimirTicket checks this flag, so the ImprimirTicket* helpers still call ClienteApi
    ''' to build their texts before the print is skipped.
    ''' </summary>
    Public SinImprimir As Boolean

    Public Function EtiquetaMovimientoCorte(codigo As String) As String
        ' Unknown codes fall through to Case Else and come back unchanged, so "OTRO" yields
        ' "OTRO".
        Select Case codigo
            Case "VENTA_EFECTIVO" : Return "Ventas efectivo"
            Case "CANCELACION_EFECTIVO" : Return "Cancelaciones"
            Case "COBRO_EFECTIVO" : Return "Cobros CxC"
            Case "REVERSO_COBRO_CXC" : Return "Reverso cobros CxC"
            Case "PAGO_CXP" : Return "Pagos a proveedor"
            Case "REVERSO_PAGO_CXP" : Return "Reverso pagos prov."
            Case "DEVOLUCION_EFECTIVO" : Return "Devoluciones"
            Case "DEPOSITO" : Return "Depositos"
            Case "RETIRO" : Return "Retiros"
            Case "GASTO_CAJA" : Return "Gastos de caja"
            Case "PRESTAMO_EMPLEADO" : Return "Prestamos a empleados"
            Case "CANCELA_RETIRO" : Return "Cancelacion de retiros"
            Case "CANCELA_DEPOSITO" : Return "Cancelacion de depositos"
            Case Else : Return codigo
        End Select
    End Function

    Public Function IntentarImprimir(construirTexto As Func(Of String)) As String
        ' The text is built inside the action, so errors while building it are caught the same way
        ' as print errors.
        Return IntentarAccion(Sub() ImprimirTicket(construirTexto()))
    End Function

    ''' <summary>
    ''' Success returns an empty string. A failure returns two line breaks plus the error, so the
    ''' caller can append it to its own message. Print errors that ImprimirTicket already catches
    ''' and shows never reach this handler.
    ''' </summary>
    Public Function IntentarAccion(imprimir As Action) As String
        Try
            imprimir.Invoke()
            Return ""
        Catch ex As Exception
            Return Environment.NewLine & Environment.NewLine & "No se pudo imprimir el ticket: " & ex.Message
        End Try
    End Function

    Public Sub ImprimirTicketCorte(cajaSesionId As Long)
        ImprimirTicket(ClienteApi.ConstruirTextoCorte(cajaSesionId))
    End Sub

    Public Function ImprimirPagareFaltanteSiHay(cajaSesionId As Long) As Boolean
        Dim texto = ClienteApi.ConstruirTextoPagareFaltanteSiHay(cajaSesionId)
        ' Null, empty or whitespace text means there is no shortfall to print, so the method
        ' returns False without touching a printer.
        If String.IsNullOrWhiteSpace(texto) Then Return False
        ImprimirTicket(texto)
        Return True
    End Function

    Public Sub ImprimirTicketMovimientoCaja(movimientoId As Long)
        ImprimirTicket(ClienteApi.ConstruirTextoMovimientoCaja(movimientoId))
    End Sub

    Public Sub ImprimirTicketArqueoCaja(arqueoId As Long)
        ImprimirTicket(ClienteApi.ConstruirTextoArqueoCaja(arqueoId))
    End Sub

    Public Sub ImprimirTicketArqueoTesoreria(arqueoId As Long)
        ImprimirTicket(ClienteApi.ConstruirTextoArqueoTesoreria(arqueoId))
    End Sub

    Public Sub ImprimirTicketsDeOrigen(origen As String, id As Long)
        ' Each returned text is printed as its own ticket, in the order the server returns them.
        For Each texto In ClienteApi.ConstruirTextosDeOrigen(origen, id)
            ImprimirTicket(texto)
        Next
    End Sub

    Public Function ObtenerLeyendaPrimeraCopia(cajaId As Integer?) As String
        Dim copias = If(cajaId.HasValue, ClienteApi.ObtenerCopiasTicket(cajaId.Value), New List(Of CopiaTicketDTO)())
        ' With no caja id, or an empty copy list, the method falls back to "Original Cliente";
        ' otherwise it uses the first copy's legend.
        If copias.Count <= 0 Then Return "Original Cliente"
        Return copias(0).Leyenda
    End Function

    Public Sub ImprimirTicketsDeVenta(documentoId As Long, cajaId As Integer?, Optional copias As Integer? = Nothing)
        Dim respuesta = ClienteApi.ConstruirTicketsDeVentaConQr(documentoId, cajaId, copias)
        Dim primera = True
        For Each texto In respuesta.Textos
            ' Only the first ticket carries EnlaceAutofactura as its QR. Later copies get no QR,
            ' and no ticket gets a barcode.
            ImprimirTicket(texto, Nothing, If(primera, respuesta.EnlaceAutofactura, Nothing))
            primera = False
        Next
    End Sub

    Public Function CopiasPorDefectoDeCaja(cajaId As Integer?) As Integer
        ' With no caja the count is one copy; otherwise it comes from the server setting for that
        ' caja.
        If Not cajaId.HasValue Then Return 1
        Return ClienteApi.ObtenerTicketsPorDefecto(cajaId.Value)
    End Function

    Public Sub ImprimirTicket(texto As String, Optional codigoBarras As String = Nothing, Optional qrTexto As String = Nothing)
        If SinImprimir Then Return

        ' La impresora guardada en esta maquina se usa primero, si sigue disponible.
        Dim impresora = ImpresoraPos.CargarImpresoraGuardada()
        ' The saved printer is used only if it is non-blank and ImpresoraValida still accepts it.
        If Not String.IsNullOrWhiteSpace(impresora) AndAlso ImpresionTicketPos.ImpresoraValida(impresora) Then
            Try
                ImpresionTicketPos.Imprimir(texto, impresora, codigoBarras, qrTexto, modEncabezadoImpreso.LogoEmpresa(), Nothing)
            Catch ex As Exception
                MessageBox.Show("No se pudo imprimir el ticket: " & ex.Message, _
                    "Imprimir ticket", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            ' This returns even after a failed local print, so a local error never falls back to
            ' the server.
            Return
        End If

        ' Sin impresora local valida, se manda a imprimir al servidor.
        Try
            ClienteApi.ImprimirTextoEnServidor(texto, codigoBarras, qrTexto)
        Catch ex As Exception
            ' The saved printer name appears in the message only when one was saved but is no
            ' longer valid.
            MessageBox.Show("Esta maquina no tiene impresora de tickets" & If(String.IsNullOrWhiteSpace(impresora), "", " ('" & impresora & "' ya no esta disponible)") & " y el servidor tampoco pudo imprimirlo: " & ex.Message, _
                "Imprimir ticket", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Module
