''' <summary>
''' Holds the payment methods offered in a cash session and the systems linked to one payment
''' method, with each list wrapped in a result object. Every list is created empty, so callers can
''' add to it or loop over it without checking for null. Strings start empty and flags default to
''' False, except AfectaCaja, which defaults to True.
''' </summary>
Public Class FormaPagoCajaSesionVistaDTO
    Public Property Id As Integer
    Public Property Codigo As String = ""
    Public Property Descripcion As String = ""
    Public Property Categoria As String = ""
    Public Property Moneda As String = ""
    Public Property RequiereReferencia As Boolean = False
    Public Property RequiereConfirmacion As Boolean = False
    Public Property SoportaVuelto As Boolean = False
    Public Property AceptaRedondeo As Boolean = False
    Public Property PermiteDivisas As Boolean = False
    Public Property EsUsoInterno As Boolean = False
    Public Property AfectaCaja As Boolean = True
End Class

Public Class FormaPagoCajaSesionVistaResultDTO
    Public Property Formas As List(Of FormaPagoCajaSesionVistaDTO) = New List(Of FormaPagoCajaSesionVistaDTO)()
End Class

#Region "Sistemas asociados a forma de pago"

Public Class FormaPagoCajaSistemaAsociadoDTO
    Public Property FormaPagoSistemaId As Integer
    Public Property Sistema As String = ""
    Public Property EsSobrecarga As Boolean = False
    Public Property AfectaCaja As Boolean = True
End Class

Public Class FormaPagoCajaSistemasResultDTO
    Public Property FormaPagoId As Integer
    Public Property Codigo As String = ""
    Public Property Nombre As String = ""
    ''' <summary>
    ''' This stays True unless it is set, separately from the AfectaCaja value on each entry in
    ''' Sistemas.
    ''' </summary>
    Public Property AfectaCaja As Boolean = True
    Public Property Sistemas As List(Of FormaPagoCajaSistemaAsociadoDTO) = New List(Of FormaPagoCajaSistemaAsociadoDTO)()
End Class

#End Region
