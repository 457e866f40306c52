Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.ServiceProcess
Imports Npgsql

''' <summary>
''' Tray-resident panel. Closing it hides it, a 3-second heartbeat polls the service, health and
''' firewall, and every service action goes through ConAccion.
''' </summary>
Public Class PanelForm

    ' Estado de la activacion del servidor con el portal (0061), para el boton del panel y la identidad
    Private _activacion As EstadoActivacionServidor
    ''' <summary>
    ''' Counts heartbeats so the activation is read every 20th one.
    ''' </summary>
    Private _latidosActivacion As Integer

    ' ===== Configuracion guardada =====
    ' Si la URL guardada apunta a la maquina (localhost) o a una IP vieja de DHCP, el panel
    ' sugiere la de la red actual del servidor y avisa del cambio cuando este formulario se calcula.
    Private avisoUrlVieja As String = ""
    Private Const NotaUrlNormal As String =
        "El puerto HTTP se guarda en appsettings.Production.json (nunca en appsettings.json, que se pisa al actualizar)." & vbCrLf &
        "Si cambias el puerto, la URL de arriba es la que hay que dejarle a cada terminal (Sistema > Servidor, en el cliente)."

    ' ===== Conexiones guardadas (una por cliente) =====
    ' Evita que cargar o cambiar la lista dispare el vaciado de botones
    Private cargandoConexiones As Boolean = False
    ' Una conexion que conectó queda sellada con la fecha; se sella una sola vez por carga del panel
    Private exitoSellado As Boolean = False

    ' Examen del firewall: corrida aparte para que el latido del panel no se detenga con netsh
    ' y para no revisarlo en cada latido.
    Private firewallRevisadoEn As Long = 0L
    ''' <summary>
    ''' -1 never equals a real port, so the first check always runs.
    ''' </summary>
    Private firewallPuertoRevisado As Integer = -1
    Private firewallRevisando As Boolean = False
    Private acomodandoUrl As Boolean = False

    ' ===== Latido del panel =====
    ' Si hay una accion en curso (modo reposo: no se toma otra).
    Private ocupado As Boolean = False
    Private refrescando As Boolean = False
    Private ultimaSaludRespondio As Boolean = False

    ' ===== Area de notificacion y cierre al tray =====
    Private salirDeVerdad As Boolean = False
    Private yaAvisoQueSeEscondio As Boolean = False
    Private colorIconoActual As Color = Color.Empty
    Private iconoDibujado As Icon = Nothing
    Private _iconoVentanaPuesto As Boolean = False

    ''' <summary>
    ''' Frees the icon handle that Bitmap.GetHicon creates.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="DestroyIcon", SetLastError:=True)>
    Private Shared Function DestroyIcon(handle As IntPtr) As Boolean
    End Function

    Public Sub New()
        MyBase.New()
        AddHandler Shown, Sub() OjoContrasena.Aplicar(Me)

        Text = "Panel del servidor TELTAREL Agrícola"
        Width = 1220
        Height = 990
        MinimumSize = New Size(1020, 850)
        StartPosition = FormStartPosition.CenterScreen

        Construir()
        ConstruirBandeja()
        CargarConfiguracion()
        ' The 3000 ms is the heartbeat. A full refresh also runs once the window is shown, so the
        ' panel does not start blank.
        temporizador.Interval = 3000
        AddHandler temporizador.Tick, AddressOf AlLatir
        temporizador.Start()
        ' Primer latido de la identidad al abrir el panel: el del intervalo es cada minuto. Asi el
        ' letrero muestra el estado de la activacion y el boton se ve desde el primer momento.
        AddHandler Shown, Async Sub(s, ev) Await RefrescarActivacion()
        AddHandler Shown,
            Async Sub()
                RefrescarLog()
                Await Refrescar()
            End Sub
    End Sub

    Private Sub Construir()
        ConstruirServicio()
        ConstruirSalud()
        ConstruirConfiguracion()
        ConstruirLog()
        ConstruirIdentidad()
        ConstruirMenu()
    End Sub

    ' Letrero de identidad arriba de todo: el panel no tiene donde ponerlo en las pestanas, asi
    ' que baja los controles 34 pixeles y lo mete en la fila de arriba.
    Private Sub ConstruirIdentidad()
        ' This must run after every group box is added and before ConstruirMenu. The menu then
        ' pushes this label down along with everything else and sits above it.
        For Each c As Control In Controls
            c.Top += 34
        Next
        Height += 34

        ' The width is taken from the client area at this point. The anchors keep the label
        ' stretched after that.
        lblIdentidad.SetBounds(0, 0, ClientSize.Width, 34)
        lblIdentidad.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblIdentidad.Font = New Font("Segoe UI Semibold", 11)
        lblIdentidad.ForeColor = Color.White
        lblIdentidad.TextAlign = ContentAlignment.MiddleLeft
        lblIdentidad.Padding = New Padding(16, 0, 0, 0)
        Controls.Add(lblIdentidad)
        PintarIdentidad()
    End Sub

    ' Lee la personalizacion y pinta el letrero (fondo, texto y titulo de la ventana).
    ' "DESARROLLO · instalacion principal" o "PRODUCCION · <cliente>"; al titulo le agrega el
    ' rol del servidor (principal/nodo/worker).
    Private Sub PintarIdentidad()
        Dim d As IdentidadInstalacion.DatosIdentidad = IdentidadInstalacion.Leer()
        Dim cliente As String = d.Cliente
        ' The activation text is left out on development installs and whenever there is no
        ' reading.
        Dim quien As String = If(cliente = "", "", "  ·  " & cliente) &
                              If(d.Vigencia = "", "", "  ·  " & d.Vigencia) &
                              If(d.EsDesarrollo OrElse _activacion Is Nothing, "", "  ·  " & TextoActivacion(_activacion))
        If d.EsDesarrollo Then
            lblIdentidad.BackColor = Color.FromArgb(&H0, &H96, &HDC)
            lblIdentidad.Text = "DESARROLLO" & quien
        Else
            lblIdentidad.BackColor = Color.FromArgb(&H0, &H80, &H50)
            lblIdentidad.Text = "PRODUCCIÓN" & quien
        End If
        Text = "Panel del servidor TELTAREL Agrícola  —  " & d.Rol & If(cliente = "", "", " · " & cliente)
    End Sub

    ' El estado segun el portal como se le lee al capturista: si esta al dia, tranquilo; si el
    ' portal espera confirmacion del pago, que se active; si la activacion se rechazo, con color.
    Private Shared Function TextoActivacion(e As EstadoActivacionServidor) As String
        ' A null state is treated as "" and compared in upper case, so the portal's casing does
        ' not matter. Unknown states are shown exactly as received.
        Select Case (If(e.Estado, "")).ToUpperInvariant()
            Case "AL_DIA" : Return "ACTIVADO" & If(e.UltimaConfirmacion.HasValue, " (confirmado " & e.UltimaConfirmacion.Value.ToString("dd/MM/yyyy") & ")", "")
            Case "POR_CONFIRMAR" : Return "SIN CONFIRMAR" & If(e.UltimaConfirmacion.HasValue, " desde " & e.UltimaConfirmacion.Value.ToString("dd/MM/yyyy"), "")
            Case "GRACIA_VENCIDA" : Return "SIN CONFIRMAR, GRACIA VENCIDA"
            Case "RECHAZADA" : Return "ACTIVACION RECHAZADA"
            Case "SIN_LICENCIA" : Return "SIN LICENCIA"
            Case Else : Return If(e.Estado, "")
        End Select
    End Function

    ' El boton del panel refleja el estado: llama la atencion cuando hay que activar y queda
    ' tranquilo cuando todo esta confirmado, con su fecha a la vista.
    Private Sub PintarBotonActivar()
        Dim e = _activacion
        Dim tip As New ToolTip()
        If e Is Nothing Then
            ' Todavia no hay lectura: se habilita si el API respondio.
            btnActivarServidor.Text = "Activar servidor"
            btnActivarServidor.ForeColor = SystemColors.ControlText
            ' With no reading yet, the button depends on the last health result. Once a reading
            ' exists it is always enabled.
            btnActivarServidor.Enabled = ultimaSaludRespondio
            Return
        End If
        ' Siempre se habilita: si ya esta al dia se vuelve a activar (renueva la licencia y
        ' reconfirma la activacion con el portal).
        btnActivarServidor.Enabled = True
        If String.Equals(e.Estado, "AL_DIA", StringComparison.OrdinalIgnoreCase) Then
            btnActivarServidor.Text = "Activado" & If(e.UltimaConfirmacion.HasValue, " · " & e.UltimaConfirmacion.Value.ToString("dd/MM"), "")
            btnActivarServidor.ForeColor = Color.DarkGreen
        Else
            btnActivarServidor.Text = "Activar servidor"
            btnActivarServidor.ForeColor = If(String.Equals(e.Estado, "POR_CONFIRMAR", StringComparison.OrdinalIgnoreCase),
                Color.DarkOrange, Color.Firebrick)
        End If
        tip.SetToolTip(btnActivarServidor, TextoActivacion(e) & If(e.Mensaje = "", "", " -- " & e.Mensaje))
    End Sub

    ' La personalizacion se puede clonar o cambiar en caliente: al abrir el panel se vuelve a
    ' leer y a pintar, para que el letrero y el titulo sigan a la instalacion real.
    Private Sub RepintarIdentidad()
        PintarIdentidad()
    End Sub

    ' ===== Menu superior =====
    ' Es el menu principal del panel: desde aqui salen el ABA, los servicios y la clave de
    ' fabrica del admin.
    Private Sub ConstruirMenu()
        Dim menu As New MenuStrip With {.Dock = DockStyle.Top}
        Dim menuImplementacion As New ToolStripMenuItem("&Implementacion")
        Dim crear As New ToolStripMenuItem("Crear &instalacion...")
        AddHandler crear.Click, Sub() AbrirAlta(True)
        Dim nuevaEmpresa As New ToolStripMenuItem("Crear &empresa en esta instalacion...")
        AddHandler nuevaEmpresa.Click, Sub() AbrirAlta(False)
        Dim importar As New ToolStripMenuItem("I&mportar")
        Dim porAba As New ToolStripMenuItem("Access (&ABA)...")
        AddHandler porAba.Click,
            Sub()
                Using f As New ImportarAccessForm()
                    f.ShowDialog(Me)
                End Using
            End Sub
        importar.DropDownItems.Add(porAba)
        Dim porKepler As New ToolStripMenuItem("&Kepler (RP PgAdmin)...")
        AddHandler porKepler.Click,
            Sub()
                Using f As New ImportarKeplerForm()
                    f.ShowDialog(Me)
                End Using
            End Sub
        importar.DropDownItems.Add(porKepler)
        Dim porChecador As New ToolStripMenuItem("Reloj &checador (MySQL)...")
        AddHandler porChecador.Click,
            Sub()
                Using f As New ImportarChecadorForm()
                    f.ShowDialog(Me)
                End Using
            End Sub
        importar.DropDownItems.Add(porChecador)
        Dim otroTeltarel As New ToolStripMenuItem("Otro &TELTAREL (instalacion completa o una empresa)...")
        AddHandler otroTeltarel.Click,
            Sub()
                Using f As New ImportarTeltarelForm()
                    f.ShowDialog(Me)
                End Using
                ' Llevarse una empresa de otra instalacion trae su conexion: sembrarla en la lista.
                CargarConexionesGuardadas()
            End Sub
        importar.DropDownItems.Add(otroTeltarel)
        Dim copias As New ToolStripMenuItem("&Copias: exportar / importar / traer de un deploy")
        Dim traer As New ToolStripMenuItem("&Traer de un deploy (por la red)...")
        AddHandler traer.Click, Sub() AbrirCopias(CopiaDeployForm.ModoCopia.Traer)
        Dim importarArchivo As New ToolStripMenuItem("&Importar copia desde archivo...")
        AddHandler importarArchivo.Click, Sub() AbrirCopias(CopiaDeployForm.ModoCopia.Importar)
        Dim exportar As New ToolStripMenuItem("&Exportar a archivo...")
        AddHandler exportar.Click, Sub() AbrirCopias(CopiaDeployForm.ModoCopia.Exportar)
        Dim usuarioLectura As New ToolStripMenuItem("&Usuario de solo lectura para copias...")
        ' Receta de los usuarios de solo lectura para exportar copias.
        AddHandler usuarioLectura.Click,
            Sub()
                Using f As New UsuarioLecturaForm()
                    f.ShowDialog(Me)
                End Using
            End Sub
        copias.DropDownItems.AddRange(New ToolStripItem() {
            traer, importarArchivo, New ToolStripSeparator(), exportar, usuarioLectura})
        Dim activar As New ToolStripMenuItem("&Activar servidor (licencia del portal)...")
        AddHandler activar.Click, AddressOf AbrirActivarServidor
        Dim claveAdmin As New ToolStripMenuItem("Restaurar la clave de &fabrica del admin...")
        AddHandler claveAdmin.Click, AddressOf RestaurarClaveAdmin
        Dim respaldo As New ToolStripMenuItem("&Respaldo de la instalacion (horario, nube, bitacora)...")
        ' Los servidores de este cliente programan su actualizacion; el panel es donde se ven la
        ' version, las notas del release y se instala sin una sola consola.
        Dim actualizacion As New ToolStripMenuItem("Act&ualizaciones del servidor (version, notas, instalar)...")
        AddHandler actualizacion.Click, AddressOf AbrirActualizacionEnNavegador
        ' Dispositivos Android (tabletas): instalar el certificado de la instalacion en el sistema.
        Dim certificadoTableta As New ToolStripMenuItem("&Tabletas: instalar certificado (QR)...")
        AddHandler certificadoTableta.Click, AddressOf AbrirCertificadoTableta
        ' Impresoras del SERVIDOR (tickets y reportes), a traves de los clientes de impresion.
        Dim impresoras As New ToolStripMenuItem("&Impresoras del servidor (tickets y reportes)...")
        AddHandler impresoras.Click,
            Sub()
                Using f As New ImpresorasServidorForm()
                    f.ShowDialog(Me)
                End Using
            End Sub
        AddHandler respaldo.Click, AddressOf AbrirRespaldo
        Dim restaurar As New ToolStripMenuItem("Restaurar (por instalacion o por empresa) -- pendiente") With {.Enabled = False}
        ' Un peligro distinto, pegado: con el menu "Implementacion" se arma todo desde cero; aqui,
        ' la empresa que ya esta pero se quiere tumbar y volver a importar.
        Dim inicializar As New ToolStripMenuItem("I&nicializar empresa (borra sus datos)...")
        AddHandler inicializar.Click,
            Sub()
                Using f As New InicializarForm()
                    f.ShowDialog(Me)
                End Using
            End Sub
        ' Las actas de las entregas se firman a mano: aqui salen impresas, con el cliente, los
        ' equipos y los datos de cada punto de guardia listos para firma.
        Dim actaArranque As New ToolStripMenuItem("&Acta de arranque (para firmar)...")
        AddHandler actaArranque.Click,
            Sub()
                Using f As New ActaArranqueForm()
                    f.ShowDialog(Me)
                End Using
            End Sub
        menuImplementacion.DropDownItems.AddRange(New ToolStripItem() {
            crear, nuevaEmpresa, New ToolStripSeparator(), importar, actaArranque, copias, activar, actualizacion, impresoras,
            certificadoTableta, claveAdmin, New ToolStripSeparator(),
            respaldo, restaurar, New ToolStripSeparator(), inicializar})

        menu.Items.Add(menuImplementacion)
        MainMenuStrip = menu
        ' The height is read before the menu is added, so the loop below shifts only the older
        ' controls and not the menu itself.
        Dim altoMenu As Integer = menu.PreferredSize.Height
        For Each c As Control In Controls
            c.Top += altoMenu
        Next
        Height += altoMenu
        Controls.Add(menu)
    End Sub

    ' Copias: traer de un deploy, importar o exportar un archivo. Si la copia cambio el
    ' servicio, se recarga la configuracion.
    Private Sub AbrirCopias(modo As CopiaDeployForm.ModoCopia)
        ' The configuration is reloaded only when the copy reports a change to the service.
        ' Resetting exitoSellado lets the new connection be stamped again.
        Using f As New CopiaDeployForm(modo)
            f.ShowDialog(Me)
            If f.CambioElServicio Then
                exitoSellado = False
                CargarConfiguracion()
            End If
        End Using
        ' Importar puede haber traido la conexion del cliente (appsettings.Production.json):
        ' sembrarla ahora y no el dia del primer escritorio roto.
        CargarConexionesGuardadas()
        RepintarIdentidad()
    End Sub

    ' Alta de una instalacion o de una empresa en la maquina del panel.
    Private Sub AbrirAlta(esInstalacion As Boolean)
        Using f As New CrearInstalacionForm(esInstalacion)
            ' Only a dialog closed with OK reloads anything.
            If f.ShowDialog(Me) = DialogResult.OK Then
                ' Crear una instalacion o una empresa cambia lo que hay en la instalacion: el
                ' panel se actualiza solo, como al importar copias.
                exitoSellado = False
                CargarConfiguracion()
                CargarConexionesGuardadas()
            End If
        End Using
    End Sub

    ' ===== Columna del servicio =====
    Private Sub ConstruirServicio()
        Dim grupo As New GroupBox() With {.Text = "Servicio de Windows", .Left = 24, .Top = 16, .Width = 580, .Height = 300}
        grupo.Anchor = AnchorStyles.Top Or AnchorStyles.Left
        Controls.Add(grupo)

        lblEstado.SetBounds(20, 32, 540, 34)
        lblEstado.Font = New Font(Font.FontFamily, 15, FontStyle.Bold)
        grupo.Controls.Add(lblEstado)

        lblTipoInicio.SetBounds(20, 72, 540, 20)
        grupo.Controls.Add(lblTipoInicio)

        lblRutaExe.SetBounds(20, 96, 540, 32)
        lblRutaExe.ForeColor = Color.Gray
        lblRutaExe.Font = New Font(Font.FontFamily, 8)
        grupo.Controls.Add(lblRutaExe)

        btnIniciar.Text = "Iniciar"
        btnIniciar.SetBounds(20, 140, 130, 38)
        AddHandler btnIniciar.Click, Async Sub() Await ConAccion("Iniciando el servicio...", Sub() ServicioRp.Iniciar(45))
        grupo.Controls.Add(btnIniciar)

        btnDetener.Text = "Detener"
        btnDetener.SetBounds(160, 140, 130, 38)
        AddHandler btnDetener.Click, Async Sub() Await ConAccion("Deteniendo el servicio...", Sub() ServicioRp.Detener(45))
        grupo.Controls.Add(btnDetener)

        btnReiniciar.Text = "Reiniciar"
        btnReiniciar.SetBounds(300, 140, 130, 38)
        AddHandler btnReiniciar.Click, Async Sub() Await ConAccion("Reiniciando el servicio...", Sub() ServicioRp.Reiniciar(45))
        grupo.Controls.Add(btnReiniciar)

        btnInstalar.Text = "Instalar servicio"
        btnInstalar.SetBounds(20, 192, 180, 38)
        AddHandler btnInstalar.Click, AddressOf InstalarServicio
        grupo.Controls.Add(btnInstalar)

        btnDesinstalar.Text = "Desinstalar servicio"
        btnDesinstalar.SetBounds(210, 192, 180, 38)
        AddHandler btnDesinstalar.Click, AddressOf DesinstalarServicio
        grupo.Controls.Add(btnDesinstalar)

        btnBuscarExe.Text = "Buscar exe..."
        btnBuscarExe.SetBounds(400, 192, 160, 38)
        AddHandler btnBuscarExe.Click, AddressOf BuscarExeServidor
        grupo.Controls.Add(btnBuscarExe)
    End Sub

    ' ===== Columna de salud =====
    Private Sub ConstruirSalud()
        Dim grupo As New GroupBox() With {.Text = "Salud del sistema", .Left = 624, .Top = 16, .Width = 566, .Height = 300}
        grupo.Anchor = AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Left
        Controls.Add(grupo)
        ' lblApi es el renglon del latido: ancla izquierda + derecha para que se estire cuando
        ' el panel se ensancha (maximizado).
        lblApi.SetBounds(20, 36, 520, 24)
        lblApi.Font = New Font(Font, FontStyle.Bold)
        lblApi.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblApi)

        lblBd.SetBounds(20, 66, 520, 24)
        lblBd.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblBd)

        lblVersion.SetBounds(20, 96, 520, 24)
        lblVersion.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblVersion)

        lblUrlLocal.SetBounds(20, 126, 520, 24)
        lblUrlLocal.ForeColor = Color.Gray
        lblUrlLocal.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblUrlLocal)

        lblNotaSalud.Text = "Que el servicio este corriendo no basta: si la base de datos no responde," & vbCrLf &
            "el servidor esta arriba pero el punto de venta no puede operar."
        lblNotaSalud.SetBounds(20, 156, 520, 34)
        lblNotaSalud.ForeColor = Color.Gray
        lblNotaSalud.Font = New Font(Font.FontFamily, 8)
        lblNotaSalud.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblNotaSalud)

        ' Cuando hay avisos, o algo responde el puerto pero no es este servicio, este texto
        ' reemplaza a la nota de arriba.
        lblAvisoProceso.SetBounds(20, 152, 520, 40)
        lblAvisoProceso.ForeColor = Color.DarkOrange
        lblAvisoProceso.Font = New Font(Font.FontFamily, 8, FontStyle.Bold)
        lblAvisoProceso.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblAvisoProceso.Visible = False
        grupo.Controls.Add(lblAvisoProceso)
        lblAvisoProceso.BringToFront()

        ' The firewall row sits at 238, below the button row that ends at 230 (196 + 34).
        lblAvisoFirewall.SetBounds(20, 238, 390, 40)
        lblAvisoFirewall.ForeColor = Color.Firebrick
        lblAvisoFirewall.Font = New Font(Font.FontFamily, 8, FontStyle.Bold)
        lblAvisoFirewall.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblAvisoFirewall.Visible = False
        grupo.Controls.Add(lblAvisoFirewall)

        btnRepararFirewall.Text = "Reparar firewall"
        btnRepararFirewall.SetBounds(416, 242, 130, 32)
        btnRepararFirewall.Visible = False
        AddHandler btnRepararFirewall.Click, AddressOf RepararFirewall
        grupo.Controls.Add(btnRepararFirewall)

        btnAbrirNavegador.Text = "Ver estado del servidor"
        ' Top=196: deja hueco para el renglon de 40px del aviso (152..192), asi el boton queda
        ' debajo del aviso y no lo monta.
        btnAbrirNavegador.SetBounds(20, 196, 170, 34)
        AddHandler btnAbrirNavegador.Click, AddressOf AbrirSaludEnNavegador
        grupo.Controls.Add(btnAbrirNavegador)

        btnActualizarServidor.Text = "Actualizar este servidor"
        btnActualizarServidor.SetBounds(198, 196, 170, 34)
        AddHandler btnActualizarServidor.Click, AddressOf AbrirActualizacionEnNavegador
        grupo.Controls.Add(btnActualizarServidor)

        btnActivarServidor.Text = "Activar servidor"
        btnActivarServidor.SetBounds(376, 196, 170, 34)
        AddHandler btnActivarServidor.Click, AddressOf AbrirActivarServidor
        grupo.Controls.Add(btnActivarServidor)
    End Sub

    ' ===== Configuracion =====
    Private Sub ConstruirConfiguracion()
        Dim grupo As New GroupBox() With {.Text = "Conexion a la base de datos y puerto", .Left = 24, .Top = 330, .Width = 1166, .Height = 262}
        ' Se estira a lo ancho al maximizar.
        grupo.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grupo)

        ' Renglon de host/puerto/usuario/password (Top=40) y renglon de base, esquema, puerto
        ' HTTP y URL (Top=80): son de ancho fijo.
        UiHelpers.AgregarCampo(grupo, "Host PostgreSQL", 20, 40, txtHost, 210, 24, 110)
        UiHelpers.AgregarCampo(grupo, "Puerto PostgreSQL", 370, 40, txtPuertoBd, 80, 24, 125)
        UiHelpers.AgregarCampo(grupo, "Usuario", 600, 40, txtUsuario, 170, 24, 70)
        UiHelpers.AgregarCampo(grupo, "Password", 860, 40, txtPassword, 200, 24, 70)
        txtPassword.PasswordChar = "*"c
        ' La base se escribe aqui o se "busca" con el boton de al lado, que lista las del propio
        ' servidor y su dueña.
        UiHelpers.AgregarCampo(grupo, "Base de datos", 20, 80, txtBaseDatos, 186, 24, 110)
        ' Tag holds the tooltip text that is read back just below.
        Dim botonBases As New Button() With {.Text = "...", .Tag = "Ver las bases de este servidor y de quien es cada una"}
        botonBases.SetBounds(txtBaseDatos.Right + 4, txtBaseDatos.Top, 30, txtBaseDatos.Height)
        Dim tipBases As New ToolTip()
        tipBases.SetToolTip(botonBases, Convert.ToString(botonBases.Tag))
        AddHandler botonBases.Click, AddressOf ElegirBaseDatos
        grupo.Controls.Add(botonBases)
        UiHelpers.AgregarCampo(grupo, "Esquema", 360, 80, txtEsquema, 84, 24, 62)
        UiHelpers.AgregarCampo(grupo, "Puerto HTTP", 520, 80, txtPuertoHttp, 70, 24, 90)
        UiHelpers.AgregarCampo(grupo, "URL para las terminales", 690, 80, txtUrlServidor, 250, 24, 160)

        ' Conexiones guardadas: una por cliente, para no retipear los datos al pasar de uno a otro
        Dim lblConexiones As New Label() With {.Text = "Conexiones guardadas (una por cliente) -- elegir una llena los datos de arriba",
            .Left = 20, .Top = 112, .Width = 540, .Height = 18, .ForeColor = Color.Gray}
        grupo.Controls.Add(lblConexiones)
        ' DropDownList blocks free typing, so SelectedItem is always a saved connection or
        ' nothing.
        cboConexion.DropDownStyle = ComboBoxStyle.DropDownList
        cboConexion.DisplayMember = "EtiquetaServidor"
        cboConexion.SetBounds(20, 132, 360, 24)
        AddHandler cboConexion.SelectedIndexChanged, AddressOf ElegirConexionGuardada
        grupo.Controls.Add(cboConexion)
        btnGuardarComoConexion.Text = "Guardar como..."
        btnGuardarComoConexion.SetBounds(388, 131, 132, 26)
        AddHandler btnGuardarComoConexion.Click, AddressOf GuardarComoConexion
        grupo.Controls.Add(btnGuardarComoConexion)
        btnQuitarConexion.Text = "✕"
        btnQuitarConexion.SetBounds(528, 131, 32, 26)
        tipBases.SetToolTip(btnQuitarConexion, "Quitar esta conexion de la lista (y, con la clave maestra, borrar su base)")
        AddHandler btnQuitarConexion.Click, AddressOf QuitarConexionGuardada
        grupo.Controls.Add(btnQuitarConexion)
        lblAyudaConexion.SetBounds(20, 162, 540, 34)
        lblAyudaConexion.ForeColor = Color.Gray
        lblAyudaConexion.Font = New Font(Font.FontFamily, 8)
        grupo.Controls.Add(lblAyudaConexion)

        ' Las direcciones de ESTE servidor, para no tener que buscarlas a mano para la terminal:
        ' no se captura nada, se toca una y queda en la caja de arriba.
        Dim lblDirecciones As New Label() With {.Text = "Direcciones de este servidor (toca una para ponerla arriba)",
            .Left = 590, .Top = 112, .Width = 420, .Height = 18, .ForeColor = Color.Gray}
        grupo.Controls.Add(lblDirecciones)
        ' Se estira a lo ancho al maximizar.
        lstDirecciones.SetBounds(590, 132, 550, 66)
        lstDirecciones.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Without this, the list box would snap to a whole number of rows instead of keeping 66
        ' px.
        lstDirecciones.IntegralHeight = False
        grupo.Controls.Add(lstDirecciones)
        LlenarDireccionesDelServidor()
        AddHandler lstDirecciones.SelectedIndexChanged,
            Sub()
                ' The placeholder for a machine with no address is a plain string, so picking it
                ' does nothing.
                Dim sugerida = TryCast(lstDirecciones.SelectedItem, UrlSugerida)
                If sugerida Is Nothing Then Return
                txtUrlServidor.Text = sugerida.Url
            End Sub

        btnGuardarConfig.Text = "Guardar y reiniciar el servicio"
        btnGuardarConfig.SetBounds(20, 206, 220, 36)
        AddHandler btnGuardarConfig.Click, AddressOf GuardarConfiguracion
        grupo.Controls.Add(btnGuardarConfig)

        Dim btnProbar As New Button() With {.Text = "Probar conexion", .Left = 248, .Top = 206, .Width = 150, .Height = 36}
        AddHandler btnProbar.Click, AddressOf ProbarConexion
        grupo.Controls.Add(btnProbar)

        lblNotaUrl.Text = NotaUrlNormal
        lblNotaUrl.SetBounds(540, 206, 620, 40)
        lblNotaUrl.ForeColor = Color.Gray
        lblNotaUrl.Font = New Font(Font.FontFamily, 8)
        lblNotaUrl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(lblNotaUrl)
    End Sub

    ' ===== Bitacora =====
    Private Sub ConstruirLog()
        Dim grupo As New GroupBox() With {.Text = "Bitacora del servidor", .Left = 24, .Top = 604, .Width = 1166, .Height = 278}
        ' Se estira a lo ancho Y a lo largo.
        grupo.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(grupo)

        ' La bitacora crece a lo ancho y a lo largo; los botones se quedan abajo-izquierda y la
        ' bitacora llega hasta arriba de su renglon.
        txtLog.SetBounds(20, 28, 1126, 204)
        txtLog.Multiline = True
        txtLog.ReadOnly = True
        txtLog.ScrollBars = ScrollBars.Both
        txtLog.WordWrap = False
        txtLog.BackColor = Color.White
        txtLog.Font = New Font("Consolas", 9)
        txtLog.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        grupo.Controls.Add(txtLog)

        btnActualizarLog.Text = "Actualizar"
        btnActualizarLog.SetBounds(20, 238, 130, 32)
        btnActualizarLog.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnActualizarLog.Click, Sub() RefrescarLog()
        grupo.Controls.Add(btnActualizarLog)

        btnAbrirCarpetaLogs.Text = "Abrir carpeta de logs"
        btnAbrirCarpetaLogs.SetBounds(160, 238, 190, 32)
        btnAbrirCarpetaLogs.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left
        AddHandler btnAbrirCarpetaLogs.Click, AddressOf AbrirCarpetaLogs
        grupo.Controls.Add(btnAbrirCarpetaLogs)
    End Sub

    ' ===== Area de notificacion y cierre al tray =====
    Private Sub ConstruirBandeja()
        AddHandler menuAbrir.Click, Sub() MostrarPanel()
        AddHandler menuIniciar.Click, Async Sub() Await ConAccion("Iniciando el servicio...", Sub() ServicioRp.Iniciar(45))
        AddHandler menuDetener.Click, Async Sub() Await ConAccion("Deteniendo el servicio...", Sub() ServicioRp.Detener(45))
        AddHandler menuReiniciar.Click, Async Sub() Await ConAccion("Reiniciando el servicio...", Sub() ServicioRp.Reiniciar(45))
        AddHandler menuSalir.Click, Sub() CerrarDeVerdad()

        menuAbrir.Font = New Font(menuAbrir.Font, FontStyle.Bold)
        menuBandeja.Items.AddRange(New ToolStripItem() {
            menuAbrir, New ToolStripSeparator(),
            menuIniciar, menuDetener, menuReiniciar,
            New ToolStripSeparator(), menuSalir})

        iconoBandeja.ContextMenuStrip = menuBandeja
        iconoBandeja.Text = "TELTAREL Agrícola -- consultando el servicio..."
        iconoBandeja.Visible = True
        AddHandler iconoBandeja.DoubleClick, Sub() MostrarPanel()
        PintarIcono(Color.Gray, "TELTAREL Agrícola -- consultando el servicio...")
    End Sub

    ' El icono del area de notificacion es un circulo dibujado: de color, con su borde, del
    ' tamano que marca un icono de bandeja. Se redibuja solo cuando el color cambia.
    Private Sub PintarIcono(colorIcono As Color, textoAyuda As String)
        ' Tooltips longer than 63 characters are cut to 60 characters plus "...", which is exactly
        ' 63. The text is updated on every call, even when the colour is unchanged.
        iconoBandeja.Text = If(textoAyuda.Length > 63, textoAyuda.Substring(0, 60) & "...", textoAyuda)
        ' colorIconoActual starts as Color.Empty, so the first call always draws. After that, only
        ' a colour change creates a new bitmap and icon handle.
        If colorIcono = colorIconoActual Then Return
        colorIconoActual = colorIcono

        Dim viejo As Icon = iconoDibujado
        ' The circle is 26 px at offset 3 inside a 32 px bitmap, which leaves a 3 px margin so the
        ' 2 px border is not clipped.
        Using mapa As New Bitmap(32, 32)
            Using g As Graphics = Graphics.FromImage(mapa)
                g.SmoothingMode = SmoothingMode.AntiAlias
                g.Clear(Color.Transparent)
                Using relleno As New SolidBrush(colorIcono)
                    g.FillEllipse(relleno, 3, 3, 26, 26)
                End Using
                Using borde As New Pen(Color.FromArgb(200, 20, 20, 20), 2)
                    g.DrawEllipse(borde, 3, 3, 26, 26)
                End Using
            End Using
            ' GetHicon returns an unmanaged handle that Icon.FromHandle does not take ownership
            ' of. The Clone gives the form an icon it owns, and DestroyIcon releases the original
            ' handle right away.
            Dim hIcono As IntPtr = mapa.GetHicon()
            Try
                iconoDibujado = CType(Icon.FromHandle(hIcono).Clone(), Icon)
            Finally
                If Net48Compat.IsWindows() Then DestroyIcon(hIcono)
            End Try
        End Using
        iconoBandeja.Icon = iconoDibujado
        ' La ventana y la barra de tareas llevan el icono de la APLICACION (el mismo del
        ' instalador), para que panel, barra y bandeja se reconozcan como el mismo programa.
        If Not _iconoVentanaPuesto Then
            _iconoVentanaPuesto = True
            Try
                Icon = Icon.ExtractAssociatedIcon(System.Windows.Forms.Application.ExecutablePath)
            Catch
                ' Sin icono porque si: la ventana sale con el de siempre.
            End Try
        End If
        ' The previous icon is disposed only after the tray holds the new one, so the NotifyIcon
        ' never points at a disposed icon.
        If viejo IsNot Nothing Then viejo.Dispose()
    End Sub

    Private Sub ActualizarBandeja(estado As ServiceControllerStatus?)
        ' Nothing means not installed, orange like a pending state.
        If estado Is Nothing Then
            PintarIcono(Color.DarkOrange, "TELTAREL: el servicio no esta instalado")
        ElseIf estado = ServiceControllerStatus.Stopped Then
            PintarIcono(Color.Firebrick, "TELTAREL: servicio DETENIDO")
        ElseIf estado = ServiceControllerStatus.Running Then
            Dim sinApi As String = If(ultimaSaludRespondio, "", "  (el API no responde)")
            PintarIcono(Color.FromArgb(0, 160, 0), "TELTAREL: servicio corriendo" & sinApi)
        Else
            PintarIcono(Color.DarkOrange, "TELTAREL: " & TextoEstado(estado.Value))
        End If
    End Sub

    Private Sub MostrarPanel()
        Show()
        ' Show alone does not bring a minimized window back.
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        BringToFront()
        Activate()
    End Sub

    ' X, Alt+F4 y salir del usuario: el panel se esconde. Solo el menu Salir cierra de verdad.
    Private Sub CerrarDeVerdad()
        salirDeVerdad = True
        Close()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Only UserClosing is turned into hiding. Shutdown, Task Manager or an application exit
        ' still close the form.
        If e.CloseReason = CloseReason.UserClosing AndAlso Not salirDeVerdad Then
            e.Cancel = True
            Hide()
            ' The balloon is shown once per run of the panel, for 5000 ms.
            If Not yaAvisoQueSeEscondio Then
                yaAvisoQueSeEscondio = True
                iconoBandeja.BalloonTipTitle = "TELTAREL Agrícola sigue vigilando el servicio"
                iconoBandeja.BalloonTipText = "El panel se quedo en el area de notificacion. Doble clic para abrirlo," & vbCrLf &
                    "o clic derecho para iniciar, detener o salir."
                iconoBandeja.BalloonTipIcon = ToolTipIcon.Info
                iconoBandeja.ShowBalloonTip(5000)
            End If
        Else
            ' The timer is stopped and the tray icon hidden before the base close. No tick then
            ' runs on a closing form, and no stale icon stays in the notification area.
            temporizador.Stop()
            iconoBandeja.Visible = False
            MyBase.OnFormClosing(e)
        End If
    End Sub

    Private Shared Function TextoEstado(s As ServiceControllerStatus) As String
        Select Case s
            Case ServiceControllerStatus.StartPending : Return "Iniciando..."
            Case ServiceControllerStatus.StopPending : Return "Deteniendose..."
            Case ServiceControllerStatus.Paused : Return "En pausa"
            Case Else : Return s.ToString()
        End Select
    End Function

    Private Sub MostrarAviso(texto As String)
        lblAvisoProceso.Text = texto
        ' A non-empty text shows the warning and hides the note. An empty text does the reverse.
        lblAvisoProceso.Visible = texto <> ""
        lblNotaSalud.Visible = (texto = "")
    End Sub

    Private Sub RefrescarLog()
        ' Only the last 300 lines are shown. The caret then moves to the end so the newest lines
        ' are visible.
        txtLog.Text = ServicioRp.UltimasLineasLog(300)
        txtLog.SelectionStart = txtLog.TextLength
        txtLog.ScrollToCaret()
    End Sub

    Private Sub DeshabilitarBotones()
        btnIniciar.Enabled = False
        btnDetener.Enabled = False
        btnReiniciar.Enabled = False
        btnInstalar.Enabled = False
        btnDesinstalar.Enabled = False
        btnRepararFirewall.Enabled = False
        menuIniciar.Enabled = False
        menuDetener.Enabled = False
        menuReiniciar.Enabled = False
    End Sub

    ' ===== Bases de datos y puerto =====
    Private Sub AbrirRespaldo(sender As Object, e As EventArgs)
        If txtHost.Text.Trim() = "" OrElse txtUsuario.Text.Trim() = "" OrElse txtBaseDatos.Text.Trim() = "" Then
            MessageBox.Show("Captura host, usuario, contrasena y base de datos antes de configurar el respaldo.",
                "Faltan datos de conexion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim puertoHttp As Integer
        ' An empty, non-numeric or non-positive port falls back to the saved HTTP port.
        If Not Integer.TryParse(txtPuertoHttp.Text.Trim(), puertoHttp) OrElse puertoHttp <= 0 Then
            puertoHttp = ServicioRp.PuertoHttp()
        End If
        Using f As New RespaldoForm(txtHost.Text.Trim(), txtPuertoBd.Text.Trim(), txtUsuario.Text.Trim(),
                ClaveGuardada.Valor(txtPassword), txtBaseDatos.Text.Trim(), puertoHttp)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub ElegirBaseDatos(sender As Object, e As EventArgs)
        If txtHost.Text.Trim() = "" OrElse txtUsuario.Text.Trim() = "" Then
            MessageBox.Show("Captura host, usuario y contrasena antes de listar las bases.",
                "Faltan datos de conexion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Using f As New BasesDatosForm(txtHost.Text.Trim(), txtPuertoBd.Text.Trim(), txtUsuario.Text.Trim(),
                ClaveGuardada.Valor(txtPassword), txtBaseDatos.Text.Trim(), txtEsquema.Text.Trim())
            ' The base and its schema come from the dialog only on OK with a non-empty choice.
            ' Focus then moves to the save button, the usual next step.
            If f.ShowDialog(Me) = DialogResult.OK AndAlso f.BaseElegida <> "" Then
                txtBaseDatos.Text = f.BaseElegida
                txtEsquema.Text = f.EsquemaElegido
                btnGuardarConfig.Focus()
            End If
        End Using
    End Sub

    Private Sub ProbarConexion(sender As Object, e As EventArgs)
        Dim host As String = txtHost.Text.Trim()
        Dim usuario As String = txtUsuario.Text.Trim()
        Dim baseDatos As String = txtBaseDatos.Text.Trim()
        Dim esquema As String = txtEsquema.Text.Trim()
        Dim puerto As Integer
        ' The port must parse as an integer. The database name is checked later, after the login
        ' has been tested.
        If host = "" OrElse usuario = "" OrElse Not Integer.TryParse(txtPuertoBd.Text.Trim(), puerto) Then
            MessageBox.Show(Me, "Captura el host, el puerto y el usuario de PostgreSQL.",
                "Probar conexion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The first connection goes to the "postgres" database, so the host, user and password can
        ' be tested even if the target base does not exist. Pooling is off so every test opens a
        ' new session with the password as typed now. The 5 s connect timeout and 8 s command
        ' timeout bound how long the wait cursor stays.
        Dim csb As New NpgsqlConnectionStringBuilder With {
            .Host = host, .Port = puerto, .Username = usuario, .Password = ClaveGuardada.Valor(txtPassword),
            .Database = "postgres", .Timeout = 5, .CommandTimeout = 8, .SslMode = SslMode.Disable, .Pooling = False
        }

        Dim resumen As New List(Of String)()
        Dim icono As MessageBoxIcon = MessageBoxIcon.Information
        Cursor = Cursors.WaitCursor
        Try
            Dim bdExiste As Boolean = False
            Using conn As New NpgsqlConnection(csb.ConnectionString)
                conn.Open()
                resumen.Add("Conecta a PostgreSQL " & conn.PostgreSqlVersion.ToString() & " en " & host & ":" & puerto &
                    " como " & usuario & ".")
                Using cmd As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = @b", conn)
                    ' The name is sent as a parameter. An empty name matches no row, so bdExiste
                    ' stays False.
                    cmd.Parameters.AddWithValue("b", baseDatos)
                    bdExiste = cmd.ExecuteScalar() IsNot Nothing
                End Using
            End Using

            If baseDatos = "" Then
                resumen.Add("Falta el nombre de la base de datos.")
                icono = MessageBoxIcon.Warning
            ElseIf Not bdExiste Then
                resumen.Add("La base '" & baseDatos & "' NO existe en ese servidor. Crea la instalacion desde Implementacion > Crear instalacion.")
                icono = MessageBoxIcon.Warning
            Else
                ' La base existe: se abre con el esquema de la configuracion, justo como lo hace
                ' el servicio, para confirmar que hay una instalacion de TELTAREL ahi.
                csb.Database = baseDatos
                ' With no schema typed, the connection keeps the server's default search path.
                If esquema <> "" Then csb.SearchPath = esquema & ",global,public"
                Using conn As New NpgsqlConnection(csb.ConnectionString)
                    conn.Open()
                    ' Only the first company by id is read, as proof that the schema holds an
                    ' installation.
                    Using cmd As New NpgsqlCommand("SELECT nombre FROM tes_empresas ORDER BY id LIMIT 1", conn)
                        ' Convert.ToString turns both a missing row and a NULL name into "", which
                        ' is shown as "(sin nombre)".
                        Dim nombreEmpresa As String = Convert.ToString(cmd.ExecuteScalar())
                        resumen.Add("La base '" & baseDatos & "' existe" &
                            If(esquema <> "", ", esquema '" & esquema & "'", "") & ": empresa " &
                            If(nombreEmpresa = "", "(sin nombre)", nombreEmpresa) & ".")
                    End Using
                End Using
            End If
        Catch pg As PostgresException When pg.SqlState = "28P01"
            resumen.Add("Usuario o contrasena incorrectos para '" & usuario & "'.")
            icono = MessageBoxIcon.Error
        Catch pgNoSchema As PostgresException When pgNoSchema.SqlState = "42P01"
            resumen.Add("La base '" & baseDatos & "' existe pero" & If(esquema <> "", " el esquema '" & esquema & "'", "") &
                " no tiene una instalacion de TELTAREL (no hay tes_empresas).")
            icono = MessageBoxIcon.Warning
        Catch ex As Exception
            resumen.Add("No conecta a " & host & ":" & puerto & ": " & ex.Message)
            icono = MessageBoxIcon.Error
        Finally
            Cursor = Cursors.Default
        End Try
        ' Each finding is separated by a blank line. Only the last icon chosen is shown.
        MessageBox.Show(Me, String.Join(Environment.NewLine & Environment.NewLine, resumen),
            "Probar conexion", MessageBoxButtons.OK, icono)
    End Sub

    Private Sub CargarConfiguracion()
        Dim c = ServicioRp.LeerConexion()
        txtHost.Text = c.Host
        txtPuertoBd.Text = c.PuertoBd
        txtUsuario.Text = c.Usuario
        ClaveGuardada.Mostrar(txtPassword, c.Password)
        txtBaseDatos.Text = c.BaseDatos
        txtEsquema.Text = c.Esquema

        ' SugerirUrlParaTerminales also sets avisoUrlVieja as a side effect, so it must run before
        ' the note below is chosen.
        txtUrlServidor.Text = SugerirUrlParaTerminales(c.UrlServidor)
        ' Si la URL guardada ya no sirve, se avisa en la misma nota, en naranja.
        If avisoUrlVieja <> "" Then
            lblNotaUrl.Text = avisoUrlVieja
            lblNotaUrl.ForeColor = Color.FromArgb(150, 95, 20)
        Else
            lblNotaUrl.Text = NotaUrlNormal
            lblNotaUrl.ForeColor = Color.Gray
        End If

        txtPuertoHttp.Text = ServicioRp.PuertoHttp().ToString()
        CargarConexionesGuardadas()
    End Sub

    ' La lista de conexiones guardadas: se siembra con la conexion en uso si es su primera vez,
    ' se selecciona la activa y se marca si la conexion actual no coincide con ninguna guardada.
    Private Sub CargarConexionesGuardadas()
        ' Clearing the items and setting SelectedIndex both raise SelectedIndexChanged. Without
        ' this flag, ElegirConexionGuardada would reactivate an entry and overwrite what is typed
        ' in the fields.
        cargandoConexiones = True
        Try
            ' The current fields are what gets seeded when the saved list has no entries yet.
            Dim lista = ConexionesGuardadas.SembrarSiFalta(LoQueDicenLosCampos())
            cboConexion.Items.Clear()
            Dim activa = lista.ObtenerActiva()
            For Each con In lista.Conexiones
                Dim i = cboConexion.Items.Add(con)
                If activa IsNot Nothing AndAlso String.Equals(con.Nombre, activa.Nombre, StringComparison.OrdinalIgnoreCase) Then
                    cboConexion.SelectedIndex = i
                End If
            Next
            ' A match is decided by host and database only, both case-insensitive. If the active
            ' entry points elsewhere, nothing is shown as selected, so the list never claims a
            ' connection that is not what the fields say.
            If activa IsNot Nothing AndAlso Not MismaConexion(activa, LoQueDicenLosCampos()) Then
                cboConexion.SelectedIndex = -1
                activa = Nothing
            End If
            ' Removing needs a selected entry, and the deselect above can leave none.
            btnQuitarConexion.Enabled = cboConexion.SelectedIndex >= 0
            MostrarAyudaConexion(activa)
        Catch
            ' Las conexiones guardadas son de conveniencia: algo raro en su archivo no debe
            ' estorbarle al panel donde si se configura el servidor.
        Finally
            ' The flag is reset in Finally. Otherwise a bad file read would leave the combo
            ' ignoring every later selection.
            cargandoConexiones = False
        End Try
    End Sub

    ' Lo que hay capturado en los campos de conexion, como conexion guardada, para compararlo
    ' con las que ya estan en la lista (y ver si se guardo o se eligio una).
    Private Function LoQueDicenLosCampos() As ConexionesGuardadas.ConexionGuardada
        Return New ConexionesGuardadas.ConexionGuardada With {
            .Host = txtHost.Text.Trim(), .PuertoBd = txtPuertoBd.Text.Trim(),
            .Usuario = txtUsuario.Text.Trim(), .Password = ClaveGuardada.Valor(txtPassword),
            .BaseDatos = txtBaseDatos.Text.Trim(), .Esquema = txtEsquema.Text.Trim(),
            .Url = txtUrlServidor.Text.Trim(), .PuertoHttp = txtPuertoHttp.Text.Trim()
        }
    End Function

    Private Sub MostrarAyudaConexion(c As ConexionesGuardadas.ConexionGuardada)
        If c Is Nothing Then
            lblAyudaConexion.Text = "Lo capturado no corresponde a ninguna conexion guardada." & vbCrLf &
                "Presiona ""Guardar como..."" para tenerla a un clic la proxima vez."
        Else
            lblAyudaConexion.Text = "Ultima vez que conecto: " & ConexionesGuardadas.TextoUltimoExito(c) & "." & vbCrLf &
                "El servidor no cambia hasta ""Guardar y reiniciar el servicio""."
        End If
    End Sub

    ' Elegir una conexion la hace activa y vuelca sus datos a los campos; el servidor no
    ' cambia hasta que se aprieta "Guardar y reiniciar el servicio".
    Private Sub ElegirConexionGuardada(sender As Object, e As EventArgs)
        If cargandoConexiones Then Return
        Dim c = TryCast(cboConexion.SelectedItem, ConexionesGuardadas.ConexionGuardada)
        If c Is Nothing Then Return
        ConexionesGuardadas.Activar(c.Nombre)
        txtHost.Text = c.Host
        txtPuertoBd.Text = c.PuertoBd
        txtUsuario.Text = c.Usuario
        ClaveGuardada.Mostrar(txtPassword, c.Password)
        txtBaseDatos.Text = c.BaseDatos
        ' A saved entry may have no schema, and the field gets "" instead of Nothing.
        txtEsquema.Text = If(c.Esquema, "")
        ' An empty URL or port in the saved entry leaves the current field value as it is.
        If c.Url <> "" Then txtUrlServidor.Text = c.Url
        If c.PuertoHttp <> "" Then txtPuertoHttp.Text = c.PuertoHttp
        MostrarAyudaConexion(c)
    End Sub

    ' Guarda lo capturado en los campos como una conexion aparte (su propio cliente o instalacion).
    Private Sub GuardarComoConexion(sender As Object, e As EventArgs)
        Dim con = LoQueDicenLosCampos()
        If con.Host = "" OrElse con.BaseDatos = "" Then
            MessageBox.Show("Captura al menos el host y la base de datos antes de guardar la conexion.",
                "Faltan datos de conexion", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim seleccionada = TryCast(cboConexion.SelectedItem, ConexionesGuardadas.ConexionGuardada)
        ' If the selected entry is the same host and database, its name is offered again.
        ' Otherwise a name is generated from the fields.
        Dim sugerencia As String = If(seleccionada IsNot Nothing AndAlso MismaConexion(seleccionada, con),
            seleccionada.Nombre, ConexionesGuardadas.NombreSugerido(con))
        Dim nombre As String = InputBox(
            "Nombre del cliente o de la instalacion:" & Environment.NewLine & Environment.NewLine &
            con.BaseDatos & " en " & con.Host,
            "Guardar conexion", sugerencia)
        ' InputBox returns "" on Cancel, so cancelling and leaving the name blank both abort
        ' without saving.
        If nombre.Trim() = "" Then Return
        con.Nombre = nombre.Trim()
        ' Saving under a name that already exists keeps that entry's last-success date. Saving the
        ' selected entry under a new name passes its old name as nombreAnterior and carries its
        ' date over.
        Dim existente = ConexionesGuardadas.Cargar().Buscar(con.Nombre)
        Dim nombreAnterior As String = con.Nombre
        If existente IsNot Nothing Then
            con.UltimoExito = existente.UltimoExito
        ElseIf seleccionada IsNot Nothing AndAlso MismaConexion(seleccionada, con) Then
            nombreAnterior = seleccionada.Nombre
            con.UltimoExito = seleccionada.UltimoExito
        End If
        Try
            ConexionesGuardadas.GuardarConexion(con, nombreAnterior)
        Catch ex As Exception
            MessageBox.Show("No se pudo guardar la conexion: " & ex.GetBaseException().Message,
                "Conexiones guardadas", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        CargarConexionesGuardadas()
    End Sub

    Private Shared Function MismaConexion(a As ConexionesGuardadas.ConexionGuardada,
            b As ConexionesGuardadas.ConexionGuardada) As Boolean
        Return String.Equals(a.Host, b.Host, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(a.BaseDatos, b.BaseDatos, StringComparison.OrdinalIgnoreCase)
    End Function

    ' Al ver el servidor arriba y con su base respondiendo, la conexion actual queda sellada con
    ' la fecha de hoy, una sola vez por cada carga del panel.
    Private Sub SellarConexionExitosa()
        ' The flag is set only when a saved entry matches. Until then every heartbeat with the
        ' database reachable tries again. It is set before MarcarExito, so a failing write is not
        ' retried until the flag is reset.
        If exitoSellado Then Return
        Try
            Dim c = ServicioRp.LeerConexion()
            If Not c.Existe Then Return
            ' The match uses the connection the service really has saved, not what is typed in the
            ' fields, compared by host and database.
            Dim coincidente = ConexionesGuardadas.Cargar().Conexiones.FirstOrDefault(
                Function(x) String.Equals(x.Host, c.Host, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(x.BaseDatos, c.BaseDatos, StringComparison.OrdinalIgnoreCase))
            If coincidente Is Nothing Then Return
            exitoSellado = True
            ConexionesGuardadas.MarcarExito(coincidente.Nombre)
            ' The list is reloaded so the help line shows the new last-success date.
            CargarConexionesGuardadas()
        Catch
        End Try
    End Sub

    Private Sub QuitarConexionGuardada(sender As Object, e As EventArgs)
        Dim c = TryCast(cboConexion.SelectedItem, ConexionesGuardadas.ConexionGuardada)
        If c Is Nothing Then Return
        Using f As New QuitarConexionForm(c)
            f.ShowDialog(Me)
            If Not f.Cambio Then Return
        End Using
        CargarConexionesGuardadas()
    End Sub

    ' Las direcciones IP de este servidor, en la tira de "Direcciones de este servidor".
    ' Cada una se ofrece ya armada con el puerto HTTP actual y se dice que adaptador es (las LAN
    ' contra las virtuales), para que lo normal sea tocar y no pensar.
    Private Sub LlenarDireccionesDelServidor()
        ' The port is read once and used for every address in the list.
        Dim puerto As Integer = ServicioRp.PuertoHttp()
        lstDirecciones.Items.Clear()
        For Each d In ServicioRp.DireccionesLocales()
            lstDirecciones.Items.Add(New UrlSugerida(d, puerto))
        Next
        ' The placeholder is added only when no UrlSugerida was added.
        If lstDirecciones.Items.Count = 0 Then
            lstDirecciones.Items.Add("(esta maquina no tiene ninguna direccion de red utilizable)")
            tipVacio.SetToolTip(lstDirecciones, "Revisa que el cable o la Wi-Fi esten conectados.")
        End If
    End Sub

    ' La URL que se sugiere a los clientes: lo guardado si sirve; si no (vacio, localhost o una
    ' direccion vieja de DHCP que ya no existe en esta maquina), la direccion ACTUAL del
    ' servidor en la red local, armada con el puerto HTTP.
    Private Function SugerirUrlParaTerminales(guardada As String) As String
        Dim url As String = If(guardada, "").Trim()
        avisoUrlVieja = ""
        Dim invalida As Boolean = url = "" OrElse url.Contains("127.0.0.1") OrElse url.ToLowerInvariant().Contains("localhost")
        Dim ipVieja As String = IpDe(url)
        ' Only a URL with a dotted IPv4 is checked against this machine, and a host name is kept
        ' as it is. If the machine reports no addresses at all, the saved IP is kept rather than
        ' flagged.
        If Not invalida AndAlso ipVieja <> "" Then
            Dim direcciones = ServicioRp.DireccionesLocales().Select(Function(d) d.Ip).ToList()
            If direcciones.Count > 0 AndAlso Not direcciones.Contains(ipVieja) Then
                invalida = True
                avisoUrlVieja = "La direccion guardada (" & ipVieja & ") ya no existe en este equipo."
            End If
        End If
        If Not invalida Then Return url

        Dim ip As String = ServicioRp.IpDeLaLan()
        ' With no LAN IP to offer, the saved value is returned even if it was judged unusable. Any
        ' warning already set then stays without the "Ahora es" part.
        If ip = "" Then Return url

        Dim sugerida As String = "http://" & ip & ":" & ServicioRp.PuertoHttp()
        If avisoUrlVieja <> "" Then avisoUrlVieja &= " Ahora es " & ip &
            ". Aprieta ""Guardar y reiniciar el servicio"" para dejarla."
        Return sugerida
    End Function

    ' La IP de una URL http://ip:puerto (o "" si no la hay).
    Private Shared Function IpDe(url As String) As String
        Dim m As Match = Regex.Match(If(url, ""), "(\d{1,3}(?:\.\d{1,3}){3})")
        If Not m.Success Then Return ""
        Return m.Groups(1).Value
    End Function

    ' Una direccion de la tira de "Direcciones de este servidor", ya armada con el puerto HTTP:
    ' al tocarla se pone sola en la URL para las terminales.
    Private NotInheritable Class UrlSugerida
        Public ReadOnly Url As String
        Private ReadOnly etiqueta As String
        Public Sub New(d As ServicioRp.DireccionLocal, puerto As Integer)
            Url = "http://" & d.Ip & ":" & puerto
            etiqueta = Url & "   (" & d.Adaptador & If(d.EsLan, ")", ") -- no es la red local")
        End Sub
        Public Overrides Function ToString() As String
            Return etiqueta
        End Function
    End Class

    Private Sub AbrirSaludEnNavegador(sender As Object, e As EventArgs)
        Try
            ' The label stays empty until the first heartbeat. Opening it then fails and is
            ' reported by the catch.
            Process.Start(New ProcessStartInfo(lblUrlLocal.Text) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir el navegador: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' Abre el instalador del certificado para tabletas (Android), con el QR para bajarlo
    ' desde la tableta.
    Private Sub AbrirCertificadoTableta(sender As Object, e As EventArgs)
        Using f As New CertificadoTabletaForm()
            f.ShowDialog(Me)
        End Using
    End Sub

    ' La pantalla de actualizaciones del servidor (version, notas e instalacion).
    Private Sub AbrirActualizacionEnNavegador(sender As Object, e As EventArgs)
        Using f As New ActualizacionesForm()
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Shared so other forms can show the server's "mensaje" instead of the raw response body.
    ''' </summary>
    Friend Shared Function MensajeDelServidor(texto As String) As String
        ' This pulls the value of a "mensaje" key out of JSON-like text, matching the key in any
        ' case and allowing escaped quotes inside the value. If the key is missing, the text comes
        ' back unchanged.
        Dim m As Match = Regex.Match(If(texto, ""), """mensaje""\s*:\s*""((?:[^""\\]|\\.)*)""", RegexOptions.IgnoreCase)
        If Not m.Success Then Return texto
        Try
            ' The captured value is wrapped in quotes and deserialized so escapes turn into
            ' characters: \"base\" becomes "base" and \n becomes a line break. If unescaping
            ' fails, the raw capture is returned.
            Return JsonSerializer.Deserialize(Of String)("""" & m.Groups(1).Value & """")
        Catch
            Return m.Groups(1).Value
        End Try
    End Function

    Private Sub AbrirCarpetaLogs(sender As Object, e As EventArgs)
        Try
            ' The folder is created first so Explorer can open it before any log exists. An
            ' existing folder is left as it is.
            Directory.CreateDirectory("C:\ProgramData\TELTAREL-Agricola\logs")
            Process.Start(New ProcessStartInfo("C:\ProgramData\TELTAREL-Agricola\logs") With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir la carpeta: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' ===== Acciones del servicio =====
    Private Async Sub BuscarExeServidor(sender As Object, e As EventArgs)
        Using dialogo As New OpenFileDialog()
            dialogo.Title = "¿Donde esta TELTAREL.Server.exe?"
            dialogo.Filter = "Servidor TELTAREL (TELTAREL.Server.exe)|TELTAREL.Server.exe|Ejecutables (*.exe)|*.exe"
            dialogo.FileName = "TELTAREL.Server.exe"
            dialogo.CheckFileExists = True
            Dim carpeta As String = ServicioRp.CarpetaServidor()
            If carpeta <> "" AndAlso Directory.Exists(carpeta) Then dialogo.InitialDirectory = carpeta
            If dialogo.ShowDialog(Me) <> DialogResult.OK Then Return

            ' The filter can be switched to any .exe, so the file name is checked here as well.
            If Not String.Equals(Path.GetFileName(dialogo.FileName), "TELTAREL.Server.exe", StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show("El archivo tiene que llamarse TELTAREL.Server.exe. Ese es el que corre como servicio.", "No es el ejecutable del servidor", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Try
                ServicioRp.GuardarRutaExe(dialogo.FileName)
            Catch ex As Exception
                MessageBox.Show("No se pudo guardar la ruta: " & ex.GetBaseException().Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
        End Using

        ' The dialog is disposed before the reload. The path label and the buttons then show the
        ' new executable.
        CargarConfiguracion()
        Await Refrescar()
    End Sub

    Private Async Sub InstalarServicio(sender As Object, e As EventArgs)
        Dim exe As String = ServicioRp.RutaExeServidor()
        Dim puerto As Integer = ServicioRp.PuertoHttp()
        ' Nothing is registered unless the executable exists at the resolved path.
        If Not File.Exists(exe) Then
            MessageBox.Show("No se encontro el ejecutable del servidor:" & vbCrLf & vbCrLf & exe &
                vbCrLf & vbCrLf & "Esa ruta es solo la suposicion por defecto. Usa ""Buscar exe..."" para indicar donde quedo publicado el servidor en esta maquina.",
                "Falta el ejecutable del servidor", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Si ya hay algo escuchando en el puerto (una consola, u otro servidor), el servicio que
        ' se va a registrar no podra arrancar: se avisa con claridad antes de instalar de mas.
        If ultimaSaludRespondio AndAlso
                MessageBox.Show("Ya hay un servidor respondiendo en el puerto " & puerto &
                    " que no es este servicio (una consola abierta, u otra instalacion)." & vbCrLf & vbCrLf &
                    "Si lo dejas corriendo, el servicio se va a registrar pero no va a poder arrancar: el puerto esta ocupado. ¿Instalar de todos modos?",
                    "El puerto ya esta ocupado", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                    MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        If MessageBox.Show("Se va a registrar el servicio de Windows TELTARELAgricolaServer apuntando a:" & vbCrLf & vbCrLf & exe &
            vbCrLf & vbCrLf & "Arranque automatico, reintentos si truena, y se abren los puertos " & puerto & " y " & ServicioRp.PuertoHttpsMovil &
            " en el firewall (solo red privada). ¿Continuar?",
            "Instalar servicio", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        ' Install and start run as one background action. If Instalar throws, Iniciar is not
        ' reached and the error is shown once.
        Await ConAccion("Instalando el servicio...", Sub()
                                                           ServicioRp.Instalar(exe, puerto)
                                                           ServicioRp.Iniciar(45)
                                                       End Sub)
    End Sub

    Private Async Sub DesinstalarServicio(sender As Object, e As EventArgs)
        If MessageBox.Show("Se va a detener y quitar el servicio TELTARELAgricolaServer." & vbCrLf & vbCrLf &
            "Las terminales dejaran de poder operar hasta que se vuelva a instalar. No se borran archivos, ni la base de datos, ni los logs. ¿Continuar?",
            "Desinstalar servicio", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Await ConAccion("Desinstalando el servicio...", Sub() ServicioRp.Desinstalar())
    End Sub

    ' ===== Firewall =====
    ' El servidor abre en Windows los puertos HTTP y LAN cuando se instala como servicio.
    ' Si se cambiaron los perfiles de red del firewall, el panel ofrece repararlo en un renglon
    ' propio. Consultar el firewall es caro (netsh): se hace a una corrida a la vez y, si el
    ' puerto no ha cambiado, se vuelve a revisar cada 5 minutos; si el puerto cambio, de inmediato.
    Private Async Function RevisarFirewall(puerto As Integer, Optional forzar As Boolean = False) As Task
        Dim ahora As Long = Net48Compat.TickCount64
        ' TickCount64 counts milliseconds, so 300000 is 5 minutes. A zero firewallRevisadoEn means
        ' the firewall was never checked, and a different port skips the wait. forzar bypasses
        ' both conditions.
        If Not forzar AndAlso puerto = firewallPuertoRevisado AndAlso
                firewallRevisadoEn > 0 AndAlso ahora - firewallRevisadoEn < 300000L Then Return   ' 5 minutos
        ' The throttle is tested first, then this re-entrancy guard. A slow netsh run can still be
        ' pending when the next heartbeat arrives, and this keeps it from starting a second one.
        If firewallRevisando Then Return
        firewallRevisando = True
        Dim perfiles As List(Of String)
        Try
            perfiles = Await Task.Run(Function() ServicioRp.PerfilesSinRegla(puerto))
        Finally
            firewallRevisando = False
        End Try
        ' The timestamp is taken when the run finishes, not when it starts. The 5 minutes
        ' therefore count from the last completed check.
        firewallPuertoRevisado = puerto
        firewallRevisadoEn = Net48Compat.TickCount64
        Dim hay As Boolean = perfiles.Count > 0
        lblAvisoFirewall.Visible = hay
        btnRepararFirewall.Visible = hay
        ' The button is only enabled when no other action is running, because Reparar goes through
        ' ConAccion.
        btnRepararFirewall.Enabled = Not ocupado
        If hay Then lblAvisoFirewall.Text =
            "El firewall NO deja pasar el puerto " & puerto & " en: " & String.Join(", ", perfiles) & "." & vbCrLf &
            "Las terminales no van a poder entrar aunque el servicio este corriendo."
    End Function

    ' Abre el puerto en el firewall y vuelve a revisar.
    Private Async Sub RepararFirewall(sender As Object, e As EventArgs)
        ' Con una accion en curso no se entra a ConAccion otra vez.
        If ocupado Then Return
        Dim puerto As Integer = ServicioRp.PuertoHttp()
        btnRepararFirewall.Enabled = False
        Try
            Await ConAccion("Abriendo el puerto en el firewall...", Sub() ServicioRp.RepararFirewall(puerto, ServicioRp.PuertoHttpsMovil))
            Await RevisarFirewall(puerto, True)
            ' Success is judged by the forced recheck: a hidden warning means no profile is
            ' missing the rule.
            If Not lblAvisoFirewall.Visible Then
                MessageBox.Show(Me, "El puerto " & puerto & " quedo abierto en todos los perfiles de red.", "Firewall", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Finally
            ' The button is enabled again even if the action or the recheck fails.
            btnRepararFirewall.Enabled = True
        End Try
    End Sub

    ' ===== Guardar configuracion =====
    Private Async Sub GuardarConfiguracion(sender As Object, e As EventArgs)
        Dim puertoHttp As Integer
        ' The port must parse and lie in the TCP range 1 to 65535 before anything is written.
        If Not Integer.TryParse(txtPuertoHttp.Text.Trim(), puertoHttp) OrElse puertoHttp < 1 OrElse puertoHttp > 65535 Then
            MessageBox.Show("El puerto HTTP debe ser un numero entre 1 y 65535.", "Revisa el puerto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim c As New ServicioRp.DatosConexion() With {
            .Host = txtHost.Text.Trim(), .PuertoBd = txtPuertoBd.Text.Trim(),
            .Usuario = txtUsuario.Text.Trim(), .Password = ClaveGuardada.Valor(txtPassword),
            .BaseDatos = txtBaseDatos.Text.Trim(), .Esquema = txtEsquema.Text.Trim(),
            .UrlServidor = txtUrlServidor.Text.Trim()
        }
        ' El estado se lee antes de la accion: solo se reinicia si estaba corriendo.
        Dim estado As ServiceControllerStatus? = ServicioRp.Estado()
        Dim reiniciar As Boolean = estado.HasValue AndAlso estado.Value = ServiceControllerStatus.Running
        ' The order matters. The connection and the port are written first, so PrepararBase and
        ' ArrancarServicio see the new values. The base is prepared and the service started only
        ' if the service was running before the save.
        Await ConAccion("Guardando y reiniciando...", Sub()
                                                         ServicioRp.GuardarConexion(c)
                                                         ServicioRp.GuardarPuertoHttp(puertoHttp)
                                                         If reiniciar Then
                                                             ' La base puede no existir todavia en este servidor (alta nueva, base aparte)
                                                             Implementacion.PrepararBase(Nothing)
                                                             Implementacion.ArrancarServicio(c.BaseDatos, Nothing)
                                                         End If
                                                     End Sub)
        ' La conexion nueva se vuelve a sellar cuando conecte.
        exitoSellado = False
        CargarConfiguracion()
        ' The message appears only when nothing was restarted. A restart shows its result through
        ' the heartbeat instead.
        If Not reiniciar Then
            MessageBox.Show("Configuracion guardada. El servicio esta detenido: los cambios aplican cuando lo inicies.", "Guardado", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ' ===== Clave de fabrica del admin =====
    ' Si nadie puede entrar como admin, el servidor le regresa la clave de fabrica.
    Private Async Sub RestaurarClaveAdmin(sender As Object, e As EventArgs)
        If MessageBox.Show(Me,
            "La clave del usuario admin de esta instalacion va a volver a la de fabrica: TeltaRel2026." & Environment.NewLine & Environment.NewLine &
            "Usalo cuando nadie pueda entrar como admin. Cambiala en cuanto entres." & Environment.NewLine & Environment.NewLine &
            "¿Restaurar la clave del admin?",
            "Restaurar la clave del admin", MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
            MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            Dim puerto As Integer = ServicioRp.PuertoHttp()
            ' The POST runs on a pool thread so the form stays responsive. Any failure, including
            ' an unreachable API, is reported by the catch below.
            Await Task.Run(Sub() Call New PanelApi(puerto, "", 0).Postear(Of Object)("/api/panel/restaurar-clave-admin", Nothing))
            MessageBox.Show(Me, "Listo: el usuario admin entra otra vez con la clave de fabrica (TeltaRel2026). Cambiala al entrar.",
                "Restaurar la clave del admin", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "No se pudo restaurar la clave del admin", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ' ===== Latido del panel =====
    ' La salud del entorno: si el API responde en local y si la base de datos es alcanzable
    ' usando la misma conexion que usa el servicio. La consulta va en Task.Run para no
    ' bloquear la UI.
    Private Async Function RefrescarSalud(servicioExiste As Boolean, corriendo As Boolean) As Task
        Dim puerto As Integer = ServicioRp.PuertoHttp()
        ' This address is only used to open the status page from this machine. Terminals use the
        ' URL in the configuration box.
        lblUrlLocal.Text = "http://127.0.0.1:" & puerto & "/salud.html"

        Dim salud As ServicioRp.EstadoSalud = Await Task.Run(Function() ServicioRp.ConsultarSalud(puerto))
        ' This flag also drives the tray tooltip, the Activate button before the first reading,
        ' and the warning before installing.
        ultimaSaludRespondio = salud.Respondio

        If Not salud.Respondio Then
            Dim detalle As String = If(corriendo,
                If(salud.Detalle <> "", " (" & salud.Detalle & ")", ""),
                If(servicioExiste, " (el servicio esta detenido)", " (no hay ningun servidor escuchando)"))
            lblApi.Text = "API: no responde" & detalle
            ' Grey when the service is not running, since silence is then expected. Red when it
            ' runs but does not answer.
            lblApi.ForeColor = If(corriendo, Color.Firebrick, Color.Gray)
            lblBd.Text = ""
            lblVersion.Text = ""
            MostrarAviso("")
        Else
            lblApi.Text = "API: responde en el puerto " & puerto
            lblApi.ForeColor = Color.FromArgb(0, 130, 0)
            lblBd.Text = "Base de datos: " & If(salud.BdAlcanzable, "alcanzable", "NO alcanzable")
            lblBd.ForeColor = If(salud.BdAlcanzable, Color.FromArgb(0, 130, 0), Color.Firebrick)
            ' The version gets a "v" prefix only if it lacks one: "1.4.2" becomes "v1.4.2".
            lblVersion.Text = "Version del sistema: " & If(salud.Version.StartsWith("v"), salud.Version, "v" & salud.Version)
            ' Con el servidor arriba y su base respondiendo, la conexion queda sellada con la
            ' fecha de hoy.
            If salud.BdAlcanzable Then SellarConexionExitosa()
            If corriendo Then
                ' An empty list of warnings gives "", which hides the warning and brings back the
                ' grey note.
                MostrarAviso(String.Join(vbCrLf, salud.Avisos))
            Else
                ' The API answers while the service is not running, so another process owns the
                ' port.
                MostrarAviso("Responde el puerto " & puerto & " pero NO es este servicio: hay otro servidor" & vbCrLf &
                    "corriendo (consola u otra instalacion). Cierralo antes de instalar.")
            End If
            ' The firewall is only checked while something answers on the port.
            Await RevisarFirewall(puerto)
        End If
    End Function

    ''' <summary>
    ''' Every service action goes through here. While ocupado is set the heartbeat skips its turn,
    ''' so no status poll races the start, stop or install. The action runs on a pool thread so the
    ''' window keeps painting during the wait of up to 45 seconds that those calls pass on.
    ''' </summary>
    Private Async Function ConAccion(titulo As String, accion As System.Action) As Task
        ocupado = True
        Cursor = Cursors.WaitCursor
        Text = "Panel del servidor TELTAREL Agrícola -- " & titulo
        ' The buttons stay disabled until the Refrescar at the end. Only RefrescarInterno turns
        ' them back on, and it does so from the service's real state, not from what they were
        ' before.
        DeshabilitarBotones()
        Try
            Await Task.Run(accion)
        Catch ex As Exception
            ' Any failure inside the background action ends here. The message uses the innermost
            ' exception, because Task.Run and the service calls may wrap the real cause.
            MessageBox.Show(ex.GetBaseException().Message, "No se pudo completar la accion", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
            Text = "Panel del servidor TELTAREL Agrícola"
            ocupado = False
        End Try
        ' This runs after ocupado is cleared. The refresh repaints state, buttons, tray and health
        ' right away instead of waiting up to 3 seconds for the next tick.
        Await Refrescar()
        RefrescarLog()
    End Function

    ' Disparador del latido: cada 3 segundos.
    Private Async Sub AlLatir(sender As Object, e As EventArgs)
        ' The refresh is async, so a tick can arrive while the previous one is still awaiting the
        ' health query or netsh. Both flags stop a second refresh from starting on top of it.
        If ocupado OrElse refrescando Then Return
        Await Refrescar()
    End Sub

    Private Async Function Refrescar() As Task
        ' The flag is cleared in Finally, so an exception in one refresh does not stop every later
        ' heartbeat.
        refrescando = True
        Try
            Await RefrescarInterno()
        Finally
            refrescando = False
        End Try
    End Function

    Private Async Function RefrescarInterno() As Task
        ' Nothing means the service is not installed.
        Dim estado As ServiceControllerStatus? = ServicioRp.Estado()
        Dim servicioExiste As Boolean = estado IsNot Nothing

        If Not servicioExiste Then
            lblEstado.Text = "El servicio no esta instalado"
            lblEstado.ForeColor = Color.DarkOrange
            lblTipoInicio.Text = "Instalalo con el boton de abajo: se registra con arranque automatico."
        Else
            Select Case estado.Value
                Case ServiceControllerStatus.Running
                    lblEstado.Text = "Corriendo"
                    lblEstado.ForeColor = Color.FromArgb(0, 130, 0)
                Case ServiceControllerStatus.Stopped
                    lblEstado.Text = "Detenido"
                    lblEstado.ForeColor = Color.Firebrick
                Case Else
                    lblEstado.Text = TextoEstado(estado.Value)
                    lblEstado.ForeColor = Color.DarkOrange
            End Select
            lblTipoInicio.Text = "Arranque: " & ServicioRp.TipoInicio() & "   ·   Servicio: TELTARELAgricolaServer"
        End If

        Dim rutaExe As String = ServicioRp.RutaExeServidor()
        Dim exeExiste As Boolean = File.Exists(rutaExe)
        lblRutaExe.Text = If(exeExiste, rutaExe, rutaExe & vbCrLf & "No existe. Usa ""Buscar exe..."" para indicar donde quedo el servidor.")
        lblRutaExe.ForeColor = If(exeExiste, Color.Gray, Color.Firebrick)

        Dim corriendo As Boolean = servicioExiste AndAlso estado.Value = ServiceControllerStatus.Running
        ' Start is offered only from Stopped. Pending and paused states leave all three controls
        ' disabled.
        btnIniciar.Enabled = servicioExiste AndAlso estado.Value = ServiceControllerStatus.Stopped
        btnDetener.Enabled = corriendo
        btnReiniciar.Enabled = corriendo
        btnInstalar.Enabled = Not servicioExiste
        btnDesinstalar.Enabled = servicioExiste
        ' The path can only be changed while the service is not installed.
        btnBuscarExe.Visible = Not servicioExiste
        menuIniciar.Enabled = btnIniciar.Enabled
        menuDetener.Enabled = btnDetener.Enabled
        menuReiniciar.Enabled = btnReiniciar.Enabled

        Await RefrescarSalud(servicioExiste, corriendo)
        ' La activacion (0061) se revisa mas despacio que el latido: cada minuto
        _latidosActivacion += 1
        ' The timer fires every 3000 ms, so 20 beats is one minute. The counter is incremented
        ' before the test, which means the check runs on beats 1, 21, 41 and so on: the first
        ' heartbeat already reads the activation.
        If _latidosActivacion Mod 20 = 1 Then Await RefrescarActivacion()
        ' The tray is painted last so its tooltip uses the ultimaSaludRespondio that
        ' RefrescarSalud just set.
        ActualizarBandeja(estado)
    End Function

    ' Consulta el estado de activacion al servidor. Si falla, queda sin lectura.
    Private Async Function RefrescarActivacion() As Task
        ' El puerto se lee en el hilo de la UI; la consulta va en Task.Run.
        Dim puerto As Integer = ServicioRp.PuertoHttp()
        Try
            ' Any failure clears the reading. The button then falls back to being enabled only
            ' when the API answered.
            _activacion = Await Task.Run(Function() New PanelApi(puerto, "", 0).Obtener(Of EstadoActivacionServidor)("/api/sistema/licencia/activacion"))
        Catch
            _activacion = Nothing
        End Try
        PintarIdentidad()
        PintarBotonActivar()
    End Function

    Private Async Sub AbrirActivarServidor(sender As Object, ev As EventArgs)
        Using f As New ActivarServidorForm()
            f.ShowDialog(Me)
        End Using
        ' The reading is refreshed as soon as the dialog closes instead of waiting for the next
        ' minute.
        Await RefrescarActivacion()
    End Sub

End Class
