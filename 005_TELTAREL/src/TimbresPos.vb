' Keeps a per-RFC stamp balance that the remote portal owns, with a local copy in
' fis_timbres_cache so stamping can still be decided offline. Autorizar is called before each
' stamping and RegistrarConsumo after it. Each spent stamp becomes a row in the
' fis_timbres_consumo queue, and EnviarPendientes posts those rows through Llamar. Every 200
' answer from the portal refreshes the cache through GuardarCache. With no answer, SaldoSinPortal
' rebuilds a balance from the cache minus the unreported rows. Resumen and Lotes build display
' tables from the portal, while Consumo and ConsumoMensual read only the local queue; all of them
' share one HttpClient and one send lock.
Imports System.Data.Common
Imports System.Net.Http
Imports System.Text.Json
Imports Npgsql
Imports NpgsqlTypes

''' <summary>Control de timbres del programa: saber cuantos timbres le quedan a cada empresa.
''' El PORTAL lleva las compras y el saldo de cada RFC. El programa PIDE al portal lo que le
''' queda a un RFC y GUARDA ese saldo para decidir sin conexion al timbrar.
'''
''' Las empresas de prueba NO descuentan: timbran en modo PRUEBAS (sin valor fiscal).
'''
''' Los timbres que no llegaron al portal entran a la cola del programa
''' (fis_timbres_consumo, reportado=false) y se reportan solos al reconectar o al abrir el
''' modulo; cada uno lleva su intento (intento_id) y la clave del documento (documento_id).</summary>
Public Module TimbresPos

    ''' <summary>
    ''' Operation names and outcome labels stored in the operacion and resultado columns.
    ''' ConsumoMensual filters on the literal texts TIMBRADO and RECHAZADO, so those two constants
    ''' must keep exactly these values.
    ''' </summary>
    Public Const OpFactura As String = "FACTURA"
    Public Const OpNomina As String = "NOMINA"
    Public Const OpValidacionRfc As String = "VALIDACION_RFC"
    Public Const ResTimbrado As String = "TIMBRADO"
    Public Const ResRechazado As String = "RECHAZADO"
    Public Const ResDudoso As String = "DUDOSO"
    Public Const ResPrueba As String = "PRUEBA"

    ''' <summary>
    ''' One client is shared by every portal call. A request that takes longer than 10 seconds
    ''' throws, and Llamar turns that into state 0.
    ''' </summary>
    Private ReadOnly http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(10)}
    ''' <summary>
    ''' Serializes EnviarPendientes within this process. Two callers therefore cannot read the same
    ''' unreported rows and post them twice at the same time.
    ''' </summary>
    Private ReadOnly candadoEnvio As New Object

    ''' <summary>
    ''' Result of an authorization check. A new instance means allowed with no message, so any path
    ''' that returns it untouched allows stamping.
    ''' </summary>
    Public Class AutorizacionTimbres
        ''' <summary>Si se puede timbrar.</summary>
        Public Property Permitido As Boolean = True
        ''' <summary>Razon de la negativa, si la hay.</summary>
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>
    ''' Estado 0 means there was no answer at all: no base series, a network failure, an exception
    ''' or a timeout. Any other value is the HTTP status, and Cuerpo holds the response text.
    ''' </summary>
    Private Structure RespuestaPortal
        Public Estado As Integer
        Public Cuerpo As String
    End Structure

    ''' <summary>Gasta folio del portal el envio que el PAC timbro (200 a 299) o que el PAC
    ''' RECHAZO (400 a 499). Quedan fuera el 401 y el 403 (llave o autorizacion del portal),
    ''' el 429 (tope) y lo que no trae respuesta (cero o mas de 499).</summary>
    Public Function GastaFolio(httpStatus As Integer) As Boolean
        ' Example: 201 gives True; 401, 403 and 429 give False; 404 gives True; 500 or 0 gives
        ' False.
        If httpStatus >= 200 AndAlso httpStatus < 300 Then Return True
        Select Case httpStatus
            Case 401, 403, 429 : Return False
        End Select
        Return httpStatus >= 400 AndAlso httpStatus < 500
    End Function

    ''' <summary>Modo PRODUCCION (timbra de a de veras) o PRUEBA.</summary>
    Public Function EsProduccion(modo As String) As Boolean
        ' Any other text counts as test mode, including null or PRUEBA.
        Return String.Equals(modo, "PRODUCCION", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Empresa de la cuenta cuyo RFC es el dado (0 si no se identifica).</summary>
    Public Function EmpresaDeRfc(rfc As String) As Integer
        ' Both sides are trimmed and uppercased in SQL. When several companies share an RFC, the
        ' lowest id wins. Blank input, no match or a database error all give 0.
        If String.IsNullOrWhiteSpace(rfc) Then Return 0
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT id FROM tes_empresas WHERE UPPER(TRIM(rfc))=UPPER(TRIM(@r)) ORDER BY id LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@r", rfc)
                    Dim v = cmd.ExecuteScalar()
                    Return If(v Is Nothing OrElse v Is DBNull.Value, 0, Convert.ToInt32(v))
                End Using
            End Using
        Catch ex As Exception
            Serilog.Log.Warning(ex, "No se pudo resolver la empresa del RFC para el control de timbres")
            Return 0
        End Try
    End Function

    ''' <summary>RFC con el que la empresa factura y al que el portal le cuenta sus compras y su
    ''' saldo. Viene de tes_empresas.rfc.</summary>
    Public Function RfcDeEmpresa(empresaId As Integer) As String
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT COALESCE(rfc,'') FROM tes_empresas WHERE id=@e", cn)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    Dim v = cmd.ExecuteScalar()
                    ' Trimmed and uppercased into the same form NormalizarRfc produces, so the
                    ' result can be used directly as a cache key.
                    Return If(v Is Nothing OrElse v Is DBNull.Value, "", Convert.ToString(v).Trim().ToUpperInvariant())
                End Using
            End Using
        Catch ex As Exception
            Serilog.Log.Warning(ex, "No se pudo leer el RFC de la empresa para el control de timbres")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Canonical RFC form used as the cache key and in the queue lookups; null becomes an empty
    ''' string.
    ''' </summary>
    Private Function NormalizarRfc(rfc As String) As String
        Return If(rfc, "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>Recorta el mensaje para que quepa en un campo corto.</summary>
    Private Function Recortar(texto As String, max As Integer) As String
        ' Line breaks become spaces before trimming and cutting, so a multi-line portal message is
        ' stored as a single line. texto must not be null.
        Dim t = texto.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        Return If(t.Length > max, t.Substring(0, max), t)
    End Function

    ''' <summary>Llamada al portal. La serie base del programa y la identidad de su maquina van
    ''' dentro del mensaje. NO tira excepcion: sin serie, sin conexion o ante cualquier error
    ''' regresa estado 0, y cada quien decide con lo que trae.</summary>
    Private Function Llamar(ruta As String, datos As Dictionary(Of String, Object)) As RespuestaPortal
        Try
            Dim serieBase As String
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                serieBase = LicenciaActivacionPos.SerieBase(cn)
            End Using
            ' Without a base series nothing is sent, and the caller sees the same state 0 as a
            ' network failure.
            If serieBase = "" Then Return New RespuestaPortal With {.Estado = 0}
            ' The caller's dictionary is changed in place: these two entries are added before it
            ' is serialized.
            datos("Serie") = serieBase
            datos("Instalacion") = LicenciaSeguridad.ObtenerIdEquipo()
            Dim cont As New StringContent(JsonSerializer.Serialize(datos), Text.Encoding.UTF8, "application/json")
            Dim portal = Environment.GetEnvironmentVariable("TELTAREL_PORTAL_TIMBRES")
            If String.IsNullOrWhiteSpace(portal) Then portal = "https://portal-timbres.example"
            ' Blocks the calling thread until the response arrives. Any HTTP status, including
            ' error codes, is returned rather than thrown; only transport failures and timeouts
            ' reach the Catch.
            Using r = http.PostAsync(portal.TrimEnd("/"c) & ruta, cont).GetAwaiter().GetResult()
                Return New RespuestaPortal With {.Estado = CInt(r.StatusCode), .Cuerpo = r.Content.ReadAsStringAsync().GetAwaiter().GetResult()}
            End Using
        Catch ex As Exception
            Serilog.Log.Information("Portal de timbres sin respuesta ({Ruta}): {Motivo}", ruta, ex.Message)
            Return New RespuestaPortal With {.Estado = 0}
        End Try
    End Function

    ''' <summary>
    ''' Case-insensitive lookup of a property on a JSON object, returning the first name that
    ''' matches. Gives Nothing when the property is absent or el is not an object. The helpers below
    ''' build on it and fall back to 0, an empty string, False or Nothing when a field is missing or
    ''' of the wrong JSON kind.
    ''' </summary>
    Private Function Prop(el As JsonElement, nombre As String) As JsonElement?
        If el.ValueKind <> JsonValueKind.Object Then Return Nothing
        For Each p In el.EnumerateObject()
            If String.Equals(p.Name, nombre, StringComparison.OrdinalIgnoreCase) Then Return p.Value
        Next
        Return Nothing
    End Function
    Private Function Entero(el As JsonElement, nombre As String) As Integer
        Dim v = Prop(el, nombre)
        Return If(v.HasValue AndAlso v.Value.ValueKind = JsonValueKind.Number, v.Value.GetInt32(), 0)
    End Function
    Private Function Texto(el As JsonElement, nombre As String) As String
        Dim v = Prop(el, nombre)
        Return If(v.HasValue AndAlso v.Value.ValueKind = JsonValueKind.String, v.Value.GetString(), "")
    End Function
    Private Function Logico(el As JsonElement, nombre As String) As Boolean
        Dim v = Prop(el, nombre)
        Return v.HasValue AndAlso v.Value.ValueKind = JsonValueKind.True
    End Function
    ''' <summary>
    ''' Parsed with the invariant culture, so portal dates read the same whatever the machine's
    ''' regional settings; text that cannot be parsed gives Nothing.
    ''' </summary>
    Private Function Fecha(el As JsonElement, nombre As String) As Date?
        Dim t = Texto(el, nombre)
        Dim f As Date
        Return If(t <> "" AndAlso Date.TryParse(t, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, f), New Date?(f), Nothing)
    End Function

    ''' <summary>Guarda el saldo que el portal acaba de regresar del RFC. Si no regresa la fecha
    ''' pero trae las COMPRAS, el vencimiento es el de la compra con saldo que vence antes. Si
    ''' trae compras y ninguna tiene saldo, el vencimiento se borra; si no trae fecha ni compras,
    ''' se conserva el guardado.</summary>
    Private Sub GuardarCache(rfc As String, controlActivo As Boolean, disponibles As Integer, vence As Date?,
                             Optional comprados As Integer? = Nothing, Optional consumidos As Integer? = Nothing,
                             Optional vencidos As Integer? = Nothing, Optional nivel As String = Nothing,
                             Optional alerta As String = Nothing, Optional vigentes As String = Nothing)
        ' Example: lots with 0 left due day 5 and 4 left due day 20 give vence day 20. If every
        ' lot has 0 left, vence stays Nothing; because vigentes was given, the SQL below then
        ' clears the stored date.
        If vigentes IsNot Nothing AndAlso vence Is Nothing Then
            Dim lista = LeerVigentes(vigentes).Where(Function(l) l.Restan > 0).ToList()
            If lista.Count > 0 Then vence = lista.Min(Function(l) l.Vence)
        End If
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' Upsert keyed by rfc. control_activo and disponibles are always overwritten.
                ' Every other column keeps its stored value when its parameter is null, and the
                ' insert branch fills those with 0 or OK. vence is replaced whenever either vence
                ' or vigentes is given, even by null.
                Using cmd As New NpgsqlCommand("INSERT INTO fis_timbres_cache (rfc, control_activo, comprados, consumidos, disponibles, vencidos, vence, nivel, alerta, vigentes, actualizado) VALUES (@r,@a,COALESCE(@c,0),COALESCE(@s,0),@d,COALESCE(@x,0),@v,COALESCE(@n,'OK'),@l,@g,CURRENT_TIMESTAMP) ON CONFLICT (rfc) DO UPDATE SET control_activo=EXCLUDED.control_activo, disponibles=EXCLUDED.disponibles, vence=CASE WHEN @v IS NOT NULL OR @g IS NOT NULL THEN @v ELSE fis_timbres_cache.vence END, comprados=COALESCE(@c, fis_timbres_cache.comprados), consumidos=COALESCE(@s, fis_timbres_cache.consumidos), vencidos=COALESCE(@x, fis_timbres_cache.vencidos), nivel=COALESCE(@n, fis_timbres_cache.nivel), alerta=COALESCE(@l, fis_timbres_cache.alerta), vigentes=COALESCE(@g, fis_timbres_cache.vigentes), actualizado=CURRENT_TIMESTAMP", cn)
                    cmd.Parameters.AddWithValue("@r", rfc)
                    cmd.Parameters.AddWithValue("@a", controlActivo)
                    cmd.Parameters.AddWithValue("@c", If(comprados.HasValue, CType(comprados.Value, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@s", If(consumidos.HasValue, CType(consumidos.Value, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@d", disponibles)
                    cmd.Parameters.AddWithValue("@x", If(vencidos.HasValue, CType(vencidos.Value, Object), DBNull.Value))
                    ' Only the date part is stored.
                    cmd.Parameters.AddWithValue("@v", If(vence.HasValue, CType(vence.Value.Date, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@n", If(nivel IsNot Nothing, CType(nivel, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@l", If(alerta IsNot Nothing, CType(alerta, Object), DBNull.Value))
                    cmd.Parameters.Add("@g", NpgsqlDbType.Text).Value = If(vigentes IsNot Nothing, CType(vigentes, Object), DBNull.Value)
                    ' Explicit types for the parameters that may hold DBNull, since a null value
                    ' alone gives the database no type to use inside COALESCE and IS NOT NULL.
                    cmd.Parameters("@c").NpgsqlDbType = NpgsqlDbType.Integer
                    cmd.Parameters("@s").NpgsqlDbType = NpgsqlDbType.Integer
                    cmd.Parameters("@x").NpgsqlDbType = NpgsqlDbType.Integer
                    cmd.Parameters("@v").NpgsqlDbType = NpgsqlDbType.Date
                    cmd.Parameters("@n").NpgsqlDbType = NpgsqlDbType.Varchar
                    cmd.Parameters("@l").NpgsqlDbType = NpgsqlDbType.Varchar
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ' A cache failure is only logged; the caller still acts on the portal answer it
            ' already has.
            Serilog.Log.Warning(ex, "No se pudo guardar el saldo de timbres en el cache")
        End Try
    End Sub

    ''' <summary>Compras vigentes del RFC tal como las manda el portal (arreglo crudo, para
    ''' guardarlas en el cache).</summary>
    Private Function VigentesDe(el As JsonElement) As String
        ' Returns the raw JSON array text. A missing or non-array field gives Nothing, which makes
        ' GuardarCache keep the stored list and date.
        Dim v = Prop(el, "vigentes")
        Return If(v.HasValue AndAlso v.Value.ValueKind = JsonValueKind.Array, v.Value.GetRawText(), Nothing)
    End Function

    ''' <summary>Lee las compras guardadas (la que vence mas temprano primero).</summary>
    Private Function LeerVigentes(json As String) As List(Of (Vence As Date, Restan As Integer))
        Dim lista As New List(Of (Vence As Date, Restan As Integer))()
        ' Null or blank text gives an empty list. Entries whose vence cannot be parsed are
        ' dropped, and a missing restan counts as 0.
        If String.IsNullOrWhiteSpace(json) Then Return lista
        Try
            Using doc = JsonDocument.Parse(json)
                If doc.RootElement.ValueKind <> JsonValueKind.Array Then Return lista
                For Each l In doc.RootElement.EnumerateArray()
                    Dim v = Fecha(l, "vence")
                    If v.HasValue Then lista.Add((v.Value.Date, Entero(l, "restan")))
                Next
            End Using
        Catch ex As JsonException
            Serilog.Log.Warning(ex, "Control de timbres: las compras guardadas no se pudieron leer")
        End Try
        ' Sorting by due date is what lets SaldoSinPortal charge the earliest-expiring lots first.
        Return lista.OrderBy(Function(l) l.Vence).ToList()
    End Function

    ''' <summary>Saldo calculado con el cache, sin consultar al portal.
    ''' - Sin cache: regresa Nothing.
    ''' - Control apagado: ControlActivo en falso, sin restriccion.
    ''' - Sin compras guardadas: al saldo se le resta lo que sigue sin reportar; si el
    '''   vencimiento ya paso, todo lo que quedaba se cuenta como vencido.
    ''' - Con compras guardadas: cada consumo sin reportar se resta de las compras que vencen
    '''   en o despues de su fecha; las compras ya vencidas no se acreditan y se regresan como
    '''   vencidos.</summary>
    Private Function SaldoSinPortal(cn As NpgsqlConnection, rfc As String) As (ControlActivo As Boolean, Saldo As Integer, Vence As Date?, Vencidos As Integer)?
        Dim controlActivo As Boolean
        Dim disponibles As Integer
        Dim vence As Date? = Nothing
        Dim vigentes As String = Nothing
        Using cmd As New NpgsqlCommand("SELECT control_activo, disponibles, vence, vigentes FROM fis_timbres_cache WHERE rfc=@r", cn)
            cmd.Parameters.AddWithValue("@r", rfc)
            Using rd = cmd.ExecuteReader()
                ' No cached row means the portal has not answered for this RFC yet, and
                ' DecidirSinPortal then allows stamping.
                If Not rd.Read() Then Return Nothing
                controlActivo = rd.GetBoolean(0)
                disponibles = rd.GetInt32(1)
                If Not rd.IsDBNull(2) Then vence = rd.GetDateTime(2)
                If Not rd.IsDBNull(3) Then vigentes = rd.GetString(3)
            End Using
        End Using
        ' With control off, the cached balance is returned unchanged: nothing is subtracted and
        ' nothing expires.
        If Not controlActivo Then Return (False, disponibles, vence, 0)
        Dim pendientes As New List(Of (Al As Date, Cant As Integer))()
        ' Reads only rows still waiting to be reported that spent a stamp, since the cached portal
        ' balance does not include them yet. They are ordered by date so older use is charged
        ' first.
        Using cmd As New NpgsqlCommand("SELECT fecha, cantidad FROM fis_timbres_consumo WHERE NOT reportado AND cantidad>0 AND UPPER(rfc)=@r ORDER BY fecha, id", cn)
            cmd.Parameters.AddWithValue("@r", rfc)
            Using rd = cmd.ExecuteReader()
                Do While rd.Read()
                    pendientes.Add((rd.GetDateTime(0).Date, rd.GetInt32(1)))
                Loop
            End Using
        End Using
        If vigentes Is Nothing Then
            ' Example: disponibles 20 with pending rows of 3 and 2 gives 15. If the stored vence
            ' is before today, the result is saldo 0 with those 15 counted as expired.
            Dim porReportar = disponibles - pendientes.Sum(Function(p) p.Cant)
            If vence.HasValue AndAlso vence.Value.Date < Date.Today Then
                Return (True, 0, vence, Math.Max(0, porReportar))
            End If
            Return (True, Math.Max(0, porReportar), vence, 0)
        End If
        Dim lista = LeerVigentes(vigentes)
        Dim fechas = lista.Select(Function(l) l.Vence).ToArray()
        Dim restan = lista.Select(Function(l) l.Restan).ToArray()
        ' Each pending use is charged against lots with stamps left that were still valid on the
        ' day it happened, earliest due first. Any part that finds no such lot is not charged
        ' anywhere.
        For Each p In pendientes
            Dim sinReportar = p.Cant
            For i = 0 To restan.Length - 1
                If sinReportar = 0 Then Exit For
                ' A lot due before the use's date could not have served it, so the lot is skipped
                ' for that use.
                If fechas(i) >= p.Al AndAlso restan(i) > 0 Then
                    Dim r = Math.Min(sinReportar, restan(i))
                    restan(i) -= r
                    sinReportar -= r
                End If
            Next
        Next
        Dim hoy = Date.Today
        Dim acreditados As Integer = 0
        Dim perdidos As Integer = 0
        Dim proximoVence As Date? = Nothing
        ' Example: lots of 5 due day 10 and 10 due day 30, with a pending use of 3 on day 15,
        ' leave 5 and 7. Checked on day 20, that gives saldo 7, 5 expired, and next due date day
        ' 30.
        For i = 0 To restan.Length - 1
            If fechas(i) < hoy Then
                perdidos += restan(i)
            Else
                acreditados += restan(i)
                ' Because the list is sorted, the first in-date lot with stamps left gives the
                ' next due date.
                If restan(i) > 0 AndAlso Not proximoVence.HasValue Then proximoVence = fechas(i)
            End If
        Next
        Return (True, acreditados, proximoVence, perdidos)
    End Function

    ''' <summary>Lo que sigue en la cola sin reportar del RFC.</summary>
    Private Function Pendientes(cn As NpgsqlConnection, rfc As String) As Integer
        ' Same filter as the pending rows in SaldoSinPortal; rfc must already be uppercased to
        ' match.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(SUM(cantidad),0) FROM fis_timbres_consumo WHERE NOT reportado AND cantidad>0 AND UPPER(rfc)=@r", cn)
            cmd.Parameters.AddWithValue("@r", rfc)
            Return Convert.ToInt32(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Pregunta ANTES de cada timbrado si la empresa todavia puede timbrar con ese RFC.
    ''' Primero reporta la cola pendiente; con respuesta del portal guarda el saldo en el cache, y
    ''' sin ella decide con el ultimo saldo guardado. En pruebas o sin RFC siempre se permite.</summary>
    Public Function Autorizar(rfc As String, enProduccion As Boolean, Optional operacion As String = OpFactura) As AutorizacionTimbres
        Dim r As New AutorizacionTimbres()
        rfc = NormalizarRfc(rfc)
        ' Test mode and an empty RFC skip both the portal and the queue.
        If Not enProduccion OrElse rfc = "" Then Return r
        Try
            ' Queued use is reported first so the portal's answer already counts it.
            EnviarPendientes()
            Dim resp = Llamar("/api/timbres/autorizar", New Dictionary(Of String, Object) From {{"Rfc", rfc}, {"Operacion", operacion}})
            ' Only 200 counts as an answer. Any other status, including a refusal code, falls back
            ' to the cache.
            If resp.Estado = 200 Then
                Using doc = JsonDocument.Parse(resp.Cuerpo)
                    Dim el = doc.RootElement
                    Dim permitido = Logico(el, "permitido")
                    ' The cache is written before the decision is returned, so a later offline
                    ' check starts from this answer.
                    GuardarCache(rfc, Logico(el, "controlActivo"), Entero(el, "disponibles"), Fecha(el, "vence"),
                                 vigentes:=VigentesDe(el))
                    r.Permitido = permitido
                    If permitido Then Return r
                    Dim m = Texto(el, "mensaje")
                    r.Mensaje = If(m <> "", m, "Sin timbres disponibles. Registra la compra en el portal antes de timbrar.")
                    Return r
                End Using
            End If
            ' The status is passed on only for the log message.
            Return DecidirSinPortal(rfc, resp.Estado)
        Catch ex As Exception
            Serilog.Log.Warning(ex, "Control de timbres: no se pudo autorizar; se decide con el cache")
            Return DecidirSinPortal(rfc, 0)
        End Try
    End Function

    ''' <summary>
    ''' Offline decision. It denies only when a cached row exists, control is on, and the computed
    ''' balance is 0 or less. Without a cache row, or when the database read fails, the default
    ''' allowed result is returned.
    ''' </summary>
    Private Function DecidirSinPortal(rfc As String, estado As Integer) As AutorizacionTimbres
        Dim r As New AutorizacionTimbres()
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Dim s = SaldoSinPortal(cn, rfc)
                If s.HasValue AndAlso s.Value.ControlActivo AndAlso s.Value.Saldo <= 0 Then
                    r.Permitido = False
                    ' The message mentions expired stamps when some lot lapsed unused; otherwise
                    ' it gives the plain out-of-stamps text.
                    r.Mensaje = If(s.Value.Vencidos > 0,
                        $"Sin timbres disponibles: {s.Value.Vencidos:N0} vencieron sin usarse. Sin conexión con el portal para confirmar otra compra.",
                        "Sin timbres disponibles (según la última consulta al portal). Registra la compra en el portal antes de timbrar.")
                End If
            End Using
        Catch ex As Exception
            Serilog.Log.Warning(ex, "Control de timbres: no se pudo leer el cache ({Estado})", estado)
        End Try
        Return r
    End Function

    ''' <summary>Anota un consumo en la cola y, si gasto folio, reporta la cola al portal.
    ''' httpStatus 0 = no se supo la respuesta (DUDOSO, no descuenta). Las pruebas no descuentan.
    ''' Si no viene la empresa se busca por el RFC, y si no viene el RFC se toma el de la empresa.</summary>
    Public Sub RegistrarConsumo(empresaId As Integer, rfc As String, operacion As String, enProduccion As Boolean, httpStatus As Integer, mensaje As String, Optional documentoId As Long = 0)
        ' Declared outside Try so the send after the Try block can still see it.
        Dim cantidad As Integer
        Try
            Dim resultado As String
            ' Test mode gives PRUEBA and status 0 gives DUDOSO. A status GastaFolio accepts gives
            ' TIMBRADO for 2xx or RECHAZADO otherwise, and spends one stamp. Anything else, such
            ' as 401, 403, 429 or 5xx, gives DUDOSO and spends nothing.
            If Not enProduccion Then
                resultado = ResPrueba
                cantidad = 0
            ElseIf httpStatus = 0 Then
                resultado = ResDudoso
                cantidad = 0
            ElseIf GastaFolio(httpStatus) Then
                resultado = If(httpStatus >= 200 AndAlso httpStatus < 300, ResTimbrado, ResRechazado)
                cantidad = 1
            Else
                resultado = ResDudoso
                cantidad = 0
            End If
            ' The company lookup uses the raw RFC. The SQL trims and uppercases it anyway, so
            ' running this before normalization does not change the match.
            If empresaId <= 0 Then empresaId = EmpresaDeRfc(rfc)
            rfc = NormalizarRfc(rfc)
            ' Sin RFC capturado se toma el de la empresa.
            If rfc = "" AndAlso empresaId > 0 Then rfc = RfcDeEmpresa(empresaId)
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("INSERT INTO fis_timbres_consumo (empresa_id, rfc, operacion, resultado, cantidad, documento_id, http_status, mensaje, usuario_id, intento_id, reportado) VALUES (@e,@rfc,@o,@r,@c,@d,@h,@m,@u,@i,@rep)", cn)
                    ' Zero or missing values are stored as NULL. A row left without an RFC is
                    ' never picked up by EnviarPendientes.
                    cmd.Parameters.AddWithValue("@e", If(empresaId > 0, CType(empresaId, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@rfc", If(rfc = "", CType(DBNull.Value, Object), rfc))
                    cmd.Parameters.AddWithValue("@o", operacion)
                    cmd.Parameters.AddWithValue("@r", resultado)
                    cmd.Parameters.AddWithValue("@c", cantidad)
                    cmd.Parameters.AddWithValue("@d", If(documentoId > 0, CType(documentoId, Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@h", If(httpStatus > 0, CType(httpStatus, Object), DBNull.Value))
                    ' Messages are flattened and cut to 300 characters.
                    cmd.Parameters.AddWithValue("@m", If(Not String.IsNullOrWhiteSpace(mensaje), CType(Recortar(mensaje, 300), Object), DBNull.Value))
                    cmd.Parameters.AddWithValue("@u", If(Sesion.UsuarioActualID > 0, CType(Sesion.UsuarioActualID, Object), DBNull.Value))
                    ' A fresh id for this attempt, generated once at insert. Every later resend of
                    ' the same row carries the same value.
                    cmd.Parameters.AddWithValue("@i", Guid.NewGuid().ToString("N"))
                    ' Rows that spent nothing are stored as already reported, so they never enter
                    ' the queue or reduce the offline balance.
                    cmd.Parameters.AddWithValue("@rep", cantidad = 0)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Serilog.Log.Warning(ex, "No se pudo anotar el consumo de un timbre ({Operacion}, HTTP {Http})", operacion, httpStatus)
            ' If the row could not be written, nothing is sent.
            Return
        End Try
        ' Only a stamp actually spent triggers a send.
        If cantidad > 0 Then EnviarPendientes()
    End Sub

    ''' <summary>Reporta al portal los consumos de la cola que siguen sin reportar (de 50 en 50,
    ''' en orden). Se detiene al primer envio que no llega; el que el portal rechaza (400) se
    ''' marca como reportado para no repetirlo.</summary>
    Public Sub EnviarPendientes()
        SyncLock candadoEnvio
            Try
                Dim cola As New List(Of (Id As Long, Rfc As String, Operacion As String, Resultado As String, Cantidad As Integer, Http As Integer, Mensaje As String, Documento As String, Intento As String, Al As Date))()
                Using cn = Conexion.ObtenerConexion()
                    cn.Open()
                    ' Takes at most the 50 oldest rows by id per call; rows without an RFC or
                    ' attempt id are never sent. The rest wait for the next call, which Autorizar,
                    ' RegistrarConsumo and Resumen all make.
                    Using cmd As New NpgsqlCommand("SELECT id, rfc, operacion, resultado, cantidad, COALESCE(http_status,0), COALESCE(mensaje,''), COALESCE(documento_id::text,''), intento_id, fecha FROM fis_timbres_consumo WHERE NOT reportado AND cantidad>0 AND rfc IS NOT NULL AND intento_id IS NOT NULL ORDER BY id LIMIT 50", cn)
                        Using rd = cmd.ExecuteReader()
                            Do While rd.Read()
                                cola.Add((rd.GetInt64(0), rd.GetString(1), rd.GetString(2), rd.GetString(3), rd.GetInt32(4), rd.GetInt32(5), rd.GetString(6), rd.GetString(7), rd.GetString(8), rd.GetDateTime(9)))
                            Loop
                        End Using
                    End Using
                End Using
                ' The batch is fully read and its connection closed before the first post.
                For Each c In cola
                    Dim datos As New Dictionary(Of String, Object) From {
                        {"Rfc", c.Rfc}, {"Operacion", c.Operacion}, {"Resultado", c.Resultado}, {"Cantidad", c.Cantidad},
                        {"HttpStatus", If(c.Http > 0, CType(c.Http, Object), Nothing)}, {"Mensaje", c.Mensaje},
                        {"DocumentoRef", c.Documento}, {"IntentoId", c.Intento},
                        {"Fecha", c.Al.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture)}}
                    Dim resp = Llamar("/api/timbres/consumo", datos)
                    ' A send with no answer, or with any status other than 200 or 400, stops the
                    ' batch. That row and all later ones stay unreported, so their order is kept
                    ' for the next attempt.
                    If resp.Estado <> 200 AndAlso resp.Estado <> 400 Then Exit For
                    If resp.Estado = 400 Then
                        Serilog.Log.Warning("El portal de timbres rechazo el consumo {Id}: {Cuerpo}", c.Id, resp.Cuerpo)
                    End If
                    ' Marked as reported for both 200 and 400. A 400 is logged with its body and
                    ' never retried.
                    Using cn = Conexion.ObtenerConexion()
                        cn.Open()
                        Using cmd As New NpgsqlCommand("UPDATE fis_timbres_consumo SET reportado=TRUE WHERE id=@i", cn)
                            cmd.Parameters.AddWithValue("@i", c.Id)
                            cmd.ExecuteNonQuery()
                        End Using
                    End Using
                    If resp.Estado = 200 Then
                        Using doc = JsonDocument.Parse(resp.Cuerpo)
                            ' This answer carries no due date, so vence is passed as Nothing. The
                            ' stored date is still replaced if vigentes comes back, and kept
                            ' otherwise.
                            GuardarCache(c.Rfc, Logico(doc.RootElement, "controlActivo"), Entero(doc.RootElement, "disponibles"), Nothing,
                                         vigentes:=VigentesDe(doc.RootElement))
                        End Using
                    End If
                Next
            Catch ex As Exception
                ' Any error ends the batch. Rows already marked stay marked, and the rest wait for
                ' the next call.
                Serilog.Log.Warning(ex, "No se pudo reportar el consumo de timbres al portal")
            End Try
        End SyncLock
    End Sub

    ''' <summary>Refresca el saldo de timbres de cada esquema de la instalacion.</summary>
    Public Sub Refrescar()
        ' Each schema is made current in Sesion before Resumen runs and cleared in Finally, even
        ' on failure. A failing schema is logged at debug level and the loop moves on.
        For Each esquema In SincronizacionPos.EsquemasDeLaInstalacion()
            Try
                Sesion.EsquemaDeLaSesion = esquema
                Resumen()
            Catch ex As Exception
                Serilog.Log.Debug(ex, "Control de timbres: no se pudo refrescar {Esquema} en esta vuelta", esquema)
            Finally
                Sesion.EsquemaDeLaSesion = ""
            End Try
        Next
    End Sub

    Private Function EmpresasConRfc(cn As NpgsqlConnection) As List(Of (Id As Integer, Nombre As String, Rfc As String))
        Dim lista As New List(Of (Id As Integer, Nombre As String, Rfc As String))()
        ' Only active companies with a non-blank RFC, returned trimmed and uppercased so they
        ' match the cache keys and the portal's summary keys.
        Using cmd As New NpgsqlCommand("SELECT id, nombre, UPPER(TRIM(rfc)) FROM tes_empresas WHERE activo AND COALESCE(TRIM(rfc),'')<>'' ORDER BY id", cn)
            Using rd = cmd.ExecuteReader()
                Do While rd.Read()
                    lista.Add((rd.GetInt32(0), rd.GetString(1), rd.GetString(2)))
                Loop
            End Using
        End Using
        Return lista
    End Function

    Private Function ConsultarEstado(rfcs As IEnumerable(Of String), mensual As Boolean) As RespuestaPortal
        ' The same request serves Resumen and Lotes: all RFCs at once, not monthly, with no date
        ' range or filters.
        Return Llamar("/api/timbres/estado", New Dictionary(Of String, Object) From {
            {"Rfcs", rfcs.ToArray()}, {"Mensual", mensual}, {"Desde", Nothing}, {"Hasta", Nothing},
            {"Operacion", ""}, {"Resultado", ""}})
    End Function

    ''' <summary>Saldo de timbres por empresa. Con conexion viene del portal y se guarda en el
    ''' cache; sin ella se calcula con el ultimo saldo guardado.</summary>
    Public Function Resumen() As DataTable
        ' Queued use is reported first so the portal balance includes it.
        EnviarPendientes()
        Dim tabla As New DataTable()
        tabla.Columns.Add("empresa_id", GetType(Integer))
        tabla.Columns.Add("empresa", GetType(String))
        tabla.Columns.Add("rfc", GetType(String))
        tabla.Columns.Add("comprados", GetType(Integer))
        tabla.Columns.Add("consumidos", GetType(Integer))
        tabla.Columns.Add("disponibles", GetType(Integer))
        tabla.Columns.Add("vencidos", GetType(Integer))
        tabla.Columns.Add("vence", GetType(Date))
        tabla.Columns.Add("pendientes", GetType(Integer))
        tabla.Columns.Add("nivel", GetType(String))
        tabla.Columns.Add("alerta", GetType(String))
        tabla.Columns.Add("origen", GetType(String))
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim empresas = EmpresasConRfc(cn)
            If empresas.Count = 0 Then Return tabla
            ' An RFC shared by several companies is sent once, but each company still gets its own
            ' row below.
            Dim resp = ConsultarEstado(empresas.Select(Function(e) e.Rfc).Distinct(), False)
            Dim porRfc As New Dictionary(Of String, JsonElement)()
            ' doc stays alive until Finally because the JsonElements kept in porRfc point into it.
            Dim doc As JsonDocument = Nothing
            Dim vigentesPorRfc As New Dictionary(Of String, List(Of Object))()
            Try
                If resp.Estado = 200 Then
                    doc = JsonDocument.Parse(resp.Cuerpo)
                    Dim resumenEl = Prop(doc.RootElement, "resumen")
                    If resumenEl.HasValue AndAlso resumenEl.Value.ValueKind = JsonValueKind.Array Then
                        For Each el In resumenEl.Value.EnumerateArray()
                            ' Keyed by uppercased RFC to match EmpresasConRfc. If the summary
                            ' repeats an RFC, its last entry wins.
                            porRfc(Texto(el, "rfc").ToUpperInvariant()) = el
                        Next
                    End If
                    Dim lotesEl = Prop(doc.RootElement, "lotes")
                    If lotesEl.HasValue AndAlso lotesEl.Value.ValueKind = JsonValueKind.Array Then
                        For Each l In lotesEl.Value.EnumerateArray()
                            ' Keeps only lots marked VIGENTE with stamps left, rebuilt as vence
                            ' and restan objects, which is the shape LeerVigentes reads back.
                            If Texto(l, "estado") = "VIGENTE" AndAlso Entero(l, "restan") > 0 Then
                                Dim r = Texto(l, "rfc").ToUpperInvariant()
                                If Not vigentesPorRfc.ContainsKey(r) Then vigentesPorRfc(r) = New List(Of Object)()
                                vigentesPorRfc(r).Add(New With {.vence = Texto(l, "fecha_vence"), .restan = Entero(l, "restan")})
                            End If
                        Next
                    End If
                End If
                For Each emp In empresas
                    ' The pending count is read for every company, online or not, and shown in its
                    ' own column.
                    Dim pend = Pendientes(cn, emp.Rfc)
                    If resp.Estado = 200 Then
                        If porRfc.ContainsKey(emp.Rfc) Then
                            Dim v = porRfc(emp.Rfc)
                            Dim disponibles = Entero(v, "disponibles")
                            Dim vence = Fecha(v, "vence")
                            Dim vig = If(vigentesPorRfc.ContainsKey(emp.Rfc), vigentesPorRfc(emp.Rfc), New List(Of Object)())
                            ' The full summary is saved, with the lot list serialized. An RFC with
                            ' no listed lots stores an empty array, which also clears the cached
                            ' due date.
                            GuardarCache(emp.Rfc, Logico(v, "control_activo"), disponibles, vence, Entero(v, "comprados"), Entero(v, "consumidos"),
                                         Entero(v, "vencidos"), Texto(v, "nivel"), Texto(v, "alerta"), JsonSerializer.Serialize(vig))
                            tabla.Rows.Add(emp.Id, emp.Nombre, emp.Rfc, Entero(v, "comprados"), Entero(v, "consumidos"), disponibles, Entero(v, "vencidos"),
                                           If(vence.HasValue, CType(vence.Value, Object), DBNull.Value), pend,
                                           If(Texto(v, "nivel") = "", "OK", Texto(v, "nivel")), Texto(v, "alerta"), "Portal")
                        Else
                            ' An RFC the portal does not list is cached with control off and zero
                            ' counts, so later offline checks allow stamping for it.
                            GuardarCache(emp.Rfc, False, 0, Nothing, 0, 0, 0, "OK", "", "[]")
                            tabla.Rows.Add(emp.Id, emp.Nombre, emp.Rfc, 0, 0, 0, 0, DBNull.Value, pend, "OK",
                                           "Sin compras registradas en el portal: el control se activa con la primera compra", "Portal")
                        End If
                    Else
                        ' Offline: if this RFC was never cached, there is nothing to compute from.
                        Dim cache = LeerCache(cn, emp.Rfc)
                        If cache Is Nothing Then
                            tabla.Rows.Add(emp.Id, emp.Nombre, emp.Rfc, 0, 0, 0, 0, DBNull.Value, pend, "AVISO",
                                           "Sin conexión con el portal de timbres y sin saldo guardado", "Sin conexión")
                        Else
                            ' A cache row exists at this point, so SaldoSinPortal returns a value.
                            Dim s = SaldoSinPortal(cn, emp.Rfc).Value
                            Dim alerta = "Sin conexión con el portal: saldo calculado desde la última consulta (" &
                                CDate(cache("actualizado")).ToString(FormatoPos.FormatoFechaHora) & ")" &
                                If(pend > 0, String.Format("; {0:N0} por reportar, se reportan solos al volver la conexión", pend), "")
                            If s.ControlActivo AndAlso s.Saldo <= 0 Then alerta &= "; sin timbres: no se puede timbrar"
                            If s.Vencidos > 0 Then alerta &= String.Format("; {0:N0} vencieron desde la última consulta", s.Vencidos)
                            ' Example: saldo 30 adds the under-50 note; saldo 8 skips it and sets
                            ' the level to CRITICO. At saldo 30 the level stays CRITICO only if
                            ' the cached level was CRITICO, and is AVISO otherwise.
                            If s.ControlActivo AndAlso s.Saldo < 50 AndAlso s.Saldo > 10 Then
                                alerta &= String.Format("; quedan menos de 50 timbres ({0:N0})", s.Saldo)
                            End If
                            Dim nivel = If(s.ControlActivo AndAlso s.Saldo <= 10, "CRITICO",
                                           If(Convert.ToString(cache("nivel")) = "CRITICO", "CRITICO", "AVISO"))
                            ' The consumed and expired columns add what happened since the last
                            ' portal answer to the cached figures.
                            tabla.Rows.Add(emp.Id, emp.Nombre, emp.Rfc, Nz(cache("comprados")), Nz(cache("consumidos")) + pend, s.Saldo,
                                           Nz(cache("vencidos")) + s.Vencidos, If(s.Vence.HasValue, CType(s.Vence.Value, Object), DBNull.Value),
                                           pend, nivel, alerta, "Último saldo guardado")
                        End If
                    End If
                Next
            Finally
                ' Disposed only after every row has been built, because porRfc reads from it until
                ' then.
                If doc IsNot Nothing Then doc.Dispose()
            End Try
        End Using
        Return tabla
    End Function

    ''' <summary>
    ''' Turns null or DBNull into 0 for the cached count columns.
    ''' </summary>
    Private Function Nz(o As Object) As Integer
        If o IsNot Nothing AndAlso o IsNot DBNull.Value Then Return Convert.ToInt32(o)
        Return 0
    End Function

    ''' <summary>
    ''' Whole cached row for an RFC, or Nothing. Used offline for the counts, the level and the last
    ''' update time.
    ''' </summary>
    Private Function LeerCache(cn As NpgsqlConnection, rfc As String) As DataRow
        Dim tabla As New DataTable()
        Using cmd As New NpgsqlCommand("SELECT * FROM fis_timbres_cache WHERE rfc=@r", cn)
            cmd.Parameters.AddWithValue("@r", rfc)
            Using da As New NpgsqlDataAdapter(cmd)
                da.Fill(tabla)
            End Using
        End Using
        If tabla.Rows.Count <> 0 Then Return tabla.Rows(0)
        Return Nothing
    End Function

    ''' <summary>Compras (lotes) de los RFC de las empresas, consultadas en el portal.</summary>
    Public Function Lotes() As DataTable
        Dim tabla As New DataTable()
        tabla.Columns.Add("id", GetType(Integer))
        tabla.Columns.Add("empresa", GetType(String))
        tabla.Columns.Add("rfc", GetType(String))
        tabla.Columns.Add("cantidad", GetType(Integer))
        tabla.Columns.Add("usados", GetType(Integer))
        tabla.Columns.Add("restan", GetType(Integer))
        tabla.Columns.Add("fecha_compra", GetType(Date))
        tabla.Columns.Add("fecha_vence", GetType(Date))
        tabla.Columns.Add("estado", GetType(String))
        tabla.Columns.Add("referencia", GetType(String))
        Dim rfcs As List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            rfcs = EmpresasConRfc(cn).Select(Function(e) e.Rfc).Distinct().ToList()
        End Using
        ' With no companies that have an RFC, the portal is not called and an empty table is
        ' returned.
        If rfcs.Count = 0 Then Return tabla
        Dim resp = ConsultarEstado(rfcs, False)
        ' Unlike Resumen, there is no offline fallback here, so callers must catch this exception.
        If resp.Estado <> 200 Then
            Throw New InvalidOperationException("No hay conexión con el portal de timbres: las compras se consultan allá.")
        End If
        Using doc = JsonDocument.Parse(resp.Cuerpo)
            Dim lotesEl = Prop(doc.RootElement, "lotes")
            If lotesEl.HasValue AndAlso lotesEl.Value.ValueKind = JsonValueKind.Array Then
                For Each l In lotesEl.Value.EnumerateArray()
                    Dim compra = Fecha(l, "fecha_compra")
                    Dim vence = Fecha(l, "fecha_vence")
                    ' Every lot the portal returns is listed, whatever its state.
                    tabla.Rows.Add(Entero(l, "id"), Texto(l, "empresa"), Texto(l, "rfc"), Entero(l, "cantidad"), Entero(l, "usados"), Entero(l, "restan"),
                                   If(compra.HasValue, CType(compra.Value, Object), DBNull.Value),
                                   If(vence.HasValue, CType(vence.Value, Object), DBNull.Value),
                                   Texto(l, "estado"), Texto(l, "referencia"))
                Next
            End If
        End Using
        Return tabla
    End Function

    ''' <summary>Consumos anotados en el periodo, con filtros opcionales.</summary>
    Public Function Consumo(desde As Date, hasta As Date, empresaId As Integer, operacion As String, resultado As String) As DataTable
        Dim tabla As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' @e 0, an empty operation and an empty result each mean no filter. Rows come newest
            ' first, capped at 5000. The reportado column shows a dash for rows that spent
            ' nothing.
            Using cmd As New NpgsqlCommand("SELECT c.id, c.fecha, COALESCE(e.nombre,'Sin empresa asignada') AS empresa, COALESCE(c.rfc,'') AS rfc, c.operacion, c.resultado, c.cantidad, c.documento_id, c.http_status, COALESCE(c.mensaje,'') AS mensaje, COALESCE(u.nombre,'') AS usuario, CASE WHEN c.cantidad=0 THEN '—' WHEN c.reportado THEN 'Sí' ELSE 'Pendiente' END AS reportado FROM fis_timbres_consumo c LEFT JOIN tes_empresas e ON e.id=c.empresa_id LEFT JOIN sis_usuarios u ON u.id=c.usuario_id WHERE c.fecha >= @d AND c.fecha < @h AND (@e=0 OR c.empresa_id=@e) AND (@o='' OR c.operacion=@o) AND (@r='' OR c.resultado=@r) ORDER BY c.fecha DESC, c.id DESC LIMIT 5000", cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                ' The range is half open: adding a day to the end date includes the whole last
                ' day. For example, hasta at noon still covers up to midnight that night.
                cmd.Parameters.AddWithValue("@h", hasta.Date.AddDays(1))
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@o", If(operacion, ""))
                cmd.Parameters.AddWithValue("@r", If(resultado, ""))
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(tabla)
                End Using
            End Using
        End Using
        Return tabla
    End Function

    ''' <summary>Timbres gastados por mes y empresa.</summary>
    Public Function ConsumoMensual(desde As Date, hasta As Date) As DataTable
        Dim tabla As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Rows that spent nothing add 0, so the totals come only from TIMBRADO and RECHAZADO
            ' rows. Months are year-month text grouped with the company, with the newest month
            ' first.
            Using cmd As New NpgsqlCommand("SELECT to_char(c.fecha,'YYYY-MM') AS mes, COALESCE(e.nombre,'Sin empresa asignada') AS empresa, COALESCE(SUM(c.cantidad) FILTER (WHERE c.resultado='TIMBRADO'),0)::int AS timbrados, COALESCE(SUM(c.cantidad) FILTER (WHERE c.resultado='RECHAZADO'),0)::int AS rechazados, COALESCE(SUM(c.cantidad),0)::int AS total FROM fis_timbres_consumo c LEFT JOIN tes_empresas e ON e.id=c.empresa_id WHERE c.fecha >= @d AND c.fecha < @h GROUP BY 1, 2 ORDER BY 1 DESC, 2", cn)
                cmd.Parameters.AddWithValue("@d", desde.Date)
                ' Same half-open range as in Consumo, so the whole last day is included.
                cmd.Parameters.AddWithValue("@h", hasta.Date.AddDays(1))
                Using da As New NpgsqlDataAdapter(cmd)
                    da.Fill(tabla)
                End Using
            End Using
        End Using
        Return tabla
    End Function

End Module
