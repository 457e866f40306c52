' Builds an on-screen numeric keypad as a panel whose buttons edit the TextBox in TextoAsociado.
' Construir lays out a 4-by-3 digit grid plus a full-width clear key. BotonClick routes grid
' clicks by the button caption. Every edit goes through Escribir, which clears, deletes one
' character, or appends while applying decimal-point and leading-zero rules, and then leaves the
' caret at the end of the text.
Imports System.Windows.Forms

Public Class TecladoNumericoControl
    Inherits Panel

    Public Property TextoAsociado As TextBox
    ''' <summary>
    ''' When False, the '.' key is ignored, which restricts input to whole numbers.
    ''' </summary>
    Public Property PermitirPunto As Boolean = True

    ''' <summary>
    ''' Construir reads Width to size the buttons, so Width must be set before the call. Height is
    ''' later replaced by 292.
    ''' </summary>
    Public Sub New()
        Width = 250
        Height = 210
        Construir()
    End Sub


    Private Sub Construir()
        Dim filas As String()() = {
            New String() {"7", "8", "9"},
            New String() {"4", "5", "6"},
            New String() {"1", "2", "3"},
            New String() {"0", "<---", "."}
        }

        ' With Width 250: (250 - 8) / 3 = 80.67, floored to 80. Columns start at 0, 84 and 168, so
        ' the last column ends at 248.
        Dim anchoBoton As Integer = CInt(Math.Floor((Me.Width - 8) / 3)) ' 3 columnas con separación

        For fila = 0 To 3
            For col = 0 To 2
                Dim valor As String = filas(fila)(col)
                ' Rows are 62 pixels apart, so the fourth row ends at 186 + 58 = 244, just above
                ' the clear key at 248.
                Dim btn As New Button() With {
                    .Text = valor,
                    .Width = anchoBoton,
                    .Height = 58,
                    .Left = col * (anchoBoton + 4),
                    .Top = fila * 62,
                    .Font = New Drawing.Font("Segoe UI", 22, FontStyle.Bold),
                    .FlatStyle = FlatStyle.Standard,
                    .TabStop = False
                }
                AddHandler btn.Click, AddressOf BotonClick
                Controls.Add(btn)
            Next
        Next

        ' Botón borrar (ocupa el ancho de las 3 columnas)
        Dim btnBorrar As New Button() With {
            .Text = "Borra",
            .Width = anchoBoton * 3 + 8,
            .Height = 40,
            .Left = 0,
            .Top = 248,
            .Font = New Drawing.Font("Segoe UI", 14, FontStyle.Bold),
            .FlatStyle = FlatStyle.Standard,
            .BackColor = Drawing.Color.FromArgb(220, 70, 70),
            .ForeColor = Drawing.Color.White,
            .TabStop = False
        }
        ' The clear key passes limpiar = True directly and does not go through BotonClick.
        AddHandler btnBorrar.Click, Sub() Escribir(Nothing, True)
        Controls.Add(btnBorrar)


        ' 248 plus 40 for the clear key, plus a 4-pixel margin.
        Height = 292
    End Sub

    Private Sub BotonClick(sender As Object, e As EventArgs)
        ' Keys are told apart by their caption, so changing a caption in filas requires changing
        ' these comparisons too.
        Dim texto As String = CType(sender, Button).Text

        If texto = "<---" Then
            Escribir(Nothing, False, True)
        ElseIf texto = "." Then
            If PermitirPunto Then Escribir(".")
        Else
            Escribir(texto)
        End If
    End Sub

    ''' <summary>
    ''' Exactly one branch runs: limpiar takes precedence over borrarUno, and digito is appended
    ''' only when both are False.
    ''' </summary>
    Private Sub Escribir(digito As String, Optional limpiar As Boolean = False, Optional borrarUno As Boolean = False)
        If TextoAsociado Is Nothing Then Return

        If limpiar Then
            TextoAsociado.Text = ""
        ElseIf borrarUno Then
            If TextoAsociado.Text.Length > 0 Then
                TextoAsociado.Text = TextoAsociado.Text.Substring(0, TextoAsociado.Text.Length - 1)
            End If
        Else
            ' No permitir más de un punto
            If digito = "." AndAlso TextoAsociado.Text.Contains(".") Then Return

            ' Si todo el texto está seleccionado, reemplazarlo por el dígito
            If TextoAsociado.SelectionLength > 0 AndAlso TextoAsociado.SelectionLength = TextoAsociado.Text.Length Then
                ' The point check above runs first, so a '.' is rejected even when the fully
                ' selected text already holds a point.
                TextoAsociado.Text = ""
            End If

            ' Si el valor actual es cero (sin decimales) y se pulsa un dígito, reemplazar
            Dim valorActual As Decimal
            ' Example: text '0' or '00' parses to 0 and is cleared, so pressing 5 gives '5'. '0.'
            ' contains a point and is kept, so pressing 5 gives '0.5'. Empty text fails TryParse
            ' and is simply appended to.
            If digito <> "." AndAlso Not TextoAsociado.Text.Contains(".") AndAlso Decimal.TryParse(TextoAsociado.Text, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, valorActual) AndAlso valorActual = 0 Then
                TextoAsociado.Text = ""
            End If

            TextoAsociado.Text &= digito
        End If

        ' Focus comes first, then the caret moves to the end with no selection, so the next key
        ' press appends instead of replacing the text.
        TextoAsociado.Focus()
        TextoAsociado.SelectionStart = TextoAsociado.Text.Length
        TextoAsociado.SelectionLength = 0
    End Sub

End Class
