''' <summary>Resultado de la importación de una tabla.</summary>
Public Class TablaImportadaChecadorDTO
    Public Property TablaOrigen As String = ""
    Public Property TablaDestino As String = ""
    ''' <summary>
    ''' Free text naming how the table was copied; nothing here limits its values.
    ''' </summary>
    Public Property Estrategia As String = ""
    ''' <summary>
    ''' Rows read from the source, counted apart from how many were written.
    ''' </summary>
    Public Property Leidas As Long
    ''' <summary>Filas escritas realmente en la base destino.</summary>
    Public Property Insertadas As Long
    ''' <summary>Filas que no se insertaron porque ya existían (el destino gana).</summary>
    Public Property Omitidas As Long
    ''' <summary>Filas de reintegración sin llave natural o propietario y por tanto sin oficio — informativo.</summary>
    Public Property SinLlave As Long
    ''' <summary>Registros hijos cuyo registro padre no existe en el destino (no se suben — tabla rota en el origen).</summary>
    Public Property Huerfanas As Long
    ''' <summary>Mensaje de error si la tabla falló; vacío si salió bien.</summary>
    Public Property [Error] As String = ""
End Class
