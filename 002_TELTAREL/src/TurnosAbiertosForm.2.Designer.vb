Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms

Partial Class TurnosAbiertosForm
    Inherits Form

End Class
