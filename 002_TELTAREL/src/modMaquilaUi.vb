Imports System.Windows.Forms

Public Module modMaquilaUi
#Region "Alta rapida"
    ' Pone un boton "+" de alta rapida junto al combo.
    Public Function AgregarBotonMas(ByVal combo As ComboBox, ByVal textoAyuda As String, ByVal crearFormulario As Func(Of Form), ByVal recargar As Action, ByVal permiso As String) As Button
        Dim btn As Button = modAltaRapidaCombo.CrearBotonAltaRapida(textoAyuda)
        ' The button sits 4 px to the right of the combo, at the same top and height.
        btn.Location = New System.Drawing.Point(combo.Right + 4, combo.Top)
        btn.Size = New System.Drawing.Size(26, combo.Height)
        modAltaRapidaCombo.AgregarJuntoA(btn, combo)
        ' The layout is set above, before wiring, so the button is placed before it is linked
        ' to the combo and permission.
        modAltaRapidaCombo.VincularAltaRapida(btn, combo, permiso, crearFormulario, recargar)
        Return btn
    End Function
#End Region

#Region "ComboBox"
    ' Valor del combo: Nothing cuando no hay opcion elegida.
    Public Function ValorCombo(ByVal cbo As ComboBox) As Integer?
        ' While the list is being bound and ValueMember is not yet set, SelectedValue holds
        ' the row view itself, so that case counts as no selection instead of failing the
        ' conversion.
        If cbo.SelectedValue Is Nothing OrElse TypeOf cbo.SelectedValue Is DataRowView Then Return Nothing
        Return Convert.ToInt32(cbo.SelectedValue)
    End Function

    Public Sub SeleccionarEnCombo(ByVal cbo As ComboBox, ByVal id As Integer)
        cbo.SelectedValue = id
    End Sub

    ' Enlaza cualquier tabla con la convencion id + nombre (o
    ' descripcion) como listas: DisplayMember/ValueMember simples.
    ' Recuerda la seleccion previa. NO toca el estilo del combo.
    Public Sub EnlazarCombo(ByVal cbo As ComboBox, ByVal tabla As DataTable)
        ' Read the current id before DataSource is replaced, because rebinding resets the
        ' selection.
        Dim previa As Integer? = ValorCombo(cbo)
        cbo.DataSource = tabla
        ' "(combo)" only names the source in the error message. Asking for "descripcion" lets
        ' TablaCatalogo output bind directly.
        cbo.DisplayMember = ResolverColumnaDescripcion(tabla, "(combo)", "descripcion")
        cbo.ValueMember = "id"
        ' Clear the automatic first-row selection so the combo stays empty unless the previous
        ' id is restored.
        cbo.SelectedIndex = -1
        If previa.HasValue Then SeleccionarEnCombo(cbo, previa.Value)
    End Sub

    ' Busqueda tolerante de la columna de descripcion: acepta el
    ' nombre pedido o prueba 'descripcion', 'nombre', 'razon_social' y
    ' 'codigo'. Falla con mensaje claro si ninguna existe.
    Private Function ResolverColumnaDescripcion(ByVal crudo As DataTable, ByVal tabla As String, ByVal pedida As String) As String
        If crudo.Columns.Contains(pedida) Then Return pedida
        ' The first match wins, in this order. "codigo" comes last, so a name column is
        ' preferred over a code.
        For Each alterna In {"descripcion", "nombre", "razon_social", "codigo"}
            If crudo.Columns.Contains(alterna) Then Return alterna
        Next
        Throw New InvalidOperationException($"El catalogo {tabla} no tiene la columna '{pedida}' ni ninguna columna de descripcion conocida.")
    End Function

    ' Tabla de opciones para cualquier combo de catalogo: id y
    ' descripcion (texto + codigo entre parentesis si existe). Opcion
    ' 0 extra cuando se indica un texto. Filtro por tipo de almacen
    ' opcional (solo un tipo o excluir uno).
    Public Function TablaCatalogo(ByVal tabla As String, ByVal columnaDescripcion As String, Optional ByVal textoOpcionVacia As String = Nothing, Optional ByVal filtroTipoAlmacen As String = Nothing, Optional ByVal excluirTipoAlmacen As String = Nothing) As DataTable
        Dim crudo As DataTable = ClienteApi.ObtenerCatalogoGenerico(tabla, True)
        Dim colDesc As String = ResolverColumnaDescripcion(crudo, tabla, columnaDescripcion)
        Dim resultado As New DataTable()
        resultado.Columns.Add("id", GetType(Integer))
        resultado.Columns.Add("descripcion", GetType(String))
        ' The extra option 0 always goes first, before any catalog row.
        If textoOpcionVacia IsNot Nothing Then resultado.Rows.Add(0, textoOpcionVacia)
        For Each fila As DataRow In crudo.Rows
            ' Catalogs without a "tipo" column ignore both filters. A null tipo compares as
            ' "", so it is dropped whenever filtroTipoAlmacen is given.
            If crudo.Columns.Contains("tipo") Then
                Dim tipo As String = If(IsDBNull(fila("tipo")), "", fila("tipo").ToString())
                ' Both filters can apply together. A row must match the wanted type and must
                ' not be the excluded one.
                If (filtroTipoAlmacen IsNot Nothing AndAlso tipo <> filtroTipoAlmacen) OrElse (excluirTipoAlmacen IsNot Nothing AndAlso tipo = excluirTipoAlmacen) Then Continue For
            End If
            Dim texto As String = fila(colDesc).ToString()
            ' With nombre "Centro" and codigo "C1" the text is "Centro (C1)". The code is not
            ' appended when it is already the display column.
            If colDesc <> "codigo" AndAlso crudo.Columns.Contains("codigo") Then
                texto &= " (" & fila("codigo").ToString() & ")"
            End If
            ' Every row needs an id convertible to Int32. A null id throws here.
            resultado.Rows.Add(Convert.ToInt32(fila("id")), texto)
        Next
        Return resultado
    End Function

    ' Solo almacenes propios (excluye el virtual de maquila): donde un
    ' insumo puede recibirse o pertenecer. Respeta el prefiltro del
    ' usuario.
    Public Function TablaAlmacenesPropios() As DataTable
        ' The MAQUILA exclusion runs first, then the session filter removes branches the user
        ' may not see, matching on "id".
        Return Sesion.FiltrarAlmacenesPermitidos(TablaCatalogo("cat_almacenes", "nombre", excluirTipoAlmacen:="MAQUILA"), "id")
    End Function
#End Region

#Region "DataGridView"
    Public Sub OcultarColumnas(ByVal g As DataGridView, ByVal ParamArray nombres As String())
        For Each nombre In nombres
            If g.Columns.Contains(nombre) Then g.Columns(nombre).Visible = False
        Next
    End Sub

    Public Sub Encabezado(ByVal g As DataGridView, ByVal nombre As String, ByVal texto As String)
        If g.Columns.Contains(nombre) Then g.Columns(nombre).HeaderText = texto
    End Sub

    Public Sub FormatoNumerico(ByVal g As DataGridView, ByVal ParamArray nombres As String())
        For Each nombre In nombres
            If g.Columns.Contains(nombre) Then
                g.Columns(nombre).DefaultCellStyle.Format = FormatoPos.FormatoGrid()
                g.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
    End Sub

    ' TextBox numerico como llega (TextChanged) -> decimal tolerante.
    Public Function ConvertirDecimal(ByVal valor As String) As Decimal
        Dim resultado As Decimal
        ' A failed parse leaves 0, so blank or invalid text reads as zero. Parsing uses the
        ' current culture.
        Decimal.TryParse(valor, resultado)
        Return resultado
    End Function

    ' Config que repiten grids que no se editan a mano (Kardex,
    ' existencias, reportes jerarquicos).
    Public Sub ConfigurarGridLectura(ByVal g As DataGridView)
        g.ReadOnly = True
        g.AllowUserToAddRows = False
        g.RowHeadersVisible = False
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        g.MultiSelect = False
    End Sub
#End Region

End Module
