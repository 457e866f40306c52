Imports System.Globalization
Imports System.Text
Imports Npgsql

''' <summary>
''' Operaciones del lado servidor para el lector de la Constancia Fiscal.
''' Resuelve la clave del catálogo de régimen fiscal a partir del texto leído del PDF.
''' La consulta es de solo lectura (solo SELECT); no escribe nada en la base de datos.
''' </summary>
Public Module ConstanciaFiscalServerPos

    ''' <summary>Busca en el catálogo de Régimen Fiscal la clave cuya descripción aparezca en
    ''' el texto crudo del régimen. Devuelve Nothing si el texto está vacío o no hay
    ''' coincidencia, para que el usuario seleccione el régimen a mano.</summary>
    Public Function ResolverClaveRegimen(textoRegimen As String) As String
        ' Blank text returns before any connection is opened.
        If String.IsNullOrWhiteSpace(textoRegimen) Then Return Nothing

        ' Normalizamos a mayúsculas y sin acentos para comparar.
        Dim textoLimpio As String = NormalizarParaComparar(textoRegimen)

        Using conn = Conexion.ObtenerConexion()
            conn.Open()
            ' Solo lectura: catálogo de regímenes activos.
            Using cmd As New NpgsqlCommand("SELECT clave, descripcion FROM cat_sat_regimen_fiscal WHERE activo=true", conn)
                Using reader = cmd.ExecuteReader()
                    ' The first matching row is returned, and the query has no ORDER BY, so if two
                    ' descriptions are both contained in the text, which key comes back depends on
                    ' the row order the database returns.
                    While reader.Read()
                        Dim clave As String = reader.GetString(0)
                        ' Both sides go through the same normalization, so accents and letter case
                        ' in either the PDF or the catalog do not affect the match.
                        Dim descripcion As String = NormalizarParaComparar(reader.GetString(1))
                        ' Coincide si el texto leído contiene la descripción del catálogo.
                        If textoLimpio.Contains(descripcion) Then
                            Return clave
                        End If
                    End While
                End Using
            End Using
        End Using

        ' Sin coincidencia en el catálogo.
        Return Nothing
    End Function

    Private Function NormalizarParaComparar(texto As String) As String
        ' FormD splits an accented letter into its base letter plus a combining mark, which the
        ' loop then drops. Example: "régimen" becomes "REGIMEN".
        Dim descompuesto As String = texto.ToUpperInvariant().Normalize(NormalizationForm.FormD)
        Dim sb As New StringBuilder()
        For Each c As Char In descompuesto
            ' Quita las marcas diacríticas (las tildes) y deja las letras base.
            If CharUnicodeInfo.GetUnicodeCategory(c) <> UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString()
    End Function

End Module
