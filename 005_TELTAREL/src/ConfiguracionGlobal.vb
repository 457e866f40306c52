''' <summary>
''' Los esquemas en que el SQL ubica las tablas: el global (catalogos compartidos por todas las
''' empresas, que el arranque crea) y el de la empresa de la sesion.
''' </summary>
Public NotInheritable Class ConfiguracionGlobal
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property EsquemaGlobal As String = "global"

    ''' <summary>El esquema efectivo de la conexion; public en una base de un solo esquema.</summary>
    Public Shared ReadOnly Property EsquemaDeEmpresa As String
        Get
            Dim esquema = Conexion.EsquemaEfectivo
            Return If(String.IsNullOrWhiteSpace(esquema), "public", esquema)
        End Get
    End Property
End Class
