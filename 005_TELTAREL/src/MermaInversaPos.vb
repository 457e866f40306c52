Imports Npgsql

Public Class CostoMermaInversaDTO
    Public Property ArticuloId As Integer
    ''' <summary>Origen: PROMEDIO, ULTIMO o NINGUNO (sin costo: requiere captura manual, no se asume nada).</summary>
    Public Property Origen As String = "NINGUNO"
    Public Property Base As Decimal
    Public Property Neto As Decimal
End Class

''' <summary>
''' Costo sugerido para la merma inversa (3d.9). El valor propuesto es el costo promedio
''' (fallback a ultimo); con la <c>Base</c> encontrada, el <c>Neto</c> aplica los impuestos
''' del producto.
''' </summary>
Public Module MermaInversaPos

    ''' <summary>Costo <c>Base</c> y <c>Neto</c> sugeridos para el articulo.</summary>
    Public Function CostoSugerido(articuloId As Integer) As CostoMermaInversaDTO
        ' The function name is the return variable. Every early Return hands back the DTO as
        ' filled so far.
        CostoSugerido = New CostoMermaInversaDTO With {.ArticuloId = articuloId}
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim promedio As Decimal
            Dim ultimo As Decimal
            Using cmd As New NpgsqlCommand(
                "SELECT COALESCE(costo_promedio,0), COALESCE(costo_ultimo,0) FROM cat_articulos WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Using dr = cmd.ExecuteReader
                    ' An unknown article keeps Origen NINGUNO with Base and Neto at 0.
                    If Not dr.Read Then Return CostoSugerido
                    promedio = dr.GetDecimal(0)
                    ultimo = dr.GetDecimal(1)
                End Using
            End Using

            ' The average cost wins over the last cost. A cost of zero or less counts as no cost.
            If promedio > 0D Then
                CostoSugerido.Base = promedio
                CostoSugerido.Origen = "PROMEDIO"
            ElseIf ultimo > 0D Then
                CostoSugerido.Base = ultimo
                CostoSugerido.Origen = "ULTIMO"
            Else
                ' No usable cost: Neto is not computed and stays 0.
                Return CostoSugerido
            End If
            ' Neto con los impuestos del articulo.
            CostoSugerido.Neto = ImpuestosPos.FactorArticulo(cn, Nothing, articuloId).NetoUnitario(CostoSugerido.Base)
        End Using
    End Function

End Module
