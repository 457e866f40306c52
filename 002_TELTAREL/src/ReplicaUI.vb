''' UI compartida de Replica: abrir las pantallas desde la barra lateral Y
''' desde los botones que llevan dentro, y los pocos formatos que se repiten.
Public Module ReplicaUI

    '''
    ''' Abre la pantalla de replica con el permiso que tenga el usuario:
    ''' el de ver el estado si lo tiene; si no, el de los sitios.
    '''
    Public Sub Abrir(formulario As Form, mdiParent As Form)
        ' The status permission wins when the user has both. Otherwise the sites permission is
        ' used.
        Dim permiso = If(Sesion.TienePermiso("sisEstadoSincronizacion"),
                         "sisEstadoSincronizacion", "sisSitiosSincronizacion")
        SesionUI.AbrirFormularioConPermiso(permiso, formulario, mdiParent)
    End Sub

    ''' Abrir desde una pantalla (sus botones): la MDI es el padre MDI de la
    ''' pantalla actual, o la pantalla misma si no tiene.
    Public Sub AbrirDesde(desde As Form, formulario As Form)
        ' A screen without an MDI parent is itself passed as the parent.
        Abrir(formulario, If(desde.MdiParent, desde))
    End Sub

    ''' Configurar la replica requiere el permiso de los sitios.
    Public Function PuedeConfigurar() As Boolean
        Return Sesion.TienePermiso("sisSitiosSincronizacion")
    End Function

    ''' Antiguedad: "nunca", "hace 3 min", "hace 1 h 20 min", "hace 2 dias"
    Public Function Hace(fecha As Date?) As String
        If Not fecha.HasValue Then Return "nunca"
        ' Compared against local time, so fecha must be local. A future date gives a negative
        ' span and falls into "menos de un minuto".
        Dim t = DateTime.Now - fecha.Value
        If t.TotalMinutes < 1 Then Return "hace menos de un minuto"
        ' Minutes are floored, so 59.9 minutes shows "hace 59 min".
        If t.TotalHours < 1 Then Return "hace " & CInt(Math.Floor(t.TotalMinutes)) & " min"
        If t.TotalDays < 1 Then _
            Return "hace " & CInt(Math.Floor(t.TotalHours)) & " h " & t.Minutes & " min"
        ' Days are floored, so 2.7 days shows "hace 2 dias".
        Return "hace " & CInt(Math.Floor(t.TotalDays)) & " dias"
    End Function

    Public Function Fecha(d As Date?) As String
        Return If(d.HasValue, d.Value.ToString(FormatoPos.FormatoFechaHora), "")
    End Function

    '''
    ''' Celda de fecha de replica: la fecha como valor, o DBNull si no hay.
    '''
    Public Function FechaCelda(d As Date?) As Object
        ' Boxing to Object gives both branches the same type, so the cell holds either the
        ' date or DBNull.
        Return If(d.HasValue, CType(d.Value, Object), DBNull.Value)
    End Function

    '''
    ''' Muestra el token en claro UNA sola vez para que la sucursal /central
    ''' lo capture: la base solo guarda su huella. Con boton Copiar y
    ''' leyenda clara.
    '''
    Public Sub MostrarToken(duenio As IWin32Window, codigo As String, token As String)
        ' Using disposes the dialog after it closes. After that the token remains only in the
        ' clipboard if it was copied.
        Using f As New Form
            f.Text = "Token del sitio " & codigo
            f.Width = 700 : f.Height = 260
            f.StartPosition = FormStartPosition.CenterParent
            f.FormBorderStyle = FormBorderStyle.FixedDialog
            f.MaximizeBox = False : f.MinimizeBox = False
            Dim aviso As New Label With {
                .Left = 16, .Top = 16, .Width = 650, .Height = 60,
                .Text = "Este es el token de '" & codigo & "'. Es la UNICA vez que se puede ver:" & Environment.NewLine &
                        "en la base queda solo su huella. Capturalo en la sucursal, en" & Environment.NewLine &
                        "Replica > Conectar a un central (o entregale el archivo de nacimiento)."}
            Dim caja As New TextBox With {
                .Left = 16, .Top = 86, .Width = 650, .ReadOnly = True,
                .Text = token}
            Dim copiar As New Button With {.Left = 16, .Top = 126, .Width = 140, .Height = 32,
                                           .Text = "Copiar"}
            Dim cerrar As New Button With {.Left = 566, .Top = 126, .Width = 100, .Height = 32,
                                           .Text = "Cerrar", .DialogResult = DialogResult.OK}
            AddHandler copiar.Click, Sub()
                                         ' Clipboard.SetText throws on a null or empty string,
                                         ' so token must not be empty.
                                         Clipboard.SetText(token)
                                         copiar.Text = "Copiado"
                                     End Sub
            f.Controls.AddRange(New Control() {aviso, caja, copiar, cerrar})
            ' Enter closes the dialog through the Cerrar button.
            f.AcceptButton = cerrar
            TemaVisual.AplicarTema(f)
            f.ShowDialog(duenio)
        End Using
    End Sub

End Module
