''' <summary>
''' Carries the data for one payroll receipt: employee identifiers, period dates, attendance counts,
''' decimal amounts and totals, concept lists and clock records. It is a plain property container
''' with no logic, so nothing here computes or checks values such as Neto against the totals.
''' </summary>
Public Class ReciboNominaDTO
    Public Property PrenominaId As Integer
    Public Property EmpleadoId As Integer
    Public Property Empleado As String
    Public Property Numero As String
    Public Property Puesto As String
    Public Property Sucursal As String
    Public Property Rfc As String
    Public Property Curp As String
    Public Property Nss As String
    Public Property FechaInicio As Date
    Public Property FechaFin As Date
    Public Property TipoPago As String
    Public Property DiasTrabajados As Integer
    Public Property Faltas As Integer
    Public Property Retardos As Integer
    Public Property SueldoBase As Decimal
    Public Property TotalPercepciones As Decimal
    Public Property TotalDeducciones As Decimal
    Public Property Neto As Decimal
    ''' <summary>
    ''' The New initialisers create these lists with each instance, so Percepciones, Deducciones and
    ''' Checadas start empty, never Nothing, and items can be added at once.
    ''' </summary>
    Public Property Percepciones As New List(Of PrenominaConceptoDTO)
    Public Property Deducciones As New List(Of PrenominaConceptoDTO)
    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Public Property Uuid As String = ""
    Public Property Viajes As Decimal
    Public Property FechaPago As Date
    Public Property DiarioOrdinario As Decimal
    Public Property Sdi As Decimal
    Public Property Adeudo As Decimal
    Public Property PrestamoNuevo As Decimal
    Public Property Abono As Decimal
    Public Property NuevaDeuda As Decimal
    Public Property DescuentoFaltas As Decimal
    Public Property OtrasDeducciones As Decimal
    Public Property Adelantos As Decimal
    Public Property Checadas As New List(Of ReciboChecadaDTO)
End Class
''' <summary>
''' One entry of ReciboNominaDTO.Checadas; every string property defaults to "", so unset values
''' read as empty text.
''' </summary>
Public Class ReciboChecadaDTO
    Public Property Fecha As Date
    Public Property Entrada As String = ""
    Public Property Salida As String = ""
    Public Property Estado As String = ""
    Public Property Checador As String = ""
    Public Property Observacion As String = ""
End Class
