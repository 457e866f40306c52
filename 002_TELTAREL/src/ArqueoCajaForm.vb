''' <summary>
''' Arqueo de caja (conteo sorpresa): se cuenta a ciegas el efectivo de un turno abierto por billete
''' y moneda; al registrarlo (POST /api/arqueos/caja) el servidor da lo esperado y la diferencia.
''' </summary>
Public Class ArqueoCajaForm
    Inherits Form

    ''' <summary>
    ''' The open shift being counted; its Id, SucursalId and opening data feed the header, the
    ''' authorization and the POST.
    ''' </summary>
    Private ReadOnly sesionCaja As CajaSesionDTO
    ''' <summary>
    ''' The count control supplies the total, the per-denomination breakdown, and TotalCambio
    ''' notifications that keep lblTotal current.
    ''' </summary>
    Private ReadOnly conteo As New ConteoDenominacionesControl With {.Left = 16, .Top = 60}
    Private ReadOnly lblTotal As New Label With {.Left = 360, .Top = 60, .Width = 260, .Height = 30, .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold)}
    Private ReadOnly txtObservaciones As New TextBox With {.Multiline = True}
    Private ReadOnly lblResultado As New Label With {.Left = 360, .Top = 250, .Width = 260, .Height = 140, .Font = New Font("Segoe UI", 10.0F, FontStyle.Bold)}
    Private ReadOnly btnRegistrar As New Button With {.Text = "Registrar arqueo", .Left = 360, .Top = 410, .Width = 260, .Height = 44}

    ''' <summary>El arqueo desde el menu o el escritorio del supervisor: elige el turno abierto de la sucursal y lo cuenta.</summary>
    Public Shared Sub Abrir(duenio As IWin32Window)
        ' Checked before any server call, so users without posArqueoCaja never reach the shift
        ' list.
        If Not Sesion.TienePermiso("posArqueoCaja") Then
            MessageBox.Show("No tienes permisos para acceder a: posArqueoCaja", "Permisos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim sesiones = ClienteApi.ObtenerSesionesAbiertas(Sesion.SucursalPrincipalID)
        If sesiones.Count = 0 Then
            MessageBox.Show("No hay ninguna caja abierta en esta sucursal. Un arqueo cuenta el efectivo de un turno en curso; para revisar un turno ya cerrado usa Cortes de caja.", "Arqueo de caja", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' With exactly one open shift it is counted directly; with several the user chooses, and
        ' cancelling the selector aborts.
        Dim elegida = sesiones(0)
        If sesiones.Count > 1 Then
            Using selector As New CajaSeleccionarSesionForm(sesiones, "Selecciona la caja", "Arquear esta caja")
                If selector.ShowDialog(duenio) <> DialogResult.OK OrElse selector.SesionSeleccionada Is Nothing Then Return
                elegida = selector.SesionSeleccionada
            End Using
        End If
        Using frm As New ArqueoCajaForm(elegida)
            frm.ShowDialog(duenio)
        End Using
    End Sub

    Public Sub New(sesionCaja As CajaSesionDTO)
        Me.sesionCaja = sesionCaja
        Text = "Arqueo de caja"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ' The height follows the count control: 60 for the header plus the control plus a 16
        ' margin.
        ClientSize = New Size(640, 60 + conteo.Height + 16)
        ' When the cash register has no description the header falls back to "Caja" plus its id,
        ' or 0 if there is none.
        Controls.Add(New Label With {.Left = 16, .Top = 12, .Width = 600, .Height = 40,
            .Text = If(sesionCaja.CajaDescripcion, "Caja " & sesionCaja.CajaId.GetValueOrDefault()) & " - turno " & sesionCaja.Id &
                    " abierto el " & sesionCaja.FechaApertura.ToString("dd/MM/yyyy HH:mm") & Environment.NewLine &
                    "Cuenta el efectivo del cajon: lo esperado se ve al registrar."})
        Controls.Add(New Label With {.Text = "Observaciones", .Left = 360, .Top = 100, .Width = 260})
        txtObservaciones.SetBounds(360, 122, 260, 110)
        Dim btnCerrar As New Button With {.Text = "Cerrar", .Left = 360, .Top = 466, .Width = 260, .Height = 36, .DialogResult = DialogResult.Cancel}
        AddHandler btnRegistrar.Click, Sub() Registrar()
        AddHandler conteo.TotalCambio, Sub(total) MostrarTotal()
        Controls.AddRange({conteo, lblTotal, txtObservaciones, lblResultado, btnRegistrar, btnCerrar})
        CancelButton = btnCerrar
        MostrarTotal()
        TemaVisual.AplicarTema(Me)
    End Sub

    Private Sub MostrarTotal()
        lblTotal.Text = "Contado: " & FormatoPos.MonedaConSigno(conteo.Total)
    End Sub

    ''' <summary>Manda el conteo; con la caja vacia pide confirmarlo.</summary>
    Private Sub Registrar()
        ' AplicarPendiente runs before Total is read, so the amount checked and sent is the one
        ' taken after it.
        conteo.AplicarPendiente()
        Dim total = conteo.Total
        ' A zero count is allowed but needs an explicit Yes; any other answer cancels.
        If total = 0D AndAlso MessageBox.Show("No se conto efectivo. ¿Registrar el arqueo con el cajon vacio?", Text,
                                              MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        ' Quien no es administrador ni supervisor de caja lo hace con la autorizacion de uno.
        Dim ficha As String = Nothing
        ' Administrators and cash supervisors of this shift's branch send no authorization. Anyone
        ' else needs an authorized request, and its Ficha goes with the count.
        If Not (Sesion.EsAdministradorPerfil OrElse ClienteApi.EsSupervisorCaja(Sesion.UsuarioActualID, sesionCaja.SucursalId)) Then
            Dim aut = MotorAutorizacionesPos.SolicitarAutorizacion(True, "Arqueo de caja", "Arqueo del turno " & sesionCaja.Id & ": contado " & FormatoPos.MonedaConSigno(total),
                Nothing, Nothing, "ven_caja_sesiones", sesionCaja.Id.ToString(), Nothing, Nothing, "ARQUEO_CAJA", sesionCaja.SucursalId, False)
            If Not aut.Autorizado Then Return
            ficha = aut.Ficha
        End If
        Try
            ' The server, not this form, computes the expected cash, the difference and whether it
            ' exceeds the limit.
            Dim r = ClienteApi.RegistrarArqueoCaja(sesionCaja.Id, total, txtObservaciones.Text.Trim(), conteo.ObtenerConteo(), ficha)
            ' A positive difference reads as a surplus and a negative one as a shortage, shown
            ' unsigned. Example: Diferencia -50 shows "Faltante:" with 50.
            lblResultado.Text = "Arqueo " & r.Id & Environment.NewLine &
                "Esperado: " & FormatoPos.MonedaConSigno(r.EfectivoEsperado) & Environment.NewLine &
                "Contado: " & FormatoPos.MonedaConSigno(r.EfectivoContado) & Environment.NewLine &
                If(r.Diferencia = 0D, "Sin diferencia", If(r.Diferencia > 0D, "Sobrante: ", "Faltante: ") & FormatoPos.MonedaConSigno(Math.Abs(r.Diferencia))) &
                If(r.ExcedeLimite, Environment.NewLine & "Excede el limite de " & FormatoPos.MonedaConSigno(r.Limite), "")
            lblResultado.ForeColor = If(r.Diferencia = 0D, Color.DarkGreen, Color.Firebrick)
            ' After a successful count the button and the count control are disabled, so this
            ' window cannot send the same count twice.
            btnRegistrar.Enabled = False
            conteo.Enabled = False
        Catch ex As Exception
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

End Class
