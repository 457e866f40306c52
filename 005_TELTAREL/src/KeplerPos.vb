' Sends point-of-sale movements to a remote web service and keeps a record of each attempt in
' PostgreSQL. EnviarDocumento reads the link settings and the document-type mapping, then resolves
' branch and warehouse codes and builds a SOAP envelope. It inserts a kep_envios row in state
' ENVIADO, posts the envelope, and closes the row as APLICADO or ERROR. Cancelar reads an applied
' row and posts a form that carries the same identifiers. Both transports write each HTTP
' exchange, with the password masked, to kep_envios_intentos, and the remaining public functions
' serve an administration screen.
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' All members are shared. The only state kept between calls is the single HttpClient declared
''' below, and every database method opens and disposes its own connection from
''' Conexion.ObtenerConexion.
''' </summary>
Public Module KeplerPos

    ' =========================================================================
    ' KeplerPos - transporte del POS hacia el sistema Kepler.
    '
    '   Flujo de un alta (EnviarDocumento):
    '     1. registra el intento en kep_envios (estado ENVIADO);
    '     2. arma un sobre SOAP <newDocRequest>;
    '     3. lo postea al servicio web con SOAPAction = NewDoc;
    '     4. lee <ok>/<doc>/<folio> de la respuesta y cierra el envio en
    '        APLICADO o ERROR.
    '
    '   La cancelacion (Cancelar) manda por form-POST los mismos datos del
    '   alta original (suc/gen/nat/grupo/tipo/folio), leidos de kep_envios.
    '
    '   Las credenciales (usuario/password del servicio web) no van en la base:
    '   se leen de appsettings.Production.json (seccion "Kepler"). En
    '   kep_configuracion viven el switch activo, las paginas, el datasource y
    '   el timeout.
    ' =========================================================================

    Private ReadOnly http As New HttpClient()

    ' -------------------------------------------------------------------
    '  Tipos
    ' -------------------------------------------------------------------

    ' Un item del <k_items> del sobre
    Public Class PartidaKepler
        ''' <summary>
        ''' Each property maps to one field of an item element: Articulo to k_parte, Cantidad to
        ''' k_Q, Precio to k_precio and Importe to k_monto. Amounts are written through Num, and
        ''' nothing here checks that Importe equals Cantidad times Precio.
        ''' </summary>
        Public Property Articulo As String = ""
        Public Property Descripcion As String = ""
        Public Property Cantidad As Decimal = 0
        Public Property Unidad As String = ""
        Public Property Precio As Decimal = 0
        Public Property Importe As Decimal = 0
    End Class

    ' Un renglon de k_cobros (cobros de cliente y abonos a proveedor)
    Public Class CarteraKepler
        ''' <summary>
        ''' Each instance becomes one cobro element, but only when the type's Detalle is CARTERA.
        ''' Naturaleza, Grupo, Tipo and Folio identify the paid document and are sent as given, and
        ''' an empty Moneda is written as PESOS.
        ''' </summary>
        Public Property Naturaleza As String = ""
        Public Property Grupo As String = ""
        Public Property Tipo As String = ""
        Public Property Folio As String = ""
        Public Property Fecha As DateTime = Date.Today
        Public Property Documento As String = ""
        Public Property Descripcion As String = ""
        Public Property Moneda As String = "PESOS"
        Public Property Paridad As Decimal = 1
        Public Property ParidadOriginal As Decimal = 1
        Public Property MontoOriginal As Decimal = 0
        Public Property Saldo As Decimal = 0
        Public Property SaldoMonedaOrigen As Decimal = 0
        Public Property Monto As Decimal = 0
        Public Property Iva As Decimal = 0
    End Class

    ' Renglon contable de Kepler para poliza
    Public Class CuentaKepler
        ''' <summary>
        ''' No method in this module writes this list into the envelope. EnviarDocumento refuses
        ''' types whose Detalle is CUENTAS before building anything, so PeticionKepler.Cuentas is
        ''' carried but not transmitted.
        ''' </summary>
        Public Property Cuenta As String = ""
        Public Property Subcuenta As String = ""
        Public Property Concepto As String = ""
        Public Property CargoAbono As String = "C"
        Public Property Monto As Decimal = 0
        Public Property Proyecto As String = ""
        Public Property Departamento As String = ""
        Public Property Descripcion As String = ""
    End Class

    Public Class PeticionKepler
        ' Todo lo que el web service necesita para armar un sobre de entrada en Kepler
        Public Property TipoCodigo As String = ""
        ''' <summary>
        ''' EmpresaId selects the branch and warehouse keys in kep_equivalencias. It is stored as
        ''' NULL in kep_envios when it is 0 or less.
        ''' </summary>
        Public Property EmpresaId As Integer = 0
        ''' <summary>
        ''' OrigenTabla and OrigenId identify the source record. When the insert hits a unique
        ''' violation, RegistrarEnvio looks up the earlier ALTA row by this pair and returns its
        ''' result instead of posting again.
        ''' </summary>
        Public Property OrigenTabla As String = ""
        Public Property OrigenId As Long? = Nothing
        Public Property Fecha As Date = Date.Today
        ''' <summary>
        ''' Tercero is trimmed before use. A blank value leaves k_clave out of the envelope, and it
        ''' is refused when the type has RequiereTercero set.
        ''' </summary>
        Public Property Tercero As String = ""
        Public Property Referencia As String = ""
        Public Property Comentario As String = ""
        Public Property Moneda As String = "PESOS"
        Public Property Paridad As Decimal = 1
        ''' <summary>
        ''' Importe goes to the header k_monto and to kep_envios.importe as given. It is not
        ''' recomputed from Partidas or Cartera.
        ''' </summary>
        Public Property Importe As Decimal = 0
        ''' <summary>
        ''' Plazo is written only when it is greater than zero, and Condiciones only when it is
        ''' non-empty; otherwise neither appears in the envelope.
        ''' </summary>
        Public Property Plazo As Integer = 0
        Public Property Condiciones As String = ""
        ''' <summary>
        ''' An empty AlmacenKepler falls back to the company's ALMACEN equivalence. If that lookup
        ''' also finds nothing, k_almacen is sent empty.
        ''' </summary>
        Public Property AlmacenKepler As String = ""
        Public Property UsuarioId As Integer? = Nothing
        Public Property Partidas As New List(Of PartidaKepler)
        Public Property Cartera As New List(Of CarteraKepler)
        Public Property Cuentas As New List(Of CuentaKepler)
    End Class

    Public Class ResultadoKepler
        ''' <summary>
        ''' EnvioId stays 0 when validation stopped before any row was inserted. When YaEnviado is
        ''' set, the other fields come from the earlier row if it is found, and Ok mirrors whether
        ''' that row was APLICADO.
        ''' </summary>
        Public Property Ok As Boolean = False
        Public Property EnvioId As Long = 0
        Public Property Documento As String = ""
        Public Property Folio As String = ""
        Public Property [Error] As String = ""
        Public Property YaEnviado As Boolean = False
    End Class


    ''' <summary>
    ''' Holds one row of kep_tipos_documento, keyed by Codigo. Genero, Naturaleza, Grupo and Tipo go
    ''' into the envelope header and are copied to kep_envios when the row is closed. Detalle
    ''' chooses the detail block: MOV writes items, CARTERA writes payments, and CUENTAS is refused
    ''' before sending. Any other value sends no detail block.
    ''' </summary>
    Private Class TipoKepler
        Public Id As Integer
        Public Codigo As String = ""
        Public Genero As String = ""
        Public Naturaleza As String = ""
        Public Grupo As String = ""
        Public Tipo As String = ""
        Public Detalle As String = "MOV"
        Public RequiereTercero As Boolean
        Public Activo As Boolean
    End Class

    ''' <summary>
    ''' LeerEnlace builds a new instance on every call, so edits to kep_configuracion or to the
    ''' settings file take effect on the next send.
    ''' </summary>
    Private Class EnlaceKepler
        Public UrlBase As String = ""
        Public PaginaDocumentos As String = ""
        Public PaginaCancelacion As String = ""
        Public Datasource As String = "post"
        ''' <summary>
        ''' Postear and PostearFormulario apply this with a floor of 5 seconds. A stored 0 or 3
        ''' therefore still waits 5 seconds before the request is cancelled.
        ''' </summary>
        Public TimeoutSegundos As Integer = 60
        Public Activo As Boolean
        Public Usuario As String = ""
        Public Password As String = ""
    End Class

    ''' <summary>
    ''' Holds the parsed outcome of one HTTP exchange. Only Postear fills Documento and Folio; the
    ''' form variant leaves them empty.
    ''' </summary>
    Private Class RespuestaKepler
        Public Ok As Boolean
        Public Documento As String = ""
        Public Folio As String = ""
        Public [Error] As String = ""
    End Class

    ' -------------------------------------------------------------------
    '  API publica
    ' -------------------------------------------------------------------

    ' Habilitado: True si kep_configuracion.activo esta prendido y hay usuario configurado
    Public Function Habilitado() As Boolean
        ' Requires a non-empty user but not a password, and turns any exception into False. That
        ' includes a NULL column making a Get call in LeerEnlace throw.
        Try
            Dim e = LeerEnlace()
            Return e IsNot Nothing AndAlso e.Activo AndAlso e.Usuario <> ""
        Catch
            ' Sin base o sin configuracion -> apagado
            Return False
        End Try
    End Function

    ' EnviarDocumento: alta de un movimiento en Kepler
    '     - p      : (PeticionKepler) datos del movimiento a procesar
    '     - Return : (ResultadoKepler) estado final; si EnvioId=0, no hubo intento que reportar
    Public Function EnviarDocumento(p As PeticionKepler) As ResultadoKepler
        ' The checks run in a fixed order and each one returns early with EnvioId still 0, so
        ' nothing is written to kep_envios until every check passes. The order is: link, user,
        ' type exists, type active, CUENTAS, branch, third party.
        Dim res As New ResultadoKepler()

        ' Unlike Habilitado, this method lets exceptions from reading the configuration reach the
        ' caller.
        Dim enl = LeerEnlace()
        If enl Is Nothing OrElse Not enl.Activo Then
            res.Error = "El enlace con Kepler esta apagado (kep_configuracion.activo)"
            Return res
        End If
        If enl.Usuario = "" Then
            res.Error = "Falta el usuario del servicio web de Kepler en appsettings.Production.json (seccion Kepler)"
            Return res
        End If

        Dim tipo = LeerTipo(p.TipoCodigo)
        If tipo Is Nothing Then
            res.Error = "Tipo de documento no mapeado: " & p.TipoCodigo
            Return res
        End If
        If Not tipo.Activo Then
            res.Error = "El tipo " & p.TipoCodigo & " esta apagado en kep_tipos_documento"
            Return res
        End If
        ' Because CUENTAS is refused here, ArmarSobre only ever sees MOV, CARTERA or some other
        ' Detalle value.
        If tipo.Detalle = "CUENTAS" Then
            res.Error = "El tipo " & p.TipoCodigo & " lleva renglones contables (k_movcuentas) y el servicio web de fabrica no los transporta. Falta el endpoint propio en Kepler."
            Return res
        End If

        ' A missing branch mapping stops the send, but a missing warehouse does not:
        ' ResolverAlmacen may return an empty string, which is then sent as an empty k_almacen.
        Dim sucursal = ResolverSucursal(p.EmpresaId)
        If sucursal = "" Then
            res.Error = "La empresa " & p.EmpresaId & " no tiene sucursal de Kepler en kep_equivalencias"
            Return res
        End If
        Dim almacen = p.AlmacenKepler
        If almacen = "" Then almacen = ResolverAlmacen(p.EmpresaId)
        If tipo.RequiereTercero AndAlso p.Tercero.Trim() = "" Then
            res.Error = "El tipo " & p.TipoCodigo & " exige cliente o proveedor y viene vacio"
            Return res
        End If

        ' The envelope is built before the row is inserted so that its masked copy can be stored
        ' as the row's payload.
        Dim sobre = ArmarSobre(enl, tipo, p, sucursal, almacen)
        ' Zero means the insert hit the unique key. In that case res already carries YaEnviado and
        ' the earlier row's data, and no HTTP call is made.
        Dim envioId = RegistrarEnvio(p, tipo, sucursal, almacen, sobre, res)
        If envioId = 0 Then Return res   ' ya enviado; ver res
        res.EnvioId = envioId

        ' The trailing slash of the base is trimmed so that one slash joins the two parts; for
        ' example, base "srv/ws/" and page "docs" give "srv/ws/docs". The attempt number passed
        ' here is 1.
        Dim r = Postear(enl.UrlBase.TrimEnd("/"c) & "/" & enl.PaginaDocumentos, "NewDoc", sobre,
                        enl.TimeoutSegundos, envioId, 1)
        If r.Ok Then
            res.Ok = True
            res.Documento = r.Documento
            res.Folio = r.Folio
            ' On success the type's four codes are also written to the row, and Cancelar later
            ' reads them together with kepler_folio to address the same document.
            CerrarEnvio(envioId, "APLICADO", r.Documento, r.Folio, tipo, "")
        Else
            res.Error = r.Error
            ' On failure the row keeps an empty folio and the state ERROR, which Cancelar refuses.
            ' The error text is cut to 500 characters in error_mensaje.
            CerrarEnvio(envioId, "ERROR", "", "", tipo, r.Error)
        End If
        Return res
    End Function

    ' Cancelar: manda el swiche en Kepler con los mismos datos del alta original
    '     - envioIdOriginal : (Long) id del alta original en kep_envios (ahi estan suc/gen/nat/grupo/tipo/folio)
    '     - motivo          : (String) motivo de la cancelacion (obligatorio)
    '     - usuarioId       : (Integer, opcional) empleado que cancela
    '     - Return          : (ResultadoKepler) estado final; Documento = maestro cancelado, Folio = el mismo folio
    Public Function Cancelar(envioIdOriginal As Long, motivo As String,
                             Optional usuarioId As Integer? = Nothing) As ResultadoKepler
        Dim res As New ResultadoKepler()
        ' The reason is checked before any database access, so a blank or null motivo costs
        ' nothing.
        If motivo Is Nothing OrElse motivo.Trim() = "" Then
            res.Error = "El motivo de cancelacion es obligatorio"
            Return res
        End If
        Dim enl = LeerEnlace()
        If enl Is Nothing OrElse Not enl.Activo Then
            res.Error = "El enlace con Kepler esta apagado"
            Return res
        End If

        ' Los datos del alta original se leen de kep_envios
        Dim suc As String = "", gen As String = "", nat As String = "", grp As String = "",
            tip As String = "", fol As String = "", tabla As String = "", estado As String = ""
        Dim oid As Long? = Nothing
        Dim emp As Integer? = Nothing
        ' The original row is read on its own connection, which is released before the HTTP call.
        ' Returning from inside the nested Using blocks still disposes the reader, the command and
        ' the connection.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT sucursal_kepler, kepler_genero, kepler_naturaleza, kepler_grupo, kepler_tipo, kepler_folio, origen_tabla, origen_id, empresa_id, estado FROM kep_envios WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", envioIdOriginal)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then
                        res.Error = "No existe el envio " & envioIdOriginal
                        Return res
                    End If
                    suc = rd.GetString(0) : gen = rd.GetString(1) : nat = rd.GetString(2)
                    grp = rd.GetString(3) : tip = rd.GetString(4) : fol = rd.GetString(5)
                    tabla = rd.GetString(6)
                    If Not rd.IsDBNull(7) Then oid = rd.GetInt64(7)
                    If Not rd.IsDBNull(8) Then emp = rd.GetInt32(8)
                    estado = rd.GetString(9)
                End Using
            End Using
        End Using
        ' Only an APLICADO row that has a folio can be cancelled. An ERROR or ENVIADO original
        ' gets an error message with no insert and no HTTP call.
        If estado <> "APLICADO" OrElse fol = "" Then
            res.Error = "El envio " & envioIdOriginal & " no llego a aplicarse en Kepler (estado " & estado & "): no hay nada que cancelar"
            Return res
        End If

        ' El swiche es form-POST con los datos del alta original
        Dim cuerpo As New StringBuilder()
        ' Every value passes through Uri.EscapeDataString, so an ampersand or a space inside a
        ' value cannot break the form. For example, motivo "a&b c" is sent as "a%26b%20c".
        cuerpo.Append("user=").Append(Uri.EscapeDataString(enl.Usuario))
        cuerpo.Append("&pass=").Append(Uri.EscapeDataString(enl.Password))
        cuerpo.Append("&datasource=").Append(Uri.EscapeDataString(enl.Datasource))
        cuerpo.Append("&suc=").Append(Uri.EscapeDataString(suc))
        cuerpo.Append("&gen=").Append(Uri.EscapeDataString(gen))
        cuerpo.Append("&nat=").Append(Uri.EscapeDataString(nat))
        cuerpo.Append("&grupo=").Append(Uri.EscapeDataString(grp))
        cuerpo.Append("&tipo=").Append(Uri.EscapeDataString(tip))
        cuerpo.Append("&folio=").Append(Uri.EscapeDataString(fol))
        cuerpo.Append("&motivo=").Append(Uri.EscapeDataString(motivo))
        cuerpo.Append("&referencia=TELTAREL")
        ' secreto is exactly the encoded password fragment as it appears in the body, so
        ' String.Replace can find and mask it both in the stored payload and in the attempt log.
        Dim secreto As String = "&pass=" & Uri.EscapeDataString(enl.Password)

        ' Registrar el intento de cancelacion y postear
        Dim envioId As Long = 0
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The cancellation is recorded before posting, with operacion CANCELACION and the
            ' original's identifiers. The code treats a unique violation on this insert as a
            ' cancellation that already exists and stops without posting.
            Using cmd As New NpgsqlCommand("INSERT INTO kep_envios (operacion, empresa_id, origen_tabla, origen_id, sucursal_kepler, payload, estado, motivo, kepler_genero, kepler_naturaleza, kepler_grupo, kepler_tipo, kepler_folio, usuario_id) VALUES ('CANCELACION', @emp, @tab, @oid, @suc, @pl, 'ENVIADO', @mot, @g, @n, @gp, @t, @f, @us) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@emp", If(emp.HasValue, CObj(emp.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@tab", tabla)
                cmd.Parameters.AddWithValue("@oid", If(oid.HasValue, CObj(oid.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@suc", suc)
                ' In the stored payload the fragment becomes "&pass=***", so the key name stays
                ' visible while the value is hidden.
                cmd.Parameters.AddWithValue("@pl", cuerpo.ToString().Replace(secreto, "&pass=***"))
                cmd.Parameters.AddWithValue("@mot", motivo)
                cmd.Parameters.AddWithValue("@g", gen)
                cmd.Parameters.AddWithValue("@n", nat)
                cmd.Parameters.AddWithValue("@gp", grp)
                cmd.Parameters.AddWithValue("@t", tip)
                cmd.Parameters.AddWithValue("@f", fol)
                cmd.Parameters.AddWithValue("@us", If(usuarioId.HasValue, CObj(usuarioId.Value), DBNull.Value))
                Try
                    envioId = Convert.ToInt64(cmd.ExecuteScalar())
                Catch ex As PostgresException When ex.SqlState = "23505"
                    res.Error = "Ese documento ya tiene una cancelacion registrada"
                    Return res
                End Try
            End Using
        End Using
        res.EnvioId = envioId

        ' PostearFormulario receives secreto so that the body it logs has the password removed.
        Dim r = PostearFormulario(enl.UrlBase.TrimEnd("/"c) & "/" & enl.PaginaCancelacion, cuerpo.ToString(),
                                  enl.TimeoutSegundos, envioId, 1, secreto)
        If r.Ok Then
            res.Ok = True
            ' Documento is composed locally, not read from the response: the four codes joined, a
            ' dash, then the folio. For example, codes "V","C","F","A" with folio "12" give
            ' "VCFA-12".
            res.Documento = gen & nat & grp & tip & "-" & fol
            res.Folio = fol
            ' ActualizarEstado leaves the codes and folio untouched, because the insert above
            ' already stored them.
            ActualizarEstado(envioId, "APLICADO", "")
        Else
            res.Error = r.Error
            ActualizarEstado(envioId, "ERROR", r.Error)
        End If
        Return res
    End Function

    ' -------------------------------------------------------------------
    '  Armado del sobre SOAP
    ' -------------------------------------------------------------------

    '     - tipo    : (TipoKepler) renglon resuelto de kep_tipos_documento
    '     - Return  : (String) sobre SOAP 1.1 listo para el servicio web
    Private Function ArmarSobre(enl As EnlaceKepler, tipo As TipoKepler, p As PeticionKepler,
                                sucursal As String, almacen As String) As String
        ' Element names and their order are literal text, and every value is escaped through Esc,
        ' either directly or through Campo. The header order is: branch, warehouse, the four type
        ' codes, date, optional k_clave, currency, rate, reference, comment, optional plazo and
        ' cond, zero discount and taxes, total, and then the detail block.
        Dim sb As New StringBuilder()
        sb.Append("<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">")
        sb.Append("<soap:Body><newDocRequest>")
        sb.Append("<Login>")
        sb.Append("<user>").Append(Esc(enl.Usuario)).Append("</user>")
        sb.Append("<pass>").Append(Esc(enl.Password)).Append("</pass>")
        sb.Append("<datasource>").Append(Esc(enl.Datasource)).Append("</datasource>")
        sb.Append("</Login><Doc>")
        sb.Append(Campo("k_sucursal", sucursal))
        sb.Append(Campo("k_almacen", almacen))
        sb.Append(Campo("k_genero", tipo.Genero))
        sb.Append(Campo("k_naturaleza", tipo.Naturaleza))
        sb.Append(Campo("k_grupo", tipo.Grupo))
        sb.Append(Campo("k_tipo", tipo.Tipo))
        ' The yyyy-MM-dd format drops the time part of Fecha.
        sb.Append(Campo("k_fecha", p.Fecha.ToString("yyyy-MM-dd")))
        If p.Tercero.Trim() <> "" Then
            sb.Append(Campo("k_clave", p.Tercero.Trim()))
        End If
        ' An empty currency is sent as PESOS. The rate is written in every case; for example, a
        ' Paridad of 1 gives "1".
        sb.Append(Campo("k_moneda", If(p.Moneda = "", "PESOS", p.Moneda)))
        sb.Append(Campo("k_paridad", Num(p.Paridad)))
        sb.Append(Campo("k_refer", p.Referencia))
        sb.Append(Campo("k_coment", p.Comentario))
        If p.Plazo > 0 Then
            sb.Append(Campo("k_plazo", p.Plazo.ToString()))
        End If
        If p.Condiciones <> "" Then sb.Append(Campo("k_cond", p.Condiciones))

        ' k_desc / k_iva / k_ieps: se mandan a 0 (tasa 0)
        sb.Append(Campo("k_desc", "0"))
        sb.Append(Campo("k_iva", "0"))
        sb.Append(Campo("k_ieps", "0"))
        ' The header total is Importe exactly as given. The envelope does not compare it with the
        ' sum of item or payment amounts.
        sb.Append(Campo("k_monto", Num(p.Importe)))
        ' MOV lleva <k_items>, CARTERA lleva <k_cobros>; nunca ambos
        If tipo.Detalle = "MOV" Then
            sb.Append("<k_items>")
            ' An empty Partidas list still writes an empty k_items element. Each item's tax fields
            ' are sent as 0, like the header's.
            For Each it As PartidaKepler In p.Partidas
                sb.Append("<item>")
                sb.Append(Campo("k_parte", it.Articulo))
                sb.Append(Campo("k_Q", Num(it.Cantidad)))
                sb.Append(Campo("k_descr", it.Descripcion))
                sb.Append(Campo("k_unidad", it.Unidad))
                sb.Append(Campo("k_precio", Num(it.Precio)))
                sb.Append(Campo("k_monto", Num(it.Importe)))
                sb.Append(Campo("k_iva", "0"))
                sb.Append(Campo("k_ieps", "0"))
                sb.Append("</item>")
            Next
            sb.Append("</k_items>")
        ElseIf tipo.Detalle = "CARTERA" Then
            sb.Append("<k_cobros>")
            ' An empty Cartera list writes an empty k_cobros element. Unlike items, each payment
            ' carries its own Iva amount rather than a literal 0.
            For Each c As CarteraKepler In p.Cartera
                sb.Append("<cobro>")
                sb.Append(Campo("k_moneda", If(c.Moneda = "", "PESOS", c.Moneda)))
                sb.Append(Campo("k_docto", c.Documento))
                sb.Append(Campo("k_descr", c.Descripcion))
                sb.Append(Campo("k_saldom", Num(c.SaldoMonedaOrigen)))
                sb.Append(Campo("k_paridad", Num(c.Paridad)))
                sb.Append(Campo("k_par_orig", Num(c.ParidadOriginal)))
                sb.Append(Campo("k_monto_orig", Num(c.MontoOriginal)))
                sb.Append(Campo("k_saldo", Num(c.Saldo)))
                sb.Append(Campo("k_monto", Num(c.Monto)))
                sb.Append(Campo("k_iva", Num(c.Iva)))
                sb.Append(Campo("k_naturaleza", c.Naturaleza))
                sb.Append(Campo("k_grupo", c.Grupo))
                sb.Append(Campo("k_tipo", c.Tipo))
                sb.Append(Campo("k_folio", c.Folio))
                sb.Append(Campo("k_fecha", c.Fecha.ToString("yyyy-MM-dd")))
                sb.Append("</cobro>")
            Next
            sb.Append("</k_cobros>")
        End If
        sb.Append("</Doc></newDocRequest></soap:Body></soap:Envelope>")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Only the value is escaped, not the element name. Every name passed in this module is a
    ''' literal tag.
    ''' </summary>
    Private Function Campo(nombre As String, valor As String) As String
        Return "<" & nombre & ">" & Esc(valor) & "</" & nombre & ">"
    End Function

    Private Function Esc(s As String) As String
        If s Is Nothing Then Return ""
        ' "&" must be replaced first, otherwise the "&" inside "&lt;" and "&gt;" would be escaped
        ' again. Quotes are left as they are, which is valid in element text. Nothing gives "".
        Return s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ''' <summary>
    ''' Writes up to four decimals with no trailing zeros, always with a dot and no thousands
    ''' separator. For example, 1234.5 gives "1234.5", 2.00 gives "2", 0.123456 rounds to "0.1235",
    ''' and -3 gives "-3".
    ''' </summary>
    Private Function Num(v As Decimal) As String
        Return v.ToString("0.####", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' -------------------------------------------------------------------
    '  Transporte HTTP al servicio web
    ' -------------------------------------------------------------------

    Private Function Postear(url As String, soapAction As String, sobre As String,
                             timeoutSeg As Integer, envioId As Long, intento As Integer) As RespuestaKepler
        ' Calls the shared HttpClient synchronously by blocking on SendAsync and
        ' ReadAsStringAsync. A Stopwatch times the whole exchange for the attempt log.
        Dim resp As New RespuestaKepler()
        Dim sw = Stopwatch.StartNew()
        Dim cuerpoResp As String = ""
        Dim estado As Integer = 0
        Try
            Using req As New HttpRequestMessage(HttpMethod.Post, url)
                req.Content = New StringContent(sobre, Encoding.UTF8)
                req.Content.Headers.ContentType = New Headers.MediaTypeHeaderValue("text/xml") With {.CharSet = "utf-8"}
                ' The action name is sent wrapped in double quotes, so NewDoc goes out as
                ' "NewDoc". TryAddWithoutValidation skips the header format checks.
                req.Headers.TryAddWithoutValidation("SOAPAction", """" & soapAction & """")
                ' The timeout comes from a cancellation token on each request, because the client
                ' is shared. When the token fires, the send throws and the Catch turns the
                ' exception message into the error.
                Using cts As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(Math.Max(5, timeoutSeg)))
                    Dim r = http.SendAsync(req, cts.Token).GetAwaiter().GetResult()
                    Using r
                        ' The HTTP status is recorded but not tested. Success depends only on the
                        ' body, so a 500 response containing ok 1 counts as success, and a 200
                        ' response without it counts as failure.
                        estado = CInt(r.StatusCode)
                        cuerpoResp = r.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    End Using
                End Using
            End Using
            ' The tags are found by plain, case-insensitive text search, taking the first
            ' occurrence. For example, a body with <ok>1</ok><doc>F-9</doc><folio>9</folio> yields
            ' Ok, Documento "F-9" and Folio "9". A prefixed tag such as <x:ok> does not match.
            Dim ok = Entre(cuerpoResp, "<ok>", "</ok>")
            resp.Documento = Entre(cuerpoResp, "<doc>", "</doc>")
            resp.Folio = Entre(cuerpoResp, "<folio>", "</folio>")
            ' Entre trims the value, so " 1 " counts as success, but "true" or "01" do not.
            If ok = "1" Then
                resp.Ok = True
            Else
                Dim err = Entre(cuerpoResp, "<err>", "</err>").Trim()
                ' When the body has neither an ok nor an err value, the first 300 characters of
                ' the body, with line breaks turned into spaces, become the error.
                If err = "" Then err = "Kepler contesto sin ok ni err: " & Recortar(cuerpoResp, 300)
                resp.Error = err
            End If
        Catch ex As Exception
            ' On an exception, such as a network failure or the timeout, the message becomes the
            ' error and the full exception text takes the place of the body in the log. estado
            ' stays 0 when no response arrived.
            resp.Error = ex.Message
            cuerpoResp = ex.ToString()
        End Try
        sw.Stop()
        ' The log is written in both outcomes, after the Stopwatch stops. RegistrarIntento masks
        ' the envelope's password again through OcultarPass.
        RegistrarIntento(envioId, intento, estado, resp.Ok, sobre, cuerpoResp, CInt(sw.ElapsedMilliseconds))
        Return resp
    End Function

    Private Function PostearFormulario(url As String, cuerpo As String,
                                       timeoutSeg As Integer, envioId As Long, intento As Integer,
                                       secreto As String) As RespuestaKepler
        ' Follows the same steps as Postear, but sends a URL-encoded form, adds no SOAPAction
        ' header and uses a different test for success.
        Dim resp As New RespuestaKepler()
        Dim sw = Stopwatch.StartNew()
        Dim cuerpoResp As String = ""
        Dim estado As Integer = 0
        Try
            Using req As New HttpRequestMessage(HttpMethod.Post, url)
                req.Content = New StringContent(cuerpo, Encoding.UTF8, "application/x-www-form-urlencoded")
                Using cts As New Threading.CancellationTokenSource(TimeSpan.FromSeconds(Math.Max(5, timeoutSeg)))
                    Dim r = http.SendAsync(req, cts.Token).GetAwaiter().GetResult()
                    Using r
                        estado = CInt(r.StatusCode)
                        cuerpoResp = r.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    End Using
                End Using
            End Using
            ' La pagina responde un pseudo-json: se busca la bandera "ok":"1"
            If cuerpoResp.Contains("""ok"" : ""1""") OrElse cuerpoResp.Contains("""ok"":""1""") Then
                resp.Ok = True
            Else
                ' The err value is found by a regex that allows whitespace around the colon and
                ' reads up to the next double quote.
                Dim err = EntreJson(cuerpoResp, "err")
                If err = "" Then err = "Kepler contesto: " & Recortar(cuerpoResp, 300)
                resp.Error = err
            End If
        Catch ex As Exception
            resp.Error = ex.Message
            cuerpoResp = ex.ToString()
        End Try
        sw.Stop()
        ' Replacing secreto removes the encoded password before logging. OcultarPass in
        ' RegistrarIntento finds no pass tag in a form body and leaves it unchanged.
        RegistrarIntento(envioId, intento, estado, resp.Ok, cuerpo.Replace(secreto, "***"), cuerpoResp, CInt(sw.ElapsedMilliseconds))
        Return resp
    End Function

    ''' <summary>
    ''' Returns the trimmed text between the first desde and the next hasta after it, or an empty
    ''' string if either is missing. For example, Entre("&lt;a&gt; x &lt;/a&gt;", "&lt;a&gt;",
    ''' "&lt;/a&gt;") gives "x". The result is not XML-unescaped, so &amp;amp; stays as written.
    ''' </summary>
    Private Function Entre(texto As String, desde As String, hasta As String) As String
        If texto Is Nothing Then Return ""
        Dim i = texto.IndexOf(desde, StringComparison.OrdinalIgnoreCase)
        If i < 0 Then Return ""
        Dim j = texto.IndexOf(hasta, i + desde.Length, StringComparison.OrdinalIgnoreCase)
        If j < 0 Then Return ""
        Return texto.Substring(i + desde.Length, j - i - desde.Length).Trim()
    End Function

    Private Function EntreJson(texto As String, clave As String) As String
        If texto Is Nothing Then Return ""
        ' The value must be in double quotes, so an unquoted value such as a number gives an empty
        ' result. clave goes into the pattern as is, and the only caller passes "err".
        Dim m = Regex.Match(texto, """" & clave & """\s*:\s*""(?<v>[^""]*)""")
        Return If(m.Success, m.Groups("v").Value, "")
    End Function

    Private Function Recortar(s As String, n As Integer) As String
        If s Is Nothing Then Return ""
        ' Each CR and each LF becomes one space before trimming, so "a" CR LF "b" becomes "a  b"
        ' with two spaces. The cut counts characters and adds no marker.
        s = s.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        Return If(s.Length <= n, s, s.Substring(0, n))
    End Function

    ' -------------------------------------------------------------------
    '  Acceso a datos (PostgreSQL)
    ' -------------------------------------------------------------------

    Private Function LeerEnlace() As EnlaceKepler
        ' Reads only the row named KEPLER. A missing row returns Nothing, which callers treat as
        ' the link being off. A NULL in any of these columns makes its Get call throw.
        Dim e As EnlaceKepler = Nothing
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT url_base, pagina_documentos, pagina_cancelacion, datasource, timeout_segundos, activo FROM kep_configuracion WHERE nombre='KEPLER'", cn)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return Nothing
                    e = New EnlaceKepler() With {
                        .UrlBase = rd.GetString(0), .PaginaDocumentos = rd.GetString(1),
                        .PaginaCancelacion = rd.GetString(2), .Datasource = rd.GetString(3),
                        .TimeoutSegundos = rd.GetInt32(4), .Activo = rd.GetBoolean(5)}
                End Using
            End Using
        End Using
        ' The settings file is read again on every call, after the database connection has been
        ' disposed.
        Dim cred = LeerCredenciales()
        e.Usuario = cred.Item1
        e.Password = cred.Item2
        Return e
    End Function

    ' Las credenciales del servicio web quedan fuera de la base: se leen de la
    ' seccion "Kepler" (Usuario/Password) de appsettings.Production.json.
    Private Function LeerCredenciales() As ValueTuple(Of String, String)
        ' Reads appsettings.Production.json from the application's base directory. A missing file,
        ' a missing Kepler object or any parse error yields a pair of empty strings, which
        ' EnviarDocumento reports as a missing user.
        Try
            Dim archivo = IO.Path.Combine(AppContext.BaseDirectory, "appsettings.Production.json")
            If Not IO.File.Exists(archivo) Then Return ("", "")
            Dim raiz = System.Text.Json.Nodes.JsonNode.Parse(IO.File.ReadAllText(archivo))
            Dim kepler = TryCast(raiz?("Kepler"), System.Text.Json.Nodes.JsonObject)
            If kepler Is Nothing Then Return ("", "")
            Dim leer As Func(Of String, String) = Function(clave)
                                                      Dim nodo As System.Text.Json.Nodes.JsonNode = kepler(clave)
                                                      ' For a JSON string this returns the text without
                                                      ' quotes. A number or an object comes back as its
                                                      ' JSON text, trimmed.
                                                      If nodo IsNot Nothing Then Return nodo.ToString().Trim()
                                                      Return ""
                                                  End Function
            Return (leer("Usuario"), leer("Password"))
        Catch
            Return ("", "")
        End Try
    End Function

    Private Function LeerTipo(codigo As String) As TipoKepler
        Dim t As TipoKepler = Nothing
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT id, codigo, kepler_genero, kepler_naturaleza, kepler_grupo, kepler_tipo, detalle, requiere_tercero, activo FROM kep_tipos_documento WHERE codigo=@c", cn)
                ' A null code is searched as an empty string. A missing row returns Nothing, and a
                ' NULL in any selected column makes its Get call throw.
                cmd.Parameters.AddWithValue("@c", If(codigo, ""))
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return Nothing
                    t = New TipoKepler() With {
                        .Id = rd.GetInt32(0), .Codigo = rd.GetString(1), .Genero = rd.GetString(2),
                        .Naturaleza = rd.GetString(3), .Grupo = rd.GetString(4), .Tipo = rd.GetString(5),
                        .Detalle = rd.GetString(6), .RequiereTercero = rd.GetBoolean(7), .Activo = rd.GetBoolean(8)}
                End Using
            End Using
        End Using
        Return t
    End Function

    Private Function ResolverSucursal(empresaId As Integer) As String
        Return ResolverEquivalencia("EMPRESA", empresaId)
    End Function

    Private Function ResolverAlmacen(empresaId As Integer) As String
        Return ResolverEquivalencia("ALMACEN", empresaId)
    End Function

    Private Function ResolverEquivalencia(entidad As String, empresaId As Integer) As String
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A row for the company wins over a global one: NULLS LAST puts the company-specific
            ' row first and the NULL-company row after it. With only a global active row, that key
            ' is used for every company. When there is no active row, the result is empty.
            Using cmd As New NpgsqlCommand("SELECT clave_kepler FROM kep_equivalencias WHERE entidad=@e AND activo AND (empresa_id=@emp OR empresa_id IS NULL) ORDER BY empresa_id NULLS LAST LIMIT 1", cn)
                cmd.Parameters.AddWithValue("@e", entidad)
                cmd.Parameters.AddWithValue("@emp", empresaId)
                Dim v = cmd.ExecuteScalar()
                Return If(v Is Nothing OrElse v Is DBNull.Value, "", Convert.ToString(v))
            End Using
        End Using
    End Function

    ' Inserta el intento; si el movimiento de origen ya tiene un alta registrada,
    ' devuelve 0 y deja res.YaEnviado = True con los datos del envio existente.
    Private Function RegistrarEnvio(p As PeticionKepler, tipo As TipoKepler,
                                    sucursal As String, almacen As String,
                                    sobre As String, res As ResultadoKepler) As Long
        ' The insert itself guards against duplicates. PostgreSQL raises unique_violation (23505)
        ' when a conflicting row exists, and the Catch then reads the earlier ALTA on the same
        ' connection.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("INSERT INTO kep_envios (operacion, empresa_id, kep_tipo_id, origen_tabla, origen_id, sucursal_kepler, almacen_kepler, fecha_documento, importe, payload, estado, usuario_id) VALUES ('ALTA', @emp, @tipo, @tab, @oid, @suc, @alm, @fec, @imp, @pl, 'ENVIADO', @us) RETURNING id", cn)
                cmd.Parameters.AddWithValue("@emp", If(p.EmpresaId > 0, CObj(p.EmpresaId), DBNull.Value))
                cmd.Parameters.AddWithValue("@tipo", tipo.Id)
                cmd.Parameters.AddWithValue("@tab", If(p.OrigenTabla, ""))
                cmd.Parameters.AddWithValue("@oid", If(p.OrigenId.HasValue, CObj(p.OrigenId.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@suc", sucursal)
                cmd.Parameters.AddWithValue("@alm", almacen)
                cmd.Parameters.AddWithValue("@fec", p.Fecha)
                cmd.Parameters.AddWithValue("@imp", p.Importe)
                ' The stored payload is the envelope with the pass element replaced by asterisks.
                cmd.Parameters.AddWithValue("@pl", OcultarPass(sobre))
                cmd.Parameters.AddWithValue("@us", If(p.UsuarioId.HasValue, CObj(p.UsuarioId.Value), DBNull.Value))
                Try
                    Return Convert.ToInt64(cmd.ExecuteScalar())
                Catch ex As PostgresException When ex.SqlState = "23505"
                    res.YaEnviado = True
                    ' The lookup uses the same table and id that the insert tried. When OrigenId
                    ' is Nothing, the parameter is NULL and origen_id=NULL matches no row, so res
                    ' keeps EnvioId 0 with only YaEnviado set.
                    Using dup As New NpgsqlCommand("SELECT id, estado, kepler_doc, kepler_folio FROM kep_envios WHERE operacion='ALTA' AND origen_tabla=@t AND origen_id=@o", cn)
                        dup.Parameters.AddWithValue("@t", If(p.OrigenTabla, ""))
                        dup.Parameters.AddWithValue("@o", If(p.OrigenId.HasValue, CObj(p.OrigenId.Value), DBNull.Value))
                        Using rd = dup.ExecuteReader()
                            If rd.Read() Then
                                res.EnvioId = rd.GetInt64(0)
                                res.Documento = rd.GetString(2)
                                res.Folio = rd.GetString(3)
                                ' A duplicate counts as Ok only when the earlier send was
                                ' APLICADO. An earlier row in ERROR or ENVIADO reports its state
                                ' in Error and is not sent again.
                                res.Ok = rd.GetString(1) = "APLICADO"
                                res.Error = If(res.Ok, "", "Ese movimiento ya se habia mandado y quedo en estado " & rd.GetString(1))
                            End If
                        End Using
                    End Using
                    Return 0
                End Try
            End Using
        End Using
    End Function

    Private Function OcultarPass(sobre As String) As String
        ' Esc turns any "<" in the password into "&lt;", so [^<]* always spans the whole value and
        ' the mask covers all of it.
        Return Regex.Replace(sobre, "<pass>[^<]*</pass>", "<pass>***</pass>")
    End Function

    Private Sub CerrarEnvio(envioId As Long, estado As String, doc As String, folio As String,
                            tipo As TipoKepler, err As String)
        ' Increments intentos and sets enviado_at only if it was still NULL, which keeps the first
        ' timestamp. The error is cut to 500 characters with line breaks flattened.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE kep_envios SET estado=@e, kepler_doc=@d, kepler_folio=@f, kepler_genero=@g, kepler_naturaleza=@n, kepler_grupo=@gp, kepler_tipo=@t, error_mensaje=@err, intentos=intentos+1, respondido_at=CURRENT_TIMESTAMP, enviado_at=COALESCE(enviado_at, CURRENT_TIMESTAMP), updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@e", estado)
                cmd.Parameters.AddWithValue("@d", If(doc, ""))
                cmd.Parameters.AddWithValue("@f", If(folio, ""))
                cmd.Parameters.AddWithValue("@g", tipo.Genero)
                cmd.Parameters.AddWithValue("@n", tipo.Naturaleza)
                cmd.Parameters.AddWithValue("@gp", tipo.Grupo)
                cmd.Parameters.AddWithValue("@t", tipo.Tipo)
                cmd.Parameters.AddWithValue("@err", Recortar(If(err, ""), 500))
                cmd.Parameters.AddWithValue("@id", envioId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub ActualizarEstado(envioId As Long, estado As String, err As String)
        ' Does the same bookkeeping as CerrarEnvio but leaves the document, folio and codes alone.
        ' Cancelar uses it because its insert already stored them.
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE kep_envios SET estado=@e, error_mensaje=@err, intentos=intentos+1, respondido_at=CURRENT_TIMESTAMP, enviado_at=COALESCE(enviado_at, CURRENT_TIMESTAMP), updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@e", estado)
                cmd.Parameters.AddWithValue("@err", Recortar(If(err, ""), 500))
                cmd.Parameters.AddWithValue("@id", envioId)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub RegistrarIntento(envioId As Long, intento As Integer, estado As Integer,
                                 ok As Boolean, peticion As String, respuesta As String, ms As Integer)
        ' Writes one row per HTTP exchange. The request passes through OcultarPass, and the
        ' response is stored whole, without Recortar.
        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()
                Using cmd As New NpgsqlCommand("INSERT INTO kep_envios_intentos (envio_id, intento, http_status, ok, peticion, respuesta, milisegundos) VALUES (@e,@i,@s,@ok,@p,@r,@ms)", cn)
                    cmd.Parameters.AddWithValue("@e", envioId)
                    cmd.Parameters.AddWithValue("@i", intento)
                    cmd.Parameters.AddWithValue("@s", estado)
                    cmd.Parameters.AddWithValue("@ok", ok)
                    cmd.Parameters.AddWithValue("@p", OcultarPass(If(peticion, "")))
                    cmd.Parameters.AddWithValue("@r", If(respuesta, ""))
                    cmd.Parameters.AddWithValue("@ms", ms)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch
            ' La bitacora no debe tumbar el flujo
        End Try
    End Sub

    ' -------------------------------------------------------------------
    '  Consultas para la pantalla de administracion
    ' -------------------------------------------------------------------

    ' ObtenerTipos: todos los mapeos de kep_tipos_documento
    Public Function ObtenerTipos() As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' The combined tipo_kepler column joins the four codes with slashes. Rows are ordered
            ' by their probado_at value, with untested types (NULL probado_at) last, and then by
            ' code.
            Using da As New NpgsqlDataAdapter("SELECT id, codigo, nombre, kepler_genero||'/'||kepler_naturaleza||'/'||kepler_grupo||'/'||kepler_tipo AS tipo_kepler, kepler_nombre, detalle, params_extra, requiere_costo, repone_monto, requiere_tercero, afecta_inventario, afecta_cartera, genera_poliza, activo, probado_at FROM kep_tipos_documento ORDER BY probado_at NULLS LAST, codigo", cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' ObtenerEquivalencias: equivalencias POS -> Kepler
    '     - entidad : (String) opcional: filtra por entidad; vacio = todas
    Public Function ObtenerEquivalencias(Optional entidad As String = "") As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' An empty entidad makes the test @e='' true and returns every row. Within each
            ' entity, global rows with a NULL empresa_id come first.
            Using da As New NpgsqlDataAdapter("SELECT id, entidad, empresa_id, teltarel_id, teltarel_codigo, clave_kepler, descripcion, activo FROM kep_equivalencias WHERE (@e='' OR entidad=@e) ORDER BY entidad, empresa_id NULLS FIRST, teltarel_codigo", cn)
                da.SelectCommand.Parameters.AddWithValue("@e", If(entidad, ""))
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' ObtenerEnvios: bitacora de movimientos a Kepler
    '     - estado    : (String) opcional: PENDIENTE / ENVIADO / APLICADO / ERROR; vacio = todos
    '     - empresaId : (Integer) opcional: 0 = todas
    '     - desde     : (DateTime?) opcional
    '     - hasta     : (DateTime?) opcional
    '     - limite    : (Integer) renglones maximos devueltos
    '     - Return    : (DataTable) renglones mas recientes primero
    Public Function ObtenerEnvios(Optional estado As String = "", Optional empresaId As Integer = 0,
                                  Optional desde As Date? = Nothing, Optional hasta As Date? = Nothing,
                                  Optional limite As Integer = 200) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Each filter is switched off by its neutral value: an empty string for estado, 0 for
            ' the company, NULL for either date. The upper bound includes the whole hasta day,
            ' because the test is created_at earlier than that day plus one day. The newest rows
            ' by id come first.
            Using da As New NpgsqlDataAdapter(
                "SELECT e.id, e.uid, e.operacion, e.empresa_id, t.codigo AS tipo, e.origen_tabla, e.origen_id, " &
                "e.sucursal_kepler, e.almacen_kepler, e.fecha_documento, e.importe, e.estado, e.intentos, " &
                "e.kepler_doc, e.kepler_folio, e.motivo, e.error_mensaje, e.enviado_at, e.respondido_at, e.created_at " &
                "FROM kep_envios e LEFT JOIN kep_tipos_documento t ON t.id = e.kep_tipo_id " &
                "WHERE (@est='' OR e.estado=@est) AND (@emp=0 OR e.empresa_id=@emp) " &
                "AND (@d::date IS NULL OR e.created_at >= @d::date) " &
                "AND (@h::date IS NULL OR e.created_at < @h::date + INTERVAL '1 day') " &
                "ORDER BY e.id DESC LIMIT @lim", cn)
                da.SelectCommand.Parameters.AddWithValue("@est", If(estado, ""))
                da.SelectCommand.Parameters.AddWithValue("@emp", empresaId)
                da.SelectCommand.Parameters.AddWithValue("@d", If(desde.HasValue, CObj(desde.Value), DBNull.Value))
                da.SelectCommand.Parameters.AddWithValue("@h", If(hasta.HasValue, CObj(hasta.Value), DBNull.Value))
                ' limite is clamped to the range 1 to 2000; for example, 0 gives 1 and 5000 gives
                ' 2000.
                da.SelectCommand.Parameters.AddWithValue("@lim", Math.Max(1, Math.Min(limite, 2000)))
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' ObtenerIntentos: intentos de envio de un movimiento (peticion/respuesta)
    '     - envioId : (Long) kep_envios.id
    '     - Return  : (DataTable) cada reintento en orden
    Public Function ObtenerIntentos(envioId As Long) As DataTable
        Dim dt As New DataTable()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' Rows are sorted by attempt number, and rows sharing an attempt number follow id
            ' order.
            Using da As New NpgsqlDataAdapter("SELECT id, intento, http_status, ok, milisegundos, peticion, respuesta, created_at FROM kep_envios_intentos WHERE envio_id=@e ORDER BY intento, id", cn)
                da.SelectCommand.Parameters.AddWithValue("@e", envioId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ' Estado: resumen del enlace para el encabezado de la pantalla
    '     - Return : (Dictionary) configuracion, conteos y usuario configurado
    Public Function Estado() As Dictionary(Of String, Object)
        ' When the KEPLER row is missing, only activo=False is set from it; the counts below are
        ' still added.
        Dim d As New Dictionary(Of String, Object)()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT url_base, pagina_documentos, pagina_cancelacion, datasource, timeout_segundos, activo FROM kep_configuracion WHERE nombre='KEPLER'", cn)
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        d("urlBase") = rd.GetString(0)
                        d("paginaDocumentos") = rd.GetString(1)
                        d("paginaCancelacion") = rd.GetString(2)
                        d("datasource") = rd.GetString(3)
                        d("timeoutSegundos") = rd.GetInt32(4)
                        d("activo") = rd.GetBoolean(5)
                    Else
                        d("activo") = False
                    End If
                End Using
            End Using
            ' Each count is a separate query on the same open connection. enviosPendientes counts
            ' both PENDIENTE and ENVIADO rows.
            For Each c As ValueTuple(Of String, String) In New ValueTuple(Of String, String)() {
                ("tiposMapeados", "SELECT COUNT(*) FROM kep_tipos_documento"),
                ("tiposProbados", "SELECT COUNT(*) FROM kep_tipos_documento WHERE probado_at IS NOT NULL"),
                ("tiposActivos", "SELECT COUNT(*) FROM kep_tipos_documento WHERE activo"),
                ("equivalencias", "SELECT COUNT(*) FROM kep_equivalencias"),
                ("enviosAplicados", "SELECT COUNT(*) FROM kep_envios WHERE estado='APLICADO'"),
                ("enviosConError", "SELECT COUNT(*) FROM kep_envios WHERE estado='ERROR'"),
                ("enviosPendientes", "SELECT COUNT(*) FROM kep_envios WHERE estado IN ('PENDIENTE','ENVIADO')")}
                Using cmd As New NpgsqlCommand(c.Item2, cn)
                    d(c.Item1) = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            Next
        End Using
        ' El usuario del servicio web se muestra (no es secreto); la password no
        Dim cred = LeerCredenciales()
        ' True only when both the user and the password are non-empty, whereas Habilitado requires
        ' only the user.
        d("credencialesConfiguradas") = cred.Item1 <> "" AndAlso cred.Item2 <> ""
        d("usuario") = cred.Item1
        Return d
    End Function

    ' GuardarConfiguracion: escribe en kep_configuracion lo que la pantalla puede editar
    '     - urlBase         : (String) raiz del servicio web; vacio = sin cambios
    '     - activo          : (Boolean) switch del enlace
    '     - datasource      : (String) opcional; vacio = sin cambios
    '     - timeoutSegundos : (Integer) opcional; 0 = sin cambios
    Public Sub GuardarConfiguracion(urlBase As String, activo As Boolean,
                                    Optional datasource As String = "", Optional timeoutSegundos As Integer = 0)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' NULLIF turns an empty string into NULL, and COALESCE then keeps the stored value; a
            ' timeout of 0 or less also keeps the old value. activo is always written, so a call
            ' with ("", False) only switches the link off. Page names and credentials cannot be
            ' changed here.
            Using cmd As New NpgsqlCommand("UPDATE kep_configuracion SET url_base=COALESCE(NULLIF(@u,''), url_base), activo=@a, datasource=COALESCE(NULLIF(@d,''), datasource), timeout_segundos=CASE WHEN @t>0 THEN @t ELSE timeout_segundos END, updated_at=CURRENT_TIMESTAMP WHERE nombre='KEPLER'", cn)
                cmd.Parameters.AddWithValue("@u", If(urlBase, "").Trim())
                cmd.Parameters.AddWithValue("@a", activo)
                cmd.Parameters.AddWithValue("@d", If(datasource, "").Trim())
                cmd.Parameters.AddWithValue("@t", timeoutSegundos)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Module
