''' <summary>
''' Combo de tipos de movimiento de inventario para los formularios del
''' sistema (etiqueta amigable, valor = codigo). La primera opcion es
''' "el de fabrica", que representa la cadena vacia.
''' </summary>
Public Module TiposPorOmisionUI
    ''' <summary>
    ''' Llena un ComboBox con los tipos de movimiento de la naturaleza
    ''' indicada, con la opcion "el de fabrica" al inicio (valor = cadena vacia).
    ''' </summary>
    Public Sub Llenar(ByVal cbo As ComboBox, ByVal naturaleza As String)
        Dim tabla As New DataTable()
        tabla.Columns.Add("codigo", GetType(String))
        tabla.Columns.Add("etiqueta", GetType(String))
        ' The empty code goes first, so index 0 is the fallback Elegir uses.
        tabla.Rows.Add("", "(el de fabrica)")
        For Each fila As DataRow In ClienteApi.ObtenerTiposMovimientoInventario(naturaleza).Rows
            tabla.Rows.Add(Convert.ToString(fila("codigo")), fila("nombre").ToString())
        Next
        ' No free text can be typed, so any selection comes from the table.
        cbo.DropDownStyle = ComboBoxStyle.DropDownList
        cbo.DisplayMember = "etiqueta"
        cbo.ValueMember = "codigo"
        ' Set after DisplayMember and ValueMember, so the binding shows etiqueta and yields
        ' codigo.
        cbo.DataSource = tabla
    End Sub

    ''' <summary>
    ''' Selecciona el codigo dado en el ComboBox de tipos de movimiento.
    ''' Si ese codigo no esta en la lista, deja seleccionado el de fabrica.
    ''' </summary>
    Public Sub Elegir(ByVal cbo As ComboBox, ByVal codigo As String)
        ' Nothing is treated as the empty code, which selects the default row.
        cbo.SelectedValue = If(codigo, "")
        If cbo.SelectedIndex < 0 AndAlso cbo.Items.Count > 0 Then cbo.SelectedIndex = 0
    End Sub

    ''' <summary>Codigo del tipo elegido en el ComboBox (cadena vacia = el de fabrica).</summary>
    Public Function Codigo(ByVal cbo As ComboBox) As String
        ' No selection returns the same empty string as the default option.
        Return If(cbo.SelectedValue Is Nothing, "", Convert.ToString(cbo.SelectedValue))
    End Function
End Module
