''' <summary>
''' Prints a transfer document as one or more tickets. The copy count comes from the document's type
''' code, the document is marked printed once, and then each copy's text is built and printed with
''' its own copy legend.
''' </summary>
Public Module TicketTraspasosPos

    Public Function ObtenerCopiasParaTipo(tipoCodigo As String) As Integer
        ' "RN0101" gets one copy; any other code, including Nothing, gets two.
        Return If(tipoCodigo = "RN0101", 1, 2)
    End Function

    Public Sub ImprimirDocumentoTraspaso(documentoId As Long)
        Dim copias = ObtenerCopiasParaTipo(ClienteApi.ObtenerTipoCodigoDocumentoTraspaso(documentoId))
        ' This is called once before the loop, so every copy shares the same reprint flag.
        Dim reimpresion = ClienteApi.MarcarImpresoYObtenerSiEsReimpresionTraspaso(documentoId)
        For copia = 1 To copias
            ' With 2 copies the legends are "Copia 1 de 2" and "Copia 2 de 2"; a single copy
            ' passes Nothing.
            Dim leyenda = If(copias > 1, "Copia " & copia & " de " & copias, CType(Nothing, String))
            TicketPos.ImprimirTicket(ClienteApi.ConstruirTextoDocumentoTraspaso(documentoId, leyenda, reimpresion))
        Next
    End Sub

End Module
