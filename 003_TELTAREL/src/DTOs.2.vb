' Request bodies for cash-repository access settings, handing over cash and cancelling treasury
' movements; they hold only properties, with no logic, and each one carries the acting UsuarioId.
Namespace TELTAREL
Public Class AccesoRepositorioRequestDTO
    ''' <summary>
    ''' The Integer? and Boolean? properties can arrive unset, which is distinct from zero or False,
    ''' and a body that omits Autorizados or Lectores leaves that list as Nothing.
    ''' </summary>
    Public Property ResponsableUsuarioId As Integer?
    Public Property SoloResponsableSaca As Boolean?
    Public Property Autorizados As List(Of Integer)
    Public Property Lectores As List(Of Integer)
    Public Property UsuarioId As Integer
    Public Property RecibeConValidacion As Boolean?
    Public Property FaltanteRecepcionANomina As Boolean?
End Class

Public Class EntregarEfectivoRequestDTO
    Public Property RepositorioOrigenId As Integer
    Public Property Importe As Decimal
    Public Property UsuarioId As Integer
    Public Property Concepto As String
    Public Property Ficha As String
End Class

Public Class CancelarMovimientoTesoreriaRequestDTO
    Public Property MovimientoId As Long
    Public Property Motivo As String
    Public Property UsuarioId As Integer
    Public Property Ficha As String
End Class
End Namespace
