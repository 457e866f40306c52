''' <summary>Parámetros de la corrida de importación del Checador.</summary>
Public Class OpcionesImportacionChecadorDTO
    ''' <summary>True (por default) = corre la misma ruta de escritura pero hace ROLLBACK al final; jamás toca la BD real.
    ''' Con False la corrida escribe de verdad.</summary>
    Public Property Simular As Boolean = True
End Class
