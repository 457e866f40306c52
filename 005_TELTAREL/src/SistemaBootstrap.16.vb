Imports Npgsql
Imports Serilog

Partial Public Module SistemaBootstrap

    ' Catalogos del SAT para Carta Porte, sembrados de fabrica. Cada entrada trae
    ' la tabla, el XML de catalogo que la origina y el par de columnas
    ' (nombre BD, atributo XML).
    '
    ' Tupla: (tabla, archivo, columnas BD, atributos XML, refrescable)
    '
    ' Un catalogo no refrescable que ya tiene filas no se toca; uno refrescable se
    ' vuelve a recorrer en cada arranque para agregar las claves que falten.
    Private Sub SembrarCatalogosSatCartaPorte(cn As NpgsqlConnection)
        Dim catalogos As (Tabla As String, Archivo As String, Cols As String(), Atributos As String(), Refrescable As Boolean)() = {
            ("cat_sat_estado", "CAT_ESTADOS.xml",
             {"clave", "pais", "descripcion"}, {"Clave", "Pais", "Descripcion"}, False),
            ("cat_sat_municipio", "CAT_MUNICIPIO.xml",
             {"clave", "estado", "descripcion"}, {"Clave", "Estado", "Descripcion"}, False),
            ("cat_sat_localidad", "CAT_LOCALIDAD.xml",
             {"clave", "estado", "descripcion"}, {"Clave", "Estado", "Descripcion"}, False),
            ("cat_sat_codigo_postal", "CAT_CODIGO_POSTAL.xml",
             {"codigo_postal", "estado", "municipio", "localidad"},
             {"c_CodigoPostal", "c_Estado", "c_Municipio", "c_Localidad"}, False),
            ("cat_sat_subtipo_remolque", "CAT_SUBTIPO_REMOLQUE.xml",
             {"clave", "descripcion"}, {"Clave", "Descripcion"}, False),
            ("cat_sat_material_peligroso", "CAT_MATERIAL_PELIGROSO.xml",
             {"clave", "descripcion", "clase"}, {"Clave", "Descripcion", "Clase"}, False),
            ("cat_sat_embalaje", "CAT_TIPO_EMBALAJE.xml",
             {"clave", "descripcion"}, {"Clave", "Descripcion"}, False),
            ("cat_sat_config_vehicular", "CAT_CONFIG_AUTOTRANSPORTE.xml",
             {"clave", "descripcion"}, {"Clave", "Descripcion"}, True),
            ("cat_sat_tipo_permiso", "CAT_TIPO_PERMISO.xml",
             {"clave", "descripcion"}, {"Clave", "Descripcion"}, True)
        }
        For Each cat In catalogos
            Try
                ' A missing table is skipped without any notice.
                If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, cat.Tabla) Then Continue For
                ' No es refrescable: si ya hay filas, no se toca.
                If Not cat.Refrescable Then
                    Using cmd As New NpgsqlCommand("SELECT EXISTS (SELECT 1 FROM " & cat.Tabla & ")", cn)
                        If Convert.ToBoolean(cmd.ExecuteScalar()) Then Continue For
                    End Using
                End If
                Dim ruta = ResolverRutaScript(IO.Path.Combine("backups", "sat_cartaporte", cat.Archivo))
                If Not IO.File.Exists(ruta) Then
                    ' This notice holds a single message, so each failing catalog overwrites the
                    ' previous one.
                    AvisosSistemaPos.ErrorCatalogoSat = "El catalogo del SAT " & cat.Tabla &
                        " esta vacio y no se encontro su archivo de fabrica (" & ruta & ")."
                    Continue For
                End If
                ' <row> uniformes, un atributo XML por columna de cat.Cols. Una fila
                ' sin clave o sin descripcion se omite; un atributo que falta va
                ' como DBNull, salvo pais, que siempre es MEX.
                '
                ' ON CONFLICT DO NOTHING: inserta los codigos que no estaban y no
                ' toca los ya existentes.
                Dim xml = XDocument.Load(ruta)
                Dim sqlCols = String.Join(", ", cat.Cols)
                ' Parameters are named @p0..@pN by position, so Cols and Atributos must have the
                ' same length and line up index by index.
                Dim sqlParams = String.Join(", ", cat.Cols.Select(Function(c, i) "@p" & i))
                ' The whole catalog goes in one transaction. A failing row leaves the Using
                ' without Commit, so none of that catalog's rows stay, and the Catch moves on to
                ' the next catalog.
                Using trn = cn.BeginTransaction()
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO " & cat.Tabla & " (" & sqlCols & ") VALUES (" & sqlParams & ") ON CONFLICT DO NOTHING",
                        cn, trn)
                        For i = 0 To cat.Cols.Length - 1
                            cmd.Parameters.Add(New NpgsqlParameter("@p" & i, NpgsqlTypes.NpgsqlDbType.Varchar))
                        Next
                        For Each fila In xml.Root.Elements("row")
                            Dim conDesc = True
                            For i = 0 To cat.Atributos.Length - 1
                                ' A missing attribute converts to Nothing, which is handled the
                                ' same as a blank value.
                                Dim val = CStr(fila.Attribute(cat.Atributos(i)))
                                If String.IsNullOrWhiteSpace(val) Then
                                    ' The first column is the key (clave, or codigo_postal). The
                                    ' postal-code catalog has no descripcion, so only a missing
                                    ' key skips its rows.
                                    If i = 0 OrElse cat.Cols(i) = "descripcion" Then conDesc = False
                                    ' Every parameter is set on every row, so no value carries
                                    ' over from the previous row.
                                    cmd.Parameters(i).Value = If(cat.Cols(i) = "pais", CObj("MEX"), DBNull.Value)
                                Else
                                    val = val.Trim()
                                    ' En los refrescables la descripcion se recorta a 150.
                                    If cat.Refrescable AndAlso cat.Cols(i) = "descripcion" AndAlso val.Length > 150 Then
                                        val = val.Substring(0, 150)
                                    End If
                                    cmd.Parameters(i).Value = val
                                End If
                            Next
                            If conDesc Then cmd.ExecuteNonQuery()
                        Next
                    End Using
                    trn.Commit()
                End Using
            Catch ex As Exception
                AvisosSistemaPos.ErrorCatalogoSat = "No se pudo cargar el catalogo del SAT " & cat.Tabla & ": " & ex.Message
                Console.Error.WriteLine(AvisosSistemaPos.ErrorCatalogoSat)
            End Try
        Next
    End Sub

    ' Los errores de esquema se acumulan en _erroresArranque y, al terminar el
    ' arranque, ReportarErroresArranque los muestra agrupados. Los de un paso
    ' marcado tolerante no impiden que el servidor se levante; los demas si.

    ' Corre un paso de arranque marcándolo como TOLERANTE.
    Private Sub PasoTolerado(nombre As String, accion As Action)
        ' The previous flag is restored rather than reset to False, so a tolerated step nested
        ' inside another tolerated step still leaves the flag True when it returns.
        Dim anterior = _pasoTolerante
        _pasoTolerante = True
        Try
            Paso(nombre, accion)
        Finally
            _pasoTolerante = anterior
        End Try
    End Sub

    ' Corre un paso del arranque. Un error que escape del paso ENTERO no debe
    ' impedir los que siguen, pero queda REGISTRADO para que el resumen del
    ' arranque lo reporte. _pasoActual lleva el nombre del paso mientras corre.
    Private Sub Paso(nombre As String, accion As Action)
        ' The previous name is kept and restored, so nested steps report their own name and the
        ' outer name comes back afterwards.
        Dim anterior = _pasoActual
        _pasoActual = nombre
        Try
            accion()
        Catch ex As Exception
            ' This context marks an exception that escaped the whole step, as opposed to errors
            ' recorded statement by statement inside it.
            RegistrarErrorArranque("(paso completo)", ex)
        Finally
            _pasoActual = anterior
        End Try
    End Sub

    ' Pone las secuencias de identidad de cada tabla por encima del maximo que ya
    ' tiene, para que un INSERT sin id no repita uno existente. El maximo se busca
    ' solo entre los ids del bloque de esta instalacion, asi una secuencia que
    ' quedo fuera del bloque regresa a su rango propio.
    Friend Sub SincronizarSecuencias(cn As NpgsqlConnection)
        Dim desde As Long = 0
        Dim hasta As Long = Long.MaxValue
        ' If the query fails or no local site exists, desde stays 0 and hasta Long.MaxValue, so
        ' the maximum is taken over every id and the out-of-block check below is skipped.
        Try
            Using cmd As New NpgsqlCommand("SELECT bloque_id FROM sync_sitios WHERE es_local = TRUE LIMIT 1", cn)
                Dim r = cmd.ExecuteScalar()
                If r IsNot Nothing AndAlso r IsNot DBNull.Value Then
                    Dim bloque As Long = Convert.ToInt64(r)
                    ' Each installation owns a block of 100000000 ids; block 3 gives desde
                    ' 300000000 and hasta 400000000, with hasta exclusive.
                    desde = TamanoBloque * bloque
                    hasta = desde + TamanoBloque
                End If
            End Using
        Catch
        End Try

        ' Una secuencia puede estar fuera del bloque aunque la tabla tenga filas
        ' propias. Buscarlo ANTES del ajuste, porque despues se corrige sola y no
        ' quedaria el rastro.
        If hasta <> Long.MaxValue Then
            Try
                Using cmd As New NpgsqlCommand(
                    "SELECT string_agg(sequencename || ' (' || last_value || ')', ', ' ORDER BY sequencename)
                       FROM pg_sequences
                      WHERE schemaname = current_schema()
                        AND last_value IS NOT NULL
                        AND last_value >= @tamano
                        AND (last_value < @desde OR last_value >= @hasta)", cn)
                    cmd.Parameters.AddWithValue("@tamano", TamanoBloque)
                    cmd.Parameters.AddWithValue("@desde", desde)
                    cmd.Parameters.AddWithValue("@hasta", hasta)
                    ' string_agg yields NULL when nothing matches, which converts to an empty
                    ' string and clears any earlier notice.
                    Dim cuales = Convert.ToString(cmd.ExecuteScalar())
                    If Not String.IsNullOrWhiteSpace(cuales) Then
                        AvisosSistemaPos.SecuenciasFueraDeBloque =
                            "Habia secuencias emitiendo ids FUERA del bloque de esta instalacion (" & desde & " a " &
                            (hasta - 1) & "): " & Left(cuales, 300) &
                            ". Ya se corrigieron, PERO las filas que alcanzaron a escribirse con un id ajeno siguen ahi, " &
                            "y una sucursal puede dejar de poder subir por eso. Casi siempre viene de reajustar las " &
                            "secuencias con MAX(id) sin filtrar por bloque despues de un restore."
                    Else
                        AvisosSistemaPos.SecuenciasFueraDeBloque = ""
                    End If
                End Using
            Catch
            End Try
        End If

        ' El maximo se busca entre las filas de este bloque (via
        ' information_schema).
        Dim sql = "
DO $$
DECLARE r record; maximo bigint;
BEGIN
  FOR r IN
    SELECT c.table_name AS tabla, pg_get_serial_sequence(c.table_name, c.column_name) AS secuencia
      FROM information_schema.columns c
     WHERE c.table_schema = current_schema()
       AND c.column_name = 'id'
       AND c.is_identity = 'YES'
  LOOP
    IF r.secuencia IS NOT NULL THEN
      EXECUTE format('SELECT COALESCE(MAX(id), 0) FROM %I WHERE id >= %s AND id < %s',
                     r.tabla, " & desde & "::text, " & hasta & "::text) INTO maximo;
      IF maximo < " & desde & " THEN
        -- Todavia no hay nada propio en esta tabla: el siguiente id es el
        -- primero del bloque. is_called=false hace que nextval devuelva EL
        -- valor, no el siguiente -- que es justo lo que se quiere aqui.
        PERFORM setval(r.secuencia, GREATEST(" & desde & ", 1), false);
      ELSE
        PERFORM setval(r.secuencia, GREATEST(maximo, 1), maximo > 0);
      END IF;
    END IF;
  END LOOP;
END $$;"
        ' For block 3 with an empty table, maximo is 0, which is below 300000000, so nextval
        ' returns 300000000. With rows up to 300000042, is_called is true and nextval returns
        ' 300000043. In block 0 an empty table gives setval(1, false), so the first id is 1.
        Try
            Using cmd As New NpgsqlCommand(sql, cn)
                ' Runs one MAX per identity table, so it can exceed the default timeout on large
                ' databases.
                cmd.CommandTimeout = 120
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' No se traga en silencio: se registra para el resumen del arranque.
            RegistrarErrorArranque("(sincronizar secuencias)", ex)
        End Try
    End Sub

    Public Sub ReportarErroresArranque()
        ' With no errors, no detail file is written, so the file from an earlier start stays on
        ' disk.
        If _erroresArranque.Count = 0 Then
            Console.WriteLine("Arranque sin errores de esquema.")
            Return
        End If
        Dim tolerados = _erroresArranque.Where(Function(e) e.Tolerado).ToList()
        Dim bloqueantes = _erroresArranque.Where(Function(e) Not e.Tolerado).ToList()

        ' Primero lo tolerado: el sistema sigue sin esas sentencias.
        If tolerados.Count > 0 Then
            Console.WriteLine()
            Console.WriteLine("=== ARRANQUE: " & tolerados.Count &
                " sentencia(s) no se pudieron aplicar, y el sistema sigue sin ellas ===")
            ' Tolerated errors are grouped only by context; the printed class is a sample taken
            ' from the first error in the group.
            For Each g In tolerados.GroupBy(Function(e) e.Contexto).OrderByDescending(Function(grp) grp.Count())
                Console.WriteLine("  " & g.Count().ToString().PadLeft(4) & " en " & g.Key)
                Console.WriteLine("       " & ClaseDeError(g.First().Detalle))
            Next
        End If

        If bloqueantes.Count = 0 Then
            ' The detail file is written even when every error was tolerated.
            GuardarDetalleArranque()
            Console.WriteLine()
            Return
        End If

        Console.WriteLine()
        Console.WriteLine("=== ARRANQUE: " & bloqueantes.Count & " sentencia(s) fallaron ===")
        ' Agrupado por clase de error y, dentro de cada una, por contexto (el
        ' archivo de donde vino), para ver de un vistazo si es un motivo repetido.
        For Each g In bloqueantes.GroupBy(Function(e) ClaseDeError(e.Detalle)).OrderByDescending(Function(grp) grp.Count())
            Console.WriteLine("  " & g.Count().ToString().PadLeft(4) & "  " & g.Key)
            ' Only the four most frequent contexts per class are printed; the rest appear only in
            ' the file.
            For Each g2 In g.GroupBy(Function(e) e.Contexto).OrderByDescending(Function(grp) grp.Count()).Take(4)
                Console.WriteLine("          " & g2.Count().ToString().PadLeft(3) & " en " & g2.Key)
            Next
        Next
        GuardarDetalleArranque()
        ' Si queda cualquier sentencia bloqueante sin aplicar, el servidor NO se
        ' levanta: hay que corregir la base y arrancar de nuevo.
        Console.WriteLine()
        ' This throw runs after the file is saved, so the detail is on disk before startup stops.
        Throw New InvalidOperationException(bloqueantes.Count & " sentencia(s) de esquema fallaron al arrancar. El servidor NO se levanta con la base a medias: revisa el detalle en " & CarpetaMaquina.Archivo("errores_arranque.txt") & " y vuelve a arrancar.")
    End Sub

    ' El detalle completo no cabe en el resumen: va a un archivo en la carpeta de
    ' la maquina, para poder recorrerlo sin tener el log abierto.
    Private Sub GuardarDetalleArranque()
        ' Write errors are swallowed so that a failed file write never replaces the startup
        ' exception with a different one.
        Try
            Dim carpeta = CarpetaMaquina.Raiz
            IO.Directory.CreateDirectory(carpeta)
            Dim archivo = IO.Path.Combine(carpeta, "errores_arranque.txt")
            ' WriteAllLines overwrites the file, so it only holds the errors from the latest
            ' start.
            IO.File.WriteAllLines(archivo, _erroresArranque.Select(
                Function(e) "[" & e.Contexto & If(e.Tolerado, " | TOLERADO", "") & "] " & e.Detalle & vbCrLf & "    " & Left(e.Comando, 400) & vbCrLf))
            Console.WriteLine("Detalle completo en: " & archivo)
        Catch
        End Try
    End Sub

    ' Un error trae nombres y valores entre comillas que lo hacen unico. Quitando
    ' eso, lo que queda es la forma del problema, que sirve para agruparlos.
    Private Function ClaseDeError(detalle As String) As String
        ' Quoted names and values are replaced with X, so 'column «a» does not exist' and 'column
        ' «b» does not exist' fall into the same group.
        Dim forma = System.Text.RegularExpressions.Regex.Replace(detalle, "«[^»]*»", "X")
        forma = System.Text.RegularExpressions.Regex.Replace(forma, """[^""]*""", "X")
        ' Messages that differ only after 110 characters are grouped together.
        Return If(forma.Length <= 110, forma, Left(forma, 110))
    End Function

    ' Siembra los reportes que vienen de fabrica (carpeta reportes). TOLERANTE:
    ' si falla no debe impedir que arranque el servidor.
    Private Sub SembrarReportesDeFabrica()
        ' These errors are logged but never registered as startup errors, so they never block
        ' startup or appear in the summary.
        Try
            Dim resultado = ReportesPos.SembrarDeFabrica(ResolverCarpetaScript("reportes"))
            ' Nothing is logged when no report was added or updated.
            If resultado.Sembrados > 0 OrElse resultado.Actualizados > 0 Then
                Log.Information("Reporteador: {Nuevos} reporte(s) de fabrica sembrados, {Act} actualizados",
                                resultado.Sembrados, resultado.Actualizados)
            End If
            If resultado.RespetadosPorEdicionLocal > 0 Then
                Log.Information("Reporteador: {Cuantos} reporte(s) de fabrica tienen version nueva pero estan modificados aqui; se respetaron",
                                resultado.RespetadosPorEdicionLocal)
            End If
        Catch ex As Exception
            Log.Warning(ex, "No se pudieron sembrar los reportes de fabrica")
        End Try
    End Sub

    ' Siembra las plantillas de ticket que vienen de fabrica (carpeta tickets).
    ' TOLERANTE: si falla no debe impedir que arranque el servidor.
    Private Sub SembrarPlantillasTicketDeFabrica()
        Try
            Dim resultado = PlantillaTicketPos.SembrarDeFabrica(ResolverCarpetaScript("tickets"))
            If resultado.Sembrados > 0 OrElse resultado.Actualizados > 0 Then
                Log.Information("Plantillas de ticket: {Nuevas} sembrada(s), {Act} actualizada(s)",
                                resultado.Sembrados, resultado.Actualizados)
            End If
            If resultado.RespetadosPorEdicionLocal > 0 Then
                Log.Information("Plantillas de ticket: {Cuantas} con version nueva pero modificadas aqui; se respetaron",
                                resultado.RespetadosPorEdicionLocal)
            End If
        Catch ex As Exception
            Log.Warning(ex, "No se pudieron sembrar las plantillas de ticket de fabrica")
        End Try
    End Sub

    ' Siembra los formatos impresos que vienen de fabrica (carpeta formatos).
    ' TOLERANTE: si falla no debe impedir que arranque el servidor.
    Private Sub SembrarFormatosImpresosDeFabrica()
        Try
            Dim resultado = FormatoImpresoPos.SembrarDeFabrica(ResolverCarpetaScript("formatos"))
            If resultado.Sembrados > 0 OrElse resultado.Actualizados > 0 Then
                Log.Information("Formatos impresos: {Nuevos} sembrado(s), {Act} actualizado(s)",
                                resultado.Sembrados, resultado.Actualizados)
            End If
            If resultado.RespetadosPorEdicionLocal > 0 Then
                Log.Information("Formatos impresos: {Cuantos} con version nueva pero editados aqui; se respetaron",
                                resultado.RespetadosPorEdicionLocal)
            End If
        Catch ex As Exception
            Log.Warning(ex, "No se pudieron sembrar los formatos impresos de fabrica")
        End Try
    End Sub

End Module
