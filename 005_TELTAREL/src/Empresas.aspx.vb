' Exposes company and branch-record operations as page methods: each call is passed to
' EmpresasPos, SucursalPos or ConfiguracionGlobal, and the result is serialized with
' System.Text.Json. Write and detail calls wrap their outcome in OperacionRespuestaDTO and turn an
' exception into its Mensaje. LeerEmpresas and CodigoEmpresaAS have no Try, so their exceptions
' reach the caller.
Imports System.Text.Json
Imports System.Web.Services
Imports System.Web.UI

Partial Public Class Empresas
    Inherits PaginaBase

    ' ============================================================================
    ' WEBMETHODS
    ' ============================================================================

    ' ----- Empresas -----

    <WebMethod>
    Public Shared Function InsertarAEmpresas(cls As EmpresasDTO) As String
        Dim respuesta As New OperacionRespuestaDTO
        Try
            ' The same call both inserts and updates; the id it returns is sent back in Id.
            Dim id As Integer = EmpresasPos.InsertarAEmpresas(cls)
            respuesta.Exito = True
            respuesta.Id = id
            ' The text depends on the incoming Id: above 0 reads as an update, and 0 or less as a
            ' new company.
            respuesta.Mensaje = If(cls.Id > 0, "Empresa actualizada correctamente.", "Empresa registrada correctamente.")
        Catch ex As Exception
            ' Exito is not assigned on failure, so it keeps the value OperacionRespuestaDTO starts
            ' with.
            respuesta.Mensaje = ex.Message
        End Try
        Return JsonSerializer.Serialize(respuesta)
    End Function

    <WebMethod>
    Public Shared Function LeerEmpresas() As String
        ' With no Try, an exception surfaces as a page-method failure rather than as a JSON
        ' message.
        Dim resultado = EmpresasPos.LeerEmpresas()
        Return JsonSerializer.Serialize(resultado)
    End Function

    <WebMethod>
    Public Shared Function EliminarEmpresa(id As Integer, causa As String) As String
        Dim resp As New OperacionRespuestaDTO
        Try
            ' The current session user and the given cause go with the deletion.
            EmpresasPos.EliminarEmpresa(id, Sesion.UsuarioActualID, causa)
            ' The list is read again after deleting and returned in Data, so the client gets the
            ' refreshed companies in the same reply.
            Dim pendientes = EmpresasPos.LeerEmpresas()
            resp.Exito = True
            resp.Mensaje = "Empresa eliminada."
            resp.Data = pendientes
        Catch ex As Exception
            resp.Exito = False
            resp.Mensaje = ex.Message
        End Try
        Return JsonSerializer.Serialize(resp)
    End Function

    <WebMethod>
    Public Shared Function CodigoEmpresaAS() As String
        ' The code is returned as a plain string, not wrapped in a JSON response.
        Return EmpresasPos.CodigoEmpresa()
    End Function

    ' ----- Sucursales (registro de empresa y almacén principal) -----

    <WebMethod>
    Public Shared Function LeerSucursal(id As Integer) As String
        Dim resp As New OperacionRespuestaDTO
        Try
            ' The coordinates come from two global configuration keys and are returned as latitud
            ' and longitud inside Data.
            Dim lat = ConfiguracionGlobal.LeerCampo("Latitud_Sucursal")
            Dim lon = ConfiguracionGlobal.LeerCampo("Longitud_Sucursal")
            resp.Data = New With {.latitud = lat, .longitud = lon}
            resp.Exito = True
        Catch ex As Exception
            resp.Exito = False
            resp.Mensaje = ex.Message
        End Try
        Return JsonSerializer.Serialize(resp)
    End Function

    ' Devuelve una sucursal para editar. Sin parametro (o id = 0) devuelve el formato en blanco para
    ' dar de alta una nueva, con el regimen fiscal de la empresa activa.
    <WebMethod>
    Public Shared Function ObtenerSucursal(Optional id As Integer = 0) As String
        Dim resp As New OperacionRespuestaDTO
        Try
            ' In the blank record, both regimen_fiscal_empresa and regimen_fiscal_tabla hold the
            ' active company's regime, and regimen_fiscal_efectivo is that regime's key from
            ' CatalogosSat.ClaveRegimenFiscal. The code is pre-filled from
            ' EmpresasPos.CodigoSucursal.
            If id <= 0 Then
                Dim empresaId As Integer = ConfiguracionGlobal.LeerCampo("Empresa_ID")
                Dim regimenEmpresa As String = EmpresasPos.ObtenerRegimenFiscalDeEmpresa(empresaId)
                resp.Data = New With {.id = 0, .empresa_id = empresaId, .nombre = "",
                    .codigo = EmpresasPos.CodigoSucursal(), .direccion = "", .latitud = "", .longitud = "",
                    .regimen_fiscal_clave = Etiqueta.SinSeleccion,
                    .regimen_fiscal_texto = Etiqueta.SinSeleccion,
                    .regimen_fiscal_tabla = EmpresasPos.ObtenerRegimenFiscalDeEmpresa(empresaId),
                    .regimen_fiscal_empresa = regimenEmpresa,
                    .regimen_fiscal_efectivo = CatalogosSat.ClaveRegimenFiscal(regimenEmpresa),
                    .empresa_fiscal_id = Nothing,
                    .telefono = "", .telefono_dos = "", .telefono_tres = "", .horario = "",
                    .logotipo = "", .logotipo_url = "", .logotipo_secure_url = "", .hexagono_sat = CatalogosSat.AjustarHexagonoSat(Nothing),
                    .activo = False, .esServidor = False}
            Else
                ' Existing branches are read through EmpresasPos.ObtenerSucursal.
                resp.Data = EmpresasPos.ObtenerSucursal(id)
            End If
            resp.Exito = True
        Catch ex As Exception
            resp.Exito = False
            resp.Mensaje = ex.Message
        End Try
        Return JsonSerializer.Serialize(resp)
    End Function

    <WebMethod>
    Public Shared Function InsertarAEsucursales(sucursal As SucursalDTO, regimenEtiqueta As String, certificados As CertificadosFiscalesDTO) As String
        Dim respuesta As New OperacionRespuestaDTO

        Try
            ' Se guarda el regimen de la tabla; si no viene, la etiqueta que se ve en pantalla.
            sucursal.Regimen_Fiscal_clave = If(Not String.IsNullOrEmpty(sucursal.Regimen_Fiscal_tabla), sucursal.Regimen_Fiscal_tabla, regimenEtiqueta)
            ' The same message is returned for new and edited branches.
            Dim id As Integer = SucursalPos.InsertarAEsucursales(sucursal, certificados)
            respuesta.Exito = True
            respuesta.Id = id
            respuesta.Mensaje = "Sucursal guardada correctamente."
        Catch ex As Exception
            respuesta.Mensaje = ex.Message
        End Try

        Return JsonSerializer.Serialize(respuesta)
    End Function

End Class
