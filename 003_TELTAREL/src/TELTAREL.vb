Namespace TELTAREL
    ''' <summary>
    ''' DTO de entrada para crear o actualizar un maquilador.
    ''' </summary>
    Public Class GuardarMaquiladorRequestDTO
        ''' <summary>Llave primaria del maquilador. Cero indica alta.</summary>
        Public Property Id As Integer

        ''' <summary>Proveedor del catálogo que queda vinculado al maquilador.</summary>
        Public Property ProveedorId As Integer

        ''' <summary>Almacén donde se recibe la materia prima enviada al maquilador.</summary>
        Public Property AlmacenId As Integer

        ''' <summary>Sucursal a la que pertenece el maquilador.</summary>
        Public Property SucursalId As Integer

        ''' <summary>Costo por pieza que se aplica cuando no hay precio por artículo vigente.</summary>
        Public Property CostoMaquilaDefault As Decimal

        ''' <summary>Unidad de producción en la que se mide la capacidad semanal. Opcional.</summary>
        Public Property UnidadCobroId As Integer?

        ''' <summary>Indica si el costo de la maquila aplica IVA.</summary>
        Public Property AplicaIva As Boolean

        ''' <summary>Impuesto que se usa cuando <see cref="AplicaIva"/> es verdadero. Opcional.</summary>
        Public Property ImpuestoId As Integer?

        ''' <summary>Porcentaje de tolerancia de varianza al comparar entradas contra salidas.</summary>
        Public Property ToleranciaVariacionPct As Decimal

        ''' <summary>Observaciones operativas libres.</summary>
        Public Property Observaciones As String

        ''' <summary>Indica si el maquilador está activo en el catálogo.</summary>
        Public Property Activo As Boolean
    End Class

    ''' <summary>
    ''' DTO de entrada para registrar un envío física de materia prima al maquilador.
    ''' </summary>
    Public Class RegistrarEnvioMaquilaRequestDTO
        ''' <summary>Maquilador que recibirá el material físico.</summary>
        Public Property MaquiladorId As Integer
        ''' <summary>Almacén desde donde se extrae la materia prima.</summary>
        Public Property AlmacenOrigenId As Integer
        ''' <summary>Líneas de artículos, cantidades y unidades enviadas al maquilador.</summary>
        Public Property Lineas As List(Of LineaMaterialMaquilaDTO)
        ''' <summary>Usuario que registra el envío.</summary>
        Public Property UsuarioId As Integer
        ''' <summary>Observaciones libres del envío.</summary>
        Public Property Observaciones As String
        ''' <summary>Orden de manufactura de referencia; opcional para maquila general.</summary>
        Public Property OrdenId As Integer?
    End Class

    ''' <summary>
    ''' DTO de entrada que representa la recepción física de producto terminado del maquilador.
    ''' </summary>
    Public Class RegistrarRecepcionMaquilaRequestDTO
        ''' <summary>Maquilador que envía el producto terminado.</summary>
        Public Property MaquiladorId As Integer
        ''' <summary>Artículo intermedio o producto terminado que se recibe.</summary>
        Public Property ArticuloId As Integer
        ''' <summary>Cantidad recibida en unidades del artículo.</summary>
        Public Property CantidadRecibida As Decimal
        ''' <summary>Almacén de producto terminado donde se aloja la entrada.</summary>
        Public Property AlmacenPtId As Integer
        ''' <summary>Costo de maquila unitario convenido para costeo de entrada.</summary>
        Public Property CostoMaquilaUnitario As Decimal
        ''' <summary>Consumo de material que respalda la recepción.</summary>
        Public Property Consumo As List(Of LineaConsumoMaquilaDTO)
        ''' <summary>Usuario que registra la recepción.</summary>
        Public Property UsuarioId As Integer
        ''' <summary>Observaciones libres de la recepción.</summary>
        Public Property Observaciones As String
        ''' <summary>Unidad comercial o técnica usada para el costo de la maquila.</summary>
        Public Property UnidadId As Integer?
        ''' <summary>Orden de manufactura asociada a la recepción; obligatoria cuando hay material ligado.</summary>
        Public Property OrdenId As Integer?
        ''' <summary>Presentación ingresada por el usuario al recibir material.</summary>
        Public Property Presentacion As String
        ''' <summary>Productos terminados recibidos con su presentación y cantidades mixtas.</summary>
        Public Property Productos As List(Of ProductoRecepcionMaquilaDTO)
    End Class

    ''' <summary>
    ''' DTO de entrada para guardar o actualizar la tarifa de maquila por artículo.
    ''' </summary>
    Public Class GuardarPreciosMaquilaRequestDTO
        ''' <summary>Maquilador al que se ligarán los renglones de precio.</summary>
        Public Property MaquiladorId As Integer
        ''' <summary>Renglones de tarifa que se guardarán o desactivarán.</summary>
        Public Property Renglones As List(Of PrecioMaquilaDTO)
    End Class

    ''' <summary>
    ''' DTO de entrada para la devolución parcial o total de materiales enviados en maquila.
    ''' </summary>
    Public Class RegistrarDevolucionMaquilaRequestDTO
        ''' <summary>Maquilador desde donde se devuelve el material.</summary>
        Public Property MaquiladorId As Integer
        ''' <summary>Almacén de reingreso de la materia prima.</summary>
        Public Property AlmacenDestinoId As Integer
        ''' <summary>Líneas de artículos, cantidades y unidades devueltas.</summary>
        Public Property Lineas As List(Of LineaMaterialMaquilaDTO)
        ''' <summary>Usuario que registra la devolución.</summary>
        Public Property UsuarioId As Integer
        ''' <summary>Observaciones libres de la devolución.</summary>
        Public Property Observaciones As String
        ''' <summary>Orden de manufactura de referencia; opcional para maquila general.</summary>
        Public Property OrdenId As Integer?
    End Class

    ''' <summary>
    ''' DTO de entrada para cancelar una recepción de producto terminado en maquila.
    ''' </summary>
    Public Class CancelarRecepcionMaquilaRequestDTO
        ''' <summary>Recepción en estado RECIBIDO que se revertirá.</summary>
        Public Property RecepcionId As Integer
        ''' <summary>Usuario que ejecuta la cancelación.</summary>
        Public Property UsuarioId As Integer
        ''' <summary>Motivo de la reversión de saldo y materia prima.</summary>
        Public Property Motivo As String
    End Class

End Namespace
