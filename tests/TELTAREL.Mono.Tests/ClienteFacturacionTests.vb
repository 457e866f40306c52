Imports System.Reflection
Imports System.Windows.Forms

' 002: the invoicing against the server started with the PAC stand-in: a till ticket invoiced and stamped
' from FacturarTicketForm, as a user answers its summary and its stamped notice.
Public Class ClienteFacturacionTests
    Inherits ClienteContraServidor(Of ServidorConPac)

    Public Sub New(s As ServidorConPac)
        MyBase.New(s, enCaja:=True)
    End Sub

    ''' <summary>Runs the action answering what it opens: the summary is stamped (or left, with its notice, when it
    ''' blocks), a message box is accepted and any other notice closed; returns their texts.</summary>
    Private Shared Function Contestando(accion As Action) As List(Of String)
        Dim textos As New List(Of String)
        Using reloj As New Timer With {.Interval = 200}
            AddHandler reloj.Tick, Sub()
                                       For Each v In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Visible AndAlso (x.Modal OrElse x.GetType().Name = "MessageBoxForm")).ToList()
                                           If v.GetType().Name = "MessageBoxForm" Then
                                               textos.Add(CStr(v.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(v)))
                                               v.Controls.OfType(Of Button)().First(Function(b) {"Yes", "OK"}.Contains(b.Text.Replace("&", ""))).PerformClick()
                                           ElseIf TypeOf v Is TELTAREL.ResumenTimbradoForm AndAlso ClienteCortesTests.Campo(Of Button)(v, "btnTimbrar").Enabled Then
                                               ClienteCortesTests.Campo(Of Button)(v, "btnTimbrar").PerformClick()
                                           Else
                                               textos.Add(v.Text & ": " & String.Join(" ", v.Controls.OfType(Of Label)().Select(Function(l) l.Text)))
                                               v.Close()
                                           End If
                                       Next
                                   End Sub
            reloj.Start()
            accion()
        End Using
        Return textos
    End Function

    ' A customer's ticket paid in cash at the till, looked up by its folio in FacturarTicketForm and invoiced: the
    ' CFDI stamped by the PAC leaves its UUID on the ticket; a search without a folio is refused by the screen.
    <Fact>
    Public Sub FacturarTicket_ElTicketSeTimbraYGuardaSuUuid()
        ServidorConPac.EmpresaConCsd("EKU9003173C9")
        Dim cliente = CInt(servidor.Consultar("INSERT INTO cat_clientes (empresa_id, codigo, nombre, rfc, regimen_fiscal, cp_fiscal, uso_cfdi_default, activo, lista_precio_id) VALUES (1, 'CF-T1', 'UNIVERSIDAD ROBOTICA ESPANOLA', 'URE180429TM6', '601', '65000', 'G03', true, 1) RETURNING id"))
        Dim articulo = CInt(servidor.Consultar("INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo, clave_prod_serv_sat, clave_unidad_sat, objeto_impuesto) VALUES ('AF-T1', 'Cuaderno', 1, 'PRODUCTO', 2, 1, true, 1, 1, 1, '14111500', 'H87', '02') RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia) VALUES ({articulo}, 1, 100)")
        ' The sale, as the till supervisor rings it up on a shift of CAJA1.
        Dim ticket = VentaDelSupervisor(articulo, cliente, 2, 58D)
        Using f As New TELTAREL.FacturarTicketForm()
            Assert.Equal({"Captura un folio válido."}, Contestando(Sub()
                                                                     f.Show()
                                                                     Application.DoEvents()
                                                                     ClienteCortesTests.Llamar(f, "BuscarPorFolio")
                                                                 End Sub))
            ClienteCortesTests.Campo(Of TextBox)(f, "txtFolio").Text = CStr(servidor.Consultar($"SELECT folio FROM ven_documentos WHERE id = {ticket}"))
            ClienteCortesTests.Llamar(f, "BuscarPorFolio")
            Dim grid = ClienteCortesTests.Campo(Of DataGridView)(f, "gridTickets")
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CLng(r.Cells("id").Value) = ticket).Cells.Cast(Of DataGridViewCell)().First(Function(c) c.Visible)
            Dim avisos = Contestando(Sub() ClienteCortesTests.Llamar(f, "AccionPrincipal"))
            Dim uuid = Convert.ToString(servidor.Consultar($"SELECT cfdi_uuid FROM ven_documentos WHERE id = {ticket}"))
            Assert.True(uuid <> "" AndAlso avisos.Any(Function(a) a.StartsWith("Factura timbrada: ") AndAlso a.Contains("UUID: " & uuid)), String.Join(" | ", avisos))
            Assert.Matches("^[0-9A-Fa-f]{8}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{12}$", uuid)
        End Using
    End Sub
End Class
