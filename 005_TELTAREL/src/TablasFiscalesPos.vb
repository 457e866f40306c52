' Loads and lists dated fiscal tables in a PostgreSQL database, either typed in by hand or pulled
' as a JSON package from a portal. AgregarVigenciaManual and ActualizarDesdePortal both pass each
' entry through Insertar. Insertar picks an insert by table key and only adds rows for an
' effective date not already present; it never updates or deletes. The portal path checks a
' SHA-256 hash over the raw items text before touching the database. ListarVigencias and
' FaltantesParaFecha only read, and they cover only the minimum wage, UMA and subsidy tables.
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Npgsql

Public Module TablasFiscalesPos
    ''' <summary>
    ''' Read once, when the module is first used. The TELTAREL_PORTAL environment variable overrides
    ''' the base address, and the fixed path is appended in either case, so the variable should hold
    ''' the base address alone.
    ''' </summary>
    Private ReadOnly UrlPaquete As String = If(Environment.GetEnvironmentVariable("TELTAREL_PORTAL"), "https://portal.example") & "/api/tablas-fiscales"

    ''' <summary>Resumen de una vigencia cargada: tabla, fecha desde la que rige y un valor representativo.</summary>
    Public Class VigenciaFiscalDTO
        Public Property Tabla As String = ""
        Public Property VigenteDesde As Date
        Public Property Resumen As String = ""
    End Class

    ''' <summary>Resultado de bajar y aplicar el paquete del portal.</summary>
    Public Class ResultadoActualizacionTablas
        ''' <summary>
        ''' Stays no_comprobado when the update stops early (bad package shape, missing or
        ''' mismatched hash) as well as on any exception. Only a full pass sets al_dia or nueva.
        ''' </summary>
        Public Property Estado As String = "no_comprobado"   ' al_dia / nueva / no_comprobado
        Public Property Mensaje As String = ""
        ''' <summary>
        ''' Counts items for which Insertar reported new rows, so an ISR, IMSS or exemptions item
        ''' counts once however many rows it wrote.
        ''' </summary>
        Public Property Agregadas As Integer
        Public Property Version As String = ""
    End Class

    ''' <summary>Todas las vigencias cargadas hoy, mas reciente primero.</summary>
    Public Function ListarVigencias() As List(Of VigenciaFiscalDTO)
        Dim l As New List(Of VigenciaFiscalDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' ISR, IMSS and exemption rows are not listed here.
            Consulta(cn, l, "salario_minimo",
                     "SELECT vigente_desde, 'Diario $' || valor_diario FROM nom_fiscal_salario_minimo WHERE activo")
            Consulta(cn, l, "uma",
                     "SELECT vigente_desde, 'Diaria $' || valor_diario || ' · mensual $' || valor_mensual || ' · anual $' || valor_anual FROM nom_fiscal_uma_valores WHERE activo")
            Consulta(cn, l, "subsidio",
                     "SELECT vigente_desde, porcentaje_uma_mensual || '% de la UMA mensual · limite mensual $' || limite_ingreso_mensual FROM nom_fiscal_subsidio_config WHERE activo")
        End Using
        ' Newest effective date first. Entries sharing a date are ordered by table key, e.g.
        ' salario_minimo before subsidio before uma.
        Return l.OrderByDescending(Function(v) v.VigenteDesde).ThenBy(Function(v) v.Tabla).ToList()
    End Function

    ''' <summary>
    ''' Expects the effective date in column 0 and the already formatted summary text in column 1,
    ''' and appends one entry per row tagged with the given table key.
    ''' </summary>
    Private Sub Consulta(cn As NpgsqlConnection, lista As List(Of VigenciaFiscalDTO), tabla As String, sql As String)
        Using cmd As New NpgsqlCommand(sql, cn), r As NpgsqlDataReader = cmd.ExecuteReader()
            Do While r.Read()
                lista.Add(New VigenciaFiscalDTO With {
                    .Tabla = tabla, .VigenteDesde = r.GetDateTime(0), .Resumen = r.GetString(1)})
            Loop
        End Using
    End Sub

    ''' <summary>Agrega a mano una vigencia que el extractor automatico no pudo leer. El contenido
    ''' llega como texto JSON con la misma forma que en la primera carga. Si ya hay una vigencia con
    ''' la misma tabla y fecha, no se modifica nada (es nada mas para agregar lo que falta).</summary>
    Public Function AgregarVigenciaManual(tabla As String, vigenteDesde As Date,
                                          contenidoJson As String) As String
        ' The JSON is parsed before any connection opens, so malformed text throws a JsonException
        ' without touching the database. A missing or non-numeric required field throws
        ' InvalidOperationException from Insertar and reaches the caller.
        Using doc = JsonDocument.Parse(contenidoJson)
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                ' The time part is dropped so the duplicate check matches rows stored by date
                ' only.
                Dim inserto = Insertar(cn, tabla, vigenteDesde.Date, doc.RootElement)
                ' Insertar also returns False for a table key it does not recognize, which yields
                ' this same already-exists message.
                Return If(inserto,
                          "Agregada.",
                          $"Ya existe una vigencia de {tabla} desde esa fecha; no se modifica.")
            End Using
        End Using
    End Function

    ''' <summary>Baja el paquete del portal, lo verifica
    ''' y agrega a la base solo las vigencias que falten. Como el portal solo publica cosas ya
    ''' verificadas y Agregar no modifica ni borra, no puede dejarte peor que antes: o ya tienes la
    ''' fecha y no se toca, o se agrega completa. Nunca edita ni borra en silencio.</summary>
    Public Function ActualizarDesdePortal() As ResultadoActualizacionTablas
        Dim r As New ResultadoActualizacionTablas
        Try
            Dim cuerpo As String
            ' Blocking calls within a 20-second timeout. A timeout, network error or non-success
            ' status throws and lands in the Catch below as no_comprobado.
            Using http As New HttpClient With {.Timeout = TimeSpan.FromSeconds(20)}
                http.DefaultRequestHeaders.UserAgent.ParseAdd("TELTAREL/3.760")
                Dim resp = http.GetAsync(UrlPaquete).GetAwaiter().GetResult()
                resp.EnsureSuccessStatusCode()
                cuerpo = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            End Using

            Using doc = JsonDocument.Parse(cuerpo)
                Dim raiz = doc.RootElement
                ' A missing version leaves an empty string.
                r.Version = Texto(raiz, "version")
                Dim items As JsonElement
                If Not raiz.TryGetProperty("items", items) OrElse items.ValueKind <> JsonValueKind.Array Then
                    r.Mensaje = "El portal contesto algo que no es un paquete de tablas fiscales."
                    Return r
                End If

                ' Verificar la huella SHA-256 antes de aplicar nada. Una tabla vigente sin publicar se
                ' edita a mano, asi que un paquete sin huella valida no se instala: se reporta y ya.
                Dim huella = Texto(raiz, "sha256").ToLowerInvariant()
                ' Texto returns an empty string for an absent or non-string sha256 field, so both
                ' cases stop here.
                If huella = "" Then
                    r.Mensaje = "El portal no mando la huella (SHA-256) del paquete; no se guardo nada."
                    Return r
                End If
                ' The hash covers the raw text of the items array exactly as received, so the
                ' portal must hash the same text, whitespace and key order included. Lowercasing
                ' both sides tolerates an uppercase published hash.
                If HuellaItems(items) <> huella Then
                    r.Mensaje = "La huella del paquete no coincide con la que publico el portal; no se guardo nada."
                    Return r
                End If

                ' Each item is inserted on its own, with no enclosing transaction. If a later item
                ' throws, earlier additions stay in the database while the result reports
                ' no_comprobado.
                Using cn = Conexion.ObtenerConexion()
                    cn.Open()
                    For Each it In items.EnumerateArray()
                        Dim tabla = Texto(it, "tabla")
                        Dim desde As Date
                        ' Only the first ten characters are parsed, so a date followed by a time
                        ' still reads as its date. An item with an unparsable date is skipped,
                        ' while a value shorter than ten characters throws and ends the whole
                        ' update.
                        If Not Date.TryParseExact(Texto(it, "vigente_desde").Substring(0, 10), "yyyy-MM-dd",
                                                  System.Globalization.CultureInfo.InvariantCulture,
                                                  Globalization.DateTimeStyles.None, desde) Then Continue For
                        Dim cont As JsonElement
                        ' Items without contenido are skipped and not counted.
                        If Not it.TryGetProperty("contenido", cont) Then Continue For
                        ' contenido may arrive as a JSON object or as a string holding JSON. Only
                        ' the string form needs its own document; Using accepts Nothing, so the
                        ' object form passes straight through.
                        Dim docC As JsonDocument = If(cont.ValueKind = JsonValueKind.String,
                                   JsonDocument.Parse(cont.GetString()), Nothing)
                        Using docC
                            Dim c = If(docC IsNot Nothing, docC.RootElement, cont)
                            If Insertar(cn, tabla, desde, c) Then r.Agregadas += 1
                        End Using
                    Next
                End Using
            End Using

            ' Zero additions means every item was skipped or already present.
            If r.Agregadas > 0 Then
                r.Estado = "nueva"
                r.Mensaje = $"Se agregaron {r.Agregadas} vigencia(s) nuevas de las tablas fiscales."
            Else
                r.Estado = "al_dia"
                r.Mensaje = "Las tablas fiscales ya estan al dia con el portal."
            End If
        Catch ex As Exception
            r.Estado = "no_comprobado"
            r.Mensaje = "No se pudo comprobar con el portal: " & ex.Message
        End Try
        Return r
    End Function

    ''' <summary>Pre-vuelo: dada la fecha de pago, dice que tablas fiscales faltan para calcularla.
    ''' Funciona sin conexion a internet.</summary>
    Public Function FaltantesParaFecha(fechaPago As Date) As List(Of String)
        ' Only the three base tables are checked; ISR, IMSS and exemption tables are not.
        Dim faltan As New List(Of String)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' tabla -> su tabla de tasas con fecha de vigencia
            Dim bases As New Dictionary(Of String, String) From {
                {"salario minimo", "nom_fiscal_salario_minimo"},
                {"UMA", "nom_fiscal_uma_valores"},
                {"subsidio al empleo", "nom_fiscal_subsidio_config"}
            }
            ' A table counts as present if any active row took effect on or before the pay date.
            ' For example, if the only row takes effect on the first of a year, a pay date on the
            ' last day of the previous year reports that table as missing. The table name comes
            ' from this fixed dictionary, not from input.
            For Each kv In bases
                Using cmd = New NpgsqlCommand(
                    $"SELECT 1 FROM {kv.Value} WHERE activo AND vigente_desde <= @f LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@f", fechaPago.Date)
                    If cmd.ExecuteScalar() Is Nothing Then faltan.Add(kv.Key)
                End Using
            Next
        End Using
        Return faltan
    End Function

    ''' <summary>
    ''' Required-number reader: an absent field, or one that is not a JSON number (including a
    ''' number sent as a string), throws and aborts the current insert.
    ''' </summary>
    Private Function Decimales(e As JsonElement, nombre As String) As Decimal
        Dim v As JsonElement
        If Not e.TryGetProperty(nombre, v) OrElse v.ValueKind <> JsonValueKind.Number Then
            Throw New InvalidOperationException("Falta el numero '" & nombre & "'.")
        End If
        Return v.GetDecimal()
    End Function

    ''' <summary>
    ''' Dispatches on the table key and returns True only when new rows were written. False covers
    ''' both an existing effective date and an unrecognized key.
    ''' </summary>
    Private Function Insertar(cn As NpgsqlConnection, tabla As String, desde As Date, c As JsonElement) As Boolean
        Select Case tabla
            Case "salario_minimo"
                ' Relies on a unique constraint over vigente_desde, so ON CONFLICT turns a
                ' repeated date into zero affected rows, which Ejecutar reports as False.
                Return Ejecutar(cn, "INSERT INTO nom_fiscal_salario_minimo (vigente_desde, valor_diario, activo) VALUES (@d, @a, TRUE) ON CONFLICT (vigente_desde) DO NOTHING",
                                desde, Decimales(c, "valor_diario"))
            Case "uma"
                Return Ejecutar(cn, "INSERT INTO nom_fiscal_uma_valores (vigente_desde, valor_diario, valor_mensual, valor_anual, activo) VALUES (@d, @a, @b, @c, TRUE) ON CONFLICT (vigente_desde) DO NOTHING",
                                desde, Decimales(c, "valor_diario"), Decimales(c, "valor_mensual"), Decimales(c, "valor_anual"))
            Case "subsidio"
                ' la tabla de subsidio no tiene clave unica; se evita duplicar por fecha
                Using cmd = New NpgsqlCommand("SELECT 1 FROM nom_fiscal_subsidio_config WHERE vigente_desde=@d LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@d", desde)
                    ' Any row with that date blocks the insert, active or not.
                    If cmd.ExecuteScalar() IsNot Nothing Then Return False
                End Using
                Return Ejecutar(cn, "INSERT INTO nom_fiscal_subsidio_config (vigente_desde, porcentaje_uma_mensual, limite_ingreso_mensual, nota, activo) VALUES (@d, @a, @b, 'Bajada del portal', TRUE)",
                                desde, Decimales(c, "porcentaje_uma_mensual"), Decimales(c, "limite_ingreso_mensual"))
            Case "imss"
                Return InsertarImss(cn, desde, c)
            Case "exenciones"
                Return InsertarExenciones(cn, desde, c)
            Case Else
                ' Any other isr_ key maps the same way, e.g. isr_semanal becomes SEMANAL.
                If tabla.StartsWith("isr_") Then
                    ' isr_mensual -> MENSUAL, isr_diario -> DIARIA
                    Dim per = tabla.Substring(4).ToUpperInvariant().Replace("DIARIO", "DIARIA")
                    Return InsertarIsr(cn, per, desde, c)
                End If
                Return False
        End Select
    End Function

    Private Function Existe(cn As NpgsqlConnection, sql As String, desde As Date, ParamArray extra As String()) As Boolean
        Using cmd = New NpgsqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@d", desde.Date)
            If extra.Length > 0 Then cmd.Parameters.AddWithValue("@p", extra(0))
            Return cmd.ExecuteScalar() IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' An absent, non-array or empty array throws, so an ISR, IMSS or exemptions item needs at
    ''' least one row.
    ''' </summary>
    Private Function Filas(c As JsonElement, nombre As String) As JsonElement
        Dim arreglo As JsonElement
        If Not c.TryGetProperty(nombre, arreglo) OrElse arreglo.ValueKind <> JsonValueKind.Array OrElse
           arreglo.GetArrayLength() = 0 Then
            Throw New InvalidOperationException("Falta el arreglo '" & nombre & "'.")
        End If
        Return arreglo
    End Function

    ''' <summary>
    ''' Returns DBNull so an absent or non-string field is written as SQL NULL rather than an empty
    ''' string.
    ''' </summary>
    Private Function TextoONulo(e As JsonElement, nombre As String) As Object
        Dim v As JsonElement
        If Not e.TryGetProperty(nombre, v) OrElse v.ValueKind <> JsonValueKind.String Then Return DBNull.Value
        Return v.GetString()
    End Function

    ''' <summary>
    ''' Same as TextoONulo for numbers: optional numeric columns are written as NULL when missing.
    ''' </summary>
    Private Function DecimalONulo(e As JsonElement, nombre As String) As Object
        Dim v As JsonElement
        If Not e.TryGetProperty(nombre, v) OrElse v.ValueKind <> JsonValueKind.Number Then Return DBNull.Value
        Return v.GetDecimal()
    End Function

    Private Function InsertarIsr(cn As NpgsqlConnection, periodicidad As String, desde As Date, c As JsonElement) As Boolean
        ' Duplicates are detected per effective date and periodicity, so a monthly and a daily
        ' table can share a date.
        If Existe(cn, "SELECT 1 FROM nom_fiscal_isr_tablas WHERE vigente_desde=@d AND periodicidad=@p LIMIT 1", desde, periodicidad) Then Return False
        ' All bracket rows go in one transaction. If a row lacks a number, the exception leaves
        ' without Commit, and disposing the transaction rolls back the rows already sent, so the
        ' table is not left half loaded.
        Using tx = cn.BeginTransaction()
            For Each f In Filas(c, "filas").EnumerateArray()
                Using cmd = New NpgsqlCommand("INSERT INTO nom_fiscal_isr_tablas (periodicidad, vigente_desde, limite_inferior, limite_superior, cuota_fija, porcentaje_excedente, activo) VALUES (@p,@d,@a,@b,@c,@e,TRUE)", cn, tx)
                    cmd.Parameters.AddWithValue("@p", periodicidad)
                    cmd.Parameters.AddWithValue("@d", desde.Date)
                    cmd.Parameters.AddWithValue("@a", Decimales(f, "limite_inferior"))
                    cmd.Parameters.AddWithValue("@b", Decimales(f, "limite_superior"))
                    cmd.Parameters.AddWithValue("@c", Decimales(f, "cuota_fija"))
                    cmd.Parameters.AddWithValue("@e", Decimales(f, "porcentaje_excedente"))
                    cmd.ExecuteNonQuery()
                End Using
            Next
            tx.Commit()
        End Using
        Return True
    End Function

    Private Function InsertarImss(cn As NpgsqlConnection, desde As Date, c As JsonElement) As Boolean
        Dim n = 0
        ' Rows are inserted one by one with no transaction. ON CONFLICT DO NOTHING without a
        ' target skips any row that hits a unique constraint, and a missing porcentaje throws
        ' after earlier rows are already written.
        For Each f In Filas(c, "conceptos").EnumerateArray()
            Using cmd = New NpgsqlCommand("INSERT INTO nom_fiscal_imss_tasas (concepto, descripcion, base_calculo, porcentaje, articulo_fundamento, vigente_desde, activo) VALUES (@a,@b,@c,@e,@g,@d,TRUE) ON CONFLICT DO NOTHING", cn)
                cmd.Parameters.AddWithValue("@a", Texto(f, "concepto"))
                cmd.Parameters.AddWithValue("@b", TextoONulo(f, "descripcion"))
                cmd.Parameters.AddWithValue("@c", Texto(f, "base_calculo"))
                cmd.Parameters.AddWithValue("@e", Decimales(f, "porcentaje"))
                cmd.Parameters.AddWithValue("@g", TextoONulo(f, "articulo_fundamento"))
                cmd.Parameters.AddWithValue("@d", desde.Date)
                n += cmd.ExecuteNonQuery()
            End Using
        Next
        ' True when at least one concept row was new, so a package repeating existing rows counts
        ' as nothing added.
        Return n > 0
    End Function

    Private Function InsertarExenciones(cn As NpgsqlConnection, desde As Date, c As JsonElement) As Boolean
        Dim n = 0
        For Each f In Filas(c, "filas").EnumerateArray()
            Using cmd = New NpgsqlCommand("INSERT INTO nom_fiscal_exenciones (clave_sat, descripcion, tipo_regla, porcentaje_exento, veces_uma_diaria, periodo_tope, requiere_forma_general, fundamento, nota, vigente_desde, activo) VALUES (@a,@b,@c,@e,@f,@g,@h,@i,@j,@d,TRUE) ON CONFLICT DO NOTHING", cn)
                cmd.Parameters.AddWithValue("@a", Texto(f, "clave_sat"))
                cmd.Parameters.AddWithValue("@b", TextoONulo(f, "descripcion"))
                cmd.Parameters.AddWithValue("@c", Texto(f, "tipo_regla"))
                cmd.Parameters.AddWithValue("@e", DecimalONulo(f, "porcentaje_exento"))
                cmd.Parameters.AddWithValue("@f", DecimalONulo(f, "veces_uma_diaria"))
                cmd.Parameters.AddWithValue("@g", TextoONulo(f, "periodo_tope"))
                Dim req As JsonElement
                ' Written as True only when the JSON value is literally true; absent, false, null
                ' or a string all become False.
                cmd.Parameters.AddWithValue("@h", f.TryGetProperty("requiere_forma_general", req) AndAlso req.ValueKind = JsonValueKind.True)
                cmd.Parameters.AddWithValue("@i", TextoONulo(f, "fundamento"))
                cmd.Parameters.AddWithValue("@j", TextoONulo(f, "nota"))
                cmd.Parameters.AddWithValue("@d", desde.Date)
                n += cmd.ExecuteNonQuery()
            End Using
        Next
        ' As with IMSS, rows already written stay if a later row throws, and the item counts as
        ' added only if some row was new.
        Return n > 0
    End Function

    Private Function Ejecutar(cn As NpgsqlConnection, sql As String, desde As Date, ParamArray valores As Decimal()) As Boolean
        Using cmd = New NpgsqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@d", desde.Date)
            Dim nombres() As String = {"@a", "@b", "@c"}
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue(nombres(i), valores(i))
            Next
            Return cmd.ExecuteNonQuery() > 0
        End Using
    End Function

    ' --------------------------- helpers JSON ---------------------------

    Private Function Texto(e As JsonElement, nombre As String) As String
        Dim v As JsonElement
        ' Absent, non-string and JSON null values all come back as an empty string, never Nothing.
        If Not e.TryGetProperty(nombre, v) OrElse v.ValueKind <> JsonValueKind.String Then Return ""
        Return If(v.GetString(), "")
    End Function

    Private Function HuellaItems(items As JsonElement) As String
        Using sha = SHA256.Create()
            ' Hashes the UTF-8 bytes of the array's raw JSON text, not a re-serialized form, and
            ' lowercases the hex result for comparison.
            Return Net48Compat.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(items.GetRawText()))).ToLowerInvariant()
        End Using
    End Function
End Module
