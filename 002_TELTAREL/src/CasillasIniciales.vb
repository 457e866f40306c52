''' <summary>
''' Gives form checkboxes per-user starting states fetched from ClienteApi, falling back to the
''' value each box had when first seen. Checkboxes are found by reflection over the form's fields
''' and keyed as "TypeName.fieldName". The fetched dictionary is cached until Invalidar clears it.
''' Aplicar records each box's factory state, which Restablecer needs when no stored value exists.
''' </summary>
Public Module CasillasIniciales

    ''' <summary>
    ''' Cached stored values; Nothing means they have not been loaded yet.
    ''' </summary>
    Private valores As Dictionary(Of String, Boolean)

    Private ReadOnly deFabrica As New Runtime.CompilerServices.ConditionalWeakTable(Of CheckBox, Object)

    Public Sub Invalidar()
        valores = Nothing
    End Sub

    Private Function Decididas() As Dictionary(Of String, Boolean)
        If valores IsNot Nothing Then Return valores
        ' With no current user (ID 0), an empty map is returned without caching, so a later call
        ' after login still fetches.
        If Sesion.UsuarioActualID = 0 Then Return New Dictionary(Of String, Boolean)
        Try
            valores = ClienteApi.ObtenerValoresCasillasIniciales()
        Catch
            ' A failed fetch returns an empty map without caching, so the next call tries again.
            Return New Dictionary(Of String, Boolean)
        End Try
        If valores Is Nothing Then valores = New Dictionary(Of String, Boolean)
        Return valores
    End Function

    Public Function EstadoInicial(ByVal clave As String, ByVal fabrica As Boolean) As Boolean
        Dim v As Boolean
        If Decididas().TryGetValue(clave, v) Then Return v
        Return fabrica
    End Function

    Public Sub Aplicar(ByVal frm As Form)
        If frm Is Nothing Then Return
        Dim dec As Dictionary(Of String, Boolean) = Nothing
        For Each par In Casillas(frm)
            Dim o As Object = Nothing
            ' The state is recorded only the first time a box is seen, so running Aplicar again
            ' after it changed the box keeps the original factory value.
            If Not deFabrica.TryGetValue(par.Item2, o) Then deFabrica.Add(par.Item2, par.Item2.Checked)
            ' The stored values are only requested once the form turns out to have a checkbox,
            ' which avoids an API call for forms without any.
            If dec Is Nothing Then dec = Decididas()
            Dim v As Boolean
            ' The box is assigned only when the value differs, so CheckedChanged fires only for
            ' real changes.
            If dec.TryGetValue(par.Item1, v) AndAlso par.Item2.Checked <> v Then
                par.Item2.Checked = v
            End If
        Next
    End Sub

    Public Sub Restablecer(ByVal frm As Form, ByVal ParamArray cuales() As CheckBox)
        If frm Is Nothing OrElse cuales Is Nothing OrElse cuales.Length = 0 Then Return
        Dim dec = Decididas()
        For Each par In Casillas(frm)
            ' Only the boxes listed in cuales are reset; every other box on the form is left
            ' alone.
            If Array.IndexOf(cuales, par.Item2) < 0 Then Continue For
            Dim v As Boolean
            If dec.TryGetValue(par.Item1, v) Then
                par.Item2.Checked = v
            Else
                Dim d As Object = Nothing
                ' With no stored value and no recorded factory state (Aplicar never ran for this
                ' box), the box keeps its current state.
                If deFabrica.TryGetValue(par.Item2, d) Then par.Item2.Checked = CBool(d)
            End If
        Next
    End Sub

    Private Iterator Function Casillas(ByVal frm As Form) As IEnumerable(Of (String, CheckBox))
        Dim tipo = frm.GetType()
        ' Walks from the concrete form type up to, but not including, Form, reading only the
        ' fields each level declares. Base-form fields are found once each and keyed by their
        ' declaring type, so a field f declared in base type B gives "B.f" even on a subclass.
        Do While tipo IsNot Nothing AndAlso tipo IsNot GetType(Form)
            For Each f As Reflection.FieldInfo In tipo.GetFields(Reflection.BindingFlags.Instance Or
                                                                 Reflection.BindingFlags.Public Or
                                                                 Reflection.BindingFlags.NonPublic Or
                                                                 Reflection.BindingFlags.DeclaredOnly)
                ' Accepts fields typed as CheckBox or any subclass; fields that currently hold
                ' Nothing are skipped.
                If Not GetType(CheckBox).IsAssignableFrom(f.FieldType) Then Continue For
                Dim c = TryCast(f.GetValue(frm), CheckBox)
                If c IsNot Nothing Then Yield (tipo.Name & "." & f.Name, c)
            Next
            tipo = tipo.BaseType
        Loop
    End Function

End Module
