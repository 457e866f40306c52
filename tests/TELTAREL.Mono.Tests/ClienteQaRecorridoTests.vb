' 002: a --qa-* walkthrough run through QaRecorrido.Ejecutar, as Program.vb runs it, against the built server:
' the warehouse desk opens and each of its buttons opens its screen without error.
Public Class ClienteQaRecorridoTests
    Implements IClassFixture(Of ServidorDelPanel)

    Private ReadOnly servidor As ServidorDelPanel

    Public Sub New(s As ServidorDelPanel)
        servidor = s
    End Sub

    <Fact>
    Public Sub RecorridoDelAlmacen_CadaBotonAbreSuPantallaYSaleConCero()
        Environment.SetEnvironmentVariable("TELTAREL_DATOS", Path.Combine(servidor.Carpeta, "datos-qa"))
        Dim bitacora = Path.Combine(servidor.Carpeta, "qa-almacen.log")
        Dim codigo = TELTAREL.QaRecorrido.Ejecutar({"--qa-almacen", "--servidor", "http://127.0.0.1:" & servidor.Puerto,
                                                     "--usuario", "admin", "--clave", "TeltaRel2026", "--salida", bitacora})
        Dim texto = File.ReadAllText(bitacora)
        Assert.True(codigo = 0, texto)
        Assert.Contains("Sesion iniciada como 'admin'", texto)
        Assert.Contains("OK    el boton 'Kardex' abre sin error", texto)
        Assert.Contains(" FIN. Comprobaciones que fallaron: 0", texto)
    End Sub
End Class
