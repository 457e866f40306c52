Public Module UiHelpers
    ' Ancho estándar de las etiquetas junto a cada caja en los formularios. Los formularios
    ' densos de filtros pasan el ancho compacto de forma explicita.
    Public Const AnchoLabelEstandar As Integer = 95
    Public Const AnchoLabelCompacto As Integer = 70

    Private Const MargenLabelCaja As Integer = 5
    ''' <summary>
    ''' The label is never given this font. It is used only to measure the text.
    ''' </summary>
    Private ReadOnly FuenteEtiqueta As New Font("Segoe UI", 9.0F)


    ' Crea pareada la etiqueta y su caja de entrada. El ancho de las etiquetas es uniforme
    ' gracias al ancho minimo, pero se ensancha por etiqueta si el texto es mas largo que ese
    ' minimo y no pasa de 260, asi "Alta articulo" o "Codigo de barra" no quedan cortadas. Pone
    ' el AccessibleName de la caja con el texto cuando el que llama no lo fijo antes.
    Public Function AgregarCampo(ByVal contenedor As Control, ByVal texto As String, _
            ByVal left As Integer, ByVal top As Integer, _
            ByVal caja As Control, ByVal anchoCaja As Integer, _
            Optional ByVal altoCaja As Integer = 24, _
            Optional ByVal anchoLabel As Integer = AnchoLabelEstandar, _
            Optional ByRef labelCreado As Label = Nothing) As Control
        ' Se mide el texto sin recortar y, si entra en el maximo de 260, se ensancha la
        ' etiqueta para no cortarlo.
        Dim medida = TextRenderer.MeasureText(texto, FuenteEtiqueta, New Size(400, 30), TextFormatFlags.NoPadding Or TextFormatFlags.SingleLine)
        ' Adds 10 px of slack. A text measuring 110 gives 120, which beats 95, so the label
        ' becomes 120. A text measuring 255 gives 265, which is over 260, so the label keeps its
        ' given width.
        Dim anchoTexto = medida.Width + 10
        If anchoTexto > anchoLabel AndAlso anchoTexto <= 260 Then anchoLabel = anchoTexto

        Dim label As New Label() With {.Text = texto, .Left = left, .Top = top, .Width = anchoLabel}
        contenedor.Controls.Add(label)
        labelCreado = label
        ' The box starts 5 px after the label and sits 3 px higher than it.
        caja.SetBounds(left + anchoLabel + MargenLabelCaja, top - 3, anchoCaja, altoCaja)
        If String.IsNullOrEmpty(caja.AccessibleName) Then caja.AccessibleName = texto
        contenedor.Controls.Add(caja)
        Return caja
    End Function

    ' Centra verticalmente los controles de una fila frente al centro de la referencia; los
    ' botones se hacen 6 pixeles mas altos que la referencia.
    Public Sub AlinearEnFila(ByVal referencia As Control, ByVal ParamArray controles() As Control)
        If referencia Is Nothing Then Return
        ' Integer division: with top 10 and height 25, the centre is 22.
        Dim centroY = referencia.Top + referencia.Height \ 2
        For Each c In controles
            If c Is Nothing OrElse c Is referencia Then Continue For
            ' A button's height is changed before its Top is computed, so centring uses the new
            ' height.
            If TypeOf c Is Button Then c.Height = referencia.Height + 6
            c.Top = centroY - c.Height \ 2
        Next
    End Sub

    ' Ajusta un formulario al area de trabajo de la pantalla donde esta el cursor y activa el
    ' AutoScroll para que el contenido que no quepa sea navegable.
    Public Sub AjustarAPantalla(ByVal frm As Form)
        If frm Is Nothing Then Return
        frm.AutoScroll = True
        ' Only the size is reduced. The form's location is not changed.
        Dim area = Screen.FromPoint(Cursor.Position).WorkingArea
        If frm.Width > area.Width Then frm.Width = area.Width
        If frm.Height > area.Height Then frm.Height = area.Height
    End Sub

    ' Vacia el contenedor: lo limpia de inmediato y libera los hijos de forma asincrona si el
    ' contenedor tiene handle; si no, los libera en el sitio.
    Public Sub VaciarControles(ByVal contenedor As Control)
        ' The list is copied before Clear, because afterwards the collection no longer holds the
        ' old controls.
        Dim viejos = contenedor.Controls.Cast(Of Control)().ToList()
        contenedor.Controls.Clear()
        If viejos.Count = 0 Then Return
        Dim liberar As Action = Sub()
                                    For Each c In viejos
                                        c.Dispose()
                                    Next
                                End Sub
        If contenedor.IsHandleCreated AndAlso Not contenedor.IsDisposed Then
            ' Disposal is queued on the UI thread and runs after the current handler returns.
            contenedor.BeginInvoke(liberar)
        Else
            liberar()
        End If
    End Sub

    ' Crea una pestana en el control de pestanas dandole el tamano del area visible de la pagina
    ' en el momento de crearla, asi los controles anclados miden bien desde el arranque.
    Public Function NuevaPestana(ByVal pestanas As TabControl, ByVal titulo As String) As TabPage
        Dim pagina As New TabPage(titulo)
        pestanas.TabPages.Add(pagina)
        Dim area = pestanas.DisplayRectangle
        ' Under 50 px the rectangle is treated as not yet laid out.
        If area.Width > 50 AndAlso area.Height > 50 Then
            pagina.Size = area.Size
        Else
            ' Si el DisplayRectangle aun no esta calculado, se aproxima el area por el tamano
            ' del control.
            If pestanas.Width > 50 AndAlso pestanas.Height > 50 Then
                ' For example, a 400x300 control gives a 392x270 page.
                pagina.Size = New Size(pestanas.Width - 8, pestanas.Height - 30)
            End If
        End If
        Return pagina
    End Function

    ' Vacia el combo y lo llena con las filas dadas: la columna valor va en "id" y el texto
    ' a mostrar se construye por fila con formatoDescripcion.
    Public Sub PoblarCombo(ByVal cbo As ComboBox, ByVal filas() As DataRow, _
            ByVal idColumna As String, ByVal formatoDescripcion As Func(Of DataRow, String))
        Dim origen As New DataTable()
        ' The id column is typed Object, so a key of any type, including DBNull, is accepted.
        origen.Columns.Add("id", GetType(Object))
        origen.Columns.Add("descripcion", GetType(String))
        For Each fila In filas
            Dim nr As DataRow = origen.NewRow()
            nr("id") = fila(idColumna)
            nr("descripcion") = formatoDescripcion(fila)
            origen.Rows.Add(nr)
        Next
        ' This replaces any previous source. An empty filas leaves the combo with no items.
        cbo.DataSource = origen
        cbo.DisplayMember = "descripcion"
        cbo.ValueMember = "id"
    End Sub
End Module
