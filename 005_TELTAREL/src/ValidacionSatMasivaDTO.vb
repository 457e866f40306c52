' Data holders for bulk SAT validation: a package of text files with counts of customers included
' or left out, and a response made of rows plus totals by outcome.
Imports System.Collections.Generic

Public Class ArchivoValidacionSatDTO
    Public Property Nombre As String
    Public Property Contenido As String
    Public Property Renglones As Integer
End Class
''' <summary>
''' Incluidos and the Fuera counters count customers put into the files or left out, grouped by
''' reason.
''' </summary>
Public Class PaqueteValidacionSatDTO
    ''' <summary>
    ''' The list is created with the object, so callers can add files right away without a null
    ''' check.
    ''' </summary>
    Public Property Archivos As New List(Of ArchivoValidacionSatDTO)
    Public Property Incluidos As Integer
    Public Property FueraSinCp As Integer
    Public Property FueraRfc As Integer
    Public Property FueraYaValidados As Integer
End Class
Public Class RenglonRespuestaSatDTO
    Public Property Rfc As String
    Public Property Nombre As String
    Public Property Cp As String
    Public Property Mensaje As String
    Public Property Resultado As String
    Public Property Clientes As Integer
End Class
Public Class ResultadoRespuestaSatDTO
    Public Property Validados As Integer
    Public Property NoPasaron As Integer
    Public Property NoEncontrados As Integer
    ''' <summary>
    ''' The list is also created up front, so an empty result still has a usable list of rows.
    ''' </summary>
    Public Property Renglones As New List(Of RenglonRespuestaSatDTO)
End Class
