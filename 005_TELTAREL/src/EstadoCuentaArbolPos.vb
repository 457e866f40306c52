''' <summary>
''' Builds the flat, tree-shaped table for one customer or supplier. It loads the entity's account
''' documents and their recorded applications from PostgreSQL and hangs each applied document under
''' the document it was applied against, falling back to the document's reference id when no
''' application links them. It then sorts each node's children newest first and walks down from
''' every parentless root, writing one row per visit. The `docs` and `lista` collections and the
''' filter values are shared by the recursive lambdas. Amount and text filters keep whole branches
''' that contain a match, while the date filters, the balance filter and the root cap act only on
''' roots.
''' </summary>
Public Module EstadoCuentaArbolPos

    ''' <summary>
    ''' Counted after every root filter has run. Once 1000 roots are painted, any further matching
    ''' roots are left out without notice.
    ''' </summary>
    Private Const TopeRaices As Integer = 1000

    ''' <summary>
    ''' Holds one row of `ven_documentos` together with its tree links. `Hijos` is filled first from
    ''' applications and then from reference ids. `TienePadre` removes the document from the root
    ''' list.
    ''' </summary>
    Private Class Doc
        Public Id As Long
        Public Codigo As String
        Public Tipo As String
        Public Naturaleza As String
        Public Folio As String
        Public FolioNumero As Long
        Public Fecha As Date
        Public Usuario As String
        Public Total As Decimal
        Public Saldo As Decimal
        Public Estatus As String
        Public ReferenciaId As Long
        Public AfectaInventario As Boolean
        Public Concepto As String
        Public Hijos As New List(Of Hijo)
        Public TienePadre As Boolean
    End Class

    ''' <summary>
    ''' Represents the edge to a child document. `Aplicado`, `EsAplicacion` and the application date
    ''' and user are set only for edges read from the applications table. Edges inferred from a
    ''' reference id keep `EsAplicacion` False and `Aplicado` 0.
    ''' </summary>
    Private Class Hijo
        Public Doc As Doc
        Public Aplicado As Decimal
        Public EsAplicacion As Boolean
        Public AplicacionFecha As Date
        Public AplicacionUsuario As String
    End Class

    ''' <summary>Un DataTable jerarquico para el panel Arbol de la pestaña Estado de cuenta.
    ''' Cada documento es un nodo; cada recibo que se le aplica es un hijo, y ese hijo es a la vez un
    ''' eje propio si a su vez tiene hijos. La jerarquia se forma con las aplicaciones y, por
    ''' seguridad, con ven_documentos.documento_referencia_id cuando la aplicacion falta del libro. La
    ''' busqueda por monto o texto conserva a los ancestros de lo que coincide para no romper la via; las
    ''' fechas filtran las raices. El DataTable trae nodo / padre / nivel / documento_id / cargo_id / tipo /
    ''' codigo / folio / folio_numero / fecha / usuario / concepto / total / aplicado / saldo / estatus /
    ''' dependientes / accion / desaplicar / papel.</summary>
    Public Function Obtener(familia As FamiliaCobranza, entidadId As Integer, soloConSaldo As Boolean,
                            desde As Date?, hasta As Date?, montoDesde As Decimal?, montoHasta As Decimal?,
                            texto As String) As DataTable

        ' Every family other than `Cliente` takes the supplier branch. These values choose the
        ' entity column and the document codes that later decide `accion` and `desaplicar`.
        Dim box = (familia = FamiliaCobranza.Cliente)
        Dim campoEntidad = If(box, "cliente_id", "proveedor_id")
        Dim apl = If(box, New String() {"DE0201", "DE0401", "DE0501"}, CxPPos.CodigosCargoProveedorCancelable)
        Dim cargoRef = If(box, "DE0101", "AS0101")
        Dim anticipoRef = If(box, "DE0102", "AS0102")

        ' `docs` gives lookup by id. `lista` keeps the query order (newest date, then highest id),
        ' and that order becomes the order of the roots.
        Dim docs As New Dictionary(Of Long, Doc)
        Dim lista As New List(Of Doc)
        Dim aplicaciones As New List(Of (PagoId As Long, CargoId As Long, Aplicado As Decimal, Fecha As Date, Usuario As String))

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The reader works by position, so `FragmentoSql` must add exactly one column, read as
            ' the folio string at index 4, with `d.folio` read as a number at 5. `COALESCE` turns
            ' a missing user, reference or observation into '' or 0, and a reference of 0 means
            ' the document has none.
            Using cmd As New Npgsql.NpgsqlCommand("SELECT d.id, td.codigo, td.nombre, td.naturaleza, " & FolioDocumento.FragmentoSql("d") & ", d.folio," & vbLf &
                        "       d.fecha, COALESCE(u.nombre, u.usuario::text, ''), d.total, d.saldo, d.estatus, COALESCE(d.documento_referencia_id,0)," & vbLf &
                        "       td.afecta_inventario, COALESCE(d.observaciones,'')" & vbLf &
                        "  FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id" & vbLf &
                        "  LEFT JOIN sis_usuarios u ON u.id = d.usuario_id" & vbLf &
                        " WHERE td.afecta_cxc_cxp = true AND d." & campoEntidad & " = @e" & vbLf &
                        " ORDER BY d.fecha DESC, d.id DESC", cn)
                cmd.Parameters.AddWithValue("@e", entidadId)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        Dim d As New Doc With {
                            .Id = dr.GetInt64(0),
                            .Codigo = dr.GetString(1),
                            .Tipo = dr.GetString(2),
                            .Naturaleza = dr.GetString(3),
                            .Folio = dr.GetString(4),
                            .FolioNumero = dr.GetInt64(5),
                            .Fecha = dr.GetDateTime(6),
                            .Usuario = dr.GetString(7),
                            .Total = dr.GetDecimal(8),
                            .Saldo = dr.GetDecimal(9),
                            .Estatus = dr.GetString(10),
                            .ReferenciaId = dr.GetInt64(11),
                            .AfectaInventario = dr.GetBoolean(12),
                            .Concepto = dr.GetString(13)
                        }
                        docs(d.Id) = d
                        lista.Add(d)
                    End While
                End Using
            End Using
            ' Skips the second round trip when the entity has no documents.
            If lista.Count > 0 Then
                ' Takes applications where either side belongs to the entity. Those whose other
                ' side was not loaded are dropped in the linking loop.
                Using cmd As New Npgsql.NpgsqlCommand("SELECT ap.documento_pago_id, ap.documento_cargo_id, ap.importe_aplicado, ap.fecha, COALESCE(u.nombre, u.usuario::text, '')" & vbLf &
                        "  FROM cob_documentos_aplicaciones ap LEFT JOIN sis_usuarios u ON u.id = ap.usuario_id" & vbLf &
                        " WHERE ap.familia = @f AND (ap.documento_pago_id = ANY(@ids) OR ap.documento_cargo_id = ANY(@ids))", cn)
                    cmd.Parameters.AddWithValue("@f", If(box, "CXC", "CXP"))
                    cmd.Parameters.AddWithValue("@ids", lista.Select(Function(x) x.Id).ToArray())
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            aplicaciones.Add((dr.GetInt64(0), dr.GetInt64(1), dr.GetDecimal(2), dr.GetDateTime(3), dr.GetString(4)))
                        End While
                    End Using
                End Using
            End If
        End Using

        ' Cada relacion padre/hijo la cuelga el documento que SE APLICA contra el recibo (eje propio), con
        ' el monto que le aplico. Si el libro ya tiene la aplicacion se usa; si no, se infiere del
        ' cargo-pago dueno de su documento_referencia_id. Un mismo par se liga una sola vez.
        Dim relaciones As New HashSet(Of String)
        ' In an application edge the paying document becomes a child of the charged one.
        ' Self-applications and pairs with a side outside `docs` are ignored. The pair is then
        ' recorded as a key such as "57>12" (payment>charge).
        For Each ap In aplicaciones
            If docs.ContainsKey(ap.PagoId) AndAlso docs.ContainsKey(ap.CargoId) AndAlso ap.PagoId <> ap.CargoId Then
                docs(ap.CargoId).Hijos.Add(New Hijo With {.Doc = docs(ap.PagoId), .Aplicado = ap.Aplicado, .EsAplicacion = True, .AplicacionFecha = ap.Fecha, .AplicacionUsuario = ap.Usuario})
                docs(ap.PagoId).TienePadre = True
                relaciones.Add(ap.PagoId & ">" & ap.CargoId)
            End If
        Next
        ' Fallback link that hangs a document under the one it references. It is skipped only when
        ' an application already joins the same pair in that direction. For example, document 57
        ' with reference 12 is skipped if "57>12" exists, but is still linked if only "12>57" was
        ' recorded.
        For Each cargo In lista
            If cargo.ReferenciaId > 0 AndAlso cargo.ReferenciaId <> cargo.Id AndAlso docs.ContainsKey(cargo.ReferenciaId) AndAlso Not relaciones.Contains(cargo.Id & ">" & cargo.ReferenciaId) Then
                docs(cargo.ReferenciaId).Hijos.Add(New Hijo With {.Doc = cargo})
                cargo.TienePadre = True
            End If
        Next

        ' Orders children by newest date first, breaking ties with the higher id first, which
        ' matches the root order.
        For Each d In lista
            d.Hijos.Sort(Function(a, b) If(b.Doc.Fecha = a.Doc.Fecha, b.Doc.Id.CompareTo(a.Doc.Id), b.Doc.Fecha.CompareTo(a.Doc.Fecha)))
        Next

        ' Column order must match the value order in `Rows.Add` inside `pintar`.
        Dim borrador As New DataTable()
        borrador.Columns.Add("nodo", GetType(String))
        borrador.Columns.Add("padre", GetType(String))
        borrador.Columns.Add("nivel", GetType(Integer))
        borrador.Columns.Add("documento_id", GetType(Long))
        borrador.Columns.Add("cargo_id", GetType(Long))
        borrador.Columns.Add("tipo", GetType(String))
        borrador.Columns.Add("codigo", GetType(String))
        borrador.Columns.Add("folio", GetType(String))
        borrador.Columns.Add("folio_numero", GetType(Long))
        borrador.Columns.Add("fecha", GetType(Date))
        borrador.Columns.Add("usuario", GetType(String))
        borrador.Columns.Add("concepto", GetType(String))
        borrador.Columns.Add("total", GetType(Decimal))
        borrador.Columns.Add("aplicado", GetType(Decimal))
        borrador.Columns.Add("saldo", GetType(Decimal))
        borrador.Columns.Add("estatus", GetType(String))
        borrador.Columns.Add("dependientes", GetType(Integer))
        borrador.Columns.Add("accion", GetType(String))
        borrador.Columns.Add("desaplicar", GetType(String))
        borrador.Columns.Add("papel", GetType(String))

        Dim tb = (If(texto, "")).Trim()
        Dim filtrarMontos = montoDesde.HasValue OrElse montoHasta.HasValue
        ' Any amount filter also turns on branch pruning, even when the text box is empty.
        Dim filtrarTexto = filtrarMontos OrElse tb <> ""

        ' The amount test passes if the document total, or the applied amount on an application
        ' edge, lies within the bounds widened by 0.005. With `montoDesde` 100, a total of 99.996
        ' passes and 99.99 fails. The text test is a case-insensitive substring search over folio,
        ' type, concept and user joined with spaces.
        Dim coincideConsulta As Func(Of Doc, Hijo, Boolean) = Function(d, h)
                                                                   If filtrarMontos Then
                                                                       Dim ok = False
                                                                       For Each valor In New Decimal() {d.Total, If(h IsNot Nothing AndAlso h.EsAplicacion, h.Aplicado, d.Total)}
                                                                           If montoDesde.HasValue AndAlso valor < montoDesde.Value - 0.005D Then Continue For
                                                                           If montoHasta.HasValue AndAlso valor > montoHasta.Value + 0.005D Then Continue For
                                                                           ok = True
                                                                       Next
                                                                       If Not ok Then Return False
                                                                   End If
                                                                   If tb <> "" AndAlso (d.Folio & " " & d.Tipo & " " & d.Concepto & " " & d.Usuario).IndexOf(tb, StringComparison.OrdinalIgnoreCase) < 0 Then Return False
                                                                   Return True
                                                               End Function

        Dim hayEnLaRama As Func(Of Doc, Hijo, HashSet(Of Long), Boolean) = Nothing
        ' Runs a depth-first search that stops at the first match. `camino` holds the ids on the
        ' current path so that a cycle made by mixed application and reference links returns False
        ' instead of recursing forever. The `Finally` block restores `camino` for the caller.
        hayEnLaRama = Function(d, h, camino)
                          If coincideConsulta(d, h) Then Return True
                          If Not camino.Add(d.Id) Then Return False
                          Try
                              For Each hh In d.Hijos
                                  If hayEnLaRama(hh.Doc, hh, camino) Then Return True
                              Next
                          Finally
                              camino.Remove(d.Id)
                          End Try
                          Return False
                      End Function

        Dim pintar As Action(Of Doc, Hijo, Long, String, Integer, HashSet(Of Long)) = Nothing
        ' Writes the node's row and then recurses into its children. `nodo` is the path of ids,
        ' for example "/12/57", so a document reached under two parents gets two distinct keys.
        ' `padre` carries the parent's path and is "" for roots.
        pintar = Sub(d, h, padreDocId, nodoPadre, nivel, camino)
                     Dim esAplicacion = (h IsNot Nothing AndAlso h.EsAplicacion)
                     Dim nodo = nodoPadre & "/" & d.Id

                     ' Counts the direct children whose status is not CANCELADO, whatever kind of
                     ' edge links them.
                     Dim dependientes = d.Hijos.Where(Function(x) x.Doc.Estatus <> "CANCELADO").Count()
                     Dim accion = ""
                     Dim desaplicar = ""
                     ' Cancelled documents get no action. Otherwise the main charge code wins
                     ' first, then the application codes, then any charge that affects inventory.
                     If d.Estatus <> "CANCELADO" Then
                         If String.Equals(d.Codigo, cargoRef, StringComparison.OrdinalIgnoreCase) Then
                             accion = If(box, "COBRO", "PAGO")
                         ElseIf apl.Contains(d.Codigo, StringComparer.OrdinalIgnoreCase) Then
                             accion = "CARGO"
                         ElseIf d.Naturaleza = "CARGO" AndAlso d.AfectaInventario Then
                             accion = If(box, "VENTA", "COMPRA")
                         End If
                         ' Offering to unapply makes sense only on rows reached through an
                         ' application edge, and only for the payment or advance codes.
                         If esAplicacion Then
                             If String.Equals(d.Codigo, cargoRef, StringComparison.OrdinalIgnoreCase) Then
                                 desaplicar = "COBRO"
                             ElseIf String.Equals(d.Codigo, anticipoRef, StringComparison.OrdinalIgnoreCase) Then
                                 desaplicar = "ANTICIPO"
                             End If
                         End If
                     End If
                     ' `cargo_id` names the parent only for application edges; for other rows it
                     ' is 0.
                     Dim cargoId = If(esAplicacion, padreDocId, 0L)
                     ' `aplicado` is the edge amount, or 0 when the row did not come from an
                     ' application. `papel` is DOCUMENTO for charges that affect inventory and
                     ' RECIBO for everything else.
                     borrador.Rows.Add(nodo, nodoPadre, nivel, d.Id, cargoId, d.Tipo, d.Codigo, d.Folio, d.FolioNumero, d.Fecha, d.Usuario, d.Concepto, d.Total, If(esAplicacion, h.Aplicado, 0D), d.Saldo, d.Estatus, dependientes, accion, desaplicar, If(d.Naturaleza = "CARGO" AndAlso d.AfectaInventario, "DOCUMENTO", "RECIBO"))
                     ' A document already on the path still gets its row, but its children are not
                     ' expanded, so a cycle shows one repeated node and then stops.
                     If camino.Add(d.Id) Then
                         Try
                             For Each hh In d.Hijos
                                 ' With filters active, a child is painted only if its branch
                                 ' holds a match. Each search gets its own copy of the path, so
                                 ' the ancestors already count as visited.
                                 If Not filtrarTexto OrElse hayEnLaRama(hh.Doc, hh, New HashSet(Of Long)(camino)) Then
                                     pintar(hh.Doc, hh, d.Id, nodo, nivel + 1, camino)
                                 End If
                             Next
                         Finally
                             camino.Remove(d.Id)
                         End Try
                     End If
                 End Sub

        Dim totalRaices = 0
        ' Roots are parentless documents taken in `lista` order. With `soloConSaldo`, only
        ' non-cancelled charges with a positive balance stay. Both date limits compare whole days
        ' and include their end dates.
        For Each d In lista
            If d.TienePadre Then Continue For
            If soloConSaldo AndAlso (d.Estatus = "CANCELADO" OrElse d.Saldo <= 0D OrElse d.Naturaleza <> "CARGO") Then Continue For
            If desde.HasValue AndAlso d.Fecha.Date < desde.Value.Date Then Continue For
            If hasta.HasValue AndAlso d.Fecha.Date > hasta.Value.Date Then Continue For
            ' Passing `Nothing` as the edge means the amount filter checks only the root's own
            ' total.
            If filtrarTexto AndAlso Not hayEnLaRama(d, Nothing, New HashSet(Of Long)) Then Continue For
            If totalRaices >= TopeRaices Then Exit For
            totalRaices += 1
            pintar(d, Nothing, 0, "", 0, New HashSet(Of Long))
        Next
        Return borrador
    End Function

End Module
