Imports TELTAREL.Offline

' Lo que sigue a la autenticacion: la pantalla de inicio (los shells y el menu principal).
' Completa el gancho AbrirPantallaDeInicio de LoginForm.vb; la contingencia esta en LoginForm.Contingencia.vb.
Partial Public Class LoginForm

    Private Sub AbrirPantallaDeInicio(comoCaja As Boolean, ByRef inicio As Form)
        ' El cajero de prueba elige antes la caja que opera (el servidor le abre ahi el turno y lo
        ' ubica en su sucursal); sin eleccion no hay pantalla de inicio.
        If CajaPruebaPos.EsCajaPrueba(txtUsuario.Text) Then
            Using f As New CajaPruebaElegirForm()
                If f.ShowDialog(Me) <> DialogResult.OK Then Return
                Sesion.SucursalPrincipalID = f.Resultado.SucursalId
            End Using
        End If
        inicio = PantallaDeInicio(comoCaja)
    End Sub

    ''' <summary>
    ''' La caja abre el shell del cajero; un usuario, la pantalla de inicio de su perfil
    ''' (PUNTO_VENTA, ALMACEN, SUPERVISOR_TOUCH) o el menu principal.
    ''' </summary>
    Private Shared Function PantallaDeInicio(comoCaja As Boolean) As Form
        If comoCaja Then Return New CajeroShellForm()
        Select Case If(Sesion.PantallaInicio, "").ToUpperInvariant()
            Case "PUNTO_VENTA"
                Return New CajeroShellForm()
            Case "ALMACEN"
                Return New AlmacenShellForm()
            Case "SUPERVISOR_TOUCH"
                Return New SupervisorShellForm()
            Case Else
                Return New PrincipalForm()
        End Select
    End Function

End Class
