Imports Npgsql
Imports NpgsqlTypes

Partial Public Module CajaPos

    Partial Public Class CajeroPermitidoDTO
        Public Property Id As Integer
        Public Property Nombre As String = ""
    End Class

    ' ==================== Catalogo de Cajas =====================


    ''' <summary>
    ''' Crea o actualiza una caja. Valida que no se pueda desactivar una que
    ''' tenga turno abierto (el cierre obligado evita que el cajero quede sin
    ''' caja para operar y que el turno se pierda).
    ''' </summary>
    Public Function GuardarCaja(id As Integer, sucursalId As Integer, codigo As String, descripcion As String,
                                monedaId As Integer?, efectivoPermitido As Decimal, efectivoMinimo As Decimal, activo As Boolean,
                                aceptaCobranzaCxC As Boolean,
                                aceptaDevoluciones As Boolean, aceptaGastos As Boolean,
                                aceptaPagoProveedores As Boolean,
                                almacenId As Integer?,
                                usaBascula As Boolean, cobra As Boolean, vendeACredito As Boolean,
                                exigeAutorizacionCambioPrecio As Boolean,
                                recordatorioRetiroActivo As Boolean,
                                recordatorioRetiroMonto As Decimal,
                                recordatorioRetiroRestrictivo As Boolean,
                                pagareBeneficiario As String,
                                grupo As String, impresoraTickets As String,
                                Optional modoRapido As Boolean = False,
                                Optional soloEfectivo As Boolean = False,
                                Optional autoApertura As Boolean = False,
                                Optional autoCierre As Boolean = False,
                                Optional horaAutoCierre As TimeSpan? = Nothing,
                                Optional fondoFijo As Decimal = 0D,
                                Optional anchoTicket As Integer = 40,
                                Optional modoKiosco As Boolean = False,
                                Optional modulo As String = "",
                                Optional muestraReorden As Boolean? = Nothing,
                                Optional exigeCancelarMovimiento As Boolean? = Nothing,
                                Optional modoTickets As String = Nothing,
                                Optional equipoTurno As String = Nothing,
                                Optional aceptaMermas As Boolean = False,
                                Optional aceptaPrecioMargen As Boolean = False,
                                Optional pideSurtidor As Boolean? = Nothing,
                                Optional aceptaPrecios As Boolean? = Nothing,
                                Optional aceptaCompras As Boolean? = Nothing,
                                Optional compraTipo As String = Nothing,
                                Optional muestraExistencia As Boolean? = Nothing,
                                Optional muestraEsperadoCierre As Boolean? = Nothing,
                                Optional formatoFactura As String = Nothing) As (Id As Integer, DuplicadoReactivar As Boolean)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' An id of 0 takes the INSERT path; any other value runs the UPDATE, and an id with no
            ' row simply affects nothing.
            Dim esNueva = (id = 0)

            ' Cada caja pertenece a un almacén. Si el form no manda uno explícito,
            ' resolver al almacén principal de la sucursal. Si la sucursal no tiene
            ' almacén activo, no hay dónde guardar la caja: ventas y compras de esa
            ' caja no sabían de dónde descontar inventario. Lo exigimos al alta.
            Dim almacenResuelto As Integer? = If(almacenId.HasValue AndAlso almacenId.Value > 0,
                                                 almacenId,
                                                 ResolverAlmacenPrincipal(cn, sucursalId))
            ' An almacenId of 0 or less counts as not given, so the branch's main warehouse is
            ' looked up. If that also comes back empty, the method throws before anything is
            ' written.
            If Not almacenResuelto.HasValue Then
                Throw New InvalidOperationException("La sucursal seleccionada no tiene ningun almacen activo. Da de alta el almacen antes de crear la caja: una caja sin almacen no sabe de donde descontar lo que vende.")
            End If

            ' En INSERT todos los campos a su default: sin esto el PRIMER alta sale
            ' desviada (el POS queda con diseno Carta y paginacion en Si pese al
            ' default de Letra/No del form y a la base). Los int_cajas_cajeros se
            ' guardan aparte, vinculados al id ya obtenido.
            Dim sql As String = If(esNueva,
                "INSERT INTO cat_cajas(sucursal_id,codigo,descripcion,moneda_id,efectivo_permitido,efectivo_minimo,activo,acepta_cobranza_cxc,acepta_devoluciones,acepta_mermas,acepta_precio_margen,acepta_gastos,acepta_pago_proveedores,almacen_id,usa_bascula,cobra,vende_a_credito,exige_autorizacion_cambio_precio,recordatorio_retiro_activo,recordatorio_retiro_monto,recordatorio_retiro_restrictivo,pagare_beneficiario,grupo,impresora_tickets,modo_rapido,solo_efectivo,auto_apertura,auto_cierre,hora_auto_cierre,fondo_fijo,ancho_ticket,modo_kiosco,modulo,pos_mostrar_reorden,exige_autorizacion_cancelar_movimiento,modo_tickets,equipo_turno,pide_surtidor,acepta_precios,acepta_compras,compra_tipo,muestra_existencia,muestra_esperado_cierre,formato_factura) VALUES(@s,@c,@d,@m,@ep,@em,@a,@cxc,@dev,@merm,@pmarg,@gas,@pagprov,@alm,@basc,@cob,@cred,@exau,@recact,@recmonto,@recres,@pben,@grp,@imp,@rap,@soloefe,@autoap,@autocie,@horacie,@fondofijo,@anchotk,@kiosco,@modulo,COALESCE(@mreo,FALSE),COALESCE(@excan,FALSE),COALESCE(@mtk,'SERVIDOR'),COALESCE(@eqt,'SOLO_EQUIPO'),COALESCE(@surt,FALSE),COALESCE(@prec,FALSE),COALESCE(@compr,FALSE),COALESCE(@comtipo,'CE0104'),COALESCE(@mexist,TRUE),COALESCE(@mesper,FALSE),COALESCE(@ffac,'CARTA'))",
                "UPDATE cat_cajas SET sucursal_id=@s,codigo=@c::citext,descripcion=@d,moneda_id=@m,efectivo_permitido=@ep,efectivo_minimo=@em,activo=@a,acepta_cobranza_cxc=@cxc,acepta_devoluciones=@dev,acepta_mermas=@merm,acepta_precio_margen=@pmarg,acepta_gastos=@gas,acepta_pago_proveedores=@pagprov,almacen_id=@alm,usa_bascula=@basc,cobra=@cob,vende_a_credito=@cred,exige_autorizacion_cambio_precio=@exau,recordatorio_retiro_activo=@recact,recordatorio_retiro_monto=@recmonto,recordatorio_retiro_restrictivo=@recres,pagare_beneficiario=@pben,grupo=@grp,impresora_tickets=@imp,modo_rapido=@rap,solo_efectivo=@soloefe,auto_apertura=@autoap,auto_cierre=@autocie,hora_auto_cierre=@horacie,fondo_fijo=@fondofijo,ancho_ticket=@anchotk,modo_kiosco=@kiosco,modulo=@modulo,pos_mostrar_reorden=COALESCE(@mreo,pos_mostrar_reorden),exige_autorizacion_cancelar_movimiento=COALESCE(@excan,exige_autorizacion_cancelar_movimiento),modo_tickets=COALESCE(@mtk,modo_tickets),equipo_turno=COALESCE(@eqt,equipo_turno),pide_surtidor=COALESCE(@surt,pide_surtidor),acepta_precios=COALESCE(@prec,acepta_precios),acepta_compras=COALESCE(@compr,acepta_compras),compra_tipo=COALESCE(@comtipo,compra_tipo),muestra_existencia=COALESCE(@mexist,muestra_existencia),muestra_esperado_cierre=COALESCE(@mesper,muestra_esperado_cierre),formato_factura=COALESCE(@ffac,formato_factura) WHERE id=@id AND (@a OR NOT EXISTS (SELECT 1 FROM ven_caja_sesiones t WHERE t.caja_id=cat_cajas.id AND t.estatus='ABIERTA'))")
            ' The UPDATE path returns the id it was given. Only the INSERT path replaces it, from
            ' the insert command further down.
            Dim nuevoId As Integer = id
            Using cmd As New NpgsqlCommand(sql, cn)
                ' This is bound on both paths, but only the UPDATE text refers to @id.
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                ' Indicador del POS: si viene Nothing (ej. la app MAUI de terminal no lo
                ' gestiona) en INSERT queda FALSE; en UPDATE se preserva con COALESCE.
                cmd.Parameters.Add(New NpgsqlParameter("@mreo", NpgsqlDbType.Boolean) With {.Value = If(muestraReorden.HasValue, CObj(muestraReorden.Value), DBNull.Value)})
                ' Control opcional para corregir movimientos: cuando la caja lo exige,
                ' cancelar un cobro, pago, gasto o devolucion pide credencial con
                ' permiso y queda bitacora. Nothing sin default de BD: en INSERT queda
                ' FALSE y en UPDATE se preserva el valor actual con COALESCE.
                cmd.Parameters.Add(New NpgsqlParameter("@excan", NpgsqlDbType.Boolean) With {.Value = If(exigeCancelarMovimiento.HasValue, CObj(exigeCancelarMovimiento.Value), DBNull.Value)})
                ' Habilitar surtidor: la venta de combustible se identifica con un
                ' surtidor y se anota su lectura del odómetro. Esta marca lo exige;
                ' Nothing se manda como DBNull: en INSERT queda FALSE y en UPDATE se
                ' preserva el valor actual por COALESCE (mismo patrón que el POS).
                cmd.Parameters.Add(New NpgsqlParameter("@surt", NpgsqlDbType.Boolean) With {.Value = If(pideSurtidor.HasValue, CObj(pideSurtidor.Value), DBNull.Value)})
                ' Acepta precios: secciones de precios del catálogo que el cajero puede
                ' elegir al vender. Nothing sin default de BD: en INSERT queda FALSE y en
                ' UPDATE se preserva el valor actual con COALESCE.
                cmd.Parameters.Add(New NpgsqlParameter("@prec", NpgsqlDbType.Boolean) With {.Value = If(aceptaPrecios.HasValue, CObj(aceptaPrecios.Value), DBNull.Value)})
                ' Acepta compras: caja habilitada para registrar compras a proveedor;
                ' COALESCE(@compr,...) en UPDATE preserva el valor actual si Nothing
                ' (MAUI no envía este parámetro).
                cmd.Parameters.Add(New NpgsqlParameter("@compr", NpgsqlDbType.Boolean) With {.Value = If(aceptaCompras.HasValue, CObj(aceptaCompras.Value), DBNull.Value)})
                ' Tipo de compra que la caja usa por defecto. Si el caller no lo
                ' especifica (o pasa un valor inválido) tomamos 'CE0104' como
                ' default — es el tipo de compra que se usa casi exclusivamente.
                Dim comTipo As String = (If(compraTipo, "")).Trim().ToUpperInvariant()
                ' Any value not in TiposCompraEnCaja goes as NULL, after trimming and
                ' upper-casing. An empty or Nothing compraTipo does the same. On INSERT the
                ' COALESCE then stores 'CE0104', and on UPDATE the current compra_tipo stays.
                cmd.Parameters.Add(New NpgsqlParameter("@comtipo", NpgsqlDbType.Varchar) With {.Value = If(Not TiposCompraEnCaja.Contains(comTipo), CObj(DBNull.Value), comTipo)})
                ' Muestra existencia por artículo en el POS. Nothing sin default de BD:
                ' en INSERT queda TRUE; en UPDATE se preserva el valor actual con COALESCE.
                cmd.Parameters.Add(New NpgsqlParameter("@mexist", NpgsqlDbType.Boolean) With {.Value = If(muestraExistencia.HasValue, CObj(muestraExistencia.Value), DBNull.Value)})
                ' Muestra el envoltorio "ESPERADO EN CAJA" en el corte de caja al cerrar
                ' sesión. Nothing sin default de BD: INSERT queda vacío → 'FALSE';
                ' UPDATE preserva el valor actual con COALESCE.
                cmd.Parameters.Add(New NpgsqlParameter("@mesper", NpgsqlDbType.Boolean) With {.Value = If(muestraEsperadoCierre.HasValue, CObj(muestraEsperadoCierre.Value), DBNull.Value)})
                ' When Normalizar returns Nothing, NULL is sent. A new register then gets 'CARTA'
                ' from the INSERT COALESCE, and an existing one keeps its formato_factura.
                Dim ffac As String = FormatoFacturaPos.Normalizar(formatoFactura)
                cmd.Parameters.Add(New NpgsqlParameter("@ffac", NpgsqlDbType.Varchar) With {.Value = If(ffac IsNot Nothing, CObj(ffac), DBNull.Value)})
                ' Normalising first makes " compartido " match COMPARTIDO.
                Dim modoTk As String = (If(modoTickets, "")).Trim().ToUpperInvariant()
                ' Only SERVIDOR, COMPARTIDO or MEMORIA are written. Anything else becomes NULL,
                ' which gives 'SERVIDOR' on INSERT and keeps the current modo_tickets on UPDATE.
                cmd.Parameters.Add(New NpgsqlParameter("@mtk", NpgsqlDbType.Varchar) With {.Value = If(modoTk <> "SERVIDOR" AndAlso modoTk <> "COMPARTIDO" AndAlso modoTk <> "MEMORIA", CObj(DBNull.Value), modoTk)})
                ' Cómo se comparte el turno del equipo. Se normaliza antes de elegir,
                ' como el modo de tickets: un valor distinto a LIBRE / AUTORIZACION /
                ' SOLO_EQUIPO —o ausente— se ignora y con Nothing no se escribe, así
                ' la fila nueva toma SOLO_EQUIPO y se preserva la
                ' existente. Si no, las terminales MAUI —que no manejan el turno—
                ' mandarían un vacío y borrarían el candado de los puntos de venta.
                Dim eqt As String = (If(equipoTurno, "")).Trim().ToUpperInvariant()
                ' Same rule as modo_tickets, checked against the three EquipoTurno constants. An
                ' unknown or missing value gives SOLO_EQUIPO on INSERT and leaves equipo_turno
                ' untouched on UPDATE.
                cmd.Parameters.Add(New NpgsqlParameter("@eqt", NpgsqlDbType.Varchar) With {.Value = If(eqt <> EquipoTurnoLibre AndAlso eqt <> EquipoTurnoAutorizacion AndAlso eqt <> EquipoTurnoSoloEquipo, CObj(DBNull.Value), eqt)})
                ' A Nothing code or description is stored as an empty string, not NULL.
                cmd.Parameters.AddWithValue("@c", (If(codigo, "")).Trim())
                cmd.Parameters.AddWithValue("@d", (If(descripcion, "")).Trim())
                ' Moneda opcional: punto de venta en USD especial (efectivo en dólares)
                cmd.Parameters.AddWithValue("@m", If(monedaId.HasValue, CObj(monedaId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@ep", efectivoPermitido)
                ' Monto mínimo al cierre: piso a respetar al cortar caja para que el
                ' siguiente turno siempre tenga con qué operar (0 si la caja no lo exige).
                cmd.Parameters.AddWithValue("@em", efectivoMinimo)
                ' @a also drives the WHERE guard. With activo True the UPDATE always matches the
                ' row. With False it matches only while no ven_caja_sesiones row for this register
                ' has estatus 'ABIERTA'.
                cmd.Parameters.AddWithValue("@a", activo)
                ' Cobrar tarjeta es un permiso NOMBRAL sobre el VERBO: no se guarda en la
                ' caja, se concede al cajero en int_cajas_cajeros, igual que el descuento y
                ' el precio. La caja sólo dice qué medios se pueden cobrar (int_cajas_formas).
                ' Un pago de cualquier destinatario registrado en Clientes: cobranza a clientes,
                ' colaboradores, médicos, beneficiarios, aseguradoras o entidades fiscales. La
                ' caja decide si puede aceptarlos o no; qué cajero puede aplicarlos lo da el permiso.
                cmd.Parameters.AddWithValue("@cxc", aceptaCobranzaCxC)
                cmd.Parameters.AddWithValue("@dev", aceptaDevoluciones)
                cmd.Parameters.AddWithValue("@merm", aceptaMermas)
                cmd.Parameters.AddWithValue("@pmarg", aceptaPrecioMargen)
                cmd.Parameters.AddWithValue("@gas", aceptaGastos)
                cmd.Parameters.AddWithValue("@pagprov", aceptaPagoProveedores)
                ' Responsable a quien se expide el pagaré cuando la caja tiene
                ' un saldo fijo estipulado: la empresa que opera la caja.
                cmd.Parameters.AddWithValue("@pben", If(Not String.IsNullOrWhiteSpace(pagareBeneficiario), CObj(pagareBeneficiario.Trim()), DBNull.Value))
                ' This cannot be empty here, because the earlier check throws when no warehouse
                ' resolves.
                cmd.Parameters.AddWithValue("@alm", almacenResuelto.Value)
                ' Bascula: si la caja pesa articulos por kilo, al vender los pide pesados y
                ' se factura por peso (el precio guarda el X1000).
                cmd.Parameters.AddWithValue("@basc", usaBascula)
                ' Cobra o no: si no cobra no es caja y no puede abrir turno; sólo sirve para
                ' aplicar gastos y actualizar precios de los artículos que vende.
                cmd.Parameters.AddWithValue("@cob", cobra)
                ' Vende a crédito: si la caja puede dar crédito. La caja decide si puede; que
                ' un cajero dé crédito o no, se nombra en int_cajas_cajeros (columna vende_a_credito).
                cmd.Parameters.AddWithValue("@cred", vendeACredito)
                ' Exige autorización de cambio de precio: el cajero no edita el precio si el
                ' almacenista no lo autoriza.
                cmd.Parameters.AddWithValue("@exau", exigeAutorizacionCambioPrecio)
                ' En el depósito nocturno el efectivo retirado queda bajo resguardo de la
                ' caja. Si a plazo se cobra la totalidad; si a plazos, una parte
                ' determinada cada vez. Aviso mientras no se entregue.
                cmd.Parameters.AddWithValue("@recact", recordatorioRetiroActivo)
                cmd.Parameters.AddWithValue("@recmonto", recordatorioRetiroMonto)
                cmd.Parameters.AddWithValue("@recres", recordatorioRetiroRestrictivo)
                ' Unlike the COALESCE columns, grupo is always overwritten on UPDATE. An unknown,
                ' empty or Nothing group becomes MOSTRADOR, even for a register that had another
                ' group.
                Dim gru As String = (If(grupo, "")).Trim().ToUpperInvariant()
                If Not {"MOSTRADOR", "TACTIL", "WEB", "REMISIONES", "TESORERIA"}.Contains(gru) Then gru = "MOSTRADOR"
                cmd.Parameters.AddWithValue("@grp", gru)
                ' A Nothing printer name is stored as an empty string, so callers that check for
                ' NULL will not see a missing printer.
                cmd.Parameters.AddWithValue("@imp", (If(impresoraTickets, "")).Trim())
                ' Modo rapido: al abrir el cajero va directo al punto de venta.
                cmd.Parameters.AddWithValue("@rap", modoRapido)
                ' Solo efectivo: al cobrar no pide tarjeta/crédito; todo sale como efectivo.
                cmd.Parameters.AddWithValue("@soloefe", soloEfectivo)
                ' Apertura y cierre automáticos programados.
                cmd.Parameters.AddWithValue("@autoap", autoApertura)
                cmd.Parameters.AddWithValue("@autocie", autoCierre)
                ' Without a scheduled hour the column is set to NULL, on UPDATE as well.
                cmd.Parameters.AddWithValue("@horacie", If(horaAutoCierre.HasValue, CObj(horaAutoCierre.Value), DBNull.Value))
                ' Fondo base de monedas/billetes con el que la caja debe iniciar el turno.
                ' Sin default de BD, así que el INSERT lo pasa siempre explícito.
                cmd.Parameters.AddWithValue("@fondofijo", fondoFijo)
                ' Ancho del ticket termico (mm): 40 para rollo de 4 cm o 55 para 5.5 cm.
                cmd.Parameters.AddWithValue("@anchotk", If(anchoTicket > 0, anchoTicket, 40))
                ' Modo kiosco: pantalla tactil con letras grandes, para mostrador de autoservicio.
                cmd.Parameters.AddWithValue("@kiosco", modoKiosco)
                ' Modulo al que pertenece la caja: TIENDA (POS tradicional) o FERRETERA
                ' (Pos_Ferretera). Cada modulo tiene sus propias cajas, sus permisos y
                ' su pantalla; el POS filtra por el modulo de la sucursal del cajero.
                cmd.Parameters.AddWithValue("@modulo", (If(modulo, "")).Trim().ToUpperInvariant())
                ' The affected-row count is only checked on the UPDATE path.
                Dim afectadas As Integer
                ' SqlState 23505 is PostgreSQL's unique-violation code. It is caught on both
                ' INSERT and UPDATE, so renaming a register to a code already taken also returns
                ' (0, True). That return skips the folio seeding below.
                Try
                    ' El UPDATE incluye la guarda "no desactivar con turno abierto" dentro
                    ' del mismo WHERE, de forma atómica: si el cajero trae tipos de
                    ' documento, se intercalan unos folios automáticos y abrirían un turno
                    ' entre la consulta y el UPDATE, pasándose por alto.
                    afectadas = cmd.ExecuteNonQuery()
                Catch ex As PostgresException When ex.SqlState = "23505"
                    ' Ya existe una caja activa con ese nombre en la sucursal (índice único).
                    ' Se eleva para que la interfaz ofrezca reactivarla en vez de crear otra
                    ' y colisionar con la impresora/almacén de la inactiva.
                    Return (0, True)
                End Try
                ' Zero rows while deactivating means the open-session guard, or a missing id,
                ' stopped the UPDATE. DescribirTurnoAbierto supplies the message. With activo True
                ' and zero rows nothing is thrown and the given id is returned.
                If Not esNueva AndAlso afectadas = 0 AndAlso Not activo Then
                    ' No hubo fila actualizada: distinguir el motivo para el mensaje.
                    Throw New InvalidOperationException(DescribirTurnoAbierto(cn, id))
                End If
                ' Read only for a new register, while the insert command is still in scope.
                If esNueva Then nuevoId = CInt(CompatibilidadPg.LastInsertedId(cmd))
            End Using

            ' Que la caja recién creada aparezca en el módulo Folios de documentos:
            ' el folio automático se numera por caja y la caja sin línea no genera
            ' folios (quedan pendientes cabiando a mano). Se crean en cero todas las
            ' series de los tipos que afectan la caja, para que el siguiente documento
            ' de cada tipo salga numerado solo. Si el cajero trae varios tipos
            ' (factura, nota, remisión, cotización…), cada uno obtiene su propio folio.
            ' En folios.id-1 va el id de la caja → al cambiar el nombre de la caja
            ' la serie sigue localizable y el número no se reinicia.
            If esNueva AndAlso Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos_folios") Then
                ' The document-type ids are gathered into a list first. The reader must be closed
                ' before AsegurarFolioPorCaja can run its own commands on the same Npgsql
                ' connection.
                Dim idsTipos As New List(Of Integer)
                ' Only active types with afecta_caja get a folio line. If there are no such types,
                ' no folios are created.
                Using cmdT As New NpgsqlCommand("SELECT id FROM ven_tipos_documento WHERE activo=true AND afecta_caja=true", cn)
                    Using rdT = cmdT.ExecuteReader()
                        While rdT.Read()
                            idsTipos.Add(rdT.GetInt32(0))
                        End While
                    End Using
                End Using
                ' Each document type gets its own call, keyed by branch, type and the new register
                ' id.
                For Each idTipo In idsTipos
                    DocumentosPos.AsegurarFolioPorCaja(cn, sucursalId, idTipo, nuevoId)
                Next
            End If
            ' False here means the save went through. The (0, True) return from the duplicate case
            ' is the only other success-shaped result.
            Return (nuevoId, False)
        End Using
    End Function

    ''' <summary>
    ''' Consulta los cortes de caja (turnos cerrados) en un rango de fechas,
    ''' con nombres de sucursal, caja y cajero para reporte gerencial.
    ''' Un sucursalId mayor a 0 filtra por una sucursal; si es 0 o menor
    ''' trae todas las sucursales del usuario.
    ''' </summary>
    Public Function ObtenerCortesCaja(sucursalId As Integer, desde As Date, hasta As Date) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The end date is inclusive. fecha_cierre is compared as less than hasta plus one day,
            ' so desde = hasta covers that whole day. The LEFT JOIN on cat_cajas keeps sessions
            ' whose register row is gone, showing an empty name. The INNER JOINs on branch and
            ' opening user drop sessions that lack either one.
            Dim sql As String = "SELECT ses.id, s.nombre sucursal, COALESCE(c.descripcion,'') caja, " &
                "ses.fecha_apertura, ses.fecha_cierre," & vbLf &
                "ua.nombre cajero_apertura, COALESCE(uc.nombre,'') cajero_cierre," & vbLf &
                "ses.fondo_inicial, ses.efectivo_esperado, ses.efectivo_contado, ses.diferencia," & vbLf &
                "CASE WHEN ses.cierre_automatico THEN 'Si' ELSE 'No' END cerro_solo," & vbLf &
                "ses.efectivo_auditado, ses.diferencia_auditada, COALESCE(uaud.nombre,'') auditado_por, ses.fecha_auditoria," & vbLf &
                "(SELECT count(*)::int FROM ven_caja_correcciones_corte k WHERE k.caja_sesion_id = ses.id) correcciones," & vbLf &
                "COALESCE(ure.nombre,'') reabierto_por, ses.reabierta_por_usuario_id" & vbLf &
                "FROM ven_caja_sesiones ses" & vbLf &
                "INNER JOIN sis_sucursales s ON s.id = ses.sucursal_id" & vbLf &
                "LEFT JOIN cat_cajas c ON c.id = ses.caja_id" & vbLf &
                "INNER JOIN sis_usuarios ua ON ua.id = ses.usuario_apertura_id" & vbLf &
                "LEFT JOIN sis_usuarios uc ON uc.id = ses.usuario_cierre_id" & vbLf &
                "LEFT JOIN sis_usuarios uaud ON uaud.id = ses.auditado_por_usuario_id" & vbLf &
                "LEFT JOIN sis_usuarios ure ON ure.id = ses.reabierta_por_usuario_id" & vbLf &
                "WHERE ses.estatus='CERRADA' AND ses.fecha_cierre >= @desde AND ses.fecha_cierre < (@hasta + INTERVAL '1 DAY')"
            ' A positive sucursalId filters to that branch alone. Otherwise, a user without
            ' all-branch access is limited to SucursalesPermitidas. An empty list adds 1=0, so the
            ' result is empty instead of covering every branch.
            If sucursalId > 0 Then
                sql &= " AND ses.sucursal_id=@s"
            ElseIf Not Sesion.AccesoTodasSucursales Then
                sql &= If(Sesion.SucursalesPermitidas.Count > 0, " AND ses.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")", " AND 1=0")
            End If
            ' The company filter is added in every case, including when an explicit branch is
            ' given.
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            sql &= " ORDER BY ses.fecha_cierre DESC"

            Using da As New NpgsqlDataAdapter(sql, cn)
                ' .Date drops any time part, so the range always runs from midnight of desde to
                ' midnight after hasta.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                ' @s is bound only when the filter above added its placeholder.
                If sucursalId > 0 Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Reconstruye los movimientos de una sesion de caja (cerrada o abierta)
    ''' consultando directamente la tabla ven_caja_movimientos, sin recalcular
    ''' nada. Util para que el admin revise exclusivamente que entro y que salio
    ''' del cajon en ese turno; para dias completos o varios turnos usar
    ''' <see cref="ObtenerMovimientosCaja"/>.
    ''' Columnas: fecha, tipo_movimiento, naturaleza, importe, concepto.
    ''' Un retiro contra concepto_gasto_id se etiqueta como 'GASTO: ' con la
    ''' categoria del gasto, evitando que el admin lo confunda con un retiro
    ''' extraordinario del cajon.
    ''' </summary>
    Public Function ObtenerMovimientosSesionCaja(sesionId As Long) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' No estatus filter is applied, so cancelled movements appear here, unlike in
            ' ObtenerResumenMovimientosSesionCaja. Ties on fecha are ordered by id, newest first.
            Dim sql As String =
                "SELECT m.fecha, m.tipo_movimiento, m.naturaleza, m.importe, " &
                "COALESCE(m.concepto,'') concepto, COALESCE(cg.nombre,'') concepto_gasto " &
                "FROM ven_caja_movimientos m " &
                "LEFT JOIN cat_conceptos_gasto cg ON cg.id = m.concepto_gasto_id " &
                "WHERE m.caja_sesion_id=@id " &
                "ORDER BY m.fecha DESC, m.id DESC"
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand(sql, cn))
                da.SelectCommand.Parameters.AddWithValue("@id", sesionId)
                da.Fill(dt)
            End Using
            ' Un retiro contra concepto_gasto_id se trata igual que la contabilidad:
            ' es un gasto, pero la consulta devuelve naturaleza RETIRO/SALIDA para
            ' sumar bien y el admin lo verificaria como retiro ordinario del cajon.
            ' Etiquetamos el tipo con GASTO y la categoria, y el concepto con la nota
            ' del gasto, para que se alcance a ver que clase de costo fue.
            For Each row As DataRow In dt.Rows
                ' Only a RETIRO with a non-empty expense-concept name is relabelled. When the
                ' concept row is missing, or its name is empty, the LEFT JOIN yields '' and the
                ' row stays RETIRO.
                If Convert.ToString(row("tipo_movimiento")) = "RETIRO" AndAlso
                        Convert.ToString(row("concepto_gasto")) <> "" Then
                    ' The category must be computed before the next line overwrites concepto. Both
                    ' helpers take the original concepto text.
                    row("tipo_movimiento") = "GASTO: " & CorteDetallePos.CategoriaGasto(Convert.ToString(row("concepto_gasto")), Convert.ToString(row("concepto")))
                    row("concepto") = CorteDetallePos.NotaGasto(Convert.ToString(row("concepto_gasto")), Convert.ToString(row("concepto")))
                End If
            Next
            ' The helper column is removed so callers get fecha, tipo_movimiento, naturaleza,
            ' importe and concepto only.
            dt.Columns.Remove("concepto_gasto")
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Resume el corte de caja por concepto de negocio consultando
    ''' ven_caja_movimientos directamente. Un retiro contra
    ''' nom_prestamos.caja_movimiento_id se considera prestamo de empleado y
    ''' uno contra ven_caja_movimientos.concepto_gasto_id se considera gasto;
    ''' sin ninguno de los dos es un retiro ordinario. El fondo inicial no
    ''' entra, ni los movimientos cancelados.
    ''' Columnas: categoria, total.
    ''' </summary>
    Public Function ObtenerResumenMovimientosSesionCaja(sesionId As Long) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The employee-loan test comes first, so a RETIRO that has a nom_prestamos row and
            ' also a concepto_gasto_id counts as PRESTAMO_EMPLEADO. INGRESO adds and any other
            ' naturaleza subtracts. For example, a VENTA INGRESO of 100 and a RETIRO SALIDA of 30
            ' give VENTA 100 and RETIRO -30. A NULL estatus counts as VIGENTE. Rows carrying a
            ' movimiento_cancelado_id are left out too. A session with no matching rows returns an
            ' empty table.
            Dim sql As String =
                "SELECT " &
                "CASE WHEN tipo_movimiento='RETIRO' AND EXISTS (SELECT 1 FROM nom_prestamos p WHERE p.caja_movimiento_id = ven_caja_movimientos.id) THEN 'PRESTAMO_EMPLEADO' " &
                "WHEN tipo_movimiento='RETIRO' AND concepto_gasto_id IS NOT NULL THEN 'GASTO_CAJA' ELSE tipo_movimiento END categoria, " &
                "SUM(CASE WHEN naturaleza='INGRESO' THEN importe ELSE -importe END) total " &
                "FROM ven_caja_movimientos " &
                "WHERE caja_sesion_id=@id AND tipo_movimiento<>'FONDO_INICIAL' AND COALESCE(estatus,'VIGENTE')<>'CANCELADO' AND movimiento_cancelado_id IS NULL " &
                "GROUP BY categoria"
            Using da As New NpgsqlDataAdapter(New NpgsqlCommand(sql, cn))
                da.SelectCommand.Parameters.AddWithValue("@id", sesionId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Consulta los movimientos de caja generados en el POS (ventas, cobranzas,
    ''' devoluciones, gastos y retiros descontados del corte) en un rango de fechas,
    ''' con nombres de sucursal, caja y usuario. Es el detalle donde se ve como
    ''' quedo el efectivo ingresado al cerrar cada turno.
    ''' Un sucursalId mayor a 0 filtra por una sucursal; si es 0 o menor trae todas
    ''' las sucursales del usuario. Un cajaId mayor a 0 filtra por una caja
    ''' especifica; si es Nothing o 0 trae todas las cajas.
    ''' El tipo coincide por el tipo de movimiento (ej. RETIRO, DEVOLUCION) y la
    ''' naturaleza por INGRESO / SALIDA. Un RETIRO capturado contra concepto_gasto_id
    ''' (gasto del cajon) se devuelve con tipo_movimiento='GASTO' para que el admin
    ''' no lo confunda con un retiro extraordinario del cajon.
    ''' </summary>
    Public Function ObtenerMovimientosCaja(sucursalId As Integer?, tipo As String, naturaleza As String,
                                           desde As Date, hasta As Date, Optional cajaId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The expense relabel is done in SQL here, and the tipo filter below repeats the same
            ' CASE. The two must stay identical, or filtering by 'GASTO' or 'RETIRO' will disagree
            ' with the column shown. The INNER JOIN on sis_usuarios drops movements without a
            ' user. The LEFT JOIN on documents gives an empty folio and a NULL documento_id when
            ' there is no document.
            Dim sql As String = "SELECT m.fecha, s.nombre sucursal, COALESCE(c.descripcion,'') caja, " &
                "CASE WHEN m.tipo_movimiento='RETIRO' AND m.concepto_gasto_id IS NOT NULL THEN 'GASTO' ELSE m.tipo_movimiento END tipo_movimiento, m.naturaleza, m.importe, " &
                "COALESCE(m.concepto,'') concepto, u.nombre usuario, COALESCE(d.folio::text,'') folio, d.id documento_id, m.id movimiento_id, COALESCE(td.genero,'') genero_documento" & vbLf &
                "FROM ven_caja_movimientos m" & vbLf &
                "INNER JOIN ven_caja_sesiones ses ON ses.id = m.caja_sesion_id" & vbLf &
                "INNER JOIN sis_sucursales s ON s.id = ses.sucursal_id" & vbLf &
                "LEFT JOIN cat_cajas c ON c.id = ses.caja_id" & vbLf &
                "INNER JOIN sis_usuarios u ON u.id = m.usuario_id" & vbLf &
                "LEFT JOIN ven_documentos d ON d.id = m.documento_id" & vbLf &
                "LEFT JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & vbLf &
                "WHERE m.fecha >= @desde AND m.fecha < (@hasta + INTERVAL '1 DAY')"
            ' A Nothing or non-positive sucursalId falls through to the permitted-branch list,
            ' with 1=0 when that list is empty.
            If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then
                sql &= " AND ses.sucursal_id=@s"
            ElseIf Not Sesion.AccesoTodasSucursales Then
                sql &= If(Sesion.SucursalesPermitidas.Count > 0, " AND ses.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")", " AND 1=0")
            End If
            sql &= Sesion.FragmentoFiltroEmpresa("s.empresa_id", False)
            ' A Nothing or 0 cajaId adds no register filter.
            If cajaId.HasValue AndAlso cajaId.Value > 0 Then
                sql &= " AND ses.caja_id=@caja"
            End If
            ' The tipo filter matches the relabelled value, so 'RETIRO' returns only withdrawals
            ' without an expense concept. The comparison is exact, including case.
            If Not String.IsNullOrEmpty(tipo) Then sql &= " AND (CASE WHEN m.tipo_movimiento='RETIRO' AND m.concepto_gasto_id IS NOT NULL THEN 'GASTO' ELSE m.tipo_movimiento END)=@tipo"
            ' naturaleza is compared exactly, for example INGRESO or SALIDA.
            If Not String.IsNullOrEmpty(naturaleza) Then sql &= " AND m.naturaleza=@nat"
            sql &= " ORDER BY m.fecha DESC"

            Using da As New NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                ' Each parameter is bound under the same condition that added its placeholder, so
                ' the SQL and the parameter list stay in step.
                If sucursalId.HasValue AndAlso sucursalId.Value > 0 Then da.SelectCommand.Parameters.AddWithValue("@s", sucursalId.Value)
                If cajaId.HasValue AndAlso cajaId.Value > 0 Then da.SelectCommand.Parameters.AddWithValue("@caja", cajaId.Value)
                If Not String.IsNullOrEmpty(tipo) Then da.SelectCommand.Parameters.AddWithValue("@tipo", tipo)
                If Not String.IsNullOrEmpty(naturaleza) Then da.SelectCommand.Parameters.AddWithValue("@nat", naturaleza)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' ------------------------------------------------------------------
    ' Resolución de empresa de una caja.
    ' ------------------------------------------------------------------

    ''' <summary>Devuelve la empresa_id de la sucursal indicada. 0 si no se encuentra.</summary>
    Friend Function EmpresaDeSucursal(cn As NpgsqlConnection, sucursalId As Integer) As Integer
        ' Any failure, a missing branch and a NULL empresa_id all return 0, so callers cannot tell
        ' them apart.
        Try
            Using cmd As New NpgsqlCommand("SELECT COALESCE(empresa_id,0) FROM sis_sucursales WHERE id=@s", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Dim r = cmd.ExecuteScalar()
                Return If(r Is Nothing OrElse r Is DBNull.Value, 0, Convert.ToInt32(r))
            End Using
        Catch
            Return 0
        End Try
    End Function

    Friend Function NombreDeCaja(cn As NpgsqlConnection, cajaId As Integer?) As String
        ' A missing or non-positive id returns "(sin caja)" without querying.
        If Not cajaId.HasValue OrElse cajaId.Value <= 0 Then Return "(sin caja)"
        Try
            ' An empty description falls back to codigo. A missing row or any error also gives
            ' "(sin caja)".
            Using cmd As New NpgsqlCommand("SELECT COALESCE(NULLIF(descripcion,''), codigo, '') FROM cat_cajas WHERE id=@c", cn)
                cmd.Parameters.AddWithValue("@c", cajaId.Value)
                Dim r = cmd.ExecuteScalar()
                Return If(r Is Nothing OrElse r Is DBNull.Value, "(sin caja)", Convert.ToString(r))
            End Using
        Catch
            Return "(sin caja)"
        End Try
    End Function

    Friend Function NombreDeUsuario(cn As NpgsqlConnection, usuarioId As Integer) As String
        Try
            ' An empty nombre falls back to the login name. A missing user or any error returns
            ' "?".
            Using cmd As New NpgsqlCommand("SELECT COALESCE(NULLIF(nombre,''), usuario, '') FROM sis_usuarios WHERE id=@u", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Dim r = cmd.ExecuteScalar()
                Return If(r Is Nothing OrElse r Is DBNull.Value, "?", Convert.ToString(r))
            End Using
        Catch
            Return "?"
        End Try
    End Function

End Module
