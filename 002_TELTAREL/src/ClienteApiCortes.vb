''' <summary>Las llamadas de las pantallas de caja (precios de caja, arqueo, cobros, cajas, devoluciones).</summary>
Partial Public Module ClienteApi

    ''' <summary>Las escalas de precio de un articulo como las cobra la caja en la sucursal.</summary>
    Public Function ObtenerPreciosCaja(articuloId As Integer, sucursalId As Integer, cajaSesionId As Long?) As PreciosCajaDTO
        Dim q = If(cajaSesionId.HasValue, "&cajaSesionId=" & cajaSesionId.Value, "")
        Return ObtenerJson(Of PreciosCajaDTO)($"/api/precios/caja?articuloId={articuloId}&sucursalId={sucursalId}{q}")
    End Function

    ''' <summary>Sustituye las escalas de la sucursal del articulo; devuelve como quedaron.</summary>
    Public Function GuardarPreciosCaja(articuloId As Integer, sucursalId As Integer, cajaSesionId As Long?, lineas As List(Of LineaPrecioCajaDTO)) As PreciosCajaDTO
        Return PostearJson(Of Object, PreciosCajaDTO)("/api/precios/caja/guardar", New With {
            .ArticuloId = articuloId, .SucursalId = sucursalId, .CajaSesionId = cajaSesionId, .Lineas = lineas})
    End Function

End Module
