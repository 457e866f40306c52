Imports Npgsql

''' <summary>
''' Definicion de una migracion versionada del sistema. El catalogo agrega cada una
''' segun las licencias activas.
''' </summary>
Public Class MigracionDef
    ''' <summary>Identificador corto y ordenable de la migracion (ej. "0011"). Determina el orden de aplicacion.</summary>
    Public Property Version As String
    ''' <summary>Descripcion legible del cambio (ej. "Catalogos y Ventas").</summary>
    Public Property Descripcion As String
    ''' <summary>Codigo del modulo (agrupador principal de las migraciones) al que pertenece (ej. "Ventas").</summary>
    Public Property Modulo As String
    ''' <summary>Proceso idempotente que aplica la migracion (puede llamar a AsegurarBase / AplicarXPos).</summary>
    Public Property Accion As Action
End Class

''' <summary>Estado de una migracion (catalogo de definiciones + registro de aplicadas) para la UI de control.</summary>
Public Class EstadoMigracionDTO
    Public Property Version As String
    Public Property Descripcion As String
    Public Property Modulo As String
    Public Property Aplicada As Boolean
    Public Property FechaAplicada As Date?
    Public Property MensajeError As String
End Class

''' <summary>Resultado de aplicar una migracion.</summary>
Public Class ResultadoMigracionDTO
    Public Property Exitosa As Boolean
    Public Property MensajeError As String
End Class

''' <summary>
''' Catalogo y aplicacion de las migraciones versionadas del sistema. La fuente de la verdad
''' es esta lista en codigo: cada modulo agrega la suya cuando su licencia esta activa, de modo
''' que una base nueva crea solo lo que su licencia permite. La tabla sis_migraciones registra
''' cuales de estas ya se aplicaron.
''' </summary>
Public Module MigracionesPos

    ''' <summary>
    ''' Catalogo de migraciones del sistema segun las licencias activas, ordenado por version,
    ''' incluyendo la descripcion del cambio y su accion idempotente.
    ''' <see cref="ObtenerEstados"/> lo extiende con la vista de cuales ya estan aplicadas
    ''' y cuales aun no.
    ''' </summary>
    ''' <returns>Lista de migraciones posibles en orden de aplicacion.</returns>
    Public Function ObtenerCatalogo() As List(Of MigracionDef)
        ' A module counts as licensed only if its code is present and its value is true; a missing
        ' code means unlicensed.
        Dim licencias As Dictionary(Of String, Boolean) = AdminSistemaPos.ObtenerModulosLicenciados()
        Dim tiene As Func(Of String, Boolean) =
            Function(codigo As String) licencias.ContainsKey(codigo) AndAlso licencias(codigo)

        ' Migrations 0002, 0003, 0005 and 0007 also need VENTAS, even when their own module is
        ' licensed. 0004 and 0008 do not.
        Dim ventasLicencia As Boolean = tiene("VENTAS")
        Dim lista As New List(Of MigracionDef)

        ' Always added, whatever the licenses, as are 0006 and 0009 to 0014.
        lista.Add(New MigracionDef With {.Version = "0001", .Modulo = "Sistema",
                                         .Descripcion = "Nucleo de sistema (usuarios, permisos, sucursales, modulos, monedas, bitacora, autorizaciones)",
                                         .Accion = Sub() SistemaBootstrap.AsegurarBase()})

        If ventasLicencia Then
            lista.Add(New MigracionDef With {.Version = "0002", .Modulo = "Ventas",
                                             .Descripcion = "Catalogos y Ventas (articulos, clientes, proveedores, tipos de documento, caja)",
                                             .Accion = Sub()
                                                           SistemaBootstrap.AplicarCatalogosPuntoVenta()
                                                           SistemaBootstrap.AplicarVentasPos()
                                                       End Sub})
        End If

        ' Either inventory code is enough here.
        If tiene("INV_BASICO") OrElse tiene("INVENTARIOS") Then
            If ventasLicencia Then lista.Add(New MigracionDef With {.Version = "0003", .Modulo = "Inventarios", .Descripcion = "Inventarios (kardex, movimientos, inventario fisico)", .Accion = Sub() SistemaBootstrap.AplicarInventarioPos()})
        End If
        If tiene("TESORERIA") Then
            lista.Add(New MigracionDef With {.Version = "0004", .Modulo = "Tesoreria", .Descripcion = "Tesoreria (cuentas contables, polizas, repositorios financieros, gastos)", .Accion = Sub() SistemaBootstrap.AplicarTesoreriaPos()})
        End If
        If tiene("CXC") OrElse tiene("CXP") Then
            If ventasLicencia Then lista.Add(New MigracionDef With {.Version = "0005", .Modulo = "CxC-CxP", .Descripcion = "Cuentas por cobrar / pagar (cargos, pagos, compras)", .Accion = Sub() SistemaBootstrap.AplicarCxCCxPPos()})
        End If

        lista.Add(New MigracionDef With {.Version = "0006", .Modulo = "Sistema", .Descripcion = "Tabla sis_config_respaldo para respaldo a la nube (Wasabi/S3)",
                                          .Accion = Sub() SistemaBootstrap.AsegurarEstructuraRespaldoNube()})

        ' Needs three licenses: PRODUCCION, one of the inventory codes, and VENTAS.
        If tiene("PRODUCCION") Then
            If tiene("INV_BASICO") OrElse tiene("INVENTARIOS") Then
                If ventasLicencia Then lista.Add(New MigracionDef With {.Version = "0007", .Modulo = "Produccion", .Descripcion = "Produccion (centros de trabajo, recetas, ordenes de produccion)", .Accion = Sub() SistemaBootstrap.AplicarProduccionPos()})
            End If
        End If

        If tiene("LOGISTICA") Then
            lista.Add(New MigracionDef With {.Version = "0008", .Modulo = "Logistica", .Descripcion = "Logistica (flotilla, taller, checkins, embarques)", .Accion = Sub() SistemaBootstrap.AplicarLogisticaPos()})
        End If

        lista.Add(New MigracionDef With {.Version = "0009", .Modulo = "ControlAuxiliar", .Descripcion = "Control auxiliar (sin codigo de licencia en sis_modulos, siempre activo)",
                                          .Accion = Sub() SistemaBootstrap.AplicarControlAuxiliarPos()})

        lista.Add(New MigracionDef With {.Version = "0010", .Modulo = "Traspasos", .Descripcion = "Traspasos entre almacenes (sin codigo de licencia en sis_modulos, siempre activo)",
                                          .Accion = Sub() SistemaBootstrap.AplicarTraspasosPos()})

        lista.Add(New MigracionDef With {.Version = "0011", .Modulo = "FacturacionElectronica", .Descripcion = "Facturacion electronica CFDI 4.0 + Carta Porte 3.1 (sin codigo de licencia en sis_modulos, siempre activo)",
                                          .Accion = Sub() SistemaBootstrap.AplicarFacturacionElectronicaPos()})

        lista.Add(New MigracionDef With {.Version = "0012", .Modulo = "Importaciones", .Descripcion = "Conexiones de importacion (RP PGAdmin/Access) (sin codigo de licencia en sis_modulos, siempre activo)",
                                          .Accion = Sub() SistemaBootstrap.AplicarImportacionesPos()})

        lista.Add(New MigracionDef With {.Version = "0013", .Modulo = "Sistema", .Descripcion = "Respaldo a la nube por clave de instalacion (fuera las llaves del bucket)",
                                          .Accion = Sub() SistemaBootstrap.AplicarRespaldoNubeServicioPos()})

        lista.Add(New MigracionDef With {.Version = "0014", .Modulo = "Nomina", .Descripcion = "Resincroniza nom_empleados.puesto con el nombre real de nom_puestos",
                                          .Accion = Sub() SistemaBootstrap.AplicarPuestoTextoEspejoPos()})

        ' Nothing sorts this list, so application order is the order of the Add calls. New entries
        ' must be added in ascending version order. If a license is acquired later, its
        ' lower-numbered migration becomes pending and runs after higher versions that were
        ' already applied.
        Return lista
    End Function

    ''' <summary>
    ''' Estado de TODO el catalogo de migraciones contra sis_migraciones: cuales ya se
    ''' aplicaron (con su fecha) y cuales aun no.
    ''' </summary>
    Public Function ObtenerEstados() As List(Of EstadoMigracionDTO)
        ' Registro de lo que ya esta aplicado
        Dim aplicadas As New Dictionary(Of String, Date)
        ' If sis_migraciones does not exist yet, no rows are read and every catalog entry is
        ' reported as not applied.
        Using con As NpgsqlConnection = Conexion.ObtenerConexion
            con.Open()
            If Bitacora.ExisteTabla(con, Conexion.BaseDatos, "sis_migraciones") Then
                ' Rows for failed attempts are ignored, so a failed migration shows as not
                ' applied. Versions that are recorded but no longer in the catalog, for example
                ' after a license is lost, do not appear in the result.
                Using cmd As New NpgsqlCommand("SELECT version, fecha_aplicada FROM sis_migraciones WHERE exitosa=true", con)
                    Using r As NpgsqlDataReader = cmd.ExecuteReader()
                        ' Assigning by key means a repeated version overwrites the earlier entry
                        ' instead of throwing.
                        While r.Read() : aplicadas(r.GetString(0)) = r.GetDateTime(1) : End While
                    End Using
                End Using
            End If
        End Using

        Dim res As New List(Of EstadoMigracionDTO)
        For Each m As MigracionDef In ObtenerCatalogo()
            Dim aplicada As Boolean = aplicadas.ContainsKey(m.Version)
            ' Reads the catalog again, so the license check runs here as well.
            res.Add(New EstadoMigracionDTO With {
                .Version = m.Version,
                .Descripcion = m.Descripcion,
                .Modulo = m.Modulo,
                .Aplicada = aplicada,
                .FechaAplicada = If(aplicada, CType(aplicadas(m.Version), Date?), Nothing)
            })
        Next
        Return res
    End Function

    ''' <summary>
    ''' Devuelve las migraciones que el catalogo define (segun licencia) y que aun no estan
    ''' marcadas como aplicadas en sis_migraciones, en el orden indicado por su Version.
    ''' </summary>
    ''' <returns>Migraciones pendientes de aplicar.</returns>
    Public Function ObtenerPendientes() As List(Of MigracionDef)
        Dim aplicadas As New HashSet(Of String)
        Using con As NpgsqlConnection = Conexion.ObtenerConexion
            con.Open()
            If Bitacora.ExisteTabla(con, Conexion.BaseDatos, "sis_migraciones") Then
                ' Only successful rows count, so failed migrations stay pending and are tried
                ' again on the next run.
                Using cmd As New NpgsqlCommand("SELECT version FROM sis_migraciones WHERE exitosa=true", con)
                    Using r As NpgsqlDataReader = cmd.ExecuteReader()
                        While r.Read() : aplicadas.Add(r.GetString(0)) : End While
                    End Using
                End Using
            End If
        End Using
        ' The filter keeps catalog order.
        Return ObtenerCatalogo().Where(Function(m) Not aplicadas.Contains(m.Version)).ToList()
    End Function

    ''' <summary>
    ''' Aplica una migracion: ejecuta su accion idempotente y registra el resultado en
    ''' sis_migraciones (exito, o el mensaje de error).
    ''' </summary>
    ''' <param name="m">Migracion a aplicar (obtenida de ObtenerPendientes / ObtenerCatalogo).</param>
    ''' <returns>Resultado con Exitosa/MensajeError.</returns>
    Public Function AplicarMigracion(m As MigracionDef) As ResultadoMigracionDTO
        Try
            ' If the action succeeds but recording it throws, the catch records the migration as
            ' failed. It stays pending and its action runs again, which relies on the action being
            ' idempotent.
            m.Accion.Invoke()
            RegistrarResultado(m, True, Nothing)
            Return New ResultadoMigracionDTO With {.Exitosa = True}
        Catch ex As Exception
            ' If recording the failure throws too, that exception leaves this method instead of
            ' being returned. Only the message is kept, without the inner exception or stack
            ' trace.
            RegistrarResultado(m, False, ex.Message)
            Return New ResultadoMigracionDTO With {.Exitosa = False, .MensajeError = ex.Message}
        End Try
    End Function

    Private Sub RegistrarResultado(m As MigracionDef, exitosa As Boolean, errorMsg As String)
        Using con As NpgsqlConnection = Conexion.ObtenerConexion
            con.Open()
            ' ON CONFLICT (version) needs a unique constraint on version, so there is at most one
            ' row per version. A retry overwrites the earlier failure, including its date.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_migraciones (version, descripcion, modulo, fecha_aplicada, exitosa, error) VALUES (@v,@d,@m,NOW(),@ex,@err)
ON CONFLICT (version) DO UPDATE SET descripcion=@d, modulo=@m, fecha_aplicada=NOW(), exitosa=@ex, error=@err", con)
                cmd.Parameters.AddWithValue("@v", m.Version)
                cmd.Parameters.AddWithValue("@d", m.Descripcion)
                ' An empty module is stored as NULL, not as an empty string.
                cmd.Parameters.AddWithValue("@m", If(String.IsNullOrEmpty(m.Modulo), DBNull.Value, CType(m.Modulo, Object)))
                cmd.Parameters.AddWithValue("@ex", exitosa)
                ' On success the error column is set to NULL, which clears the message from an
                ' earlier failure.
                cmd.Parameters.AddWithValue("@err", If(String.IsNullOrEmpty(errorMsg), DBNull.Value, CType(errorMsg, Object)))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The audit log entry is written only after the upsert succeeds.
        Bitacora.RegistrarBitacora(If(exitosa, "MIGRACION_APLICADA", "MIGRACION_FALLIDA"), "sis_migraciones", m.Version, m.Descripcion & If(exitosa, "", " -- ERROR: " & errorMsg))
    End Sub

End Module
