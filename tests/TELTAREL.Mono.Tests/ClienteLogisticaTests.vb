Imports System.Reflection
Imports System.Windows.Forms

' 002: the Logistics and Payroll menus' screens against the built server, logged in as the factory admin.
Public Class ClienteLogisticaTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    ' Fleet: a unit without a branch, shown after one with a branch, is saved still without one.
    <Fact>
    Public Sub Flota_UnidadSinSucursalNoTomaLaDeLaAnterior()
        Dim placa = "S" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Dim conSucursal = CInt(servidor.Consultar($"INSERT INTO log_vehiculos (placa, sucursal_id) VALUES ('{placa}1', 1) RETURNING id"))
        Dim sinSucursal = CInt(servidor.Consultar($"INSERT INTO log_vehiculos (placa) VALUES ('{placa}2') RETURNING id"))
        Using f As New TELTAREL.VehiculosForm()
            f.Show()
            Dim grid = Campo(Of DataGridView)(f, "grid")
            For Each id In {conSucursal, sinSucursal}
                grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CInt(r.Cells("id").Value) = id).Cells("placa")
            Next
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
        End Using
        Assert.True(IsDBNull(servidor.Consultar($"SELECT sucursal_id FROM log_vehiculos WHERE id = {sinSucursal}")))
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

    ' Drivers: with "Activos" chosen, the list reloaded while the ficha is shown still leaves inactive drivers out.
    <Fact>
    Public Sub Choferes_RecargaConLaFichaAbiertaConservaSoloActivos()
        servidor.Consultar("INSERT INTO log_choferes (codigo, nombre, activo) VALUES ('I1', 'Inactivo', false)")
        Using f As New TELTAREL.ChoferesForm()
            f.Show()
            Application.DoEvents()
            Dim panel = Campo(Of TELTAREL.CatalogoPanel)(f, "catPanel")
            Campo(Of ComboBox)(panel, "cboActivo").SelectedIndex = 1
            panel.MostrarFicha()
            Llamar(f, "Cargar")
            panel.MostrarLista()
            ' Gone again before the check: the check-in case above saves into the first driver listed.
            servidor.Consultar("DELETE FROM log_choferes WHERE nombre = 'Inactivo'")
            Assert.DoesNotContain("No", Campo(Of DataGridView)(f, "grid").Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("activo").Value)))
        End Using
    End Sub
End Class
