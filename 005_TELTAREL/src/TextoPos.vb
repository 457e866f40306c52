''' <summary>
''' Recorte defensivo de textos en el carril del PuertoPOS.
'''
''' El PuertoPOS declara capacidades de renglón (ancho legal de columna,
''' padding al ancho del renglón). Esto sólo funciona si el largo real del
''' texto no rompe el alineamiento: un texto más largo que su columna
''' desborda al renglón completo y la columna derecha se desplaza.
'''
''' Por eso el Core entrega sus propios textos (motivos de un ticket,
''' aviso de traslado, referencia de un movimiento) ya recortados a
''' <see cref="LargoMotivo"/> caracteres. Se recorta con puntos suspensivos
''' para que se note que el texto que llega al ticket fue cortado.
''' </summary>
Public Module TextoPos

    ''' <summary>
    ''' Largo máximo de los textos orientados a venta que el Core
    ''' entrega al Puerto (motivos de traslado/cancelación de ticket,
    ''' aviso de retoma, motivo y referencia de movimientos de caja). Con
    ''' el prefijo que le ponga el Core (por ejemplo "Ticket anterior: ")
    ''' se respeta el mismo largo total.
    ''' </summary>
    Public Const LargoMotivo As Integer = 200

    ''' <summary>Recorta un texto a <paramref name="largo"/> (o menos),
    ''' agregando puntos suspensivos cuando se corta.</summary>
    Public Function Recortar(texto As String, Optional largo As Integer = LargoMotivo) As String
        If texto Is Nothing Then Return Nothing
        If largo <= 0 Then Return ""
        If texto.Length <= largo Then Return texto
        ' With three characters or fewer there is no room for the ellipsis, so the text is cut
        ' bare: "abcdef" at largo 2 gives "ab".
        If largo <= 3 Then Return texto.Substring(0, largo)
        ' Keeps largo - 3 characters so that, with "...", the result is exactly largo long: 250
        ' characters at 200 become 197 plus "...".
        Return texto.Substring(0, largo - 3) & "..."
    End Function

    ''' <summary>Construye "prefijo + texto" respetando el largo total:
    ''' el prefijo entra completo si cabe y el texto sólo recibe el espacio
    ''' que le sobra.</summary>
    Public Function RecortarConPrefijo(prefijo As String, texto As String, Optional largo As Integer = LargoMotivo) As String
        Dim p = If(prefijo, "")
        ' A prefix that fills the whole length leaves no room for the text, so only the prefix is
        ' cut.
        If p.Length >= largo Then Return Recortar(p, largo)
        ' The text gets only the leftover room: "Ticket anterior: " is 17 characters, leaving 183
        ' of 200.
        Return p & Recortar(If(texto, ""), largo - p.Length)
    End Function

End Module
