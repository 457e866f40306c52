Public NotInheritable Class FiltroSucursal

    Private Shared _visibles As List(Of KeyValuePair(Of Integer, String))

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sucursales que este usuario puede ver (segun sus accesos).
    ''' Sirve para saber si tiene sentido mostrar el filtro de sucursal o cuantas hay.
    ''' </summary>
    Public Shared Function Visibles() As List(Of KeyValuePair(Of Integer, String))
        ' The first successful result is kept for the rest of the process, so later access changes
        ' are not seen. A failed load is not kept and is tried again on the next call.
        If _visibles IsNot Nothing Then Return _visibles
        Dim lista As New List(Of KeyValuePair(Of Integer, String))
        Try
            Dim dt = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            For Each r As DataRow In dt.Rows
                If Sesion.PuedeVerSucursal(r("id")) Then
                    lista.Add(New KeyValuePair(Of Integer, String)(Convert.ToInt32(r("id")), Convert.ToString(r("nombre"))))
                End If
            Next
        Catch
            Return lista
        End Try
        _visibles = lista
        Return _visibles
    End Function

    ''' <summary>Si al usuario le sirve el filtro (tiene >= 2 sucursales visibles).</summary>
    Public Shared Function Aplica() As Boolean
        ' With one visible branch or none there is nothing to choose, so the filter is hidden.
        Return Visibles().Count > 1
    End Function

    ''' <summary>Llena un combo de sucursal con "todas mis sucursales" + las que ve.</summary>
    Public Shared Function Llenar(cbo As ComboBox) As Boolean
        cbo.DropDownStyle = ComboBoxStyle.DropDownList
        If Not Aplica() Then
            cbo.Visible = False
            Return False
        End If
        Dim lista As New List(Of KeyValuePair(Of Integer, String))()
        ' Key 0 stands for "all my branches", and IdDe turns it into Nothing.
        lista.Add(New KeyValuePair(Of Integer, String)(0, "Todas mis sucursales"))
        lista.AddRange(Visibles())
        cbo.DisplayMember = "Value"
        cbo.ValueMember = "Key"
        cbo.DataSource = lista
        Return True
    End Function

    ''' <summary>Id de la sucursal elegida en el combo; Nothing si es "todas" o no aplica.</summary>
    Public Shared Function IdDe(cbo As ComboBox) As Integer?
        If cbo Is Nothing OrElse cbo.DataSource Is Nothing OrElse cbo.SelectedValue Is Nothing Then Return Nothing
        ' Any value that is not an Integer counts as no choice.
        If Not TypeOf cbo.SelectedValue Is Integer Then Return Nothing
        Dim id As Integer = CInt(cbo.SelectedValue)
        If id <= 0 Then Return Nothing
        Return id
    End Function

    ' --- CAJAS: se derivan de la sucursal elegida (caja por sucursal) ---

    ''' <summary>
    ''' Cajas de la sucursal elegida (o, si es "todas", de todas las visibles).
    ''' Como cada caja pertenece a una sucursal, el combo de caja se jala de la sucursal.
    ''' </summary>
    Public Shared Function Cajas(sucursalId As Integer?) As List(Of KeyValuePair(Of Integer, String))
        ' The "(todas)" entry with key 0 is always first, even when loading the registers fails.
        Dim lista As New List(Of KeyValuePair(Of Integer, String)) From {
            New KeyValuePair(Of Integer, String)(0, "(todas)")
        }
        Try
            Dim sucs As New List(Of Integer)
            ' An explicit branch wins. Otherwise every visible branch is used when the filter
            ' applies, and the session's main branch when it does not.
            If sucursalId.HasValue Then
                sucs.Add(sucursalId.Value)
            ElseIf Aplica() Then
                sucs.AddRange(Visibles().Select(Function(k) k.Key))
            Else
                sucs.Add(Sesion.SucursalPrincipalID)
            End If
            For Each s In sucs
                For Each c In ClienteApi.ObtenerCajasSucursal(s)
                    lista.Add(New KeyValuePair(Of Integer, String)(c.Id, c.Codigo & " - " & c.Descripcion))
                Next
            Next
        Catch
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Expresion SQL que ajusta el filtro de caja a las cajas de la sucursal elegida.
    ''' </summary>
    Public Shared Function FiltroPorCodigoCaja(sucursalId As Integer?, columna As String) As String
        ' With no branch chosen, the empty string adds no restriction.
        If Not sucursalId.HasValue Then Return ""
        Dim codigos As New List(Of String)()
        Try
            For Each c In ClienteApi.ObtenerCajasSucursal(sucursalId.Value)
                ' Single quotes are doubled for the SQL literal, so O'X becomes 'O''X'.
                codigos.Add("'" & Convert.ToString(c.Codigo).Replace("'", "''") & "'")
            Next
        Catch
            ' If loading fails, no register codes are used, so only rows without a register pass.
            codigos.Clear()
        End Try
        ' Rows whose register is null or empty always pass. With codes A1 and B2 the result is
        ' (ISNULL(col, '') = '' OR col IN ('A1','B2')). The column name goes in as given.
        Dim cond = "ISNULL(" & columna & ", '') = ''"
        If codigos.Count = 0 Then Return cond
        Return "(" & cond & " OR " & columna & " IN (" & String.Join(",", codigos) & "))"
    End Function

    ''' <summary>Llena el combo de caja segun la sucursal elegida en cboSucursal.</summary>
    Public Shared Sub CargarCajas(cboCaja As ComboBox, cboSucursal As ComboBox)
        cboCaja.DisplayMember = "Value"
        cboCaja.ValueMember = "Key"
        ' Call this again whenever the branch combo changes, and only after that combo has been
        ' filled.
        cboCaja.DataSource = Cajas(IdDe(cboSucursal))
    End Sub

End Class
