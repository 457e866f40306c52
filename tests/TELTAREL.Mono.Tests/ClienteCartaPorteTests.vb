' Works the carta porte list against the server, answering each modal capture dialog as it opens.
' AlAbrir starts a timer that waits for the next visible window missing from a list of known
' windows, runs the given action on it once, and then removes itself. Each AlAbrir must therefore
' be armed just before the call that opens its dialog. The test first seeds company 1's fiscal
' data and the vehicle, driver, location, receptor and merchandise catalogues through ClienteApi.
' It then captures a trailer and a destination, arms a carta porte, and checks the saved rows in
' the database.
Imports System.Windows.Forms

' 002: the carta porte list against the built server: a trailer without plate is refused by
' its dialog and saved with it; a new carta porte armed from the catalogues opens its ficha ready to stamp.
Public Class ClienteCartaPorteTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        ' The test's captures use branch 1.
        TELTAREL.Sesion.SucursalPrincipalID = 1
    End Sub

    ''' <summary>Cuando se abra la siguiente ventana que no sea de las conocidas, le aplica la accion.</summary>
    Private Shared Sub AlAbrir(conocidas As List(Of Form), accion As Action(Of Form))
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               ' Takes the first visible window not yet known, in the order
                               ' Application.OpenForms lists them.
                               Dim d = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) Not conocidas.Contains(x) AndAlso x.Visible)
                               If d Is Nothing Then Return
                               ' Stops and disposes itself before acting, so each AlAbrir handles
                               ' exactly one window, even if the action opens further dialogs.
                               t.Stop()
                               t.Dispose()
                               accion(d)
                           End Sub
        t.Start()
    End Sub

    <Fact>
    Public Sub UnRemolqueSinPlacaNoSeGuarda_YUnaCartaArmadaAbreSuFichaListaParaTimbrar()
        servidor.Consultar("UPDATE tes_empresas SET nombre_fiscal='ESCUELA KEMPER URGATE', rfc='EKU9003173C9', regimen_fiscal='601', codigo_postal='21000' WHERE id=1")
        TELTAREL.ClienteApi.GuardarVehiculo(0, "CP1234", "U1", "Kenworth", "T680", 2022, 1, "QUALITAS", "POL123", Date.Today.AddMonths(-1), Date.Today.AddYears(1),
                                            Date.Today.AddYears(1), 1000D, True, "C2", "TPAF01", "PERM123", 15D, True, "", "", "", False)
        TELTAREL.ClienteApi.GuardarChofer(0, "CH1", "JUAN PEREZ", "", "LIC123", Date.Today.AddYears(2), True, "PEPJ800101AB1", "01")
        TELTAREL.ClienteApi.CartaPorteGuardarUbicacion(New TELTAREL.UbicacionCartaPorteDTO With {.Rfc = "EKU9003173C9", .Nombre = "ESCUELA KEMPER URGATE", .CodigoPostal = "21000"})
        TELTAREL.ClienteApi.CartaPorteGuardarReceptor(New TELTAREL.ReceptorCartaPorteDTO With {.Rfc = "URE180429TM6", .Nombre = "UNIVERSIDAD ROBOTICA ESPANOLA", .Regimen = "601", .CodigoPostal = "65000"})
        TELTAREL.ClienteApi.CartaPorteGuardarMercancia(New TELTAREL.MercanciaCatalogoCartaPorteDTO With {.Descripcion = "CAJAS DE CARTON", .ClaveSat = "50202306"})

        Dim avisos As New List(Of String)
        Using lista As New TELTAREL.CartaPorteForm("")
            lista.Show()
            Application.DoEvents()
            ' Every window already open (other tests of this process leave theirs) counts as known.
            Dim conocidas As New List(Of Form)(Application.OpenForms.Cast(Of Form)())
            Dim caja = Function(d As Form, n As String) Todos(d).OfType(Of TextBox)().First(Function(x) x.Name = n)
            Dim guardar = Sub(d As Form) Todos(d).OfType(Of Button)().First(Function(b) b.Name = "bGuardar").PerformClick()
            ' The first save has no plate, so the dialog's message is recorded. The plate and
            ' subtype are then filled and saved again.
            AlAbrir(conocidas, Sub(d)
                                   guardar(d)
                                   avisos.Add(Todos(d).OfType(Of Label)().First(Function(l) l.Name = "lblAviso").Text)
                                   caja(d, "tPlaca").Text = "ZZ381G"
                                   caja(d, "tSubtipo").Text = "CTR004"
                                   guardar(d)
                               End Sub)
            ' The capture call blocks on its dialog and returns True once the handler above has
            ' saved the trailer.
            Assert.True(TELTAREL.CartaPorteForm.CapturarRemolque(lista, "", "", 0))
            ' El destino: el RFC del receptor en otro codigo postal; el nombre sale del receptor.
            AlAbrir(conocidas, Sub(d)
                                   caja(d, "tRfc").Text = "URE180429TM6"
                                   caja(d, "tCp").Text = "22000"
                                   guardar(d)
                               End Sub)
            Assert.True(TELTAREL.CartaPorteForm.CapturarUbicacion(lista, 0))
            ' Single requires the capture above to have left exactly one location with that RFC.
            Dim destino = TELTAREL.ClienteApi.CartaPorteCatalogo("ubicaciones").Select("rfc = 'URE180429TM6'").Single()
            AlAbrir(conocidas, Sub(d)
                                   ' Marks the arming dialog as known, so the nested AlAbrir waits
                                   ' for the ficha window and does not catch this dialog again.
                                   conocidas.Add(d)
                                   Todos(d).OfType(Of ComboBox)().First(Function(x) x.Name = "cDestino").SelectedValue = CStr(destino("id"))
                                   Todos(d).OfType(Of NumericUpDown)().First(Function(x) x.Name = "nPeso").Value = 800D
                                   ' Armed before the save, because saving the dialog opens the
                                   ' ficha. The ficha's caption is recorded, then the ficha is
                                   ' closed so Armar can return.
                                   AlAbrir(conocidas, Sub(ficha)
                                                          avisos.Add(ficha.Text)
                                                          ficha.Close()
                                                      End Sub)
                                   guardar(d)
                               End Sub)
            lista.Armar()
        End Using
        Assert.Equal("Falta la placa del remolque.", avisos(0))
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT COUNT(*) FROM log_remolques WHERE placa = 'ZZ381G' AND subtipo_clave = 'CTR004'")))
        Assert.StartsWith("Carta porte", avisos(1))
        ' The new carta porte stays a draft, with the receptor, the vehicle's plate and the 800 kg
        ' typed in the arming dialog.
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT COUNT(*) FROM log_cartas_porte WHERE estatus = 'BORRADOR' AND receptor_rfc = 'URE180429TM6' AND placa = 'CP1234' AND peso_kg = 800")))
    End Sub
End Class
