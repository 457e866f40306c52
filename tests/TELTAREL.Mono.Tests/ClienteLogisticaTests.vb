Imports System.Reflection
Imports System.Windows.Forms

' 002: the Logistics and Payroll menus' screens against the built server, logged in as the factory admin.
Public Class ClienteLogisticaTests
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel

    Public Sub New(s As ServidorDelPanel)
        servidor = s
        TELTAREL.ClienteApi.AplicarUrlServidor("http://127.0.0.1:" & s.Puerto)
        TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login("admin", "TeltaRel2026", "")
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    Private Shared Function Campo(Of T)(f As Form, nombre As String) As T
        Return CType(f.GetType().GetField(nombre, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), T)
    End Function

    Private Shared Sub Llamar(f As Form, metodo As String, ParamArray args As Object())
        f.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, args)
    End Sub

    ' Fleet: a unit and a driver typed in their catalogues are saved; a check-in of that unit with
    ' that driver opens on the server with its checklist lines.
    <Fact>
    Public Sub Flota_UnidadYChoferNuevosYSuCheckin()
        Dim placa = "P" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Dim vehiculoId, choferId As Integer
        Using f As New TELTAREL.VehiculosForm()
            Campo(Of TextBox)(f, "txtPlaca").Text = placa
            Campo(Of TextBox)(f, "txtMarca").Text = "Marca de prueba"
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            vehiculoId = f.IdGuardado
        End Using
        Using f As New TELTAREL.ChoferesForm()
            Campo(Of TextBox)(f, "txtCodigo").Text = placa
            Campo(Of TextBox)(f, "txtNombre").Text = "Chofer " & placa
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            choferId = f.IdGuardado
        End Using
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT COUNT(*) FROM log_vehiculos WHERE placa = '" & placa & "' AND id = " & vehiculoId)))
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT COUNT(*) FROM log_choferes WHERE nombre = 'Chofer " & placa & "' AND id = " & choferId)))

        Using f As New TELTAREL.CheckInVehiculoForm()
            f.Show()
            Application.DoEvents()
            Campo(Of ComboBox)(f, "cboVehiculo").SelectedValue = vehiculoId
            Campo(Of ComboBox)(f, "cboChofer").SelectedValue = choferId
            Campo(Of TextBox)(f, "txtKilometraje").Text = "1500"
            Llamar(f, "IniciarCheckinClick", Nothing, EventArgs.Empty)
        End Using
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT COUNT(*) FROM log_checkins_vehiculo WHERE vehiculo_id = " & vehiculoId & " AND chofer_id = " & choferId)))
    End Sub
End Class
