' Request holding two lists of FilaFotoCarteraDTO rows, Cxc and Cxp, plus an Aplicar flag.
Imports System.Collections.Generic

Namespace TELTAREL
    Public Class CuadreCarteraRequestDTO
        ''' <summary>
        ''' Neither list is initialised, so both stay Nothing unless set.
        ''' </summary>
        Public Property Cxc As List(Of CarteraAbaPos.FilaFotoCarteraDTO)
        Public Property Cxp As List(Of CarteraAbaPos.FilaFotoCarteraDTO)
        Public Property Aplicar As Boolean
    End Class
End Namespace
