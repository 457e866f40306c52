''' <summary>El panel de facturas (CFDI) del POS.</summary>
Public Class ConsultaCfdiForm

    ''' <summary>
    ''' Set only while the branch combo is being bound. Binding fires SelectedIndexChanged, which is
    ''' wired to Cargar, so Cargar returns at once instead of querying with a half-built combo.
    ''' </summary>
    Private cargando As Boolean
    ''' <summary>
    ''' Id of the last stamped invoice whose print format was preset in cboFormato. It starts at 0,
    ''' so the first stamped invoice chosen always gets its preset. After a reload lands on the same
    ''' invoice, the format the operator picked is kept.
    ''' </summary>
    Private idSugerido As Long = 0

    ' Columnas que se usan por dentro (teclear frases, poner al día el botón) pero
    ' que no se muestran: los ids y las banderas que no son para el operador.
    Private Shared ReadOnly Internas() As String =
        {"id", "cliente_id", "cfdi_estatus", "uso_cambiable", "documento_cancelado"}

    ''' <summary>
    ''' The order matters. Construir wires every handler, CargarSucursales binds the branches under
    ''' the cargando guard, and only then does Cargar run the first query with a real branch
    ''' selection.
    ''' </summary>
    Public Sub New()
        Text = "Panel de facturas"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1500, 880)
        MinimumSize = New Size(980, 640)

        Construir()
        CargarSucursales()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.Vincular(Me, AddressOf Cargar, Nothing)
        Cargar()
    End Sub

    Private Sub Construir()
        ' Grupo de búsqueda (la banda de arriba) y grupo de los botones (al lado).
        Dim filtros As New GroupBox With {.Text = "Buscar", .Left = 12, .Top = 8, .Width = 550, .Height = 140, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Controls.Add(filtros)

        ' The dates are set before their ValueChanged handlers are attached below, so filling them
        ' in here does not trigger a query. Example: opened on the 17th of a month, the range runs
        ' from the 1st of that month to the 17th.
        dtpDesde.Value = New Date(Date.Today.Year, Date.Today.Month, 1)
        dtpHasta.Value = Date.Today
        UiHelpers.AgregarCampo(filtros, "Desde", 12, 26, dtpDesde, 120, 24, 70)
        UiHelpers.AgregarCampo(filtros, "Hasta", 250, 26, dtpHasta, 120, 24, 70)
        UiHelpers.AgregarCampo(filtros, "Sucursal", 12, 62, cboSucursal, 200, 24, 70)

        cboEstado.Items.Add("(todos)")
        For Each c In PanelFacturasPos.Estados
            cboEstado.Items.Add(PanelFacturasPos.EstadoLegible(c))
        Next
        cboEstado.SelectedIndex = 0
        UiHelpers.AgregarCampo(filtros, "Estado", 300, 62, cboEstado, 170, 24, 70)

        ' Las fechas, la sucursal y la casilla vuelven a consultar; el estado filtra aquí mismo.
        AddHandler dtpDesde.ValueChanged, Sub() Cargar()
        AddHandler dtpHasta.ValueChanged, Sub() Cargar()
        AddHandler cboSucursal.SelectedIndexChanged, Sub() Cargar()
        ' Changing the status combo never goes back to the server. It only rebuilds the row filter
        ' over the table already loaded.
        AddHandler cboEstado.SelectedIndexChanged, Sub() Filtrar()

        ' Lo que se teclea busca por folio, cliente, tipo, sucursal, UUID, uso o estado.
        txtBuscar = PanelModulo.AgregarBusqueda(filtros, 12, 98, grid, AddressOf Filtrar, 300, "Buscar")

        ' Checking or unchecking the box reloads from the server, because its value is sent as the
        ' last argument of ObtenerPanelFacturas.
        chkSinPedir.Location = New Point(372, 100)
        filtros.Controls.Add(chkSinPedir)
        AddHandler chkSinPedir.CheckedChanged, Sub() Cargar()

        ' Grupo de los botones: primero en orden de flujo (TIMBRAR → IMPRIMIR →
        ' ENVIAR), luego (CANCELAR y SAT) peligrosos y al final.
        Dim recuadro As New GroupBox With {.Text = "La factura elegida", .Left = 574, .Top = 8,
            .Width = ClientSize.Width - 550 - 36, .Height = 140,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(recuadro)
        Dim botones As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True,
            .Padding = New Padding(4, 2, 4, 2)}
        recuadro.Controls.Add(botones)
        For Each b In {btnTimbrar, btnUso, btnMostrar, btnImprimir, btnCorreo, btnRastro,
            btnCancelar, btnSat}
            ' All eight buttons get the same size, even those left out for lack of permission, so
            ' the FlowLayoutPanel wraps them in an even grid.
            b.Width = 120 : b.Height = 30 : b.Margin = New Padding(3)
        Next
        cboFormato.Width = 120 : cboFormato.Margin = New Padding(3, 6, 3, 3)

        ' Read once and captured by the F9 handler below. A user without this permission never
        ' sees TIMBRAR or USO, and F9 does nothing for them either.
        Dim puedeFacturar = Sesion.TienePermiso("fisFacturarCapturados")
        If puedeFacturar Then botones.Controls.AddRange({btnTimbrar, btnUso})
        botones.Controls.Add(btnMostrar)
        botones.Controls.AddRange({cboFormato, btnImprimir})
        If Sesion.TienePermiso("fisEnviarCfdiCorreo") Then botones.Controls.Add(btnCorreo)
        botones.Controls.Add(btnRastro)
        ' CANCELAR and SAT go in as a pair under a single permission, and they are placed last so
        ' they sit apart from the everyday flow buttons.
        If Sesion.TienePermiso("fisCancelarCfdi") Then botones.Controls.AddRange({btnCancelar, btnSat})
        AddHandler btnTimbrar.Click, Sub() Timbrar()
        AddHandler btnUso.Click, Sub() CambiarUso()
        AddHandler btnMostrar.Click, Sub() Mostrar()
        AddHandler btnImprimir.Click, Sub() Imprimir()
        AddHandler btnCorreo.Click, Sub() EnviarPorCorreo()
        AddHandler btnRastro.Click, Sub() VerRastro()
        AddHandler btnCancelar.Click, Sub() CancelarCfdi()
        AddHandler btnSat.Click, Sub() VerificarEstatus()

        ' F9 en cualquier lado del formulario abre "Uso del CFDI" de la factura elegida
        KeyPreview = True
        ' F9 calls CambiarUso directly, without looking at btnUso.Enabled. That is why CambiarUso
        ' checks the status and the uso_cambiable flag itself.
        AddHandler KeyDown, Sub(s, e)
                                If e.KeyCode = Keys.F9 AndAlso puedeFacturar Then
                                    ' Suppressing the keypress keeps F9 from also reaching
                                    ' whichever control has focus.
                                    e.SuppressKeyPress = True
                                    CambiarUso()
                                End If
                            End Sub

        grid.SetBounds(12, 158, ClientSize.Width - 24, ClientSize.Height - 158 - 12)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' The grid is bound to the view, not to the table. Cargar swaps the table under the view,
        ' and Filtrar only changes vista.Filter, so the grid never has to be rebound by hand.
        grid.DataSource = vista
        Controls.Add(grid)

        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 130),
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 90),
            SelectorColumnasGrid.ColumnaVisible("tipo", "Tipo", 160),
            SelectorColumnasGrid.ColumnaVisible("cliente", "Cliente", 240),
            SelectorColumnasGrid.ColumnaVisible("total", "Total", 110),
            SelectorColumnasGrid.ColumnaVisible("estado", "Estado", 160),
            SelectorColumnasGrid.ColumnaVisible("observaciones", "Observaciones", 380),
            SelectorColumnasGrid.ColumnaVisible("uso_cfdi", "Uso CFDI", 70),
            SelectorColumnasGrid.ColumnaVisible("metodo", "Método", 60),
            SelectorColumnasGrid.ColumnaVisible("ultima_impresion", "Impresa", 130),
            SelectorColumnasGrid.ColumnaVisible("impresiones", "Veces", 55),
            SelectorColumnasGrid.ColumnaVisible("ultimo_envio", "Enviada", 130),
            SelectorColumnasGrid.ColumnaVisible("envios", "Envíos", 55),
            SelectorColumnasGrid.ColumnaVisible("sucursal", "Sucursal", 130),
            SelectorColumnasGrid.ColumnaOpcional("uuid", "UUID", 260))
        SelectorColumnasGrid.NuncaOfrecer(grid, Internas)
        ' Every rebind can regenerate the columns and bring the internal ids and flags back into
        ' view. Hiding them again after each DataBindingComplete keeps them out of sight while
        ' leaving their values in the rows, where Filtrar, AlElegir and the actions read them.
        AddHandler grid.DataBindingComplete, Sub()
                                                 For Each c In Internas
                                                     If grid.Columns.Contains(c) Then grid.Columns(c).Visible = False
                                                 Next
                                             End Sub

        PanelModulo.MostrarResumen(grid, "estado", "total")
        ConteoGrid.FijarSustantivo(grid, "facturas")
        ConteoGrid.Mostrar(grid, False)

        AddHandler grid.SelectionChanged, Sub() AlElegir()
        ' RowIndex is -1 when the header is double-clicked, so only a double-click on a data row
        ' opens the document.
        AddHandler grid.CellDoubleClick, Sub(s, e) If e.RowIndex >= 0 Then Mostrar()
    End Sub

    Private Sub CargarSucursales()
        cargando = True
        Try
            Dim tabla As New DataTable()
            tabla.Columns.Add("id", GetType(Integer))
            tabla.Columns.Add("nombre", GetType(String))
            ' The synthetic "(todas)" row has id 0. SucursalElegida turns 0 into Nothing, so no
            ' branch filter is sent.
            tabla.Rows.Add(0, "(todas)")
            Dim catalogo = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            For Each fila As DataRow In catalogo.Rows
                ' Branches the session may not see never appear in the combo, so the only way to
                ' get every branch is "(todas)". Whether that is further restricted depends on the
                ' server call.
                If Not Sesion.PuedeVerSucursal(fila("id")) Then Continue For
                tabla.Rows.Add(Convert.ToInt32(fila("id")), fila("nombre").ToString())
            Next
            ' DataSource is assigned before DisplayMember and ValueMember. In between,
            ' SelectedValue can be a DataRowView, and SucursalElegida treats that case as no
            ' selection.
            cboSucursal.DataSource = tabla
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
        Finally
            cargando = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for "all branches". That covers no selection, DBNull, a DataRowView seen
    ''' while binding, and the id 0 of "(todas)". Any id greater than 0 is passed through.
    ''' </summary>
    Private Function SucursalElegida() As Integer?
        Dim v = cboSucursal.SelectedValue
        If v Is Nothing OrElse IsDBNull(v) OrElse TypeOf v Is DataRowView Then Return Nothing
        Dim id = Convert.ToInt32(v)
        Return If(id > 0, id, CType(Nothing, Integer?))
    End Function

    Private Sub Cargar()
        ' Only the date part of each picker is sent, so a time of day left on a DateTimePicker
        ' cannot narrow the range.
        If cargando Then Return
        Try
            Dim tabla = ClienteApi.ObtenerPanelFacturas(SucursalElegida(), "",
                                                        dtpDesde.Value.Date, dtpHasta.Value.Date, chkSinPedir.Checked)
            ' Filtrar runs right after the new table arrives, so the status and text filters the
            ' operator set survive a reload. If the query fails, the old table stays on screen and
            ' only a warning is shown.
            vista.DataSource = tabla
            Filtrar()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo consultar el panel de facturas: " & ex.Message, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Filtrar()
        ' Before the first successful load the view has no table, and there is nothing to filter.
        If Not (TypeOf vista.DataSource Is DataTable) Then Return
        Dim cond As New List(Of String)
        If cboEstado.SelectedIndex > 0 Then
            cond.Add($"cfdi_estatus = '{PanelFacturasPos.Estados(cboEstado.SelectedIndex - 1)}'")
        End If
        ' The text is made literal for a DataView LIKE. Single quotes are doubled first. "[" is
        ' bracketed before "%" and "*" are, so the brackets added for those are not escaped again.
        ' Example: "50%" becomes "50[%]" and matches only a real percent sign.
        Dim f = If(txtBuscar?.Text, "").Trim.Replace("'", "''").
                    Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        If f <> "" Then
            ' One term is searched across seven columns at once. Example: "ab" gives "(folio LIKE
            ' '%ab%' OR cliente LIKE '%ab%' OR ...)". That group is then joined with AND to the
            ' status condition, if there is one.
            cond.Add("(" & String.Join(" OR ",
                {"folio", "cliente", "tipo", "sucursal", "uuid", "uso_cfdi", "estado"}.
                Select(Function(c) $"{c} LIKE '%{f}%'")) & ")")
        End If
        ' An empty list joins to "", which clears the filter and shows every loaded row.
        vista.Filter = String.Join(" AND ", cond)
        PanelModulo.RefrescarResumen(grid)
        ' The filter can remove or move the current row, so the button states are worked out again
        ' from whatever row is now current.
        AlElegir()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the grid has no current row, for example when the filter leaves it
    ''' empty. Every action starts here and has to cope with Nothing.
    ''' </summary>
    Private Function Fila() As DataRow
        Dim rv = TryCast(grid.CurrentRow?.DataBoundItem, DataRowView)
        Return If(rv Is Nothing, Nothing, rv.Row)
    End Function

    Private Shared Function Clave(f As DataRow) As String
        ' A missing row maps to "". That matches none of the statuses the actions check for, so a
        ' guard on the status also rules out "no row".
        Return If(f Is Nothing, "", Convert.ToString(f("cfdi_estatus")))
    End Function

    Private Shared Function IdDe(f As DataRow) As Long
        Return Convert.ToInt64(f("id"))
    End Function

    ' Pone al día el enabled de los botones según el estatus de la factura elegida.
    Private Sub AlElegir()
        Dim f = Fila()
        Dim estatus = Clave(f)
        ' When f is Nothing, the status is "", so pendiente is False. AndAlso then stops before
        ' f("uso_cambiable") is ever read on a missing row.
        Dim pendiente = (estatus = "PENDIENTE")
        Dim timbrado = (estatus = "TIMBRADO")
        btnTimbrar.Enabled = pendiente
        btnUso.Enabled = pendiente AndAlso
            Not IsDBNull(f("uso_cambiable")) AndAlso CBool(f("uso_cambiable"))
        btnMostrar.Enabled = f IsNot Nothing
        btnImprimir.Enabled = timbrado
        cboFormato.Enabled = timbrado
        btnCorreo.Enabled = timbrado
        ' The trail is offered for every status except PENDIENTE, since a document that has not
        ' been stamped has no prints or sends to show.
        btnRastro.Enabled = f IsNot Nothing AndAlso Not pendiente
        btnCancelar.Enabled = timbrado
        btnSat.Enabled = (estatus = "CANCELACION_PENDIENTE")

        ' El botón dice si ya está impreso: así se distingue la primera vez
        Dim yaImpresa = If(f Is Nothing OrElse IsDBNull(f("impresiones")), 0, Convert.ToInt32(f("impresiones")))
        btnImprimir.Text = If(yaImpresa > 0, "Reimprimir", "Imprimir")

        ' Al elegir otra factura timbrada se le pone su formato sugerido
        If timbrado Then
            Dim id = IdDe(f)
            ' Only a change of stamped invoice resets the format. Selection events for the same
            ' invoice, and the reload after printing, leave the operator's choice alone.
            If id <> idSugerido Then
                idSugerido = id
                ImpresionFacturaCfdi.PonerSugerido(cboFormato, id, Nothing)
            End If
        End If
    End Sub

    ' Recarga y deja el renglón de la factura elegido
    Private Sub RecargarEn(id As Long)
        ' Cargar replaces the table, which loses the grid's position. This finds the row again by
        ' id.
        Cargar()
        For Each ren As DataGridViewRow In grid.Rows
            Dim rv = TryCast(ren.DataBoundItem, DataRowView)
            If rv IsNot Nothing AndAlso Convert.ToInt64(rv("id")) = id Then
                ' The current cell is placed in the first visible column, because a hidden cell
                ' such as id cannot be made current. If the id is not among the filtered rows, the
                ' grid keeps whatever row it chose.
                grid.CurrentCell = ren.Cells(
                    grid.Columns.Cast(Of DataGridViewColumn)().First(
                          Function(col) col.Visible).Index)
                Exit For
            End If
        Next
        ' Called again because the status of the row just edited (stamped, cancelled, printed) has
        ' changed, and the buttons have to follow it.
        AlElegir()
    End Sub

    Private Sub Timbrar()
        Dim f = Fila()
        ' Each action checks the status again, and does not trust the button being enabled,
        ' because a row can change between the click and this call.
        If Clave(f) <> "PENDIENTE" Then Return
        Dim id = IdDe(f)
        Dim detalle = "¿Timbrar ante el SAT el documento " & Convert.ToString(f("folio")) & "?" &
            Environment.NewLine & Environment.NewLine &
            "Tipo: " & Convert.ToString(f("tipo")) & Environment.NewLine &
            "Cliente: " & Convert.ToString(f("cliente")) & Environment.NewLine &
            "Total: $" & FormatoPos.Moneda(Convert.ToDecimal(f("total"))) & Environment.NewLine &
            "Uso del CFDI: " & If(Convert.ToString(f("uso_cfdi")) = "", "(el del cliente)",
                                  Convert.ToString(f("uso_cfdi"))) & Environment.NewLine &
            "Método de pago: " & Convert.ToString(f("metodo")) & Environment.NewLine &
            Environment.NewLine & "Timbrar consume un timbre aunque el SAT lo rechace."
        ' The default button is No, so pressing Enter does not spend a stamp.
        If MessageBox.Show(Me, detalle, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                           MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Dim resultado = ClienteApi.TimbrarDocumento(id, Sesion.UsuarioActualID, Nothing)
        If resultado.Exitoso Then
            ' Sending by mail is offered before the reload, with the UUID that was just returned.
            ' The reload then shows the row as stamped.
            EnviarCfdiCorreoForm.OfrecerTrasTimbrar(Me, id, resultado.Uuid, Nothing, False)
            RecargarEn(id)
        Else
            MessageBox.Show(Me, "No se pudo timbrar: " & resultado.MensajeError, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub CambiarUso()
        Dim f = Fila()
        If Clave(f) <> "PENDIENTE" Then Return
        ' When uso_cambiable is NULL or False, the use is fixed, and the message says why instead
        ' of opening the search dialog.
        If IsDBNull(f("uso_cambiable")) OrElse Not CBool(f("uso_cambiable")) Then
            MessageBox.Show(Me, "El uso de este documento lo fija el SAT (" &
                Convert.ToString(f("uso_cfdi")) & "): factura global S01, nota de credito G02, o no tiene cliente.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' A document with no customer passes Nothing, and the uso search opens with no customer
        ' attached.
        Dim cliente As Integer? = If(IsDBNull(f("cliente_id")), CType(Nothing, Integer?),
                                     Convert.ToInt32(f("cliente_id")))
        Using busca As New BuscarUsoCfdiForm(cliente, Convert.ToString(f("uso_cfdi")), "")
            ' A cancelled dialog, or an empty key, ends here without calling the server.
            If busca.ShowDialog(Me) <> DialogResult.OK OrElse busca.SelectedClave = "" Then Return
            Try
                ClienteApi.CambiarUsoCfdi(IdDe(f), busca.SelectedClave, Sesion.UsuarioActualID)
                RecargarEn(IdDe(f))
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub Mostrar()
        Dim f = Fila()
        If f Is Nothing Then Return
        ' Opens whatever the row is, whatever its status. The document form loads itself from the
        ' id.
        Using consulta As New DocumentoVentaConsultaForm(IdDe(f))
            consulta.ShowDialog(Me)
        End Using
    End Sub

    Private Sub Imprimir()
        Dim f = Fila()
        If Clave(f) <> "TIMBRADO" Then Return
        Dim id = IdDe(f)
        ' The format sent is the one chosen in cboFormato right now. That may be the preset from
        ' AlElegir, or one the operator changed.
        ImpresionFacturaCfdi.Imprimir(Me, id, ImpresionFacturaCfdi.FormatoDe(cboFormato))
        ' Reloading updates the Impresa and Veces columns and changes the button to "Reimprimir".
        RecargarEn(id)
    End Sub

    Private Sub EnviarPorCorreo()
        Dim f = Fila()
        If Clave(f) <> "TIMBRADO" Then Return
        Dim id = IdDe(f)
        Using envio As New EnviarCfdiCorreoForm(id)
            envio.ShowDialog(Me)
        End Using
        ' The reload happens whether or not the mail dialog sent anything, so the Enviada and
        ' Envíos columns always match the server.
        RecargarEn(id)
    End Sub

    ' El rastro del CFDI: una sola vista con las dos bitácoras — las impresiones
    ' y los correos enviados.
    Private Sub VerRastro()
        Dim f = Fila()
        If f Is Nothing OrElse Clave(f) = "PENDIENTE" Then Return
        Dim id = IdDe(f)
        Dim rastro As ImpresionesCfdiPos.RastroCfdiDTO
        Try
            ' The trail is fetched once, before the window opens. The XML and the ZIP files are
            ' fetched only when asked for.
            rastro = ClienteApi.ObtenerRastroCfdi(id)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo leer el rastro de la factura: " & ex.Message, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        Dim consulta As New Form With {.Text = "Factura " & Convert.ToString(f("folio")) & " — impresiones y envíos",
                                       .Width = 960, .Height = 560, .StartPosition = FormStartPosition.CenterParent,
                                       .MinimumSize = New Size(720, 420)}
        Using consulta
            Dim verXml As New Button With {.Text = "Ver XML", .Left = 12, .Top = 12, .Width = 120, .Height = 30}
            ' The XML is fetched again on every click, and an empty answer shows "Este CFDI no
            ' tiene XML." instead of opening an empty file.
            AddHandler verXml.Click, Sub() AbrirArchivo(ClienteApi.ObtenerCfdiXml(id), "CFDI-" & id & ".xml",
                                                        "Este CFDI no tiene XML.")

            Dim apuntado As New Label With {.Text = "UUID " & Convert.ToString(f("uuid")),
                                            .Left = 150, .Top = 18, .AutoSize = True}

            Dim titImp As New Label With {
                .Text = If(rastro.Impresiones.Count = 0, "Impresiones: todavía no se ha impreso.", "Impresiones:"),
                .Left = 12, .Top = 54, .AutoSize = True}
            Dim listaImp As New ListView With {.View = View.Details, .FullRowSelect = True,
                .Left = 12, .Top = 74, .Width = consulta.ClientSize.Width - 24, .Height = 170,
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
            With listaImp
                .Columns.Add("Fecha", 130) : .Columns.Add("Papel", 90) : .Columns.Add("Quién", 140)
                .Columns.Add("Equipo", 220) : .Columns.Add("", 120)
                For Each imp In rastro.Impresiones
                    ' Each print row shows the stored TICKET format as "Ticket 80 mm", and any
                    ' other value as "Carta".
                    .Items.Add(New ListViewItem(New String() {imp.Fecha,
                        If(imp.Formato = "TICKET", "Ticket 80 mm", "Carta"), imp.Usuario, imp.Equipo,
                        If(imp.Reimpresion, "Reimpresión", "Primera")}))
                Next
            End With
            Dim titCor As New Label With {
                .Text = If(rastro.Envios.Count = 0, "Correo: todavía no se ha enviado.",
                           "Correo (doble clic abre el ZIP que recibió el cliente):"),
                .Left = 12, .Top = 256, .AutoSize = True}
            Dim listaCor As New ListView With {.View = View.Details, .FullRowSelect = True,
                .Left = 12, .Top = 276, .Width = consulta.ClientSize.Width - 24, .Height = consulta.ClientSize.Height - 288,
                .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
            With listaCor
                .Columns.Add("Fecha", 130) : .Columns.Add("Para", 260) : .Columns.Add("Quién", 110)
                .Columns.Add("Resultado", 170) : .Columns.Add("Archivo", 230)
                For Each envio In rastro.Envios
                    .Items.Add(New ListViewItem(New String() {envio.Fecha, envio.Para, envio.Usuario,
                        If(envio.Exito, "Enviado", "No salió: " & envio.Motivo), envio.Archivo}) With {.Tag = envio})
                Next
            End With
            AddHandler listaCor.DoubleClick, Sub()
                                                 If listaCor.SelectedItems.Count = 0 Then Return
                                                 Dim env = CType(listaCor.SelectedItems(0).Tag, CorreoSalidaPos.EnvioCorreoDTO)
                                                 ' An empty file name means nothing was saved for
                                                 ' that send, so there is nothing to fetch.
                                                 If env.Archivo = "" Then
                                                     MessageBox.Show(consulta, "De este envío no quedó archivo guardado.",
                                                                     consulta.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                     Return
                                                 End If
                                                 AbrirArchivo(ClienteApi.ObtenerArchivoEnvioCorreo(env.Id), env.Archivo,
                                                              "No se encontró el archivo del envío.")
                                             End Sub
            consulta.Controls.AddRange({verXml, apuntado, titImp, listaImp, titCor, listaCor})
            consulta.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Writes the bytes to the temp folder under the given name, replacing any file already there
    ''' with that name. The shell then opens it with the program registered for its extension. With
    ''' Nothing or zero bytes, only the siNoHay message is shown.
    ''' </summary>
    Private Sub AbrirArchivo(bytes() As Byte, nombre As String, siNoHay As String)
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            MessageBox.Show(Me, siNoHay, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), nombre)
        IO.File.WriteAllBytes(ruta, bytes)
        ' UseShellExecute is needed to open a document file, not an executable, through its file
        ' association.
        Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
    End Sub

    Private Sub CancelarCfdi()
        Dim f = Fila()
        If Clave(f) <> "TIMBRADO" Then
            MessageBox.Show(Me, "Esta factura no esta timbrada (o ya se cancelo): no hay CFDI vigente que cancelar.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim id = IdDe(f)
        ' The first prompt confirms the invoice, with No as the default. The second dialog
        ' collects the reason and the substitute UUID. Backing out of either one ends without
        ' calling the server.
        If MessageBox.Show(Me, "¿Cancelar ante el SAT la factura " & Convert.ToString(f("folio")) & "?" &
                Environment.NewLine & Environment.NewLine &
                "Cliente: " & Convert.ToString(f("cliente")) & Environment.NewLine &
                "Total: $" & FormatoPos.Moneda(Convert.ToDecimal(f("total"))) & Environment.NewLine &
                "UUID: " & Convert.ToString(f("uuid")) & Environment.NewLine & Environment.NewLine &
                "Cancelar ante el SAT no se deshace.",
                Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        Using motivo As New CancelarCfdiForm()
            If motivo.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim resultado As FacturacionElectronicaPos.ResultadoTimbradoDTO
            Try
                ' The server call runs inside AutorizacionDinero.ConFicha, which supplies the fc
                ' argument. A thrown exception and an unsuccessful result are reported apart.
                resultado = AutorizacionDinero.ConFicha(
                    Function(fc) ClienteApi.CancelarCfdi(id, motivo.Motivo, Sesion.UsuarioActualID,
                                                         motivo.UuidSustitucion, fc))
            Catch ex As Exception
                MessageBox.Show(Me, "No se pudo cancelar: " & ex.Message, Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
            If resultado.Exitoso Then
                ' On success, MensajeError carries the cancellation status text returned by the
                ' server, and that text is shown here.
                MessageBox.Show(Me, "CFDI cancelado (estatus: " & resultado.MensajeError & ").",
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                RecargarEn(id)
            Else
                MessageBox.Show(Me, "No se pudo cancelar: " & resultado.MensajeError, Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Using
    End Sub

    Private Sub VerificarEstatus()
        Dim f = Fila()
        ' The button is enabled only for CANCELACION_PENDIENTE, but the method itself allows any
        ' status other than PENDIENTE.
        If f Is Nothing OrElse Clave(f) = "PENDIENTE" Then Return
        Dim id = IdDe(f)
        Dim resultado = ClienteApi.VerificarEstatusCancelacion(id)
        If resultado.Exitoso Then
            MessageBox.Show(Me, "Estatus actual en el SAT: " & resultado.MensajeError, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The reload picks up whatever status the check wrote, so the row's status and the
            ' buttons move along with it.
            RecargarEn(id)
        Else
            MessageBox.Show(Me, "No se pudo verificar: " & resultado.MensajeError, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
End Class
