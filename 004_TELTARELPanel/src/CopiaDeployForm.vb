' Moves a database copy in one of three ways: bring it from a saved deploy connection, import it
' from an exported file, or export the database this machine's service uses to a file. Construir
' lays out the controls for the chosen mode. On Shown, AlMostrar asks CopiasDeploy how this
' machine may receive (in the two receiving modes) and then fills the source lists. A source
' choice flows through CambiarDeploy or Elegir into PintarDestino, which picks the target and
' whether it is blocked, and PintarBoton enables the action button from that shared state. Accion
' passes the chosen work to Correr, which runs it on a worker thread, locks the inputs through
' Ocupado and logs the summary or the error.
Imports System.IO

Public Class CopiaDeployForm
    Inherits Form

    ''' <summary>
    ''' Chooses the layout and the work of the window. Traer and Importar receive onto this machine,
    ''' while Exportar only reads (see Recibe).
    ''' </summary>
    Public Enum ModoCopia
        ''' <summary>
        ''' Esta maquina recibe: trae la copia de un deploy de su agenda.
        ''' </summary>
        Traer
        ''' <summary>
        ''' Esta maquina recibe desde un archivo exportado en el Panel del deploy.
        ''' </summary>
        Importar
        ''' <summary>
        ''' Esta maquina exporta su base a un archivo, sin tocar la que se usa.
        ''' No recibe nada, solo lee.
        ''' </summary>
        Exportar
    End Enum

    ''' <summary>
    ''' Item of the scope list. ToString gives the text the ComboBox shows, and an empty Esquema
    ''' stands for the whole installation rather than one company.
    ''' </summary>
    Private Class Opcion
        Public Property Texto As String = ""
        Public Property Esquema As String = ""
        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class

#Region "Estado"

    ''' <summary>
    ''' Fixed in the constructor. Layout, loading, enabling and the action itself all switch on it.
    ''' </summary>
    Private ReadOnly _modo As ModoCopia
    ''' <summary>
    ''' Read once in the constructor. It sets the banner colour and text, and in AlMostrar it
    ''' decides whether a refused non-development machine is treated as production.
    ''' </summary>
    Private ReadOnly _identidad As IdentidadInstalacion.DatosIdentidad
    Private ReadOnly lblIdentidad As New Label() With {
        .TextAlign = ContentAlignment.MiddleLeft,
        .ForeColor = Color.White,
        .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold),
        .Padding = New Padding(12, 0, 0, 0)}

    ''' <summary>
    ''' DropDownList lets the user pick only listed entries, so PintarBoton can treat SelectedItem
    ''' as either Nothing or a real choice.
    ''' </summary>
    Private ReadOnly cboDeploy As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly cboAlcance As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtNombre As New TextBox()
    ''' <summary>
    ''' The same box sits in the source group in Exportar and in the destination group when
    ''' receiving. Its text is passed as the serial to every operation.
    ''' </summary>
    Private ReadOnly txtSerie As New TextBox() With {.CharacterCasing = CharacterCasing.Upper}
    ''' <summary>
    ''' Hidden until PintarRecepcion shows it for production. Accion reads its text only when
    ''' reception is Produccion and passes an empty key otherwise.
    ''' </summary>
    Private ReadOnly txtClaveProd As New TextBox() With {.UseSystemPasswordChar = True, .Visible = False}
    ''' <summary>
    ''' In production it must match the service database name, ignoring case, before PintarBoton
    ''' enables the action.
    ''' </summary>
    Private ReadOnly txtConfirmar As New TextBox() With {.Visible = False}
    ''' <summary>
    ''' These hold the controls returned by UiHelpers.AgregarCampo, so PintarRecepcion can show or
    ''' hide them together with their text boxes. They stay Nothing in Exportar mode, where
    ''' PintarRecepcion is never called.
    ''' </summary>
    Private lblClaveProd As Control
    Private lblConfirmar As Control
    Private lblSerie As Control
    ''' <summary>
    ''' Recepcion.Ninguna hasta que la revision corre al abrir la ventana. Si
    ''' no es Ninguna, esta maquina puede recibir una copia.
    ''' </summary>
    Private _recepcion As CopiasDeploy.Recepcion = CopiasDeploy.Recepcion.Ninguna
    ''' <summary>
    ''' Holds the explanation from CopiasDeploy.ComoRecibe, or a failure message. AlMostrar checks
    ''' its prefix to tell a failed check apart from a refusal.
    ''' </summary>
    Private _motivoRecepcion As String = ""

    ''' <summary>
    ''' La base de origen de la copia: la de la etiqueta del archivo o la del
    ''' deploy elegido.
    ''' </summary>
    Private _baseOrigen As String = ""

    ''' <summary>
    ''' Una entrega o una subida a produccion reemplazo la base con la que
    ''' trabaja el servicio de esta maquina.
    ''' </summary>
    Public Property CambioElServicio As Boolean

    Private ReadOnly btnElegir As New Button() With {.Text = "Elegir archivo..."}
    Private ReadOnly lblOrigen As New Label() With {.ForeColor = Color.DimGray}
    Private ReadOnly lblDestino As New Label()
    Private ReadOnly btnAccion As New Button() With {.ForeColor = Color.White, .FlatStyle = FlatStyle.Flat}
    Private ReadOnly lblEstado As New Label() With {.ForeColor = Color.DimGray}
    ''' <summary>
    ''' The marquee shows only between Ocupado(True) and Ocupado(False).
    ''' </summary>
    Private ReadOnly barra As New ProgressBar() With {.Style = ProgressBarStyle.Marquee, .Visible = False}
    Private ReadOnly txtLog As New TextBox() With {
        .Multiline = True,
        .ReadOnly = True,
        .ScrollBars = ScrollBars.Vertical,
        .BackColor = Color.WhiteSmoke,
        .Font = New Font("Consolas", 9.0F)}

    ''' <summary>
    ''' Esta maquina recibe o sale, dependiendo del modo.
    ''' </summary>
    Private ReadOnly Property Recibe As Boolean
        Get
            ' True for both Traer and Importar. Only these build the destination group and run the
            ' reception check.
            Return _modo <> ModoCopia.Exportar
        End Get
    End Property

    ''' <summary>
    ''' El archivo que se eligio para importar, y su etiqueta.
    ''' </summary>
    Private _archivo As String
    Private _etiqueta As CopiasDeploy.Etiqueta
    ''' <summary>
    ''' Hay una copia en curso: no se puede cerrar la ventana.
    ''' </summary>
    Private _ocupado As Boolean
    ''' <summary>
    ''' El destino no se puede reemplazar: no es una copia o no se pudo revisar.
    ''' </summary>
    Private _destinoBloqueado As Boolean

#End Region

#Region "Armado"

    ''' <summary>
    ''' Order matters. The identity must be read before Construir paints the banner, and Construir
    ''' must run before Shown so AlMostrar finds every control in place. The two Shown handlers run
    ''' in the order they are added.
    ''' </summary>
    Public Sub New(modo As ModoCopia)
        MyBase.New()
        AddHandler Shown, Sub() OjoContrasena.Aplicar(Me)

        _modo = modo
        _identidad = IdentidadInstalacion.Leer()

        Text = If(modo = ModoCopia.Importar, "Importar copia desde archivo",
               If(modo = ModoCopia.Traer, "Traer de un deploy", "Exportar a archivo"))
        StartPosition = FormStartPosition.CenterParent
        Width = 1180
        Height = 760
        MinimumSize = New Size(980, 620)
        ' If the icon cannot be read from the executable, the window keeps its default icon.
        Try
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try

        Construir()
        ' The handler is an async lambda that the event does not wait on, so the window is painted
        ' while the reception check and the loading still run.
        AddHandler Shown, Async Sub(s, ev) Await AlMostrar()
        ' Closing is refused while _ocupado is set, so the window cannot close while Correr or a
        ' load is still running its work.
        AddHandler FormClosing, Sub(s, ev)
                                    If _ocupado Then
                                        ev.Cancel = True
                                        MessageBox.Show("Hay una copia en curso. Espera a que termine.", Text,
                                                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    End If
                                End Sub
    End Sub

    ''' <summary>
    ''' Builds the controls top-down, carrying the next free vertical position in alto. For Traer:
    ''' the source group spans 52 to 202, alto becomes 214, the destination group takes 214 to 344,
    ''' and alto becomes 356 for the button row. The log then starts at 402.
    ''' </summary>
    Private Sub Construir()
        lblIdentidad.SetBounds(0, 0, ClientSize.Width, 38)
        lblIdentidad.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Each non-empty part gets a separator in front of it. When both parts are empty, the
        ' banner shows only DESARROLLO or PRODUCCIÓN.
        Dim datos = If(_identidad.Cliente = "", "", "  ·  " & _identidad.Cliente) &
                    If(_identidad.Vigencia = "", "", "  ·  " & _identidad.Vigencia)
        If _identidad.EsDesarrollo Then
            lblIdentidad.BackColor = Color.FromArgb(0, 150, 220)
            lblIdentidad.Text = "DESARROLLO" & datos
        Else
            lblIdentidad.BackColor = Color.FromArgb(0, 128, 80)
            lblIdentidad.Text = "PRODUCCIÓN" & datos
        End If
        Controls.Add(lblIdentidad)

        ' Leaves a 16-pixel margin on each side. The groups, the log and the labels inside the
        ' groups (minus 30) are all sized from this width.
        Dim ancho = ClientSize.Width - 32

        Dim grpOrigen As New GroupBox() With {.Text = If(_modo = ModoCopia.Importar, "El archivo", "De donde"),
                                              .Left = 16, .Top = 52, .Width = ancho, .Height = 150,
                                              .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Controls.Add(grpOrigen)

        Dim alto As Integer
        Select Case _modo
            Case ModoCopia.Traer
                UiHelpers.AgregarCampo(grpOrigen, "Deploy", 15, 28, cboDeploy, 460, 24, 110, Nothing)
                UiHelpers.AgregarCampo(grpOrigen, "Que traer", 15, 62, cboAlcance, 460, 24, 110, Nothing)
                AddHandler cboDeploy.SelectionChangeCommitted, Async Sub(s, ev) Await CambiarDeploy()
                AddHandler cboAlcance.SelectionChangeCommitted, Sub() PintarBoton()
                lblOrigen.SetBounds(15, 98, ancho - 30, 44)
            Case ModoCopia.Exportar
                UiHelpers.AgregarCampo(grpOrigen, "Que exportar", 15, 28, cboAlcance, 460, 24, 120, Nothing)
                UiHelpers.AgregarCampo(grpOrigen, "Nombre del deploy", 15, 62, txtNombre, 460, 24, 120, Nothing)
                UiHelpers.AgregarCampo(grpOrigen, "Serie de licencia", 15, 96, txtSerie, 220, 24, 120, Nothing)
                grpOrigen.Controls.Add(New Label() With {
                    .Left = txtSerie.Right + 10, .Top = 100, .Width = 420, .Height = 20,
                    .ForeColor = Color.DimGray,
                    .Text = "opcional: la del contrato en el portal, para una entrega"})
                AddHandler cboAlcance.SelectionChangeCommitted, Sub() PintarBoton()
                AddHandler txtNombre.TextChanged, Sub() PintarBoton()
                ' Export has a third row for the serial, so its group grows from 150 to 178. Its
                ' button row then starts at 242.
                grpOrigen.Height = 178
                lblOrigen.SetBounds(15, 128, ancho - 30, 44)
            Case ModoCopia.Importar
                btnElegir.SetBounds(15, 26, 170, 30)
                AddHandler btnElegir.Click, AddressOf Elegir
                grpOrigen.Controls.Add(btnElegir)
                lblOrigen.SetBounds(15, 64, ancho - 30, 78)
        End Select
        lblOrigen.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        grpOrigen.Controls.Add(lblOrigen)
        alto = grpOrigen.Bottom + 12

        ' The destination group only exists when receiving. In Exportar, lblDestino, lblSerie,
        ' lblClaveProd and lblConfirmar are never placed.
        If Recibe Then
            Dim grpDestino As New GroupBox() With {.Text = "A donde (en esta maquina)",
                                                   .Left = 16, .Top = alto, .Width = ancho, .Height = 130,
                                                   .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
            lblDestino.SetBounds(15, 22, ancho - 30, 64)
            lblDestino.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            grpDestino.Controls.Add(lblDestino)
            ' The serial field and the master key field share position 15,94. PintarRecepcion
            ' shows the serial only for Entrega and the key only for Produccion, so at most one of
            ' them is visible.
            lblSerie = UiHelpers.AgregarCampo(grpDestino, "Serie de licencia", 15, 94, txtSerie, 220, 24, 120, Nothing)
            lblSerie.Visible = False
            txtSerie.Visible = False
            lblClaveProd = UiHelpers.AgregarCampo(grpDestino, "Clave maestra", 15, 94, txtClaveProd, 180, 24, 110, Nothing)
            lblConfirmar = UiHelpers.AgregarCampo(grpDestino, "Escribe la base", 340, 94, txtConfirmar, 220, 24, 110, Nothing)
            lblClaveProd.Visible = False
            lblConfirmar.Visible = False
            AddHandler txtClaveProd.TextChanged, Sub() PintarBoton()
            AddHandler txtConfirmar.TextChanged, Sub() PintarBoton()
            Controls.Add(grpDestino)
            ' 130 of group height plus a 12-pixel gap before the button row.
            alto += 142
        End If

        btnAccion.Text = If(_modo = ModoCopia.Traer, "Traer y reemplazar su copia",
                         If(_modo = ModoCopia.Importar, "Importar y reemplazar su copia", "Exportar a archivo..."))
        ' Red when the action replaces data on this machine, blue when it only writes a file.
        btnAccion.BackColor = If(Recibe, Color.FromArgb(192, 57, 43), Color.FromArgb(44, 123, 229))
        btnAccion.SetBounds(16, alto, 290, 34)
        AddHandler btnAccion.Click, AddressOf Accion
        ' In the receiving modes the button stays hidden until PintarRecepcion knows what this
        ' machine may receive.
        btnAccion.Visible = Not Recibe
        Controls.Add(btnAccion)

        barra.SetBounds(320, alto + 8, 200, 18)
        Controls.Add(barra)
        lblEstado.SetBounds(530, alto + 8, ClientSize.Width - 546, 20)
        lblEstado.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(lblEstado)
        If Recibe Then lblEstado.Text = "Revisando si esta maquina puede recibir..."

        ' The log takes the client height left below the button row, minus a 16-pixel bottom
        ' margin. It grows with the window through its four anchors.
        txtLog.SetBounds(16, alto + 46, ancho, ClientSize.Height - (alto + 46) - 16)
        txtLog.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Controls.Add(txtLog)
    End Sub

#End Region

#Region "Origen y destino"

    ''' <summary>
    ''' Llena la lista de alcances con las empresas de la base elegida, mas la
    ''' instalacion completa. "preferido" es el esquema que queda seleccionado
    ''' si esta en la lista.
    ''' </summary>
    Private Sub LlenarAlcance(empresas As List(Of CopiasDeploy.Empresa), preferido As String)
        ' Any previous scope is dropped first, so changing deploy never mixes companies from two
        ' databases.
        cboAlcance.Items.Clear()
        For Each empresa In empresas
            cboAlcance.Items.Add(New Opcion() With {
                .Texto = empresa.Nombre & "   (empresa " & empresa.Esquema & " + global)",
                .Esquema = empresa.Esquema})
        Next
        ' The whole-installation entry is always added, so the list has at least one item and
        ' index 0 below is always valid.
        If empresas.Count > 0 Then
            cboAlcance.Items.Add(New Opcion() With {
                .Texto = $"Instalacion completa (las {empresas.Count} empresas)", .Esquema = ""})
        Else
            cboAlcance.Items.Add(New Opcion() With {
                .Texto = "Base completa (instalacion sin esquemas por empresa)", .Esquema = ""})
        End If

        ' With three companies the list holds four items, the last one with an empty Esquema. A
        ' non-empty preferido selects the matching company, ignoring case; if several match, the
        ' last one wins. Otherwise index 0 stays, so an empty preferido never selects the
        ' whole-installation entry.
        Dim alcance = 0
        For i As Integer = 0 To cboAlcance.Items.Count - 1
            If String.Equals(DirectCast(cboAlcance.Items(i), Opcion).Esquema, preferido, StringComparison.OrdinalIgnoreCase) AndAlso
               preferido <> "" Then alcance = i
        Next
        cboAlcance.SelectedIndex = alcance
        PintarBoton()
    End Sub

    ''' <summary>
    ''' Elige el archivo exportado, lee su etiqueta y pinta a donde va.
    ''' No toca la base.
    ''' </summary>
    Private Sub Elegir(sender As Object, e As EventArgs)
        Using dlg As New OpenFileDialog() With {
            .Filter = "Copia de TELTAREL (*.rpcopia)|*.rpcopia|Todos los archivos (*.*)|*.*",
            .Title = "Copia exportada en el Panel del deploy"}
            ' Cancelling the dialog leaves the previous file, label and destination as they were.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' LeerEtiqueta can throw on an unreadable or foreign file. The catch then clears
                ' both fields, so a half-read choice is never kept.
                _etiqueta = CopiasDeploy.LeerEtiqueta(dlg.FileName)
                _archivo = dlg.FileName
                ' PintarDestino needs this for the delivery name, so it is set before
                ' PintarDestino is called.
                _baseOrigen = _etiqueta.BaseDatos
                ' The serial is overwritten only when the label carries one, so a serial typed
                ' earlier survives otherwise.
                If _etiqueta.SerieLicencia <> "" Then txtSerie.Text = _etiqueta.SerieLicencia
                lblOrigen.ForeColor = SystemColors.ControlText
                lblOrigen.Text = CopiasDeploy.Describir(_etiqueta) & Environment.NewLine & dlg.FileName
                ' PintarDestino ends in PintarBoton, which enables the button now that _etiqueta
                ' is set.
                PintarDestino(_etiqueta.Deploy)
            Catch ex As Exception
                _etiqueta = Nothing
                _archivo = Nothing
                lblOrigen.ForeColor = Color.Firebrick
                lblOrigen.Text = ex.GetBaseException().Message
                ' PintarDestino is not reached on failure, so the button is repainted here. With
                ' _etiqueta cleared, it stays disabled in Importar.
                PintarBoton()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Pinta a donde va a caer la copia: la copia con el nombre del deploy, que
    ''' se puede reemplazar tantas veces como se quiera.
    ''' </summary>
    Private Sub PintarDestino(deploy As String)
        ' There are three cases, checked in this order: production replaces the live service
        ' database, delivery creates the working database, and anything else goes to a copy named
        ' after the deploy. The first two return early, are never blocked, and do not check
        ' whether the target exists.
        If _recepcion = CopiasDeploy.Recepcion.Produccion Then
            ' Ramo aparte: se reemplaza la base VIVA con la que trabaja este
            ' servidor. Por eso no va con el nombre del deploy.
            Dim viva = CopiasDeploy.ServicioComoConexion().BaseDatos
            _destinoBloqueado = False
            lblDestino.ForeColor = Color.Firebrick
            lblDestino.Text = $"PRODUCCION: REEMPLAZA {viva}, la base con la que trabaja este servidor; antes se saca " &
                              "un respaldo de ella y solo sube una instalacion COMPLETA. Escribe su nombre " &
                              "abajo para confirmar." & Environment.NewLine &
                              "Llega CON sus claves externas (Facturama, WhatsApp, respaldo, replica...): lo " &
                              "que se configuro alla trabaja aqui. Solo se quedan fuera las sesiones abiertas " &
                              "y la licencia del origen; la de esta maquina la firma el portal."
            PintarBoton()
            Return
        End If
        If _recepcion = CopiasDeploy.Recepcion.Entrega Then
            ' La base de trabajo de este servidor: por eso va con el nombre de
            ' entrega, no con el de copia.
            Dim local = CopiasDeploy.NombreEntrega(New CopiasDeploy.Etiqueta() With {.Deploy = deploy, .BaseDatos = _baseOrigen})
            _destinoBloqueado = False
            lblDestino.ForeColor = Color.DarkGreen
            lblDestino.Text = $"ENTREGA: queda como la base de trabajo de este servidor ({local}); el servicio " &
                              "se reinicia sobre ella y se activa con la serie de abajo." & Environment.NewLine &
                              "Llega CON sus claves externas (Facturama, WhatsApp, respaldo, replica...): lo " &
                              "que se configuro alla trabaja aqui. Solo se quedan fuera las sesiones abiertas " &
                              "y la licencia del origen; la de esta maquina la firma el portal."
            PintarBoton()
            Return
        End If
        ' Plain copy path: the local name comes only from the deploy name, so bringing the same
        ' deploy again lands on the same database.
        Dim copia = CopiasDeploy.NombreCopia(deploy)
        Try
            Dim estado = CopiasDeploy.EstadoCopia(copia)
            ' Blocked only when a database with that name exists and is not a copy. A missing
            ' database is created, and an existing copy is replaced.
            _destinoBloqueado = estado.Existe AndAlso Not estado.EsCopia
            Dim que As String
            If Not estado.Existe Then
                lblDestino.ForeColor = SystemColors.ControlText
                que = $"Se guarda en la base local {copia} (nueva)."
            ElseIf estado.EsCopia Then
                lblDestino.ForeColor = Color.DarkOrange
                que = $"Se guarda en la base local {copia} y REEMPLAZA la copia que hay ({estado.Descripcion})."
            Else
                lblDestino.ForeColor = Color.Firebrick
                que = $"La base local {copia} existe y NO es una copia: no se toca. " &
                      "Si de verdad sobra, renombrala o borrala a mano."
            End If
            ' The extra warning is added whichever of the three states above applies.
            If CopiasDeploy.ServicioUsa(copia) Then
                que &= " El servidor de esta maquina esta trabajando sobre ella: se desconecta mientras se reemplaza."
            End If
            ' La copia llega sin sus claves externas: se avisa cuales quedan fuera.
            lblDestino.Text = que & Environment.NewLine &
                              "Llega SIN claves externas: respaldo en la nube, Facturama, terminal Clip, " &
                              "WhatsApp, Telegram, correo de salida, enlace Kepler, replica de sucursales, " &
                              "conexiones de importacion y sesiones abiertas."
        Catch ex As Exception
            ' If this machine's PostgreSQL cannot be checked, the target counts as blocked, so
            ' nothing is received onto an unknown target.
            _destinoBloqueado = True
            lblDestino.ForeColor = Color.Firebrick
            lblDestino.Text = "No se pudo revisar el PostgreSQL de esta maquina: " &
                              ex.GetBaseException().Message
        End Try
        PintarBoton()
    End Sub

    ''' <summary>
    ''' Mientras corre una copia no se toca nada.
    ''' </summary>
    Private Sub Ocupado(si As Boolean, Optional texto As String = Nothing)
        ' Every input is disabled while work runs. btnAccion is not touched here; PintarBoton
        ' disables it through _ocupado.
        _ocupado = si
        barra.Visible = si
        UseWaitCursor = si
        cboDeploy.Enabled = Not si
        cboAlcance.Enabled = Not si
        txtNombre.Enabled = Not si
        txtSerie.Enabled = Not si
        txtClaveProd.Enabled = Not si
        txtConfirmar.Enabled = Not si
        btnElegir.Enabled = Not si
        ' Passing no text keeps the current status. Correr relies on this: its final
        ' Ocupado(False) does not erase the result it just wrote.
        If texto IsNot Nothing Then
            lblEstado.ForeColor = Color.DimGray
            lblEstado.Text = texto
        End If
        PintarBoton()
    End Sub

    Private Sub PintarBoton()
        Dim listo As Boolean
        ' Readiness per mode. Traer needs a deploy and a scope, Importar needs a read label, and
        ' Exportar needs a scope and a non-blank deploy name.
        Select Case _modo
            Case ModoCopia.Traer : listo = cboDeploy.SelectedItem IsNot Nothing AndAlso cboAlcance.SelectedItem IsNot Nothing
            Case ModoCopia.Importar : listo = _etiqueta IsNot Nothing
            Case Else : listo = cboAlcance.SelectedItem IsNot Nothing AndAlso txtNombre.Text.Trim() <> ""
        End Select
        ' In production, for example with a service database named ventas, the action needs a
        ' non-empty key and a confirmation equal to VENTAS, ventas or any other casing of that
        ' name.
        If _recepcion = CopiasDeploy.Recepcion.Produccion Then
            ' Produccion pide ademas la clave maestra y el nombre de la base que
            ' se esta reemplazando. Sin las dos no hay botón.
            listo = listo AndAlso txtClaveProd.Text <> "" AndAlso
                    String.Equals(txtConfirmar.Text.Trim(), CopiasDeploy.ServicioComoConexion().BaseDatos, StringComparison.OrdinalIgnoreCase)
        End If
        ' When receiving, the button also needs a reception other than Ninguna and a destination
        ' that is not blocked. For example, Traer with both combos chosen, Recepcion.Copia and an
        ' existing copy enables it, but an existing non-copy database keeps it off. Exportar only
        ' needs readiness and not being busy.
        btnAccion.Enabled = listo AndAlso Not _ocupado AndAlso (Not Recibe OrElse (Not _destinoBloqueado AndAlso _recepcion <> CopiasDeploy.Recepcion.Ninguna))
    End Sub

    Private Sub PintarRecepcion()
        ' La entrega pide serie; produccion pide la clave maestra y que escriban
        ' la base.
        Dim entrega = _recepcion = CopiasDeploy.Recepcion.Entrega
        ' Called only from AlMostrar when Recibe, so the destination controls built in Construir
        ' exist here.
        lblSerie.Visible = entrega
        txtSerie.Visible = entrega
        Dim produccion = _recepcion = CopiasDeploy.Recepcion.Produccion
        lblClaveProd.Visible = produccion
        txtClaveProd.Visible = produccion
        lblConfirmar.Visible = produccion
        txtConfirmar.Visible = produccion
        Select Case _recepcion
            Case CopiasDeploy.Recepcion.Ninguna
                btnAccion.Visible = False
                ' With no button shown, the status label moves left and widens to take the whole
                ' button row.
                lblEstado.SetBounds(16, btnAccion.Top + 8, ClientSize.Width - 32, 20)
                lblEstado.ForeColor = Color.Firebrick
                lblEstado.Text = "Aqui no se recibe nada: " & _motivoRecepcion &
                                 ". Recibe la maquina de desarrollo o un servidor limpio."
            Case CopiasDeploy.Recepcion.Entrega
                btnAccion.Visible = True
                btnAccion.Text = "Recibir y dejar trabajando aqui"
                lblEstado.ForeColor = Color.DimGray
                lblEstado.Text = "Servidor limpio: " & _motivoRecepcion & "."
            Case CopiasDeploy.Recepcion.Produccion
                btnAccion.Visible = True
                btnAccion.Text = "Subir y REEMPLAZAR " & CopiasDeploy.ServicioComoConexion().BaseDatos
                lblEstado.ForeColor = Color.Firebrick
                lblEstado.Text = "Produccion (" & _motivoRecepcion & "): solo con la clave maestra."
            ' Covers Copia and any other value: the button shows with the mode's text from
            ' Construir, and the status is cleared.
            Case Else
                btnAccion.Visible = True
                lblEstado.Text = ""
        End Select
        PintarBoton()
    End Sub

#End Region

#Region "Correr"

    Private Sub Log(texto As String)
        ' Each entry gets a time stamp and a blank line after it. Line breaks are normalized
        ' first, CRLF to LF and then LF to the system newline, so "a\r\nb" prints as two lines
        ' instead of three.
        txtLog.AppendText(DateTime.Now.ToString("HH:mm:ss") & "  " & texto.Replace(vbCrLf, vbLf).Replace(vbLf, Environment.NewLine) &
                          Environment.NewLine & Environment.NewLine)
    End Sub

    Private Async Function CambiarDeploy() As Task
        Dim conexion = TryCast(cboDeploy.SelectedItem, ConexionesGuardadas.ConexionGuardada)
        ' Only saved connections are listed, so anything else is ignored.
        If conexion Is Nothing Then Return

        ' Clearing the scope keeps the action disabled while the new deploy is read.
        cboAlcance.Items.Clear()
        Ocupado(True, "Leyendo las empresas de " & conexion.Nombre & "...")
        Try
            ' Se leen las empresas y si el usuario puede escribir en el deploy.
            Dim leido = Await Task.Run(Function() (CopiasDeploy.EmpresasDe(conexion), CopiasDeploy.UsuarioPuedeEscribir(conexion)))
            Dim puedeEscribir = leido.Item2
            ' The connection's own schema is preselected when it is among the companies.
            LlenarAlcance(leido.Item1, conexion.Esquema)
            ' An empty port is shown as 5432, PostgreSQL's default.
            Dim puerto = If(String.IsNullOrWhiteSpace(conexion.PuertoBd), "5432", conexion.PuertoBd)
            lblOrigen.ForeColor = If(puedeEscribir, Color.DarkOrange, Color.DimGray)
            lblOrigen.Text = $"{conexion.BaseDatos} en {conexion.Host}:{puerto}, usuario {conexion.Usuario}. " &
                             If(puedeEscribir,
                                "AVISO: ese usuario puede ESCRIBIR en el deploy. Lo recomendado es traer con el de " &
                                "solo lectura (Panel del deploy > Implementacion > Copias > Usuario de solo lectura).",
                                "El deploy solo se lee.")
        Catch ex As Exception
            lblOrigen.ForeColor = Color.Firebrick
            lblOrigen.Text = $"No se pudo leer {conexion.BaseDatos} en {conexion.Host}: " &
                             ex.GetBaseException().Message
        Finally
            ' Runs even when the read fails, so the inputs are never left locked.
            Ocupado(False)
        End Try
        ' These run after the Try, even on failure, so the destination is repainted for the newly
        ' chosen deploy either way.
        _baseOrigen = conexion.BaseDatos
        PintarDestino(conexion.Nombre)
    End Function

    Private Async Sub Accion(sender As Object, e As EventArgs)
        ' Every input is read on the screen thread before any await. The work lambdas then use
        ' these captured values, not the controls.
        Dim que = TryCast(cboAlcance.SelectedItem, Opcion)
        Dim serie = txtSerie.Text.Trim()
        ' The master key is only sent when this machine receives as production.
        Dim clave = If(_recepcion = CopiasDeploy.Recepcion.Produccion, txtClaveProd.Text, "")
        Dim confirmar = txtConfirmar.Text.Trim()
        ' The replace question is asked only for plain copies. Delivery and production rely
        ' instead on their own serial, or key and confirmation fields.
        Dim reemplaza = _recepcion = CopiasDeploy.Recepcion.Copia

        Select Case _modo
            Case ModoCopia.Traer
                Dim conexion = TryCast(cboDeploy.SelectedItem, ConexionesGuardadas.ConexionGuardada)
                If conexion Is Nothing OrElse que Is Nothing Then Return
                If reemplaza AndAlso Not ConfirmarReemplazo(conexion.Nombre, $"{que.Texto} de {conexion.Nombre}") Then Return
                Await Correr($"Trayendo {que.Texto} de {conexion.Nombre}",
                             Function(progreso) CopiasDeploy.Traer(conexion, que.Esquema, progreso, serie, clave, confirmar), conexion.Nombre)
            Case ModoCopia.Importar
                If _etiqueta Is Nothing Then Return
                ' Local copies keep the lambda working on the file chosen at click time, even if
                ' the fields change later.
                Dim eti = _etiqueta, ruta = _archivo
                If reemplaza AndAlso Not ConfirmarReemplazo(eti.Deploy, "la copia del archivo " & Path.GetFileName(ruta)) Then Return
                Await Correr("Importando " & Path.GetFileName(ruta),
                             Function(progreso) CopiasDeploy.ImportarArchivo(ruta, progreso, serie, clave, confirmar), eti.Deploy)
            Case ModoCopia.Exportar
                If que Is Nothing Then Return
                Dim nombre = txtNombre.Text.Trim()
                Dim ruta As String
                ' The dialog proposes a file name built from the deploy name and the chosen
                ' schema. Cancelling returns before anything runs.
                Using dlg As New SaveFileDialog() With {
                    .Filter = "Copia de TELTAREL (*.rpcopia)|*.rpcopia",
                    .FileName = CopiasDeploy.NombreArchivo(nombre, que.Esquema)}
                    If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                    ruta = dlg.FileName
                End Using
                Dim esquema = que.Esquema
                Await Correr("Exportando a " & Path.GetFileName(ruta),
                             Function(progreso) CopiasDeploy.Exportar(CopiasDeploy.ServicioComoConexion(), nombre, esquema,
                                                                      ruta, progreso, serie), Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Pregunta antes de reemplazar una copia que ya existe en esta maquina; si
    ''' no existe, no pregunta.
    ''' </summary>
    Private Function ConfirmarReemplazo(deploy As String, que As String) As Boolean
        Dim copia = CopiasDeploy.NombreCopia(deploy)
        Try
            Dim estado = CopiasDeploy.EstadoCopia(copia)
            ' When no copy exists yet, nothing is lost, so the question is skipped.
            If Not estado.Existe Then Return True
            Return MessageBox.Show($"Se va a traer {que} a la base local {copia}." & Environment.NewLine & Environment.NewLine &
                                   $"La copia que hay ahora ({estado.Descripcion}) se BORRA y se reemplaza: " &
                                   "lo que hayas cambiado en ella se pierde." &
                                   If(CopiasDeploy.ServicioUsa(copia),
                                      Environment.NewLine & "El servidor de esta maquina trabaja sobre esa copia y se desconecta mientras tanto.",
                                      "") & Environment.NewLine & Environment.NewLine &
                                   "El deploy solo se lee. ¿Reemplazar la copia?",
                                   Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                                   MessageBoxDefaultButton.Button2) = DialogResult.Yes
        Catch ex As Exception
            ' If the check fails, the answer is no and the reason goes to the status line.
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "No se pudo revisar el PostgreSQL de esta maquina: " & ex.GetBaseException().Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shared runner for every mode. It locks the inputs, runs trabajo on a worker thread, logs the
    ''' string it returns or the error, then re-enables the inputs and repaints the state that
    ''' depends on the result.
    ''' </summary>
    Private Async Function Correr(titulo As String, trabajo As Func(Of Action(Of String), String), deployDestino As String) As Task
        Ocupado(True, titulo & "...")
        Log(titulo & "...")
        Dim hecho = False
        Dim reloj = Stopwatch.StartNew()
        ' Los avisos llegan desde el hilo de la copia: se empujan al de la pantalla.
        Dim progreso As Action(Of String) = Sub(t)
                                                Try
                                                    BeginInvoke(New Action(Sub() lblEstado.Text = t))
                                                Catch
                                                End Try
                                            End Sub
        Try
            Dim resumen = Await Task.Run(Function() trabajo(progreso))
            Log(resumen)
            hecho = True
            lblEstado.ForeColor = Color.DarkGreen
            ' The time shown is measured from just before the work started until it returned.
            lblEstado.Text = "Listo en " & Implementacion.Tiempo(reloj.Elapsed) & "."
        Catch ex As Exception
            Log("NO SE HIZO: " & ex.GetBaseException().Message)
            lblEstado.ForeColor = Color.Firebrick
            lblEstado.Text = "No se hizo: el detalle esta abajo."
        Finally
            Ocupado(False)
        End Try
        ' Entrega o produccion reemplazaron la base con la que trabaja el
        ' servicio: se avisa a quien abrio la ventana y se quita el boton, para
        ' no repetir el reemplazo.
        If hecho AndAlso (_recepcion = CopiasDeploy.Recepcion.Entrega OrElse _recepcion = CopiasDeploy.Recepcion.Produccion) Then
            CambioElServicio = True
            _recepcion = CopiasDeploy.Recepcion.Ninguna
            btnAccion.Visible = False
        ElseIf deployDestino IsNot Nothing Then
            PintarDestino(deployDestino)
        End If
    End Function

#End Region

#Region "Carga de la ventana"

    Private Async Function AlMostrar() As Task
        If Recibe Then
            ' La revision lee el PostgreSQL de esta maquina: si falla, no se
            ' recibe nada, pero la ventana sigue abierta.
            Try
                ' The check reads this machine's PostgreSQL on a worker thread and returns the
                ' reception kind with its reason.
                Dim recepcion = Await Task.Run(Function() CopiasDeploy.ComoRecibe())
                _recepcion = recepcion.Item1 : _motivoRecepcion = recepcion.Item2
            Catch ex As Exception
                _recepcion = CopiasDeploy.Recepcion.Ninguna
                _motivoRecepcion = "no se pudo revisar el PostgreSQL de esta maquina (" & ex.GetBaseException().Message & ")"
            End Try
            ' A refusal on a machine that is not for development becomes production. A failed
            ' check keeps Ninguna, because the message set above starts with exactly the prefix
            ' tested here.
            If _recepcion = CopiasDeploy.Recepcion.Ninguna AndAlso
               Not _identidad.EsDesarrollo AndAlso
               Not _motivoRecepcion.StartsWith("no se pudo revisar", StringComparison.Ordinal) Then _recepcion = CopiasDeploy.Recepcion.Produccion
            PintarRecepcion()
            ' Nothing is loaded when this machine cannot receive: the lists stay empty and the
            ' button stays hidden.
            If _recepcion = CopiasDeploy.Recepcion.Ninguna Then Return
        End If

        Select Case _modo
            Case ModoCopia.Traer
                For Each conexion In ConexionesGuardadas.Cargar().Conexiones
                    ' Connections that CopiasDeploy marks as copy entries are left out, so only
                    ' deploys can be brought.
                    If Not CopiasDeploy.EsEntradaDeCopia(conexion) Then cboDeploy.Items.Add(conexion)
                Next
                If cboDeploy.Items.Count = 0 Then
                    lblOrigen.ForeColor = Color.Firebrick
                    lblOrigen.Text = "La agenda del Panel no tiene ningun deploy. Agrega la conexion del cliente " &
                                     "(servidor, base y usuario) en la pantalla principal del Panel y vuelve aqui."
                    PintarBoton()
                    Return
                End If
                ' Setting SelectedIndex from code does not raise SelectionChangeCommitted, so the
                ' first deploy is loaded by calling CambiarDeploy directly.
                cboDeploy.SelectedIndex = 0
                Await CambiarDeploy()
            Case ModoCopia.Exportar
                ' La base que usa el servidor de esta maquina: solo se lee.
                Dim desarrollo = CopiasDeploy.ServicioComoConexion()
                txtNombre.Text = CopiasDeploy.NombreDeployLocal()
                lblOrigen.Text = $"La base {desarrollo.BaseDatos} en {desarrollo.Host} (la que usa el servidor de esta maquina)."
                Ocupado(True, "Leyendo las empresas de esta instalacion...")
                Try
                    Dim empresas = Await Task.Run(Function() CopiasDeploy.EmpresasDe(desarrollo))
                    LlenarAlcance(empresas, desarrollo.Esquema)
                Catch ex As Exception
                    lblOrigen.ForeColor = Color.Firebrick
                    lblOrigen.Text = "No se pudo leer la base: " & ex.GetBaseException().Message
                Finally
                    Ocupado(False)
                End Try
            ' Import waits for Elegir. Until a file is read, _etiqueta is Nothing and PintarBoton
            ' keeps the action disabled.
            Case ModoCopia.Importar
                lblOrigen.Text = "Elige un archivo .rpcopia exportado en el Panel del deploy " &
                                 "(Implementacion > Copias > Exportar a archivo)."
                lblDestino.Text = "Primero elige el archivo: la copia se guarda en la base local del deploy " &
                                  "que dice su etiqueta."
                PintarBoton()
        End Select
    End Function

#End Region

End Class
