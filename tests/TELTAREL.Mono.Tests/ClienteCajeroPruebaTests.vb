' Drives LoginForm twice as cajaprueba: first on an unmarked database, where the label shows the
' generic refusal, then after writing the copy label as a database comment. During the second
' login a timer answers the till picker and any message box, and the asserts then check the shell,
' the session branch and the open till session.
Imports System.Reflection
Imports System.Text.Json
Imports System.Windows.Forms
Imports TELTAREL.Panel

' 002: the test cashier (cajaprueba) on the login screen. Outside a copy the server refuses him; in a
' database the panel's copy marks (COMMENT TELTAREL-COPIA + its label) he chooses a till of another
' branch in CajaPruebaElegirForm, and the cashier shell operates that till's shift.
Public Class ClienteCajeroPruebaTests
    Implements IClassFixture(Of ServidorDelCliente)

    Private ReadOnly servidor As ServidorDelCliente

    Public Sub New(s As ServidorDelCliente)
        servidor = s
    End Sub

    ''' <summary>
    ''' Reads a private instance field of the form's runtime type; a wrong name makes GetField
    ''' return Nothing and the call fail.
    ''' </summary>
    Private Shared Function Campo(Of T)(forma As Form, nombre As String) As T
        Return DirectCast(forma.GetType().GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(forma), T)
    End Function

    <Fact>
    Public Sub CajeroDePrueba_EnLaCopiaEligeLaCajaYElShellLaOpera()
        ' A CAJERO profile with permission on posVenta and the point of sale as its start screen;
        ' the server's answer is not used.
        Dim vender = CInt(servidor.Consultar("SELECT id FROM sis_formularios WHERE nombre_formulario = 'posVenta'"))
        TELTAREL.ClienteApi.PostearJson(Of Object, Object)("/api/perfiles/guardar",
            New With {.Id = 0, .Codigo = "CAJERO", .Descripcion = "Cajero", .PantallaInicio = "PUNTO_VENTA", .Activo = True,
                      .Permisos = {New With {.FormularioId = vender, .Permiso = True}}})
        ' A second branch with its till CAJA2, which copies currency and group from the lowest-id
        ' till, gives the picker a till of another branch.
        Dim sucursal = CInt(servidor.Consultar("INSERT INTO sis_sucursales (nombre, codigo, empresa_id, activo) VALUES ('Centro', 'C', 1, true) RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_cajas (sucursal_id, codigo, descripcion, moneda_id, grupo, activo) SELECT {sucursal}, 'CAJA2', 'Caja del Centro', moneda_id, grupo, true FROM cat_cajas ORDER BY id LIMIT 1")

        ' Before the database carries the copy label, the same credentials get the generic
        ' refusal.
        Dim login As New TELTAREL.LoginForm()
        login.Show()
        Application.DoEvents()
        Campo(Of TextBox)(login, "txtUsuario").Text = "cajaprueba"
        Campo(Of TextBox)(login, "txtClave").Text = "cajaprueba"
        Campo(Of Button)(login, "btnEntrar").PerformClick()
        Assert.Equal("Usuario o contrasena incorrectos.", Campo(Of Label)(login, "lblMensaje").Text)

        Dim etiqueta = JsonSerializer.Serialize(New CopiasDeploy.Etiqueta With {.Deploy = "prueba", .BaseDatos = servidor.Base, .Alcance = CopiasDeploy.AlcanceCompleta})
        ' The database comment holds the marker followed by the JSON label naming this database
        ' with full scope.
        servidor.Consultar($"COMMENT ON DATABASE {servidor.Base} IS '{CopiasDeploy.Marca} {etiqueta}'")
        Dim titulo As String = Nothing, avisos As New List(Of String)
        Using reloj As New Timer With {.Interval = 200}
            ' Every 200 ms: in the picker, record its title and click the CAJA2 button if one
            ' exists; in a message box, gather its string fields and press its last button.
            AddHandler reloj.Tick, Sub()
                                       For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible).ToList()
                                           If TypeOf f Is TELTAREL.CajaPruebaElegirForm Then
                                               Dim caja = f.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Contains("CAJA2"))
                                               titulo = f.Text
                                               caja?.PerformClick()
                                           ElseIf f.GetType().Name = "MessageBoxForm" Then
                                               avisos.Add(String.Join(" ", f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                                                   Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(f)))))
                                               f.Controls.OfType(Of Button)().Last().PerformClick()
                                           End If
                                       Next
                                   End Sub
            reloj.Start()
            Campo(Of Button)(login, "btnEntrar").PerformClick()
            Application.DoEvents()
        End Using
        ' SingleOrDefault gives Nothing when no shell opened and throws if two did.
        Dim shell = Application.OpenForms.OfType(Of TELTAREL.CajeroShellForm)().SingleOrDefault()
        Try
            Assert.False(login.Visible, Campo(Of Label)(login, "lblMensaje").Text)
            Assert.Equal("Cajero de prueba", titulo)
            Assert.NotNull(shell)
            ' No message box may appear, unlike the open-till offer the cashier in
            ' ClienteArranqueTests gets.
            Assert.Empty(avisos)
            ' The session's branch is now the new branch that holds CAJA2.
            Assert.Equal(sucursal, TELTAREL.Sesion.SucursalPrincipalID)
            Assert.Contains(shell.MdiChildren, Function(f) TypeOf f Is TELTAREL.VentaTactilForm OrElse TypeOf f Is TELTAREL.VentaForm)
            ' The open till session started by cajaprueba is on CAJA2.
            Assert.Equal("CAJA2", servidor.Consultar("SELECT c.codigo::text FROM ven_caja_sesiones x JOIN cat_cajas c ON c.id = x.caja_id JOIN sis_usuarios u ON u.id = x.usuario_apertura_id WHERE u.usuario = 'cajaprueba' AND x.estatus = 'ABIERTA'"))
        Finally
            shell?.Close()
        End Try
    End Sub
End Class
