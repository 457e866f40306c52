' Page methods for the link-rule screen and the pending queue; each forwards to EnlacesEmpresaPos
' and is serialized with System.Text.Json. Catalog and list calls return the data directly and let
' exceptions propagate. Rule writes and discards return OperacionRespuestaDTO with the exception
' text on failure. GenerarPendiente returns GenerarEnlaceResultadoDTO as is, because
' GenerarDestino already turns its own failures into a result.
Imports System.Text.Json
Imports System.Web.Services
Imports System.Web.UI

Partial Public Class EnlacesEmpresa
    Inherits PaginaBase

    ' ============================================================================
    ' REGLAS DE ENLACE
    ' ============================================================================

    <WebMethod>
    Public Shared Function EmpresasEnlace() As String
        ' Always read from the current schema; there is no schema argument.
        Return JsonSerializer.Serialize(EnlacesEmpresaPos.ObtenerEmpresasParaEnlace())
    End Function

    ''' <summary>Tipos de documento activos (catalogo de origen/destino). El esquema indica la
    ''' instalacion donde se consultan.</summary>
    <WebMethod>
    Public Shared Function TiposDocumentoEnlace(esquema As String) As String
        ' A blank or current schema reads locally. An unregistered schema makes EnEsquema throw,
        ' and the exception reaches the caller.
        Return JsonSerializer.Serialize(EnlacesEmpresaPos.ObtenerTiposDocumentoParaEnlace(esquema))
    End Function

    ''' <summary>Empresas de esta instalacion de otro esquema para las reglas cruzadas.</summary>
    <WebMethod>
    Public Shared Function EmpresasOtrosEsquemas() As String
        ' Each entry carries the lowest company id of its foreign schema, and the schema name in
        ' Esquema.
        Return JsonSerializer.Serialize(EnlacesEmpresaPos.ObtenerEmpresasDeOtrosEsquemas())
    End Function

    ''' <summary>Clientes/proveedores de una empresa. El esquema indica la instalacion donde se
    ''' consultan.</summary>
    <WebMethod>
    Public Shared Function ContrapartesEnlace(empresaId As Integer, esCliente As Boolean, esquema As String) As String
        ' esCliente chooses between the clients and the suppliers of that company.
        Return JsonSerializer.Serialize(EnlacesEmpresaPos.ObtenerContrapartes(empresaId, esCliente, esquema))
    End Function

    ''' <summary>Almacenes activos de una empresa, en forma de sucursal / almacen (consultados en
    ''' la instalacion del esquema).</summary>
    <WebMethod>
    Public Shared Function AlmacenesEmpresa(empresaId As Integer, esquema As String) As String
        Return JsonSerializer.Serialize(EnlacesEmpresaPos.ObtenerAlmacenesDeEmpresa(empresaId, esquema))
    End Function

    ''' <summary>Todos los puentes de la instalacion, con nombres legibles.</summary>
    <WebMethod>
    Public Shared Function LeerEnlaces() As String
        ' Active and inactive rules are both listed; cross-schema rules get their destination
        ' names from their own schema.
        Return JsonSerializer.Serialize(EnlacesEmpresaPos.ObtenerEnlaces())
    End Function

    ''' <summary>Inserta/actualiza un puente.</summary>
    <WebMethod>
    Public Shared Function InsertarAEnlaces(dto As EnlaceEmpresaDTO) As String
        Dim resp As New OperacionRespuestaDTO
        Try
            ' Id holds the saved rule's key, whether the rule is new or existing.
            resp.Id = EnlacesEmpresaPos.GuardarEnlace(dto)
            resp.Exito = True
            resp.Mensaje = "Regla de enlace guardada."
        Catch ex As Exception
            ' Validation failures from GuardarEnlace, such as the same origin and destination
            ' company, arrive here as the message, and Exito is left unset.
            resp.Mensaje = ex.Message
        End Try
        Return JsonSerializer.Serialize(resp)
    End Function

    <WebMethod>
    Public Shared Function CambiarEstadoEnlace(id As Integer, activo As Boolean) As String
        Dim resp As New OperacionRespuestaDTO
        Try
            EnlacesEmpresaPos.CambiarActivo(id, activo)
            resp.Exito = True
            ' The reply reports the new state in words.
            resp.Mensaje = "Regla de enlace " & If(activo, "ENCENDIDA", "APAGADA") & "."
        Catch ex As Exception
            resp.Mensaje = ex.Message
        End Try
        Return JsonSerializer.Serialize(resp)
    End Function

    <WebMethod>
    Public Shared Function EliminarEnlace(id As Integer) As String
        Dim resp As New OperacionRespuestaDTO
        Try
            ' EliminarEnlace only switches a rule off when it has pending history; the reply text
            ' is the same in both cases.
            EnlacesEmpresaPos.EliminarEnlace(id)
            resp.Exito = True
            resp.Mensaje = "Regla de enlace eliminada."
        Catch ex As Exception
            resp.Mensaje = ex.Message
        End Try
        Return JsonSerializer.Serialize(resp)
    End Function

    ' ============================================================================
    ' PENDIENTES
    ' ============================================================================

    <WebMethod>
    Public Shared Function LeerEnlacesPendientes() As String
        ' Unfiltered list, limited to the 500 newest pending rows.
        Return JsonSerializer.Serialize(EnlacesEmpresaPos.ObtenerPendientes())
    End Function

    ''' <summary>Genera el documento destino de un pendiente.</summary>
    <WebMethod>
    Public Shared Function GenerarPendiente(pendienteId As Long) As String
        ' Generation is signed for the session user.
        Return JsonSerializer.Serialize(EnlacesEmpresaPos.GenerarDestino(pendienteId, Sesion.UsuarioActualID))
    End Function

    <WebMethod>
    Public Shared Function DescartarPendiente(pendienteId As Long) As String
        Dim resp As New OperacionRespuestaDTO
        Try
            ' DescartarPendiente does not change a GENERADO row; the reply is the same either way.
            EnlacesEmpresaPos.DescartarPendiente(pendienteId, Sesion.UsuarioActualID)
            resp.Exito = True
            resp.Mensaje = "Pendiente descartado."
        Catch ex As Exception
            resp.Mensaje = ex.Message
        End Try
        Return JsonSerializer.Serialize(resp)
    End Function

End Class
