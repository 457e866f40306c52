' Page methods for the branch screen, forwarding to SucursalPos, EmpresasPos and AlmacenesPos and
' returning OperacionRespuestaDTO as JSON. InsertarAEsucursales and AsignarAlmacen serialize with
' JavaScriptSerializer, and the other methods use System.Text.Json.
Imports System.Text.Json
Imports System.Web.Services
Imports System.Web.UI

Partial Public Class Sucursales
    Inherits PaginaBase

    <WebMethod>
    Public Shared Function ObtenerSucursal(id As Integer) As String
        Dim resp As New OperacionRespuestaDTO
        Try
            ' A missing id makes SucursalPos throw "No existe la sucursal.", which comes back here
            ' as the message.
            resp.Data = SucursalPos.ObtenerSucursal(id)
            resp.Exito = True
        Catch ex As Exception
            resp.Exito = False
            resp.Mensaje = ex.Message
        End Try
        Return JsonSerializer.Serialize(resp)
    End Function

    <WebMethod()>
    Public Shared Function InsertarAEsucursales(cls As SucursalDTO, regimen As String, certificados As CertificadosFiscalesDTO) As String

        Dim respuesta As New OperacionRespuestaDTO

        Try

            ' On success only Exito is set; the id of the new or updated branch is not copied into
            ' the reply.
            SucursalPos.InsertarAEsucursales(cls, certificados)

            respuesta.Exito = True

            Return (New System.Web.Script.Serialization.JavaScriptSerializer).Serialize(respuesta)
        Catch ex As Exception
            respuesta.Exito = False
            respuesta.Mensaje = ex.Message

            Return (New System.Web.Script.Serialization.JavaScriptSerializer).Serialize(respuesta)
        End Try

    End Function

    ' Devuelve el codigo que tendra la siguiente alta de sucursal. Se consulta
    ' al abrir el modal de nueva sucursal.
    <WebMethod>
    Public Shared Function SiguienteCodigoSucursal() As String
        Dim resp As New OperacionRespuestaDTO
        Try
            ' The next code is returned under Data.codigo.
            resp.Data = New With {.codigo = EmpresasPos.SiguienteCodigoSucursal()}
            resp.Exito = True
        Catch ex As Exception
            resp.Mensaje = ex.Message
        End Try
        Return JsonSerializer.Serialize(resp)
    End Function

    ' Elimina la sucursal del id mandado.
    <WebMethod>
    Public Shared Function EliminarSucursal(id As Integer) As String
        Dim resp As New OperacionRespuestaDTO
        Try
            ' A failure comes back as the message, with Exito left unset.
            SucursalPos.EliminarSucursal(id)
            resp.Exito = True
            resp.Mensaje = "Sucursal eliminada."
        Catch ex As Exception
            resp.Mensaje = ex.Message
        End Try
        Return JsonSerializer.Serialize(resp)
    End Function

    ' Asigna una sucursal al almacen y activa el almacen en cat_almacenes.
    <WebMethod()>
    Public Shared Function AsignarAlmacen(id As Integer) As String
        Dim respuesta As New OperacionRespuestaDTO

        Try
            ' The id is passed straight to AlmacenesPos.ActualizarAAlmacen.
            AlmacenesPos.ActualizarAAlmacen(id)
            respuesta.Exito = True

            Return (New System.Web.Script.Serialization.JavaScriptSerializer).Serialize(respuesta)
        Catch ex As Exception
            respuesta.Exito = False
            respuesta.Mensaje = ex.Message

            Return (New System.Web.Script.Serialization.JavaScriptSerializer).Serialize(respuesta)
        End Try

    End Function

End Class
