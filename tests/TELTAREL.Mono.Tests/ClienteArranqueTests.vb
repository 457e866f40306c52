Imports System.Reflection
Imports System.Windows.Forms

' 002: the start as a user goes through it on the login screen against the built server: the factory
' admin gets the main window with the menus his licence opens, a user whose profile starts at the point
' of sale gets the cashier shell, which offers to open his till.
Public Class ClienteArranqueTests
    Implements IClassFixture(Of ServidorDelCliente), IDisposable

    Private ReadOnly servidor As ServidorDelCliente

    Public Sub New(s As ServidorDelCliente)
        servidor = s
    End Sub

    ' The login starts the terminal's contingency; the other client tests run in this process.
    Public Sub Dispose() Implements IDisposable.Dispose
        TELTAREL.Offline.ModoOffline.Habilitada = False
    End Sub

    Private Shared Function Campo(Of T)(forma As Form, nombre As String) As T
        Return DirectCast(GetType(TELTAREL.LoginForm).GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(forma), T)
    End Function

    ''' <summary>Entra por la pantalla de login contestando No a cada aviso; devuelve la pantalla de inicio y los avisos.</summary>
    Private Shared Function Entrar(usuario As String, clave As String, avisos As List(Of String)) As Form
        Dim antes = Application.OpenForms.Cast(Of Form)().ToList()
        Dim login As New TELTAREL.LoginForm()
        login.Show()
        Application.DoEvents()
        Campo(Of TextBox)(login, "txtUsuario").Text = usuario
        Campo(Of TextBox)(login, "txtClave").Text = clave
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       For Each cuadro In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.GetType().Name = "MessageBoxForm" AndAlso x.Visible).ToList()
                                           avisos.Add(String.Join(" ", cuadro.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                                               Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(cuadro)))))
                                           cuadro.Controls.OfType(Of Button)().Last().PerformClick()
                                       Next
                                   End Sub
            reloj.Start()
            Campo(Of Button)(login, "btnEntrar").PerformClick()
            Application.DoEvents()
        End Using
        If login.Visible Then
            login.Close()
            Assert.Fail(Campo(Of Label)(login, "lblMensaje").Text)
        End If
        Return Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f IsNot login AndAlso Not antes.Contains(f) AndAlso f.Visible AndAlso f.GetType().Name <> "MessageBoxForm")
    End Function

    <Fact>
    Public Sub Admin_EntraALaVentanaPrincipalConLosMenusQueSuLicenciaAbre()
        Dim inicio = Entrar("admin", "TeltaRel2026", New List(Of String))
        Try
            Assert.IsType(Of TELTAREL.PrincipalForm)(inicio)
            Dim grupos = inicio.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().Where(Function(i) i.HasDropDownItems).ToDictionary(Function(i) i.Text)
            Assert.Contains("Usuarios", grupos("Sistema").DropDownItems.OfType(Of ToolStripMenuItem)().Select(Function(i) i.Text))
            Assert.Contains("Ayuda", grupos.Keys)
            ' A fresh server has no licence: the groups of the licensed modules stay out of the menu.
            Assert.DoesNotContain("Ventas", grupos.Keys)
            Assert.DoesNotContain("Logística", grupos.Keys)
        Finally
            inicio?.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Cajero_EntraAlShellDeCajaQueLeOfreceAbrirSuCaja()
        Dim vender = CInt(servidor.Consultar("SELECT id FROM sis_formularios WHERE nombre_formulario = 'posVenta'"))
        Dim perfil = TELTAREL.ClienteApi.PostearJson(Of Object, Text.Json.Nodes.JsonObject)("/api/perfiles/guardar",
            New With {.Id = 0, .Codigo = "CAJERO", .Descripcion = "Cajero", .PantallaInicio = "PUNTO_VENTA", .Activo = True,
                      .Permisos = {New With {.FormularioId = vender, .Permiso = True}}})
        TELTAREL.ClienteApi.PostearJson(Of Object, Object)("/api/usuarios-admin/guardar",
            New With {.Id = 0, .Nombre = "Cajera Uno", .Usuario = "cajera1", .Password = "Caja2026x", .Activo = True, .SucursalId = 1,
                      .PerfilId = CInt(perfil("id").ToString())})
        Dim avisos As New List(Of String)
        Dim inicio = Entrar("cajera1", "Caja2026x", avisos)
        Try
            Assert.IsType(Of TELTAREL.CajeroShellForm)(inicio)
            Assert.Contains(avisos, Function(a) a.Contains("No tienes una caja abierta en esta sucursal"))
        Finally
            inicio?.Close()
        End Try
    End Sub
End Class
