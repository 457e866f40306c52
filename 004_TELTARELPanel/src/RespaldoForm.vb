' Edits the backup settings kept in a PostgreSQL settings row and shows the recent backup log,
' with the whole window laid out in code. The constructor stores the connection data, builds the
' controls with the Construir methods and then calls Cargar. Cargar opens one connection and fills
' the settings fields, the list of other databases on the server and the log grid. Guardar checks
' and normalizes the fields, makes sure the settings row with id 1 exists and updates it, then
' reloads. RespaldarAhora asks a local HTTP service on the given API port to run a backup, then
' reloads to show the result.
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Npgsql

Partial Public Class RespaldoForm

    ''' <summary>
    ''' Connection data used as given by CadenaConexion; only the database name is normalized, in
    ''' the constructor.
    ''' </summary>
    Private ReadOnly host, puerto, usuario, password, baseDatos As String
    ''' <summary>
    ''' Port of the local HTTP service that RespaldarAhora posts to on 127.0.0.1.
    ''' </summary>
    Private ReadOnly puertoApi As Integer

    ''' <summary>
    ''' True when the stored key column is non-empty, as read by CargarConfiguracion. It lets
    ''' Guardar accept an empty key box while upload is enabled, since an empty box leaves the
    ''' stored key as it is.
    ''' </summary>
    Private claveYaGuardada As Boolean = False

    Public Sub New(host As String, puerto As String, usuario As String,
                   password As String, baseDatos As String, puertoApi As Integer)
        ' Registered first, so OjoContrasena.Aplicar runs with this form each time the Shown event
        ' fires, after the controls below exist.
        AddHandler Shown, Sub() OjoContrasena.Aplicar(Me)
        Me.host = host
        Me.puerto = puerto
        Me.usuario = usuario
        Me.password = password
        ' A Nothing name becomes an empty string, so the single check in Cargar covers both a
        ' missing and a blank name. The trimmed value also feeds the title and the duplicate check
        ' in BasesExtraLimpias.
        Me.baseDatos = (If(baseDatos, "")).Trim()
        Me.puertoApi = puertoApi

        Text = "TELTAREL Agrícola · Respaldo de la instalacion — " & Me.baseDatos
        Width = 1000
        Height = 720
        MinimumSize = New Size(880, 640)
        StartPosition = FormStartPosition.CenterScreen

        ' Construir must run before Cargar, because Cargar writes into these controls and relies
        ' on the range that ConstruirLocal sets on numConservar.
        Construir()
        Cargar()
    End Sub

    ''' <summary>
    ''' Pooling is off, so every Using block opens and closes a real connection. The search path
    ''' makes the unqualified sis_ table names resolve in schema global first, then in public. Each
    ''' command may run up to 60 seconds.
    ''' </summary>
    Private Function CadenaConexion() As String
        Return $"Host={host};Port={puerto};Database={baseDatos};Username={usuario};Password={password};" &
               "SSL Mode=Disable;Pooling=false;Command Timeout=60;Search Path=global,public;"
    End Function

    Private Sub Construir()
        Dim lblIntro As New Label() With {
            .Text = "La copia local se hace SIEMPRE, aunque no haya servicio de nube contratado ni internet: " &
                    "es lo unico que queda en un apagon, y es el archivo desde el que se reintenta la subida.",
            .Left = 16, .Top = 12, .Width = 950, .Height = 32,
            .ForeColor = SystemColors.GrayText,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(lblIntro)

        ConstruirLocal()
        ConstruirNube()
        ConstruirOtrasBases()
        ConstruirBitacora()
        ConstruirPie()
    End Sub

    Private Sub ConstruirLocal()
        Dim gb As New GroupBox() With {.Text = "Copia local y horarios", .Left = 16, .Top = 48, .Width = 470, .Height = 190}
        Controls.Add(gb)

        UiHelpers.AgregarCampo(gb, "Horarios", 16, 32, txtHorarios, 280, 24, 90, Nothing)
        Dim nota As New Label() With {
            .Text = "HH:mm separados por coma (ej. 02:00,14:00), hora del servidor." &
                    vbCrLf & "Si el servidor no estaba prendido a esa hora, se respalda al volver.",
            .Left = 110, .Top = 60, .Width = 340, .Height = 32,
            .ForeColor = SystemColors.GrayText, .Font = New Font(Font.FontFamily, 8)}
        gb.Controls.Add(nota)

        UiHelpers.AgregarCampo(gb, "Carpeta", 16, 100, txtCarpeta, 280, 24, 90, Nothing)

        ' The 1 to 365 range must be set before any value is assigned, because NumericUpDown
        ' throws when Value falls outside Minimum and Maximum; CargarConfiguracion clamps to these
        ' same bounds.
        numConservar.Minimum = 1
        numConservar.Maximum = 365
        UiHelpers.AgregarCampo(gb, "Conservar", 16, 140, numConservar, 70, 24, 90, Nothing)
        Dim lblDias As New Label() With {
            .Text = "copias; las anteriores se borran solas.",
            .Left = 192, .Top = 144, .Width = 260, .Height = 20,
            .ForeColor = SystemColors.GrayText, .Font = New Font(Font.FontFamily, 8)}
        gb.Controls.Add(lblDias)
    End Sub

    Private Sub ConstruirNube()
        Dim gb As New GroupBox() With {
            .Text = "Subir a la nube (servicio contratado en checasync)",
            .Left = 502, .Top = 48, .Width = 464, .Height = 190,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gb)

        chkHabilitado.Text = "Subir el respaldo a la nube"
        chkHabilitado.AutoSize = True
        chkHabilitado.SetBounds(16, 28, 380, 22)
        gb.Controls.Add(chkHabilitado)

        UiHelpers.AgregarCampo(gb, "URL del servicio", 16, 62, txtServicioUrl, 280, 24, 120, Nothing)
        UiHelpers.AgregarCampo(gb, "Clave del equipo", 16, 100, txtClave, 240, 24, 120, Nothing)
        ' The stored key is never shown; the box is only used to type a replacement.
        txtClave.PasswordChar = "*"c
        ' Its text is chosen in CargarConfiguracion according to claveYaGuardada.
        lblClaveNota.SetBounds(140, 128, 310, 32)
        lblClaveNota.ForeColor = SystemColors.GrayText
        lblClaveNota.Font = New Font(Font.FontFamily, 8)
        gb.Controls.Add(lblClaveNota)

        ' Text and color come from PintarVigencia.
        lblVigencia.SetBounds(16, 162, 430, 20)
        gb.Controls.Add(lblVigencia)
    End Sub

    Private Sub ConstruirOtrasBases()
        Dim gb As New GroupBox() With {
            .Text = "Otras bases de este servidor (se respaldan junto, cada una en su archivo)",
            .Left = 16, .Top = 248, .Width = 950, .Height = 86,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gb)

        UiHelpers.AgregarCampo(gb, "Bases", 16, 26, txtBasesExtra, 300, 24, 90, Nothing)
        ' Anchored only top-left so the field keeps its width while the list label to its right
        ' stretches with the window.
        txtBasesExtra.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        lblBasesDisponibles.SetBounds(420, 22, 510, 52)
        lblBasesDisponibles.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblBasesDisponibles.ForeColor = SystemColors.GrayText
        lblBasesDisponibles.Font = New Font(Font.FontFamily, 8)
        gb.Controls.Add(lblBasesDisponibles)

        Dim nota As New Label() With {
            .Text = "Separadas por coma. Ej.: el Kepler que el cliente sigue operando mientras migra.",
            .Left = 110, .Top = 54, .Width = 300, .Height = 28,
            .ForeColor = SystemColors.GrayText, .Font = New Font(Font.FontFamily, 8)}
        gb.Controls.Add(nota)
    End Sub

    Private Sub ConstruirBitacora()
        Dim gb As New GroupBox() With {
            .Text = "Ultimos respaldos", .Left = 16, .Top = 342, .Width = 950, .Height = 272,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(gb)

        lblUltimo.SetBounds(16, 24, 600, 20)
        gb.Controls.Add(lblUltimo)
        lblConteo.SetBounds(700, 24, 230, 20)
        lblConteo.TextAlign = ContentAlignment.MiddleRight
        lblConteo.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        gb.Controls.Add(lblConteo)

        ' The columns are not defined here; they come from the column aliases of the DataTable
        ' that CargarBitacora binds.
        grid.SetBounds(16, 50, 918, 206)
        grid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        gb.Controls.Add(grid)
    End Sub

    Private Sub ConstruirPie()
        ' Positions are computed from ClientSize after the constructor has set the 1000 by 720
        ' size. The Bottom anchor then keeps each button 52 pixels above the bottom edge as the
        ' window resizes.
        Dim btnGuardar As New Button() With {.Text = "Guardar", .Left = 16, .Top = ClientSize.Height - 52, .Width = 120, .Height = 34}
        btnGuardar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnGuardar.Click, AddressOf Guardar
        Controls.Add(btnGuardar)

        btnRespaldarAhora.Text = "Respaldar ahora"
        btnRespaldarAhora.SetBounds(146, ClientSize.Height - 52, 150, 34)
        btnRespaldarAhora.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnRespaldarAhora.Click, AddressOf RespaldarAhora
        Controls.Add(btnRespaldarAhora)

        Dim btnActualizar As New Button() With {.Text = "Actualizar", .Left = 306, .Top = ClientSize.Height - 52, .Width = 120, .Height = 34}
        btnActualizar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        ' Reloading overwrites every field from the database, so any unsaved edits are lost.
        AddHandler btnActualizar.Click, Sub() Cargar()
        Controls.Add(btnActualizar)

        Dim btnCerrar As New Button() With {.Text = "Cerrar", .Left = ClientSize.Width - 136, .Top = ClientSize.Height - 52, .Width = 120, .Height = 34}
        btnCerrar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        AddHandler btnCerrar.Click, Sub() Close()
        Controls.Add(btnCerrar)
    End Sub

    ' ===================================================================
    '  CARGA
    ' ===================================================================

    Private Sub Cargar()
        ' Without a database name no connection is attempted and the fields stay empty.
        If baseDatos = "" Then
            MessageBox.Show("Primero hay que capturar y guardar la base de datos en el panel.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Try
            ' The three loaders share one connection and run in this order. An exception in any of
            ' them skips the rest; for example, a missing settings table leaves the database list
            ' and the log unloaded.
            Using cn As New NpgsqlConnection(CadenaConexion())
                cn.Open()
                CargarConfiguracion(cn)
                CargarBasesDisponibles(cn)
                CargarBitacora(cn)
            End Using
        Catch ex As Exception
            MessageBox.Show("No se pudo leer la configuracion de respaldo:" & vbCrLf & ex.Message &
                            vbCrLf & vbCrLf &
                            "Si la base todavia no tiene las tablas, arranca el servicio una vez: las crea al iniciar.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub CargarConfiguracion(cn As NpgsqlConnection)
        ' COALESCE turns nulls into '' or 7 so the GetString and Int32 reads below do not meet
        ' DBNull. Columns 6 to 8 stay nullable and are checked with IsDBNull.
        Using cmd As New NpgsqlCommand(
            "SELECT respaldo_nube_habilitado, COALESCE(respaldo_nube_servicio_url,''), " &
            "COALESCE(respaldo_nube_clave,''), COALESCE(respaldo_nube_horarios,''), " &
            "COALESCE(respaldo_local_carpeta,''), COALESCE(respaldo_local_conservar,7), " &
            "respaldo_nube_ultimo_respaldo, respaldo_nube_vence, respaldo_nube_activo, " &
            "COALESCE(respaldo_bases_extra,'') FROM sis_config_respaldo WHERE id=1", cn)
            Using dr = cmd.ExecuteReader()
                ' With no row for id 1, only this label changes and the other controls keep their
                ' previous contents; Guardar creates the row.
                If Not dr.Read() Then
                    lblUltimo.Text = "Todavia no hay configuracion de respaldo en esta base."
                    Return
                End If
                chkHabilitado.Checked = Convert.ToBoolean(dr.GetValue(0))
                txtServicioUrl.Text = dr.GetString(1)
                ' Only the presence of a key is loaded, never the key itself. The box is cleared
                ' so that saving without typing keeps the stored key.
                claveYaGuardada = (dr.GetString(2) <> "")
                txtClave.Text = ""
                lblClaveNota.Text = If(claveYaGuardada,
                    "Ya hay una clave guardada. Dejala vacia para conservarla.",
                    "Sin clave de instalacion todavia.")
                txtHorarios.Text = dr.GetString(3)
                txtCarpeta.Text = dr.GetString(4)
                ' Clamps the stored count into the control's range: 0 becomes 1, 500 becomes 365,
                ' and a null arrives as 7 through COALESCE.
                numConservar.Value = Math.Min(numConservar.Maximum, Math.Max(numConservar.Minimum, Convert.ToInt32(dr.GetValue(5))))
                txtBasesExtra.Text = dr.GetString(9)
                lblUltimo.Text = "Ultimo respaldo: " & If(dr.IsDBNull(6), "(nunca)", dr.GetDateTime(6).ToString("dd/MM/yyyy HH:mm"))
                ' The CType to a nullable is needed because If with a bare Nothing would give
                ' DateTime's default value instead of an empty nullable, and HasValue would then
                ' be true in PintarVigencia.
                PintarVigencia(If(dr.IsDBNull(7), CType(Nothing, DateTime?), dr.GetDateTime(7)),
                               If(dr.IsDBNull(8), CType(Nothing, Boolean?), Convert.ToBoolean(dr.GetValue(8))))
            End Using
        End Using
    End Sub

    Private Sub PintarVigencia(vence As DateTime?, activo As Boolean?)
        ' Reads the checkbox, so it must be called after the checkbox has been loaded; when upload
        ' is off the label is blanked.
        If Not chkHabilitado.Checked Then
            lblVigencia.Text = ""
            Return
        End If
        ' An explicit inactive result wins over any date. A null, meaning never checked, falls
        ' through to the date checks.
        If activo.HasValue AndAlso Not activo.Value Then
            lblVigencia.Text = "Servicio NO activo segun la ultima consulta."
            lblVigencia.ForeColor = Color.Firebrick
            Return
        End If
        If Not vence.HasValue Then
            lblVigencia.Text = "Vigencia: sin consultar todavia."
            lblVigencia.ForeColor = SystemColors.GrayText
            Return
        End If
        ' Uses dates only, so the time of day is ignored. If the service expires two days before
        ' today, dias is -2 and the label reads "VENCIDO hace 2 dia(s)" in red.
        Dim dias As Integer = CInt(Math.Floor((vence.Value.Date - Date.Today).TotalDays))
        lblVigencia.Text = "Vigente hasta " & vence.Value.ToString("dd/MM/yyyy") &
                           If(dias < 0, "  ·  VENCIDO hace " & Math.Abs(dias) & " dia(s)",
                              If(dias = 0, "  ·  vence HOY", "  ·  faltan " & dias & " dia(s)"))
        ' Below 0 is red, 0 to 30 days is orange, and more than 30 is green; for example, 30 days
        ' left is orange and 31 is green.
        lblVigencia.ForeColor = If(dias < 0, Color.Firebrick, If(dias <= 30, Color.DarkOrange, Color.FromArgb(0, 110, 0)))
    End Sub

    Private Sub CargarBasesDisponibles(cn As NpgsqlConnection)
        Dim lista As New List(Of String)
        ' Lists every non-template database except postgres and the one connected to,
        ' alphabetically, with sizes from pg_size_pretty. The text is informational only;
        ' BasesExtraLimpias does not check names against it.
        Using cmd As New NpgsqlCommand(
            "SELECT datname, pg_size_pretty(pg_database_size(datname)) FROM pg_database " &
            "WHERE NOT datistemplate AND datname NOT IN ('postgres', current_database()) ORDER BY datname", cn)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    lista.Add(dr.GetString(0) & " (" & dr.GetString(1) & ")")
                End While
            End Using
        End Using
        lblBasesDisponibles.Text = If(lista.Count = 0,
            "No hay otras bases en este servidor.",
            "En este servidor: " & String.Join(", ", lista))
    End Sub

    Private Sub CargarBitacora(cn As NpgsqlConnection)
        Dim dt As New DataTable()
        ' The aliases become the grid's column names and headers, and "Resultado" and "Detalle"
        ' are looked up by name below. MB is bytes divided by 1048576, rounded to one decimal, so
        ' 157286400 bytes shows 150.0. Rows come newest first by id, at most 100.
        Using da As New NpgsqlDataAdapter(
            "SELECT to_char(inicio,'DD/MM/YYYY HH24:MI') AS ""Inicio"", " &
            "       COALESCE(base_datos,'') AS ""Base"", " &
            "       disparador AS ""Disparo"", COALESCE(horario,'') AS ""Horario"", " &
            "       resultado AS ""Resultado"", ROUND(bytes/1048576.0,1) AS ""MB"", " &
            "       COALESCE(mensaje,'') AS ""Detalle"" " &
            "FROM sis_respaldo_bitacora ORDER BY id DESC LIMIT 100", cn)
            da.Fill(dt)
        End Using
        grid.DataSource = dt
        lblConteo.Text = "Mostrando: " & dt.Rows.Count & " (los 100 mas recientes)"
        ' A FillWeight of 300 against the default 100 gives the Detalle column three times the
        ' share of the free width.
        If grid.Columns.Contains("Detalle") Then
            grid.Columns("Detalle").FillWeight = 300
        End If

        For Each fila As DataGridViewRow In grid.Rows
            ' Convert.ToString turns a DBNull cell into an empty string. Results not listed here
            ' keep the default text color.
            Select Case Convert.ToString(fila.Cells("Resultado").Value)
                Case "EXITO" : fila.DefaultCellStyle.ForeColor = Color.FromArgb(0, 110, 0)
                Case "PENDIENTE" : fila.DefaultCellStyle.ForeColor = Color.DarkOrange
                Case "ERROR" : fila.DefaultCellStyle.ForeColor = Color.Firebrick
                Case "OMITIDO" : fila.DefaultCellStyle.ForeColor = Color.Gray
                Case "EN_PROCESO" : fila.DefaultCellStyle.ForeColor = Color.SteelBlue
            End Select
        Next
    End Sub

    ' ===================================================================
    '  GUARDAR
    ' ===================================================================

    Private Function HorariosLimpios() As String
        ' Splits on commas and keeps only trimmed tokens that parse as two-digit hh:mm in the 0 to
        ' 23 hour range, in their original order and with duplicates kept. For example, "02:00,
        ' 14:30,25:00,abc" gives "02:00,14:30", and empty input gives an empty string.
        Dim lista As New List(Of String)
        For Each tok As String In txtHorarios.Text.Split(","c)
            Dim t As TimeSpan
            If TimeSpan.TryParseExact(tok.Trim(), "hh\:mm", Globalization.CultureInfo.InvariantCulture, t) Then
                lista.Add(tok.Trim())
            End If
        Next
        Return String.Join(",", lista)
    End Function

    ''' <summary>
    ''' Splits on commas, semicolons and spaces. It keeps names that start with a letter or
    ''' underscore, followed by up to 62 letters, digits or underscores, so at most 63 characters.
    ''' It drops the main database and case-insensitive repeats, keeping the first spelling. With
    ''' baseDatos "otra", "ventas; VENTAS, 9x,otra" gives "ventas". Rejected names are dropped
    ''' silently, unlike the schedules.
    ''' </summary>
    Private Function BasesExtraLimpias() As String
        Dim lista As New List(Of String)
        For Each tok As String In txtBasesExtra.Text.Split(New Char() {","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim b As String = tok.Trim()
            If Regex.IsMatch(b, "^[A-Za-z_][A-Za-z0-9_]{0,62}$") AndAlso
               Not b.Equals(baseDatos, StringComparison.OrdinalIgnoreCase) AndAlso
               Not lista.Contains(b, StringComparer.OrdinalIgnoreCase) Then
                lista.Add(b)
            End If
        Next
        Return String.Join(",", lista)
    End Function

    Private Sub Guardar(sender As Object, e As EventArgs)
        ' Upload needs a URL, and a typed key only when none is stored yet.
        If chkHabilitado.Checked AndAlso
           (txtServicioUrl.Text.Trim() = "" OrElse (txtClave.Text.Trim() = "" AndAlso Not claveYaGuardada)) Then
            MessageBox.Show("Para subir a la nube hacen falta la URL del servicio y la clave del equipo.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim hor As String = HorariosLimpios()
        ' Asks only when cleaning changed the trimmed text. No is the default button, and
        ' answering anything but Yes cancels the save before any database work.
        If txtHorarios.Text.Trim() <> "" AndAlso txtHorarios.Text.Trim() <> hor Then
            If MessageBox.Show("Algunos horarios no tienen el formato HH:mm y se van a descartar." & vbCrLf & vbCrLf &
                               "Quedaria: " & If(hor = "", "(ninguno)", hor) & vbCrLf & vbCrLf &
                               "¿Guardar asi?", Text, MessageBoxButtons.YesNo,
                               MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        End If

        Try
            Using cn As New NpgsqlConnection(CadenaConexion())
                cn.Open()
                ' Creates an empty id 1 row if it is missing, so the UPDATE below always has a row
                ' to change.
                Using c As New NpgsqlCommand("INSERT INTO sis_config_respaldo (id) VALUES (1) ON CONFLICT (id) DO NOTHING", cn)
                    c.ExecuteNonQuery()
                End Using
                Dim sql As String =
                    "UPDATE sis_config_respaldo SET respaldo_nube_habilitado=@hab, " &
                    "respaldo_nube_servicio_url=@url, respaldo_nube_horarios=@hor, " &
                    "respaldo_local_carpeta=@carpeta, respaldo_local_conservar=@conservar, " &
                    "respaldo_bases_extra=@extra"
                ' The key column enters the statement only when a key was typed; otherwise the
                ' stored value stays untouched. The same condition guards the @clave parameter, so
                ' placeholders and parameters always match.
                If txtClave.Text.Trim() <> "" Then sql &= ", respaldo_nube_clave=@clave"
                sql &= " WHERE id=1"
                Using cmd As New NpgsqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@hab", chkHabilitado.Checked)
                    ' Trailing slashes are removed, so a URL ending in "/api/" is stored ending in
                    ' "/api".
                    cmd.Parameters.AddWithValue("@url", txtServicioUrl.Text.Trim().TrimEnd("/"c))
                    cmd.Parameters.AddWithValue("@hor", hor)
                    cmd.Parameters.AddWithValue("@carpeta", txtCarpeta.Text.Trim())
                    cmd.Parameters.AddWithValue("@conservar", CInt(numConservar.Value))
                    cmd.Parameters.AddWithValue("@extra", BasesExtraLimpias())
                    ' Stores the value returned by Cifrado.Cifrar for the trimmed key, not the
                    ' typed text.
                    If txtClave.Text.Trim() <> "" Then cmd.Parameters.AddWithValue("@clave", Cifrado.Cifrar(txtClave.Text.Trim()))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            MessageBox.Show("Configuracion guardada. El servicio la toma en el siguiente ciclo (menos de un minuto).",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Reloading clears the key box and updates the key note and the validity line from
            ' what was just saved.
            Cargar()
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ===================================================================
    '  Respaldar ahora: se le pide al servicio local que haga el respaldo
    '  completo en este mismo equipo.
    ' ===================================================================

    Private Async Sub RespaldarAhora(sender As Object, e As EventArgs)
        If MessageBox.Show(
            "Se genera un respaldo completo ahora mismo (todas las empresas y las otras bases configuradas), " &
            "y se sube si el servicio esta contratado." & vbCrLf &
            "Puede tardar segun el tamano de la base. ¿Continuar?",
            Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' Disabling the button prevents a second request while this one is awaited; Finally
        ' restores both changes.
        Cursor.Current = Cursors.WaitCursor
        btnRespaldarAhora.Enabled = False
        Try
            ' The six-hour timeout covers the request staying open for the whole backup run.
            Using http As New Net.Http.HttpClient() With {.Timeout = TimeSpan.FromHours(6)}
                Dim contenido As New Net.Http.StringContent("{}", System.Text.Encoding.UTF8, "application/json")
                ' Posts an empty JSON object to the loopback address on puertoApi.
                Dim resp = Await http.PostAsync($"http://127.0.0.1:{puertoApi}/api/admin/respaldo-nube/ejecutar-local", contenido)
                Dim texto As String = Await resp.Content.ReadAsStringAsync()
                ' On a non-success status the response body is ignored and only the status code is
                ' shown.
                If Not resp.IsSuccessStatusCode Then
                    MessageBox.Show("El servidor no acepto la peticion (HTTP " & CInt(resp.StatusCode) & ")." & vbCrLf &
                                    "¿Esta corriendo el servicio, y es una version que ya trae esta funcion?",
                                    Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    ' Only a JSON true in "exito" counts as success; a missing field gives a
                    ' warning icon. A body that is not valid JSON throws, and the outer Catch
                    ' reports it.
                    Using doc As JsonDocument = JsonDocument.Parse(texto)
                        Dim exito As Boolean = False
                        Dim mensaje As String = ""
                        Dim el As JsonElement
                        If doc.RootElement.TryGetProperty("exito", el) Then exito = (el.ValueKind = JsonValueKind.True)
                        If doc.RootElement.TryGetProperty("mensaje", el) Then mensaje = el.GetString()
                        MessageBox.Show(mensaje, "Respaldar ahora", MessageBoxButtons.OK,
                                        If(exito, MessageBoxIcon.Information, MessageBoxIcon.Warning))
                    End Using
                End If
            End Using
            ' Reloading after the request shows the new log rows and the latest backup time, unless
            ' the window was closed while the backup ran.
            If Not IsDisposed Then Cargar()
        Catch ex As Exception
            ' Also catches connection failures, the timeout and JSON errors, and shows them
            ' without reloading.
            MessageBox.Show("No se pudo pedir el respaldo al servidor: " & ex.Message,
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            btnRespaldarAhora.Enabled = True
            Cursor.Current = Cursors.Default
        End Try
    End Sub

End Class
