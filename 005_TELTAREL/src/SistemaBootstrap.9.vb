Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Npgsql

Partial Public Module SistemaBootstrap

    ''' <summary>
    ''' Embebe como BLOB las imagenes locales de productos a la columna
    ''' cat_articulos.imagen_contenido, para que se muestren aun en una
    ''' maquina nueva sin depender de archivos locales.
    ''' Casa cada archivo de la carpeta contra cat_articulos.codigo por su nombre
    ''' sin extension (sin distinguir mayusculas). Calcula imagen_hash (MD5
    ''' del contenido) para detectar cambios. Imprime un reporte de lo
    ''' importado y lo no coincidente.
    ''' </summary>
    Public Sub ImportarImagenesProductos(carpeta As String)
        ' A missing folder fails before any database work.
        If Not Directory.Exists(carpeta) Then Throw New DirectoryNotFoundException("No se encontro la carpeta: " & carpeta)

        ' Codes are matched without regard to case, and the query reads articles from every
        ' company. If two articles share a code, or differ only in case, the id read last
        ' overwrites the earlier one, and images go to that article.
        Dim porCodigo As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id, codigo FROM cat_articulos", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        porCodigo(dr.GetString(1)) = dr.GetInt32(0)
                    End While
                End Using
            End Using
        End Using

        Dim importadas As Integer = 0
        Dim sinCoincidencia As New List(Of String)()

        ' Only the top level of the folder is scanned, and every file counts, whatever its type. A
        ' file whose name matches an article code is stored even if it is not an image.
        For Each archivo In Directory.GetFiles(carpeta)
            ' The match uses the file name without its extension. "ABC.jpg" and "abc.png" both
            ' land on the same article, and whichever file is processed last leaves its image and
            ' hash.
            Dim codigo As String = Path.GetFileNameWithoutExtension(archivo)
            If Not porCodigo.ContainsKey(codigo) Then
                sinCoincidencia.Add(Path.GetFileName(archivo))
                Continue For
            End If

            Dim contenido As Byte() = File.ReadAllBytes(archivo)
            ' MD5 gives a 16-byte digest, so the stored hash is always 32 lowercase hex
            ' characters.
            Dim hash As String = Net48Compat.ToHexString(Net48Compat.MD5HashData(contenido)).ToLowerInvariant()

            ' Each file opens its own connection and there is no transaction. If a file fails
            ' midway, the articles already updated keep their new image. A rerun writes the same
            ' bytes and hash again.
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand(
                    "UPDATE cat_articulos SET imagen_contenido=@c, imagen_hash=@h WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@c", contenido)
                    cmd.Parameters.AddWithValue("@h", hash)
                    cmd.Parameters.AddWithValue("@id", porCodigo(codigo))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            ' This counts files, not articles. Two files for the same code count as 2 imports but
            ' leave one image.
            importadas += 1
        Next

        Console.WriteLine("Imagenes importadas: " & importadas.ToString())
        Console.WriteLine("Archivos sin coincidencia en articulos: " & sinCoincidencia.Count.ToString())
        For Each codigo In sinCoincidencia
            Console.WriteLine("  - " & codigo)
        Next
    End Sub

    ''' <summary>
    ''' Puente de la migracion de ABA -- convierte cada saldo inicial plano
    ''' (stg_saldos_iniciales_cxc / _cxp, cargados por importar_aba_access.py)
    ''' en un cargo vivo de cliente (DE0401) o de proveedor (AS0401).
    ''' ABA es la fuente de verdad de estos saldos: si ya hay cargas iniciales
    ''' vivas anteriores (re-import), las cancela antes de re-crearlas; si
    ''' alguna ya tiene movimientos, se aborta y se revierte la transaccion.
    ''' Los saldos sin cliente/proveedor coincidente se reportan y se omiten.
    ''' Lee empresa_id como parametro; el movimiento se registra en la sucursal
    ''' principal de la empresa (ver SucursalPrincipalDe). Las tablas staging
    ''' se vacian (TRUNCATE) una vez procesadas.
    ''' </summary>
    Public Function ProcesarSaldosInicialesAba(Optional empresaId As Integer = 1) As ResultadoSaldosInicialesAbaDTO
        Dim resultado As New ResultadoSaldosInicialesAbaDTO()
        ' One text for every load cancelled in this run, stamped with today's date.
        Dim observacion As String = "Reemplazada por la carga inicial del " & Date.Today.ToString(FormatoPos.FormatoFecha)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The branch is resolved once and used for every CxC and CxP load, whatever the row's
            ' client or supplier.
            Dim sucursalId As Integer = SucursalPrincipalDe(cn, empresaId)

            If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "stg_saldos_iniciales_cxc") Then
                Dim pendientes As New List(Of (codigoCliente As String, clienteId As Integer?, monto As Decimal, fecha As Date, referencia As String))
                Using cmd As New NpgsqlCommand(
                    "SELECT s.codigo_cliente, c.id, s.monto, s.fecha, s.referencia " &
                    "FROM stg_saldos_iniciales_cxc s " &
                    "LEFT JOIN cat_clientes c ON c.codigo=s.codigo_cliente AND c.empresa_id=@e", cn)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            ' Code, amount, date and referencia must not be NULL. The reader
                            ' getters throw on DBNull, and the whole run stops before anything is
                            ' changed. Only the id is read as nullable, because the LEFT JOIN
                            ' yields NULL when no client matches in this company.
                            pendientes.Add((dr.GetString(0),
                                            If(dr.IsDBNull(1), CType(Nothing, Integer?), dr.GetInt32(1)),
                                            dr.GetDecimal(2), dr.GetDateTime(3), dr.GetString(4)))
                        End While
                    End Using
                End Using

                Dim procesados As Integer = 0
                Dim sinCliente As New List(Of String)()
                ' An empty staging table cancels nothing and truncates nothing, so existing live
                ' initial loads stay untouched. Cancelling only happens when ABA sent rows to
                ' replace them.
                If pendientes.Count > 0 Then
                    ' The reader above is fully consumed and closed before the transaction starts.
                    ' The connection cannot run the cancel and register commands while a reader is
                    ' still open on it.
                    Using tx = cn.BeginTransaction()
                        Try
                            ' ABA es la fuente de verdad: se cancelan las
                            ' cargas iniciales vivas existentes antes de
                            ' registrar las de ABA; throw si alguna ya
                            ' recibio pagos o cargos posteriores.
                            For Each inicial In CargasInicialesVivas(cn, tx, "DE0401", empresaId)
                                ' Every cancellation runs in the same transaction as the new
                                ' loads. If any load cannot be cancelled, all earlier
                                ' cancellations in this loop are rolled back as well.
                                Try
                                    CxCPos.CancelarCargoCliente(cn, tx, inicial.Item1, 1, observacion)
                                Catch ex As InvalidOperationException
                                    ' Only InvalidOperationException is rewrapped, so the message
                                    ' can name the folio. Any other exception propagates unchanged
                                    ' and still reaches the Rollback below.
                                    Throw New InvalidOperationException(
                                        "No se reemplazaron los saldos de CxC: la carga inicial " & inicial.Item2 &
                                        " ya tiene movimientos. " & ex.Message, ex)
                                End Try
                                resultado.CanceladosCxC += 1
                            Next

                            For Each p In pendientes
                                If Not p.clienteId.HasValue Then
                                    sinCliente.Add(p.codigoCliente)
                                    Continue For
                                End If
                                CxCPos.RegistrarCargoCliente(cn, tx, p.clienteId.Value, sucursalId, 1, p.monto, _
                                    "Saldo inicial migrado -- " & p.referencia, p.fecha, "DE0401", Nothing)
                                procesados += 1
                            Next
                            ' The commit is inside the Try, so a failed commit also goes through
                            ' Rollback and is rethrown.
                            tx.Commit()
                        Catch
                            tx.Rollback()
                            Throw
                        End Try
                    End Using

                    ' The TRUNCATE runs after the commit, outside the transaction. Rows skipped
                    ' for having no matching client are discarded too, so the console list and
                    ' SinClienteCxC are their only record.
                    Ejecutar(cn, "TRUNCATE stg_saldos_iniciales_cxc")
                End If
                ' The counts are printed even when staging was empty. In that case both are 0.
                Console.WriteLine("CxC -- saldos iniciales procesados: " & procesados.ToString() & ", anteriores cancelados: " & resultado.CanceladosCxC.ToString())
                If sinCliente.Count > 0 Then
                    Console.WriteLine("CxC -- sin cliente coincidente (" & sinCliente.Count.ToString() & "): " & String.Join(", ", sinCliente))
                End If
                resultado.ProcesadosCxC = procesados
                resultado.SinClienteCxC = sinCliente
            End If

            If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "stg_saldos_iniciales_cxp") Then
                Dim pendientes As New List(Of (codigoProveedor As String, proveedorId As Integer?, monto As Decimal, fecha As Date, referencia As String))
                Using cmd As New NpgsqlCommand(
                    "SELECT s.codigo_proveedor, p.id, s.monto, s.fecha, s.referencia " &
                    "FROM stg_saldos_iniciales_cxp s " &
                    "LEFT JOIN cat_proveedores p ON p.codigo=s.codigo_proveedor AND p.empresa_id=@e", cn)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            pendientes.Add((dr.GetString(0),
                                            If(dr.IsDBNull(1), CType(Nothing, Integer?), dr.GetInt32(1)),
                                            dr.GetDecimal(2), dr.GetDateTime(3), dr.GetString(4)))
                        End While
                    End Using
                End Using

                Dim procesados As Integer = 0
                Dim sinProveedor As New List(Of String)()
                If pendientes.Count > 0 Then
                    Using tx = cn.BeginTransaction()
                        Try
                            ' ABA es la fuente de verdad: se cancelan las
                            ' cargas iniciales vivas existentes antes de
                            ' registrar las de ABA; throw si alguna ya
                            ' recibio pagos o cargos posteriores.
                            For Each inicial In CargasInicialesVivas(cn, tx, "AS0401", empresaId)
                                Try
                                    CxPPos.CancelarCargoProveedor(cn, tx, inicial.Item1, 1, observacion)
                                Catch ex As InvalidOperationException
                                    Throw New InvalidOperationException(
                                        "No se reemplazaron los saldos de CxP: la carga inicial " & inicial.Item2 &
                                        " ya tiene movimientos. " & ex.Message, ex)
                                End Try
                                resultado.CanceladosCxP += 1
                            Next

                            For Each p In pendientes
                                If Not p.proveedorId.HasValue Then
                                    sinProveedor.Add(p.codigoProveedor)
                                    Continue For
                                End If
                                CxPPos.RegistrarCargoProveedor(cn, tx, p.proveedorId.Value, sucursalId, 1, p.monto, _
                                    "Saldo inicial migrado -- " & p.referencia, p.fecha, "AS0401", Nothing)
                                procesados += 1
                            Next
                            tx.Commit()
                        Catch
                            tx.Rollback()
                            Throw
                        End Try
                    End Using

                    ' Mirrors the CxC half. Unmatched suppliers are discarded by this TRUNCATE in
                    ' the same way.
                    Ejecutar(cn, "TRUNCATE stg_saldos_iniciales_cxp")
                End If
                Console.WriteLine("CxP -- saldos iniciales procesados: " & procesados.ToString() & ", anteriores cancelados: " & resultado.CanceladosCxP.ToString())
                If sinProveedor.Count > 0 Then
                    Console.WriteLine("CxP -- sin proveedor coincidente (" & sinProveedor.Count.ToString() & "): " & String.Join(", ", sinProveedor))
                End If
                resultado.ProcesadosCxP = procesados
                resultado.SinProveedorCxP = sinProveedor
            End If

            ' This only reports when neither staging table exists. If just one is present, its
            ' half runs and the missing half is silently skipped.
            If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "stg_saldos_iniciales_cxc") AndAlso
               Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "stg_saldos_iniciales_cxp") Then
                Console.WriteLine("No se encontraron tablas de staging -- corre primero los catalogos 15/16 de database/scripts/importar_aba_access.py.")
            End If
        End Using

        Return resultado
    End Function

    ''' <summary>
    ''' La sucursal principal de una empresa (la mas antigua, MIN(id)) para
    ''' registrar movimientos donde no se conoce otra -- saldos iniciales de ABA,
    ''' por ahora. Si ninguna sucursal de esa empresa esta sembrada todavia,
    ''' cae al id 1.
    ''' </summary>
    Public Function SucursalPrincipalDe(cn As NpgsqlConnection, empresaId As Integer) As Integer
        Using cmd As New NpgsqlCommand("SELECT MIN(id) FROM sis_sucursales WHERE empresa_id=@e", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Dim resultado = cmd.ExecuteScalar()
            ' MIN over zero rows still returns one row holding NULL. That arrives as DBNull and
            ' falls back to id 1. For example, empresa 3 with no branches gets sucursal 1.
            Return If(resultado Is Nothing OrElse IsDBNull(resultado), 1, Convert.ToInt32(resultado))
        End Using
    End Function

    ''' <summary>
    ''' Las cargas iniciales vivas (ven_documentos, estatus<>'CANCELADO') de un
    ''' tipo de documento y empresa dados -- su id y su folio. El filtro
    ''' total>0 excluye las cargas sembradas en cero.
    ''' </summary>
    Private Function CargasInicialesVivas(cn As NpgsqlConnection, tx As NpgsqlTransaction, codigoTipo As String, empresaId As Integer) As List(Of (Long, String))
        ' Assigning to the function name sets the return value. The list is filled below and
        ' returned when the function ends.
        CargasInicialesVivas = New List(Of (Long, String))()
        Using cmd As New NpgsqlCommand(
            "SELECT d.id, " & FolioDocumento.FragmentoSql("d") & " " &
            "FROM ven_documentos d " &
            "JOIN ven_tipos_documento t ON t.id=d.tipo_documento_id " &
            "JOIN sis_sucursales s ON s.id=d.sucursal_id " &
            "WHERE t.codigo=@t AND s.empresa_id=@e AND d.estatus<>'CANCELADO' AND d.total>0 " &
            "ORDER BY d.id", cn, tx)
            cmd.Parameters.AddWithValue("@t", codigoTipo)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    CargasInicialesVivas.Add((dr.GetInt64(0), dr.GetString(1)))
                End While
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Vuelve a mostrar el estado de catalogos base del POS.
    ''' </summary>
    Public Sub ImprimirEstadoCatalogosPuntoVenta()
        Console.Write(ObtenerEstadoCatalogosPuntoVenta())
    End Sub

    ''' <summary>
    ''' Builds the report text: the database name, then one "table: rows" line per catalog, in the
    ''' listed order.
    ''' </summary>
    Public Function ObtenerEstadoCatalogosPuntoVenta() As String
        Dim texto As New System.Text.StringBuilder()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            texto.AppendLine("Base: " & Conexion.BaseDatos)
            Dim tablas As String() = {
                "cat_impuestos", "cat_unidades_medida", "cat_lineas_articulo",
                "cat_grupos_articulo", "cat_marcas", "cat_zonas", "cat_grupos_clientes",
                "cat_grupos_proveedores", "cat_listas_precios", "cat_clientes", "cat_proveedores", "cat_articulos",
                "cat_articulo_codigos_barras", "cat_articulo_precios",
                "cat_articulo_precios_rango", "cat_articulo_precios_sucursal",
                "cat_almacenes", "cat_existencias_articulo", "cat_formas_pago",
                "cat_sat_clave_prod_serv", "cat_sat_clave_unidad",
                "cat_sat_objeto_impuesto", "cat_sat_regimen_fiscal",
                "cat_sat_uso_cfdi", "cat_sat_forma_pago", "cat_sat_pais"
            }

            For Each tabla In tablas
                ' A table name cannot be a parameter, so it is concatenated from the fixed list
                ' above. A missing table throws and aborts the whole report.
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM " & tabla, cn)
                    ' COUNT(*) is bigint. Above 2,147,483,647 rows, Convert.ToInt32 throws
                    ' OverflowException.
                    texto.AppendLine(tabla & ": " & Convert.ToInt32(cmd.ExecuteScalar()).ToString())
                End Using
            Next

        End Using
        Return texto.ToString()
    End Function

    ''' <summary>
    ''' Aplica las estructuras que Ventas necesita sobre el POS ya instalado:
    ''' formas de pago, cajas y autorizaciones, tipos de documento, folios de
    ''' serie y devoluciones; despues siembra los datos iniciales.
    ''' </summary>
    Public Sub AplicarVentasPos()
        ' The structure steps run on one connection with no transaction around them. Each ALTER
        ' stands on its own, so a failure leaves the earlier steps applied. Reruns depend on each
        ' step checking existence before changing anything.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructuraVentasPos(cn)
            AsegurarEstructuraTiposDocumento(cn)
            AsegurarEstructuraFoliosSerie(cn)
            AsegurarEstructuraDevoluciones(cn)
            Console.WriteLine("Ventas POS aplicado.")
        End Using

        ' Seeding only runs after every structure step finished without an exception. It uses a
        ' fresh connection.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            SembrarDatosIniciales(cn)

        End Using
    End Sub

    Private Sub AsegurarEstructuraVentasPos(cn As NpgsqlConnection)
        ' === Forma "Credito cliente": marca canonica para reconocer el
        '     credito de una venta por naturaleza, en vez de comparar la
        '     etiqueta de texto libre. UPSERT cada arranque: la marca tiene
        '     que existir y mantenerse activa.
        Ejecutar(cn,
            "INSERT INTO cat_formas_pago (empresa_id,codigo,nombre,requiere_referencia,es_credito,activo) " & _
            "SELECT COALESCE(MIN(id), 1), 'CRED', 'Credito cliente', false, true, true FROM tes_empresas " & _
            "ON CONFLICT (empresa_id,codigo) DO UPDATE SET es_credito=EXCLUDED.es_credito,activo=true")

        ' === Indice unico por intento_id en ven_documentos
        If Not ExisteIndice(cn, Conexion.BaseDatos, "ven_documentos", "uq_documentos_intento") Then
            Ejecutar(cn, "CREATE UNIQUE INDEX IF NOT EXISTS uq_documentos_intento ON ven_documentos (intento_id)")
        End If

        ' === Cajas POS / reglas de autorizacion ===
        AsegurarEstructuraCajasPos(cn)
    End Sub

    ''' <summary>
    ''' Caja principal POS: rol intermedio de usuario por sucursal, reglas de
    ''' autorizacion por nivel, y limpieza de la columna usuario_id de cajas.
    ''' </summary>
    Private Sub AsegurarEstructuraCajasPos(cn As NpgsqlConnection)
        ' Renombre idempotente del rol intermedio (es_encargado -> es_gerente);
        ' si no existe ninguno de los dos, se crea la columna.
        If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "sis_usuario_sucursales", "es_gerente") Then
            ' Renaming keeps each user's existing flag value. The column is added with false only
            ' when neither name exists.
            If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "sis_usuario_sucursales", "es_encargado") Then
                Ejecutar(cn, "ALTER TABLE sis_usuario_sucursales RENAME COLUMN es_encargado TO es_gerente")
            Else
                Ejecutar(cn, "ALTER TABLE sis_usuario_sucursales ADD COLUMN es_gerente boolean NOT NULL DEFAULT false")
            End If
        End If
        ' Se fija el nivel minimo de cada operacion existente y se agregan
        ' los gatillos nuevos del POS.
        Ejecutar(cn, "UPDATE sis_tipos_operacion_autorizacion SET nivel_minimo='CAJA' WHERE codigo IN ('CAMBIO_PRECIO_VENTA','VENTA_BAJO_COSTO','CANCELACION_MOVIMIENTO_CAJA','APERTURA_CAJA','CIERRE_CAJA','CIERRE_CAJA_AJENA','DIFERENCIA_CAJA_EXCEDE_LIMITE','MOVIMIENTO_CAJA','VTA_DEVOLUCION','ARQUEO_CAJA')")
        ' The code lists in these UPDATEs do not overlap, so their order does not matter. A code
        ' not yet present is simply not updated.
        Ejecutar(cn, "UPDATE sis_tipos_operacion_autorizacion SET nivel_minimo='CXP' WHERE codigo IN ('PAGO_PROVEEDOR','CXP_CARGO','CXP_DEVOLUCION')")
        Ejecutar(cn, "UPDATE sis_tipos_operacion_autorizacion SET nivel_minimo='CXC' WHERE codigo IN ('CXC_COBRO')")
        Ejecutar(cn, "UPDATE sis_tipos_operacion_autorizacion SET nivel_minimo='GERENTE' WHERE codigo IN ('CAMBIO_PRECIO_COMPRA','MOVIMIENTO_INVENTARIO','AJUSTE_COSTO','GASTO_TESORERIA','ARQUEO_TESORERIA','AJUSTE_ARQUEO_TESORERIA')")
        ' ON CONFLICT DO NOTHING leaves existing rows as they are. For codes already present, only
        ' the UPDATEs above change nivel_minimo. Codes that appear only in this list
        ' (CREDITO_FUERA_LIMITE, CLIENTE_REACTIVAR, IGUALAR_SALDO_TESORERIA, CRUCE_REPOSITORIO,
        ' REPOSITORIO_AJENO, CANCELAR_CFDI, PROYECTO_*) keep whatever level they already had.
        Ejecutar(cn, "INSERT INTO sis_tipos_operacion_autorizacion (codigo, descripcion, nivel_minimo) VALUES
('PAGO_PROVEEDOR', 'Registrar pago a proveedor', 'CXP'),
('CAMBIO_PRECIO_VENTA', 'Cambio manual de precio en venta', 'CAJA'),
('VENTA_BAJO_COSTO', 'Vender abajo del costo', 'CAJA'),
('AJUSTE_COSTO', 'Corregir el costo de un articulo', 'GERENTE'),
('CANCELACION_MOVIMIENTO_CAJA', 'Cancelar un deposito, retiro o gasto de caja', 'CAJA'),
('APERTURA_CAJA', 'Abrir caja sin ser supervisor', 'CAJA'),
('CIERRE_CAJA', 'Cerrar caja sin ser supervisor', 'CAJA'),
('CIERRE_CAJA_AJENA', 'Cerrar una caja que abrio otro usuario', 'CAJA'),
('DIFERENCIA_CAJA_EXCEDE_LIMITE', 'Cerrar caja con faltante/sobrante mayor al limite', 'CAJA'),
('MOVIMIENTO_CAJA', 'Deposito o retiro de caja', 'CAJA'),
('CAMBIO_PRECIO_COMPRA', 'Cambio manual de precio en compra', 'GERENTE'),
('MOVIMIENTO_INVENTARIO', 'Movimiento de inventario que requiere autorizacion (ej. merma)', 'GERENTE'),
('GASTO_TESORERIA', 'Gasto de tesoreria que requiere autorizacion', 'GERENTE'),
('CXC_COBRO', 'Registrar cobro de cuentas por cobrar', 'CXC'),
('CXP_CARGO', 'Registrar cargo a proveedor', 'CXP'),
('VTA_DEVOLUCION', 'Devolucion de venta', 'CAJA'),
('CXP_DEVOLUCION', 'Devolucion de compra', 'CXP'),
('ARQUEO_CAJA', 'Arquear una caja sin ser supervisor', 'CAJA'),
('ARQUEO_TESORERIA', 'Arquear un repositorio financiero (boveda, caja general, banco)', 'GERENTE'),
('AJUSTE_ARQUEO_TESORERIA', 'Ajustar el saldo de un repositorio segun su arqueo', 'GERENTE'),
('CREDITO_FUERA_LIMITE', 'Vender a credito pasado el limite, a un cliente bloqueado o desde una caja que no fia', 'CAJA'),
('CLIENTE_REACTIVAR', 'Reactivar a un cliente bloqueado por moroso', 'GERENTE'),
('IGUALAR_SALDO_TESORERIA', 'Igualar el saldo de una cuenta a la suma de sus movimientos (Auditoria del motor de dinero)', 'GERENTE'),
('CRUCE_REPOSITORIO', 'Mandar dinero a un repositorio fuera de su ruta (cruce)', 'CAJA'),
('REPOSITORIO_AJENO', 'Mover dinero de un repositorio que no es suyo', 'GERENTE'),
('CANCELAR_CFDI', 'Cancelar una factura ante el SAT', 'GERENTE'),
('PROYECTO_SOBREGIRO', 'Gastar en un proyecto por encima de su presupuesto', 'GERENTE'),
('PROYECTO_AMPLIACION', 'Ampliar el presupuesto de un proyecto con un gasto que no estaba presupuestado', 'GERENTE') ON CONFLICT DO NOTHING")
        ' === Fuera "una sola caja por usuario": hay varias cajas fijas por
        '     sucursal y el mapeo usuario->caja ya no lo controla la caja, asi
        '     que la columna usuario_id (con su FK y su UNIQUE) sale del catalogo.
        If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "cat_cajas", "usuario_id") Then
            Ejecutar(cn, "ALTER TABLE cat_cajas DROP CONSTRAINT IF EXISTS fk_cajas_usuario, DROP CONSTRAINT IF EXISTS uq_cajas_usuario, DROP COLUMN usuario_id")
        End If
    End Sub

    Private Sub AsegurarEstructuraDevoluciones(cn As NpgsqlConnection)
        ' Historial de devoluciones por detalle: cada detalle lleva cuanto se
        ' le ha devuelto, para que una factura parcialmente devuelta siga
        ' devolviendose por el faltante y no acepte detalles ya regresados.
        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos_detalle") AndAlso
           Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "ven_documentos_detalle", "cantidad_devuelta") Then
            ' The default of 0 means every existing detail line starts with nothing returned.
            Ejecutar(cn, "ALTER TABLE ven_documentos_detalle ADD COLUMN cantidad_devuelta DECIMAL(18,6) NOT NULL DEFAULT 0.000000")
        End If

        If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_tipos_documento") Then
            ' La devolucion ya no se cablea por id en ven_tipos_documento;
            ' "que se puede devolver contra cual" vive en otra estructura.
        End If
    End Sub

    Public Sub AplicarTesoreriaPos()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Companies are set up before treasury. Treasury returns early when
            ' tes_repositorios_financieros does not exist.
            AsegurarEstructuraEmpresas(cn)
            AsegurarEstructuraTesoreria(cn)
            Console.WriteLine("Tesoreria aplicada.")
        End Using

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            SembrarDatosIniciales(cn)

        End Using
    End Sub

    ''' <summary>
    ''' Siembra el catalogo contable basico: las 6 cuentas raiz fijas (id 1-6)
    ''' mas las subcuentas de control (Caja, Bancos, Clientes, IVA,
    ''' Inventarios, Proveedores, Ventas, Costo, Gastos, etc.).
    ''' Se invoca a mano. Usa ON CONFLICT DO NOTHING: lo ya sembrado no se
    ''' toca. Las raices entran con sus ids fijos y luego se sincronizan las
    ''' secuencias antes de insertar las subcuentas (id automatico).
    ''' </summary>
    Public Sub SembrarCatalogoContableBasico()
        Using cn = Conexion.ObtenerConexion()
            ' The roots go in first, because every subaccount below points at parent_id 1 to 6
            ' literally.
            cn.Open()
            ' Raices fijas con id explicito.
            Ejecutar(cn, "INSERT INTO tes_cuentas_contables (id, codigo, nombre, naturaleza, tipo_cuenta, acepta_movimientos, parent_id, activo) VALUES " &
                "(1, '1000', 'ACTIVO', 'DEUDORA', 'ACTIVO', false, NULL, true)," &
                "(2, '2000', 'PASIVO', 'ACREEDORA', 'PASIVO', false, NULL, true)," &
                "(3, '3000', 'CAPITAL', 'ACREEDORA', 'CAPITAL', false, NULL, true)," &
                "(4, '4000', 'INGRESOS', 'ACREEDORA', 'INGRESOS', false, NULL, true)," &
                "(5, '5000', 'COSTOS', 'DEUDORA', 'COSTOS', false, NULL, true)," &
                "(6, '6000', 'GASTOS', 'DEUDORA', 'GASTOS', false, NULL, true)" &
                " ON CONFLICT DO NOTHING")

            ' Subcuentas de control (id automatico): la secuencia se
            ' sincroniza al MAX(id) real para tomar desde el siguiente libre
            ' despues de las raices puestas con id fijo.
            SincronizarSecuencias(cn)
            ' Without the sequence sync, a sequence still at 1 would hand out ids 1 to 6 here,
            ' which collide with the fixed roots. ON CONFLICT DO NOTHING would then drop those
            ' subaccounts silently instead of failing.
            Ejecutar(cn, "INSERT INTO tes_cuentas_contables (codigo, nombre, naturaleza, tipo_cuenta, acepta_movimientos, parent_id, activo) VALUES " &
                "('1100', 'Caja', 'DEUDORA', 'ACTIVO', true, 1, true)," &
                "('1105', 'Bancos', 'DEUDORA', 'ACTIVO', true, 1, true)," &
                "('1110', 'Clientes', 'DEUDORA', 'ACTIVO', true, 1, true)," &
                "('1115', 'IVA acreditable', 'DEUDORA', 'ACTIVO', true, 1, true)," &
                "('1120', 'Inventarios', 'DEUDORA', 'ACTIVO', true, 1, true)," &
                "('2100', 'Proveedores', 'ACREEDORA', 'PASIVO', true, 2, true)," &
                "('2105', 'IVA trasladado', 'ACREEDORA', 'PASIVO', true, 2, true)," &
                "('2110', 'IVA por pagar', 'ACREEDORA', 'PASIVO', true, 2, true)," &
                "('3100', 'Capital social', 'ACREEDORA', 'CAPITAL', true, 3, true)," &
                "('3200', 'Resultado de ejercicios anteriores', 'ACREEDORA', 'CAPITAL', true, 3, true)," &
                "('4100', 'Ventas', 'ACREEDORA', 'INGRESOS', true, 4, true)," &
                "('4200', 'Devoluciones sobre ventas', 'DEUDORA', 'INGRESOS', true, 4, true)," &
                "('5100', 'Costo de ventas', 'DEUDORA', 'COSTOS', true, 5, true)," &
                "('6100', 'Gastos generales', 'DEUDORA', 'GASTOS', true, 6, true)," &
                "('6200', 'Gastos de venta', 'DEUDORA', 'GASTOS', true, 6, true)," &
                "('6300', 'Gastos de administracion', 'DEUDORA', 'GASTOS', true, 6, true)" &
                " ON CONFLICT DO NOTHING")

        End Using
    End Sub

    Private Sub AsegurarEstructuraEmpresas(cn As NpgsqlConnection)
        ' Without sis_sucursales, the whole company step is skipped, including the contact
        ' columns.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "sis_sucursales") Then Return
        ' === Empresa "default" ===
        ' El motor es multi-empresa (cada sucursal apunta a una). Se crea la
        ' "Empresa 1" en bases vacias y cualquier sucursal sin empresa cae ahi.
        Ejecutar(cn, "INSERT INTO tes_empresas (id, codigo, nombre, activo) SELECT 1, 'EMP1', 'Empresa 1', true WHERE NOT EXISTS (SELECT 1 FROM tes_empresas)")
        ' The INSERT above guarantees at least one company, so MIN(id) is never NULL here. Orphan
        ' branches go to the lowest existing id, which is not necessarily 1.
        Ejecutar(cn, "UPDATE sis_sucursales SET empresa_id=(SELECT MIN(id) FROM tes_empresas) WHERE empresa_id IS NULL")
        ' === Datos de contacto del catalogo de empresas ===
        ' Se imprimen en los reportes (cabecera con sucursal + empresa).
        Dim columnas As (String, String)() = {
            ("direccion", "VARCHAR(200) NULL"),
            ("ciudad", "VARCHAR(100) NULL"),
            ("codigo_postal", "VARCHAR(10) NULL"),
            ("estado", "VARCHAR(100) NULL"),
            ("telefono", "VARCHAR(40) NULL"),
            ("telefono2", "VARCHAR(40) NULL"),
            ("celular", "VARCHAR(40) NULL"),
            ("pagina_web", "VARCHAR(150) NULL"),
            ("correo", "VARCHAR(150) NULL"),
            ("representante_legal", "VARCHAR(150) NULL"),
            ("logo", "BYTEA NULL"),
            ("limite_diferencia_caja", "DECIMAL(12,2) NULL")
        }
        ' Each column is added only if missing. An existing column with a different type is left
        ' as it is.
        For Each columna In columnas
            If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "tes_empresas", columna.Item1) Then
                Ejecutar(cn, "ALTER TABLE tes_empresas ADD COLUMN " & columna.Item1 & " " & columna.Item2)
            End If
        Next
        ' === Vender sin existencia (alcance por empresa) ======================
        ' El switch de "Permite vender sin existencia" pasa de
        ' sis_empresa_configuracion a la empresa. La columna nueva se siembra
        ' desde el valor de sis_empresa_configuracion (id=1) si existe, y la
        ' de configuracion sale del modelo.
        If Not Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "tes_empresas", "permite_vender_sin_existencia") Then
            Ejecutar(cn, "ALTER TABLE tes_empresas ADD COLUMN permite_vender_sin_existencia boolean NOT NULL DEFAULT false")
            If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "sis_empresa_configuracion", "permite_vender_sin_existencia") Then
                ' The value is copied only when the column is first added, and only from
                ' configuration row id=1 into empresa id=1. Other companies start at false. The
                ' copy expects configuration row id=1 to exist, because the column is NOT NULL.
                Ejecutar(cn, "UPDATE tes_empresas SET permite_vender_sin_existencia=(SELECT permite_vender_sin_existencia FROM sis_empresa_configuracion WHERE id=1) WHERE id=1")
            End If
        End If
        ' This drop must run after the copy above or the setting is lost. It runs independently of
        ' that block, so if the tes_empresas column already existed, the old column is dropped
        ' without copying.
        If Bitacora.ExisteColumna(cn, Conexion.BaseDatos, "sis_empresa_configuracion", "permite_vender_sin_existencia") Then
            Ejecutar(cn, "ALTER TABLE sis_empresa_configuracion DROP COLUMN permite_vender_sin_existencia")
        End If
    End Sub

    Private Sub AsegurarEstructuraTesoreria(cn As NpgsqlConnection)
        ' === Motor de tesoreria ===
        ' Solo aplica si ya existe la tabla de repositorios financieros.
        If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "tes_repositorios_financieros") Then Return

        ' Catalogos de bancos y terminales.
        AsegurarBancosYTerminales(cn)

        ' Los repositorios financieros base, sembrados por default.
        AsegurarRepositoriosFinancierosBase(cn)

        AsegurarRestoEstructuraTesoreria(cn)
    End Sub

End Module
