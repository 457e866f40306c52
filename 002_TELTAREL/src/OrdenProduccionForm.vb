''' <summary>
''' Windows form that builds a production order for a manufactured article. The user picks the
''' article, a quantity and the raw-material and finished-goods warehouses, and can query material
''' requirements through ClienteApi.ExplotarMateriales before creating the order. The header fields
''' feed ValidarEncabezado, which both VerRequerimientos and CrearOrdenClick call first. The
''' shortage grid's DataTable is the state shared between the requirements query and the two
''' purchase buttons, which turn those rows into purchase lines. LimpiarTodo resets all of it, so
''' the form returns to an empty header, a blank grid and disabled purchase buttons.
''' </summary>
Public Class OrdenProduccionForm
    Inherits Form

    Private ReadOnly txtArticulo As New TextBox()
    ''' <summary>
    ''' Id of the chosen manufactured article, set only by AplicarArticulo; 0 means none is chosen,
    ''' which ValidarEncabezado rejects.
    ''' </summary>
    Private articuloId As Integer
    Private ReadOnly txtCantidadPlaneada As New TextBox()
    Private ReadOnly cboAlmacenMateriaPrima As New ComboBox()
    Private ReadOnly cboAlmacenProductoTerminado As New ComboBox()
    Private ReadOnly txtObservaciones As New TextBox()

    ''' <summary>
    ''' Both purchase buttons stay disabled until VerRequerimientos finds at least one shortage.
    ''' </summary>
    Private ReadOnly btnPedirProveedor As New Button() With {.Text = "Pedir a proveedor", .Width = 180, .Height = 30, .Enabled = False}
    Private ReadOnly btnComprarDirecto As New Button() With {.Text = "Comprar directo", .Width = 180, .Height = 30, .Enabled = False}
    Private ReadOnly lblResumen As New Label() With {.Width = 900, .Height = 24}
    Private ReadOnly gridFaltantes As New DataGridView()

    Public Sub New()
        Me.Text = "Orden de produccion"
        Me.Width = 980
        Me.Height = 680

        ' Order matters: the controls must be added before the warehouse combos are bound, and
        ' LimpiarTodo runs last so the first warehouse that data binding auto-selects is cleared
        ' again.
        Construir()
        CargarAlmacenes()
        LimpiarTodo()

        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    Private Sub Construir()
        AgregarCampo(Me, "Producto a fabricar", 20, 20, txtArticulo, 380, 24, 170)
        txtArticulo.ReadOnly = True
        AgregarBotonBusqueda(Me, txtArticulo, "Buscar articulo fabricado (F9)",
            Function()
                Return New BuscarArticuloForm()
            End Function,
            AddressOf AplicarArticulo)

        AgregarCampo(Me, "Cantidad a producir", 20, 58, txtCantidadPlaneada, 120, 24, 170)
        txtCantidadPlaneada.TextAlign = HorizontalAlignment.Right

        AgregarCampo(Me, "Almacen materia prima", 20, 96, cboAlmacenMateriaPrima, 300, 24, 170)
        cboAlmacenMateriaPrima.DropDownStyle = ComboBoxStyle.DropDownList
        AgregarBotonAltaRapida(cboAlmacenMateriaPrima,
            Function()
                Return New AlmacenesForm()
            End Function,
            "Agregar almacen nuevo", AddressOf CargarAlmacenes, "posAlmacenes")

        AgregarCampo(Me, "Almacen producto terminado", 20, 134, cboAlmacenProductoTerminado, 300, 24, 170)
        cboAlmacenProductoTerminado.DropDownStyle = ComboBoxStyle.DropDownList
        AgregarBotonAltaRapida(cboAlmacenProductoTerminado,
            Function()
                Return New AlmacenesForm()
            End Function,
            "Agregar almacen nuevo", AddressOf CargarAlmacenes, "posAlmacenes")

        AgregarCampo(Me, "Observaciones", 20, 172, txtObservaciones, 700, 24, 170)

        Dim btnVer As New Button() With {.Text = "Ver requerimientos", .Left = 20, .Top = 210, .Width = 180, .Height = 30}
        AddHandler btnVer.Click, AddressOf VerRequerimientos
        Me.Controls.Add(btnVer)

        btnPedirProveedor.Left = 210 : btnPedirProveedor.Top = 210
        ' Both buttons share AbrirCompraPorFaltantes and differ only in the document-type code
        ' handed to CompraForm.
        AddHandler btnPedirProveedor.Click, Sub() AbrirCompraPorFaltantes("CN0101")
        Me.Controls.Add(btnPedirProveedor)

        btnComprarDirecto.Left = 400 : btnComprarDirecto.Top = 210
        AddHandler btnComprarDirecto.Click, Sub() AbrirCompraPorFaltantes("CE0104")
        Me.Controls.Add(btnComprarDirecto)

        Me.Controls.Add(New Label() With {.Text = "Requerimientos de materiales", .Left = 20, .Top = 248, .Width = 400, .Font = New Font(Me.Font.FontFamily, 10, FontStyle.Bold)})

        gridFaltantes.SetBounds(20, 280, 920, 220)
        gridFaltantes.ReadOnly = True
        gridFaltantes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridFaltantes.AllowUserToAddRows = False
        gridFaltantes.RowHeadersVisible = False
        gridFaltantes.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Me.Controls.Add(gridFaltantes)
        InicializarGridFaltantes()

        lblResumen.Left = 20 : lblResumen.Top = 510
        Me.Controls.Add(lblResumen)

        Dim btnCrear As New Button() With {.Text = "Crear orden de produccion", .Left = 20, .Top = 545, .Width = 220, .Height = 34}
        Dim btnNuevo As New Button() With {.Text = "Nuevo", .Left = 250, .Top = 545, .Width = 110, .Height = 34}
        Me.Controls.AddRange(New Control() {btnCrear, btnNuevo})
        AddHandler btnCrear.Click, AddressOf CrearOrdenClick
        AddHandler btnNuevo.Click, Sub() LimpiarTodo()
    End Sub

    ''' <summary>
    ''' Places a 26-pixel-wide button 4 pixels to the right of the combo, at its height, and hands
    ''' the combo, the permission key, the form factory and the reload action to modAltaRapidaCombo.
    ''' </summary>
    Private Sub AgregarBotonAltaRapida(combo As ComboBox, crearFormulario As Func(Of Form), textoAyuda As String, recargar As Action, permiso As String)
        Dim btn = modAltaRapidaCombo.CrearBotonAltaRapida(textoAyuda)
        btn.Location = New Point(combo.Right + 4, combo.Top)
        btn.Size = New Size(26, combo.Height)
        Me.Controls.Add(btn)
        modAltaRapidaCombo.VincularAltaRapida(btn, combo, permiso, crearFormulario, recargar)
    End Sub

    ''' <summary>
    ''' Binding a brand-new empty table is also how the grid gets cleared, so this runs on every
    ''' refresh and reset. The hidden InsumoArticuloId column carries the article id that
    ''' AbrirCompraPorFaltantes reads back.
    ''' </summary>
    Private Sub InicializarGridFaltantes()
        Dim tabla As New DataTable()
        tabla.Columns.Add("InsumoArticuloId", GetType(Integer))
        tabla.Columns.Add("Insumo", GetType(String))
        tabla.Columns.Add("Requerida", GetType(Decimal))
        tabla.Columns.Add("Disponible", GetType(Decimal))
        tabla.Columns.Add("Faltante", GetType(Decimal))
        gridFaltantes.DataSource = tabla

        If gridFaltantes.Columns.Contains("InsumoArticuloId") Then gridFaltantes.Columns("InsumoArticuloId").Visible = False
        ConfigurarColumna(gridFaltantes, "Insumo", "Insumo", 400)
        ConfigurarColumna(gridFaltantes, "Requerida", "Requerida", 140)
        ConfigurarColumna(gridFaltantes, "Disponible", "Disponible", 140)
        ConfigurarColumna(gridFaltantes, "Faltante", "Faltante", 140)
    End Sub

    Private Sub ConfigurarColumna(g As DataGridView, nombre As String, encabezado As String, ancho As Integer)
        If g.Columns.Contains(nombre) Then
            g.Columns(nombre).HeaderText = encabezado
            g.Columns(nombre).Width = ancho
        End If
    End Sub

    Private Sub AplicarArticulo(id As Integer)
        ' A non-positive id is ignored and the current selection is left unchanged.
        If id <= 0 Then Return
        Try
            ' The id is accepted only if it appears in the list of articles for the "FABRICACION"
            ' filter; otherwise the previous selection stays and the user is told to mark the
            ' article as manufactured.
            For Each row As DataRow In ClienteApi.ObtenerArticulosParaCombo("FABRICACION").Rows
                If Convert.ToInt32(row("id")) = id Then
                    articuloId = id
                    txtArticulo.Text = row("descripcion").ToString()
                    Return
                End If
            Next
            MessageBox.Show("Ese articulo aun no esta marcado como fabricado." & vbCrLf &
                            "Marcalo y capturale su receta en Produccion > Recetas.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el articulo: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarAlmacenes()
        ' Both combos reload from the same catalog and the same session filter, so a warehouse
        ' added through either quick-add button appears in both.
        CargarCombo(cboAlmacenMateriaPrima, Function() ConstruirTablaAlmacenes(), Function(t) Sesion.FiltrarAlmacenesPermitidos(t, "id"))
        CargarCombo(cboAlmacenProductoTerminado, Function() ConstruirTablaAlmacenes(), Function(t) Sesion.FiltrarAlmacenesPermitidos(t, "id"))
    End Sub

    Private Function ConstruirTablaAlmacenes() As DataTable
        Dim origen = ClienteApi.ObtenerCatalogoGenerico("cat_almacenes", True)
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("descripcion", GetType(String))

        For Each row As DataRow In origen.Rows
            ' Each display text joins name and code, so name "Central" with code "A1" shows as
            ' "Central (A1)".
            tabla.Rows.Add(Convert.ToInt32(row("id")), row("nombre").ToString() & " (" & row("codigo").ToString() & ")")
        Next

        Return tabla
    End Function

    Private Sub CargarCombo(cbo As ComboBox, obtenerTabla As Func(Of DataTable), Optional filtro As Func(Of DataTable, DataTable) = Nothing)
        ' Remembers the current choice so a reload can restore it. A DataRowView here means no
        ' value member was bound yet, which counts as no selection.
        Dim seleccionado As Object = If(cbo.SelectedValue Is Nothing OrElse TypeOf cbo.SelectedValue Is DataRowView, Nothing, cbo.SelectedValue)
        Dim tabla As DataTable = obtenerTabla.Invoke()
        If filtro IsNot Nothing Then
            tabla = filtro.Invoke(tabla)
        End If

        cbo.DataSource = tabla
        cbo.DisplayMember = "descripcion"
        cbo.ValueMember = "id"

        ' The selection is restored by id rather than by position, so it survives reordering of
        ' the reloaded rows.
        If seleccionado IsNot Nothing Then cbo.SelectedValue = seleccionado
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure with one warning. A quantity that does not
    ''' parse converts to 0, so it fails the "greater than zero" rule.
    ''' </summary>
    Private Function ValidarEncabezado() As Boolean
        If articuloId <= 0 Then
            MessageBox.Show("Selecciona el producto a fabricar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If ConvertirDecimal(txtCantidadPlaneada.Text) <= 0 Then
            MessageBox.Show("La cantidad a producir debe ser mayor a cero.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If cboAlmacenMateriaPrima.SelectedValue Is Nothing OrElse TypeOf cboAlmacenMateriaPrima.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona el almacen de materia prima.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If cboAlmacenProductoTerminado.SelectedValue Is Nothing OrElse TypeOf cboAlmacenProductoTerminado.SelectedValue Is DataRowView Then
            MessageBox.Show("Selecciona el almacen de producto terminado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    Private Sub VerRequerimientos(sender As Object, e As EventArgs)
        If Not ValidarEncabezado() Then Return

        Try
            ' Requirements are computed only against the raw-material warehouse; the
            ' finished-goods warehouse plays no part here.
            Dim faltantes = ClienteApi.ExplotarMateriales(articuloId, ConvertirDecimal(txtCantidadPlaneada.Text), CInt(cboAlmacenMateriaPrima.SelectedValue))
            LlenarGridFaltantes(faltantes)

            ' Any single insumo short by more than zero is enough to enable both purchase paths.
            Dim hayFaltante As Boolean = faltantes.Any(Function(f) f.CantidadFaltante > 0D)
            btnPedirProveedor.Enabled = hayFaltante
            btnComprarDirecto.Enabled = hayFaltante

            ' The grid and this summary reflect the header values at the time of this query. They
            ' are refreshed only by running the query again or by LimpiarTodo.
            lblResumen.Text = If(hayFaltante,
                "Hay insumos con faltante (resaltados) -- resuelvelos antes de Terminar la orden.",
                "No hay faltantes: todos los insumos tienen existencia suficiente.")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub LlenarGridFaltantes(faltantes As List(Of FaltanteDTO))
        ' Rebinds a fresh empty table before filling it, so rows from the previous query never
        ' accumulate.
        InicializarGridFaltantes()
        Dim tabla = TryCast(gridFaltantes.DataSource, DataTable)

        For Each f In faltantes
            ' The visible text is code and description, for example "A10 - Harina". The article id
            ' goes to the hidden column.
            tabla.Rows.Add(f.InsumoArticuloId, f.CodigoInsumo & " - " & f.DescripcionInsumo,
                           f.CantidadRequerida, f.CantidadDisponible, f.CantidadFaltante)
        Next

        ' Colouring runs after the rows are added so every bound grid row exists. Rows with a
        ' positive shortage get a light red background.
        For Each row As DataGridViewRow In gridFaltantes.Rows
            If Convert.ToDecimal(row.Cells("Faltante").Value) > 0D Then
                row.DefaultCellStyle.BackColor = Color.FromArgb(254, 226, 226)
            End If
        Next
    End Sub

    Private Sub AbrirCompraPorFaltantes(tipoDocumentoCodigo As String)
        Dim tabla = TryCast(gridFaltantes.DataSource, DataTable)
        ' Builds one purchase line per grid row with a positive shortage. Rows that are fully
        ' covered are skipped.
        If tabla Is Nothing Then Return

        Dim lineas As New List(Of LineaCompraDTO)()
        For Each row As DataRow In tabla.Rows
            Dim faltante = Convert.ToDecimal(row("Faltante"))
            If faltante > 0D Then
                Dim insumoId = CInt(row("InsumoArticuloId"))
                ' Calls the API once for each short insumo and uses the net part of the suggested
                ' cost as the unit cost.
                Dim costo As Decimal = ClienteApi.ObtenerCostoSugeridoCompra(insumoId).Neto
                lineas.Add(New LineaCompraDTO() With {
                    .ArticuloId = insumoId,
                    .Cantidad = faltante,
                    .CostoUnitario = costo
                })
            End If
        Next

        If lineas.Count = 0 Then
            MessageBox.Show("No hay faltantes para generar una compra.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The purchase form opens modally with the prepared lines and the chosen document type,
        ' and is disposed when it closes.
        Using frm As New CompraForm(lineas, tipoDocumentoCodigo)
            frm.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Creating the order does not require a prior requirements query. Only ValidarEncabezado must
    ''' pass.
    ''' </summary>
    Private Sub CrearOrdenClick(sender As Object, e As EventArgs)
        If Not ValidarEncabezado() Then Return

        Try
            ' Sends the session's main branch and current user along with the header fields. The
            ' remarks are trimmed of surrounding spaces.
            Dim ordenId As Integer = ClienteApi.CrearOrden(articuloId, ConvertirDecimal(txtCantidadPlaneada.Text),
                                                           Sesion.SucursalPrincipalID,
                                                           CInt(cboAlmacenMateriaPrima.SelectedValue),
                                                           CInt(cboAlmacenProductoTerminado.SelectedValue),
                                                           Sesion.UsuarioActualID,
                                                           txtObservaciones.Text.Trim())
            MessageBox.Show("Orden de produccion creada (#" & ordenId & "). Para consumir materiales y registrar el producto terminado, termina la orden desde Produccion -> Consulta de ordenes de produccion.",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The form resets only on success. When an exception occurs, the inputs stay so the
            ' user can retry.
            LimpiarTodo()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub LimpiarTodo()
        articuloId = 0
        txtArticulo.Clear()
        ' Quantity defaults to 1 rather than blank, so a fresh form already passes the quantity
        ' check.
        txtCantidadPlaneada.Text = "1"
        ' Setting the index to -1 leaves no warehouse chosen, which forces an explicit pick before
        ' validation passes.
        cboAlmacenMateriaPrima.SelectedIndex = -1
        cboAlmacenProductoTerminado.SelectedIndex = -1
        txtObservaciones.Clear()
        InicializarGridFaltantes()
        btnPedirProveedor.Enabled = False
        btnComprarDirecto.Enabled = False
        lblResumen.Text = ""
    End Sub

    ''' <summary>
    ''' Parses with Decimal.TryParse and the current culture's number format; any unparsable text,
    ''' including empty text, yields 0.
    ''' </summary>
    Private Shared Function ConvertirDecimal(valor As String) As Decimal
        Dim resultado As Decimal
        Decimal.TryParse(valor, resultado)
        Return resultado
    End Function

End Class
