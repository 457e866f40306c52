Imports System.Net
Imports System.Reflection
Imports System.Text.Json.Nodes
Imports System.Windows.Forms
Imports Npgsql

''' <summary>El servidor construido (003) en una copia de su carpeta, con su propia base y un puerto libre de 127.0.0.1.</summary>
Public Class ServidorDelCliente
    Implements IDisposable

    Private Const Base As String = "teltarel_pruebas_cliente_fiscal"
    Public ReadOnly Url As String
    Private ReadOnly carpeta As String, cadena As String
    Private ReadOnly proceso As Process

    Public Sub New()
        Dim origen = Path.GetDirectoryName(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "servidor.txt")).Trim())
        carpeta = Path.Combine(Path.GetTempPath(), "teltarel-cliente-" & Guid.NewGuid().ToString("N"))
        For Each f In Directory.GetFiles(origen, "*", SearchOption.AllDirectories)
            Dim destino = Path.Combine(carpeta, f.Substring(origen.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(destino))
            File.Copy(f, destino)
        Next
        Url = "http://127.0.0.1:" & PuertoLibre()
        Dim ruta = Path.Combine(carpeta, "appsettings.Production.json")
        Dim cfg = JsonNode.Parse(File.ReadAllText(ruta))
        cfg("Conexion")("BaseDatos") = Base
        cfg("Kestrel")("Endpoints")("Http")("Url") = Url
        File.WriteAllText(ruta, cfg.ToJsonString())
        Dim c = cfg("Conexion")
        cadena = $"Host={c("Host")};Port={c("Puerto")};Username={c("Usuario")};Password={c("Password")};Database=postgres"
        BorrarBase()
        Dim psi As New ProcessStartInfo("sh", "-c ""exec dotnet TELTAREL.Server.dll > servidor.log 2>&1""") With {.WorkingDirectory = carpeta, .UseShellExecute = False}
        psi.EnvironmentVariables("TELTAREL_DATOS") = Path.Combine(carpeta, "datos-servidor")
        psi.EnvironmentVariables("TELTAREL_PUERTO_HTTPS") = PuertoLibre().ToString()
        proceso = Process.Start(psi)
        Dim limite = Date.Now.AddMinutes(3)
        Using cliente As New WebClient()
            Do
                Threading.Thread.Sleep(1000)
                If proceso.HasExited Then Throw New InvalidOperationException("El servidor termino al arrancar: " & File.ReadAllText(Path.Combine(carpeta, "servidor.log")))
                Try
                    cliente.DownloadString(Url & "/api/sistema/salud")
                    Exit Do
                Catch
                End Try
            Loop While Date.Now < limite
        End Using
        ' La terminal guarda su servidor en su propia carpeta de datos.
        Environment.SetEnvironmentVariable("TELTAREL_DATOS", Path.Combine(carpeta, "datos-cliente"))
        TELTAREL.ClienteApi.AplicarUrlServidor(Url)
        Assert.NotNull(TELTAREL.ClienteApi.Login("admin", "TeltaRel2026", ""))
    End Sub

    Private Shared Function PuertoLibre() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Private Sub BorrarBase()
        Using cn As New NpgsqlConnection(cadena)
            cn.Open()
            Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & Base & " WITH (FORCE)", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not proceso.HasExited Then proceso.Kill()
        proceso.WaitForExit()
        BorrarBase()
        Directory.Delete(carpeta, True)
    End Sub
End Class

' 002: the fiscal screens against the built server, logged in as the factory admin.
Public Class ClienteFiscalTests
    Implements IClassFixture(Of ServidorDelCliente)

    Public Sub New(s As ServidorDelCliente)
    End Sub

    Private Shared Function Campo(Of T)(forma As Form, nombre As String) As T
        Return DirectCast(forma.GetType().GetField(nombre, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(forma), T)
    End Function

    Private Shared Function Boton(padre As Control, texto As String) As Button
        For Each c As Control In padre.Controls
            If TypeOf c Is Button AndAlso c.Text = texto AndAlso c.Visible Then Return DirectCast(c, Button)
            Dim dentro = Boton(c, texto)
            If dentro IsNot Nothing Then Return dentro
        Next
        Return Nothing
    End Function

    ' A new withholding rule (the list's Nuevo) saved on the screen lands in its grid and the screen's test box applies it;
    ' a Persona moral counterpart (12-character RFC) falls outside a rule for Personas fisicas.
    <Fact>
    Public Sub ReglasRetencion_LaReglaGuardadaSeAplicaEnLaPrueba()
        Using forma As New TELTAREL.ReglasRetencionForm()
            forma.Show()
            Application.DoEvents()
            Dim grid = Campo(Of DataGridView)(forma, "grid")
            Dim reglas = grid.Rows.Count
            Boton(forma, "Nuevo").PerformClick()
            Campo(Of TextBox)(forma, "txtCodigo").Text = "RET-FLETE-PF"
            Campo(Of TextBox)(forma, "txtNombre").Text = "IVA retenido a fleteros personas fisicas"
            Campo(Of ComboBox)(forma, "cboOperacion").SelectedValue = "COMPRA"
            Campo(Of ComboBox)(forma, "cboContraparte").SelectedValue = "FISICA"
            Campo(Of ComboBox)(forma, "cboImpuesto").SelectedValue = "IVA"
            Campo(Of TextBox)(forma, "txtClaves").Text = "*"
            Campo(Of TextBox)(forma, "txtTasa").Text = "4"
            Campo(Of ComboBox)(forma, "cboBase").SelectedValue = "IMPORTE"
            Campo(Of CheckBox)(forma, "chkActivo").Checked = True
            Boton(forma, "Guardar").PerformClick()
            Assert.Equal(reglas + 1, grid.Rows.Count)
            Assert.Contains(grid.Rows.Cast(Of DataGridViewRow)(), Function(f) "RET-FLETE-PF".Equals(f.Cells("codigo").Value))

            Campo(Of ComboBox)(forma, "cboOperacion").SelectedValue = "COMPRA"
            Campo(Of TextBox)(forma, "txtPruebaRetenedor").Text = "TEL010101AB1"
            Campo(Of TextBox)(forma, "txtPruebaClave").Text = "78101800"
            Campo(Of TextBox)(forma, "txtPruebaContraparte").Text = "GOMJ800101AB1"
            Campo(Of TextBox)(forma, "txtPruebaImporte").Text = "1000"
            Campo(Of TextBox)(forma, "txtPruebaIva").Text = "160"
            Dim prueba = Campo(Of Label)(forma, "lblPrueba")
            Boton(forma, "Probar").PerformClick()
            Assert.Contains("RET-FLETE-PF IVA 4% = ", prueba.Text)

            Campo(Of TextBox)(forma, "txtPruebaContraparte").Text = "ABC800101AB1"
            Boton(forma, "Probar").PerformClick()
            Assert.DoesNotContain("RET-FLETE-PF", prueba.Text)
        End Using
    End Sub

    ' Purchases: a supplier typed on the catalogue screen is saved with the suggested code and
    ' becomes one of the suppliers the purchase and payables screens offer.
    <Fact>
    Public Sub Proveedores_ElProveedorCapturadoQuedaGuardadoConSuCodigo()
        Using forma As New TELTAREL.ProveedoresForm()
            forma.Show()
            Application.DoEvents()
            Dim antes = TELTAREL.ClienteApi.ObtenerProveedoresParaCombo().Rows.Count
            Boton(forma, "Nuevo").PerformClick()
            Dim codigo = Campo(Of TextBox)(forma, "txtCodigo")
            Assert.False(String.IsNullOrWhiteSpace(codigo.Text))
            Campo(Of TextBox)(forma, "txtNombre").Text = "FLETES DEL NORTE"
            Campo(Of TextBox)(forma, "txtRfc").Text = "FNO010101AB1"
            Boton(forma, "Guardar").PerformClick()
            Dim id = CInt(Campo(Of TextBox)(forma, "txtId").Text)
            Assert.True(id > 0)
            Dim combo = TELTAREL.ClienteApi.ObtenerProveedoresParaCombo()
            Assert.Equal(antes + 1, combo.Rows.Count)
            Assert.Contains(combo.Rows.Cast(Of System.Data.DataRow)(), Function(f As System.Data.DataRow) CInt(f("id")) = id AndAlso f("nombre").ToString().Contains("FLETES DEL NORTE"))
        End Using
    End Sub
End Class
