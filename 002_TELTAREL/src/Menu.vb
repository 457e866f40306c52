' Plain data holders with no behaviour: UbicacionMenu keeps four strings, and EntradaMenu pairs
' its Permiso and Texto strings with a ToolStripMenuItem in Destino.
Imports System.Windows.Forms.ToolStripMenuItem
Imports Microsoft.VisualBasic.ApplicationServices

Public Class UbicacionMenu
    Public Property MenuSuperior As String
    Public Property Submenu As String
    Public Property Texto As String
    Public Property Ruta As String

End Class
Public Class EntradaMenu
    Public Property Permiso As String
    Public Property Texto As String
    Public Property Destino As ToolStripMenuItem
End Class
