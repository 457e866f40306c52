Imports Npgsql

Partial Public Module DocumentosPos

    ''' <summary>
    ''' Net open balance of a customer: CARGO documents add their saldo, the others subtract it.
    ''' Only documents that affect receivables/payables count. COALESCE returns 0 when the customer
    ''' has no open documents.
    ''' </summary>
    Private Const SqlSaldoClienteNeto As String = "SELECT COALESCE(SUM(CASE WHEN t.naturaleza = 'CARGO' THEN d.saldo ELSE -d.saldo END), 0)
           FROM ven_documentos d INNER JOIN ven_tipos_documento t ON t.id = d.tipo_documento_id
          WHERE d.cliente_id=@c AND d.estatus='ABIERTO' AND t.afecta_cxc_cxp = true"

    ' =========================================================================
    ' VALIDACION Y AJUSTE DE PAGOS (cambio) y CAPA UNICA DE NUMERACION
    ' Compartido por POS, ventas, cotizaciones y compras: cada alta de
    ' documento que reciba un folio usa estas dos rutinas, asi existe UN solo
    ' punto de asignacion y otro de cobro.
    ' =========================================================================

    ' Regla de negocio (Reglas-De-Negocio.md, "Cobro"): si el pago INCLUYE
    ' efectivo y su suma excede el total, es cambio y se defiende: el
    ' excedente se resta del efectivo y se guarda nada mas lo que queda. Si
    ' la suma no alcanza el total, se rechaza. La forma de pago del efectivo
    ' se lee del catalogo (codigo 'EFE'); si no hay efectivo en los pagos, la
    ' suma debe cuadrar exacto contra el total (sin cambio que dar).
    '
    ' Caja de SOLO-EFECTIVO (cat_cajas.solo_efectivo = true) en la sesion del
    ' turno: se rechaza el cobro con cualquier otra forma de pago. Otra caja
    ' (solo_efectivo = false) acepta cualquier forma de pago.
    ''' <summary>Con caja de SOLO-EFECTIVO, rechaza cualquier forma de pago
    ''' ajena al efectivo. Caja mixta o sin solo_efectivo: sin restriccion</summary>
    Private Sub ExigirSoloEfectivo(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                   pagos As List(Of PagoDTO), cajaSesionId As Long)
        ' No payments means nothing to restrict.
        If pagos Is Nothing OrElse pagos.Count = 0 Then Return
        Dim cajaSoloEfectivo As Boolean = False
        Dim nombreCaja As String = ""
        Using cmd As New NpgsqlCommand("SELECT COALESCE(c.solo_efectivo,false), c.codigo FROM ven_caja_sesiones s
INNER JOIN cat_cajas c ON c.id = s.caja_id WHERE s.id=@s", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@s", cajaSesionId)
            Using dr = cmd.ExecuteReader()
                ' If the session is not found, cajaSoloEfectivo stays false and no restriction
                ' applies. COALESCE makes a null solo_efectivo count as a mixed register.
                If dr.Read() Then
                    cajaSoloEfectivo = dr.GetBoolean(0)
                    nombreCaja = dr.GetString(1)
                End If
            End Using
        End Using
        If Not cajaSoloEfectivo Then Return
        ' La caja es de solo efectivo: ninguna forma ajena puede entrar
        Dim nombresNoPermitidos As New List(Of String)
        ' Returns the names of the chosen payment forms whose code is not 'EFE'. Ids missing from
        ' the catalog return no row, so they are not rejected here.
        Using cmd As New NpgsqlCommand("SELECT nombre FROM cat_formas_pago WHERE id = ANY(@ids) AND codigo <> 'EFE'", cn)
            cmd.Transaction = tx
            ' Distinct sends each payment form once, even when several payments share it.
            cmd.Parameters.AddWithValue("@ids", pagos.Select(Function(p) p.FormaPagoId).Distinct().ToArray())
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    nombresNoPermitidos.Add(dr.GetString(0))
                End While
            End Using
        End Using
        If nombresNoPermitidos.Count > 0 Then
            Throw New InvalidOperationException("La caja " & nombreCaja & " solo recibe EFECTIVO, y se intento cobrar con " & String.Join(" y ", nombresNoPermitidos) & ". Cobra en efectivo, o usa una caja que acepte esa forma de pago.")
        End If
    End Sub

    Private Sub ValidarYAjustarPagosPorCambio(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                              pagos As List(Of PagoDTO), total As Decimal,
                                              etiquetaDocumento As String,
                                              Optional cajaSesionId As Long? = Nothing)
        ' Caja de SOLO-EFECTIVO en el turno: se rechaza cualquier otra
        ' forma de pago (ExigirSoloEfectivo)
        If cajaSesionId IsNot Nothing Then
            ' Runs before the sum checks, so a forbidden form is rejected even when the amounts
            ' would balance.
            ExigirSoloEfectivo(cn, tx, pagos, cajaSesionId.Value)
        End If
        Dim formaEfectivoId As Integer? = Nothing
        Using cmd As New NpgsqlCommand("SELECT id FROM cat_formas_pago WHERE codigo='EFE' LIMIT 1", cn)
            cmd.Transaction = tx
            Dim o = cmd.ExecuteScalar()
            If o IsNot Nothing AndAlso Not IsDBNull(o) Then formaEfectivoId = Convert.ToInt32(o)
        End Using

        ' With an empty list the sum is 0 and there is no cash, so only a total rounding to 0.00
        ' passes.
        Dim sumaPagos = pagos.Sum(Function(p) p.Importe)
        ' If the catalog has no 'EFE' row, formaEfectivoId stays Nothing and every payment is
        ' treated as non-cash, so an exact sum is required. Both sides are rounded to 2 decimals
        ' so sub-cent differences neither reject nor create change.
        If formaEfectivoId IsNot Nothing AndAlso pagos.Any(Function(p) p.FormaPagoId = formaEfectivoId.Value) Then
            ' Hay efectivo: la suma puede exceder (se da cambio) pero no faltar
            If Math.Round(sumaPagos, 2) < Math.Round(total, 2) Then
                Throw New InvalidOperationException(
                    "No se puede saldar el " & etiquetaDocumento & ". Faltan " & (total - sumaPagos).ToString("N2") & ".")
            End If
            ' Example: total 100.00, paid with cash 150.00 and card 20.00 gives a sum of 170.00
            ' and change of 70.00. The cash entry becomes 80.00 and the card stays 20.00.
            Dim cambio = Math.Round(sumaPagos - total, 2)
            If cambio > 0 Then
                ' Change is taken from cash entries in list order, each reduced at most to zero.
                ' Non-cash entries are never touched.
                For Each p In pagos
                    If cambio <= 0 Then Exit For
                    If p.FormaPagoId = formaEfectivoId.Value Then
                        Dim quitar = Math.Min(cambio, p.Importe)
                        ' Records the tendered amount before Importe is reduced. A Recibido the
                        ' caller already set (positive) is kept.
                        If p.Recibido <= 0 Then p.Recibido = p.Importe ' sin recibido: lo recibido es lo pagado
                        p.Importe -= quitar
                        cambio -= quitar
                    End If
                Next
            End If
        ElseIf Math.Round(sumaPagos, 2) <> Math.Round(total, 2) Then
            ' Sin efectivo: son cargos a tarjeta/vale, se exige suma exacta
            Throw New InvalidOperationException(
                "La suma de los pagos (" & sumaPagos.ToString("N2") & ") no coincide con el total del " & etiquetaDocumento &
                " (" & total.ToString("N2") & "). Solo el pago en efectivo admite cambio.")
        End If
    End Sub

    ''' <summary>Resuelve el id del tipo de documento por su codigo</summary>
    Public Function ObtenerTipoDocumentoId(cn As NpgsqlConnection, codigo As String, Optional tx As NpgsqlTransaction = Nothing) As Integer
        ' The citext cast makes the code lookup case-insensitive.
        Using cmd As New NpgsqlCommand("SELECT id FROM ven_tipos_documento WHERE codigo=@c::citext", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@c", codigo)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse IsDBNull(o) Then
                Throw New InvalidOperationException("No existe el tipo de documento: " & codigo)
            End If
            Return Convert.ToInt32(o)
        End Using
    End Function

    ''' <summary>Obtiene y reserva el siguiente folio de la serie indicada
    ''' (la crea si no existe). Corre en la misma transaccion que el
    ''' documento, asi que si el insert del documento falla, tambien se
    ''' revierte el folio. <paramref name="terminal"/>: serie para atributo
    ''' punto (caja/almacen); vacia = serie general de la sucursal-tipo doc.</summary>
    Public Function ObtenerSiguienteFolio(cn As NpgsqlConnection, tx As NpgsqlTransaction, sucursalId As Integer, tipoDocumentoId As Integer, Optional terminal As String = "") As Long
        ' Empty or whitespace-only terminal means the general series of the branch and document
        ' type, with no point.
        If String.IsNullOrWhiteSpace(terminal) Then
            terminal = ArmarSerieDocumento(cn, tx, sucursalId, tipoDocumentoId, Nothing, Nothing)
        End If
        ' Creates the counter row with ultimo_folio 0 only when it is missing, so the locking read
        ' below always finds a row. When the row exists, nothing is inserted and its counter is
        ' kept.
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_folios (sucursal_id, tipo_documento_id, serie, ultimo_folio, activo) VALUES (@s, @t, @serie, 0, true) ON CONFLICT DO NOTHING", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@t", tipoDocumentoId)
            cmd.Parameters.AddWithValue("@serie", terminal)
            cmd.ExecuteNonQuery()
        End Using
        Dim siguiente As Long
        ' FOR UPDATE locks the series row until this transaction ends. A second sale on the same
        ' series waits here and then reads the already incremented value, so two documents never
        ' get the same folio. A rollback releases the lock and restores the counter.
        Using cmd As New NpgsqlCommand("SELECT ultimo_folio FROM ven_documentos_folios WHERE sucursal_id=@s AND tipo_documento_id=@t AND serie=@serie::citext FOR UPDATE", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@t", tipoDocumentoId)
            cmd.Parameters.AddWithValue("@serie", terminal)
            ' A new row yields folio 1 (0 + 1). With ultimo_folio = 41, this returns 42 and the
            ' update below stores 42.
            siguiente = Convert.ToInt64(cmd.ExecuteScalar()) + 1
        End Using
        Using cmd As New NpgsqlCommand("UPDATE ven_documentos_folios SET ultimo_folio=@f WHERE sucursal_id=@s AND tipo_documento_id=@t AND serie=@serie::citext", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@f", siguiente)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@t", tipoDocumentoId)
            cmd.Parameters.AddWithValue("@serie", terminal)
            cmd.ExecuteNonQuery()
        End Using
        Return siguiente
    End Function


    ''' <summary>
    ''' Si una sucursal usa doc. fiscales y tiene varias cajas o mas de un almacen, cada terminal tiene su foliador de cada serie (A---0001, B---0001, etc.)
    ''' </summary>
    Public Function ArmarSerieDocumento(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                        sucursalId As Integer, tipoDocumentoId As Integer,
                                        tipoPunto As String, idPunto As Integer?) As String
        Dim prefijoEmpresa As String = Nothing
        Dim serieSucursal As String = Nothing
        Dim codigoTipoDoc As String = Nothing
        Using cmd As New NpgsqlCommand("
SELECT e.codigo::text, s.codigo::text, t.codigo::text
FROM sis_sucursales s
JOIN tes_empresas e ON e.id = s.empresa_id
CROSS JOIN ven_tipos_documento t
WHERE s.id=@s AND t.id=@t", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@t", tipoDocumentoId)
            Using dr = cmd.ExecuteReader()
                ' The inner join to tes_empresas drops a branch with no company. The cross join
                ' with the type filtered by id yields one row only when both ids exist. Any
                ' missing piece therefore reaches this throw.
                If Not dr.Read() Then
                    ' Identidad obligatoria: la numeracion no se adivina nunca
                    ' (Folios-por-Terminal.md, "Por que el foliador NO tiene
                    ' default"). Sin ella no hay folio que asignar.
                    Throw New InvalidOperationException(
                        "No se pudo armar la serie del folio: la sucursal " & CStr(sucursalId) &
                        " o el tipo de documento " & CStr(tipoDocumentoId) &
                        " no existen, o la sucursal no tiene empresa.")
                End If
                prefijoEmpresa = If(dr.IsDBNull(0), Nothing, dr.GetString(0))
                serieSucursal = If(dr.IsDBNull(1), Nothing, dr.GetString(1))
                codigoTipoDoc = If(dr.IsDBNull(2), Nothing, dr.GetString(2))
            End Using
        End Using

        ' Prefijo empresa+sucursal, serie del punto y prefijo fiscal salen
        ' del modelo compartido (FolioDocumento)
        Return FolioDocumento.ArmarSerie(prefijoEmpresa, serieSucursal, tipoPunto, idPunto, codigoTipoDoc)
    End Function

    ''' <summary>Folios por caja: atajo de ArmarSerieDocumento para cajas</summary>
    Public Function ObtenerSiguienteFolioPorCaja(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                 sucursalId As Integer, tipoDocumentoId As Integer,
                                                 cajaId As Integer?) As (Serie As String, Folio As Long)
        ' "C" marks a cash register point; "A" in the warehouse variant marks a warehouse.
        Dim serie As String = ArmarSerieDocumento(cn, tx, sucursalId, tipoDocumentoId, "C", cajaId)
        Dim folio As Long = ObtenerSiguienteFolio(cn, tx, sucursalId, tipoDocumentoId, serie)
        Return (serie, folio)
    End Function

    ''' <summary>Folios por almacen: atajo de ArmarSerieDocumento para almacenes</summary>
    Public Function ObtenerSiguienteFolioPorAlmacen(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                    sucursalId As Integer, tipoDocumentoId As Integer,
                                                    almacenId As Integer?) As (Serie As String, Folio As Long)
        Dim serie As String = ArmarSerieDocumento(cn, tx, sucursalId, tipoDocumentoId, "A", almacenId)
        Dim folio As Long = ObtenerSiguienteFolio(cn, tx, sucursalId, tipoDocumentoId, serie)
        Return (serie, folio)
    End Function

    ''' <summary>Folios compartidos de la sucursal, usado por cotizaciones o cxc, en vez de caja o almacen, atajo de ArmarSerieDocumento</summary>
    Public Function ObtenerSiguienteFolioGeneral(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                 sucursalId As Integer, tipoDocumentoId As Integer) As (Serie As String, Folio As Long)
        Dim serie As String = ArmarSerieDocumento(cn, tx, sucursalId, tipoDocumentoId, Nothing, Nothing)
        Dim folio As Long = ObtenerSiguienteFolio(cn, tx, sucursalId, tipoDocumentoId, serie)
        Return (serie, folio)
    End Function

    ''' <summary>Devuelve el caja_id de un turno (ven_caja_sesiones), o Nothing
    ''' si el turno no existe. Usado para llevar los folios de la caja del
    ''' turno.</summary>
    Public Function ObtenerCajaIdDeSesion(cn As NpgsqlConnection, tx As NpgsqlTransaction, cajaSesionId As Long) As Integer?
        Using cmd As New NpgsqlCommand("SELECT caja_id FROM ven_caja_sesiones WHERE id=@id", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@id", cajaSesionId)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse IsDBNull(o) Then Return Nothing
            Return Convert.ToInt32(o)
        End Using
    End Function

    ''' <summary>Folios por sesion: toma los folios de la CAJA del turno.
    ''' La sesion manda sobre la terminal lógica: una venta POS se consume DE
    ''' la caja del turno, sin importar que la terminal lógica que la capturó
    ''' lleve una serie propia. Sin sesion, o si el turno no tiene caja, se
    ''' usa el folio general de la sucursal.</summary>
    Public Function ObtenerSiguienteFolioPorSesion(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                                   sucursalId As Integer, tipoDocumentoId As Integer,
                                                   cajaSesionId As Long?) As (Serie As String, Folio As Long)
        ' Mismo turno y MISMO equipo: la sesión del turno vale solo para el
        ' equipo que la abrió. Otro equipo, aunque trabaje la misma caja,
        ' necesita turno PROPIO (Reglas-De-Negocio.md, "Mismo turno y mismo
        ' equipo").
        If cajaSesionId IsNot Nothing Then CajaPos.ExigirEquipoDelTurno(cn, tx, cajaSesionId.Value)
        ' The equipment check runs before the lookup, so a session opened on another machine never
        ' draws a folio.
        If cajaSesionId IsNot Nothing Then
            Dim cajaId = ObtenerCajaIdDeSesion(cn, tx, cajaSesionId.Value)
            ' A session whose register cannot be found falls through to the branch's general
            ' series.
            If cajaId IsNot Nothing Then Return ObtenerSiguienteFolioPorCaja(cn, tx, sucursalId, tipoDocumentoId, cajaId)
        End If
        Return ObtenerSiguienteFolioGeneral(cn, tx, sucursalId, tipoDocumentoId)
    End Function

    ''' <summary>Folios compartidos de la sucursal, usado por cotizaciones o
    ''' cxc, en vez de caja o almacen.</summary>
    Public Sub AsegurarFolioGeneral(cn As NpgsqlConnection, sucursalId As Integer, tipoDocumentoId As Integer)
        ' Runs with no transaction (tx Nothing), so the insert commits on its own. Repeated calls
        ' leave an existing counter unchanged.
        Dim serie As String = ArmarSerieDocumento(cn, Nothing, sucursalId, tipoDocumentoId, Nothing, Nothing)
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_folios (sucursal_id, tipo_documento_id, serie, ultimo_folio, activo) VALUES (@s, @t, @serie, 0, true) ON CONFLICT DO NOTHING", cn)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@t", tipoDocumentoId)
            cmd.Parameters.AddWithValue("@serie", serie)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>(TEMPORAL) Crea explicitamente la fila de folios por caja para
    ''' una caja. Al migrar la estrategia no basta crear filas al guardar la
    ''' caja: se ejecuta sobre las cajas existentes para tenerles fila ya
    ''' creada.</summary>
    Public Sub AsegurarFolioPorCaja(cn As NpgsqlConnection, sucursalId As Integer, tipoDocumentoId As Integer, cajaId As Integer)
        Dim serie As String = ArmarSerieDocumento(cn, Nothing, sucursalId, tipoDocumentoId, "C", cajaId)
        ' Unlike the general row, this one stores caja_id, which the status printout joins to show
        ' the register code. General rows keep caja_id null and print '(general)'.
        Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_folios (sucursal_id, tipo_documento_id, caja_id, serie, ultimo_folio, activo) VALUES (@s, @t, @c, @serie, 0, true) ON CONFLICT DO NOTHING", cn)
            cmd.Parameters.AddWithValue("@s", sucursalId)
            cmd.Parameters.AddWithValue("@t", tipoDocumentoId)
            cmd.Parameters.AddWithValue("@c", cajaId)
            cmd.Parameters.AddWithValue("@serie", serie)
            cmd.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' (TEMPORAL) Crea la fila de folio general (serie vacia) de cada sucursal y tipo de documento activos que no la tenga; devuelve cuantas creo
    ''' </summary>
    Public Function CompletarFoliosFaltantes() As Integer
        Dim creados As Integer = 0
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sucursales As New List(Of Integer)
            ' Both id lists are read fully before inserting, because a connection cannot run
            ' another command while a reader is still open.
            Using cmd As New NpgsqlCommand("SELECT id FROM sis_sucursales WHERE activo=true", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        sucursales.Add(dr.GetInt32(0))
                    End While
                End Using
            End Using
            Dim tipos As New List(Of Integer)
            Using cmd As New NpgsqlCommand("SELECT id FROM ven_tipos_documento WHERE activo=true", cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        tipos.Add(dr.GetInt32(0))
                    End While
                End Using
            End Using
            For Each suc In sucursales
                For Each tip In tipos
                    ' ExecuteNonQuery returns 1 for an inserted row and 0 when the conflict skips
                    ' it, so creados counts only new rows.
                    Using cmd As New NpgsqlCommand("INSERT INTO ven_documentos_folios (sucursal_id, tipo_documento_id, serie, ultimo_folio, activo) VALUES (@s, @t, '', 0, true) ON CONFLICT DO NOTHING", cn)
                        cmd.Parameters.AddWithValue("@s", suc)
                        cmd.Parameters.AddWithValue("@t", tip)
                        creados += cmd.ExecuteNonQuery()
                    End Using
                Next
            Next
        End Using
        Return creados
    End Function

    ''' <summary>Utileria: imprime los folios de la base de datos</summary>
    Public Sub ImprimirFoliosStatus()
        Dim sb As New System.Text.StringBuilder()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String = "SELECT s.nombre sucursal, td.codigo tipo, COALESCE(c.codigo,'(general)') caja, f.serie, f.ultimo_folio, CASE WHEN f.activo=true THEN 'Si' ELSE 'No' END activo
FROM ven_documentos_folios f
INNER JOIN sis_sucursales s ON s.id = f.sucursal_id
INNER JOIN ven_tipos_documento td ON td.id = f.tipo_documento_id
LEFT JOIN cat_cajas c ON c.id = f.caja_id
ORDER BY s.nombre, td.codigo, caja"
            Using cmd As New NpgsqlCommand(sql, cn)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' The series is wrapped in quotes so an empty series prints as '' instead
                        ' of a blank column. Fixed column widths keep rows aligned.
                        sb.AppendLine(dr.GetString(0).PadRight(16) & dr.GetString(1).PadRight(20) & dr.GetString(2).PadRight(14) & ("'" & dr.GetString(3) & "'").PadRight(8) & dr.GetInt64(4).ToString().PadRight(10) & dr.GetString(5))
                    End While
                End Using
            End Using
        End Using
        Console.Write(sb.ToString())
    End Sub

    ''' <summary>Texto visible de un folio: serie (prefijo fiscal incluido)
    ''' + numero (Folios-por-Terminal.md, "Rayita o cancelado por defecto").
    ''' Formatear sin serie devuelve solo el numero.</summary>
    Public Function ObtenerFolioTexto(serie As String, folio As Long) As String
        ' Formatting is delegated to the shared model, so the visible text matches wherever folios
        ' are shown.
        Return FolioDocumento.Formatear(serie, folio)
    End Function


End Module
