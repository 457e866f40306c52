''' <summary>
''' Carta porte settings, each with a default, grouped as porteador, taxes, system articles,
''' retention target and tax lock.
''' </summary>
Public Class ConfiguracionCartaPorteDTO
    ' --- Porteador ---
    Public Property PropiaTipo As String = "T"        '"T"=Transportista, "I"=Intermediario, "P"=Propia
    ''' <summary>
    ''' Held as a plain string, so values other than "NOMINAL" or "LINEA" aren't rejected here.
    ''' </summary>
    Public Property FleteModo As String = "NOMINAL"      '"NOMINAL" o "LINEA"
    Public Property FleteNominal As Decimal = 0.89D
    Public Property Serie As String = "CP"

    ' --- Impuestos ---
    Public Property SimbolicoConImpuestos As Boolean = True

    ' --- Artículos del sistema ---
    Public Property ArticuloRetClave As String = "FLETE"
    ''' <summary>
    ''' SAT keys are kept as strings, so their digits stay exactly as given.
    ''' </summary>
    Public Property ArticuloRetSat As String = "78101801"
    Public Property ArticuloRetDescripcion As String = "FLETE"
    Public Property ArticuloIvaClave As String = "FLETE INTERN"
    Public Property ArticuloIvaSat As String = "78101800"
    Public Property ArticuloIvaDescripcion As String = "FLETE"

    '"FISICA" o "MORAL"
    Public Property RetencionA As String = "FISICA"
    '"AVISAR" o "PERMITIR"
    Public Property CandadoImpuestos As String = "AVISAR"

End Class
