Imports System.Windows.Forms

' 002: opening and closing a till through its screens, on a server of its own (no sale touches the shift):
' the factory till supervisor opens CAJA1 in the name of the factory cashier and closes it in supervision.
Public Class ClienteCortesTurnoTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s, "supervisor", "supervisor")
    End Sub

    ' A till opened without a change fund is refused by the screen's message; opened with 0 it holds
    ' the cashier's shift, a deposit of 200 enters it, and closing it counting one 200 bill leaves
    ' the shift CERRADA with that count, and the corte's detail lists the deposit.
    <Fact>
    Public Sub Turno_SeAbreRecibeUnDepositoYSeCierraConSuConteo()
        Dim cajero = CInt(servidor.Consultar("SELECT id FROM sis_usuarios WHERE usuario = 'caja'"))
        Using f As New TELTAREL.CajaAperturaForm()
            f.Show()
            Dim cboCaja = ClienteCortesTests.Campo(Of ComboBox)(f, "cboCaja")
            cboCaja.SelectedItem = cboCaja.Items.Cast(Of KeyValuePair(Of Integer, String))().Single(Function(k) k.Key = 1)
            Dim cboCajero = ClienteCortesTests.Campo(Of ComboBox)(f, "cboCajero")
            cboCajero.SelectedItem = cboCajero.Items.Cast(Of KeyValuePair(Of Integer, String))().Single(Function(k) k.Key = cajero)
            ClienteCortesTests.Campo(Of TextBox)(f, "txtFondoInicial").Text = ""
            Assert.Contains(ClienteCortesTests.Contestando(f, Sub() ClienteCortesTests.Llamar(f, "Aceptar", Nothing, EventArgs.Empty)), Function(a) a.Contains("Captura un fondo inicial valido."))
            ClienteCortesTests.Campo(Of TextBox)(f, "txtFondoInicial").Text = "0"
            Dim avisos = ClienteCortesTests.Contestando(f, Sub() ClienteCortesTests.Llamar(f, "Aceptar", Nothing, EventArgs.Empty))
            Assert.True(f.DialogResult = DialogResult.OK, String.Join(" | ", avisos))
        End Using
        Dim turno = TELTAREL.ClienteApi.ObtenerSesionesAbiertas(1).Single(Function(x) x.CajaId = 1)
        Assert.Equal(cajero, turno.UsuarioAperturaId)
        Using f As New TELTAREL.CajaMovimientoForm(turno, "DEPOSITO")
            f.Show()
            ClienteCortesTests.Campo(Of TextBox)(f, "txtImporte").Text = "200"
            ClienteCortesTests.Campo(Of TextBox)(f, "txtConcepto").Text = "Cambio para la caja"
            ClienteCortesTests.Contestando(f, Sub() ClienteCortesTests.Llamar(f, "Registrar", Nothing, EventArgs.Empty))
        End Using
        Assert.Equal(200D, CDec(servidor.Consultar($"SELECT SUM(importe) FROM ven_caja_movimientos WHERE caja_sesion_id = {turno.Id}")))
        ' The open shifts screen lists it among the branch's open shifts.
        Using f As New TELTAREL.TurnosAbiertosForm()
            Assert.Contains(ClienteCortesTests.Campo(Of List(Of TELTAREL.TurnoAbiertoDTO))(f, "turnos"), Function(x) x.Id = turno.Id)
        End Using
        Using f As New TELTAREL.CajaCierreForm(turno, True)
            f.Show()
            Dim conteo = ClienteCortesTests.Campo(Of TELTAREL.ConteoDenominacionesControl)(f, "conteo")
            Dim rejilla = ClienteCortesTests.Campo(Of DataGridView)(conteo, "grid")
            rejilla.CurrentCell = rejilla.Rows(2).Cells(0)
            ClienteCortesTests.Campo(Of TextBox)(conteo, "txtCantidad").Text = "1"
            conteo.AplicarPendiente()
            Dim avisos = ClienteCortesTests.Contestando(f, Sub() ClienteCortesTests.Llamar(f, "Aceptar", Nothing, EventArgs.Empty))
            Assert.True(f.DialogResult = DialogResult.OK, String.Join(" | ", avisos))
        End Using
        Assert.Equal("CERRADA", CStr(servidor.Consultar($"SELECT estatus FROM ven_caja_sesiones WHERE id = {turno.Id}")))
        Assert.Equal(200D, CDec(servidor.Consultar($"SELECT efectivo_contado FROM ven_caja_sesiones WHERE id = {turno.Id}")))
        ' The corte's detail shows the deposit among the shift's movements.
        Using f As New TELTAREL.CorteDetalleForm(turno.Id)
            Dim movimientos = f.Controls.OfType(Of TabControl)().Single().TabPages.Cast(Of TabPage)().Single(Function(p) p.Text = "Movimientos")
            Assert.NotEmpty(CType(movimientos.Controls.OfType(Of DataGridView)().Single().DataSource, System.Data.DataTable).Rows)
        End Using
    End Sub
End Class
