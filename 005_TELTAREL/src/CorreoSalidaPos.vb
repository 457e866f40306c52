' Sends invoices (CFDI documents) and waybills by email over SMTP, using one outgoing account per
' company that is stored in PostgreSQL, and keeps a record of each invoice send.
' AsegurarEstructura creates the tables. GuardarConfig validates the account and upserts it with
' an encrypted password, and LeerConContrasena reads it back with the password decrypted for the
' senders. EnviarCfdi, EnviarPrueba and EnviarCartaPorte each build a message and pass it to
' Enviar, which never throws and returns either an empty string or a user-facing message from
' TraducirError. EnviarCfdi writes a row with the zipped files to fis_cfdi_envios_correo whether
' or not the send worked, and EnviarAutomatico reads those rows to avoid repeating a send before
' it delegates to EnviarCfdi.
Imports System.Net.Mail
Imports System.Globalization
Imports System.IO.Compression
Imports Npgsql

Public Module CorreoSalidaPos

    Public Const PermisoConfig As String = "sisCorreoSalida"
    Public Const PermisoEnviarCfdi As String = "fisEnviarCfdiCorreo"

    ''' <summary>
    ''' Used both as the SmtpClient timeout and, divided by 1000, in TraducirError's timeout
    ''' message, so the two stay in step: 30000 is reported as 30 s.
    ''' </summary>
    Private Const EsperaMs As Integer = 30000
    ''' <summary>
    ''' Cap on To plus Cc addresses, counted after PartirDirecciones has removed duplicates. The
    ''' company's blind copy is added later in Enviar and is not counted. Example: 8 To and 3 Cc
    ''' make 11, and the send is refused.
    ''' </summary>
    Private Const MaxDestinatarios As Integer = 10
    ''' <summary>
    ''' Client RFC that ObtenerDatosCfdi and EnviarCfdi compare against, ignoring case. A client
    ''' with this RFC never has the sent address written to its record.
    ''' </summary>
    Private Const RfcPublicoGeneral As String = "XAXX010101000"

    ''' <summary>
    ''' Carries one company's outgoing account in both directions: the UI sends it to GuardarConfig,
    ''' and LeerConContrasena fills it for display and for sending.
    ''' </summary>
    Public Class CorreoSalidaConfigDTO
        Public Property EmpresaId As Integer
        Public Property EmpresaNombre As String = ""
        Public Property Proveedor As String = "GENERICO"
        Public Property Servidor As String = ""
        Public Property Puerto As Integer = 587
        Public Property Seguridad As String = "STARTTLS"
        Public Property Usuario As String = ""
        ''' <summary>
        ''' Input only. An empty value on save keeps the stored password, and reads never fill it,
        ''' so ObtenerConfig never hands the password back.
        ''' </summary>
        Public Property NuevaContrasena As String = ""
        ''' <summary>
        ''' Set on read when the stored password decrypts to non-empty text. A value that fails to
        ''' decrypt counts as not saved.
        ''' </summary>
        Public Property ContrasenaGuardada As Boolean
        Public Property NombreRemitente As String = ""
        Public Property CorreoRemitente As String = ""
        Public Property CopiaOculta As String = ""
        Public Property Activo As Boolean
        ''' <summary>
        ''' After GuardarConfig normalizes it, this is one of SUELTOS, ZIP or ZIP_PDF. Any other
        ''' input is saved as ZIP_PDF.
        ''' </summary>
        Public Property Adjuntos As String = "ZIP_PDF"
        Public Property EnviarAlTimbrar As Boolean = True
        ''' <summary>
        ''' Time of the last save, already formatted with FormatoPos.FormatoFechaHora, or empty if
        ''' the account was never saved.
        ''' </summary>
        Public Property Actualizado As String = ""
    End Class

    Public Class PresetCorreoDTO
        Public Property Proveedor As String = ""
        Public Property Nombre As String = ""
        Public Property Servidor As String = ""
        Public Property Puerto As Integer
        Public Property Seguridad As String = ""
        Public Property Nota As String = ""
    End Class

    Public Class ResultadoCorreoDTO
        Public Property Exito As Boolean
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>
    ''' Result of EnviarAutomatico. Estado is NO_APLICA, APAGADO, PRUEBA, YA_ENVIADO, SIN_CORREO,
    ''' ENVIADO or FALLO, depending on which check stopped or finished the send.
    ''' </summary>
    Public Class EnvioAutomaticoDTO
        Public Property Estado As String = "NO_APLICA"
        Public Property Mensaje As String = ""
        Public Property Para As String = ""
    End Class

    Public Class ProbarCorreoRequestDTO
        Public Property Para As String = ""
    End Class

    Public Class EnviarCfdiCorreoRequestDTO
        Public Property Para As String = ""
        Public Property Cc As String = ""
        Public Property Asunto As String = ""
        Public Property Mensaje As String = ""
        ''' <summary>
        ''' When true and the send succeeds, EnviarCfdi may write the To addresses into the client's
        ''' email field if that field is empty.
        ''' </summary>
        Public Property GuardarEnFicha As Boolean
    End Class

    ''' <summary>
    ''' One row of fis_cfdi_envios_correo as listed by Envios. Motivo holds the stored error text.
    ''' Archivo is empty when the row has no stored file, which tells the caller whether
    ''' ObtenerArchivoEnvio can return one.
    ''' </summary>
    Public Class EnvioCorreoDTO
        Public Property Id As Long
        Public Property Archivo As String = ""
        Public Property Fecha As String = ""
        Public Property Para As String = ""
        Public Property Usuario As String = ""
        Public Property Exito As Boolean
        Public Property Motivo As String = ""
    End Class

    ''' <summary>
    ''' Defaults and warnings for the invoice-sending dialog, built by ObtenerDatosCfdi. Aviso is
    ''' empty when nothing blocks the send.
    ''' </summary>
    Public Class DatosCorreoCfdiDTO
        Public Property DocumentoId As Long
        Public Property Folio As String = ""
        Public Property Uuid As String = ""
        Public Property Estatus As String = ""
        Public Property ClienteId As Integer
        Public Property Cliente As String = ""
        Public Property CorreoCliente As String = ""
        ''' <summary>
        ''' True only for a client whose id is above zero and whose RFC is not RfcPublicoGeneral.
        ''' This is the same test EnviarCfdi applies before it saves an address.
        ''' </summary>
        Public Property PuedeGuardarEnFicha As Boolean
        Public Property Asunto As String = ""
        Public Property Mensaje As String = ""
        Public Property NombrePdf As String = ""
        Public Property NombreXml As String = ""
        Public Property NombreZip As String = ""
        Public Property Adjuntos As String = "ZIP_PDF"
        Public Property CorreoConfigurado As Boolean
        Public Property Aviso As String = ""
        Public Property Envios As New List(Of EnvioCorreoDTO)
    End Class

    ''' <summary>
    ''' An attachment held in memory. Tipo is the MIME type given to the mail attachment, and Bytes
    ''' are also what ArmarZip writes into the zip entry.
    ''' </summary>
    Private Class Adjunto
        Public Nombre As String
        Public Bytes As Byte()
        Public Tipo As String
    End Class

    ''' <summary>
    ''' The invoice fields that LeerDocumento reads in a single query. They are enough to decide
    ''' whether a document can be mailed and to build the subject, body and recipient.
    ''' </summary>
    Private Class DocumentoCorreo
        Public Id As Long
        Public EmpresaId As Integer
        Public Folio As String = ""
        Public Uuid As String = ""
        Public Estatus As String = ""
        ''' <summary>
        ''' Document total minus its retention total, computed in LeerDocumento's query and printed
        ''' in the default body.
        ''' </summary>
        Public Total As Decimal
        Public TieneXml As Boolean
        Public ClienteId As Integer
        Public Cliente As String = ""
        Public ClienteRfc As String = ""
        Public CorreoCliente As String = ""
    End Class

    ''' <summary>
    ''' Every statement uses IF NOT EXISTS or sets a default, so running this on an existing
    ''' database keeps what is already there. It must run before the readers in this module, because
    ''' LeerConContrasena, Envios and the insert in EnviarCfdi name the adjuntos, enviar_al_timbrar,
    ''' archivo and archivo_nombre columns added by the ALTER statements. A NULL contrasena means no
    ''' saved password.
    ''' </summary>
    Public Sub AsegurarEstructura(cn As NpgsqlConnection)
        Using cmd As New NpgsqlCommand(
            "CREATE TABLE IF NOT EXISTS sis_correo_salida (
  empresa_id int NOT NULL,
  proveedor varchar(20) NOT NULL DEFAULT 'GENERICO',
  servidor varchar(160) NOT NULL DEFAULT '',
  puerto int NOT NULL DEFAULT 587,
  seguridad varchar(10) NOT NULL DEFAULT 'STARTTLS',
  usuario varchar(160) NOT NULL DEFAULT '',
  contrasena text DEFAULT NULL,
  nombre_remitente varchar(160) NOT NULL DEFAULT '',
  correo_remitente varchar(160) NOT NULL DEFAULT '',
  copia_oculta varchar(160) NOT NULL DEFAULT '',
  activo boolean NOT NULL DEFAULT FALSE,
  actualizado timestamp NULL DEFAULT NULL,
  actualizado_por int NULL DEFAULT NULL,
  PRIMARY KEY (empresa_id)
);
CREATE TABLE IF NOT EXISTS fis_cfdi_envios_correo (
  id bigserial NOT NULL,
  documento_id bigint NOT NULL,
  empresa_id int NOT NULL DEFAULT 1,
  para text NOT NULL DEFAULT '',
  cc text NOT NULL DEFAULT '',
  asunto varchar(300) NOT NULL DEFAULT '',
  usuario_id int NULL DEFAULT NULL,
  usuario varchar(80) NOT NULL DEFAULT '',
  exito boolean NOT NULL DEFAULT FALSE,
  error text NOT NULL DEFAULT '',
  fecha timestamp NOT NULL DEFAULT NOW(),
  PRIMARY KEY (id)
);
CREATE INDEX IF NOT EXISTS ix_fis_cfdi_envios_doc ON fis_cfdi_envios_correo (documento_id, fecha);
ALTER TABLE sis_correo_salida ADD COLUMN IF NOT EXISTS adjuntos varchar(10) NOT NULL DEFAULT 'ZIP_PDF';
ALTER TABLE sis_correo_salida ALTER COLUMN adjuntos SET DEFAULT 'ZIP_PDF';
ALTER TABLE fis_cfdi_envios_correo ADD COLUMN IF NOT EXISTS archivo_nombre varchar(200) NOT NULL DEFAULT '';
ALTER TABLE fis_cfdi_envios_correo ADD COLUMN IF NOT EXISTS archivo bytea NULL;
ALTER TABLE sis_correo_salida ADD COLUMN IF NOT EXISTS enviar_al_timbrar boolean NOT NULL DEFAULT TRUE;", cn)
            ' All statements are sent in a single command text, so a failure in any one of them
            ' raises from this call.
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' Los tres proveedores de hoy con sus servidores y la forma de entrar.
    Public Function Presets() As List(Of PresetCorreoDTO)
        ' Every preset uses port 587 with STARTTLS, the only encrypted mode GuardarConfig accepts.
        ' The Proveedor codes are the same three that GuardarConfig keeps and that TraducirError
        ' switches on. GENERICO leaves Servidor empty for the user to fill in.
        Return New List(Of PresetCorreoDTO) From {
            New PresetCorreoDTO With {
                .Proveedor = "GMAIL", .Nombre = "Gmail",
                .Servidor = "smtp.gmail.com", .Puerto = 587, .Seguridad = "STARTTLS",
                .Nota = "Gmail exige una CONTRASEÑA DE APLICACIÓN, no la contraseña de " &
                        "siempre: activa la verificación en dos pasos y crea una en " &
                        "Cuenta de Google > Seguridad > Contraseñas de aplicaciones (16 letras). " &
                        "El remitente debe ser la misma cuenta."},
            New PresetCorreoDTO With {
                .Proveedor = "OUTLOOK", .Nombre = "Outlook / Hotmail",
                .Servidor = "smtp-mail.outlook.com", .Puerto = 587, .Seguridad = "STARTTLS",
                .Nota = "Si la cuenta tiene verificación en dos pasos, usa una CONTRASEÑA DE " &
                        "APLICACIÓN (account.microsoft.com > Seguridad). Microsoft puede tener " &
                        "apagado el acceso por usuario y contraseña en algunas cuentas; si lo " &
                        "rechaza, usa otro proveedor."},
            New PresetCorreoDTO With {
                .Proveedor = "GENERICO", .Nombre = "Otro (el de tu dominio o tu hosting)",
                .Servidor = "", .Puerto = 587, .Seguridad = "STARTTLS",
                .Nota = "Los datos los da tu proveedor de correo. El puerto 465 (SSL directo) " &
                        "no se maneja: casi todos ofrecen también el 587 con STARTTLS."}
        }
    End Function

    ''' <summary>
    ''' Returns the company's fiscal name when it is non-empty, otherwise its plain name, and an
    ''' empty string when there is no company row.
    ''' </summary>
    Private Function EmpresaNombre(cn As NpgsqlConnection, empresaId As Integer) As String
        ' If the first query throws or finds no usable value, the error is swallowed and the
        ' second query, which reads only nombre, decides the result.
        Try
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(NULLIF(nombre_fiscal,''), nombre) FROM tes_empresas WHERE id=@e", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Dim v = cmd.ExecuteScalar()
                If v IsNot Nothing AndAlso Not IsDBNull(v) Then Return v.ToString()
            End Using
        Catch
        End Try
        Using cmd As New NpgsqlCommand("SELECT nombre FROM tes_empresas WHERE id=@e", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse IsDBNull(v), "", v.ToString())
        End Using
    End Function

    ''' <summary>
    ''' Reads the company's saved account into a DTO and returns the decrypted password through the
    ''' ByRef argument. With no saved row, the DTO keeps the class defaults (GENERICO, port 587,
    ''' STARTTLS, inactive, ZIP_PDF, automatic send on) and the password stays empty. Callers
    ''' therefore test Servidor or Activo rather than checking for a missing row.
    ''' </summary>
    Private Function LeerConContrasena(cn As NpgsqlConnection, empresaId As Integer,
                                       ByRef contrasena As String) As CorreoSalidaConfigDTO
        ' Cleared first so every path, including the no-row case, leaves the caller with a defined
        ' value.
        contrasena = ""
        Dim dto As New CorreoSalidaConfigDTO With {.EmpresaId = empresaId}

        Using cmd As New NpgsqlCommand(
            "SELECT proveedor, servidor, puerto, seguridad, usuario, contrasena, nombre_remitente, correo_remitente, copia_oculta, activo, actualizado, adjuntos, enviar_al_timbrar   FROM sis_correo_salida WHERE empresa_id=@e", cn)
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using rd = cmd.ExecuteReader()
                If rd.Read() Then
                    dto.Proveedor = rd.GetString(0)
                    dto.Servidor = rd.GetString(1)
                    dto.Puerto = rd.GetInt32(2)
                    dto.Seguridad = rd.GetString(3)
                    dto.Usuario = rd.GetString(4)
                    Dim c As String = If(rd.IsDBNull(5), "", rd.GetString(5))
                    ' A stored value that cannot be decrypted is treated as no password, and the
                    ' read does not fail. If Usuario is set, Enviar then sends credentials with an
                    ' empty password.
                    If c <> "" Then
                        Try
                            contrasena = Cifrado.Descifrar(c)
                        Catch
                            contrasena = ""
                        End Try
                    End If
                    dto.ContrasenaGuardada = contrasena <> ""
                    dto.NombreRemitente = rd.GetString(6)
                    dto.CorreoRemitente = rd.GetString(7)
                    dto.CopiaOculta = rd.GetString(8)
                    dto.Activo = rd.GetBoolean(9)
                    ' Formatted with the invariant culture so the text does not change with the
                    ' server's regional settings.
                    dto.Actualizado = If(rd.IsDBNull(10), "",
                        rd.GetDateTime(10).ToString(FormatoPos.FormatoFechaHora, CultureInfo.InvariantCulture))
                    dto.Adjuntos = rd.GetString(11)
                    dto.EnviarAlTimbrar = rd.GetBoolean(12)
                End If
            End Using
        End Using

        ' Filled even when no config row exists, because the senders and warnings fall back to
        ' this name as the sender display name.
        dto.EmpresaNombre = EmpresaNombre(cn, empresaId)
        Return dto
    End Function

    ''' <summary>
    ''' The decrypted password is read into a local and dropped, so the returned DTO only reports
    ''' ContrasenaGuardada.
    ''' </summary>
    Public Function ObtenerConfig(empresaId As Integer) As CorreoSalidaConfigDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim c As String = ""
            Return LeerConContrasena(cn, empresaId, c)
        End Using
    End Function

    ''' <summary>
    ''' Validates and normalizes the DTO, upserts one row per company, logs a summary without the
    ''' password and returns the row as re-read. Invalid input throws ArgumentException before any
    ''' database work.
    ''' </summary>
    Public Function GuardarConfig(empresaId As Integer, dto As CorreoSalidaConfigDTO,
                                  usuarioId As Integer) As CorreoSalidaConfigDTO
        If dto Is Nothing Then Throw New ArgumentException("Falta la configuracion.")

        Dim proveedor = If(dto.Proveedor, "").Trim().ToUpperInvariant()
        ' An unknown provider is not an error. It becomes GENERICO, which only changes the hints
        ' TraducirError gives.
        If Not {"GMAIL", "OUTLOOK", "GENERICO"}.Contains(proveedor) Then proveedor = "GENERICO"

        ' Trimmed and upper-cased before the check, so " starttls" is stored as STARTTLS. Only
        ' STARTTLS and NINGUNA pass.
        Dim seguridad = If(dto.Seguridad, "").Trim().ToUpperInvariant()
        If seguridad <> "STARTTLS" AndAlso seguridad <> "NINGUNA" Then
            Throw New ArgumentException(
                "La seguridad es STARTTLS o NINGUNA. El SSL directo (puerto 465) no se " &
                "maneja: usa el 587 con STARTTLS.")
        End If

        Dim servidor = If(dto.Servidor, "").Trim()
        Dim usuario = If(dto.Usuario, "").Trim()
        If dto.Puerto < 1 OrElse dto.Puerto > 65535 Then _
            Throw New ArgumentException("El puerto va de 1 a 65535 (lo normal es 587).")
        ' This rule applies only when seguridad is STARTTLS. The 1 to 65535 range above has
        ' already been checked.
        If dto.Puerto = 465 AndAlso seguridad = "STARTTLS" Then _
            Throw New ArgumentException(
                "El puerto 465 es SSL directo y no se maneja. Usa el 587 con STARTTLS: " &
                "Gmail, Outlook y casi todos lo ofrecen.")

        ' Sender and blind-copy addresses are optional, but when given they must pass
        ' EsDireccionValida, so a display-name form is rejected.
        Dim correo = If(dto.CorreoRemitente, "").Trim()
        If correo <> "" Then ValidarUna(correo, "El correo del remitente")
        Dim copia = If(dto.CopiaOculta, "").Trim()
        If copia <> "" Then ValidarUna(copia, "La copia oculta")

        ' These checks only apply when the account is switched on, so an incomplete config can
        ' still be saved while inactive.
        If dto.Activo Then
            ' Encendido, tiene que poder mandar: servidor, y remitente.
            If servidor = "" Then Throw New ArgumentException(
                "Para encender el correo hace falta el servidor SMTP.")
            ' Without a sender address, Enviar uses Usuario as From, so a user name containing @
            ' is accepted in its place. A user name without @ and an empty sender address throws.
            If correo = "" AndAlso usuario.IndexOf("@"c) < 0 Then _
                Throw New ArgumentException(
                    "Para encender el correo hace falta el correo del remitente " &
                    "(o que el usuario sea un correo).")
        End If

        Dim adjuntos = If(dto.Adjuntos, "").Trim().ToUpperInvariant()
        ' Anything other than SUELTOS or ZIP, including empty text, becomes ZIP_PDF.
        If adjuntos <> "SUELTOS" AndAlso adjuntos <> "ZIP" Then adjuntos = "ZIP_PDF"

        Dim nueva As String = If(dto.NuevaContrasena, "")
        ' An empty new password becomes an empty parameter, which the SQL below reads as "keep
        ' what is stored".
        Dim cifrada As String = If(String.IsNullOrEmpty(nueva), "", Cifrado.Cifrar(nueva))

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Inserts on the first save and updates when the empresa_id key already exists. On
            ' insert, NULLIF stores NULL when no password was given. On update, the CASE keeps the
            ' existing contrasena when @c is empty, so saving the form without retyping the
            ' password does not erase it.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO sis_correo_salida (empresa_id, proveedor, servidor, puerto, seguridad, usuario, contrasena, nombre_remitente,   correo_remitente, copia_oculta, activo, actualizado, actualizado_por, adjuntos, enviar_al_timbrar) VALUES (@e, @p, @s, @pu, @seg, @u, NULLIF(@c,''), @nr, @cr, @co, @a, NOW(), @uid, @adj, @eat) ON CONFLICT (empresa_id) DO UPDATE SET proveedor=@p, servidor=@s, puerto=@pu, seguridad=@seg, usuario=@u,   nombre_remitente=@nr, correo_remitente=@cr, copia_oculta=@co, activo=@a, actualizado=NOW(), actualizado_por=@uid, adjuntos=@adj, enviar_al_timbrar=@eat,   contrasena = CASE WHEN @c = '' THEN sis_correo_salida.contrasena ELSE @c END", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@p", proveedor)
                cmd.Parameters.AddWithValue("@s", servidor)
                cmd.Parameters.AddWithValue("@pu", dto.Puerto)
                cmd.Parameters.AddWithValue("@seg", seguridad)
                cmd.Parameters.AddWithValue("@u", usuario)
                cmd.Parameters.AddWithValue("@c", cifrada)
                cmd.Parameters.AddWithValue("@nr", If(dto.NombreRemitente, "").Trim())
                cmd.Parameters.AddWithValue("@cr", correo)
                cmd.Parameters.AddWithValue("@co", copia)
                cmd.Parameters.AddWithValue("@a", dto.Activo)
                ' A user id of zero or less is stored as NULL in actualizado_por.
                cmd.Parameters.AddWithValue("@uid", If(usuarioId > 0, CType(usuarioId, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@adj", adjuntos)
                cmd.Parameters.AddWithValue("@eat", dto.EnviarAlTimbrar)
                cmd.ExecuteNonQuery()
            End Using

            Dim pass As String = ""
            ' Re-read on the same connection so the caller gets what the table now holds,
            ' including the formatted Actualizado and the company name.
            Dim resultado = LeerConContrasena(cn, empresaId, pass)
            ' The audit text names the server, port, security, user and whether the password
            ' changed, but never the password itself.
            Bitacora.RegistrarBitacora("CONFIG_CORREO_SALIDA", "sis_correo_salida", empresaId,
                "Servidor " & servidor & ":" & dto.Puerto & " " & seguridad &
                ", usuario " & usuario &
                If(nueva <> "", ", contraseña cambiada", "") &
                ", adjuntos " & adjuntos &
                If(dto.Activo, ", encendido", ", apagado") &
                If(dto.EnviarAlTimbrar, ", automatico al timbrar", ", manual"))
            Return resultado
        End Using
    End Function

    Private Sub ValidarUna(direccion As String, que As String)
        If Not EsDireccionValida(direccion) Then
            Throw New ArgumentException(que & " no es un correo valido: " & direccion)
        End If
    End Sub

    ''' <summary>
    ''' An address is valid when MailAddress parses the trimmed text, the bare address equals that
    ''' text, and the host has a dot that is not its last character. A display-name form fails
    ''' because the parsed address differs from the input. A host with no dot, or one ending in a
    ''' dot, fails on the host rule.
    ''' </summary>
    Public Function EsDireccionValida(direccion As String) As Boolean
        If String.IsNullOrWhiteSpace(direccion) Then Return False
        Try
            ' MailAddress throws on text it cannot parse, and the Catch turns that into False.
            Dim m As New MailAddress(direccion.Trim())
            Return m.Address = direccion.Trim() AndAlso m.Host.Contains("."c) AndAlso Not m.Host.EndsWith(".")
        Catch
            Return False
        End Try
    End Function

    ''' Acepta lo que los usuarios escriben: comas, punto y coma, espacios o saltos de linea.
    Public Function PartirDirecciones(texto As String) As List(Of String)
        ' Returns the valid addresses in first-seen order, with case-insensitive duplicates
        ' removed, or throws one ArgumentException listing every invalid piece. Null or blank
        ' input gives an empty list, which callers treat as no recipient. Example: three pieces
        ' where the second differs from the first only in case and the third has no dot in its
        ' host throw and name only the third. Without the third piece, the result holds just the
        ' first.
        Dim lista As New List(Of String)
        If String.IsNullOrWhiteSpace(texto) Then Return lista
        Dim malas As New List(Of String)

        ' Because a space is a separator, a display-name form splits into pieces that fail
        ' validation, so only bare addresses can be entered.
        For Each pieza In texto.Split(New Char() {","c, ";"c, " "c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab},
                                      StringSplitOptions.RemoveEmptyEntries)
            Dim dir = pieza.Trim()
            If dir = "" Then Continue For
            If Not EsDireccionValida(dir) Then
                malas.Add(dir)
            ElseIf Not lista.Contains(dir, StringComparer.OrdinalIgnoreCase) Then
                lista.Add(dir)
            End If
        Next

        ' Every piece is checked before throwing, so the user sees all bad addresses at once
        ' rather than one per attempt.
        If malas.Count > 0 Then
            Throw New ArgumentException(
                If(malas.Count = 1, "No es un correo valido: ", "No son correos validos: ") &
                String.Join(", ", malas))
        End If
        Return lista
    End Function

    ''' Manda un correo. Devuelve cadena vacía si salió bien, o la explicación
    ''' en lenguaje de usuario si no. Nunca lanza: que falle el correo no debe
    ''' tumbar el timbrado.
    Private Function Enviar(cfg As CorreoSalidaConfigDTO, contrasena As String,
                            para As List(Of String), cc As List(Of String),
                            asunto As String, cuerpo As String,
                            adjuntos As List(Of Adjunto)) As String
        ' Everything is inside the Try, including building From from a malformed sender address,
        ' so any failure reaches TraducirError and comes back as text.
        Try
            Using msg As New MailMessage()
                ' From falls back to Usuario when no sender address is set, which matches the rule
                ' GuardarConfig enforces on activation. The display name falls back to the company
                ' name.
                Dim de = If(cfg.CorreoRemitente <> "", cfg.CorreoRemitente, cfg.Usuario)
                msg.From = New MailAddress(de,
                    If(cfg.NombreRemitente <> "", cfg.NombreRemitente, cfg.EmpresaNombre),
                    System.Text.Encoding.UTF8)
                For Each p In para
                    msg.[To].Add(p)
                Next
                For Each c In cc
                    msg.CC.Add(c)
                Next
                ' The company's blind copy is added to every message sent through here, test mails
                ' included.
                If cfg.CopiaOculta <> "" Then msg.Bcc.Add(cfg.CopiaOculta)
                msg.Subject = asunto
                msg.SubjectEncoding = System.Text.Encoding.UTF8
                msg.Body = cuerpo
                msg.BodyEncoding = System.Text.Encoding.UTF8
                msg.IsBodyHtml = False
                ' EnviarPrueba passes Nothing, and a missing list simply means no attachments.
                If adjuntos IsNot Nothing Then
                    For Each a In adjuntos
                        ' Each attachment gets its own MemoryStream over its bytes. Disposing the
                        ' MailMessage at the end of the Using also disposes the attachments.
                        msg.Attachments.Add(
                            New System.Net.Mail.Attachment(New IO.MemoryStream(a.Bytes), a.Nombre, a.Tipo))
                    Next
                End If

                Using smtp As New SmtpClient(cfg.Servidor, cfg.Puerto)
                    smtp.DeliveryMethod = SmtpDeliveryMethod.Network
                    ' SmtpClient's EnableSsl upgrades the connection with STARTTLS, and NINGUNA
                    ' leaves it plain. This client has no implicit-TLS mode, which is why
                    ' GuardarConfig refuses port 465 with STARTTLS.
                    smtp.EnableSsl = cfg.Seguridad = "STARTTLS"
                    smtp.UseDefaultCredentials = False
                    ' With no user name, no credentials are set and default credentials stay off,
                    ' so the server is contacted without authentication.
                    If cfg.Usuario <> "" Then _
                        smtp.Credentials = New Net.NetworkCredential(cfg.Usuario, contrasena)
                    ' The send is synchronous and bounded by EsperaMs. A timeout surfaces as an
                    ' exception caught below.
                    smtp.Timeout = EsperaMs
                    smtp.Send(msg)
                End Using
            End Using
            Return ""
        Catch ex As Exception
            Return TraducirError(ex, cfg)
        End Try
    End Function

    ''' <summary>
    ''' Turns an SMTP or network exception into one sentence for the user. It joins the messages of
    ''' the whole InnerException chain with " | " and searches a lower-cased copy for known markers,
    ''' so a code that only appears in an inner exception still matches. The checks run in order and
    ''' the first match wins; anything unmatched falls through to a generic message that includes
    ''' the full text.
    ''' </summary>
    Private Function TraducirError(ex As Exception, cfg As CorreoSalidaConfigDTO) As String
        Dim sb As New System.Text.StringBuilder()
        Dim inner = ex
        While inner IsNot Nothing
            If sb.Length > 0 Then sb.Append(" | ")
            sb.Append(inner.Message)
            inner = inner.InnerException
        End While
        Dim texto = sb.ToString()
        Dim low = texto.ToLowerInvariant()
        Dim donde = cfg.Servidor & ":" & cfg.Puerto

        ' Checked before the general authentication rule below, so this account-level cause is
        ' reported even when the same text also contains one of that rule's markers.
        If low.Contains("5.7.139") OrElse low.Contains("basic authentication is disabled") Then _
            Return "Microsoft tiene apagado el acceso por usuario y contraseña en esta cuenta, " &
                   "así que no acepta el envío desde otro programa. Usa una cuenta de otro " &
                   "proveedor (o la de tu dominio). Detalle: " & texto

        ' Any of these markers means the credentials were refused. The hint depends on the saved
        ' Proveedor, and only the Case Else branch shows the server and the raw detail.
        If low.Contains("5.7.8") OrElse low.Contains("535") OrElse
           low.Contains("username and password not accepted") OrElse
           low.Contains("authentication unsuccessful") OrElse
           low.Contains("authentication failed") Then
            Select Case cfg.Proveedor
                Case "GMAIL"
                    Return "Gmail rechazó el usuario o la contraseña: usa una CONTRASEÑA DE " &
                           "APLICACIÓN (Cuenta de Google > Seguridad > Verificación en dos pasos > " &
                           "Contraseñas de aplicaciones), no la contraseña normal."
                Case "OUTLOOK"
                    Return "Outlook rechazó el usuario o la contraseña. Si la cuenta tiene " &
                           "verificación en dos pasos, usa una CONTRASEÑA DE APLICACIÓN " &
                           "(account.microsoft.com > Seguridad)."
                Case Else
                    Return "El servidor " & donde & " rechazó el usuario o la contraseña. " &
                           "Detalle: " & texto
            End Select
        End If

        ' Must come before the plain 5.7.0 rule. A reply such as "5.7.0 Must issue a STARTTLS
        ' command first" lower-cases to text holding both 5.7.0 and starttls, so it is reported as
        ' needing STARTTLS rather than as missing credentials.
        If (low.Contains("5.7.0") AndAlso low.Contains("starttls")) OrElse
           low.Contains("must issue a starttls") Then _
            Return "El servidor " & donde & " exige conexión segura: elige STARTTLS."

        If low.Contains("5.7.0") OrElse low.Contains("authentication required") Then _
            Return "El servidor " & donde & " pide usuario y contraseña y no se los dio " &
                   "(o no los aceptó). Detalle: " & texto

        ' Uses integer division: 30000 gives 30 seconds in the message. The "tiempo de espera"
        ' marker matches runtime messages in Spanish.
        If low.Contains("timed out") OrElse low.Contains("tiempo de espera") Then _
            Return "El servidor " & donde & " no contestó en " & (EsperaMs \ 1000) &
                   " s. Revisa el servidor y el puerto, y que la red de la tienda deje " &
                   "salir por ese puerto."

        ' A connection failure is recognized either by the type of the innermost exception or by
        ' its text, and only the innermost message is shown.
        If TypeOf ex.GetBaseException() Is Net.Sockets.SocketException OrElse
           low.Contains("no such host") OrElse low.Contains("unable to connect") Then _
            Return "No se pudo conectar a " & donde & ": " & ex.GetBaseException().Message

        ' The refusal message names the configured sender address. When that address is empty,
        ' Enviar used Usuario as From, and the message shows no address.
        If low.Contains("5.7.60") OrElse low.Contains("send as") OrElse
           low.Contains("not owned by user") Then _
            Return "El servidor no deja mandar a nombre de " & cfg.CorreoRemitente &
                   ": el remitente tiene que ser la misma cuenta (o un alias verificado de ella)."

        Return "No se pudo enviar el correo por " & donde & ": " & texto
    End Function

    ''' <summary>
    ''' Sends a plain test message with no attachments using the saved account. It only needs a
    ''' saved server, not Activo, so an account can be tried before it is switched on. Each attempt
    ''' goes to the audit log but not to fis_cfdi_envios_correo.
    ''' </summary>
    Public Function EnviarPrueba(empresaId As Integer, paraTexto As String) As ResultadoCorreoDTO
        ' Invalid addresses throw ArgumentException here, before any connection is opened. Blank
        ' input instead returns an unsuccessful result.
        Dim para = PartirDirecciones(paraTexto)
        If para.Count = 0 Then Return New ResultadoCorreoDTO With {
            .Mensaje = "Escribe a que correo mandar la prueba."}

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim pass As String = ""
            Dim cfg = LeerConContrasena(cn, empresaId, pass)
            If cfg.Servidor = "" Then Return New ResultadoCorreoDTO With {
                .Mensaje = "Primero guarda la configuracion (falta el servidor)."}

            Dim error_ As String = Enviar(cfg, pass, para, New List(Of String)(),
                "Prueba de correo de TELTAREL — " & cfg.EmpresaNombre,
                "Este es un correo de prueba enviado desde TELTAREL." & vbCrLf & vbCrLf &
                "Si lo estás leyendo, la cuenta de salida de " & cfg.EmpresaNombre &
                " quedó bien configurada y las facturas se pueden mandar por correo." & vbCrLf & vbCrLf &
                "Servidor: " & cfg.Servidor & ":" & cfg.Puerto & " (" & cfg.Seguridad & ")", Nothing)

            ' Logged whether or not the mail went out, with the translated message from Enviar on
            ' failure.
            Bitacora.RegistrarBitacora("PRUEBA_CORREO_SALIDA", "sis_correo_salida", empresaId,
                "Para " & String.Join(", ", para) & ": " & If(error_ = "", "enviado", "fallo: " & error_))

            If error_ <> "" Then Return New ResultadoCorreoDTO With {.Mensaje = error_}
            Return New ResultadoCorreoDTO With {
                .Exito = True,
                .Mensaje = "Correo de prueba enviado a " & String.Join(", ", para) & "."}
        End Using
    End Function

    ''' <summary>
    ''' Loads a document together with its company and client in one query, or returns Nothing when
    ''' the id does not exist. The company comes from the document's branch and is 1 when the branch
    ''' is missing. Client fields come through a LEFT JOIN and default to 0 or empty text, so a
    ''' document without a client still loads.
    ''' </summary>
    Private Function LeerDocumento(cn As NpgsqlConnection, documentoId As Long) As DocumentoCorreo
        ' The folio column comes from FolioDocumento.FragmentoSql and is read with GetString, so
        ' that fragment must yield non-null text. TieneXml is true only for a non-null, non-empty
        ' cfdi_xml, and the client name prefers a non-empty razon_social.
        Using cmd As New NpgsqlCommand(
            "SELECT d.id, COALESCE(s.empresa_id, 1), " & FolioDocumento.FragmentoSql("d") & ", COALESCE(d.cfdi_uuid,''),        COALESCE(d.cfdi_estatus,''), d.total - COALESCE(d.retencion_total,0), (d.cfdi_xml IS NOT NULL AND d.cfdi_xml <> ''), COALESCE(d.cliente_id,0),        COALESCE(NULLIF(c.razon_social,''), c.nombre, ''), COALESCE(c.rfc::text,''), COALESCE(c.email,'')   FROM ven_documentos d   LEFT JOIN sis_sucursales s ON s.id = d.sucursal_id   LEFT JOIN cat_clientes c ON c.id = d.cliente_id  WHERE d.id=@id", cn)
            cmd.Parameters.AddWithValue("@id", documentoId)
            Using rd = cmd.ExecuteReader()
                If Not rd.Read() Then Return Nothing
                ' CorreoCliente is trimmed, so a whitespace-only email counts as missing in
                ' ObtenerDatosCfdi, EnviarCfdi and EnviarAutomatico.
                Return New DocumentoCorreo With {
                    .Id = rd.GetInt64(0), .EmpresaId = Convert.ToInt32(rd(1)),
                    .Folio = rd.GetString(2), .Uuid = rd.GetString(3), .Estatus = rd.GetString(4),
                    .Total = Convert.ToDecimal(rd(5)), .TieneXml = rd.GetBoolean(6),
                    .ClienteId = Convert.ToInt32(rd(7)),
                    .Cliente = rd.GetString(8), .ClienteRfc = rd.GetString(9),
                    .CorreoCliente = rd.GetString(10).Trim()}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The emisor is the sender name or, failing that, the company name. Example: folio A-15 and
    ''' emisor E give "Factura A-15 de E".
    ''' </summary>
    Private Function AsuntoPorOmision(doc As DocumentoCorreo, emisor As String) As String
        Return "Factura " & doc.Folio & " de " & emisor
    End Function

    ''' <summary>
    ''' The wording follows the saved attachment mode, so the body describes what is actually
    ''' attached. The Else branch covers ZIP_PDF and any other value. Lines are joined with CRLF for
    ''' the plain-text body Enviar sends.
    ''' </summary>
    Private Function MensajePorOmision(doc As DocumentoCorreo, emisor As String,
                                        adjuntos As String) As String
        Dim saludo = If(doc.Cliente <> "", "Estimado(a) " & doc.Cliente & ":", "Estimado(a) cliente:")
        Dim que As String
        Select Case adjuntos
            Case "SUELTOS"
                que = "Le enviamos adjuntos el PDF y el XML de su factura."
            Case "ZIP"
                que = "Le enviamos adjunto un archivo ZIP con el PDF y el XML de su factura."
            Case Else
                que = "Le enviamos adjunta su factura en PDF, y el PDF y el XML en un archivo ZIP."
        End Select
        Return saludo & vbCrLf & vbCrLf & que & vbCrLf & vbCrLf &
               "Folio: " & doc.Folio & vbCrLf &
               "Folio fiscal (UUID): " & doc.Uuid & vbCrLf &
               "Total: " & FormatoPos.MonedaConSigno(doc.Total) & vbCrLf & vbCrLf &
               "Atentamente," & vbCrLf & emisor
    End Function

    ''' Nombre limpio del archivo: las partes del CFDI unidas con guion bajo,
    ''' sin guiones bajos pegados por partes vacias.
    Private Function NombreBase(documentoId As Long) As String
        ' Builds the base file name by joining the non-empty Item4, Item3 and Item2 returned by
        ' ObtenerCfdiXml with underscores, in that order. Example: "A", "" and "B" give "A_B"; if
        ' all three are empty the name is CFDI- plus the id, such as CFDI-57. EnviarCfdi builds
        ' its attachment names with the same expression, so the names shown in the dialog match
        ' the sent ones only while both stay identical.
        Dim cfdi = FacturacionElectronicaPos.ObtenerCfdiXml(documentoId)
        Dim b = String.Join("_", {cfdi.Item4, cfdi.Item3, cfdi.Item2}.Where(Function(x) Not String.IsNullOrEmpty(x)))
        If b = "" Then b = "CFDI-" & documentoId
        Return b
    End Function

    ''' <summary>
    ''' Returns at most the 20 newest send rows for a document, newest first. Archivo is blank for
    ''' rows without stored bytes, such as the failure rows EnviarAutomatico writes, so only rows
    ''' with a name can be fetched through ObtenerArchivoEnvio.
    ''' </summary>
    Private Function Envios(cn As NpgsqlConnection, documentoId As Long) As List(Of EnvioCorreoDTO)
        Dim lista As New List(Of EnvioCorreoDTO)
        Using cmd As New NpgsqlCommand(
            "SELECT fecha, para, usuario, exito, error, id, CASE WHEN archivo IS NULL THEN '' ELSE archivo_nombre END   FROM fis_cfdi_envios_correo WHERE documento_id=@d ORDER BY fecha DESC LIMIT 20", cn)
            cmd.Parameters.AddWithValue("@d", documentoId)
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    lista.Add(New EnvioCorreoDTO With {
                        .Fecha = rd.GetDateTime(0).ToString(FormatoPos.FormatoFechaHora, CultureInfo.InvariantCulture),
                        .Para = rd.GetString(1), .Usuario = rd.GetString(2),
                        .Exito = rd.GetBoolean(3), .Motivo = rd.GetString(4),
                        .Id = rd.GetInt64(5), .Archivo = rd.GetString(6)})
                End While
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Prepares the sending dialog: document data, defaults taken from the document's own company,
    ''' recent send history and file names. Unlike EnviarCfdi, it does not throw for an unstamped
    ''' document, a cancelled one or a missing account; it reports the first of these in Aviso.
    ''' </summary>
    Public Function ObtenerDatosCfdi(documentoId As Long) As DatosCorreoCfdiDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim doc = LeerDocumento(cn, documentoId)
            If doc Is Nothing Then Throw New ArgumentException("No existe el documento " & documentoId & ".")

            Dim pass As String = ""
            ' The company id comes from the document, so a document from another branch uses that
            ' company's account.
            Dim cfg = LeerConContrasena(cn, doc.EmpresaId, pass)
            Dim emisor = If(cfg.NombreRemitente <> "", cfg.NombreRemitente, cfg.EmpresaNombre)

            Dim datos As New DatosCorreoCfdiDTO With {
                .DocumentoId = doc.Id, .Folio = doc.Folio, .Uuid = doc.Uuid, .Estatus = doc.Estatus,
                .ClienteId = doc.ClienteId, .Cliente = doc.Cliente, .CorreoCliente = doc.CorreoCliente,
                .PuedeGuardarEnFicha = doc.ClienteId > 0 AndAlso
                    Not String.Equals(doc.ClienteRfc, RfcPublicoGeneral, StringComparison.OrdinalIgnoreCase),
                .Asunto = AsuntoPorOmision(doc, emisor),
                .Mensaje = MensajePorOmision(doc, emisor, cfg.Adjuntos),
                .Adjuntos = cfg.Adjuntos,
                .CorreoConfigurado = cfg.Activo AndAlso cfg.Servidor <> "",
                .Envios = Envios(cn, documentoId)}

            Dim nombre = NombreBase(documentoId)
            datos.NombrePdf = nombre & ".pdf"
            datos.NombreXml = nombre & ".xml"
            datos.NombreZip = nombre & ".zip"

            ' Only one warning is shown, in this order of priority: no XML, then cancelled status,
            ' then no active account.
            If Not doc.TieneXml Then
                datos.Aviso = "Este documento no esta timbrado: no hay factura que mandar."
            ElseIf String.Equals(doc.Estatus, "CANCELADO", StringComparison.OrdinalIgnoreCase) Then
                datos.Aviso = "Este CFDI esta cancelado ante el SAT: mandarlo haria creer al " &
                              "cliente que es valido."
            ElseIf Not datos.CorreoConfigurado Then
                datos.Aviso = "No hay correo de salida encendido para " & cfg.EmpresaNombre &
                              ". Se configura en Sistema > Correo de salida."
            End If
            Return datos
        End Using
    End Function

    ''' <summary>
    ''' Sends a stamped, non-cancelled invoice. It validates the recipients, loads the document and
    ''' account, and builds default subject and body. It then fetches the XML and PDF, builds
    ''' attachments for the saved mode, sends, records the attempt with the zip bytes, writes the
    ''' audit log and optionally saves the address in the client record. Input errors throw
    ''' ArgumentException; a mail failure is recorded and returned as an unsuccessful result.
    ''' </summary>
    Public Function EnviarCfdi(documentoId As Long, req As EnviarCfdiCorreoRequestDTO,
                               usuarioId As Integer, login As String,
                               puedeEditarCliente As Boolean) As ResultadoCorreoDTO
        If req Is Nothing Then Throw New ArgumentException("Falta a quien mandarlo.")

        ' Both lists are parsed before the database is touched, so a bad address throws without
        ' opening a connection. An empty Cc is fine.
        Dim para = PartirDirecciones(req.Para)
        Dim cc = PartirDirecciones(req.Cc)
        If para.Count = 0 Then Throw New ArgumentException("Escribe a que correo mandar la factura.")
        ' The cap counts To and Cc together, each already de-duplicated on its own.
        If para.Count + cc.Count > MaxDestinatarios Then
            Throw New ArgumentException("Son " & (para.Count + cc.Count) &
                " destinatarios; el tope es " & MaxDestinatarios & " por envio.")
        End If

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim doc = LeerDocumento(cn, documentoId)
            If doc Is Nothing Then Throw New ArgumentException("No existe el documento " & documentoId & ".")
            If Not doc.TieneXml Then
                Throw New ArgumentException("Este documento no esta timbrado: no hay factura que mandar.")
            End If
            If String.Equals(doc.Estatus, "CANCELADO", StringComparison.OrdinalIgnoreCase) Then _
                Throw New ArgumentException("El CFDI " & doc.Folio &
                    " esta cancelado ante el SAT: no se manda como si fuera valido.")

            Dim pass As String = ""
            Dim cfg = LeerConContrasena(cn, doc.EmpresaId, pass)
            ' The same condition ObtenerDatosCfdi uses for CorreoConfigurado: the account must be
            ' switched on and must have a server.
            If Not cfg.Activo OrElse cfg.Servidor = "" Then
                Throw New ArgumentException("No hay correo de salida encendido para " &
                    cfg.EmpresaNombre & ". Se configura en Sistema > Correo de salida.")
            End If
            Dim emisor = If(cfg.NombreRemitente <> "", cfg.NombreRemitente, cfg.EmpresaNombre)

            Dim asunto = If(String.IsNullOrWhiteSpace(req.Asunto), AsuntoPorOmision(doc, emisor), req.Asunto.Trim())
            ' Cut to 300 characters to fit the asunto varchar(300) column of
            ' fis_cfdi_envios_correo. The cut text is also what is mailed.
            If asunto.Length > 300 Then asunto = asunto.Substring(0, 300)
            ' A custom body is used exactly as given, without trimming. Only a blank or
            ' whitespace-only body is replaced by the default.
            Dim mensaje = If(String.IsNullOrWhiteSpace(req.Mensaje),
                             MensajePorOmision(doc, emisor, cfg.Adjuntos), req.Mensaje)

            Dim cfdi = FacturacionElectronicaPos.ObtenerCfdiXml(documentoId)
            Dim pdf = FacturacionElectronicaPos.ObtenerCfdiPdf(documentoId)
            ' A missing PDF is tolerated, but a missing XML stops the send.
            If String.IsNullOrWhiteSpace(cfdi.Item1) Then _
                Throw New ArgumentException("No se encontro el XML del CFDI.")

            ' Same naming rule as NombreBase, so the two must change together.
            Dim nombre = String.Join("_", {cfdi.Item4, cfdi.Item3, cfdi.Item2}.Where(Function(x) Not String.IsNullOrEmpty(x)))
            If nombre = "" Then nombre = "CFDI-" & documentoId
            Dim todos As New List(Of Adjunto)
            If pdf IsNot Nothing AndAlso pdf.Length > 0 Then
                todos.Add(New Adjunto With {.Nombre = nombre & ".pdf", .Bytes = pdf,
                       .Tipo = "application/pdf"})
            End If
            todos.Add(New Adjunto With {.Nombre = nombre & ".xml",
                       .Bytes = System.Text.Encoding.UTF8.GetBytes(cfdi.Item1), .Tipo = "application/xml"})
            Dim nombreZip = nombre & ".zip"
            ' The zip is built in every mode, even SUELTOS, because its bytes are what the send
            ' record stores.
            Dim zipBytes = ArmarZip(todos)
            Dim zip As New Adjunto With {.Nombre = nombreZip, .Bytes = zipBytes, .Tipo = "application/zip"}

            Dim adjuntos As List(Of Adjunto)
            ' SUELTOS sends the PDF and XML loose, and ZIP sends only the zip. ZIP_PDF, or any
            ' other value, sends the zip plus the loose PDF. Without a PDF, ZIP_PDF sends just the
            ' zip holding the XML.
            Select Case cfg.Adjuntos
                Case "SUELTOS"
                    adjuntos = todos
                Case "ZIP"
                    adjuntos = New List(Of Adjunto) From {zip}
                Case Else
                    adjuntos = New List(Of Adjunto) From {zip}
                    adjuntos.AddRange(todos.Where(Function(a) a.Tipo = "application/pdf"))
            End Select

            ' Enviar does not throw, so the record below is written after both success and
            ' failure.
            Dim error_ = Enviar(cfg, pass, para, cc, asunto, mensaje, adjuntos)

            ' The row stores the comma-joined recipients, the possibly cut subject, the success
            ' flag, the translated error (empty on success) and the zip under its name. Envios,
            ' ObtenerArchivoEnvio and EnviarAutomatico's repeat check all read these rows.
            Using cmd As New NpgsqlCommand(
                "INSERT INTO fis_cfdi_envios_correo (documento_id, empresa_id, para, cc, asunto, usuario_id, usuario, exito, error, archivo_nombre, archivo) VALUES (@d, @e, @p, @c, @a, @u, @l, @x, @err, @an, @ar)", cn)
                cmd.Parameters.AddWithValue("@d", documentoId)
                cmd.Parameters.AddWithValue("@e", doc.EmpresaId)
                cmd.Parameters.AddWithValue("@p", String.Join(", ", para))
                cmd.Parameters.AddWithValue("@c", String.Join(", ", cc))
                cmd.Parameters.AddWithValue("@a", asunto)
                cmd.Parameters.AddWithValue("@u", If(usuarioId > 0, CType(usuarioId, Object), DBNull.Value))
                ' A null login is stored as empty text. EnviarAutomatico passes AUTOMATICO here.
                cmd.Parameters.AddWithValue("@l", If(login, ""))
                cmd.Parameters.AddWithValue("@x", error_ = "")
                cmd.Parameters.AddWithValue("@err", error_)
                cmd.Parameters.AddWithValue("@an", nombreZip)
                cmd.Parameters.Add(New NpgsqlParameter("@ar", NpgsqlTypes.NpgsqlDbType.Bytea) With {
                    .Value = zipBytes})
                cmd.ExecuteNonQuery()
            End Using

            Bitacora.RegistrarBitacora("ENVIAR_CFDI_CORREO", "ven_documentos", documentoId,
                "Folio " & doc.Folio & " UUID " & doc.Uuid & " a " & String.Join(", ", para) &
                If(cc.Count > 0, " (cc " & String.Join(", ", cc) & ")", "") &
                ": " & If(error_ = "", "enviado", "fallo: " & error_))
            ' Returning here skips saving the address to the client, so an address from a failed
            ' send is never learned.
            If error_ <> "" Then Return New ResultadoCorreoDTO With {.Mensaje = error_}

            ' El correo del cliente se aprende: si la ficha no lo tiene y el
            ' cliente no es el publico general, se guarda ahi.
            Dim guardado As String = ""
            ' All four conditions must hold: the caller asked, the document has a client, the
            ' client record has no email yet and its RFC is not RfcPublicoGeneral.
            If req.GuardarEnFicha AndAlso doc.ClienteId > 0 AndAlso doc.CorreoCliente = "" AndAlso
               Not String.Equals(doc.ClienteRfc, RfcPublicoGeneral, StringComparison.OrdinalIgnoreCase) Then
                If puedeEditarCliente Then
                    Dim campo = String.Join("; ", para)
                    ' The To addresses are stored joined by "; ", which PartirDirecciones can
                    ' split again when EnviarAutomatico reads them back. If the joined text
                    ' exceeds 160 characters, only the first address is kept. For example, three
                    ' 60-character addresses join to 184 characters, so only the first is stored.
                    If campo.Length > 160 Then campo = para(0)
                    ' The WHERE clause repeats the empty-email test inside the database, so an
                    ' email written meanwhile is not overwritten. Only an update count of 1
                    ' reports the address as saved.
                    Using cmd As New NpgsqlCommand(
                        "UPDATE cat_clientes SET email=@m WHERE id=@c AND COALESCE(email,'')=''", cn)
                        cmd.Parameters.AddWithValue("@m", campo)
                        cmd.Parameters.AddWithValue("@c", doc.ClienteId)
                        If cmd.ExecuteNonQuery() = 1 _
                            Then guardado = " El correo quedo guardado en la ficha del cliente."
                    End Using
                Else
                    guardado = " No se guardo en la ficha del cliente: no tienes permiso de " &
                               "editar clientes."
                End If
            End If

            Return New ResultadoCorreoDTO With {
                .Exito = True,
                .Mensaje = "Factura " & doc.Folio & " enviada a " & String.Join(", ", para) & "." & guardado}
        End Using
    End Function

    ''' <summary>
    ''' Mails the invoice to the client's saved address without user input. It returns a status
    ''' instead of throwing: each early exit names why nothing was sent, and any exception is
    ''' recorded as a failed send row and returned as FALLO.
    ''' </summary>
    Public Function EnviarAutomatico(documentoId As Long, usuarioId As Integer) As EnvioAutomaticoDTO
        Dim para As String = ""
        ' Defaults used by the Catch record when the failure happens before the document is read.
        ' In that case empresaId stays 1 and para stays empty.
        Dim empresaId As Integer = 1
        Try
            Using cn = Conexion.ObtenerConexion()
                cn.Open()
                Dim doc = LeerDocumento(cn, documentoId)
                ' A missing, unstamped or cancelled document returns the default NO_APLICA result,
                ' and no record is written.
                If doc Is Nothing OrElse Not doc.TieneXml OrElse
                   String.Equals(doc.Estatus, "CANCELADO", StringComparison.OrdinalIgnoreCase) _
                   Then Return New EnvioAutomaticoDTO()
                empresaId = doc.EmpresaId

                Dim pass As String = ""
                Dim cfg = LeerConContrasena(cn, doc.EmpresaId, pass)
                ' Automatic sending needs an active account with a server and the EnviarAlTimbrar
                ' switch on; otherwise the result is APAGADO.
                If Not cfg.Activo OrElse cfg.Servidor = "" OrElse Not cfg.EnviarAlTimbrar _
                    Then Return New EnvioAutomaticoDTO With {.Estado = "APAGADO"}

                ' Nunca desde una copia para pruebas: la factura no puede llegar
                ' a un cliente real por un entrenamiento mal hecho.
                Using cmd As New NpgsqlCommand(
                    "SELECT COALESCE(shobj_description((SELECT oid FROM pg_database WHERE datname=current_database()),'pg_database'),'') LIKE 'TELTAREL-COPIA%'", cn)
                    ' Compares the current database's comment, read from pg_database through
                    ' shobj_description, with the TELTAREL-COPIA prefix. A database without a
                    ' comment yields empty text, which does not match, so the send continues.
                    If CBool(cmd.ExecuteScalar()) Then Return New EnvioAutomaticoDTO With {
                        .Estado = "PRUEBA", .Mensaje = "Base de prueba (TELTAREL-COPIA): la factura no se envía al cliente."}
                End Using

                ' Si ya se mando ESTE timbrado no se repite. Solo cuentan los
                ' envios posteriores a este timbrado: si el documento se
                ' re-timbro tras un error, esos correos describen un XML que
                ' ya no existe y no pueden dejar fuera del envio al nuevo.
                Using cmd As New NpgsqlCommand(
                    "SELECT e.para FROM fis_cfdi_envios_correo e JOIN ven_documentos d ON d.id = e.documento_id WHERE e.documento_id=@d AND e.exito AND (d.cfdi_fecha_timbrado IS NULL OR e.fecha >= d.cfdi_fecha_timbrado) ORDER BY e.fecha DESC LIMIT 1", cn)
                    cmd.Parameters.AddWithValue("@d", documentoId)
                    Dim ya = cmd.ExecuteScalar()
                    ' Only successful rows dated at or after cfdi_fecha_timbrado count. When that
                    ' date is NULL, any success counts. The recipients of the newest such row are
                    ' reported back.
                    If ya IsNot Nothing AndAlso Not IsDBNull(ya) Then Return New EnvioAutomaticoDTO With {
                        .Estado = "YA_ENVIADO", .Para = ya.ToString(), .Mensaje = "La factura ya se había enviado a " & ya.ToString() & "."}
                End Using

                ' The saved email may hold several addresses joined by "; ", which EnviarCfdi
                ' splits with PartirDirecciones. An invalid one makes EnviarCfdi throw, and the
                ' Catch below handles it.
                para = doc.CorreoCliente
                If para = "" Then Return New EnvioAutomaticoDTO With {
                    .Estado = "SIN_CORREO", .Mensaje = "El cliente no tiene correo en su ficha: la factura no se envió. Captúralo y reenvía."}
            End Using

            ' The connection above is closed before this call, and EnviarCfdi opens its own.
            ' Passing False for puedeEditarCliente and leaving GuardarEnFicha false means the
            ' automatic path never edits the client record.
            Dim r = EnviarCfdi(documentoId, New EnviarCfdiCorreoRequestDTO With {.Para = para}, usuarioId, "AUTOMATICO", False)
            ' A mail failure inside EnviarCfdi has already been recorded there, so here it is only
            ' mapped to FALLO, without a second record.
            Return New EnvioAutomaticoDTO With {.Estado = If(r.Exito, "ENVIADO", "FALLO"), .Para = para, .Mensaje = r.Mensaje}
        Catch ex As Exception
            ' Falla cualquiera (correo de la ficha invalido, red caida, cfdi cancelado
            ' mientras salia...): se deja registrado y se devuelve como fallo.
            Try
                ' Written on a new connection. The row has no cc, subject or file, so Envios shows
                ' it with a blank Archivo. Any error while recording is swallowed, so the caller
                ' still receives the FALLO result.
                Using cn = Conexion.ObtenerConexion()
                    cn.Open()
                    Using cmd As New NpgsqlCommand(
                        "INSERT INTO fis_cfdi_envios_correo (documento_id, empresa_id, para, usuario_id, usuario, exito, error) VALUES (@d, @e, @p, @u, 'AUTOMATICO', FALSE, @err)", cn)
                        cmd.Parameters.AddWithValue("@d", documentoId)
                        cmd.Parameters.AddWithValue("@e", empresaId)
                        cmd.Parameters.AddWithValue("@p", para)
                        cmd.Parameters.AddWithValue("@u", If(usuarioId > 0, CType(usuarioId, Object), DBNull.Value))
                        cmd.Parameters.AddWithValue("@err", ex.Message)
                        cmd.ExecuteNonQuery()
                    End Using
                End Using
            Catch
            End Try
            Return New EnvioAutomaticoDTO With {.Estado = "FALLO", .Para = para, .Mensaje = ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Packs each attachment as one zip entry under its own file name and returns the archive
    ''' bytes.
    ''' </summary>
    Private Function ArmarZip(archivos As List(Of Adjunto)) As Byte()
        Using ms As New IO.MemoryStream()
            ' leaveOpen True keeps the MemoryStream usable after the archive is disposed. The
            ' archive writes its central directory on disposal, so ToArray has to come after this
            ' Using ends, as it does, for the bytes to hold a complete zip.
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                For Each f In archivos
                    Using entrada = zip.CreateEntry(f.Nombre, CompressionLevel.Optimal).Open()
                        entrada.Write(f.Bytes, 0, f.Bytes.Length)
                    End Using
                Next
            End Using
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' The file of a past send as ObtenerArchivoEnvio returns it. Nombre is the stored
    ''' archivo_nombre, which is the zip name.
    ''' </summary>
    Public Class ArchivoEnvioDTO
        Public Property DocumentoId As Long
        Public Property Nombre As String = ""
        Public Property Bytes As Byte()
    End Class

    ''' Lo que se guardo en el momento del envio: el archivo no se re-arma,
    ''' se entrega tal cual salio.
    Public Function ObtenerArchivoEnvio(envioId As Long) As ArchivoEnvioDTO
        ' Returns Nothing both for an unknown id and for a row without stored bytes, such as an
        ' automatic failure record.
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "SELECT documento_id, archivo_nombre, archivo FROM fis_cfdi_envios_correo WHERE id=@i AND archivo IS NOT NULL", cn)
                cmd.Parameters.AddWithValue("@i", envioId)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return Nothing
                    Return New ArchivoEnvioDTO With {
                        .DocumentoId = rd.GetInt64(0), .Nombre = rd.GetString(1),
                        .Bytes = CType(rd(2), Byte())}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Opens its own connection and returns the same 20-row history that ObtenerDatosCfdi embeds.
    ''' </summary>
    Public Function ObtenerEnvios(documentoId As Long) As List(Of EnvioCorreoDTO)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Return Envios(cn, documentoId)
        End Using
    End Function

    ''' Carta porte: va con el PDF y el XML sueltos y se manda a mano; no queda
    ''' en la lista de envios del documento.
    Public Function EnviarCartaPorte(cartaId As Long, req As EnviarCfdiCorreoRequestDTO,
                                     empresaId As Integer, login As String) As ResultadoCorreoDTO
        ' Sends a waybill's XML and optional PDF with the same recipient rules as EnviarCfdi. The
        ' account comes from the empresaId the caller passes, not from the waybill row. Only the
        ' audit log records the attempt, and a mail failure comes back as an unsuccessful result.
        If req Is Nothing Then Throw New ArgumentException("Falta a quien mandarla.")

        Dim para = PartirDirecciones(req.Para)
        Dim cc = PartirDirecciones(req.Cc)
        If para.Count = 0 Then Throw New ArgumentException("Escribe a que correo mandar la carta porte.")
        If para.Count + cc.Count > MaxDestinatarios Then
            Throw New ArgumentException("Son " & (para.Count + cc.Count) &
                " destinatarios; el tope es " & MaxDestinatarios & " por envio.")
        End If
        ' Fetched before the connection opens, so a waybill without XML throws at once.
        Dim xml = CartaPortePos.Xml(cartaId)
        If String.IsNullOrWhiteSpace(xml) Then Throw New ArgumentException(
            "Esta carta porte no esta timbrada: no hay XML que mandar.")
        Dim pdf = CartaPortePos.Pdf(cartaId)

        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' If no waybill row matches, folio and uuid stay empty and the file name falls back to
            ' the waybill id, for example CartaPorte-42.
            Dim folio As String = "", uuid As String = ""
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(serie,'')||COALESCE(folio,''), COALESCE(uuid::text,'') FROM log_cartas_porte WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", cartaId)
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then folio = rd.GetString(0) : uuid = rd.GetString(1)
                End Using
            End Using
            Dim pass As String = ""
            Dim cfg = LeerConContrasena(cn, empresaId, pass)
            If Not cfg.Activo OrElse cfg.Servidor = "" Then
                Throw New ArgumentException("No hay correo de salida encendido para " & cfg.EmpresaNombre &
                    ". Se configura en Sistema > Correo de salida.")
            End If
            Dim emisor = If(cfg.NombreRemitente <> "", cfg.NombreRemitente, cfg.EmpresaNombre)

            Dim nombre = "CartaPorte-" & If(folio <> "", folio, cartaId.ToString())
            ' Si esta carta sustituye a una cancelada, el correo lo anuncia: asi
            ' el cliente descarta la vieja y no factura dos veces el mismo flete.
            Dim sustituye As String = ""
            ' Any error from CartaPortePos.Detalle is ignored, and the mail goes out as a plain
            ' waybill without the replacement notice.
            Try
                Dim det = CartaPortePos.Detalle(cartaId)
                If det IsNot Nothing AndAlso det.SustituyeId > 0 _
                    Then sustituye = det.SustituyeFolio & "|" & det.SustituyeUuid
            Catch
            End Try
            ' The replaced folio and UUID travel through one "folio|uuid" string and are split
            ' back here. Both stay empty when nothing is replaced.
            Dim folioSustituida As String = If(sustituye = "", "", sustituye.Split("|"c)(0))
            Dim uuidSustituida As String = If(sustituye = "", "", sustituye.Split("|"c)(1))
            ' The default subject carries the folio and, for a replacement, the replaced folio. A
            ' custom subject is only trimmed.
            Dim asunto = If(String.IsNullOrWhiteSpace(req.Asunto),
                "Carta porte " & folio & " de " & emisor & If(sustituye <> "", " (sustituye a la " & folioSustituida & ")", ""),
                req.Asunto.Trim())
            ' The default body names the folio and UUID and adds the replacement notice when there
            ' is one; its lines are joined with LF only. A custom body is used untouched.
            Dim mensaje = If(String.IsNullOrWhiteSpace(req.Mensaje),
                "Adjuntamos la carta porte " & folio & " (UUID " & uuid & ")." &
                If(sustituye <> "",
                   vbLf & vbLf & "Esta carta porte SUSTITUYE a la " & folioSustituida & " (UUID " & uuidSustituida &
                   "), que se cancelo ante el SAT por un error en sus impuestos. Por favor descarten la anterior y " &
                   "conserven esta.", "") &
                vbLf & vbLf & emisor, req.Mensaje)

            ' Ignores the saved Adjuntos mode: the PDF when present, then the XML, and never a
            ' zip.
            Dim adjuntos As New List(Of Adjunto)
            If pdf IsNot Nothing AndAlso pdf.Length > 0 Then
                adjuntos.Add(New Adjunto With {.Nombre = nombre & ".pdf",
                    .Bytes = pdf, .Tipo = "application/pdf"})
            End If
            adjuntos.Add(New Adjunto With {.Nombre = nombre & ".xml",
                .Bytes = System.Text.Encoding.UTF8.GetBytes(xml), .Tipo = "application/xml"})

            Dim error_ = Enviar(cfg, pass, para, cc, asunto, mensaje, adjuntos)
            ' Logged under log_cartas_porte with the waybill id whether or not the send worked,
            ' including the translated error on failure.
            Bitacora.RegistrarBitacora("ENVIAR_CARTA_PORTE_CORREO", "log_cartas_porte", cartaId,
                "Carta porte " & folio & " UUID " & uuid & " a " & String.Join(", ", para) & ": " &
                If(error_ = "", "enviada", "fallo: " & error_))
            If error_ <> "" Then Return New ResultadoCorreoDTO With {.Mensaje = error_}
            Return New ResultadoCorreoDTO With {.Exito = True,
                .Mensaje = "Carta porte " & folio & " enviada a " & String.Join(", ", para) & "."}
        End Using
    End Function

End Module
