' Exposes the Kepler integration over HTTP: a set of minimal-API routes, registered on the web
' application, for reading status, types, equivalences, shipments and attempts, and for sending
' documents, cancelling shipments and saving configuration. Each handler first asks
' PermisosApi.Denegado for a denial result and returns it unchanged when one comes back. Otherwise
' it passes request values, with defaults filled in, to KeplerPos and wraps the outcome in an
' IResult. The request classes below are the JSON bodies of the POST routes, and
' EnvioKeplerRequest turns its body into a KeplerPos.PeticionKepler before sending.
Imports System.Collections.Generic
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http

Namespace TELTAREL
Public Module KeplerEndpoints

    ''' <summary>
    ''' Registers all routes on the given application. It must run during startup, before the
    ''' application starts serving, so that the routes exist when requests arrive.
    ''' </summary>
    Public Sub Mapear(app As WebApplication)

        ' -- consultas --

        app.MapGet("/api/kepler/estado",
            Function() As IResult
                Dim niegueEstado = PermisosApi.Denegado("keplerConfig")
                If niegueEstado IsNot Nothing Then Return niegueEstado
                ' Only this query catches exceptions and turns them into a 400 with the message.
                ' The other GET handlers let exceptions from KeplerPos propagate.
                Try
                    Return Results.Ok(KeplerPos.Estado())
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapGet("/api/kepler/tipos",
            Function() As IResult
                ' Both permission names are passed, so the rule for combining them is decided
                ' inside Denegado.
                Dim niegueTipos = PermisosApi.Denegado("keplerConfig", "keplerEnviar")
                If niegueTipos IsNot Nothing Then Return niegueTipos
                Return Results.Ok(DataTableJson.AJson(KeplerPos.ObtenerTipos()))
            End Function)

        app.MapGet("/api/kepler/equivalencias",
            Function(entidad As String) As IResult
                Dim niegueEquiv = PermisosApi.Denegado("keplerConfig")
                If niegueEquiv IsNot Nothing Then Return niegueEquiv
                ' A missing entidad query parameter arrives as Nothing and is passed on as an
                ' empty string.
                Return Results.Ok(DataTableJson.AJson(KeplerPos.ObtenerEquivalencias(If(entidad, ""))))
            End Function)

        app.MapGet("/api/kepler/envios",
            Function(estado As String, empresaId As Integer?, desde As Date?, hasta As Date?, limite As Integer?) As IResult
                Dim niegueEnvios = PermisosApi.Denegado("keplerConfig", "keplerEnviar")
                If niegueEnvios IsNot Nothing Then Return niegueEnvios
                Return Results.Ok(DataTableJson.AJson(
                    KeplerPos.ObtenerEnvios(If(estado, ""), If(empresaId, 0), desde, hasta, If(limite, 200))))
            End Function)

        app.MapGet("/api/kepler/envios/{id:long}/intentos",
            Function(id As Long) As IResult
                Dim niegueIntentos = PermisosApi.Denegado("keplerConfig")
                If niegueIntentos IsNot Nothing Then Return niegueIntentos
                Return Results.Ok(DataTableJson.AJson(KeplerPos.ObtenerIntentos(id)))
            End Function)

        ' -- acciones --

        app.MapPost("/api/kepler/documento",
            Function(req As EnvioKeplerRequest) As IResult
                Dim niegueDoc = PermisosApi.Denegado("keplerEnviar")
                If niegueDoc IsNot Nothing Then Return niegueDoc
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Peticion vacia"})
                Try
                    Dim r = KeplerPos.EnviarDocumento(req.APeticion())
                    ' A result already marked YaEnviado is returned whole with a 409, so the
                    ' caller still gets its data. Any other failure returns a 409 that carries
                    ' only the error text.
                    If r.Ok Then Return Results.Ok(r)
                    If r.YaEnviado Then Return Results.Conflict(r)
                    Return Results.Conflict(New ErrorResponseDTO With {.Mensaje = r.Error})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/kepler/cancelar",
            Function(req As CancelacionKeplerRequest) As IResult
                Dim niegueCanc = PermisosApi.Denegado("keplerEnviar")
                If niegueCanc IsNot Nothing Then Return niegueCanc
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Peticion vacia"})
                ' A motivo that is only whitespace is rejected here, before Cancelar is called.
                If String.IsNullOrWhiteSpace(req.Motivo) Then
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "El motivo de cancelacion es obligatorio"})
                End If
                Try
                    Dim r = KeplerPos.Cancelar(req.EnvioId, req.Motivo, req.UsuarioId)
                    If r.Ok Then Return Results.Ok(r)
                    Return Results.Conflict(New ErrorResponseDTO With {.Mensaje = r.Error})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)

        app.MapPost("/api/kepler/configuracion",
            Function(req As ConfiguracionKeplerRequest) As IResult
                Dim niegueConfig = PermisosApi.Denegado("keplerConfig")
                If niegueConfig IsNot Nothing Then Return niegueConfig
                If req Is Nothing Then Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = "Peticion vacia"})
                Try
                    KeplerPos.GuardarConfiguracion(req.UrlBase, req.Activo, req.Datasource, req.TimeoutSegundos)
                    ' After saving, the current state is read back and returned, so the response
                    ' shows the stored configuration.
                    Return Results.Ok(KeplerPos.Estado())
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module

''' <summary>
''' Solicitud de envio a Kepler.
''' </summary>
Public Class EnvioKeplerRequest
    Public Property Tipo As String = ""
    Public Property EmpresaId As Integer = 0
    Public Property OrigenTabla As String = ""
    Public Property OrigenId As Long?
    Public Property Fecha As Date?
    Public Property Tercero As String = ""
    Public Property Referencia As String = ""
    Public Property Comentario As String = ""
    Public Property Moneda As String = "PESOS"
    Public Property Paridad As Decimal = 1
    Public Property Importe As Decimal = 0
    Public Property Plazo As Integer = 0
    Public Property Condiciones As String = ""
    Public Property AlmacenKepler As String = ""
    Public Property UsuarioId As Integer?
    ''' <summary>
    ''' Partidas and Cartera default to Nothing. APeticion copies their items only when a list was
    ''' sent.
    ''' </summary>
    Public Property Partidas As List(Of KeplerPos.PartidaKepler) = Nothing
    Public Property Cartera As List(Of KeplerPos.CarteraKepler) = Nothing

    ''' <summary>
    ''' Builds the PeticionKepler that EnviarDocumento receives. It replaces strings that a JSON
    ''' body set to null with empty strings, so downstream code gets no Nothing text.
    ''' </summary>
    Public Function APeticion() As KeplerPos.PeticionKepler
        Dim req As New KeplerPos.PeticionKepler With {
            .TipoCodigo = If(Tipo, ""),
            .EmpresaId = EmpresaId,
            .OrigenTabla = If(OrigenTabla, ""),
            .OrigenId = OrigenId}
        ' peticion ends up as the same object as req. It is only a second reference and not a
        ' copy.
        Dim peticion As KeplerPos.PeticionKepler
        ' Without a date, the document takes today's date at the moment of conversion.
        req.Fecha = If(Fecha, Date.Today)
        req.Tercero = If(Tercero, "")
        req.Referencia = If(Referencia, "")
        req.Comentario = If(Comentario, "")
        ' Both the property default and this check give "PESOS". A null, empty or blank value sent
        ' in the body falls back to it as well.
        req.Moneda = If(String.IsNullOrWhiteSpace(Moneda), "PESOS", Moneda)
        ' A parity of 0 becomes 1, because zero is treated as a missing value. A negative parity,
        ' for example -2, passes through unchanged.
        req.Paridad = If(Paridad = 0, 1D, Paridad)
        req.Importe = Importe
        req.Plazo = Plazo
        req.Condiciones = If(Condiciones, "")
        req.AlmacenKepler = If(AlmacenKepler, "")
        req.UsuarioId = UsuarioId
        peticion = req
        ' Items are appended to the lists on the new request instead of replacing those lists.
        If Partidas IsNot Nothing Then peticion.Partidas.AddRange(Partidas)
        If Cartera IsNot Nothing Then peticion.Cartera.AddRange(Cartera)
        Return peticion
    End Function
End Class

''' <summary>
''' Solicitud de cancelacion de un envio (documentos o cobros). Registra el motivo obligatorio.
''' </summary>
Public Class CancelacionKeplerRequest
    ''' <summary>
    ''' EnvioId defaults to 0 when the body omits it, and that 0 is passed to Cancelar as is.
    ''' </summary>
    Public Property EnvioId As Long = 0
    Public Property Motivo As String = ""
    Public Property UsuarioId As Integer?
End Class

''' <summary>
''' Solicitud de alta/actualizacion de la configuracion de la integracion Kepler.
''' </summary>
Public Class ConfiguracionKeplerRequest
    ''' <summary>
    ''' These values reach GuardarConfiguracion without any validation in this handler.
    ''' </summary>
    Public Property UrlBase As String = ""
    Public Property Activo As Boolean = False
    Public Property Datasource As String = ""
    Public Property TimeoutSegundos As Integer = 0
End Class
End Namespace
