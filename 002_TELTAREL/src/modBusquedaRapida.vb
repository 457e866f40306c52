''' <summary>
''' La lupa junto a un campo: el boton (o F9 en el campo) abre la pantalla de busqueda y lo que se
''' elige en ella se pasa al que pidio la lupa. La pantalla de busqueda dice lo elegido por
''' IFormBusqueda (id), IFormBusquedaClave (clave y descripcion) o IFormBusquedaDocumento.
''' </summary>
Public Module modBusquedaRapida

    Private ReadOnly _ayuda As New ToolTip()

    ''' <summary>El boton cuadrado de la lupa, con su leyenda.</summary>
    Public Function CrearBotonBusqueda(leyenda As String) As Button
        Dim boton As New Button() With {.Text = "🔍", .Width = 28, .Height = 24, .TabStop = False,
                                        .FlatStyle = FlatStyle.Flat, .AccessibleName = leyenda}
        boton.FlatAppearance.BorderSize = 0
        _ayuda.SetToolTip(boton, leyenda)
        Return boton
    End Function

    ''' <summary>
    ''' Pone la lupa a la derecha del campo (y corre el boton de alta, si lo hay, despues de ella)
    ''' y liga el clic y F9 a la busqueda. Al aceptar, entrega el id elegido si es mayor que cero.
    ''' </summary>
    Public Function AgregarBotonBusqueda(formulario As Form, caja As Control, leyenda As String,
                                         crear As Func(Of Form), alElegir As Action(Of Integer), Optional botonAlta As Button = Nothing) As Button
        Return Agregar(formulario, caja, leyenda, crear,
                       Sub(f)
                           Dim b = TryCast(f, IFormBusqueda)
                           If b IsNot Nothing AndAlso b.SelectedId > 0 AndAlso alElegir IsNot Nothing Then alElegir(b.SelectedId)
                       End Sub, botonAlta)
    End Function

    ''' <summary>Igual, para busquedas que entregan una clave y su descripcion.</summary>
    Public Function AgregarBotonBusquedaClave(formulario As Form, caja As Control, leyenda As String,
                                              crear As Func(Of Form), alElegir As Action(Of String, String), botonAlta As Button) As Button
        Return Agregar(formulario, caja, leyenda, crear,
                       Sub(f)
                           Dim b = TryCast(f, IFormBusquedaClave)
                           If b IsNot Nothing AndAlso alElegir IsNot Nothing Then alElegir(b.SelectedClave, b.SelectedDescripcion)
                       End Sub, botonAlta)
    End Function

    ''' <summary>Igual, para busquedas de documentos (id Long).</summary>
    Public Function AgregarBotonBusquedaDocumento(formulario As Form, caja As Control, leyenda As String,
                                                  crear As Func(Of Form), alElegir As Action(Of Long), botonAlta As Button) As Button
        Return Agregar(formulario, caja, leyenda, crear,
                       Sub(f)
                           Dim b = TryCast(f, IFormBusquedaDocumento)
                           If b IsNot Nothing AndAlso b.SelectedDocumentoId > 0 AndAlso alElegir IsNot Nothing Then alElegir(b.SelectedDocumentoId)
                       End Sub, botonAlta)
    End Function

    Private Function Agregar(formulario As Form, caja As Control, leyenda As String, crear As Func(Of Form),
                             entregar As Action(Of Form), botonAlta As Button) As Button
        Dim boton = CrearBotonBusqueda(leyenda)
        boton.SetBounds(caja.Right + 2, caja.Top, boton.Width, Math.Max(caja.Height, 24))
        boton.Anchor = caja.Anchor And Not AnchorStyles.Right Or If((caja.Anchor And AnchorStyles.Right) <> 0, AnchorStyles.Right, AnchorStyles.None)
        If caja.Parent IsNot Nothing Then caja.Parent.Controls.Add(boton)
        If botonAlta IsNot Nothing Then botonAlta.Location = New Point(boton.Right + 2, boton.Top)
        Dim buscar = Sub()
                         Using f = crear()
                             If f Is Nothing Then Return
                             If f.ShowDialog(If(formulario, caja.FindForm())) = DialogResult.OK Then entregar(f)
                         End Using
                     End Sub
        AddHandler boton.Click, Sub() buscar()
        AddHandler caja.KeyDown, Sub(s, e)
                                     If e.KeyCode = Keys.F9 Then
                                         e.SuppressKeyPress = True
                                         buscar()
                                     End If
                                 End Sub
        Return boton
    End Function

End Module
