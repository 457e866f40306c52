Partial Public Module ClienteApi

End Module
