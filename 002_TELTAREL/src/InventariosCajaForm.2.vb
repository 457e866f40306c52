''' <summary>
''' Dialogo que pregunta que tipo de movimiento de inventario se va a hacer:
''' merma (sale), inversa (entra) o traspaso de almacen. Solo se le muestran
''' las opciones para las que el usuario tiene permiso.
''' </summary>
Public Class InventariosCajaForm
    Inherits Form

    ''' <summary>
    ''' Holds the option key of the button that was clicked, and stays "" if the dialog closes
    ''' without a click.
    ''' </summary>
    Public Property Eleccion As String = ""

    ''' <summary>
    ''' Keys are always added in the order MERMA, INVERSA, TRASPASO, so when only one is allowed it
    ''' is l(0) in both Titulo and Abrir.
    ''' </summary>
    Private Shared Function ListarOpciones(puedeMerma As Boolean, puedeInversa As Boolean, puedeTraspaso As Boolean) As List(Of String)
        Dim l As New List(Of String)
        If puedeMerma Then l.Add("MERMA")
        If puedeInversa Then l.Add("INVERSA")
        If puedeTraspaso Then l.Add("TRASPASO")
        Return l
    End Function

    ''' <summary>Titulo del boton en la caja.</summary>
    Public Shared Function Titulo(puedeMerma As Boolean, puedeInversa As Boolean,
                                  Optional puedeTraspaso As Boolean = False) As String
        Dim l = ListarOpciones(puedeMerma, puedeInversa, puedeTraspaso)
        ' The generic title is used for zero or several options, while one option names it, e.g.
        ' only puedeInversa gives "Ajuste sobrantes".
        If l.Count <> 1 Then Return "Inventarios"
        Select Case l(0)
            Case "INVERSA" : Return "Ajuste sobrantes"
            Case "TRASPASO" : Return "Traspaso de almacen"
            ' Only MERMA can reach this branch, since the list holds no other key.
            Case Else : Return "Mermas"
        End Select
    End Function

    ''' <summary>Pregunta el tipo (si hay mas de uno) y abre el movimiento o el traspaso.</summary>
    Public Shared Sub Abrir(duenio As IWin32Window, puedeMerma As Boolean, puedeInversa As Boolean,
                            Optional puedeTraspaso As Boolean = False)
        Dim l = ListarOpciones(puedeMerma, puedeInversa, puedeTraspaso)
        ' Without any permission nothing is opened.
        If l.Count = 0 Then Return
        ' With exactly one option the chooser dialog is skipped and that option is used directly.
        Dim elegida = l(0)
        If l.Count > 1 Then
            Using f As New InventariosCajaForm(l)
                ' Any result other than OK, such as closing the window, abandons the whole
                ' operation.
                If f.ShowDialog(duenio) <> DialogResult.OK Then Return
                elegida = f.Eleccion
            End Using
        End If

        If elegida = "TRASPASO" Then
            Using f As New TraspasoAlmacenForm(True)
                f.ShowDialog(duenio)
            End Using
        Else
            ' The third argument is True only for INVERSA, so MERMA opens the same form with it
            ' False.
            Using f As New MovimientoInventarioForm(True, True, elegida = "INVERSA")
                f.ShowDialog(duenio)
            End Using
        End If
    End Sub

    Public Sub New(opciones As List(Of String))
        Text = "Inventarios"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ' The height is provisional and is recomputed once the buttons are placed.
        ClientSize = New Size(520, 100)

        ' The buttons span the width minus a 16-pixel margin on each side.
        Dim w = ClientSize.Width - 32
        Dim y = 16

        ' The order of this array decides the button order, whatever the order of opciones.
        Dim botones = {
            Tuple.Create("MERMA", "Merma" & vbCrLf & "(sale del inventario)", Color.FromArgb(109, 76, 65)),
            Tuple.Create("INVERSA", "Ajuste sobrantes" & vbCrLf & "(entra al inventario)", Color.FromArgb(46, 125, 50)),
            Tuple.Create("TRASPASO", "Traspaso de almacen" & vbCrLf & "(de un almacen a otro)", Color.FromArgb(21, 101, 192))}

        For Each b In botones
            If opciones.Contains(b.Item1) Then
                ' The key is copied to a local so each click handler captures its own iteration's
                ' value.
                Dim opcion = b.Item1
                Dim btn As New Button With {
                    .Text = b.Item2,
                    .Left = 16,
                    .Top = y,
                    .Width = w,
                    .Height = 76,
                    .FlatStyle = FlatStyle.Flat,
                    .BackColor = b.Item3,
                    .ForeColor = Color.White,
                    .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
                AddHandler btn.Click, Sub()
                                          Eleccion = opcion
                                          ' Setting DialogResult on a modal form closes it and
                                          ' makes ShowDialog return OK.
                                          DialogResult = DialogResult.OK
                                      End Sub
                Controls.Add(btn)
                ' Each button advances y by 92, e.g. two buttons give y = 16 + 92 + 92 = 200,
                ' leaving a 16-pixel bottom margin.
                y += btn.Height + 16
            End If
        Next

        ClientSize = New Size(ClientSize.Width, y)
        CancelButton = New Button With {.DialogResult = DialogResult.Cancel}
    End Sub

End Class
