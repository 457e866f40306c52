Public Class AsistenciaPeriodoDTO

    ''' <summary>
    ''' Counts for one employee in one period; any count left unset stays at zero.
    ''' </summary>
    Property DiasTrabajados As Integer
    Property Faltas As Integer
    Property Justificadas As Integer
    Property Retardos As Integer
    Property MediosDias As Integer
    Property SinGoceSueldo As Integer

    ''' <summary>
    ''' Date is not nullable, so an unset start date holds Date.MinValue rather than Nothing.
    ''' </summary>
    Property InicioVigencia As Date

    ' Solo aplica para empleados con tipo de pago quincenal y que ingresaron a mitad de periodo
    Property IngresoDentroDelPeriodo As Boolean

    ' Nuevos campos para tiempo extra
    Property HorasExtras As Decimal
    Property DiasConHorasExtras As Integer
    Property Festivos As Integer
    Property FestivosTrabajados As Integer

End Class
