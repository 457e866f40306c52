Imports System.Reflection
Imports System.Windows.Forms

' 002: the factory admin logs in on the login screen against the built server; the terminal's
' contingency starts and remembers him, so the serverless login (ContingenciaCliente.LoginLocal)
' knows his password and refuses a wrong one.
Public Class ClienteInicioTests
    Implements IClassFixture(Of ServidorDelCliente)

    Private ReadOnly servidor As ServidorDelCliente

    Public Sub New(s As ServidorDelCliente)
        servidor = s
    End Sub

    Private Shared Function Campo(Of T)(forma As Form, nombre As String) As T
        Return DirectCast(GetType(TELTAREL.LoginForm).GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(forma), T)
    End Function

    <Fact>
    Public Sub Entrada_ElAdminEntraYLaTerminalLoRecuerdaParaEntrarSinServidor()
        Using forma As New TELTAREL.LoginForm()
            forma.Show()
            Application.DoEvents()
            Campo(Of TextBox)(forma, "txtUsuario").Text = "admin"
            Campo(Of TextBox)(forma, "txtClave").Text = "TeltaRel2026"
            Campo(Of Button)(forma, "btnEntrar").PerformClick()
            Assert.True(TELTAREL.ClienteApi.ConSesion)
            Assert.Equal("admin", TELTAREL.ConfigCliente.LeerUltimoAcceso().Usuario)
        End Using
        Dim mensaje As String = Nothing
        Assert.Null(TELTAREL.Offline.ContingenciaCliente.LoginLocal(servidor.Url, "", "admin", "otra", mensaje))
        Assert.Equal("Usuario o contrasena incorrectos.", mensaje)
        ' The password matches what the terminal remembered; without a prepared till it still says so.
        Assert.Null(TELTAREL.Offline.ContingenciaCliente.LoginLocal(servidor.Url, "", "admin", "TeltaRel2026", mensaje))
        Assert.StartsWith("Esta caja no esta preparada", mensaje)
    End Sub
End Class
