Imports System.Globalization
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading
Imports Microsoft.Data.Sqlite

Namespace Offline

    ''' <summary>
    ''' Lo que mueve la contingencia: preparar la caja (paquete y llave del servidor), el reloj que
    ''' la mantiene al dia, la cola de ventas y operaciones de turno firmadas con la llave de la
    ''' terminal, el mapa de turnos locales a turnos del servidor y la autorizacion de supervisor
    ''' sin servidor.
    ''' </summary>
    Partial Public NotInheritable Class ContingenciaCliente

        ''' <summary>Verdadero mientras una preparacion de la caja esta en curso.</summary>
        Private Shared ReadOnly Property _listoParaPuenteo As Boolean
            Get
                Return Volatile.Read(_preparando) = 1
            End Get
        End Property

        ''' <summary>La version del paquete que tiene la caja; Nothing sin paquete.</summary>
        Private Shared ReadOnly Property LlavePaquete As String
            Get
                Return CatalogoLocal.Paquete?.Version
            End Get
        End Property

        Private Shared Function TerminalCanon() As String
            Return If(_terminal, "").Trim().ToLowerInvariant()
        End Function

        ''' <summary>Cada minuto: credito, supervisores y el paquete de la caja (Preparar decide si toca).</summary>
        Private Shared Sub IniciarReloj()
            If _reloj IsNot Nothing Then Return
            _reloj = New System.Threading.Timer(Sub(o)
                                                    RefrescarCredito()
                                                    RefrescarSupervisores()
                                                    If _cajaId > 0 Then Preparar(_cajaId)
                                                End Sub, Nothing, 60000, 60000)
        End Sub

        ''' <summary>Despues de entregar la cola, se vuelven a bajar credito, supervisores y paquete.</summary>
        Private Shared Sub RefrescarInstantaneas()
            RefrescarCredito(True)
            RefrescarSupervisores(True)
            If _cajaId > 0 Then Preparar(_cajaId)
        End Sub

        ''' <summary>
        ''' Baja el paquete de la caja (o confirma que no cambio) y, si la caja no tiene llave o es
        ''' otra caja, pide su llave de firma; guarda todo en el almacen local y habilita la contingencia.
        ''' </summary>
        Private Shared Sub PrepararAhora(cajaId As Integer)
            Try
                Dim version = If(cajaId = _cajaId, LlavePaquete, Nothing)
                Dim r = ClienteApi.OffCrudoGet("/api/pos/paquete-contingencia?cajaId=" & cajaId.ToString(_inv) &
                                               "&version=" & Uri.EscapeDataString(If(version, "")))
                If r.Item1 <> 200 Then Nota("paquete: " & r.Item1.ToString(_inv)) : Return
                Dim paquete As String = r.Item2
                If Campo(JsonNode.Parse(paquete), "sinCambios")?.ToString() = "true" Then paquete = OfflineStore.LeerValor("paquete")
                Dim llave As String = OfflineStore.LeerValor("llave")
                Dim serie As String = _serie
                If _llave Is Nothing OrElse cajaId <> _cajaId OrElse String.IsNullOrEmpty(llave) Then
                    Dim k = ClienteApi.OffCrudoPost("/api/pos/contingencia/llave",
                        New JsonObject From {{"CajaId", cajaId}, {"Terminal", _terminal}}.ToJsonString(), Guid.NewGuid().ToString())
                    If k.Item1 <> 200 Then Nota("llave: " & k.Item1.ToString(_inv)) : Return
                    Dim dto = JsonSerializer.Deserialize(Of LlaveContingenciaDTO)(k.Item2, _json)
                    llave = dto.LlaveBase64
                    serie = If(dto.Serie, "")
                End If
                If String.IsNullOrEmpty(paquete) OrElse String.IsNullOrEmpty(llave) OrElse Not CatalogoLocal.Cargar(paquete) Then Return
                OfflineStore.GuardarValor("paquete", paquete)
                OfflineStore.GuardarValor("llave", llave)
                OfflineStore.GuardarValor("serie", serie)
                OfflineStore.GuardarValor("cajaId", cajaId.ToString(_inv))
                _llave = Convert.FromBase64String(llave)
                _serie = serie
                _cajaId = cajaId
                ModoOffline.Habilitada = True
                _ultimaPreparacion = DateTime.UtcNow
                RefrescarCredito(True)
                RefrescarSupervisores(True)
            Catch ex As Exception
                Nota("preparar: " & ex.Message)
            Finally
                Volatile.Write(_preparando, 0)
            End Try
        End Sub

        ''' <summary>El turno del servidor que le toco al turno local (id negativo); 0 si aun no hay.</summary>
        Private Shared Function IdReal(idLocal As Long) As Long
            Dim real As Long
            Long.TryParse(OfflineStore.LeerValor("map:" & idLocal.ToString(_inv)), NumberStyles.Integer, _inv, real)
            Return real
        End Function

        ''' <summary>Al entregar una apertura, el turno local -seq queda ligado al documentoId que dio el servidor.</summary>
        Private Shared Sub GuardarMapa(seq As Long, respuestaJson As String)
            Try
                Dim raiz = JsonNode.Parse(respuestaJson)
                Dim real = CLng(Dec(If(Campo(raiz, "documentoId"), Campo(raiz, "id"))))
                If real > 0 Then OfflineStore.GuardarValor("map:" & (-seq).ToString(_inv), real.ToString(_inv))
            Catch ex As Exception
                Nota("mapa: " & ex.Message)
            End Try
        End Sub

        ''' <summary>La firma de una operacion de turno sin servidor (la revisa ContingenciaVentaPos.ValidarFechaDeTurno).</summary>
        Private Shared Function ContingenciaDeTurno(intento As String, op As String, fecha As String, cajaId As Integer,
                                                    usuarioId As Integer, turnoId As Long, importe As Decimal) As JsonObject
            Dim canon = String.Join("|", {"v1", intento, TerminalCanon(), op, fecha, cajaId.ToString(_inv),
                                          usuarioId.ToString(_inv), turnoId.ToString(_inv), Num(importe)})
            Return New JsonObject From {
                {"IntentoId", intento}, {"FechaOriginal", fecha}, {"Terminal", TerminalCanon()},
                {"Canon", canon}, {"Firma", ContingenciaVentaPos.FirmarCanon(_llave, canon)}}
        End Function

        ''' <summary>Una venta sin servidor a la cola, con su folio de la serie de la terminal y su firma.</summary>
        Private Shared Sub ColaNueva(cx As SqliteConnection, intento As String, raiz As JsonNode, cajaSesion As Long,
                                     lineas As List(Of LineaVentaDTO), pagos As List(Of PagoDTO), total As Decimal,
                                     porFiar As String, creditoAutorizoId As Integer, ByRef idLocal As Long)
            Dim folio As Long = 1
            Using cmd = cx.CreateCommand()
                cmd.CommandText = "SELECT valor FROM kv WHERE clave='folio'"
                Dim v = cmd.ExecuteScalar()
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then folio = CLng(Val(Convert.ToString(v, _inv))) + 1
            End Using
            Dim fecha = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", _inv)
            Dim canon = ArmarCanon(intento, TerminalCanon(), _serie, folio, fecha, cajaSesion, total, lineas, pagos)
            Dim cont As New JsonObject From {
                {"FechaOriginal", fecha}, {"Terminal", TerminalCanon()}, {"Serie", _serie}, {"Folio", folio},
                {"Canon", canon}, {"Firma", ContingenciaVentaPos.FirmarCanon(_llave, canon)},
                {"CatalogoVersion", LlavePaquete}}
            If porFiar IsNot Nothing AndAlso creditoAutorizoId > 0 Then cont("AutorizoCreditoId") = creditoAutorizoId
            DirectCast(raiz, JsonObject)("Contingencia") = cont
            idLocal = InsertarEnCola(cx, "VENTA", "/api/documentos/venta", intento, raiz.ToJsonString(), cajaSesion)
            OfflineStore.Ejecutar(cx, "INSERT OR REPLACE INTO kv (clave, valor) VALUES ('folio', @v)", ("@v", CObj(folio.ToString(_inv))))
        End Sub

        Private Shared Function InsertarEnCola(cx As SqliteConnection, tipo As String, ruta As String, intento As String,
                                               cuerpo As String, turno As Long) As Long
            OfflineStore.Ejecutar(cx, "INSERT INTO cola (tipo, ruta, intento, cuerpo, turno_local, creado) VALUES (@t, @r, @i, @c, @l, @f)",
                ("@t", CObj(tipo)), ("@r", CObj(ruta)), ("@i", CObj(intento)), ("@c", CObj(cuerpo)),
                ("@l", If(turno < 0, CObj(turno.ToString(_inv)), DBNull.Value)), ("@f", CObj(OfflineStore.Ahora())))
            Using cmd = cx.CreateCommand()
                cmd.CommandText = "SELECT last_insert_rowid()"
                Return Convert.ToInt64(cmd.ExecuteScalar())
            End Using
        End Function

        ''' <summary>
        ''' Abrir, cerrar, movimientos de caja, cobros y pagos a proveedor sin servidor: a la cola con
        ''' su firma de turno. La apertura contesta el turno local -seq y lo guarda como turno de la
        ''' caja. Nothing: esa escritura necesita el servidor (no lleva firma de turno).
        ''' </summary>
        Private Shared Function EscrituraDeTurno(camino As String, json As String, intento As String) As HttpResponseMessage
            If _llave Is Nothing OrElse Not ModoOffline.Habilitada Then Return Nothing
            Dim raiz = TryCast(JsonNode.Parse(json), JsonObject)
            If raiz Is Nothing Then Return Nothing
            Dim tipo As String, op As String, importe As Decimal
            Select Case camino
                Case "/api/caja/abrir" : tipo = "ABRIR" : op = "ABRIR" : importe = Dec(Campo(raiz, "FondoInicial"))
                Case "/api/caja/cerrar" : tipo = "CIERRE" : op = "CERRAR" : importe = Dec(Campo(raiz, "EfectivoContado"))
                Case "/api/caja/movimiento-manual" : tipo = "MOVIMIENTO" : op = "MOVIMIENTO" : importe = Dec(Campo(raiz, "Importe"))
                Case "/api/cxc/cobro"
                    tipo = "COBRO" : op = "COBRO"
                    importe = If(TryCast(Campo(raiz, "Pagos"), JsonArray), New JsonArray()).Sum(Function(p) Dec(Campo(p, "Importe")))
                Case "/api/cxp/pago"
                    tipo = "PAGO_PROV" : op = "PAGO_PROV"
                    importe = If(TryCast(Campo(raiz, "Aplicaciones"), JsonArray), New JsonArray()).Sum(Function(p) Dec(Campo(p, "Importe")))
                Case Else
                    Return Nothing
            End Select
            Dim fecha = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", _inv)
            Dim usuarioId = CInt(Dec(Campo(raiz, "UsuarioId")))
            Dim turnoId = If(tipo = "ABRIR", 0L, CLng(Dec(Campo(raiz, "CajaSesionId"))))
            If tipo <> "ABRIR" AndAlso turnoId = 0 Then Return Error400("No hay un turno abierto en esta caja.")
            SyncLock _candadoTurno
                Dim turno = LeerTurno()
                Dim cajaId = If(tipo = "ABRIR", CInt(Dec(Campo(raiz, "CajaId"))), CInt(TLong(turno, "cajaId")))
                If cajaId <= 0 Then cajaId = _cajaId
                If tipo = "ABRIR" AndAlso turno IsNot Nothing AndAlso TAbierta(turno) Then Return Error400("Esta caja ya tiene un turno abierto.")
                raiz("Contingencia") = ContingenciaDeTurno(intento, op, fecha, cajaId, usuarioId, turnoId, importe)
                Dim seq As Long = 0
                OfflineStore.Transaccion(Sub(cx) seq = InsertarEnCola(cx, tipo, camino, intento, raiz.ToJsonString(), turnoId))
                If tipo = "ABRIR" Then
                    GuardarTurno(New JsonObject From {
                        {"id", -seq}, {"local", True}, {"abierta", True}, {"usuarioId", usuarioId},
                        {"sucursalId", CInt(Dec(Campo(raiz, "SucursalId")))}, {"cajaId", cajaId},
                        {"dto", New JsonObject From {
                            {"id", -seq}, {"cajaId", cajaId}, {"usuarioAperturaId", usuarioId},
                            {"sucursalId", CInt(Dec(Campo(raiz, "SucursalId")))}, {"fondoInicial", importe},
                            {"fechaApertura", fecha}, {"cajaDescripcion", "Caja " & cajaId.ToString(_inv)}}}})
                    Try : RaiseEvent ColaCambio() : Catch : End Try
                    Return Resp(200, "{""documentoId"":" & (-seq).ToString(_inv) & "}")
                End If
                If tipo = "CIERRE" AndAlso turno IsNot Nothing AndAlso (TLong(turno, "id") = turnoId OrElse IdReal(TLong(turno, "id")) = turnoId) Then
                    turno("abierta") = False
                    turno("cierre") = New JsonObject From {{"fecha", fecha}, {"contado", importe}}
                    GuardarTurno(turno)
                End If
                Try : RaiseEvent ColaCambio() : Catch : End Try
                Return Resp(200, "{""documentoId"":" & (-seq).ToString(_inv) & ",""ok"":true}")
            End SyncLock
        End Function

        ''' <summary>
        ''' Antes de entregar: lo hecho en un turno local (CajaSesionId negativo) va al turno que le
        ''' dio el servidor, y la firma se rehace con ese turno. False: ese turno nunca se abrio alla.
        ''' </summary>
        Private Shared Function PrepararCuerpo(tipo As String, ByRef cuerpo As String) As Boolean
            Dim raiz = TryCast(JsonNode.Parse(cuerpo), JsonObject)
            If raiz Is Nothing Then Return True
            Dim local As Long = CLng(Dec(Campo(raiz, "CajaSesionId")))
            If local >= 0 Then Return True
            Dim real = IdReal(local)
            If real <= 0 Then Return False
            For Each item In raiz.ToList()
                If String.Equals(item.Key, "CajaSesionId", StringComparison.OrdinalIgnoreCase) Then raiz(item.Key) = real
            Next
            Dim cont = TryCast(Campo(raiz, "Contingencia"), JsonObject)
            Dim canon = Campo(cont, "Canon")?.ToString()
            If canon IsNot Nothing AndAlso _llave IsNot Nothing Then
                Dim partes = canon.Split("|"c)
                ' La venta lleva el turno en la septima parte; una operacion de turno, en la octava.
                Dim i = If(tipo = "VENTA", 6, 7)
                If partes.Length > i AndAlso partes(i) = local.ToString(_inv) Then
                    partes(i) = real.ToString(_inv)
                    canon = String.Join("|", partes)
                    For Each item In cont.ToList()
                        If String.Equals(item.Key, "Canon", StringComparison.OrdinalIgnoreCase) Then cont(item.Key) = canon
                        If String.Equals(item.Key, "Firma", StringComparison.OrdinalIgnoreCase) Then cont(item.Key) = ContingenciaVentaPos.FirmarCanon(_llave, canon)
                    Next
                End If
            End If
            cuerpo = raiz.ToJsonString()
            Return True
        End Function

        ''' <summary>Sin servidor autoriza la clave de 4 digitos de un supervisor que la caja ya trae (ClaveLocal).</summary>
        Private Shared Function AutorizarSupervisorLocal(json As String) As String
            Dim raiz = JsonNode.Parse(json)
            Return ClaveLocal(If(Campo(raiz, "Password")?.ToString(), ""))
        End Function

        ''' <summary>PBKDF2-SHA256 de 32 bytes: el verificador "iteraciones:sal:hash" de los usuarios locales.</summary>
        Private Shared Function Huella(password As String, sal As Byte(), iteraciones As Integer) As Byte()
            Return Net48Compat.Pbkdf2(If(password, ""), sal, iteraciones, HashAlgorithmName.SHA256, 32)
        End Function

        ''' <summary>
        ''' Tras entrar con servidor: el verificador de la contrasena (PBKDF2 con sal propia) y el
        ''' contexto de la sesion quedan en el almacen local, que es lo que LoginLocal revisa sin servidor.
        ''' </summary>
        Public Shared Sub RecordarUsuario(usuario As String, password As String, contextoJson As String)
            Try
                If Not OfflineStore.Abierto OrElse String.IsNullOrEmpty(usuario) OrElse String.IsNullOrEmpty(contextoJson) Then Return
                Dim sal = New Byte(15) {}
                Using rng = RandomNumberGenerator.Create()
                    rng.GetBytes(sal)
                End Using
                Const iteraciones As Integer = 100000
                Dim verificador = iteraciones.ToString(_inv) & ":" & Convert.ToBase64String(sal) & ":" &
                                  Convert.ToBase64String(Huella(password, sal, iteraciones))
                OfflineStore.Transaccion(Sub(cx) OfflineStore.Ejecutar(cx,
                    "INSERT OR REPLACE INTO usuarios (usuario, verificador, contexto, actualizado) VALUES (@u, @v, @c, @a)",
                    ("@u", CObj(usuario.ToLowerInvariant())), ("@v", CObj(verificador)), ("@c", CObj(contextoJson)),
                    ("@a", CObj(DateTime.UtcNow.ToString("o", _inv)))))
            Catch ex As Exception
                Nota("recordar usuario: " & ex.Message)
            End Try
        End Sub

        ''' <summary>En el corte sin servidor: las ventas que el turno trae en cola, por forma de pago.</summary>
        Private Shared Sub ResumenSinServidor(t As JsonObject, sb As StringBuilder, ancho As Integer, pesos As Func(Of Decimal, String))
            Dim conocidas = FormasConocidas()
            Dim ventas = VentasDeCola(TLong(t, "id"), 0)
            sb.AppendLine(("Ventas sin servidor: " & ventas.Count.ToString(_inv)).PadRight(ancho))
            Dim porForma As New SortedDictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
            For Each v In ventas
                For Each pg In v.Item2
                    Dim f As (String, String) = Nothing
                    Dim nombre = If(conocidas.TryGetValue(pg.FormaPagoId, f), f.Item2, "Forma " & pg.FormaPagoId.ToString(_inv))
                    porForma(nombre) = If(porForma.ContainsKey(nombre), porForma(nombre), 0D) + pg.Importe
                Next
            Next
            For Each par In porForma
                sb.AppendLine(("  " & par.Key & ": " & pesos(par.Value)).PadRight(ancho))
            Next
        End Sub

    End Class

End Namespace
