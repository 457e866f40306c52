''' <summary>
''' Utilerías de texto compartidas por los conectores CartaPorte*.
''' </summary>
Public Module CartaPorteTexto
    ''' <summary>
    ''' Keeps only digit characters, and null gives "". For example, "C.P. 45-100" becomes "45100".
    ''' </summary>
    Function KDigitos(s As String) As String
        Return New String(If(s, "").Where(Function(ch) Char.IsDigit(ch)).ToArray())
    End Function
End Module
