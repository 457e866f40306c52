Imports System.Windows.Forms

Public Module ImpresionFacturaCfdi
    ''' <summary>Valor del ComboBox que manda la Factura en carta a la
    ''' impresora del servidor.</summary>
    Public Const CartaServidor As String = "CARTA_SERVIDOR"

    ''' <summary>Crea el selector de formato (Carta, Ticket 80 mm, Carta
    ''' en el servidor) que muestra la ventana para imprimir una Factura ya
    ''' emitida.</summary>
    Public Function CrearCombo() As ComboBox
        ' DropDownList stops the user from typing a value. FormatoDe reads only the selected
        ' index, so any selection must come from these items.
        Dim cbo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        ' This item order is shared with PonerSugerido and FormatoDe: 0 Carta, 1 Ticket, 2 server
        ' letter. Reordering changes what gets printed.
        cbo.Items.AddRange(New Object() {"Carta", "Ticket 80 mm", "Carta en el servidor"})
        cbo.SelectedIndex = 0
        Return cbo
    End Function


    ''' <summary>Deja seleccionado el formato con el que se sugiere imprimir
    ''' esta Factura, segun la configuracion que da el servidor. Si ese
    ''' formato es el Ticket, arranca en "Ticket 80 mm"; si no, en "Carta en
    ''' el servidor" cuando la carta de esta caja va al servidor, o en
    ''' "Carta".</summary>
    Public Sub PonerSugerido(cbo As ComboBox, documentoId As Long, Optional cajaId As Integer? = Nothing)
        ' If the suggestion cannot be fetched, the combo keeps its current selection (index 0 when
        ' it comes from CrearCombo).
        Try
            Dim formato = ClienteApi.ObtenerFormatoImpresionCfdi(documentoId, cajaId)
            ' A null format from the server is treated as not Ticket, so it falls through to one
            ' of the letter choices.
            cbo.SelectedIndex = If(formato IsNot Nothing AndAlso formato.Formato = "TICKET", 1,
                                   If(ImpresionHojas.CartaVaAlServidor(), 2, 0))
        Catch
        End Try
    End Sub


    ''' <summary>Devuelve el formato elegido en el ComboBox creado por
    ''' CrearCombo.</summary>
    Public Function FormatoDe(cbo As ComboBox) As String
        Dim formato As String
        Select Case cbo.SelectedIndex
            Case 1
                formato = "TICKET"
            Case 2
                formato = CartaServidor
            ' Any index other than 1 or 2, including -1 when nothing is selected, prints as
            ' "CARTA".
            Case Else
                formato = "CARTA"
        End Select
        Return formato
    End Function


    ''' <summary>Imprime un Documento (Factura) ya emitido en el formato
    ''' elegido: el servidor lo manda a su impresora, el Ticket sale en la
    ''' impresora de tickets de esta estacion y la Carta se abre en el visor
    ''' de PDF de la estacion. Si se imprimio, lo registra en el
    ''' servidor.</summary>
    Public Sub Imprimir(owner As IWin32Window, documentoId As Long, formato As String)
        ' Set only when this station printed the ticket or opened the PDF. Server letter printing
        ' and the TicketPos fallback never register a print here.
        Dim impreso = False
        If formato = CartaServidor Then
            Try
                Dim aviso = ClienteApi.ImprimirFacturaCartaEnServidor(documentoId)
                MessageBox.Show(owner, If(String.IsNullOrWhiteSpace(aviso),
                                          "Factura en carta enviada a la impresora del servidor.", aviso),
                                "Factura", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(owner, "El servidor no pudo imprimir la factura en carta: " & ex.Message,
                                "Factura", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        ElseIf formato = "TICKET" Then
            Try
                Dim ticket = ClienteApi.ObtenerTicketCfdi(documentoId)
                If ticket Is Nothing OrElse String.IsNullOrWhiteSpace(ticket.Texto) Then
                    MessageBox.Show(owner, "Este documento no tiene un CFDI timbrado que imprimir.",
                                    "Factura", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                Dim impresora = ImpresoraPos.CargarImpresoraGuardada()
                If String.IsNullOrWhiteSpace(impresora) OrElse
                   Not ImpresionTicketPos.ImpresoraValida(impresora) Then
                    ' With no saved ticket printer, or one that is not valid, the ticket goes
                    ' through TicketPos and impreso stays False.
                    TicketPos.ImprimirTicket(ticket.Texto, Nothing, ticket.Qr)
                Else
                    ImpresionTicketPos.Imprimir(ticket.Texto, impresora, Nothing, ticket.Qr, Nothing, Nothing)
                    impreso = True
                End If
            Catch ex As Exception
                MessageBox.Show(owner, "No se pudo imprimir la factura en ticket: " & ex.Message,
                                "Factura", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Else
            Try
                Dim pdf = ClienteApi.ObtenerCfdiPdf(documentoId)
                If pdf Is Nothing OrElse pdf.Length = 0 Then
                    MessageBox.Show(owner, "Este CFDI no tiene PDF.",
                                    "Factura", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                ' The file name carries the document and a unique suffix, so printing the same
                ' document again writes a new temp file.
                Dim archivo = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "CFDI-" & documentoId & "-" & System.Guid.NewGuid().ToString("N") & ".pdf")
                System.IO.File.WriteAllBytes(archivo, pdf)
                ' UseShellExecute opens the file with the PDF viewer associated in Windows. On
                ' .NET 8 it defaults to False, which would try to run the PDF as a program.
                Process.Start(New ProcessStartInfo(archivo) With {.UseShellExecute = True})
                impreso = True
            Catch ex As Exception
                MessageBox.Show(owner, "No se pudo abrir el PDF: " & ex.Message,
                                "Factura", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        If impreso Then
            ' A failure to register is ignored, because the print already happened.
            Try
                ClienteApi.RegistrarImpresionCfdi(documentoId, formato)
            Catch
            End Try
        End If
    End Sub
End Module
