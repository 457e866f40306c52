' Reads and writes the single company settings row (id 1) of sis_empresa_configuracion over
' Npgsql, opening a new connection for each call. ObtenerEstadoLicencia combines that row with the
' earliest-expiring base license in sis_licencias to report edition, expiry and days left.
' ObtenerConfiguracion maps the row into an EmpresaConfiguracionDTO, with defaults for null
' columns. GuardarConfiguracion normalizes a DTO and updates the row, then pushes decimals, date
' format and search preference into FormatoPos and PreferenciasBusqueda and writes a log entry, so
' the running session follows the saved values.
Imports Npgsql

Public Module EmpresaConfigPos

    'Estado de licencia POS (edicion y vencimiento desde la licencia base de sis_licencias,
    'estado de sis_empresa_configuracion).
    'Sin registro => EVALUACION.
    Public Function ObtenerEstadoLicencia() As LicenciaEstadoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            'La edicion se toma de la licencia BASE (la que dicta vencimiento):
            'las complementarias son candados de caracteristica y no la alteran.
            Using cmd As New NpgsqlCommand("SELECT e.estado_licencia, COALESCE(b.edicion, e.version_licencia) version_licencia, COALESCE(b.vence, e.fecha_vencimiento_licencia::date) fecha_vencimiento_licencia, (COALESCE(b.vence, e.fecha_vencimiento_licencia::date) - CURRENT_DATE) dias FROM sis_empresa_configuracion e LEFT JOIN LATERAL (SELECT edicion, fecha_inicio + duracion_dias AS vence FROM sis_licencias   WHERE es_base AND duracion_dias > 0 AND fecha_inicio IS NOT NULL ORDER BY 2 LIMIT 1) b ON true WHERE e.id=1", cn)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    ' With no id 1 row only Estado and VersionApp are set, so DiasRestantes stays
                    ' Nothing and Vencida is false.
                    If Not dr.Read() Then Return New LicenciaEstadoDTO With {.Estado = "EVALUACION", .VersionApp = "3.760"}
                    Dim dto As New LicenciaEstadoDTO With {
                        .Estado = dr("estado_licencia").ToString(), .VersionLicencia = dr("version_licencia").ToString(), .VersionApp = "3.760",
                        .FechaVencimiento = If(IsDBNull(dr("fecha_vencimiento_licencia")), CType(Nothing, DateTime?), Convert.ToDateTime(dr("fecha_vencimiento_licencia"))),
                        .DiasRestantes = If(IsDBNull(dr("dias")), CType(Nothing, Integer?), Convert.ToInt32(dr("dias")))}
                    If dto.Vencida Then 'dias para apagar
                        ' Overdue days are -DiasRestantes. If LicenciaPos.Apagada reports shutdown
                        ' the count is 0; otherwise it is grace + 1 - overdue, e.g. dias = -3 with
                        ' GraciaDe returning 7 gives 7 + 1 - 3 = 5.
                        dto.DiasParaApagar = If(LicenciaPos.Apagada(dto.Estado, -dto.DiasRestantes), 0,
                                               LicenciaPos.GraciaDe(dto.Estado) + 1 - (-dto.DiasRestantes))
                    End If
                    Return dto
                End Using
            End Using
        End Using
    End Function
    Public Function ObtenerConfiguracion() As EmpresaConfiguracionDTO

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()

            ' COALESCE supplies fallbacks for null columns (2 and 4 decimals, VENTA margin,
            ' dd/MM/yyyy, a cash limit of 2000, false flags), so the Convert calls below always
            ' receive a value for those columns.
            Using cmd As New NpgsqlCommand("SELECT nombre,direccion,telefono,rfc,version_licencia,estado_licencia,serie_licencia,limite_usuarios,limite_empleados,facturama_usuario,facturama_api_key,facturama_modo,COALESCE(decimales_general,2) decimales_general,COALESCE(decimales_fiscal,4) decimales_fiscal,COALESCE(buscar_solo_con_saldo,false) buscar_solo_con_saldo,fecha_vencimiento_licencia,COALESCE(margen_modo,'VENTA') margen_modo,COALESCE(formato_fecha,'dd/MM/yyyy') formato_fecha,COALESCE(limite_efectivo_factura,2000) limite_efectivo_factura,COALESCE(sustituir_con_folio_nuevo,false) sustituir_con_folio_nuevo FROM sis_empresa_configuracion WHERE id=1", cn)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    ' Returning Nothing rather than an empty DTO keeps a missing settings row
                    ' distinguishable from a blank one.
                    If Not dr.Read() Then Return Nothing
                    Dim e As New EmpresaConfiguracionDTO With {
                        .Nombre = dr("nombre").ToString(),
                        .Direccion = dr("direccion").ToString(),
                        .Telefono = dr("telefono").ToString(),
                        .Rfc = dr("rfc").ToString(),
                        .VersionLicencia = dr("version_licencia").ToString(),
                        .EstadoLicencia = dr("estado_licencia").ToString(),
                        .SerieLicencia = dr("serie_licencia").ToString(),
                        .LimiteUsuarios = Convert.ToInt32(dr("limite_usuarios")),
                        .LimiteEmpleados = Convert.ToInt32(dr("limite_empleados"))
                    }
                    e.FacturamaUsuario = If(IsDBNull(dr("facturama_usuario")), "", dr("facturama_usuario").ToString())
                    e.FacturamaApiKey = If(IsDBNull(dr("facturama_api_key")), "", dr("facturama_api_key").ToString())
                    ' The flag is true only for a non-null key that is not blank after trimming,
                    ' so a key made only of whitespace counts as absent.
                    e.TieneFacturamaApiKey = Not IsDBNull(dr("facturama_api_key")) AndAlso dr("facturama_api_key").ToString().Trim() <> ""
                    e.FacturamaModo = dr("facturama_modo").ToString()
                    e.DecimalesGeneral = Convert.ToInt32(dr("decimales_general"))
                    e.DecimalesFiscal = Convert.ToInt32(dr("decimales_fiscal"))
                    e.BuscarSoloConSaldo = Convert.ToBoolean(dr("buscar_solo_con_saldo"))
                    e.FechaVencimientoLicencia = If(IsDBNull(dr("fecha_vencimiento_licencia")), CType(Nothing, DateTime?), Convert.ToDateTime(dr("fecha_vencimiento_licencia")))
                    e.MargenModo = dr("margen_modo").ToString()
                    e.FormatoFecha = dr("formato_fecha").ToString()
                    e.LimiteEfectivoFactura = Convert.ToDecimal(dr("limite_efectivo_factura"))
                    e.SustituirConFolioNuevo = Convert.ToBoolean(dr("sustituir_con_folio_nuevo"))
                    Return e
                End Using
            End Using
        End Using

    End Function
    Public Sub GuardarConfiguracion(config As EmpresaConfiguracionDTO)

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' COALESCE(NULLIF(@fackey,''), facturama_api_key) leaves the stored key untouched when
            ' the incoming key is blank, so a form can omit it. Only row id 1 is targeted; if that
            ' row does not exist nothing is written, and the steps after the update still run.
            Using cmd As New NpgsqlCommand("UPDATE sis_empresa_configuracion SET nombre=@n,direccion=@d,telefono=@t,rfc=@r::citext,version_licencia=@v,estado_licencia=@e,serie_licencia=@s,limite_usuarios=@lu,limite_empleados=@le,facturama_usuario=@facuser,facturama_api_key=COALESCE(NULLIF(@fackey,''),facturama_api_key),facturama_modo=@facmodo,decimales_general=@decGral,decimales_fiscal=@decFiscal,buscar_solo_con_saldo=@soloSaldo,fecha_vencimiento_licencia=@vence,margen_modo=@margenModo,formato_fecha=@formatoFecha,limite_efectivo_factura=@limEf,sustituir_con_folio_nuevo=@folioNuevo WHERE id=1", cn)
                cmd.Parameters.AddWithValue("@n", config.Nombre)
                cmd.Parameters.AddWithValue("@d", config.Direccion)
                cmd.Parameters.AddWithValue("@t", config.Telefono)
                cmd.Parameters.AddWithValue("@r", config.Rfc)
                cmd.Parameters.AddWithValue("@v", config.VersionLicencia)
                cmd.Parameters.AddWithValue("@e", config.EstadoLicencia)
                cmd.Parameters.AddWithValue("@s", config.SerieLicencia)
                cmd.Parameters.AddWithValue("@lu", config.LimiteUsuarios)
                cmd.Parameters.AddWithValue("@le", config.LimiteEmpleados)
                cmd.Parameters.AddWithValue("@facuser", If(CObj(config.FacturamaUsuario), DBNull.Value))
                ' Nothing becomes an empty string before Trim, and a whitespace-only key trims to
                ' empty, which the SQL treats as keep the existing key.
                cmd.Parameters.AddWithValue("@fackey", If(config.FacturamaApiKey, "").Trim())
                cmd.Parameters.AddWithValue("@facmodo", If(String.IsNullOrWhiteSpace(config.FacturamaModo), "SANDBOX", config.FacturamaModo))
                cmd.Parameters.AddWithValue("@decGral", FormatoPos.AcotarDecimales(config.DecimalesGeneral, 2))
                cmd.Parameters.AddWithValue("@decFiscal", FormatoPos.AcotarDecimales(config.DecimalesFiscal, 4))
                cmd.Parameters.AddWithValue("@soloSaldo", config.BuscarSoloConSaldo)
                cmd.Parameters.AddWithValue("@vence", If(config.FechaVencimientoLicencia.HasValue, CObj(config.FechaVencimientoLicencia.Value), DBNull.Value))
                ' The stored value is always exactly COSTO or VENTA; anything EsModoSobreCosto
                ' rejects becomes VENTA.
                cmd.Parameters.AddWithValue("@margenModo", If(AutorizacionCambiosPrecioPos.EsModoSobreCosto(config.MargenModo), "COSTO", "VENTA"))
                cmd.Parameters.AddWithValue("@formatoFecha", FormatoPos.AcotarFormatoFecha(config.FormatoFecha))
                ' Rounds to cents with Math.Round's default banker's rounding, then floors at
                ' zero: 1234.565 gives 1234.56 and -5 gives 0.
                cmd.Parameters.AddWithValue("@limEf", Math.Max(0D, Math.Round(config.LimiteEfectivoFactura, 2)))
                cmd.Parameters.AddWithValue("@folioNuevo", config.SustituirConFolioNuevo)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' These lines run only after ExecuteNonQuery returns. If the update throws, the in-memory
        ' formatting, the search preference and the log entry are all left unchanged.
        FormatoPos.Configurar(config.DecimalesGeneral, config.DecimalesFiscal) 'aplica la configuracion en caliente
        FormatoPos.ConfigurarFecha(config.FormatoFecha)
        PreferenciasBusqueda.Configurar(config.BuscarSoloConSaldo)
        Bitacora.RegistrarBitacora("ACTUALIZAR", "empresa_configuracion", 1, "Actualizacion de datos generales")

    End Sub

End Module
