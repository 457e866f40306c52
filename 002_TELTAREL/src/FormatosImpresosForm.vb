' Lets the user design the letter-size printed formats by editing one template JSON tree, held
' parsed in plantilla. The server supplies the list of formats, each format's JSON definition and
' the field vocabulary for its family. The section list, property grid, list grid, style controls
' and raw JSON tab all write straight into that tree. Each edit calls Cambio, which refreshes the
' JSON text, and PintarTodo repaints every view from the tree; pintando is raised during repaints
' so that the events fired while filling controls are not taken as user edits. Sections and rows
' marked obligatorio keep their locked keys, their check state and their place. Preview sends the
' unsaved tree to the server, and saving or going back to factory reloads from it.
Imports System.Text.Json.Nodes
Imports System.Text.Json

''' <summary>Pantalla de DISEÑO de los formatos impresos: es la maqueta de cada papel de hoja carta (la representación impresa del CFDI, el recibo y los demás papeles). El papel lo llena el sistema con los datos REALES al imprimir, así que aquí se marca dónde va cada cosa y cómo se arma, sin texto falso.
''' Tres formas de editarlo: (1) casillas (se prenden o apagan secciones y se ponen los datos de cada una), (2) el orden (subir y bajar), y (3) el JSON directo de la plantilla. La «Vista previa (PDF)» usa el documento que se elija (F9), con lo editado sin guardar.</summary>
Public Class FormatosImpresosForm

    ''' <summary>
    ''' Formats as the server returned them; their order matches lstFormatos item by item, so the
    ''' selected list index is used to find the chosen format's code.
    ''' </summary>
    Private lista As New List(Of FormatoImpresoPos.FormatoListaDTO)
    ''' <summary>
    ''' Field vocabulary for the current family; its indexes match the lines of lstCampos, which
    ''' InsertarCampo relies on to pick the field name.
    ''' </summary>
    Private campos As New List(Of OrigenDatosDocumentoPos.CampoVocabularioDTO)
    ''' <summary>
    ''' Parsed template being edited; it stays Nothing until a format opens, which is why Cambio,
    ''' ElegirDocumento, VistaPrevia and Guardar check it first.
    ''' </summary>
    Private plantilla As JsonObject
    ''' <summary>
    ''' Code of the open format; Cargar uses it to reselect the same format after a reload, and
    ''' Guardar, VolverAFabrica and the preview file name use it too.
    ''' </summary>
    Private codigo As String = ""
    ''' <summary>
    ''' Catalog document used for the preview; 0 while none is chosen, and it is reset on opening a
    ''' format or choosing an XML file.
    ''' </summary>
    Private documentoId As Long
    ''' <summary>
    ''' Key of the chosen sample document; when empty it is sent to the preview as Nothing.
    ''' </summary>
    Private claveMuestra As String = ""
    ''' <summary>
    ''' True while controls are being filled from the tree; the handlers return early then, so
    ''' repainting neither writes back into the tree nor marks changes.
    ''' </summary>
    Private pintando As Boolean
    ''' <summary>
    ''' Last text box the user typed in, either a grid cell editor or the JSON box; InsertarCampo
    ''' types the field placeholder into it.
    ''' </summary>
    Private ultimoEditor As TextBox
    ' XML de un CFDI timbrado elegido como muestra para la vista previa; «» para documentos normales.
    Private xmlMuestra As String = ""
    ' Familia con la que se armaron los campos del panel; el vocabulario depende de la familia, así que se vuelve a pedir en cuanto cambia.
    Private familiaCampos As String = Nothing

    ' Lo que el SAT pide en la plantilla no se cambia (exactitud de la representación impresa): se marca 🔒 y sus valores quedan de solo lectura. Esta lista se usa en varios puntos de la edición.
    Private Shared ReadOnly ClavesBloqueadas() As String = {
        "valor", "campo", "detalle", "lista", "activo", "tipo",
        "obligatorio", "subrenglon"}

    ' Nombre en cristiano del tipo de sección, para la lista.
    Private Shared ReadOnly NombresSeccion As New Dictionary(Of String, String) From {
        {"encabezado", "Encabezado"},
        {"contraparte", "Cliente / proveedor"},
        {"partidas", "Partidas (tabla)"},
        {"totales", "Totales"},
        {"bandaTotal", "Banda de total"},
        {"texto", "Texto"},
        {"firmas", "Firmas"},
        {"pie", "Pie de página"},
        {"datos", "Datos en columnas"},
        {"sellos", "Sellos del SAT (QR, cadena, sellos)"},
        {"rayado", "Renglones para escribir a mano"}}

    Public Sub New()
        Text = "Formatos impresos (hoja carta)"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1300, 800)
        Size = New Size(1500, 880)
        KeyPreview = True
        ' Controls and their handlers must exist before Cargar runs, because the selection Cargar
        ' sets fires SelectedIndexChanged and opens that format.
        Construir()
        Cargar()
        ' Runs after Construir and Cargar, so the controls already exist when the theme is
        ' applied.
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
        ConteoGrid.NoAplica(Me)
    End Sub

    ' --- Armado del formulario ---------------------------------------------------------------

    Private Sub Construir()
        ' Columna izquierda: los formatos y las secciones de la plantilla con sus acciones.
        Dim grupo As New GroupBox With {.Text = "Formato y secciones"}
        grupo.SetBounds(12, 12, 330, 820)
        grupo.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        lstFormatos.SetBounds(10, 22, 310, 130)
        ' Ignored while pintando so that clearing and refilling the list in Cargar does not open
        ' formats partway through the fill.
        AddHandler lstFormatos.SelectedIndexChanged, Sub() If Not pintando Then AbrirSeleccionado()
        lstSecciones.SetBounds(10, 160, 270, 250)
        ' Ignored during repaint, because PintarTodo sets the selection itself and then calls
        ' PintarPropiedades once.
        AddHandler lstSecciones.SelectedIndexChanged, Sub() If Not pintando Then PintarPropiedades()
        ' SeccionMarcada checks pintando itself, since adding checked items during a repaint can
        ' also raise ItemCheck.
        AddHandler lstSecciones.ItemCheck, AddressOf SeccionMarcada
        Dim btnArriba As New Button With {.Text = "↑", .Left = 286, .Top = 160, .Width = 34}
        Dim btnAbajo As New Button With {.Text = "↓", .Left = 286, .Top = 194, .Width = 34}
        ' The offset is the direction within the sections array: -1 swaps with the previous
        ' section and +1 with the next.
        AddHandler btnArriba.Click, Sub() MoverSeccion(-1)
        AddHandler btnAbajo.Click, Sub() MoverSeccion(1)
        Dim btnTexto As New Button With {.Text = "+ Texto", .Left = 10, .Top = 416, .Width = 90}
        Dim btnQuitarTexto As New Button With {.Text = "Quitar texto", .Left = 106, .Top = 416, .Width = 100}
        AddHandler btnTexto.Click, AddressOf AgregarTexto
        AddHandler btnQuitarTexto.Click, AddressOf QuitarTexto
        Dim lblCampos As New Label With {.Text = "Campos (doble clic: se pone en la celda o texto que se esta editando)", .Left = 10, .Top = 452, .Width = 310, .Height = 30}
        lstCampos.SetBounds(10, 484, 310, 326)
        lstCampos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler lstCampos.DoubleClick, AddressOf InsertarCampo
        grupo.Controls.AddRange(New Control() {lstFormatos, lstSecciones, btnArriba, btnAbajo,
                                               btnTexto, btnQuitarTexto,
                                               lblCampos, lstCampos})
        Controls.Add(grupo)

        ' Panel principal: pestañas de propiedades (con las listas) y JSON; debajo, el documento con el
        ' que se ve «en vivo» y las acciones generales.
        Dim tabs As New TabControl With {.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        tabs.SetBounds(354, 12, 1120, 718)
        Controls.Add(tabs)
        Dim pagProps = UiHelpers.NuevaPestana(tabs, "Propiedades")
        Dim pagJson = UiHelpers.NuevaPestana(tabs, "Plantilla completa (JSON)")

        ' "Página y estilo": lo que manda a TODA la plantilla.
        Dim gbPagina As New GroupBox With {.Text = "Página y estilo (toda la plantilla)"}
        gbPagina.SetBounds(8, 8, pagProps.ClientSize.Width - 16, 64)
        gbPagina.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        btnAcento.SetBounds(12, 24, 150, 28)
        btnSuave.SetBounds(170, 24, 150, 28)
        AddHandler btnAcento.Click, Sub() ElegirColor("acento", btnAcento)
        AddHandler btnSuave.Click, Sub() ElegirColor("acentoSuave", btnSuave)
        UiHelpers.AgregarCampo(gbPagina, "Letra (pt)", 340, 28, nudTamano, 70, 24, UiHelpers.AnchoLabelEstandar)
        UiHelpers.AgregarCampo(gbPagina, "Margen (pt)", 540, 28, nudMargen, 70, 24, UiHelpers.AnchoLabelEstandar)
        ' Stores the font size as a double in estilo.tamano, creating estilo if it is missing; it
        ' is skipped during repaint so that PintarTodo setting the value does not count as a
        ' change.
        AddHandler nudTamano.ValueChanged, Sub()
                                               If Not pintando Then
                                                   Estilo()("tamano") = CDbl(nudTamano.Value)
                                                   Cambio()
                                               End If
                                           End Sub
        ' Same as the font size, but for pagina.margen.
        AddHandler nudMargen.ValueChanged, Sub()
                                               If Not pintando Then
                                                   Pagina()("margen") = CDbl(nudMargen.Value)
                                                   Cambio()
                                               End If
                                           End Sub
        gbPagina.Controls.AddRange(New Control() {btnAcento, btnSuave})
        pagProps.Controls.Add(gbPagina)

        ' "Propiedades" de lo seleccionado: la grilla Propiedad-Valor más las listas
        ' (datos, líneas, columnas, renglones, firmas) con su tabla propia.
        Dim gbProps As New GroupBox With {.Text = "Valores de la sección"}
        gbProps.SetBounds(8, 80, 520, pagProps.ClientSize.Height - 88)
        gbProps.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        ConfigurarGrid(gridProps)
        gridProps.SetBounds(10, 22, 500, gbProps.Height - 32)
        gridProps.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' PropEditada reads the key from cell 0, so this column is read-only and keys can't be
        ' renamed here.
        gridProps.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "prop", .HeaderText = "Propiedad", .ReadOnly = True, .FillWeight = 35})
        gridProps.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "valor", .HeaderText = "Valor", .FillWeight = 65})
        AddHandler gridProps.CellEndEdit, AddressOf PropEditada
        ' Both grids report their cell editor so a double-clicked field can be typed into the cell
        ' being edited.
        AddHandler gridProps.EditingControlShowing, AddressOf RecordarEditor
        gbProps.Controls.Add(gridProps)
        pagProps.Controls.Add(gbProps)

        Dim gbListas As New GroupBox With {.Text = "Listas de la sección (datos, líneas, columnas, renglones, firmas)"}
        gbListas.SetBounds(536, 80, pagProps.ClientSize.Width - 544, pagProps.ClientSize.Height - 88)
        gbListas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        lstListas.SetBounds(10, 22, 140, 120)
        ' Switching lists repaints only the list grid; the property grid stays as it is.
        AddHandler lstListas.SelectedIndexChanged, Sub() If Not pintando Then PintarLista()
        Dim btnAgregar As New Button With {.Text = "+ Agregar", .Left = 10, .Top = 150, .Width = 140}
        Dim btnQuitar As New Button With {.Text = "Quitar renglón", .Left = 10, .Top = 184, .Width = 140}
        Dim btnSubir As New Button With {.Text = "Subir", .Left = 10, .Top = 218, .Width = 68}
        Dim btnBajar As New Button With {.Text = "Bajar", .Left = 82, .Top = 218, .Width = 68}
        AddHandler btnAgregar.Click, Sub() ListaAgregar()
        AddHandler btnQuitar.Click, Sub() ListaQuitar()
        AddHandler btnSubir.Click, Sub() ListaMover(-1)
        AddHandler btnBajar.Click, Sub() ListaMover(1)
        ConfigurarGrid(gridLista)
        gridLista.SetBounds(160, 22, gbListas.Width - 170, gbListas.Height - 32)
        gridLista.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        AddHandler gridLista.CellEndEdit, AddressOf ListaEditada
        AddHandler gridLista.EditingControlShowing, AddressOf RecordarEditor
        gbListas.Controls.AddRange(New Control() {lstListas, btnAgregar, btnQuitar, btnSubir, btnBajar, gridLista})
        pagProps.Controls.Add(gbListas)

        ' Pestaña JSON: la plantilla completa, editable; «Aplicar» la lleva a las pestañas.
        txtJson.SetBounds(8, 8, pagJson.ClientSize.Width - 16, pagJson.ClientSize.Height - 52)
        txtJson.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Dim btnAplicarJson As New Button With {.Text = "Aplicar el JSON", .Width = 140, .Height = 30}
        btnAplicarJson.Location = New Point(8, pagJson.ClientSize.Height - 38)
        btnAplicarJson.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnAplicarJson.Click, AddressOf AplicarJson
        ' The JSON box has no editing-control event, so entering it registers it as the target for
        ' field insertion.
        AddHandler txtJson.Enter, Sub() ultimoEditor = txtJson
        pagJson.Controls.AddRange(New Control() {txtJson, btnAplicarJson})

        ' Barra inferior: el documento muestra y las acciones generales.
        Dim gbDoc As New GroupBox With {.Text = "Documento de muestra y acciones"}
        gbDoc.SetBounds(354, 736, 1120, 96)
        gbDoc.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        UiHelpers.AgregarCampo(gbDoc, "Ver con", 12, 30, txtDocumento, 380, 24, UiHelpers.AnchoLabelEstandar)
        Dim btnElegir = modBusquedaRapida.CrearBotonBusqueda("Elegir un documento real (F9)")
        btnElegir.SetBounds(txtDocumento.Right + 4, 28, 32, 26)
        AddHandler btnElegir.Click, Sub() ElegirDocumento()
        btnPrevia.Location = New Point(btnElegir.Right + 12, 26)
        AddHandler btnPrevia.Click, Sub() VistaPrevia()
        ' The XML button is placed from the preview button's right edge, and the report-font
        ' button from the XML button's, so the row flows left to right.
        btnXml.Location = New Point(btnPrevia.Right + 6, 26)
        AddHandler btnXml.Click, Sub() ElegirXml()
        ' El estado ocupa todo el ancho en su propio renglón, debajo del documento y de los botones,
        ' para que el texto quede completo.
        lblEstado.SetBounds(12, 58, gbDoc.Width - 24, 32)
        lblEstado.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        btnFabrica.Location = New Point(gbDoc.Width - 350, 26)
        btnGuardar.Location = New Point(gbDoc.Width - 202, 26)
        btnFabrica.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        btnGuardar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnFabrica.Click, AddressOf VolverAFabrica
        Dim btnLetraReportes As New Button With {.Text = "Letra de los reportes...", .Width = 180, .Height = 30, .Location = New Point(btnXml.Right + 12, 26)}
        AddHandler btnLetraReportes.Click, Sub() EditarLetraReportes()
        gbDoc.Controls.AddRange(New Control() {btnElegir, btnPrevia, btnXml, btnLetraReportes, lblEstado, btnFabrica, btnGuardar})
        Controls.Add(gbDoc)

        ' Placeholder until a format opens; AbrirSeleccionado replaces it with a text that depends
        ' on the family.
        txtDocumento.Text = "(el más reciente de este tipo)"
        AddHandler txtDocumento.Click, Sub() ElegirDocumento()
    End Sub

    ''' <summary>Letra que cargan los reportes impresos (PDFs): fuente, título, encabezados de columna y celdas.</summary>
    Private Sub EditarLetraReportes()
        Dim act As EstiloImpresionDTO
        Try
            ' Reads the current report style first; if that fails the dialog is never shown, so
            ' nothing can be saved over values that could not be read.
            act = ClienteApi.ObtenerEstiloReportes()
        Catch ex As Exception
            MessageBox.Show("No se pudo leer el estilo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Using frm As New Form With {.Text = "Letra de los reportes impresos", .StartPosition = FormStartPosition.CenterParent, .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False, .MinimizeBox = False, .ClientSize = New Size(460, 250)}
            Dim cbFuente As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
            For Each fam In FontFamily.Families
                ' Only families with both a regular and a bold style are offered, since reports
                ' use both weights.
                If fam.IsStyleAvailable(FontStyle.Regular) AndAlso fam.IsStyleAvailable(FontStyle.Bold) Then cbFuente.Items.Add(fam.Name)
            Next
            ' A saved font that is not installed here is inserted at the top, so it stays selected
            ' and is sent back unchanged if the user saves.
            If Not cbFuente.Items.Contains(act.Fuente) Then cbFuente.Items.Insert(0, act.Fuente)
            cbFuente.SelectedItem = act.Fuente
            ' The saved size is clamped to 6–20 before it is assigned, because NumericUpDown
            ' throws on an out-of-range value; a saved 24 shows and saves as 20.
            Dim mkTamano As Func(Of Decimal, NumericUpDown) = Function(v) New NumericUpDown With {.Minimum = 6, .Maximum = 20, .DecimalPlaces = 1, .Increment = CDec(0.5), .Value = Math.Max(6D, Math.Min(20D, v))}
            Dim nudTit = mkTamano(act.TamanoTitulo)
            Dim nudEnc = mkTamano(act.TamanoEncabezado)
            Dim nudCel = mkTamano(act.TamanoCelda)
            UiHelpers.AgregarCampo(frm, "Letra", 16, 20, cbFuente, 260, 24, 150)
            UiHelpers.AgregarCampo(frm, "Titulo (pt)", 16, 60, nudTit, 80, 24, 150)
            UiHelpers.AgregarCampo(frm, "Encabezados (pt)", 16, 96, nudEnc, 80, 24, 150)
            UiHelpers.AgregarCampo(frm, "Celdas (pt)", 16, 132, nudCel, 80, 24, 150)
            Dim btnOk As New Button With {.Text = "Guardar", .Left = 16, .Top = 180, .Width = 428, .Height = 48}
            AddHandler btnOk.Click, Sub()
                                        Try
                                            ClienteApi.GuardarEstiloReportes(New EstiloImpresionDTO With {
                                                .Fuente = Convert.ToString(cbFuente.SelectedItem),
                                                .TamanoTitulo = nudTit.Value,
                                                .TamanoEncabezado = nudEnc.Value,
                                                .TamanoCelda = nudCel.Value})
                                            ' DialogResult is set only after a successful save, so
                                            ' an error leaves the dialog open with the user's
                                            ' choices intact.
                                            frm.DialogResult = DialogResult.OK
                                        Catch bex As Exception
                                            MessageBox.Show(bex.Message, frm.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        End Try
                                    End Sub
            frm.Controls.Add(btnOk)
            TemaVisual.AplicarTema(frm)
            ' The status line changes only on OK; closing the dialog any other way leaves it as it
            ' was.
            If frm.ShowDialog(Me) = DialogResult.OK Then lblEstado.Text = "Letra de los reportes guardada: se usa en el siguiente reporte que se imprima."
        End Using
    End Sub

    Private Sub ConfigurarGrid(g As DataGridView)
        ' Users can't add or delete grid rows directly; rows come only from the buttons, which
        ' keeps each grid row at the same index as its array element.
        g.AllowUserToAddRows = False
        g.AllowUserToDeleteRows = False
        g.RowHeadersVisible = False
        g.SelectionMode = DataGridViewSelectionMode.CellSelect
        g.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' EditOnEnter opens the editor as soon as a cell is entered, so EditingControlShowing
        ' fires early and ultimoEditor is ready for a field double-click.
        g.EditMode = DataGridViewEditMode.EditOnEnter
    End Sub

    ' --- Datos: formatos, plantilla y campos ------------------------------------------------------

    ''' <summary>F9 sin tener que llegar a elegirlo: para poner a prueba la plantilla con datos reales al instante.</summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' F9 is caught at form level whatever control has focus; returning True stops the key from
        ' going any further.
        If keyData = Keys.F9 Then ElegirDocumento() : Return True
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub Cargar()
        Try
            ' The list is fetched before anything is cleared, so a failed request leaves the
            ' current list and selection untouched.
            lista = ClienteApi.ListarFormatosImpresos()
            pintando = True
            lstFormatos.Items.Clear()
            For Each f In lista
                ' Familia (CFDI · representación impresa) más el código, y quién manda: los de la
                ' empresa son la copia guardada; los de fábrica, el plano intacto.
                lstFormatos.Items.Add(f.FamiliaNombre &
                    If(f.Codigo = f.Familia, "", " · " & f.Codigo) &
                    If(f.Origen = "EMPRESA", "  (de esta empresa)", "  (de fábrica)"))
            Next
            ' Lowered before setting the selection so that this assignment does open the format.
            pintando = False
            Dim guardado As String = codigo
            Dim idx As Integer = lista.FindIndex(Function(x) String.Equals(x.Codigo, guardado, StringComparison.OrdinalIgnoreCase))
            ' Items.Clear already reset the selection to -1, so assigning the found index (or 0
            ' when the code is gone) always reopens the format with fresh server data; an empty
            ' list stays at -1.
            lstFormatos.SelectedIndex = If(idx >= 0, idx, If(lista.Count > 0, 0, -1))
        Catch ex As Exception
            ' Reset here too, or every later selection event would keep being ignored.
            pintando = False
            MessageBox.Show(Me, "No se pudieron leer los formatos: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AbrirSeleccionado()
        If lstFormatos.SelectedIndex < 0 Then Return
        Try
            Dim det = ClienteApi.ObtenerFormatoImpreso(lista(lstFormatos.SelectedIndex).Codigo)
            codigo = det.Codigo
            ' Assumes the definition's root is an object; any other root makes CType throw, which
            ' lands in the message below and leaves the previous tree in place.
            plantilla = CType(JsonNode.Parse(det.Definicion), JsonObject)
            ' The sample choices are cleared, so the preview goes back to the default the
            ' placeholder describes, the most recent record, until another is chosen.
            documentoId = 0
            claveMuestra = ""
            xmlMuestra = ""
            txtDocumento.Text = If(det.Familia = "NOMINA_CFDI", "(el recibo timbrado más reciente, o «XML...»)",
                If(FormatoImpresoPos.EsFamiliaCfdi(det.Familia), "(la factura timbrada más reciente, o «XML...»)",
                If(FormatoImpresoPos.EsFamiliaRecibo(det.Familia), "(el registro más reciente de este papel)",
                                             "(el más reciente de este tipo)")))
            ' «XML...» solo elige una factura timbrada: es recurso de CFDI, no del resto de papeles.
            btnXml.Visible = FormatoImpresoPos.EsFamiliaCfdi(det.Familia)
            ' Los campos del panel dependen de la familia del formato: se vuelven a pedir solo
            ' cuando cambia.
            CargarCampos(det.Familia)
            lblEstado.Text = If(det.Origen = "EMPRESA",
                "Manda la copia de esta empresa" & If(det.GuardadoPor <> "", " (guardó " & det.GuardadoPor & " el " & det.GuardadoEl & ")", "") & ".",
                "Es el de fábrica: al guardar queda una copia de esta empresa.") &
                If(det.FabricaMasNueva, " Hay una versión de fábrica más nueva (" & CStr(det.VersionFabrica) & "): «Volver a fábrica» la trae.", "")
            ' The back-to-factory button only makes sense when there is a company copy to drop or
            ' a newer factory version to bring in.
            btnFabrica.Visible = det.Origen = "EMPRESA" OrElse det.FabricaMasNueva
            ' Repaints everything from the newly parsed tree, which also selects the first
            ' section.
            PintarTodo()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo abrir el formato: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Carga los campos del panel (vocabulario del servidor) para la familia del formato: se pide solo cuando cambia la familia.</summary>
    Private Sub CargarCampos(familia As String)
        ' Only CFDI and receipt families are sent by name, in upper case; every other family asks
        ' with an empty string and so they all share one vocabulary.
        Dim docTipo As String = If(FormatoImpresoPos.EsFamiliaCfdi(familia) OrElse FormatoImpresoPos.EsFamiliaRecibo(familia), familia.ToUpperInvariant(), "")
        ' The Is Nothing test is needed because VB string comparison treats Nothing as equal to an
        ' empty string; without it, a first format whose docTipo is empty would never load any
        ' fields.
        If familiaCampos Is Nothing OrElse familiaCampos <> docTipo Then
            ' If this request throws, the error goes to the caller's catch and familiaCampos keeps
            ' its old value, so the next opening tries again.
            campos = ClienteApi.CamposFormatoImpreso(docTipo)
            familiaCampos = docTipo
            lstCampos.Items.Clear()
            For Each c In campos
                ' Each line reads as group, the {Name} placeholder and the description; the user
                ' double-clicks it to insert the placeholder.
                lstCampos.Items.Add(c.Grupo & "  ·  {" & c.Nombre & "}  " & c.Descripcion)
            Next
        End If
    End Sub

    ' --- Acceso al árbol JSON --------------------------------------------------------------------

    ''' <summary>Lo que el SAT pide en la plantilla (y por tanto queda fijo: ver ClavesBloqueadas).</summary>
    Private Shared Function EsObligatorio(o As JsonObject) As Boolean
        ' Goes through Txt, so both a JSON true and the string "true" count, in any letter case; a
        ' Nothing object is never obligatory.
        Return o IsNot Nothing AndAlso Txt(o, "obligatorio").ToLowerInvariant() = "true"
    End Function

    Private Function Secciones() As JsonArray
        ' Returns Nothing when no template is loaded or when "secciones" is missing or not an
        ' array, so callers check for Nothing.
        Return TryCast(plantilla?("secciones"), JsonArray)
    End Function

    Private Function Estilo() As JsonObject
        ' Creates an empty estilo on first access; merely repainting a template without one
        ' therefore adds "estilo": {} to it, as seen in the JSON tab.
        If plantilla("estilo") Is Nothing Then plantilla("estilo") = New JsonObject
        Return CType(plantilla("estilo"), JsonObject)
    End Function

    Private Function Pagina() As JsonObject
        ' Same on-demand creation as Estilo, for the pagina object.
        If plantilla("pagina") Is Nothing Then plantilla("pagina") = New JsonObject
        Return CType(plantilla("pagina"), JsonObject)
    End Function

    ' Texto de un campo del JSON: el que guarda el diseñador es texto; si se editó en el JSON y
    ' quedó número o bool, se queda como viene.
    Private Shared Function Txt(o As JsonObject, k As String) As String
        ' A missing key or JSON null gives an empty string; strings come back unquoted, while
        ' numbers, bools, arrays and objects come back as their JSON text, so 9 gives "9" and true
        ' gives "true".
        Dim n As JsonNode = o?(k)
        If n Is Nothing Then Return ""
        If TypeOf n Is JsonValue Then
            Dim s As String = Nothing
            If CType(n, JsonValue).TryGetValue(Of String)(s) Then Return s
        End If
        Return n.ToJsonString()
    End Function

    Private Function NombreDe(s As JsonObject) As String
        Dim tipo As String = Txt(s, "tipo")
        ' Unknown section types show their raw tipo instead of a friendly name.
        Dim nombre As String = If(NombresSeccion.ContainsKey(tipo), NombresSeccion(tipo), tipo)
        If tipo = "texto" AndAlso Txt(s, "titulo") <> "" Then nombre &= ": " & Txt(s, "titulo")
        If tipo = "datos" OrElse tipo = "partidas" Then
            ' datos and partidas are told apart by their title, then by the list they show, and
            ' for datos lastly by the first non-empty label of their rows; for example datos with
            ' rows labelled "" and "Folio" shows as "Datos en columnas: Folio".
            Dim dato As String = If(Txt(s, "titulo") <> "", Txt(s, "titulo"), Txt(s, "lista"))
            If dato = "" AndAlso tipo = "datos" Then
                Dim c0 = TryCast(s("datos"), JsonArray)?.OfType(Of JsonObject)().FirstOrDefault(Function(x) Txt(x, "etiqueta") <> "")
                If c0 IsNot Nothing Then dato = Txt(c0, "etiqueta")
            End If
            If dato <> "" Then nombre &= ": " & dato
        End If
        ' The lock mark is added last, so it always leads the label.
        If EsObligatorio(s) Then nombre = "🔒 " & nombre
        Return nombre
    End Function

    ' --- Pintar: secciones, propiedades y JSON ----------------------------------------------------

    Private Sub PintarTodo(Optional seleccion As Integer = 0)
        ' Raised for the whole repaint so that the list, color and number controls being filled
        ' don't write back or mark changes; Finally lowers it even if a step throws.
        pintando = True
        Try
            lstSecciones.Items.Clear()
            Dim arr = Secciones()
            If arr IsNot Nothing Then
                For Each s In arr.OfType(Of JsonObject)()
                    ' A section counts as on unless activo is explicitly false; a missing activo,
                    ' or any value other than "false" in any case, leaves it checked.
                    Dim prendida As Boolean = s("activo") Is Nothing OrElse Txt(s, "activo").ToLowerInvariant() <> "false"
                    lstSecciones.Items.Add(NombreDe(s), prendida)
                Next
            End If
            Dim est = Estilo()
            ' A missing or malformed color falls back to the fixed default color on the button;
            ' the tree is not changed.
            btnAcento.BackColor = ColorDe(Txt(est, "acento"), Color.FromArgb(47, 62, 78))
            btnSuave.BackColor = ColorDe(Txt(est, "acentoSuave"), Color.FromArgb(233, 237, 242))
            ' Only the accent button gets a contrasting text color, since its background can be
            ' dark.
            btnAcento.ForeColor = If(btnAcento.BackColor.GetBrightness() < 0.5, Color.White, Color.Black)
            Dim tam As Decimal
            ' The shown value is clamped to 5–20 with 9 as the default; because pintando is on,
            ' the clamp is not written back, so a saved 30 shows as 20 while the tree keeps 30
            ' until the user changes the box.
            nudTamano.Value = If(Decimal.TryParse(Txt(est, "tamano"), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, tam), Math.Max(5D, Math.Min(20D, tam)), 9D)
            Dim mar As Decimal
            ' Same for the margin, clamped to 14–72 with 28 as the default.
            nudMargen.Value = If(Decimal.TryParse(Txt(Pagina(), "margen"), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, mar), Math.Max(14D, Math.Min(72D, mar)), 28D)
            ' The requested selection is clamped to the last section, so after a removal or a move
            ' the nearest valid one is selected.
            If lstSecciones.Items.Count > 0 Then lstSecciones.SelectedIndex = Math.Min(seleccion, lstSecciones.Items.Count - 1)
        Finally
            pintando = False
        End Try
        ' Called after pintando is lowered because PintarPropiedades raises and lowers the flag
        ' itself.
        PintarPropiedades()
        txtJson.Text = plantilla.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True, .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
    End Sub

    Private Function SeccionActual() As JsonObject
        Dim i As Integer = lstSecciones.SelectedIndex
        ' The list index is used directly as the array index, since the list is filled in array
        ' order.
        If i < 0 OrElse Secciones() Is Nothing OrElse i >= Secciones().Count Then Return Nothing
        Return TryCast(Secciones()(i), JsonObject)
    End Function

    Private Sub PintarPropiedades()
        gridProps.Rows.Clear()
        lstListas.Items.Clear()
        gridLista.Columns.Clear()
        Dim s = SeccionActual()
        If s Is Nothing Then Return
        pintando = True
        Try
            For Each kv In s
                ' tipo and activo are left out of the grid because the list label and the check
                ' box already cover them.
                If kv.Key = "tipo" OrElse kv.Key = "activo" Then Continue For
                ' Arrays go to the list picker and are edited in the list grid; every other value,
                ' nested objects included, goes into the property grid as text.
                If TypeOf kv.Value Is JsonArray Then
                    lstListas.Items.Add(kv.Key)
                Else
                    Dim f = gridProps.Rows.Add(kv.Key, Txt(s, kv.Key))
                    ' El SAT manda: lo que la plantilla pide (valor fijo, un campo o el detalle) queda bloqueado y marcado.
                    If EsObligatorio(s) AndAlso ClavesBloqueadas.Contains(kv.Key) Then
                        ' Locked cells are read-only and grayed; PropEditada checks again anyway
                        ' and restores the saved value.
                        gridProps.Rows(f).Cells(1).ReadOnly = True
                        gridProps.Rows(f).Cells(1).Style.BackColor = Color.Gainsboro
                    End If
                End If
            Next
            ' The first list is selected so the list grid isn't empty whenever the section has a
            ' list.
            If lstListas.Items.Count > 0 Then lstListas.SelectedIndex = 0
        Finally
            pintando = False
        End Try
        ' Called after the flag is lowered because PintarLista manages pintando itself.
        PintarLista()
    End Sub

    Private Sub PropEditada(sender As Object, e As DataGridViewCellEventArgs)
        Dim s = SeccionActual()
        ' A missing section or a header row gives no key to write, so nothing is done.
        If s Is Nothing OrElse e.RowIndex < 0 Then Return
        Dim clave As String = CStr(gridProps.Rows(e.RowIndex).Cells(0).Value)
        ' Lo que el SAT manda no se toca: se repone el valor guardado.
        If EsObligatorio(s) AndAlso ClavesBloqueadas.Contains(clave) Then
            ' The stored value is put back into the cell, so the grid never shows text that
            ' differs from the tree.
            gridProps.Rows(e.RowIndex).Cells(1).Value = Txt(s, clave)
            lblEstado.Text = "«" & clave & "» es de lo que pide el SAT: no se cambia."
            Return
        End If
        ' The new value takes the type of the old one; an empty cell value counts as an empty
        ' string.
        s(clave) = ValorTipado(s(clave), CStr(If(gridProps.Rows(e.RowIndex).Cells(1).Value, "")))
        ' Only a title change can alter the section's label, so only then is its list text
        ' refreshed.
        If clave = "titulo" Then lstSecciones.Items(lstSecciones.SelectedIndex) = NombreDe(s)
        Cambio()
    End Sub

    ''' <summary>Convierte lo que se escribió a un nodo JSON copiando el TIPO del valor previo: si el previo es bool, «true», «1», «si» o «sí» dan verdadero; si el previo es número y lo escrito es un número válido, sigue siendo número. El resto es texto, donde «\n» es un salto de línea.</summary>
    Private Shared Function ValorTipado(previo As JsonNode, texto As String) As JsonNode
        ' Only the bool and number checks use the trimmed text; the plain-text result keeps the
        ' text as typed, spaces included.
        Dim t As String = If(texto, "").Trim()
        If previo IsNot Nothing AndAlso TypeOf previo Is JsonValue Then
            Dim jv = CType(previo, JsonValue)
            Dim b As Boolean
            ' With a bool as the previous value, "Sí" or "1" gives true and any other text, such
            ' as "no", gives false.
            If jv.TryGetValue(Of Boolean)(b) Then _
                Return JsonValue.Create(t.ToLowerInvariant() = "true" OrElse t = "1" OrElse t.ToLowerInvariant() = "si" OrElse t.ToLowerInvariant() = "sí")
            Dim d As Double, n As Double
            ' A number stays a number only when the new text parses with invariant culture: "10.5"
            ' gives 10.5, while "abc" falls through and the value becomes the string "abc".
            If jv.TryGetValue(Of Double)(d) AndAlso Double.TryParse(t, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, n) Then _
                Return JsonValue.Create(n)
        End If
        ' The two characters backslash and n are turned into a real line feed, which is how the
        ' grids let the user type line breaks.
        Return JsonValue.Create(If(texto, "").Replace("\n", ControlChars.Lf))
    End Function

    ' --- Edición de listas (datos, líneas, columnas, renglones, firmas) -------------------------

    Private Function ListaActual() As JsonArray
        Dim s = SeccionActual()
        If s Is Nothing OrElse lstListas.SelectedIndex < 0 Then Return Nothing
        ' The selected list name is the key of the array within the current section.
        Return TryCast(s(CStr(lstListas.SelectedItem)), JsonArray)
    End Function

    Private Function ColumnasDe(arr As JsonArray) As List(Of String)
        Dim cols As New List(Of String)
        ' Las sugeridas primero (siempre en el mismo orden); el resto —si los hay— va detrás
        ' en su orden de aparición.
        cols.AddRange(Sugeridas(CStr(lstListas.SelectedItem)))
        For Each o In arr.OfType(Of JsonObject)()
            For Each kv In o
                If Not cols.Contains(kv.Key) Then cols.Add(kv.Key)
            Next
        Next
        Return cols
    End Function

    ''' <summary>Orden fijo de las columnas sugeridas por lista.</summary>
    Private Shared Function Sugeridas(nombre As String) As String()
        Select Case nombre
            Case "columnas"
                Return {"activo", "tipo", "titulo", "campo", "detalle", "ancho", "alineacion", "estilo"}
            Case "renglones" : Return {"etiqueta", "valor", "lista", "negrita"}
            Case "datos" : Return {"columna", "estilo", "etiqueta", "valor"}
            ' Lists without suggestions get their columns only from the keys their rows already
            ' have.
            Case Else : Return {}
        End Select
    End Function

    Private Sub PintarLista()
        gridLista.Columns.Clear()
        Dim arr = ListaActual()
        If arr Is Nothing Then Return
        pintando = True
        Try
            ' The object grid is used when the first element is an object, or when an empty list
            ' has suggested columns; for example an empty "columnas" shows the suggested headers,
            ' while an empty "lineas" falls to the one-column text grid.
            If (arr.Count > 0 AndAlso TypeOf arr(0) Is JsonObject) OrElse (arr.Count = 0 AndAlso Sugeridas(CStr(lstListas.SelectedItem)).Length > 0) Then
                Dim cols = ColumnasDe(arr)
                For Each c In cols
                    gridLista.Columns.Add(c, c)
                Next
                For Each o As JsonObject In arr.OfType(Of JsonObject)()
                    ' One grid row per object, in column order; keys a row lacks show as empty
                    ' cells.
                    Dim r = gridLista.Rows.Add(cols.Select(Function(k) CType(Txt(o, k), Object)).ToArray())
                    ' In obligatory rows only the locked columns are frozen; the other columns of
                    ' that row remain editable.
                    If EsObligatorio(o) Then
                        For j = 0 To cols.Count - 1
                            If ClavesBloqueadas.Contains(cols(j)) Then
                                gridLista.Rows(r).Cells(j).ReadOnly = True
                                gridLista.Rows(r).Cells(j).Style.BackColor = Color.Gainsboro
                            End If
                        Next
                    End If
                Next
            Else
                gridLista.Columns.Add("texto", "Texto (una línea o firma por renglón; \n parte en dos)")
                For Each n In arr
                    ' Each entry is cloned into a temporary object so that Txt can format it,
                    ' because a JSON node can have only one parent; real line feeds are shown as
                    ' \n so each entry fits on one grid line.
                    gridLista.Rows.Add(If(n Is Nothing, "", Txt(New JsonObject From {{"x", n.DeepClone()}}, "x").Replace(ControlChars.Lf, "\n")))
                Next
            End If
        Finally
            pintando = False
        End Try
    End Sub

    Private Sub ListaEditada(sender As Object, e As DataGridViewCellEventArgs)
        Dim arr = ListaActual()
        ' Out-of-range rows are ignored, so no edit lands on a different element than the one
        ' shown.
        If arr Is Nothing OrElse e.RowIndex < 0 OrElse e.RowIndex >= arr.Count Then Return
        Dim v As String = CStr(If(gridLista.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, ""))
        If TypeOf arr(e.RowIndex) Is JsonObject Then
            Dim o As JsonObject = CType(arr(e.RowIndex), JsonObject)
            Dim clave As String = gridLista.Columns(e.ColumnIndex).Name
            ' Lo que el SAT manda no se cambia.
            If EsObligatorio(o) AndAlso ClavesBloqueadas.Contains(clave) Then
                ' The saved value is put back into the cell and the tree is left as it was.
                gridLista.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = Txt(o, clave)
                lblEstado.Text = "Ese renglón es de lo que pide el SAT: su «" & clave & "» no se cambia."
                Return
            End If
            ' Leaving a cell blank when the key doesn't exist does not create the key, so stray
            ' empty properties don't pile up.
            If v.Trim() = "" AndAlso o(clave) Is Nothing Then Return
            Dim previo = o(clave)
            ' Missing numeric and bool keys get a typed previous value, so typing "12" into a new
            ' ancho cell stores the number 12 rather than the string "12".
            If previo Is Nothing AndAlso (clave = "ancho" OrElse clave = "tamano") Then previo = JsonValue.Create(0.0)
            If previo Is Nothing AndAlso (clave = "activo" OrElse clave = "negrita") Then previo = JsonValue.Create(True)
            ' Conserva el tipo (número o bool) del valor existente o del esperado para esa clave.
            o(clave) = ValorTipado(previo, v)
        Else
            ' Plain entries such as lines and signatures are always stored as strings, with \n
            ' turned into a line feed.
            arr(e.RowIndex) = JsonValue.Create(v.Replace("\n", ControlChars.Lf))
        End If
        Cambio()
    End Sub

    Private Sub ListaAgregar()
        Dim arr = ListaActual()
        If arr Is Nothing Then Return
        Select Case CStr(lstListas.SelectedItem)
            ' The new element matches the list's shape: an empty string for text lists, a starter
            ' column with width 10 for columnas, and a label and value pair for every other list.
            Case "lineas", "firmas" : arr.Add(JsonValue.Create(""))
            Case "columnas" : arr.Add(New JsonObject From {{"tipo", "campo"}, {"titulo", "Nueva"}, {"campo", ""}, {"ancho", 10}})
            Case Else : arr.Add(New JsonObject From {{"etiqueta", ""}, {"valor", ""}})
        End Select
        ' Repainted before Cambio so the new row appears; Cambio then refreshes the JSON text.
        PintarLista()
        Cambio()
    End Sub

    Private Sub ListaQuitar()
        Dim arr = ListaActual()
        If arr Is Nothing OrElse gridLista.CurrentCell Is Nothing Then Return
        ' Lo que el SAT manda no se quita (la lista queda íntegra).
        If EsObligatorio(TryCast(arr(gridLista.CurrentCell.RowIndex), JsonObject)) Then
            MessageBox.Show(Me, "Ese renglón es de lo que el SAT pide en la representación impresa del CFDI: no se puede quitar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The grid row index equals the array index because the grid was filled from this array in
        ' order.
        arr.RemoveAt(gridLista.CurrentCell.RowIndex)
        PintarLista()
        Cambio()
    End Sub

    Private Sub ListaMover(d As Integer)
        Dim arr = ListaActual()
        If arr Is Nothing OrElse gridLista.CurrentCell Is Nothing Then Return
        Dim i As Integer = gridLista.CurrentCell.RowIndex, j As Integer = i + d
        If j < 0 OrElse j >= arr.Count Then Return
        ' Elements are swapped through deep clones, since a node can't sit under two parents at
        ' once; moving row 2 up gives j = 1 and the two elements trade places.
        Dim tmp = arr(i).DeepClone()
        arr(i) = arr(j).DeepClone()
        arr(j) = tmp
        PintarLista()
        ' The moved row stays selected, so repeated clicks keep moving the same element.
        gridLista.CurrentCell = gridLista.Rows(j).Cells(0)
        Cambio()
    End Sub

    ' --- Secciones: marcar, mover, agregar y quitar texto ----------------------------------------

    Private Sub SeccionMarcada(sender As Object, e As ItemCheckEventArgs)
        ' Adding checked items during a repaint raises this event too, and those calls must not
        ' write to the tree.
        If pintando Then Return
        Dim s = TryCast(Secciones()(e.Index), JsonObject)
        If s IsNot Nothing Then
            ' Changing NewValue before the check is applied keeps an obligatory section checked on
            ' screen and active in the tree.
            If EsObligatorio(s) AndAlso e.NewValue <> CheckState.Checked Then
                e.NewValue = CheckState.Checked
                lblEstado.Text = "Esa sección es de lo que pide el SAT: no se apaga."
                Return
            End If
            ' Stored as a real JSON bool, which PintarTodo reads back as checked unless it is
            ' false.
            s("activo") = (e.NewValue = CheckState.Checked)
            Cambio()
        End If
    End Sub

    Private Sub MoverSeccion(d As Integer)
        Dim arr = Secciones()
        Dim i As Integer = lstSecciones.SelectedIndex, j As Integer = i + d
        ' Returns without moving at either end or when nothing is selected.
        If arr Is Nothing OrElse i < 0 OrElse j < 0 OrElse j >= arr.Count Then Return
        Dim tmp = arr(i).DeepClone()
        arr(i) = arr(j).DeepClone()
        arr(j) = tmp
        ' Cambio updates the JSON text and the status first; PintarTodo then repaints the labels
        ' and keeps the moved section selected at its new place.
        Cambio()
        PintarTodo(j)
    End Sub

    Private Sub AgregarTexto(sender As Object, e As EventArgs)
        Dim arr = Secciones()
        If arr Is Nothing Then Return
        ' El texto se agrega justo antes del pie de página, que va al final.
        Dim pie As Integer = -1
        ' The loop keeps the last "pie" found; for example, with six sections and the footer at
        ' index 5, the new text goes in at 5 and the footer moves to 6.
        For i As Integer = 0 To arr.Count - 1
            If Txt(TryCast(arr(i), JsonObject), "tipo") = "pie" Then pie = i
        Next
        ' The CType makes activo a JSON bool node, matching what the check box writes later.
        Dim nuevo As New JsonObject From {
            {"tipo", "texto"}, {"activo", CType(True, JsonNode)}, {"titulo", "Nuevo texto"}, {"texto", ""}, {"tamano", 8}}
        ' With no footer the new text goes at the end.
        Dim donde As Integer = If(pie >= 0, pie, arr.Count)
        arr.Insert(donde, nuevo)
        Cambio()
        PintarTodo(donde)
    End Sub

    Private Sub QuitarTexto(sender As Object, e As EventArgs)
        Dim s = SeccionActual()
        ' Only text sections can be removed; the others stay in the template and are only switched
        ' off.
        If s Is Nothing OrElse Txt(s, "tipo") <> "texto" Then
            MessageBox.Show(Me, "Solo se quitan secciones de texto; las demás se apagan con su casilla.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim i As Integer = lstSecciones.SelectedIndex
        Secciones().RemoveAt(i)
        Cambio()
        ' The previous section is selected after the removal, or the first one when the removed
        ' section was at index 0.
        PintarTodo(Math.Max(0, i - 1))
    End Sub

    Private Sub RecordarEditor(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        ' A non-text editor leaves ultimoEditor as Nothing, which sends InsertarCampo down the
        ' clipboard path.
        ultimoEditor = TryCast(e.Control, TextBox)
    End Sub

    ''' <summary>Pone un campo donde esté parado el usuario (celda de editar o texto); si no hay editor abierto, lo deja copiado para pegarlo.</summary>
    Private Sub InsertarCampo(sender As Object, e As EventArgs)
        If lstCampos.SelectedIndex < 0 Then Return
        ' The placeholder name comes from campos at the same index as the list line.
        Dim llave As String = "{" & campos(lstCampos.SelectedIndex).Nombre & "}"
        ' The grid's editing text box is hidden once editing ends, so after leaving a cell the
        ' placeholder goes to the clipboard instead of a stale editor.
        If ultimoEditor Is Nothing OrElse ultimoEditor.IsDisposed OrElse Not ultimoEditor.Visible Then
            Clipboard.SetText(llave)
            lblEstado.Text = llave & " quedó copiado: pégalo en la celda que estés editando."
            Return
        End If
        ' This replaces the selection, or inserts at the caret; in a grid cell the tree is updated
        ' only when the edit ends and CellEndEdit fires.
        ultimoEditor.SelectedText = llave
        ultimoEditor.Focus()
    End Sub

    Private Sub ElegirColor(clave As String, boton As Button)
        Using dlg As New ColorDialog With {.Color = boton.BackColor, .FullOpen = True}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' Saved as upper-case #RRGGBB, so red 255, green 0, blue 16 gives "#FF0010".
            Estilo()(clave) = "#" & dlg.Color.R.ToString("X2") & dlg.Color.G.ToString("X2") & dlg.Color.B.ToString("X2")
            ' The button is recolored directly; the accent button's text color is only
            ' recalculated at the next full repaint.
            boton.BackColor = dlg.Color
            Cambio()
        End Using
    End Sub

    Private Shared Function ColorDe(hex As String, porDefecto As Color) As Color
        ' Only the exact six-digit #RRGGBB form is accepted; shorter forms such as "#FFF" and
        ' color names fall back to the default.
        If hex Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(hex, "^#[0-9A-Fa-f]{6}$") Then Return porDefecto
        Return ColorTranslator.FromHtml(hex)
    End Function

    ' --- JSON directo y vista previa ---------------------------------------------------------------

    Private Sub AplicarJson(sender As Object, e As EventArgs)
        Try
            ' A root that is not an object makes CType throw, so plantilla is replaced only when
            ' the text parses to an object.
            plantilla = CType(JsonNode.Parse(txtJson.Text), JsonObject)
            ' The tree is repainted without calling Cambio, and the first section gets selected
            ' again.
            PintarTodo()
            lblEstado.Text = "JSON aplicado (sin guardar)."
        Catch ex As Exception
            MessageBox.Show(Me, "El JSON no es válido: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub Cambio()
        ' Nothing happens during repaint or before a template has loaded.
        If pintando OrElse plantilla Is Nothing Then Return
        lblEstado.Text = "Cambios sin guardar. «Vista previa (PDF)» los muestra con el documento elegido."
        txtJson.Text = plantilla.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True, .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
    End Sub

    Private Sub ElegirDocumento()
        If plantilla Is Nothing Then Return
        ' The search dialog is limited to the family named inside the template itself.
        Using dlg As New BuscarDocumentoMuestraForm(Txt(plantilla, "familia"))
            If dlg.ShowDialog(Me) = DialogResult.OK AndAlso dlg.Elegido IsNot Nothing Then
                documentoId = dlg.Elegido.Id
                claveMuestra = If(dlg.Elegido.Clave, "")
                ' The XML sample is cleared so that the chosen document alone drives the preview.
                xmlMuestra = ""
                txtDocumento.Text = dlg.Elegido.TipoNombre & " " & dlg.Elegido.Folio & " · " & dlg.Elegido.Contraparte
                ' The preview opens right after choosing, so F9 tests the template against real
                ' data in one step.
                VistaPrevia()
            End If
        End Using
    End Sub

    Private Sub VistaPrevia()
        If plantilla Is Nothing Then Return
        Try
            Cursor = Cursors.WaitCursor
            ' The whole unsaved tree is sent in compact form, with empty XML and key passed as
            ' Nothing; the PDF file name takes the format code in lower case.
            AbrirPdf(ClienteApi.VistaPreviaFormatoImpreso(plantilla.ToJsonString(), documentoId, If(xmlMuestra = "", Nothing, xmlMuestra), If(claveMuestra = "", Nothing, claveMuestra)), "vista-previa-" & codigo.ToLowerInvariant() & ".pdf")
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo armar la vista previa: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>«XML...» arma la vista previa con los datos de un XML de CFDI timbrado elegido del disco.
    ''' No toca el documento del catálogo.</summary>
    Private Sub ElegirXml()
        Using abrir As New OpenFileDialog With {.Filter = "CFDI (*.xml)|*.xml", .Title = "XML de un CFDI timbrado"}
            If abrir.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' The whole file is read as text, and the catalog document and key are cleared so
                ' the XML is the only sample.
                xmlMuestra = IO.File.ReadAllText(abrir.FileName)
                documentoId = 0
                claveMuestra = ""
                txtDocumento.Text = "XML: " & IO.Path.GetFileName(abrir.FileName)
                VistaPrevia()
            Catch ex As Exception
                MessageBox.Show(Me, "No se pudo leer el XML: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>Abre un PDF ya armado en el visor del equipo, desde un archivo temporal.</summary>
    Public Shared Sub AbrirPdf(pdf As Byte(), nombre As String)
        ' Six characters of a new GUID make each temporary file name different, so an earlier
        ' preview still open is not overwritten.
        Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), "TELTAREL-" & Guid.NewGuid().ToString("N").Substring(0, 6) & "-" & nombre)
        IO.File.WriteAllBytes(ruta, pdf)
        ' Shell execution opens the file with whatever program the system has associated with PDF
        ' files.
        Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
    End Sub

    ''' <summary>Imprime un PDF terminado (ya armado con sus datos reales): si la hoja carta va al servidor, se manda a imprimir allá; si no, se abre en el visor local.</summary>
    ''' <returns>Vacío si se abrió en el visor local, o la leyenda que devuelve el servidor si se mandó allá.</returns>
    Public Shared Function ImprimirPdf(pdf As Byte(), nombre As String) As String
        ' When letter-size printing goes to the server, the PDF is sent there and the server's
        ' message is returned; nothing opens locally.
        If ImpresionHojas.CartaVaAlServidor() Then Return ClienteApi.ImprimirPdfEnServidor(nombre, pdf)
        AbrirPdf(pdf, nombre)
        Return ""
    End Function

    #Region "Acciones generales"
    Private Sub Guardar(sender As Object, e As EventArgs)
        If plantilla Is Nothing Then Return
        Try
            ' The server stores the compact JSON as this company's copy of the format.
            ClienteApi.GuardarFormatoImpreso(codigo, plantilla.ToJsonString())
            ' Reloading reopens the same format through codigo, which rewrites the status line, so
            ' the saved message is added in front of that text afterwards.
            Cargar()
            lblEstado.Text = "Guardado para esta empresa. " & lblEstado.Text
        Catch ex As Exception
            MessageBox.Show(Me, "No se guardó: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub VolverAFabrica(sender As Object, e As EventArgs)
        ' The confirmation names the template's own "nombre", or the code when it has none.
        Dim nombre As String = Txt(plantilla, "nombre")
        Dim r = MessageBox.Show(Me, "Se va a perder lo que esta empresa ajustó en «" & If(nombre = "", codigo, nombre) & "» y " &
                                "volverá el formato de fábrica." & Environment.NewLine & Environment.NewLine & "¿Continuar?", Text,
                                MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
        If r <> DialogResult.Yes Then Return
        Try
            ClienteApi.VolverFormatoImpresoAFabrica(codigo)
            ' Reloading reopens the format, now with the factory definition and its status and
            ' buttons updated.
            Cargar()
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    #End Region
End Class
