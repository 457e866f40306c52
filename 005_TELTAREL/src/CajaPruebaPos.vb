Imports Npgsql

''' <summary>
''' Cajero de PRUEBA: un usuario listo para use el profesor en UNA SOLA CAJA a la vez.
''' No se crea una caja de mentira: se usan las cajas reales de la empresa. El backend
''' prepara todo para que se pueda elegir una caja, cerrar el turno que estorba (en la
''' copia) y abrirla de un toque para ir practicando el POS tal cual opera la empresa.
''' Solo corre en una copia (desarrollo o BD con sello TELTAREL-COPIA): en una empresa real
''' estos metodos se niegan. Idempotente: re-Asegurar() arma el cajero sin duplicar nada.
''' </summary>
Public Module CajaPruebaPos

    Public Const UsuarioCajaPrueba As String = "cajaprueba"
    Public Const ClaveCajaPrueba As String = "cajaprueba"
    '''<summary>El supervisor de prueba: un usuario listo, como el cajero, para entrar a ver
    '''las ventas, cancelar las que se arrepiente, reimprimir y dar buscar-y-generar.</summary>
    Public Const UsuarioSupervisorPrueba As String = "supervisorprueba"
    Public Const ClaveSupervisorPrueba As String = "supervisorprueba"

    Public Function EsSupervisorPrueba(usuarioTecleado As String) As Boolean
        Return String.Equals((If(usuarioTecleado, "")).Trim(), UsuarioSupervisorPrueba, StringComparison.OrdinalIgnoreCase)
    End Function

    '''<summary>Garantiza el usuario supervisor de prueba (su propio perfil de supervisor,
    '''no el del cajero). Solo en copia. Idempotente.</summary>
    Public Sub AsegurarSupervisor(cn As NpgsqlConnection)
        If Not EntornoDePrueba(cn) Then Throw New InvalidOperationException(
            "El supervisor de prueba solo existe en una copia o en desarrollo.")
        Dim usuarioId As Integer
        Using tx = cn.BeginTransaction()
            Dim perfilId As Integer
            Using cmd As New NpgsqlCommand("SELECT id FROM sis_perfiles WHERE activo AND pantalla_inicio='SUPERVISOR_TOUCH' AND NOT es_administrador
                                             ORDER BY (codigo='SUPERVISOR_TOUCH') DESC, id LIMIT 1", cn, tx)
                Dim x = cmd.ExecuteScalar()
                If x Is Nothing Then Throw New InvalidOperationException(
                    "Esta empresa no tiene un perfil de supervisor (pantalla de inicio SUPERVISOR_TOUCH).")
                perfilId = Convert.ToInt32(x)
            End Using
            Using cmd As New NpgsqlCommand("INSERT INTO sis_usuarios (nombre, usuario, password_hash, activo, perfil_id, acceso_todas_sucursales, es_prueba)
                                            VALUES ('Supervisor de prueba', @u, @p, TRUE, @perf, TRUE, TRUE)
                                            ON CONFLICT (usuario) DO UPDATE SET activo=TRUE, perfil_id=EXCLUDED.perfil_id, acceso_todas_sucursales=TRUE,
                                                es_prueba=TRUE, password_hash=EXCLUDED.password_hash
                                            RETURNING id", cn, tx)
                cmd.Parameters.AddWithValue("@u", UsuarioSupervisorPrueba)
                cmd.Parameters.AddWithValue("@p", PasswordPos.Hashear(ClaveSupervisorPrueba))
                cmd.Parameters.AddWithValue("@perf", perfilId)
                usuarioId = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            Using cmd As New NpgsqlCommand("INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_cajero, es_supervisor_caja, es_gerente)
                                            SELECT @id, s.id, FALSE, TRUE, FALSE FROM sis_sucursales s WHERE s.activo
                                            ON CONFLICT (usuario_id, sucursal_id) DO UPDATE SET es_supervisor_caja=TRUE", cn, tx)
                cmd.Parameters.AddWithValue("@id", usuarioId)
                cmd.ExecuteNonQuery()
            End Using
            tx.Commit()
            UsuariosPos.AsignarAlmacenPredeterminado(cn, usuarioId)
        End Using
    End Sub

    Public Function EsCajaPrueba(usuarioTecleado As String) As Boolean
        Return String.Equals((If(usuarioTecleado, "")).Trim(), UsuarioCajaPrueba, StringComparison.OrdinalIgnoreCase)
    End Function

    '''<summary>Es un entorno donde el cajero de prueba puede vivir: desarrollo o una BD copia.</summary>
    Public Function EntornoDePrueba(cn As NpgsqlConnection) As Boolean
        Try
            If IdentidadInstalacion.Leer().EsDesarrollo Then Return True
        Catch
        End Try
        Try
            Using cmd As New NpgsqlCommand("SELECT COALESCE(shobj_description(oid,'pg_database'),'') FROM pg_database WHERE datname = current_database()", cn)
                Return Convert.ToString(cmd.ExecuteScalar()).Contains("TELTAREL-COPIA")
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Function EsUsuarioDePrueba(usuarioId As Integer) As Boolean
        If usuarioId <= 0 Then Return False
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT COALESCE((SELECT es_prueba FROM sis_usuarios WHERE id=@u), FALSE)", cn)
                    cmd.Parameters.AddWithValue("@u", usuarioId)
                    Return Convert.ToBoolean(cmd.ExecuteScalar())
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Garantiza el usuario cajero de prueba con su propio perfil y todos los permisos.
    ''' Solo en copia. Idempotente.</summary>
    Public Sub Asegurar(cn As NpgsqlConnection)
        If Not EntornoDePrueba(cn) Then
            Throw New InvalidOperationException("El cajero de prueba solo existe en una copia o en desarrollo.")
        End If
        Dim usuarioId As Integer
        Using tx = cn.BeginTransaction()
            Dim perfilId As Integer
            Using cmd As New NpgsqlCommand("SELECT id FROM sis_perfiles WHERE activo AND pantalla_inicio='PUNTO_VENTA' AND NOT es_administrador
                                             ORDER BY (codigo ILIKE '%CAJER%') DESC, id LIMIT 1", cn, tx)
                Dim x = cmd.ExecuteScalar()
                If x Is Nothing Then Throw New InvalidOperationException(
                    "Esta empresa no tiene un perfil de caja (pantalla de inicio PUNTO_VENTA).")
                perfilId = Convert.ToInt32(x)
            End Using
            Using cmd As New NpgsqlCommand("INSERT INTO sis_usuarios (nombre, usuario, password_hash, activo, perfil_id, acceso_todas_sucursales, es_prueba)
                                            VALUES ('Caja de prueba', @u, @p, TRUE, @perf, TRUE, TRUE)
                                            ON CONFLICT (usuario) DO UPDATE SET activo=TRUE, perfil_id=EXCLUDED.perfil_id, acceso_todas_sucursales=TRUE,
                                                es_prueba=TRUE, password_hash=EXCLUDED.password_hash
                                            RETURNING id", cn, tx)
                cmd.Parameters.AddWithValue("@u", UsuarioCajaPrueba)
                cmd.Parameters.AddWithValue("@p", PasswordPos.Hashear(ClaveCajaPrueba))
                cmd.Parameters.AddWithValue("@perf", perfilId)
                usuarioId = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            Using cmd As New NpgsqlCommand("INSERT INTO sis_usuario_sucursales (usuario_id, sucursal_id, es_cajero, es_supervisor_caja, es_gerente)
                                            SELECT @id, s.id, TRUE, FALSE, FALSE FROM sis_sucursales s WHERE s.activo
                                            ON CONFLICT (usuario_id, sucursal_id) DO UPDATE SET es_cajero=TRUE;
                                            INSERT INTO sis_permisos (usuario_id, formulario_id, puede_abrir)
                                            SELECT @id, f.id, TRUE FROM sis_formularios f WHERE f.nombre_formulario=@perm
                                            ON CONFLICT (usuario_id, formulario_id) DO UPDATE SET puede_abrir=TRUE;", cn, tx)
                cmd.Parameters.AddWithValue("@id", usuarioId)
                cmd.Parameters.AddWithValue("@perm", "posAbrirTurnoSinClave")
                cmd.ExecuteNonQuery()
            End Using
            tx.Commit()
            UsuariosPos.AsignarAlmacenPredeterminado(cn, usuarioId)
        End Using
    End Sub

    ''' <summary>Protege las operaciones del servidor: hacen cosas distintas al usuario real, asi
    ''' que solo debe usarlas el propio cajero de prueba (en un entorno de prueba).</summary>
    Private Sub ExigirSerElCajeroDePrueba(cn As NpgsqlConnection, usuarioId As Integer)
        If Not EntornoDePrueba(cn) Then Throw New InvalidOperationException(
            "El cajero de prueba solo existe en una copia o en desarrollo.")
        Using cmd As New NpgsqlCommand("SELECT COALESCE((SELECT es_prueba FROM sis_usuarios WHERE id=@u), FALSE)", cn)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            If Not Convert.ToBoolean(cmd.ExecuteScalar()) Then Throw New InvalidOperationException("Esto es solo para el cajero de prueba.")
        End Using
    End Sub

    ''' <summary>La lista de cajas reales que el profesor puede elegir para operar, agrupadas por sucursal.
    ''' Si alguna ya esta abierta, se anota con quien, para que sepa que si la elige se la quita en la copia.</summary>
    Public Function Cajas(usuarioId As Integer) As List(Of CajaPruebaOpcionDTO)
        Dim res As New List(Of CajaPruebaOpcionDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ExigirSerElCajeroDePrueba(cn, usuarioId)
            Using cmd As New NpgsqlCommand(
                "
SELECT c.id, c.sucursal_id, COALESCE(s.nombre,''), c.codigo::text, COALESCE(c.descripcion,''), COALESCE(c.grupo,''),
       concat_ws(', ', CASE WHEN c.acepta_gastos THEN 'gastos' END, CASE WHEN c.acepta_cobranza_cxc THEN 'cobranza' END,
                 CASE WHEN c.acepta_pago_proveedores THEN 'pago a proveedores' END, CASE WHEN c.acepta_devoluciones THEN 'devoluciones' END,
                 CASE WHEN c.acepta_mermas THEN 'mermas' END, CASE WHEN c.acepta_facturar THEN 'factura' END,
                 CASE WHEN c.acepta_movimientos THEN 'depositos y retiros' END, CASE WHEN c.acepta_credito_clientes THEN 'credito de clientes' END),
       COALESCE((SELECT u.nombre FROM ven_caja_sesiones x JOIN sis_usuarios u ON u.id = x.usuario_apertura_id
                  WHERE x.caja_id = c.id AND x.estatus = 'ABIERTA' AND x.usuario_apertura_id <> @u ORDER BY x.id DESC LIMIT 1), '')
  FROM cat_cajas c JOIN sis_sucursales s ON s.id = c.sucursal_id
 WHERE c.activo AND s.activo AND c.grupo <> 'TESORERIA'
 ORDER BY s.nombre, c.codigo", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        res.Add(New CajaPruebaOpcionDTO() With {
                        .CajaId = r.GetInt32(0), .SucursalId = r.GetInt32(1), .Sucursal = r.GetString(2), .Codigo = r.GetString(3),
                        .Descripcion = r.GetString(4), .Grupo = r.GetString(5), .Concede = r.GetString(6), .AbiertaPor = r.GetString(7)
                    })
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>Prepara al cajero de prueba para operar la caja elegida con su configuracion real:
    ''' cierra su propio turno y el que tenga la caja abierta (en la copia), lo deja ubicado en la
    ''' sucursal de la caja y le abre el turno. Lo hace de un toque, como el modo "abrir sin clave".</summary>
    Public Function Preparar(cajaId As Integer, usuarioId As Integer) As CajaPruebaListaDTO
        Dim sucursalId As Integer, codigoCaja As String
        Dim quitados As New List(Of String)
        Dim sesionId As Long
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ExigirSerElCajeroDePrueba(cn, usuarioId)
            Using tx = cn.BeginTransaction()
                Using cmd As New NpgsqlCommand("SELECT sucursal_id, codigo::text FROM cat_cajas WHERE id=@c AND activo FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@c", cajaId)
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then Throw New InvalidOperationException("Esa caja no existe o esta inactiva.")
                        sucursalId = r.GetInt32(0) : codigoCaja = r.GetString(1)
                    End Using
                End Using
                ' Cierra el turno que estorba para dejar la caja libre, y, de paso, cualquier
                ' turno que el cajero de prueba haya dejado abierto en otra caja.
                Using cmd As New NpgsqlCommand("UPDATE ven_caja_sesiones x SET estatus='CERRADA', fecha_cierre=LOCALTIMESTAMP, usuario_cierre_id=x.usuario_apertura_id
                                                 FROM sis_usuarios u
                                                WHERE u.id = x.usuario_apertura_id AND x.estatus='ABIERTA' AND (x.caja_id=@c OR x.usuario_apertura_id=@u)
                                                RETURNING u.nombre", cn, tx)
                    cmd.Parameters.AddWithValue("@c", cajaId) : cmd.Parameters.AddWithValue("@u", usuarioId)
                    Using r = cmd.ExecuteReader()
                        While r.Read() : quitados.Add(r.GetString(0)) : End While
                    End Using
                End Using
                ' Ubicado en la sucursal de la caja, como parado ahi de verdad.
                Using cmd As New NpgsqlCommand("UPDATE sis_usuarios SET sucursal_id=@s WHERE id=@u", cn, tx)
                    cmd.Parameters.AddWithValue("@s", sucursalId) : cmd.Parameters.AddWithValue("@u", usuarioId)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        End Using
        ' Le abre el turno a esa caja. Lleva un fondo en cero: es prueba, no recibe dinero.
        sesionId = CajaPos.AbrirCaja(sucursalId, usuarioId, 0D, "Cajero de prueba operando " & codigoCaja, cajaId, Nothing, False, Nothing)
        Dim otros = quitados.Where(Function(n) Not n.Equals("Caja de prueba", StringComparison.OrdinalIgnoreCase)).Distinct().ToList()
        Bitacora.RegistrarBitacora("CAJA_PRUEBA", "cat_cajas", cajaId,
            "Cajero de prueba toma " & codigoCaja & If(otros.Count > 0, "; turno cerrado en la copia: " & String.Join(", ", otros), ""))
        Return New CajaPruebaListaDTO() With {.CajaSesionId = sesionId, .CajaId = cajaId, .SucursalId = sucursalId,
                                      .Mensaje = "Operando la caja " & codigoCaja & " con su configuracion real." &
                                                 If(otros.Count > 0, " Se cerro en la copia el turno de " & String.Join(", ", otros) & ".", "")}
    End Function

End Module
