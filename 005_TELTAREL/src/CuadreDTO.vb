''' <summary>
''' Cuadre por tabla (conteo + suma).
''' </summary>
Public Class CuadreTablaDTO
    Public Property Tabla As String = ""
    ''' <summary>
    ''' Conteo and Suma cover only rows up to this value, so both sides must use the same Hasta to
    ''' be comparable.
    ''' </summary>
    Public Property Hasta As Long
    ''' <summary>
    ''' Conteo de filas hasta Hasta (del lado que arma el DTO).
    ''' </summary>
    Public Property Conteo As Long
    ''' <summary>
    ''' Suma sobre esas mismas filas.
    ''' </summary>
    Public Property Suma As Decimal
    ''' <summary>
    ''' Conteo que regresó la central.
    ''' </summary>
    Public Property ConteoCentral As Long
    ''' <summary>
    ''' Suma que regresó la central.
    ''' </summary>
    Public Property SumaCentral As Decimal
End Class

''' <summary>
''' Solicitud de cuadre hacia la central.
''' </summary>
Public Class CuadreSolicitudDTO
    ''' <summary>
    ''' Código del DESTINO (central), lo llena la central al complementar la solicitud.
    ''' </summary>
    Public Property Codigo As String = ""
    ''' <summary>
    ''' Token del DESTINO (central), lo llena la central al complementar la solicitud.
    ''' </summary>
    Public Property Token As String = ""
    ''' <summary>
    ''' Starts empty rather than Nothing, so a request with no tables still carries a list.
    ''' </summary>
    Public Property Tablas As List(Of CuadreTablaDTO) = New List(Of CuadreTablaDTO)()
    Public Property NotaSatelite As String = ""
    Public Property HistoriaSinSubir As Long
End Class
''' <summary>
''' Respuesta del cuadre.
''' </summary>
Public Class ResultadoCuadreDTO
    Public Property Ok As Boolean
    Public Property Texto As String = ""
    ''' <summary>
    ''' Per-table detail, with ConteoCentral and SumaCentral beside the station's own values.
    ''' </summary>
    Public Property Tablas As List(Of CuadreTablaDTO) = New List(Of CuadreTablaDTO)()
End Class
