' Chooses where letter-size sheets print and sets up PrintDocument objects for that. The chosen
' sheet printer is kept in client configuration and checked against the installed printers and the
' saved ticket printer, so the ticket printer is avoided for sheets. PrepararCarta either points a
' document at a local printer with a Letter paper size or, when no usable sheet printer exists,
' plugs in ControladorHojasServidor, which renders the pages in memory and sends them to the
' server as PNG images. CartaVaAlServidor uses the same check to decide whether this station's
' letter output goes to the server.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.IO
Imports System.Linq

Public Module ImpresionHojas
    ''' <summary>
    ''' Configuration key for the sheet printer, kept apart from the "ImpresoraTickets" key used by
    ''' ImpresoraPos.
    ''' </summary>
    Private Const Clave As String = "ImpresoraHojas"

    ''' <summary>Impresora elegida para las hojas de carta.
    ''' Cadena vacia: no hay ninguna elegida.</summary>
    Public Function CargarImpresoraHojas() As String
        ' A missing setting comes back as "", so callers only test against the empty string.
        Return If(ConfigCliente.Leer(Clave), "")
    End Function

    Public Sub GuardarImpresoraHojas(nombre As String)
        ' Nothing is stored as "" and the name is trimmed, so a blank or whitespace name clears
        ' the choice.
        ConfigCliente.Guardar(Clave, (If(nombre, "")).Trim())
    End Sub

    ''' <summary>Impresora para las hojas de carta: la elegida, si esta
    ''' instalada; si no, la predeterminada de Windows cuando no es la de
    ''' tickets; si no, la primera instalada que no sea la de tickets, o la
    ''' predeterminada de Windows como ultimo recurso.</summary>
    Public Function ImpresoraParaHojas() As String
        Dim disponibles As New List(Of String)(ImpresoraPos.ListarImpresorasDisponibles())
        Dim elegida = CargarImpresoraHojas()
        ' The match against the installed list is exact and case-sensitive; a saved printer that
        ' was removed falls through to the fallbacks below.
        If elegida <> "" AndAlso disponibles.Contains(elegida) Then Return elegida
        Dim defecto = If(ImpresoraPos.CargarImpresoraGuardada(), "")
        Dim predetermVal As String = ""
        Try
            ' A new PrinterSettings starts on the Windows default printer; if reading it throws,
            ' the default stays "".
            predetermVal = (New PrinterSettings()).PrinterName
        Catch
        End Try
        ' Example: if the default is "Epson TM" and the saved ticket printer is "epson tm", they
        ' match ignoring case, so the default is skipped and the first other installed printer is
        ' tried.
        If predetermVal <> "" AndAlso Not String.Equals(predetermVal, defecto, StringComparison.OrdinalIgnoreCase) Then
            Return predetermVal
        End If
        ' When every listed printer is the ticket printer, or none is listed, this falls back to
        ' the Windows default, which may be the ticket printer or "".
        Return If(disponibles.FirstOrDefault(Function(n) Not String.Equals(n, defecto, StringComparison.OrdinalIgnoreCase)), predetermVal)
    End Function

    Private Function EsImpresoraVirtual(nombre As String) As Boolean
        Dim n = (If(nombre, "")).ToLowerInvariant()
        ' Substring test on the lowercased name, so "Microsoft Print to PDF" counts as virtual
        ' through "pdf".
        Return {"pdf", "xps", "onenote", "fax", "document writer", "anydesk", "snagit", "send to"}.Any(Function(p) n.Contains(p))
    End Function

    ''' <summary>
    ''' True when no chosen printer is installed and the physical printers are none at all or only
    ''' the ticket printer.
    ''' </summary>
    Public Function SinImpresoraDeHojas() As Boolean
        Try
            Dim disponibles As New List(Of String)()
            For Each im As String In PrinterSettings.InstalledPrinters
                disponibles.Add(im)
            Next
            Dim elegida = CargarImpresoraHojas()
            If elegida <> "" AndAlso disponibles.Contains(elegida) Then Return False
            Dim soloFisicas = disponibles.Where(Function(n) Not EsImpresoraVirtual(n)).ToList()
            ' Only virtual printers installed means nothing can print sheets locally.
            If soloFisicas.Count = 0 Then Return True
            Dim defecto = If(ImpresoraPos.CargarImpresoraGuardada(), "")
            ' With physical printers present and no ticket printer saved, any of them can take
            ' sheets.
            If defecto = "" Then Return False
            Return soloFisicas.All(Function(n) String.Equals(n, defecto, StringComparison.OrdinalIgnoreCase))
        Catch
            ' A failure while listing printers counts as having a sheet printer, so the local path
            ' is kept.
            Return False
        End Try
    End Function

    ''' <summary>Si esta caja debe mandar sus hojas de carta a la impresora
    ''' del servidor: cuando no tiene impresora de hojas, o cuando arranca en
    ''' punto de venta o en supervisor touch sin impresora de hojas
    ''' elegida.</summary>
    Public Function CartaVaAlServidor() As Boolean
        If SinImpresoraDeHojas() Then Return True
        Return (String.Equals(Sesion.PantallaInicio, "PUNTO_VENTA", StringComparison.OrdinalIgnoreCase) _
                OrElse String.Equals(Sesion.PantallaInicio, "SUPERVISOR_TOUCH", StringComparison.OrdinalIgnoreCase)) _
               AndAlso CargarImpresoraHojas() = ""
    End Function

    ''' <summary>
    ''' Must run before Print so the paper size, printer and controller apply; any exception is
    ''' swallowed, leaving whatever was set so far.
    ''' </summary>
    Public Sub PrepararCarta(doc As PrintDocument)
        Try
            If SinImpresoraDeHojas() Then
                ' 850 x 1100 hundredths of an inch is 8.5 x 11 inches, letter size; the same
                ' fallback is used below when the printer offers no Letter entry.
                doc.DefaultPageSettings.PaperSize = New PaperSize("Carta", 850, 1100)
                doc.DefaultPageSettings.Landscape = False
                doc.PrintController = New ControladorHojasServidor()
                Return
            End If
            Dim im = ImpresoraParaHojas()
            ' An empty result leaves the document on its current printer.
            If im <> "" Then doc.PrinterSettings.PrinterName = im
            Dim carta As PaperSize = Nothing
            ' PaperSizes is only read when the printer name is valid.
            If doc.PrinterSettings.IsValid Then
                For Each ps As PaperSize In doc.PrinterSettings.PaperSizes
                    If ps.Kind = PaperKind.Letter Then carta = ps : Exit For
                Next
            End If
            doc.DefaultPageSettings.PaperSize = If(carta, New PaperSize("Carta", 850, 1100))
            doc.DefaultPageSettings.Landscape = False
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Forwards each print callback to a PreviewPrintController so pages are drawn to images, then
    ''' sends those images to the server when printing ends.
    ''' </summary>
    Friend Class ControladorHojasServidor
        Inherits PrintController
        ''' <summary>
        ''' Avisar set to False hides the message boxes; callers can read UltimoResultado
        ''' afterwards, which holds "OK n" or "ERROR message".
        ''' </summary>
        Friend Property Avisar As Boolean = True
        Friend Property UltimoResultado As String = ""
        Private ReadOnly _inner As New PreviewPrintController() With {.UseAntiAlias = True}

        Public Overrides Sub OnStartPrint(document As PrintDocument, e As PrintEventArgs)
            MyBase.OnStartPrint(document, e)
            _inner.OnStartPrint(document, e)
        End Sub
        Public Overrides Function OnStartPage(document As PrintDocument, e As PrintPageEventArgs) As Graphics
            MyBase.OnStartPage(document, e)
            Return _inner.OnStartPage(document, e)
        End Function
        Public Overrides Sub OnEndPage(document As PrintDocument, e As PrintPageEventArgs)
            _inner.OnEndPage(document, e)
            MyBase.OnEndPage(document, e)
        End Sub
        Public Overrides Sub OnEndPrint(document As PrintDocument, e As PrintEventArgs)
            _inner.OnEndPrint(document, e)
            MyBase.OnEndPrint(document, e)
            Dim imagenes As New List(Of Byte())()
            For Each pi In _inner.GetPreviewPageInfo()
                ' PhysicalSize is in hundredths of an inch, so the factor gives 150 pixels per
                ' inch: a 850 x 1100 page becomes 1275 x 1650; Math.Max keeps each side at least
                ' 1.
                Dim w = Math.Max(1, CInt(pi.PhysicalSize.Width * 1.5))
                Dim h = Math.Max(1, CInt(pi.PhysicalSize.Height * 1.5))
                Using bmp As New Bitmap(w, h)
                    Using g = Graphics.FromImage(bmp)
                        ' White background so transparent areas do not stay transparent in the
                        ' PNG.
                        g.Clear(Color.White)
                        g.DrawImage(pi.Image, 0, 0, w, h)
                    End Using
                    Using ms As New System.IO.MemoryStream()
                        bmp.Save(ms, ImageFormat.Png)
                        imagenes.Add(ms.ToArray())
                    End Using
                End Using
                ' Each preview page image is released once copied into the PNG bytes.
                pi.Image.Dispose()
            Next
            ' A document with no pages sends nothing and leaves UltimoResultado unchanged.
            If imagenes.Count = 0 Then Return
            Try
                ClienteApi.ImprimirHojasEnServidor(document.DocumentName, imagenes)
                UltimoResultado = "OK " & imagenes.Count
                If Avisar Then MessageBox.Show("El reporte se mando a la impresora del servidor (" & imagenes.Count & " pagina(s)).", "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                UltimoResultado = "ERROR " & ex.Message
                If Avisar Then MessageBox.Show("No se pudo imprimir en el servidor: " & ex.Message, "Imprimir", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Sub

    End Class

End Module
