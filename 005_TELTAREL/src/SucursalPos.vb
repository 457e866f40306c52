' Reads and saves branch records. ObtenerSucursal combines the sis_sucursales row of the current
' schema with a fiscal-entity lookup in the company schema, done on a separate connection from
' ConfiguracionGlobal.CadenaDeConexion, and derives the regime keys through CatalogosSat.
' InsertarAEsucursales writes the branch and its certificates in one statement whose parameters
' come from ParametrosSucursal, shared by the UPDATE and the INSERT. When an edit saves an active
' branch, the company's other active branches are switched off first; on insert, the code and the
' active flag are assigned automatically.
Imports Npgsql

''' <summary>Consultas y guardado del registro de sucursales (empresa y almacén principal).</summary>
Public Module SucursalPos

    ''' <summary>Una sucursal por id. Datos comerciales del esquema actual; empresa_fiscal_id en el
    ''' esquema de la empresa.</summary>
    Public Function ObtenerSucursal(id As Integer) As Object
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Text columns are wrapped in COALESCE so GetString never meets NULL; latitude,
            ' longitude and hexagono_sat are read separately because they may be NULL.
            Using cmd As New NpgsqlCommand(
                "SELECT id,empresa_id,nombre,codigo,COALESCE(direccion,''),latitud,longitud," &
                "COALESCE(regimen_fiscal_clave,''),COALESCE(telefono,''),COALESCE(telefono_dos,''),COALESCE(telefono_tres,''),COALESCE(horario,'')," &
                "COALESCE(logotipo_url,''),COALESCE(logotipo_secure_url,''),hexagono_sat,activo" & vbLf &
                " FROM sis_sucursales WHERE id=@id", cn)
                cmd.Parameters.AddWithValue("@id", id)
                Using dr = cmd.ExecuteReader()
                    ' An unknown id throws, so the page method can report it.
                    If Not dr.Read() Then Throw New Exception("No existe la sucursal.")
                    Dim latO = dr.GetValue(5)
                    Dim lngO = dr.GetValue(6)
                    ' NULL coordinates become ""; any other value becomes its string form.
                    Dim latText As String = If(latO Is Nothing OrElse IsDBNull(latO), "", Convert.ToString(latO))
                    Dim lngText As String = If(lngO Is Nothing OrElse IsDBNull(lngO), "", Convert.ToString(lngO))
                    Dim regimenFiscal = dr.GetString(7)
                    ' The branch regime is turned into a razon social, which keys the
                    ' fiscal-entity lookup below and is also returned as regimen_fiscal_tabla.
                    Dim razonRow As String = CatalogosSat.RazonSocialRegimen(regimenFiscal)
                    Dim empresaFiscalId As Object = Nothing
                    ' A separate connection from the global connection string reaches the company
                    ' schema named by ConfiguracionGlobal.EsquemaDeEmpresa, which is concatenated
                    ' into the SQL.
                    Using dat As New NpgsqlConnection(ConfiguracionGlobal.CadenaDeConexion)
                        dat.Open()
                        Using cmdEfiscal As New NpgsqlCommand(
                            "SELECT id FROM " & ConfiguracionGlobal.EsquemaDeEmpresa & ".tes_empresas_fiscales" & vbLf &
                            " WHERE razon_social=@razonSocial AND activo = true" & vbLf &
                            " ORDER BY id LIMIT 1", dat)
                            cmdEfiscal.Parameters.AddWithValue("@razonSocial", razonRow)
                            Dim efiscalObj = cmdEfiscal.ExecuteScalar()
                            ' Takes the lowest-id active fiscal entity with that razon social, or
                            ' Nothing when there is none.
                            empresaFiscalId = If(efiscalObj Is Nothing OrElse IsDBNull(efiscalObj), Nothing, efiscalObj)
                        End Using
                    End Using
                    ' Regimen fiscal efectivo: el de la sucursal, y el de la empresa si la sucursal no trae.
                    Dim regimenEfectivo As String = regimenFiscal
                    ' The fallback needs a positive empresa_id; with an empty branch regime and
                    ' empresa_id 0, the effective regime stays empty.
                    If String.IsNullOrWhiteSpace(regimenEfectivo) AndAlso Convert.ToInt32(dr.GetValue(1)) > 0 Then
                        regimenEfectivo = EmpresasPos.ObtenerRegimenFiscalDeEmpresa(Convert.ToInt32(dr.GetValue(1)))
                    End If
                    ' regimen_fiscal_clave and regimen_fiscal_texto describe the branch's own
                    ' regime, which may be empty, while regimen_fiscal_efectivo uses the fallback.
                    ' A branch with no regime in a company that has one therefore shows an empty
                    ' clave but a filled efectivo. logotipo is built from the secure URL and the
                    ' plain URL, and esServidor asks ServidorPos about this branch id.
                    Return New With {.id = dr.GetInt32(0), .empresa_id = dr.GetInt32(1), .nombre = dr.GetString(2),
                        .codigo = dr.GetString(3), .direccion = dr.GetString(4),
                        .latitud = latText, .longitud = lngText,
                        .regimen_fiscal_clave = CatalogosSat.ClaveRegimenFiscal(regimenFiscal),
                        .regimen_fiscal_texto = CatalogosSat.TextoRegimenFiscal(regimenFiscal),
                        .regimen_fiscal_tabla = razonRow,
                        .regimen_fiscal_empresa = EmpresasPos.ObtenerRegimenFiscalDeEmpresa(dr.GetInt32(1)),
                        .regimen_fiscal_efectivo = CatalogosSat.ClaveRegimenFiscal(regimenEfectivo),
                        .empresa_fiscal_id = empresaFiscalId,
                        .telefono = dr.GetString(8), .telefono_dos = dr.GetString(9), .telefono_tres = dr.GetString(10),
                        .horario = dr.GetString(11),
                        .logotipo_url = dr.GetString(12), .logotipo_secure_url = dr.GetString(13),
                        .logotipo = UrlLogotipoSeguro(dr.GetString(13), dr.GetString(12)),
                        .hexagono_sat = CatalogosSat.AjustarHexagonoSat(If(dr.IsDBNull(14), CType(Nothing, Integer?), dr.GetInt32(14))),
                        .activo = dr.GetBoolean(15), .esServidor = ServidorPos.EsEsteServidor(dr.GetInt32(0))}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>Guarda una sucursal y sus certificados. Alta (id = 0) o actualización; la
    ''' contraseña del CSD y la del correo van cifradas. Si se activa, se desactivan las demás de
    ''' la empresa.</summary>
    Public Function InsertarAEsucursales(cls As SucursalDTO, certificados As CertificadosFiscalesDTO) As Integer
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only an edit of an active branch switches off the company's other active branches,
            ' and it does so before saving. An insert sets its own flag further down.
            If cls.Activo AndAlso cls.Id > 0 Then
                Using cmdDes As New NpgsqlCommand("UPDATE sis_sucursales SET activo=false WHERE id<>@id AND empresa_id=@emp AND activo = true", cn)
                    cmdDes.Parameters.AddWithValue("@id", cls.Id)
                    cmdDes.Parameters.AddWithValue("@emp", cls.EmpresaId)
                    cmdDes.ExecuteNonQuery()
                End Using
            End If
            Dim sql As String
            If cls.Id > 0 Then
                ' Every certificate, password and validity column is overwritten with what
                ' certificados carries, so a Nothing file becomes NULL and clears the stored one.
                ' logotipo_public_id is always set to NULL.
                sql = "UPDATE sis_sucursales SET empresa_id=@emp, nombre=@nombre, codigo=@codigo, direccion=@direccion, latitud=@lat," &
                      " longitud=@lng,regimen_fiscal_clave=@regimen,telefono=@tel,telefono_dos=@tel2,telefono_tres=@tel3,horario=@horario," &
                      " logotipo_url=@logoUrl,logotipo_secure_url=@logoSecureUrl,logotipo_public_id=NULL,activo=@act," &
                      " hexagono_sat=@hexagono," &
                      " csd_cer=@csdCerData,csd_key=@csdKeyData,fiel_cer=@fielCerData,fiel_key=@fielKeyData," &
                      " csd_password_cifrado=@csdPwd,mail_password_cifrado=@mailPwd," &
                      " csd_vigencia_desde=@csdDesde,csd_vigencia_hasta=@csdHasta,fiel_vigencia_desde=@fielDesde," &
                      " fiel_vigencia_hasta=@fielHasta,updated_at=CURRENT_TIMESTAMP WHERE id=@id RETURNING id"
            Else
                ' En el alta el codigo de la sucursal se asigna automaticamente y solo queda activa
                ' si es la primera sucursal de la empresa.
                cls.Codigo = CodigoSucursal()
                ' A company with 0 branches gets its first one active; later inserts start
                ' inactive whatever the form sends.
                cls.Activo = IIf(SucursalesDeEmpresa(cls.EmpresaId) = 0, True, False)
                sql = "INSERT INTO sis_sucursales (empresa_id,nombre,codigo,direccion,latitud,longitud,regimen_fiscal_clave,telefono,telefono_dos,telefono_tres,horario," &
                      "logotipo_url,logotipo_secure_url,logotipo_public_id,activo,hexagono_sat,csd_cer,csd_key,fiel_cer,fiel_key," &
                      "csd_password_cifrado,mail_password_cifrado,csd_vigencia_desde,csd_vigencia_hasta,fiel_vigencia_desde," &
                      "fiel_vigencia_hasta)" &
                      " VALUES (@emp,@nombre,@codigo,@direccion,@lat,@lng,@regimen,@tel,@tel2,@tel3,@horario,@logoUrl,@logoSecureUrl,NULL,@act," &
                      "@hexagono,@csdCerData,@csdKeyData,@fielCerData," &
                      "@fielKeyData,@csdPwd,@mailPwd,@csdDesde,@csdHasta,@fielDesde,@fielHasta) RETURNING id"
            End If
            Using cmd As New NpgsqlCommand(sql, cn)
                ParametrosSucursal(cmd, cls, certificados)
                ' @id is only needed by the UPDATE.
                If cls.Id > 0 Then cmd.Parameters.AddWithValue("@id", cls.Id)
                Dim idObj = cmd.ExecuteScalar()
                ' CInt(Nothing) is 0, so an UPDATE that matches no row returns 0 instead of
                ' throwing.
                Return CInt(idObj)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Shared by the INSERT and the UPDATE, so both statements must keep the same parameter names.
    ''' </summary>
    Private Sub ParametrosSucursal(cmd As NpgsqlCommand, cls As SucursalDTO, certificados As CertificadosFiscalesDTO)
        cmd.Parameters.AddWithValue("@emp", cls.EmpresaId)
        cmd.Parameters.AddWithValue("@nombre", cls.Nombre)
        ' On insert this is the code just assigned; on update it is the code the form sent.
        cmd.Parameters.AddWithValue("@codigo", cls.Codigo)
        cmd.Parameters.AddWithValue("@direccion", If(cls.Direccion, ""))
        cmd.Parameters.AddWithValue("@lat", If(cls.Latitud, ""))
        cmd.Parameters.AddWithValue("@lng", If(cls.Longitud, ""))
        cmd.Parameters.AddWithValue("@regimen", If(cls.Regimen_Fiscal_clave, ""))
        cmd.Parameters.AddWithValue("@tel", If(cls.Telefono, ""))
        cmd.Parameters.AddWithValue("@tel2", If(cls.Telefono_dos, ""))
        cmd.Parameters.AddWithValue("@tel3", If(cls.Telefono_tres, ""))
        cmd.Parameters.AddWithValue("@horario", If(cls.Horario, ""))
        ' El logo nuevo (ya subido por CloudinaryPos) viene en la sesion; si no hay logo nuevo se
        ' conservan los metadatos ya guardados (los aporta el formulario).
        Dim logoSesion = CloudinaryPos.LeerLogoSesion()
        ' A logo in the session wins; otherwise the URLs sent by the form are written back.
        cmd.Parameters.AddWithValue("@logoUrl", If(logoSesion IsNot Nothing, logoSesion.Url, If(cls.LogotipoUrl, "")))
        cmd.Parameters.AddWithValue("@logoSecureUrl", If(logoSesion IsNot Nothing, logoSesion.SecureUrl, If(cls.LogotipoSecureUrl, "")))
        cmd.Parameters.AddWithValue("@act", cls.Activo)
        ' The hexagon value passes through CatalogosSat.AjustarHexagonoSat both here and when the
        ' branch is read.
        cmd.Parameters.AddWithValue("@hexagono", CatalogosSat.AjustarHexagonoSat(cls.HexagonoSat))
        cmd.Parameters.AddWithValue("@csdCerData", ParamBytea(certificados.CsdCer))
        cmd.Parameters.AddWithValue("@csdKeyData", ParamBytea(certificados.CsdKey))
        cmd.Parameters.AddWithValue("@fielCerData", ParamBytea(certificados.FielCer))
        cmd.Parameters.AddWithValue("@fielKeyData", ParamBytea(certificados.FielKey))
        ' Passwords are encrypted before storage; if Cifrar yields Nothing, ParamTexto writes
        ' NULL.
        cmd.Parameters.AddWithValue("@csdPwd", ParamTexto(ConfiguracionGlobal.Cifrar(certificados.CsdPassword)))
        cmd.Parameters.AddWithValue("@mailPwd", ParamTexto(ConfiguracionGlobal.Cifrar(certificados.PasswordMailCer)))
        ' Validity dates pass through ConfiguracionGlobal.FechaNulable before being stored.
        cmd.Parameters.AddWithValue("@csdDesde", ConfiguracionGlobal.FechaNulable(certificados.CsdVigenciaDesde))
        cmd.Parameters.AddWithValue("@csdHasta", ConfiguracionGlobal.FechaNulable(certificados.CsdVigenciaHasta))
        cmd.Parameters.AddWithValue("@fielDesde", ConfiguracionGlobal.FechaNulable(certificados.FielVigenciaDesde))
        cmd.Parameters.AddWithValue("@fielHasta", ConfiguracionGlobal.FechaNulable(certificados.FielVigenciaHasta))
    End Sub

    ''' <summary>
    ''' Nothing becomes DBNull so the bytea column is NULL; any array, even an empty one, is stored
    ''' as is.
    ''' </summary>
    Private Function ParamBytea(datos As Byte()) As Object
        Return If(datos IsNot Nothing, CType(datos, Object), DBNull.Value)
    End Function

    Private Function ParamTexto(valor As String) As Object
        ' Only Nothing becomes DBNull; an empty string is stored as "".
        Return If(valor, CType(DBNull.Value, Object))
    End Function

End Module
