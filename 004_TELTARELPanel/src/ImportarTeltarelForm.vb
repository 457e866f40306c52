' Drives importing a whole installation, or one company's schema, from another installation into
' this machine, reached either through a database connection or through an exported copy file.
' Choosing a source runs CambiarOrigen, which reads its companies and any local twin in the
' background and then hands over to CambiarEmpresa to check the selected company locally.
' PintarBotones turns the resulting fields (_origen, _leido, _empresas, _instalacionLocal,
' _estadoEmpresa, _ocupado) into the labels, enabled state and emphasis of the two action buttons.
' Both actions go through Correr, which runs the job off the UI thread, logs the outcome and
' re-reads the source so the panels show what the job left behind.
Partial Public Class ImportarTeltarelForm
    Inherits Form

    ' --- Identidad y permiso de recepción ---
    Private ReadOnly _identidad As IdentidadInstalacion.DatosIdentidad
    ''' <summary>
    ''' Read once in the constructor, so the reception mode chosen here decides which action buttons
    ''' exist for the whole life of the form; Motivo is shown only as explanation text in AlMostrar.
    ''' </summary>
    Private ReadOnly _recibe As (Recepcion As CopiasDeploy.Recepcion, Motivo As String)

    ' --- Estado ---
    Private _origen As ImportarTeltarel.Origen
    ''' <summary>
    ''' Set only after a successful read in CambiarOrigen; while False, both action buttons stay
    ''' disabled even though _origen may already be set.
    ''' </summary>
    Private _leido As Boolean          ' si ya leimos el origen y sabemos qué llevaba
    Private _empresas As New List(Of CopiasDeploy.Empresa)
    Private _instalacionLocal As String = ""
    ''' <summary>
    ''' Nothing until CambiarEmpresa has a fresh answer for the currently selected company; a stale
    ''' answer is never stored.
    ''' </summary>
    Private _estadoEmpresa As ImportarTeltarel.EstadoEmpresa
    ''' <summary>
    ''' While True, closing the form is refused and every input plus both action buttons are
    ''' disabled through Ocupado and PintarBotones.
    ''' </summary>
    Private _ocupado As Boolean

    ''' <summary>
    ''' Fuerte marks the action the situation calls for and Suave the other one; a disabled button
    ''' is painted silver instead of either.
    ''' </summary>
    Private Shared ReadOnly Fuerte As Color = Color.FromArgb(192, 57, 43)
    Private Shared ReadOnly Suave As Color = Color.FromArgb(120, 130, 140)

    Public Sub New()
        ' Both lookups run before Construir, because it decides button visibility from _recibe and
        ' paints the banner from _identidad.
        _identidad = IdentidadInstalacion.Leer()
        _recibe = CopiasDeploy.ComoRecibe()

        Text = "Importar desde otro TELTAREL"
        StartPosition = FormStartPosition.CenterParent
        Width = 1240
        Height = 800
        MinimumSize = New Size(1000, 640)
        Try
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try

        Construir()

        ' Source loading is deferred to Shown so the window is already on screen before the agenda
        ' is filled and the instructions are written.
        AddHandler Shown, Async Sub(s, ev)
                              Await AlMostrar()
                          End Sub
        ' Blocks closing while a background read or import is still running, so its continuation
        ' never touches a disposed form.
        AddHandler FormClosing, Sub(s, ev)
                                    If _ocupado Then
                                        ev.Cancel = True
                                        MessageBox.Show("Hay una importacion en curso. Espera a que termine.",
                                                        Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    End If
                                End Sub
    End Sub

    Private Sub Construir()
        lblIdentidad.SetBounds(0, 0, ClientSize.Width, 38)
        lblIdentidad.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Appends the client name after a separator only when one is set, so an empty client
        ' leaves just the environment word in the banner.
        Dim cl As String = If(_identidad.Cliente = "", "", "  ·  " & _identidad.Cliente)
        lblIdentidad.BackColor = If(_identidad.EsDesarrollo, Color.FromArgb(0, 150, 220), Color.FromArgb(0, 128, 80))
        lblIdentidad.Text = (If(_identidad.EsDesarrollo, "DESARROLLO", "PRODUCCIÓN") & cl)
        Controls.Add(lblIdentidad)

        Dim ancho = ClientSize.Width - 32

        ' ========== 1. De donde ==========
        Dim grpDe As New GroupBox() With {
            .Text = "De donde (el otro TELTAREL: su servidor por la red o la VPN del cliente, o un archivo)",
            .Left = 16, .Top = 52, .Width = ancho, .Height = 218,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpDe)

        UiHelpers.AgregarCampo(grpDe, "De la agenda", 15, 28, cboDeploy, 460, 24, 90, Nothing)
        btnArchivo.SetBounds(cboDeploy.Right + 12, 26, 200, 27)
        grpDe.Controls.Add(btnArchivo)

        UiHelpers.AgregarCampo(grpDe, "Nombre", 15, 62, txtNombre, 220, 24, 90, Nothing)
        UiHelpers.AgregarCampo(grpDe, "Servidor", 360, 62, txtServidor, 170, 24, 70, Nothing)
        UiHelpers.AgregarCampo(grpDe, "Puerto", 640, 62, txtPuerto, 60, 24, 50, Nothing)
        UiHelpers.AgregarCampo(grpDe, "Usuario", 15, 96, txtUsuario, 220, 24, 90, Nothing)
        UiHelpers.AgregarCampo(grpDe, "Contrasena", 360, 96, txtPassword, 170, 24, 70, Nothing)
        UiHelpers.AgregarCampo(grpDe, "Base", 640, 96, cboBase, 330, 24, 50, Nothing)
        btnConectar.SetBounds(cboBase.Right + 14, 94, 130, 27)

        ' Elegir la base remota conecta solo
        AddHandler cboBase.SelectionChangeCommitted, Sub(s, ev)
                                                         If TypeOf cboBase.SelectedItem Is ImportarTeltarel.BaseRemota Then
                                                             ' Deferred through BeginInvoke so that Conectar runs
                                                             ' after the combo has finished its selection change,
                                                             ' when the combo text matches the chosen item that
                                                             ' BaseElegida compares against; a typed base name
                                                             ' never triggers this.
                                                             BeginInvoke(New MethodInvoker(Async Sub() Await Conectar()))
                                                         End If
                                                     End Sub
        grpDe.Controls.Add(btnConectar)

        UiHelpers.AgregarCampo(grpDe, "Empresa", 15, 132, cboEmpresa, 460, 24, 90, Nothing)

        lblOrigen.SetBounds(15, 164, ancho - 30, 46)
        lblOrigen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grpDe.Controls.Add(lblOrigen)

        ' Every source-changing control funnels into CambiarOrigen, directly or through Conectar,
        ' so the source and its derived state are always replaced together.
        AddHandler cboDeploy.SelectionChangeCommitted, Async Sub(s, ev) Await ElegirDeLaAgenda()
        AddHandler btnArchivo.Click, AddressOf ElegirArchivo
        AddHandler btnConectar.Click, Async Sub(s, ev) Await Conectar()
        AddHandler cboEmpresa.SelectionChangeCommitted, Async Sub(s, ev) Await CambiarEmpresa()
        ' Enter in any field of the form triggers Conectar.
        AcceptButton = btnConectar

        ' ========== 2 y 3. Que hay en esta maquina / que performance ==========
        Dim grpQue As New GroupBox() With {
            .Text = "Que hay en esta maquina",
            .Left = 16, .Top = 282, .Width = ancho, .Height = 118,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        lblInstalacion.SetBounds(15, 24, ancho - 30, 40)
        lblEmpresa.SetBounds(15, 68, ancho - 30, 42)
        lblInstalacion.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblEmpresa.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grpQue.Controls.AddRange({lblInstalacion, lblEmpresa})
        Controls.Add(grpQue)

        Dim yBtn = 414
        btnCompleta.SetBounds(16, yBtn, 470, 40)
        btnEmpresa.SetBounds(498, yBtn, 470, 40)
        AddHandler btnCompleta.Click, AddressOf TraerCompleta
        AddHandler btnEmpresa.Click, AddressOf AgregarEmpresa
        ' Si esta máquina no recibe nada, no se muestran los botones; una
        ' empresa suelta solo se agrega donde se recibe como copia.
        btnCompleta.Visible = (_recibe.Recepcion <> CopiasDeploy.Recepcion.Ninguna)
        ' The company button appears only in copy reception, while the complete import is
        ' available in both copy and delivery reception.
        btnEmpresa.Visible = (_recibe.Recepcion = CopiasDeploy.Recepcion.Copia)
        Controls.AddRange({btnCompleta, btnEmpresa})

        barra.SetBounds(16, yBtn + 52, 200, 18)
        Controls.Add(barra)
        lblEstado.SetBounds(226, yBtn + 52, ClientSize.Width - 242, 20)
        lblEstado.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblEstado)

        ' The log fills whatever height is left below the progress row and grows with the window
        ' through its anchors.
        txtLog.SetBounds(16, yBtn + 82, ancho, ClientSize.Height - (yBtn + 82) - 16)
        txtLog.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(txtLog)

        ' Paints the initial, disabled state, because no source has been read yet.
        PintarBotones()
    End Sub

    ''' <summary>Monta la agenda de deploys en el combo "De la agenda" (sin las
    ''' entradas de copias) y deja elegido el que se llama como
    ''' <paramref name="seleccionar"/>, si está.</summary>
    Private Sub LlenarAgenda(seleccionar As String)
        ' Copy entries are left out, so this list offers only real deployments as sources.
        cboDeploy.Items.Clear()
        For Each c In ConexionesGuardadas.Cargar().Conexiones
            If CopiasDeploy.EsEntradaDeCopia(c) Then Continue For
            cboDeploy.Items.Add(c)
        Next
        ' The loop runs to the end without stopping, so with several case-insensitive name matches
        ' the last one stays selected; with no match, or with an empty name, nothing is selected.
        For i = 0 To cboDeploy.Items.Count - 1
            If String.Equals(DirectCast(cboDeploy.Items(i), ConexionesGuardadas.ConexionGuardada).Nombre,
                             seleccionar, StringComparison.OrdinalIgnoreCase) Then
                cboDeploy.SelectedIndex = i
            End If
        Next
    End Sub

    ''' <summary>La base de donde se va a leer: la elegida en la lista o la que
    ''' se escribió.</summary>
    Private Function BaseElegida() As String
        ' A list item is trusted only while the combo text still equals its display text; once the
        ' user edits the text, the typed value wins.
        Dim br = TryCast(cboBase.SelectedItem, ImportarTeltarel.BaseRemota)
        If br IsNot Nothing AndAlso cboBase.Text = br.ToString() Then Return br.Base
        Dim t = cboBase.Text.Trim()
        ' Keeps only what precedes the separator, so a text like "ventas  ·  extra" yields
        ' "ventas"; a separator at position 0 is not treated as one and the whole trimmed text is
        ' returned.
        Dim sep = t.IndexOf("  ·  ", StringComparison.Ordinal)
        Return If(sep > 0, t.Substring(0, sep).Trim(), t)
    End Function

    Private Sub PintarInstalacion()
        Dim empresas = If(_empresas.Count = 0, "sin esquemas por empresa", $"{_empresas.Count} empresa(s)")
        ' An empty _instalacionLocal means the source installation has no counterpart on this
        ' machine.
        If _instalacionLocal = "" Then
            lblInstalacion.ForeColor = SystemColors.ControlText
            lblInstalacion.Text = $"La instalacion de {_origen.Deploy} ({empresas}) NO esta en esta maquina: " &
                                  $"lo que toca es traerla completa, con todas sus empresas." & Environment.NewLine & DestinoCompleta()
        Else
            lblInstalacion.ForeColor = Color.DarkOrange
            lblInstalacion.Text = $"La instalacion de {_origen.Deploy} ya esta en esta maquina como {_instalacionLocal}: " &
                                  $"traerla completa la reemplaza" & If(CopiasDeploy.EsBaseDeCopia(_instalacionLocal), ".", " si es su copia; si no, no se toca.") &
                                  Environment.NewLine &
                                  "Para traer solo una empresa suya a esta instalacion, usa el otro boton."
        End If
    End Sub

    ''' <summary>Qué queda en esta máquina si se instala completa.</summary>
    Private Function DestinoCompleta() As String
        ' In delivery reception the import becomes this server's own base; in any other mode it
        ' lands in a copy named after the source deployment, and the message lists what that copy
        ' arrives without.
        If _recibe.Recepcion = CopiasDeploy.Recepcion.Entrega Then
            Return "Queda como la base de trabajo de este servidor, con sus claves."
        End If
        Return $"Cae en su copia local {CopiasDeploy.NombreCopia(_origen.Deploy)}, sin claves externas. " &
               "Llega SIN claves externas: respaldo en la nube, Facturama, terminal Clip, WhatsApp, Telegram, correo de salida, enlace Kepler, replica de sucursales, conexiones de importacion y sesiones abiertas."
    End Function

    ''' <summary>Pinta los dos botones: qué haría cada uno esta vez y cuál es el
    ''' que toca.</summary>
    Private Sub PintarBotones()
        ' Local is the installation this server runs on, and its base name is what the company
        ' button text names as the destination.
        Dim opcion = TryCast(cboEmpresa.SelectedItem, OpcionEmpresa)
        Dim local = CopiasDeploy.ServicioComoConexion()

        Dim puedoLeer = (_origen IsNot Nothing AndAlso _leido)
        Dim empresas = If(_empresas.Count = 0, "sin esquemas por empresa", $"{_empresas.Count} empresa(s)")

        ' A file labelled with company scope already holds a single company plus the global data,
        ' so the complete button simply restores the file, whatever the reception mode.
        If puedoLeer AndAlso _origen.Etiqueta IsNot Nothing AndAlso _origen.Etiqueta.Alcance = CopiasDeploy.AlcanceEmpresa Then
            ' El archivo ya trae su empresa: traer el archivo es traerla.
            btnCompleta.Text = $"Traer lo que trae el archivo (la empresa {_origen.Etiqueta.Esquema} + global)"
        ElseIf _recibe.Recepcion = CopiasDeploy.Recepcion.Entrega Then
            btnCompleta.Text = If(puedoLeer, $"Recibir la instalacion completa ({empresas}) como la de este servidor",
                                  "Recibir la instalacion completa")
        Else
            btnCompleta.Text = If(Not puedoLeer, "Traer la instalacion completa",
                If(CopiasDeploy.EsBaseDeCopia(_instalacionLocal),
                   $"Reemplazar {_instalacionLocal} con la instalacion completa ({empresas})",
                   $"Traer la instalacion completa ({empresas})"))
        End If
        ' The wording follows the last local check: a company that exists but is replaceable says
        ' Reemplazar, anything else says Agregar; the enabled rule below decides whether it can
        ' actually be clicked.
        btnEmpresa.Text = If(opcion Is Nothing, "Agregar una empresa a esta instalacion",
            If(_estadoEmpresa IsNot Nothing AndAlso _estadoEmpresa.Reemplazable,
               $"Reemplazar {opcion} en {local.BaseDatos}",
               $"Agregar {opcion} a {local.BaseDatos}"))

        btnCompleta.Enabled = puedoLeer AndAlso Not _ocupado
        ' The company button needs a readable source, a selected company and a finished local
        ' check, and the company must either be absent here or be replaceable; a local company
        ' that exists but is not replaceable keeps it disabled.
        btnEmpresa.Enabled = puedoLeer AndAlso Not _ocupado AndAlso opcion IsNot Nothing AndAlso
                             _estadoEmpresa IsNot Nothing AndAlso (Not _estadoEmpresa.Existe OrElse _estadoEmpresa.Reemplazable)

        ' With nothing local, or with no company button shown, the complete import is the only
        ' sensible path, so it gets the strong colour and bold text; otherwise the emphasis moves
        ' to the company button.
        Dim soloCompleta = (_instalacionLocal = "" OrElse Not btnEmpresa.Visible)
        btnCompleta.BackColor = If(btnCompleta.Enabled, If(soloCompleta, Fuerte, Suave), Color.Silver)
        btnEmpresa.BackColor = If(btnEmpresa.Enabled, If(soloCompleta, Suave, Fuerte), Color.Silver)
        ' The previous fonts are kept so they can be disposed after the swap; the form's own Font
        ' is skipped because the buttons start out sharing it and it must not be destroyed.
        Dim fuenteCompleta = btnCompleta.Font
        Dim fuenteEmpresa = btnEmpresa.Font
        btnCompleta.Font = New Font(Font, If(soloCompleta, FontStyle.Bold, FontStyle.Regular))
        btnEmpresa.Font = New Font(Font, If(soloCompleta, FontStyle.Regular, FontStyle.Bold))
        If fuenteCompleta IsNot Font Then fuenteCompleta.Dispose()
        If fuenteEmpresa IsNot Font Then fuenteEmpresa.Dispose()
    End Sub

    ''' <summary>
    ''' Passing Nothing leaves the status text as it is, while an empty string clears it.
    ''' </summary>
    Private Sub Ocupado(si As Boolean, Optional texto As String = Nothing)
        _ocupado = si
        barra.Visible = si
        UseWaitCursor = si
        ' Sin los controles a medio cambiar por debajo.
        cboDeploy.Enabled = Not si
        cboEmpresa.Enabled = Not si
        btnArchivo.Enabled = Not si
        btnConectar.Enabled = Not si
        ' Locks the connection fields so the source cannot be edited while a read or import that
        ' depends on it is running.
        For Each txt In New Control() {txtNombre, txtServidor, txtPuerto, txtUsuario, txtPassword, cboBase}
            txt.Enabled = Not si
        Next
        If texto IsNot Nothing Then
            lblEstado.ForeColor = Color.DimGray
            lblEstado.Text = texto
        End If
        PintarBotones()
    End Sub

    Private Sub Log(texto As String)
        ' Line endings are normalised in two steps (CRLF to LF, then LF to the platform newline)
        ' so mixed endings from the job all break correctly, and every entry ends with a blank
        ' line.
        txtLog.AppendText($"{DateTime.Now:HH:mm:ss}  {texto.Replace(vbCrLf, vbLf).Replace(vbLf, Environment.NewLine)}{Environment.NewLine}{Environment.NewLine}")
    End Sub

    ''' <summary>Lo que cuenta un paso del trabajo desde un hilo de fondo, al
    ''' hilo de los controles.</summary>
    Private Sub Avanzar(texto As String)
        ' Called from background threads; marshalled with BeginInvoke, and any failure (for
        ' example once the form's handle is gone) is swallowed so a progress report can never
        ' abort the running job.
        Try
            BeginInvoke(Sub() lblEstado.Text = texto)
        Catch
        End Try
    End Sub

    Private Sub OjoContrasena_Handlers() Handles Me.Shown
        OjoContrasena.Aplicar(Me)
    End Sub

    ''' <summary>
    ''' Wraps a company so the combo shows its name and schema, and so CambiarEmpresa can compare
    ''' the selected item by reference to detect a change of selection.
    ''' </summary>
    Private Class OpcionEmpresa
        Public Property Empresa As CopiasDeploy.Empresa

        ''' <summary>
        ''' With name "Norte" and schema "norte_sch" the text is "Norte   (norte_sch)"; when both
        ''' are equal only the schema is shown.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Empresa.Nombre <> Empresa.Esquema Then
                Return Empresa.Nombre & "   (" & Empresa.Esquema & ")"
            End If
            Return Empresa.Esquema
        End Function
    End Class

    Private Async Function AlMostrar() As Task
        ' Copy reception needs no warning here; its limits are explained by the instalacion and
        ' empresa panels once a source is read.
        Select Case _recibe.Recepcion
            Case CopiasDeploy.Recepcion.Ninguna
                lblEstado.ForeColor = Color.Firebrick
                lblEstado.Text = "Esta maquina es de PRODUCCION y " & _recibe.Motivo & ": aqui no se recibe nada."
            Case CopiasDeploy.Recepcion.Entrega
                lblEstado.Text = "Servidor LIMPIO (" & _recibe.Motivo & "): recibe la instalacion completa como la suya. Una empresa suelta se agrega solo en desarrollo."
        End Select
        ' Nothing is selected at start, so no connection is attempted until the user picks or
        ' types a source.
        LlenarAgenda("")
        lblOrigen.ForeColor = Color.DimGray
        lblOrigen.Text = "Elige un deploy de la agenda o captura su servidor (la IP de la VPN del cliente) y aprieta Conectar. " &
                         String.Format("Lo recomendado es el usuario de solo lectura {0} (Panel del deploy > Implementacion > Copias > Usuario de solo lectura).", CopiasDeploy.RolLectura)
        Await Task.CompletedTask
    End Function

    ' ================== De donde ==================

    Private Async Function ElegirDeLaAgenda() As Task
        ' Cleared selections, such as ElegirArchivo setting the index to -1, end here without
        ' touching the fields.
        Dim c = TryCast(cboDeploy.SelectedItem, ConexionesGuardadas.ConexionGuardada)
        If c Is Nothing Then Exit Function
        txtNombre.Text = c.Nombre
        txtServidor.Text = c.Host
        ' An entry without a database port falls back to 5432.
        txtPuerto.Text = If(String.IsNullOrWhiteSpace(c.PuertoBd), "5432", c.PuertoBd)
        txtUsuario.Text = c.Usuario
        ClaveGuardada.Mostrar(txtPassword, c.Password)
        ' The list of remote bases is dropped so BaseElegida uses the saved base name as typed
        ' text.
        cboBase.Items.Clear()
        cboBase.Text = c.BaseDatos
        Await CambiarOrigen(New ImportarTeltarel.Origen With {.Conexion = c})
    End Function

    Private Async Function Conectar() As Task
        Dim falta As New List(Of String)
        ' Only server and user are mandatory; port, password and base may be empty, and an empty
        ' base starts the discovery below.
        If txtServidor.Text.Trim() = "" Then falta.Add("servidor")
        If txtUsuario.Text.Trim() = "" Then falta.Add("usuario")
        If falta.Count > 0 Then
            lblOrigen.ForeColor = Color.Firebrick
            lblOrigen.Text = "Falta: " & String.Join(", ", falta) & "."
            Exit Function
        End If

        ' The five-step flow: discover the base when none is given, build a connection, carry over
        ' saved extras, read it through CambiarOrigen, and save it to the agenda only if the read
        ' succeeded.
        Dim baseDatos = BaseElegida()
        ' With no base given, the server's TELTAREL bases are listed. Exactly one is taken directly.
        ' With several, the list opens and picking one reconnects through the
        ' SelectionChangeCommitted handler.
        If baseDatos = "" Then
            ' A throwaway connection without a base name, used only to ask the server which bases
            ' it has.
            Dim prueba As New ConexionesGuardadas.ConexionGuardada With {
                .Host = txtServidor.Text.Trim(),
                .PuertoBd = txtPuerto.Text.Trim(),
                .Usuario = txtUsuario.Text.Trim(),
                .Password = ClaveGuardada.Valor(txtPassword)}
            ' Ocupado(False, "") in the Finally block clears the status text again whether the
            ' search succeeds or fails.
            Ocupado(True, $"Buscando las bases TELTAREL de {prueba.Host}...")
            Dim bases As List(Of ImportarTeltarel.BaseRemota) = Nothing
            Try
                bases = Await Task.Run(Function() ImportarTeltarel.BasesDelServidor(prueba))
            Catch ex As Exception
                lblOrigen.ForeColor = Color.Firebrick
                lblOrigen.Text = ex.GetBaseException().Message
            Finally
                Ocupado(False, "")
            End Try
            ' Nothing here means the search threw; its message is already on lblOrigen.
            If bases Is Nothing Then Exit Function

            cboBase.Items.Clear()
            For Each br In bases
                cboBase.Items.Add(br)
            Next
            If bases.Count = 0 Then
                lblOrigen.ForeColor = Color.Firebrick
                lblOrigen.Text = $"{prueba.Host} contesto, pero no tiene ninguna base TELTAREL en la que el usuario {prueba.Usuario} pueda entrar."
                Exit Function
            End If
            ' With several bases the user must choose; the choice reaches Conectar again through
            ' the SelectionChangeCommitted handler, now with a base name.
            If bases.Count > 1 Then
                lblOrigen.ForeColor = Color.DimGray
                lblOrigen.Text = $"{prueba.Host} tiene {bases.Count} bases TELTAREL: elige la base (con sus empresas) en la lista y se conecta sola."
                cboBase.DroppedDown = True
                Exit Function
            End If
            ' Exactly one base: it is selected and used without asking.
            cboBase.SelectedIndex = 0
            baseDatos = bases(0).Base
        End If

        ' An empty name falls back to the base name, and that becomes the agenda key for lookup
        ' and saving.
        Dim nombre = If(txtNombre.Text.Trim() = "", baseDatos, txtNombre.Text.Trim())
        Dim conexion As New ConexionesGuardadas.ConexionGuardada()
        conexion.Nombre = nombre
        conexion.Host = txtServidor.Text.Trim()
        conexion.PuertoBd = txtPuerto.Text.Trim()
        conexion.Usuario = txtUsuario.Text.Trim()
        conexion.Password = ClaveGuardada.Valor(txtPassword)
        conexion.BaseDatos = baseDatos
        ' Schema, URL and HTTP port are not on this form, so they are copied from an agenda entry
        ' with the same name onto the new connection.
        Dim guardada = ConexionesGuardadas.Cargar().Buscar(nombre)
        If guardada IsNot Nothing Then
            conexion.Esquema = guardada.Esquema
            conexion.Url = guardada.Url
            conexion.PuertoHttp = guardada.PuertoHttp
        End If

        Await CambiarOrigen(New ImportarTeltarel.Origen With {.Conexion = conexion})

        ' _leido is True only if CambiarOrigen read the source, so a connection that failed is
        ' never saved.
        If _leido Then
            Try
                ' A failure to save is only reported; the source stays loaded and usable.
                ConexionesGuardadas.GuardarConexion(conexion, "")
                txtNombre.Text = nombre
                LlenarAgenda(nombre)
                lblOrigen.Text &= $" Guardado en la agenda como «{nombre}»."
            Catch ex As Exception
                lblOrigen.Text &= " (No se pudo guardar en la agenda: " & ex.GetBaseException().Message & ")"
            End Try
        End If
    End Function

    Private Async Sub ElegirArchivo(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog() With {
            .Filter = "Copia de TELTAREL (*.rpcopia)|*.rpcopia|Todos los archivos (*.*)|*.*",
            .Title = "Copia exportada en el Panel del otro TELTAREL"}
            ' Cancelling the dialog leaves the current source untouched.
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Try
                    ' The origin is identified by its label; if LeerEtiqueta yields Nothing,
                    ' CambiarOrigen returns without changing anything.
                    Dim o As New ImportarTeltarel.Origen With {
                        .Archivo = dlg.FileName,
                        .Etiqueta = CopiasDeploy.LeerEtiqueta(dlg.FileName)}
                    ' Clears the agenda selection so it no longer implies a database source;
                    ' SelectedIndex changes do not raise SelectionChangeCommitted, so this does
                    ' not trigger ElegirDeLaAgenda.
                    cboDeploy.SelectedIndex = -1
                    Await CambiarOrigen(o)
                Catch ex As Exception
                    lblOrigen.ForeColor = Color.Firebrick
                    lblOrigen.Text = ex.GetBaseException().Message
                End Try
            End If
        End Using
    End Sub

    ''' <summary>Lee el origen elegido: sus empresas y si su instalación ya está
    ''' en esta máquina. Cambiar de origen descarta el estado anterior.</summary>
    Private Async Function CambiarOrigen(o As ImportarTeltarel.Origen) As Task
        ' A source needs either a connection or a file label; anything else is ignored and the
        ' current state is kept.
        If o Is Nothing OrElse (o.Conexion Is Nothing AndAlso o.Etiqueta Is Nothing) Then Exit Function

        ' State is wiped before reading, so during the read, and after a failed one, the buttons
        ' act on nothing from the previous source.
        _origen = o
        _leido = False
        _empresas = New List(Of CopiasDeploy.Empresa)
        _instalacionLocal = ""
        _estadoEmpresa = Nothing
        cboEmpresa.Items.Clear()

        Ocupado(True, $"Leyendo {o.Deploy}...")
        Try
            ' Both reads share one background task, so _empresas and _instalacionLocal always
            ' describe the same source.
            Dim leido = Await Task.Run(Function() (ImportarTeltarel.EmpresasDelOrigen(o), ImportarTeltarel.InstalacionLocal(o)))
            _empresas = leido.Item1
            _instalacionLocal = leido.Item2
            _leido = True

            For Each e In _empresas
                cboEmpresa.Items.Add(New OpcionEmpresa With {.Empresa = e})
            Next
            ' The first company is selected by default, so CambiarEmpresa below has a company to
            ' check right away.
            If cboEmpresa.Items.Count > 0 Then cboEmpresa.SelectedIndex = 0

            lblOrigen.ForeColor = Color.DimGray
            lblOrigen.Text = If(o.Conexion IsNot Nothing,
                $"{o.BaseDatos} en {o.Conexion.Host}, usuario {o.Conexion.Usuario}. Se lee, no se escribe.",
                $"{CopiasDeploy.Describir(o.Etiqueta)}{Environment.NewLine}{o.Archivo}")
            ' Only on success; after a failure lblInstalacion keeps its old text until
            ' CambiarEmpresa clears it.
            PintarInstalacion()
        Catch ex As Exception
            lblOrigen.ForeColor = Color.Firebrick
            lblOrigen.Text = $"No se pudo leer {o.Deploy}: {ex.GetBaseException().Message}"
        Finally
            ' Runs before CambiarEmpresa, which needs the controls enabled again and repaints the
            ' buttons itself.
            Ocupado(False)
        End Try

        ' Reached on success and on failure; with _leido False it shows why no company can be
        ' checked.
        Await CambiarEmpresa()
    End Function

    Private Async Function CambiarEmpresa() As Task
        ' Cleared first, so the company button stays disabled until a fresh result for this
        ' selection arrives.
        _estadoEmpresa = Nothing
        Dim opcion = TryCast(cboEmpresa.SelectedItem, OpcionEmpresa)
        Dim servicio = CopiasDeploy.ServicioComoConexion()

        ' With no source at all both labels end empty; a source that failed to read gets a pointer
        ' to the error shown above.
        If _origen Is Nothing OrElse Not _leido Then
            lblInstalacion.Text = ""
            lblEmpresa.ForeColor = Color.DimGray
            lblEmpresa.Text = If(_origen Is Nothing, "", "Primero hay que poder leer el origen (arriba dice por que no se pudo).")
            PintarBotones()
            Exit Function
        End If

        ' No companies means the source is not split by schema, so only the complete import
        ' applies and _estadoEmpresa stays Nothing.
        If opcion Is Nothing Then
            lblEmpresa.ForeColor = Color.DimGray
            lblEmpresa.Text = "El origen no trabaja por esquemas: solo se trae completo."
        ElseIf String.IsNullOrWhiteSpace(servicio.Esquema) Then
            lblEmpresa.ForeColor = Color.DimGray
            lblEmpresa.Text = $"La instalacion de este servidor ({servicio.BaseDatos}) no trabaja por esquemas: no puede recibir otra empresa."
        ElseIf ImportarTeltarel.EsEstaInstalacion(_origen) Then
            lblEmpresa.ForeColor = Color.DimGray
            lblEmpresa.Text = $"{_origen.Deploy} es la misma base que usa este servidor: sus empresas ya estan aqui."
        Else
            ' The current source is captured in a local before awaiting, so the check keeps the
            ' source it started with even if _origen changes meanwhile.
            Dim origen = _origen
            Try
                Dim esquema = opcion.Empresa.Esquema
                ' The schema and the origin are copied to locals before the background call, and
                ' the result is dropped if the origin or the chosen company changed meanwhile.
                Dim estado = Await Task.Run(Function() ImportarTeltarel.EstadoEmpresaLocal(esquema, origen.Deploy))
                ' Results are compared by reference with the current source and selection, so a
                ' slow answer for a previous choice is dropped.
                If _origen IsNot origen OrElse cboEmpresa.SelectedItem IsNot opcion Then Exit Function
                _estadoEmpresa = estado
                ' Black when the company is absent here, orange when present but replaceable, red
                ' when present and not replaceable, matching whether the button can be used.
                lblEmpresa.ForeColor = If(Not _estadoEmpresa.Existe, SystemColors.ControlText,
                                          If(_estadoEmpresa.Reemplazable, Color.DarkOrange, Color.Firebrick))
                lblEmpresa.Text = _estadoEmpresa.Descripcion & Environment.NewLine &
                                  $"Esta instalacion es {servicio.BaseDatos}. Llega sin claves externas; el servidor se detiene unos segundos mientras la inscribe."
            Catch ex As Exception
                ' The same staleness check applies to errors, so a failure for an old choice never
                ' overwrites the panel for the current one.
                If _origen IsNot origen OrElse cboEmpresa.SelectedItem IsNot opcion Then Exit Function
                lblEmpresa.ForeColor = Color.Firebrick
                lblEmpresa.Text = "No se pudo revisar el PostgreSQL de esta maquina: " & ex.GetBaseException().Message
            End Try
        End If

        PintarBotones()
    End Function

    Private Async Sub TraerCompleta(sender As Object, e As EventArgs)
        ' The source is captured once, so the confirmation and the job below act on the same
        ' source.
        Dim o = _origen
        If o Is Nothing Then Exit Sub

        ' Only copy reception writes into a named copy, so only then is the target base checked;
        ' delivery reception goes straight to the job.
        If _recibe.Recepcion = CopiasDeploy.Recepcion.Copia Then
            Dim previa = CopiasDeploy.NombreCopia(o.Deploy)
            Dim est = CopiasDeploy.EstadoCopia(previa)
            ' A local base with the copy's name that is not a copy is never overwritten.
            If est.Existe AndAlso Not est.EsCopia Then
                MessageBox.Show($"La base local {previa} existe y NO es una copia: no se toca.",
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            ' An existing copy is replaced only after explicit confirmation; No is the default
            ' button, so pressing Enter cancels.
            If est.Existe Then
                If MessageBox.Show(
                       $"Se va a traer la instalacion completa de {o.Deploy} a {previa}." & Environment.NewLine &
                       Environment.NewLine &
                       $"La copia que hay ({est.Descripcion}) se BORRA y se reemplaza: lo que hayas cambiado en " &
                       $"ella se pierde." & Environment.NewLine &
                       Environment.NewLine &
                       "El origen solo se lee. ¿Reemplazar la copia?",
                       Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                    Exit Sub
                End If
            End If
        End If

        ' ImportarInstalacion runs on a background thread and reports its steps through the
        ' supplied callback, which ends in Avanzar.
        Await Correr($"Trayendo la instalacion completa de {o.Deploy}",
                     Function(av As Action(Of String)) ImportarTeltarel.ImportarInstalacion(o, av))
    End Sub

    Private Async Sub AgregarEmpresa(sender As Object, e As EventArgs)
        ' The source and the company are taken at click time, so later changes in the combos do
        ' not affect the running job.
        Dim o = _origen
        Dim opcion = TryCast(cboEmpresa.SelectedItem, OpcionEmpresa)
        If o Is Nothing OrElse opcion Is Nothing Then Exit Sub

        ' Confirmation is needed only when the check found the company already imported and
        ' replaceable; an absent company is added without asking.
        If _estadoEmpresa IsNot Nothing AndAlso _estadoEmpresa.Reemplazable Then
            If MessageBox.Show(
                   $"La empresa {opcion} ya se importo antes de {o.Deploy} a esta instalacion." & Environment.NewLine &
                   Environment.NewLine &
                   "Se BORRA y se reemplaza con lo de hoy: lo que se haya capturado en ella aqui se pierde. " &
                   "Las demas empresas no se tocan." & Environment.NewLine &
                   Environment.NewLine &
                   "¿Reemplazarla?",
                   Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Exit Sub
            End If
        End If

        ' The schema is copied to a local so the background lambda does not read the
        ' OpcionEmpresa.
        Dim esquema = opcion.Empresa.Esquema
        Await Correr($"Agregando {opcion} de {o.Deploy}",
                     Function(av As Action(Of String)) ImportarTeltarel.ImportarEmpresa(o, esquema, av))
    End Sub

    ''' <summary>Corre un trabajo en segundo plano y cuenta, en la bitácora, qué
    ''' hizo, cuánto tardó y, si se rompió, por qué.</summary>
    Private Async Function Correr(titulo As String, trabajo As Func(Of Action(Of String), String)) As Task
        ' The job's returned text goes to the log on success; on failure the root exception's
        ' message is logged instead.
        Ocupado(True, $"{titulo}...")
        Log($"{titulo}...")
        ' Measures the whole job, including the wait for the background task, for the Listo
        ' message.
        Dim tiempo = Stopwatch.StartNew()
        ' Progress reports go through Avanzar because the job calls them from a worker thread.
        Dim avisar As Action(Of String) = AddressOf Avanzar
        Try
            Dim detalle = Await Task.Run(Function() trabajo(avisar))
            Log(detalle)
            lblEstado.ForeColor = Color.DarkGreen
            lblEstado.Text = "Listo en " & Implementacion.Tiempo(tiempo.Elapsed) & "."
        Catch ex As Exception
            Log("NO SE HIZO: " & ex.GetBaseException().Message)
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "No se hizo: el detalle esta abajo."
        Finally
            ' Runs on success and failure, so the form is unlocked before the source is re-read
            ' below.
            Ocupado(False)
        End Try

        ' Releer el origen siempre, para que se pinte lo que quedó en esta
        ' máquina después del trabajo.
        If _origen IsNot Nothing Then Await CambiarOrigen(_origen)
    End Function

End Class
