''' <summary>Lista de precios de mano de obra por maquilador en la oficina. Cada renglon fija
''' el precio por kg de cada producto que ese maquilador procesa para nosotros; el trabajador
''' vera ese precio marcado al lado del producto.
''' La presentacion es un identificador libre del producto de maquila: un producto entregado
''' de otra forma (granel, empaquetado 1 kg, en lata...) lleva otra presentacion y por tanto
''' otro precio; una misma presentacion refleja un precio unico.</summary>
Public Class PreciosMaquilaForm
    Inherits Form

    ''' <summary>
    ''' Combo items come from the server; MaquiladorId() reads its value, and 0 means nothing is
    ''' selected.
    ''' </summary>
    Private ReadOnly cboMaquilador As New ComboBox()
    Private ReadOnly txtCodigo As New TextBox()
    Private ReadOnly lblProducto As New Label() With {.ForeColor = Color.DimGray}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblEstado As New Label() With {.ForeColor = Color.DimGray}

    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar lista", .Width = 150, .Height = 34}
    Private ReadOnly btnQuitar As New Button() With {.Text = "Quitar renglon", .Width = 150, .Height = 34}
    Private ReadOnly btnGenerar As New Button() With {.Text = "Generar hoja de recepcion", .Width = 230, .Height = 34}

    Private tabla As DataTable
    ''' <summary>
    ''' While True, grid and combo events come from code, not from the user. Dirty marking and
    ''' reloads triggered by selection are skipped.
    ''' </summary>
    Private cargando As Boolean = False
    Private sucio As Boolean = False

    Public Sub New()
        Text = "Lista de precios de maquila"
        Width = 1300
        Height = 800
        MinimumSize = New Size(1000, 620)
        StartPosition = FormStartPosition.CenterScreen

        Construir()

        ' The combo is filled before the first CargarLista so the initial load already has a
        ' processor to read prices for.
        modMaquilaUi.EnlazarCombo(cboMaquilador, ClienteApi.ObtenerMaquiladoresParaCombo())
        CargarLista()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, AddressOf CargarLista)
    End Sub

    Private Sub Construir()
        Dim grp As New GroupBox() With {.Text = "Maquilador y producto", .Left = 16, .Top = 12,
                                        .Height = 110, .Width = ClientSize.Width - 32,
                                        .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grp)

        cboMaquilador.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grp, "Maquilador", 16, 30, cboMaquilador, 380, 24, 110, Nothing)
        ' Picking another processor rebuilds the table from the server, so unsaved edits on
        ' the current list are dropped without asking.
        AddHandler cboMaquilador.SelectedIndexChanged, Sub() If Not cargando Then CargarLista()

        UiHelpers.AgregarCampo(grp, "Agregar producto", 16, 68, txtCodigo, 200, 24, 110, Nothing)
        ' La lupa envia el resultado por la misma ruta que el lector: agrega el producto al
        ' precio del maquilador.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtCodigo, "Buscar articulo (F9)",
            Function() New BuscarArticuloForm(txtCodigo.Text, Nothing, False, False, False, False),
            Sub(id) AgregarProducto(id), Nothing)
        AddHandler txtCodigo.KeyDown,
            Sub(s, e)
                If e.KeyCode = Keys.Enter Then
                    e.SuppressKeyPress = True
                    AgregarPorCodigo()
                End If
            End Sub

        lblProducto.SetBounds(372, 72, grp.Width - 390, 20)
        lblProducto.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grp.Controls.Add(lblProducto)

        Dim lblAviso As New Label() With {
            .Left = 16, .Top = 130, .Width = ClientSize.Width - 32, .Height = 20,
            .ForeColor = Color.DimGray,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .Text = "Precio por kilo SIN IVA. La presentacion distingue el mismo producto entregado " &
                    "de otra forma (granel, empaquetado 1 kg...); en blanco vale para cualquiera."}
        Controls.Add(lblAviso)

        grid.SetBounds(16, 156, ClientSize.Width - 32, ClientSize.Height - 156 - 70)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        modMaquilaUi.ConfigurarGridLectura(grid)
        grid.ReadOnly = False
        Controls.Add(grid)
        ' Commits each edit as soon as the cell becomes dirty. A checkbox in Activo then
        ' raises CellValueChanged straight away rather than when the cell loses focus, so the
        ' list is marked dirty at once.
        AddHandler grid.CurrentCellDirtyStateChanged, Sub() If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        AddHandler grid.CellValueChanged,
            Sub(s, e)
                If e.RowIndex >= 0 AndAlso Not cargando Then Ensuciar()
            End Sub

        Dim ySub As Integer = ClientSize.Height - 54
        btnGuardar.SetBounds(16, ySub, btnGuardar.Width, btnGuardar.Height)
        btnQuitar.SetBounds(176, ySub, btnQuitar.Width, btnQuitar.Height)
        btnGenerar.SetBounds(336, ySub, btnGenerar.Width, btnGenerar.Height)
        lblEstado.SetBounds(580, ySub + 8, ClientSize.Width - 600, 20)
        For Each bt As Control In {btnGuardar, btnQuitar, btnGenerar, lblEstado}
            bt.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Next
        lblEstado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.AddRange(New Control() {btnGuardar, btnQuitar, btnGenerar, lblEstado})
        AddHandler btnGuardar.Click, Sub() Guardar()
        AddHandler btnQuitar.Click, Sub() Quitar()
        AddHandler btnGenerar.Click, Sub() Generar()

        ' Editing and generating use separate permissions: a user may open the receiving sheet
        ' without being able to change prices.
        Dim puedeEditar As Boolean = Sesion.TienePermiso("maqPrecios")
        btnGuardar.Visible = puedeEditar
        btnQuitar.Visible = puedeEditar
        txtCodigo.Enabled = puedeEditar
        btnGenerar.Visible = Sesion.TienePermiso("maqRecepcion")
    End Sub

    ''' <summary>
    ''' Returns 0 when the combo has no value, and every caller treats 0 as no processor.
    ''' </summary>
    Private Function MaquiladorId() As Integer
        Return modMaquilaUi.ValorCombo(cboMaquilador).GetValueOrDefault()
    End Function

    ''' <summary>
    ''' Rebuilds the table from the server and clears the dirty flag, so any reload discards
    ''' unsaved edits. The table is bound even when no processor is selected, so the columns
    ''' still exist for later adds.
    ''' </summary>
    Private Sub CargarLista()
        cargando = True
        Try
            ' Prices are read before the table is replaced, so a failed call keeps grid and table
            ' in step.
            Dim precios = If(MaquiladorId() > 0, ClienteApi.ListarPreciosMaquila(MaquiladorId(), False), Nothing)
            tabla = New DataTable()
            tabla.Columns.Add("Id", GetType(Integer))
            tabla.Columns.Add("ArticuloId", GetType(Integer))
            tabla.Columns.Add("Codigo", GetType(String))
            tabla.Columns.Add("Producto", GetType(String))
            tabla.Columns.Add("Presentacion", GetType(String))
            tabla.Columns.Add("Precio", GetType(Decimal))
            tabla.Columns.Add("Observaciones", GetType(String))
            tabla.Columns.Add("Activo", GetType(Boolean))
            If precios IsNot Nothing Then
                For Each p In precios
                    tabla.Rows.Add(p.Id, p.ArticuloId, p.Codigo, p.Articulo, p.Presentacion,
                                   p.Precio, p.Observaciones, p.Activo)
                Next
            End If
            grid.DataSource = tabla
            modMaquilaUi.OcultarColumnas(grid, "Id", "ArticuloId")
            modMaquilaUi.Encabezado(grid, "Codigo", "Codigo")
            modMaquilaUi.Encabezado(grid, "Producto", "Producto")
            modMaquilaUi.Encabezado(grid, "Presentacion", "Presentacion")
            modMaquilaUi.Encabezado(grid, "Precio", "Precio por kilo")
            modMaquilaUi.Encabezado(grid, "Observaciones", "Observaciones")
            modMaquilaUi.Encabezado(grid, "Activo", "Activo")
            modMaquilaUi.FormatoNumerico(grid, "Precio")
            Dim editable As Boolean = Sesion.TienePermiso("maqPrecios")
            ' Code and product come from the article record and always stay read-only. Only
            ' the four price fields can be edited, and only with maqPrecios.
            For Each col As DataGridViewColumn In grid.Columns
                col.ReadOnly = Not editable OrElse
                    (col.Name <> "Presentacion" AndAlso col.Name <> "Precio" AndAlso
                     col.Name <> "Observaciones" AndAlso col.Name <> "Activo")
            Next
            If editable Then
                For Each n In New String() {"Presentacion", "Precio", "Observaciones"}
                    grid.Columns(n).DefaultCellStyle.BackColor = Color.FromArgb(255, 251, 224)
                Next
            End If
            sucio = False
            ' MaquiladorId() is 0 here only when the combo has no selectable processor.
            lblEstado.Text = If(MaquiladorId() = 0, "No hay maquiladores dados de alta.", "")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            cargando = False
        End Try
    End Sub

    Private Sub Ensuciar()
        sucio = True
        lblEstado.Text = "Hay cambios sin guardar."
    End Sub

    Private Sub AgregarPorCodigo()
        Dim codigo As String = txtCodigo.Text.Trim()
        If codigo = "" Then Exit Sub
        Dim id = ClienteApi.BuscarArticuloExacto(codigo, False)
        If id.HasValue Then
            AgregarProducto(id.Value)
        Else
            lblProducto.Text = "No hay un articulo con ese codigo exacto. Usa la lupa o F9."
        End If
    End Sub

    Private Sub AgregarProducto(articuloId As Integer)
        ' Without a processor there is no list to add to, so the product is ignored.
        If MaquiladorId() = 0 Then Exit Sub
        Dim art = ClienteApi.ObtenerInfoParaRenglonVenta(articuloId)
        If art Is Nothing Then
            lblProducto.Text = "Articulo no encontrado."
            Exit Sub
        End If
        ' Si el producto ya tiene un renglon sin presentacion, el nuevo se propone como
        ' "Empaquetado 1 kg" para no repetir la misma clave; si no, queda en blanco.
        Dim yaTieneBase As Boolean = tabla.Rows.Cast(Of DataRow)().Any(
            Function(r) Convert.ToInt32(r("ArticuloId")) = articuloId AndAlso
                        r("Presentacion").ToString().Trim() = "")
        ' Suppresses the per-cell change events of the new row. Ensuciar runs once right after
        ' instead.
        cargando = True
        ' Id 0 marks a row that exists only in this grid until the list is saved.
        tabla.Rows.Add(0, articuloId, art.Codigo, art.Descripcion,
                       If(yaTieneBase, "Empaquetado 1 kg", ""), 0D, "", True)
        cargando = False
        Ensuciar()
        txtCodigo.Clear()
        lblProducto.Text = "Agregado: " & art.Descripcion
        ' Lleva el foco al precio del renglon nuevo.
        If grid.Rows.Count > 0 Then
            grid.CurrentCell = grid.Rows(grid.Rows.Count - 1).Cells("Precio")
            grid.Focus()
        End If
    End Sub

    Private Sub Quitar()
        If grid.CurrentRow Is Nothing Then Exit Sub
        ' Closes any open edit so the row read below has its latest values.
        grid.EndEdit()
        Dim r As DataRow = DirectCast(grid.CurrentRow.DataBoundItem, DataRowView).Row
        Try
            Dim id As Integer = Convert.ToInt32(r("Id"))
            ' Saved rows are deleted on the server immediately, not on the next Guardar. If
            ' that call fails, the row stays in the grid. Rows with Id 0 are only removed
            ' locally.
            If id > 0 Then ClienteApi.EliminarPrecioMaquila(id)
            tabla.Rows.Remove(r)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function Guardar() As Boolean
        grid.EndEdit()
        If MaquiladorId() = 0 Then Return False
        ' An empty table is never sent, so the list cannot be saved with no rows from this
        ' screen.
        If tabla.Rows.Count = 0 Then
            MessageBox.Show("No hay renglones que guardar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        ' Un mismo producto no puede repetirse con la misma presentacion (sin distinguir
        ' mayusculas de minusculas).
        Dim vistas As New HashSet(Of String)()
        Dim lista As New List(Of PrecioMaquilaDTO)()
        For Each r As DataRow In tabla.Rows
            Dim presentacion As String = r("Presentacion").ToString().Trim()
            ' The key is the article id plus the trimmed, lower-cased presentation. For
            ' example, article 15 with "Granel " and with "granel" both give "15|granel" and
            ' count as a repeat.
            Dim clave = r("ArticuloId").ToString() & "|" & presentacion.ToLowerInvariant()
            ' The first repeat stops the save. Nothing is sent for any row.
            If Not vistas.Add(clave) Then
                MessageBox.Show("Hay un producto repetido con la misma presentacion: " &
                                r("Producto").ToString(), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            If IsDBNull(r("Precio")) Then
                MessageBox.Show("Falta el precio de: " & r("Producto").ToString(), Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
            lista.Add(New PrecioMaquilaDTO With {
                .ArticuloId = Convert.ToInt32(r("ArticuloId")),
                .Presentacion = presentacion,
                .Precio = Convert.ToDecimal(r("Precio")),
                .Observaciones = r("Observaciones").ToString(),
                .Activo = Convert.ToBoolean(r("Activo"))})
        Next
        Try
            ClienteApi.GuardarPreciosMaquila(MaquiladorId(), lista)
            ' Reloading brings back the server ids, so later removals delete the stored rows,
            ' and it clears the dirty flag.
            CargarLista()
            lblEstado.Text = "Lista guardada (" & lista.Count & " renglones)."
            Return True
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    Private Sub Generar()
        If MaquiladorId() = 0 Then Exit Sub
        ' La hoja de recepcion se apoya en estos precios: si se edito el grid y se tiene
        ' permiso de capturar, se guarda antes para que no quede un precio sin fijar.
        ' Sin el permiso no se toca la lista de precios ni se bloquea al que si genera.
        If sucio AndAlso Sesion.TienePermiso("maqPrecios") AndAlso Not Guardar() Then Exit Sub
        Using f As New RecepcionPorListaForm(MaquiladorId())
            f.ShowDialog(Me)
        End Using
    End Sub

End Class

''' <summary>Formulario de decision tipo pantalla touch: mensaje claro y dos botones grandes
''' (Si / No). Se usa en los puntos muertos donde el sistema debe obligar a elegir en vez de avisar.</summary>
Public Class PreguntaTouchForm
    Inherits Form

    ''' <summary>
    ''' Private: the dialog is only built through Confirmar, Elegir and Avisar.
    ''' </summary>
    Private Sub New(mensaje As String, titulo As String, predeterminarSi As Boolean,
                    Optional soloAceptar As Boolean = False,
                    Optional textoSi As String = "", Optional textoNo As String = "")
        Me.Text = titulo
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False

        ' Alto del area de mensaje segun el largo real para no cortar textos
        ' largos ni dejar la ventana flotando en el centro cuando el mensaje es corto.
        Dim fuenteMsg As New Font("Segoe UI", 13)
        ' The text is measured at the same 560 px width as the label so the wrapping matches,
        ' with 20 px of padding and a 150 px minimum. For example, a message measuring 200 px
        ' gets 220, and one measuring 60 px gets 150.
        Dim altoMsg As Integer = Math.Max(150, TextRenderer.MeasureText(
            mensaje, fuenteMsg, New Size(560, 0), TextFormatFlags.WordBreak).Height + 20)

        Dim lblMsg As New Label() With {
            .Text = mensaje, .Left = 24, .Top = 24, .Width = 560, .Height = altoMsg,
            .Font = fuenteMsg, .TextAlign = ContentAlignment.MiddleCenter, .AutoSize = False}
        Me.Controls.Add(lblMsg)

        Dim yBotones As Integer = lblMsg.Bottom + 12
        ' A lone Accept button at 210 with a width of 190 is centred in the 608 px window. The
        ' yes/no pair at 90 and 330 spans 90 to 520 and is centred the same way.
        Dim btnSi As New Button() With {
            .Text = If(soloAceptar, "Aceptar", "Si"), .Left = If(soloAceptar, 210, 90), .Top = yBotones,
            .Width = 190, .Height = 84, .Font = New Font("Segoe UI", 15, FontStyle.Bold),
            .DialogResult = DialogResult.Yes, .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.FromArgb(215, 245, 215)}
        Dim btnNo As New Button() With {
            .Text = "No", .Left = 330, .Top = yBotones,
            .Width = 190, .Height = 84, .Font = New Font("Segoe UI", 15, FontStyle.Bold),
            .DialogResult = DialogResult.No, .FlatStyle = FlatStyle.Flat,
            .Visible = Not soloAceptar}

        Dim opcionesLargas As Boolean = (textoSi <> "" OrElse textoNo <> "")
        If opcionesLargas Then
            ' Dos opciones de texto largo: los botones se reparten a lo ancho
            ' para que el texto quepa sin cortarse y sigan siendo faciles de tocar.
            btnSi.Text = textoSi : btnNo.Text = textoNo
            ' Two 270 px buttons fill 24 to 294 and 314 to 584, keeping the 24 px margin on
            ' both sides of the 608 px window.
            btnSi.SetBounds(24, yBotones, 270, 84)
            btnNo.SetBounds(314, yBotones, 270, 84)
            btnSi.Font = New Font("Segoe UI", 13, FontStyle.Bold)
            btnNo.Font = btnSi.Font
        End If
        Me.Controls.AddRange(New Control() {btnSi, btnNo})
        ' The 608 width is the 560 px message plus 24 px on each side. The height follows the
        ' buttons, which sit below the measured message.
        Me.ClientSize = New Size(608, btnSi.Bottom + 20)
        ' Enter always chooses the default option.
        Me.AcceptButton = If(predeterminarSi, btnSi, btnNo)
        ' In two-option mode there is no cancel button, so Esc does not pick the second
        ' option. Only closing the window gives a result that Elegir maps to 0.
        If Not opcionesLargas Then Me.CancelButton = btnNo

        ' El foco en la opcion predeterminada para no tener que tocar la pantalla al abrirse.
        AddHandler Me.Shown, Sub() CType(If(predeterminarSi, btnSi, btnNo), Control).Focus()
    End Sub

    Public Shared Function Confirmar(duenio As IWin32Window, mensaje As String, titulo As String,
                                      Optional predeterminarSi As Boolean = True) As Boolean
        Using f As New PreguntaTouchForm(mensaje, titulo, predeterminarSi)
            TemaVisual.AplicarTema(f)
            ' Any result other than Yes, including closing the window, counts as No.
            Return f.ShowDialog(duenio) = DialogResult.Yes
        End Using
    End Function

    ''' <summary>Pregunta a dos bandas: dos opciones de texto largo para que no haya que
    ''' interpretar una negativa ambigua. Devuelve 1 (primer texto), 2 (segundo) o 0 si se
    ''' cerro por la equis, para que el llamador pueda diferenciar cancelar de No.</summary>
    Public Shared Function Elegir(duenio As IWin32Window, mensaje As String, titulo As String,
                                   textoPrimero As String, textoSegundo As String,
                                   Optional predeterminarPrimero As Boolean = True) As Integer
        Using f As New PreguntaTouchForm(mensaje, titulo, predeterminarPrimero,
                textoSi:=textoPrimero, textoNo:=textoSegundo)
            TemaVisual.AplicarTema(f)
            Select Case f.ShowDialog(duenio)
                Case DialogResult.Yes : Return 1
                Case DialogResult.No : Return 2
            End Select
            ' Reached for any result other than Yes or No, such as closing the window.
            Return 0
        End Using
    End Function

    Public Shared Sub Avisar(duenio As IWin32Window, mensaje As String, titulo As String)
        Using f As New PreguntaTouchForm(mensaje, titulo, predeterminarSi:=True, soloAceptar:=True)
            TemaVisual.AplicarTema(f)
            ' The result is ignored: this dialog only informs.
            f.ShowDialog(duenio)
        End Using
    End Sub

End Class
