' Options for an ABA import, with defaults of ValorMinimo 50 and Meses 12; UnirEtiquetas,
' AceptarAdvertencias and CeroAusentes are on, while every Solo flag and AplicarCuadre are off.
Imports System.Collections.Generic

Namespace TELTAREL
    Public Class ImportarAbaRequestDTO
        Public Property Archivo As String = ""
        Public Property UsuarioRed As String = ""
        Public Property ClaveRed As String = ""
        Public Property ValorMinimo As Decimal = 50
        Public Property Meses As Integer = 12
        Public Property UnirEtiquetas As Boolean = True
        Public Property SoloAnalizar As Boolean = False
        Public Property AlmacenPrincipal As String = ""
        ''' <summary>
        ''' Unlike the other options, Fusiones has no default and starts as Nothing.
        ''' </summary>
        Public Property Fusiones As List(Of FusionListaDTO)
        Public Property AceptarAdvertencias As Boolean = True
        Public Property CarpetaFotos As String = ""
        Public Property SoloFotos As Boolean = False
        Public Property SoloExistencias As Boolean = False
        Public Property AplicarCuadre As Boolean = False
        ''' <summary>
        ''' Same default as CeroAusentes in the existence request.
        ''' </summary>
        Public Property CeroAusentes As Boolean = True
        Public Property SoloSaldos As Boolean = False
    End Class
End Namespace
