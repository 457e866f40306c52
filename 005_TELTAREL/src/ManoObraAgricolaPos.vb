' Reads and writes a company's field labor records, attendance and piecework, which live in
' agr_asistencias and agr_destajos respectively. Each public entry point first normalizes the type
' with TipoValido, and that value then picks the table and column set. ListarDias summarizes
' dates, ObtenerDia loads one date's rows and computes its totals, and Catalogos supplies the
' workers, labors and ranches offered while capturing. GuardarDia validates the request, locks the
' type and date, deletes only that date's rows whose origen is 'captura', and inserts the request
' again. It then reloads the day through ObtenerDia in the same transaction before committing.
' Every query is scoped by Sesion.EmpresaActivaId.
Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Mano de obra agrícola desde el POS: asistencias y destajos de campo.
'''
''' Las capturas del POS se distinguen de las traídas de AgrOnline por <c>origen = 'captura'</c> y
''' se reemplazan limpias al guardar el día; las traídas de AgrOnline quedan intactas.
''' </summary>
Public Module ManoObraAgricolaPos

    Public Const PermisoManoObra As String = "agrManoObra"

    ''' <summary>
    ''' These are the only two normalized type values. TipoValido returns one of them, and Tabla,
    ''' ObtenerDia and GuardarDia branch by comparing against them.
    ''' </summary>
    Public Const Asistencia As String = "ASISTENCIA"
    Public Const Destajo As String = "DESTAJO"

    ''' <summary>
    ''' Captured rows are numbered from this value upward, one per row in request order. Because
    ''' ObtenerDia sorts by renglon, they come after any row with a lower number.
    ''' </summary>
    Private Const RenglonCaptura As Integer = 1000000

    ''' <summary>
    ''' Trims, uppercases and accepts the plural forms, so " destajos " becomes "DESTAJO". Null
    ''' becomes an empty string, and any other value throws before the database is touched.
    ''' </summary>
    Public Function TipoValido(tipo As String) As String
        Dim t = (If(tipo, "")).Trim().ToUpperInvariant()
        If t = "ASISTENCIAS" Then t = Asistencia
        If t = "DESTAJOS" Then t = Destajo
        If t <> Asistencia AndAlso t <> Destajo Then
            Throw New ArgumentException("El tipo es ASISTENCIA o DESTAJO.")
        End If
        Return t
    End Function

    ''' <summary>
    ''' Its result is interpolated into SQL text. Pass only TipoValido output here; any value other
    ''' than Destajo maps to the attendance table.
    ''' </summary>
    Private Function Tabla(tipo As String) As String
        Return If(tipo = Destajo, "agr_destajos", "agr_asistencias")
    End Function

    ' ===================== DÍAS CAPTURADOS =====================

    Public Function ListarDias(tipo As String, Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing) As DataTable
        ' The worker count keys each row by employee id, falling back to numero and then
        ' trabajador. Piecework quantity and amount sums skip atypical rows, which are counted
        ' separately. Capturados counts only POS rows.
        Dim q As String = If(TipoValido(tipo) = Destajo,
            "SELECT fecha, count(DISTINCT COALESCE(empleado_id::text, numero, trabajador)) AS trabajadores, count(*) AS destajos, count(DISTINCT labor) AS labores,
  sum(cantidad) FILTER (WHERE NOT atipico) AS cantidad, sum(importe) FILTER (WHERE NOT atipico) AS importe, count(*) FILTER (WHERE atipico) AS atipicos,
  count(*) FILTER (WHERE origen = 'captura') AS capturados
FROM agr_destajos",
            "SELECT fecha, count(DISTINCT COALESCE(empleado_id::text, numero, trabajador)) AS trabajadores, count(*) AS asistencias, count(DISTINCT rancho) AS ranchos,
  count(*) FILTER (WHERE origen = 'captura') AS capturados
FROM agr_asistencias")
        ' A null date parameter disables that bound; with both null, every date of the company is
        ' returned, newest first. The ::date cast gives a null parameter a type PostgreSQL can
        ' compare.
        q &= " WHERE empresa_id = @empresa AND (@desde::date IS NULL OR fecha >= @desde) AND (@hasta::date IS NULL OR fecha <= @hasta) GROUP BY fecha ORDER BY fecha DESC"
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(q, cn)
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                ' .Date drops any time part so the bound compares whole days. A missing bound is
                ' sent as DBNull.
                cmd.Parameters.Add(New NpgsqlParameter("@desde", NpgsqlDbType.Date) With {.Value = If(desde.HasValue, DirectCast(desde.Value.Date, Object), DBNull.Value)})
                cmd.Parameters.Add(New NpgsqlParameter("@hasta", NpgsqlDbType.Date) With {.Value = If(hasta.HasValue, DirectCast(hasta.Value.Date, Object), DBNull.Value)})
                Dim dt As New DataTable()
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
                Return dt
            End Using
        End Using
    End Function

    ' ===================== UN DÍA =====================

    Public Function ObtenerDia(tipo As String, fecha As Date) As DiaManoObraDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' This overload owns its connection and reads outside any transaction.
            Return ObtenerDia(cn, Nothing, TipoValido(tipo), fecha)
        End Using
    End Function

    ''' <summary>
    ''' Takes the caller's connection and transaction so GuardarDia can read its own uncommitted
    ''' inserts.
    ''' </summary>
    Private Function ObtenerDia(cn As NpgsqlConnection, tx As NpgsqlTransaction, t As String, fecha As Date) As DiaManoObraDTO
        Dim d As New DiaManoObraDTO With {.Tipo = t, .Fecha = fecha.Date}
        ' Both SELECTs return the same 13 columns in the same order, so one reader loop fills the
        ' row. Attendance supplies an empty labor, zero quantity, zero amount and false atypical;
        ' piecework supplies an empty hora.
        Dim q As String = If(t = Destajo,
            "SELECT id, empleado_id, COALESCE(numero, ''), COALESCE(trabajador, ''), COALESCE(puesto, ''), COALESCE(area, ''), COALESCE(rancho, ''), '', COALESCE(labor, ''), cantidad, importe, atipico, origen = 'captura' FROM agr_destajos",
            "SELECT id, empleado_id, COALESCE(numero, ''), COALESCE(trabajador, ''), COALESCE(puesto, ''), COALESCE(area, ''), COALESCE(rancho, ''), COALESCE(hora, ''), '', 0::numeric, 0::numeric, false, origen = 'captura' FROM agr_asistencias")
        Using cmd As New NpgsqlCommand(q & " WHERE empresa_id = @empresa AND fecha = @f ORDER BY renglon", cn, tx)
            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
            cmd.Parameters.Add(New NpgsqlParameter("@f", NpgsqlDbType.Date) With {.Value = fecha.Date})
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' Column 12 is null when origen is null, and that case is read as not
                    ' captured.
                    Dim x As New RenglonManoObraDTO With {
                        .Id = dr.GetInt32(0),
                        .EmpleadoId = If(dr.IsDBNull(1), CType(Nothing, Integer?), dr.GetInt32(1)),
                        .Numero = dr.GetString(2),
                        .Trabajador = dr.GetString(3),
                        .Puesto = dr.GetString(4),
                        .Area = dr.GetString(5),
                        .Rancho = dr.GetString(6),
                        .Hora = dr.GetString(7),
                        .Labor = dr.GetString(8),
                        .Cantidad = dr.GetDecimal(9),
                        .Importe = dr.GetDecimal(10),
                        .Atipico = dr.GetBoolean(11),
                        .Capturado = (Not dr.IsDBNull(12) AndAlso dr.GetBoolean(12))}
                    ' Tarifa is derived, not stored: an amount of 150 for a quantity of 40 gives
                    ' 3.75. A zero quantity yields 0 instead of dividing.
                    x.Tarifa = If(x.Cantidad <> 0, Math.Round(x.Importe / x.Cantidad, 4), 0D)
                    d.Renglones.Add(x)
                End While
            End Using
        End Using
        ' Rows without an employee id are told apart by number and name together. "|" keeps the
        ' two parts from running into each other.
        d.Trabajadores = d.Renglones.Select(Function(x) If(x.EmpleadoId.HasValue, x.EmpleadoId.Value.ToString(), x.Numero & "|" & x.Trabajador)).Distinct().Count()
        d.Capturados = d.Renglones.Where(Function(x) x.Capturado).Count()
        ' Importados is every row that is not captured, including rows whose origen is null.
        d.Importados = d.Renglones.Count - d.Capturados
        ' Atypical rows are left out of Cantidad and Importe, and only their amount is summed,
        ' into ImporteAtipico.
        d.Cantidad = d.Renglones.Where(Function(x) Not x.Atipico).Sum(Function(x) x.Cantidad)
        d.Importe = d.Renglones.Where(Function(x) Not x.Atipico).Sum(Function(x) x.Importe)
        d.ImporteAtipico = d.Renglones.Where(Function(x) x.Atipico).Sum(Function(x) x.Importe)
        Return d
    End Function

    ' ===================== CATÁLOGOS =====================

    Public Function Catalogos() As CatalogosManoObraDTO
        Dim c As New CatalogosManoObraDTO()
        Using cn = Conexion.ObtenerConexion()
            ' All three catalog queries run one after another on this single connection, each
            ' reader closed before the next command.
            cn.Open()
            ' Trabajadores: activos, con el puesto y rancho de su asistencia más reciente.
            Using cmd As New NpgsqlCommand("SELECT e.id, COALESCE(e.numero_empleado::text, ''), trim(COALESCE(e.nombre, '') || ' ' || COALESCE(e.apellido, '')), COALESCE(u.puesto, e.puesto, ''),
  COALESCE(u.area, ''), COALESCE(u.rancho, '')
FROM nom_empleados e
LEFT JOIN (SELECT DISTINCT ON (a.empleado_id) a.empleado_id, a.puesto, a.area, a.rancho FROM agr_asistencias a WHERE a.empleado_id IS NOT NULL
           ORDER BY a.empleado_id, a.fecha DESC, a.renglon DESC) u ON u.empleado_id = e.id
WHERE e.activo ORDER BY 3", cn)
                ' Puesto prefers the most recent attendance row over the employee record. Area and
                ' rancho come only from that attendance row and are empty for workers who have
                ' never attended.
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        c.Trabajadores.Add(New TrabajadorCampoDTO With {.Id = dr.GetInt32(0), .Numero = dr.GetString(1), .Nombre = dr.GetString(2),
                                                                        .Puesto = dr.GetString(3), .Area = dr.GetString(4), .Rancho = dr.GetString(5)})
                    End While
                End Using
            End Using
            ' Labores: las que se traen, con su tarifa vigente (la del renglón más reciente, no atípico).
            Using cmd As New NpgsqlCommand("SELECT c.labor, c.veces, COALESCE(u.tarifa, 0)
FROM (SELECT labor, count(*)::int AS veces FROM agr_destajos WHERE empresa_id = @empresa AND COALESCE(labor, '') <> '' GROUP BY labor) c
LEFT JOIN (SELECT DISTINCT ON (labor) labor, round(importe / cantidad, 4) AS tarifa FROM agr_destajos
           WHERE empresa_id = @empresa AND NOT atipico AND cantidad > 0 ORDER BY labor, fecha DESC, renglon DESC) u ON u.labor = c.labor
ORDER BY c.veces DESC, c.labor", cn)
                ' Veces counts the company's rows per labor and sets the sort order. The rate is
                ' taken from the newest non-atypical row with a positive quantity, which avoids
                ' dividing by zero. A labor with no such row gets 0.
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        c.Labores.Add(New LaborCampoDTO With {.Nombre = dr.GetString(0), .Veces = dr.GetInt32(1), .Tarifa = dr.GetDecimal(2)})
                    End While
                End Using
            End Using
            ' Ranchos que ya se han usado: para no teclearlos mal cada vez.
            Using cmd As New NpgsqlCommand("SELECT rancho FROM (SELECT rancho, max(fecha) f FROM agr_asistencias WHERE empresa_id = @empresa AND COALESCE(rancho, '') <> '' GROUP BY rancho) x ORDER BY f DESC, rancho", cn)
                ' The most recently used ranches come first; ties are broken alphabetically.
                cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        c.Ranchos.Add(dr.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return c
    End Function

    ' ===================== GUARDAR EL DÍA =====================

    Private Const TopeAtipico As Decimal = 50000D

    ''' <summary>
    ''' Guarda el día entero reemplazando las capturas del POS (las traídas de AgrOnline quedan intactas).
    ''' </summary>
    Public Function GuardarDia(tipo As String, fecha As Date, req As GuardarDiaRequest, usuario As String) As DiaManoObraDTO
        Dim t = TipoValido(tipo)
        ' Tomorrow is still allowed. If today is the 10th, the 11th saves and the 12th is
        ' rejected.
        If fecha.Date > Date.Today.AddDays(1) Then
            Throw New ArgumentException($"La fecha {fecha:yyyy-MM-dd} es futura.")
        End If
        ' A null request or list becomes an empty list. Saving it still deletes the day's captured
        ' rows, clearing all POS captures for that date.
        Dim renglones As List(Of RenglonManoObraDTO) = If(req Is Nothing OrElse req.Renglones Is Nothing, New List(Of RenglonManoObraDTO)(), req.Renglones)

        ' Validaciones de forma, antes de tocar la base.
        For Each x In renglones
            ' Later steps use EmpleadoId.Value without checking it, so this check must stay first.
            If Not x.EmpleadoId.HasValue Then Throw New ArgumentException("Cada renglón lleva su trabajador.")
            If t = Destajo Then
                If String.IsNullOrWhiteSpace(x.Labor) Then Throw New ArgumentException("Cada destajo lleva su labor (producto comercial).")
                ' Only piecework needs a labor and a positive quantity; attendance rows only need
                ' the worker.
                If x.Cantidad <= 0 Then Throw New ArgumentException($"La cantidad del destajo de {x.Trabajador} debe ser mayor que cero.")
                If x.Importe < 0 OrElse x.Tarifa < 0 Then Throw New ArgumentException("Tarifa e importe no pueden ser negativos.")
            End If
        Next

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Everything from here on runs in one transaction. Any exception disposes it without
            ' Commit, which also undoes the delete below.
            Using tx = cn.BeginTransaction()

                ' Exclusión mutua por tipo + día: dos capturas a la vez no operan sobre el mismo día.
                Using cmd As New NpgsqlCommand("SELECT pg_advisory_xact_lock(hashtext(@k))", cn, tx)
                    ' The key includes company, type and date, so saves for different days, or
                    ' attendance and piecework on the same day, do not wait on each other.
                    ' hashtext turns the key into the lock's integer, and the lock is released at
                    ' commit or rollback.
                    cmd.Parameters.AddWithValue("@k", $"agr_mano_obra|{Sesion.EmpresaActivaId}|{t}|{fecha:yyyy-MM-dd}")
                    cmd.ExecuteNonQuery()
                End Using

                ' Los trabajadores, con sus datos frescos. Un número que ya no existe o una baja se avisa, no se inventa.
                Dim trab As New Dictionary(Of Integer, TrabajadorCampoDTO)()
                ' Duplicate ids are queried once. Duplicates are still rejected later, for
                ' attendance.
                Dim ids = renglones.Select(Function(x) x.EmpleadoId.Value).Distinct().ToArray()
                If ids.Length > 0 Then
                    Using cmd As New NpgsqlCommand("SELECT e.id, COALESCE(e.numero_empleado::text, ''), trim(COALESCE(e.nombre, '') || ' ' || COALESCE(e.apellido, '')), COALESCE(e.puesto, ''), e.activo
FROM nom_empleados e WHERE e.id = ANY(@ids)", cn, tx)
                        cmd.Parameters.AddWithValue("@ids", ids)
                        Using dr = cmd.ExecuteReader()
                            While dr.Read()
                                ' A single inactive worker aborts the whole save.
                                If Not dr.GetBoolean(4) Then Throw New InvalidOperationException($"El trabajador {dr.GetString(2)} está dado de baja.")
                                trab(dr.GetInt32(0)) = New TrabajadorCampoDTO With {.Id = dr.GetInt32(0), .Numero = dr.GetString(1), .Nombre = dr.GetString(2), .Puesto = dr.GetString(3)}
                            End While
                        End Using
                    End Using
                    ' Ids the query did not return do not exist, and saving stops instead of
                    ' inserting a row without a worker.
                    For Each id In ids
                        If Not trab.ContainsKey(id) Then Throw New ArgumentException($"No existe el trabajador {id}.")
                    Next
                End If

                ' Reemplazo limpio: el día se vacía de lo de captura y se vuelve a poner, renumerado y ordenado.
                Using cmd As New NpgsqlCommand($"DELETE FROM {Tabla(t)} WHERE empresa_id = @empresa AND fecha = @f AND origen = 'captura'", cn, tx)
                    cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                    cmd.Parameters.Add(New NpgsqlParameter("@f", NpgsqlDbType.Date) With {.Value = fecha.Date})
                    cmd.ExecuteNonQuery()
                End Using

                ' No puede haber dos asistencias del mismo trabajador el mismo día, ni traídas ni capturadas.
                If t = Asistencia Then
                    ' Runs after the delete, so the database check below sees only rows that were
                    ' not captured. A duplicate inside the request itself is caught first by this
                    ' grouping.
                    Dim repetido = renglones.GroupBy(Function(x) x.EmpleadoId.Value).FirstOrDefault(Function(g) g.Count() > 1)
                    If repetido IsNot Nothing Then
                        Throw New ArgumentException($"{trab(repetido.Key).Nombre} está dos veces en la lista del {FormatoPos.Fecha(fecha)}.")
                    End If
                    If ids.Length > 0 Then
                        ' LIMIT 1 is enough because the name only feeds the error message.
                        Using cmd As New NpgsqlCommand("SELECT COALESCE(trabajador, '') FROM agr_asistencias WHERE empresa_id = @empresa AND fecha = @f AND empleado_id = ANY(@ids) LIMIT 1", cn, tx)
                            cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                            cmd.Parameters.AddWithValue("@ids", ids)
                            cmd.Parameters.Add(New NpgsqlParameter("@f", NpgsqlDbType.Date) With {.Value = fecha.Date})
                            Dim ya = cmd.ExecuteScalar()
                            If ya IsNot Nothing Then Throw New InvalidOperationException($"{CStr(ya)} ya tiene asistencia del {FormatoPos.Fecha(fecha)} (importada de AgrOnline).")
                        End Using
                    End If
                End If

                Dim n = RenglonCaptura
                For Each x In renglones
                    ' The earlier existence check guarantees every id is present in trab.
                    Dim p = trab(x.EmpleadoId.Value)
                    Dim q As String = If(t = Destajo,
                        "INSERT INTO agr_destajos (empresa_id, fecha, renglon, empleado_id, numero, trabajador, puesto, area, rancho, labor, cantidad, importe, atipico, origen, usuario)
VALUES (@empresa, @f, @n, @e, @num, @tr, @pu, @ar, @ra, @la, @c, @i, @at, 'captura', @u)",
                        "INSERT INTO agr_asistencias (empresa_id, fecha, renglon, empleado_id, numero, trabajador, puesto, area, rancho, hora, origen, usuario)
VALUES (@empresa, @f, @n, @e, @num, @tr, @pu, @ar, @ra, @ho, 'captura', @u)")
                    Using cmd As New NpgsqlCommand(q, cn, tx)
                        cmd.Parameters.AddWithValue("@empresa", Sesion.EmpresaActivaId)
                        cmd.Parameters.Add(New NpgsqlParameter("@f", NpgsqlDbType.Date) With {.Value = fecha.Date})
                        cmd.Parameters.AddWithValue("@n", n)
                        cmd.Parameters.AddWithValue("@e", p.Id)
                        ' Number and name always come from the employee record, not the request.
                        ' Puesto comes from the request unless it is blank.
                        cmd.Parameters.AddWithValue("@num", Corta(p.Numero, 10))
                        cmd.Parameters.AddWithValue("@tr", Corta(p.Nombre, 150))
                        cmd.Parameters.AddWithValue("@pu", Corta(If(String.IsNullOrWhiteSpace(x.Puesto), p.Puesto, x.Puesto), 80))
                        cmd.Parameters.AddWithValue("@ar", Corta(x.Area, 80))
                        cmd.Parameters.AddWithValue("@ra", Corta(x.Rancho, 120))
                        cmd.Parameters.AddWithValue("@u", If(usuario, ""))
                        If t = Destajo Then
                            ' A positive rate overrides the sent amount: 12.5 at 3.333 gives
                            ' 41.6625, rounded to 41.66. With a rate of zero, the request's
                            ' Importe is stored as is.
                            Dim importe = If(x.Tarifa > 0, Math.Round(x.Cantidad * x.Tarifa, 2), x.Importe)
                            ' Trimming and uppercasing make case variants count as one labor in
                            ' the Catalogos grouping.
                            cmd.Parameters.AddWithValue("@la", Corta(x.Labor.Trim().ToUpperInvariant(), 120))
                            cmd.Parameters.AddWithValue("@c", x.Cantidad)
                            cmd.Parameters.AddWithValue("@i", importe)
                            ' A row is atypical only above TopeAtipico and when the worker's name
                            ' does not start with CUADRILLA. For example, 60000 for "Cuadrilla
                            ' Norte" stays normal, because the name is uppercased before the
                            ' comparison.
                            cmd.Parameters.AddWithValue("@at", (importe > TopeAtipico AndAlso Not p.Nombre.Trim().ToUpperInvariant().StartsWith("CUADRILLA")))
                        Else
                            ' A blank hora takes the current local time in invariant 12-hour form,
                            ' such as "07:05AM", which fits within 10 characters.
                            cmd.Parameters.AddWithValue("@ho", Corta(If(String.IsNullOrWhiteSpace(x.Hora), Date.Now.ToString("hh:mmtt", System.Globalization.CultureInfo.InvariantCulture), x.Hora), 10))
                        End If
                        cmd.ExecuteNonQuery()
                    End Using
                    n += 1
                Next

                ' Reloading before Commit returns the saved captures together with the imported
                ' rows, as seen inside this same transaction.
                Dim resultado = ObtenerDia(cn, tx, t, fecha)
                tx.Commit()
                Return resultado
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Trims the text, returns DBNull when it is empty, and cuts it to n characters. For example, "
    ''' abcd  " with n = 2 gives "ab".
    ''' </summary>
    Private Function Corta(s As String, n As Integer) As Object
        Dim t = (If(s, "")).Trim()
        If t = "" Then Return DBNull.Value
        Return If(t.Length > n, t.Substring(0, n), t)
    End Function

    ' ===================== DTOs =====================

    Public Class RenglonManoObraDTO
        Public Property Id As Integer
        Public Property EmpleadoId As Integer?
        Public Property Numero As String = ""
        Public Property Trabajador As String = ""
        Public Property Puesto As String = ""
        Public Property Area As String = ""
        Public Property Rancho As String = ""
        ''' <summary>Hora de ingreso (solo asistencias).</summary>
        Public Property Hora As String = ""
        ''' <summary>Producto comercial (solo destajos).</summary>
        Public Property Labor As String = ""
        Public Property Cantidad As Decimal
        Public Property Tarifa As Decimal
        Public Property Importe As Decimal
        ''' <summary>
        ''' Set on save when the amount exceeds TopeAtipico. Atypical amounts are kept out of the
        ''' day totals.
        ''' </summary>
        Public Property Atipico As Boolean
        ''' <summary>True si lo capturó el POS; False si vino traído de AgrOnline.</summary>
        Public Property Capturado As Boolean
    End Class

    ''' <summary>
    ''' A day as returned by ObtenerDia, with its totals computed from Renglones in memory.
    ''' </summary>
    Public Class DiaManoObraDTO
        Public Property Tipo As String = Asistencia
        Public Property Fecha As Date
        Public Property Renglones As New List(Of RenglonManoObraDTO)
        Public Property Trabajadores As Integer
        Public Property Importados As Integer
        Public Property Capturados As Integer
        Public Property Cantidad As Decimal
        Public Property Importe As Decimal
        Public Property ImporteAtipico As Decimal
    End Class

    Public Class TrabajadorCampoDTO
        Public Property Id As Integer
        Public Property Numero As String = ""
        Public Property Nombre As String = ""
        Public Property Puesto As String = ""
        Public Property Area As String = ""
        Public Property Rancho As String = ""
    End Class

    Public Class LaborCampoDTO
        Public Property Nombre As String = ""
        ''' <summary>
        ''' This is 0 when the labor has no non-atypical row with a positive quantity.
        ''' </summary>
        Public Property Tarifa As Decimal
        Public Property Veces As Integer
    End Class

    ''' <summary>
    ''' Filled by Catalogos: workers sorted by name, labors by use and ranches by last use.
    ''' </summary>
    Public Class CatalogosManoObraDTO
        Public Property Trabajadores As New List(Of TrabajadorCampoDTO)
        Public Property Labores As New List(Of LaborCampoDTO)
        Public Property Ranchos As New List(Of String)
    End Class

    ''' <summary>
    ''' The complete set of POS rows for the day. Any captured row left out of it is deleted by
    ''' GuardarDia.
    ''' </summary>
    Public Class GuardarDiaRequest
        Public Property Renglones As New List(Of RenglonManoObraDTO)
    End Class

End Module
