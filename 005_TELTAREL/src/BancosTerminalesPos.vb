''' <summary>
''' MOTOR DE BANCOS, TERMINALES PUNTO DE VENTA Y COMISIONES BANCARIAS.
''' Cuando el cliente paga con tarjeta, transferencia o cheque, el dinero no entra en efectivo: entra
''' por una terminal (o directo) a una cuenta de BANCO, y el banco cobra una comision por cada cobro:
'''
'''   Comision           = importe * porcentaje / 100 + cuota fija   (redondeada a 2 decimales)
'''   IVA de la comision = comision * tasa de IVA / 100
'''   Neto               = importe - comision - IVA de la comision
'''
'''   La tasa se toma, en este orden, de la terminal, de la cuenta (por forma de pago) o de la
'''   comision de la casa (ComisionPorcentajeDefault + IVA ComisionIvaTasaDefault).
'''
'''   Otros anclajes del sistema:
'''     - cat_terminales_bancarias: caja + forma de pago + cuenta destino (repositorio) + afiliacion.
'''     - En el cobro de Ventas el cajero ELIGE la terminal. La cuenta queda implicita en la
'''       terminal, y la terminal en el pago: se sabe que banco recibio cada peso y que comision
'''       le cobraron.
'''     - Si no hay terminal, el cobro cae en el banco por default de la sucursal.
'''     - Efectivo NO tiene terminal.
''' </summary>
Public Module BancosTerminalesPos

    ' Las comisiones son costo de la empresa y las determina el banco: por eso cambiarlas pide
    ' un permiso, y por eso se bitacora.
    Public Const PermisoEditarComisiones As String = "tesComisionesTerminalEditar"

    ''' <summary>
    ''' Only ReasignarCuentaDePago checks this permission, before it opens its transaction. Moving a
    ''' deposited payment between accounts needs it even when no commission changes.
    ''' </summary>
    Public Const PermisoReasignarCuenta As String = "tesReasignarCuentaPago"

    ''' <summary>
    ''' House percentage, the last step of the rate cascade in AplicarComision. The listing queries
    ''' also show it for uncaptured rows, and AprovisionarBancoDeSucursal seeds it into new
    ''' accounts. Example: 1000.00 * 2.99 / 100 = 29.90 before any fixed fee.
    ''' </summary>
    Public Const ComisionPorcentajeDefault As Decimal = 2.99D

    ''' <summary>
    ''' House VAT rate on the commission. It is used when no account row exists, when a terminal
    ''' override leaves its VAT empty, and in seeded rows. Example: a 29.90 commission carries 29.90
    ''' * 16 / 100 = 4.784, rounded to 4.78.
    ''' </summary>
    Public Const ComisionIvaTasaDefault As Decimal = 16D

    ''' <summary>
    ''' Un cajero no mueve una comision: la determina el contrato del banco. Exige el permiso
    ''' de edicion de comisiones.
    ''' </summary>
    Private Sub ExigirPermisoDeComisiones(cn As Npgsql.NpgsqlConnection, usuarioId As Integer)
        ' Runs on the caller's open connection. Callers invoke it before any write, so the
        ' InvalidOperationException it throws stops the save with nothing written.
        If Not Sesion.UsuarioTienePermiso(cn, usuarioId, PermisoEditarComisiones) Then
            Throw New InvalidOperationException(
                "No tienes permiso para cambiar comisiones de terminal. Las determina el banco " &
                "y solo el encargado del sistema las modifica.")
        End If
    End Sub

#Region "Bancos"

    ''' <summary>
    ''' Lists banks with a usage count. soloActivos defaults to True, so callers must pass False to
    ''' also see inactive banks.
    ''' </summary>
    Public Function ObtenerBancos(Optional soloActivos As Boolean = True) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The derived table counts payments per bank through ven_documentos_pagos.banco_id.
            ' The LEFT JOIN plus COALESCE keeps banks never used, with uso = 0, instead of
            ' dropping them.
            Dim sql = "SELECT b.id, b.clave_sat, b.nombre, b.razon_social, b.activo, " &
                      "COALESCE(u.n,0)::int AS uso " &
                      "FROM cat_bancos b " &
                      "LEFT JOIN (SELECT banco_id, COUNT(*) n FROM ven_documentos_pagos " &
                      "WHERE banco_id IS NOT NULL GROUP BY banco_id) u " &
                      "ON u.banco_id = b.id"
            ' The WHERE is appended after the joins and the ORDER BY after it, so this order of
            ' concatenation must be kept.
            If soloActivos Then sql &= " WHERE b.activo=true"
            sql &= " ORDER BY b.nombre"
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns the bank id: the given one when updating (id &gt; 0), or the newly generated one
    ''' when inserting (id 0 or negative).
    ''' </summary>
    Public Function GuardarBanco(id As Integer, claveSat As String, nombre As String,
                                 razonSocial As String, activo As Boolean) As Integer
        ' Validated before the connection opens, so a blank name never reaches the database.
        If String.IsNullOrWhiteSpace(nombre) Then Throw New ArgumentException("El nombre del banco es obligatorio.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If id > 0 Then
                Using cmd As New Npgsql.NpgsqlCommand(
                    "UPDATE cat_bancos SET clave_sat=@c::citext, nombre=@n, razon_social=@r, activo=@a WHERE id=@id", cn)
                    ' A blank SAT key and a blank legal name are stored as NULL rather than empty
                    ' text, and non-blank values are trimmed. CObj gives both branches of If the
                    ' Object type.
                    cmd.Parameters.AddWithValue("@c", If(String.IsNullOrWhiteSpace(claveSat), DBNull.Value, CObj(claveSat.Trim())))
                    cmd.Parameters.AddWithValue("@n", nombre.Trim())
                    cmd.Parameters.AddWithValue("@r", If(String.IsNullOrWhiteSpace(razonSocial), DBNull.Value, CObj(razonSocial.Trim())))
                    cmd.Parameters.AddWithValue("@a", activo)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                ' Returns early, so the INSERT below runs only for id <= 0.
                Return id
            End If
            Using cmd As New Npgsql.NpgsqlCommand(
                "INSERT INTO cat_bancos (clave_sat, nombre, razon_social, activo) " &
                "VALUES (@c, @n, @r, @a)", cn)
                cmd.Parameters.AddWithValue("@c", If(String.IsNullOrWhiteSpace(claveSat), DBNull.Value, CObj(claveSat.Trim())))
                cmd.Parameters.AddWithValue("@n", nombre.Trim())
                cmd.Parameters.AddWithValue("@r", If(String.IsNullOrWhiteSpace(razonSocial), DBNull.Value, CObj(razonSocial.Trim())))
                cmd.Parameters.AddWithValue("@a", activo)
                cmd.ExecuteNonQuery()
                ' The new id is read back through CompatibilidadPg.LastInsertedId on the same
                ' command, right after the insert.
                Return Convert.ToInt32(CompatibilidadPg.LastInsertedId(cmd))
            End Using
        End Using
    End Function

#End Region

#Region "Comisiones por cuenta (los cambios los hace quien manda)"

    ''' <summary>
    ''' Returns one row per active payment form that causes a terminal commission, whether or not
    ''' the account has its own rate. Missing rates are filled with the house values and marked
    ''' capturada = 'no', so the screen shows what the cascade would apply.
    ''' </summary>
    Public Function ObtenerComisionesDeCuenta(repositorioId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New Npgsql.NpgsqlDataAdapter(
                "SELECT fp.id forma_pago_id, fp.nombre forma_pago,
       COALESCE(c.comision_porcentaje, @pct) comision_porcentaje,
       COALESCE(c.comision_fija, 0) comision_fija,
       COALESCE(c.comision_iva_tasa, @iva) comision_iva_tasa,
       CASE WHEN c.id IS NULL THEN 'no' ELSE 'si' END capturada
FROM cat_formas_pago fp
LEFT JOIN tes_repositorio_comisiones c ON c.forma_pago_id = fp.id AND c.repositorio_id = @rep
WHERE fp.causa_comision_terminal = true AND fp.activo = true
ORDER BY fp.nombre", cn)
                ' @pct and @iva feed the COALESCE defaults. A missing fixed fee shows as 0.
                da.SelectCommand.Parameters.AddWithValue("@rep", repositorioId)
                da.SelectCommand.Parameters.AddWithValue("@pct", ComisionPorcentajeDefault)
                da.SelectCommand.Parameters.AddWithValue("@iva", ComisionIvaTasaDefault)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Upserts the account's rate for one payment form and logs old and new values. Allowed ranges:
    ''' percentage and VAT rate 0..100 inclusive, fixed fee &gt;= 0. Any violation throws
    ''' ArgumentException before a connection is opened.
    ''' </summary>
    Public Sub GuardarComisionDeCuenta(repositorioId As Integer, formaPagoId As Integer,
                                       porcentaje As Decimal, fija As Decimal,
                                       ivaTasa As Decimal, usuarioId As Integer)
        If porcentaje < 0 OrElse porcentaje > 100 Then
            Throw New ArgumentException("El porcentaje de comision debe estar entre 0 y 100.")
        End If
        If fija < 0 Then Throw New ArgumentException("La cuota fija no puede ser negativa.")
        If ivaTasa < 0 OrElse ivaTasa > 100 Then
            Throw New ArgumentException("La tasa de IVA de la comision debe estar entre 0 y 100.")
        End If

        ' Stays as this placeholder when the account had no row for the payment form, so a first
        ' capture is logged as "(no capturada) -> ...".
        Dim antes As String = "(no capturada)"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Checked first on this connection, so a user without the permission neither reads the
            ' old value nor writes.
            ExigirPermisoDeComisiones(cn, usuarioId)

            ' Reads the previous three values already joined into one string, used only as the
            ' "before" part of the log text.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT CONCAT(comision_porcentaje,'% + ',comision_fija,' fija, IVA ',comision_iva_tasa,'%') " &
                "FROM tes_repositorio_comisiones WHERE repositorio_id=@rep AND forma_pago_id=@fp", cn)
                cmd.Parameters.AddWithValue("@rep", repositorioId)
                cmd.Parameters.AddWithValue("@fp", formaPagoId)
                Dim v = cmd.ExecuteScalar()
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then antes = v.ToString()
            End Using

            ' ON CONFLICT on (repositorio_id, forma_pago_id) makes a second save for the same pair
            ' overwrite the three rate columns instead of adding a row. PostgreSQL needs a unique
            ' constraint on that pair for this clause.
            Using cmd As New Npgsql.NpgsqlCommand(
                "INSERT INTO tes_repositorio_comisiones (repositorio_id, forma_pago_id, comision_porcentaje, comision_fija, comision_iva_tasa)
VALUES (@rep,@fp,@pct,@fija,@iva)
ON CONFLICT (repositorio_id,forma_pago_id) DO UPDATE SET comision_porcentaje=EXCLUDED.comision_porcentaje, comision_fija=EXCLUDED.comision_fija, comision_iva_tasa=EXCLUDED.comision_iva_tasa", cn)
                cmd.Parameters.AddWithValue("@rep", repositorioId)
                cmd.Parameters.AddWithValue("@fp", formaPagoId)
                cmd.Parameters.AddWithValue("@pct", porcentaje)
                cmd.Parameters.AddWithValue("@fija", fija)
                cmd.Parameters.AddWithValue("@iva", ivaTasa)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Logged after the connection closes. The new values are formatted N4 and N2, so a
        ' percentage of 3.5 appears as 3.5000.
        Bitacora.RegistrarBitacora("GUARDAR_COMISION_CUENTA", "tes_repositorio_comisiones", repositorioId,
                                   "Forma " & formaPagoId & ": " & antes & " -> " & porcentaje.ToString("N4") & "% + " & fija.ToString("N2") & " fija, IVA " & ivaTasa.ToString("N2") & "%")
    End Sub

    ''' <summary>Para que las pantallas muestren o no los botones de editar comisiones.</summary>
    Public Function PuedeEditarComisiones(usuarioId As Integer) As Boolean
        ' Opens its own connection only to ask for the permission and enforces nothing. The real
        ' gate is ExigirPermisoDeComisiones at save time.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return Sesion.UsuarioTienePermiso(cn, usuarioId, PermisoEditarComisiones)
        End Using
    End Function

#End Region

#Region "Terminales (banco + forma de pago + caja)"

    ''' <summary>
    ''' Lists every terminal of a caja, active or not, with the commission values each would
    ''' actually apply.
    ''' </summary>
    Public Function ObtenerTerminalesDeCaja(cajaId As Integer) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Here the catch-all terminals are listed first, the reverse of the order used when
            ' resolving a payment. The effective values shown follow AplicarComision: a terminal
            ' with its own percentage uses its own fixed fee and VAT rate (0 and the house VAT when
            ' empty); otherwise the account's rate applies, then the house default.
            Using da As New Npgsql.NpgsqlDataAdapter(
                "SELECT t.id, t.forma_pago_id, COALESCE(fp.nombre,'(todas las formas)') forma_pago,
       t.repositorio_id, r.nombre repositorio, COALESCE(b.nombre,'') banco, COALESCE(t.afiliacion,'') afiliacion,
       COALESCE(t.comision_porcentaje, COALESCE(c.comision_porcentaje, @pct)) comision_efectiva,
       CASE WHEN t.comision_porcentaje IS NULL THEN 'de la cuenta' ELSE 'propia de la terminal' END origen_comision,
       CASE WHEN t.comision_porcentaje IS NOT NULL THEN COALESCE(t.comision_fija, 0) ELSE COALESCE(c.comision_fija, 0) END comision_fija,
       CASE WHEN t.comision_porcentaje IS NOT NULL THEN COALESCE(t.comision_iva_tasa, @iva) ELSE COALESCE(c.comision_iva_tasa, @iva) END comision_iva_tasa,
       COALESCE(t.proveedor,'MANUAL') proveedor, COALESCE(t.serial_pos,'') serial_pos,
       t.es_default, t.activo
FROM cat_terminales_bancarias t
INNER JOIN tes_repositorios_financieros r ON r.id = t.repositorio_id
LEFT JOIN cat_bancos b ON b.id = r.banco_id
LEFT JOIN cat_formas_pago fp ON fp.id = t.forma_pago_id
LEFT JOIN tes_repositorio_comisiones c ON c.repositorio_id = t.repositorio_id AND c.forma_pago_id = t.forma_pago_id
WHERE t.caja_id=@caja ORDER BY t.forma_pago_id IS NULL DESC, fp.nombre, t.es_default DESC, t.id", cn)
                ' @pct and @iva are the house defaults fed to the COALESCEs. A terminal without an
                ' override, on an account without a rate row, shows 2.99 and 16.
                da.SelectCommand.Parameters.AddWithValue("@caja", cajaId)
                da.SelectCommand.Parameters.AddWithValue("@pct", ComisionPorcentajeDefault)
                da.SelectCommand.Parameters.AddWithValue("@iva", ComisionIvaTasaDefault)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function


    ''' <summary>
    ''' Builds the terminal choices shown to the cashier for one payment form. A null caja returns
    ''' an empty list without touching the database; resolution then ends at the sucursal's bank.
    ''' </summary>
    Public Function ObtenerOpcionesDeCobro(cajaId As Integer?, formaPagoId As Integer) As List(Of TerminalOpcionCobroDTO)
        Dim lista As New List(Of TerminalOpcionCobroDTO)
        If Not cajaId.HasValue Then Return lista

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only active terminals on active accounts qualify: those tied to this payment form
            ' and catch-all ones (forma_pago_id NULL). The order matches the LIMIT 1 query in
            ' ResolverDestino: form-specific before catch-all, then default first, then lowest id.
            ' So the first option is the terminal picked when the cashier chooses none.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT t.id, COALESCE(b.nombre,''), r.nombre, COALESCE(t.afiliacion,''), t.es_default
FROM cat_terminales_bancarias t
INNER JOIN tes_repositorios_financieros r ON r.id = t.repositorio_id AND r.activo = true
LEFT JOIN cat_bancos b ON b.id = r.banco_id
WHERE t.caja_id = @caja AND t.activo = true AND (t.forma_pago_id = @fp OR t.forma_pago_id IS NULL)
ORDER BY t.forma_pago_id IS NULL, t.es_default DESC, t.id", cn)
                cmd.Parameters.AddWithValue("@caja", cajaId.Value)
                cmd.Parameters.AddWithValue("@fp", formaPagoId)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        Dim banco As String = dr.GetString(1)
                        Dim nombreCuenta As String = dr.GetString(2)
                        Dim afil As String = dr.GetString(3)

                        ' The label prefers the bank name and falls back to the account name when
                        ' the account has no bank. The affiliation is appended when present,
                        ' giving "<bank>  ·  afil. <affiliation>".
                        Dim etiqueta As String = If(String.IsNullOrWhiteSpace(banco), nombreCuenta, banco)
                        If Not String.IsNullOrWhiteSpace(afil) Then etiqueta &= "  ·  afil. " & afil

                        lista.Add(New TerminalOpcionCobroDTO With {
                            .Id = dr.GetInt32(0),
                            .Etiqueta = etiqueta,
                            .EsDefault = dr.GetBoolean(4)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Public counterpart of ComisionCambia with its own connection, so a screen can learn before
    ''' saving whether the commission permission will be demanded. For id &lt;= 0, supplying any
    ''' value counts as a change. A missing row also counts as a change.
    ''' </summary>
    Public Function CambiaLaComision(id As Integer, porcentaje As Decimal?, fija As Decimal?, ivaTasa As Decimal?) As Boolean
        If id <= 0 Then Return porcentaje.HasValue OrElse fija.HasValue OrElse ivaTasa.HasValue
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT comision_porcentaje, comision_fija, comision_iva_tasa FROM cat_terminales_bancarias WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using dr = cmd.ExecuteReader
                    If Not dr.Read Then Return True
                    ' A NULL column equals only an absent value. Otherwise both must be present
                    ' and numerically equal, so 3.0 and 3.00 match.
                    Dim igual = Function(col As Integer, v As Decimal?) If(dr.IsDBNull(col), Not v.HasValue,
                                    v.HasValue AndAlso dr.GetDecimal(col) = v.Value)
                    Return Not igual(0, porcentaje) OrElse Not igual(1, fija) OrElse Not igual(2, ivaTasa)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Creates or updates a terminal and returns its id. Steps run in a fixed order: range checks,
    ''' destination-account check, commission permission (only if the commission changes),
    ''' caja-company check, write, default fix-up, log. Every check throws before anything is
    ''' written.
    ''' </summary>
    Public Function GuardarTerminal(id As Integer, cajaId As Integer, formaPagoId As Integer?,
                                    repositorioId As Integer, afiliacion As String,
                                    comisionPorcentaje As Decimal?, comisionFija As Decimal?,
                                    comisionIvaTasa As Decimal?, activo As Boolean,
                                    usuarioId As Integer,
                                    Optional esDefault As Boolean = False) As Integer
        ' Each commission value is optional, and NULL means the terminal inherits from the
        ' account. Only supplied values are range-checked.
        If comisionPorcentaje.HasValue AndAlso (comisionPorcentaje.Value < 0 OrElse comisionPorcentaje.Value > 100) Then
            Throw New ArgumentException("La comision por porcentaje debe estar entre 0 y 100.")
        End If
        If comisionFija.HasValue AndAlso comisionFija.Value < 0 Then
            Throw New ArgumentException("La comision fija no puede ser negativa.")
        End If
        If comisionIvaTasa.HasValue AndAlso (comisionIvaTasa.Value < 0 OrElse comisionIvaTasa.Value > 100) Then
            Throw New ArgumentException("La tasa de IVA de la comision debe estar entre 0 y 100.")
        End If

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            Dim tipoCta As String = Nothing
            Dim empresaCta As Integer = 0
            ' The account must exist and be active. Its type and company are kept for the two
            ' checks that follow.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT tipo, empresa_id FROM tes_repositorios_financieros WHERE id=@id AND activo=true", cn)
                cmd.Parameters.AddWithValue("@id", repositorioId)
                ' No row means a missing or inactive account, and both raise the same error.
                Using dr = cmd.ExecuteReader
                    If Not dr.Read Then Throw New InvalidOperationException("La cuenta destino no existe o esta inactiva.")
                    tipoCta = dr.GetString(0)
                    empresaCta = dr.GetInt32(1)
                End Using
            End Using
            If tipoCta <> "BANCO" Then
                Throw New InvalidOperationException(
                    "La terminal tiene que depositar en una cuenta de BANCO, no en la caja de efectivo: " &
                    "el corte del cajero cuenta billetes y quedaria descuadrado.")
            End If

            ' The permission is demanded only when the three commission values differ from what is
            ' stored. An edit of affiliation, account, default or active flag therefore passes
            ' without it. For a new terminal (id 0), supplying any commission value counts as a
            ' change.
            If ComisionCambia(cn, id, comisionPorcentaje, comisionFija, comisionIvaTasa) Then
                ExigirPermisoDeComisiones(cn, usuarioId)
            End If

            ' The caja's company is reached through its sucursal and must equal the account's
            ' company read above.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT s.empresa_id, c.descripcion FROM cat_cajas c INNER JOIN sis_sucursales s ON s.id = c.sucursal_id WHERE c.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cajaId)
                Using dr = cmd.ExecuteReader
                    If Not dr.Read Then Throw New InvalidOperationException("La caja no existe.")
                    ' The caja's description goes into the message so the user sees which caja
                    ' clashed.
                    If dr.GetInt32(0) <> empresaCta Then
                        Throw New InvalidOperationException(
                            "La caja '" & dr.GetString(1) & "' y la cuenta destino son de empresas distintas. El cobro terminaria " &
                            "en los estados financieros de la otra empresa.")
                    End If
                End Using
            End Using

            ' id > 0 updates in place; otherwise control falls to the insert below.
            If id > 0 Then
                Using cmd As New Npgsql.NpgsqlCommand(
                    "UPDATE cat_terminales_bancarias SET forma_pago_id=@fp, repositorio_id=@rep, afiliacion=@af, " &
                    "comision_porcentaje=@cp, comision_fija=@cf, comision_iva_tasa=@ci, activo=@a, es_default=@def WHERE id=@id", cn)
                    AgregarParametrosTerminal(cmd, formaPagoId, repositorioId, afiliacion,
                                              comisionPorcentaje, comisionFija, comisionIvaTasa, activo, esDefault)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                ' Runs after the write, so the default fix-up queries see the row as just saved.
                AsegurarUnaSolaDefault(cn, cajaId, formaPagoId, id, esDefault)
                ' The log records only the percentage; NULL reads as inherited from the account.
                Bitacora.RegistrarBitacora("GUARDAR_TERMINAL_BANCARIA", "cat_terminales_bancarias", id,
                                           "Caja " & cajaId & " comision " & DescribirComision(comisionPorcentaje))
                Return id
            End If

            Using cmd As New Npgsql.NpgsqlCommand(
                "INSERT INTO cat_terminales_bancarias (caja_id, forma_pago_id, repositorio_id, afiliacion, " &
                "comision_porcentaje, comision_fija, comision_iva_tasa, activo, es_default) " &
                "VALUES (@caja, @fp, @rep, @af, @cp, @cf, @ci, @a, @def)", cn)
                ' @caja is added here because AgregarParametrosTerminal covers every other column,
                ' and the UPDATE never changes the caja.
                cmd.Parameters.AddWithValue("@caja", cajaId)
                AgregarParametrosTerminal(cmd, formaPagoId, repositorioId, afiliacion,
                                          comisionPorcentaje, comisionFija, comisionIvaTasa, activo, esDefault)
                cmd.ExecuteNonQuery()
                ' The generated id is needed for the default fix-up and the log before being
                ' returned.
                Dim nid = Convert.ToInt32(CompatibilidadPg.LastInsertedId(cmd))
                AsegurarUnaSolaDefault(cn, cajaId, formaPagoId, nid, esDefault)
                Bitacora.RegistrarBitacora("GUARDAR_TERMINAL_BANCARIA", "cat_terminales_bancarias", nid,
                                           "Caja " & cajaId & " comision " & DescribirComision(comisionPorcentaje))
                Return nid
            End Using
        End Using
    End Function

    ''' <summary>
    ''' No debe haber dos terminales default para la misma forma de pago en la misma caja.
    ''' Si no queda ninguna default activa para esa forma de pago, esta terminal se vuelve la default.
    ''' </summary>
    Private Sub AsegurarUnaSolaDefault(cn As Npgsql.NpgsqlConnection, cajaId As Integer,
                                       formaPagoId As Integer?, terminalId As Integer, esDefault As Boolean)
        ' A NULL payment form means a catch-all terminal. IS NOT DISTINCT FROM treats NULL as
        ' equal to NULL, so a caja's catch-all terminals form their own group for the default
        ' rule.
        Dim fpVal As Object = If(formaPagoId.HasValue, CObj(formaPagoId.Value), DBNull.Value)
        ' When this terminal is marked default, every other default in the same caja and group is
        ' cleared first.
        If esDefault Then
            Using cmd As New Npgsql.NpgsqlCommand(
                "UPDATE cat_terminales_bancarias SET es_default=false WHERE caja_id=@caja AND id<>@id " &
                "AND forma_pago_id IS NOT DISTINCT FROM @fp AND es_default", cn)
                cmd.Parameters.AddWithValue("@caja", cajaId)
                cmd.Parameters.AddWithValue("@id", terminalId)
                cmd.Parameters.AddWithValue("@fp", fpVal)
                cmd.ExecuteNonQuery()
            End Using
        End If
        ' This terminal then becomes default if it is active and no active default remains in its
        ' group. So the first active terminal of a group becomes default even when saved with
        ' esDefault False. The sole default saved with False gets its flag back. The NOT EXISTS
        ' also sees this row, so an already-default terminal stays as it is.
        Using cmd As New Npgsql.NpgsqlCommand(
            "UPDATE cat_terminales_bancarias SET es_default=true WHERE id=@id AND activo
  AND NOT EXISTS (SELECT 1 FROM cat_terminales_bancarias o WHERE o.caja_id=@caja AND o.forma_pago_id IS NOT DISTINCT FROM @fp AND o.activo AND o.es_default)", cn)
            cmd.Parameters.AddWithValue("@caja", cajaId)
            cmd.Parameters.AddWithValue("@id", terminalId)
            cmd.Parameters.AddWithValue("@fp", fpVal)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Log text for a terminal's percentage. NULL reads as inherited; 2.5 prints with four decimals
    ''' under N4, as 2.5000%.
    ''' </summary>
    Private Function DescribirComision(porcentaje As Decimal?) As String
        If Not porcentaje.HasValue Then Return "heredada de la cuenta"
        Return porcentaje.Value.ToString("N4") & "%"
    End Function

    ''' <summary>
    ''' Decides whether GuardarTerminal must demand the commission permission. For a new terminal
    ''' (id 0) or a missing row, it is a change when any of the three values is supplied. For an
    ''' existing row, it is a change when any column differs by IgualOpcional.
    ''' </summary>
    Private Function ComisionCambia(cn As Npgsql.NpgsqlConnection, terminalId As Integer,
                                    porcentaje As Decimal?, fija As Decimal?, ivaTasa As Decimal?) As Boolean
        If terminalId = 0 Then Return porcentaje.HasValue OrElse fija.HasValue OrElse ivaTasa.HasValue
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT comision_porcentaje, comision_fija, comision_iva_tasa FROM cat_terminales_bancarias WHERE id=@id", cn)
            cmd.Parameters.AddWithValue("@id", terminalId)
            Using dr = cmd.ExecuteReader
                If Not dr.Read Then Return porcentaje.HasValue OrElse fija.HasValue OrElse ivaTasa.HasValue
                Return Not IgualOpcional(dr, 0, porcentaje) OrElse
                       Not IgualOpcional(dr, 1, fija) OrElse
                       Not IgualOpcional(dr, 2, ivaTasa)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A NULL column matches only an absent value; present values compare numerically.
    ''' </summary>
    Private Function IgualOpcional(dr As Npgsql.NpgsqlDataReader, indice As Integer, valor As Decimal?) As Boolean
        If dr.IsDBNull(indice) Then Return Not valor.HasValue
        Return valor.HasValue AndAlso dr.GetDecimal(indice) = valor.Value
    End Function

    Private Sub AgregarParametrosTerminal(cmd As Npgsql.NpgsqlCommand, formaPagoId As Integer?,
                                          repositorioId As Integer, afiliacion As String,
                                          comisionPorcentaje As Decimal?, comisionFija As Decimal?,
                                          comisionIvaTasa As Decimal?, activo As Boolean, esDefault As Boolean)
        cmd.Parameters.AddWithValue("@def", esDefault)
        cmd.Parameters.AddWithValue("@fp", If(formaPagoId.HasValue, CObj(formaPagoId.Value), DBNull.Value))
        cmd.Parameters.AddWithValue("@rep", repositorioId)
        cmd.Parameters.AddWithValue("@af", If(String.IsNullOrWhiteSpace(afiliacion), DBNull.Value, CObj(afiliacion.Trim())))
        cmd.Parameters.AddWithValue("@cp", If(comisionPorcentaje.HasValue, CObj(comisionPorcentaje.Value), DBNull.Value))
        cmd.Parameters.AddWithValue("@cf", If(comisionFija.HasValue, CObj(comisionFija.Value), DBNull.Value))
        cmd.Parameters.AddWithValue("@ci", If(comisionIvaTasa.HasValue, CObj(comisionIvaTasa.Value), DBNull.Value))
        cmd.Parameters.AddWithValue("@a", activo)
    End Sub

    ''' <summary>
    ''' Deletes the row by id, with no permission check here. The log entry carries no detail text.
    ''' </summary>
    Public Sub EliminarTerminal(id As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand("DELETE FROM cat_terminales_bancarias WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("ELIMINAR_TERMINAL_BANCARIA", "cat_terminales_bancarias", id, "")
    End Sub

#End Region

#Region "RESOLUCION DE DESTINO (terminal -> banco -> sucursal, y banco proprio para el efectivo)"

    ''' <summary>
    ''' Entry point at collection time. It first finds where the money goes, then fills in the
    ''' commission for that destination. The order matters because AplicarComision reads the
    ''' TerminalId and RepositorioId set by ResolverDestino. Everything runs inside the caller's
    ''' transaction.
    ''' </summary>
    Public Function ResolverTerminal(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                     cajaId As Integer?, formaPagoId As Integer, sucursalId As Integer,
                                     Optional terminalElegidaId As Integer? = Nothing) As TerminalResueltaDTO
        Dim resuelta As TerminalResueltaDTO =
            ResolverDestino(cn, tx, cajaId, formaPagoId, sucursalId, terminalElegidaId)
        AplicarComision(cn, tx, resuelta, formaPagoId)
        Return resuelta
    End Function

    ''' <summary>
    ''' Fills resoluta with the rate cascade: terminal override, then the account's rate for this
    ''' payment form, then the house default. OrigenComision records which step won. When the form
    ''' causes no commission nothing else is set, and CalcularComision returns zeros.
    ''' </summary>
    Private Sub AplicarComision(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                resuelta As TerminalResueltaDTO, formaPagoId As Integer)
        If Not resuelta.CausaComision Then
            resuelta.OrigenComision = "la forma de pago no causa comision"
            Return
        End If
        If resuelta.TerminalId.HasValue Then
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT comision_porcentaje, comision_fija, comision_iva_tasa FROM cat_terminales_bancarias WHERE id=@id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@id", resuelta.TerminalId.Value)
                Using dr = cmd.ExecuteReader
                    ' A terminal counts as an override only when its percentage is non-NULL. An
                    ' empty fixed fee then becomes 0 and an empty VAT rate becomes the house 16,
                    ' without consulting the account. A terminal with only a fixed fee set falls
                    ' through to the account.
                    If dr.Read AndAlso Not dr.IsDBNull(0) Then
                        resuelta.ComisionPorcentaje = dr.GetDecimal(0)
                        resuelta.ComisionFija = If(dr.IsDBNull(1), 0D, dr.GetDecimal(1))
                        resuelta.ComisionIvaTasa = If(dr.IsDBNull(2), ComisionIvaTasaDefault, dr.GetDecimal(2))
                        resuelta.OrigenComision = "override de la terminal"
                        Return
                    End If
                End Using
            End Using
        End If

        ' The account rate is read for this payment form only, and the three columns are read
        ' without NULL checks.
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT comision_porcentaje, comision_fija, comision_iva_tasa FROM tes_repositorio_comisiones WHERE repositorio_id=@rep AND forma_pago_id=@fp", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@rep", resuelta.RepositorioId)
            cmd.Parameters.AddWithValue("@fp", formaPagoId)
            Using dr = cmd.ExecuteReader
                If dr.Read Then
                    resuelta.ComisionPorcentaje = dr.GetDecimal(0)
                    resuelta.ComisionFija = dr.GetDecimal(1)
                    resuelta.ComisionIvaTasa = dr.GetDecimal(2)
                    resuelta.OrigenComision = "tasa de la cuenta " & resuelta.RepositorioNombre
                    Return
                End If
            End Using
        End Using

        ' House fallback: 2.99% + 0 fixed + 16% VAT. For 500.00 that gives a 14.95 commission and
        ' 2.39 VAT (14.95 * 0.16 = 2.392).
        resuelta.ComisionPorcentaje = ComisionPorcentajeDefault
        resuelta.ComisionFija = 0
        resuelta.ComisionIvaTasa = ComisionIvaTasaDefault
        resuelta.OrigenComision = "comision de la casa (" & ComisionPorcentajeDefault.ToString("N2") & "%), la cuenta no tenia tasa capturada"
    End Sub

    ''' <summary>
    ''' Resolves the destination in four steps and returns at the first that succeeds: the terminal
    ''' the cashier chose, the caja's best terminal for the form, the sucursal's linked bank
    ''' account, or a bank account found or created for the sucursal. Throws if all four fail.
    ''' </summary>
    Private Function ResolverDestino(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                     cajaId As Integer?, formaPagoId As Integer, sucursalId As Integer,
                                     Optional terminalElegidaId As Integer? = Nothing) As TerminalResueltaDTO
        Dim causa As Boolean = False
        ' The form's flag is read once and copied into whichever result is returned. An unknown
        ' form gives False; Convert.ToInt32 maps a boolean True to 1.
        Using cmd As New Npgsql.NpgsqlCommand("SELECT causa_comision_terminal FROM cat_formas_pago WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", formaPagoId)
            Dim c = cmd.ExecuteScalar()
            causa = c IsNot Nothing AndAlso Not IsDBNull(c) AndAlso
                    Convert.ToInt32(c) = 1
        End Using

        ' A chosen terminal is binding. If it is gone, inactive, on an inactive account or from
        ' another caja, the collection fails instead of falling back to another account. With no
        ' caja, the caja match is skipped.
        If terminalElegidaId.HasValue Then
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT t.id, t.repositorio_id, r.nombre, COALESCE(b.nombre,''), COALESCE(t.afiliacion,''), t.caja_id
FROM cat_terminales_bancarias t
INNER JOIN tes_repositorios_financieros r ON r.id = t.repositorio_id AND r.activo = true
LEFT JOIN cat_bancos b ON b.id = r.banco_id
WHERE t.id = @ter AND t.activo = true", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@ter", terminalElegidaId.Value)
                Using dr = cmd.ExecuteReader
                    If Not dr.Read Then
                        Throw New InvalidOperationException(
                            "La terminal con la que se cobro ya no existe o quedo inactiva, y el cobro no puede caer " &
                            "en otra cuenta por su cuenta. Vuelve a elegir la terminal.")
                    End If
                    If cajaId.HasValue AndAlso dr.GetInt32(5) <> cajaId.Value Then
                        Throw New InvalidOperationException(
                            "La terminal con la que se cobro no pertenece a esta caja. Vuelve a elegir la " &
                            "terminal en la pantalla de pago.")
                    End If
                    ' TerminalId is set, so AplicarComision can try this terminal's own rate
                    ' before the account's.
                    Return New TerminalResueltaDTO With {
                        .TerminalId = dr.GetInt32(0),
                        .RepositorioId = dr.GetInt32(1),
                        .RepositorioNombre = dr.GetString(2),
                        .BancoNombre = dr.GetString(3),
                        .Afiliacion = dr.GetString(4),
                        .CausaComision = causa,
                        .Origen = "terminal elegida por el cajero al cobrar"}
                End Using
            End Using
        End If

        ' With no chosen terminal, picks one terminal of the caja in the same order as
        ' ObtenerOpcionesDeCobro: one for this form beats a catch-all, then default, then lowest
        ' id.
        If cajaId.HasValue Then
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT t.id, t.repositorio_id, r.nombre, COALESCE(b.nombre,''), COALESCE(t.afiliacion,''), t.forma_pago_id
FROM cat_terminales_bancarias t
INNER JOIN tes_repositorios_financieros r ON r.id = t.repositorio_id AND r.activo = true
LEFT JOIN cat_bancos b ON b.id = r.banco_id
WHERE t.caja_id = @caja AND t.activo = true AND (t.forma_pago_id = @fp OR t.forma_pago_id IS NULL)
ORDER BY t.forma_pago_id IS NULL, t.es_default DESC, t.id LIMIT 1", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@caja", cajaId.Value)
                cmd.Parameters.AddWithValue("@fp", formaPagoId)
                Using dr = cmd.ExecuteReader
                    If dr.Read Then
                        ' Origen tells whether the picked terminal was specific to the form or a
                        ' catch-all, using its forma_pago_id.
                        Return New TerminalResueltaDTO With {
                            .TerminalId = dr.GetInt32(0),
                            .RepositorioId = dr.GetInt32(1),
                            .RepositorioNombre = dr.GetString(2),
                            .BancoNombre = dr.GetString(3),
                            .Afiliacion = dr.GetString(4),
                            .CausaComision = causa,
                            .Origen = If(dr.IsDBNull(5), "terminal de la caja (todas las formas)",
                                                         "terminal de la caja para esta forma de pago")}
                    End If
                End Using
            End Using
        End If

        ' Reached with no caja or no usable terminal. Uses the sucursal's linked bank account when
        ' it is active. TerminalId stays Nothing, so AplicarComision skips the override step.
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT r.id, r.nombre, COALESCE(b.nombre,'') FROM sis_sucursales s
INNER JOIN tes_repositorios_financieros r ON r.id = s.repositorio_banco_id AND r.activo = true
LEFT JOIN cat_bancos b ON b.id = r.banco_id
WHERE s.id = @s", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Using dr = cmd.ExecuteReader
                If dr.Read Then
                    Return New TerminalResueltaDTO With {
                        .TerminalId = Nothing,
                        .RepositorioId = dr.GetInt32(0),
                        .RepositorioNombre = dr.GetString(1),
                        .BancoNombre = dr.GetString(2),
                        .Afiliacion = "",
                        .CausaComision = causa,
                        .Origen = "banco por default de la sucursal"}
                End If
            End Using
        End Using

        ' Last resort: find or create a bank account for the sucursal. Nothing means that step did
        ' not complete.
        Dim nuevaId As Integer? = AprovisionarBancoDeSucursal(cn, tx, sucursalId)
        If nuevaId.HasValue Then
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT r.nombre, COALESCE(b.nombre,'') FROM tes_repositorios_financieros r " &
                "LEFT JOIN cat_bancos b ON b.id=r.banco_id WHERE r.id=@id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@id", nuevaId.Value)
                Using dr = cmd.ExecuteReader
                    ' Reads the name of the account just found or created, inside the same
                    ' transaction, so a row inserted moments ago is visible.
                    dr.Read()
                    Return New TerminalResueltaDTO With {
                        .TerminalId = Nothing,
                        .RepositorioId = nuevaId.Value,
                        .RepositorioNombre = dr.GetString(0),
                        .BancoNombre = dr.GetString(1),
                        .Afiliacion = "",
                        .CausaComision = causa,
                        .Origen = "cuenta creada al momento porque la sucursal no tenia banco"}
                End Using
            End Using
        End If

        ' Reached when the sucursal has no active linked account and provisioning returned
        ' Nothing.
        Throw New InvalidOperationException(
            "No se pudo resolver una cuenta de banco para este cobro y no se pudo crear una. " &
            "Revisa Tesoreria -> Repositorios financieros.")
    End Function

    ''' <summary>
    ''' Finds or creates an active bank account for a sucursal. It links that account as the
    ''' sucursal's default when none is linked, and seeds house commission rows for it. The block
    ''' runs through CompatibilidadPg.IntentarSinRomperTransaccion under the label "aprovbanco".
    ''' nuevaId is set only on its last line, so it stays Nothing unless every step ran.
    ''' </summary>
    Private Function AprovisionarBancoDeSucursal(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                                 sucursalId As Integer) As Integer?
        Dim nuevaId As Integer? = Nothing
        CompatibilidadPg.IntentarSinRomperTransaccion(tx, "aprovbanco", Sub()
            Dim encontrada As Integer? = Nothing

            ' Reuses the sucursal's oldest active BANCO account (lowest id) before creating one.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT id FROM tes_repositorios_financieros WHERE sucursal_id=@s AND tipo='BANCO' AND activo=true ORDER BY id LIMIT 1", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Dim r = cmd.ExecuteScalar()
                If r IsNot Nothing AndAlso Not IsDBNull(r) Then encontrada = Convert.ToInt32(r)
            End Using

            If Not encontrada.HasValue Then
                ' Creates the account with code BAN-AUTO-<sucursal id> and a generated name. The
                ' company falls back to 1 when the sucursal has none. The currency prefers code
                ' MXN, otherwise the lowest id. The accounting account is the one with the literal
                ' codigo shown that accepts movements, or NULL when none matches.
                Using cmd As New Npgsql.NpgsqlCommand(
                    "INSERT INTO tes_repositorios_financieros (empresa_id, sucursal_id, tipo, codigo, nombre, moneda_id, cuenta_contable_id)
SELECT COALESCE(s.empresa_id,1), s.id, 'BANCO', CONCAT('BAN-AUTO-', s.id), CONCAT('Banco (creado automaticamente) ', s.nombre),
       (SELECT id FROM sis_monedas ORDER BY CASE WHEN codigo='MXN' THEN 0 ELSE 1 END, id LIMIT 1),
       (SELECT id FROM tes_cuentas_contables WHERE codigo='1105' AND acepta_movimientos=true LIMIT 1)
FROM sis_sucursales s WHERE s.id=@s", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    cmd.ExecuteNonQuery()
                    encontrada = Convert.ToInt32(CompatibilidadPg.LastInsertedId(cmd))
                End Using
            End If

            ' Only fills an empty link, so a sucursal that already points to another account keeps
            ' it.
            Using cmd As New Npgsql.NpgsqlCommand(
                "UPDATE sis_sucursales SET repositorio_banco_id=@rep WHERE id=@s AND repositorio_banco_id IS NULL", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@rep", encontrada.Value)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.ExecuteNonQuery()
            End Using

            ' Adds a house-rate row (2.99%, 0 fixed, 16% VAT) for each active commission-causing
            ' form the account lacks. Existing rows are untouched, so a second run adds nothing.
            Using cmd As New Npgsql.NpgsqlCommand(
                "INSERT INTO tes_repositorio_comisiones (repositorio_id, forma_pago_id, comision_porcentaje, comision_fija, comision_iva_tasa)
SELECT @rep, fp.id, @pct, 0, @iva FROM cat_formas_pago fp
WHERE fp.causa_comision_terminal=true AND fp.activo=true
  AND NOT EXISTS (SELECT 1 FROM tes_repositorio_comisiones c WHERE c.repositorio_id=@rep AND c.forma_pago_id=fp.id)", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@rep", encontrada.Value)
                cmd.Parameters.AddWithValue("@pct", ComisionPorcentajeDefault)
                cmd.Parameters.AddWithValue("@iva", ComisionIvaTasaDefault)
                cmd.ExecuteNonQuery()
            End Using

            nuevaId = encontrada
        End Sub)
        Return nuevaId
    End Function

#End Region

#Region "Calculo de comision (bruto, comision, iva, disponibilidad real de hoy)"

    ''' <summary>
    ''' Commission = the percentage part rounded to 2 decimals (half away from zero), plus the fixed
    ''' fee. VAT = that commission times the rate, rounded the same way. Example, 1000.00 at 2.99% +
    ''' 2.50: commission 29.90 + 2.50 = 32.40, VAT 5.184 → 5.18, net 962.42. Nothing, or a form that
    ''' causes no commission, gives (0, 0).
    ''' </summary>
    Public Function CalcularComision(terminal As TerminalResueltaDTO, importeBruto As Decimal) As (Comision As Decimal, IvaComision As Decimal)
        If terminal Is Nothing OrElse Not terminal.CausaComision Then
            Return (0D, 0D)
        End If
        Dim comision As Decimal = Math.Round(importeBruto * terminal.ComisionPorcentaje / 100D, 2, MidpointRounding.AwayFromZero) +
                                  terminal.ComisionFija
        ' A zero or negative total returns no commission and no VAT. That happens with 0% and no
        ' fee, or with a non-positive amount and no fee.
        If comision <= 0D Then Return (0D, 0D)
        Dim iva As Decimal = Math.Round(comision * terminal.ComisionIvaTasa / 100D, 2, MidpointRounding.AwayFromZero)
        Return (comision, iva)
    End Function

#End Region

#Region "MOVIMIENTO DE TESORERIA (estado de cuenta por repositorio)"

    ''' <summary>
    ''' Books every non-cash payment of a document into its bank account and returns the sum of
    ''' their net amounts. For each payment: resolve destination and rate, store them on the
    ''' payment, post the gross, then post commission plus VAT. signo &gt; 0 is a sale; otherwise
    ''' movement types and natures flip. soloPagoId 0 takes all payments; repositorioForzadoId &gt;
    ''' 0 skips destination resolution.
    ''' </summary>
    Public Function AplicarEfectoBanco(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                       documentoId As Long, sucursalId As Integer,
                                       cajaSesionId As Long?, concepto As String,
                                       usuarioId As Integer, Optional signo As Decimal = 1D,
                                       Optional soloPagoId As Long = 0, Optional repositorioForzadoId As Integer = 0) As Decimal

        ' The caja comes from the cash session. No session, or an unknown one, leaves it Nothing,
        ' which skips both terminal steps of resolution.
        Dim cajaId As Integer? = Nothing
        If cajaSesionId.HasValue Then
            Using cmd As New Npgsql.NpgsqlCommand("SELECT caja_id FROM ven_caja_sesiones WHERE id=@id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@id", cajaSesionId.Value)
                Dim c = cmd.ExecuteScalar()
                If c IsNot Nothing AndAlso Not IsDBNull(c) Then cajaId = Convert.ToInt32(c)
            End Using
        End If

        Dim pagos As New List(Of (PagoId As Long, FormaPagoId As Integer, Importe As Decimal, Nombre As String, TerminalIdElegida As Integer?))
        ' Excludes cash (EFE), VAL, credit forms and non-positive amounts. @solo = 0 turns off the
        ' single-payment filter. The cashier's chosen terminal travels with each payment.
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT p.id, p.forma_pago_id, p.importe, fp.nombre, p.terminal_id
FROM ven_documentos_pagos p INNER JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id
WHERE p.documento_id = @doc AND fp.codigo <> 'EFE' AND fp.codigo <> 'VAL' AND fp.es_credito = false AND p.importe > 0 AND (@solo = 0 OR p.id = @solo)", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@doc", documentoId)
            cmd.Parameters.AddWithValue("@solo", soloPagoId)
            Using dr = cmd.ExecuteReader
                While dr.Read
                    pagos.Add((dr.GetInt64(0), dr.GetInt32(1), dr.GetDecimal(2), dr.GetString(3),
                               If(dr.IsDBNull(4), CType(Nothing, Integer?), dr.GetInt32(4))))
                End While
            End Using
        End Using

        ' With no qualifying payment, nothing is written and 0 is returned.
        If pagos.Count = 0 Then Return 0D

        Dim montoSoloEfectivo As Decimal = 0D
        For Each pg In pagos
            Dim terminal As TerminalResueltaDTO
            ' A forced account still passes the payment's chosen terminal to the override step,
            ' then this account's rate. Only the destination lookup is bypassed.
            If repositorioForzadoId > 0 Then

                Dim causaCom As Boolean = False
                Using cmd As New Npgsql.NpgsqlCommand("SELECT causa_comision_terminal FROM cat_formas_pago WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@id", pg.FormaPagoId)
                    Dim c = cmd.ExecuteScalar()
                    causaCom = c IsNot Nothing AndAlso Not IsDBNull(c) AndAlso Convert.ToBoolean(c)
                End Using
                terminal = New TerminalResueltaDTO With {
                    .TerminalId = pg.TerminalIdElegida,
                    .RepositorioId = repositorioForzadoId,
                    .CausaComision = causaCom,
                    .RepositorioNombre = NombreDeCuenta(cn, tx, repositorioForzadoId)}
                AplicarComision(cn, tx, terminal, pg.FormaPagoId)
            Else

                ' The normal path runs the full destination search and the rate cascade for this
                ' payment.
                terminal = ResolverTerminal(cn, tx, cajaId, pg.FormaPagoId, sucursalId,
                                            pg.TerminalIdElegida)
            End If
            ' Same rounding rules as at sale time, applied to this payment's amount.
            Dim comisiones = CalcularComision(terminal, pg.Importe)

            ' The account, terminal and amounts are saved on the payment before posting.
            ' ReversarEfectoBanco and ReasignarCuentaDePago later read these stored values instead
            ' of recomputing them.
            Using cmd As New Npgsql.NpgsqlCommand(
                "UPDATE ven_documentos_pagos SET repositorio_id=@rep, terminal_id=@ter, " &
                "comision_importe=@com, comision_iva=@iva WHERE id=@id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@rep", terminal.RepositorioId)
                cmd.Parameters.AddWithValue("@ter", If(terminal.TerminalId.HasValue, CObj(terminal.TerminalId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@com", comisiones.Comision)
                cmd.Parameters.AddWithValue("@iva", comisiones.IvaComision)
                cmd.Parameters.AddWithValue("@id", pg.PagoId)
                cmd.ExecuteNonQuery()
            End Using

            ' The concept is the caller's text plus the form name and, when known, the
            ' affiliation: "<concepto> (<form> afil. <affiliation>)".
            Dim concep As String = concepto & " (" & pg.Nombre &
                                   If(String.IsNullOrEmpty(terminal.Afiliacion), "", " afil. " & terminal.Afiliacion) & ")"
            ' The gross is posted as INGRESO with signo. On a reversal (signo <= 0) it becomes
            ' REVERSO_VENTA_NO_EFECTIVO as EGRESO, and the balance drops.
            MoverBanco(cn, tx, terminal.RepositorioId,
                       If(signo > 0, "VENTA_NO_EFECTIVO", "REVERSO_VENTA_NO_EFECTIVO"),
                       If(signo > 0, "INGRESO", "EGRESO"),
                       pg.Importe, documentoId, concep, usuarioId, signo)

            ' Commission and VAT post as one movement with the opposite sign to the gross. With
            ' signo 1 in the 1000.00 example, the balance falls by 37.58 (32.40 + 5.18). Skipped
            ' when there is no commission.
            Dim iTot As Decimal = comisiones.Comision + comisiones.IvaComision
            If iTot > 0 Then
                MoverBanco(cn, tx, terminal.RepositorioId,
                           If(signo > 0, "COMISION_TERMINAL", "REVERSO_COMISION_TERMINAL"),
                           If(signo > 0, "EGRESO", "INGRESO"),
                           iTot, documentoId,
                           "Comision terminal " & terminal.ComisionPorcentaje.ToString("N2") & "% de " & concep,
                           usuarioId, -signo)
            End If

            ' Adds the net of each payment whatever the signo: 1000.00 - 37.58 = 962.42 goes into
            ' the return value.
            montoSoloEfectivo += pg.Importe - iTot
        Next
        Return montoSoloEfectivo
    End Function

    ''' <summary>
    ''' Books a document's cash payments directly to a treasury account, with no commission. Each
    ''' EFE payment with a positive amount is linked to the account from
    ''' TesoreriaPos.RepositorioSinTurno and posted as income.
    ''' </summary>
    Public Sub AplicarEfectivoATesoreria(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                         documentoId As Long, sucursalId As Integer,
                                         concepto As String, usuarioId As Integer)
        Dim efes As New List(Of (PagoId As Long, Importe As Decimal))
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT p.id, p.importe FROM ven_documentos_pagos p INNER JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id
WHERE p.documento_id = @doc AND fp.codigo = 'EFE' AND p.importe > 0", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@doc", documentoId)
            Using dr = cmd.ExecuteReader
                While dr.Read
                    efes.Add((dr.GetInt64(0), dr.GetDecimal(1)))
                End While
            End Using
        End Using
        ' With no cash payment, there is no account lookup and no write.
        If efes.Count = 0 Then Return

        ' Resolved once and used for all of the document's cash payments.
        Dim aTes As Integer? =
            TesoreriaPos.RepositorioSinTurno(cn, tx, sucursalId, usuarioId)

        ' Each payment is linked to the account before its movement, so a later
        ' ReversarEfectoBanco finds it through repositorio_id.
        For Each e In efes
            Using cmd As New Npgsql.NpgsqlCommand(
                "UPDATE ven_documentos_pagos SET repositorio_id=@rep WHERE id=@id", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@rep", aTes.Value)
                cmd.Parameters.AddWithValue("@id", e.PagoId)
                cmd.ExecuteNonQuery()
            End Using
            MoverBanco(cn, tx, aTes.Value, "VENTA_EFECTIVO_TESORERIA", "INGRESO",
                       e.Importe, documentoId, concepto & " (Efectivo, cobrado sin caja)", usuarioId, 1D)
        Next
    End Sub

    ''' <summary>
    ''' Writes one treasury movement and adjusts the account balance, both in the caller's
    ''' transaction. The movement keeps the amount as given. The balance moves by +importe when
    ''' signo &gt; 0, else by -importe, so only the sign of signo matters: signo -1 with 32.40
    ''' subtracts 32.40.
    ''' </summary>
    Private Sub MoverBanco(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                           repositorioId As Integer, tipoMovimiento As String, naturaleza As String,
                           importe As Decimal, documentoId As Long, concepto As String,
                           usuarioId As Integer, signo As Decimal)
        Using cmd As New Npgsql.NpgsqlCommand(
            "INSERT INTO tes_movimientos_tesoreria (tipo_movimiento, naturaleza, repositorio_id, " &
            "importe, documento_id, concepto, usuario_id) VALUES (@tipo, @nat, @rep, @imp, @doc, @con, @usr)", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@tipo", tipoMovimiento)
            cmd.Parameters.AddWithValue("@nat", naturaleza)
            cmd.Parameters.AddWithValue("@rep", repositorioId)
            cmd.Parameters.AddWithValue("@imp", importe)
            cmd.Parameters.AddWithValue("@doc", documentoId)
            cmd.Parameters.AddWithValue("@con", concepto)
            cmd.Parameters.AddWithValue("@usr", usuarioId)
            cmd.ExecuteNonQuery()
        End Using
        Using cmd As New Npgsql.NpgsqlCommand(
            "UPDATE tes_repositorios_financieros SET saldo_actual = saldo_actual + @d WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@d", importe * If(signo > 0, 1D, -1D))
            cmd.Parameters.AddWithValue("@id", repositorioId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Cancels a document's bank effect using the account and amounts stored on its payments, so
    ''' the reversal matches what was booked even if rates have changed since. Movements are posted
    ''' under the cancellation document. Cash and non-cash payments are both reversed, but only
    ''' those with an account assigned.
    ''' </summary>
    Public Sub ReversarEfectoBanco(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                   documentoOriginalId As Long, documentoCancelacionId As Long,
                                   concepto As String, usuarioId As Integer)
        Dim aRev As New List(Of (Repositorio As Integer, Importe As Decimal, Comision As Decimal,
                                 IvaComision As Decimal, Nombre As String, WasEfectivo As Boolean))
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT p.repositorio_id, p.importe, p.comision_importe, p.comision_iva, fp.nombre, fp.codigo = 'EFE'
FROM ven_documentos_pagos p INNER JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id
WHERE p.documento_id = @doc AND p.repositorio_id IS NOT NULL AND p.importe > 0", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@doc", documentoOriginalId)
            Using dr = cmd.ExecuteReader
                While dr.Read
                    aRev.Add((dr.GetInt32(0), dr.GetDecimal(1), dr.GetDecimal(2), dr.GetDecimal(3),
                              dr.GetString(4), dr.GetBoolean(5)))
                End While
            End Using
        End Using
        For Each r In aRev
            ' The gross leaves the same account it entered. Cash payments use their own reversal
            ' type.
            MoverBanco(cn, tx, r.Repositorio,
                       If(r.WasEfectivo, "REVERSO_VENTA_EFECTIVO_TESORERIA", "REVERSO_VENTA_NO_EFECTIVO"),
                       "EGRESO", r.Importe, documentoCancelacionId, concepto & " (" & r.Nombre & ")",
                       usuarioId, -1D)
            ' The stored commission plus VAT comes back to the account as INGRESO, undoing the
            ' original charge.
            Dim iTot As Decimal = r.Comision + r.IvaComision
            If iTot > 0 Then
                MoverBanco(cn, tx, r.Repositorio, "REVERSO_COMISION_TERMINAL", "INGRESO",
                           iTot, documentoCancelacionId,
                           "Reverso comision terminal de " & concepto, usuarioId, 1D)
            End If
        Next
    End Sub

#End Region

#Region "Reasignacion de cuenta de un cobro que ya se deposito (error de captura del cajero)"

    ''' <summary>
    ''' Pagos con tarjeta/transferencia/cheque cobrados en un rango, con el detalle completo que
    ''' el encargado necesita para decidir a donde se mueven. El dinero ya esta en una cuenta
    ''' (la del deposito); aqui se ve cual.
    ''' </summary>
    Public Function ListarPagosParaReasignar(desde As Date, hasta As Date,
                                             Optional sucursalId As Integer? = Nothing,
                                             Optional cajaId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Leaves out canceled documents, cash, VAL and credit forms, and non-positive amounts.
            ' The current account shows the bank name, then the account name, then '(sin cuenta)'.
            ' Terminal and account ids come back as 0 when NULL. neto = importe - comision - iva.
            Dim sql As String =
                "SELECT p.id pago_id, d.fecha, " & FolioDocumento.FragmentoSql("d") & " folio,
       COALESCE(c.descripcion,'(sin caja)') caja, fp.nombre forma_pago,
       COALESCE(be.nombre,'') banco_emisor, COALESCE(p.referencia,'') autorizacion,
       COALESCE(cl.nombre,'Publico en general') cliente,
       COALESCE(bc.nombre, COALESCE(rep.nombre,'(sin cuenta)')) cuenta_actual,
       COALESCE(t.afiliacion,'') afiliacion,
       p.importe bruto, p.comision_importe comision, p.comision_iva iva,
       (p.importe - p.comision_importe - p.comision_iva) neto,
       p.documento_id, COALESCE(p.terminal_id,0) terminal_id, COALESCE(p.repositorio_id,0) repositorio_id
FROM ven_documentos_pagos p
INNER JOIN ven_documentos d ON d.id = p.documento_id
INNER JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id
LEFT JOIN cat_bancos be ON be.id = p.banco_id
LEFT JOIN tes_repositorios_financieros rep ON rep.id = p.repositorio_id
LEFT JOIN cat_bancos bc ON bc.id = rep.banco_id
LEFT JOIN cat_terminales_bancarias t ON t.id = p.terminal_id
LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id
LEFT JOIN cat_cajas c ON c.id = cs.caja_id
LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id
WHERE fp.codigo <> 'EFE' AND fp.codigo <> 'VAL' AND fp.es_credito = false AND d.estatus <> 'CANCELADO' AND p.importe > 0
  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            ' Each optional filter is appended here and gets its matching parameter further down.
            If sucursalId.HasValue Then sql &= " AND d.sucursal_id = @suc"
            If cajaId.HasValue Then sql &= " AND cs.caja_id = @caja"
            sql &= " ORDER BY d.fecha DESC, p.id DESC"
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                ' Time parts are dropped and the query uses d.fecha < hasta + 1 day, so passing
                ' the same date twice lists that whole day.
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId.Value)
                If cajaId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@caja", cajaId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' A donde se puede mover un cobro: a cualquier terminal activa de la caja donde se cobro
    ''' (por si el cajero eligio la terminal equivocada) o directo a una cuenta de BANCO de la
    ''' sucursal o sin sucursal. La cuenta de efectivo NO es un destino valido.
    ''' </summary>
    Public Function ObtenerDestinosDeReasignacion(pagoId As Long) As List(Of DestinoPagoDTO)
        ' Terminals come first, then plain accounts. EsActual marks the payment's current
        ' destination.
        Dim destinos As New List(Of DestinoPagoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' Values come from the payment row. A NULL account or terminal becomes 0, which never
            ' matches a real id.
            Dim sucursalId As Integer = 0, cajaId As Integer? = Nothing
            Dim repActual As Integer = 0
            Dim termActual As Integer = 0
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT d.sucursal_id, cs.caja_id, COALESCE(p.repositorio_id,0), COALESCE(p.terminal_id,0)
FROM ven_documentos_pagos p
INNER JOIN ven_documentos d ON d.id = p.documento_id
LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id
WHERE p.id = @id", cn)
                cmd.Parameters.AddWithValue("@id", pagoId)
                Using dr = cmd.ExecuteReader
                    If Not dr.Read Then Throw New InvalidOperationException("El cobro " & pagoId & " ya no existe.")
                    sucursalId = dr.GetInt32(0)
                    If Not dr.IsDBNull(1) Then cajaId = dr.GetInt32(1)
                    repActual = dr.GetInt32(2)
                    termActual = dr.GetInt32(3)
                End Using
            End Using

            ' With a caja, every active terminal of it on an active account is offered, whatever
            ' the payment form. A terminal is marked current when it is the payment's terminal.
            If cajaId.HasValue Then
                Using cmd As New Npgsql.NpgsqlCommand(
                    "SELECT t.id, t.repositorio_id, COALESCE(b.nombre,''), r.nombre, COALESCE(t.afiliacion,'')
FROM cat_terminales_bancarias t
INNER JOIN tes_repositorios_financieros r ON r.id = t.repositorio_id AND r.activo = true
LEFT JOIN cat_bancos b ON b.id = r.banco_id
WHERE t.caja_id = @caja AND t.activo = true
ORDER BY t.es_default DESC, t.id", cn)
                    cmd.Parameters.AddWithValue("@caja", cajaId.Value)
                    Using dr = cmd.ExecuteReader
                        While dr.Read
                            Dim banco As String = dr.GetString(2)
                            Dim etiqueta As String = "Terminal: " & If(String.IsNullOrWhiteSpace(banco),
                                                                       dr.GetString(3), banco)
                            If Not String.IsNullOrWhiteSpace(dr.GetString(4)) Then
                                etiqueta &= "  ·  afil. " & dr.GetString(4)
                            End If
                            destinos.Add(New DestinoPagoDTO() With {
                                .TerminalId = dr.GetInt32(0),
                                .RepositorioId = dr.GetInt32(1),
                                .Etiqueta = etiqueta,
                                .EsActual = (dr.GetInt32(0) = termActual)})
                        End While
                    End Using
                End Using
            End If

            ' Offers active BANCO accounts of the payment's sucursal or with no sucursal. An
            ' account is marked current only when the payment has no terminal. So an account can
            ' appear both as a terminal destination and as a plain account, with only one flagged.
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT r.id, r.nombre, COALESCE(b.nombre,'')
FROM tes_repositorios_financieros r LEFT JOIN cat_bancos b ON b.id = r.banco_id
WHERE r.tipo = 'BANCO' AND r.activo = true AND (r.sucursal_id = @suc OR r.sucursal_id IS NULL)
ORDER BY r.nombre", cn)
                cmd.Parameters.AddWithValue("@suc", sucursalId)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        Dim etiqueta As String = dr.GetString(1) & If(String.IsNullOrWhiteSpace(dr.GetString(2)),
                                                                      "", " (" & dr.GetString(2) & ")")
                        destinos.Add(New DestinoPagoDTO() With {
                            .TerminalId = Nothing,
                            .RepositorioId = dr.GetInt32(0),
                            .Etiqueta = "Cuenta: " & etiqueta,
                            .EsActual = (termActual = 0 AndAlso dr.GetInt32(0) = repActual)})
                    End While
                End Using
            End Using
        End Using
        Return destinos
    End Function

    ''' <summary>
    ''' El cobro quedo en la cuenta o terminal equivocada. El dinero ya se deposito; aqui se
    ''' corrige en que cuenta queda, reversando el movimiento y la comision en la cuenta anterior
    ''' y registrandolos en la nueva, sin tocar un solo peso fisico.
    ''' </summary>
    Public Sub ReasignarCuentaDePago(pagoId As Long, terminalIdNueva As Integer?,
                                     repositorioIdNuevo As Integer, motivo As String, usuarioId As Integer)
        ' The motive is checked before any connection and ends up in the log.
        If String.IsNullOrWhiteSpace(motivo) Then
            Throw New ArgumentException("Escribe por que se mueve este cobro de cuenta. Queda en la bitacora.")
        End If

        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            ' Checked before the transaction begins, so a refused user leaves no open transaction.
            If Not Sesion.UsuarioTienePermiso(cn, usuarioId, PermisoReasignarCuenta) Then
                Throw New InvalidOperationException("No tienes permiso para mover cobros de cuenta.")
            End If

            Using tx = cn.BeginTransaction

                Dim documentoId As Long, formaPagoId As Integer, repAnterior As Integer
                Dim terminalAnterior As Integer
                Dim importe As Decimal, comision As Decimal, iva As Decimal
                Dim cajaOriginal As Integer? = Nothing
                Dim estatusDoc As String
                ' FOR UPDATE OF p locks the payment row until commit or rollback. Two concurrent
                ' reassignments of one payment therefore run one after the other, and the second
                ' sees the first's result.
                Using cmd As New Npgsql.NpgsqlCommand(
                    "SELECT p.documento_id, p.forma_pago_id, p.importe, p.comision_importe, p.comision_iva,
       COALESCE(p.repositorio_id,0), COALESCE(p.terminal_id,0), d.estatus, cs.caja_id
FROM ven_documentos_pagos p
INNER JOIN ven_documentos d ON d.id = p.documento_id
LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id
WHERE p.id = @id FOR UPDATE OF p", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@id", pagoId)
                    Using dr = cmd.ExecuteReader
                        If Not dr.Read Then Throw New InvalidOperationException("El cobro " & pagoId & " ya no existe.")
                        documentoId = dr.GetInt64(0)
                        formaPagoId = dr.GetInt32(1)
                        importe = dr.GetDecimal(2)
                        comision = dr.GetDecimal(3)
                        iva = dr.GetDecimal(4)
                        repAnterior = dr.GetInt32(5)
                        terminalAnterior = dr.GetInt32(6)
                        estatusDoc = dr.GetString(7)
                        If Not dr.IsDBNull(8) Then cajaOriginal = dr.GetInt32(8)
                    End Using
                End Using

                ' Compared case-insensitively. A canceled document's money was already reversed,
                ' so moving it would create income in the new account.
                If String.Equals(estatusDoc, "CANCELADO", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidOperationException(
                        "Ese cobro es de un documento CANCELADO: su dinero ya se reverso y moverlo " &
                        "inventaria un ingreso en la cuenta nueva.")
                End If

                ' A payment never booked has no account, so there is no movement to reverse.
                If repAnterior = 0 Then
                    Throw New InvalidOperationException("Ese cobro todavia no tiene cuenta asignada, asi que no hay de donde moverlo.")
                End If

                ' A given terminal must be active and belong to the caja where the payment was
                ' taken; the caja check is skipped when the sale had no caja. The terminal's
                ' account then replaces repositorioIdNuevo, so the account passed in is ignored.
                If terminalIdNueva.HasValue Then
                    Using cmd As New Npgsql.NpgsqlCommand(
                        "SELECT t.caja_id, t.repositorio_id FROM cat_terminales_bancarias t " &
                        "WHERE t.id=@t AND t.activo=true", cn)
                        cmd.Transaction = tx
                        cmd.Parameters.AddWithValue("@t", terminalIdNueva.Value)
                        Using dr = cmd.ExecuteReader
                            If Not dr.Read Then
                                Throw New InvalidOperationException("La terminal destino no existe o esta inactiva.")
                            End If
                            If cajaOriginal.HasValue AndAlso dr.GetInt32(0) <> cajaOriginal.Value Then
                                Throw New InvalidOperationException(
                                    "Esa terminal es de otra caja. Elige una de la caja en la que se cobro, " &
                                    "o manda el cobro directo a una cuenta.")
                            End If
                            ' From here on the destination account is the terminal's, and the
                            ' checks below run against it.
                            repositorioIdNuevo = dr.GetInt32(1)
                        End Using
                    End Using
                End If

                ' The destination must exist, be BANCO and be active. The checks run in that
                ' order, so the first that fails sets the message.
                Using cmd As New Npgsql.NpgsqlCommand(
                    "SELECT tipo, activo FROM tes_repositorios_financieros WHERE id=@id", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@id", repositorioIdNuevo)
                    Using dr = cmd.ExecuteReader
                        If Not dr.Read Then Throw New InvalidOperationException("La cuenta destino no existe.")
                        If dr.GetString(0) <> "BANCO" Then
                            Throw New InvalidOperationException(
                                "El cobro con tarjeta tiene que quedar en una cuenta de BANCO, no en la caja de efectivo.")
                        End If
                        If Not dr.GetBoolean(1) Then Throw New InvalidOperationException("La cuenta destino esta inactiva.")
                    End Using
                End Using

                ' Nothing to do when both account and terminal match. No terminal compares as 0 on
                ' both sides.
                If repositorioIdNuevo = repAnterior AndAlso terminalIdNueva.GetValueOrDefault() = terminalAnterior Then
                    Throw New InvalidOperationException("Ese cobro ya esta en esa cuenta: no hay nada que mover.")
                End If

                ' Read inside the transaction so the new rate follows the form's current flag.
                Dim causaComision As Boolean = False
                Using cmd As New Npgsql.NpgsqlCommand("SELECT causa_comision_terminal FROM cat_formas_pago WHERE id=@id", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@id", formaPagoId)
                    Dim c = cmd.ExecuteScalar()
                    causaComision = c IsNot Nothing AndAlso Not IsDBNull(c) AndAlso Convert.ToBoolean(c)
                End Using

                ' The new destination is rated with the same cascade as at sale time: the new
                ' terminal's override, then the new account's rate for the form, then the house
                ' default.
                Dim terminalNueva As New TerminalResueltaDTO With {
                    .TerminalId = terminalIdNueva, .RepositorioId = repositorioIdNuevo, .CausaComision = causaComision,
                    .RepositorioNombre = NombreDeCuenta(cn, tx, repositorioIdNuevo)}
                AplicarComision(cn, tx, terminalNueva, formaPagoId)
                Dim comisionNueva = CalcularComision(terminalNueva, importe)

                ' One concept text is shared by all four movements and names both payment and
                ' document.
                Dim concepto As String = "Correccion de cuenta del cobro " & pagoId & " (documento " & documentoId & ")"

                ' The old total is the stored commission plus VAT; the new total comes from the
                ' recomputed pair.
                Dim brutoApagoAnterior As Decimal = comision + iva
                Dim brutoApagoNuevo As Decimal = comisionNueva.Comision + comisionNueva.IvaComision

                ' Posts four movements under the original document. In the old account, the gross
                ' goes out and the old commission comes back. In the new account, the gross comes
                ' in and the new commission goes out. Example: moving 1000.00 from a 34.68 charge
                ' to a 17.40 charge changes the old balance by -965.32 and the new by +982.60.
                MoverBanco(cn, tx, repAnterior, "REASIGNACION_CUENTA_SALIDA", "EGRESO",
                           importe, documentoId, concepto, usuarioId, -1D)
                If brutoApagoAnterior > 0 Then
                    MoverBanco(cn, tx, repAnterior, "REASIGNACION_COMISION_REVERSO", "INGRESO",
                               brutoApagoAnterior, documentoId,
                               "Reverso de comision por " & concepto, usuarioId, 1D)
                End If

                MoverBanco(cn, tx, repositorioIdNuevo, "REASIGNACION_CUENTA_ENTRADA", "INGRESO",
                           importe, documentoId, concepto, usuarioId, 1D)
                If brutoApagoNuevo > 0 Then
                    ' The new charge uses type COMISION_TERMINAL, as at sale time, so the
                    ' consolidated card report picks it up.
                    MoverBanco(cn, tx, repositorioIdNuevo, "COMISION_TERMINAL", "EGRESO",
                               brutoApagoNuevo, documentoId,
                               "Comision terminal " & terminalNueva.ComisionPorcentaje.ToString("N2") & "% por " & concepto,
                               usuarioId, -1D)
                End If

                ' The payment now stores the new account, terminal and amounts, so a later
                ' cancellation or reassignment starts from them.
                Using cmd As New Npgsql.NpgsqlCommand(
                    "UPDATE ven_documentos_pagos SET repositorio_id=@rep, terminal_id=@ter, " &
                    "comision_importe=@com, comision_iva=@iva WHERE id=@id", cn)
                    cmd.Transaction = tx
                    cmd.Parameters.AddWithValue("@rep", repositorioIdNuevo)
                    cmd.Parameters.AddWithValue("@ter", If(terminalIdNueva.HasValue, CObj(terminalIdNueva.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@com", comisionNueva.Comision)
                    cmd.Parameters.AddWithValue("@iva", comisionNueva.IvaComision)
                    cmd.Parameters.AddWithValue("@id", pagoId)
                    cmd.ExecuteNonQuery()
                End Using

                ' The log is written only after the commit.
                tx.Commit()

                ' The log text holds both old and new account, terminal and commission, plus the
                ' trimmed motive. A missing terminal prints as 0.
                Bitacora.RegistrarBitacora("REASIGNAR_CUENTA_PAGO", "ven_documentos_pagos", pagoId,
                    "Documento " & documentoId & ": de la cuenta " & repAnterior & " (terminal " & terminalAnterior &
                    ", comision " & comision.ToString("N2") & "+" & iva.ToString("N2") &
                    ") a la cuenta " & repositorioIdNuevo & " (terminal " & terminalIdNueva.GetValueOrDefault() &
                    ", comision " & comisionNueva.Comision.ToString("N2") & "+" & comisionNueva.IvaComision.ToString("N2") &
                    "). Motivo: " & motivo.Trim())
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns "" when the account does not exist or has no name.
    ''' </summary>
    Private Function NombreDeCuenta(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction,
                                    repositorioId As Integer) As String
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT nombre FROM tes_repositorios_financieros WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", repositorioId)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString())
        End Using
    End Function


    ''' <summary>
    ''' Consolidado adds movement detail rows under each payment. SoloPagos lists payments only.
    ''' SoloComisiones keeps payments whose commission plus VAT is above zero, and PagosSinComision
    ''' those where it is exactly zero.
    ''' </summary>
    Public Enum ModoMovimientosTarjeta
        Consolidado = 0
        SoloPagos = 1
        SoloComisiones = 2
        PagosSinComision = 3
    End Enum

    ''' <summary>
    ''' Builds a two-level table: level 0 is a payment, level 1 a treasury movement tied to it. The
    ''' filters match ListarPagosParaReasignar, plus payment form and account. The mode decides any
    ''' extra filtering and whether detail rows are added.
    ''' </summary>
    Public Function ReporteMovimientosTarjeta(desde As Date, hasta As Date,
                                              modo As ModoMovimientosTarjeta,
                                              Optional sucursalId As Integer? = Nothing,
                                              Optional cajaId As Integer? = Nothing,
                                              Optional formaPagoId As Integer? = Nothing,
                                              Optional repositorioId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        ' The columns are declared by hand, so each later Rows.Add must pass its 15 values in this
        ' order.
        dt.Columns.Add("nivel", GetType(Integer))
        dt.Columns.Add("concepto", GetType(String))
        dt.Columns.Add("fecha", GetType(Date))
        dt.Columns.Add("folio", GetType(String))
        dt.Columns.Add("caja", GetType(String))
        dt.Columns.Add("forma_pago", GetType(String))
        dt.Columns.Add("banco_emisor", GetType(String))
        dt.Columns.Add("aprobacion", GetType(String))
        dt.Columns.Add("cuenta_destino", GetType(String))
        dt.Columns.Add("afiliacion", GetType(String))
        dt.Columns.Add("bruto", GetType(Decimal))
        dt.Columns.Add("comision", GetType(Decimal))
        dt.Columns.Add("iva_comision", GetType(Decimal))
        dt.Columns.Add("neto", GetType(Decimal))
        dt.Columns.Add("conciliado", GetType(String))

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Column order matters: the loop below reads the values by position, from 0 (pago_id)
            ' to 14 (cliente).
            Dim sql As String =
                "SELECT p.id pago_id, p.documento_id, d.fecha, s.nombre sucursal, COALESCE(c.descripcion,'') caja," &
                vbCrLf & "       " & FolioDocumento.FragmentoSql("d") & " folio," & vbCrLf &
                "       fp.nombre forma_pago, COALESCE(be.nombre,'') banco_emisor, COALESCE(p.referencia,'') aprobacion," & vbCrLf &
                "       COALESCE(rep.nombre,'') cuenta_destino, COALESCE(t.afiliacion,'') afiliacion," & vbCrLf &
                "       p.importe bruto, p.comision_importe comision, p.comision_iva iva," & vbCrLf &
                "       COALESCE(cl.nombre,'Publico en general') cliente" & vbCrLf &
                "FROM ven_documentos_pagos p" & vbCrLf &
                "INNER JOIN ven_documentos d ON d.id = p.documento_id" & vbCrLf &
                "INNER JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id" & vbCrLf &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & vbCrLf &
                "LEFT JOIN cat_bancos be ON be.id = p.banco_id" & vbCrLf &
                "LEFT JOIN tes_repositorios_financieros rep ON rep.id = p.repositorio_id" & vbCrLf &
                "LEFT JOIN cat_terminales_bancarias t ON t.id = p.terminal_id" & vbCrLf &
                "LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id" & vbCrLf &
                "LEFT JOIN cat_cajas c ON c.id = cs.caja_id" & vbCrLf &
                "LEFT JOIN cat_clientes cl ON cl.id = d.cliente_id" & vbCrLf &
                "WHERE fp.codigo <> 'EFE' AND fp.codigo <> 'VAL' AND fp.es_credito = false AND d.estatus <> 'CANCELADO' AND p.importe > 0" & vbCrLf &
                "  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            If sucursalId.HasValue Then sql &= " AND d.sucursal_id = @suc"
            If cajaId.HasValue Then sql &= " AND cs.caja_id = @caja"
            If formaPagoId.HasValue Then sql &= " AND p.forma_pago_id = @fp"
            If repositorioId.HasValue Then sql &= " AND p.repositorio_id = @rep"
            ' The two commission modes filter in SQL; SoloPagos and Consolidado add no filter.
            If modo = ModoMovimientosTarjeta.SoloComisiones Then sql &= " AND (p.comision_importe + p.comision_iva) > 0"
            If modo = ModoMovimientosTarjeta.PagosSinComision Then sql &= " AND (p.comision_importe + p.comision_iva) = 0"
            sql &= " ORDER BY d.fecha, d.id, p.id"

            ' Payments are buffered in arrays so their reader is closed before the movement query
            ' runs on the same connection.
            Dim pagosDoc As New List(Of Object())
            Using cmd As New Npgsql.NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@desde", desde.Date)
                cmd.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId.HasValue Then cmd.Parameters.AddWithValue("@suc", sucursalId.Value)
                If cajaId.HasValue Then cmd.Parameters.AddWithValue("@caja", cajaId.Value)
                If formaPagoId.HasValue Then cmd.Parameters.AddWithValue("@fp", formaPagoId.Value)
                If repositorioId.HasValue Then cmd.Parameters.AddWithValue("@rep", repositorioId.Value)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        ' 15 slots, indices 0..14, one per selected column.
                        Dim fila(14) As Object
                        dr.GetValues(fila)
                        pagosDoc.Add(fila)
                    End While
                End Using
            End Using

            Dim renglonesDoc As New Dictionary(Of Long, List(Of (Tipo As Long, Concepto As String, Naturaleza As String, Importe As Decimal, Conciliado As Boolean)))
            ' Movements are loaded only in Consolidado mode and only when there are payments. The
            ' query limits by document date but not by the other filters. Only movements of a
            ' document with a listed payment are ever used.
            If modo = ModoMovimientosTarjeta.Consolidado AndAlso pagosDoc.Count > 0 Then
                Using cmd As New Npgsql.NpgsqlCommand(
                    "SELECT m.documento_id, m.id, m.tipo_movimiento, m.naturaleza, m.importe, m.conciliado
FROM tes_movimientos_tesoreria m
INNER JOIN ven_documentos d ON d.id = m.documento_id
WHERE m.tipo_movimiento IN ('VENTA_NO_EFECTIVO','COMISION_TERMINAL')
  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')
ORDER BY m.id", cn)
                    cmd.Parameters.AddWithValue("@desde", desde.Date)
                    cmd.Parameters.AddWithValue("@hasta", hasta.Date)
                    Using dr = cmd.ExecuteReader
                        While dr.Read
                            ' Movements are grouped per document in id order. The tuple's Tipo
                            ' slot carries the movement id and its Concepto slot the movement
                            ' type.
                            Dim dId As Long = dr.GetInt64(0)
                            If Not renglonesDoc.ContainsKey(dId) Then
                                renglonesDoc(dId) = New List(Of (Tipo As Long, Concepto As String, Naturaleza As String, Importe As Decimal, Conciliado As Boolean))
                            End If
                            renglonesDoc(dId).Add((dr.GetInt64(1), dr.GetString(2), dr.GetString(3),
                                                   dr.GetDecimal(4), dr.GetBoolean(5)))
                        End While
                    End Using
                End Using
            End If

            For Each f In pagosDoc
                ' Positions 1, 11, 12 and 13 are documento_id, bruto, comision and iva from the
                ' SELECT.
                Dim dId As Long = Convert.ToInt64(f(1))
                Dim bruto As Decimal = Convert.ToDecimal(f(11))
                Dim com As Decimal = Convert.ToDecimal(f(12))
                Dim iva As Decimal = Convert.ToDecimal(f(13))
                ' The payment row has the concept "Cobro <folio> - <client>", a neto computed here
                ' as bruto - comision - iva, and a blank reconciled column.
                dt.Rows.Add(0, "Cobro " & f(5).ToString() & " - " & f(14).ToString(),
                            Convert.ToDateTime(f(2)), f(5).ToString(), f(4).ToString(), f(6).ToString(),
                            f(7).ToString(), f(8).ToString(), f(9).ToString(), f(10).ToString(),
                            bruto, com, iva, bruto - com - iva, "")
                If modo = ModoMovimientosTarjeta.Consolidado AndAlso renglonesDoc.ContainsKey(dId) Then
                    ' Each payment takes, once, the document's gross movement of its own amount and
                    ' the commission movement of its own commission plus VAT.
                    Dim propios = {renglonesDoc(dId).FirstOrDefault(Function(m) m.Concepto = "VENTA_NO_EFECTIVO" AndAlso m.Importe = bruto),
                                   renglonesDoc(dId).FirstOrDefault(Function(m) m.Concepto = "COMISION_TERMINAL" AndAlso m.Importe = com + iva)}
                    ' FirstOrDefault yields an empty tuple with Concepto Nothing when nothing
                    ' matches, and this filter drops it. Removing each match means two equal
                    ' payments of one document take two different movements.
                    For Each r In propios.Where(Function(m) m.Concepto IsNot Nothing)
                        renglonesDoc(dId).Remove(r)
                        Dim det As String = If(r.Concepto = "COMISION_TERMINAL",
                                               "      Cargo de comision + IVA al banco", "      Ingreso del bruto al banco")
                        ' The detail row puts the gross in the bruto column or the charge in the
                        ' comision column, with the other amounts 0. The movement's reconciled
                        ' flag shows as "si" or "no".
                        dt.Rows.Add(1, det & "   [mov " & r.Tipo & "]",
                                    Convert.ToDateTime(f(2)), "", "", "", "", "", f(9).ToString(), f(10).ToString(),
                                    If(r.Concepto = "VENTA_NO_EFECTIVO", r.Importe, 0D),
                                    If(r.Concepto = "COMISION_TERMINAL", r.Importe, 0D),
                                    0D, 0D, If(r.Conciliado, "si", "no"))
                    Next
                End If
            Next
        End Using
        Return dt
    End Function

#End Region

#Region "Reportes"

    ''' <summary>
    ''' Per-payment commission report with bruto, commission, VAT and net as stored on each payment.
    ''' It excludes cash, VAL and canceled documents. Unlike ReporteMovimientosTarjeta, it does not
    ''' filter out credit forms or non-positive amounts.
    ''' </summary>
    Public Function ReporteComisionesTerminal(desde As Date, hasta As Date,
                                              Optional sucursalId As Integer? = Nothing,
                                              Optional cajaId As Integer? = Nothing,
                                              Optional formaPagoId As Integer? = Nothing,
                                              Optional repositorioId As Integer? = Nothing) As DataTable
        Dim dt As New DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Net is computed in SQL as importe - comision_importe - comision_iva.
            Dim sql As String =
                "SELECT d.fecha, s.nombre sucursal, COALESCE(c.descripcion,'') caja," & vbCrLf &
                "       " & FolioDocumento.FragmentoSql("d") & " folio," & vbCrLf &
                "       fp.nombre forma_pago, COALESCE(be.nombre,'') banco_emisor, COALESCE(p.referencia,'') aprobacion," & vbCrLf &
                "       COALESCE(rep.nombre,'') cuenta_destino, COALESCE(t.afiliacion,'') afiliacion," & vbCrLf &
                "       p.importe bruto, p.comision_importe comision, p.comision_iva iva_comision," & vbCrLf &
                "       (p.importe - p.comision_importe - p.comision_iva) neto" & vbCrLf &
                "FROM ven_documentos_pagos p" & vbCrLf &
                "INNER JOIN ven_documentos d ON d.id = p.documento_id" & vbCrLf &
                "INNER JOIN cat_formas_pago fp ON fp.id = p.forma_pago_id" & vbCrLf &
                "INNER JOIN sis_sucursales s ON s.id = d.sucursal_id" & vbCrLf &
                "LEFT JOIN cat_bancos be ON be.id = p.banco_id" & vbCrLf &
                "LEFT JOIN tes_repositorios_financieros rep ON rep.id = p.repositorio_id" & vbCrLf &
                "LEFT JOIN cat_terminales_bancarias t ON t.id = p.terminal_id" & vbCrLf &
                "LEFT JOIN ven_caja_sesiones cs ON cs.id = d.caja_sesion_id" & vbCrLf &
                "LEFT JOIN cat_cajas c ON c.id = cs.caja_id" & vbCrLf &
                "WHERE fp.codigo <> 'EFE' AND fp.codigo <> 'VAL' AND d.estatus <> 'CANCELADO'" & vbCrLf &
                "  AND d.fecha >= @desde AND d.fecha < (@hasta + INTERVAL '1 DAY')"
            ' Each optional filter is appended with its matching parameter, and rows are ordered
            ' by date, then document.
            If sucursalId.HasValue Then sql &= " AND d.sucursal_id = @suc"
            If cajaId.HasValue Then sql &= " AND cs.caja_id = @caja"
            If formaPagoId.HasValue Then sql &= " AND p.forma_pago_id = @fp"
            If repositorioId.HasValue Then sql &= " AND p.repositorio_id = @rep"
            sql &= " ORDER BY d.fecha, d.id"
            Using da As New Npgsql.NpgsqlDataAdapter(sql, cn)
                da.SelectCommand.Parameters.AddWithValue("@desde", desde.Date)
                da.SelectCommand.Parameters.AddWithValue("@hasta", hasta.Date)
                If sucursalId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId.Value)
                If cajaId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@caja", cajaId.Value)
                If formaPagoId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@fp", formaPagoId.Value)
                If repositorioId.HasValue Then da.SelectCommand.Parameters.AddWithValue("@rep", repositorioId.Value)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

#End Region

End Module
