' Pairs two integers, Huerfana and Oficial, as one entry of the import request's Fusiones list.
Namespace TELTAREL
    Public Class FusionListaDTO
        Public Property Huerfana As Integer
        Public Property Oficial As Integer
    End Class
End Namespace
