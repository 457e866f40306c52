Imports Npgsql

''' <summary>
''' Caja por sucursal. La caja pertenece a la sucursal y la abre quien va a cobrar. Al cerrarla
''' se puede reabrir a nombre de quien la cierra. Para vender se exige una caja abierta de la
''' sucursal y el permiso de adeudo.
''' </summary>
Public Module CajaPos

    Public Structure Caja
        Public ArqueoId As Long
        Public Folio As String
        Public SucursalId As Integer
        Public ResponsableId As Integer
        Public NombreResponsable As String
    End Structure

    Private Const PermisoAdeudo As String = "sisCobranzaAdeudo"

    ''' <summary>Cobrar es vender: necesita el permiso de adeudo en alguna de sus sucursales.</summary>
    Public Function TienePermisoAdeudo(usuarioId As Integer) As Boolean
        If usuarioId <= 0 Then Return False
        Return UsuariosPos.ValidarPermisoMisSucursales(usuarioId, PermisoAdeudo)
    End Function

    ''' <summary>Caja abierta de la sucursal y su responsable. Sin caja abierta nadie vende.</summary>
    Public Function CajaDeSucursal(sucursalId As Integer, Optional cn As NpgsqlConnection = Nothing, Optional tx As NpgsqlTransaction = Nothing) As Caja?
        Dim abrirAqui As Boolean = (cn Is Nothing)
        Try
            If abrirAqui Then cn = Conexion.ObtenerConexion() : cn.Open()
            Dim sql As String = "SELECT a.id, COALESCE(a.folio,''), a.sucursal_id, a.usuario_id," &
                "       COALESCE(u.usuario::text, u.nombre, u.username, '')" & vbLf &
                "  FROM cat_arqueos a LEFT JOIN sis_usuarios u ON u.id = a.usuario_id" & vbLf &
                " WHERE a.fecha_cierre IS NULL AND a.sucursal_id = @suc" & vbLf &
                " ORDER BY a.fecha_apertura DESC LIMIT 1"
            Using cmd As New NpgsqlCommand(sql, cn)
                If tx IsNot Nothing Then cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@suc", sucursalId)
                Using dr = cmd.ExecuteReader()
                    If dr.Read() Then Return New Caja With {.ArqueoId = dr.GetInt64(0), .Folio = dr.GetString(1),
                        .SucursalId = dr.GetInt32(2), .ResponsableId = dr.GetInt32(3), .NombreResponsable = dr.GetString(4)}
                End Using
            End Using
            If abrirAqui Then cn.Close()
        Catch
            Throw
        Finally
            If abrirAqui AndAlso cn IsNot Nothing Then cn.Close()
        End Try
        Return Nothing
    End Function

    ''' <summary>La caja que el usuario puede usar para vender (la de la sucursal de su PV). Nothing => no cobra.</summary>
    Public Function CajaParaCobrar(usuarioId As Integer) As Caja?
        Dim al = AlmacenDePVPos.ObtenerAlmacenParaPV(usuarioId)
        If al Is Nothing Then Return Nothing
        Return CajaDeSucursal(al.Value.sucursalId)
    End Function

    ''' <summary>Abre la caja de la sucursal a nombre de quien la atiende.</summary>
    Public Function AbrirCaja(usuarioId As Integer, sucursalId As Integer, importe As Decimal, ip As String) As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If CajaDeSucursal(sucursalId, cn) IsNot Nothing Then Throw New InvalidOperationException("Esta sucursal ya tiene caja abierta.")
            Dim arq As New ArqueoDTO With {.fechaApertura = DateTime.Now, .usuarioApaturaId = usuarioId,
                             .sucursalId = sucursalId, .montoApertura = importe, .detalle = "APERTURA DE CAJA"}
            Return ArqueosPos.AbrirArqueo(arq, cn, Nothing)
        End Using
    End Function

    ''' <summary>Cierra una caja, la reabre a nombre de quien la cierra y regresa el folio del arqueo cerrado.</summary>
    ''' <param name="importe">Importe del corte del cierre y de la reapertura.</param>
    Public Function CerrarYAbrirCaja(cajaArqueoId As Long, usuarioCierreId As Integer, importe As Decimal, ip As String) As String
        Dim sucursal As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM cat_arqueos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaArqueoId)
                Dim o = cmd.ExecuteScalar() : If o Is Nothing Then Throw New ApplicationException("La caja no existe.")
                sucursal = Convert.ToInt32(o)
            End Using
        End Using
        Dim foliarq As String
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                foliarq = ArqueosPos.CerrarArqueo(importe, usuarioCierreId, cajaArqueoId, sucursal, cn, tx)
                tx.Commit()
            End Using
        End Using
        AbrirCaja(usuarioCierreId, sucursal, importe, ip)
        Return foliarq
    End Function

End Module
