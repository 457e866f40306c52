' Validates sales and shift operations that POS tablets record offline and sign, and keeps the
' bookkeeping that reconciles them. EmitirLlave gives each terminal a unique series and a 32-byte
' key in ven_terminales_contingencia. The tablet signs a pipe-separated canon with that key, and
' ValidarFechaDeTurno and ValidarInterno recompute the signature and compare every canon field
' against the request before they trust its clock. Rejections from Validar are stored in
' ven_documentos_revision, where ListarRevisiones, MarcarRevisada and RevisionesPendientes read
' and close them. Heartbeats store each terminal's queued folios as JSON, and Conciliar crosses
' that queue with received documents and attended folios; AtenderFaltantes and MotivoParaNoCerrar
' both depend on its result.
Option Strict On
Option Explicit On
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' Every method opens its own connection from Conexion.ObtenerConexion. Only EmitirLlave and
''' AtenderFaltantes open a transaction, and InsertarRevision joins one when the caller passes it.
''' </summary>
Public Module ContingenciaVentaPos

    ' Motivos con que se registran las revisiones de ventas de contingencia.
    Public Const MotivoFirmaInvalida As String = "FIRMA_INVALIDA"
    Public Const MotivoFolioChoco As String = "FOLIO_CHOCO"
    Public Const MotivoSinExistencia As String = "SIN_EXISTENCIA"
    Public Const MotivoPrecioCambio As String = "PRECIO_CAMBIO"
    Public Const MotivoBajoCosto As String = "BAJO_COSTO"
    Public Const MotivoCambioManual As String = "CAMBIO_PRECIO_MANUAL"
    Public Const MotivoTotalDiferente As String = "TOTAL_DIFERENTE"
    Public Const MotivoFechaAjustada As String = "FECHA_AJUSTADA"
    Public Const MotivoCreditoExcedido As String = "CREDITO_EXCEDIDO"
    Public Const MotivoCreditoAutorizado As String = "CREDITO_AUTORIZADO"
    Public Const MotivoHermanaContado As String = "HERMANA_CONTADO"
    ''' <summary>
    ''' The value is in minutes because ValidarInterno uses it with AddMinutes. With the server at
    ''' 10:00, a tablet time of 10:04 is kept and 10:06 is replaced by the server time.
    ''' </summary>
    Private Const TopeAdelantoFecha As Integer = 5

    ''' <summary>Entrega la llave de firma a una terminal. La primera vez le
    '''  asigna serie y llave; si ya las tenia, se le devuelven las mismas y se
    '''  actualiza su caja.</summary>
    Public Function EmitirLlave(ByVal cajaId As Integer, ByVal terminal As String) As LlaveContingenciaDTO
        ' The register check runs before the terminal id is parsed or any row is read.
        PaqueteContingenciaPos.ExigirCajaHabilitada(cajaId)
        ' The id is lowercased before the check, so "ABCDEF12" passes as "abcdef12", while "abc"
        ' (too short) or an id containing "g" is rejected. The same normalization is applied in
        ' every later lookup, so stored ids match.
        terminal = If(terminal, "").Trim().ToLowerInvariant()
        If terminal.Length < 8 OrElse terminal.Length > 64 OrElse Not terminal.All(Function(c) (c >= "0"c AndAlso c <= "9"c) OrElse (c >= "a"c AndAlso c <= "f"c)) Then Throw New InvalidOperationException("La terminal no es valida: se esperaba su identificador (8 a 64 caracteres hexadecimales).")
        ' Candado: dos terminales nuevas al mismo tiempo no reciben la misma
        ' serie. Si la terminal ya tenia serie y llave, se reutilizan.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    ' The transaction-scoped advisory lock uses one constant key, so every
                    ' EmitirLlave call waits for the previous one and the lock is released at
                    ' commit or rollback. Without it, two new terminals with the same id prefix
                    ' could both find a candidate series free and insert duplicates.
                    Using cmdLock As New NpgsqlCommand("SELECT pg_advisory_xact_lock(hashtext('ven_terminales_contingencia'))", cn)
                        cmdLock.Transaction = tx
                        cmdLock.ExecuteNonQuery()
                    End Using
                    Dim serie As String = Nothing : Dim llave As Byte() = Nothing
                    Using cmd As New NpgsqlCommand("SELECT serie, llave FROM ven_terminales_contingencia WHERE terminal=@t", cn)
                        cmd.Transaction = tx : cmd.Parameters.AddWithValue("@t", terminal)
                        Using r = cmd.ExecuteReader()
                            ' When the terminal already has a row, its series and key are reused
                            ' instead of being regenerated, so signatures made earlier stay
                            ' verifiable.
                            If r.Read() Then serie = r.GetString(0) : llave = CType(r("llave"), Byte())
                        End Using
                    End Using
                    If llave Is Nothing Then
                        ' Candidate series are "C" plus the first n characters of the id in upper
                        ' case, growing from 6 characters. Terminal "a1b2c3d4e5" tries "CA1B2C3",
                        ' then "CA1B2C3D", and so on, and takes the first one not already in use.
                        For n = 6 To terminal.Length
                            Dim candidata = "C" & terminal.Substring(0, n).ToUpperInvariant()
                            Using cmd As New NpgsqlCommand("SELECT 1 FROM ven_terminales_contingencia WHERE serie=@s", cn)
                                cmd.Transaction = tx : cmd.Parameters.AddWithValue("@s", candidata)
                                If cmd.ExecuteScalar() Is Nothing Then serie = candidata : Exit For
                            End Using
                        Next
                        ' This is reached only when every prefix, including the full id, is
                        ' already taken as a series.
                        If serie Is Nothing Then Throw New InvalidOperationException("No se pudo asignar una serie a esta terminal.")
                        ' The key comes from Net48Compat.GetBytes(32). It is stored raw in the
                        ' table and reaches the tablet only as Base64 in the returned DTO.
                        llave = Net48Compat.GetBytes(32)
                        Using cmd As New NpgsqlCommand("INSERT INTO ven_terminales_contingencia (terminal, caja_id, serie, llave) VALUES (@t,@c,@s,@l)", cn)
                            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@t", terminal) : cmd.Parameters.AddWithValue("@c", cajaId) : cmd.Parameters.AddWithValue("@s", serie) : cmd.Parameters.AddWithValue("@l", llave) : cmd.ExecuteNonQuery()
                        End Using
                    Else
                        ' reinstalar con la misma credencial; cambio de caja registrado
                        Using cmd As New NpgsqlCommand("UPDATE ven_terminales_contingencia SET caja_id=@c WHERE terminal=@t", cn)
                            cmd.Transaction = tx : cmd.Parameters.AddWithValue("@t", terminal) : cmd.Parameters.AddWithValue("@c", cajaId) : cmd.ExecuteNonQuery()
                        End Using
                    End If
                    tx.Commit()
                    ' The Base64 key is what the tablet must use to produce FirmarCanon's output.
                    ' Returning a different key would make every later signature fail.
                    Return New LlaveContingenciaDTO With {.Terminal = terminal, .Serie = serie, .LlaveBase64 = Convert.ToBase64String(llave)}
                Catch
                    ' The rollback discards a half-made insert and releases the advisory lock
                    ' before the exception continues.
                    tx.Rollback() : Throw
                End Try
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Valida que la firma la haya hecho la terminal que dice ser, con la
    ''' llave que se le entrego y para la caja del turno, y que lo firmado sea
    ''' exactamente lo que trae la peticion. Devuelve la hora firmada, sin
    ''' pasar de la hora del servidor; una hora de hace mas de 7 dias se
    ''' rechaza.
    ''' </summary>
    Public Function ValidarFechaDeTurno(ByVal c As ContingenciaTurnoDTO, ByVal operacion As String, ByVal cajaId As Integer, ByVal usuarioId As Integer, ByVal turnoId As Long, ByVal importe As Decimal) As DateTime
        ' This stays 0 when no row is found, but the missing key is rejected first, so it is never
        ' compared in that case.
        Dim cajaTerminal As Integer
        If c Is Nothing OrElse String.IsNullOrEmpty(c.Canon) OrElse String.IsNullOrEmpty(c.Firma) OrElse String.IsNullOrEmpty(c.Terminal) Then Throw New InvalidOperationException("Falta la firma de la terminal.")
        PaqueteContingenciaPos.ExigirCajaHabilitada(cajaId)
        ' Unlike EmitirLlave, the id is not checked for hex format here; a malformed id simply
        ' finds no row and fails as a terminal without a key.
        Dim terminal = c.Terminal.Trim().ToLowerInvariant()
        Dim llave As Byte() = Nothing
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Both values are read and the connection is closed before any cryptographic check, so
            ' no database work depends on the signature.
            Using cmd As New NpgsqlCommand("SELECT llave, caja_id FROM ven_terminales_contingencia WHERE terminal=@t", cn)
                cmd.Parameters.AddWithValue("@t", terminal)
                Using r = cmd.ExecuteReader
                    If r.Read() Then
                        llave = DirectCast(r("llave"), Byte())
                        cajaTerminal = r.GetInt32(1)
                    End If
                End Using
            End Using
        End Using
        If llave Is Nothing Then Throw New InvalidOperationException("Esta terminal no tiene llave de firma en este servidor.")
        ' A key issued for one register cannot sign operations for a shift on another register.
        If cajaTerminal <> cajaId Then Throw New InvalidOperationException("La terminal firmo para otra caja distinta a la del turno.")
        ' The signature is recomputed over the canon exactly as received. The incoming signature
        ' is trimmed and lowercased, so upper-case hex from the tablet still matches. The
        ' comparison is between the ASCII bytes of both hex strings, so a length difference also
        ' fails.
        Dim firmaCalculada = FirmarCanon(llave, c.Canon)
        Dim firmaRecibida = If(c.Firma, "").Trim().ToLowerInvariant()
        If Not Net48Compat.FixedTimeEquals(Encoding.ASCII.GetBytes(firmaCalculada), Encoding.ASCII.GetBytes(firmaRecibida)) Then Throw New InvalidOperationException("La firma no corresponde al contenido.")
        ' The canon is parsed only after the signature matches, so every field read below is known
        ' to come from the key holder.
        Dim partes = c.Canon.Split("|"c)
        ' El canon de una operacion de turno lleva nueve partes: version, intento,
        ' terminal, operacion, fecha, caja, usuario, turno e importe.
        If partes.Length <> 9 OrElse partes(0) <> "v1" Then Throw New InvalidOperationException("El formato de lo firmado no se reconoce.")
        Dim fecha As DateTime
        ' Every field must equal what the caller derived: the attempt id, the normalized terminal,
        ' the operation name, and the caja, user and shift ids written in invariant form. The
        ' amount is compared numerically, so a canon "6.60" matches an importe of 6.6.
        ' FechaOriginal must match the signed text character for character. A non-numeric amount
        ' makes Decimal.Parse throw FormatException instead of InvalidOperationException.
        If partes(1) <> If(c.IntentoId, "") OrElse partes(2) <> terminal OrElse partes(3) <> operacion OrElse partes(5) <> cajaId.ToString(CultureInfo.InvariantCulture) OrElse partes(6) <> usuarioId.ToString(CultureInfo.InvariantCulture) OrElse partes(7) <> turnoId.ToString(CultureInfo.InvariantCulture) OrElse Not Cerca(Numero(partes(8)), importe) OrElse Not DateTime.TryParseExact(partes(4), "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, fecha) OrElse Not String.Equals(c.FechaOriginal, partes(4), StringComparison.Ordinal) Then Throw New InvalidOperationException("Lo firmado por la terminal no es lo que llego en la peticion.")
        Dim ahora = DateTime.Now
        ' A future tablet time is clamped to the server's current time instead of being rejected.
        If fecha > ahora Then fecha = ahora
        ' The 7-day limit is applied after clamping, so only past times can trigger it.
        If fecha < ahora.AddDays(-7) Then Throw New InvalidOperationException("La hora que trae esta operacion es de hace mas de 7 dias; se hace desde el servidor.")
        Return fecha
    End Function

    ''' <summary>
    ''' Resuelve la fecha de una operacion de turno: busca la caja del turno y
    ''' delega en ValidarFechaDeTurno.
    ''' </summary>
    Public Function FechaDeOperacionDeTurno(ByVal c As ContingenciaTurnoDTO, ByVal operacion As String, ByVal cajaSesionId As Long?, ByVal usuarioId As Integer, ByVal importe As Decimal) As DateTime
        ' Only a positive session id is accepted. That id is passed on as turnoId, so the canon's
        ' shift part must hold the session id itself.
        If cajaSesionId.HasValue AndAlso cajaSesionId.Value > 0 Then
            Dim cajaId As Integer
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("SELECT caja_id FROM ven_caja_sesiones WHERE id=@id", cn)
                    cmd.Parameters.AddWithValue("@id", cajaSesionId.Value)
                    Dim dato = cmd.ExecuteScalar()
                    ' A missing row and a NULL caja_id are both reported as a shift that does not
                    ' exist.
                    If dato Is Nothing OrElse IsDBNull(dato) Then Throw New InvalidOperationException("El turno de la operacion no existe.")
                    cajaId = Convert.ToInt32(dato)
                End Using
            End Using
            Return ValidarFechaDeTurno(c, operacion, cajaId, usuarioId, cajaSesionId.Value, importe)
        End If
        ' A null, zero or negative session id ends here.
        Throw New InvalidOperationException("Una operacion sin servidor se hace en una caja.")
    End Function

    ''' <summary>
    ''' The canon is hashed as UTF-8 with the terminal's key through Net48Compat's HMAC-SHA256 and
    ''' rendered as lowercase hex, so 32 bytes give 64 characters. The tablet must produce the same
    ''' text; any change in encoding or letter case breaks every stored signature.
    ''' </summary>
    Public Function FirmarCanon(ByVal llave() As Byte, ByVal canon As String) As String
        Return Net48Compat.ToHexString(Net48Compat.HMACSHA256HashData(llave, Encoding.UTF8.GetBytes(canon))).ToLowerInvariant()
    End Function

    Private Function Numero(ByVal texto As String) As Decimal
        ' Parsing uses invariant culture with NumberStyles.Float, so "6.60" and "1e2" are accepted
        ' but "1,5" throws FormatException because thousands separators are not allowed.
        Return Decimal.Parse(texto, NumberStyles.Float, CultureInfo.InvariantCulture)
    End Function

    ' Igualdad numerica de formatos distintos (6.60 contra 6.6).
    Private Function Cerca(ByVal a As Decimal, ByVal b As Decimal) As Boolean
        ' The tolerance absorbs differences in formatting only. Two amounts that differ by a cent
        ' are still different.
        Return Math.Abs(a - b) <= 0.000001D
    End Function

    Private Function Igual(ByVal canonValor As String, ByVal cuerpo As Decimal?) As Boolean
        ' An empty canon field means the request value must be absent: "" against Nothing is
        ' equal, "" against 0 is not, and "3" against 3.0 is equal.
        If canonValor = "" Then Return cuerpo Is Nothing
        Return cuerpo IsNot Nothing AndAlso Cerca(Numero(canonValor), CDec(cuerpo))
    End Function

    ''' <summary>
    ''' Puerta de entrada: valida y, si algo no cuadra, deja registrada la
    ''' revision y rechaza.
    ''' </summary>
    Public Function Validar(ByVal c As ContingenciaVentaDTO, ByVal intentoId As String, ByVal cajaSesionId As Long?, ByVal dejarPendientePago As Boolean, ByVal lineas As List(Of LineaVentaDTO), ByVal pagos As List(Of PagoDTO), ByVal cuerpoParaRevision As String) As ContingenciaEntrada
        ' Only InvalidOperationException is caught. A FormatException from Numero or a database
        ' error propagates without a revision being stored.
        Dim motivoError As String = Nothing
        Dim entrada As ContingenciaEntrada = Nothing
        Try
            entrada = ValidarInterno(c, intentoId, cajaSesionId, dejarPendientePago, lineas, pagos)
        Catch ex As InvalidOperationException
            motivoError = ex.Message
        End Try
        If motivoError IsNot Nothing Then
            ' Every caught failure is stored under MotivoFirmaInvalida with no document id,
            ' together with the raw request body. GuardarRevision uses its own connection, so the
            ' record survives even though the sale is rejected.
            GuardarRevision(CType(Nothing, Long?), If(c IsNot Nothing, c.Terminal, Nothing), If(c IsNot Nothing, c.Serie, Nothing), If(c IsNot Nothing, CType(c.Folio, Long?), CType(Nothing, Long?)), intentoId, MotivoFirmaInvalida, motivoError, cuerpoParaRevision)
            ' The original message is kept behind a fixed prefix, so the caller sees the specific
            ' reason.
            Throw New InvalidOperationException("La venta de contingencia no se registro: " & motivoError)
        End If
        Return entrada
    End Function

    ''' <summary>
    ''' Valida una venta firmada por la tableta: la terminal, su llave, su caja
    ''' y su serie; el encabezado, cada renglon y cada pago contra lo recibido
    ''' en la peticion. La fecha se ajusta a la del servidor o a la apertura
    ''' del turno cuando no cuadra, y queda en revision.
    ''' </summary>
    Private Function ValidarInterno(ByVal c As ContingenciaVentaDTO, ByVal intentoId As String, ByVal cajaSesionId As Long?, ByVal dejarPendientePago As Boolean, ByVal lineas As List(Of LineaVentaDTO), ByVal pagos As List(Of PagoDTO)) As ContingenciaEntrada
        If c Is Nothing OrElse String.IsNullOrEmpty(c.Canon) OrElse String.IsNullOrEmpty(c.Firma) OrElse String.IsNullOrEmpty(c.Terminal) Then Throw New InvalidOperationException("Falta la firma de la terminal.")
        If String.IsNullOrEmpty(intentoId) Then Throw New InvalidOperationException("Falta el identificador del intento.")
        ' The shift is required because the canon's sixth part is the session id and the date is
        ' bounded by the shift's opening time.
        If cajaSesionId Is Nothing Then Throw New InvalidOperationException("La venta de contingencia se hace dentro de un turno de caja.")
        ' Jamas se aceptan ventas pendientes de pago cuando se esta en contingencia
        If dejarPendientePago Then Throw New InvalidOperationException("Sin servidor no se deja ticket pendiente.")
        If lineas Is Nothing OrElse lineas.Count = 0 Then Throw New InvalidOperationException("La venta no trae renglones.")
        ' Sin servidor el carrito tiene un alcance limitado.
        If lineas.Any(Function(l) (l.PromocionId.HasValue AndAlso l.PromocionId.Value > 0) OrElse l.KitArticuloId.HasValue) Then Throw New InvalidOperationException("Sin servidor no se venden promociones ni paquetes.")

        Dim terminal = c.Terminal.Trim().ToLowerInvariant()
        Dim llave As Byte() = Nothing, serieRegistrada As String = Nothing, cajaTerminal As Integer, cajaDelTurno As Integer, aperturaDelTurno As DateTime
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The registered series is read together with the key, so a tablet cannot claim
            ' another terminal's series.
            Using cmd As New NpgsqlCommand("SELECT serie, llave, caja_id FROM ven_terminales_contingencia WHERE terminal=@t", cn)
                cmd.Parameters.AddWithValue("@t", terminal)
                Using r = cmd.ExecuteReader
                    If r.Read() Then serieRegistrada = r.GetString(0) : llave = DirectCast(r("llave"), Byte()) : cajaTerminal = r.GetInt32(2)
                End Using
            End Using
            If llave Is Nothing Then Throw New InvalidOperationException("Esta terminal no tiene llave de firma en este servidor.")
            ' The opening time is read here because it becomes the lower bound for the sale's date
            ' further down.
            Using cmd As New NpgsqlCommand("SELECT caja_id, fecha_apertura FROM ven_caja_sesiones WHERE id=@s", cn)
                cmd.Parameters.AddWithValue("@s", cajaSesionId.Value)
                Using r = cmd.ExecuteReader
                    ' Inside the With block this exception leaves the reader and connection
                    ' through their Using blocks.
                    If Not r.Read() Then Throw New InvalidOperationException("El turno de caja " & cajaSesionId.Value & " no existe.")
                    cajaDelTurno = r.GetInt32(0)
                    aperturaDelTurno = r.GetDateTime(1)
                End Using
            End Using
        End Using
        ' The register that must be enabled is the one of the shift from the database, not
        ' anything the request declares.
        PaqueteContingenciaPos.ExigirCajaHabilitada(cajaDelTurno)
        If cajaTerminal <> cajaDelTurno Then Throw New InvalidOperationException("La terminal firmo para otra caja distinta a la del turno.")
        ' Against the registered series the comparison ignores case, but the canon check further
        ' down compares c.Serie exactly. The entry stores the registered spelling.
        If Not String.Equals(serieRegistrada, c.Serie, StringComparison.OrdinalIgnoreCase) Then Throw New InvalidOperationException("La serie no es la de esta terminal.")

        Dim firmaCalculada = FirmarCanon(llave, c.Canon)
        Dim firmaRecibida = If(c.Firma, "").Trim().ToLowerInvariant()
        ' This works as in ValidarFechaDeTurno: the received signature is trimmed and lowercased
        ' and compared as ASCII bytes with the recomputed one.
        If Not Net48Compat.FixedTimeEquals(Encoding.ASCII.GetBytes(firmaCalculada), Encoding.ASCII.GetBytes(firmaRecibida)) Then Throw New InvalidOperationException("La firma no corresponde al contenido.")

        Dim partes = c.Canon.Split("|"c)
        ' El canon de la venta lleva diez partes: version, intento, terminal,
        ' serie, folio, fecha, turno, total, renglones y pagos.
        If partes.Length <> 10 OrElse partes(0) <> "v1" Then Throw New InvalidOperationException("El formato de lo firmado no se reconoce.")
        ' The total in part seven is not compared here; it is only parsed into TotalTableta.
        ' Renglones and pagos are checked separately below.
        If partes(1) <> intentoId OrElse partes(2) <> terminal OrElse partes(3) <> c.Serie OrElse partes(4) <> c.Folio.ToString(CultureInfo.InvariantCulture) OrElse partes(5) <> c.FechaOriginal OrElse partes(6) <> cajaSesionId.Value.ToString(CultureInfo.InvariantCulture) Then Throw New InvalidOperationException("Lo firmado no coincide con el intento, la terminal, el folio, la fecha o el turno enviados.")

        ' Los renglones y los pagos se parean con lo firmado uno por uno, numericamente.
        Dim cLineas = If(partes(8) = "", Array.Empty(Of String)(), partes(8).Split(";"c))
        If cLineas.Length <> lineas.Count Then Throw New InvalidOperationException("El numero de renglones no coincide con lo firmado.")
        For n = 0 To cLineas.Length - 1
            ' Lines are paired by position, so the canon must list them in the same order as the
            ' request. Each line has five comma-separated fields: article, unit, quantity, price
            ' and discount. For example "15,2,3,6.60," matches article 15, unit 2, quantity 3,
            ' price 6.6 and no discount.
            Dim p = cLineas(n).Split(","c), l = lineas(n)
            If p.Length <> 5 OrElse Not Igual(p(0), l.ArticuloId) OrElse Not Igual(p(1), l.UnidadId) OrElse Not Igual(p(2), l.Cantidad) OrElse Not Igual(p(3), l.PrecioUnitario) OrElse Not Igual(p(4), l.DescuentoPct) Then Throw New InvalidOperationException("El renglon " & (n + 1) & " no coincide con lo firmado.")
        Next
        Dim cPagos = If(partes(9) = "", Array.Empty(Of String)(), partes(9).Split(";"c))
        ' A missing payment list counts as empty, so it matches only an empty pagos part in the
        ' canon.
        Dim pl = If(pagos, New List(Of PagoDTO))
        If cPagos.Length <> pl.Count Then Throw New InvalidOperationException("El numero de pagos no coincide con lo firmado.")
        For n = 0 To cPagos.Length - 1
            Dim p = cPagos(n).Split(","c)
            ' Each payment pairs "forma,importe" by position; "1,6.6" matches payment method 1
            ' with an amount of 6.60.
            If p.Length <> 2 OrElse Not Igual(p(0), pl(n).FormaPagoId) OrElse Not Igual(p(1), pl(n).Importe) Then Throw New InvalidOperationException("El pago " & (n + 1) & " no coincide con lo firmado.")
        Next

        Dim fechaOriginal As DateTime
        ' FechaOriginal has already been matched to part five, so this parse only checks the
        ' format.
        If Not DateTime.TryParseExact(c.FechaOriginal, "yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, fechaOriginal) Then Throw New InvalidOperationException("La fecha original no tiene el formato esperado.")
        ' Numero can throw FormatException here if the signed total is not a number. That
        ' exception escapes Validar without a revision being stored.
        Dim entrada As New ContingenciaEntrada With {.Terminal = terminal, .Serie = serieRegistrada, .Folio = c.Folio, .IntentoId = intentoId, .TotalTableta = Numero(partes(7)), .AutorizoCreditoId = c.AutorizoCreditoId}

        ' Hora adelantada mas alla del tope: se usa la del servidor. Hora
        ' anterior a la apertura del turno: se usa la apertura. En ambos casos
        ' se registra una revision.
        Dim ahora = DateTime.Now
        ' Sales have no 7-day limit. Any time from the shift opening up to five minutes past
        ' server time is kept exactly as the tablet signed it.
        If fechaOriginal > ahora.AddMinutes(TopeAdelantoFecha) Then
            entrada.Revisiones.Add((MotivoFechaAjustada, "La tableta dijo " & fechaOriginal.ToString(FormatoPos.FormatoFechaHora) & " (adelantada); se uso la hora del servidor."))
            fechaOriginal = ahora
        ElseIf fechaOriginal < aperturaDelTurno Then
            entrada.Revisiones.Add((MotivoFechaAjustada, "La tableta dijo " & fechaOriginal.ToString(FormatoPos.FormatoFechaHora) & ", antes de abrir el turno (" & aperturaDelTurno.ToString(FormatoPos.FormatoFechaHora) & "); se uso la apertura."))
            fechaOriginal = aperturaDelTurno
        End If
        entrada.Fecha = fechaOriginal
        Return entrada
    End Function

    ''' <summary>
    ''' Registra una revision con su propia conexion.
    ''' </summary>
    Public Sub GuardarRevision(ByVal documentoId As Long?, ByVal terminal As String, ByVal serie As String, ByVal folio As Long?, ByVal intentoId As String, ByVal motivo As String, ByVal detalle As String, ByVal cuerpo As String)
        ' No transaction is used, so the insert commits on its own and is kept even if the
        ' caller's work is rolled back.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            InsertarRevision(cn, Nothing, documentoId, terminal, serie, folio, intentoId, motivo, detalle, cuerpo)
        End Using
    End Sub

    ''' <summary>
    ''' Pass tx when the revision must commit or roll back together with the caller's document.
    ''' </summary>
    Public Sub InsertarRevision(ByVal cn As NpgsqlConnection, ByVal tx As NpgsqlTransaction, ByVal documentoId As Long?, ByVal terminal As String, ByVal serie As String, ByVal folio As Long?, ByVal intentoId As String, ByVal motivo As String, ByVal detalle As String, ByVal cuerpo As String)
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_revision (documento_id, terminal, serie, folio, intento_id, motivo, detalle, cuerpo) VALUES (@d,@t,@s,@f,@i,@m,@x,@c)", cn)
            If tx IsNot Nothing Then cmd.Transaction = tx
            ' Null ids and empty strings become SQL NULL. The reason is written as given, with no
            ' empty check.
            cmd.Parameters.AddWithValue("@d", If(documentoId Is Nothing, CType(DBNull.Value, Object), CObj(documentoId))) : cmd.Parameters.AddWithValue("@t", If(String.IsNullOrEmpty(terminal), CType(DBNull.Value, Object), CObj(terminal))) : cmd.Parameters.AddWithValue("@s", If(String.IsNullOrEmpty(serie), CType(DBNull.Value, Object), CObj(serie))) : cmd.Parameters.AddWithValue("@f", If(folio Is Nothing, CType(DBNull.Value, Object), CObj(folio))) : cmd.Parameters.AddWithValue("@i", If(String.IsNullOrEmpty(intentoId), CType(DBNull.Value, Object), CObj(intentoId))) : cmd.Parameters.AddWithValue("@m", motivo) : cmd.Parameters.AddWithValue("@x", If(String.IsNullOrEmpty(detalle), CType(DBNull.Value, Object), CObj(detalle))) : cmd.Parameters.AddWithValue("@c", If(String.IsNullOrEmpty(cuerpo), CType(DBNull.Value, Object), CObj(cuerpo))) : cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function ListarRevisiones(ByVal soloPendientes As Boolean, ByVal tope As Integer) As List(Of RevisionVentaDTO)
        Dim res As New List(Of RevisionVentaDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Pending rows sort first, because false orders before true, and newest id first
            ' within each group.
            Dim sql = "SELECT id, documento_id, terminal, serie, folio, motivo, detalle, creado, revisado_por, revisado_en FROM ven_documentos_revision" & If(soloPendientes, " WHERE revisado_en IS NULL", "") & " ORDER BY (revisado_en IS NOT NULL), id DESC LIMIT @n"
            Using cmd As New NpgsqlCommand(sql, cn)
                ' The row limit is at least 1, so a limit of zero or below still returns one row.
                cmd.Parameters.AddWithValue("@n", Math.Max(1, tope))
                Using r = cmd.ExecuteReader
                    While r.Read()
                        res.Add(New RevisionVentaDTO With {.Id = r.GetInt64(0), .DocumentoId = If(r.IsDBNull(1), CType(Nothing, Long?), r.GetInt64(1)), .Terminal = If(r.IsDBNull(2), Nothing, r.GetString(2)), .Serie = If(r.IsDBNull(3), Nothing, r.GetString(3)), .Folio = If(r.IsDBNull(4), CType(Nothing, Long?), r.GetInt64(4)), .Motivo = r.GetString(5), .Detalle = If(r.IsDBNull(6), Nothing, r.GetString(6)), .Creado = r.GetDateTime(7), .RevisadoPor = If(r.IsDBNull(8), CType(Nothing, Integer?), r.GetInt32(8)), .RevisadoEn = If(r.IsDBNull(9), CType(Nothing, DateTime?), r.GetDateTime(9))})
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>Marca la revision como revisada. Devuelve False si ya lo estaba.</summary>
    Public Function MarcarRevisada(ByVal id As Long, ByVal usuarioId As Integer) As Boolean
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The revisado_en IS NULL condition makes a second call affect no rows and return
            ' False. An unknown id also returns False.
            Using cmd As New NpgsqlCommand("UPDATE ven_documentos_revision SET revisado_por=@u, revisado_en=CURRENT_TIMESTAMP WHERE id=@i AND revisado_en IS NULL", cn)
                cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@i", id)
                Return cmd.ExecuteNonQuery() = 1
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Latido de la terminal: el ultimo folio que declara, las ventas que
    ''' tiene en cola (folio, total y si fue rechazada) y la caja en que esta.
    ''' </summary>
    Public Sub RegistrarEstadoTerminal(ByVal e As EstadoTerminalContingenciaDTO)
        ' The id is only normalized, not format-checked; an unknown or malformed id updates
        ' nothing and is rejected below.
        Dim t = If(e.Terminal, "").Trim().ToLowerInvariant()
        Dim cola = If(e.EnCola, New List(Of FolioEnColaDTO)())
        ' The JSON keys folio, total and rechazada are exactly the ones Conciliar reads back, so
        ' renaming them would break reconciliation.
        Dim json = JsonSerializer.Serialize(cola.Select(Function(c) New With {.folio = c.Folio, .total = c.Total, .rechazada = c.Rechazada}).ToList())
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' GREATEST means the declared folio never goes back, and a negative value is first
            ' clamped to 0. The queue is replaced in full on each heartbeat, and the register
            ' changes only when a positive CajaId is sent.
            Using cmd As New NpgsqlCommand("UPDATE ven_terminales_contingencia SET ultimo_folio_declarado = GREATEST(ultimo_folio_declarado, @f), en_cola = @j::jsonb, ultimo_contacto = CURRENT_TIMESTAMP, caja_id = COALESCE(@c, caja_id) WHERE terminal=@t", cn)
                cmd.Parameters.AddWithValue("@f", Math.Max(0L, e.UltimoFolio)) : cmd.Parameters.AddWithValue("@j", json) : cmd.Parameters.AddWithValue("@c", If(e.CajaId > 0, CObj(e.CajaId), DBNull.Value)) : cmd.Parameters.AddWithValue("@t", t)
                ' Sin llave no hay latido registrable.
                If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("Esta terminal no tiene llave de firma en este servidor.")
            End Using
        End Using
    End Sub

    ''' <summary>Guarda el diagnostico que manda la terminal (el mas reciente
    '''  reemplaza al anterior) y lo anota en la bitacora.</summary>
    Public Sub RegistrarDiagnosticoTerminal(ByVal d As DiagnosticoTerminalContingenciaDTO, ByVal usuarioId As Integer)
        Dim t = If(d?.Terminal, "").Trim().ToLowerInvariant()
        ' A null DTO gives an empty id that fails this check first, so the d.Datos access below
        ' never happens on Nothing.
        If Not Regex.IsMatch(t, "^[0-9a-f]{8,64}$") Then Throw New InvalidOperationException("La terminal no es valida.")
        Dim datos = If(d.Datos, "").Trim()
        If datos = "" Then Throw New InvalidOperationException("El diagnostico llego vacio.")
        ' Tope de tamano del diagnostico.
        If datos.Length > 4000000 Then Throw New InvalidOperationException("El diagnostico es demasiado grande.")
        Try
            ' The document is parsed only to prove it is valid JSON and is discarded at once. The
            ' text is stored as received.
            Using JsonDocument.Parse(datos)
            End Using
        Catch
            Throw New InvalidOperationException("El diagnostico no es un JSON valido.")
        End Try
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The update overwrites the previous diagnostic and also counts as contact from the
            ' terminal.
            Using cmd As New NpgsqlCommand("UPDATE ven_terminales_contingencia SET diagnostico=@j::jsonb, diagnostico_en=CURRENT_TIMESTAMP, diagnostico_usuario_id=@u, ultimo_contacto=CURRENT_TIMESTAMP WHERE terminal=@t", cn)
                cmd.Parameters.AddWithValue("@j", datos) : cmd.Parameters.AddWithValue("@u", usuarioId) : cmd.Parameters.AddWithValue("@t", t)
                ' Sin llave no hay a donde guardarlo.
                If cmd.ExecuteNonQuery() <> 1 Then Throw New InvalidOperationException("Esta terminal no tiene llave de firma en este servidor.")
            End Using
        End Using
        Try
            ' A failure while writing the log is swallowed so the diagnostic, already stored, is
            ' not reported as lost. Substring(0, 8) cannot fail because the id was checked to have
            ' at least 8 characters.
            Bitacora.RegistrarBitacora("DIAGNOSTICO_CAJA", "ven_terminales_contingencia", d.CajaId, "La caja " & d.CajaId & " (terminal " & t.Substring(0, 8) & ") mando el diagnostico de su memoria sin servidor: tiene operaciones rechazadas. Revisar en Conciliacion de ventas sin servidor.")
        Catch
        End Try
    End Sub

    ''' <summary>Los diagnosticos guardados. Sin terminal trae la lista sin
    '''  contenido; con terminal, su contenido completo.</summary>
    Public Function DiagnosticosDeTerminales(Optional ByVal terminal As String = Nothing) As List(Of DiagnosticoTerminalGuardadoDTO)
        Dim res As New List(Of DiagnosticoTerminalGuardadoDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT tc.terminal, tc.serie, tc.caja_id, COALESCE(c.descripcion,''), tc.diagnostico_en, COALESCE(u.nombre,''), tc.diagnostico::text FROM ven_terminales_contingencia tc LEFT JOIN cat_cajas c ON c.id=tc.caja_id LEFT JOIN sis_usuarios u ON u.id=tc.diagnostico_usuario_id WHERE tc.diagnostico IS NOT NULL AND (@t::text IS NULL OR tc.terminal=@t::text) ORDER BY tc.diagnostico_en DESC", cn)
                ' A blank argument becomes NULL, which disables the filter in the query and lists
                ' every terminal with a diagnostic.
                cmd.Parameters.AddWithValue("@t", If(String.IsNullOrWhiteSpace(terminal), CType(DBNull.Value, Object), CType(terminal.Trim().ToLowerInvariant(), Object)))
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        ' In list mode the content column is still read but left as Nothing; it is
                        ' filled only when a terminal was given.
                        res.Add(New DiagnosticoTerminalGuardadoDTO With {.Terminal = r.GetString(0), .Serie = r.GetString(1), .CajaId = If(r.IsDBNull(2), CType(Nothing, Integer?), r.GetInt32(2)), .CajaNombre = r.GetString(3), .Recibido = If(r.IsDBNull(4), CType(Nothing, DateTime?), r.GetDateTime(4)), .Usuario = r.GetString(5), .Datos = If(String.IsNullOrWhiteSpace(terminal), Nothing, r.GetString(6))})
                    End While
                End Using
            End Using
        End Using
        Return res
    End Function

    ''' <summary>Terminales de contingencia y cuanto de lo que llevan esta
    '''  registrado en el servidor, por serie: folios recibidos y su importe,
    '''  ventas en cola, rechazadas, atendidas y folios faltantes (hasta 200).</summary>
    Public Function Conciliar(Optional ByVal cajaId As Integer? = Nothing) As List(Of ConciliacionTerminalDTO)
        Dim res As New List(Of ConciliacionTerminalDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim colas As New Dictionary(Of String, List(Of FolioEnColaDTO))
            ' A null cajaId becomes SQL NULL, which disables the register filter.
            Using cmd As New NpgsqlCommand("SELECT tc.terminal, tc.serie, tc.caja_id, COALESCE(c.descripcion,''), tc.ultimo_contacto, tc.ultimo_folio_declarado, tc.en_cola::text FROM ven_terminales_contingencia tc LEFT JOIN cat_cajas c ON c.id = tc.caja_id WHERE (@caja::int IS NULL OR tc.caja_id = @caja::int) ORDER BY tc.serie", cn)
                cmd.Parameters.AddWithValue("@caja", If(cajaId Is Nothing, CType(DBNull.Value, Object), CObj(cajaId)))
                Using r = cmd.ExecuteReader
                    While r.Read()
                        Dim fila As New ConciliacionTerminalDTO With {.Terminal = r.GetString(0), .Serie = r.GetString(1), .CajaId = If(r.IsDBNull(2), CType(Nothing, Integer?), r.GetInt32(2)), .CajaNombre = r.GetString(3), .UltimoContacto = If(r.IsDBNull(4), CType(Nothing, DateTime?), r.GetDateTime(4)), .UltimoFolioDeclarado = r.GetInt64(5)}
                        Dim cola As New List(Of FolioEnColaDTO)
                        ' The stored queue is the JSON array written by RegistrarEstadoTerminal. A
                        ' missing rechazada key counts as not rejected.
                        Using dec As JsonDocument = JsonDocument.Parse(r.GetString(6))
                            For Each el In dec.RootElement.EnumerateArray()
                                Dim item As New FolioEnColaDTO With {.Folio = el.GetProperty("folio").GetInt64(), .Total = el.GetProperty("total").GetDecimal()}
                                Dim rechazada As JsonElement
                                item.Rechazada = el.TryGetProperty("rechazada", rechazada) AndAlso rechazada.GetBoolean()
                                cola.Add(item)
                            Next
                        End Using
                        ' Queues are kept by terminal so the second pass can find them after the
                        ' reader is closed.
                        colas(fila.Terminal) = cola
                        res.Add(fila)
                    End While
                End Using
            End Using
            For Each fila In res
                ' Folios de la serie que ya tiene el servidor e importe de los no cancelados.
                Dim loRecibido As New HashSet(Of Long)
                ' Cancelled documents add 0 to the amount but their folio still counts as
                ' received.
                Using cmd As New NpgsqlCommand("SELECT folio, CASE WHEN COALESCE(estatus,'')<>'CANCELADO' THEN total ELSE 0 END FROM ven_documentos WHERE serie=@s", cn)
                    cmd.Parameters.AddWithValue("@s", fila.Serie)
                    Using r = cmd.ExecuteReader
                        While r.Read()
                            loRecibido.Add(r.GetInt64(0))
                            fila.ImporteRecibido += r.GetDecimal(1)
                        End While
                    End Using
                End Using
                fila.Recibidas = loRecibido.Count
                Dim cola = colas(fila.Terminal)
                ' The range to check runs up to the larger of the declared folio and the highest
                ' received. With declared 10 and received 1 to 8 plus 12, it runs to 12.
                Dim hasta = Math.Max(fila.UltimoFolioDeclarado, If(loRecibido.Count > 0, loRecibido.Max(), 0L))
                ' Every queued folio, rejected ones included, is excluded from the missing list
                ' because the tablet still holds it.
                Dim postergados As New HashSet(Of Long)(cola.Select(Function(c) c.Folio))
                fila.UltimoFolioDeclarado = hasta
                ' These are queue items the server has not received yet. EnCola, its amount and
                ' the rejected count come only from them.
                Dim faltantes = cola.Where(Function(c) Not loRecibido.Contains(c.Folio)).ToList
                fila.EnCola = faltantes.Count
                fila.ImporteEnCola = faltantes.Sum(Function(c) c.Total)
                fila.Rechazadas = Enumerable.Count(faltantes, Function(c) c.Rechazada)
                ' Los atendidos se cruzan por la serie actual.
                Dim atendidos As New Dictionary(Of Long, FolioAtendidoDTO)
                Using cmd As New NpgsqlCommand("SELECT a.folio, a.nota, COALESCE(u.nombre,''), a.fecha FROM ven_folios_contingencia_atendidos a LEFT JOIN sis_usuarios u ON u.id = a.usuario_id WHERE a.serie=@s ORDER BY a.folio", cn)
                    cmd.Parameters.AddWithValue("@s", fila.Serie)
                    Using r = cmd.ExecuteReader
                        While r.Read()
                            atendidos(r.GetInt64(0)) = New FolioAtendidoDTO With {.Folio = r.GetInt64(0), .Nota = r.GetString(1), .Usuario = r.GetString(2), .Fecha = r.GetDateTime(3)}
                        End While
                    End Using
                End Using
                ' Un folio del rango que no llego, no esta en cola y no fue
                ' atendido es un faltante.
                For folio As Long = 1 To hasta
                    If atendidos.ContainsKey(folio) AndAlso Not loRecibido.Contains(folio) Then fila.Atendidos.Add(atendidos(folio))
                    If Not loRecibido.Contains(folio) AndAlso Not postergados.Contains(folio) AndAlso Not atendidos.ContainsKey(folio) Then fila.Faltantes.Add(folio) : If fila.Faltantes.Count >= 200 Then Exit For
                Next
                ' Missing folios take priority over queued ones: a series with both is reported as
                ' FALTAN.
                fila.Estado = If(fila.Faltantes.Count > 0, "FALTAN", If(fila.EnCola > 0, "EN_COLA", "CUADRA"))
            Next
        End Using
        Return res
    End Function

    ''' <summary>Da de baja folios faltantes de una serie con una nota
    '''  obligatoria: queda registrado quien, cuando y por que. Solo se aceptan
    '''  folios que la conciliacion da como faltantes.</summary>
    Public Function AtenderFaltantes(req As AtenderFaltantesRequestDTO, usuarioId As Integer) As Integer
        Dim nota = If(req.Nota, "").Trim()
        If nota.Length < 5 Then Throw New InvalidOperationException("Escribe la nota: por que se da por atendido (minimo 5 letras). Es lo que vera el auditor.")
        If req.Folios Is Nothing OrElse req.Folios.Count = 0 Then Throw New InvalidOperationException("Elige al menos un folio.")
        ' La conciliacion dice que folios faltan.
        Dim fila = Conciliar().FirstOrDefault(Function(x) String.Equals(x.Serie, req.Serie, StringComparison.OrdinalIgnoreCase))
        If fila Is Nothing Then Throw New InvalidOperationException("No existe esa serie de tableta.")
        Dim invalidos = req.Folios.Where(Function(f) Not fila.Faltantes.Contains(f)).ToList
        ' The whole request is rejected if any folio is invalid, before anything is written.
        If invalidos.Count > 0 Then Throw New InvalidOperationException("Estos folios no son faltantes (ya llegaron, estan en cola o ya se atendieron): " & String.Join(", ", invalidos))
        Dim n As Integer = 0
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion() : cn.Open()
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                ' Duplicates in the request are collapsed. ON CONFLICT DO NOTHING makes an
                ' existing row add 0, so n counts only the rows actually inserted.
                For Each f In req.Folios.Distinct()
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_folios_contingencia_atendidos (serie, folio, nota, usuario_id) VALUES (@s,@f,@n,@u) ON CONFLICT DO NOTHING", cn, tx)
                        cmd.Parameters.AddWithValue("@s", fila.Serie) : cmd.Parameters.AddWithValue("@f", f) : cmd.Parameters.AddWithValue("@n", nota) : cmd.Parameters.AddWithValue("@u", usuarioId)
                        n += cmd.ExecuteNonQuery()
                    End Using
                Next
                ' All inserts commit together. If one throws, the transaction is disposed without
                ' a commit and none are kept.
                tx.Commit()
            End Using
        End Using
        Return n
    End Function

    ''' <summary>Si alguna tableta de la caja tiene ventas sin entregar,
    '''  devuelve por que no se puede cerrar el turno; si no, Nothing. La
    '''  terminal indicada en exceptoTerminal no se toma en cuenta.</summary>
    Public Function MotivoParaNoCerrar(ByVal cajaId As Integer, Optional ByVal exceptoTerminal As String = Nothing) As String
        ' EnCola counts only queued folios the server has not received, rejected ones included.
        ' The excluded terminal is compared ignoring case.
        Dim lista = Conciliar(cajaId).Where(Function(t) t.EnCola > 0 AndAlso (String.IsNullOrEmpty(exceptoTerminal) OrElse Not String.Equals(t.Terminal, exceptoTerminal, StringComparison.OrdinalIgnoreCase))).ToList()
        If lista.Count = 0 Then Return Nothing
        Dim suma = lista.Sum(Function(t) t.EnCola)
        Dim importe = lista.Sum(Function(t) t.ImporteEnCola)
        ' One sale reads "1 venta" and three read "3 ventas". The amount uses N2 in invariant
        ' culture, so 1234.5 is shown as "1,234.50".
        Return "Esta caja tiene " & suma & If(suma = 1, " venta", " ventas") & " de tableta sin entregar (" & importe.ToString("N2", CultureInfo.InvariantCulture) & "). La tableta las entrega sola al conectarse; hasta entonces el turno no se puede cerrar o esas ventas quedarian fuera del corte."
    End Function

    ''' <summary>
    ''' This counts the same rows that ListarRevisiones(True, ...) lists, without a limit.
    ''' </summary>
    Public Function RevisionesPendientes() As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM ven_documentos_revision WHERE revisado_en IS NULL", cn)
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

End Module
