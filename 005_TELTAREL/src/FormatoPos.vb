Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Formateo global de números, monedas y fechas del punto de venta.
''' Formato fijo de separadores: el punto "." es el separador decimal y
''' la coma "," el separador de miles (no depende de la configuración regional
''' de Windows). Los decimales se controlan por dos parámetros:
''' <list type="bullet">
''' <item><description><b>General (Pos_Decimales_General)</b>: precios, subtotales, totales y cantidades.</description></item>
''' <item><description><b>Fiscal (Pos_Decimales_Fiscal)</b>: precios sin impuestos en la factura SAT.</description></item>
''' </list>
''' Las cantidades usan el mismo valor que precios para que, por ejemplo, al
''' cambiar de 2 a 3 decimales "1.5" se vea como "1.500" y se pueda teclear más
''' precisión. Centralizar el formato evita que el backoffice y el front listen
''' decimales de forma inconsistente.
''' </summary>
Public Module FormatoPos

    ' Valores por defecto: 2 decimales generales, 4 fiscales.
    Public Const DecimalesGeneralPorDefecto As Integer = 2
    Public Const DecimalesFiscalPorDefecto As Integer = 4
    Public Const DecimalesMinimo As Integer = 0
    Public Const DecimalesMaximo As Integer = 6
    Public Const FormatoFechaPorDefecto As String = "dd/MM/yyyy"

    ''' <summary>
    ''' These are shared by every caller in the process and hold the defaults until Configurar runs.
    ''' </summary>
    Private _general As Integer = DecimalesGeneralPorDefecto
    Private _fiscal As Integer = DecimalesFiscalPorDefecto

    ''' <summary>Proveedor con separadores fijos: punto decimal y coma de miles,
    ''' sin importar la configuración regional de Windows.</summary>
    Public ReadOnly Proveedor As NumberFormatInfo = CrearProveedor()

    ''' <summary>Formatos de fecha que el usuario puede elegir.</summary>
    Public ReadOnly FormatosFechaPermitidos() As String = {"dd/MM/yyyy", "dd/MM/yy"}

    Private _formatoFecha As String = "dd/MM/yyyy"

    Private Function CrearProveedor() As NumberFormatInfo
        ' The invariant NumberFormatInfo is read-only, so it is cloned before its separators are
        ' set.
        Dim nfi As NumberFormatInfo = CType(CultureInfo.InvariantCulture.NumberFormat.Clone(), NumberFormatInfo)
        nfi.NumberGroupSeparator = ","
        nfi.NumberDecimalSeparator = "."
        nfi.CurrencyGroupSeparator = ","
        nfi.CurrencyDecimalSeparator = "."
        ' The invariant culture's currency symbol is not "$", so it is set here for any currency
        ' format that uses this provider.
        nfi.CurrencySymbol = "$"
        Return nfi
    End Function

    ''' <summary>Configura el formato de fecha usado en todo el sistema.
    ''' Solo se aceptan formatos con elección dd/MM de día antes que mes; si el
    ''' formato recibido no es uno de los permitidos o está vacío, aplica el
    ''' formato por defecto (dd/MM/yyyy). Se invoca al arrancar y al guardar la
    ''' configuración, antes de que se dibuje cualquier ventana.</summary>
    Public Sub ConfigurarFecha(ByVal formato As String)
        _formatoFecha = AcotarFormatoFecha(formato)
    End Sub

    ''' <summary>Devuelve el formato indicado si es uno de los permitidos; en
    ''' cualquier otro caso devuelve el formato por defecto.</summary>
    Public Function AcotarFormatoFecha(ByVal formato As String) As String
        Dim f As String = If(formato, "").Trim()
        ' The match is exact and case-sensitive, so "dd/mm/yyyy", null or blank text falls back to
        ' the default.
        If Not FormatosFechaPermitidos.Contains(f) Then Return FormatoFechaPorDefecto
        Return f
    End Function

    ''' <summary>Formato de fecha actual del sistema (dd/MM/yyyy por defecto).</summary>
    Public ReadOnly Property FormatoFecha As String
        Get
            Return _formatoFecha
        End Get
    End Property

    Public ReadOnly Property FormatoFechaHora As String
        Get
            Return _formatoFecha & " HH:mm"
        End Get
    End Property

    Public ReadOnly Property FormatoFechaHoraSegundos As String
        Get
            Return _formatoFecha & " HH:mm:ss"
        End Get
    End Property

    ''' <summary>Formatea una fecha con el formato actual del sistema (invariante).
    ''' Usa la fecha tal cual vino de la base, sin convertir zonas horarias.</summary>
    Public Function Fecha(ByVal d As Date) As String
        ' With the invariant culture, "/" in the pattern prints as a literal slash instead of a
        ' regional date separator.
        Return d.ToString(_formatoFecha, CultureInfo.InvariantCulture)
    End Function

    Public Function FechaHora(ByVal d As Date) As String
        Return d.ToString(FormatoFechaHora, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Sobrecarga tolerante a Object y DateTimeOffset: acepta DateTime,
    ''' DateTimeOffset o texto que se pueda interpretar como fecha. Los valores
    ''' que no se pueden interpretar como fecha pasan tal cual.</summary>
    Public Function Fecha(ByVal v As Object, Optional ByVal conHora As Boolean = False) As String
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return ""
        If TypeOf v Is Date Then
            Return If(conHora, FechaHora(CDate(v)), Fecha(CDate(v)))
        End If
        If TypeOf v Is DateTimeOffset Then
            ' Only the clock time is kept. The offset is dropped with no conversion to local time.
            Return If(conHora, FechaHora(CType(v, DateTimeOffset).DateTime), Fecha(CType(v, DateTimeOffset).DateTime))
        End If
        Dim d As Date
        ' Text in the system's own day-first form goes through LeerFecha, so "03/04/2024" is 3 April;
        ' any other text (ISO, for example) is read with the invariant culture.
        If LeerFecha(Convert.ToString(v, CultureInfo.InvariantCulture), d) OrElse
           Date.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            Return If(conHora, FechaHora(d), Fecha(d))
        End If
        Return Convert.ToString(v)
    End Function

    ''' <summary>Reconoce una fecha escrita en cualquiera de los formatos del
    ''' sistema (dd/MM/yyyy o dd/MM/yy, con o sin hora), independientemente del
    ''' formato actualmente configurado. El scanner de captura de ticket lee
    ''' fechas impresas como dd/MM/yy y no debe depender del formato elegido por
    ''' el usuario para mostrarlas. Días y meses de uno o dos dígitos.</summary>
    Public Function LeerFecha(ByVal texto As String, ByRef d As Date) As Boolean
        Dim t As String = If(texto, "").Trim()
        ' The digit count of the year picks the pattern. For example, "5/3/24 14:05" is read as
        ' d/M/yy with a time, giving 5 March 2024. TryParseExact needs the whole text to match, so
        ' any trailing text other than a time fails.
        Dim m As Match = Regex.Match(t, "^\d{1,2}/\d{1,2}/(\d+)")
        If Not m.Success Then Return False
        Dim fmtFecha As String = If(m.Groups(1).Value.Length <= 2, "d/M/yy", "d/M/yyyy")
        Dim fmts() As String = {fmtFecha & " H:mm:ss", fmtFecha & " H:mm", fmtFecha}
        Return Date.TryParseExact(t, fmts, CultureInfo.InvariantCulture, DateTimeStyles.None, d)
    End Function

    ''' <summary>Configura la cantidad de decimales general y fiscal. Cada
    ''' parámetro se acota de forma independiente al rango [0, 6]; un valor
    ''' fuera de rango aplica el valor por defecto correspondiente.</summary>
    Public Sub Configurar(ByVal general As Integer, ByVal fiscal As Integer)
        ' Each value is checked on its own, so an invalid general count does not change the fiscal
        ' count.
        _general = AcotarDecimales(general, DecimalesGeneralPorDefecto)
        _fiscal = AcotarDecimales(fiscal, DecimalesFiscalPorDefecto)
    End Sub

    ''' <summary>Cantidad de decimales general actual (precios, totales, cantidades).</summary>
    Public ReadOnly Property DecimalesGeneral As Integer
        Get
            Return _general
        End Get
    End Property

    ''' <summary>Cantidad de decimales fiscales actual (precio sin impuesto en factura SAT).</summary>
    Public ReadOnly Property DecimalesFiscal As Integer
        Get
            Return _fiscal
        End Get
    End Property

    ''' <summary>Devuelve <paramref name="valor"/> si está en [0, 6] o, si está
    ''' fuera de rango, el <paramref name="porDefecto"/> indicado.</summary>
    Public Function AcotarDecimales(ByVal valor As Integer, ByVal porDefecto As Integer) As Integer
        ' An out-of-range value returns the default, not the nearest bound. For example, 7 gives 2
        ' for general, not 6.
        If valor < DecimalesMinimo OrElse valor > DecimalesMaximo Then Return porDefecto
        Return valor
    End Function

    ''' <summary>Precio o total con separador de miles y DecimalesGeneral decimales (sin símbolo).</summary>
    Public Function Moneda(ByVal valor As Decimal) As String
        ' With 2 decimals, 1234.5 gives "1,234.50" and -1234.5 gives "-1,234.50".
        Return valor.ToString("N" & _general.ToString(), Proveedor)
    End Function

    Public Function MonedaConSigno(ByVal valor As Decimal) As String
        ' The sign goes before the minus, so -5 with 2 decimals gives "$-5.00".
        Return "$" & Moneda(valor)
    End Function

    ''' <summary>Cantidad escaneada o ingresada: misma precisión que precios/totales.</summary>
    Public Function Cantidad(ByVal valor As Decimal) As String
        Return valor.ToString("N" & _general.ToString(), Proveedor)
    End Function

    Public Function CantidadPrecisa(ByVal valor As Decimal) As String
        Return valor.ToString("N" & _general.ToString(), Proveedor)
    End Function

    ''' <summary>Precio unitario SIN impuestos para mostrar en el ticket fiscal
    ''' y en la factura SAT. Usa Pos_Decimales_Fiscal.</summary>
    Public Function MonedaFiscal(ByVal valor As Decimal) As String
        Return valor.ToString("N" & _fiscal.ToString(), Proveedor)
    End Function

    ''' <summary>Formato numérico del grid de ventas: usa precisión general.</summary>
    Public Function FormatoGrid() As String
        Return "N" & _general.ToString()
    End Function

    ''' <summary>Formato numérico para la columna fiscal del grid; usa precisión fiscal.</summary>
    Public Function FormatoGridFiscal() As String
        Return "N" & _fiscal.ToString()
    End Function

    ''' <summary>Redondear con la precisión general (precios, totales, cantidades).</summary>
    Public Function Redondear(ByVal valor As Decimal) As Decimal
        ' AwayFromZero rounds midpoints outward. With 2 decimals, 2.345 gives 2.35 and -2.345
        ' gives -2.35, where banker's rounding would give 2.34.
        Return Math.Round(valor, _general, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>Redondear con la precisión fiscal (precio unitario SIN impuestos).</summary>
    Public Function RedondearFiscal(ByVal valor As Decimal) As Decimal
        Return Math.Round(valor, _fiscal, MidpointRounding.AwayFromZero)
    End Function

End Module
