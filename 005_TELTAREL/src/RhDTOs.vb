''' <summary>
''' Plain data classes for the HR catalogs: skills, evaluation questions, interviewers, job
''' profiles, and the rows that link a job to its skills and to its questions. They hold no logic.
''' Text properties start as "" and Activo starts as True, so a new instance has no null text. The
''' link classes carry a name or text (SkillNombre, PreguntaTexto) alongside the ids they join.
''' </summary>
Public Class RhSkillDTO
    Public Property Id As Integer
    Public Property Clave As String = ""
    Public Property Nombre As String = ""
    Public Property Tipo As String = ""
    ''' <summary>
    ''' Nothing means the skill has no document type tied to it.
    ''' </summary>
    Public Property DocumentoTipoId As Integer?
    Public Property Activo As Boolean = True
End Class

''' <summary>Una pregunta de evaluacion. Puede ser general o ir ligada a un skill.</summary>
Public Class RhPreguntaDTO
    Public Property Id As Integer
    Public Property Texto As String = ""
    Public Property Tipo As String = ""
    Public Property Categoria As String = ""
    ''' <summary>
    ''' A general question is one that need not be tied to a skill, so SkillId may stay Nothing.
    ''' </summary>
    Public Property General As Boolean
    ''' <summary>Los renglones en blanco que ganara al imprimirla.</summary>
    Public Property Renglones As Integer = 1
    Public Property Orden As Integer
    ''' <summary>
    ''' Nothing when the question is not tied to a skill.
    ''' </summary>
    Public Property SkillId As Integer?
    Public Property Activo As Boolean = True
End Class

Public Class RhEntrevistadorDTO
    Public Property Id As Integer
    Public Property Nombre As String = ""
    Public Property Cargo As String = ""
    Public Property Activo As Boolean = True
End Class

''' <summary>El perfil del puesto.</summary>
Public Class RhPuestoPerfilDTO
    Public Property Id As Integer
    Public Property PuestoId As Integer
    Public Property Mision As String = ""
    Public Property Funciones As String = ""
    Public Property EscolaridadMin As String = ""
    Public Property ExperienciaMeses As Integer
    ''' <summary>
    ''' EdadMinima defaults to 0, while EdadMaxima is nullable so that Nothing can mean no upper
    ''' limit.
    ''' </summary>
    Public Property EdadMinima As Integer
    Public Property EdadMaxima As Integer?
    Public Property Riesgo As String = ""
End Class

Public Class RhPuestoSkillDTO
    Public Property Id As Integer
    Public Property PuestoId As Integer
    Public Property SkillId As Integer
    Public Property SkillNombre As String = ""
    Public Property NivelRequerido As Integer
    Public Property Indispensable As Boolean
    Public Property Orden As Integer
End Class

Public Class RhPuestoPreguntaDTO
    Public Property Id As Integer
    Public Property PuestoId As Integer
    Public Property PreguntaId As Integer
    Public Property PreguntaTexto As String = ""
    Public Property Orden As Integer
End Class
