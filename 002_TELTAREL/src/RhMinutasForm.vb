' Lists, captures, prints and retires meeting minutes for employees, and attaches or opens each
' minute's signed scan. Cargar pulls the list from ClienteApi by branch and date range, and
' AplicarFiltroTexto then narrows it locally by text and unsigned state without another server
' call. Selecting a grid row fetches the full record into the capture panel. The fields minutaId
' and empleadoId hold what the panel is editing, and zero means none. Saving needs an employee,
' while attaching, opening the scan and retiring need a minute that has already been saved.
Imports System.IO

Partial Public Class RhMinutasForm
    Inherits Form

    ''' <summary>
    ''' Id of the minute in the capture panel; 0 means the panel holds a new, unsaved minute. It is
    ''' set from the selected row or from the id returned on save, and it gates Adjuntar,
    ''' AbrirEscaneo and DarDeBaja.
    ''' </summary>
    Private minutaId As Integer = 0
    ''' <summary>
    ''' Employee the minute belongs to; 0 means none chosen, and both Guardar and Imprimir refuse to
    ''' run in that case.
    ''' </summary>
    Private empleadoId As Integer = 0
    ''' <summary>
    ''' Last list returned by the server; every text or check-box change builds a new DataView over
    ''' it instead of reloading.
    ''' </summary>
    Private minutasCargadas As DataTable
    ''' <summary>
    ''' Employee list loaded on the first name lookup and kept for the life of the form, so names
    ''' added later on the server are not seen here.
    ''' </summary>
    Private empleadosCatalogo As DataTable

    Public Sub New()
        Text = "Minutas de reuniones y actas"
        Width = 1500
        Height = 900
        MinimumSize = New Size(1250, 720)
        StartPosition = FormStartPosition.CenterScreen

        Dim grpFiltros As New GroupBox With {
            .Text = "Buscar",
            .Left = 15,
            .Top = 12,
            .Width = 1450,
            .Height = 90,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(grpFiltros)
        chkSoloSinFirmar.SetBounds(15, 62, 260, 22)
        grpFiltros.Controls.Add(chkSoloSinFirmar)
        ' The unsigned-only box only refilters the loaded rows and never calls the server.
        AddHandler chkSoloSinFirmar.CheckedChanged, Sub()
                                                        AplicarFiltroTexto()
                                                    End Sub
        UiHelpers.AgregarCampo(grpFiltros, "Sucursal", 15, 32, cboSucursal, 220, 24, UiHelpers.AnchoLabelCompacto)
        UiHelpers.AgregarCampo(grpFiltros, "Buscar", 330, 32, txtBuscar, 300, 24, 60)
        Dim tip As New ToolTip()
        tip.SetToolTip(txtBuscar, "Empleado, asunto, tipo o lugar. Filtra conforme escribes.")
        UiHelpers.AgregarCampo(grpFiltros, "Del", 730, 32, dtpDesde, 130, 24, 40)
        UiHelpers.AgregarCampo(grpFiltros, "al", 910, 32, dtpHasta, 130, 24, 30)
        Dim btnBuscar As New Button With {.Text = "Buscar", .Left = 1090, .Top = 29, .Width = 110}
        grpFiltros.Controls.Add(btnBuscar)
        btnNueva.SetBounds(1215, 29, btnNueva.Width, 28)
        grpFiltros.Controls.Add(btnNueva)

        ' The Buscar button and branch changes reload from the server. The date pickers have no
        ' handler of their own, so a new range applies only after Buscar or a branch change.
        AddHandler btnBuscar.Click, Sub()
                                        Cargar()
                                    End Sub
        AddHandler cboSucursal.SelectedIndexChanged, Sub()
                                                         Cargar()
                                                     End Sub
        ' Filters on each keystroke, locally, over minutasCargadas.
        AddHandler txtBuscar.TextChanged, Sub()
                                              AplicarFiltroTexto()
                                          End Sub

        Dim grpLista As New GroupBox With {
            .Text = "Minutas levantadas",
            .Left = 15,
            .Top = 108,
            .Width = 620,
            .Height = 722,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        }
        Controls.Add(grpLista)
        lblConteo.SetBounds(14, 22, 590, 20)
        grpLista.Controls.Add(lblConteo)
        grid.SetBounds(14, 48, 590, 660)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.MultiSelect = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' AplicarFiltroTexto detaches this handler while it rebinds the grid, so a refresh does
        ' not load a minute into the panel.
        AddHandler grid.SelectionChanged, AddressOf FilaSeleccionada
        grpLista.Controls.Add(grid)

        Dim grpMinuta As GroupBox = grpCaptura
        grpMinuta.SetBounds(645, 108, 820, 722)
        grpMinuta.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grpMinuta)

        UiHelpers.AgregarCampo(grpMinuta, "Empleado", 16, 30, txtEmpleado, 300, 24, 80)
        ' Adds a search button beside the employee box that opens the payroll employee search,
        ' with AsignarEmpleado as the callback for the chosen id.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtEmpleado, "Buscar empleado (F9)",
                                               Function() As Form
                                                   Return New BuscarEmpleadoNominaForm("")
                                               End Function,
                                               AddressOf AsignarEmpleado, Nothing)
        ' Item 0 of the type list is the default here, in Limpiar, and in FilaSeleccionada when a
        ' stored type is not in the list.
        cboTipo.Items.AddRange(RhMinutasPos.TiposMinuta.Cast(Of Object)().ToArray())
        cboTipo.SelectedIndex = 0
        UiHelpers.AgregarCampo(grpMinuta, "Tipo", 470, 30, cboTipo, 220, 24, 50)
        UiHelpers.AgregarCampo(grpMinuta, "Fecha", 16, 64, dtpFecha, 130, 24, 80)
        UiHelpers.AgregarCampo(grpMinuta, "Hora", 245, 64, dtpHora, 80, 24, 40)
        UiHelpers.AgregarCampo(grpMinuta, "Lugar", 390, 64, txtLugar, 336, 24, 50)
        UiHelpers.AgregarCampo(grpMinuta, "Asunto", 16, 98, txtAsunto, 680, 24, 80)
        AgregarBloque(grpMinuta, "Asistentes", 132, txtAsistentes)
        AgregarBloque(grpMinuta, "Antecedentes", 190, txtAntecedentes)
        AgregarBloque(grpMinuta, "Desarrollo", 258, txtDesarrollo)
        AgregarBloque(grpMinuta, "Acuerdos", 326, txtAcuerdos)
        UiHelpers.AgregarCampo(grpMinuta, "Compromiso con fecha:", 16, 396, dtpCompromiso, 130, 24, 130)
        chkFirmada.SetBounds(330, 398, 160, 22)
        grpMinuta.Controls.Add(chkFirmada)
        UiHelpers.AgregarCampo(grpMinuta, "Escaneo firmado", 16, 430, txtEscaneo, 430, 24, 104)
        btnAdjuntar.SetBounds(560, 428, 110, 28)
        btnAbrir.SetBounds(676, 428, 70, 28)
        grpMinuta.Controls.AddRange(New Control() {btnAdjuntar, btnAbrir})
        Dim ayuda As New Label With {
            .AutoSize = False,
            .Left = 16,
            .Top = 466,
            .Width = 780,
            .Height = 40,
            .ForeColor = Color.DimGray
        }
        ayuda.Text = "Se captura, se imprime para firma, y el papel firmado se escanea con 'Adjuntar...'." & Environment.NewLine &
            "Adjuntar el escaneo NO la marca como firmada: eso se palomea a propósito, porque un archivo no prueba una firma."
        grpMinuta.Controls.Add(ayuda)

        btnGuardar.SetBounds(16, 516, 110, 30)
        btnImprimir.SetBounds(136, 516, 160, 30)
        btnBaja.SetBounds(306, 516, 130, 30)
        btnCancelar.SetBounds(446, 516, 110, 30)
        grpMinuta.Controls.AddRange(New Control() {btnGuardar, btnImprimir, btnBaja, btnCancelar})

        ' Clearing the grid selection first detaches the panel from any row before Limpiar resets
        ' it to a new minute.
        AddHandler btnCancelar.Click, Sub()
                                          grid.ClearSelection()
                                          Limpiar()
                                          grpCaptura.Text = "Minuta nueva"
                                      End Sub
        AddHandler btnNueva.Click, AddressOf NuevaMinuta
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnImprimir.Click, AddressOf Imprimir
        AddHandler btnAdjuntar.Click, AddressOf Adjuntar
        AddHandler btnAbrir.Click, AddressOf AbrirEscaneo
        AddHandler btnBaja.Click, AddressOf DarDeBaja

        ' Branches are loaded before the first Cargar so the branch combo already has a value to
        ' filter by. The theme is applied last, once every control has been added.
        CargarSucursales()
        Cargar()
        TemaVisual.AplicarTema(Me)
    End Sub

    ''' <summary>
    ''' Places a multi-line block: the label sits at x=16, and the box sits at x=120, 3 px higher so
    ''' its text lines up with the label. The box keeps whatever height it already has and stretches
    ''' with the group width.
    ''' </summary>
    Private Sub AgregarBloque(destino As GroupBox, titulo As String, top As Integer, caja As TextBox)
        Dim lbl As New Label With {.Text = titulo, .AutoSize = True, .Left = 16, .Top = top}
        destino.Controls.Add(lbl)
        caja.SetBounds(120, top - 3, 680, caja.Height)
        caja.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        destino.Controls.Add(caja)
    End Sub

    ''' <summary>
    ''' Adds a synthetic first row with id 0 and the name "Todas" to the branch catalog. Its id is
    ''' what Cargar passes as the branch when no single branch is chosen. On failure only a warning
    ''' is shown and the combo stays unbound.
    ''' </summary>
    Private Sub CargarSucursales()
        Try
            Dim t As DataTable = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            Dim fila As DataRow = t.NewRow()
            fila("id") = 0
            fila("nombre") = "Todas"
            t.Rows.InsertAt(fila, 0)
            cboSucursal.DisplayMember = "nombre"
            cboSucursal.ValueMember = "id"
            cboSucursal.DataSource = t
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las sucursales: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Dates are sent only when their pickers are checked, and only as the date part. An unchecked
    ''' picker sends Nothing, which leaves that end of the range open. If the call fails,
    ''' minutasCargadas keeps its previous rows and the grid is not touched.
    ''' </summary>
    Private Sub Cargar()
        Try
            minutasCargadas = ClienteApi.RhMinutas(0, modNominaUi.IdSeleccionado(cboSucursal),
                If(dtpDesde.Checked, CType(dtpDesde.Value.Date, DateTime?), Nothing),
                If(dtpHasta.Checked, CType(dtpHasta.Value.Date, DateTime?), Nothing))
            AplicarFiltroTexto()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is loaded yet if the first Cargar failed, so there is nothing to filter.
    ''' </summary>
    Private Sub AplicarFiltroTexto()
        If minutasCargadas Is Nothing Then
            Exit Sub
        End If
        Dim vista As New DataView(minutasCargadas)
        ' Escapes RowFilter LIKE metacharacters so the text matches literally. "[" is replaced
        ' first so the brackets added by the later replacements are not escaped again. For
        ' example, typing 50% becomes 50[%], and the filter is asunto LIKE '%50[%]%'.
        Dim buscar As String = txtBuscar.Text.Trim().Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]").Replace("'", "''")
        Dim filtros As New List(Of String)
        If buscar <> "" Then
            filtros.Add(String.Format("(empleado LIKE '%{0}%' OR asunto LIKE '%{0}%' OR tipo LIKE '%{0}%' OR lugar LIKE '%{0}%')", buscar))
        End If
        If chkSoloSinFirmar.Checked Then
            ' The firmada column is compared as a boolean here and in the count below.
            filtros.Add("firmada = false")
        End If
        If filtros.Count > 0 Then
            vista.RowFilter = String.Join(" AND ", filtros)
        End If
        ' Rebinding and ClearSelection would raise SelectionChanged and pull a row from the
        ' server. Detaching the handler avoids that, and the panel keeps whatever it was showing.
        RemoveHandler grid.SelectionChanged, AddressOf FilaSeleccionada
        grid.DataSource = vista
        AjustarColumnas()
        grid.ClearSelection()
        AddHandler grid.SelectionChanged, AddressOf FilaSeleccionada
        ' Unsigned minutes are counted within the filtered view, not the whole table. For example,
        ' with 40 loaded, 12 shown and 3 of those unsigned, the label reads Mostrando: 12, De un
        ' total de: 40, Sin firmar: 3, in red. It turns green only when the count is 0.
        Dim sinFirmar As Integer = 0
        For Each drv As DataRowView In vista
            If Not Convert.ToBoolean(drv("firmada")) Then
                sinFirmar += 1
            End If
        Next
        lblConteo.Text = "Mostrando: " & CStr(vista.Count) & "    De un total de: " & CStr(minutasCargadas.Rows.Count) & "    Sin firmar: " & CStr(sinFirmar)
        lblConteo.ForeColor = If(sinFirmar > 0, Color.Firebrick, Color.ForestGreen)
    End Sub

    ''' <summary>
    ''' Shows only the columns named in the dictionary, using its captions, and hides every other
    ''' column the server sends (such as id and firmada). Display order follows the dictionary's
    ''' enumeration. A listed column missing from the result is skipped without using up an index.
    ''' </summary>
    Private Sub AjustarColumnas()
        Dim fijas As New Dictionary(Of String, String) From {
            {"fecha_texto", "Fecha"},
            {"hora", "Hora"},
            {"empleado", "Empleado"},
            {"sucursal", "Sucursal"},
            {"tipo", "Tipo"},
            {"asunto", "Asunto"},
            {"compromiso", "Compromiso"},
            {"firmada_texto", "Firmada"},
            {"archivo", "Escaneo"}
        }
        Dim indice As Integer = 0
        For Each columna As DataGridViewColumn In grid.Columns
            If fijas.ContainsKey(columna.Name) Then
                columna.HeaderText = fijas(columna.Name)
            Else
                columna.Visible = False
            End If
        Next
        For Each par As KeyValuePair(Of String, String) In fijas
            If grid.Columns.Contains(par.Key) Then
                grid.Columns(par.Key).DisplayIndex = indice
                indice += 1
            End If
        Next
        ' Colours run per grid row after binding, so they are redone on every refilter. Only cells
        ' whose text is exactly "NO" are painted red.
        For Each fila As DataGridViewRow In grid.Rows
            If Convert.ToString(If(fila.Cells("firmada_texto").Value, "")) = "NO" Then
                fila.Cells("firmada_texto").Style.ForeColor = Color.Firebrick
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the id from the bound DataRowView and fetches the full minute from the server. The
    ''' employee name and scan file name come from the grid row instead, since the record object
    ''' carries only ids. If the server returns Nothing, the panel and minutaId stay as they were.
    ''' </summary>
    Private Sub FilaSeleccionada(remitente As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then
            Exit Sub
        End If
        Dim idSeleccionado As Integer = Convert.ToInt32(DirectCast(grid.CurrentRow.DataBoundItem, DataRowView)("id"))
        Try
            Dim minuta As RhMinutaDTO = ClienteApi.RhMinuta(idSeleccionado)
            If minuta Is Nothing Then
                Exit Sub
            End If
            minutaId = minuta.Id
            empleadoId = minuta.EmpleadoId
            txtEmpleado.Text = Convert.ToString(DirectCast(grid.CurrentRow.DataBoundItem, DataRowView)("empleado"))
            cboTipo.SelectedItem = minuta.Tipo
            If cboTipo.SelectedIndex < 0 Then
                cboTipo.SelectedIndex = 0
            End If
            ' The stored time of day is added to today's date because the picker needs a full
            ' DateTime. The picker is unchecked when the minute has no time.
            dtpFecha.Value = minuta.Fecha
            dtpHora.Checked = minuta.Hora.HasValue
            If minuta.Hora.HasValue Then
                dtpHora.Value = Date.Today.Add(minuta.Hora.Value)
            End If
            txtEscaneo.Text = Convert.ToString(DirectCast(grid.CurrentRow.DataBoundItem, DataRowView)("archivo"))
            grpCaptura.Text = "Minuta"
            txtLugar.Text = minuta.Lugar
            txtAsunto.Text = minuta.Asunto
            txtAsistentes.Text = minuta.Asistentes
            txtAntecedentes.Text = minuta.Antecedentes
            txtDesarrollo.Text = minuta.Desarrollo
            txtAcuerdos.Text = minuta.Acuerdos
            ' With no commitment date, the picker is only unchecked and keeps its previous value
            ' hidden. HoraCapturada and Guardar ignore unchecked pickers.
            dtpCompromiso.Checked = minuta.CompromisoFecha.HasValue
            If minuta.CompromisoFecha.HasValue Then
                dtpCompromiso.Value = minuta.CompromisoFecha.Value
            End If
            chkFirmada.Checked = minuta.Firmada
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a new minute from an employee search. Cancelling, or getting id 0 back, leaves the
    ''' panel untouched. Limpiar must run before AsignarEmpleado, because Limpiar zeroes empleadoId.
    ''' </summary>
    Private Sub NuevaMinuta(remitente As Object, e As EventArgs)
        Using busqueda As New BuscarEmpleadoNominaForm("")
            If busqueda.ShowDialog(Me) <> DialogResult.OK OrElse busqueda.SelectedId = 0 Then
                Exit Sub
            End If
            grid.ClearSelection()
            Limpiar()
            AsignarEmpleado(busqueda.SelectedId)
        End Using
    End Sub

    ''' <summary>
    ''' An id of 0 is ignored, so any employee already chosen is kept.
    ''' </summary>
    Private Sub AsignarEmpleado(id As Integer)
        If id = 0 Then
            Exit Sub
        End If
        empleadoId = id
        txtEmpleado.Text = NombreDeEmpleado(id)
    End Sub

    ''' <summary>
    ''' Scans the cached catalog row by row. Any failure, including the catalog load, falls back to
    ''' a generated label, so id 57 gives "Empleado 57". A failed load leaves empleadosCatalogo as
    ''' Nothing, so the next call tries again.
    ''' </summary>
    Private Function NombreDeEmpleado(id As Integer) As String
        Try
            If empleadosCatalogo Is Nothing Then
                empleadosCatalogo = ClienteApi.RhEmpleadosExpediente(0)
            End If
            For Each fila As DataRow In empleadosCatalogo.Rows
                If Convert.ToInt32(fila("id")) = id Then
                    Return Convert.ToString(fila("empleado"))
                End If
            Next
        Catch
        End Try
        Return "Empleado " & CStr(id)
    End Function

    ''' <summary>
    ''' Resets both ids to 0, which disables attach, open and retire until the next save. The
    ''' defaults are today, the current time with the time box checked, no commitment date and not
    ''' signed. Focus moves to the subject box.
    ''' </summary>
    Private Sub Limpiar()
        minutaId = 0
        empleadoId = 0
        txtEmpleado.Clear()
        cboTipo.SelectedIndex = 0
        dtpFecha.Value = Date.Today
        dtpHora.Value = Date.Now
        dtpHora.Checked = True
        txtEscaneo.Clear()
        grpCaptura.Text = "Minuta nueva"
        txtLugar.Clear()
        txtAsunto.Clear()
        txtAsistentes.Clear()
        txtAntecedentes.Clear()
        txtDesarrollo.Clear()
        txtAcuerdos.Clear()
        dtpCompromiso.Checked = False
        chkFirmada.Checked = False
        txtAsunto.Focus()
    End Sub

    ''' <summary>
    ''' Drops seconds, so a picker showing 09:41:37 gives 09:41:00. An unchecked picker gives
    ''' Nothing.
    ''' </summary>
    Private Function HoraCapturada() As TimeSpan?
        If Not dtpHora.Checked Then
            Return Nothing
        End If
        Return New TimeSpan(dtpHora.Value.Hour, dtpHora.Value.Minute, 0)
    End Function

    ''' <summary>
    ''' An Id of 0 in the record creates a new minute. Keeping the returned id means later saves
    ''' update that same minute and attaching becomes possible. The following Cargar clears the grid
    ''' selection but leaves the panel filled.
    ''' </summary>
    Private Sub Guardar(remitente As Object, e As EventArgs)
        If empleadoId = 0 Then
            MessageBox.Show("Elige el empleado con ""Nueva minuta"" o con la lupa (F9).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Try
            Dim minuta As New RhMinutaDTO() With {
                .Id = minutaId,
                .EmpleadoId = empleadoId,
                .Tipo = Convert.ToString(cboTipo.SelectedItem),
                .Fecha = dtpFecha.Value.Date,
                .Hora = HoraCapturada(),
                .Lugar = txtLugar.Text,
                .Asunto = txtAsunto.Text,
                .Asistentes = txtAsistentes.Text,
                .Antecedentes = txtAntecedentes.Text,
                .Desarrollo = txtDesarrollo.Text,
                .Acuerdos = txtAcuerdos.Text,
                .CompromisoFecha = If(dtpCompromiso.Checked, CType(dtpCompromiso.Value.Date, DateTime?), Nothing),
                .Firmada = chkFirmada.Checked
            }
            minutaId = ClienteApi.RhGuardarMinuta(minuta)
            Cargar()
            MessageBox.Show("Minuta guardada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same record as Guardar straight from the panel, so the printout shows unsaved
    ''' edits without saving them.
    ''' </summary>
    Private Sub Imprimir(remitente As Object, e As EventArgs)
        If String.IsNullOrWhiteSpace(txtAsunto.Text) Then
            MessageBox.Show("Captura al menos el asunto antes de imprimir.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If empleadoId = 0 Then
            MessageBox.Show("Elige el empleado con ""Nueva minuta"" o con la lupa (F9).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Try
            Cursor = Cursors.WaitCursor
            Dim minuta As New RhMinutaDTO() With {
                .Id = minutaId,
                .EmpleadoId = empleadoId,
                .Tipo = Convert.ToString(cboTipo.SelectedItem),
                .Fecha = dtpFecha.Value.Date,
                .Hora = HoraCapturada(),
                .Lugar = txtLugar.Text,
                .Asunto = txtAsunto.Text,
                .Asistentes = txtAsistentes.Text,
                .Antecedentes = txtAntecedentes.Text,
                .Desarrollo = txtDesarrollo.Text,
                .Acuerdos = txtAcuerdos.Text,
                .CompromisoFecha = If(dtpCompromiso.Checked, CType(dtpCompromiso.Value.Date, DateTime?), Nothing),
                .Firmada = chkFirmada.Checked
            }
            ' The PDF is named after the saved id, for example minuta-42.pdf, or plain minuta.pdf
            ' before the first save.
            FormatosImpresosForm.ImprimirPdf(ClienteApi.PdfMinuta(minuta), If(minutaId > 0, "minuta-" & CStr(minutaId), "minuta") & ".pdf")
        Catch ex As Exception
            MessageBox.Show("No se pudo armar el papel para firma: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Restored in Finally so the wait cursor never sticks after a failure.
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Needs a saved minute because the scan is stored against minutaId. The file is only attached;
    ''' chkFirmada is left unchanged.
    ''' </summary>
    Private Sub Adjuntar(remitente As Object, e As EventArgs)
        If minutaId = 0 Then
            MessageBox.Show("Guarda la minuta antes de adjuntarle el escaneo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Using dialogo As New OpenFileDialog()
            dialogo.Title = "Escaneo de la minuta firmada"
            dialogo.Filter = "Documentos e imagenes|*.pdf;*.jpg;*.jpeg;*.png;*.tif;*.tiff|Todos|*.*"
            If dialogo.ShowDialog(Me) <> DialogResult.OK Then
                Exit Sub
            End If
            Dim informacion As New FileInfo(dialogo.FileName)
            ' The limit is 10485760 bytes (10 × 1024 × 1024). A 12582912-byte file is reported as
            ' 12.0 MB, with separators from the current culture. Any file that passes fits in an
            ' Integer for the Bytes field.
            If informacion.Length > 10485760L Then
                MessageBox.Show("El archivo pesa " & (informacion.Length / 1024.0 / 1024.0).ToString("N1") & " MB y el limite son 10 MB.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            Try
                ' The whole file is read into memory and sent as Base64 in a single call.
                ClienteApi.RhAdjuntarEscaneoMinuta(minutaId, New RhArchivoDTO() With {
                    .Nombre = informacion.Name,
                    .ContenidoBase64 = Convert.ToBase64String(File.ReadAllBytes(dialogo.FileName)),
                    .Bytes = CInt(informacion.Length)
                })
                txtEscaneo.Text = informacion.Name
                ' Reloads so the grid's Escaneo column shows the new file.
                Cargar()
                MessageBox.Show("Escaneo adjuntado." & Environment.NewLine & Environment.NewLine &
                                "Si ya viene firmada, palomea 'Ya está firmada' y guarda: adjuntar el archivo no la marca sola.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Does nothing for an unsaved minute. A missing record or empty content is reported as having
    ''' no scan yet.
    ''' </summary>
    Private Sub AbrirEscaneo(remitente As Object, e As EventArgs)
        If minutaId = 0 Then
            Exit Sub
        End If
        Try
            Dim archivo As RhArchivoDTO = ClienteApi.RhEscaneoMinuta(minutaId)
            If archivo Is Nothing OrElse String.IsNullOrEmpty(archivo.ContenidoBase64) Then
                MessageBox.Show("Esa minuta todavia no tiene el escaneo firmado adjunto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' Writes the scan into the temp folder under teltarel_, 8 hex characters from a new
            ' GUID, an underscore, and the stored name. The random part keeps repeated openings
            ' from reusing one path. Path.GetFileName drops any folder part from the name the
            ' server returns.
            Dim destino As String = Path.Combine(Path.GetTempPath(), "teltarel_" & Guid.NewGuid().ToString("N").Substring(0, 8) & "_" & Path.GetFileName(If(archivo.Nombre, "")))
            File.WriteAllBytes(destino, Convert.FromBase64String(archivo.ContenidoBase64))
            ' Opens the file with whatever program the shell associates with its extension.
            Process.Start(New ProcessStartInfo(destino) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Retiring needs a saved minute and a reason. A blank reason, or cancelling the InputBox
    ''' (which returns an empty string), stops here.
    ''' </summary>
    Private Sub DarDeBaja(remitente As Object, e As EventArgs)
        If minutaId = 0 Then
            Exit Sub
        End If
        Dim motivo As String = InputBox("Por que se da de baja esta minuta?" & Environment.NewLine & "(queda registrado con tu usuario)", Text)
        If String.IsNullOrWhiteSpace(motivo) Then
            Exit Sub
        End If
        ' The confirmation defaults to No, so pressing Enter does not retire the minute.
        If MessageBox.Show("Dar de baja la minuta """ & txtAsunto.Text & """?" & Environment.NewLine & Environment.NewLine &
                           "No se borra: queda registrado quien lo hizo y por que.", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Exit Sub
        End If
        Try
            ' After the server accepts the retirement, the panel is reset to a new minute and the
            ' list is reloaded.
            ClienteApi.RhDarDeBajaMinuta(minutaId, motivo)
            Limpiar()
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
