''' <summary>Origen de una Carta Porte: de dónde se arrancan los datos del
''' traslado. Hoy <see cref="CartaPorteDesdeRemisiones"/>; mañana, talleres de
''' Pinturas (confección de cocinas, 3D) y muebles. Atrás, la preparación; ahí
''' deja de haber diferencias — la carta nace igual venga de donde venga.
''' 
''' Cada verticalización del Cerebro puede traer su propio origen; la marca y el
''' visor le hablan solo a este contrato, sin saber de dónde salen los datos.
''' Igual que IAdquirenteTerminal con las pinpads.
''' 
''' Regla: los datos salen SIEMPRE de la sucursal que emite el
''' embarque. Por eso el origen ofrece el «sucursal lógica» de la tienda que
''' representa; así, las remisiones y embarques a la vista son solo de esa
''' lógica. Un origen que no relaciona una sucursal por dato exacto opera con
''' su sucursal de configuración (va primero, es la activa).</summary>
Public Interface ICartaPorteOrigen
    ''' <summary>Nombre que ve el operador ("Remisiones").</summary>
    ReadOnly Property Nombre As String

    ''' <summary>Sucursal lógica del origen: la que emite los embarques de la
    ''' tienda que representa — copia del POS, isoladas. Se rechaza vacía.</summary>
    Function SucursalLogistica() As String

    ''' <summary>Algún embarque del origen por su folio. El origen coteja la
    ''' sucursal contra su <see cref="SucursalLogistica"/>. Nothing si el
    ''' origen no conoce el folio.</summary>
    Function Embarque(folio As String) As EmbarqueCartaPorteLeido

    ''' <summary>Datos de éxito de hoy pre-armados desde las remisiones de la
    ''' lista; mezcla sin romper pesos (manda el peso mayor).</summary>
    Function DeRemisiones(remisiones As IList(Of (Sucursal As String, Folio As String))) As EmbarqueCartaPorteLeido

    ''' <summary>Foto «lo que lleva hoy» de las remisiones de la hoja: una fila
    ''' por documento (Sucursal, Folio, Cliente, Nombre, Fecha,
    ''' Valor, Kilos) del listado de remisiones del módulo. Se sella en el
    ''' tramo al subirlo a Rastreo Peso.</summary>
    Function FotoRemisiones(remisiones As IList(Of (Sucursal As String, Folio As String))) _
        As List(Of (Sucursal As String, Folio As String, Cliente As String,
                    Nombre As String, Fecha As Nullable(Of Date),
                    Valor As Decimal, Kilos As Decimal))

    ''' <summary>El catálogo que ve el operador para armar el embarque: una
    ''' fila por remisión DISPONIBLE — aún no cargada a ningún embarque y de
    ''' hoy para atrás, no cada quién la resuelve distinto. Lista para pintar
    ''' como estaba la tabla vieja:
    ''' Sucursal, Remisión, Fecha, Neto, Kg Pes, Costo, Ton, Det (detalle!).
    ''' El origen restringe por su SucursalLogistica propia — el llamador no
    ''' pasa sucursal, porque no debe saber de dónde salen los datos.</summary>
    Function RemisionesDisponibles(filtro As String, dias As Integer,
                                   Optional soloPorEnviar As Boolean = False) As DataTable

    ''' <summary>Embarques del módulo en una ventana, desde la fuente TELTAREL que
    ''' necesite el origen (remisiones: la tabla canónica ya migrada — Embarques/
    ''' Embarques_Det de las bases isoladas). Una fila por embarque, incluidos los
    ''' anulados; lista para la tabla catálogo: Sucursal, Folio, Fecha, Placa,
    ''' Transportista (clave), Remisiones y TTP.</summary>
    Function Embarques(desde As Date, hasta As Date) As DataTable

    ''' <summary>Unidades transportes que conoce el origen, de su propia
    ''' fuente (remisiones: UnidadesTransportes), placa → clave.</summary>
    Function UnidadesPorPlaca() As Dictionary(Of String, String)

    ''' <summary>Operadores conocidos por RFC (sin sucursal) — gasolinera, talleres, etc.</summary>
    Function OperadoresPorRfc() As Dictionary(Of String, String)

    ''' <summary>Embarques con unidad en la ventana: (embarque, fecha, placa) — detsucursal
    ''' donde ocurra. Lectura suelta del galán canónico de operadores embarque×placa.</summary>
    Function EmbarquesPorPlaca(desde As Date, hasta As Date) As List(Of (Embarque As String, Fecha As Date, Placa As String))

    ''' <summary>Remisiones EN el Embarques_Det de un tramo — la relación es
    ''' Embarques_Det × Remisiones. RPALTA valida antes de grabar NADA: si el
    ''' tramo ya trajo remisiones, ahí se jala la lista y no se graba.</summary>
    Function RemisionesDeEmbarque(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                  embarqueId As Integer, tramoId As Integer) As List(Of (Sucursal As String, Folio As String))

    ''' <summary>¿Qué embarque del tramo expreso nos lleva esta remisión? El
    ''' tramo expreso (TI2=12) se aparta del rastreo completo por ser tan
    ''' chico — se manda por paquetería. La base crea UN embarque aparte para él
    ''' (mismas placas/chofer, TI2=12); los porteadores, fuente del origen,
    ''' solo dan ligas. Si una remisión es de expreso esta respuesta señala el
    ''' embarque; RPALTA se aborta antes de nacer y te manda al otro pirur.
    ''' En otro caso Nothing.</summary>
    Function EmbarqueQueLleva(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                              sucursal As String, folio As String, exceptoEmbarqueId As Integer) As Object

    ''' <summary>Liga una remisión EXISTENTE de su porteador (la fila de datos,
    ''' ya resuelta por el origen) a un embarque y tramo dado — grabar la copia
    ''' en Embarques_Det como un modelo (INSERT lista de columnas → stub → Peso
    ''' edt* AS…) y actualizar la fila de datos para que Rastreo Peso sepa.
    ''' El tramista lo llama sin saber de dónde salen los datos: el origen del
    ''' módulo está adentro de este contrato. Rutina en el origen para ahorrar
    ''' tres accesos al porteador desde el Cerebro.</summary>
    Sub LigarAEmbarque(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                       embarqueId As Integer,
                       r As (Sucursal As String, Folio As String, Cliente As String,
                             Nombre As String, Fecha As Nullable(Of Date),
                             Valor As Decimal, Kilos As Decimal),
                       usuarioId As Integer)

End Interface
