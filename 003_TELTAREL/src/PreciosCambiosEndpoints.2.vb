' Maps one GET endpoint that reports which of a client-supplied set of article ids have price
' changes since a given generation number, together with the current generation. The id list is
' parsed first, then the generation is read, and the database is queried only when at least one
' valid id remains.
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Namespace TELTAREL
Public Module PreciosCambiosEndpoints
    Public Sub Mapear(ByVal app As WebApplication)
        app.MapGet("/api/precios/cambios",
            Function(ByVal desde As Long?, ByVal articulos As String, ByVal clienteId As Integer?) As IResult
                Try
                    ' Parsear articulos (formato "1,5,12")
                    Dim soloArticulos As New List(Of Integer)()
                    ' A null list becomes an empty string; entries that fail to parse or are zero
                    ' or negative are dropped, so "1, x,-3,5" yields 1 and 5.
                    Dim partes As String() = (If(articulos, "")).Split(","c)
                    For Each p In partes
                        Dim v As Integer
                        If Integer.TryParse(p.Trim(), v) AndAlso v > 0 Then
                            soloArticulos.Add(v)
                        End If
                    Next
                    ' Gen actual (snapshot al momento de la consulta)
                    Dim genActual As Long = GeneracionesCambios.PreciosAlMomento()
                    ' Cambios desde "desde"
                    Dim cambiados As List(Of Integer) = New List(Of Integer)()
                    ' With no valid ids the connection is never opened and the response carries an
                    ' empty list alongside the current generation.
                    If soloArticulos.Count > 0 Then
                        Using cn = Conexion.ObtenerConexion()
                            cn.Open()
                            ' A missing desde counts as 0.
                            cambiados = PreciosCambiosPos.ArticulosCambiadosDesde(cn, Nothing, desde.GetValueOrDefault(), soloArticulos, clienteId)
                        End Using
                    End If
                    Return Results.Ok(New PreciosCambiosResponseDTO With {
                        .Gen = genActual,
                        .Articulos = cambiados
                    })
                Catch ex As Exception
                    ' Any failure, including connection errors, comes back as 400 with the
                    ' exception message.
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub
End Module
End Namespace
