''' <summary>
''' Pone un boton de "ojo" junto a cada caja de contrasena del formulario: mientras se mantiene
''' presionado, la clave se ve en claro.
''' </summary>
Public Module OjoContrasena
    ''' <summary>
    ''' For each masked text box, keeps its original PasswordChar and UseSystemPasswordChar settings
    ''' and places a small button just right of it in the same parent. Pressing the button unmasks
    ''' the text, and releasing it restores exactly the saved settings.
    ''' </summary>
    Public Sub Aplicar(frm As Form)
        ' ToList collects the boxes first, because adding buttons to parent Controls while the
        ' recursive iterator walks those collections would change them mid-enumeration.
        For Each caja In Cajas(frm).ToList()
            Dim caracter = caja.PasswordChar
            Dim sistema = caja.UseSystemPasswordChar
            Dim ojo As New Button With {.Text = "o", .Width = 24, .Height = caja.Height, .Left = caja.Right + 2, .Top = caja.Top,
                                        .TabStop = False, .FlatStyle = FlatStyle.Flat, .Anchor = caja.Anchor}
            AddHandler ojo.MouseDown, Sub()
                                          caja.UseSystemPasswordChar = False
                                          caja.PasswordChar = ChrW(0)
                                      End Sub
            AddHandler ojo.MouseUp, Sub()
                                        caja.PasswordChar = caracter
                                        caja.UseSystemPasswordChar = sistema
                                    End Sub
            caja.Parent.Controls.Add(ojo)
            ojo.BringToFront()
        Next
    End Sub

    ''' <summary>
    ''' Walks the control tree recursively, so boxes nested at any depth are found. A box counts as
    ''' masked if either masking property is set.
    ''' </summary>
    Private Iterator Function Cajas(contenedor As Control) As IEnumerable(Of TextBox)
        For Each hijo As Control In contenedor.Controls
            Dim caja = TryCast(hijo, TextBox)
            If caja IsNot Nothing AndAlso (caja.UseSystemPasswordChar OrElse caja.PasswordChar <> ChrW(0)) Then Yield caja
            For Each interior In Cajas(hijo)
                Yield interior
            Next
        Next
    End Function
End Module
