Imports System.Reflection
Imports System.Windows.Forms

' 002: the treasury and production catalogue screens against the built server, logged in as the factory admin.
Public Class ClienteTesoreriaTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    Private Shared Function Nombre(prefijo As String) As String
        Return prefijo & " " & Guid.NewGuid().ToString("N").Substring(0, 6)
    End Function

    ' Banks: a bank typed in the screen is saved on the server, and the screen keeps its id so the next save updates it.
    <Fact>
    Public Sub Bancos_NuevoSeGuardaYElSegundoGuardadoLoActualiza()
        Dim banco = Nombre("Banco de prueba")
        Using f As New TELTAREL.BancosForm()
            Llamar(f, "Limpiar")
            Campo(Of TextBox)(f, "txtNombre").Text = banco
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Dim id = CInt(Campo(Of TextBox)(f, "txtId").Text)
            Campo(Of TextBox)(f, "txtRazonSocial").Text = "Razon de prueba"
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal(id, CInt(Campo(Of TextBox)(f, "txtId").Text))
            Assert.Equal("Razon de prueba", CStr(servidor.Consultar("SELECT razon_social FROM cat_bancos WHERE id = " & id)))
            Assert.Equal(1L, CLng(servidor.Consultar("SELECT count(*) FROM cat_bancos WHERE nombre = '" & banco & "'")))
        End Using
    End Sub

    ' Banks, with the screen open: the list that a save reloads leaves the saved bank in the fields, so the next save
    ' updates it and not the bank on the list's first row.
    <Fact>
    Public Sub Bancos_ElSegundoGuardadoNoCaeEnElPrimerBancoDeLaLista()
        Dim banco = Nombre("ZZZ Banco")
        TELTAREL.ClienteApi.GuardarBanco(0, "", Nombre("AAA Banco"), "", True)
        Using f As New TELTAREL.BancosForm()
            f.Show()
            Llamar(f, "Limpiar")
            Campo(Of TextBox)(f, "txtNombre").Text = banco
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Campo(Of TextBox)(f, "txtRazonSocial").Text = "Razon de prueba"
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
        End Using
        Assert.Equal("Razon de prueba", Convert.ToString(servidor.Consultar("SELECT razon_social FROM cat_bancos WHERE nombre = '" & banco & "'")))
    End Sub

    ' A till's bank terminals (TerminalesCajaForm): a terminal of CAJA1 on a bank account, with the integrated acquirer and its
    ' serial, is saved and listed; picked in the grid and deleted (the form asks first), it leaves the list and the table.
    <Fact>
    Public Sub TerminalesCaja_SeGuardaSeListaYSeElimina()
        Dim cuenta = Nombre("Cuenta terminal")
        Dim repo = TELTAREL.ClienteApi.GuardarRepositorio(0, 1, 1, "BANCO", "T" & cuenta.Substring(cuenta.Length - 6), cuenta, Nothing, 1, Nothing, True, Nothing, Nothing, False)
        Dim afiliacion = Guid.NewGuid().ToString("N").Substring(0, 8)
        Using dialogos As New Dialogos(), f As New TELTAREL.TerminalesCajaForm(1, "CAJA1")
            f.Show()
            Campo(Of ComboBox)(f, "cboRepositorio").SelectedValue = repo
            Campo(Of TextBox)(f, "txtAfiliacion").Text = afiliacion
            Dim redes = Campo(Of ComboBox)(f, "cboProveedor")
            Assert.Equal(1, redes.Items.Cast(Of String)().Count(Function(r) r = "MANUAL"))
            redes.SelectedIndex = redes.Items.Count - 1
            Dim red = CStr(redes.SelectedItem)
            Campo(Of TextBox)(f, "txtSerial").Text = "SN-" & afiliacion
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Dim grid = Campo(Of DataGridView)(f, "grid")
            Dim fila = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("afiliacion").Value) = afiliacion)
            Assert.Equal({cuenta, red, "SN-" & afiliacion}, {CStr(fila.Cells("repositorio").Value), CStr(fila.Cells("proveedor").Value), CStr(fila.Cells("serial_pos").Value)})
            grid.CurrentCell = Nothing
            grid.CurrentCell = fila.Cells("afiliacion")
            Llamar(f, "Eliminar", Nothing, EventArgs.Empty)
            Assert.Contains("Eliminar la terminal seleccionada?", dialogos.Ultimo())
            Assert.DoesNotContain(grid.Rows.Cast(Of DataGridViewRow)(), Function(r) CStr(r.Cells("afiliacion").Value) = afiliacion)
        End Using
        Assert.Equal(0L, CLng(servidor.Consultar($"SELECT count(*) FROM cat_terminales_bancarias WHERE afiliacion = '{afiliacion}'")))
    End Sub

    ' Expense families: clearing the screen takes the code the server proposes, and the family is saved with it.
    <Fact>
    Public Sub FamiliasGasto_NuevaTomaElCodigoDelServidorYSeGuarda()
        Dim familia = Nombre("Familia de prueba")
        Using f As New TELTAREL.FamiliasGastoForm()
            Llamar(f, "Limpiar")
            Dim codigo = Campo(Of TextBox)(f, "txtCodigo").Text
            Assert.False(String.IsNullOrWhiteSpace(codigo))
            Campo(Of TextBox)(f, "txtNombre").Text = familia
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal(codigo, CStr(servidor.Consultar("SELECT codigo FROM cat_familias_gasto WHERE nombre = '" & familia & "'")))
        End Using
    End Sub

    ' Work centres: a centre typed in the screen is saved with its cost per hour.
    <Fact>
    Public Sub CentrosTrabajo_NuevoSeGuardaConSuCosto()
        Dim codigo = "CT" & Guid.NewGuid().ToString("N").Substring(0, 6)
        Using f As New TELTAREL.CentrosTrabajoForm()
            Llamar(f, "Limpiar")
            Campo(Of TextBox)(f, "txtCodigo").Text = codigo
            Campo(Of TextBox)(f, "txtNombre").Text = "Horno de prueba"
            Campo(Of TextBox)(f, "txtCostoHora").Text = "25"
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Dim id = CInt(Campo(Of TextBox)(f, "txtId").Text)
            Assert.Equal(25D, CDec(servidor.Consultar("SELECT costo_hora FROM pro_centros_trabajo WHERE id = " & id)))
        End Using
    End Sub
End Class
