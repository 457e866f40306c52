' This form edits the ticket templates that ClienteApi returns. The left grid lists them grouped
' by module, and picking one fills the presentation controls and the body editor. The body can be
' edited in two ways: as rows with a size and a text (Diseño tab) or as raw text (Texto tab).
' Switching tabs converts one into the other, and CuerpoActual reads whichever tab is active.
' Every edit restarts a short timer, and when it fires the unsaved values are simulated on the
' server and drawn in the papel panel. Saving, returning to factory and restoring a version all go
' through ClienteApi and then rebuild the list with Cargar. idActual holds the selected template
' id, and every action returns early while it is zero or less.
Imports System.ComponentModel
Imports System.Globalization


Public Class PlantillaTicketForm
    Inherits Form

    ''' <summary>
    ''' Font names offered first in the font combo, in this order, but only those installed on the
    ''' machine.
    ''' </summary>
    Private Shared ReadOnly LetrasProbadas() As String = {"Consolas", "Courier New", "Lucida Console"}
    ''' <summary>
    ''' Choices of the size column in the Diseño grid. "Normal" writes no prefix, and the other
    ''' three become {medio}, {alto} and {grande} at the start of a body line, lower-cased by
    ''' GridACuerpo.
    ''' </summary>
    Private Shared ReadOnly Tamanos() As String = {"Normal", "Medio", "Alto", "Grande"}

    ''' <summary>
    ''' Field names listed in lstCampos. InsertarCampo wraps the selected one in braces and appends
    ''' it to the current row.
    ''' </summary>
    Private Shared ReadOnly CamposDisponibles() As String = {
        "logo", "empresa", "sucursal", "domicilio", "telefono", "rfc",
        "tipo", "folio", "fecha", "hora", "usuario", "caja", "cliente",
        "surtidor", "proveedor", "almacen", "observaciones", "condicion",
        "estatus", "leyenda", "factura",
        "subtotal", "descuento", "impuestos", "total", "ahorro", "saldo",
        "cobrado", "recibido", "cambio", "piezas", "kilos",
        "cantidad", "unidad", "descripcion", "precio", "importe", "devuelto",
        "formapago", "referencia"}

    ''' <summary>
    ''' Builds the help text shown under the raw body editor, one entry per line, joined with the
    ''' platform newline.
    ''' </summary>
    Private Shared Function MarcasYCampos() As String
        Dim lineas As New List(Of String) From {
            "COMO SE ESCRIBE  {campo}   {campo:>12} a la derecha   {campo:<12} a la izquierda   {-} {=} una raya al ancho",
            "                 {campo:~16} columna de 16 que NO recorta: lo que no cabe sigue abajo, en la misma columna",
            "                 {grande} al inicio del renglon: al DOBLE de tamano, compuesto a la mitad de columnas",
            "                 {medio} al inicio del renglon: a 1.5 veces (entre normal y grande), compuesto a 2/3 de las columnas",
            "                 {alto} al inicio del renglon: al DOBLE de alto y ancho normal (las mismas columnas, letra mas alta)",
            "                 {#partidas} ... {/partidas} y {#pagos} ... {/pagos} se repiten por cada renglon",
            "                 Un renglon cuyas marcas salgan TODAS vacias no se imprime. Las columnas deben sumar el ancho.",
            "",
            "DEL NEGOCIO      logo  empresa  sucursal  domicilio  telefono  rfc",
            "DEL DOCUMENTO    tipo  folio  fecha  hora  usuario  caja  cliente  surtidor  proveedor  almacen",
            "                 observaciones  condicion  estatus  leyenda  factura",
            "DEL DINERO       subtotal  descuento  impuestos  total  ahorro  saldo  cobrado  recibido  cambio",
            "                 piezas (cuantos productos)  kilos",
            "EN {#partidas}   cantidad  unidad  descripcion  precio  importe  devuelto",
            "EN {#pagos}      formapago  referencia  importe"}
        Return String.Join(Environment.NewLine, lineas)
    End Function

    ''' <summary>
    ''' Template list bound to a sorted DataView. Most of its columns are hidden, but GridSeleccion
    ''' and the reselect loops still read them by name.
    ''' </summary>
    Private ReadOnly grid As New DataGridView
    Private ReadOnly txtNombre As New TextBox
    ''' <summary>
    ''' Column width of the ticket. GridSeleccion and CargarVersionEnEditor clamp stored values to
    ''' this same 20..64 range, because a NumericUpDown throws when Value is set outside
    ''' Minimum..Maximum.
    ''' </summary>
    Private ReadOnly nudAncho As New NumericUpDown With {
        .Minimum = 20, .Maximum = 64, .Value = 40}
    Private ReadOnly chkNegrita As New CheckBox With {.Text = "Negrita"}
    ''' <summary>
    ''' Letter scale from 0.5 to 2 in steps of 0.05. Stored values are clamped against these bounds
    ''' when loaded.
    ''' </summary>
    Private ReadOnly nudEscala As New NumericUpDown With {
        .Minimum = 0.5D, .Maximum = 2, .DecimalPlaces = 2,
        .Increment = 0.05D, .Value = 1}
    Private ReadOnly cboFuente As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Maximum point size from 6 to 16 in half points.
    ''' </summary>
    Private ReadOnly nudTamano As New NumericUpDown With {
        .Minimum = 6, .Maximum = 16, .DecimalPlaces = 1,
        .Increment = 0.5D, .Value = 9}
    Private ReadOnly chkCursiva As New CheckBox With {.Text = "Cursiva"}
    Private ReadOnly txtCuerpo As New TextBox With {
        .Multiline = True, .ScrollBars = ScrollBars.Both, .WordWrap = False,
        .Font = New Font(FontFamily.GenericMonospace, 9.5F)}
    Private ReadOnly papel As New PapelTicketPanel
    Private ReadOnly tabs As New TabControl
    Private ReadOnly gridRen As New DataGridView
    Private ReadOnly lstCampos As New ListBox
    Private ReadOnly cboDocumento As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' Debounce timer for the preview. ProgramarSimulacion restarts it, and its Tick handler stops
    ''' it before refreshing, so one burst of edits causes one simulation.
    ''' </summary>
    Private ReadOnly tmrSimular As New Timer
    Private tabDiseno As TabPage
    Private tabTexto As TabPage
    Private ReadOnly lblAviso As New Label With {.AutoSize = False, .ForeColor = Color.FromArgb(185, 28, 28)}
    ''' <summary>
    ''' Id of the template loaded in the editor. It stays 0 until a grid row is selected, and the
    ''' buttons do nothing while it is 0 or less.
    ''' </summary>
    Private idActual As Integer

    ''' <summary>
    ''' The order matters: controls must exist before CargarDocumentos and Cargar fill them. Cargar
    ''' binds the grid, which loads the first selected row into the editor. The theme is applied
    ''' last, after every control has been added.
    ''' </summary>
    Public Sub New()
        Text = "Editor de tickets"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(1500, 880)
        Size = New Size(1500, 880)
        Construir()
        CargarDocumentos()
        Cargar()
        TemaVisual.AplicarTema(Me)
        ' F5 recarga los datos de la ventana en vivo.
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)
    End Sub

    Private Sub Construir()
        grid.SetBounds(16, 16, 330, 300)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        grid.ReadOnly = True
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Loads the selected template into the editor whenever the current row changes, including
        ' after each rebinding in Cargar.
        AddHandler grid.SelectionChanged, AddressOf GridSeleccion
        ' Dentro de cada modulo el nombre completo se VE una sola vez
        ' (en su primera fila); las de abajo lo muestran en blanco.
        ' La fila sigue mandando por codigo.
        AddHandler grid.CellFormatting,
            Sub(s, e)
                ' Rows are sorted by ordenmod and then nombre, so rows of one module are adjacent.
                ' Each cell is compared with the displayed row above it. For modules Ventas,
                ' Ventas, Compras the column shows "Ventas", "" and "Compras".
                If e.RowIndex > 0 AndAlso grid.Columns(e.ColumnIndex).Name = "modulo" Then
                    Dim mismo = Convert.ToString(grid.Rows(e.RowIndex).Cells("modulo").Value)
                    Dim arriba = Convert.ToString(grid.Rows(e.RowIndex - 1).Cells("modulo").Value)
                    If mismo = arriba Then
                        e.Value = ""
                        ' Marks the blank as final, so the grid does not format the underlying
                        ' value on top of it. The cell value itself is untouched.
                        e.FormattingApplied = True
                    End If
                End If
            End Sub
        Controls.Add(grid)

        Dim apariencia As New GroupBox With {
            .Text = "Presentacion", .Left = 362, .Top = 12, .Width = 540, .Height = 212,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        Controls.Add(apariencia)
        UiHelpers.AgregarCampo(apariencia, "Nombre", 15, 30, txtNombre, 340, 24, 120, Nothing)
        UiHelpers.AgregarCampo(apariencia, "Ancho (columnas)", 15, 66, nudAncho, 70, 24, 120, Nothing)
        chkNegrita.SetBounds(230, 66, 90, 24)
        apariencia.Controls.Add(chkNegrita)
        chkCursiva.SetBounds(330, 66, 90, 24)
        apariencia.Controls.Add(chkCursiva)
        UiHelpers.AgregarCampo(apariencia, "Escala de letra", 15, 102, nudEscala, 70, 24, 120, Nothing)
        UiHelpers.AgregarCampo(apariencia, "Tipo de letra", 15, 138, cboFuente, 220, 24, 120, Nothing)
        UiHelpers.AgregarCampo(apariencia, "Tamano maximo (pt)", 15, 174, nudTamano, 70, 24, 120, Nothing)
        ' Fills the font combo now, so cboFuente has items before any template row is selected.
        LlenarLetras()
        apariencia.Controls.Add(New Label With {
            .Text = "Menos columnas = letra mas grande.",
            .Left = 230, .Top = 104, .Width = 300, .Height = 32})
        apariencia.Controls.Add(New Label With {
            .Text = "Las primeras: probadas en termicas." & vbCrLf &
                    "Otra: «Imprimir prueba» antes.",
            .Left = 230, .Top = 174, .Width = 300, .Height = 34,
            .ForeColor = TemaVisual.TextoSuave})

        Dim formato As New GroupBox With {
            .Text = "Formato", .Left = 362, .Top = 232, .Width = 540, .Height = 588,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left}
        Controls.Add(formato)
        tabs.SetBounds(8, 20, 524, 560)
        tabs.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        formato.Controls.Add(tabs)

        ' Both tab pages must be assigned before ConstruirDiseno, because it adds its controls to
        ' tabDiseno.
        tabDiseno = UiHelpers.NuevaPestana(tabs, "Diseño")
        tabTexto = UiHelpers.NuevaPestana(tabs, "Texto")
        ConstruirDiseno()
        ' Hooked only after both tabs are built, so creating the pages does not run a body
        ' conversion.
        AddHandler tabs.SelectedIndexChanged, AddressOf CambioDePestana

        txtCuerpo.SetBounds(6, 6, 500, 410)
        txtCuerpo.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tabTexto.Controls.Add(txtCuerpo)
        ' Read-only help box under the raw body, filled from MarcasYCampos.
        Dim ayuda = New TextBox With {
            .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
            .WordWrap = False, .BorderStyle = BorderStyle.None,
            .Font = New Font(FontFamily.GenericSansSerif, 8.25F),
            .Text = MarcasYCampos()}
        ayuda.SetBounds(6, 422, 500, 100)
        ayuda.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        tabTexto.Controls.Add(ayuda)

        Dim previaGroup As New GroupBox With {
            .Text = "Simulador: asi sale el ticket (proporcional al papel)", .Left = 918, .Top = 12,
            .Width = 550, .Height = 808,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(previaGroup)
        previaGroup.Controls.Add(New Label With {.Text = "Documento:", .Left = 15, .Top = 30, .Width = 76, .Height = 24})
        cboDocumento.SetBounds(92, 26, 441, 28)
        cboDocumento.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        previaGroup.Controls.Add(cboDocumento)
        AddHandler cboDocumento.SelectedIndexChanged,
            Sub() ProgramarSimulacion()
        ' 500 ms after the last change the preview is rebuilt once. A change arriving sooner
        ' restarts the wait.
        tmrSimular.Interval = 500
        AddHandler tmrSimular.Tick,
            Sub()
                tmrSimular.Stop()
                RefrescarPrevia()
            End Sub
        ' La simulacion sigue a los cambios en vivo: lo que se mueve
        ' en el editor se ve en el simulador al mismo tiempo.
        AddHandler gridRen.CellValueChanged, Sub() ProgramarSimulacion()
        AddHandler gridRen.RowsRemoved, Sub() ProgramarSimulacion()
        ' TextChanged fires while a value is being typed into the box, not only when Value is
        ' committed.
        For Each c As Control In {nudAncho, nudEscala, nudTamano}
            AddHandler c.TextChanged, Sub() ProgramarSimulacion()
        Next
        AddHandler chkNegrita.CheckedChanged, Sub() ProgramarSimulacion()
        AddHandler chkCursiva.CheckedChanged, Sub() ProgramarSimulacion()
        AddHandler cboFuente.SelectedIndexChanged, Sub() ProgramarSimulacion()
        ' Programmatic text loads also land here, such as GridSeleccion or a tab switch, so they
        ' schedule a refresh too.
        AddHandler txtCuerpo.TextChanged, Sub() ProgramarSimulacion()

        papel.SetBounds(15, 62, 518, 732)
        papel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        previaGroup.Controls.Add(papel)

        Dim btnGuardar As New Button With {
            .Text = "Guardar y ver", .Left = 16, .Top = 330, .Width = 160, .Height = 32,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.Add(btnGuardar)

        Dim btnFabrica As New Button With {
            .Text = "Volver al de fabrica", .Left = 186, .Top = 330, .Width = 160, .Height = 32,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnFabrica.Click, AddressOf VolverAFabrica
        Controls.Add(btnFabrica)

        Dim btnPrueba As New Button With {
            .Text = "Imprimir prueba", .Left = 16, .Top = 370, .Width = 330, .Height = 32,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnPrueba.Click, AddressOf ImprimirPrueba
        Controls.Add(btnPrueba)

        Dim btnHistorial As New Button With {
            .Text = "Historial de versiones...", .Left = 16, .Top = 410, .Width = 330, .Height = 32,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        AddHandler btnHistorial.Click, AddressOf VerHistorial
        Controls.Add(btnHistorial)

        ' Shared message label: it shows edit warnings for the selected template, notes about
        ' loaded versions, and document list errors.
        lblAviso.SetBounds(16, 452, 330, 60)
        lblAviso.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        Controls.Add(lblAviso)
    End Sub

    ''' <summary>
    ''' Rebuilds the template list from the server into a fresh DataTable. Rebinding resets the
    ''' current row, so callers that need to keep a selection find it again afterwards. The preview
    ''' is refreshed directly here, without waiting for the timer.
    ''' </summary>
    Private Sub Cargar()
        Dim plantillas = ClienteApi.ObtenerPlantillasTicket()
        Dim tabla As New DataTable
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("codigo", GetType(String))
        tabla.Columns.Add("nombre", GetType(String))
        tabla.Columns.Add("ancho", GetType(Integer))
        tabla.Columns.Add("negrita", GetType(Boolean))
        tabla.Columns.Add("escala", GetType(Decimal))
        tabla.Columns.Add("cuerpo", GetType(String))
        tabla.Columns.Add("modificada", GetType(Boolean))
        tabla.Columns.Add("pendiente", GetType(Integer))
        tabla.Columns.Add("fuente", GetType(String))
        tabla.Columns.Add("tamano", GetType(Decimal))
        tabla.Columns.Add("cursiva", GetType(Boolean))
        tabla.Columns.Add("modulo", GetType(String))
        tabla.Columns.Add("ordenmod", GetType(Integer))
        ' Defaults fill gaps in server data: a blank font becomes "Consolas", a size of 0 or less
        ' becomes 9, and a blank module becomes "Otros", which then sorts by its ordenmod like any
        ' other module.
        For Each p In plantillas
            tabla.Rows.Add(p.Id, p.Codigo, p.Nombre, p.Ancho, p.Negrita, p.EscalaLetra, p.Cuerpo,
                           p.ModificadaAqui, p.ActualizacionDisponible,
                           If(String.IsNullOrWhiteSpace(p.Fuente), "Consolas", p.Fuente),
                           If(p.TamanoLetra <= 0D, 9D, p.TamanoLetra),
                           p.Cursiva,
                           If(String.IsNullOrWhiteSpace(p.Modulo), "Otros", p.Modulo),
                           p.OrdenModulo)
        Next
        ' Se agrupan por modulo (ventas, compras, caja...) para que se
        ' vea claro a que parte del sistema pertenece cada formato. El
        ' nombre completo se ve solo en la primera fila de cada modulo;
        ' las columnas tecnicas se quedan ocultas porque la fila sigue
        ' mandando por codigo, no por el texto que se ve.
        tabla.DefaultView.Sort = "ordenmod, nombre"
        ' Binding can move the current row, which runs GridSeleccion and reloads the editor with
        ' that row.
        grid.DataSource = tabla.DefaultView
        ' Only the module and name columns are visible. The rest stay in the grid so their values
        ' can be read by column name.
        For Each c As DataGridViewColumn In grid.Columns
            c.Visible = (c.Name = "modulo" OrElse c.Name = "nombre")
        Next
        If grid.Columns.Contains("modulo") Then
            grid.Columns("modulo").HeaderText = "Modulo"
            grid.Columns("modulo").DisplayIndex = 0
            grid.Columns("modulo").FillWeight = 35
            grid.Columns("modulo").DefaultCellStyle.Font = New Font(grid.Font, FontStyle.Bold)
        End If
        If grid.Columns.Contains("nombre") Then
            grid.Columns("nombre").HeaderText = "Formato"
            grid.Columns("nombre").FillWeight = 65
        End If
        RefrescarPrevia()
    End Sub

    ''' <summary>
    ''' Copies the selected row into every editor control, clamping numbers to each control's range,
    ''' then refreshes the documents offered for simulation and the edit warning.
    ''' </summary>
    Private Sub GridSeleccion(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return
        ' Read before the other controls change, because their change events schedule a simulation
        ' that uses idActual.
        idActual = Convert.ToInt32(grid.CurrentRow.Cells("id").Value)
        txtNombre.Text = Convert.ToString(grid.CurrentRow.Cells("nombre").Value)
        nudAncho.Value = Math.Max(20, Math.Min(64, Convert.ToInt32(grid.CurrentRow.Cells("ancho").Value)))
        chkNegrita.Checked = Convert.ToBoolean(grid.CurrentRow.Cells("negrita").Value)
        nudEscala.Value = Math.Max(nudEscala.Minimum, Math.Min(nudEscala.Maximum, Convert.ToDecimal(grid.CurrentRow.Cells("escala").Value)))
        ' Line endings are normalized for the multiline TextBox. LF becomes CRLF, and the CR CRLF
        ' left by text that already had CRLF collapses back. Example: "a\r\nb\nc" becomes
        ' "a\r\r\nb\r\nc", then "a\r\nb\r\nc".
        txtCuerpo.Text = Convert.ToString(grid.CurrentRow.Cells("cuerpo").Value).Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf)
        ' Fills the Diseño grid from the same text, so both tabs hold the same body no matter
        ' which one is showing.
        CuerpoAGrid(txtCuerpo.Text)
        Dim fuente = Convert.ToString(grid.CurrentRow.Cells("fuente").Value)
        ' A stored font that is not in the list is added at the top, so it can still be selected
        ' and shown.
        If Not cboFuente.Items.Contains(fuente) Then cboFuente.Items.Insert(0, fuente)
        cboFuente.SelectedItem = fuente
        nudTamano.Value = Math.Max(nudTamano.Minimum, Math.Min(nudTamano.Maximum, Convert.ToDecimal(grid.CurrentRow.Cells("tamano").Value)))
        chkCursiva.Checked = Convert.ToBoolean(grid.CurrentRow.Cells("cursiva").Value)
        ' Reloads the document list for this template's codigo, keeping the previous document if
        ' it is still offered.
        CargarDocumentos()
        Dim pendiente = Convert.ToInt32(grid.CurrentRow.Cells("pendiente").Value)
        ' pendiente comes from ActualizacionDisponible. A positive number means a newer factory
        ' version exists, and it is shown in the message.
        If pendiente > 0 Then
            lblAviso.Text = "Este formato se edito aqui, asi que las actualizaciones no lo pisan." &
                Environment.NewLine & "Hay una version de fabrica mas nueva (" & pendiente &
                ") esperando: «Volver al de fabrica» la trae."
        ElseIf Convert.ToBoolean(grid.CurrentRow.Cells("modificada").Value) Then
            lblAviso.Text = "Este formato se edito aqui. Las actualizaciones no lo van a pisar."
        Else
            lblAviso.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Sends the editor's unsaved values to the server. The body comes from whichever tab is
    ''' active. On failure the error is shown and the editor keeps its values.
    ''' </summary>
    Private Sub Guardar(sender As Object, e As EventArgs)
        If idActual <= 0 Then Return
        Try
            ClienteApi.GuardarPlantillaTicket(idActual, txtNombre.Text.Trim,
                CInt(nudAncho.Value), chkNegrita.Checked, nudEscala.Value, CuerpoActual(),
                Convert.ToString(cboFuente.SelectedItem), nudTamano.Value, chkCursiva.Checked)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' The list is reloaded so the grid, the preview and the modified flags show what the
        ' server stored. The saved format is then selected again by id.
        Dim idGuardado = idActual
        Cargar()
        For Each fila As DataGridViewRow In grid.Rows
            If Convert.ToInt32(fila.Cells("id").Value) = idGuardado Then
                grid.CurrentCell = fila.Cells("nombre")
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Asks first, with No as the default button, then asks the server to return this template to
    ''' factory and reloads the list.
    ''' </summary>
    Private Sub VolverAFabrica(sender As Object, e As EventArgs)
        If idActual <= 0 Then Return
        Dim resp = MessageBox.Show(
            "Se va a perder lo que se ajusto en este formato y volvera el de fabrica al reiniciar el servidor." &
            Environment.NewLine & Environment.NewLine & "¿Continuar?",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
        If resp <> DialogResult.Yes Then Return
        Try
            ClienteApi.VolverPlantillaTicketAFabrica(idActual)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Cargar()
    End Sub

    ''' <summary>
    ''' Lists the stored versions of the template in a modal dialog. "Ver en el simulador" copies a
    ''' version into the editor without saving and closes with OK. "Restaurar" asks the server to
    ''' restore it and closes with Yes, and only then is the list reloaded.
    ''' </summary>
    Private Sub VerHistorial(sender As Object, e As EventArgs)
        If idActual <= 0 Then Return
        Dim versiones As List(Of ClienteApi.VersionTicketCliente)
        Try
            versiones = ClienteApi.HistorialPlantillaTicket(idActual)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        Using f As New Form With {
            .Text = "Historial de versiones - " & txtNombre.Text,
            .StartPosition = FormStartPosition.CenterParent,
            .Width = 760, .Height = 480, .MinimumSize = New Size(640, 360),
            .ShowInTaskbar = False}
            Dim tabla As New DataGridView With {
                .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .MultiSelect = False, .RowHeadersVisible = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
            Dim datos As New DataTable
            datos.Columns.Add("id", GetType(Integer))
            datos.Columns.Add("Fecha", GetType(String))
            datos.Columns.Add("Usuario", GetType(String))
            datos.Columns.Add("Motivo", GetType(String))
            datos.Columns.Add("Letra", GetType(String))
            ' The Letra column combines font, size and styles. For example, Consolas at 9.0 in
            ' italic shows "Consolas 9 cursiva", and 9.5 in bold shows "Consolas 9.5 negrita".
            For Each v In versiones
                datos.Rows.Add(v.Id, FormatoPos.FechaHora(v.Fecha), v.Usuario, v.Motivo,
                    v.Fuente & " " & v.TamanoLetra.ToString("0.#") &
                    If(v.Negrita, " negrita", "") &
                    If(v.Cursiva, " cursiva", ""))
            Next
            tabla.DataSource = datos
            ' The id stays hidden but is what seleccionada uses to find the version behind a row.
            tabla.Columns("id").Visible = False
            Dim botonera As New FlowLayoutPanel With {
                .Dock = DockStyle.Bottom, .Height = 56, .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(8)}
            Dim aviso As New Label With {
                .Dock = DockStyle.Top, .Height = 28, .Padding = New Padding(8, 6, 0, 0),
                .Text = If(versiones.Count = 0,
                    "Este formato todavia no se ha modificado: no hay versiones anteriores.",
                    "Las versiones que se fueron pisando, la mas reciente arriba. Nada se borra.")}
            Dim btnRestaurar As New Button With {.Text = "Restaurar esta version", .Width = 190, .Height = 40, .Enabled = versiones.Count > 0}
            Dim btnCargar As New Button With {.Text = "Ver en el simulador", .Width = 170, .Height = 40, .Enabled = versiones.Count > 0}
            botonera.Controls.Add(btnRestaurar)
            ' Flow runs right to left, so the first button added, Restaurar, sits at the far
            ' right.
            botonera.Controls.Add(btnCargar)
            f.Controls.Add(tabla)
            f.Controls.Add(aviso)
            f.Controls.Add(botonera)
            ' Docked controls are laid out from the back of the z-order forward. Bringing the Fill
            ' grid to the front makes it take only the space left by the top label and the bottom
            ' panel.
            tabla.BringToFront()
            ' Maps the current dialog row to its version through the hidden id. It returns Nothing
            ' when no row is current.
            Dim seleccionada As Func(Of ClienteApi.VersionTicketCliente) =
                Function()
                    If tabla.CurrentRow Is Nothing Then Return Nothing
                    Dim idv = Convert.ToInt32(tabla.CurrentRow.Cells("id").Value)
                    Return versiones.FirstOrDefault(Function(x) x.Id = idv)
                End Function
            AddHandler btnCargar.Click,
                Sub()
                    Dim v = seleccionada()
                    If v Is Nothing Then Return
                    CargarVersionEnEditor(v)
                    ' Setting DialogResult closes the modal dialog. OK does not trigger a reload,
                    ' so the loaded version stays in the editor unsaved.
                    f.DialogResult = DialogResult.OK
                End Sub
            AddHandler btnRestaurar.Click,
                Sub()
                    Dim v = seleccionada()
                    If v Is Nothing Then Return
                    Dim resp2 = MessageBox.Show(
                        "Se va a regresar este formato a la version del " & FormatoPos.FechaHora(v.Fecha) &
                        " (" & v.Motivo & ")." & Environment.NewLine &
                        "Lo que tiene ahora queda guardado en el historial." & Environment.NewLine &
                        Environment.NewLine & "¿Restaurar?",
                        Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                    If resp2 <> DialogResult.Yes Then Return
                    Try
                        ClienteApi.RestaurarPlantillaTicket(idActual, v.Id)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return
                    End Try
                    f.DialogResult = DialogResult.Yes
                End Sub
            ' A double click does the same as "Ver en el simulador".
            AddHandler tabla.CellDoubleClick, Sub() btnCargar.PerformClick()
            If f.ShowDialog(Me) = DialogResult.Yes Then
                ' The codigo is read before Cargar rebinds the grid, and the restored template is
                ' then selected again by that codigo.
                Dim codigo = Convert.ToString(grid.CurrentRow.Cells("codigo").Value)
                Cargar()
                For Each fila As DataGridViewRow In grid.Rows
                    If Convert.ToString(fila.Cells("codigo").Value) = codigo Then
                        grid.CurrentCell = fila.Cells("nombre")
                        Exit For
                    End If
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Puts an old version into the editor without saving it. It uses the same clamping and line
    ''' ending rules as GridSeleccion. idActual and the grid row are left alone, so "Guardar y ver"
    ''' writes the version over the current template.
    ''' </summary>
    Private Sub CargarVersionEnEditor(v As ClienteApi.VersionTicketCliente)
        txtNombre.Text = v.Nombre
        nudAncho.Value = Math.Max(20, Math.Min(64, v.Ancho))
        chkNegrita.Checked = v.Negrita
        nudEscala.Value = Math.Max(nudEscala.Minimum, Math.Min(nudEscala.Maximum, v.EscalaLetra))
        txtCuerpo.Text = v.Cuerpo.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf)
        CuerpoAGrid(txtCuerpo.Text)
        If Not cboFuente.Items.Contains(v.Fuente) Then cboFuente.Items.Insert(0, v.Fuente)
        cboFuente.SelectedItem = v.Fuente
        nudTamano.Value = Math.Max(nudTamano.Minimum, Math.Min(nudTamano.Maximum, v.TamanoLetra))
        chkCursiva.Checked = v.Cursiva
        lblAviso.Text = "Estas viendo una version anterior (" & FormatoPos.FechaHora(v.Fecha) &
            ") SIN guardar. «Guardar y ver» la deja como la actual."
        RefrescarPrevia()
    End Sub

    ''' <summary>
    ''' The tested fonts come first, in fixed order, when installed. Then any other family with a
    ''' regular style is added if it measures as monospaced. The first item is selected, and
    ''' GridSeleccion replaces that choice with each template's own font.
    ''' </summary>
    Private Sub LlenarLetras()
        cboFuente.Items.Clear()
        Dim instaladas = FontFamily.Families.Select(Function(f) f.Name).ToList()
        For Each nombre In LetrasProbadas
            If instaladas.Contains(nombre) Then cboFuente.Items.Add(nombre)
        Next
        ' Resguardo: letras monoespaciadas instaladas que no esten en la
        ' lista corta (maquinas adaptadas, fuentes raras) tambien cuentan.
        Using lienzo As New Bitmap(1, 1), g As Graphics = Graphics.FromImage(lienzo)
            For Each ff In FontFamily.Families
                If cboFuente.Items.Contains(ff.Name) OrElse Not ff.IsStyleAvailable(FontStyle.Regular) Then Continue For
                Try
                    Using probe As New Font(ff, 10.0F)
                        ' In a proportional font "iiii" is much narrower than "MMMM". Widths
                        ' within half a unit are taken as fixed-width. Families that fail to build
                        ' a font are skipped by the empty Catch.
                        If Math.Abs(g.MeasureString("iiii", probe).Width - g.MeasureString("MMMM", probe).Width) < 0.5F Then
                            cboFuente.Items.Add(ff.Name)
                        End If
                    End Using
                Catch
                End Try
            Next
        End Using
        If cboFuente.Items.Count > 0 Then cboFuente.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Prints a sample on the saved ticket printer using the unsaved editor values. Without a
    ''' configured and valid printer it only warns.
    ''' </summary>
    Private Sub ImprimirPrueba(sender As Object, e As EventArgs)
        Dim nombre = ImpresoraPos.CargarImpresoraGuardada()
        If String.IsNullOrWhiteSpace(nombre) OrElse Not ImpresionTicketPos.ImpresoraValida(nombre) Then
            MessageBox.Show("Esta maquina no tiene impresora de tickets configurada (Caja > Configurar impresora).",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The simulated ticket goes through LeerDirectiva, and its first item is printed after
            ' the test lines.
            Dim datosPrueba = PlantillaTicketPos.LeerDirectiva(TextoSimulado())
            ' Numbers use the invariant culture, so the line always uses a dot: escala 1.25 gives
            ' "1.25" and tamaño 9.0 gives "9". Spaces in the font name become underscores, so
            ' "Courier New" is written "Courier_New" and the line stays separated by spaces.
            Dim directiva = "#TELTAREL-TICKET ancho=" & CInt(nudAncho.Value) &
                " negrita=" & If(chkNegrita.Checked, "1", "0") &
                " escala=" & nudEscala.Value.ToString("0.##", CultureInfo.InvariantCulture) &
                " fuente=" & PlantillaTicketPos.FuenteSegura(Convert.ToString(cboFuente.SelectedItem)).Replace(" ", "_") &
                " tamano=" & nudTamano.Value.ToString("0.#", CultureInfo.InvariantCulture) &
                " cursiva=" & If(chkCursiva.Checked, "1", "0")
            ImpresionTicketPos.Imprimir(directiva & vbLf &
                "PRUEBA DE LETRA: " & Convert.ToString(cboFuente.SelectedItem) & vbLf &
                "0123456789 8080 OoIl1" & vbLf & datosPrueba.Item1,
                nombre, Nothing, Nothing, LogoEmpresa(), Nothing)
        Catch ex As Exception
            MessageBox.Show("No se pudo imprimir la prueba: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Redraws the paper panel. The logo is fetched only while the panel has none. Any failure is
    ''' drawn on the paper as text instead of being raised.
    ''' </summary>
    Private Sub RefrescarPrevia()
        Try
            If papel.Logo Is Nothing Then papel.Logo = LogoEmpresa()
            papel.Mostrar(TextoSimulado())
        Catch ex As Exception
            papel.Mostrar("No se pudo armar la vista previa: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the preview text. With no template selected it asks the server for a generic preview
    ''' with id 0. Otherwise it sends the unsaved editor values with the chosen document id, or 0
    ''' when no document is selected.
    ''' </summary>
    Private Function TextoSimulado() As String
        If idActual <= 0 OrElse grid.CurrentRow Is Nothing Then
            Return ClienteApi.VistaPreviaTicket(0L)
        End If
        Dim item = TryCast(cboDocumento.SelectedItem, DocumentoItem)
        Dim iddoc = If(item IsNot Nothing, item.Doc.Id, 0L)
        Dim codigo = Convert.ToString(grid.CurrentRow.Cells("codigo").Value)
        Return ClienteApi.SimularTicket(iddoc, idActual, codigo,
            txtNombre.Text.Trim, CInt(nudAncho.Value), chkNegrita.Checked,
            nudEscala.Value, CuerpoActual(),
            Convert.ToString(cboFuente.SelectedItem), nudTamano.Value, chkCursiva.Checked)
    End Function

    ''' <summary>
    ''' Wraps a server document for the combo. ToString is the visible text, and a blank client
    ''' shows as "Mostrador".
    ''' </summary>
    Private Class DocumentoItem
        Public Doc As ClienteApi.DocumentoSimuladorCliente
        Public Overrides Function ToString() As String
            Return $"{Doc.Tipo} {Doc.Serie}{Doc.Folio} · {FormatoPos.Fecha(Doc.Fecha)} · {If(String.IsNullOrWhiteSpace(Doc.Cliente), "Mostrador", Doc.Cliente)} · {FormatoPos.Moneda(Doc.Total)}"
        End Function
    End Class

    ''' <summary>
    ''' Repopulates the document combo and keeps the previously chosen document, matched by Doc.Id,
    ''' when the new list still has it. Otherwise it selects the first. Errors go to lblAviso
    ''' instead of being raised.
    ''' </summary>
    Private Sub CargarDocumentos(Optional texto As String = "")
        Try
            Dim anterior = TryCast(cboDocumento.SelectedItem, DocumentoItem)
            cboDocumento.Items.Clear()
            ' Documentos del mismo tipo que el formato elegido.
            Dim tipoActual = If(grid.CurrentRow Is Nothing, "",
                Convert.ToString(grid.CurrentRow.Cells("codigo").Value))
            For Each d In ClienteApi.DocumentosParaSimular(texto, tipoActual)
                cboDocumento.Items.Add(New DocumentoItem With {.Doc = d})
            Next
            ' With no documents nothing is selected, and TextoSimulado then simulates with
            ' document id 0.
            If cboDocumento.Items.Count > 0 Then
                Dim idx = 0
                If anterior IsNot Nothing Then
                    For i = 0 To cboDocumento.Items.Count - 1
                        If CType(cboDocumento.Items(i), DocumentoItem).Doc.Id = anterior.Doc.Id Then
                            idx = i
                            Exit For
                        End If
                    Next
                End If
                cboDocumento.SelectedIndex = idx
            End If
        Catch ex As Exception
            lblAviso.Text = "No se pudieron listar documentos: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Stop followed by Start restarts the full 500 ms countdown, whether or not the timer was
    ''' running.
    ''' </summary>
    Private Sub ProgramarSimulacion()
        tmrSimular.Stop()
        tmrSimular.Start()
    End Sub

    ''' <summary>
    ''' Builds the row editor: a toolbar, the row grid with size and text columns, and the field
    ''' list. The Partidas and Pagos buttons insert three rows in order, because each AgregarRenglon
    ''' makes its new row current and the next one goes right after it.
    ''' </summary>
    Private Sub ConstruirDiseno()
        Dim barra As New FlowLayoutPanel With {
            .Left = 4, .Top = 4, .Width = 508, .Height = 40, .WrapContents = False,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tabDiseno.Controls.Add(barra)
        ' Helper that creates a toolbar button of the given width, wires its action and adds it to
        ' the bar.
        Dim agregarBoton = Sub(texto As String, ancho As Integer, accion As Action)
                               Dim b As New Button With {.Text = texto, .Width = ancho, .Height = 32, .Margin = New Padding(0, 0, 4, 0)}
                               AddHandler b.Click, Sub() accion.Invoke()
                               barra.Controls.Add(b)
                           End Sub
        agregarBoton.Invoke("+ Renglón", 78, Sub() AgregarRenglon("Normal", ""))
        agregarBoton.Invoke("Raya", 50, Sub() AgregarRenglon("Normal", "{-}"))
        agregarBoton.Invoke("Doble", 52, Sub() AgregarRenglon("Normal", "{=}"))
        agregarBoton.Invoke("Logo", 50, Sub() AgregarRenglon("Normal", "{logo}"))
        agregarBoton.Invoke("Partidas", 66, Sub()
                                                AgregarRenglon("Normal", "{#partidas}")
                                                AgregarRenglon("Normal", "{cantidad:>6} {descripcion:<20} {importe:>9}")
                                                AgregarRenglon("Normal", "{/partidas}")
                                            End Sub)
        agregarBoton.Invoke("Pagos", 54, Sub()
                                             AgregarRenglon("Normal", "{#pagos}")
                                             AgregarRenglon("Normal", "{formapago:<20} {importe:>10}")
                                             AgregarRenglon("Normal", "{/pagos}")
                                         End Sub)
        agregarBoton.Invoke("▲", 34, Sub() MoverRenglon(-1))
        agregarBoton.Invoke("▼", 34, Sub() MoverRenglon(1))
        agregarBoton.Invoke("✕", 34, AddressOf QuitarRenglon)

        gridRen.SetBounds(4, 50, 508, 300)
        gridRen.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridRen.AllowUserToAddRows = False
        gridRen.AllowUserToResizeRows = False
        gridRen.RowHeadersVisible = False
        gridRen.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' A cell enters edit mode as soon as it becomes current.
        gridRen.EditMode = DataGridViewEditMode.EditOnEnter
        Dim colTam As New DataGridViewComboBoxColumn With {
            .Name = "tam", .HeaderText = "Tamaño", .Width = 84, .FlatStyle = FlatStyle.Flat}
        colTam.Items.AddRange(Tamanos)
        gridRen.Columns.Add(colTam)
        gridRen.Columns.Add(New DataGridViewTextBoxColumn With {
            .Name = "txt", .HeaderText = "Contenido del renglón", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill,
            .DefaultCellStyle = New DataGridViewCellStyle With {.Font = New Font(FontFamily.GenericMonospace, 9.5F)}})
        ' Size combo choices are committed at once, so CellValueChanged, and with it the preview,
        ' fires as soon as a size is picked. Text cells commit when editing ends.
        AddHandler gridRen.CurrentCellDirtyStateChanged,
            Sub()
                If gridRen.IsCurrentCellDirty AndAlso gridRen.CurrentCell IsNot Nothing AndAlso gridRen.CurrentCell.ColumnIndex = 0 Then
                    gridRen.CommitEdit(DataGridViewDataErrorContexts.Commit)
                End If
            End Sub
        tabDiseno.Controls.Add(gridRen)

        Dim etiqueta As New Label With {.Text = "Campos (doble clic o Enter lo agrega al renglón elegido):",
            .Left = 4, .Top = 358, .Width = 508, .Height = 20,
            .Anchor = AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right}
        tabDiseno.Controls.Add(etiqueta)
        lstCampos.SetBounds(4, 380, 508, 140)
        lstCampos.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom Or AnchorStyles.Right
        lstCampos.MultiColumn = True
        lstCampos.ColumnWidth = 110
        lstCampos.IntegralHeight = False
        lstCampos.Items.AddRange(CamposDisponibles)
        ' A double click or Enter appends the selected field to the current row.
        AddHandler lstCampos.DoubleClick, Sub() InsertarCampo()
        AddHandler lstCampos.KeyDown,
            Sub(s, ev)
                If ev.KeyCode = Keys.Enter Then
                    InsertarCampo()
                    ev.Handled = True
                End If
            End Sub
        tabDiseno.Controls.Add(lstCampos)
    End Sub

    ''' <summary>
    ''' Inserts after the current row, or at the end when none is current, then makes the new row's
    ''' text cell current. Example: with row 2 current, the new row goes to index 3.
    ''' </summary>
    Private Sub AgregarRenglon(tam As String, contenido As String)
        Dim pos = If(gridRen.CurrentRow Is Nothing, gridRen.Rows.Count, gridRen.CurrentRow.Index + 1)
        gridRen.Rows.Insert(pos, tam, contenido)
        gridRen.CurrentCell = gridRen.Rows(pos).Cells(1)
    End Sub

    ''' <summary>
    ''' Removes the current row and keeps the cursor at the same index, or on the new last row.
    ''' Removing index 3 of 4 rows leaves index 2 current.
    ''' </summary>
    Private Sub QuitarRenglon()
        If gridRen.CurrentRow Is Nothing Then Return
        Dim i = gridRen.CurrentRow.Index
        gridRen.Rows.RemoveAt(i)
        If gridRen.Rows.Count > 0 Then gridRen.CurrentCell = gridRen.Rows(Math.Min(i, gridRen.Rows.Count - 1)).Cells(1)
    End Sub

    ''' <summary>
    ''' Swaps the values of the current row and its neighbour instead of moving row objects, and the
    ''' cursor follows the moved row. Moves past either end do nothing.
    ''' </summary>
    Private Sub MoverRenglon(delta As Integer)
        If gridRen.CurrentRow Is Nothing Then Return
        ' Ends any edit in progress first, so typed text that is not yet committed is part of the
        ' swap.
        gridRen.EndEdit()
        Dim i = gridRen.CurrentRow.Index
        Dim j = i + delta
        If j < 0 OrElse j >= gridRen.Rows.Count Then Return
        Dim tam As Object = gridRen.Rows(i).Cells(0).Value
        Dim txt As Object = gridRen.Rows(i).Cells(1).Value
        gridRen.Rows(i).Cells(0).Value = gridRen.Rows(j).Cells(0).Value
        gridRen.Rows(i).Cells(1).Value = gridRen.Rows(j).Cells(1).Value
        gridRen.Rows(j).Cells(0).Value = tam
        gridRen.Rows(j).Cells(1).Value = txt
        gridRen.CurrentCell = gridRen.Rows(j).Cells(1)
    End Sub

    ''' <summary>
    ''' Appends "{campo}" to the current row, adding a separating space unless the text is empty or
    ''' already ends in a space. Example: "{folio}" plus fecha gives "{folio} {fecha}".
    ''' </summary>
    Private Sub InsertarCampo()
        If lstCampos.SelectedItem Is Nothing Then Return
        ' With no current row one is created. If there is still none, nothing is inserted.
        If gridRen.CurrentRow Is Nothing Then AgregarRenglon("Normal", "")
        If gridRen.CurrentRow Is Nothing Then Return
        gridRen.EndEdit()
        Dim celda = gridRen.CurrentRow.Cells(1)
        Dim actual = Convert.ToString(celda.Value)
        celda.Value = actual & If(actual = "" OrElse actual.EndsWith(" "), "", " ") &
            "{" & Convert.ToString(lstCampos.SelectedItem) & "}"
    End Sub

    ''' <summary>
    ''' Splits the body into grid rows after turning CRLF into LF. A leading size mark, in any case,
    ''' moves to the size column. For example, "{GRANDE}TOTAL" becomes Grande with "TOTAL". Only the
    ''' first matching mark is removed.
    ''' </summary>
    Private Sub CuerpoAGrid(cuerpo As String)
        gridRen.Rows.Clear()
        For Each linea In (If(cuerpo, "")).Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
            Dim tam = "Normal"
            Dim txt = linea
            For Each t In {"Grande", "Medio", "Alto"}
                Dim prefijo = "{" & t.ToLowerInvariant() & "}"
                If linea.StartsWith(prefijo, StringComparison.OrdinalIgnoreCase) Then
                    tam = t
                    txt = linea.Substring(prefijo.Length)
                    Exit For
                End If
            Next
            gridRen.Rows.Add(tam, txt)
        Next
        ' A trailing newline would leave an empty last row, so one such row is dropped. A single
        ' empty row is kept, so an empty body still has a row to type in.
        If gridRen.Rows.Count > 1 AndAlso
                Convert.ToString(gridRen.Rows(gridRen.Rows.Count - 1).Cells(1).Value) = "" Then
            gridRen.Rows.RemoveAt(gridRen.Rows.Count - 1)
        End If
    End Sub

    ''' <summary>
    ''' Inverse of CuerpoAGrid: Normal or blank sizes add no prefix, and lines are joined with CRLF.
    ''' A prefix read as "{GRANDE}" comes back as "{grande}".
    ''' </summary>
    Private Function GridACuerpo() As String
        gridRen.EndEdit()
        Dim lineas As New List(Of String)
        For Each fila As DataGridViewRow In gridRen.Rows
            Dim t = Convert.ToString(fila.Cells(0).Value)
            Dim txt = Convert.ToString(fila.Cells(1).Value)
            lineas.Add(If(t = "" OrElse t = "Normal", "", "{" & t.ToLowerInvariant() & "}") & txt)
        Next
        Return String.Join(vbCrLf, lineas)
    End Function

    ''' <summary>
    ''' The active tab holds the current body. The other copy is only brought up to date on a tab
    ''' switch.
    ''' </summary>
    Private Function CuerpoActual() As String
        Return If(tabs.SelectedTab Is tabTexto, txtCuerpo.Text, GridACuerpo())
    End Function

    ''' <summary>
    ''' Each switch rebuilds the newly shown editor from the other one. Entering Texto rewrites the
    ''' text from the grid, and entering Diseño rebuilds the grid from the text.
    ''' </summary>
    Private Sub CambioDePestana(sender As Object, e As EventArgs)
        If tabs.SelectedTab Is tabTexto Then
            txtCuerpo.Text = GridACuerpo()
        Else
            CuerpoAGrid(txtCuerpo.Text)
        End If
    End Sub

End Class
