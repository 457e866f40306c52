' Builds a draft transport document (carta porte) for a shipment read from logistics and works out
' its amounts. Armar first returns an existing draft or stamped document for the same shipment and
' class. Otherwise it fills vehicle, trailer, driver, origin, destinations, goods and receiver
' from catalog lookups, prices the freight through Importes, validates, saves inside a transaction
' and writes the audit log. The other helpers turn catalog rows into DTO parts or decide the
' taxes. Warnings the user must confirm are collected in Avisos along the way.
Option Strict Off
Imports Npgsql
Partial Public NotInheritable Class CartaPortePos

    '=====================================================================
    '== Flujos de movimiento desde Logística ======================
    '=====================================================================

    Friend Shared Sub RecalcularImportes(ByVal cp As CartaPorteDTO, ByVal conf As ConfiguracionCartaPorteDTO)
        ' Only income-type documents carry amounts; any other type keeps its amounts untouched.
        If cp.Tipo <> "I" Then Return
        ' Object code '01' forces no taxes and '02' forces taxes. Otherwise taxes are dropped only
        ' when both IVA and retention are already zero or less and the configuration does not tax
        ' symbolic freight. Example: ObjetoImp empty, Iva 0, IvaRetenido 0, SimbolicoConImpuestos
        ' False gives sin = True.
        Dim sin = cp.ObjetoImp = "01" OrElse (cp.ObjetoImp <> "02" AndAlso cp.Iva <= 0 AndAlso cp.IvaRetenido <= 0 AndAlso Not conf.SimbolicoConImpuestos)
        ' Reuses the stored subtotal, so only the taxes and the total are recomputed.
        Importes(cp, cp.Subtotal, sin)
    End Sub

    'Arma (o retoma) la carta porte de un embarque. Idempotente: si ya hay una de la
    'misma clase en borrador/timbrada para ese embarque, la devuelve.
    Private Shared Function Armar(ByVal e As EmbarqueCartaPorteLeido, ByVal usuarioId As Integer,
                                 ByVal empresaId As Integer) As CartaPorteDTO
        ' Configuration is read once and drives freight mode, symbolic pricing and tax treatment
        ' further down.
        Dim conf = Configuracion()
        ' A single logistics destination makes the whole document freight. The class is part of
        ' the reuse key checked below.
        Dim llevaFlete = e.Destinos.Any(Function(x) x.EsDeLogistica)
        Dim clase As String = If(llevaFlete, ClaseFlete, ClaseTraslado)
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            ' Only the newest document from this origin in BORRADOR or TIMBRADA state counts.
            ' Documents in any other state do not block building a new one.
            Dim yaHay = Escalar(cn, Nothing, "SELECT id FROM log_cartas_porte WHERE embarque_origen=@e AND clase=@c " &
                "AND estatus IN ('BORRADOR','TIMBRADA') AND origen_dato='TELTAREL' ORDER BY id DESC LIMIT 1",
                "@e", e.Folio, "@c", clase)
            ' The existing document is returned as stored: no new warnings, no save and no log
            ' entry.
            If yaHay IsNot Nothing Then Return Detalle(Convert.ToInt64(yaHay))
            ' Item1 is used as the issuer RFC, Item2 as its name, Item3 as its tax regime and
            ' Item4 as its postal code; Rest.Item1 is its id.
            Dim emisor = FacturacionElectronicaPos.EmisorCartaPorte(empresaId, 0)
            Dim cp As New CartaPorteDTO With {.OrigenDato = "TELTAREL", .Estatus = "BORRADOR", .Clase = clase,
                .EmbarqueOrigen = e.Folio, .EmisorRfc = emisor.Item1, .EmisorId = emisor.Rest.Item1,
                .Fecha = DateTime.Now, .IdCcp = NuevoIdCcp()}
            'unidad y chofer se parten de Kepler; se afinan después
            Dim veh = Consultar(cn, Nothing, "SELECT v.id, v.placa, COALESCE(v.config_vehicular_clave,'') config, " &
                "COALESCE(v.anio,0) anio, v.peso_bruto_vehicular pb, COALESCE(v.permiso_sct_tipo,'') pt, " &
                "COALESCE(v.permiso_sct_numero,'') pn, COALESCE(v.aseguradora,'') aseg, COALESCE(v.numero_poliza,'') pol, " &
                "r.placa rplaca, COALESCE(r.subtipo_clave,'') rsub FROM log_vehiculos v LEFT JOIN log_remolques r ON r.id=v.remolque_id " &
                "WHERE v.activo AND (v.numero_economico=@e OR v.placa=@p) ORDER BY (v.numero_economico=@e) DESC LIMIT 1",
                "@e", e.VehiculoClave, "@p", NormalizarPlaca(e.PlacaTractor))
            ' The query takes active vehicles matching the economic number or the normalized
            ' plate, and prefers an economic-number match when both exist.
            If veh.Rows.Count > 0 Then
                Dim v = veh.Rows(0)
                cp.VehiculoId = CInt(v("id"))
                cp.Placa = Txt(v, "placa")
                cp.ConfigVehicular = Txt(v, "config")
                cp.AnioModelo = CInt(v("anio"))
                cp.PesoBrutoVehicular = Num(v, "pb")
                cp.PermSct = Txt(v, "pt")
                cp.NumPermisoSct = Txt(v, "pn")
                cp.Aseguradora = Txt(v, "aseg")
                cp.Poliza = Txt(v, "pol")
                ' A trailer linked to the vehicle is added only when it has a plate.
                If Txt(v, "rplaca") <> "" Then cp.Remolques.Add(New RemolqueCartaPorteDTO With {.Placa = Txt(v, "rplaca"), .Subtipo = Txt(v, "rsub")})
            Else
                ' With no catalog vehicle, only the plate is set; VehiculoId and the permit and
                ' insurance fields keep their defaults.
                cp.Placa = NormalizarPlaca(e.PlacaTractor)
            End If
            ' The shipment's trailer is used only when the vehicle supplied none. It is added even
            ' if it is not in the catalog, with an empty subtype.
            If cp.Remolques.Count = 0 AndAlso e.PlacaRemolque <> "" Then
                Dim remolque = Consultar(cn, Nothing, "SELECT placa, COALESCE(subtipo_clave,'') sub FROM log_remolques WHERE placa=@p", "@p", NormalizarPlaca(e.PlacaRemolque))
                cp.Remolques.Add(New RemolqueCartaPorteDTO With {.Placa = NormalizarPlaca(e.PlacaRemolque),
                    .Subtipo = If(remolque.Rows.Count > 0, Txt(remolque.Rows(0), "sub"), "")})
            End If
            ' Active drivers are matched by code, or by RFC when the RFC is not empty; a code
            ' match wins.
            Dim ch = Consultar(cn, Nothing, "SELECT id, nombre, COALESCE(rfc,'') rfc, COALESCE(licencia_numero,'') lic FROM log_choferes " &
                "WHERE activo AND (codigo=@c OR (rfc=@r AND @r<>'')) ORDER BY (codigo=@c) DESC LIMIT 1",
                "@c", e.ChoferClave, "@r", e.ChoferRfc)
            If ch.Rows.Count > 0 Then
                cp.ChoferId = CInt(ch.Rows(0)("id"))
                cp.ChoferNombre = Txt(ch.Rows(0), "nombre")
                cp.ChoferRfc = Txt(ch.Rows(0), "rfc")
                cp.ChoferLicencia = Txt(ch.Rows(0), "lic")
            Else
                ' Fallback from the shipment: ChoferId and the licence stay at their defaults.
                cp.ChoferNombre = e.Chofer
                cp.ChoferRfc = e.ChoferRfc
            End If
            DomicilioChofer(cn, cp, Nothing)
            'el origen se asigna por la ruta aprendida (la fecha de salida también), con el emisor como piso
            Dim salida = If(e.Fecha.Date <> DateTime.Today, e.Fecha.Date.AddHours(8), DateTime.Now)
            ' Departure is 08:00 on the shipment date when that date is not today, otherwise the
            ' current time. The origin query ranks the issuer's active locations in this order:
            ' municipality name contains the shipment's origin text or is contained in it
            ' (case-insensitive), then same postal code as the issuer, then total route usage,
            ' then the location's own usage.
            Dim og = Consultar(cn, Nothing, "SELECT u.* FROM log_ubicaciones_cp u LEFT JOIN cat_sat_municipio m " &
                "ON m.estado=u.estado AND m.clave=u.municipio WHERE u.rfc=@r AND u.activo " &
                "ORDER BY (@o<>'' AND m.descripcion IS NOT NULL AND (upper(m.descripcion) LIKE '%'||upper(@o)||'%' " &
                "OR upper(@o) LIKE '%'||upper(m.descripcion)||'%')) DESC, (u.codigo_postal=@cp) DESC, " &
                "(SELECT COALESCE(sum(usos),0) FROM log_rutas_cp x WHERE x.origen_id=u.id) DESC, u.usos DESC LIMIT 1",
                "@r", emisor.Item1, "@o", If(e.Origen, "").Trim(), "@cp", emisor.Item4)
            Dim origen As UbicacionCartaPorteDTO
            If og.Rows.Count > 0 Then
                origen = UbicacionDe(og.Rows(0), "Origen")
            Else
                ' Built from the issuer and not from the catalog, so UbicacionId keeps its default
                ' and the route-km lookup below is skipped.
                origen = New UbicacionCartaPorteDTO With {.Tipo = "Origen", .Rfc = emisor.Item1, .Nombre = emisor.Item2,
                    .CodigoPostal = emisor.Item4}
                CompletarDomicilio(cn, origen)
            End If
            origen.FechaHora = salida
            cp.Ubicaciones.Add(origen)
            'si el embarque en Kepler dice de dónde sale, avisar para confirmar el origen
            If e.Origen <> "" Then cp.Avisos.Add(CartaPorteOrigen.Actual.Nombre & " dice que el embarque sale de " & e.Origen & ": confirma que el origen sea " & origen.Nombre & " (CP " & origen.CodigoPostal & ").")
            'destinos: una ubicación por cliente (con nombre, por el público en general)
            Dim vistos As New HashSet(Of String)()
            For Each d In e.Destinos
                ' An empty RFC is overwritten on the shipment's own destination object. The
                ' receiver picked later from e.Destinos therefore also gets the generic RFC.
                If d.Rfc = "" Then
                    d.Rfc = "XAXX010101000"
                    cp.Avisos.Add("El cliente " & d.Nombre & " no tiene RFC en Kepler: va como publico en general (XAXX010101000).")
                End If
                ' Deduplication key. For the generic RFC the name is included, so two walk-in
                ' customers at the same postal code, such as "XAXX010101000|44100|ANA" and
                ' "XAXX010101000|44100|LUIS", get separate locations.
                Dim llave As String = d.Rfc & "|" & d.CodigoPostal & "|" & If(d.Rfc = "XAXX010101000", d.Nombre, "")
                If Not vistos.Add(llave) Then Continue For
                ' A generic RFC matches only a location with the same postal code and name. Other
                ' RFCs match any active location, preferring the same postal code and then the
                ' most used.
                Dim ub = Consultar(cn, Nothing, "SELECT * FROM log_ubicaciones_cp WHERE rfc=@r AND activo " &
                    "AND (@r<>'XAXX010101000' OR (codigo_postal=@c AND upper(nombre)=upper(@n))) " &
                    "ORDER BY (codigo_postal=@c) DESC, usos DESC LIMIT 1", "@r", d.Rfc, "@c", d.CodigoPostal, "@n", d.Nombre)
                Dim dest As UbicacionCartaPorteDTO
                If ub.Rows.Count > 0 Then
                    dest = UbicacionDe(ub.Rows(0), "Destino")
                Else
                    dest = New UbicacionCartaPorteDTO With {.Tipo = "Destino", .Rfc = d.Rfc, .Nombre = d.Nombre,
                        .CodigoPostal = d.CodigoPostal, .Calle = d.Calle}
                    CompletarDomicilio(cn, dest)
                End If
                ' Km is read from the learned route only when both ends have catalog ids;
                ' otherwise it keeps the DTO's value.
                If dest.UbicacionId > 0 AndAlso origen.UbicacionId > 0 Then
                    Dim kk = Escalar(cn, Nothing, "SELECT km FROM log_rutas_cp WHERE origen_id=@o AND destino_id=@d", "@o", origen.UbicacionId, "@d", dest.UbicacionId)
                    If kk IsNot Nothing Then dest.Km = Convert.ToDecimal(kk)
                End If
                ' Arrival is departure plus km/60 hours, rounded up, with a minimum of one hour.
                ' Example: 250 km gives 4.17, so 5 hours; 0 km gives 1 hour.
                dest.FechaHora = salida.AddHours(Math.Max(1, Math.Ceiling(Convert.ToDouble(dest.Km) / 60)))
                cp.Ubicaciones.Add(dest)
            Next
            If e.Destinos.Count = 0 Then cp.Avisos.Add("El embarque no tiene remisiones en Kepler: captura el destino (Kepler dice: " & e.Destino & ").")
            'mercancías desde las partidas del embarque
            For Each g In e.Partidas.GroupBy(Function(p) p.Articulo)
                ' Lines are grouped by article and their kilos summed. Kilos are used as both the
                ' quantity and the weight.
                Dim kilos = g.Sum(Function(p) p.Kilos)
                Dim merc = MercanciaDeArticulo(cn, g.Key, g.First().ClaveSat, g.First().Descripcion)
                ' Articles merge into one goods line only when they resolve to the same catalog
                ' mercancía with id above zero. Unmatched articles always stay separate.
                Dim ya = cp.Mercancias.FirstOrDefault(Function(m) m.MercanciaId = merc.MercanciaId AndAlso merc.MercanciaId > 0)
                If ya IsNot Nothing Then
                    ya.Cantidad += kilos
                    ya.PesoKg += kilos
                    ya.Articulos &= ", " & g.Key
                Else
                    merc.Cantidad = kilos
                    merc.PesoKg = kilos
                    merc.Articulos = g.Key
                    cp.Mercancias.Add(merc)
                End If
            Next
            'si el artículo no trae kilos por unidad en Kepler, los kilos salen del peso de la remisión; avisar cuáles
            Dim sinKg = e.Partidas.Where(Function(p) p.KilosEstimados).
                Select(Function(p) p.Descripcion).Distinct().ToList()
            ' At most six descriptions are listed, followed by an ellipsis when there are more.
            If sinKg.Count > 0 Then cp.Avisos.Add("Kilos tomados del peso de la remision porque el articulo no tiene kilos por unidad en Kepler: " & String.Join(", ", sinKg.Take(6)) & If(sinKg.Count > 6, "…", "") & ".")
            ' With no line items, a single goods line carries the shipment's total kilos and has
            ' no mercancía chosen.
            If cp.Mercancias.Count = 0 AndAlso e.Kilos > 0 Then
                cp.Mercancias.Add(New MercanciaCartaPorteDTO With {.Cantidad = e.Kilos, .PesoKg = e.Kilos})
                cp.Avisos.Add("Sin partidas en Kepler: se tomaron los " & e.Kilos.ToString("N0") & " kg del embarque; escoge la mercancia.")
            End If
            ' For freight this picks the first logistics destination; otherwise the first
            ' destination. It is Nothing when there are no destinations, and ReceptorDe then
            ' leaves the receiver empty.
            Dim cliente = e.Destinos.FirstOrDefault(Function(x) x.EsDeLogistica = llevaFlete)
            If llevaFlete Then
                ReceptorDe(cn, cp, cliente)
                ' REAL mode sums the freight of the logistics destinations; any other mode uses
                ' the configured nominal amount. Taxes are always applied here.
                Dim difProp As Decimal = If(conf.FleteModo = "REAL",
                    e.Destinos.Where(Function(x) x.EsDeLogistica).Sum(Function(x) x.Flete), conf.FleteNominal)
                If conf.FleteModo = "REAL" Then cp.Avisos.Add("El importe sale de la remision de logistica de " & CartaPorteOrigen.Actual.Nombre & " (" & difProp.ToString("N2") & "): verifica si es antes o despues de IVA.")
                cp.Tipo = "I"
                cp.Concepto = ClaseFlete
                Importes(cp, difProp)
            ElseIf conf.PropiaTipo = "I" Then
                'la dependencia se cobra el flete simbólico ($0.01) entre las dependencias
                ReceptorDe(cn, cp, cliente)
                cp.Tipo = "I"
                cp.Concepto = ClaseFlete
                ' Symbolic freight of 0.01. Even with taxes, IVA rounds 0.0016 to 0.00 and
                ' retention rounds 0.0004 to 0.00, so the total stays 0.01.
                Importes(cp, 0.01D, Not conf.SimbolicoConImpuestos)
            Else
                'traslado interno: el emisor es también el receptor
                cp.Tipo = "T"
                ' Transfer: the issuer is also the receiver, with use S01 and all amounts zero.
                ' Importes is not called, so ObjetoImp and TasaRetencion keep their values.
                cp.Concepto = "TRASLADO DE MERCANCIA"
                cp.ReceptorRfc = emisor.Item1
                cp.ReceptorNombre = emisor.Item2
                cp.ReceptorRegimen = emisor.Item3
                cp.ReceptorCp = emisor.Item4
                cp.ReceptorUsoCfdi = "S01"
                cp.Subtotal = 0
                cp.Iva = 0
                cp.IvaRetenido = 0
                cp.Total = 0
            End If
            ' Validation runs before any transaction is opened.
            Validar(cp, Nothing)
            ' Nothing is committed unless Guardar finishes; an exception disposes the transaction
            ' uncommitted.
            Using tx = cn.BeginTransaction()
                Guardar(cn, tx, cp, Nothing, usuarioId)
                tx.Commit()
            End Using
            ' Logged only after the commit, so a failed save leaves no log entry.
            Bitacora.RegistrarBitacora("CREAR", "log_cartas_porte", cp.Id, "Carta porte " & cp.Clase &
                " del embarque " & e.Folio)
            Return cp
        End Using
    End Function

    '--- Auxiliares -------------------------------------------------------

    'Indica si la configuración vehicular lleva remolque (semirremolque o remolque: contiene S o R).
    Private Shared Function LlevaRemolque(ByVal config As String) As Boolean
        ' A null key counts as empty and gives False. Any S or R anywhere in the upper-cased key
        ' gives True.
        Dim c = (If(config, "")).ToUpperInvariant()
        Return c.Contains("S") OrElse c.Contains("R")
    End Function

    Private Shared Function NuevoIdCcp() As String
        ' Replaces the first three GUID characters with "CCC". The result keeps 36 characters with
        ' the hyphens in the same places.
        Return "CCC" & System.Guid.NewGuid().ToString().Substring(3).ToUpperInvariant()
    End Function

    Private Shared Function UbicacionDe(ByVal r As DataRow, ByVal tipo As String) As UbicacionCartaPorteDTO
        ' Km and FechaHora are not set here; callers fill them.
        Return New UbicacionCartaPorteDTO With {.Tipo = tipo, .UbicacionId = CInt(r("id")),
            .Rfc = Txt(r, "rfc"), .Nombre = Txt(r, "nombre"), .CodigoPostal = Txt(r, "codigo_postal"),
            .Estado = Txt(r, "estado"), .Municipio = Txt(r, "municipio"), .Localidad = Txt(r, "localidad"),
            .Colonia = Txt(r, "colonia"), .Calle = Txt(r, "calle"), .NumeroExterior = Txt(r, "numero_exterior")}
    End Function

    ''' <summary>Ubicación del catálogo elegida por ID (no por CP): en destino, da calle, colonia y demás.
    ''' Con el origen toma los km de la ruta; la fecha de llegada se estima desde la salida.</summary>
    Public Shared Function UbicacionDeCatalogo(ByVal id As Integer, ByVal origenId As Integer, ByVal salida As DateTime) As UbicacionCartaPorteDTO
        Using cn = Conexion.ObtenerConexion()
            cn.Open()
            Dim ub = Consultar(cn, Nothing, "SELECT * FROM log_ubicaciones_cp WHERE id=@i", "@i", id)
            ' An unknown id throws instead of returning an empty location.
            If ub.Rows.Count = 0 Then Throw New InvalidOperationException("No existe la ubicacion " & id & ".")
            ' Always typed as a destination, whatever the catalog row is used for.
            Dim u = UbicacionDe(ub.Rows(0), "Destino")
            CompletarDomicilio(cn, u)
            If origenId > 0 Then
                Dim kk = Escalar(cn, Nothing, "SELECT km FROM log_rutas_cp WHERE origen_id=@o AND destino_id=@d", "@o", origenId, "@d", id)
                If kk IsNot Nothing Then u.Km = Convert.ToDecimal(kk)
            End If
            ' Unlike Armar's hourly estimate, arrival here is the departure date at midnight plus
            ' km/500 days, rounded up, with a minimum of one day. Example: 1200 km gives 2.4, so 3
            ' days.
            u.FechaHora = salida.Date.AddDays(Math.Max(1, Math.Ceiling(Convert.ToDouble(u.Km) / 500)))
            Return u
        End Using
    End Function

    Private Shared Sub CompletarDomicilio(ByVal cn As NpgsqlConnection, ByVal u As UbicacionCartaPorteDTO)
        ' Only empty state, municipality and locality are filled from the postal-code catalog;
        ' values already set are kept. An empty or unknown postal code leaves the location
        ' unchanged.
        If u.CodigoPostal <> "" Then
            Dim z = Consultar(cn, Nothing, "SELECT estado, COALESCE(municipio,'') municipio, COALESCE(localidad,'') localidad FROM cat_sat_codigo_postal WHERE codigo_postal=@c", "@c", u.CodigoPostal)
            If z.Rows.Count <> 0 Then
                If u.Estado = "" Then u.Estado = Txt(z.Rows(0), "estado")
                If u.Municipio = "" Then u.Municipio = Txt(z.Rows(0), "municipio")
                If u.Localidad = "" Then u.Localidad = Txt(z.Rows(0), "localidad")
            End If
        End If
    End Sub

    'El artículo manda (RET/IVA): si trae esa categoría, se usa tal cual. Si no, se clasifica por el
    'tipo de persona del receptor según la configuración (RFC de 12 = moral, 13 = física).
    Public Shared Function ArticuloEfectivo(ByVal cp As CartaPorteDTO, Optional ByVal conf As ConfiguracionCartaPorteDTO = Nothing) As String
        Dim cat = (If(cp.ArticuloFlete, "")).Trim().ToUpperInvariant()
        If cat = "RET" OrElse cat = "IVA" Then Return cat
        If conf Is Nothing Then conf = Configuracion()
        ' A null RFC has length zero and falls to IVA.
        Dim largo = (If(cp.ReceptorRfc, "")).Trim().Length
        ' With RetencionA MORAL, a 12-character RFC means RET; with any other setting, a
        ' 13-character RFC means RET. Example: a 12-character RFC under FISICA gives IVA.
        Return If(String.Equals(conf.RetencionA, "MORAL", StringComparison.OrdinalIgnoreCase), If(largo = 12, "RET", "IVA"), If(largo = 13, "RET", "IVA"))
    End Function

    'Mercancía de un artículo: la ligada al artículo o, si no hay, la más usada de su clave SAT.
    Private Shared Function MercanciaDeArticulo(ByVal cn As NpgsqlConnection, ByVal articulo As String,
                                                ByVal claveSat As String, ByVal descripcion As String) As MercanciaCartaPorteDTO
        ' One row is taken from the union of the mercancía linked to the article and the most used
        ' active mercancía with that SAT key. The second part is skipped when the key is empty.
        Dim r = Consultar(cn, Nothing, "SELECT m.* FROM log_articulo_mercancia_cp a " &
            "JOIN log_mercancias_cp m ON m.id=a.mercancia_id WHERE a.articulo_clave=@a " &
            "UNION ALL (SELECT m.* FROM log_mercancias_cp m WHERE m.clave_sat=@c AND m.activo AND @c<>'' " &
            "ORDER BY m.usos DESC LIMIT 1) LIMIT 1", "@a", articulo, "@c", If(claveSat, ""))
        If r.Rows.Count > 0 Then
            Dim d = r.Rows(0)
            Return New MercanciaCartaPorteDTO With {
                .MercanciaId = CInt(d("id")), .ClaveSat = Txt(d, "clave_sat"), .Descripcion = Txt(d, "descripcion"),
                .ClaveUnidad = Txt(d, "clave_unidad"), .MaterialPeligroso = CBool(d("material_peligroso")),
                .ClaveMaterialPeligroso = Txt(d, "clave_material_peligroso"), .Embalaje = Txt(d, "embalaje")}
        End If
        ' No catalog match: MercanciaId stays at its default, so Armar never merges this line with
        ' another.
        Return New MercanciaCartaPorteDTO With {.ClaveSat = If(claveSat, ""), .Descripcion = descripcion}
    End Function

    ''' <summary>Pone el receptor desde el destino del cliente (RFC, nombre y CP) y, si la
    ''' empresa ya lo registró en el catálogo de receptores SAT, trae el régimen, CP y uso por defecto.</summary>
    Private Shared Sub ReceptorDe(ByVal cn As NpgsqlConnection, ByVal cp As CartaPorteDTO,
                                  ByVal cliente As DestinoEmbarqueLeido)
        If cliente Is Nothing Then Return
        cp.ReceptorRfc = cliente.Rfc
        cp.ReceptorNombre = cliente.Nombre
        cp.ReceptorCp = cliente.CodigoPostal
        ' G03 is the default use until a catalog row supplies one.
        cp.ReceptorUsoCfdi = "G03"
        Dim r = Consultar(cn, Nothing, "SELECT nombre, COALESCE(regimen_fiscal,'') reg, " &
            "COALESCE(cp_fiscal,'') cp, COALESCE(uso_cfdi,'') uso FROM log_receptores_cp WHERE rfc=@r", "@r", cliente.Rfc)
        ' The SAT receiver catalog overrides the name without conditions, and sets the regime even
        ' when it is empty.
        If r.Rows.Count > 0 Then
            cp.ReceptorNombre = Txt(r.Rows(0), "nombre")
            cp.ReceptorRegimen = Txt(r.Rows(0), "reg")
            If Txt(r.Rows(0), "cp") <> "" Then cp.ReceptorCp = Txt(r.Rows(0), "cp")
            If Txt(r.Rows(0), "uso") <> "" Then cp.ReceptorUsoCfdi = Txt(r.Rows(0), "uso")
        ElseIf cliente.Rfc <> "" Then
            'el receptor no está en el catálogo SAT pero sí como cliente del sistema: se trae su razón
            'social, régimen, CP fiscal y uso del CFDI por defecto
            r = Consultar(cn, Nothing, "SELECT COALESCE(NULLIF(razon_social,''), nombre) nombre, " &
                "COALESCE(regimen_fiscal,'') reg, COALESCE(LEFT(cp_fiscal,5),'') cp, " &
                "COALESCE(uso_cfdi_default,'') uso FROM cat_clientes WHERE activo AND rfc=@r ORDER BY id DESC LIMIT 1", "@r", cliente.Rfc)
            ' Falls back to the newest active client with that RFC; its fiscal postal code is cut
            ' to five characters.
            If r.Rows.Count > 0 Then
                If Txt(r.Rows(0), "nombre") <> "" Then cp.ReceptorNombre = Txt(r.Rows(0), "nombre")
                cp.ReceptorRegimen = Txt(r.Rows(0), "reg")
                If Txt(r.Rows(0), "cp") <> "" Then cp.ReceptorCp = Txt(r.Rows(0), "cp")
                If Txt(r.Rows(0), "uso") <> "" Then cp.ReceptorUsoCfdi = Txt(r.Rows(0), "uso")
            End If
        End If
    End Sub

    ''' <summary>Calcula los importes: IVA al 16% y retención del 4% si el artículo es RET.
    ''' Sin impuestos, objeto de impuesto '01' y cero impuestos; si no, objeto '02'.</summary>
    Private Shared Sub Importes(ByVal cp As CartaPorteDTO, ByVal subtotal As Decimal, Optional ByVal sinImpuestos As Boolean = False)
        ' The subtotal is rounded first, so the taxes are computed on the rounded value.
        cp.Subtotal = Math.Round(subtotal, 2)
        If sinImpuestos Then
            'flete simbólico (dependencias) u operación sin impuestos: objeto '01', sin IVA ni retención
            cp.Iva = 0D
            cp.IvaRetenido = 0D
            cp.TasaRetencion = 0D
            cp.ObjetoImp = "01"
        Else
            ' ArticuloEfectivo reads the configuration again and uses ReceptorRfc, so the receiver
            ' must be set before this call, as Armar does with ReceptorDe.
            cp.TasaRetencion = If(ArticuloEfectivo(cp, Nothing) = "RET", 0.04D, 0D) 'según el artículo
            ' Example: subtotal 1000 with RET gives IVA 160.00, retention 40.00 and total 1120.00.
            cp.Iva = Math.Round(cp.Subtotal * 0.16D, 2)
            cp.IvaRetenido = Math.Round(cp.Subtotal * cp.TasaRetencion, 2)
            cp.ObjetoImp = "02" 'sí objeto de impuesto
        End If
        ' Total is the subtotal plus IVA minus retention; with no taxes it equals the subtotal.
        cp.Total = cp.Subtotal + cp.Iva - cp.IvaRetenido
    End Sub

End Class
