''' <summary>Medidas oficiales dedo-montón, se mueven aquí como constantes
''' sin fórmula: cambiar el estándar es editar este archivo.</summary>
Public Module NormaTactil
    ''' <summary>La norma mínima: 40px mínimo — contrato.</summary>
    Public Const MinimoToque As Integer = 40
    ''' <summary>Altura de un campo de captura.</summary>
    Public Const AltoCampo As Integer = 48
    ''' <summary>
    ''' Measured in points, not pixels like the other sizes here, so it does not compare against
    ''' MinimoToque.
    ''' </summary>
    Public Const LetraCampoPt As Single = 12.0F
    ''' <summary>
    ''' At 44 this sits below AltoCampo (48) but stays above MinimoToque (40).
    ''' </summary>
    Public Const AltoRenglon As Integer = 44
    ''' <summary>Altura normal.</summary>
    Public Const AltoBoton As Integer = 48
    ''' <summary>Botón del tablero móvil y pendientes.</summary>
    Public Const AltoBotonFrecuente As Integer = 64
    ''' <summary>
    ''' A gap between targets, not a target, so MinimoToque does not apply.
    ''' </summary>
    Public Const Separacion As Integer = 8
End Module

''' <summary>Un renglón de RhHorario en el cache de JornadaPorFecha:
''' Entrada/Salida que tecleó el operador; Nothing = descanso.</summary>
Public Structure RhHorarioDia
    Public TurnoId As Integer
    Public EsDescanso As Boolean
    Public Entrada As TimeSpan?
    Public Salida As TimeSpan?
    Public CruzaMedianoche As Boolean
    Public MinutosComida As Integer
    Public ToleranciaMin As Integer
    ''' <summary>El módulo TELTAREL_hoy.RhDia: la FALTA la califica él
    ''' cerrado, jamás el reloj checador local.</summary>
    Public MinutosFalta As Integer
End Structure
