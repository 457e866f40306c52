''' <summary>
''' Control para elegir cuántas copias del ticket se imprimen.
''' </summary>
Public Class SelectorCopiasTicket : Inherits FlowLayoutPanel

    ''' <summary>cuantos botones de numero se muestran como máximo</summary>
    Public Const MaximoBotones As Integer = 5

    ''' <summary>
    ''' Any value below 1 is raised to 1. A default above MaximoBotones leaves no button green, but
    ''' Valor still returns it, e.g. a default of 8 stays 8 until a button is clicked.
    ''' </summary>
    Private ReadOnly porDefecto As Integer
    Private ReadOnly botones As New List(Of Button)
    Private elegido As Integer

    ''' <summary>las copias actualmente elegidas (>= 1).</summary>
    Public ReadOnly Property Valor As Integer
        Get
            Return elegido
        End Get
    End Property

    ''' <param name="copiasPorDefecto">la cuenta que arranca marcada; se toma
    ''' como mínimo 1.</param>
    Public Sub New(copiasPorDefecto As Integer)
        porDefecto = Math.Max(1, copiasPorDefecto)
        elegido = porDefecto

        Me.FlowDirection = FlowDirection.LeftToRight
        Me.WrapContents = False
        Me.AutoSize = True
        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.Margin = New Padding(0)
        Me.Padding = New Padding(0)
        Dim lbl As New Label With {
            .Text = "Copias:", .AutoSize = False, .Width = 56, .Height = 30,
            .TextAlign = ContentAlignment.MiddleLeft, .Margin = New Padding(0, 4, 4, 0)
        }
        Controls.Add(lbl)
        For n = 1 To MaximoBotones
            ' Copy the loop variable so each Click lambda captures its own number rather than the
            ' shared counter.
            Dim numero = n
            Dim b As New Button With {
                .Text = numero.ToString(), .Width = 34, .Height = 30,
                .Margin = New Padding(0, 4, 4, 0), .FlatStyle = FlatStyle.Flat, .TabStop = False
            }
            AddHandler b.Click, Sub() Me.Elegir(numero)
            botones.Add(b)
            Controls.Add(b)
        Next
        Pintar()
    End Sub

    Private Sub Elegir(numero As Integer)
        elegido = numero
        Pintar()
    End Sub

    ''' <summary>Vuelve a la cuenta por defecto.</summary>
    Public Sub RegresarAlDefault()
        elegido = porDefecto
        Pintar()
    End Sub

    ''' <summary>El seleccionado pinta en verde; la cuenta por defecto conserva
    ''' un marco del color de acento aunque no esté elegida.</summary>
    Private Sub Pintar()
        For i = 0 To botones.Count - 1
            ' Button at index i stands for i + 1 copies.
            Dim marcado As Boolean = (i + 1) = elegido
            botones(i).BackColor = If(marcado, Color.FromArgb(39, 174, 96), SystemColors.Control)
            botones(i).ForeColor = If(marcado, Color.White, SystemColors.ControlText)
            ' A new Font is built from the control's current font on each repaint.
            Dim anterior As Font = botones(i).Font
            botones(i).Font = New Font(Me.Font, If(marcado, FontStyle.Bold, FontStyle.Regular))
            If anterior IsNot Me.Font Then anterior.Dispose()
            botones(i).FlatAppearance.BorderColor =
                        If((i + 1) = porDefecto, Color.FromArgb(39, 174, 96), SystemColors.ControlDark)
            botones(i).FlatAppearance.BorderSize = If((i + 1) = porDefecto, 2, 1)
        Next
    End Sub

End Class
