''' <summary>
''' Plain data holders with no logic: a project record with optional branch, manager and dates, a
''' budget-change entry with before and after amounts, and an expense entry; string properties start
''' empty rather than Nothing, and Estado starts as ABIERTO.
''' </summary>
Public Class ProyectoDTO
    Public Property Id As Integer
    Public Property Nombre As String = ""
    ''' <summary>
    ''' Nullable, so an unset branch or manager stays distinct from an Id of zero.
    ''' </summary>
    Public Property SucursalId As Integer?
    Public Property Sucursal As String = ""
    Public Property ResponsableUsuarioId As Integer?
    Public Property Responsable As String = ""
    Public Property Presupuesto As Decimal
    Public Property FechaInicio As Date?
    Public Property FechaFin As Date?
    Public Property Estado As String = "ABIERTO"
    Public Property Notas As String = ""

    ''' <summary>
    ''' Ejercido and Disponible are set from outside; nothing here derives them from Presupuesto.
    ''' </summary>
    Public Property Ejercido As Decimal
    Public Property Disponible As Decimal
    Public Property MontosOcultos As Boolean

    Public Property UsuarioId As Integer

    Public Property PresupuestoInicial As Decimal
    Public Property Ampliado As Decimal

End Class
Public Class AmpliacionProyectoDTO
    Public Property Fecha As Date
    Public Property Importe As Decimal
    ''' <summary>
    ''' Antes and Despues are stored separately, with no check that they differ by Importe.
    ''' </summary>
    Public Property Antes As Decimal
    Public Property Despues As Decimal
    Public Property Usuario As String = ""
    Public Property Autorizo As String = ""
    Public Property Motivo As String = ""

End Class
Public Class GastoProyectoDTO
    Public Property Fecha As Date
    Public Property Origen As String = ""
    Public Property Concepto As String = ""
    Public Property Importe As Decimal
    Public Property Usuario As String = ""
    Public Property Folio As String = ""

End Class
