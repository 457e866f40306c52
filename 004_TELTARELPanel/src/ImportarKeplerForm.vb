' A Windows Forms dialog that picks catalog routines to copy from an external source database into
' one company of the destination database, then runs them through a local HTTP API wrapped by
' PanelApi. The constructor builds the controls and fills the company list. Each company change
' (CambiarEmpresa) loads, on a worker thread, the company id, the saved source connection, the
' routine list and the codes already applied, then asks for source row counts. Conectar tests and
' saves the typed connection. Importar confirms with a summary, and Correr runs the marked
' routines in grid order followed by a fixed chain of final steps. ReleerAplicadas then refreshes
' the state; _ocupado and the _api field gate what the user may click meanwhile.
Imports System.Text

''' <summary>
''' Importar catalogos de Kepler: que se marque lo que se quiere importar,
''' cuanto va a traer, que hace cada uno y, al correr, lo que fue pasando
''' con su tiempo.
''' </summary>
Public Class ImportarKeplerForm
    Inherits Form

    ''' <summary>
    ''' Code of the saved source connection. It names the connection that ArmarConexion builds, the
    ''' row loaded in CambiarEmpresa, and the origen parameter of ContarDestino.
    ''' </summary>
    Private Const CodigoOrigen As String = "RP_PGADMIN"
    ''' <summary>
    ''' Routine code that is never chosen by the user: Repintar forces it checked and read-only,
    ''' Marcadas leaves it out, and Correr runs it as one of the final steps.
    ''' </summary>
    Private Const Favoritos As String = "MAS_VENDIDOS"

    ''' <summary>
    ''' Destination connection, read once before any control that shows it. Its BaseDatos, Host and
    ''' Esquema feed the label, the company list and the default company.
    ''' </summary>
    Private ReadOnly _conexion As ServicioRp.DatosConexion

    ''' <summary>
    ''' Replaced as a whole on each company load. The grid binds to these objects, so changes to
    ''' Seleccionado, Estado or FilasOrigen on them show up after a repaint.
    ''' </summary>
    Private _rutinas As New List(Of RutinaKepler)()
    ''' <summary>
    ''' Codes already applied in the current company. CambiarEmpresa and ReleerAplicadas replace it,
    ''' and it drives the default checks, the state texts and the dependency checks.
    ''' </summary>
    Private _aplicadas As New HashSet(Of String)()
    ''' <summary>
    ''' Stays Nothing until a company has loaded, and is set back to Nothing at the start of each
    ''' load; Conectar, Importar and PintarBoton all refuse to act without it.
    ''' </summary>
    Private _api As PanelApi
    Private _empresaId As Integer
    ''' <summary>
    ''' Name sent with the connection; replaced by the saved name when the loaded connection has a
    ''' non-blank one.
    ''' </summary>
    Private _nombreConexion As String = "RP PGAdmin"
    ''' <summary>
    ''' Set only through Ocupado. While true, the form refuses to close and the import button stays
    ''' disabled.
    ''' </summary>
    Private _ocupado As Boolean
    ''' <summary>
    ''' Names of final steps that reported ERROR or threw. It is cleared at the start of each
    ''' import, filled by PasoFinal, and merged into the closing summary of Correr.
    ''' </summary>
    Private ReadOnly _pasosConError As New List(Of String)()

    Public Sub New()
        ' Two Shown handlers get attached, this one first; multicast handlers run in the order
        ' they were added, so this runs before the company load attached further down.
        AddHandler Shown, Sub() OjoContrasena.Aplicar(Me)

        Text = "Importar desde Kepler"
        StartPosition = FormStartPosition.CenterParent
        Width = 1320
        Height = 880
        MinimumSize = New Size(1000, 640)
        ' Must run before the label text and CargarEmpresas, both of which read _conexion.
        _conexion = ServicioRp.LeerConexion()

        Dim cx As New GroupBox() With {
            .Text = "Origen (Kepler) y destino", .Left = 20, .Top = 12,
            .Width = 1264, .Height = 138,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        Controls.Add(cx)

        UiHelpers.AgregarCampo(cx, "Servidor", 15, 28, txtServidor, 170, 24, 70)
        UiHelpers.AgregarCampo(cx, "Puerto", 275, 28, txtPuerto, 60, 24, 50)
        UiHelpers.AgregarCampo(cx, "Usuario", 405, 28, txtUsuario, 120, 24, 60)
        UiHelpers.AgregarCampo(cx, "Contrasena", 605, 28, txtPassword, 120, 24, 75)
        UiHelpers.AgregarCampo(cx, "Base de datos", 820, 28, txtBase, 150, 24, 90)

        btnConectar.SetBounds(1080, 24, 165, 27)
        btnConectar.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnConectar.Click, AddressOf Conectar
        cx.Controls.Add(btnConectar)

        UiHelpers.AgregarCampo(cx, "Empresa", 15, 64, cboEmpresa, 420, 24, 70)
        UiHelpers.AgregarCampo(cx, "Fotos (carpeta)", 530, 64, txtFotos, 380, 24, 100)
        Dim btnFolder As New Button() With {.Text = "...", .Left = 1020, .Top = 60, .Width = 34, .Height = 25}
        AddHandler btnFolder.Click, AddressOf ElegirCarpetaFotos
        cx.Controls.Add(btnFolder)
        ' Photo files are matched by name without extension to an article code, so 00213.png goes
        ' to the article whose code is 00213 (see CargarFotos).
        cx.Controls.Add(New Label() With {
            .Left = 1062, .Top = 64, .Width = 190, .Height = 20,
            .ForeColor = Color.DimGray, .Text = "Opcional: 00213.png = codigo"
        })

        lblConexion.SetBounds(15, 96, 1235, 36)
        lblConexion.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        lblConexion.ForeColor = Color.DimGray
        lblConexion.Text = "Base destino: " & _conexion.BaseDatos & " en " & _conexion.Host & "."
        cx.Controls.Add(lblConexion)

        btnImportar.Font = New Font(Font, FontStyle.Bold)
        btnImportar.SetBounds(20, 160, 300, 42)
        ' Starts disabled. PintarBoton enables it only when not busy, a company API is loaded and
        ' at least one routine is marked.
        btnImportar.Enabled = False
        AddHandler btnImportar.Click, AddressOf Importar
        Controls.Add(btnImportar)

        barra.SetBounds(334, 172, 950, 20)
        barra.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        ' Shown only while Ocupado(True) is in effect.
        barra.Visible = False
        Controls.Add(barra)

        lblEstado.SetBounds(20, 210, 1264, 22)
        lblEstado.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(lblEstado)

        ConstruirRejilla()

        txtReporte.SetBounds(634, 238, 650, 590)
        txtReporte.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtReporte.Multiline = True
        txtReporte.ReadOnly = True
        txtReporte.ScrollBars = ScrollBars.Both
        txtReporte.WordWrap = False
        txtReporte.BackColor = Color.White
        txtReporte.Font = New Font("Consolas", 9.5F)
        Controls.Add(txtReporte)

        ' Setting SelectedIndex from code does not raise SelectionChangeCommitted, so the initial
        ' company is loaded by the Shown handler below instead.
        CargarEmpresas()

        ' User changes reload the company; the same Async Sub also runs once when the form is
        ' first shown.
        AddHandler cboEmpresa.SelectionChangeCommitted, Async Sub(s, ev) Await CambiarEmpresa()
        AddHandler Shown, Async Sub(s, ev) Await CambiarEmpresa()

        ' A close attempt is cancelled while a load, connection test or import is in progress; the
        ' message asks the user to wait.
        AddHandler FormClosing, Sub(s, ev)
                                    If _ocupado Then
                                        ev.Cancel = True
                                        MessageBox.Show("Hay una importacion corriendo. Espera a que termine.",
                                                        Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    End If
                                End Sub
    End Sub

    ''' <summary>
    ''' Builds the routine grid with four columns bound by DataPropertyName to RutinaKepler
    ''' properties. AutoGenerateColumns is off so no other property becomes a column. Only the
    ''' checkbox column is editable.
    ''' </summary>
    Private Sub ConstruirRejilla()
        gridRutinas.SetBounds(20, 238, 600, 590)
        gridRutinas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
        gridRutinas.AllowUserToAddRows = False
        gridRutinas.AllowUserToDeleteRows = False
        gridRutinas.RowHeadersVisible = False
        gridRutinas.AutoGenerateColumns = False
        gridRutinas.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridRutinas.MultiSelect = False
        gridRutinas.BackgroundColor = Color.White

        gridRutinas.Columns.Add(New DataGridViewCheckBoxColumn() With {
            .Name = "sel", .DataPropertyName = "Seleccionado", .HeaderText = "", .Width = 30})

        gridRutinas.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "nombre", .DataPropertyName = "Nombre", .HeaderText = "Catalogo",
            .Width = 230, .ReadOnly = True})

        Dim colFilas As New DataGridViewTextBoxColumn() With {
            .Name = "filas", .DataPropertyName = "FilasOrigen", .HeaderText = "Filas en Kepler",
            .Width = 95, .ReadOnly = True}
        colFilas.DefaultCellStyle.Format = "N0"
        colFilas.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        gridRutinas.Columns.Add(colFilas)

        gridRutinas.Columns.Add(New DataGridViewTextBoxColumn() With {
            .Name = "estado", .DataPropertyName = "Estado", .HeaderText = "Estado",
            .ReadOnly = True, .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})

        ' Commits a checkbox edit as soon as it is clicked; without this, CellValueChanged would
        ' wait until the cell lost focus and the states would lag one click behind.
        AddHandler gridRutinas.CurrentCellDirtyStateChanged, Sub()
                                                                 If TypeOf gridRutinas.CurrentCell Is DataGridViewCheckBoxCell Then
                                                                     gridRutinas.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                                 End If
                                                             End Sub
        ' Only a change in the checkbox column repaints. Other rows' "Falta" texts depend on what
        ' is checked, so every state is recomputed, without rebinding.
        AddHandler gridRutinas.CellValueChanged, Sub(s, e)
                                                     If e.RowIndex >= 0 AndAlso gridRutinas.Columns(e.ColumnIndex).Name = "sel" Then
                                                         Repintar(False)
                                                     End If
                                                 End Sub
        AddHandler gridRutinas.CellFormatting, AddressOf ColorearEstado
        ' The tooltip for any cell in a row is that routine's Descripcion.
        AddHandler gridRutinas.CellToolTipTextNeeded, Sub(s, e)
                                                          If e.RowIndex >= 0 Then
                                                              Dim r = TryCast(gridRutinas.Rows(e.RowIndex).DataBoundItem, RutinaKepler)
                                                              If r IsNot Nothing Then e.ToolTipText = r.Descripcion
                                                          End If
                                                      End Sub
        Controls.Add(gridRutinas)
    End Sub

    ''' <summary>
    ''' Lists the destination's companies as Empresa items. When none come back, one item with an
    ''' empty schema stands in, and its ToString shows the name alone. The default is the last item
    ''' whose schema equals _conexion.Esquema ignoring case, or index 0 when none match.
    ''' </summary>
    Private Sub CargarEmpresas()
        Dim lista = Implementacion.EmpresasDeLaBase(_conexion, _conexion.BaseDatos)
        If lista.Count = 0 Then
            cboEmpresa.Items.Add(New Empresa() With {.Esquema = "", .Nombre = "(la empresa del servicio)"})
        Else
            For Each e In lista
                cboEmpresa.Items.Add(New Empresa() With {.Esquema = e.Item1, .Nombre = e.Item2})
            Next
        End If

        Dim pos As Integer = 0
        ' No Exit For, so when several schemas match, the last one wins.
        For i As Integer = 0 To cboEmpresa.Items.Count - 1
            If String.Equals(DirectCast(cboEmpresa.Items(i), Empresa).Esquema, _conexion.Esquema,
                             StringComparison.OrdinalIgnoreCase) Then
                pos = i
            End If
        Next
        cboEmpresa.SelectedIndex = pos
    End Sub

    Private Sub ElegirCarpetaFotos(sender As Object, e As EventArgs)
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Carpeta con las fotos (cada archivo se llama como el CODIGO del articulo)"
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtFotos.Text = dlg.SelectedPath
        End Using
    End Sub

    ''' <summary>
    ''' Appends a line to the report. Calls from a worker thread are posted to the UI thread with
    ''' BeginInvoke, so the line appears later and out of the caller's flow.
    ''' </summary>
    Private Sub Escribir(linea As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Escribir(linea)))
        Else
            txtReporte.AppendText(linea & Environment.NewLine)
        End If
    End Sub

    ''' <summary>
    ''' Same marshalling as Escribir. CargarFotos calls this from inside Task.Run. A null color
    ''' falls back to the normal text color.
    ''' </summary>
    Private Sub Estado(texto As String, Optional color As Color? = Nothing)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() Estado(texto, color)))
        Else
            lblEstado.Text = texto
            lblEstado.ForeColor = If(color, SystemColors.ControlText)
        End If
    End Sub

    ''' <summary>
    ''' Turns busy mode on or off in one place: it disables connection, company and grid input,
    ''' shows the bar in Marquee style and the wait cursor. PintarBoton then recomputes the import
    ''' button from the new _ocupado.
    ''' </summary>
    Private Sub Ocupado(si As Boolean, Optional texto As String = Nothing)
        _ocupado = si
        btnConectar.Enabled = Not si
        cboEmpresa.Enabled = Not si
        gridRutinas.Enabled = Not si
        barra.Visible = si
        If si Then barra.Style = ProgressBarStyle.Marquee
        UseWaitCursor = si
        If texto IsNot Nothing Then Estado(texto)
        PintarBoton()
    End Sub

    ''' <summary>
    ''' Routines the user marked. Favoritos is always checked but is excluded, so counts, the
    ''' summary and the run loop cover only the user's choices.
    ''' </summary>
    Private Function Marcadas() As List(Of RutinaKepler)
        Return _rutinas.Where(Function(r) r.Seleccionado AndAlso r.Codigo <> Favoritos).ToList()
    End Function

    Private Sub PintarBoton()
        Dim n = Marcadas().Count
        btnImportar.Text = If(n = 0, "Marca lo que se va a importar", "Importar " & n & " catalogo(s) marcados")
        btnImportar.Enabled = Not _ocupado AndAlso _api IsNot Nothing AndAlso n > 0
    End Sub

    ''' <summary>
    ''' Falls back to the code itself when no loaded routine has it.
    ''' </summary>
    Private Function NombreDe(codigo As String) As String
        Dim r = _rutinas.FirstOrDefault(Function(x) x.Codigo = codigo)
        Return If(r IsNot Nothing, r.Nombre, codigo)
    End Function

    ''' <summary>
    ''' A dependency is missing when it is neither applied in this company nor checked now. A null
    ''' Dependencias counts as none. Example: depends on A and B, A applied, B unchecked → returns
    ''' just B.
    ''' </summary>
    Private Function FaltantesDe(r As RutinaKepler) As List(Of String)
        Return (If(r.Dependencias, Array.Empty(Of String)())) _
            .Where(Function(d) Not _aplicadas.Contains(d) AndAlso
                               Not _rutinas.Any(Function(x) x.Codigo = d AndAlso x.Seleccionado)).ToList()
    End Function

    ''' <summary>
    ''' State text with a fixed priority: Favoritos first, then already applied (even if
    ''' dependencies are missing), then missing dependencies, then checked or pending.
    ''' ColorearEstado keys on the first words of these texts.
    ''' </summary>
    Private Function EstadoDe(r As RutinaKepler) As String
        If r.Codigo = Favoritos Then Return "Corre siempre, al final"
        If _aplicadas.Contains(r.Codigo) Then Return If(r.Seleccionado, "Ya importado: se vuelve a correr", "Ya importado")
        Dim f = FaltantesDe(r)
        If f.Count > 0 Then Return "Falta: " & String.Join(", ", f.Select(AddressOf NombreDe))
        Return If(r.Seleccionado, "Se importa", "Pendiente")
    End Function

    ''' <summary>
    ''' Recomputes every state and forces Favoritos on. With rehacer, the grid is rebound, which is
    ''' needed after _rutinas is replaced. Rebinding creates new rows, so the Favoritos checkbox
    ''' must be made read-only again. Without rehacer, an Invalidate repaints the existing rows.
    ''' </summary>
    Private Sub Repintar(rehacer As Boolean)
        For Each r In _rutinas
            If r.Codigo = Favoritos Then r.Seleccionado = True
            r.Estado = EstadoDe(r)
        Next
        If rehacer Then
            gridRutinas.DataSource = Nothing
            gridRutinas.DataSource = _rutinas
            For Each fila As DataGridViewRow In gridRutinas.Rows
                If DirectCast(fila.DataBoundItem, RutinaKepler).Codigo = Favoritos Then
                    fila.Cells("sel").ReadOnly = True
                End If
            Next
        Else
            gridRutinas.Invalidate()
        End If
        PintarBoton()
    End Sub

    ''' <summary>
    ''' Colors every cell of a row by the prefix of its state text: "Falta" red; "Ya importado" and
    ''' "Corre siempre" gray; anything else normal. Renaming those texts in EstadoDe means updating
    ''' the prefixes here too.
    ''' </summary>
    Private Sub ColorearEstado(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 Then Return
        Dim est = If(TryCast(gridRutinas.Rows(e.RowIndex).DataBoundItem, RutinaKepler)?.Estado, "")
        e.CellStyle.ForeColor =
            If(est.StartsWith("Falta"), Color.Firebrick,
               If(est.StartsWith("Ya importado") OrElse est.StartsWith("Corre siempre"), Color.Gray, SystemColors.ControlText))
    End Sub

    Private Sub PintarConexion(exitosa As Boolean, mensaje As String)
        lblConexion.ForeColor = If(exitosa, Color.DarkGreen, Color.Firebrick)
        lblConexion.Text = mensaje
    End Sub

    ''' <summary>
    ''' Builds the connection from the text boxes, trimmed. The port becomes Nothing when the text
    ''' is not an integer. The password comes from ClaveGuardada.Valor rather than straight from the
    ''' box.
    ''' </summary>
    Private Function ArmarConexion() As ConexionKepler
        Dim puerto As Integer
        Return New ConexionKepler() With {
            .Codigo = CodigoOrigen,
            .Nombre = _nombreConexion,
            .Tipo = "POSTGRES",
            .Server = txtServidor.Text.Trim(),
            .Puerto = If(Integer.TryParse(txtPuerto.Text.Trim(), puerto), puerto, CType(Nothing, Integer?)),
            .Usuario = txtUsuario.Text.Trim(),
            .Password = ClaveGuardada.Valor(txtPassword),
            .BaseDatos = txtBase.Text.Trim()
        }
    End Function

    ''' <summary>
    ''' Builds the confirmation text: each marked routine with its source row count and a re-run
    ''' note, the final steps that always follow, and warnings. The missing-dependency warnings use
    ''' the same FaltantesDe rule that later makes Correr skip those routines.
    ''' </summary>
    Private Function Resumen(emp As Empresa, cx As ConexionKepler, marcadas As List(Of RutinaKepler)) As String
        Dim s As New StringBuilder()
        s.AppendLine($"Se van a importar {marcadas.Count} catalogo(s) de Kepler ({cx.BaseDatos} en {cx.Server})")
        s.AppendLine($"a {emp.Nombre}, base {_conexion.BaseDatos}:")
        s.AppendLine()
        For Each r In marcadas
            s.AppendLine("   " & r.Nombre &
                         If(r.FilasOrigen IsNot Nothing, $"  ({r.FilasOrigen.Value:N0} filas)", "") &
                         If(_aplicadas.Contains(r.Codigo), "  -- ya importado, se vuelve a correr", ""))
        Next
        s.AppendLine()
        s.AppendLine("Al terminar corren solos: cajas en su almacen, saldo inicial de inventario, favoritos (lo mas vendido),")
        s.AppendLine("impuestos por familia, nombres cortos, puntos de reorden (desde la venta, reescribe los de Kepler)" &
                     If(txtFotos.Text.Trim() = "", ". Sin carpeta de fotos: no se carga ninguna.", ", y las fotos de " & txtFotos.Text.Trim() & "."))

        Dim avisos As New List(Of String)()
        For Each r In marcadas
            Dim f = FaltantesDe(r)
            If f.Count > 0 Then
                avisos.Add(r.Nombre & " no va a correr: le falta " &
                           String.Join(", ", f.Select(AddressOf NombreDe)) & ", que ni esta importado ni va marcado.")
            End If
        Next
        ' The inventory history routine warns when EXISTENCIAS is also marked or is already
        ' applied.
        If marcadas.Any(Function(r) r.Codigo = "HISTORIA_INVENTARIO") AndAlso
           (marcadas.Any(Function(r) r.Codigo = "EXISTENCIAS") OrElse _aplicadas.Contains("EXISTENCIAS")) Then
            avisos.Add("Va a rejugar el inventario completo y EXISTENCIAS " &
                       If(_aplicadas.Contains("EXISTENCIAS"), "ya esta importado", "tambien va marcado") &
                       ": la rejugada calcula la existencia desde cero y pide NO importar EXISTENCIAS antes.")
        End If
        If avisos.Count > 0 Then
            s.AppendLine()
            s.AppendLine("OJO:")
            For Each a In avisos
                s.AppendLine("   - " & a)
            Next
        End If
        s.AppendLine()
        s.Append("¿Importar?")
        Return s.ToString()
    End Function

    ''' <summary>
    ''' Runs one routine on the server. Any exception becomes a failed result carrying the innermost
    ''' message, so the caller's loop keeps going. It is Shared and takes its inputs, so it touches
    ''' no form state on the worker thread.
    ''' </summary>
    Private Shared Function Ejecutar(api As PanelApi, codigo As String, empresaId As Integer) As ResultadoImportacion
        Try
            Return api.Postear(Of ResultadoImportacion)("/api/importaciones/pgadmin/ejecutar-rutina", New With {.Codigo = codigo, .EmpresaId = empresaId})
        Catch ex As Exception
            Return New ResultadoImportacion() With {.Exitoso = False, .Mensaje = ex.GetBaseException().Message}
        End Try
    End Function

    ''' <summary>
    ''' Asks the server for the destination count of one routine and reads the "id" property of the
    ''' reply. Any failure returns Nothing, and Correr then leaves the before/after figures out of
    ''' the report line.
    ''' </summary>
    Private Shared Function ContarDestino(api As PanelApi, codigo As String, empresaId As Integer) As Integer?
        Try
            Dim j = api.Obtener(Of System.Text.Json.JsonElement)(
                $"/api/importaciones/contar-filas-destino?origen={CodigoOrigen}&codigo={Uri.EscapeDataString(codigo)}&empresaId={empresaId}")
            Return TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "id"))
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The "OK"/"ERROR" prefix is what PasoFinal inspects to flag a failed step.
    ''' </summary>
    Private Shared Function Veredicto(r As ResultadoImportacion) As String
        Return If(r.Exitoso, "OK", "ERROR") & " - " & TELTAREL.Panel.PanelJson.JsonPanel.EnUnRenglon(r.Mensaje)
    End Function

    Private Shared Function Dur(sw As Stopwatch) As String
        Return "  [" & Implementacion.Tiempo(sw.Elapsed) & "]"
    End Function

    ''' <summary>
    ''' Runs on a worker thread inside PasoFinal. It maps article codes to ids for the company, lets
    ''' ResolverCarpetaFotos pick the folder, and uploads each matching image after reducing it. The
    ''' result begins with OK, SIN FOTOS or ERROR; only ERROR marks the step as failed in PasoFinal.
    ''' </summary>
    Private Function CargarFotos(api As PanelApi, carpeta As String, empresaId As Integer) As String
        If Not IO.Directory.Exists(carpeta) Then Return "ERROR - no existe la carpeta " & carpeta

        Dim arts = TELTAREL.Panel.PanelJson.JsonPanel.IdsPorCodigo(api.Obtener(Of System.Text.Json.JsonElement)("/api/articulos/codigos"), empresaId)
        Dim hallada = ResolverCarpetaFotos(carpeta, arts)
        Dim aviso As String = ""
        If hallada.Item1 <> carpeta Then
            aviso = " (se uso la subcarpeta " & IO.Path.GetFileName(hallada.Item1) & ": ahi si empatan los codigos)"
            carpeta = hallada.Item1
        End If

        Dim exts = New String() {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".webp"}
        ' Extensions are compared in lower case, so PHOTO.JPG qualifies. Files are processed in
        ' path order. Subfolders are not searched here.
        Dim archivos = IO.Directory.GetFiles(carpeta).Where(Function(a) exts.Contains(IO.Path.GetExtension(a).ToLowerInvariant())).OrderBy(Function(a) a).ToList()
        Dim hechas As Integer = 0
        Dim errores As Integer = 0
        Dim antes As Long = 0
        Dim despues As Long = 0
        Dim sinArticulo As New List(Of String)()
        Dim primerError As String = ""

        For i As Integer = 0 To archivos.Count - 1
            ' Progress goes out on files 0, 25, 50, … to keep the posted updates few.
            If i Mod 25 = 0 Then Estado("Fotos: " & i.ToString("N0") & " de " & archivos.Count.ToString("N0") & "...")
            Dim aid As Integer
            ' The key is the file name without extension, trimmed. Example: "00213 .png" →
            ' "00213". Files with no matching code are listed rather than uploaded.
            If Not arts.TryGetValue(IO.Path.GetFileNameWithoutExtension(archivos(i)).Trim(), aid) Then
                sinArticulo.Add(IO.Path.GetFileName(archivos(i)))
                Continue For
            End If
            Try
                Dim bytes = IO.File.ReadAllBytes(archivos(i))
                Dim foto = ReduccionFoto.ReducirParaGuardar(bytes)
                api.Postear(Of Object)("/api/cache-imagenes/guardar", New With {.Tabla = "cat_articulos", .Id = aid, .Contenido = foto})
                hechas += 1
                ' Only successful uploads add to the byte totals, so the MB figures compare
                ' originals with reduced copies of the same files.
                antes += bytes.Length
                despues += foto.Length
            Catch ex As Exception
                errores += 1
                ' Every failure is counted, but only the first one's file name and message are
                ' kept for the report.
                If primerError = "" Then primerError = IO.Path.GetFileName(archivos(i)) & ": " & ex.GetBaseException().Message
            End Try
        Next

        If hechas = 0 Then
            Return "SIN FOTOS - no se cargo ninguna de " & archivos.Count.ToString("N0") & " archivos en " & carpeta & ". " &
                   If(archivos.Count = 0, "La carpeta no tiene imagenes.",
                      "Ningun archivo se llama como un codigo de articulo (ej.: " & String.Join(", ", sinArticulo.Take(4)) & "). " &
                      "Revisa que sea la carpeta de FOTOS DE PRODUCTO y no otra.")
        End If
        ' The MB figures are rounded to whole numbers by "N0": 3,145,728 bytes / 1,048,576 = 3. Up
        ' to 8 unmatched names are shown.
        Return "OK - " & hechas.ToString("N0") & " de " & archivos.Count.ToString("N0") & " fotos puestas" & aviso &
               " (" & (antes / (1024.0 * 1024.0)).ToString("N0") & " MB reducidos a " & (despues / (1024.0 * 1024.0)).ToString("N0") & " MB)" &
               If(sinArticulo.Count > 0, ", " & sinArticulo.Count & " sin articulo con ese codigo: " & String.Join(", ", sinArticulo.Take(8)), "") &
               If(errores > 0, ", " & errores & " con error (primero: " & primerError & ")", "")
    End Function

    ''' <summary>
    ''' If the chosen folder itself holds any image whose name matches a code, it is used as is.
    ''' Otherwise the direct subfolder with the most matches wins; ties keep the first one, since
    ''' the comparison is strict. When nothing matches, the original folder comes back with 0.
    ''' Folders that cannot be read count as 0.
    ''' </summary>
    Private Shared Function ResolverCarpetaFotos(carpeta As String, arts As Dictionary(Of String, Integer)) As (String, Integer)
        Dim cuantos = Function(d As String) As Integer
                          Try
                              Dim exts = New String() {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".webp"}
                              Return IO.Directory.GetFiles(d).Where(Function(a) exts.Contains(IO.Path.GetExtension(a).ToLowerInvariant())).Count(Function(a) arts.ContainsKey(IO.Path.GetFileNameWithoutExtension(a).Trim()))
                          Catch
                              Return 0
                          End Try
                      End Function
        Dim total = cuantos(carpeta)
        If total > 0 Then Return (carpeta, total)
        Dim mejor = carpeta, mejorN = 0
        Try
            For Each subcarpeta In IO.Directory.GetDirectories(carpeta)
                Dim n = cuantos(subcarpeta)
                If n > mejorN Then mejorN = n : mejor = subcarpeta
            Next
        Catch
        End Try
        Return (mejor, mejorN)
    End Function

    ''' <summary>
    ''' A resizable dialog for long text. The Yes button reads "Si, importar" when conNo is set,
    ''' otherwise "Aceptar". Escape maps to No with conNo, and to the Yes button without it. The
    ''' buttons are placed from the footer's width on each Resize so they stay right-aligned.
    ''' </summary>
    Private Function DialogoLargo(texto As String, titulo As String, conNo As Boolean) As DialogResult
        Using dlg As New Form()
            dlg.Text = titulo
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.Width = 820
            dlg.Height = 600
            dlg.MinimumSize = New Size(500, 300)
            Dim t As New TextBox() With {
                .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical,
                .Text = texto, .Dock = DockStyle.Fill, .BackColor = SystemColors.Window
            }
            Dim pie As New System.Windows.Forms.Panel() With {.Dock = DockStyle.Bottom, .Height = 56}
            Dim bien = New Button() With {.Text = If(conNo, "Si, importar", "Aceptar"),
                                          .Width = 140, .Height = 36, .Top = 10,
                                          .DialogResult = DialogResult.Yes,
                                          .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
            Dim nop = New Button() With {.Text = "No", .Width = 100, .Height = 36, .Top = 10,
                                         .DialogResult = DialogResult.No,
                                         .Anchor = AnchorStyles.Top Or AnchorStyles.Right, .Visible = conNo}
            AddHandler pie.Resize, Sub()
                                       nop.Left = pie.Width - 116
                                       bien.Left = pie.Width - If(conNo, 266, 156)
                                   End Sub
            pie.Controls.AddRange({bien, nop})
            dlg.Controls.Add(t)
            dlg.Controls.Add(pie)
            dlg.AcceptButton = bien
            dlg.CancelButton = If(conNo, DirectCast(nop, IButtonControl), bien)
            Return dlg.ShowDialog(Me)
        End Using
    End Function

    ''' <summary>
    ''' Combo item for one company. ToString adds the schema in parentheses unless the schema is
    ''' empty.
    ''' </summary>
    Private Class Empresa
        Public Property Esquema As String
        Public Property Nombre As String
        Public Overrides Function ToString() As String
            Return If(Esquema <> "", Nombre & "   (" & Esquema & ")", Nombre)
        End Function
    End Class

    ''' <summary>
    ''' Carries everything read on the worker thread back to the UI thread. Fields and controls are
    ''' then set only after the await.
    ''' </summary>
    Private Class Lectura
        Public EmpresaId As Integer
        Public Api As PanelApi
        Public Conexion As ConexionKepler
        Public Rutinas As List(Of RutinaKepler)
        Public Aplicadas As List(Of String)
    End Class

    ' --- Cambio de empresa: leer su conexion y sus rutinas ---

    Private Async Function CambiarEmpresa() As Task
        ' Loads one company. _api is cleared first, so the buttons stay disabled if the load
        ' fails. Company id, API client, saved connection, routines and applied codes are read in
        ' one Task.Run. On success every routine not yet applied starts checked and the connection
        ' fields are filled. When a server is saved, source counts are requested.
        Dim emp = TryCast(cboEmpresa.SelectedItem, Empresa)
        If emp Is Nothing Then Return
        _api = Nothing
        Ocupado(True, $"Leyendo {emp.Nombre}...")
        Try
            Dim l = Await Task.Run(Function()
                                       Dim empresaId = Implementacion.EmpresaIdDelEsquema(_conexion, _conexion.BaseDatos, emp.Esquema)
                                       ' An id of 0 is treated as "company not found" and aborts
                                       ' the load, reaching the Catch below.
                                       If empresaId = 0 Then Throw New InvalidOperationException("La empresa elegida no tiene renglon en tes_empresas.")
                                       Dim api As New PanelApi(ServicioRp.PuertoHttp(), emp.Esquema, empresaId)
                                       Return New Lectura() With {
                                           .EmpresaId = empresaId,
                                           .Api = api,
                                           .Conexion = api.Obtener(Of ConexionKepler)($"/api/importaciones/pgadmin/conexion/{CodigoOrigen}"),
                                           .Rutinas = api.Obtener(Of List(Of RutinaKepler))("/api/importaciones/pgadmin/rutinas"),
                                           .Aplicadas = api.Obtener(Of List(Of String))($"/api/importaciones/pgadmin/rutinas-aplicadas/{empresaId}")
                                       }
                                   End Function)

            _empresaId = l.EmpresaId
            _api = l.Api
            _aplicadas = New HashSet(Of String)(l.Aplicadas)
            _rutinas = l.Rutinas
            For Each r In _rutinas
                r.Seleccionado = Not _aplicadas.Contains(r.Codigo)
            Next

            Dim cx = l.Conexion
            txtServidor.Text = If(cx?.Server, "")
            ' Falls back to 5432 when the saved connection has no port.
            txtPuerto.Text = If(cx?.Puerto IsNot Nothing, cx.Puerto.Value.ToString(), "5432")
            txtUsuario.Text = If(cx?.Usuario, "")
            ClaveGuardada.Mostrar(txtPassword, If(cx?.Password, ""))
            txtBase.Text = If(cx?.BaseDatos, "")
            If cx IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cx.Nombre) Then _nombreConexion = cx.Nombre

            Repintar(True)
            Estado($"{_aplicadas.Count} catalogo(s) ya importados en {emp.Nombre}; {Marcadas().Count} marcados para importar.")
            ' Three cases: no saved connection row, a row with no server yet, or a usable one,
            ' which also triggers the source row counts.
            If cx Is Nothing Then
                PintarConexion(False, "Esta empresa no tiene el renglon de la conexion RP_PGADMIN (sis_conexiones_importacion): lo siembra el arranque del servidor. Reinicia el servicio y vuelve a abrir.")
            ElseIf String.IsNullOrWhiteSpace(cx.Server) Then
                PintarConexion(False, "Captura la conexion a la base de Kepler y aprieta Conectar.")
            Else
                PintarConexion(True, $"Conexion guardada: {cx.BaseDatos} en {cx.Server}:{cx.Puerto}. Destino: {emp.Nombre}, base {_conexion.BaseDatos}.")
                ' Awaited inside the Try, so a counting failure shows in the status line and
                ' Finally still ends busy mode.
                Await ContarOrigen()
            End If
        Catch ex As Exception
            Estado(ex.GetBaseException().Message, Color.Firebrick)
        Finally
            Ocupado(False)
        End Try
    End Function

    ' --- Conectar a Kepler ---

    Private Async Sub Conectar(sender As Object, e As EventArgs)
        ' Tests the typed connection through the server and saves it only if the test succeeds.
        ' The API reference is copied first so the worker uses the client that was current when
        ' the click happened.
        If _api Is Nothing Then Return
        Dim cx = ArmarConexion()
        If cx.Server = "" OrElse cx.BaseDatos = "" Then
            PintarConexion(False, "Captura al menos el servidor y la base de datos de Kepler.")
            Return
        End If
        Dim api = _api
        Ocupado(True, $"Conectando con {cx.BaseDatos} en {cx.Server}...")
        Try
            Dim r = Await Task.Run(Function() api.Postear(Of ResultadoConexion)("/api/importaciones/pgadmin/probar-conexion", cx))
            PintarConexion(r.Exitoso, r.Mensaje)
            If r.Exitoso Then
                Await Task.Run(Sub() api.Postear(Of Object)("/api/importaciones/pgadmin/conexion/guardar", cx))
                ' Appended after PintarConexion has set the server's message, so both show.
                lblConexion.Text &= "  Guardada."
                Await ContarOrigen()
            Else
                Estado("No se guardo: una conexion que no contesta no se guarda encima de la que habia.", Color.Firebrick)
            End If
        Catch ex As Exception
            PintarConexion(False, ex.GetBaseException().Message)
        Finally
            Ocupado(False)
        End Try
    End Sub

    ''' <summary>Cuenta en Kepler cuantas filas trae cada catalogo, para
    ''' que se sepa que pesa antes de importar.</summary>
    Private Async Function ContarOrigen() As Task
        ' Sends the whole routine list to the server and copies back each returned FilasOrigen by
        ' code. Routines missing from the reply keep their previous count. ToDictionary throws on
        ' a repeated code. Exceptions are not caught here; both callers handle them.
        Estado("Contando las filas de cada catalogo en Kepler...")
        Dim api = _api
        Dim rutinas = _rutinas
        Dim cuentas = Await Task.Run(Function() api.Postear(Of List(Of RutinaKepler))("/api/importaciones/pgadmin/actualizar-conteos", rutinas))
        Dim por = cuentas.ToDictionary(Function(x) x.Codigo, Function(x) x.FilasOrigen)
        For Each r In _rutinas
            Dim f As Integer?
            f = Nothing
            If por.TryGetValue(r.Codigo, f) Then r.FilasOrigen = f
        Next
        Repintar(False)
        ' n counts routines with any count at all. Zero is read as the source not answering, not
        ' as empty catalogs.
        Dim n = _rutinas.Where(Function(r) r.FilasOrigen IsNot Nothing).Count()
        If n = 0 Then
            Estado("Kepler no contesto al contar: revisa la conexion y aprieta Conectar.", Color.Firebrick)
        Else
            Estado($"{_aplicadas.Count} catalogo(s) ya importados en esta empresa, {Marcadas().Count} marcados. " &
                   $"Conteos de Kepler listos ({n} de {_rutinas.Count} catalogos tienen consulta de origen).")
        End If
    End Function

    ' --- Correr los marcados ---

    Private Async Sub Importar(sender As Object, e As EventArgs)
        ' Confirms, saves the connection as typed so the server runs with it, then runs Correr. An
        ' exception anywhere in the run stops it and is written to the report. ReleerAplicadas
        ' runs after busy mode ends, even after an error, and resets the checks from the server.
        Dim emp = TryCast(cboEmpresa.SelectedItem, Empresa)
        Dim marcadas = Me.Marcadas()
        If emp Is Nothing OrElse _api Is Nothing OrElse marcadas.Count = 0 Then Return

        Dim cx = ArmarConexion()
        If cx.Server = "" OrElse cx.BaseDatos = "" Then
            PintarConexion(False, "Captura la conexion a la base de Kepler.")
            Return
        End If

        If DialogoLargo(Resumen(emp, cx, marcadas), "Importar desde Kepler", conNo:=True) <> DialogResult.Yes Then Return

        Ocupado(True)
        txtReporte.Clear()
        _pasosConError.Clear()

        Try
            Dim api = _api
            ' Saved without testing, unlike Conectar, so the run uses exactly the fields shown.
            Await Task.Run(Sub() api.Postear(Of Object)("/api/importaciones/pgadmin/conexion/guardar", cx))
            Await Correr(emp, cx, marcadas)
        Catch ex As Exception
            Escribir("")
            Escribir("SE DETUVO: " & ex.GetBaseException().Message)
            Estado("Se detuvo con error. El reporte dice en que paso.", Color.Firebrick)
        Finally
            Ocupado(False)
        End Try

        Await ReleerAplicadas()
    End Sub

    ''' <summary>
    ''' Runs the marked routines in grid order, each timed with a destination count before and
    ''' after, then the final steps in a fixed order. errores gathers the codes of failed and
    ''' skipped routines. A failed routine does not stop the loop. The closing lines merge routine
    ''' names with failed final steps.
    ''' </summary>
    Private Async Function Correr(emp As Empresa, cx As ConexionKepler, marcadas As List(Of RutinaKepler)) As Task
        Dim api = _api
        Dim empresaId = _empresaId
        Dim relojTotal = Stopwatch.StartNew()
        Dim hoy As New Stopwatch()

        Escribir($"Importacion de Kepler ({cx.BaseDatos} en {cx.Server}) a {emp} -- base {_conexion.BaseDatos}, empresa id {empresaId}")
        Escribir($"Iniciada {Date.Now:dd/MM/yyyy HH:mm}")
        Escribir("")

        Dim errores As New HashSet(Of String)()
        ' Continuous style for the routine loop, one step per marked routine including skipped
        ' ones; Marquee again for the final steps.
        barra.Style = ProgressBarStyle.Continuous
        barra.Maximum = marcadas.Count
        barra.Value = 0

        For i As Integer = 0 To marcadas.Count - 1
            Dim r = marcadas(i)
            hoy.Restart()

            ' Dependencies are checked against codes neither imported nor marked, as the summary
            ' warned, and against codes that failed earlier in this same loop, so a dependency
            ' listed after its dependent in the marked list cannot block it. A skipped routine is
            ' added to the failures too, so everything that depends on it is skipped in turn.
            Dim faltan = (If(r.Dependencias, Array.Empty(Of String)())).
                Where(Function(d) errores.Contains(d)).ToList()
            ' Re-evaluated at run time with the same rule as the summary, so a routine whose
            ' dependency is neither applied nor marked is skipped here as warned.
            Dim sinOrigen = FaltantesDe(r)
            If faltan.Count > 0 OrElse sinOrigen.Count > 0 Then
                errores.Add(r.Codigo)
                Escribir(If(faltan.Count > 0,
                            $"{r.Nombre}: NO SE APLICO -- depende de {String.Join(", ", faltan.Select(AddressOf NombreDe))}, que fallo.",
                            $"{r.Nombre}: NO SE APLICO -- le falta {String.Join(", ", sinOrigen.Select(AddressOf NombreDe))}, que ni esta importado ni va marcado."))
                barra.Value += 1
                Continue For
            End If

            Estado($"[{i + 1}/{marcadas.Count}] Importando {r.Nombre}...")
            Dim codigo = r.Codigo
            ' Count, run and count again happen one after another, each off the UI thread; either
            ' count may be Nothing.
            Dim antes = Await Task.Run(Function() ContarDestino(api, codigo, empresaId))
            Dim res = Await Task.Run(Function() Ejecutar(api, codigo, empresaId))
            Dim despues = Await Task.Run(Function() ContarDestino(api, codigo, empresaId))

            If Not res.Exitoso Then errores.Add(r.Codigo)
            ' The before/after figures appear only when both counts came back.
            Dim cifra = If(antes IsNot Nothing AndAlso despues IsNot Nothing,
                           $" (antes {antes.Value:N0} -> despues {despues.Value:N0})", "")
            Escribir($"{r.Nombre}: {If(res.Exitoso, "OK", "ERROR")} - {TELTAREL.Panel.PanelJson.JsonPanel.EnUnRenglon(res.Mensaje)}{cifra}{Dur(hoy)}")
            barra.Value += 1
        Next
        barra.Style = ProgressBarStyle.Marquee

        Escribir("")
        ' Each final step is awaited in turn. PasoFinal catches failures, so one failing step does
        ' not stop the ones after it.
        Await PasoFinal("Cajas en su almacen", Function() Veredicto(api.Postear(Of ResultadoImportacion)($"/api/importaciones/cajas/ligar-almacen?empresaId={empresaId}", Nothing)))
        Await PasoFinal("Saldo inicial de inventario", Function()
                                                           Dim j = api.Postear(Of System.Text.Json.JsonElement)("/api/inventario/saldo-inicial/sembrar", Nothing)
                                                           Return $"OK - {TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "id"))} movimientos sembrados"
                                                       End Function)
        ' Favoritos runs here through the same Ejecutar as the marked routines, with a Veredicto
        ' prefix for PasoFinal.
        Await PasoFinal("Favoritos (lo mas vendido en Kepler)", Function() Veredicto(Ejecutar(api, Favoritos, empresaId)))
        Await PasoFinal("Impuestos segun familia", Function()
                                                       Dim j = api.Postear(Of System.Text.Json.JsonElement)("/api/articulos/aplicar-impuestos-por-familia", New With {.SoloSinImpuesto = True})
                                                       Return $"OK - {TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "iva"))} IVA, {TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "ieps"))} IEPS, {TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "reactivados"))} reactivados, {TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "desactivados"))} siguen apagados"
                                                   End Function)
        Await PasoFinal("Nombres cortos", Function()
                                              Dim j = api.Postear(Of System.Text.Json.JsonElement)("/api/articulos/nombres-cortos/generar", New With {.SoloVacios = True})
                                              Return $"OK - {TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "escritos"))} generados, {TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "sinCambio"))} sin cambio, {TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "duplicados"))} repetidos"
                                          End Function)
        Await PasoFinal("Puntos de reorden (venta)", Function()
                                                         Dim j = api.Postear(Of System.Text.Json.JsonElement)("/api/inventario/puntos-reorden/recalcular", Nothing)
                                                         Return $"OK - {TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "conReorden"))} con reorden, {TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "sinExistencia"))} sin existencia, {TELTAREL.Panel.PanelJson.JsonPanel.Entero(TELTAREL.Panel.PanelJson.JsonPanel.Prop(j, "bajoReorden"))} bajo reorden"
                                                     End Function)
        ' The folder is read on the UI thread before the worker lambda captures it.
        Dim carpeta = txtFotos.Text.Trim()
        If carpeta <> "" Then
            Await PasoFinal("Fotos", Function() CargarFotos(api, carpeta, empresaId))
        Else
            Escribir("Fotos: no se indico carpeta; no se cargo ninguna.")
        End If

        Escribir("")
        Escribir($"TIEMPO TOTAL: {Implementacion.Tiempo(relojTotal.Elapsed)}")
        ' Routine failures are listed by display name, followed by the names of failed final
        ' steps.
        Dim con = errores.Select(AddressOf NombreDe).Concat(_pasosConError).ToList()
        Escribir(If(con.Count = 0, "Sin errores.", "CON ERRORES en: " & String.Join(", ", con)))
        Estado(If(con.Count = 0, "Importacion completa.", "Importacion completa, con errores: revisa el reporte."),
               If(con.Count = 0, Color.DarkGreen, Color.Firebrick))
    End Function

    ''' <summary>
    ''' Runs one final step off the UI thread and writes its result with the elapsed time. The step
    ''' counts as failed when it throws or its text starts with ERROR, in any case. Other texts,
    ''' such as SIN FOTOS, count as success.
    ''' </summary>
    Private Async Function PasoFinal(nombre As String, trabajo As Func(Of String)) As Task
        Estado(nombre & "...")
        Dim reloj = Stopwatch.StartNew()
        Try
            Dim v = Await Task.Run(trabajo)
            Escribir(nombre & ": " & v & Dur(reloj))
            If v.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase) Then _pasosConError.Add(nombre)
        Catch ex As Exception
            Escribir(nombre & ": ERROR - " & ex.GetBaseException().Message & Dur(reloj))
            _pasosConError.Add(nombre)
        End Try
    End Function

    ''' <summary>
    ''' Re-reads the applied codes after an import. Every check is reset to "not applied yet",
    ''' replacing whatever the user had marked, and the grid is rebound. Any failure, including a
    ''' missing API, is silently ignored.
    ''' </summary>
    Private Async Function ReleerAplicadas() As Task
        Try
            If _api Is Nothing Then Return
            Dim api = _api
            Dim empresaId = _empresaId
            Dim aplicadas = Await Task.Run(Function() api.Obtener(Of List(Of String))($"/api/importaciones/pgadmin/rutinas-aplicadas/{empresaId}"))
            _aplicadas = New HashSet(Of String)(aplicadas)
            For Each r In _rutinas
                r.Seleccionado = Not _aplicadas.Contains(r.Codigo)
            Next
            Repintar(True)
        Catch
        End Try
    End Function

End Class
