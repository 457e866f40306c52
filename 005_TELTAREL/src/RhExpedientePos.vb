' Keeps an employee's digital document file in PostgreSQL through Npgsql: a catalog of document
' types, the extra types each job position requires, each employee's delivered documents with
' their file bytes, and alert listings built from those tables. A document is required for an
' employee when its type is obligatorio or when a rh_puesto_documento_requisito row links the type
' to the employee's position. The read queries apply that rule themselves and look only at active
' types and active documents. Soft deletes via the activo flag therefore drop rows from every view
' without losing them. Files arrive as base64 text, are capped at 10 × 1024 × 1024 bytes, and are
' stored with their size and a SHA-256 hex digest.
Imports System.IO
Imports System.Security.Cryptography
Imports Npgsql

''' <summary>Expediente digital: tipos de documento, requisitos por puesto, documentos del empleado y sus alertas.
'''  Los archivos se guardan en la base (PDF, escaneados en blanco y negro).</summary>
Public Module RhExpedientePos

    ''' <summary>Catalogo de tipos de documento. Si soloActivos es false devuelve todos.</summary>
    Public Function ObtenerDocumentoTipos(soloActivos As Boolean) As DataTable
        ' Each call opens and disposes its own connection, so the returned table is detached and
        ' the caller can keep it.
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using da = New NpgsqlDataAdapter("
SELECT id, clave, nombre,
       CASE WHEN obligatorio THEN 'Si' ELSE 'No' END AS obligatorio_texto,
       CASE WHEN vence THEN 'Si' ELSE 'No' END AS vence_texto,
       dias_alerta, obligatorio, vence, activo,
       (SELECT COUNT(*) FROM rh_puesto_documento_requisito r WHERE r.documento_tipo_id = t.id) AS puestos,
       (SELECT COUNT(*) FROM rh_empleado_documentos d WHERE d.documento_tipo_id = t.id AND d.activo) AS entregados
FROM rh_documento_tipos t
WHERE (@todos OR activo)
ORDER BY obligatorio DESC, nombre", cn)
                da.SelectCommand.Parameters.AddWithValue("@todos", Not soloActivos)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Crea o actualiza un tipo de documento.</summary>
    Public Function GuardarDocumentoTipo(d As RhDocumentoTipoDTO) As Integer
        ' Validation happens before any connection is opened, so bad input never touches the
        ' database.
        If String.IsNullOrWhiteSpace(d.Clave) Then Throw New InvalidOperationException("La clave es obligatoria.")
        If String.IsNullOrWhiteSpace(d.Nombre) Then Throw New InvalidOperationException("El nombre es obligatorio.")
        If d.DiasAlerta < 1 OrElse d.DiasAlerta > 365 Then Throw New InvalidOperationException("Los dias de aviso van de 1 a 365.")
        ' The key is stored trimmed and in upper case, so " ine " and "INE" count as the same key
        ' in the duplicate check below.
        Dim clave = d.Clave.Trim().ToUpperInvariant()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Excluding the row's own id lets an update keep its key. For a new type d.Id is not
            ' positive, so every row with a different id is compared.
            Using dup = New NpgsqlCommand("SELECT COUNT(*) FROM rh_documento_tipos WHERE clave=@c AND id<>@id", cn)
                dup.Parameters.AddWithValue("@c", clave)
                dup.Parameters.AddWithValue("@id", d.Id)
                If Convert.ToInt32(dup.ExecuteScalar()) > 0 Then
                    Throw New InvalidOperationException("Ya existe un tipo de documento con la clave " & clave & ".")
                End If
            End Using
            ' A positive Id means update; anything else inserts and returns the id that PostgreSQL
            ' generated through RETURNING.
            If d.Id > 0 Then
                Using cmd = New NpgsqlCommand("
UPDATE rh_documento_tipos SET clave=@c, nombre=@n, obligatorio=@o, vence=@v,
       dias_alerta=@dias, activo=@a, updated_at=CURRENT_TIMESTAMP
WHERE id=@id", cn)
                    AgregarParametrosTipo(cmd, d, clave)
                    cmd.Parameters.AddWithValue("@id", d.Id)
                    cmd.ExecuteNonQuery()
                End Using
                ' The id passed in is returned unchanged; the UPDATE's affected-row count is not
                ' checked.
                Return d.Id
            Else
                Using cmd = New NpgsqlCommand("
INSERT INTO rh_documento_tipos (clave, nombre, obligatorio, vence, dias_alerta, activo)
VALUES (@c, @n, @o, @v, @dias, @a) RETURNING id", cn)
                    AgregarParametrosTipo(cmd, d, clave)
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End If
        End Using
    End Function

    Private Sub AgregarParametrosTipo(cmd As NpgsqlCommand, d As RhDocumentoTipoDTO, clave As String)
        cmd.Parameters.AddWithValue("@c", clave)
        cmd.Parameters.AddWithValue("@n", d.Nombre.Trim())
        cmd.Parameters.AddWithValue("@o", d.Obligatorio)
        cmd.Parameters.AddWithValue("@v", d.Vence)
        cmd.Parameters.AddWithValue("@dias", d.DiasAlerta)
        cmd.Parameters.AddWithValue("@a", d.Activo)
    End Sub

    ''' <summary>
    ''' Only the flag changes. Turning a type off removes it from the expediente, the position
    ''' requirements and the alert listings, because they all filter on t.activo.
    ''' </summary>
    Public Sub CambiarActivoDocumentoTipo(id As Integer, activo As Boolean)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd = New NpgsqlCommand("UPDATE rh_documento_tipos SET activo=@a, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@a", activo)
                cmd.Parameters.AddWithValue("@id", id)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Carga los tipos base la primera vez. No duplica si ya existen.</summary>
    Public Sub SembrarDocumentoTiposBase()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The overload that takes a connection does the work, so a caller that already holds
            ' an open connection can seed without opening a second one.
            SembrarDocumentoTiposBase(cn)
        End Using
    End Sub

    Public Sub SembrarDocumentoTiposBase(cn As NpgsqlConnection)
        ' Tuple items are clave, nombre, obligatorio and vence, in that order. Seven entries are
        ' mandatory for everyone; the rest are optional and depend on the position.
        Dim base = New Tuple(Of String, String, Boolean, Boolean)() {
            Tuple.Create("INE", "Identificacion oficial (INE)", True, True),
            Tuple.Create("CURP", "CURP", True, False),
            Tuple.Create("RFC", "Constancia de situacion fiscal (RFC)", True, False),
            Tuple.Create("NSS", "Numero de seguridad social", True, False),
            Tuple.Create("ACTA_NAC", "Acta de nacimiento", True, False),
            Tuple.Create("COMP_DOM", "Comprobante de domicilio", True, True),
            Tuple.Create("CONTRATO", "Contrato de trabajo firmado", True, False),
            Tuple.Create("CUENTA_BANCO", "Estado de cuenta o CLABE", False, False),
            Tuple.Create("TITULO", "Titulo o certificado de estudios", False, False),
            Tuple.Create("LICENCIA", "Licencia de manejo", False, True),
            Tuple.Create("EXAMEN_MEDICO", "Examen medico", False, True)}
        For Each t In base
            ' ON CONFLICT (clave) DO NOTHING needs a unique constraint or index on clave in
            ' PostgreSQL. Existing rows, including ones edited later, are left untouched, which is
            ' why the method can be called again safely.
            Using cmd = New NpgsqlCommand("
INSERT INTO rh_documento_tipos (clave, nombre, obligatorio, vence, dias_alerta, activo)
VALUES (@c, @n, @o, @v, 30, true) ON CONFLICT (clave) DO NOTHING", cn)
                cmd.Parameters.AddWithValue("@c", t.Item1)
                cmd.Parameters.AddWithValue("@n", t.Item2)
                cmd.Parameters.AddWithValue("@o", t.Item3)
                cmd.Parameters.AddWithValue("@v", t.Item4)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>Tipos de documento que un puesto requiere. Los obligatorios para todos se marcan como '(para todos)'.</summary>
    Public Function ObtenerRequisitosDePuesto(puestoId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The position filter sits inside the LEFT JOIN condition rather than in the WHERE, so
            ' every active type appears; r.id is NULL for types this position does not require.
            Using da = New NpgsqlDataAdapter("
SELECT t.id AS documento_tipo_id, t.clave, t.nombre,
       t.obligatorio AS para_todos,
       (r.id IS NOT NULL) AS requerido,
       CASE WHEN t.obligatorio THEN '(para todos)'
            WHEN r.id IS NOT NULL THEN 'Si'
            ELSE 'No' END AS requerido_texto
FROM rh_documento_tipos t
LEFT JOIN rh_puesto_documento_requisito r ON r.documento_tipo_id = t.id AND r.puesto_id = @p
WHERE t.activo
ORDER BY t.obligatorio DESC, t.nombre", cn)
                da.SelectCommand.Parameters.AddWithValue("@p", puestoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Marca o desmarca que un puesto requiere un documento.</summary>
    Public Sub FijarRequisitoPuesto(puestoId As Integer, documentoTipoId As Integer, requerido As Boolean)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Types that are obligatorio are already required for everyone through t.obligatorio
            ' in the other queries, so a per-position row for them is refused.
            Using chk = New NpgsqlCommand("SELECT obligatorio FROM rh_documento_tipos WHERE id=@t", cn)
                chk.Parameters.AddWithValue("@t", documentoTipoId)
                Dim ob = chk.ExecuteScalar()
                ' When the id does not exist, ExecuteScalar returns Nothing, and the method
                ' continues to the insert or delete.
                If ob IsNot Nothing AndAlso Not IsDBNull(ob) AndAlso Convert.ToBoolean(ob) Then
                    Throw New InvalidOperationException("Ese documento ya es obligatorio para todos los puestos; no se configura por puesto.")
                End If
            End Using
            If requerido Then
                ' Marking twice is harmless because ON CONFLICT on the (puesto_id,
                ' documento_tipo_id) pair ignores the repeat; unmarking a pair that has no row
                ' deletes nothing.
                Using cmd = New NpgsqlCommand("
INSERT INTO rh_puesto_documento_requisito (puesto_id, documento_tipo_id)
VALUES (@p, @t) ON CONFLICT (puesto_id, documento_tipo_id) DO NOTHING", cn)
                    cmd.Parameters.AddWithValue("@p", puestoId)
                    cmd.Parameters.AddWithValue("@t", documentoTipoId)
                    cmd.ExecuteNonQuery()
                End Using
            Else
                Using cmd = New NpgsqlCommand("DELETE FROM rh_puesto_documento_requisito WHERE puesto_id=@p AND documento_tipo_id=@t", cn)
                    cmd.Parameters.AddWithValue("@p", puestoId)
                    cmd.Parameters.AddWithValue("@t", documentoTipoId)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Using
    End Sub

    ''' <summary>Expediente de un empleado: una fila por cada documento requerido, entregado o no.</summary>
    Public Function ObtenerExpediente(empleadoId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' One row per active type, whether or not it was delivered. The CASE is evaluated top
            ' to bottom, so the first matching rule wins: a missing required type is FALTA, a
            ' missing optional one is Sin entregar, and Rechazado outranks any date check.
            Using da = New NpgsqlDataAdapter("
SELECT d.id AS documento_id, t.id AS documento_tipo_id, t.clave, t.nombre AS documento,
       CASE WHEN t.obligatorio OR r.id IS NOT NULL THEN 'Si' ELSE 'No' END AS requerido_texto,
       CASE
         WHEN d.id IS NULL AND (t.obligatorio OR r.id IS NOT NULL) THEN 'FALTA'
         WHEN d.id IS NULL THEN 'Sin entregar'
         WHEN d.estado = 'RECHAZADO' THEN 'Rechazado'
         WHEN t.vence AND d.fecha_vencimiento IS NOT NULL AND d.fecha_vencimiento < CURRENT_DATE THEN 'VENCIDO'
         WHEN t.vence AND d.fecha_vencimiento IS NOT NULL
              AND d.fecha_vencimiento <= CURRENT_DATE + (t.dias_alerta || ' days')::interval THEN 'Por vencer'
         WHEN d.estado = 'VALIDADO' THEN 'Validado'
         ELSE 'Pendiente de validar' END AS situacion,
       TO_CHAR(d.fecha_emision, 'DD/MM/YYYY') AS emision,
       TO_CHAR(d.fecha_vencimiento, 'DD/MM/YYYY') AS vencimiento,
       d.fecha_emision, d.fecha_vencimiento, d.estado, d.observaciones,
       COALESCE(d.archivo_nombre, '') AS archivo,
       CASE WHEN d.id IS NULL THEN ''
            WHEN d.archivo_blob IS NOT NULL THEN 'En la base'
            WHEN COALESCE(d.archivo_ruta, '') <> '' THEN 'Solo ruta'
            ELSE 'Sin archivo' END AS archivo_en,
       (d.archivo_blob IS NOT NULL) AS tiene_archivo
FROM rh_documento_tipos t
LEFT JOIN rh_empleado_documentos d ON d.documento_tipo_id = t.id AND d.empleado_id = @emp AND d.activo
LEFT JOIN rh_puesto_documento_requisito r ON r.documento_tipo_id = t.id
     AND r.puesto_id = (SELECT puesto_id FROM nom_empleados WHERE id = @emp)
WHERE t.activo
ORDER BY (t.obligatorio OR r.id IS NOT NULL) DESC, t.nombre", cn)
                da.SelectCommand.Parameters.AddWithValue("@emp", empleadoId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Guarda o actualiza un documento del empleado. El archivo (PDF o escaneado) se guarda en la base.
    ''' Si archivo trae contenido se reemplaza el que hubiera; si no, se conserva el existente.</summary>
    Public Function GuardarDocumento(d As RhEmpleadoDocumentoDTO, archivo As RhArchivoDTO,
                                     usuarioId As Integer, usuario As String) As Integer
        If d.EmpleadoId <= 0 Then Throw New InvalidOperationException("Elige el empleado.")
        If d.DocumentoTipoId <= 0 Then Throw New InvalidOperationException("Elige el tipo de documento.")
        ' Nota: se permite capturar documentos ya vencidos.
        If d.FechaEmision.HasValue AndAlso d.FechaVencimiento.HasValue AndAlso
           d.FechaVencimiento.Value < d.FechaEmision.Value Then
            Throw New InvalidOperationException("El vencimiento no puede ser anterior a la emision.")
        End If
        Dim datos As Byte() = Nothing
        If archivo IsNot Nothing AndAlso Not String.IsNullOrEmpty(archivo.ContenidoBase64) Then
            ' Convert.FromBase64String throws FormatException on text that is not valid base64.
            ' The size limit is checked on the decoded bytes, not on the base64 text.
            datos = Convert.FromBase64String(archivo.ContenidoBase64)
            ' 10485760 is 10 × 1024 × 1024 bytes. A larger file is refused before any connection
            ' is opened.
            If datos.Length > 10485760 Then
                Throw New InvalidOperationException("El archivo pasa de 10 MB. Escanea en menor resolucion o subelo en blanco y negro.")
            End If
        End If
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            If d.Id > 0 Then
                ' The file columns are appended only when new bytes were sent. Without them the
                ' UPDATE leaves archivo_blob, archivo_nombre, archivo_bytes and hash_sha256 as
                ' they were, which keeps the existing file.
                Dim sql As String = "
UPDATE rh_empleado_documentos SET fecha_emision=@fe, fecha_vencimiento=@fv, estado=@est,
       observaciones=@obs, usuario_id=@uid, usuario=@usr, updated_at=CURRENT_TIMESTAMP" &
                    If(datos Is Nothing, "", ", archivo_blob=@blob, archivo_nombre=@nom, archivo_bytes=@bytes, hash_sha256=@hash") &
                    "
WHERE id=@id"
                Using cmd = New NpgsqlCommand(sql, cn)
                    AgregarParametrosDocumento(cmd, d, archivo, datos, usuarioId, usuario)
                    cmd.Parameters.AddWithValue("@id", d.Id)
                    cmd.ExecuteNonQuery()
                End Using
                Return d.Id
            Else
                Using cmd = New NpgsqlCommand("
INSERT INTO rh_empleado_documentos
  (empleado_id, documento_tipo_id, fecha_emision, fecha_vencimiento, estado, observaciones,
   archivo_blob, archivo_nombre, archivo_bytes, hash_sha256, usuario_id, usuario)
VALUES (@emp, @tipo, @fe, @fv, @est, @obs, @blob, @nom, @bytes, @hash, @uid, @usr)
RETURNING id", cn)
                    cmd.Parameters.AddWithValue("@emp", d.EmpleadoId)
                    cmd.Parameters.AddWithValue("@tipo", d.DocumentoTipoId)
                    ' incluirArchivoSiempre = True is needed because the INSERT always names
                    ' @blob, @nom, @bytes and @hash; with no file they are bound as NULL.
                    AgregarParametrosDocumento(cmd, d, archivo, datos, usuarioId, usuario, True)
                    Return Convert.ToInt32(cmd.ExecuteScalar())
                End Using
            End If
        End Using
    End Function

    Private Sub AgregarParametrosDocumento(cmd As NpgsqlCommand, d As RhEmpleadoDocumentoDTO,
                                           archivo As RhArchivoDTO, datos As Byte(),
                                           usuarioId As Integer, usuario As String,
                                           Optional incluirArchivoSiempre As Boolean = False)
        ' Dates without a value are sent as DBNull so the columns store NULL rather than a default
        ' date.
        cmd.Parameters.AddWithValue("@fe", If(d.FechaEmision.HasValue, CType(d.FechaEmision.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@fv", If(d.FechaVencimiento.HasValue, CType(d.FechaVencimiento.Value, Object), DBNull.Value))
        ' A blank estado is stored as PENDIENTE. ObtenerExpediente shows such a document as
        ' Pendiente de validar unless a date rule matches first.
        cmd.Parameters.AddWithValue("@est", If(String.IsNullOrWhiteSpace(d.Estado), "PENDIENTE", d.Estado))
        cmd.Parameters.AddWithValue("@obs", If(Not String.IsNullOrWhiteSpace(d.Observaciones), CType(d.Observaciones.Trim(), Object), DBNull.Value))
        ' usuarioId zero or negative, and a blank usuario, are stored as NULL.
        cmd.Parameters.AddWithValue("@uid", If(usuarioId > 0, CType(usuarioId, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@usr", If(Not String.IsNullOrWhiteSpace(usuario), CType(usuario, Object), DBNull.Value))
        ' The file parameters are added only when the SQL will reference them, which matches the
        ' conditional text built in GuardarDocumento.
        If datos IsNot Nothing OrElse incluirArchivoSiempre Then
            cmd.Parameters.AddWithValue("@blob", If(datos Is Nothing, CType(DBNull.Value, Object), datos))
            ' A file with no name is stored with a NULL archivo_nombre; ObtenerArchivo later
            ' reports such a file as documento.pdf.
            cmd.Parameters.AddWithValue("@nom", If(datos Is Nothing OrElse archivo.Nombre Is Nothing, CType(DBNull.Value, Object), archivo.Nombre))
            cmd.Parameters.AddWithValue("@bytes", If(datos IsNot Nothing, CType(datos.Length, Object), DBNull.Value))
            cmd.Parameters.AddWithValue("@hash", If(datos Is Nothing, CType(DBNull.Value, Object), HashDe(datos)))
        End If
    End Sub

    Private Function HashDe(datos As Byte()) As String
        Using sha = SHA256.Create()
            ' The 32-byte digest becomes 64 lowercase hex characters: BitConverter gives pairs
            ' like "A3-0F", and removing the dashes and lowering the case yields "a30f".
            Return BitConverter.ToString(sha.ComputeHash(datos)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>Archivo de un documento, los bytes en base64. Nothing si no tiene.</summary>
    Public Function ObtenerArchivo(documentoId As Integer) As RhArchivoDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The COALESCE supplies a file name when none was stored. Column positions 0, 1 and 2
            ' are read by index below.
            Using cmd = New NpgsqlCommand("SELECT archivo_blob, COALESCE(archivo_nombre,'documento.pdf'), hash_sha256 FROM rh_empleado_documentos WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                Using dr = cmd.ExecuteReader()
                    ' Returns Nothing both when the id does not exist and when the document has no
                    ' bytes in the database, including documents that have only a path.
                    If Not dr.Read() OrElse dr.IsDBNull(0) Then Return Nothing
                    Dim bytes As Byte() = CType(dr(0), Byte())
                    Return New RhArchivoDTO() With {
                        .Nombre = dr.GetString(1),
                        .ContenidoBase64 = Convert.ToBase64String(bytes),
                        .Bytes = bytes.Length,
                        .HashSha256 = If(dr.IsDBNull(2), "", dr.GetString(2))}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Baja logica del documento: queda el rastro (quien, cuando y por que) y desaparece de las alertas.</summary>
    Public Sub DarDeBajaDocumento(documentoId As Integer, motivo As String, usuario As String)
        ' A reason is mandatory because it is stored alongside the user and the time as the record
        ' of the deactivation.
        If String.IsNullOrWhiteSpace(motivo) Then Throw New InvalidOperationException("Escribe por que se da de baja el documento.")
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd = New NpgsqlCommand("
UPDATE rh_empleado_documentos
SET activo=false, baja_motivo=@m, baja_usuario=@u, baja_at=CURRENT_TIMESTAMP
WHERE id=@id AND activo", cn)
                cmd.Parameters.AddWithValue("@m", motivo.Trim())
                cmd.Parameters.AddWithValue("@u", If(Not String.IsNullOrWhiteSpace(usuario), CType(usuario, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@id", documentoId)
                ' The affected-row count separates a real deactivation from a repeat call; once
                ' inactive, the document no longer joins in the expediente, the alerts or the
                ' entregados count.
                If cmd.ExecuteNonQuery() = 0 Then Throw New InvalidOperationException("El documento ya estaba dado de baja.")
            End Using
        End Using
    End Sub

    ''' <summary>Documentos faltantes, vencidos o por vencer de los empleados activos, respetando el acceso multi-sucursal.</summary>
    Public Function ObtenerDocumentosPorVencer(sucursalId As Integer, diasHorizonte As Integer, incluirFaltantes As Boolean) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The CTE pairs every active employee with every active type and keeps only the pairs
            ' that are required, by obligatorio or by the employee's position.
            Using da = New NpgsqlDataAdapter("
WITH requeridos AS (
    SELECT e.id AS empleado_id, e.numero_empleado, e.nombre, e.apellido, e.sucursal_id, t.id AS documento_tipo_id,
           t.nombre AS documento, t.vence, t.dias_alerta
    FROM nom_empleados e
    JOIN rh_documento_tipos t ON t.activo
    LEFT JOIN rh_puesto_documento_requisito r ON r.documento_tipo_id = t.id AND r.puesto_id = e.puesto_id
    WHERE e.activo AND (@suc = 0 OR e.sucursal_id = @suc)" & Sesion.FragmentoFiltroSucursales("e.sucursal_id") & "
      AND (t.obligatorio OR r.id IS NOT NULL)
)
SELECT q.empleado_id, q.numero_empleado,
       TRIM(q.nombre || ' ' || COALESCE(q.apellido,'')) AS empleado,
       COALESCE(s.nombre,'') AS sucursal, q.documento,
       CASE
         WHEN d.id IS NULL THEN 'FALTA'
         WHEN d.fecha_vencimiento < CURRENT_DATE THEN 'VENCIDO'
         ELSE 'Por vencer' END AS situacion,
       TO_CHAR(d.fecha_vencimiento, 'DD/MM/YYYY') AS vencimiento,
       CASE WHEN d.fecha_vencimiento IS NULL THEN NULL
            ELSE (d.fecha_vencimiento - CURRENT_DATE) END AS dias
FROM requeridos q
LEFT JOIN sis_sucursales s ON s.id = q.sucursal_id
LEFT JOIN rh_empleado_documentos d ON d.empleado_id = q.empleado_id
     AND d.documento_tipo_id = q.documento_tipo_id AND d.activo
WHERE (d.id IS NULL AND @faltantes)
   OR (d.id IS NOT NULL AND q.vence AND d.fecha_vencimiento IS NOT NULL
       AND d.fecha_vencimiento <= CURRENT_DATE + (@dias || ' days')::interval)
ORDER BY CASE WHEN d.id IS NULL THEN 0
              WHEN d.fecha_vencimiento < CURRENT_DATE THEN 1 ELSE 2 END,
         d.fecha_vencimiento NULLS FIRST, empleado", cn)
                da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId)
                ' A horizon of zero or less becomes 30 days.
                da.SelectCommand.Parameters.AddWithValue("@dias", If(diasHorizonte <= 0, 30, diasHorizonte))
                da.SelectCommand.Parameters.AddWithValue("@faltantes", incluirFaltantes)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Empleados activos para escoger en el expediente, respetando el acceso multi-sucursal.</summary>
    Public Function ObtenerEmpleadosParaExpediente(sucursalId As Integer) As DataTable
        Dim dt As New DataTable()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' The label joins number, name and surname. A missing number yields a leading " - ",
            ' which TRIM only partly removes because it strips spaces and not the dash.
            Using da = New NpgsqlDataAdapter("
SELECT e.id, TRIM(COALESCE(e.numero_empleado,'') || ' - ' || e.nombre || ' ' || COALESCE(e.apellido,'')) AS empleado,
       COALESCE(p.descripcion,'') AS puesto, e.puesto_id
FROM nom_empleados e
LEFT JOIN nom_puestos p ON p.id = e.puesto_id
WHERE e.activo AND (@suc = 0 OR e.sucursal_id = @suc)" & Sesion.FragmentoFiltroSucursales("e.sucursal_id") & "
ORDER BY e.nombre, e.apellido", cn)
                da.SelectCommand.Parameters.AddWithValue("@suc", sucursalId)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Pasa a la base los archivos que se subieron solo por ruta.</summary>
    Public Function PasarArchivosABase(usuarioId As Integer, usuario As String) As RhPasarABaseResultadoDTO
        Dim r As New RhPasarABaseResultadoDTO()
        Dim pendientes As New List(Of Tuple(Of Integer, String))()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Candidates are active documents that have a path but no bytes, the ones
            ' ObtenerExpediente marks as Solo ruta.
            Using cmd = New NpgsqlCommand("
SELECT id, archivo_ruta FROM rh_empleado_documentos
WHERE archivo_blob IS NULL AND COALESCE(archivo_ruta,'') <> '' AND activo", cn)
                ' All ids are read and the reader is closed before any update runs, because one
                ' Npgsql connection cannot execute another command while a reader is still open.
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        pendientes.Add(Tuple.Create(dr.GetInt32(0), dr.GetString(1)))
                    End While
                End Using
            End Using
            ' Pendientes counts every candidate, while each file lands in exactly one of Pasados,
            ' NoEncontrados or FueraDeTamano.
            r.Pendientes = pendientes.Count
            For Each p In pendientes
                Dim ruta = p.Item2
                ' Each file has its own Try, so one unreadable path or failed update is recorded
                ' with its message and the loop moves on to the next.
                Try
                    If Not File.Exists(ruta) Then
                        r.NoEncontrados.Add(ruta)
                        Continue For
                    End If
                    Dim fi As New FileInfo(ruta)
                    ' Empty files and files over 10 × 1024 × 1024 bytes are skipped. The size is
                    ' reported in MB to one decimal, so 12582912 bytes shows as 12 MB.
                    If fi.Length = 0 OrElse fi.Length > 10485760L Then
                        r.FueraDeTamano.Add(ruta & "  (" & Math.Round(fi.Length / 1024.0 / 1024.0, 1) & " MB)")
                        Continue For
                    End If
                    Dim datos = File.ReadAllBytes(ruta)
                    ' archivo_blob IS NULL in the WHERE keeps this from overwriting bytes that
                    ' were stored after the candidate list was read. archivo_ruta itself is left
                    ' unchanged.
                    Using upd = New NpgsqlCommand("
UPDATE rh_empleado_documentos SET archivo_blob=@blob, archivo_nombre=@nom, archivo_bytes=@bytes, hash_sha256=@hash,
       usuario_id=@uid, usuario=@usr, updated_at=CURRENT_TIMESTAMP WHERE id=@id AND archivo_blob IS NULL", cn)
                        upd.Parameters.AddWithValue("@blob", datos)
                        ' The stored name is the last segment of the path, so a path ending in
                        ' \docs\ine.pdf stores ine.pdf.
                        upd.Parameters.AddWithValue("@nom", Path.GetFileName(ruta))
                        upd.Parameters.AddWithValue("@bytes", datos.Length)
                        upd.Parameters.AddWithValue("@hash", HashDe(datos))
                        upd.Parameters.AddWithValue("@uid", If(usuarioId > 0, CType(usuarioId, Object), DBNull.Value))
                        upd.Parameters.AddWithValue("@usr", If(Not String.IsNullOrWhiteSpace(usuario), CType(usuario, Object), DBNull.Value))
                        upd.Parameters.AddWithValue("@id", p.Item1)
                        upd.ExecuteNonQuery()
                    End Using
                    ' The counter increases once the UPDATE runs, whatever number of rows it
                    ' affected.
                    r.Pasados += 1
                Catch ex As Exception
                    r.NoEncontrados.Add(ruta & "  (" & ex.Message & ")")
                End Try
            Next
        End Using
        Return r
    End Function

End Module
