' 002: selling without the server. The till's cashier (factory user caja) opens a shift and sells while the
' server is out of reach; the contingency keeps both, and once the server answers again they are delivered and
' the sale stands in the server's database.
Public Class ClienteContingenciaVentaTests
    Implements IClassFixture(Of ServidorDelCliente), IDisposable

    Private ReadOnly servidor As ServidorDelCliente

    Public Sub New(s As ServidorDelCliente)
        servidor = s
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        TELTAREL.Offline.ModoOffline.Habilitada = False
    End Sub

    <Fact>
    Public Sub VentaSinServidor_LlegaAlServidorAlVolver()
        TELTAREL.ClienteApi.AplicarUrlServidor(servidor.Url)
        Assert.NotNull(TELTAREL.ClienteApi.Login("admin", "TeltaRel2026", ""))
        ' A till of its own: the contingency prepares a till once every five minutes, and other tests use till 1.
        Dim caja = CInt(servidor.Consultar("INSERT INTO cat_cajas (sucursal_id, almacen_id, codigo, descripcion, activo, cobra, vende_sin_servidor) VALUES (1, 1, 'CSS', 'Caja sin servidor', true, true, true) RETURNING id"))
        TELTAREL.ClienteApi.PostearJson(Of Object, Object)("/api/articulos/guardar", New With {.id = 0, .empresaId = 1, .codigo = "OFF1", .descripcion = "Foco sin servidor", .precio1 = 10D, .activo = True})
        ' On sale at the till: in a line sold at the counter, with its unit.
        Dim linea = CInt(servidor.Consultar("INSERT INTO cat_lineas_articulo (empresa_id, codigo, descripcion, ambitos) VALUES (1, 'FOC', 'Focos', 'VENTA') RETURNING id"))
        Dim articulo = CInt(servidor.Consultar("UPDATE cat_articulos SET linea_id = " & linea & ", unidad_base_id = (SELECT min(id) FROM cat_unidades_medida) WHERE codigo = 'OFF1' RETURNING id"))
        Dim cajero = CInt(servidor.Consultar("SELECT id FROM sis_usuarios WHERE usuario = 'caja'"))
        TELTAREL.Sesion.Actual = TELTAREL.ClienteApi.Login("caja", "caja", "")
        Assert.NotNull(TELTAREL.Sesion.Actual)
        TELTAREL.Offline.ContingenciaCliente.Iniciar(servidor.Url, "", TELTAREL.ConfigCliente.TerminalId())
        TELTAREL.Offline.ContingenciaCliente.Preparar(caja)
        Dim limite = Date.Now.AddSeconds(60)
        While Not TELTAREL.Offline.ModoOffline.Habilitada AndAlso Date.Now < limite
            Threading.Thread.Sleep(200)
        End While
        Assert.True(TELTAREL.Offline.ModoOffline.Habilitada)

        Dim local = Function(ruta As String, cuerpo As String)
                        Dim intento = Guid.NewGuid().ToString()
                        Dim r = TELTAREL.Offline.ContingenciaCliente.RespuestaPostLocal(servidor.Url & ruta, cuerpo.Replace("INTENTO", intento), intento)
                        Dim texto = r.Content.ReadAsStringAsync().Result
                        Assert.True(CInt(r.StatusCode) = 200, texto)
                        Return Text.RegularExpressions.Regex.Match(texto, """documentoId"":(-?\d+)").Groups(1).Value
                    End Function
        Dim turno = local("/api/caja/abrir", "{""SucursalId"":1,""UsuarioId"":" & cajero & ",""FondoInicial"":100,""CajaId"":" & caja & "}")
        Assert.StartsWith("-", turno)
        Dim venta = local("/api/documentos/venta", "{""TipoDocumentoCodigo"":""VS0201"",""SucursalId"":1,""AlmacenId"":1,""UsuarioId"":" & cajero & ",""CajaSesionId"":" & turno & ",""MonedaId"":1," &
              """Lineas"":[{""ArticuloId"":" & articulo & ",""AlmacenId"":1,""Cantidad"":2,""PrecioUnitario"":10}],""Pagos"":[{""FormaPagoId"":1,""Importe"":20,""Recibido"":50}],""IntentoId"":""INTENTO""}")
        Assert.Equal(0L, CLng(servidor.Consultar("SELECT count(*) FROM ven_documentos_detalle WHERE articulo_id = " & articulo)))
        ' Its ticket, printed without the server, names the document type ({tipo}) as the server's does.
        Assert.Contains("VENTA PUNTO DE VENTA ", TELTAREL.Offline.ContingenciaCliente.RespuestaLocal("/api/tickets/venta/" & venta).Content.ReadAsStringAsync().Result)

        TELTAREL.Offline.ContingenciaCliente.Entregar()
        Assert.Empty(TELTAREL.Offline.ContingenciaCliente.ListarRechazadas())
        Assert.Equal(2D, CDec(servidor.Consultar("SELECT sum(cantidad) FROM ven_documentos_detalle WHERE articulo_id = " & articulo)))
        Assert.Equal(1L, CLng(servidor.Consultar("SELECT count(*) FROM ven_caja_sesiones WHERE caja_id = " & caja & " AND usuario_apertura_id = " & cajero & " AND estatus = 'ABIERTA'")))
    End Sub

    ' A price mirrored while online answers only for its own branch: branch 1 never gets branch 10's price,
    ' and a lookup that adds the shift still finds its branch's price.
    <Fact>
    Public Sub PrecioSinServidor_EsDeSuSucursal()
        TELTAREL.Offline.ContingenciaCliente.Iniciar(servidor.Url, "", TELTAREL.ConfigCliente.TerminalId())
        ' The mirror stays on disk between runs, so each run uses an article of its own.
        Dim ruta = "/api/precios/caja?articuloId=" & (Date.Now.Ticks Mod 1000000000L) & "&sucursalId=1"
        Dim precio = Function(r As String) If(TELTAREL.Offline.ContingenciaCliente.RespuestaLocal(r)?.Content.ReadAsStringAsync().Result, "")
        TELTAREL.Offline.OfflineStore.GuardarEspejo(ruta & "0", "{""sucursal"":10}")
        Assert.DoesNotContain("""sucursal"":10", precio(ruta))
        TELTAREL.Offline.OfflineStore.GuardarEspejo(ruta, "{""sucursal"":1}")
        Assert.Equal("{""sucursal"":1}", precio(ruta & "&cajaSesionId=5"))
    End Sub
End Class
