''' <summary>
''' Ajustes manuales de inventario AGRÍCOLA: MERMA / DEVOLUCIÓN / AJUSTE INV
''' POR RETRABAJO sobre un lote. El signo lo pone el CONCEPTO:
''' Merma resta; devolución y ajuste por retrabajo suman, SIEMPRE.
'''
''' La captura es acotada (solo a lotes cerrados existentes); los ajustes traídos
''' de AgrOnline (origen que NO empieza por "captura:") se ven pero no se editan
''' ni borran aquí.
''' </summary>
Public Module AjustesAgricolaPos
    Public Const PermisoAjustes As String = "agrAjustes"
    Public Const Merma As String = "MERMA"
    Public Const Devolucion As String = "DEVOLUCIÓN"
    Public Const Retrabajo As String = "AJUSTE INV POR RETRABAJO"

    Public ReadOnly Conceptos() As String = {Merma, Devolucion, Retrabajo}

    ''' <summary>
    ''' Only the MERMA spelling, compared ordinal and case-insensitive, gives -1; every other
    ''' string, including one that is not a concept at all, gives +1, so callers should pass a value
    ''' already checked by ConceptoValido.
    ''' </summary>
    Public Function Signo(concepto As String) As Integer
        Return If(String.Equals(concepto, Merma, StringComparison.OrdinalIgnoreCase), -1, 1)
    End Function

    ''' <summary>Saldo de los ajustes de un lote (suma firmada).</summary>
    Public Const SqlAjustesLote As String =
        "COALESCE((SELECT sum(aj.cantidad) FROM agr_ajustes_inventario aj WHERE aj.lote_id = l.id{0}), 0)"

    ''' <summary>
    ''' Returns the canonical spelling from Conceptos: input is trimmed and upper-cased, and an
    ''' unaccented DEVOLUCION becomes DEVOLUCIÓN, so " devolucion " matches; null counts as empty
    ''' and throws like any other unknown value.
    ''' </summary>
    Private Function ConceptoValido(c As String) As String
        Dim k = (If(c, "")).Trim().ToUpperInvariant().Replace("DEVOLUCION", Devolucion)
        Dim hit = Conceptos.FirstOrDefault(Function(x) x = k)
        If hit Is Nothing Then Throw New ArgumentException("El concepto es MERMA, DEVOLUCIÓN o AJUSTE INV POR RETRABAJO.")
        Return hit
    End Function

    Public Function Listar(Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing) As DataTable
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT aj.id, aj.registrado AS fecha, aj.concepto, COALESCE(l.folio::text, '') AS cosecha, COALESCE(aj.inventario_folio, '') AS inventario,
  COALESCE(cc.codigo, '') AS codigo_cultivo, COALESCE(a.nombre_corto, a.descripcion, '') AS producto, aj.cantidad, COALESCE(aj.usuario, '') AS usuario,
  CASE WHEN aj.origen LIKE 'captura:%' THEN 'Capturado' ELSE 'AgrOnline' END AS origen
FROM agr_ajustes_inventario aj
LEFT JOIN agr_lotes l ON l.id = aj.lote_id LEFT JOIN agr_ciclos_cultivo cc ON cc.id = l.ciclo_id LEFT JOIN cat_articulos a ON a.id = l.articulo_id
WHERE aj.empresa_id = @empresa AND (@desde::date IS NULL OR aj.registrado >= @desde) AND (@hasta::date IS NULL OR aj.registrado < @hasta + 1)
ORDER BY aj.registrado DESC, aj.id DESC", cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                cmd.Parameters.Add(New Npgsql.NpgsqlParameter("@desde", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = If(desde.HasValue, CObj(desde.Value.Date), DBNull.Value)})
                cmd.Parameters.Add(New Npgsql.NpgsqlParameter("@hasta", NpgsqlTypes.NpgsqlDbType.Date) With {.Value = If(hasta.HasValue, CObj(hasta.Value.Date), DBNull.Value)})
                Dim dt As New DataTable
                Using da As New Npgsql.NpgsqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
                Return dt
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Opens its own connection; Guardar uses the private overload instead so the read shares its
    ''' transaction.
    ''' </summary>
    Public Function Obtener(id As Integer) As AjusteAgricolaDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return Obtener(cn, Nothing, id)
        End Using
    End Function

    ''' <summary>
    ''' Reads one adjustment of the active company, or throws if none. Column 12 is the lot's
    ''' balance without this adjustment: peso_neto minus the quantity on non-cancelled remissions
    ''' plus the other adjustments. Each remission line counts cajas times the digits in unidad, so
    ''' 5 boxes of "10 KG" give 50 and a unit with no digits gives 0. A missing lot makes the whole
    ''' balance 0.
    ''' </summary>
    Private Function Obtener(cn As Npgsql.NpgsqlConnection, tx As Npgsql.NpgsqlTransaction, id As Integer) As AjusteAgricolaDTO
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT aj.id, aj.lote_id, COALESCE(l.folio::text, ''), COALESCE(a.nombre_corto, a.descripcion, ''), COALESCE(cc.codigo, ''), COALESCE(aj.inventario_folio, ''),
  aj.concepto, aj.cantidad, aj.registrado, COALESCE(aj.usuario, ''), COALESCE(aj.comentarios, ''), COALESCE(aj.origen, '') LIKE 'captura:%',
  COALESCE(l.peso_neto - " & String.Format("COALESCE((SELECT sum(d.cajas * COALESCE(NULLIF(regexp_replace(d.unidad, '\D', '', 'g'), '')::numeric, 0))" & vbCrLf & "  FROM agr_remisiones_det d JOIN agr_remisiones r ON r.id = d.remision_id WHERE d.lote_id = l.id AND r.estatus <> 'CANCELADA'{0}), 0)", "") & " + " & String.Format(SqlAjustesLote, " AND aj.id <> @id") & ", 0)
FROM agr_ajustes_inventario aj
LEFT JOIN agr_lotes l ON l.id = aj.lote_id LEFT JOIN agr_ciclos_cultivo cc ON cc.id = l.ciclo_id LEFT JOIN cat_articulos a ON a.id = l.articulo_id
WHERE aj.id = @id AND aj.empresa_id = @empresa", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
            Using r = cmd.ExecuteReader()
                If Not r.Read() Then Throw New InvalidOperationException("No existe el ajuste " & id & ".")
                ' cantidad is stored with its sign; the DTO keeps it in CantidadConSigno and
                ' Cantidad gets the absolute value, which Guardar expects.
                Dim conSigno As Decimal = r.GetDecimal(7)
                Return New AjusteAgricolaDTO With {
                    .Id = r.GetInt32(0),
                    .LoteId = If(r.IsDBNull(1), CType(Nothing, Integer?), r.GetInt32(1)),
                    .LoteFolio = r.GetString(2),
                    .Producto = r.GetString(3),
                    .CodigoCultivo = r.GetString(4),
                    .InventarioFolio = r.GetString(5),
                    .Concepto = r.GetString(6),
                    .CantidadConSigno = conSigno,
                    .Cantidad = Math.Abs(conSigno),
                    .Fecha = If(r.IsDBNull(8), CType(Nothing, Date?), r.GetDateTime(8)),
                    .Usuario = r.GetString(9),
                    .Comentarios = r.GetString(10),
                    .Capturado = r.GetBoolean(11),
                    .SaldoAntes = r.GetDecimal(12)}
            End Using
        End Using
    End Function

    ''' <summary>Lotes CERRADOS donde caen ajustes (el control) con su saldo.</summary>
    Public Function Lotes() As List(Of LoteAjusteDTO)
        ' Only CERRADA lots of the active company are listed, newest date and folio first, and
        ' those are the only lots Guardar accepts.
        Dim lista As New List(Of LoteAjusteDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand(
                "SELECT l.id, l.folio::text, l.fecha, COALESCE(cc.codigo, ''), COALESCE(a.nombre_corto, a.descripcion, ''), l.peso_neto,
  " & String.Format("COALESCE((SELECT sum(d.cajas * COALESCE(NULLIF(regexp_replace(d.unidad, '\D', '', 'g'), '')::numeric, 0))" & vbCrLf & "  FROM agr_remisiones_det d JOIN agr_remisiones r ON r.id = d.remision_id WHERE d.lote_id = l.id AND r.estatus <> 'CANCELADA'{0}), 0)", "") & ", " & String.Format(SqlAjustesLote, "") & "
FROM agr_lotes l LEFT JOIN agr_ciclos_cultivo cc ON cc.id = l.ciclo_id LEFT JOIN cat_articulos a ON a.id = l.articulo_id
WHERE l.empresa_id = @empresa AND l.estatus = 'CERRADA' ORDER BY l.fecha DESC, l.folio DESC", cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        Dim x As New LoteAjusteDTO With {
                            .Id = r.GetInt32(0),
                            .Folio = r.GetString(1),
                            .Fecha = If(r.IsDBNull(2), CType(Nothing, Date?), r.GetDateTime(2)),
                            .CodigoCultivo = r.GetString(3),
                            .Producto = r.GetString(4),
                            .PesoNeto = r.GetDecimal(5),
                            .Remitido = r.GetDecimal(6),
                            .Ajustes = r.GetDecimal(7)}
                        ' Same balance as Obtener's SaldoAntes but with every adjustment included;
                        ' for example, peso 1000, remitted 800 and adjustments -30 give 170.
                        x.Saldo = x.PesoNeto - x.Remitido + x.Ajustes
                        lista.Add(x)
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    Public Function Guardar(a As AjusteAgricolaDTO, usuario As String) As AjusteAgricolaDTO
        ' All input checks run before a connection is opened, so a bad DTO never starts a
        ' transaction.
        If a Is Nothing Then Throw New ArgumentException("Falta el ajuste.")
        If Not a.LoteId.HasValue Then Throw New ArgumentException("Elige la cosecha que se ajusta.")
        Dim concepto = ConceptoValido(a.Concepto)
        ' Cantidad must be positive; the stored sign comes from the concept in Parametros.
        If a.Cantidad <= 0 Then Throw New ArgumentException("La cantidad debe ser mayor que cero (el signo lo pone el concepto).")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                ' FOR UPDATE locks the lot row until commit, so two saves on the same lot run one
                ' after the other, and the lot must still be CERRADA when the adjustment is
                ' written.
                Using cmd As New Npgsql.NpgsqlCommand("SELECT folio::text, estatus FROM agr_lotes WHERE id = @l AND empresa_id = @empresa FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@l", a.LoteId.Value)
                    cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then
                            Throw New ArgumentException("No existe la cosecha " & a.LoteId.Value & ".")
                        ElseIf r.GetString(1) <> "CERRADA" Then
                            Throw New InvalidOperationException("La cosecha " & r.GetString(0) & " está " & r.GetString(1) & ": solo se ajusta un lote cerrado.")
                        End If
                    End Using
                End Using
                ' A positive Id edits an existing row; zero or less inserts a new one.
                Dim id = a.Id
                If id > 0 Then
                    ' Locks the row and checks, for the active company, that it exists and that
                    ' its origin starts with "captura:"; ExecuteScalar returns Nothing when no row
                    ' matches, and false means the row came from AgrOnline.
                    Using chk As New Npgsql.NpgsqlCommand("SELECT COALESCE(origen, '') LIKE 'captura:%' FROM agr_ajustes_inventario WHERE id = @id AND empresa_id = @empresa FOR UPDATE", cn, tx)
                        chk.Parameters.AddWithValue("@id", id)
                        chk.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        Dim es = chk.ExecuteScalar()
                        If es Is Nothing Then
                            Throw New InvalidOperationException("No existe el ajuste " & id & ".")
                        ElseIf CBool(es) = False Then
                            Throw New InvalidOperationException("Ese ajuste viene de AgrOnline: se corrige allá.")
                        End If
                    End Using
                    ' The UPDATE leaves registrado and origen unchanged, so an edited row keeps
                    ' its first date and stays a captured row.
                    Using cmd As New Npgsql.NpgsqlCommand(
                        "UPDATE agr_ajustes_inventario SET lote_id = @l, concepto = @c, cantidad = @q, comentarios = @com, usuario = @u WHERE id = @id", cn, tx)
                        Parametros(cmd, a, concepto, usuario)
                        cmd.Parameters.AddWithValue("@id", id)
                        cmd.ExecuteNonQuery()
                    End Using
                Else
                    ' New rows get the server's now() as registrado and an origin of "captura:"
                    ' plus a random UUID; that prefix is what lets Listar, Guardar and Eliminar
                    ' treat them as captured here.
                    Using cmd As New Npgsql.NpgsqlCommand(
                        "INSERT INTO agr_ajustes_inventario (empresa_id, lote_id, concepto, cantidad, comentarios, usuario, registrado, origen)
VALUES (@empresa, @l, @c, @q, @com, @u, now(), 'captura:' || gen_random_uuid()::text) RETURNING id", cn, tx)
                        Parametros(cmd, a, concepto, usuario)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        id = CInt(cmd.ExecuteScalar())
                    End Using
                End If
                ' The row is re-read inside the transaction, before commit, so the returned DTO
                ' shows the saved values and a SaldoAntes that leaves this adjustment out.
                Dim r2 = Obtener(cn, tx, id)
                tx.Commit()
                Return r2
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Shared by the UPDATE and INSERT so both write the same values: cantidad is stored signed,
    ''' for example MERMA with 12.5 gives -12.5 and DEVOLUCIÓN with 12.5 gives +12.5; blank comments
    ''' become NULL and a null user becomes an empty string.
    ''' </summary>
    Private Sub Parametros(cmd As Npgsql.NpgsqlCommand, a As AjusteAgricolaDTO, concepto As String, usuario As String)
        cmd.Parameters.AddWithValue("@l", a.LoteId.Value)
        cmd.Parameters.AddWithValue("@c", concepto)
        cmd.Parameters.AddWithValue("@q", Signo(concepto) * Math.Abs(a.Cantidad))
        cmd.Parameters.AddWithValue("@com", If(String.IsNullOrWhiteSpace(a.Comentarios), CObj(DBNull.Value), a.Comentarios.Trim()))
        cmd.Parameters.AddWithValue("@u", If(usuario, ""))
    End Sub

    ''' <summary>
    ''' The WHERE clause itself limits deletion to captured rows of the active company; no row
    ''' deleted, whether the id is missing, belongs to another company or came from AgrOnline, ends
    ''' in the same exception.
    ''' </summary>
    Public Sub Eliminar(id As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand("DELETE FROM agr_ajustes_inventario WHERE id = @id AND empresa_id = @empresa AND origen LIKE 'captura:%'", cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                If cmd.ExecuteNonQuery() <> 1 Then
                    Throw New InvalidOperationException("Solo se elimina un ajuste capturado aquí (el " & id & " no lo es o no existe).")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Carries an adjustment both ways: Guardar reads LoteId, Concepto, Cantidad, Comentarios and
    ''' Id, and Obtener fills the rest for display.
    ''' </summary>
    Public Class AjusteAgricolaDTO
        Public Property Id As Integer
        Public Property LoteId As Integer?
        Public Property LoteFolio As String = ""
        Public Property Producto As String = ""
        Public Property CodigoCultivo As String = ""
        Public Property InventarioFolio As String = ""
        ''' <summary>
        ''' A new DTO starts as a MERMA.
        ''' </summary>
        Public Property Concepto As String = Merma
        ''' <summary>
        ''' Always unsigned; CantidadConSigno holds the value as stored.
        ''' </summary>
        Public Property Cantidad As Decimal
        Public Property CantidadConSigno As Decimal
        Public Property Fecha As Date?
        Public Property Usuario As String = ""
        Public Property Comentarios As String = ""
        ''' <summary>
        ''' True only when the row's origin starts with "captura:", meaning it can be edited or
        ''' deleted here.
        ''' </summary>
        Public Property Capturado As Boolean
        Public Property SaldoAntes As Decimal
    End Class

    ''' <summary>
    ''' One closed lot as returned by Lotes, with the parts of its balance.
    ''' </summary>
    Public Class LoteAjusteDTO
        Public Property Id As Integer
        Public Property Folio As String = ""
        Public Property Fecha As Date?
        Public Property CodigoCultivo As String = ""
        Public Property Producto As String = ""
        Public Property PesoNeto As Decimal
        Public Property Remitido As Decimal
        Public Property Ajustes As Decimal
        ''' <summary>
        ''' Not read from the database; Lotes sets it as PesoNeto - Remitido + Ajustes.
        ''' </summary>
        Public Property Saldo As Decimal
    End Class

End Module
