Option Strict On
Option Explicit On

Imports System.Globalization
Imports Npgsql
Imports NpgsqlTypes

Public Module MorosidadPos

    ' ============================================================
    '  En que forma se "sabe" que un cliente nos debe dinero vencido?
    ' ------------------------------------------------------------
    '  Se cuentan sus cargos de CxC (afecta_cxc_cxp=TRUE, naturaleza
    '  CARGO) abiertos, con saldo, cuya fecha de vencimiento ya paso.
    '
    '  Lo que se descuenta de esa cuenta:
    '   * gracia (sis_sucursales.moroso_gracia_dias, por sucursal) — tras
    '     vencer, el documento sigue "al dia" X dias mas.
    '   * perdon (cat_clientes.moroso_perdon) — en su ficha decimos
    '     "desbloquealo hasta <fecha>": sus documentos con vencimiento
    '     anterior a esa fecha se dejan de contar como vencidos. No se
    '     borra el vencimiento (sigue siendo historial); se vuelve
    '     irrelevante para la regla del bloqueo.
    ' ============================================================

    ''' <summary>(automatico, gracia_dias) que rigen para la sucursal.</summary>
    Public Function ConfigSucursal(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer) _
            As (Automatico As Boolean, GraciaDias As Integer)
        Using cmd As New NpgsqlCommand(
            "SELECT moroso_automatico, moroso_gracia_dias FROM sis_sucursales WHERE id=@s", cn, tx)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return (False, 0)
                ' A missing branch row means no automatic blocking. Negative grace days are
                ' clamped to 0.
                Return (rd.GetBoolean(0), Math.Max(0, rd.GetInt32(1)))
            End Using
        End Using
    End Function

    ''' <summary>Fecha hasta la cual se le perdono el bloqueo (NULL = nunca).</summary>
    Private Function Perdon(cn As NpgsqlConnection, tx As NpgsqlTransaction, clienteId As Integer) As Date?
        Using cmd As New NpgsqlCommand("SELECT moroso_perdon FROM cat_clientes WHERE id=@c", cn, tx)
            cmd.Parameters.AddWithValue("@c", clienteId)
            Dim v As Object = cmd.ExecuteScalar()
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            Return Convert.ToDateTime(v).Date
        End Using
    End Function

    ''' <summary>
    ''' Cuanto nos debe YA vencido. Se respetan gracia y perdon.
    ''' </summary>
    Public Function Vencidos(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                              clienteId As Integer, gracia As Integer) As MorosidadResumenDTO
        ' With no forgiveness date, Date.MinValue makes the ">= @p" filter admit every due date.
        Dim perdonHasta As Date = Perdon(cn, tx, clienteId).GetValueOrDefault(Date.MinValue)
        Using cmd As New NpgsqlCommand(
            "SELECT COUNT(*), COALESCE(SUM(d.saldo),0), MIN(d.fecha_vencimiento) " &
            "  FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id " &
            " WHERE t.afecta_cxc_cxp = TRUE AND t.naturaleza = 'CARGO' AND d.cliente_id = @c AND d.estatus = 'ABIERTO' " &
            "   AND d.saldo > 0.005 AND d.fecha_vencimiento IS NOT NULL " &
            "   AND d.fecha_vencimiento::date + @g < CURRENT_DATE AND d.fecha_vencimiento::date >= @p", cn, tx)
            cmd.Parameters.AddWithValue("@c", clienteId)
            cmd.Parameters.AddWithValue("@g", gracia)
            cmd.Parameters.Add(New NpgsqlParameter("@p", NpgsqlDbType.Date) With {.Value = perdonHasta})
            Using rd = cmd.ExecuteReader()
                ' An aggregate without GROUP BY always returns one row. COUNT comes back as
                ' bigint, hence Convert. MIN is NULL when nothing is overdue.
                rd.Read()
                Dim r As New MorosidadResumenDTO() With {
                    .DocumentosVencidos = Convert.ToInt32(rd.GetValue(0)),
                    .MontoVencido = rd.GetDecimal(1)
                }
                r.VencioDesde = If(rd.IsDBNull(2), New Date?(), rd.GetDateTime(2).Date)
                Return r
            End Using
        End Using
    End Function

    Private Function TextoVencidos(r As MorosidadResumenDTO) As String
        ' The date uses the invariant culture, so the stored reason does not change with the
        ' machine's regional settings.
        Return CStr(r.DocumentosVencidos) & If(r.DocumentosVencidos = 1, " documento vencido", " documentos vencidos") &
               " por " & FormatoPos.Moneda(r.MontoVencido) &
               If(r.VencioDesde.HasValue,
                  " (el mas antiguo vencio el " & r.VencioDesde.Value.ToString(FormatoPos.FormatoFecha, CultureInfo.InvariantCulture) & ")", "")
    End Function

    ''' <summary>Bloquea al cliente como moroso (a nivel de grupo).</summary>
    Friend Function MarcarMoroso(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                  clienteId As Integer, motivo As String) As Boolean
        Using cmd As New NpgsqlCommand(
            "UPDATE cat_clientes SET bloquear_venta = TRUE, moroso_desde = CURRENT_TIMESTAMP, moroso_motivo = @m " &
            " WHERE id = @c AND bloquear_venta = FALSE", cn, tx)
            cmd.Parameters.AddWithValue("@c", clienteId)
            ' The reason is cut to 300 characters before it is stored.
            cmd.Parameters.AddWithValue("@m", If(motivo.Length > 300, motivo.Substring(0, 300), motivo))
            Return cmd.ExecuteNonQuery() = 1
        End Using
    End Function

    Public Sub BitacoraMoroso(clienteId As Integer, motivo As String)
        Bitacora.RegistrarBitacora("CLIENTE_MOROSO", "cat_clientes", clienteId, "Bloqueado por moroso: " & motivo)
    End Sub

    ''' <summary>
    ''' El gestor de pagos: al registrar cobros de un cliente ajeno al
    ''' grupo. Si alguno de los documentos pagados ya estaba vencido
    ''' (rebaso la gracia) o le sigue quedando algo vencido sin cubrir,
    ''' se le bloquea. Devuelve el motivo si lo bloqueo, o Nothing si no
    ''' aplica (automatico apagado, cliente de una empresa del grupo, o
    ''' nada vencido).
    ''' </summary>
    Friend Function AlCobrar(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer,
                              clienteId As Integer, aplicaciones As List(Of Tuple(Of Long, Decimal))) As String
        Dim cfg = ConfigSucursal(cn, tx, sucursalId)
        If Not cfg.Automatico Then Return Nothing

        ' Los propios (del grupo del cliente) no generan moroso.
        If EnlacesEmpresaPos.EsClienteDeEmpresaDelGrupo(cn, tx, clienteId) Then Return Nothing

        Dim perdonHasta As Date = Perdon(cn, tx, clienteId).GetValueOrDefault(Date.MinValue)

        ' This only checks the paid document's dates, not its status or balance. A document
        ' settled by this very payment still counts if it was past grace and not forgiven.
        Dim pagadosTarde As Integer = 0
        For Each ap As Tuple(Of Long, Decimal) In aplicaciones
            Using cmd As New NpgsqlCommand(
                "SELECT 1 FROM ven_documentos WHERE id=@d" &
                " AND fecha_vencimiento IS NOT NULL " &
                "   AND fecha_vencimiento::date + @g < CURRENT_DATE AND fecha_vencimiento::date >= @p", cn, tx)
                cmd.Parameters.AddWithValue("@d", ap.Item1)
                cmd.Parameters.AddWithValue("@g", cfg.GraciaDias)
                cmd.Parameters.Add(New NpgsqlParameter("@p", NpgsqlDbType.Date) With {.Value = perdonHasta})
                ' ExecuteScalar gives Nothing when no row matched, meaning that document was not
                ' late.
                If cmd.ExecuteScalar() IsNot Nothing Then pagadosTarde += 1
            End Using
        Next

        ' Se le bloquea si pago algun documento despues de su vencimiento
        ' (ya se le espero el tiempo de gracia) o si le sigue quedando
        ' algo vencido.
        Dim vence = Vencidos(cn, tx, clienteId, cfg.GraciaDias)
        ' Block only if a late payment happened or something overdue remains.
        If pagadosTarde = 0 AndAlso vence.DocumentosVencidos = 0 Then Return Nothing

        Dim motivo As String = ""
        If pagadosTarde > 0 Then
            motivo = "Pago " & CStr(pagadosTarde) & If(pagadosTarde = 1, " documento", " documentos") &
                     " despues de su vencimiento. "
        End If
        If vence.DocumentosVencidos > 0 Then
            motivo = motivo & "Le quedan " & TextoVencidos(vence) & "."
        End If
        motivo = motivo.Trim()
        ' Nothing is returned when the customer was already blocked, so the caller gets a reason
        ' only for a new block.
        Return If(MarcarMoroso(cn, tx, clienteId, motivo), motivo, Nothing)
    End Function

    ''' <summary>
    ''' Al "venir a comprar": se recalcula su morosidad. Si ya esta
    ''' bloqueado se devuelve su motivo tal cual. Devuelve el motivo si
    ''' queda bloqueado, o "" si no hay bloqueo.
    ''' </summary>
    Public Function AlVenirAComprar(clienteId As Integer, sucursalId As Integer) As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' Bloquea la fila del cliente mientras recalculamos.
                Dim bloqueado As Boolean = False, motivo As String = ""
                Dim existe As Boolean
                Using cmd As New NpgsqlCommand(
                    "SELECT bloquear_venta, COALESCE(moroso_motivo,'') FROM cat_clientes WHERE id=@c FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@c", clienteId)
                    Using rd = cmd.ExecuteReader()
                        existe = rd.Read()
                        If existe Then
                            bloqueado = rd.GetBoolean(0)
                            motivo = rd.GetString(1)
                        End If
                    End Using
                End Using
                ' Nothing was written, so leaving without Commit discards an empty transaction.
                If Not existe Then Return ""
                ' Ya bloqueado: no lo tocamos.
                If bloqueado Then Return motivo

                Dim cfg = ConfigSucursal(cn, tx, sucursalId)
                ' Group customers and branches with automatic blocking off are recalculated to
                ' nothing but still commit.
                If cfg.Automatico AndAlso Not EnlacesEmpresaPos.EsClienteDeEmpresaDelGrupo(cn, tx, clienteId) Then
                    Dim venc = Vencidos(cn, tx, clienteId, cfg.GraciaDias)
                    If venc.DocumentosVencidos > 0 Then
                        motivo = "Trae " & TextoVencidos(venc) & "."
                        bloqueado = MarcarMoroso(cn, tx, clienteId, motivo)
                    End If
                End If
                ' The log entry is written after commit and outside the transaction, and only when
                ' this call set the block.
                tx.Commit()
                If bloqueado Then BitacoraMoroso(clienteId, motivo)
                Return If(bloqueado, motivo, "")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Segunda red al confirmar la venta (la primera es al venir a
    ''' comprar): si el cliente trae documentos vencidos, aqui se le
    ''' frena a la hora de vender.
    ''' </summary>
    Friend Function MotivoAlVender(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                    sucursalId As Integer, clienteId As Integer) As String
        Dim cfg = ConfigSucursal(cn, tx, sucursalId)
        ' This only reads. It returns the text and never writes the block, so the caller decides
        ' what to do with it.
        If Not cfg.Automatico Then Return ""
        If EnlacesEmpresaPos.EsClienteDeEmpresaDelGrupo(cn, tx, clienteId) Then Return ""
        Dim venc = Vencidos(cn, tx, clienteId, cfg.GraciaDias)
        Return If(venc.DocumentosVencidos > 0, "El cliente trae " & TextoVencidos(venc) & ".", "")
    End Function

    ''' <summary>
    ''' Desbloqueo manual: lo libera y, en su ficha, le anota que ya no
    ''' cuenta lo vencido hasta HOY (perdon). De ese momento en
    ''' adelante su morosidad vuelve a contarse desde cero: solo lo que
    ''' venza despues cuenta — y si eso tambien rebasa la gracia, lo
    ''' dispara de nuevo el gestor de pagos. Requiere ficha.
    ''' </summary>
    Public Sub Reactivar(clienteId As Integer, usuarioId As Integer, ficha As String)
        Dim autorizoFicha As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Try
                    Dim bloqueado As Boolean
                    Using cmd As New NpgsqlCommand(
                        "SELECT bloquear_venta FROM cat_clientes WHERE id=@c FOR UPDATE", cn, tx)
                        cmd.Parameters.AddWithValue("@c", clienteId)
                        Dim st = cmd.ExecuteScalar()
                        If st Is Nothing Then Throw New InvalidOperationException("Cliente no encontrado.")
                        bloqueado = Convert.ToBoolean(st)
                    End Using
                    ' Rejecting an unblocked customer here comes before the authorization token is
                    ' used, so no token is spent on it.
                    If Not bloqueado Then Throw New InvalidOperationException("El cliente no esta bloqueado.")

                    ' The token is consumed with the same connection and transaction as the
                    ' release.
                    autorizoFicha = FichasAutorizacionPos.ConsumirOFallar(cn, tx, ficha, usuarioId,
                        "CLIENTE_REACTIVAR", "CLIENTE", clienteId.ToString(CultureInfo.InvariantCulture))

                    ' perdon = hoy: lo ya vencido deja de contar; solo
                    ' lo que venza de hoy en adelante lo vuelve a
                    ' alcanzar el gestor de pagos.
                    Using cmd As New NpgsqlCommand(
                        "UPDATE cat_clientes SET bloquear_venta = FALSE, moroso_desde = NULL, moroso_motivo = NULL," &
                        " moroso_perdon = CURRENT_DATE WHERE id = @c", cn, tx)
                        cmd.Parameters.AddWithValue("@c", clienteId)
                        cmd.ExecuteNonQuery()
                    End Using
                    tx.Commit()
                Catch
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using
        ' This is reached only after a successful commit, since any failure is rethrown above.
        Bitacora.RegistrarBitacora("CLIENTE_REACTIVADO", "cat_clientes", clienteId,
            "Reactivado (usuario " & CStr(usuarioId) & ", autorizo " & CStr(autorizoFicha) &
            "). Los vencimientos anteriores a hoy ya no cuentan.")
    End Sub

    Public Function MotivoDe(cn As NpgsqlConnection, tx As NpgsqlTransaction, clienteId As Integer) As String
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(moroso_motivo,'') FROM cat_clientes WHERE id=@c AND bloquear_venta = TRUE AND moroso_desde IS NOT NULL", cn, tx)
            cmd.Parameters.AddWithValue("@c", clienteId)
            Dim v As Object = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse IsDBNull(v), "", Convert.ToString(v))
        End Using
    End Function
End Module
