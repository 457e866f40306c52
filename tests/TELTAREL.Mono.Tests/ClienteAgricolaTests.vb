Imports System.Windows.Forms

' 002/003: the agricultural screens against the built server's /api/agricola routes, logged in as the factory admin.
Public Class ClienteAgricolaTests
    Inherits ClienteContraServidor

    Public Sub New(s As ServidorDelPanel)
        MyBase.New(s)
    End Sub

    ' A ranch typed in RanchosAgricolaForm is saved with its sectors; a crop cycle of a commercial product on its first sector,
    ' chosen in CiclosAgricolaForm, is saved with the suggested code, the sector's area and its budget, and both read back
    ' through their routes. The statistics show the cycle's crop, and its bar opens the codes report filtered by that crop,
    ' with a button back to the statistics.
    <Fact>
    Public Sub RanchoYCodigoDeCultivo_SeGuardanYLasEstadisticasAbrenSuReporteFiltrado()
        Dim marca = Guid.NewGuid().ToString("N").Substring(0, 6).ToUpperInvariant()
        Dim linea = CInt(servidor.Consultar("INSERT INTO cat_lineas_articulo (codigo, descripcion, empresa_id) VALUES ('AGR-PROD', 'Productos agricolas', 1) RETURNING id"))
        Dim producto = "Tomate " & marca
        Dim articulo = CInt(servidor.Consultar($"INSERT INTO cat_articulos (codigo, descripcion, linea_id, tipo_producto, unidad_base_id, impuesto_id, activo, empresa_id) VALUES ('TO{marca}', '{producto}', {linea}, 'PRODUCTO', 2, 1, true, 1) RETURNING id"))
        Dim rancho As TELTAREL.CultivoAgricolaPos.RanchoAgricolaDTO
        Using dialogos As New Dialogos(), f As New TELTAREL.RanchosAgricolaForm()
            f.Show()
            Campo(Of TextBox)(f, "txtNombre").Text = "Mezquite " & marca
            Campo(Of NumericUpDown)(f, "numSuperficie").Value = 40
            Campo(Of NumericUpDown)(f, "numSectores").Value = 2
            Llamar(f, "Guardar")
            Assert.Empty(dialogos.Textos)
            rancho = Campo(Of TELTAREL.CultivoAgricolaPos.RanchoAgricolaDTO)(f, "actual")
        End Using
        Dim leido = TELTAREL.ClienteApi.ApiGet(Of TELTAREL.CultivoAgricolaPos.RanchoAgricolaDTO)("/api/agricola/ranchos/" & rancho.Id)
        Assert.Equal({"Mezquite " & marca, "20.00|20.00"}, {leido.Nombre, String.Join("|", leido.ListaSectores.Select(Function(s) s.Superficie.ToString("0.00", Globalization.CultureInfo.InvariantCulture)))})

        Dim cicloId As Integer
        Using dialogos As New Dialogos(), f As New TELTAREL.CiclosAgricolaForm()
            f.Show()
            Llamar(f, "ElegirRancho", rancho.Id)
            Llamar(f, "ElegirProducto", articulo)
            Llamar(f, "ElegirSector", leido.ListaSectores(0).Id)
            Campo(Of NumericUpDown)(f, "numPresupuesto").Value = 5000
            Llamar(f, "Guardar")
            Assert.Empty(dialogos.Textos)
            cicloId = Campo(Of TELTAREL.CultivoAgricolaPos.CicloAgricolaDTO)(f, "actual").Id
        End Using
        Dim ciclo = TELTAREL.ClienteApi.ApiGet(Of TELTAREL.CultivoAgricolaPos.CicloAgricolaDTO)("/api/agricola/ciclos/" & cicloId)
        Dim codigo = leido.Codigo & "TO" & (Date.Today.Year Mod 100).ToString("00") & "0101"
        Assert.Equal({codigo, producto, "Sector 1", "20", "5000"}, {ciclo.Codigo, ciclo.Producto, ciclo.Sector, ciclo.Superficie.ToString("0"), ciclo.Presupuesto.ToString("0")})

        Using dialogos As New Dialogos(), f As New TELTAREL.EstadisticasAgricolaForm()
            f.Show()
            Application.DoEvents()
            f.PicarGrafica("superficie", 0)
            Assert.Empty(dialogos.Textos)
            Dim visor = f.UltimoReporteAbierto
            Assert.Equal(producto, Campo(Of Dictionary(Of String, Control))(visor, "controles")("producto").Text)
            Dim filas = Campo(Of DataTable)(visor, "tablaBase").Rows.Cast(Of DataRow)()
            Assert.Equal({codigo & "|" & producto}, filas.Select(Function(r) CStr(r("codigo")) & "|" & CStr(r("producto"))).ToArray())
            Dim regresar = CType(visor.Controls.Find("btnRegresarOrigen", True).Single(), Button)
            Assert.Equal("← Regresar a Estadísticas", regresar.Text)
            regresar.PerformClick()
            Assert.True(visor.IsDisposed)
        End Using
    End Sub
End Class
