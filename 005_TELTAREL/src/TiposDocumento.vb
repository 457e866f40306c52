' Defines the fixed set of document-type codes as string constants and a catalog of Definicion
' records built once from them. Each record carries a name, gender, nature, seven effect and
' requirement flags, a business process, a step order, a module and an active flag. The Catalogo
' array is filled when the module initializes: ConstruirCatalogo calls the helper D once per
' entry, and D turns a seven-character 0/1 string into the Boolean fields. Lookup tables for
' module letters and direction letters, and a list of required codes, sit beside the catalog.
' ArmarClave composes a code from its four parts, and SeTimbraAlGuardar picks out three invoice
' codes. ClaveCancelacion flips a code's direction letter and searches Catalogo for a CANCELACION
' entry with that key.
Option Strict On

' ============================================================
' TiposDocumento.vb - Catalogo canonico de tipos de documento.
'
' Es la unica fuente de verdad de los codigos validos. Cualquier
' otro codigo es invalido y se rechaza.
'
' Convenciones:
'  - Clave de 6 caracteres: Modulo + Direccion + Proceso(01-99)
'    + Variante(01-99).
'  - Genero y Naturaleza definen que tipo de movimientos lleva el
'    codigo y el signo que toma el saldo.
'  - Flags (7 banderas, en este orden): Inventario, Caja, Contabilidad,
'    CxC/CxP, Apartados, Requiere referencia, Requiere autorizacion.
' ============================================================

Public Module TiposDocumento

    ' Constantes tipadas para uso en el codigo (evita errores de tipeo).
    Public Const Cotizacion As String = "VN0101"
    ''' <summary>
    ''' These constants are read by ConstruirCatalogo, Requeridos and SeTimbraAlGuardar, so changing
    ''' a value here changes the key in all of those places at once, while the catalog entry keeps
    ''' its name and flags.
    ''' </summary>
    Public Const Pedido As String = "VN0102"
    ''' <summary>
    ''' Remision and RemisionCancelacion share module, process and variant and differ only in the
    ''' direction letter; ClaveCancelacion relies on that pairing to reach VE0103 from VS0103.
    ''' </summary>
    Public Const Remision As String = "VS0103"
    Public Const RemisionCancelacion As String = "VE0103"
    Public Const Factura As String = "VS0104"
    Public Const FacturaCancelacion As String = "VE0104"
    ''' <summary>
    ''' FacturaReferenciada uses direction N, yet it is one of the three codes SeTimbraAlGuardar
    ''' returns True for.
    ''' </summary>
    Public Const FacturaReferenciada As String = "VN0105"
    Public Const FacturaSinInventario As String = "VS0106"
    Public Const VentaPos As String = "VS0201"
    Public Const VentaPosCancelacion As String = "VE0201"
    Public Const TicketMostrador As String = "VS0202"
    Public Const TicketMostradorCancelacion As String = "VE0202"
    ''' <summary>
    ''' The sales return enters (E) and its cancellation leaves (S), the reverse of Remision;
    ''' ClaveCancelacion still pairs them because it flips either letter and then checks Genero.
    ''' </summary>
    Public Const DevolucionVenta As String = "VE0301"
    Public Const DevolucionVentaCancelacion As String = "VS0301"
    ''' <summary>
    ''' Both anticipo codes use direction N, so ClaveCancelacion returns Nothing for them without
    ''' searching the catalog.
    ''' </summary>
    Public Const AnticipoIngreso As String = "VN0401"
    Public Const AnticipoEgreso As String = "VN0402"
    Public Const FacturaGlobal As String = "VN0501"
    Public Const FacturaTickets As String = "VN0502"
    Public Const PedidoProveedor As String = "CN0101"
    Public Const OrdenEntrada As String = "CE0102"
    Public Const OrdenEntradaCancelacion As String = "CS0102"
    ''' <summary>
    ''' AplicacionOrden (CS0103) runs opposite to OrdenEntrada (CE0102); each has its own
    ''' cancellation with the flipped letter and the same process and variant.
    ''' </summary>
    Public Const AplicacionOrden As String = "CS0103"
    Public Const AplicacionOrdenCancelacion As String = "CE0103"
    Public Const CompraDirecta As String = "CE0104"
    Public Const CompraDirectaCancelacion As String = "CS0104"
    Public Const DevolucionCompra As String = "CS0201"
    Public Const DevolucionCompraCancelacion As String = "CE0201"
    Public Const CargaInicial As String = "IE0101"
    Public Const CargaInicialCancelacion As String = "IS0101"
    Public Const AjusteEntrada As String = "IE0201"
    Public Const AjusteSalida As String = "IS0201"
    ''' <summary>
    ''' FisicoEntrada and FisicoSalida differ only in direction, but neither has Genero CANCELACION.
    ''' IE0301 flips to IS0301, which is found but rejected by the Genero check, so ClaveCancelacion
    ''' returns Nothing for both.
    ''' </summary>
    Public Const FisicoEntrada As String = "IE0301"
    Public Const FisicoSalida As String = "IS0301"
    Public Const CambioClaveEntrada As String = "IE0401"
    Public Const CambioClaveSalida As String = "IS0401"
    Public Const TraspasoAlmacenEntrada As String = "IE0501"
    Public Const TraspasoAlmacenSalida As String = "IS0501"
    Public Const ConversionEntrada As String = "IE0601"
    Public Const ConversionSalida As String = "IS0601"
    Public Const OtraEntrada As String = "IE0701"
    Public Const OtraEntradaCancelacion As String = "IS0701"
    Public Const CompraEntrada As String = "IE0801"
    Public Const CompraEntradaCancelacion As String = "IS0801"
    Public Const MermaSalida As String = "IS0901"
    Public Const MermaSalidaCancelacion As String = "IE0901"
    ''' <summary>
    ''' MermaEntrada uses variant 02 because IE0901 is already held by MermaSalidaCancelacion.
    ''' </summary>
    Public Const MermaEntrada As String = "IE0902"
    Public Const AjusteCostoSalida As String = "IS1001"
    Public Const AjusteCostoEntrada As String = "IE1001"
    Public Const RoboSalida As String = "IS1101"
    Public Const RoboSalidaCancelacion As String = "IE1101"
    Public Const MuestraSalida As String = "IS1201"
    Public Const MuestraSalidaCancelacion As String = "IE1201"
    Public Const DestruccionSalida As String = "IS1301"
    Public Const DestruccionSalidaCancelacion As String = "IE1301"
    ''' <summary>
    ''' In the inter-branch transfer cycle the request is neutral, and surtido, recepcion, regreso
    ''' and devolucion each have a cancellation with the flipped direction. OrdenProceso 1 to 5 in
    ''' the catalog orders them within TRASPASO_CICLO.
    ''' </summary>
    Public Const TraspasoSolicitud As String = "RN0101"
    Public Const TraspasoSurtido As String = "RS0102"
    Public Const TraspasoSurtidoCancelacion As String = "RE0102"
    Public Const TraspasoRecepcion As String = "RE0103"
    Public Const TraspasoRecepcionCancelacion As String = "RS0103"
    Public Const TraspasoRegreso As String = "RE0104"
    Public Const TraspasoRegresoCancelacion As String = "RS0104"
    Public Const TraspasoDevolucion As String = "RS0105"
    Public Const TraspasoDevolucionCancelacion As String = "RE0105"
    ''' <summary>
    ''' CajaApertura enters (E) and CajaCierre is neutral (N). TE0101 flips to TS0101, which isn't
    ''' in the catalog, so neither code yields a cancellation.
    ''' </summary>
    Public Const CajaApertura As String = "TE0101"
    Public Const CajaCierre As String = "TN0102"
    Public Const GastoSolicitud As String = "TN0201"
    ''' <summary>
    ''' Gasto (TS0202) pairs with GastoCancelacion (TE0202). GastoSolicitud uses variant 01 with
    ''' direction N and gets Nothing from ClaveCancelacion.
    ''' </summary>
    Public Const Gasto As String = "TS0202"
    Public Const GastoCancelacion As String = "TE0202"
    Public Const TraspasoCuentaEntrada As String = "TE0301"
    Public Const TraspasoCuentaSalida As String = "TS0301"
    Public Const Cobro As String = "DE0101"
    Public Const CobroCancelacion As String = "DS0101"
    Public Const AnticipoCliente As String = "DE0102"
    Public Const AnticipoClienteCancelacion As String = "DS0102"
    Public Const CargoCliente As String = "DE0201"
    Public Const CargoClienteCancelacion As String = "DS0201"
    ''' <summary>
    ''' BonificacionCliente leaves (S) with Genero DEVOLUCION and its cancellation enters (E) with
    ''' Genero CANCELACION. ClaveCancelacion therefore maps DS0202 to DE0202, but DE0202 maps to
    ''' Nothing.
    ''' </summary>
    Public Const BonificacionCliente As String = "DS0202"
    Public Const BonificacionClienteCancelacion As String = "DE0202"
    Public Const ChequeDevueltoCliente As String = "DS0301"
    Public Const ChequeDevueltoClienteCancelacion As String = "DE0301"
    Public Const SaldoInicialCliente As String = "DE0401"
    Public Const SaldoInicialClienteCancelacion As String = "DS0401"
    Public Const AjusteSaldoClienteCargo As String = "DE0501"
    Public Const AjusteSaldoClienteAbono As String = "DS0501"
    ''' <summary>
    ''' In module A the regular documents mostly leave (S) and their cancellations enter (E),
    ''' mirroring module D, where cobros enter and their cancellations leave.
    ''' </summary>
    Public Const PagoProveedor As String = "AS0101"
    Public Const PagoProveedorCancelacion As String = "AE0101"
    Public Const AnticipoProveedor As String = "AS0102"
    Public Const AnticipoProveedorCancelacion As String = "AE0102"
    Public Const CargoProveedor As String = "AS0201"
    Public Const CargoProveedorCancelacion As String = "AE0201"
    Public Const BonificacionProveedor As String = "AE0202"
    Public Const BonificacionProveedorCancelacion As String = "AS0202"
    Public Const ChequePropioDevuelto As String = "AE0301"
    Public Const ChequePropioDevueltoCancelacion As String = "AS0301"
    Public Const SaldoInicialProveedor As String = "AS0401"
    Public Const SaldoInicialProveedorCancelacion As String = "AE0401"
    Public Const AjusteSaldoProveedorCargo As String = "AS0501"
    Public Const AjusteSaldoProveedorAbono As String = "AE0501"
    ''' <summary>
    ''' Both maquila send codes use process 01 and variant 01 with opposite directions and Genero
    ''' MAQUILA, so neither is treated as the cancellation of the other.
    ''' </summary>
    Public Const MaquilaEnvioEntrada As String = "ME0101"
    Public Const MaquilaEnvioSalida As String = "MS0101"
    Public Const MaquilaConsumo As String = "MS0102"
    Public Const MaquilaConsumoCancelacion As String = "ME0102"
    Public Const MaquilaRecepcion As String = "ME0103"
    Public Const MaquilaRecepcionCancelacion As String = "MS0103"
    Public Const MaquilaDevolucionEntrada As String = "ME0104"
    Public Const MaquilaDevolucionSalida As String = "MS0104"
    Public Const ProduccionEntrada As String = "PE0101"
    Public Const ProduccionSalida As String = "PS0101"
    ''' <summary>
    ''' LogisticaEnvio and NominaPago are the two catalog entries built with activo False; every
    ''' other entry takes the default True.
    ''' </summary>
    Public Const LogisticaEnvio As String = "LN0101"
    Public Const TallerConsumo As String = "LS0201"
    Public Const TallerConsumoCancelacion As String = "LE0201"
    ''' <summary>
    ''' NominaPago has direction S, but NE0101 isn't in the catalog, so ClaveCancelacion returns
    ''' Nothing; its catalog entry sets all seven flags to 0.
    ''' </summary>
    Public Const NominaPago As String = "NS0101"

    ' Letras reservadas de modulo.
    Public ReadOnly LetrasModulo As (Letra As String, Nombre As String)() = {
        ("V", "Ventas"), ("C", "Compras"), ("I", "Inventarios"),
        ("R", "Traspasos entre sucursales"), ("T", "Tesoreria"),
        ("D", "Deudores (CxC)"), ("A", "Acreedores (CxP)"), ("M", "Maquila"),
        ("P", "Produccion"), ("L", "Logistica"), ("N", "Nomina")}

    ''' <summary>
    ''' Value type holding one catalog row; a For Each over Catalogo, as in ClaveCancelacion, works
    ''' on a copy of each row.
    ''' </summary>
    Public Structure Definicion
        Public Codigo As String
        Public Nombre As String
        ''' <summary>
        ''' Genero groups documents by kind (VENTA, COMPRA, CANCELACION and others);
        ''' ClaveCancelacion accepts a match only when this field is CANCELACION, ignoring case.
        ''' </summary>
        Public Genero As String
        Public Naturaleza As String     ' CARGO / ABONO / NEUTRO
        ''' <summary>
        ''' D fills the seven Boolean fields from its flags string, one character each.
        ''' </summary>
        Public AfectaInventario As Boolean
        Public AfectaCaja As Boolean
        Public AfectaContabilidad As Boolean
        Public AfectaCxcCxp As Boolean
        Public AfectaApartados As Boolean
        Public RequiereReferencia As Boolean
        Public RequiereAutorizacion As Boolean
        ''' <summary>
        ''' ProcesoNegocio and OrdenProceso place a document within a business flow. In the catalog
        ''' a cancellation repeats the process and order of the document it reverses; for example,
        ''' Factura and FacturaCancelacion are both VENTA_CICLO step 4.
        ''' </summary>
        Public ProcesoNegocio As String
        Public OrdenProceso As Integer
        ''' <summary>
        ''' ModuloCodigo is a module name such as VENTAS or CXP and is separate from the letter
        ''' inside Codigo; for example, purchase documents with letter C carry CXP here.
        ''' </summary>
        Public ModuloCodigo As String
        ''' <summary>
        ''' False only for entries that D receives with activo False.
        ''' </summary>
        Public Activo As Boolean
    End Structure

    ' Letras de direccion del flujo.
    Public ReadOnly Direcciones As (Letra As String, Nombre As String)() = {
        ("E", "Entra (mercancia, dinero o saldo)"),
        ("S", "Sale (mercancia, dinero o saldo)"),
        ("N", "Neutro: no afecta nada")}

    ' Catalogo completo.
    Public ReadOnly Catalogo As Definicion() = ConstruirCatalogo()

    ''' <summary>
    ''' Precondition: flags must have at least seven characters, or the indexing throws
    ''' IndexOutOfRangeException. Any character other than '1' yields False, so "1001010" sets
    ''' inventory, CxC/CxP and reference and clears the other four.
    ''' </summary>
    Private Function D(codigo As String, nombre As String, genero As String, naturaleza As String,
                       flags As String, proceso As String, orden As Integer,
                       modulo As String, Optional activo As Boolean = True) As Definicion
        ' flags = 7 caracteres en orden: inv, caja, cont, cxc, apart, ref, aut
        Return New Definicion With {
            .Codigo = codigo, .Nombre = nombre, .Genero = genero, .Naturaleza = naturaleza,
            .AfectaInventario = flags(0) = "1"c, .AfectaCaja = flags(1) = "1"c,
            .AfectaContabilidad = flags(2) = "1"c, .AfectaCxcCxp = flags(3) = "1"c,
            .AfectaApartados = flags(4) = "1"c, .RequiereReferencia = flags(5) = "1"c,
            .RequiereAutorizacion = flags(6) = "1"c, .ProcesoNegocio = proceso,
            .OrdenProceso = orden, .ModuloCodigo = modulo, .Activo = activo}
    End Function

    ''' <summary>
    ''' Runs once, while the module initializes Catalogo; the constants it reads are compile-time
    ''' values, so the field declaration order doesn't affect them.
    ''' </summary>
    Private Function ConstruirCatalogo() As Definicion()
        ' Entry order here becomes the order of Catalogo, and ClaveCancelacion scans in that order
        ' and returns the first match; ToArray turns the list into a fixed-size array for the
        ' field.
        Return New List(Of Definicion) From {
            D(Cotizacion,"Cotizacion","VENTA","NEUTRO","0000000","VENTA_CICLO",1,"VENTAS"),
            D(Pedido,"Pedido","VENTA","NEUTRO","0000100","VENTA_CICLO",2,"VENTAS"),
            D(Remision,"Remision","VENTA","CARGO","1001000","VENTA_CICLO",3,"VENTAS"),
            D(RemisionCancelacion,"Cancelacion de remision","CANCELACION","ABONO","1001010","VENTA_CICLO",3,"VENTAS"),
            D(Factura,"Factura directa","VENTA","CARGO","1001000","VENTA_CICLO",4,"VENTAS"),
            D(FacturaCancelacion,"Cancelacion de factura","CANCELACION","ABONO","1001010","VENTA_CICLO",4,"VENTAS"),
            D(FacturaReferenciada,"Factura referenciada","VENTA","NEUTRO","0000010","VENTA_CICLO",5,"VENTAS"),
            D(FacturaSinInventario,"Factura sin inventario","VENTA","CARGO","0001000","VENTA_CICLO",6,"VENTAS"),
            D(VentaPos,"Venta punto de venta","VENTA","CARGO","1101000","VENTA_MOSTRADOR",1,"VENTAS"),
            D(VentaPosCancelacion,"Cancelacion de venta","CANCELACION","ABONO","1100010","VENTA_MOSTRADOR",1,"VENTAS"),
            D(TicketMostrador,"Ticket de mostrador","VENTA","CARGO","1100000","VENTA_MOSTRADOR",2,"VENTAS"),
            D(TicketMostradorCancelacion,"Cancelacion de ticket de mostrador","CANCELACION","ABONO","1100010","VENTA_MOSTRADOR",2,"VENTAS"),
            D(DevolucionVenta,"Devolucion de venta","DEVOLUCION","ABONO","1101010","DEVOLUCION_VENTA",1,"VENTAS"),
            D(DevolucionVentaCancelacion,"Cancelacion de devolucion de venta","CANCELACION","CARGO","1101010","DEVOLUCION_VENTA",1,"VENTAS"),
            D(AnticipoIngreso,"Anticipo (CFDI de ingreso)","VENTA","CARGO","0000000","ANTICIPO_FISCAL",1,"VENTAS"),
            D(AnticipoEgreso,"Aplicacion de anticipo (CFDI de egreso)","DEVOLUCION","NEUTRO","0000010","ANTICIPO_FISCAL",2,"VENTAS"),
            D(FacturaGlobal,"Factura global","FACTURA_GLOBAL","NEUTRO","0000000","FACTURA_GLOBAL",1,"VENTAS"),
            D(FacturaTickets,"Factura de tickets","FACTURA_GLOBAL","NEUTRO","0000000","FACTURA_GLOBAL",2,"VENTAS"),
            D(PedidoProveedor,"Pedido a proveedor","COMPRA","NEUTRO","0000000","COMPRA_CICLO",1,"CXP"),
            D(OrdenEntrada,"Orden de entrada","COMPRA","CARGO","1000000","COMPRA_CICLO",2,"CXP"),
            D(OrdenEntradaCancelacion,"Cancelacion de orden de entrada","CANCELACION","ABONO","1000010","COMPRA_CICLO",2,"CXP"),
            D(AplicacionOrden,"Aplicacion de orden de compra","COMPRA","CARGO","0001010","COMPRA_CICLO",3,"CXP"),
            D(AplicacionOrdenCancelacion,"Cancelacion de aplicacion de orden","CANCELACION","ABONO","0001010","COMPRA_CICLO",3,"CXP"),
            D(CompraDirecta,"Compra directa","COMPRA","CARGO","1001000","COMPRA_CICLO",4,"CXP"),
            D(CompraDirectaCancelacion,"Cancelacion de compra directa","CANCELACION","ABONO","1001010","COMPRA_CICLO",4,"CXP"),
            D(DevolucionCompra,"Devolucion de compra","DEVOLUCION","ABONO","1001010","DEVOLUCION_COMPRA",1,"CXP"),
            D(DevolucionCompraCancelacion,"Cancelacion de devolucion de compra","CANCELACION","CARGO","1001010","DEVOLUCION_COMPRA",1,"CXP"),
            D(CargaInicial,"Carga inicial de inventario","INVENTARIO","CARGO","1000000","CARGA_INICIAL",1,"INV_BASICO"),
            D(CargaInicialCancelacion,"Cancelacion de carga inicial","CANCELACION","ABONO","1000010","CARGA_INICIAL",1,"INV_BASICO"),
            D(AjusteEntrada,"Entrada por ajuste","INVENTARIO","CARGO","1000000","AJUSTE",1,"INV_BASICO"),
            D(AjusteSalida,"Salida por ajuste","INVENTARIO","ABONO","1000000","AJUSTE",1,"INV_BASICO"),
            D(FisicoEntrada,"Entrada por inventario fisico","INVENTARIO","CARGO","1000000","INVENTARIO_FISICO",1,"INV_BASICO"),
            D(FisicoSalida,"Salida por inventario fisico","INVENTARIO","ABONO","1000000","INVENTARIO_FISICO",1,"INV_BASICO"),
            D(CambioClaveEntrada,"Entrada por cambio de clave","INVENTARIO","CARGO","1000000","CAMBIO_CLAVE",1,"INV_BASICO"),
            D(CambioClaveSalida,"Salida por cambio de clave","INVENTARIO","ABONO","1000000","CAMBIO_CLAVE",1,"INV_BASICO"),
            D(TraspasoAlmacenEntrada,"Traspaso entre almacenes (entrada)","INVENTARIO","CARGO","1000000","TRASPASO_ALMACEN",1,"MULTIALMACEN"),
            D(TraspasoAlmacenSalida,"Traspaso entre almacenes (salida)","INVENTARIO","ABONO","1000000","TRASPASO_ALMACEN",1,"MULTIALMACEN"),
            D(ConversionEntrada,"Conversion de presentacion (entrada)","INVENTARIO","CARGO","1000000","CONVERSION_PRESENTACION",1,"INV_BASICO"),
            D(ConversionSalida,"Conversion de presentacion (salida)","INVENTARIO","ABONO","1000000","CONVERSION_PRESENTACION",1,"INV_BASICO"),
            D(OtraEntrada,"Otras entradas de almacen","INVENTARIO","CARGO","1000000","OTRAS_ENTRADAS",1,"INV_BASICO"),
            D(OtraEntradaCancelacion,"Cancelacion de otras entradas","CANCELACION","ABONO","1000010","OTRAS_ENTRADAS",1,"INV_BASICO"),
            D(CompraEntrada,"Compra (entrada a almacen)","INVENTARIO","CARGO","1000000","COMPRA_ENTRADA",1,"INV_BASICO"),
            D(CompraEntradaCancelacion,"Cancelacion de compra (entrada a almacen)","CANCELACION","ABONO","1000010","COMPRA_ENTRADA",1,"INV_BASICO"),
            D(MermaSalida,"Salida por merma","INVENTARIO","ABONO","1000000","MERMA",1,"INV_BASICO"),
            D(MermaSalidaCancelacion,"Cancelacion de salida por merma","CANCELACION","CARGO","1000010","MERMA",1,"INV_BASICO"),
            D(MermaEntrada,"Entrada por movimiento inverso de merma","INVENTARIO","CARGO","1000000","MERMA",1,"INV_BASICO"),
            D(AjusteCostoSalida,"Salida por ajuste de costo","INVENTARIO","ABONO","1000000","AJUSTE_COSTO",1,"INV_BASICO"),
            D(AjusteCostoEntrada,"Entrada por ajuste de costo","INVENTARIO","CARGO","1000000","AJUSTE_COSTO",1,"INV_BASICO"),
            D(RoboSalida,"Salida por robo","INVENTARIO","ABONO","1000000","ROBO",1,"INV_BASICO"),
            D(RoboSalidaCancelacion,"Cancelacion de salida por robo","CANCELACION","CARGO","1000010","ROBO",1,"INV_BASICO"),
            D(MuestraSalida,"Salida por muestra","INVENTARIO","ABONO","1000000","MUESTRA",1,"INV_BASICO"),
            D(MuestraSalidaCancelacion,"Cancelacion de salida por muestra","CANCELACION","CARGO","1000010","MUESTRA",1,"INV_BASICO"),
            D(DestruccionSalida,"Salida por destruccion","INVENTARIO","ABONO","1000000","DESTRUCCION",1,"INV_BASICO"),
            D(DestruccionSalidaCancelacion,"Cancelacion de salida por destruccion","CANCELACION","CARGO","1000010","DESTRUCCION",1,"INV_BASICO"),
            D(TraspasoSolicitud,"Solicitud de traspaso","INVENTARIO","NEUTRO","0000000","TRASPASO_CICLO",1,"TRASPASOS"),
            D(TraspasoSurtido,"Surtido de traspaso","INVENTARIO","ABONO","1000010","TRASPASO_CICLO",2,"TRASPASOS"),
            D(TraspasoSurtidoCancelacion,"Cancelacion de surtido de traspaso","CANCELACION","CARGO","1000010","TRASPASO_CICLO",2,"TRASPASOS"),
            D(TraspasoRecepcion,"Recepcion de traspaso","INVENTARIO","CARGO","1000010","TRASPASO_CICLO",3,"TRASPASOS"),
            D(TraspasoRecepcionCancelacion,"Cancelacion de recepcion de traspaso","CANCELACION","ABONO","1000010","TRASPASO_CICLO",3,"TRASPASOS"),
            D(TraspasoRegreso,"Regreso a origen (faltante o dañada)","INVENTARIO","CARGO","1000010","TRASPASO_CICLO",4,"TRASPASOS"),
            D(TraspasoRegresoCancelacion,"Cancelacion de regreso a origen","CANCELACION","ABONO","1000010","TRASPASO_CICLO",4,"TRASPASOS"),
            D(TraspasoDevolucion,"Devolucion de traspaso","INVENTARIO","ABONO","1000010","TRASPASO_CICLO",5,"TRASPASOS"),
            D(TraspasoDevolucionCancelacion,"Cancelacion de devolucion de traspaso","CANCELACION","CARGO","1000010","TRASPASO_CICLO",5,"TRASPASOS"),
            D(CajaApertura,"Apertura de caja","CAJA","NEUTRO","0100000","CAJA_SESION",1,"TESORERIA"),
            D(CajaCierre,"Cierre de caja","CAJA","NEUTRO","0000000","CAJA_SESION",2,"TESORERIA"),
            D(GastoSolicitud,"Solicitud de gasto","GASTO","NEUTRO","0000000","GASTO",1,"TESORERIA"),
            D(Gasto,"Gasto","GASTO","ABONO","0100010","GASTO",2,"TESORERIA"),
            D(GastoCancelacion,"Cancelacion de gasto","CANCELACION","CARGO","0100010","GASTO",2,"TESORERIA"),
            D(TraspasoCuentaEntrada,"Traspaso entre cuentas (entrada)","TESORERIA","CARGO","0100000","TRASPASO_CUENTAS",1,"TESORERIA"),
            D(TraspasoCuentaSalida,"Traspaso entre cuentas (salida)","TESORERIA","ABONO","0100000","TRASPASO_CUENTAS",1,"TESORERIA"),
            D(Cobro,"Cobro de credito","COBRANZA","ABONO","0111010","COBRANZA",1,"CXC"),
            D(CobroCancelacion,"Cancelacion de cobro de credito","CANCELACION","CARGO","0111010","COBRANZA",1,"CXC"),
            D(AnticipoCliente,"Anticipo de cliente","COBRANZA","ABONO","0101000","COBRANZA",2,"CXC"),
            D(AnticipoClienteCancelacion,"Cancelacion de anticipo de cliente","CANCELACION","CARGO","0101010","COBRANZA",2,"CXC"),
            D(CargoCliente,"Cargo a cliente","COBRANZA","CARGO","0001000","CARGOS_CLIENTE",1,"CXC"),
            D(CargoClienteCancelacion,"Cancelacion de cargo a cliente","CANCELACION","ABONO","0001010","CARGOS_CLIENTE",1,"CXC"),
            D(BonificacionCliente,"Bonificacion a cliente (NC sin devolucion)","DEVOLUCION","ABONO","0001010","CARGOS_CLIENTE",2,"CXC"),
            D(BonificacionClienteCancelacion,"Cancelacion de bonificacion a cliente","CANCELACION","CARGO","0001010","CARGOS_CLIENTE",2,"CXC"),
            D(ChequeDevueltoCliente,"Cheque devuelto de cliente","COBRANZA","CARGO","0101010","CHEQUES_CLIENTE",1,"CXC"),
            D(ChequeDevueltoClienteCancelacion,"Cancelacion de cheque devuelto de cliente","CANCELACION","ABONO","0101010","CHEQUES_CLIENTE",1,"CXC"),
            D(SaldoInicialCliente,"Carga inicial de cuentas por cobrar","COBRANZA","CARGO","0001000","SALDOS_INICIALES",1,"CXC"),
            D(SaldoInicialClienteCancelacion,"Cancelacion de carga inicial de CxC","CANCELACION","ABONO","0001010","SALDOS_INICIALES",1,"CXC"),
            D(AjusteSaldoClienteCargo,"Ajuste de saldo a cliente (cargo)","COBRANZA","CARGO","0001000","AJUSTE_SALDO",1,"CXC"),
            D(AjusteSaldoClienteAbono,"Ajuste de saldo a cliente (abono)","COBRANZA","ABONO","0001000","AJUSTE_SALDO",1,"CXC"),
            D(PagoProveedor,"Pago a proveedor","PAGO","ABONO","0101010","PAGOS_PROVEEDOR",1,"CXP"),
            D(PagoProveedorCancelacion,"Cancelacion de pago a proveedor","CANCELACION","CARGO","0101010","PAGOS_PROVEEDOR",1,"CXP"),
            D(AnticipoProveedor,"Anticipo a proveedor","PAGO","ABONO","0101000","PAGOS_PROVEEDOR",2,"CXP"),
            D(AnticipoProveedorCancelacion,"Cancelacion de anticipo a proveedor","CANCELACION","CARGO","0101010","PAGOS_PROVEEDOR",2,"CXP"),
            D(CargoProveedor,"Cargo a proveedor (gasto/servicio sin inventario)","GASTO","CARGO","0011000","CARGOS_PROVEEDOR",1,"CXP"),
            D(CargoProveedorCancelacion,"Cancelacion de cargo a proveedor","CANCELACION","ABONO","0011010","CARGOS_PROVEEDOR",1,"CXP"),
            D(BonificacionProveedor,"Bonificacion de proveedor (NC del proveedor)","DEVOLUCION","ABONO","0001010","CARGOS_PROVEEDOR",2,"CXP"),
            D(BonificacionProveedorCancelacion,"Cancelacion de bonificacion de proveedor","CANCELACION","CARGO","0001010","CARGOS_PROVEEDOR",2,"CXP"),
            D(ChequePropioDevuelto,"Cheque propio devuelto a proveedor","PAGO","CARGO","0101010","CHEQUES_PROVEEDOR",1,"CXP"),
            D(ChequePropioDevueltoCancelacion,"Cancelacion de cheque propio devuelto","CANCELACION","ABONO","0101010","CHEQUES_PROVEEDOR",1,"CXP"),
            D(SaldoInicialProveedor,"Carga inicial de cuentas por pagar","PAGO","CARGO","0001000","SALDOS_INICIALES",1,"CXP"),
            D(SaldoInicialProveedorCancelacion,"Cancelacion de carga inicial de CxP","CANCELACION","ABONO","0001010","SALDOS_INICIALES",1,"CXP"),
            D(AjusteSaldoProveedorCargo,"Ajuste de saldo a proveedor (cargo)","PAGO","CARGO","0001000","AJUSTE_SALDO",1,"CXP"),
            D(AjusteSaldoProveedorAbono,"Ajuste de saldo a proveedor (abono)","PAGO","ABONO","0001000","AJUSTE_SALDO",1,"CXP"),
            D(MaquilaEnvioEntrada,"Envio a maquila (entrada al almacen del maquilador)","MAQUILA","CARGO","1000000","CICLO_MAQUILA",1,"MAQUILA"),
            D(MaquilaEnvioSalida,"Envio a maquila (salida de almacen propio)","MAQUILA","ABONO","1000000","CICLO_MAQUILA",1,"MAQUILA"),
            D(MaquilaConsumo,"Maquila (consumo declarado por el maquilador)","MAQUILA","ABONO","1000000","CICLO_MAQUILA",2,"MAQUILA"),
            D(MaquilaConsumoCancelacion,"Cancelacion de consumo de maquila","CANCELACION","CARGO","1000010","CICLO_MAQUILA",2,"MAQUILA"),
            D(MaquilaRecepcion,"Maquila (entrada de producto terminado)","MAQUILA","CARGO","1000000","CICLO_MAQUILA",3,"MAQUILA"),
            D(MaquilaRecepcionCancelacion,"Cancelacion de recepcion de maquila","CANCELACION","ABONO","1000010","CICLO_MAQUILA",3,"MAQUILA"),
            D(MaquilaDevolucionEntrada,"Devolucion de maquila (entrada al almacen propio)","MAQUILA","CARGO","1000000","CICLO_MAQUILA",4,"MAQUILA"),
            D(MaquilaDevolucionSalida,"Devolucion de maquila (salida del almacen del maquilador)","MAQUILA","ABONO","1000000","CICLO_MAQUILA",4,"MAQUILA"),
            D(ProduccionEntrada,"Orden de produccion (entrada de producto terminado)","PRODUCCION","CARGO","1000000","ORDEN_PRODUCCION",1,"PRODUCCION"),
            D(ProduccionSalida,"Orden de produccion (consumo de materiales)","PRODUCCION","ABONO","1000000","ORDEN_PRODUCCION",1,"PRODUCCION"),
            D(LogisticaEnvio,"Envio / logistica de entrega","LOGISTICA","NEUTRO","0000000","LOGISTICA",1,"LOGISTICA",False),
            D(TallerConsumo,"Orden de taller (consumo de refacciones)","LOGISTICA","ABONO","1000000","ORDEN_TALLER",1,"LOGISTICA"),
            D(TallerConsumoCancelacion,"Cancelacion de orden de taller","CANCELACION","CARGO","1000010","ORDEN_TALLER",1,"LOGISTICA"),
            D(NominaPago,"Pago de nomina","NOMINA","ABONO","0000000","NOMINA",1,"NOMINA",False)
        }.ToArray()
    End Function

    ' Codigos obligatorios.
    Public ReadOnly Requeridos As String() = {
        VentaPos, VentaPosCancelacion,
        TicketMostrador,
        DevolucionVenta,
        Cobro,
        CajaApertura, CajaCierre, Gasto,
        OrdenEntrada, OrdenEntradaCancelacion,
        AplicacionOrden,
        CompraDirecta,
        DevolucionCompra,
        CargoCliente,
        CargoProveedor,
        PagoProveedor,
        CargaInicial,
        AjusteEntrada, AjusteSalida,
        TraspasoAlmacenEntrada, TraspasoAlmacenSalida
    }

    ' Decide si el codigo exige timbrado CFDI al guardarse.
    Public Function SeTimbraAlGuardar(codigo As String) As Boolean
        ' Only the three invoice codes return True; their cancellations, VentaPos and the other
        ' sales codes return False. Nothing compares as an empty string, so it also returns False.
        Return codigo = Factura OrElse codigo = FacturaReferenciada OrElse codigo = FacturaSinInventario
    End Function

    ' Construye un codigo con validacion basica.
    Public Function ArmarClave(letraModulo As String, direccion As String,
                               proceso As Integer, variante As Integer) As String
        ' Null, empty and blank arguments are rejected before any Trim or Substring, which
        ' guarantees that Substring(0, 1) below has a character to take.
        If String.IsNullOrWhiteSpace(letraModulo) Then Throw New ArgumentException("Falta la letra del modulo.")
        If String.IsNullOrWhiteSpace(direccion) Then Throw New ArgumentException("Falta la direccion del flujo.")
        ' The 1..99 range keeps each number at exactly two digits; 100 would print three digits
        ' and make the code longer than six characters.
        If proceso < 1 OrElse proceso > 99 Then Throw New ArgumentException("El proceso va de 1 a 99.")
        If variante < 1 OrElse variante > 99 Then Throw New ArgumentException("La variante va de 1 a 99.")
        ' Only the first character of each trimmed, uppercased letter argument is kept, and the
        ' numbers are padded to two digits. For example, ArmarClave("v ", "salida", 1, 4) gives V,
        ' S, 01 and 04, so VS0104, the Factura code. Neither letter is matched against
        ' LetrasModulo or Direcciones, so the result need not exist in Catalogo.
        Return $"{letraModulo.Trim.ToUpperInvariant.Substring(0, 1)}" &
               $"{direccion.Trim.ToUpperInvariant.Substring(0, 1)}" &
               $"{proceso:00}{variante:00}"
    End Function

    ' Devuelve el codigo de cancelacion que corresponde al codigo dado
    ' (misma clave con la direccion opuesta), o Nothing si no existe.
    Public Function ClaveCancelacion(codigo As String) As String
        ' Inputs shorter than two characters have no direction letter to flip, so they return
        ' Nothing instead of throwing.
        If String.IsNullOrWhiteSpace(codigo) OrElse codigo.Length < 2 Then Return Nothing
        ' The direction letter is uppercased so that lowercase input still flips; the module
        ' letter and the digits stay as given and are matched ignoring case below.
        Dim direccion As Char = Char.ToUpperInvariant(codigo(1))
        Dim opuesta As Char
        ' Only E and S have an opposite; N and any other letter return Nothing before the catalog
        ' is searched.
        Select Case direccion
            Case "E"c : opuesta = "S"c
            Case "S"c : opuesta = "E"c
            Case Else : Return Nothing
        End Select
        ' For VS0104 the candidate is VE0104. For input vs0104 the candidate is vE0104, which
        ' still matches because the comparison below ignores case.
        Dim candidato As String = codigo.Substring(0, 1) & opuesta & codigo.Substring(2)
        ' Linear scan over Catalogo in list order.
        For Each def As Definicion In Catalogo
            ' Both the key and Genero must match. IE0201 (AjusteEntrada) flips to IS0201, which
            ' exists as AjusteSalida but has Genero INVENTARIO, so the result is Nothing. A
            ' cancellation code also finds nothing: VE0104 flips to VS0104, a VENTA entry.
            If String.Equals(def.Codigo, candidato, StringComparison.OrdinalIgnoreCase) AndAlso
                    String.Equals(def.Genero, "CANCELACION", StringComparison.OrdinalIgnoreCase) Then
                ' Returns the catalog's own spelling, so a lowercase input still gets the
                ' uppercase code back.
                Return def.Codigo
            End If
        Next
        ' Reached when no CANCELACION entry has the flipped key; for example, TE0101 flips to
        ' TS0101, which isn't in the catalog.
        Return Nothing
    End Function

End Module
