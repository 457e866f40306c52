' Manages remote VNC support for the point of sale: a single settings row, a table of registered
' machines, short-lived access tickets and the VNC challenge answer. Admin screens call
' ObtenerConfig, GuardarConfig, GuardarEquipo, ObtenerClave and EliminarEquipo, while a till
' registers itself through ReportarEquipo. EmitirBoleto checks the settings and the machine, then
' files the full connection data, key included, in the in-memory _boletos map under a hex token.
' Only the token, control flag and machine name go back to the caller. CanjearBoleto later removes
' that entry exactly once, and RespuestaRetoVnc turns the stored key into the VNC authentication
' reply.
Imports System.Collections.Concurrent
Imports System.Security.Cryptography
Imports Npgsql

''' <summary>
''' Read model for the admin screen: the on/off switch, the starting mode and every machine,
''' carrying flags rather than keys.
''' </summary>
Public Class SoporteConfigDTO
    Public Property Activo As Boolean
    Public Property ModoInicial As String = "VER"
    Public Property Equipos As New List(Of SoporteEquipoDTO)
End Class

Public Class GuardarSoporteConfigDTO
    Public Property Activo As Boolean
    Public Property ModoInicial As String = "VER"
End Class

Public Class GuardarSoporteEquipoDTO
    Public Property Id As Integer
    Public Property Nombre As String = ""
    Public Property Host As String = ""
    Public Property Puerto As Integer = 5900
    ''' <summary>
    ''' Nothing means keep the stored key on update (empty on insert), while an empty string really
    ''' sets it to empty.
    ''' </summary>
    Public Property Clave As String
    Public Property Activo As Boolean = True
End Class

Public Class PedirBoletoSoporteDTO
    Public Property EquipoId As Integer
    ''' <summary>
    ''' Nullable so the caller can fall back to the configured starting mode by leaving it unset.
    ''' </summary>
    Public Property Control As Boolean?
End Class

Public Class BoletoSoporteDTO
    Public Property Boleto As String = ""
    Public Property Control As Boolean
    Public Property Equipo As String = ""
End Class

''' <summary>
''' Server-only ticket record: it holds the VNC key and who asked for it, and it never leaves the
''' module as is.
''' </summary>
Public Class BoletoSoporte
    Public Property EquipoId As Integer
    Public Property Equipo As String = ""
    Public Property Host As String = ""
    Public Property Puerto As Integer
    Public Property Clave As String = ""
    Public Property Control As Boolean
    Public Property UsuarioId As Integer
    Public Property Usuario As String = ""
    Public Property Esquema As String = ""
    Public Property Vence As DateTime
End Class

Public Module SoporteRemotoPos
    Public Const PermisoSoporte As String = "sisSoporteRemoto"
    Public Const PermisoVerClave As String = "sisSoporteVerClave"

    ''' <summary>
    ''' Shared by EmitirBoleto (adds entries and sweeps expired ones) and CanjearBoleto (removes
    ''' entries); it lives in process memory, so pending tickets are lost on restart.
    ''' </summary>
    Private ReadOnly _boletos As New ConcurrentDictionary(Of String, BoletoSoporte)

    Public Function ObtenerConfig() As SoporteConfigDTO
        Dim config As New SoporteConfigDTO()
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT activo, modo_inicial FROM sis_soporte_remoto WHERE id=1", con)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader
                    If rd.Read Then
                        config.Activo = rd.GetBoolean(0)
                        ' If row 1 is missing, the defaults stay in place: off, mode "VER".
                        config.ModoInicial = rd.GetString(1)
                    End If
                End Using
            End Using
            ' The key itself is never selected, only whether it is non-empty; reportado_en being
            ' set is what marks a machine that registered itself.
            Using cmd As New NpgsqlCommand("SELECT id, nombre, host, puerto, clave_vnc <> '', activo, reportado_en IS NOT NULL FROM sis_soporte_equipos ORDER BY nombre", con)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader
                    While rd.Read
                        config.Equipos.Add(New SoporteEquipoDTO With {
                            .Id = rd.GetInt32(0), .Nombre = rd.GetString(1), .Host = rd.GetString(2),
                            .Puerto = rd.GetInt32(3), .TieneClave = rd.GetBoolean(4), .Activo = rd.GetBoolean(5),
                            .Reportado = rd.GetBoolean(6)})
                    End While
                End Using
            End Using
        End Using
        Return config
    End Function

    Public Sub GuardarConfig(dto As GuardarSoporteConfigDTO)
        ' A null mode becomes "" and is rejected; " control " is normalised to "CONTROL" and
        ' accepted.
        Dim modo As String = (If(dto.ModoInicial, "")).Trim.ToUpperInvariant
        If modo <> "VER" AndAlso modo <> "CONTROL" Then
            Throw New InvalidOperationException("El modo inicial es VER o CONTROL.")
        End If
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open()
            ' Upsert on the fixed id 1 keeps the settings to a single row whether or not it exists
            ' yet.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_soporte_remoto (id, activo, modo_inicial) VALUES (1, @a, @m)
                                            ON CONFLICT (id) DO UPDATE SET activo=EXCLUDED.activo, modo_inicial=EXCLUDED.modo_inicial", con)
                cmd.Parameters.AddWithValue("@a", dto.Activo)
                cmd.Parameters.AddWithValue("@m", modo)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Bitacora.RegistrarBitacora("SOPORTE_CONFIG", "sis_soporte_remoto", 1,
                                   If(dto.Activo, "Encendido", "Apagado") & ", abre en modo " & modo)
    End Sub

    Public Function GuardarEquipo(dto As GuardarSoporteEquipoDTO) As Integer
        Dim nombre As String = (If(dto.Nombre, "")).Trim
        Dim host As String = (If(dto.Host, "")).Trim
        If nombre = "" Then Throw New InvalidOperationException("Ponle nombre al equipo.")
        If host = "" Then Throw New InvalidOperationException("Falta la direccion del equipo (IP o nombre).")
        If dto.Puerto < 1 OrElse dto.Puerto > 65535 Then
            Throw New InvalidOperationException("El puerto va de 1 a 65535 (el de VNC es 5900).")
        End If
        ' Only too-long keys are refused, so "123456789" fails while "" is allowed and clears the
        ' key.
        If dto.Clave IsNot Nothing AndAlso dto.Clave.Length > 8 Then
            Throw New InvalidOperationException("La clave de VNC es de hasta 8 caracteres (el protocolo ignora el resto).")
        End If
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open()
            Dim sql As String
            ' An Id of zero or less creates a new machine; anything else updates that id.
            If dto.Id <= 0 Then
                sql = "INSERT INTO sis_soporte_equipos (nombre, host, puerto, clave_vnc, activo) VALUES (@n, @h, @p, COALESCE(@c,''), @a) RETURNING id"
            Else
                sql = "UPDATE sis_soporte_equipos SET nombre=@n, host=@h, puerto=@p, clave_vnc=COALESCE(@c, clave_vnc), activo=@a WHERE id=@id RETURNING id"
            End If
            Using cmd As New NpgsqlCommand(sql, con)
                cmd.Parameters.AddWithValue("@n", nombre)
                cmd.Parameters.AddWithValue("@h", host)
                cmd.Parameters.AddWithValue("@p", dto.Puerto)
                ' Typed explicitly so a null still has a known type inside COALESCE; null keeps
                ' the current key on update and stores '' on insert.
                cmd.Parameters.Add(New NpgsqlParameter("@c", NpgsqlTypes.NpgsqlDbType.Varchar) With {.Value = If(CType(dto.Clave, Object), DBNull.Value)})
                cmd.Parameters.AddWithValue("@a", dto.Activo)
                ' Bound in both cases; the INSERT text simply never references it.
                cmd.Parameters.AddWithValue("@id", dto.Id)
                Dim res As Object = cmd.ExecuteScalar
                ' An UPDATE on an id that no longer exists returns no row, which lands here.
                If res Is Nothing OrElse IsDBNull(res) Then Throw New InvalidOperationException("Ese equipo ya no existe.")
                Dim idNuevo As Integer = CInt(res)
                Bitacora.RegistrarBitacora(If(dto.Id <= 0, "CREAR", "ACTUALIZAR"), "sis_soporte_equipos", idNuevo,
                                           nombre & " (" & host & ":" & CStr(dto.Puerto) & ")" &
                                           If(dto.Clave Is Nothing, "", ", clave VNC cambiada"))
                Return idNuevo
            End Using
        End Using
    End Function

    ' Lo llama la caja: se da de alta sola, con la direccion desde la que llego el reporte.
    Public Function ReportarEquipo(dto As ReportarSoporteEquipoDTO, ipRemota As String) As Integer
        Dim nombre As String = (If(dto.Nombre, "")).Trim
        Dim clave As String = If(dto.Clave, "")
        ' Unlike GuardarEquipo, a self-registering till must send a non-empty key of 1 to 8
        ' characters and a name of at most 80.
        If nombre = "" OrElse nombre.Length > 80 Then Throw New InvalidOperationException("Falta el nombre del equipo.")
        If clave = "" OrElse clave.Length > 8 Then Throw New InvalidOperationException("La clave de VNC es de 1 a 8 caracteres.")
        If dto.Puerto < 1 OrElse dto.Puerto > 65535 Then Throw New InvalidOperationException("Puerto invalido.")
        If String.IsNullOrWhiteSpace(ipRemota) Then
            Throw New InvalidOperationException("No se pudo saber la direccion del equipo.")
        End If
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open()
            Dim idExistente As Integer = 0
            Dim hostActual As String = ""
            Dim claveActual As String = ""
            ' Names are matched case-insensitively, and if several match, the lowest id wins.
            Using cmd As New NpgsqlCommand("SELECT id, host, clave_vnc FROM sis_soporte_equipos WHERE lower(nombre)=lower(@n) ORDER BY id LIMIT 1", con)
                cmd.Parameters.AddWithValue("@n", nombre)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader
                    If rd.Read Then
                        idExistente = rd.GetInt32(0)
                        hostActual = rd.GetString(1)
                        claveActual = rd.GetString(2)
                    End If
                End Using
            End Using
            If idExistente = 0 Then
                ' A new name is created active, with the caller's IP as host, and stamped as
                ' reported.
                Using cmd As New NpgsqlCommand("INSERT INTO sis_soporte_equipos (nombre, host, puerto, clave_vnc, activo, reportado_en) VALUES (@n, @h, @p, @c, true, now()) RETURNING id", con)
                    cmd.Parameters.AddWithValue("@n", nombre)
                    cmd.Parameters.AddWithValue("@h", ipRemota)
                    cmd.Parameters.AddWithValue("@p", dto.Puerto)
                    cmd.Parameters.AddWithValue("@c", clave)
                    idExistente = CInt(cmd.ExecuteScalar)
                End Using
                Bitacora.RegistrarBitacora("CREAR", "sis_soporte_equipos", idExistente,
                                           nombre & " (" & ipRemota & ":" & CStr(dto.Puerto) & ") se dio de alta sola desde la caja")
                Return idExistente
            End If
            If hostActual <> ipRemota AndAlso claveActual <> clave Then
                Throw New InvalidOperationException(
                    "Ya hay un equipo """ & nombre & """ en otra direccion con otra clave; " &
                    "se cambia desde Soporte remoto.")
            End If
            ' Host, port and key are overwritten with the report and the timestamp refreshed, even
            ' when nothing changed.
            Using cmd As New NpgsqlCommand("UPDATE sis_soporte_equipos SET host=@h, puerto=@p, clave_vnc=@c, reportado_en=now() WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@h", ipRemota)
                cmd.Parameters.AddWithValue("@p", dto.Puerto)
                cmd.Parameters.AddWithValue("@c", clave)
                cmd.Parameters.AddWithValue("@id", idExistente)
                cmd.ExecuteNonQuery()
            End Using
            ' A port-only change is saved but not logged, since only host or key differences
            ' trigger this entry.
            If hostActual <> ipRemota OrElse claveActual <> clave Then
                Bitacora.RegistrarBitacora("ACTUALIZAR", "sis_soporte_equipos", idExistente,
                                           nombre & " reporto " & ipRemota & ":" & CStr(dto.Puerto) &
                                           If(claveActual <> clave, ", clave VNC nueva", ""))
            End If
            Return idExistente
        End Using
    End Function

    Public Function ObtenerClave(id As Integer) As ClaveSoporteDTO
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open()
            Using cmd As New NpgsqlCommand("SELECT nombre, clave_vnc FROM sis_soporte_equipos WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@id", id)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader
                    ' A missing id throws before anything is logged, so only keys actually read
                    ' leave a log entry.
                    If Not rd.Read Then Throw New InvalidOperationException("Ese equipo ya no existe.")
                    Dim res As New ClaveSoporteDTO With {.Equipo = rd.GetString(0), .Clave = rd.GetString(1)}
                    ' The reader is finished and closed before the audit call, and the values are
                    ' already copied into res.
                    rd.Close()
                    Bitacora.RegistrarBitacora("SOPORTE_CLAVE_VISTA", "sis_soporte_equipos", id, "Vio la clave VNC de " & res.Equipo)
                    Return res
                End Using
            End Using
        End Using
    End Function

    Public Sub EliminarEquipo(id As Integer)
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open()
            Using cmd As New NpgsqlCommand("DELETE FROM sis_soporte_equipos WHERE id=@id", con)
                cmd.Parameters.AddWithValue("@id", id)
                ' Zero affected rows means the id was unknown; the error skips the audit entry
                ' below.
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("Ese equipo ya no existe.")
            End Using
        End Using
        Bitacora.RegistrarBitacora("ELIMINAR", "sis_soporte_equipos", id, "Equipo de soporte remoto eliminado")
    End Sub

    Public Function EmitirBoleto(req As PedirBoletoSoporteDTO) As BoletoSoporteDTO
        ' The settings are read first, so a disabled installation fails before the machine is
        ' looked up.
        Dim config As SoporteConfigDTO = ObtenerConfig()
        If Not config.Activo Then Throw New InvalidOperationException("El soporte remoto esta apagado en esta instalacion. Se enciende en Sistema > Soporte remoto.")
        ' The requesting user and schema are captured now, and the ticket is valid for 60 seconds
        ' from issue.
        Dim boleto As New BoletoSoporte With {.UsuarioId = Sesion.UsuarioActualID, .Usuario = Sesion.NombreUsuarioActual,
                                              .Esquema = Sesion.EsquemaDeLaSesion, .Vence = Date.Now.AddSeconds(60)}
        Using con As NpgsqlConnection = Conexion.ObtenerConexion()
            con.Open()
            ' Inactive machines are treated the same as missing ones.
            Using cmd As New NpgsqlCommand("SELECT nombre, host, puerto, clave_vnc FROM sis_soporte_equipos WHERE id=@id AND activo", con)
                cmd.Parameters.AddWithValue("@id", req.EquipoId)
                Using rd As NpgsqlDataReader = cmd.ExecuteReader
                    If Not rd.Read Then Throw New InvalidOperationException("Ese equipo no existe o esta desactivado.")
                    boleto.EquipoId = req.EquipoId
                    boleto.Equipo = rd.GetString(0)
                    boleto.Host = rd.GetString(1)
                    boleto.Puerto = rd.GetInt32(2)
                    boleto.Clave = rd.GetString(3)
                End Using
            End Using
        End Using
        ' An explicit request wins; otherwise control follows the mode. For example, Control unset
        ' and ModoInicial "VER" gives False.
        boleto.Control = If(req.Control.HasValue, req.Control.Value, config.ModoInicial = "CONTROL")
        'Basurita: se tiran los boletos que nunca se canjearon y ya se vencieron.
        For Each k As String In (From x In _boletos Where x.Value.Vence < Date.Now Select x.Key).ToList
            Dim tirado As BoletoSoporte = Nothing
            _boletos.TryRemove(k, tirado)
        Next
        ' The token is the lowercased hex form of 24 bytes from Net48Compat.GetBytes, and it is
        ' the only key to the stored entry.
        Dim token As String = Net48Compat.ToHexString(Net48Compat.GetBytes(24)).ToLowerInvariant
        _boletos(token) = boleto
        ' Host, port and key stay server-side; the client receives only what it needs to redeem
        ' and display.
        Return New BoletoSoporteDTO With {.Boleto = token, .Control = boleto.Control, .Equipo = boleto.Equipo}
    End Function

    ' Canjeado = integramente de un solo uso.
    Public Function CanjearBoleto(boleto As String) As BoletoSoporte
        If String.IsNullOrWhiteSpace(boleto) Then Return Nothing
        Dim res As BoletoSoporte = Nothing
        ' Removal comes before the expiry check, so even an expired ticket is used up. If two
        ' callers race, only one TryRemove succeeds.
        If Not _boletos.TryRemove(boleto, res) Then Return Nothing
        ' For example, a ticket issued at 10:00:00 expires at 10:01:00, so redeeming it at
        ' 10:01:05 removes it and returns Nothing.
        If res.Vence < Date.Now Then Return Nothing
        Return res
    End Function

    ' Hash del reto de VNC (RFB): DES sobre el reto de 16 bytes, con la clave rellenada a 8
    ' al estilo del protocolo (y cada byte de la clave con los bits en espejo).
    Public Function RespuestaRetoVnc(clave As String, reto As Byte()) As Byte()
        ' An 8-byte key that stays zero past the end of the password, so shorter keys are
        ' zero-padded.
        Dim key(7) As Byte
        ' A null key is treated as empty, and characters beyond the eighth are ignored by the loop
        ' bound.
        Dim pass() As Byte = Net48Compat.Latin1.GetBytes(If(clave, ""))
        For i As Integer = 0 To Math.Min(8, pass.Length) - 1
            Dim b As Byte = pass(i)
            Dim espejo As Byte = 0
            For bit As Integer = 0 To 7
                ' Reverses the bit order of each byte. For example, 'a' is 0x61 (01100001), which
                ' becomes 0x86 (10000110).
                If (b And (1 << bit)) <> 0 Then espejo = espejo Or CByte(1 << (7 - bit))
            Next
            key(i) = espejo
        Next
        Using cifrador As DES = DES.Create()
            ' ECB without padding encrypts the 16-byte challenge as two independent 8-byte blocks,
            ' and the zero IV passed below plays no part in ECB.
            cifrador.Mode = CipherMode.ECB
            cifrador.Padding = PaddingMode.None
            Using enc As ICryptoTransform = cifrador.CreateEncryptor(key, New Byte(7) {})
                Dim respuesta(15) As Byte
                ' The challenge must have at least 16 bytes; only the first 16 are used.
                enc.TransformBlock(reto, 0, 16, respuesta, 0)
                Return respuesta
            End Using
        End Using
    End Function
End Module
