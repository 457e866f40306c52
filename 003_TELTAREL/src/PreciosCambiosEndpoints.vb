' Exposes a GET endpoint that tells the client which of the article ids it lists have changed
' price since a given generation, and returns the current generation with the answer. The
' comma-separated id list is parsed leniently. The current generation is read even when no id is
' valid, and the database is opened only when at least one id remains. Any exception is returned
' as a 400 carrying its message.
Imports System.Collections.Generic
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Npgsql

Namespace TELTAREL
Public Class PreciosCambiosResponseDTO
    Public Property Gen As Long
    Public Property Articulos As List(Of Integer)
End Class

''' <summary>Delta de precios: el cliente pregunta que articulos, de los
''' que indica, cambiaron desde la generacion "desde", y recibe tambien la
''' generacion actual.</summary>
Public Module PreciosCambiosEndpoints

    Sub Mapear(app As WebApplication)
        app.MapGet(
            "/api/precios/cambios",
            Function(desde As Long?, articulos As String, clienteId As Integer?) As IResult
                Try
                    Dim ids = New List(Of Integer)
                    ' A missing parameter becomes an empty string, so it yields no ids. Blank,
                    ' non-numeric and non-positive pieces are dropped, so "5, x,0,7" gives [5, 7].
                    For Each p In If(articulos, "").Split(","c)
                        Dim i As Integer
                        If Integer.TryParse(p.Trim(), i) AndAlso i > 0 Then ids.Add(i)
                    Next

                    ' The generation is returned even when the list is empty, so the client can
                    ' still advance its marker.
                    Dim gen As Long = GeneracionesCambios.PreciosAlMomento()
                    Dim cambiados As New List(Of Integer)
                    If ids.Count > 0 Then
                        Using mainConn = Conexion.ObtenerConexion()
                            mainConn.Open()
                            ' A missing desde is passed as 0, and the transaction argument is
                            ' Nothing.
                            cambiados = PreciosCambiosPos.ArticulosCambiadosDesde(mainConn, Nothing, desde.GetValueOrDefault(), ids, clienteId)
                        End Using
                    End If

                    Return Results.Ok(New PreciosCambiosResponseDTO With {.Gen = gen, .Articulos = cambiados})
                Catch ex As Exception
                    Return Results.BadRequest(New ErrorResponseDTO With {.Mensaje = ex.Message})
                End Try
            End Function)
    End Sub

End Module
End Namespace
