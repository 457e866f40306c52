''' <summary>
''' Highlights input controls that still need a value: Marcar paints each given control with
''' TemaVisual.FondoFaltante and then brings the first one into view. The first time a control is
''' painted, its own background colour is stored in a weak table keyed by the control, and change
''' handlers are attached. The user's first edit, selection or check then calls Quitar, which
''' restores that colour and detaches the handlers. Because the table is a ConditionalWeakTable, its
''' entries do not keep a closed form's controls alive.
''' </summary>
Public Module CampoFaltante
    ''' <summary>
    ''' Holds each painted control's boxed BackColor from before its first paint; an entry here also
    ''' means the handlers are attached.
    ''' </summary>
    Private ReadOnly _original As New Runtime.CompilerServices.ConditionalWeakTable(Of Control, Object)

    Public Sub Marcar(ParamArray controles() As Control)
        Dim primero As Control = Nothing
        For Each c In controles
            ' Null entries are skipped, so if every entry is Nothing nothing is painted or
            ' focused.
            If c Is Nothing Then Continue For
            Pintar(c)
            If primero Is Nothing Then primero = c
        Next
        If primero IsNot Nothing Then LlevarA(primero)
    End Sub

    Public Sub Quitar(c As Control)
        If c Is Nothing Then Return
        Dim original As Object = Nothing
        ' Controls that were never painted, or were already restored, have no entry, so a second
        ' Quitar or one on an unmarked control does nothing.
        If Not _original.TryGetValue(c, original) Then Return
        _original.Remove(c)
        c.BackColor = CType(original, Color)
        RemoveHandler c.TextChanged, AddressOf AlCorregir
        Dim cb = TryCast(c, ComboBox)
        If cb IsNot Nothing Then RemoveHandler cb.SelectedIndexChanged, AddressOf AlCorregir
        Dim ck = TryCast(c, CheckBox)
        If ck IsNot Nothing Then RemoveHandler ck.CheckedChanged, AddressOf AlCorregir
    End Sub

    Private Sub Pintar(c As Control)
        Dim original As Object = Nothing
        ' Repainting an already marked control keeps the colour stored the first time and adds no
        ' second handler, so one change still restores it.
        If Not _original.TryGetValue(c, original) Then
            _original.Add(c, c.BackColor)
            AddHandler c.TextChanged, AddressOf AlCorregir
            Dim cb = TryCast(c, ComboBox)
            If cb IsNot Nothing Then AddHandler cb.SelectedIndexChanged, AddressOf AlCorregir
            Dim ck = TryCast(c, CheckBox)
            If ck IsNot Nothing Then AddHandler ck.CheckedChanged, AddressOf AlCorregir
        End If
        c.BackColor = TemaVisual.FondoFaltante
    End Sub

    Private Sub AlCorregir(sender As Object, e As EventArgs)
        Quitar(TryCast(sender, Control))
    End Sub

    ''' <summary>
    ''' Walks from the control up through its parents so that a field on a hidden tab or below a
    ''' scrolled area becomes visible before it gets focus and its text is selected.
    ''' </summary>
    Private Sub LlevarA(c As Control)
        Dim padre = c.Parent
        Dim hijo As Control = c
        Do While padre IsNot Nothing
            Dim pag = TryCast(hijo, TabPage)
            Dim tc = TryCast(padre, TabControl)
            ' A tab is selected one step above its page: when hijo is the TabPage, padre is its
            ' TabControl.
            If pag IsNot Nothing AndAlso tc IsNot Nothing Then tc.SelectedTab = pag
            Dim scroll = TryCast(padre, ScrollableControl)
            If scroll IsNot Nothing AndAlso scroll.AutoScroll Then scroll.ScrollControlIntoView(c)
            hijo = padre
            padre = padre.Parent
        Loop
        If c.CanFocus Then c.Focus()
        Dim txt = TryCast(c, TextBoxBase)
        If txt IsNot Nothing Then txt.SelectAll()
    End Sub
End Module
