''' <summary>
''' Applies per-user default states to a form's check boxes, found by reflection and keyed
''' "DeclaringType.Field". The defaults table comes from ClienteApi on first need and stays cached
''' until Invalidar. Aplicar records each box's designer state once and then applies the table.
''' Restablecer puts chosen boxes back to the table value, or else to that recorded state.
''' </summary>
Public Module CasillasIniciales
    ''' <summary>
    ''' Cached defaults; Nothing means not loaded yet, and Invalidar resets it so the next lookup
    ''' reloads.
    ''' </summary>
    Private valores As Dictionary(Of String, Boolean)
    Private ReadOnly deFabrica As New Runtime.CompilerServices.ConditionalWeakTable(Of CheckBox, Object)

    Public Sub Invalidar()
        valores = Nothing
    End Sub

    Private Function Decididas() As Dictionary(Of String, Boolean)
        If valores IsNot Nothing Then Return valores
        ' With no user (ID 0), or when the API call throws, an empty table is returned but not
        ' cached, so a later call tries again.
        If UsuarioActualID = 0 Then Return New Dictionary(Of String, Boolean)
        Try
            valores = ClienteApi.ObtenerValoresCasillasIniciales()
        Catch
            Return New Dictionary(Of String, Boolean)
        End Try
        If valores Is Nothing Then valores = New Dictionary(Of String, Boolean)
        Return valores
    End Function

    Private Iterator Function Casillas(frm As Form) As IEnumerable(Of (Clave As String, Casilla As CheckBox))
        Dim tipo As Type = frm.GetType()
        ' Walks from the concrete form type up to, but not including, Form; DeclaredOnly visits
        ' each field once, at the class that declares it.
        Do While tipo IsNot Nothing AndAlso tipo IsNot GetType(Form)
            For Each campo In tipo.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or
                                             Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
                If Not GetType(CheckBox).IsAssignableFrom(campo.FieldType) Then Continue For
                Dim casilla = TryCast(campo.GetValue(frm), CheckBox)
                If casilla Is Nothing Then Continue For
                ' A field chkX declared in FrmBase gives the key "FrmBase.chkX" even when frm is a
                ' subclass of FrmBase.
                Yield (tipo.Name & "." & campo.Name, casilla)
            Next
            tipo = tipo.BaseType
        Loop
    End Function

    Public Sub Aplicar(frm As Form)
        If frm Is Nothing Then Return
        Dim tabla As Dictionary(Of String, Boolean) = Nothing
        For Each par In Casillas(frm)
            Dim original As Object = Nothing
            ' The designer state is stored only the first time, so later Aplicar calls do not
            ' record the user's defaults as the original.
            If Not deFabrica.TryGetValue(par.Casilla, original) Then deFabrica.Add(par.Casilla, par.Casilla.Checked)
            ' The table is loaded only when the form has at least one check box.
            If tabla Is Nothing Then tabla = Decididas()
            Dim marcada As Boolean
            ' Checked is assigned only when it differs, so boxes that already match raise no
            ' CheckedChanged.
            If tabla.TryGetValue(par.Clave, marcada) AndAlso par.Casilla.Checked <> marcada Then par.Casilla.Checked = marcada
        Next
    End Sub

    Public Sub Restablecer(frm As Form, ParamArray cuales As CheckBox())
        If frm Is Nothing OrElse cuales Is Nothing OrElse cuales.Length = 0 Then Return
        Dim tabla As Dictionary(Of String, Boolean) = Decididas()
        For Each par In Casillas(frm)
            ' Only the check boxes passed in are reset; the form's others are left alone.
            If Array.IndexOf(cuales, par.Casilla) < 0 Then Continue For
            Dim marcada As Boolean
            If tabla.TryGetValue(par.Clave, marcada) Then
                par.Casilla.Checked = marcada
            Else
                Dim original As Object = Nothing
                ' A recorded state exists only if Aplicar ran on this box before; without one the
                ' box is left as it is.
                If deFabrica.TryGetValue(par.Casilla, original) Then par.Casilla.Checked = CBool(original)
            End If
        Next
    End Sub
End Module
