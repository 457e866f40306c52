''' <summary>
''' Alta o cambio de un periodo de nomina (POST /api/nomina/periodos): Id 0 es alta. Si el cuerpo
''' no trae Dias ni Activo, queda un dia y activo.
''' </summary>
Public Class PeriodoNominaRequestDTO
    Public Property Id As Integer
    Public Property Descripcion As String
    ''' <summary>An omitted Dias binds as 1 rather than 0.</summary>
    Public Property Dias As Integer = 1
    Public Property Activo As Boolean = True
End Class

''' <summary>
''' Alta o cambio de un catalogo que solo lleva descripcion y activo: los puestos
''' (POST /api/nomina/puestos) y los tipos de contrato (POST /api/nomina/tipos-contrato).
''' </summary>
Public Class CatalogoDescripcionRequestDTO
    Public Property Id As Integer
    Public Property Descripcion As String
    Public Property Activo As Boolean = True
End Class

''' <summary>Alta o cambio de un dia festivo (POST /api/nomina/dias-festivos).</summary>
Public Class DiaFestivoRequestDTO
    Public Property Id As Integer
    Public Property Fecha As Date
    Public Property Descripcion As String
End Class
