' Adds a private delegate to the module, shaped like the Win32 EnumWindows callback: window handle
' and parameter in, Boolean out.
Partial Public Module QaRecorrido

    Private Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean

End Module
