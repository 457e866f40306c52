' Looks up and bulk-loads a postal-code catalogue kept in cat_catalogo_cp. BuscarPorCP reads the
' rows for one code ordered by colonia. ImportarCatalogoCP replaces the whole table from a
' pipe-delimited text file inside a single transaction, then logs the count.
Imports System.Data
Imports System.IO
Imports Npgsql

Public Module CatalogoCPPos

    ''' <summary>
    ''' The code is matched as an exact string, so "1000" will not find "01000"; with no match the
    ''' table comes back with its five columns and no rows.
    ''' </summary>
    Public Function BuscarPorCP(codigoPostal As String) As DataTable
        Dim tabla As New DataTable()

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()

            Using da As New NpgsqlDataAdapter(
                "SELECT codigo_postal, colonia, municipio, estado, ciudad " &
                "FROM cat_catalogo_cp WHERE codigo_postal=@cp ORDER BY colonia", cn)

                da.SelectCommand.Parameters.AddWithValue("@cp", codigoPostal)
                da.Fill(tabla)
            End Using
        End Using

        Return tabla
    End Function

    ''' <summary>
    ''' Returns the number of accepted lines, not of distinct rows: two lines with the same code and
    ''' colonia both count, though the second only updates the first.
    ''' </summary>
    Public Function ImportarCatalogoCP(rutaArchivo As String) As Integer
        If Not File.Exists(rutaArchivo) Then
            Throw New FileNotFoundException("No se encontro el archivo de codigos postales.", rutaArchivo)
        End If

        Dim total As Integer = 0

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()

            ' Emptying and reloading share this transaction, so if any line fails the rollback
            ' keeps the previous catalogue instead of leaving the table empty.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Try
                    Using cmdLimpiar As New NpgsqlCommand("TRUNCATE TABLE cat_catalogo_cp", cn)
                        cmdLimpiar.Transaction = tx
                        cmdLimpiar.ExecuteNonQuery()
                    End Using

                    Using sr As New StreamReader(rutaArchivo, System.Text.Encoding.GetEncoding(1252))
                        Dim primera As Boolean = True
                        Dim linea As String
                        linea = sr.ReadLine()
                        While linea IsNot Nothing
                            ' The first line is treated as a header and skipped without checking
                            ' its contents.
                            If primera Then
                                primera = False
                            Else
                                Dim partes() As String = linea.Split("|"c)
                                ' Lines with fewer than seven fields are skipped silently; columns
                                ' are taken by position, with the code from field 6, colonia 1,
                                ' municipio 3, estado 4 and ciudad 5.
                                If partes.Length >= 7 Then
                                    Dim cp As String = partes(6).Trim()
                                    Dim colonia As String = partes(1).Trim()
                                    Dim municipio As String = partes(3).Trim()
                                    Dim estado As String = partes(4).Trim()
                                    Dim ciudad As String = partes(5).Trim()

                                    ' For example, a code of "1000" or a blank colonia drops the
                                    ' line; only five-character codes are stored.
                                    If cp.Length = 5 AndAlso colonia.Length > 0 Then
                                        Using cmd As New NpgsqlCommand(
                                            "INSERT INTO cat_catalogo_cp (codigo_postal, colonia, municipio, estado, ciudad) " &
                                            "VALUES (@cp,@col,@mun,@edo,@ciu) " &
                                            "ON CONFLICT (codigo_postal,colonia) DO UPDATE SET " &
                                            "municipio=EXCLUDED.municipio, estado=EXCLUDED.estado, ciudad=EXCLUDED.ciudad", cn)
                                            cmd.Transaction = tx
                                            cmd.Parameters.AddWithValue("@cp", cp)
                                            cmd.Parameters.AddWithValue("@col", colonia)
                                            ' A blank municipio, estado or ciudad is stored as
                                            ' NULL rather than as empty text.
                                            cmd.Parameters.AddWithValue("@mun", If(municipio.Length = 0, DBNull.Value, CType(municipio, Object)))
                                            cmd.Parameters.AddWithValue("@edo", If(estado.Length = 0, DBNull.Value, CType(estado, Object)))
                                            cmd.Parameters.AddWithValue("@ciu", If(ciudad.Length = 0, DBNull.Value, CType(ciudad, Object)))
                                            cmd.ExecuteNonQuery()
                                        End Using
                                        total += 1
                                    End If
                                End If
                            End If
                            linea = sr.ReadLine()
                        End While
                    End Using
                    tx.Commit()
                Catch ex As Exception
                    tx.Rollback()
                    Throw
                End Try
            End Using
        End Using

        ' This is reached only after a successful commit; a failed import rethrows before getting
        ' here, so nothing is logged.
        Bitacora.RegistrarBitacora("IMPORTAR", "catalogo_cp", "", total & " codigos postales importados desde " & rutaArchivo)
        Return total
    End Function

End Module
