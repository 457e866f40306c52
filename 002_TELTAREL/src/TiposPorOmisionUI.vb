Public Module TiposPorOmisionUI
    ' Llena un ComboBox con los tipos de movimiento de inventario de una naturaleza
    ' ("entrada" o "salida"). Incluye una primera fila "(el de fabrica)" para que
    ' el usuario pueda volver a usar el tipo predeterminado del catalogo.
    Public Sub Llenar(cbo As ComboBox, naturaleza As String)
        Dim dt As New DataTable()
        dt.Columns.Add("codigo", GetType(String))
        dt.Columns.Add("etiqueta", GetType(String))
        ' Keep the empty-code row first. Codigo returns "" for it, which means the factory type,
        ' and Elegir falls back to index 0.
        dt.Rows.Add("", "(el de fabrica)")
        For Each r As DataRow In ClienteApi.ObtenerTiposMovimientoInventario(naturaleza).Rows
            dt.Rows.Add(Convert.ToString(r("codigo")), r("nombre").ToString())
        Next
        cbo.DropDownStyle = ComboBoxStyle.DropDownList
        cbo.DisplayMember = "etiqueta"
        cbo.ValueMember = "codigo"
        cbo.DataSource = dt
    End Sub

    ' Selecciona el tipo cuyo codigo se indica; si no lo encuentra usa la primera fila.
    Public Sub Elegir(cbo As ComboBox, codigo As String)
        ' Nothing becomes "" and selects the factory row. An unknown code leaves no selection, so
        ' index 0 is chosen.
        cbo.SelectedValue = If(codigo, "")
        If cbo.SelectedIndex < 0 AndAlso cbo.Items.Count > 0 Then cbo.SelectedIndex = 0
    End Sub

    ' Codigo del tipo elegido; cadena vacia significa "el tipo de fabrica".
    Public Function Codigo(cbo As ComboBox) As String
        If cbo.SelectedValue Is Nothing Then Return ""
        Return Convert.ToString(cbo.SelectedValue)
    End Function
End Module
