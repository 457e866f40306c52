' Adds a nested delegate type to the ContingenciaCliente partial class.
Namespace Offline
Partial Public NotInheritable Class ContingenciaCliente

    ''' <summary>
    ''' Handlers get no arguments, so they must read any state themselves.
    ''' </summary>
    Public Delegate Sub ColaCambioEventHandler()

End Class
End Namespace
