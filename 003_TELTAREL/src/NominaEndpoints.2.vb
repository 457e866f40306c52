Namespace TELTAREL
Partial Public Module NominaEndpoints
End Module
End Namespace
