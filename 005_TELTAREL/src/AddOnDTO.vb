' ===================================
'   DESCRIPCION En esta clase (DTO) o el modelo se soporta el tipo de dato
'               de nuestras tablas creadas en la base de datos, el objetivo
'               mapear la realidad.
' ===================================

''' <summary> Clase DTO para Empleado, prestamo </summary>
'''
Public Class PrestamoEmpleadoDTO

    Public Sub New()
        ' Periodicidad starts as an empty string rather than Nothing, so a new loan can have
        ' string members called on it without a null check. Observaciones gets no such default
        ' and stays Nothing until it is assigned.
        _Periodicidad = ""
        ' A new loan defaults to payout through TESORERIA. The setter stores any text exactly
        ' as given, with no trimming, case change or check against the listed channels, so
        ' comparisons must match the stored spelling.
        _Entrega = "TESORERIA"

    End Sub

    ''' <summary> Identificador del prestamo </summary>
    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary> Refiere al Empleado </summary>
    Private _EmpleadoId As Integer
    Public Property EmpleadoId() As Integer
        Get
            Return _EmpleadoId
        End Get
        Set(ByVal value As Integer)
            _EmpleadoId = value
        End Set
    End Property

    ''' <summary> Refiere a la nómina o periodo de nómina </summary>
    Private _PeriodoId As Nullable(Of Integer)
    ''' <summary>
    ''' Nothing means the loan is not tied to a payroll period. Check HasValue before reading
    ''' Value, which throws InvalidOperationException when empty.
    ''' </summary>
    Public Property PeriodoId() As Nullable(Of Integer)
        Get
            Return _PeriodoId
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _PeriodoId = value
        End Set
    End Property

    ''' <summary> Fecha que se realizo el prestamo </summary>
    Private _FechaPrestamo As DateTime
    ''' <summary>
    ''' Unset DateTime properties in these classes read DateTime.MinValue rather than Nothing,
    ''' so a missing date has to be detected by comparing against that value.
    ''' </summary>
    Public Property FechaPrestamo() As DateTime
        Get
            Return _FechaPrestamo
        End Get
        Set(ByVal value As DateTime)
            _FechaPrestamo = value
        End Set
    End Property

    ''' <summary> Monto total del prestamo </summary>
    Private _MontoTotal As Decimal
    Public Property MontoTotal() As Decimal
        Get
            Return _MontoTotal
        End Get
        Set(ByVal value As Decimal)
            _MontoTotal = value
        End Set
    End Property


    ''' <summary> Monto total de descuento por nomina </summary>
    Private _MontoDescuento As Decimal
    ''' <summary>
    ''' No relation to MontoTotal is enforced: a discount of 0, a negative value, or one larger
    ''' than the total are all accepted.
    ''' </summary>
    Public Property MontoDescuento() As Decimal
        Get
            Return _MontoDescuento
        End Get
        Set(ByVal value As Decimal)
            _MontoDescuento = value
        End Set
    End Property


    Private _Periodicidad As String
    Public Property Periodicidad() As String
        Get
            Return _Periodicidad
        End Get
        Set(ByVal value As String)
            _Periodicidad = value
        End Set
    End Property


    Private _Observaciones As String
    Public Property Observaciones() As String
        Get
            Return _Observaciones
        End Get
        Set(ByVal value As String)
            _Observaciones = value
        End Set
    End Property


    ''' <summary> Entrega TESORERIA; Efectivo | CHEQUE | SUCURSAL  </summary>
    Private _Entrega As String
    Public Property Entrega() As String
        Get
            Return _Entrega
        End Get
        Set(ByVal value As String)
            _Entrega = value
        End Set
    End Property


    ''' <summary>Refiere a la sucursal</summary>
    Private _SucursalEntregaId As Nullable(Of Integer)
    ''' <summary>
    ''' Nothing means no delivery branch was given. This differs from
    ''' AdelantoEmpleadoDTO.SucursalId, a plain Integer that reads 0 when never set, so the two
    ''' cannot be tested the same way.
    ''' </summary>
    Public Property SucursalEntregaId() As Nullable(Of Integer)
        Get
            Return _SucursalEntregaId
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _SucursalEntregaId = value
        End Set
    End Property


    ''' <summary>Referencia al catalogo </summary>
    Private _ConceptoId As Nullable(Of Integer)
    ''' <summary>
    ''' Nothing means no catalogue entry is linked; the same HasValue check applies before
    ''' reading Value.
    ''' </summary>
    Public Property ConceptoId() As Nullable(Of Integer)
        Get
            Return _ConceptoId
        End Get
        Set(ByVal value As Nullable(Of Integer))
            _ConceptoId = value
        End Set
    End Property

End Class

''' <summary>
''' The constructor sets nothing. Id, EmpleadoId, SucursalId and Cantidad read 0, Fecha reads
''' DateTime.MinValue and Observaciones reads Nothing until assigned.
''' </summary>
Public Class AdelantoEmpleadoDTO

    Public Sub New()

    End Sub

    ''' <summary>Identificador del Adelanto</summary>
    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary> Refiere al empleado </summary>
    Private _EmpleadoId As Integer
    Public Property EmpleadoId() As Integer
        Get
            Return _EmpleadoId
        End Get
        Set(ByVal value As Integer)
            _EmpleadoId = value
        End Set
    End Property


    ''' <summary>Refiere a la sucursal</summary>
    Private _SucursalId As Integer
    Public Property SucursalId() As Integer
        Get
            Return _SucursalId
        End Get
        Set(ByVal value As Integer)
            _SucursalId = value
        End Set
    End Property


    Private _Fecha As DateTime
    Public Property Fecha() As DateTime
        Get
            Return _Fecha
        End Get
        Set(ByVal value As DateTime)
            _Fecha = value
        End Set
    End Property


    ''' <summary>Cantidad a pagar</summary>
    Private _Cantidad As Decimal
    ''' <summary>
    ''' Any Decimal is accepted, including zero and negative amounts.
    ''' </summary>
    Public Property Cantidad() As Decimal
        Get
            Return _Cantidad
        End Get
        Set(ByVal value As Decimal)
            _Cantidad = value
        End Set
    End Property


    Private _Observaciones As String
    Public Property Observaciones() As String
        Get
            Return _Observaciones
        End Get
        Set(ByVal value As String)
            _Observaciones = value
        End Set
    End Property

End Class


''' <summary> Clase DTO para Empleado, Vacacion </summary>
'''
Public Class VacacionEmpleadoDTO

    Public Sub New()
        ' New vacation records default to GOZADAS. As with Entrega, the setter keeps whatever
        ' text it receives, so other values and spellings pass through unchanged.
        _Tipo = "GOZADAS"

    End Sub

    ''' <summary> Identificador de la vacacion </summary>
    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary> Refiere al Empleado </summary>
    Private _EmpleadoId As Integer
    Public Property EmpleadoId() As Integer
        Get
            Return _EmpleadoId
        End Get
        Set(ByVal value As Integer)
            _EmpleadoId = value
        End Set
    End Property

    ''' <summary> Refiere a la sucursal </summary>
    Private _SucursalId As Integer
    Public Property SucursalId() As Integer
        Get
            Return _SucursalId
        End Get
        Set(ByVal value As Integer)
            _SucursalId = value
        End Set
    End Property

    Private _FechaInicio As DateTime
    Public Property FechaInicio() As DateTime
        Get
            Return _FechaInicio
        End Get
        Set(ByVal value As DateTime)
            _FechaInicio = value
        End Set
    End Property

    Private _FechaFin As DateTime
    Public Property FechaFin() As DateTime
        Get
            Return _FechaFin
        End Get
        Set(ByVal value As DateTime)
            _FechaFin = value
        End Set
    End Property


    Private _Dias As Integer
    ''' <summary>
    ''' Dias is stored on its own. Nothing in this class derives it from FechaInicio and
    ''' FechaFin or checks that they agree, so whoever changes the dates must also set the day
    ''' count.
    ''' </summary>
    Public Property Dias() As Integer
        Get
            Return _Dias
        End Get
        Set(ByVal value As Integer)
            _Dias = value
        End Set
    End Property


    ''' <summary> GOZADAS; Pendientes | Anticipadas  </summary>
    Private _Tipo As String
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(ByVal value As String)
            _Tipo = value
        End Set
    End Property


    ''' <summary> Refiere al total de Monto, si es que las vacaciones fueron pre-pagadas o generan un monto por concepto
    ''' de prestamo, para deducirlas de su liquidaciòn final o quincenal.
    ''' </summary>
    Private _Monto As Decimal
    ''' <summary>
    ''' Monto defaults to 0, so a record that never had an amount set looks the same as one set
    ''' explicitly to zero.
    ''' </summary>
    Public Property Monto() As Decimal
        Get
            Return _Monto
        End Get
        Set(ByVal value As Decimal)
            _Monto = value
        End Set
    End Property


    Private _Observaciones As String
    Public Property Observaciones() As String
        Get
            Return _Observaciones
        End Get
        Set(ByVal value As String)
            _Observaciones = value
        End Set
    End Property

End Class


''' <summary> Clase DTO para Empleado, Permiso </summary>
Public Class PermisoEmpleadoDTO

    Public Sub New()
        ' Permits count as paid leave unless a caller sets this to False, so a record built
        ' without touching the flag is treated as with pay.
        _ConGoceSueldo = True

    End Sub

    ''' <summary> Identificador del permiso </summary>
    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary> Refiere al Empleado </summary>
    Private _EmpleadoId As Integer
    Public Property EmpleadoId() As Integer
        Get
            Return _EmpleadoId
        End Get
        Set(ByVal value As Integer)
            _EmpleadoId = value
        End Set
    End Property

    ''' <summary> Refiere a la sucursal </summary>
    Private _SucursalId As Integer
    Public Property SucursalId() As Integer
        Get
            Return _SucursalId
        End Get
        Set(ByVal value As Integer)
            _SucursalId = value
        End Set
    End Property


    ''' <summary> Extra ordinario="EXTRAORDINARIO"; Por Defunciòn="POR DEFUNCION"; Comisión Adicional="COMISION ADICIONAL";Matrimonio="MATRIMONIO";Nacimiento="NACIMIENTO"; ACCIDENTE|LUTO|CITAS ADICIONALES </summary>
    Private _Tipo As String
    ''' <summary>
    ''' Tipo has no default here, unlike VacacionEmpleadoDTO.Tipo, so it reads Nothing until
    ''' assigned and string calls on it need a null check.
    ''' </summary>
    Public Property Tipo() As String
        Get
            Return _Tipo
        End Get
        Set(ByVal value As String)
            _Tipo = value
        End Set
    End Property

    ''' <summary>Si el permiso es con o sin goce de sueldo</summary>
    Private _ConGoceSueldo As Boolean
    Public Property ConGoceSueldo() As Boolean
        Get
            Return _ConGoceSueldo
        End Get
        Set(ByVal value As Boolean)
            _ConGoceSueldo = value
        End Set
    End Property


    ''' <summary>Fecha en que inicia el permiso </summary>
    Private _FechaInicio As DateTime
    ''' <summary>
    ''' Neither setter checks the order of the dates, so a FechaFin earlier than FechaInicio is
    ''' accepted as is.
    ''' </summary>
    Public Property FechaInicio() As DateTime
        Get
            Return _FechaInicio
        End Get
        Set(ByVal value As DateTime)
            _FechaInicio = value
        End Set
    End Property


    ''' <summary>Fecha en que finaliza el permiso </summary>
    Private _FechaFin As DateTime
    Public Property FechaFin() As DateTime
        Get
            Return _FechaFin
        End Get
        Set(ByVal value As DateTime)
            _FechaFin = value
        End Set
    End Property


    ''' <summary>Dias que contempla el permiso</summary>
    Private _Dias As Integer
    ''' <summary>
    ''' As in VacacionEmpleadoDTO, Dias is not computed from or checked against the two dates;
    ''' callers keep all three consistent.
    ''' </summary>
    Public Property Dias() As Integer
        Get
            Return _Dias
        End Get
        Set(ByVal value As Integer)
            _Dias = value
        End Set
    End Property


    Private _Observaciones As String
    Public Property Observaciones() As String
        Get
            Return _Observaciones
        End Get
        Set(ByVal value As String)
            _Observaciones = value
        End Set
    End Property

End Class
