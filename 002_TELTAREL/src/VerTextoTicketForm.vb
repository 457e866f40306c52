' Shows a block of ticket text in a fixed-size, read-only window with a monospaced font, and adds
' a print button only when the caller passes a print action. That button runs the action through
' TicketPos.IntentarAccion and shows a warning if an error text comes back.
Imports System.Windows.Forms
Imports System.Drawing
Imports TELTAREL.Core.Templates.POS

Public Class VerTextoTicketForm
    Inherits Form

    Private ReadOnly accionImprimir As System.Action

    Public Sub New(titulo As String, texto As String, Optional imprimir As System.Action = Nothing)
        ' The action must be stored before Construir runs, because Construir decides from it
        ' whether to add the Imprimir button.
        accionImprimir = imprimir
        Me.Text = titulo
        Me.Width = 560
        Me.Height = 760
        Me.MinimumSize = New Size(420, 400)
        Me.StartPosition = FormStartPosition.CenterParent
        Construir(texto)
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir(texto As String)
        Dim txt As New TextBox With {
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .WordWrap = False,
            .Font = New Font("Consolas", 10.0!)
        }
        ' A null text becomes empty, and line endings are made CRLF for the TextBox. Every LF
        ' first becomes CRLF, then any doubled CR is collapsed: "a\r\nb\nc" goes to
        ' "a\r\r\nb\r\nc" and ends as "a\r\nb\r\nc".
        txt.Text = If(texto, "").Replace(ChrW(10), ChrW(13) & ChrW(10)).Replace(ChrW(13) & ChrW(13) & ChrW(10), ChrW(13) & ChrW(10))
        txt.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        txt.SetBounds(15, 15, 510, 650)
        Me.Controls.Add(txt)
        Dim y As Integer = 675
        Dim btnCerrar As New Button With {
            .Text = "Cerrar",
            .Width = 110,
            .Height = 32,
            .Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
        }
        btnCerrar.Location = New Point(415, y)
        AddHandler btnCerrar.Click,
            Sub()
                Me.Close()
            End Sub
        Me.Controls.Add(btnCerrar)
        If accionImprimir IsNot Nothing Then
            Dim btnImp As New Button With {
                .Text = "Imprimir",
                .Width = 130,
                .Height = 32,
                .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
            }
            btnImp.Location = New Point(15, y)
            AddHandler btnImp.Click, AddressOf Imprimir
            Me.Controls.Add(btnImp)
        End If
        ' Escape triggers the Cerrar button, so it closes the form whether or not printing is
        ' offered.
        Me.CancelButton = btnCerrar
    End Sub

    Private Sub Imprimir(sender As Object, e As EventArgs)
        Dim err As String = TicketPos.IntentarAccion(accionImprimir)
        ' An empty result from IntentarAccion counts as success. Any other text is appended
        ' directly after the fixed message.
        If err <> "" Then
            MessageBox.Show("No se pudo imprimir." & err, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub
End Class
