Imports System.Security.Cryptography.X509Certificates
Imports Npgsql

''' <summary>El .cer (publico) de la e.firma; no pide contrasena.</summary>
Public Class RegistrarEfirmaRequestDTO
    Public Property CerBase64 As String
    ''' <summary>Carpeta del equipo de la empresa (C:\E.firma...)
    ''' donde estan los archivos; se guarda para abrir la ruta rapido.</summary>
    Public Property RutaKey As String
End Class

Public Class OlvidarEfirmaRequestDTO
End Class

''' <summary>La llave privada (.key) + contrasena.</summary>
Public Class GuardarLlaveEfirmaRequestDTO
    Public Property KeyBase64 As String
    Public Property Contrasena As String
End Class

''' <summary>Pregunta si un .key + contrasena corresponden al .cer, sin guardar.
''' Es una comprobacion aparte de Guardar para que a la persona le quede claro
''' si la llave es la de su empresa antes de arriesgar nada.</summary>
Public Class ComprobarEfirmaRequestDTO
    Public Property CerBase64 As String
    Public Property KeyBase64 As String
    Public Property Contrasena As String
End Class

Public Class ComprobarEfirmaRespuestaDTO
    Public Property Corresponde As Boolean
End Class

Public Module EfirmaRegistradaPos

    ''' <summary>
    ''' Certificate data plus the state of the saved key. Holds no key material.
    ''' </summary>
    Public Class EfirmaDTO

        ''' <summary>Si ya hay llave privada guardada (acciones automaticas).</summary>
        Public Property LlaveGuardada As Boolean
        ''' <summary>Quien guardo la llave ultima vez (nombre del usuario).</summary>
        Public Property LlaveGuardadaPor As String = ""
        Public Property LlaveFecha As Date?

        Public Property Rfc As String = ""
        Public Property Titular As String = ""
        Public Property NumeroSerie As String = ""
        Public Property VigenciaDesde As Date?
        Public Property VigenciaHasta As Date?
        ''' <summary>Carpeta del equipo de la empresa donde estan .cer y .key
        ''' del SAT; sirve para abrirla rapido desde el punto de venta.</summary>
        Public Property RutaKey As String = ""
        Public Property FechaRegistro As Date?

        ''' <summary>
        ''' Nothing when there is no expiry date.
        ''' </summary>
        Public ReadOnly Property DiasParaVencer As Integer?
            Get
                If Not VigenciaHasta.HasValue Then Return Nothing
                ' Floor rounds down, so 29.6 days left shows 29. Half a day past expiry gives -1,
                ' so the expired warning appears as soon as NotAfter passes.
                Return CInt(Math.Floor((VigenciaHasta.Value - Date.Now).TotalDays))
            End Get
        End Property

        ''' <summary>Aviso en prosa segun que tan cerca esta el vencimiento.</summary>
        Public ReadOnly Property Aviso As String
            Get
                Dim dias = DiasParaVencer
                If Not dias.HasValue Then Return ""
                ' Below 0 means expired, 0 to 30 gets a warning, and anything later returns no
                ' text.
                If dias.Value < 0 Then
                    Return "La e.firma VENCIO el " & VigenciaHasta.Value.ToString(FormatoPos.FormatoFecha) & ". Hay que renovarla en el SAT antes de poder descargar."
                ElseIf dias.Value <= 30 Then
                    Return "La e.firma vence el " & VigenciaHasta.Value.ToString(FormatoPos.FormatoFecha) & " (faltan " & dias.Value & " dias). Renovarla es ir al SAT con cita."
                End If
                Return ""
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Lee un .cer (publico) y extrae sus datos. No toca la base.
    ''' </summary>
    Public Function Leer(cer As Byte()) As EfirmaDTO
        If cer Is Nothing OrElse cer.Length = 0 Then
            Throw New ArgumentException("No se recibio el certificado.")
        End If

        Dim cert As X509Certificate2
        Try
            cert = New X509Certificate2(cer)
        Catch ex As System.Security.Cryptography.CryptographicException
            Throw New InvalidOperationException("Ese archivo no es un certificado valido. Revisa que sea el .cer de la e.firma.", ex)
        End Try

        Dim resultado As EfirmaDTO
        ' The certificate is disposed here. The DTO keeps only strings and dates taken from it.
        Using cert
            resultado = New EfirmaDTO With {
                .Rfc = DescargaSatPos.RfcDeLaFirma(cert),
                .Titular = TitularDe(cert),
                .NumeroSerie = SerieLegible(cert),
                .VigenciaDesde = cert.NotBefore,
                .VigenciaHasta = cert.NotAfter
            }
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Lee y guarda el .cer de la empresa. Es publico: sin llave privada
    ''' (la llave se guarda despues con GuardarLlave).
    ''' </summary>
    Public Function Registrar(empresaId As Integer, cer As Byte(), rutaKey As String) As EfirmaDTO
        Dim efirma = Leer(cer)

        ' The RFC is part of the conflict key and of the encryption AAD, so a certificate without
        ' one is rejected before touching the database.
        If efirma.Rfc = "" Then
            Throw New InvalidOperationException("No se pudo leer el RFC del certificado. Revisa que sea el .cer de la e.firma y no otro archivo.")
        End If

        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' On conflict the key, password, who saved it and when are kept only if the stored
            ' .cer bytes equal the new ones. A CASE with no ELSE gives NULL, so a different
            ' certificate for the same RFC clears the saved key and it must be saved again. A NULL
            ' route keeps the previous one, and fecha_registro is refreshed so this row becomes
            ' the newest.
            Using cmd As New NpgsqlCommand("INSERT INTO fis_efirma (empresa_id, rfc, titular, cer, numero_serie, vigencia_desde,
                                         vigencia_hasta, ruta_key)
                 VALUES (@e, @r, @t, @c, @s, @vd, @vh, @rk)
                 ON CONFLICT (empresa_id, rfc) DO UPDATE SET
                     key_cifrada = CASE WHEN fis_efirma.cer = EXCLUDED.cer THEN fis_efirma.key_cifrada END,
                     contrasena_cifrada = CASE WHEN fis_efirma.cer = EXCLUDED.cer THEN fis_efirma.contrasena_cifrada END,
                     llave_guardada_por = CASE WHEN fis_efirma.cer = EXCLUDED.cer THEN fis_efirma.llave_guardada_por END,
                     llave_fecha = CASE WHEN fis_efirma.cer = EXCLUDED.cer THEN fis_efirma.llave_fecha END,
                     titular = EXCLUDED.titular, cer = EXCLUDED.cer,
                     numero_serie = EXCLUDED.numero_serie,
                     vigencia_desde = EXCLUDED.vigencia_desde,
                     vigencia_hasta = EXCLUDED.vigencia_hasta,
                     ruta_key = COALESCE(EXCLUDED.ruta_key, fis_efirma.ruta_key),
                     fecha_registro = CURRENT_TIMESTAMP", conn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@r", efirma.Rfc)
                ' Empty text is stored as NULL. Obtener turns it back into "" with COALESCE.
                cmd.Parameters.AddWithValue("@t", If(efirma.Titular <> "", CType(efirma.Titular, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@c", cer)
                cmd.Parameters.AddWithValue("@s", If(efirma.NumeroSerie <> "", CType(efirma.NumeroSerie, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@vd", If(efirma.VigenciaDesde.HasValue, CType(efirma.VigenciaDesde.Value, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@vh", If(efirma.VigenciaHasta.HasValue, CType(efirma.VigenciaHasta.Value, Object), DBNull.Value))
                ' A blank or whitespace-only route is sent as NULL, so the existing route is kept.
                ' Otherwise it is stored trimmed.
                cmd.Parameters.AddWithValue("@rk", If(Not String.IsNullOrWhiteSpace(rutaKey), CType(rutaKey.Trim(), Object), DBNull.Value))
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' Read again so RutaKey and the key state come from the row as stored.
        Dim guardada = Obtener(empresaId)
        If guardada IsNot Nothing Then Return guardada
        efirma.RutaKey = If(rutaKey, "")
        efirma.FechaRegistro = Date.Now
        Return efirma
    End Function

    ''' <summary>
    ''' Devuelve la e.firma registrada de la empresa en detalle, o Nothing si no
    ''' hay. Devuelve datos, no pantalla.
    ''' </summary>
    Public Function Obtener(empresaId As Integer) As EfirmaDTO
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' The key counts as saved only when both encrypted columns are present. A company can
            ' have one row per RFC, and the newest registration wins.
            Using cmd As New NpgsqlCommand("SELECT f.rfc, COALESCE(f.titular,''), COALESCE(f.numero_serie,''), f.vigencia_desde,
                        f.vigencia_hasta, COALESCE(f.ruta_key,''), f.fecha_registro,
                        (f.key_cifrada IS NOT NULL AND f.contrasena_cifrada IS NOT NULL),
                        COALESCE(u.nombre,''), f.llave_fecha
                 FROM fis_efirma f LEFT JOIN sis_usuarios u ON u.id = f.llave_guardada_por
                 WHERE f.empresa_id = @e ORDER BY f.fecha_registro DESC LIMIT 1", conn)
                cmd.Parameters.AddWithValue("@e", empresaId)

                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    If Not reader.Read() Then Return Nothing

                    Dim efirma = New EfirmaDTO With {
                        .Rfc = reader.GetString(0),
                        .Titular = reader.GetString(1),
                        .NumeroSerie = reader.GetString(2)
                    }
                    efirma.VigenciaDesde = If(reader.IsDBNull(3), CType(Nothing, Date?), reader.GetDateTime(3))
                    efirma.VigenciaHasta = If(reader.IsDBNull(4), CType(Nothing, Date?), reader.GetDateTime(4))
                    efirma.RutaKey = reader.GetString(5)
                    efirma.FechaRegistro = If(reader.IsDBNull(6), CType(Nothing, Date?), reader.GetDateTime(6))
                    efirma.LlaveGuardada = reader.GetBoolean(7)
                    efirma.LlaveGuardadaPor = reader.GetString(8)
                    efirma.LlaveFecha = If(reader.IsDBNull(9), CType(Nothing, Date?), reader.GetDateTime(9))
                    Return efirma
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' El .cer guardado de la empresa, o Nothing si no hay. Sirve para
    ''' comprobar que una llave corresponde a esta e.firma.
    ''' </summary>
    Public Function ObtenerCer(empresaId As Integer) As Byte()
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand("SELECT cer FROM fis_efirma WHERE empresa_id = @e
                                            ORDER BY fecha_registro DESC LIMIT 1", conn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Dim valor = cmd.ExecuteScalar()
                ' ExecuteScalar gives Nothing when there is no row, and DBNull when cer is NULL.
                Return If(valor Is Nothing OrElse valor Is DBNull.Value, Nothing, CType(valor, Byte()))
            End Using
        End Using
    End Function

    ''' <summary>Borra la e.firma de la empresa.</summary>
    Public Function Olvidar(empresaId As Integer) As Integer
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' Deletes every row of the company, for all RFCs, and returns how many were removed.
            Using cmd As New NpgsqlCommand("DELETE FROM fis_efirma WHERE empresa_id = @e", conn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' GuardarLlave and ObtenerFirmaGuardada both build this string for the same company and RFC,
    ''' for example "efirma|7|" followed by the RFC for company 7. Changing the format affects key
    ''' and password ciphertexts that are already stored.
    ''' </summary>
    Private Function AadLlave(empresaId As Integer, rfc As String) As String
        Return "efirma|" & empresaId & "|" & rfc
    End Function

    ''' <summary>
    ''' Guarda la llave privada (.key) y la contrasena de una e.firma ya
    ''' registrada (su .cer llego antes, publico). Aqui se guardan cifradas
    ''' con SecretosServidor.
    ''' Antes de guardar nada comprueba que llave y contrasena correspondan
    ''' al .cer; asi no puede quedar una llave ajena que despues truene.
    ''' </summary>
    Public Function GuardarLlave(empresaId As Integer, key As Byte(), contrasena As String, usuarioId As Integer) As EfirmaDTO
        ' Obtener and ObtenerCer each read the newest row. The UPDATE below targets that row
        ' through its RFC.
        Dim efirma = Obtener(empresaId)
        Dim cer = ObtenerCer(empresaId)
        If efirma Is Nothing OrElse cer Is Nothing Then
            Throw New InvalidOperationException("Primero registra la e.firma (el .cer) de esta empresa.")
        End If
        If key Is Nothing OrElse key.Length = 0 OrElse String.IsNullOrEmpty(contrasena) Then
            Throw New InvalidOperationException("Faltan el archivo .key o la contrasena.")
        End If

        ' The check runs before anything is encrypted or written, so a key or password that does
        ' not match never reaches the table.
        If Not LlaveCorresponde(cer, key, contrasena) Then
            Throw New InvalidOperationException("La llave o la contrasena no corresponden al certificado registrado. No se guardo nada.")
        End If

        Dim aad = AadLlave(empresaId, efirma.Rfc)
        Dim keyCifrada = SecretosServidor.Cifrar(key, aad)
        Dim passCifrada = SecretosServidor.Cifrar(System.Text.Encoding.UTF8.GetBytes(contrasena), aad)

        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand("UPDATE fis_efirma SET key_cifrada = @k, contrasena_cifrada = @p, llave_guardada_por = @u,
                                       llave_fecha = CURRENT_TIMESTAMP
                 WHERE empresa_id = @e AND rfc = @r", conn)
                cmd.Parameters.AddWithValue("@k", keyCifrada)
                cmd.Parameters.AddWithValue("@p", passCifrada)
                ' A user id of 0 or less is stored as NULL, and the LEFT JOIN in Obtener then
                ' yields an empty name.
                cmd.Parameters.AddWithValue("@u", If(usuarioId > 0, CType(usuarioId, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@r", efirma.Rfc)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' Read again so LlaveGuardada and LlaveFecha come from the row as stored.
        Return Obtener(empresaId)
    End Function

    ''' <summary>Borra la llave privada, para volver a pedirla (llave robada,
    ''' cambio de empleado, mantenimiento). No toca el .cer.</summary>
    Public Function OlvidarLlave(empresaId As Integer) As Integer
        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand("UPDATE fis_efirma SET key_cifrada = NULL, contrasena_cifrada = NULL, llave_guardada_por = NULL,
                                       llave_fecha = NULL
                 WHERE empresa_id = @e AND (key_cifrada IS NOT NULL OR contrasena_cifrada IS NOT NULL)", conn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Return cmd.ExecuteNonQuery()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' La e.firma guardada de la empresa (su .cer y su llave), lista
    ''' para la descarga automatica. La llave se descifra aqui.
    ''' Nothing si no hay e.firma o si falta la llave por guardar.
    ''' </summary>
    Public Function ObtenerFirmaGuardada(empresaId As Integer) As DescargaSatPos.FirmaDTO
        Dim cer As Byte() = Nothing
        Dim keyCifrada As Byte() = Nothing
        Dim passCifrada As Byte() = Nothing
        Dim rfc = ""

        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            Using cmd As New NpgsqlCommand("SELECT cer, key_cifrada, contrasena_cifrada, rfc FROM fis_efirma
                 WHERE empresa_id = @e ORDER BY fecha_registro DESC LIMIT 1", conn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    If Not reader.Read() Then Return Nothing
                    cer = CType(reader.GetValue(0), Byte())
                    ' The .cer is read first, but the result is still Nothing if either the key or
                    ' the password is missing. Both are needed to sign.
                    If reader.IsDBNull(1) OrElse reader.IsDBNull(2) Then Return Nothing
                    keyCifrada = CType(reader.GetValue(1), Byte())
                    passCifrada = CType(reader.GetValue(2), Byte())
                    rfc = reader.GetString(3)
                End Using
            End Using
        End Using

        ' This must match the AAD used when saving, built from the same company and the RFC of the
        ' same newest row.
        Dim aad = AadLlave(empresaId, rfc)
        Return New DescargaSatPos.FirmaDTO With {
            .Cer = cer,
            .Key = SecretosServidor.Descifrar(keyCifrada, aad),
            .Contrasena = System.Text.Encoding.UTF8.GetString(SecretosServidor.Descifrar(passCifrada, aad))
        }
    End Function

    ''' <summary>
    ''' Pregunta si un par .key + contrasena abren el mismo certificado que el
    ''' .cer dado, sin guardar nada: abrir la firma con la llave y la contrasena
    ''' responde la pregunta de fondo.
    ''' </summary>
    Public Function LlaveCorresponde(cer As Byte(), key As Byte(), contrasena As String) As Boolean
        ' Any failure counts as no match, whether the password is wrong, the key is malformed or
        ' it belongs to another certificate. Callers cannot tell these apart.
        Try
            Dim pareja = New DescargaSatPos.FirmaDTO With {.Cer = cer, .Key = key, .Contrasena = contrasena}
            Using cert = DescargaSatPos.AbrirFirma(pareja)
                Return cert.HasPrivateKey
            End Using
        Catch
            Return False
        End Try
    End Function

    Private Function TitularDe(c As X509Certificate2) As String
        ' Returns the first CN= component of the subject, or "" if there is none.
        Dim partes = c.Subject.Split(","c)
        For Each p In partes
            Dim limpio = p.Trim()
            If limpio.StartsWith("CN=", StringComparison.OrdinalIgnoreCase) Then
                Return limpio.Substring(3).Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' El numero de serie legible: los bytes del serial, en orden inverso,
    ''' leidos como texto ASCII. Si falla, el serial tal como lo da .NET.
    ''' </summary>
    Private Function SerieLegible(c As X509Certificate2) As String
        Try
            ' GetSerialNumber returns the least significant byte first, so Reverse restores the
            ' order in which SerialNumber prints the value.
            Return System.Text.Encoding.ASCII.GetString(c.GetSerialNumber().Reverse().ToArray()).Trim()
        Catch
            ' Fallback: the serial as hexadecimal text.
            Return c.SerialNumber
        End Try
    End Function

End Module
