Imports Npgsql

''' <summary>
''' Only active clients with a 12 or 13 character RFC are included, and one fixed RFC value is
''' excluded. The inner JOIN drops postal codes missing from cat_sat_codigo_postal. With DISTINCT
''' ON, c.id DESC keeps the highest-id client for each RFC×CP pair.
''' </summary>
Public Module UbicacionesDeClientesPos
    ''' <summary>
    ''' The postal code is the first 5 characters of codigo_postal, or of cp_fiscal when that is
    ''' empty. The SQL repeats this expression literally, so every copy must match.
    ''' </summary>
    Private Const CpCliente As String = "COALESCE(NULLIF(LEFT(c.codigo_postal,5),''), LEFT(c.cp_fiscal,5))"

    ' Materializa en log_ubicaciones_cp las ubicaciones (RFC x CP) de los clientes
    ' con un solo INSERT...SELECT.
    ' No sincroniza: solo crea las que faltan (idempotente, ON CONFLICT DO NOTHING).
    Public Function Materializar(cn As NpgsqlConnection,
                                 Optional tx As NpgsqlTransaction = Nothing) As Integer
        ' DISTINCT ON (UPPER(rfc), cp) + ON CONFLICT DO NOTHING = una por RFC×CP:
        ' si ya existe la fila (rfc,cp) NO se toca. NOT EXISTS la omite sin tocarla.
        ' updated_at = CURRENT_TIMESTAMP en las filas nuevas.
        Using cmd As New NpgsqlCommand("INSERT INTO log_ubicaciones_cp (rfc, nombre, codigo_postal, estado, municipio, localidad, calle, cliente_origen, updated_at) " &
            "SELECT DISTINCT ON (UPPER(c.rfc::text), COALESCE(NULLIF(LEFT(c.codigo_postal,5),''), LEFT(c.cp_fiscal,5))) " &
            "UPPER(c.rfc::text), LEFT(COALESCE(NULLIF(c.razon_social,''), c.nombre), 254), " &
            "       COALESCE(NULLIF(LEFT(c.codigo_postal,5),''), LEFT(c.cp_fiscal,5)), s.estado, s.municipio, s.localidad, " &
            "NULLIF(LEFT(COALESCE(c.calle_numero,''),100),''), LEFT(c.codigo::text,30), CURRENT_TIMESTAMP " &
            "FROM cat_clientes c " &
            "JOIN cat_sat_codigo_postal s ON s.codigo_postal = COALESCE(NULLIF(LEFT(c.codigo_postal,5),''), LEFT(c.cp_fiscal,5)) " &
            "WHERE c.activo AND LENGTH(c.rfc::text) IN (12,13) AND UPPER(c.rfc::text) <> 'XAXX010101000' " &
            "  AND NOT EXISTS (SELECT 1 FROM log_ubicaciones_cp u WHERE u.rfc = UPPER(c.rfc::text) AND u.codigo_postal = COALESCE(NULLIF(LEFT(c.codigo_postal,5),''), LEFT(c.cp_fiscal,5))) " &
            "ORDER BY UPPER(c.rfc::text), COALESCE(NULLIF(LEFT(c.codigo_postal,5),''), LEFT(c.cp_fiscal,5)), c.id DESC " &
            "ON CONFLICT (rfc, codigo_postal) DO NOTHING", cn, tx)
            ' Returns the number of inserted rows. Pairs skipped by NOT EXISTS or ON CONFLICT are
            ' not counted, so a rerun gives 0.
            Return cmd.ExecuteNonQuery()
        End Using
    End Function
End Module
