''' <summary>
''' Asistente para dar de alta un sitio de la red (satelite o CENTRAL de alguna
''' regional), sin que el empleado tenga que escribir un comando ni un UUID: hay
''' cuatro pasos, con el estado de cada uno a la vista.
''' 
''' 1. Esta instalacion es el principal (la debe hacer la maquina que ya tiene
'''    el catalogo y la historia: la matriz o una regional).
''' 2. Datos del sitio: codigo, nombre y que sucursales escribe.
''' 3. Credencial: el token (o el archivo de nacimiento) para entregarle a la sucursal.
''' 4. Espera del primer saludo de la sucursal.
''' </summary>
''' <remarks>
''' El alta la hace el servicio a traves del cliente de API; este formulario
''' guia al empleado, le muestra el token y puede guardar el archivo de nacimiento.
''' </remarks>
Public Class NuevoSitioForm
    Inherits Form

    ''' <summary>
    ''' Four sidebar labels indexed 0 to 3, one per step; Paso rewrites their text and colour, and
    ''' the indices must line up with titulosPasos.
    ''' </summary>
    Private ReadOnly lblPasos(3) As Label
    ''' <summary>
    ''' These are the base titles for the sidebar labels. Paso puts a status glyph in front of each
    ''' one, so their order must match the lblPasos indices.
    ''' </summary>
    Private ReadOnly titulosPasos() As String = {
        "1. Esta instalacion es el principal",
        "2. Datos del sitio",
        "3. Credencial para la sucursal",
        "4. Esperando que la sucursal salude"}

    Private ReadOnly grp1 As New GroupBox() With {.Text = "1. Esta instalacion es el principal"}
    Private ReadOnly lbl1 As New Label() With {.AutoSize = False}
    Private ReadOnly txtCodigoPrincipal As New TextBox() With {.Text = "MATRIZ"}
    Private ReadOnly txtNombrePrincipal As New TextBox() With {.Text = "Matriz"}
    Private ReadOnly btnDeclarar As New Button() With {.Text = "Declarar como principal"}

    Private ReadOnly grp2 As New GroupBox() With {.Text = "2. Datos del sitio"}
    Private ReadOnly lbl2 As New Label() With {.AutoSize = False}
    Private ReadOnly btnRegistrar As New Button() With {.Text = "Registrar el sitio..."}

    Private ReadOnly grp3 As New GroupBox() With {.Text = "3. Credencial para la sucursal"}
    Private ReadOnly lbl3 As New Label() With {.AutoSize = False}
    Private ReadOnly txtToken As New TextBox() With {.ReadOnly = True}
    Private ReadOnly btnCopiar As New Button() With {.Text = "Copiar token"}
    Private ReadOnly txtUrlCentral As New TextBox()
    Private ReadOnly btnArchivo As New Button() With {.Text = "Guardar archivo de nacimiento..."}

    Private ReadOnly grp4 As New GroupBox() With {.Text = "4. Esperando que la sucursal salude"}
    Private ReadOnly lbl4 As New Label() With {.AutoSize = False}
    Private ReadOnly btnTablero As New Button() With {.Text = "Abrir el tablero de replica"}

    ''' <summary>
    ''' Polls the replica dashboard every 5 seconds while waiting for the branch's first greeting.
    ''' It is started after registering, after saving the birth file, or by PintarSaludo. It is
    ''' stopped once a connection shows up and when the form closes.
    ''' </summary>
    Private ReadOnly espera As New Timer() With {.Interval = 5000}

    ''' <summary>
    ''' Code of the site the wizard is working on. Empty means no site is chosen yet: steps 3 and 4
    ''' stay disabled, the birth-file export does nothing, and timer ticks return at once.
    ''' </summary>
    Private _codigo As String = ""
    ''' <summary>
    ''' Last dashboard read from the service, replaced by Cargar and by every successful timer tick.
    ''' </summary>
    Private _tablero As TableroReplicaDTO
    ''' <summary>
    ''' Set once a birth file has been written, so step 3 stays marked done even when no token is on
    ''' screen.
    ''' </summary>
    Private _archivoGuardado As Boolean

    ''' <param name="retomarCodigo">Si el tablero lo abre con un sitio ya elegido, este formulario arranca parado en ese; vacio a secas = empezar uno desde cero.</param>
    Public Sub New(Optional retomarCodigo As String = "")
        Text = "Nuevo sitio"
        Width = 1500 : Height = 880 : MinimumSize = New Size(1100, 700)
        StartPosition = FormStartPosition.CenterScreen
        ' The If turns a Nothing argument into "" before Trim runs. A blank or whitespace code
        ' also becomes "", which starts the wizard from scratch.
        _codigo = (If(retomarCodigo, "")).Trim()
        ' Construir has to run before Cargar, because Cargar writes into the labels and group
        ' boxes that Construir creates and places.
        Construir()
        Cargar()

        ' When the wizard resumes a site with no greeting yet, Cargar may already have started the
        ' timer through PintarSaludo. The Tick handler is attached right after that, before the
        ' form can process any tick.
        AddHandler espera.Tick, Sub() RevisarSaludo()
        ' Stopping on close keeps the timer from polling the service after the window is gone.
        AddHandler FormClosed, Sub() espera.Stop()

        ' F5 recarga el estado del asistente.
        CambiosEnVivo.SoloF5(Me, AddressOf Cargar)

        ' Aplica el tema visual.
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub Construir()
        ' Barra lateral con los pasos y su estado de un vistazo.
        Dim barra As New GroupBox() With {.Text = "Pasos", .Left = 16, .Top = 12, .Width = 380, .Height = 800,
                                          .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Bottom}
        Controls.Add(barra)
        ' Each step label sits 44 px below the previous one: step 0 at Top 34 and step 3 at 34 +
        ' 3*44 = 166. This keeps the help text at Top 220 clear.
        For i = 0 To 3
            lblPasos(i) = New Label() With {.AutoSize = False, .Left = 16, .Top = 34 + i * 44, .Width = 350, .Height = 36,
                                            .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)}
            barra.Controls.Add(lblPasos(i))
        Next
        barra.Controls.Add(New Label() With {.AutoSize = False, .Left = 16, .Top = 220, .Width = 350, .Height = 200, .ForeColor = Color.DimGray,
                                             .Text = "Del lado de la sucursal se usa Replica > Conectar a un central," &
                                                     " con el token de este asistente o con el archivo de nacimiento." & Environment.NewLine & Environment.NewLine &
                                                     "Las sucursales que marques dejan de escribirse aqui: su inventario, su" &
                                                     " caja y sus documentos los escribe SOLO ese sitio, y aqui se ve la copia que reporta."})

        ' The four step panels share one left edge and width. Each panel starts 8 px below the end
        ' of the previous one, for example 12 + 130 = 142, so the next is at 150.
        Const panelX As Integer = 412
        Const panelW As Integer = 1054
        grp1.SetBounds(panelX, 12, panelW, 130)
        grp2.SetBounds(panelX, 150, panelW, 110)
        grp3.SetBounds(panelX, 268, panelW, 190)
        grp4.SetBounds(panelX, 466, panelW, 130)
        For Each g In {grp1, grp2, grp3, grp4}
            g.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Controls.Add(g)
        Next

        ' Paso 1.
        lbl1.SetBounds(16, 26, 1010, 24)
        grp1.Controls.Add(lbl1)
        UiHelpers.AgregarCampo(grp1, "Codigo", 16, 60, txtCodigoPrincipal, 140, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        UiHelpers.AgregarCampo(grp1, "Nombre", 330, 60, txtNombrePrincipal, 260, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        btnDeclarar.SetBounds(760, 58, 250, 30)
        grp1.Controls.Add(btnDeclarar)
        AddHandler btnDeclarar.Click, Sub() DeclararPrincipal()

        ' Paso 2.
        lbl2.SetBounds(16, 26, 1010, 40)
        btnRegistrar.SetBounds(16, 68, 250, 30)
        grp2.Controls.AddRange({lbl2, btnRegistrar})
        AddHandler btnRegistrar.Click, Sub() Registrar()

        ' Paso 3.
        lbl3.SetBounds(16, 26, 1010, 40)
        grp3.Controls.Add(lbl3)
        UiHelpers.AgregarCampo(grp3, "Token", 16, 72, txtToken, 560, 24, UiHelpers.AnchoLabelEstandar, Nothing)
        btnCopiar.SetBounds(760, 70, 250, 30)
        grp3.Controls.Add(btnCopiar)
        UiHelpers.AgregarCampo(grp3, "Direccion de este principal (como la ve la sucursal)", 16, 112, txtUrlCentral, 400, 24, 320, Nothing)
        txtUrlCentral.Text = ClienteApi.UrlBase
        btnArchivo.SetBounds(760, 110, 250, 30)
        grp3.Controls.Add(btnArchivo)
        grp3.Controls.Add(New Label() With {.AutoSize = False, .Left = 16, .Top = 148, .Width = 1010, .Height = 34, .ForeColor = Color.DimGray,
                                            .Text = "El archivo de nacimiento lleva la identidad del sitio, su token y el catalogo:" &
                                                    " sirve para darlo de alta aunque no haya red entre las dos maquinas."})
        ' Copies only when a token is present. The caption switches to "Copiado" as feedback and
        ' is not switched back afterwards.
        AddHandler btnCopiar.Click, Sub()
                                        If txtToken.Text <> "" Then
                                            Clipboard.SetText(txtToken.Text)
                                            btnCopiar.Text = "Copiado"
                                        End If
                                    End Sub
        AddHandler btnArchivo.Click, Sub() GuardarArchivo()

        ' Paso 4.
        lbl4.SetBounds(16, 26, 1010, 50)
        lbl4.Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)
        btnTablero.SetBounds(16, 84, 250, 30)
        grp4.Controls.AddRange({lbl4, btnTablero})
        ' Builds a new dashboard form on every click.
        AddHandler btnTablero.Click, Sub() ReplicaUI.AbrirDesde(Me, New TableroReplicaForm())
    End Sub

    ''' <summary>
    ''' Maps a status word to a glyph and a colour. "ok" gives a green check, "error" a red cross,
    ''' "espera" an orange ellipsis, and any other word, such as "pendiente", a grey circle.
    ''' </summary>
    Private Sub Paso(i As Integer, estado As String)
        lblPasos(i).Text = (If(estado = "ok", "✓ ", If(estado = "error", "✗ ", If(estado = "espera", "… ", "○ ")))) & titulosPasos(i)
        lblPasos(i).ForeColor = If(estado = "ok", Color.DarkGreen,
                                   If(estado = "error", Color.Firebrick,
                                      If(estado = "espera", Color.DarkOrange, Color.DimGray)))
    End Sub

    ''' <summary>
    ''' Rebuilds the whole wizard from the service's dashboard. It runs at startup, on F5, after
    ''' declaring the principal and after registering a site. Each step's result decides whether the
    ''' next step is enabled or even evaluated.
    ''' </summary>
    Private Sub Cargar()
        Try
            _tablero = ClienteApi.ObtenerTableroReplica()
        Catch ex As Exception
            ' On a read failure, only step 1's label shows the error. The rest of the form keeps
            ' whatever it showed before.
            lbl1.Text = "No se pudo leer el estado de la replica: " & ex.Message
            lbl1.ForeColor = Color.Firebrick
            Return
        End Try

        ' --- Paso 1: en que papel quedo esta instalacion ---------------------------
        Dim esPrincipal = _tablero.Papel = "CENTRAL"
        If esPrincipal Then
            Paso(0, "ok")
            lbl1.Text = $"Listo: esta instalacion es el principal {_tablero.LocalCodigo} - {_tablero.LocalNombre}."
            lbl1.ForeColor = Color.DarkGreen
        ElseIf _tablero.Papel = "SATELITE" Then
            Paso(0, "error")
            lbl1.Text = $"Esta instalacion es la SUCURSAL {_tablero.LocalCodigo}: el alta de un sitio se hace en el principal. Aqui se usa Conectar a un central."
            lbl1.ForeColor = Color.Firebrick
        Else
            Paso(0, "pendiente")
            lbl1.Text = "Todavia nadie la ha declarado. Si esta es la matriz, declarala como principal (una sola vez)."
            lbl1.ForeColor = Color.DimGray
        End If
        ' The code field, name field and declare button are visible only when the role is
        ' "APAGADO". For every other role, step 1 shows just its status label.
        For Each c As Control In grp1.Controls
            If Not ReferenceEquals(c, lbl1) Then c.Visible = (_tablero.Papel = "APAGADO")
        Next

        ' Los demas pasos solo aplican una vez establecido el principal.
        grp2.Enabled = esPrincipal
        ' Steps 3 and 4 need a chosen site code as well as the principal role; step 2 needs only
        ' the role.
        grp3.Enabled = esPrincipal AndAlso _codigo <> ""
        grp4.Enabled = esPrincipal AndAlso _codigo <> ""
        If _codigo = "" Then
            Paso(1, "pendiente")
            ' The suggestion is computed from the dashboard just read above.
            lbl2.Text = $"Codigo, nombre, bloque de ids (sugerido: {BloqueSugerido()}), que sucursales escribe y que catalogo recibe."
            lbl2.ForeColor = Color.DimGray
            Paso(2, "pendiente")
            Paso(3, "pendiente")
            ' Clearing the texts of steps 3 and 4 keeps an earlier site's messages out of view.
            lbl3.Text = "" : lbl4.Text = ""
            Return
        End If

        ' The match ignores case, so a code passed to the constructor in different casing still
        ' finds its site.
        Dim sitio = _tablero.Sitios.FirstOrDefault(Function(x) String.Equals(x.Codigo, _codigo, StringComparison.OrdinalIgnoreCase))
        ' Returning here leaves steps 3 and 4 exactly as they were last painted.
        If sitio Is Nothing Then
            Paso(1, "error")
            lbl2.Text = $"El sitio '{_codigo}' ya no esta registrado."
            lbl2.ForeColor = Color.Firebrick
            Return
        End If

        ' --- Paso 2: el sitio ya tiene codigo --------------------------------------
        Paso(1, "ok")
        lbl2.Text = $"Registrado: {sitio.Codigo} - {sitio.Nombre}   ·   bloque {sitio.BloqueId}   ·   escribe: {If(sitio.Sucursales = "", "(ninguna sucursal)", sitio.Sucursales)}"
        lbl2.ForeColor = Color.DarkGreen
        ' Once the site exists there is nothing more to register, so the button stays hidden for
        ' the rest of the session.
        btnRegistrar.Visible = False

        ' --- Paso 3: el token solo se ve una vez, justo despues de emitirlo --------
        Paso(2, If(txtToken.Text <> "" OrElse _archivoGuardado, "ok", "pendiente"))
        ' txtToken only gets a value in Registrar, right after the registration dialog. A site
        ' resumed from the dashboard always shows the second message.
        lbl3.Text = If(txtToken.Text <> "",
                       $"Este es el token de '{sitio.Codigo}': es la UNICA vez que se puede ver. Capturalo en la sucursal o guarda el archivo de nacimiento.",
                       "El token ya no se puede volver a ver (en la base queda solo su huella). Genera el archivo de nacimiento para la sucursal.")
        txtToken.Visible = txtToken.Text <> "" : btnCopiar.Visible = txtToken.Text <> ""

        ' --- Paso 4: el primer saludo ----------------------------------------------
        PintarSaludo(sitio)
    End Sub

    ''' <summary> Primer bloque de ids del 1 al 20 que ningun sitio usa; si no hay, 1. </summary>
    Private Function BloqueSugerido() As Integer
        ' Example: with blocks 1, 2 and 4 in use, the loop returns 3. If every block from 1 to 20
        ' is taken, the loop ends and 1 is returned.
        If _tablero Is Nothing OrElse _tablero.Sitios.Count = 0 Then Return 1
        Dim usados As HashSet(Of Integer) = _tablero.Sitios.Select(Function(x) x.BloqueId).ToHashSet()
        For i = 1 To 20
            If Not usados.Contains(i) Then Return i
        Next
        Return 1
    End Function

    Private Sub DeclararPrincipal()
        ' A blank code returns without showing the confirmation.
        Dim codigo = txtCodigoPrincipal.Text.Trim()
        If codigo = "" Then Exit Sub
        ' The confirmation defaults to No (Button2), because the declaration is a one-time action
        ' and may take minutes.
        If MessageBox.Show(
            "Esta instalacion va a quedar declarada como EL PRINCIPAL ('" & codigo.ToUpperInvariant() & "')." & Environment.NewLine & Environment.NewLine &
            "Se van a rellenar los identificadores globales que falten. En una base con mucho historial puede tardar varios minutos." & Environment.NewLine & Environment.NewLine &
            "¿Continuar?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Exit Sub
        ' The wait cursor covers the possibly long server call. Finally restores it even when the
        ' call throws.
        Cursor = Cursors.WaitCursor
        Try
            ' After this succeeds, Cargar rereads the role. That hides step 1's inputs and enables
            ' step 2.
            ClienteApi.ActivarSitioLocal(txtCodigoPrincipal.Text, txtNombrePrincipal.Text, True, 0)
            Cargar()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub Registrar()
        ' MostrarTokenAlTerminar=False: el token lo muestra este asistente en el paso 3.
        Dim sitiF = New AltaSitioRemotoForm(BloqueSugerido()) With {.MostrarTokenAlTerminar = False}
        Using f = sitiF
            ' Cancelling the dialog, or closing it without a code, leaves the wizard unchanged.
            If f.ShowDialog(Me) <> DialogResult.OK OrElse f.CodigoRegistrado = "" Then Exit Sub
            _codigo = f.CodigoRegistrado
            ' The token is read before Using disposes the dialog. This is the only place txtToken
            ' is filled.
            txtToken.Text = f.TokenEmitido
        End Using
        ' Cargar now finds the new site, marks step 2 done and shows the token. The timer then
        ' polls for the greeting.
        Cargar()
        espera.Start()
    End Sub

    Private Sub GuardarArchivo()
        ' Without a site code there is no site to export.
        If _codigo = "" Then Exit Sub
        ' The default file name includes the site code, so files for different sites get different
        ' names.
        Using dlg As New SaveFileDialog() With {.Filter = "Archivo de nacimiento (*.json)|*.json", .FileName = "teltarel-inicializacion-" & _codigo & ".json"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Cursor = Cursors.WaitCursor
            Try
                ' The file content comes from the service for this site and the address typed in
                ' step 3. It is written as UTF-8 without a byte-order mark.
                IO.File.WriteAllText(dlg.FileName, ClienteApi.ObtenerInicializacionSitio(_codigo, txtUrlCentral.Text.Trim()), New System.Text.UTF8Encoding(False))
                _archivoGuardado = True
                Paso(2, "ok")
                MessageBox.Show("Archivo guardado. En la sucursal: Replica > Conectar a un central > Abrir archivo de nacimiento.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Polling starts here too, so a branch that is set up only from the file is still
                ' detected.
                espera.Start()
            Catch ex As Exception
                MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Finally
                Cursor = Cursors.Default
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Timer tick: it rereads the dashboard and repaints only step 4. Any failure is swallowed, so
    ''' the next tick simply tries again.
    ''' </summary>
    Private Sub RevisarSaludo()
        If _codigo = "" Then Exit Sub
        Try : _tablero = ClienteApi.ObtenerTableroReplica() : Catch : Exit Sub : End Try
        Dim sitio = _tablero.Sitios.FirstOrDefault(Function(x) String.Equals(x.Codigo, _codigo, StringComparison.OrdinalIgnoreCase))
        ' If the site is no longer on the dashboard, step 4 keeps its last state and the timer
        ' keeps running.
        If sitio IsNot Nothing Then PintarSaludo(sitio)
    End Sub

    Private Sub PintarSaludo(s As SitioTableroDTO)
        ' Any recorded last connection counts as the first greeting.
        If s.UltimaConexion IsNot Nothing Then
            ' Polling ends here. A later F5 repaints the step as done without starting the timer
            ' again.
            espera.Stop()
            Paso(3, "ok")
            lbl4.Text = $"Enlazado: la sucursal {s.Codigo} saludo el {ReplicaUI.Fecha(s.UltimaConexion)}. Ya aparece en el tablero de replica."
            lbl4.ForeColor = Color.DarkGreen
        Else
            Paso(3, "espera")
            lbl4.Text = $"Esperando el primer saludo de {s.Codigo}... (se revisa cada 5 segundos). En la sucursal: Replica > Conectar a un central."
            lbl4.ForeColor = Color.DarkOrange
            ' This starts polling when the wizard opens on a site that has not greeted yet,
            ' because Cargar itself never starts the timer.
            If Not espera.Enabled Then espera.Start()
        End If
    End Sub
End Class
