Imports Npgsql
Imports Serilog

Partial Public Module SistemaBootstrap

    ''' <summary>
    ''' Punto de entrada único que garantiza que la base de datos existe y tiene
    ''' el esquema más reciente. Solo crea lo que falta: una base ya existente
    ''' se deja intacta.
    ''' </summary>
    Public Sub AsegurarBase()
        ' Antes de tocar nada se toma el rumbo de conexión configurado.
        CargarConfiguracionConexion()

        ' Arranque confiable del DBMS: si el servicio PostgreSQL está detenido
        ' o tarda en aceptar conexiones, se espera a que el servidor acepte
        ' conexiones antes de seguir.
        EsperarAQuePostgresAcepte()

        ' 1) La base de datos: se crea conectando a la base de mantenimiento
        '    postgres porque no siempre existe aún.
        Using conAdmin As New NpgsqlConnection(ObtenerCadenaConexion(False) & "Database=postgres;")
            ' The connection string from ObtenerCadenaConexion(False) must end in a separator.
            ' Otherwise "Database=postgres;" would run into the last value.
            conAdmin.Open()
            Dim existe As Boolean
            Using cmd As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname=@n", conAdmin)
                cmd.Parameters.AddWithValue("@n", BaseDatos)
                ' ExecuteScalar returns Nothing when the query finds no row, so existe is True
                ' only if pg_database already lists the name.
                existe = cmd.ExecuteScalar() IsNot Nothing
            End Using
            If Not existe Then
                ' The name is wrapped in double quotes and each quote inside it is doubled, so the
                ' whole value stays one identifier. DDL identifiers cannot be sent as parameters.
                ' PostgreSQL only accepts an ENCODING that differs from the template's when the
                ' template is template0.
                Ejecutar(conAdmin, "CREATE DATABASE """ & BaseDatos.Replace("""", """""") & """ WITH ENCODING 'UTF8' TEMPLATE template0")
            End If
        End Using

        ' 1b) El esquema, antes de cualquier DDL: los CREATE TABLE sin prefijo
        '     se resuelven por search_path, así que el esquema del negocio y el
        '     esquema global se crean primero. Es idempotente.
        If Not String.IsNullOrWhiteSpace(EsquemaEfectivo) Then
            ' This removes only that exact Search Path fragment, with the same spelling and
            ' casing. If the string is built differently, it passes through unchanged. The
            ' statements below quote the schema names in full, so they do not depend on
            ' search_path.
            Using con As New NpgsqlConnection(ObtenerCadenaConexion(True).Replace("Search Path=" & EsquemaEfectivo & ",global,public;", ""))
                con.Open()
                Ejecutar(con, "CREATE SCHEMA IF NOT EXISTS """ & EsquemaEfectivo.Replace("""", """""") & """")
                ' global must exist before any step that moves catalogs into it, such as
                ' permissions and document backup.
                Ejecutar(con, "CREATE SCHEMA IF NOT EXISTS ""global""")
            End Using
        End If

        ' 2) Las extensiones que el proyecto requiere, creadas en public antes
        '    que las tablas. CREATE EXTENSION es idempotente (IF NOT EXISTS).
        Using conExt As NpgsqlConnection = ObtenerConexion()
            conExt.Open()
            ' Extensions go in public, the last entry of the search path. Their types, such as
            ' citext, then resolve unqualified from the business schema and from global. They must
            ' exist before AplicarEsquemaGenerado creates tables that use them.
            Ejecutar(conExt, "CREATE EXTENSION IF NOT EXISTS citext SCHEMA public")
            Ejecutar(conExt, "CREATE EXTENSION IF NOT EXISTS unaccent SCHEMA public")
            Ejecutar(conExt, "CREATE EXTENSION IF NOT EXISTS pg_trgm SCHEMA public")
            ' Ahora que los tipos de las extensiones existen, la conexión
            ' relee el catálogo de tipos y se vacían los pools para que las
            ' conexiones nuevas los conozcan.
            Try
                ' ReloadTypes refreshes the type catalog of this connection only. ClearAllPools
                ' makes later connections open fresh and load the new types. A failure here is
                ' only printed to the console, and startup goes on.
                conExt.ReloadTypes()
                NpgsqlConnection.ClearAllPools()
            Catch exLecturaTipos As Exception
                Console.WriteLine("AVISO: no se pudo releer el catalogo de tipos de PostgreSQL: " & exLecturaTipos.Message)
            End Try
        End Using

        ' 3) Las tablas, campos y datos que falten. Cada paso es idempotente y
        '    corre en cada arranque sin borrar nada.
        Using conServ As NpgsqlConnection = ObtenerConexion()
            ' Every step below shares this one connection, so the schema checked next is the one
            ' they all build in.
            conServ.Open()

            ' Fijación del esquema: los DDL sin prefijo que corren abajo se
            ' resuelven por search_path. Si el esquema que resuelve PostgreSQL
            ' no es el que declara la instalación, se aborta para no construir
            ' una segunda copia de la base en el esquema equivocado.
            If Not String.IsNullOrWhiteSpace(EsquemaEfectivo) Then
                Dim resuelto As String
                Using cmdRes As New NpgsqlCommand("SELECT current_schema()", conServ)
                    ' current_schema() gives the first schema in search_path that exists. For
                    ' example, if the business schema is missing, the path falls through to
                    ' global, and the check below fails.
                    resuelto = Convert.ToString(cmdRes.ExecuteScalar())
                End Using
                If Not String.Equals(resuelto, EsquemaEfectivo, StringComparison.OrdinalIgnoreCase) Then
                    ' This is thrown before any DDL on this connection, so nothing is created in a
                    ' schema other than the declared one. The comparison ignores case.
                    Throw New InvalidOperationException(
                        "La instalacion declara el esquema '" & EsquemaEfectivo &
                        "' pero PostgreSQL esta resolviendo a '" & If(resuelto, "(ninguno)") & "'. " &
                        "No se arranca: seguir construiria una segunda copia de la base en el esquema equivocado.")
                End If
            End If

            ' Esquema generado (tablas, relaciones).
            Paso("AplicarEsquemaGenerado", Sub() AplicarEsquemaGenerado(conServ))

            ' Datos maestros de nómina: catálogos comunes a todos los equipos.
            ' Idempotente por fila: solo agrega lo que falta.
            Paso("AplicarSemillasNomina", Sub() AplicarSemillasNomina(conServ))

            ' El calendario de días festivos de ley.
            Paso("AsegurarFestivosDeLey", Sub() AsegurarFestivosDeLey(conServ))

            ' Multi-empresa / multi-sucursal, monedas y configuración del ticket.
            Paso("AsegurarEstructuraMultiEmpresaMonedas", Sub() AsegurarEstructuraMultiEmpresaMonedas(conServ))

            ' Configuración de la empresa, usuarios y almacenes.
            Paso("AsegurarEstructuraEmpresaConfiguracion", Sub() AsegurarEstructuraEmpresaConfiguracion(conServ))
            Paso("AsegurarEstructuraUsuariosPerfil", Sub() AsegurarEstructuraUsuariosPerfil(conServ))
            Paso("AsegurarEstructuraUsuarioAlmacenes", Sub() AsegurarEstructuraUsuarioAlmacenes(conServ))
            Paso("AsignarAlmacenPredeterminado", Sub() AsignarAlmacenPredeterminado(conServ))

            ' Datos sembrados, formas de pago que causan comisión y
            ' alineación de secuencias con el máximo existente.
            Paso("SembrarDatosIniciales", Sub() SembrarDatosIniciales(conServ))
            Paso("AsegurarFormasPagoCausanComision", Sub() AsegurarFormasPagoCausanComision(conServ))
            ' This runs after the seeding steps, so the maximum it aligns to includes the rows
            ' that were just seeded.
            Paso("SincronizarSecuencias", Sub() SincronizarSecuencias(conServ))

            ' Catálogo maestro de impuestos.
            Paso("AsegurarCatalogoImpuestosBase", Sub() AsegurarCatalogoImpuestosBase(conServ))

            ' Precios por empresa migrados desde el catálogo de artículos.
            Paso("MigrarPreciosABase", Sub() MigrarPreciosABase(conServ))

            ' Columnas de compras sin impuestos.
            Paso("AsegurarEstructuraComprasSinImpuestos", Sub() ComprasSinImpuestosPos.AsegurarEstructura(conServ))

            ' La relación artículo–proveedor de compra.
            Paso("AsegurarEstructuraProveedoresDeArticulo", Sub() ProveedoresDeArticuloPos.AsegurarEstructura(conServ))

            ' Converge la estructura de las juntas de proveedor en todas las
            ' empresas.
            Paso("AsegurarEstructuraJuntaProveedor", Sub() JuntaProveedorPos.AsegurarEstructura(conServ))

            ' Empresa, cadena_sucursal, bóveda y cajas del punto de venta.
            Paso("AsegurarCadenaSucursalAlmacenCaja", Sub() AsegurarCadenaSucursalAlmacenCaja(conServ))

            ' Registra la empresa de esta instalación.
            Paso("RegistrarEmpresaDeLaInstalacion", Sub() RegistrarEmpresaDeLaInstalacion(conServ))

            ' Deja cada secuencia de llaves internas por encima del máximo
            ' existente.
            Paso("AsegurarIdentidades", Sub() AsegurarIdentidades(conServ))

            ' El catálogo de permisos vive en el esquema global.
            Paso("MoverCatalogoDePermisosAGlobal", Sub() MoverCatalogoDePermisosAGlobal(conServ))

            ' El respaldo de documentos vive en el catálogo global.
            Paso("MoverRespaldoAGlobal", Sub() MoverRespaldoAGlobal(conServ))

            ' Bitácora central de auditoría y sus disparadores.
            Paso("AplicarAuditoria", Sub() AplicarAuditoria(conServ))

            ' Sello de versión e historial de borrados de las tablas
            ' compartidas. Tras la auditoría.
            Paso("AsegurarVersionadoSync", Sub() SincronizacionVersiones.Asegurar(conServ))

            ' Convierte las contraseñas que aún se guardan sin sal.
            Paso("AsegurarPasswordsConSal", Sub() AsegurarPasswordsConSal(conServ))

            ' La bitácora guarda en qué pantalla ocurrió lo registrado; la
            ' columna se completa como red de seguridad tras AplicarAuditoria.
            If Bitacora.ExisteTabla(conServ, Conexion.BaseDatos, "sis_bitacora_sistema") AndAlso
               Not Bitacora.ExisteColumna(conServ, Conexion.BaseDatos, "sis_bitacora_sistema", "formulario") Then
                ' ADD COLUMN here has no IF NOT EXISTS, so the existence check above is what keeps
                ' restarts from failing. This runs outside any Paso, so an error is not caught
                ' here.
                Ejecutar(conServ, "ALTER TABLE sis_bitacora_sistema ADD COLUMN formulario VARCHAR(80) NULL")
            End If

            ' Catálogo de tipos de producto.
            Paso("AsegurarCatalogoTiposProducto",
                 Sub() AsegurarCatalogoTiposProducto(conServ))

            ' Impuestos según la familia del artículo (IVA e IEPS).
            Paso("AsegurarImpuestosPorFamilia",
                 Sub() AsegurarImpuestosPorFamilia(conServ))

            ' Bandera de artículos desactivados por impuestos.
            If Bitacora.ExisteTabla(conServ, Conexion.BaseDatos, "cat_articulos") AndAlso
               Not Bitacora.ExisteColumna(conServ, Conexion.BaseDatos, "cat_articulos", "desactivado_por_impuestos") Then
                ' With DEFAULT false, existing rows get false when the column is added, so NOT
                ' NULL holds for data already in the table. The column is created before the tax
                ' sweep below.
                Ejecutar(conServ, "ALTER TABLE cat_articulos ADD COLUMN desactivado_por_impuestos BOOLEAN NOT NULL DEFAULT false")
            End If

            ' Se barre el catálogo entero para aplicar los impuestos según la
            ' familia; si falla, se corre solo la barrida de inválidos.
            Try
                Dim impExistencias = ProcesosInventarioPos.ActualizarImpuestosSegunFamilia(True, True)
                ' Serilog fills placeholders by position: Item4 goes to Reactivados and Item3 to
                ' Desactivados. A change only in Item3 does not trigger this log entry.
                If impExistencias.Item1 > 0 OrElse impExistencias.Item2 > 0 OrElse impExistencias.Item4 > 0 Then
                    Log.Information("Impuestos por familia en el arranque: {Iva} IVA, {Ieps} IEPS, {Reactivados} reactivado(s), {Desactivados} desactivado(s)",
                                    impExistencias.Item1, impExistencias.Item2, impExistencias.Item4, impExistencias.Item3)
                End If
            Catch exImp As Exception
                Log.Warning(exImp, "No se pudieron aplicar los impuestos por familia; se corre solo la barrida")
                ' If the full sweep fails, only the invalid-item sweep runs. Its own failure is
                ' just logged, so neither error stops startup.
                Try
                    DiagnosticoImpuestosPos.DesactivarInvalidos(conServ)
                Catch exBarrida As Exception
                    Log.Warning(exBarrida, "No se pudo desactivar articulos con impuestos invalidos")
                End Try
            End Try

            ' Saldo inicial del kardex para existencias sin movimientos.
            Try
                ' A failure here is only logged as a warning, and startup continues with the next
                ' steps.
                Dim saldoInicial As Integer = ProcesosInventarioPos.SembrarSaldoInicial(0)
                If saldoInicial > 0 Then
                    Log.Information("Saldo inicial: {Renglones} movimiento(s) de kardex sembrados para existencias que no tenian como explicarse",
                                    saldoInicial)
                End If
            Catch exSaldo As Exception
                Log.Warning(exSaldo, "No se pudo sembrar el saldo inicial del kardex")
            End Try

            ' El proveedor del sistema en el catálogo global; corre después de
            ' AsegurarIdentidades.
            Paso("AsegurarProveedorSistema", Sub() AsegurarProveedorSistema(conServ))

            ' Clientes con lista de precio.
            Paso("AsegurarClientesConListaPrecio", Sub() AsegurarClientesConListaPrecio(conServ))

            ' Decimales monetarios y fiscales de la configuración empresarial.
            Paso("AsegurarConfiguracionDecimales", Sub() AsegurarConfiguracionDecimales(conServ))

            ' Licencia del tenant: columnas de la llave y tabla de licencias.
            Paso("AsegurarColumnasLicencia", Sub() AsegurarColumnasLicencia(conServ))
            Paso("AsegurarTablaLicencias", Sub() AsegurarTablaLicencias(conServ))

            ' Remisión desde contado y enlaces de empresa.
            Paso("AsegurarEstructuraRemisionContado", Sub() AsegurarEstructuraRemisionContado(conServ))
            Paso("AsegurarEstructuraEnlacesEmpresa", Sub() AsegurarEstructuraEnlacesEmpresa(conServ))

            ' Reportes: estructura, rol (tolerado: si falla, no detiene el
            ' arranque y se reintenta en el siguiente) y reportes de fábrica.
            Paso("AsegurarEstructuraReportes", Sub() AsegurarEstructuraReportes(conServ))
            PasoTolerado("AsegurarRolReportes", Sub() AsegurarRolReportes(conServ))
            ' SembrarReportesDeFabrica is passed by address because it takes no connection.
            Paso("SembrarReportesDeFabrica", AddressOf SembrarReportesDeFabrica)

            ' Resoluciones y videos de cobertura. Se tolera el error.
            PasoTolerado("SembrarResolucionesVerificadas",
                         Sub() CoberturaPos.SembrarResoluciones(
                                   ResolverCarpetaScript("cobertura")))

            ' The folder is resolved inside the lambda, so an error finding "cobertura" also falls
            ' under the tolerated step.
            PasoTolerado("SembrarVideosDeProceso",
                         Sub() CoberturaPos.SembrarVideos(
                                   ResolverCarpetaScript("cobertura")))

            ' Familias de gasto de cada empresa.
            Paso("AsegurarFamiliasGasto",
                 Sub() FamiliasGastoPos.Asegurar(conServ))

            ' These seeding routines receive no connection, unlike the structure steps around
            ' them.
            Paso("SembrarPlantillasTicketDeFabrica", Sub() SembrarPlantillasTicketDeFabrica())
            Paso("SembrarFormatosImpresosDeFabrica", Sub() SembrarFormatosImpresosDeFabrica())

            ' Canales de mensajería: WhatsApp (estructura y plantillas de
            ' fábrica), Telegram y correo de salida.
            Paso("AsegurarEstructuraWhatsApp", Sub() AsegurarEstructuraWhatsApp(conServ))
            Paso("SembrarPlantillasWhatsApp", AddressOf SembrarPlantillasWhatsApp)
            Paso("AsegurarEstructuraTelegram", Sub() AsegurarEstructuraTelegram(conServ))
            Paso("AsegurarEstructuraCorreoSalida", Sub() CorreoSalidaPos.AsegurarEstructura(conServ))

            ' Impresiones CFDI y reglas de retención.
            Paso("AsegurarEstructuraImpresionesCfdi",
                 Sub() ImpresionesCfdiPos.AsegurarEstructura(conServ))
            Paso("AsegurarEstructuraReglasRetencion",
                 Sub() RetencionesPos.AsegurarEstructura(conServ))

            ' Unidad SAT secundaria y catálogos SAT de carta porte. Se tolera
            ' el error.
            PasoTolerado("LlenarUnidadSatSecundaria",
                         Sub() LlenarUnidadSatSecundaria(conServ))
            PasoTolerado("SembrarCatalogosSatCartaPorte",
                         Sub() SembrarCatalogosSatCartaPorte(conServ))
        End Using

    End Sub

End Module
