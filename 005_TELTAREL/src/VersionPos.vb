Public Module VersionPos

    ''' <summary>
    ''' Consts compile into referencing assemblies; rebuild them after changing this.
    ''' </summary>
    Public Const VersionApp As String = "3.760" ' <-- CAMBIAR AQUI LA VERSION GLOBALMENTE
    ''' <summary>
    ''' Change together with VersionApp, keeping the yyyy-MM-dd format.
    ''' </summary>
    Public Const FechaVersion As String = "2026-12-08"

End Module
