' Shows one employee's file of required documents as a colored grid with a summary line, and lets
' the user save dates, status, notes and a scanned file for the selected row, open the stored
' attachment, or retire a document with a reason. Picking an employee, through the button or the
' F9 search, goes through AsignarEmpleado into CargarExpediente. That reloads both the document
' grid and the read-only grid of the same employee's minutes. The grid's SelectionChanged copies
' the chosen row into the capture panel and into documentoIdSeleccionado,
' documentoTipoSeleccionado and archivoPendiente, which Guardar, AbrirAdjunto and DarDeBaja then
' read. Every action that writes to the server ends by calling CargarExpediente again, which
' clears that selection.
Imports TELTAREL.Core.Contratos

''' <summary>Expediente del empleado: la lista de documentos obligatorios con
''' su situación (Falta / Vencido / Por vencer / Validado), el adjunto y las
''' bajas. También muestra, sólo para consulta, las minutas del mismo empleado.
''' </summary>
Public Class RhExpedienteForm : Inherits Form

    ''' <summary>
    ''' Bound by CargarSucursales to the branch catalog, with an extra "Todas" row (id 0) at the
    ''' top.
    ''' </summary>
    Private ReadOnly cboSucursal As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtEmpleado As New TextBox With {.ReadOnly = True}
    Private ReadOnly btnElegirEmpleado As New Button With {.Text = "Elegir empleado...", .Width = 150}
    Private ReadOnly grid As New DataGridView()
    Private ReadOnly lblResumen As New Label With {.AutoSize = False, .Width = 900, .Font = New Font("Segoe UI Semibold", 10, FontStyle.Bold)}
    ' Captura del documento de la fila seleccionada.
    Private ReadOnly lblDocumento As New Label With {.AutoSize = False, .Width = 420, .ForeColor = Color.DimGray}
    ''' <summary>
    ''' With ShowCheckBox, an unchecked picker means "no date": FilaSeleccionada unchecks it for a
    ''' null date, and Guardar then sends Nothing instead of the picker's value.
    ''' </summary>
    Private ReadOnly dtpEmision As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False}
    Private ReadOnly dtpVence As New DateTimePicker With {.Format = DateTimePickerFormat.Short, .ShowCheckBox = True, .Checked = False}
    ''' <summary>
    ''' Holds only PENDIENTE, VALIDADO and RECHAZADO; a stored status outside this list falls back
    ''' to PENDIENTE when a row is selected.
    ''' </summary>
    Private ReadOnly cboEstado As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtObservaciones As New TextBox With {.MaxLength = 255}
    Private ReadOnly lblArchivo As New Label With {.AutoSize = False, .Width = 420, .ForeColor = Color.DimGray}
    Private ReadOnly btnElegirArchivo As New Button With {.Text = "Elegir archivo...", .Width = 140}
    Private ReadOnly btnGuardar As New Button With {.Text = "Guardar documento", .Width = 160}
    Private ReadOnly btnAbrir As New Button With {.Text = "Abrir adjunto", .Width = 140}
    Private ReadOnly btnBaja As New Button With {.Text = "Dar de baja...", .Width = 140}

    Private ReadOnly btnPasarABase As New Button With {.Text = "Pasar archivos a la base...", .Width = 200}
    ' Minutas y actas del mismo empleado, para revisarlas desde el expediente
    '  (las minutas se CAPTURAN e imprimen en el módulo Minutas). SRP: aquí sólo
    '  se consultan.
    Private ReadOnly gridMinutas As New DataGridView()
    ''' <summary>
    ''' Kept as a field, not a local, because CargarExpediente and CargarMinutasDelEmpleado rewrite
    ''' its title with the number of minutes.
    ''' </summary>
    Private grpMinutas As GroupBox
    ''' <summary>
    ''' 0 means no employee chosen yet; CargarExpediente then empties both grids instead of calling
    ''' the server.
    ''' </summary>
    Private empleadoId As Integer = 0
    ' Catálogo de empleados (con el nombre ya compuesto en el servidor) para
    '  mostrar el nombre en vez del id; se trae una sola vez.
    Private empleadosCatalogo As DataTable
    ''' <summary>
    ''' 0 when the selected document type has no stored document yet; Guardar sends that 0 as the
    ''' Id, and the retire button stays disabled.
    ''' </summary>
    Private documentoIdSeleccionado As Integer = 0
    ''' <summary>
    ''' 0 means no row selected (set so by LimpiarCaptura); Guardar refuses to save while it is 0.
    ''' </summary>
    Private documentoTipoSeleccionado As Integer = 0
    ''' <summary>
    ''' File read by ElegirArchivo and sent by the next Guardar; dropped on row change and on every
    ''' reload so a scan cannot end up on a different document.
    ''' </summary>
    Private archivoPendiente As RhArchivoDTO = Nothing

    Public Sub New()
        Text = "Expediente del empleado"
        Width = 1500 : Height = 880
        MinimumSize = New Size(1200, 700)
        StartPosition = FormStartPosition.CenterScreen

        Dim grp As New GroupBox With {.Text = "Empleado", .Left = 15, .Top = 12, .Width = 1450, .Height = 76,
                                      .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)}
        Controls.Add(grp)
        UiHelpers.AgregarCampo(grp, "Sucursal", 15, 32, cboSucursal, 260, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(grp, "Empleado", 380, 32, txtEmpleado, 380, 24, 80, Nothing)
        ' The F9 search opens the same employee finder as the button and sends the chosen id
        ' through AsignarEmpleado, so both paths load the file the same way.
        modBusquedaRapida.AgregarBotonBusqueda(Me, txtEmpleado, "Buscar empleado (F9)", Function() New BuscarEmpleadoNominaForm(""), AddressOf AsignarEmpleado, Nothing)
        btnElegirEmpleado.SetBounds(900, 29, btnElegirEmpleado.Width, 28)
        grp.Controls.Add(btnElegirEmpleado)
        AddHandler btnElegirEmpleado.Click, AddressOf ElegirEmpleado

        ' --- Documentos ---
        Dim grpDocs As New GroupBox With {.Text = "Documentos", .Left = 15, .Top = 96, .Width = 950, .Height = 500,
                                          .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left, AnchorStyles)}
        Controls.Add(grpDocs)
        lblResumen.SetBounds(16, 24, 900, 22)
        grpDocs.Controls.Add(lblResumen)

        grid.SetBounds(16, 52, 918, 428)
        grid.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        grid.ReadOnly = True : grid.AllowUserToAddRows = False : grid.RowHeadersVisible = False
        grid.MultiSelect = False : grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        ' Each change of row refills the capture panel and the selection fields from the bound
        ' DataRowView.
        AddHandler grid.SelectionChanged, AddressOf FilaSeleccionada
        grpDocs.Controls.Add(grid)

        ' --- Captura del documento seleccionado ---
        Dim grpCaptura As New GroupBox With {.Text = "Documento seleccionado", .Left = 975, .Top = 96, .Width = 490, .Height = 460,
                                             .Anchor = CType(AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)}
        Controls.Add(grpCaptura)
        lblDocumento.SetBounds(16, 26, 460, 40) : lblDocumento.Font = New Font("Segoe UI Semibold", 9.5F, FontStyle.Bold) : grpCaptura.Controls.Add(lblDocumento)
        UiHelpers.AgregarCampo(grpCaptura, "Emision", 16, 76, dtpEmision, 150, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(grpCaptura, "Vence", 16, 110, dtpVence, 150, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        cboEstado.Items.AddRange(New Object() {"PENDIENTE", "VALIDADO", "RECHAZADO"})
        ' Starts on PENDIENTE so the combo never reaches Guardar with no item selected.
        cboEstado.SelectedIndex = 0
        UiHelpers.AgregarCampo(grpCaptura, "Estado", 16, 144, cboEstado, 150, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        UiHelpers.AgregarCampo(grpCaptura, "Notas", 16, 178, txtObservaciones, 330, 24, UiHelpers.AnchoLabelCompacto, Nothing)
        lblArchivo.SetBounds(16, 216, 460, 40) : grpCaptura.Controls.Add(lblArchivo)
        btnElegirArchivo.SetBounds(16, 262, 140, 30)
        btnGuardar.SetBounds(166, 262, 160, 30)
        btnAbrir.SetBounds(16, 302, 140, 30)
        btnBaja.SetBounds(166, 302, 140, 30)
        btnPasarABase.SetBounds(16, 342, 200, 30)
        grpCaptura.Controls.AddRange(New Control() {btnElegirArchivo, btnGuardar, btnAbrir, btnBaja, btnPasarABase})
        AddHandler btnPasarABase.Click, AddressOf PasarABase
        AddHandler btnElegirArchivo.Click, AddressOf ElegirArchivo
        AddHandler btnGuardar.Click, AddressOf Guardar
        AddHandler btnAbrir.Click, AddressOf AbrirAdjunto
        AddHandler btnBaja.Click, AddressOf DarDeBaja

        ' Criterio de archivo, a la vista de quien captura.
        Dim lblNota As New Label With {.AutoSize = False, .Left = 16, .Top = 380, .Width = 460, .Height = 76,
                                       .ForeColor = Color.DimGray,
                                       .Text = "El archivo se guarda DENTRO de la base, no en una carpeta compartida: una " &
                                               "carpeta la puede borrar justamente la persona de la que uno se protege, y el " &
                                               "respaldo de la base no la cubre." & Environment.NewLine & Environment.NewLine &
                                               "Un documento no se borra: se da de baja con motivo, y la fila se queda con quien lo hizo."}
        grpCaptura.Controls.Add(lblNota)

        ' ===== Minutas y actas del MISMO empleado =====
        ' Vive aquí para ver el expediente completo, faltas + minutas. Al elegir
        '  empleado se refresca; la captura la hace Recursos Humanos → Minutas y actas.
        grpMinutas = New GroupBox With {.Text = "Minutas y actas de este empleado", .Left = 15, .Top = 602, .Width = 950, .Height = 210, .Anchor = CType(AnchorStyles.Bottom Or AnchorStyles.Left, AnchorStyles)}
        Controls.Add(grpMinutas)
        Dim lblMin As New Label With {.AutoSize = True, .Left = 16, .Top = 22, .ForeColor = SystemColors.GrayText,
                                      .Text = "Sólo lectura. Doble clic abre el escaneo firmado. Se capturan e imprimen en Recursos Humanos → Minutas y actas."}
        grpMinutas.Controls.Add(lblMin)
        gridMinutas.SetBounds(16, 44, 918, 152)
        gridMinutas.Anchor = CType(AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right, AnchorStyles)
        gridMinutas.ReadOnly = True : gridMinutas.AllowUserToAddRows = False : gridMinutas.RowHeadersVisible = False
        gridMinutas.MultiSelect = False : gridMinutas.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridMinutas.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grpMinutas.Controls.Add(gridMinutas)
        AddHandler gridMinutas.DoubleClick, AddressOf AbrirEscaneoMinuta

        ' Branches are loaded once here; the document grid stays empty until an employee is
        ' chosen.
        CargarSucursales()
        TemaVisual.AplicarTema(Me)
        ' CargarExpediente is handed to CambiosEnVivo.SoloF5 as this form's refresh routine.
        CambiosEnVivo.SoloF5(Me, AddressOf CargarExpediente)
    End Sub

    Private Sub CargarSucursales()
        Try
            Dim dt = ClienteApi.ObtenerCatalogoGenerico("sis_sucursales", True)
            ' The "Todas" row is inserted at position 0 before binding, so it is listed first and
            ' becomes the initial selection.
            Dim todas = dt.NewRow() : todas("id") = 0 : todas("nombre") = "Todas" : dt.Rows.InsertAt(todas, 0)
            ' DisplayMember and ValueMember are set before DataSource so the combo binds straight
            ' to the "nombre" and "id" columns.
            cboSucursal.DisplayMember = "nombre" : cboSucursal.ValueMember = "id" : cboSucursal.DataSource = dt
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar las sucursales: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub ElegirEmpleado(ByVal remitente As Object, ByVal e As EventArgs)
        Using frm As New BuscarEmpleadoNominaForm("")
            ' Cancelling, or closing the finder without a selection (id 0), keeps the current
            ' employee and its file as they are.
            If frm.ShowDialog(Me) <> DialogResult.OK OrElse frm.SelectedId = 0 Then Return
            AsignarEmpleado(frm.SelectedId)
        End Using
    End Sub

    ' Punto único para fijar el empleado: lo usan el botón y la búsqueda (F9).
    '  SRP: un solo camino.
    Private Sub AsignarEmpleado(ByVal id As Integer)
        ' An id of 0 is ignored, so a search with no result does not wipe the employee already
        ' shown.
        If id = 0 Then Return
        empleadoId = id
        txtEmpleado.Text = NombreDeEmpleado(id)
        CargarExpediente()
    End Sub

    ' Nombre compuesto del empleado a partir del catálogo de
    '  rh_empleados_expediente (que ya trae el nombre armado en el servidor).
    '  Si por algún motivo no está en el catálogo, cae al id para que el
    '  formulario siga funcionando. SRP: solo resolver el nombre para mostrarlo.
    Private Function NombreDeEmpleado(ByVal id As Integer) As String
        Try
            ' The catalog is fetched only the first time and then reused for the form's life; if
            ' that fetch throws, the field stays Nothing and the next call tries again.
            If empleadosCatalogo Is Nothing Then
                empleadosCatalogo = ClienteApi.RhEmpleadosExpediente(0)
            End If
            For Each fila As DataRow In empleadosCatalogo.Rows
                ' The catalog is scanned row by row for the id; the first match returns the
                ' server-built name from the "empleado" column.
                If Convert.ToInt32(fila("id")) = id Then Return Convert.ToString(fila("empleado"))
            Next
        Catch
        End Try
        ' Reached when the id is missing or the catalog failed, e.g. id 42 shows as "Empleado 42",
        ' so the form keeps working.
        Return "Empleado " & id
    End Function

    Private Sub CargarExpediente()
        If empleadoId = 0 Then
            grid.DataSource = Nothing
            gridMinutas.DataSource = Nothing
            grpMinutas.Text = "Minutas y actas de este empleado"
            lblResumen.Text = "Elige un empleado para ver su expediente."
            Return
        End If
        Try
            ' Order matters: columns exist only after binding, so headers and row colors must come
            ' after it; LimpiarCaptura runs last so any selection made while binding is reset to
            ' "no document chosen".
            Dim dt = ClienteApi.RhExpediente(empleadoId)
            grid.DataSource = dt
            AjustarColumnas()
            Pintar()
            Resumir(dt)
            LimpiarCaptura()
        Catch ex As Exception
            ' On a server error the grid is emptied and the capture panel reset, so no row from a
            ' previous employee can be saved against the new one.
            grid.DataSource = Nothing : LimpiarCaptura()
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
        ' Las minutas se recargan siempre con el mismo empleado; si falla, la
        '  grilla queda vacía pero el resto del expediente ya se vio arriba.
        CargarMinutasDelEmpleado()
    End Sub

    Private Sub CargarMinutasDelEmpleado()
        Try
            ' Each load asks again for the current empleadoId, so the minutes grid always follows
            ' the document grid.
            Dim dt = ClienteApi.RhMinutas(empleadoId, 0, Nothing, Nothing)
            gridMinutas.DataSource = dt
            ' Se dejan las columnas útiles y con encabezado legible; el resto se
            '  esconde para que el listado sea un resumen rápido del expediente.
            Dim encabezados = New Dictionary(Of String, String) From {
                {"fecha_texto", "Fecha"}, {"tipo", "Tipo"}, {"asunto", "Asunto"},
                {"firmada_texto", "Firmada"}, {"archivo", "Escaneo"}
            }
            ' Any column missing from the dictionary is hidden; the listed ones get readable
            ' headers.
            For Each col As DataGridViewColumn In gridMinutas.Columns
                If encabezados.ContainsKey(col.Name) Then col.HeaderText = encabezados(col.Name) Else col.Visible = False
            Next
            ' The title shows the row count, e.g. "(3)" for three minutes.
            grpMinutas.Text = "Minutas y actas de este empleado (" & gridMinutas.Rows.Count & ")"
        Catch
            ' Errors are swallowed here, so a failing minutes load leaves only that grid empty
            ' without a message.
            gridMinutas.DataSource = Nothing
        End Try
    End Sub

    ' Doble clic en una minuta: trae el escaneo firmado y lo abre, mismo patrón
    '  que el adjunto del expediente. Si todavía no tiene escaneo, se avisa.
    Private Sub AbrirEscaneoMinuta(ByVal remitente As Object, ByVal e As EventArgs)
        ' A double click on the header or an empty area has no current bound row and does nothing.
        If gridMinutas.CurrentRow Is Nothing OrElse gridMinutas.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim fila = CType(gridMinutas.CurrentRow.DataBoundItem, DataRowView)
        Try
            Dim archivo = ClienteApi.RhEscaneoMinuta(Convert.ToInt32(fila("id")))
            ' A minute without a signed scan comes back empty, and the user is told where to
            ' attach it instead of getting an error.
            If archivo Is Nothing OrElse String.IsNullOrEmpty(archivo.ContenidoBase64) Then
                MessageBox.Show("Esta minuta todavía no tiene el escaneo firmado adjunto." & Environment.NewLine & Environment.NewLine &
                                "Se adjunta en Recursos Humanos → Minutas y actas, con el botón Adjuntar.",
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' The random 8-character GUID prefix keeps two openings of files with the same name
            ' from colliding in the temp folder, and GetFileName drops any folder part of the
            ' stored name, e.g. "acta.pdf" becomes "teltarel_1a2b3c4d_acta.pdf".
            Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), "teltarel_" & Guid.NewGuid().ToString("N").Substring(0, 8) & "_" & IO.Path.GetFileName(archivo.Nombre))
            IO.File.WriteAllBytes(ruta, Convert.FromBase64String(archivo.ContenidoBase64))
            ' UseShellExecute lets the operating system open the file with the program registered
            ' for its extension.
            Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("No fue posible abrir el escaneo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Recorre TODOS los documentos del expediente que todavía están como ruta
    '  compartida y los copia dentro de la base, sin borrar nada del disco y sin
    '  tocar lo que ya está en la base. SRP: este botón sólo dispara la
    '  migración; el resumen lo arma el servidor.
    Private Sub PasarABase(ByVal remitente As Object, ByVal e As EventArgs)
        Dim pregunta = "Buscar los documentos de TODOS los empleados que todavía están" &
                       " guardados como ruta y copiarlos dentro de la base de datos." & Environment.NewLine & Environment.NewLine &
                       "No se borra ningún archivo del disco y no se toca lo que ya está en la base." & Environment.NewLine &
                       "Los que pesen más de 10 MB o ya no existan se reportan al final." & Environment.NewLine &
                       Environment.NewLine & "¿Continuar?"
        ' No is the default button, so pressing Enter does not start the bulk copy for every
        ' employee.
        If MessageBox.Show(pregunta, "Pasar el expediente a la base", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim resultado As RhPasarABaseResultadoDTO
        Try
            ' The wait cursor is put back in Finally, even when the call fails; the Return in the
            ' Catch then skips the report.
            Cursor = Cursors.WaitCursor
            resultado = ClienteApi.RhPasarExpedienteABase()
        Catch ex As Exception
            MessageBox.Show("Error al pasar los documentos a la base: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        Finally
            Cursor = Cursors.Default
        End Try
        ' Pendientes = 0 means the server found nothing still stored as a path, so there is no
        ' count to show.
        If resultado.Pendientes = 0 Then
            MessageBox.Show("No hay documentos por pasar: todos los del expediente ya están en la base.", "Pasar el expediente a la base", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Example: 5 pending and 3 copied read "Documentos copiados a la base: 3 de 5."
        Dim texto = "Documentos copiados a la base: " & resultado.Pasados & " de " & resultado.Pendientes & "."
        If resultado.NoEncontrados.Count > 0 Then
            texto &= Environment.NewLine & Environment.NewLine & "NO SE ENCONTRARON en disco (hay que volver a escanearlos):" & Environment.NewLine &
                     String.Join(Environment.NewLine, resultado.NoEncontrados.Take(15))
            ' Only the first 15 names are listed; with 20 missing files the box shows 15 and then
            ' "... y 5 más.".
            If resultado.NoEncontrados.Count > 15 Then texto &= Environment.NewLine & "... y " & (resultado.NoEncontrados.Count - 15) & " más."
        End If
        If resultado.FueraDeTamano.Count > 0 Then
            texto &= Environment.NewLine & Environment.NewLine & "FUERA DE TAMAÑO (hay que escanearlos más ligeros):" & Environment.NewLine &
                     String.Join(Environment.NewLine, resultado.FueraDeTamano.Take(15))
            ' Same 15-name cap for the oversized files, so the message box does not outgrow the
            ' screen.
            If resultado.FueraDeTamano.Count > 15 Then texto &= Environment.NewLine & "... y " & (resultado.FueraDeTamano.Count - 15) & " más."
        End If
        MessageBox.Show(texto, "Pasar el expediente a la base", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' Refresca el expediente para que las filas que ya dicen "Base" lo reflejen.
        If empleadoId > 0 Then CargarExpediente()
    End Sub

    Private Sub AjustarColumnas()
        Dim enc = New Dictionary(Of String, String) From {
            {"documento", "Documento"}, {"requerido_texto", "Obligatorio"}, {"situacion", "Situación"},
            {"emision", "Emisión"}, {"vencimiento", "Vence"}, {"archivo", "Archivo"}, {"archivo_en", "Guardado"}}
        For Each col As DataGridViewColumn In grid.Columns
            ' Same rule as the minutes grid: unlisted columns, ids included, are hidden but stay
            ' in the bound row for FilaSeleccionada.
            If enc.ContainsKey(col.Name) Then col.HeaderText = enc(col.Name) Else col.Visible = False
        Next
    End Sub

    Private Sub Pintar()
        For Each fila As DataGridViewRow In grid.Rows
            ' The If with "" covers a Nothing value and Convert.ToString turns DBNull into "", so
            ' rows with no situation keep the default colors.
            Dim sit = Convert.ToString(If(fila.Cells("situacion").Value, ""))
            Select Case sit
                ' Missing and expired documents are red, "Por vencer" and "Rechazado" amber,
                ' "Validado" green; any other text is left uncolored.
                Case "FALTA", "VENCIDO" : fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 220, 220) : fila.DefaultCellStyle.ForeColor = Color.FromArgb(150, 30, 20)
                Case "Por vencer", "Rechazado" : fila.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 205)
                Case "Validado" : fila.DefaultCellStyle.BackColor = Color.FromArgb(225, 250, 225)
            End Select
        Next
    End Sub

    ' El resumen cuenta sólo los faltantes, vencidos y por vencer: es lo que
    '  traba la operación. Es un dato mostrado, no criterio de contratación.
    Private Sub Resumir(ByVal dt As DataTable)
        Dim vacios As Integer = 0, vencidos As Integer = 0, porVencer As Integer = 0
        For Each fila As DataRow In dt.Rows
            ' Only these three values are counted; example: two FALTA and one "Por vencer" give
            ' "Faltan 2 | Vencidos 0 | Por vencer 1" in red, while only "Por vencer" rows give
            ' amber.
            Select Case Convert.ToString(fila("situacion"))
                Case "FALTA" : vacios += 1
                Case "VENCIDO" : vencidos += 1
                Case "Por vencer" : porVencer += 1
            End Select
        Next
        ' An empty table means no document types are configured, which is reported instead of
        ' "Expediente completo".
        If dt.Rows.Count = 0 Then lblResumen.Text = "No hay tipos de documento configurados" : lblResumen.ForeColor = Color.FromArgb(150, 110, 20) : Return
        If vacios = 0 AndAlso vencidos = 0 AndAlso porVencer = 0 Then
            lblResumen.Text = "Expediente completo" : lblResumen.ForeColor = Color.FromArgb(30, 120, 30) : Return
        End If
        lblResumen.Text = "Faltan " & vacios & "   |   Vencidos " & vencidos & "   |   Por vencer " & porVencer
        lblResumen.ForeColor = If(vacios > 0 OrElse vencidos > 0, Color.FromArgb(160, 40, 20), Color.FromArgb(150, 110, 20))
    End Sub

    Private Sub FilaSeleccionada(ByVal remitente As Object, ByVal e As EventArgs)
        ' Binding and clearing the grid also raise SelectionChanged with no bound row; those calls
        ' return here.
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.DataBoundItem Is Nothing Then Return
        Dim fila = CType(grid.CurrentRow.DataBoundItem, DataRowView)
        documentoTipoSeleccionado = Convert.ToInt32(fila("documento_tipo_id"))
        ' A null documento_id means this type has no stored document yet; 0 is kept so Guardar
        ' creates one and the retire button stays off.
        documentoIdSeleccionado = If(IsDBNull(fila("documento_id")), 0, Convert.ToInt32(fila("documento_id")))
        lblDocumento.Text = Convert.ToString(fila("documento"))
        ' The pending file is dropped whenever the row changes, so it can only be saved on the
        ' document it was chosen for.
        archivoPendiente = Nothing
        ' Checked is set from the null test first; the picker's Value is written only when there
        ' is a real date, because a DateTimePicker cannot hold null.
        dtpEmision.Checked = Not IsDBNull(fila("fecha_emision")) : If dtpEmision.Checked Then dtpEmision.Value = Convert.ToDateTime(fila("fecha_emision"))
        dtpVence.Checked = Not IsDBNull(fila("fecha_vencimiento")) : If dtpVence.Checked Then dtpVence.Value = Convert.ToDateTime(fila("fecha_vencimiento"))
        ' Assigning a status not in the list leaves SelectedIndex at -1, which the next line turns
        ' into PENDIENTE.
        cboEstado.SelectedItem = If(IsDBNull(fila("estado")), "PENDIENTE", Convert.ToString(fila("estado")))
        If cboEstado.SelectedIndex < 0 Then cboEstado.SelectedIndex = 0
        txtObservaciones.Text = If(IsDBNull(fila("observaciones")), "", Convert.ToString(fila("observaciones")))
        Dim tieneArchivo = Convert.ToBoolean(fila("tiene_archivo"))
        lblArchivo.Text = If(tieneArchivo, "Adjunto: " & Convert.ToString(fila("archivo")), "Sin archivo adjunto.")
        btnAbrir.Enabled = tieneArchivo
        ' Retiring needs a stored document, so rows for types that are still missing cannot be
        ' retired.
        btnBaja.Enabled = documentoIdSeleccionado > 0
    End Sub

    Private Sub LimpiarCaptura()
        ' Only the selection fields and labels are reset; dates, status and notes keep their text,
        ' but Guardar still refuses while the type id is 0.
        documentoIdSeleccionado = 0 : documentoTipoSeleccionado = 0 : archivoPendiente = Nothing
        lblDocumento.Text = "Elige un documento de la lista." : lblArchivo.Text = ""
        btnAbrir.Enabled = False : btnBaja.Enabled = False
    End Sub

    ' Sólo se elige aquí el archivo del escaneo; el guardado lo hace el servidor
    '  (RhGuardarDocumentoExpediente). El adjunto queda en el registro, no en
    '  carpetas compartidas, para que no lo pueda borrar quien está bajo observación.
    Private Sub ElegirArchivo(ByVal remitente As Object, ByVal e As EventArgs)
        Using dlg As New OpenFileDialog()
            dlg.Title = "Escaneo del documento"
            dlg.Filter = "Documentos e imagenes|*.pdf;*.jpg;*.jpeg;*.png;*.tif;*.tiff|Todos|*.*"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim info As New IO.FileInfo(dlg.FileName)
            ' Antes de leerlo para no cargar megas en memoria ni malgastar el envío.
            If info.Length > 10485760L Then
                ' Example: a 12,582,912-byte file is reported as "12.0 MB".
                MessageBox.Show("El archivo pesa " & (info.Length / 1024R / 1024R).ToString("N1") & " MB y el limite son 10 MB." &
                                Environment.NewLine & "Escanea en menor resolucion o en blanco y negro.",
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            archivoPendiente = New RhArchivoDTO With {
                .Nombre = info.Name, .ContenidoBase64 = Convert.ToBase64String(IO.File.ReadAllBytes(dlg.FileName)), .Bytes = CInt(info.Length)}
            ' Nothing is sent yet: the label only announces the file, and it is uploaded by the
            ' next Guardar.
            lblArchivo.Text = "Se subira: " & info.Name & " (" & (info.Length / 1024R).ToString("N0") & " KB)"
        End Using
    End Sub

    Private Sub Guardar(ByVal remitente As Object, ByVal e As EventArgs)
        If empleadoId = 0 OrElse documentoTipoSeleccionado = 0 Then MessageBox.Show("Elige un documento de la lista.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
        ' Dates are compared only when both are checked, and only by day, so the same day for
        ' issue and expiry passes.
        If dtpEmision.Checked AndAlso dtpVence.Checked AndAlso dtpVence.Value.Date < dtpEmision.Value.Date Then
            MessageBox.Show("La fecha de vencimiento no puede ser anterior a la de emisión.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning) : Return
        End If
        Try
            ' An Id of 0 goes with types that have no stored document yet; an unchecked picker
            ' becomes a null date through the typed Nothing.
            Dim dto As New RhEmpleadoDocumentoDTO With {.Id = documentoIdSeleccionado, .EmpleadoId = empleadoId, .DocumentoTipoId = documentoTipoSeleccionado,
                                                        .FechaEmision = If(dtpEmision.Checked, dtpEmision.Value.Date, CType(Nothing, Date?)),
                                                        .FechaVencimiento = If(dtpVence.Checked, dtpVence.Value.Date, CType(Nothing, Date?)),
                                                        .Estado = Convert.ToString(cboEstado.SelectedItem), .Observaciones = txtObservaciones.Text}
            ' archivoPendiente is sent as it is, Nothing when no new file was chosen for this row.
            ClienteApi.RhGuardarDocumentoExpediente(dto, archivoPendiente)
            ' The reload repaints the grid, updates the summary and clears the capture panel and
            ' the pending file.
            CargarExpediente()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub AbrirAdjunto(ByVal remitente As Object, ByVal e As EventArgs)
        ' Without a stored document there is nothing on the server to fetch.
        If documentoIdSeleccionado = 0 Then Return
        Try
            Dim archivo = ClienteApi.RhArchivoDocumento(documentoIdSeleccionado)
            ' An empty answer or empty content is treated as "no attachment" and never reaches the
            ' temp-file step.
            If archivo Is Nothing OrElse String.IsNullOrEmpty(archivo.ContenidoBase64) Then MessageBox.Show("Ese documento no tiene archivo adjunto.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information) : Return
            Dim ruta = IO.Path.Combine(IO.Path.GetTempPath(), "teltarel_" & Guid.NewGuid().ToString("N").Substring(0, 8) & "_" & IO.Path.GetFileName(archivo.Nombre))
            IO.File.WriteAllBytes(ruta, Convert.FromBase64String(archivo.ContenidoBase64))
            Process.Start(New ProcessStartInfo(ruta) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' El motivo queda registrado (rh_baja_documento); la fila se queda en el
    '  expediente como rastro, con la leyenda de la baja.
    Private Sub DarDeBaja(ByVal remitente As Object, ByVal e As EventArgs)
        If documentoIdSeleccionado = 0 Then Return
        ' InputBox returns "" when cancelled, so both cancelling and a blank reason stop here.
        Dim motivo = InputBox("Por que se da de baja este documento?" & Environment.NewLine & "(queda registrado con tu usuario)", Text, "")
        If String.IsNullOrWhiteSpace(motivo) Then Return
        ' Second confirmation showing the document's name, with No as the default button.
        If MessageBox.Show("Dar de baja """ & lblDocumento.Text & """ del expediente?" & Environment.NewLine & Environment.NewLine &
                           "No se borra: queda registrado quien lo dio de baja y por que.",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            ' Only the id and the reason are sent; the reload then shows the row as the server
            ' left it after the retirement.
            ClienteApi.RhDarDeBajaDocumento(documentoIdSeleccionado, motivo)
            CargarExpediente()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
