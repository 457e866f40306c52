Imports Npgsql
Imports Serilog

''' <summary>
''' LOS CANALES DE WHATSAPP.
'''
''' Sin canales, toda la empresa tenia UN solo numero de WhatsApp. Pero en la
''' vida real un negocio quiere varios numeros, y cada uno con su destino distinto:
'''   - los recordatorios salen de un numero del area de COBRANZA;
'''   - los comprobantes de pago cargados por el cliente llegan a un numero de
'''     FACTURACION;
'''   - los pedidos entran por OTRO numero y los toma el area de PEDIDOS.
'''
''' Un canal es ese numero con su configuracion: el flujo al que esta dedicado, su
''' horario de trabajo, su limite de mensajes (el de Meta para numeros nuevos) y
''' los usuarios que atienden ahi. Como el numero de Meta y el identificador de
''' empresa no se hablan directo —que es justo el motivo de la cola de
''' datos—, un canal nuevo le pertenece a una empresa y Meta nos manda
''' el numero; este archivo es el que los enlaza.
'''
''' Fuera del backend nunca se tocan wha_canales ni
''' wha_canal_usuarios: lo unico que usa el resto del sistema es la lista de canales
''' del usuario y el canal PREDETERMINADO de cada flujo, que son funciones estaticas
''' que reciben la conexion ya abierta, igual que ResolverSegmento y
''' clientes_segmentos.
''' </summary>
Public Module WhatsAppCanalesPos

    ''' <summary>DTO PLANO, CON LOS USUARIOS DEL CANAL ADENTRO: en la pantalla el admin
    ''' arma el canal y elige los usuarios que lo atienden en el mismo formulario, y
    ''' separarlos obligaria a dos viajes y a un estado rarisimo. Un canal casi nunca
    ''' tiene mas de tres o cuatro usuarios, asi que la lista viaja chiquita.</summary>
    Public Class CanalDTO

        ''' <summary>
        ''' 0 means a new channel for Guardar. Any other value edits that row.
        ''' </summary>
        Public Property Id As Integer
        ''' <summary>La clave corta y ESTABLE del canal, con la que el resto del sistema
        ''' lo alcanza sin importar como cambie su nombre en la pantalla: "COBRANZA",
        ''' "PEDIDOS"... Meta solo conoce su numero de telefono, asi que el sistema
        ''' necesita un trato aparte y humano para sus propias reglas.</summary>
        Public Property Codigo As String = ""
        ''' <summary>Como aparece en la pantalla ("Cobranza", "Venta al publico"). Es lo
        ''' que se le muestra al admin y que aparece en la bitacora.</summary>
        Public Property Nombre As String = ""
        ''' <summary>A que flujo esta dedicado: COBRANZA, FACTURACION, PEDIDOS,
        ''' MARKETING o GENERAL. Un mismo numero se puede usar para varios flujos,
        ''' pero el habitual es uno por canal (eso es lo que ve el cliente, un numero de
        ''' WhatsApp "de cobranza" y otro "de ventas").</summary>
        Public Property Flujo As String = "GENERAL"
        ''' <summary>
        ''' Only enabled channels are picked by CanalPorOmision and CanalDelFlujo. CanalDelNumero
        ''' and CanalesDelUsuario do not filter on it.
        ''' </summary>
        Public Property Habilitado As Boolean = True
        ''' <summary>El phone_number_id que manda Meta: ES el identificador del canal.
        ''' Un canal NUEVO lo deja vacio hasta que se conecta su numero de WhatsApp
        ''' Business; lo llena el alta del numero. Se guarda igual que el
        ''' resto de los ids de Meta, tal cual viene y sin mostrarlo en la pantalla.</summary>
        Public Property PhoneNumberId As String = ""
        ''' <summary>El WABA al que pertenece el numero.</summary>
        Public Property WabaId As String = ""
        ''' <summary>El numero legible ("+54 9 11 2345-6789"); solo para que el admin lo
        ''' reconozca, el duraderamente estable es el phone_number_id.</summary>
        Public Property NumeroVisible As String = ""
        ''' <summary>Para la verificacion del webhook POR canal: cada webhook de cada
        ''' numero le hace a Meta su propio desafio de alta con su propio token. Si queda
        ''' vacio, el sistema le genera uno al guardarlo y la pantalla muestra cual
        ''' hay que pegar en la consola de Meta.</summary>
        Public Property VerifyToken As String = ""
        ''' <summary>A donde reenviar lo que entra por este canal en el relevo: cada
        ''' empresa en su pos_config y, como su legado, un numero usa la url de ahi;
        ''' cuando la respuesta esta vacia asume esa, asi que los canales de antes siguen
        ''' andando sin tocar nada. Si no, la que cargue el admin aca mismo.</summary>
        Public Property RelevoUrl As String = ""
        ''' <summary>El horario en el que el canal manda lo que esta en la cola: a una
        ''' promocion de marketing no es lo mismo que a un aviso de pedido. Horas en el
        ''' huso de la empresa, desde - hasta; si son iguales, sin tope (siempre).</summary>
        Public Property HoraInicio As Integer = 9
        ''' <summary>La otra punta del horario: a las cuantas horas se cuenta como 0
        ''' (JUSTO, pues no tiene sentido que no mande nada ni siquiera a la hora 6 y las
        ''' 20), hasta la 23, que termina a las 24.</summary>
        Public Property HoraFin As Integer = 20
        ''' <summary>Si el canal manda los domingos: los avisos de pedidos, si; los de
        ''' cobranza, casi seguro que el dueño no quiere despertar a nadie un domingo.</summary>
        Public Property EnviarDomingos As Boolean
        ''' <summary>CUANTOS mensajes por dia puede mandar el canal, para no chocar de
        ''' frente con el limite de Meta (carcelados en mayor tamaño segun la calificacion
        ''' del numero). Por omision 2000: lo que un numero ya madurado y reputacion alta
        ''' soporta sin subir solo, para que un error de Meta achique de golpe. Con cero
        ''' quiere decir SIN TOPE PROPIO y rige solo el del canal.</summary>
        Public Property LimiteDiario As Integer = 2000
        ''' <summary>Para ordenarlos en las listas.</summary>
        Public Property Orden As Integer

        ''' <summary>Un token NUEVO que escribe el admin en la pantalla: vacio = el
        ''' cambio no lo toca, asi que editar el canal ni lo borra ni obliga a volver a
        ''' cargarlo. Antes el canal, al vivir con la configuracion del negocio y no por
        ''' separado como aca, reusaba ese mismo. SE GUARDA SIEMPRE EN CIFRADO (Cifrado)
        ''' y no viaja nunca hacia afuera.</summary>
        Public Property NuevoToken As String = ""
        ''' <summary>Lo mismo para la clave del relevo: vacio = el que ya esta.</summary>
        Public Property NuevaRelevoClave As String = ""
        ''' <summary>Lo UNICO que se le devuelve al navegador de lo pesado: SI esta
        ''' cargado, nada mas. El dato viaja como esta, CIFRADO, y solo se descifra en
        ''' el proceso de salida, justo antes de hablarle a Meta.</summary>
        Public Property TieneToken As Boolean
        ''' <summary>
        ''' Set by Listar only from whether the stored column is non-empty. Guardar does not read
        ''' it.
        ''' </summary>
        Public Property TieneRelevoClave As Boolean

        ''' <summary>Los usuarios que atienden este canal. Vacio quiere decir que solo
        ''' quienes tienen permiso de ver todos los canales los ven, sin importar el
        ''' canal al que llegaron sus mensajes: es el estado que deja la migracion para
        ''' el canal que arma solo, asi que nada de lo existente se queda sin bandeja
        ''' hasta que el dueño los asigne a mano.</summary>
        Public Property Usuarios As New List(Of Integer)

        ''' <summary>El nombre con el que se lo muestra en cualquier lugar de la
        ''' pantalla: el nombre, y si no lo tiene, la clave corta.</summary>
        Public ReadOnly Property Etiqueta As String
            Get
                ' In VB, comparing Nothing with "" counts as equal, so a Nothing name also falls
                ' back to the code.
                Return If(Nombre <> "", Nombre, Codigo)
            End Get
        End Property

    End Class

    ''' <summary>Los flujos en los que se manda. GENERAL es el defecto: un canal que no
    ''' tiene otro flujo en la cabeza sirve para todo y cubre lo que no tenga canal
    ''' propio reconocible.</summary>
    Public ReadOnly FlujosConocidos As String() = {"COBRANZA", "FACTURACION", "PEDIDOS",
                                                   "MARKETING", "GENERAL"}

#Region "CONSULTAS"

    ''' <summary>LISTADO DE LOS CANALES DE UNA EMPRESA, CON SUS USUARIOS, para armar o
    ''' editar el canal. El token no viaja NUNCA: la pantalla solo necesita saber si
    ''' esta cargado, y un dato sensible no tiene por que salir del servidor aunque
    ''' salga por el acceso OK.</summary>
    Public Function Listar(empresaId As Integer) As List(Of CanalDTO)

        Dim lista As New List(Of CanalDTO)

        Using cn = Conexion.ObtenerConexion()

            cn.Open()

            ' The COALESCE calls keep nullable columns from reaching GetString as DBNull. Token
            ' and relay key leave the database only as the two booleans at the end. The ordinals
            ' in the reader below must follow this column order.
            Using cmd As New NpgsqlCommand(
                "SELECT id, codigo, nombre, flujo, habilitado, COALESCE(phone_number_id,''), COALESCE(waba_id,''),        COALESCE(numero_visible,''), COALESCE(verify_token,''), COALESCE(relevo_url,''),        hora_inicio, hora_fin, enviar_domingos, limite_diario, orden,        (COALESCE(token,'') <> ''), (COALESCE(relevo_clave,'') <> '')   FROM wha_canales WHERE empresa_id=@e ORDER BY orden, nombre", cn)

                cmd.Parameters.AddWithValue("@e", empresaId)

                Using reader = cmd.ExecuteReader()

                    While reader.Read()

                        lista.Add(New CanalDTO With {
                            .Id = reader.GetInt32(0),
                            .Codigo = reader.GetString(1),
                            .Nombre = reader.GetString(2),
                            .Flujo = reader.GetString(3),
                            .Habilitado = reader.GetBoolean(4),
                            .PhoneNumberId = reader.GetString(5),
                            .WabaId = reader.GetString(6),
                            .NumeroVisible = reader.GetString(7),
                            .VerifyToken = reader.GetString(8),
                            .RelevoUrl = reader.GetString(9),
                            .HoraInicio = reader.GetInt32(10),
                            .HoraFin = reader.GetInt32(11),
                            .EnviarDomingos = reader.GetBoolean(12),
                            .LimiteDiario = reader.GetInt32(13),
                            .Orden = reader.GetInt32(14),
                            .TieneToken = reader.GetBoolean(15),
                            .TieneRelevoClave = reader.GetBoolean(16)
                        })

                    End While

                End Using

            End Using

            ' los usuarios, de a poco: con pocos canales esta consulta por fila no
            ' se nota, y evita el hack del GROUP BY para pegar todo en una sola fila

            For Each c In lista

                ' Users are read only after the channel reader is closed. Npgsql allows one open
                ' reader per connection, so this loop cannot run inside the first one. It costs
                ' one query per channel.
                Using cmd As New NpgsqlCommand(
                    "SELECT usuario_id FROM wha_canal_usuarios WHERE canal_id=@c ORDER BY usuario_id", cn)

                    cmd.Parameters.AddWithValue("@c", c.Id)

                    Using reader = cmd.ExecuteReader()

                        While reader.Read()
                            c.Usuarios.Add(reader.GetInt32(0))
                        End While

                    End Using

                End Using

            Next

        End Using

        Return lista

    End Function

    ''' <summary>CUAL ES EL CANAL DE UN NUMERO DE META: el que llego un webhook o salio
    ''' un envio, que manda a los motores y a la API a escribir en el canal que les
    ''' corresponde. Sin numero se usa el canal por omision; si el numero es desconocido
    ''' (un numero nuevo que todavia no se dio de alta como canal) se devuelve 0 y se
    ''' dice en el log: es un aviso de los que conviene ver y no silenciar por completo.</summary>
    Public Function CanalDelNumero(cn As NpgsqlConnection, empresaId As Integer,
                                   phoneNumberId As String) As Integer

        ' Without a phone number id the default channel is returned. That is also 0 when the
        ' company has no enabled channel.
        If String.IsNullOrWhiteSpace(phoneNumberId) Then Return CanalPorOmision(cn, empresaId)

        Using cmd As New NpgsqlCommand(
            "SELECT id FROM wha_canales WHERE empresa_id=@e AND phone_number_id=@p", cn)

            cmd.Parameters.AddWithValue("@e", empresaId)
            ' Trimmed, exact match, scoped to the company. Disabled channels are not filtered out,
            ' so a switched-off number still resolves to its channel.
            cmd.Parameters.AddWithValue("@p", phoneNumberId.Trim())

            Dim dato = cmd.ExecuteScalar()

            If dato IsNot Nothing AndAlso dato IsNot DBNull.Value Then Return Convert.ToInt32(dato)

        End Using

        Log.Warning("WhatsApp: llego un evento del numero {Phone}, que no esta dado de alta como canal", phoneNumberId)

        ' 0 means no channel. Callers must treat it as "none" and not as a valid id.
        Return 0

    End Function

    ''' <summary>EL CANAL PREDETERMINADO DE UNA EMPRESA: el primero habilitado, por orden
    ''' y despues por id. Es a donde caen los mensajes sin numero conocido y los
    ''' recordatorios cuando el que les corresponde no esta listo.</summary>
    Public Function CanalPorOmision(cn As NpgsqlConnection, empresaId As Integer) As Integer

        Using cmd As New NpgsqlCommand(
            "SELECT id FROM wha_canales WHERE empresa_id=@e AND habilitado=true ORDER BY orden, id LIMIT 1", cn)

            cmd.Parameters.AddWithValue("@e", empresaId)

            Dim dato = cmd.ExecuteScalar()

            ' 0 when the company has no enabled channel. Ordering by orden then id makes the pick
            ' repeatable when several share the same orden.
            Return If(dato Is Nothing OrElse dato Is DBNull.Value, 0, Convert.ToInt32(dato))

        End Using

    End Function

    ''' <summary>EL CANAL PREDETERMINADO DEL ENVIO A UN FLUJO: el primer canal
    ''' habilitado, por orden y por id, dedicado a esa area y, si no hay uno de ella, el
    ''' primero habilitado. Con esto el default puede ser un numero de cobranza nomas y
    ''' la factura o el saludo no van por alli si hay otro numero para eso; y si no
    ''' existe ninguno dedicado, todo se cubre con el mismo de siempre.</summary>
    Public Function CanalDelFlujo(cn As NpgsqlConnection, empresaId As Integer, flujo As String) As Integer

        Using cmd As New NpgsqlCommand(
            "SELECT id FROM wha_canales WHERE empresa_id=@e AND habilitado=true AND flujo=@f ORDER BY orden, id LIMIT 1", cn)

            cmd.Parameters.AddWithValue("@e", empresaId)
            ' A null flow is looked up as GENERAL. The value is not upper-cased here, so callers
            ' must pass it in the stored upper-case form.
            cmd.Parameters.AddWithValue("@f", If(flujo, "GENERAL"))

            Dim dato = cmd.ExecuteScalar()

            If dato IsNot Nothing AndAlso dato IsNot DBNull.Value Then Return Convert.ToInt32(dato)

        End Using

        ' With no enabled channel for that flow, the company default is used, which may be
        ' dedicated to a different flow. That can also be 0.
        Return CanalPorOmision(cn, empresaId)

    End Function

    ''' <summary>CUALES CANALES PUEDE VER UNA PERSONA: los suyos; y los que conoce la
    ''' empresa, si el perfil tiene el permiso para ver todos los canales. Los canales
    ''' que no tienen a nadie asignado los ven solo los que ven todos: es el modo de que
    ''' ni un numero nuevo ni el canal armado de ultima queden sin una bandeja a donde
    ''' caer mientras el dueño los reparte.</summary>
    Public Function CanalesDelUsuario(empresaId As Integer, usuarioId As Integer,
                                      veTodos As Boolean) As List(Of Integer)

        Dim ids As New List(Of Integer)

        Using cn = Conexion.ObtenerConexion()

            cn.Open()

            ' With veTodos the user id is ignored and every channel of the company is listed,
            ' including disabled and unassigned ones. Otherwise the inner join leaves out any
            ' channel with no users assigned.
            Dim sql As String =
                If(veTodos,
                   "SELECT id FROM wha_canales WHERE empresa_id=@e ORDER BY orden, id",
                   "SELECT k.id FROM wha_canales k JOIN wha_canal_usuarios u ON u.canal_id = k.id  WHERE k.empresa_id=@e AND u.usuario_id=@u ORDER BY k.orden, k.id")

            Using cmd As New NpgsqlCommand(sql, cn)

                cmd.Parameters.AddWithValue("@e", empresaId)

                ' @u is added only for the query that uses it.
                If Not veTodos Then cmd.Parameters.AddWithValue("@u", usuarioId)

                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        ids.Add(reader.GetInt32(0))
                    End While
                End Using

            End Using

        End Using

        Return ids

    End Function

#End Region

#Region "MANTENIMIENTO"

    ''' <summary>GUARDAR UN CANAL, el alta y la modificacion al mismo tiempo (el id lleva
    ''' el camino). Cuando llega un token o una clave del relevo son de VERDAD: se
    ''' guardan; cuando llegan vacios quiere decir que no se tocaron, y no se borran.
    ''' Los usuarios: los de la lista van y los de antes que salieron de ella se van con
    ''' esta pasada. En un solo commit.</summary>
    Public Function Guardar(empresaId As Integer, c As CanalDTO, usuarioId As Integer) As WhatsAppPos.WhatsAppResultadoDTO

        If String.IsNullOrWhiteSpace(c.Codigo) Then
            Return New WhatsAppPos.WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "El canal necesita una clave corta (COBRANZA, PEDIDOS...)."}
        End If
        ' The name falls back to the code as typed, before the code is trimmed and upper-cased
        ' below.
        If String.IsNullOrWhiteSpace(c.Nombre) Then c.Nombre = c.Codigo

        Using cn = Conexion.ObtenerConexion()

            cn.Open()

            Using tx = cn.BeginTransaction()

                ' Inserts and edits in one statement. An Id of 0 takes the next value from the
                ' table's sequence. With a nonzero Id the ON CONFLICT branch updates that row, but
                ' only if it belongs to @e. An id from another company updates nothing and
                ' RETURNING gives no row. An empty @tok or @rc keeps the stored value through the
                ' CASE, so editing without retyping a secret never erases it.
                Using cmd As New NpgsqlCommand(
                    "INSERT INTO wha_canales (id, empresa_id, codigo, nombre, flujo, habilitado, phone_number_id, waba_id,   token, numero_visible, verify_token, relevo_url, relevo_clave, hora_inicio, hora_fin,   enviar_domingos, limite_diario, orden) VALUES (COALESCE(NULLIF(@id,0), nextval(pg_get_serial_sequence('wha_canales','id'))::int),         @e,@cod,@nom,@flu,@hab,@pn,@wb,@tok,@num,@vt,@ru,@rc,@hi,@hf,@dom,@lim,@ord) ON CONFLICT (id) DO UPDATE SET codigo=@cod, nombre=@nom, flujo=@flu, habilitado=@hab,   phone_number_id=@pn, waba_id=@wb, numero_visible=@num, verify_token=@vt, relevo_url=@ru,   token=CASE WHEN @tok='' THEN wha_canales.token ELSE @tok END,   relevo_clave=CASE WHEN @rc='' THEN wha_canales.relevo_clave ELSE @rc END,   hora_inicio=@hi, hora_fin=@hf, enviar_domingos=@dom, limite_diario=@lim, orden=@ord,   updated_at=CURRENT_TIMESTAMP WHERE wha_canales.empresa_id=@e RETURNING id", cn, tx)

                    cmd.Parameters.AddWithValue("@id", c.Id)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    ' Stored trimmed and upper-case, so "cobranza " and "COBRANZA" end up as the
                    ' same code.
                    cmd.Parameters.AddWithValue("@cod", c.Codigo.Trim().ToUpperInvariant())
                    cmd.Parameters.AddWithValue("@nom", c.Nombre.Trim())
                    ' Stored upper-case because CanalDelFlujo compares flujo by plain equality. A
                    ' blank flow becomes GENERAL.
                    cmd.Parameters.AddWithValue("@flu", If(String.IsNullOrWhiteSpace(c.Flujo),
                                                           "GENERAL", c.Flujo.Trim().ToUpperInvariant()))
                    cmd.Parameters.AddWithValue("@hab", c.Habilitado)
                    cmd.Parameters.AddWithValue("@pn", If(c.PhoneNumberId, "").Trim())
                    cmd.Parameters.AddWithValue("@wb", If(c.WabaId, "").Trim())
                    ' The token is encrypted only when one was typed. A blank or whitespace-only
                    ' value is sent as '' so the upsert keeps the stored one. On a new channel
                    ' that leaves the column as '', which Listar reports as TieneToken = False.
                    cmd.Parameters.AddWithValue("@tok", If(String.IsNullOrWhiteSpace(c.NuevoToken),
                                                           "", Cifrado.Cifrar(c.NuevoToken.Trim())))
                    cmd.Parameters.AddWithValue("@num", If(c.NumeroVisible, "").Trim())
                    ' A blank verify token is replaced by a new random one. Listar returns the
                    ' stored value, so a round trip through the screen keeps the same token and
                    ' does not regenerate it.
                    cmd.Parameters.AddWithValue("@vt", If(String.IsNullOrWhiteSpace(c.VerifyToken),
                                                          GenerarVerifyToken(), c.VerifyToken.Trim()))
                    cmd.Parameters.AddWithValue("@ru", If(c.RelevoUrl, "").Trim())
                    ' Only trimmed. Whitespace-only becomes '', which the upsert treats as "leave
                    ' the stored key as is".
                    cmd.Parameters.AddWithValue("@rc", If(c.NuevaRelevoClave, "").Trim())
                    ' Start hour is clamped to 0..23 and end hour to 0..24, so HoraInicio = -2 is
                    ' saved as 0 and HoraFin = 30 as 24.
                    cmd.Parameters.AddWithValue("@hi", Math.Max(0, Math.Min(23, c.HoraInicio)))
                    cmd.Parameters.AddWithValue("@hf", Math.Max(0, Math.Min(24, c.HoraFin)))
                    cmd.Parameters.AddWithValue("@dom", c.EnviarDomingos)
                    ' A negative limit is saved as 0, which CanalDTO defines as no limit of the
                    ' channel's own.
                    cmd.Parameters.AddWithValue("@lim", Math.Max(0, c.LimiteDiario))
                    cmd.Parameters.AddWithValue("@ord", c.Orden)

                    Dim dato = cmd.ExecuteScalar()

                    ' No returned row means the id exists under a different empresa_id. Returning
                    ' here skips tx.Commit(), so disposing the transaction rolls it back and the
                    ' user list is not touched either.
                    If dato Is Nothing OrElse dato Is DBNull.Value Then
                        Return New WhatsAppPos.WhatsAppResultadoDTO With {.Exito = False, .Mensaje = "No se encontro el canal."}
                    End If

                    c.Id = Convert.ToInt32(dato)

                End Using

                ' reparto: se borra y se vuelve a sembrar
                Using cmd As New NpgsqlCommand("DELETE FROM wha_canal_usuarios WHERE canal_id=@c", cn, tx)
                    ' The assignment is replaced wholesale: delete everything, then insert the
                    ' list. Both steps run in the same transaction, so a failure partway leaves
                    ' the previous users intact.
                    cmd.Parameters.AddWithValue("@c", c.Id)
                    cmd.ExecuteNonQuery()
                End Using

                ' Duplicates and ids of 0 or less are dropped before inserting. ON CONFLICT DO
                ' NOTHING still covers a pair that is already present.
                For Each unId In c.Usuarios.Distinct().Where(Function(x) x > 0)

                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO wha_canal_usuarios (canal_id, usuario_id) VALUES (@c,@u) ON CONFLICT DO NOTHING", cn, tx)
                        cmd.Parameters.AddWithValue("@c", c.Id)
                        cmd.Parameters.AddWithValue("@u", unId)
                        cmd.ExecuteNonQuery()
                    End Using

                Next

                ' Commit comes after the channel row and its users are both written. The log entry
                ' is recorded only after a successful commit.
                tx.Commit()

            End Using

        End Using

        Bitacora.RegistrarBitacora("CONFIGURAR", "wha_canales", c.Id,
            "Canal de WhatsApp " & c.Codigo & " (" & c.Nombre & ") guardado")

        ' un aviso al final, como en envios y bajas: la grilla interna solo le da
        ' estas miguitas al operador, no del vamos.

        If c.Habilitado AndAlso c.Usuarios.Count = 0 Then
            ' Warns only for enabled channels. It counts the list as it came in, before ids of 0
            ' or less and duplicates are dropped.
            Return New WhatsAppPos.WhatsAppResultadoDTO With {.Exito = True, .Mensaje = "Canal guardado. OJO: no le asignaste ningun usuario, asi que sus mensajes entrantes solo los veran los perfiles con permiso de ver todos los canales."}
        End If

        Return New WhatsAppPos.WhatsAppResultadoDTO With {.Exito = True, .Mensaje = "Canal guardado."}

    End Function

    ''' <summary>BORRAR UN CANAL: solo si no tiene conversaciones ni comprobantes que
    ''' respetar. Si ya los tuvo, "borrarlo" lo deja apagado (deja de estar habilitado)
    ''' y su historial sigue consultable.</summary>
    Public Function Eliminar(empresaId As Integer, canalId As Integer) As WhatsAppPos.WhatsAppResultadoDTO

        Using cn = Conexion.ObtenerConexion()

            cn.Open()

            ' ¿algo ya mira a este canal a la cara?

            Dim historial As Integer = 0

            ' Both counts look only at canal_id. Any conversation or payment receipt makes the
            ' channel non-deletable.
            Using cmd As New NpgsqlCommand(
                "SELECT (SELECT COUNT(*) FROM wha_conversaciones WHERE canal_id=@c) +        (SELECT COUNT(*) FROM wha_comprobantes WHERE canal_id=@c)", cn)
                cmd.Parameters.AddWithValue("@c", canalId)
                ' COUNT(*) comes back as a 64-bit value, so it is converted rather than cast.
                historial = Convert.ToInt32(cmd.ExecuteScalar())
            End Using

            ' With history the channel is only disabled. Its user assignments and secrets stay,
            ' and no log entry is written on this path.
            If historial > 0 Then

                Using cmd As New NpgsqlCommand(
                    "UPDATE wha_canales SET habilitado=false, updated_at=CURRENT_TIMESTAMP WHERE id=@c AND empresa_id=@e", cn)
                    cmd.Parameters.AddWithValue("@c", canalId)
                    cmd.Parameters.AddWithValue("@e", empresaId)
                    cmd.ExecuteNonQuery()
                End Using

                Return New WhatsAppPos.WhatsAppResultadoDTO With {.Exito = True,
                    .Mensaje = "Ese canal ya tiene " & historial & " conversaciones o comprobantes, asi que se APAGO en vez de borrarse. Su historial sigue consultable."}

            End If

            ' Scoped to empresa_id as well, so a channel id from another company deletes nothing.
            Using cmd As New NpgsqlCommand(
                "DELETE FROM wha_canales WHERE id=@c AND empresa_id=@e", cn)
                cmd.Parameters.AddWithValue("@c", canalId)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.ExecuteNonQuery()
            End Using

        End Using

        Bitacora.RegistrarBitacora("ELIMINAR", "wha_canales", canalId, "Canal de WhatsApp eliminado")

        Return New WhatsAppPos.WhatsAppResultadoDTO With {.Exito = True, .Mensaje = "Canal eliminado."}

    End Function

    Private Function GenerarVerifyToken() As String
        ' In VB the array bound is the upper index, so this is 24 bytes, which becomes 48
        ' lowercase hex characters.
        Dim bytes(23) As Byte
        ' Uses the cryptographic generator, since Meta checks this value during webhook
        ' verification.
        Using rng = System.Security.Cryptography.RandomNumberGenerator.Create()
            rng.GetBytes(bytes)
        End Using
        Return Net48Compat.ToHexString(bytes).ToLowerInvariant()
    End Function

#End Region

End Module

#Region "DTO del relevo de WhatsApp"

''' <summary>LO QUE VIAJA DE VUELTA POR LA PANTALLA DEL ADMINISTRADOR: el "Paso 4" que
''' vincula la cuenta de WhatsApp Business (Meta) con el sistema de la empresa. El
''' domicilio, el token y la relevo clave VIAJAN Y SE GUARDAN SIEMPRE EN CIFRADO
''' (Cifrado), como todas las claves del backend, y solo se descifran en el proceso
''' de salida, justo antes de hablarle a Meta. Esta config es legado y solo se usa
''' para los canales originales sin canal propio. En las respuestas hacia el
''' navegador NUNCA aparecen ni estaran jamas: se devuelve un Tiene* (true/false).</summary>
Public Class GuardarConfigWhatsAppRequestDTO

    Public Property Config As WhatsAppPos.WhatsAppConfigDTO
    ''' <summary>El App Secret de Meta, que recien ahora se usa para verificar la firma
    ''' de los webhooks. Vacio = no se toca. Se guarda en el servidor y jamas vuelve
    ''' hacia el navegador.</summary>
    Public Property NuevoAppSecret As String = ""

End Class

''' <summary>Lo que escribe el administrador en la pantalla para una prueba de envio
''' por WhatsApp: un numero de telefono y una plantilla; a ese numero le llega, y al
''' abrirla, el mensaje real con valores de muestra, montado y despachado sin tocar
''' la base de datos. Para probar que todo funciona sin ensuciar la bandeja de
''' nadie.</summary>
Public Class EnvioPruebaWhatsAppRequestDTO

    Public Property Telefono As String = ""

    ''' <summary>La id de la plantilla de texto que se quiere probar.</summary>
    Public Property PlantillaId As Integer

End Class

''' <summary>LO QUE LLEGA POR LA PANTALLA DEL ADMINISTRADOR CUANDO PRENDE O APAGA
''' UN MODULO AUTOMATICO: el modulo (p. ej. NOTIFICACIONES) y si pasa a encendido
''' o a apagado. Ademas de registrar conversacion y mensaje, el servidor habla
''' enseguida con Meta y deposita el saludo del canal, o lo devuelve en el mismo
''' mensaje si la ventana de 24 horas no dejo sacarlo ahora.</summary>
Public Class ActivarModuloWhatsAppRequestDTO

    Public Property Modulo As String = ""
    Public Property Activo As Boolean

End Class

''' <summary>Ids de filas que maneja la pantalla de WhatsApp Pos (por ejemplo,
''' los pendientes a los que se les pone "visto").</summary>
Public Class IdsWhatsAppRequestDTO

    Public Property Ids As New List(Of Long)()

End Class

''' <summary>Respuesta simple cuando se crea una fila y al llamador le sirve
''' conocer la ID recién asignada.</summary>
Public Class WhatsAppIdResponseDTO

    Public Property Id As Integer

End Class

''' <summary>LO QUE LLEGA CUANDO ALGUIEN RESPONDE UNA CONVERSACION DESDE LA
''' BANDEJA: el numero del cliente y el texto que se le manda.</summary>
Public Class ResponderConversacionRequestDTO

    Public Property Telefono As String = ""
    Public Property Texto As String = ""

End Class

''' <summary>Para sacarle o asignarle el cliente a una conversacion entrante con
''' el cliente que elija el administrador desde el chat. Lo busca por su telefono,
''' no por un id de conversacion, porque cuando se entro a la bandeja por la ruta
''' que tiene el numero en la URL ("/Cliente/Whatsapp/{Telefono}") el front todavia
''' no sabe el id de la conversacion; con el telefono le alcanza.</summary>
Public Class AsignarClienteConversacionRequestDTO

    Public Property Telefono As String = ""

    ''' <summary>El cliente al que se le asigna. Cero quiere decir "desasignar"
    ''' (sacarle el cliente elegido antes, sea el que fuera).</summary>
    Public Property ClienteId As Integer

End Class

#End Region
