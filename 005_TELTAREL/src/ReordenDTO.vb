''' <summary>
''' Datos del Motorcito que recalcula el punto de reorden: como lo configuras (los dias que dura
''' la reposicion y la venta que se analiza), cuando se decide solo, y lo que tardo su ultima corrida.
''' </summary>
Public Class ReordenConfiguracionDTO
    Public Property DiasCobertura As Integer
    ''' <summary>Ventana de venta que se analiza, en dias. Default: 180 (seis meses).</summary>
    Public Property DiasHistoria As Integer
    ''' <summary>Hora del dia en que se decide solo si se recalculan los reordenes (0-23).
    ''' -1 significa que no se recalcula solo.</summary>
    Public Property AutoHora As Integer = 19
    ''' <summary>Cuando se corrio por ultima vez; Nothing si nunca.</summary>
    Public Property CalculadoEn As DateTime?

    ''' <summary>Verdadero si ya es un dia despues de la ultima corrida.</summary>
    Public ReadOnly Property Vencido As Boolean
        Get
            ' Stale means never run, or last run on an earlier calendar day. Any run earlier today
            ' counts as fresh, whatever AutoHora says.
            Return Not CalculadoEn.HasValue OrElse CalculadoEn.Value.Date < Date.Today
        End Get
    End Property

    ''' <summary>Verdadero si ya toco la hora y todavia falta correrle hoy.</summary>
    Public Function TocaCorrerSolo(ahora As DateTime) As Boolean
        ' Any hour outside 0-23, -1 included, turns the automatic run off.
        If AutoHora < 0 OrElse AutoHora > 23 Then Return False
        Dim hoyCorte = ahora.Date.AddHours(AutoHora)
        ' Before today's hour comes, the cutoff is yesterday's. Example: AutoHora 19 at 10:00
        ' gives yesterday 19:00, so a run yesterday at 20:00 means no run now.
        If hoyCorte > ahora Then hoyCorte = hoyCorte.AddDays(-1)
        Return (Not CalculadoEn.HasValue) OrElse CalculadoEn.Value < hoyCorte
    End Function
End Class

''' <summary>
''' Lo que quedo despues de actualizar los puntos de reorden.
''' </summary>
Public Class ReordenResultadoDTO
    Public Property DiasCobertura As Integer
    Public Property DiasHistoria As Integer
    Public Property Actualizados As Integer
    Public Property Almacenes As Integer
    Public Property ConReorden As Integer
    Public Property SinExistencia As Integer
    Public Property BajoReorden As Integer
End Class
