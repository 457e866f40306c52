' Reads the PostgreSQL catalog once for tables whose names start with nom_, chk_, sis_ or rh_, and
' stores their columns, primary keys, unique constraints and single-column foreign keys in
' dictionaries keyed by table name without regard to case. Leer must run first with an open
' connection. Every other member works only on that in-memory snapshot. ExpresionValor turns a
' parameter into a SQL cast using the stored column type and default, and OrdenTopologico uses the
' foreign-key map to order tables so that referenced tables come first.
Imports Npgsql

Public Class EsquemaDestino

#Region "Propiedades"

    ''' <summary>
    ''' The inner dictionaries created in Leer also ignore case, so both the table and the column
    ''' lookups ignore case.
    ''' </summary>
    Private _Columnas As New Dictionary(Of String, Dictionary(Of String, ColumnaDestino))(StringComparer.OrdinalIgnoreCase)
    Private _LlavePrimaria As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private _Foraneas As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' A table can have several unique constraints. Each one is kept as its own list of columns, in
    ''' key order.
    ''' </summary>
    Private _Unicos As New Dictionary(Of String, List(Of List(Of String)))(StringComparer.OrdinalIgnoreCase)

    '*=====================================================
    '* Columnas
    '* Columnas.Item(tabla, columna) = ColumnaDestino
    '* Columnas.Item(rh_empleados, nombre_columna) = ColumnaDestino

    Public ReadOnly Property Columnas As Dictionary(Of String, Dictionary(Of String, ColumnaDestino))
        Get
            Return _Columnas
        End Get
    End Property

    '*=====================================================
    '* LLaves primarias
    '* LlavePrimaria.Item(tabla) = Columnas que la componen en orden
    '* Llaves primarias

    Public ReadOnly Property LlavePrimaria As Dictionary(Of String, List(Of String))
        Get
            Return _LlavePrimaria
        End Get
    End Property

    '*=====================================================
    '* LLaves foraneas mono-columna
    '* Foraneas.Item(tabla, columna_origen) = nombre de la tabla referenciada
    '* Sólo se incluyen las llaves forneas que sólo tienen 1 columna, las de más columnas no se contemplan

    Public ReadOnly Property Foraneas As Dictionary(Of String, Dictionary(Of String, String))
        Get
            Return _Foraneas
        End Get
    End Property

    '*=====================================================
    '* Restricciones únicas
    '* Unicos.Item(tabla) = lista de restricciones, cada una con las columnas que la componen

    Public ReadOnly Property Unicos As Dictionary(Of String, List(Of List(Of String)))
        Get
            Return _Unicos
        End Get
    End Property

    ''' <summary>
    ''' The field initializers already create empty dictionaries, so an instance built here answers
    ''' every query as if no table existed until Leer fills it.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

#Region "Leer"

    Public Shared Function Leer(cn As NpgsqlConnection) As EsquemaDestino
        Dim esq As New EsquemaDestino

        ' The backslash makes each underscore in LIKE match a literal underscore, not any single
        ' character. pg_table_is_visible limits rows to tables reachable through the search path,
        ' so each bare table name stands for one table.
        Dim sql As String = "SELECT table_name, column_name, udt_name, is_nullable, column_default, is_generated, COALESCE(identity_generation,'')" &
                        " FROM information_schema.columns" &
                        " WHERE pg_table_is_visible((quote_ident(table_schema) || '.' || quote_ident(table_name))::regclass)" &
                        " AND (table_name LIKE 'nom\_%' OR table_name LIKE 'chk\_%' OR table_name LIKE 'sis\_%' OR table_name LIKE 'rh\_%')" &
                        " ORDER BY table_name, ordinal_position"

        Using cmd As New NpgsqlCommand(sql, cn),
            rd As NpgsqlDataReader = cmd.ExecuteReader
            Do While rd.Read
                Dim tabla As String = rd.GetString(0)
                If Not esq.Columnas.ContainsKey(tabla) Then esq.Columnas(tabla) = New Dictionary(Of String, ColumnaDestino)(StringComparer.OrdinalIgnoreCase)
                esq.Columnas(tabla)(rd.GetString(1)) = New ColumnaDestino With {.Nombre = rd.GetString(1),
                                                                                .Tipo = rd.GetString(2),
                                                                                .AceptaNulos = rd.GetString(3) = "YES",
                                                                                .TieneDefault = Not rd.IsDBNull(4),
                                                                                .Predeterminado = If(rd.IsDBNull(4), "", rd.GetString(4)),
                                                                                .EsGenerada = rd.GetString(5) = "ALWAYS" OrElse rd.GetString(6) = "ALWAYS"}
            Loop
        End Using

        ' unnest WITH ORDINALITY pairs each key column number with its position, and ordering by
        ' that position adds columns to the list in key order.
        sql = "SELECT t.relname, a.attname, k.orden" &
                  " FROM pg_constraint c" &
                  " JOIN pg_class t ON t.oid = c.conrelid" &
                  " JOIN LATERAL unnest(c.conkey) WITH ORDINALITY AS k(num, orden) ON true" &
                  " JOIN pg_attribute a ON a.attrelid = t.oid AND a.attnum = k.num" &
                  " WHERE c.contype = 'p'" &
                  " AND t.relname ~ '^(nom_|chk_|sis_|rh_)' AND pg_table_is_visible(t.oid)" &
                  " ORDER BY t.relname, k.orden"

        Using cmd As New NpgsqlCommand(sql, cn),
            rd As NpgsqlDataReader = cmd.ExecuteReader
            Do While rd.Read
                Dim tabla As String = rd.GetString(0)
                If Not esq.LlavePrimaria.ContainsKey(tabla) Then esq.LlavePrimaria(tabla) = New List(Of String)
                esq.LlavePrimaria(tabla).Add(rd.GetString(1))
            Loop
        End Using

        sql = "SELECT t.relname, c.conname, a.attname, k.orden" &
                      " FROM pg_constraint c" &
                      " JOIN pg_class t ON t.oid = c.conrelid" &
                      " JOIN LATERAL unnest(c.conkey) WITH ORDINALITY AS k(num, orden) ON true" &
                      " JOIN pg_attribute a ON a.attrelid = t.oid AND a.attnum = k.num" &
                      " WHERE c.contype = 'u'" &
                      " AND t.relname ~ '^(nom_|chk_|sis_|rh_)' AND pg_table_is_visible(t.oid)" &
                      " ORDER BY t.relname, c.conname, k.orden"

        Using cmd As New NpgsqlCommand(sql, cn),
            rd As NpgsqlDataReader = cmd.ExecuteReader
            ' Grouping depends on the ORDER BY: all rows of one constraint arrive together, so a
            ' change of constraint name starts a new column list for the current table.
            Dim restriccionEnCurso As String = Nothing
            Dim restriccion_actual As List(Of String) = Nothing
            Do While rd.Read
                Dim tabla As String = rd.GetString(0)
                Dim restriccion As String = rd.GetString(1)
                If restriccionEnCurso <> restriccion Then
                    If Not esq.Unicos.ContainsKey(tabla) Then esq.Unicos(tabla) = New List(Of List(Of String))
                    restriccion_actual = New List(Of String)
                    esq.Unicos(tabla).Add(restriccion_actual)
                    restriccionEnCurso = restriccion
                End If
                restriccion_actual.Add(rd.GetString(2))
            Loop
        End Using

        ' With array_length = 1, conkey[1] is the only source column. Only the name of the
        ' referenced table is kept, and that table must also carry one of the four prefixes.
        sql = "SELECT t.relname, a.attname, f.relname" &
                  " FROM pg_constraint c" &
                  " JOIN pg_class t ON t.oid = c.conrelid" &
                  " JOIN pg_class f ON f.oid = c.confrelid" &
                  " JOIN pg_attribute a ON a.attrelid = t.oid AND a.attnum = c.conkey[1]" &
                  " WHERE c.contype = 'f'" &
                  " AND array_length(c.conkey,1) = 1" &
                  " AND t.relname ~ '^(nom_|chk_|sis_|rh_)' AND pg_table_is_visible(t.oid)" &
                  " AND f.relname ~ '^(nom_|chk_|sis_|rh_)'"

        Using cmd As New NpgsqlCommand(sql, cn),
                rd As NpgsqlDataReader = cmd.ExecuteReader
            Do While rd.Read
                Dim t_origen As String = rd.GetString(0)
                If Not esq.Foraneas.ContainsKey(t_origen) Then esq.Foraneas(t_origen) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ' If one column has more than one single-column foreign key, the last row read
                ' overwrites the earlier ones.
                esq.Foraneas(t_origen)(rd.GetString(1)) = rd.GetString(2)
            Loop
        End Using

        Return esq
    End Function

#End Region

#Region "Consultas y validaciones"

    Public Function Existe(tabla As String) As Boolean
        Return Columnas.ContainsKey(tabla)
    End Function

    Public Function TipoDe(tabla As String, columna As String) As String
        ' Returns an empty string when the table or column is not in the snapshot.
        If Not Columnas.ContainsKey(tabla) OrElse Not Columnas(tabla).ContainsKey(columna) Then Return ""
        Return Columnas(tabla)(columna).Tipo
    End Function

    Public Function EsGenerada(tabla As String, columna As String) As Boolean
        If Not Columnas.ContainsKey(tabla) OrElse Not Columnas(tabla).ContainsKey(columna) Then Return False
        Return Columnas(tabla)(columna).EsGenerada
    End Function

#End Region

#Region "Generación de expresiones y orden topológico"

    Public Class ColumnaDestino
        Public Property Nombre As String
        Public Property Tipo As String
        Public Property AceptaNulos As Boolean
        Public Property TieneDefault As Boolean
        Public Property Predeterminado As String = ""
        Public Property EsGenerada As Boolean
    End Class

    Public Function ExpresionValor(tabla As String, columna As String, parametro As String) As String
        Dim tipo_d As String = TipoDe(tabla, columna)
        Dim cast As String = "CAST(" & parametro & " AS " & tipo_d & ")"

        ' A table or column not in the snapshot gets the plain cast, built from the result of
        ' TipoDe.
        If Not Columnas.ContainsKey(tabla) OrElse Not Columnas(tabla).ContainsKey(columna) Then Return cast

        Dim dest As ColumnaDestino = Columnas(tabla)(columna)

        ' The default is added only when the column rejects nulls, has a default, and that default
        ' is not a sequence call.
        If dest.AceptaNulos OrElse Not dest.TieneDefault _
            OrElse dest.Predeterminado.TrimStart.StartsWith("nextval(", StringComparison.OrdinalIgnoreCase) Then

            Return cast
        End If

        Return "COALESCE(" & cast & ", " & dest.Predeterminado & ")"
    End Function

    ''' <summary>
    ''' Kahn's algorithm in rounds. Given {rh_a, rh_b, rh_c}, where rh_b references rh_a and rh_c
    ''' references rh_b, the result is rh_a, rh_b, rh_c. References to tables outside the set, and
    ''' self-references, are ignored.
    ''' </summary>
    Public Function OrdenTopologico(tablas As IEnumerable(Of String)) As List(Of String)
        ' Duplicate names collapse here without regard to case, and empty input returns an empty
        ' list.
        Dim conjunto As New HashSet(Of String)(tablas, StringComparer.OrdinalIgnoreCase)

        Dim adyacencia As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        For Each tabla As String In conjunto
            Dim dependencias As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If Foraneas.ContainsKey(tabla) Then
                For Each kvp As KeyValuePair(Of String, String) In Foraneas(tabla)
                    If conjunto.Contains(kvp.Value) AndAlso Not String.Equals(kvp.Value, tabla, StringComparison.OrdinalIgnoreCase) Then
                        dependencias.Add(kvp.Value)
                    End If
                Next
            End If
            adyacencia(tabla) = dependencias
        Next

        Dim resultado As New List(Of String)
        Do While adyacencia.Count > 0
            ' Each round takes every table with no pending dependency and sorts it alphabetically,
            ' so the same input always gives the same order.
            Dim sin_dependencias As List(Of String) =
                 adyacencia.Where(Function(p) p.Value.Count = 0).
                            Select(Function(p) p.Key).
                            OrderBy(Function(t) t).
                            ToList

            ' No free table means the rest form or depend on a cycle. They are appended
            ' alphabetically and no longer follow their references.
            If sin_dependencias.Count = 0 Then
                resultado.AddRange(adyacencia.Keys.OrderBy(Function(t) t))
                Exit Do
            End If

            For Each tabla As String In sin_dependencias
                resultado.Add(tabla)
                adyacencia.Remove(tabla)
            Next

            ' Deleting the tables just emitted from the remaining dependency sets frees the next
            ' round.
            For Each dependencias As HashSet(Of String) In adyacencia.Values
                For Each removida As String In sin_dependencias
                    dependencias.Remove(removida)
                Next
            Next
        Loop

        Return resultado
    End Function

#End Region

End Class
