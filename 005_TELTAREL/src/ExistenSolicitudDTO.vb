''' <summary>
''' DTO para solicitar en la central cuáles PKs de este satélite ya existen.
''' </summary>
Public Class ExistenSolicitudDTO
    ''' <summary>
    ''' Código del DESTINO (central), lo llena la central al complementar la solicitud.
    ''' </summary>
    Public Property Codigo As String = ""
    ''' <summary>
    ''' Token del DESTINO (central), lo llena la central al complementar la solicitud.
    ''' </summary>
    Public Property Token As String = ""
    ''' <summary>
    ''' Tablas a consultar: por cada tabla, la lista de PKs que este satélite tiene.
    ''' </summary>
    Public Property Tablas As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))()
End Class
