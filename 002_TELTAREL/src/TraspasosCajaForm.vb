Public Class TraspasosCajaForm
    Inherits Form

    '***********************************************************************************************
    '*                   MENU MODERNO PARA EL BOTON DE TRASPASOS (EN LA CAJA)
    '***********************************************************************************************
    ' Cuando en la caja se puede hacer mas de una cosa con traspasos (pedir, enviar, recibir, ...),
    ' en vez de soltar un menu clasico se abre esta ventanita con botones grandes y un titulo
    ' acorde a la categoria (como el acordeon de Configuracion del Core).
    '
    ' Puros getters estaticos (sin estado entre aperturas):
    '   - TraspasosCajaForm.Abrir(duenio) -> muestra las opciones y abre la pantalla elegida
    '   - TraspasosCajaForm.Puede / PuedePedir / PuedeEnviar / Titulo / CajaConcede
    '
    ' Las opciones disponibles DEPENDEN de loginPermisosLocales: o sea, lo que el dueno le
    ' configuro al turno. Sin ninguna opcion no se muestra nada.
    '
    ' Tema visual: TemaVisual.AplicarTema.
    '***********************************************************************************************

    ' Orden de despliegue dentro de la caja.
    Private Shared ReadOnly Orden As String() = {"PEDIR", "ENVIAR", "RECIBIR", "DEVOLVER", "CONSULTA"}

    '--------------------------------------------------------------------------------------------
    ' Caja concede el modulo: TRASPASOS dentro de loginPermisosLocales (el turno).
    '--------------------------------------------------------------------------------------------
    Public Shared Function CajaConcede() As Boolean
        Try
            Dim permisosTurno As Dictionary(Of String, Boolean) = ClienteApi.ObtenerLoQueConcedeElTurno()
            ' A missing TRASPASOS key counts as denied, and any failure reading the turn also
            ' returns False.
            Return permisosTurno IsNot Nothing AndAlso permisosTurno.ContainsKey("TRASPASOS") AndAlso permisosTurno("TRASPASOS")
        Catch
            Return False
        End Try
    End Function

    '--------------------------------------------------------------------------------------------
    ' ¿Se va a configurar en el deploy? El turno no trae nada en loginPermisosLocales cuando 
    ' el dueno todavia no lo manda. Si la caja tiene traspasos activado en el deploy, el vendedor 
    ' iniciando su turno los verá habilitados, así que tambien cuenta.
    '--------------------------------------------------------------------------------------------
    Private Shared Function HabilitadoEnElDeploy() As Boolean
        If Not Sesion.ModuloLicenciado("TRASPASOS") Then Return False
        Try
            Dim dtCajas As DataTable = ClienteApi.ObtenerCajasCatalogo()
            If dtCajas Is Nothing OrElse Not dtCajas.Columns.Contains("traspasos") OrElse Not dtCajas.Columns.Contains("activo") Then Return False
            For Each drC As DataRow In dtCajas.Rows
                ' Both columns must hold exactly "Si", compared case-sensitively. One active
                ' register with traspasos is enough.
                If Convert.ToString(drC("traspasos")) = "Si" AndAlso Convert.ToString(drC("activo")) = "Si" Then Return True
            Next
        Catch
        End Try
        Return False
    End Function

    '--------------------------------------------------------------------------------------------
    ' Opciones disponibles para este usuario. Si cae caja, opera la misma persona que maneja 
    ' su caja (son los mismos permisos locales), asi que sin caja cae al permiso traMsX de la caja, 
    ' y si tampoco esta, a traMs. La consulta y el panel del turno se excluyen sin caja (pertenecen 
    ' a la caja, no a la venta), salvo que caiga caja.
    '--------------------------------------------------------------------------------------------
    Private Shared Function PermisoDe(ByVal cual As String) As String
        Select Case cual
            Case "PEDIR" : Return "traMsSolicitud"
            Case "ENVIAR" : Return "traMsSurtir"
            Case "RECIBIR" : Return "traMsRecepcion"
            Case "DEVOLVER" : Return "traMsDevolucion"
            ' CONSULTA and any unlisted name fall through to traMsConsulta.
            Case Else : Return "traMsConsulta" ' La consulta vive en la caja.
        End Select
    End Function

    Private Shared Function OpcionesDisponibles(Optional ByVal sinCaja As Boolean = False) As List(Of String)
        Dim resultado As New List(Of String)
        Dim concede As Boolean = CajaConcede()
        ' Sin caja no se crea la pestaña de la caja, pero el deploy ya trae en loginPermisosLocales
        ' los traspasos habilitados (en el turno sucede lo mismo). Si la caja tiene el modulo en el 
        ' deploy y activo, los muestra. Sin eso, no se muestran.
        If Not concede AndAlso Not (sinCaja AndAlso HabilitadoEnElDeploy()) Then Return resultado
        For Each cual As String In Orden
            If Sesion.TienePermiso(PermisoDe(cual)) Then resultado.Add(cual)
        Next
        ' A turn that grants TRASPASOS but none of the per-action permissions still gets all five
        ' actions if it has posVenta. This only applies when the turn itself grants the module,
        ' not when access comes from the deploy.
        If concede AndAlso resultado.Count = 0 AndAlso Sesion.TienePermiso("posVenta") Then
            resultado.AddRange(Orden)
        End If
        ' PANEL is added only when at least one action survived. An empty list therefore always
        ' means nothing is available, which Abrir and Puede rely on.
        If resultado.Count > 0 Then resultado.Insert(0, "PANEL")
        Return resultado
    End Function

    Public Shared Function PuedePedir() As Boolean
        ' PuedePedir and PuedeEnviar always evaluate with sinCaja = True, so a register enabled in
        ' the deploy also counts for them.
        Return OpcionesDisponibles(True).Contains("PEDIR")
    End Function

    Public Shared Function PuedeEnviar() As Boolean
        Return OpcionesDisponibles(True).Contains("ENVIAR")
    End Function

    Public Shared Function Puede(Optional sinCaja As Boolean = False) As Boolean
        Return OpcionesDisponibles(sinCaja).Count > 0
    End Function

    '--------------------------------------------------------------------------------------------
    ' Titulo del boton del menu de caja (el lado derecho). Anuncia, si hay, los traspasos activos
    '--------------------------------------------------------------------------------------------
    Public Shared Function Titulo(Optional sinCaja As Boolean = False) As String
        Dim ops As List(Of String) = OpcionesDisponibles(sinCaja)
        Dim tit As String = "Traspasos"
        Try
            Dim pend As PendientesTraspasoCajaDTO = ClienteApi.ObtenerPendientesTraspasoCaja()
            Dim pendientes As New List(Of String)
            ' Counts appear in the title only for actions this user can perform. Any failure
            ' fetching counts leaves the plain "Traspasos".
            If pend.PorEnviar > 0 AndAlso ops.Contains("ENVIAR") Then pendientes.Add(pend.PorEnviar & " por enviar")
            If pend.PorRecibir > 0 AndAlso ops.Contains("RECIBIR") Then pendientes.Add(pend.PorRecibir & " por recibir")
            If pendientes.Count > 0 Then tit &= " · " & String.Join(" · ", pendientes)
        Catch
        End Try
        Return tit
    End Function

    '--------------------------------------------------------------------------------------------
    ' Muestra el menu y abre la pantalla elegida
    '--------------------------------------------------------------------------------------------
    Public Shared Sub Abrir(ByVal duenio As IWin32Window, Optional sinCaja As Boolean = False)
        Dim ops As List(Of String) = OpcionesDisponibles(sinCaja)
        If ops.Count = 0 Then Exit Sub
        Dim eleccion As String
        Using menu As New TraspasosCajaForm(ops)
            If menu.ShowDialog(duenio) <> DialogResult.OK Then Exit Sub
            ' The choice is read before the Using block disposes the menu.
            eleccion = menu.Eleccion
        End Using
        ' Si ya hay UNA solicitud en camino de las que aguardan enviar/recibir, se abre
        ' directo (identica a como se ve cuando se abre el traspaso); si hay varias, se
        ' abre sin folio y que el vendedor elija cual.
        Dim unico As AvisoTraspasoDTO = Nothing
        If eleccion = "ENVIAR" OrElse eleccion = "RECIBIR" Then
            Try
                Dim claseBuscada As String = If(eleccion = "ENVIAR", "PEDIDO", "ENVIO")
                ' ENVIAR looks for notices of class "PEDIDO" and RECIBIR for "ENVIO". Only exactly
                ' one match preselects it. Zero, several, or a failed call all leave unico as
                ' Nothing, and the screen opens without a folio.
                Dim enCamino As List(Of AvisoTraspasoDTO) = ClienteApi.EsperarAvisosTraspasoCaja(0L).Avisos.Where(Function(a) a.Clase = claseBuscada).ToList()
                If enCamino.Count = 1 Then unico = enCamino(0)
            Catch
            End Try
        End If
        ' For example, Folio "120" with Sucursal "Norte" gives "120 (Norte)", and an empty
        ' Sucursal gives just "120".
        Dim folio As String = If(unico Is Nothing, "", unico.Folio & If(unico.Sucursal = "", "", " (" & unico.Sucursal & ")"))
        Dim pantalla As Form
        Select Case eleccion
            ' PANEL is the only choice that opens TraspasosPanelForm. Every unmatched choice,
            ' CONSULTA included, reaches Case Else.
            Case "PANEL" : pantalla = New TraspasosPanelForm("PEDIDO")
            Case "PEDIR" : pantalla = New SolicitudTraspasoForm(True, Nothing, "", "")
            Case "ENVIAR" : pantalla = New SurtirTraspasoForm(True, If(unico Is Nothing, CType(Nothing, Long?), unico.Id), folio)
            Case "RECIBIR" : pantalla = New RecepcionTraspasoForm(True, If(unico Is Nothing, CType(Nothing, Long?), unico.Id), folio)
            Case "DEVOLVER" : pantalla = New DevolucionTraspasoForm(True)
            Case Else : pantalla = New ConsultaTraspasosForm(True)
        End Select
        ' The chosen screen is disposed once its modal dialog closes.
        Using pantalla
            TemaVisual.AplicarTema(pantalla)
            pantalla.ShowDialog(duenio)
        End Using
    End Sub

    '--------------------------------------------------------------------------------------------
    ' Componentes
    '--------------------------------------------------------------------------------------------
    Public Property Eleccion As String = ""

    Public Sub New(ByVal opciones As List(Of String))
        Me.Text = "Traspasos entre sucursales"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        ' Ancho comodo para leer el subtitulo, botones generosos.
        Me.ClientSize = New Size(560, 100)
        ' Contadores para anunciar, desde la caja, los traspasos activos.
        Dim pend As PendientesTraspasoCajaDTO = Nothing
        Try
            ' If the counts can't be loaded, pend stays Nothing and the buttons keep their plain
            ' subtitles.
            pend = ClienteApi.ObtenerPendientesTraspasoCaja()
        Catch
        End Try
        ' This leaves a 16 px margin on each side.
        Dim ancho As Integer = Me.ClientSize.Width - 32
        Dim y As Integer = 16
        Dim catActual As String = ""
        Dim ordenTarjetas As Tuple(Of String, String, Color)() = {Tuple.Create("PANEL", "Panel de traspasos" & vbCrLf & "(todo con su estado: enviar, recibir, reimprimir)", Color.FromArgb(23, 42, 74)), Tuple.Create("PEDIR", "Nueva solicitud" & vbCrLf & "(pedir a otra sucursal lo que necesito)", Color.FromArgb(21, 101, 192)), Tuple.Create("ENVIAR", "Enviar lo que me piden" & vbCrLf & "(ver el pedido y mandarlo)", Color.FromArgb(230, 126, 34)), Tuple.Create("RECIBIR", "Recibir lo que me mandan" & vbCrLf & "(contar lo que llego)", Color.FromArgb(46, 125, 50)), Tuple.Create("DEVOLVER", "Regresar lo que llego mal" & vbCrLf & "(devolucion del envio)", Color.FromArgb(123, 31, 162)), Tuple.Create("CONSULTA", "Consulta de traspasos" & vbCrLf & "(solicitudes, pedidos y envios)", Color.FromArgb(96, 96, 96))}
        For Each op As Tuple(Of String, String, Color) In ordenTarjetas
            ' Cards follow ordenTarjetas order, not the order of opciones.
            If Not opciones.Contains(op.Item1) Then Continue For
            ' The click handler captures this per-card copy, so each button reports its own
            ' action.
            Dim accion As String = op.Item1
            Dim sub1 As String = op.Item2
            ' Anuncia en el subtitulo los que aguardan su atencion.
            If pend IsNot Nothing Then
                If accion = "ENVIAR" AndAlso pend.PorEnviar > 0 Then sub1 = "Enviar lo que me piden · " & pend.PorEnviar & " por enviar" & vbCrLf & "(ver el pedido y mandarlo)"
                If accion = "RECIBIR" AndAlso pend.PorRecibir > 0 Then sub1 = "Recibir lo que me mandan · " & pend.PorRecibir & " en camino" & vbCrLf & "(contar lo que llego)"
            End If
            ' Acordeon por categoria: encabezados que separan el panel de traspasos (de la
            ' caja) de las solicitudes (de la venta), igual que el control del Core.
            Dim cat As String = If(accion = "PANEL", "TODO", If(accion = "PEDIR", "SOLICITUD  ·  lo que yo pido", If(accion = "ENVIAR", "PEDIDOS  ·  lo que otra sucursal me pide", If(accion = "RECIBIR" OrElse accion = "DEVOLVER", "ENVIOS  ·  lo que me mandan", "CONSULTA"))))
            If cat <> catActual Then
                catActual = cat
                Dim lbl As New Label With {
                    .Text = cat,
                    .Left = 16,
                    .Top = y,
                    .Width = ancho,
                    .Height = 26,
                    .Font = New Font("Segoe UI", 11, FontStyle.Bold),
                    .ForeColor = op.Item3
                }
                Me.Controls.Add(lbl)
                ' Each header adds 28 px and each button adds 92 px. For example, PANEL plus
                ' PEDIR: starting at 16, the headers and buttons bring y to 44, 136, 164 and 256.
                y += lbl.Height + 2
            End If
            Dim btn As New Button With {
                .Text = sub1,
                .Left = 16,
                .Top = y,
                .Width = ancho,
                .Height = 76,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = op.Item3,
                .ForeColor = Color.White,
                .Font = New Font("Segoe UI", 12, FontStyle.Bold)
            }
            AddHandler btn.Click, Sub()
                                      Me.Eleccion = accion
                                      ' Setting DialogResult closes the modal menu, so ShowDialog
                                      ' returns OK in Abrir.
                                      Me.DialogResult = DialogResult.OK
                                  End Sub
            Me.Controls.Add(btn)
            y += btn.Height + 16
        Next
        ' The height is recomputed from the laid-out cards, replacing the provisional 100.
        Me.ClientSize = New Size(Me.ClientSize.Width, y)
        Dim btnCancelar As New Button With {.DialogResult = DialogResult.Cancel, .Left = -200, .Top = -200, .TabStop = False}
        Me.Controls.Add(btnCancelar)
        Me.CancelButton = btnCancelar
        TemaVisual.AplicarTema(Me)
    End Sub

End Class
