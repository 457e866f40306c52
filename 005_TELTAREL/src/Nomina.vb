''' <summary>Un empleado visto desde Nómina.</summary>
Public Class EmpleadoNominaDTO
    Public Property Id As Integer
    Public Property Nombre As String
    Public Property Apellido As String
    Public Property NumeroEmpleado As String
    Public Property Activo As Boolean = True
    Public Property Checa As Boolean = True
    Public Property ChecaMovil As Boolean
    Public Property TipoEmpleadoChecadaId As Integer?
    Public Property Sueldo As Decimal

    ''' <summary>Capacidad de descuento mensual que usa la nómina.</summary>
    Public Property CapacidadDescuento As Decimal

    ''' <summary>De dónde viene la capacidad de descuento; vacío si no hay
    ''' capacidad.</summary>
    Public Property CapacidadOrigen As String = ""
    ''' <summary>
    ''' When passed as the period type to NominaPeriodoPos.MotivoRangoInvalido, only SEMANAL,
    ''' CATORCENAL, CATORCENA, QUINCENAL, MENSUAL and DIARIO are checked, after trimming and
    ''' upper-casing; any other value yields an empty string with no range check.
    ''' </summary>
    Public Property TipoPago As String = "SEMANAL"
    Public Property PeriodoId As Integer?
    Public Property SucursalId As Integer?
    Public Property PuestoId As Integer?
    Public Property Puesto As String
    Public Property HoraEntrada As String
    Public Property HoraSalida As String
    Public Property ToleranciaMin As Integer = 10
    Public Property DiaDescanso As Integer
    Public Property ChecaEnVariosChecadores As Boolean
    Public Property Curp As String
    Public Property Rfc As String
    Public Property Nss As String
    Public Property JefeId As Integer?
    Public Property CalculaHorasExtras As Boolean
    Public Property CalculaTurnosIncompletos As Boolean
    Public Property SoloDiasTrabajados As Boolean
    ''' <summary>
    ''' Defaults to 6, the same as the branch-level DiasTrabajadosPeriodo.
    ''' </summary>
    Public Property DiasTrabajadosPeriodo As Integer = 6
    Public Property Banco As String
    Public Property CuentaBancaria As String
    Public Property TipoContrato As String
    Public Property Telefono As String
    Public Property TelefonoEmergencia As String
    Public Property Direccion As String
    Public Property Email As String
    ''' <summary>
    ''' InicioVigencia uses FechaReingreso in place of FechaIngreso only when its calendar date is
    ''' later. An earlier first check-in then wins, and any result before the period start is raised
    ''' to that start.
    ''' </summary>
    Public Property FechaIngreso As Date?
    Public Property FechaSalidaLaboral As Date?
    Public Property FechaReingreso As Date?
    Public Property FechaNacimiento As Date?
    Public Property BeneficiarioSeguro As String
    Public Property DatosFamiliares As String
    Public Property Genero As String
    Public Property FechaBaja As Date?
    Public Property Foto As Byte()
End Class

Public Class ConfigNominaSucursalDTO
    Public Property SucursalId As Integer
    ''' <summary>
    ''' Branch default schedule held as "HH:mm:ss" text; nothing here parses or validates it.
    ''' </summary>
    Public Property HoraEntrada As String = "07:30:00"
    Public Property HoraSalida As String = "17:00:00"
    Public Property TiempoRetardo As Integer = 10
    Public Property Retardo2 As Integer = 30
    Public Property AperturaToleranciaMin As Integer = 15
    Public Property EntradaValidaMin As Integer = 30
    ''' <summary>
    ''' When false is passed as abreDomingo, UltimoDiaLaborable steps back from the end date past a
    ''' Sunday. A Monday-to-Sunday period therefore ends on Saturday, and PeriodoConcluido is
    ''' already true that Saturday. MotivoCierreAnticipado explains that early close only while the
    ''' real end date is still in the future.
    ''' </summary>
    Public Property AbreDomingo As Boolean
    Public Property ModoRedondeoNomina As String = "TRUNCAR"
    Public Property DecimalesNomina As Integer = 2
    Public Property DiaInicioSemana As Integer = 1
    Public Property OrdenImportancia As Integer?
    Public Property PeriodoDefaultId As Integer?
    Public Property ModoDiasNomina As String = "DIAS_TRABAJADOS"
    Public Property DiasMinimosAsistidosPct As Integer = 75
    Public Property FestivoPagoDoble As Boolean
    Public Property ValidaSalida As Boolean
    Public Property SalidaToleranciaMin As Integer = 10
    Public Property ValidaComida As Boolean
    Public Property ComidaMinutos As Integer = 30
    Public Property ComidaToleranciaMin As Integer = 5
    Public Property DiaDescanso As Integer
    Public Property DiasTrabajadosPeriodo As Integer = 6
End Class
