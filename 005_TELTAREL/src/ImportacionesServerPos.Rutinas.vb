' Copies rows from a source PostgreSQL database on cnPg into destination tables on cnMy, one
' routine per catalogue, plus two routines that replay the source inventory history through the
' production and inventory engines. Most routines follow one path: FilasOrigen streams the
' routine's source query as trimmed dictionaries keyed by alias, Texto, Numero and Bandera coerce
' each value, lookups loaded once per run turn codes into ids, GuardarFila writes an
' update-or-insert by key, and Resultado builds the summary. ImportarSaldos and ImportarStaging
' instead empty and refill their table inside one transaction. The history routines gather
' PasoHistoria steps from the kdij kardex, sort them by date and run each one, counting failures
' without stopping. Routines that only update existing rows (fiscal data, alternate units, SAT
' keys, stock limits) need the routines that insert those rows to have run first.
Imports Npgsql

Partial Public Module ImportacionesServerPos

    ' Las rutinas de catalogo de EjecutarRutina: cada una lee la consulta origen de su codigo
    ' (ConsultaOrigenPorRutinaPgAdmin, la misma que muestra la vista previa) y guarda cada fila en su
    ' tabla destino (DestinoPorRutinaPgAdmin). Guardar es idempotente: la fila que ya tiene esa
    ' llave se actualiza y la que no, se inserta, asi una rutina se puede correr otra vez.

#Region "Lectura y escritura"

    ' Cada fila del origen de la rutina, por el alias de su columna; el texto llega sin blancos a
    ' los lados y el NULL como Nothing.
    Private Iterator Function FilasOrigen(cnPg As NpgsqlConnection, codigo As String) As IEnumerable(Of Dictionary(Of String, Object))
        ' Runs lazily: nothing is queried until the caller's For Each starts, and the reader stays
        ' open on cnPg for the whole loop, so each caller writes through the other connection
        ' while reading. The source query gets 600 seconds instead of the provider default.
        Using cmd As New NpgsqlCommand(ConsultaOrigenPorRutinaPgAdmin(codigo), cnPg)
            cmd.CommandTimeout = 600
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    ' Keys compare case-insensitively, so "codigo" and "Codigo" reach the same
                    ' value; if the query repeats an alias, the later column overwrites the
                    ' earlier one.
                    Dim fila As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To rd.FieldCount - 1
                        Dim v = If(rd.IsDBNull(i), Nothing, rd.GetValue(i))
                        ' Only strings are trimmed; numbers and dates keep their type so Texto and
                        ' Numero can format them. Example: " ABC " becomes "ABC", and a DBNull
                        ' becomes Nothing.
                        fila(rd.GetName(i)) = If(TypeOf v Is String, CStr(v).Trim(), v)
                    Next
                    Yield fila
                End While
            End Using
        End Using
    End Function

    ' Texto de la columna ("" si es NULL); un numero se escribe sin ceros de sobra ("1", no "1.00").
    Private Function Texto(fila As Dictionary(Of String, Object), columna As String) As String
        ' Indexing a column that is not in the row throws KeyNotFoundException, so every alias a
        ' routine reads must be in its source query.
        Dim v = fila(columna)
        If v Is Nothing Then Return ""
        If TypeOf v Is String Then Return CStr(v)
        ' Dates are written as yyyy-MM-dd with the invariant culture, whatever the machine's
        ' culture.
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        ' Everything else goes through Decimal with at most four decimals: 2.50 gives "2", no,
        ' 2.50 gives "2.5", 3.00 gives "3", and 1.23456 rounds to "1.2346".
        Return Convert.ToDecimal(v).ToString("0.####", Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Numero de la columna; NULL, blanco o texto que no es numero dan 0.
    Private Function Numero(fila As Dictionary(Of String, Object), columna As String) As Decimal
        Dim v = fila(columna)
        If v Is Nothing Then Return 0D
        ' Values that are not strings convert straight to Decimal, so no rounding through Texto
        ' happens here.
        If Not TypeOf v Is String Then Return Convert.ToDecimal(v)
        Dim n As Decimal
        ' NumberStyles.Any with the invariant culture accepts signs, a thousands separator and a
        ' currency symbol: "1,234.50" gives 1234.50, while "abc" fails to parse and gives 0.
        Return If(Decimal.TryParse(CStr(v), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, n), n, 0D)
    End Function

    ' Banderas de Kepler: S, SI, 1, T o true.
    Private Function Bandera(fila As Dictionary(Of String, Object), columna As String) As Boolean
        ' Reads through Texto, so a numeric 1 becomes "1" and counts as true, and NULL becomes ""
        ' and counts as false; the uppercase makes "si" or "True" count as well.
        Dim t = Texto(fila, columna).ToUpperInvariant()
        Return t = "S" OrElse t = "SI" OrElse t = "1" OrElse t = "T" OrElse t = "TRUE"
    End Function

    ''' <summary>
    ''' Blank text becomes Nothing, so GuardarFila leaves the column out of the insert and writes
    ''' NULL on update instead of storing an empty string.
    ''' </summary>
    Private Function TextoONulo(valor As String) As Object
        Return If(String.IsNullOrWhiteSpace(valor), Nothing, valor)
    End Function

    ''' <summary>
    ''' Guarda una fila: actualiza la que tiene la llave (las primeras <paramref name="cuantasLlave"/>
    ''' columnas) y, si no hay, la inserta. Una columna en Nothing no se inserta (toma su default) y al
    ''' actualizar queda en NULL.
    ''' </summary>
    Private Sub GuardarFila(cnMy As NpgsqlConnection, tabla As String, cuantasLlave As Integer, ParamArray columnas() As (Columna As String, Valor As Object))
        Using cmd As New NpgsqlCommand() With {.Connection = cnMy}
            ' llave holds the key comparisons, asignar the SET items for the non-key columns, and
            ' insertar the indexes of the columns that carry a value to insert.
            Dim llave As New List(Of String), asignar As New List(Of String), insertar As New List(Of Integer)
            For i = 0 To columnas.Length - 1
                ' Every column gets a parameter named by its position (@p0, @p1, ...) with Nothing
                ' sent as DBNull; the UPDATE uses all of them, the INSERT only those listed in
                ' insertar.
                cmd.Parameters.AddWithValue("@p" & i, If(columnas(i).Valor, DBNull.Value))
                ' Key columns are the first cuantasLlave entries, so callers list them first; key
                ' values must not be Nothing, because a NULL key compares unequal to every row.
                If i < cuantasLlave Then llave.Add(columnas(i).Columna & "=@p" & i) Else asignar.Add(columnas(i).Columna & "=@p" & i)
                If columnas(i).Valor IsNot Nothing Then insertar.Add(i)
            Next
            Dim donde = String.Join(" AND ", llave)
            ' Both statements travel in one command: the UPDATE changes the matching row first,
            ' then the INSERT adds one only when no row has the key. Example for cat_clientes with
            ' two key columns: UPDATE cat_clientes SET nombre=@p2,... WHERE empresa_id=@p0 AND
            ' codigo=@p1; INSERT INTO cat_clientes (empresa_id,codigo,nombre,...) SELECT
            ' @p0,@p1,@p2,... WHERE NOT EXISTS (SELECT 1 FROM cat_clientes WHERE empresa_id=@p0
            ' AND codigo=@p1). When every column is a key column, the UPDATE part is empty and
            ' only the insert runs.
            cmd.CommandText = If(asignar.Count > 0, "UPDATE " & tabla & " SET " & String.Join(",", asignar) & " WHERE " & donde & ";", "") &
                "INSERT INTO " & tabla & " (" & String.Join(",", insertar.Select(Function(i) columnas(i).Columna)) & ") SELECT " &
                String.Join(",", insertar.Select(Function(i) "@p" & i)) & " WHERE NOT EXISTS (SELECT 1 FROM " & tabla & " WHERE " & donde & ")"
            ' Table and column names are spliced into the SQL as text, so they must be valid
            ' identifiers; only the values travel as parameters.
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Resultado(filas As Integer, destino As String, Optional nota As String = "") As ResultadoImportacionDTO
        ' Always reports success. Example: 3 and "cat_clientes" give "3 fila(s)
        ' importada(s)/actualizada(s) en cat_clientes.", and a non-empty note follows after one
        ' space.
        Return New ResultadoImportacionDTO With {.Exitoso = True, .FilasProcesadas = filas,
            .Mensaje = filas & " fila(s) importada(s)/actualizada(s) en " & destino & "." & If(nota = "", "", " " & nota)}
    End Function

    ''' <summary>Codigo -> id de los articulos de la empresa.</summary>
    Private Function CatalogoArticulos(cnMy As NpgsqlConnection, empresaId As Integer) As Dictionary(Of String, Integer)
        Return CatalogoTercero(cnMy, empresaId, "cat_articulos")
    End Function

    Private Function PrimerUsuarioActivo(cnMy As NpgsqlConnection) As Integer
        ' Picks the active user with the lowest id; ExecuteScalar gives Nothing when no row
        ' matches, which becomes 0, and PrepararHistoria stops on that 0.
        Using cmd As New NpgsqlCommand("SELECT id FROM sis_usuarios WHERE activo ORDER BY id LIMIT 1", cnMy)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse IsDBNull(v), 0, Convert.ToInt32(v))
        End Using
    End Function

    ''' <summary>
    ''' El almacen de TELTAREL de una clave de Kepler "sucursal-almacen". Solo el almacen 1 de cada
    ''' sucursal se importa (SUCURSALES_ALMACENES); los demas almacenes de Kepler caen en el 1 de su
    ''' sucursal. False si tampoco ese existe.
    ''' </summary>
    Private Function ResolverAlmacen(cnMy As NpgsqlConnection, clave As String, ByRef almacenId As Integer, ByRef sucursalId As Integer) As Boolean
        ' Both outputs are zeroed first, so a False return leaves them at 0 for callers that
        ' ignore the result.
        almacenId = 0 : sucursalId = 0
        Dim guion = clave.LastIndexOf("-"c)
        ' The last hyphen splits sucursal from warehouse. Example: "02-3" gives principal "02-1",
        ' "A-B-3" gives "A-B-1", and a key without a hyphen such as "02" also gives "02-1".
        Dim principal = If(guion > 0, clave.Substring(0, guion), clave) & "-1"
        ' Both codes are compared as citext, so case is ignored; ordering the exact match first
        ' returns the requested warehouse when it exists and the sucursal's "-1" warehouse
        ' otherwise. A NULL sucursal_id comes back as 0.
        Using cmd As New NpgsqlCommand("SELECT id, COALESCE(sucursal_id,0) FROM cat_almacenes WHERE codigo IN (@c::citext, @p::citext) ORDER BY (codigo=@c::citext) DESC LIMIT 1", cnMy)
            cmd.Parameters.AddWithValue("@c", clave)
            cmd.Parameters.AddWithValue("@p", principal)
            Using dr = cmd.ExecuteReader()
                If Not dr.Read() Then Return False
                almacenId = dr.GetInt32(0) : sucursalId = dr.GetInt32(1)
                Return True
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Las familias de movimientos de Kepler que cobran a clientes (genero U, naturaleza A) o pagan a
    ''' proveedores (X, D), de su catalogo kdmm, por "genero|naturaleza|grupo|tipo". Mueve dinero la que
    ''' no es bonificacion, descuento, nota de credito ni devolucion. Kepler no liga la familia con la
    ''' cuenta de su poliza, asi que toda entra por efectivo con la ruta sin confirmar, y el resultado
    ''' de la rutina las nombra.
    ''' </summary>
    Private Function ClasificarFamiliasDinero(cnPg As NpgsqlConnection, suc As String) As Dictionary(Of String, FamiliaDinero)
        ' Keyed case-insensitively by "genero|naturaleza|grupo|tipo"; when the catalogue repeats a
        ' key, the last row read wins.
        Dim familias As New Dictionary(Of String, FamiliaDinero)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New NpgsqlCommand("SELECT trim(c1::text), trim(c2::text), c3, c4, COALESCE(trim(c5::text),'') FROM k95.kdmm
             WHERE (trim(c1::text)='U' AND trim(c2::text)='A') OR (trim(c1::text)='X' AND trim(c2::text)='D')", cnPg)
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    ' c3 and c4 go through Decimal and then CInt, so numeric or text values give
                    ' the same integer in the key, as in "U|A|5|2".
                    Dim clave = dr.GetString(0) & "|" & dr.GetString(1) & "|" & CInt(Convert.ToDecimal(dr.GetValue(2))) & "|" & CInt(Convert.ToDecimal(dr.GetValue(3)))
                    Dim nombre = dr.GetString(4).ToUpperInvariant()
                    ' The check runs on the uppercased name, so "Devolucion de cliente" still
                    ' contains DEVOL and is marked as not moving money.
                    Dim sinDinero = {"BONIF", "DESCUENTO", "NOTA DE CREDITO", "DEVOL"}.Any(Function(x) nombre.Contains(x))
                    ' Nombre keeps the original case and falls back to the key itself when c5 is
                    ' blank.
                    familias(clave) = New FamiliaDinero With {.Clave = clave, .Nombre = If(dr.GetString(4) = "", clave, dr.GetString(4)),
                        .EsDinero = Not sinDinero, .EsEfectivo = True, .FormaPago = "EFE", .RutaConfirmada = False}
                End While
            End Using
        End Using
        Return familias
    End Function

#End Region

#Region "Proveedores, clientes y articulos"

    Private Function ImportarProveedores(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        ' Both lookups are loaded once before the loop; a code missing from them leaves grupo or
        ' zona at 0.
        Dim grupos = CatalogoCodigoGlobal(cnMy, "cat_grupos_proveedores")
        Dim zonas = CatalogoCodigoGlobal(cnMy, "cat_zonas")
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "PROVEEDORES")
            Dim codigo = Texto(f, "codigo")
            Dim grupo As Integer = 0, zona As Integer = 0
            ' TryGetValue sets the out value to 0 on a miss, which the If(grupo > 0, ...) below
            ' turns into Nothing: a new supplier takes the column default and an existing one gets
            ' NULL.
            grupos.TryGetValue(Texto(f, "grupo"), grupo)
            zonas.TryGetValue(Texto(f, "zona"), zona)
            ' The key is empresa_id plus codigo, so the same code in another company is a separate
            ' row. A blank name becomes "Proveedor " & codigo, and the RFC is uppercased before
            ' the blank check.
            GuardarFila(cnMy, "cat_proveedores", 2, ("empresa_id", empresaId), ("codigo", codigo),
                        ("nombre", If(Texto(f, "nombre") = "", "Proveedor " & codigo, Texto(f, "nombre"))),
                        ("estado", TextoONulo(Texto(f, "estado"))), ("telefono", TextoONulo(Texto(f, "telefono"))),
                        ("rfc", TextoONulo(Texto(f, "rfc").ToUpperInvariant())),
                        ("grupo_proveedor_id", If(grupo > 0, CObj(grupo), Nothing)), ("zona_id", If(zona > 0, CObj(zona), Nothing)),
                        ("activo", True))
            ' Counts source rows whether they updated or inserted; a code repeated in the source
            ' is written twice and counted twice.
            n += 1
        Next
        Return Resultado(n, "cat_proveedores")
    End Function

    ' Codigo -> id de un catalogo sin empresa (grupos de proveedor, zonas).
    Private Function CatalogoCodigoGlobal(cnMy As NpgsqlConnection, tabla As String) As Dictionary(Of String, Integer)
        Dim catalogo As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Using cmd As New NpgsqlCommand("SELECT codigo::text, id FROM " & tabla & " WHERE codigo IS NOT NULL", cnMy)
            Using dr = cmd.ExecuteReader()
                ' Codes are trimmed and compared case-insensitively to match the trimmed text
                ' FilasOrigen returns; a duplicate code keeps the last id read.
                While dr.Read() : catalogo(dr.GetString(0).Trim()) = dr.GetInt32(1) : End While
            End Using
        End Using
        Return catalogo
    End Function

    Private Function ImportarProveedoresFiscal(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "PROVEEDORES_FISCAL")
            ' Only updates suppliers already present, so PROVEEDORES must run first; because
            ' TextoONulo turns blanks into NULL, COALESCE keeps the stored value wherever the
            ' source is blank.
            Using cmd As New NpgsqlCommand("UPDATE cat_proveedores SET curp=COALESCE(@curp,curp), nacionalidad=COALESCE(@nac,nacionalidad), razon_social=COALESCE(@rs,razon_social), cp_fiscal=COALESCE(@cp,cp_fiscal) WHERE empresa_id=@e AND codigo=@c", cnMy)
                cmd.Parameters.AddWithValue("@curp", If(TextoONulo(Texto(f, "curp")), DBNull.Value))
                cmd.Parameters.AddWithValue("@nac", If(TextoONulo(Texto(f, "nacionalidad")), DBNull.Value))
                cmd.Parameters.AddWithValue("@rs", If(TextoONulo(Texto(f, "razon_social")), DBNull.Value))
                cmd.Parameters.AddWithValue("@cp", If(TextoONulo(Texto(f, "cp")), DBNull.Value))
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@c", Texto(f, "codigo"))
                ' ExecuteNonQuery returns the rows changed, so a source row whose supplier is
                ' missing adds 0 to the count.
                n += cmd.ExecuteNonQuery()
            End Using
        Next
        Return Resultado(n, "cat_proveedores (datos fiscales)")
    End Function

    Private Function ImportarClientes(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        ' Salesperson codes resolve through the company's cat_vendedores lookup, loaded once for
        ' the run.
        Dim vendedores = CatalogoTercero(cnMy, empresaId, "cat_vendedores")
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "CLIENTES")
            Dim codigo = Texto(f, "codigo")
            Dim vendedor As Integer = 0
            ' A code that is not found leaves vendedor at 0, which becomes Nothing below: left out
            ' on insert, NULL on update.
            vendedores.TryGetValue(Texto(f, "vendedor"), vendedor)
            ' The key is empresa_id plus codigo; a blank name becomes "Cliente " & codigo.
            GuardarFila(cnMy, "cat_clientes", 2, ("empresa_id", empresaId), ("codigo", codigo),
                        ("nombre", If(Texto(f, "nombre") = "", "Cliente " & codigo, Texto(f, "nombre"))),
                        ("calle_numero", TextoONulo(Texto(f, "calle_numero"))), ("colonia", TextoONulo(Texto(f, "colonia"))),
                        ("poblacion", TextoONulo(Texto(f, "poblacion"))), ("telefono", TextoONulo(Texto(f, "telefono"))),
                        ("vendedor_id", If(vendedor > 0, CObj(vendedor), Nothing)), ("activo", True))
            n += 1
        Next
        Return Resultado(n, "cat_clientes")
    End Function

    ' Tasa de Kepler como fraccion: 16 y 0.16 son ambas el 16%.
    Private Function Tasa(valor As Decimal) As Decimal
        ' Example: 16 gives 0.16, 0.16 stays 0.16 and 0 stays 0; only values above 1 are divided,
        ' so 1 itself is kept as 1.
        Return If(valor > 1D, valor / 100D, valor)
    End Function

    Private Function ImportarArticulos(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        ' All three lookups load once per run; impuestos starts empty and the same dictionary is
        ' handed to every ResolverImpuestoSatImportacion call of the run.
        Dim lineas = CatalogoTercero(cnMy, empresaId, "cat_lineas_articulo")
        Dim grupos = CatalogoTercero(cnMy, empresaId, "cat_grupos_articulo")
        Dim unidades = CatalogoTercero(cnMy, empresaId, "cat_unidades_medida")
        Dim impuestos As New Dictionary(Of String, Integer)
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "ARTICULOS")
            Dim codigo = Texto(f, "codigo")
            Dim linea As Integer = 0, grupo As Integer = 0, unidad As Integer = 0
            lineas.TryGetValue(Texto(f, "linea"), linea)
            grupos.TryGetValue(Texto(f, "grupo"), grupo)
            unidades.TryGetValue(Texto(f, "unidad"), unidad)
            ' Each tax the article carries must exist in the company's catalogue; a missing rate stops the run.
            Dim iva = Tasa(Numero(f, "iva")), ieps = Tasa(Numero(f, "ieps"))
            ' A tax is resolved only for a positive rate; at 0 the slot stays Nothing and no tax
            ' lookup happens.
            Dim impIva As Object = If(iva > 0, CObj(ResolverImpuestoSatImportacion(cnMy, empresaId, "IVA", iva, codigo, "kdii.c18", impuestos)), Nothing)
            Dim impIeps As Object = If(ieps > 0, CObj(ResolverImpuestoSatImportacion(cnMy, empresaId, "IEPS", ieps, codigo, "kdii.c19", impuestos)), Nothing)
            ' The first tax slot takes IVA when present, otherwise IEPS; the second holds IEPS
            ' only beside IVA. Example: IVA 16 and IEPS 8 give impuesto_id IVA and impuesto2_id
            ' IEPS; IVA 0 and IEPS 8 give impuesto_id IEPS and impuesto2_id Nothing. A blank
            ' description becomes the code.
            GuardarFila(cnMy, "cat_articulos", 2, ("empresa_id", empresaId), ("codigo", codigo),
                        ("descripcion", If(Texto(f, "descripcion") = "", codigo, Texto(f, "descripcion"))),
                        ("linea_id", If(linea > 0, CObj(linea), Nothing)), ("grupo_id", If(grupo > 0, CObj(grupo), Nothing)),
                        ("unidad_base_id", If(unidad > 0, CObj(unidad), Nothing)), ("precio_venta1", Numero(f, "precio1")),
                        ("impuesto_id", If(impIva, impIeps)), ("impuesto2_id", If(impIva IsNot Nothing, impIeps, Nothing)),
                        ("activo", True))
            n += 1
        Next
        Return Resultado(n, "cat_articulos")
    End Function

    Private Function ImportarArticulosUnidadAlterna(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        Dim unidades = CatalogoTercero(cnMy, empresaId, "cat_unidades_medida")
        Dim n As Integer = 0, sinUnidad As Integer = 0
        For Each f In FilasOrigen(cnPg, "ARTICULOS_UNIDAD_ALTERNA")
            Dim unidad As Integer = 0
            ' A unit code missing from the catalogue is counted in sinUnidad and skipped; an
            ' article code that matches nothing updates 0 rows and is neither counted nor
            ' reported.
            If Not unidades.TryGetValue(Texto(f, "unidad_alterna"), unidad) Then sinUnidad += 1 : Continue For
            Using cmd As New NpgsqlCommand("UPDATE cat_articulos SET unidad_alterna_id=@u, factor_conversion=@f WHERE empresa_id=@e AND codigo=@c", cnMy)
                cmd.Parameters.AddWithValue("@u", unidad)
                ' A NULL or non-numeric factor is written as 0, through Numero.
                cmd.Parameters.AddWithValue("@f", Numero(f, "factor"))
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@c", Texto(f, "codigo"))
                n += cmd.ExecuteNonQuery()
            End Using
        Next
        ' The count is of articles actually updated; the note appears only when some units were
        ' missing.
        Return Resultado(n, "cat_articulos (unidad alterna)", If(sinUnidad > 0, sinUnidad & " sin su unidad en el catalogo.", ""))
    End Function

    Private Function ImportarArticulosSat(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "ARTICULOS_SAT")
            ' Only keys that the SAT catalogues hold are written; any other value keeps what the article has.
            Using cmd As New NpgsqlCommand("UPDATE cat_articulos SET
                    clave_prod_serv_sat = COALESCE((SELECT clave FROM cat_sat_clave_prod_serv WHERE clave=@cps), clave_prod_serv_sat),
                    objeto_impuesto = COALESCE((SELECT clave FROM cat_sat_objeto_impuesto WHERE clave=@obj), objeto_impuesto)
                 WHERE empresa_id=@e AND codigo=@c", cnMy)
                ' A blank or unknown key makes its subquery return NULL, so the
                ' cat_sat_clave_prod_serv and cat_sat_objeto_impuesto routines must run before
                ' this one for their keys to be written.
                cmd.Parameters.AddWithValue("@cps", Texto(f, "clave_sat"))
                cmd.Parameters.AddWithValue("@obj", Texto(f, "objeto_impuesto"))
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@c", Texto(f, "articulo"))
                ' Counts matched articles only; rows for articles not yet imported add 0.
                n += cmd.ExecuteNonQuery()
            End Using
        Next
        Return Resultado(n, "cat_articulos (claves SAT)")
    End Function

#End Region

#Region "Existencias y precios"

    Private Function ImportarExistencias(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        Dim articulos = CatalogoArticulos(cnMy, empresaId)
        ' Caches one warehouse id per source sucursal, 0 when none resolves, so each sucursal is
        ' looked up only once.
        Dim almacenes As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' Several source rows can land on the same warehouse and article, so quantities are summed
        ' here: rows of 5 and 3 for one article in one sucursal are written once as 8.
        Dim carga As New Dictionary(Of (Almacen As Integer, Articulo As Integer), Decimal)
        Dim sinArticulo As Integer = 0, sinAlmacen As Integer = 0
        For Each f In FilasOrigen(cnPg, "EXISTENCIAS")
            Dim articulo As Integer
            If Not articulos.TryGetValue(Texto(f, "articulo"), articulo) Then sinArticulo += 1 : Continue For
            Dim suc = Texto(f, "sucursal")
            If Not almacenes.ContainsKey(suc) Then
                Dim alm As Integer = 0, s As Integer = 0
                ' Only the sucursal's "-1" warehouse is asked for; a False return leaves alm at 0,
                ' and that 0 is cached too.
                ResolverAlmacen(cnMy, suc & "-1", alm, s)
                almacenes(suc) = alm
            End If
            ' Every row of a sucursal without a warehouse is counted, not just the first one.
            If almacenes(suc) = 0 Then sinAlmacen += 1 : Continue For
            Dim llave = (Almacen:=almacenes(suc), Articulo:=articulo)
            carga(llave) = If(carga.ContainsKey(llave), carga(llave), 0D) + Numero(f, "existencia")
        Next
        ' Writes happen after the loop, one row per pair keyed by articulo_id and almacen_id;
        ' existencia is replaced, not added to, so running the routine again gives the same stock.
        For Each kv In carga
            GuardarFila(cnMy, "cat_existencias_articulo", 2, ("articulo_id", kv.Key.Articulo), ("almacen_id", kv.Key.Almacen), ("existencia", kv.Value))
        Next
        ' The count is of pairs written, not of source rows; the rows that were skipped appear
        ' only in the note.
        Return Resultado(carga.Count, "cat_existencias_articulo",
                         If(sinArticulo + sinAlmacen > 0, sinArticulo & " sin articulo y " & sinAlmacen & " sin almacen en TELTAREL.", ""))
    End Function

    Private Function ImportarLimitesExistencias(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        Dim articulos = CatalogoArticulos(cnMy, empresaId)
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "LIMITES_EXISTENCIAS")
            Dim articulo As Integer, alm As Integer = 0, s As Integer = 0
            If Not articulos.TryGetValue(Texto(f, "articulo"), articulo) Then Continue For
            Dim clave = Texto(f, "almacen")
            ' A key with a hyphen is used as sucursal-warehouse and one without is read as a
            ' sucursal and gets "-1"; ResolverAlmacen then falls back to the "-1" warehouse. Rows
            ' with no article or no warehouse are skipped without being counted.
            If Not ResolverAlmacen(cnMy, If(clave.Contains("-"), clave, clave & "-1"), alm, s) Then Continue For
            ' Shares rows with ImportarExistencias under the same key; only the three limits are
            ' listed, so existencia is never changed by this write and takes its default on
            ' insert.
            GuardarFila(cnMy, "cat_existencias_articulo", 2, ("articulo_id", articulo), ("almacen_id", alm),
                        ("minimo", Numero(f, "minimo")), ("punto_reorden", Numero(f, "punto_reorden")), ("maximo", Numero(f, "maximo")))
            n += 1
        Next
        Return Resultado(n, "cat_existencias_articulo (limites)")
    End Function

    ''' <summary>
    ''' kdrango, solo la sucursal de Kepler de la empresa: c3 es la lista de precio (cat_listas_precios por
    ''' codigo); cada lista queda con sus tramos encadenados por limite inferior.
    ''' </summary>
    Private Function ImportarPreciosRango(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        Dim suc = ClaveKeplerEmpresa(cnMy, empresaId)
        ' An empty key means the company has no source sucursal, and the routine returns a failed
        ' result without reading anything.
        If suc = "" Then Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = "La empresa no tiene sucursal de Kepler declarada en kep_equivalencias."}
        ' Nullable: without a match, sucursal_id is left to its default on insert and set NULL on
        ' update.
        Dim sucursalId = SucursalDeKepler(cnMy, empresaId, suc)
        Dim articulos = CatalogoArticulos(cnMy, empresaId)
        Dim listas = CatalogoTercero(cnMy, empresaId, "cat_listas_precios")
        Dim n As Integer = 0, sinLista As Integer = 0
        ' The filter runs lazily on the streamed rows, so rows of other sucursales are read but
        ' never written.
        For Each f In FilasOrigen(cnPg, "PRECIOS_RANGO").Where(Function(x) Texto(x, "sucursal") = suc)
            Dim articulo As Integer, lista As Integer
            If Not articulos.TryGetValue(Texto(f, "articulo"), articulo) Then Continue For
            ' The rango column carries the list code; a list that is not found is counted, while
            ' an unknown article above is skipped silently.
            If Not listas.TryGetValue(Texto(f, "rango"), lista) Then sinLista += 1 : Continue For
            ' The key is articulo_id, lista_precio_id and limite_inferior, so a tier is found by
            ' its lower bound: tiers 0-9 and 10-99 become two rows, and changing a lower bound in
            ' the source adds a new row beside the old one.
            GuardarFila(cnMy, "cat_articulo_precios_rango", 3, ("articulo_id", articulo), ("lista_precio_id", lista),
                        ("limite_inferior", Numero(f, "limite_inf")), ("limite_superior", Numero(f, "limite_sup")), ("precio", Numero(f, "precio")),
                        ("sucursal_id", If(sucursalId.HasValue, CObj(sucursalId.Value), Nothing)), ("suc", suc), ("activo", True))
            n += 1
        Next
        Return Resultado(n, "cat_articulo_precios_rango", If(sinLista > 0, sinLista & " sin su lista de precio en TELTAREL.", ""))
    End Function

#End Region

#Region "Usuarios y catalogos del SAT"

    ''' <summary>
    ''' Los usuarios de Kepler entran activos, con su sucursal y como contrasena su propio usuario (el
    ''' mismo arranque que los usuarios sembrados); los supervisores con el perfil SUPERVISOR.
    ''' </summary>
    Private Function ImportarUsuariosCajeros(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer) As ResultadoImportacionDTO
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "USUARIOS_CAJEROS")
            Dim usuario = Texto(f, "usuario")
            ' Resolved per row because each user carries its own sucursal; no match writes NULL.
            Dim sucursalId = SucursalDeKepler(cnMy, empresaId, Texto(f, "sucursal"))
            ' Insert only: an existing user name, compared as citext so case is ignored, makes the
            ' INSERT ... SELECT affect 0 rows, which is why n counts only new users.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_usuarios (usuario, nombre, password_hash, activo, sucursal_id, perfil_id)
                 SELECT @u, @n, @p, true, @s, (SELECT id FROM sis_perfiles WHERE codigo=@perfil::citext LIMIT 1)
                 WHERE NOT EXISTS (SELECT 1 FROM sis_usuarios WHERE usuario=@u::citext)", cnMy)
                cmd.Parameters.AddWithValue("@u", usuario)
                cmd.Parameters.AddWithValue("@n", If(Texto(f, "nombre") = "", usuario, Texto(f, "nombre")))
                ' The stored hash is PasswordPos.Hashear of the user name itself, so the first
                ' sign-in uses the user name as password.
                cmd.Parameters.AddWithValue("@p", PasswordPos.Hashear(usuario))
                cmd.Parameters.AddWithValue("@s", If(sucursalId.HasValue, CObj(sucursalId.Value), DBNull.Value))
                ' If no sis_perfiles row has the chosen code, the subquery gives NULL for
                ' perfil_id.
                cmd.Parameters.AddWithValue("@perfil", If(Bandera(f, "supervisor"), "SUPERVISOR", "CAJERO"))
                n += cmd.ExecuteNonQuery()
            End Using
        Next
        Return Resultado(n, "sis_usuarios", "Los que ya existian se dejaron como estaban.")
    End Function

    Private Function ImportarSatClaveProdServ(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "SAT_CLAVE_PROD_SERV")
            ' The key is clave alone; blank include flags are left out on insert and set NULL on
            ' update.
            GuardarFila(cnMy, "cat_sat_clave_prod_serv", 1, ("clave", Texto(f, "clave")), ("descripcion", Texto(f, "descripcion")),
                        ("incluye_iva", TextoONulo(Texto(f, "incluye_iva"))), ("incluye_ieps", TextoONulo(Texto(f, "incluye_ieps"))), ("activo", True))
            n += 1
        Next
        Return Resultado(n, "cat_sat_clave_prod_serv")
    End Function

    Private Function ImportarSatClaveUnidad(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "SAT_CLAVE_UNIDAD")
            ' The source simbolo is stored in the descripcion column.
            GuardarFila(cnMy, "cat_sat_clave_unidad", 1, ("clave", Texto(f, "clave")), ("nombre", Texto(f, "nombre")),
                        ("descripcion", TextoONulo(Texto(f, "simbolo"))), ("activo", True))
            n += 1
        Next
        Return Resultado(n, "cat_sat_clave_unidad")
    End Function

    ' Catalogos del SAT de clave y descripcion.
    Private Function ImportarSatClaveDescripcion(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, rutina As String, destino As String) As ResultadoImportacionDTO
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, rutina)
            ' Shared by routines whose rows carry only clave and descripcion, keyed by clave.
            GuardarFila(cnMy, destino, 1, ("clave", Texto(f, "clave")), ("descripcion", Texto(f, "descripcion")), ("activo", True))
            n += 1
        Next
        Return Resultado(n, destino)
    End Function

    Private Function ImportarSatObjetoImpuesto(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        ' ARTICULOS_SAT only writes objeto_impuesto keys already in this table, so this runs
        ' before it.
        Return ImportarSatClaveDescripcion(cnPg, cnMy, "SAT_OBJETO_IMPUESTO", "cat_sat_objeto_impuesto")
    End Function

    Private Function ImportarSatFormaPago(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Return ImportarSatClaveDescripcion(cnPg, cnMy, "SAT_FORMA_PAGO", "cat_sat_forma_pago")
    End Function

    ' Catalogos del SAT que dicen si aplican a persona fisica y a moral.
    Private Function ImportarSatFisicaMoral(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, rutina As String, destino As String) As ResultadoImportacionDTO
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, rutina)
            ' Both flags go through Bandera, so NULL or any unrecognised text becomes False.
            GuardarFila(cnMy, destino, 1, ("clave", Texto(f, "clave")), ("descripcion", Texto(f, "descripcion")),
                        ("aplica_fisica", Bandera(f, "aplica_fisica")), ("aplica_moral", Bandera(f, "aplica_moral")), ("activo", True))
            n += 1
        Next
        Return Resultado(n, destino)
    End Function

    Private Function ImportarSatRegimenFiscal(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Return ImportarSatFisicaMoral(cnPg, cnMy, "SAT_REGIMEN_FISCAL", "cat_sat_regimen_fiscal")
    End Function

    Private Function ImportarSatUsoCfdi(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Return ImportarSatFisicaMoral(cnPg, cnMy, "SAT_USO_CFDI", "cat_sat_uso_cfdi")
    End Function

    Private Function ImportarSatPais(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "SAT_PAIS")
            GuardarFila(cnMy, "cat_sat_pais", 1, ("clave", Texto(f, "clave")), ("nombre", Texto(f, "nombre")), ("activo", True))
            n += 1
        Next
        Return Resultado(n, "cat_sat_pais")
    End Function

#End Region

#Region "Saldos y logistica (staging)"

    ' Saldos iniciales a la tabla staging, que SALDOS_INICIALES_APLICAR convierte en cargos: la tabla se
    ' vacia antes, asi correrla otra vez no duplica saldos.
    Private Function ImportarSaldos(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, rutina As String, destino As String, columnaTercero As String, aliasTercero As String) As ResultadoImportacionDTO
        Dim n As Integer = 0
        ' The delete and every insert share one transaction on cnMy; a failure before Commit
        ' leaves the earlier staging rows in place, because disposing an uncommitted Npgsql
        ' transaction rolls it back.
        Using tx = cnMy.BeginTransaction()
            Using cmd As New NpgsqlCommand("DELETE FROM " & destino, cnMy, tx) : cmd.ExecuteNonQuery() : End Using
            For Each f In FilasOrigen(cnPg, rutina)
                ' destino and columnaTercero come from the two wrappers below; each row stores the
                ' third party's code, the date, the amount and a reference.
                Using cmd As New NpgsqlCommand("INSERT INTO " & destino & " (" & columnaTercero & ", fecha, monto, referencia) VALUES (@t, @f, @m, @r)", cnMy, tx)
                    cmd.Parameters.AddWithValue("@t", Texto(f, aliasTercero))
                    ' The date goes in with its source type, or DBNull when NULL, without Texto
                    ' formatting.
                    cmd.Parameters.AddWithValue("@f", If(f("fecha"), DBNull.Value))
                    cmd.Parameters.AddWithValue("@m", Numero(f, "saldo"))
                    ' Example: folio "A12" and a blank descripcion give "A12"; with both blank the
                    ' reference is an empty string.
                    cmd.Parameters.AddWithValue("@r", (Texto(f, "folio") & " " & Texto(f, "descripcion")).Trim())
                    cmd.ExecuteNonQuery()
                End Using
                n += 1
            Next
            tx.Commit()
        End Using
        Return Resultado(n, destino, "Falta aplicarlos con SALDOS_INICIALES_APLICAR.")
    End Function

    Private Function ImportarSaldosCxc(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Return ImportarSaldos(cnPg, cnMy, "SALDOS_CXC", "stg_saldos_iniciales_cxc", "codigo_cliente", "cliente")
    End Function

    Private Function ImportarSaldosCxp(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Return ImportarSaldos(cnPg, cnMy, "SALDOS_CXP", "stg_saldos_iniciales_cxp", "codigo_proveedor", "proveedor")
    End Function

    Private Function ImportarLogisticaChoferes(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "LOGISTICA_CHOFERES")
            ' Blank parts are dropped before joining, so "X", "" and "Z" give "X Z" without a
            ' double space; all blank falls back to the code.
            Dim nombre = String.Join(" ", {Texto(f, "nombre"), Texto(f, "paterno"), Texto(f, "materno")}.Where(Function(x) x <> ""))
            ' The key is codigo alone, and the RFC is uppercased before the blank check.
            GuardarFila(cnMy, "log_choferes", 1, ("codigo", Texto(f, "codigo")), ("nombre", If(nombre = "", Texto(f, "codigo"), nombre)),
                        ("rfc", TextoONulo(Texto(f, "rfc").ToUpperInvariant())), ("licencia_numero", TextoONulo(Texto(f, "licencia"))),
                        ("telefono", TextoONulo(Texto(f, "telefono"))), ("activo", True))
            n += 1
        Next
        Return Resultado(n, "log_choferes")
    End Function

    Private Function ImportarLogisticaVehiculos(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Dim n As Integer = 0
        For Each f In FilasOrigen(cnPg, "LOGISTICA_VEHICULOS")
            Dim codigo = Texto(f, "codigo")
            ' The key is numero_economico, filled from the source codigo; plates are uppercased
            ' before the blank check.
            GuardarFila(cnMy, "log_vehiculos", 1, ("numero_economico", codigo), ("descripcion", If(Texto(f, "descripcion") = "", codigo, Texto(f, "descripcion"))),
                        ("placa", TextoONulo(Texto(f, "placas").ToUpperInvariant())), ("marca", TextoONulo(Texto(f, "marca"))),
                        ("kilometraje_actual", Numero(f, "kilometraje")), ("numero_poliza", TextoONulo(Texto(f, "poliza"))),
                        ("poliza_vigencia_hasta", f("poliza_vence")), ("peso_bruto_vehicular", Numero(f, "peso_bruto")), ("activo", True))
            n += 1
        Next
        Return Resultado(n, "log_vehiculos")
    End Function

    ' Historicos de Kepler sin equivalente vivo en TELTAREL: se guardan tal cual, como texto, en su tabla
    ' staging (una columna por alias de la consulta origen), que se vacia y se vuelve a llenar.
    Private Function ImportarStaging(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, rutina As String) As ResultadoImportacionDTO
        ' The table name comes from TablaDestinoPorRutinaPgAdmin, and its columns come from the
        ' aliases of the first row.
        Dim destino = TablaDestinoPorRutinaPgAdmin(rutina)
        Dim n As Integer = 0
        Using tx = cnMy.BeginTransaction()
            For Each f In FilasOrigen(cnPg, rutina)
                ' Creating and emptying wait for the first row so the columns can follow its
                ' aliases, each as text after a serial id; an existing table is kept as it is and
                ' only emptied. Both run inside the transaction, so a failure part-way restores
                ' the old contents.
                If n = 0 Then
                    Dim columnas = String.Join(", ", f.Keys.Select(Function(k) k & " text"))
                    Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS " & destino & " (id serial PRIMARY KEY, " & columnas & "); DELETE FROM " & destino, cnMy, tx)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                ' Parameter names are "@" plus the alias, one per column.
                Using cmd As New NpgsqlCommand("INSERT INTO " & destino & " (" & String.Join(",", f.Keys) & ") VALUES (" &
                                               String.Join(",", f.Keys.Select(Function(k) "@" & k)) & ")", cnMy, tx)
                    For Each kv In f
                        ' Non-null values go through Texto, so numbers lose trailing zeros (2.50
                        ' becomes "2.5") and dates become yyyy-MM-dd text.
                        cmd.Parameters.AddWithValue("@" & kv.Key, If(kv.Value Is Nothing, CObj(DBNull.Value), Texto(f, kv.Key)))
                    Next
                    cmd.ExecuteNonQuery()
                End Using
                n += 1
            Next
            ' With nothing in Kepler the staging table, if it exists, is emptied too.
            If n = 0 Then
                ' to_regclass returns NULL for a table that does not exist, so the delete runs
                ' only when there is a table to empty, and no table is created.
                Using cmd As New NpgsqlCommand("DO $$ BEGIN IF to_regclass('" & destino & "') IS NOT NULL THEN EXECUTE 'DELETE FROM " & destino & "'; END IF; END $$", cnMy, tx)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            tx.Commit()
        End Using
        Return Resultado(n, destino)
    End Function

    Private Function ImportarLogisticaEmbarques(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Return ImportarStaging(cnPg, cnMy, "LOGISTICA_EMBARQUES")
    End Function

    Private Function ImportarLogisticaGastos(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection) As ResultadoImportacionDTO
        Return ImportarStaging(cnPg, cnMy, "LOGISTICA_GASTOS")
    End Function

#End Region

#Region "Historia de inventario"

    ' La cantidad de un renglon del kardex de Kepler en la unidad base del articulo (kdii c11 y su
    ' factor c13), como la lee SembrarVentaParaReorden.
    Private Const CantidadBaseKdij As String = "abs(CASE WHEN trim(COALESCE(j.c12, '')) IN ('', trim(i.c11)) THEN j.c11
                                    WHEN i.c13 IS NULL OR i.c13 = 0 THEN j.c11
                                    WHEN upper(trim(i.c11)) IN ('KG', 'PZA', 'PZ') THEN j.c11 * abs(i.c13)
                                    ELSE j.c11 / abs(i.c13) END)"

    ' Un paso de la historia: cuando ocurrio y que hace en TELTAREL.
    Private Class PasoHistoria
        ''' <summary>
        ''' Sorts the step in CorrerHistoria; Aplicar is run later, after the source reader has
        ''' closed.
        ''' </summary>
        Public Property Fecha As Date
        Public Property Descripcion As String = ""
        Public Property Aplicar As Action
    End Class

    ''' <summary>
    ''' Las corridas de planta de Kepler (transaccion 90: N/A el producto que salio y N/D los insumos
    ''' del mismo folio) como producciones del motor, con lo que Kepler consumio. Un folio con mas de un
    ''' producto no se puede repartir y queda fuera (se cuenta).
    ''' </summary>
    Private Function CorridasDePlanta(cnPg As NpgsqlConnection, suc As String, desde As Date, hasta As Date, articulos As Dictionary(Of String, Integer),
                                      sucursalId As Integer, almacenId As Integer, usuarioId As Integer, ByRef repartidas As Integer) As List(Of PasoHistoria)
        ' Groups each folio's rows into its date, its product lines and its input lines.
        Dim folios As New Dictionary(Of String, (Fecha As Date, Productos As List(Of (Art As String, Cant As Decimal)), Insumos As List(Of (Art As String, Cant As Decimal))))
        ' The quantity is CantidadBaseKdij: a blank unit or one equal to the article's c11, or a
        ' NULL or 0 factor, keeps j.c11; an article unit of KG, PZA or PZ multiplies by |c13|, and
        ' any other unit divides. Example: 3 with factor 12 on a PZA article gives 36, and 3 with
        ' factor 4 on another unit gives 0.75. Without a kdii row the raw j.c11 is used, and abs
        ' makes every quantity positive.
        Using cmd As New NpgsqlCommand("SELECT trim(j.c8::text), j.c10, trim(j.c5::text), trim(j.c3::text), " & CantidadBaseKdij & "
              FROM k95.kdij j LEFT JOIN k95.kdii i ON i.c1 = j.c3
             WHERE j.c1 = @suc AND j.c4 = 'N' AND j.c6 = '90' AND j.c10 >= @d AND j.c10 < @h AND j.c11 <> 0
             ORDER BY j.c10", cnPg)
            cmd.Parameters.AddWithValue("@suc", suc)
            ' The range is half-open: rows at desde are included and rows at hasta are not.
            cmd.Parameters.AddWithValue("@d", desde)
            cmd.Parameters.AddWithValue("@h", hasta)
            cmd.CommandTimeout = 600
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim folio = dr.GetString(0)
                    ' Rows arrive ordered by c10, so a folio takes the date of its earliest row.
                    If Not folios.ContainsKey(folio) Then folios(folio) = (dr.GetDateTime(1), New List(Of (Art As String, Cant As Decimal)), New List(Of (Art As String, Cant As Decimal)))
                    Dim renglon = (Art:=dr.GetString(3), Cant:=Convert.ToDecimal(dr.GetValue(4)))
                    ' c5 equal to "A" marks the product that came out; every other value counts as
                    ' an input.
                    If dr.GetString(2) = "A" Then folios(folio).Productos.Add(renglon) Else folios(folio).Insumos.Add(renglon)
                End While
            End Using
        End Using
        Dim pasos As New List(Of PasoHistoria)
        For Each kv In folios
            Dim corrida = kv.Value
            ' A folio with no product row or with several is skipped and added to repartidas,
            ' which only accumulates, so the caller must start it at 0.
            If corrida.Productos.Count <> 1 Then repartidas += 1 : Continue For
            Dim folio = kv.Key
            ' The closure holds this folio's data; the article checks run when the step is
            ' applied, so a missing product throws then and CorrerHistoria counts it as a failure.
            pasos.Add(New PasoHistoria With {.Fecha = corrida.Fecha, .Descripcion = "corrida " & folio, .Aplicar =
                Sub()
                    Dim producto = corrida.Productos(0)
                    If Not articulos.ContainsKey(producto.Art) Then Throw New InvalidOperationException("el producto " & producto.Art & " no esta en TELTAREL")
                    ' Inputs whose article is missing are dropped from the consumption list
                    ' instead of failing the step.
                    Dim consumos = corrida.Insumos.Where(Function(x) articulos.ContainsKey(x.Art)).
                        Select(Function(x) New ConsumoProduccionDTO With {.InsumoArticuloId = articulos(x.Art), .Cantidad = x.Cant}).ToList()
                    ' The same warehouse id goes in both warehouse positions, and the note records
                    ' the folio and its date.
                    ProduccionPos.ProducirDirecto(articulos(producto.Art), producto.Cant, sucursalId, almacenId, almacenId, usuarioId, consumos,
                                                  "Corrida de planta de Kepler, folio " & folio & " del " & corrida.Fecha.ToString("yyyy-MM-dd"))
                End Sub})
        Next
        Return pasos
    End Function

    ' Lo comun de las dos rutinas: la sucursal de Kepler, el usuario y el almacen principal de la empresa.
    Private Function PrepararHistoria(cnMy As NpgsqlConnection, empresaId As Integer, ByRef suc As String, ByRef usuarioId As Integer,
                                      ByRef almacenId As Integer, ByRef sucursalId As Integer) As String
        ' Checks run in order and the first missing piece returns its message; "" means every
        ' output was filled.
        suc = ClaveKeplerEmpresa(cnMy, empresaId)
        If suc = "" Then Return "La empresa no tiene sucursal de Kepler declarada en kep_equivalencias."
        usuarioId = PrimerUsuarioActivo(cnMy)
        If usuarioId = 0 Then Return "No hay usuarios activos."
        ' Uses the sucursal's "-1" warehouse and fills sucursalId from that same row.
        If Not ResolverAlmacen(cnMy, suc & "-1", almacenId, sucursalId) Then Return "No hay almacen equivalente para la sucursal " & suc & "."
        Return ""
    End Function

    ' Corre los pasos en orden cronologico (los del mismo momento, en el orden en que llegaron); uno
    ' que falla no detiene a los demas.
    Private Function CorrerHistoria(pasos As List(Of PasoHistoria), ByRef fallidos As Integer, ByRef primerError As String) As Integer
        Dim hechos As Integer = 0
        ' OrderBy is stable, so steps with the same Fecha keep list order: in
        ' ImportarHistoriaInventario the production runs, added first, come before that moment's
        ' documents.
        For Each p In pasos.OrderBy(Function(x) x.Fecha)
            Try
                ' Earlier steps are not undone here when a later one fails.
                p.Aplicar.Invoke()
                hechos += 1
            Catch ex As Exception
                fallidos += 1
                ' Only the first error text is kept, so callers must start primerError as "" and
                ' fallidos at 0.
                If primerError = "" Then primerError = p.Descripcion & ": " & ex.Message
            End Try
        Next
        Return hechos
    End Function

    Private Function MensajeHistoria(hechos As Integer, que As String, fallidos As Integer, primerError As String, repartidas As Integer) As ResultadoImportacionDTO
        ' Example: 10 done, 2 excluded and 1 failed give "10 corrida(s) de planta reconstruido(s)
        ' por el motor. 2 corrida(s) con mas de un producto quedan fuera. 1 fallaron; el primero:
        ' ..."; Exitoso stays True even with failures.
        Dim mensaje = hechos & " " & que & " reconstruido(s) por el motor."
        If repartidas > 0 Then mensaje &= " " & repartidas & " corrida(s) con mas de un producto quedan fuera."
        If fallidos > 0 Then mensaje &= " " & fallidos & " fallaron; el primero: " & primerError
        Return New ResultadoImportacionDTO With {.Exitoso = True, .Mensaje = mensaje, .FilasProcesadas = hechos}
    End Function

    Private Function ImportarOrdenesProduccion(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer, desde As Date?, hasta As Date?) As ResultadoImportacionDTO
        Dim suc As String = "", usuarioId, almacenId, sucursalId As Integer
        Dim falta = PrepararHistoria(cnMy, empresaId, suc, usuarioId, almacenId, sucursalId)
        If falta <> "" Then Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = falta}
        Dim repartidas As Integer = 0, fallidos As Integer = 0, primerError As String = ""
        ' A missing desde or hasta becomes a fixed far bound, so an open range covers the whole
        ' kardex.
        Dim pasos = CorridasDePlanta(cnPg, suc, If(desde, New Date(1900, 1, 1)), If(hasta, New Date(2999, 1, 1)), CatalogoArticulos(cnMy, empresaId),
                                     sucursalId, almacenId, usuarioId, repartidas)
        Return MensajeHistoria(CorrerHistoria(pasos, fallidos, primerError), "corrida(s) de planta", fallidos, primerError, repartidas)
    End Function

    ''' <summary>
    ''' El kardex entero de Kepler de la sucursal (kdij), en orden cronologico y por el motor: cada
    ''' documento de Kepler (genero, naturaleza, transaccion y folio) es un movimiento de inventario
    ''' (A entra, D sale) en unidad base, y las corridas de planta son producciones. La existencia
    ''' queda como la suma de la historia, por eso EXISTENCIAS no se importa antes.
    ''' </summary>
    Private Function ImportarHistoriaInventario(cnPg As NpgsqlConnection, cnMy As NpgsqlConnection, empresaId As Integer, desde As Date?, hasta As Date?) As ResultadoImportacionDTO
        Dim suc As String = "", usuarioId, almacenId, sucursalId As Integer
        Dim falta = PrepararHistoria(cnMy, empresaId, suc, usuarioId, almacenId, sucursalId)
        If falta <> "" Then Return New ResultadoImportacionDTO With {.Exitoso = False, .Mensaje = falta}
        ' Same fixed far bounds as ImportarOrdenesProduccion, used for both the runs and the
        ' movements.
        Dim fDesde = If(desde, New Date(1900, 1, 1)), fHasta = If(hasta, New Date(2999, 1, 1))
        Dim articulos = CatalogoArticulos(cnMy, empresaId)
        Dim repartidas As Integer = 0, fallidos As Integer = 0, primerError As String = "", sinArticulo As Integer = 0
        ' Production runs enter pasos first; the query below excludes the same N/90 rows so they
        ' are not replayed twice as movements.
        Dim pasos = CorridasDePlanta(cnPg, suc, fDesde, fHasta, articulos, sucursalId, almacenId, usuarioId, repartidas)
        ' Lines are grouped per source document under the key "c4|c5|c6|c8", such as "X|A|5|77";
        ' since c5 is part of the key, the A and D lines of one folio become two documents.
        Dim documentos As New Dictionary(Of String, (Fecha As Date, Entra As Boolean, Lineas As List(Of LineaMovimientoInventarioDTO)))
        Using cmd As New NpgsqlCommand("SELECT trim(j.c4::text) || '|' || trim(j.c5::text) || '|' || trim(j.c6::text) || '|' || trim(j.c8::text), j.c10, trim(j.c5::text), trim(j.c3::text), " & CantidadBaseKdij & "
              FROM k95.kdij j LEFT JOIN k95.kdii i ON i.c1 = j.c3
             WHERE j.c1 = @suc AND j.c10 >= @d AND j.c10 < @h AND j.c11 <> 0 AND NOT (j.c4 = 'N' AND j.c6 = '90')
             ORDER BY j.c10", cnPg)
            cmd.Parameters.AddWithValue("@suc", suc)
            cmd.Parameters.AddWithValue("@d", fDesde)
            cmd.Parameters.AddWithValue("@h", fHasta)
            cmd.CommandTimeout = 600
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim articulo As Integer
                    ' Rows with an unknown article are counted and skipped before a document is
                    ' opened, so a document whose rows are all unknown never exists.
                    If Not articulos.TryGetValue(dr.GetString(3), articulo) Then sinArticulo += 1 : Continue While
                    Dim clave = dr.GetString(0)
                    ' Entra comes from the first row and holds for the whole document, since c5 is
                    ' part of the key; Fecha is the earliest row's, by the query order.
                    If Not documentos.ContainsKey(clave) Then documentos(clave) = (dr.GetDateTime(1), dr.GetString(2) = "A", New List(Of LineaMovimientoInventarioDTO))
                    ' Quantities are already positive base-unit amounts from CantidadBaseKdij; the
                    ' direction comes from the document type chosen below.
                    documentos(clave).Lineas.Add(New LineaMovimientoInventarioDTO With {.ArticuloId = articulo, .Cantidad = Convert.ToDecimal(dr.GetValue(4)),
                                                                                   .Descripcion = "Kepler " & clave})
                End While
            End Using
        End Using
        For Each kv In documentos
            Dim clave = kv.Key, doc = kv.Value
            ' Entering documents become AjusteEntrada and leaving ones AjusteSalida, all in the
            ' company's "-1" warehouse.
            pasos.Add(New PasoHistoria With {.Fecha = doc.Fecha, .Descripcion = "documento " & clave, .Aplicar =
                Sub() InventarioPos.RegistrarMovimiento(If(doc.Entra, TiposDocumento.AjusteEntrada, TiposDocumento.AjusteSalida), sucursalId, almacenId, usuarioId,
                                                        doc.Lineas, "Historia de Kepler " & clave & " del " & doc.Fecha.ToString("yyyy-MM-dd"), True)})
        Next
        Dim r = MensajeHistoria(CorrerHistoria(pasos, fallidos, primerError), "movimiento(s) y corrida(s)", fallidos, primerError, repartidas)
        ' Skipped rows are reported apart from the failures, since they never became steps.
        If sinArticulo > 0 Then r.Mensaje &= " " & sinArticulo & " renglon(es) de articulos que no estan en TELTAREL quedan fuera."
        Return r
    End Function

#End Region

End Module
