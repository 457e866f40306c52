''' <summary>
''' A new instance starts with these defaults: a shortage of 500 or more goes to a loan, repaid in 4
''' weekly deductions. 40 tickets a day earn a bonus of 50.
''' </summary>
Public Class PoliticaCajaDTO
    ' FALTANTE: umbral a partir del cual el faltante va a prestamo
    Public Property FaltanteUmbralPrestamo As Decimal = 500
    ' PRESTAMOS: descuentos a plazos y cada cuando
    Public Property PrestamoPeriodos As Integer = 4
    Public Property PrestamoPeriodicidad As String = "SEMANAL"
    ' Codigos de las periodicidades donde opera esta politica
    Public Property PeriodicidadesActivas As New List(Of String)
    ' BONO: tickets en el dia para ganar el bono
    Public Property BonoTicketsDia As Integer = 40
    Public Property BonoMonto As Decimal = 50
    Public Property BonoLoTumbaElFaltante As Boolean = True
    ' FALTANTE: concepto con el que se registra el faltante
    Public Property FaltanteConceptoId As Integer?
    ' Minimo que se descuenta por faltante
    Public Property FaltanteMinimoDescuento As Decimal = 0
    ' True: solo el excedente. False: todo el faltante.
    Public Property FaltanteSoloExcedente As Boolean = False
    Public Property FaltanteUmbralAcumulado As Boolean = True
End Class
