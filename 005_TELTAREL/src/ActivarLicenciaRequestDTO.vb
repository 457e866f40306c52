' Carries the contract series sent in a license activation request.
Imports System

Public Class ActivarLicenciaRequestDTO
    ''' <summary>
    ''' Defaults to empty, so an omitted series is never null.
    ''' </summary>
    Public Property Serie As String = ""
End Class
