''' <summary>
''' Cartas porte: la lista del rango (/api/logistica/carta-porte) y de ahi armar una nueva (unidad,
''' chofer, receptor, origen, destino y mercancia: /nueva) o desde remisiones (/desde-remisiones),
''' abrir su ficha (CartaPorteFichaForm), los catalogos con sus altas (remolques, mercancias,
''' destinos, receptores) y la configuracion. El modo "armar" abre de entrada la carta nueva y
''' "catalogos" los catalogos. Las altas y la eleccion de remisiones son dialogos compartidos que
''' tambien usa la ficha.
''' </summary>
Public Class CartaPorteForm
    Inherits Form

    ''' <summary>
    ''' Normalised to trimmed lowercase, with Nothing becoming "", so OnShown can compare against
    ''' "armar" and "catalogos" directly.
    ''' </summary>
    Private ReadOnly modo As String
    Private ReadOnly dtpDesde As New DateTimePicker With {.Name = "dtpDesde", .Format = DateTimePickerFormat.Short}
    Private ReadOnly dtpHasta As New DateTimePicker With {.Name = "dtpHasta", .Format = DateTimePickerFormat.Short}
    Private ReadOnly txtTexto As New TextBox With {.Name = "txtTexto"}
    Private ReadOnly grid As New DataGridView With {.Name = "gridCartas"}
    Private ReadOnly lblEstado As New Label With {.Name = "lblEstado"}

    Public Sub New(modo As String)
        Me.modo = If(modo, "").Trim().ToLowerInvariant()
        Text = "Carta porte"
        Width = 1250
        Height = 680
        MinimumSize = New Size(640, 400)
        StartPosition = FormStartPosition.CenterScreen

        Dim arriba As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 44, .WrapContents = False, .AutoScroll = True}
        arriba.Controls.Add(New Label With {.Text = "Del", .AutoSize = True, .Margin = New Padding(4, 12, 2, 0)})
        dtpDesde.Width = 105 : dtpHasta.Width = 105 : txtTexto.Width = 150
        arriba.Controls.Add(dtpDesde)
        arriba.Controls.Add(New Label With {.Text = "al", .AutoSize = True, .Margin = New Padding(4, 12, 2, 0)})
        arriba.Controls.Add(dtpHasta)
        arriba.Controls.Add(New Label With {.Text = "Buscar", .AutoSize = True, .Margin = New Padding(8, 12, 2, 0)})
        arriba.Controls.Add(txtTexto)
        ' The CType on the first tuple fixes the element type as Action for the whole array;
        ' copying Item3 into a local gives each button's handler its own action.
        For Each b In {("Actualizar", "bActualizar", CType(Sub() Cargar(), Action)), ("Nueva", "bNueva", Sub() Armar()),
                       ("Desde remisiones", "bRemisiones", Sub() DesdeRemisiones()), ("Abrir", "bAbrir", Sub() AbrirElegida()),
                       ("Catalogos", "bCatalogos", Sub() Catalogos()), ("Configuracion", "bConfiguracion", Sub() Configuracion())}
            Dim boton As New Button With {.Text = b.Item1, .Name = b.Item2, .AutoSize = True, .Height = 30}
            Dim accion = b.Item3
            AddHandler boton.Click, Sub() accion()
            arriba.Controls.Add(boton)
        Next
        lblEstado.Dock = DockStyle.Bottom
        lblEstado.Height = 30
        modNominaUi.PrepararGrid(grid)
        grid.Dock = DockStyle.Fill
        Controls.Add(grid)
        Controls.Add(arriba)
        Controls.Add(lblEstado)
        dtpDesde.Value = Date.Today.AddDays(-30)
        dtpHasta.Value = Date.Today
        AddHandler grid.DoubleClick, Sub() AbrirElegida()
        ' Enter in the search box reloads the list with the current dates and text.
        AddHandler txtTexto.KeyDown, Sub(s, e) If e.KeyCode = Keys.Enter Then Cargar()

        ' Visible columns show by default; the optional ones can be turned on through the column
        ' selector. The numbers are their widths.
        SelectorColumnasGrid.Declarar(grid,
            SelectorColumnasGrid.ColumnaVisible("fecha", "Fecha", 120),
            SelectorColumnasGrid.ColumnaVisible("folio", "Folio", 80),
            SelectorColumnasGrid.ColumnaVisible("estatus", "Estatus", 90),
            SelectorColumnasGrid.ColumnaVisible("receptor", "Receptor", 180),
            SelectorColumnasGrid.ColumnaVisible("destinos", "Destinos", 180),
            SelectorColumnasGrid.ColumnaVisible("placa", "Placa", 80),
            SelectorColumnasGrid.ColumnaVisible("chofer", "Chofer", 140),
            SelectorColumnasGrid.ColumnaVisible("total", "Total", 80),
            SelectorColumnasGrid.ColumnaOpcional("origen", "Origen", 80),
            SelectorColumnasGrid.ColumnaOpcional("mercancia", "Mercancia", 140),
            SelectorColumnasGrid.ColumnaOpcional("peso_kg", "Kg", 70),
            SelectorColumnasGrid.ColumnaOpcional("km", "Km", 60),
            SelectorColumnasGrid.ColumnaOpcional("embarque", "Embarque", 80),
            SelectorColumnasGrid.ColumnaOpcional("uuid", "UUID", 220))
        ' The list loads in the constructor, before the window appears.
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' BeginInvoke queues the dialog until after the show has finished, so "armar" or "catalogos"
    ''' opens on top of the visible list instead of during its display.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Select Case modo
            Case "armar" : BeginInvoke(New Action(AddressOf Armar))
            Case "catalogos" : BeginInvoke(New Action(AddressOf Catalogos))
        End Select
    End Sub

    Private Sub Avisar(texto As String, esError As Boolean)
        lblEstado.ForeColor = If(esError, Color.Firebrick, Color.SeaGreen)
        lblEstado.Text = texto
    End Sub

    Private Sub Cargar()
        ' A reversed range is rejected before calling the API.
        If dtpHasta.Value.Date < dtpDesde.Value.Date Then
            Avisar("La fecha final no puede ser anterior a la inicial.", True)
            Return
        End If
        Try
            Dim dt = ClienteApi.CartaPorteListado(dtpDesde.Value.Date, dtpHasta.Value.Date, txtTexto.Text.Trim(), "")
            grid.DataSource = dt
            ' Applied after each bind: internal columns such as id are never offered in the
            ' selector, but id stays in the data for AbrirElegida.
            SelectorColumnasGrid.NuncaOfrecer(grid, {"id", "tipo", "clase", "impresa", "correos", "enviada_a", "remolques"})
            Avisar($"{dt.Rows.Count} carta(s) porte.", False)
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    Private Sub AbrirElegida()
        ' Needs both a current row and a selected row.
        If grid.CurrentRow Is Nothing OrElse grid.SelectedRows.Count = 0 Then
            Avisar("Elige la carta porte.", True)
            Return
        End If
        ' The ficha is opened with the row's id, and the list is reloaded afterwards to show any
        ' change made there.
        CartaPorteFichaForm.Abrir(Me, Convert.ToInt64(grid.CurrentRow.Cells("id").Value))
        Cargar()
    End Sub

#Region "Armar"

    ''' <summary>Carta nueva: unidad, chofer, receptor, origen, destino, mercancia y peso; al armarla se abre su ficha.</summary>
    Public Sub Armar()
        Using d As New Form With {.Text = "Nueva carta porte", .Width = 620, .Height = 420, .StartPosition = FormStartPosition.CenterParent,
                                  .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
            ' Built as a throwaway dialog: every control is local and the Using block disposes it.
            Dim cVehiculo As New ComboBox With {.Name = "cVehiculo"}, cChofer As New ComboBox With {.Name = "cChofer"}
            Dim cReceptor As New ComboBox With {.Name = "cReceptor"}, cOrigen As New ComboBox With {.Name = "cOrigen"}
            Dim cDestino As New ComboBox With {.Name = "cDestino"}, cMercancia As New ComboBox With {.Name = "cMercancia"}
            ' Weight allows up to 1,000,000 kg with two decimals; 0 is rejected on save.
            Dim nPeso As New NumericUpDown With {.Name = "nPeso", .Maximum = 1000000, .DecimalPlaces = 2}
            Dim aviso As New Label With {.Name = "lblAviso", .Left = 15, .Top = 300, .Width = 575, .Height = 34, .ForeColor = Color.Firebrick}
            Dim y = 15
            For Each c In {("Unidad", CType(cVehiculo, Control)), ("Chofer", cChofer), ("Receptor", cReceptor), ("Origen", cOrigen),
                           ("Destino", cDestino), ("Mercancia", cMercancia), ("Peso (kg)", nPeso)}
                ' Seven fields, each 34 pixels below the last (tops 15, 49 … 219); weight is 120
                ' wide and the combos 420.
                UiHelpers.AgregarCampo(d, c.Item1, 15, y, c.Item2, If(c.Item2 Is nPeso, 120, 420), 24, 110) : y += 34
            Next
            Dim bGuardar As New Button With {.Text = "Armar", .Name = "bGuardar", .Left = 380, .Top = 338, .Width = 100, .Height = 32}
            Dim bCancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Left = 490, .Top = 338, .Width = 100, .Height = 32}
            d.Controls.AddRange({aviso, bGuardar, bCancelar})
            d.CancelButton = bCancelar
            Try
                ' Receptors are keyed by RFC, everything else by numeric id; Llenar turns all keys
                ' into strings.
                Llenar(cVehiculo, ClienteApi.CartaPorteCatalogo("vehiculos"), "id", Function(r) $"{r("placa")} {r("eco")}")
                Llenar(cChofer, ClienteApi.CartaPorteCatalogo("choferes"), "id", Function(r) Convert.ToString(r("nombre")))
                Llenar(cReceptor, ClienteApi.CartaPorteCatalogo("receptores"), "rfc", Function(r) $"{r("rfc")} {r("nombre")}")
                ' Locations are read once and feed both origin and destination.
                Dim ubicaciones = ClienteApi.CartaPorteCatalogo("ubicaciones")
                Llenar(cOrigen, ubicaciones, "id", Function(r) $"{r("nombre")} ({r("cp")})")
                Llenar(cDestino, ubicaciones, "id", Function(r) $"{r("nombre")} ({r("cp")})")
                ' The first location with propia = True, with DBNull counted as False, becomes the
                ' default origin; the key is compared as a string because Llenar stores string
                ' keys.
                Dim propia = ubicaciones.AsEnumerable().FirstOrDefault(Function(r) Not IsDBNull(r("propia")) AndAlso Convert.ToBoolean(r("propia")))
                If propia IsNot Nothing Then cOrigen.SelectedValue = Convert.ToString(propia("id"))
                Llenar(cMercancia, ClienteApi.CartaPorteCatalogo("mercancias"), "id", Function(r) Convert.ToString(r("descripcion")))
            Catch ex As Exception
                ' A catalog failure is shown inside the dialog, and the dialog still opens with
                ' whatever combos loaded.
                aviso.Text = ex.Message
            End Try
            Dim armada As CartaPorteDTO = Nothing
            AddHandler bGuardar.Click,
                Sub()
                    ' Val of the string key turns a missing or empty selection into 0 and "12"
                    ' into 12, so one <= 0 test covers "nothing chosen".
                    Dim id = Function(c As ComboBox) CInt(Val(Convert.ToString(c.SelectedValue)))
                    If id(cVehiculo) <= 0 OrElse id(cChofer) <= 0 Then aviso.Text = "Elige la unidad y el chofer." : Return
                    If Convert.ToString(cReceptor.SelectedValue) = "" Then aviso.Text = "Elige el receptor (a quien se factura el flete)." : Return
                    If id(cOrigen) <= 0 OrElse id(cDestino) <= 0 Then aviso.Text = "Elige el origen y el destino." : Return
                    ' Compares location ids: picking the same location for both is refused.
                    If id(cOrigen) = id(cDestino) Then aviso.Text = "El origen y el destino no pueden ser el mismo domicilio." : Return
                    If id(cMercancia) <= 0 OrElse nPeso.Value <= 0 Then aviso.Text = "Elige la mercancia y escribe su peso." : Return
                    Try
                        ' Only a successful call sets armada and closes the dialog with OK; an
                        ' error stays visible and the dialog stays open for another try.
                        armada = ClienteApi.CartaPorteNueva(New CartaPorteNuevaRequestDTO With {.VehiculoId = id(cVehiculo), .ChoferId = id(cChofer),
                            .ReceptorRfc = Convert.ToString(cReceptor.SelectedValue), .OrigenId = id(cOrigen), .DestinoId = id(cDestino),
                            .MercanciaId = id(cMercancia), .PesoKg = nPeso.Value})
                        d.DialogResult = DialogResult.OK
                    Catch ex As Exception
                        aviso.Text = ex.Message
                    End Try
                End Sub
            TemaVisual.AplicarTema(d)
            ' Both conditions are needed: OK plus a created carta. Closing the dialog any other
            ' way changes nothing.
            If d.ShowDialog(Me) <> DialogResult.OK OrElse armada Is Nothing Then Return
            ' The list is reloaded before opening the ficha so the new carta appears, and again
            ' after it to reflect anything done there.
            Cargar()
            Avisar("Carta porte armada.", False)
            CartaPorteFichaForm.Abrir(Me, armada.Id)
            Cargar()
        End Using
    End Sub

    ''' <summary>
    ''' Binds a list of (key, text) pairs: Key holds the columnaId value as a string and Value holds
    ''' the text the lambda builds; DropDownList stops free text.
    ''' </summary>
    Private Shared Sub Llenar(cbo As ComboBox, dt As DataTable, columnaId As String, texto As Func(Of DataRow, String))
        cbo.DropDownStyle = ComboBoxStyle.DropDownList
        cbo.DisplayMember = "Value"
        cbo.ValueMember = "Key"
        cbo.DataSource = dt.AsEnumerable().Select(Function(r) New KeyValuePair(Of String, String)(Convert.ToString(r(columnaId)), texto(r))).ToList()
    End Sub

    ''' <summary>Carta desde remisiones: se eligen las remisiones, la unidad y el chofer.</summary>
    Public Sub DesdeRemisiones()
        ' Unit and driver are chosen in this panel, which is placed in the footer of the shared
        ' remission dialog.
        Dim extra As New FlowLayoutPanel With {.Height = 36, .Dock = DockStyle.Bottom}
        Dim cVehiculo As New ComboBox With {.Width = 220}, cChofer As New ComboBox With {.Width = 220}
        extra.Controls.AddRange({New Label With {.Text = "Unidad", .AutoSize = True, .Margin = New Padding(4, 8, 2, 0)}, cVehiculo,
                                 New Label With {.Text = "Chofer", .AutoSize = True, .Margin = New Padding(8, 8, 2, 0)}, cChofer})
        Try
            Llenar(cVehiculo, ClienteApi.CartaPorteCatalogo("vehiculos"), "id", Function(r) $"{r("placa")} {r("eco")}")
            Llenar(cChofer, ClienteApi.CartaPorteCatalogo("choferes"), "id", Function(r) Convert.ToString(r("nombre")))
        Catch ex As Exception
            Avisar(ex.Message, True)
            ' Without the unit and driver lists the remission dialog is not opened.
            Return
        End Try
        Dim folios = SeleccionarRemisiones(Me, "Carta porte desde remisiones", "Armar", extra)
        If folios Is Nothing Then Return
        Try
            ' An unchosen unit or driver reaches the API as 0; there is no local check here, and
            ' any rejection is shown as an error.
            Dim c = ClienteApi.CartaPorteDesdeRemisiones(folios, CInt(Val(Convert.ToString(cVehiculo.SelectedValue))), CInt(Val(Convert.ToString(cChofer.SelectedValue))))
            Cargar()
            CartaPorteFichaForm.Abrir(Me, c.Id)
            Cargar()
        Catch ex As Exception
            Avisar(ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Elige remisiones sin embarque de los ultimos dias (/remisiones-disponibles). Devuelve sus
    ''' folios, o Nothing si se cancela. <paramref name="extra"/> (opcional) va al pie del dialogo.
    ''' </summary>
    Public Shared Function SeleccionarRemisiones(dueno As IWin32Window, titulo As String, textoBoton As String, extra As Control) As List(Of String)
        ' Shared so the ficha can reuse it; it returns the folio strings of the marked rows.
        Using d As New Form With {.Text = titulo, .Width = 900, .Height = 560, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False}
            Dim filtro As New TextBox With {.Name = "tFiltro", .Width = 200}
            ' Starts checked; toggling it reloads the list right away.
            Dim soloPorEnviar As New CheckBox With {.Text = "Solo sin embarque", .Checked = True, .AutoSize = True, .Margin = New Padding(8, 8, 0, 0)}
            Dim g As New DataGridView With {.Name = "gRemisiones", .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .RowHeadersVisible = False,
                                            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
            Dim aviso As New Label With {.AutoSize = True, .ForeColor = Color.Firebrick, .Margin = New Padding(8, 8, 0, 0)}
            Dim arriba As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 36}
            Dim bBuscar As New Button With {.Text = "Buscar", .AutoSize = True}
            arriba.Controls.AddRange({New Label With {.Text = "Buscar", .AutoSize = True, .Margin = New Padding(4, 8, 2, 0)}, filtro, bBuscar, soloPorEnviar, aviso})
            Dim abajo As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
            Dim bCancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .AutoSize = True}
            Dim bAceptar As New Button With {.Text = textoBoton, .Name = "bGuardar", .AutoSize = True}
            abajo.Controls.AddRange({bCancelar, bAceptar})
            d.Controls.Add(g)
            d.Controls.Add(arriba)
            If extra IsNot Nothing Then
                extra.Dock = DockStyle.Bottom
                d.Controls.Add(extra)
            End If
            d.Controls.Add(abajo)
            d.CancelButton = bCancelar
            Dim cargar = Sub()
                             Try
                                 ' Uses the filter text, the number 15 and the checkbox state;
                                 ' each search builds a new table, so earlier marks are lost.
                                 Dim dt = ClienteApi.CartaPorteRemisionesDisponibles(filtro.Text.Trim(), 15, soloPorEnviar.Checked)
                                 ' The mark column goes first and starts False for every row.
                                 Dim marca As New DataColumn("ligar", GetType(Boolean)) With {.DefaultValue = False}
                                 dt.Columns.Add(marca)
                                 marca.SetOrdinal(0)
                                 g.DataSource = dt
                                 ' Only the mark column can be edited.
                                 For Each c As DataGridViewColumn In g.Columns
                                     c.ReadOnly = c.Name <> "ligar"
                                 Next
                                 aviso.Text = ""
                             Catch ex As Exception
                                 aviso.Text = ex.Message
                             End Try
                         End Sub
            AddHandler bBuscar.Click, Sub() cargar()
            AddHandler soloPorEnviar.CheckedChanged, Sub() cargar()
            Dim elegidas As List(Of String) = Nothing
            AddHandler bAceptar.Click, Sub()
                                           ' Commits a pending checkbox edit; otherwise the last
                                           ' box clicked may not yet be in the DataTable when the
                                           ' rows are read.
                                           g.EndEdit()
                                           Dim dt = TryCast(g.DataSource, DataTable)
                                           If dt Is Nothing Then Return
                                           ' DBNull marks count as unmarked; the folio of each
                                           ' marked row is returned as a string.
                                           Dim l = dt.AsEnumerable().Where(Function(r) Not IsDBNull(r("ligar")) AndAlso CBool(r("ligar"))).
                                               Select(Function(r) Convert.ToString(r("folio"))).ToList()
                                           ' With nothing marked the dialog stays open.
                                           If l.Count = 0 Then aviso.Text = "Marca al menos una remision." : Return
                                           elegidas = l
                                           d.DialogResult = DialogResult.OK
                                       End Sub
            cargar()
            TemaVisual.AplicarTema(d)
            ' Cancel or closing the window returns Nothing, which callers take as "do nothing".
            If d.ShowDialog(dueno) <> DialogResult.OK Then Return Nothing
            Return elegidas
        End Using
    End Function

    ''' <summary>
    ''' Combo de opciones fijas (clave, texto) con la clave <paramref name="valor"/> elegida; la
    ''' clave elegida se lee en SelectedValue.
    ''' </summary>
    Public Shared Function ComboFijo(opciones As (Clave As String, Texto As String)(), valor As String) As ComboBox
        ' The combo holds the fixed (key, text) pairs; with Key as ValueMember, SelectedValue
        ' returns the key.
        Dim cbo As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Value", .ValueMember = "Key"}
        cbo.DataSource = opciones.Select(Function(o) New KeyValuePair(Of String, String)(o.Clave, o.Texto)).ToList()
        ' The selection is applied now and applied again whenever the combo gets a new binding
        ' context, such as when it is placed on a form, so the chosen key survives rebinding. A
        ' Nothing value becomes "".
        Dim elegir = Sub() cbo.SelectedValue = If(valor, "")
        AddHandler cbo.BindingContextChanged, Sub() elegir()
        elegir()
        Return cbo
    End Function

#End Region

#Region "Catalogos y altas"

    ''' <summary>Los catalogos de la carta porte, una pestaña cada uno, con sus altas y correcciones.</summary>
    Public Sub Catalogos()
        Using d As New Form With {.Text = "Catalogos de carta porte", .Width = 1100, .Height = 620, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False}
            Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
            Dim aviso As New Label With {.Dock = DockStyle.Bottom, .Height = 26, .ForeColor = Color.Firebrick}
            d.Controls.Add(tabs)
            d.Controls.Add(aviso)
            ' Seven tabs; only remolques, mercancias, ubicaciones and receptores get New and
            ' Correct buttons, and the rest are read-only.
            For Each cat In {("remolques", "Remolques"), ("mercancias", "Mercancias"), ("ubicaciones", "Destinos"), ("receptores", "Receptores"),
                             ("vehiculos", "Unidades"), ("choferes", "Choferes"), ("rutas", "Rutas")}
                Dim nombre = cat.Item1
                Dim tab = UiHelpers.NuevaPestana(tabs, cat.Item2)
                Dim g As New DataGridView With {.Name = "g" & nombre, .Dock = DockStyle.Fill}
                modNominaUi.PrepararGrid(g)
                g.Dock = DockStyle.Fill
                Dim barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 36}
                tab.Controls.Add(g)
                tab.Controls.Add(barra)
                ' Each tab's reload captures that iteration's catalog name and grid, and errors go
                ' to the dialog's shared status label.
                Dim recargar = Sub()
                                   Try
                                       g.DataSource = ClienteApi.CartaPorteCatalogo(nombre)
                                       aviso.Text = ""
                                   Catch ex As Exception
                                       aviso.Text = ex.Message
                                   End Try
                               End Sub
                ' The row behind the current grid row, or Nothing when no row is current or it is
                ' not bound to a DataRowView.
                Dim fila = Function() If(g.CurrentRow Is Nothing, Nothing, TryCast(g.CurrentRow.DataBoundItem, DataRowView)?.Row)
                ' The alta function receives Nothing for a new record or the current row for a
                ' correction, and returns True when something was saved.
                Dim alta As Func(Of DataRow, Boolean) = Nothing
                Select Case nombre
                    Case "remolques"
                        ' A new trailer starts blank with id 0; a correction passes the row's
                        ' plate, subtype and id.
                        alta = Function(r) If(r Is Nothing, CapturarRemolque(d, "", "", 0),
                                              CapturarRemolque(d, Convert.ToString(r("placa")), Convert.ToString(r("subtipo")), Convert.ToInt32(r("id"))))
                    Case "mercancias"
                        alta = Function(r) CapturarMercancia(d, r)
                    Case "ubicaciones"
                        ' Only the id goes along; CapturarUbicacion reads the current values from
                        ' the API itself.
                        alta = Function(r) CapturarUbicacion(d, If(r Is Nothing, 0, Convert.ToInt32(r("id"))))
                    Case "receptores"
                        ' A correction rebuilds the receptor DTO from the row's columns; Nothing
                        ' lets CapturarReceptor apply its defaults.
                        alta = Function(r) CapturarReceptor(d, If(r Is Nothing, Nothing, New ReceptorCartaPorteDTO With {
                            .Rfc = Convert.ToString(r("rfc")), .Nombre = Convert.ToString(r("nombre")), .Regimen = Convert.ToString(r("regimen")),
                            .CodigoPostal = Convert.ToString(r("cp")), .UsoCfdi = Convert.ToString(r("uso"))}))
                End Select
                If alta IsNot Nothing Then
                    Dim bNuevo As New Button With {.Text = "Nuevo", .Name = "bNuevo_" & nombre, .AutoSize = True}
                    Dim bEditar As New Button With {.Text = "Corregir", .Name = "bEditar_" & nombre, .AutoSize = True}
                    Dim accion = alta
                    ' The tab is reloaded only when the capture reports a save.
                    AddHandler bNuevo.Click, Sub() If accion(Nothing) Then recargar()
                    AddHandler bEditar.Click, Sub()
                                                  Dim r = fila()
                                                  If r Is Nothing Then aviso.Text = "Elige el renglon que vas a corregir." : Return
                                                  If accion(r) Then recargar()
                                              End Sub
                    barra.Controls.AddRange({bNuevo, bEditar})
                Else
                    ' The catalogs without captures only get a note about where their data comes
                    ' from.
                    barra.Controls.Add(New Label With {.Text = If(nombre = "rutas", "Las rutas se aprenden al timbrar.", "Se capturan en Logistica."), .AutoSize = True, .Margin = New Padding(6, 10, 0, 0)})
                End If
                ' Every tab is loaded before the dialog appears, one API call per catalog.
                recargar()
            Next
            TemaVisual.AplicarTema(d)
            d.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Dialogo de alta o correccion: una caja por campo (nombre, etiqueta, valor) y Guardar, que
    ''' llama a <paramref name="guardar"/> con lo capturado; un mensaje de vuelta es el error y el
    ''' dialogo sigue abierto. Devuelve True si se guardo.
    ''' </summary>
    Private Shared Function Capturar(dueno As IWin32Window, titulo As String, campos As (Nombre As String, Etiqueta As String, Valor As String)(),
                                     guardar As Func(Of Dictionary(Of String, String), String)) As Boolean
        ' The height follows the number of fields: y starts at 15 and grows by 32 per field, and
        ' the client area is y + 80. With 6 fields, y = 207, the buttons sit at 247 and the height
        ' is 287.
        Using d As New Form With {.Text = titulo, .Width = 560, .StartPosition = FormStartPosition.CenterParent,
                                  .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False}
            Dim cajas As New Dictionary(Of String, TextBox)
            Dim y = 15
            For Each c In campos
                Dim t As New TextBox With {.Name = c.Nombre, .Text = If(c.Valor, "")}
                UiHelpers.AgregarCampo(d, c.Etiqueta, 15, y, t, 360, 24, 140)
                ' Values are later read by each field's Nombre, so every field needs a unique
                ' name.
                cajas(c.Nombre) = t
                y += 32
            Next
            Dim aviso As New Label With {.Name = "lblAviso", .Left = 15, .Top = y, .Width = 510, .Height = 36, .ForeColor = Color.Firebrick}
            Dim bGuardar As New Button With {.Text = "Guardar", .Name = "bGuardar", .Left = 320, .Top = y + 40, .Width = 100, .Height = 30}
            Dim bCancelar As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Left = 428, .Top = y + 40, .Width = 100, .Height = 30}
            d.Controls.AddRange({aviso, bGuardar, bCancelar})
            d.ClientSize = New Size(545, y + 80)
            d.CancelButton = bCancelar
            AddHandler bGuardar.Click, Sub()
                                           Dim mensajeError As String
                                           Try
                                               ' Every value is trimmed. An exception from guardar
                                               ' is shown just like a returned message.
                                               mensajeError = guardar(cajas.ToDictionary(Function(k) k.Key, Function(k) k.Value.Text.Trim()))
                                           Catch ex As Exception
                                               mensajeError = ex.Message
                                           End Try
                                           ' Nothing or "" means saved, which closes the dialog
                                           ' with OK; any other text stays on screen with the
                                           ' dialog still open.
                                           If String.IsNullOrEmpty(mensajeError) Then d.DialogResult = DialogResult.OK Else aviso.Text = mensajeError
                                       End Sub
            TemaVisual.AplicarTema(d)
            Return d.ShowDialog(dueno) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' id &gt; 0 corrects that trailer and 0 adds one; plate and subtype are saved upper-case, and
    ''' the subtype may be left blank.
    ''' </summary>
    Public Shared Function CapturarRemolque(dueno As IWin32Window, placa As String, subtipo As String, id As Integer) As Boolean
        Return Capturar(dueno, If(id > 0, "Corregir remolque", "Nuevo remolque"),
            {("tPlaca", "Placa", placa), ("tSubtipo", "Subtipo SAT (CTR...)", subtipo)},
            Function(v)
                If v("tPlaca") = "" Then Return "Falta la placa del remolque."
                ClienteApi.CartaPorteGuardarRemolque(v("tPlaca").ToUpperInvariant(), v("tSubtipo").ToUpperInvariant(), id)
                Return ""
            End Function)
    End Function

    ''' <summary>Alta (fila Nothing) o correccion de una mercancia del catalogo.</summary>
    Public Shared Function CapturarMercancia(dueno As IWin32Window, fila As DataRow) As Boolean
        ' Gives "" when there is no row or the column is missing, so partial catalog tables still
        ' open the form.
        Dim v0 = Function(c As String) If(fila Is Nothing OrElse Not fila.Table.Columns.Contains(c), "", Convert.ToString(fila(c)))
        Return Capturar(dueno, If(fila Is Nothing, "Nueva mercancia", "Corregir mercancia"),
            {("tDescripcion", "Descripcion", v0("descripcion")), ("tClaveSat", "Clave SAT", If(fila Is Nothing, "01010101", v0("clave_sat"))),
             ("tUnidad", "Unidad SAT", If(fila Is Nothing, "KGM", v0("unidad"))), ("tEmbalaje", "Embalaje", v0("embalaje")),
             ("tPeligroso", "Clave material peligroso", v0("clave_peligroso")), ("tArticulos", "Articulos (claves, con comas)", v0("articulos"))},
            Function(v)
                If v("tDescripcion") = "" Then Return "Falta la descripcion."
                If v("tClaveSat") = "" Then Return "Falta la clave SAT (bienes transportados)."
                ClienteApi.CartaPorteGuardarMercancia(New MercanciaCatalogoCartaPorteDTO With {
                    .Id = If(fila Is Nothing, 0, Convert.ToInt32(fila("id"))), .Descripcion = v("tDescripcion"), .ClaveSat = v("tClaveSat"),
                    .ClaveUnidad = If(v("tUnidad") = "", "KGM", v("tUnidad").ToUpperInvariant()), .Embalaje = v("tEmbalaje"),
                    .MaterialPeligroso = v("tPeligroso") <> "", .ClaveMaterialPeligroso = v("tPeligroso"), .Articulos = v("tArticulos")})
                Return ""
            End Function)
    End Function

    ''' <summary>Alta (id 0) o correccion de un destino; estado y municipio los pone el servidor con el codigo postal.</summary>
    Public Shared Function CapturarUbicacion(dueno As IWin32Window, id As Integer) As Boolean
        Dim actual As DataRow = Nothing
        ' Re-reads the whole location catalog and filters by id; if the id is not found, every
        ' field starts blank as for a new one.
        If id > 0 Then actual = ClienteApi.CartaPorteCatalogo("ubicaciones").Select("id = " & id).FirstOrDefault()
        Dim v0 = Function(c As String) If(actual Is Nothing, "", Convert.ToString(actual(c)))
        Return Capturar(dueno, If(id > 0, "Corregir destino", "Nuevo destino"),
            {("tRfc", "RFC", v0("rfc")), ("tNombre", "Nombre", v0("nombre")), ("tCp", "Codigo postal", v0("cp")),
             ("tCalle", "Calle", v0("calle")), ("tNumero", "Numero exterior", ""), ("tColonia", "Colonia (clave SAT)", "")},
            Function(v)
                Dim rfc = v("tRfc").ToUpperInvariant()
                ' RFC is upper-cased and must be 12 or 13 characters; the postal code must be
                ' exactly 5 characters.
                If rfc.Length <> 12 AndAlso rfc.Length <> 13 Then Return "El RFC debe tener 12 o 13 caracteres."
                If v("tCp").Length <> 5 Then Return "El codigo postal es de 5 digitos."
                Dim nombre = v("tNombre")
                If nombre = "" Then
                    ' Sin nombre capturado se toma el del receptor (o cliente) con ese RFC.
                    Dim r = ClienteApi.CartaPorteCatalogo("receptores").Select("rfc = '" & rfc.Replace("'", "''") & "'").FirstOrDefault()
                    If r Is Nothing Then Return "Falta el nombre del remitente o destinatario."
                    nombre = Convert.ToString(r("nombre"))
                End If
                ' UbicacionId 0 adds a location; any other value corrects that one.
                ClienteApi.CartaPorteGuardarUbicacion(New UbicacionCartaPorteDTO With {.UbicacionId = id, .Rfc = rfc, .Nombre = nombre,
                    .CodigoPostal = v("tCp"), .Calle = v("tCalle"), .NumeroExterior = v("tNumero"), .Colonia = v("tColonia")})
                Return ""
            End Function)
    End Function

    ''' <summary>Alta (Nothing) o correccion de un receptor; uno nuevo toma regimen 601 y uso G03.</summary>
    Public Shared Function CapturarReceptor(dueno As IWin32Window, receptor As ReceptorCartaPorteDTO) As Boolean
        ' For a correction the passed DTO supplies the initial values; for a new receptor the
        ' fields start with these two defaults.
        Dim r = If(receptor, New ReceptorCartaPorteDTO With {.Regimen = "601", .UsoCfdi = "G03"})
        Return Capturar(dueno, If(receptor Is Nothing, "Nuevo receptor", "Corregir receptor"),
            {("tRfc", "RFC", r.Rfc), ("tNombre", "Nombre (sin S.A. de C.V.)", r.Nombre), ("tRegimen", "Regimen fiscal", r.Regimen),
             ("tCp", "CP fiscal", r.CodigoPostal), ("tUso", "Uso del CFDI", r.UsoCfdi)},
            Function(v)
                Dim rfc = v("tRfc").ToUpperInvariant()
                If rfc.Length <> 12 AndAlso rfc.Length <> 13 Then Return "El RFC debe tener 12 o 13 caracteres."
                If v("tNombre") = "" Then Return "Falta el nombre (como viene en la constancia de situacion fiscal, sin S.A. de C.V.)."
                If v("tCp").Length <> 5 Then Return "El codigo postal fiscal es de 5 digitos."
                ClienteApi.CartaPorteGuardarReceptor(New ReceptorCartaPorteDTO With {.Rfc = rfc, .Nombre = v("tNombre"),
                    .Regimen = If(v("tRegimen") = "", "601", v("tRegimen")), .CodigoPostal = v("tCp"), .UsoCfdi = If(v("tUso") = "", "G03", v("tUso").ToUpperInvariant())})
                Return ""
            End Function)
    End Function

#End Region

    ''' <summary>La configuracion de la carta porte (serie, flete, articulos e impuestos), en una rejilla de propiedades.</summary>
    Public Sub Configuracion()
        ' If reading the configuration fails, only the error is shown and no editor opens.
        Dim conf As ConfiguracionCartaPorteDTO
        Try
            conf = ClienteApi.CartaPorteConfiguracion()
        Catch ex As Exception
            Avisar(ex.Message, True)
            Return
        End Try
        Using d As New Form With {.Text = "Configuracion de carta porte", .Width = 620, .Height = 600, .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False}
            ' The PropertyGrid edits conf itself, so Guardar sends that same edited object;
            ' closing without saving just drops the local copy that was read.
            Dim pg As New PropertyGrid With {.Name = "pgConfiguracion", .Dock = DockStyle.Fill, .SelectedObject = conf, .ToolbarVisible = False}
            Dim aviso As New Label With {.AutoSize = True, .ForeColor = Color.Firebrick, .Margin = New Padding(8, 10, 0, 0)}
            Dim abajo As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40}
            Dim bGuardar As New Button With {.Text = "Guardar", .Name = "bGuardar", .AutoSize = True}
            abajo.Controls.AddRange({bGuardar, aviso})
            d.Controls.Add(pg)
            d.Controls.Add(abajo)
            AddHandler bGuardar.Click, Sub()
                                           Try
                                               ClienteApi.CartaPorteGuardarConfiguracion(conf)
                                               d.DialogResult = DialogResult.OK
                                           Catch ex As Exception
                                               ' A failed save keeps the dialog open with the error
                                               ' and the edits.
                                               aviso.Text = ex.Message
                                           End Try
                                       End Sub
            If d.ShowDialog(Me) = DialogResult.OK Then Avisar("Configuracion guardada.", False)
        End Using
    End Sub
End Class
