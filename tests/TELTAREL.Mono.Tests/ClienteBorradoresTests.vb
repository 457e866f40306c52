' Fills a VN0102 DocumentoVentaForm with one article row for a fresh customer, closes it, then
' checks the stored draft and its row in RetomarBorradorForm.
Imports System.Reflection
Imports System.Windows.Forms

' 002: a sales document capture keeps itself as a draft on the server while its grid has rows (BorradorDocumento, which
' DocumentoVentaForm joins), and the list of unfinished captures (RetomarBorradorForm) shows it with who left it.
Public Class ClienteBorradoresTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        ' Each test's screens see branch 1 as the session's main branch.
        TELTAREL.Sesion.SucursalPrincipalID = 1
    End Sub

    <Fact>
    Public Sub PedidoSinTerminar_QuedaComoBorradorYSeListaParaRetomar()
        ' A fresh suffix keeps the article code, customer and draft title unique on the shared
        ' server.
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        Dim id = ArticuloConPrecio("B" & sufijo, 50D)
        Dim clienteId = CInt(servidor.Consultar($"INSERT INTO cat_clientes (empresa_id, codigo, nombre, activo, lista_precio_id) VALUES (1, 'C{sufijo}', 'Cliente {sufijo}', true, 1) RETURNING id"))
        Using dialogos As New Dialogos(), f As New TELTAREL.DocumentoVentaForm("VN0102")
            f.Show()
            Campo(Of ComboBox)(f, "cboCliente").SelectedValue = clienteId
            Dim txt = Campo(Of TextBox)(f, "txtBuscarArticulo")
            txt.Text = "B" & sufijo
            ' Calls the private key handler with Enter, as typing the code and pressing Enter
            ' would, adding one grid row.
            f.GetType().GetMethod("AgregarPorCodigoKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, {txt, New KeyEventArgs(Keys.Enter)})
            f.Close()
        End Using
        ' The draft is titled with the customer's name and has no document id yet.
        Assert.Equal(1L, CLng(servidor.Consultar($"SELECT renglones_cuenta FROM sis_documentos_borrador WHERE titulo = 'Cliente {sufijo}' AND documento_id IS NULL")))
        Using f As New TELTAREL.RetomarBorradorForm("VN0102", "Pedido")
            f.Show()
            Dim fila = Campo(Of DataGridView)(f, "grid").Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("titulo").Value) = "Cliente " & sufijo)
            Assert.Equal("Administrador", CStr(fila.Cells("usuario").Value))
        End Using
    End Sub
End Class
