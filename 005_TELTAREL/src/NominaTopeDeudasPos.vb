Option Strict On
Option Explicit On

Imports System.Collections.Generic

''' <summary>
''' Every result keeps the split rule: amount collected plus amount not collected equals the clamped
''' amount asked for.
''' </summary>
Public Module NominaTopeDeudasPos

    ' Reparto del disponible neto tras deducciones entre las deudas que
    ' el empleado puede cobrar: deducciones, adelantos y préstamos.
    ' Orden de prioridad: deducciones -> adelantos -> prestamos.
    Public Structure RepartoDeudas
        Public Deducciones As Decimal            ' A cobrar de disponible
        Public DeduccionesNoCobradas As Decimal  ' No cubiertas por el disponible
        Public Adelantos As Decimal              ' A cobrar de disponible
        Public AdelantosPospuestos As Decimal      ' No cobrados esta nomina
        Public Prestamos As Decimal              ' A cobrar de disponible
        Public PrestamosPospuestos As Decimal    ' No cobrados esta nomina
        Public Sobrante As Decimal               ' Disponible sobrante

        ''' <summary>
        ''' True when any debt was left wholly or partly unpaid. Sobrante is not checked.
        ''' </summary>
        Public ReadOnly Property HuboTope As Boolean
            Get
                Return Me.DeduccionesNoCobradas > 0D OrElse
                       Me.AdelantosPospuestos > 0D OrElse
                       Me.PrestamosPospuestos > 0D
            End Get
        End Property
    End Structure

    ' disponible: neto disponible.
    ' deduccionesSugeridas: suma de deducciones nuevas del empleado.
    ' adelantosPendientes: importes de adelanto aun no aplicados.
    '   El orden del parametro es la prioridad FIFO del tope.
    ' prestamoSugerido: cuota ideal de prestamo.
    Public Function RepartirDescuentos(ByVal disponible As Decimal, _
                                       ByVal deduccionesSugeridas As Decimal, _
                                       ByVal adelantosPendientes As IEnumerable(Of Decimal), _
                                       ByVal prestamoSugerido As Decimal) As RepartoDeudas
        Dim r As New RepartoDeudas
        ' Negative inputs are clamped to zero, so no Min below can yield a negative charge.
        If disponible < 0D Then disponible = 0D
        If deduccionesSugeridas < 0D Then deduccionesSugeridas = 0D
        If prestamoSugerido < 0D Then prestamoSugerido = 0D

        ' Deducciones: tienen prioridad total; se cobran hasta donde alcance el disponible.
        r.Deducciones = Math.Min(deduccionesSugeridas, disponible)
        ' Never negative, because Deducciones is at most deduccionesSugeridas.
        r.DeduccionesNoCobradas = deduccionesSugeridas - r.Deducciones
        disponible -= r.Deducciones

        ' Adelantos FIFO: el orden del parametro es la prioridad;
        ' un adelanto que no cabe completo se pospone y se prueba el siguiente.
        If adelantosPendientes IsNot Nothing Then
            ' A large advance that does not fit does not block smaller later ones. With disponible
            ' 100 and advances 80, 50, 20: 80 is taken, 50 is postponed, then 20 is taken.
            For Each importe In adelantosPendientes
                ' Zero or negative advances are ignored and count nowhere.
                If importe > 0D Then
                    If importe <= disponible Then
                        r.Adelantos += importe
                        disponible -= importe
                    Else
                        ' A postponed advance counts in full here. Advances are never split.
                        r.AdelantosPospuestos += importe
                    End If
                End If
            Next
        End If

        ' Prestamo: cuota ideal, acotada por lo que quede de disponible.
        r.Prestamos = Math.Min(prestamoSugerido, disponible)
        r.PrestamosPospuestos = prestamoSugerido - r.Prestamos
        disponible -= r.Prestamos

        ' Whatever remains after the loan. It is never negative.
        r.Sobrante = disponible
        Return r
    End Function

    ' Reparte un tope global entre importes en orden de prioridad: la lista
    ' resultante refleja lo que se puede cobrar de cada cargo con el tope.
    Public Function RepartirEnOrden(ByVal importes As IList(Of Decimal), ByVal tope As Decimal) As List(Of Decimal)
        Dim salida As New List(Of Decimal)
        If importes Is Nothing Then Return salida

        ' A negative cap acts as zero, so every positive charge yields 0.
        Dim restante As Decimal = If(tope < 0D, 0D, tope)
        For Each importe In importes
            ' Non-positive amounts are copied unchanged and do not use up the cap. This keeps the
            ' output the same length and order as the input. With cap 100 and amounts 60, -5, 70,
            ' the output is 60, -5, 40.
            If importe <= 0D Then
                salida.Add(importe)
            Else
                Dim cobrable = Math.Min(importe, restante)
                salida.Add(cobrable)
                restante -= cobrable
            End If
        Next
        Return salida
    End Function

End Module
