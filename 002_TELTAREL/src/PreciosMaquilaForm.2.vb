' Edits the price list that one maquilador charges per article. Rows are read through ClienteApi
' into an in-memory DataTable bound to the grid, and any edit marks the form as dirty. Guardar
' checks every row, sends the whole list in one call and then reloads it. Generar saves pending
' edits first, if the user may, and then opens the reception sheet for the same maquilador. The
' cargando flag is raised whenever the form itself changes the combo or the table, so those
' changes neither reload the list nor count as edits.
Imports TELTAREL.ClienteApi

''' <summary>
''' Lista maestra de precios de maquila de un maquilador: los articulos que
''' puede hacerle y el precio pactado.
''' La presentacion distingue el mismo producto entregado de otra forma
''' (granel, empaquetado 1 kg); un renglon con presentacion en blanco
''' vale como predeterminado o fallback si no se distingue.
''' </summary>
Public Class PreciosMaquilaForm

    ' Tabla sin conexion a la BD; lo que no esta guardado solo existe aqui.
    Private tabla As DataTable
    ''' <summary>
    ''' While True, the combo and grid handlers ignore events, because the form is filling the table
    ''' itself; CargarLista and AgregarProducto raise it and lower it again.
    ''' </summary>
    Private cargando As Boolean = False
    ' Si hay cambios sin guardar, generar la hoja de recepcion los guarda
    ' primero para que capture lo mismo que se ve en pantalla.
    Private sucio As Boolean = False

    Public Sub New()
        Me.Text = "Lista de precios de maquila"
        Me.Width = 1300
        Me.Height = 800
        Me.MinimumSize = New Size(1000, 620)
        Me.StartPosition = FormStartPosition.CenterScreen

        Construir()
        modMaquilaUi.EnlazarCombo(cboMaquilador, ObtenerMaquiladoresParaCombo())
        CargarLista()
        TemaVisual.AplicarTema(Me)
        ' CargarLista is the reload action. It rebuilds the table and clears sucio, so a reload
        ' throws away unsaved edits.
        CambiosEnVivo.SoloF5(Me, AddressOf CargarLista)
    End Sub

    Private Sub Construir()
        Dim grupo As New GroupBox With {.Text = "Maquilador y producto", .Left = 16, .Top = 12, .Height = 110, .Width = ClientSize.Width - 32, .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right}
        Controls.Add(grupo)

        cboMaquilador.DropDownStyle = ComboBoxStyle.DropDownList
        AgregarCampo(grupo, "Maquilador", 16, 30, cboMaquilador, 380, 24, 110, Nothing)
        ' Choosing another maquilador reloads at once, with no prompt about unsaved edits.
        AddHandler cboMaquilador.SelectedIndexChanged, Sub() If Not cargando Then CargarLista()

        ' El producto se agrega por codigo de barras, clave interna o nombre,
        ' con la misma lupa que en el resto del sistema.
        AgregarCampo(grupo, "Agregar producto", 16, 68, txtCodigo, 200, 24, 110, Nothing)
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtCodigo,
            "Buscar articulo (F9)",
            Function() New BuscarArticuloForm(txtCodigo.Text, Nothing, False, False, False),
            Sub(id As Integer) AgregarProducto(id),
            Nothing)
        AddHandler txtCodigo.KeyDown, Sub(s, e)
                                          If e.KeyCode = Keys.Enter Then
                                              ' Suppressing the key press keeps Enter from
                                              ' reaching the text box as a keystroke once the
                                              ' search has run.
                                              e.SuppressKeyPress = True
                                              AgregarPorCodigo()
                                          End If
                                      End Sub
        lblProducto.SetBounds(372, 72, grupo.Width - 390, 20)
        lblProducto.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        grupo.Controls.Add(lblProducto)

        Dim aviso As New Label With {
            .Left = 16, .Top = 130, .Width = ClientSize.Width - 32, .Height = 20,
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right,
            .Text = "Precio por kilo SIN IVA. La presentacion distingue el mismo producto entregado de otra forma (granel, empaquetado 1 kg...); en blanco vale para cualquiera."
        }
        Controls.Add(aviso)

        grid.SetBounds(16, 156, ClientSize.Width - 32, ClientSize.Height - 156 - 70)
        grid.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom
        ConfigurarGridLectura(grid)
        grid.ReadOnly = False
        Controls.Add(grid)
        ' Committing as soon as the cell is dirty makes a checkbox click in Activo raise
        ' CellValueChanged straight away, instead of only when the user leaves the cell.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub() If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        AddHandler grid.CellValueChanged, Sub(s, e)
                                              ' RowIndex -1 is the header row, so only real cell
                                              ' edits mark the form dirty.
                                              If e.RowIndex >= 0 AndAlso Not cargando Then Ensuciar()
                                          End Sub

        Dim fila = ClientSize.Height - 54
        btnGuardar.SetBounds(16, fila, btnGuardar.Width, btnGuardar.Height)
        btnQuitar.SetBounds(16 + btnGuardar.Width + 10, fila, btnQuitar.Width, btnQuitar.Height)
        ' Each button starts after the widths of the ones before it, plus a 10 px gap between
        ' buttons.
        btnGenerar.SetBounds(16 + btnGuardar.Width + btnQuitar.Width + 20, fila, btnGenerar.Width, btnGenerar.Height)
        lblEstado.SetBounds(16 + btnGuardar.Width + btnQuitar.Width + btnGenerar.Width + 34, fila + 8, ClientSize.Width - 600, 20)
        For Each b As Control In New Control() {btnGuardar, btnQuitar, btnGenerar, lblEstado}
            b.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        Next
        lblEstado.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
        Controls.AddRange(New Control() {btnGuardar, btnQuitar, btnGenerar, lblEstado})
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnQuitar.Click, Sub() Quitar()
        AddHandler btnGenerar.Click, Sub() Generar()

        ' Editing the list needs "maqPrecios", while opening the reception sheet needs
        ' "maqRecepcion"; a user can hold either one without the other.
        Dim puedeEditar = Sesion.TienePermiso("maqPrecios")
        btnGuardar.Visible = puedeEditar
        btnQuitar.Visible = puedeEditar
        txtCodigo.Enabled = puedeEditar
        btnGenerar.Visible = Sesion.TienePermiso("maqRecepcion")
    End Sub

    Private Function MaquiladorId() As Integer
        ' Returns 0 when the combo has no selection, and every action treats 0 as "no maquilador".
        Return ValorCombo(cboMaquilador).GetValueOrDefault(0)
    End Function

    Private Sub CargarLista()
        cargando = True
        Try
            ' Prices are read before the table is replaced, so a failed call keeps grid and table
            ' in step.
            Dim precios = If(MaquiladorId() > 0, ListarPreciosMaquila(MaquiladorId(), False), Nothing)
            tabla = New DataTable
            tabla.Columns.Add("Id", GetType(Integer))
            tabla.Columns.Add("ArticuloId", GetType(Integer))
            tabla.Columns.Add("Codigo", GetType(String))
            tabla.Columns.Add("Producto", GetType(String))
            tabla.Columns.Add("Presentacion", GetType(String))
            tabla.Columns.Add("Precio", GetType(Decimal))
            tabla.Columns.Add("Observaciones", GetType(String))
            tabla.Columns.Add("Activo", GetType(Boolean))
            ' With no maquilador, the table keeps its columns but has no rows, so the grid still
            ' shows its headers.
            If precios IsNot Nothing Then
                ' Todos los renglones para poder editarlos; si se quiere
                ' desactivar uno, se edita sin ocultarlo del alcance.
                For Each r In precios
                    tabla.Rows.Add(r.Id, r.ArticuloId, r.Codigo, r.Articulo,
                                   r.Presentacion, r.Precio, r.Observaciones, r.Activo)
                Next
            End If

            grid.DataSource = tabla
            OcultarColumnas(grid, "Id", "ArticuloId")
            Encabezado(grid, "Codigo", "Codigo")
            Encabezado(grid, "Producto", "Producto")
            Encabezado(grid, "Presentacion", "Presentacion")
            Encabezado(grid, "Precio", "Precio por kilo")
            Encabezado(grid, "Observaciones", "Observaciones")
            Encabezado(grid, "Activo", "Activo")
            FormatoNumerico(grid, "Precio")

            Dim editable = Sesion.TienePermiso("maqPrecios")
            For Each c As DataGridViewColumn In grid.Columns
                ' OrElse binds looser than AndAlso. Without permission every column is read-only;
                ' with it only Presentacion, Precio, Observaciones and Activo can be edited. For
                ' example, Codigo stays read-only and Precio does not.
                c.ReadOnly = Not editable OrElse c.Name <> "Presentacion" AndAlso
                             c.Name <> "Precio" AndAlso c.Name <> "Observaciones" AndAlso
                             c.Name <> "Activo"
            Next
            If editable Then
                For Each n In New String() {"Presentacion", "Precio", "Observaciones"}
                    ' Only the editable text columns are tinted; Activo can be edited but keeps
                    ' its normal color.
                    grid.Columns(n).DefaultCellStyle.BackColor = Color.FromArgb(255, 251, 224)
                Next
            End If

            ' The table now matches what the server returned, so nothing is pending.
            sucio = False
            lblEstado.Text = If(MaquiladorId() = 0, "No hay maquiladores dados de alta.", "")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Reset even after an error, or later edits would never mark the form dirty.
            cargando = False
        End Try
    End Sub

    Private Sub Ensuciar()
        sucio = True
        lblEstado.Text = "Hay cambios sin guardar."
    End Sub

    Private Sub AgregarPorCodigo()
        Dim clave = txtCodigo.Text.Trim()
        If clave = "" Then Return
        ' Needs an exact match; a partial key gives Nothing and only shows the hint.
        Dim id = BuscarArticuloExacto(clave)
        If id IsNot Nothing Then
            AgregarProducto(id.Value)
        Else
            lblProducto.Text = "No hay un articulo con ese codigo exacto. Usa la lupa o F9."
        End If
    End Sub

    Private Sub AgregarProducto(articuloId As Integer)
        ' Without a maquilador the product is dropped silently.
        If MaquiladorId() = 0 Then Return
        Dim info = ObtenerInfoParaRenglonVenta(articuloId)
        If info Is Nothing Then
            lblProducto.Text = "Articulo no encontrado."
            Return
        End If
        ' Looks for a row of the same article with a blank presentation. If there is one, the new
        ' row gets "Empaquetado 1 kg" so the two don't collide. For example, article 57 already
        ' listed blank gets a second row "57|empaquetado 1 kg". A third add repeats that
        ' presentation, and Guardar rejects it.
        Dim existeBase = tabla.Cast(Of DataRow)().Any(Function(r) CType(r("ArticuloId"), Integer) = articuloId AndAlso r("Presentacion").ToString.Trim = "")
        cargando = True
        ' Id 0 marks a row not yet on the server. The price starts at 0, so it must be typed.
        tabla.Rows.Add(0, articuloId, info.Codigo, info.Descripcion, If(existeBase, "Empaquetado 1 kg", ""), 0D, "", True)
        cargando = False
        Ensuciar()
        txtCodigo.Clear()
        lblProducto.Text = "Agregado: " & info.Descripcion
        If grid.Rows.Count > 0 Then
            ' Puts the cursor in the Precio cell of the last row, so the price can be typed next.
            grid.CurrentCell = grid.Rows(grid.Rows.Count - 1).Cells("Precio")
            grid.Focus()
        End If
    End Sub

    Private Sub Quitar()
        Dim fila = grid.CurrentRow
        If fila Is Nothing Then Return
        ' Commits any pending cell edit before the row is read.
        grid.EndEdit()
        Dim r = CType(fila.DataBoundItem, DataRowView).Row
        Try
            Dim id = CInt(r("Id"))
            ' A saved row is deleted on the server right away, not on Guardar; a new row (Id 0)
            ' only leaves the table. If the server call throws, the row stays in the grid.
            If id > 0 Then EliminarPrecioMaquila(id)
            tabla.Rows.Remove(r)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function Guardar() As Boolean
        grid.EndEdit()
        If MaquiladorId() = 0 Then Return False
        If tabla.Rows.Count = 0 Then
            MessageBox.Show("No hay renglones que guardar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        ' The duplicate key is ArticuloId plus the trimmed, lower-case presentation. So "Granel "
        ' and "granel" on article 57 both give "57|granel" and clash, and a blank presentation
        ' gives "57|".
        Dim vistos As New HashSet(Of String)
        Dim renglones As New List(Of PrecioMaquilaDTO)
        For Each r As DataRow In tabla.Rows
            Dim pres = r("Presentacion").ToString.Trim
            Dim clave = r("ArticuloId").ToString & "|" & pres.ToLowerInvariant
            If Not vistos.Add(clave) Then
                MessageBox.Show("Hay un producto repetido con la misma presentacion: " & r("Producto").ToString,
                                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            ' A price cell the user cleared holds DBNull; zero still counts as a price.
            If IsDBNull(r("Precio")) Then
                MessageBox.Show("Falta el precio de: " & r("Producto").ToString,
                                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            ' Inactive rows are sent too, so the server gets the full list.
            renglones.Add(New PrecioMaquilaDTO With {
                .ArticuloId = CInt(r("ArticuloId")),
                .Presentacion = pres,
                .Precio = CDec(r("Precio")),
                .Observaciones = r("Observaciones").ToString,
                .Activo = CBool(r("Activo"))
            })
        Next
        Try
            ' The whole list goes in one call. The reload that follows brings back the server Ids,
            ' and it also clears the status, so the count message has to be set afterwards.
            GuardarPreciosMaquila(MaquiladorId(), renglones)
            CargarLista()
            lblEstado.Text = "Lista guardada (" & renglones.Count & " renglones)."
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Returning False tells Generar not to open the sheet.
            Return False
        End Try
    End Function

    Private Sub Generar()
        If MaquiladorId() = 0 Then Return
        ' Si se esta editando, se guarda antes de generar la hoja, siempre
        ' que se tenga permiso de lista de precios para guardar.
        If sucio AndAlso Sesion.TienePermiso("maqPrecios") AndAlso Not Guardar() Then Return
        ' The sheet is shown modally and disposed when it closes.
        Using f As New RecepcionPorListaForm(MaquiladorId())
            f.ShowDialog(Me)
        End Using
    End Sub
End Class
