''' <summary>
''' Defaults cover a salaried employee: regime 605, contract type 01, daytime shift, use CN01. Codes
''' are strings so leading zeros such as "01" are kept.
''' </summary>
Public Class FiscalEmpleadoDTO
    Public Property EmpleadoId As Integer

    ''' <summary>Clave de régimen fiscal SAT del receptor (605 = Sueldos y Salarios)</summary>
    Public Property RegimenFiscalReceptor As String = "605"

    ''' <summary>Régimen del contrato según SAT (02 = Sueldos)</summary>
    Public Property RegimeType As String = "02"

    ''' <summary>Clave SAT de tipo de jornada (01=Diurna, 02=Nocturna, 03=Mixta...)</summary>
    Public Property TipoJornada As String = "01"

    ''' <summary>Clave SAT de riesgo del puesto (1=Ordinario, 2=Alto...)</summary>
    Public Property RiesgoPuesto As String = "1"

    ''' <summary>Clave de estado SAT (ej: AGU, DIF, CMX...)</summary>
    Public Property EntidadFederativa As String

    ''' <summary>
    ''' Unlike the other SAT keys, EntidadFederativa and CodigoPostal have no default and stay
    ''' Nothing until set.
    ''' </summary>
    Public Property CodigoPostal As String

    ''' <summary>Tipo de contrato según catálogo SAT (01=Indefinido...)</summary>
    Public Property ContratoTipoSat As String = "01"

    ''' <summary>Indica si el empleado pertenece a un sindicato</summary>
    Public Property Unionizado As Boolean

    ''' <summary>Uso del CFDI del receptor (CN01 = Nómina)</summary>
    Public Property CfdiUse As String = "CN01"

    ''' <summary>
    ''' Defaults to True, unlike the Activo flag on EmisorNominaDTO.
    ''' </summary>
    Public Property Activo As Boolean = True
End Class
