' Declares two data-transfer classes holding only auto-properties and no logic: one for
' registering a return of transferred goods, one for closing a request with a reason.
Imports TELTAREL.Entidades
Imports DTOs
Imports TELTAREL.DTOs

Namespace TELTAREL

    Public Class RegistrarDevolucionTraspasoRequestDTO
        Public Property AlmacenDevuelveId As Integer
        Public Property SucursalId As Integer
        Public Property UsuarioId As Integer
        Public Property RecepcionId As Long
        ''' <summary>
        ''' Not initialized here, so it stays Nothing unless the caller assigns a list.
        ''' </summary>
        Public Property Lineas As List(Of LineaDevolucionTraspasoDTO)
        Public Property Observaciones As String
        Public Property Rama As String
    End Class

    Public Class CerrarSolicitudRequestDTO
        Public Property SolicitudId As Long
        Public Property UsuarioId As Integer
        Public Property Motivo As String
    End Class

End Namespace
