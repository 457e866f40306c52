Option Explicit On
Option Infer Off
''' <summary>
''' Representa una columna de un DataTable serializado a JSON.
''' </summary>
Public Class ColumnaJsonDTO
    Public Property Nombre As String
    ''' <summary>
    ''' Holds the type's full name; DeJson falls back to String when it cannot resolve it.
    ''' </summary>
    Public Property Tipo As String
End Class

Public Class DataTableJsonDTO
    Public Property Columnas As New List(Of ColumnaJsonDTO)
    Public Property Filas As New List(Of List(Of Object))
End Class
