Imports TELTAREL.BD
Imports System.Text.Json
Imports System.Net.Http


Partial Public Class PrincipalForm
  Inherits Form

  ' ==========================================================================
  ' CONTROLES DEL MENÚ Y LA BARRA
  ' ==========================================================================

  ' ==========================================================================
  ' CAMPOS PRIVADOS
  ' ==========================================================================

End Class
