''' <summary>
''' Numeros de documento consecutivos. Cada oficina tiene su propio cajon de numeros
''' por tipo de documento (matriz y cada tienda): la tabla sis_series_folios lleva el
''' consecutivo y TODO el armado del numero vive en este modulo -- los programas solo
''' solicitan un numero.
''' </summary>
Public Module FolioDocumento

    ''' <summary>Largo fijo del consecutivo (8 digitos, de 00000000 a 99999999).</summary>
    Public Const AnchoConsecutivo As Integer = 8

    ' Punto del documento: la terminal (caja) o el almacen donde se emite. Un documento
    ' (cotizacion, remision, compra...) puede nacer en la matriz (sin punto), en una caja
    ' o en un almacen; la serie refleja ese origen. C = caja, A = almacen.
    Public Const PuntoCaja As String = "C"
    Public Const PuntoAlmacen As String = "A"

    ''' <summary>
    ''' "Serie" total del cajon de numeros: quien (empresa + sucursal), en que punto se
    ''' emite (caja/almacen + su id) -- vacio para la matriz -- y que documento (por su
    ''' clave: VTA, REM, COT...). Ej. "01M1C2-VTA", "01M1A5-COMP".
    ''' </summary>
    Public Function ArmarSerie(codigoEmpresa As String, codigoSucursal As String,
                               tipoPunto As String, idPunto As Integer?, claveTipoDocumento As String) As String
        ' Every part is required; a missing one throws instead of building a series that could
        ' collide with another.
        If String.IsNullOrWhiteSpace(codigoEmpresa) Then
            Throw New InvalidOperationException("La empresa no tiene codigo corto: no se puede armar la serie del folio. Revisa tes_empresas.codigo.")
        End If
        If String.IsNullOrWhiteSpace(codigoSucursal) Then
            Throw New InvalidOperationException("La sucursal no tiene codigo corto: no se puede armar la serie del folio. Revisa sis_sucursales.codigo.")
        End If
        If String.IsNullOrWhiteSpace(claveTipoDocumento) Then
            Throw New InvalidOperationException("Falta la clave del tipo de documento para armar la serie del folio.")
        End If
        Dim punto As String = ""
        ' The point goes in only when both type and id are present. "01","M1","c",2,"VTA" gives
        ' "01M1C2-VTA"; with no id it gives "01M1-VTA".
        If idPunto.HasValue AndAlso Not String.IsNullOrWhiteSpace(tipoPunto) Then
            punto = tipoPunto.Trim().ToUpperInvariant() & idPunto.Value.ToString()
        End If
        Return codigoEmpresa.Trim() & codigoSucursal.Trim() & punto & "-" & claveTipoDocumento.Trim()
    End Function

    ''' <summary>Une serie y consecutivo: "01M1C2-VTA-00000001"; sin serie, solo el consecutivo.</summary>
    Public Function Formatear(serie As String, folio As Long) As String
        ' Without a series the folio prints unpadded.
        If String.IsNullOrWhiteSpace(serie) Then Return folio.ToString()
        ' Pads to 8 digits: 1 gives "00000001". A folio above 99999999 prints all its digits.
        Return serie.Trim() & "-" & folio.ToString(New String("0"c, AnchoConsecutivo))
    End Function

    ''' <summary>
    ''' Fragmento SQL para armar el numero real al LEER un encabezado. El campo "serie"
    ''' de cada documento guarda TODA la serie y el "folio" el consecutivo puro. Un
    ''' encabezado SIN serie muestra el consecutivo puro -- jamas se le remienda una serie
    ''' inventada, porque podria chocar con otro documento bueno. Pasale el alias de la
    ''' tabla ("r", "doc", "comp"; vacio si la consulta no la aliasea).
    ''' </summary>
    Public Function FragmentoSql(aliasDocumento As String) As String
        Dim p As String = If(String.IsNullOrWhiteSpace(aliasDocumento), "", aliasDocumento.Trim() & ".")
        ' Must yield the same text as Formatear. It matches only while folio has at most 8 digits,
        ' because PostgreSQL LPAD cuts longer text to 8 characters.
        Return "CASE WHEN " & p & "serie IS NULL OR " & p & "serie='' " &
               "THEN " & p & "folio::text " &
               "ELSE " & p & "serie || '-' || LPAD(" & p & "folio::text, " & AnchoConsecutivo & ", '0') END"
    End Function

End Module
