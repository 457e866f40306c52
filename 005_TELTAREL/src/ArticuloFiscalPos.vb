Imports Npgsql

Public Module ArticuloFiscalPos

    ''' Catálogo CFDI-SAT del tenant: indica si las tablas de claves de producto y de unidad tienen datos.
    Public Const CteCatalogoSat As String = "sat_cat AS (" &
        "SELECT EXISTS (SELECT 1 FROM cat_sat_clave_prod_serv) hay_prod, " &
        "EXISTS (SELECT 1 FROM cat_sat_clave_unidad) hay_uni)"

    ''' Expresion SQL que arma el texto de lo que FALTA o es invalido para facturar, rama por rama
    ''' (NULL = articulo facturable). Distingue tres estados de la clave SAT: vacia, inexistente
    ''' en el catalogo, o "no se puede comprobar si el catalogo no esta cargado" - la prueba de
    ''' sat_cat.hay_prod evita el falso positivo de marcar claves validas como inexistentes.
    ''' tabla: "a" (cat_articulos) o "im" (items de movimiento inline).
    Public Function ExpresionFaltaFiscal(tabla As String) As String
        ' COALESCE and TRIM make NULL and blank keys both count as empty. The text cast also
        ' accepts key columns that are not text.
        Dim prod = "TRIM(COALESCE(" & tabla & ".clave_prod_serv_sat::text,''))"
        Dim uni = "TRIM(COALESCE(" & tabla & ".clave_unidad_sat::text,''))"
        ' Each product message ends in ", " so TRIM strips it when the unit is fine, e.g. 'sin
        ' clave SAT, ' becomes 'sin clave SAT'. NULLIF turns an empty result into NULL. Callers
        ' must join sat_cat.
        Return "NULLIF(TRIM(BOTH ', ' FROM " &
            "CASE WHEN " & prod & "='' THEN 'sin clave SAT, ' " &
            "WHEN NOT sat_cat.hay_prod THEN 'no se puede comprobar la clave SAT: el catalogo del SAT no esta cargado, ' " &
            "WHEN NOT EXISTS (SELECT 1 FROM cat_sat_clave_prod_serv cps WHERE cps.clave = " & prod & ") THEN 'la clave SAT ' || " & prod & " || ' no existe, ' " &
            "ELSE '' END || " &
            "CASE WHEN " & uni & "='' THEN 'sin unidad SAT' " &
            "WHEN NOT sat_cat.hay_uni THEN 'no se puede comprobar la unidad SAT: el catalogo del SAT no esta cargado' " &
            "WHEN NOT EXISTS (SELECT 1 FROM cat_sat_clave_unidad cus WHERE cus.clave = " & uni & ") THEN 'la unidad SAT ' || " & uni & " || ' no existe' " &
            "ELSE '' END), '')"
    End Function

    ''' Nombres de los articulos que no pueden expedir el CFDI, con su motivo; "" si estan
    ''' todos bien. Es la misma logica del check "No listos para facturar" de Catalogo
    ''' general, para validar antes de timbrar.
    Public Function MotivoNoFacturable(articuloIds As IEnumerable(Of Integer)) As String
        ' Null input counts as empty, and duplicates are dropped. With no ids, it returns ""
        ' without opening a connection.
        Dim ids() As Integer = If(articuloIds, Enumerable.Empty(Of Integer)()).Distinct().ToArray()
        If ids.Length = 0 Then Return ""
        Dim items As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The WHERE repeats the expression so only failing items come back, and the
            ' parenthesised reason is never NULL.
            Using cmd As New NpgsqlCommand("WITH " & CteCatalogoSat &
                " SELECT COALESCE(NULLIF(TRIM(a.nombre_corto),''), a.descripcion) || ' (' || " &
                ExpresionFaltaFiscal("a") & " || ')' " &
                "FROM cat_articulos a CROSS JOIN sat_cat " &
                "WHERE a.id = ANY(@ids) AND " & ExpresionFaltaFiscal("a") & " IS NOT NULL ORDER BY a.codigo", cn)
                cmd.Parameters.AddWithValue("@ids", ids)
                Using dr = cmd.ExecuteReader()
                    While dr.Read() : items.Add(dr.GetString(0)) : End While
                End Using
            End Using
        End Using
        If items.Count = 0 Then Return ""
        ' Only the first three by codigo are named. For example, five failing items show three
        ' names plus " y 2 mas".
        Return items.Count & " articulo(s) sin datos fiscales completos: " &
            String.Join(", ", items.Take(3)) & If(items.Count > 3, " y " & CStr(items.Count - 3) & " mas", "") &
            ". Se corrigen en el articulo (clave SAT y unidad SAT); el Catalogo general los lista con el check ""No listos para facturar""."
    End Function
End Module
