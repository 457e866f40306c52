Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Nodes

Namespace TELTAREL
    ''' <summary>La bascula del servidor. Entrega el peso a la caja que tiene la bascula conectada a este equipo. Usa la misma BasculaPos que las terminales y se configura en Sistema, Bascula del servidor. Solo la caja asignada recibe el peso: el peso se cobra, y una bascula que no sabe de quien es podria contestarle a la caja equivocada.</summary>
    Public Module BasculaServerPos

        ''' <summary>El archivo de configuracion propia del programa. GuardarConfiguracion lo escribe de forma atomica para que nada lo deje a medias.</summary>
        Public ReadOnly Property RutaConfiguracion As String
            Get
                Return Conexion.RutaConfigPropia
            End Get
        End Property

        ''' <summary>La configuracion, como se guardo. Si una llave ya no esta, manda el valor por omision en vez de fallar.</summary>
        Public Function LeerConfiguracion() As ConfiguracionBasculaServidor
            Dim c As New ConfiguracionBasculaServidor
            ' Any read or parse error returns what was filled in so far, with defaults for the
            ' rest.
            Try
                If Not File.Exists(RutaConfiguracion) Then Return c
                Dim raiz = TryCast(JsonNode.Parse(File.ReadAllText(RutaConfiguracion)), JsonObject)
                Dim seccion = TryCast(raiz?("Bascula"), JsonObject)
                If seccion Is Nothing Then Return c
                Dim texto = Function(clave As String) As String
                                Dim n = seccion(clave)
                                ' ToString on a JSON string gives the bare text and on a number
                                ' gives its digits, so both "9600" and 9600 are read the same.
                                Return If(n IsNot Nothing, n.ToString().Trim(), "")
                            End Function
                c.Puerto = texto("Puerto")
                Dim baud As Integer
                ' A missing, non-numeric, zero or negative baud rate keeps 9600.
                If Integer.TryParse(texto("BaudRate"), baud) AndAlso baud > 0 Then c.BaudRate = baud
                If texto("Protocolo") <> "" Then c.Protocolo = texto("Protocolo")
                Dim cajaId As Integer
                ' A negative till keeps 0, which every check below treats as unassigned.
                If Integer.TryParse(texto("CajaId"), cajaId) AndAlso cajaId >= 0 Then c.CajaId = cajaId
            Catch
            End Try
            Return c
        End Function

        ''' <summary>Guarda la configuracion conservando cualquier otro detalle del archivo, escribiendo a uno nuevo y cambiando al final.</summary>
        Public Sub GuardarConfiguracion(c As ConfiguracionBasculaServidor)
            Dim raiz As JsonObject = Nothing
            If File.Exists(RutaConfiguracion) Then
                ' A file that parses but is not a JSON object is treated as absent, so saving
                ' writes a new file holding only the Bascula section; one that can't be read or
                ' parsed makes the save fail, so the connection and other sections stay.
                raiz = TryCast(JsonNode.Parse(File.ReadAllText(RutaConfiguracion)), JsonObject)
            End If
            If raiz Is Nothing Then raiz = New JsonObject

            ' The section is built from scratch, so other keys inside Bascula are lost; top-level
            ' keys outside it are kept.
            Dim seccion As New JsonObject
            seccion("Puerto") = If(c.Puerto, "").Trim()
            seccion("BaudRate") = c.BaudRate.ToString()
            seccion("Protocolo") = If(c.Protocolo, "Torrey").Trim()
            seccion("CajaId") = c.CajaId.ToString()
            raiz("Bascula") = seccion

            Dim json = raiz.ToJsonString(New JsonSerializerOptions With {.WriteIndented = True})
            Dim nuevo = RutaConfiguracion & ".nuevo"
            ' If this write fails the current file is untouched; a leftover .nuevo is simply
            ' overwritten on the next save.
            File.WriteAllText(nuevo, json)
            If File.Exists(RutaConfiguracion) Then
                ' File.Replace only works when the target exists, hence File.Move below for the
                ' first save. The temporary file sits next to the target so both are on the same
                ' volume.
                File.Replace(nuevo, RutaConfiguracion, Nothing)
            Else
                File.Move(nuevo, RutaConfiguracion)
            End If

            ' el puerto nuevo debe aplicarse solo: suelta el que tenga abierto, y la
            ' siguiente lectura conecta de nuevo con la configuracion ya guardada
            Try
                BasculaPos.Desconectar()
            Catch
            End Try
        End Sub

        ''' <summary>Lo que la pantalla pinta: si ya esta configurada, si ya conecto, los puertos que este equipo ve ahora, y un aviso cuando algo no cuadra (sin bascula, o bascula sin caja, que son errores de quien instala y no hay por que dejarlos pasar calladitos).</summary>
        Public Function Estado() As EstadoBasculaDTO
            Dim c = LeerConfiguracion()
            Dim puertos As New List(Of String)
            Try
                puertos.AddRange(BasculaPos.ListarPuertosDisponibles())
            Catch
            End Try

            Dim advertencia As String = ""
            If c.Puerto = "" Then
                advertencia = "Este equipo no tiene bascula configurada."
            ElseIf c.CajaId <= 0 Then
                advertencia = "La bascula no esta asignada a ninguna caja, y sin eso no entrega peso: el peso se cobra, y una bascula que no sabe de quien es podria contestarle a la caja equivocada."
            ElseIf BasculaPos.EsDestinoDeRed(c.Puerto) Then
                ' un destino de red no aparece entre los puertos del equipo: el aviso de
                ' puerto ausente se queda para cuando el puerto SI es de este equipo
                advertencia = ""
            ElseIf puertos.Count > 0 AndAlso Not puertos.Contains(c.Puerto) Then
                advertencia = "El puerto configurado (" & c.Puerto & ") no aparece entre los que ve este equipo. Revisa que la bascula este encendida y conectada."
            End If

            Return New EstadoBasculaDTO With {
                .Configurada = c.Puerto <> "",
                .Conectada = BasculaPos.Conectado,
                .Puerto = c.Puerto,
                .BaudRate = c.BaudRate,
                .Protocolo = c.Protocolo,
                .CajaId = c.CajaId,
                .PuertosDisponibles = puertos,
                .RutaConfiguracion = RutaConfiguracion,
                .Advertencia = advertencia
            }
        End Function

        ''' <summary>Lee el peso para la caja que tiene asignada la bascula de este equipo. Conecta la bascula si hace falta y pide una lectura.</summary>
        Public Function LeerPeso(ByVal cajaId As Integer) As PesoDTO
            Dim c = LeerConfiguracion()
            If c.Puerto = "" Then
                Throw New InvalidOperationException("Este equipo no tiene bascula configurada. Se configura en Sistema > Bascula del servidor.")
            End If
            ' The checks run from configuration to request, so a scale with no till rejects
            ' everyone before the till number is even looked at.
            If c.CajaId <= 0 Then
                Throw New InvalidOperationException("La bascula de este equipo no esta asignada a ninguna caja. Se asigna en Sistema > Bascula del servidor, y sin eso no se entrega peso a nadie.")
            End If
            If cajaId <= 0 Then
                Throw New InvalidOperationException("No se dijo para que caja se pide el peso.")
            End If
            If c.CajaId <> cajaId Then
                ' una bascula por equipo; el peso solo se entrega a la caja que la tiene asignada
                Throw New InvalidOperationException("La bascula conectada a este equipo es la de la caja " & c.CajaId & ", no la de esta caja. Captura el peso a mano o usa la caja que tiene la bascula enfrente.")
            End If

            Dim protocolo As BasculaPos.ProtocoloBascula = Nothing
            ' A protocol name that does not match an enum member, including one that differs only
            ' in case, leaves the enum's zero value, so the scale is read with that protocol
            ' instead of failing.
            [Enum].TryParse(c.Protocolo, protocolo)
            Dim lectura As LecturaBascula
            ' An open connection is reused as is; this holds only because GuardarConfiguracion
            ' disconnects after every save, so a changed port or baud rate is never read on the
            ' old connection.
            If Not BasculaPos.Conectado Then
                Try
                    BasculaPos.Conectar(c.Puerto, c.BaudRate, protocolo)
                Catch ex As Exception
                    Throw New InvalidOperationException(If(BasculaPos.EsDestinoDeRed(c.Puerto), "No se pudo hablar con el puente de la bascula en " & c.Puerto & ": ", "No se pudo abrir el puerto " & c.Puerto & ": ") & ex.Message)
                End Try
            End If
            ' Waits up to 2000 ms; Nothing means no reading arrived in that time.
            lectura = BasculaPos.LeerPesoSincrono(2000)
            If lectura Is Nothing Then
                Try
                    ' After a timeout the port is dropped, so the next request opens it again
                    ' instead of waiting on one that stopped answering.
                    BasculaPos.Desconectar()
                Catch
                End Try
                Throw New InvalidOperationException(If(BasculaPos.EsDestinoDeRed(c.Puerto), "La bascula no contesto. Revisa que este encendida y que el puente de " & c.Puerto & " tenga corriente y red.", "La bascula no contesto. Revisa que este encendida y conectada a " & c.Puerto & "."))
            End If
            Return New PesoDTO With {.Peso = lectura.Peso, .Estable = lectura.Estable}
        End Function

        ''' <summary>
        ''' Defaults are used when the file or a key is missing. An empty Puerto means no scale, and
        ''' CajaId 0 means no till.
        ''' </summary>
        Public Class ConfiguracionBasculaServidor
            Public Property Puerto As String = ""
            Public Property BaudRate As Integer = 9600
            Public Property Protocolo As String = "Torrey"
            ''' <summary>La caja que tiene la bascula conectada a este equipo; solo a ella se le entrega el peso.</summary>
            Public Property CajaId As Integer = 0
        End Class

        Public Class EstadoBasculaDTO
            Public Property Configurada As Boolean
            Public Property Conectada As Boolean
            Public Property Puerto As String
            Public Property BaudRate As Integer
            Public Property Protocolo As String
            Public Property CajaId As Integer
            Public Property PuertosDisponibles As List(Of String)
            Public Property RutaConfiguracion As String
            Public Property Advertencia As String
        End Class

        Public Class PesoDTO
            Public Property Peso As Decimal
            Public Property Estable As Boolean
        End Class

    End Module
End Namespace
