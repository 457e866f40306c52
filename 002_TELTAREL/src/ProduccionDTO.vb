' ── Recetas ──
Friend Class GuardarRecetaRequestDTO
    Public Property ArticuloId As Integer
    ''' <summary>
    ''' The yield is measured in the unit that UnidadId names, and Decimal allows fractional yields
    ''' such as 2.5.
    ''' </summary>
    Public Property CantidadRendimiento As Decimal
    Public Property UnidadId As Integer
    ''' <summary>
    ''' Both lists stay Nothing until assigned, so code that reads them must handle a missing list
    ''' as well as an empty one.
    ''' </summary>
    Public Property Lineas As List(Of LineaRecetaDTO)
    Public Property CentrosTrabajo As List(Of CentroTrabajoRecetaDTO)
    Public Property Notas As String
    Public Property UsuarioId As Integer
End Class

Friend Class ExplotarMaterialesRequestDTO
    Public Property ArticuloId As Integer
    ''' <summary>
    ''' The planned quantity pairs with the raw-material warehouse id that the explosion applies to.
    ''' </summary>
    Public Property CantidadPlaneada As Decimal
    Public Property AlmacenMateriaPrimaId As Integer
End Class

' ── Órdenes de producción ──
Friend Class CrearOrdenRequestDTO
    Public Property ArticuloId As Integer
    Public Property CantidadPlaneada As Decimal
    Public Property SucursalId As Integer
    Public Property AlmacenMateriaPrimaId As Integer
    Public Property AlmacenProductoTerminadoId As Integer
    Public Property UsuarioId As Integer
    Public Property Observaciones As String
End Class

''' <summary>
''' No field names the action itself, so this shape fits any order action that needs only an order
''' id, a user id and a free-text reason.
''' </summary>
Friend Class OrdenAccionRequestDTO
    Public Property OrdenId As Integer
    Public Property UsuarioId As Integer
    Public Property Motivo As String
End Class

' ── Captura ──
Friend Class ProducirRequestDTO
    Public Property ArticuloId As Integer
    Public Property Cantidad As Decimal
    Public Property SucursalId As Integer
    Public Property AlmacenMateriaPrimaId As Integer
    Public Property AlmacenProductoTerminadoId As Integer
    ''' <summary>
    ''' Like the recipe lists, Consumos is Nothing unless a caller assigns it.
    ''' </summary>
    Public Property Consumos As List(Of ConsumoProduccionDTO)
    Public Property Observaciones As String
    ''' <summary>
    ''' MermaKg is kept apart from Cantidad and is stated in kilograms whatever unit Cantidad uses.
    ''' </summary>
    Public Property MermaKg As Decimal
End Class
