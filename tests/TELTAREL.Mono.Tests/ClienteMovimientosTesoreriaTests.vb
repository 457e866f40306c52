Imports System.Reflection
Imports System.Windows.Forms

' 002: treasury jobs typed in the client's screens against the built server, logged in as the factory admin:
' repositories from the cash and banks catalogue, money in, a transfer and an expense that move the balances,
' a scheduled payment; each with one harmless mistake the screen refuses with its own message.
Public Class ClienteMovimientosTesoreriaTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    Private Shared Shadows Sub Llamar(f As Form, metodo As String, ParamArray args As Object())
        f.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic).First(Function(m) m.Name = metodo AndAlso m.GetParameters().Length = args.Length).Invoke(f, args)
    End Sub

    Private Shared Sub Elegir(cbo As ComboBox, texto As String)
        For i = 0 To cbo.Items.Count - 1
            If cbo.GetItemText(cbo.Items(i)).Contains(texto) Then cbo.SelectedIndex = i : Return
        Next
        Throw New InvalidOperationException("'" & texto & "' no esta en la lista")
    End Sub

    Private Function Saldo(id As Integer) As Decimal
        Return CDec(servidor.Consultar("SELECT saldo_actual FROM tes_repositorios_financieros WHERE id = " & id))
    End Function

    ' A repository saved through the cash and banks catalogue, then chosen in its list to untick
    ' "receives with validation", so money sent to it enters at once instead of waiting to be received.
    Private Function NuevoRepositorio(nombre As String, tipo As String, Optional responsable As String = Nothing) As Integer
        Using f As New TELTAREL.RepositoriosFinancierosForm()
            f.Show() : Application.DoEvents()
            Llamar(f, "Limpiar")
            Campo(Of TextBox)(f, "txtCodigo").Text = nombre.Substring(0, 3) & nombre.Substring(nombre.Length - 6)
            Campo(Of TextBox)(f, "txtNombre").Text = nombre
            Campo(Of ComboBox)(f, "cboTipo").Text = tipo
            If responsable IsNot Nothing Then Elegir(Campo(Of ComboBox)(f, "cboResponsable"), responsable)
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Dim id = f.IdGuardado
            Dim grid = Campo(Of DataGridView)(f, "grid")
            Dim renglon = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id").Value) = id)
            grid.CurrentCell = renglon.Cells(grid.Columns.Cast(Of DataGridViewColumn)().First(Function(c) c.Visible).Index)
            Assert.Equal(id.ToString(), Campo(Of TextBox)(f, "txtId").Text)
            Campo(Of CheckBox)(f, "chkRecibeValidacion").Checked = False
            Return id
        End Using
    End Function

    ' An expense concept typed in its catalogue, in a family typed in the families screen; returns its id.
    Private Function NuevoConcepto(nombre As String) As Integer
        Dim familia = "Familia " & nombre
        Using f As New TELTAREL.FamiliasGastoForm()
            Llamar(f, "Limpiar")
            Campo(Of TextBox)(f, "txtNombre").Text = familia
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
        End Using
        Using f As New TELTAREL.ConceptosGastoForm()
            Llamar(f, "Limpiar")
            Campo(Of TextBox)(f, "txtNombre").Text = nombre
            Llamar(f, "FijarFamilia", CInt(servidor.Consultar("SELECT id FROM cat_familias_gasto WHERE nombre = '" & familia & "'")))
            Llamar(f, "Guardar")
            Assert.True(Campo(Of Integer)(f, "idActual") > 0, Campo(Of Label)(f, "lblEstado").Text)
            Return Campo(Of Integer)(f, "idActual")
        End Using
    End Function

    ' Runs the action answering OK to every message box it opens (the screen's own and the ticket printer's); returns their texts.
    Private Shared Function Contestando(accion As Action) As String
        Dim textos As New List(Of String)
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       For Each caja In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso x.GetType().Name.Contains("MessageBox")).ToList()
                                           textos.Add(String.Join(" ", caja.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                                               Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) CStr(c.GetValue(caja)))))
                                           caja.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = "OK")?.PerformClick()
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return String.Join(" ", textos)
    End Function

    Private Shared Sub Depositar(repositorioId As Integer, importe As Decimal)
        Using f As New TELTAREL.DepositoRetiroForm(repositorioId)
            Campo(Of TextBox)(f, "txtImporte").Text = importe.ToString()
            Campo(Of TextBox)(f, "txtConcepto").Text = "Fondo de prueba"
            Llamar(f, "Registrar")
            Assert.True(f.MovimientoId > 0, Campo(Of Label)(f, "lblEstado").Text)
        End Using
    End Sub

    ' A transfer typed in the treasury movements screen takes the money out of one repository and into the other;
    ' the same repository on both sides is refused by the screen.
    <Fact>
    Public Sub Traspaso_MueveLosSaldosYElMismoRepositorioSeRechaza()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim banco = NuevoRepositorio("Banco prueba " & sufijo, "BANCO")
        Dim caja = NuevoRepositorio("Caja prueba " & sufijo, "EFECTIVO")
        Depositar(banco, 1000D)
        Using f As New TELTAREL.TesoreriaMovimientosForm()
            f.Show() : Application.DoEvents()
            Elegir(Campo(Of ComboBox)(f, "cboOrigen"), "Banco prueba " & sufijo)
            Elegir(Campo(Of ComboBox)(f, "cboDestino"), "Banco prueba " & sufijo)
            Campo(Of TextBox)(f, "txtImporte").Text = "300"
            Llamar(f, "Traspasar")
            Assert.Contains("mismo repositorio", Campo(Of Label)(f, "lblEstado").Text)
            Assert.Equal(1000D, Saldo(banco))

            Elegir(Campo(Of ComboBox)(f, "cboDestino"), "Caja prueba " & sufijo)
            Campo(Of TextBox)(f, "txtImporte").Text = "300"
            Llamar(f, "Traspasar")
            Assert.Contains("registrado", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        Assert.Equal(700D, Saldo(banco))
        Assert.Equal(300D, Saldo(caja))
    End Sub

    ' A repository that delivers to another keeps that link when it is saved after the other one was saved.
    <Fact>
    Public Sub Repositorio_GuardadoTrasSuDestinoConservaAQuienEntrega()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim destino = NuevoRepositorio("Destino prueba " & sufijo, "EFECTIVO")
        Dim origen = NuevoRepositorio("Origen prueba " & sufijo, "EFECTIVO")
        servidor.Consultar($"UPDATE tes_repositorios_financieros SET entrega_a_repositorio_id = {destino} WHERE id = {origen}")
        Using f As New TELTAREL.RepositoriosFinancierosForm()
            f.Show() : Application.DoEvents()
            Dim grid = Campo(Of DataGridView)(f, "grid")
            For Each id In {destino, origen}
                grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CInt(r.Cells("id").Value) = id).Cells("nombre")
                Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Next
        End Using
        Assert.Equal(destino, CInt(servidor.Consultar("SELECT entrega_a_repositorio_id FROM tes_repositorios_financieros WHERE id = " & origen)))
    End Sub

    ' An expense paid from the user's own cash, with a concept typed in its catalogue, lowers its balance;
    ' an expense without a concept is refused by the screen.
    <Fact>
    Public Sub Gasto_DelEfectivoPropioBajaElSaldoYSinConceptoSeRechaza()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 6)
        ' The user's own cash: a cash repository with the admin as its responsable.
        NuevoRepositorio("Efectivo prueba " & sufijo, "EFECTIVO", CStr(servidor.Consultar("SELECT nombre FROM sis_usuarios WHERE usuario = 'admin'")))
        NuevoConcepto("Papeleria " & sufijo)
        Using f As New TELTAREL.RepositorioPropioForm(True)
            f.Show() : Application.DoEvents()
            Dim repo = Campo(Of TELTAREL.RepositorioPropioDTO)(f, "repo")
            Assert.True(repo.Existe, Campo(Of Label)(f, "lblResumen").Text)
            Dim antes = Saldo(repo.Id)
            Campo(Of ComboBox)(f, "cboTipo").SelectedIndex = 2
            Campo(Of TextBox)(f, "txtImporte").Text = "500"
            Llamar(f, "Registrar")
            Assert.Contains("registrado", Campo(Of Label)(f, "lblEstado").Text)

            Campo(Of ComboBox)(f, "cboTipo").SelectedIndex = 1
            Campo(Of TextBox)(f, "txtImporte").Text = "120"
            Llamar(f, "Registrar")
            Assert.Contains("concepto del gasto", Campo(Of Label)(f, "lblEstado").Text)
            Assert.Equal(antes + 500D, Saldo(repo.Id))

            Elegir(Campo(Of ComboBox)(f, "cboConceptoGasto"), "Papeleria " & sufijo)
            Campo(Of TextBox)(f, "txtImporte").Text = "120"
            Llamar(f, "Registrar")
            Assert.Contains("registrado", Campo(Of Label)(f, "lblEstado").Text)
            Assert.Equal(antes + 380D, Saldo(repo.Id))
        End Using
    End Sub

    ' A weekly scheduled payment is saved on today's weekday (without an amount the screen refuses it), shows in
    ' the day's payments and is moved to tomorrow there (moving it to the same day is refused).
    <Fact>
    Public Sub PagoProgramado_SeGuardaYSeReprogramaEnElCalendario()
        Dim concepto = "Renta " & Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim diaIso = If(Date.Today.DayOfWeek = DayOfWeek.Sunday, 7, CInt(Date.Today.DayOfWeek))
        Using f As New TELTAREL.PagosProgramadosForm()
            f.Show() : Application.DoEvents()
            Campo(Of TextBox)(f, "txtConcepto").Text = concepto
            Campo(Of ComboBox)(f, "cboDiaSemana").SelectedIndex = diaIso - 1
            Llamar(f, "Guardar")
            Assert.Contains("monto aproximado", Campo(Of Label)(f, "lblEstado").Text)
            Campo(Of TextBox)(f, "txtMonto").Text = "8500"
            Llamar(f, "Guardar")
            Assert.Contains("guardado", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        Dim id = CInt(servidor.Consultar("SELECT id FROM fin_pagos_programados WHERE concepto = '" & concepto & "' AND dia_semana = " & diaIso))
        Using f As New TELTAREL.PagosDelDiaForm()
            f.Show() : Application.DoEvents()
            Dim grid = Campo(Of DataGridView)(f, "gridPagos")
            Dim renglon = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Concepto").Value) = concepto)
            grid.CurrentCell = renglon.Cells("Concepto")
            Campo(Of DateTimePicker)(f, "dtpNueva").Value = Date.Today
            Llamar(f, "Marcar", "REPROGRAMAR")
            Assert.Contains("misma", Campo(Of Label)(f, "lblEstado").Text)
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Concepto").Value) = concepto).Cells("Concepto")
            Campo(Of DateTimePicker)(f, "dtpNueva").Value = Date.Today.AddDays(1)
            Llamar(f, "Marcar", "REPROGRAMAR")
            Assert.Contains("Listo", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        Assert.Equal("REPROGRAMADO", CStr(servidor.Consultar("SELECT estado FROM fin_pagos_programados_dia WHERE programado_id = " & id)))
    End Sub

    ' The terminals screen lists this client's machine as the server noted it on its requests, with no error.
    <Fact>
    Public Sub Terminales_ListaEstaTerminalSinError()
        Using f As New TELTAREL.TerminalesForm()
            f.Show() : Application.DoEvents()
            Dim estado = Campo(Of Label)(f, "lblEstado").Text
            Assert.DoesNotContain("error", estado)
            Assert.True(Campo(Of DataGridView)(f, "grid").Rows.Count > 0, estado)
        End Using
    End Sub

    ' A bank statement line matched to a deposit reconciles its movement; a line without a valid date is refused.
    ' Then a count of the bank against its balance is registered with its difference; a count left empty is refused.
    <Fact>
    Public Sub Conciliacion_YArqueo_DelBanco()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim banco = NuevoRepositorio("Banco conciliar " & sufijo, "BANCO")
        Depositar(banco, 777D)
        Using f As New TELTAREL.ConciliacionBancariaForm()
            f.Show() : Application.DoEvents()
            Elegir(Campo(Of ComboBox)(f, "cboBanco"), "Banco conciliar " & sufijo)
            Dim lineas = Campo(Of DataGridView)(f, "gridLineas")
            lineas.Rows.Add("ayer", "777", "REF-" & sufijo)
            Llamar(f, "Emparejar", True)
            Assert.Contains("fecha (dd/mm/aaaa)", Campo(Of Label)(f, "lblEstado").Text)
            lineas.Rows(0).Cells(0).Value = Date.Today.ToString("dd/MM/yyyy")
            Llamar(f, "Emparejar", True)
            Assert.Contains("Conciliados 1 movimientos", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        Assert.True(CBool(servidor.Consultar("SELECT conciliado FROM tes_movimientos_tesoreria WHERE repositorio_id = " & banco)))
        Using f As New TELTAREL.ArqueoTesoreriaForm()
            f.Show() : Application.DoEvents()
            Elegir(Campo(Of ComboBox)(f, "cboRepositorio"), "Banco conciliar " & sufijo)
            Llamar(f, "Registrar")
            Assert.Contains("dinero contado", Campo(Of Label)(f, "lblResultado").Text)
            Campo(Of TextBox)(f, "txtContado").Text = "770"
            Llamar(f, "Registrar")
            Assert.Contains("faltan $7.00", Campo(Of Label)(f, "lblResultado").Text)
        End Using
    End Sub

    ' A payment goal for a supplier's open invoice with two payment days is saved with the sum of the days as
    ' its target; one with no invoice chosen is refused by the screen.
    <Fact>
    Public Sub MetaPago_SeGuardaConSuFacturaYSusDias()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim proveedor = TELTAREL.ClienteApi.GuardarProveedor(New TELTAREL.ProveedorGuardarDTO With {
            .EmpresaId = TELTAREL.Sesion.EmpresaActivaId, .Codigo = "P" & sufijo, .Nombre = "Proveedor " & sufijo, .Activo = True}).Id
        TELTAREL.ClienteApi.RegistrarCargo(TELTAREL.FamiliaCobranza.Proveedor, proveedor, TELTAREL.Sesion.SucursalPrincipalID,
                                           TELTAREL.Sesion.UsuarioActualID, 1000D, "Factura " & sufijo, Date.Today, Date.Today.AddDays(30))
        Using f As New TELTAREL.MetasPagoForm()
            f.Show() : Application.DoEvents()
            Elegir(Campo(Of ComboBox)(f, "cboProveedor"), "Proveedor " & sufijo)
            Dim dias = Campo(Of DataGridView)(f, "gridDias")
            dias.Rows.Add(Date.Today.AddDays(7).ToString("dd/MM/yyyy"), "400")
            dias.Rows.Add(Date.Today.AddDays(14).ToString("dd/MM/yyyy"), "600")
            Llamar(f, "Guardar")
            Assert.Contains("al menos una factura", Campo(Of Label)(f, "lblEstado").Text)
            Campo(Of CheckedListBox)(f, "lstFacturas").SetItemChecked(0, True)
            Llamar(f, "Guardar")
            Assert.Contains("guardada", Campo(Of Label)(f, "lblEstado").Text)
        End Using
        Assert.Equal(1000D, CDec(servidor.Consultar("SELECT monto_aproximado FROM fin_pagos_programados WHERE origen = 'PROVEEDOR' AND proveedor_id = " & proveedor)))
    End Sub

    ' An expense typed in the expense screen, its concept chosen in the tiles, comes out of the bank it names;
    ' without an amount the screen refuses it with its message.
    <Fact>
    Public Sub GastoForm_SaleDelBancoYSinImporteSeRechaza()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 6)
        Dim banco = NuevoRepositorio("Banco gastos " & sufijo, "BANCO")
        Depositar(banco, 400D)
        Dim conceptoId = NuevoConcepto("Limpieza " & sufijo)
        Using f As New TELTAREL.GastoForm(banco)
            f.Show() : Application.DoEvents()
            Dim selector = f.GetType().GetField("selector", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)
            selector.GetType().GetMethod("ElegirConceptoPorId", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(selector, {conceptoId})
            Assert.Contains("importe valido", Contestando(Sub() Llamar(f, "Registrar", Nothing, EventArgs.Empty)))
            Campo(Of TextBox)(f, "txtImporte").Text = "150"
            Assert.Contains("Gasto registrado", Contestando(Sub() Llamar(f, "Registrar", Nothing, EventArgs.Empty)))
        End Using
        Assert.Equal(250D, Saldo(banco))
    End Sub
End Class
