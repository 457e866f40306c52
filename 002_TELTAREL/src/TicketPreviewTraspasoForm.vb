''' <summary>
''' Shows a transfer document's ticket as read-only monospaced text, generated once from the stored
''' document id when the form is built; the print button passes that same id to the print routine,
''' so printing never uses the text box contents.
''' </summary>
Public Class TicketPreviewTraspasoForm
    Inherits Form
    Private ReadOnly documentoId As Long

    Private ReadOnly txtTicket As New TextBox()
    Public Sub New(documentoId As Long)
        ' Assigned before Construir runs, because building the ticket text needs the id.
        Me.documentoId = documentoId

        Text = "Vista previa del ticket"
        Width = 420
        Height = 560

        Construir()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        txtTicket.Multiline = True
        txtTicket.ReadOnly = True
        txtTicket.ScrollBars = ScrollBars.Vertical
        txtTicket.Font = New Font("Consolas", 10)
        txtTicket.SetBounds(15, 15, 380, 450)
        ' Filled only here, so the preview does not refresh while the form stays open.
        txtTicket.Text = ClienteApi.ConstruirTextoDocumentoTraspaso(documentoId, Nothing, False)
        Controls.Add(txtTicket)

        Dim btnImprimir As New Button() With {.Text = "Imprimir", .Left = 15, .Top = 475, .Width = 180, .Height = 34}
        AddHandler btnImprimir.Click, AddressOf Imprimir
        Controls.Add(btnImprimir)

        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Left = 215, .Top = 475, .Width = 180, .Height = 34}
        AddHandler btnCerrar.Click, Sub() Close()
        Controls.Add(btnCerrar)
    End Sub

    Private Sub Imprimir(sender As Object, e As EventArgs)
        TicketTraspasosPos.ImprimirDocumentoTraspaso(documentoId)
    End Sub
End Class
