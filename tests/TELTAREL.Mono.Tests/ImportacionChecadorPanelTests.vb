' Drives the panel's checador import form end to end, against the fixture's server and a MariaDB
' database loaded from an SQL script. Checador parses TELTAREL_TEST_MYSQL, recreates the per-run
' database with the mysql client and returns the connection parts. The test points the panel at
' the fixture's server copy and restores the previous choice afterwards. ImportarDesdeElPanel sets
' the form's private fields and invokes its private handlers by reflection, pumping the message
' loop between steps.
Imports System.Reflection
Imports System.Windows.Forms

' 004/006: the panel's checador import (ImportarChecadorForm) against the local server and a MariaDB
' checador database made from tests/TELTAREL.Tests/checador/checador_mariadb.sql (TELTAREL_TEST_MYSQL).
Public Class ImportacionChecadorPanelTests
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel
    ' A checador base of its own per run: other runs on this machine make theirs at the same time.
    Private Shared ReadOnly Base As String = "checador_panel_" & Guid.NewGuid().ToString("N").Substring(0, 8)

    Public Sub New(s As ServidorDelPanel)
        servidor = s
    End Sub

    Private Shared Function Campo(Of T)(f As Form, nombre As String) As T
        ' The form's controls and state are private, so they are read by reflection. A misspelled
        ' name leaves GetField returning Nothing, and GetValue then throws.
        Return CType(f.GetType().GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), T)
    End Function

    Private Shared Sub Llamar(f As Form, metodo As String, ParamArray args As Object())
        f.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, args)
    End Sub

    ' The form's steps run on tasks and finish on its message loop.
    Private Shared Sub Esperar(f As Form, listo As Func(Of Boolean))
        Dim limite = Date.Now.AddSeconds(90)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop Until (listo() AndAlso Not Campo(Of Boolean)(f, "_ocupado")) OrElse Date.Now > limite
        Assert.True(listo(), Campo(Of Label)(f, "lblConexion").Text)
    End Sub

    Private Shared Function Checador() As Dictionary(Of String, String)
        ' Keys are lowercased, so server, port, uid and pwd are found whatever their case in the
        ' variable; parts without '=' are skipped.
        Dim c = Environment.GetEnvironmentVariable("TELTAREL_TEST_MYSQL").Split(";"c).Where(Function(p) p.Contains("=")) _
            .ToDictionary(Function(p) p.Split("="c)(0).Trim().ToLowerInvariant(), Function(p) p.Split("="c)(1).Trim())
        Dim sql = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "TELTAREL.Tests", "checador", "checador_mariadb.sql"))
        ' One shell line drops and recreates the database, then loads the script into it. The &&
        ' skips the load if the first step failed, and the exit code is asserted.
        Dim proceso = Process.Start(New ProcessStartInfo("sh", $"-c ""mysql -h{c("server")} -P{c("port")} -u{c("uid")} -p{c("pwd")} -e 'DROP DATABASE IF EXISTS {Base}; CREATE DATABASE {Base}' && mysql -h{c("server")} -P{c("port")} -u{c("uid")} -p{c("pwd")} {Base} < {sql}""") With {.UseShellExecute = False})
        proceso.WaitForExit()
        Assert.Equal(0, proceso.ExitCode)
        Return c
    End Function

    ' Connect (a wrong password is refused with the importer's message and not saved), analyse, simulate, import.
    <Fact>
    Public Sub ImportarChecador_ConectaAnalizaSimulaEImporta()
        Dim c = Checador()
        ' The panel reads the server's connection from the copy of the server it was pointed at.
        Dim eleccion = TELTAREL.Panel.ServicioRp.RutaEleccionExe
        ' Keeps the stored server choice, or the fact that there was none, so the finally block
        ' can put it back or delete the file.
        Dim antes = If(File.Exists(eleccion), File.ReadAllText(eleccion), Nothing)
        TELTAREL.Panel.ServicioRp.GuardarRutaExe(Path.Combine(servidor.Carpeta, "TELTAREL.Server.dll"))
        Try
            ImportarDesdeElPanel(c)
        Finally
            If antes Is Nothing Then File.Delete(eleccion) Else File.WriteAllText(eleccion, antes)
        End Try
    End Sub

    Private Sub ImportarDesdeElPanel(c As Dictionary(Of String, String))
        Using f As New TELTAREL.Panel.ImportarChecadorForm()
            f.Show()
            Esperar(f, Function() Campo(Of Object)(f, "_api") IsNot Nothing)
            Campo(Of TextBox)(f, "txtServidor").Text = c("server")
            Campo(Of TextBox)(f, "txtPuerto").Text = c("port")
            Campo(Of TextBox)(f, "txtUsuario").Text = c("uid")
            ' The extra "x" makes the first connect fail. This checks the refusal message and that
            ' nothing is saved.
            Campo(Of TextBox)(f, "txtPassword").Text = c("pwd") & "x"
            Campo(Of TextBox)(f, "txtBase").Text = Base
            Dim etiqueta = Campo(Of Label)(f, "lblConexion")
            Llamar(f, "Conectar", Nothing, EventArgs.Empty)
            Esperar(f, Function() etiqueta.Text.EndsWith("No se guardo."))
            Assert.StartsWith("No fue posible conectar: ", etiqueta.Text)
            Campo(Of TextBox)(f, "txtPassword").Text = c("pwd")
            Llamar(f, "Conectar", Nothing, EventArgs.Empty)
            Esperar(f, Function() etiqueta.Text.EndsWith("Guardada."))
            ' The loaded script is expected to give 10 tables in the per-run database.
            Assert.StartsWith("Conexion correcta. 10 tablas en '" & Base & "'.", etiqueta.Text)
            Llamar(f, "Analizar", Nothing, EventArgs.Empty)
            Esperar(f, Function() Campo(Of Object)(f, "_analisis") IsNot Nothing)
            Assert.True(Campo(Of Button)(f, "btnSimular").Enabled)
            ' Copiar(True) is the simulation. It must succeed before btnImportar is enabled, and
            ' no employee may be written yet.
            Llamar(f, "Copiar", True)
            Esperar(f, Function() Campo(Of Boolean)(f, "_simulacionBuena"))
            Assert.True(Campo(Of Button)(f, "btnImportar").Enabled)
            Assert.Equal(0L, CLng(servidor.Consultar("SELECT count(*) FROM nom_empleados")))
            ' The real import asks first: the test answers Yes in the form's question.
            Using reloj As New Timer With {.Interval = 200}
                AddHandler reloj.Tick, Sub()
                                           For Each pregunta In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot f).ToList()
                                               Dim si = pregunta.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Yes")
                                               If si IsNot Nothing Then si.PerformClick()
                                           Next
                                       End Sub
                reloj.Start()
                Llamar(f, "Copiar", False)
                ' The real import ends with _analisis cleared. Three employees are expected, plus
                ' three checadas for numbers 101 and 102.
                Esperar(f, Function() Campo(Of Object)(f, "_analisis") Is Nothing)
            End Using
            Assert.Equal(3L, CLng(servidor.Consultar("SELECT count(*) FROM nom_empleados")))
            Assert.Equal(3L, CLng(servidor.Consultar("SELECT count(*) FROM chk_checadas WHERE numero_checada IN ('101','102')")))
        End Using
    End Sub
End Class
