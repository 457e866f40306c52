''' <summary>
''' Preferencias operativas para las busquedas de articulos.
''' SoloConSaldoPorDefecto indica si las busquedas ofrecen por defecto solo
''' articulos con saldo. Por defecto esta desactivada: las busquedas ofrecen
''' todos los articulos.
''' </summary>
Public Module PreferenciasBusqueda
    ''' <summary>
    ''' Module-level value shared by every caller; Configurar replaces it for all later searches.
    ''' </summary>
    Public Property SoloConSaldoPorDefecto As Boolean = False

    Public Sub Configurar(soloConSaldo As Boolean)
        SoloConSaldoPorDefecto = soloConSaldo
    End Sub
End Module
