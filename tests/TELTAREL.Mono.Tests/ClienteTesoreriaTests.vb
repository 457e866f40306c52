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
