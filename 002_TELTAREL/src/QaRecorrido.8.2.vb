' Declares a callback delegate taking a window handle and an extra pointer, plus an empty class;
' Option Strict Off allows implicit narrowing conversions and late binding in this file.
Option Strict Off

Partial Module QaRecorrido

    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

End Module

Friend Class QaRecorridoAncla
End Class
