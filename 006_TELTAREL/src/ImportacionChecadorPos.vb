' Keeps the MySQL checador connection settings in the PostgreSQL table sis_conexiones_importacion,
' tests that connection, and compares the checador schema with TELTAREL before an import. The one
' row keyed by CodigoConexion is the shared state: GuardarConexionChecador upserts it, and
' ObtenerConexionChecador reads it for Analizar. CadenaMySql turns those settings into the MySQL
' connection string used by both ProbarConexion and Analizar. Analizar loads a MapaChecador and
' reads the visible TELTAREL columns of tables that match PrefijosDestino. It then reads every
' MySQL base table, sorts each into NO_VIAJA, SIN_MAPA or VIAJA, and counts rows on both sides
' through ContarMySql and ContarPg.
Imports Npgsql
Imports MySql.Data.MySqlClient

Public Module ImportacionChecadorPos

    ''' <summary>
    ''' Key of the one settings row that every read and write here uses; the read casts it to
    ''' citext, so the stored code matches regardless of case.
    ''' </summary>
    Public Const CodigoConexion As String = "CHECADOR"

    ''' <summary>
    ''' Prefijos de las tablas de TELTAREL donde se posan las tablas que trae el checador.
    ''' </summary>
    Private ReadOnly PrefijosDestino() As String = {"nom\_%", "chk\_%", "sis\_%", "rh\_%"}

#Region "Conexion del checador"

    ''' <summary>
    ''' When no row exists, returns a bare ConexionChecadorDTO, so the per-column defaults below
    ''' apply only to a row that exists with null columns.
    ''' </summary>
    Public Function ObtenerConexionChecador() As ConexionChecadorDTO

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cm As New NpgsqlCommand("SELECT server, puerto, usuario, password, base_datos FROM sis_conexiones_importacion WHERE codigo=@c::citext", cn)
                cm.Parameters.AddWithValue("@c", CodigoConexion)
                Using dr As NpgsqlDataReader = cm.ExecuteReader()
                    If Not dr.Read() Then
                        Return New ConexionChecadorDTO()
                    End If

                    ' Each null column falls back on its own: a row with a stored server but null
                    ' puerto and base_datos yields that server, port 3306 and database "checador".
                    Return New ConexionChecadorDTO With {
                        .Server = If(dr.IsDBNull(0), "localhost", dr.GetString(0)),
                        .Puerto = If(dr.IsDBNull(1), 3306, dr.GetInt32(1)),
                        .Usuario = If(dr.IsDBNull(2), "root", dr.GetString(2)),
                        .Password = If(dr.IsDBNull(3), "", dr.GetString(3)),
                        .BaseDatos = If(dr.IsDBNull(4), "checador", dr.GetString(4))
                  }
                End Using
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Upsert on codigo: a new row gets the fixed nombre, tipo and activo=true, while a conflict
    ''' overwrites only the five connection fields and leaves nombre, tipo and activo as they were.
    ''' </summary>
    Public Sub GuardarConexionChecador(dto As ConexionChecadorDTO)

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cm As New NpgsqlCommand("INSERT INTO sis_conexiones_importacion " &
                                          "(codigo,nombre,tipo,server,puerto,usuario,password,base_datos,activo) " &
                                          "VALUES (@c,'Checador (MySQL)','MYSQL',@s,@p,@u,@pw,@bd,true) " &
                                          "ON CONFLICT (codigo) DO UPDATE SET " &
                                          "server=@s, puerto=@p, usuario=@u, password=@pw, base_datos=@bd", cn)
                cm.Parameters.AddWithValue("@c", CodigoConexion)
                cm.Parameters.AddWithValue("@s", dto.Server)
                cm.Parameters.AddWithValue("@p", dto.Puerto)
                cm.Parameters.AddWithValue("@u", dto.Usuario)
                ' A null password is stored as an empty string; the other fields are passed as
                ' they are.
                cm.Parameters.AddWithValue("@pw", If(dto.Password, ""))
                cm.Parameters.AddWithValue("@bd", dto.BaseDatos)
                cm.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Zero dates are converted so reads don't fail on them, TLS is used when the server offers it,
    ''' and the 300-second default timeout covers every command, including COUNT(*) over large
    ''' tables.
    ''' </summary>
    Friend Function CadenaMySql(dto As ConexionChecadorDTO) As String
        Return String.Format(
            "Server={0};Port={1};Database={2};Uid={3};Pwd={4};",
            dto.Server,
            dto.Puerto,
            dto.BaseDatos,
            dto.Usuario,
            dto.Password
         ) &
         "AllowZeroDateTime=True;ConvertZeroDateTime=True;SslMode=Preferred;" &
         "DefaultCommandTimeout=300"
    End Function

    ''' <summary>
    ''' Never throws: any exception from opening or querying becomes Exitoso=False with the
    ''' exception text, so a bad host, bad credentials and a wrong database all come back as a
    ''' message.
    ''' </summary>
    Public Function ProbarConexion(dto As ConexionChecadorDTO) As ResultadoConexionChecadorDTO

        Try

            Using cn As New MySqlConnection(CadenaMySql(dto))

                cn.Open()

                'Una conexion que "abre" no siempre es la conexion buena:
                'hay que leer la base checador, no solo llegar a ella.

                Dim totalTablas As Long = 0

                ' Only base tables count, so a schema that holds nothing but views is reported as
                ' empty.
                Using cm As New MySqlCommand(
                    "SELECT COUNT(*) FROM information_schema.tables " &
                    "WHERE table_schema=@bd AND table_type='BASE TABLE'", cn)
                    cm.Parameters.AddWithValue("@bd", dto.BaseDatos)
                    totalTablas = Convert.ToInt64(cm.ExecuteScalar())
                End Using

                If totalTablas = 0 Then
                    Return New ResultadoConexionChecadorDTO With {
                        .Exitoso = False,
                        .Mensaje = String.Format(
                     "Conecto a '{0}', pero no tiene ni una tabla. ¿Es la base correcta?",
                     dto.BaseDatos)
                  }
                End If

                Dim esChecador As Boolean = False

                ' The empleadosreal table is the marker that tells a checador database from any
                ' other non-empty one.
                Using cm As New MySqlCommand(
                    "SELECT COUNT(*) FROM information_schema.tables " &
                    "WHERE table_schema=@bd AND table_name='empleadosreal'", cn)
                    cm.Parameters.AddWithValue("@bd", dto.BaseDatos)
                    esChecador = Convert.ToInt64(cm.ExecuteScalar()) > 0
                End Using

                If Not esChecador Then
                    Return New ResultadoConexionChecadorDTO With {
                        .Exitoso = False,
                        .Mensaje = String.Format(
                     "'{0}' tiene {1} tablas pero no tiene 'empleadosreal'. No parece una base de checador.",
                     dto.BaseDatos, totalTablas)
                  }
                End If

                Return New ResultadoConexionChecadorDTO With {
                  .Exitoso = True,
                  .Mensaje = String.Format(
                  "Conexion correcta. {0} tablas en '{1}'.", totalTablas, dto.BaseDatos)
               }

            End Using

        Catch ex As Exception
            Return New ResultadoConexionChecadorDTO With {
                .Exitoso = False,
                .Mensaje = "No fue posible conectar: " & ex.Message
            }
        End Try

    End Function

#End Region

#Region "Analisis"

    ''' <summary>
    ''' A failure loading the map, reading the TELTAREL schema or reading the checador base stops
    ''' the analysis with Exitoso=False. A failure in the final destination counts does not.
    ''' </summary>
    Public Function Analizar() As AnalisisChecadorDTO

        ' Exitoso is set True only near the end, so each early return below carries just a
        ' Mensaje.
        Dim salida As New AnalisisChecadorDTO()
        Dim dto As ConexionChecadorDTO = ObtenerConexionChecador()

        Dim mapa As MapaChecador
        Try
            ' A map failure returns its own exception text unchanged, before either database is
            ' touched.
            mapa = MapaChecador.Cargar()
        Catch ex As Exception
            salida.Mensaje = ex.Message
            Return salida
        End Try
        salida.EsquemaMinimo = mapa.EsquemaMinimo

        'El esquema de TELTAREL: que tablas existen y que columnas tienen.
        Dim columnasPg As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        Dim filasDestino As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)

        Try
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()

                ' Produces "table_name LIKE 'nom\_%' OR table_name LIKE 'chk\_%' OR table_name
                ' LIKE 'sis\_%' OR table_name LIKE 'rh\_%'".
                Dim filtro As String = String.Join(" OR ",
                    PrefijosDestino.Select(Function(p) String.Format("table_name LIKE '{0}'", p)))

                ' pg_table_is_visible limits the rows to tables reachable through the current
                ' search_path, so a same-named table in another schema adds no columns; keys are
                ' bare table names, compared without regard to case.
                Using cm As New NpgsqlCommand(
                    "SELECT table_name, column_name FROM information_schema.columns " &
                    String.Format("WHERE pg_table_is_visible((quote_ident(table_schema) || '.' || quote_ident(table_name))::regclass) AND ({0}) " &
                    "ORDER BY table_name, ordinal_position", filtro), cn)

                    Using dr As NpgsqlDataReader = cm.ExecuteReader()
                        While dr.Read()
                            Dim tabla As String = dr.GetString(0)
                            If Not columnasPg.ContainsKey(tabla) Then
                                columnasPg(tabla) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                            End If
                            columnasPg(tabla).Add(dr.GetString(1))
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            salida.Mensaje = "No fue posible leer el esquema de TELTAREL: " & ex.Message
            Return salida
        End Try

        'La base del checador.
        Dim columnasMy As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        Try

            Using cn As New MySqlConnection(CadenaMySql(dto))
                cn.Open()

                ' The join drops views. Columns go into a list in ordinal order because each one
                ' is classified in turn below.
                Using cm As New MySqlCommand(
                    "SELECT c.table_name, c.column_name " &
                    "FROM information_schema.columns c " &
                    "JOIN information_schema.tables t ON t.table_schema=c.table_schema " &
                    "AND t.table_name=c.table_name AND t.table_type='BASE TABLE' " &
                    "WHERE c.table_schema=@bd " &
                    "ORDER BY c.table_name, c.ordinal_position", cn)

                    cm.Parameters.AddWithValue("@bd", dto.BaseDatos)

                    Using dr As MySqlDataReader = cm.ExecuteReader()
                        While dr.Read()
                            Dim tabla As String = dr.GetString(0)
                            If Not columnasMy.ContainsKey(tabla) Then
                                columnasMy(tabla) = New List(Of String)()
                            End If
                            columnasMy(tabla).Add(dr.GetString(1))
                        End While
                    End Using
                End Using

                'La empresa: del checador sale solo el esquema; el resto se estampa aqui.
                Try
                    ' EsquemaBd and Empresa are set only when row id=1 exists; any error here is
                    ' swallowed and the analysis goes on with the same connection.
                    Using cm As New MySqlCommand(
                        "SELECT esquema_bd, nombre FROM empresa_configuracion WHERE id=1", cn)
                        Using dr As MySqlDataReader = cm.ExecuteReader()
                            If dr.Read() Then
                                salida.EsquemaBd = If(dr.IsDBNull(0), 0, Convert.ToInt32(dr.Item(0)))
                                salida.Empresa = If(dr.IsDBNull(1), "", dr.GetString(1))
                            End If
                        End Using
                    End Using
                Catch
                    'La tabla no existe; basta con el esquema del mapa.
                End Try

                'Por cada tabla, una decision.
                For Each tablaOrigen As String In columnasMy.Keys.OrderBy(Function(t) t)

                    ' The NO_VIAJA check runs before the map lookup, so a table named both in
                    ' tablas_no_viajan and in the map is reported as NO_VIAJA and its rows are not
                    ' counted.
                    Dim info As New TablaAnalisisChecadorDTO() With {.TablaOrigen = tablaOrigen}

                    If mapa.TablasNoViajan.ContainsKey(tablaOrigen) Then
                        info.Estado = "NO_VIAJA"
                        info.Motivo = mapa.TablasNoViajan(tablaOrigen)
                        salida.Tablas.Add(info)
                        Continue For
                    End If

                    If Not mapa.Tablas.ContainsKey(tablaOrigen) Then
                        info.Estado = "SIN_MAPA"
                        info.Motivo = "Tabla nueva en checador que el mapa no declara. Agregala a database/mapa_checador.json (o a tablas_no_viajan) antes de importar."
                        ' Rows are counted even for unmapped tables so the user sees what would be
                        ' left behind; -1 means the count failed.
                        info.FilasOrigen = ContarMySql(cn, tablaOrigen)
                        salida.Tablas.Add(info)
                        Continue For
                    End If

                    info.Estado = "VIAJA"
                    info.TablaDestino = mapa.Tablas(tablaOrigen)
                    info.Compartida = MapaChecador.TablasCompartidas.Contains(tablaOrigen)

                    If info.Compartida Then
                        info.Motivo = "Se FUNDE con lo que TELTAREL ya tenga; no sustituye."
                    End If

                    ' Only VIAJA and SIN_MAPA tables get a source count, so only they carry
                    ' FilasOrigen here.
                    info.FilasOrigen = ContarMySql(cn, tablaOrigen)

                    'Columna por columna.
                    For Each columnaOrigen As String In columnasMy(tablaOrigen)

                        ' Excluded columns are only counted. Columns that ResolverColumna cannot
                        ' place (Item2 Nothing) are kept by name as orphans, and the TELTAREL
                        ' column sets are passed in so the resolution can check against them.
                        If mapa.NoViaja(tablaOrigen, columnaOrigen) Then
                            info.ColumnasExcluidas += 1
                            Continue For
                        End If

                        Dim resuelta = mapa.ResolverColumna(tablaOrigen, columnaOrigen, columnasPg)

                        If resuelta.Item2 Is Nothing Then
                            info.ColumnasHuerfanas.Add(columnaOrigen)
                            Continue For
                        End If

                        info.ColumnasResueltas += 1
                    Next

                    salida.Tablas.Add(info)
                Next

            End Using

        Catch ex As Exception
            salida.Mensaje = "No fue posible leer la base de checador: " & ex.Message
            Return salida
        End Try

        'Lo que ya hay en TELTAREL, para enseñar "como estamos".
        Try
            ' Destination counts are taken only for VIAJA tables whose destination name was found
            ' in the TELTAREL schema read above. A failure anywhere stops further counts, but
            ' counts already written stay on their rows.
            Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
                cn.Open()

                For Each info As TablaAnalisisChecadorDTO In salida.Tablas.Where(Function(f) f.Estado = "VIAJA")
                    If columnasPg.ContainsKey(info.TablaDestino) Then
                        info.FilasDestino = ContarPg(cn, info.TablaDestino)
                    End If
                Next

            End Using
        Catch
            'El analisis sigue siendo util sin el contraste.
        End Try

        salida.Exitoso = True

        ' With 10 VIAJA tables, one SIN_MAPA table and one VIAJA table with orphan columns,
        ' atencion is 2 and the message reads "10 tabla(s) mapeadas, pero 2 necesitan atencion
        ' antes de importar."; a VIAJA table with orphans counts in both totals.
        Dim viajan As Integer = salida.Tablas.Where(Function(t) t.Estado = "VIAJA").Count()
        Dim atencion As Integer = salida.Tablas.Where(Function(t) (t.Estado = "SIN_MAPA") OrElse (t.ColumnasHuerfanas.Count > 0)).Count()

        salida.Mensaje =
         If(atencion = 0,
            String.Format("{0} tabla(s) listas, {1:N0} fila(s) por traer.", viajan, salida.TotalFilasOrigen),
            String.Format("{0} tabla(s) mapeadas, pero {1} necesitan atencion antes de importar.", viajan, atencion))

        Return salida

    End Function

    ''' <summary>
    ''' Doubling backticks keeps the name a single quoted MySQL identifier; any failure returns -1
    ''' rather than ending the analysis.
    ''' </summary>
    Private Function ContarMySql(cn As MySqlConnection, tabla As String) As Long
        Try
            Using cm As New MySqlCommand("SELECT COUNT(*) FROM `" & tabla.Replace("`", "``") & "`", cn)
                Return Convert.ToInt64(cm.ExecuteScalar())
            End Using
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Doubled double quotes keep the name one quoted identifier, which PostgreSQL matches
    ''' case-sensitively, unlike the case-insensitive ContainsKey check before the call; a name that
    ''' differs in case from the real table therefore returns -1.
    ''' </summary>
    Private Function ContarPg(cn As NpgsqlConnection, tabla As String) As Long
        Try
            Using cm As New NpgsqlCommand("SELECT COUNT(*) FROM """ & tabla.Replace("""", """""") & """", cn)
                Return Convert.ToInt64(cm.ExecuteScalar())
            End Using
        Catch
            Return -1
        End Try
    End Function

#End Region

End Module
