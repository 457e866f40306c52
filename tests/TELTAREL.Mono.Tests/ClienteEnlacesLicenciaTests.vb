Imports System.Reflection
Imports System.Windows.Forms

' 002: sister companies, links between companies, the licence screen and the replication logs, opened
' directly behind the licence check against the built server, logged in as the factory admin.
Public Class ClienteEnlacesLicenciaTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
        Assert.NotNull(TELTAREL.Sesion.Actual)
    End Sub

    Private Shared Sub Elegir(cbo As ComboBox, texto As String)
        cbo.SelectedIndex = Enumerable.Range(0, cbo.Items.Count).First(Function(i) cbo.GetItemText(cbo.Items(i)).Contains(texto))
    End Sub

    ' A link from the main company's till sales to a purchase of a second company from its supplier: saved
    ' before the origin company is chosen, the wizard says what is missing; complete, the server keeps it and
    ' the links screen lists its rule. A sale then waits in the pending screen: without the article in the
    ' second company it is refused with the screen's message; with it, its purchase is generated.
    <Fact>
    Public Sub Enlace_SeGuardaYLaVentaGeneraLaCompraDeLaOtraEmpresa()
        Dim sufijo = Guid.NewGuid().ToString("N").Substring(0, 5).ToUpperInvariant()
        Dim empresa = CInt(servidor.Consultar($"INSERT INTO tes_empresas (codigo, nombre, activo) VALUES ('H{sufijo}', 'Hermana {sufijo}', true) RETURNING id"))
        Dim sucursal = CInt(servidor.Consultar($"INSERT INTO sis_sucursales (codigo, nombre, empresa_id, activo) VALUES ('S1', 'Sucursal {sufijo}', {empresa}, true) RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_almacenes (sucursal_id, nombre, activo) VALUES ({sucursal}, 'Almacen {sufijo}', true) RETURNING id")
        servidor.Consultar($"INSERT INTO cat_proveedores (codigo, nombre, activo, empresa_id, limite_credito, plazo_credito_dias) VALUES ('PH{sufijo}', 'Proveedor hermana {sufijo}', true, {empresa}, 50000, 30) RETURNING id")
        Using dialogos As New Dialogos(), f As New TELTAREL.AsistenteEnlaceForm(Nothing)
            f.Show()
            Llamar(f, "Guardar")
            Assert.StartsWith("Faltan datos:", dialogos.Ultimo())
            Llamar(Campo(Of Object)(f, "selEmpresaOrigen"), "Elegir", 1)
            Elegir(Campo(Of ComboBox)(f, "cboTipoOrigen"), "VS0201")
            Llamar(Campo(Of Object)(f, "selEmpresaDestino"), "Elegir", empresa)
            Elegir(Campo(Of ComboBox)(f, "cboTipoDestino"), "CE0104")
            Elegir(Campo(Of ComboBox)(f, "cboContraparteDestino"), "PH" & sufijo)
            Campo(Of TextBox)(f, "txtNombre").Text = "Enlace " & sufijo
            Llamar(f, "Guardar")
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using
        Assert.Equal(1L, CLng(servidor.Consultar($"SELECT COUNT(*) FROM sis_enlaces_empresa WHERE nombre = 'Enlace {sufijo}' AND empresa_origen_id = 1 AND empresa_destino_id = {empresa} AND modo = 'BORRADOR'")))
        Using f As New TELTAREL.EnlacesEmpresaForm()
            Dim fila = CType(Campo(Of DataGridView)(f, "grid").DataSource, DataTable).Rows.Cast(Of DataRow)().Single(Function(r) CStr(r("nombre")) = "Enlace " & sufijo)
            Assert.Contains("Hermana " & sufijo, CStr(fila("regla")))
        End Using

        Dim articulo = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id, costo_promedio, costo_ultimo) VALUES ('A{sufijo}', 'Articulo {sufijo}', 1, 'PRODUCTO', 2, 1, true, 1, 1, 1) RETURNING id"))
        servidor.Consultar($"INSERT INTO cat_existencias_articulo (articulo_id, almacen_id, existencia) VALUES ({articulo}, 1, 100)")
        VentaDelSupervisor(articulo, Nothing, 2, 50D)
        Using dialogos As New Dialogos(), f As New TELTAREL.EnlacesPendientesForm()
            f.Show()
            Dim grid = Campo(Of DataGridView)(f, "grid")
            Dim fila = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("destino").Value).Contains("Hermana " & sufijo))
            grid.CurrentCell = fila.Cells("origen")
            Llamar(f, "Generar")
            Assert.StartsWith("Se va a generar en Hermana " & sufijo, dialogos.Textos(dialogos.Textos.Count - 2))
            Assert.Equal($"No hay equivalencia en la empresa destino para: A{sufijo}", dialogos.Ultimo().Split("."c)(0))
            servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id) VALUES ('A{sufijo}', 'Articulo {sufijo}', 1, 'PRODUCTO', 2, 1, true, {empresa}) RETURNING id")
            grid = Campo(Of DataGridView)(f, "grid")
            grid.CurrentCell = grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("destino").Value).Contains("Hermana " & sufijo)).Cells("origen")
            Llamar(f, "Generar")
        End Using
        Assert.Equal("GENERADO PH" & sufijo, CStr(servidor.Consultar($"SELECT p.estado || ' ' || pr.codigo FROM sis_enlaces_pendientes p JOIN sis_enlaces_empresa e ON e.id = p.enlace_id " &
            $"JOIN ven_documentos d ON d.id = p.documento_destino_id JOIN cat_proveedores pr ON pr.id = d.proveedor_id WHERE e.nombre = 'Enlace {sufijo}' AND d.sucursal_id = {sucursal}")))
    End Sub

    ' Sister companies: two more companies of this installation (each its own schema in the installation's
    ' registry, as the server of a company with a schema writes it). One is chosen from a customer's card;
    ' the sisters screen refuses rules for the other, which has no customer here, and saves the first's.
    <Fact>
    Public Sub Hermana_SeDeclaraDesdeElClienteYSusReglasSeGuardan()
        Dim esquema = "h18b_" & Guid.NewGuid().ToString("N").Substring(0, 6)
        servidor.Consultar("CREATE SCHEMA IF NOT EXISTS global; CREATE TABLE IF NOT EXISTS global.sis_instalacion_empresas (esquema varchar(63) PRIMARY KEY, " &
                           "codigo varchar(20) NOT NULL DEFAULT '', nombre varchar(200) NOT NULL DEFAULT '', activo boolean NOT NULL DEFAULT true, orden int NOT NULL DEFAULT 0)")
        For Each e In {"norte", "sur"}
            servidor.Consultar($"CREATE SCHEMA {esquema}{e}; CREATE TABLE {esquema}{e}.tes_empresas (LIKE tes_empresas INCLUDING ALL); " &
                               $"INSERT INTO {esquema}{e}.tes_empresas (codigo, nombre, activo) VALUES ('N1', '{e} {esquema}', true); " &
                               $"INSERT INTO global.sis_instalacion_empresas (esquema, codigo, nombre) VALUES ('{esquema}{e}', 'N1', '{e} {esquema}')")
        Next
        Dim cliente = CInt(servidor.Consultar($"INSERT INTO cat_clientes (codigo, nombre, activo, empresa_id) VALUES ('C{esquema}', 'Norte como cliente', true, 1) RETURNING id"))
        Using dialogos As New Dialogos(), f As New TELTAREL.EmpresaHermanaForm("clientes", cliente, "Norte como cliente")
            f.Show()
            f.Controls.OfType(Of Button)().Single(Function(x) x.Text = "norte " & esquema).PerformClick()
            Assert.StartsWith("Listo: este registro representa a la empresa hermana.", dialogos.Ultimo())
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using
        Using f As New TELTAREL.EmpresasHermanasForm()
            f.Show()
            Dim grid = Campo(Of DataGridView)(f, "grid")
            Dim filas = grid.Rows.Cast(Of DataGridViewRow)().ToList()
            grid.CurrentCell = filas.Single(Function(r) CStr(r.Cells("Nombre").Value) = "sur " & esquema).Cells(0)
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
            Assert.Equal("Esta hermana no tiene cuenta de cliente aqui; declarala primero en el catalogo de clientes.", Campo(Of Label)(f, "lblEstado").Text)
            Dim norte = filas.Single(Function(r) CStr(r.Cells("Nombre").Value) = "norte " & esquema)
            Assert.Equal("C" & esquema, CStr(norte.Cells("Cliente").Value))
            grid.CurrentCell = norte.Cells(0)
            Campo(Of CheckBox)(f, "chkAlCosto").Checked = True
            Campo(Of ComboBox)(f, "cboCosto").SelectedItem = "ULTIMO"
            Llamar(f, "Guardar", Nothing, EventArgs.Empty)
        End Using
        Assert.True(CBool(servidor.Consultar($"SELECT hermana_vende_al_costo AND hermana_costo_base = 'ULTIMO' FROM cat_clientes WHERE id = {cliente}")))
    End Sub

    ' Licence: the screen shows the server's state and the request text comes from the server. (Mono's open
    ' dialog does not always take a typed path here, so importing a file is left to a user's run.)
    <Fact>
    Public Sub Licencia_EstadoYSolicitudVienenDelServidor()
        Using dialogos As New Dialogos(), f As New TELTAREL.ModulosLicenciaForm()
            f.Show()
            Dim antes = Campo(Of Label)(f, "lblLicencia").Text
            Llamar(f, "CopiarSolicitud", Nothing, EventArgs.Empty)
            Assert.StartsWith("Solicitud copiada", dialogos.Ultimo())
            Assert.Contains("TELTAREL-REQUEST-1", dialogos.Ultimo())
            Assert.Contains("Estado: " & TELTAREL.ClienteApi.ObtenerAboutInfo().EstadoLicencia & " ", antes)
        End Using
    End Sub

    ' Replication: the quarantine opens without a message from the server, and the log lists what the
    ' server wrote in its sync log.
    <Fact>
    Public Sub Replica_CuarentenaYBitacoraCarganDelServidor()
        Dim detalle = "Paquete de prueba " & Guid.NewGuid().ToString("N").Substring(0, 6)
        servidor.Consultar($"INSERT INTO sync_bitacora (sitio_id, operacion, estado, detalle, fecha_inicio) VALUES (0, 'ENVIAR', 'OK', '{detalle}', now()) RETURNING id")
        Using dialogos As New Dialogos(), c As New TELTAREL.CuarentenaReplicaForm(), b As New TELTAREL.BitacoraReplicaForm()
            c.Show()
            b.Show()
            Assert.Empty(dialogos.Textos)
            Dim filas = CType(Campo(Of DataGridView)(b, "grid").DataSource, DataTable).Rows.Cast(Of DataRow)()
            Assert.Contains(filas, Function(r) CStr(r("detalle")) = detalle AndAlso CStr(r("sitio")) = "(principal)")
        End Using
    End Sub
End Class
