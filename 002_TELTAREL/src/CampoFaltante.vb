''' <summary>
''' Highlights controls that are missing a value by painting them with TemaVisual.FondoFaltante,
''' then shows and focuses the first one. Each control's earlier BackColor is kept in a weak table.
''' The first text, selection or check change the user makes restores that colour and detaches the
''' handlers, so callers only need to mark. Quitar can also be called directly to clear a mark.
''' </summary>
Public Module CampoFaltante

    ''' <summary>
    ''' Maps each marked control to its boxed original BackColor. The keys are weak, so a disposed
    ''' control is not kept alive. A key being present also means the handlers are attached.
    ''' </summary>
    Private ReadOnly _original As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Control, Object)

    Public Sub Marcar(ByVal ParamArray controles() As Control)
        Dim primero As Control = Nothing
        For Each c In controles
            If c Is Nothing Then Continue For
            Pintar(c)
            If primero Is Nothing Then primero = c
        Next
        ' Null entries are skipped, and only the first non-null control is brought into view and
        ' focused.
        If primero IsNot Nothing Then LlevarA(primero)
    End Sub

    Public Sub Quitar(ByVal c As Control)
        If c Is Nothing Then Return
        Dim o As Object = Nothing
        ' A control that is not marked is ignored, so calling this twice or on an unmarked control
        ' does nothing.
        If _original.TryGetValue(c, o) Then
            _original.Remove(c)
            c.BackColor = CType(o, Color)
            RemoveHandler c.TextChanged, AddressOf AlCorregir
            Dim cb = TryCast(c, ComboBox)
            If cb IsNot Nothing Then RemoveHandler cb.SelectedIndexChanged, AddressOf AlCorregir
            Dim ch = TryCast(c, CheckBox)
            If ch IsNot Nothing Then RemoveHandler ch.CheckedChanged, AddressOf AlCorregir
        End If
    End Sub

    Private Sub Pintar(ByVal c As Control)
        Dim o As Object = Nothing
        ' Marking a control again keeps its first saved colour and its single set of handlers;
        ' only the paint is repeated.
        If Not _original.TryGetValue(c, o) Then
            _original.Add(c, c.BackColor)
            AddHandler c.TextChanged, AddressOf AlCorregir
            Dim cb = TryCast(c, ComboBox)
            If cb IsNot Nothing Then AddHandler cb.SelectedIndexChanged, AddressOf AlCorregir
            Dim ch = TryCast(c, CheckBox)
            If ch IsNot Nothing Then AddHandler ch.CheckedChanged, AddressOf AlCorregir
        End If
        c.BackColor = TemaVisual.FondoFaltante
    End Sub

    Private Sub AlCorregir(ByVal sender As Object, ByVal e As EventArgs)
        Quitar(TryCast(sender, Control))
    End Sub

    ''' <summary>
    ''' Walks up the parent chain. Where the previous link is a TabPage inside a TabControl, that
    ''' tab is selected, and each AutoScroll ancestor scrolls the control into view, so a field on a
    ''' hidden tab or off screen is shown before it gets focus.
    ''' </summary>
    Private Sub LlevarA(ByVal c As Control)
        Dim padre As Control = c.Parent
        Dim ruta As Control = c
        Do While padre IsNot Nothing
            Dim pestana = TryCast(ruta, TabPage)
            Dim tabs = TryCast(padre, TabControl)
            If pestana IsNot Nothing AndAlso tabs IsNot Nothing Then tabs.SelectedTab = pestana
            Dim scroll = TryCast(padre, ScrollableControl)
            If scroll IsNot Nothing AndAlso scroll.AutoScroll Then scroll.ScrollControlIntoView(c)
            ruta = padre
            padre = padre.Parent
        Loop

        If c.CanFocus Then c.Focus()
        Dim caja = TryCast(c, TextBoxBase)
        ' The contents are selected so that typing replaces them.
        If caja IsNot Nothing Then caja.SelectAll()
    End Sub

End Module
