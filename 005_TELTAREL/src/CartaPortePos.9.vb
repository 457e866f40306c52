Imports Npgsql

Partial Public NotInheritable Class CartaPortePos

    ''' <summary>
    ''' Completa el domicilio del chofer en la carta porte con su ficha en log_choferes
    ''' y el catalogo de codigos postales del SAT. Si falta el domicilio o su CP no
    ''' esta en el catalogo, avisa y la carta sale sin el domicilio del operador.
    ''' </summary>
    Private Shared Sub DomicilioChofer(cn As NpgsqlConnection, cp As CartaPorteDTO, Optional tx As NpgsqlTransaction = Nothing)
        ' Every operator-address warning contains "domicilio del operador", so repeated saves
        ' replace the warning instead of piling it up. New warnings here must keep that text.
        cp.Avisos.RemoveAll(Function(a) a.Contains("domicilio del operador"))
        If cp.ChoferId <= 0 Then
            cp.ChoferDomicilio = Nothing
            Return
        End If

        Dim dt = Consultar(cn, tx,
            "SELECT COALESCE(dom_calle,'') calle, COALESCE(dom_numero_exterior,'') num, COALESCE(dom_colonia,'') col, " &
            "COALESCE(dom_codigo_postal,'') cp, COALESCE(dom_pais,'MEX') pais " &
            "FROM log_choferes WHERE id=@i", "@i", cp.ChoferId)
        ' If the driver row is missing, ChoferDomicilio is cleared and a warning is added.
        If dt.Rows.Count = 0 Then
            cp.ChoferDomicilio = Nothing
            cp.Avisos.Add("Chofer " & cp.ChoferNombre & ": no se encontro su ficha; la carta sale sin el domicilio del operador (Logistica > Choferes).")
            Return
        End If

        Dim r = dt.Rows(0)
        Dim cpx = CartaPorteTexto.KDigitos(Txt(r, "cp"))
        ' An empty country counts as Mexico. The SELECT turns NULL into 'MEX', and any other
        ' country drops the address.
        If cpx.Length <> 5 OrElse (Txt(r, "pais") <> "" AndAlso Txt(r, "pais").ToUpperInvariant() <> "MEX") Then
            cp.ChoferDomicilio = Nothing
            cp.Avisos.Add("Chofer " & cp.ChoferNombre & ": sin domicilio con codigo postal en su ficha; la carta sale sin el domicilio del operador (Logistica > Choferes).")
            Return
        End If

        Dim cat = Consultar(cn, tx, "SELECT estado, COALESCE(municipio,'') municipio, COALESCE(localidad,'') localidad FROM cat_sat_codigo_postal WHERE codigo_postal=@c", "@c", cpx)
        If cat.Rows.Count = 0 Then
            cp.ChoferDomicilio = Nothing
            cp.Avisos.Add("Chofer " & cp.ChoferNombre & ": el codigo postal " & cpx & " de su domicilio no esta en el catalogo del SAT; la carta sale sin el domicilio del operador.")
            Return
        End If

        ' La colonia solo se usa si es una clave de 4 digitos.
        Dim colTxt = Txt(r, "col")
        ' State, municipality and locality always come from the SAT catalogue, never from the
        ' driver record.
        cp.ChoferDomicilio = New UbicacionCartaPorteDTO With {
            .Tipo = "Operador",
            .CodigoPostal = cpx,
            .Estado = Txt(cat.Rows(0), "estado"),
            .Municipio = Txt(cat.Rows(0), "municipio"),
            .Localidad = Txt(cat.Rows(0), "localidad"),
            .Calle = Txt(r, "calle"),
            .NumeroExterior = Txt(r, "num"),
            .Colonia = If(colTxt.Length = 4 AndAlso colTxt.All(AddressOf Char.IsDigit), colTxt, "")
        }
    End Sub

    ' El peso vehicular puede venir en toneladas (<=200) o en kilos (>200). Se
    ' reporta en toneladas con 2 decimales.
    Friend Shared Function PesoVehicularToneladas(valor As Decimal) As Decimal
        ' Values up to and including 200 are taken as tonnes, anything above as kilograms. For
        ' example, 150 gives 150.00 and 15500 gives 15.50. Math.Round on Decimal rounds halves to
        ' even, so 12345 kg gives 12.34, not 12.35.
        If valor <= 200D Then Return Math.Round(valor, 2)
        Return Math.Round(valor / 1000D, 2)
    End Function

    ' Figura TipoFigura 01 (Operador), con o sin domicilio.
    Private Shared Function FiguraOperador(cp As CartaPorteDTO, conDomicilio As Boolean) As Object
        Dim fig As New Dictionary(Of String, Object) From {
            {"TipoFigura", "01"},
            {"RFCFigura", cp.ChoferRfc},
            {"NumLicencia", cp.ChoferLicencia},
            {"NombreFigura", cp.ChoferNombre}
        }
        Dim dom = cp.ChoferDomicilio
        ' The address is emitted only with a 5-character postal code and a state. Empty optional
        ' fields are left out rather than sent as empty strings, and Pais is fixed to MEX because
        ' DomicilioChofer rejects other countries.
        If conDomicilio AndAlso dom IsNot Nothing AndAlso dom.CodigoPostal.Length = 5 AndAlso dom.Estado <> "" Then
            Dim nd As New Dictionary(Of String, Object)
            If dom.Calle <> "" Then nd("Calle") = dom.Calle
            If dom.NumeroExterior <> "" Then nd("NumeroExterior") = dom.NumeroExterior
            If dom.Colonia <> "" Then nd("Colonia") = dom.Colonia
            If dom.Localidad <> "" Then nd("Localidad") = dom.Localidad
            If dom.Municipio <> "" Then nd("Municipio") = dom.Municipio
            nd("Estado") = dom.Estado
            nd("Pais") = "MEX"
            nd("CodigoPostal") = dom.CodigoPostal
            fig("Domicilio") = nd
        End If
        Return fig
    End Function

    ''' <summary>
    ''' Revisa que la carta porte tenga los datos necesarios para timbrar. Lo que
    ''' falta queda en Faltantes (bloquea el timbrado); el choque de impuestos se
    ''' bloquea, se avisa o se permite segun la configuracion.
    ''' </summary>
    Public Shared Sub Validar(cp As CartaPorteDTO, Optional conf As ConfiguracionCartaPorteDTO = Nothing)
        ' Faltantes is rebuilt from scratch on every call. Only the tax-prefixed warnings are
        ' cleared from Avisos.
        Dim fal = cp.Faltantes
        fal.Clear()
        ' Los avisos de impuestos se vuelven a calcular.
        cp.Avisos.RemoveAll(Function(a) a.StartsWith(MarcaImpuestos))

        ' En un CFDI de Ingreso se revisa que los impuestos no choquen con la
        ' carta porte.
        If cp.Tipo = "I" Then
            If conf Is Nothing Then conf = Configuracion()
            Dim msg = ChoqueImpuestos(cp, conf)
            If msg <> "" Then
                ' The comparison ignores case. A null or unrecognised value falls through to a
                ' warning.
                Select Case (If(conf.CandadoImpuestos, "")).ToUpperInvariant()
                    Case "BLOQUEAR" : fal.Add(msg)
                    Case "PERMITIR" ' no se muestra
                    Case Else : cp.Avisos.Add(msg) ' AVISAR (default)
                End Select
            End If
        End If

        If cp.Placa = "" Then fal.Add("Vehiculo: el embarque no trae unidad con placa.")
        ' When there is no plate, only the plate message at the line above is reported, not this
        ' one as well.
        If cp.VehiculoId = 0 AndAlso cp.Placa <> "" Then fal.Add("Vehiculo " & cp.Placa & ": no esta en el catalogo de carta porte (Logistica > Carta Porte > Vehiculos).")
        If cp.ConfigVehicular = "" Then fal.Add("Vehiculo " & cp.Placa & ": falta la configuracion vehicular (T3S2, C2...).")
        If cp.PermSct = "" OrElse cp.NumPermisoSct = "" Then fal.Add("Vehiculo " & cp.Placa & ": falta el permiso SCT.")
        If cp.Aseguradora = "" OrElse cp.Poliza = "" Then fal.Add("Vehiculo " & cp.Placa & ": falta la aseguradora o la poliza de responsabilidad civil.")
        If cp.AnioModelo < 1900 Then fal.Add("Vehiculo " & cp.Placa & ": falta el ano del modelo.")

        If LlevaRemolque(cp.ConfigVehicular) Then
            If cp.Remolques.Count = 0 Then fal.Add("La configuracion " & cp.ConfigVehicular & " lleva remolque: falta su placa.")
            For Each r In cp.Remolques.Where(Function(x) x.Subtipo = "")
                fal.Add("Remolque " & r.Placa & ": falta el subtipo (CTR...).")
            Next
        End If

        If cp.ChoferRfc = "" Then fal.Add("Chofer " & cp.ChoferNombre & ": falta su RFC (Logistica > Carta Porte > Choferes).")
        If cp.ChoferLicencia = "" Then fal.Add("Chofer " & cp.ChoferNombre & ": falta el numero de licencia.")

        If Not cp.Ubicaciones.Any(Function(u) u.Tipo = "Origen") Then fal.Add("Falta el origen.")
        If Not cp.Ubicaciones.Any(Function(u) u.Tipo = "Destino") Then fal.Add("Falta al menos un destino.")
        For Each u In cp.Ubicaciones
            If u.Rfc = "" Then fal.Add(u.Tipo & " " & u.Nombre & ": falta el RFC.")
            If u.CodigoPostal.Length <> 5 Then fal.Add(u.Tipo & " " & u.Nombre & ": falta el codigo postal.")
            If u.Estado = "" Then fal.Add(u.Tipo & " " & u.Nombre & ": el codigo postal " & u.CodigoPostal & " no esta en el catalogo del SAT (estado).")
            ' A zero or negative distance is reported only for destinations. The origin has no
            ' distance.
            If u.Tipo = "Destino" AndAlso u.Km <= 0 Then fal.Add("Destino " & u.Nombre & ": faltan los km desde el origen (es la primera vez que se va ahi).")
        Next

        If cp.Mercancias.Count = 0 Then fal.Add("Falta la mercancia.")
        For Each m In cp.Mercancias
            ' 01010101 counts as missing. Only the length is checked, not whether the characters
            ' are digits.
            If m.ClaveSat.Length <> 8 OrElse m.ClaveSat = "01010101" Then fal.Add("Mercancia " & m.Descripcion & ": falta la clave SAT de producto (8 digitos).")
            If m.PesoKg <= 0 Then fal.Add("Mercancia " & m.Descripcion & ": no tiene kilos.")
        Next

        If cp.ReceptorRfc = "" Then fal.Add("Falta el receptor del CFDI.")
        If cp.Tipo = "I" Then
            If cp.ReceptorRegimen = "" OrElse cp.ReceptorCp = "" Then
                fal.Add("Receptor " & cp.ReceptorNombre & ": faltan su regimen fiscal o su CP fiscal.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Guarda la carta porte como borrador: normaliza ubicaciones y placas, recalcula
    ''' los importes, aplica las reglas de aprendizaje, valida y graba. Solo se puede
    ''' cambiar una carta porte en estatus BORRADOR.
    ''' </summary>
    Public Shared Function GuardarBorrador(cp As CartaPorteDTO, usuarioId As Integer) As CartaPorteDTO
        ' An Id of 0 means the letter has not been stored yet, so this method cannot create a new
        ' one.
        If cp Is Nothing OrElse cp.Id = 0 Then Throw New ArgumentException("Falta la carta porte.")

        Using cn As NpgsqlConnection = Conexion.ObtenerConexion()
            cn.Open()
            Dim estatus = CStr(Escalar(cn, Nothing, "SELECT estatus FROM log_cartas_porte WHERE id=@id", "@id", cp.Id))
            If estatus <> "BORRADOR" Then Throw New InvalidOperationException("Solo se puede cambiar un borrador; esta carta porte esta " & estatus & ".")
            cp.Estatus = "BORRADOR"
            ' Al editar a mano el origen del dato es TELTAREL.
            cp.OrigenDato = "TELTAREL"

            ' Se normalizan el CP y el RFC de cada ubicacion y se completa su
            ' domicilio con el catalogo.
            For Each u In cp.Ubicaciones
                ' Postal codes and RFCs are normalised before CompletarDomicilio reads the
                ' location.
                u.CodigoPostal = CartaPorteTexto.KDigitos(u.CodigoPostal)
                u.Rfc = u.Rfc.Trim().ToUpperInvariant()
                CompletarDomicilio(cn, u)
            Next
            cp.Placa = NormalizarPlaca(cp.Placa)
            For Each r In cp.Remolques
                r.Placa = NormalizarPlaca(r.Placa)
            Next

            ' Recalcula los importes con la configuracion vigente.
            RecalcularImportes(cp, Configuracion())

            Dim vehiculos As IDictionary(Of String, String) = Nothing
            Dim operadores As IDictionary(Of String, String) = Nothing
            ' Any exception here is swallowed. If UnidadesPorPlaca succeeds and OperadoresPorRfc
            ' fails, only vehiculos is set. Aprender must accept Nothing for either dictionary.
            Try
                Dim origen = CartaPorteOrigen.Actual
                vehiculos = origen.UnidadesPorPlaca()
                operadores = origen.OperadoresPorRfc()
            Catch
                ' Sin origen configurado no hay diccionario.
            End Try

            ' Learning, the driver address, the item mappings and the draft save commit together.
            ' If anything throws before Commit, the uncommitted transaction is rolled back when it
            ' is disposed.
            Using tx As NpgsqlTransaction = cn.BeginTransaction()
                Aprender(cn, tx, cp, vehiculos, operadores)
                ' El domicilio del chofer se toma de su ficha.
                DomicilioChofer(cn, cp, tx)
                ' Reglas de aprendizaje de la mercancia: cada articulo queda ligado
                ' a su mercancia.
                For Each m In cp.Mercancias.Where(Function(x) x.MercanciaId > 0 AndAlso x.Articulos <> "")
                    ' Keys are comma-separated and blanks are skipped. Because of the upsert, a
                    ' key listed under several mercancias ends up linked to the last one
                    ' processed.
                    For Each clave In m.Articulos.Split(","c).Select(Function(a) a.Trim()).Where(Function(a) a <> "")
                        Using ins As New NpgsqlCommand("INSERT INTO log_articulo_mercancia_cp (articulo_clave, mercancia_id, usuario_id, updated_at) VALUES (@a, @m, @u, CURRENT_TIMESTAMP) ON CONFLICT (articulo_clave) DO UPDATE SET mercancia_id=EXCLUDED.mercancia_id, usuario_id=EXCLUDED.usuario_id, updated_at=CURRENT_TIMESTAMP", cn, tx)
                            ' A usuarioId of zero or less is stored as NULL.
                            ins.Parameters.AddWithValue("@a", clave) : ins.Parameters.AddWithValue("@m", m.MercanciaId) : ins.Parameters.AddWithValue("@u", If(usuarioId > 0, usuarioId, CObj(DBNull.Value)))
                            ins.ExecuteNonQuery()
                        End Using
                    Next
                Next
                ' El borrador se guarda aunque tenga faltantes; esas bloquean el timbrado.
                Validar(cp)
                Guardar(cn, tx, cp, Nothing, usuarioId)
                tx.Commit()
            End Using
        End Using
        Return cp
    End Function

End Class
