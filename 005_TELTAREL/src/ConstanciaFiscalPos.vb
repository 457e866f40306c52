Imports System.Text.RegularExpressions
Imports PdfPig = UglyToad.PdfPig

''' <summary>
''' Lee la Constancia de Situacion Fiscal que el SAT emite en PDF
''' y entrega un DTO al frontend para pre-llenar el formulario de alta de POS.
'''
''' DRIFT ESPERADO: el SAT puede cambiar a una nueva plantilla en cualquier momento.
''' Si extraccion aquí se degrada, el frontend permite capturar a mano — nunca bloquear
''' al usuario. Cada campo clave soporta varias variantes de etiqueta (con/sin acentos).
''' </summary>
Public Module ConstanciaFiscalPos

    ' --- DTO serializable al frontend. ----------------------------------------------------

    Public Class ConstanciaFiscalDTO
        Public Property Rfc As String = ""
        Public Property Curp As String = ""
        Public Property EsPersonaFisica As Boolean
        Public Property NombreCompleto As String = ""
        Public Property RegimenesActivos As New List(Of String)  ' Textos crudos del PDF.
        Public Property CodigoPostal As String = ""
        Public Property TipoVialidad As String = ""
        Public Property NombreVialidad As String = ""
        Public Property NumeroExterior As String = ""
        Public Property NumeroInterior As String = ""
        Public Property Colonia As String = ""
        Public Property Localidad As String = ""
        Public Property Municipio As String = ""
        Public Property EntidadFederativa As String = ""
        Public Property Correo As String = ""
        Public Property TelefonoLada As String = ""
        Public Property TelefonoNumero As String = ""
        Public Property Advertencias As New List(Of String)

        ' Vistas derivadas. El frontend suele querer arrancar con el domicilio formateado y
        ' el teléfono concatenado — los entrega ya listos para no duplicar lógica.
        Public ReadOnly Property Direccion As String
            Get
                Dim p As New List(Of String)
                If NombreVialidad <> "" Then p.Add(NombreVialidad)
                ' Only the street line is built; colonia, postal code and the rest stay in their
                ' own fields. Example: "Reforma", "10", "" gives "Reforma #10".
                If NumeroExterior <> "" Then p.Add("#" & NumeroExterior)
                If NumeroInterior <> "" Then p.Add("Int. " & NumeroInterior)
                Return String.Join(" ", p)
            End Get
        End Property

        Public ReadOnly Property Telefono As String
            Get
                ' Example: area code "55" and number "1234-5678" give "5512345678".
                Dim t = TelefonoLada & TelefonoNumero
                ' Solo los dígitos; si son más de 15 no es un teléfono y se devuelve "".
                Dim s As String = New String(t.Where(Function(c) Char.IsDigit(c)).ToArray)
                Return If(s.Length <= 15, s, "")
            End Get
        End Property
    End Class

    ' --- API publica ---------------------------------------------------------------------

    Public Function LeerConstanciaDesdeBytes(contenido As Byte()) As ConstanciaFiscalDTO
        ' Null or empty input is not parsed; the DTO comes back with this one warning and every
        ' field left at its default.
        If contenido Is Nothing OrElse contenido.Length = 0 Then
            Dim d As New ConstanciaFiscalDTO()
            d.Advertencias.Add("El archivo llego vacio.")
            Return d
        End If
        Return InterpretarTexto(ExtraerTextoPlanoDeBytes(contenido))
    End Function

    ''' <summary>Devuelve el texto plano del PDF, el mismo que usa el lector de campos,
    ''' para el overlay "Texto Visual".</summary>
    Public Function TextoVisualDePdf(contenido As Byte()) As String
        ' Returns an empty string instead of opening the PDF, so the overlay shows nothing rather
        ' than throwing.
        If contenido Is Nothing OrElse contenido.Length = 0 Then Return ""
        Return ExtraerTextoPlanoDeBytes(contenido)
    End Function

    '' --- Extraccion de texto -------------------------------------------------------------

    Private Function ExtraerTextoPlanoDeBytes(contenido As Byte()) As String
        ' El lector trabaja sobre todo el texto de la página en orden visual, no solo sobre
        ' lo que queda dentro de las cajas con bordes: el SAT a veces imprime datos fuera de ellas.
        Using doc = PdfPig.PdfDocument.Open(contenido)
            ' The document is disposed once the text is built; only the returned string outlives
            ' it.
            Return ArmarTexto(doc)
        End Using
    End Function

    ''' <summary>
    ''' Builds text with the same ArmarTexto, so the disk path and the byte path give identical text
    ''' for the same PDF.
    ''' </summary>
    Private Function ExtraerTextoPlano(rutaPdf As String) As String
        ' Logica identica a la ruta por bytes pero abriendo directo del path
        ' (no de bytes en memoria). Se mantiene porque LeerConstanciaSituacionFiscal
        ' abre desde disco.
        Using doc = PdfPig.PdfDocument.Open(rutaPdf)
            Return ArmarTexto(doc)
        End Using
    End Function

    ''' <summary>Arma el texto en orden visual: dos palabras caen en la misma fila si sus
    ''' centros verticales están a menos de 4 puntos uno del otro; cada fila se ordena de
    ''' izquierda a derecha y se separa de la siguiente con un espacio. Páginas concatenadas
    ''' con espacio. Al final los espacios repetidos se reducen a uno.</summary>
    Private Function ArmarTexto(documento As PdfPig.PdfDocument) As String
        Dim sb As New Text.StringBuilder()
        For Each pagina In documento.GetPages()
            Dim filas As New List(Of List(Of PdfPig.Content.Word))
            ' Words are visited from the top of the page down, so rows are created in reading
            ' order.
            For Each w In pagina.GetWords().OrderByDescending(Function(k) k.BoundingBox.Top)
                Dim centroY = (w.BoundingBox.Top + w.BoundingBox.Bottom) / 2
                ' Una palabra entra a la fila cuyo primer elemento tenga el centro a menos de 4pt.
                ' Con una tolerancia menor, partes como el Código Postal ("Código", "Postal",
                ' el número) caen en filas distintas, el orden se rompe y la extracción falla.
                Dim fila = filas.FirstOrDefault(Function(l) Math.Abs((l(0).BoundingBox.Top + l(0).BoundingBox.Bottom) / 2 - centroY) < 4)
                If fila IsNot Nothing Then fila.Add(w) Else filas.Add(New List(Of PdfPig.Content.Word) From {w})
            Next
            For Each l In filas
                ' Within a row words are joined left to right, so a label and the value printed to
                ' its right stay adjacent.
                sb.Append(String.Join(" ", l.OrderBy(Function(k) k.BoundingBox.Left).Select(Function(k) k.Text)))
                sb.Append(" "c)
            Next
        Next
        ' Whitespace is collapsed so labels written with single spaces still match.
        Return Regex.Replace(sb.ToString(), "\s+", " ").Trim()
    End Function

    ' --- Extraer campo entre una etiqueta y el inicio de la siguiente -------------------
    ' Tras aplanar el PDF queda: "RFC: X CURP: Y Nombre (s): Z". Asi, para obtener un campo
    ' queremos lo que esta entre SU etiqueta y la SIGUIENTE etiqueta conocida. Sin la
    ' siguiente, capturamos hasta 200 caracteres despues (tope de seguro).
    Private Function ExtraerEntre(texto As String, etiqueta As String, ParamArray siguientes As String()) As String
        ' Only the first case-insensitive occurrence of the label is used; later repeats are
        ' ignored.
        Dim i = texto.IndexOf(etiqueta, StringComparison.OrdinalIgnoreCase)
        If i < 0 Then Return ""
        Dim inicio = i + etiqueta.Length
        ' Example: label found at index 10 with length 4 gives inicio 14 and fin at most 214.
        Dim fin = Math.Min(texto.Length, inicio + 200) ' tope seguro
        For Each s In siguientes
            If String.IsNullOrEmpty(s) Then Continue For
            ' The search starts after the label, and the earliest following label inside the
            ' window wins, whatever its order in the list.
            Dim j = texto.IndexOf(s, inicio, StringComparison.OrdinalIgnoreCase)
            If j >= 0 AndAlso j < fin Then fin = j
        Next
        ' Spaces and colons are trimmed only at the ends; inner colons stay.
        Return texto.Substring(inicio, fin - inicio).Trim(" "c, ":"c)
    End Function

    '' --- API publica --------------------------------------------------------------------

    ''' <summary>Lee una Constancia de Situacion Fiscal (PDF del SAT) y extrae los datos clave.
    ''' Rellena los campos que pudo leer y agrega una advertencia por cada dato clave que
    ''' no encontró, para que el usuario lo capture a mano.
    ''' NO escribe nada en la base de datos.</summary>
    Public Function LeerConstanciaSituacionFiscal(rutaPdf As String) As ConstanciaFiscalDTO
        Return InterpretarTexto(ExtraerTextoPlano(rutaPdf))
    End Function

    Private Function InterpretarTexto(texto As String) As ConstanciaFiscalDTO
        Dim d As New ConstanciaFiscalDTO With {
            .Rfc = ExtraerEntre(texto, "RFC:", "CURP:", "Nombre (s):", "Denominación/Razón Social:", "Denominacion/Razon Social:")
        }

        ' ─── IDENTIFICACION ───
        ' Si la constancia trae CURP se trata de una persona física.
        d.Curp = ExtraerEntre(texto, "CURP:", "Nombre (s):")
        ' The person type rests only on the CURP being read; if it is not read, the record goes
        ' through the company branch.
        d.EsPersonaFisica = (d.Curp <> "")

        If d.EsPersonaFisica Then
            ' ─── Persona Física ───
            Dim nombre = ExtraerEntre(texto, "Nombre (s):", "Primer Apellido:")
            Dim apPat = ExtraerEntre(texto, "Primer Apellido:", "Segundo Apellido:")
            Dim apMat = ExtraerEntre(texto, "Segundo Apellido:", "Fecha inicio de operaciones:")
            ' Empty parts are skipped so a missing surname leaves no double space.
            d.NombreCompleto = String.Join(" ", {nombre, apPat, apMat}.Where(Function(s) s <> ""))
            If d.NombreCompleto = "" Then d.Advertencias.Add("No se pudo leer Nombre(s)/Apellidos -- captura el nombre a mano.")
        Else
            ' ─── Persona Moral ───
            d.NombreCompleto = ExtraerEntre(texto, "Denominación/Razón Social:", "Fecha inicio de operaciones:")
            If d.NombreCompleto = "" Then
                ' Variante de la etiqueta sin acentos.
                d.NombreCompleto = ExtraerEntre(texto, "Denominacion/Razon Social:", "Fecha inicio de operaciones:")
            End If
            ' ─── RECORTE: la Razón Social se acaba donde empiezan otras etiquetas ───
            ' Régimen Capital y Nombre Comercial pueden quedar entre la Razón Social y
            ' "Fecha inicio de operaciones:"; se corta en la primera que aparezca.
            Dim terminadoresRazon = {"Régimen Capital:", "Regimen Capital:", "Nombre Comercial:"}
            ' Each terminator can only shorten the name, so their order does not change the
            ' result.
            For Each t In terminadoresRazon
                Dim idx = d.NombreCompleto.IndexOf(t, StringComparison.OrdinalIgnoreCase)
                If idx >= 0 Then d.NombreCompleto = d.NombreCompleto.Substring(0, idx).Trim()
            Next
            If d.NombreCompleto = "" Then d.Advertencias.Add("No se pudo leer la Denominacion/Razon Social -- captura el nombre a mano (persona moral detectada por RFC de 12 caracteres).")
        End If
        If d.Rfc = "" Then d.Advertencias.Add("No se pudo leer el RFC -- verifica que el PDF sea una Constancia/Cedula del SAT real.")

        d.CodigoPostal = ExtraerEntre(texto, "Código Postal:", "Tipo de Vialidad:")
        If d.CodigoPostal = "" Then d.CodigoPostal = ExtraerEntre(texto, "Codigo Postal:", "Tipo de Vialidad:")

        ' ─── DOMICILIO (fiscal) ───
        d.TipoVialidad = ExtraerEntre(texto, "Tipo de Vialidad:", "Nombre de Vialidad:")
        d.NombreVialidad = ExtraerEntre(texto, "Nombre de Vialidad:", "Número Exterior:", "Numero Exterior:")
        ' Stops at the interior number or the neighborhood label, so an absent interior number
        ' still ends the value.
        d.NumeroExterior = ExtraerEntre(texto, "Número Exterior:", "Número Interior:", "Nombre de la Colonia:")
        If d.NumeroExterior = "" Then d.NumeroExterior = ExtraerEntre(texto, "Numero Exterior:", "Numero Interior:", "Nombre de la Colonia:")
        d.NumeroInterior = ExtraerEntre(texto, "Número Interior:", "Nombre de la Colonia:")
        If d.NumeroInterior = "" Then d.NumeroInterior = ExtraerEntre(texto, "Numero Interior:", "Nombre de la Colonia:")
        d.Colonia = ExtraerEntre(texto, "Nombre de la Colonia:", "Nombre de la Localidad:")
        d.Localidad = ExtraerEntre(texto, "Nombre de la Localidad:", "Nombre del Municipio")
        ' El municipio se toma a partir de "Demarcación Territorial:", con y sin acento.
        d.Municipio = ExtraerEntre(texto, "Demarcación Territorial:", "Nombre de la Entidad Federativa:")
        If d.Municipio = "" Then d.Municipio = ExtraerEntre(texto, "Demarcacion Territorial:", "Nombre de la Entidad Federativa:")
        d.EntidadFederativa = ExtraerEntre(texto, "Nombre de la Entidad Federativa:", "Entre Calle:")

        ' ─── CONTACTO ───
        d.Correo = ExtraerEntre(texto, "Correo Electrónico:", "Tel. Fijo Lada:", "Estado del domicilio:")
        If d.Correo = "" Then d.Correo = ExtraerEntre(texto, "Correo Electronico:", "Tel. Fijo Lada:", "Estado del domicilio:")
        ' Keeps the first token shaped like an address; if there is none the field becomes empty,
        ' never the raw text.
        Dim mc = Regex.Match(d.Correo, "[\w.+\-]+@[\w\-]+(\.[\w\-]+)+")
        d.Correo = If(mc.Success, mc.Value, "") ' deja solo el correo, sin la etiqueta pegada
        ' Ends at "Número:" with the colon, so labels such as "Número Exterior:" do not cut the
        ' area code.
        d.TelefonoLada = ExtraerEntre(texto, "Tel. Fijo Lada:", "Número:", "Numero:")
        d.TelefonoNumero = ExtraerEntre(texto, "Número:", "Estado del domicilio:")
        If d.TelefonoNumero = "" Then d.TelefonoNumero = ExtraerEntre(texto, "Numero:", "Estado del domicilio:")

        ' Los datos leídos no se validan aquí; solo se avisa si falta el Código Postal.
        If d.CodigoPostal = "" Then d.Advertencias.Add("No se pudo leer el Codigo Postal del domicilio -- captura la direccion a mano.")

        ' ─── Regímenes fiscales vigentes ───
        ' Solo se toma un régimen cuando trae fecha de inicio y NO trae fecha de fin (vigente).
        ' La sección se acota hasta "Obligaciones:" para no arrastrar el resto del documento.
        Dim seccion = ExtraerEntreCompleto(texto, "Regímenes:", "Obligaciones:")
        If seccion = "" Then seccion = ExtraerEntreCompleto(texto, "Regimenes:", "Obligaciones:")
        ' Quita los encabezados de la tabla de regímenes.
        seccion = Regex.Replace(seccion, "^\s*Régimen\s+Fecha Inicio\s+Fecha Fin\s*", "", RegexOptions.IgnoreCase)
        ' Any digit ends the regime name. Example: "Sueldos 01/01/2020 Arrendamiento 01/01/2015
        ' 31/12/2019" yields two matches, and only "Sueldos" is active.
        For Each m As Match In Regex.Matches(seccion, "([^\d]+?)\s*(\d{2}/\d{2}/\d{4})\s*(\d{2}/\d{2}/\d{4})?")
            Dim rx = m.Groups(1).Value.Trim()
            Dim ff = m.Groups(3).Value
            ' SÓLO el vigente: fecha fin vacía. Si trae fin, es régimen terminado y queda fuera.
            If rx <> "" AndAlso ff = "" Then d.RegimenesActivos.Add(rx)
        Next
        If d.RegimenesActivos.Count = 0 Then d.Advertencias.Add("No se pudo identificar el Regimen fiscal vigente -- selecciona el regimen a mano.")

        Return d
    End Function

    ' Extrae un bloque entero entre dos etiquetas (sin el limite de 200 caracteres),
    ' para que sigan varios renglones (ej. la tabla de regimenes).
    Private Function ExtraerEntreCompleto(texto As String, etiqueta As String, siguienteEtiqueta As String) As String
        Dim i = texto.IndexOf(etiqueta, StringComparison.OrdinalIgnoreCase)
        If i < 0 Then Return ""
        Dim inicio = i + etiqueta.Length
        Dim j = texto.IndexOf(siguienteEtiqueta, inicio, StringComparison.OrdinalIgnoreCase)
        Dim fin = If(j >= 0, j, texto.Length)
        Return texto.Substring(inicio, fin - inicio).Trim()
    End Function

End Module
