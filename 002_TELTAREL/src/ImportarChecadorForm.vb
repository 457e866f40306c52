''' <summary>
''' Lets a user point the app at an external MySQL "checador" database, analyse how its tables map
''' onto TELTAREL, simulate the copy and then run the real import, all through ClienteApi calls. The
''' form enforces an order: Analizar first saves the typed connection and stores the returned
''' analysis in the analisis field. A successful analysis with PuedeImportar set enables simulation,
''' a successful simulation enables the real import, and a successful real import disables both
''' again. One grid is reused for two views. Pintar fills it from analisis through the filter combo,
''' with each row tagged for MostrarDetalle, while MostrarResultadoCopia fills it from an import or
''' simulation result without tags.
''' </summary>
Public Class ImportarChecadorForm
    Inherits Form

    Private ReadOnly txtServidor As New TextBox()
    ''' <summary>
    ''' The maximum of 65535 is the highest TCP port, and the default of 3306 is MySQL's standard
    ''' port.
    ''' </summary>
    Private ReadOnly numPuerto As New NumericUpDown() With {.Maximum = 65535, .Value = 3306}
    Private ReadOnly txtUsuario As New TextBox()
    Private ReadOnly txtPassword As New TextBox() With {.UseSystemPasswordChar = True}
    Private ReadOnly txtBase As New TextBox()
    Private ReadOnly btnProbar As New Button() With {.Text = "Probar conexion"}
    Private ReadOnly btnGuardar As New Button() With {.Text = "Guardar conexion"}
    Private ReadOnly btnAnalizar As New Button() With {.Text = "1. Analizar"}
    Private ReadOnly btnSimular As New Button() With {.Text = "2. Simular importacion"}
    Private ReadOnly btnImportar As New Button() With {.Text = "3. Importar de verdad..."}
    Private ReadOnly lblEstadoConexion As New Label()
    Private ReadOnly lblResumen As New Label()
    Private ReadOnly lblConteo As New Label()
    Private ReadOnly cboFiltro As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' Despite its name this is a read-only multiline TextBox, so long details can be scrolled and
    ''' selected.
    ''' </summary>
    Private ReadOnly lblDetalle As New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    ''' <summary>
    ''' Holds the last analysis returned by the server and is read by Filtradas and Pintar. A failed
    ''' call leaves the previous value in place, while a returned analysis that is unsuccessful
    ''' replaces it.
    ''' </summary>
    Private analisis As AnalisisChecadorDTO

    Public Sub New()
        Text = "Importar desde Checador (MySQL)"
        Width = 1500
        Height = 880
        MinimumSize = New Size(1150, 700)
        StartPosition = FormStartPosition.CenterScreen

        ' Runs in this order so that CargarConexion can write into controls already placed, and so
        ' that TemaVisual and CambiosEnVivo receive the finished form.
        Construir()
        CargarConexion()
        TemaVisual.AplicarTema(Me)
        CambiosEnVivo.NoAplica(Me)
    End Sub

    Private Sub Construir()
        ' zona conexion
        Dim gbConexion As New GroupBox() With {.Text = "Origen: la base de checador del cliente", .Left = 15, .Top = 12, .Width = 900, .Height = 130, .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        UiHelpers.AgregarCampo(gbConexion, "Servidor", 20, 30, txtServidor, 200, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(gbConexion, "Puerto", 350, 30, numPuerto, 90, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(gbConexion, "Base de datos", 550, 30, txtBase, 200, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(gbConexion, "Usuario", 20, 65, txtUsuario, 200, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(gbConexion, "Contrasena", 350, 65, txtPassword, 160, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        btnProbar.SetBounds(620, 62, 130, 28)
        btnGuardar.SetBounds(760, 62, 130, 28)
        AddHandler btnProbar.Click, AddressOf Probar
        AddHandler btnGuardar.Click, AddressOf Guardar
        gbConexion.Controls.AddRange({btnProbar, btnGuardar})
        lblEstadoConexion.SetBounds(20, 98, 860, 22)
        gbConexion.Controls.Add(lblEstadoConexion)
        Controls.Add(gbConexion)

        ' zona acciones
        Dim gbAccion As New GroupBox() With {.Text = "Analisis", .Left = 925, .Top = 12, .Width = 555, .Height = 130, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        btnAnalizar.SetBounds(18, 26, 160, 30)
        btnAnalizar.BackColor = Color.FromArgb(44, 123, 229)
        btnAnalizar.ForeColor = Color.White
        AddHandler btnAnalizar.Click, AddressOf Analizar
        btnSimular.SetBounds(18, 60, 160, 30)
        ' Simulation and import start disabled; only Analizar and Copiar turn them on, which keeps
        ' the analyse, simulate, import sequence.
        btnSimular.Enabled = False
        AddHandler btnSimular.Click, Sub() Copiar(simular:=True)
        btnImportar.SetBounds(18, 94, 160, 30)
        btnImportar.Enabled = False
        btnImportar.BackColor = Color.FromArgb(192, 57, 43)
        btnImportar.ForeColor = Color.White
        AddHandler btnImportar.Click, Sub() Copiar(simular:=False)
        gbAccion.Controls.AddRange({btnAnalizar, btnSimular, btnImportar})
        lblResumen.SetBounds(190, 24, 350, 105)
        lblResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblResumen.Text = "Sin analizar."
        gbAccion.Controls.Add(lblResumen)
        ' Raises the box from 130 to 136 so the third button, from top 94 to bottom 124, fits
        ' inside the group frame.
        gbAccion.Height = 136
        Controls.Add(gbAccion)

        ' filtro
        Dim lblFiltro As New Label() With {.Text = "Ver:", .Left = 18, .Top = 156, .Width = 32, .Height = 20}
        Controls.Add(lblFiltro)
        cboFiltro.SetBounds(52, 152, 260, 24)
        ' Item order is significant: Filtradas and Analizar refer to these entries by index 0 to
        ' 3.
        cboFiltro.Items.AddRange({"Todas", "Solo las que necesitan atencion", "Solo las que viajan", "Solo las que no viajan"})
        cboFiltro.SelectedIndex = 0
        AddHandler cboFiltro.SelectedIndexChanged, Sub() Pintar()
        Controls.Add(cboFiltro)
        lblConteo.SetBounds(330, 155, 700, 20)
        lblConteo.Font = New Font(Font.FontFamily, 9, FontStyle.Bold)
        Controls.Add(lblConteo)

        ' tabla del analisis
        grid.SetBounds(15, 182, 1465, 520)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "estado", .HeaderText = "Estado", .FillWeight = 55})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "origen", .HeaderText = "Tabla en checador", .FillWeight = 105})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "destino", .HeaderText = "Tabla en TELTAREL", .FillWeight = 105})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "filasOrigen", .HeaderText = "Filas origen", .FillWeight = 55})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "filasDestino", .HeaderText = "Filas destino", .FillWeight = 55})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "cols", .HeaderText = "Columnas", .FillWeight = 70})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "nota", .HeaderText = "Nota", .FillWeight = 220})
        ' "N0" adds thousands separators to numeric cells only; the "?" and empty strings Pintar
        ' puts here are shown as they are.
        For Each n In {"filasOrigen", "filasDestino"}
            grid.Columns(n).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            grid.Columns(n).DefaultCellStyle.Format = "N0"
        Next
        ' Changing the selection shows the tagged analysis row in the detail box below the grid.
        AddHandler grid.SelectionChanged, AddressOf MostrarDetalle
        Controls.Add(grid)

        lblDetalle.SetBounds(15, 712, 1465, 90)
        lblDetalle.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        lblDetalle.BackColor = Color.WhiteSmoke
        Controls.Add(lblDetalle)

        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Left = 1370, .Top = 810, .Width = 110, .Height = 30, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        AddHandler btnCerrar.Click, Sub() Close()
        Controls.Add(btnCerrar)
    End Sub

    ''' <summary>
    ''' Fills the connection fields from the saved configuration; on any failure the fields not yet
    ''' set keep their previous contents and the error is shown in red.
    ''' </summary>
    Private Sub CargarConexion()
        Try
            Dim c = ClienteApi.ObtenerConexionChecador()
            txtServidor.Text = c.Server
            ' A stored port of 0 or less becomes 1. A value above the spinner's maximum of 65535
            ' throws and ends up in the Catch, so the user, password and database fields then stay
            ' unfilled.
            numPuerto.Value = Math.Max(1, c.Puerto)
            txtUsuario.Text = c.Usuario
            txtPassword.Text = c.Password
            txtBase.Text = c.BaseDatos
        Catch ex As Exception
            lblEstadoConexion.Text = "No fue posible leer la conexion guardada: " & ex.Message
            lblEstadoConexion.ForeColor = Color.Firebrick
        End Try
    End Sub

    ''' <summary>
    ''' Builds the connection from what is typed now; the password is not trimmed, so leading or
    ''' trailing spaces in it are kept.
    ''' </summary>
    Private Function Capturada() As ConexionChecadorDTO
        Return New ConexionChecadorDTO() With {
            .Server = txtServidor.Text.Trim(),
            .Puerto = CInt(numPuerto.Value),
            .Usuario = txtUsuario.Text.Trim(),
            .Password = txtPassword.Text,
            .BaseDatos = txtBase.Text.Trim()}
    End Function

    ''' <summary>
    ''' Tests the typed connection without saving it. The server's message is shown as is, in green
    ''' when Exitoso is set and in red otherwise.
    ''' </summary>
    Private Sub Probar(sender As Object, e As EventArgs)
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim r = ClienteApi.ProbarConexionChecador(Capturada())
            lblEstadoConexion.Text = r.Mensaje
            lblEstadoConexion.ForeColor = If(r.Exitoso, Color.FromArgb(0, 110, 0), Color.Firebrick)
        Catch ex As Exception
            lblEstadoConexion.Text = "Error: " & ex.Message
            lblEstadoConexion.ForeColor = Color.Firebrick
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        Try
            ClienteApi.GuardarConexionChecador(Capturada())
            lblEstadoConexion.Text = "Conexion guardada."
            lblEstadoConexion.ForeColor = Color.FromArgb(0, 110, 0)
        Catch ex As Exception
            lblEstadoConexion.Text = "No fue posible guardar: " & ex.Message
            lblEstadoConexion.ForeColor = Color.Firebrick
        End Try
    End Sub

    ''' <summary>
    ''' Saves the typed connection, asks the server for an analysis, then updates the summary,
    ''' buttons, filter and grid from it.
    ''' </summary>
    Private Sub Analizar(sender As Object, e As EventArgs)
        Try
            Me.Cursor = Cursors.WaitCursor
            ' guarda la conexion en cuanto analiza, para que el Probar no se repita
            ClienteApi.GuardarConexionChecador(Capturada())
            ' Runs only once the save has succeeded; a failed save jumps to the Catch without
            ' analysing.
            analisis = ClienteApi.AnalizarChecador()
        Catch ex As Exception
            MessageBox.Show("No fue posible analizar: " & ex.Message, "Importar desde Checador", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The Finally still restores the cursor. The previous analysis and grid are left as
            ' they were, but the connection may already be saved, so simulation and real import
            ' wait for a new analysis.
            btnSimular.Enabled = False
            btnImportar.Enabled = False
            Return
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ' Covers both a null result and one the server marked as failed; the grid is emptied so no
        ' stale analysis rows remain visible.
        If analisis Is Nothing OrElse Not analisis.Exitoso Then
            ' A null analysis or a null Mensaje both fall back to the fixed text.
            lblResumen.Text = If(analisis?.Mensaje, "El analisis no devolvio nada.")
            lblResumen.ForeColor = Color.Firebrick
            btnSimular.Enabled = False
            btnImportar.Enabled = False
            grid.Rows.Clear()
            lblConteo.Text = ""
            Return
        End If

        ' Uses the same test as filter index 1 in Filtradas, so this count matches the rows that
        ' filter shows; change both together.
        Dim aAtender = analisis.Tablas.Where(Function(t) t.Estado = "SIN_MAPA" OrElse t.ColumnasHuerfanas.Count > 0).Count()
        Dim resumen = analisis.Empresa & Environment.NewLine &
            "esquema_bd " & analisis.EsquemaBd & " (el mapa pide " & analisis.EsquemaMinimo & ")" & Environment.NewLine &
            analisis.Mensaje
        ' Colour priority: an outdated schema shows red even when tables need attention, then
        ' orange for tables to review, otherwise green.
        If Not analisis.AlDia Then
            resumen &= Environment.NewLine & "BASE ATRASADA: abre checador contra ella para que corra sus migraciones."
            lblResumen.ForeColor = Color.Firebrick
        ElseIf aAtender > 0 Then
            lblResumen.ForeColor = Color.DarkOrange
        Else
            lblResumen.ForeColor = Color.FromArgb(0, 110, 0)
        End If
        If analisis.DestinoNoVacio Then
            resumen &= Environment.NewLine & "El destino YA tiene datos propios: no se conservaran los ids de checador."
        End If
        lblResumen.Text = resumen

        ' La simulacion se permite aunque haya tablas sin mapa (lo mismo que el
        ' checador); el aviso va en el resumen en rojo y lo detiene del todo el LOG.
        btnSimular.Enabled = analisis.PuedeImportar
        ' Any earlier successful simulation no longer counts after a new analysis; only a fresh
        ' successful simulation re-enables the real import.
        btnImportar.Enabled = False

        ' El resumen ya dice cuantas hay que atender, asi que el conteo por aparte
        ' saldria repetido. Se abre ya filtrado a las que si necesitan un humano.
        cboFiltro.SelectedIndex = If(aAtender > 0, 1, 0)
        ' Called explicitly because assigning the index the combo already has raises no
        ' SelectedIndexChanged, so the grid would otherwise keep old rows.
        Pintar()
    End Sub

    ''' <summary>
    ''' Runs either a simulation or the real import; only the real import asks for confirmation
    ''' first.
    ''' </summary>
    Private Sub Copiar(simular As Boolean)
        ' The dialog defaults to No (Button2), and any answer other than Yes, including closing
        ' the dialog, cancels.
        If Not simular AndAlso MessageBox.Show(
                "Vas a importar la base de checador '" & txtBase.Text.Trim() & "' (" & txtServidor.Text.Trim() & ") a ESTA instalacion de TELTAREL." & Environment.NewLine & Environment.NewLine &
                "Se escriben empleados, checadas, nomina y timbres. Todo va en UNA transaccion: si algo falla no queda nada a medias, pero si termina bien NO hay boton para deshacerlo." & Environment.NewLine & Environment.NewLine &
                "¿Ya corriste la simulacion y revisaste el resultado?",
                "Importar desde Checador", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        Dim r As ResultadoImportacionChecadorDTO
        Try
            Me.Cursor = Cursors.WaitCursor
            ' r is only used after this call succeeds, because the Catch returns before the code
            ' that reads it.
            r = ClienteApi.ImportarChecador(New OpcionesImportacionChecadorDTO() With {.Simular = simular})
        Catch ex As Exception
            MessageBox.Show("No fue posible " & If(simular, "simular", "importar") & ": " & ex.Message, "Importar desde Checador", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        Finally
            Me.Cursor = Cursors.Default
        End Try

        MostrarResultadoCopia(r)

        If simular Then
            ' A failed simulation disables the real import again, even if an earlier simulation
            ' had passed.
            btnImportar.Enabled = r.Exitoso
        End If
        ' Una vez importado de verdad no se vuelve a abrir desde aqui: cerrar el
        ' formulario y volver a entrar (ya importada la base) si se quiere corregir.
        If Not simular AndAlso r.Exitoso Then
            btnImportar.Enabled = False
            btnSimular.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Replaces the analysis view in the grid with the per-table copy result and shows the totals
    ''' in a message box.
    ''' </summary>
    Private Sub MostrarResultadoCopia(r As ResultadoImportacionChecadorDTO)
        grid.Rows.Clear()
        ' Rows with a non-empty Error count as failures; only the first one's text goes into the
        ' message box.
        Dim fallas = r.Tablas.Where(Function(t) Not String.IsNullOrEmpty(t.Error)).ToList()
        For Each t In r.Tablas.OrderBy(Function(x) x.TablaDestino)
            ' Reuses the analysis columns with other meanings: Estado gets the strategy, "Filas
            ' origen" rows read, "Filas destino" rows inserted and Columnas a text like "40 nuevas
            ' / 2 ya estaban". The rows get no Tag, so MostrarDetalle ignores them.
            Dim i = grid.Rows.Add(t.Estrategia, t.TablaOrigen, t.TablaDestino, t.Leidas, t.Insertadas, t.Insertadas & " nuevas / " & t.Omitidas & " ya estaban", t.Error)
            If Not String.IsNullOrEmpty(t.Error) Then
                grid.Rows(i).DefaultCellStyle.BackColor = Color.FromArgb(255, 235, 235)
                grid.Rows(i).DefaultCellStyle.ForeColor = Color.Firebrick
            ElseIf t.Insertadas = 0 Then
                grid.Rows(i).DefaultCellStyle.ForeColor = Color.Gray
            End If
        Next
        lblConteo.Text = "Mostrando: " & grid.Rows.Count
        lblDetalle.Text = r.Mensaje

        Dim titulo = If(r.Simulado, "Simulacion", "Importacion")
        ' Seconds are rounded to one decimal, so 12.345 is shown as "12.3 s".
        Dim texto = r.Mensaje & Environment.NewLine & Environment.NewLine & "Tiempo: " & Math.Round(r.SegundosTotales, 1) & " s"
        If fallas.Count > 0 Then texto &= Environment.NewLine & Environment.NewLine & fallas(0).Error
        MessageBox.Show(texto, titulo, MessageBoxButtons.OK,
            If(r.Exitoso, MessageBoxIcon.Information, MessageBoxIcon.Error))
    End Sub

    ''' <summary>
    ''' Returns the analysis tables that the combo's selection lets through, as a new list; with no
    ''' analysis yet it returns an empty list, so Pintar shows zero rows.
    ''' </summary>
    Private Function Filtradas() As List(Of TablaAnalisisChecadorDTO)
        If analisis Is Nothing Then Return New List(Of TablaAnalisisChecadorDTO)()
        Select Case cboFiltro.SelectedIndex
            Case 1
                Return analisis.Tablas.Where(Function(t) t.Estado = "SIN_MAPA" OrElse t.ColumnasHuerfanas.Count > 0).ToList()
            Case 2 : Return analisis.Tablas.Where(Function(t) t.Estado = "VIAJA").ToList()
            Case 3 : Return analisis.Tablas.Where(Function(t) t.Estado = "NO_VIAJA").ToList()
            Case Else : Return analisis.Tablas.ToList()
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the grid from scratch for the current filter, colours rows needing attention, and
    ''' updates the row counter.
    ''' </summary>
    Private Sub Pintar()
        grid.Rows.Clear()
        Dim filtradas = Me.Filtradas()
        For Each t In filtradas
            ' The checks run in order: SIN_MAPA wins, then NO_VIAJA. Any other state shows
            ' "REVISAR" when it has orphan columns, otherwise "lista".
            Dim estado = If(t.Estado = "SIN_MAPA", "SIN MAPA", If(t.Estado = "NO_VIAJA", "no viaja", If(t.ColumnasHuerfanas.Count > 0, "REVISAR", "lista")))
            ' Only VIAJA tables get a column summary. For example, 12 resolved, 2 excluded and 1
            ' orphan give "12 ok / 2 excl / 1 SIN DESTINO", and with no exclusions or orphans just
            ' "12 ok".
            Dim cols = If(t.Estado = "VIAJA",
                CStr(t.ColumnasResueltas) & " ok" & If(t.ColumnasExcluidas > 0, " / " & t.ColumnasExcluidas & " excl", "") & If(t.ColumnasHuerfanas.Count > 0, " / " & t.ColumnasHuerfanas.Count & " SIN DESTINO", ""),
                "")
            ' A negative row count is shown as "?". The destination count is shown only for VIAJA
            ' tables and left blank for all others.
            Dim i = grid.Rows.Add(estado, t.TablaOrigen, t.TablaDestino,
                If(t.FilasOrigen < 0, "?", t.FilasOrigen), If(t.Estado = "VIAJA", If(t.FilasDestino < 0, "?", t.FilasDestino), ""),
                cols, t.Motivo)
            ' The DTO is kept on the row so MostrarDetalle can rebuild the detail from the
            ' selection.
            grid.Rows(i).Tag = t
            ' Tables needing attention are coloured red even when shared; shared tables get brown
            ' only when nothing else applies.
            If t.Estado = "SIN_MAPA" OrElse t.ColumnasHuerfanas.Count > 0 Then
                grid.Rows(i).DefaultCellStyle.BackColor = Color.FromArgb(255, 235, 235)
                grid.Rows(i).DefaultCellStyle.ForeColor = Color.Firebrick
            ElseIf t.Estado = "NO_VIAJA" Then
                grid.Rows(i).DefaultCellStyle.ForeColor = Color.Gray
            ElseIf t.Compartida Then
                grid.Rows(i).DefaultCellStyle.ForeColor = Color.FromArgb(120, 90, 0)
            End If
        Next

        Dim totalHay = If(analisis Is Nothing, 0, analisis.Tablas.Count)
        ' With "Todas" the shown count already equals the total, so the total is added only for
        ' the narrower filters.
        If cboFiltro.SelectedIndex = 0 Then
            lblConteo.Text = "Mostrando: " & filtradas.Count
        Else
            lblConteo.Text = "Mostrando: " & filtradas.Count & "   De un total de: " & totalHay
        End If
    End Sub

    ''' <summary>
    ''' Writes the selected analysis row's mapping, shared flag, reason and orphan columns into the
    ''' detail box.
    ''' </summary>
    Private Sub MostrarDetalle(sender As Object, e As EventArgs)
        ' Returns early during Rows.Clear and for rows from MostrarResultadoCopia, which carry no
        ' DTO in Tag.
        If grid.CurrentRow Is Nothing Then Return
        Dim t = TryCast(grid.CurrentRow.Tag, TablaAnalisisChecadorDTO)
        If t Is Nothing Then Return
        Dim texto = t.TablaOrigen & If(String.IsNullOrEmpty(t.TablaDestino), "", "  ->  " & t.TablaDestino)
        If t.Compartida Then texto &= "   [tabla compartida: se FUNDE con lo que TELTAREL ya tenga]"
        If Not String.IsNullOrEmpty(t.Motivo) Then texto &= Environment.NewLine & t.Motivo
        If t.ColumnasHuerfanas.Count > 0 Then
            texto &= Environment.NewLine & Environment.NewLine &
                "Columnas SIN DESTINO (" & t.ColumnasHuerfanas.Count & "): " & String.Join(", ", t.ColumnasHuerfanas) & Environment.NewLine &
                "Se perderian en silencio. Agregalas a database/mapa_checador.json (o a columnas_no_viajan con su motivo) y vuelve a analizar."
        End If
        lblDetalle.Text = texto
    End Sub
End Class
