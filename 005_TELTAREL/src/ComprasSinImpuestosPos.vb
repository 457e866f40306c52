' Handles purchase costs for suppliers whose purchases may be entered without taxes. It adds the
' supplier flag column, reads that flag per supplier, suggests an article's last cost together
' with its net from the article's tax factor, and turns a captured cost into its base.
' AsegurarEstructura uses the caller's open connection, while the lookups open their own through
' Conexion.ObtenerConexion.
Imports Npgsql

Public Class CostoSugeridoCompraDTO
    Public Property ArticuloId As Integer
    Public Property Base As Decimal
    Public Property Neto As Decimal
End Class

Public Module ComprasSinImpuestosPos

    Public Sub AsegurarEstructura(cn As NpgsqlConnection)
        ' IF NOT EXISTS lets this run repeatedly, and DEFAULT false fills existing suppliers so
        ' the column can be NOT NULL.
        Using cmd As New NpgsqlCommand("ALTER TABLE cat_proveedores ADD COLUMN IF NOT EXISTS capturar_sin_impuestos boolean NOT NULL DEFAULT false", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub
    Public Function ProveedorCapturaSinImpuestos(proveedorId As Integer) As Boolean
        Using cn = Conexion.ObtenerConexion() : cn.Open()
            Using cmd As New NpgsqlCommand("SELECT capturar_sin_impuestos FROM cat_proveedores WHERE id=@p", cn)
                cmd.Parameters.AddWithValue("@p", proveedorId)
                Dim o = cmd.ExecuteScalar()
                ' An unknown supplier id yields no row, so it reads as False, the same as an
                ' unflagged supplier.
                Return o IsNot Nothing AndAlso Not IsDBNull(o) AndAlso Convert.ToBoolean(o)
            End Using
        End Using
    End Function


    ' Costo sugerido del artículo (último costo) y su neto con impuestos.
    Public Function CostoSugerido(articuloId As Integer) As CostoSugeridoCompraDTO
        Dim d As New CostoSugeridoCompraDTO With {.ArticuloId = articuloId}
        Using cn = Conexion.ObtenerConexion() : cn.Open()
            Using cmd As New NpgsqlCommand("SELECT COALESCE(costo_ultimo,0) FROM cat_articulos WHERE id=@a", cn)
                cmd.Parameters.AddWithValue("@a", articuloId)
                Dim o = cmd.ExecuteScalar()
                ' Both a null cost and a missing article give a Base of 0.
                d.Base = If(o Is Nothing OrElse IsDBNull(o), 0D, Convert.ToDecimal(o))
            End Using
            ' Neto comes from Base through the article's tax factor, reusing the connection
            ' already open.
            d.Neto = ImpuestosPos.FactorArticulo(cn, Nothing, articuloId).NetoUnitario(d.Base)
        End Using
        Return d
    End Function


    ' Si la compra se captura sin impuestos, el costo capturado ya es la base;
    ' en caso contrario se convierte a su base unitaria sin impuestos.
    Public Function CostoCapturadoABase(f As ImpuestosPos.FactorImpuestos, costoCapturado As Decimal, capturaSinImpuestos As Boolean) As Decimal
        If capturaSinImpuestos Then Return costoCapturado
        Return f.BaseUnitaria(costoCapturado)
    End Function

End Module
