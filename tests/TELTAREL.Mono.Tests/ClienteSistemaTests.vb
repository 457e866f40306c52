Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms

' 002: the System menu's screens against the built server, logged in as the factory admin.
Public Class ClienteSistemaTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    ' Supervisor key: opening the screen generates one, opening it again shows the same key in force.
    <Fact>
    Public Sub ClaveSupervisor_SeGeneraYSigueVigente()
        Dim primera, segunda As String
        Using f As New TELTAREL.GenerarClaveAutorizacionForm()
            primera = Campo(Of Label)(f, "lblClave").Text
        End Using
        Using f As New TELTAREL.GenerarClaveAutorizacionForm()
            segunda = Campo(Of Label)(f, "lblClave").Text
        End Using
        Assert.False(String.IsNullOrWhiteSpace(primera))
        Assert.Equal(primera, segunda)
    End Sub

    ' Branches: a new branch typed in the screen is saved on the server with its id.
    <Fact>
    Public Sub Sucursales_NuevaSeGuardaEnElServidor()
        Dim nombre = "Sucursal de prueba " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Using f As New TELTAREL.SucursalesForm()
            Llamar(f, "Limpiar")
            Campo(Of TextBox)(f, "txtNombre").Text = nombre
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
        End Using
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT COUNT(*) FROM sis_sucursales WHERE nombre = '" & nombre & "'")))
    End Sub

    ' Branch search: brackets in the filter text are looked for as themselves, not read as a pattern.
    <Fact>
    Public Sub BuscarSucursal_LosCorchetesSeBuscanComoTexto()
        ' The session reads its branches at login: the text goes in the address of the main branch it already sees.
        servidor.Consultar("UPDATE sis_sucursales SET domicilio = 'Bodega [2]' WHERE id = 1")
        Using f As New TELTAREL.BuscarSucursalForm("Bodega [2]")
            Assert.Equal(1, CType(Campo(Of DataGridView)(f, "grid").DataSource, System.Data.DataView).Count)
        End Using
    End Sub

    ' Logs and reports: the screens load their tables from the server on opening.
    <Fact>
    Public Sub BitacorasYFolios_AbrenConSusTablas()
        TELTAREL.ClienteApi.RegistrarBitacora("PRUEBA", "sistema", "1", "bitacora de prueba")
        For Each f As Form In {New TELTAREL.BitacoraGeneralForm(), New TELTAREL.ProcesosEjecutadosForm(),
                               New TELTAREL.AutorizacionesForm(), New TELTAREL.ReporteFoliosForm()}
            Using f
                Assert.IsType(Of System.Data.DataTable)(Campo(Of DataGridView)(f, "grid").DataSource)
            End Using
        Next
    End Sub

    ' This machine's printers: a saved ticket printer that is no longer installed stays chosen, the
    ' test print says to choose an installed one, and saving keeps both choices in the local settings.
    <Fact>
    Public Sub Impresoras_LaGuardadaSeConservaYLaPruebaPideUnaInstalada()
        Dim antes = TELTAREL.ImpresoraPos.CargarImpresoraGuardada()
        Try
            TELTAREL.ImpresoraPos.GuardarImpresora("Impresora que ya no esta")
            Using f As New TELTAREL.ImpresoraConfigForm()
                Assert.Equal("Impresora que ya no esta", Campo(Of ComboBox)(f, "cboTickets").SelectedItem)
                Llamar(f, "Probar", Nothing, EventArgs.Empty)
                Assert.StartsWith("Elige una impresora de tickets instalada", Campo(Of Label)(f, "lblEstado").Text)
                Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            End Using
            Assert.Equal("Impresora que ya no esta", TELTAREL.ImpresoraPos.CargarImpresoraGuardada())
        Finally
            TELTAREL.ImpresoraPos.GuardarImpresora(antes)
        End Try
    End Sub

    ' Cash policy: the bonus tickets changed in the screen are saved on the server.
    <Fact>
    Public Sub PoliticaCaja_ElBonoCambiadoSeGuarda()
        Dim antes = TELTAREL.ClienteApi.ObtenerPoliticaCaja().BonoTicketsDia
        Using f As New TELTAREL.PoliticaCajaForm()
            Campo(Of NumericUpDown)(f, "nudBonoTickets").Value = antes + 1
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("Politica guardada.", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        Assert.Equal(antes + 1, TELTAREL.ClienteApi.ObtenerPoliticaCaja().BonoTicketsDia)
    End Sub

    ' Warehouses: one without a code is refused by the screen's message; with its code it is saved
    ' in the first branch.
    <Fact>
    Public Sub Almacenes_NuevoSinCodigoSeRechazaYConCodigoSeGuarda()
        Dim codigo = "P" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Using f As New TELTAREL.AlmacenesForm()
            Campo(Of TextBox)(f, "txtNombre").Text = "Almacen " & codigo
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("El almacen necesita sucursal, codigo y nombre.", Campo(Of Label)(f, "lblEstado").Text)
            Campo(Of TextBox)(f, "txtCodigo").Text = codigo
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("Almacen guardado.", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        Assert.Equal("Almacen " & codigo, CStr(servidor.Consultar("SELECT nombre FROM cat_almacenes WHERE codigo = '" & codigo & "'")))
    End Sub

    ' Company data: the theme's Save button at the default height (23 px) shows its caption on the screen
    ' (Mono's LineLimit dropped the theme font's line there and left the button blank).
    <Fact>
    Public Sub DatosEmpresa_ElBotonGuardarMuestraSuTexto()
        Using f As New TELTAREL.ConfiguracionEmpresaForm() With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0)}
            f.Show()
            Dim btn = f.Controls.OfType(Of FlowLayoutPanel)().Single().Controls.OfType(Of Button)().Single()
            Assert.Equal(23, btn.Height)
            Dim oscuros = Function()
                              btn.Refresh()
                              Using bmp As New Bitmap(btn.Width, btn.Height), g = Graphics.FromImage(bmp)
                                  g.CopyFromScreen(btn.PointToScreen(Point.Empty), Point.Empty, bmp.Size)
                                  Return Enumerable.Range(0, bmp.Width * bmp.Height).Count(Function(i) bmp.GetPixel(i Mod bmp.Width, i \ bmp.Width).GetBrightness() < 0.4F)
                              End Using
                          End Function
            PanelContraServidor.Esperar(Function() oscuros() > 20, 10)
        End Using
    End Sub
End Class
