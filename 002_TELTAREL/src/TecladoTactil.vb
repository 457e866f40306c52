''' <summary>
''' El teclado en pantalla de las pantallas tactiles: numerico (cantidades, importes, claves) o de
''' letras (busquedas, conceptos). Escribe en la caja asociada; Enter del teclado de letras avisa con
''' EnterPresionado.
''' </summary>
Public Class TecladoTactil
    Inherits Panel

    Private ReadOnly _numerico As TecladoNumericoControl
    Private ReadOnly _letras As TecladoAlfanumericoControl

    Public Event EnterPresionado()
    ''' <summary>Cada tecla tocada, ya escrita en la caja asociada (para filtrar mientras se escribe).</summary>
    Public Event Escrito()

    Public ReadOnly Property Modo As ModoTeclado

    Public Sub New(modo As ModoTeclado)
        Me.Modo = modo
        If modo = ModoTeclado.Numeros Then
            _numerico = New TecladoNumericoControl() With {.Location = Point.Empty}
            Size = _numerico.Size
            Controls.Add(_numerico)
        Else
            _letras = New TecladoAlfanumericoControl() With {.Location = Point.Empty}
            AddHandler _letras.EnterPresionado, Sub() RaiseEvent EnterPresionado()
            Size = _letras.Size
            Controls.Add(_letras)
        End If
        ' Las teclas escriben en su propio Click; este se engancha despues y avisa ya escrito.
        Dim pendientes As New Stack(Of Control)(Controls.Cast(Of Control)())
        While pendientes.Count > 0
            Dim c = pendientes.Pop()
            If TypeOf c Is Button Then
                AddHandler c.Click, Sub() RaiseEvent Escrito()
                ' Al tocarla, antes de que escriba, la tecla toma la caja que diga ObtenerDestino.
                AddHandler c.MouseDown, Sub() If ObtenerDestino IsNot Nothing Then TextoAsociado = ObtenerDestino.Invoke()
            End If
            For Each hijo As Control In c.Controls
                pendientes.Push(hijo)
            Next
        End While
    End Sub

    ''' <summary>La caja donde escriben las teclas.</summary>
    Public Property TextoAsociado As TextBox
        Get
            Return If(_numerico IsNot Nothing, _numerico.TextoAsociado, _letras.TextoAsociado)
        End Get
        Set(value As TextBox)
            If _numerico IsNot Nothing Then _numerico.TextoAsociado = value Else _letras.TextoAsociado = value
        End Set
    End Property

    ''' <summary>Si se da, la caja donde escribe cada tecla se pide al tocarla (una pantalla con varias cajas).</summary>
    Public Property ObtenerDestino As Func(Of TextBox)

    ''' <summary>El teclado numerico ofrece el punto decimal (no en claves).</summary>
    Public Property PermitirPunto As Boolean
        Get
            Return _numerico Is Nothing OrElse _numerico.PermitirPunto
        End Get
        Set(value As Boolean)
            If _numerico IsNot Nothing Then _numerico.PermitirPunto = value
        End Set
    End Property

End Class
