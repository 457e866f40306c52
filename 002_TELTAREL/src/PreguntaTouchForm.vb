''' <summary>
''' Dialogo de confirmacion grande y facil de pulsar, con dos botones
''' amplios (el de Si en verde claro), en lugar de los dialogos Si/No
''' chicos de Windows.
''' </summary>
Public Class PreguntaTouchForm

    ''' <summary>
    ''' Private, so the dialog is only built through Confirmar and Avisar.
    ''' </summary>
    Private Sub New(mensaje As String, titulo As String, predeterminarSi As Boolean, Optional soloAceptar As Boolean = False)
        Text = titulo
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False

        Dim fuente As New Font("Segoe UI", 13.0F)
        ' The label is at least 150 high, or the wrapped text height at 560 wide plus 20; text
        ' that measures 200 gives 220.
        Dim altoLabel As Integer = Math.Max(150, TextRenderer.MeasureText(mensaje, fuente, New Size(560, 0), TextFormatFlags.WordBreak).Height + 20)
        Dim lbl As New Label With {
            .Text = mensaje,
            .Left = 24,
            .Top = 24,
            .Width = 560,
            .Height = altoLabel,
            .Font = fuente,
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoSize = False
        }
        Controls.Add(lbl)

        Dim top As Integer = lbl.Bottom + 12
        Dim btnSi As New Button With {
            .Text = If(soloAceptar, "Aceptar", "Si"),
            .Left = If(soloAceptar, 210, 90),
            .Top = top,
            .Width = 190,
            .Height = 84,
            .Font = New Font("Segoe UI", 15.0F, FontStyle.Bold),
            .DialogResult = DialogResult.Yes,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(215, 245, 215)
        }
        Dim btnNo As New Button With {
            .Text = "No",
            .Left = 330,
            .Top = top,
            .Width = 190,
            .Height = 84,
            .Font = New Font("Segoe UI", 15.0F, FontStyle.Bold),
            .DialogResult = DialogResult.No,
            .FlatStyle = FlatStyle.Flat,
            .Visible = Not soloAceptar
        }
        Controls.AddRange(New Control() {btnSi, btnNo})
        ' The width is the 560 label plus 24 on each side; the height follows the buttons.
        ClientSize = New Size(608, btnSi.Bottom + 20)

        AcceptButton = If(predeterminarSi, btnSi, btnNo)
        ' In Confirmar, Esc answers No and returns False.
        CancelButton = btnNo
        If predeterminarSi Then
            ' The button that gets focus matches the AcceptButton, so Enter picks the same answer
            ' whether focus or AcceptButton handles it.
            AddHandler Shown, Sub(s, e) btnSi.Focus()
        Else
            AddHandler Shown, Sub(s, e) btnNo.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Muestra un dialogo Si/No grande y devuelve True si pulsaron Si
    ''' (o Aceptar). El boton con el foco y Enter es el Si, salvo que se
    ''' indique lo contrario.
    ''' </summary>
    Public Shared Function Confirmar(duenio As IWin32Window, mensaje As String, titulo As String, Optional predeterminarSi As Boolean = True) As Boolean
        Using f As New PreguntaTouchForm(mensaje, titulo, predeterminarSi, False)
            TemaVisual.AplicarTema(f)
            ' Closing the window with the title-bar button gives Cancel, which also returns False.
            Return f.ShowDialog(duenio) = DialogResult.Yes
        End Using
    End Function

    ''' <summary>
    ''' Muestra un mensaje con un solo boton de Aceptar y espera la
    ''' confirmacion.
    ''' </summary>
    Public Shared Sub Avisar(duenio As IWin32Window, mensaje As String, titulo As String)
        Using f As New PreguntaTouchForm(mensaje, titulo, True, True)
            TemaVisual.AplicarTema(f)
            f.ShowDialog(duenio)
        End Using
    End Sub
End Class
