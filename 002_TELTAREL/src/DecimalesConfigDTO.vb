''' <summary>
''' DTO para decimales y formato de fecha del sistema.
''' </summary>
Friend Class DecimalesConfigDTO
    ''' <summary>
    ''' Integer fields, so a value missing from the payload leaves zero here.
    ''' </summary>
    Public Property DecimalesGeneral As Integer
    Public Property DecimalesFiscal As Integer
    Public Property FormatoFecha As String
End Class
