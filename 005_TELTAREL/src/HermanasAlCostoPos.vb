Imports Npgsql
Imports NpgsqlTypes

''' <summary>
''' Empresas hermanas: la cuenta de cliente que representa a otra empresa de la
''' instalacion tiene sus propias reglas.
''' QUE: (1) a una hermana se le puede vender AL COSTO, exigirle surtido completo o
''' surtirle solo a credito; y (2) cuadrar la deuda cruzada de las dos empresas.
''' COMO: al vender a un cliente hermana sus precios se sustituyen por su costo y su
''' factor de unidad. Para cuadrar se compara lo que la hermana nos debe en nuestros
''' libros con lo que ella reconoce en los suyos: si nuestra cuenta por cobrar es
''' MENOR, se registra el cargo que falta; si es MAYOR, no se mueve nada y solo se
''' avisa, porque bajarla es un ajuste contra documento.
''' </summary>
Public Module HermanasAlCostoPos

    Public Const PermisoCatalogo As String = "sisHermanas"
    Public Const OrigenCostoHermana As String = "COSTO_HERMANA"
    ''' <summary>
    ''' These two strings are the values stored in hermana_costo_base. The SQL defaults use the
    ''' literal 'PROMEDIO', which must stay equal to CostoPromedio.
    ''' </summary>
    Public Const CostoPromedio As String = "PROMEDIO"
    Public Const CostoUltimo As String = "ULTIMO"

    ''' <summary>
    ''' Net balance, in schema dondeLeer, of open documents whose type affects receivables or
    ''' payables. Only documents whose third party (found in tablaTercero through columnaTercero) is
    ''' tagged with esquemaDeclarado count.
    ''' </summary>
    Private Function SaldoHermana(cn As NpgsqlConnection, dondeLeer As String,
                                  columnaTercero As String, tablaTercero As String,
                                  esquemaDeclarado As String) As Decimal
        ' Only the schema name is quoted, after its double quotes are stripped. Table and column
        ' names go in unquoted, so callers pass fixed literals, as every call here does.
        Dim body As String = """" & dondeLeer.Replace("""", "") & """"
        ' Documents of a CARGO type add their open balance and all others subtract it. With no
        ' matching document the sum is 0, not NULL.
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(SUM(CASE WHEN t.naturaleza='CARGO' THEN d.saldo ELSE -d.saldo END),0) " &
            "FROM " & body & ".ven_documentos d " &
            "JOIN " & body & ".ven_tipos_documento t ON t.id=d.tipo_documento_id " &
            "JOIN " & body & "." & tablaTercero & " x ON x.id = d." & columnaTercero & " " &
            "WHERE x.empresa_hermana_esquema=@h AND d.estatus='ABIERTO' AND t.afecta_cxc_cxp", cn)
            cmd.Parameters.AddWithValue("@h", esquemaDeclarado)
            Return Convert.ToDecimal(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' El boton Cuadrar. Lee cuanto se deben las dos empresas y la diferencia. Si
    ''' nuestra cuenta por cobrar a la hermana es MENOR de lo que ella reconoce
    ''' debernos y se pide aplicar, registra un cargo a su cuenta de cliente por la
    ''' diferencia y vuelve a leer el cuadre. En cualquier otro caso solo regresa la
    ''' lectura con su mensaje.
    ''' </summary>
    Public Function Cuadrar(clienteId As Integer, sucursalId As Integer,
                            usuarioId As Integer, aplicar As Boolean) As CuadreHermanaDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A session-level advisory lock keyed on this client makes Cuadrar run one at a time
            ' per sister. Two simultaneous presses therefore cannot both read the same shortfall
            ' and post the charge twice. The lock belongs to this connection, which is why the
            ' unlock in Finally runs on the same one.
            Using c As New NpgsqlCommand("SELECT pg_advisory_lock(hashtext('cuadre_hermana'), @c)", cn)
                c.Parameters.AddWithValue("@c", clienteId)
                c.ExecuteNonQuery()
            End Using
            Try
                Dim r As CuadreHermanaDTO = LeerCuadre(cn, clienteId)
                ' Without aplicar, or when the reading is not CARGO, this is a preview that posts
                ' nothing.
                If Not aplicar OrElse r.Accion <> "CARGO" Then Return r
                Dim concepto As String = "Cuadre con " & r.Hermana & ": se iguala a su cuenta por pagar (" _
                    & FormatoPos.Moneda(r.NosDebeAlla) & ") al " & Date.Today.ToString(FormatoPos.FormatoFecha)
                ' Diferencia is negative here, so the charge amount -r.Diferencia is positive. In
                ' the example in LeerCuadre it posts 700.00, and the re-read should then give 0.
                Dim docId As Long = CxCPos.RegistrarCargoCliente(
                    clienteId, sucursalId, usuarioId, -r.Diferencia, concepto, "DE0501", Nothing, Nothing)
                Dim despues As CuadreHermanaDTO = LeerCuadre(cn, clienteId)
                despues.DocumentoId = docId
                ' The same 0.01 tolerance as LeerCuadre decides whether the charge closed the gap.
                despues.Mensaje = If(Math.Abs(despues.Diferencia) < 0.01D,
                    "Cuadrado: cargo de " & FormatoPos.MonedaConSigno(-r.Diferencia) & " registrado.",
                    "Se registro el cargo pero la diferencia sigue en " & FormatoPos.MonedaConSigno(despues.Diferencia) & ".")
                Bitacora.RegistrarBitacora("HERMANA_CUADRE", "cat_clientes", clienteId,
                    despues.Mensaje & " Documento " & CStr(docId))
                Return despues
            Finally
                Using c As New NpgsqlCommand("SELECT pg_advisory_unlock(hashtext('cuadre_hermana'), @c)", cn)
                    c.Parameters.AddWithValue("@c", clienteId)
                    c.ExecuteNonQuery()
                End Using
            End Try
        End Using
    End Function

    Private Function LeerCuadre(cn As NpgsqlConnection, clienteId As Integer) As CuadreHermanaDTO
        Dim miSchema As String
        Dim esquemaHermana As String
        Using c As New NpgsqlCommand(
            "SELECT current_schema(), COALESCE((SELECT empresa_hermana_esquema FROM cat_clientes WHERE id=@c),'')", cn)
            c.Parameters.AddWithValue("@c", clienteId)
            Using dr As NpgsqlDataReader = c.ExecuteReader()
                ' The SELECT has no FROM, so it always returns one row. A missing client, or one
                ' without a sister schema, shows up as an empty string.
                dr.Read()
                miSchema = dr.GetString(0)
                esquemaHermana = dr.GetString(1)
            End Using
        End Using
        If esquemaHermana = "" Then Throw New InvalidOperationException("Ese cliente no representa a una empresa hermana.")

        ' Primero se revisan los depositos de la hermana pendientes, para que la suma del
        ' cuadre los vea. Si la revision falla, el cuadre sigue.
        Try
            HermanasDepositosPos.Revisar(cn)
        Catch
        End Try

        Dim r As New CuadreHermanaDTO With {.ClienteId = clienteId, .Hermana = esquemaHermana}
        ' Reading her tes_empresas fails when her schema is not on this server, and that failure
        ' becomes the message below. With no company row, the schema name serves as her name.
        Using c As New NpgsqlCommand(
                "SELECT COALESCE((SELECT nombre FROM """ & esquemaHermana.Replace("""", "") & """.tes_empresas ORDER BY id LIMIT 1), @e)", cn)
            c.Parameters.AddWithValue("@e", esquemaHermana)
            Try
                r.Hermana = Convert.ToString(c.ExecuteScalar())
            Catch ex As Exception
                Throw New InvalidOperationException(
                    "El cuadre no se puede leer desde este servidor: se hace en el que tiene a las dos empresas.")
            End Try
        End Using

        '   - nosDebeAqui : lo que la hermana nos debe segun nuestros libros (su cuenta de cliente)
        '   - porRecibir  : depositos de la hermana que aun estan por confirmar
        '   - nosDebeAlla : lo que ella reconoce debernos en sus libros (nosotros como su proveedor)
        ' Diferencia positiva = nuestra cuenta por cobrar es mayor de lo que ella reconoce.
        ' Negativa = nuestra cuenta por cobrar es menor y se iguala con un cargo.
        r.NosDebeAqui = SaldoHermana(cn, miSchema, "cliente_id", "cat_clientes", esquemaHermana)
        ' The arguments are mirrored. Our side reads our schema for clients tagged with her
        ' schema; her side reads her schema for suppliers tagged with ours.
        r.NosDebeAlla = SaldoHermana(cn, esquemaHermana, "proveedor_id", "cat_proveedores", miSchema)

        Using c As New NpgsqlCommand(
            "SELECT COALESCE(SUM(total),0) FROM sis_hermanas_bandeja " &
            "WHERE clase=@k AND estado='POR_CONFIRMAR' AND origen_esquema=@e", cn)
            c.Parameters.AddWithValue("@k", "DEPOSITO")
            c.Parameters.AddWithValue("@e", esquemaHermana)
            r.PorRecibir = Convert.ToDecimal(c.ExecuteScalar())
        End Using

        ' Example: we carry 1,000.00, 200.00 of her deposits await confirmation, and her books
        ' show 1,500.00 owed to us. Then 1,000 - 200 - 1,500 = -700.00, so a 700.00 charge is
        ' suggested. Deposits still awaiting confirmation are taken off our side as if already
        ' applied.
        r.Diferencia = Math.Round(r.NosDebeAqui - r.PorRecibir - r.NosDebeAlla, 2)
        If Math.Abs(r.Diferencia) < 0.01D Then
            r.Mensaje = "Ya está cuadrado."
        ElseIf r.Diferencia < 0 Then
            r.Accion = "CARGO"
            r.Mensaje = "Nuestra cuenta por cobrar es menor por " & FormatoPos.MonedaConSigno(-r.Diferencia) &
                        ": se iguala con un cargo a " & r.Hermana & "."
        Else
            r.Accion = "AJUSTE_DOCUMENTO"
            r.Mensaje = "Nuestra cuenta por cobrar es MAYOR por " & FormatoPos.MonedaConSigno(r.Diferencia) &
                        " que lo que " & r.Hermana & " reconoce: bajarla es un ajuste contra documento " &
                        "(o falta que ella registre algo); este botón no lo hace."
        End If
        Return r
    End Function

    ''' <summary>
    ''' Un renglon del catalogo: la cuenta de cliente y de proveedor de una hermana con
    ''' sus reglas (vende al costo, costo base, surtido parcial, solo credito, donde le
    ''' llegan los pagos) y las cuatro cuentas que se deben las dos empresas.
    ''' </summary>
    Public Class HermanaCatalogoDTO
        Public Property Esquema As String = ""
        Public Property Nombre As String = ""
        Public Property Rfc As String = ""
        Public Property ClienteId As Integer
        Public Property ClienteCodigo As String = ""
        Public Property ProveedorId As Integer
        Public Property ProveedorCodigo As String = ""
        Public Property VendeAlCosto As Boolean
        Public Property CostoBase As String = CostoPromedio
        Public Property SurtidoParcial As Boolean = True
        Public Property SoloCredito As Boolean
        Public Property PagosRepositorioId As Integer
        Public Property PagosRepositorio As String = ""
        Public Property PagosBancoId As Integer
        Public Property PagosBanco As String = ""
        Public Property PagosDesde As Date?
        Public Property PagosAutomatico As Boolean = True
        Public Property NosDebeAqui As Decimal
        Public Property NosDebeAlla As Decimal
        Public Property LeDebemosAqui As Decimal
        Public Property LeDebemosAlla As Decimal
        Public Property CuadreDisponible As Boolean
    End Class

    Public Class CuadreHermanaDTO
        Public Property ClienteId As Integer
        Public Property Hermana As String = ""
        Public Property NosDebeAqui As Decimal
        Public Property PorRecibir As Decimal
        Public Property NosDebeAlla As Decimal
        Public Property Diferencia As Decimal
        Public Property Accion As String = ""
        Public Property Mensaje As String = ""
        Public Property DocumentoId As Long
    End Class

    ''' <summary>
    ''' El catalogo de las hermanas: lista las demas empresas de la instalacion y, por
    ''' cada una, su cuenta de cliente y de proveedor con sus banderas. Se prefiere la
    ''' cuenta con codigo HERM-ESQUEMA; si no la hay, la primera de esa empresa. Las
    ''' cuatro cuentas cruzadas se leen protegidas: si no se pueden leer, el renglon
    ''' sale sin numeros (CuadreDisponible en False) y la lista sigue con el resto.
    ''' </summary>
    Public Function Listar() As List(Of HermanaCatalogoDTO)
        Dim res As New List(Of HermanaCatalogoDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim miSchema As String
            Using c As New NpgsqlCommand("SELECT current_schema()", cn)
                miSchema = Convert.ToString(c.ExecuteScalar())
            End Using
            Dim empresas As List(Of EmpresasHermanasPos.Hermana) = EmpresasHermanasPos.EmpresasDeLaInstalacion(cn)
            ' Our own schema is skipped so the company never lists itself.
            For Each eh In empresas.Where(Function(x) x.Esquema <> miSchema)
                Dim h As New HermanaCatalogoDTO With {.Esquema = eh.Esquema, .Nombre = eh.Nombre, .Rfc = eh.Rfc}
                Using ccl As New NpgsqlCommand(
                    "SELECT c.id, c.codigo::text, COALESCE(c.hermana_vende_al_costo,false), COALESCE(c.hermana_costo_base,'PROMEDIO'), " &
                    "COALESCE(c.hermana_surtido_parcial,true), COALESCE(c.hermana_pagos_repositorio_id,0), " &
                    "COALESCE(r.nombre,''), c.hermana_pagos_desde, COALESCE(c.hermana_pagos_banco_id,0), " &
                    "COALESCE(rb.nombre,''), COALESCE(c.hermana_pagos_automatico,true), COALESCE(c.hermana_solo_credito,false) " &
                    "FROM cat_clientes c " &
                    "LEFT JOIN tes_repositorios_financieros r ON r.id = c.hermana_pagos_repositorio_id " &
                    "LEFT JOIN tes_repositorios_financieros rb ON rb.id = c.hermana_pagos_banco_id " &
                    "WHERE c.empresa_hermana_esquema=@e " &
                    "ORDER BY (c.codigo::text = @c) DESC, c.id LIMIT 1", cn)
                    ccl.Parameters.AddWithValue("@e", eh.Esquema)
                    ccl.Parameters.AddWithValue("@c", "HERM-" & eh.Esquema.ToUpperInvariant())
                    Using dr As NpgsqlDataReader = ccl.ExecuteReader()
                        ' With no client account the row keeps the class defaults: ClienteId 0,
                        ' PROMEDIO, partial delivery allowed and automatic payments.
                        If dr.Read() Then
                            h.ClienteId = dr.GetInt32(0) : h.ClienteCodigo = dr.GetString(1)
                            h.VendeAlCosto = dr.GetBoolean(2) : h.CostoBase = dr.GetString(3)
                            h.SurtidoParcial = dr.GetBoolean(4)
                            h.PagosRepositorioId = dr.GetInt32(5) : h.PagosRepositorio = dr.GetString(6)
                            h.PagosDesde = If(dr.IsDBNull(7), CType(Nothing, Date?), dr.GetDateTime(7))
                            h.PagosBancoId = dr.GetInt32(8) : h.PagosBanco = dr.GetString(9)
                            h.PagosAutomatico = dr.GetBoolean(10)
                            h.SoloCredito = dr.GetBoolean(11)
                        End If
                    End Using
                End Using
                Using cpr As New NpgsqlCommand(
                    "SELECT id, codigo::text FROM cat_proveedores WHERE empresa_hermana_esquema=@e " &
                    "ORDER BY (codigo::text = @c) DESC, id LIMIT 1", cn)
                    cpr.Parameters.AddWithValue("@e", eh.Esquema)
                    cpr.Parameters.AddWithValue("@c", "HERM-" & eh.Esquema.ToUpperInvariant())
                    Using dr As NpgsqlDataReader = cpr.ExecuteReader()
                        ' In a single-line If the statement after the colon is conditional too.
                        ' Both ProveedorId and ProveedorCodigo keep their defaults when there is
                        ' no supplier row.
                        If dr.Read() Then h.ProveedorId = dr.GetInt32(0) : h.ProveedorCodigo = dr.GetString(1)
                    End Using
                End Using
                ' CuadreDisponible becomes True only after all four reads succeed. A failing read
                ' leaves it False and the list goes on, for instance when her schema is not on
                ' this server. Balances read before the failure keep their values, so they count
                ' only when the flag is True.
                Try
                    h.NosDebeAqui = SaldoHermana(cn, miSchema, "cliente_id", "cat_clientes", eh.Esquema)
                    h.LeDebemosAqui = SaldoHermana(cn, miSchema, "proveedor_id", "cat_proveedores", eh.Esquema)
                    h.NosDebeAlla = SaldoHermana(cn, eh.Esquema, "proveedor_id", "cat_proveedores", miSchema)
                    h.LeDebemosAlla = SaldoHermana(cn, eh.Esquema, "cliente_id", "cat_clientes", miSchema)
                    h.CuadreDisponible = True
                Catch
                End Try
                res.Add(h)
            Next
        End Using
        Return res
    End Function

    ''' <summary>
    ''' Le guarda las reglas a la cuenta de una hermana: si se le vende al costo, el
    ''' costo base, el surtido parcial, a que repositorio y a que banco le llegan sus
    ''' pagos y desde cuando, si sus pagos entran solos o esperan confirmacion, y si
    ''' solo se le surte a credito. Solo se mueven las reglas que se mandan; el resto
    ''' se conserva. Un cliente que no es hermana no se toca.
    ''' </summary>
    Public Sub GuardarConfig(clienteId As Integer, vendeAlCosto As Boolean?,
                             costoBase As String, surtidoParcial As Boolean?,
                             usuarioId As Integer,
                             Optional pagosRepositorioId As Integer? = Nothing,
                             Optional pagosDesde As Date? = Nothing,
                             Optional pagosBancoId As Integer? = Nothing,
                             Optional pagosAutomatico As Boolean? = Nothing,
                             Optional soloCredito As Boolean? = Nothing)
        ' A blank or missing costoBase keeps the stored value. Anything else is trimmed and
        ' upper-cased, then must be PROMEDIO or ULTIMO.
        Dim kb As String = (If(costoBase, "")).Trim().ToUpperInvariant()
        If kb <> "" AndAlso kb <> CostoPromedio AndAlso kb <> CostoUltimo Then
            Throw New ArgumentException("El costo es PROMEDIO o ULTIMO.")
        End If
        ' At least one rule must be sent; an all-empty call is rejected before opening a
        ' connection.
        If vendeAlCosto Is Nothing AndAlso kb = "" AndAlso surtidoParcial Is Nothing AndAlso
           pagosRepositorioId Is Nothing AndAlso pagosDesde Is Nothing AndAlso
           pagosBancoId Is Nothing AndAlso pagosAutomatico Is Nothing AndAlso soloCredito Is Nothing Then
            Throw New ArgumentException("No se mando nada que guardar.")
        End If
        Dim partes As New List(Of String)
        If vendeAlCosto IsNot Nothing Then partes.Add(If(vendeAlCosto.Value, "se le vende AL COSTO", "se le vende a LISTA"))
        If kb <> "" Then partes.Add("costo " & kb)
        If surtidoParcial IsNot Nothing Then partes.Add(If(surtidoParcial.Value, "surtido parcial permitido", "surtido completo"))
        If pagosRepositorioId IsNot Nothing Then _
            partes.Add(If(pagosRepositorioId.Value > 0, "sus pagos los recibe el repositorio " & CStr(pagosRepositorioId.Value), "sus pagos ya no llegan como deposito"))
        If pagosBancoId IsNot Nothing Then _
            partes.Add(If(pagosBancoId.Value > 0, "sus transferencias entran al banco " & CStr(pagosBancoId.Value), "sus transferencias ya no tienen banco"))
        If pagosDesde IsNot Nothing Then partes.Add("depositos desde " & pagosDesde.Value.ToString(FormatoPos.FormatoFecha))
        If pagosAutomatico IsNot Nothing Then _
            partes.Add(If(pagosAutomatico.Value, "sus pagos entran SOLOS", "sus pagos esperan a quien los recibe"))
        If soloCredito IsNot Nothing Then _
            partes.Add(If(soloCredito.Value, "todo se le surte a CREDITO", "se le puede cobrar de contado"))
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' A bank must be active and of type BANCO, while the repository below only needs to be
            ' active. Ids of zero or less skip these checks because they mean clear.
            If pagosBancoId.GetValueOrDefault() > 0 Then
                Using cb As New NpgsqlCommand("SELECT 1 FROM tes_repositorios_financieros WHERE id=@r AND activo AND tipo='BANCO'", cn)
                    cb.Parameters.AddWithValue("@r", pagosBancoId.Value)
                    If cb.ExecuteScalar() Is Nothing Then Throw New ArgumentException("Ese banco no existe, esta inactivo o no es un banco.")
                End Using
            End If
            ' Se revisa que el repositorio exista y este activo.
            If pagosRepositorioId.GetValueOrDefault() > 0 Then
                Using cr As New NpgsqlCommand("SELECT 1 FROM tes_repositorios_financieros WHERE id=@r AND activo", cn)
                    cr.Parameters.AddWithValue("@r", pagosRepositorioId.Value)
                    If cr.ExecuteScalar() Is Nothing Then Throw New ArgumentException("Ese repositorio no existe o esta inactivo.")
                End Using
            End If
            ' n counts the updated rows. The WHERE skips clients without a sister schema, so a
            ' missing id and a non-sister client both give 0.
            Dim n As Integer
            ' Solo se actualiza si el cliente es hermana (trae su esquema).
            Using c As New NpgsqlCommand(
                "UPDATE cat_clientes SET " &
                "hermana_vende_al_costo = COALESCE(@v, hermana_vende_al_costo), " &
                "hermana_costo_base = COALESCE(@k, hermana_costo_base), " &
                "hermana_surtido_parcial = COALESCE(@p, hermana_surtido_parcial), " &
                "hermana_pagos_repositorio_id = CASE WHEN @r IS NULL THEN hermana_pagos_repositorio_id WHEN @r <= 0 THEN NULL ELSE @r END, " &
                "hermana_pagos_banco_id = CASE WHEN @b IS NULL THEN hermana_pagos_banco_id WHEN @b <= 0 THEN NULL ELSE @b END, " &
                "hermana_pagos_desde = COALESCE(@d, CASE WHEN (@r > 0 OR @b > 0) AND hermana_pagos_desde IS NULL THEN CURRENT_DATE ELSE hermana_pagos_desde END), " &
                "hermana_pagos_automatico = COALESCE(@auto, hermana_pagos_automatico), " &
                "hermana_solo_credito = COALESCE(@sc, hermana_solo_credito) " &
                "WHERE id=@c AND COALESCE(empresa_hermana_esquema,'') <> ''", cn)
                ' For @r and @b, null keeps the stored id, zero or less clears it, and a positive
                ' value replaces it. The start date takes @d when sent. Otherwise, the first time
                ' a repository or bank above zero is set on a client without a date, the date
                ' becomes today.
                c.Parameters.Add("@v", NpgsqlDbType.Boolean).Value = If(vendeAlCosto Is Nothing, DBNull.Value, CObj(vendeAlCosto.Value))
                c.Parameters.Add("@k", NpgsqlDbType.Varchar).Value = If(kb <> "", CObj(kb), DBNull.Value)
                c.Parameters.Add("@p", NpgsqlDbType.Boolean).Value = If(surtidoParcial Is Nothing, DBNull.Value, CObj(surtidoParcial.Value))
                c.Parameters.Add("@r", NpgsqlDbType.Integer).Value = If(pagosRepositorioId Is Nothing, DBNull.Value, CObj(pagosRepositorioId.Value))
                c.Parameters.Add("@b", NpgsqlDbType.Integer).Value = If(pagosBancoId Is Nothing, DBNull.Value, CObj(pagosBancoId.Value))
                c.Parameters.Add("@d", NpgsqlDbType.Date).Value = If(pagosDesde Is Nothing, DBNull.Value, CObj(pagosDesde.Value.Date))
                c.Parameters.Add("@auto", NpgsqlDbType.Boolean).Value = If(pagosAutomatico Is Nothing, DBNull.Value, CObj(pagosAutomatico.Value))
                c.Parameters.Add("@sc", NpgsqlDbType.Boolean).Value = If(soloCredito Is Nothing, DBNull.Value, CObj(soloCredito.Value))
                c.Parameters.AddWithValue("@c", clienteId)
                n = c.ExecuteNonQuery()
            End Using
            If n = 0 Then Throw New InvalidOperationException("Ese cliente no representa a una empresa hermana.")
        End Using
        ' Logged only after the update touched a row; any throw above skips the log.
        Bitacora.RegistrarBitacora("ACTUALIZAR", "cat_clientes", clienteId,
            "Empresa hermana: " & String.Join(", ", partes))
    End Sub

    ''' <summary>True si el cliente es empresa hermana y le vendemos al costo.</summary>
    Public Function VendeAlCosto(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                 clienteId As Integer?) As Boolean
        ' No client, or an id of zero or less, means a regular sale, and a missing row also gives
        ' False. Both the flag and a non-empty sister schema are required.
        If clienteId Is Nothing OrElse clienteId.Value <= 0 Then Return False
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(hermana_vende_al_costo,false) AND COALESCE(empresa_hermana_esquema,'') <> '' " &
            "FROM cat_clientes WHERE id=@c", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@c", clienteId.Value)
            Dim o As Object = cmd.ExecuteScalar()
            Return o IsNot Nothing AndAlso Not IsDBNull(o) AndAlso Convert.ToBoolean(o)
        End Using
    End Function

    ''' <summary>True si el cliente esta marcado "solo credito".</summary>
    Public Function SoloCredito(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                clienteId As Integer?) As Boolean
        If clienteId Is Nothing OrElse clienteId.Value <= 0 Then Return False
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(hermana_solo_credito,false) FROM cat_clientes WHERE id=@c", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@c", clienteId.Value)
            Dim o As Object = cmd.ExecuteScalar()
            If o Is Nothing OrElse IsDBNull(o) OrElse Not Convert.ToBoolean(o) Then Return False
        End Using
        ' The flag alone is not enough: the client must also pass
        ' EnlacesEmpresaPos.EsClienteDeEmpresaDelGrupo. This function does not read
        ' empresa_hermana_esquema itself.
        Return EnlacesEmpresaPos.EsClienteDeEmpresaDelGrupo(cn, tx, clienteId)
    End Function

    ''' <summary>True si al cliente se le puede surtir en parcialidades (null = si).</summary>
    Public Function PermiteSurtidoParcial(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                          clienteId As Integer?) As Boolean
        ' Partial delivery is the default: no client, a missing row or a null flag all allow it.
        If clienteId Is Nothing OrElse clienteId.Value <= 0 Then Return True
        Using cmd As New NpgsqlCommand(
            "SELECT COALESCE(hermana_surtido_parcial,true) FROM cat_clientes WHERE id=@c", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@c", clienteId.Value)
            Dim o As Object = cmd.ExecuteScalar()
            Return o Is Nothing OrElse IsDBNull(o) OrElse Convert.ToBoolean(o)
        End Using
    End Function

    ''' <summary>
    ''' Precio al costo de UN articulo a la UNIDAD dada (el que usa la pantalla).
    ''' Toma el costo promedio o el ultimo (segun el cliente), lo pasa a neto de
    ''' impuestos y lo multiplica por el factor de la unidad.
    ''' </summary>
    Public Function PrecioAlCosto(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                  clienteId As Integer?, articuloId As Integer,
                                  unidadId As Integer?) As Decimal
        Dim baseUnit As Decimal
        Dim factor As Decimal
        Dim tipo As String = CostoPromedio
        If clienteId IsNot Nothing AndAlso clienteId.Value > 0 Then
            Using cmd As New NpgsqlCommand("SELECT COALESCE(hermana_costo_base,'PROMEDIO') FROM cat_clientes WHERE id=@c", cn)
                cmd.Transaction = tx
                cmd.Parameters.AddWithValue("@c", clienteId.Value)
                Dim o As Object = cmd.ExecuteScalar()
                If o IsNot Nothing AndAlso Not IsDBNull(o) Then tipo = Convert.ToString(o)
            End Using
        End If
        ' Any stored value other than ULTIMO, including unexpected text, falls back to the average
        ' cost. campo is always one of two fixed column names.
        Dim campo As String = If(tipo = CostoUltimo, "costo_ultimo", "costo_promedio")
        Using cmd As New NpgsqlCommand("SELECT COALESCE(" & campo & ",0) FROM cat_articulos WHERE id=@a", cn)
            cmd.Transaction = tx
            cmd.Parameters.AddWithValue("@a", articuloId)
            Dim o As Object = cmd.ExecuteScalar()
            ' Only a missing article throws. A null cost becomes 0 through COALESCE and yields a
            ' price of 0.
            If o Is Nothing OrElse IsDBNull(o) Then
                Throw New InvalidOperationException("Articulo no encontrado: " & CStr(articuloId))
            End If
            baseUnit = Convert.ToDecimal(o)
        End Using
        factor = InventarioPos.ObtenerFactorConversionParaUnidad(cn, tx, articuloId, unidadId)
        ' A unit factor of zero or less is treated as 1, the base unit.
        If factor <= 0 Then factor = 1D
        ' Rounded to 4 decimals, the same scale AplicarAlCosto uses to compare a hand-typed price.
        ' Example: a net cost of 2.5 with a factor of 12 gives 30.0000.
        Return Math.Round(ImpuestosPos.FactorArticulo(cn, tx, articuloId).Neto(baseUnit, 1D) * factor, 4)
    End Function

    ''' <summary>
    ''' Pone a cada linea su precio al costo y le quita los descuentos, marcando el
    ''' origen del precio. Devuelve cuantas lineas se tocaron.
    ''' </summary>
    ''' <param name="rechazarCambioAMano">True: si una linea cambiada a mano trae un
    '''  precio distinto del costo, se rechaza en vez de sustituirlo.</param>
    Public Function AplicarAlCosto(cn As NpgsqlConnection, tx As NpgsqlTransaction,
                                   clienteId As Integer?, lineas As List(Of LineaVentaDTO),
                                   rechazarCambioAMano As Boolean) As Integer
        If lineas Is Nothing Then Return 0
        Dim tocadas As Integer = 0
        For Each l In lineas
            ' Null lines and lines without an article are skipped and not counted in the result.
            If l Is Nothing OrElse l.ArticuloId <= 0 Then Continue For
            Dim p As Decimal = PrecioAlCosto(cn, tx, clienteId, l.ArticuloId, l.UnidadId)
            ' Only hand-changed lines whose price differs from the cost are rejected. Every other
            ' line is overwritten without notice.
            If rechazarCambioAMano AndAlso CambioPrecioPos.EsCambioAMano(l) AndAlso
               Math.Round(l.PrecioUnitario, 4) <> p Then
                Throw New InvalidOperationException(
                    "A una empresa hermana se le vende al costo: el precio no se cambia (articulo " _
                    & CStr(l.ArticuloId) & ").")
            End If
            ' List, quoted and base prices all become the cost and discounts are cleared, so the
            ' line keeps no list price or discount.
            l.PrecioUnitario = p
            l.PrecioListaCotizado = p
            l.PrecioListaBase = p
            l.DescuentoPct = 0
            l.DescuentoImporteExplicito = Nothing
            l.PrecioOrigen = OrigenCostoHermana
            tocadas += 1
        Next
        Return tocadas
    End Function

End Module
