Imports Xunit
Imports TELTAREL

Public Class NominaTests

    <Fact>
    Public Sub AvisoPrestamo_AvisaSegunLaCapacidadDelPeriodo()
        ' Half of 2000 exactly does not warn; a cent more does; the whole capacity says it leaves zero.
        Assert.Equal("", NominaCapacidadDescuentoPos.AvisoPrestamo(2000D, "", 1000D, 5000D))
        Assert.Contains("mas de la mitad", NominaCapacidadDescuentoPos.AvisoPrestamo(2000D, "", 1000.01D, 5000D))
        Dim todo = NominaCapacidadDescuentoPos.AvisoPrestamo(2000D, "", 2000D, 5000D)
        Assert.Contains("TODO lo que gana", todo)
        Assert.Contains("3 periodos", todo)
    End Sub

End Class
