' ===========================================================
'  FuentePagoNominaDTO — participacion que el usuario asigna
'  a un repositorio al aprobar el neto de un empleado.
' ===========================================================
Public Class FuentePagoNominaDTO
    ''' <summary>
    ''' Identifies the repository that receives this share of the employee's net.
    ''' </summary>
    Public Property RepositorioId As Integer
    Public Property Importe As Decimal
End Class

' ===========================================================
'  FuenteNominaOpcionDTO — un repositorio que puede cubrir
'  una nomina, con su saldo real (cajas). Alimenta el modal.
' ===========================================================
Public Class FuenteNominaOpcionDTO
    Public Property RepositorioId As Integer
    Public Property Nombre As String = ""
    Public Property Tipo As String = ""
    Public Property EsCaja As Boolean
    ''' <summary>
    ''' A zero balance stays 0, distinct from Nothing, which is kept for sources with no balance to
    ''' limit.
    ''' </summary>
    Public Property Saldo As Decimal?          ' Nothing = sin saldo que limitar (cuentas bancarias)
    Public Property Sugerido As Decimal        ' parte sugerida del neto
End Class

' ===========================================================
'  FuentesNominaDTO — informacion completa para abrir el
'  modal de "De donde se pagara la nomina" de UN empleado.
' ===========================================================
Public Class FuentesNominaDTO
    Public Property Neto As Decimal
    Public Property HayTesoreria As Boolean
    Public Property ExigeElegir As Boolean
    ''' <summary>
    ''' Starts empty, so a new instance offers no sources until options are added.
    ''' </summary>
    Public Property Opciones As New List(Of FuenteNominaOpcionDTO)
    Public Property Cubre As Boolean
    Public Property Aviso As String = ""
End Class
