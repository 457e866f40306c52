Imports System.Security.Cryptography
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Serilog

''' <summary>
''' Motor genérico de FORMATOS IMPRESOS DE PAPEL: plantillas JSON
''' ("teltarel-formato") armadas con secciones y columnas, guardadas en
''' sis_plantillas_formato (aquí se llaman "cajas" a las secciones, no al
''' cajón de dinero). El motor GENERA el PDF de la plantilla.
'''
''' EMPAREJADO DE REGISTROS Y CFDI:
'''   - DOCUMENTOS (cotizaciones, pedidos, remisiones, ventas y compras):
'''     la FAMILIA no se guarda en el registro, se DERIVA de los efectos
'''     comerciales de su tipo (FamiliaPorEfectos).
'''   - CFDI: se clasifican por su XML (TipoDeComprobante + nodo
'''     InformacionGlobal). Sus obligatorios SAT se EXIGEN por plantilla:
'''     ValidarObligatoriosCfdi rechaza una plantilla de CFDI a la que le
'''     falte cualquiera de ellos (SAT, Anexo 20).
''' Control de fábrica:
'''   - Las plantillas de fábrica se siembran desde los .json de una
'''     carpeta (SembrarDeFabrica) sin pisar las ediciones locales
'''     (huella de fábrica guardada al sembrar contra la huella actual).
'''   - Guardar crea o actualiza la COPIA DE LA EMPRESA
'''     (GuardarCopiaEmpresa); VolverAFabrica la borra y vuelve a sembrar.
'''   - Listar() expone FabricaMasNueva (la fábrica avanzó respecto de la
'''     versión base de la copia) y FabricaEditadaAqui (la plantilla de
'''     fábrica fue editada en esta instalación).
''' Los colores se guardan como "#RRGGBB".
''' </summary>
Public Module FormatoImpresoPos

    Public Const PermisoFormatos As String = "sisFormatosImpresos"
    Public Const FormatoJson As String = "teltarel-formato"

    ' Familias válidas para plantillas de documento impreso.
    ' Familias de DOCUMENTO (tabla ven_documentos): cotización, pedido,
    ' remisión, nota de venta (VENTA) y las equivalentes del ciclo de
    ' compras: orden de compra y compra.
    Public Const FamCotizacion As String = "COTIZACION"
    Public Const FamPedido As String = "PEDIDO"
    Public Const FamRemision As String = "REMISION"
    Public Const FamVenta As String = "VENTA"
    Public Const FamOrdenCompra As String = "ORDEN_COMPRA"
    Public Const FamCompra As String = "COMPRA"
    ' Familias CFDI: al salir timbradas se REPRESENTAN en papel por este
    ' mismo motor.
    Public Const FamFactura As String = "FACTURA"
    Public Const FamNotaCredito As String = "NOTA_CREDITO"
    Public Const FamComplementoPago As String = "COMPLEMENTO_PAGO"
    Public Const FamFacturaGlobal As String = "FACTURA_GLOBAL"
    Public Const FamReciboNomina As String = "RECIBO_NOMINA"
    Public Const FamNominaCfdi As String = "NOMINA_CFDI"
    ' Familias que NO son documentos timbrables del ciclo de venta/compra:
    ' se arman con los datos de su propia tabla/reporte.
    Public Const FamVacaciones As String = "VACACIONES"
    Public Const FamReciboCobro As String = "RECIBO_COBRO"
    Public Const FamReciboPago As String = "RECIBO_PAGO"
    Public Const FamMinuta As String = "MINUTA"
    Public Const FamActaAdministrativa As String = "ACTA_ADMINISTRATIVA"
    Public Const FamRecepcionMaquila As String = "RECEPCION_MAQUILA"
    ''' <summary>
    ''' Leer reads these by position, so the order here and there must change together. Nullable
    ''' text columns are wrapped in COALESCE so GetString never meets NULL.
    ''' </summary>
    Private Const Columnas As String = "p.id, p.codigo::text, p.familia, p.nombre, COALESCE(p.descripcion,''), " &
        "p.empresa_id, p.definicion, p.version, p.version_base, COALESCE(p.huella_fabrica,''), " &
        "p.actualizacion_disponible, p.activo, COALESCE(u.nombre,''), p.updated_at"
    ''' <summary>
    ''' The user is LEFT JOINed so rows saved without a user are still returned.
    ''' </summary>
    Private Const Desde As String = " FROM sis_plantillas_formato p LEFT JOIN sis_usuarios u ON u.id = p.usuario_id "

    ''' <summary>
    ''' RECIBO_NOMINA is absent: internal payroll is filled as a receipt, while NOMINA_CFDI is
    ''' filled from the stamped XML.
    ''' </summary>
    Private _FamiliasCfdi() As String = {FamFactura, FamNotaCredito, FamComplementoPago, FamFacturaGlobal, FamNominaCfdi}
    Private _FamiliasRecibo() As String = {FamReciboNomina, FamVacaciones, FamReciboCobro, FamReciboPago, FamMinuta, FamActaAdministrativa, FamRecepcionMaquila}
    ''' <summary>
    ''' This order also sets how Listar sorts entries.
    ''' </summary>
    Private _Familias() As String = {FamCotizacion, FamPedido, FamRemision, FamVenta,
        FamOrdenCompra, FamCompra,
        FamFactura, FamNotaCredito, FamComplementoPago, FamFacturaGlobal,
        FamReciboCobro, FamReciboPago, FamReciboNomina, FamNominaCfdi,
        FamVacaciones, FamMinuta, FamActaAdministrativa, FamRecepcionMaquila}

    Public ReadOnly TiposSeccion() As String = {"encabezado", "contraparte", "partidas", "totales", "bandaTotal", "texto", "firmas", "pie", "datos", "sellos", "rayado"}
    Public ReadOnly TiposColumna() As String = {"consecutivo", "imagen", "texto", "campo"}
    ''' <summary>
    ''' The name may include "#", so a list marker such as "{#conceptos" is captured as
    ''' "#conceptos", separate from the plain name.
    ''' </summary>
    Private ReadOnly MarcaCampo As New Regex("\{([A-Za-z0-9_#]+)")

    ''' <summary>Familias cuyos formatos pertenecen al CFDI (se llenan con
    ''' los datos del XML fiscal timbrado); el resto ("documento") se
    ''' llena con los registros internos de cada tipo.</summary>
    Public ReadOnly Property FamiliasCfdi As String()
        Get
            Return _FamiliasCfdi
        End Get
    End Property

    ''' <summary>Familias que se llenan con un RECIBO interno (nómina,
    ''' vacaciones, cobros y pagos): ni documentos de venta/compra ni
    ''' CFDI timbrados.</summary>
    Public ReadOnly Property FamiliasRecibo As String()
        Get
            Return _FamiliasRecibo
        End Get
    End Property

    Public Function EsFamiliaCfdi(familia As String) As Boolean
        ' Nothing is treated as "", which never matches. Case is ignored.
        Return FamiliasCfdi.Contains((If(familia, "")).ToUpperInvariant())
    End Function

    ''' <summary>Familias que se llenan con un RECIBO interno (nómina,
    ''' vacaciones, recepciones de maquila...).</summary>
    Public Function EsFamiliaRecibo(familia As String) As Boolean
        Return FamiliasRecibo.Contains((If(familia, "")).ToUpperInvariant())
    End Function

    Public Function NombreFamilia(familia As String) As String
        Select Case (If(familia, "")).ToUpperInvariant()
            Case FamCotizacion : Return "Cotización"
            Case FamPedido : Return "Pedido"
            Case FamRemision : Return "Remisión"
            Case FamVenta : Return "Nota de venta / factura sin CFDI"
            Case FamOrdenCompra : Return "Orden de compra"
            Case FamCompra : Return "Compra"
            Case FamFactura : Return "Factura CFDI (ingreso)"
            Case FamNotaCredito : Return "Nota de crédito CFDI (egreso)"
            Case FamComplementoPago : Return "Complemento de pago CFDI"
            Case FamFacturaGlobal : Return "Factura global CFDI"
            Case FamReciboNomina : Return "Recibo de nómina (interno)"
            Case FamNominaCfdi : Return "Recibo de nómina CFDI (timbrado)"
            Case FamVacaciones : Return "Constancia de vacaciones"
            Case FamReciboCobro : Return "Recibo de cobro (clientes)"
            Case FamReciboPago : Return "Comprobante de pago (proveedores)"
            Case FamMinuta : Return "Minuta (RH)"
            Case FamActaAdministrativa : Return "Acta administrativa (RH)"
            Case FamRecepcionMaquila : Return "Recepción de maquila"
            ' Unknown families come back unchanged, Nothing included.
            Case Else : Return familia
        End Select
    End Function


    Public ReadOnly Property Familias As String()
        Get
            Return _Familias
        End Get
    End Property

    ''' <summary>Emparejado de los efectos comerciales del TIPO de
    ''' documento con la FAMILIA de su formato impreso (la familia NO se
    ''' guarda en ven_tipos_documento: se deriva). Devuelve "" cuando el
    ''' tipo no es de venta ni de compra — en esos casos la familia la
    ''' aporta el propio registro/XML fiscal.</summary>
    Public Function FamiliaPorEfectos(genero As String, naturaleza As String,
            afectaInventario As Boolean, afectaCxcCxp As Boolean,
            procesoNegocio As String, ordenProceso As Integer) As String
        Dim nat As String = (If(naturaleza, "")).ToUpperInvariant()
        ' genero is compared with the VENTA and COMPRA family constants because they share the
        ' same spelling. Any other genero, such as COBRANZA, gives "".
        Select Case (If(genero, "")).ToUpperInvariant()
            Case FamVenta
                ' Neutro sin efectos = la FASE del proceso (cotización →
                ' pedido) según el orden del tipo en su proceso de negocio.
                If (nat = "NEUTRO" AndAlso Not afectaInventario AndAlso Not afectaCxcCxp) Then
                    ' A neutral type with no effects takes its family from its position in the
                    ' business process. Example: sale order 1 gives COTIZACION, 2 gives PEDIDO, 3
                    ' or more gives VENTA.
                    Select Case ordenProceso
                        Case 1 : Return FamCotizacion
                        Case 2 : Return FamPedido
                        Case Else : Return FamVenta
                    End Select
                End If
                ' Remisión: baja inventario en el tercer paso del ciclo de venta.
                If (afectaInventario AndAlso ordenProceso = 3 AndAlso procesoNegocio.ToUpperInvariant() = "VENTA_CICLO") Then Return FamRemision
                Return FamVenta
            Case FamCompra
                ' Neutro sin efectos = orden de compra; el resto = compra.
                If (nat = "NEUTRO" AndAlso Not afectaInventario AndAlso Not afectaCxcCxp) Then Return FamOrdenCompra
                Return FamCompra
            Case Else : Return ""
        End Select
    End Function


    ''' <summary>Huella de fábrica: SHA256 de la definición. Se compara
    ''' contra la huella guardada al sembrar la versión de fábrica, solo para
    ''' distinguir una plantilla editada localmente. El JSON se normaliza
    ''' antes (sin sangría) para que el mismo contenido siempre dé la misma
    ''' huella, sin importar cómo esté indentado el archivo.</summary>
    Public Function CalcularHuella(definicion As String) As String
        Dim normal As String
        Try
            ' The JSON is re-serialised compactly, so indentation and whitespace do not change the
            ' fingerprint. Property order and escaping still do, so reordering keys counts as an
            ' edit. Text that does not parse, including an empty definition, is hashed exactly as
            ' given.
            normal = JsonNode.Parse(If(definicion, "")).ToJsonString(Nothing)
        Catch
            normal = If(definicion, "")
        End Try
        Using sha As SHA256 = SHA256.Create()
            Dim bytes() As Byte = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(normal))
            Return Net48Compat.ToHexString(bytes).ToLowerInvariant()
        End Using
    End Function

    ''' <summary>Valida una plantilla ya serializada. Devuelve la lista de
    ''' errores legibles (vacía = válida).
    ''' Reglas: JSON, formato, código, cada sección con su tipo, la tabla
    ''' de partidas con al menos una columna ACTIVA (sin columnas activas el
    ''' documento saldría sin renglones), colores #RRGGBB, tamaño de letra
    ''' dentro de rango, y — para las familias de CFDI — que se conserve lo
    ''' mínimo que el SAT exige.
    ''' <paramref name="familiaForzada"/> es la familia que la plantilla DEBE
    ''' tener; si viene vacía se usa la del JSON.</summary>
    Public Function Validar(definicion As String, Optional familiaForzada As String = Nothing) As List(Of String)
        Dim errores As New List(Of String)
        Dim raiz As JsonObject
        Try
            raiz = TryCast(JsonNode.Parse(If(definicion, "")), JsonObject)
        Catch ex As Exception
            errores.Add("No es un JSON valido: " & ex.Message)
            Return errores
        End Try
        If raiz Is Nothing Then
            errores.Add("La plantilla debe ser un objeto JSON.")
            Return errores
        End If

        If JsonLeer.Texto(raiz, "formato", "") <> FormatoJson Then
            errores.Add("Falta ""formato"": ""teltarel-formato"".")
        End If
        If JsonLeer.Texto(raiz, "codigo", "").Trim() = "" Then
            errores.Add("Falta el codigo de la plantilla.")
        End If
        ' A non-empty forced family replaces the family written in the JSON. This is how a copy of
        ' a CFDI template is checked as CFDI whatever its JSON claims.
        Dim familia As String = If(String.IsNullOrEmpty(familiaForzada),
                                   JsonLeer.Texto(raiz, "familia", ""), familiaForzada)

        Dim est As JsonObject = TryCast(raiz("estilo"), JsonObject)
        If est IsNot Nothing Then
            For Each ck As String In New String() {"acento", "acentoSuave", "texto"}
                Dim c As String = JsonLeer.Texto(est, ck, "")
                ' An empty colour is accepted and only a non-empty value is checked. Three-digit
                ' and named colours are rejected.
                If c <> "" AndAlso Not System.Text.RegularExpressions.Regex.IsMatch(c, "^#[0-9A-Fa-f]{6}$") Then
                    errores.Add("El color " & ck & " debe ser #RRGGBB (trae """ & c & """).")
                End If
            Next
            ' 9 is the fallback passed when "tamano" is absent, which stays inside 5–20.
            Dim tam As Double = JsonLeer.Numero(est, "tamano", 9)
            If tam < 5 OrElse tam > 20 Then errores.Add("El tamano de letra debe estar entre 5 y 20.")
        End If

        Dim cajas As JsonArray = TryCast(raiz("secciones"), JsonArray)
        If cajas Is Nothing OrElse cajas.Count = 0 Then
            errores.Add("La plantilla no tiene secciones.")
            ' Without sections nothing further can be checked, so validation stops here. Earlier
            ' errors such as a missing code are still returned with this one.
            Return errores
        End If

        Dim idx As Integer = 0
        For Each nCaja As JsonNode In cajas
            idx += 1
            Dim caja As JsonObject = TryCast(nCaja, JsonObject)
            If caja Is Nothing Then
                errores.Add("La seccion " & idx & " no es un objeto.")
                Continue For
            End If
            Dim tipo As String = JsonLeer.Texto(caja, "tipo", "")
            ' The comparison is case-sensitive: "Partidas" is reported as unknown and its columns
            ' are not checked.
            If Not TiposSeccion.Contains(tipo) Then
                errores.Add("La seccion " & idx & " tiene un tipo desconocido: """ & tipo & """ " &
                            "(validos: " & String.Join(", ", TiposSeccion) & ").")
                Continue For
            End If
            If tipo <> "partidas" Then Continue For
            Dim cols As JsonArray = TryCast(caja("columnas"), JsonArray)
            If cols Is Nothing OrElse cols.Count = 0 Then
                errores.Add("La tabla de partidas no tiene columnas.")
                Continue For
            End If
            ' Sin columnas encendidas = documento sin partidas.
            Dim ancho As Double = 0
            Dim idc As Integer = 0
            For Each ncc As JsonNode In cols
                idc += 1
                Dim cc As JsonObject = TryCast(ncc, JsonObject)
                If cc Is Nothing Then
                    errores.Add("La columna " & idc & " no es un objeto.")
                    Continue For
                End If
                Dim tc As String = JsonLeer.Texto(cc, "tipo", "")
                ' An empty column type is read as "campo", the same default MarcasActivas uses.
                If tc = "" Then tc = "campo"
                If Not TiposColumna.Contains(tc) Then
                    errores.Add("La columna " & idc & " tiene un tipo desconocido: """ & tc & """.")
                End If
                Dim w As Double = JsonLeer.Numero(cc, "ancho", 0)
                ' Every column needs a positive width, even one that is switched off.
                If w <= 0 Then errores.Add("La columna " & idc & " (" & JsonLeer.Texto(cc, "titulo", "") & ") no tiene ancho.")
                ' Only columns not switched off add to the total. Example: widths 30 and 70 with
                ' the second switched off give 30, which is accepted. With both off the total is 0
                ' and the table is rejected.
                If JsonLeer.BoolDe(cc, "activo", True) Then ancho += w
            Next
            If ancho <= 0 Then errores.Add("La tabla de partidas no tiene ninguna columna encendida.")
        Next

        ' Los formatos de CFDI deben conservar lo mínimo que el SAT exige
        ' en la representación impresa (Anexo 20), para que nunca se
        ' imprima un documento fiscal incompleto.
        If EsFamiliaCfdi(familia) Then
            errores.AddRange(ValidarObligatoriosCfdi(raiz, familia.ToUpperInvariant()))
        End If

        Return errores
    End Function

    ''' <summary>Un campo obligatorio de la representación impresa de un
    ''' CFDI (SAT, Anexo 20): las marcas equivalentes (el XML trae el texto
    ''' o la clave del catálogo) que TIENEN que estar dentro de su
    ''' alcance.</summary>
    Public Class ObligatorioCfdiDTO
        ''' <summary>"" = el comprobante completo. Si no, la lista (separada
        ''' por "|") de los bloques en los que TIENE que estar la marca.</summary>
        Public Property Alcance As String = ""
        Public Property Marcas As String() = {}
        Public Property Descripcion As String = ""
    End Class

    ''' <summary>Los obligatorios de la representación impresa según el tipo
    ''' de comprobante (en una nómina no hay forma de pago; el complemento
    ''' de pago trae cada pago y cada documento pagado).</summary>
    Public Function ObligatoriosCfdi(familia As String) As List(Of ObligatorioCfdiDTO)
        Dim lista As New List(Of ObligatorioCfdiDTO)
        Dim ob As Action(Of String, String, String()) =
            Sub(al, que, marcas) lista.Add(New ObligatorioCfdiDTO() With {.Alcance = al, .Marcas = marcas, .Descripcion = que})
        Dim fam As String = (If(familia, "")).ToUpperInvariant()
        ' Cada campo obligatorio va como lista de marcas equivalentes:
        ' basta con que el documento lo traiga en cualquiera de sus formas.
        ' --- Encabezado, datos del CFDI y sus relacionados ---
        ob.Invoke("", "nombre del emisor", {"emisor_nombre"})
        ob.Invoke("", "RFC del emisor", {"emisor_rfc"})
        ob.Invoke("", "régimen fiscal del emisor", {"emisor_regimen", "emisor_regimen_clave"})
        ob.Invoke("", "lugar de expedición", {"lugar_expedicion"})
        ob.Invoke("", "nombre del receptor", {"receptor_nombre"})
        ob.Invoke("", "RFC del receptor", {"receptor_rfc"})
        ob.Invoke("", "régimen fiscal del receptor", {"receptor_regimen", "receptor_regimen_clave"})
        ob.Invoke("", "domicilio fiscal (CP) del receptor", {"receptor_cp"})
        ob.Invoke("", "uso del CFDI", {"uso_cfdi", "uso_cfdi_clave"})
        ob.Invoke("", "folio fiscal (UUID)", {"uuid"})
        ob.Invoke("", "fecha y hora de emisión", {"fecha_emision"})
        ob.Invoke("", "no. de certificado del emisor", {"no_certificado"})
        ob.Invoke("", "tipo de comprobante", {"tipo_comprobante", "tipo_comprobante_clave"})
        ob.Invoke("", "exportación", {"exportacion"})
        ob.Invoke("", "moneda", {"moneda", "moneda_clave"})
        ' The mark is always required, even though the value is printed only for currencies other
        ' than MXN.
        ob.Invoke("", "tipo de cambio (sale solo si no es MXN)", {"tipo_cambio"})
        ' CFDI relacionados: comparten el alcance "relacionados".
        ob.Invoke("relacionados", "CFDI relacionados: tipo de relación", {"tipo_relacion", "tipo_relacion_clave"})
        ob.Invoke("relacionados", "CFDI relacionados: UUID", {"uuids"})

        ' A payment complement requires each payment and each paid document inside their own
        ' blocks. The "uuid" under "doctos" is separate from the top-level folio fiscal.
        If fam = FamComplementoPago Then
            ' --- Complemento de pago: cada pago, cada parcialidad impresos ---
            ob.Invoke("pagos", "pago: fecha", {"fecha_pago"})
            ob.Invoke("pagos", "pago: forma de pago", {"forma_pago", "formapago"})
            ob.Invoke("pagos", "pago: moneda", {"moneda_pago"})
            ob.Invoke("pagos", "pago: monto", {"monto", "importe"})
            ob.Invoke("doctos", "documento pagado: UUID", {"uuid"})
            ob.Invoke("doctos", "documento pagado: parcialidad", {"parcialidad"})
            ob.Invoke("doctos", "documento pagado: saldo anterior", {"saldo_anterior"})
            ob.Invoke("doctos", "documento pagado: importe pagado", {"importe_pagado"})
            ob.Invoke("doctos", "documento pagado: saldo insoluto", {"saldo_insoluto"})
            ' --- Totales ---
            ob.Invoke("", "monto total de los pagos", {"pagos_monto_total"})
        ElseIf fam = FamNominaCfdi Then
            ' --- Recibo CFDI: no lleva forma de pago ---
            ob.Invoke("", "método de pago", {"metodo_pago", "metodo_pago_clave"})
            ' --- Concepto ---
            ob.Invoke("conceptos", "concepto: clave de producto o servicio", {"clave_prod_serv"})
            ob.Invoke("conceptos", "concepto: cantidad", {"cantidad"})
            ob.Invoke("conceptos", "concepto: clave de unidad", {"unidad", "clave_unidad"})
            ob.Invoke("conceptos", "concepto: descripción", {"descripcion"})
            ob.Invoke("conceptos", "concepto: valor unitario", {"valor_unitario", "precio"})
            ob.Invoke("conceptos", "concepto: descuento", {"descuento"})
            ob.Invoke("conceptos", "concepto: importe", {"importe"})
            ob.Invoke("conceptos", "concepto: objeto de impuesto", {"objeto_imp"})
            ob.Invoke("", "subtotal", {"subtotal"})
            ob.Invoke("", "descuento", {"descuento"})
            ob.Invoke("", "total", {"total", "neto"})
            ' --- Complemento de nómina ---
            ob.Invoke("", "tipo de nómina", {"nomina_tipo"})
            ob.Invoke("", "no. de empleado", {"num_empleado"})
            ob.Invoke("", "CURP del trabajador", {"curp"})
            ob.Invoke("", "fecha de pago", {"fecha_pago"})
            ob.Invoke("", "periodo pagado", {"periodo_pago", "fecha_inicial_pago"})
            ob.Invoke("", "días pagados", {"dias_pagados"})
            ob.Invoke("", "periodicidad del pago", {"periodicidad_pago"})
            ob.Invoke("renglones_nomina|percepciones", "cada percepción: concepto", {"percepcion", "concepto"})
            ob.Invoke("renglones_nomina|percepciones", "cada percepción: importe", {"importe_percepcion", "importe"})
            ob.Invoke("renglones_nomina|deducciones", "cada deducción: concepto", {"deduccion", "concepto"})
            ob.Invoke("renglones_nomina|deducciones", "cada deducción: importe", {"importe_deduccion", "importe"})
            ' --- Totales ---
            ob.Invoke("", "total de percepciones", {"total_percepciones"})
            ob.Invoke("", "total de deducciones", {"total_deducciones"})
        Else
            ' --- Comprobantes de ingreso / egreso / global ---
            ob.Invoke("", "forma de pago", {"forma_pago", "forma_pago_clave"})
            ob.Invoke("", "método de pago", {"metodo_pago", "metodo_pago_clave"})
            ' --- Concepto ---
            ob.Invoke("conceptos", "concepto: clave de producto o servicio", {"clave_prod_serv"})
            ob.Invoke("conceptos", "concepto: cantidad", {"cantidad"})
            ob.Invoke("conceptos", "concepto: clave de unidad", {"unidad", "clave_unidad"})
            ob.Invoke("conceptos", "concepto: descripción", {"descripcion"})
            ob.Invoke("conceptos", "concepto: valor unitario", {"valor_unitario", "precio"})
            ob.Invoke("conceptos", "concepto: descuento", {"descuento"})
            ob.Invoke("conceptos", "concepto: importe", {"importe"})
            ob.Invoke("conceptos", "concepto: objeto de impuesto", {"objeto_imp"})
            ob.Invoke("conceptos", "concepto: sus impuestos", {"impuestos_concepto"})
            ' --- Pie: los impuestos y los totales ---
            ob.Invoke("", "subtotal", {"subtotal"})
            ob.Invoke("", "descuento", {"descuento"})
            ob.Invoke("impuestos", "cada impuesto trasladado y retenido", {"importe_texto", "importe"})
            ob.Invoke("", "total", {"total"})
        End If

        ' La información global (periodicidad, meses, año) solo se exige
        ' en la factura global.
        If fam = FamFacturaGlobal Then
            ob.Invoke("", "información global (periodicidad, meses, año)", {"informacion_global", "global_periodicidad"})
        End If
        Return lista
    End Function

    Private Sub AgregarMarcas(destino As Dictionary(Of String, HashSet(Of String)), alcance As String, texto As String)
        If String.IsNullOrEmpty(texto) Then Return
        Dim conjunto As HashSet(Of String) = Nothing
        If Not destino.TryGetValue(alcance, conjunto) Then
            conjunto = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            destino(alcance) = conjunto
        End If
        ' Only the opening brace and the name are captured. "{fecha_emision}" and
        ' "{fecha_emision|dd/MM}" both yield fecha_emision. The set ignores case, so "{UUID}"
        ' satisfies "uuid".
        For Each m As Match In MarcaCampo.Matches(texto)
            conjunto.Add(m.Groups(1).Value)
        Next
    End Sub

    ''' <summary>Las marcas de campo que la plantilla USA DE VERDAD, por
    ''' bloque del diseño (alcance = "" para las secciones que no son tabla;
    ''' el nombre de la lista para las tablas). Las secciones y columnas
    ''' apagadas no cuentan.</summary>
    Private Function MarcasActivas(raiz As JsonObject) As Dictionary(Of String, HashSet(Of String))
        Dim r As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        Dim cajas As JsonArray = TryCast(raiz("secciones"), JsonArray)
        If cajas Is Nothing Then Return r
        For Each caja As JsonObject In cajas.OfType(Of JsonObject)()
            If Not JsonLeer.BoolDe(caja, "activo", True) Then Continue For
            Dim tipo As String = JsonLeer.Texto(caja, "tipo", "")
            ' Los sellos no cuentan para lo obligatorio: se exigen aparte
            ' como sección.
            If tipo = "sellos" Then Continue For
            Dim listaTabla As String = JsonLeer.Texto(caja, "lista", "").Trim()
            ' A partidas section with no "lista" registers its columns under the block "partidas".
            ' Sections of other types without a list register under "".
            If tipo = "partidas" AndAlso listaTabla = "" Then listaTabla = "partidas"
            For Each kv As KeyValuePair(Of String, JsonNode) In caja
                ' "tipo" and "lista" are skipped so the type name and list name are not scanned as
                ' text.
                If kv.Value Is Nothing OrElse kv.Key = "tipo" OrElse kv.Key = "lista" Then Continue For
                Dim arr As JsonArray = TryCast(kv.Value, JsonArray)
                If arr IsNot Nothing Then
                    For Each n As JsonNode In arr
                        Dim it As JsonObject = TryCast(n, JsonObject)
                        If it IsNot Nothing Then
                            If JsonLeer.BoolDe(it, "activo", True) Then
                                Select Case kv.Key
                                    ' Column marks go to the table's block whatever the section
                                    ' type. Only "campo" and "texto" columns, the default being
                                    ' "campo", are scanned in both their campo and detalle. Image
                                    ' and sequence columns add nothing.
                                    Case "columnas" ' solo cuenta si está ENCENDIDA
                                        Dim tbc As String = JsonLeer.Texto(it, "tipo", "campo")
                                        If tbc = "campo" OrElse tbc = "texto" Then
                                            AgregarMarcas(r, listaTabla, JsonLeer.Texto(it, "campo", ""))
                                            AgregarMarcas(r, listaTabla, JsonLeer.Texto(it, "detalle", ""))
                                        End If
                                    Case "renglones" ' cada renglón fijo trae su propia lista
                                        ' Each fixed row names its own block, so a "renglones"
                                        ' entry can satisfy a table-scoped field while sitting in
                                        ' a non-table section. An empty list places it at top
                                        ' level.
                                        AgregarMarcas(r, JsonLeer.Texto(it, "lista", "").Trim(), JsonLeer.Texto(it, "valor", ""))
                                    Case Else ' el título por su etiqueta; el resto por su valor
                                        ' Only "datos" sections register their items under their
                                        ' list. Items of any other section go to the top level,
                                        ' even when that section has a list.
                                        Dim listaT As String = If(tipo = "datos", listaTabla, "")
                                        If JsonLeer.Texto(it, "estilo", "").ToLowerInvariant() = "titulo" Then
                                            AgregarMarcas(r, listaT, JsonLeer.Texto(it, "etiqueta", ""))
                                        Else
                                            AgregarMarcas(r, listaT, JsonLeer.Texto(it, "valor", ""))
                                        End If
                                End Select
                            End If
                        ElseIf n IsNot Nothing Then
                            ' Plain strings in an array are scanned at top level, whatever the
                            ' section.
                            AgregarMarcas(r, "", n.ToString()) ' lista plana de textos
                        End If
                    Next
                ElseIf TypeOf kv.Value Is JsonValue Then
                    ' subrenglon es el texto que va DEBAJO de CADA partida
                    Dim listaX As String = If(tipo = "partidas" AndAlso kv.Key = "subrenglon", listaTabla, "")
                    AgregarMarcas(r, listaX, JsonLeer.Texto(caja, kv.Key, ""))
                End If
            Next
        Next
        Return r
    End Function


    ''' <summary>Valida contra el SAT una plantilla de CFDI: que, donde su
    ''' alcance dice, esté alguna de las marcas equivalentes de cada
    ''' obligatorio, que sigan activas las secciones de sellos y pie, y
    ''' que ninguna letra sea menor a 5 pt.</summary>
    Public Function ValidarObligatoriosCfdi(raiz As JsonObject, familia As String) As List(Of String)
        Dim errores As New List(Of String)
        Dim marcas As Dictionary(Of String, HashSet(Of String)) = MarcasActivas(raiz)
        ' Una marca está presente si aparece en cualquiera de los bloques
        ' de su alcance.
        Dim alcanceDe As Func(Of String, String, Boolean) =
            Function(al As String, m As String) As Boolean
                ' An empty scope splits into a single "" key, which holds the marks of non-table
                ' sections. "renglones_nomina|percepciones" is satisfied when the mark appears in
                ' either block.
                Return al.Split("|"c).Any(Function(b)
                                              Dim mm As HashSet(Of String) = Nothing
                                              Return marcas.TryGetValue(b, mm) AndAlso mm.Contains(m)
                                          End Function)
            End Function
        Dim faltan As New List(Of String)
        For Each ob As ObligatorioCfdiDTO In ObligatoriosCfdi(familia)
            If Not ob.Marcas.Any(Function(m) alcanceDe(ob.Alcance, m)) Then
                ' The first equivalent mark is shown as the representative of the field. Example:
                ' "uso del CFDI {uso_cfdi}". A table-scoped field adds its block, as in
                ' "{#conceptos}".
                faltan.Add(ob.Descripcion & " {" & ob.Marcas(0) & "}" & If(ob.Alcance = "", "", " en {#" & ob.Alcance & "}"))
            End If
        Next
        Dim cajas As JsonArray = TryCast(raiz("secciones"), JsonArray)
        Dim hay As Func(Of String, Boolean) =
            Function(t As String) As Boolean
                Return cajas IsNot Nothing AndAlso cajas.OfType(Of JsonObject)().Any(
                    Function(x) JsonLeer.Texto(x, "tipo", "") = t AndAlso JsonLeer.BoolDe(x, "activo", True))
            End Function
        ' Los dos bloques que cualquier representación impresa de CFDI
        ' lleva por obligación del SAT: los sellos y el pie.
        If Not hay("sellos") Then
            faltan.Add("los sellos (QR, cadena original, sello del CFDI y del SAT, fecha de certificación, RFC del PAC y no. de certificado del SAT)")
        End If
        If Not hay("pie") Then
            faltan.Add("el pie con la leyenda «Este documento es una representación impresa de un CFDI.» y la hoja N de M")
        End If
        If faltan.Count > 0 Then
            errores.Add("Una plantilla de " & NombreFamilia(familia) & " no puede quitar lo que el SAT pide " &
                        "en la representación impresa. Falta: " & String.Join("; ", faltan) & ".")
        End If
        If cajas IsNot Nothing Then
            For Each c As JsonObject In cajas.OfType(Of JsonObject)().Where(Function(x) JsonLeer.BoolDe(x, "activo", True))
                ' Only keys that are present are checked, so a missing size passes here. Any
                ' present value under 5 is rejected, regardless of the 5–20 range Validar applies
                ' to the overall style.
                For Each tk As String In {"tamano", "tamanoDetalle", "tamanoSubrenglon"}
                    If c(tk) IsNot Nothing AndAlso JsonLeer.Numero(c, tk, 9) < 5 Then
                        errores.Add("En una factura la letra no puede ser menor a 5 pt (" & JsonLeer.Texto(c, "tipo", "") & "." & tk & ").")
                    End If
                Next
                Dim cols As JsonArray = TryCast(c("columnas"), JsonArray)
                If cols IsNot Nothing Then
                    ' Every column is checked here, including those switched off, although only
                    ' active sections are visited.
                    For Each cc As JsonObject In cols.OfType(Of JsonObject)()
                        If cc("tamano") IsNot Nothing AndAlso JsonLeer.Numero(cc, "tamano", 9) < 5 Then
                            errores.Add("En una factura la letra no puede ser menor a 5 pt (columna " & JsonLeer.Texto(cc, "titulo", "") & ").")
                        End If
                    Next
                End If
            Next
        End If
        Return errores
    End Function

    ''' <summary>Familia de una plantilla: la de su registro de fábrica o,
    ''' si no la trae, la del propio código cuando es una familia CFDI.</summary>
    Private Function FamiliaDeCodigo(codigo As String, fab As PlantillaFormatoDTO) As String
        ' A factory row's family always wins. Without one, a code that is itself a CFDI family
        ' name, such as "FACTURA", becomes that family. Anything else returns "", leaving the
        ' JSON's family in charge.
        If fab IsNot Nothing AndAlso fab.Familia <> "" Then Return fab.Familia
        If EsFamiliaCfdi(codigo) Then Return codigo.ToUpperInvariant()
        Return ""
    End Function

    ''' <summary>Crea la tabla de plantillas y sus índices si no existen.</summary>
    Public Sub AsegurarEstructura(cn As NpgsqlConnection)
        ' The citext type must already exist in the database. It makes codes case-insensitive in
        ' lookups and in both unique indexes.
        Using cmd As New NpgsqlCommand("CREATE TABLE IF NOT EXISTS sis_plantillas_formato (
  id int GENERATED BY DEFAULT AS IDENTITY NOT NULL,
  codigo citext NOT NULL,
  familia varchar(30) NOT NULL DEFAULT '',
  nombre varchar(150) NOT NULL,
  descripcion text,
  empresa_id int DEFAULT NULL,
  definicion text NOT NULL,
  version int NOT NULL DEFAULT 1,
  version_base int NOT NULL DEFAULT 0,
  huella_fabrica varchar(64) DEFAULT NULL,
  actualizacion_disponible int NOT NULL DEFAULT 0,
  activo boolean NOT NULL DEFAULT TRUE,
  usuario_id int DEFAULT NULL,
  created_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP,
  updated_at timestamp NOT NULL DEFAULT CURRENT_TIMESTAMP,
  CONSTRAINT pk_plantillas_formato PRIMARY KEY (id)
)", cn)
            cmd.ExecuteNonQuery()
        End Using
        ' The two partial indexes allow one factory row per code and one copy per code per
        ' company. The upserts above name them as their conflict targets.
        Using cmd As New NpgsqlCommand("CREATE UNIQUE INDEX IF NOT EXISTS ux_plantilla_formato_fabrica ON sis_plantillas_formato (codigo) WHERE empresa_id IS NULL;" &
                "CREATE UNIQUE INDEX IF NOT EXISTS ux_plantilla_formato_empresa ON sis_plantillas_formato (codigo, empresa_id) WHERE empresa_id IS NOT NULL", cn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Leer(dr As NpgsqlDataReader) As PlantillaFormatoDTO
        Dim d As PlantillaFormatoDTO = New PlantillaFormatoDTO()
        d.Id = dr.GetInt32(0)
        d.Codigo = dr.GetString(1)
        d.Familia = dr.GetString(2)
        d.Nombre = dr.GetString(3)
        d.Descripcion = dr.GetString(4)
        d.EmpresaId = If(dr.IsDBNull(5), CType(Nothing, Integer?), dr.GetInt32(5))
        d.Definicion = dr.GetString(6)
        d.Version = dr.GetInt32(7)
        d.VersionBase = dr.GetInt32(8)
        d.HuellaFabrica = dr.GetString(9)
        d.ActualizacionDisponible = dr.GetInt32(10)
        d.Activo = dr.GetBoolean(11)
        d.UsuarioNombre = dr.GetString(12)
        d.Actualizado = dr.GetDateTime(13)
        Return d
    End Function

    Private Function Uno(cn As NpgsqlConnection, codigo As String, empresaId As Integer?) As PlantillaFormatoDTO
        Using cmd As New NpgsqlCommand("SELECT " & Columnas & Desde &
                "WHERE p.codigo=@c::citext AND " & If(empresaId.HasValue, "p.empresa_id=@e", "p.empresa_id IS NULL"), cn)
            cmd.Parameters.AddWithValue("@c", codigo)
            If empresaId.HasValue Then cmd.Parameters.AddWithValue("@e", empresaId.Value)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If dr.Read() Then Return Leer(dr)
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>Plantilla que aplica a la empresa: la de la empresa (si
    ''' existe) o la de fábrica.</summary>
    Public Function ObtenerEfectiva(codigo As String, empresaId As Integer) As PlantillaFormatoDTO
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructura(cn)
            Return ObtenerEfectiva(cn, codigo, empresaId)
        End Using
    End Function

    Public Function ObtenerEfectiva(cn As NpgsqlConnection, codigo As String, empresaId As Integer) As PlantillaFormatoDTO
        Using cmd As New NpgsqlCommand("SELECT " & Columnas & Desde &
                "WHERE p.codigo=@c::citext AND p.activo AND (p.empresa_id IS NULL OR p.empresa_id=@e) ORDER BY p.empresa_id NULLS LAST LIMIT 1", cn)
            cmd.Parameters.AddWithValue("@c", If(codigo, ""))
            cmd.Parameters.AddWithValue("@e", empresaId)
            Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                If dr.Read() Then Return Leer(dr)
            End Using
        End Using
        Return Nothing
    End Function

    ''' <summary>La plantilla EFECTIVA de un documento: primero la de su
    ''' TIPO (el código de la plantilla es el del tipo, ej.
    ''' "FACTURA-SERVICIOS") y, si ese tipo no tiene plantilla, la de su
    ''' FAMILIA.</summary>
    Public Function ParaDocumento(cn As NpgsqlConnection, tipoCodigo As String,
            familia As String, empresaId As Integer) As PlantillaFormatoDTO
        ' A template whose code equals the document type's code takes precedence over the family
        ' template.
        Dim t As PlantillaFormatoDTO = ObtenerEfectiva(cn, tipoCodigo, empresaId)
        If t IsNot Nothing Then Return t
        ' With no family there is no second lookup, and Nothing means no template.
        If String.IsNullOrEmpty(familia) Then Return Nothing
        Return ObtenerEfectiva(cn, familia, empresaId)
    End Function

    ''' <summary>Lista de formatos para la empresa: uno por código, con la
    ''' copia de la empresa si existe o la de fábrica, y los indicadores de
    ''' actualización de fábrica.</summary>
    Public Function Listar(empresaId As Integer) As List(Of FormatoListaDTO)
        Dim todas As New List(Of PlantillaFormatoDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructura(cn)
            Using cmd As New NpgsqlCommand("SELECT " & Columnas & Desde &
                    "WHERE p.empresa_id IS NULL OR p.empresa_id=@e ORDER BY p.codigo, p.empresa_id NULLS FIRST", cn)
                cmd.Parameters.AddWithValue("@e", empresaId)
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        todas.Add(Leer(dr))
                    End While
                End Using
            End Using
        End Using
        Dim r As New List(Of FormatoListaDTO)
        ' Grouping uses the upper-cased code, matching the case-insensitive citext column.
        ' "Factura" and "FACTURA" fall into one entry.
        For Each grupo As IGrouping(Of String, PlantillaFormatoDTO) In todas.GroupBy(Function(f) f.Codigo.ToUpperInvariant())
            Dim fab As PlantillaFormatoDTO = grupo.FirstOrDefault(Function(f) Not f.EmpresaId.HasValue)
            Dim emp As PlantillaFormatoDTO = grupo.FirstOrDefault(Function(f) f.EmpresaId.HasValue)
            Dim ef As PlantillaFormatoDTO = If(emp, fab)
            r.Add(New FormatoListaDTO() With {
                  .Codigo = ef.Codigo, .Familia = ef.Familia, .FamiliaNombre = NombreFamilia(ef.Familia),
                  .Nombre = ef.Nombre, .Descripcion = ef.Descripcion,
                  .Origen = If(emp IsNot Nothing, "EMPRESA", "FABRICA"),
                  .TieneFabrica = fab IsNot Nothing,
                  .VersionFabrica = If(fab Is Nothing, 0, fab.Version),
                  .FabricaMasNueva = emp IsNot Nothing AndAlso fab IsNot Nothing AndAlso fab.Version > emp.VersionBase,
                  .FabricaEditadaAqui = fab IsNot Nothing AndAlso fab.ModificadoLocalmente,
                  .ActualizacionDisponible = If(fab Is Nothing, 0, fab.ActualizacionDisponible),
                  .GuardadoPor = ef.UsuarioNombre,
                  .GuardadoEl = If(ef.Actualizado.HasValue, ef.Actualizado.Value.ToString(FormatoPos.FormatoFechaHora), "")})
        Next
        ' Results follow the order of the Familias array. Families not in it get 99 and sort last,
        ' then by code.
        Return r.OrderBy(Function(x) If(Array.IndexOf(Familias, x.Familia) < 0, 99, Array.IndexOf(Familias, x.Familia))).
            ThenBy(Function(x) x.Codigo).ToList()
    End Function

    ''' <summary>Guarda la COPIA DE LA EMPRESA de una plantilla (nunca pisa
    ''' la de fábrica). Devuelve el id del registro.</summary>
    Public Function GuardarCopiaEmpresa(codigo As String, definicion As String, empresaId As Integer, usuarioId As Integer) As Integer
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructura(cn)
            Dim fab As PlantillaFormatoDTO = Uno(cn, codigo, Nothing)
            Dim familiaFab As String = FamiliaDeCodigo(codigo, fab)
            Dim errores As List(Of String) = Validar(definicion, familiaFab)
            If errores.Count > 0 Then Throw New ArgumentException(String.Join(" ", errores))
            Dim raiz As JsonObject = CType(JsonNode.Parse(definicion), JsonObject)
            ' The code in the stored JSON is forced to the row's code, so the two never disagree.
            raiz("codigo") = codigo
            ' The factory family overwrites the JSON family, so a company copy cannot move a
            ' template into another family.
            If familiaFab <> "" Then raiz("familia") = familiaFab
            Dim familia As String = JsonLeer.Texto(raiz, "familia", "")
            Dim nombre As String = JsonLeer.Texto(raiz, "nombre", "")
            Dim descripcion As String = JsonLeer.Texto(raiz, "descripcion", "")
            ' Indented output with relaxed escaping is stored as is. Fingerprints apply only to
            ' factory rows, so this formatting does not affect edit detection.
            Dim json As String = raiz.ToJsonString(New JsonSerializerOptions() With {
                .WriteIndented = True, .Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping})
            If familia = "" AndAlso fab IsNot Nothing Then familia = fab.Familia
            If nombre = "" Then nombre = If(fab?.Nombre, codigo)
            ' This ON CONFLICT target and its WHERE clause must match the partial index
            ' ux_plantilla_formato_empresa, or PostgreSQL cannot infer the arbiter. A new copy
            ' starts at version 1. Each later save adds 1, sets activo back to TRUE and stores the
            ' factory version current at that moment as version_base.
            Using cmd As New NpgsqlCommand("INSERT INTO sis_plantillas_formato (codigo, familia, nombre, descripcion, empresa_id, definicion, version, version_base, usuario_id) " &
                    "VALUES (@c, @f, @n, @d, @e, @j, 1, @vb, @u) " &
                    "ON CONFLICT (codigo, empresa_id) WHERE empresa_id IS NOT NULL DO UPDATE SET familia=EXCLUDED.familia, nombre=EXCLUDED.nombre, " &
                    "descripcion=EXCLUDED.descripcion, definicion=EXCLUDED.definicion, version=sis_plantillas_formato.version+1, " &
                    "version_base=EXCLUDED.version_base, usuario_id=EXCLUDED.usuario_id, activo=TRUE, updated_at=CURRENT_TIMESTAMP RETURNING id", cn)
                cmd.Parameters.AddWithValue("@c", codigo)
                cmd.Parameters.AddWithValue("@f", familia)
                cmd.Parameters.AddWithValue("@n", nombre)
                cmd.Parameters.AddWithValue("@d", descripcion)
                cmd.Parameters.AddWithValue("@e", empresaId)
                cmd.Parameters.AddWithValue("@j", json)
                ' Recording the factory version at save time is what lets Listar set
                ' FabricaMasNueva later. Example: saved against v3, factory seeded to v4 gives 4 >
                ' 3. 0 means there was no factory row.
                cmd.Parameters.AddWithValue("@vb", If(fab Is Nothing, 0, fab.Version))
                ' A user id of 0 or less is stored as NULL; Listar then shows the saver as "".
                cmd.Parameters.AddWithValue("@u", If(usuarioId > 0, CObj(usuarioId), DBNull.Value))
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>Toma formatos de fábrica: borra la copia de la empresa y,
    ''' si la plantilla de fábrica fue editada aquí o tiene actualización
    ''' pendiente y su archivo existe, también la borra para volver a
    ''' sembrarla. Devuelve los registros borrados.</summary>
    Public Function VolverAFabrica(codigo As String, empresaId As Integer, carpetaFabrica As String) As Integer
        Dim borrados As Integer = 0
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructura(cn)
            Using cmd As New NpgsqlCommand("DELETE FROM sis_plantillas_formato WHERE codigo=@c::citext AND empresa_id=@e", cn)
                cmd.Parameters.AddWithValue("@c", codigo)
                cmd.Parameters.AddWithValue("@e", empresaId)
                borrados += cmd.ExecuteNonQuery()
            End Using
            Dim fab As PlantillaFormatoDTO = Uno(cn, codigo, Nothing)
            If fab IsNot Nothing Then
                ' The factory row is deleted only when it was edited here or has a pending update,
                ' and only when its file is still present. This keeps a code from losing its
                ' factory row with nothing to reseed it. An untouched factory row stays, and the
                ' reseed below only refreshes it if the file is newer.
                If fab.ModificadoLocalmente OrElse fab.ActualizacionDisponible > 0 Then
                    If ArchivoDeFabricaExiste(carpetaFabrica, codigo) Then
                        Using cmd As New NpgsqlCommand("DELETE FROM sis_plantillas_formato WHERE id=@id", cn)
                            cmd.Parameters.AddWithValue("@id", fab.Id)
                            borrados += cmd.ExecuteNonQuery()
                        End Using
                    End If
                End If
            End If
        End Using
        ' Reseeding runs after the connection is closed and on all files, not just this code. The
        ' returned count covers only deleted rows, not rows inserted back.
        SembrarDeFabrica(carpetaFabrica)
        Return borrados
    End Function

    Private Function ArchivoDeFabricaExiste(carpeta As String, codigo As String) As Boolean
        Return LeerArchivosDeFabrica(carpeta).Any(Function(x) String.Equals(x.Codigo, codigo, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Lee las plantillas de fábrica válidas de una carpeta de
    ''' archivos .json.</summary>
    Private Function LeerArchivosDeFabrica(carpeta As String) As List(Of PlantillaFormatoDTO)
        ' A missing or blank folder gives an empty list, and SembrarDeFabrica then returns zeros
        ' without opening a connection.
        Dim r As New List(Of PlantillaFormatoDTO)
        If String.IsNullOrWhiteSpace(carpeta) OrElse Not System.IO.Directory.Exists(carpeta) Then Return r
        For Each archivo As String In System.IO.Directory.GetFiles(carpeta, "*.json")
            Try
                Dim json As String = System.IO.File.ReadAllText(archivo, System.Text.Encoding.UTF8)
                Dim raiz As JsonObject = TryCast(JsonNode.Parse(json), JsonObject)
                ' JSON files of another format are skipped without a log entry. Invalid templates
                ' are logged and skipped, and one unreadable file does not stop the rest.
                If raiz Is Nothing OrElse JsonLeer.Texto(raiz, "formato", "") <> FormatoJson Then Continue For
                If Validar(json).Count > 0 Then
                    Log.Warning("Formato impreso de fabrica invalido, no se siembra: {Archivo} -- {Errores}", archivo, String.Join(" ", Validar(json)))
                    Continue For
                End If
                r.Add(New PlantillaFormatoDTO() With {
                      .Codigo = JsonLeer.Texto(raiz, "codigo", ""),
                      .Familia = JsonLeer.Texto(raiz, "familia", ""),
                      .Nombre = JsonLeer.Texto(raiz, "nombre", ""),
                      .Descripcion = JsonLeer.Texto(raiz, "descripcion", ""),
                      .Definicion = json,
                      .Version = Math.Max(1, CInt(JsonLeer.Numero(raiz, "version", 1)))})
            Catch ex As Exception
                Log.Warning(ex, "No se pudo leer el formato impreso de fabrica {Archivo}", archivo)
            End Try
        Next
        Return r
    End Function

    ''' <summary>Siembra las plantillas de fábrica de la carpeta: inserta
    ''' las nuevas, actualiza las de versión anterior y, si fueron editadas
    ''' en esta instalación, no las pisa: solo marca la actualización
    ''' disponible.</summary>
    Public Function SembrarDeFabrica(carpeta As String) As ResultadoSiembraFormatoDTO
        Dim res As New ResultadoSiembraFormatoDTO()
        Dim archivos As List(Of PlantillaFormatoDTO) = LeerArchivosDeFabrica(carpeta)
        If archivos.Count = 0 Then Return res
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructura(cn)
            For Each f As PlantillaFormatoDTO In archivos
                ' Each file is seeded inside its own Try, so one failure is logged and the rest
                ' continue.
                Try
                    Dim actual As PlantillaFormatoDTO = Uno(cn, f.Codigo, Nothing)
                    If actual Is Nothing Then
                        ' The conflict target must match the partial index
                        ' ux_plantilla_formato_fabrica. DO NOTHING means a row inserted between
                        ' the lookup and this insert is left alone. In that case ExecuteNonQuery
                        ' returns 0 and Sembrados does not count it.
                        Using cmd As New NpgsqlCommand("INSERT INTO sis_plantillas_formato (codigo, familia, nombre, descripcion, empresa_id, definicion, version, huella_fabrica) " &
                                "VALUES (@c,@f,@n,@d,NULL,@j,@v,@h) ON CONFLICT (codigo) WHERE empresa_id IS NULL DO NOTHING", cn)
                            cmd.Parameters.AddWithValue("@c", f.Codigo)
                            cmd.Parameters.AddWithValue("@f", f.Familia)
                            cmd.Parameters.AddWithValue("@n", f.Nombre)
                            cmd.Parameters.AddWithValue("@d", f.Descripcion)
                            cmd.Parameters.AddWithValue("@j", f.Definicion)
                            cmd.Parameters.AddWithValue("@v", f.Version)
                            cmd.Parameters.AddWithValue("@h", CalcularHuella(f.Definicion))
                            res.Sembrados += cmd.ExecuteNonQuery()
                        End Using
                        Continue For
                    End If
                    ' Only a strictly higher file version is applied. An equal or lower version
                    ' leaves the row untouched. Uno ignores activo, so inactive factory rows are
                    ' compared and updated too.
                    If actual.Version >= f.Version Then Continue For
                    ' A locally edited factory row keeps its definition. Only the pending file
                    ' version is recorded, for example 4 while the row stays at 3. VolverAFabrica
                    ' uses that mark to know it may delete and reseed the row.
                    If actual.ModificadoLocalmente Then
                        Using cmd As New NpgsqlCommand("UPDATE sis_plantillas_formato SET actualizacion_disponible=@v WHERE id=@id", cn)
                            cmd.Parameters.AddWithValue("@v", f.Version)
                            cmd.Parameters.AddWithValue("@id", actual.Id)
                            cmd.ExecuteNonQuery()
                        End Using
                        res.RespetadosPorEdicionLocal += 1
                        Log.Information("Formatos impresos: {Codigo} tiene version de fabrica {Version} pero esta editado en esta instalacion; NO se piso", f.Codigo, f.Version)
                        Continue For
                    End If
                    ' Overwriting the definition also stores the new fingerprint and clears
                    ' actualizacion_disponible. Without that, the row would read as locally edited
                    ' right after being updated from the factory.
                    Using cmd As New NpgsqlCommand("UPDATE sis_plantillas_formato SET familia=@f, nombre=@n, descripcion=@d, definicion=@j, version=@v, " &
                            "huella_fabrica=@h, actualizacion_disponible=0, updated_at=CURRENT_TIMESTAMP WHERE id=@id", cn)
                        cmd.Parameters.AddWithValue("@id", actual.Id)
                        cmd.Parameters.AddWithValue("@f", f.Familia)
                        cmd.Parameters.AddWithValue("@n", f.Nombre)
                        cmd.Parameters.AddWithValue("@d", f.Descripcion)
                        cmd.Parameters.AddWithValue("@j", f.Definicion)
                        cmd.Parameters.AddWithValue("@v", f.Version)
                        cmd.Parameters.AddWithValue("@h", CalcularHuella(f.Definicion))
                        cmd.ExecuteNonQuery()
                    End Using
                    res.Actualizados += 1
                Catch ex As Exception
                    Log.Warning(ex, "No se pudo sembrar el formato impreso {Codigo}", f.Codigo)
                End Try
            Next
        End Using
        Return res
    End Function

    ''' <summary>PDF de un documento de venta o compra con su plantilla
    ''' efectiva; los cobros y pagos salen como recibo.</summary>
    Public Function PdfDeDocumento(documentoId As Long) As Byte()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructura(cn)
            Using cmd As New NpgsqlCommand("SELECT COALESCE(td.genero,'') FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id WHERE d.id=@id", cn)
                cmd.Parameters.AddWithValue("@id", documentoId)
                ' If no document row matches, the scalar is Nothing and converts to "". The lookup
                ' then continues to the document data source.
                Dim genero As String = Convert.ToString(cmd.ExecuteScalar())
                ' Collection and payment documents print as receipts and never go through the
                ' document data below. The genero comparison is case-sensitive.
                If genero = "COBRANZA" OrElse genero = "PAGO" Then
                    Dim pdf() As Byte = PdfReciboCobranza(cn, documentoId)
                    If pdf Is Nothing Then Throw New InvalidOperationException("Documento no encontrado: " & documentoId)
                    Return pdf
                End If
            End Using
            Dim datos As OrigenDatosDocumentoPos.OrigenDatosDocumento = OrigenDatosDocumentoPos.Armar(cn, documentoId)
            ' The template is looked up for the session's active company, not for a company stored
            ' on the document.
            Dim plantilla As PlantillaFormatoDTO = ParaDocumento(cn, datos.TipoCodigo, datos.Familia, Sesion.EmpresaActivaId)
            If plantilla Is Nothing Then
                Throw New InvalidOperationException("Este tipo de documento todavia no tiene formato carta" &
                    If(datos.Familia = "", ".", " (" & NombreFamilia(datos.Familia) & ": no hay plantilla sembrada)."))
            End If
            Return GenerarPdfFormato.Generar(cn, plantilla.Definicion, datos)
        End Using
    End Function

    ''' <summary>Vista previa de una plantilla con un registro real: un
    ''' recibo interno (por su clave), un CFDI (por su XML o por un
    ''' documento timbrado) o un documento de venta/compra. Sin registro
    ''' indicado se toma la primera muestra disponible.</summary>
    Public Function VistaPrevia(definicion As String, documentoId As Long, Optional xml As String = Nothing, Optional clave As String = Nothing) As Byte()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            AsegurarEstructura(cn)
            Dim raiz As JsonObject = TryCast(JsonNode.Parse(definicion), JsonObject)
            Dim codigo As String = If(raiz Is Nothing, "", JsonLeer.Texto(raiz, "codigo", ""))
            ' The factory row's family takes precedence over the JSON, so a CFDI template is
            ' previewed under the same rules it is saved under.
            Dim familia As String = FamiliaDeCodigo(codigo, If(codigo = "", Nothing, Uno(cn, codigo, Nothing)))
            If familia = "" AndAlso raiz IsNot Nothing Then familia = JsonLeer.Texto(raiz, "familia", "").ToUpperInvariant()
            Dim errores As List(Of String) = Validar(definicion, familia)
            ' Validation runs before any data is loaded, so an invalid template fails without
            ' querying samples.
            If errores.Count > 0 Then Throw New ArgumentException(String.Join(" ", errores))
            Dim datos As OrigenDatosDocumentoPos.OrigenDatosDocumento
            If EsFamiliaRecibo(familia) Then
                ' With neither a key nor an id, the first sample is used. An id with no key
                ' becomes the key, which for internal payroll must still be "prenómina:empleado"
                ' or ArmarRecibo throws.
                If String.IsNullOrWhiteSpace(clave) AndAlso documentoId <= 0 Then
                    Dim muestras As List(Of DocumentoMuestraDTO) = MuestrasDeRecibo(familia, "", 1)
                    If muestras.Count = 0 Then Throw New InvalidOperationException(SinMuestras(familia))
                    clave = muestras(0).Clave
                End If
                If String.IsNullOrWhiteSpace(clave) Then clave = documentoId.ToString(System.Globalization.CultureInfo.InvariantCulture)
                datos = ArmarRecibo(cn, familia, clave)
                If datos Is Nothing Then Throw New InvalidOperationException("No se encontró ese registro (o es de una sucursal que no ves).")
            ElseIf familia = FamNominaCfdi AndAlso String.IsNullOrWhiteSpace(xml) Then
                If documentoId <= 0 Then
                    Dim muestras As List(Of DocumentoMuestraDTO) = MuestrasDeRecibo(familia, "", 1)
                    If muestras.Count = 0 Then Throw New InvalidOperationException(SinMuestras(familia))
                    documentoId = muestras(0).Id
                End If
                datos = OrigenDatosCfdiPos.ArmarDeTimbreNomina(cn, documentoId)
                If datos Is Nothing Then Throw New InvalidOperationException("No se encontró ese recibo timbrado.")
            ElseIf EsFamiliaCfdi(familia) Then
                If Not String.IsNullOrWhiteSpace(xml) Then
                    datos = OrigenDatosCfdiPos.Armar(cn, xml, Sesion.EmpresaActivaId)
                Else
                    If documentoId <= 0 Then
                        Dim muestras As List(Of DocumentoMuestraDTO) = CfdisDeMuestra(familia, "", 1)
                        If muestras.Count = 0 Then
                            Throw New InvalidOperationException("En esta base no hay ninguna factura timbrada de este tipo: sube o pega el XML de un CFDI para ver el formato.")
                        End If
                        documentoId = muestras(0).Id
                    End If
                    datos = OrigenDatosCfdiPos.ArmarDeDocumento(cn, documentoId, Nothing)
                End If
            Else
                If documentoId <= 0 Then
                    ' DocumentosDeMuestra may return documents of other families when none match,
                    ' so the preview can use a document of a different family.
                    Dim muestras As List(Of DocumentoMuestraDTO) = DocumentosDeMuestra(familia, "", 1)
                    If muestras.Count = 0 Then
                        Throw New InvalidOperationException("Todavia no hay ningun documento de venta o compra con el cual ver el formato.")
                    End If
                    documentoId = muestras(0).Id
                End If
                datos = OrigenDatosDocumentoPos.Armar(cn, documentoId)
            End If
            Return GenerarPdfFormato.Generar(cn, definicion, datos)
        End Using
    End Function

    ''' <summary>PDF de un CFDI con la plantilla de su familia; si la
    ''' plantilla falla sale el formato de respaldo.</summary>
    Public Function PdfDeCfdi(cn As NpgsqlConnection, xml As String, empresaId As Integer, Optional documentoId As Long = 0) As Byte()
        Try
            AsegurarEstructura(cn)
            ' Any failure from here on, including building the data from the XML, ends in the
            ' backup PDF below. Only a failure of the backup itself propagates.
            Dim datos As OrigenDatosDocumentoPos.OrigenDatosDocumento = If(documentoId > 0,
                OrigenDatosCfdiPos.ArmarDeDocumento(cn, documentoId, xml),
                OrigenDatosCfdiPos.Armar(cn, xml, empresaId))
            ' A positive company id overrides whatever the data source set. The template is then
            ' chosen for that company.
            If empresaId > 0 Then datos.EmpresaId = empresaId
            Dim plantilla As PlantillaFormatoDTO = ObtenerEfectiva(cn, datos.Familia, datos.EmpresaId)
            If plantilla Is Nothing Then Throw New InvalidOperationException("No hay plantilla sembrada para " & NombreFamilia(datos.Familia) & ".")
            Return GenerarPdfFormato.Generar(cn, plantilla.Definicion, datos)
        Catch ex As Exception
            Log.Warning(ex, "El PDF del CFDI no salio con la plantilla; se usa el formato de respaldo (documento {Documento})", documentoId)
            ' The audit entry is best effort, so a failure to write it never stops the backup PDF.
            Try
                Bitacora.RegistrarBitacora("CFDI_PDF_FALLO", "ven_documentos", If(documentoId > 0, CObj(documentoId), Nothing),
                    "La plantilla de formato no pudo dibujar el CFDI; salio con el formato de respaldo: " & ex.Message)
            Catch
            End Try
            Return GenerarPdfCfdi.Generar(cn, xml, empresaId)
        End Try
    End Function

    ''' <summary>PDF de un CFDI archivado: los CFDI 3.3 se leen con el
    ''' espacio de nombres de la versión 4.</summary>
    Public Function PdfDeCfdiArchivado(cn As NpgsqlConnection, xml As String, empresaId As Integer) As Byte()
        Dim texto As String = If(xml, "")
        ' This is a plain text replacement. Every occurrence of the version 3 namespace changes,
        ' including inside schemaLocation.
        If texto.Contains("http://www.sat.gob.mx/cfd/3") Then
            texto = texto.Replace("http://www.sat.gob.mx/cfd/3", "http://www.sat.gob.mx/cfd/4")
        End If
        Return PdfDeCfdi(cn, texto, empresaId, 0)
    End Function

    ''' <summary>PDF de un registro con su plantilla efectiva. Si la copia
    ''' de la EMPRESA falla al dibujarlo, se usa la de fábrica para ese
    ''' documento; si tampoco, el respaldo. Cada fallo queda anotado.</summary>
    Public Function PdfDeRecibo(cn As NpgsqlConnection, datos As OrigenDatosDocumentoPos.OrigenDatosDocumento,
            Optional respaldo As Func(Of Byte()) = Nothing) As Byte()
        AsegurarEstructura(cn)
        Dim fab As PlantillaFormatoDTO = Nothing
        Try
            fab = ParaDocumento(cn, datos.TipoCodigo, datos.Familia, datos.EmpresaId)
            If fab Is Nothing Then Throw New InvalidOperationException("No hay plantilla sembrada para " & NombreFamilia(datos.Familia) & ".")
            Return GenerarPdfFormato.Generar(cn, fab.Definicion, datos)
        Catch ex As Exception
            ' The log names which row failed: the company copy or the factory row. If no template
            ' was found at all, the name is empty.
            AnotarFallo(datos, If(fab Is Nothing, "",
                fab.Codigo & If(fab.EmpresaId.HasValue, " (copia de la empresa)", " (fábrica)")), ex)
            ' Si la copia de la empresa falló, se intenta con la de fábrica.
            If fab IsNot Nothing AndAlso fab.EmpresaId.HasValue Then
                Try
                    ' Uno does not filter on activo, so an inactive factory row can still serve as
                    ' this fallback. If the type code has no factory row, the family's factory row
                    ' is tried, but only when its code differs from the one that just failed.
                    Dim f As PlantillaFormatoDTO = Uno(cn, fab.Codigo, Nothing)
                    If f Is Nothing AndAlso Not String.Equals(fab.Codigo, datos.Familia, StringComparison.OrdinalIgnoreCase) Then
                        f = Uno(cn, datos.Familia, Nothing)
                    End If
                    If f IsNot Nothing Then Return GenerarPdfFormato.Generar(cn, f.Definicion, datos)
                Catch ex2 As Exception
                    AnotarFallo(datos, fab.Codigo & " (fábrica)", ex2)
                End Try
            End If
            If respaldo IsNot Nothing Then Return respaldo()
            ' With no backup delegate, the first failure is rethrown. The factory attempt's own
            ' error, if any, has already been noted.
            Throw
        End Try
    End Function

    ''' <summary>Anota en el log y en la bitácora la plantilla que no pudo
    ''' dibujar un registro.</summary>
    Private Sub AnotarFallo(datos As OrigenDatosDocumentoPos.OrigenDatosDocumento, plantilla As String, ex As Exception)
        Log.Warning(ex, "El formato {Familia} no salio con la plantilla {Plantilla} (registro {Id})",
                    datos.Familia, plantilla, datos.DocumentoId)
        Try
            Bitacora.RegistrarBitacora("FORMATO_PDF_FALLO", "sis_plantillas_formato", Nothing,
                NombreFamilia(datos.Familia) & " " & datos.DocumentoId & ": la plantilla " & plantilla &
                " no pudo dibujar el papel: " & ex.Message)
        Catch
        End Try
    End Sub

    Public Function PdfReciboNomina(prenominaId As Integer, empleadoId As Integer) As Byte()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim datos As OrigenDatosDocumentoPos.OrigenDatosDocumento = OrigenDatosRecibosPos.ArmarReciboNomina(cn, prenominaId, empleadoId)
            If datos Is Nothing Then Return Nothing
            ' A receipt that none of the templates can draw falls back to the fixed payroll
            ' receipt.
            Return PdfDeRecibo(cn, datos, Function() NominaReportesPos.ReciboPdfFijo(prenominaId, empleadoId))
        End Using
    End Function

    Public Function PdfVacaciones(vacacionId As Integer) As Byte()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim datos As OrigenDatosDocumentoPos.OrigenDatosDocumento = OrigenDatosRecibosPos.ArmarVacaciones(cn, vacacionId)
            If datos Is Nothing Then Return Nothing
            Return PdfDeRecibo(cn, datos, Function() FormatoVacacionesPos.GenerarPdf(vacacionId))
        End Using
    End Function

    ''' <summary>PDF de recepción de maquila. Acepta UN id o EL GRUPO de
    ''' recepciones hermanas (un PDF con los productos de todas).</summary>
    Public Function PdfRecepcionMaquila(recepcionId As Long) As Byte()
        ' A single reception is treated as a group of one.
        Return PdfRecepcionMaquila(New List(Of Long) From {recepcionId})
    End Function

    Public Function PdfRecepcionMaquila(ids As List(Of Long)) As Byte()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim datos As OrigenDatosDocumentoPos.OrigenDatosDocumento = OrigenDatosRecibosPos.ArmarRecepcionMaquila(cn, ids)
            If datos Is Nothing Then Return Nothing
            ' Receptions, collection receipts and minutes have no backup, so a template failure
            ' ends in an exception.
            Return PdfDeRecibo(cn, datos, Nothing)
        End Using
    End Function

    Public Function PdfReciboCobranza(documentoId As Long) As Byte()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Return PdfReciboCobranza(cn, documentoId)
        End Using
    End Function

    Public Function PdfReciboCobranza(cn As NpgsqlConnection, documentoId As Long) As Byte()
        Dim datos As OrigenDatosDocumentoPos.OrigenDatosDocumento = OrigenDatosRecibosPos.ArmarReciboCobranza(cn, documentoId)
        If datos Is Nothing Then Return Nothing
        Return PdfDeRecibo(cn, datos, Nothing)
    End Function

    Public Function PdfMinuta(m As RhMinutaDTO) As Byte()
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim datos As OrigenDatosDocumentoPos.OrigenDatosDocumento = OrigenDatosRecibosPos.ArmarMinuta(cn, m)
            If datos Is Nothing Then Return Nothing
            Return PdfDeRecibo(cn, datos, Nothing)
        End Using
    End Function

    ''' <summary>Arma el ORIGEN DE DATOS de un recibo interno para la vista
    ''' previa. La clave es el id del registro, excepto en nómina, donde es
    ''' «prenómina:empleado».</summary>
    Public Function ArmarRecibo(cn As NpgsqlConnection, familia As String, clave As String) As OrigenDatosDocumentoPos.OrigenDatosDocumento
        Dim c As String = (If(clave, "")).Trim()
        Select Case (If(familia, "")).ToUpperInvariant()
            Case FamReciboNomina
                ' The internal payroll key must be exactly two integers separated by a colon.
                ' Example: "15:204" means pre-payroll 15, employee 204.
                Dim p() As String = c.Split(":"c)
                Dim pre As Integer
                Dim emp As Integer
                If p.Length <> 2 OrElse Not Integer.TryParse(p(0), pre) OrElse Not Integer.TryParse(p(1), emp) Then
                    Throw New ArgumentException("La muestra del recibo de nómina es «prenómina:empleado».")
                End If
                Return OrigenDatosRecibosPos.ArmarReciboNomina(cn, pre, emp)
            Case FamVacaciones
                ' Val reads only the leading number. "12abc" gives 12, and text with no leading
                ' digits gives 0.
                Return OrigenDatosRecibosPos.ArmarVacaciones(cn, CInt(Val(c)))
            Case FamReciboCobro, FamReciboPago
                Return OrigenDatosRecibosPos.ArmarReciboCobranza(cn, CLng(Val(c)))
            Case FamRecepcionMaquila
                Return OrigenDatosRecibosPos.ArmarRecepcionMaquila(cn, CLng(Val(c)))
            Case FamMinuta, FamActaAdministrativa
                Dim m As RhMinutaDTO = RhMinutasPos.ObtenerMinuta(CInt(Val(c)))
                Return If(m Is Nothing, Nothing, OrigenDatosRecibosPos.ArmarMinuta(cn, m))
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>Mensaje cuando no hay muestras: cada familia tiene su propio
    ''' nombre para su registro.</summary>
    Private Function SinMuestras(familia As String) As String
        Select Case familia
            Case FamReciboNomina
                Return "En esta base no hay ninguna prenómina con empleados: el recibo de nómina se verá con la primera que se calcule."
            Case FamNominaCfdi
                Return "En esta base no hay ningún recibo de nómina timbrado: sube o pega el XML de un CFDI de nómina para ver el formato."
            Case FamVacaciones
                Return "En esta base no hay ningún registro de vacaciones activo: el formato se verá con el primero que se capture."
            Case FamReciboCobro
                Return "En esta base no hay ningún cobro ni movimiento de clientes con el cual ver el recibo."
            Case FamReciboPago
                Return "En esta base no hay ningún pago ni movimiento de proveedores con el cual ver el comprobante."
            Case FamRecepcionMaquila
                Return "En esta base no hay ninguna recepción de maquila: el formato se verá con la primera que se registre."
            Case FamMinuta
                Return "En esta base no hay ninguna minuta capturada: el formato se verá con la primera que se guarde."
            Case FamActaAdministrativa
                Return "En esta base no hay ninguna acta administrativa capturada: el formato se verá con la primera que se guarde."
            Case Else
                Return "En esta base no hay ningún registro con el cual ver este formato."
        End Select
    End Function

    ''' <summary>Recibos internos con los que se puede probar la vista
    ''' previa de una plantilla de recibos. Clave = {prenómina}:{empleado}
    ''' (nómina interna) o el id del registro.</summary>
    Public Function MuestrasDeRecibo(familia As String, filtro As String, Optional tope As Integer = 60) As List(Of DocumentoMuestraDTO)
        Dim r As New List(Of DocumentoMuestraDTO)
        Dim fam As String = (If(familia, "")).ToUpperInvariant()
        Dim q As String = (If(filtro, "")).Trim()
        Dim sql As String
        Select Case fam
            Case FamReciboNomina
                ' El id es la prenómina y la clave «prenómina:empleado»; la
                ' contraparte es el nombre del empleado.
                sql = "SELECT d.prenomina_id::bigint, d.prenomina_id::text || ':' || d.empleado_id::text, " &
                    "'Prenómina ' || d.prenomina_id, COALESCE(d.numero::text,''), " &
                    "p.fecha_fin, d.empleado, d.neto
FROM nom_prenomina_detalle d INNER JOIN nom_prenominas p ON p.id = d.prenomina_id
WHERE (@q = '' OR d.empleado ILIKE '%'||@q||'%' OR COALESCE(d.numero::text,'') ILIKE '%'||@q||'%' OR d.prenomina_id::text = @q)" &
                    FiltroNulo("p.sucursal_id") & " ORDER BY p.id DESC, d.empleado LIMIT @t"
            Case FamNominaCfdi
                ' Recibos de nómina CFDI timbrados con su XML; clave = su id.
                sql = "SELECT t.id, t.id::text, 'Recibo timbrado', COALESCE(t.uuid,''), " &
                    "COALESCE(t.fecha_timbrado, p.fecha_fin), TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')),
       COALESCE(t.total_percepciones,0) - COALESCE(t.total_deducciones,0)
FROM nom_fiscal_timbres t INNER JOIN nom_empleados e ON e.id = t.empleado_id LEFT JOIN nom_prenominas p ON p.id = t.prenomina_id
WHERE t.estado='TIMBRADO' AND COALESCE(t.xml,'') <> ''
  AND (@q = '' OR e.nombre ILIKE '%'||@q||'%' OR COALESCE(e.apellido,'') ILIKE '%'||@q||'%' OR COALESCE(t.uuid,'') ILIKE '%'||@q||'%')" &
                    FiltroNulo("p.sucursal_id") & " ORDER BY t.id DESC LIMIT @t"
            Case FamVacaciones
                sql = "SELECT v.id::bigint, v.id::text, COALESCE(v.tipo,'Vacaciones'), 'Folio ' || v.id, " &
                    "v.fecha_inicio, TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')), COALESCE(v.monto,0)
FROM nom_vacaciones v INNER JOIN nom_empleados e ON e.id = v.empleado_id
WHERE v.estado='ACTIVO' AND (@q = '' OR e.nombre ILIKE '%'||@q||'%' OR COALESCE(e.apellido,'') ILIKE '%'||@q||'%' OR v.id::text = @q)" &
                    Sesion.FragmentoFiltroSucursales("v.sucursal_id") & " ORDER BY v.id DESC LIMIT @t"
            Case FamReciboCobro, FamReciboPago
                ' El recibo de cobro sale por cliente y el de pago por
                ' proveedor.
                Dim qFam As String = If(fam = FamReciboPago, "d.proveedor_id", "d.cliente_id")
                sql = "SELECT d.id, d.id::text, td.nombre, " & FolioDocumento.FragmentoSql("d") & ", d.fecha, " &
                    "COALESCE(pr.nombre, c.nombre, ''), d.total
FROM ven_documentos d INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id LEFT JOIN cat_proveedores pr ON pr.id = d.proveedor_id
WHERE td.genero IN ('COBRANZA','PAGO') AND " & qFam & " IS NOT NULL" &
                    If(fam = FamReciboCobro, " AND d.proveedor_id IS NULL", "") & "
  AND (@q = '' OR (" & FolioDocumento.FragmentoSql("d") & ") ILIKE '%'||@q||'%' OR COALESCE(pr.nombre, c.nombre,'') ILIKE '%'||@q||'%')" &
                    Sesion.FragmentoFiltroSucursales("d.sucursal_id") & " ORDER BY (td.naturaleza='ABONO') DESC, d.id DESC LIMIT @t"
            Case FamRecepcionMaquila
                Dim consultaMats As String = "(SELECT STRING_AGG(COALESCE(NULLIF(a.nombre_corto,''), a.descripcion), ' + ' ORDER BY rp.renglon)
       FROM maq_recepciones_productos rp INNER JOIN cat_articulos a ON a.id = rp.articulo_id WHERE rp.recepcion_id = r.id)"
                sql = "SELECT r.id::bigint, r.id::text, 'Recepción de maquila', 'R-' || r.id, r.fecha, p.nombre || ' · ' || COALESCE(" & consultaMats & ", ''), r.costo_materiales + r.importe_maquila
FROM maq_recepciones r INNER JOIN maq_maquiladores mq ON mq.id = r.maquilador_id INNER JOIN cat_proveedores p ON p.id = mq.proveedor_id
WHERE (@q = '' OR p.nombre ILIKE '%'||@q||'%' OR ('R-' || r.id) ILIKE '%'||@q||'%'
       OR EXISTS (SELECT 1 FROM maq_recepciones_productos rp INNER JOIN cat_articulos a ON a.id = rp.articulo_id WHERE rp.recepcion_id = r.id AND a.descripcion ILIKE '%'||@q||'%'))" &
                    Sesion.FragmentoFiltroSucursales("r.sucursal_id") & " ORDER BY r.id DESC LIMIT @t"
            Case FamMinuta, FamActaAdministrativa
                sql = "SELECT m.id::bigint, m.id::text, m.tipo, 'Folio ' || m.id, m.fecha, " &
                    "TRIM(COALESCE(e.nombre,'') || ' ' || COALESCE(e.apellido,'')) || ' · ' || COALESCE(m.asunto,''), 0::numeric
FROM rh_minutas m INNER JOIN nom_empleados e ON e.id = m.empleado_id
WHERE m.activo AND " & If(fam = FamActaAdministrativa, "m.tipo = 'ACTA ADMINISTRATIVA'", "m.tipo <> 'ACTA ADMINISTRATIVA'") & "
  AND (@q = '' OR e.nombre ILIKE '%'||@q||'%' OR COALESCE(e.apellido,'') ILIKE '%'||@q||'%' OR COALESCE(m.asunto,'') ILIKE '%'||@q||'%')" &
                    FiltroNulo("e.sucursal_id") & " ORDER BY m.fecha DESC, m.id DESC LIMIT @t"
            Case Else
                Return r
        End Select
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@q", q)
                ' A limit below 1 becomes 1. An empty filter matches every row.
                cmd.Parameters.AddWithValue("@t", Math.Max(1, tope))
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        r.Add(New DocumentoMuestraDTO() With {
                              .Id = Convert.ToInt64(dr.GetValue(0)), .Clave = dr.GetString(1), .TipoCodigo = fam,
                              .TipoNombre = dr.GetString(2), .Folio = dr.GetString(3),
                              .Fecha = If(dr.IsDBNull(4), "", dr.GetDateTime(4).ToString(FormatoPos.FormatoFecha)),
                              .Contraparte = dr.GetString(5),
                              .Total = If(dr.IsDBNull(6), 0D, Convert.ToDecimal(dr.GetValue(6))),
                              .Familia = fam})
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Condición de sucursales que además deja pasar las filas
    ''' sin sucursal.</summary>
    Private Function FiltroNulo(columna As String) As String
        ' No branch filter means no restriction at all, so rows without a branch pass either way.
        Dim f As String = Sesion.FragmentoFiltroSucursales(columna)
        If f = "" Then Return ""
        ' The fragment's first six characters are dropped and " AND (column IS NULL OR " is placed
        ' in front. The rest of the fragment must close the parenthesis opened here.
        Return " AND (" & columna & " IS NULL OR " & f.Substring(6)
    End Function

    ''' <summary>Facturas CFDI reales con su XML guardado, para la vista
    ''' previa. La FAMILIA se deriva del XML (complemento de pago, nota de
    ''' crédito, global o factura).</summary>
    Public Function CfdisDeMuestra(familia As String, filtro As String, Optional tope As Integer = 60) As List(Of DocumentoMuestraDTO)
        Dim r As New List(Of DocumentoMuestraDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            ' CASE order matters: a payment or credit-note type wins before the InformacionGlobal
            ' test. The match is textual and looks for the attribute written with double quotes.
            Dim fc As String = "CASE WHEN d.cfdi_xml LIKE '%TipoDeComprobante=""P""%' THEN 'COMPLEMENTO_PAGO' " &
                "WHEN d.cfdi_xml LIKE '%TipoDeComprobante=""E""%' THEN 'NOTA_CREDITO' " &
                "WHEN d.cfdi_xml LIKE '%InformacionGlobal%' THEN 'FACTURA_GLOBAL' ELSE 'FACTURA' END"
            Using cmd As New NpgsqlCommand("SELECT d.id, td.codigo, td.nombre, COALESCE(d.cfdi_uuid,''), d.fecha, COALESCE(c.nombre,'Publico en general'), d.total, " & fc & ", " & FolioDocumento.FragmentoSql("d") & "
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
WHERE d.cfdi_xml IS NOT NULL AND d.cfdi_xml <> ''
  AND (@f = '' OR " & fc & " = @f)
  AND (@q = '' OR (" & FolioDocumento.FragmentoSql("d") & ") ILIKE '%'||@q||'%' OR COALESCE(c.nombre,'') ILIKE '%'||@q||'%' OR COALESCE(d.cfdi_uuid,'') ILIKE '%'||@q||'%')
ORDER BY d.id DESC LIMIT @t", cn)
                cmd.Parameters.AddWithValue("@f", (If(familia, "")).ToUpperInvariant())
                cmd.Parameters.AddWithValue("@q", (If(filtro, "")).Trim())
                cmd.Parameters.AddWithValue("@t", Math.Max(1, tope))
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        r.Add(New DocumentoMuestraDTO() With {
                              .Id = dr.GetInt64(0), .Clave = dr.GetInt64(0).ToString(),
                              .TipoCodigo = dr.GetString(1), .TipoNombre = dr.GetString(2),
                              .Folio = dr.GetString(8) & If(dr.GetString(3) = "", "", " · " & dr.GetString(3)),
                              .Fecha = dr.GetDateTime(4).ToString(FormatoPos.FormatoFecha), .Contraparte = dr.GetString(5),
                              .Total = dr.GetDecimal(6), .Familia = dr.GetString(7)})
                    End While
                End Using
            End Using
        End Using
        Return r
    End Function

    ''' <summary>Documentos reales para usar como muestra de la vista
    ''' previa. Se filtran por la FAMILIA derivada de sus efectos
    ''' comerciales; si no hay ninguno de esa familia, se devuelven los
    ''' demás.</summary>
    Public Function DocumentosDeMuestra(familia As String, filtro As String, Optional tope As Integer = 60) As List(Of DocumentoMuestraDTO)
        Dim r As New List(Of DocumentoMuestraDTO)
        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Using cmd As New NpgsqlCommand("SELECT d.id, td.codigo, td.nombre, " & FolioDocumento.FragmentoSql("d") & ", d.fecha, COALESCE(pr.nombre, c.nombre, 'Publico en general'), d.total,
       COALESCE(td.genero,''), COALESCE(td.naturaleza,''), COALESCE(td.afecta_inventario,false), COALESCE(td.afecta_cxc_cxp,false), COALESCE(td.proceso_negocio,''), COALESCE(td.orden_proceso,0)
FROM ven_documentos d
INNER JOIN ven_tipos_documento td ON td.id = d.tipo_documento_id
LEFT JOIN cat_clientes c ON c.id = d.cliente_id
LEFT JOIN cat_proveedores pr ON pr.id = d.proveedor_id
WHERE td.genero IN ('VENTA','COMPRA')
  AND (@q = '' OR (" & FolioDocumento.FragmentoSql("d") & ") ILIKE '%'||@q||'%' OR COALESCE(pr.nombre, c.nombre,'') ILIKE '%'||@q||'%')
ORDER BY d.id DESC LIMIT 2000", cn)
                cmd.Parameters.AddWithValue("@q", (If(filtro, "")).Trim())
                Using dr As NpgsqlDataReader = cmd.ExecuteReader()
                    Dim otros As New List(Of DocumentoMuestraDTO)
                    While dr.Read()
                        Dim fam As String = FamiliaPorEfectos(dr.GetString(7), dr.GetString(8),
                            dr.GetBoolean(9), dr.GetBoolean(10), dr.GetString(11), Convert.ToInt32(dr.GetValue(12)))
                        Dim dto As New DocumentoMuestraDTO() With {
                            .Id = dr.GetInt64(0), .Clave = dr.GetInt64(0).ToString(),
                            .TipoCodigo = dr.GetString(1), .TipoNombre = dr.GetString(2),
                            .Folio = dr.GetString(3), .Fecha = dr.GetDateTime(4).ToString(FormatoPos.FormatoFecha),
                            .Contraparte = dr.GetString(5), .Total = dr.GetDecimal(6), .Familia = fam}
                        ' Up to "tope" documents of the requested family are kept, plus up to
                        ' "tope" others. The others are returned only when none match. An empty
                        ' family accepts every document.
                        If String.IsNullOrEmpty(familia) OrElse fam = familia Then
                            If r.Count < tope Then r.Add(dto)
                        Else
                            If otros.Count < tope Then otros.Add(dto)
                        End If
                    End While
                    If r.Count = 0 Then r.AddRange(otros)
                End Using
            End Using
        End Using
        Return r
    End Function

    Public Class PlantillaFormatoDTO
        Public Property Id As Integer
        Public Property Codigo As String = ""
        Public Property Familia As String = ""
        Public Property Nombre As String = ""
        Public Property Descripcion As String = ""
        Public Property EmpresaId As Integer?
        Public Property Definicion As String = ""
        Public Property Version As Integer = 1

        ''' <summary>Huella de la plantilla de fábrica al sembrarla.
        ''' Comparada contra CalcularHuella(Definicion) indica si la
        ''' plantilla fue EDITADA en esta instalación.</summary>
        Public Property HuellaFabrica As String = ""

        ''' <summary>Versión de fábrica pendiente cuando la plantilla está
        ''' editada localmente. 0 = al corriente.</summary>
        Public Property ActualizacionDisponible As Integer

        ''' <summary>Versión de fábrica con la que se hizo el último guardado
        ''' de la copia de la EMPRESA; 0 = sin plantilla de fábrica.</summary>
        Public Property VersionBase As Integer

        Public Property Activo As Boolean = True
        Public Property UsuarioNombre As String = ""
        Public Property Actualizado As DateTime?

        ''' <summary>Plantilla de fábrica editada en esta instalación.</summary>
        Public ReadOnly Property ModificadoLocalmente As Boolean
            Get
                ' A row counts as locally edited only when it is a factory row with a stored
                ' fingerprint that differs from the fingerprint of its current definition. Company
                ' copies and rows seeded without a fingerprint never count as edited. The SHA-256
                ' is recomputed on every read of this property.
                Return Not EmpresaId.HasValue AndAlso HuellaFabrica <> "" AndAlso
                       HuellaFabrica <> CalcularHuella(Definicion)
            End Get
        End Property
    End Class

    Public Class FormatoListaDTO
        Public Property Codigo As String = ""
        Public Property Familia As String = ""
        Public Property FamiliaNombre As String = ""
        Public Property Nombre As String = ""
        Public Property Descripcion As String = ""

        ''' <summary>FABRICA = solo plantilla de fábrica; EMPRESA = copia de la empresa.</summary>
        Public Property Origen As String = "FABRICA"

        Public Property TieneFabrica As Boolean
        Public Property VersionFabrica As Integer

        ''' <summary>La versión de fábrica es más nueva que la versión BASE
        ''' con la que se guardó la copia de la empresa.</summary>
        Public Property FabricaMasNueva As Boolean

        ''' <summary>La plantilla de fábrica fue editada en esta
        ''' instalación.</summary>
        Public Property FabricaEditadaAqui As Boolean

        Public Property ActualizacionDisponible As Integer
        Public Property GuardadoPor As String = ""
        Public Property GuardadoEl As String = ""
    End Class

    Public Class ResultadoSiembraFormatoDTO
        Public Property Sembrados As Integer
        Public Property Actualizados As Integer
        Public Property RespetadosPorEdicionLocal As Integer
    End Class

    Public Class DocumentoMuestraDTO
        Public Property Id As Long
        Public Property Clave As String = ""
        Public Property TipoCodigo As String = ""
        Public Property TipoNombre As String = ""
        Public Property Folio As String = ""
        Public Property Fecha As String = ""
        Public Property Contraparte As String = ""
        Public Property Total As Decimal
        Public Property Familia As String = ""
    End Class

End Module
