' Builds an on-screen alphanumeric keyboard as a panel of buttons that edit the TextBox assigned
' to TextoAsociado. Construir lays out the character grid from Filas, then a right-hand column
' with delete-one, delete-all and ENTER keys, then a full-width space bar, and finally resizes the
' panel to fit. Character keys and the space bar go through Escribir, which appends at the end of
' the text. ENTER only raises EnterPresionado for the host to handle.
Imports System.Windows.Forms

Public Class TecladoAlfanumericoControl
    Inherits Panel

    ''' <summary>
    ''' Target of every editing key; while it is Nothing, Escribir, BorrarUno and Limpiar return
    ''' without doing anything.
    ''' </summary>
    Public Property TextoAsociado As TextBox
    Public Event EnterPresionado()

    ' Layout: filas (de arriba a abajo)
    ' Fila 1: números + apóstrofe
    ' Resto: letras con Ñ, coma, punto y arroba como teclas finales
    Private Shared ReadOnly Filas As String()() = {
        New String() {"1", "2", "3", "4", "5", "6", "7", "8", "9", "0", "'"},
        New String() {"Q", "W", "E", "R", "T", "Y", "U", "I", "O", "P"},
        New String() {"A", "S", "D", "F", "G", "H", "J", "K", "L", "Ñ"},
        New String() {"Z", "X", "C", "V", "B", "N", "M", ",", ".", "@"}
    }

    ''' <summary>
    ''' The size set here is provisional: Construir overwrites Width and Height from the layout,
    ''' giving 720 by 256 for the current Filas.
    ''' </summary>
    Public Sub New()
        Width = 620
        Height = 210
        Construir()
    End Sub

    Private Sub Construir()
        For f = 0 To Filas.Length - 1
            For i = 0 To Filas(f).Length - 1
                Dim c As String = Filas(f)(i)
                ' Keys sit on a 50-pixel grid with 46-pixel buttons, leaving a 4-pixel gap.
                ' TabStop is off, so Tab navigation skips the keys.
                Dim btn As New Button() With {
                    .Text = c,
                    .Width = 46,
                    .Height = 46,
                    .Left = i * 50,
                    .Top = f * 50,
                    .Font = New Drawing.Font("Segoe UI", 11, FontStyle.Bold),
                    .FlatStyle = FlatStyle.Standard,
                    .TabStop = False
                }
                ' c is declared inside the loop body, so each lambda captures its own key text
                ' rather than the last one.
                AddHandler btn.Click, Sub() Escribir(c)
                Controls.Add(btn)
            Next
        Next

        ' Columna de teclas especiales a la derecha
        Dim xEspecial As Integer = Filas(0).Length * 50

        ' The special column starts at the width of the first row: 11 keys times 50 gives 550, so
        ' these two tall keys sit at 560, stacked at tops 0 and 100.
        Dim btnBorrarUno As New Button() With {
            .Text = "X" & vbCrLf & "UNO",
            .Width = 70,
            .Height = 96,
            .Left = xEspecial + 10,
            .Top = 0,
            .Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold),
            .FlatStyle = FlatStyle.Standard,
            .BackColor = Drawing.Color.FromArgb(220, 70, 70),
            .ForeColor = Drawing.Color.White,
            .TabStop = False
        }
        AddHandler btnBorrarUno.Click, Sub() BorrarUno()

        Dim btnBorrarTodo As New Button() With {
            .Text = "X" & vbCrLf & "TODO",
            .Width = 70,
            .Height = 96,
            .Left = xEspecial + 10,
            .Top = 100,
            .Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold),
            .FlatStyle = FlatStyle.Standard,
            .BackColor = Drawing.Color.FromArgb(220, 70, 70),
            .ForeColor = Drawing.Color.White,
            .TabStop = False
        }
        AddHandler btnBorrarTodo.Click, Sub() Limpiar()


        ' ENTER sits in a second column at left 640 and top 150, beside the lower half of the
        ' delete-all key.
        Dim btnEnter As New Button() With {
            .Text = "ENTER",
            .Width = 70,
            .Height = 46,
            .Left = xEspecial + 90,
            .Top = 150,
            .Font = New Drawing.Font("Segoe UI", 9, FontStyle.Bold),
            .FlatStyle = FlatStyle.Standard,
            .BackColor = Drawing.Color.FromArgb(60, 170, 90),
            .ForeColor = Drawing.Color.White,
            .TabStop = False
        }
        ' ENTER writes nothing; handlers of EnterPresionado decide what confirming the input
        ' means.
        AddHandler btnEnter.Click, Sub() RaiseEvent EnterPresionado()

        ' Fila extra: espacio
        Dim btnEspacio As New Button() With {
            .Text = "ESPACIO",
            .Width = xEspecial + 160,
            .Height = 46,
            .Left = 0,
            .Top = Filas.Length * 50,
            .Font = New Drawing.Font("Segoe UI", 10, FontStyle.Bold),
            .FlatStyle = FlatStyle.Standard,
            .TabStop = False
        }
        ' The space bar spans 550 + 160 = 710 pixels and sits below the last row, at top 200.
        AddHandler btnEspacio.Click, Sub() Escribir(" ")

        Controls.Add(btnBorrarUno)
        Controls.Add(btnBorrarTodo)
        Controls.Add(btnEnter)
        Controls.Add(btnEspacio)

        ' Width 550 + 170 = 720 covers the ENTER key, which ends at 710, plus a margin. Height 4 *
        ' 50 + 46 + 10 = 256 covers the rows, the space bar and a margin.
        Width = xEspecial + 170
        Height = Filas.Length * 50 + 46 + 10
    End Sub

    ''' <summary>
    ''' Appends at the end whatever the caret position, then moves the caret to the end and gives
    ''' focus back to the TextBox.
    ''' </summary>
    Private Sub Escribir(caracter As String)
        If TextoAsociado Is Nothing Then Return
        TextoAsociado.Text &= caracter
        TextoAsociado.SelectionStart = TextoAsociado.Text.Length
        TextoAsociado.Focus()
    End Sub

    Private Sub BorrarUno()
        ' Empty text returns early, so Substring never gets a negative length.
        If TextoAsociado Is Nothing OrElse TextoAsociado.Text.Length = 0 Then Return
        TextoAsociado.Text = TextoAsociado.Text.Substring(0, TextoAsociado.Text.Length - 1)
        TextoAsociado.SelectionStart = TextoAsociado.Text.Length
        TextoAsociado.Focus()
    End Sub

    ''' <summary>
    ''' Clears the whole text at once; no caret adjustment is needed because the text is empty.
    ''' </summary>
    Private Sub Limpiar()
        If TextoAsociado Is Nothing Then Return
        TextoAsociado.Text = ""
        TextoAsociado.Focus()
    End Sub

End Class
