Option Strict On
Option Explicit On
Option Infer On

Imports System.Drawing
Imports System.Windows.Forms


Namespace Offline
''' <summary>
''' Avisos visibles del modo offline para cualquier formulario de caja. Hay dos superficies con la misma logica:
''' un renglon para la barra de estado (<c>NuevoRenglon</c> y <c>Vincular</c>) y una franja sobre el contenido
''' (<c>NuevaFranja</c>).
''' Avisan <c>SIN SERVIDOR</c> cuando el servidor dejo de responder, cuantas operaciones van en cola para
''' entregarse, y cuantas operaciones hechas sin conexion rechazo el servidor.
''' </summary>
Public NotInheritable Class AvisoSinServidor

    Private Sub New()
    End Sub

    ''' <summary>Renglon para la barra de estado, oculto y en el color de aviso. El formulario dueno lo mete a su barra y lo cablea con Vincular.</summary>
    Public Shared Function NuevoRenglon() As System.Windows.Forms.ToolStripStatusLabel
        Return New System.Windows.Forms.ToolStripStatusLabel() With {
            .Visible = False, .ForeColor = Color.DarkOrange, .Font = New Font("Segoe UI", 9.0!, FontStyle.Bold)}
    End Function

    ''' <summary>Cablea el renglon de estado del formulario: se repinta cuando cambia el modo offline, cuando cambia la cola y al cargar el formulario. El clic abre las rechazadas.</summary>
    Public Shared Sub Vincular(ByVal formulario As System.Windows.Forms.Form, ByVal lbl As System.Windows.Forms.ToolStripStatusLabel)
        Dim repintar As System.Action = Sub() AvisoSinServidor.Pintar(formulario, lbl)
        Enganchar(formulario, repintar)
        ' Load triggers the first paint once the form exists, because the label starts hidden.
        AddHandler formulario.Load, Sub() repintar()
        AddHandler lbl.Click, Sub() AvisoSinServidor.AbrirRechazadas(formulario)
    End Sub

    ''' <summary>Abre el visor de rechazadas contra el formulario dueno; si no hay rechazadas, no abre nada.</summary>
    Private Shared Sub AbrirRechazadas(ByVal formulario As System.Windows.Forms.Form)
        ' This checks the total rejection count, not only the recent ones the labels display.
        If ContingenciaCliente.Rechazadas() = 0 Then Return
        Using v As New RechazadasCajaForm()
            v.ShowDialog(formulario)
        End Using
    End Sub

    ''' <summary>Franja de aviso para pegarla sobre el contenido del formulario. Se repinta sola con el modo offline y la cola; el clic abre las rechazadas. alCambiar (opcional) recibe si la franja quedo visible o no, para que el dueno acomode el contenido. Devuelve la label para que el dueno la meta a su contenedor.</summary>
    Public Shared Function NuevaFranja(ByVal formulario As System.Windows.Forms.Form, Optional ByVal alCambiar As System.Action(Of Boolean) = Nothing) As System.Windows.Forms.Label
        Dim franja As New System.Windows.Forms.Label() With {
            .Visible = False, .AutoSize = False, .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.White, .Font = New Font("Segoe UI", 16.0!, FontStyle.Bold)}
        Dim visto As Boolean = False
        Dim repintar As System.Action = Nothing
        ' Declared before assignment so the lambda can pass itself to BeginInvoke when it is
        ' called off the UI thread.
        repintar = Sub()
                       If formulario.IsDisposed OrElse franja.IsDisposed Then Return
                       If formulario.InvokeRequired Then
                           ' Event handlers may run on a worker thread, so the repaint is posted
                           ' to the form's thread. If posting throws (for example, the form has no
                           ' handle yet or is closing), the repaint is dropped instead of crashing
                           ' the caller.
                           Try : formulario.BeginInvoke(repintar) : Catch : End Try
                           Return
                       End If
                       Dim pend As Integer = ContingenciaCliente.Pendientes()
                       Dim recha As Integer = ContingenciaCliente.RechazadasRecientes()
                       ' In the banner, offline comes first, then queued deliveries, then
                       ' rejections. For example, with pend = 3 while offline the text reads "SIN
                       ' SERVIDOR · vendiendo en esta caja · 3 en cola".
                       If ModoOffline.Activo Then
                           franja.BackColor = Color.DarkOrange
                           franja.Text = "SIN SERVIDOR · vendiendo en esta caja" & If(pend > 0, " · " & pend & " en cola", "")
                           franja.Visible = True
                       ElseIf pend > 0 Then
                           franja.BackColor = Color.SteelBlue
                           franja.Text = "Entregando " & pend & " venta(s) al servidor"
                           franja.Visible = True
                       ElseIf recha > 0 Then
                           franja.BackColor = Color.Firebrick
                           franja.Text = recha & " sin servidor por revisar  —  tocar para ver"
                           franja.Visible = True
                       Else
                           franja.Visible = False
                       End If
                       Dim visible As Boolean = franja.Text <> "" AndAlso (ModoOffline.Activo OrElse pend > 0 OrElse recha > 0)
                       ' alCambiar fires only when visibility flips. Because visto starts False,
                       ' the first paint notifies the owner only if the banner is shown.
                       If visible <> visto Then
                           visto = visible
                           If alCambiar IsNot Nothing Then alCambiar(visible)
                       End If
                   End Sub
        Enganchar(formulario, repintar)
        franja.Cursor = Cursors.Hand
        AddHandler franja.Click, Sub() AvisoSinServidor.AbrirRechazadas(formulario)
        ' The banner is painted once at creation so it reflects the current state before any event
        ' fires.
        repintar.Invoke()
        Return franja
    End Function

    ''' <summary>Pinta el renglon de estado: si la caja vende offline, lo deja claro; si no, avisa las rechazadas recientes o cuantas operaciones van en cola para entregarse.</summary>
    Private Shared Sub Pintar(ByVal formulario As System.Windows.Forms.Form, ByVal lbl As System.Windows.Forms.ToolStripStatusLabel)
        ' Queue and mode events can arrive after the form has closed, so a disposed form is
        ' skipped.
        If formulario.IsDisposed Then Return
        If formulario.InvokeRequired Then
            Try : formulario.BeginInvoke(New System.Action(Sub() AvisoSinServidor.Pintar(formulario, lbl))) : Catch : End Try
            Return
        End If
        Dim pend As Integer = ContingenciaCliente.Pendientes()
        Dim rechaRecientes As Integer = ContingenciaCliente.RechazadasRecientes()
        ' In the status line, offline comes first, then recent rejections, then queued deliveries.
        If ModoOffline.Activo Then
            lbl.ForeColor = Color.DarkOrange
            lbl.Text = "SIN SERVIDOR" & If(pend > 0, " · " & pend & " en cola", "")
            lbl.ToolTipText = "La caja sigue vendiendo y guardando lo que hace; todo se entrega en orden cuando el servidor regrese."
            lbl.Visible = True
        ElseIf rechaRecientes > 0 Then
            lbl.ForeColor = Color.Firebrick
            lbl.Text = rechaRecientes & " sin servidor por revisar"
            lbl.ToolTipText = "El servidor no acepto " & rechaRecientes & " operacion(es) hechas sin conexion. Toca para ver el motivo."
            lbl.Visible = True
        ElseIf pend > 0 Then
            lbl.ForeColor = Color.DarkOrange
            lbl.Text = "Entregando " & pend & " al servidor"
            lbl.ToolTipText = "Lo hecho sin conexion se esta entregando."
            lbl.Visible = True
        Else
            lbl.Visible = False
        End If
    End Sub

    ''' <summary>Suscribe el repintado a los eventos compartidos y lo quita cuando el formulario se destruye.</summary>
    Private Shared Sub Enganchar(ByVal formulario As System.Windows.Forms.Form, ByVal repintar As System.Action)
        Dim alCambiarModo As ModoOffline.CambioEventHandler = Sub(activo As Boolean) repintar()
        Dim alCambiarCola As ContingenciaCliente.ColaCambioEventHandler = Sub() repintar()
        AddHandler ModoOffline.Cambio, alCambiarModo
        AddHandler ContingenciaCliente.ColaCambio, alCambiarCola
        AddHandler formulario.Disposed, Sub()
                                            RemoveHandler ModoOffline.Cambio, alCambiarModo
                                            RemoveHandler ContingenciaCliente.ColaCambio, alCambiarCola
                                        End Sub
    End Sub

End Class
End Namespace
