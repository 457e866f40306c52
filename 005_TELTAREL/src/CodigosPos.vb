Public Module CodigosPos

    ''' <summary>
    ''' Padding width used when the company has no purely numeric codes yet, so an empty catalog
    ''' starts at "0001".
    ''' </summary>
    Public Const AnchoInicial As Integer = 4

    ''' <summary>Catalogo -> tabla que soporta codigo numerico con relleno.</summary>
    Private ReadOnly Catalogos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"clientes", "cat_clientes"},
        {"proveedores", "cat_proveedores"},
        {"articulos", "cat_articulos"},
        {"conceptos-gasto", "cat_conceptos_gasto"},
        {"familias-gasto", "cat_familias_gasto"}
    }

    ''' <summary>
    ''' Only table names listed in Catalogos are returned, and that name is concatenated into SQL
    ''' text. Lookup trims and ignores case, and an unknown or null catalog throws.
    ''' </summary>
    Public Function TablaDeCatalogo(ByVal catalogo As String) As String
        Dim t As String = Nothing

        If catalogo Is Nothing OrElse Not Catalogos.TryGetValue(catalogo.Trim(), t) Then
            Throw New ArgumentException("Catalogo sin codigo sugerido: " & catalogo)
        End If

        Return t
    End Function

    ''' <summary>
    ''' Siguiente codigo libre de la empresa: continua la serie del numerico
    ''' mayor, conserva el relleno (0004, 0005, ...), no reusa huecos y funciona
    ''' en catalogos vacios o sin relleno previo.
    ''' </summary>
    Public Function Siguiente(ByVal cn As Npgsql.NpgsqlConnection, ByVal tx As Npgsql.NpgsqlTransaction,
                              ByVal catalogo As String, ByVal empresaId As Integer) As String
        Dim tabla As String = TablaDeCatalogo(catalogo)

        ' Maximo numerico de codigos puros + el relleno (longitud dominante) que trae.
        Using cmd As New Npgsql.NpgsqlCommand(
            "SELECT COALESCE(MAX(codigo::text::bigint), 0), " &
            "       COALESCE(mode() WITHIN GROUP (ORDER BY length(codigo::text)), 0) " &
            "FROM " & tabla & " WHERE empresa_id = @e AND codigo::text ~ '^[0-9]{1,15}$'", cn, tx)
            cmd.Parameters.AddWithValue("@e", empresaId)

            Using dr As Npgsql.NpgsqlDataReader = cmd.ExecuteReader()
                dr.Read()
                Dim maximo As Long = dr.GetInt64(0)
                ' The width is the most common length among numeric codes. For example, with 0007,
                ' 0012 and 15 the maximum is 15 and the width is 4, giving "0016".
                Dim ancho As Integer = Convert.ToInt32(dr.GetValue(1))

                If ancho <= 0 Then ancho = AnchoInicial

                ' PadLeft never truncates, so once the series outgrows the width the code just
                ' gets longer.
                Return (maximo + 1).ToString().PadLeft(ancho, "0"c)
            End Using
        End Using
    End Function

    Public Function Siguiente(ByVal catalogo As String, ByVal empresaId As Integer) As String
        Using cn As Npgsql.NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return Siguiente(cn, Nothing, catalogo, empresaId)
        End Using
    End Function

    ''' <summary>
    ''' Decide el codigo final al guardar: el dado tal cual (recortado) o uno nuevo.
    ''' Bajo concurrencia dentro de la transaccion se serializa con un advisory lock
    ''' (se libera solo al terminar la transaccion), evitando duplicados.
    ''' </summary>
    Public Function AsegurarCodigo(ByVal cn As Npgsql.NpgsqlConnection, ByVal tx As Npgsql.NpgsqlTransaction,
                                   ByVal catalogo As String, ByVal empresaId As Integer, ByVal codigo As String) As String
        ' A code the caller supplies is returned trimmed, without the lock or any uniqueness
        ' check.
        If Not String.IsNullOrWhiteSpace(codigo) Then Return codigo.Trim()

        ' The lock key combines the catalog table with the company id, so other catalogs and
        ' companies are not blocked. The lock is held until the transaction ends.
        Using cmd As New Npgsql.NpgsqlCommand("SELECT pg_advisory_xact_lock(hashtext('codigo:' || @t), @e)", cn, tx)
            cmd.Parameters.AddWithValue("@t", TablaDeCatalogo(catalogo))
            cmd.Parameters.AddWithValue("@e", empresaId)
            cmd.ExecuteNonQuery()
        End Using

        Return Siguiente(cn, tx, catalogo, empresaId)
    End Function

    ''' <summary>Mensaje unico cuando una captura todavia choca con un codigo usado.</summary>
    Public Function MensajeDuplicado(ByVal catalogo As String, ByVal empresaId As Integer, ByVal codigo As String) As String
        ' This overload opens its own connection, so it only sees committed codes.
        Return "El codigo " & If(codigo, "").Trim() &
            " ya existe en esta empresa. El siguiente libre es " &
            Siguiente(catalogo, empresaId) & " (o deja el codigo vacio y se asigna solo)."
    End Function

End Module
