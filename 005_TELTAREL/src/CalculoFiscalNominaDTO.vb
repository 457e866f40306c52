Imports System.Collections.Generic
Imports Npgsql
Imports NpgsqlTypes
Imports TELTAREL.GestionEmpresa

''' <summary>Resultado completo del calculo fiscal de la nomina (Nominas
'''   Retenidas): ISR causado/retenido, subsidio, SBC usado y las listas de
'''   percepciones, deducciones y otros pagos, ya separados en gravado y exento.
'''   El "Total percepciones" = base + sum(Percepciones[].Importe).
'''   El subsidio no entra a ningun total: vive solo en Subsidio y
'''   SubsidioEntregado.
'''   Exitoso=False con Errores poblados cuando faltan datos para timbrar
'''   (RFC ausente, clave fiscal faltante, tipo de jornada sin clave del SAT...).</summary>
Public Class CalculoFiscalNominaDTO
    Public Property Exitoso As Boolean
    ''' <summary>
    ''' The lists start out empty, so the totals below can Sum them without a null check.
    ''' </summary>
    Public Property Errores As New List(Of String)
    Public Property PeriodicidadSat As String
    Public Property DiasPeriodo As Integer
    Public Property FechaPago As Date

    'Percepciones base (sueldo + bono + viaje) antes de desglosar en gravado/exento
    Public Property PercepcionSueldoBase As Decimal
    Public Property Percepciones As New List(Of LineaFiscalNominaDTO)
    Public Property Deducciones As New List(Of LineaFiscalNominaDTO)
    Public Property OtrosPagos As New List(Of LineaFiscalNominaDTO)

    Public Property IsrCausado As Decimal
    Public Property Subsidio As Decimal
    Public Property IsrRetenido As Decimal
    'Subsidio que en la practica se le ENTREGA al trabajador en esta nomina.
    'No entra a ningun total.
    Public Property SubsidioEntregado As Decimal
    Public Property SbcUsado As Decimal
    Public Property DiasCotizadosImss As Integer
    Public Property ImssObrero As Decimal
    'Pago de salario minimo sin retencion de ISR.
    Public Property SalarioMinimoSinRetencion As Boolean

    Public ReadOnly Property TotalPercepciones As Decimal
        Get
            ' The base is added in full to both the total and the taxable total, never to the
            ' exempt one. With a base of 2000 and one line of 500 (300 taxable, 200 exempt), the
            ' total is 2500, taxable 2300 and exempt 200.
            Return PercepcionSueldoBase + Percepciones.Sum(Function(l) l.Importe)
        End Get
    End Property

    Public ReadOnly Property TotalPercepcionesGravado As Decimal
        Get
            Return PercepcionSueldoBase + Percepciones.Sum(Function(l) l.ImporteGravado)
        End Get
    End Property

    Public ReadOnly Property TotalPercepcionesExento As Decimal
        Get
            Return Percepciones.Sum(Function(l) l.ImporteExento)
        End Get
    End Property

    ''' <summary>
    ''' All totals are recomputed on every read from the current lists, so editing a list changes
    ''' them at once.
    ''' </summary>
    Public ReadOnly Property TotalDeducciones As Decimal
        Get
            Return Deducciones.Sum(Function(l) l.Importe)
        End Get
    End Property

    Public ReadOnly Property TotalOtrosPagos As Decimal
        Get
            Return OtrosPagos.Sum(Function(l) l.Importe)
        End Get
    End Property
End Class
