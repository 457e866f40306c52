' Reconciles a company's warehouse stock against an ABA stock snapshot and, when asked, posts the
' adjustment documents that bring stock to the snapshot. CuadrarExistenciasConFotoAba first
' normalizes the snapshot into a warehouse-to-article map. It then reads warehouses, articles and
' current stock over one connection, and Acumular turns each difference into an entry or exit line
' and adds to the shared result counters. Only after that connection closes are the documents
' posted through InventarioPos.RegistrarMovimiento, each keyed by IntentoDe. ContarResiduales then
' rereads stock to count rows still off.
Imports Npgsql

''' <summary>
''' Cuadre operacional de existencias contra una foto de existencias de ABA.
''' Aqui se cuadra contra la foto y se asientan los ajustes de entrada y salida.
''' </summary>
Public Module CuadreExistenciasAbaPos

    ''' <summary>
    ''' One snapshot row as received; codes are trimmed and matched case-insensitively later, so
    ''' their casing does not matter.
    ''' </summary>
    Public Class FilaFotoExistenciaDTO
        Public Property CodigoArticulo As String = ""
        Public Property AlmacenCodigo As String = ""
        Public Property Existencia As Decimal
    End Class

    ''' <summary>
    ''' One adjusted row, kept so the largest differences by value can be reported; Valor is signed,
    ''' positive for an entry and negative for an exit.
    ''' </summary>
    Public Class DiferenciaCuadreDTO
        Public Property Almacen As String = ""
        Public Property Codigo As String = ""
        Public Property Descripcion As String = ""
        Public Property Actual As Decimal
        Public Property Foto As Decimal
        Public Property Costo As Decimal
        Public Property Valor As Decimal
    End Class

    ''' <summary>
    ''' Result of a run, filled the same way in preview and apply mode; DocumentosAsentados and
    ''' Residuales are only filled when applying.
    ''' </summary>
    Public Class ResultadoCuadreExistenciasDTO
        Public Property Aplicado As Boolean
        Public Property Almacenes As Integer
        Public Property AlmacenesEnFotoSinAlmacenTeltarel As New List(Of String)
        Public Property Articulos As Integer
        Public Property Diferencias As Integer
        Public Property Entradas As Integer
        Public Property Salidas As Integer
        Public Property ValorEntradas As Decimal
        Public Property ValorSalidas As Decimal
        Public Property AusentesDeLaFoto As Integer
        Public Property AusentesConExistencia As Integer
        Public Property ValorAusentes As Decimal
        Public Property Residuales As Integer
        Public Property DocumentosAsentados As New List(Of Long)
        Public Property Mayores As New List(Of DiferenciaCuadreDTO)
        Public Property Advertencias As New List(Of String)
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>
    ''' Quantities whose difference is below this are treated as equal, both when planning
    ''' adjustments and when counting residuals.
    ''' </summary>
    Private Const Tolerancia As Decimal = 0.0005D

    Public Function CuadrarExistenciasConFotoAba(empresaId As Integer, usuarioId As Integer,
            filas As IEnumerable(Of FilaFotoExistenciaDTO), aplicar As Boolean,
            ceroAusentes As Boolean, corridaId As String) As ResultadoCuadreExistenciasDTO
        ' Aplicado records what was requested, even when the run returns early without doing
        ' anything.
        Dim r As New ResultadoCuadreExistenciasDTO With {.Aplicado = aplicar}
        If filas Is Nothing Then Throw New InvalidOperationException("La foto de ABA viene vacia.")
        If usuarioId <= 0 Then Throw New InvalidOperationException("El cuadre necesita un usuario a quien atribuir los ajustes.")

        '-- Foto normalizada: almacen -> articulo -> existencia.
        Dim foto As New Dictionary(Of String, Dictionary(Of String, Decimal))(StringComparer.OrdinalIgnoreCase)
        For Each f In filas
            Dim alm As String = f.AlmacenCodigo.Trim()
            Dim art As String = f.CodigoArticulo.Trim()
            ' Rows with a blank warehouse or article code are dropped rather than rejected.
            If alm = "" OrElse art = "" Then Continue For
            If Not foto.ContainsKey(alm) Then foto(alm) = New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
            ' Repeated warehouse/article pairs are summed and negative quantities count as zero,
            ' so rows of 3 and -1 and 2.5 for the same pair give 5.5.
            foto(alm)(art) = If(foto(alm).ContainsKey(art), foto(alm)(art), 0D) + Math.Round(Math.Max(0D, f.Existencia), 6)
        Next
        ' An empty normalized snapshot returns before any database access, so nothing can be
        ' zeroed out by mistake.
        If foto.Count = 0 Then
            r.Mensaje = "La foto de ABA no trae existencias: no se hace nada."
            Return r
        End If

        ' The same concept text, stamped with the run time, labels every document and every line
        ' of this run.
        Dim concepto = "Cuadre de existencias contra la foto de ABA (" &
                       Date.Now.ToString(FormatoPos.FormatoFechaHora) & ")"
        '-- Por almacen: entradas y salidas de ajuste, una por tipo.
        Dim movs As New List(Of (Almacen As Integer, Sucursal As Integer, Codigo As String,
                                 entradas As List(Of LineaMovimientoInventarioDTO),
                                 salidas As List(Of LineaMovimientoInventarioDTO)))

        ' All reads share this connection, which is closed before anything is posted, so preview
        ' and apply compute the same plan from the same data.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()

            '-- Almacenes de la empresa (por codigo de catalogo).
            Dim alms As New List(Of (Id As Integer, Sucursal As Integer, Codigo As String))
            Using cmd As New NpgsqlCommand("SELECT a.id, a.sucursal_id, a.codigo::text FROM cat_almacenes a JOIN sis_sucursales s ON s.id = a.sucursal_id WHERE s.empresa_id = @e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read() : alms.Add((rd.GetInt32(0), rd.GetInt32(1), rd.GetString(2).Trim())) : End While
                End Using
            End Using

            '-- Pase ciego: almacenes de la foto que la empresa no tiene.
            For Each alm In foto.Keys
                ' Compared case-insensitively to match the snapshot dictionary's comparer;
                ' unmatched warehouses are only reported, never adjusted.
                If Not alms.Any(Function(a) String.Equals(a.Codigo, alm, StringComparison.OrdinalIgnoreCase)) Then
                    r.AlmacenesEnFotoSinAlmacenTeltarel.Add(alm)
                End If
            Next
            If r.AlmacenesEnFotoSinAlmacenTeltarel.Count > 0 Then
                r.Advertencias.Add("Almacenes de la foto que la empresa no tiene (no se cuadran): " & String.Join(", ", r.AlmacenesEnFotoSinAlmacenTeltarel) & ".")
            End If

            '-- Articulos de la empresa.
            Dim arts As New Dictionary(Of String, (Id As Integer, Nombre As String, Costo As Decimal))(StringComparer.OrdinalIgnoreCase)
            ' The name falls back from a non-empty short name to the description and then to an
            ' empty string; a missing average cost reads as 0.
            Using cmd As New NpgsqlCommand("SELECT id, codigo::text, COALESCE(NULLIF(nombre_corto,''), descripcion, ''), COALESCE(costo_promedio, 0) FROM cat_articulos WHERE empresa_id = @e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read() : arts(rd.GetString(1).Trim()) = (rd.GetInt32(0), rd.GetString(2), rd.GetDecimal(3)) : End While
                End Using
            End Using
            r.Articulos = arts.Count
            '-- Codigo actual de cada articulo, por id.
            Dim porIdActual As Dictionary(Of Integer, String) = arts.ToDictionary(Function(kv) kv.Value.Id, Function(kv) kv.Key)

            Dim mayores As New List(Of DiferenciaCuadreDTO)
            For Each alm In alms
                ' Company warehouses absent from the snapshot are left untouched.
                If Not foto.ContainsKey(alm.Codigo) Then Continue For
                r.Almacenes += 1
                Dim fotoAlm = foto(alm.Codigo)

                '-- Existencia actual de este almacen.
                Dim actual As New Dictionary(Of Integer, Decimal)
                Using cmd As New NpgsqlCommand("SELECT articulo_id, existencia FROM cat_existencias_articulo WHERE almacen_id = @a", cn)
                    cmd.Parameters.AddWithValue("@a", alm.Id)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read() : actual(rd.GetInt32(0)) = rd.GetDecimal(1) : End While
                    End Using
                End Using

                Dim entradas As New List(Of LineaMovimientoInventarioDTO)
                Dim salidas As New List(Of LineaMovimientoInventarioDTO)

                '-- Articulos que trae la foto.
                For Each ar In fotoAlm
                    ' Snapshot articles unknown to the company catalog are skipped silently and
                    ' appear in no counter.
                    If Not arts.ContainsKey(ar.Key) Then Continue For
                    Dim art = arts(ar.Key)
                    ' An article with no stock row in this warehouse counts as 0 on hand.
                    Dim existActual = If(actual.ContainsKey(art.Id), actual(art.Id), 0D)
                    Acumular(alm.Codigo, ar.Key, art, existActual, ar.Value, concepto, entradas, salidas, mayores, r)
                Next
                '-- Pase ciego: existencia en TELTAREL que la foto no trae.
                For Each ex In actual
                    ' Stock rows whose article is not in this company's catalog yield no code and
                    ' are skipped, as are articles the snapshot does list.
                    Dim codActual = If(porIdActual.ContainsKey(ex.Key), porIdActual(ex.Key), Nothing)
                    If codActual Is Nothing OrElse fotoAlm.ContainsKey(codActual) Then Continue For
                    ' Near-zero stock is not treated as a missing row.
                    If Math.Abs(ex.Value) < Tolerancia Then Continue For
                    Dim art = arts(codActual)
                    r.AusentesDeLaFoto += 1
                    r.AusentesConExistencia += 1
                    r.ValorAusentes += Math.Round(ex.Value * art.Costo, 2)
                    ' A target of 0 normally produces an exit, but negative stock, say -3,
                    ' produces an entry of 3.
                    If ceroAusentes Then Acumular(alm.Codigo, codActual, art, ex.Value, 0D, concepto, entradas, salidas, mayores, r)
                Next

                ' Warehouses with nothing to adjust produce no documents.
                If entradas.Count > 0 OrElse salidas.Count > 0 Then movs.Add((alm.Id, alm.Sucursal, alm.Codigo, entradas, salidas))
            Next

            ' Keeps the 25 differences with the largest absolute value, so large exits rank
            ' alongside large entries.
            r.Mayores = mayores.OrderByDescending(Function(d) Math.Abs(d.Valor)).Take(25).ToList()
        End Using

        r.Diferencias = r.Entradas + r.Salidas

        ' Absent rows are counted whether or not they were zeroed, so this warning only applies
        ' when they were left as they are.
        If Not ceroAusentes AndAlso r.AusentesConExistencia > 0 Then
            r.Advertencias.Add(r.AusentesConExistencia & " renglon(es) con existencia en TELTAREL que la foto no trae NO se tocaron (valor aprox. " & r.ValorAusentes.ToString("N2") & ").")
        End If

        ' Preview stops here with every counter already filled, having written nothing.
        If Not aplicar Then
            r.Mensaje = "VISTA PREVIA, no se escribio nada. " & Resumen(r)
            Return r
        End If

        For Each mv In movs
            If mv.entradas.Count > 0 Then
                ' Entries and exits for a warehouse go to separate documents, IE0201 and IS0201,
                ' each with its own key from IntentoDe.
                r.DocumentosAsentados.Add(InventarioPos.RegistrarMovimiento("IE0201", mv.Sucursal, mv.Almacen, usuarioId, mv.entradas, concepto, True, Nothing,
                    IntentoDe(corridaId, mv.Codigo, "E")))
            End If
            If mv.salidas.Count > 0 Then
                r.DocumentosAsentados.Add(InventarioPos.RegistrarMovimiento("IS0201", mv.Sucursal, mv.Almacen, usuarioId, mv.salidas, concepto, True, Nothing,
                    IntentoDe(corridaId, mv.Codigo, "S")))
            End If
        Next

        '-- Verificacion: si una venta entro MIENTRAS asentabamos, despues del
        '   ajuste vuelve a haber diferencia contra la foto.
        r.Residuales = ContarResiduales(empresaId, foto, ceroAusentes)
        ' A residual means stock changed after the plan was read; the run itself does not loop to
        ' correct it.
        If r.Residuales > 0 Then
            r.Advertencias.Add(r.Residuales & " renglon(es) quedaron con diferencia despues del ajuste (una venta entro mientras se asentaba): volver a correr el cuadre las lleva a la foto.")
        End If
        r.Mensaje = "Aplicado. " & Resumen(r) & " Verificacion: " & r.Residuales & " residual(es)."
        Return r
    End Function

    '-- Lleva una existencia actual a la objetivo y registra el renglon de
    '   ajuste correspondiente (entrada si falta, salida si sobra).
    Private Sub Acumular(almacen As String, codigo As String, art As (Id As Integer, Nombre As String, Costo As Decimal),
                         actual As Decimal, objetivo As Decimal, concepto As String,
                         entradas As List(Of LineaMovimientoInventarioDTO),
                         salidas As List(Of LineaMovimientoInventarioDTO),
                         mayores As List(Of DiferenciaCuadreDTO), r As ResultadoCuadreExistenciasDTO)
        ' Delta is target minus current: positive means stock is missing and becomes an entry,
        ' negative means surplus and becomes an exit.
        Dim delta = Math.Round(objetivo - actual, 6)
        If Math.Abs(delta) < Tolerancia Then Return
        ' A negative average cost is valued as 0.
        Dim costo = Math.Max(0D, art.Costo)
        ' The line carries the absolute quantity, so the document type alone gives the direction.
        Dim linea As New LineaMovimientoInventarioDTO With {
            .ArticuloId = art.Id, .Cantidad = Math.Abs(delta), .CostoUnitario = costo, .Descripcion = concepto}
        ' Current 10, target 7.5 and cost 12 give delta -2.5, a 2.5 exit line and valor -30.
        Dim valor = Math.Round(delta * costo, 2)
        If delta > 0 Then
            entradas.Add(linea) : r.Entradas += 1 : r.ValorEntradas += valor
        Else
            ' Subtracting the negative valor keeps ValorSalidas positive: the -30 above adds 30.
            salidas.Add(linea) : r.Salidas += 1 : r.ValorSalidas -= valor
        End If
        mayores.Add(New DiferenciaCuadreDTO With {.Almacen = almacen, .Codigo = codigo, .Descripcion = art.Nombre,
                                                  .Actual = actual, .Foto = objetivo, .Costo = costo, .Valor = valor})
    End Sub

    ''' <summary>
    ''' Builds the summary shared by the preview and applied messages, with amounts formatted to two
    ''' decimals.
    ''' </summary>
    Private Function Resumen(r As ResultadoCuadreExistenciasDTO) As String
        Return r.Almacenes & " almacen(es), " & r.Diferencias & " renglon(es) con diferencia (" &
               r.Entradas & " entrada(s) por ajuste por " & r.ValorEntradas.ToString("N2") & ", " &
               r.Salidas & " salida(s) por ajuste por " & r.ValorSalidas.ToString("N2") & ", al costo promedio vigente)."
    End Function

    '-- Renglones de la foto que hoy (ya asentado) siguen en diferencia contra
    '   ella, con la misma regla del cuadre.
    Private Function ContarResiduales(empresaId As Integer, foto As Dictionary(Of String, Dictionary(Of String, Decimal)), ceroAusentes As Boolean) As Integer
        Dim n = 0
        ' A fresh connection is opened so the posted documents are read back.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("
                SELECT al.codigo::text, a.codigo::text, e.existencia
                  FROM cat_existencias_articulo e
                  JOIN cat_almacenes al ON al.id = e.almacen_id
                  JOIN sis_sucursales s ON s.id = al.sucursal_id
                  JOIN cat_articulos a ON a.id = e.articulo_id
                 WHERE s.empresa_id = @e AND a.empresa_id = @e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim alm = rd.GetString(0).Trim()
                        ' Only warehouses present in the snapshot are checked, matched by code as
                        ' in the main pass.
                        If Not foto.ContainsKey(alm) Then Continue While
                        Dim art = rd.GetString(1).Trim()
                        Dim objetivo As Decimal
                        If foto(alm).ContainsKey(art) Then
                            objetivo = foto(alm)(art)
                        ElseIf ceroAusentes Then
                            objetivo = 0
                        Else
                            Continue While
                        End If
                        ' Uses the same six-decimal rounding and tolerance as Acumular, so a row
                        ' left alone by the plan is not counted.
                        If Math.Abs(Math.Round(objetivo - rd.GetDecimal(2), 6)) >= Tolerancia Then n += 1
                    End While
                End Using
            End Using
        End Using
        Return n
    End Function

    '-- GUID estable por corrida, almacen y tipo para que reintentar el mismo
    '   almacen no duplique el documento de ajuste.
    Private Function IntentoDe(corridaId As String, almacen As String, tipo As String) As String
        ' Corrida, warehouse code and type go into the hashed text, so the same three values
        ' always give the same key, while changing any one gives a different key.
        Dim bytes = Net48Compat.MD5HashData(
            System.Text.Encoding.UTF8.GetBytes("cuadre-aba|" & corridaId & "|" & almacen & "|" & tipo))
        ' New Guid needs exactly 16 bytes, which the hash supplies; the GUID is only an identifier
        ' and carries no random part.
        Return New Guid(bytes).ToString()
    End Function

End Module
