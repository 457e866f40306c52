Namespace TELTAREL
''' <summary>
''' La impresora de hojas (reportes, facturas en carta) del servidor: la que se guardo como
''' "Hojas" en ImpresionTicketServerPos. Los trabajos van por CUPS (lp), que imprime PDF e imagenes.
''' </summary>
Public Module ImpresionHojasServerPos

    Private Function Impresora() As String
        Dim nombre = ImpresionTicketServerPos.ImpresoraHojasGuardada()
        If nombre = "" Then Throw New InvalidOperationException("No hay impresora de hojas configurada en el servidor.")
        Return nombre
    End Function

    ''' <summary>Manda un PDF; con probar solo cuenta sus paginas. Devuelve el numero de paginas.</summary>
    Public Function ImprimirPdf(titulo As String, pdf As Byte(), probar As Boolean) As Integer
        Dim paginas As Integer
        Using doc = UglyToad.PdfPig.PdfDocument.Open(pdf)
            paginas = doc.NumberOfPages
        End Using
        If Not probar Then ImpresionTicketServerPos.Cups("lp", {"-d", Impresora(), "-t", titulo}, pdf)
        Return paginas
    End Function

    ''' <summary>Cada pagina (imagen PNG) es un trabajo, en orden, a pagina completa.</summary>
    Public Sub ImprimirPaginas(titulo As String, paginasPng As List(Of Byte()))
        Dim destino = Impresora()
        Dim n As Integer = 0
        For Each png In paginasPng
            n += 1
            ImpresionTicketServerPos.Cups("lp", {"-d", destino, "-t", If(titulo, "Reporte") & " (" & n & "/" & paginasPng.Count & ")", "-o", "fit-to-page"}, png)
        Next
    End Sub

    Public Sub ImprimirPrueba()
        Dim texto = "TELTAREL - HOJA DE PRUEBA" & vbLf & DateTime.Now.ToString(FormatoPos.FormatoFechaHora) & vbLf & vbLf &
                    "Si esta hoja sale completa, la impresora de reportes del servidor esta bien puesta." & vbLf
        ImpresionTicketServerPos.Cups("lp", {"-d", Impresora(), "-t", "Hoja de prueba TELTAREL"}, Encoding.UTF8.GetBytes(texto))
    End Sub

End Module
End Namespace
