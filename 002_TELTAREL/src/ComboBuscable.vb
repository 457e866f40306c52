''' <summary>
''' Replaces a drop-down combo with a read-only text box and a search button that opens
''' BuscarOpcionForm over the combo's items. The combo is hidden but stays the source of truth:
''' Refrescar copies its selection into the box, and a pick in the dialog sets SelectedIndex and
''' raises SelectionChangeCommitted via reflection, as a user choice would. The table cajas links
''' each combo to its box and marks it as converted. The table abiertos holds a string set by
''' PermitirNuevo and passed to the dialog; a TextoNuevo result goes through ElegirTexto into the
''' items or bound DataTable.
''' </summary>
Public Module ComboBuscable

    ''' <summary>
    ''' Combos with at most this many items (e.g. 4) stay plain unless siempre is True; a combo with
    ''' 5 items is converted.
    ''' </summary>
    Public Const Corte As Integer = 4

    Private ReadOnly cajas As New Runtime.CompilerServices.ConditionalWeakTable(Of ComboBox, TextBox)

    Private ReadOnly abiertos As New Runtime.CompilerServices.ConditionalWeakTable(Of ComboBox, String)

    Public Sub PermitirNuevo(ByVal combo As ComboBox, ByVal que As String)
        If combo Is Nothing Then Return
        ' Remove before Add replaces any earlier entry, since ConditionalWeakTable.Add throws on a
        ' duplicate key.
        abiertos.Remove(combo)
        abiertos.Add(combo, que)
    End Sub

    Public Sub ElegirTexto(ByVal combo As ComboBox, ByVal texto As String)
        Dim dt = TryCast(combo.DataSource, DataTable)
        ' For a DataTable-bound combo, the text is matched case-insensitively against the value
        ' column. A missing text becomes a new row, shown with "(nuevo)" when the display column
        ' differs. The selection then uses the matching row's stored value, so an existing row's
        ' casing is kept.
        If dt IsNot Nothing AndAlso combo.ValueMember <> "" Then
            Dim yaEsta = dt.AsEnumerable().Any(Function(r) String.Equals(Convert.ToString(r(combo.ValueMember)), texto, StringComparison.OrdinalIgnoreCase))
            If Not yaEsta Then
                Dim fila As DataRow = dt.NewRow()
                fila(combo.ValueMember) = texto
                If combo.DisplayMember <> "" AndAlso combo.DisplayMember <> combo.ValueMember Then
                    fila(combo.DisplayMember) = texto & "  (nuevo)"
                End If
                dt.Rows.Add(fila)
            End If
            combo.SelectedValue = dt.AsEnumerable().First(Function(r) String.Equals(Convert.ToString(r(combo.ValueMember)), texto, StringComparison.OrdinalIgnoreCase))(combo.ValueMember)
        Else
            ' For an unbound combo, the text is found in Items or appended, then selected by its
            ' index.
            Dim i As Integer = combo.Items.IndexOf(texto)
            If i < 0 Then i = combo.Items.Add(texto)
            combo.SelectedIndex = i
        End If
        Refrescar(combo)
    End Sub

    Public Sub Aplicar(ByVal combo As ComboBox, Optional ByVal titulo As String = "Buscar", Optional ByVal siempre As Boolean = False)
        If combo Is Nothing Then Return
        Dim caja As TextBox = Nothing
        ' An already converted combo only gets its text refreshed, so repeated calls never add a
        ' second box.
        If cajas.TryGetValue(combo, caja) Then
            Refrescar(combo)
            Return
        End If

        ' Without a parent there is nowhere to place the box. The handler waits for ParentChanged,
        ' detaches itself once a parent exists, and reruns with the same arguments.
        If combo.Parent Is Nothing Then
            Dim alCambiarPadre As EventHandler = Nothing
            alCambiarPadre = Sub()
                                 If combo.Parent IsNot Nothing Then
                                     RemoveHandler combo.ParentChanged, alCambiarPadre
                                     Aplicar(combo, titulo, siempre)
                                 End If
                             End Sub
            AddHandler combo.ParentChanged, alCambiarPadre
            Return
        End If

        If Not siempre AndAlso combo.Items.Count <= Corte Then Return

        Dim caja2 As New TextBox()
        caja2.ReadOnly = True
        caja2.TabIndex = combo.TabIndex
        caja2.Anchor = combo.Anchor
        caja2.Font = combo.Font
        caja2.Cursor = Cursors.Hand

        Dim boton As Button = modBusquedaRapida.CrearBotonBusqueda(titulo & " (F9)")

        ' The box is 30 px narrower than the combo (minimum 60), leaving room for the 26 px button
        ' 4 px to its right. For a 200 px combo the box is 170 px and the button ends at the
        ' combo's right edge.
        Dim w As Integer = Math.Max(60, combo.Width - 30)
        caja2.SetBounds(combo.Left, combo.Top, w, combo.Height)
        boton.SetBounds(caja2.Right + 4, combo.Top, 26, Math.Max(combo.Height, caja2.Height))
        ' The button anchors right only when the combo does, so it stays beside the box when the
        ' form is resized.
        boton.Anchor = If((combo.Anchor And AnchorStyles.Right) = AnchorStyles.Right, AnchorStyles.Top Or AnchorStyles.Right, AnchorStyles.Top Or AnchorStyles.Left)

        Dim marco As Control = combo.Parent
        ' The combo's index is read before adding, so in a FlowLayoutPanel the box and button land
        ' right after the combo in flow order. Elsewhere they are simply brought to the front over
        ' the combo's position.
        Dim idx As Integer = marco.Controls.GetChildIndex(combo)
        marco.Controls.Add(caja2)
        marco.Controls.Add(boton)
        If TypeOf marco Is FlowLayoutPanel Then
            caja2.Width = w
            caja2.Margin = combo.Margin
            boton.Margin = New Padding(0, combo.Margin.Top, combo.Margin.Right, combo.Margin.Bottom)
            marco.Controls.SetChildIndex(caja2, idx + 1)
            marco.Controls.SetChildIndex(boton, idx + 2)
        Else
            caja2.BringToFront()
            boton.BringToFront()
        End If

        ' The box took the combo's TabIndex, so removing the hidden combo from the tab order lets
        ' tabbing reach the box instead.
        combo.Visible = False
        combo.TabStop = False
        cajas.Add(combo, caja2)
        Dim lanzar = Sub(filtro As String) Buscar(combo, titulo, filtro)

        AddHandler boton.Click, Sub() lanzar("")
        AddHandler caja2.DoubleClick, Sub() lanzar("")
        AddHandler caja2.KeyDown, Sub(s, e)
                                      ' F9, Enter, Alt+Down, Delete and Backspace all open an
                                      ' unfiltered search; because the box is read-only, Delete
                                      ' and Backspace never edit it.
                                      If e.KeyCode = Keys.F9 OrElse e.KeyCode = Keys.Enter OrElse (e.KeyCode = Keys.Down AndAlso e.Alt) Then
                                          e.SuppressKeyPress = True
                                          lanzar("")
                                      ElseIf e.KeyCode = Keys.Delete OrElse e.KeyCode = Keys.Back Then
                                          e.SuppressKeyPress = True
                                          lanzar("")
                                      End If
                                  End Sub
        AddHandler caja2.KeyPress, Sub(s, e)
                                       ' Any printable key opens the search with that character as
                                       ' the initial filter.
                                       If Not Char.IsControl(e.KeyChar) Then
                                           e.Handled = True
                                           lanzar(e.KeyChar.ToString())
                                       End If
                                   End Sub
        ' These handlers keep the box in step when code changes the combo's selection, data source
        ' or enabled state.
        AddHandler combo.SelectedIndexChanged, Sub() Refrescar(combo)
        AddHandler combo.DataSourceChanged, Sub() Refrescar(combo)
        AddHandler combo.EnabledChanged, Sub()
                                             caja2.Enabled = combo.Enabled
                                             boton.Enabled = combo.Enabled
                                         End Sub
        caja2.Enabled = combo.Enabled
        boton.Enabled = combo.Enabled
        Refrescar(combo)
    End Sub

    Public Sub AplicarEnTodos(ByVal contenedor As Control)
        ' The child list is copied first, because Aplicar adds controls to the container during
        ' the loop. Only visible DropDownList combos are converted, and controls with children are
        ' searched recursively.
        For Each ctl In contenedor.Controls.OfType(Of Control)().ToList()
            Dim cm = TryCast(ctl, ComboBox)
            If cm IsNot Nothing Then
                If cm.DropDownStyle = ComboBoxStyle.DropDownList AndAlso cm.Visible Then Aplicar(cm)
            ElseIf ctl.HasChildren Then
                AplicarEnTodos(ctl)
            End If
        Next
    End Sub

    ''' <summary>
    ''' For converted combos the hidden combo cannot take focus usefully, so the substitute box is
    ''' focused instead.
    ''' </summary>
    Public Sub Enfocar(ByVal c As Control)
        Dim caja As TextBox = Nothing
        Dim cb = TryCast(c, ComboBox)
        If cb IsNot Nothing AndAlso cajas.TryGetValue(cb, caja) Then
            caja.Focus()
        Else
            If c IsNot Nothing Then c.Focus()
        End If
    End Sub

    Public Sub Refrescar(ByVal combo As ComboBox)
        Dim caja As TextBox = Nothing
        If cajas.TryGetValue(combo, caja) Then
            caja.Text = If(combo.SelectedIndex >= 0, combo.GetItemText(combo.SelectedItem), "")
        End If
    End Sub

    Public Sub Buscar(ByVal combo As ComboBox, ByVal titulo As String, Optional ByVal filtro As String = "")
        ' Each option's key is the item's index as text, so the chosen key maps straight back to a
        ' position in Items.
        Dim opciones As New List(Of ArchivoCfdiPos.OpcionDTO)
        For i As Integer = 0 To combo.Items.Count - 1
            opciones.Add(New ArchivoCfdiPos.OpcionDTO() With {
                .Clave = i.ToString(),
                .Descripcion = combo.GetItemText(combo.Items(i))
            })
        Next

        Dim atado As String = Nothing
        If Not abiertos.TryGetValue(combo, atado) Then atado = ""
        Using frm As New BuscarOpcionForm(titulo, opciones, False, filtro, False, atado)
            ' The dialog is owned by the combo's form; anything other than OK leaves the selection
            ' unchanged.
            If frm.ShowDialog(combo.FindForm()) <> DialogResult.OK Then Return
            If frm.TextoNuevo <> "" Then
                ElegirTexto(combo, frm.TextoNuevo)
                ' OnSelectionChangeCommitted is protected, and setting SelectedIndex in code does
                ' not raise that event, so it is invoked by reflection for handlers that only
                ' react to user commits.
                Dim meth = GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                If meth Is Nothing Then Return
                meth.Invoke(combo, New Object() {EventArgs.Empty})
            Else
                Dim i As Integer
                ' The returned key must parse to an in-range index, and the commit event is raised
                ' only if the selection actually changed.
                If Integer.TryParse(frm.SelectedClave, i) AndAlso i >= 0 AndAlso i < combo.Items.Count Then
                    Dim cambio As Boolean = (combo.SelectedIndex <> i)
                    combo.SelectedIndex = i
                    Refrescar(combo)
                    If cambio Then
                        Dim meth = GetType(ComboBox).GetMethod("OnSelectionChangeCommitted", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                        If meth Is Nothing Then Return
                        meth.Invoke(combo, New Object() {EventArgs.Empty})
                    End If
                End If
            End If
        End Using
    End Sub

End Module
