' Defines a fixed catalog of WhatsApp notification events, loads it into wha_eventos, and reads
' and writes each company's settings for those events. Catalogo builds the catalog in memory
' through Agregar. SembrarCatalogo upserts each entry by codigo and then sets vigente so that
' codes dropped from the list stay in the table but are marked as not current. ObtenerConfigurado
' and ListarParaConfigurar left-join the per-company row in wha_eventos_config and fall back to
' catalog defaults when it is missing. GuardarConfiguracion and ActivarModulo upsert that row on
' (empresa_id, evento_codigo). SembrarCatalogo, ObtenerConfigurado and LeerTarifas use a
' connection the caller has already opened, while the other methods open their own through
' Conexion.ObtenerConexion.
Imports System.Data.Common
Imports Npgsql

Public Module WhatsAppEventosPos

    ' ============================================================
    '   WHATSAPP EVENTOS - fabrica de eventos y matriz
    '
    ' El mapa de donde, como y cuando cada proceso del sistema le
    ' habla al cliente por WhatsApp. Cada evento es el punto del
    ' sistema donde pasa un hecho que le importa al cliente
    ' final: se vendio, se facturo, se le vencio un documento,
    ' salio su pedido. Ahi, y solo ahi, se envia el aviso.
    '
    '   * Catalogo fijo: lo siembra SembrarCatalogo y vive en la
    '     tabla wha_eventos. La empresa no crea eventos, solo los
    '     configura.
    '   * Una configuracion por empresa: activo, plantilla,
    '     anticipacion en dias y hora.
    '   * Ligado a los modulos activos: cada evento pertenece
    '     a un modulo; si ese modulo no esta licenciado el
    '     evento no opera (aqui solo se informa en pantalla).
    ' ============================================================

    ' ---- catalogo fijo (fabrica) ----------------------------------

    Public Structure EventoFabrica
        ''' <summary>
        ''' Key of the event. SembrarCatalogo upserts on this column, so if two Agregar calls used
        ''' the same code, the later one in Catalogo would overwrite the earlier row on every seed.
        ''' </summary>
        Public Codigo As String
        ''' <summary>
        ''' Matched exactly against sis_modulos.codigo for the license flag and against the argument
        ''' of ActivarModulo. It is independent of Grupo: the two MKT_ events belong to module
        ''' VENTAS even though they are shown under "Promociones", so switching VENTAS on or off
        ''' also switches them.
        ''' </summary>
        Public Modulo As String
        ''' <summary>
        ''' Display heading only. ListarParaConfigurar sorts by this column and then by Nombre.
        ''' </summary>
        Public Grupo As String
        Public Nombre As String
        Public Descripcion As String
        ''' <summary>
        ''' The catalog uses CLIENTE, PROVEEDOR, USUARIO and EMPLEADO. Nothing in this module checks
        ''' the value.
        ''' </summary>
        Public DestinatarioTipo As String
        ''' <summary>
        ''' Used as the key into the rate table from LeerTarifas. The catalog uses UTILITY,
        ''' MARKETING and AUTHENTICATION, and SIS_AUTORIZACION is the only AUTHENTICATION entry.
        ''' </summary>
        Public CategoriaMeta As String
        ''' <summary>
        ''' Matched by code against wha_plantillas.codigo. The template id is resolved at read time,
        ''' so no id is stored in wha_eventos.
        ''' </summary>
        Public PlantillaCodigo As String
        ''' <summary>
        ''' The catalog uses values from 1 to 9. It is read straight from wha_eventos, and
        ''' GuardarConfiguracion never writes it, so a company cannot override it.
        ''' </summary>
        Public Prioridad As Integer
        ''' <summary>
        ''' Used as the active flag whenever a company has no wha_eventos_config row for the event.
        ''' After ActivarModulo or GuardarConfiguracion has run, the stored activo value replaces
        ''' it.
        ''' </summary>
        Public NaceEncendido As Boolean
    End Structure

    ''' <summary>
    ''' Builds a new list on every call. Order only matters for readability, because the screen
    ''' sorts in SQL. SembrarCatalogo calls this three times, so all three calls see the same set of
    ''' codes.
    ''' </summary>
    Public Function Catalogo() As List(Of EventoFabrica)
        Dim l As New List(Of EventoFabrica)
        ' ---- VENTAS ----
        Agregar(l, "VEN_TICKET", "VENTAS", "Ventas",
            "Ticket de la venta", "Le manda al cliente el detalle de lo que se llevo, al cerrar la venta.",
            "CLIENTE", "UTILITY", "ticket_venta", 4, False)
        Agregar(l, "VEN_COTIZACION", "VENTAS_DOC", "Ventas",
            "Cotizacion enviada", "Manda la cotizacion en PDF en cuanto se guarda.",
            "CLIENTE", "UTILITY", "cotizacion", 4, False)
        Agregar(l, "VEN_PEDIDO_CONFIRMADO", "VENTAS_DOC", "Ventas",
            "Confirmacion de pedido", "Confirma al cliente que su pedido quedo capturado, con folio e importe.",
            "CLIENTE", "UTILITY", "pedido_confirmado", 6, True)
        Agregar(l, "VEN_PEDIDO_LISTO", "VENTAS_DOC", "Ventas",
            "Pedido listo para recoger", "Avisa cuando el pedido quedo surtido y esta listo en el anden.",
            "CLIENTE", "UTILITY", "pedido_listo", 6, True)
        Agregar(l, "VEN_REMISION", "VENTAS_DOC", "Ventas",
            "Remision emitida", "Manda la remision al cliente al emitirla.",
            "CLIENTE", "UTILITY", "remision", 4, False)
        Agregar(l, "VEN_DEVOLUCION", "VENTAS", "Ventas",
            "Devolucion aplicada", "Confirma al cliente la devolucion y el importe a su favor.",
            "CLIENTE", "UTILITY", "devolucion", 5, False)

        ' ---- FISCAL ----
        Agregar(l, "FIS_FACTURA", "FACT_ELECTRONICA", "Fiscal",
            "Factura timbrada (PDF y XML)", "Manda el CFDI al cliente en cuanto se timbra. Es el evento que mas se pide.",
            "CLIENTE", "UTILITY", "factura_timbrada", 7, True)
        Agregar(l, "FIS_FACTURA_SOLICITUD", "FACT_ELECTRONICA", "Fiscal",
            "Respuesta a solicitud de factura", "Contesta al cliente de mostrador que pidio su factura por WhatsApp.",
            "CLIENTE", "UTILITY", "factura_solicitud", 8, True)
        Agregar(l, "FIS_CANCELACION", "FACT_ELECTRONICA", "Fiscal",
            "Aviso de cancelacion de CFDI", "Avisa que un comprobante se cancelo, con el motivo.",
            "CLIENTE", "UTILITY", "cfdi_cancelado", 7, True)
        Agregar(l, "FIS_COMPLEMENTO_PAGO", "FACT_ELECTRONICA", "Fiscal",
            "Complemento de pago", "Manda el complemento al aplicar un cobro a una factura fiscal.",
            "CLIENTE", "UTILITY", "complemento_pago", 5, False)

        ' ---- CUENTAS POR COBRAR ----
        Agregar(l, "CXC_PROXIMO_VENCER", "CXC", "Cobranza",
            "Aviso de vencimiento proximo", "Recuerda el documento antes de que venza. Los dias se configuran aqui mismo.",
            "CLIENTE", "UTILITY", "cxc_por_vencer", 6, True)
        Agregar(l, "CXC_VENCIDO", "CXC", "Cobranza",
            "Documento vencido", "Cobranza atrasada: el aviso mas rentable del canal, a un centavo de dolar.",
            "CLIENTE", "UTILITY", "cxc_vencido", 7, True)
        Agregar(l, "CXC_ESTADO_CUENTA", "CXC", "Cobranza",
            "Estado de cuenta", "Manda el estado de cuenta completo del cliente, en PDF.",
            "CLIENTE", "UTILITY", "cxc_estado_cuenta", 4, False)
        Agregar(l, "CXC_PAGO_RECIBIDO", "CXC", "Cobranza",
            "Confirmacion de pago recibido", "Acusa el pago en cuanto se aplica. Evita la llamada de '¿ya les llego?'.",
            "CLIENTE", "UTILITY", "cxc_pago_recibido", 6, True)
        Agregar(l, "CXC_LIMITE_CREDITO", "CXC", "Cobranza",
            "Aviso de limite de credito", "Avisa al cliente que su credito quedo topado antes de que lo rechacen en caja.",
            "CLIENTE", "UTILITY", "cxc_limite", 5, False)

        ' ---- CUENTAS POR PAGAR ----
        Agregar(l, "CXP_ORDEN_COMPRA", "CXP", "Compras",
            "Orden de compra al proveedor", "Manda la orden al proveedor en cuanto se autoriza.",
            "PROVEEDOR", "UTILITY", "orden_compra", 5, False)
        Agregar(l, "CXP_PAGO_PROGRAMADO", "CXP", "Compras",
            "Aviso de pago programado", "Le dice al proveedor que dia se le va a pagar.",
            "PROVEEDOR", "UTILITY", "pago_programado", 4, False)
        Agregar(l, "CXP_PAGO_REALIZADO", "CXP", "Compras",
            "Comprobante de pago", "Manda el comprobante al proveedor al liberar el pago.",
            "PROVEEDOR", "UTILITY", "pago_realizado", 5, False)

        ' ---- INVENTARIOS ----
        Agregar(l, "INV_BAJO_MINIMO", "INV_BASICO", "Inventarios",
            "Articulo bajo el minimo", "Le avisa al encargado de compras que un articulo llego a su punto de reorden.",
            "USUARIO", "UTILITY", "inv_bajo_minimo", 5, False)
        Agregar(l, "INV_AJUSTE", "INV_BASICO", "Inventarios",
            "Ajuste de existencia autorizado", "Deja rastro fuera del sistema de un ajuste que movio inventario.",
            "USUARIO", "UTILITY", "inv_ajuste", 4, False)
        Agregar(l, "INVF_CONTEO_ASIGNADO", "INV_FISICO", "Inventario fisico",
            "Conteo asignado", "Le manda al contador la zona que le toca y el enlace del conteo.",
            "USUARIO", "UTILITY", "conteo_asignado", 5, False)
        Agregar(l, "INVF_DIFERENCIA", "INV_FISICO", "Inventario fisico",
            "Diferencia de conteo", "Avisa al encargado cuando un conteo sale fuera de tolerancia.",
            "USUARIO", "UTILITY", "conteo_diferencia", 5, False)

        ' ---- TRASPASOS ----
        Agregar(l, "TRA_SOLICITUD", "TRASPASOS", "Traspasos",
            "Solicitud de traspaso", "Avisa a la sucursal que le estan pidiendo mercancia.",
            "USUARIO", "UTILITY", "traspaso_solicitud", 5, False)
        Agregar(l, "TRA_SURTIDO", "TRASPASOS", "Traspasos",
            "Traspaso surtido / en camino", "Avisa que el traspaso salio, para que lo esperen.",
            "USUARIO", "UTILITY", "traspaso_surtido", 5, False)
        Agregar(l, "TRA_RECIBIDO", "TRASPASOS", "Traspasos",
            "Traspaso recibido", "Cierra el circuito: confirma a quien lo mando que ya llego.",
            "USUARIO", "UTILITY", "traspaso_recibido", 4, False)

        ' ---- LOGISTICA (traslados + flotilla) ----
        Agregar(l, "LOG_EMBARQUE_SALIDA", "LOGISTICA", "Logistica",
            "Embarque en camino", "Le dice al cliente que su mercancia salio, con la unidad y el chofer.",
            "CLIENTE", "UTILITY", "embarque_salida", 6, True)
        Agregar(l, "LOG_EMBARQUE_ENTREGA", "LOGISTICA", "Logistica",
            "Entrega realizada", "Confirma la entrega con fecha y quien recibio.",
            "CLIENTE", "UTILITY", "embarque_entrega", 5, False)
        Agregar(l, "LOG_ORDEN_TALLER", "LOGISTICA", "Logistica",
            "Orden de taller", "Avisa al responsable de la unidad que entro o salio del taller.",
            "USUARIO", "UTILITY", "orden_taller", 4, False)
        Agregar(l, "LOG_DOCUMENTO_VENCE", "LOGISTICA", "Logistica",
            "Documento de la unidad por vencer", "Verificacion, seguro o permiso proximos a vencer.",
            "USUARIO", "UTILITY", "unidad_documento_vence", 5, False)

        ' ---- PRODUCCION ----
        Agregar(l, "PRO_ORDEN_LIBERADA", "PRODUCCION", "Produccion",
            "Orden de produccion liberada", "Avisa a planta que hay orden nueva que correr.",
            "USUARIO", "UTILITY", "orden_produccion", 4, False)
        Agregar(l, "PRO_ORDEN_TERMINADA", "PRODUCCION", "Produccion",
            "Orden de produccion terminada", "Avisa que el producto terminado ya entro a inventario.",
            "USUARIO", "UTILITY", "orden_produccion_fin", 4, False)
        Agregar(l, "MAQ_ENVIO_MATERIAL", "MAQUILA", "Maquila",
            "Material enviado al maquilador", "Deja constancia de lo que salio a maquila, al maquilador.",
            "PROVEEDOR", "UTILITY", "maquila_envio", 5, False)
        Agregar(l, "MAQ_RECEPCION", "MAQUILA", "Maquila",
            "Recepcion de maquila", "Confirma al maquilador lo que se le recibio.",
            "PROVEEDOR", "UTILITY", "maquila_recepcion", 4, False)

        ' ---- TESORERIA ----
        Agregar(l, "TES_ARQUEO_DIFERENCIA", "TESORERIA", "Tesoreria",
            "Diferencia en arqueo", "Avisa a direccion cuando un arqueo sale descuadrado.",
            "USUARIO", "UTILITY", "arqueo_diferencia", 7, False)
        Agregar(l, "TES_CORTE_CAJA", "TESORERIA", "Tesoreria",
            "Corte de caja del dia", "Manda el resumen del corte a quien lo tiene que ver.",
            "USUARIO", "UTILITY", "corte_caja", 4, False)

        ' ---- NOMINA ----
        Agregar(l, "NOM_RECIBO", "NOMINA", "Nomina",
            "Recibo de nomina", "Manda el recibo al empleado. Ojo: es dato personal, se enciende a proposito.",
            "EMPLEADO", "UTILITY", "recibo_nomina", 5, False)
        Agregar(l, "NOM_PAGO", "NOMINA", "Nomina",
            "Aviso de pago de nomina", "Avisa que ya se deposito, sin decir el importe.",
            "EMPLEADO", "UTILITY", "pago_nomina", 4, False)

        ' ---- CHECADORES ----
        Agregar(l, "CHK_FALTA", "CHECADORES", "Asistencia",
            "Falta o retardo registrado", "Le avisa al empleado el mismo dia, no en la quincena cuando ya no se puede aclarar.",
            "EMPLEADO", "UTILITY", "asistencia_incidencia", 4, False)
        Agregar(l, "CHK_SIN_CHECAR", "CHECADORES", "Asistencia",
            "No registro su salida", "Recordatorio de checada faltante antes de que se convierta en una aclaracion.",
            "EMPLEADO", "UTILITY", "asistencia_sin_checar", 4, False)

        ' ---- RECURSOS HUMANOS ----
        Agregar(l, "RH_SOLICITUD_RESUELTA", "RECURSOS_HUMANOS", "Recursos Humanos",
            "Solicitud resuelta", "Contesta al empleado su solicitud de vacaciones, permiso o constancia.",
            "EMPLEADO", "UTILITY", "rh_solicitud", 5, False)
        Agregar(l, "RH_DOCUMENTO_VENCE", "RECURSOS_HUMANOS", "Recursos Humanos",
            "Documento del expediente por vencer", "Licencia, examen medico o curso proximos a vencer.",
            "EMPLEADO", "UTILITY", "rh_documento_vence", 4, False)
        Agregar(l, "RH_CUMPLEANOS", "RECURSOS_HUMANOS", "Recursos Humanos",
            "Felicitacion de cumpleanos", "Lo unico del catalogo que Meta cobra como MARKETING: no sigue a ninguna accion del empleado.",
            "EMPLEADO", "MARKETING", "rh_cumpleanos", 1, False)

        ' ---- SISTEMA ----
        Agregar(l, "SIS_AUTORIZACION", "SISTEMA", "Sistema",
            "Solicitud de autorizacion", "Le llega al supervisor la solicitud de un candado, con su codigo. Categoria AUTHENTICATION.",
            "USUARIO", "AUTHENTICATION", "autorizacion_solicitud", 9, False)
        Agregar(l, "SIS_AUTORIZACION_RESUELTA", "SISTEMA", "Sistema",
            "Autorizacion resuelta", "Le contesta a quien la pidio si se aprobo o se nego.",
            "USUARIO", "UTILITY", "autorizacion_resuelta", 9, False)
        Agregar(l, "SIS_ALERTA", "SISTEMA", "Sistema",
            "Alerta del sistema", "Respaldo fallido, servicio caido, sincronizacion detenida.",
            "USUARIO", "UTILITY", "alerta_sistema", 8, False)

        ' ---- MARKETING ----
        Agregar(l, "MKT_PROMOCION", "VENTAS", "Promociones",
            "Promocion vigente", "Difunde una promocion. Cuesta ~4x lo que un aviso y arriesga la calidad del numero.",
            "CLIENTE", "MARKETING", "promocion", 1, False)
        Agregar(l, "MKT_REACTIVACION", "VENTAS", "Promociones",
            "Cliente sin comprar", "Contacta a quien no compra desde hace N dias. Los dias se configuran aqui.",
            "CLIENTE", "MARKETING", "reactivacion", 1, False)
        Return l
    End Function

    ''' <summary>
    ''' Fills an EventoFabrica from positional arguments. The seven string parameters share one
    ''' type, so swapping two of them in a call compiles without error and seeds the wrong column.
    ''' </summary>
    Private Sub Agregar(l As List(Of EventoFabrica), codigo As String, modulo As String, grupo As String,
                        nombre As String, descripcion As String, destinatario As String, categoria As String,
                        plantilla As String, prioridad As Integer, naceEncendido As Boolean)
        l.Add(New EventoFabrica With {.Codigo = codigo, .Modulo = modulo, .Grupo = grupo,
                                      .Nombre = nombre, .Descripcion = descripcion,
                                      .DestinatarioTipo = destinatario, .CategoriaMeta = categoria,
                                      .PlantillaCodigo = plantilla, .Prioridad = prioridad,
                                      .NaceEncendido = naceEncendido})
    End Sub

    ' ---- siembra -------------------------------------------------

    Public Sub SembrarCatalogo(cn As NpgsqlConnection)
        ' One round trip per event, with no transaction opened here. If the caller passes no
        ' transaction and a later insert fails, the earlier rows are already written and the
        ' vigente updates below never run.
        For Each e In Catalogo()
            ' The ON CONFLICT clause turns a reseed into a refresh of every descriptive column. It
            ' leaves vigente untouched, so a newly inserted code only becomes current through the
            ' ANY update further down.
            Using cmd As New NpgsqlCommand("INSERT INTO wha_eventos (codigo, modulo, grupo, nombre, descripcion, " &
                                           "destinatario_tipo, categoria_meta, plantilla_codigo, prioridad, nace_encendido) " &
                                           "VALUES (@c,@m,@g,@n,@d,@dt,@cm,@p,@pr,@ne) " &
                                           "ON CONFLICT (codigo) DO UPDATE SET modulo=@m, grupo=@g, nombre=@n, " &
                                           "descripcion=@d, destinatario_tipo=@dt, categoria_meta=@cm, " &
                                           "plantilla_codigo=@p, prioridad=@pr, nace_encendido=@ne, " &
                                           "updated_at=CURRENT_TIMESTAMP", cn)
                cmd.Parameters.AddWithValue("@c", e.Codigo)
                cmd.Parameters.AddWithValue("@m", e.Modulo)
                cmd.Parameters.AddWithValue("@g", e.Grupo)
                cmd.Parameters.AddWithValue("@n", e.Nombre)
                cmd.Parameters.AddWithValue("@d", e.Descripcion)
                cmd.Parameters.AddWithValue("@dt", e.DestinatarioTipo)
                cmd.Parameters.AddWithValue("@cm", e.CategoriaMeta)
                cmd.Parameters.AddWithValue("@p", e.PlantillaCodigo)
                cmd.Parameters.AddWithValue("@pr", e.Prioridad)
                cmd.Parameters.AddWithValue("@ne", e.NaceEncendido)
                cmd.ExecuteNonQuery()
            End Using
        Next
        ' Retirar de vigencia lo que se quito del catalogo, pero
        ' sin borrarlo: su consumo de meses pasados seguiria en wha_cola
        Using cmd As New NpgsqlCommand("UPDATE wha_eventos SET vigente=false WHERE codigo <> ALL(@vig)", cn)
            ' The code array is bound as a PostgreSQL text array. "<> ALL" is true only when a
            ' row's codigo differs from every element, so it matches exactly the codes no longer
            ' in Catalogo.
            cmd.Parameters.AddWithValue("@vig", Catalogo().Select(Function(x) x.Codigo).ToArray())
            cmd.ExecuteNonQuery()
        End Using
        ' Marks every catalog code as current. This covers rows inserted just above and codes that
        ' were retired by an earlier seed and have since come back into the list.
        Using cmd As New NpgsqlCommand("UPDATE wha_eventos SET vigente=true WHERE codigo = ANY(@vig)", cn)
            cmd.Parameters.AddWithValue("@vig", Catalogo().Select(Function(x) x.Codigo).ToArray())
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' ---- configuracion por empresa -------------------------------

    Public Class EventoConfiguradoDTO
        ''' <summary>
        ''' Empty until ObtenerConfigurado fills it from wha_eventos.codigo.
        ''' </summary>
        Public Property Codigo As String = ""
        Public Property Activo As Boolean
        ''' <summary>
        ''' 0 means that neither the company configuration nor any company or global template with
        ''' the event's code was found.
        ''' </summary>
        Public Property PlantillaId As Integer
        Public Property Prioridad As Integer
        ''' <summary>
        ''' Both fall back to the query defaults, 0 days and hour 10, when the company has no
        ''' configuration row or the column is NULL.
        ''' </summary>
        Public Property DiasOffset As Integer
        Public Property HoraEnvio As Integer
        Public Property AdjuntarPdf As Boolean
        Public Property AdjuntarXml As Boolean
    End Class

    ''' <summary>Lo que el disparador necesita saber de un evento:
    ''' si esta prendido y con que plantilla/prioridad/offset se envia.
    ''' La plantilla puede llegar solo con la configuracion de la
    ''' empresa o tomarse del global. Nothing si no aplica.</summary>
    Public Function ObtenerConfigurado(cn As NpgsqlConnection, empresaId As Integer,
                                       codigo As String) As EventoConfiguradoDTO
        ' Each COALESCE prefers the company's wha_eventos_config value and otherwise uses the
        ' catalog or a fixed default. For the template, the subquery keeps templates with the
        ' catalog code that belong to this company or are global, and "ORDER BY empresa_id NULLS
        ' LAST LIMIT 1" ranks the company's own template first. For example, if company 5 has id
        ' 42 and a global template with the same code has id 7, the result is 42. An explicit
        ' c.plantilla_id always wins, and 0 is returned when nothing matches.
        Using cmd As New NpgsqlCommand("SELECT e.codigo, COALESCE(c.activo, e.nace_encendido), " &
                                       "COALESCE(c.plantilla_id, (SELECT p.id FROM wha_plantillas p " &
                                       "WHERE p.codigo=e.plantilla_codigo " &
                                       "  AND (p.empresa_id=@e OR p.empresa_id IS NULL) " &
                                       "ORDER BY p.empresa_id NULLS LAST LIMIT 1), 0), " &
                                       "e.prioridad, COALESCE(c.dias_offset,0), COALESCE(c.hora_envio,10), " &
                                       "COALESCE(c.adjuntar_pdf,false), COALESCE(c.adjuntar_xml,false) " &
                                       "FROM wha_eventos e " &
                                       "LEFT JOIN wha_eventos_config c ON c.evento_codigo=e.codigo AND c.empresa_id=@e " &
                                       "WHERE e.codigo=@c AND e.vigente=true", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.Parameters.AddWithValue("@c", codigo)
            Using dr = cmd.ExecuteReader()
                ' Nothing is returned only when the code is unknown or the event is no longer
                ' vigente. A switched-off event still returns a DTO with Activo = False, so the
                ' caller has to test Activo itself.
                If Not dr.Read() Then Return Nothing
                ' Convert.ToBoolean and Convert.ToInt32 are applied to GetValue for the COALESCE
                ' columns so the mapping does not depend on the exact type the database returns.
                ' GetInt32 on columns 3 to 5 assumes those are integer columns.
                Return New EventoConfiguradoDTO With {
                    .Codigo = dr.GetString(0), .Activo = Convert.ToBoolean(dr.GetValue(1)),
                    .PlantillaId = Convert.ToInt32(dr.GetValue(2)), .Prioridad = dr.GetInt32(3),
                    .DiasOffset = dr.GetInt32(4), .HoraEnvio = dr.GetInt32(5),
                    .AdjuntarPdf = Convert.ToBoolean(dr.GetValue(6)), .AdjuntarXml = Convert.ToBoolean(dr.GetValue(7))}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' One row of the configuration screen. It combines catalog fields, the company's settings, the
    ''' module license flag, the unit rate and this month's usage from wha_cola.
    ''' </summary>
    Public Class EventoDTO
        Public Property Codigo As String = ""
        Public Property Modulo As String = ""
        Public Property ModuloNombre As String = ""
        Public Property Grupo As String = ""
        Public Property Nombre As String = ""
        Public Property Descripcion As String = ""
        Public Property DestinatarioTipo As String = ""
        Public Property CategoriaMeta As String = ""
        Public Property Prioridad As Integer
        Public Property Activo As Boolean
        Public Property PlantillaId As Integer
        Public Property PlantillaCodigo As String = ""
        Public Property PlantillaNombre As String = ""
        Public Property DiasOffset As Integer
        ''' <summary>
        ''' The default of 10 matches the SQL fallback, so a fresh DTO and a company with no
        ''' configuration row agree on the hour.
        ''' </summary>
        Public Property HoraEnvio As Integer = 10
        Public Property AdjuntarPdf As Boolean
        Public Property AdjuntarXml As Boolean
        ''' <summary>
        ''' The query always overwrites this with COALESCE(m.activo, false). An event whose module
        ''' has no sis_modulos row therefore shows as not licensed, despite the default of True.
        ''' </summary>
        Public Property ModuloLicenciado As Boolean = True
        ''' <summary>Costo unitario de su categoria (tarifa MX).</summary>
        Public Property CostoUnitario As Decimal
        ' ---- consumo del mes
        Public Property EnviadosMes As Integer
        ''' <summary>
        ''' Sum of wha_cola.costo for this company and event since midnight on the first day of the
        ''' current month, and 0 when there were no sends.
        ''' </summary>
        Public Property CostoMes As Decimal
    End Class

    ''' <summary>Tarifas por categoria en MXN, de la tabla wha_tarifas.</summary>
    Public Function LeerTarifas(cn As NpgsqlConnection) As Dictionary(Of String, Decimal)
        ' The case-insensitive comparer lets a category stored as "utility" still match the
        ' catalog's "UTILITY".
        Dim t As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
        ' Any error while reading, such as a missing table, is swallowed. The method then returns
        ' whatever had been loaded so far, possibly nothing, and every CostoUnitario in
        ' ListarParaConfigurar becomes 0.
        Try
            Using cmd As New NpgsqlCommand("SELECT categoria, costo FROM wha_tarifas WHERE pais='MX'", cn)
                Using dr = cmd.ExecuteReader()
                    Do While dr.Read()
                        ' If the table has several rows for the same category, the last one read
                        ' wins.
                        t(dr.GetString(0)) = dr.GetDecimal(1)
                    Loop
                End Using
            End Using
        Catch
        End Try
        Return t
    End Function

    ''' <summary>Catalogo + mapa maestro en un solo paso, en el orden de
    '''  la matriz: grupo y despues nombre. Es lo que lee la pantalla
    '''  de configuracion.</summary>
    Public Function ListarParaConfigurar(empresaId As Integer) As List(Of EventoDTO)
        Dim l As New List(Of EventoDTO)
        ' This method owns its connection, so it opens one and closes it when the Using block
        ' ends.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The rates are read first, on the same connection, because Npgsql allows only one
            ' open data reader per connection. Calling LeerTarifas inside the loop below would
            ' fail while the main reader is still open.
            Dim tarifas = LeerTarifas(cn)
            ' Uses the same fallbacks as ObtenerConfigurado and adds three things: the license
            ' flag from sis_modulos, the count and cost of rows in wha_cola whose enviado_at is on
            ' or after the first of the month (rows with NULL enviado_at are not counted), and the
            ' name of the global template carrying the catalog code. That name is looked up
            ' separately from the id resolved in column 9, so a company override of PlantillaId
            ' does not change PlantillaNombre.
            Using cmd As New NpgsqlCommand("SELECT e.codigo, e.modulo, e.grupo, e.nombre, e.descripcion, " &
                                           "e.destinatario_tipo, e.categoria_meta, e.prioridad, " &
                                           "COALESCE(c.activo, e.nace_encendido), " &
                                           "COALESCE(c.plantilla_id, (SELECT p.id FROM wha_plantillas p " &
                                           "WHERE p.codigo=e.plantilla_codigo " &
                                           "  AND (p.empresa_id=@e OR p.empresa_id IS NULL) " &
                                           "ORDER BY p.empresa_id NULLS LAST LIMIT 1), 0), " &
                                           "e.plantilla_codigo, " &
                                           "COALESCE(c.dias_offset,0), COALESCE(c.hora_envio,10), " &
                                           "COALESCE(c.adjuntar_pdf,false), COALESCE(c.adjuntar_xml,false), " &
                                           "COALESCE(m.activo, false), " &
                                           "(SELECT COUNT(*) FROM wha_cola q WHERE q.empresa_id=@e AND q.evento_codigo=e.codigo " &
                                           "  AND q.enviado_at >= date_trunc('month', CURRENT_DATE)), " &
                                           "(SELECT COALESCE(SUM(q.costo),0) FROM wha_cola q WHERE q.empresa_id=@e AND q.evento_codigo=e.codigo " &
                                           "  AND q.enviado_at >= date_trunc('month', CURRENT_DATE)), " &
                                           "COALESCE(pl.nombre,'') " &
                                           "FROM wha_eventos e " &
                                           "LEFT JOIN wha_eventos_config c ON c.evento_codigo=e.codigo AND c.empresa_id=@e " &
                                           "LEFT JOIN sis_modulos m ON m.codigo=e.modulo " &
                                           "LEFT JOIN wha_plantillas pl ON pl.codigo=e.plantilla_codigo AND pl.empresa_id IS NULL " &
                                           "WHERE e.vigente=true " &
                                           "ORDER BY e.grupo, e.nombre", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr = cmd.ExecuteReader()
                    Do While dr.Read()
                        Dim cat = dr.GetString(6)
                        ' If the category has no rate, TryGetValue leaves c at 0. For example,
                        ' with no MARKETING row in wha_tarifas, RH_CUMPLEANOS shows a unit cost of
                        ' 0.
                        Dim c As Decimal
                        c = 0D
                        tarifas.TryGetValue(cat, c)
                        ' Reads by ordinal, so each index must match its position in the SELECT
                        ' list, and adding or moving a column shifts every later index. COUNT(*)
                        ' comes back as a 64-bit integer and SUM as numeric, which is why columns
                        ' 16 and 17 go through Convert instead of GetInt32 or GetDecimal.
                        l.Add(New EventoDTO With {
                            .Codigo = dr.GetString(0), .Modulo = dr.GetString(1),
                            .Grupo = dr.GetString(2), .Nombre = dr.GetString(3),
                            .Descripcion = dr.GetString(4), .DestinatarioTipo = dr.GetString(5),
                            .CategoriaMeta = cat, .Prioridad = dr.GetInt32(7),
                            .Activo = Convert.ToBoolean(dr.GetValue(8)), .PlantillaId = Convert.ToInt32(dr.GetValue(9)),
                            .PlantillaCodigo = dr.GetString(10),
                            .DiasOffset = dr.GetInt32(11), .HoraEnvio = dr.GetInt32(12),
                            .AdjuntarPdf = Convert.ToBoolean(dr.GetValue(13)), .AdjuntarXml = Convert.ToBoolean(dr.GetValue(14)),
                            .ModuloLicenciado = Convert.ToBoolean(dr.GetValue(15)),
                            .EnviadosMes = Convert.ToInt32(dr.GetValue(16)), .CostoMes = Convert.ToDecimal(dr.GetValue(17)),
                            .PlantillaNombre = dr.GetString(18), .CostoUnitario = c})
                    Loop
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>
    ''' Upserts the company's row on (empresa_id, evento_codigo). Only activo, template, offset,
    ''' hour and the two attachment flags are written, and the catalog fields in dto, including
    ''' Prioridad, are ignored. The hour is clamped before it is stored, so 25 is saved as 23 and -3
    ''' as 0. DiasOffset is stored exactly as given.
    ''' </summary>
    Public Sub GuardarConfiguracion(empresaId As Integer, dto As EventoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("INSERT INTO wha_eventos_config " &
                                           "(empresa_id, evento_codigo, activo, plantilla_id, dias_offset, " &
                                           "hora_envio, adjuntar_pdf, adjuntar_xml) " &
                                           "VALUES (@e,@c,@a,@p,@d,@h,@pdf,@xml) " &
                                           "ON CONFLICT (empresa_id, evento_codigo) DO UPDATE SET " &
                                           "activo=@a, plantilla_id=@p, dias_offset=@d, hora_envio=@h, " &
                                           "adjuntar_pdf=@pdf, adjuntar_xml=@xml, " &
                                           "updated_at=CURRENT_TIMESTAMP", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@c", dto.Codigo)
                cmd.Parameters.AddWithValue("@a", dto.Activo)
                ' A PlantillaId of 0 or less is stored as NULL rather than 0. Later reads then
                ' fall back again to the template lookup by code instead of pointing at a
                ' non-existent id.
                If dto.PlantillaId > 0 Then
                    cmd.Parameters.AddWithValue("@p", dto.PlantillaId)
                Else
                    cmd.Parameters.AddWithValue("@p", DBNull.Value)
                End If
                cmd.Parameters.AddWithValue("@d", dto.DiasOffset)
                ' la hora en que sale el aviso; fuera de 0-23 no hay dia que la cumpla
                cmd.Parameters.AddWithValue("@h", Math.Max(0, Math.Min(23, dto.HoraEnvio)))
                cmd.Parameters.AddWithValue("@pdf", dto.AdjuntarPdf)
                cmd.Parameters.AddWithValue("@xml", dto.AdjuntarXml)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Enciende o apaga, de golpe, todos los eventos de un
    ''' modulo: "si hoy activo Ventas Y Documentos, prendo los de
    ''' ventas y de documentos". En eventos_config, no en sis_modulos
    ''' (que es la licencia). Regresa cuantos cambio.</summary>
    Public Function ActivarModulo(empresaId As Integer, modulo As String, activo As Boolean) As Integer
        ' Counts the rows the upserts report, not the events whose state actually changed.
        Dim n As Integer = 0
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim codigos As New List(Of String)
            ' Only current events whose modulo matches exactly are touched. Because the MKT_
            ' events are under VENTAS, switching VENTAS also switches the promotions.
            Using cmd As New NpgsqlCommand("SELECT codigo FROM wha_eventos WHERE modulo=@m AND vigente=true", cn)
                cmd.Parameters.AddWithValue("@m", modulo)
                Using dr = cmd.ExecuteReader()
                    Do While dr.Read()
                        codigos.Add(dr.GetString(0))
                    Loop
                End Using
            End Using
            ' One statement per code, with no transaction. If an upsert throws, the rows already
            ' written stay changed, the exception propagates, and no bitacora entry is written.
            For Each c In codigos
                ' A new row sets only activo, and the other columns take whatever defaults the
                ' table defines. An existing row keeps its template, offset, hour and attachment
                ' flags.
                Using cmd As New NpgsqlCommand("INSERT INTO wha_eventos_config (empresa_id, evento_codigo, activo) " &
                                               "VALUES (@e,@c,@a) ON CONFLICT (empresa_id, evento_codigo) DO UPDATE SET " &
                                               "activo=@a, updated_at=CURRENT_TIMESTAMP", cn)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    cmd.Parameters.AddWithValue("@c", c)
                    cmd.Parameters.AddWithValue("@a", activo)
                    ' In PostgreSQL, INSERT ... ON CONFLICT DO UPDATE reports one affected row
                    ' whether it inserted or updated. n therefore ends up as the number of codes
                    ' processed, even when an event already had the requested state.
                    n += cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        ' Runs after the connection has been closed, with record id 0 because the change spans
        ' several rows. It is written even when n is 0, for example for a module with no current
        ' events.
        Bitacora.RegistrarBitacora(If(activo, "ACTIVAR", "DESACTIVAR"), "wha_eventos_config", 0,
            "WhatsApp: modulo " & modulo & " -> " & If(activo, "encendido", "apagado") & " (" & n & " eventos)")
        Return n
    End Function

End Module
