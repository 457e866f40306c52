' Reads and maintains the catalog of document types in the ven_tipos_documento table, along with
' each type's accounting template lines and its folio counters, using Npgsql against PostgreSQL.
' Every routine opens its own connection from Conexion.ObtenerConexion and disposes it on return,
' so the routines share no state and can be called in any order. The read routines feed combos,
' grids and a detail view, and SugerirClave proposes the next free key without writing anything.
' GuardarTipoDocumento first refuses behaviour changes on a type that already has documents, then
' inserts or updates the row, and for a new type opens a general folio in each active branch on
' the same connection.
Imports Npgsql

Public Module TiposDocumentoPos

    ''' <summary>
    ''' Result of SugerirClave: Clave is the text returned by TiposDocumento.ArmarClave, Proceso and
    ''' Variante are the numbers checked to lie within 1–99, and Explicacion is a message that says
    ''' whether an existing process was reused or a new one was opened.
    ''' </summary>
    Public Class SugerenciaClaveDTO
        Public Property Clave As String
        Public Property Proceso As Integer
        Public Property Variante As Integer
        Public Property Explicacion As String
    End Class

    ''' <summary>
    ''' Returns codigo plus a display label of the form "name (orden N)" for the active types of one
    ''' business process, sorted by orden_proceso; the table is empty when the process has no active
    ''' types.
    ''' </summary>
    Public Function ObtenerTiposPorProcesoNegocio(procesoNegocio As String) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT codigo, CONCAT(nombre,' (orden ',orden_proceso,')') etiqueta FROM ven_tipos_documento WHERE proceso_negocio=@p AND activo=true ORDER BY orden_proceso", cn)
                da.SelectCommand.Parameters.AddWithValue("@p", procesoNegocio)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Tipos vigentes para una venta POS: el ticket de mostrador (VS0202) o el ciclo base (VS0201 + tipos del proceso VENTA_CICLO).</summary>
    Public Function ObtenerTiposParaVenta(soloTicketMostrador As Boolean) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim sql As String
            If soloTicketMostrador Then
                ' The counter ticket branch yields no row when VS0202 is inactive, so callers may
                ' receive an empty table.
                sql = "SELECT id, codigo, nombre FROM ven_tipos_documento WHERE codigo='VS0202' AND activo=true"
            Else
                ' The CASE puts VS0201 first whatever its orden_proceso, then the active
                ' VENTA_CICLO types in process order.
                sql = "SELECT id, codigo, nombre FROM ven_tipos_documento WHERE activo=true AND (proceso_negocio='VENTA_CICLO' OR codigo='VS0201') ORDER BY CASE WHEN codigo='VS0201' THEN 0 ELSE 1 END, orden_proceso"
            End If
            Using da As New NpgsqlDataAdapter(sql, cn)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function


    ''' <summary>
    ''' Distinct non-null, non-empty genero values in alphabetical order, read into a list, for
    ''' filling a filter.
    ''' </summary>
    Public Function ObtenerGenerosDistintos() As List(Of String)
        Dim lista As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT DISTINCT genero FROM ven_tipos_documento WHERE genero IS NOT NULL AND genero <> '' ORDER BY genero", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read() : lista.Add(rd.GetString(0)) : End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>Modulos (categorias) de negocio que existen en el catalogo, para el filtro.</summary>
    Public Function ObtenerModulosDistintos() As List(Of String)
        ' Same pattern as ObtenerGenerosDistintos, applied to modulo_codigo.
        Dim lista As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT DISTINCT modulo_codigo FROM ven_tipos_documento WHERE modulo_codigo IS NOT NULL AND modulo_codigo <> '' ORDER BY modulo_codigo", cn)
                Using rd = cmd.ExecuteReader()
                    While rd.Read() : lista.Add(rd.GetString(0)) : End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Grid del catalogo de tipos documento. Filtra opcionalmente por genero, por modulo (codigo)
    ''' y por texto libre (clave / nombre / proceso).
    ''' </summary>
    Public Function ObtenerGrid(filtroGenero As String, Optional filtroModulo As String = "", Optional filtroTexto As String = "") As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The boolean flags come back as 'Si'/'No' text for display, so callers reading this
            ' grid must compare strings, not booleans. WHERE 1=1 lets each optional filter simply
            ' append " AND ...".
            Dim sql = "SELECT id, codigo, nombre, genero, naturaleza, modulo_codigo, " &
                      "CASE WHEN afecta_inventario=true THEN 'Si' ELSE 'No' END afecta_inventario, " &
                      "CASE WHEN afecta_caja=true THEN 'Si' ELSE 'No' END afecta_caja, " &
                      "CASE WHEN afecta_contabilidad=true THEN 'Si' ELSE 'No' END afecta_contabilidad, " &
                      "CASE WHEN afecta_cxc_cxp=true THEN 'Si' ELSE 'No' END afecta_cxc_cxp, " &
                      "CASE WHEN afecta_apartados=true THEN 'Si' ELSE 'No' END afecta_apartados, " &
                      "CASE WHEN requiere_documento_referencia=true THEN 'Si' ELSE 'No' END requiere_documento_referencia, " &
                      "CASE WHEN requiere_autorizacion=true THEN 'Si' ELSE 'No' END requiere_autorizacion, " &
                      "proceso_negocio, orden_proceso, CASE WHEN activo=true THEN 'Si' ELSE 'No' END activo " &
                      "FROM ven_tipos_documento WHERE 1=1"
            ' Empty genre or module skips that filter, and whitespace-only text skips the text
            ' filter; these tests must match the parameter tests below exactly, or the command
            ' ends up with a missing or unused parameter.
            If Not String.IsNullOrEmpty(filtroGenero) Then sql &= " AND genero=@genero"
            If Not String.IsNullOrEmpty(filtroModulo) Then sql &= " AND modulo_codigo=@modulo"
            If Not String.IsNullOrWhiteSpace(filtroTexto) Then sql &= " AND (codigo ILIKE @txt OR nombre ILIKE @txt OR COALESCE(proceso_negocio,'') ILIKE @txt)"
            ' COALESCE to 'zzz' sorts types without a module or process after the named ones;
            ' inside a process they follow orden_proceso and then codigo.
            sql &= " ORDER BY COALESCE(modulo_codigo,'zzz'), COALESCE(proceso_negocio,'zzz'), orden_proceso, codigo"
            Using da As New NpgsqlDataAdapter(sql, cn)
                If Not String.IsNullOrEmpty(filtroGenero) Then da.SelectCommand.Parameters.AddWithValue("@genero", filtroGenero)
                If Not String.IsNullOrEmpty(filtroModulo) Then da.SelectCommand.Parameters.AddWithValue("@modulo", filtroModulo)
                ' The text is trimmed and wrapped for a case-insensitive substring match: "  tras
                ' " becomes "%tras%" and matches code, name or process.
                If Not String.IsNullOrWhiteSpace(filtroTexto) Then da.SelectCommand.Parameters.AddWithValue("@txt", "%" & filtroTexto.Trim() & "%")
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Returns zero or one row with the same columns as the grid plus documentos, the number of
    ''' ven_documentos rows of this type, which is the same count GuardarTipoDocumento uses to
    ''' freeze a type's behaviour.
    ''' </summary>
    Public Function ObtenerPorId(tipoDocumentoId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT id, codigo, nombre, genero, naturaleza, modulo_codigo, " &
                "CASE WHEN afecta_inventario=true THEN 'Si' ELSE 'No' END afecta_inventario, " &
                "CASE WHEN afecta_caja=true THEN 'Si' ELSE 'No' END afecta_caja, " &
                "CASE WHEN afecta_contabilidad=true THEN 'Si' ELSE 'No' END afecta_contabilidad, " &
                "CASE WHEN afecta_cxc_cxp=true THEN 'Si' ELSE 'No' END afecta_cxc_cxp, " &
                "CASE WHEN afecta_apartados=true THEN 'Si' ELSE 'No' END afecta_apartados, " &
                "CASE WHEN requiere_documento_referencia=true THEN 'Si' ELSE 'No' END requiere_documento_referencia, " &
                "CASE WHEN requiere_autorizacion=true THEN 'Si' ELSE 'No' END requiere_autorizacion, " &
                "proceso_negocio, orden_proceso, CASE WHEN activo=true THEN 'Si' ELSE 'No' END activo, " &
                "(SELECT COUNT(*) FROM ven_documentos d WHERE d.tipo_documento_id=ven_tipos_documento.id) documentos " &
                "FROM ven_tipos_documento WHERE id=@id", cn)
                da.SelectCommand.Parameters.AddWithValue("@id", tipoDocumentoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Distinct non-empty process names in alphabetical order, the values that SugerirClave matches
    ''' against proceso_negocio.
    ''' </summary>
    Public Function ObtenerProcesosNegocioDistintos() As List(Of String)
        Dim lista As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT DISTINCT proceso_negocio FROM ven_tipos_documento WHERE proceso_negocio IS NOT NULL AND proceso_negocio <> '' ORDER BY proceso_negocio", cn)
                Using rd = cmd.ExecuteReader
                    While rd.Read
                        lista.Add(rd.GetString(0))
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Propone la clave EOPP del siguiente tipo de documento para el modulo y la direccion
    ''' (reglas de la guia de catalogos): si el proceso de negocio ya existe en letra+direccion,
    ''' REUSA su numero de proceso y toma la siguiente variante libre; si no, abre proceso NUEVO.
    ''' No crea nada: solo sugiere (una clave libre; la unicidad real la garantiza la BD).
    ''' </summary>
    Public Function SugerirClave(letraModulo As String, direccion As String, procesoNegocio As String) As SugerenciaClaveDTO
        If String.IsNullOrWhiteSpace(letraModulo) Then Throw New ArgumentException("Selecciona el modulo.")
        If String.IsNullOrWhiteSpace(direccion) Then Throw New ArgumentException("Selecciona la direccion del flujo.")
        ' Only the first character of the module counts, uppercased: " ven" gives "V".
        Dim letra = letraModulo.Trim().ToUpperInvariant().Substring(0, 1)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim proceso As Integer = 0, existiaProceso As Boolean = False
            If Not String.IsNullOrWhiteSpace(procesoNegocio) Then
                ' Keys only count when they match the six-character shape: module letter,
                ' direction letter, two-digit process, two-digit variant. citext makes the name
                ' match case-insensitive. When several process numbers carry the same name, MIN
                ' reuses the lowest. With no match, MIN returns NULL and proceso stays 0.
                Using cmd As New NpgsqlCommand("SELECT MIN(substring(codigo from 3 for 2)::int) FROM ven_tipos_documento WHERE substring(codigo from 1 for 1)=@l AND proceso_negocio=@p::citext AND codigo ~ '^[A-Z][A-Z][0-9]{4}$'", cn)
                    cmd.Parameters.AddWithValue("@l", letra)
                    cmd.Parameters.AddWithValue("@p", procesoNegocio.Trim())
                    Dim r = cmd.ExecuteScalar()
                    If r IsNot Nothing AndAlso Not IsDBNull(r) Then
                        proceso = Convert.ToInt32(r)
                        existiaProceso = True
                    End If
                End Using
            End If
            ' New process number is the highest one used by this letter plus one, in any
            ' direction; with V?01, V?02 and V?05 present it gives 6, and with none it gives 1.
            If proceso = 0 Then
                Using cmd As New NpgsqlCommand("SELECT COALESCE(MAX(substring(codigo from 3 for 2)::int), 0) + 1 FROM ven_tipos_documento WHERE substring(codigo from 1 for 1)=@l AND codigo ~ '^[A-Z][A-Z][0-9]{4}$'", cn)
                    cmd.Parameters.AddWithValue("@l", letra)
                    proceso = Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End If
            Dim var As Integer
            ' The variant is the highest variant plus one for this letter and process across every
            ' direction, since the second character is not filtered: with VE0301 and VS0303
            ' present, process 3 gets variant 4.
            Using cmd As New NpgsqlCommand("SELECT COALESCE(MAX(substring(codigo from 5 for 2)::int), 0) + 1 FROM ven_tipos_documento WHERE substring(codigo from 1 for 1)=@l AND substring(codigo from 3 for 2)=@pr AND codigo ~ '^[A-Z][A-Z][0-9]{4}$'", cn)
                cmd.Parameters.AddWithValue("@l", letra)
                cmd.Parameters.AddWithValue("@pr", proceso.ToString("00"))
                var = Convert.ToInt32(cmd.ExecuteScalar())
            End Using
            ' The limits are checked after the queries because MAX+1 can reach 100 when 99 is
            ' already taken, and 100 does not fit the two-digit field.
            If proceso > 99 Then Throw New InvalidOperationException("El modulo " & letra & " ya agoto sus 99 procesos.")
            If var > 99 Then Throw New InvalidOperationException("El proceso " & proceso.ToString("00") & " del modulo " & letra & " ya agoto sus 99 variantes.")
            ' direccion goes to ArmarClave as given; only the letter has been normalized here.
            Dim clave = TiposDocumento.ArmarClave(letra, direccion, proceso, var)
            Dim expl = If(existiaProceso,
                          "Reusa el proceso " & proceso.ToString("00") & " (ya existe con ese nombre) y toma la variante libre " & var.ToString("00") & ".",
                          "Proceso NUEVO " & proceso.ToString("00") & " en el modulo " & letra & ", variante " & var.ToString("00") & ".")
            Return New SugerenciaClaveDTO With {.Clave = clave, .Proceso = proceso, .Variante = var, .Explicacion = expl}
        End Using
    End Function

    ''' <summary>
    ''' Active template lines of a type in orden order, each with the code and name of its account;
    ''' the inner join drops any line whose account row is missing.
    ''' </summary>
    Public Function ObtenerPlantillaPoliza(tipoDocumentoId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT p.id, c.codigo, c.nombre, p.naturaleza, p.origen_monto, p.concepto, p.orden " &
                "FROM cat_tipos_documento_polizas p INNER JOIN tes_cuentas_contables c ON c.id = p.cuenta_contable_id " &
                "WHERE p.tipo_documento_id=@t AND p.activo=true ORDER BY p.orden", cn)
                da.SelectCommand.Parameters.AddWithValue("@t", tipoDocumentoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Inserts one active template line and returns its id as reported by
    ''' CompatibilidadPg.LastInsertedId.
    ''' </summary>
    Public Function AgregarLineaPoliza(dto As LineaPolizaGuardarDTO) As Integer
        Dim nuevoId As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("INSERT INTO cat_tipos_documento_polizas(tipo_documento_id,cuenta_contable_id,naturaleza,origen_monto,concepto,orden,activo) VALUES(@t, @c, @nat, @origen, @concepto, @orden, true)", cn)
                cmd.Parameters.AddWithValue("@t", dto.TipoDocumentoId)
                cmd.Parameters.AddWithValue("@c", dto.CuentaContableId)
                cmd.Parameters.AddWithValue("@nat", dto.Naturaleza)
                ' A blank amount origin is stored as TOTAL, and a Nothing concept is stored as
                ' NULL.
                cmd.Parameters.AddWithValue("@origen", If(String.IsNullOrWhiteSpace(dto.OrigenMonto), "TOTAL", dto.OrigenMonto))
                cmd.Parameters.AddWithValue("@concepto", If(dto.Concepto Is Nothing, CObj(DBNull.Value), dto.Concepto))
                cmd.Parameters.AddWithValue("@orden", dto.Orden)
                cmd.ExecuteNonQuery()
                nuevoId = CInt(CompatibilidadPg.LastInsertedId(cmd))
            End Using
        End Using
        Return nuevoId
    End Function

    ''' <summary>
    ''' Soft delete: the row stays but is filtered out of ObtenerPlantillaPoliza, which reads only
    ''' active lines.
    ''' </summary>
    Public Sub DesactivarLineaPoliza(id As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE cat_tipos_documento_polizas SET activo=false WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' One row per branch, series and register with its last folio number; the left join shows
    ''' folios without a register as '(general)'.
    ''' </summary>
    Public Function ObtenerFoliosPorTipo(tipoDocumentoId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da As New NpgsqlDataAdapter("SELECT s.nombre sucursal, f.serie, COALESCE(c.codigo,'(general)') caja, f.ultimo_folio " &
                "FROM ven_documentos_folios f " &
                "INNER JOIN sis_sucursales s ON s.id = f.sucursal_id " &
                "LEFT JOIN cat_cajas c ON c.id = f.caja_id " &
                "WHERE f.tipo_documento_id=@t " &
                "ORDER BY s.nombre, caja, f.serie", cn)
                da.SelectCommand.Parameters.AddWithValue("@t", tipoDocumentoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Public Function GuardarTipoDocumento(dto As TipoDocumentoGuardarDTO) As Integer
        ' Id 0 means a new type, which selects the INSERT text; any other id updates that row.
        Dim esNuevo = (dto.Id = 0)
        ' The UPDATE has no modulo_codigo in its SET list, so a type's module is fixed once it is
        ' created; the code is cast to citext only on update.
        Dim sql = If(esNuevo,
            "INSERT INTO ven_tipos_documento(codigo,nombre,genero,naturaleza,afecta_inventario,afecta_caja,afecta_contabilidad,afecta_cxc_cxp,afecta_apartados,requiere_documento_referencia,requiere_autorizacion,proceso_negocio,orden_proceso,activo,modulo_codigo) VALUES(@codigo,@nombre,@genero,@naturaleza,@ainv,@acaja,@acont,@acxc,@aapart,@aref,@aaut,@proc,@orden,@activo,@modulo)",
            "UPDATE ven_tipos_documento SET codigo=@codigo::citext,nombre=@nombre,genero=@genero,naturaleza=@naturaleza,afecta_inventario=@ainv,afecta_caja=@acaja,afecta_contabilidad=@acont,afecta_cxc_cxp=@acxc,afecta_apartados=@aapart,requiere_documento_referencia=@aref,requiere_autorizacion=@aaut,proceso_negocio=@proc,orden_proceso=@orden,activo=@activo WHERE id=@id")
        Dim idDoc = dto.Id
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Si el tipo ya tiene documentos, su genero/naturaleza/banderas quedan congelados:
            ' cambiarlos contradiria lo ya hecho (cancelar/reversar usaria otro efecto que el registrado).
            If Not esNuevo AndAlso Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos") Then
                Dim cuenta As Long
                Using cmdC As New NpgsqlCommand("SELECT COUNT(*) FROM ven_documentos WHERE tipo_documento_id=@id", cn)
                    cmdC.Parameters.AddWithValue("@id", dto.Id)
                    cuenta = Convert.ToInt64(cmdC.ExecuteScalar())
                End Using
                If cuenta > 0 Then
                    Dim cambiados As New List(Of String)
                    Using cmdA As New NpgsqlCommand("SELECT COALESCE(genero::text,''), COALESCE(naturaleza::text,''), afecta_inventario, afecta_caja, afecta_contabilidad, afecta_cxc_cxp, afecta_apartados FROM ven_tipos_documento WHERE id=@id", cn)
                        cmdA.Parameters.AddWithValue("@id", dto.Id)
                        Using rd = cmdA.ExecuteReader()
                            If rd.Read() Then
                                ' The incoming values are normalized the same way they will be
                                ' written below (a Nothing genre becomes "", a blank nature
                                ' becomes NEUTRO) and compared without regard to case, so resaving
                                ' unchanged values never counts as a change.
                                If Not String.Equals(rd.GetString(0), If(dto.Genero, "").Trim(), StringComparison.OrdinalIgnoreCase) Then cambiados.Add("el genero")
                                If Not String.Equals(rd.GetString(1), If(String.IsNullOrWhiteSpace(dto.Naturaleza), "NEUTRO", dto.Naturaleza.Trim()), StringComparison.OrdinalIgnoreCase) Then cambiados.Add("la naturaleza")
                                ' Only genre, nature and the five afecta_* flags are frozen; name,
                                ' code, process, order, active and the two requiere_* flags stay
                                ' editable.
                                If rd.GetBoolean(2) <> dto.AfectaInventario Then cambiados.Add("si afecta inventario")
                                If rd.GetBoolean(3) <> dto.AfectaCaja Then cambiados.Add("si afecta caja")
                                If rd.GetBoolean(4) <> dto.AfectaContabilidad Then cambiados.Add("si afecta contabilidad")
                                If rd.GetBoolean(5) <> dto.AfectaCxcCxp Then cambiados.Add("si afecta CxC/CxP")
                                If rd.GetBoolean(6) <> dto.AfectaApartados Then cambiados.Add("si afecta apartados")
                            End If
                        End Using
                    End Using
                    ' Every frozen field that changed is named in one message, with the document
                    ' count formatted with thousands separators.
                    If cambiados.Count > 0 Then
                        Throw New InvalidOperationException("Este tipo ya tiene " & cuenta.ToString("N0") & " documento(s) hechos, asi que no se le puede cambiar " &
                                                            String.Join(", ", cambiados) & "." & Environment.NewLine & Environment.NewLine &
                                                            "Lo ya hecho quedaria contradicho: una cancelacion o un reverso usaria el efecto nuevo sobre documentos hechos con el anterior. Si hace falta otro comportamiento, da de alta un tipo nuevo y desactiva este.")
                    End If
                End If
            End If
            Using cmd As New NpgsqlCommand(sql, cn)
                If Not esNuevo Then cmd.Parameters.AddWithValue("@id", dto.Id)
                ' The module is bound only for inserts, trimmed, and stored as NULL when blank.
                If esNuevo Then cmd.Parameters.AddWithValue("@modulo", If(Not String.IsNullOrWhiteSpace(dto.ModuloCodigo), CObj(dto.ModuloCodigo.Trim()), CObj(DBNull.Value)))
                cmd.Parameters.AddWithValue("@codigo", dto.Codigo)
                cmd.Parameters.AddWithValue("@nombre", dto.Nombre)
                ' Only Nothing becomes NULL here; an empty genre string is stored as an empty
                ' string.
                cmd.Parameters.AddWithValue("@genero", If(dto.Genero Is Nothing, CObj(DBNull.Value), dto.Genero))
                cmd.Parameters.AddWithValue("@naturaleza", If(String.IsNullOrWhiteSpace(dto.Naturaleza), "NEUTRO", dto.Naturaleza))
                cmd.Parameters.AddWithValue("@ainv", dto.AfectaInventario)
                cmd.Parameters.AddWithValue("@acaja", dto.AfectaCaja)
                cmd.Parameters.AddWithValue("@acont", dto.AfectaContabilidad)
                cmd.Parameters.AddWithValue("@acxc", dto.AfectaCxcCxp)
                cmd.Parameters.AddWithValue("@aapart", dto.AfectaApartados)
                cmd.Parameters.AddWithValue("@aref", dto.RequiereDocumentoReferencia)
                cmd.Parameters.AddWithValue("@aaut", dto.RequiereAutorizacion)
                cmd.Parameters.AddWithValue("@proc", If(dto.ProcesoNegocio Is Nothing, CObj(DBNull.Value), dto.ProcesoNegocio))
                cmd.Parameters.AddWithValue("@orden", If(dto.OrdenProceso.HasValue, CObj(dto.OrdenProceso.Value), CObj(DBNull.Value)))
                cmd.Parameters.AddWithValue("@activo", dto.Activo)
                cmd.ExecuteNonQuery()
                ' The new id is needed before the folio step, which keys each folio by type.
                If esNuevo Then idDoc = CInt(CompatibilidadPg.LastInsertedId(cmd))
            End Using
            ' Si es tipo nuevo, abre de una vez su folio general en cada sucursal activa.
            If esNuevo AndAlso Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "ven_documentos_folios") Then
                Dim sucursales As New List(Of Integer)
                ' The query keeps only active branches, narrowed by the empresa_id fragment from
                ' Sesion.FragmentoFiltroEmpresa.
                Using cmdS As New NpgsqlCommand("SELECT id FROM sis_sucursales WHERE activo=true" & Sesion.FragmentoFiltroEmpresa("empresa_id", False), cn)
                    Using rdS = cmdS.ExecuteReader()
                        ' Branch ids are collected first and the reader is closed before looping,
                        ' because Npgsql allows only one open reader per connection and
                        ' AsegurarFolioGeneral runs on this same connection.
                        While rdS.Read() : sucursales.Add(rdS.GetInt32(0)) : End While
                    End Using
                End Using
                For Each sc In sucursales
                    DocumentosPos.AsegurarFolioGeneral(cn, sc, idDoc)
                Next
            End If
        End Using
        Return idDoc
    End Function

    ''' <summary>
    ''' Soft delete: the type drops out of the active-only lookups (ObtenerTiposPorProcesoNegocio,
    ''' ObtenerTiposParaVenta) but still appears in ObtenerGrid and ObtenerPorId, which do not
    ''' filter on activo.
    ''' </summary>
    Public Sub DesactivarTipoDocumento(id As Integer)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("UPDATE ven_tipos_documento SET activo=false WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Module
