' Runs a branch's daily ticket queue against PostgreSQL through Npgsql. It handles branch setup,
' the queues (filas), service points (puestos) and physical buttons, and the life of each ticket.
' A ticket moves ESPERA, LLAMADO, ATENDIENDO, LISTO, TERMINADO; AUSENTE and CANCELADO are side
' exits, and Reactivar can bring them back to ESPERA. Each transition is one UPDATE whose WHERE on
' estado allows only certain starting states, and zero affected rows becomes an exception. Each
' public method opens its own connection, and most finish by rereading the ticket through Obtener,
' which shares SqlTurno and LeerTurno with the screen and log queries. The queue, counters, screen
' and log see only rows whose fecha is current_date.
Option Strict On
Option Explicit On
Imports Npgsql

''' <summary>La operacion diaria de los turnos que atiende el punto de venta.</summary>
Public Module TurnosPos

    ''' <summary>
    ''' Shared SELECT prefix for every ticket read. It ends in a space so callers can append a WHERE
    ''' clause. Its column order is the contract LeerTurno reads by ordinal. The LEFT JOIN keeps
    ''' tickets that have no puesto yet, and COALESCE turns their missing puesto name and missing
    ''' nota into empty strings.
    ''' </summary>
    Private Const SqlTurno As String =
        "SELECT t.id, t.sucursal_id, t.servicio_id, s.tipo, t.codigo, t.estado, " &
        "t.puesto_id, COALESCE(p.nombre,''), t.origen, COALESCE(t.nota,''), " &
        "t.creado, t.llamado, t.inicio, t.fin " &
        "FROM tur_turnos t JOIN tur_servicios s ON s.id = t.servicio_id " &
        "LEFT JOIN tur_puestos p ON p.id = t.puesto_id "

    ''' <summary>
    ''' Maps one row of SqlTurno to a TurnoDTO by position, so adding or reordering columns in
    ''' SqlTurno means changing these ordinals too. Only the columns the query can return as NULL
    ''' (6, 11, 12, 13) are checked with IsDBNull. Columns 7 and 9 are already coalesced, and the
    ''' rest come from columns the schema fills.
    ''' </summary>
    Private Function LeerTurno(r As NpgsqlDataReader) As TurnoDTO
        Dim d As New TurnoDTO With {
            .Id = r.GetInt64(0), .SucursalId = r.GetInt32(1),
            .ServicioId = r.GetInt32(2), .Tipo = r.GetString(3),
            .Codigo = r.GetString(4), .Estado = r.GetString(5)}
        d.PuestoId = If(r.IsDBNull(6), CType(Nothing, Integer?), r.GetInt32(6))
        d.Puesto = r.GetString(7)
        d.Origen = r.GetString(8)
        d.Nota = r.GetString(9)
        d.Creado = r.GetDateTime(10)
        d.Llamado = If(r.IsDBNull(11), CType(Nothing, DateTime?), r.GetDateTime(11))
        d.Inicio = If(r.IsDBNull(12), CType(Nothing, DateTime?), r.GetDateTime(12))
        d.Fin = If(r.IsDBNull(13), CType(Nothing, DateTime?), r.GetDateTime(13))
        Return d
    End Function

    ''' <summary>
    ''' Turns Nothing, or a string that is empty or only whitespace, into DBNull so the column is
    ''' stored as SQL NULL. For example, a nota of "   " is saved as NULL. Any other value,
    ''' including non-string values, passes through unchanged.
    ''' </summary>
    Private Function NuloSiVacio(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is String AndAlso String.IsNullOrWhiteSpace(CStr(v)) Then Return DBNull.Value
        Return v
    End Function

#Region "Configuracion"

    ''' <summary>Enciende o apaga los turnos de una sucursal y, al encender,
    ''' siembra los datos de arranque (filas y puesto).</summary>
    Public Sub ConfigurarSucursal(sucursalId As Integer, activo As Boolean?,
                                  imprimeTicket As Boolean?,
                                  Optional unSoloActivo As Boolean? = Nothing)
        ' Each flag is bound as NULL when the caller passes Nothing, and COALESCE(@x, column) then
        ' keeps the stored value. This lets callers change one setting without touching the
        ' others.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "UPDATE sis_sucursales SET turnos_activo = COALESCE(@a, turnos_activo), " &
                "turnos_imprime_ticket = COALESCE(@i, turnos_imprime_ticket), " &
                "turnos_un_solo_activo_por_puesto = COALESCE(@u, turnos_un_solo_activo_por_puesto) WHERE id = @s", cn)
                cmd.Parameters.AddWithValue("@u", If(CObj(unSoloActivo), DBNull.Value))
                cmd.Parameters.AddWithValue("@a", If(CObj(activo), DBNull.Value))
                cmd.Parameters.AddWithValue("@i", If(CObj(imprimeTicket), DBNull.Value))
                cmd.Parameters.AddWithValue("@s", sucursalId)
                ' Zero updated rows can only mean no sucursal has that id, because the WHERE
                ' filters on nothing else.
                If cmd.ExecuteNonQuery() = 0 Then Throw New ArgumentException("La sucursal no existe.")
            End Using
            ' Seeding runs only when activo is explicitly True. Passing Nothing or False skips it,
            ' and turning the queue off deletes no filas or puestos.
            If activo Is Nothing OrElse Not activo.Value Then Exit Sub
            SembrarBase(cn, sucursalId)
        End Using
    End Sub

    ''' <summary>Deja lista una sucursal para atender turnos: una fila por
    ''' tipo de servicio y un puesto de arranque. Todo idempotente.</summary>
    Private Sub SembrarBase(cn As NpgsqlConnection, sucursalId As Integer)
        ' Las tres filas de arranque (prefijo, nombre, tipo, prioridad).
        Dim base = New Tuple(Of String, String, String, Integer)() {
            Tuple.Create("A", "Mostrador", "NORMAL", 0),
            Tuple.Create("R", "Rapido", "RAPIDO", 1),
            Tuple.Create("D", "Drive-thru", "DRIVE", 0)}

        ' ON CONFLICT on (sucursal_id, prefijo) makes re-enabling a branch harmless. A prefix that
        ' already exists is left as is, even if its name, type or priority were edited, and only
        ' missing prefixes are added. Rapido gets prioridad 1, so LlamarSiguiente and the screen
        ' serve it ahead of Mostrador and Drive-thru, which have 0.
        For Each b In base
            Using cmd As New NpgsqlCommand(
                "INSERT INTO tur_servicios (sucursal_id, prefijo, nombre, tipo, prioridad) " &
                "VALUES (@s,@p,@n,@t,@r) ON CONFLICT (sucursal_id, prefijo) DO NOTHING", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@p", b.Item1)
                cmd.Parameters.AddWithValue("@n", b.Item2)
                cmd.Parameters.AddWithValue("@t", b.Item3)
                cmd.Parameters.AddWithValue("@r", b.Item4)
                cmd.ExecuteNonQuery()
            End Using
        Next

        ' The starting puesto is inserted only when the branch has no puestos at all. A branch
        ' that already has any puesto, whatever its name, gets no extra one.
        Using cmd As New NpgsqlCommand(
             "INSERT INTO tur_puestos (sucursal_id, nombre) " &
             "SELECT @s, 'Despachador 1' WHERE NOT EXISTS " &
             "(SELECT 1 FROM tur_puestos WHERE sucursal_id = @s)", cn)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Candado comun: la sucursal debe estar con turnos activo.</summary>
    Private Sub ExigirActivo(cn As NpgsqlConnection, sucursalId As Integer)
        ' Throws ArgumentException when the branch is missing or the flag is NULL, and
        ' InvalidOperationException when the flag is false. Callers can tell "no such branch"
        ' apart from "queue turned off" by the exception type.
        Using cmd As New NpgsqlCommand(
            "SELECT turnos_activo FROM sis_sucursales WHERE id = @s", cn)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            Dim v = cmd.ExecuteScalar()
            If v Is Nothing OrElse v Is DBNull.Value Then Throw New ArgumentException("La sucursal no existe.")
            If Not CBool(v) Then Throw New InvalidOperationException(
                "Los turnos no estan activos en esta sucursal.")
        End Using
    End Sub

#End Region

#Region "Configuracion: servicios, puestos y botones"

    ''' <summary>Las filas (prefijos) de turnos de la sucursal.</summary>
    Public Function Servicios(sucursalId As Integer) As List(Of TurnoServicioDTO)
        Dim lista As New List(Of TurnoServicioDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Returns inactive filas too, ordered by prefix, so admin screens can switch them back
            ' on.
            Using cmd As New NpgsqlCommand(
                "SELECT id, sucursal_id, prefijo, nombre, tipo, prioridad, activo " &
                "FROM tur_servicios WHERE sucursal_id = @s ORDER BY prefijo", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        lista.Add(New TurnoServicioDTO With {
                            .Id = r.GetInt32(0), .SucursalId = r.GetInt32(1),
                            .Prefijo = r.GetString(2), .Nombre = r.GetString(3),
                            .Tipo = r.GetString(4), .Prioridad = r.GetInt32(5),
                            .Activo = r.GetBoolean(6)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    Public Function GuardarServicio(d As TurnoServicioDTO) As Integer
        If String.IsNullOrWhiteSpace(d.Prefijo) OrElse String.IsNullOrWhiteSpace(d.Nombre) Then
            Throw New ArgumentException("El prefijo y el nombre son obligatorios.")
        End If
        ' The check is case-sensitive: "normal" is rejected. A Nothing Tipo is rejected as well.
        If Not {"NORMAL", "RAPIDO", "DRIVE"}.Contains(d.Tipo) Then
            Throw New ArgumentException("Tipo invalido: NORMAL, RAPIDO o DRIVE.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql = If(d.Id > 0,
                "UPDATE tur_servicios SET prefijo=@p, nombre=@n, tipo=@t, prioridad=@r, " &
                "activo=@a WHERE id=@id RETURNING id",
                "INSERT INTO tur_servicios (sucursal_id, prefijo, nombre, tipo, prioridad, activo) " &
                "VALUES (@s,@p,@n,@t,@r,@a) RETURNING id")
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@id", d.Id)
                cmd.Parameters.AddWithValue("@s", d.SucursalId)
                ' The prefix is stored trimmed and upper-cased, so " r " becomes "R". This matches
                ' how SacarTurno normalizes a prefix before looking it up and how the puesto
                ' filter compares prefixes.
                cmd.Parameters.AddWithValue("@p", d.Prefijo.Trim().ToUpperInvariant())
                cmd.Parameters.AddWithValue("@n", d.Nombre.Trim())
                cmd.Parameters.AddWithValue("@t", d.Tipo)
                cmd.Parameters.AddWithValue("@r", d.Prioridad)
                cmd.Parameters.AddWithValue("@a", d.Activo)
                Dim res = cmd.ExecuteScalar()
                ' With RETURNING, an UPDATE that matches no id gives ExecuteScalar Nothing, which
                ' is how a missing fila is detected.
                If res Is Nothing Then Throw New ArgumentException("La fila no existe.")
                Return Convert.ToInt32(res)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Servicios is read through COALESCE, so a NULL column comes back as "". An empty list means
    ''' the puesto takes tickets from every fila.
    ''' </summary>
    Public Function Puestos(sucursalId As Integer) As List(Of TurnoPuestoDTO)
        Dim lista As New List(Of TurnoPuestoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT id, sucursal_id, nombre, usuario_id, COALESCE(servicios,''), activo " &
                "FROM tur_puestos WHERE sucursal_id = @s ORDER BY nombre", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        lista.Add(New TurnoPuestoDTO With {
                            .Id = r.GetInt32(0), .SucursalId = r.GetInt32(1),
                            .Nombre = r.GetString(2),
                            .UsuarioId = If(r.IsDBNull(3), CType(Nothing, Integer?), r.GetInt32(3)),
                            .Servicios = r.GetString(4), .Activo = r.GetBoolean(5)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    Public Function GuardarPuesto(d As TurnoPuestoDTO) As Integer
        If String.IsNullOrWhiteSpace(d.Nombre) Then Throw New ArgumentException("El nombre del puesto es obligatorio.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql = If(d.Id > 0,
                "UPDATE tur_puestos SET nombre=@n, usuario_id=@u, servicios=@v, activo=@a WHERE id=@id RETURNING id",
                "INSERT INTO tur_puestos (sucursal_id, nombre, usuario_id, servicios, activo) " &
                "VALUES (@s,@n,@u,@v,@a) RETURNING id")
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@id", d.Id)
                cmd.Parameters.AddWithValue("@s", d.SucursalId)
                cmd.Parameters.AddWithValue("@n", d.Nombre.Trim())
                cmd.Parameters.AddWithValue("@u", If(CObj(d.UsuarioId), DBNull.Value))
                ' The fila list is upper-cased so it matches the stored prefixes, and a blank list
                ' is saved as NULL. Spaces inside the list are kept here and removed by
                ' LlamarSiguiente. For example, "a, r" is stored as "A, R" and filtered as "A,R".
                cmd.Parameters.AddWithValue("@v", NuloSiVacio(If(d.Servicios, "").Trim().ToUpperInvariant()))
                cmd.Parameters.AddWithValue("@a", d.Activo)
                Dim res = cmd.ExecuteScalar()
                If res Is Nothing Then Throw New ArgumentException("El puesto no existe.")
                Return Convert.ToInt32(res)
            End Using
        End Using
    End Function

    Public Function Botones(sucursalId As Integer) As List(Of TurnoBotonDTO)
        Dim lista As New List(Of TurnoBotonDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Ordered by name, so when PulsarBoton searches this list by code, the first match
            ' follows name order.
            Using cmd As New NpgsqlCommand(
                "SELECT id, sucursal_id, codigo, nombre, accion, servicio_id, puesto_id, " &
                "activo, ultimo_uso FROM tur_botones WHERE sucursal_id = @s ORDER BY nombre", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        lista.Add(New TurnoBotonDTO With {
                            .Id = r.GetInt32(0), .SucursalId = r.GetInt32(1),
                            .Codigo = r.GetString(2), .Nombre = r.GetString(3),
                            .Accion = r.GetString(4),
                            .ServicioId = If(r.IsDBNull(5), CType(Nothing, Integer?), r.GetInt32(5)),
                            .PuestoId = If(r.IsDBNull(6), CType(Nothing, Integer?), r.GetInt32(6)),
                            .Activo = r.GetBoolean(7),
                            .UltimoUso = If(r.IsDBNull(8), CType(Nothing, DateTime?), r.GetDateTime(8))})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Accion must be exactly "SACAR" or "LLAMAR" (case-sensitive). The id that matches the action
    ''' must be present: a fila for SACAR, a puesto for LLAMAR. The other id is stored as given.
    ''' </summary>
    Public Function GuardarBoton(d As TurnoBotonDTO) As Integer
        If String.IsNullOrWhiteSpace(d.Codigo) OrElse String.IsNullOrWhiteSpace(d.Nombre) Then
            Throw New ArgumentException("El codigo y el nombre del boton son obligatorios.")
        End If
        If d.Accion <> "SACAR" AndAlso d.Accion <> "LLAMAR" Then
            Throw New ArgumentException("Accion invalida: SACAR o LLAMAR.")
        End If
        If d.Accion = "SACAR" AndAlso d.ServicioId Is Nothing Then
            Throw New ArgumentException("Un boton que saca turno debe decir de que fila.")
        End If
        If d.Accion = "LLAMAR" AndAlso d.PuestoId Is Nothing Then
            Throw New ArgumentException("Un boton que llama debe decir de que puesto.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql = If(d.Id > 0,
                "UPDATE tur_botones SET codigo=@c, nombre=@n, accion=@x, servicio_id=@v, " &
                "puesto_id=@p, activo=@a WHERE id=@id RETURNING id",
                "INSERT INTO tur_botones (sucursal_id, codigo, nombre, accion, servicio_id, puesto_id, activo) " &
                "VALUES (@s,@c,@n,@x,@v,@p,@a) RETURNING id")
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@id", d.Id)
                cmd.Parameters.AddWithValue("@s", d.SucursalId)
                cmd.Parameters.AddWithValue("@c", d.Codigo.Trim())
                cmd.Parameters.AddWithValue("@n", d.Nombre.Trim())
                cmd.Parameters.AddWithValue("@x", d.Accion)
                cmd.Parameters.AddWithValue("@v", If(CObj(d.ServicioId), DBNull.Value))
                cmd.Parameters.AddWithValue("@p", If(CObj(d.PuestoId), DBNull.Value))
                cmd.Parameters.AddWithValue("@a", d.Activo)
                Dim res = cmd.ExecuteScalar()
                ' As in the other save methods, Nothing from RETURNING means the UPDATE found no
                ' button with that id.
                If res Is Nothing Then Throw New ArgumentException("El boton no existe.")
                Return Convert.ToInt32(res)
            End Using
        End Using
    End Function

#End Region

#Region "El flujo: tomar, llamar y mover"

    ''' <summary>Saca un turno nuevo de una fila. Elige la fila por su id
    ''' (kiosco) o por su prefijo (boton).</summary>
    Public Function SacarTurno(sucursalId As Integer, servicioId As Integer?, prefijo As String,
                               origen As String, nota As String) As TurnoDTO
        ' The enabled check runs before the transaction opens, so a disabled branch never touches
        ' the counter.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ExigirActivo(cn, sucursalId)

            Using tx = cn.BeginTransaction()
                ' La fila: por id, o por prefijo dentro de la sucursal.
                Dim servId As Integer
                Dim pref As String
                ' Exactly one selector applies. If servicioId has a value, the fila is matched by
                ' id and the prefix is ignored. If it is Nothing, the fila is matched by prefix,
                ' and a blank prefix defaults to "A". Either way the fila must belong to this
                ' branch and be active.
                Using cmd As New NpgsqlCommand(
                    "SELECT id, prefijo FROM tur_servicios WHERE sucursal_id=@s AND activo AND " &
                    "((@i::int IS NOT NULL AND id=@i) OR (@i::int IS NULL AND prefijo=@p)) LIMIT 1", cn, tx)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    cmd.Parameters.AddWithValue("@i", If(CObj(servicioId), DBNull.Value))
                    cmd.Parameters.AddWithValue("@p", If(String.IsNullOrWhiteSpace(prefijo), "A",
                                                         prefijo.Trim().ToUpperInvariant()))
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then Throw New ArgumentException(
                            "Esa fila de turnos no existe o esta apagada.")
                        servId = r.GetInt32(0)
                        pref = r.GetString(1)
                    End Using
                End Using

                ' El numero: la siguiente ficha de esa fila hoy, sin revolverse.
                Dim numero As Integer
                ' An upsert on (sucursal_id, servicio_id, fecha): the first ticket of the day
                ' inserts ultimo = 1, and later ones increment it and return the new value. The
                ' upserted row stays locked until Commit, so two concurrent takers on the same
                ' fila get consecutive numbers, never the same one. A new date starts a new row,
                ' so numbering restarts at 1 each day.
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO tur_contadores (sucursal_id, servicio_id, fecha, ultimo) " &
                    "VALUES (@s,@v,current_date,1) ON CONFLICT (sucursal_id, servicio_id, fecha) " &
                    "DO UPDATE SET ultimo = tur_contadores.ultimo + 1 RETURNING ultimo", cn, tx)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    cmd.Parameters.AddWithValue("@v", servId)
                    numero = Convert.ToInt32(cmd.ExecuteScalar())
                End Using

                Dim newId As Long
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO tur_turnos (sucursal_id, servicio_id, fecha, numero, codigo, " &
                    "origen, nota) VALUES (@s,@v,current_date,@n,@c,@o,@t) RETURNING id", cn, tx)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    cmd.Parameters.AddWithValue("@v", servId)
                    cmd.Parameters.AddWithValue("@n", numero)
                    ' The code is the prefix, a dash and the number padded to at least three
                    ' digits. Number 3 in fila R gives "R-003". Number 1234 gives "R-1234",
                    ' because the format pads but does not cut.
                    cmd.Parameters.AddWithValue("@c", pref & "-" & numero.ToString("000"))
                    ' A blank origin defaults to "KIOSCO"; any other origin is stored trimmed and
                    ' upper-cased.
                    cmd.Parameters.AddWithValue("@o", If(String.IsNullOrWhiteSpace(origen), "KIOSCO",
                                                         origen.Trim().ToUpperInvariant()))
                    cmd.Parameters.AddWithValue("@t", NuloSiVacio(nota))
                    newId = Convert.ToInt64(cmd.ExecuteScalar())
                End Using
                tx.Commit()
                ' The ticket is reread after Commit, so the result reflects the saved row,
                ' including its position in the queue.
                Return Obtener(cn, newId, conDelante:=True)
            End Using
        End Using
    End Function

    ''' <summary>Lee un turno ya armado (con su puesto, si tiene) para
    ''' enviarlo a quien lo pidio. Si aun espera, le calcula cuantos van
    ''' delante.</summary>
    Private Function Obtener(cn As NpgsqlConnection, id As Long, conDelante As Boolean) As TurnoDTO
        ' Throws ArgumentException when no ticket has that id. Callers that just updated the
        ' ticket rely on this read to return its current state.
        Dim d As TurnoDTO = Nothing
        Using cmd As New NpgsqlCommand(SqlTurno & "WHERE t.id = @id", cn)
            cmd.Parameters.AddWithValue("@id", id)
            Using r = cmd.ExecuteReader()
                If r.Read() Then d = LeerTurno(r)
            End Using
        End Using
        If d Is Nothing Then Throw New ArgumentException("El turno no existe.")
        ' The count of tickets ahead is worked out only for tickets still in ESPERA. It counts
        ' today's waiting tickets in the branch that are in a higher-priority fila, or in a fila
        ' of equal priority with a smaller id. For example, an A ticket (prioridad 0) with two
        ' older A tickets and one R ticket (prioridad 1) waiting has Delante = 3. The count does
        ' not consider which filas each puesto serves.
        If conDelante AndAlso d.Estado = "ESPERA" Then
            Using cmd As New NpgsqlCommand(
                "SELECT COUNT(*) FROM tur_turnos x JOIN tur_servicios sx ON sx.id=x.servicio_id " &
                "JOIN tur_servicios st ON st.id=@sv WHERE x.sucursal_id=@s AND x.fecha=current_date " &
                "AND x.estado='ESPERA' AND x.id<>@id AND " &
                "(sx.prioridad > st.prioridad OR (sx.prioridad = st.prioridad AND x.id < @id))", cn)
                cmd.Parameters.AddWithValue("@s", d.SucursalId)
                cmd.Parameters.AddWithValue("@sv", d.ServicioId)
                cmd.Parameters.AddWithValue("@id", d.Id)
                d.Delante = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End If
        Return d
    End Function

    ''' <summary>
    ''' Public single read. It opens its own connection and includes the count of tickets ahead.
    ''' </summary>
    Public Function ObtenerTurno(id As Long) As TurnoDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return Obtener(cn, id, conDelante:=True)
        End Using
    End Function

    ''' <summary>El corazon del puesto: toma el turno que le toca al que
    ''' oprime "llamar". La prioridad manda: el turno es de la fila mas
    ''' alta que tenga gente, y dentro de la fila gana el mas viejo.</summary>
    Public Function LlamarSiguiente(puestoId As Integer) As TurnoDTO
        ' The claim runs inside one transaction, so the live-ticket check and the claim are
        ' committed together or not at all.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim sucId As Integer
                Dim filas As String
                ' FOR UPDATE locks the puesto row. Two presses on the same puesto are handled one
                ' after the other, so the second one sees the ticket the first one took before it
                ' runs the one-live-ticket check.
                Using cmd As New NpgsqlCommand(
                    "SELECT sucursal_id, COALESCE(servicios,'') FROM tur_puestos " &
                    "WHERE id=@p AND activo FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@p", puestoId)
                    Using r = cmd.ExecuteReader()
                        If Not r.Read() Then Throw New ArgumentException(
                            "El puesto no existe o esta apagado.")
                        sucId = r.GetInt32(0)
                        filas = r.GetString(1)
                    End Using
                End Using
                ' Checked after the puesto is read because the branch is only known from the
                ' puesto row.
                ExigirActivo(cn, sucId)

                ' Un puesto, un turno vivo a la vez (si la sucursal lo pide).
                Using cmd As New NpgsqlCommand(
                    "SELECT t.codigo FROM tur_turnos t JOIN sis_sucursales su ON su.id=t.sucursal_id " &
                    "WHERE su.turnos_un_solo_activo_por_puesto AND t.puesto_id=@p AND t.fecha=current_date AND " &
                    "t.estado IN ('LLAMADO','ATENDIENDO','LISTO') LIMIT 1", cn, tx)
                    cmd.Parameters.AddWithValue("@p", puestoId)
                    Dim vivo = cmd.ExecuteScalar()
                    If vivo IsNot Nothing Then Throw New InvalidOperationException(
                        "Termina primero el turno " & CStr(vivo) & " que ya tiene este puesto.")
                End Using

                ' Elige y toma al mismo tiempo, sin que dos puestos caigan
                ' sobre el mismo turno. El filtro de filas atiende solo a las
                ' que el puesto tiene asignadas (vacio = todas).
                Dim newId As Long = 0
                ' Picks and claims in one statement. The subquery orders by fila priority, highest
                ' first, then by ticket id, so the oldest ticket wins within a priority. SKIP
                ' LOCKED makes another puesto claiming at the same moment pass over a row already
                ' locked, so two puestos never take the same ticket. The filter wraps the list in
                ' commas before the LIKE. For example, with "A,R", ",A,R," matches ",R," but not
                ' ",D,". It also stops "A" from matching a longer prefix such as "AB".
                Using cmd As New NpgsqlCommand(
                    "UPDATE tur_turnos SET estado='LLAMADO', puesto_id=@p, llamado=now() " &
                    "WHERE id = (SELECT t.id FROM tur_turnos t JOIN tur_servicios s ON s.id=t.servicio_id " &
                    "WHERE t.sucursal_id=@s AND t.fecha=current_date AND t.estado='ESPERA' AND " &
                    "(@f = '' OR (',' || @f || ',') LIKE '%,' || s.prefijo || ',%') " &
                    "ORDER BY s.prioridad DESC, t.id FOR UPDATE OF t SKIP LOCKED LIMIT 1) " &
                    "RETURNING id", cn, tx)
                    cmd.Parameters.AddWithValue("@p", puestoId)
                    cmd.Parameters.AddWithValue("@s", sucId)
                    ' Spaces are removed so that lists saved as "A, R" still match in the LIKE
                    ' above.
                    cmd.Parameters.AddWithValue("@f", filas.Replace(" ", ""))
                    Dim res = cmd.ExecuteScalar()
                    ' No row means nothing is waiting in the filas this puesto serves. The
                    ' exception rolls the transaction back, which releases the puesto lock.
                    If res Is Nothing Then Throw New InvalidOperationException("No hay turnos esperando.")
                    newId = Convert.ToInt64(res)
                End Using
                tx.Commit()
                ' Delante is skipped because the ticket is no longer in ESPERA.
                Return Obtener(cn, newId, conDelante:=False)
            End Using
        End Using
    End Function

    ''' <summary>Pasa un turno en espera, llamado o ausente a un puesto de
    ''' la misma sucursal y lo deja llamado.</summary>
    Public Function AsignarAPuesto(turnoId As Long, puestoId As Integer) As TurnoDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The subquery returns NULL when the puesto is missing or inactive. The comparison
            ' then matches nothing, so both that case and a puesto from another branch fall into
            ' the zero-rows error. The one-live-ticket rule is not checked on this path, and a
            ' ticket already LLAMADO elsewhere is moved to this puesto.
            Using cmd As New NpgsqlCommand(
                "UPDATE tur_turnos t SET puesto_id=@p, estado='LLAMADO', llamado=now() " &
                "WHERE t.id=@id AND t.estado IN ('ESPERA','LLAMADO','AUSENTE') AND " &
                "t.sucursal_id = (SELECT sucursal_id FROM tur_puestos WHERE id=@p AND activo)", cn)
                cmd.Parameters.AddWithValue("@id", turnoId)
                cmd.Parameters.AddWithValue("@p", puestoId)
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException(
                    "No se pudo asignar: el turno ya se atendio o el puesto es de otra sucursal.")
            End Using
            Return Obtener(cn, turnoId, conDelante:=False)
        End Using
    End Function

    ''' <summary>
    ''' Refreshes only the call time, so the ticket moves back to the top of the screen's EnAtencion
    ''' list, which is ordered by llamado descending. The state stays the same. Passing Nothing as
    ''' the message uses the generic error text.
    ''' </summary>
    Public Function Rellamar(turnoId As Long) As TurnoDTO
        Return Transicion(turnoId, "llamado=now()", "'LLAMADO','ATENDIENDO','LISTO'", Nothing)
    End Function

    ''' <summary>
    ''' Moves the ticket from the called list into EnSurtido on the screen. Only LLAMADO is
    ''' accepted, so a LISTO ticket cannot go back to ATENDIENDO.
    ''' </summary>
    Public Function Iniciar(turnoId As Long) As TurnoDTO
        Return Transicion(turnoId, "estado='ATENDIENDO', inicio=now()", "'LLAMADO'",
                          "El turno debe estar llamado para iniciarlo.")
    End Function

    ''' <summary>
    ''' Llamado is reset so the ready ticket shows first on the screen. COALESCE keeps the start
    ''' time if Iniciar already set it, and fills it in when the ticket skipped straight from
    ''' LLAMADO to LISTO.
    ''' </summary>
    Public Function Listo(turnoId As Long) As TurnoDTO
        Return Transicion(turnoId, "estado='LISTO', llamado=now(), inicio=COALESCE(inicio, now())",
                          "'LLAMADO','ATENDIENDO'",
                          "Solo se avisa listo un turno que se esta atendiendo.")
    End Function

    ''' <summary>
    ''' The start time falls back to the call time and then to now. Even a ticket finished straight
    ''' from LLAMADO gets a start time, and it is never later than fin.
    ''' </summary>
    Public Function Terminar(turnoId As Long) As TurnoDTO
        Return Transicion(turnoId, "estado='TERMINADO', fin=now(), inicio=COALESCE(inicio, llamado, now())",
                          "'LLAMADO','ATENDIENDO','LISTO'",
                          "Solo se termina un turno llamado, en atencion o listo.")
    End Function

    ''' <summary>
    ''' Only tickets already called can be marked absent, never ESPERA or ATENDIENDO. Fin is set so
    ''' the absence time is recorded.
    ''' </summary>
    Public Function MarcarAusente(turnoId As Long) As TurnoDTO
        Return Transicion(turnoId, "estado='AUSENTE', fin=now()", "'LLAMADO','LISTO'",
                          "Solo se marca ausente un turno llamado o listo.")
    End Function

    ''' <summary>
    ''' Clears every field set by the call, attention and closing, and returns the ticket to ESPERA.
    ''' The ticket keeps its id, so it goes back to its original place by id within its fila's
    ''' priority, not to the end of the queue.
    ''' </summary>
    Public Function Reactivar(turnoId As Long) As TurnoDTO
        Return Transicion(turnoId, "estado='ESPERA', puesto_id=NULL, llamado=NULL, inicio=NULL, fin=NULL, motivo=NULL",
                          "'AUSENTE','CANCELADO'",
                          "Solo se reactiva un turno ausente o descartado.")
    End Function

    ''' <summary>
    ''' ATENDIENDO is excluded, as are tickets already finished or cancelled, so a ticket being
    ''' worked on cannot be cancelled. A blank motivo is stored as NULL.
    ''' </summary>
    Public Function Cancelar(turnoId As Long, Optional motivo As String = Nothing) As TurnoDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "UPDATE tur_turnos SET estado='CANCELADO', fin=now(), motivo=@m " &
                "WHERE id=@id AND estado IN ('ESPERA','LLAMADO','AUSENTE','LISTO')", cn)
                cmd.Parameters.AddWithValue("@id", turnoId)
                cmd.Parameters.AddWithValue("@m", NuloSiVacio((If(motivo, "")).Trim()))
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException(
                    "Ese turno ya se atendio o se esta surtiendo.")
            End Using
            Return Obtener(cn, turnoId, conDelante:=False)
        End Using
    End Function

    ''' <summary>Descarte masivo: cancela los turnos del dia de la sucursal
    ''' en los estados dados que lleven al menos los minutos indicados, y el
    ''' motivo queda en la bitacora.</summary>
    Public Function DescartarPendientes(sucursalId As Integer, estados As String,
                                        minutos As Integer, motivo As String) As Integer
        ' A Nothing estados defaults to "ESPERA,AUSENTE". Names are trimmed and upper-cased, and
        ' any name outside the four allowed is silently dropped. For example, "espera, foo"
        ' becomes {"ESPERA"}. Only if nothing is left does the call fail. ATENDIENDO and finished
        ' tickets can never be discarded this way.
        Dim sel = (If(estados, "ESPERA,AUSENTE")).Split(","c) _
                  .Select(Function(e) e.Trim().ToUpperInvariant()) _
                  .Where(Function(e) {"ESPERA", "AUSENTE", "LISTO", "LLAMADO"}.Contains(e)).ToArray()
        If sel.Length = 0 Then Throw New ArgumentException(
            "Estados validos: ESPERA, AUSENTE, LLAMADO, LISTO.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Age is measured from creado, not from the last call. With minutos = 30, only today's
            ' tickets created 30 or more minutes ago are cancelled. The string array is bound as a
            ' PostgreSQL array for ANY(@e).
            Using cmd As New NpgsqlCommand(
                "UPDATE tur_turnos SET estado='CANCELADO', fin=now(), motivo=@m " &
                "WHERE sucursal_id=@s AND fecha=current_date AND estado = ANY(@e) " &
                "AND creado <= now() - make_interval(mins => @min)", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@e", sel)
                ' A negative minutos is raised to 0, so every matching ticket created up to now
                ' qualifies.
                cmd.Parameters.AddWithValue("@min", Math.Max(0, minutos))
                cmd.Parameters.AddWithValue("@m",
                    If(String.IsNullOrWhiteSpace(motivo), "Descarte masivo", motivo.Trim()))
                ' Returns how many tickets were cancelled; 0 is a normal result, not an error.
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Shared engine for the simple state changes. setSql and desde are pasted into the SQL text,
    ''' so they must stay SQL fragments written in this module. Only the ticket id travels as a
    ''' parameter. If the ticket does not exist or is not in one of the allowed starting states, no
    ''' row changes and the caller's message is thrown. A Nothing message falls back to the generic
    ''' text.
    ''' </summary>
    Private Function Transicion(turnoId As Long, setSql As String,
                                desde As String, mensaje As String) As TurnoDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "UPDATE tur_turnos SET " & setSql & " WHERE id=@id AND estado IN (" & desde & ")", cn)
                cmd.Parameters.AddWithValue("@id", turnoId)
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException(
                    If(mensaje, "El turno no esta en un estado que lo permita."))
            End Using
            Return Obtener(cn, turnoId, conDelante:=False)
        End Using
    End Function

#End Region

#Region "Pantalla y lecturas"

    ''' <summary>Todo lo que muestra una pantalla, en una sola llamada:
    ''' los llamados, los que se surten, la cola y las metricas del dia.</summary>
    Public Function Pantalla(sucursalId As Integer) As TurnosPantallaDTO
        ' The configuration flags are read first, so a disabled branch gets a quick answer with
        ' its flags and empty lists and counts, without scanning tickets.
        Dim res As New TurnosPantallaDTO With {.SucursalId = sucursalId}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT turnos_activo, turnos_imprime_ticket FROM sis_sucursales WHERE id=@s", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using r = cmd.ExecuteReader()
                    If Not r.Read() Then Throw New ArgumentException("La sucursal no existe.")
                    res.Activo = r.GetBoolean(0)
                    res.ImprimeTicket = r.GetBoolean(1)
                End Using
            End Using
            If Not res.Activo Then Return res

            ' Called and ready tickets, newest call first, so a recall or a Listo moves a ticket
            ' to the top.
            Using cmd As New NpgsqlCommand(
                SqlTurno & "WHERE t.sucursal_id=@s AND t.fecha=current_date AND " &
                "t.estado IN ('LLAMADO','LISTO') ORDER BY t.llamado DESC", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using r = cmd.ExecuteReader()
                    While r.Read() : res.EnAtencion.Add(LeerTurno(r)) : End While
                End Using
            End Using

            ' Tickets being worked on, in the order work started.
            Using cmd As New NpgsqlCommand(
                SqlTurno & "WHERE t.sucursal_id=@s AND t.fecha=current_date AND " &
                "t.estado='ATENDIENDO' ORDER BY t.inicio", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using r = cmd.ExecuteReader()
                    While r.Read() : res.EnSurtido.Add(LeerTurno(r)) : End While
                End Using
            End Using

            ' At most 8 upcoming tickets, in the same priority-then-id order LlamarSiguiente uses,
            ' without any puesto's fila filter.
            Using cmd As New NpgsqlCommand(
                SqlTurno & "WHERE t.sucursal_id=@s AND t.fecha=current_date AND " &
                "t.estado='ESPERA' ORDER BY s.prioridad DESC, t.id LIMIT 8", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using r = cmd.ExecuteReader()
                    While r.Read() : res.Siguientes.Add(LeerTurno(r)) : End While
                End Using
            End Using
            ' Because the list is already in serving order, each ticket's position is its Delante
            ' count: 0 for the first, up to 7 for the eighth. This matches what Obtener would
            ' compute for these tickets.
            Dim d As Integer = 0
            For Each t In res.Siguientes
                t.Delante = d
                d += 1
            Next

            ' Both counts come from one scan over today's tickets. EnEspera counts every waiting
            ' ticket, not only the 8 shown, and Atendidos counts only TERMINADO.
            Using cmd As New NpgsqlCommand(
                "SELECT COUNT(*) FILTER (WHERE estado='ESPERA'), " &
                "COUNT(*) FILTER (WHERE estado='TERMINADO') FROM tur_turnos " &
                "WHERE sucursal_id=@s AND fecha=current_date", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                Using r = cmd.ExecuteReader()
                    If r.Read() Then
                        res.EnEspera = r.GetInt32(0) : res.Atendidos = r.GetInt32(1)
                    End If
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>La bitacora del dia, para la consulta de turnos.</summary>
    Public Function TurnosDelDia(sucursalId As Integer, estado As String) As List(Of TurnoDTO)
        ' A blank or Nothing estado means no state filter. Any other value is upper-cased, so
        ' "listo" matches LISTO. Newest tickets come first.
        Dim lista As New List(Of TurnoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                SqlTurno & "WHERE t.sucursal_id=@s AND t.fecha=current_date AND " &
                "(@e = '' OR t.estado=@e) ORDER BY t.id DESC", cn)
                cmd.Parameters.AddWithValue("@s", sucursalId)
                cmd.Parameters.AddWithValue("@e", If(estado, "").Trim().ToUpperInvariant())
                Using r = cmd.ExecuteReader()
                    While r.Read() : lista.Add(LeerTurno(r)) : End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>El boton fisico: busca el boton en la sucursal y lo
    ''' ejecuta: saca un turno o llama al siguiente segun su accion. Un
    ''' boton manda a un solo puesto o a una sola fila, asi que se resuelve
    ''' con el primero que corresponda.</summary>
    Public Function PulsarBoton(sucursalId As Integer, codigo As String) As TurnoDTO
        ' Loads the branch's buttons and matches the code ignoring case. When codes differ only by
        ' case, the first in name order wins.
        Dim boton As TurnoBotonDTO = Nothing
        For Each b In Botones(sucursalId)
            If String.Equals(b.Codigo, codigo, StringComparison.OrdinalIgnoreCase) Then boton = b : Exit For
        Next
        ' An inactive button is rejected with the same message as an unknown one.
        If boton Is Nothing OrElse Not boton.Activo Then Throw New ArgumentException(
            "Ese boton no esta registrado en esta sucursal.")
        ' A SACAR button passes its fila id and a Nothing prefix, so SacarTurno looks up the fila
        ' by id and records origin "BOTON". A LLAMAR button calls for its puesto. Any exception
        ' from either call leaves ultimo_uso unchanged.
        Dim d As TurnoDTO = If(boton.Accion = "SACAR",
            SacarTurno(sucursalId, boton.ServicioId, Nothing, "BOTON", Nothing),
            LlamarSiguiente(boton.PuestoId.Value))
        ' The use time is recorded on a separate connection only after the action succeeds, so it
        ' reflects the last press that produced a ticket.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "UPDATE tur_botones SET ultimo_uso = now() WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", boton.Id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return d
    End Function

#End Region

End Module
