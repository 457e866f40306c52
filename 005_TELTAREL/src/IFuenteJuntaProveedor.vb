''' <summary>
''' Patrón de canal: la fuente concreta se elige por sucursal una sola vez
''' (la fábrica del FamiliaFuenteJunta ya registrado del motor del Cerebro);
''' después <see cref="ServicioJuntaProveedor"/> solo conoce este contrato,
''' nunca el canal (ADO vs PostgREST) ni la naturaleza (tablas de movimientos
''' vs saldos vs agregados). Admin y Cliente no heredan de aquí: abr*Nube vs
''' abr*ADO es estructuralmente incompatible, como dice la anotación del
''' motor; un contrato XL de Admin volvería a orillarse a la mitad del camino.
''' La lista mixta Tabla + XL de la pestaña Admin (Maestra/Histórica) permanece
''' en esa pantalla: Cliente y esta Junta no la necesitan.
''' </summary>
Public Interface IFuenteJuntaProveedor

    ''' <summary>
    ''' Filter catalogs. They take no FiltroJunta, so the period and branch picked in the filter
    ''' never narrow them.
    ''' </summary>
    Function Proveedores() As List(Of ProveedorJuntaDTO)
    Function Sucursales() As List(Of SucursalJuntaDTO)

    ''' <summary>
    ''' Keyed by the supplier keys passed in. There is no FiltroJunta here either, so the period
    ''' selected does not limit the lists.
    ''' </summary>
    Function ArticulosDe(proveedores As List(Of String)) As List(Of String)
    Function ClientesDe(proveedores As List(Of String)) As List(Of String)

    ' Los tres consumidores de render (Corrugación, Cartón, Insumos) miran el
    ' mismo contrato desde las pestañas, sin decidir nada.
    Function SeriePorMes(f As FiltroJunta) As List(Of SerieMesJuntaDTO)
    ''' <summary>
    ''' These take the same FiltroJunta as SeriePorMes, so all three render tabs read one selection.
    ''' </summary>
    Function VolumenComprasPorMes(f As FiltroJunta) As List(Of VolumenMesJuntaDTO)
    Function ComprasPorArticulo(f As FiltroJunta) As List(Of ArticuloCompraJuntaDTO)

    ' Visor de documentos con llave de proveedor: CC/CP del proveedor y,
    ' cuando la naturaleza lo persigue en su propia tabla, Cps/Cpe ligadas al
    ' mismo doc. Familia ninguna → todas.
    Function Documentos(f As FiltroJunta, familia As String, limite As Integer) As List(Of DocumentoJuntaDTO)
    ''' <summary>
    ''' One document by its key. Unlike Documentos, it takes no familia and no limite.
    ''' </summary>
    Function Documento(f As FiltroJunta, llave As String) As DocumentoJuntaDTO

    ' Líneas del documento: Art, {Can}, {Costo}, {Deta} de las CP/CC del
    ' proveedor (JOIN), más — cuando la naturaleza lo llamó — las líneas de las
    ' Cps o Cpe del MISMO documento (mismo proveedor). Familia ninguna → todas.
    ' articulo: filtro desde el filtro integral del pie de Compras — el enlace
    ' JOIN carece de filtro propio; no es un filtro del módulo.
    Function Partidas(f As FiltroJunta, familia As String, articulo As String, llave As String, limite As Integer) As List(Of PartidaJuntaDTO)

    ' Almacén descargando remisiones de tienda a almacén. El DOC queda
    ' congelado en la línea; el proveedor válido al cliente tienda vive en el
    ' pie. v30.8: la naturaleza aplicativa salió de las bases física —
    ' Aplicaciones ya es la tabla lógica canónica isoladas (AA/AM/DA/DM con
    ' Modelo_Tienda, Sistema_Traspasos y la recepción de la remisión al fondo).
    Function Aplicaciones(f As FiltroJunta) As List(Of AplicacionJuntaDTO)

    ' v30.8: de un documento a sus aplicaciones — el documento vuelto puente.
    ' Tanto el puente de compra (el DOC/ODO de la compra vuelve AM `Mdo` para
    ' recibirla; así recepciones carece del proveedor aplicativo, el dato la
    ' nace fiel) como el de la venta (la salida con AA/DA contra la cliente
    ' tienda; así SIEMPRE trae proveedor aplicativo). El campo Cliente del
    ' DTO trae el extremo de la fila: proveedor (clave de compras) o cliente
    ' (clave de la BASE) — nunca el extremo que pide quien consulta, igual
    ' que en DocumentoJuntaDTO.Cliente.
    Function AplicacionesDe(f As FiltroJunta, llave As String) As List(Of AplicacionJuntaDTO)

    ' Tiendas descargando ventas de cliente al punto de venta. La cliente
    ' válida al proveedor viaja en el pie. v30.8: la naturaleza aplicativa
    ' salió de las bases física — Aplicaciones proyecta el renglón aplicativo
    ' del P_V, ligado al mismo tique, a bases.
    Function Ventas(f As FiltroJunta) As List(Of VentaJuntaDTO)

    ''' <summary>
    ''' Takes only the filter. Unlike PreciosPorMes, it has no separate article argument.
    ''' </summary>
    Function Existencias(f As FiltroJunta) As List(Of ExistenciaJuntaDTO)

    ''' <summary>
    ''' The article goes apart from FiltroJunta, so the price series follows one article even when
    ''' the filter holds more.
    ''' </summary>
    Function PreciosPorMes(f As FiltroJunta, articulo As String) As List(Of PrecioMesJuntaDTO)

End Interface
