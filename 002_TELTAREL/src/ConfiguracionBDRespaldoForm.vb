' Editing window for the cloud backup settings, the service status and the backup log, all fetched
' from and sent back through ClienteApi. The constructor builds every control first, then fills
' them with Cargar, CargarEstado and CargarBitacora, and RecargarTodo repeats those three loads.
' Cargar records in claveConfiguradaAlCargar whether the server already holds a key, and ArmarDto
' and FaltaLoMinimo read that flag, so a fresh Cargar must run before saving or testing for the
' flag to match the server. The buttons for testing, saving and backing up now all send the
' current, possibly unsaved, field values as a RespaldoNubeConfigDTO built by ArmarDto.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' Configuracion del respaldo a la nube (checasync). Todo desde aqui: el servicio
''' contratado (URL y clave de instalacion), el respaldo programado, la copia local
''' y el estado del servicio, y la bitacora de respaldos en una segunda pestana.
'''
''' La clave de instalacion nunca se vuelve a mostrar una vez guardada: el servidor
''' la conserva si el campo se deja vacio y la reemplaza si se escribe una nueva.
''' </summary>
Public Class ConfiguracionBDRespaldoForm
    Inherits Form

#Region "Controles"

    ''' <summary>
    ''' Filled by Cargar with the server the settings came from; keeps its previous text when the
    ''' settings request returns Nothing.
    ''' </summary>
    Private ReadOnly lblConectadoA As New Label()
    Private ReadOnly pestanas As New TabControl()

    ' --- Servicio contratado ---
    Private ReadOnly chkHabilitado As New CheckBox()
    Private ReadOnly txtServicioUrl As New TextBox()
    ''' <summary>
    ''' Always emptied by Cargar; whatever is typed here goes to the server untrimmed as NuevaClave.
    ''' </summary>
    Private ReadOnly txtClave As New TextBox()
    Private ReadOnly lblClaveNota As New Label()
    Private ReadOnly btnProbar As New Button()

    ' --- Respaldo programado ---
    Private ReadOnly lblRespaldoCompleto As New Label() ' respaldo completo (imagenes y logos), no es alternable
    Private ReadOnly txtHorarios As New TextBox()
    Private ReadOnly lblHorariosNota As New Label()
    Private ReadOnly lblUltimoRespaldo As New Label()
    Private ReadOnly btnRespaldarAhora As New Button()

    ' --- Copia local ---
    Private ReadOnly txtCarpetaLocal As New TextBox()
    ''' <summary>
    ''' Limited to 1–365; Cargar clamps the server value into this range before assigning it.
    ''' </summary>
    Private ReadOnly numConservar As New NumericUpDown()

    ' --- Estado ---
    Private ReadOnly lblEstadoTitulo As New Label()
    Private ReadOnly lblEstadoVigencia As New Label()
    Private ReadOnly lblEstadoCuota As New Label()
    ''' <summary>
    ''' Maximum is set to 100, so CargarEstado writes the used quota as a whole percentage.
    ''' </summary>
    Private ReadOnly barraCuota As New ProgressBar()
    Private ReadOnly btnActualizarEstado As New Button()

    ' --- Bitacora ---
    Private ReadOnly dtpDesde As New DateTimePicker()
    Private ReadOnly dtpHasta As New DateTimePicker()
    Private ReadOnly gridBitacora As New DataGridView()
    Private ReadOnly txtDetalle As New TextBox()

#End Region

    ' Saber si hay clave guardada permite aceptar que el campo viaje vacio.
    Private claveConfiguradaAlCargar As Boolean = False

    ''' <summary>
    ''' Construir must run before the loads, because Cargar, CargarEstado and CargarBitacora write
    ''' into controls and read the date pickers that Construir sets up.
    ''' </summary>
    Public Sub New()
        Text = "Configuracion de BD y respaldo"
        Width = 1180
        Height = 800
        MinimumSize = New Size(1000, 700)
        StartPosition = FormStartPosition.CenterScreen
        Construir()
        Cargar()
        CargarEstado()
        CargarBitacora()
        ' Runs after every control has been built and filled.
        TemaVisual.AplicarTema(Me)
        ' RecargarTodo is handed to CambiosEnVivo.SoloF5 as the callback for refreshing this
        ' window.
        CambiosEnVivo.SoloF5(Me, AddressOf RecargarTodo)
    End Sub

    ' Recarga todo lo que muestra la pantalla.
    Private Sub RecargarTodo()
        ' A reload overwrites every field with server values and empties the key field, so edits
        ' that were not saved are lost.
        Cargar()
        CargarEstado()
        CargarBitacora()
    End Sub

#Region "Construccion"

    Private Sub Construir()
        ' Encabezado: en que servidor se conecto la pantalla
        lblConectadoA.SetBounds(24, 16, 1100, 20)
        lblConectadoA.ForeColor = Color.Gray
        lblConectadoA.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblConectadoA)

        ' Leaves 44 px at the top for the server header and 66 px at the bottom for the footer
        ' buttons, which ConstruirPie places 56 px above the bottom with a height of 36.
        pestanas.SetBounds(16, 44, ClientSize.Width - 32, ClientSize.Height - 44 - 66)
        pestanas.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(pestanas)

        ' Tab order matters to the user: settings first, log second.
        ConstruirConfiguracion(UiHelpers.NuevaPestana(pestanas, "Configuracion"))
        ConstruirBitacora(UiHelpers.NuevaPestana(pestanas, "Bitacora"))
        ConstruirPie()
    End Sub

    Private Sub ConstruirConfiguracion(pagina As TabPage)
        ConstruirServicio(pagina)
        ConstruirProgramado(pagina)
        ConstruirLocal(pagina)
        ConstruirEstado(pagina)
    End Sub

    Private Sub ConstruirServicio(pagina As TabPage)
        Dim grupo = New GroupBox() With {.Text = "Servicio contratado (checasync)",
                                         .Left = 16, .Top = 12, .Width = 580, .Height = 250}
        grupo.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        pagina.Controls.Add(grupo)

        chkHabilitado.Text = "Subir el respaldo a la nube"
        chkHabilitado.AutoSize = True
        chkHabilitado.SetBounds(20, 28, 420, 24)
        grupo.Controls.Add(chkHabilitado)

        UiHelpers.AgregarCampo(grupo, "URL del servicio", 20, 70, txtServicioUrl, 380, 24, 130)
        UiHelpers.AgregarCampo(grupo, "Clave de instalacion", 20, 108, txtClave, 300, 24, 130)
        ' Masks the typed key; Cargar never puts a saved key here anyway.
        txtClave.PasswordChar = "*"c
        lblClaveNota.SetBounds(155, 136, 400, 44)
        lblClaveNota.ForeColor = Color.Gray
        lblClaveNota.Font = New Font(Font.FontFamily, 8.0F)
        grupo.Controls.Add(lblClaveNota)

        Dim lblNota = New Label() With {.Text = "El equipo se da de alta en el panel y la clave se muestra una sola vez." & vbCrLf &
                                                "Las llaves del bucket no se capturan aqui: nunca salen del servidor de respaldos.",
                                        .Left = 20, .Top = 178, .Width = 540, .Height = 30,
                                        .ForeColor = Color.Gray,
                                        .Font = New Font(Font.FontFamily, 8.0F)}
        grupo.Controls.Add(lblNota)

        btnProbar.Text = "Probar servicio"
        btnProbar.SetBounds(20, 210, 160, 32)
        ' Probar sends the values currently on screen without saving them.
        AddHandler btnProbar.Click, AddressOf Probar
        grupo.Controls.Add(btnProbar)
    End Sub

    Private Sub ConstruirProgramado(pagina As TabPage)
        Dim grupo = New GroupBox() With {.Text = "Respaldo programado",
                                         .Left = 612, .Top = 12, .Width = 500, .Height = 250}
        grupo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(grupo)

        lblRespaldoCompleto.Text = "El respaldo incluye siempre imagenes y logos (respaldo completo)."
        lblRespaldoCompleto.AutoSize = True
        lblRespaldoCompleto.ForeColor = SystemColors.GrayText
        lblRespaldoCompleto.SetBounds(20, 28, 420, 24)
        grupo.Controls.Add(lblRespaldoCompleto)

        ' The text is sent trimmed as Horarios; this window does not check the HH:mm list itself.
        UiHelpers.AgregarCampo(grupo, "Horarios", 20, 70, txtHorarios, 300, 24, 90)
        lblHorariosNota.Text = "HH:mm separados por coma (ej. 02:00,14:00). Hora del servidor." & vbCrLf &
                               "Si el servidor no estaba prendido a esa hora, el respaldo se hace al volver."
        lblHorariosNota.SetBounds(115, 98, 370, 32)
        lblHorariosNota.ForeColor = Color.Gray
        lblHorariosNota.Font = New Font(Font.FontFamily, 8.0F)
        grupo.Controls.Add(lblHorariosNota)

        lblUltimoRespaldo.Text = "Ultimo respaldo: (nunca)"
        lblUltimoRespaldo.SetBounds(20, 150, 450, 20)
        grupo.Controls.Add(lblUltimoRespaldo)

        Dim lblFormato = New Label() With {.Text = "Formato custom de pg_dump (.backup): ya viene comprimido y se restaura por partes.",
                                           .Left = 20, .Top = 176, .Width = 460, .Height = 20,
                                           .ForeColor = Color.Gray,
                                           .Font = New Font(Font.FontFamily, 8.0F)}
        grupo.Controls.Add(lblFormato)

        btnRespaldarAhora.Text = "Respaldar ahora"
        btnRespaldarAhora.SetBounds(20, 210, 160, 32)
        ' RespaldarAhora saves the settings on its own before starting the backup.
        AddHandler btnRespaldarAhora.Click, AddressOf RespaldarAhora
        grupo.Controls.Add(btnRespaldarAhora)
    End Sub

    Private Sub ConstruirLocal(pagina As TabPage)
        Dim grupo = New GroupBox() With {.Text = "Copia local (en el servidor)",
                                         .Left = 16, .Top = 274, .Width = 1096, .Height = 110}
        grupo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(grupo)

        UiHelpers.AgregarCampo(grupo, "Carpeta", 20, 32, txtCarpetaLocal, 620, 24, 90)
        txtCarpetaLocal.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right

        ' Setting Minimum to 1 also raises the control's default Value of 0 to 1.
        numConservar.Minimum = 1D
        numConservar.Maximum = 365D
        UiHelpers.AgregarCampo(grupo, "Conservar", 760, 32, numConservar, 70, 24, 80)

        ' The default folder shown comes from RespaldoNubePos, so the hint matches whatever that
        ' constant holds.
        Dim lblNota = New Label() With {.Text = "Ruta del SERVIDOR, no de esta maquina. Se guardan las N copias mas recientes y las anteriores se borran solas." & vbCrLf &
                                               "Vacia = " & RespaldoNubePos.CarpetaLocalPorDefecto,
                                        .Left = 20, .Top = 64, .Width = 1050, .Height = 34,
                                        .ForeColor = Color.Gray,
                                        .Font = New Font(Font.FontFamily, 8.0F)}
        lblNota.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblNota)
    End Sub

    Private Sub ConstruirEstado(pagina As TabPage)
        Dim grupo = New GroupBox() With {.Text = "Estado del servicio",
                                         .Left = 16, .Top = 394, .Width = 1096, .Height = 190}
        grupo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pagina.Controls.Add(grupo)

        lblEstadoTitulo.SetBounds(20, 32, 800, 22)
        lblEstadoTitulo.Font = New Font(Font, FontStyle.Bold)
        lblEstadoTitulo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblEstadoTitulo)

        lblEstadoVigencia.SetBounds(20, 60, 800, 22)
        lblEstadoVigencia.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblEstadoVigencia)

        lblEstadoCuota.SetBounds(20, 88, 800, 22)
        lblEstadoCuota.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblEstadoCuota)

        barraCuota.SetBounds(20, 116, 700, 18)
        barraCuota.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        barraCuota.Maximum = 100
        grupo.Controls.Add(barraCuota)

        btnActualizarEstado.Text = "Actualizar estado"
        btnActualizarEstado.SetBounds(20, 148, 160, 32)
        ' The same method runs at startup, after saving and after a backup.
        AddHandler btnActualizarEstado.Click, Sub() CargarEstado()
        grupo.Controls.Add(btnActualizarEstado)
    End Sub

    Private Sub ConstruirBitacora(pagina As TabPage)
        Dim lblDel = New Label() With {.Text = "Del", .Left = 16, .Top = 20, .Width = 30, .AutoSize = True}
        pagina.Controls.Add(lblDel)

        dtpDesde.Format = DateTimePickerFormat.Short
        dtpDesde.SetBounds(48, 16, 120, 24)
        ' The log opens on the last 30 days, from Today minus 30 through Today.
        dtpDesde.Value = Date.Today.AddDays(-30)
        pagina.Controls.Add(dtpDesde)

        Dim lblAl = New Label() With {.Text = "al", .Left = 176, .Top = 20, .Width = 20, .AutoSize = True}
        pagina.Controls.Add(lblAl)

        dtpHasta.Format = DateTimePickerFormat.Short
        dtpHasta.SetBounds(200, 16, 120, 24)
        dtpHasta.Value = Date.Today
        pagina.Controls.Add(dtpHasta)

        Dim btnConsultar = New Button()
        btnConsultar.Text = "Consultar"
        btnConsultar.Left = 336
        btnConsultar.Top = 15
        btnConsultar.Width = 110
        btnConsultar.Height = 26
        AddHandler btnConsultar.Click, Sub() CargarBitacora()
        pagina.Controls.Add(btnConsultar)

        ' Sized from the tab page at build time, leaving 130 px below for the detail box placed 72
        ' px above the page bottom; the anchors keep both in place on resize.
        gridBitacora.SetBounds(16, 52, pagina.Width - 32, pagina.Height - 52 - 130)
        gridBitacora.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        gridBitacora.ReadOnly = True
        gridBitacora.AllowUserToAddRows = False
        gridBitacora.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        gridBitacora.MultiSelect = False
        ' Every change of the current row refreshes the detail box below the grid.
        AddHandler gridBitacora.SelectionChanged, AddressOf MostrarDetalle
        pagina.Controls.Add(gridBitacora)

        txtDetalle.SetBounds(16, pagina.Height - 72, pagina.Width - 32, 60)
        txtDetalle.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtDetalle.Multiline = True
        txtDetalle.ReadOnly = True
        txtDetalle.ScrollBars = ScrollBars.Vertical
        pagina.Controls.Add(txtDetalle)
    End Sub

    Private Sub ConstruirPie()
        Dim btnGuardar = New Button()
        btnGuardar.Text = "Guardar"
        btnGuardar.Left = 16
        ' Position is computed once from the initial client height; the bottom anchor keeps the
        ' button at the same distance from the bottom as the window resizes.
        btnGuardar.Top = ClientSize.Height - 56
        btnGuardar.Width = 120
        btnGuardar.Height = 36
        btnGuardar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.Add(btnGuardar)

        Dim btnCerrar = New Button()
        btnCerrar.Text = "Cerrar"
        btnCerrar.Left = 146
        btnCerrar.Top = ClientSize.Height - 56
        btnCerrar.Width = 120
        btnCerrar.Height = 36
        btnCerrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnCerrar.Click, Sub() Close()
        Controls.Add(btnCerrar)
    End Sub

#End Region

#Region "Carga"

    Private Sub Cargar()
        ' Returns Nothing when the settings cannot be read, in which case every field, the header
        ' and the key flag keep their previous values.
        Dim dto = ClienteApi.ObtenerConfigRespaldoNube()
        If dto Is Nothing Then Return

        lblConectadoA.Text = "Servidor conectado a: " & dto.ServidorConectadoA

        chkHabilitado.Checked = dto.Habilitado
        txtServicioUrl.Text = dto.ServicioUrl
        txtHorarios.Text = dto.Horarios
        txtCarpetaLocal.Text = dto.LocalCarpeta
        ' Clamps the server value into 1–365 so assigning Value cannot throw, e.g. 0 becomes 1,
        ' 500 becomes 365 and 30 stays 30.
        numConservar.Value = Math.Min(numConservar.Maximum, Math.Max(numConservar.Minimum, CDec(dto.LocalConservar)))

        ' An empty UltimoRespaldo shows "(nunca)"; otherwise day/month/year with 24‑hour time.
        lblUltimoRespaldo.Text = "Ultimo respaldo: " &
            If(dto.UltimoRespaldo.HasValue, dto.UltimoRespaldo.Value.ToString("dd/MM/yyyy HH:mm"), "(nunca)")

        ' Nunca se regresa la clave: se deja el campo vacio y se avisa si ya hay una.
        claveConfiguradaAlCargar = dto.ClaveConfigurada
        ' Clearing the field makes an untouched save send an empty key, which together with
        ' ClaveConfigurada tells the server to keep the stored one.
        txtClave.Text = ""
        lblClaveNota.Text = If(dto.ClaveConfigurada,
            "Ya hay una clave guardada. Dejala vacia para conservarla, o escribe una nueva para reemplazarla.",
            "Sin clave de instalacion todavia.")
    End Sub

    Private Sub CargarBitacora()
        Try
            ' .Date drops the time of day from both pickers, so the range is sent as whole days.
            Dim tbl = ClienteApi.ObtenerBitacoraRespaldo(dtpDesde.Value.Date, dtpHasta.Value.Date)
            ' Bound before the Nothing check so an empty result also clears the previous rows.
            gridBitacora.DataSource = tbl
            If tbl Is Nothing Then Return

            ' These columns are only hidden, not removed, because MostrarDetalle still reads them
            ' from the current row.
            For Each col In {("id", ""), ("mensaje", ""), ("archivo", ""), ("objeto", "")}
                If gridBitacora.Columns.Contains(col.Item1) Then gridBitacora.Columns(col.Item1).Visible = False
            Next
            For Each h In {("inicio", "Inicio"), ("fin", "Fin"), ("disparador", "Disparo"),
                           ("horario", "Horario"), ("resultado", "Resultado"), ("mb", "MB"),
                           ("base_datos", "Base"), ("equipo", "Equipo")}
                ' Columns the server did not send are skipped, so a shorter table does not throw.
                If gridBitacora.Columns.Contains(h.Item1) Then gridBitacora.Columns(h.Item1).HeaderText = h.Item2
            Next

            ' Colors must be applied after binding, because each row's style is set on the rows
            ' just created.
            PintarResultados()
            ' Called directly because binding a new table does not guarantee a SelectionChanged,
            ' and the detail box would otherwise show the previous row.
            MostrarDetalle(Nothing, EventArgs.Empty)
        Catch ex As Exception
            MessageBox.Show("No se pudo cargar la bitacora: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub PintarResultados()
        If Not gridBitacora.Columns.Contains("resultado") Then Return
        For Each fila As DataGridViewRow In gridBitacora.Rows
            ' Matching is exact and case-sensitive; a DBNull or any other value becomes a string
            ' that matches no case and keeps the default color.
            Select Case Convert.ToString(fila.Cells("resultado").Value)
                Case "EXITO" : fila.DefaultCellStyle.ForeColor = Color.FromArgb(0, 110, 0)
                Case "PENDIENTE" : fila.DefaultCellStyle.ForeColor = Color.DarkOrange
                Case "ERROR" : fila.DefaultCellStyle.ForeColor = Color.Firebrick
                Case "OMITIDO" : fila.DefaultCellStyle.ForeColor = Color.Gray
                Case "EN_PROCESO" : fila.DefaultCellStyle.ForeColor = Color.SteelBlue
            End Select
        Next
    End Sub

    Private Sub MostrarDetalle(sender As Object, e As EventArgs)
        ' With no rows, CurrentRow is Nothing and the detail box is just emptied.
        If gridBitacora.CurrentRow Is Nothing OrElse gridBitacora.CurrentRow.IsNewRow Then
            txtDetalle.Text = ""
            Return
        End If
        Dim partes = New List(Of String)
        For Each col In {"mensaje", "archivo", "objeto"}
            If gridBitacora.Columns.Contains(col) Then
                Dim v = Convert.ToString(gridBitacora.CurrentRow.Cells(col).Value)
                ' The message is shown alone and the others with their column name, e.g. mensaje
                ' "Sin espacio", archivo "a.backup" and a blank objeto give two lines: "Sin
                ' espacio" and "archivo: a.backup".
                If Not String.IsNullOrWhiteSpace(v) Then partes.Add(If(col = "mensaje", v, col & ": " & v))
            End If
        Next
        txtDetalle.Text = String.Join(vbCrLf, partes)
    End Sub

    Private Sub CargarEstado()
        ' The button stays disabled while the request runs; Finally re-enables it and resets the
        ' cursor on every exit path, including the early Returns.
        Cursor.Current = Cursors.WaitCursor
        btnActualizarEstado.Enabled = False
        Try
            Dim estado = ClienteApi.ObtenerEstadoRespaldoNube()
            ' Nothing means the request itself failed; Consultado False means the server answered
            ' but could not check the service, and its Mensaje explains why.
            If estado Is Nothing Then
                lblEstadoTitulo.Text = "No se pudo consultar el estado del servicio."
                lblEstadoTitulo.ForeColor = Color.Gray
                lblEstadoVigencia.Text = ""
                lblEstadoCuota.Text = ""
                barraCuota.Value = 0
                Return
            End If

            If Not estado.Consultado Then
                lblEstadoTitulo.Text = "Sin consultar: " & estado.Mensaje
                lblEstadoTitulo.ForeColor = Color.Gray
                lblEstadoVigencia.Text = ""
                lblEstadoCuota.Text = ""
                barraCuota.Value = 0
                Return
            End If

            lblEstadoTitulo.Text = If(estado.Activo, "Servicio activo", "Servicio NO activo") &
                " · Cliente: " & estado.Cliente & " · Equipo: " & estado.Equipo
            lblEstadoTitulo.ForeColor = If(estado.Activo, Color.FromArgb(0, 120, 0), Color.Firebrick)

            Dim vig = If(estado.Vence.HasValue,
                "Vigente hasta: " & estado.Vence.Value.ToString("dd/MM/yyyy"),
                "Sin fecha de vencimiento capturada.")
            If estado.Vence.HasValue Then
                ' Whole days between today and the expiry date, e.g. expiry two days ago gives -2,
                ' "VENCIDO hace 2 dia(s)" in red; 0 gives "vence HOY"; 1–30 days show orange, and
                ' more than 30 the normal color.
                Dim dias = CInt(Math.Floor((estado.Vence.Value.Date - Date.Today).TotalDays))
                vig &= If(dias < 0, "  ·  VENCIDO hace " & Math.Abs(dias) & " dia(s)",
                       If(dias = 0, "  ·  vence HOY", "  ·  faltan " & dias & " dia(s)"))
                lblEstadoVigencia.ForeColor = If(dias < 0, Color.Firebrick,
                    If(dias <= 30, Color.DarkOrange, SystemColors.ControlText))
            Else
                lblEstadoVigencia.ForeColor = SystemColors.ControlText
            End If
            ' The server message is appended only when the service is inactive and the message is
            ' not empty.
            lblEstadoVigencia.Text = vig & If(estado.Activo OrElse estado.Mensaje = "", "", "   " & estado.Mensaje)

            lblEstadoCuota.Text = "Cuota: " & FormatoMB(estado.UsadoBytes) & " usados de " &
                FormatoMB(estado.CuotaBytes) & "  ·  " & FormatoMB(estado.DisponibleBytes) & " libres" &
                "  ·  maximo por archivo: " & FormatoMB(estado.MaxArchivoBytes)
            ' Skipping a quota of zero avoids dividing by zero, whose Infinity or NaN result CInt
            ' could not convert.
            If estado.CuotaBytes > 0 Then
                ' Percentage rounded and capped at 100, e.g. 750 MB used of 1000 MB gives 75, and
                ' use above the quota still shows 100; Math.Max keeps a negative result out of the
                ' bar.
                Dim pct = CInt(Math.Min(100.0, Math.Round(estado.UsadoBytes * 100.0 / estado.CuotaBytes)))
                barraCuota.Value = Math.Max(0, pct)
            Else
                barraCuota.Value = 0
            End If
        Catch ex As Exception
            ' Only the title changes here; the other labels and the bar keep what the previous
            ' successful check showed.
            lblEstadoTitulo.Text = "No se pudo consultar el estado: " & ex.Message
            lblEstadoTitulo.ForeColor = Color.Gray
        Finally
            btnActualizarEstado.Enabled = True
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Shared Function FormatoMB(bytes As Long) As String
        ' 1048576 is 1024 × 1024, so 1572864 bytes become 1.5 with one decimal, using the current
        ' culture's separators.
        Return (bytes / 1048576.0).ToString("N1") & " MB"
    End Function

#End Region

#Region "Acciones"

    ''' <summary>
    ''' Every text field is trimmed except the key, which is sent exactly as typed; IncluirLobs is
    ''' always True and the key flag comes from the last Cargar.
    ''' </summary>
    Private Function ArmarDto() As RespaldoNubePos.RespaldoNubeConfigDTO
        Return New RespaldoNubePos.RespaldoNubeConfigDTO() With {
            .Habilitado = chkHabilitado.Checked,
            .ServicioUrl = txtServicioUrl.Text.Trim(),
            .NuevaClave = txtClave.Text,
            .ClaveConfigurada = claveConfiguradaAlCargar,
            .IncluirLobs = True, ' el respaldo programado siempre es completo (imagenes y logos)
            .Horarios = txtHorarios.Text.Trim(),
            .LocalCarpeta = txtCarpetaLocal.Text.Trim(),
            .LocalConservar = CInt(numConservar.Value)
        }
    End Function

    ''' <summary>
    ''' True when the URL is blank, or when the key field is blank and no key was saved at the last
    ''' load, e.g. a blank key with a key already saved passes.
    ''' </summary>
    Private Function FaltaLoMinimo() As Boolean
        Return String.IsNullOrWhiteSpace(txtServicioUrl.Text) OrElse
               (String.IsNullOrWhiteSpace(txtClave.Text) AndAlso Not claveConfiguradaAlCargar)
    End Function

    Private Sub Probar(sender As Object, e As EventArgs)
        If FaltaLoMinimo() Then
            MessageBox.Show("Captura la URL del servicio y la clave de instalacion antes de probar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Cursor.Current = Cursors.WaitCursor
        btnProbar.Enabled = False
        Try
            ' The server tests the values on screen; nothing is saved, and Exito only picks the
            ' message icon.
            Dim resp = ClienteApi.ProbarConexionRespaldoNube(ArmarDto())
            MessageBox.Show(resp.Mensaje, "Probar servicio", MessageBoxButtons.OK,
                If(resp.Exito, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            MessageBox.Show("Error al probar el servicio: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            btnProbar.Enabled = True
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Sub RespaldarAhora(sender As Object, e As EventArgs)
        ' Anything other than Yes, including closing the dialog, cancels before any save or
        ' backup.
        If MessageBox.Show("Se va a generar un respaldo completo de la base de datos ahora, " &
                           "y a subirlo si el servicio esta contratado. Puede tardar segun el tamano de la BD. ¿Continuar?",
                           Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' La configuracion se manda completa antes de disparar el respaldo
        ' (no se requiere un boton Guardar previo).
        Try
            ' Unlike Guardar, no FaltaLoMinimo check runs before this save, and a failed save
            ' stops the backup from starting.
            ClienteApi.GuardarConfigRespaldoNube(ArmarDto())
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar la configuracion antes de respaldar: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        Cursor.Current = Cursors.WaitCursor
        btnRespaldarAhora.Enabled = False
        Try
            ' The call blocks this window until the server answers, which can take as long as the
            ' backup itself.
            Dim resp = ClienteApi.EjecutarRespaldoNube()
            ' Reloads before showing the result so the last-backup label, the status and the new
            ' log row are already visible; this also empties the key field.
            RecargarTodo()
            MessageBox.Show(resp.Mensaje, "Respaldar ahora", MessageBoxButtons.OK,
                If(resp.Exito, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            MessageBox.Show("Error al respaldar: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            btnRespaldarAhora.Enabled = True
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' The URL and key are required only when cloud upload is checked, so a disabled setup can
        ' be saved with both blank.
        If chkHabilitado.Checked AndAlso FaltaLoMinimo() Then
            MessageBox.Show("Para subir el respaldo a la nube hacen falta la URL del servicio y la clave de instalacion.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ClienteApi.GuardarConfigRespaldoNube(ArmarDto())
            MessageBox.Show("Configuracion guardada.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Recarga para reflejar la clave guardada y dejar el campo vacio.
            Cargar()
            ' Status is refreshed too, since a new URL or key can change what the service reports.
            CargarEstado()
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar la configuracion: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

End Class
