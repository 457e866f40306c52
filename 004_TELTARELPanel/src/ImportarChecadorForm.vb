''' <summary>
''' Importador desde la base MySQL del checador, vía la rp-api.
'''
''' El panel solo muestra, guarda la conexión y manda las acciones de la
''' API: probar-conexion, guardar, analizar e importar.
''' </summary>
Partial Public Class ImportarChecadorForm
    Inherits Form

    ''' <summary>
    ''' Read once at construction; its BaseDatos is the destination database and its Esquema picks
    ''' the company selected at start.
    ''' </summary>
    Private ReadOnly _conexion As ServicioRp.DatosConexion
    ''' <summary>
    ''' Client for the selected company; it is Nothing until CambiarEmpresa succeeds, and every
    ''' action returns early while it is Nothing.
    ''' </summary>
    Private _api As PanelApi
    ''' <summary>
    ''' Holds the last analysis received, even an unsuccessful one; simulation is enabled only while
    ''' it is set and reports PuedeImportar.
    ''' </summary>
    Private _analisis As AnalisisChecadorDTO
    ''' <summary>
    ''' True while a background call runs; it disables the step buttons and refuses closing.
    ''' </summary>
    Private _ocupado As Boolean
    ''' <summary>
    ''' Set only by a successful simulation and the only state besides _ocupado that gates the real
    ''' import button.
    ''' </summary>
    Private _simulacionBuena As Boolean

    Public Sub New()
        AddHandler Shown, Sub() OjoContrasena.Aplicar(Me)

        Text = "Importar desde Checador (MySQL)"
        StartPosition = FormStartPosition.CenterParent
        Width = 1400
        Height = 880
        MinimumSize = New Size(1100, 680)

        ' Must be read before CargarEmpresas, which lists companies through this connection and
        ' matches its schema.
        _conexion = ServicioRp.LeerConexion()

        Construir()
        CargarEmpresas()

        ' SelectionChangeCommitted is raised only for user changes, so setting SelectedIndex in
        ' CargarEmpresas does not start a load; the Shown handler covers the first one.
        AddHandler cboEmpresa.SelectionChangeCommitted, Async Sub(s As Object, ev As EventArgs) Await CambiarEmpresa()
        AddHandler Shown, Async Sub(s As Object, ev As EventArgs) Await CambiarEmpresa()

        AddHandler FormClosing, Sub(s As Object, ev As FormClosingEventArgs)
                                    ' Closing is refused while a call runs, so pending calls can
                                    ' finish before the form goes away.
                                    If _ocupado Then
                                        ev.Cancel = True
                                        MessageBox.Show("Hay una operacion corriendo. Espera a que termine.", Text,
                                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    End If
                                End Sub
    End Sub

    ''' <summary>
    ''' Lays out every control at absolute coordinates for the starting 1400x880 size; the anchors
    ''' let the grid stretch in both directions while the top groups only widen.
    ''' </summary>
    Private Sub Construir()
        ' --- Lo fijo arriba: destino (a quién) y origen (de dónde), para
        '     tenerlos siempre a la vista mientras se corre cada paso.
        Dim grupoActivo As New GroupBox() With {.Text = "Destino (empresa) y origen (la base de checador del cliente)",
            .Left = 16, .Top = 12, .Width = 1352, .Height = 136, .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupoActivo)

        UiHelpers.AgregarCampo(grupoActivo, "Empresa", 15, 28, cboEmpresa, 420, 24, 70, Nothing)
        UiHelpers.AgregarCampo(grupoActivo, "Servidor", 15, 62, txtServidor, 170, 24, 70, Nothing)
        UiHelpers.AgregarCampo(grupoActivo, "Puerto", 275, 62, txtPuerto, 60, 24, 50, Nothing)
        UiHelpers.AgregarCampo(grupoActivo, "Usuario", 405, 62, txtUsuario, 120, 24, 60, Nothing)
        UiHelpers.AgregarCampo(grupoActivo, "Contrasena", 605, 62, txtPassword, 120, 24, 75, Nothing)
        UiHelpers.AgregarCampo(grupoActivo, "Base de datos", 820, 62, txtBase, 150, 24, 90, Nothing)

        btnConectar.SetBounds(1080, 58, 160, 27)
        AddHandler btnConectar.Click, AddressOf Conectar
        grupoActivo.Controls.Add(btnConectar)

        lblConexion.SetBounds(15, 96, 1320, 34)
        lblConexion.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblConexion.ForeColor = Color.DimGray
        grupoActivo.Controls.Add(lblConexion)

        ' --- Los tres pasos, en orden.
        Dim grupoPasos As New GroupBox() With {.Text = "Los tres pasos, en orden",
            .Left = 16, .Top = 156, .Width = 1352, .Height = 130,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grupoPasos)

        btnAnalizar.SetBounds(16, 24, 190, 30)
        btnAnalizar.BackColor = Color.FromArgb(44, 123, 229)
        btnAnalizar.ForeColor = Color.White
        AddHandler btnAnalizar.Click, AddressOf Analizar
        btnSimular.SetBounds(16, 58, 190, 30)
        ' Both buttons call the same Copiar, and the argument picks simulation (True) or real
        ' import (False).
        AddHandler btnSimular.Click, Sub() Copiar(True)
        btnImportar.SetBounds(16, 92, 190, 30)
        btnImportar.BackColor = Color.FromArgb(192, 57, 43)
        btnImportar.ForeColor = Color.White
        AddHandler btnImportar.Click, Sub() Copiar(False)
        grupoPasos.Controls.AddRange(New Control() {btnAnalizar, btnSimular, btnImportar})

        lblResumen.SetBounds(222, 22, 1110, 100)
        lblResumen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblResumen.Text = "Sin analizar."
        grupoPasos.Controls.Add(lblResumen)

        ' --- Filtro y tabla del análisis por tabla origen.
        Controls.Add(New Label() With {.Text = "Ver:", .Left = 18, .Top = 300, .Width = 32, .Height = 20})
        cboFiltro.SetBounds(52, 296, 260, 24)
        ' The order matters: PintarAnalisis and MostrarAnalisis select filters by position 0 to 3.
        cboFiltro.Items.AddRange(New Object() {"Todas", "Solo las que necesitan atencion",
            "Solo las que viajan", "Solo las que no viajan"})
        cboFiltro.SelectedIndex = 0
        ' Repaints from _analisis, so changing the filter while an import result is shown switches
        ' the grid back to the analysis (or empties it if _analisis is Nothing).
        AddHandler cboFiltro.SelectedIndexChanged, Sub() PintarAnalisis()
        Controls.Add(cboFiltro)

        lblConteo.SetBounds(330, 299, 700, 20)
        lblConteo.Font = New Font(Font, FontStyle.Bold)
        Controls.Add(lblConteo)

        barra.SetBounds(1040, 298, 328, 18)
        barra.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Controls.Add(barra)

        grid.SetBounds(16, 326, 1352, 380)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.RowHeadersVisible = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.BackgroundColor = Color.White
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "estado", .HeaderText = "Estado", .FillWeight = 55.0F})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "origen", .HeaderText = "Tabla en checador", .FillWeight = 105.0F})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "destino", .HeaderText = "Tabla en TELTAREL", .FillWeight = 105.0F})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "filasOrigen", .HeaderText = "Filas origen", .FillWeight = 55.0F})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "filasDestino", .HeaderText = "Filas destino", .FillWeight = 55.0F})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "cols", .HeaderText = "Columnas", .FillWeight = 70.0F})
        grid.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "nota", .HeaderText = "Nota", .FillWeight = 220.0F})
        For Each colNumerica As String In {"filasOrigen", "filasDestino"}
            grid.Columns(colNumerica).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            ' N0 adds thousands separators to numeric values, while a "?" string in these columns
            ' is shown as is.
            grid.Columns(colNumerica).DefaultCellStyle.Format = "N0"
        Next
        ' Rows from an import result carry no Tag, so selecting them leaves the detail box
        ' unchanged.
        AddHandler grid.SelectionChanged, AddressOf MostrarDetalle
        Controls.Add(grid)

        txtDetalle.SetBounds(16, 714, 1352, 70)
        txtDetalle.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtDetalle.BackColor = Color.WhiteSmoke
        Controls.Add(txtDetalle)

        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Left = 1258, .Top = 792, .Width = 110, .Height = 30,
            .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        AddHandler btnCerrar.Click, Sub() Close()
        Controls.Add(btnCerrar)

        ' Sets the initial state, with every step disabled because no client exists yet.
        PintarBotones()
    End Sub

    ' ==================================================================
    '  Arranque: se listan las empresas y queda elegida la del servicio.
    ' ==================================================================
    Private Sub CargarEmpresas()
        ' Runs synchronously in the constructor, before the form is shown.
        Dim empresas = Implementacion.EmpresasDeLaBase(_conexion, _conexion.BaseDatos)
        If empresas.Count = 0 Then
            ' Sin acceso a la BD desde aquí: dejo al que está elegido,
            ' sin lista.
            cboEmpresa.Items.Add(New Empresa() With {.Esquema = "", .Nombre = "(la empresa del servicio)"})
        Else
            For Each e In empresas
                cboEmpresa.Items.Add(New Empresa() With {.Esquema = e.Item1, .Nombre = e.Item2})
            Next
        End If

        ' Falls back to index 0 when no schema matches, and the last match wins; with schemas a, B
        ' and b and a configured "b", the comparison ignores case and index 2 is selected.
        Dim indice = 0
        For i = 0 To cboEmpresa.Items.Count - 1
            If String.Equals(CType(cboEmpresa.Items(i), Empresa).Esquema, _conexion.Esquema,
                 StringComparison.OrdinalIgnoreCase) Then indice = i
        Next
        cboEmpresa.SelectedIndex = indice
    End Sub

    Private Sub Ocupado(si As Boolean, Optional texto As String = Nothing)
        ' _ocupado must be set before PintarBotones, which derives the step buttons from it; only
        ' the combo and the connect button are toggled directly.
        _ocupado = si
        barra.Visible = si
        UseWaitCursor = si
        cboEmpresa.Enabled = Not si
        btnConectar.Enabled = Not si
        ' Busy text is shown in neutral grey; calling without text keeps the current message,
        ' which is why the Finally calls leave each outcome visible.
        If texto IsNot Nothing Then PintarConexion(Nothing, texto)
        PintarBotones()
    End Sub

    ' Conectarse no salta el análisis: son cosas distintas.
    Private Sub PintarBotones()
        ' Each button depends on the previous step: a client for analysis, an importable analysis
        ' for simulation, and a good simulation for import.
        btnAnalizar.Enabled = Not _ocupado AndAlso _api IsNot Nothing
        btnSimular.Enabled = Not _ocupado AndAlso _analisis IsNot Nothing AndAlso _analisis.PuedeImportar
        btnImportar.Enabled = Not _ocupado AndAlso _simulacionBuena
    End Sub

    Private Sub PintarConexion(exitosa As Boolean?, mensaje As String)
        ' Nothing means neutral grey, True green and False red.
        lblConexion.ForeColor = If(Not exitosa.HasValue, Color.DimGray, If(exitosa.Value, Color.DarkGreen, Color.Firebrick))
        lblConexion.Text = mensaje
    End Sub

    ' El análisis y una simulación anterior dejan de valer en cuanto cambia
    ' la empresa, la conexión o la base del checador.
    Private Sub Reiniciar()
        _analisis = Nothing
        _simulacionBuena = False
        grid.Rows.Clear()
        lblConteo.Text = ""
        txtDetalle.Text = ""
        lblResumen.Text = "Sin analizar."
        lblResumen.ForeColor = SystemColors.ControlText
        PintarBotones()
    End Sub

    ' La conexión como la haya capturado el usuario en los cuadros de arriba.
    Private Function Capturada() As ConexionChecadorDTO
        Dim puerto As Integer
        ' The port falls back to 3306 unless the box holds a positive integer: "0", "-5" or "abc"
        ' give 3306, while "3307" gives 3307. The password is read through ClaveGuardada.Valor,
        ' the counterpart of the ClaveGuardada.Mostrar call in CambiarEmpresa, and it is not
        ' trimmed.
        Return New ConexionChecadorDTO() With {
            .Server = txtServidor.Text.Trim(),
            .Puerto = If(Integer.TryParse(txtPuerto.Text.Trim(), puerto) AndAlso puerto > 0, puerto, 3306),
            .Usuario = txtUsuario.Text.Trim(),
            .Password = ClaveGuardada.Valor(txtPassword),
            .BaseDatos = txtBase.Text.Trim()
        }
    End Function

    ' Tablas del análisis que piden atención: sin mapa o con columnas del
    ' checador que no tienen a dónde ir. Sin ellas no se simula.
    Private Function ConAtencion() As Integer
        If _analisis Is Nothing Then Return 0
        ' Uses the same test as filter 1 and the red rows in PintarAnalisis, so all three must
        ' change together.
        Return _analisis.Tablas.Where(
            Function(t) t.Estado = "SIN_MAPA" OrElse t.ColumnasHuerfanas.Count > 0).Count()
    End Function

    ' ==================================================================
    '  Resultados
    ' ==================================================================
    Private Sub MostrarAnalisis()
        ' A null or failed analysis only shows its message in red, and the grid stays as Reiniciar
        ' left it.
        If _analisis Is Nothing OrElse Not _analisis.Exitoso Then
            lblResumen.Text = If(_analisis?.Mensaje, "El analisis no devolvio nada.")
            lblResumen.ForeColor = Color.Firebrick
            PintarBotones()
            Return
        End If

        ' Con columnas huérfanas hay cosas que no tienen a dónde ir. Se avisa
        ' antes de dejar llegar a la simulación.
        Dim atencion = ConAtencion()

        Dim texto = _analisis.Empresa & Environment.NewLine &
            "esquema_bd " & CStr(_analisis.EsquemaBd) & " (el mapa pide " & CStr(_analisis.EsquemaMinimo) & ")" &
            Environment.NewLine & _analisis.Mensaje
        ' Colour priority is red for an outdated base, orange for tables needing attention, and
        ' green otherwise; the non-empty destination warning is added in all three cases.
        If Not _analisis.AlDia Then
            texto &= Environment.NewLine & "BASE ATRASADA: abre checador contra ella para que corra sus migraciones, y vuelve a analizar."
            lblResumen.ForeColor = Color.Firebrick
        ElseIf atencion > 0 Then
            texto &= Environment.NewLine & atencion & " tabla(s) necesitan atencion: no se puede simular hasta resolverlas."
            lblResumen.ForeColor = Color.DarkOrange
        Else
            lblResumen.ForeColor = Color.DarkGreen
        End If
        If _analisis.DestinoNoVacio Then
            texto &= Environment.NewLine & "El destino YA tiene datos propios: no se conservaran los ids de checador."
        End If
        lblResumen.Text = texto

        ' Jumps to "needs attention" when there is any. Setting the index repaints through
        ' SelectedIndexChanged only if it actually changes, so the explicit call covers the
        ' unchanged case.
        cboFiltro.SelectedIndex = If(atencion > 0, 1, 0)
        PintarAnalisis()
        ' Simulation is enabled by PuedeImportar from the analysis, not by the attention count
        ' computed here.
        PintarBotones()
    End Sub

    Private Sub PintarAnalisis()
        grid.Rows.Clear()
        If _analisis Is Nothing Then
            lblConteo.Text = ""
            Return
        End If

        Dim filtradas As List(Of TablaAnalisisChecadorDTO)
        Select Case cboFiltro.SelectedIndex
            Case 1 : filtradas = _analisis.Tablas.Where(Function(t) t.Estado = "SIN_MAPA" OrElse t.ColumnasHuerfanas.Count > 0).ToList()
            Case 2 : filtradas = _analisis.Tablas.Where(Function(t) t.Estado = "VIAJA").ToList()
            Case 3 : filtradas = _analisis.Tablas.Where(Function(t) t.Estado = "NO_VIAJA").ToList()
            Case Else : filtradas = _analisis.Tablas.ToList()
        End Select

        For Each t In filtradas
            ' Status priority: missing map first, then not travelling, then orphan columns as
            ' REVISAR, and otherwise ready.
            Dim estado = If(t.Estado = "SIN_MAPA", "SIN MAPA",
                If(t.Estado = "NO_VIAJA", "no viaja",
                If(t.ColumnasHuerfanas.Count > 0, "REVISAR", "lista")))
            ' The column summary appears only for travelling tables; 12 resolved, 2 excluded and 1
            ' orphan give "12 ok / 2 excl / 1 SIN DESTINO".
            Dim cols = If(t.Estado = "VIAJA", t.ColumnasResueltas & " ok" &
                If(t.ColumnasExcluidas > 0, " / " & t.ColumnasExcluidas & " excl", "") &
                If(t.ColumnasHuerfanas.Count > 0, " / " & t.ColumnasHuerfanas.Count & " SIN DESTINO", ""), "")
            ' Negative counts show "?", and CObj makes the If yield Object so real counts stay
            ' numeric for the N0 format.
            Dim fila = grid.Rows.Add(estado, t.TablaOrigen, t.TablaDestino,
                If(t.FilasOrigen < 0, "?", CObj(t.FilasOrigen)),
                If(t.Estado = "VIAJA", If(t.FilasDestino < 0, "?", CObj(t.FilasDestino)), ""),
                cols, t.Motivo)
            ' The DTO is kept in Tag so MostrarDetalle can read it back.
            grid.Rows(fila).Tag = t
            If t.Estado = "SIN_MAPA" OrElse t.ColumnasHuerfanas.Count > 0 Then
                grid.Rows(fila).DefaultCellStyle.BackColor = Color.FromArgb(255, 235, 235)
                grid.Rows(fila).DefaultCellStyle.ForeColor = Color.Firebrick
            ElseIf t.Estado = "NO_VIAJA" Then
                grid.Rows(fila).DefaultCellStyle.ForeColor = Color.Gray
            ElseIf t.Compartida Then
                grid.Rows(fila).DefaultCellStyle.ForeColor = Color.FromArgb(120, 90, 0)
            End If
        Next
        ' The "of total" part is shown only when a filter is active; 3 matches out of 40 tables
        ' give "Mostrando: 3 de 40".
        Dim totales = _analisis.Tablas.Count
        lblConteo.Text = If(cboFiltro.SelectedIndex = 0,
            $"Mostrando: {filtradas.Count:N0}", $"Mostrando: {filtradas.Count:N0} de {totales:N0}")
    End Sub

    Private Sub MostrarDetalle(sender As Object, e As EventArgs)
        If grid.CurrentRow Is Nothing Then Return
        Dim t = TryCast(grid.CurrentRow.Tag, TablaAnalisisChecadorDTO)
        If t Is Nothing Then Return
        ' Builds origin -> destination, then the shared-table note, the reason, and the orphan
        ' column list, each on its own line.
        Dim texto = t.TablaOrigen & If(String.IsNullOrEmpty(t.TablaDestino), "", "  ->  " & t.TablaDestino)
        If t.Compartida Then texto &= "   [tabla compartida: se FUNDE con lo que TELTAREL ya tenga]"
        If Not String.IsNullOrEmpty(t.Motivo) Then texto &= Environment.NewLine & t.Motivo
        If t.ColumnasHuerfanas.Count > 0 Then
            texto &= Environment.NewLine & "Columnas SIN DESTINO (" & t.ColumnasHuerfanas.Count & "): " &
                String.Join(", ", t.ColumnasHuerfanas) & ". Se perderian en silencio: agregalas a database/mapa_checador.json (o a columnas_no_viajan con su motivo) y vuelve a analizar."
        End If
        txtDetalle.Text = texto
    End Sub

    Private Sub MostrarResultado(r As ResultadoImportacionChecadorDTO)
        ' Reuses the analysis grid with result data in the same slots: strategy in the status
        ' column, and rows read and inserted in the two count columns.
        grid.Rows.Clear()
        ' Rows are ordered by destination table and carry no Tag.
        For Each t In r.Tablas.OrderBy(Function(x) x.TablaDestino)
            Dim fila = grid.Rows.Add(t.Estrategia, t.TablaOrigen, t.TablaDestino,
                t.Leidas, t.Insertadas,
                $"{t.Insertadas:N0} nuevas / {t.Omitidas:N0} ya estaban" & If(t.SinLlave > 0, $" / {t.SinLlave:N0} SIN LLAVE", ""),
                t.Error)
            ' Red for a table error or any keyless rows, and grey when nothing was inserted.
            If Not String.IsNullOrEmpty(t.Error) OrElse t.SinLlave > 0 Then
                grid.Rows(fila).DefaultCellStyle.BackColor = Color.FromArgb(255, 235, 235)
                grid.Rows(fila).DefaultCellStyle.ForeColor = Color.Firebrick
            ElseIf t.Insertadas = 0 Then
                grid.Rows(fila).DefaultCellStyle.ForeColor = Color.Gray
            End If
        Next
        lblConteo.Text = $"Mostrando: {grid.Rows.Count:N0} tablas del resultado"

        Dim quien = If(r.Simulado, "Simulacion", "Importacion")
        Dim texto = $"{quien}: {If(r.Exitoso, "salio bien", "FALLO")}. {r.Mensaje}" &
            Environment.NewLine & $"{r.TotalInsertadas:N0} filas nuevas, {r.TotalOmitidas:N0} ya estaban" &
                If(r.TotalSinLlave > 0, $", {r.TotalSinLlave:N0} SIN LLAVE (se quedaron fuera)", "") & $". Tiempo: {Math.Round(r.SegundosTotales, 1)} s." &
            If(String.IsNullOrWhiteSpace(r.AvisoSecuencias), "", Environment.NewLine & "Secuencias: " & r.AvisoSecuencias)
        ' Only the first table with an error is added to the summary; the rest show only in the
        ' grid's last column.
        Dim conError = r.Tablas.FirstOrDefault(Function(t) Not String.IsNullOrEmpty(t.Error))
        If conError IsNot Nothing Then texto &= Environment.NewLine & conError.TablaDestino & ": " & conError.Error
        lblResumen.Text = texto
        ' Green needs both success and zero keyless rows, so a successful run with 5 rows SIN
        ' LLAVE still shows red.
        lblResumen.ForeColor = If(r.Exitoso AndAlso r.TotalSinLlave = 0, Color.DarkGreen, Color.Firebrick)
        ' The same text also goes to the detail box, which has more room than the summary label.
        txtDetalle.Text = texto
    End Sub

End Class
