' Exposes two HTTP endpoints through the minimal-API style that help a point-of-sale screen build
' a customer from a SAT tax-status certificate. The routes exist only after Mapear has run on the
' WebApplication. The GET route turns a regime text into its SAT key through
' ConstanciaFiscalServerPos.ResolverClaveRegimen. The POST route checks permissions, decodes a
' base64 PDF and caps its size, then reads it with ConstanciaFiscalPos.LeerConstanciaDesdeBytes.
' It copies the result into LeerConstanciaResponseDTO and fills RegimenClave with the same
' resolver, storing nothing between requests.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL

Public Module ConstanciaFiscalEndpoints

    ' Tope de 10 MB para el archivo de la constancia.
    Private Const TopeBytesConstancia As Integer = 10 * 1024 * 1024

    Public Sub Mapear(app As WebApplication)

        ' =========================================================
        '  GET /api/constancia-fiscal/resolver-clave-regimen?texto=...
        ' =========================================================
        ' Recibe el texto literal del regimen y devuelve su clave SAT.
        ' 404 si no se identifica el regimen -- la pantalla pide entonces
        ' que lo elijan a mano.
        app.MapGet("/api/constancia-fiscal/resolver-clave-regimen", Function(textoRegimen As String) As IResult
                                                                        ' The string parameter is bound by ASP.NET Core from
                                                                        ' the query-string key matching its own name,
                                                                        ' textoRegimen, and is passed unchanged to the same
                                                                        ' resolver the POST route uses.
                                                                        Dim clave = ConstanciaFiscalServerPos.ResolverClaveRegimen(textoRegimen)
                                                                        ' Only a Nothing key produces the 404. Any other
                                                                        ' value, even an empty string, is returned as 200
                                                                        ' inside ClaveRegimenResponseDTO.
                                                                        If clave Is Nothing Then
                                                                            Return Results.NotFound()
                                                                        End If
                                                                        Return Results.Ok(New ClaveRegimenResponseDTO With {
                                                                            .Clave = clave
                                                                        })
                                                                    End Function)

        ' =========================================================
        '  POST /api/constancia-fiscal/leer
        ' =========================================================
        ' El POS sube la constancia de situacion fiscal (PDF) y aqui se
        ' extraen los datos que ayudan a generar el cliente: RFC, CURP,
        ' regimenes activos, domicilio y codigo postal. No guarda nada:
        ' condensa y devuelve.
        app.MapPost("/api/constancia-fiscal/leer", Function(req As LeerConstanciaRequestDTO) As IResult
                                                       ' These permission names are all handed to
                                                       ' PermisosApi.Denegado in one call, so adding or
                                                       ' removing a name changes which callers can reach
                                                       ' the PDF reading below.
                                                       Dim faltantes As String() = {"posEmpresas", "configuracionEmpresa", "posClientes",
                                                                                    "posCatalogoClientes", "posProveedores",
                                                                                    "posCatalogoProveedores", "posVenta",
                                                                                    "posClienteValidarSat"}
                                                       ' Denegado returns Nothing to let the request
                                                       ' continue, or an IResult that is sent back
                                                       ' unchanged. The check runs before any body
                                                       ' validation or decoding.
                                                       Dim permisoRechazo = PermisosApi.Denegado(faltantes)
                                                       If permisoRechazo IsNot Nothing Then
                                                           Return permisoRechazo
                                                       End If

                                                       ' A missing body, or a PdfBase64 that is empty or
                                                       ' only whitespace, gets a 400 before any decoding
                                                       ' work.
                                                       If req Is Nothing OrElse String.IsNullOrWhiteSpace(req.PdfBase64) Then
                                                           Return Results.BadRequest(New ErrorResponseDTO With {
                                                               .Mensaje = "No llego el PDF de la constancia."
                                                           })
                                                       End If

                                                       ' --- decodificar el PDF --- (tolera el prefijo data-URL del navegador)
                                                       Dim bytes As Byte()
                                                       Try
                                                           Dim b64 = req.PdfBase64.Trim()
                                                           Dim coma = b64.IndexOf(","c)
                                                           ' A browser value such as
                                                           ' "data:application/pdf;base64,AAAA" keeps only
                                                           ' "AAAA" after the first comma. Without a comma,
                                                           ' coma is -1, the prefix stays, and FromBase64String
                                                           ' rejects it as invalid base64.
                                                           If b64.StartsWith("data:", StringComparison.OrdinalIgnoreCase) AndAlso coma > 0 Then
                                                               b64 = b64.Substring(coma + 1)
                                                           End If
                                                           ' FromBase64String throws FormatException for bad
                                                           ' characters or padding, and the Catch turns that
                                                           ' into a 400. Other exception types are not caught
                                                           ' here.
                                                           bytes = Convert.FromBase64String(b64)
                                                       Catch ex As FormatException
                                                           Return Results.BadRequest(New ErrorResponseDTO With {
                                                               .Mensaje = "El archivo no llego completo (base64 invalido)."
                                                           })
                                                       End Try

                                                       ' The cap applies to decoded bytes: 10 * 1024 * 1024
                                                       ' = 10,485,760. A file of exactly that size passes
                                                       ' because the test is strictly greater, and its
                                                       ' base64 text is about a third longer.
                                                       If bytes.Length > TopeBytesConstancia Then
                                                           Return Results.BadRequest(New ErrorResponseDTO With {
                                                               .Mensaje = "El PDF pesa demasiado para ser una constancia del SAT (tope 10 MB)."
                                                           })
                                                       End If

                                                       ' --- leer la constancia ---
                                                       Dim datos As ConstanciaFiscalPos.ConstanciaFiscalDTO
                                                       Try
                                                           ' Any exception from the reader, not only format
                                                           ' errors, becomes a 400 whose message appends
                                                           ' ex.Message, so the reader's own error text is
                                                           ' shown to the client.
                                                           datos = ConstanciaFiscalPos.LeerConstanciaDesdeBytes(bytes)
                                                       Catch ex As Exception
                                                           Return Results.BadRequest(New ErrorResponseDTO With {
                                                               .Mensaje = "No fue posible leer el PDF: " & ex.Message
                                                           })
                                                       End Try

                                                       ' A field-by-field copy of the reader's result. A
                                                       ' field added to the reader's DTO reaches the client
                                                       ' only if it is also added to
                                                       ' LeerConstanciaResponseDTO and assigned here.
                                                       Dim salida As New LeerConstanciaResponseDTO With {
                                                           .Rfc = datos.Rfc,
                                                           .Curp = datos.Curp,
                                                           .EsPersonaFisica = datos.EsPersonaFisica,
                                                           .NombreCompleto = datos.NombreCompleto,
                                                           .RegimenesActivos = datos.RegimenesActivos,
                                                           .CodigoPostal = datos.CodigoPostal,
                                                           .TipoVialidad = datos.TipoVialidad,
                                                           .NombreVialidad = datos.NombreVialidad,
                                                           .NumeroExterior = datos.NumeroExterior,
                                                           .NumeroInterior = datos.NumeroInterior,
                                                           .Direccion = datos.Direccion,
                                                           .Colonia = datos.Colonia,
                                                           .Localidad = datos.Localidad,
                                                           .Municipio = datos.Municipio,
                                                           .EntidadFederativa = datos.EntidadFederativa,
                                                           .Correo = datos.Correo,
                                                           .Telefono = datos.Telefono,
                                                           .Advertencias = datos.Advertencias
                                                       }

                                                       ' Resuelve el primer regimen activo contra el catalogo SAT (campo
                                                       ' "RegimenClave" del response) para no obligar al usuario a buscarlo a mano.
                                                       ' Si nada matchea, lo agrega como advertencia.
                                                       For Each r In datos.RegimenesActivos
                                                           ' Regimes are tried in the reader's order, and the
                                                           ' first one that resolves wins. For example, with
                                                           ' ["A", "B"] where only "B" resolves, RegimenClave
                                                           ' takes B's key and no warning is added.
                                                           Dim clave = ConstanciaFiscalServerPos.ResolverClaveRegimen(r)
                                                           If clave IsNot Nothing Then
                                                               salida.RegimenClave = clave
                                                               Exit For
                                                           End If
                                                       Next
                                                       ' RegimenClave is still empty here only when no
                                                       ' regime resolved. The warning quotes the first
                                                       ' listed regime although every regime was tried, and
                                                       ' nothing is added when the list is empty.
                                                       If salida.RegimenClave = "" AndAlso datos.RegimenesActivos.Count > 0 Then
                                                           salida.Advertencias.Add("No se pudo emparejar el regimen '" & datos.RegimenesActivos(0) & "' contra el catalogo SAT -- selecciona el regimen fiscal a mano.")
                                                       End If

                                                       ' Warnings never change the status code, so a PDF
                                                       ' that reads but matches no regime still returns 200
                                                       ' with RegimenClave empty.
                                                       Return Results.Ok(salida)
                                                   End Function)

    End Sub

End Module

''' <summary>
''' Body of the GET route's 200 response; its 404 carries no body.
''' </summary>
Public Class ClaveRegimenResponseDTO
    Public Property Clave As String
End Class

''' <summary>
''' Request body of the POST route. PdfBase64 may be plain base64 or a data URL whose payload
''' follows the first comma.
''' </summary>
Public Class LeerConstanciaRequestDTO
    Public Property PdfBase64 As String
End Class

Public Class LeerConstanciaResponseDTO
    ''' <summary>
    ''' Strings default to "" and lists to new empty lists, so a fresh instance serializes without
    ''' nulls. The POST route still overwrites each of these with whatever the reader returned.
    ''' </summary>
    Public Property Rfc As String = ""
    Public Property Curp As String = ""
    ''' <summary>
    ''' Has no initializer, so it stays False unless the reader's result sets it.
    ''' </summary>
    Public Property EsPersonaFisica As Boolean
    Public Property NombreCompleto As String = ""
    Public Property RegimenesActivos As List(Of String) = New List(Of String)

    ' Clave SAT del primer regimen activo que matcheo contra el catalogo.
    ' Vacio si nada matcheo; en ese caso se agrega una advertencia.
    Public Property RegimenClave As String = ""

    ' Domicilio FISCAL.
    Public Property CodigoPostal As String = ""
    Public Property TipoVialidad As String = ""
    Public Property NombreVialidad As String = ""
    Public Property NumeroExterior As String = ""
    Public Property NumeroInterior As String = ""
    Public Property Direccion As String = ""
    Public Property Colonia As String = ""
    Public Property Localidad As String = ""
    Public Property Municipio As String = ""
    Public Property EntidadFederativa As String = ""
    Public Property Correo As String = ""
    Public Property Telefono As String = ""
    ''' <summary>
    ''' Receives the reader's Advertencias list in the POST route, which may then append a single
    ''' regime-matching warning to it.
    ''' </summary>
    Public Property Advertencias As List(Of String) = New List(Of String)
End Class

End Namespace
