' Stamps a carta porte from its ficha against a server that stamps documents. The catalogue
' entries and the carta porte are created through ClienteApi, so only the ficha's own steps are
' driven on screen. A timer waits for the ficha opened by CartaPorteFichaForm.Abrir, then records
' its missing-data label, types the destination km, saves, records the label again and stamps. The
' uuid stored on the server must then match the ficha's final message.
Imports System.Windows.Forms

' 002: a shipment stamped: a carta porte armed from the catalogues is stamped from its ficha
' (CartaPorteFichaForm) through the PAC stand-in, company 1 being the issuer with its CSD; until the km to a
' first-time destination are typed the ficha lists them as missing.
Public Class ClienteCartaPorteTimbradaTests
    Inherits ClienteContraServidor(Of ServidorConPac)

    Public Sub New(s As ServidorConPac)
        ' enCaja:=True is passed to the base constructor unchanged.
        MyBase.New(s, enCaja:=True)
    End Sub

    Private Shared Function Boton(f As Form, inicio As String) As Button
        ' Matches by the start of the caption, taking the first such button in the ficha's "barra"
        ' panel.
        Return PanelContraServidor.Campo(Of FlowLayoutPanel)(f, "barra").Controls.OfType(Of Button)().First(Function(b) b.Text.StartsWith(inicio))
    End Function

    <Fact>
    Public Sub CartaPorte_SinKmAlDestinoFaltan_ConEllosSeTimbraConSuUuid()
        Const Rfc = "EKU9003173C9"
        ' The RFC given here is also the origin location's RFC below.
        ServidorConPac.EmpresaConCsd(Rfc)
        Dim vehiculo = TELTAREL.ClienteApi.GuardarVehiculo(0, "CP1234", "U1", "Kenworth", "T680", 2022, 1, "QUALITAS", "POL123", Date.Today.AddMonths(-1), Date.Today.AddYears(1),
                                                           Date.Today.AddYears(1), 1000D, True, "C2", "TPAF01", "PERM123", 15D, True, "", "", "", False)
        Dim chofer = TELTAREL.ClienteApi.GuardarChofer(0, "CH1", "JUAN PEREZ", "", "LIC123", Date.Today.AddYears(2), True, "PEPJ800101AB1", "01")
        Dim origen = TELTAREL.ClienteApi.CartaPorteGuardarUbicacion(New TELTAREL.UbicacionCartaPorteDTO With {.Rfc = Rfc, .Nombre = "ESCUELA KEMPER URGATE", .CodigoPostal = "21000"})
        Dim destino = TELTAREL.ClienteApi.CartaPorteGuardarUbicacion(New TELTAREL.UbicacionCartaPorteDTO With {.Rfc = "URE180429TM6", .Nombre = "UNIVERSIDAD ROBOTICA ESPANOLA", .CodigoPostal = "22000"})
        TELTAREL.ClienteApi.CartaPorteGuardarReceptor(New TELTAREL.ReceptorCartaPorteDTO With {.Rfc = "URE180429TM6", .Nombre = "UNIVERSIDAD ROBOTICA ESPANOLA", .Regimen = "601", .CodigoPostal = "65000"})
        Dim mercancia = TELTAREL.ClienteApi.CartaPorteGuardarMercancia(New TELTAREL.MercanciaCatalogoCartaPorteDTO With {.Descripcion = "CAJAS DE CARTON", .ClaveSat = "50202306"})
        ' The ids returned by each catalogue save feed the new carta porte; only its Id is kept
        ' for the ficha and the database checks.
        Dim id = TELTAREL.ClienteApi.CartaPorteNueva(New TELTAREL.CartaPorteNuevaRequestDTO With {.VehiculoId = vehiculo, .ChoferId = chofer,
            .ReceptorRfc = "URE180429TM6", .OrigenId = origen, .DestinoId = destino, .MercanciaId = mercancia, .PesoKg = 800D}).Id

        Dim estados As New List(Of String)
        Using dialogos As New Dialogos(), reloj As New Timer With {.Interval = 300}
            AddHandler reloj.Tick, Sub()
                                       Dim ficha = Application.OpenForms.OfType(Of TELTAREL.CartaPorteFichaForm)().FirstOrDefault(Function(x) x.Visible)
                                       If ficha Is Nothing Then Return
                                       ' Stopped first, so the ficha's steps run only once while
                                       ' Abrir stays blocked on the window.
                                       reloj.Stop()
                                       Try
                                           ' First time to that destination: the ficha asks for its km, and stamping waits.
                                           estados.Add(PanelContraServidor.Campo(Of Label)(ficha, "lblFaltantes").Text)
                                           Dim grid = PanelContraServidor.Campo(Of DataGridView)(ficha, "gUbic")
                                           ' Single: the carta porte has exactly one row that is
                                           ' not the origin, the destination, which gets 120 km.
                                           grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Tipo").Value) <> "Origen").Cells("Km").Value = 120D
                                           Boton(ficha, "Guardar").PerformClick()
                                           ' After saving the km, the label is expected to be
                                           ' empty.
                                           estados.Add(PanelContraServidor.Campo(Of Label)(ficha, "lblFaltantes").Text)
                                           Boton(ficha, "Timbrar").PerformClick()
                                           ' The last message Dialogos holds after Timbrar, later
                                           ' checked against the stored uuid.
                                           estados.Add(dialogos.Ultimo())
                                       Finally
                                           ' Closing the ficha even after a failure lets Abrir
                                           ' return, so the test ends instead of hanging.
                                           ficha.Close()
                                       End Try
                                   End Sub
            reloj.Start()
            TELTAREL.CartaPorteFichaForm.Abrir(Nothing, id)
        End Using
        Assert.Contains("faltan los km desde el origen", estados(0))
        Assert.Equal("", estados(1))
        Dim uuid = CStr(servidor.Consultar($"SELECT uuid FROM log_cartas_porte WHERE id = {id}"))
        ' The uuid must be in canonical form: uppercase hex in 8-4-4-4-12 groups.
        Assert.Matches("^[0-9A-F]{8}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{12}$", uuid)
        Assert.StartsWith("Timbrada: " & uuid, estados(2))
    End Sub
End Class
