''' <summary>
''' Opens the inventory tool that matches the caller's permission flags. Opciones turns the four
''' flags into an ordered list of codes, and both Titulo and Abrir use that list, so the window
''' title and the tool that opens agree. Abrir does nothing when no flag is set and skips the
''' chooser when there is exactly one option. With several options it shows this form as a modal
''' picker, and each button stores its code in Eleccion. That code then decides which tool dialog
''' opens modally over the same owner.
''' </summary>
Public Class InventariosCajaForm
    Inherits Form

    Public Shared Function PuedeFisico() As Boolean
        ' Returns True when the session grants either of the two permissions, so a sale permission
        ' alone is enough.
        Return Sesion.TienePermiso("invAjusteExistencia") OrElse Sesion.TienePermiso("posVenta")
    End Function

    Private Shared Function Opciones(puedeMerma As Boolean, puedeInversa As Boolean,
                                     puedeTraspaso As Boolean, puedeFisico As Boolean) As List(Of String)
        ' The order of the adds fixes the order of the list. When only one flag is True, the list
        ' holds a single code, which callers take as the direct choice.
        Dim res As New List(Of String)
        If puedeMerma Then res.Add("MERMA")
        If puedeInversa Then res.Add("INVERSA")
        If puedeTraspaso Then res.Add("TRASPASO")
        If puedeFisico Then res.Add("FISICO")
        Return res
    End Function

    ' Titulo que le corresponde al conjunto de opciones disponibles.
    Public Shared Function Titulo(puedeMerma As Boolean, puedeInversa As Boolean,
                                  Optional puedeTraspaso As Boolean = False, Optional puedeFisico As Boolean = False) As String
        Dim disponibles = Opciones(puedeMerma, puedeInversa, puedeTraspaso, puedeFisico)
        ' Zero options and several options both give the generic title. For example, merma and
        ' traspaso both True gives "Inventarios".
        If disponibles.Count <> 1 Then Return "Inventarios"
        Select Case disponibles(0)
            Case "INVERSA" : Return "Ajuste sobrantes"
            Case "TRASPASO" : Return "Traspaso de almacen"
            Case "FISICO" : Return "Inventario fisico"
            ' Case Else can only be MERMA, the one remaining code Opciones produces.
            Case Else : Return "Mermas"
        End Select
    End Function

    ' Abre el flujo segun los permisos: elige (si hay mas de una opcion) y
    ' lanza la herramienta correspondiente.
    Public Shared Sub Abrir(duenio As IWin32Window, puedeMerma As Boolean, puedeInversa As Boolean,
                            Optional puedeTraspaso As Boolean = False, Optional puedeFisico As Boolean = False)
        Dim disponibles = Opciones(puedeMerma, puedeInversa, puedeTraspaso, puedeFisico)
        ' With every flag False, nothing opens and no chooser is shown.
        If disponibles.Count = 0 Then Return
        Dim eleccion = disponibles(0)
        If disponibles.Count > 1 Then
            Using dlg As New InventariosCajaForm(disponibles)
                ' Closing the picker or pressing Escape returns something other than OK, so no
                ' tool opens.
                If dlg.ShowDialog(duenio) <> DialogResult.OK Then Return
                eleccion = dlg.Eleccion
            End Using
        End If
        If eleccion = "FISICO" Then
            Using fis As New InventarioFisicoCajaForm()
                fis.ShowDialog(duenio)
            End Using
        ElseIf eleccion = "TRASPASO" Then
            Using traspaso As New TraspasoAlmacenForm(True)
                traspaso.ShowDialog(duenio)
            End Using
        Else
            ' MERMA and INVERSA share the movement form. The third argument is True only for
            ' INVERSA.
            Using mov As New MovimientoInventarioForm(True, True, eleccion = "INVERSA")
                mov.ShowDialog(duenio)
            End Using
        End If
    End Sub

    Public Sub New(opciones As List(Of String))
        Text = "Inventarios"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(520, 100)

        ' Each button spans the client width minus a 16 px margin on each side.
        Dim ancho = ClientSize.Width - 32
        Dim y = 16
        Dim items = {
            Tuple.Create("MERMA", "Merma" & vbCrLf & "(sale del inventario)", System.Drawing.Color.FromArgb(109, 76, 65)),
            Tuple.Create("INVERSA", "Ajuste sobrantes" & vbCrLf & "(entra al inventario)", System.Drawing.Color.FromArgb(46, 125, 50)),
            Tuple.Create("TRASPASO", "Traspaso de almacen" & vbCrLf & "(de un almacen a otro)", System.Drawing.Color.FromArgb(21, 101, 192)),
            Tuple.Create("FISICO", "Inventario fisico" & vbCrLf & "(contar y ajustar)", System.Drawing.Color.FromArgb(106, 27, 154))}
        For Each it In items
            ' Codes not in opciones are skipped. Button order therefore follows this array, not
            ' the order of the list passed in.
            If Not opciones.Contains(it.Item1) Then Continue For
            Dim btn As New Button With {.Text = it.Item2, .Left = 16, .Top = y, .Width = ancho, .Height = 76,
                                         .FlatStyle = FlatStyle.Flat, .BackColor = it.Item3, .ForeColor = Color.White,
                                         .Font = New Font("Segoe UI", 12, FontStyle.Bold)}
            ' The code is copied into a local inside the loop so that each click handler captures
            ' its own value.
            Dim elegida = it.Item1
            AddHandler btn.Click, Sub()
                                      Eleccion = elegida
                                      ' Setting DialogResult on a modal form closes it, and
                                      ' ShowDialog in Abrir returns OK.
                                      DialogResult = DialogResult.OK
                                  End Sub
            Controls.Add(btn)
            y += btn.Height + 16
        Next
        ' Height fits the buttons shown. With three options, y = 16 + 3 × (76 + 16) = 292.
        ClientSize = New Size(ClientSize.Width, y)
        ' This button is placed off-screen and left out of tab order. It exists only so Escape,
        ' through CancelButton, closes the dialog with Cancel.
        Dim btnCancelar As New Button With {.DialogResult = DialogResult.Cancel, .Left = -200, .Top = -200, .TabStop = False}
        Controls.Add(btnCancelar)
        CancelButton = btnCancelar
    End Sub

    ''' <summary>
    ''' Stays empty unless one of the option buttons is clicked.
    ''' </summary>
    Public Property Eleccion As String = ""
End Class
