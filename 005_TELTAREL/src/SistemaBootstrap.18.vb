Imports System.Security.Cryptography
Imports System.Text
Imports Npgsql
Imports Serilog

Partial Public Module SistemaBootstrap

    ' ============================================================
    '  NÚCLEO PROPIO DE TELEGRAM
    ' ============================================================
    'Asegura las tablas de Telegram en instalaciones ya existentes. Todo es
    'idempotente y con CREATE ... IF NOT EXISTS, asi que se puede correr en
    'cada arranque sin riesgo.

    Private Sub AsegurarEstructuraTelegram(cn As NpgsqlConnection)
        ' Ejecutar logs and swallows each failing statement, so this Catch mostly sees failures of
        ' the table-existence check, which runs outside Ejecutar's own Try.
        Try
            ' Ejecutar skips any CREATE TABLE whose table already exists, so editing the columns
            ' here reaches only new installations; an existing table needs its own ALTER TABLE.
            Ejecutar(cn, "CREATE TABLE IF NOT EXISTS tel_config (
  empresa_id int NOT NULL,
  habilitado boolean NOT NULL DEFAULT FALSE,
  token text DEFAULT NULL,
  bot_usuario varchar(80) NOT NULL DEFAULT '',
  ultimo_update bigint NOT NULL DEFAULT 0,
  actualizado timestamp NULL DEFAULT NULL,
  PRIMARY KEY (empresa_id)
);")
            Ejecutar(cn, "CREATE TABLE IF NOT EXISTS tel_destinos (
  id serial NOT NULL,
  empresa_id int NOT NULL,
  nombre varchar(120) NOT NULL DEFAULT '',
  chat_id varchar(40) NOT NULL DEFAULT '',
  tipo varchar(20) NOT NULL DEFAULT '',
  codigo_enganche varchar(12) NOT NULL DEFAULT '',
  enganchado timestamp NULL DEFAULT NULL,
  activo boolean NOT NULL DEFAULT TRUE,
  creado timestamp NOT NULL DEFAULT NOW(),
  PRIMARY KEY (id)
);")
            Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_tel_destinos_empresa ON tel_destinos (empresa_id)")
            ' The index is partial, so any number of destinations can share an empty code, but two
            ' non-empty codes can never repeat.
            Ejecutar(cn, "CREATE UNIQUE INDEX IF NOT EXISTS ux_tel_destinos_codigo ON tel_destinos (codigo_enganche) WHERE codigo_enganche <> ''")
            Ejecutar(cn, "CREATE TABLE IF NOT EXISTS tel_destino_eventos (
  destino_id int NOT NULL,
  evento_codigo varchar(60) NOT NULL,
  umbral numeric(14,2) NOT NULL DEFAULT 0,
  activo boolean NOT NULL DEFAULT TRUE,
  PRIMARY KEY (destino_id, evento_codigo)
);")
            Ejecutar(cn, "CREATE TABLE IF NOT EXISTS tel_cola (
  id bigserial NOT NULL,
  empresa_id int NOT NULL,
  destino_id int NOT NULL,
  evento_codigo varchar(60) NOT NULL DEFAULT '',
  texto text NOT NULL DEFAULT '',
  estado varchar(20) NOT NULL DEFAULT 'PENDIENTE',
  intentos int NOT NULL DEFAULT 0,
  ultimo_error text NOT NULL DEFAULT '',
  creado timestamp NOT NULL DEFAULT NOW(),
  enviado timestamp NULL DEFAULT NULL,
  PRIMARY KEY (id)
);")
            ' With estado first and id second, rows in one state are read from the index already
            ' in id order.
            Ejecutar(cn, "CREATE INDEX IF NOT EXISTS ix_tel_cola_pendiente ON tel_cola (estado, id)")
            ' ADD CONSTRAINT has no IF NOT EXISTS, so the key is dropped and re-added on every
            ' start. Both tables must exist before this point.
            Ejecutar(cn, "ALTER TABLE tel_destino_eventos DROP CONSTRAINT IF EXISTS fk_tel_de_destino")
            ' Deleting a destination also deletes its event subscriptions and its queued messages.
            Ejecutar(cn, "ALTER TABLE tel_destino_eventos ADD CONSTRAINT fk_tel_de_destino FOREIGN KEY (destino_id) REFERENCES tel_destinos(id) ON DELETE CASCADE")
            Ejecutar(cn, "ALTER TABLE tel_cola DROP CONSTRAINT IF EXISTS fk_tel_cola_destino")
            Ejecutar(cn, "ALTER TABLE tel_cola ADD CONSTRAINT fk_tel_cola_destino FOREIGN KEY (destino_id) REFERENCES tel_destinos(id) ON DELETE CASCADE")

        Catch ex As Exception
            Log.Warning(ex, "No se pudo asegurar la estructura de Telegram")
        End Try
    End Sub

    ' ============================================================
    '  NÚCLEO PROPIO DE WHATSAPP
    ' ============================================================
    'Siembra las plantillas de sistema de WhatsApp desde la carpeta de
    'scripts. La siembra es idempotente: las plantillas ya sembradas no se
    'vuelven a copiar y las editadas aqui se respetan.

    Private Sub SembrarPlantillasWhatsApp()
        Try
            Dim resultado = WhatsAppPlantillasPos.SembrarDeFabrica(ResolverCarpetaScript("whatsapp"))
            ' Nothing is logged on an ordinary start where no template was added or updated.
            If resultado.Sembradas > 0 OrElse resultado.Actualizadas > 0 Then
                Log.Information("WhatsApp: {Nuevas} plantilla(s) de fabrica sembradas, {Act} actualizadas", resultado.Sembradas, resultado.Actualizadas)
            End If
            'Si la fabrica trajo version nueva pero el renglon esta editado aqui,
            'no se le piso; solo se avisa.
            If resultado.RespetadasPorEdicionLocal > 0 Then
                Log.Information("WhatsApp: {Cuantas} plantilla(s) tienen version nueva pero estan modificadas aqui; se respetaron", resultado.RespetadasPorEdicionLocal)
            End If
        Catch ex As Exception
            Log.Warning(ex, "No se pudieron sembrar las plantillas de WhatsApp de fabrica")
        End Try
    End Sub

    ' ============================================================
    '  ROL DE BASE PARA EL REPORTEADOR
    ' ============================================================
    'El reporteador ejecuta un SQL que tecleo el usuario, asi que se endurece
    'hasta el motor. Este rol solo puede leer; aunque alguien lograra meter un
    'INSERT el motor lo rechaza como acceso denegado. Idempotente y se rehace
    'en cada arranque. No es critico: si Postgres se niega a crear el rol, el
    'bootstrap sigue y el reporteador usa la conexion normal en transaccion de
    'solo lectura.

    Private Sub AsegurarRolReportes(cn As NpgsqlConnection)
        Try
            Dim rol = Conexion.RolReportes
            'La contrasena generada se guarda aparte y se vuelve a usar mientras
            'el usuario guardado sea el mismo rol.
            Dim password As String = If(String.Equals(Conexion.UsuarioReportes, rol, StringComparison.OrdinalIgnoreCase), Conexion.PasswordReportes, "")
            If String.IsNullOrWhiteSpace(password) Then password = GenerarPasswordRol()
            Dim baseCit = CitarIdentificador(Conexion.BaseDatos)

            'Crear o re-sellar el rol. Create role no admite if not exists, por eso
            'la comprobacion; el password va como literal con el apostrofe duplicado.
            Using cmdRol = New NpgsqlCommand("DO $$" & vbLf &
                "BEGIN" & vbLf &
                "  IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = " & CitarLiteral(rol) & ") THEN" & vbLf &
                "    CREATE ROLE " & rol & " LOGIN PASSWORD " & CitarLiteral(password) & " NOSUPERUSER NOCREATEDB NOCREATEROLE NOINHERIT;" & vbLf &
                "  ELSE" & vbLf &
                "    ALTER ROLE " & rol & " LOGIN PASSWORD " & CitarLiteral(password) & " NOSUPERUSER NOCREATEDB NOCREATEROLE NOINHERIT;" & vbLf &
                "  END IF;" & vbLf &
                "END $$;", cn)
                cmdRol.ExecuteNonQuery()
            End Using

            'Conectar a la base y leer sus tablas, nada mas. Tablas existentes y las
            'futuras.
            Ejecutar(cn, "GRANT CONNECT ON DATABASE " & baseCit & " TO " & rol)
            ' An empty schema falls back to the bare word public. Any other name is double-quoted,
            ' which makes it case-sensitive.
            Dim esq = If(String.IsNullOrWhiteSpace(Conexion.EsquemaEfectivo), "public", CitarIdentificador(Conexion.EsquemaEfectivo))
            Ejecutar(cn, "GRANT USAGE ON SCHEMA " & esq & " TO " & rol)
            Ejecutar(cn, "GRANT SELECT ON ALL TABLES IN SCHEMA " & esq & " TO " & rol)
            ' Without FOR ROLE, this applies only to tables created later by the account running
            ' the bootstrap, not to tables other roles create.
            Ejecutar(cn, "ALTER DEFAULT PRIVILEGES IN SCHEMA " & esq & " GRANT SELECT ON TABLES TO " & rol)

            'Se le cierra la creacion de objetos en public y en el esquema de la
            'empresa, y tampoco puede crear temporales.
            Ejecutar(cn, "REVOKE CREATE ON SCHEMA public FROM " & rol)
            If esq <> "public" Then Ejecutar(cn, "REVOKE CREATE ON SCHEMA " & esq & " FROM " & rol)
            Ejecutar(cn, "REVOKE TEMPORARY ON DATABASE " & baseCit & " FROM " & rol)

            'Que un reporte que tarde de mas lo corte el motor mismo y no se quede
            'colgando.
            Ejecutar(cn, "ALTER ROLE " & rol & " SET statement_timeout = " & CitarLiteral(30 & "s"))

            ' The config is written only when the role or password changed, so a startup that
            ' reuses both does not rewrite it.
            If Conexion.PasswordReportes <> password OrElse Conexion.UsuarioReportes <> rol Then
                Conexion.GuardarRolReportesEnConfigPropia(rol, password)
            End If

            Log.Information("Reporteador: rol de solo lectura {Rol} listo", rol)
        Catch ex As Exception
            Log.Warning(ex, "No se pudo preparar el rol de solo lectura del reporteador; se usara la conexion normal en transaccion READ ONLY")
        End Try
    End Sub

    ''' <summary>
    ''' Una contrasena generada al azar, solo letras y numeros para que no pida
    ''' reescaparla en ningun punto del camino.
    ''' </summary>
    Private Function GenerarPasswordRol() As String
        ' There are 32 random bytes and each becomes one character, so the password is 32
        ' characters long.
        Dim bytes(31) As Byte
        Dim clave As StringBuilder
        Using gen = RandomNumberGenerator.Create()
            gen.GetBytes(bytes)
        End Using
        Const chars = "abcdefghijkmnopqrstuvwxyzABCDEFGHJKLMNPQRSTUVWXYZ23456789"
        clave = New StringBuilder()
        For Each b In bytes
            clave.Append(chars(b Mod chars.Length))
        Next
        Return clave.ToString()
    End Function

    Private Function CitarLiteral(valor As String) As String
        ' Each apostrophe is doubled, so O'Hara becomes 'O''Hara'. A Nothing value throws here.
        Return "'" & valor.Replace("'", "''") & "'"
    End Function

    Private Function CitarIdentificador(identificador As String) As String
        ' Each double quote is doubled and the name is wrapped in quotes. Postgres then matches
        ' the name exactly, including case.
        Return """" & identificador.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' Ejecuta una sentencia de esquema. Un CREATE TABLE cuya tabla ya existe
    ''' se omite; un error se registra como error de arranque y no detiene el
    ''' resto.
    ''' </summary>
    Private Sub Ejecutar(cn As NpgsqlConnection, sql As String)
        Dim m = Text.RegularExpressions.Regex.Match(sql, "^\s*CREATE\s+TABLE\s+(?:IF\s+NOT\s+EXISTS\s+)?(?<tabla>\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' The match covers only a CREATE TABLE at the start of the text. Any other statement
        ' always runs.
        If m.Success AndAlso Bitacora.ExisteTabla(cn, Conexion.BaseDatos, m.Groups("tabla").Value) Then Return
        Try
            Using cmd = New NpgsqlCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            RegistrarErrorArranque(sql, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Aplica la configuracion y la siembra del enlace Kepler si su esquema ya
    ''' existe.
    ''' </summary>
    Public Sub AplicarKeplerPos()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only kep_tipos_documento is checked. If kep_configuracion is missing, its insert
            ' fails inside Ejecutar and is logged, and the seeding still continues.
            If Not Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "kep_tipos_documento") Then
                Console.WriteLine("Enlace Kepler: sin esquema todavia, se omite.")
                Return
            End If
            AsegurarConfiguracionKepler(cn)
            SembrarTiposDocumentoKepler(cn)
            SembrarEquivalenciasKepler(cn)
            Console.WriteLine("Enlace Kepler aplicado.")
        End Using
    End Sub

    ''' <summary>
    ''' Asegura la fila de configuracion del enlace (url local, inactivo por
    ''' defecto). Idempotente por la llave "nombre": si ya existe, ON CONFLICT
    ''' no la pisa.
    ''' </summary>
    Private Sub AsegurarConfiguracionKepler(cn As NpgsqlConnection)
        ' The link starts inactive. ON CONFLICT keeps any URL or active flag already set by hand.
        Ejecutar(cn, "INSERT INTO kep_configuracion (nombre, url_base, activo) VALUES ('KEPLER', 'http://127.0.0.1:8060', FALSE) ON CONFLICT (nombre) DO NOTHING")
    End Sub

    ''' <summary>
    ''' Inserta los 15 tipos de documento base. Idempotente por la llave
    ''' "codigo".
    ''' </summary>
    Private Sub SembrarTiposDocumentoKepler(cn As NpgsqlConnection)
        Dim tipos As String() = {
            "('INV_ENTRADA_FISICO','Entrada por ajuste de inventario','N','A','30','1','Entrada Inventario fisico','MOV','',TRUE,FALSE,FALSE,TRUE,FALSE,FALSE,TRUE,'2026-09-07')",
            "('INV_SALIDA_FISICO','Salida por ajuste de inventario','N','D','30','1','Salida inventario fisico','MOV','',FALSE,TRUE,FALSE,TRUE,FALSE,FALSE,TRUE,'2026-09-07')",
            "('COMPRA_CREDITO','Compra a credito','X','A','5','1','Compra a credito','MOV','IvaRet5_6|NoRestaura2',TRUE,FALSE,TRUE,TRUE,TRUE,TRUE,TRUE,'2026-09-07')",
            "('VENTA_REMISION','Remision de venta','U','D','45','1','Remision','MOV','PROGPROD1|NoRestaura2',TRUE,FALSE,TRUE,TRUE,TRUE,FALSE,TRUE,'2026-09-07')",
            "('COBRO_CAJA','Cobro en caja','U','A','5','2','COBRO PAGOS CAJA','CARTERA','',FALSE,FALSE,TRUE,FALSE,TRUE,FALSE,TRUE,'2026-09-07')",
            "('COBRO_TRANSFERENCIA','Cobro por transferencia','U','A','5','3','Cobro Transferencia','CARTERA','',FALSE,FALSE,TRUE,FALSE,TRUE,TRUE,TRUE,'2026-09-07')",
            "('FLETE','Flete de embarque (CxP)','X','A','27','2','FLETE','NINGUNO','',FALSE,FALSE,TRUE,FALSE,TRUE,FALSE,TRUE,'2026-09-07')",
            "('GASTO_ADMIN','Gasto administrativo','X','A','10','1','Gastos administrativos','CUENTAS','ANTERIOR_UNICO',FALSE,FALSE,TRUE,FALSE,TRUE,TRUE,FALSE,NULL)",
            "('PAGO_EFECTIVO_COMERCIAL','Pago en efectivo (caja Fco Villa)','X','D','50','1','Pago Efectivo Fco Villa','CARTERA','',FALSE,FALSE,TRUE,FALSE,TRUE,TRUE,TRUE,'2026-09-07')",
            "('PAGO_EFECTIVO_LOG','Pago en efectivo (caja Logistica)','X','D','50','4','Pago Efectivo logistica','CARTERA','',FALSE,FALSE,TRUE,FALSE,TRUE,TRUE,FALSE,NULL)",
            "('PAGO_EFECTIVO_EVRELIX','Pago en efectivo (caja EVRELIX)','X','D','50','5','PAGO LANRAVIK','CARTERA','',FALSE,FALSE,TRUE,FALSE,TRUE,TRUE,FALSE,NULL)",
            "('TRANSFERENCIA_PROVEEDOR','Transferencia a proveedor','X','D','26','1','Transferencia a proveedor','CARTERA','',FALSE,FALSE,TRUE,FALSE,TRUE,TRUE,FALSE,NULL)",
            "('COBRO_EFECTIVO_LOG','Cobro en efectivo (Logistica)','U','A','5','6','Cobro Efectivo Logistica','CARTERA','',FALSE,FALSE,TRUE,FALSE,TRUE,TRUE,FALSE,NULL)",
            "('ANTICIPO_EFECTIVO_LOG','Anticipo en efectivo (Logistica)','U','A','40','4','Ant Efe Logistica','CARTERA','',FALSE,FALSE,TRUE,FALSE,TRUE,TRUE,FALSE,NULL)",
            "('NOTA_CREDITO','Nota de credito','U','A','35','1','Nota de credito','CARTERA','',FALSE,FALSE,TRUE,FALSE,TRUE,FALSE,FALSE,NULL)"
}
        ' Each tuple must list its 17 values in this column order. Existing codes are left as they
        ' are, so edits to a tuple above reach only databases that lack that code.
        Ejecutar(cn, "INSERT INTO kep_tipos_documento (codigo,nombre,kepler_genero,kepler_naturaleza,kepler_grupo,kepler_tipo,kepler_nombre,detalle,params_extra,requiere_costo,repone_monto,requiere_tercero,afecta_inventario,afecta_cartera,genera_poliza,activo,probado_at) VALUES " & String.Join(", ", tipos) & " ON CONFLICT (codigo) DO NOTHING")
    End Sub

    ''' <summary>
    ''' Equivalencias de impuesto y tasa del enlace. Todavia no se siembra
    ''' ninguna fila.
    ''' </summary>
    Private Sub SembrarEquivalenciasKepler(cn As NpgsqlConnection)
    End Sub

    ''' <summary>
    ''' Diagnostico del enlace Kepler: estado de sus tablas, configuracion y
    ''' envios.
    ''' </summary>
    Public Function ObtenerEstadoKeplerPos() As String
        Dim sb As New System.Text.StringBuilder()
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            sb.AppendLine("Base: " & Conexion.BaseDatos)
            ' A missing table is reported as NO EXISTE instead of failing the whole report.
            For Each tabla In {"kep_configuracion", "kep_tipos_documento", "kep_equivalencias", "kep_cuentas_gasto", "kep_envios", "kep_envios_intentos"}
                If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, tabla) Then
                    Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM " & tabla, cn)
                        sb.AppendLine(tabla & ": " & Convert.ToInt32(cmd.ExecuteScalar()).ToString)
                    End Using
                Else
                    sb.AppendLine(tabla & ": NO EXISTE")
                End If
            Next
            If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "kep_tipos_documento") Then
                ' Rows seeded with probado_at NULL count as not yet tested.
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM kep_tipos_documento WHERE probado_at IS NOT NULL", cn)
                    sb.AppendLine("tipos probados contra Kepler: " & Convert.ToInt32(cmd.ExecuteScalar()).ToString)
                End Using
            End If
            If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "kep_configuracion") Then
                ' COALESCE returns 'sin configurar' when there is no KEPLER row, and also when
                ' url_base is NULL, because the concatenation is then NULL.
                Using cmd As New NpgsqlCommand("SELECT COALESCE((SELECT url_base || CASE WHEN activo THEN ' (ACTIVO)' ELSE ' (apagado)' END FROM kep_configuracion WHERE nombre='KEPLER'), 'sin configurar')", cn)
                    sb.AppendLine("enlace: " & Convert.ToString(cmd.ExecuteScalar()))
                End Using
            End If
            If Bitacora.ExisteTabla(cn, Conexion.BaseDatos, "kep_envios") Then
                Using cmd As New NpgsqlCommand("SELECT estado, COUNT(*) FROM kep_envios GROUP BY estado ORDER BY estado", cn)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            sb.AppendLine("  envios " & dr.GetString(0) & ": " & Convert.ToInt64(dr(1)).ToString)
                        End While
                    End Using
                End Using
            End If
        End Using
        Return sb.ToString()
    End Function

    Public Sub ImprimirEstadoKeplerPos()
        Console.Write(ObtenerEstadoKeplerPos())
    End Sub

    ''' <summary>
    ''' Both lists start empty, so a new instance never holds Nothing in them.
    ''' </summary>
    Public Class ResultadoSaldosInicialesAbaDTO
        Public Property ProcesadosCxC As Integer
        Public Property SinClienteCxC As New List(Of String)
        Public Property ProcesadosCxP As Integer
        Public Property SinProveedorCxP As New List(Of String)
        Public Property CanceladosCxC As Integer
        Public Property CanceladosCxP As Integer
    End Class

End Module
