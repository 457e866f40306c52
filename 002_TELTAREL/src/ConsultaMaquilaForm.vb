''' <summary>
''' Consulta de maquila: el historial de recepciones y envios, con lo que se
''' consumio. Pestana Recepciones (cada receta aplicada, con sus totales) y
''' pestana Envios; el detalle de abajo cambia segun la pestana
''' activa. Solo lectura, salvo cancelar una recepcion (permiso maqCancelarRecepcion).
''' </summary>
Public Class ConsultaMaquilaForm

    ''' <summary>
    ''' The constructor calls Construir first because CargarMaquiladores and Buscar fill the combos,
    ''' pickers and grids that it places. Buscar then loads both tabs and the detail pane. The theme
    ''' is applied only after every control exists.
    ''' </summary>
    Public Sub New()
        Text = "Consulta de maquila"
        Width = 1500 : Height = 880 : MinimumSize = New Size(1180, 700)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarMaquiladores()
        Buscar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' The filters sit across the top, the tab control fills the middle, and the detail label and
    ''' grid sit in the bottom strip. For example, with a client height of 840, the tabs span 120 to
    ''' 540, the label sits at 566, and the grid runs from 590 to 824.
    ''' </summary>
    Private Sub Construir()
        Dim grupo As New GroupBox With {.Text = "Filtros", .Left = 16, .Top = 12, .Height = 96,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        grupo.Width = ClientSize.Width - 32
        Controls.Add(grupo)
        cboMaquilador.DropDownStyle = ComboBoxStyle.DropDownList
        UiHelpers.AgregarCampo(grupo, "Maquilador", 16, 36, cboMaquilador, 320, 24, 90)
        cboEstatus.DropDownStyle = ComboBoxStyle.DropDownList
        cboEstatus.Items.AddRange(New Object() {"(todos)", "APLICADA", "CANCELADA"})
        cboEstatus.SelectedIndex = 0
        UiHelpers.AgregarCampo(grupo, "Estatus", 470, 36, cboEstatus, 160, 24, UiHelpers.AnchoLabelCompacto)
        ' By default the range runs from one month ago up to today.
        dtpDesde.Value = Date.Today.AddMonths(-1)
        UiHelpers.AgregarCampo(grupo, "Desde", 720, 36, dtpDesde, 100, 24, UiHelpers.AnchoLabelCompacto)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(grupo, "Hasta", 910, 36, dtpHasta, 100, 24, UiHelpers.AnchoLabelCompacto)
        btnBuscar.SetBounds(1100, 32, btnBuscar.Width, btnBuscar.Height)
        grupo.Controls.Add(btnBuscar)
        AddHandler btnBuscar.Click, Sub() Buscar()
        btnImprimir.SetBounds(1195, 32, btnImprimir.Width, btnImprimir.Height)
        ' Permissions only decide whether the print and cancel buttons are visible. Their Click
        ' handlers are wired either way.
        btnImprimir.Visible = Sesion.TienePermiso("maqConsulta")
        grupo.Controls.Add(btnImprimir)
        AddHandler btnImprimir.Click, Sub() ImprimirHoja()
        btnCancelar.SetBounds(1310, 32, btnCancelar.Width, btnCancelar.Height)
        btnCancelar.Visible = Sesion.TienePermiso("maqCancelarRecepcion")
        grupo.Controls.Add(btnCancelar)
        AddHandler btnCancelar.Click, Sub() CancelarRecepcion()

        ' The height leaves the bottom 300 pixels for the label and the detail grid. The tabs are
        ' anchored on all four sides, so they absorb any resize. The bottom pieces are anchored to
        ' Bottom only, so they keep a fixed height.
        pestanas.SetBounds(16, 120, ClientSize.Width - 32, ClientSize.Height - 120 - 300)
        pestanas.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.Add(pestanas)
        Dim tabRec As New TabPage("Recepciones")
        modMaquilaUi.ConfigurarGridLectura(gridRecepciones)
        gridRecepciones.Dock = DockStyle.Fill
        tabRec.Controls.Add(gridRecepciones)
        pestanas.TabPages.Add(tabRec)
        ' Both grids write into the same gridDetalle, so each SelectionChanged handler replaces
        ' the detail pane. Changing tabs calls MostrarDetalleDeLaPestanaActiva to resynchronise
        ' the pane with the visible grid.
        AddHandler gridRecepciones.SelectionChanged, Sub() MostrarDetalleRecepcion()
        Dim tabEnv As New TabPage("Envios")
        modMaquilaUi.ConfigurarGridLectura(gridEnvios)
        gridEnvios.Dock = DockStyle.Fill
        tabEnv.Controls.Add(gridEnvios)
        pestanas.TabPages.Add(tabEnv)
        AddHandler gridEnvios.SelectionChanged, Sub() MostrarDetalleEnvio()
        AddHandler pestanas.SelectedIndexChanged, Sub() MostrarDetalleDeLaPestanaActiva()

        lblDetalle.SetBounds(16, ClientSize.Height - 274, ClientSize.Width - 32, 20)
        lblDetalle.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblDetalle)
        gridDetalle.SetBounds(16, ClientSize.Height - 250, ClientSize.Width - 32, 234)
        gridDetalle.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        modMaquilaUi.ConfigurarGridLectura(gridDetalle)
        Controls.Add(gridDetalle)
    End Sub

    Private Sub CargarMaquiladores()
        Dim origen = ClienteApi.ObtenerMaquiladoresParaCombo()
        Dim tabla As New DataTable
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("descripcion", GetType(String))
        tabla.Rows.Add(0, "(todos)")
        For Each fila As DataRow In origen.Rows
            tabla.Rows.Add(Convert.ToInt32(fila("id")), fila("descripcion").ToString())
        Next
        cboMaquilador.DataSource = tabla
        cboMaquilador.DisplayMember = "descripcion"
        cboMaquilador.ValueMember = "id"
        modMaquilaUi.SeleccionarEnCombo(cboMaquilador, 0)
    End Sub

    Private Function MaquiladorFiltro() As Integer?
        Dim id = modMaquilaUi.ValorCombo(cboMaquilador)
        If Not id.HasValue OrElse id.Value = 0 Then Return Nothing
        Return id
    End Function

    Private Sub Buscar()
        Try
            ' An index of 0 or -1 yields an empty string, meaning no status filter. Any other
            ' selection sends the item text, such as "CANCELADA".
            Dim estatus As String = If(cboEstatus.SelectedIndex <= 0, "", cboEstatus.SelectedItem.ToString())
            ' Taking .Date drops the time of day from both pickers, so only calendar dates bound
            ' the query.
            gridRecepciones.DataSource = ClienteApi.ObtenerRecepcionesMaquila(MaquiladorFiltro(), estatus, dtpDesde.Value.Date, dtpHasta.Value.Date)
            ' Headers and numeric formats are set after each binding, once the columns of the new
            ' source exist. The estatus and maquilador columns get no header here, yet
            ' CancelarRecepcion reads them.
            modMaquilaUi.OcultarColumnas(gridRecepciones, "documento_cxp_id")
            modMaquilaUi.Encabezado(gridRecepciones, "id", "Id")
            modMaquilaUi.Encabezado(gridRecepciones, "fecha", "Fecha")
            modMaquilaUi.Encabezado(gridRecepciones, "codigo_articulo", "Codigo")
            modMaquilaUi.Encabezado(gridRecepciones, "articulo", "Producto")
            modMaquilaUi.Encabezado(gridRecepciones, "cantidad_recibida", "Recibido")
            modMaquilaUi.Encabezado(gridRecepciones, "costo_materiales", "Materiales")
            modMaquilaUi.Encabezado(gridRecepciones, "importe_maquila", "Maquila")
            modMaquilaUi.Encabezado(gridRecepciones, "importe_iva", "IVA")
            modMaquilaUi.Encabezado(gridRecepciones, "costo_total", "Costo total")
            modMaquilaUi.Encabezado(gridRecepciones, "costo_unitario_pt", "Costo unitario")
            modMaquilaUi.Encabezado(gridRecepciones, "almacen_maquila", "Almacen maquila")
            modMaquilaUi.Encabezado(gridRecepciones, "almacen_producto_terminado", "Almacen destino")
            modMaquilaUi.FormatoNumerico(gridRecepciones,
                "cantidad_recibida", "costo_materiales", "importe_maquila", "importe_iva", "costo_total", "costo_unitario_pt")

            ' Shipments are filtered only by supplier and dates; the status combo does not apply
            ' to them.
            gridEnvios.DataSource = ClienteApi.ObtenerEnviosMaquila(MaquiladorFiltro(), dtpDesde.Value.Date, dtpHasta.Value.Date)
            modMaquilaUi.Encabezado(gridEnvios, "id", "Id")
            modMaquilaUi.Encabezado(gridEnvios, "fecha", "Fecha")
            modMaquilaUi.Encabezado(gridEnvios, "almacen_origen", "Almacen origen")
            modMaquilaUi.Encabezado(gridEnvios, "almacen_maquila", "Almacen maquila")
            modMaquilaUi.Encabezado(gridEnvios, "renglones", "Renglones")
            modMaquilaUi.Encabezado(gridEnvios, "importe", "Valor del material")
            modMaquilaUi.Encabezado(gridEnvios, "documento_salida_id", "Doc. salida")
            modMaquilaUi.Encabezado(gridEnvios, "documento_entrada_id", "Doc. entrada")
            modMaquilaUi.FormatoNumerico(gridEnvios, "importe")
            ' Rebinding either grid can fire its SelectionChanged handler, which rewrites
            ' gridDetalle. This final call makes the detail pane match the tab that is actually
            ' showing.
            MostrarDetalleDeLaPestanaActiva()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MostrarDetalleDeLaPestanaActiva()
        ' Index 0 is the Recepciones tab; any other index is treated as Envios.
        If pestanas.SelectedIndex = 0 Then MostrarDetalleRecepcion() Else MostrarDetalleEnvio()
    End Sub

    ''' <summary>El detalle de la recepcion muestra su CONSUMO declarado, con el teorico de la receta al lado.</summary>
    Private Sub MostrarDetalleRecepcion()
        ' With no current row, for example after an empty search, the pane is cleared and a hint
        ' is shown without calling the API.
        Dim id = IdSeleccionado(gridRecepciones)
        If Not id.HasValue Then
            gridDetalle.DataSource = Nothing
            lblDetalle.Text = "Selecciona una recepcion para ver su consumo declarado."
            Return
        End If
        Try
            gridDetalle.DataSource = ClienteApi.ObtenerDetalleRecepcionMaquila(id.Value)
            ' This detail has different columns from the shipment detail, so headers and formats
            ' are set again on every load. A theoretical quantity of zero marks a line the recipe
            ' did not include, as the label explains.
            modMaquilaUi.Encabezado(gridDetalle, "renglon", "#")
            modMaquilaUi.Encabezado(gridDetalle, "codigo_insumo", "Codigo")
            modMaquilaUi.Encabezado(gridDetalle, "descripcion_insumo", "Insumo")
            modMaquilaUi.Encabezado(gridDetalle, "cantidad_teorica", "Teorico (receta)")
            modMaquilaUi.Encabezado(gridDetalle, "cantidad_declarada", "Declarado")
            modMaquilaUi.Encabezado(gridDetalle, "diferencia", "Diferencia")
            modMaquilaUi.Encabezado(gridDetalle, "unidad", "Unidad")
            modMaquilaUi.Encabezado(gridDetalle, "costo_unitario", "Costo unitario")
            modMaquilaUi.Encabezado(gridDetalle, "importe", "Importe")
            modMaquilaUi.FormatoNumerico(gridDetalle, "cantidad_teorica", "cantidad_declarada", "diferencia", "costo_unitario", "importe")
            lblDetalle.Text = $"Consumo declarado de la recepcion #{id.Value}. Teorico en cero = renglon que la receta no traia."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub MostrarDetalleEnvio()
        ' This follows the same pattern as the reception detail, but loads the selected shipment's
        ' material lines.
        Dim id = IdSeleccionado(gridEnvios)
        If Not id.HasValue Then
            gridDetalle.DataSource = Nothing
            lblDetalle.Text = "Selecciona un envio para ver su material."
            Return
        End If
        Try
            gridDetalle.DataSource = ClienteApi.ObtenerDetalleEnvioMaquila(id.Value)
            modMaquilaUi.Encabezado(gridDetalle, "renglon", "#")
            modMaquilaUi.Encabezado(gridDetalle, "codigo_articulo", "Codigo")
            modMaquilaUi.Encabezado(gridDetalle, "descripcion_articulo", "Articulo")
            modMaquilaUi.Encabezado(gridDetalle, "cantidad", "Cantidad")
            modMaquilaUi.Encabezado(gridDetalle, "unidad", "Unidad")
            modMaquilaUi.Encabezado(gridDetalle, "costo_unitario", "Costo unitario")
            modMaquilaUi.Encabezado(gridDetalle, "importe", "Importe")
            modMaquilaUi.FormatoNumerico(gridDetalle, "cantidad", "costo_unitario", "importe")
            lblDetalle.Text = $"Material del envio #{id.Value}."
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The result is the id cell of the current row. It is Nothing when there is no current row,
    ''' when the grid has no "id" column (for example before any binding), or when the cell is
    ''' Nothing or DBNull. The detail, print and cancel paths all depend on this single check.
    ''' </summary>
    Private Shared Function IdSeleccionado(g As DataGridView) As Integer?
        If g.CurrentRow Is Nothing OrElse Not g.Columns.Contains("id") Then Return Nothing
        Dim valor = g.CurrentRow.Cells("id").Value
        If valor Is Nothing OrElse IsDBNull(valor) Then Return Nothing
        Return Convert.ToInt32(valor)
    End Function

    Private Sub ImprimirHoja()
        ' Switching to tab 0 makes the action visibly refer to the Recepciones grid. When the
        ' index actually changes, the detail pane also switches to that grid's selected reception.
        pestanas.SelectedIndex = 0
        Dim id = IdSeleccionado(gridRecepciones)
        If Not id.HasValue Then
            MessageBox.Show("Selecciona la recepcion cuya hoja quieres imprimir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The PDF returned for the reception is passed to the printing form under a file name
            ' built from the id. For example, id 42 gives "recepcion-maquila-42.pdf".
            FormatosImpresosForm.ImprimirPdf(ClienteApi.PdfRecepcionMaquila(id.Value), "recepcion-maquila-" & id.Value & ".pdf")
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CancelarRecepcion()
        pestanas.SelectedIndex = 0
        Dim id = IdSeleccionado(gridRecepciones)
        If Not id.HasValue Then
            MessageBox.Show("Selecciona la recepcion que vas a cancelar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim fila = gridRecepciones.CurrentRow
        ' A reception whose estatus cell already reads CANCELADA stops here without reaching the
        ' API.
        If fila.Cells("estatus").Value.ToString() = "CANCELADA" Then
            MessageBox.Show("Esa recepcion ya estaba cancelada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The confirmation text is built from the current row's maquilador, articulo and
        ' cantidad_recibida cells. The quantity is formatted by FormatoPos.Cantidad.
        Dim descripcion = $"Recepcion #{id.Value} - {fila.Cells("maquilador").Value.ToString()} - {fila.Cells("articulo").Value.ToString()} x{FormatoPos.Cantidad(Convert.ToDecimal(fila.Cells("cantidad_recibida").Value))}"
        ' The default button is No (Button2), so pressing Enter does not confirm. Any answer other
        ' than Yes returns without changes.
        If MessageBox.Show("Vas a cancelar:" & vbCrLf & vbCrLf & descripcion & vbCrLf & vbCrLf &
                           "Se sacara el producto terminado, regresaran los insumos al almacen de maquila y se cancelara su CxP." & vbCrLf & vbCrLf & "Confirmas?",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        ' An empty or whitespace-only reason aborts the cancellation; InputBox also returns an
        ' empty string when dismissed. The reason is trimmed before it is sent together with the
        ' current user's id.
        Dim motivo = InputBox("Motivo de la cancelacion (obligatorio):", Text)
        If String.IsNullOrWhiteSpace(motivo) Then
            MessageBox.Show("Sin motivo no se cancela.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ClienteApi.CancelarRecepcionMaquila(id.Value, Sesion.UsuarioActualID, motivo.Trim())
            ' The id is copied into a plain local so the lambda below captures an Integer.
            Dim idRecepcion As Integer = id.Value
            ' Ticket printing for this reception runs only after the API call has succeeded.
            ' IntentarAccion's text is appended to the message: an empty string keeps the
            ' Information icon, and any other text switches it to Warning.
            Dim aviso = TicketPos.IntentarAccion(Sub() TicketPos.ImprimirTicketsDeOrigen("maquila-recepcion", idRecepcion))
            MessageBox.Show("Recepcion cancelada." & aviso, Text, MessageBoxButtons.OK, If(aviso = "", MessageBoxIcon.Information, MessageBoxIcon.Warning))
            ' Buscar reloads both grids so the new status appears. If the cancellation call
            ' throws, the error is shown and nothing is reloaded.
            Buscar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
