' Takes in the documents that sister companies in the same installation send, stores each one in
' the local sis_hermanas_bandeja table as POR_CONFIRMAR, and later turns it into a local document
' or marks it rejected or cancelled. AterrizarRemoto stores each incoming package with its rows
' serialized as one JSON array, linking each row to a local article and unit where it can.
' LigarRenglon fills in the rest by hand and records the equivalence for later packages. Recibir,
' RegistrarSurtido and Confirmar read that JSON back under a row lock, generate the purchase, sale
' trace, return, payment or deposit, and write the final state. AterrizarRemoto, CancelarRemoto,
' LigarRenglon, Recibir and Rechazar call AvisarLlegada, which bumps a shared generation counter
' and wakes EsperarLlegada waiters so screens can reload.
Option Strict On
Option Explicit On

Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes
Imports System.Threading
Imports System.Threading.Tasks

''' <summary>La bandeja de empresas hermanas: lo que otra empresa de la misma instalacion nos
''' envia (compras por recibir, ordenes por surtir, devoluciones, cobros, pagos, depositos)
''' aterriza aqui y espera a que alguien lo confirme o lo rechace. Al aterrizar se reconocen
''' los articulos por equivalencia o codigo; lo que no se reconoce queda "sin ligar".</summary>
Public Module HermanasBandejaPos

    ''' <summary>Clase: la que mando la empresa proveedora lo que le compramos. Confirmarla la
    ''' recibe en nuestro almacen: una COMPRA real.</summary>
    Public Const ClaseCompraPorRecibir As String = "COMPRA_POR_RECIBIR"

    ''' <summary>Permiso con que se resuelve una compra por recibir: el de la compra normal.</summary>
    Public Const PermisoRecibir As String = "cxpCompra"

    Public Const PermisoMovimientos As String = "hermanasMovimientos"

    ''' <summary>Clase: la orden que nos hace una empresa hermana. Se surte desde el punto de
    ''' venta con una venta; no se confirma en la bandeja.</summary>
    Public Const ClaseOrdenPorSurtir As String = "ORDEN_POR_SURTIR"

    Public Const PushBandeja As String = "BANDEJA_HERMANA"

    Public Const PushBandejaCancela As String = "BANDEJA_HERMANA_CANCELA"

    ''' <summary>Renglon de un paquete remoto, con los datos del origen: la clave, la
    ''' descripcion, la unidad, la cantidad y el costo.</summary>
    Public Class RenglonRemotoDTO
        ''' <summary>
        ''' Copied into CodigoOrigen of the landed row for purchases and orders; for every other
        ''' class it goes to Codigo and CodigoOrigen is left empty, so no equivalence can be learned
        ''' from it.
        ''' </summary>
        Public Property Codigo As String = ""
        Public Property Descripcion As String = ""
        ''' <summary>
        ''' Looked up by code in cat_unidades_medida; a code that does not exist locally leaves the
        ''' row unlinked even when the article was found.
        ''' </summary>
        Public Property UnidadCodigo As String = ""
        Public Property Cantidad As Decimal
        Public Property CostoUnitario As Decimal
        Public Property DescuentoPct As Decimal
        ''' <summary>
        ''' Stored as FactorOrigen; Recibir compares it with the local presentation factor to decide
        ''' whether to rescale quantity and cost.
        ''' </summary>
        Public Property Factor As Decimal
        ''' <summary>
        ''' Detail of the referenced document; Confirmar reads it with .Value for DEVOLUCION_VENTA
        ''' and DEVOLUCION_COMPRA rows.
        ''' </summary>
        Public Property DetalleId As Long?
        ''' <summary>
        ''' Document a COBRO or PAGO row applies to; Confirmar checks its saldo and estatus before
        ''' applying the amount.
        ''' </summary>
        Public Property DocumentoId As Long?
        ''' <summary>
        ''' Amount applied to DocumentoId; the sum over all rows becomes the payment total in
        ''' Confirmar.
        ''' </summary>
        Public Property Importe As Decimal
    End Class

    ''' <summary>El paquete que envia otra empresa hermana; <see cref="AterrizarRemoto"/> lo
    ''' deja en la bandeja.</summary>
    Public Class BandejaRemotaDTO
        Public Property Uid As String = ""
        Public Property Clase As String = ""
        Public Property OrigenEsquema As String = ""
        Public Property OrigenEmpresa As String = ""
        ''' <summary>
        ''' Must be greater than zero or AterrizarRemoto rejects the package; together with
        ''' OrigenEsquema and Clase it forms the unique key that turns a repeated delivery into a
        ''' no-op.
        ''' </summary>
        Public Property OrigenDocumentoId As Long
        Public Property OrigenFolio As String = ""
        Public Property OrigenTipo As String = ""
        Public Property OrigenEnlaceId As Integer
        ''' <summary>
        ''' Stored only when positive; Recibir looks up its codigo in ven_tipos_documento and
        ''' refuses to receive when that type is gone.
        ''' </summary>
        Public Property TipoDocumentoDestinoId As Integer
        ''' <summary>
        ''' Kept only if the id exists in cat_proveedores; for purchases a missing one is replaced
        ''' by the first supplier tied to the sending schema.
        ''' </summary>
        Public Property ProveedorId As Integer?
        Public Property ClienteId As Integer?
        ''' <summary>
        ''' Zero or negative is stored as NULL.
        ''' </summary>
        Public Property SucursalId As Integer
        ''' <summary>
        ''' Stored only when positive and present in cat_almacenes; Recibir can override it with the
        ''' warehouse chosen at confirmation.
        ''' </summary>
        Public Property AlmacenId As Integer
        Public Property Total As Decimal
        ''' <summary>
        ''' For returns, the local document being returned; for COMPRA_CORREGIDA, the id Confirmar
        ''' reports as generated; for purchases, an open local order whose pending lines the
        ''' received purchase can reference.
        ''' </summary>
        Public Property ReferenciaDocumentoId As Long?
        ''' <summary>
        ''' May be null after deserialization; AterrizarRemoto treats null as an empty list.
        ''' </summary>
        Public Property Renglones As New List(Of RenglonRemotoDTO)
    End Class

    ''' <summary>La cancelacion de un aviso: el origen se ubica por su llave
    ''' (origen_esquema, origen_documento_id, clase).</summary>
    Public Class CancelaRemotaDTO
        ''' <summary>
        ''' All three fields must match the landed row exactly for CancelarRemoto to find it.
        ''' </summary>
        Public Property OrigenEsquema As String = ""
        Public Property OrigenDocumentoId As Long
        Public Property Clase As String = ""
    End Class

    ''' <summary>Una compra por recibir pendiente, para el aviso.</summary>
    Public Class PorRecibirAvisoDTO
        Public Property Id As Long
        Public Property OrigenEmpresa As String = ""
        Public Property OrigenFolio As String = ""
        Public Property Total As Decimal
        ''' <summary>
        ''' Number of elements in the stored JSON array.
        ''' </summary>
        Public Property Renglones As Integer
        ''' <summary>
        ''' Rows with no positive ArticuloId and a non-empty CodigoOrigen, so only purchase and
        ''' order rows are ever counted.
        ''' </summary>
        Public Property SinLigar As Integer
        Public Property CreadoEn As DateTime
    End Class

    ''' <summary>La generacion de llegadas junto con las compras por recibir pendientes.</summary>
    Public Class EsperaPorRecibirDTO
        ''' <summary>
        ''' Value of GeneracionLlegada; a caller passes it back to EsperarLlegada to learn whether
        ''' anything changed since.
        ''' </summary>
        Public Property Generacion As Long
        Public Property Pendientes As New List(Of PorRecibirAvisoDTO)
    End Class

    ' ---------------- señal en vivo de los avisos que llegan ----------------

    ''' <summary>Reloj de las llegadas: sube cada vez que se avisa una llegada. No se "consume"
    ''' al leerse: cada quien lo compara contra la generacion que ya conocia.</summary>
    Private _generacionLlegada As Long = 1

    ''' <summary>La señal de llegada vigente: al avisar se cambia por una nueva y se completa
    ''' la anterior.</summary>
    Private _senalLlegada As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

    ''' <summary>Generacion actual de las llegadas.</summary>
    Public ReadOnly Property GeneracionLlegada() As Long
        Get
            ' Interlocked.Read keeps the 64-bit read atomic even in a 32-bit process, because
            ' AvisarLlegada writes the counter from other threads.
            Return Interlocked.Read(_generacionLlegada)
        End Get
    End Property

    ''' <summary>Marca una llegada: sube la generacion y despierta a quien espere la señal
    ''' vigente, dejando ya colocada una nueva para la siguiente.</summary>
    Public Sub AvisarLlegada()
        ' Incremented before the swap, so a waiter woken by the old signal already sees the new
        ' generation when it reads it.
        Interlocked.Increment(_generacionLlegada)
        ' Exchange installs the fresh source and returns the old one in a single atomic step, so
        ' two concurrent notifiers each complete a different source and no waiter is left on one
        ' that is never completed; RunContinuationsAsynchronously keeps waiters' continuations off
        ' the notifier's thread.
        Dim vieja = Interlocked.Exchange(_senalLlegada, New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously))
        ' TrySetResult rather than SetResult, because each source is completed at most once and
        ' this call must not throw.
        vieja.TrySetResult(True)
    End Sub

    ''' <returns>La generacion de las llegadas al terminar la espera.</returns>
    ''' <remarks>Si la generacion ya no es la conocida, regresa en seguida; si no, espera a la
    ''' siguiente llegada, a que se cumplan los milisegundos o a que se cancele.</remarks>
    Public Async Function EsperarLlegada(desde As Long, milisegundos As Integer, ct As CancellationToken) As Task(Of Long)
        ' The task is taken before the generation is compared: any AvisarLlegada that runs after
        ' this line completes exactly this task, so a notice arriving between the comparison and
        ' the wait is not missed. Example: the caller knows 7, the counter is 7, and a notifier
        ' moves it to 8 right after the check; the captured task is the one it completed, so the
        ' wait ends at once.
        Dim senal = _senalLlegada.Task
        ' Example: the counter starts at 1, so a first call with desde 0 returns 1 without
        ' waiting.
        If GeneracionLlegada <> desde Then Return GeneracionLlegada
        Try
            ' Ends on whichever finishes first: the signal, the timeout, or the token cancelling
            ' the delay; the result of WhenAny is not inspected because the caller only needs the
            ' new generation.
            Await Task.WhenAny(senal, Task.Delay(milisegundos, ct))
        Catch ex As OperationCanceledException
            ' La cancelacion solo corta la espera.
        End Try
        ' Read again after the wait; on a timeout it can still equal desde, which tells the caller
        ' nothing arrived.
        Return GeneracionLlegada
    End Function

    ''' <summary>
    ''' One still-unfilled line of a sister's order, enriched by OrdenesPorSurtir with the local
    ''' code, name, unit and free stock.
    ''' </summary>
    Public Class RenglonOrdenDTO
        Public Property ArticuloId As Integer
        Public Property Codigo As String = ""
        Public Property Articulo As String = ""
        ''' <summary>
        ''' Null means the article's base unit, because the display query falls back to
        ''' unidad_base_id.
        ''' </summary>
        Public Property UnidadId As Integer?
        Public Property Unidad As String = ""
        ''' <summary>Lo que falta surtir, en la unidad con que lo pidieron.</summary>
        Public Property Cantidad As Decimal
        ''' <summary>Existencia libre (existencia menos apartado) del articulo en el almacen.</summary>
        Public Property Disponible As Decimal
        ''' <summary>
        ''' True when Disponible is below Cantidad; OrdenesPorSurtir counts these into
        ''' RenglonesConFaltante.
        ''' </summary>
        Public Property Falta As Boolean
    End Class

    ''' <summary>
    ''' One pending ORDEN_POR_SURTIR, carrying only the lines that still have quantity to fill.
    ''' </summary>
    Public Class OrdenPorSurtirDTO
        Public Property Id As Long
        Public Property OrigenEmpresa As String = ""
        Public Property OrigenFolio As String = ""
        Public Property ClienteId As Integer?
        Public Property Cliente As String = ""
        Public Property CreadoEn As DateTime
        Public Property Renglones As New List(Of RenglonOrdenDTO)
        ''' <summary>Cuantos renglones vienen por arriba de la existencia.</summary>
        Public Property RenglonesConFaltante As Integer
    End Class

    ''' <summary>Articulo por la equivalencia registrada del origen o, si no la hay, por el
    ''' mismo codigo.</summary>
    Private Function ArticuloPorClave(cn As NpgsqlConnection, tx As NpgsqlTransaction, origenEsquema As String, codigo As String) As Integer?
        ' A blank code finds nothing, even if an equivalence was registered for an empty code.
        If String.IsNullOrWhiteSpace(codigo) Then Return Nothing
        ' COALESCE prefers the registered equivalence for this origin schema; the join to
        ' cat_articulos drops an equivalence whose article no longer exists. Otherwise it takes
        ' the article with the same code, compared case-insensitively through citext, favoring
        ' active ones and then the lowest id. Example: 'abc' inactive with id 3 and 'ABC' active
        ' with id 9 resolve to 9.
        Using cmd As New NpgsqlCommand("SELECT COALESCE(
  (SELECT q.articulo_id FROM sis_hermanas_equivalencias q JOIN cat_articulos a ON a.id = q.articulo_id WHERE q.origen_esquema=@e AND q.codigo_origen=@c),
  (SELECT id FROM cat_articulos WHERE codigo=@c::citext ORDER BY activo DESC, id LIMIT 1))", cn, tx)
            cmd.Parameters.AddWithValue("@e", If(origenEsquema, ""))
            cmd.Parameters.AddWithValue("@c", codigo.Trim())
            Dim v = cmd.ExecuteScalar()
            ' No match at all returns Nothing, which leaves the landed row unlinked.
            Return If(v Is Nothing OrElse IsDBNull(v), CType(Nothing, Integer?), Convert.ToInt32(v))
        End Using
    End Function

    ''' <summary>
    ''' Returns Ok with a null Id for a blank unit code, which downstream queries read as the
    ''' article's base unit. A code that is not in cat_unidades_medida, or an article id that is not
    ''' in cat_articulos, yields no row and Ok False; callers then leave the row unlinked or refuse
    ''' the manual link.
    ''' </summary>
    Private Function UnidadPorClave(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer, unidadCodigo As String) As (Ok As Boolean, Id As Integer?)
        If String.IsNullOrWhiteSpace(unidadCodigo) Then Return (True, CType(Nothing, Integer?))
        ' The cross join with cat_articulos is what makes a missing article produce no row; the
        ' unit code is compared case-insensitively through citext.
        Using cmd As New NpgsqlCommand("SELECT u.id, (u.id = a.unidad_base_id) FROM cat_unidades_medida u, cat_articulos a WHERE a.id=@a AND u.codigo=@c::citext LIMIT 1", cn, tx)
            cmd.Parameters.AddWithValue("@a", articuloId)
            cmd.Parameters.AddWithValue("@c", unidadCodigo.Trim())
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return (False, CType(Nothing, Integer?))
                Return (True, CType(rd.GetInt32(0), Integer?))
            End Using
        End Using
    End Function

    ''' <summary>Liga un renglon sin adivinar: por la equivalencia ya registrada, por el mismo
    ''' codigo con la misma descripcion, o por una descripcion que tenga un solo articulo
    ''' activo (y entonces registra la equivalencia). Entre dos candidatos decide el humano.</summary>
    Private Function ArticuloSeguro(cn As NpgsqlConnection, tx As NpgsqlTransaction, origenEsquema As String, codigo As String, descripcion As String) As Integer?
        ' First tier: an equivalence already learned for this schema and code wins without looking
        ' at descriptions.
        Using cmd As New NpgsqlCommand("SELECT a.id FROM sis_hermanas_equivalencias q JOIN cat_articulos a ON a.id = q.articulo_id WHERE q.origen_esquema=@e AND q.codigo_origen=@c", cn, tx)
            cmd.Parameters.AddWithValue("@e", If(origenEsquema, ""))
            cmd.Parameters.AddWithValue("@c", (If(codigo, "")).Trim())
            Dim v = cmd.ExecuteScalar()
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return Convert.ToInt32(v)
        End Using
        ' Without a description the two remaining tiers cannot run, so the row stays unlinked.
        Dim descr As String = (If(descripcion, "")).Trim()
        If descr = "" Then Return Nothing
        ' Mismo codigo y misma descripcion, sin distinguir mayusculas ni espacios repetidos.
        Using cmdEx As New NpgsqlCommand("SELECT id FROM cat_articulos WHERE codigo=@c::citext AND " & String.Format("upper(regexp_replace(btrim({0}), '\s+', ' ', 'g'))", "descripcion") & " = " & String.Format("upper(regexp_replace(btrim({0}), '\s+', ' ', 'g'))", "@d") & " ORDER BY activo DESC, id LIMIT 1", cn, tx)
            cmdEx.Parameters.AddWithValue("@c", (If(codigo, "")).Trim())
            cmdEx.Parameters.AddWithValue("@d", descr)
            Dim ve = cmdEx.ExecuteScalar()
            If ve IsNot Nothing AndAlso Not IsDBNull(ve) Then Return Convert.ToInt32(ve)
        End Using
        Dim candidatos As New List(Of Integer)
        ' Third tier: the description alone, among active articles only; LIMIT 2 is enough to tell
        ' one match from several.
        Using cmd As New NpgsqlCommand("SELECT id FROM cat_articulos WHERE activo AND " & String.Format("upper(regexp_replace(btrim({0}), '\s+', ' ', 'g'))", "descripcion") & " = " & String.Format("upper(regexp_replace(btrim({0}), '\s+', ' ', 'g'))", "@d") & " LIMIT 2", cn, tx)
            cmd.Parameters.AddWithValue("@d", descr)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    candidatos.Add(rd.GetInt32(0))
                End While
            End Using
        End Using
        ' No candidates, two or more candidates, or a blank origin code all return Nothing,
        ' leaving the choice to LigarRenglon; a blank code is excluded because the equivalence it
        ' would register is keyed on that code.
        If candidatos.Count <> 1 OrElse String.IsNullOrWhiteSpace(codigo) Then Return Nothing
        ' ON CONFLICT DO NOTHING keeps any mapping already present for this schema and code; no
        ' usuario_id is recorded, unlike the manual link in LigarRenglon.
        Using cmd As New NpgsqlCommand("INSERT INTO sis_hermanas_equivalencias (origen_esquema, codigo_origen, articulo_id) VALUES (@e, @c, @a) ON CONFLICT DO NOTHING", cn, tx)
            cmd.Parameters.AddWithValue("@e", If(origenEsquema, ""))
            cmd.Parameters.AddWithValue("@c", codigo.Trim())
            cmd.Parameters.AddWithValue("@a", candidatos(0))
            cmd.ExecuteNonQuery()
        End Using
        Return candidatos(0)
    End Function

    ''' <summary>
    ''' The table name is concatenated into the SQL, so every call in this module passes a fixed
    ''' literal; only the id is a parameter.
    ''' </summary>
    Private Function Existe(cn As NpgsqlConnection, tx As NpgsqlTransaction, tabla As String, id As Integer) As Boolean
        Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM " & tabla & " WHERE id=@id)", cn, tx)
            cmd.Parameters.AddWithValue("@id", id)
            Return CBool(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>La misma ligazon segura del aterrizaje, para quien ya tiene su conexion y
    ''' su transaccion.</summary>
    Public Function ArticuloSeguroPublico(cn As NpgsqlConnection, tx As NpgsqlTransaction, origenEsquema As String, codigo As String, descripcion As String) As Integer?
        ' Gives other modules the three-tier lookup on their own connection and transaction, so a
        ' registered equivalence commits or rolls back with their work.
        Return ArticuloSeguro(cn, tx, origenEsquema, codigo, descripcion)
    End Function

    Public Function UidRemoto(origenEsquema As String, origenDocumentoId As Long, clase As String) As String
        ' Example: schema 'norte', document 42 and class 'COBRO' give 'norte-42-COBRO'; Left cuts
        ' the result to 120 characters.
        Return Left(origenEsquema & "-" & CStr(origenDocumentoId) & "-" & clase, 120)
    End Function

    ''' <summary>
    ''' Deserializes case-insensitively, links each row, resolves supplier and warehouse, and
    ''' inserts one tray row, all in a single transaction. A package whose key already exists is
    ''' silently ignored, which lets the sender repeat a delivery without doubling it; only a newly
    ''' inserted row is logged and announced.
    ''' </summary>
    Public Sub AterrizarRemoto(payload As String)
        Dim opciones As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        Dim paquete = JsonSerializer.Deserialize(Of BandejaRemotaDTO)(payload, opciones)
        ' A null payload, a missing class or a non-positive document id is rejected before any
        ' connection is opened.
        If paquete Is Nothing OrElse paquete.OrigenDocumentoId <= 0 OrElse String.IsNullOrWhiteSpace(paquete.Clase) Then
            Throw New InvalidOperationException("Paquete de hermana vacio.")
        End If
        Dim nuevo As Boolean
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim renglones As New List(Of BandejaRenglonDTO)
                ' Cost, discount, detail ids, amount and factor are copied unchanged; only article
                ' and unit are resolved locally.
                For Each remoto In If(paquete.Renglones, New List(Of RenglonRemotoDTO))
                    Dim renglon As New BandejaRenglonDTO With {.Cantidad = remoto.Cantidad, .CostoUnitario = remoto.CostoUnitario, .DescuentoPct = remoto.DescuentoPct, .CodigoOrigen = remoto.Codigo, .DescripcionOrigen = remoto.Descripcion, .UnidadCodigoOrigen = remoto.UnidadCodigo, .DetalleId = remoto.DetalleId, .DocumentoId = remoto.DocumentoId, .Importe = remoto.Importe, .FactorOrigen = remoto.Factor}
                    ' For every other class the code goes to Codigo and CodigoOrigen stays empty;
                    ' PorRecibirAviso then never counts these rows as unlinked and LigarRenglon
                    ' learns no equivalence from them.
                    If paquete.Clase <> ClaseCompraPorRecibir AndAlso paquete.Clase <> ClaseOrdenPorSurtir Then
                        renglon.CodigoOrigen = ""
                        renglon.Codigo = remoto.Codigo
                    End If
                    ' Purchases and orders use ArticuloSeguro, which refuses ambiguous matches and
                    ' may register an equivalence inside this transaction; other classes use
                    ' ArticuloPorClave, which only reads.
                    Dim articuloId As Integer? = If(paquete.Clase = ClaseCompraPorRecibir OrElse paquete.Clase = ClaseOrdenPorSurtir, ArticuloSeguro(cn, tx, paquete.OrigenEsquema, remoto.Codigo, remoto.Descripcion), ArticuloPorClave(cn, tx, paquete.OrigenEsquema, remoto.Codigo))
                    If articuloId.HasValue Then
                        Dim unidad = UnidadPorClave(cn, tx, articuloId.Value, remoto.UnidadCodigo)
                        ' Article and unit are set together: when the unit code does not exist
                        ' locally the row keeps no ArticuloId at all, so it shows as unlinked
                        ' instead of linked with a wrong unit.
                        If unidad.Ok Then
                            renglon.ArticuloId = articuloId.Value
                            renglon.UnidadId = unidad.Id
                        End If
                    End If
                    renglones.Add(renglon)
                Next
                Dim proveedorId As Integer? = paquete.ProveedorId
                ' A supplier id that does not exist locally is dropped rather than stored, because
                ' the sender chose it.
                If proveedorId.HasValue AndAlso Not Existe(cn, tx, "cat_proveedores", proveedorId.Value) Then
                    proveedorId = Nothing
                End If
                ' Only purchases fall back to a local supplier whose empresa_hermana_esquema
                ' matches the sender, lowest id first; other classes keep a null supplier.
                If Not proveedorId.HasValue AndAlso paquete.Clase = ClaseCompraPorRecibir Then
                    Using cmd As New NpgsqlCommand("SELECT id FROM cat_proveedores WHERE empresa_hermana_esquema=@e ORDER BY id LIMIT 1", cn, tx)
                        cmd.Parameters.AddWithValue("@e", paquete.OrigenEsquema)
                        Dim v = cmd.ExecuteScalar()
                        If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                            proveedorId = Convert.ToInt32(v)
                        End If
                    End Using
                End If
                ' The conflict target is the (origen_esquema, origen_documento_id, clase) key that
                ' CancelarRemoto also uses to find the row.
                Using cmd As New NpgsqlCommand("INSERT INTO sis_hermanas_bandeja (clase, origen_esquema, origen_empresa, origen_documento_id, origen_folio, origen_tipo,
   origen_enlace_id, tipo_documento_destino_id, proveedor_id, cliente_id, sucursal_id, almacen_id, total, renglones, referencia_documento_id)
 VALUES (@clase, @oe, @oem, @od, @of, @ot, NULL, @tipo, @prov, @cli, @suc, @alm, @tot, @ren::jsonb, @ref)
 ON CONFLICT (origen_esquema, origen_documento_id, clase) DO NOTHING", cn, tx)
                    cmd.Parameters.AddWithValue("@clase", paquete.Clase)
                    cmd.Parameters.AddWithValue("@oe", paquete.OrigenEsquema)
                    cmd.Parameters.AddWithValue("@oem", paquete.OrigenEmpresa)
                    cmd.Parameters.AddWithValue("@od", paquete.OrigenDocumentoId)
                    cmd.Parameters.AddWithValue("@of", paquete.OrigenFolio)
                    cmd.Parameters.AddWithValue("@ot", paquete.OrigenTipo)
                    cmd.Parameters.Add(New NpgsqlParameter("@tipo", NpgsqlDbType.Integer) With {.Value = If(paquete.TipoDocumentoDestinoId > 0, CObj(paquete.TipoDocumentoDestinoId), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@prov", NpgsqlDbType.Integer) With {.Value = If(proveedorId.HasValue, CObj(proveedorId.Value), DBNull.Value)})
                    cmd.Parameters.Add(New NpgsqlParameter("@cli", NpgsqlDbType.Integer) With {.Value = If(paquete.ClienteId.HasValue, CObj(paquete.ClienteId.Value), DBNull.Value)})
                    ' Zero or negative ids become SQL NULL; the typed parameters keep the column
                    ' type fixed even when the value is DBNull.
                    cmd.Parameters.Add(New NpgsqlParameter("@suc", NpgsqlDbType.Integer) With {.Value = If(paquete.SucursalId > 0, CObj(paquete.SucursalId), DBNull.Value)})
                    ' The warehouse is checked against cat_almacenes inside the same transaction;
                    ' an unknown one is stored as NULL.
                    cmd.Parameters.Add(New NpgsqlParameter("@alm", NpgsqlDbType.Integer) With {.Value = If(paquete.AlmacenId > 0 AndAlso Existe(cn, tx, "cat_almacenes", paquete.AlmacenId), CObj(paquete.AlmacenId), DBNull.Value)})
                    cmd.Parameters.AddWithValue("@tot", paquete.Total)
                    ' The rows are stored as one JSON array; the property names written here are
                    ' the ones the jsonb queries in PorRecibirAviso and RecibidoAntes read back.
                    cmd.Parameters.AddWithValue("@ren", JsonSerializer.Serialize(renglones))
                    cmd.Parameters.Add(New NpgsqlParameter("@ref", NpgsqlDbType.Bigint) With {.Value = If(paquete.ReferenciaDocumentoId.HasValue, CObj(paquete.ReferenciaDocumentoId.Value), DBNull.Value)})
                    ' Exactly one affected row means a fresh insert; zero means the key existed
                    ' and ON CONFLICT skipped it.
                    nuevo = cmd.ExecuteNonQuery() = 1
                End Using
                ' Committing even when nothing was inserted keeps the equivalences ArticuloSeguro
                ' registered while linking.
                tx.Commit()
                If nuevo Then
                    Dim sinLigar = renglones.Where(Function(x) x.SinLigar).Count()
                    ' Logged after the commit, so a failure here cannot undo the landing. Example:
                    ' 3 rows with 1 unlinked log '(3 renglones, 1 sin ligar)' after the class
                    ' text, company and folio.
                    Bitacora.RegistrarBitacora("HERMANA_LLEGO", "sis_hermanas_bandeja", paquete.OrigenDocumentoId, TextoDeClase(paquete.Clase) & " de " & paquete.OrigenEmpresa & " " & paquete.OrigenFolio & " (" & CStr(renglones.Count) & " renglones" & If(sinLigar > 0, ", " & CStr(sinLigar) & " sin ligar", "") & ")")
                End If
            End Using
        End Using
        ' The wake-up runs after the connection is disposed, so waiters that reload the tray see
        ' committed data.
        If nuevo Then
            AvisarLlegada()
        End If
    End Sub

    ''' <summary>
    ''' Moves a still-pending row to CANCELADO_ORIGEN with a fixed explanation. When no pending row
    ''' matches it only complains if the row was already CONFIRMADO, since the received purchase has
    ''' to be cancelled first; a missing, rejected or already cancelled row is accepted silently so
    ''' repeated cancellations do not fail.
    ''' </summary>
    Public Sub CancelarRemoto(payload As String)
        Dim opciones As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        Dim cancela = JsonSerializer.Deserialize(Of CancelaRemotaDTO)(payload, opciones)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Runs without a transaction: the estado='POR_CONFIRMAR' condition in the UPDATE
            ' itself settles the race with a concurrent Recibir or Rechazar, because PostgreSQL
            ' rechecks the condition after any row lock is released.
            Using cmd As New NpgsqlCommand("UPDATE sis_hermanas_bandeja SET estado='CANCELADO_ORIGEN', resuelto_en=CURRENT_TIMESTAMP,
   motivo='La empresa que la envio cancelo su documento antes de que se recibiera aqui.'
 WHERE origen_esquema=@e AND origen_documento_id=@d AND clase=@c AND estado='POR_CONFIRMAR'", cn)
                cmd.Parameters.AddWithValue("@e", cancela.OrigenEsquema)
                cmd.Parameters.AddWithValue("@d", cancela.OrigenDocumentoId)
                cmd.Parameters.AddWithValue("@c", cancela.Clase)
                If cmd.ExecuteNonQuery() = 1 Then
                    AvisarLlegada()
                    Return
                End If
            End Using
            Using cmd As New NpgsqlCommand("SELECT estado FROM sis_hermanas_bandeja WHERE origen_esquema=@e AND origen_documento_id=@d AND clase=@c", cn)
                cmd.Parameters.AddWithValue("@e", cancela.OrigenEsquema)
                cmd.Parameters.AddWithValue("@d", cancela.OrigenDocumentoId)
                cmd.Parameters.AddWithValue("@c", cancela.Clase)
                ' Convert.ToString of a missing row gives an empty string, which falls through
                ' without error.
                If Convert.ToString(cmd.ExecuteScalar()) = "CONFIRMADO" Then
                    Throw New InvalidOperationException("Aqui ya se recibio: cancela primero la compra recibida.")
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Lets a user pick the local article for one pending row; the choice is copied to every other
    ''' unlinked row with the same origin code and unit, saved back into the JSON, and stored as the
    ''' equivalence for future packages from the same schema.
    ''' </summary>
    Public Sub LigarRenglon(id As Long, indice As Integer, articuloId As Integer, usuarioId As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim json As String = ""
                Dim estado As String = ""
                Dim origenEsquema As String = ""
                ' FOR UPDATE keeps a concurrent Recibir or another link from reading the JSON
                ' until this rewrite commits, so neither overwrites the other.
                Using cmd As New NpgsqlCommand("SELECT renglones::text, estado, origen_esquema FROM sis_hermanas_bandeja WHERE id=@id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using rd = cmd.ExecuteReader()
                        If Not rd.Read() Then
                            Throw New InvalidOperationException("Ese renglon de la bandeja no existe.")
                        End If
                        json = rd.GetString(0)
                        estado = rd.GetString(1)
                        origenEsquema = rd.GetString(2)
                    End Using
                End Using
                If estado <> "POR_CONFIRMAR" Then
                    Throw New InvalidOperationException("Esta compra ya no esta por recibir: quedo " & estado & ".")
                End If
                Dim lista = LeerRenglones(json)
                ' indice is zero-based into the stored array; the check also covers an empty
                ' array.
                If indice < 0 OrElse indice >= lista.Count Then
                    Throw New InvalidOperationException("Ese renglon no existe.")
                End If
                Dim renglon = lista(indice)
                If Not Existe(cn, tx, "cat_articulos", articuloId) Then
                    Throw New InvalidOperationException("Ese articulo no existe.")
                End If
                ' The unit is validated against the chosen article, not the one suggested on
                ' landing; an unknown unit code aborts the link so the row never gets an article
                ' without its unit.
                Dim unidad = UnidadPorClave(cn, tx, articuloId, renglon.UnidadCodigoOrigen)
                If Not unidad.Ok Then
                    Throw New InvalidOperationException("La unidad " & renglon.UnidadCodigoOrigen & " no existe aqui: dala de alta (o la presentacion del articulo) y vuelve a ligar.")
                End If
                ' Example: three unlinked rows with origin code 'A1' in unit 'PZA' and one in
                ' 'CJA'; linking the first fills the other 'PZA' rows but leaves the 'CJA' row
                ' unlinked. Both comparisons ignore case.
                For Each otro In lista.Where(Function(y) y.SinLigar AndAlso String.Equals(y.CodigoOrigen, renglon.CodigoOrigen, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(y.UnidadCodigoOrigen, renglon.UnidadCodigoOrigen, StringComparison.OrdinalIgnoreCase))
                    otro.ArticuloId = articuloId
                    otro.UnidadId = unidad.Id
                Next
                ' Set explicitly because the chosen row may already be linked, in which case the
                ' loop above skipped it and this call is a relink.
                renglon.ArticuloId = articuloId
                renglon.UnidadId = unidad.Id
                Using cmd As New NpgsqlCommand("UPDATE sis_hermanas_bandeja SET renglones=@r::jsonb WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@r", JsonSerializer.Serialize(lista))
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                ' Rows whose CodigoOrigen is empty, which means classes other than purchases and
                ' orders, link only this tray row and teach nothing.
                If renglon.CodigoOrigen <> "" Then
                    ' Unlike ArticuloSeguro, a manual link replaces any existing mapping for the
                    ' code and records who made it and when.
                    Using cmd As New NpgsqlCommand("INSERT INTO sis_hermanas_equivalencias (origen_esquema, codigo_origen, articulo_id, usuario_id) VALUES (@e, @c, @a, @u)
 ON CONFLICT (origen_esquema, codigo_origen) DO UPDATE SET articulo_id=EXCLUDED.articulo_id, usuario_id=EXCLUDED.usuario_id, creado_en=CURRENT_TIMESTAMP", cn, tx)
                        cmd.Parameters.AddWithValue("@e", origenEsquema)
                        cmd.Parameters.AddWithValue("@c", renglon.CodigoOrigen)
                        cmd.Parameters.AddWithValue("@a", articuloId)
                        cmd.Parameters.AddWithValue("@u", usuarioId)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                tx.Commit()
                Bitacora.RegistrarBitacora("HERMANA_LIGADO", "sis_hermanas_bandeja", id, "Clave " & renglon.CodigoOrigen & " de " & origenEsquema & " ligada al articulo " & CStr(articuloId))
            End Using
        End Using
        ' Announced so screens that show unlinked counts refresh.
        AvisarLlegada()
    End Sub

    ''' <summary>
    ''' Feeds the pending-purchases notice: every COMPRA_POR_RECIBIR still POR_CONFIRMAR, oldest
    ''' first, with total and unlinked rows counted inside PostgreSQL from the JSON array.
    ''' </summary>
    Public Function PorRecibirAviso() As List(Of PorRecibirAvisoDTO)
        Dim lista As New List(Of PorRecibirAvisoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' A missing or null ArticuloId counts as 0 through COALESCE, and rows with an empty
            ' CodigoOrigen are never counted as unlinked.
            Using cmd As New NpgsqlCommand("SELECT id, origen_empresa, origen_folio, total, jsonb_array_length(renglones),
       (SELECT COUNT(*) FROM jsonb_array_elements(renglones) x WHERE COALESCE((x->>'ArticuloId')::int,0) <= 0 AND COALESCE(x->>'CodigoOrigen','') <> '')::int, created_at
  FROM sis_hermanas_bandeja WHERE clase='COMPRA_POR_RECIBIR' AND estado='POR_CONFIRMAR' ORDER BY created_at", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        lista.Add(New PorRecibirAvisoDTO With {.Id = rd.GetInt64(0), .OrigenEmpresa = rd.GetString(1), .OrigenFolio = rd.GetString(2), .Total = rd.GetDecimal(3), .Renglones = rd.GetInt32(4), .SinLigar = rd.GetInt32(5), .CreadoEn = rd.GetDateTime(6)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Builds the list the point of sale shows for filling sister orders: every pending
    ''' ORDEN_POR_SURTIR, oldest first, with only the rows that still have quantity left and the
    ''' free stock of each in the given warehouse.
    ''' </summary>
    Public Function OrdenesPorSurtir(almacenId As Integer) As List(Of OrdenPorSurtirDTO)
        Dim lista As New List(Of OrdenPorSurtirDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Headers are buffered first because Npgsql allows one open reader per connection, and
            ' each row below runs its own query on the same connection.
            Dim cabezas As New List(Of (Id As Long, Empresa As String, Folio As String, ClienteId As Integer?, Cliente As String, Creado As DateTime, Json As String))
            Using cmd As New NpgsqlCommand("SELECT b.id, b.origen_empresa, b.origen_folio, b.cliente_id, COALESCE(c.nombre,''), b.created_at, b.renglones::text
  FROM sis_hermanas_bandeja b LEFT JOIN cat_clientes c ON c.id = b.cliente_id
 WHERE b.clase='ORDEN_POR_SURTIR' AND b.estado='POR_CONFIRMAR' ORDER BY b.created_at", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        cabezas.Add((rd.GetInt64(0), rd.GetString(1), rd.GetString(2), If(Not rd.IsDBNull(3), rd.GetInt32(3), CType(Nothing, Integer?)), rd.GetString(4), rd.GetDateTime(5), rd.GetString(6)))
                    End While
                End Using
            End Using
            For Each cabeza In cabezas
                Dim orden As New OrdenPorSurtirDTO With {.Id = cabeza.Id, .OrigenEmpresa = cabeza.Empresa, .OrigenFolio = cabeza.Folio, .ClienteId = cabeza.ClienteId, .Cliente = cabeza.Cliente, .CreadoEn = cabeza.Creado}
                For Each renglonBandeja In LeerRenglones(cabeza.Json)
                    ' Rows already filled, where Cantidad minus Surtida is zero or below, are left
                    ' out.
                    If renglonBandeja.Cantidad - renglonBandeja.Surtida > 0 Then
                        Dim renglon As New RenglonOrdenDTO With {.ArticuloId = renglonBandeja.ArticuloId, .UnidadId = renglonBandeja.UnidadId, .Cantidad = renglonBandeja.Cantidad - renglonBandeja.Surtida}
                        ' Free stock is existencia minus apartado in this warehouse, or 0 when the
                        ' article has no stock row there; the unit shown is the row's unit or,
                        ' when null, the article's base unit.
                        Using cmd As New NpgsqlCommand("SELECT a.codigo::text, COALESCE(NULLIF(a.nombre_corto,''), a.descripcion), COALESCE(u.codigo::text,''),
       COALESCE((SELECT e.existencia - COALESCE(e.apartado,0) FROM cat_existencias_articulo e WHERE e.articulo_id=a.id AND e.almacen_id=@alm),0)
  FROM cat_articulos a LEFT JOIN cat_unidades_medida u ON u.id = COALESCE(@u, a.unidad_base_id) WHERE a.id=@a", cn)
                            cmd.Parameters.AddWithValue("@a", renglonBandeja.ArticuloId)
                            cmd.Parameters.AddWithValue("@alm", almacenId)
                            cmd.Parameters.Add(New NpgsqlParameter("@u", NpgsqlDbType.Integer) With {.Value = If(renglonBandeja.UnidadId.HasValue, CObj(renglonBandeja.UnidadId.Value), DBNull.Value)})
                            Using rd = cmd.ExecuteReader()
                                If rd.Read() Then
                                    renglon.Codigo = rd.GetString(0)
                                    renglon.Articulo = rd.GetString(1)
                                    renglon.Unidad = rd.GetString(2)
                                    renglon.Disponible = rd.GetDecimal(3)
                                End If
                            End Using
                        End Using
                        ' Example: 5 requested and 3 free make Falta True. If the article no
                        ' longer exists the reader returns nothing, Disponible stays 0 and any
                        ' positive quantity counts as a shortfall.
                        renglon.Falta = renglon.Disponible < renglon.Cantidad
                        orden.Renglones.Add(renglon)
                    End If
                Next
                orden.RenglonesConFaltante = orden.Renglones.Where(Function(x) x.Falta).Count()
                lista.Add(orden)
            Next
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Records what a sale filled of a sister order inside the caller's connection and transaction,
    ''' so the sale and the order update commit together. Each sold line is matched to a row of the
    ''' same article with quantity left, preferring the same unit, and the filled amount is capped
    ''' at what remains. The order becomes CONFIRMADO only when every row is filled, and a partial
    ''' fill must be allowed for the sister's client.
    ''' </summary>
    Public Sub RegistrarSurtido(cn As NpgsqlConnection, tx As NpgsqlTransaction, ordenId As Long, ventaId As Long, usuarioId As Integer, vendido As IEnumerable(Of (ArticuloId As Integer, UnidadId As Integer?, Cantidad As Decimal)))
        Dim json As String = ""
        Dim estado As String = ""
        Dim surtidosJson As String = "[]"
        Dim clienteId As Integer? = Nothing
        ' FOR UPDATE OF b locks only the tray row, not the client rows read in the subquery. The
        ' client for the partial-fill rule is the one tied to the origin schema, preferring code
        ' 'HERM-' plus the upper-cased schema, then the lowest id; failing that, the client stored
        ' on the row.
        Using cmd As New NpgsqlCommand("SELECT b.renglones::text, b.estado, COALESCE(b.surtidos::text,'[]'), COALESCE((SELECT c.id FROM cat_clientes c WHERE c.empresa_hermana_esquema = b.origen_esquema ORDER BY (c.codigo::text = 'HERM-' || upper(b.origen_esquema)) DESC, c.id LIMIT 1), b.cliente_id) FROM sis_hermanas_bandeja b WHERE b.id=@id AND b.clase='ORDEN_POR_SURTIR' FOR UPDATE OF b", cn, tx)
            cmd.Parameters.AddWithValue("@id", ordenId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then
                    Throw New InvalidOperationException("La orden de la hermana " & CStr(ordenId) & " no existe.")
                End If
                json = rd.GetString(0)
                estado = rd.GetString(1)
                surtidosJson = rd.GetString(2)
                If Not rd.IsDBNull(3) Then
                    clienteId = rd.GetInt32(3)
                End If
            End Using
        End Using
        If estado <> "POR_CONFIRMAR" Then
            Throw New InvalidOperationException("Esa orden de la hermana ya esta " & estado.ToLowerInvariant().Replace("_", " ") & ": ya no se surte.")
        End If
        Dim lista = LeerRenglones(json)
        Dim surtido As New List(Of Object)
        For Each v In vendido
            Dim candidatos = lista.Where(Function(r) r.ArticuloId = v.ArticuloId AndAlso r.Cantidad - r.Surtida > 0).ToList()
            ' Example: rows for article 7 in unit 2 with 4 left and in unit 3 with 6 left; a sale
            ' of article 7 in unit 3 fills the second row. Sold articles with no row left are
            ' skipped.
            Dim renglon = If(candidatos.FirstOrDefault(Function(r) Nullable.Equals(r.UnidadId, v.UnidadId)), candidatos.FirstOrDefault())
            If renglon IsNot Nothing Then
                ' Example: 10 ordered, 4 already filled and 8 sold give cantidad 6; Surtida
                ' becomes 10 and the other 2 sold are not charged to the order.
                Dim cantidad = Math.Min(v.Cantidad, renglon.Cantidad - renglon.Surtida)
                renglon.Surtida += cantidad
                surtido.Add(New With {.ArticuloId = v.ArticuloId, .Cantidad = cantidad})
            End If
        Next
        ' An order with an empty row list counts as complete.
        Dim completa = lista.All(Function(r) r.Cantidad - r.Surtida <= 0)
        ' Thrown before anything is written to the tray row, leaving the caller's open transaction
        ' to decide the sale's fate.
        If Not completa AndAlso Not HermanasAlCostoPos.PermiteSurtidoParcial(cn, tx, clienteId) Then
            Throw New InvalidOperationException("A esta empresa hermana no se le permite surtido parcial (Empresas hermanas): la orden se surte completa o se rechaza.")
        End If
        Dim opciones As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        Dim surtidos = If(JsonSerializer.Deserialize(Of List(Of JsonElement))(surtidosJson, opciones), New List(Of JsonElement))
        ' Each sale appends one entry with its id, user, local time and the quantities charged, so
        ' surtidos keeps the history of partial fills.
        Dim nuevo = JsonSerializer.SerializeToElement(New With {.VentaId = ventaId, .UsuarioId = usuarioId, .Fecha = DateTime.Now, .Renglones = surtido})
        surtidos.Add(nuevo)
        ' documento_generado_id always points at the latest sale; state, resolver and time are
        ' written only when the order is complete.
        Using cmd As New NpgsqlCommand("UPDATE sis_hermanas_bandeja SET renglones=@r::jsonb, surtidos=@s::jsonb, documento_generado_id=@v" & If(completa, ", estado='CONFIRMADO', resuelto_por_usuario_id=@u, resuelto_en=CURRENT_TIMESTAMP", "") & " WHERE id=@id", cn, tx)
            cmd.Parameters.AddWithValue("@r", JsonSerializer.Serialize(lista))
            cmd.Parameters.AddWithValue("@s", JsonSerializer.Serialize(surtidos))
            cmd.Parameters.AddWithValue("@v", ventaId)
            cmd.Parameters.AddWithValue("@u", usuarioId)
            cmd.Parameters.AddWithValue("@id", ordenId)
            cmd.ExecuteNonQuery()
        End Using
        Bitacora.RegistrarBitacora(If(completa, "HERMANA_ORDEN_SURTIDA", "HERMANA_ORDEN_SURTIDO_PARCIAL"), "sis_hermanas_bandeja", ordenId, If(completa, "Surtida completa con la venta ", "Surtido parcial con la venta ") & CStr(ventaId))
    End Sub

    ''' <summary>
    ''' Lists the tray for review, at most 500 rows, pending ones first and then newest first. A
    ''' blank estado returns every state; otherwise it is trimmed and upper-cased before comparing.
    ''' </summary>
    Public Function Listar(Optional estado As String = "") As List(Of BandejaHermanaDTO)
        Dim lista As New List(Of BandejaHermanaDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The generated document's folio is serie and folio concatenated with no separator;
            ' missing joins yield empty strings.
            Using cmd As New NpgsqlCommand("SELECT b.id, b.clase, b.origen_esquema, b.origen_empresa, b.origen_documento_id, b.origen_folio, b.origen_tipo,
       b.proveedor_id, COALESCE(p.nombre,''), b.almacen_id, COALESCE(a.nombre,''), b.total, jsonb_array_length(b.renglones),
       b.estado, b.documento_generado_id, COALESCE(g.serie,'') || COALESCE(g.folio::text,''), COALESCE(u.nombre,''), b.resuelto_en,
       COALESCE(b.motivo,''), b.created_at
  FROM sis_hermanas_bandeja b
  LEFT JOIN cat_proveedores p ON p.id = b.proveedor_id
  LEFT JOIN cat_almacenes a ON a.id = b.almacen_id
  LEFT JOIN ven_documentos g ON g.id = b.documento_generado_id
  LEFT JOIN sis_usuarios u ON u.id = b.resuelto_por_usuario_id
 WHERE (@e = '' OR b.estado = @e)
 ORDER BY (b.estado = 'POR_CONFIRMAR') DESC, b.created_at DESC
 LIMIT 500", cn)
                cmd.Parameters.AddWithValue("@e", If(estado, "").Trim().ToUpperInvariant())
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        lista.Add(New BandejaHermanaDTO With {
                            .Id = rd.GetInt64(0),
                            .Clase = rd.GetString(1),
                            .OrigenEsquema = rd.GetString(2),
                            .OrigenEmpresa = rd.GetString(3),
                            .OrigenDocumentoId = rd.GetInt64(4),
                            .OrigenFolio = rd.GetString(5),
                            .OrigenTipo = rd.GetString(6),
                            .ProveedorId = If(Not rd.IsDBNull(7), rd.GetInt32(7), CType(Nothing, Integer?)),
                            .Proveedor = rd.GetString(8),
                            .AlmacenId = If(Not rd.IsDBNull(9), rd.GetInt32(9), CType(Nothing, Integer?)),
                            .Almacen = rd.GetString(10),
                            .Total = rd.GetDecimal(11),
                            .Renglones = rd.GetInt32(12),
                            .Estado = rd.GetString(13),
                            .DocumentoGeneradoId = If(Not rd.IsDBNull(14), rd.GetInt64(14), CType(Nothing, Long?)),
                            .DocumentoGeneradoFolio = rd.GetString(15),
                            .ResueltoPor = rd.GetString(16),
                            .ResueltoEn = If(Not rd.IsDBNull(17), rd.GetDateTime(17), CType(Nothing, DateTime?)),
                            .Motivo = rd.GetString(18),
                            .CreadoEn = rd.GetDateTime(19)})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Returns the rows of one tray entry for display. Unlinked rows show the sender's code,
    ''' description and unit with a 'SIN LIGAR' prefix; linked rows show the local code, short name
    ''' (or description when that is empty) and unit code, using the article's base unit when the
    ''' row has none. Nothing is written back.
    ''' </summary>
    Public Function Renglones(id As Long) As List(Of BandejaRenglonDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim json As String = ""
            Using cmd As New NpgsqlCommand("SELECT renglones::text FROM sis_hermanas_bandeja WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Dim v = cmd.ExecuteScalar()
                ' A missing id gives no value and is reported as a missing entry.
                If v Is Nothing OrElse IsDBNull(v) Then
                    Throw New InvalidOperationException("Ese renglon de la bandeja no existe.")
                End If
                json = v.ToString()
            End Using
            Dim lista = LeerRenglones(json)
            For Each renglon In lista
                If renglon.SinLigar Then
                    renglon.Codigo = renglon.CodigoOrigen
                    renglon.Articulo = "SIN LIGAR — " & renglon.DescripcionOrigen
                    renglon.Unidad = renglon.UnidadCodigoOrigen
                Else
                    Using cmd As New NpgsqlCommand("SELECT a.codigo::text, COALESCE(NULLIF(a.nombre_corto,''), a.descripcion), COALESCE(u.codigo::text,'')
  FROM cat_articulos a LEFT JOIN cat_unidades_medida u ON u.id = COALESCE(@u, a.unidad_base_id) WHERE a.id=@a", cn)
                        cmd.Parameters.AddWithValue("@a", renglon.ArticuloId)
                        cmd.Parameters.Add(New NpgsqlParameter("@u", NpgsqlDbType.Integer) With {.Value = If(renglon.UnidadId.HasValue, CObj(renglon.UnidadId.Value), DBNull.Value)})
                        Using rd = cmd.ExecuteReader()
                            ' If the linked article was deleted the reader returns nothing and the
                            ' display fields keep what the JSON held.
                            If rd.Read() Then
                                renglon.Codigo = rd.GetString(0)
                                renglon.Articulo = rd.GetString(1)
                                renglon.Unidad = rd.GetString(2)
                            End If
                        End Using
                    End Using
                End If
            Next
            Return lista
        End Using
    End Function

    ''' <summary>
    ''' Case-insensitive like every other read here; a JSON literal null yields an empty list
    ''' instead of Nothing.
    ''' </summary>
    Private Function LeerRenglones(json As String) As List(Of BandejaRenglonDTO)
        Dim opciones As New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}
        Return If(JsonSerializer.Deserialize(Of List(Of BandejaRenglonDTO))(json, opciones), New List(Of BandejaRenglonDTO))
    End Function

    ''' <summary>
    ''' Turns a COMPRA_POR_RECIBIR into a real local purchase. Under a lock on the tray row it
    ''' checks class, state, document type and links, applies the quantities actually received,
    ''' rescales rows whose origin factor differs, ties lines to an open reference order, registers
    ''' the purchase, stamps the origin on ven_documentos and confirms the tray row.
    ''' CompletarFaltante then returns any shortfall to the supplier.
    ''' </summary>
    Public Function Recibir(id As Long, usuarioId As Integer, Optional almacenId As Integer? = Nothing, Optional recibidos As List(Of RenglonRecibidoDTO) = Nothing, Optional motivoGeneral As String = "") As Long
        ' A previous receipt with shortfall only repeats the return step and hands back the
        ' existing purchase id, so a retry can finish a return that failed after the purchase
        ' committed.
        Dim anterior As Long? = RecibidoAntes(id)
        If anterior.HasValue Then
            CompletarFaltante(id, usuarioId)
            Return anterior.Value
        End If
        Dim compraId As Long
        Dim conFaltante As Boolean
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim clase As String = ""
                Dim estado As String = ""
                Dim origenEsquema As String = ""
                Dim origenFolio As String = ""
                Dim json As String = ""
                Dim origenDocumentoId As Long
                Dim tipoId, proveedorId, sucursalId, almacenBandeja As Integer
                Dim referenciaId As Long? = Nothing
                Using cmd As New NpgsqlCommand("SELECT clase, estado, origen_esquema, origen_documento_id, origen_folio, COALESCE(tipo_documento_destino_id,0),
       COALESCE(proveedor_id,0), COALESCE(sucursal_id,0), COALESCE(almacen_id,0), renglones::text, referencia_documento_id
  FROM sis_hermanas_bandeja WHERE id=@id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using rd = cmd.ExecuteReader()
                        If Not rd.Read() Then
                            Throw New InvalidOperationException("Ese renglon de la bandeja no existe.")
                        End If
                        clase = rd.GetString(0)
                        estado = rd.GetString(1)
                        origenEsquema = rd.GetString(2)
                        origenDocumentoId = rd.GetInt64(3)
                        origenFolio = rd.GetString(4)
                        tipoId = rd.GetInt32(5)
                        proveedorId = rd.GetInt32(6)
                        sucursalId = rd.GetInt32(7)
                        almacenBandeja = rd.GetInt32(8)
                        json = rd.GetString(9)
                        If Not rd.IsDBNull(10) Then
                            referenciaId = rd.GetInt64(10)
                        End If
                    End Using
                End Using
                ' Checked after locking, so concurrent calls see the final state; a second receipt
                ' of the same row fails here, naming its new state.
                If clase <> ClaseCompraPorRecibir Then
                    Throw New InvalidOperationException("Este renglon no es una compra por recibir.")
                End If
                If estado <> "POR_CONFIRMAR" Then
                    Throw New InvalidOperationException("Esta compra ya no esta por recibir: quedo " & estado & ".")
                End If
                Dim tipoCodigo As String
                Using cmd As New NpgsqlCommand("SELECT codigo::text FROM ven_tipos_documento WHERE id=@t", cn, tx)
                    cmd.Parameters.AddWithValue("@t", tipoId)
                    tipoCodigo = Convert.ToString(cmd.ExecuteScalar())
                End Using
                If String.IsNullOrEmpty(tipoCodigo) Then
                    Throw New InvalidOperationException("El tipo de documento de la regla ya no existe en esta empresa.")
                End If
                ' A chosen warehouse replaces the one from landing and must be active; the branch
                ' is then taken from that warehouse, overriding the stored sucursal.
                Dim almacenDestino = If(almacenId.HasValue AndAlso almacenId.Value > 0, almacenId.Value, almacenBandeja)
                If almacenId.HasValue AndAlso almacenId.Value > 0 Then
                    Using cmd As New NpgsqlCommand("SELECT sucursal_id FROM cat_almacenes WHERE id=@a AND activo", cn, tx)
                        cmd.Parameters.AddWithValue("@a", almacenDestino)
                        Dim v = cmd.ExecuteScalar()
                        If v Is Nothing OrElse IsDBNull(v) Then
                            Throw New InvalidOperationException("El almacen elegido no existe o esta inactivo.")
                        End If
                        sucursalId = Convert.ToInt32(v)
                    End Using
                End If
                Dim lista = LeerRenglones(json)
                Dim sinLigar = lista.Where(Function(r) r.SinLigar).ToList()
                ' Any unlinked row blocks the whole receipt; up to five of them are named in the
                ' message.
                If sinLigar.Count > 0 Then
                    Throw New InvalidOperationException("Faltan " & CStr(sinLigar.Count) & " articulo(s) por ligar antes de recibir: " & String.Join(", ", sinLigar.Take(5).Select(Function(r) r.CodigoOrigen & " " & r.DescripcionOrigen)) & ". Elige tu articulo en cada uno.")
                End If
                ' Runs before the lines are built because it writes Recibida and MotivoDiferencia
                ' on the rows that are later saved back as JSON.
                conFaltante = AplicarRecibidos(lista, recibidos, motivoGeneral)
                Dim lineas = lista.Select(Function(r)
                                              ' Each line keeps the quantity sent, not the
                                              ' quantity received; the return that
                                              ' CompletarFaltante issues undoes the shortfall.
                                              Dim linea As New LineaCompraDTO With {.ArticuloId = r.ArticuloId, .Cantidad = r.Cantidad, .CostoUnitario = r.CostoUnitario, .DescuentoPct = r.DescuentoPct, .UnidadId = r.UnidadId}
                                              Dim factor = FactorPresentacion(cn, tx, r.ArticuloId)
                                              ' Rescaling happens only when the origin gave a
                                              ' positive factor, at least one side differs from 1,
                                              ' and the local unit factor times the presentation
                                              ' factor differs from the origin's. Example: origin
                                              ' factor 12, local presentation factor 6, unit
                                              ' factor 1: 2 units at 120 become 4 at 60, with the
                                              ' unit cleared so the quantity is in the base unit.
                                              If r.FactorOrigen > 0 AndAlso (r.FactorOrigen <> 1 OrElse factor <> 1) AndAlso InventarioPos.ObtenerFactorConversionParaUnidad(cn, tx, r.ArticuloId, r.UnidadId) * factor <> r.FactorOrigen Then
                                                  ' Rounded to six decimals; quantity and cost scale
                                                  ' inversely, so the line amount stays the same (2 ×
                                                  ' 120 = 4 × 60).
                                                  linea.Cantidad = Math.Round(r.Cantidad * r.FactorOrigen / factor, 6)
                                                  linea.CostoUnitario = Math.Round(r.CostoUnitario * factor / r.FactorOrigen, 6)
                                                  linea.UnidadId = Nothing
                                              End If
                                              Return linea
                                          End Function).ToList()
                Dim referenciaUsada As Long? = Nothing
                If referenciaId.HasValue Then
                    ' Per article only the first detail in renglon order that still has a pending
                    ' quantity is kept, and only from an ABIERTO reference document.
                    Dim pendientes As New Dictionary(Of Integer, (DetalleId As Long, Pendiente As Decimal))
                    Using cmd As New NpgsqlCommand("SELECT dd.id, dd.articulo_id, dd.cantidad - COALESCE(dd.cantidad_referenciada,0)
  FROM ven_documentos_detalle dd JOIN ven_documentos d ON d.id = dd.documento_id
 WHERE dd.documento_id=@r AND d.estatus='ABIERTO' ORDER BY dd.renglon", cn, tx)
                        cmd.Parameters.AddWithValue("@r", referenciaId.Value)
                        Using rd = cmd.ExecuteReader()
                            While rd.Read()
                                If Not pendientes.ContainsKey(rd.GetInt32(1)) AndAlso rd.GetDecimal(2) > 0 Then
                                    pendientes(rd.GetInt32(1)) = (rd.GetInt64(0), rd.GetDecimal(2))
                                End If
                            End While
                        End Using
                    End Using
                    For Each linea In lineas
                        ' A line is tied to the reference only if its whole quantity fits in that
                        ' detail's pending quantity. Example: pending 10, a line of 8 is tied and
                        ' a line of 12 is not. The reference goes to the purchase only if at least
                        ' one line was tied.
                        If pendientes.ContainsKey(linea.ArticuloId) AndAlso linea.Cantidad <= pendientes(linea.ArticuloId).Pendiente Then
                            linea.DetalleReferenciaId = pendientes(linea.ArticuloId).DetalleId
                            referenciaUsada = referenciaId
                        End If
                    Next
                End If
                ' The tray id, zero-padded to 12 digits after 'HRM', is passed to the purchase;
                ' MarcaFaltante builds the same text in brackets for the return.
                compraId = ComprasPos.RegistrarCompra(tipoCodigo, proveedorId, sucursalId, almacenDestino, usuarioId, Nothing, lineas, "Recibido de empresa hermana (" & origenEsquema & " " & origenFolio & ")", referenciaUsada, Nothing, 0D, "HRM" & id.ToString("D12"), 0D, 0D, False, Nothing)
                ' Stores the sender's schema, document and folio on the new purchase, tying it
                ' back to its origin.
                Using cmd As New NpgsqlCommand("UPDATE ven_documentos SET enlace_origen_esquema=@e, enlace_origen_documento_id=@d, enlace_origen_folio=@f WHERE id=@c", cn, tx)
                    cmd.Parameters.AddWithValue("@e", origenEsquema)
                    cmd.Parameters.AddWithValue("@d", origenDocumentoId)
                    cmd.Parameters.AddWithValue("@f", origenFolio)
                    cmd.Parameters.AddWithValue("@c", compraId)
                    cmd.ExecuteNonQuery()
                End Using
                ' The rewritten JSON carries Recibida and MotivoDiferencia, which RecibidoAntes
                ' and CompletarFaltante read later.
                Using cmd As New NpgsqlCommand("UPDATE sis_hermanas_bandeja SET estado='CONFIRMADO', documento_generado_id=@c, resuelto_por_usuario_id=@u,
   resuelto_en=CURRENT_TIMESTAMP, almacen_id=@a, sucursal_id=@s, renglones=@r::jsonb, motivo=@m WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@c", compraId)
                    cmd.Parameters.AddWithValue("@u", usuarioId)
                    cmd.Parameters.AddWithValue("@a", almacenDestino)
                    cmd.Parameters.AddWithValue("@s", sucursalId)
                    cmd.Parameters.AddWithValue("@r", JsonSerializer.Serialize(lista))
                    ' The motive lists each short row and is cut to 300 characters; without a
                    ' shortfall it is set to NULL, clearing any earlier text.
                    cmd.Parameters.Add(New NpgsqlParameter("@m", NpgsqlDbType.Text) With {.Value = If(conFaltante, CObj(Left("Recibida con faltante: " & TextoFaltante(lista), 300)), DBNull.Value)})
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
                Bitacora.RegistrarBitacora("HERMANA_RECIBIDO", "sis_hermanas_bandeja", id, "Compra " & CStr(compraId) & " recibida de " & origenEsquema & " " & origenFolio & If(conFaltante, " con faltante: " & TextoFaltante(lista), ""))
            End Using
        End Using
        ' Called after the commit on its own connection; if the return fails the purchase stays
        ' received, and a later call to Recibir retries only this step.
        If conFaltante Then
            CompletarFaltante(id, usuarioId)
        End If
        AvisarLlegada()
        Return compraId
    End Function

    ''' <summary>
    ''' Validates and stores what actually arrived per row. Indices are zero-based, quantities must
    ''' lie between 0 and what was sent, and a smaller quantity needs a reason taken from the row or
    ''' else from motivoGeneral. Returns True when at least one row came short; rows not mentioned
    ''' keep whatever Recibida they already had.
    ''' </summary>
    Private Function AplicarRecibidos(renglones As List(Of BandejaRenglonDTO), recibidos As List(Of RenglonRecibidoDTO), motivoGeneral As String) As Boolean
        ' No list means everything arrived in full and nothing is validated.
        If recibidos Is Nothing OrElse recibidos.Count = 0 Then Return False
        Dim conFaltante As Boolean = False
        For Each recibido As RenglonRecibidoDTO In recibidos
            If recibido.Indice < 0 OrElse recibido.Indice >= renglones.Count Then
                ' The message shows the index plus one, the number a user sees.
                Throw New InvalidOperationException("El renglon " & CStr(recibido.Indice + 1) & " no existe en esta compra.")
            End If
            Dim renglon = renglones(recibido.Indice)
            Dim nombre = If(renglon.Articulo <> "", renglon.Articulo, If(renglon.DescripcionOrigen <> "", renglon.DescripcionOrigen, If(renglon.Codigo <> "", renglon.Codigo, renglon.CodigoOrigen)))
            If recibido.Cantidad < 0 Then
                Throw New InvalidOperationException("Lo recibido de '" & nombre & "' no puede ser negativo.")
            End If
            If recibido.Cantidad > renglon.Cantidad Then
                Throw New InvalidOperationException("De '" & nombre & "' se enviaron " & FormatoPos.CantidadPrecisa(renglon.Cantidad) & ": no se puede recibir mas de lo enviado (" & FormatoPos.CantidadPrecisa(recibido.Cantidad) & "). Lo que sobre se pide aparte.")
            End If
            ' Example: 10 sent and 7 received set Recibida to 7, require a reason and report a
            ' shortfall. Receiving exactly 10 clears Recibida and the reason, undoing an earlier
            ' shortfall on that row.
            If recibido.Cantidad < renglon.Cantidad Then
                renglon.Recibida = recibido.Cantidad
                renglon.MotivoDiferencia = If(String.IsNullOrWhiteSpace(recibido.Motivo), If(motivoGeneral, "").Trim(), recibido.Motivo.Trim())
                If renglon.MotivoDiferencia = "" Then
                    Throw New InvalidOperationException("Di por que de '" & nombre & "' llego menos: es lo que va a leer la otra empresa.")
                End If
                conFaltante = True
            Else
                renglon.Recibida = Nothing
                renglon.MotivoDiferencia = ""
            End If
        Next
        ' Fails only when every row carries Recibida 0; a row never mentioned has no Recibida and
        ' prevents the error.
        If renglones.All(Function(r) r.Recibida.HasValue AndAlso r.Recibida.Value = 0) Then
            Throw New InvalidOperationException("No llego nada de esta compra: rechazala con su motivo en vez de recibirla en cero.")
        End If
        Return conFaltante
    End Function

    ''' <summary>
    ''' The article's presentation factor as PresentacionesPos.FactorReal reports it; Recibir weighs
    ''' it against the origin factor.
    ''' </summary>
    Private Function FactorPresentacion(cn As NpgsqlConnection, tx As NpgsqlTransaction, articuloId As Integer) As Decimal
        Return PresentacionesPos.FactorReal(cn, tx, articuloId)
    End Function

    Private Function TextoFaltante(renglones As List(Of BandejaRenglonDTO)) As String
        ' Lists only rows received short, joined by '; ', each as name, received and sent
        ' quantities formatted by FormatoPos.CantidadPrecisa, and the reason in parentheses. The
        ' name falls back from local code to origin code, description and finally the one-based
        ' row number.
        Return String.Join("; ", renglones.Where(Function(r) r.Recibida.HasValue AndAlso r.Recibida.Value < r.Cantidad).Select(Function(r)
                                                                                                                                      Dim nombre = If(r.Codigo <> "", r.Codigo, If(r.CodigoOrigen <> "", r.CodigoOrigen, If(r.DescripcionOrigen <> "", r.DescripcionOrigen, "renglon " & CStr(renglones.IndexOf(r) + 1))))
                                                                                                                                      Return nombre & " llego " & FormatoPos.CantidadPrecisa(r.Recibida.Value) & " de " & FormatoPos.CantidadPrecisa(r.Cantidad) & " (" & r.MotivoDiferencia & ")"
                                                                                                                                  End Function))
    End Function

    Private Function MarcaFaltante(id As Long) As String
        ' Example: id 15 gives '[HRM000000000015]'. CompletarFaltante writes it into the return's
        ' notes and searches for it so the return is not issued twice.
        Return "[HRM" & id.ToString("D12") & "]"
    End Function

    ''' <summary>
    ''' Finds the purchase already generated for this tray row when it was confirmed with at least
    ''' one Recibida in the JSON; a full receipt stores null Recibida everywhere and is not matched
    ''' here.
    ''' </summary>
    Private Function RecibidoAntes(id As Long) As Long?
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT documento_generado_id FROM sis_hermanas_bandeja WHERE id=@id AND clase=@c AND estado='CONFIRMADO'
   AND documento_generado_id IS NOT NULL AND EXISTS (SELECT 1 FROM jsonb_array_elements(renglones) x WHERE x->>'Recibida' IS NOT NULL)", cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.Parameters.AddWithValue("@c", ClaseCompraPorRecibir)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
                Return Convert.ToInt64(v)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Issues the purchase return for whatever was received short on a confirmed tray row, once.
    ''' Returns quietly when the row is not confirmed, has no generated purchase, has no shortfall,
    ''' or a non-cancelled return already carries its mark. Purchase details are matched to JSON
    ''' rows by position, and the return covers Cantidad minus Recibida of each short row.
    ''' </summary>
    Public Sub CompletarFaltante(id As Long, usuarioId As Integer)
        Dim compraId As Long
        Dim json As String = ""
        Dim origen As String = ""
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' No transaction: the existence check below is what keeps a repeated call from
            ' returning twice.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(documento_generado_id,0), renglones::text, origen_empresa || ' ' || origen_folio FROM sis_hermanas_bandeja WHERE id=@id AND estado='CONFIRMADO'", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return
                    compraId = rd.GetInt64(0)
                    json = rd.GetString(1)
                    origen = rd.GetString(2)
                End Using
            End Using
            If compraId <= 0 Then Return
            Dim lista = LeerRenglones(json)
            If Not lista.Any(Function(r) r.Recibida.HasValue AndAlso r.Recibida.Value < r.Cantidad) Then Return
            ' The marker between % wildcards is found anywhere in the notes; cancelled returns are
            ' ignored, so a new one can be issued after cancelling.
            Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM ven_documentos WHERE documento_referencia_id=@c AND estatus <> 'CANCELADO' AND observaciones LIKE @m)", cn)
                cmd.Parameters.AddWithValue("@c", compraId)
                cmd.Parameters.AddWithValue("@m", "%" & MarcaFaltante(id) & "%")
                If CBool(cmd.ExecuteScalar()) Then Return
            End Using
            Dim detalles As New List(Of (Id As Long, ArticuloId As Integer))
            ' Ordered by renglon so position n here lines up with row n of the JSON, the order in
            ' which Recibir built the purchase lines.
            Using cmd As New NpgsqlCommand("SELECT id, articulo_id FROM ven_documentos_detalle WHERE documento_id=@c ORDER BY renglon", cn)
                cmd.Parameters.AddWithValue("@c", compraId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        detalles.Add((rd.GetInt64(0), rd.GetInt32(1)))
                    End While
                End Using
            End Using
            ' A count mismatch means the positions cannot be trusted, so nothing is returned
            ' automatically.
            If detalles.Count <> lista.Count Then
                Throw New InvalidOperationException("La compra " & CStr(compraId) & " no tiene los mismos renglones que lo que llego: revisa el faltante a mano.")
            End If
            Dim lineas As New List(Of LineaDevolucionCompraDTO)
            For n As Integer = 0 To lista.Count - 1
                Dim renglon = lista(n)
                If renglon.Recibida.HasValue AndAlso renglon.Recibida.Value < renglon.Cantidad Then
                    If detalles(n).ArticuloId <> renglon.ArticuloId Then
                        Throw New InvalidOperationException("El renglon " & CStr(n + 1) & " de la compra " & CStr(compraId) & " no corresponde: revisa el faltante a mano.")
                    End If
                    ' Example: 10 sent and 7 received return 3 against detail n.
                    lineas.Add(New LineaDevolucionCompraDTO With {.DetalleId = detalles(n).Id, .Cantidad = renglon.Cantidad - renglon.Recibida.Value})
                End If
            Next
            ' The note text is cut to 400 characters before the marker is appended, so truncation
            ' never removes the marker.
            DevolucionesComprasPos.RegistrarDevolucionCompra(compraId, lineas, usuarioId, Left("Faltante al recibir de " & origen & ": " & TextoFaltante(lista), 400) & " " & MarcaFaltante(id))
        End Using
    End Sub

    ''' <summary>
    ''' Maps a class to the permission needed to resolve it; any class not listed, ORDEN_POR_SURTIR
    ''' included, falls to posVenta.
    ''' </summary>
    Public Function PermisoParaResolver(clase As String) As String
        Select Case clase
            Case ClaseCompraPorRecibir
                Return PermisoRecibir
            Case "DEVOLUCION_VENTA"
                Return "posDevoluciones"
            Case "DEVOLUCION_COMPRA"
                Return "cxpDevoluciones"
            Case "COBRO", "DEPOSITO"
                Return "cxcCobranza"
            Case "PAGO"
                Return "cxpPago"
            Case "COMPRA_CORREGIDA"
                Return PermisoRecibir
            Case Else
                Return "posVenta"
        End Select
    End Function

    ''' <summary>
    ''' Text shown for a class; an unknown class is shown as its raw code.
    ''' </summary>
    Public Function TextoDeClase(clase As String) As String
        Select Case clase
            Case ClaseCompraPorRecibir
                Return "Compra por recibir"
            Case ClaseOrdenPorSurtir
                Return "Orden por surtir"
            Case "DEVOLUCION_VENTA"
                Return "Devolucion que nos hacen"
            Case "DEVOLUCION_COMPRA"
                Return "Devolucion que nos registran"
            Case "COBRO"
                Return "Pago que nos hicieron"
            Case "PAGO"
                Return "Cobro que nos registraron"
            Case "COMPRA_CORREGIDA"
                Return "Costos corregidos de una compra"
            Case "DEPOSITO"
                Return "Deposito por recibir"
            Case Else
                Return clase
        End Select
    End Function

    ''' <summary>
    ''' Reads the class without a lock to choose the path in Confirmar; a missing id raises an
    ''' error.
    ''' </summary>
    Public Function ClaseDe(id As Long) As String
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT clase FROM sis_hermanas_bandeja WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse IsDBNull(v) Then
                    Throw New InvalidOperationException("Ese renglon de la bandeja no existe.")
                End If
                Return v.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Entry point for resolving a tray row. Purchases go to Recibir and orders are refused; every
    ''' other class is handled under a lock on the row, where returns, payments, corrected purchases
    ''' and deposits each generate or reuse a local document whose id is stored as
    ''' documento_generado_id when the row becomes CONFIRMADO.
    ''' </summary>
    Public Function Confirmar(id As Long, usuarioId As Integer, req As ResolverBandejaRequestDTO) As Long
        Dim clase = ClaseDe(id)
        If clase = ClaseCompraPorRecibir Then
            ' The request may be Nothing; its warehouse, received rows and motive are passed
            ' through with null-safe access.
            Return Recibir(id, usuarioId, req?.AlmacenId, req?.Renglones, If(req?.Motivo, ""))
        End If
        If clase = ClaseOrdenPorSurtir Then
            Throw New InvalidOperationException("Una orden se surte desde el punto de venta (boton Pedidos), no se confirma aqui.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using tx = cn.BeginTransaction()
                Dim estado As String = ""
                Dim empresa As String = ""
                Dim folio As String = ""
                Dim json As String = ""
                Dim referenciaId As Long
                ' A null reference becomes 0, which is then the document id used for returns and
                ' corrected purchases.
                Using cmd As New NpgsqlCommand("SELECT estado, origen_empresa, origen_folio, renglones::text, COALESCE(referencia_documento_id,0)
  FROM sis_hermanas_bandeja WHERE id=@id FOR UPDATE", cn, tx)
                    cmd.Parameters.AddWithValue("@id", id)
                    Using rd = cmd.ExecuteReader()
                        rd.Read()
                        estado = rd.GetString(0)
                        empresa = rd.GetString(1)
                        folio = rd.GetString(2)
                        json = rd.GetString(3)
                        referenciaId = rd.GetInt64(4)
                    End Using
                End Using
                ' Re-checked after the lock, because ClaseDe read the row without one.
                If estado <> "POR_CONFIRMAR" Then
                    Throw New InvalidOperationException("Este renglon ya no esta por confirmar: quedo " & estado & ".")
                End If
                Dim lista = LeerRenglones(json)
                Dim origen = empresa & " " & folio
                Dim generadoId As Long
                ' The documents are generated inside the scope HermanasCrucesPos.Suprimir returns,
                ' which ends right after the Select.
                Using HermanasCrucesPos.Suprimir()
                    Select Case clase
                        Case "DEVOLUCION_VENTA"
                            ' Each row's DetalleId points into the referenced sale, and the whole
                            ' quantity sent is returned.
                            generadoId = DevolucionesPos.RegistrarDevolucion(referenciaId, lista.Select(Function(x) New LineaDevolucionDTO With {.DetalleId = x.DetalleId.Value, .Cantidad = x.Cantidad}).ToList(), usuarioId, Nothing, "Devolucion de empresa hermana (" & origen & ")", Nothing, Nothing).DocumentoDevolucionId
                        Case "DEVOLUCION_COMPRA"
                            generadoId = DevolucionesComprasPos.RegistrarDevolucionCompra(referenciaId, lista.Select(Function(x) New LineaDevolucionCompraDTO With {.DetalleId = x.DetalleId.Value, .Cantidad = x.Cantidad}).ToList(), usuarioId, "Devolucion registrada por empresa hermana (" & origen & ")").DocumentoDevolucionId
                        Case "COBRO", "PAGO"
                            ' A positive financial repository id is required in both directions.
                            If req Is Nothing OrElse Not req.RepositorioFinancieroId.HasValue OrElse req.RepositorioFinancieroId.Value <= 0 Then
                                Throw New InvalidOperationException(If(clase = "COBRO", "Elige la cuenta donde entro el dinero.", "Elige la cuenta de donde salio el dinero."))
                            End If
                            Dim terceroId As Integer = 0
                            Dim sucursalId As Integer = 0
                            For Each renglon In lista
                                ' Every row's document must exist, not be cancelled and have a
                                ' saldo at least as large as the row amount; the third party and
                                ' branch end up taken from the last row checked.
                                Using cmd As New NpgsqlCommand("SELECT saldo, COALESCE(cliente_id, proveedor_id, 0), sucursal_id, COALESCE(serie,''), folio, estatus
  FROM ven_documentos WHERE id=@d", cn, tx)
                                    cmd.Parameters.AddWithValue("@d", renglon.DocumentoId.Value)
                                    Using rd = cmd.ExecuteReader()
                                        If Not rd.Read() Then
                                            Throw New InvalidOperationException("El documento al que se aplica ya no existe.")
                                        End If
                                        Dim documento = FolioDocumento.Formatear(rd.GetString(3), rd.GetInt64(4))
                                        If rd.GetString(5) = "CANCELADO" Then
                                            Throw New InvalidOperationException("El documento " & documento & " esta cancelado: no se le puede aplicar el abono.")
                                        End If
                                        ' Allows the amount to exceed the saldo by up to 0.005 to
                                        ' absorb rounding. Example: saldo 100.00 accepts 100.004
                                        ' and rejects 100.01.
                                        If renglon.Importe > rd.GetDecimal(0) + 0.005D Then
                                            Throw New InvalidOperationException("El abono de " & FormatoPos.MonedaConSigno(renglon.Importe) & " es mayor que el saldo de " & documento & " (" & FormatoPos.MonedaConSigno(rd.GetDecimal(0)) & "). Cuadren primero lo que falta con la otra empresa.")
                                        End If
                                        terceroId = rd.GetInt32(1)
                                        sucursalId = rd.GetInt32(2)
                                    End Using
                                End Using
                            Next
                            ' One application per row pairs the document id with its amount; the
                            ' single payment totals them all.
                            Dim aplicaciones = lista.Select(Function(x) New Tuple(Of Long, Decimal)(x.DocumentoId.Value, x.Importe)).ToList()
                            Dim total = lista.Sum(Function(x) x.Importe)
                            If clase = "COBRO" Then
                                Dim formaPagoId As Integer? = req.FormaPagoId
                                ' Without a chosen form it takes the first active non-credit form
                                ' whose code is neither EFE nor VAL, preferring clave_sat '03',
                                ' then the lowest id.
                                If Not formaPagoId.HasValue Then
                                    Using cmd As New NpgsqlCommand("SELECT id FROM cat_formas_pago WHERE activo AND NOT es_credito AND codigo <> 'EFE' AND codigo <> 'VAL'
 ORDER BY (COALESCE(clave_sat,'') = '03') DESC, id LIMIT 1", cn, tx)
                                        Dim v = cmd.ExecuteScalar()
                                        If v Is Nothing OrElse IsDBNull(v) Then
                                            Throw New InvalidOperationException("No hay una forma de pago de transferencia dada de alta.")
                                        End If
                                        formaPagoId = Convert.ToInt32(v)
                                    End Using
                                End If
                                Dim mensaje As String = Nothing
                                ' Runs inside this transaction, so the cobro commits or rolls back
                                ' with the tray update.
                                generadoId = CxCPos.RegistrarCobroEnTransaccion(cn, tx, terceroId, sucursalId, usuarioId, New List(Of PagoDTO) From {New PagoDTO With {.FormaPagoId = formaPagoId.Value, .Importe = total}}, aplicaciones, Nothing, req.RepositorioFinancieroId, Nothing, Nothing, Nothing, False, 0, mensaje, False)
                            Else
                                ' Also inside this transaction, with the sender's company and
                                ' folio in its note.
                                generadoId = CxPPos.RegistrarPagoProveedorEnTransaccion(cn, tx, terceroId, sucursalId, req.RepositorioFinancieroId, usuarioId, aplicaciones, "Pago a empresa hermana (" & origen & ")", Nothing, Nothing, Nothing, False, Nothing, False, False)
                            End If
                        Case "COMPRA_CORREGIDA"
                            ' No new document: the corrected purchase itself is recorded as the
                            ' result.
                            generadoId = referenciaId
                        Case "DEPOSITO"
                            ' Receives the connection and transaction, so the deposit commits with
                            ' the tray update.
                            generadoId = HermanasDepositosPos.Recibir(cn, tx, id, usuarioId, origen, False, req?.MontoRecibido, If(req?.Motivo, ""))
                        Case Else
                            Throw New InvalidOperationException("No se reconoce la clase '" & clase & "'.")
                    End Select
                End Using
                Dim montoRecibido As Decimal? = Nothing
                Dim motivo As String = Nothing
                ' Amount and reason are stored only for deposits that carry an amount; in every
                ' other case monto_recibido is written as NULL.
                If clase = "DEPOSITO" AndAlso req IsNot Nothing AndAlso req.MontoRecibido.HasValue Then
                    montoRecibido = req.MontoRecibido
                    motivo = Left(If(req.Motivo, "").Trim(), 300)
                End If
                ' The CASE keeps an existing motivo when no new reason is given.
                Using cmd As New NpgsqlCommand("UPDATE sis_hermanas_bandeja SET estado='CONFIRMADO', documento_generado_id=@g, resuelto_por_usuario_id=@u,
   resuelto_en=CURRENT_TIMESTAMP, monto_recibido=@mr, motivo=CASE WHEN @mot IS NOT NULL AND @mot <> '' THEN @mot ELSE motivo END WHERE id=@id", cn, tx)
                    cmd.Parameters.AddWithValue("@g", generadoId)
                    cmd.Parameters.AddWithValue("@u", usuarioId)
                    cmd.Parameters.Add("@mr", NpgsqlDbType.Numeric).Value = If(montoRecibido.HasValue, CObj(montoRecibido.Value), DBNull.Value)
                    cmd.Parameters.Add("@mot", NpgsqlDbType.Varchar).Value = If(motivo IsNot Nothing, CObj(motivo), DBNull.Value)
                    cmd.Parameters.AddWithValue("@id", id)
                    cmd.ExecuteNonQuery()
                End Using
                ' The log entry follows the commit, so it never records a confirmation that rolled
                ' back.
                tx.Commit()
                Bitacora.RegistrarBitacora("HERMANA_CONFIRMADO", "sis_hermanas_bandeja", id, TextoDeClase(clase) & " de " & origen & ": documento " & CStr(generadoId))
                Return generadoId
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Merges what this company received (its own tray) and what it sent (the trays of its active
    ''' sister schemas, filtered to rows whose origin is this schema) into one list. direccion
    ''' 'RECIBIDO' or 'ENVIADO' limits it to one side; anything else, blank included, returns both.
    ''' Each movement is then given the current estatus of its origin document.
    ''' </summary>
    Public Function Movimientos(Optional direccion As String = "", Optional estado As String = "") As List(Of MovimientoHermanaDTO)
        Dim lista As New List(Of MovimientoHermanaDTO)
        direccion = If(direccion, "").Trim().ToUpperInvariant()
        estado = If(estado, "").Trim().ToUpperInvariant()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim esquemaActual As String
            Using cmd As New NpgsqlCommand("SELECT current_schema()", cn)
                esquemaActual = Convert.ToString(cmd.ExecuteScalar())
            End Using
            Dim hermanas As New List(Of String)
            ' Returns an empty string when the global table does not exist, so only received
            ' movements are listed then.
            Using cmd As New NpgsqlCommand("SELECT CASE WHEN to_regclass('global.sis_instalacion_empresas') IS NULL THEN '' ELSE
  (SELECT string_agg(esquema, ',') FROM global.sis_instalacion_empresas WHERE activo AND esquema <> current_schema()) END", cn)
                Dim texto = Convert.ToString(cmd.ExecuteScalar())
                If Not String.IsNullOrEmpty(texto) Then
                    hermanas.AddRange(texto.Split(","c))
                End If
            End Using
            If direccion <> "ENVIADO" Then
                lista.AddRange(LeerMovimientos(cn, esquemaActual, "RECIBIDO", "", estado))
            End If
            If direccion <> "RECIBIDO" Then
                For Each esquema In hermanas
                    ' Schema names are interpolated into SQL, so only names of 1 to 63 lowercase
                    ' letters, digits and underscores, not starting with a digit, are used; others
                    ' are skipped silently, as are schemas without a tray table.
                    If Regex.IsMatch(esquema, "^[a-z_][a-z0-9_]{0,62}$") Then
                        Using cmd As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", cn)
                            cmd.Parameters.AddWithValue("@t", esquema & ".sis_hermanas_bandeja")
                            If Not Convert.ToBoolean(cmd.ExecuteScalar()) Then Continue For
                        End Using
                        lista.AddRange(LeerMovimientos(cn, esquema, "ENVIADO", esquemaActual, estado))
                    End If
                Next
            End If
            For Each movimiento In lista
                ' The origin document of a received movement lives in the sender's schema; for a
                ' sent one it is this schema's own document.
                Dim esquemaDocumento = If(movimiento.Direccion = "RECIBIDO", movimiento.OrigenEsquema, esquemaActual)
                If Regex.IsMatch(esquemaDocumento, "^[a-z_][a-z0-9_]{0,62}$") Then
                    Dim hayTabla As Boolean
                    Using cmd As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", cn)
                        ' The name is quoted so to_regclass resolves it exactly as written.
                        cmd.Parameters.AddWithValue("@t", """" & esquemaDocumento & """.ven_documentos")
                        hayTabla = Convert.ToBoolean(cmd.ExecuteScalar())
                    End Using
                    If hayTabla Then
                        ' An id that is not found yields an empty estatus.
                        Using cmd As New NpgsqlCommand("SELECT COALESCE((SELECT estatus FROM """ & esquemaDocumento & """.ven_documentos WHERE id=@d),'')", cn)
                            cmd.Parameters.AddWithValue("@d", movimiento.OrigenDocumentoId)
                            movimiento.OrigenEstatus = Convert.ToString(cmd.ExecuteScalar())
                        End Using
                    End If
                End If
            Next
        End Using
        ' Pending received items first, then everything by creation time, newest first.
        Return lista.OrderByDescending(Function(m) m.Estado = "POR_CONFIRMAR" AndAlso m.Direccion = "RECIBIDO").ThenByDescending(Function(m) m.CreadoEn).ToList()
    End Function

    ''' <summary>
    ''' Reads one schema's tray with its joins, qualifying every table with the quoted schema name.
    ''' An empty origenEsquema reads all rows; otherwise only rows sent from that schema. For
    ''' received rows the other company is origen_empresa; for sent rows it is the name of the first
    ''' tes_empresas row of that schema, or the schema name when there is none.
    ''' </summary>
    Private Function LeerMovimientos(cn As NpgsqlConnection, esquema As String, direccion As String, origenEsquema As String, estado As String) As List(Of MovimientoHermanaDTO)
        Dim lista As New List(Of MovimientoHermanaDTO)
        Dim q = """" & esquema & """"
        ' At most 500 rows per schema, newest first; Movimientos sets the final order across
        ' schemas.
        Using cmd As New NpgsqlCommand("
SELECT b.id, b.clase, b.origen_esquema, b.origen_empresa, b.origen_documento_id, b.origen_folio, b.origen_tipo, b.total, b.estado, b.created_at,
       COALESCE(u.nombre,''), b.resuelto_en, COALESCE(b.motivo,''),
       COALESCE(g.serie,''), g.folio, COALESCE(g.estatus,''), COALESCE(gt.nombre,''),
       COALESCE(r.serie,''), r.folio, jsonb_array_length(b.renglones),
       COALESCE((SELECT nombre FROM " & q & ".tes_empresas ORDER BY id LIMIT 1), @e)
  FROM " & q & ".sis_hermanas_bandeja b
  LEFT JOIN " & q & ".sis_usuarios u ON u.id = b.resuelto_por_usuario_id
  LEFT JOIN " & q & ".ven_documentos g ON g.id = b.documento_generado_id
  LEFT JOIN " & q & ".ven_tipos_documento gt ON gt.id = g.tipo_documento_id
  LEFT JOIN " & q & ".ven_documentos r ON r.id = b.referencia_documento_id
 WHERE (@o = '' OR b.origen_esquema = @o) AND (@st = '' OR b.estado = @st)
 ORDER BY b.created_at DESC
 LIMIT 500", cn)
            cmd.Parameters.AddWithValue("@o", origenEsquema)
            cmd.Parameters.AddWithValue("@st", estado)
            cmd.Parameters.AddWithValue("@e", esquema)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    lista.Add(New MovimientoHermanaDTO With {
                        .Direccion = direccion,
                        .Id = rd.GetInt64(0),
                        .Esquema = esquema,
                        .Clase = rd.GetString(1),
                        .ClaseTexto = TextoDeClase(rd.GetString(1)),
                        .OrigenEsquema = rd.GetString(2),
                        .OtraEmpresa = If(direccion = "RECIBIDO", rd.GetString(3), rd.GetString(20)),
                        .OrigenDocumentoId = rd.GetInt64(4),
                        .OrigenFolio = rd.GetString(5),
                        .OrigenTipo = rd.GetString(6),
                        .Total = rd.GetDecimal(7),
                        .Estado = rd.GetString(8),
                        .CreadoEn = rd.GetDateTime(9),
                        .ResueltoPor = rd.GetString(10),
                        .ResueltoEn = If(Not rd.IsDBNull(11), rd.GetDateTime(11), CType(Nothing, DateTime?)),
                        .Motivo = rd.GetString(12),
                        .GeneradoFolio = If(rd.IsDBNull(14), "", FolioDocumento.Formatear(rd.GetString(13), rd.GetInt64(14))),
                        .GeneradoEstatus = rd.GetString(15),
                        .GeneradoTipo = rd.GetString(16),
                        .ReferenciaFolio = If(rd.IsDBNull(18), "", FolioDocumento.Formatear(rd.GetString(17), rd.GetInt64(18))),
                        .Renglones = rd.GetInt32(19),
                        .PermisoResolver = PermisoParaResolver(rd.GetString(1))})
                End While
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Marks a pending row RECHAZADO with the reason the sender will read. The reason is trimmed
    ''' and cut to 300 characters, and a row that is no longer pending raises an error instead of
    ''' being overwritten.
    ''' </summary>
    Public Sub Rechazar(id As Long, usuarioId As Integer, motivo As String)
        If String.IsNullOrWhiteSpace(motivo) Then
            Throw New InvalidOperationException("Di por que se rechaza: es lo que va a leer la otra empresa.")
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE sis_hermanas_bandeja SET estado='RECHAZADO', motivo=@m, resuelto_por_usuario_id=@u, resuelto_en=CURRENT_TIMESTAMP
 WHERE id=@id AND estado='POR_CONFIRMAR'", cn)
                cmd.Parameters.AddWithValue("@m", motivo.Trim().Substring(0, Math.Min(300, motivo.Trim().Length)))
                cmd.Parameters.AddWithValue("@u", usuarioId)
                cmd.Parameters.AddWithValue("@id", id)
                If cmd.ExecuteNonQuery() <> 1 Then
                    Throw New InvalidOperationException("Ese renglon ya no esta por confirmar.")
                End If
            End Using
        End Using
        ' The log receives the reason as passed, before trimming.
        Bitacora.RegistrarBitacora("HERMANA_RECHAZADO", "sis_hermanas_bandeja", id, motivo)
        AvisarLlegada()
    End Sub

End Module
