Imports System.Text

''' <summary>
''' Wizard that drives an Access import for one company. Catalog codes are two-digit strings used as
''' keys throughout. Analysis, counts and imports run under Task.Run while EstablecerOcupado blocks
''' the buttons, and each Await resumes on the UI thread to update the controls.
''' </summary>
Public Class AsistenteImportacionAccessForm
    Inherits Form

    ' Tabla destino de cada catalogo que el server sabe importar. Sirve
    ' para contar las filas del destino antes y despues de importar; un
    ' catalogo que no esta en el mapa no se cuenta.
    Private Shared ReadOnly TablaDestinoPorCatalogo As New Dictionary(Of String, String) From {
        {"01", "cat_unidades_medida"},
        {"02", "cat_lineas_articulo"},
        {"03", "sis_monedas"},
        {"04", "cat_listas_precios"},
        {"05", "cat_almacenes"},
        {"07", "cat_conceptos_gasto"},
        {"08", "cat_impuestos"},
        {"09", "cat_articulos"},
        {"10", "cat_articulo_precios_rango"},
        {"11", "cat_clientes"},
        {"12", "cat_proveedores"},
        {"13", "cat_existencias_articulo"},
        {"14", "sis_usuarios"}
    }

    Private ReadOnly txtRuta As New TextBox()
    Private ReadOnly selEmpresa As New SelectorEmpresa(False)
    Private ReadOnly gridCatalogos As New DataGridView()
    ' TextBox readonly multiline (no Label) -- un Label no tiene scroll
    ' y corta el texto largo de advertencias; un TextBox con scroll
    ' permite leer todas las advertencias completas.
    Private ReadOnly lblAdvertencias As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .BackColor = Color.LightYellow}
    Private ReadOnly gridOrigen As New DataGridView()
    Private ReadOnly gridDestino As New DataGridView()
    ''' <summary>
    ''' A scrollable read-only TextBox, for the same reason as lblAdvertencias: long status and
    ''' error texts must stay readable.
    ''' </summary>
    Private ReadOnly lblEstado As New TextBox With {.Multiline = True, .ReadOnly = True, .BorderStyle = BorderStyle.None, .BackColor = SystemColors.Control, .ScrollBars = ScrollBars.Vertical}
    Private ReadOnly prgProgreso As New ProgressBar() With {.Visible = False}
    Private ReadOnly btnBuscarArchivo As New Button() With {.Text = "..."}
    Private ReadOnly btnAnalizar As New Button() With {.Text = "Analizar"}
    ' Regla para tirar articulos del catalogo:
    ' "tirar si vale menos de $X y lleva N meses sin movimiento". Un
    ' articulo se descarta solo si se cumplen LAS DOS -- valor y
    ' abandono -- no cualquiera.
    Private ReadOnly txtValorMinimo As New TextBox() With {.Text = "50"}
    Private ReadOnly txtMesesSinMovimiento As New TextBox() With {.Text = "12"}
    Private ReadOnly btnImportarUno As New Button() With {.Text = "Importar este catalogo"}
    Private ReadOnly btnImportarTodo As New Button() With {.Text = "Importar todo (en orden)"}

    ' Estado
    Private catalogosCargados As New List(Of ImportacionesPos.CatalogoResumenAccessDTO)()
    ''' <summary>
    ''' Set by each successful preview and cleared when a preview fails. "Importar este catalogo"
    ''' imports only this preview.
    ''' </summary>
    Private previewActual As ImportacionesPos.PreviewCatalogoAccessDTO
    ' Ruta del archivo que se analizo; preview e importacion leen de aqui.
    Private rutaAnalizada As String

    ' "A todos elijo para todos": con importar todo, las
    ' preguntas por decision ambigua se hacen SOLO al principio del
    ' batch. Despues de elegir, se reusa la eleccion sin volver a
    ' preguntar -- UNA pregunta a la vez, nunca 3 dialogos al hilo.
    ' Importar este catalogo (uno suelto) pregunta como siempre.
    Private _decisionesTomadas As Boolean = False
    Private _almacenPrincipalElegido As String = Nothing
    Private _almacenMergeCancelado As Boolean = False
    Private _fusionListasElegida As List(Of (IdHuerfana As Integer, IdOficial As Integer)) = Nothing
    Private _fusionListasCancelada As Boolean = False

    Public Sub New()
        Text = "Asistente de importacion Access"
        Width = 1450
        Height = 1060
        MinimumSize = New Size(1150, 700)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        CargarEmpresas()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)  ' es un asistente paso a paso, no aplica cambios en vivo
    End Sub

    Private Sub Construir()
        Dim grpOrigen As New GroupBox() With {.Text = "Origen", .Left = 15, .Top = 10, .Width = 1415, .Height = 115, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpOrigen)
        UiHelpers.AgregarCampo(grpOrigen, "Archivo", 10, 20, txtRuta, 900, 24, 60, Nothing)
        txtRuta.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        btnBuscarArchivo.SetBounds(980, 19, 40, 23)
        btnBuscarArchivo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        grpOrigen.Controls.Add(btnBuscarArchivo)
        AddHandler btnBuscarArchivo.Click, AddressOf SeleccionarArchivo

        selEmpresa.Colocar(Me, grpOrigen, "Empresa", 10, 55, 220, 60)

        ' Regla de basura: tirar si vale menos de $X y lleva N meses sin moverse
        UiHelpers.AgregarCampo(grpOrigen, "Tirar si vale menos de $", 335, 55, txtValorMinimo, 80, 24, 150, Nothing)
        txtValorMinimo.TextAlign = HorizontalAlignment.Right
        UiHelpers.AgregarCampo(grpOrigen, "y lleva sin moverse (meses)", 575, 55, txtMesesSinMovimiento, 60, 24, 170, Nothing)
        txtMesesSinMovimiento.TextAlign = HorizontalAlignment.Right
        grpOrigen.Controls.Add(New Label() With {
            .Text = "Las DOS condiciones juntas. Un articulo dormido pero con dinero parado NO se tira.",
            .Left = 20, .Top = 84, .Width = 700, .ForeColor = Color.DimGray})

        btnAnalizar.SetBounds(1150, 20, 200, 50)
        btnAnalizar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        grpOrigen.Controls.Add(btnAnalizar)
        AddHandler btnAnalizar.Click, AddressOf AnalizarClick

        Dim grpCatalogos As New GroupBox() With {.Text = "Catalogos", .Left = 15, .Top = 132, .Width = 420, .Height = 733, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left}
        Controls.Add(grpCatalogos)
        gridCatalogos.SetBounds(10, 20, 400, 730)
        gridCatalogos.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' The grid is editable only so the checkbox can be clicked; every text column is ReadOnly
        ' on its own.
        gridCatalogos.ReadOnly = False
        gridCatalogos.AllowUserToAddRows = False
        gridCatalogos.RowHeadersVisible = False
        ' Only the declared columns show, each bound to the DTO by DataPropertyName.
        gridCatalogos.AutoGenerateColumns = False
        gridCatalogos.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        gridCatalogos.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridCatalogos.MultiSelect = False
        ' Primera columna: el checkbox (Seleccionado) --
        ' solo el que tiene palomita se importa con "Importar todo"
        gridCatalogos.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = "seleccionar", .DataPropertyName = "Seleccionado", .HeaderText = "", .Width = 30})
        gridCatalogos.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "codigo", .DataPropertyName = "Codigo", .HeaderText = "#", .Width = 25, .ReadOnly = True})
        gridCatalogos.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "nombre", .DataPropertyName = "Nombre", .HeaderText = "Catalogo", .Width = 125, .ReadOnly = True})
        gridCatalogos.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "filas", .DataPropertyName = "FilasOrigen", .HeaderText = "Filas origen", .Width = 65, .ReadOnly = True})
        gridCatalogos.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "estado", .DataPropertyName = "Estado", .HeaderText = "Estado", .Width = 140, .ReadOnly = True})
        ' Colorear la fila segun su estado: bloqueado (rojo), importado (gris)
        AddHandler gridCatalogos.CellFormatting, AddressOf FormatearFilaCatalogo
        ' Confirmar el checkbox en cuanto se hace clic, sin esperar a
        ' que la celda pierda el foco
        AddHandler gridCatalogos.CurrentCellDirtyStateChanged, Sub()
            If gridCatalogos.CurrentCell IsNot Nothing AndAlso TypeOf gridCatalogos.CurrentCell Is DataGridViewCheckBoxCell Then
                gridCatalogos.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End Sub
        grpCatalogos.Controls.Add(gridCatalogos)
        AddHandler gridCatalogos.SelectionChanged, AddressOf CatalogoSeleccionado

        Dim grpPreview As New GroupBox() With {.Text = "Preview (filas reales)", .Left = 450, .Top = 132, .Width = 980, .Height = 733, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpPreview)
        lblAdvertencias.SetBounds(10, 20, 955, 75)
        lblAdvertencias.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grpPreview.Controls.Add(lblAdvertencias)

        ' Encabezados en negritas sobre cada grid
        Dim lblOrigen As New Label() With {.Text = "Origen (Access)", .Left = 10, .Top = 103, .Width = 460, .Font = New Font(Font, FontStyle.Bold), .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Dim lblDestino As New Label() With {.Text = "Destino (TELTAREL)", .Left = 480, .Top = 103, .Width = 460, .Font = New Font(Font, FontStyle.Bold), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        grpPreview.Controls.AddRange({lblOrigen, lblDestino})

        ConfigurarGridPreview(gridOrigen, 10, 125, 460, 615)
        gridOrigen.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        ConfigurarGridPreview(gridDestino, 480, 125, 460, 615)
        gridDestino.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        grpPreview.Controls.Add(gridOrigen)
        grpPreview.Controls.Add(gridDestino)

        btnImportarUno.SetBounds(15, 875, 220, 40)
        btnImportarUno.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        btnImportarTodo.SetBounds(245, 875, 220, 40)
        btnImportarTodo.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.AddRange({btnImportarUno, btnImportarTodo})
        AddHandler btnImportarUno.Click, AddressOf ImportarUnoClick
        AddHandler btnImportarTodo.Click, AddressOf ImportarTodoClick

        ' Barra de progreso -- visible solo mientras se analiza o importa
        prgProgreso.SetBounds(15, 921, 1415, 20)
        prgProgreso.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(prgProgreso)
        lblEstado.SetBounds(15, 950, 1415, 65)
        lblEstado.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblEstado)
    End Sub

    ' Bloquea/desbloquea la UI mientras el server corre: mientras se
    ' analiza o importa, nadie puede disparar botones (doble
    ' importacion), elegir otro catalogo ni mover el grid. Tambien
    ' prende la barra de progreso (determinada si el caller dice
    ' cuantos catalogos van; marquesina si es un catalogo suelto o el
    ' analisis).
    Private Sub EstablecerOcupado(ocupado As Boolean, Optional determinado As Boolean = False, Optional maximo As Integer = 100)
        btnAnalizar.Enabled = Not ocupado
        btnImportarUno.Enabled = Not ocupado
        btnImportarTodo.Enabled = Not ocupado
        btnBuscarArchivo.Enabled = Not ocupado
        gridCatalogos.Enabled = Not ocupado
        System.Windows.Forms.Cursor.Current = If(ocupado, Cursors.WaitCursor, Cursors.Default)
        prgProgreso.Visible = ocupado
        If ocupado Then
            If determinado Then
                prgProgreso.Style = ProgressBarStyle.Continuous
                prgProgreso.Minimum = 0
                ' At least 1, so the bar has a valid range even with a count of 0.
                prgProgreso.Maximum = Math.Max(maximo, 1)
                prgProgreso.Value = 0
            Else
                prgProgreso.Style = ProgressBarStyle.Marquee
                prgProgreso.MarqueeAnimationSpeed = 30
            End If
        End If
    End Sub

    Private Sub ConfigurarGridPreview(grid As DataGridView, left As Integer, top As Integer, ancho As Integer, alto As Integer)
        grid.SetBounds(left, top, ancho, alto)
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        grid.ScrollBars = ScrollBars.Both
    End Sub

    Private Sub CargarEmpresas()
        ' Hereda la empresa activa -- no vuelve a forzar que el usuario
        ' la escoja.
        If Sesion.EmpresaActivaId > 0 Then selEmpresa.Fijar(Sesion.EmpresaActivaId)
    End Sub

    Private Sub SeleccionarArchivo(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Filter = "Access (*.accdb;*.mdb)|*.accdb;*.mdb"
            dlg.Title = "Selecciona la base de datos Access"
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtRuta.Text = dlg.FileName
        End Using
    End Sub

    Private Function EmpresaSeleccionada() As Integer?
        If Not selEmpresa.HayEmpresa Then Return Nothing
        Return selEmpresa.EmpresaId
    End Function

    ' Lee la regla de "tirar si vale menos de $X y lleva N meses sin
    ' movimiento" de los campos de la UI y la publica en
    ' ImportacionesPos antes de cualquier analisis. Devuelve False si
    ' algun valor no es valido.
    Private Function AplicarReglaBasura() As Boolean
        Dim valor As Decimal
        ' TryParse uses the current culture. Zero is allowed; negatives and non-numbers are
        ' rejected.
        If Not Decimal.TryParse(txtValorMinimo.Text.Trim(), valor) OrElse valor < 0 Then
            MessageBox.Show("El valor minimo tiene que ser un numero de pesos mayor o igual a cero." & Environment.NewLine & "Es el dinero de existencia por debajo del cual un articulo dormido se descarta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtValorMinimo.Focus()
            Return False
        End If
        Dim meses As Integer
        ' At least 1 month. Zero, negatives and text are rejected.
        If Not Integer.TryParse(txtMesesSinMovimiento.Text.Trim(), meses) OrElse meses < 1 Then
            MessageBox.Show("Los meses sin movimiento tienen que ser un numero entero de 1 o mas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtMesesSinMovimiento.Focus()
            Return False
        End If
        ' These are shared fields, so every action calls this first and re-reads the text boxes.
        ' Edits made after an analysis apply on the next preview or import.
        ImportacionesPos.ValorMinimoBasura = valor
        ImportacionesPos.MesesSinMovimiento = meses
        Return True
    End Function

    ' Pinta la fila del catalogo segun su estado, para verlo de un
    ' vistazo al listar:
    ' bloqueado = rojo, importado = gris, listo = normal
    Private Sub FormatearFilaCatalogo(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Header cells arrive with RowIndex -1.
        If e.RowIndex < 0 Then Return
        Dim cat = TryCast(gridCatalogos.Rows(e.RowIndex).DataBoundItem, ImportacionesPos.CatalogoResumenAccessDTO)
        If cat Is Nothing OrElse cat.Estado Is Nothing Then Return
        ' Prefix match, because the state carries the missing dependencies, e.g. "Bloqueado (falta
        ' 01, 05)". This text must stay in step with RefrescarEstadoCatalogos.
        If cat.Estado.StartsWith("Bloqueado") Then
            gridCatalogos.Rows(e.RowIndex).DefaultCellStyle.ForeColor = Color.Firebrick
        ElseIf cat.Estado = "Importado" Then
            gridCatalogos.Rows(e.RowIndex).DefaultCellStyle.ForeColor = Color.Gray
        Else
            ' Set explicitly so a row that was red or gray and is now "Listo" does not keep its
            ' old color.
            gridCatalogos.Rows(e.RowIndex).DefaultCellStyle.ForeColor = SystemColors.ControlText
        End If
    End Sub

    Private Sub MostrarPreview(preview As ImportacionesPos.PreviewCatalogoAccessDTO)
        lblAdvertencias.Text = If(preview.Advertencias IsNot Nothing AndAlso preview.Advertencias.Count > 0, String.Join(Environment.NewLine, preview.Advertencias), "Sin advertencias -- mapeo directo.")
        gridOrigen.DataSource = ConstruirTablaPreview(preview.ColumnasOrigen, preview.Muestra, True)
        gridDestino.DataSource = ConstruirTablaPreview(preview.ColumnasDestino, preview.Muestra, False)
    End Sub

    ''' <summary>
    ''' Every column is String so mixed JSON kinds fit. Both grids use the same sample rows; one
    ''' reads Origen and the other Destino.
    ''' </summary>
    Private Function ConstruirTablaPreview(columnas As List(Of String), filas As List(Of ImportacionesPos.MuestraFilaAccessDTO), muestraOrigen As Boolean) As DataTable
        Dim tabla As New DataTable()
        If columnas Is Nothing Then Return tabla
        For Each c In columnas
            tabla.Columns.Add(c, GetType(String))
        Next
        If filas IsNot Nothing Then
            For Each fila In filas
                Dim origen = If(muestraOrigen, fila.Origen, fila.Destino)
                Dim dr = tabla.NewRow()
                For Each c In columnas
                    ' A column missing from a row's dictionary, or a row with no dictionary, shows
                    ' as an empty cell.
                    dr(c) = If(origen IsNot Nothing AndAlso origen.ContainsKey(c), TextoDeJson(origen(c)), "")
                Next
                tabla.Rows.Add(dr)
            Next
        End If
        Return tabla
    End Function

    ''' <summary>
    ''' Strings come back without JSON quotes and booleans as "True"/"False". Numbers, objects and
    ''' arrays come back as their raw JSON text, so 12.50 shows as "12.50".
    ''' </summary>
    Private Function TextoDeJson(el As System.Text.Json.JsonElement) As String
        Select Case el.ValueKind
            Case System.Text.Json.JsonValueKind.Undefined, System.Text.Json.JsonValueKind.Null
                Return ""
            Case System.Text.Json.JsonValueKind.String
                Return el.GetString()
            Case System.Text.Json.JsonValueKind.True, System.Text.Json.JsonValueKind.False
                Return el.GetBoolean().ToString()
            Case Else
                Return el.GetRawText()
        End Select
    End Function

    ''' <summary>
    ''' Catalogs not in TablaDestinoPorCatalogo return Nothing, and the result then shows no
    ''' before/after counts.
    ''' </summary>
    Private Function ContarFilasDestino(codigo As String) As Integer?
        If Not TablaDestinoPorCatalogo.ContainsKey(codigo) Then Return Nothing
        Return ClienteApi.ContarFilasDestinoImportacion("ACCESS", codigo, Nothing)
    End Function

    ' Diálogo más grande que MessageBox cuando el texto es largo --
    ' un MessageBox tiene ancho fijo y corta las líneas largas sin
    ' ajuste
    Private Function MostrarDialogoLargo(texto As String, titulo As String, conBotonNo As Boolean) As DialogResult
        Using dlg As New Form() With {.Text = titulo, .StartPosition = FormStartPosition.CenterParent,
                                      .FormBorderStyle = FormBorderStyle.Sizable, .MinimizeBox = False,
                                      .MaximizeBox = True, .Width = 800, .Height = 600,
                                      .MinimumSize = New Size(500, 300)}
            Dim txt As New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Text = texto, .Dock = DockStyle.Fill, .BackColor = SystemColors.Window}
            Dim panel As New Panel() With {.Dock = DockStyle.Bottom, .Height = 55}
            Dim btnSi As New Button() With {.Text = If(conBotonNo, "Si", "Aceptar"), .Width = 120, .Height = 34, .DialogResult = DialogResult.Yes, .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
            Dim btnNo As New Button() With {.Text = "No", .Width = 120, .Height = 34, .DialogResult = DialogResult.No, .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .Visible = conBotonNo}
            AddHandler panel.Resize, Sub()
                                         btnSi.Top = 10 : btnNo.Top = 10
                                         ' Buttons are laid out from the right edge, 130 px per
                                         ' button (120 wide plus a 10 px gap). Example: a panel
                                         ' width of 784 puts Si at 524 and No at 654.
                                         btnSi.Left = panel.Width - If(conBotonNo, 260, 130)
                                         btnNo.Left = panel.Width - 130
                                     End Sub
            panel.Controls.Add(btnSi)
            panel.Controls.Add(btnNo)
            ' The Fill text box is added before the bottom panel so it sits at the front of the
            ' z-order and fills only the space the panel leaves. Reversing the order lets the text
            ' box run under the panel.
            dlg.Controls.Add(txt)
            dlg.Controls.Add(panel)
            dlg.AcceptButton = btnSi
            ' Without the No button, Escape also returns Yes, and callers that pass False ignore
            ' the result. Closing with the window's X returns Cancel, which the confirmations
            ' treat as No. Si carries Yes even when its text is "Aceptar".
            dlg.CancelButton = If(conBotonNo, btnNo, btnSi)
            TemaVisual.AplicarTema(dlg)
            Return dlg.ShowDialog(Me)
        End Using
    End Function

    ' Pregunta "¿Entendido, continuar con la importación?" en caso de
    ' haber advertencias conocidas.
    Private Function ConfirmarImportacion(codigo As String, nombre As String, advertencias As List(Of String)) As Boolean
        If advertencias Is Nothing OrElse advertencias.Count = 0 Then Return True
        Dim texto = $"El catalogo '{nombre}' tiene advertencias conocidas:" & Environment.NewLine & Environment.NewLine &
                    String.Join(Environment.NewLine, advertencias) & Environment.NewLine & Environment.NewLine &
                    "¿Entendido, continuar con la importacion?"
        Return MostrarDialogoLargo(texto, $"Confirmar importacion - {codigo}", True) = DialogResult.Yes
    End Function

    ' Si hay listas huerfanas con datos reales Y
    ' ADEMAS slots oficiales libres, pregunta (una sola pregunta,
    ' "a todos elijo para todos") a que slot vacio fusionarlas.
    ' Retorna lista de (idHuerfana, idOficial) a fusionar, Nothing si
    ' el usuario cancela. MENUDEO -> PUBLICO y 1/2 MAY -> MEDIO van
    ' preseleccionados.
    Private Function ElegirFusionListasPrecio(huerfanas As List(Of ImportacionesServerPos.ListaPrecioExistenteDTO), oficialesVacias As List(Of ImportacionesServerPos.ListaPrecioExistenteDTO)) As List(Of (IdHuerfana As Integer, IdOficial As Integer))
        Dim defaultPorCodigo As New Dictionary(Of String, String) From {{"MENUDEO", "PUBLICO"}, {"1/2 MAY", "MEDIO"}}

        Using dlg As New Form() With {.Text = "Fusionar listas de precio", .StartPosition = FormStartPosition.CenterParent,
                                      .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False,
                                      .MinimizeBox = False, .Width = 680}
            dlg.Controls.Add(New Label() With {
                .Text = $"Se encontraron {huerfanas.Count} lista(s) de precio que no coinciden con tus 5 slots oficiales, y ya tienen datos reales de una importacion anterior. Elige a que slot VACIO fusionar cada una -- ""(no fusionar)"" la deja como esta.",
                .Left = 15, .Top = 15, .Width = 630, .Height = 60
            })

            Dim filas As New List(Of (Huerfana As ImportacionesServerPos.ListaPrecioExistenteDTO, Combo As ComboBox))
            Dim y = 85
            For Each h In huerfanas
                Dim lbl As New Label() With {
                    .Text = $"{h.Codigo} - {h.Nombre}  ({h.FilasPrecios} precio(s), {h.FilasClientes} cliente(s))",
                    .Left = 15, .Top = y + 4, .Width = 340
                }
                dlg.Controls.Add(lbl)

                Dim cmb As New ComboBox() With {.Left = 360, .Top = y, .Width = 290, .DropDownStyle = ComboBoxStyle.DropDownList}
                cmb.Items.Add("(no fusionar)")
                For Each o In oficialesVacias
                    cmb.Items.Add($"{o.Codigo} - {o.Nombre}")
                Next
                ' Preselecciona el default por codigo si su slot oficial
                ' esta entre los vacios
                Dim indiceDefault As Integer = -1
                If defaultPorCodigo.ContainsKey(h.Codigo) Then
                    indiceDefault = oficialesVacias.FindIndex(Function(o) o.Codigo = defaultPorCodigo(h.Codigo))
                End If
                ' Combo index 0 is "(no fusionar)", so index i maps to oficialesVacias(i - 1).
                ' Example: with empty slots [PUBLICO, MEDIO], an orphan MENUDEO gets FindIndex 0
                ' and SelectedIndex 1.
                cmb.SelectedIndex = If(indiceDefault >= 0, indiceDefault + 1, 0)
                dlg.Controls.Add(cmb)

                filas.Add((h, cmb))
                y += 35
            Next

            Dim btnOk As New Button() With {.Text = "Continuar", .Left = 360, .Top = y + 15, .Width = 130, .DialogResult = DialogResult.OK}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 500, .Top = y + 15, .Width = 130, .DialogResult = DialogResult.Cancel}
            dlg.Controls.AddRange({btnOk, btnCancelar})
            ' Example: two orphans end at y = 155, so the buttons sit at 170 and the dialog height
            ' is 265.
            dlg.Height = y + 110
            dlg.AcceptButton = btnOk
            dlg.CancelButton = btnCancelar
            TemaVisual.AplicarTema(dlg)

            ' The same form is shown again after a failed check. Only OK can leave the loop with a
            ' result; any other close returns Nothing, which callers treat as cancel.
            While True
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
                ' No dejar fusionar 2 huerfanas al mismo slot oficial
                Dim elegidos = filas.Where(Function(f) f.Combo.SelectedIndex > 0).Select(Function(f) oficialesVacias(f.Combo.SelectedIndex - 1).Id).ToList()
                If elegidos.Count <> elegidos.Distinct().Count() Then
                    MessageBox.Show("No puedes fusionar 2 listas huerfanas al mismo slot oficial. Corrige antes de continuar.", "Fusionar listas de precio", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Continue While
                End If

                Dim resultado As New List(Of (IdHuerfana As Integer, IdOficial As Integer))()
                For Each f In filas
                    If f.Combo.SelectedIndex > 0 Then
                        Dim oficial = oficialesVacias(f.Combo.SelectedIndex - 1)
                        resultado.Add((f.Huerfana.Id, oficial.Id))
                    End If
                Next
                ' Returns an empty list, not Nothing, when every orphan is left unmerged.
                Return resultado
            End While
        End Using
    End Function

    ' Pregunta (una sola vez por batch) que almacen real va a ocupar
    ' la sucursal cuando ya hay ALMACEN existente y el Access trae
    ' varios almacenes. Retorna el codigo elegido o Nothing si cancela.
    ' La sucursal es una -- el resto de almacenes reales se crean nuevos
    ' amarrados a esa misma SucursalId, nunca sin sucursal.
    Private Function ElegirAlmacenPrincipal(filas As List(Of (Codigo As String, Nombre As String, Existencias As Integer)),
                                            existente As ImportacionesServerPos.AlmacenExistenteDTO, sugerido As String) As String
        Using dlg As New Form() With {.Text = "Elegir almacen principal", .StartPosition = FormStartPosition.CenterParent,
                                      .FormBorderStyle = FormBorderStyle.FixedDialog, .MaximizeBox = False,
                                      .MinimizeBox = False, .Width = 560, .Height = 330}
            dlg.Controls.Add(New Label() With {
                .Text = $"Ya existe 1 almacen (""{existente.Codigo} - {existente.Nombre}"") ligado a la sucursal actual, y se van a importar {filas.Count} almacenes reales." & Environment.NewLine & Environment.NewLine &
                        "Elige cual sustituye al existente (hereda su ID y su sucursal). El resto se crea nuevo, en la MISMA sucursal (nunca sin sucursal).",
                .Left = 15, .Top = 15, .Width = 520, .Height = 85
            })
            Dim radios As New List(Of RadioButton)
            Dim y = 110
            For Each f In filas
                Dim rb As New RadioButton() With {.Text = $"{f.Codigo} - {f.Nombre}  ({f.Existencias} existencia(s) aprox.)", .Left = 30, .Top = y, .Width = 490}
                rb.Checked = (f.Codigo = sugerido)
                rb.Tag = f.Codigo
                dlg.Controls.Add(rb)
                radios.Add(rb)
                y += 30
            Next
            ' Con muchos almacenes los botones bajan para no tapar las opciones
            Dim topBotones = Math.Max(250, y + 15)
            Dim btnOk As New Button() With {.Text = "Continuar", .Left = 275, .Top = topBotones, .Width = 120, .DialogResult = DialogResult.OK}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Left = 405, .Top = topBotones, .Width = 120, .DialogResult = DialogResult.Cancel}
            dlg.Controls.AddRange({btnOk, btnCancelar})
            dlg.Height = Math.Max(330, topBotones + 80)
            dlg.AcceptButton = btnOk
            dlg.CancelButton = btnCancelar
            TemaVisual.AplicarTema(dlg)

            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            Dim elegido As RadioButton = radios.FirstOrDefault(Function(r) r.Checked)
            ' If no option is checked, this behaves like cancel and returns Nothing.
            Return If(elegido IsNot Nothing, CStr(elegido.Tag), Nothing)
        End Using
    End Function

    Private Function SufijoSiEsLenta(codigo As String) As String
        ' Catalogo 10 (rangos de precio) y 13 (existencias) son los
        ' grandes -- avisar para no creer que la app esta colgada
        Return If(codigo = "10" OrElse codigo = "13",
                  " (catalogo grande, puede tardar varios minutos -- no cierres esta ventana)",
                  "")
    End Function

    Private Sub MostrarResultado(resultado As ImportacionesServerPos.ResultadoImportacionDTO, antes As Integer?, despues As Integer?)
        ' Counts appear only when both are known, e.g. " (antes 120 -> despues 345)".
        Dim conteo = If(antes.HasValue AndAlso despues.HasValue, $" (antes {antes.Value} -> despues {despues.Value})", "")
        lblEstado.Text = resultado.Mensaje & conteo
        lblEstado.ForeColor = If(resultado.Exitoso, Color.Green, Color.Firebrick)
    End Sub

    Private Async Sub AnalizarClick(sender As Object, e As EventArgs)
        ' Existence is checked on the trimmed path, the same text used by the analysis.
        If String.IsNullOrWhiteSpace(txtRuta.Text) OrElse Not System.IO.File.Exists(txtRuta.Text.Trim()) Then
            MessageBox.Show("Selecciona un archivo Access valido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim empresaId = EmpresaSeleccionada()
        If Not empresaId.HasValue Then
            MessageBox.Show("Selecciona la empresa destino.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Not AplicarReglaBasura() Then Return

        Dim ruta = txtRuta.Text.Trim()
        lblEstado.Text = "Analizando (puede tardar, esta leyendo el archivo completo)..."
        lblEstado.ForeColor = Color.Gray
        EstablecerOcupado(True)
        Try
            ' Todo el OleDb y el HTTP corre fuera del hilo de la UI --
            ' asi la barra de progreso, el bloqueo de botones y el reloj
            ' de espera siguen vivos mientras se analiza
            catalogosCargados = Await Task.Run(Function() ImportacionesPos.AnalizarCatalogosAccess(ruta, empresaId.Value))
            rutaAnalizada = ruta
            ' La fila y el preview del analisis anterior no valen para este: se
            ' vuelve a elegir el catalogo.
            previewActual = Nothing
            gridCatalogos.DataSource = Nothing
            lblAdvertencias.Text = ""
            gridOrigen.DataSource = Nothing
            gridDestino.DataSource = Nothing
            ' Estado real por catalogo (contra lo ya aplicado en el
            ' server) -- un catalogo ya importado no puede volver a tirar
            Await RefrescarEstadoCatalogos(empresaId.Value)
            lblEstado.Text = $"{catalogosCargados.Count} catalogo(s) encontrado(s). Selecciona uno para ver el preview."
            lblEstado.ForeColor = Color.Green
        Catch ex As Exception
            lblEstado.Text = "Error al analizar: " & ex.Message
            lblEstado.ForeColor = Color.Firebrick
        Finally
            EstablecerOcupado(False)
        End Try
    End Sub

    ' Marca cada catalogo del asistente como Importado/Bloqueado/Listo
    ' consultando al server que esta ya aplicado. Re-vincula el grid
    ' para que el cambio de estado y el color de fila se vean al
    ' instante.
    Private Async Function RefrescarEstadoCatalogos(empresaId As Integer) As Task
        Dim aplicados = Await Task.Run(Function() ImportacionesPos.ObtenerRutinasAccessAplicadas(empresaId))
        If catalogosCargados Is Nothing Then Return
        For Each c In catalogosCargados
            ' Imported takes precedence. A catalog that is not imported is "Listo" only when
            ' ObtenerDependenciasFaltantes returns no codes.
            If aplicados.Contains(c.Codigo) Then
                c.Estado = "Importado"
            Else
                Dim faltantes = ImportacionesPos.ObtenerDependenciasFaltantes(c.Codigo, aplicados)
                c.Estado = If(faltantes.Count > 0, $"Bloqueado (falta {String.Join(", ", faltantes)})", "Listo")
            End If
        Next
        ' Setting Nothing first forces a rebind. The list is the same instance and List(Of T)
        ' raises no change notifications, so reassigning it alone would not show the new Estado
        ' texts or colors.
        Dim filaActual = If(gridCatalogos.CurrentRow IsNot Nothing, gridCatalogos.CurrentRow.Index, -1)
        RemoveHandler gridCatalogos.SelectionChanged, AddressOf CatalogoSeleccionado
        Try
            gridCatalogos.DataSource = Nothing
            gridCatalogos.DataSource = catalogosCargados
            If filaActual >= 0 AndAlso filaActual < gridCatalogos.Rows.Count Then
                gridCatalogos.CurrentCell = gridCatalogos.Rows(filaActual).Cells("codigo")
            Else
                gridCatalogos.CurrentCell = Nothing
                gridCatalogos.ClearSelection()
            End If
        Finally
            AddHandler gridCatalogos.SelectionChanged, AddressOf CatalogoSeleccionado
        End Try
    End Function

    Private Async Sub CatalogoSeleccionado(sender As Object, e As EventArgs)
        If gridCatalogos.CurrentRow Is Nothing Then Return
        Dim cat = TryCast(gridCatalogos.CurrentRow.DataBoundItem, ImportacionesPos.CatalogoResumenAccessDTO)
        If cat Is Nothing Then Return
        Dim empresaId = EmpresaSeleccionada()
        If Not empresaId.HasValue Then Return
        ' A bad rule value shows its message on each selection change and stops the preview from
        ' loading.
        If Not AplicarReglaBasura() Then Return

        Dim ruta = rutaAnalizada
        lblEstado.Text = "Cargando preview de " & cat.Nombre & "..."
        lblEstado.ForeColor = Color.Gray
        EstablecerOcupado(True)
        Try
            previewActual = Await Task.Run(Function() ImportacionesPos.AnalizarCatalogoAccess(ruta, cat.Codigo, empresaId.Value))
            MostrarPreview(previewActual)
            lblEstado.Text = $"{previewActual.ConteoEsperado} fila(s) esperada(s) de {previewActual.ConteoOrigenTotal} en el origen."
            lblEstado.ForeColor = Color.Black
        Catch ex As Exception
            ' Clearing previewActual keeps "Importar este catalogo" from importing the preview of
            ' a previously selected catalog.
            previewActual = Nothing
            lblAdvertencias.Text = ""
            gridOrigen.DataSource = Nothing
            gridDestino.DataSource = Nothing
            lblEstado.Text = "Error al cargar preview: " & ex.Message
            lblEstado.ForeColor = Color.Firebrick
        Finally
            EstablecerOcupado(False)
        End Try
    End Sub

    Private Async Sub ImportarUnoClick(sender As Object, e As EventArgs)
        If previewActual Is Nothing Then
            MessageBox.Show("Selecciona un catalogo y espera a que cargue el preview.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim empresaId = EmpresaSeleccionada()
        If Not empresaId.HasValue Then Return
        If Not AplicarReglaBasura() Then Return
        ' A single import always asks interactively. Clearing the flag keeps decisions left from
        ' an earlier batch from being reused here.
        _decisionesTomadas = False
        If Not ConfirmarImportacion(previewActual.Codigo, previewActual.Nombre, previewActual.Advertencias) Then Return

        EstablecerOcupado(True)
        Try
            ' Captured in a local so the background lambdas and both counts use the same code.
            Dim codigo = previewActual.Codigo
            Dim antes = Await Task.Run(Function() ContarFilasDestino(codigo))
            lblEstado.Text = "Importando " & previewActual.Nombre & "..." & SufijoSiEsLenta(codigo)
            lblEstado.ForeColor = Color.Gray
            ' Almacenes (05) y listas de precio (04) pasan por sus
            ' preguntas de merge/fusion antes de la importacion normal
            Dim resultado = Await EjecutarImportacionCatalogo(previewActual, empresaId.Value)

            Dim despues = Await Task.Run(Function() ContarFilasDestino(codigo))
            MostrarResultado(resultado, antes, despues)
            Await RefrescarEstadoCatalogos(empresaId.Value)
        Catch ex As Exception
            SistemaBootstrap.EscribirLogImportacion("ERROR inesperado en ImportarUnoClick: " & ex.ToString())
            lblEstado.Text = "Error inesperado: " & ex.Message
            lblEstado.ForeColor = Color.Firebrick
        Finally
            EstablecerOcupado(False)
        End Try
    End Sub

    ' Corre las dos preguntas "a todos elijo para todos"
    ' UNA vez, justo despues de analizar y ANTES de importar. Asi el
    ' batch solo pregunta al principio, una a la vez, sin duplicados ni
    ' tres dialogos al hilo.
    Private Async Function PreguntarDecisiones(analizados As List(Of (Catalogo As ImportacionesPos.CatalogoResumenAccessDTO, Preview As ImportacionesPos.PreviewCatalogoAccessDTO)), empresaId As Integer) As Task
        ' Every stored decision is cleared first, so nothing carries over from a previous batch,
        ' including an earlier cancel.
        _decisionesTomadas = False
        _almacenPrincipalElegido = Nothing
        _almacenMergeCancelado = False
        _fusionListasElegida = Nothing
        _fusionListasCancelada = False

        ' Almacenes: si el Access trae 2 o mas y ya existe uno solo,
        ' pregunta cual de los reales lo sustituye
        Dim preAlmacen = analizados.FirstOrDefault(Function(a) a.Catalogo.Codigo = "05")
        ' FirstOrDefault on a value tuple gives a default tuple when "05" is not in the batch.
        ' Preview is then Nothing and the question is skipped.
        If preAlmacen.Preview IsNot Nothing Then
            Dim filas As New List(Of (Codigo As String, Nombre As String, Existencias As Integer))()
            For Each fila In preAlmacen.Preview.Muestra
                Dim existencias = 0
                ' A value that is not a whole number, e.g. "12.5", fails TryParse and counts as 0
                ' existences.
                If fila.Origen.ContainsKey("Existencias (aprox)") Then Integer.TryParse(TextoDeJson(fila.Origen("Existencias (aprox)")), existencias)
                filas.Add((TextoDeJson(fila.Destino("codigo")), TextoDeJson(fila.Destino("nombre")), existencias))
            Next
            ' These conditions (two or more source rows, exactly one existing warehouse) must
            ' match the ones in IntentarImportarAlmacenesConMerge. If the import reaches the merge
            ' case but no choice was stored here, _decisionesTomadas is True with
            ' _almacenPrincipalElegido Nothing. The warehouse catalog then ends as "cancelled"
            ' without asking.
            If filas.Count >= 2 Then
                Dim almacenes = Await Task.Run(Function() ClienteApi.ObtenerAlmacenesEmpresa(empresaId))
                If almacenes.Count = 1 Then
                    ' The warehouse with the most stock wins. On a tie the earlier row wins, since
                    ' OrderByDescending keeps input order for equal keys.
                    Dim sugerido = filas.OrderByDescending(Function(f) f.Existencias).First().Codigo
                    _almacenPrincipalElegido = ElegirAlmacenPrincipal(filas, almacenes(0), sugerido)
                    _almacenMergeCancelado = (_almacenPrincipalElegido Is Nothing)
                End If
            End If
        End If

        Dim preListas = analizados.FirstOrDefault(Function(a) a.Catalogo.Codigo = "04")
        If preListas.Preview IsNot Nothing Then
            Dim existentes = Await Task.Run(Function() ClienteApi.ObtenerListasPrecioExistentesEmpresa(empresaId))
            Dim huerfanas = existentes.Where(Function(l) Not l.EsOficial AndAlso (l.FilasPrecios > 0 OrElse l.FilasClientes > 0)).ToList()
            Dim oficialesVacias = existentes.Where(Function(l) l.EsOficial AndAlso l.FilasPrecios = 0 AndAlso l.FilasClientes = 0).ToList()
            ' Same orphan and empty-slot filters as IntentarFusionarListasPrecioHuerfanas; keep
            ' both identical. A batch that reaches the fusion case with nothing stored here gets a
            ' Nothing list and reports the fusion as cancelled.
            If huerfanas.Count > 0 AndAlso oficialesVacias.Count > 0 Then
                _fusionListasElegida = ElegirFusionListasPrecio(huerfanas, oficialesVacias)
                _fusionListasCancelada = (_fusionListasElegida Is Nothing)
            End If
        End If

        ' Set even when no dialog was shown. From here on the merge and fusion steps read only the
        ' stored choices and never prompt.
        _decisionesTomadas = True
    End Function

    Private Async Sub ImportarTodoClick(sender As Object, e As EventArgs)
        If catalogosCargados Is Nothing OrElse catalogosCargados.Count = 0 Then
            MessageBox.Show("Corre Analizar primero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim empresaId = EmpresaSeleccionada()
        If Not empresaId.HasValue Then Return
        If Not AplicarReglaBasura() Then Return

        ' Solo los marcados con la palomita (Seleccionar) van al batch
        ' -- el usuario elige cuales incluir
        Dim seleccionados = catalogosCargados.Where(Function(c) c.Seleccionado).OrderBy(Function(c) c.Codigo).ToList()
        If seleccionados.Count = 0 Then
            MessageBox.Show("No hay ningun catalogo marcado (columna de check) para importar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim ruta = rutaAnalizada

        _decisionesTomadas = False
        ' The maximum is one step per selected catalog. Each catalog advances the bar once, either
        ' by a failed analysis or by its import.
        EstablecerOcupado(True, True, seleccionados.Count)
        Dim reporte As New StringBuilder()
        Try
            ' Un solo analisis completo de la tanda, todas
            ' las advertencias juntas, UNA sola vez al principio, y
            ' solo entonces se pregunta. Despues de eso el batch corre
            ' en automatico -- no interrumpe a cada catalogo.
            Dim analizados As New List(Of (Catalogo As ImportacionesPos.CatalogoResumenAccessDTO, Preview As ImportacionesPos.PreviewCatalogoAccessDTO))()
            Dim procesados = 0
            For Each cat In seleccionados
                lblEstado.Text = $"[{procesados + 1}/{seleccionados.Count}] Analizando {cat.Nombre} ({cat.Codigo})..."
                lblEstado.ForeColor = Color.Gray
                Try
                    ' Each preview is shown as it is analyzed, so the last one analyzed stays on
                    ' screen.
                    Dim preview = Await Task.Run(Function() ImportacionesPos.AnalizarCatalogoAccess(ruta, cat.Codigo, empresaId.Value))
                    MostrarPreview(preview)
                    analizados.Add((cat, preview))
                Catch ex As Exception
                    reporte.AppendLine(cat.Codigo & " " & cat.Nombre & ": ERROR al analizar - " & ex.Message)
                    procesados += 1
                    prgProgreso.Value = procesados
                End Try
            Next

            ' Avisos -- preguntados todos juntos, una sola vez. Los
            ' catalogos sin advertencias no molestan al usuario
            Dim conAvisos = analizados.Where(Function(a) a.Preview.Advertencias IsNot Nothing AndAlso a.Preview.Advertencias.Count > 0).ToList()
            Dim confirmado = True
            If conAvisos.Count > 0 Then
                Dim sb As New StringBuilder()
                sb.AppendLine($"{conAvisos.Count} de {analizados.Count} catalogo(s) tienen advertencias conocidas:")
                For Each a In conAvisos
                    sb.AppendLine()
                    sb.AppendLine($"{a.Catalogo.Codigo} - {a.Catalogo.Nombre}:")
                    For Each adv In a.Preview.Advertencias
                        sb.AppendLine($"   - {adv}")
                    Next
                Next
                sb.AppendLine()
                sb.Append($"¿Entendido, continuar con la importacion de los {analizados.Count} catalogo(s) analizado(s)?")
                confirmado = MostrarDialogoLargo(sb.ToString(), $"Confirmar importacion ({analizados.Count} catalogo(s))", True) = DialogResult.Yes
            End If
            ' Cancelling still falls through to the state refresh and the report dialog below.
            If Not confirmado Then
                reporte.AppendLine("Importacion cancelada por el usuario -- ningun catalogo se aplico.")
            Else
                ' Decisiones de datos a la vista del caso real (almacenes,
                ' listas de precio huerfanas) -- se piden UNA vez, aqui,
                ' antes de despachar el batch
                Await PreguntarDecisiones(analizados, empresaId.Value)

                For Each a In analizados
                    Dim antes = Await Task.Run(Function() ContarFilasDestino(a.Catalogo.Codigo))
                    lblEstado.Text = $"[{procesados + 1}/{seleccionados.Count}] Importando {a.Catalogo.Nombre}...{SufijoSiEsLenta(a.Catalogo.Codigo)}"
                    ' Marquee while one catalog runs, so the bar keeps moving during a long
                    ' import. It switches back to Continuous afterwards so the per-catalog Value
                    ' shows again.
                    prgProgreso.Style = ProgressBarStyle.Marquee
                    prgProgreso.MarqueeAnimationSpeed = 30
                    Dim resultado = Await EjecutarImportacionCatalogo(a.Preview, empresaId.Value)
                    prgProgreso.Style = ProgressBarStyle.Continuous
                    Dim despues = Await Task.Run(Function() ContarFilasDestino(a.Catalogo.Codigo))
                    ' One report line per catalog: OK or the server message, plus the counts when
                    ' both are known.
                    reporte.AppendLine(a.Catalogo.Codigo & " " & a.Catalogo.Nombre & ": " & If(resultado.Exitoso, "OK", "ERROR - " & resultado.Mensaje) & If(antes.HasValue AndAlso despues.HasValue, $" (antes {antes.Value} -> despues {despues.Value})", ""))
                    procesados += 1
                    prgProgreso.Value = procesados
                Next

                ' Saldos iniciales CxC/CxP
                lblEstado.Text = "Aplicando saldos iniciales (CxC/CxP)..."
                ' Runs after every confirmed batch, whatever catalogs were selected or failed. It
                ' has no Try of its own, so an exception here goes to the outer handler. That
                ' stops the batch and skips the tax, short-name and stock steps below.
                Dim saldos = Await Task.Run(Function() ImportacionesPos.EjecutarProcesarSaldosInicialesAba(empresaId.Value))
                reporte.AppendLine()
                reporte.AppendLine("18 Aplicar saldos iniciales CxC/CxP: " & If(saldos.Exitoso, "OK", "ERROR") & " - " & saldos.Mensaje)

                ' Impuestos segun familia: cada articulo lleva el impuesto
                ' que le toca segun SU familia y se reactiva solo -- nada
                ' queda desactivado por faltarle impuesto. Es la misma
                ' herramienta "Actualizar impuestos segun familia".
                lblEstado.Text = "Aplicando impuestos segun la familia de cada articulo..."
                Try
                    ' The tuple order differs from the message order: Item1 IVA, Item2 IEPS, Item4
                    ' reactivated, Item3 still off.
                    Dim imp = Await Task.Run(Function() ClienteApi.AplicarImpuestosPorFamilia(True))
                    reporte.AppendLine($"19 Impuestos segun familia: OK - {imp.Item1} IVA, {imp.Item2} IEPS, {imp.Item4} articulo(s) reactivado(s), {imp.Item3} que siguen apagados")
                Catch ex As Exception
                    reporte.AppendLine($"19 Impuestos segun familia: ERROR - {ex.Message}")
                    reporte.AppendLine("   Los articulos sin impuesto quedan DESACTIVADOS y no se pueden vender.")
                    reporte.AppendLine("   Corrase a mano en Inventarios > Procesos > Actualizar impuestos segun familia.")
                End Try

                ' Nombres cortos -- la etiqueta que ve el que atiende en el
                ' punto de venta, sin que haya que correr a mano "Generar
                ' nombres cortos"
                lblEstado.Text = "Generando los nombres cortos del catalogo..."
                Try
                    Dim nc = Await Task.Run(Function() ClienteApi.GenerarNombresCortos(True))
                    ' The repeated count is added only when it is above zero.
                    reporte.AppendLine($"19b Nombres cortos: OK - {nc.Item1} etiqueta(s) generadas, {nc.Item2} sin cambio{If(nc.Item3 > 0, $", {nc.Item3} repetida(s) por descripcion duplicada", "")}")
                Catch ex As Exception
                    reporte.AppendLine($"19b Nombres cortos: ERROR - {ex.Message}")
                    reporte.AppendLine("   El punto de venta va a mostrar la descripcion completa en cada boton.")
                    reporte.AppendLine("   Corrase a mano en Punto de venta > Procesos > Generar nombres cortos.")
                End Try

                ' Saldo inicial de inventario -- la existencia importada se
                ' vuelve un movimiento de kardex que la justifique
                lblEstado.Text = "Sembrando el saldo inicial de inventario..."
                Try
                    Dim sembrados = Await Task.Run(Function() ClienteApi.SembrarSaldoInicialInventario())
                    reporte.AppendLine($"20 Saldo inicial de inventario: OK - {sembrados} movimiento(s) sembrado(s)")
                Catch ex As Exception
                    reporte.AppendLine($"20 Saldo inicial de inventario: ERROR - {ex.Message}")
                    reporte.AppendLine("   La existencia queda sin kardex que la explique y el verificador de")
                    reporte.AppendLine("   inventario dara falsos positivos. Se resiembra sola al reiniciar el servidor.")
                End Try
            End If

            Await RefrescarEstadoCatalogos(empresaId.Value)
            lblEstado.Text = "Importacion completa."
            lblEstado.ForeColor = Color.Green
            MostrarDialogoLargo(reporte.ToString(), "Resultado de la importacion", False)
        Catch ex As Exception
            SistemaBootstrap.EscribirLogImportacion("ERROR inesperado en ImportarTodoClick: " & ex.ToString())
            reporte.AppendLine("ERROR INESPERADO -- se detuvo el batch: " & ex.Message)
            lblEstado.Text = "Error inesperado, se detuvo la importacion."
            lblEstado.ForeColor = Color.Firebrick
            MostrarDialogoLargo(reporte.ToString(), "Resultado de la importacion (con error)", False)
        Finally
            EstablecerOcupado(False)
        End Try
    End Sub

    ' Escala 05 -- almacenes: si ya hay un solo cat_almacenes existente
    ' y el Access trae varios almacenes, pregunta cual reutilizar
    ' (hereda su ID y su sucursal). El resto de almacenes reales se
    ' crea amarrado a esa MISMA sucursal, nunca sin sucursal. Cuando
    ' hay cero o mas de uno existente, no pregunta -- el engine maneja
    ' ambos casos por su cuenta.
    Private Async Function IntentarImportarAlmacenesConMerge(preview As ImportacionesPos.PreviewCatalogoAccessDTO, empresaId As Integer) As Task(Of ImportacionesServerPos.ResultadoImportacionDTO)
        Dim filas As New List(Of (Codigo As String, Nombre As String, Existencias As Integer))()
        For Each fila In preview.Muestra
            Dim codigo = TextoDeJson(fila.Destino("codigo"))
            Dim nombre = TextoDeJson(fila.Destino("nombre"))
            Dim existencias = 0
            If fila.Origen.ContainsKey("Existencias (aprox)") Then Integer.TryParse(TextoDeJson(fila.Origen("Existencias (aprox)")), existencias)
            filas.Add((codigo, nombre, existencias))
        Next
        ' Nothing tells the caller to do the normal import. Only two or more source warehouses
        ' with exactly one existing warehouse take the merge path.
        If filas.Count < 2 Then Return Nothing

        Dim almacenes = Await Task.Run(Function() ClienteApi.ObtenerAlmacenesEmpresa(empresaId))
        If almacenes.Count <> 1 Then Return Nothing
        ' Se sugiere el almacen con mas existencias
        Dim sugerido = filas.OrderByDescending(Function(f) f.Existencias).First().Codigo

        ' Con batch "todos elijo para todos" usa lo elegido una sola vez
        ' al principio. Un solo catalogo (Importar uno) pregunta como
        ' siempre.
        Dim principal As String
        ' In a batch, the choice made at the start is used, including a cancel. Outside a batch
        ' the dialog is shown here.
        If _decisionesTomadas Then
            If _almacenMergeCancelado Then
                Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "Importacion de almacenes cancelada por el usuario."}
            End If
            principal = _almacenPrincipalElegido
        Else
            principal = ElegirAlmacenPrincipal(filas, almacenes(0), sugerido)
        End If
        If principal Is Nothing Then
            Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "Importacion de almacenes cancelada por el usuario."}
        End If
        Dim mapeos = filas.Select(Function(f) (f.Codigo, f.Nombre)).ToList()
        ' The single existing warehouse's Id and SucursalId are passed, so every imported
        ' warehouse is tied to that branch.
        Return Await Task.Run(Function() ClienteApi.AplicarAlmacenesConMerge(almacenes(0).Id, almacenes(0).SucursalId, mapeos, principal, empresaId))
    End Function

    ' Escala 04 -- fusion de listas de precio huerfanas con datos reales
    ' a slots oficiales libres. Con batch "todos elijo para todos" se
    ' usa la decision tomada UNA sola vez al principio del batch -- no
    ' se repite en cada import. Sin decision previa (importar uno)
    ' pregunta como siempre.
    Private Async Function IntentarFusionarListasPrecioHuerfanas(empresaId As Integer) As Task(Of ImportacionesServerPos.ResultadoImportacionDTO)
        ' Re-read at import time, not reused from the batch question.
        Dim existentes = Await Task.Run(Function() ClienteApi.ObtenerListasPrecioExistentesEmpresa(empresaId))
        Dim huerfanas = existentes.Where(Function(l) Not l.EsOficial AndAlso (l.FilasPrecios > 0 OrElse l.FilasClientes > 0)).ToList()
        If huerfanas.Count = 0 Then Return Nothing
        Dim oficialesVacias = existentes.Where(Function(l) l.EsOficial AndAlso l.FilasPrecios = 0 AndAlso l.FilasClientes = 0).ToList()
        ' Sin slots oficiales vacios no hay a donde fusionar
        If oficialesVacias.Count = 0 Then Return Nothing

        Dim fusiones As List(Of (IdHuerfana As Integer, IdOficial As Integer))
        If _decisionesTomadas Then
            If _fusionListasCancelada Then
                Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "Fusion de listas de precio cancelada por el usuario."}
            End If
            fusiones = _fusionListasElegida
        Else
            fusiones = ElegirFusionListasPrecio(huerfanas, oficialesVacias)
        End If
        ' Nothing means the dialog was cancelled. An empty list means every row was left as "(no
        ' fusionar)", which counts as success with no change.
        If fusiones Is Nothing Then Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "Fusion de listas de precio cancelada por el usuario."}
        If fusiones.Count = 0 Then Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = "No se eligio ninguna fusion -- las listas huerfanas se dejaron como estaban."}

        Dim reporteFusion As New StringBuilder()
        Dim filasTotales = 0
        For Each f In fusiones
            Dim idHuerfana = f.IdHuerfana, idOficialDestino = f.IdOficial
            Dim resultado = Await Task.Run(Function() ClienteApi.FusionarListaPrecio(idHuerfana, idOficialDestino, empresaId))
            reporteFusion.AppendLine(resultado.Mensaje)
            If resultado.Exitoso Then filasTotales += resultado.FilasProcesadas
        Next
        ' Exitoso is True even if some fusions failed. Failures show only in the joined messages,
        ' and their rows are not added to FilasProcesadas.
        Return New ImportacionesServerPos.ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = reporteFusion.ToString(), .FilasProcesadas = filasTotales}
    End Function

    ' Corre UN catalogo del asistente con las precondiciones de la
    ' escala correspondiente: almacenes (05) intenta el merge con el
    ' almacen existente, listas de precio (04) la fusion de huerfanas;
    ' si ninguna aplica, va la importacion normal.
    Private Async Function EjecutarImportacionCatalogo(preview As ImportacionesPos.PreviewCatalogoAccessDTO, empresaId As Integer) As Task(Of ImportacionesServerPos.ResultadoImportacionDTO)
        ' A result that is not Nothing from the merge or fusion path becomes this catalog's
        ' result, and the normal import below does not run for it. That includes the "cancelled"
        ' results. Only Nothing falls through to GenerarYAplicarCatalogoAccess.
        If preview.Codigo = "05" Then
            ' Escala 05 -- merge 1:1 (nunca sin sucursal)
            Dim merge = Await IntentarImportarAlmacenesConMerge(preview, empresaId)
            If merge IsNot Nothing Then Return merge
        ElseIf preview.Codigo = "04" Then
            ' Escala 04 -- fusion de huerfanas a slots oficiales libres
            Dim fusion = Await IntentarFusionarListasPrecioHuerfanas(empresaId)
            If fusion IsNot Nothing Then Return fusion
        End If
        Dim ruta = rutaAnalizada
        Dim codigo = preview.Codigo
        Return Await Task.Run(Function() ImportacionesPos.GenerarYAplicarCatalogoAccess(ruta, codigo, empresaId))
    End Function

End Class
