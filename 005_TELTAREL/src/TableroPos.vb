Imports Npgsql

Public Class TableroPos
    ' Permisos que gobiernan cada bloque del tablero.
    Public Const PermisoTablero As String = "sisTablero"
    Public Const PermisoVentas As String = "posConsultaVentas"
    Public Const PermisoCobranza As String = "cxcCobranza"
    Public Const PermisoPagos As String = "cxpPago"
    Public Const PermisoInventario As String = "posArticulos"
    Public Const PermisoSincronizacion As String = "sisEstadoSincronizacion"
    Public Const PermisoArchivoFiscal As String = "fisDescargaSat"

    ' Que documentos cuentan como venta: se filtra por el proceso de negocio
    ' o por el genero del tipo de documento, no por su codigo suelto.
    Private Const FamiliaVentas As String = "(td.proceso_negocio IN ('VENTA_CICLO','VENTA_MOSTRADOR','DEVOLUCION_VENTA') OR td.genero IN ('VENTA','FACTURA_GLOBAL'))"


    ' Cortes de caja.
    Public Const PermisoCortes As String = "posCortesCaja"

    ' Gastos e ingresos: entran por su propio permiso, no por el del tablero.
    Public Const PermisoMovimientosCaja As String = "posCajaMovimientosConsulta"
    Public Const PermisoGastos As String = "gtoConsulta"
    ' Efectivo en Caja: el saldo de cada repositorio de efectivo.
    Public Const PermisoEfectivo As String = "tesMovimientos"
    ' Topes para que una sucursal con mucho trafico no arme listas de miles.
    Private Const TopeListas As Integer = 200
    Private Const TopeTerceros As Integer = 50

    Private Shared Function FiltroEmpresa() As String
        Return Sesion.FragmentoFiltroEmpresa("s.empresa_id", True)
    End Function

    ' Etiqueta de los documentos que no tienen pago registrado.
    Private Const SinPagoRegistrado As String = "Sin pago registrado (credito o importada)"

    ' Arma el inventario de efectivo en caja: un escalon por repositorio,
    ' quien lo tiene, de que sucursal es y a quien entrega.
    Private Shared Function EfectivoEnCaja(cn As NpgsqlConnection) As EfectivoTableroDTO
        Dim resultado As New EfectivoTableroDTO()
        Dim sel As String =
            "SELECT r.id, r.nombre, COALESCE(s.nombre,''), COALESCE(u.nombre,''), r.saldo_actual, " &
            "COALESCE(d.nombre,''), CASE WHEN r.responsable_usuario_id IS NULL THEN 1 ELSE 0 END, " &
            "(SELECT COUNT(*) FROM cat_cajas c WHERE c.activo = true AND (c.entrega_a_repositorio_id = r.id " &
            " OR (c.entrega_a_repositorio_id IS NULL AND r.tipo = 'CAJA_EFECTIVO_SUCURSAL' AND c.sucursal_id = r.sucursal_id))), " &
            "(SELECT COUNT(*) FROM tes_repositorios_financieros o WHERE o.activo = true AND o.entrega_a_repositorio_id = r.id), " &
            "COALESCE(r.entrega_a_repositorio_id, 0), COALESCE(d.tipo,'') " &
            "FROM tes_repositorios_financieros r " &
            "LEFT JOIN sis_sucursales s ON s.id = r.sucursal_id " &
            "LEFT JOIN sis_usuarios u ON u.id = r.responsable_usuario_id " &
            "LEFT JOIN tes_repositorios_financieros d ON d.id = r.entrega_a_repositorio_id " &
            "WHERE r.activo = true AND r.tipo <> 'BANCO'"
        If Not Sesion.AccesoTodasSucursales Then
            sel += If(Sesion.SucursalesPermitidas.Count = 0, " AND 1=0",
                " AND (r.sucursal_id IS NULL OR r.sucursal_id IN (" & String.Join(",", Sesion.SucursalesPermitidas) & "))")
        End If
        sel += " ORDER BY r.saldo_actual DESC, r.nombre"
        Using cmd As New NpgsqlCommand(sel, cn)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                Do While dr.Read()
                    Dim esc As New EscalonEfectivoDTO() With {
                        .RepositorioId = dr.GetInt32(0),
                        .Nombre = dr.GetString(1),
                        .Sucursal = dr.GetString(2),
                        .Responsable = dr.GetString(3),
                        .Saldo = dr.GetDecimal(4),
                        .EntregaA = dr.GetString(5),
                        .SinResponsable = dr.GetInt32(6) = 1,
                        .CajasQueEntregan = Convert.ToInt32(dr(7)),
                        .EntregaAId = Convert.ToInt32(dr(9)),
                        .EntregaATipo = Convert.ToString(dr(10))}
                    esc.SinUso = (esc.Saldo = 0 AndAlso esc.CajasQueEntregan = 0 AndAlso Convert.ToInt32(dr(8)) = 0)
                    resultado.Escalones.Add(esc)
                    resultado.Total += esc.Saldo
                    If esc.SinResponsable Then resultado.SinResponsable += 1
                Loop
            End Using
        End Using
        Return resultado
    End Function

    Private Shared Function FiltroSucursales(columna As String) As String
        If Sesion.AccesoTodasSucursales Then Return ""
        ' Sin sucursales asignadas no se devuelve nada
        If Sesion.SucursalesPermitidas.Count = 0 Then Return " AND 1=0"
        Return " AND " & columna & " IN (" & String.Join(",", Sesion.SucursalesPermitidas) & ")"
    End Function

    ' Arma el tablero. Cada bloque se llena solo si el usuario tiene su
    ' permiso, y cada bloque trae su propio manejo de error: si la venta
    ' truena, la cobranza y el inventario se quedan donde estan y el
    ' tablero no se cae.
    Public Shared Function Obtener(Optional dias As Integer = 7) As TableroDTO
        Dim r As New TableroDTO() With {.Fecha = Date.Today}
        If dias < 1 OrElse dias > 60 Then dias = 7

        ' Sin el permiso del tablero no se arma nada.
        If Not Sesion.TienePermiso(PermisoTablero) Then Return r

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()

            Try
                r.Empresa = EmpresaActivaNombre(cn)
            Catch
                ' Es adorno, si falla no estorba
            End Try

            If Sesion.TienePermiso(PermisoVentas) Then
                Try
                    r.Venta = Ventas(cn, dias)
                    r.Venta.PorOrigen = VentaPorOrigen(cn, 1)
                    r.Venta.TopProductos = TopProductos(cn, dias, r.Venta.PorOrigen)
                    r.Venta.DiasTop = dias
                    ' Venta y utilidad del rango
                    r.Venta.Rango = RangoVenta(cn, dias)

                    ' Desglose por periodo: ultimo dia, ultimos 7 y ultimos 30 dias,
                    ' para no estar cambiando el rango cada que se quiere ver
                    Dim periodos = {
                        (Clave:="DIA", Nombre:="Diario", Dias:=1),
                        (Clave:="SEMANA", Nombre:="Semanal", Dias:=7),
                        (Clave:="MES", Nombre:="Mensual", Dias:=30)}
                    For Each p In periodos
                        Dim porOrigen = VentaPorOrigen(cn, p.Dias)
                        r.Venta.Periodos.Add(New PeriodoVentaDTO With {
                            .Clave = p.Clave,
                            .Nombre = p.Nombre,
                            .Dias = p.Dias,
                            .PorOrigen = porOrigen,
                            .TopProductos = TopProductos(cn, p.Dias, porOrigen),
                            .PorDia = VentaPorDia(cn, p.Dias, porOrigen),
                            .PorFormaPago = VentaPorFormaPago(cn, p.Dias)})
                    Next
                Catch ex As Exception
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudo calcular la venta: " & ex.Message, .Nivel = "danger"})
                End Try
            End If

            If Sesion.TienePermiso(PermisoCobranza) Then
                Try
                    r.Cobranza = Cobranza(cn)
                Catch ex As Exception
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudo calcular la cobranza: " & ex.Message, .Nivel = "danger"})
                End Try
                ' aparte y con trampa propia: si las cifras fallaron,
                ' la lista aun se intenta
                Try
                    r.ClientesVencidos = Vencidos(cn, "cxc")
                Catch ex As Exception
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudieron leer los clientes con vencidos: " & ex.Message, .Nivel = "danger"})
                End Try
            End If

            ' Proveedores con vencidos
            If Sesion.TienePermiso(PermisoPagos) Then
                Try
                    r.ProveedoresVencidos = Vencidos(cn, "cxp")
                Catch ex As Exception
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudieron leer los proveedores con vencidos: " & ex.Message, .Nivel = "danger"})
                End Try
            End If

            ' Depositos de las empresas hermanas por recibir y los recibidos hoy
            Try
                Dim porRecibir = HermanasDepositosPos.PorRecibir(Sesion.UsuarioActualID)
                If porRecibir.Count > 0 Then
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = porRecibir.Count & " deposito(s) por recibir de " &
                        String.Join(", ", porRecibir.Select(Function(d) d.Empresa).Distinct()) & ": " & FormatoPos.MonedaConSigno(porRecibir.Sum(Function(d) d.Total)) &
                        If(porRecibir.Any(Function(d) d.Medio = "TRANSFERENCIA"), " (" & porRecibir.Where(Function(d) d.Medio = "TRANSFERENCIA").Count() & " por transferencia)", ""), .Nivel = "warn", .Href = "/hermanas/movimientos.html"})
                End If
                ' Los que ya entraron hoy
                Dim recibidosHoy = HermanasDepositosPos.RecibidosHoy(Sesion.UsuarioActualID)
                If recibidosHoy.Count > 0 Then
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "Entraron solos hoy " & recibidosHoy.Count & " pago(s) de " &
                        String.Join(", ", recibidosHoy.Select(Function(d) d.Empresa).Distinct()) & ": " & FormatoPos.MonedaConSigno(recibidosHoy.Sum(Function(d) d.Total)) &
                        " a " & String.Join(", ", recibidosHoy.Select(Function(d) d.Repositorio).Distinct()), .Nivel = "info", .Href = "/hermanas/movimientos.html"})
                End If
            Catch
                ' Adorno: si falla, el tablero se queda sin esa linea.
                ' NUNCA botar al tablero entero.
            End Try

            If Sesion.TienePermiso(PermisoInventario) Then
                Try
                    r.Inventario = Inventario(cn)
                    Try
                        r.Inventario.AbajoDelCosto = AbajoDelCosto()
                        If r.Inventario.AbajoDelCosto > 0 Then
                            r.Pendientes.Add(New PendienteTableroDTO With {.Texto = r.Inventario.AbajoDelCosto & " articulo(s) se pueden vender abajo del costo: revisa su precio o corrige su costo", .Nivel = "warn", .Href = "/inventario/catalogo-general.html?soloBajoCosto=1"})
                        End If
                    Catch ex As Exception
                        r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudo revisar que se venda abajo del costo: " & ex.Message, .Nivel = "danger"})
                    End Try
                Catch ex As Exception
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudo revisar el inventario: " & ex.Message, .Nivel = "danger"})
                End Try
                ' Los insumos se leen aparte y con su propia trampa
                Try
                    r.Insumos = Insumos(cn, dias)
                    For Each i In r.Insumos.Where(Function(x) x.Nivel <> "ok")
                        r.Pendientes.Add(New PendienteTableroDTO With {
                            .Texto = If(i.Nivel = "agotado",
                                String.Format("Sin {0} en {1}: no se puede producir.", i.Descripcion, i.Sucursal),
                                String.Format("Queda poco {0} en {1}: para {2} dias.", i.Descripcion, i.Sucursal, i.DiasCobertura)),
                            .Nivel = If(i.Nivel = "agotado", "danger", "warning"),
                            .Href = "#cardInsumos"})
                    Next
                Catch ex As Exception
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudieron leer los insumos: " & ex.Message, .Nivel = "danger"})
                End Try
            End If

            If Sesion.TienePermiso(PermisoArchivoFiscal) Then
                Try
                    Dim empresaFiscalId = Math.Max(1, Sesion.EmpresaActivaId)
                    Dim panorama = ArchivoCfdiPos.Panorama(empresaFiscalId)
                    If panorama.Emitidos + panorama.Recibidos > 0 Then
                        r.ArchivoFiscal = ArchivoCfdiPos.Panorama(empresaFiscalId, New DateTime(Date.Today.Year, Date.Today.Month, 1), Date.Today)
                        Dim faltantes = r.ArchivoFiscal.EmitidosNoEnSistema + r.ArchivoFiscal.RecibidosNoEnSistema
                        If faltantes > 0 Then
                            r.Pendientes.Add(New PendienteTableroDTO With {
                                .Texto = $"{faltantes} CFDI de este mes que el SAT tiene y el sistema no ({r.ArchivoFiscal.EmitidosNoEnSistema} emitidos, {r.ArchivoFiscal.RecibidosNoEnSistema} recibidos).",
                                .Nivel = "warn",
                                .Href = "/fiscal/descarga-sat.html?enSistema=NO"})
                        End If
                    End If
                Catch ex As Exception
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudo leer el archivo fiscal: " & ex.Message, .Nivel = "danger"})
                End Try
            End If

            If Sesion.TienePermiso(PermisoSincronizacion) Then
                Try
                    r.Replica = Replica(cn)
                Catch ex As Exception
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudo leer el estado de la replica: " & ex.Message, .Nivel = "danger"})
                End Try
            End If

            If Sesion.TienePermiso(PermisoCortes) Then
                Try
                    r.Cortes = Cortes(cn, dias)
                Catch ex As Exception
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudieron leer los cortes: " & ex.Message, .Nivel = "danger"})
                End Try
            End If

            ' Gastos e ingresos: cada parte entra con su propio permiso.
            Dim puedeCaja = Sesion.TienePermiso(PermisoMovimientosCaja)
            Dim puedeGastos = Sesion.TienePermiso(PermisoGastos)
            If puedeCaja OrElse puedeGastos Then
                Try
                    r.GastosIngresos = GastosIngresos(cn, dias, puedeCaja, puedeGastos)
                Catch ex As Exception
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudieron leer los gastos e ingresos: " & ex.Message, .Nivel = "danger"})
                End Try
            End If

            ' Efectivo en Caja: inventario de toda la operacion. Cada
            ' escalon guarda su saldo, y solo hay que sumarlos.
            If Sesion.TienePermiso(PermisoEfectivo) Then
                Try
                    r.Efectivo = EfectivoEnCaja(cn)
                    ' Cajas o fondos de efectivo sin responsable asignado
                    If r.Efectivo IsNot Nothing AndAlso r.Efectivo.SinResponsable > 0 Then
                        r.Pendientes.Add(New PendienteTableroDTO With {
                            .Texto = r.Efectivo.SinResponsable & " caja(s) de efectivo sin responsable: el dinero esta en manos de alguien",
                            .Nivel = "danger", .Href = "/tesoreria/ruta.html"})
                    End If
                Catch ex As Exception
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = "No se pudo leer el efectivo en caja: " & ex.Message, .Nivel = "danger"})
                End Try
            End If

            ' Semaforos: avisos de lo que necesita atencion.
            Try
                AgregarPendientes(cn, r)
            Catch
            End Try
        End Using

        Return r
    End Function

    Private Shared Function EmpresaActivaNombre(cn As NpgsqlConnection) As String
        Using cmd As New NpgsqlCommand("SELECT nombre FROM tes_empresas WHERE id=@e", cn)
            cmd.Parameters.AddWithValue("@e", Sesion.EmpresaActivaId)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse v Is DBNull.Value, "", Convert.ToString(v))
        End Using
    End Function

    Private Shared Function Ventas(cn As NpgsqlConnection, dias As Integer) As VentaDelDiaDTO
        Dim v As New VentaDelDiaDTO()

        ' Solo documentos con total no negativo y que no esten cancelados.
        ' INNER con la sucursal: el filtro de empresa va sobre ella.
        Dim bas = " FROM ven_documentos d
                    INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                    INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
                    WHERE " & FamiliaVentas & " AND d.total >= 0 AND d.estatus <> 'CANCELADO'" & FiltroEmpresa()

        Using c As New NpgsqlCommand("SELECT COALESCE(SUM(d.total),0), COUNT(*)" & bas & " AND d.fecha::date = CURRENT_DATE", cn)
            Using dr = c.ExecuteReader()
                If dr.Read() Then
                    v.Importe = dr.GetDecimal(0)
                    v.Documentos = dr.GetInt32(1)
                End If
            End Using
        End Using
        v.TicketPromedio = If(v.Documentos > 0, Math.Round(v.Importe / v.Documentos, 2), 0)

        Using c As New NpgsqlCommand("SELECT COALESCE(SUM(d.total),0)" & bas & " AND d.fecha::date = CURRENT_DATE - 1", cn)
            v.ImporteAyer = Convert.ToDecimal(c.ExecuteScalar())
        End Using

        ' Al menos siete dias de historia para la grafica
        Using c As New NpgsqlCommand(
            "WITH dias AS (SELECT generate_series(CURRENT_DATE - (@n::int - 1), CURRENT_DATE, '1 day')::date f)
             SELECT dias.f, COALESCE(SUM(d.total),0)
             FROM dias
             LEFT JOIN (SELECT d.fecha::date f, d.total
                        FROM ven_documentos d
                        INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                        INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
                        WHERE " & FamiliaVentas & " AND d.total >= 0 AND d.estatus <> 'CANCELADO'" & FiltroEmpresa() & ") d
               ON d.f = dias.f
             GROUP BY dias.f ORDER BY dias.f", cn)
            c.Parameters.AddWithValue("@n", Math.Max(dias, 7))
            Using dr = c.ExecuteReader()
                Do While dr.Read()
                    v.PorDia.Add(New PuntoSerieDTO With {
                        .Etiqueta = dr.GetDateTime(0).ToString("dd/MM"),
                        .Valor = dr.GetDecimal(1)})
                Loop
            End Using
        End Using

        ' Y la venta de hoy por hora
        Using c As New NpgsqlCommand("SELECT EXTRACT(HOUR FROM d.fecha)::int h, COALESCE(SUM(d.total),0)" & bas & " AND d.fecha::date = CURRENT_DATE GROUP BY h ORDER BY h", cn)
            Using dr = c.ExecuteReader()
                Do While dr.Read()
                    v.PorHora.Add(New PuntoSerieDTO With {
                        .Etiqueta = dr.GetInt32(0).ToString("00"),
                        .Valor = dr.GetDecimal(1)})
                Loop
            End Using
        End Using
        Return v
    End Function

    ' De donde salio cada peso. Un renglon por sitio de venta registrado en
    ' sync_sitios; el bloque del sitio sale del id del documento.
    ' Sin sitios remotos no hay desglose y se queda el total.
    Private Shared Function VentaPorOrigen(cn As NpgsqlConnection, dias As Integer) As List(Of VentaOrigenDTO)
        Dim resultado = New List(Of VentaOrigenDTO)()
        ' Antes de que exista la tabla, el panel no se cae
        Using p As New NpgsqlCommand("SELECT CASE WHEN to_regclass('sync_sitios') IS NULL THEN FALSE ELSE TRUE END", cn)
            If Not Convert.ToBoolean(p.ExecuteScalar()) Then Return resultado
        End Using
        ' 100 millones de folios por sitio: el bloque sale del id
        Dim bloques As New Dictionary(Of Integer, VentaOrigenDTO)()
        Dim sitiosRemotos = 0
        Using c As New NpgsqlCommand(
            "SELECT bloque_id, codigo, nombre, es_local, es_central, ultima_subida, ultima_conexion
             FROM sync_sitios WHERE activo ORDER BY es_local DESC, nombre", cn)
            Using dr = c.ExecuteReader()
                Do While dr.Read()
                    Dim bloque = dr.GetInt32(0)
                    If bloques.ContainsKey(bloque) Then Continue Do
                    Dim local = dr.GetBoolean(3)
                    If Not local Then sitiosRemotos += 1
                    bloques(bloque) = New VentaOrigenDTO With {
                        .Codigo = dr.GetString(1),
                        .Nombre = dr.GetString(2),
                        .EsEstaInstalacion = local, ' Para un sitio remoto vale su ultima subida
                        .AlCorte = If(Not local AndAlso Not dr.IsDBNull(5), dr.GetDateTime(5), CType(Nothing, Date?)),
                        .NuncaConecto = (Not local AndAlso dr.IsDBNull(6))}
                Loop
            End Using
        End Using
        ' Sin sitios remotos no hay desglose
        If sitiosRemotos = 0 Then Return resultado

        Using c As New NpgsqlCommand(
            "SELECT (d.id / " & TamanoBloque & ")::int bloque, COALESCE(SUM(d.total),0), COUNT(*), MAX(d.fecha)
             FROM ven_documentos d
             INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
             INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
             WHERE " & FamiliaVentas & " AND d.total >= 0 AND d.estatus <> 'CANCELADO'" & FiltroEmpresa() & "
               AND d.fecha::date > CURRENT_DATE - @n::int
             GROUP BY 1", cn)
            c.Parameters.AddWithValue("@n", Math.Max(1, dias))
            Using dr = c.ExecuteReader()
                Do While dr.Read()
                    Dim bloque = dr.GetInt32(0)
                    Dim o As VentaOrigenDTO = Nothing
                    If Not bloques.TryGetValue(bloque, o) Then
                        o = New VentaOrigenDTO With {
                            .Codigo = "BLOQUE " & bloque,
                            .Nombre = "Sin sitio registrado (bloque " & bloque & ")"}
                        bloques(bloque) = o
                    End If
                    o.Importe = dr.GetDecimal(1)
                    o.Documentos = Convert.ToInt32(dr.GetInt64(2))
                    o.UltimaVenta = dr.GetDateTime(3)
                Loop
            End Using
        End Using
        ' Esta instalacion solo sale si vendio; los sitios remotos salen
        ' siempre, aunque no hayan vendido, para que se note si se cayeron
        For Each o In bloques.Values
            If o.EsEstaInstalacion AndAlso o.Documentos = 0 Then Continue For
            resultado.Add(o)
        Next
        Return resultado.OrderByDescending(Function(o) o.Importe).ThenBy(Function(o) o.Nombre).ToList()
    End Function

    ' Que se vendio mas y donde. Se identifica al articulo por codigo y no
    ' por id porque los duplicados dan el mismo articulo con dos ids
    Private Shared Function TopProductos(cn As NpgsqlConnection, dias As Integer, origenes As List(Of VentaOrigenDTO)) As List(Of TopProductoDTO)
        Dim lista = New List(Of TopProductoDTO)()
        ' El origen que se pinta es el codigo corto del sitio; solo se
        ' buscan los codigos si hay desglose por origen
        Dim codigos As New Dictionary(Of Integer, String)()
        Using p As New NpgsqlCommand("SELECT CASE WHEN to_regclass('sync_sitios') IS NULL THEN FALSE ELSE TRUE END", cn)
            If Convert.ToBoolean(p.ExecuteScalar()) AndAlso origenes IsNot Nothing AndAlso origenes.Count > 0 Then
                Using s As New NpgsqlCommand("SELECT bloque_id, codigo FROM sync_sitios WHERE activo", cn)
                    Using dr = s.ExecuteReader()
                        Do While dr.Read()
                            If Not codigos.ContainsKey(dr.GetInt32(0)) Then codigos(dr.GetInt32(0)) = dr.GetString(1)
                        Loop
                    End Using
                End Using
            End If
        End Using

        ' La cantidad va convertida a la unidad base (cantidad por factor de
        ' conversion), para que presentaciones distintas sumen igual.
        Dim sel =
            "WITH r AS (
              SELECT (d.id / " & TamanoBloque & ")::int bloque, a.codigo, COALESCE(NULLIF(a.nombre_corto,''), a.descripcion) articulo,
                     COALESCE(u.codigo,'') unidad,
                     SUM(dd.cantidad * COALESCE(NULLIF(dd.factor_conversion,0),1)) cantidad, SUM(dd.total_linea) importe
              FROM ven_documentos_detalle dd
              INNER JOIN ven_documentos d ON d.id = dd.documento_id
              INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
              INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
              INNER JOIN cat_articulos a ON a.id = dd.articulo_id
              LEFT JOIN cat_unidades_medida u ON u.id = a.unidad_base_id
              WHERE " & FamiliaVentas & " AND d.total >= 0 AND d.estatus <> 'CANCELADO'" & FiltroEmpresa() & "
                AND d.fecha::date > CURRENT_DATE - @n::int
              GROUP BY 1,2,3,4),
            g AS (SELECT -1 bloque, codigo, articulo, unidad, SUM(cantidad) cantidad, SUM(importe) importe FROM r GROUP BY 2,3,4),
            todo AS (SELECT * FROM r UNION ALL SELECT * FROM g),
            rk AS (SELECT *, row_number() OVER (PARTITION BY bloque ORDER BY importe DESC, codigo) lugar FROM todo)
            SELECT bloque, lugar, codigo, articulo, unidad, cantidad, importe FROM rk WHERE lugar <= 10 ORDER BY bloque, lugar"

        Using c As New NpgsqlCommand(sel, cn)
            c.Parameters.AddWithValue("@n", Math.Max(1, dias))
            Using dr = c.ExecuteReader()
                Do While dr.Read()
                    Dim bloque = dr.GetInt32(0)
                    Dim origen As String
                    If bloque = -1 Then
                        origen = "GENERAL"
                    ElseIf codigos.ContainsKey(bloque) Then
                        origen = codigos(bloque)
                    ElseIf codigos.Count > 0 Then
                        origen = "BLOQUE " & bloque
                    Else
                        ' Sin sitios registrados no hay desglose que mostrar
                        Continue Do
                    End If
                    lista.Add(New TopProductoDTO With {
                        .Origen = origen,
                        .Lugar = Convert.ToInt32(dr.GetInt64(1)),
                        .Codigo = dr.GetString(2),
                        .Articulo = dr.GetString(3),
                        .Unidad = dr.GetString(4),
                        .Cantidad = dr.GetDecimal(5),
                        .Importe = dr.GetDecimal(6)})
                Loop
            End Using
        End Using
        Return lista
    End Function

    ' Los bloques con su codigo corto, para traducir un renglon a sitio
    Private Shared Function CodigosDeBloque(cn As NpgsqlConnection) As Dictionary(Of Integer, String)
        Dim codigos = New Dictionary(Of Integer, String)()
        Using p As New NpgsqlCommand("SELECT CASE WHEN to_regclass('sync_sitios') IS NULL THEN FALSE ELSE TRUE END", cn)
            If Not Convert.ToBoolean(p.ExecuteScalar()) Then Return codigos
        End Using
        Using c As New NpgsqlCommand("SELECT bloque_id, codigo FROM sync_sitios WHERE activo", cn)
            Using dr = c.ExecuteReader()
                Do While dr.Read()
                    If Not codigos.ContainsKey(dr.GetInt32(0)) Then codigos(dr.GetInt32(0)) = dr.GetString(1)
                Loop
            End Using
        End Using
        Return codigos
    End Function

    ' El bloque de un renglon traducido al nombre corto que ve la gente
    Private Shared Function OrigenDeBloque(bloque As Integer, codigos As Dictionary(Of Integer, String)) As String
        Return If(codigos.ContainsKey(bloque), codigos(bloque), "BLOQUE " & bloque)
    End Function

    ' Una linea por origen y dia, sin huecos: si un sitio no vendio un
    ' dia, igual sale su renglon en cero.
    Private Shared Function VentaPorDia(cn As NpgsqlConnection, dias As Integer, origenes As List(Of VentaOrigenDTO)) As List(Of VentaDiaDTO)
        Dim lista = New List(Of VentaDiaDTO)()
        Dim codigos = CodigosDeBloque(cn)
        Dim fechas = New List(Of Date)()
        For i As Integer = Math.Max(1, dias) - 1 To 0 Step -1
            fechas.Add(Date.Today.AddDays(-i))
        Next

        Dim filas = New Dictionary(Of String, VentaDiaDTO)()
        Dim sel =
            "SELECT (d.id / " & TamanoBloque & ")::int bloque, d.fecha::date, COALESCE(SUM(d.total),0), COUNT(*)
             FROM ven_documentos d
             INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
             INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
             WHERE " & FamiliaVentas & " AND d.total >= 0 AND d.estatus <> 'CANCELADO'" & FiltroEmpresa() & "
               AND d.fecha::date > CURRENT_DATE - @n::int
             GROUP BY 1,2"
        Using c As New NpgsqlCommand(sel, cn)
            c.Parameters.AddWithValue("@n", Math.Max(1, dias))
            Using dr = c.ExecuteReader()
                Do While dr.Read()
                    Dim fecha = dr.GetDateTime(1).Date
                    Dim importe = dr.GetDecimal(2)
                    Dim numDocs = Convert.ToInt32(dr.GetInt64(3))
                    ' Cada sitio cae dos veces: en su renglon y en el total
                    For Each destino As String In {If(codigos.Count > 0, OrigenDeBloque(dr.GetInt32(0), codigos), ""), "GENERAL"}
                        If destino = "" Then Continue For
                        Dim llave = destino & "|" & fecha.ToString("yyyyMMdd")
                        If Not filas.ContainsKey(llave) Then filas(llave) = New VentaDiaDTO With {.Origen = destino, .Fecha = fecha}
                        filas(llave).Importe += importe
                        filas(llave).Documentos += numDocs
                    Next
                Loop
            End Using
        End Using

        ' Primero el total y luego cada sitio, una fila por dia
        Dim destinos As New List(Of String) From {"GENERAL"}
        If origenes IsNot Nothing Then destinos.AddRange(origenes.Select(Function(o) o.Codigo))
        For Each destino In destinos.Distinct()
            For Each f In fechas
                Dim llave = destino & "|" & f.ToString("yyyyMMdd")
                lista.Add(If(filas.ContainsKey(llave), filas(llave), New VentaDiaDTO With {.Origen = destino, .Fecha = f}))
            Next
        Next
        Return lista
    End Function

    ' Los documentos detras de una linea de VentaPorDia. origen es el codigo
    ' del sitio, o GENERAL para la fila del total; con un sitio se filtra
    ' por su bloque de ids, no por sucursal.
    Public Shared Function DetalleDia(fecha As Date, origen As String) As List(Of VentaMovimientoDTO)
        Dim lista = New List(Of VentaMovimientoDTO)()
        ' Sin permiso se devuelve la lista vacia
        If Not Sesion.TienePermiso(PermisoTablero) OrElse Not Sesion.TienePermiso(PermisoVentas) Then Return lista

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim codigos = CodigosDeBloque(cn)

            Dim filtroSitio As String = ""
            origen = If(origen, "").Trim()
            If origen <> "" AndAlso Not origen.Equals("GENERAL", StringComparison.OrdinalIgnoreCase) Then
                Dim f = codigos.Where(Function(p) p.Value.Equals(origen, StringComparison.OrdinalIgnoreCase)).Select(Function(p) p.Key).DefaultIfEmpty(-1).First()
                If f < 0 AndAlso origen.StartsWith("BLOQUE ") Then Integer.TryParse(origen.Substring(7), f)
                If f < 0 Then Return lista
                filtroSitio = " AND d.id >= " & (TamanoBloque * f) & " AND d.id < " & (TamanoBloque * (f + 1))
            End If

            ' El mismo universo que alimenta la linea de VentaPorDia: la
            ' misma fecha y el mismo bloque traducido.
            Using c As New NpgsqlCommand(
                "SELECT d.id, " & FolioDocumento.FragmentoSql("d") & ", COALESCE(td.nombre, td.codigo), d.fecha, d.total, d.estatus,
                        COALESCE(u.nombre, u.usuario::text, ''), (d.id / " & TamanoBloque & ")::int,
                        COALESCE((SELECT string_agg(DISTINCT COALESCE(fp.nombre, 'Forma ' || p.forma_pago_id::text), ', ')
                                    FROM ven_documentos_pagos p LEFT JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id
                                   WHERE p.documento_id = d.id AND p.importe > 0), 'Credito'),
                        COALESCE(su.nombre, '')
                 FROM ven_documentos d
                 INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                 INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
                 LEFT JOIN sis_usuarios u ON u.id = d.usuario_id
                 LEFT JOIN cat_surtidores su ON su.id = d.surtidor_id
                 WHERE " & FamiliaVentas & " AND d.total >= 0 AND d.estatus <> 'CANCELADO'" & FiltroEmpresa() & filtroSitio & "
                   AND d.fecha::date = @f
                 ORDER BY d.fecha DESC, d.id DESC", cn)
                c.Parameters.AddWithValue("@f", fecha.Date)
                Using dr = c.ExecuteReader()
                    Do While dr.Read()
                        lista.Add(New VentaMovimientoDTO With {
                            .Id = dr.GetInt64(0),
                            .Folio = dr.GetString(1),
                            .Tipo = dr.GetString(2),
                            .Fecha = dr.GetDateTime(3),
                            .Total = dr.GetDecimal(4),
                            .Estatus = dr.GetString(5),
                            .Vendedor = dr.GetString(6),
                            .Origen = If(codigos.Count > 0, OrigenDeBloque(dr.GetInt32(7), codigos), ""),
                            .FormaPago = dr.GetString(8),
                            .Surtio = dr.GetString(9)})
                    Loop
                End Using
            End Using
        End Using
        Return lista
    End Function

    Private Shared Function Cobranza(cn As NpgsqlConnection) As CobranzaDTO
        Dim c As New CobranzaDTO()
        ' Solo documentos de cargo abiertos con saldo. Ver CondicionAbierto.
        Using cmd As New NpgsqlCommand(
            "SELECT
               COALESCE(SUM(d.saldo) FILTER (WHERE d.fecha_vencimiento < CURRENT_DATE),0) vencido,
               COUNT(*) FILTER (WHERE d.fecha_vencimiento < CURRENT_DATE) docs,
               COUNT(DISTINCT d.cliente_id) FILTER (WHERE d.fecha_vencimiento < CURRENT_DATE) clientes,
               COALESCE(SUM(d.saldo) FILTER (WHERE d.fecha_vencimiento >= CURRENT_DATE
                                               AND d.fecha_vencimiento < CURRENT_DATE + 7),0) por_vencer,
               COALESCE(SUM(d.saldo),0) total,
               COUNT(*) docs_abiertos,
               COUNT(DISTINCT d.cliente_id) clientes_saldo
             FROM ven_documentos d
             INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
             INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
             WHERE " & CondicionAbierto("cxc"), cn)
            Using dr = cmd.ExecuteReader()
                If dr.Read() Then
                    c.Vencido = dr.GetDecimal(0)
                    c.DocumentosVencidos = Convert.ToInt32(dr.GetInt64(1))
                    c.ClientesVencidos = Convert.ToInt32(dr.GetInt64(2))
                    c.PorVencer = dr.GetDecimal(3)
                    c.TotalAbierto = dr.GetDecimal(4)
                    c.SinVencer = c.TotalAbierto - c.Vencido
                    c.DocumentosAbiertos = Convert.ToInt32(dr.GetInt64(5))
                    c.ClientesConSaldo = Convert.ToInt32(dr.GetInt64(6))
                End If
            End Using
        End Using
        Return c
    End Function

    ' El mismo criterio para clientes y proveedores: documentos de cargo
    ' que afectan CxC/CxP, abiertos y con saldo, del tercero que toca.
    Private Shared Function CondicionAbierto(modulo As String) As String
        Return "td.afecta_cxc_cxp = TRUE AND td.naturaleza = 'CARGO' AND d.estatus = 'ABIERTO' AND d.saldo > 0 AND " & If(modulo = "cxp", "d.proveedor_id IS NOT NULL", "d.cliente_id IS NOT NULL") & FiltroEmpresa()
    End Function

    Private Shared Function Vencidos(cn As NpgsqlConnection, modulo As String) As VencidosDTO
        Dim v As New VencidosDTO() With {.Modulo = modulo}
        Dim col As String = If(modulo = "cxp", "proveedor_id", "cliente_id")
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(SUM(d.saldo) FILTER (WHERE d.fecha_vencimiento < CURRENT_DATE),0),
                    COUNT(*) FILTER (WHERE d.fecha_vencimiento < CURRENT_DATE),
                    COALESCE(SUM(d.saldo) FILTER (WHERE d.fecha_vencimiento >= CURRENT_DATE AND d.fecha_vencimiento < CURRENT_DATE + 7),0),
                    COUNT(DISTINCT d." & col & ") FILTER (WHERE d.fecha_vencimiento < CURRENT_DATE),
                    COALESCE(SUM(d.saldo),0), COUNT(*), COUNT(DISTINCT d." & col & ")
             FROM ven_documentos d
             INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
             INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
             WHERE " & CondicionAbierto(modulo), cn)
            Using dr = cmd.ExecuteReader()
                If dr.Read() Then
                    v.Vencido = dr.GetDecimal(0)
                    v.DocumentosVencidos = Convert.ToInt32(dr.GetInt64(1))
                    v.PorVencer = dr.GetDecimal(2)
                    v.TercerosVencidos = Convert.ToInt32(dr.GetInt64(3))
                    v.Saldo = dr.GetDecimal(4)
                    v.SinVencer = v.Saldo - v.Vencido
                    v.DocumentosAbiertos = Convert.ToInt32(dr.GetInt64(5))
                    v.TotalTerceros = Convert.ToInt32(dr.GetInt64(6))
                End If
            End Using
        End Using

        Dim tabla As String = If(modulo = "cxp", "cat_proveedores", "cat_clientes")

        ' Lista de terceros con saldo abierto, ordenada por lo que ya vencio.
        Using cmd As New NpgsqlCommand(
            "SELECT t.id, COALESCE(t.nombre,''), COUNT(*),
                    COALESCE(SUM(d.saldo) FILTER (WHERE d.fecha_vencimiento < CURRENT_DATE),0),
                    COALESCE(CURRENT_DATE - MIN(d.fecha_vencimiento)::date, 0),
                    SUM(d.saldo), MIN(d.fecha_vencimiento)::date
             FROM ven_documentos d
             INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
             INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
             INNER JOIN " & tabla & " t ON t.id = d." & col & "
             WHERE " & CondicionAbierto(modulo) & "
             GROUP BY t.id, t.nombre
             ORDER BY 4 DESC, SUM(d.saldo) DESC, t.nombre
             LIMIT " & (TopeTerceros + 1), cn)
            Using dr = cmd.ExecuteReader()
                Do While dr.Read()
                    v.Terceros.Add(New TerceroVencidoDTO With {
                        .Id = dr.GetInt32(0),
                        .Nombre = dr.GetString(1),
                        .Documentos = Convert.ToInt32(dr.GetInt64(2)),
                        .Vencido = dr.GetDecimal(3),
                        .DiasMaximo = Convert.ToInt32(dr(4)),
                        .Saldo = dr.GetDecimal(5),
                        .SinVencer = dr.GetDecimal(5) - dr.GetDecimal(3),
                        .Vencimiento = If(dr.IsDBNull(6), CType(Nothing, Date?), dr.GetDateTime(6))})
                Loop
            End Using
        End Using
        If v.Terceros.Count > TopeTerceros Then
            v.Terceros.RemoveAt(v.Terceros.Count - 1)
            v.Tope = TopeTerceros
        End If
        Return v
    End Function

    ' Los documentos abiertos de un cliente o proveedor, uno por uno, con
    ' cuantos dias lleva vencido cada uno.
    Public Shared Function VencidosDe(modulo As String, terceroId As Integer) As List(Of DocumentoVencidoDTO)
        modulo = If(modulo, "").Trim().ToLowerInvariant()
        If modulo <> "cxp" Then modulo = "cxc"
        Dim lista As New List(Of DocumentoVencidoDTO)()
        ' CONDICIONES BASICAS ANTES QUE NADA.
        If Not Sesion.TienePermiso(PermisoTablero) Then Return lista
        If Not Sesion.TienePermiso(PermisoDeVencidos(modulo)) Then Return lista

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT d.id, " & FolioDocumento.FragmentoSql("d") & ", COALESCE(td.nombre, td.codigo), d.fecha, COALESCE(d.fecha_vencimiento, d.fecha),
                        COALESCE(CURRENT_DATE - d.fecha_vencimiento::date, 0), d.total, d.saldo, COALESCE(s.nombre,'')
                 FROM ven_documentos d
                 INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                 INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
                 WHERE " & CondicionAbierto(modulo) & "
                   AND d." & If(modulo = "cxp", "proveedor_id", "cliente_id") & " = @t
                 ORDER BY d.fecha_vencimiento NULLS LAST, d.id", cn)
                cmd.Parameters.AddWithValue("@t", terceroId)
                Using dr = cmd.ExecuteReader()
                    Do While dr.Read()
                        lista.Add(New DocumentoVencidoDTO With {
                            .Id = dr.GetInt64(0),
                            .Folio = dr.GetString(1),
                            .Tipo = dr.GetString(2),
                            .Fecha = dr.GetDateTime(3),
                            .Vencimiento = dr.GetDateTime(4),
                            .DiasVencido = Convert.ToInt32(dr(5)),
                            .Total = dr.GetDecimal(6),
                            .Saldo = dr.GetDecimal(7),
                            .Sucursal = dr.GetString(8)})
                    Loop
                End Using
            End Using
        End Using
        Return lista
    End Function

    ' La lista de vencidos de clientes (cxc) o de proveedores (cxp)
    Public Shared Function ListaVencidos(modulo As String) As VencidosDTO
        modulo = If(modulo, "").Trim().ToLowerInvariant()
        If modulo <> "cxp" Then modulo = "cxc"
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return Vencidos(cn, modulo)
        End Using
    End Function

    ' el permiso que abre la lista del panel que se esta viendo.
    Public Shared Function PermisoDeVencidos(modulo As String) As String
        Return If(String.Equals(modulo, "cxp", StringComparison.OrdinalIgnoreCase), PermisoPagos, PermisoCobranza)
    End Function

    ' Los insumos de las recetas activas con su existencia por almacen. El
    ' consumo diario sale de las salidas de inventario de los ultimos dias.
    Private Shared Function Insumos(cn As NpgsqlConnection, dias As Integer) As List(Of InsumoTableroDTO)
        Dim lista = New List(Of InsumoTableroDTO)()
        Using cmd As New NpgsqlCommand(
            "WITH insumos AS (
               SELECT DISTINCT d.insumo_articulo_id AS articulo_id
               FROM pro_recetas_detalle d
               JOIN pro_recetas r ON r.id = d.receta_id AND r.activo = TRUE
               JOIN cat_articulos ra ON ra.id = r.articulo_id
               WHERE TRUE" & Sesion.FragmentoFiltroEmpresa("ra.empresa_id", False) & "
             )
             SELECT a.id, a.codigo, a.descripcion,
                    COALESCE(al.sucursal_id, 0), COALESCE(s.nombre, ''), al.id, al.nombre,
                    COALESCE(e.existencia, 0),
                    COALESCE(u.codigo, ''), COALESCE(ua.codigo, ''), COALESCE(a.factor_conversion, 1),
                    COALESCE(a.costo_promedio, a.costo_ultimo, 0),
                    COALESCE((SELECT SUM(m.cantidad) FROM inv_movimientos_inventario m
                              WHERE m.articulo_id = a.id AND m.almacen_id = al.id
                                AND m.naturaleza = 'SALIDA'
                                AND m.fecha >= CURRENT_DATE - make_interval(days => @dias)), 0)
             FROM insumos i
             JOIN cat_articulos a ON a.id = i.articulo_id AND a.activo = TRUE
             JOIN cat_existencias_articulo e ON e.articulo_id = a.id
             JOIN cat_almacenes al ON al.id = e.almacen_id AND al.activo = TRUE
             LEFT JOIN sis_sucursales s ON s.id = al.sucursal_id
             LEFT JOIN cat_unidades_medida u ON u.id = a.unidad_base_id
             LEFT JOIN cat_unidades_medida ua ON ua.id = a.unidad_alterna_id
             WHERE TRUE" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & FiltroSucursales("al.sucursal_id") & "
             ORDER BY COALESCE(s.nombre, ''), a.descripcion", cn)
            cmd.Parameters.AddWithValue("@dias", Math.Max(1, dias))
            Using dr = cmd.ExecuteReader()
                Do While dr.Read()
                    Dim consumo = dr.GetDecimal(12)
                    lista.Add(New InsumoTableroDTO With {
                        .ArticuloId = dr.GetInt32(0), .Codigo = dr.GetString(1), .Descripcion = dr.GetString(2),
                        .SucursalId = dr.GetInt32(3), .Sucursal = dr.GetString(4),
                        .AlmacenId = dr.GetInt32(5), .Almacen = dr.GetString(6),
                        .Existencia = dr.GetDecimal(7), .Unidad = dr.GetString(8), .UnidadPresentacion = dr.GetString(9), .Factor = dr.GetDecimal(10), .Costo = dr.GetDecimal(11),
                        .ConsumoDiario = Math.Round(consumo / Math.Max(1, dias), 4)})
                Loop
            End Using
        End Using
        Return lista
    End Function

    ' Cuanto se vendio, cuanto costo lo que se vendio y cuanto es la utilidad
    ' del rango, por dia y en el total.
    '
    ' Lo que se vendio antes de que el producto tuviera un costo calculado va
    ' en cero y por eso se nota. Se deja a la vista en vez de inventar un
    ' costo mediante una suposicion.
    Private Shared Function RangoVenta(cn As NpgsqlConnection, dias As Integer) As RangoVentaDTO
        Dim r As New RangoVentaDTO() With {.Dias = dias}
        Using cmd As New NpgsqlCommand(
            "WITH docs AS (SELECT d.id, d.fecha::date f, d.total FROM ven_documentos d
                             INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                             INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
                            WHERE " & FamiliaVentas & " AND td.afecta_inventario = true AND d.total >= 0 AND d.estatus <> 'CANCELADO'" & FiltroEmpresa() & "
                              AND d.fecha::date > CURRENT_DATE - @n::int),
                  det AS (SELECT dd.documento_id, SUM(dd.importe_neto) venta, SUM(dd.costo_unitario * dd.cantidad) costo
                            FROM ven_documentos_detalle dd INNER JOIN docs ON docs.id = dd.documento_id GROUP BY dd.documento_id),
                  dias AS (SELECT generate_series(CURRENT_DATE - (@n::int - 1), CURRENT_DATE, '1 day')::date f)
             SELECT dias.f, COUNT(docs.id), ROUND(COALESCE(SUM(docs.total), 0), 4),
                    ROUND(COALESCE(SUM(det.venta), 0), 4), ROUND(COALESCE(SUM(det.costo), 0), 4)
               FROM dias LEFT JOIN docs ON docs.f = dias.f LEFT JOIN det ON det.documento_id = docs.id
              GROUP BY dias.f ORDER BY dias.f DESC", cn)
            cmd.Parameters.AddWithValue("@n", dias)
            Using dr = cmd.ExecuteReader()
                Do While dr.Read()
                    Dim d As New UtilidadDiaDTO() With {.Fecha = dr.GetDateTime(0).Date, .Documentos = Convert.ToInt32(dr.GetInt64(1)), .Total = Math.Round(dr.GetDecimal(2), 2), .Venta = Math.Round(dr.GetDecimal(3), 2), .Costo = Math.Round(dr.GetDecimal(4), 2)}
                    d.Utilidad = d.Venta - d.Costo
                    d.Porcentaje = If(d.Venta = 0, 0, Math.Round(d.Utilidad / d.Venta * 100, 2))
                    r.PorDia.Add(d)
                Loop
            End Using
        End Using
        r.Total = r.PorDia.Sum(Function(d) d.Total) : r.Documentos = r.PorDia.Sum(Function(d) d.Documentos) : r.Venta = r.PorDia.Sum(Function(d) d.Venta) : r.Costo = r.PorDia.Sum(Function(d) d.Costo)
        r.Utilidad = r.Venta - r.Costo
        r.Porcentaje = If(r.Venta = 0, 0, Math.Round(r.Utilidad / r.Venta * 100, 2))
        r.PorFormaPago = VentaPorFormaPago(cn, dias)
        Return r
    End Function

    ' Para ver no solo cuanto se vendio, sino cuanto de utilidad se obtuvo
    ' por cada forma de pago. La utilidad se atribuye a las formas de pago
    ' en proporcion a lo que cada una aporta a cada documento, porque un
    ' ticket puede pagarse con varias formas.
    Private Shared Function VentaPorFormaPago(cn As NpgsqlConnection, dias As Integer) As List(Of VentaFormaPagoDTO)
        Dim lista = New List(Of VentaFormaPagoDTO)()
        Using cmd As New NpgsqlCommand(
            "WITH docs AS (SELECT d.id FROM ven_documentos d
                             INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                             INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
                            WHERE " & FamiliaVentas & " AND td.afecta_inventario = true AND d.total >= 0 AND d.estatus <> 'CANCELADO'" & FiltroEmpresa() & "
                              AND d.fecha::date > CURRENT_DATE - @n::int),
                  det AS (SELECT dd.documento_id, SUM(dd.importe_neto) venta, SUM(dd.costo_unitario * dd.cantidad) costo
                            FROM ven_documentos_detalle dd INNER JOIN docs ON docs.id = dd.documento_id GROUP BY dd.documento_id),
                  pag AS (SELECT p.documento_id, p.forma_pago_id, SUM(p.importe) imp
                            FROM ven_documentos_pagos p INNER JOIN docs ON docs.id = p.documento_id WHERE p.importe > 0 GROUP BY 1, 2),
                  tot AS (SELECT documento_id, SUM(imp) t FROM pag GROUP BY 1)
             SELECT CASE WHEN pag.documento_id IS NULL THEN 'Sin pago registrado (credito o importada)' ELSE COALESCE(fp.nombre, 'Forma ' || pag.forma_pago_id::text) END forma,
                    COUNT(DISTINCT det.documento_id),
                    ROUND(COALESCE(SUM(det.venta * COALESCE(pag.imp / NULLIF(tot.t, 0), 1)), 0), 4),
                    ROUND(COALESCE(SUM(det.costo * COALESCE(pag.imp / NULLIF(tot.t, 0), 1)), 0), 4)
               FROM det
               LEFT JOIN pag ON pag.documento_id = det.documento_id
               LEFT JOIN tot ON tot.documento_id = det.documento_id
               LEFT JOIN cat_formas_pago fp ON fp.id = pag.forma_pago_id
              GROUP BY 1 ORDER BY 3 DESC", cn)
            cmd.Parameters.AddWithValue("@n", dias)
            Using dr = cmd.ExecuteReader()
                Do While dr.Read()
                    Dim r As New VentaFormaPagoDTO() With {.FormaPago = dr.GetString(0), .Documentos = Convert.ToInt32(dr.GetInt64(1)), .Venta = Math.Round(dr.GetDecimal(2), 2), .Costo = Math.Round(dr.GetDecimal(3), 2)}
                    r.Utilidad = r.Venta - r.Costo
                    r.Porcentaje = If(r.Venta = 0, 0, Math.Round(r.Utilidad / r.Venta * 100, 2))
                    lista.Add(r)
                Loop
            End Using
        End Using
        Return lista
    End Function

    ' Los tickets de una forma de pago (o de todas con forma vacia), cada uno
    ' con lo que esa forma aporta y lo que ese pedazo le deja de utilidad. La
    ' utilidad va prorrateada entre las formas de pago igual que la de arriba,
    ' y no siempre es lo que deja el total del ticket.
    Public Shared Function TicketsUtilidad(dias As Integer, forma As String, fecha As Date?) As List(Of TicketUtilidadDTO)
        Dim lista As New List(Of TicketUtilidadDTO)()
        If Not Sesion.TienePermiso(PermisoTablero) OrElse Not Sesion.TienePermiso(PermisoVentas) Then Return lista
        forma = If(forma, "").Trim()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "WITH docs AS (SELECT d.id FROM ven_documentos d
                                 INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                                 INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
                                WHERE " & FamiliaVentas & " AND td.afecta_inventario = true AND d.total >= 0 AND d.estatus <> 'CANCELADO'" & FiltroEmpresa() & "
                                  AND d.fecha::date > CURRENT_DATE - @n::int" & If(fecha.HasValue, " AND d.fecha::date = @f", "") & "),
                      det AS (SELECT dd.documento_id, SUM(dd.importe_neto) venta, SUM(dd.costo_unitario * dd.cantidad) costo
                                FROM ven_documentos_detalle dd INNER JOIN docs ON docs.id = dd.documento_id GROUP BY dd.documento_id),
                      pag AS (SELECT p.documento_id, p.forma_pago_id, SUM(p.importe) imp
                                FROM ven_documentos_pagos p INNER JOIN docs ON docs.id = p.documento_id WHERE p.importe > 0 GROUP BY 1, 2),
                      tot AS (SELECT documento_id, SUM(imp) t FROM pag GROUP BY 1),
                      rep AS (SELECT det.documento_id,
                                     CASE WHEN pag.documento_id IS NULL THEN 'Sin pago registrado (credito o importada)' ELSE COALESCE(fp.nombre, 'Forma ' || pag.forma_pago_id::text) END forma,
                                     COALESCE(pag.imp / NULLIF(tot.t, 0), 1) parte, det.venta, det.costo
                                FROM det
                                LEFT JOIN pag ON pag.documento_id = det.documento_id
                                LEFT JOIN tot ON tot.documento_id = det.documento_id
                                LEFT JOIN cat_formas_pago fp ON fp.id = pag.forma_pago_id)
                 SELECT d.id, " & FolioDocumento.FragmentoSql("d") & ", COALESCE(td.nombre, td.codigo), d.fecha, d.total,
                        COALESCE(c.nombre, ''), COALESCE(u.nombre, u.usuario::text, ''), rep.forma, rep.parte,
                        ROUND(rep.venta * rep.parte, 4), ROUND(rep.costo * rep.parte, 4)
                   FROM rep
                   INNER JOIN ven_documentos d ON d.id = rep.documento_id
                   INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                   LEFT JOIN cat_clientes c ON c.id = d.cliente_id
                   LEFT JOIN sis_usuarios u ON u.id = d.usuario_id
                  WHERE (@forma = '' OR rep.forma = @forma)
                  ORDER BY d.fecha DESC, d.id DESC", cn)
                cmd.Parameters.AddWithValue("@n", dias)
                cmd.Parameters.AddWithValue("@forma", forma)
                If fecha.HasValue Then cmd.Parameters.AddWithValue("@f", fecha.Value.Date)
                Using dr = cmd.ExecuteReader()
                    Do While dr.Read()
                        Dim r As New TicketUtilidadDTO() With {.Id = dr.GetInt64(0), .Folio = dr.GetString(1), .Tipo = dr.GetString(2), .Fecha = dr.GetDateTime(3), .Total = dr.GetDecimal(4), .Cliente = dr.GetString(5), .Vendedor = dr.GetString(6), .FormaPago = dr.GetString(7), .Parte = Math.Round(dr.GetDecimal(8), 4), .Venta = Math.Round(dr.GetDecimal(9), 2), .Costo = Math.Round(dr.GetDecimal(10), 2)}
                        r.Utilidad = r.Venta - r.Costo
                        r.Porcentaje = If(r.Venta = 0, 0, Math.Round(r.Utilidad / r.Venta * 100, 2))
                        lista.Add(r)
                    Loop
                End Using
            End Using
        End Using
        Return lista
    End Function

    ' Partidas tal y como van en el documento, con su utilidad.
    Public Shared Function TicketUtilidad(documentoId As Long) As TicketDetalleUtilidadDTO
        ' CONDICIONES BASICAS ANTES QUE NADA.
        If Not Sesion.TienePermiso(PermisoTablero) OrElse Not Sesion.TienePermiso(PermisoVentas) Then Return Nothing
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim r As TicketDetalleUtilidadDTO = Nothing
            Using cmd As New NpgsqlCommand(
                "SELECT d.id, " & FolioDocumento.FragmentoSql("d") & ", COALESCE(td.nombre, td.codigo), d.fecha, d.total, d.estatus,
                        COALESCE(c.nombre, ''), COALESCE(u.nombre, u.usuario::text, ''),
                        COALESCE((SELECT string_agg(DISTINCT COALESCE(fp.nombre, 'Forma ' || p.forma_pago_id::text), ', ')
                                    FROM ven_documentos_pagos p LEFT JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id
                                   WHERE p.documento_id = d.id AND p.importe > 0), 'Sin pago registrado (credito o importada)')
                 FROM ven_documentos d
                 INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                 INNER JOIN sis_sucursales s ON s.id = d.sucursal_id
                 LEFT JOIN cat_clientes c ON c.id = d.cliente_id
                 LEFT JOIN sis_usuarios u ON u.id = d.usuario_id
                 WHERE d.id = @id AND " & FamiliaVentas & FiltroEmpresa(), cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then
                        r = New TicketDetalleUtilidadDTO() With {.Id = dr.GetInt64(0), .Folio = dr.GetString(1), .Tipo = dr.GetString(2), .Fecha = dr.GetDateTime(3), .Total = dr.GetDecimal(4), .Estatus = dr.GetString(5), .Cliente = dr.GetString(6), .Vendedor = dr.GetString(7), .FormaPago = dr.GetString(8), .Parte = 1}
                    End If
                End Using
            End Using
            If r Is Nothing Then Return Nothing
            Using cmd As New NpgsqlCommand(
                "SELECT dd.codigo_articulo, dd.descripcion_articulo, dd.cantidad, COALESCE(um.codigo, ''), dd.precio_unitario,
                        dd.importe_neto, dd.costo_unitario, dd.costo_unitario * dd.cantidad
                 FROM ven_documentos_detalle dd
                 LEFT JOIN cat_unidades_medida um ON um.id = dd.unidad_id
                 WHERE dd.documento_id = @id ORDER BY dd.renglon, dd.id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    Do While dr.Read()
                        Dim l As New RenglonUtilidadDTO() With {.Codigo = dr.GetString(0), .Descripcion = dr.GetString(1), .Cantidad = dr.GetDecimal(2), .Unidad = dr.GetString(3), .PrecioUnitario = dr.GetDecimal(4), .Venta = Math.Round(dr.GetDecimal(5), 2), .CostoUnitario = dr.GetDecimal(6), .Costo = Math.Round(dr.GetDecimal(7), 2)}
                        l.Utilidad = l.Venta - l.Costo
                        l.Porcentaje = If(l.Venta = 0, 0, Math.Round(l.Utilidad / l.Venta * 100, 2))
                        r.Renglones.Add(l)
                    Loop
                End Using
            End Using
            r.Venta = r.Renglones.Sum(Function(x) x.Venta) : r.Costo = r.Renglones.Sum(Function(x) x.Costo)
            r.Utilidad = r.Venta - r.Costo
            r.Porcentaje = If(r.Venta = 0, 0, Math.Round(r.Utilidad / r.Venta * 100, 2))
            Return r
        End Using
    End Function

    ' Los articulos que ya bajaron de su limite, sin esperar a que se acaben
    ' del todo. El limite son los marcados en el catalogo, no se inventa
    ' ninguno.
    Public Shared Function BajoMinimo() As List(Of ArticuloBajoMinimoDTO)
        If Not Sesion.TienePermiso(PermisoInventario) Then Return New List(Of ArticuloBajoMinimoDTO)()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim lista As New List(Of ArticuloBajoMinimoDTO)()
            Using cmd As New NpgsqlCommand(
                "SELECT a.id, a.codigo, a.descripcion, COALESCE(al.nombre, ''), e.existencia,
                        CASE WHEN e.punto_reorden > 0 THEN e.punto_reorden WHEN e.minimo > 0 THEN e.minimo ELSE e.maximo END,
                        CASE WHEN e.punto_reorden > 0 THEN 'reorden' WHEN e.minimo > 0 THEN 'minimo' ELSE 'maximo' END,
                        COALESCE(u.codigo, '')
                 FROM cat_articulos a
                 INNER JOIN cat_existencias_articulo e ON e.articulo_id = a.id
                 LEFT JOIN cat_almacenes al ON al.id = e.almacen_id
                 LEFT JOIN cat_unidades_medida u ON u.id = a.unidad_base_id
                 WHERE a.activo = TRUE AND (e.punto_reorden > 0 OR e.minimo > 0 OR e.maximo > 0)
                   AND e.existencia <= CASE WHEN e.punto_reorden > 0 THEN e.punto_reorden WHEN e.minimo > 0 THEN e.minimo ELSE e.maximo END" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False) & "
                 ORDER BY (e.existencia <= 0) DESC, a.descripcion", cn)
                Using dr = cmd.ExecuteReader()
                    Do While dr.Read()
                        lista.Add(New ArticuloBajoMinimoDTO() With {.ArticuloId = dr.GetInt32(0), .Codigo = dr.GetString(1), .Articulo = dr.GetString(2), .Almacen = dr.GetString(3), .Existencia = dr.GetDecimal(4), .Limite = dr.GetDecimal(5), .QueLimite = dr.GetString(6), .Unidad = dr.GetString(7)})
                    Loop
                End Using
            End Using
            Return lista
        End Using
    End Function

    ' Cuantos articulos se pueden vender abajo de su costo
    Private Shared Function AbajoDelCosto() As Integer
        Return ArticulosPos.ObtenerCatalogoGeneral("", Nothing, False, Nothing, Nothing, Nothing, Nothing, False, Nothing, Nothing, 1, 0, True, False, False).Rows.Count
    End Function

    Private Shared Function Inventario(cn As NpgsqlConnection) As InventarioDTO
        Dim i As New InventarioDTO()
        Using cmd As New NpgsqlCommand(
            "SELECT
               COUNT(*) FILTER (WHERE e.existencia <= CASE WHEN e.punto_reorden > 0 THEN e.punto_reorden
                                                           WHEN e.minimo > 0 THEN e.minimo ELSE e.maximo END),
               COUNT(*) FILTER (WHERE e.existencia <= 0)
             FROM cat_articulos a
             INNER JOIN cat_existencias_articulo e ON e.articulo_id = a.id
             WHERE a.activo = TRUE AND (e.punto_reorden > 0 OR e.minimo > 0 OR e.maximo > 0)" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False), cn)
            Using dr = cmd.ExecuteReader()
                If dr.Read() Then
                    i.BajoMinimo = Convert.ToInt32(dr.GetInt64(0))
                    i.Agotados = Convert.ToInt32(dr.GetInt64(1))
                End If
            End Using
        End Using
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(SUM(e.existencia * COALESCE(a.costo_promedio, a.costo_ultimo, 0)),0)
             FROM cat_articulos a
             INNER JOIN cat_existencias_articulo e ON e.articulo_id = a.id
             WHERE a.activo = TRUE AND e.existencia > 0" & Sesion.FragmentoFiltroEmpresa("a.empresa_id", False), cn)
            i.ValorInventario = Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
        Return i
    End Function

    ' Los cortes de caja cerrados en los ultimos dias, del mas reciente al
    ' mas viejo, con la diferencia entre lo esperado y lo contado.
    Private Shared Function Cortes(cn As NpgsqlConnection, dias As Integer) As CortesTableroDTO
        Dim c As New CortesTableroDTO() With {.Dias = dias}
        Using cmd As New NpgsqlCommand(
            "SELECT ses.id, s.nombre, COALESCE(cj.descripcion,''), COALESCE(uc.nombre, ua.nombre, ''),
                    ses.fecha_apertura, ses.fecha_cierre,
                    COALESCE(ses.efectivo_esperado,0), COALESCE(ses.efectivo_auditado, ses.efectivo_contado, 0),
                    COALESCE(ses.diferencia_auditada, ses.diferencia, 0),
                    ses.diferencia_auditada IS NOT NULL, ses.cierre_automatico AND ses.diferencia_auditada IS NULL
             FROM ven_caja_sesiones ses
             INNER JOIN sis_sucursales s ON s.id = ses.sucursal_id
             LEFT JOIN cat_cajas cj ON cj.id = ses.caja_id
             LEFT JOIN sis_usuarios ua ON ua.id = ses.usuario_apertura_id
             LEFT JOIN sis_usuarios uc ON uc.id = ses.usuario_cierre_id
             WHERE ses.estatus = 'CERRADA' AND ses.fecha_cierre::date > CURRENT_DATE - @n::int" & FiltroSucursales("ses.sucursal_id") & FiltroEmpresa() & "
             ORDER BY ses.fecha_cierre DESC
             LIMIT " & (TopeListas + 1), cn)
            cmd.Parameters.AddWithValue("@n", dias)
            Using dr = cmd.ExecuteReader()
                Do While dr.Read()
                    Dim k As New CorteTableroDTO() With {.Id = dr.GetInt64(0), .Sucursal = dr.GetString(1), .Caja = dr.GetString(2), .Cajero = dr.GetString(3), .Apertura = dr.GetDateTime(4), .Cierre = dr.GetDateTime(5), .Esperado = dr.GetDecimal(6), .Contado = dr.GetDecimal(7), .Diferencia = dr.GetDecimal(8), .Auditado = dr.GetBoolean(9), .SinContar = dr.GetBoolean(10)}
                    k.Faltante = (k.Diferencia < 0)
                    c.Cortes.Add(k)
                Loop
            End Using
        End Using
        If c.Cortes.Count > TopeListas Then c.Cortes.RemoveAt(c.Cortes.Count - 1) : c.Tope = TopeListas
        c.ConFaltante = c.Cortes.Where(Function(k) k.Faltante).Count()
        c.TotalFaltante = c.Cortes.Where(Function(k) k.Faltante).Sum(Function(k) k.Diferencia)
        c.TotalSobrante = c.Cortes.Where(Function(k) k.Diferencia > 0).Sum(Function(k) k.Diferencia)
        c.SinContar = c.Cortes.Where(Function(k) k.SinContar).Count()
        Return c
    End Function

    ' El dinero suelto de la tienda: depositos y retiros de caja capturados a
    ' mano, sin documento, con su concepto y quien lo hizo. Los de proveedor o
    ' cliente nacen solos cuando se paga o se cobra y no entran aqui.
    '
    ' Tambien entran los gastos de la tesoreria (documentos TS0202).
    Private Shared Function GastosIngresos(cn As NpgsqlConnection, dias As Integer, verCaja As Boolean, verGastos As Boolean) As GastosIngresosDTO
        Dim g As New GastosIngresosDTO() With {.Dias = dias}
        Dim partes As New List(Of String)()
        ' Lo manual, lo que captura el usuario.
        If verCaja Then
            partes.Add("SELECT m.fecha, CASE WHEN m.naturaleza = 'INGRESO' THEN 'Ingreso' WHEN m.concepto_gasto_id IS NOT NULL THEN 'Gasto de caja' ELSE 'Retiro' END,
                        m.naturaleza = 'INGRESO', TRIM(COALESCE(cg.nombre,'') || CASE WHEN cg.nombre IS NOT NULL AND COALESCE(m.concepto,'') <> '' THEN ' · ' ELSE '' END || COALESCE(m.concepto,'')),
                        s.nombre || COALESCE(' · ' || cj.descripcion, ''), COALESCE(u.nombre,''), m.importe
                 FROM ven_caja_movimientos m
                 INNER JOIN ven_caja_sesiones ses ON ses.id = m.caja_sesion_id
                 INNER JOIN sis_sucursales s ON s.id = ses.sucursal_id
                 LEFT JOIN cat_cajas cj ON cj.id = ses.caja_id
                 LEFT JOIN cat_conceptos_gasto cg ON cg.id = m.concepto_gasto_id
                 LEFT JOIN sis_usuarios u ON u.id = m.usuario_id
                 WHERE m.tipo_movimiento IN ('DEPOSITO','RETIRO') AND m.documento_id IS NULL
                   AND COALESCE(m.estatus,'VIGENTE') <> 'CANCELADO' AND m.movimiento_cancelado_id IS NULL
                   AND m.fecha::date > CURRENT_DATE - @n::int" & FiltroSucursales("ses.sucursal_id") & FiltroEmpresa())
        End If
        ' Los gastos de la tesoreria (documentos TS0202).
        If verGastos Then
            partes.Add("SELECT d.fecha, 'Gasto', FALSE, TRIM(COALESCE(cg.nombre,'') || CASE WHEN COALESCE(d.observaciones,'') <> '' THEN ' · ' || d.observaciones ELSE '' END),
                        'Tesoreria · folio ' || (" & FolioDocumento.FragmentoSql("d") & "), COALESCE(u.nombre,''), d.total
                 FROM ven_documentos d
                 INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
                 LEFT JOIN sis_sucursales s ON s.id = d.sucursal_id
                 LEFT JOIN cat_conceptos_gasto cg ON cg.id = d.concepto_gasto_id
                 LEFT JOIN sis_usuarios u ON u.id = d.usuario_id
                 WHERE td.codigo = 'TS0202' AND d.total > 0 AND d.estatus <> 'CANCELADO'
                   AND d.fecha::date > CURRENT_DATE - @n::int" & FiltroEmpresa())
        End If
        Using cmd As New NpgsqlCommand(String.Join(" UNION ALL ", partes) & " ORDER BY 1 DESC LIMIT " & (TopeListas + 1), cn)
            cmd.Parameters.AddWithValue("@n", dias)
            Using dr = cmd.ExecuteReader()
                Do While dr.Read()
                    g.Movimientos.Add(New MovimientoDineroDTO() With {.Fecha = dr.GetDateTime(0), .Tipo = dr.GetString(1), .EsIngreso = dr.GetBoolean(2), .Concepto = dr.GetString(3), .Donde = dr.GetString(4), .Usuario = dr.GetString(5), .Importe = dr.GetDecimal(6)})
                Loop
            End Using
        End Using
        If g.Movimientos.Count > TopeListas Then g.Movimientos.RemoveAt(g.Movimientos.Count - 1) : g.Tope = TopeListas
        g.Ingresos = g.Movimientos.Where(Function(m) m.EsIngreso).Sum(Function(m) m.Importe)
        g.Egresos = g.Movimientos.Where(Function(m) Not m.EsIngreso).Sum(Function(m) m.Importe)
        Return g
    End Function

    Private Shared Function Replica(cn As NpgsqlConnection) As ReplicaDTO
        Dim r As New ReplicaDTO()
        ' La tabla solo existe despues de instalar la replica. Antes de eso
        ' todo vale cero.
        Using p As New NpgsqlCommand("SELECT CASE WHEN to_regclass('sync_sitios') IS NULL THEN FALSE ELSE TRUE END", cn)
            If Not Convert.ToBoolean(p.ExecuteScalar()) Then Return r
        End Using
        Using cmd As New NpgsqlCommand(
            "SELECT COUNT(*) FILTER (WHERE NOT es_local),
                    COUNT(*) FILTER (WHERE NOT es_local AND ultima_conexion > CURRENT_TIMESTAMP - INTERVAL '15 minutes'),
                    MAX(ultima_conexion) FILTER (WHERE NOT es_local),
                    COALESCE(MAX(ultimo_error) FILTER (WHERE NOT es_local AND ultimo_error <> ''),''),
                    COUNT(*) FILTER (WHERE es_local)
             FROM sync_sitios WHERE activo", cn)
            Using dr = cmd.ExecuteReader()
                If dr.Read() Then
                    r.Sitios = Convert.ToInt32(dr.GetInt64(0))
                    r.SitiosAlDia = Convert.ToInt32(dr.GetInt64(1))
                    If Not dr.IsDBNull(2) Then r.UltimaConexion = dr.GetDateTime(2)
                    r.Error_ = dr.GetString(3)
                    ' Hay un sitio local registrado
                    r.EsSitio = dr.GetInt64(4) > 0
                End If
            End Using
        End Using
        Return r
    End Function

    ' Los semaforos del tablero.
    Private Shared Sub AgregarPendientes(cn As NpgsqlConnection, r As TableroDTO)
        ' Los avisos del sistema entran siempre como urgentes.
        For Each a As String In AvisosSistemaPos.Obtener()
            r.Pendientes.Add(New PendienteTableroDTO With {.Texto = a,
                .Nivel = "danger", .Href = "/salud.html"})
        Next

        ' Turnos de caja de dias anteriores que siguen abiertos: se quedaron
        ' sin cerrar y el efectivo sigue sin contarse.
        If Sesion.TienePermiso(PermisoCortes) OrElse Sesion.TienePermiso("posCaja") Then
            Using cmd As New NpgsqlCommand(
                "SELECT COUNT(*) FROM ven_caja_sesiones cs
                 INNER JOIN sis_sucursales s ON s.id = cs.sucursal_id
                 WHERE cs.estatus = 'ABIERTA' AND cs.fecha_apertura::date < CURRENT_DATE" & FiltroEmpresa(), cn)
                Dim n = Convert.ToInt32(cmd.ExecuteScalar())
                If n > 0 Then
                    r.Pendientes.Add(New PendienteTableroDTO With {.Texto = n & If(n = 1, " turno de caja quedo abierto de un dia anterior", " turnos de caja quedaron abiertos de dias anteriores"),
                        .Nivel = "warn", .Href = "/pos/gestion.html"})
                End If
            End Using
        End If

        ' Cortes con faltante
        If r.Cortes IsNot Nothing AndAlso r.Cortes.ConFaltante > 0 Then
            r.Pendientes.Add(New PendienteTableroDTO With {.Texto = r.Cortes.ConFaltante & " corte(s) de caja con faltante en los ultimos " & r.Cortes.Dias & " dias",
                .Nivel = "danger", .Href = "#cardCortes"})
        End If

        ' Cobranza vencida
        If r.Cobranza IsNot Nothing AndAlso r.Cobranza.DocumentosVencidos > 0 Then
            r.Pendientes.Add(New PendienteTableroDTO With {.Texto = r.Cobranza.DocumentosVencidos & " documento(s) vencidos de " & r.Cobranza.ClientesVencidos & " cliente(s)",
                .Nivel = "warn", .Href = "/cobranza/panel.html?modulo=cxc"})
        End If

        ' Articulos con limite capturado que se quedaron en cero. Los que solo
        ' bajan del limite no se cuentan porque son rutina del dia.
        If r.Inventario IsNot Nothing AndAlso r.Inventario.Agotados > 0 Then
            r.Pendientes.Add(New PendienteTableroDTO With {.Texto = r.Inventario.Agotados & " articulo(s) con limite capturado se quedaron en cero",
                .Nivel = "warn", .Href = "#cardBajoMinimo"})
        End If

        ' Sitios remotos que no se han conectado en los ultimos 15 minutos
        If r.Replica IsNot Nothing AndAlso r.Replica.Sitios > 0 AndAlso r.Replica.SitiosAlDia < r.Replica.Sitios Then
            r.Pendientes.Add(New PendienteTableroDTO With {.Texto = (r.Replica.Sitios - r.Replica.SitiosAlDia) & " sitio(s) sin replicar en los ultimos 15 minutos",
                .Nivel = "danger", .Href = "/replica/tablero.html"})
        End If
    End Sub

    Public Class VentaDelDiaDTO
        Public Property Importe As Decimal
        Public Property Documentos As Integer
        Public Property ImporteAyer As Decimal
        Public Property TicketPromedio As Decimal
        Public Property PorDia As New List(Of PuntoSerieDTO)()
        Public Property PorHora As New List(Of PuntoSerieDTO)()
        ' De donde salio cada peso: un renglon por sitio de venta
        Public Property PorOrigen As New List(Of VentaOrigenDTO)()
        ' Los articulos que mas se vendieron, total y por sitio
        Public Property TopProductos As New List(Of TopProductoDTO)()
        Public Property DiasTop As Integer
        ' Lo mismo del total y del desglose, pero por dia, semana y mes
        Public Property Periodos As New List(Of PeriodoVentaDTO)()
        ' Cuanto se vende y cuanto se deja de utilidad en el rango.
        Public Property Rango As New RangoVentaDTO()
    End Class

    Public Class RangoVentaDTO
        Public Property Dias As Integer
        Public Property Total As Decimal
        Public Property Documentos As Integer
        ' Lo que se vendio y el margen del rango
        Public Property Venta As Decimal
        Public Property Costo As Decimal
        Public Property Utilidad As Decimal
        Public Property Porcentaje As Decimal
        Public Property PorDia As New List(Of UtilidadDiaDTO)()
        Public Property PorFormaPago As New List(Of VentaFormaPagoDTO)()
    End Class

    ' Un renglon por dia: lo que se vendio y lo que dejo de ganancia
    Public Class UtilidadDiaDTO
        Public Property Fecha As Date
        Public Property Documentos As Integer
        Public Property Total As Decimal
        Public Property Venta As Decimal
        Public Property Costo As Decimal
        Public Property Utilidad As Decimal
        Public Property Porcentaje As Decimal
    End Class

    ' El mismo desglose pero de un periodo fijo de dias.
    Public Class PeriodoVentaDTO
        Public Property Clave As String = ""
        Public Property Nombre As String = ""
        Public Property Dias As Integer
        Public Property PorOrigen As New List(Of VentaOrigenDTO)()
        Public Property TopProductos As New List(Of TopProductoDTO)()
        ' La venta diaria del total y de cada sitio
        Public Property PorDia As New List(Of VentaDiaDTO)()
        Public Property PorFormaPago As New List(Of VentaFormaPagoDTO)()
    End Class

    ' Una venta por origen y por dia, sin huecos.
    ' Origen "GENERAL" es el total de todos los sitios.
    Public Class VentaDiaDTO
        Public Property Origen As String = ""
        Public Property Fecha As Date
        Public Property Importe As Decimal
        Public Property Documentos As Integer
    End Class

    ' Un documento detras de una fila de VentaPorDia, con su vendedor.
    Public Class VentaMovimientoDTO
        Public Property Id As Long
        Public Property Folio As String = ""
        Public Property Tipo As String = ""
        Public Property Fecha As Date
        Public Property Total As Decimal
        Public Property Estatus As String = ""
        Public Property Vendedor As String = ""
        ' A que sitio de venta toco cada documento. Se amarra por el mismo
        ' bloque de sync_sitios que arma VentaPorOrigen, no por sucursal.
        Public Property Origen As String = ""
        ' Con que se cobro el ticket; sin pagos registrados queda "Credito".
        Public Property FormaPago As String = ""
        ' El surtidor del documento, si tiene.
        Public Property Surtio As String = ""
    End Class

    ' Que se vendio mas, y donde.
    Public Class TopProductoDTO
        ' El codigo corto del sitio que lo vendio, o GENERAL
        Public Property Origen As String = ""
        Public Property Lugar As Integer
        Public Property Codigo As String = ""
        Public Property Articulo As String = ""
        Public Property Unidad As String = ""
        ' En unidad base
        Public Property Cantidad As Decimal
        ' Suma del total de linea
        Public Property Importe As Decimal
    End Class

    ' De donde salio cada peso de la venta: un renglon por sitio de venta.
    Public Class VentaOrigenDTO
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        ' Es esta misma instalacion (sitio local).
        Public Property EsEstaInstalacion As Boolean
        Public Property Importe As Decimal
        Public Property Documentos As Integer
        Public Property UltimaVenta As Date?
        ' La fecha hasta la cual vale la venta de arriba, la ultima subida
        ' que se recibio del sitio. Nothing = aun no hay subida.
        Public Property AlCorte As Date?
        ' El sitio remoto nunca se ha conectado
        Public Property NuncaConecto As Boolean
    End Class

    Public Class CobranzaDTO
        ' Saldo de CxC (ven_documentos donde td.naturaleza = 'CARGO') vencido
        Public Property Vencido As Decimal
        Public Property DocumentosVencidos As Integer
        Public Property ClientesVencidos As Integer
        ' Lo que vence en los siguientes 7 dias
        Public Property PorVencer As Decimal
        ' Saldo total por cobrar
        Public Property TotalAbierto As Decimal
        Public Property SinVencer As Decimal
        Public Property DocumentosAbiertos As Integer
        ' Cuantos clientes tienen saldo.
        Public Property ClientesConSaldo As Integer
    End Class

    ' Un cliente o proveedor con saldo abierto.
    Public Class TerceroVencidoDTO
        Public Property Id As Integer
        Public Property Nombre As String = ""
        Public Property Documentos As Integer
        Public Property Vencido As Decimal
        ' Todo su saldo abierto
        Public Property Saldo As Decimal
        Public Property SinVencer As Decimal
        ' Desde hace cuantos dias esta vencido lo mas viejo
        Public Property DiasMaximo As Integer
        ' El vencimiento mas viejo
        Public Property Vencimiento As Date?
    End Class

    ' Los vencidos de clientes o de proveedores: cifras y lista de terceros.
    Public Class VencidosDTO
        Public Property Modulo As String = ""
        Public Property Vencido As Decimal
        Public Property DocumentosVencidos As Integer
        Public Property PorVencer As Decimal
        ' Todo lo abierto, lo anterior es solo la cola vencida
        Public Property Saldo As Decimal
        Public Property SinVencer As Decimal
        Public Property DocumentosAbiertos As Integer
        ' Cuantos terceros tienen saldo.
        Public Property TotalTerceros As Integer
        ' y de ellos cuantos estan con algun vencido
        Public Property TercerosVencidos As Integer
        Public Property Terceros As New List(Of TerceroVencidoDTO)()
        ' Tope de la lista si viene cortada; cero si viene completa
        Public Property Tope As Integer
    End Class

    ' Un documento abierto, uno por uno, con cuanto lleva vencido.
    Public Class DocumentoVencidoDTO
        Public Property Id As Long
        Public Property Folio As String = ""
        Public Property Tipo As String = ""
        Public Property Fecha As Date
        Public Property Vencimiento As Date
        Public Property DiasVencido As Integer
        Public Property Total As Decimal
        Public Property Saldo As Decimal
        Public Property Sucursal As String = ""
    End Class

    Public Class InventarioDTO
        ' Articulos en punto de reorden o
        ' debajo de los minimos de su stock.
        Public Property BajoMinimo As Integer
        Public Property Agotados As Integer
        Public Property ValorInventario As Decimal
        Public Property AbajoDelCosto As Integer
    End Class

    Public Class ReplicaDTO
        Public Property EsSitio As Boolean          ' Hay un sitio local registrado
        Public Property Sitios As Integer           ' Sitios remotos activos
        Public Property SitiosAlDia As Integer
        Public Property UltimaConexion As Date?
        Public Property Error_ As String = ""
    End Class

    ' Un corte de caja cerrado.
    Public Class CorteTableroDTO
        Public Property Id As Long
        Public Property Sucursal As String = ""
        Public Property Caja As String = ""
        Public Property Cajero As String = ""
        Public Property Apertura As Date
        Public Property Cierre As Date
        Public Property Esperado As Decimal
        Public Property Contado As Decimal
        Public Property Diferencia As Decimal           ' + sobro, - falto
        Public Property Auditado As Boolean             ' Alguien ya confirmo lo que conto
        Public Property SinContar As Boolean            ' Cierre automatico sin auditar
        Public Property Faltante As Boolean
    End Class

    Public Class CortesTableroDTO
        Public Property Dias As Integer
        Public Property Cortes As New List(Of CorteTableroDTO)()
        ' Cortes con faltante.
        Public Property ConFaltante As Integer
        Public Property TotalFaltante As Decimal
        Public Property TotalSobrante As Decimal
        Public Property SinContar As Integer
        ' Tope de la lista si viene cortada.
        Public Property Tope As Integer
    End Class

    ' Un movimiento de dinero suelto: ni factura, ni cobro de cliente, ni pago a
    ' proveedor. Algo que salio de la caja o que entro por otra via, anotado a mano.
    Public Class MovimientoDineroDTO
        Public Property Fecha As Date
        Public Property Tipo As String = ""
        Public Property EsIngreso As Boolean
        Public Property Concepto As String = ""
        Public Property Donde As String = ""
        Public Property Usuario As String = ""
        Public Property Importe As Decimal
    End Class

    ' Los gastos y los ingresos del rango, con sus totales.
    Public Class GastosIngresosDTO
        Public Property Dias As Integer
        Public Property Movimientos As New List(Of MovimientoDineroDTO)()
        Public Property Ingresos As Decimal
        Public Property Egresos As Decimal
        ' Tope de la lista si viene cortada.
        Public Property Tope As Integer
    End Class

    Public Class VentaFormaPagoDTO
        Public Property FormaPago As String = ""
        Public Property Documentos As Integer
        Public Property Venta As Decimal
        Public Property Costo As Decimal
        Public Property Utilidad As Decimal
        Public Property Porcentaje As Decimal
    End Class

    ' Un ticket por el dinero de una forma de pago: la parte del total del
    ' documento con la que se pago, y lo que le toca a esa parte de venta,
    ' costo y utilidad.
    Public Class TicketUtilidadDTO
        Public Property Id As Long
        Public Property Folio As String = ""
        Public Property Tipo As String = ""
        Public Property Fecha As Date
        Public Property Cliente As String = ""
        Public Property Vendedor As String = ""
        Public Property FormaPago As String = ""
        Public Property Parte As Decimal
        Public Property Total As Decimal
        Public Property Venta As Decimal
        Public Property Costo As Decimal
        Public Property Utilidad As Decimal
        Public Property Porcentaje As Decimal
    End Class

    ' Una linea de detalle con la utilidad que trajo.
    Public Class RenglonUtilidadDTO
        Public Property Codigo As String = ""
        Public Property Descripcion As String = ""
        Public Property Cantidad As Decimal
        Public Property Unidad As String = ""
        Public Property PrecioUnitario As Decimal
        Public Property Venta As Decimal
        Public Property CostoUnitario As Decimal
        Public Property Costo As Decimal
        Public Property Utilidad As Decimal
        Public Property Porcentaje As Decimal
    End Class

    Public Class TicketDetalleUtilidadDTO
        Inherits TicketUtilidadDTO
        Public Property Estatus As String = ""
        Public Property Renglones As New List(Of RenglonUtilidadDTO)()
    End Class

    ' Articulos menores a su limite de reorden, minimos o maximos.
    Public Class ArticuloBajoMinimoDTO
        Public Property ArticuloId As Integer
        Public Property Codigo As String = ""
        Public Property Articulo As String = ""
        Public Property Almacen As String = ""
        Public Property Existencia As Decimal
        Public Property Limite As Decimal
        ' Punto de reorden, minimos o maximos
        Public Property QueLimite As String = ""
        Public Property Unidad As String = ""
    End Class

    ' Un insumo y lo que queda de el en un almacen. Maneja dos unidades:
    ' la base y la de presentacion, con su factor.
    Public Class InsumoTableroDTO
        Public Property ArticuloId As Integer
        Public Property Codigo As String = ""
        Public Property Descripcion As String = ""
        Public Property SucursalId As Integer
        Public Property Sucursal As String = ""
        Public Property AlmacenId As Integer
        Public Property Almacen As String = ""
        Public Property Existencia As Decimal
        Public Property Unidad As String = ""
        Public Property UnidadPresentacion As String = ""
        Public Property Factor As Decimal = 1

        ' Cuantas presentaciones hay en existencia.
        Public ReadOnly Property Presentaciones As Decimal?
            Get
                If Factor <= 1 OrElse UnidadPresentacion = "" Then Return Nothing
                Return Math.Round(Existencia / Factor, 2)
            End Get
        End Property
        ' Cuanto se consume por dia, para saber hasta donde dura.
        Public Property ConsumoDiario As Decimal

        Public ReadOnly Property DiasCobertura As Decimal?
            Get
                If ConsumoDiario <= 0D Then Return Nothing
                Return Math.Round(Existencia / ConsumoDiario, 1)
            End Get
        End Property
        Public Property Costo As Decimal
        Public ReadOnly Property Valor As Decimal
            Get
                Return Math.Round(Existencia * Costo, 2)
            End Get
        End Property

        ' agotado, pocos (tres dias o menos) u ok
        Public ReadOnly Property Nivel As String
            Get
                If Existencia <= 0D Then Return "agotado"
                If DiasCobertura.HasValue AndAlso DiasCobertura.Value <= 3D Then Return "pocos"
                Return "ok"
            End Get
        End Property
    End Class

    Public Class TableroDTO
        Public Property Empresa As String = ""
        Public Property Sucursal As String = ""
        Public Property Fecha As Date
        Public Property Venta As VentaDelDiaDTO
        Public Property Cobranza As CobranzaDTO
        Public Property Inventario As InventarioDTO
        Public Property Replica As ReplicaDTO
        Public Property Cortes As CortesTableroDTO
        ' Los gastos y los ingresos del rango.
        Public Property GastosIngresos As GastosIngresosDTO
        ' Todo lo que necesita atencion junto. Lo arma el servidor para
        ' que el panel no tenga que adivinar en que se basa un semaforo.
        Public Property Pendientes As New List(Of PendienteTableroDTO)()
        ' Todo el efectivo en caja, con el saldo de cada escalon.
        Public Property Efectivo As EfectivoTableroDTO
        ' Insumos de recetas con su existencia y cobertura
        Public Property Insumos As New List(Of InsumoTableroDTO)()
        ' Listas de vencidos de clientes y de proveedores
        Public Property ClientesVencidos As VencidosDTO
        Public Property ProveedoresVencidos As VencidosDTO
        Public Property ArchivoFiscal As ArchivoCfdiPos.PanoramaDTO
    End Class

    ' Un renglon del inventario de efectivo en caja.
    Public Class EscalonEfectivoDTO
        Public Property RepositorioId As Integer
        Public Property Nombre As String = ""
        Public Property Sucursal As String = ""
        ' Quien responde por el efectivo de este repositorio
        Public Property Responsable As String = ""
        Public Property Saldo As Decimal
        Public Property EntregaA As String = ""
        ' a que repositorio entrega lo que junta, y su tipo
        Public Property EntregaAId As Integer
        Public Property EntregaATipo As String = ""
        ' Nadie esta asignado como responsable.
        Public Property SinResponsable As Boolean
        ' Cajas activas que le entregan su efectivo
        Public Property CajasQueEntregan As Integer
        ' Sin saldo, sin cajas ni repositorios que le entreguen
        Public Property SinUso As Boolean
    End Class

    Public Class EfectivoTableroDTO
        Public Property Total As Decimal
        Public Property Escalones As New List(Of EscalonEfectivoDTO)()
        Public Property SinResponsable As Integer
    End Class
End Class
